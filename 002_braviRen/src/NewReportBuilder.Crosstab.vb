' Turns the crosstab settings in Metadata into report XML for one label-column level, then copies
' the finished CrosstabTable into the report's DataSection. DefineCrosstab works on the shared
' xmlDoc, which it replaces with the loaded Crosstab template, and on the shared xmlRpt. It needs
' DataLayer/CrosstabFilter to exist under CrosstabTable after DefineDataLayer has run. Template
' nodes act as prototypes: each is cloned once per value column or summary, every clone goes in
' before its prototype, and the prototype is removed afterwards. Names on both sides are built
' from Metadata.ActiveContentIndex and the value-column position, so data-layer IDs and display
' captions must keep matching.
Partial Public Class NewReportBuilder
    ''' <summary>
    ''' Builds one level of a crosstab. Layer is the index into LabelColumns, and only the last
    ''' level may carry a configured link. Levels above the last get a ShowElement action and a
    ''' more-info row instead. At least one value column and a label column at position Layer must
    ''' exist, because both are indexed directly. DBInfo is passed to DefineDataLayer and
    ''' IsLinkValid.
    ''' </summary>
    Private Sub DefineCrosstab(ByRef DBInfo As ahMetadata, Optional ByVal Layer As Integer = 0)
        Dim dtlMain As System.Xml.XmlElement
        Dim ctlMain As System.Xml.XmlElement
        Dim divDup As System.Xml.XmlElement
        Dim divNew As System.Xml.XmlElement
        Dim divDup2 As System.Xml.XmlElement
        Dim labNew As System.Xml.XmlElement
        Dim divDup3 As System.Xml.XmlElement
        Dim divNew2 As System.Xml.XmlElement
        Dim Ctr As Integer, Counter As Integer
        Dim ValueColumn As ngCrosstabValueColumn, LabelColumn As ngCrosstabLabelColumn
        Dim lngLinkReport As Integer, strLinkURL As String, lnkID As String
        Dim booIsLinked As Boolean, strFrameID As String, arrLinkParams As ArrayList
        Dim valCol As System.Xml.XmlElement
        Dim divCopy As System.Xml.XmlElement
        Dim divSuperNew As System.Xml.XmlElement, divLabel As System.Xml.XmlElement
        Dim divMiniNew As System.Xml.XmlElement
        Dim Counter2 As Integer, ctlSummaryCrosstabNode As System.Xml.XmlElement, ctlSummarCrosstabNode As System.Xml.XmlElement, intSummaryCount As Integer
        Dim strExcelCheckCaption As String, ctlExcelFormat As System.Xml.XmlElement
        Dim ctlCrosstabTable As System.Xml.XmlElement
        Dim ctlSummaryContent As System.Xml.XmlElement
        Dim bUseActiveSQL As Boolean

        ' Every node looked up later by XPath comes from this template. If one is missing, the
        ' CType cast yields Nothing, and the next SetAttribute on it throws a
        ' NullReferenceException.
        xmlDoc = New System.Xml.XmlDocument
        xmlDoc = LoadDefinition("Crosstab")
        bUseActiveSQL = False
        ' Active SQL is requested only when the setting reads True; any other value, including an
        ' empty one, leaves it off.
        If (ahUtility.NewSettings.GetAdHocSetting("ahUseActiveSQL", "") = "True") Then
            bUseActiveSQL = True
        End If
        ' Any layout that is more than one label by one value column forces it off, whatever the
        ' setting says. For example, two value columns, a summary row or a statistical column each
        ' switch it back to False.
        If Metadata.GetCrosstab.LabelColumns.Count > 1 Or Metadata.GetCrosstab.ValueColumns.Count > 1 Or _
            Metadata.GetCrosstab.IncludeSummaryColumn Or Metadata.GetCrosstab.IncludeSummaryRow Or _
            Metadata.StatisticalColumns.Count > 0 Then
            bUseActiveSQL = False
        End If ' 1.2.74 - Only set on if it's expected to come back as a row per row result set.
        ' The only difference between the two calls is the layer index and the flag passed after
        ' it: the real Layer with True on deeper levels, and 0 with False on the top level.
        If Layer > 0 Then
            DefineDataLayer(DBInfo, xmlDoc, ReportType.SINGLE_REPORT, Layer, True, bUseActiveSQL, True)
        Else
            DefineDataLayer(DBInfo, xmlDoc, ReportType.SINGLE_REPORT, 0, False, bUseActiveSQL, True)
        End If
        With Metadata.GetCrosstab
            ' The search starts from the document root, but DataLayer/CrosstabFilter must then be
            ' a direct path under the CrosstabTable that is found.
            ctlCrosstabTable = CType(xmlDoc.SelectSingleNode("//CrosstabTable"), System.Xml.XmlElement)
            dtlMain = CType(ctlCrosstabTable.SelectSingleNode("DataLayer/CrosstabFilter"), System.Xml.XmlElement)
            ' Ctr is the number of value columns. Throughout the method, Ctr > 1 selects the
            ' two-row header layout and the EVC-suffixed extra value columns.
            Ctr = .ValueColumns.Count

            ' The first value column binds directly to CrosstabFilter; every later one becomes an
            ' ExtraCrosstabValueColumn in the loop below.
            ValueColumn = CType(.ValueColumns(0), ngCrosstabValueColumn)
            LabelColumn = CType(.LabelColumns(Layer), ngCrosstabLabelColumn)

            lngLinkReport = LabelColumn.LabelColumn.LinkRptID
            strLinkURL = LabelColumn.LabelColumn.LinkURL
            ' Equivalent to IsLinked being True.
            booIsLinked = Not (LabelColumn.IsLinked = False)
            strFrameID = String.Empty
            arrLinkParams = Nothing
            ' 1.2.64 Fix: Never link anything if not necessary (bug introduced by new multi-level functionality in previous version)
            If (booIsLinked And Layer = (.LabelColumns.Count - 1)) Then
                ' A link to another report survives only if IsLinkValid accepts the report ID.
                ' Otherwise the URL is emptied, and that empty URL suppresses every link element
                ' below.
                If lngLinkReport > 0 Then
                    If Not (IsLinkValid(DBInfo, lngLinkReport)) Then
                        strLinkURL = ""
                    End If
                End If
            Else
                strLinkURL = ""
            End If
            ' The frame and parameters are read only when a link remains. arrLinkParams stays
            ' Nothing otherwise and is used only inside the link branch further down.
            If Not String.IsNullOrEmpty(strLinkURL) Then
                strFrameID = LabelColumn.LinkFrame
                arrLinkParams = LabelColumn.LinkParams
            End If

            ' Making sure that if time period is on, the relevant column (which will be bound to a pattern) exists at the beginning of the sort order
            If (ahUtility.GetDataCategory(.CrosstabColumn.DataType) = ahUtility.DataCategory.DateTime) AndAlso Not (String.IsNullOrEmpty(.CTHeaderTimePeriod)) Then
                ' This branch runs only for a DateTime crosstab column with a header time period.
                ' It adds a TimePeriodColumn and points the filter's CrosstabColumn at that
                ' column's ID instead of the raw alias.
                Dim tmpTimePeriodColumn As System.Xml.XmlElement
                tmpTimePeriodColumn = xmlDoc.CreateElement("TimePeriodColumn")
                tmpTimePeriodColumn.SetAttribute("DataColumn", .CrosstabColumn.UniqueColumnAlias)
                tmpTimePeriodColumn.SetAttribute("ID", "CT_HDR_TPC_" & Metadata.ActiveContentIndex)
                ' FirstDayOfYear is passed on as Year; any other period text, such as
                ' FirstDayOfMonth, is copied unchanged.
                If (.CTHeaderTimePeriod = "FirstDayOfYear") Then
                    tmpTimePeriodColumn.SetAttribute("TimePeriod", "Year")
                Else
                    tmpTimePeriodColumn.SetAttribute("TimePeriod", .CTHeaderTimePeriod)
                End If
                ' The same ID string is written to the TimePeriodColumn and to this attribute;
                ' with ActiveContentIndex 3 both read CT_HDR_TPC_3, so they must be changed
                ' together.
                dtlMain.SetAttribute("CrosstabColumn", "CT_HDR_TPC_" & Metadata.ActiveContentIndex)
                divDup3 = CType(ctlCrosstabTable.SelectSingleNode("DataLayer"), System.Xml.XmlElement)
                ' The new column is placed before CrosstabFilter inside DataLayer, not appended
                ' after it.
                divDup3.InsertBefore(tmpTimePeriodColumn, dtlMain)
            Else
                ' Without a time period the filter groups headers by the crosstab column's own
                ' alias.
                dtlMain.SetAttribute("CrosstabColumn", .CrosstabColumn.UniqueColumnAlias)
            End If
            ' PAGING: I figured that all these fields haven’t been rewritten to the new type of datasource, we will still require unique aliases here.
            dtlMain.SetAttribute("CrosstabLabelColumn", LabelColumn.LabelColumn.UniqueColumnAlias)
            dtlMain.SetAttribute("CrosstabValueColumn", ValueColumn.ValueColumn.UniqueColumnAlias)
            dtlMain.SetAttribute("CrosstabValueFunction", ValueColumn.ValueFunction)

            ' The loop does not run when Ctr is 1. With three value columns and ActiveContentIndex
            ' 2 it adds EVC_2_1 and EVC_2_2. These IDs are rebuilt by hand later for captions,
            ' sorts and row summaries, so the format must stay identical in every place.
            For Ctr2 As Integer = 1 To Ctr - 1
                ValueColumn = CType(.ValueColumns(Ctr2), ngCrosstabValueColumn)
                valCol = xmlDoc.CreateElement("ExtraCrosstabValueColumn")
                valCol.SetAttribute("ID", "EVC_" & Metadata.ActiveContentIndex & "_" & Ctr2.ToString)
                valCol.SetAttribute("CrosstabValueColumn", ValueColumn.ValueColumn.UniqueColumnAlias)
                valCol.SetAttribute("CrosstabValueFunction", ValueColumn.ValueFunction)
                dtlMain.AppendChild(valCol)
            Next

            ' With several value columns, HeaderRow carries a spanning header over each crosstab
            ' value; with one value column the row is removed entirely.
            ctlMain = CType(ctlCrosstabTable.SelectSingleNode("HeaderRow"), System.Xml.XmlElement)
            If Ctr > 1 Then
                valCol = CType(ctlMain.SelectSingleNode("Column/Label"), System.Xml.XmlElement)
                valCol.SetAttribute("Caption", .CrosstabColumnHeader)
                ' Set the number of cell repeats to the number of key columns.
                valCol = CType(ctlMain.SelectSingleNode("CrosstabTableHeaderColumn"), System.Xml.XmlElement)
                valCol.SetAttribute("ID", "ctHeader" & Metadata.ActiveContentIndex.ToString)
                ' With three value columns each crosstab header cell spans three sub-columns, one
                ' per value.
                valCol.SetAttribute("ColSpan", Ctr.ToString)
                ' Create additional row labels for each active summary column.

                ' 1.2.67 BEGIN
                ' Replacing copy & pasted summary columns with a cloneNode

                If .IncludeSummaryColumn = True Then
                    ' Populate root column
                    divLabel = CType(ctlMain.SelectSingleNode("Column"), System.Xml.XmlElement)
                    ' The first Column under HeaderRow is the prototype. Each value column with
                    ' its own summary column gets an appended copy spanning two rows and captioned
                    ' with SummaryColHeader. Clones are appended, so they follow the prototype in
                    ' value-column order.
                    For Each ValueColumn In .ValueColumns
                        If (ValueColumn.IncludeSummaryColumn) Then
                            divNew = CType(divLabel.CloneNode(True), System.Xml.XmlElement)
                            divNew.SetAttribute("RowSpan", "2")
                            labNew = CType(divNew.SelectSingleNode("Label"), System.Xml.XmlElement)
                            labNew.SetAttribute("Caption", ValueColumn.SummaryColHeader)
                            ctlMain.AppendChild(divNew)
                        End If
                    Next
                End If

                ' 1.2.67 END

                ctlCrosstabTable.RemoveAttribute("ResizableColumns")
                ' Column resizing and dragging are switched off only in this two-row header
                ' layout.
                ctlCrosstabTable.RemoveAttribute("DraggableColumns")
            Else
                ctlCrosstabTable.RemoveChild(ctlMain)
            End If

            ' The sort-type name of the label column's data type, used both as the Excel data type
            ' and as the Metadata.FormatExcel key.
            strExcelCheckCaption = [Enum].GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(LabelColumn.LabelColumn.DataType))

            ' 1.2.64 Adding the column attributes.
            ctlMain = CType(ctlCrosstabTable.SelectSingleNode("CrosstabTableLabelColumn"), System.Xml.XmlElement)
            ' The class name is built from the alignment text, so LabelAlignment Center gives
            ' AlignCenter. The caption token reads the label column's value for each row.
            ctlMain.SetAttribute("Header", LabelColumn.LabelColHeader)
            ctlMain.SetAttribute("Class", "Align" & LabelColumn.LabelAlignment)
            valCol = CType(ctlMain.SelectSingleNode("Label"), System.Xml.XmlElement)
            valCol.SetAttribute("Caption", "@Data." & LabelColumn.LabelColumn.UniqueColumnAlias & "~")

            ' 1.2.64 Allowing configurable links in crosstab.
            If strLinkURL <> String.Empty Then
                ' The action is attached to the Label that valCol still points at, so the label
                ' text itself becomes the link.
                Dim actLink As System.Xml.XmlElement
                Dim tarLink As System.Xml.XmlElement
                actLink = xmlDoc.CreateElement("Action")
                valCol.AppendChild(actLink)
                tarLink = xmlDoc.CreateElement("Target")
                actLink.AppendChild(tarLink)

                ' A positive report ID produces a report target that uses strLinkURL as the
                ' report, with request forwarding. Otherwise strLinkURL is treated as a plain
                ' link.
                If lngLinkReport > 0 Then
                    actLink.SetAttribute("Type", "Report")
                    tarLink.SetAttribute("Type", "Report")
                    tarLink.SetAttribute("Report", strLinkURL)
                    tarLink.SetAttribute("RequestForwarding", "True")
                Else
                    actLink.SetAttribute("Type", "Link")
                    tarLink.SetAttribute("Type", "Link")
                    tarLink.SetAttribute("Link", strLinkURL)
                End If
                ' The Action and its Target share one ID derived from the label column alias.
                lnkID = "lnk" & LabelColumn.LabelColumn.UniqueColumnAlias
                actLink.SetAttribute("ID", lnkID)
                tarLink.SetAttribute("ID", lnkID)
                tarLink.SetAttribute("FrameID", strFrameID)

                ' All parameters become attributes on one LinkParams element, named by each
                ' parameter's Name. Because SetAttribute replaces an attribute of the same name, a
                ' repeated name keeps only the last value.
                If arrLinkParams.Count > 0 Then
                    Dim eltParams As System.Xml.XmlElement
                    eltParams = xmlDoc.CreateElement("LinkParams")
                    actLink.AppendChild(eltParams)
                    For Each colLinkParam As LinkParam In arrLinkParams
                        eltParams.SetAttribute(colLinkParam.Name, colLinkParam.Value)
                        ' 1.2.71 Fixing multi-level link param bug.
                        If Not IsNothing(colLinkParam.Column) Then
                            ' A parameter drawn from a column other than this level's label column
                            ' needs that column carried through the crosstab. It is therefore
                            ' added to the filter as an ExtraCrosstabLabelColumn whose ID and
                            ' column are both its alias.
                            If colLinkParam.Column.ColumnID <> LabelColumn.LabelColumn.ColumnID Then

                                Dim extLabelColumn As System.Xml.XmlElement
                                extLabelColumn = xmlDoc.CreateElement("ExtraCrosstabLabelColumn")
                                extLabelColumn.SetAttribute("ID", colLinkParam.Column.UniqueColumnAlias)
                                extLabelColumn.SetAttribute("CrosstabLabelColumn", colLinkParam.Column.UniqueColumnAlias)
                                dtlMain.AppendChild(extLabelColumn)
                            End If
                        End If
                    Next
                End If

            Else
                ' Only unlinked labels on levels above the last get the ShowElement action. The
                ' same Layer condition further down keeps the more-info row.
                If Layer < (.LabelColumns.Count - 1) Then
                    Dim ctlShowAction As System.Xml.XmlElement
                    ctlShowAction = xmlDoc.CreateElement("Action")
                    valCol.AppendChild(ctlShowAction)
                    ctlShowAction.SetAttribute("Type", "ShowElement")
                    ctlShowAction.SetAttribute("ElementID", "mirGroup")
                    ctlShowAction.SetAttribute("ID", "actShowGroup")
                    ' Need to toggle visibility of the next rowGroup
                End If
            End If

            ' ctlMain still points at CrosstabTableLabelColumn here, so the Excel format is
            ' attached to the label column. Metadata.FormatExcel decides, per sort-type name, whether
            ' Excel formats apply.
            If Metadata.FormatExcel(strExcelCheckCaption) Then
                ctlExcelFormat = xmlDoc.CreateElement("ExcelColumnFormat")
                ctlExcelFormat.SetAttribute("DataType", strExcelCheckCaption)
                ' AddExcelFormat fills the format element from the label column's own format
                ' string.
                AddExcelFormat(ctlExcelFormat, strExcelCheckCaption, LabelColumn.LabelFormat)
                ctlMain.AppendChild(ctlExcelFormat)
            End If

            ' Now we set column-specific options.
            ' Label Column.
            If LabelColumn.LabelFormat <> String.Empty Then
                ' Set the column format.
                ctlMain = CType(ctlCrosstabTable.SelectSingleNode("CrosstabTableLabelColumn/Label"), System.Xml.XmlElement)
                ' A format is written only when one is configured; otherwise the template Label
                ' keeps whatever format it has.
                ctlMain.SetAttribute("Format", ahUtility.TranslatedFormat(LabelColumn.LabelFormat))
            End If

            ' The sort's DataType uses the same sort-type name as the Excel check, and sorting
            ' starts ascending.
            If LabelColumn.SortLabelColumn = True Then
                ' 1.2.63 - Setting the sorting.
                ctlMain = CType(ctlCrosstabTable.SelectSingleNode("CrosstabTableLabelColumn"), System.Xml.XmlElement)
                Dim ctlColSort As System.Xml.XmlElement
                ctlColSort = xmlDoc.CreateElement("DataColumnSort")
                ctlMain.AppendChild(ctlColSort)
                ctlColSort.SetAttribute("DataColumn", LabelColumn.LabelColumn.UniqueColumnAlias)
                ctlColSort.SetAttribute("DataType", [Enum].GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(LabelColumn.LabelColumn.DataType)))
                ctlColSort.SetAttribute("FirstSortSequence", "Ascending")
            End If

            ' CrosstabTableValueColumns is the prototype. Each value column gets a deep clone
            ' inserted just before it, which keeps the clones in value-column order, and the
            ' prototype is removed once the loop ends.
            ctlMain = CType(ctlCrosstabTable.SelectSingleNode("CrosstabTableValueColumns"), System.Xml.XmlElement)
            Counter = 0
            For Each ValueColumn In .ValueColumns
                ' Setting reference to the column XML in order to use it later for management of the first sort order and copying of the summary column properly.
                divNew = CType(ctlMain.CloneNode(True), System.Xml.XmlElement)
                ' These IDs are numbered by position only, with no content-index suffix.
                divNew.SetAttribute("ID", "CValCol" & Counter.ToString)
                ' Set the column alignment.
                divNew.SetAttribute("Class", "Align" & ValueColumn.ValueAlignment)
                valCol = CType(divNew.SelectSingleNode("Label"), System.Xml.XmlElement)
                ' Set the column format.
                If ValueColumn.ValueFormat <> String.Empty Then valCol.SetAttribute("Format", ahUtility.TranslatedFormat(ValueColumn.ValueFormat))
                ' Set header & caption
                If Ctr > 1 Then
                    ' Header and caption are replaced only in the multi-value layout. With Ctr 3
                    ' and ActiveContentIndex 5, column 0 reads @Data.rdCrosstabValue~ and column 2
                    ' reads @Data.rdCrosstabValue-EVC_5_2~. A single value column keeps the
                    ' template's header and caption.
                    divNew.SetAttribute("Header", ValueColumn.ValueHeader)
                    If Counter = 0 Then
                        valCol.SetAttribute("Caption", "@Data.rdCrosstabValue~")
                    Else
                        valCol.SetAttribute("Caption", "@Data.rdCrosstabValue-EVC_" & Metadata.ActiveContentIndex & "_" & Counter.ToString & "~")
                    End If
                End If
                ' 1.2.63 - Setting the sorting.
                If ValueColumn.SortValueColumn = True Then
                    Dim ctlColSort As System.Xml.XmlElement
                    ' For value columns after the first, the sort names the EVC element whose
                    ' values it orders.
                    ctlColSort = xmlDoc.CreateElement("CrosstabValueColumnSort")
                    divNew.AppendChild(ctlColSort)
                    ctlColSort.SetAttribute("DataType", [Enum].GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(ValueColumn.ValueColumn.DataType)))
                    ctlColSort.SetAttribute("FirstSortSequence", "Ascending")
                    If Counter > 0 Then ctlColSort.SetAttribute("ExtraCrosstabValueColumnID", "EVC_" & Metadata.ActiveContentIndex & "_" & Counter.ToString)
                End If
                ' The sort-type name is recomputed for each value column's own data type, so Excel
                ' formats can differ per column.
                strExcelCheckCaption = [Enum].GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(ValueColumn.ValueColumn.DataType))
                If Metadata.FormatExcel(strExcelCheckCaption) Then
                    ctlExcelFormat = xmlDoc.CreateElement("ExcelColumnFormat")
                    ctlExcelFormat.SetAttribute("DataType", strExcelCheckCaption)
                    AddExcelFormat(ctlExcelFormat, strExcelCheckCaption, ValueColumn.ValueFormat)
                    divNew.AppendChild(ctlExcelFormat)
                End If
                ' Set the column summary
                valCol = CType(divNew.SelectSingleNode("DataColumnSummary"), System.Xml.XmlElement)
                ' With a summary row, the column's DataColumnSummary aggregates the crosstab
                ' column with the configured function. Its ID, ColumnSummary_<index>_<position>,
                ' is the name the summary-row labels read later. Without a summary row the element
                ' is removed.
                If ValueColumn.IncludeSummaryRow = True Then
                    valCol.SetAttribute("Function", ValueColumn.SummaryRowFunction)
                    valCol.SetAttribute("ID", "ColumnSummary_" & Metadata.ActiveContentIndex & "_" & Counter.ToString)
                    If Counter = 0 Then
                        ' The first value column aggregates rdCrosstabColumn; later ones aggregate
                        ' the EVC-suffixed variant.
                        valCol.SetAttribute("DataColumn", "rdCrosstabColumn")
                    Else
                        valCol.SetAttribute("DataColumn", "rdCrosstabColumn-EVC_" & Metadata.ActiveContentIndex & "_" & Counter.ToString)
                    End If
                Else
                    divNew.RemoveChild(valCol)
                End If

                ' Populate formatting.
                If ValueColumn.Appearance.Count > 0 Then

                    ' Each condition finds the value column it refers to by matching
                    ' ValueColumnUniqueID against the condition column's ID. Counter2 ends at Ctr
                    ' when nothing matches, and that condition is then skipped. A condition on the
                    ' second value column gives Counter2 1 and tests
                    ' rdCrosstabValue-EVC_<index>_1, even when the style is applied to a different
                    ' column.
                    For Each ValCond As ngConditionalClass In ValueColumn.Appearance
                        Counter2 = 0

                        For Each crsTemp As ngCrosstabValueColumn In .ValueColumns
                            If crsTemp.ValueColumnUniqueID = ValCond.Condition.Column.ColumnID Then Exit For
                            Counter2 += 1
                        Next

                        If Counter2 < Ctr Then

                            Dim cClass As System.Xml.XmlElement = xmlDoc.CreateElement("ConditionalClass")
                            ' The alignment class is appended after the condition class so styled
                            ' cells keep the column's alignment.
                            cClass.SetAttribute("Class", ValCond.ConditionClass & " Align" & ValueColumn.ValueAlignment)
                            Dim colVal As String = ""

                            If Counter2 = 0 Then
                                colVal = "rdCrosstabValue"
                            Else
                                colVal = "rdCrosstabValue-EVC_" & Metadata.ActiveContentIndex & "_" & Counter2.ToString
                            End If

                            ' ConvertToString turns the condition into an expression over the
                            ' chosen crosstab value name.
                            Dim cCondition As String = ValCond.ConvertToString(colVal)
                            cClass.SetAttribute("Condition", cCondition)
                            divNew.AppendChild(cClass)
                        End If
                    Next
                End If

                ' END 1.2.67

                ' Has to be done this way or the inherited values we're working with don't apply anymore.
                ctlCrosstabTable.InsertBefore(divNew, ctlMain)
                ' Counter counts every value column, which keeps the position suffixes aligned
                ' with ValueColumns.
                Counter += 1
            Next
            ' Only the clones remain after the prototype is removed.
            ctlCrosstabTable.RemoveChild(ctlMain)

            ' Row Summary
            ctlSummaryCrosstabNode = CType(dtlMain.SelectSingleNode("CrosstabRowSummaryColumn"), System.Xml.XmlElement)
            ' There are two prototypes: CrosstabRowSummaryColumn inside the filter computes the
            ' value, and the label column with ID CSummaryCol displays it. Each summarized value
            ' column gets a clone of both. Both prototypes are removed afterwards, even when no
            ' summary column is included.
            ctlSummarCrosstabNode = CType(ctlCrosstabTable.SelectSingleNode("CrosstabTableLabelColumn[@ID='CSummaryCol']"), System.Xml.XmlElement)
            intSummaryCount = 0
            If .IncludeSummaryColumn = True Then
                ' Counter advances for every value column, not only summarized ones. Summaries on
                ' columns 0 and 2 are therefore named RowSummary_<index>_0 and
                ' RowSummary_<index>_2, matching the EVC positions.
                Counter = 0
                For Each ValueColumn In .ValueColumns
                    If ValueColumn.IncludeSummaryColumn = True Then
                        intSummaryCount += 1
                        divDup = CType(ctlSummaryCrosstabNode.CloneNode(True), System.Xml.XmlElement)
                        divDup3 = CType(ctlSummarCrosstabNode.CloneNode(True), System.Xml.XmlElement)
                        dtlMain.InsertBefore(divDup, ctlSummaryCrosstabNode)
                        ctlCrosstabTable.InsertBefore(divDup3, ctlSummarCrosstabNode)
                        divDup.SetAttribute("ID", "RowSummary_" & Metadata.ActiveContentIndex & "_" & Counter.ToString)
                        divDup.SetAttribute("Function", ValueColumn.SummaryColFunction)
                        ' PAGING: Also not bound to a particular pattern - should be compatible with consolidated datasources.
                        If Counter > 0 Then
                            ' The first value column is the filter's own value, so only later
                            ' columns name their EVC.
                            divDup.SetAttribute("ExtraCrosstabValueColumnID", "EVC_" & Metadata.ActiveContentIndex & "_" & Counter.ToString)
                        End If
                        divDup3.SetAttribute("ID", "CSummaryCol_" & Counter.ToString)

                        ' 1.2.64 - Fixing an annoying oversight.
                        If Ctr <= 1 Then
                            ' This fixes the widows-3.5-jquery-related bug which causes the simplified reports to open up completely collapsed. It doesn't need a header.
                            divDup3.SetAttribute("Header", ValueColumn.SummaryColHeader)
                        Else
                            ' In the multi-value layout the header row already holds a
                            ' two-row-high caption for each summary column, so this cell's own
                            ' header is set to None.
                            divDup3.SetAttribute("Header", "None")
                        End If
                        divDup3.SetAttribute("Class", "bold Align" & ValueColumn.ValueAlignment)
                        divDup2 = CType(divDup3.SelectSingleNode("Label"), System.Xml.XmlElement)
                        divDup2.SetAttribute("ID", "SummaryCol_" & Counter.ToString)
                        ' The caption reads the RowSummary value computed by the filter clone
                        ' named in the same way.
                        divDup2.SetAttribute("Caption", "@Data.RowSummary_" & Metadata.ActiveContentIndex & "_" & Counter.ToString & "~")
                        divDup2.SetAttribute("Format", ahUtility.TranslatedFormat(ValueColumn.SummaryColFormat))
                        divDup2 = CType(divDup3.SelectSingleNode("DataColumnSummary"), System.Xml.XmlElement)
                        ' With a summary row as well, the summary column's total is aggregated
                        ' into SummarySummary_<index>_<position>; the matching summary-row cell
                        ' reads that name further down.
                        If ValueColumn.IncludeSummaryRow Then
                            divDup2.SetAttribute("Function", ValueColumn.SummaryRowFunction)
                            divDup2.SetAttribute("DataColumn", "RowSummary_" & Metadata.ActiveContentIndex & "_" & Counter.ToString)
                            divDup2.SetAttribute("ID", "SummarySummary_" & Metadata.ActiveContentIndex & "_" & Counter.ToString)
                        Else
                            divDup3.RemoveChild(divDup2)
                        End If

                        strExcelCheckCaption = [Enum].GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(ValueColumn.ValueColumn.DataType))
                        If Metadata.FormatExcel(strExcelCheckCaption) Then
                            ctlExcelFormat = xmlDoc.CreateElement("ExcelColumnFormat")
                            ctlExcelFormat.SetAttribute("DataType", strExcelCheckCaption)
                            AddExcelFormat(ctlExcelFormat, strExcelCheckCaption, ValueColumn.ValueFormat)
                            divDup3.AppendChild(ctlExcelFormat)
                        End If

                    End If
                    Counter += 1
                Next
            End If
            ' Prototypes are removed only after every clone has been inserted before them, because
            ' they serve as the insertion points.
            dtlMain.RemoveChild(ctlSummaryCrosstabNode)
            ctlCrosstabTable.RemoveChild(ctlSummarCrosstabNode)

            ' Summary Row
            ctlSummaryContent = CType(ctlCrosstabTable.SelectSingleNode("SummaryRow"), System.Xml.XmlElement)
            ' The SummaryRow template is filled only when summary rows are on; otherwise the whole
            ' row is removed.
            If .IncludeSummaryRow Then
                ctlSummaryContent.SetAttribute("ID", "SummaryRow" & Metadata.ActiveContentIndex)

                ' This cell sits under the label column and holds the summary-row caption or
                ' captions.
                valCol = CType(ctlSummaryContent.SelectSingleNode("Column[@ID='SummaryRowColCell']"), System.Xml.XmlElement)
                valCol.SetAttribute("ID", "SummaryRowColCell" & Metadata.ActiveContentIndex)
                valCol.SetAttribute("Class", "Align" & LabelColumn.LabelAlignment)
                Dim blnMultipleSrSummaryRows As Boolean = False

                ' In single-caption mode the first value column that has a summary row and a
                ' non-empty caption supplies the caption. If there is none, the caption is an
                ' empty string.
                If .MultipleSummaryRowCaptions = False Then
                    blnMultipleSrSummaryRows = False
                    Dim sSummaryRowCaption As String = ""
                    For Each ValueColumn In .ValueColumns
                        If (ValueColumn.IncludeSummaryRow = True And Not String.IsNullOrEmpty(ValueColumn.SummaryRowCaption)) Then
                            sSummaryRowCaption = ValueColumn.SummaryRowCaption
                            Exit For
                        End If
                    Next
                    divCopy = CType(valCol.SelectSingleNode("Label"), System.Xml.XmlElement)
                    divCopy.SetAttribute("ID", "SumRowCaption" & Metadata.ActiveContentIndex)
                    divCopy.SetAttribute("Caption", sSummaryRowCaption)
                Else
                    ' In multi-caption mode each value column with a summary row gets its own
                    ' Label copy, with a LineBreak between copies. The copies go in before the
                    ' prototype Label, which is then removed. Counter gives the position suffix,
                    ' and intCaptionCtr counts only the lines actually added.
                    blnMultipleSrSummaryRows = True
                    divCopy = CType(valCol.SelectSingleNode("Label"), System.Xml.XmlElement)
                    Counter = 0
                    Dim divCopy2 As System.Xml.XmlElement
                    Dim intCaptionCtr As Integer = 0
                    For Each ValueColumn In .ValueColumns
                        If (ValueColumn.IncludeSummaryRow = True) Then
                            If intCaptionCtr > 0 Then
                                valCol.InsertBefore(xmlDoc.CreateElement("LineBreak"), divCopy)
                            End If
                            divCopy2 = CType(divCopy.CloneNode(True), System.Xml.XmlElement)
                            divCopy2.SetAttribute("ID", "SumRowCaption_" & Metadata.ActiveContentIndex & "_" & Counter.ToString)
                            If String.IsNullOrEmpty(ValueColumn.SummaryRowCaption) Then
                                ' An empty caption becomes a non-breaking space rendered as HTML.
                                ' The caption lines then stay in step with the stacked lines built
                                ' in the value cells below.
                                divCopy2.SetAttribute("Caption", "&nbsp;")
                                divCopy2.SetAttribute("Format", "HTML")
                            Else
                                divCopy2.SetAttribute("Caption", ValueColumn.SummaryRowCaption)
                            End If
                            valCol.InsertBefore(divCopy2, divCopy)
                            intCaptionCtr += 1
                        End If
                        Counter += 1
                    Next
                    valCol.RemoveChild(divCopy)
                End If

                ' The caption cell takes its Excel format from the label column's data type.
                strExcelCheckCaption = [Enum].GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(LabelColumn.LabelColumn.DataType))
                If Metadata.FormatExcel(strExcelCheckCaption) Then
                    ctlExcelFormat = xmlDoc.CreateElement("ExcelColumnFormat")
                    ctlExcelFormat.SetAttribute("DataType", strExcelCheckCaption)
                    AddExcelFormat(ctlExcelFormat, strExcelCheckCaption, LabelColumn.LabelFormat)
                    valCol.AppendChild(ctlExcelFormat)
                End If

                ' There are two prototypes here: CrosstabTableSummaryColumn, cloned for every
                ' value column, and the SummaryColSummaryCell column, cloned only for value
                ' columns with a summary column.
                ctlMain = CType(ctlSummaryContent.SelectSingleNode("CrosstabTableSummaryColumn"), System.Xml.XmlElement)
                Dim divMain As System.Xml.XmlElement = CType(ctlSummaryContent.SelectSingleNode("Column[@ID='SummaryColSummaryCell']"), System.Xml.XmlElement)
                Counter = 0
                For Each ValueColumn In .ValueColumns
                    divNew = CType(ctlMain.CloneNode(True), System.Xml.XmlElement)
                    divNew.SetAttribute("ID", "CrosstabSumCol_" & Metadata.ActiveContentIndex & "_" & Counter.ToString)
                    divNew.SetAttribute("Class", "Align" & ValueColumn.ValueAlignment)

                    If ValueColumn.IncludeSummaryRow = True Then

                        ' In single-caption mode each cell shows only its own column total, read
                        ' from ColumnSummary_<index>_<position>.
                        If blnMultipleSrSummaryRows = False Then
                            valCol = CType(divNew.SelectSingleNode("Label"), System.Xml.XmlElement)
                            valCol.SetAttribute("ID", "lblSummaryRow_" & Metadata.ActiveContentIndex & "_" & Counter.ToString)
                            valCol.SetAttribute("Caption", "@Data.ColumnSummary_" & Metadata.ActiveContentIndex & "_" & Counter.ToString & "~")
                            valCol.SetAttribute("Format", ahUtility.TranslatedFormat(ValueColumn.SummaryRowFormat))
                        Else
                            ' In multi-caption mode each cell gets one line per value column that
                            ' has a summary row, and only the line at its own position shows a
                            ' value. With three such columns, the cell for column 1 shows blank,
                            ' ColumnSummary_<index>_1, blank. This lines up with the stacked
                            ' captions.
                            divDup = CType(divNew.SelectSingleNode("Label"), System.Xml.XmlElement)
                            Dim intCtr As Integer = 0
                            For Counter2 = 0 To Ctr - 1
                                If CType(.ValueColumns(Counter2), ngCrosstabValueColumn).IncludeSummaryRow = True Then
                                    If intCtr > 0 Then
                                        divNew.InsertBefore(xmlDoc.CreateElement("LineBreak"), divDup)
                                    End If
                                    valCol = CType(divDup.CloneNode(True), System.Xml.XmlElement)
                                    valCol.SetAttribute("ID", "lblSummaryRow_" & Metadata.ActiveContentIndex & "_" & Counter.ToString & "_" & Counter2.ToString)
                                    If Counter2 = Counter Then
                                        valCol.SetAttribute("Caption", "@Data.ColumnSummary_" & Metadata.ActiveContentIndex & "_" & Counter.ToString & "~")
                                        valCol.SetAttribute("Format", ahUtility.TranslatedFormat(ValueColumn.SummaryRowFormat))
                                    Else
                                        valCol.SetAttribute("Caption", "&nbsp;")
                                        valCol.SetAttribute("Format", "HTML")
                                    End If
                                    divNew.InsertBefore(valCol, divDup)
                                    intCtr += 1
                                End If
                            Next
                            divNew.RemoveChild(divDup)
                        End If
                    Else
                        ' A column without a summary row keeps its cell but shows an empty
                        ' caption.
                        valCol = CType(divNew.SelectSingleNode("Label"), System.Xml.XmlElement)
                        valCol.SetAttribute("ID", "lblSummaryRow_" & Metadata.ActiveContentIndex & "_" & Counter.ToString)
                        valCol.SetAttribute("Caption", "")
                    End If

                    strExcelCheckCaption = [Enum].GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(ValueColumn.ValueColumn.DataType))
                    If Metadata.FormatExcel(strExcelCheckCaption) Then
                        ctlExcelFormat = xmlDoc.CreateElement("ExcelColumnFormat")
                        ctlExcelFormat.SetAttribute("DataType", strExcelCheckCaption)
                        AddExcelFormat(ctlExcelFormat, strExcelCheckCaption, ValueColumn.ValueFormat)
                        divNew.AppendChild(ctlExcelFormat)
                    End If
                    ' Inserting before the prototype keeps these cells in value-column order.
                    ctlSummaryContent.InsertBefore(divNew, ctlMain)

                    If ValueColumn.IncludeSummaryColumn = True Then
                        ' This is the total of the row-summary column, read from the
                        ' SummarySummary name defined on the summary-column clone.
                        divSuperNew = CType(divMain.CloneNode(True), System.Xml.XmlElement)
                        divSuperNew.SetAttribute("ID", "SummaryColSummaryCell_" & Metadata.ActiveContentIndex & "_" & Counter.ToString)
                        divSuperNew.SetAttribute("Class", "Align" & ValueColumn.ValueAlignment)
                        If ValueColumn.IncludeSummaryRow = True Then
                            If blnMultipleSrSummaryRows = False Then
                                valCol = CType(divSuperNew.SelectSingleNode("Label"), System.Xml.XmlElement)
                                valCol.SetAttribute("ID", "lblSummarySummaryCol_" & Metadata.ActiveContentIndex & "_" & Counter.ToString)
                                valCol.SetAttribute("Caption", "@Data.SummarySummary_" & Metadata.ActiveContentIndex & "_" & Counter.ToString & "~")
                                valCol.SetAttribute("Format", ahUtility.TranslatedFormat(ValueColumn.SummaryRowFormat))
                            Else
                                divDup = CType(divSuperNew.SelectSingleNode("Label"), System.Xml.XmlElement)
                                Dim intCtr As Integer = 0
                                For Counter2 = 0 To Ctr - 1
                                    If CType(.ValueColumns(Counter2), ngCrosstabValueColumn).IncludeSummaryRow = True Then
                                        If intCtr > 0 Then
                                            divSuperNew.InsertBefore(xmlDoc.CreateElement("LineBreak"), divDup)
                                        End If
                                        valCol = CType(divDup.CloneNode(True), System.Xml.XmlElement)
                                        valCol.SetAttribute("ID", "lblSummarySummaryCol_" & Metadata.ActiveContentIndex & "_" & Counter.ToString & "_" & Counter2.ToString)
                                        If Counter2 = Counter Then
                                            valCol.SetAttribute("Caption", "@Data.SummarySummary_" & Metadata.ActiveContentIndex & "_" & Counter.ToString & "~")
                                            valCol.SetAttribute("Format", ahUtility.TranslatedFormat(ValueColumn.SummaryRowFormat))
                                        Else
                                            valCol.SetAttribute("Caption", "&nbsp;")
                                            valCol.SetAttribute("Format", "HTML")
                                        End If
                                        divSuperNew.InsertBefore(valCol, divDup)
                                        intCtr += 1
                                    End If
                                Next
                                divSuperNew.RemoveChild(divDup)
                            End If
                            ' Here the Excel format is added only when the cell has a value,
                            ' unlike the per-column cell above, which always gets one when the
                            ' check passes.
                            If Metadata.FormatExcel(strExcelCheckCaption) Then
                                ctlExcelFormat = xmlDoc.CreateElement("ExcelColumnFormat")
                                ctlExcelFormat.SetAttribute("DataType", strExcelCheckCaption)
                                AddExcelFormat(ctlExcelFormat, strExcelCheckCaption, ValueColumn.ValueFormat)
                                divSuperNew.AppendChild(ctlExcelFormat)
                            End If
                        Else
                            ' Without a summary row the label is removed, leaving an empty cell.
                            valCol = CType(divSuperNew.SelectSingleNode("Label"), System.Xml.XmlElement)
                            divSuperNew.RemoveChild(valCol)
                        End If
                        ctlSummaryContent.InsertBefore(divSuperNew, divMain)
                    End If

                    Counter += 1
                Next
                ctlSummaryContent.RemoveChild(ctlMain)
                ctlSummaryContent.RemoveChild(divMain)
            Else
                ctlCrosstabTable.RemoveChild(ctlSummaryContent)
            End If

            ' Make sure we use the proper format for paging within the web context. This contextualization process will be robust enough to alter both WS & on-demand outputs.
            Select Case Metadata.TablePagingStyle
                ' PS_NONE removes both paging features so every row is shown.
                Case BaseReportContent.PagingStyle.PS_NONE
                    ' The report basically calls for showing everything together. We'll strip both paging options to ensure that all rows are displayed.
                    subRemoveFeature(xmlDoc, "InteractivePaging")
                    subRemoveFeature(xmlDoc, "AppendPaging")

                Case BaseReportContent.PagingStyle.PS_INTERACTIVE
                    ' The client wants "normal" paging, but we need to be careful how this is shown.
                    ' In "anything goes" cases like standalone tables, multipane screens, full report previews, and unstyled PDF, we can show whatever options we want. 
                    ' In the case of PS_INTERACTIVE, we don't want to set Paging Location to none (we need to offer the regular paging option).
                    subSetFeatureAttribute(xmlDoc, "InteractivePaging", "PageRowCount", Metadata.InteractivePagingRows.ToString)
                    Select Case Metadata.TablePagingLocation
                        Case BaseReportContent.PagingLocation.PL_TOP
                            subSetFeatureAttribute(xmlDoc, "InteractivePaging", "Location", "Top")
                        Case BaseReportContent.PagingLocation.PL_BOTTOM
                            subSetFeatureAttribute(xmlDoc, "InteractivePaging", "Location", "Bottom")
                        Case BaseReportContent.PagingLocation.PL_BOTH
                            subSetFeatureAttribute(xmlDoc, "InteractivePaging", "Location", "Both")
                    End Select
                    subRemoveFeature(xmlDoc, "AppendPaging")

                Case BaseReportContent.PagingStyle.PS_NUMBEREDLIST
                    ' Same as above, except show page numbers.
                    subSetFeatureAttribute(xmlDoc, "InteractivePaging", "PageRowCount", Metadata.InteractivePagingRows.ToString)
                    ' Numbered paging is the same as interactive paging except that page numbers
                    ' are shown.
                    subSetFeatureAttribute(xmlDoc, "InteractivePaging", "ShowPageNumber", "Numbered")
                    Select Case Metadata.TablePagingLocation
                        Case BaseReportContent.PagingLocation.PL_TOP
                            subSetFeatureAttribute(xmlDoc, "InteractivePaging", "Location", "Top")
                        Case BaseReportContent.PagingLocation.PL_BOTTOM
                            subSetFeatureAttribute(xmlDoc, "InteractivePaging", "Location", "Bottom")
                        Case BaseReportContent.PagingLocation.PL_BOTH
                            subSetFeatureAttribute(xmlDoc, "InteractivePaging", "Location", "Both")
                    End Select
                    subRemoveFeature(xmlDoc, "AppendPaging")

                Case BaseReportContent.PagingStyle.PS_APPEND
                    ' Essentially the "show more" metaphor, configure.
                    subSetFeatureAttribute(xmlDoc, "AppendPaging", "PageRowCount", Metadata.InteractivePagingRows.ToString)
                    subRemoveFeature(xmlDoc, "InteractivePaging")

            End Select

            divNew2 = CType(ctlCrosstabTable.SelectSingleNode("MoreInfoRow[@ahFeature='ahMoreInfoColumn']"), System.Xml.XmlElement)
            ' The more-info row is kept only on levels above the last label column; on the last
            ' level it is removed.
            If Layer < .LabelColumns.Count - 1 Then ' Hides the more info column underneath
                divDup3 = CType(ctlCrosstabTable.SelectSingleNode("DataLayer"), System.Xml.XmlElement)
                divDup = xmlDoc.CreateElement("CalculatedColumn")
                divDup.SetAttribute("ID", "mirSpanLastColumn")
                ' The span is computed at run time. With 4 crosstab header values, 2 value columns
                ' and 1 summary column it is 4 × 2 + 1 + 1 = 10 columns.
                divDup.SetAttribute("Formula", "(@Data.rdCrosstabValueColumnCount~ * " & .ValueColumns.Count.ToString & ") + 1 + " & intSummaryCount.ToString)
                divDup3.AppendChild(divDup)
                divNew2.SetAttribute("ColumnSpanLast", "@Data.mirSpanLastColumn~")
                ' The show-mode list is built from the content index, so with index 3 it reads
                ' None,Embedded3.
                divNew2.SetAttribute("ShowModes", "None,Embedded" & Metadata.ActiveContentIndex.ToString)
            Else
                ctlCrosstabTable.RemoveChild(divNew2)
            End If

            ' Changing the format for column name preservation.
            divMiniNew = CType(ctlCrosstabTable.SelectSingleNode(".//CrosstabTableValueColumns[@Header='@Data.rdCrosstabColumn~']"), System.Xml.XmlElement)
            ' In the multi-value layout every value-column clone's Header was overwritten above. A
            ' match is therefore possible only where the template header survived, that is with a
            ' single value column.
            If Not IsNothing(divMiniNew) Then
                ' Quarter and month periods get explicit header formats; other periods keep the
                ' template format.
                If .CTHeaderTimePeriod = "FirstDayOfQuarter" Then
                    ' There is a bug in translations from .net to excel format.
                    ' 1.2.62
                    divMiniNew.SetAttribute("Format", "yyyy Qqq")
                ElseIf .CTHeaderTimePeriod = "FirstDayOfMonth" Then
                    divMiniNew.SetAttribute("Format", "yyyy MMM")
                End If
            End If

            ctlCrosstabTable = CType(xmlDoc.SelectSingleNode("//*/CrosstabTable"), System.Xml.XmlElement)
            ' The table ID carries the content index, so with index 3 it is ahCrosstab3.
            ctlCrosstabTable.SetAttribute("ID", "ahCrosstab" & Metadata.ActiveContentIndex)
            Dim divMainNew As System.Xml.XmlElement
            ' xmlRpt is a separate document from xmlDoc; everything built so far is copied into
            ' its DataSection division.
            divMainNew = CType(xmlRpt.DocumentElement.SelectSingleNode("//*/Division[@ID='DataSection']"), System.Xml.XmlElement)
            ' A title is written only on the top level, so deeper levels do not repeat it.
            If .CrosstabTitle <> "" And Layer = 0 Then DefineContentTitle(.CrosstabTitle, "", divMainNew)
            ' Expand and collapse controls appear only on the top level, only with more than one
            ' label column, and only when ShowExpandCollapse is set.
            If .LabelColumns.Count > 1 AndAlso Layer = 0 AndAlso Metadata.ShowExpandCollapse Then
                ' Multi-level label columns are turned on, allow for expand/collapse.
                Dim eltControls As System.Xml.XmlElement
                eltControls = GetExpandCollapseAllOption(xmlDoc)
                ' Nodes from xmlDoc must be imported before they can join xmlRpt. The deep import
                ' makes a copy, so later changes to xmlDoc do not reach the report.
                divMainNew.AppendChild(xmlRpt.ImportNode(eltControls, True))
            End If
            divMainNew.AppendChild(xmlRpt.ImportNode(ctlCrosstabTable, True))
            divMainNew.AppendChild(xmlRpt.CreateElement("LineBreak"))
        End With
    End Sub
End Class
