' Holds one report definition in memory: an ordered set of data structures, an ordered list of
' report contents bound to them through ContainerDataID, and the currently active content and data
' structure that the editing calls act on. Data structures live in a keyed, 1-based Collection
' whose Index values mirror their positions. Contents live in a 0-based ArrayList whose ItemIndex
' values are 1-based positions. Reordering a data structure also moves the contiguous block of
' contents bound to it, so both orders stay aligned. A deep copy comes from a binary serialization
' round trip, and a rename edits the saved XML definition directly.
Imports System.IO
Imports System.Xml
Imports rdServer
Imports System.Globalization

''' <summary>
''' Stores a report within the definition system
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Partial Public Class ngReportMetadata
    Implements ICloneable

    Private Const NoData As Boolean = True

    ''' <summary>
    ''' Platform directory separator, used to build the path of the default report definition.
    ''' </summary>
    Private Shared SLASH As String = Path.DirectorySeparatorChar

#Region "DoNotSerialize Variables"
    'Not copied with memberwise clone, Do not serialize, do not copy to a non persisitent class that may be cloned
    Public PrintSettings As New PrintablePage  'To allow updates to a report object without refreshing all characteristics
    Public dtClasses As DataTable = Nothing 'Data from All Classes, columns are parentclasskey, childclasskey, relationtype
    'columns :Order,ParentClassKey, ChildClassKey, RelationType, Connected, MultipleParent, Populated, Current,ToPrint As String
    'Contain all classes either connected to the previous ones or not, further info after the first populated relations
    Public alAddedRelations As ArrayList = Nothing
#End Region

    Private myDBContext As DatabaseContext
    Private wizSettings As WizardSettings
    Private myID As Integer
    Private myOwnerUserID As Integer
    Private myModifiedUserID As Integer
    Private myRoles As String
    Private myFolderType As Integer
    Private myParentFolderID As Integer
    Private myName As String
    Private myDescription As String
    Private myVersion As String
    Private myExpirationDate As String
    Private myMobile As Integer = 0
    Private myStylesheet As String
    Private myBaseDataset As DataSet
    Private myDataStructures As New Collection
    Private myPreservedDataStructures As Collection
    ''' <summary>
    ''' Each content's ItemIndex is expected to equal its position plus one, and the contents of one
    ''' data structure are treated as one contiguous run; the move, delete and paste routines below
    ''' rely on and restore both rules.
    ''' </summary>
    Private myContents As New ArrayList
    ''' <summary>
    ''' Target of the table column editing calls; those calls raise NullReferenceException while
    ''' this is Nothing.
    ''' </summary>
    Private myActiveContent As BaseReportContent
    ''' <summary>
    ''' Target of the order column calls and the reference point for pasting and moving contents.
    ''' </summary>
    Private myActiveDataStructure As DataStructure
    Private mySessionParameters As New ahSessionParameterCollection
    Private myXMLStr As String
    Private myOriginalAskParams As New ArrayList
    ''' <summary>
    ''' 0 when the FormatExcel setting is "false", 2 for "excludedate", 1 for any other value; set
    ''' once in the constructor.
    ''' </summary>
    Private myFormatExcel As Byte
    Private myRecCntMsg As String
    Private myRecCntCls As String
    Public OldDatabaseID As Integer = 0
    Public DefaultDatabaseConnectionID As Integer = 0
    Private myMaxReportRecords As Integer
    Private myMaxListRecords As Integer
    Private myDesignTimeValidation As String
    Private myDefaultTemplate As String
    Private myDefaultTheme As String
    Private bIncludeNullsInAdminParams As Boolean = False

    ''' <summary>
    ''' Returns the deep copy made by the serialization round trip, typed as this class.
    ''' </summary>
    Public Function Clone() As ngReportMetadata
        Dim result As ngReportMetadata = CType(ICloneable_Clone(), ngReportMetadata)

        Return DirectCast(result, ngReportMetadata)
    End Function

    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        ' Serializes the whole object graph reachable from this instance, so every referenced
        ' object must be serializable or Serialize throws.
        Using ms As New IO.MemoryStream
            Dim b As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            b.Serialize(ms, Me)
            ' Serialize leaves the stream positioned at its end, so it must be rewound before
            ' Deserialize can read the graph back.
            ms.Seek(0, IO.SeekOrigin.Begin)
            Return b.Deserialize(ms)
        End Using
    End Function

#Region "Initialization"

    Public Sub New(ByVal Context As DatabaseContext)

        myDBContext = Context

        wizSettings = New WizardSettings
        ' Defaults are applied before the settings-driven fields, and PrintSettings must already
        ' exist because SetDefaultValues writes into it.
        SetDefaultValues()

        Dim zSettings As ahSettings = ahUtility.NewSettings
        bIncludeNullsInAdminParams = zSettings.IncludeNullsInFixedParameters

        ' Matching is case-insensitive through the invariant culture, so "ExcludeDate" also gives
        ' 2, while "true" or an empty value falls to 1.
        Select Case zSettings.FormatExcel.ToLower(CultureInfo.InvariantCulture)
            Case "false"
                myFormatExcel = 0
            Case "excludedate"
                myFormatExcel = 2
            Case Else
                myFormatExcel = 1
        End Select

    End Sub

    ''' <summary>
    ''' Renames a saved report without loading it: the definition file "ahReport" plus the ID (for
    ''' example "ahReport42" for ID 42) is read, edited and written back to the same folder. This
    ''' instance's mobile flag, not the ID, decides whether the mobile or the regular report folder
    ''' is used for both read and save. The in-memory name and description fields are left
    ''' unchanged.
    ''' </summary>
    Public Sub RenameReport(ByVal ReportID As Integer, ByVal Title As String, ByVal Description As String)
        Dim zXMLDoc As XmlDocument
        Dim zSettings As ahSettings = ahUtility.NewSettings
        Dim sAltDefFolder As String = zSettings.AltDefFolder
        Dim dm As New DefinitionManager(sAltDefFolder, zSettings.ExtDef)

        If IsMobileReport Then
            zXMLDoc = dm.GetXML(braviRen.FileManager.MOBILE_REPORT_FOLDER, "ahReport" & ReportID)
        Else
            zXMLDoc = dm.GetXML(braviRen.FileManager.REPORT_FOLDER, "ahReport" & ReportID)
        End If

        ' Every element tagged as the report title gets the new caption, so several title elements
        ' are all updated; if none match, nothing changes.
        For Each xDefaultParams As XmlElement In zXMLDoc.SelectNodes("//*[@ahFeature='ReportTitle']")
            xDefaultParams.SetAttribute("Caption", Title)
        Next
        For Each xDefaultParams As XmlElement In zXMLDoc.SelectNodes("//*[@ahFeature='ReportDescription']")
            xDefaultParams.SetAttribute("Caption", Description)
        Next
        ' The title also becomes the report name carried in each DefaultRequestParams element.
        For Each xDefaultParams As XmlElement In zXMLDoc.SelectNodes("//DefaultRequestParams")
            xDefaultParams.SetAttribute("ahReportName", Title)
        Next

        If IsMobileReport Then
            dm.SaveXML(braviRen.FileManager.MOBILE_REPORT_FOLDER, "ahReport" & ReportID, zXMLDoc)
        Else
            dm.SaveXML(braviRen.FileManager.REPORT_FOLDER, "ahReport" & ReportID, zXMLDoc)
        End If
    End Sub

    ''' <summary>
    ''' Resets identity and storage to a new private report, then sets paper size, portrait
    ''' orientation and page numbers on PrintSettings.
    ''' </summary>
    Private Sub SetDefaultValues()
        Dim PaperTypeStr As String

        myID = 0
        myParentFolderID = 0
        myFolderType = FileManager.FolderType.PrivateFolder
        myExpirationDate = ""

        PaperTypeStr = ahUtility.NewSettings.DefaultPageSize
        ' An empty DefaultPageSize setting falls back to Letter paper.
        If PaperTypeStr = String.Empty Then PaperTypeStr = "Letter"

        PrintSettings.PaperSize = New PaperType(PaperTypeStr, "")
        PrintSettings.Orientation = PrintablePage.PageOrientation.PORTRAIT
        PrintSettings.ShowPageNumber = True
    End Sub

    Public Sub LoadDefaultStructure(ByVal Roles As String)
        ' The path is rooted at the separator, for example "\App_Data\DefaultReport.xml" on
        ' Windows, and is passed with the roles and an empty third argument.
        InternalLoad(SLASH & "App_Data" & SLASH & "DefaultReport.xml", Roles, "")
    End Sub

    Public Sub LoadTemplate(ByVal TemplateName As String, ByVal Roles As String)
        InternalLoad(TemplateName, Roles, "")
    End Sub

#End Region


#Region "Structure and layout editing functions"
    Public Sub TableColumnMoveUp(ByVal idx As Integer)
        myActiveContent.TableColumnMoveUp(idx)
    End Sub

    Public Sub TableColumnMoveDown(ByVal idx As Integer)
        myActiveContent.TableColumnMoveDown(idx)
    End Sub

    Public Sub TableColumnSetPosition(ByVal existingIdx As Integer, ByVal newIdx As Integer)
        myActiveContent.TableColumnSetPosition(existingIdx, newIdx)
    End Sub

    Public Sub TableColumnDelete(ByVal idx As Integer, Optional ByVal skipCustom As Boolean = False)
        myActiveContent.TableColumnDelete(idx, skipCustom)
    End Sub

    Public Sub OrderColumnMoveUp(ByVal idx As Integer)
        myActiveDataStructure.OrderColumnMoveUp(idx)
    End Sub

    Public Sub OrderColumnMoveDown(ByVal idx As Integer)
        myActiveDataStructure.OrderColumnMoveDown(idx)
    End Sub

    ''' <summary>
    ''' Clears the used flag on every data structure before any structure or content marks columns,
    ''' so a mark made for one structure is never wiped by clearing a later one. Column links are
    ''' then recomputed from the updated usage.
    ''' </summary>
    Public Sub UpdateColumnUsage()
        Dim cl As New ahMetadata(myDBContext.MetadataConnection)
        For Each ds As DataStructure In myDataStructures
            ds.SetColumnsUnused()
        Next
        For Each ds As DataStructure In myDataStructures
            ds.MarkUsedColumns()
        Next
        For Each brc As BaseReportContent In myContents
            brc.MarkUsedColumns()
        Next

        ResolveObjectColumnLinks()
    End Sub

    ''' <summary>
    ''' Each data structure resolves its aliases first; only table contents then recompute their
    ''' calculation definitions from the updated aliases.
    ''' </summary>
    Public Sub ResolveAliasesAndDefinitions()
        Dim cl As New ahMetadata(myDBContext.MetadataConnection)
        Dim brc As BaseReportContent
        For Each ds As DataStructure In DataStructures
            ds.ResolveAliasesAndDefinitions()
        Next

        'update of the aliases for the replacement name
        For Each brc In myContents
            If brc.ContentType = ahUtility.ContentType.CT_Table Then
                brc.ResolveCalculationDefinitions()
            End If
        Next
    End Sub

    Public Sub ResolveActiveContentDefinitions()
        ' Does nothing when no content is active.
        If Not IsNothing(myActiveContent) Then
            myActiveContent.ResolveCalculationDefinitions()
        End If
    End Sub

    ''' <summary>
    ''' Picks the link-gathering call by content type; contents that are not tables, crosstabs,
    ''' charts or heat maps are skipped.
    ''' </summary>
    Public Sub ResolveObjectColumnLinks()
        'perform the update for all the data objects
        Dim ad As New ahMetadata(myDBContext.MetadataConnection)
        Dim zCnt As BaseReportContent

        For Each zCnt In myContents
            If zCnt.ContentType = ahUtility.ContentType.CT_Table Then
                zCnt.GetLinkSelectColumns(ad)
            ElseIf zCnt.ContentType = ahUtility.ContentType.CT_Crosstab Then
                zCnt.GetCrosstabLinkSelectColumns(ad)
            ElseIf zCnt.ContentType = ahUtility.ContentType.CT_Chart Then
                zCnt.GetLinksForChart(ad)
            ElseIf zCnt.ContentType = ahUtility.ContentType.CT_HeatMap Then
                zCnt.GetLinksForHeatmap(ad)
            End If
        Next
    End Sub

    Public Sub ResetOriginalObjectIDs()
        Dim zDAta As DataStructure

        For Each zDAta In DataStructures
            zDAta.ResetOriginalObjectIDs()
        Next
    End Sub

#Region "Objects Clipboard Functions"
    ''' <summary>
    ''' Scans contents in order and returns the 1-based position of the first one whose
    ''' ContainerDataID equals the structure's ID, or 0 when the list is empty or nothing matches.
    ''' For containers [A, B, B, C] and structure B the result is 2.
    ''' </summary>
    Private Function FirstContentIndex(ByRef ds As DataStructure) As Integer
        Dim iRet As Integer = 0
        Dim iIdx As Integer
        Dim zBRC As BaseReportContent

        If myContents.Count > 0 Then
            iIdx = 1
            zBRC = myContents(iIdx - 1)
            ' The loop stops either on a match or at the last item, so the check after it is
            ' needed to tell a match at the end from no match.
            Do While zBRC.ContainerDataID <> ds.ID And iIdx < myContents.Count
                iIdx = iIdx + 1
                zBRC = myContents(iIdx - 1)
            Loop
            If zBRC.ContainerDataID = ds.ID Then
                iRet = iIdx
            End If
        End If

        Return iRet
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the last content in the run that starts at FirstIndex, or at
    ''' FirstContentIndex when FirstIndex is negative; 0 stays 0. For [A, B, B, C] and B starting at
    ''' 2, the walk reaches C at 4 and returns 3. For [A, B, B] it stops at 3 on a match and returns
    ''' 3. Only the first contiguous run counts.
    ''' </summary>
    Private Function LastContentIndex(ByRef ds As DataStructure, _
                                      Optional ByVal FirstIndex As Integer = -1) As Integer
        Dim iRet As Integer
        Dim iIdx As Integer
        Dim zBRC As BaseReportContent

        iRet = FirstIndex
        If iRet < 0 Then
            iRet = FirstContentIndex(ds)
        End If

        ' A run that starts at the last position cannot extend, so it is returned unchanged.
        If iRet > 0 AndAlso iRet <> myContents.Count Then
            iIdx = iRet + 1
            zBRC = myContents(iIdx - 1)
            Do While zBRC.ContainerDataID = ds.ID And iIdx < myContents.Count
                iIdx = iIdx + 1
                zBRC = myContents(iIdx - 1)
            Loop
            If zBRC.ContainerDataID <> ds.ID Then
                iRet = iIdx - 1
            Else
                iRet = iIdx
            End If
        End If

        Return iRet
    End Function

    ''' <summary>
    ''' To copy a brc for later pasting
    ''' </summary>
    ''' <param name="idx">integer with the index on the myContents collection that nobody will start from 1</param>
    ''' <returns>a copy of the indexed object or null if invalid</returns>
    ''' <remarks>Use this one just to invoque it</remarks>
    Public Function BRCCopy(Optional ByVal idx As Integer = -1) As BaseReportContent
        Dim zRet As BaseReportContent = Nothing

        If idx > -1 Then
            zRet = CType(myContents.Item(idx), BaseReportContent).Clone
        Else
            zRet = myActiveContent.Clone
        End If

        Return zRet
    End Function

    ''' <summary>
    ''' To copy a ds for later pasting
    ''' </summary>
    ''' <param name="idx">integer with the index on the dataStructure collection that nobody will start from 1</param>
    ''' <returns>a copy of the indexed object or null if invalid</returns>
    ''' <remarks>Use this one just to invoque it</remarks>
    Public Function DataCopy(Optional ByVal idx As Integer = -1) As DataStructure
        Dim zRet As DataStructure = Nothing

        If idx > -1 Then
            zRet = CType(myDataStructures.Item(idx), DataStructure).Clone
        Else
            zRet = myActiveDataStructure.Clone
        End If

        Return zRet
    End Function

    ''' <summary>
    ''' To paste a copy from the clipboard
    ''' </summary>
    ''' <param name="brc">the content to be pasted</param>
    ''' <param name="MultiData">if has to maintain the previous data </param>
    ''' <param name="ds">the data structure to be used in case of multidata</param>
    ''' <param name="errMessage">reference for return error message</param>
    ''' <remarks></remarks>
    Public Sub BRCPaste(ByRef brc As BaseReportContent, _
                        ByVal MultiData As Boolean, _
                        ByRef ds As DataStructure, _
                        ByRef ErrMessage As String)
        Dim iPos As Integer = 0
        Dim cnt As Integer = myContents.Count
        Dim i As Integer
        Dim zBRC As BaseReportContent

        'error checking
        If cnt = 0 Then
            iPos = 1
        Else
            Select Case brc.ContentType
                Case ahUtility.ContentType.CT_Header
                    If CType(myContents.Item(0), BaseReportContent).ContentType = ahUtility.ContentType.CT_Header Then
                        ErrMessage = "This report already has a Header element."
                    Else
                        iPos = 1
                    End If
                Case ahUtility.ContentType.CT_Exports
                    If CType(myContents.Item(cnt - 1), BaseReportContent).ContentType = ahUtility.ContentType.CT_Exports Then
                        ErrMessage = "This report already has an Export element."
                    Else
                        iPos = cnt + 1
                    End If
                Case Else
                    If CType(myContents.Item(cnt - 1), BaseReportContent).ContentType = ahUtility.ContentType.CT_Exports Then
                        iPos = cnt
                    Else
                        iPos = cnt + 1
                    End If
            End Select
        End If

        ' ErrMessage is ByRef and only ever set here, so the caller must pass it empty, or
        ' Nothing, for the paste to go ahead.
        If ErrMessage = "" Then 'if it has no error yet
            'check for the data
            If brc.DataStructureID <> "AHNoData" Then

                ' When the active structure is Modified, the pasted content binds to the active
                ' one or, for a multi-data paste of a structure that is not a copy of it, to the
                ' pasted structure appended at the end. When the active structure is not Modified,
                ' the pasted structure replaces it in place.
                If myActiveDataStructure.Modified Then
                    If myActiveDataStructure.IsCopy(ds) Then 'if it's the same content structure we continue
                        'unless is a multidata
                        brc.DataStructure = myActiveDataStructure
                        brc.DataStructureID = myActiveDataStructure.ID
                    Else
                        If MultiData Then
                            'multidata
                            ds.Index = myDataStructures.Count + 1 'the new index
                            myDataStructures.Add(ds, ds.ID)
                            brc.DataStructure = ds
                            brc.DataStructureID = ds.ID
                        Else
                            brc.DataStructure = myActiveDataStructure
                            brc.DataStructureID = myActiveDataStructure.ID
                        End If


                    End If
                Else
                    'the position for the new ds
                    i = myActiveDataStructure.Index
                    'the deletion
                    myDataStructures.Remove(i)
                    'the insertion
                    ds.Index = i
                    ' Collection.Add with a Before key keeps the replacement at the removed
                    ' structure's position; when that position was the last one, it is appended
                    ' instead.
                    If i <= myDataStructures.Count Then
                        myDataStructures.Add(ds, ds.ID, CType(myDataStructures.Item(i), DataStructure).ID)
                    Else
                        myDataStructures.Add(ds, ds.ID)
                    End If
                    'the update of indexes
                    For i = i + 1 To myDataStructures.Count
                        CType(myDataStructures.Item(i), DataStructure).Index = i
                    Next
                    brc.DataStructure = ds
                    brc.DataStructureID = ds.ID
                End If

            End If

            'insert of the brc 
            For i = iPos - 1 To myContents.Count - 1
                zBRC = CType(myContents.Item(i), BaseReportContent)
                zBRC.ItemIndex = zBRC.ItemIndex + 1
            Next

            'in the brc success
            If brc.MayMove Then
                brc.ContainerDataID = myActiveDataStructure.ID
            End If
            brc.ItemIndex = iPos
            ' Item IDs are chosen so they never collide with any existing content's ItemID.
            brc.ItemID = UniqueReportContentItemID()
            ' ArrayList positions are 0-based, so the 1-based position iPos is inserted at iPos -
            ' 1.
            myContents.Insert(iPos - 1, brc)
            myActiveContent = brc
            SetActiveData()
        End If
    End Sub

#End Region
#End Region

#Region "Data Management Functions"

    ''' <summary>
    ''' Moves the data structure at 1-based position oldIdx to newIdx, renumbers the structures in
    ''' between, and then moves the moved structure's contents so the contents stay grouped in data
    ''' order.
    ''' </summary>
    Public Sub MoveData(ByVal oldIdx As Integer, ByVal newIdx As Integer)
        Dim ds As DataStructure
        Dim dsPrev As DataStructure
        Dim i As Integer
        Dim iFirstPrev As Integer
        Dim iLast As Integer
        Dim iFirst As Integer

        ds = myDataStructures.Item(oldIdx)
        ' Moving up: the structure is reinserted before the one at newIdx. iFirst becomes the
        ' first content position of the earliest shifted structure that has contents, and the
        ' moved block is carried there item by item. With structures A, B, C, contents [A1, B1,
        ' B2, C1] and C moved from 3 to 1, iFirst is 1, C1 goes from 4 to 1, and the result is
        ' [C1, A1, B1, B2].
        If oldIdx > newIdx Then 'moveup
            dsPrev = myDataStructures.Item(newIdx)
            myDataStructures.Remove(ds.ID)
            myDataStructures.Add(ds, ds.ID, dsPrev.ID)

            iFirst = 0
            For i = newIdx To oldIdx
                dsPrev = myDataStructures.Item(i)
                dsPrev.Index = i
                If i <> newIdx AndAlso iFirst = 0 Then
                    iFirst = FirstContentIndex(dsPrev)
                End If
            Next
            iFirstPrev = FirstContentIndex(ds)
            If iFirst > 0 And iFirstPrev > 0 Then
                iLast = LastContentIndex(ds, iFirstPrev)
                For i = iFirstPrev To iLast
                    ' Each item is moved from later to earlier, so the not-yet-moved items of the
                    ' block keep their positions and i stays valid.
                    ContentMoveUp(i, iFirst + i - iFirstPrev)
                Next
            End If

        Else   'movedown
            ' Moving down: newIdx is taken as the position the structure should land before, so it
            ' is reinserted after the item at newIdx - 1.
            newIdx = newIdx - 1
            dsPrev = myDataStructures.Item(newIdx)
            myDataStructures.Remove(ds.ID)
            myDataStructures.Add(ds, ds.ID, , dsPrev.ID)

            iFirstPrev = 0
            iLast = 0
            ' iLast ends as the last content position of the last shifted structure that has
            ' contents. Those contents are then moved ahead of the moved block. With A, B, C,
            ' contents [A1, A2, B1, C1] and A moved from 1 to 3, iLast is 3, B1 moves to 1, and
            ' the result is [B1, A1, A2, C1].
            For i = oldIdx To newIdx
                dsPrev = myDataStructures.Item(i)
                dsPrev.Index = i
                If i <> newIdx Then
                    iFirst = FirstContentIndex(dsPrev)
                    If iFirst > 0 Then iLast = LastContentIndex(dsPrev, iFirst)
                End If
            Next
            iFirst = FirstContentIndex(ds)
            If iFirst > 0 And iLast > 0 Then
                iFirstPrev = LastContentIndex(ds, iFirst)
                For i = iFirstPrev + 1 To iLast
                    ContentMoveUp(i, iFirst + i - iFirstPrev - 1)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' dataIdx plays no part; the direction of the move only selects which helper performs it.
    ''' </summary>
    Public Sub MoveContent(ByVal dataIdx As Integer, ByVal oldIdx As Integer, ByVal relNewIdx As Integer)

        If oldIdx > relNewIdx Then
            ContentMoveUp(oldIdx, relNewIdx)
        Else
            ContentMoveDown(oldIdx, relNewIdx)
        End If

    End Sub

    ''' <summary>
    ''' Swaps the structure at 1-based idx with the one above it, then moves its content block in
    ''' front of the other's one item at a time. [A1, B1, B2] with B moved up becomes [B1, A1, B2]
    ''' and then [B1, B2, A1]. If either structure has no contents, only the data order changes.
    ''' </summary>
    Public Sub DataMoveUp(ByVal idx As Integer)
        Dim ds1 As DataStructure
        Dim ds2 As DataStructure
        Dim iFirstPrev As Integer
        Dim iLastPrev As Integer
        Dim iFirst As Integer
        Dim iLast As Integer
        Dim i As Integer

        ds1 = myDataStructures.Item(idx)
        idx = idx - 1
        ds2 = myDataStructures.Item(idx)

        myDataStructures.Remove(ds1.ID)
        myDataStructures.Add(ds1, ds1.ID, ds2.ID)
        ds1.Index = idx
        ds2.Index = idx + 1

        iFirstPrev = FirstContentIndex(ds2)
        If iFirstPrev > 0 Then
            iFirst = FirstContentIndex(ds1)
            If iFirst > 0 Then
                iLastPrev = LastContentIndex(ds2, iFirstPrev)
                iLast = LastContentIndex(ds1, iFirst)
                For i = iFirst To iLast
                    ContentMoveUp(i, iFirstPrev + i - iFirst)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Swaps the structure at 1-based idx with the one below it, then moves the lower structure's
    ''' content block in front. [A1, A2, B1] with A moved down becomes [B1, A1, A2].
    ''' </summary>
    Public Sub DataMoveDown(ByVal idx As Integer)
        Dim ds1 As DataStructure
        Dim ds2 As DataStructure
        Dim iFirstPrev As Integer
        Dim iLastPrev As Integer
        Dim iFirst As Integer
        Dim iLast As Integer
        Dim i As Integer

        ds1 = myDataStructures.Item(idx)
        idx = idx + 1
        ds2 = myDataStructures.Item(idx)

        myDataStructures.Remove(ds1.ID)
        myDataStructures.Add(ds1, ds1.ID, , ds2.ID)
        ds1.Index = idx
        ds2.Index = idx - 1

        iFirstPrev = FirstContentIndex(ds2)
        If iFirstPrev > 0 Then
            iFirst = FirstContentIndex(ds1)
            If iFirst > 0 Then
                iLastPrev = LastContentIndex(ds2, iFirstPrev)
                iLast = LastContentIndex(ds1, iFirst)
                For i = iFirstPrev To iLastPrev
                    ContentMoveUp(i, iFirst + i - iFirstPrev)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the data structure at 1-based idx together with its contiguous block of contents,
    ''' then renumbers contents and structures and, if it was active, chooses a new active structure
    ''' and content.
    ''' </summary>
    Public Sub DataDelete(ByVal idx As Integer)
        Dim deleteActive As Boolean
        Dim i As Integer
        Dim brc As BaseReportContent
        Dim ds As DataStructure
        Dim iFirst As Integer
        Dim iLast As Integer

        deleteActive = (idx = myActiveDataStructure.Index)

        ds = myDataStructures.Item(idx)
        iFirst = FirstContentIndex(ds)
        If iFirst > 0 Then
            iLast = LastContentIndex(ds, iFirst)
            ' Removes from the end of the block backward, so the positions still to be removed are
            ' not shifted by earlier removals.
            For i = iLast To iFirst Step -1
                myContents.RemoveAt(i - 1)
            Next
            For i = iFirst To myContents.Count
                CType(myContents.Item(i - 1), BaseReportContent).ItemIndex = i
            Next
        End If
        myDataStructures.Remove(ds.ID)
        For i = ds.Index To myDataStructures.Count
            CType(myDataStructures.Item(i), DataStructure).Index = i
        Next
        If deleteActive Then
            ' The deleted structure was active, so its Index is the vacated position. The
            ' structure now there, the next one, becomes active; the last one is used when the
            ' deleted one was last, and Nothing when none remain.
            If myActiveDataStructure.Index <= myDataStructures.Count Then
                myActiveDataStructure = CType(myDataStructures.Item(myActiveDataStructure.Index), DataStructure)
            Else
                If myDataStructures.Count = 0 Then
                    myActiveDataStructure = Nothing
                Else
                    myActiveDataStructure = CType(myDataStructures.Item(myDataStructures.Count), DataStructure)
                End If
            End If
            If Not IsNothing(myActiveDataStructure) Then
                ' A Modified structure gets the first content bound to it as active content. If
                ' none is bound, the previous active content is kept. A structure that is not
                ' Modified leaves no active content.
                If myActiveDataStructure.Modified Then
                    'selecting the first with an assigned data
                    For Each brc In myContents
                        If brc.ContainerDataID = myActiveDataStructure.ID Then
                            myActiveContent = brc
                            Exit Sub
                        End If
                    Next
                Else
                    myActiveContent = Nothing
                End If
            Else
                ' With no data structures left, the first remaining content becomes active.
                If myContents.Count > 0 Then
                    myActiveContent = CType(myContents.Item(0), BaseReportContent)
                End If
            End If
        End If
    End Sub

#End Region

#Region "Content Management Functions"
    ''' <summary>
    ''' Removes the item at 1-based MoveFrom and inserts it at 1-based MoveTo, counted after the
    ''' removal, then renumbers every ItemIndex. This overload and ContentMoveDown(MoveFrom, MoveTo)
    ''' perform the same steps.
    ''' </summary>
    Private Sub ContentMoveUp(ByVal MoveFrom As Integer, ByVal MoveTo As Integer)
        Dim brc As BaseReportContent
        Dim i As Integer

        brc = CType(myContents.Item(MoveFrom - 1), BaseReportContent)
        myContents.RemoveAt(MoveFrom - 1)
        myContents.Insert(MoveTo - 1, brc)

        For i = 0 To myContents.Count - 1
            CType(myContents(i), BaseReportContent).ItemIndex = i + 1
        Next
    End Sub

    ''' <summary>
    ''' MoveTo counts positions after the removal: [a, b, c, d] with a moved from 1 to 3 gives [b,
    ''' c, a, d].
    ''' </summary>
    Private Sub ContentMoveDown(ByVal MoveFrom As Integer, ByVal MoveTo As Integer)
        Dim brc As BaseReportContent
        Dim i As Integer

        brc = CType(myContents.Item(MoveFrom - 1), BaseReportContent)
        myContents.RemoveAt(MoveFrom - 1)
        myContents.Insert(MoveTo - 1, brc)

        For i = 0 To myContents.Count - 1
            CType(myContents(i), BaseReportContent).ItemIndex = i + 1
        Next
    End Sub

    ''' <summary>
    ''' Swaps the content at 1-based idx with the one before it, so idx must be at least 2. For idx
    ''' 3, the item at list index 2 is reinserted at index 1, then gets ItemIndex 2 and the
    ''' displaced one gets 3. Only these two ItemIndex values change.
    ''' </summary>
    Public Sub ContentMoveUp(ByVal idx As Integer)
        Dim brc1 As BaseReportContent
        Dim brc2 As BaseReportContent

        brc1 = CType(myContents.Item(idx - 1), BaseReportContent)
        idx = idx - 1
        brc2 = CType(myContents.Item(idx - 1), BaseReportContent)

        myContents.RemoveAt(idx)
        myContents.Insert(idx - 1, brc1)
        brc1.ItemIndex = idx
        brc2.ItemIndex = idx + 1
    End Sub

    ''' <summary>
    ''' Swaps the content at 1-based idx with the one after it, so idx must be below the count. For
    ''' idx 2, the item at list index 1 is reinserted at index 2, then gets ItemIndex 3 and the
    ''' displaced one gets 2.
    ''' </summary>
    Public Sub ContentMoveDown(ByVal idx As Integer)
        Dim brc1 As BaseReportContent
        Dim brc2 As BaseReportContent

        brc1 = CType(myContents.Item(idx - 1), BaseReportContent)
        idx = idx - 1
        brc2 = CType(myContents.Item(idx + 1), BaseReportContent)

        myContents.RemoveAt(idx)
        myContents.Insert(idx + 1, brc1)
        brc1.ItemIndex = idx + 2
        brc2.ItemIndex = idx + 1
    End Sub

    ''' <summary>
    ''' Deletes the content at 1-based idx, renumbers the ones after it, and moves the active
    ''' content to a neighbor when the deleted one was active.
    ''' </summary>
    Public Sub ContentDelete(ByVal idx As Integer)
        Dim DeleteActive As Boolean = False
        Dim i As Integer

        If Not IsNothing(myActiveContent) Then
            DeleteActive = (idx = myActiveContent.ItemIndex)
        End If

        idx = idx - 1
        If idx < myContents.Count Then
            myContents.RemoveAt(idx)
            For i = idx To myContents.Count - 1
                CType(myContents.Item(i), BaseReportContent).ItemIndex = i + 1
            Next

            ' When the last item was removed, the position steps back so it points at the new last
            ' item. Deleting item 3 of 3 makes the new item 2 active, and deleting the only item
            ' leaves -1, so the active content becomes Nothing.
            If idx = myContents.Count Then idx = idx - 1
        End If

        If DeleteActive Then
            If idx > -1 Then
                myActiveContent = CType(myContents.Item(idx), BaseReportContent)
            Else
                myActiveContent = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tries candidates from the content count plus one upward until no content uses the candidate
    ''' as its ItemID. With three contents holding IDs 1, 4 and 5, it tries 4 and 5 and returns 6.
    ''' </summary>
    Private Function UniqueReportContentItemID() As Integer
        Dim iCnt As Integer = 0
        Dim brc As BaseReportContent
        Dim found As Boolean = False
        Dim startCnt As Integer

        startCnt = myContents.Count + 1
        Do While Not found
            iCnt = startCnt
            found = True
            For Each brc In myContents
                If brc.ItemID = iCnt Then
                    found = False
                    Exit For
                End If
            Next
            startCnt = startCnt + 1
        Loop

        UniqueReportContentItemID = iCnt
    End Function

    ''' <summary>
    ''' Same search as for content item IDs, but the candidate is compared as a decimal string
    ''' against the data structures' string IDs, so IDs that are not decimal numbers never block a
    ''' candidate.
    ''' </summary>
    Private Function UniqueDataStructureID() As String
        Dim iCnt As String = ""
        Dim ds As DataStructure
        Dim found As Boolean = False
        Dim startCnt As Integer

        startCnt = myDataStructures.Count + 1
        Do While Not found
            iCnt = startCnt.ToString
            found = True
            For Each ds In myDataStructures
                If ds.ID = iCnt Then
                    found = False
                    Exit For
                End If
            Next
            startCnt = startCnt + 1
        Loop
        UniqueDataStructureID = iCnt
    End Function
#End Region

End Class
