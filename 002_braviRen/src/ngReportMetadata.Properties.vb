' Exposes a report's settings and editing rules, working mostly through two shared fields:
' myActiveDataStructure, the selected data structure, and myActiveContent, the selected content
' item, where Nothing means the report or data level is selected. Callers pick the selection with
' ActiveDataIndex and ActiveContentIndex; most properties below then read or write through those
' fields, so the selection has to be set first. Content items are numbered from 1 by ItemIndex,
' while myContents is a zero-based ArrayList, so position = ItemIndex - 1 throughout.
' GetSessionParameters fills mySessionParameters by scanning the report XML and the connection
' strings of tokenized databases for session tokens.
#Region "Imports"
Imports System.Collections.Generic
Imports System.Text
Imports rdServer
Imports rdServer.Utils
Imports System.Web.UI
Imports System.XML.XPath
Imports System.Web.HttpContext
Imports ahtaskscheduler
Imports System.Data.oledb

#End Region

Partial Public Class ngReportMetadata
    Implements ICloneable
#Region "Attributes"
#End Region
    ''' <summary>
    ''' Registers every session token name found in the report XML and in the connection string of
    ''' each tokenized database used by a data structure's primary object. Each name goes into
    ''' mySessionParameters with an empty value. Add is called once per token occurrence, so how a
    ''' repeated name is handled is up to ahSessionParameterCollection. sReportXML is only read
    ''' here.
    ''' </summary>
    Private Sub GetSessionParameters(ByRef sReportXML As String)
        Dim i As Integer
        Dim tkName As String = String.Empty
        Dim tkValue As String
        Dim t As Tokenizer
        Dim ds As DataStructure
        Dim dblist As ArrayList

        'first we must find if sesstion params used in statements
        t = New Tokenizer(sReportXML, 999999, False)
        For i = 0 To t.Tokens.Length - 1
            If t.Tokens(i).Type = "Session" OrElse t.Tokens(i).ID = "Session" Then
                tkName = t.Tokens(i).Name
                tkValue = String.Empty
                mySessionParameters.Add(tkName, tkValue)
            End If
        Next
        t = Nothing

        ' dblist records database Ids already scanned, so a database shared by several data
        ' structures has its connection string tokenized only once.
        dblist = New ArrayList
        For Each ds In DataStructures
            ' Data structures without a primary object are skipped, as are databases whose
            ' IsTokenized flag is False. IsNothing is tested first, so the Database members are
            ' never read on a missing primary object.
            If Not IsNothing(ds.primaryobject) AndAlso ds.primaryobject.Database.IsTokenized AndAlso Not dblist.Contains(ds.primaryobject.Database.Id) Then
                dblist.Add(ds.primaryobject.Database.Id)
                ' Scans ActualConnectionString with the same tokenizer settings and the same
                ' session-token test used for the report XML above.
                t = New Tokenizer(ds.PrimaryObject.Database.ActualConnectionString, 999999, False)
                For i = 0 To t.Tokens.Length - 1
                    If t.Tokens(i).Type = "Session" OrElse t.Tokens(i).ID = "Session" Then
                        tkName = t.Tokens(i).Name
                        tkValue = String.Empty
                        mySessionParameters.Add(tkName, tkValue)
                    End If
                Next
                t = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a comma-separated list of content items whose drill-down should open expanded, each
    ''' entry being "Embedded" followed by the item's ItemIndex. For example, qualifying items 2 and
    ''' 5 give "Embedded2,Embedded5". No qualifying item gives an empty string. Content types other
    ''' than tables and crosstabs are never listed.
    ''' </summary>
    Public Function GetExpandAllShowModes() As String
        Dim UpdateItems As New StringBuilder

        For Each brc As BaseReportContent In ReportContents
            If brc.ContentType = ContentType.CT_Table Then
                ' A table qualifies only with either drill-down grouping type and
                ' AutoExpandDrillDown set. Flat or no grouping never qualifies.
                If (brc.SelectedGroupingType = BaseReportContent.GroupType.GROUP_DRILLDOWN OrElse brc.SelectedGroupingType = BaseReportContent.GroupType.GROUP_DRILLDOWN_W_EXPAND) AndAlso brc.AutoExpandDrillDown Then
                    ' The comma goes in before every entry except the first, so the list never
                    ' starts or ends with a separator.
                    If UpdateItems.Length > 0 Then
                        UpdateItems.Append(",")
                    End If
                    UpdateItems.Append("Embedded")
                    UpdateItems.Append(CStr(brc.ItemIndex))
                End If
            ElseIf brc.ContentType = ContentType.CT_Crosstab Then
                ' The label-column test uses whatever GetCrosstab returns, not an object looked up
                ' from brc. A crosstab with one label column, or none returned, is left out even
                ' when AutoExpandDrillDown is set.
                Dim rxt As ngCrosstab = GetCrosstab()
                If Not IsNothing(rxt) AndAlso rxt.LabelColumns.Count > 1 AndAlso brc.AutoExpandDrillDown Then
                    If UpdateItems.Length > 0 Then
                        UpdateItems.Append(",")
                    End If
                    UpdateItems.Append("Embedded")
                    UpdateItems.Append(CStr(brc.ItemIndex))
                End If
            End If
        Next

        GetExpandAllShowModes = UpdateItems.ToString
    End Function

#Region "Report Properties (ngReport)"
    ''' <summary>
    ''' Default (indexed) property, so a report object can be read as report("Date"). It is False
    ''' unless HasExcelLink is set, which comes from the last content item. With that set,
    ''' myFormatExcel 1 gives True for any dc, and 2 gives True for any dc except "Date". Any other
    ''' myFormatExcel value leaves the result False. For example, with mode 2, dc = "Date" gives
    ''' False and any other text gives True.
    ''' </summary>
    Default Public ReadOnly Property FormatExcel(ByVal dc As String) As Boolean
        Get
            Dim retVal As Boolean = False

            If HasExcelLink Then
                Select Case myFormatExcel
                    Case 1 '   "1" unchecked "Format Excel", always date-time
                        retVal = True
                    Case 2 '   "2" checked "Format Excel", date-only for date columns, date-time for time columns
                        retVal = (dc <> "Date")
                End Select
            End If

            Return retVal
        End Get
    End Property

    Public ReadOnly Property ActiveDSID() As String
        Get
            Return myActiveDataStructure.ID
        End Get
    End Property

    Public ReadOnly Property OCDataSet() As DataSet
        Get
            Return myActiveDataStructure.ObjectsAndColumns
        End Get
    End Property
    ''' <summary>
    ''' Get all report contents
    ''' </summary>
    ''' <value></value>
    ''' <returns>Array of report contents</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ReportContents() As ArrayList
        Get
            ' Hands out the myContents instance itself, so adding, removing or reordering through
            ' it changes the report's content list and the ItemIndex mapping used below.
            ReportContents = myContents
        End Get
    End Property

    ''' <summary>
    ''' Collects the error text of data structures and content items into one HTML string, each as
    ''' "Error in &lt;title&gt;:&lt;ul&gt;…&lt;/ul&gt;". A data structure's error is emitted only
    ''' for the first content that uses it, and the "AHNoData" id is never checked. Each content's
    ''' own error follows its data structure's error. An empty result means no errors.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Dim sb As New StringBuilder
            ' Seen data structure ids are kept as ",id1,id2," with commas on both sides. The test
            ' for ",7," therefore cannot match inside ",17,", and the leading comma makes the
            ' first lookup work.
            Dim sAllItems As String = ","
            Dim sContent As String

            For Each brc As BaseReportContent In myContents
                If brc.DataStructureID <> "AHNoData" AndAlso Not sAllItems.Contains("," & brc.DataStructureID & ",") Then
                    sContent = brc.DataStructure.ErrorMessage
                    If sContent <> String.Empty Then
                        sb.Append("Error in ")
                        sb.Append(brc.DataStructure.Title)
                        sb.Append(":")
                        sb.Append("<ul>")
                        sb.Append(sContent)
                        sb.Append("</ul>")
                    End If
                    sAllItems &= brc.DataStructureID & ","
                End If
                sContent = brc.ErrorMessage
                If sContent <> String.Empty Then
                    sb.Append("Error in ")
                    sb.Append(brc.ContentTitle)
                    sb.Append(":")
                    sb.Append("<ul>")
                    sb.Append(sContent)
                    sb.Append("</ul>")
                End If
            Next

            Return sb.ToString
        End Get
    End Property

    ''' <summary>
    ''' Reads 0 when no data structure is active. On write, 0 leaves the current selection
    ''' unchanged. Any other value indexes the 1-based VB Collection directly, so 2 selects the
    ''' second data structure, and an out-of-range number makes Collection.Item throw.
    ''' </summary>
    Public Property ActiveDataIndex() As Integer
        Get
            Dim index As Integer = 0
            If Not IsNothing(myActiveDataStructure) Then
                index = myActiveDataStructure.Index
            End If
            Return index

        End Get
        Set(ByVal Value As Integer)
            If Value <> 0 Then
                myActiveDataStructure = DirectCast(myDataStructures.Item(Value), DataStructure)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Prefers FriendlyName and falls back to Title only when FriendlyName is an empty string. An
    ''' active data structure must be set.
    ''' </summary>
    Public ReadOnly Property ActiveDataTitle() As String
        Get
            Dim sVal As String = ""


            If myActiveDataStructure.FriendlyName <> String.Empty Then
                sVal = myActiveDataStructure.FriendlyName
            Else
                sVal = myActiveDataStructure.Title
            End If
            Return sVal
        End Get

    End Property

    ''' <summary>
    ''' 0 means no active content, so the report or data level is selected. Writing n selects
    ''' myContents(n - 1); for example, 3 selects position 2. Reading returns the item's own
    ''' ItemIndex, so the round trip holds only while each ItemIndex equals position + 1, the
    ''' numbering MayMoveUp and MayMoveDown also depend on.
    ''' </summary>
    Public Property ActiveContentIndex() As Integer
        Get
            If IsNothing(myActiveContent) Then
                Return 0
            Else
                Return myActiveContent.ItemIndex
            End If
        End Get
        Set(ByVal Value As Integer)
            If Value = 0 Then
                myActiveContent = Nothing
            Else
                myActiveContent = DirectCast(myContents.Item(Value - 1), BaseReportContent)
            End If
        End Set
    End Property

    Public ReadOnly Property ActiveContentType() As ahUtility.ContentType
        Get
            Return myActiveContent.contentType
        End Get
    End Property

    Public Property ID() As Integer
        Get
            Return myID
        End Get
        Set(ByVal Value As Integer)
            myID = Value
        End Set
    End Property

    Public Property UserID() As Integer
        Get
            Return myOwnerUserID
        End Get
        Set(ByVal Value As Integer)
            myOwnerUserID = Value
        End Set
    End Property

    Public Property ModifiedUserID() As Integer
        Get
            Return myModifiedUserID
        End Get
        Set(ByVal Value As Integer)
            myModifiedUserID = Value
        End Set
    End Property

    ''' <summary>
    ''' Values 1 and 2 are both stored as 1, and any other value is kept as given. Writing 2 and
    ''' reading back gives 1.
    ''' </summary>
    Public Property FolderType() As Integer
        Get
            Return myFolderType
        End Get
        Set(ByVal Value As Integer)
            Select Case Value
                Case 1, 2
                    myFolderType = 1
                Case Else
                    myFolderType = Value
            End Select
        End Set
    End Property

    Public Property FolderID() As Integer
        Get
            Return myParentFolderID
        End Get
        Set(ByVal Value As Integer)
            myParentFolderID = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return myName
        End Get
        Set(ByVal Value As String)
            myName = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return myDescription
        End Get
        Set(ByVal Value As String)
            myDescription = Value
        End Set
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return myVersion
        End Get
    End Property

    Public Property ExpirationDate() As String
        Get
            Return myExpirationDate
        End Get
        Set(ByVal Value As String)
            myExpirationDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as an integer flag. Only 1 reads as True, and writing True or False stores 1 or 0.
    ''' </summary>
    Public Property IsMobileReport() As Boolean
        Get
            Return myMobile = 1
        End Get
        Set(ByVal Value As Boolean)
            If Value Then myMobile = 1 Else myMobile = 0
        End Set
    End Property

    Public Property Stylesheet() As String
        Get
            Return myStylesheet
        End Get
        Set(ByVal Value As String)
            myStylesheet = Value
        End Set
    End Property

    ''' <summary>
    ''' TopNRows and IsDistinct act on the active data structure, so they change with
    ''' ActiveDataIndex.
    ''' </summary>
    Public Property TopNRows() As Integer
        Get
            Return myActiveDataStructure.TopNRows
        End Get
        Set(ByVal Value As Integer)
            myActiveDataStructure.TopNRows = Value
        End Set
    End Property

    Public Property IsDistinct() As Boolean
        Get
            Return myActiveDataStructure.IsDistinct
        End Get
        Set(ByVal Value As Boolean)
            myActiveDataStructure.IsDistinct = Value
        End Set
    End Property

    ''' <summary>
    ''' for generating select statement.
    ''' </summary>
    ''' <value>maxRows</value>
    ''' <returns>integer</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TopNSelect() As Integer
        Get
            Dim maxRows As Integer
            ' A row limit below 1 is treated as unset and replaced by MaxReportRecords. For
            ' example, TopNRows 0 gives MaxReportRecords, and TopNRows 50 gives 50.
            If myActiveDataStructure.TopNRows < 1 Then
                maxRows = MaxReportRecords ' max report size
            Else
                maxRows = myActiveDataStructure.TopNRows
            End If
            Return maxRows
        End Get
    End Property

    Public ReadOnly Property MaxReportRecords() As Integer
        Get
            Return myMaxReportRecords
        End Get
    End Property

    Public ReadOnly Property MaxListRecords() As Integer
        Get
            Dim maxColumns As Integer
            ' Falls back to 100 when myMaxListRecords is Nothing. Otherwise the stored value is
            ' returned as is.
            If IsNothing(myMaxListRecords) Then
                maxColumns = 100
            Else
                maxColumns = myMaxListRecords
            End If
            Return maxColumns
        End Get
    End Property

    Public ReadOnly Property DesignTimeValidation() As String
        Get
            ' Returns "On" while the setting is Nothing. An empty string is returned unchanged.
            If myDesignTimeValidation Is Nothing Then
                Return "On"
            Else
                Return myDesignTimeValidation
            End If
        End Get
    End Property

    Public ReadOnly Property DefaultTemplate() As String
        Get
            Return myDefaultTemplate
        End Get
    End Property

    Public Property DefaultTheme() As String
        Get
            Return myDefaultTheme
        End Get
        Set(ByVal value As String)
            myDefaultTheme = value
        End Set
    End Property
#End Region

#Region "Data Properties"
    ''' <summary>
    ''' A 1-based VB Collection, indexed directly by the ActiveDataIndex setter and bounded by
    ''' MayDataMoveDown through its Count.
    ''' </summary>
    Public ReadOnly Property DataStructures() As Collection
        Get
            Return myDataStructures
        End Get
    End Property

    Public ReadOnly Property DataSourceID() As String
        Get
            Return myActiveDataStructure.ID
        End Get
    End Property

    Public ReadOnly Property CalculatedColumns() As ArrayList
        Get
            ' Returns a new empty list rather than Nothing when the active data structure has no
            ' calculated object, so callers can loop over it without a null check. CustomColumns
            ' and StatisticalColumns below follow the same rule with the same arguments.
            If Not IsNothing(myActiveDataStructure.DSCalculatedObject) Then
                Return myActiveDataStructure.DSCalculatedObject.AvailableColumns(True, False, DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL, False, True)
            Else
                Return New ArrayList
            End If

        End Get
    End Property

    Public ReadOnly Property CustomColumns() As ArrayList
        Get
            If Not IsNothing(myActiveDataStructure.DSCustomObject) Then
                Return myActiveDataStructure.DSCustomObject.AvailableColumns(True, False, DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL, False, True)
            Else
                Return New ArrayList
            End If

        End Get
    End Property

    Public ReadOnly Property StatisticalColumns() As ArrayList
        Get
            If Not IsNothing(myActiveDataStructure.DSStatisticalObject) Then
                Return myActiveDataStructure.DSStatisticalObject.AvailableColumns(True, False, DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL, False, True)
            Else
                Return New ArrayList
            End If

        End Get
    End Property


    Public ReadOnly Property SessionParameters() As ahSessionParameterCollection
        Get
            ' Holds the names collected by GetSessionParameters.
            Return mySessionParameters
        End Get
    End Property

    Public ReadOnly Property Label() As ngLabel
        Get
            ' Label, Image and Scale go straight to myActiveContent, so an active content must be
            ' selected.
            Return myActiveContent.Label
        End Get
    End Property

	Public Property Image() As ngImage
		Get
			Return myActiveContent.Image
		End Get
		Set(ByVal Value As ngImage)
			myActiveContent.Image = Value
		End Set
	End Property

    Public ReadOnly Property PrimaryObject() As AHDataSourceObject
        Get
            Return myActiveDataStructure.PrimaryObject
        End Get
    End Property

    Public ReadOnly Property SelectedObjectsCount() As Integer
        Get
            Return myActiveDataStructure.GetSelectedObjectsCount()
        End Get
    End Property
    Public ReadOnly Property SelectedColumns(Optional ByVal AsList As Boolean = False, Optional ByVal Category As DataCategory = DataCategory.All, Optional ByVal ColumnType As AHDataSourceColumn.ColumnDefinitionType = AHDataSourceColumn.ColumnDefinitionType.CT_ALL) As ArrayList
        Get
            Return myActiveDataStructure.AvailableColumns(True, AsList, Category, ColumnType)
        End Get
    End Property

    Public ReadOnly Property ParameterColumns() As ArrayList
        Get
            Return myActiveDataStructure.ParameterColumns
        End Get
    End Property

    Public ReadOnly Property AvailableColumns(Optional ByVal Used As Boolean = False, Optional ByVal AsList As Boolean = False, Optional ByVal Category As DataCategory = DataCategory.All, Optional ByVal columnType As AHDataSourceColumn.ColumnDefinitionType = AHDataSourceColumn.ColumnDefinitionType.CT_ALL, Optional ByVal ExcludeCalcStatExplanation As Boolean = False, Optional ByVal bQualifiedLabel As Boolean = True, Optional ByVal IncludeCustomObject As Boolean = True) As ArrayList
        Get
            ' Passes every option through to the active data structure. SelectedColumns above
            ' fixes the first argument to True and leaves the last three options at the data
            ' structure's defaults.
            Return myActiveDataStructure.AvailableColumns(Used, AsList, Category, columnType, ExcludeCalcStatExplanation, bQualifiedLabel, IncludeCustomObject)
        End Get
    End Property

    Public ReadOnly Property Parameters() As ngParameterCollection
        Get
            Return myActiveDataStructure.Parameters
        End Get
    End Property

    ''' <summary>
    ''' Gathers the parameters marked Ask from every data structure into one new collection, in
    ''' data-structure order. Each added entry is the result of MemberClone, not the stored
    ''' parameter. names.Id is overwritten on each pass, so it ends as the last data structure's
    ''' Parameters.Id. With no data structures the collection is empty.
    ''' </summary>
    Public ReadOnly Property AskParameters() As ngParameterCollection
        Get
            Dim names As New ngParameterCollection
            Dim param As ngParameter
            Dim newParam As ngParameter

            For Each ds As DataStructure In myDataStructures
                names.Id = ds.Parameters.Id
                For Each param In ds.Parameters
                    If param.Ask Then
                        newParam = param.MemberClone
                        names.Add(newParam)
                    End If
                Next
            Next

            Return names
        End Get
    End Property

    ''' <summary>
    ''' Returns the same (ContentId, ItemIndex) shape as the entries of ContentList. With no active
    ''' content, First is 0 and Second is the active data structure's Index, so a 0 in First marks a
    ''' data-structure entry.
    ''' </summary>
    Public ReadOnly Property ActiveContentPair() As Pair
        Get
            Dim oPair As New Pair
            If IsNothing(myActiveContent) Then
                oPair.First = 0
                oPair.Second = myActiveDataStructure.Index
            Else
                oPair.First = myActiveContent.ContentId
                oPair.Second = myActiveContent.ItemIndex
            End If
            Return oPair
        End Get
    End Property

    Public ReadOnly Property ActiveContentIsInData() As Boolean
        Get
            ' True when no content is active. Otherwise True only when the active content has a
            ' non-empty ContainerDataID.
            Dim bInData As Boolean = True
            If Not IsNothing(myActiveContent) Then
                bInData = (myActiveContent.ContainerDataID <> String.Empty)
            End If
            Return bInData
        End Get
    End Property

    Public Property ContentId() As Integer
        Get
            If IsNothing(myActiveContent) Then
                Return 0
            Else
                Return myActiveContent.ContentID
            End If
        End Get
        Set(ByVal Value As Integer)
            ' The condition reads this same property's getter, so the write happens only when an
            ' active content exists and its current ContentID is not 0. Otherwise the new value is
            ' dropped.
            If ContentID <> 0 Then myActiveContent.ContentID = Value
        End Set
    End Property

    ''' <summary>
    ''' One (ContentID, ItemIndex) pair per content item, in list order, whatever the active
    ''' selection.
    ''' </summary>
    Public ReadOnly Property AllContentList() As ArrayList
        Get
            Dim oList As New ArrayList
            Dim oPair As Pair

            For Each brc As BaseReportContent In myContents
                oPair = New Pair
                oPair.First = brc.ContentID
                oPair.Second = brc.ItemIndex
                oList.Add(oPair)
            Next

            Return oList
        End Get
    End Property

    ''' <summary>
    ''' Lists what belongs to the current selection as (ContentID, ItemIndex) pairs. An active
    ''' content with no ContainerDataID is listed alone. In every other case, including no active
    ''' content, the list starts with (0, data structure Index) and is followed by the contents from
    ''' FirstContentIndex to LastContentIndex of the active data structure.
    ''' </summary>
    Public ReadOnly Property ContentList() As ArrayList
        Get
            Dim oList As New ArrayList
            Dim brc As BaseReportContent
            Dim DScontent As Boolean = False
            Dim oPair As Pair
            Dim firstDataContent As Integer
            Dim lastDataContent As Integer

            'If not a DB item add datasource only to list
            If Not IsNothing(myActiveContent) AndAlso myActiveContent.ContainerDataID = String.Empty Then
                DScontent = True
            End If

            If DScontent Then
                oPair = New Pair
                oPair.First = myActiveContent.ContentID
                oPair.Second = myActiveContent.ItemIndex
                oList.Add(oPair)
            Else
                'load items of the same datasource only
                firstDataContent = FirstContentIndex(myActiveDataStructure)
                lastDataContent = LastContentIndex(myActiveDataStructure, -1)
                oPair = New Pair
                oPair.First = 0
                oPair.Second = myActiveDataStructure.Index
                oList.Add(oPair)
                ' Those indexes are 1-based, and 0 from FirstContentIndex means the data structure
                ' has no contents, leaving only the data-structure pair. For example, first 3 and
                ' last 5 add myContents(2) through myContents(4).
                If firstDataContent > 0 Then
                    For i As Integer = (firstDataContent - 1) To (lastDataContent - 1)
                        brc = myContents(i)
                        oPair = New Pair
                        oPair.First = brc.ContentID
                        oPair.Second = brc.ItemIndex
                        oList.Add(oPair)
                    Next

                End If
            End If

            Return oList
        End Get

    End Property

    ''' <summary>
    ''' Goes to the active content when one is selected and to the active data structure otherwise.
    ''' ActiveItemID and IsStepInitialized below use the same routing.
    ''' </summary>
    Public Property ActiveStepIndex() As Integer
        Get
            If IsNothing(myActiveContent) Then
                Return myActiveDataStructure.ActiveStepIndex
            Else
                Return myActiveContent.ActiveStepIndex
            End If
        End Get
        Set(ByVal Value As Integer)
            If IsNothing(myActiveContent) Then
                myActiveDataStructure.ActiveStepIndex = Value
            Else
                myActiveContent.ActiveStepIndex = Value
            End If
        End Set
    End Property


    Public ReadOnly Property ActiveItemID() As Integer
        Get

            If IsNothing(myActiveContent) Then
                Return myActiveDataStructure.ID
            Else
                Return myActiveContent.ItemID
            End If

        End Get
    End Property

    Public ReadOnly Property IsStepInitialized() As Boolean()
        Get
            If IsNothing(myActiveContent) Then
                Return myActiveDataStructure.IsStepInitialized
            Else
                Return myActiveContent.IsStepInitialized
            End If
        End Get

    End Property

    Public Property Scale() As String
        Get
            Return myActiveContent.Scale
        End Get
        Set(ByVal value As String)
            myActiveContent.Scale = value
        End Set
    End Property


#End Region


#Region "UI Logic"
    ''' <summary>
    ''' Data structure Index is 1-based, so only the first (Index 1) cannot move up.
    ''' </summary>
    Public Function MayDataMoveUp(ByRef ds As DataStructure) As Boolean
        MayDataMoveUp = False
        If ds.Index > 1 Then
            Return True
        End If
    End Function

    Public Function MayDataMoveDown(ByRef ds As DataStructure) As Boolean
        MayDataMoveDown = False
        ' The last data structure has Index equal to the collection Count and cannot move down.
        If ds.Index < myDataStructures.Count Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' True whenever there is more than one data structure. With only one, it is still True if any
    ''' content item points at a different DataStructureID. With no contents at all it stays False.
    ''' </summary>
    Public Function MayDataBeDeleted(ByRef ds As DataStructure) As Boolean

        MayDataBeDeleted = (myDataStructures.Count > 1)

        If Not MayDataBeDeleted Then
            For Each brc As BaseReportContent In myContents
                If brc.DataStructureID <> ds.ID Then
                    Return True
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Requires brc.MayMove. The first item cannot move up, and an item may swap only with the item
    ''' before it when both share a ContainerDataID. Position ItemIndex - 2 is that previous item;
    ''' for example, ItemIndex 4 checks myContents(2), which is item 3.
    ''' </summary>
    Public Function MayMoveUp(ByRef brc As BaseReportContent) As Boolean
        MayMoveUp = brc.MayMove
        If MayMoveUp Then 'depends on location and if we can move
            If brc.ItemIndex = 1 Then
                MayMoveUp = False
            ElseIf brc.ContainerDataID <> DirectCast(myContents.Item(brc.ItemIndex - 2), BaseReportContent).ContainerDataID Then
                MayMoveUp = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Mirrors MayMoveUp. Because positions are zero-based, myContents.Item(ItemIndex) is the next
    ''' item; for example, ItemIndex 4 checks myContents(4), which is item 5. The last item cannot
    ''' move down.
    ''' </summary>
    Public Function MayMoveDown(ByRef brc As BaseReportContent) As Boolean
        MayMoveDown = brc.MayMove
        If MayMoveDown Then
            If brc.ItemIndex = myContents.Count Then
                MayMoveDown = False
            ElseIf brc.ContainerDataID <> DirectCast(myContents.Item(brc.ItemIndex), BaseReportContent).ContainerDataID Then
                MayMoveDown = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Only chart contents report as modifiable; every other content type returns False.
    ''' </summary>
    Public Function MayBeModified(ByRef brc As BaseReportContent) As Boolean
        Return (brc.ContentType = ContentType.CT_Chart)
    End Function

    Public Function MayBeDeleted(ByRef brc As BaseReportContent) As Boolean
        ' True when brc is not required and either more than one content item or at least one data
        ' structure exists. For example, a single content and no data structures gives False. Or
        ' and And evaluate both sides, so IsRequired is always read.
        MayBeDeleted = (((myContents.Count > 1) Or (myDataStructures.Count > 0)) And Not brc.IsRequired)
    End Function

    ''' <summary>
    ''' This property and the similar ones below read myActiveContent directly, so with
    ''' ActiveContentIndex 0 the field is Nothing and the access throws.
    ''' </summary>
    Public Property ShowDate() As Boolean
        Get
            Return myActiveContent.ShowDate
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.ShowDate = Value
        End Set
    End Property

    Public Property ShowTime() As Boolean
        Get
            Return myActiveContent.ShowTime
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.ShowTime = Value
        End Set
    End Property

    Public Property ShowTitle() As Boolean
        Get
            Return myActiveContent.ShowTitle
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.ShowTitle = Value
        End Set
    End Property

    ''' <summary>
    ''' With no active content, reads or writes the title of the first header content. The getter
    ''' returns an empty string and the setter changes nothing when no header exists. With an active
    ''' content, that item's Title is used instead.
    ''' </summary>
    Public Property Title() As String
        Get
            Dim sVal As String = String.Empty
            If IsNothing(myActiveContent) Then
                For Each brc As BaseReportContent In myContents
                    If brc.ContentType = ContentType.CT_Header Then
                        sVal = brc.Title
                        Exit For
                    End If
                Next
            Else
                sVal = myActiveContent.Title
            End If
            Return sVal
        End Get
        Set(ByVal Value As String)
            If IsNothing(myActiveContent) Then
                For Each brc As BaseReportContent In myContents
                    If brc.ContentType = ContentType.CT_Header Then
                        brc.Title = Value
                        Exit For
                    End If
                Next
            Else
                myActiveContent.Title = Value
            End If
        End Set
    End Property

    Public Property ShowDescription() As Boolean
        Get
            Return myActiveContent.ShowDescription
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.ShowDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same routing as Title: the active content, or otherwise the first header content,
    ''' with an empty result or no write when there is no header.
    ''' </summary>
    Public Property ContentDescription() As String
        Get
            Dim sVal As String = String.Empty
            If IsNothing(myActiveContent) Then
                For Each brc As BaseReportContent In myContents
                    If brc.ContentType = ContentType.CT_Header Then
                        sVal = brc.Description
                        Exit For
                    End If
                Next
            Else
                sVal = myActiveContent.Description
            End If
            Return sVal
        End Get
        Set(ByVal Value As String)
            If IsNothing(myActiveContent) Then
                For Each brc As BaseReportContent In myContents
                    If brc.ContentType = ContentType.CT_Header Then
                        brc.Description = Value
                        Exit For
                    End If
                Next
            Else
                myActiveContent.Description = Value
            End If
        End Set
    End Property
    Public ReadOnly Property RecCntMsg() As String
        Get
            Return myRecCntMsg
        End Get
    End Property
    Public ReadOnly Property RecCntCls() As String
        Get
            Return myRecCntCls
        End Get
    End Property
    ''' <summary>
    ''' True when any table content has a grouping type other than GROUP_NONE. Non-table contents
    ''' are ignored, and an empty content list gives False.
    ''' </summary>
    Public ReadOnly Property HasAnyGrouping() As Boolean
        Get
            Dim retVal As Boolean = False
            For Each brc As BaseReportContent In myContents
                If brc.ContentType = ContentType.CT_Table Then
                    retVal = retVal OrElse (brc.SelectedGroupingType <> BaseReportContent.GroupType.GROUP_NONE)
                End If
            Next
            Return retVal
        End Get
    End Property

    Public Property PageBreakAfterGroup() As Boolean
        Get
            Return myActiveContent.PageBreakAfterGroup
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.PageBreakAfterGroup = Value
        End Set
    End Property

    Public Property FlatGroupingRollUpDetails() As Boolean
        Get
            Return myActiveContent.FlatGroupingRollUpDetails
        End Get
        Set(ByVal value As Boolean)
            myActiveContent.FlatGroupingRollUpDetails = value
        End Set
    End Property


    Public Property ShowExpandCollapse() As Boolean
        Get
            Return myActiveContent.ShowExpandCollapse
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.ShowExpandCollapse = Value
        End Set
    End Property

    Public Property AutoExpandDrillDown() As Boolean
        Get
            Return myActiveContent.AutoExpandDrillDown
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.AutoExpandDrillDown = Value
        End Set
    End Property

    Public Property SelectedGroupingType() As BaseReportContent.GroupType
        Get
            Return myActiveContent.SelectedGroupingType
        End Get
        Set(ByVal Value As BaseReportContent.GroupType)
            myActiveContent.SelectedGroupingType = Value
        End Set
    End Property

    Public Property HasSearchableLink() As Boolean
        Get
            Return myActiveContent.HasSearchableLink
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.HasSearchableLink = Value
        End Set
    End Property

    Public Property HasPrintableLink() As Boolean
        Get
            Return myActiveContent.HasPrintableLink
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.HasPrintableLink = Value
        End Set
    End Property

    Public Property HasExcelLink() As Boolean
        Get
            ' The getter reads the last content item in myContents (False when the list is empty),
            ' while the setter writes the active content. A value set on an active content that is
            ' not last is therefore not what this getter returns. FormatExcel depends on this
            ' getter.
            Dim bHasExcelLink As Boolean = False
            Dim i As Integer = myContents.Count - 1
            If i >= 0 Then
                bHasExcelLink = DirectCast(myContents.Item(i), BaseReportContent).HasExcelLink
            End If
            Return bHasExcelLink
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.HasExcelLink = Value
        End Set
    End Property

    Public Property HasWordLink() As Boolean
        Get
            Return myActiveContent.HasWordLink
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.HasWordLink = Value
        End Set
    End Property

    Public Property HasPPTLink() As Boolean
        Get
            Return myActiveContent.HasPPTLink
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.HasPPTLink = Value
        End Set
    End Property

    Public Property HasPDFLink() As Boolean
        Get
            Return myActiveContent.HasPDFLink
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.HasPDFLink = Value
        End Set
    End Property

    Public Property HasCSVLink() As Boolean
        Get
            Return myActiveContent.HasCSVLink
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.HasCSVLink = Value
        End Set
    End Property
    Public Property HasXMLLink() As Boolean
        Get
            Return myActiveContent.HasXMLLink
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.HasXMLLink = Value
        End Set
    End Property

    Public Property HasArchiveLink() As Boolean
        Get
            Return myActiveContent.HasArchiveLink
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.HasArchiveLink = Value
        End Set
    End Property

    Public Property HasSendMail() As Boolean
        Get
            Return myActiveContent.HasSendMail
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.HasSendMail = Value
        End Set
    End Property
    Public Property SendMailExportType() As String
        Get
            Return myActiveContent.SendMailExportType
        End Get
        Set(ByVal Value As String)
            myActiveContent.SendMailExportType = Value
        End Set
    End Property
    Public Property TableTitle() As String
        Get
            Return myActiveContent.TableTitle
        End Get
        Set(ByVal value As String)
            myActiveContent.TableTitle = value
        End Set
    End Property

    Public Property ShowRecordCount() As Boolean
        Get
            Return myActiveContent.ShowRecordCount
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.ShowRecordCount = Value
        End Set
    End Property

    Public Property ShowRowNumber() As Boolean
        Get
            Return myActiveContent.ShowRowNumber
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.ShowRowNumber = Value
        End Set
    End Property

    Public Property TablePagingStyle() As BaseReportContent.PagingStyle
        Get
            Return myActiveContent.TablePagingStyle
        End Get
        Set(ByVal Value As BaseReportContent.PagingStyle)
            myActiveContent.TablePagingStyle = Value
        End Set
    End Property

    Public Property TablePagingLocation() As BaseReportContent.PagingLocation
        Get
            Return myActiveContent.TablePagingLocation
        End Get
        Set(ByVal Value As BaseReportContent.PagingLocation)
            myActiveContent.TablePagingLocation = Value
        End Set
    End Property

    Public Property SummaryRowLocationBottom() As Boolean
        Get
            Return myActiveContent.SummaryRowLocationBottom
        End Get
        Set(ByVal value As Boolean)
            myActiveContent.SummaryRowLocationBottom = value
        End Set
    End Property

    Public Property ShowSummaryRowOnce() As Boolean
        Get
            Return myActiveContent.ShowSummaryRowOnce
        End Get
        Set(ByVal value As Boolean)
            myActiveContent.ShowSummaryRowOnce = value
        End Set
    End Property

    Public Property InteractivePagingRows() As Integer
        Get
            Return myActiveContent.InteractivePagingRows
        End Get
        Set(ByVal Value As Integer)
            myActiveContent.InteractivePagingRows = Value
        End Set
    End Property

    Public Property InteractivePagingSubRows() As Integer
        Get
            Return myActiveContent.InteractivePagingSubRows
        End Get
        Set(ByVal Value As Integer)
            myActiveContent.InteractivePagingSubRows = Value
        End Set
    End Property

    Public Property TableWidth() As Integer
        Get
            Return myActiveContent.TableWidth
        End Get
        Set(ByVal value As Integer)
            myActiveContent.TableWidth = value
        End Set
    End Property

    Public Property TableWidthScale() As String
        Get
            Return myActiveContent.TableWidthScale
        End Get
        Set(ByVal value As String)
            myActiveContent.TableWidthScale = value
        End Set
    End Property

    Public Function HasGroupedColumns() As Boolean
        ' Needs both a grouping type other than GROUP_NONE and grouped columns on the active
        ' content. AndAlso skips the column check when there is no grouping, and both parts
        ' require an active content.
        Return (SelectedGroupingType <> BaseReportContent.GroupType.GROUP_NONE) AndAlso myActiveContent.HasGroupedColumns
    End Function
#End Region

End Class
