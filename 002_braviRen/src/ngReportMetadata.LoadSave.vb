' Loads, edits and saves a report definition held by ngReportMetadata. Load reads the report row
' from the metadata store, picks the database whose system settings apply, and hands the
' definition file path to InternalLoad. LoadFromXML fetches roles and the base object set, then
' rebuilds data structures and contents from the XML and records the report's parameters for later
' comparison. VerifyDataSource and GetObjectByName resolve saved data sources to rows of a
' structure's object table. AddNewContent and V10AddNewContent insert either a new data structure
' (content ID 0) or a content item, shifting the ItemIndex of later items. Save serializes through
' ToXML, inserts a report row when needed, writes the file through DefinitionManager and, when a
' schedule exists, compares parameters against the ones captured at load.
Imports System.Xml
Imports System.Web
Imports System.Web.HttpContext

Partial Public Class ngReportMetadata
    Implements System.ICloneable

    'Used to change DB, if created in older version of Adhoc (before multiple db was introduced)
    ''' <summary>
    ''' Matches a saved data source to a row in the structure's object table. The lookup is by
    ''' schema and name in objDatabaseID, then in DefaultDatabaseConnectionID. The ByRef ID,
    ''' relation, direction and key come back set to the values found, so the caller keeps the
    ''' corrected key.
    ''' </summary>
    Private Function VerifyDataSource(ByRef sObjectID As String, ByRef sRelationID As String, ByRef sDirection As String, ByRef sObjectKey As String, ByRef eleDataSource As XmlElement, ByRef ds As DataStructure, sParentObjectKey As String, ByRef DBInfo As ahMetadata, Optional ByVal parentDatabaseID As String = vbNullString, Optional objDatabaseID As String = Nothing) As DataRow
        ' XmlElement.GetAttribute returns an empty string for a missing attribute, so sSchema and
        ' sName are never Nothing here. Single quotes are doubled below to escape them inside the
        ' DataTable.Select filter.
        Dim sSchema As String = eleDataSource.GetAttribute("ObjectSchema")
        Dim sName As String = eleDataSource.GetAttribute("ObjectName")
        Dim dt As DataTable = ds.ObjectsAndColumns.Tables("Tb")
        Dim dr As DataRow
        Dim objects() As DataRow
        ' An empty schema must match rows whose ObjectSchema is either '' or NULL, so both cases
        ' are covered in the filter.
        If String.IsNullOrEmpty(sSchema) Then
            objects = dt.Select("ObjectName='" & sName.Replace("'", "''") & "' AND (ObjectSchema='' OR ObjectSchema IS NULL) AND DatabaseID=" & objDatabaseID)
        Else
            objects = dt.Select("ObjectName='" & sName.Replace("'", "''") & "' AND ObjectSchema='" & sSchema.Replace("'", "''") & "' AND DatabaseID=" & objDatabaseID)
        End If
        Dim bChangeDBID As Boolean = False
        ' Fallback search: when nothing matches under objDatabaseID and a default connection is
        ' set, the same schema and name are searched there. bChangeDBID then pins both relation
        ' endpoints to that connection further down.
        If objects.Length = 0 Then
            If Me.DefaultDatabaseConnectionID > 0 Then
                bChangeDBID = True
                If String.IsNullOrEmpty(sSchema) Then
                    objects = dt.Select("ObjectName='" & sName.Replace("'", "''") & "' AND (ObjectSchema='' OR ObjectSchema IS NULL) AND DatabaseID=" & Me.DefaultDatabaseConnectionID)
                Else
                    objects = dt.Select("ObjectName='" & sName.Replace("'", "''") & "' AND ObjectSchema='" & sSchema.Replace("'", "''") & "' AND DatabaseID=" & Me.DefaultDatabaseConnectionID)
                End If
            End If
            ' Not found in either database: a placeholder row flagged "D" is created with the
            ' saved relation and direction and returned at once, so no relation verification is
            ' done for it.
            If objects.Length = 0 Then
                dr = ds.AddDeletedObject(sSchema, sName, CInt(sObjectID), sObjectKey, "D", sParentObjectKey, objDatabaseID)
                dr("JoinedByRelationID") = sRelationID
                dr("JoinDirection") = sDirection
                Return dr
            Else
                dr = objects(0)
            End If
        Else
            dr = objects(0)
        End If

        ' When the table's ObjectID differs from the saved one, the key is rebuilt. A root
        ' object's key is its ID alone; a joined object's key is parent_relation_object_direction,
        ' e.g. parent "12", relation "5", object "30", direction "1" gives "12_5_30_1".
        If dr("ObjectID").ToString <> sObjectID Then
            'Object ID changed -> Update
            sObjectID = dr("ObjectID").ToString
            If String.IsNullOrEmpty(sParentObjectKey) Then
                sObjectKey = sObjectID
            Else
                sObjectKey = sParentObjectKey & "_" & sRelationID & "_" & sObjectID & "_" & sDirection
            End If

        End If
        ' The values before verification are kept so the key can be rebuilt below if relation or
        ' direction end up different.
        Dim sOldRelationID As String = sRelationID
        Dim sOldDirection As String = sDirection

        Dim sRel As String = ""
        Dim sRelDirection As String = ""
        ' Relation ID "0" marks a root data source with no join, so only joined sources go through
        ' relation verification.
        If sRelationID <> "0" Then
            Dim sObject1Schema As String = eleDataSource.GetAttribute("Object1Schema")
            Dim sObject1 As String = eleDataSource.GetAttribute("Object1Name")
            Dim sObject2Schema As String = eleDataSource.GetAttribute("Object2Schema")
            Dim sObject2 As String = eleDataSource.GetAttribute("Object2Name")
            Dim sColumn1 As String = eleDataSource.GetAttribute("Column1Name")
            Dim sColumn2 As String = eleDataSource.GetAttribute("Column2Name")
            Dim sRelationship As String = eleDataSource.GetAttribute("Relation")
            Dim sRelDir As String = eleDataSource.GetAttribute("RelationDirection")
            Dim sObject1DBID, sObject2DBID As String
            ' When the object was found under the default connection, both join endpoints use it.
            ' Otherwise each endpoint takes its saved database ID attribute, and falls back to
            ' OldDatabaseID (set by Load) when the attribute is absent.
            If bChangeDBID Then
                sObject1DBID = Me.DefaultDatabaseConnectionID.ToString
                sObject2DBID = Me.DefaultDatabaseConnectionID.ToString
            Else
                If Not IsNothing(eleDataSource.Attributes("Object1DatabaseID")) Then
                    sObject1DBID = eleDataSource.GetAttribute("Object1DatabaseID")
                Else
                    sObject1DBID = Me.OldDatabaseID.ToString
                End If
                If Not IsNothing(eleDataSource.Attributes("Object2DatabaseID")) Then
                    sObject2DBID = eleDataSource.GetAttribute("Object2DatabaseID")
                Else
                    sObject2DBID = Me.OldDatabaseID.ToString
                End If
            End If
            ' The column pair held in the element's own attributes goes first, followed by every
            ' JoinColumns/JoinOn child, so a join on several columns is verified as a whole.
            Dim joinCols As New JoinColumns
            Dim joinOn As JoinOn
            joinOn = New JoinOn
            joinOn.Column1 = sColumn1
            joinOn.Column2 = sColumn2
            joinCols.Add(joinOn)
            Dim TableNode As XmlElement
            For Each TableNode In eleDataSource.SelectNodes("JoinColumns/JoinOn")
                joinOn = New JoinOn()
                joinOn.Column1 = TableNode.GetAttribute("Column1Name")
                joinOn.Column2 = TableNode.GetAttribute("Column2Name")
                joinCols.Add(joinOn)
            Next

            sRelDirection = ""
            ' sRel and sRelDirection come back from this check and are passed on to
            ' AddDuplicateObject or AddExistingObject below.
            If Not DBInfo.VerifyRelation(sDirection, sObject1Schema, sObject1, sObject2Schema, sObject2, joinCols, sRelationship, sRelationID, sRel, sRelDirection, sRelDir, sObject1DBID, sObject2DBID, alAddedRelations) Then
                ' A failed check that leaves the relation ID at "0" is treated as a broken
                ' relation: the saved relation and direction are restored from the element, the
                ' row is flagged Deleted and its label gets " (Broken)" appended. A failed check
                ' with any other ID changes nothing.
                If sRelationID = "0" Then 'Broken relation
                    sRelationID = eleDataSource.GetAttribute("RelationID")
                    sDirection = eleDataSource.GetAttribute("RelationDirection")
                    sRelDirection = ""
                    dr("Deleted") = 1
                    dr("ObjectLabel") = dr("ObjectLabel").ToString & " (Broken)"
                End If
            End If
        End If
        ' Same key format as above, applied when relation or direction changed during
        ' verification.
        If sOldRelationID <> sRelationID Or sOldDirection <> sDirection Then
            'Relation changed -> Create new  Key
            If String.IsNullOrEmpty(sParentObjectKey) Then
                sObjectKey = sObjectID
            Else
                sObjectKey = sParentObjectKey & "_" & sRelationID & "_" & sObjectID & "_" & sDirection
            End If
        End If
        'Check existing
        objects = dt.Select("ObjectKey='" & sObjectKey & "'")
        ' Lookup cascade when the key is not in the table: for a root source any row with the same
        ' ID and relation 0, for a joined source a row with the same ID and Enabled=0. A hit is
        ' registered through AddExistingObject; otherwise any row with that ID is duplicated, and
        ' if none exists a deleted placeholder is added. The CInt conversions need numeric ID,
        ' relation and direction strings.
        If objects.Length = 0 Then
            If sRelationID = "0" Then
                objects = dt.Select("ObjectID=" & sObjectID & " AND JoinedByRelationID=0")
            Else
                objects = dt.Select("ObjectID=" & sObjectID & " AND Enabled=0")
            End If
            If objects.Length = 0 Then
                'Same object different object key (status, caption or sub-typed)
                objects = dt.Select("ObjectID=" & sObjectID)
                'Same Object
                If objects.Length = 0 Then
                    dr = ds.AddDeletedObject(sSchema, sName, CInt(sObjectID), sObjectKey, "D", sParentObjectKey, objDatabaseID)
                Else
                    dr = objects(0)
                    dr = ds.AddDuplicateObject(dr, sParentObjectKey, CInt(sRelationID), CInt(sObjectID), CInt(sDirection), sRel, sRelDirection)
                End If
            Else
                'Same object different object key
                dr = objects(0)
                ds.AddExistingObject(dr, sParentObjectKey, CInt(sRelationID), CInt(sObjectID), CInt(sDirection), sRel, sRelDirection)
            End If
        Else
            dr = objects(0)
        End If

        Return dr
    End Function
    ''' <summary>
    ''' Matches on schema and name like VerifyDataSource but with no database filter, returning the
    ''' first match or a new placeholder row flagged "D".
    ''' </summary>
    Private Function GetObjectByName(ByRef dt As DataTable, ByRef ds As DataStructure, sObjectSchema As String, sObjectName As String, sObjectID As String, ObjectKey As String, sParentObjectKey As String, DatabaseID As String) As DataRow
        Dim dr As DataRow
        Dim objects() As DataRow
        If String.IsNullOrEmpty(sObjectSchema) Then
            objects = dt.Select("ObjectName='" & sObjectName.Replace("'", "''") & "' AND (ObjectSchema='' OR ObjectSchema IS NULL)")
        Else
            objects = dt.Select("ObjectName='" & sObjectName.Replace("'", "''") & "' AND ObjectSchema='" & sObjectSchema.Replace("'", "''") & "'")
        End If
        If objects.Length = 0 Then
            dr = ds.AddDeletedObject(sObjectSchema, sObjectName, CInt(sObjectID), ObjectKey, "D", sParentObjectKey, DatabaseID)
        Else
            dr = objects(0)
        End If
        Return dr
    End Function

    ''' <summary>
    ''' Load Ad Hoc data for the specified report ID.
    ''' </summary>
    ''' <param name="ReportID">Report ID</param>
    ''' <param name="UserID">User ID</param>
    ''' <param name="Roles">User's roles</param>
    ''' <returns>System.String. Empty string if the report is successfully loaded, otherwise, returns the error message.</returns>
    Public Function Load(ByVal ReportID As Integer, UserID As Integer, Roles As String) As String
        Dim ErrMsg As String = String.Empty
        ' Load reports problems as a returned message, where Save throws.
        If ReportID < 1 Then
            ErrMsg = "ReportID must be greater than zero."
        Else

            Dim DBInfo As New ahMetadata(Me.myDBContext.MetadataConnection)
            ' The report row is expected to exist; GetReportInfo must return at least one row for
            ' this to succeed.
            Dim drReport As DataRow = DBInfo.GetReportInfo(ReportID).Rows(0)

            myID = ReportID
            myOwnerUserID = drReport("UserID")
            myModifiedUserID = UserID
            myParentFolderID = drReport("ParentFolderID")
            myFolderType = drReport("FolderType")
            myName = drReport("ReportName").ToString
            myDescription = drReport("Description").ToString
            myExpirationDate = drReport("ExpirationDate").ToString
            myMobile = drReport("Mobile")
            ' Database choice, in order: the first ID of the comma-separated UsedDatabases list
            ' (e.g. "3,7" gives "3"), then the main connection's ID, then a positive legacy
            ' DatabaseID column. OldDatabaseID is set only in the first and third cases; when none
            ' apply, no system settings are loaded.
            Dim sDBList As String = drReport("UsedDatabases").ToString
            If Not String.IsNullOrEmpty(sDBList) Then
                Dim DBIDs() As String = sDBList.Split(",")
                Dim DBID As String = DBIDs(0)
                Me.OldDatabaseID = DBID
                Me.SetDBSystemSettings(DBID)
            ElseIf Not IsNothing(Me.myDBContext.MainConnection) Then
                Dim sID As String = myDBContext.MainConnection.ID
                Me.SetDBSystemSettings(sID)
            ElseIf Not IsDBNull(drReport("DatabaseID")) AndAlso CInt(drReport("DatabaseID")) > 0 Then
                Me.OldDatabaseID = drReport("DatabaseID")
                SetDBSystemSettings(drReport("DatabaseID").ToString)
            End If

            ' The file name is "ahReport" & ID & ".cyrefen", for example ahReport42.cyrefen. Mobile
            ' reports live in their own folder.
            If Me.IsMobileReport Then
                ' The third argument is the file name without folder or extension.
                ErrMsg = InternalLoad(FileManager.MOBILE_REPORT_FOLDER & "ahReport" & myID & ".cyrefen", Roles, "ahReport" & myID)
            Else
                ErrMsg = InternalLoad(FileManager.REPORT_FOLDER & "ahReport" & myID & ".cyrefen", Roles, "ahReport" & myID)
            End If
        End If
        ' An empty string means the report loaded.
        Return ErrMsg
    End Function
    ''' <summary>
    ''' Reads four per-database settings; a setting that comes back as Nothing falls back to
    ''' MaxListRecords 0, MaxReportRecords 64000 and DesignTimeValidation "On". A non-numeric record
    ''' limit makes CInt throw. DefaultTemplate is stored as both template and theme, with no
    ''' fallback.
    ''' </summary>
    Public Sub SetDBSystemSettings(sDatabaseID As String)
        Dim dbinfo As New ahMetadata(myDBContext.MetadataConnection)

        'MaxListRecords
        Dim sValue As String = dbinfo.GetSystemSetting(sDatabaseID, "MaxListRecords")
        If Not IsNothing(sValue) Then
            Me.myMaxListRecords = CInt(sValue)
        Else
            Me.myMaxListRecords = 0
        End If

        'MaxReportRecords
        sValue = dbinfo.GetSystemSetting(sDatabaseID, "MaxReportRecords")
        If Not IsNothing(sValue) Then
            Me.myMaxReportRecords = CInt(sValue)
        Else
            Me.myMaxReportRecords = 64000
        End If

        'DesignTimeValidation
        sValue = dbinfo.GetSystemSetting(sDatabaseID, "DesignTimeValidation")
        If IsNothing(sValue) Then
            sValue = "On"
        End If
        Me.myDesignTimeValidation = sValue

        'Default Template
        sValue = dbinfo.GetSystemSetting(sDatabaseID, "DefaultTemplate")
        myDefaultTemplate = sValue
        myDefaultTheme = sValue
    End Sub

    ''' <summary>
    ''' The order matters: roles feed the base dataset query and GetDSsAndContents, and
    ''' myBaseDataset is also copied later by AddNewContent for each new data structure.
    ''' </summary>
    Public Sub LoadFromXML(ByRef eleMetadata As XmlNode, iUserID As Integer)
        LoadMessageSettings()
        Dim dbinfo As New ahMetadata(myDBContext.MetadataConnection)
        myRoles = dbinfo.GetUserRoles(iUserID)
        myBaseDataset = dbinfo.V10GetBaseObjectsAndColumns(Me.myModifiedUserID, myRoles, Me.DefaultDatabaseConnectionID)
        Try
            GetDSsAndContents(eleMetadata, dbinfo, Me.myRoles)
            ' Only a saved report (ID above 0) has stored parameters; Save compares against this
            ' list when a schedule exists.
            If Me.myID > 0 Then
                Me.myOriginalAskParams = dbinfo.GetReportParameters(Me.myID.ToString, "-1", False, False)
            End If
            Dim attr As XmlAttribute

            Dim eleGeneral As XmlElement = eleMetadata.SelectSingleNode("General")
            If Not eleGeneral Is Nothing Then
                ' An absent Template attribute yields just ".css". Any orientation other than
                ' exactly "Portrait", including none, becomes landscape, and page numbers show
                ' only for exactly "ON".
                myStylesheet = eleGeneral.GetAttribute("Template") & ".css"
                If eleGeneral.GetAttribute("PrintablePageOrientation") = "Portrait" Then
                    Me.PrintSettings.Orientation = PrintablePage.PageOrientation.PORTRAIT
                Else
                    Me.PrintSettings.Orientation = PrintablePage.PageOrientation.LANDSCAPE
                End If
                Dim bShowNr As Boolean = (eleGeneral.GetAttribute("ShowPrintablePageNr") = "ON")
                Me.PrintSettings.ShowPageNumber = bShowNr

                Dim PrnType As String = eleGeneral.GetAttribute("PrintablePageType")
                Dim PrintPage As New PaperType(PrnType, "")
                Me.PrintSettings.PaperSize = PrintPage
            End If
            ' DefaultActiveItemID defaults to 1 when absent. A value of 0 selects a data structure
            ' by the ActiveDataIndex attribute; any other value is a 1-based content position,
            ' e.g. 2 picks myContents.Item(1), applied only if no content is active yet and that
            ' many contents exist.
            Dim iActiveDataIndex As Integer = 1
            attr = eleMetadata.Attributes("DefaultActiveItemID")
            If Not IsNothing(attr) Then
                iActiveDataIndex = CInt(attr.Value)
            End If
            If iActiveDataIndex = 0 Then
                attr = eleMetadata.Attributes("ActiveDataIndex")
                If Not IsNothing(attr) Then
                    myActiveDataStructure = myDataStructures.Item(CInt(attr.Value))
                End If
            Else
                If IsNothing(myActiveContent) And myContents.Count >= iActiveDataIndex Then
                    myActiveContent = myContents.Item(iActiveDataIndex - 1)
                End If
                SetActiveData()
            End If

            ' With no active structure chosen, the first one is used, which needs at least one
            ' structure to exist.
            If IsNothing(myActiveDataStructure) Then
                myActiveDataStructure = myDataStructures.Item(1)
            End If
            ' An active content is kept only if it has no data structure ("AHNoData") or its
            ' structure is marked Modified.
            If Not IsNothing(myActiveContent) AndAlso myActiveContent.DataStructureID <> "AHNoData" AndAlso Not myActiveContent.DataStructure.Modified Then myActiveContent = Nothing

        Catch ex As Exception
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' ContentID 0 creates a data structure at ContentPosition. Any other ID creates a content item
    ''' placed by its type's Position: 0 goes first, 1 goes to the requested 1-based position
    ''' clamped to 1..Count+1, 2 is appended. The function returns True in all cases.
    ''' </summary>
    Public Function V10AddNewContent(ContentID As Integer, ChartType As Integer, ByVal ContentPosition As String, ByRef ErrMessage As String) As Boolean
        Dim success As Boolean = True

        If ContentID = 0 Then
            'This is creating a new data object - We need to create a new data structure
            Dim ds As New DataStructure
            Dim content As AvailContentDetails = Me.wizSettings.GetContentByContentID(0)
            ds.Steps = content.WizardTabs
            ds.ID = UniqueDataStructureID()
            ds.Name = content.ContentName
            ds.CategoryID = -1
            ds.ObjectsAndColumns = myBaseDataset.Copy
            ' A negative or too-large position appends the structure. Otherwise it is inserted
            ' before the structure at iPos+1 and later ones are renumbered: with three structures
            ' and ContentPosition "1", the new one gets Index 2 and the old 2 and 3 become 3 and
            ' 4.
            Dim iPos As Integer = CInt(ContentPosition)
            If iPos < 0 Or iPos >= Me.myDataStructures.Count Then
                ds.Index = Me.myDataStructures.Count + 1
                Me.myDataStructures.Add(ds, ds.ID, Nothing, Nothing)
            Else
                iPos = iPos + 1
                ds.Index = iPos
                Dim StrucNext As DataStructure = Me.myDataStructures(iPos)
                myDataStructures.Add(ds, ds.ID, StrucNext.ID, Nothing)
                For Idx As Integer = iPos + 1 To myDataStructures.Count
                    StrucNext = myDataStructures(Idx)
                    StrucNext.Index = Idx
                Next
            End If

            myActiveDataStructure = ds
            myActiveContent = Nothing
        Else
            Dim iPos As String = "0"
            Dim iIdx As Integer
            Dim iCount As Integer

            Dim NextContent As BaseReportContent
            Dim content As AvailContentDetails = Me.wizSettings.GetContentByContentID(ContentID)
            Select Case content.Position
                Case 0 'Header
                    iPos = "1"
                Case 1 'Body or Fixed Body
                    ' Body content needs a data structure; when none exists one is created first,
                    ' which also makes it the active structure it binds to below.
                    If myDataStructures.Count = 0 Then V10AddNewContent(0, 0, "0", ErrMessage)
                    If Me.myContents.Count > 0 Then
                        Dim iNewPos As Integer = CInt(ContentPosition)

                        If iNewPos < 1 Then
                            iPos = "1"
                        ElseIf iNewPos > Me.myContents.Count Then
                            iCount = (myContents.Count * 1) + 1
                            iPos = iCount.ToString
                        Else
                            iPos = iNewPos.ToString
                        End If
                    Else
                        iPos = "1"
                    End If
                Case 2 'Footer
                    iCount = (myContents.Count * 1) + 1
                    iPos = iCount.ToString
            End Select

            ' Every content at or after the insert point is shifted up one. With three contents
            ' and iPos "2", items at zero-based 1 and 2 are incremented and the new one goes in at
            ' zero-based 1 with ItemIndex 2.
            For iIdx = CInt(iPos) - 1 To Me.myContents.Count - 1
                NextContent = Me.myContents(iIdx)
                NextContent.ItemIndex = NextContent.ItemIndex + 1
            Next

            ' The element is built in a throwaway document only so the BaseReportContent
            ' constructor can read its attributes.
            Dim xdoc As New XmlDocument
            Dim iNewItemID As Integer = UniqueReportContentItemID()
            Dim eleContent As XmlElement = xdoc.CreateElement("Content")
            eleContent.SetAttribute("ItemID", iNewItemID.ToString)
            eleContent.SetAttribute("ItemIndex", iPos)
            eleContent.SetAttribute("ContentID", ContentID.ToString)
            eleContent.SetAttribute("ContentName", content.ContentName)
            eleContent.SetAttribute("ChartType", ChartType.ToString)
            eleContent.SetAttribute("ContentTitle", "")
            NextContent = New BaseReportContent(eleContent, CInt(iPos), iNewItemID, Me.IsMobileReport)

            NextContent.ContentName = content.ContentName

            NextContent.Steps = content.WizardTabs
            NextContent.ActiveStepIndex = content.DefaultStepIndex

            ' A content whose DataStructureID is "AHNoData" after construction stays unbound; all
            ' others bind to the active structure, and movable ones also record it as their
            ' container.
            If NextContent.DataStructureID <> "AHNoData" Then
                NextContent.DataStructure = Me.myActiveDataStructure
                NextContent.DataStructureID = NextContent.DataStructure.ID
            End If
            If NextContent.MayMove Then
                NextContent.ContainerDataID = myActiveDataStructure.ID
            End If
            Me.myContents.Insert(CInt(iPos) - 1, NextContent)
            Me.myActiveContent = NextContent

        End If

        Return success
    End Function

    ''' <summary>
    ''' The pasted structure gets a fresh unique ID. For idx below the count it is added after the
    ''' structure at idx, otherwise appended; renumbering then starts at the Index the pasted
    ''' structure already carries, so entries before it keep their numbers.
    ''' </summary>
    Public Sub DataPaste(ByRef ds As DataStructure, idx As Integer)
        ds.ID = UniqueDataStructureID()
        If idx < myDataStructures.Count Then
            myDataStructures.Add(ds, ds.ID, Nothing, CType(myDataStructures(idx), DataStructure).ID)
        Else
            myDataStructures.Add(ds, ds.ID)
        End If


        For i As Integer = ds.Index To myDataStructures.Count
            CType(myDataStructures(i), DataStructure).Index = i
        Next
        myActiveDataStructure = ds

    End Sub

    Public Sub ApplyDataToActiveContent(ByRef ds As DataStructure)
        ' Nothing happens without an active content or when it has no data structure; ResetData
        ' clears the content before the structure is swapped.
        If Not IsNothing(myActiveContent) AndAlso myActiveContent.DataStructureID <> "AHNoData" Then
            myActiveContent.ResetData()
            myActiveContent.DataStructure = ds
            myActiveContent.DataStructureID = ds.ID
            myActiveContent.ContainerDataID = ds.ID
        End If
    End Sub
    ''' <summary>
    ''' Same inputs as V10AddNewContent, but a new structure is always appended and body content is
    ''' placed next to the active structure's existing contents rather than at a requested position.
    ''' </summary>
    Public Function AddNewContent(ContentID As Integer, ByRef ErrMessage As String) As Boolean
        Dim success As Boolean = True

        If ContentID = 0 Then
            'This is creating a new data object - We need to create a new data structure
            Dim ds As New DataStructure
            Dim content As AvailContentDetails = Me.wizSettings.GetContentByContentID(0)
            ds.Steps = content.WizardTabs
            ds.ID = UniqueDataStructureID()
            ds.Index = myDataStructures.Count + 1
            ds.Name = content.ContentName
            ds.CategoryID = -1

            ds.ObjectsAndColumns = myBaseDataset.Copy

            Me.myDataStructures.Add(ds, ds.ID)
            myActiveDataStructure = ds
            myActiveContent = Nothing
        ElseIf success Then
            Dim iPos As String = "0"
            Dim iIdx As Integer
            Dim iCount As Integer

            Dim StrucIdx As Integer
            Dim NextContent As BaseReportContent
            Dim content As AvailContentDetails = Me.wizSettings.GetContentByContentID(ContentID)
            Select Case content.Position
                Case 0 'Header
                    iPos = "1"
                Case 1 'Body or Fixed Body
                    If myDataStructures.Count = 0 Then AddNewContent(0, ErrMessage)
                    If Me.myContents.Count > 0 Then
                        'Find the index of the last content of the same datastructure
                        StrucIdx = LastContentIndex(myActiveDataStructure, -1)
                        If StrucIdx > 0 Then
                            iCount = ((StrucIdx) * 1) + 1
                            iPos = iCount.ToString
                        Else
                            If myActiveDataStructure.Index < myDataStructures.Count Then
                                StrucIdx = myActiveDataStructure.Index + 1

                                iIdx = FirstContentIndex(myDataStructures.Item(StrucIdx))
                                While iIdx = 0 And StrucIdx < myDataStructures.Count
                                    StrucIdx = StrucIdx + 1
                                    iIdx = FirstContentIndex(myDataStructures.Item(StrucIdx))
                                End While
                                ' No later structure owns content, so the item is appended, but
                                ' ahead of a trailing footer: with five contents ending in a
                                ' footer iPos is 5 and the shift loop moves the footer to 6.
                                If iIdx = 0 Then
                                    'Last Structure
                                    NextContent = myContents(myContents.Count - 1)
                                    If wizSettings.GetContentByContentID(NextContent.ContentID).Position = 2 Then
                                        iCount = (myContents.Count * 1)
                                        iPos = iCount.ToString
                                    Else
                                        iCount = (myContents.Count * 1) + 1
                                        iPos = iCount.ToString
                                    End If
                                Else
                                    iPos = iIdx.ToString
                                End If
                            Else
                                ' The active structure is the last one, so the same
                                ' append-before-footer rule applies.
                                NextContent = myContents(myContents.Count - 1)
                                If wizSettings.GetContentByContentID(NextContent.ContentID).Position = 2 Then
                                    iCount = (myContents.Count * 1)
                                    iPos = iCount.ToString
                                Else
                                    iCount = (myContents.Count * 1) + 1
                                    iPos = iCount.ToString
                                End If
                            End If
                        End If

                    Else
                        iPos = "1"

                    End If
                Case 2 'Footer
                    iCount = (myContents.Count * 1) + 1
                    iPos = iCount.ToString
            End Select

            For iIdx = CInt(iPos) - 1 To Me.myContents.Count - 1
                NextContent = Me.myContents(iIdx)
                NextContent.ItemIndex = NextContent.ItemIndex + 1
            Next

            Dim xdoc As New XmlDocument
            Dim iNewItemID As Integer = UniqueReportContentItemID()
            Dim eleContent As XmlElement = xdoc.CreateElement("Content")
            eleContent.SetAttribute("ItemID", iNewItemID.ToString)
            eleContent.SetAttribute("ItemIndex", iPos)
            eleContent.SetAttribute("ContentID", ContentID.ToString)
            eleContent.SetAttribute("ContentName", content.ContentName)
            eleContent.SetAttribute("ContentTitle", "")
            NextContent = New BaseReportContent(eleContent, CInt(iPos), iNewItemID, Me.IsMobileReport)

            NextContent.ContentName = content.ContentName
            NextContent.Steps = content.WizardTabs
            NextContent.ActiveStepIndex = content.DefaultStepIndex
            If NextContent.DataStructureID <> "AHNoData" Then
                NextContent.DataStructure = Me.myActiveDataStructure
                NextContent.DataStructureID = NextContent.DataStructure.ID
            End If
            If NextContent.MayMove Then
                NextContent.ContainerDataID = myActiveDataStructure.ID
            End If
            ' The list insert is zero-based while iPos and ItemIndex are 1-based.
            Me.myContents.Insert(CInt(iPos) - 1, NextContent)
            Me.myActiveContent = NextContent
        End If
        Return success
    End Function

    ''' <summary>
    ''' Prepare the report for ad hoc upgrade.  
    ''' </summary>
    ''' <param name="AltPath">Path to the alternate folder.</param>
    ''' <param name="ExtDef">ExternalDefinition object to use.</param>
    Public Sub PrepareForUpgradeBuild(ByVal AltPath As String, ByRef ExtDef As ExternalDefinition)
        ' Works on the document that already holds the report XML and writes it back to the report
        ' or mobile folder without touching the report row in the metadata store.
        Dim xmlDoc As XmlDocument = Me.XML.OwnerDocument
        Me.UpdateUsedEntities()

        ' Only the first Note element carrying a Note attribute gets its text replaced.
        Dim eleReportNote As XmlElement = xmlDoc.SelectSingleNode("//*/Note[@Note]")
        If Not IsNothing(eleReportNote) Then
            eleReportNote.SetAttribute("Note", "This report was generated by cyrefenAdHocReportBuilder, version ahVersion.")
        End If

        Dim oDefMgr As New DefinitionManager(AltPath, ExtDef)
        If Me.IsMobileReport Then
            oDefMgr.SaveXML(FileManager.MOBILE_REPORT_FOLDER, "ahReport" & myID, xmlDoc)
        Else
            oDefMgr.SaveXML(FileManager.REPORT_FOLDER, "ahReport" & myID, xmlDoc)
        End If
    End Sub

    ''' <summary>
    ''' Needs a positive UserID and at least one content; other failures surface as
    ''' InvalidOperationException whose message is a code.
    ''' </summary>
    Public Sub Save(UserID As Integer, GroupID As Integer, ByVal AltPath As String, ByRef ExtDef As ExternalDefinition, Optional ByVal SaveAsNewReport As Boolean = False, Optional ByVal sReportGUID As String = "")
        If UserID < 1 Then
            Throw New ArgumentOutOfRangeException("UserID", UserID, "UserID must be greater than zero.")
        End If
        If Me.myContents.Count = 0 Then
            Throw New InvalidOperationException("14")
        End If

        ' Only a report that has never been saved and has no owner takes the caller as owner;
        ' otherwise the caller is recorded as modifier.
        If Me.myOwnerUserID = 0 And Me.myID = 0 Then
            Me.myOwnerUserID = UserID
        Else
            Me.myModifiedUserID = UserID
        End If

        Me.Validate(False)
        Dim xmlDoc As XmlDocument = Me.ToXML
        ' myXMLStr keeps just the AdhocMetadata element under the root element.
        myXMLStr = xmlDoc.SelectSingleNode("/" & Me.GetRootElementName & "/AdhocMetadata").OuterXml
        Dim DBInfo As New ahMetadata(Me.myDBContext.MetadataConnection)
        Dim bNew As Boolean = False


        ' bNew marks the row inserted here, so the handlers below can delete it if writing the
        ' file or updating parameters fails.
        If myID = 0 Or SaveAsNewReport Then
            myID = DBInfo.InsertReport(UserID, Me.FolderID, Me.myFolderType, GroupID, "0", "", 0, sReportGUID, Me.myMobile)
            bNew = True
        End If
        Me.UpdateUsedEntities()

        Try
            Dim oDefMgr As New DefinitionManager(AltPath, ExtDef)
            Dim xOldDoc As XmlDocument
            Dim eleOldParams As XmlNode
            ' The existing file is read before being overwritten so its first Parameter element
            ' can be compared with the new one.
            If Not bNew Then
                If Me.IsMobileReport Then
                    xOldDoc = oDefMgr.GetXML(FileManager.MOBILE_REPORT_FOLDER, "ahReport" & myID)
                Else
                    xOldDoc = oDefMgr.GetXML(FileManager.REPORT_FOLDER, "ahReport" & myID)
                End If
                eleOldParams = xOldDoc.SelectSingleNode("//DataStructures/DataStructure/Parameter")
            End If
            If Me.IsMobileReport Then
                oDefMgr.SaveXML(FileManager.MOBILE_REPORT_FOLDER, "ahReport" & myID, xmlDoc)
            Else
                oDefMgr.SaveXML(FileManager.REPORT_FOLDER, "ahReport" & myID, xmlDoc)
            End If
            ' Parameter comparison runs only for scheduled reports, since the schedule depends on
            ' the report's parameters.
            If DBInfo.HasReportSchedule(myID) Then
                Dim NewParams As ngParameterCollection = Me.AskParameters
                Dim idx As Integer = 0
                Dim iCount As Integer = NewParams.Count
                Dim bExit As Boolean = False
                Dim bGotOne As Boolean = False
                Dim bParamsChanged As Boolean = False

                Dim OldParam As ngParameter
                Dim NewParam As ngParameter
                Dim iOldIdx As Integer

                'Temporary fix. Force the DS change if count of New Parameters is bigger than the Old Parameters.
                If NewParams.Count > Me.myOriginalAskParams.Count Then bParamsChanged = True
                ' Removing matched items from the clone leaves myOriginalAskParams unchanged.
                Dim OldParams As ArrayList = Me.myOriginalAskParams.Clone

                ' First pass: the first remaining new parameter is paired with an old one of the
                ' same column ID and operator invariant name, and both are removed. The first new
                ' parameter with no partner marks the set as changed and ends the pass.
                If bParamsChanged = False Then
                    bExit = ((NewParams.Count = 0) Or (OldParams.Count = 0))
                    While Not bExit
                        idx = 0
                        bGotOne = False
                        NewParam = NewParams(idx)
                        For iOldIdx = 0 To OldParams.Count - 1
                            OldParam = OldParams(iOldIdx)
                            If NewParam.Column.ColumnID = OldParam.Column.ColumnID And NewParam.Operator.InvariantName = OldParam.Operator.InvariantName Then
                                bGotOne = True
                                OldParams.RemoveAt(iOldIdx)
                                NewParams.RemoveAt(idx)
                                Exit For
                            End If
                        Next
                        If Not bGotOne Then
                            bParamsChanged = True
                            bExit = True
                        End If
                        bExit = bExit Or (NewParams.Count = 0) Or (OldParams.Count = 0)
                    End While
                End If

                ' Matching by column and operator ignores placement, so the first Parameter
                ' elements are also compared as XML, ignoring case. One present and one missing
                ' counts as a change; both missing does not.
                If bParamsChanged = False Then
                    'Even if all params found, we need to check params have not been moved
                    Dim eleNewParams As XmlNode = xmlDoc.SelectSingleNode("//DataStructures/DataStructure/Parameter")

                    If IsNothing(eleNewParams) OrElse IsNothing(eleOldParams) Then
                        bParamsChanged = Not (IsNothing(eleNewParams) AndAlso IsNothing(eleOldParams))
                    ElseIf Not eleNewParams.OuterXml.Equals(eleOldParams.OuterXml, StringComparison.CurrentCultureIgnoreCase) Then
                        bParamsChanged = True
                    End If
                End If

                If bParamsChanged Then
                    DBInfo.BreakSchedule(myID, "")
                End If
                ' Second pass uses the same pairing but skips unmatched new parameters by
                ' advancing idx, so OldParams ends up holding only stored parameters with no
                ' counterpart, including any left after the first pass stopped early.
                bExit = ((NewParams.Count = 0) Or (OldParams.Count = 0))
                idx = 0
                While Not bExit
                    bGotOne = False
                    NewParam = NewParams(idx)
                    For iOldIdx = 0 To OldParams.Count - 1
                        OldParam = OldParams(iOldIdx)
                        If NewParam.Column.ColumnID = OldParam.Column.ColumnID And NewParam.Operator.InvariantName = OldParam.Operator.InvariantName Then
                            bGotOne = True
                            OldParams.RemoveAt(iOldIdx)
                            NewParams.RemoveAt(idx)
                            Exit For
                        End If
                    Next
                    If Not bGotOne Then idx += 1
                    bExit = ((NewParams.Count = idx) Or (OldParams.Count = 0))
                End While
                'Old Parameters not bound
                For Each OldParam In OldParams
                    DBInfo.RemoveReportParameter(OldParam.ID)
                Next

            End If
        Catch ex As UnauthorizedAccessException
            If bNew Then
                DBInfo.DeleteReport(myID, "", False, "AH", "", "")
            End If

            Throw New InvalidOperationException("12")
        Catch ex As Exception
            If bNew Then
                DBInfo.DeleteReport(myID, "", False, "AH", "", "")
            End If

            DBInfo.WriteErrorLog(ex, True)

            Throw New InvalidOperationException("13")
        End Try
    End Sub
End Class
