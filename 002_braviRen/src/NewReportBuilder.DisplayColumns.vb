' Builds the display-column part of the report definition in xmlDoc, reading settings from
' Metadata. For each column it deep-clones the DataTableColumn prototype, then adds a header, a
' width, a label with its format, a link or drill-down action, conditional classes, a cell
' visualization and sorting. It also writes the AggregateColumn and CalculatedColumn elements that
' feed the data layer, removes group-detail elements, and sets the table's layout and width.
' DefineDisplayColumn totals widths through its ByRef arguments, and those totals have the same
' form as SetDataTableLayout's parameters. Every XPath lookup of the DataTable or a prototype
' throws when the definition lacks that element.
Option Explicit On
Imports rdSchedulerApiServer
Imports System.Xml
Imports rdMultiDatabaseServer
Imports rdServer.Hash
Imports System.Web.HttpUtility
Imports AdminDB = rdMultiDatabaseServer.AdminDB
Imports System.Data.OleDb
Imports ahTaskScheduler
Imports System.Threading
Partial Public Class NewReportBuilder


    ''' <summary>
    ''' Converts a named display format into an Excel format string built from the current thread
    ''' culture. It sets the ExcelFormat attribute only when the result is non-empty and returns the
    ''' same string. For example, "General Date" under en-US joins "M/d/yyyy" and "h:mm tt", giving
    ''' "M/d/yyyy h:mm AM/PM".
    ''' </summary>
    Private Function AddExcelFormat(ByRef eleColExcel As XmlElement, sSortType As String, sFormat As String) As String
        Dim sExcelFormat As String = ""
        ' The culture is read from the running thread, so the same column can produce different
        ' Excel patterns for different requests.
        Dim CI As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture

        If sFormat <> String.Empty Then
            Select Case sFormat
                Case "Currency"
                    sExcelFormat = ExcelCurrencyFormat(CI)
                Case "Percent"
                    sExcelFormat = ExcelPercentFormat(CI)
                Case "Scientific"
                    sExcelFormat = ExcelNumberFormat(CI) & "E+00"
                Case "Fixed"
                    sExcelFormat = ExcelNumberFormat(CI)
                Case "2-digit place holder", "Standard"
                    sExcelFormat = ExcelTwoDigitFormat(CI)
                Case "3-digit place holder"
                    sExcelFormat = ExcelTwoDigitFormat(CI) & "0"
                Case "General Date"
                    sExcelFormat = CI.DateTimeFormat.ShortDatePattern & " " & CI.DateTimeFormat.ShortTimePattern
                    ' .NET patterns mark the AM/PM designator with "tt", but Excel expects the
                    ' literal "AM/PM", so every date and time branch swaps it.
                    sExcelFormat = sExcelFormat.Replace("tt", "AM/PM")
                Case "Long Date", "Medium Date"
                    sExcelFormat = CI.DateTimeFormat.LongDatePattern
                    sExcelFormat = sExcelFormat.Replace("tt", "AM/PM")
                Case "Short Date"
                    sExcelFormat = CI.DateTimeFormat.ShortDatePattern
                    sExcelFormat = sExcelFormat.Replace("tt", "AM/PM")
                Case "Long Time", "Medium Time"
                    sExcelFormat = CI.DateTimeFormat.LongTimePattern
                    sExcelFormat = sExcelFormat.Replace("tt", "AM/PM")
                Case "Short Time"
                    sExcelFormat = CI.DateTimeFormat.ShortTimePattern
                    sExcelFormat = sExcelFormat.Replace("tt", "AM/PM")
                ' Unrecognised format names give an empty string, so no ExcelFormat attribute is
                ' written.
                Case Else
                    sExcelFormat = ""
            End Select
        Else
            ' With no explicit format, only Date-typed columns get a default (the full date-time
            ' pattern); numbers and text are left to Excel.
            If sSortType = "Date" Then
                sExcelFormat = CI.DateTimeFormat.FullDateTimePattern
                sExcelFormat = sExcelFormat.Replace("tt", "AM/PM")
            End If
        End If

        If sExcelFormat <> String.Empty Then eleColExcel.SetAttribute("ExcelFormat", sExcelFormat)
        Return sExcelFormat
    End Function

    ''' <summary>
    ''' Adds one visible column: it clones the DataTableColumn prototype and fills it in. For
    ''' calculated columns it also adds aggregate and formula elements to eleDataLayer. The width
    ''' accumulators are ByRef so a caller can total them across all columns.
    ''' </summary>
    Private Sub DefineDisplayColumn(ByRef DBInfo As ahMetadata, ReportType As ReportType, Layer As Integer, dcol As TableColumn, _
        ByRef iSumOfWidths As Integer, ByRef bAnyWidthsDefined As Boolean, ByRef bAllWidthsDefined As Boolean, bIsGroupingCol As Boolean, _
        ByRef eleDataLayer As XmlElement, IsMobile As Boolean, Optional bDrilldownActionColumn As Boolean = False, Optional bFlatGroupingDetailsColumn As Boolean = False)

        Dim sHeader As String = dcol.Header
        ' The alignment becomes a CSS class name; for example, an alignment of "Right" gives
        ' "AlignRight".
        Dim sClass As String = "Align" & dcol.Alignment
        Dim sWidth As String = ""
        Dim sWidthScale As String = dcol.Scale

        ' A width below zero means "not set". For example, columns of 100 and 150 pixels raise
        ' iSumOfWidths to 250. A percent column or an unset width clears bAllWidthsDefined,
        ' because a fixed pixel total can no longer be computed.
        If dcol.Width > -1 Then
            bAnyWidthsDefined = True
            sWidth = dcol.Width
            iSumOfWidths += dcol.Width

            If dcol.Scale = "Percent" Then
                bAllWidthsDefined = False
            End If
        Else
            bAllWidthsDefined = False
        End If


        If IsMobile And dcol.Scale = "px" Then sWidth = "" 'when width is set in pixel, let the system use default width instead of set with value of width from designer. Otherwise the content would be too crammed on mobile devices.

        Dim sFormat As String
        Dim sSortType As String
        Dim bHasSort As Boolean
        sFormat = dcol.Format

        bHasSort = dcol.HasSort
        If dcol.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
            sSortType = "Number" 'Calculated Columns have no sort types
        Else
            ' The sort type is the enum member name for the translated data type, and it is later
            ' written as a plain string such as "Date" or "Number".
            sSortType = System.Enum.GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(dcol.Column.DataType))
        End If

        Dim sColAlias As String = ""
        Dim iLinkID As Integer = 0
        Dim sURL As String = ""
        Dim bIsLinked As Boolean = dcol.IsLinked
        Dim sFrame As String = String.Empty
        Dim sLinkParams As ArrayList = Nothing

        ' A calculated column needs each aggregation it uses as an AggregateColumn in the data
        ' layer. Its formula's numbered placeholders are rewritten to point at those new elements.
        If dcol.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
            Dim sFormula As String = dcol.CalculationResolvedDefinition
            Dim j As Integer
            Dim oCol As AHDataSourceColumn
            Dim sAgg As String
            Dim sID As String

            'If the grouping is selected, we need to check whether the filter that is doing the grouping exists or not.
            Dim eleGroupFilter As XmlElement = Nothing
            ' The distinct-group filter is excluded here; any other GroupFilter becomes the
            ' insertion point, so new elements come before it in document order.
            eleGroupFilter = eleDataLayer.SelectSingleNode("GroupFilter[@ID!='ahSPDistinctGroupFilter']")

            ' The loop runs to the count of aggregations and indexes CalculationUsedColumns in
            ' parallel, so both lists must line up entry for entry.
            For j = 0 To dcol.CalculationUsedAggregations.Count - 1
                oCol = dcol.CalculationUsedColumns(j)
                sAgg = dcol.CalculationUsedAggregations(j)
                Dim eleAgg As XmlElement = eleDataLayer.OwnerDocument.CreateElement("AggregateColumn")
                eleAgg.SetAttribute("AggregateColumn", oCol.UniqueColumnAlias)
                eleAgg.SetAttribute("AggregateFunction", sAgg)
                Dim iDT As System.Data.OleDb.OleDbType = oCol.DataType
                Dim sDT As String = System.Enum.GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(iDT))
                eleAgg.SetAttribute("DataType", sDT)
                ' Example: content index 1, alias "Sales", RowOrder 3 and j 0 give
                ' "CFsmry1_Sales_3_0", and "@Data.CFSummary_0~" in the formula becomes
                ' "@Data.CFsmry1_Sales_3_0~". RowOrder and j keep IDs distinct between columns and
                ' aggregations.
                sID = "CFsmry" & Metadata.ActiveContentIndex.ToString & "_" & oCol.UniqueColumnAlias & "_" & dcol.RowOrder.ToString & "_" & j.ToString
                sFormula = sFormula.Replace("@Data.CFSummary_" & j.ToString & "~", "@Data." & sID & "~")
                eleAgg.SetAttribute("ID", sID)
                If Not IsNothing(eleGroupFilter) Then
                    eleDataLayer.InsertBefore(eleAgg, eleGroupFilter)
                Else
                    eleDataLayer.AppendChild(eleAgg)
                End If
            Next
            ' The calculated column's alias is the ID the DataTableColumn and its label caption
            ' refer to below.
            sColAlias = dcol.CalculationColumnAlias
            Dim eleCol As XmlElement = eleDataLayer.OwnerDocument.CreateElement("CalculatedColumn")
            eleCol.SetAttribute("Formula", sFormula)
            eleCol.SetAttribute("ID", sColAlias)
            If Not IsNothing(eleGroupFilter) Then
                eleDataLayer.InsertBefore(eleCol, eleGroupFilter)
            Else
                eleDataLayer.AppendChild(eleCol)
            End If

        Else
            sColAlias = dcol.Column.UniqueColumnAlias

            ' A linked report is kept only if IsLinkValid accepts it; otherwise bIsLinked is
            ' cleared so no link action is produced.
            If dcol.Column.LinkRptID > 0 Then
                If IsLinkValid(DBInfo, dcol.Column.LinkRptID) Then

                    iLinkID = dcol.Column.LinkRptID
                    sURL = dcol.Column.LinkURL
                Else
                    bIsLinked = False
                End If
            Else
                iLinkID = dcol.Column.LinkRptID 'Should be 0 here.
                sURL = dcol.Column.LinkURL 'Should be empty here.
            End If
        End If

        ' Drill-down action columns and unlinked columns get an empty URL, so the label later
        ' receives either no action or the ShowElement action. sLinkParams is therefore set
        ' whenever sURL survives.
        If bIsLinked And Not bDrilldownActionColumn Then
            sFrame = dcol.LinkFrame
            sLinkParams = dcol.LinkParams
        Else
            sURL = ""
        End If

        Dim sSortSeq As String = String.Empty
        ' Sortable columns start with an ascending first sort.
        If bHasSort Then sSortSeq = "Ascending"


        Dim existingAppearance As New ArrayList

        ' Conditional appearance depends on grouping. Without grouping, every column keeps it;
        ' flat grouping drops it for grouping columns; both drill-down types copy it entry by
        ' entry. Any other grouping type leaves the list empty.
        Select Case Metadata.SelectedGroupingType
            Case BaseReportContent.GroupType.GROUP_NONE
                existingAppearance = dcol.Appearance.Clone

            Case BaseReportContent.GroupType.GROUP_FLAT
                If Not bIsGroupingCol Then
                    existingAppearance = dcol.Appearance.Clone
                End If

            Case BaseReportContent.GroupType.GROUP_DRILLDOWN, BaseReportContent.GroupType.GROUP_DRILLDOWN_W_EXPAND
                For Each ngcc As ngConditionalClass In dcol.Appearance
                    existingAppearance.Add(ngcc)
                Next
        End Select


        Dim eleDTC As XmlElement
        Dim eleDT As XmlNode
        Dim eleDTCtemp As XmlNode

        ' All three lookups run before anything is changed, so a definition missing an element
        ' fails without leaving a half-built column.
        eleDT = xmlDoc.SelectSingleNode("//*/DataTable[@ahFeature='ahDataTable']")
        If IsNothing(eleDT) Then
            Throw New Exception("The DataTable element was not found in Definition xml.")
        End If

        eleDTCtemp = xmlDoc.SelectSingleNode("//*/DataTableColumn[@ID='ahDataTableColumnPrototype']")
        If IsNothing(eleDTCtemp) = True Then
            Throw New Exception("The DataTableColumn Prototype element was not found in Definition xml.")
        End If

        Dim eleSMRPrototype As XmlElement = xmlDoc.SelectSingleNode("//*[@ahFeature='ahSummaryPrototype']")
        If IsNothing(eleSMRPrototype) Then
            Throw New Exception("The Summary Prototype element was not found in Definition xml.")
        End If

        ' Each clone is inserted just before the prototype, so columns appear in call order and
        ' the prototype stays as the template for the next call.
        eleDTC = CType(eleDTCtemp.CloneNode(True), XmlElement)
        eleDT.InsertBefore(eleDTC, eleDTCtemp)

        eleDTC.SetAttribute("ID", sColAlias)
        eleDTC.SetAttribute("Header", sHeader)
        eleDTC.SetAttribute("Class", sClass)
        eleDTC.SetAttribute("Width", sWidth)
        ' "Pixels" maps to px and "Percent" to %. Any other scale writes no WidthScale.
        Select Case sWidthScale
            Case "Pixels"
                eleDTC.SetAttribute("WidthScale", "px")
            Case "Percent"
                eleDTC.SetAttribute("WidthScale", "%")
        End Select

        ' An empty width (unset, or pixels on mobile) removes both attributes so the table's
        ' default sizing applies.
        If eleDTC.GetAttribute("Width") = String.Empty Then
            eleDTC.RemoveAttribute("Width")
            eleDTC.RemoveAttribute("WidthScale")
        End If

        Dim bIncludeLabel As Boolean = True

        Dim eleLabel As XmlElement
        eleLabel = eleDTC.SelectSingleNode("Label")

        ' For a flat-grouping details column the label is dropped and the children of the matching
        ' AHDataTableColumnTemplate are copied in. The template is then removed so a later lookup
        ' cannot copy it a second time. Clearing bIncludeLabel skips all label, Excel, link,
        ' conditional-class, visualization and sort handling.
        If bFlatGroupingDetailsColumn Then
            eleDTC.RemoveChild(eleLabel)
            bIncludeLabel = False
            ' Copy template DataTableColumn appearance into eleDTC
            Dim eleDTCTmpl As XmlNode = eleDT.SelectSingleNode("AHDataTableColumnTemplate[@ID='" & sColAlias & "']")
            If Not IsNothing(eleDTCTmpl) Then
                For Each eleChld As XmlNode In eleDTCTmpl.ChildNodes
                    eleDTC.AppendChild(eleChld.CloneNode(True))
                Next
                eleDT.RemoveChild(eleDTCTmpl)
            End If
        End If

        If bIncludeLabel Then
            eleLabel.SetAttribute("ID", sColAlias) 'Persist personalization settings in a customer layout
            eleLabel.SetAttribute("Caption", "@Data." & sColAlias & "~")
            Dim sDTCFormat As String = sFormat
            ' Excel column formatting is added only for data types that Metadata.FormatExcel
            ' accepts.
            If Metadata.FormatExcel(sSortType) Then
                Dim eleExcelColFormat As XmlElement = xmlDoc.CreateElement("ExcelColumnFormat")
                eleExcelColFormat.SetAttribute("DataType", sSortType)
                If sWidth <> "" Then
                    If sWidthScale = "Percent" Then
                        sWidth = ""
                    Else
                        ' Percent widths are dropped because Excel widths are absolute; a 150
                        ' pixel column becomes 150 / 7.5 = 20 characters.
                        sWidth = (CInt(sWidth) / 7.5).ToString 'Excel Column Width is measured by the number of characters in zero "0" that will fit into the column.
                    End If
                End If

                ' With no usable width the column auto-sizes and rows auto-fit; an explicit width
                ' turns on text wrapping instead.
                If String.IsNullOrEmpty(sWidth) Then
                    sWidth = "Auto"
                    eleExcelColFormat.SetAttribute("ExcelAutoFitRow", "True")
                End If
                eleExcelColFormat.SetAttribute("ExcelColumnWidth", sWidth)
                If sWidth.ToLower <> "auto" Then eleExcelColFormat.SetAttribute("ExcelWrapText", "True")

                AddExcelFormat(eleExcelColFormat, sSortType, sDTCFormat)
                eleDTC.AppendChild(eleExcelColFormat)
            End If

            ' Translation happens after AddExcelFormat, which must receive the untranslated name
            ' such as "Currency" to match its cases.
            sDTCFormat = ahUtility.TranslatedFormat(sDTCFormat)
            If sDTCFormat <> String.Empty Then eleLabel.SetAttribute("Format", sDTCFormat)

            ' A positive link ID makes a Report action with request forwarding, using sURL as the
            ' report. Otherwise sURL is used as a plain link. Both elements share the ID "lnk"
            ' plus the alias.
            If sURL <> String.Empty Then
                Dim eleAction As XmlElement = xmlDoc.CreateElement("Action")
                eleLabel.AppendChild(eleAction)
                Dim eleTarget As XmlElement = xmlDoc.CreateElement("Target")
                eleAction.AppendChild(eleTarget)

                If iLinkID > 0 Then
                    eleAction.SetAttribute("Type", "Report")
                    eleTarget.SetAttribute("Type", "Report")
                    eleTarget.SetAttribute("Report", sURL)
                    eleTarget.SetAttribute("RequestForwarding", "True")
                Else
                    eleAction.SetAttribute("Type", "Link")
                    eleTarget.SetAttribute("Type", "Link")
                    eleTarget.SetAttribute("Link", sURL)
                End If

                eleAction.SetAttribute("ID", "lnk" & sColAlias)
                eleTarget.SetAttribute("ID", "lnk" & sColAlias)
                eleTarget.SetAttribute("FrameID", sFrame)

                ' Each parameter becomes an attribute on a single LinkParams element, so two
                ' parameters with the same name leave only the last value.
                If sLinkParams.Count > 0 Then
                    Dim eleLinkParams As XmlElement = xmlDoc.CreateElement("LinkParams")
                    eleAction.AppendChild(eleLinkParams)
                    For Each lparam As LinkParam In sLinkParams
                        eleLinkParams.SetAttribute(lparam.Name, lparam.Value)
                    Next
                End If
            ElseIf bDrilldownActionColumn Then
                Dim eleAction As XmlElement = xmlDoc.CreateElement("Action")
                eleLabel.AppendChild(eleAction)
                eleAction.SetAttribute("Type", "ShowElement")
                eleAction.SetAttribute("ElementID", "mirGroup")
                eleAction.SetAttribute("ID", "actShowGroup")
            End If
            If existingAppearance.Count > 0 Then
                For Each ngcc As ngConditionalClass In existingAppearance
                    Dim eleCC As XmlElement = xmlDoc.CreateElement("ConditionalClass")
                    ' The condition's class is combined with the alignment class so alignment is
                    ' kept when the condition applies, for example "Highlight AlignRight".
                    eleCC.SetAttribute("Class", ngcc.ConditionClass & " " & sClass)
                    Dim sCondition As String = ngcc.ToString
                    eleCC.SetAttribute("Condition", sCondition)
                    eleDTC.AppendChild(eleCC)
                Next
            End If


            With dcol
                Dim eleViz As XmlElement

                If .VisualizationType <> IDisplayableColumn.VisualizationType.None Then
                    ' When data is hidden, the label is removed and only the visualization element
                    ' shows the value.
                    If .ShowData = IDisplayableColumn.DataVisibility.No Then
                        eleLabel.ParentNode.RemoveChild(eleLabel)
                    End If

                    Select Case .VisualizationType
                        Case IDisplayableColumn.VisualizationType.Bar
                            eleViz = xmlDoc.CreateElement("CellBar")
                            eleDTC.AppendChild(eleViz)
                            eleViz.SetAttribute("DataColumn", sColAlias)
                        Case IDisplayableColumn.VisualizationType.SliderBG
                            eleViz = xmlDoc.CreateElement("CellColorSlider")
                            eleDTC.AppendChild(eleViz)
                            eleViz.SetAttribute("DataColumn", sColAlias)
                            eleViz.SetAttribute("ColorIndicator", "Background")
                        Case IDisplayableColumn.VisualizationType.SliderCL
                            eleViz = xmlDoc.CreateElement("CellColorSlider")
                            eleDTC.AppendChild(eleViz)
                            eleViz.SetAttribute("DataColumn", sColAlias)
                            eleViz.SetAttribute("ColorIndicator", "Circle")
                        Case IDisplayableColumn.VisualizationType.SliderSQ
                            eleViz = xmlDoc.CreateElement("CellColorSlider")
                            eleDTC.AppendChild(eleViz)
                            eleViz.SetAttribute("DataColumn", sColAlias)
                            eleViz.SetAttribute("ColorIndicator", "Square")
                    End Select
                End If

                If bHasSort Then 'Both dBtnSort.Visible = and chkSort <> 0 ? Apparently not. Saved var's in Metadata.Column are unrelated to the UI.
                    Dim eleInteractive As XmlElement = xmlDoc.CreateElement("DataColumnSort")
                    eleDTC.AppendChild(eleInteractive)
                    eleInteractive.SetAttribute("DataColumn", sColAlias)
                    eleInteractive.SetAttribute("DataType", sSortType)
                    If sSortSeq <> String.Empty Then eleInteractive.SetAttribute("FirstSortSequence", sSortSeq)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Removes the group column and, by default, the "mirGroup" MoreInfoRow from the DataTable.
    ''' Elements that are already absent are ignored; only a missing DataTable throws.
    ''' </summary>
    Private Sub RemoveGroupDetail(Optional bRemoveMoreInfoRow As Boolean = True)
        Dim eleDT As XmlNode
        Dim eleDTC As XmlNode 'Grouping and Aggregations - Default table content
        eleDT = xmlDoc.SelectSingleNode("//*/DataTable[@ahFeature='ahDataTable']")
        If IsNothing(eleDT) = True Then
            Throw New Exception("The DataTable element was not found in Definition xml.")
        End If
        eleDTC = eleDT.SelectSingleNode("DataTableColumn[@ID='ahGroupColumn']")
        If IsNothing(eleDTC) = False Then eleDT.RemoveChild(eleDTC)
        If bRemoveMoreInfoRow Then
            'this happens when: Flat grouping and mobile client
            eleDTC = eleDT.SelectSingleNode("MoreInfoRow[@ID='mirGroup']")
            If IsNothing(eleDTC) = False Then eleDT.RemoveChild(eleDTC)
        End If
    End Sub

    ''' <summary>
    ''' Undoes drill-down wiring by removing the "actShowGroup" action and the "mirGroup" row.
    ''' Because the action path starts with "//", the search covers the whole document, not just the
    ''' DataTable.
    ''' </summary>
    Private Sub RemoveGroupDetailAction()
        Dim eleDT As XmlNode
        Dim eleDTC As XmlNode
        eleDT = xmlDoc.SelectSingleNode("//*/DataTable[@ahFeature='ahDataTable']")
        If IsNothing(eleDT) = True Then
            Throw New Exception("The DataTable element was not found in Definition xml.")
        End If
        eleDTC = eleDT.SelectSingleNode("//*/Action[@ID='actShowGroup']")
        If IsNothing(eleDTC) = False Then eleDTC.ParentNode.RemoveChild(eleDTC)
        eleDTC = eleDT.SelectSingleNode("MoreInfoRow[@ID='mirGroup']")
        If IsNothing(eleDTC) = False Then eleDT.RemoveChild(eleDTC)
    End Sub

    ''' <summary>
    ''' Any defined column width fixes the layout; otherwise it is automatic. If every width is
    ''' defined, grouped tables span 100% and others use the pixel total (for example 100 + 150
    ''' gives 250 px). Otherwise a positive nTableWidth is used with its own scale. With neither, no
    ''' width is written.
    ''' </summary>
    Private Sub SetDataTableLayout(AllWidthsDefined As Boolean, AnyWidthsDefined As Boolean, SumOfWidths As Integer, isGrouped As Boolean, nTableWidth As Integer, sWidthScale As String)

        Dim eleDT As XmlElement
        eleDT = xmlDoc.SelectSingleNode("//*/DataTable[@ahFeature='ahDataTable']")
        If IsNothing(eleDT) = True Then
            Throw New Exception("The DataTable element was not found in the Definition xml.")
        End If

        If AnyWidthsDefined Then
            eleDT.SetAttribute("Layout", "Fixed")
        Else
            eleDT.SetAttribute("Layout", "Auto")
        End If

        If AllWidthsDefined Then
            If isGrouped Then
                eleDT.SetAttribute("Width", "100")
                eleDT.SetAttribute("WidthScale", "%")
            Else
                eleDT.SetAttribute("Width", SumOfWidths.ToString())
                eleDT.SetAttribute("WidthScale", "px")
            End If
        ElseIf nTableWidth > 0 Then
            If isGrouped Then
                eleDT.SetAttribute("Width", "100")
                eleDT.SetAttribute("WidthScale", "%")
            End If
            ' A percent table width is capped at 100; for example, 120 % is written as 100 %.
            If sWidthScale = "%" And nTableWidth > 100 Then nTableWidth = 100
            eleDT.SetAttribute("Width", nTableWidth.ToString)
            eleDT.SetAttribute("WidthScale", sWidthScale)
        End If
    End Sub

    ''' <summary>
    ''' Builds the data layer starting from the primary data object, then adds one CalculatedColumn
    ''' per metadata calculated column, and finally the row-limit relevance filter.
    ''' </summary>
    Private Sub DefineInfoDataLayer(ByRef DBInfo As ahMetadata, ByRef ocAggregate As AHDataSourceColumn, ByRef eleDataLayer As XmlElement, Optional ReportType As NewReportBuilder.ReportType = NewReportBuilder.ReportType.SINGLE_REPORT, Optional Layer As Integer = 0, Optional bMultiLayerCrosstab As Boolean = False, Optional usesCrosstab As Boolean = False)
        Dim oDO As AHDataSourceObject
        oDO = Me.Metadata.PrimaryObject

        oDO.MarkJoinColumnsAsUsed(DBInfo)
        ' The recursive pass starts at the layer's first child, and the filter lookups run only
        ' after it finishes, so filters it adds are found.
        DefineInfoDataLayerRecursive(DBInfo, oDO, ocAggregate, eleDataLayer, ReportType, Layer, bMultiLayerCrosstab, eleDataLayer.FirstChild)

        Dim eleGroupFilter As XmlElement = Nothing
        Dim eleCrosstabFilter As XmlElement = Nothing

        eleGroupFilter = eleDataLayer.SelectSingleNode("GroupFilter")


        Dim c As AHDataSourceColumn
        Dim eleCol As XmlElement
        eleCrosstabFilter = eleDataLayer.SelectSingleNode("CrosstabFilter")
        For Each c In Me.Metadata.CalculatedColumns
            eleCol = eleDataLayer.OwnerDocument.CreateElement("CalculatedColumn")
            eleCol.SetAttribute("Formula", c.ResolvedColumnDefinition)
            eleCol.SetAttribute("ID", c.UniqueColumnAlias)
            eleCol.SetAttribute("ScriptFile", "CalcFunctions.js")

            ' Placement order: before the CrosstabFilter when a crosstab is in use, else before
            ' the GroupFilter, else at the end of the layer.
            If (Not IsNothing(eleCrosstabFilter)) AndAlso usesCrosstab Then
                eleDataLayer.InsertBefore(eleCol, eleCrosstabFilter)
            ElseIf Not IsNothing(eleGroupFilter) Then
                eleDataLayer.InsertBefore(eleCol, eleGroupFilter)
            Else
                eleDataLayer.AppendChild(eleCol)
            End If
        Next

        'Add limitrowrelavance filter for primary table in GroupFilter
        AddRowLimitRelavanceFilter(Metadata.PrimaryObject.Database, eleDataLayer, eleCrosstabFilter) 'crosstab filters not supported, yet made change for it (for future-proof)

    End Sub

End Class
