' Builds, validates, saves and queries ad hoc report metadata. ToXML wraps the serialized data
' structures and contents in a fixed XML skeleton. SavePreview runs Validate and ToXML, writes a
' preview file for each session and caches the AdhocMetadata fragment in myXMLStr, which the XML
' property reuses. UpdateUsedEntities gathers de-duplicated ID lists from the contents and ask
' parameters and writes them to the metadata repository. GetDistinctValuesForColumn picks a
' connection and builds a distinct-values query through GetQuery2, GetQuery or the
' stored-procedure builder. AdminParamHandler adds each object's admin filters to whichever
' builder is in use.
Imports System.Xml
Imports System.Web

Partial Public Class ngReportMetadata
    Implements ICloneable
#Region "Persistent:"
    'Persistent data - directly saved to the repository:
#End Region
#Region "Structural:"
    'Data saved as XML:
#End Region
#Region "Public:"
    'Create/edit/validate/save AdHoc report metadata
#End Region

#Region "Expressions"
    ''' <summary>
    ''' Walks every content and then every ask parameter, collecting comma-separated, de-duplicated
    ''' ID lists of databases, objects, columns, relations, admin filters, appearances and formats.
    ''' It then sends them with the report header fields to ahMetadata.UpdateReport. Each list
    ''' starts as "," and every ID is appended followed by a comma, so a membership test on ","
    ''' &amp; ID &amp; "," cannot mistake 1 for part of 12.
    ''' </summary>
    Private Sub UpdateUsedEntities()
        Dim iCount As Integer
        Dim sDataStructures As String = ","
        Dim sDatabases As String = ","
        Dim sObjects As String = ","
        Dim sColumns As String = ","
        Dim sRelations As String = ","
        Dim sAdmins As String = ","
        Dim sAppearances As String = ","
        Dim sFormats As String = ","
        Dim sID As String
        Dim myContent As BaseReportContent
        Dim ds As DataStructure
        Dim md As New ahMetadata(myDBContext.MetadataConnection)
        Dim sa() As String
        ' The data-format table is loaded once here and reused for every GetFormatID lookup below.
        Dim dt As DataTable = md.GetDataFormats()

        For Each myContent In myContents
            ' A data structure shared by several contents is scanned only once. A no-data content
            ' skips this block but still reaches the Select Case for its formats and appearances.
            If myContent.DataStructureID <> "AHNoData" AndAlso Not sDataStructures.Contains("," & myContent.DataStructureID & ",") Then
                ds = myContent.DataStructure
                sDataStructures += myContent.DataStructureID & ","
                ' An empty UsedDatabases splits to one empty item and makes the list ",,". The
                ' trimming at the end reduces that to an empty string.
                sa = ds.UsedDatabases.Split(",")
                For Each sID In sa
                    If Not sDatabases.Contains("," & sID & ",") Then sDatabases += sID & ","
                Next
                sa = ds.UsedObjects.Split(",")
                For Each sID In sa
                    If Not sObjects.Contains("," & sID & ",") Then sObjects += sID & ","
                Next
                sa = ds.UsedColumns.Split(",")
                For Each sID In sa
                    If Not sColumns.Contains("," & sID & ",") Then sColumns += sID & ","
                Next
                sa = ds.GetRelationIDs
                For Each sID In sa
                    ' Relation ID "0" is never recorded, here or for formats and appearances.
                    If Not sRelations.Contains("," & sID & ",") AndAlso sID <> "0" Then sRelations += sID & ","
                Next
            End If
            Select Case myContent.ContentType
                Case ahUtility.ContentType.CT_Table
                    Dim tcs As ArrayList = myContent.GetTableColumns
                    Dim tc As TableColumn
                    For Each tc In tcs
                        ' Format text is mapped to an ID through the data-format table. Both the
                        ' column format and every summary aggregation format are recorded.
                        sID = GetFormatID(dt, tc.Format)
                        If Not sFormats.Contains("," & sID & ",") AndAlso sID <> "0" Then sFormats += sID & ","
                        Dim aggreg As ahSummary
                        For Each aggreg In tc.Summary
                            sID = GetFormatID(dt, aggreg.AggregationFormat)
                            If Not sFormats.Contains("," & sID & ",") AndAlso sID <> "0" Then sFormats += sID & ","
                        Next
                        If tc.Appearance.Count > 0 Then
                            For Each oncl As ngConditionalClass In tc.Appearance
                                ' The conditional class ID goes through an Integer so it is
                                ' compared as its plain decimal text.
                                iCount = oncl.ConditionClassID
                                sID = iCount.ToString
                                If Not sAppearances.Contains("," & sID & ",") AndAlso sID <> "0" Then sAppearances += sID & ","
                            Next
                        End If
                    Next
                Case ahUtility.ContentType.CT_Crosstab
                    ' For a crosstab, the label format of each row-label column is recorded, along
                    ' with the value, summary-column and summary-row formats of each value column.
                    Dim xtab As ngCrosstab = myContent.GetCrosstab
                    For Each rowLabel As ngCrosstabLabelColumn In xtab.LabelColumns
                        sID = GetFormatID(dt, rowLabel.LabelFormat)
                        If Not sFormats.Contains("," & sID & ",") AndAlso sID <> "0" Then sFormats += sID & ","
                    Next
                    For Each value As ngCrosstabValueColumn In xtab.ValueColumns
                        sID = GetFormatID(dt, value.ValueFormat)
                        If Not sFormats.Contains("," & sID & ",") AndAlso sID <> "0" Then sFormats += sID & ","
                        sID = GetFormatID(dt, value.SummaryColFormat)
                        If Not sFormats.Contains("," & sID & ",") AndAlso sID <> "0" Then sFormats += sID & ","
                        sID = GetFormatID(dt, value.SummaryRowFormat)
                        If Not sFormats.Contains("," & sID & ",") AndAlso sID <> "0" Then sFormats += sID & ","
                    Next
                Case ahUtility.ContentType.CT_Label
                    sID = myContent.Label.AppearanceID.ToString
                    If Not sAppearances.Contains("," & sID & ",") AndAlso sID <> "0" Then sAppearances += sID & ","
                Case ahUtility.ContentType.CT_Image
                    sID = myContent.Image.AppearanceID.ToString
                    If Not sAppearances.Contains("," & sID & ",") AndAlso sID <> "0" Then sAppearances += sID & ","
            End Select
        Next
        Dim ngp As ngParameter
        Dim pars As ngParameterCollection = AskParameters
        For Each ngp In pars
            ' Only parameters whose operator reports NumberOfValues of 5 contribute. Their Value
            ' is recorded as an admin ID and used as a FilterID to find the filter row.
            If ngp.Operator.NumberOfValues = 5 Then
                sID = ngp.Value
                If Not sAdmins.Contains("," & sID & ",") Then sAdmins += sID & ","
                ' Only the first matching filter row is used. A JoinRelationID greater than zero
                ' adds that relation to the relation list.
                Dim drga() As DataRow = md.GetFiltersForNG(ngp.Column.ParentObject.ObjectID, ngp.Column.ColumnID).Select("FilterID=" & ngp.Value)
                If drga.Length > 0 Then
                    Dim dr As DataRow = drga(0)
                    Dim iRelationOrd As Integer = dr("JoinRelationID")
                    If iRelationOrd > 0 Then
                        sID = dr("JoinRelationID").ToString 'sID should be used for Metadata saving and should be relation ID NOT Order
                        If Not sRelations.Contains("," & sID & ",") AndAlso sID <> "0" Then sRelations += sID & ","
                    End If
                End If
            End If
        Next
        ' Every list still holds at least its leading comma, so removing the last character cannot
        ' fail. For example, ",3,7," becomes ",3,7" and then "3,7" below, while an untouched ","
        ' becomes "" and the Substring is skipped.
        sDatabases = sDatabases.Remove(sDatabases.Length - 1)
        sObjects = sObjects.Remove(sObjects.Length - 1)
        sColumns = sColumns.Remove(sColumns.Length - 1)
        sRelations = sRelations.Remove(sRelations.Length - 1)
        sAdmins = sAdmins.Remove(sAdmins.Length - 1)
        sAppearances = sAppearances.Remove(sAppearances.Length - 1)
        sFormats = sFormats.Remove(sFormats.Length - 1)
        If sDatabases.Length > 0 Then sDatabases = sDatabases.Substring(1)
        If sObjects.Length > 0 Then sObjects = sObjects.Substring(1)
        If sColumns.Length > 0 Then sColumns = sColumns.Substring(1)
        If sRelations.Length > 0 Then sRelations = sRelations.Substring(1)
        If sAdmins.Length > 0 Then sAdmins = sAdmins.Substring(1)
        If sAppearances.Length > 0 Then sAppearances = sAppearances.Substring(1)
        If sFormats.Length > 0 Then sFormats = sFormats.Substring(1)

        ' Sends the trimmed lists together with the report's ID, name, description, user,
        ' expiration date and the mobile flag converted to a byte.
        md.UpdateReport(myID, myName, Description, UserID, "0", sDatabases, sObjects, sColumns _
            , sRelations, sAdmins, sAppearances, sFormats, True, myExpirationDate, CByte(myMobile))
    End Sub

    ''' <summary>
    ''' Validates in preview mode, which skips the owner check, then serializes and refreshes
    ''' myXMLStr so the XML property returns this state. The file name includes the session ID so
    ''' concurrent sessions keep separate previews. A denied write raises code "12". Any other
    ''' failure raises code "13", including a missing HttpContext outside a web request, and the
    ''' original exception is not kept.
    ''' </summary>
    Public Sub SavePreview(ByVal AltPath As String)
        'this function validates the metadata, generates the XML version and then
        'saves the report into an xml preview file
        Validate(True)
        Dim xDoc As XmlDocument = ToXML()
        ' The fragment is located under the root element named by GetRootElementName, the same
        ' path the XML property uses.
        myXMLStr = xDoc.SelectSingleNode("/" & GetRootElementName() & "/AdhocMetadata").OuterXml
        Try
            Dim fm As New braviRen.FileManager
            'save the original report
            fm.SaveXML(SLASH & "_Definitions" & SLASH & "_Reports" & SLASH & "ahPreview" & HttpContext.Current.Session.SessionID & ".cyrefen", xDoc, AltPath)
        Catch ex As System.UnauthorizedAccessException
            Throw New InvalidOperationException("12")
        Catch ex As Exception
            Throw New InvalidOperationException("13")
        End Try
    End Sub

    ''' <summary>
    ''' With isData set, the result is true only if the active data structure has no error message
    ''' and has a primary object. Otherwise the active content is checked. A content error gives
    ''' false. A no-data content gives true at once. An invalid structure, or one with no available
    ''' columns, gives false. Any remaining case defers to the content's own isObjectValid.
    ''' </summary>
    Public Function IsObjectValid(ByVal isData As Boolean) As Boolean
        IsObjectValid = False
        If isData Then
            If myActiveDataStructure.ErrorMessage = "" AndAlso Not IsNothing(myActiveDataStructure.PrimaryObject) Then
                IsObjectValid = True
            End If
        Else
            If myActiveContent.ErrorMessage = "" Then
                If myActiveContent.DataStructureID <> "AHNoData" Then
                    If myActiveDataStructure.ErrorMessage = "" AndAlso Not IsNothing(myActiveDataStructure.PrimaryObject) Then
                        If myActiveDataStructure.AvailableColumns(False).Count = 0 Then
                            IsObjectValid = False
                        Else
                            IsObjectValid = myActiveContent.isObjectValid()
                        End If
                    End If
                Else
                    Return True
                End If
            End If
        End If
    End Function
#End Region
#Region "Helper:"
    ''' <summary>
    ''' The owner check runs only outside preview, and an owner ID below 1 raises code "3". A name
    ''' of length 0 raises "4"; Len of Nothing is also 0. Each distinct data structure is checked
    ''' once for an error message ("10"). Contents then validate themselves in collection order, and
    ''' the first failure stops the loop.
    ''' </summary>
    Private Sub Validate(Optional ByVal IsPreview As Boolean = False)
        If Not IsPreview AndAlso myOwnerUserID < 1 Then
            Throw New InvalidOperationException("3")
        End If
        If Len(myName) < 1 Then
            Throw New InvalidOperationException("4")
        End If
        '---------
        '   Check the contents:
        Dim c As BaseReportContent
        Dim sDS As String = ","
        For Each c In myContents
            If c.DataStructureID <> "AHNoData" AndAlso Not sDS.Contains("," & c.DataStructureID & ",") Then
                If c.DataStructure.ErrorMessage <> "" Then
                    Throw New InvalidOperationException("10")
                End If
                sDS += c.DataStructureID & ","
            End If
            c.Validate()
        Next
    End Sub

    ''' <summary>
    ''' UpdateColumnUsage runs first so column usage is current before data structures serialize.
    ''' The skeleton string declares the encoding from the settings and creates empty
    ''' DataStructures, Contents, SessionParameter and General elements, which are filled in below.
    ''' </summary>
    Private Function ToXML() As XmlDocument
        UpdateColumnUsage()
        Dim xDoc As New XmlDocument
        Dim cSet As ahSettings = NewSettings()
        Dim node As String = "<?xml version=""1.0"" encoding=""" & cSet.Encoding & """?>" & _
            "<" & GetRootElementName() & ">" & _
                "<" & "AdhocMetadata" & ">" & _
                    "<" & "DataStructures" & " />" & _
                    "<" & "Contents" & " />" & _
                    "<" & "SessionParameter" & " />" & _
                    "<" & "General" & " />" & _
                "</" & "AdhocMetadata" & ">" & _
            "</" & GetRootElementName() & ">"
        xDoc.LoadXml(node)
        Dim docElem As XmlNode = xDoc.SelectSingleNode("/" & GetRootElementName() & "/AdhocMetadata")

        ' With an active content, DefaultActiveItemID is its ItemIndex. Without one it is "0" and
        ' ActiveDataIndex records the active data structure, which must then exist.
        If Not IsNothing(myActiveContent) Then
            DirectCast(docElem, System.Xml.XmlElement).SetAttribute("DefaultActiveItemID", myActiveContent.ItemIndex.ToString)
        Else
            DirectCast(docElem, System.Xml.XmlElement).SetAttribute("DefaultActiveItemID", "0")
            DirectCast(docElem, System.Xml.XmlElement).SetAttribute("ActiveDataIndex", myActiveDataStructure.Index.ToString)
        End If
        DirectCast(docElem, System.Xml.XmlElement).SetAttribute("ActiveStepIndex", ActiveStepIndex.ToString)

        Dim s As String

        Dim gen As System.Xml.XmlElement
        gen = DirectCast(docElem.SelectSingleNode("General"), System.Xml.XmlElement)

        '   Default Style:
        If myStylesheet = String.Empty Then
            ' This default is stored back on the object, so it persists after serialization.
            myStylesheet = "ClarityTheme.css"
        End If

        ' Every ".css" in the name is removed, e.g. "ClarityTheme.css" is written as
        ' Template="ClarityTheme".
        gen.SetAttribute("Template", myStylesheet.Replace(".css", ""))

        '   Printable Page Orientation:
        s = "Portrait"
        ' Any orientation other than LANDSCAPE is written as Portrait.
        If PrintSettings.Orientation = PrintablePage.PageOrientation.LANDSCAPE Then s = "Landscape"
        gen.SetAttribute("PrintablePageOrientation", s)

        '   Printable Page Page Numbers:
        s = "OFF"
        If PrintSettings.ShowPageNumber Then s = "ON"
        gen.SetAttribute("ShowPrintablePageNr", s)

        '   Printable Page Paper Size:
        gen.SetAttribute("PrintablePageType", PrintSettings.PaperSize.Value)

        Dim eDS As System.Xml.XmlElement
        eDS = DirectCast(docElem.SelectSingleNode("DataStructures"), System.Xml.XmlElement)

        '   Data Structures:
        Dim c As BaseReportContent
        Dim sDS As String = ","
        Dim md As New ahMetadata(myDBContext.MetadataConnection)
        ' Data structures are written once each, in order of first use, using the same comma-list
        ' de-duplication as Validate. No-data contents write none.
        For Each c In myContents
            If c.DataStructureID <> "AHNoData" AndAlso Not sDS.Contains("," & c.DataStructureID & ",") Then
                Dim ds As DataStructure = c.DataStructure
                ' Nodes built in another XmlDocument must be imported before they can be appended.
                ' The True argument makes a deep copy.
                eDS.AppendChild(xDoc.ImportNode(ds.ToXML(md), True))
                sDS += c.DataStructureID & ","
            End If
        Next

        '   Contents:
        Dim eCon As System.Xml.XmlElement
        eCon = DirectCast(docElem.SelectSingleNode("Contents"), System.Xml.XmlElement)
        ' Every content is written, including no-data ones, in collection order.
        For Each c In myContents
            eCon.AppendChild(xDoc.ImportNode(c.ToXML, True))
        Next

        Return xDoc
    End Function

    ''' <summary>
    ''' The fragment is built lazily. The first call serializes through ToXML and caches the
    ''' OuterXml in myXMLStr. Later calls re-parse the cached text into a new document each time, so
    ''' edits made after caching do not appear until myXMLStr is refreshed, as SavePreview does. The
    ''' returned node is the root of that new document.
    ''' </summary>
    Friend ReadOnly Property XML() As XmlNode
        Get
            Dim xDoc As New XmlDocument
            If Not IsNothing(myXMLStr) Then
                xDoc.LoadXml(myXMLStr)
            Else
                Dim xTmpDoc As XmlDocument = ToXML()
                myXMLStr = xTmpDoc.SelectSingleNode("/" & GetRootElementName() & "/AdhocMetadata").OuterXml
                xDoc.LoadXml(myXMLStr)
            End If
            Return xDoc.SelectSingleNode("/AdhocMetadata")
        End Get
    End Property
#End Region
#Region "Populator:"
    Public Sub SaveExpanded(ByVal ObjectKey As String, ByVal Value As Boolean)
        ' Rows.Find looks up the primary key of table "Tb", and a missing key yields Nothing and a
        ' NullReferenceException. CInt(True) is -1 in VB, so Math.Abs stores 1 for True and 0 for
        ' False.
        myActiveDataStructure.ObjectsAndColumns.Tables("Tb").Rows.Find(ObjectKey).Item("Expanded") = Math.Abs(CInt(Value))
    End Sub

    ''' <summary>
    ''' Returns a table of distinct values for one column, and never returns Nothing: an empty table
    ''' named "DistinctValues" stands in for a failed lookup. The error text collected in sError is
    ''' not passed back to the caller.
    ''' </summary>
    Public Function GetDistinctValuesForColumn(ByVal oc As AHDataSourceColumn, ByVal IncludeAdminParam As Boolean, ByVal IgnoreTime As Boolean _
        , Optional ByVal bUseAltDB As Boolean = True, Optional ByVal sDisplayColumn As String = "") As DataTable
        GetDistinctValuesForColumn = Nothing
        Dim sError As String = String.Empty
        Dim alSQLParameters As New ArrayList
        Dim md As New ahMetadata(myDBContext.MetadataConnection)
        Dim db As DatabaseConnection = oc.ParentObject.Database
        ' When bUseAltDB is set and the connection's preview method is "AltDB", the connection
        ' named by PreviewAttribute is used. If that lookup throws, the object's own database is
        ' used.
        If bUseAltDB AndAlso db.PreviewMethod = "AltDB" Then
            Try
                db = ahUtility.NewSettings.GetConnectionFromID(db.PreviewAttribute)
            Catch ex As Exception
                db = oc.ParentObject.Database
            End Try
        End If
        ' Columns of stored-procedure objects ("SP") go through the SP builder with session
        ' parameters resolved. All other columns get SQL text from GetQuery2 with its parameter
        ' list.
        If oc.ParentObject.ObjectType = "SP" Then
            Dim spb As ahSPBuilder = GetSPQuery2(oc, IncludeAdminParam, True, IgnoreTime, True)
            spb.ResolveSessionParameters()
            GetDistinctValuesForColumn = md.GetSPDistinctColumnValues(db, spb, sError)
        Else
            Dim sQuery As String = GetQuery2(oc, IncludeAdminParam, True, IgnoreTime, True, alSQLParameters)
            If Not String.IsNullOrEmpty(sDisplayColumn) Then
                ' The display column is inserted before the first exact uppercase "FROM". For
                ' example, "SELECT DISTINCT a FROM t" with display column Name becomes "SELECT
                ' DISTINCT a  ,Name" plus a line break and " FROM t".
                Dim iIdx As Integer = sQuery.IndexOf("FROM")
                sQuery = sQuery.Insert(iIdx, String.Format(" ,{0}{1} ", sDisplayColumn, vbCrLf))
            End If
            sQuery = ResolveSessionTokensInString(sQuery)
            GetDistinctValuesForColumn = md.GetSQLDistinctColumnValues(db, sQuery, sError, alSQLParameters)
        End If
        If GetDistinctValuesForColumn Is Nothing Then GetDistinctValuesForColumn = New DataTable("DistinctValues")
    End Function

    ''' <summary>
    ''' Adds every admin parameter of one object as an admin criterion on a SQL builder.
    ''' User-defined columns become calculated columns and all others become plain columns, both
    ''' taken from ResolvedColumnDefinition. Nulls are included only when the include-nulls flag is
    ''' set and the query uses left or right joins. Session resolution works on MemberClone copies,
    ''' so the stored parameter values stay unresolved.
    ''' </summary>
    Private Sub AdminParamHandler(ByRef dsObj As AHDataSourceObject, ByVal bResolveSession As Boolean _
        , ByRef Query As ahSQLBuilder)
        Dim bInludeNull As Boolean = bIncludeNullsInAdminParams And Query.UsesLeftRightJoins

        For Each ngp As ngParameter In dsObj.AdminParameters
            If ngp.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                Dim ocAdmin As New SQLCalculatedColumn(ngp.Column.ResolvedColumnDefinition, ngp.Column.DataType)
                Dim sBitCmd As String = ngp.BitCmd
                Dim sOperator As String = ngp.Operator.InvariantName
                Dim alVals As ArrayList = ngp.Values
                If bResolveSession Then
                    Dim newalVals As New ArrayList
                    For Each val As ngParamValue In alVals
                        newalVals.Add(val.MemberClone())
                    Next
                    ahUtility.ResolveSessionVars(newalVals)
                    alVals = newalVals
                End If
                Dim iLevel As Integer = ngp.Level
                Query.AddAdminCriterion(ocAdmin, sBitCmd, sOperator, alVals, False, False, ngp.IgnoreTime, iLevel, dsObj.ObjectKey, bInludeNull)
            Else
                Dim ocAdmin As New SQLColumn(ngp.Column.ResolvedColumnDefinition, ngp.Column.DataType)
                Dim sBitCmd As String = ngp.BitCmd
                Dim sOperator As String = ngp.Operator.InvariantName
                Dim alVals As ArrayList = ngp.Values
                If bResolveSession Then
                    Dim newalVals As New ArrayList
                    For Each val As ngParamValue In alVals
                        newalVals.Add(val.MemberClone())
                    Next
                    ahUtility.ResolveSessionVars(newalVals)
                    alVals = newalVals
                End If
                Dim iLevel As Integer = ngp.Level
                Query.AddAdminCriterion(ocAdmin, sBitCmd, sOperator, alVals, False, False, ngp.IgnoreTime, iLevel, dsObj.ObjectKey, bInludeNull)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stored-procedure variant of the handler above. It refers to admin columns by
    ''' UniqueColumnAlias rather than by the resolved definition, and otherwise follows the same
    ''' null-inclusion and clone-then-resolve steps.
    ''' </summary>
    Private Sub AdminParamHandler(ByRef dsObj As AHDataSourceObject, ByVal bResolveSession As Boolean _
        , ByRef Query As ahSPBuilder)
        Dim bInludeNull As Boolean = bIncludeNullsInAdminParams And Query.UsesLeftRightJoins

        For Each ngp As ngParameter In dsObj.AdminParameters
            If ngp.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                Dim ocAdmin As New SQLCalculatedColumn(ngp.Column.UniqueColumnAlias, ngp.Column.DataType)
                Dim sBitCmd As String = ngp.BitCmd
                Dim sOperator As String = ngp.Operator.InvariantName
                Dim alVals As ArrayList = ngp.Values
                If bResolveSession Then
                    Dim newalVals As New ArrayList
                    For Each val As ngParamValue In alVals
                        newalVals.Add(val.MemberClone())
                    Next
                    ahUtility.ResolveSessionVars(newalVals)
                    alVals = newalVals
                End If
                Dim iLevel As Integer = ngp.Level
                Query.AddAdminCriterion(ocAdmin, sBitCmd, sOperator, alVals, False, False, ngp.IgnoreTime, iLevel, dsObj.ObjectKey, bInludeNull)
            Else
                Dim ocAdmin As New SQLColumn(ngp.Column.UniqueColumnAlias, ngp.Column.DataType)
                If ngp.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
                    ocAdmin = New SQLColumn(ngp.Column.UniqueColumnAlias, ngp.Column.DataType)
                Else
                    ocAdmin = New SQLColumn(ngp.Column.UniqueColumnAlias, ngp.Column.DataType)
                End If
                Dim sBitCmd As String = ngp.BitCmd
                Dim sOperator As String = ngp.Operator.InvariantName
                Dim alVals As ArrayList = ngp.Values
                If bResolveSession Then
                    Dim newalVals As New ArrayList
                    For Each val As ngParamValue In alVals
                        newalVals.Add(val.MemberClone())
                    Next
                    ahUtility.ResolveSessionVars(newalVals)
                    alVals = newalVals
                End If
                Dim iLevel As Integer = ngp.Level
                Query.AddAdminCriterion(ocAdmin, sBitCmd, sOperator, alVals, False, False, ngp.IgnoreTime, iLevel, dsObj.ObjectKey, bInludeNull)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a distinct-values query over a single object. Rows are capped at MaxListRecords.
    ''' LongText columns get neither DISTINCT nor a sort. User-defined and calculated columns are
    ''' selected as expressions and the rest as plain columns. Admin filters are taken only from
    ''' this column's parent object. The ByRef parameter list is overwritten with the builder's
    ''' parameters.
    ''' </summary>
    Private Function GetQuery(ByVal oc As AHDataSourceColumn, ByVal IncludeAdminParam As Boolean _
       , ByVal bResolveSession As Boolean, ByVal IgnoreTime As Boolean _
       , ByVal bNotNull As Boolean, ByRef alSQLParameters As ArrayList) As String
        'GET DISTINCT virtual field/table column query
        'to be used for selecting list values
        Dim db As DatabaseConnection = oc.ParentObject.Database
        Dim Query As New ahSQLBuilder(db.DatabaseType, db.AdHocDBType, db.UseANSI, db.dbConnectionType)
        Dim md As New ahMetadata(myDBContext.MetadataConnection)
        Dim oCat As DataCategory = DataCategory.All
        oCat = GetDataCategory(oc.DataType)
        Query.RecordLimit = MaxListRecords
        If oCat <> DataCategory.LongText Then Query.Distinct = True
        '   Select Columns
        If oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED _
            Or oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
            Query.AddSelectCalculatedColumn(oc.ResolvedColumnDefinition, oc.DataType, oc.UniqueColumnAlias)
            If bNotNull Then
                ' The not-null criterion uses the same expression as the select list, so rows
                ' where that expression is null are excluded.
                Query.AddCriterion(New SQLCalculatedColumn(oc.ResolvedColumnDefinition, oc.DataType), "AND", "is not null", Nothing, False, False, IgnoreTime, 0)
            End If
        Else
            Query.AddSelectColumn(oc.ResolvedColumnDefinition, oc.DataType, oc.UniqueColumnAlias)
            If bNotNull Then
                Query.AddCriterion(New SQLColumn(oc.ResolvedColumnDefinition, oc.DataType), "AND", "is not null", Nothing, False, False, IgnoreTime, 0)
            End If
        End If
        '   From:
        Dim sSource As String = oc.ParentObject.FullObjectName
        Dim sAlias As String = oc.ParentObject.UniqueObjectAlias
        ' A "VV" object is queried through its stored ObjectDefinition with table type "V". Any
        ' other object is queried through its full object name. Both use the object's unique
        ' alias.
        If oc.ParentObject.ObjectType = "VV" Then ' User view definition
            Query.SetTableSource(oc.ParentObject.ObjectDefinition)
            Query.SetTableType("V")
        Else
            Query.SetTableSource(sSource)
        End If
        Query.SetTableAlias(sAlias)

        '   Where: (Admin criteria)
        If IncludeAdminParam Then
            AdminParamHandler(oc.ParentObject, bResolveSession, Query)
        End If

        '   Add scoping filters:
        If Not IsNothing(alSQLParameters) And Not IsNothing(oc.ParentObject.RequiredFilters) Then
            ' Required filters are added only when a parameter list was passed in and the object
            ' has required filters.
            Query.AddSQLParameters(oc.ParentObject.RequiredFilters)
        End If

        '   Sort: (order by)
        If oCat <> DataCategory.LongText Then
            Query.AddSortColumn(oc.QualifiedName, oc.DataType, oc.UniqueColumnAlias, "ASC", True)
        End If

        '   Return SQL Statement: (we only want to pick up a certain number of records so we call the record limited function)
        alSQLParameters = Query.GetSQLParameters()
        Return Query.Output()
    End Function

    ''' <summary>
    ''' Database columns are passed straight to GetQuery. Extended, user-defined and calculated
    ''' columns are selected as expressions, and the FROM clause is built by GetFromClause. Admin
    ''' filters are then added for each object that GetFromClause returns in alobjects. Rows are
    ''' capped at MaxListRecords, and the ByRef parameter list is replaced with the builder's
    ''' parameters.
    ''' </summary>
    Public Function GetQuery2(ByVal oc As AHDataSourceColumn, ByVal IncludeAdminParam As Boolean _
       , ByVal bResolveSession As Boolean, ByVal IgnoreTime As Boolean _
       , ByVal bNotNull As Boolean, ByRef alSQLParameters As ArrayList) As String
        'GET DISTINCT column query
        'to be used for selecting list values
        Dim iDatatype As System.Data.OleDb.OleDbType = oc.DataType
        Dim oCat As DataCategory = GetDataCategory(iDatatype)
        If oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_DATABASE Then
            Return GetQuery(oc, IncludeAdminParam, bResolveSession, IgnoreTime, bNotNull, alSQLParameters)
        Else
            Dim db As DatabaseConnection = oc.ParentObject.Database
            Dim Query As New ahSQLBuilder(db.DatabaseType, db.AdHocDBType, db.UseANSI, db.dbConnectionType)
            Dim md As New ahMetadata(myDBContext.MetadataConnection)
            Query.RecordLimit = MaxListRecords
            If oCat <> DataCategory.LongText Then Query.Distinct = True

            '   Select Columns
            If oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
                Query.AddSelectCalculatedColumn(oc.ResolvedColumnDefinition, iDatatype, oc.UniqueColumnAlias)
            Else
                Query.AddSelectCalculatedColumn(oc.ResolvedColumnDefinition, iDatatype, oc.UniqueColumnAlias)
            End If

            '   From:
            Dim alobjects As New ArrayList
            GetFromClause(Query, True, alobjects)

            '   Where: (Admin criteria)
            If IncludeAdminParam Then
                For Each tmpObj As AHDataSourceObject In alobjects
                    AdminParamHandler(tmpObj, bResolveSession, Query)
                Next
            End If

            '   Sort: (order by)
            If oCat <> DataCategory.LongText Then
                ' Extended columns are sorted by their resolved definition and other columns by
                ' their qualified name, always ascending.
                Dim sSelect As String = oc.QualifiedName
                Dim sAs As String = oc.UniqueColumnAlias
                Dim sOrder As String = "ASC"
                If oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
                    sSelect = oc.ResolvedColumnDefinition
                End If
                Query.AddSortColumn(sSelect, iDatatype, sAs, sOrder, True)
                ' Unlike GetQuery, the not-null criterion is added only for non-LongText columns,
                ' because it sits inside the sort block. It is also left out on Informix for every
                ' column that is not extended.
                If bNotNull Then
                    If oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
                        Query.AddCriterion(New SQLCalculatedColumn(oc.ResolvedColumnDefinition, oc.DataType), "AND", "is not null", Nothing, False, False, IgnoreTime, 0)
                    Else
                        If db.DatabaseType <> ahUtility.DatabaseType.DB_TYPE_INFORMIX Then
                            Query.AddCriterion(New SQLCalculatedColumn(oc.ResolvedColumnDefinition, oc.DataType), "AND", "is not null", Nothing, False, False, IgnoreTime, 0)
                        End If
                    End If
                End If
            End If
            '   Return SQL Statement: (we only want to pick up a certain number of records so we call the record limited function)
            alSQLParameters = Query.GetSQLParameters
            Return Query.Output()
        End If
    End Function
#End Region
End Class
