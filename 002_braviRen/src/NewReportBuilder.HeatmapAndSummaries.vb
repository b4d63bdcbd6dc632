' Builds report-definition XML for a heatmap chart and for the aggregate and summary columns of a
' data table. DefineHeatmap loads the Heatmap template into the shared xmlDoc and configures its
' chart, an optional group filter and formatted columns. It then deep-copies the chart into the
' DataSection of the shared xmlRpt. DefineAggregateDisplayColumn clones a prototype
' DataTableColumn in xmlDoc and fills it from a TableColumn and an AggregateColumn, updating width
' totals passed by reference. AddSummaries and AddSummariesForGrouping walk a column's summaries,
' adding aggregate columns to a data layer or group filter and labels whose captions point at them
' through @Data.ID~ tokens. Element IDs are suffixed with Metadata.ActiveContentIndex, so several
' content items can share one report.
Imports System.string
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Drawing.Text
Imports System.Drawing.Imaging
Imports System.Convert
Imports System.Globalization
Imports System.Xml
Imports Microsoft.VisualBasic

Imports ahTaskScheduler

Imports rdServer.rdUtility
Imports rdServer.ahRDSchedules
Imports rdServer.rdRecurrence
Imports rdServer.rdSchedule
Imports rdServer.rdActions
Imports rdServer.rdActionParameters
Imports rdServer.rdServerSchedule
Imports rdServer.rdServerSubscription

Imports rdSchedulerApiServer.rdSchedulerAPI
Imports System.Text.RegularExpressions
Partial Public Class NewReportBuilder

    'Define Report Class objects

    Private Sub DefineHeatmap(ByRef DBInfo As ahMetadata)
        xmlDoc = New System.Xml.XmlDocument
        ' The template returned by LoadDefinition becomes the shared xmlDoc, so every later lookup
        ' of //Chart and //DataLayer in this method works against the Heatmap template.
        xmlDoc = LoadDefinition("Heatmap")

        'define the dataLayer:
        DefineDataLayer(DBInfo, xmlDoc, ReportType.SINGLE_REPORT, 0, False, False, False)

        ' The label, color and size columns of htm are each dereferenced for UniqueColumnAlias
        ' below, so all three must be set before this runs.
        Dim htm As Heatmap = Metadata.GetHeatmap

        'set heatmap-level attributes
        Dim eleChart As System.Xml.XmlElement = xmlDoc.SelectSingleNode("//Chart")
        ' Size picks fixed pixel dimensions: "Small" gives 450x300 and "Large" gives 650x500. Any
        ' other value, including an empty one, falls to 550x400.
        Select Case htm.Size
            Case "Small"
                eleChart.SetAttribute("ChartWidth", "450")
                eleChart.SetAttribute("ChartHeight", "300")
            Case "Large"
                eleChart.SetAttribute("ChartWidth", "650")
                eleChart.SetAttribute("ChartHeight", "500")
            Case Else 'Medium
                eleChart.SetAttribute("ChartWidth", "550")
                eleChart.SetAttribute("ChartHeight", "400")
        End Select
        ' The left, center and right colors become the low, medium and high ends of the heatmap's
        ' color scale.
        eleChart.SetAttribute("LowValueColor", htm.LeftColor)
        eleChart.SetAttribute("HighValueColor", htm.RightColor)
        eleChart.SetAttribute("MediumValueColor", htm.CenterColor)
        ' This alias names the data column whose values label each heatmap cell. The group filter
        ' below also groups on it, so each label value yields one cell.
        eleChart.SetAttribute("HeatmapLabelDataColumn", htm.LabelColumn.UniqueColumnAlias)

        'set the label quicktip row
        Dim eleQuicktipRow As XmlElement
        ' The Label, Color and Size quicktip rows are optional in the template. Each is looked up
        ' by ID and silently skipped when absent.
        eleQuicktipRow = eleChart.SelectSingleNode("Quicktip/QuicktipRow[@ID='Label']")
        If Not IsNothing(eleQuicktipRow) Then
            eleQuicktipRow.SetAttribute("Caption", htm.LabelColumn.ColLabel & ": ")
            ' The value is a chart token built from the alias, e.g. alias Region gives
            ' "@Chart.Region~".
            eleQuicktipRow.SetAttribute("Value", "@Chart." & htm.LabelColumn.UniqueColumnAlias & "~")
            If htm.LabelFormat.Length <> 0 Then eleQuicktipRow.SetAttribute("Format", htm.LabelFormat)
        End If

        'Create the group Filter
        Dim eleGroupFilter As XmlElement = Nothing

        ' The group filter exists only when at least one of size or color is aggregated. The
        ' aggregate branches below append to eleGroupFilter under those same conditions, so the
        ' two tests must stay in step. KeepGroupedRows False leaves one row per label value.
        If htm.SizeAggregate <> String.Empty Or htm.ColorAggregate <> String.Empty Then
            ' The filter is appended as the last child of DataLayer. The formatted columns added
            ' later are inserted at the front, so they end up ahead of it.
            eleGroupFilter = xmlDoc.SelectSingleNode("//DataLayer").AppendChild(xmlDoc.CreateElement("GroupFilter"))
            eleGroupFilter.SetAttribute("ID", "grp")
            eleGroupFilter.SetAttribute("GroupColumn", htm.LabelColumn.UniqueColumnAlias)
            eleGroupFilter.SetAttribute("KeepGroupedRows", "False")
        End If

        'create the color column tag
        eleQuicktipRow = eleChart.SelectSingleNode("Quicktip/QuicktipRow[@ID='Color']")
        If Not IsNothing(eleQuicktipRow) Then
            eleQuicktipRow.SetAttribute("Caption", htm.ColorColumn.ColLabel & ": ")
            If htm.ColorFormat.Length <> 0 Then eleQuicktipRow.SetAttribute("Format", htm.ColorFormat)
        End If
        ' When color is aggregated, the chart reads color from the group aggregate column
        ' grpColorCol instead of the raw column. For example, an aggregate on a Sales column
        ' yields grpColorCol holding TranslateAggregation's function over Sales's alias.
        If htm.ColorAggregate <> String.Empty Then
            eleChart.SetAttribute("HeatmapColorDataColumn", "grpColorCol")
            If Not IsNothing(eleQuicktipRow) Then eleQuicktipRow.SetAttribute("Value", "@Chart.grpColorCol~")

            ' This relies on eleGroupFilter created above, which a non-empty ColorAggregate
            ' guarantees.
            Dim eleAggregate As XmlElement = eleGroupFilter.AppendChild(xmlDoc.CreateElement("GroupAggregateColumn"))
            eleAggregate.SetAttribute("ID", "grpColorCol")
            eleAggregate.SetAttribute("AggregateFunction", TranslateAggregation(htm.ColorAggregate))
            eleAggregate.SetAttribute("AggregateColumn", htm.ColorColumn.UniqueColumnAlias)
        Else
            ' Without aggregation, each row's raw color column drives the color directly.
            eleChart.SetAttribute("HeatmapColorDataColumn", htm.ColorColumn.UniqueColumnAlias)
            If Not IsNothing(eleQuicktipRow) Then eleQuicktipRow.SetAttribute("Value", "@Chart." & htm.ColorColumn.UniqueColumnAlias & "~")
        End If

        'create the size column tag
        eleQuicktipRow = eleChart.SelectSingleNode("Quicktip/QuicktipRow[@ID='Size']")
        If Not IsNothing(eleQuicktipRow) Then
            eleQuicktipRow.SetAttribute("Caption", htm.SizeColumn.ColLabel & ": ")
            If htm.SizeFormat.Length <> 0 Then eleQuicktipRow.SetAttribute("Format", htm.SizeFormat)
        End If
        ' Size follows the same pattern as color, using grpSizeCol. When both are aggregated, the
        ' filter holds grpColorCol then grpSizeCol.
        If htm.SizeAggregate <> String.Empty Then
            eleChart.SetAttribute("HeatmapSizeDataColumn", "grpSizeCol")
            If Not IsNothing(eleQuicktipRow) Then eleQuicktipRow.SetAttribute("Value", "@Chart.grpSizeCol~")

            Dim eleAggregate As XmlElement = eleGroupFilter.AppendChild(xmlDoc.CreateElement("GroupAggregateColumn"))
            eleAggregate.SetAttribute("ID", "grpSizeCol")
            eleAggregate.SetAttribute("AggregateFunction", TranslateAggregation(htm.SizeAggregate))
            eleAggregate.SetAttribute("AggregateColumn", htm.SizeColumn.UniqueColumnAlias)
        Else
            eleChart.SetAttribute("HeatmapSizeDataColumn", htm.SizeColumn.UniqueColumnAlias)
            If Not IsNothing(eleQuicktipRow) Then eleQuicktipRow.SetAttribute("Value", "@Chart." & htm.SizeColumn.UniqueColumnAlias & "~")
        End If


        'Create the link definition...
        If htm.Linked Then
            ' The link action wraps a Link target carrying the URL and frame. The
            ' ActiveContentIndex suffix keeps the IDs distinct when several heatmaps share a
            ' report.
            Dim eleAction As System.Xml.XmlElement = xmlDoc.CreateElement("Action")
            eleAction.SetAttribute("Type", "Link")
            eleAction.SetAttribute("ID", "ahHeatmapLinkAction" & Metadata.ActiveContentIndex)
            Dim eleTarget As System.Xml.XmlElement = xmlDoc.CreateElement("Target")
            eleTarget.SetAttribute("Type", "Link")
            eleTarget.SetAttribute("ID", "ahHeatmapLinkTarget" & Metadata.ActiveContentIndex)
            eleTarget.SetAttribute("Link", htm.LinkURL)
            eleTarget.SetAttribute("FrameID", htm.LinkFrame)
            eleAction.AppendChild(eleTarget)
            ' eleTarget is reused for LinkParams. Each LinkParam becomes an attribute named after
            ' lp.Name, so a repeated name keeps only the last value.
            eleTarget = xmlDoc.CreateElement("LinkParams")
            For Each lp As LinkParam In htm.alLinkParams
                eleTarget.SetAttribute(lp.Name, lp.Value)
            Next
            eleAction.AppendChild(eleTarget)
            ' The action is appended inside the Chart element, so it is imported into the report
            ' together with the chart.
            eleChart.AppendChild(eleAction)
        End If

        'create the resizer tag if appropriate
        If htm.AllowResizing Then eleChart.AppendChild(xmlDoc.CreateElement("Resizer"))


        'This is a new port from the normal chart bulder for formatting hte label column

        'Create the FC for the Label Column
        'If the Label Column has a format, then create a formatted column valued to use it.
        'ATTENTION: If the chart accepts more than one measure column, this must be done for 
        'eachone of the other measure columns (label columns).
        If htm.LabelColumn.UniqueColumnAlias.Length > 0 AndAlso Not String.IsNullOrEmpty(htm.LabelFormat) AndAlso htm.LabelFormat.ToLower(CultureInfo.InvariantCulture) <> "(none)" Then
            ' A formatted label column is added only when the alias is non-empty and the format is
            ' neither empty nor "(none)" in any letter case. Its ID is the prefix plus the content
            ' index, e.g. Chrt_LBL_FC_2.
            Dim Chrt_LBL_FC_Name As String = "Chrt_LBL_FC_" & Metadata.ActiveContentIndex
            Dim Chrt_LBL_FC As System.Xml.XmlElement = Nothing
            Chrt_LBL_FC = xmlDoc.CreateElement("FormattedColumn")
            Chrt_LBL_FC.SetAttribute("ID", Chrt_LBL_FC_Name)
            Chrt_LBL_FC.SetAttribute("Format", htm.LabelFormat)
            Chrt_LBL_FC.SetAttribute("DataColumn", htm.LabelColumn.UniqueColumnAlias)
            Dim eleTmp As System.Xml.XmlElement = xmlDoc.SelectSingleNode("//DataLayer")
            If eleTmp.ChildNodes.Count > 0 Then
                ' Inserting as the first child places the formatted column ahead of the group
                ' filter and the other data-layer children.
                eleTmp.InsertBefore(Chrt_LBL_FC, eleTmp.ChildNodes(0))
            Else
                eleTmp.AppendChild(Chrt_LBL_FC)
            End If
        End If
        'End of new port
        If htm.ColorColumn.UniqueColumnAlias.Length > 0 AndAlso Not String.IsNullOrEmpty(htm.ColorFormat) AndAlso htm.ColorFormat.ToLower(CultureInfo.InvariantCulture) <> "(none)" Then
            ' The formatted color column follows the same rule and is also inserted first. It
            ' therefore ends up before the label one.
            Dim Chrt_CLR_FC_Name As String = "Chrt_CLR_FC_" & Metadata.ActiveContentIndex
            Dim Chrt_CLR_FC As System.Xml.XmlElement = Nothing

            Chrt_CLR_FC = xmlDoc.CreateElement("FormattedColumn")
            Chrt_CLR_FC.SetAttribute("ID", Chrt_CLR_FC_Name)
            Chrt_CLR_FC.SetAttribute("Format", htm.ColorFormat)
            Chrt_CLR_FC.SetAttribute("DataColumn", htm.ColorColumn.UniqueColumnAlias)

            Dim eleTmp As System.Xml.XmlElement = xmlDoc.SelectSingleNode("//DataLayer")
            If eleTmp.ChildNodes.Count > 0 Then
                eleTmp.InsertBefore(Chrt_CLR_FC, eleTmp.ChildNodes(0))
            Else
                eleTmp.AppendChild(Chrt_CLR_FC)
            End If
        End If
        ' The formatted size column is inserted first last of all, giving the final front order
        ' size, color, label, then the template's own children.
        If htm.SizeColumn.UniqueColumnAlias.Length > 0 AndAlso Not String.IsNullOrEmpty(htm.SizeFormat) AndAlso htm.SizeFormat.ToLower(CultureInfo.InvariantCulture) <> "(none)" Then
            Dim Chrt_SIZE_FC_Name As String = "Chrt_SIZE_FC_" & Metadata.ActiveContentIndex
            Dim Chrt_SIZE_FC As System.Xml.XmlElement = Nothing
            Chrt_SIZE_FC = xmlDoc.CreateElement("FormattedColumn")
            Chrt_SIZE_FC.SetAttribute("ID", Chrt_SIZE_FC_Name)
            Chrt_SIZE_FC.SetAttribute("Format", htm.SizeFormat)
            Chrt_SIZE_FC.SetAttribute("DataColumn", htm.SizeColumn.UniqueColumnAlias)

            Dim eleTmp As System.Xml.XmlElement = xmlDoc.SelectSingleNode("//DataLayer")

            If eleTmp.ChildNodes.Count > 0 Then
                ' This keeps the same front insertion as the color and label blocks, so their
                ' relative order depends on the order of these three blocks.
                eleTmp.InsertBefore(Chrt_SIZE_FC, eleTmp.ChildNodes(0))
            Else
                eleTmp.AppendChild(Chrt_SIZE_FC)
            End If
        End If


        'add the title
        eleChart = xmlDoc.SelectSingleNode("//Chart")
        ' The chart ID is set just before import so each heatmap in the report gets its own
        ' ahHeatmap ID.
        eleChart.SetAttribute("ID", "ahHeatmap" & Metadata.ActiveContentIndex)
        ' The title and chart go into the DataSection division of xmlRpt. That is the report being
        ' assembled, a separate document from the template in xmlDoc.
        Dim eleELT As XmlElement = xmlRpt.DocumentElement.SelectSingleNode("//*/Division[@ID='DataSection']")

        'add title
        If htm.Title <> "" Then
            ' The title is appended before the chart so it renders above it.
            DefineContentTitle(htm.Title, "", eleELT)
        End If

        'Heatmap Map is too fuzzy, In-line report and widget actions add and image
        Dim sIsEnhancedResolutionHeatmap As String
        ' Only the exact text "False" skips conversion; any other setting value turns it on.
        ' GetCanvasChart returns the element to use, so eleChart is reassigned before import.
        sIsEnhancedResolutionHeatmap = ahUtility.NewSettings.GetConstant("rdShowChartAsChartCanvas", True)
        If sIsEnhancedResolutionHeatmap <> "False" Then
            eleChart = rdServer.rdUtility.GetCanvasChart(eleChart)
        End If


        'import the element and add to the report
        eleELT.AppendChild(xmlRpt.ImportNode(eleChart, True))
        'replace the ahCommentLineBreak with a single line break in the data section
        'straight import of the eleChart element replaces the ahCommentLineBreak in the data section 
        'with "ahCommentLineBreak from the chart element - no line break appends after the chart, and shows up as text
        'new line break element is needed
        Dim eleLineBreak As xmlElement
        ' The chart is deep-imported into xmlRpt first, because a node cannot be appended across
        ' documents. This LineBreak is created in xmlRpt itself so it lands after the imported
        ' chart.
        eleLineBreak = xmlRpt.CreateElement("LineBreak")
        eleLineBreak.SetAttribute("LineCount", "3")
        eleELT.AppendChild(eleLineBreak)

    End Sub
    ''' <summary>
    ''' Builds one DataTableColumn for aggregate gcol using display settings from dcol. The running
    ''' width values are shared across calls: iSumOfWidths adds each defined width,
    ''' bAnyWidthsDefined turns True once any width is set, and bAllWidthsDefined turns False on any
    ''' missing or percent width. Callers therefore start them at 0, False and True.
    ''' </summary>
    Private Sub DefineAggregateDisplayColumn(ByVal ReportType As ReportType, ByVal Layer As Integer, ByVal dcol As TableColumn, ByRef gcol As AggregateColumn, ByRef iSumOfWidths As Integer, ByRef bAnyWidthsDefined As Boolean, ByRef bAllWidthsDefined As Boolean, ByVal IsMobile As Boolean, Optional ByVal bDrillDownActionColumn As Boolean = False)

        ' The aggregate's alias serves as the column ID, the label ID, the label's @Data token and
        ' the sort data column, so all of them refer to the same data column.
        Dim sID As String = gcol.ColumnAlias
        Dim sHeader As String = dcol.Header
        'Aggregate Column should honor aggregation label in group
        'By default, we use the dcol.Header because gcol.AggregationLabel may be an empty value
        'It will get a value if the user has changed the aggregation name from SUM(Price) or sum(Price) to a custom label
        If gcol.AggregationLabel <> String.Empty Then sHeader = gcol.AggregationLabel

        ' The class is "Align" followed by the alignment's string conversion. It is also appended
        ' to every conditional class below.
        Dim sClass As String = "Align" & CType(dcol.Alignment, String)
        Dim sWidth As String = ""

        ' A width of -1 or less means undefined. For example, two columns of 100 and 150 leave
        ' iSumOfWidths 250 higher and bAllWidthsDefined unchanged, unless one is percent.
        If dcol.Width > -1 Then
            bAnyWidthsDefined = True
            sWidth = CType(dcol.Width, String)
            '1/25/16 include width of first column so we can size the column properly
            iSumOfWidths = iSumOfWidths + dcol.Width
            ' Percent widths still add to the sum and count as defined, but they stop the table
            ' from being treated as fully width-defined.
            If dcol.Scale = "Percent" Then
                bAllWidthsDefined = False
            End If
        Else
            ' A missing width on any single column is enough to clear the shared all-defined flag.
            bAllWidthsDefined = False
        End If
        '12/9/15 Add check for mobile in this context so we can turn off pixel width for those browsers/displays that handle this better than RD does
        If IsMobile And dcol.Scale = "Pixels" Then sWidth = ""

        ' Only "Pixels" and "Percent" scales produce a WidthScale attribute; other scales leave it
        ' unset.
        Dim sWidthScale As String = dcol.Scale
        Dim sFormat As String = dcol.Format
        Dim bSort As Boolean = dcol.HasSort

        Dim sSortDataType As String
        ' Calculated columns always sort numerically. Other columns take the SortType enum name
        ' matching their translated OleDb data type.
        If dcol.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
            sSortDataType = "Number"
        Else
            sSortDataType = System.Enum.GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(dcol.Column.DataType))
        End If
        ' ArrayList.Clone is a shallow copy of the summary list.
        Dim alSummary As ArrayList = dcol.Summary.Clone

        Dim sSortOrder As String = String.Empty
        ' Sortable columns always get an ascending first sort; there is no path to a descending
        ' one here.
        If bSort Then
            sSortOrder = "Ascending"
        End If
        ' Count and the running-total aggregations override the column's own format and sort type.
        ' A count over a text column is therefore shown as General Number and sorted as Number.
        Select Case gcol.Aggregation
            Case AggregateColumn.SQLAggregation.Count
                '9/29/14 changed this from #,###.## to General Number - we don't format these counts with decimal values
                sFormat = "General Number"
                sSortDataType = "Number"
            Case AggregateColumn.SQLAggregation.RunningTotals, AggregateColumn.SQLAggregation.AverageRunningTotals
                'need to return averages plus percentages so change the sFormat so it does not use the aggregationFormat from ahSummarry
                'the general number format from javascript ahUtility give us what we want for averages.
                '12/02/14 changed this from #,###.## to General Number
                sFormat = "General Number"
                sSortDataType = "Number"
        End Select
        Dim alConditionals As ArrayList
        alConditionals = New ArrayList
        ' The column's conditional appearance entries are gathered before any XML is touched. They
        ' are emitted after the label and Excel settings.
        For Each nCC As ngConditionalClass In dcol.Appearance
            alConditionals.Add(nCC)
        Next

        ' All three template lookups run before the document is changed, so a missing element
        ' throws without leaving a half-built column.
        Dim eleTable As XmlNode = xmlDoc.SelectSingleNode("//*/DataTable[@ahFeature='ahDataTable']")
        If IsNothing(eleTable) Then
            Throw New Exception("The DataTable element was not found in Definition xml.")
        End If

        Dim elePrototype As XmlNode = xmlDoc.SelectSingleNode("//*/DataTableColumn[@ID='ahDataTableColumnPrototype']")
        If IsNothing(elePrototype) Then
            Throw New Exception("The DataTableColumn Prototype element was not found in Definition xml.")
        End If

        Dim eleSummaryPrototype As XmlNode = xmlDoc.SelectSingleNode("//*[@ahFeature='ahSummaryPrototype']")
        If IsNothing(eleSummaryPrototype) Then
            Throw New Exception("The Summary Prototype element was not found in Definition xml.")
        End If

        ' The deep clone carries the prototype's Label child. Inserting before the prototype keeps
        ' it last, so columns appear in the order of the calls.
        Dim eleColumn As XmlElement = elePrototype.CloneNode(True)
        eleTable.InsertBefore(eleColumn, elePrototype)
        eleColumn.SetAttribute("ID", sID)
        eleColumn.SetAttribute("Header", sHeader)

        eleColumn.SetAttribute("Class", sClass)
        ' Width may be empty here. In that case the check just below removes both Width and
        ' WidthScale.
        eleColumn.SetAttribute("Width", sWidth)
        Select Case sWidthScale
            Case "Pixels"
                eleColumn.SetAttribute("WidthScale", "px")
            Case "Percent"
                eleColumn.SetAttribute("WidthScale", "%")
        End Select
        ' An empty width comes from an undefined width or from a pixel width on mobile. Dropping
        ' WidthScale too avoids a scale with no value.
        If eleColumn.GetAttribute("Width") = String.Empty Then
            eleColumn.RemoveAttribute("Width")
            eleColumn.RemoveAttribute("WidthScale")
        End If

        ' The cloned column must contain a Label child. Its caption token shows each row's value
        ' of the aggregate column.
        Dim eleLabel As XmlElement = eleColumn.SelectSingleNode("Label")
        eleLabel.SetAttribute("ID", sID)
        eleLabel.SetAttribute("Caption", "@Data." & sID & "~")

        Dim sFormattedFormat As String = sFormat
        ' The ExcelColumnFormat element is added only when Metadata returns True for this sort
        ' type. Its width is derived from the display width.
        If Metadata(sSortDataType) Then
            Dim eleExcelFormat As XmlElement = xmlDoc.CreateElement("ExcelColumnFormat")
            eleExcelFormat.SetAttribute("DataType", sSortDataType)

            ' Pixel widths are divided by 7.5, e.g. 150 becomes "20" and 100 becomes
            ' "13.3333333333333". A percent width is sent as empty.
            If sWidth <> "" Then
                'don't set the column width if the scale is Percent
                If sWidthScale = "Percent" Then
                    sWidth = ""
                Else
                    'the x7.5 factor converts pixels to excel sheet width
                    sWidth = (CType(sWidth, Integer) / 7.5).ToString
                End If
            End If

            eleExcelFormat.SetAttribute("ExcelColumnWidth", sWidth)
            ' AddExcelFormat receives the format before translation, since sFormattedFormat still
            ' equals sFormat at this point.
            AddExcelFormat(eleExcelFormat, sSortDataType, sFormattedFormat)
            eleColumn.AppendChild(eleExcelFormat)
        End If

        ' The translated format is applied to the label only when it is non-empty.
        sFormattedFormat = ahUtility.TranslatedFormat(sFormattedFormat)
        If sFormattedFormat <> String.Empty Then
            eleLabel.SetAttribute("Format", sFormattedFormat)
        End If
        'add action for drill-down column
        If bDrillDownActionColumn Then
            ' Drill-down columns get a ShowElement action on their label that shows element
            ' mirGroup.
            Dim eleAction As XmlElement = xmlDoc.CreateElement("Action")
            eleLabel.AppendChild(eleAction)
            eleAction.SetAttribute("Type", "ShowElement")
            eleAction.SetAttribute("ElementID", "mirGroup")
            eleAction.SetAttribute("ID", "actShowGroup")
        End If

        If alConditionals.Count > 0 Then
            For Each ncc As ngConditionalClass In alConditionals
                ' Each condition's class is combined with the alignment class, so a conditional
                ' cell keeps its alignment. The condition text comes from the entry's ToString.
                Dim eleClass As XmlElement = xmlDoc.CreateElement("ConditionalClass")
                eleClass.SetAttribute("Class", ncc.ConditionClass & " " & sClass)
                Dim sCondition As String = ncc.ToString
                eleClass.SetAttribute("Condition", sCondition)
                eleColumn.AppendChild(eleClass)
            Next
        End If

        If bSort Then
            ' The sort uses the same data type as the Excel format. FirstSortSequence is always
            ' Ascending here, because sSortOrder is set exactly when bSort is.
            Dim eleSort As XmlElement = xmlDoc.CreateElement("DataColumnSort")
            eleColumn.AppendChild(eleSort)
            eleSort.SetAttribute("DataColumn", sID)
            eleSort.SetAttribute("DataType", sSortDataType)
            If sSortOrder <> String.Empty Then eleSort.SetAttribute("FirstSortSequence", sSortOrder)
        End If

        If alSummary.Count > 0 Then
            Dim eleSummaryColumn As XmlElement = xmlDoc.CreateElement("DataColumnSummary")
        End If

    End Sub

    ''' <summary>
    ''' For each summary of dcol, adds aggregate columns to the data layer and appends the matching
    ''' labels to the summary cell eleSumCol. nColumnIndex and ActiveContentIndex keep the IDs
    ''' unique across columns and content. The alias is ColAlias when given, else the calculation
    ''' alias for calculated columns, else the source column's unique alias.
    ''' </summary>
    Private Sub AddSummaries(ByRef dcol As TableColumn, ByRef eleDataLayer As XmlElement, ByRef eleSumCol As XmlElement, ByVal nColumnIndex As Integer, Optional ByVal ColAlias As String = "")

        Dim eleSmryAggregat As XmlElement
        Dim nSummaryIndex As Integer = 0
        Dim nAggregationCalcIndex As Integer = 0
        Dim eleLabel As XmlElement
        Dim sColAlias As String
        Dim sID As String
        If ColAlias <> String.Empty Then
            sColAlias = ColAlias
        Else
            'If the column is a calculation we need to use the CalcAlias
            If dcol.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
                sColAlias = dcol.CalculationColumnAlias
            Else
                sColAlias = dcol.Column.UniqueColumnAlias
            End If
        End If
        Dim sExpression As String
        Dim nSummary As ahSummary
        Dim sAggregateColumn As AHDataSourceColumn
        Dim sAggregateFunc As String

        'Get the Group Filter
        Dim eleGroupFilter As XmlElement = Nothing
        ' This finds the first GroupFilter other than ahSPDistinctGroupFilter. When there is none,
        ' the aggregates are appended at the end of the layer.
        eleGroupFilter = CType(eleDataLayer.SelectSingleNode("GroupFilter[@ID!='ahSPDistinctGroupFilter']"), XmlElement)


        'Loop thru the summary elements
        'OK elementary dude i have no clue how to do this by recursing so just start hard coding....

        For Each nSummary In dcol.Summary
            ' The summary index is 1-based. It feeds the IDs and puts a LineBreak before every
            ' summary after the first, so summaries stack vertically.
            nSummaryIndex += 1
            ' A Calculation summary's resolved definition holds placeholders @Data.Summary_0~,
            ' @Data.Summary_1~ and so on. The used-column and used-aggregation lists are parallel
            ' by index, and each pair becomes its own AggregateColumn.
            If nSummary.Aggregation = AggregateColumn.SQLAggregation.Calculation Then
                sExpression = nSummary.AggregationCalcResolvedDefinition
                For nAggregationCalcIndex = 0 To nSummary.AggregationCalcUsedColumns.Count - 1
                    sAggregateColumn = CType(nSummary.AggregationCalcUsedColumns.Item(nAggregationCalcIndex), AHDataSourceColumn)
                    sAggregateFunc = CType(nSummary.AggregationCalcUsedAggregations.Item(nAggregationCalcIndex), String)
                    Dim eleSummaryColumn As XmlElement = eleDataLayer.OwnerDocument.CreateElement("AggregateColumn")
                    eleSummaryColumn.SetAttribute("AggregateColumn", sAggregateColumn.UniqueColumnAlias)
                    eleSummaryColumn.SetAttribute("AggregateFunction", sAggregateFunc)
                    Dim nColumnType As OleDbType = sAggregateColumn.DataType
                    Dim sColType As String = System.Enum.GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(nColumnType))
                    eleSummaryColumn.SetAttribute("DataType", sColType)
                    ' With content index 3, alias Price, column 2, summary 1 and calc 0, the ID is
                    ' smry3Price_2_1_0. The trailing ~ in the placeholder keeps Summary_1 from
                    ' matching inside Summary_10.
                    sID = "smry" & Metadata.ActiveContentIndex.ToString & sColAlias & "_" & nColumnIndex.ToString & "_" & nSummaryIndex.ToString & "_" & nAggregationCalcIndex.ToString
                    sExpression = sExpression.Replace("@Data.Summary_" & nAggregationCalcIndex.ToString & "~", "@Data." & sID & "~")
                    eleSummaryColumn.SetAttribute("ID", sID)
                    'insert the alias before the group filter.  
                    'The group filter creates a level and summary filters can only find aliases above the level
                    If Not IsNothing(eleGroupFilter) Then
                        ' Each insert goes directly before the same filter node, so the new
                        ' columns keep their creation order.
                        eleDataLayer.InsertBefore(eleSummaryColumn, eleGroupFilter)
                    Else
                        eleDataLayer.AppendChild(eleSummaryColumn)
                    End If
                Next
                If nSummaryIndex > 1 Then eleSumCol.AppendChild(eleSumCol.OwnerDocument.CreateElement("LineBreak"))
                If nSummary.AggregationLabel.Trim <> String.Empty Then
                    eleLabel = eleSumCol.OwnerDocument.CreateElement("Label")
                    eleLabel.SetAttribute("Caption", nSummary.AggregationLabel & " ")
                    eleSumCol.AppendChild(eleLabel)
                End If
                eleLabel = eleSumCol.OwnerDocument.CreateElement("Label")
                ' After all replacements the caption is the expression in parentheses, e.g. "=
                ' (@Data.smry3Price_2_1_0~ / @Data.smry3Price_2_1_1~)".
                eleLabel.SetAttribute("Caption", "= (" & sExpression & ")")

                Dim sFormattedFormat As String = ahUtility.TranslatedFormat(nSummary.AggregationFormat)
                If sFormattedFormat <> String.Empty Then
                    eleLabel.SetAttribute("Format", sFormattedFormat)
                End If
                eleSumCol.AppendChild(eleLabel)

            Else  'End if Aggregation.Calculation
                ' A plain summary makes one AggregateColumn over the column alias. Its function
                ' name comes from TranslateAggregation applied to the enum name.
                eleSmryAggregat = eleDataLayer.OwnerDocument.CreateElement("AggregateColumn")
                eleSmryAggregat.SetAttribute("AggregateColumn", sColAlias)
                'need a special mapping for count distinct/unique/categories and mean deviations because SQL code requires something different
                'also mean absolute deviation for Calculations uses the agg column though
                'changed AggregateColumn.SQLAggregation to TranslateAggregation
                sAggregateFunc = TranslateAggregation(nSummary.Aggregation.ToString)
                eleSmryAggregat.SetAttribute("AggregateFunction", sAggregateFunc)
                ' The data type here comes from dcol itself, while calculation parts use each used
                ' column's own type.
                Dim nColumnType As OleDbType = dcol.DataType
                Dim sColType As String = System.Enum.GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(nColumnType))
                eleSmryAggregat.SetAttribute("DataType", sColType)
                '12/08/14 Changed the ID to use the SortIndex instead of the table column iteration
                sID = "smry" & Metadata.ActiveContentIndex.ToString & sColAlias & "_" & nColumnIndex.ToString & "_" & nSummaryIndex.ToString
                eleSmryAggregat.SetAttribute("ID", sID)
                'insert the alias before the group filter.  
                'The group filter creates a level and summary filters can only find aliases above the level
                If Not IsNothing(eleGroupFilter) Then
                    eleDataLayer.InsertBefore(eleSmryAggregat, eleGroupFilter)
                Else
                    eleDataLayer.AppendChild(eleSmryAggregat)
                End If

                If nSummaryIndex > 1 Then eleSumCol.AppendChild(eleSumCol.OwnerDocument.CreateElement("LineBreak"))
                If nSummary.AggregationLabel.Trim <> String.Empty Then
                    eleLabel = eleSumCol.OwnerDocument.CreateElement("Label")
                    eleLabel.SetAttribute("Caption", nSummary.AggregationLabel & " ")
                    eleSumCol.AppendChild(eleLabel)
                End If
                eleLabel = eleSumCol.OwnerDocument.CreateElement("Label")
                eleLabel.SetAttribute("Caption", "@Data." & sID & "~")
                Dim sFormattedFormat As String = ahUtility.TranslatedFormat(nSummary.AggregationFormat)
                If sFormattedFormat <> String.Empty Then
                    eleLabel.SetAttribute("Format", sFormattedFormat)
                End If
                eleSumCol.AppendChild(eleLabel)

                If dcol.ColumnType <> AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
                    Dim sSortDataType As String = System.Enum.GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(dcol.Column.DataType))
                End If
                'add excel formatting code
                Dim eleExcelFormat As XmlElement = eleSumCol.OwnerDocument.CreateElement("ExcelColumnFormat")
                ' Only plain summaries append an ExcelColumnFormat with auto-fit row and automatic
                ' width after their label. Calculation summaries add none.
                eleExcelFormat.SetAttribute("ExcelAutoFitRow", "True")
                eleExcelFormat.SetAttribute("ExcelColumnWidth", "Auto")
                eleSumCol.AppendChild(eleExcelFormat)

            End If
        Next


    End Sub


    ''' <summary>
    ''' Mirrors AddSummaries for a grouped layer: aggregates become GroupAggregateColumn children of
    ''' eleGroupFilter, and labels go into the group summary cell eleGrpSumCol. The gsmry prefix
    ''' keeps these IDs apart from the smry IDs made for the same column and index. No
    ''' ExcelColumnFormat is added here.
    ''' </summary>
    Private Sub AddSummariesForGrouping(ByRef dcol As TableColumn, ByRef eleGroupFilter As XmlElement, ByRef eleGrpSumCol As XmlElement, ByVal nColumnIndex As Integer, ByVal Layer As Integer, Optional ByVal ColAlias As String = "")
        Dim eleGrpAggregat As XmlElement
        Dim nSummaryIndex As Integer = 0
        Dim nAggregationCalcIndex As Integer = 0
        Dim eleLabel As XmlElement
        Dim sColAlias As String
        Dim sID As String
        ' The alias choice matches AddSummaries, so a column's grand-total and group summaries
        ' aggregate the same data column.
        If ColAlias <> String.Empty Then
            sColAlias = ColAlias
        Else
            'If the column is a calculation we need to use the CalcAlias
            If dcol.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
                sColAlias = dcol.CalculationColumnAlias
            Else
                sColAlias = dcol.Column.UniqueColumnAlias
            End If
        End If
        Dim sExpression As String
        Dim nSummary As ahSummary
        Dim sAggregateColumn As AHDataSourceColumn
        Dim sAggregateFunc As String
        'Loop thru the summary elements
        For Each nSummary In dcol.Summary
            nSummaryIndex += 1
            ' Calculation summaries resolve placeholders exactly as in AddSummaries, except that
            ' the parts are group aggregates.
            If nSummary.Aggregation = AggregateColumn.SQLAggregation.Calculation Then
                sExpression = nSummary.AggregationCalcResolvedDefinition
                For nAggregationCalcIndex = 0 To nSummary.AggregationCalcUsedColumns.Count - 1
                    sAggregateColumn = CType(nSummary.AggregationCalcUsedColumns.Item(nAggregationCalcIndex), AHDataSourceColumn)

                    sAggregateFunc = CType(nSummary.AggregationCalcUsedAggregations.Item(nAggregationCalcIndex), String)
                    Dim eleGroupAggregateColumn As XmlElement = eleGroupFilter.OwnerDocument.CreateElement("GroupAggregateColumn")
                    eleGroupAggregateColumn.SetAttribute("AggregateColumn", sAggregateColumn.UniqueColumnAlias)
                    eleGroupAggregateColumn.SetAttribute("AggregateFunction", sAggregateFunc)
                    Dim nColumnType As OleDbType = sAggregateColumn.DataType
                    Dim sColType As String = System.Enum.GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(nColumnType))
                    eleGroupAggregateColumn.SetAttribute("DataType", sColType)
                    ' With content index 3, alias Price, column 2, summary 1 and calc 0, the ID is
                    ' gsmry3Price_2_1_0.
                    sID = "gsmry" & Metadata.ActiveContentIndex.ToString & sColAlias & "_" & nColumnIndex.ToString & "_" & nSummaryIndex.ToString & "_" & nAggregationCalcIndex.ToString
                    sExpression = sExpression.Replace("@Data.Summary_" & nAggregationCalcIndex.ToString & "~", "@Data." & sID & "~")
                    eleGroupAggregateColumn.SetAttribute("ID", sID)

                    ' Group aggregates are appended at the end of the filter instead of before it,
                    ' because they are computed per group inside it.
                    eleGroupFilter.AppendChild(eleGroupAggregateColumn)
                Next

                ' Line breaks and the optional caption label follow the same stacking rule as the
                ' non-grouped summaries.
                If nSummaryIndex > 1 Then eleGrpSumCol.AppendChild(eleGrpSumCol.OwnerDocument.CreateElement("LineBreak"))
                If nSummary.AggregationLabel.Trim <> String.Empty Then
                    eleLabel = eleGrpSumCol.OwnerDocument.CreateElement("Label")
                    eleLabel.SetAttribute("Caption", nSummary.AggregationLabel & " ")
                    eleGrpSumCol.AppendChild(eleLabel)
                End If
                eleLabel = eleGrpSumCol.OwnerDocument.CreateElement("Label")
                eleLabel.SetAttribute("Caption", "= (" & sExpression & ")")

                Dim sFormattedFormat As String = ahUtility.TranslatedFormat(nSummary.AggregationFormat)
                If sFormattedFormat <> String.Empty Then
                    eleLabel.SetAttribute("Format", sFormattedFormat)
                End If
                eleGrpSumCol.AppendChild(eleLabel)

            Else  'End if Aggregation.Calculation
                ' A plain group summary aggregates the column alias with the translated function
                ' and uses dcol's data type.
                eleGrpAggregat = eleGroupFilter.OwnerDocument.CreateElement("GroupAggregateColumn")
                eleGrpAggregat.SetAttribute("AggregateColumn", sColAlias)
                'changed AggregateColumn.SQLAggregation to TranslateAggregation
                sAggregateFunc = TranslateAggregation(nSummary.Aggregation.ToString)
                eleGrpAggregat.SetAttribute("AggregateFunction", sAggregateFunc)
                Dim nColumnType As OleDbType = dcol.DataType
                Dim sColType As String = System.Enum.GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(nColumnType))
                eleGrpAggregat.SetAttribute("DataType", sColType)
                '12/8/14 Changed to use SortIndex
                'And don't add Layer to it.  The ColumnIndex will correspond to the correct column on the layer because of the DataColumn summary column

                sID = "gsmry" & Metadata.ActiveContentIndex.ToString & sColAlias & "_" & nColumnIndex.ToString & "_" & nSummaryIndex.ToString
                eleGrpAggregat.SetAttribute("ID", sID)

                ' The aggregate is appended to the filter before its label is built. The label's
                ' token then names an ID already present in the group filter.
                eleGroupFilter.AppendChild(eleGrpAggregat)
                If nSummaryIndex > 1 Then eleGrpSumCol.AppendChild(eleGrpSumCol.OwnerDocument.CreateElement("LineBreak"))
                If nSummary.AggregationLabel.Trim <> String.Empty Then
                    eleLabel = eleGrpSumCol.OwnerDocument.CreateElement("Label")
                    eleLabel.SetAttribute("Caption", nSummary.AggregationLabel & " ")
                    eleGrpSumCol.AppendChild(eleLabel)
                End If
                eleLabel = eleGrpSumCol.OwnerDocument.CreateElement("Label")
                eleLabel.SetAttribute("Caption", "@Data." & sID & "~")
                Dim sFormattedFormat As String = ahUtility.TranslatedFormat(nSummary.AggregationFormat)
                If sFormattedFormat <> String.Empty Then
                    eleLabel.SetAttribute("Format", sFormattedFormat)
                End If
                eleGrpSumCol.AppendChild(eleLabel)
            End If
        Next


    End Sub

End Class
