' Turns aggregate calls in a summary's calculation text into numbered placeholders, and fills in
' default captions and formats on the crosstab, heatmap and chart settings before handing them
' out. The Get functions change the stored crosstab, heatmap and chart objects in place and return
' those same instances, so every caller sees the normalized values. Clone makes a deep copy by
' running the whole content through BinaryFormatter. TableColumn holds one table column's display
' settings, and its nested comparer orders columns by RowOrder.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.IO.Compression
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions
Imports ahUtility.Common
Imports rdBase.cBase
Imports rdHash.cRDHash
Imports ahDataProvider

Partial Public Class BaseReportContent
    Implements ICloneable

#Region "--- private members ---"

#End Region

#Region "--- internal functions ---"
    Private Sub ResolveCalcAggrDefinition(ByRef smry As ahSummary)

        Dim sDefinition As String = smry.AggregationDefinition
        ' Both lists are rebuilt on every call and filled in step, so entry k of one belongs with
        ' entry k of the other.
        smry.AggregationCalcUsedAggregations = New ArrayList
        smry.AggregationCalcUsedColumns = New ArrayList
        ' Matches a function-style call whose argument is a «…».«…» reference and which no word
        ' character precedes.
        Dim sPattern As String = "(?<!\w)[sum|average|stdev|distinctcount|count|max|min]+[\s]*\([\s]*«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»[\s]*\)"
        Dim r As Regex = New Regex(sPattern, RegexOptions.IgnoreCase)
        Dim m As MatchCollection = r.Matches(sDefinition)
        Dim sAgg As String
        Dim sSummary As String
        Dim aggDef As String
        Dim avColumns As ArrayList

        ' The candidate columns come from DataStructure, covering all data categories and column
        ' definition types.
        avColumns = DataStructure(False, False, ahUtility.DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL, False, True, True)
        Dim iSummary As Integer = 0
        Dim myMatch As Match
        For Each myMatch In m
            ' The function name is the text before the first "(", trimmed but kept in its original
            ' case, and it is stored as written.
            sAgg = myMatch.Value.Substring(0, myMatch.Value.IndexOf("(")).Trim
            Select Case sAgg.ToLower(CultureInfo.InvariantCulture)
                Case "sum", "average", "stdev", "count", "distinctcount", "maximum", "minimum", "max", "min"
                    'do nothing
                Case Else
                    'do nothing
            End Select
            ' Takes the argument between the first "(" and the last ")". For example, "sum(
            ' «Orders».«Amount» )" gives "«Orders».«Amount»" after trimming, and removing the
            ' guillemets leaves "Orders.Amount".
            aggDef = myMatch.Value.Substring(myMatch.Value.IndexOf("(") + 1)
            aggDef = aggDef.Substring(0, aggDef.LastIndexOf(")"))
            aggDef = aggDef.Replace("«", "")
            aggDef = aggDef.Replace("»", "")
            aggDef = aggDef.Trim
            sSummary = ""
            Dim dscCol As AHDataSourceColumn
            For Each dscCol In avColumns
                If dscCol.ColumnKey = aggDef Then
                    smry.AggregationCalcUsedColumns.Add(dscCol)
                    smry.AggregationCalcUsedAggregations.Add(sAgg)
                    ' The placeholder number comes from the match counter, not from the list size.
                    ' A skipped, unmatched call therefore leaves a gap in the numbering.
                    sSummary = "@Data.Summary_" + iSummary.ToString + "~"
                    dscCol.Used = True
                    Exit For
                End If
            Next
            ' Replace swaps every occurrence of this exact call text at once. A later identical
            ' match finds nothing left to replace, yet the counter still advances.
            sDefinition = sDefinition.Replace(myMatch.Value, sSummary)
            iSummary += 1
        Next
        smry.AggregationCalcResolvedDefinition = sDefinition
    End Sub

    ''' <summary>
    ''' Maps "(none)" in any letter case to an empty format and returns anything else unchanged.
    ''' sFormat must not be Nothing.
    ''' </summary>
    Private Function GetValidFormat(ByVal sFormat As String) As String
        Dim sRet As String

        If sFormat.ToLower(CultureInfo.InvariantCulture) = "(none)" Then
            sRet = ""
        Else
            sRet = sFormat
        End If
        Return sRet
    End Function

    Function HasGroupedColumns() As Boolean
        Return (mySQLXGroupColumns.Count > 0)
    End Function

    ''' <summary>
    ''' When a crosstab column is set, CrosstabFormat is reset to that column's default on every
    ''' call. A missing crosstab is returned as Nothing.
    ''' </summary>
    Friend Function GetCrosstab() As ngCrosstab
        If Not IsNothing(myCrosstab) Then
            With myCrosstab
                If Not IsNothing(.CrosstabColumn) Then
                    .CrosstabFormat = .CrosstabColumn.DefaultFormat
                End If
            End With
        End If
        Return myCrosstab
    End Function

    ''' <summary>
    ''' Runs only when a label column is set, and then also reads ColorColumn and SizeColumn, so
    ''' those must be set too. Empty captions take the column labels. Missing formats, or those
    ''' equal to "(none)", take the columns' default formats.
    ''' </summary>
    Friend Function GetHeatmap() As Heatmap
        With myHeatmap
            If Not IsNothing(.LabelColumn) Then
                If .LabelColumnCaption = String.Empty Then
                    .LabelColumnCaption = .LabelColumn.ColumnLabel
                End If
                ' This test is case-sensitive, unlike GetValidFormat.
                If (.LabelFormat Is Nothing) OrElse (.LabelFormat.Trim = "(none)") Then
                    .LabelFormat = .LabelColumn.DefaultFormat
                End If

                If .ColorColumnCaption = String.Empty Then
                    .ColorColumnCaption = .ColorColumn.ColumnLabel
                End If
                If (.ColorFormat Is Nothing) OrElse (.ColorFormat.Trim = "(none)") Then
                    .ColorFormat = .ColorColumn.DefaultFormat
                End If
                ' Count, STDEV and DistinctCount produce plain numbers rather than values of the
                ' column's own kind, so their format is forced to "General Number". The names are
                ' matched case-sensitively.
                Select Case .ColorAggregate
                    Case "Count", "STDEV", "DistinctCount"
                        .ColorFormat = "General Number"
                    Case Else
                        If (.ColorFormat Is Nothing) OrElse (.ColorFormat.Trim = "(none)") Then
                            .ColorFormat = .ColorColumn.DefaultFormat
                        End If
                End Select

                If .SizeColumnCaption = String.Empty Then
                    .SizeColumnCaption = .SizeColumn.ColumnLabel
                End If
                If (.SizeFormat Is Nothing) OrElse (.SizeFormat.Trim = "(none)") Then
                    .SizeFormat = .SizeColumn.DefaultFormat
                End If
                Select Case .SizeAggregate
                    Case "Count", "STDEV", "DistinctCount"
                        .SizeFormat = "General Number"
                    Case Else
                        If (.SizeFormat Is Nothing) OrElse (.SizeFormat.Trim = "(none)") Then
                            .SizeFormat = .SizeColumn.DefaultFormat
                        End If
                End Select
            End If
        End With
        Return myHeatmap
    End Function

    ''' <summary>
    ''' Whenever a data column is set, ValueFormat is recomputed from ValueFunction, so any earlier
    ''' value is overwritten. For the IDV group, the named format is then turned into an explicit
    ''' pattern built from the current culture.
    ''' </summary>
    Friend Function GetChart() As ngChart
        With myChart
            If Not IsNothing(.DataColumn) Then
                Select Case .ValueFunction
                    Case "Count", "Standard_Deviation"
                        .ValueFormat = "General Number"
                    Case Else
                        .ValueFormat = .DataColumn.DefaultFormat
                End Select
                If .ChartTypeGroup = "IDV" Then
                    Dim s As String = ""
                    Dim fm As NumberFormatInfo = NumberFormatInfo.CurrentInfo

                    ' Lower-casing lets "Currency" and "Percent" match whatever their case.
                    Select Case .ValueFormat.ToLower(CultureInfo.InvariantCulture)
                        Case "currency"
                            Dim iGroupSize As Integer = fm.CurrencyGroupSizes(0)

                            s = fm.CurrencySymbol
                            ' The first loop writes one full digit group. The second writes one
                            ' digit fewer, because the following "0" completes that group. With
                            ' symbol "$", group size 3, separator ",", decimal "." and 2 digits,
                            ' the result is "$###,##0.00".
                            For i As Integer = 1 To (iGroupSize)
                                s &= "#"
                            Next
                            s &= fm.CurrencyGroupSeparator
                            For i As Integer = 2 To (iGroupSize)
                                s &= "#"
                            Next
                            s &= "0"
                            s &= fm.CurrencyDecimalSeparator
                            For i As Integer = 1 To (fm.CurrencyDecimalDigits)
                                s &= "0"
                            Next
                        Case "percent"
                            Dim iGroupSize As Integer = fm.PercentGroupSizes(0)

                            ' Built the same way as the currency pattern but with the percent
                            ' settings and the symbol placed last, so the same sample settings
                            ' give "###,##0.00%".
                            For i As Integer = 1 To (iGroupSize)
                                s &= "#"
                            Next
                            s &= fm.PercentGroupSeparator
                            For i As Integer = 2 To (iGroupSize)
                                s &= "#"
                            Next
                            s &= "0"
                            s &= fm.PercentDecimalSeparator
                            For i As Integer = 1 To (fm.PercentDecimalDigits)
                                s &= "0"
                            Next
                            s &= fm.PercentSymbol
                        Case Else
                            s = ahUtility.InternalNumeric()
                    End Select
                    fm = Nothing

                    .ValueFormat = s
                End If
            End If
        End With
        Return myChart
    End Function

    Friend Sub UpdateChart(ByVal ID As Integer)
        ' A nonzero chart ID is kept, and only an unset chart takes the passed ID.
        If myChart.ID = 0 Then myChart.ID = ID
    End Sub
#End Region

#Region "--- public functions ---"

    ''' <summary>
    ''' The group and the type are updated together, and InitVars runs only after both are assigned.
    ''' </summary>
    Public Sub ModifyChartType(ByVal ct As ahUtility.ChartType)
        myChart.ChartTypeGroup = ahUtility.GetChartTypeGroup(ct)
        myChart.ahChartType = ct
        myChart.InitVars()
    End Sub

    Public Function Clone() As BaseReportContent
        Return CType(CloneImp(), BaseReportContent)
    End Function


    ''' <summary>
    ''' Writes the whole object graph into memory and reads it back, giving a deep copy with no
    ''' references shared with the original. Every reachable object must be serializable, otherwise
    ''' Serialize throws.
    ''' </summary>
    Public Function CloneImp() As Object Implements System.ICloneable.Clone
        Dim stream As New MemoryStream
        Dim fmt As New BinaryFormatter

        fmt.Serialize(stream, Me)
        ' After writing, the stream position sits at the end, so it must be rewound before
        ' Deserialize can read from the start.
        stream.Seek(0, SeekOrigin.Begin)

        Return fmt.Deserialize(stream)
    End Function
#End Region

    ''' <summary>
    ''' Only chart content gets a title. Title is used when it is not empty, otherwise the name of
    ''' the chart type found in avDetails. Every other case, and a failed lookup, returns an empty
    ''' string.
    ''' </summary>
    Public Function GetTabTitle(ByRef avDetails As AvailContentDetails, ByVal tabID As Integer) As String

        GetTabTitle = ""

        Select Case ContentType
            Case ahUtility.ContentType.CT_Chart
                If Not String.IsNullOrEmpty(Title) Then
                    Return Title
                Else
                    Dim cts As ChartTypeSettings = avDetails.GetChartTypeByChartTypeID(ahChartType)
                    If Not IsNothing(cts) Then
                        Return cts.ChartTypeName
                    End If
                End If
        End Select

    End Function

    ''' <summary>
    ''' Grouping Style
    ''' Flat: a single level of grouping, with no subtotals
    ''' Drilldown:  Grouped rows are expanded only for the column by which the table has been sorted
    ''' Drilldown with Expand All:  Grouped rows are expanded with all subtotals displayed for all grouping levels of data 
    ''' </summary>
    Enum GroupType
        GROUP_NONE
        GROUP_FLAT
        GROUP_DRILLDOWN
        GROUP_DRILLDOWN_W_EXPAND
    End Enum

    '' There are 2 types of Paging Style: Interactive and Numbered List
    '' Interactive contain a group to page forward and a group to page back
    '' Numbered list contain a group of numbers where each number represent page number
    '' Location defines where those groups will be located.
    Public Enum PagingStyle
        PS_NONE
        PS_INTERACTIVE
        PS_NUMBEREDLIST
        PS_APPEND
        PS_DEFAULT
    End Enum

    Public Enum PagingLocation
        PL_TOP
        PL_BOTTOM
        PL_BOTH
    End Enum

End Class


''' <summary>
''' The Serializable attribute lets BinaryFormatter, as used by CloneImp, write this class along
''' with any object graph that holds it.
''' </summary>
<Serializable()> Public Class TableColumn

    Public Column As AHDataSourceColumn
    Public AggColumn As AggregateColumn = Nothing
    Public Broken As Boolean = False
    Public ToStay As Boolean = False
    Public FormatBroken As Boolean = False
    Private myHeader As String = ""
    Private myAlignment As String
    ''' <summary>
    ''' -1 is the lowest width kept and is also the default.
    ''' </summary>
    Private myWidth As Integer = -1
    Private myScale As String
    Private myVisualizationType As IDisplayableColumn.VisualizationType
    ''' <summary>
    ''' Starts at 1 rather than the Integer default of 0.
    ''' </summary>
    Private myShowData As Integer = 1
    Private myFormat As String
    Private myHasSort As Boolean = False
    Private mySummary As ArrayList = New ArrayList
    Private myIsLinked As Boolean = False
    Private myLinkFrame As String
    Private myLinkParams As ArrayList = New ArrayList
    Private myAppearance As ArrayList = New ArrayList
    Private myRowOrder As Integer
    ''' <summary>
    ''' New columns count as database columns until ColumnType is set.
    ''' </summary>
    Private myColumnType As AHDataSourceColumn.ColumnDefinitionType = AHDataSourceColumn.ColumnDefinitionType.CT_DATABASE
    Private myDefinition As String = ""
    Public CalculationUsedColumns As ArrayList = Nothing
    Public CalculationUsedAggregations As ArrayList = Nothing
    Public CalculationResolvedDefinition As String = ""
    Public CalculationPresentation As String = ""
    Public CalculationColumnAlias As String = ""

    Public Property Header() As String
        Get
            Return myHeader
        End Get
        Set(ByVal Value As String)
            myHeader = Value
        End Set
    End Property

    Public Property Alignment() As String
        Get
            Return myAlignment
        End Get
        Set(ByVal Value As String)
            myAlignment = Value
        End Set
    End Property

    ''' <summary>
    ''' Values below -1 collapse to -1. For example, -5 is stored as -1, while 0 and larger values
    ''' are kept as given.
    ''' </summary>
    Public Property Width() As Integer
        Get
            Return myWidth
        End Get
        Set(ByVal Value As Integer)
            If Value < -1 Then
                myWidth = -1
            Else
                myWidth = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Never returns Nothing: an unset scale reads as an empty string.
    ''' </summary>
    Public Property Scale() As String
        Get
            If myScale Is Nothing Then Return ""
            Return myScale
        End Get
        Set(ByVal Value As String)
            myScale = Value
        End Set
    End Property

    ''' <summary>
    ''' Calculated columns always report Double. Every other type defers to Column, which must then
    ''' be set.
    ''' </summary>
    Public ReadOnly Property DataType() As OleDbType
        Get
            If ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
                Return OleDbType.Double
            End If
            Return Column.DataType
        End Get
    End Property

    Public Property VisualizationType() As IDisplayableColumn.VisualizationType
        Get
            Return myVisualizationType
        End Get
        Set(ByVal Value As IDisplayableColumn.VisualizationType)
            myVisualizationType = Value
        End Set
    End Property

    Public Property ShowData() As Integer
        Get
            Return myShowData
        End Get
        Set(ByVal Value As Integer)
            myShowData = Value
        End Set
    End Property

    Public Property Format() As String
        Get
            Return myFormat
        End Get
        Set(ByVal Value As String)
            myFormat = Value
        End Set
    End Property

    Public Property HasSort() As Boolean
        Get
            Return myHasSort
        End Get
        Set(ByVal Value As Boolean)
            myHasSort = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the list itself, so changes made by a caller change this column's summaries.
    ''' </summary>
    Public Property Summary() As ArrayList
        Get
            Return mySummary
        End Get
        Set(ByVal Value As ArrayList)
            mySummary = Value
        End Set
    End Property

    Public Property IsLinked() As Boolean
        Get
            Return myIsLinked
        End Get
        Set(ByVal Value As Boolean)
            myIsLinked = Value
        End Set
    End Property

    Public Property LinkFrame() As String
        Get
            Return myLinkFrame
        End Get
        Set(ByVal Value As String)
            myLinkFrame = Value
        End Set
    End Property


    Public Property LinkParams() As ArrayList
        Get
            Return myLinkParams
        End Get
        Set(ByVal Value As ArrayList)
            myLinkParams = Value
        End Set
    End Property


    Public Property Appearance() As ArrayList
        Get
            Return myAppearance
        End Get
        Set(ByVal Value As ArrayList)
            myAppearance = Value
        End Set
    End Property

    Public Property RowOrder() As Integer
        Get
            Return myRowOrder
        End Get
        Set(ByVal Value As Integer)
            myRowOrder = Value
        End Set
    End Property

    ''' <summary>
    ''' Sorts TableColumn items in ascending RowOrder using an invariant-culture Comparer. Any item
    ''' that is not a TableColumn makes the cast throw.
    ''' </summary>
    Public Class TableColumnComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Return New Comparer(CultureInfo.InvariantCulture).Compare(CType(x, TableColumn).RowOrder, CType(y, TableColumn).RowOrder)
        End Function
    End Class

    Public Property ColumnType() As AHDataSourceColumn.ColumnDefinitionType
        Get
            Return myColumnType
        End Get
        Set(ByVal Value As AHDataSourceColumn.ColumnDefinitionType)
            myColumnType = Value
        End Set
    End Property


    Public Property Definition() As String
        Get
            Return myDefinition
        End Get
        Set(ByVal Value As String)
            myDefinition = Value
        End Set
    End Property

End Class
