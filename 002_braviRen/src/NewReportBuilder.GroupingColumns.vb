' Builds the grouping, aggregate and parameter parts of the report definition held in xmlDoc and
' xmlRpt. Group layers are tied together by IDs built from "group", Metadata.ActiveContentIndex
' and the layer number. AddXGroupingColumn creates the nested GroupFilter and GroupHeaderRow for a
' layer. AddXAggregateColumn, AddColumnSpan and AddColumnSpanToAggregate find those elements by
' the same IDs, so the grouping call for a layer has to come first. SetMaxRecordMessage,
' AddFixedParameterDefaultValues and SetRuntimeParameters edit the record-limit messages, default
' link parameters and runtime-parameter display on the same definition.
#Region "Imports"
Imports System.Xml
Imports System.Web
Imports rdServer
Imports System.Text.RegularExpressions
#End Region
Partial Public Class NewReportBuilder

#Region "Member Variables"
#End Region

    ''' <summary>
    ''' Adds the aggregates in alAggr for column dcol at one grouping layer. It writes two things:
    ''' GroupAggregateColumn elements under that layer's GroupFilter, and display labels. The labels
    ''' go into a new summary-row Column, or with bFlatGroupingRollUpDetails into the column's own
    ''' DataTableColumn. dcol and alAggr are passed ByRef but are not reassigned here.
    ''' </summary>
    Private Sub AddXAggregateColumn(ByRef dcol As TableColumn, ByVal Layer As Integer, ByRef alAggr As ArrayList, ByVal bFlatGroupingRollUpDetails As Boolean)
        Dim ColumnID As String = dcol.Column.UniqueColumnAlias
        Dim ac As AggregateColumn
        Dim xmlGroupAggregateColumn As XmlElement
        Dim xmlDataTable As XmlElement = xmlDoc.SelectSingleNode("//*/DataTable")
        Dim xmlGroupSummaryRow As XmlElement
        ' The summary row is a GroupSummaryRow matched by GroupFilterID, or a GroupHeaderRow
        ' matched by ID. For example, with ActiveContentIndex 0 and Layer 2 the keys are
        ' "group0_2" and "grpSummary0_2".
        If Metadata.SummaryRowLocationBottom Then
            xmlGroupSummaryRow = xmlDataTable.SelectSingleNode("//*/GroupSummaryRow[@GroupFilterID='" & "group" & Metadata.ActiveContentIndex & "_" & Layer.ToString & "']")
        Else
            xmlGroupSummaryRow = xmlDataTable.SelectSingleNode("//*/GroupHeaderRow[@ID='" & "grpSummary" & Metadata.ActiveContentIndex & "_" & Layer.ToString & "']")
        End If
        ' The GroupFilter comes from AddXGroupingColumn. If it is absent, no GroupAggregateColumn
        ' elements are produced, but the display labels below are still built.
        Dim xmlGroupFilter As XmlElement = xmlDataTable.SelectSingleNode("//*/GroupFilter[@ID='" & "group" & Metadata.ActiveContentIndex & "_" & Layer.ToString & "']")
        Dim xmlColumn As XmlElement
        Dim Aggr As String
        Dim DataType As OleDb.OleDbType
        Dim formatType As String
        Dim myExcelFormat As String
        If IsNothing(xmlGroupFilter) = False Then
            For Each ac In alAggr
                ' Aggr is the SQLAggregation enum member name, and the code compares it against
                ' the literal strings "Count", "STDEV" and "DistinctCount".
                Aggr = [Enum].GetName(GetType(AggregateColumn.SQLAggregation), ac.Aggregation)
                DataType = ac.DataColumn.DataType
                If Aggr <> "Count" AndAlso Aggr <> "STDEV" AndAlso Aggr <> "DistinctCount" Then
					formatType = dcol.Format	'Use the same format as the original source column
				End If
                myExcelFormat = [Enum].GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(DataType))
                xmlGroupAggregateColumn = xmlDoc.CreateElement("GroupAggregateColumn")
                xmlGroupAggregateColumn.SetAttribute("AggregateColumn", ColumnID)
                xmlGroupAggregateColumn.SetAttribute("ID", ColumnID & Aggr & Layer.ToString)
                xmlGroupAggregateColumn.SetAttribute("AggregateFunction", TranslateAggregation(Aggr))
                xmlGroupAggregateColumn.SetAttribute("DataType", myExcelFormat)
                xmlGroupFilter.AppendChild(xmlGroupAggregateColumn)
            Next
        End If
        Dim xmlAggregateColumn As XmlNode
        ' A summary row is created only outside flat roll-up and only when none exists for this
        ' layer. A bottom row is inserted ahead of the first GroupSummaryRow found, so a row
        ' created later sits above one created earlier.
        If bFlatGroupingRollUpDetails = False AndAlso IsNothing(xmlGroupSummaryRow) = True Then
            If Metadata.SummaryRowLocationBottom Then
                xmlGroupSummaryRow = xmlDoc.CreateElement("GroupSummaryRow")
            Else
                xmlGroupSummaryRow = xmlDoc.CreateElement("GroupHeaderRow")
            End If
            xmlGroupSummaryRow.SetAttribute("GroupFilterID", "group" & Metadata.ActiveContentIndex & "_" & Layer.ToString)
            xmlGroupSummaryRow.SetAttribute("ID", "grpSummary" & Metadata.ActiveContentIndex & "_" & Layer.ToString)
            ' Only the outermost layer's summary row gets AppendBlankRows.
            If Layer = 1 Then xmlGroupSummaryRow.SetAttribute("AppendBlankRows", "1")
            If Metadata.SummaryRowLocationBottom Then
                xmlAggregateColumn = xmlDataTable.SelectSingleNode("//*/GroupSummaryRow")
                If IsNothing(xmlAggregateColumn) = False Then
                    xmlDataTable.InsertBefore(xmlGroupSummaryRow, xmlAggregateColumn)
                Else
                    xmlDataTable.AppendChild(xmlGroupSummaryRow)
                End If
            Else
                xmlDataTable.AppendChild(xmlGroupSummaryRow)
            End If
        End If
        ' Outside flat roll-up, each call appends one Column with ID colSummary<alias>Aggr<layer>
        ' to the summary row. In flat roll-up, the labels are added to the column's own
        ' DataTableColumn after its Label is removed. If that column is missing, an
        ' AHDataTableColumnTemplate with the alias as ID is appended to DataTable instead.
        If bFlatGroupingRollUpDetails = False Then
            xmlColumn = xmlDoc.CreateElement("Column")
            xmlColumn.SetAttribute("ID", "colSummary" & ColumnID & "Aggr" & Layer.ToString)
            xmlColumn.SetAttribute("Class", "AlignRight")
            xmlGroupSummaryRow.AppendChild(xmlColumn)
        Else
            xmlColumn = xmlDataTable.SelectSingleNode("//*/DataTableColumn[@ID='" & ColumnID & "']")
            If IsNothing(xmlColumn) = False Then
                xmlAggregateColumn = xmlColumn.SelectSingleNode("Label")
                If IsNothing(xmlAggregateColumn) = False Then
                    xmlAggregateColumn = xmlColumn.RemoveChild(xmlAggregateColumn)	'	The 'Label' may have a CSV division, so far (7/29/13) these CSV cases didn't work when displayed, so removing it is the fix
                End If
            Else
                xmlColumn = xmlDoc.CreateElement("AHDataTableColumnTemplate")
                xmlColumn.SetAttribute("ID", ColumnID)
                xmlDataTable.AppendChild(xmlColumn)
            End If
        End If
        ' For each aggregation, a caption label (AggregationLabel plus a space) and a data-bound
        ' label are appended, with a LineBreak before every aggregation except the first.
        Dim bFirstAggr As Boolean = True
		Dim xmlLabel As XmlElement
		For Each ac In alAggr
            Aggr = [Enum].GetName(GetType(AggregateColumn.SQLAggregation), ac.Aggregation)
            DataType = ac.DataColumn.DataType
            ' Count, STDEV and DistinctCount are shown with "General Number" rather than the
            ' source column's format.
            If Aggr = "Count" OrElse Aggr = "STDEV" OrElse Aggr = "DistinctCount" Then
                formatType = "General Number"
            Else
                formatType = dcol.Format
            End If
            myExcelFormat = [Enum].GetName(GetType(IDisplayableColumn.SortType), ahUtility.TranslateDisplayDataType(DataType))
            If bFirstAggr = False Then
                xmlColumn.AppendChild(xmlDoc.CreateElement("LineBreak"))
            End If
            xmlLabel = xmlDoc.CreateElement("Label")
            xmlLabel.SetAttribute("ID", "lblLabel" & ColumnID & Aggr & Layer.ToString)
            xmlLabel.SetAttribute("Caption", ac.AggregationLabel & " ")
            xmlColumn.AppendChild(xmlLabel)
            xmlLabel = xmlDoc.CreateElement("Label")
            xmlLabel.SetAttribute("ID", "lbl" & ColumnID & Aggr & Layer.ToString)
            xmlLabel.SetAttribute("Caption", "@Data." & ColumnID & Aggr & Layer.ToString & "~")
            xmlColumn.AppendChild(xmlLabel)
            Dim xmlExcelColumnFormat As XmlElement = xmlDoc.CreateElement("ExcelColumnFormat")
            xmlExcelColumnFormat.SetAttribute("DataType", myExcelFormat)
            ' Only the first aggregation's data label gets a Format, and its column gets an
            ' ExcelColumnFormat. AddExcelFormat fills the element and returns a string, and the
            ' element is appended only when that string is non-empty. xmlLabel here is the data
            ' label, not the caption label.
            If bFirstAggr = True Then
                Dim myExcelFormatString As String = AddExcelFormat(xmlExcelColumnFormat, myExcelFormat, formatType)
                formatType = ahUtility.TranslatedFormat(formatType)
                If formatType <> String.Empty Then xmlLabel.SetAttribute("Format", formatType)
                If myExcelFormatString <> String.Empty Then xmlColumn.AppendChild(xmlExcelColumnFormat)
            End If
            bFirstAggr = False
        Next ac
    End Sub
    ''' <summary>
    ''' Decides which message features stay in xmlRpt. The ahRecordLimit divisions get MaxRecords
    ''' substituted in, ahNoRecord is removed when the minimum message is off, and ahRecordLimit is
    ''' removed when it does not apply. For a sub-report whose select clause contains the filler
    ''' alias, paging is removed and the row-number and record-count features are dropped.
    ''' </summary>
    Private Sub SetMaxRecordMessage(Optional ByVal IsSubReport As Boolean = False)
        ' mySettings is read just below, so InitiateMySettings has to run first.
        InitiateMySettings()
        Dim ShowMaxMsg As Boolean = mySettings.ShowMaxMsg
        Dim MaxRecords As Integer = Metadata.MaxReportRecords
        Dim ShowMinMsg As Boolean = mySettings.ShowMinMsg
        If IsSubReport Then
            Dim xmlDataLayer As XmlNode = xmlRpt.SelectSingleNode("//*/DataLayer[contains(@ID,'ahDataLayer')]")
            ' The data layer's Source is lower-cased with the invariant culture so the three
            ' searches for the filler alias ([ahfiller], bare ahfiller and "ahfiller") match
            ' regardless of case. The Source attribute is read without a check.
            Dim SelectClause As String = xmlDataLayer.Attributes("Source").Value.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Dim isFiller As Boolean = False
            If SelectClause.IndexOf("'filler' as [ahfiller]") > -1 Or SelectClause.IndexOf("'filler' as ahfiller") > -1 Or SelectClause.IndexOf("'filler' as ""ahfiller""") > -1 Then
                'This sub-report is retrieving paging rows only
                isFiller = True
                xmlDataLayer = xmlRpt.SelectSingleNode("//*/InteractivePaging")
                If IsNothing(xmlDataLayer) = False Then xmlDataLayer.ParentNode.RemoveChild(xmlDataLayer)
            End If
            If isFiller = True Then
                If ShowMaxMsg = True AndAlso MaxRecords > 0 Then ShowMaxMsg = False
            End If
            If isFiller = True Then
                ShowMinMsg = False
                subRemoveFeature(xmlRpt, "ahRowNum")
                subRemoveFeature(xmlRpt, "ahRecordCount")
            End If
        End If
        ' AndAlso binds tighter than OrElse, so this reads (ShowMaxMsg and MaxRecords > 0) or
        ' ShowMinMsg. For example, ShowMaxMsg True, MaxRecords 0 and ShowMinMsg True enter the
        ' outer branch, fail the inner test and remove ahRecordLimit.
        If ShowMaxMsg = True AndAlso MaxRecords > 0 OrElse ShowMinMsg = True Then
            If ShowMaxMsg = True AndAlso MaxRecords > 0 Then
                Dim xmlDivision As System.Xml.XmlNode
                Dim xmlNodeList As System.Xml.XmlNodeList = xmlRpt.SelectNodes("//*/Division[@ahFeature='ahRecordLimit']")
                For Each xmlDivision In xmlNodeList
                    Dim s As String = xmlDivision.Attributes("Condition").Value 'MaxRecords is Page Size
                    ' The "@maxValue~" token is replaced in both the division Condition and the
                    ' lblMessage caption; for example, MaxRecords 500 turns it into "500".
                    xmlDivision.Attributes("Condition").Value = s.Replace("@maxValue~", MaxRecords.ToString)
                    Dim xmlLabel As XmlElement = xmlDivision.SelectSingleNode("Label[@ID='lblMessage']")
                    If IsNothing(xmlLabel) = False Then
                        s = xmlLabel.GetAttribute("Caption")
                        xmlLabel.SetAttribute("Caption", s.Replace("@maxValue~", MaxRecords.ToString))
                    End If
                Next
            Else
                subRemoveFeature(xmlRpt, "ahRecordLimit")
            End If
        Else
            subRemoveFeature(xmlRpt, "ahRecordLimit")
        End If
        If ShowMinMsg = False Then subRemoveFeature(xmlRpt, "ahNoRecord")
    End Sub
    Private Sub AddXGroupingColumn(ByVal AllIDs As String, ByVal ID As String, ByVal Layer As Integer, ByVal HasCSVLink As Boolean, Optional ByVal bPageBreakAfterGroup As Boolean = False, Optional ByVal bFlatGroupingRollUpDetails As Boolean = False)
		Dim xmlDataTable As XmlElement = xmlDoc.SelectSingleNode("//*/DataTable")
		Dim xmlDataLayer As XmlElement = xmlDoc.SelectSingleNode("//*/DataLayer[contains(@ID,'ahDataLayer')]")
		If IsNothing(xmlDataLayer) Then Throw New Exception("The DataLayer element was not found in the Definition xml.")
        Dim xmlGroupHeaderRow As XmlElement = Nothing
		Dim xmlGroupFilter As XmlElement = xmlDataLayer.SelectSingleNode("//*/GroupFilter[@ID='" & "group" & Metadata.ActiveContentIndex & "_" & Layer.ToString & "']")
		If IsNothing(xmlGroupFilter) Then
			xmlGroupFilter = xmlDoc.CreateElement("GroupFilter")
			xmlGroupFilter.SetAttribute("GroupColumn", AllIDs)
			xmlGroupFilter.SetAttribute("ID", "group" & Metadata.ActiveContentIndex & "_" & Layer.ToString)
			' Flat roll-up sets KeepGroupedRows to False; otherwise it is True.
			If bFlatGroupingRollUpDetails = True Then
				xmlGroupFilter.SetAttribute("KeepGroupedRows", "False")
			Else
				xmlGroupFilter.SetAttribute("KeepGroupedRows", "True")
			End If
			If Layer = 1 Then
				xmlDataLayer.AppendChild(xmlGroupFilter)
			Else
				xmlDataLayer.SelectSingleNode("//*/GroupFilter[@ID='" & "group" & Metadata.ActiveContentIndex & "_" & (Layer - 1).ToString & "']").AppendChild(xmlGroupFilter)
			End If
			If bFlatGroupingRollUpDetails = False Then
				xmlGroupHeaderRow = xmlDoc.CreateElement("GroupHeaderRow")
				xmlGroupHeaderRow.SetAttribute("GroupFilterID", "group" & Metadata.ActiveContentIndex & "_" & Layer.ToString)
				xmlGroupHeaderRow.SetAttribute("ID", "grpHeader" & Metadata.ActiveContentIndex & "_" & Layer.ToString)
				xmlGroupHeaderRow.SetAttribute("Caption", "Group Header")
				' The header row class uses Layer - 1, so layer 1 gets
				' rdThemeDataTableGroupHeaderRow0.
				xmlGroupHeaderRow.SetAttribute("Class", "rdThemeDataTableGroupHeaderRow" & (Layer - 1).ToString)
				xmlDataTable.AppendChild(xmlGroupHeaderRow)
			End If
		Else
			' For an existing filter only GroupColumn is replaced. The header row is looked up as
			' a direct child of DataTable, without "//".
			xmlGroupFilter.SetAttribute("GroupColumn", AllIDs)
			If bFlatGroupingRollUpDetails = False Then
				xmlGroupHeaderRow = xmlDataTable.SelectSingleNode("GroupHeaderRow[@ID='grpHeader" & Metadata.ActiveContentIndex & "_" & Layer.ToString & "']")
			End If
		End If
        If bFlatGroupingRollUpDetails = False Then
            ' A printer page break is set only for layer 1 when requested, and is otherwise
            ' removed, so calling again without the flag clears an earlier break.
            If Layer = 1 And bPageBreakAfterGroup = True Then
                xmlGroupHeaderRow.SetAttribute("PrinterPageBreak", "True")
            Else
                xmlGroupHeaderRow.RemoveAttribute("PrinterPageBreak")
            End If
        End If
        ' The first order-by column whose alias equals ID supplies SortSequence and a DataType:
        ' Numeric gives Number, DateTime and Time give Date, and anything else gives Text. If no
        ' order-by column matches, neither attribute is set.
        Dim alOrderBy As ArrayList = Metadata.GetOrderByColumns
        Dim oc As OrderColumn
        For Each oc In alOrderBy
            If oc.DataColumn.UniqueColumnAlias = ID Then
                xmlGroupFilter.SetAttribute("SortSequence", oc.Direction)
				Select Case ahUtility.GetDataCategory(oc.DataColumn.DataType)
					Case ahUtility.DataCategory.Numeric
						xmlGroupFilter.SetAttribute("DataType", "Number")
					Case ahUtility.DataCategory.DateTime, ahUtility.DataCategory.Time
						xmlGroupFilter.SetAttribute("DataType", "Date")
					Case Else
						xmlGroupFilter.SetAttribute("DataType", "Text")    'String
				End Select
				Exit For
			End If
		Next
        Dim xmlGroupColumn As XmlElement = xmlDoc.CreateElement("Column")
        xmlGroupColumn.SetAttribute("ID", "colHeader" & ID)
        ' The DataTableColumn with this ID is used below without a null check, so it must already
        ' be in DataTable.
        Dim xmlDataTableColumn As XmlElement = xmlDataTable.SelectSingleNode("//*/DataTableColumn[@ID='" & ID & "']")
        Dim xmlNode As XmlNode = xmlDataTableColumn.SelectSingleNode("Label")
        ' Outside flat roll-up, the detail column's Label is moved into the group header column.
        ' In flat roll-up xmlNode still refers to the label left in place.
        If bFlatGroupingRollUpDetails = False AndAlso IsNothing(xmlNode) = False Then
            xmlNode = xmlDataTableColumn.RemoveChild(xmlNode)	'	Move the label to the group header column
            xmlGroupColumn.AppendChild(xmlNode)
        End If
		' With a CSV link, a clone of the label is put back into the detail column inside a
		' Division whose condition is rdReportFormat equal to "CSV". The detail column therefore
		' still shows the group value for CSV output.
		If HasCSVLink = True AndAlso IsNothing(xmlNode) = False Then
			Dim xmlDivision As XmlElement = xmlDoc.CreateElement("Division")
			xmlDivision.SetAttribute("ID", "divCSV" & ID)
			xmlDivision.SetAttribute("Condition", """@Request.rdReportFormat~""=""CSV""")
			xmlDataTableColumn.AppendChild(xmlDivision)
			Dim lbl As XmlNode = xmlNode.Clone
			xmlDivision.AppendChild(lbl)
		End If
        If bFlatGroupingRollUpDetails = False Then
            ' ExcelFormat moves with the label. The header column's class is "gHeader " plus the
            ' detail column's Class attribute, which is read without a check.
            xmlNode = xmlDataTableColumn.SelectSingleNode("ExcelFormat")
            If IsNothing(xmlNode) = False Then
                xmlNode = xmlDataTableColumn.RemoveChild(xmlNode)
                xmlGroupColumn.AppendChild(xmlNode)
            End If
            xmlGroupColumn.SetAttribute("Class", "gHeader " & xmlDataTableColumn.Attributes("Class").Value)
            xmlGroupHeaderRow.AppendChild(xmlGroupColumn)
        End If
    End Sub
    ''' <summary>
    ''' Pads a layer's header row with blank gHeader columns: PreCount are inserted at the front and
    ''' Count are appended at the end. For example, PreCount 2 and Count 3 around an existing
    ''' colHeaderX give pre, pre, colHeaderX, span, span, span. Nothing happens when the row does
    ''' not exist, as in flat roll-up.
    ''' </summary>
    Private Sub AddColumnSpan(ByVal Count As Integer, ByVal Layer As Integer, ByVal PreCount As Integer)
        Dim xmlGroupHeaderRow As XmlElement = xmlDoc.SelectSingleNode("//*/GroupHeaderRow[@ID='" & "grpHeader" & Metadata.ActiveContentIndex & "_" & Layer & "']")
        If IsNothing(xmlGroupHeaderRow) = True Then Exit Sub
        If PreCount > 0 Then
			' Each insert goes before the current FirstChild, so the blanks stack at the front.
			' All blanks in a layer share the same ID.
			For cnt As Integer = 1 To PreCount
				Dim xmlBlankGroupCol As XmlElement = xmlDoc.CreateElement("Column")
				xmlBlankGroupCol.SetAttribute("ID", "colHeaderPreSpan" & (Layer).ToString)
				xmlBlankGroupCol.SetAttribute("Class", "gHeader")
				Dim xmlLabel As XmlElement = xmlDoc.CreateElement("Label")
				xmlLabel.SetAttribute("ID", "lblPreBlank" & Layer.ToString)
				xmlBlankGroupCol.AppendChild(xmlLabel)
				xmlGroupHeaderRow.InsertBefore(xmlBlankGroupCol, xmlGroupHeaderRow.FirstChild)
			Next
		End If
		For cnt As Integer = 1 To Count
            Dim xmlBlankGroupCol As XmlElement = xmlDoc.CreateElement("Column")
            xmlBlankGroupCol.SetAttribute("ID", "colHeaderSpan" & (Layer).ToString)
            xmlBlankGroupCol.SetAttribute("Class", "gHeader")
            Dim xmlLabel As XmlElement = xmlDoc.CreateElement("Label")
            xmlLabel.SetAttribute("ID", "lblBlank" & Layer.ToString)
            xmlBlankGroupCol.AppendChild(xmlLabel)
            xmlGroupHeaderRow.AppendChild(xmlBlankGroupCol)
        Next
    End Sub
    ''' <summary>
    ''' Finds or creates the layer's summary row with the same lookup and placement as
    ''' AddXAggregateColumn, then appends Count blank right-aligned columns. Where the blanks land
    ''' relative to aggregate columns depends on the order of the calls.
    ''' </summary>
    Private Sub AddColumnSpanToAggregate(ByVal Count As Integer, ByVal Layer As Integer)
        Dim xmlDataTable As XmlElement = xmlDoc.SelectSingleNode("//*/DataTable")
        Dim xmlGroupSummaryRow As XmlElement
        If Metadata.SummaryRowLocationBottom Then
            xmlGroupSummaryRow = xmlDataTable.SelectSingleNode("//*/GroupSummaryRow[@GroupFilterID='" & "group" & Metadata.ActiveContentIndex & "_" & Layer.ToString & "']")
        Else
            xmlGroupSummaryRow = xmlDataTable.SelectSingleNode("//*/GroupHeaderRow[@ID='" & "grpSummary" & Metadata.ActiveContentIndex & "_" & Layer.ToString & "']")
        End If
        If IsNothing(xmlGroupSummaryRow) = True Then
            If Metadata.SummaryRowLocationBottom Then
                xmlGroupSummaryRow = xmlDoc.CreateElement("GroupSummaryRow")
            Else
                xmlGroupSummaryRow = xmlDoc.CreateElement("GroupHeaderRow")
            End If
            xmlGroupSummaryRow.SetAttribute("GroupFilterID", "group" & Metadata.ActiveContentIndex & "_" & Layer.ToString)
            xmlGroupSummaryRow.SetAttribute("ID", "grpSummary" & Metadata.ActiveContentIndex & "_" & Layer.ToString)
            If Layer = 1 Then xmlGroupSummaryRow.SetAttribute("AppendBlankRows", "1")
            If Metadata.SummaryRowLocationBottom Then
                Dim xmlGroupSummaryRow2 As XmlNode = xmlDataTable.SelectSingleNode("//*/GroupSummaryRow")
                If IsNothing(xmlGroupSummaryRow2) = False Then
                    xmlDataTable.InsertBefore(xmlGroupSummaryRow, xmlGroupSummaryRow2)
                Else
                    xmlDataTable.AppendChild(xmlGroupSummaryRow)
                End If
            Else
                xmlDataTable.AppendChild(xmlGroupSummaryRow)
            End If
        End If
        For cnt As Integer = 1 To Count
            Dim xmlColumn As XmlElement = xmlDoc.CreateElement("Column")
            xmlColumn.SetAttribute("ID", "colSummarySpan" & Layer.ToString)
            xmlColumn.SetAttribute("Class", "AlignRight")
            Dim xmlLabel As XmlElement = xmlDoc.CreateElement("Label")
            xmlLabel.SetAttribute("ID", "lblSummaryLabel" & Layer.ToString)
            xmlColumn.AppendChild(xmlLabel)
            xmlGroupSummaryRow.AppendChild(xmlColumn)
        Next
    End Sub
    ''' <summary>
    ''' Queues default values for a fixed parameter in myDefaultParams. BETWEEN and NOT BETWEEN give
    ''' two parameters, ParamName+"A" and ParamName+"B", taken from the first two values, so at
    ''' least two values are required. For example, "StartDate" with {"1","5"} gives StartDateA=1
    ''' and StartDateB=5. Any other operator gives one parameter whose value is all values joined by
    ''' myInputValueDelimiter.
    ''' </summary>
    Private Sub AddFixedParameterDefaultValues(ByVal ParamName As String, ByVal DefaultValues() As String, ByVal [Operator] As ahOperator)
		Dim p As LinkParam
		Dim s As String = String.Join(myInputValueDelimiter, DefaultValues)
		If [Operator].Syntax = "BETWEEN" Or [Operator].Syntax = "NOT BETWEEN" Then
			'@Param.StartDateA.All~
			'@Param.StartDateB.All~
			p = New LinkParam
			p.Name = ParamName & "A"
			p.Value = DefaultValues(0)
			myDefaultParams.Add(p)
			p = New LinkParam
			p.Name = ParamName & "B"
			p.Value = DefaultValues(1)
			myDefaultParams.Add(p)
		Else
			If IsNothing(s) = False Then
				p = New LinkParam
				p.Name = ParamName
				p.Value = s
				myDefaultParams.Add(p)
			End If
		End If
    End Sub
    ''' <summary>
    ''' If any runtime parameter has AskParameter set, the Report body division and the Footer
    ''' division both get the SHOW_NEXT_TIME condition. If any runtime parameters exist at all,
    ''' their XML is placed at the top of Body.
    ''' </summary>
    Private Sub SetRuntimeParameters()
        Dim Runtime As Boolean = False
        For Each oRP As RuntimeParameter In myRuntimeParameters
            If oRP.AskParameter = True Then
                Runtime = True
                Exit For
            End If
        Next
        If Runtime = True Then
            ' Paths are built from GetRootElementName, so they follow whatever root element the
            ' report uses. A missing division is skipped.
            Dim xmlDiv As System.Xml.XmlElement = CType(Me.xmlRpt.DocumentElement.SelectSingleNode("//" & GetRootElementName() & "/Body/Division[@ID='Report']"), XmlElement)
            If IsNothing(xmlDiv) = False Then
                xmlDiv.SetAttribute("Condition", SHOW_NEXT_TIME)
            End If
            xmlDiv = CType(Me.xmlRpt.DocumentElement.SelectSingleNode("//" & GetRootElementName() & "/ReportFooter/Division[@ID='Footer']"), XmlElement)
            If IsNothing(xmlDiv) = False Then
                xmlDiv.SetAttribute("Condition", SHOW_NEXT_TIME)
            End If
        End If
        If myRuntimeParameters.Count > 0 Then

            Dim xmlParentReport As XmlNode = Me.xmlRpt.DocumentElement.SelectSingleNode("//" & GetRootElementName() & "/Body")
            ' ImportNode with deep True copies the element and all its descendants into xmlRpt so
            ' it can be inserted there. PrependChild puts it ahead of the existing Body content.
            Dim runTimeXmlNode As XmlNode = CType(xmlRpt.ImportNode(RuntimeParametersToXML(), True), XmlNode)
            xmlParentReport.PrependChild(runTimeXmlNode)
        End If
    End Sub
End Class
