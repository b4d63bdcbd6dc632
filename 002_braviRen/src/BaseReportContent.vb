' Holds the settings of one content item on a report, such as a table, crosstab, chart, IDV, heat
' map, label, image, header or export bar, and reports which of its columns, styles or formats are
' broken or stale. Each constructor first fixes the content type and the common paging and display
' defaults. It then creates only the sub-object that type needs: a column list, an ngCrosstab, an
' ngChart, a Heatmap, an ngLabel or an ngImage. ErrorMessage, WarningMessage and IsEmpty later
' switch on the same content type and read that sub-object directly, so they rely on the
' constructor having built it. The export, display and paging flags are plain stored values that
' callers change after construction.
Option Strict On
Imports System.Xml
Imports System.Text
Imports System.Web

<Serializable()>
Partial Public Class BaseReportContent
    Implements ICloneable

    ''' <summary>
    ''' Ordered list of steps held for callers; the constructors here do not create it, so it is
    ''' Nothing until a caller assigns a list.
    ''' </summary>
    Public Property Steps() As System.Collections.ArrayList
        Get
            Return mySteps
        End Get
        Set(ByVal value As System.Collections.ArrayList)
            mySteps = value
        End Set
    End Property

    Dim mySteps As System.Collections.ArrayList
    ''' <summary>
    ''' Builds an HTML fragment of &lt;li&gt; items, one per broken column used by the current
    ''' content type, with no enclosing list tag. The result is an empty string when nothing is
    ''' broken or when the content type has no case below. Each check skips slots that are Nothing,
    ''' so an unfilled chart or crosstab adds no message.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Dim sb As New StringBuilder
            Select Case myContentType
                Case ahUtility.ContentType.CT_Table
                    ' Table columns are named by header so the user can see which one to remove;
                    ' two broken columns give two separate items.
                    For Each col As TableColumn In myTableColumns
                        If col.Broken Then
                            sb.Append("<li>Column '")
                            sb.Append(col.Header)
                            sb.Append("' is broken. Suggestion: Remove it from your data table.</li>")
                        End If
                    Next
                    ' Grouping checks run only when a grouping type other than GROUP_NONE is
                    ' chosen, and they resolve each group key through myDataStructure, so
                    ' DataStructure must be assigned before this property is read.
                    If Not Me.myGroupType = GroupType.GROUP_NONE Then
                        ' mySQLXGroupColumns holds one ArrayList of column keys per grouping
                        ' layer; each broken key adds the same generic item, so two broken keys
                        ' add identical text twice.
                        For Each layer As ArrayList In Me.mySQLXGroupColumns
                            For Each item As String In layer
                                If Me.myDataStructure.GetColumnByKey(item).Broken Then
                                    sb.Append("<li>A grouped column is broken. Suggestion: Remove grouping based on this column.</li>")
                                End If
                            Next
                        Next
                        ' Aggregates sit in a parallel list, one ArrayList of AggregateColumn per
                        ' group layer, walked from the last layer down: with three group layers
                        ' this reads aggregate lists 2, 1 and 0, so mySQLXAggregateColumns needs
                        ' at least as many entries as mySQLXGroupColumns.
                        For layerCount As Integer = Me.mySQLXGroupColumns.Count To 1 Step -1
                            For Each agg As AggregateColumn In CType(Me.mySQLXAggregateColumns(layerCount - 1), ArrayList)
                                If agg.DataColumn.Broken Then
                                    sb.Append("<li>An Aggregated column is broken. Suggestion: Remove it from the grouping screen.</li>")
                                End If
                            Next
                        Next
                    End If
                Case ahUtility.ContentType.CT_Crosstab
                    ' Crosstab checks the header column, then every label column and every value
                    ' column; entries whose inner column is Nothing are skipped rather than
                    ' reported.
                    With Me.myCrosstab
                        If Not IsNothing(.CrosstabColumn) Then
                            If .CrosstabColumn.Broken Then
                                sb.Append("<li>Crosstab Header column is broken. Suggestion: Pick another column.</li>")
                            End If
                        End If
                        For Each work As ngCrosstabLabelColumn In .LabelColumns
                            If Not IsNothing(work.LabelColumn) Then
                                If work.LabelColumn.Broken Then
                                    sb.Append("<li>A Crosstab Label column is broken. Suggestion: Pick another column.</li>")
                                End If
                            End If
                        Next
                        For Each work As ngCrosstabValueColumn In .ValueColumns
                            If Not IsNothing(work.ValueColumn) Then
                                If work.ValueColumn.Broken Then
                                    sb.Append("<li>A Crosstab Value column is broken. Suggestion: Pick another column.</li>")
                                End If
                            End If
                        Next
                    End With
                Case ahUtility.ContentType.CT_Chart
                    ' Chart content checks the label, data and crosstab columns of myChart, each
                    ' only when it is set.
                    With Me.myChart
                        If Not IsNothing(.LabelColumn) Then
                            If .LabelColumn.Broken Then
                                sb.Append("<li>Chart Label column is broken. Suggestion: Pick another column.</li>")
                            End If
                        End If
                        If Not IsNothing(.DataColumn) Then
                            If .DataColumn.Broken Then
                                sb.Append("<li>Chart Data column is broken. Suggestion: Pick another column.</li>")
                            End If
                        End If
                        If Not IsNothing(.CrosstabColumn) Then
                            If .CrosstabColumn.Broken Then
                                sb.Append("<li>Chart Crosstab column is broken. Suggestion: Pick another column.</li>")
                            End If
                        End If
                    End With
                Case ahUtility.ContentType.CT_IDV
                    ' IDV content shares the ngChart object with charts, so the same three columns
                    ' are checked, only with IDV wording.
                    With Me.myChart
                        If Not IsNothing(.LabelColumn) Then
                            If .LabelColumn.Broken Then
                                sb.Append("<li>IDV Label column is broken. Suggestion: Pick another column.</li>")
                            End If
                        End If
                        If Not IsNothing(.DataColumn) Then
                            If .DataColumn.Broken Then
                                sb.Append("<li>IDV Data column is broken. Suggestion: Pick another column.</li>")
                            End If
                        End If
                        If Not IsNothing(.CrosstabColumn) Then
                            If .CrosstabColumn.Broken Then
                                sb.Append("<li>IDV Crosstab column is broken. Suggestion: Pick another column.</li>")
                            End If
                        End If
                    End With
                Case ahUtility.ContentType.CT_HeatMap
                    ' Heat map content checks its label, color and size columns, each only when it
                    ' is set.
                    With Me.myHeatmap
                        If Not IsNothing(.LabelColumn) Then
                            If .LabelColumn.Broken Then
                                sb.Append("<li>Heat Map Label column is broken. Suggestion: Pick another column.</li>")
                            End If
                        End If
                        If Not IsNothing(.ColorColumn) Then
                            If .ColorColumn.Broken Then
                                sb.Append("<li>Heat Map Color column is broken. Suggestion: Pick another column.</li>")
                            End If
                        End If
                        If Not IsNothing(.SizeColumn) Then
                            If .SizeColumn.Broken Then
                                sb.Append("<li>Heat Map Size column is broken. Suggestion: Pick another column.</li>")
                            End If
                        End If
                    End With
            End Select
            Return sb.ToString
        End Get
    End Property
    ''' <summary>
    ''' Same shape as ErrorMessage but for styles and formats that no longer match the application:
    ''' it returns bare &lt;li&gt; items, or an empty string when nothing is stale. Tables check
    ''' every column's own format, each conditional style in its Appearance and each summary's
    ''' aggregation format, adding one item per stale entry. Chart, IDV and heat map content have no
    ''' case here, so they never warn.
    ''' </summary>
    Public ReadOnly Property WarningMessage() As String
        Get
            Dim sb As New StringBuilder
            Select Case myContentType
                Case ahUtility.ContentType.CT_Table
                    For Each col As TableColumn In myTableColumns
                        If col.FormatBroken Then
                            sb.Append("<li>Selected format for Column '")
                            sb.Append(col.Header)
                            sb.Append("' has been modified or removed from the application. Suggestion: Pick another Format.</li>")
                        End If
                        ' One item per stale style, so a column with two stale styles lists its
                        ' header twice.
                        For Each classinfo As ngConditionalClass In col.Appearance
                            If classinfo.ConditionClassBroken Then
                                sb.Append("<li>A style selected for Column '")
                                sb.Append(col.Header)
                                sb.Append("' no longer exists in the application. Suggestion: Pick another Style.</li>")
                            End If
                        Next
                        For Each work As ahSummary In col.Summary
                            If work.AggregationFormatBroken Then
                                sb.Append("<li>A format selected for '")
                                sb.Append(col.Header)
                                sb.Append("' Column's summary has been modified or removed from the application. Suggestion: Pick another Format.</li>")
                            End If
                        Next
                    Next
                Case ahUtility.ContentType.CT_Crosstab
                    With Me.myCrosstab
                        ' Crosstab warnings name no column, only the kind of format; every label
                        ' column's format and all three formats of every value column are checked.
                        For Each col As ngCrosstabLabelColumn In .LabelColumns
                            If col.LabelFormatBroken Then
                                sb.Append("<li>Crosstab Label column format has been modified or removed from the application. Suggestion: Pick another format.</li>")
                            End If
                        Next
                        For Each col As ngCrosstabValueColumn In .ValueColumns
                            If col.ValueFormatBroken Then
                                sb.Append("<li>Crosstab Value column format has been modified or removed from the application. Suggestion: Pick another format.</li>")
                            End If
                            If col.SummaryRowFormatBroken Then
                                sb.Append("<li>Crosstab Summary row format has been modified or removed from the application. Suggestion: Pick another format.</li>")
                            End If
                            If col.SummaryColFormatBroken Then
                                sb.Append("<li>Crosstab Summary column format has been modified or removed from the application. Suggestion: Pick another format.</li>")
                            End If
                        Next
                    End With
                Case ahUtility.ContentType.CT_Label
                    ' Label and image content each check one appearance flag on their own object,
                    ' read without a Nothing check, so that object must exist for this content
                    ' type.
                    If Me.myLabel.AppearanceBroken Then
                        sb.Append("<li>Selected Style no longer exists in the application. Suggestion: Pick another Style.</li>")
                    End If

                Case ahUtility.ContentType.CT_Image
                    If Me.myImage.AppearanceBroken Then
                        sb.Append("<li>Selected Style no longer exists in the application. Suggestion: Pick another Style.</li>")
                    End If
            End Select
            Return sb.ToString
        End Get
    End Property

    ''' <summary>
    ''' Read-only: the content type is fixed by the constructor, after the XML constructor has
    ''' folded deprecated chart ids into CT_Chart.
    ''' </summary>
    Public ReadOnly Property ContentType() As ahUtility.ContentType
        Get
            Return Me.myContentType
        End Get
    End Property
    ''' <summary>
    ''' ItemID and ItemIndex come from the constructor's ID and Index arguments and can be reset
    ''' later; nothing here keeps the two in step.
    ''' </summary>
    Public Property ItemID() As Integer
        Get
            Return myItemID
        End Get
        Set(ByVal value As Integer)
            myItemID = value
        End Set
    End Property
    Public Property ItemIndex() As Integer
        Get
            Return myItemIndex
        End Get
        Set(ByVal value As Integer)
            myItemIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Numeric id of the content type; for deprecated bar, line and scatter ids the XML constructor
    ''' stores the CT_Chart id instead, so it can differ from the ContentID attribute that was read.
    ''' </summary>
    Public Property ContentID() As Integer
        Get
            Return myContentID
        End Get
        Set(ByVal value As Integer)
            myContentID = value
        End Set
    End Property
    Public Property ContentName() As String
        Get
            Return myContentName
        End Get
        Set(ByVal value As String)
            myContentName = value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to ContentName when no title is stored. VB string comparison treats Nothing as
    ''' equal to String.Empty, so a title of Nothing or "" both yield the name; e.g. title "" with
    ''' name "Summary" returns "Summary".
    ''' </summary>
    Public Property ContentTitle() As String
        Get
            Dim value As String
            value = myContentTitle
            If value = String.Empty Then value = myContentName
            Return value
        End Get
        Set(ByVal value As String)
            myContentTitle = value
        End Set
    End Property


    ''' <summary>
    ''' Steps are counted from 1. A stored value below 1, such as 0 or -3, is raised to 1 on read
    ''' and written back, so the first get can change the field itself.
    ''' </summary>
    Public Property ActiveStepIndex() As Integer
        Get
            If myActiveStepIndex < 1 Then myActiveStepIndex = 1
            Return myActiveStepIndex
        End Get
        Set(ByVal value As Integer)
            myActiveStepIndex = value
        End Set
    End Property
    ''' <summary>
    ''' Unit text for sizes; it starts as "px" from the field initializer.
    ''' </summary>
    Public Property Scale() As String
        Get
            Return myScale
        End Get
        Set(ByVal value As String)
            myScale = value
        End Set
    End Property
    ''' <summary>
    ''' Set only by the constructors: False for header and export content, True for every other
    ''' type.
    ''' </summary>
    Public ReadOnly Property MayMove() As Boolean
        Get
            Return myMayMove
        End Get
    End Property

    ''' <summary>
    ''' True when no columns have been chosen yet. Charts and IDV count as empty only when both data
    ''' and label columns are unset. Crosstabs count as empty only when the header is unset and both
    ''' column lists are empty, and heat maps only when all three columns are unset. Tables count as
    ''' empty when the column list has no entries, and every other type returns False. The matching
    ''' sub-object is read without a Nothing check.
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Dim value As Boolean = False
            Select Case myContentType
                Case ahUtility.ContentType.CT_IDV, ahUtility.ContentType.CT_Chart
                    value = (IsNothing(myChart.DataColumn) And IsNothing(myChart.LabelColumn))
                Case ahUtility.ContentType.CT_Table
                    value = (myTableColumns.Count = 0)
                Case ahUtility.ContentType.CT_Crosstab
                    value = (IsNothing(myCrosstab.CrosstabColumn) And myCrosstab.LabelColumns.Count = 0 And myCrosstab.ValueColumns.Count = 0)
                Case ahUtility.ContentType.CT_HeatMap
                    value = (IsNothing(myHeatmap.LabelColumn) And IsNothing(myHeatmap.SizeColumn) And IsNothing(myHeatmap.ColorColumn))
            End Select
            Return value
        End Get
    End Property


    ''' <summary>
    ''' Both constructors set this to False; callers raise it when needed.
    ''' </summary>
    Public Property IsRequired() As Boolean
        Get
            Return myIsRequired
        End Get
        Set(ByVal value As Boolean)
            myIsRequired = value
        End Set
    End Property
    ''' <summary>
    ''' ShowDate and ShowTime start False as Boolean defaults; ShowTitle starts True and
    ''' ShowDescription False from their field initializers, which the constructors leave untouched.
    ''' </summary>
    Public Property ShowDate() As Boolean
        Get
            Return myIsDateShown
        End Get
        Set(ByVal value As Boolean)
            myIsDateShown = value
        End Set
    End Property
    Public Property ShowTime() As Boolean
        Get
            Return myIsTimeShown
        End Get
        Set(ByVal value As Boolean)
            myIsTimeShown = value
        End Set
    End Property
    Public Property ShowTitle() As Boolean
        Get
            Return myIsTitleShown
        End Get
        Set(ByVal value As Boolean)
            myIsTitleShown = value
        End Set
    End Property
    Public Property ShowDescription() As Boolean
        Get
            Return myIsDescriptionShown
        End Get
        Set(ByVal value As Boolean)
            myIsDescriptionShown = value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return myTitle
        End Get
        Set(ByVal value As String)
            myTitle = value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return myDescription
        End Get
        Set(ByVal value As String)
            myDescription = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only here; the XML constructor creates the ngLabel for CT_Label content.
    ''' </summary>
    Public ReadOnly Property Label() As braviRen.ngLabel
        Get
            Return myLabel
        End Get
    End Property

    Private myLabel As ngLabel
    ''' <summary>
    ''' Unlike Label, Image can be replaced by callers; the XML constructor creates one for CT_Image
    ''' content.
    ''' </summary>
    Public Property Image() As braviRen.ngImage
        Get
            Return myImage
        End Get
        Set(ByVal value As braviRen.ngImage)
            myImage = value
        End Set
    End Property

    Private myImage As ngImage
    ''' <summary>
    ''' Any value other than GROUP_NONE makes ErrorMessage inspect the grouped and aggregated
    ''' columns.
    ''' </summary>
    Public Property SelectedGroupingType() As GroupType
        Get
            Return myGroupType
        End Get
        Set(ByVal value As GroupType)
            myGroupType = value
        End Set
    End Property

    ''' <summary>
    ''' The link and export flags below are stored as set, with no checks; neither constructor
    ''' assigns them, so each starts False. The CSV, XML, archive and mail members are Friend and so
    ''' are visible only inside this assembly.
    ''' </summary>
    Public Property HasSearchableLink() As Boolean
        Get
            Return myIsSearchable
        End Get
        Set(ByVal value As Boolean)
            myIsSearchable = value
        End Set
    End Property

    Public Property HasPrintableLink() As Boolean
        Get
            Return myIsPrintable
        End Get
        Set(ByVal value As Boolean)
            myIsPrintable = value
        End Set
    End Property

    Public Property HasExcelLink() As Boolean
        Get
            Return myAllowExcelExport
        End Get
        Set(ByVal value As Boolean)
            myAllowExcelExport = value
        End Set
    End Property

    Public Property HasWordLink() As Boolean
        Get
            Return myAllowWordExport
        End Get
        Set(ByVal value As Boolean)
            myAllowWordExport = value
        End Set
    End Property
    Public Property HasPPTLink() As Boolean
        Get
            Return myAllowPPTExport
        End Get
        Set(ByVal value As Boolean)
            myAllowPPTExport = value
        End Set
    End Property

    Public Property HasPDFLink() As Boolean
        Get
            Return myAllowPDFExport
        End Get
        Set(ByVal value As Boolean)
            myAllowPDFExport = value
        End Set
    End Property
    Friend Property HasCSVLink() As Boolean
        Get
            Return myAllowCSVExport
        End Get
        Set(ByVal value As Boolean)
            myAllowCSVExport = value
        End Set
    End Property
    Friend Property HasXMLLink() As Boolean
        Get
            Return myAllowXMLExport
        End Get
        Set(ByVal value As Boolean)
            myAllowXMLExport = value
        End Set
    End Property

    Friend Property HasArchiveLink() As Boolean
        Get
            Return myAllowArchival
        End Get
        Set(ByVal value As Boolean)
            myAllowArchival = value
        End Set
    End Property
    Friend Property HasSendMail() As Boolean
        Get
            Return mySendMail
        End Get
        Set(ByVal value As Boolean)
            mySendMail = value
        End Set
    End Property
    ''' <summary>
    ''' Export type text kept alongside the mail flag; it starts Nothing.
    ''' </summary>
    Friend Property SendMailExportType() As String
        Get
            Return mySendMailExportType
        End Get
        Set(ByVal value As String)
            mySendMailExportType = value
        End Set
    End Property

    Friend Property TableTitle() As String
        Get
            Return Me.myTableTitle
        End Get
        Set(ByVal value As String)
            Me.myTableTitle = value
        End Set
    End Property

    Friend Property ShowRecordCount() As Boolean
        Get
            Return Me.myShowRecordCount
        End Get
        Set(ByVal value As Boolean)
            Me.myShowRecordCount = value
        End Set
    End Property

    Friend Property ShowRowNumber() As Boolean
        Get
            Return Me.myShowRowNumber
        End Get
        Set(ByVal value As Boolean)
            Me.myShowRowNumber = value
        End Set
    End Property
    ''' <summary>
    ''' The XML constructor picks PS_APPEND when IsMobile is True and PS_INTERACTIVE otherwise; the
    ''' argument constructor always picks PS_INTERACTIVE.
    ''' </summary>
    Public Property TablePagingStyle() As PagingStyle
        Get
            Return Me.myPagingStyle
        End Get
        Set(ByVal value As PagingStyle)
            Me.myPagingStyle = value
        End Set
    End Property
    Public Property TablePagingLocation() As PagingLocation
        Get
            Return Me.myPagingLocation
        End Get
        Set(ByVal value As PagingLocation)
            Me.myPagingLocation = value
        End Set
    End Property
    ''' <summary>
    ''' Rows per page, taken from the RowsPerPage setting, or 15 when that setting is empty.
    ''' </summary>
    Friend Property InteractivePagingRows() As Integer
        Get
            Return Me.myInteractivePagingRows
        End Get
        Set(ByVal value As Integer)
            Me.myInteractivePagingRows = value
        End Set
    End Property
    ''' <summary>
    ''' Rows per sub page, taken from the RowsPerSubPage setting, or 50 when that setting is empty.
    ''' </summary>
    Friend Property InteractivePagingSubRows() As Integer
        Get
            Return Me.myInteractivePagingSubRows
        End Get
        Set(ByVal value As Integer)
            Me.myInteractivePagingSubRows = value
        End Set
    End Property
    ''' <summary>
    ''' Both constructors show the summary row once; the XML constructor sets this flag to False and
    ''' the argument constructor sets it to True.
    ''' </summary>
    Friend Property SummaryRowLocationBottom() As Boolean
        Get
            Return Me.mySummaryRowLocationBottom
        End Get
        Set(ByVal value As Boolean)
            Me.mySummaryRowLocationBottom = value
        End Set
    End Property
    Friend Property ShowSummaryRowOnce() As Boolean
        Get
            Return Me.myShowSummaryRowOnce
        End Get
        Set(ByVal value As Boolean)
            Me.myShowSummaryRowOnce = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at -1 in both constructors, with "px" as its scale; no range is enforced on set.
    ''' </summary>
    Friend Property TableWidth() As Integer
        Get
            Return Me.myTableWidth
        End Get
        Set(ByVal value As Integer)
            Me.myTableWidth = value
        End Set
    End Property
    Friend Property TableWidthScale() As String
        Get
            Return Me.myTableWidthScale
        End Get
        Set(ByVal value As String)
            Me.myTableWidthScale = value
        End Set
    End Property
    ''' <summary>
    ''' Id of the data structure the content reads from. It is "AHNoData" for header and export
    ''' content, and for label and image content built from XML. It is empty when the XML has no
    ''' Data node, and otherwise holds the given value.
    ''' </summary>
    Public Property DataStructureID() As String

        Get
            Return myDataStructureID
        End Get
        Set(ByVal value As String)
            myDataStructureID = value
        End Set
    End Property

    ''' <summary>
    ''' The data structure object itself; the constructors do not set it, and ErrorMessage looks up
    ''' grouped columns by key through it.
    ''' </summary>
    Public Property DataStructure() As braviRen.DataStructure
        Get
            Return myDataStructure
        End Get
        Set(ByVal value As braviRen.DataStructure)
            myDataStructure = value
        End Set
    End Property

    Dim myDataStructureID As String
    Dim myDataStructure As DataStructure
    ''' <summary>
    ''' Returns the array itself, not a copy, so callers can set per-step flags in place; it has
    ''' seven slots, indices 0 to 6, because a VB array declaration gives the upper bound.
    ''' </summary>
    Friend ReadOnly Property IsStepInitialized() As Boolean()
        Get
            Return Me.myIsStepInitialized
        End Get
    End Property

    Public Property PageBreakAfterGroup() As Boolean
        Get
            Return Me.myPageBreakAfterGroup
        End Get
        Set(ByVal value As Boolean)
            Me.myPageBreakAfterGroup = value
        End Set
    End Property
    Public Property FlatGroupingRollUpDetails() As Boolean
        Get
            Return Me.myFlatGroupingRollUpDetails
        End Get
        Set(ByVal value As Boolean)
            Me.myFlatGroupingRollUpDetails = value
        End Set
    End Property
    Public Property ShowExpandCollapse() As Boolean
        Get
            Return Me.myShowExpandCollapse
        End Get
        Set(ByVal value As Boolean)
            Me.myShowExpandCollapse = value
        End Set
    End Property
    Public Property AutoExpandDrillDown() As Boolean
        Get
            Return Me.myAutoExpandDrillDown
        End Get
        Set(ByVal value As Boolean)
            Me.myAutoExpandDrillDown = value
        End Set
    End Property
    ''' <summary>
    ''' Chart type as a plain Integer, read from myChart, which the constructors create for chart
    ''' and IDV content.
    ''' </summary>
    Public ReadOnly Property ahChartType() As Integer
        Get
            Return CInt(Me.myChart.ahChartType)
        End Get
    End Property

    ''' <summary>
    ''' Holds TableColumn objects. It is created for each content type that gets past the early
    ''' exits and stays Nothing for header and export content, and for label and image content built
    ''' from XML.
    ''' </summary>
    Dim myTableColumns As ArrayList
    Dim myScale As String = "px"
    Dim myItemID As Integer
    Dim myItemIndex As Integer
    Dim myContentID As Integer
    Dim myContentName As String
    Dim myContentTitle As String
    Dim myContentType As ahUtility.ContentType
    Dim myActiveStepIndex As Integer
    Dim myMayMove As Boolean
    Dim myIsRequired As Boolean
    Dim myIsStepInitialized(6) As Boolean
    ''' <summary>
    ''' One ArrayList of group column keys per grouping layer, read by ErrorMessage.
    ''' </summary>
    Dim mySQLXGroupColumns As New ArrayList
    ''' <summary>
    ''' One ArrayList of AggregateColumn per grouping layer, indexed in step with
    ''' mySQLXGroupColumns.
    ''' </summary>
    Dim mySQLXAggregateColumns As New ArrayList
    Dim myLayerFeatures As New ArrayList
    Dim myIsDateShown As Boolean
    Dim myIsTimeShown As Boolean
    Dim myIsTitleShown As Boolean = True
    Dim myIsDescriptionShown As Boolean = False
    Dim myTitle As String
    Dim myDescription As String
    Dim myGroupType As GroupType
    Dim myPageBreakAfterGroup As Boolean
    Dim myFlatGroupingRollUpDetails As Boolean
    Dim myShowExpandCollapse As Boolean
    Dim myAutoExpandDrillDown As Boolean
    Dim myTableTitle As String
    Dim myShowRecordCount As Boolean
    Dim myShowRowNumber As Boolean
    Dim myPagingStyle As PagingStyle
    Dim myPagingLocation As PagingLocation
    Dim myInteractivePagingRows As Integer
    Dim myInteractivePagingSubRows As Integer
    Dim myShowSummaryRowOnce As Boolean
    Dim mySummaryRowLocationBottom As Boolean
    Dim myTableWidth As Integer = -1
    Dim myTableWidthScale As String = "px"
    Dim myCrosstab As ngCrosstab
    Dim myChart As ngChart
    Dim myHeatmap As Heatmap

    Dim myIsSearchable As Boolean
    Dim myIsPrintable As Boolean
    Dim myAllowExcelExport As Boolean
    Dim myAllowWordExport As Boolean
    Dim myAllowPPTExport As Boolean
    Dim myAllowPDFExport As Boolean
    Dim myAllowCSVExport As Boolean
    Dim myAllowXMLExport As Boolean
    Dim myAllowArchival As Boolean
    Dim mySendMail As Boolean
    Dim mySendMailExportType As String

    ''' <summary>
    ''' Public fields with no accessors; dtClasses starts Nothing and neither field is set by the
    ''' constructors.
    ''' </summary>
    Public dtClasses As DataTable = Nothing
    Public ContainerDataID As String

    ''' <summary>
    ''' Fallbacks used when the RowsPerPage or RowsPerSubPage setting is an empty string.
    ''' </summary>
    Private Const DEFAULT_PAGING_ROWS As Integer = 15
    Private Const DEFAULT_PAGING_SUB_ROWS As Integer = 50

    ''' <summary>
    ''' Builds content from a report XML element. ContentID must be numeric text: GetAttribute
    ''' returns an empty string for a missing attribute, and converting that to Integer throws.
    ''' </summary>
    Sub New(ByRef eleContent As Xml.XmlElement, ByVal Index As Integer, ByVal ID As Integer, Optional ByVal IsMobile As Boolean = False)
        Dim iContentID As Integer
        Dim ctContentType As ahUtility.ContentType
        Dim c As String
        Dim d As String

        iContentID = CType(eleContent.GetAttribute("ContentID"), Integer)
        ctContentType = CType(iContentID, ahUtility.ContentType)
        ' Deprecated bar, line and scatter ids are folded into CT_Chart and iContentID is
        ' rewritten to match, so ContentID stores the chart id; the original attribute is read
        ' again below to choose the chart group.
        Select Case ctContentType
            Case ahUtility.ContentType.CT_BarChart_Deprecated, ahUtility.ContentType.CT_LineChart_Deprecated, ahUtility.ContentType.CT_ScatterChart_Deprecated
                ctContentType = ahUtility.ContentType.CT_Chart
                iContentID = CType(ctContentType, Integer)
        End Select
        myContentType = ctContentType
        ' d holds the rows-per-page text and c the rows-per-sub-page text; an empty setting falls
        ' back to the constants, and a non-numeric one makes the CInt calls below throw.
        With ahUtility.NewSettings
            d = .RowsPerPage
            If d = "" Then d = DEFAULT_PAGING_ROWS.ToString
            c = .RowsPerSubPage
            If c = "" Then c = DEFAULT_PAGING_SUB_ROWS.ToString
        End With
        Me.myPageBreakAfterGroup = False
        myFlatGroupingRollUpDetails = False
        Me.myShowExpandCollapse = False
        Me.myAutoExpandDrillDown = False
        Me.myInteractivePagingRows = CInt(d)
        If IsMobile Then
            Me.myPagingStyle = Global.braviRen.BaseReportContent.PagingStyle.PS_APPEND
        Else
            Me.myPagingStyle = Global.braviRen.BaseReportContent.PagingStyle.PS_INTERACTIVE
        End If
        Me.myPagingLocation = Global.braviRen.BaseReportContent.PagingLocation.PL_TOP
        myInteractivePagingSubRows = CInt(c)
        myShowSummaryRowOnce = True
        mySummaryRowLocationBottom = False
        myTableWidth = -1
        myTableWidthScale = "px"

        myItemID = ID
        myItemIndex = Index
        myActiveStepIndex = 1 ' First Step
        myContentID = iContentID
        ' A missing ContentTitle attribute yields an empty string, so the ContentTitle property
        ' then falls back to ContentName.
        myContentTitle = eleContent.GetAttribute("ContentTitle")
        myDataStructureID = "AHNoData"
        myMayMove = True
        myIsRequired = False
        ' Header and export content may not move and stop here with no column list or sub-object;
        ' label and image content create only their own object and stop. All of them keep
        ' DataStructureID as "AHNoData".
        Select Case myContentType
            Case ahUtility.ContentType.CT_Header, ahUtility.ContentType.CT_Exports
                Me.myMayMove = False
                Exit Sub
            Case ahUtility.ContentType.CT_Label
                myLabel = New ngLabel
                Exit Sub
            Case ahUtility.ContentType.CT_Image
                myImage = New ngImage
                Exit Sub
            Case Else
        End Select

        ' Without a Data child the id becomes empty; with one, its DataStructureID attribute must
        ' exist, because the Attributes indexer returns Nothing for a missing name and reading
        ' .Value would then throw.
        Dim eleData As Xml.XmlNode = eleContent.SelectSingleNode("Data")
        myTableColumns = New ArrayList
        If IsNothing(eleData) Then
            myDataStructureID = String.Empty
        Else
            myDataStructureID = eleData.Attributes("DataStructureID").Value
        End If
        ' Create the sub-object that the later checks read for this type; tables use only the
        ' column list made above.
        Select Case myContentType
            Case ahUtility.ContentType.CT_Crosstab
                myCrosstab = New ngCrosstab
            Case ahUtility.ContentType.CT_IDV
                myChart = New ngChart
                myChart.ID = 0
                myChart.ChartTypeGroup = "IDV"
                myChart.Title = ""
                ' IDV content built from XML is sized "Large", while the argument constructor uses
                ' "Medium".
                myChart.SetDimensions(False, "Large")
            Case ahUtility.ContentType.CT_Chart
                myChart = New ngChart
                myChart.ID = 0
                Dim chartType As ahUtility.ChartType
                ' The group is taken from the original ContentID attribute, not the folded type,
                ' so old bar, line and scatter content keeps its kind: a CT_BarChart_Deprecated id
                ' gives group "Bar" before GuessChartType picks the exact type.
                If IsNothing(eleContent.Attributes("ChartType")) Then
                    ' if chart type is not present we default it to PieChart as default
                    Select Case CType(CType(eleContent.GetAttribute("ContentID"), Integer), ahUtility.ContentType)
                        Case ahUtility.ContentType.CT_Chart
                            myChart.ChartTypeGroup = "Pie"
                        Case ahUtility.ContentType.CT_BarChart_Deprecated
                            myChart.ChartTypeGroup = "Bar"
                        Case ahUtility.ContentType.CT_LineChart_Deprecated
                            myChart.ChartTypeGroup = "Line"
                        Case ahUtility.ContentType.CT_ScatterChart_Deprecated
                            myChart.ChartTypeGroup = "Scatter"
                    End Select
                    myChart.GuessChartType()
                Else
                    ' Otherwise the numeric ChartType attribute sets the exact type and, through
                    ' GetChartTypeGroup, its group.
                    chartType = CType(CInt(eleContent.GetAttribute("ChartType")), ahUtility.ChartType)
                    myChart.ChartTypeGroup = ahUtility.GetChartTypeGroup(chartType)
                    myChart.ahChartType = chartType
                End If
                myChart.Title = ""
                ' Pie charts from XML turn the legend off, set relevance to "NumberOfRows" with
                ' value 10 and pass True to SetDimensions; other groups pass False. Both branches
                ' use "Medium".
                If myChart.ChartTypeGroup = "Pie" Then
                    myChart.UseLegend = False
                    myChart.UseRelevance = True
                    myChart.RelevanceType = "NumberOfRows"
                    myChart.RelevanceValue = 10
                    myChart.SetDimensions(True, "Medium")
                Else
                    myChart.SetDimensions(False, "Medium")
                End If
                ' InitVars runs last, after the group, the type and the dimensions are set.
                myChart.InitVars()
            Case ahUtility.ContentType.CT_HeatMap
                ' Heat maps start at size "Large".
                myHeatmap = New Heatmap
                myHeatmap.Size = "Large"
        End Select
    End Sub
    ''' <summary>
    ''' Builds content from explicit values instead of XML. The ChartType argument is used only for
    ''' CT_Chart content, and DataStructureID is taken as given for every type except header and
    ''' export.
    ''' </summary>
    Sub New(ByVal Index As Integer, ByVal ID As Integer, ByVal iContentID As Integer, ByVal ChartType As Integer, ByVal ContentName As String, ByVal DataStructureID As String, Optional ByVal IsMobile As Boolean = False)
        Dim ctContentType As ahUtility.ContentType
        Dim c As String
        Dim d As String

        ' No folding of deprecated chart ids happens here, so the given id becomes the content
        ' type as it is.
        ctContentType = CType(iContentID, ahUtility.ContentType)
        myContentType = ctContentType
        With ahUtility.NewSettings
            d = .RowsPerPage
            If d = "" Then d = DEFAULT_PAGING_ROWS.ToString
            c = .RowsPerSubPage
            If c = "" Then c = DEFAULT_PAGING_SUB_ROWS.ToString
        End With
        myPageBreakAfterGroup = False
        Me.myFlatGroupingRollUpDetails = False
        myShowExpandCollapse = False
        myAutoExpandDrillDown = False
        myInteractivePagingRows = CInt(d)
        myPagingStyle = Global.braviRen.BaseReportContent.PagingStyle.PS_INTERACTIVE
        Me.myPagingLocation = Global.braviRen.BaseReportContent.PagingLocation.PL_TOP
        myInteractivePagingSubRows = CInt(c)
        myShowSummaryRowOnce = True
        mySummaryRowLocationBottom = True
        myTableWidth = -1
        myTableWidthScale = "px"

        myItemID = ID
        myItemIndex = Index
        myActiveStepIndex = 1 ' First Step
        myContentID = iContentID
        myContentTitle = ""
        myDataStructureID = "AHNoData"
        myMayMove = True
        myIsRequired = False
        ' Only header and export content exit early here; every other type gets a column list and
        ' the given DataStructureID.
        Select Case myContentType
            Case ahUtility.ContentType.CT_Header, ahUtility.ContentType.CT_Exports
                Me.myMayMove = False
                Exit Sub
            Case Else
        End Select

        myTableColumns = New ArrayList
        ' The parameter DataStructureID hides the property of the same name, so this stores the
        ' argument.
        myDataStructureID = DataStructureID
        Select Case myContentType
            Case ahUtility.ContentType.CT_Crosstab
                myCrosstab = New ngCrosstab
            Case ahUtility.ContentType.CT_IDV
                myChart = New ngChart
                myChart.ID = 0
                myChart.ChartTypeGroup = "IDV"
                myChart.Title = ""
                myChart.SetDimensions(False, "Medium")
            Case ahUtility.ContentType.CT_Chart
                myChart = New ngChart
                myChart.ID = 0
                ' VB names are case-insensitive, so a local named chartType would clash with the
                ' ChartType parameter; hence chartType1.
                Dim chartType1 As ahUtility.ChartType
                chartType1 = CType(ChartType, ahUtility.ChartType)
                myChart.ChartTypeGroup = ahUtility.GetChartTypeGroup(chartType1)
                myChart.ahChartType = chartType1
                myChart.Title = ""
                ' Pie charts built this way keep the legend on and set no relevance, unlike those
                ' built from XML.
                If myChart.ChartTypeGroup = "Pie" Then
                    myChart.UseLegend = True
                    myChart.SetDimensions(True, "Medium")
                Else
                    myChart.SetDimensions(False, "Medium")
                End If
                ' InitVars runs last here too, after the type and the dimensions are set.
                myChart.InitVars()
        End Select
    End Sub
End Class
