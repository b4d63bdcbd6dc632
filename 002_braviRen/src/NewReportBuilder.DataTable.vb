' Builds the data-table part of a report definition from the report metadata. It loads a table
' template into the shared xmlDoc, defines its data layer, and adds display columns, grouping rows
' and summary rows. The finished pieces are then imported into the report document xmlRpt under
' its DataSection division. The helpers called here (DefineDataLayer, DefineDisplayColumn,
' AddSummaries, the AddX grouping helpers, SetDataTableLayout) work on the same xmlDoc, so it must
' be loaded first and stay in place until the final import. Three column layouts are produced:
' flat grouping with every group layer in one table, drill-down grouping showing only the current
' layer, and a plain list. Table IDs and session row-count references are suffixed with
' Metadata.ActiveContentIndex so they stay distinct per content.
Imports System.Globalization
Imports ahTaskScheduler
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Runtime.InteropServices
Imports rdHash


Partial Public Class NewReportBuilder


  ''' <summary>
  ''' Builds one data table for the given layer and appends it, with its summary, max-row and
  ''' no-rows divisions, to the DataSection division of xmlRpt. Layer selects the group layer in the
  ''' drill-down branch and is passed on to the column helpers. The paging arguments choose which
  ''' paging feature survives in the template. IsMobile forces the table to full width.
  ''' </summary>
  Private Sub DefineDataTable(ByRef DBInfo As ahMetadata, ByVal ReportType As ReportType, ByVal Layer As Integer, ByVal tbPagingStyle As BaseReportContent.PagingStyle, ByVal tbPagingLoc As BaseReportContent.PagingLocation, ByVal InteractiveRows As Integer, ByVal IsMobile As Boolean)
    Dim DBTableElem As XmlElement 'Database table node
    Dim i As Integer 'used for looping

    xmlDoc = New XmlDocument
    ' Everything below edits this loaded template, and the helpers called afterwards read the same
    ' xmlDoc field, so it has to be assigned before DefineDataLayer runs.
    xmlDoc = LoadDefinition("Table")

    Dim UseActiveSQL As Boolean = False

    ' Active SQL is switched on only when the setting is exactly the string "True"; any other
    ' value, including "true", leaves it off.
    If ahUtility.NewSettings().GetAdHocSetting("ahUseActiveSQL", "") = "True" Then
      UseActiveSQL = True
    End If

    ' Statistical columns override the setting, so a report with at least one of them is always
    ' built without active SQL.
    If Me.Metadata.StatisticalColumns.Count > 0 Then
      UseActiveSQL = False
    End If

    ' The returned data-layer element is where aggregate columns, grouping columns and summaries
    ' are appended further down.
    DBTableElem = DefineDataLayer(DBInfo, xmlDoc, ReportType, Layer, False, UseActiveSQL, False)

    Dim SummaryRowElem As XmlElement
    ' Bottom placement produces a SummaryRow limited to the last page, and top placement produces
    ' a HeaderRow limited to the first page. ShowSummaryRowOnce decides whether that limit
    ' applies.
    If Me.Metadata.SummaryRowLocationBottom Then
      SummaryRowElem = xmlDoc.CreateElement("SummaryRow")
      If Me.Metadata.ShowSummaryRowOnce Then
        SummaryRowElem.SetAttribute("LastPageOnly", "True")
      Else
        SummaryRowElem.SetAttribute("LastPageOnly", "False")
      End If
    Else
      SummaryRowElem = xmlDoc.CreateElement("HeaderRow")
      If Me.Metadata.ShowSummaryRowOnce Then
        SummaryRowElem.SetAttribute("FirstPageOnly", "True")
      Else
        SummaryRowElem.SetAttribute("FirstPageOnly", "False")
      End If
      SummaryRowElem.SetAttribute("Class", "summaryRowTop")
    End If

    SummaryRowElem.SetAttribute("ID", "rowSummary")

    Dim LabelNode As XmlElement

    ' A blank row-number cell keeps the summary cells aligned under the data columns when a
    ' row-number column is shown.
    If Me.Metadata.ShowRowNumber Then
      Dim SummaryRowNumElem As XmlElement = xmlDoc.CreateElement("Column")
      SummaryRowNumElem.SetAttribute("ID", "cRowNum")
      SummaryRowElem.AppendChild(SummaryRowNumElem)
      LabelNode = xmlDoc.CreateElement("Label")
      SummaryRowNumElem.AppendChild(LabelNode)
    End If

    Dim GroupHeaderFound As Boolean = False
    Dim GroupSummaryNode As XmlElement
    ' The group row is only filled by the flat-grouping branch and is inserted into the table near
    ' the end, and only when a group summary was actually produced.
    If Me.Metadata.SummaryRowLocationBottom Then
      GroupSummaryNode = xmlDoc.CreateElement("GroupSummaryRow")
    Else
      GroupSummaryNode = xmlDoc.CreateElement("GroupHeaderRow")
    End If

    Dim DBNode As XmlElement
    ' Both archive actions, when the template has them, receive the primary object's database ID
    ' as a link parameter.
    DBNode = DirectCast(xmlDoc.SelectSingleNode("//*/Action[@ID='actArchive']/LinkParams"), XmlElement)
    If Not IsNothing(DBNode) Then
      DBNode.SetAttribute("DBID", Metadata.PrimaryObject.Database.ID.ToString())
    End If
    DBNode = DirectCast(xmlDoc.SelectSingleNode("//*/Action[@ID='actArchiveMultiple']/LinkParams"), XmlElement)
    If Not IsNothing(DBNode) Then
      DBNode.SetAttribute("DBID", Metadata.PrimaryObject.Database.ID.ToString())
    End If

    ' Flat grouping removes group-by columns from this list as it moves them into OrderColumns.
    Dim Columns As ArrayList = Metadata.GetDisplayColumns()
    Dim Column As TableColumn = Nothing
    Dim OrderCol As AHDataSourceColumn
    Dim ColumnCnt As Integer = 0
    Dim HasFirstSortColumn As Boolean = False
    Dim UseNoBreakSpace As Boolean = True
    Dim AggregateDisplayed As Boolean = False
    ' ColCount starts at zero and numbers the summary-row cells c1, c2 and so on; it also drives
    ' the column-span arithmetic below.
    Dim ColCount As Integer
    Dim GroupColCount As Integer = 0
    ' RowNumColumns adds the row-number cell to every span calculation so spans cover it too.
    Dim RowNumColumns As Integer = 0
    If Me.Metadata.ShowRowNumber Then
      RowNumColumns = 1
    End If

    ' Flat grouping: all group layers appear as columns of one table, with group headers or
    ' summaries per layer and aggregate cells spanning the columns between them.
    If Metadata.SelectedGroupingType = BaseReportContent.GroupType.GROUP_FLAT Then
      Dim ColOffset As Integer = 0
      Dim TotalLayers As Integer = Metadata.GetGroupLayerCount()
      Dim GroupAggregateCol As AggregateColumn = Nothing
      Dim GroupByColumnAliasArray As New ArrayList
      Dim GroupFilterNode As XmlElement
      Dim RowNumLabelElem As XmlElement

      If Me.Metadata.ShowRowNumber Then
        RowNumLabelElem = xmlDoc.CreateElement("Column")
        RowNumLabelElem.SetAttribute("ID", "cRowNum")
        GroupSummaryNode.AppendChild(RowNumLabelElem)
        LabelNode = xmlDoc.CreateElement("Label")
        RowNumLabelElem.AppendChild(LabelNode)
      End If

      GroupSummaryNode.SetAttribute("ID", "rowGroupSummary")
      ' The filter ID names the innermost layer, e.g. content index 2 with 3 layers gives
      ' "group2_3", the same ID looked up for GroupFilterNode after the layer loop.
      GroupSummaryNode.SetAttribute("GroupFilterID", "group" & Metadata.ActiveContentIndex & "_" & TotalLayers.ToString())

      Dim OrderColumns As New ArrayList

      'Set up group columns first
      For i = 1 To TotalLayers
        ' Group-by columns are collected layer by layer, so OrderColumns starts with layer 1's
        ' group columns, then layer 2's, and so on, followed by the remaining columns added next.
        Dim GroupedCols As ArrayList = Metadata.GetXGroupByColumns(i)

        For Each OrderCol In GroupedCols
          For Each Column In Columns
            If Column.Column Is OrderCol Then
              OrderColumns.Add(Column)
              Columns.Remove(Column)
              Exit For
            End If
          Next
        Next
      Next

      'Adjust the aggregate columns if appropriate setting is set to roll up non aggregate details
      For Each Column In Columns
        ' With roll-up enabled, only columns that are grouped or aggregated in some layer are
        ' kept; plain detail columns never enter OrderColumns and so never reach the table.
        ' Without roll-up every remaining column is kept.
        If Me.Metadata.FlatGroupingRollUpDetails Then
          Dim IsAggregateCol As Boolean = False
          For i = 1 To TotalLayers
            Dim GroupedCols As ArrayList = Metadata.GetXGroupByColumns(i)
            For Each OrderCol In GroupedCols
              If Column.Column Is OrderCol Then
                IsAggregateCol = True
                Exit For
              End If

            Next
            If Not (IsAggregateCol) Then
              Dim AggregatedCols As ArrayList = Metadata.GetXAggregatedColumns(i)
              For Each GroupAggregateCol In AggregatedCols
                If GroupAggregateCol.DataColumn Is Column.Column Then
                  IsAggregateCol = True
                  Exit For
                End If
              Next
            End If
            If IsAggregateCol Then
              Exit For
            End If
          Next
          If IsAggregateCol Then
            OrderColumns.Add(Column)
          End If
        Else
          OrderColumns.Add(Column)
        End If
      Next

      ' For each layer, place its group columns, then walk the still-unplaced columns to emit
      ' aggregate cells with spans. ColOffset counts the positions already covered by spans or
      ' aggregate cells in the current layer.
      For i = 1 To TotalLayers
        Dim GroupedColumns As ArrayList = Metadata.GetXGroupByColumns(i)
        Dim GroupAggregateColumns As ArrayList = Metadata.GetXAggregatedColumns(i)

        For Each OrderCol In GroupedColumns
          For Each Column In OrderColumns
            If Column.Column Is OrderCol Then
              ' The grouped flag is True here, marking these as group-by columns for
              ' DefineDisplayColumn.
              DefineDisplayColumn(DBInfo, ReportType, Layer, Column, ColumnCnt, HasFirstSortColumn, UseNoBreakSpace, True, DBTableElem, IsMobile, False, False)
              Dim GroupLabelCol As XmlElement = xmlDoc.CreateElement("Column")
              ' The group label ID uses ColCount before it is incremented, so group cells run
              ' cGrp0, cGrp1, … while summary cells run c1, c2, ….
              GroupLabelCol.SetAttribute("ID", "cGrp" & ColCount.ToString())
              GroupSummaryNode.SetAttribute("Class", "rdThemeDataTableGroupHeaderRow" & CStr(i - 1))
              GroupSummaryNode.AppendChild(GroupLabelCol)
              LabelNode = xmlDoc.CreateElement("Label")
              GroupLabelCol.AppendChild(LabelNode)

              Dim DetailHeaderCol As XmlElement = xmlDoc.CreateElement("Column")
              ColCount = ColCount + 1
              DetailHeaderCol.SetAttribute("ID", "c" & ColCount.ToString())
              SummaryRowElem.AppendChild(DetailHeaderCol)

              If Column.Summary.Count > 0 Then
                AggregateDisplayed = True
                AddSummaries(Column, DBTableElem, DetailHeaderCol, ColCount, "")
                If Me.Metadata.SummaryRowLocationBottom = True Then
                  DetailHeaderCol.SetAttribute("Class", "summaryRow AlignRight")
                Else
                  DetailHeaderCol.SetAttribute("Class", "summaryRowTop AlignRight")
                End If
              Else
                LabelNode = xmlDoc.CreateElement("Label")
                DetailHeaderCol.AppendChild(LabelNode)

              End If
              ' Removing the placed column stops it being counted again in this layer's
              ' remaining-columns walk or in deeper layers.
              OrderColumns.Remove(Column)
              Exit For
            End If
          Next
          ' The alias list is never cleared between layers, so a layer-2 grouping column receives
          ' the aliases of layer 1's and its own group columns joined by commas.
          GroupByColumnAliasArray.Add(OrderCol.UniqueColumnAlias)
          Dim strOrderColumnNames As String = String.Join(",", DirectCast(GroupByColumnAliasArray.ToArray(GetType(String)), String()))
          ' Page breaks after a group apply only to the first layer, and the roll-up flag is
          ' passed only for the innermost layer.
          If i = 1 Then
            If i = TotalLayers Then
              AddXGroupingColumn(strOrderColumnNames, OrderCol.UniqueColumnAlias, i, Me.Metadata.HasCSVLink, Me.Metadata.PageBreakAfterGroup, Me.Metadata.FlatGroupingRollUpDetails)
            Else
              AddXGroupingColumn(strOrderColumnNames, OrderCol.UniqueColumnAlias, i, Me.Metadata.HasCSVLink, Me.Metadata.PageBreakAfterGroup, False)
            End If
          Else
            If i = TotalLayers Then
              AddXGroupingColumn(strOrderColumnNames, OrderCol.UniqueColumnAlias, i, Me.Metadata.HasCSVLink, False, Me.Metadata.FlatGroupingRollUpDetails)
            Else
              AddXGroupingColumn(strOrderColumnNames, OrderCol.UniqueColumnAlias, i, Me.Metadata.HasCSVLink, False, False)
            End If
          End If
          Dim AggregateColumns As New ArrayList
          For Each GroupAggregateCol In GroupAggregateColumns
            ' Column still holds the last value from the search loop above, which is the matched
            ' group column when one was found.
            If (GroupAggregateCol.DataColumn Is Column.Column) Then
              If i = TotalLayers And Metadata.FlatGroupingRollUpDetails Then
                ' Do nothing
              Else
                AggregateColumns.Add(GroupAggregateCol)
              End If
            End If
          Next
          If AggregateColumns.Count > 0 Then
            ' Positions before this aggregate that no span covers get one span. Example: one
            ' row-number column, ColCount 2, ColOffset 0 gives 2+1-0 = 3 > 1, so a span of 2 is
            ' added, ColOffset becomes 2, and then 3 after the aggregate cell itself.
            If ColCount + RowNumColumns - ColOffset > 1 Then
              If i = TotalLayers And Metadata.FlatGroupingRollUpDetails Then
                ' Do nothing
              Else
                AddColumnSpanToAggregate(ColCount + RowNumColumns - ColOffset - 1, i)
              End If
              ColOffset = ColOffset + (ColCount + RowNumColumns - ColOffset - 1)
            End If
            If i = TotalLayers Then
              AddXAggregateColumn(Column, i, AggregateColumns, Me.Metadata.FlatGroupingRollUpDetails)
            Else
              AddXAggregateColumn(Column, i, AggregateColumns, False)
            End If
            ColOffset = ColOffset + 1
          End If
        Next

        ' OrderColumns now holds only unplaced columns, i.e. deeper layers' group columns and the
        ' other columns. The start position uses GroupColCount from the previous layer because it
        ' is updated on the next line.
        AddColumnSpan(OrderColumns.Count, i, GroupColCount + RowNumColumns)
        GroupColCount = ColCount
        ' These columns are only counted here to compute spans and aggregate positions; they are
        ' defined as table columns after the layer loop.
        For Each Column In OrderColumns
          ColCount = ColCount + 1
          Dim AggregateColumns As New ArrayList
          For Each GroupAggregateCol In GroupAggregateColumns
            If GroupAggregateCol.DataColumn Is Column.Column Then
              AggregateColumns.Add(GroupAggregateCol)
            End If
          Next
          If AggregateColumns.Count > 0 Then
            If ColCount + RowNumColumns - ColOffset > 1 Then
              If i = TotalLayers And Metadata.FlatGroupingRollUpDetails Then
                ' Do nothing
              Else
                AddColumnSpanToAggregate(ColCount + RowNumColumns - ColOffset - 1, i)
              End If
              ColOffset = ColOffset + (ColCount + RowNumColumns - ColOffset - 1)
            End If
            If i = TotalLayers Then
              AddXAggregateColumn(Column, i, AggregateColumns, Me.Metadata.FlatGroupingRollUpDetails)
            Else
              AddXAggregateColumn(Column, i, AggregateColumns, False)
            End If
            ColOffset = ColOffset + 1
          End If
          AggregateDisplayed = AggregateDisplayed Or Column.Summary.Count > 0

        Next
        ' A trailing span covers whatever positions remain after the last aggregate cell, but only
        ' if at least one aggregate was placed in this layer.
        If ColCount + RowNumColumns - ColOffset > 0 And ColOffset > 0 Then
          If i = TotalLayers And Metadata.FlatGroupingRollUpDetails Then
            ' Do nothing
          Else
            AddColumnSpanToAggregate(ColCount + RowNumColumns - ColOffset, i)
          End If
        End If
        ' Resetting to GroupColCount makes the next layer count positions from just after the
        ' group columns placed so far.
        ColOffset = 0
        ColCount = GroupColCount
      Next

      ' The path starts with "//", so the lookup searches the whole owning document for the
      ' innermost layer's filter, not only DBTableElem's children.
      GroupFilterNode = DirectCast(DBTableElem.SelectSingleNode("//*/GroupFilter[@ID='group" & Metadata.ActiveContentIndex & "_" & TotalLayers.ToString() & "']"), XmlElement)

      ' The remaining, non-group columns become the detail columns, each with a group-row cell and
      ' a summary-row cell at the same position.
      For Each Column In OrderColumns
        If ShouldColumnBeAddedToDataTable(Column, ReportType, Layer) Then
          DefineDisplayColumn(DBInfo, ReportType, Layer, Column, ColumnCnt, HasFirstSortColumn, UseNoBreakSpace, False, DBTableElem, IsMobile, False, Me.Metadata.FlatGroupingRollUpDetails)
          Dim GroupLabelCol As XmlElement = xmlDoc.CreateElement("Column")
          GroupLabelCol.SetAttribute("ID", "cGrp" & ColCount.ToString())
          GroupSummaryNode.AppendChild(GroupLabelCol)

          Dim DetailHeaderCol As XmlElement = xmlDoc.CreateElement("Column")
          ColCount = ColCount + 1
          DetailHeaderCol.SetAttribute("ID", "c" & ColCount.ToString())
          SummaryRowElem.AppendChild(DetailHeaderCol)

          If Column.Summary.Count > 0 Then
            AggregateDisplayed = True
            AddSummaries(Column, DBTableElem, DetailHeaderCol, ColCount, "")
            If Me.Metadata.SummaryRowLocationBottom = True Then
              DetailHeaderCol.SetAttribute("Class", "summaryRow AlignRight")
              GroupLabelCol.SetAttribute("Class", "summaryRow AlignRight")
            Else
              DetailHeaderCol.SetAttribute("Class", "summaryRowTop AlignRight")
              GroupLabelCol.SetAttribute("Class", "summaryRowTop AlignRight")
            End If
            ' Group-level summaries are produced only without roll-up; with roll-up the group cell
            ' keeps just its class and gets no label.
            If Not Me.Metadata.FlatGroupingRollUpDetails Then
              GroupHeaderFound = True
              If Metadata.HasGroupedColumns Then
                AddSummariesForGrouping(Column, GroupFilterNode, GroupLabelCol, ColCount, TotalLayers, "")
              End If

              If Metadata.SummaryRowLocationBottom = True Then
                GroupLabelCol.SetAttribute("Class", "summaryRow AlignRight")
              Else
                GroupLabelCol.SetAttribute("Class", "summaryRowTop AlignRight")
              End If
            End If
          Else
            LabelNode = xmlDoc.CreateElement("Label")
            DetailHeaderCol.AppendChild(LabelNode)

            LabelNode = xmlDoc.CreateElement("Label")
            GroupLabelCol.AppendChild(LabelNode)
          End If
        End If
      Next

      ' Only one group summary row for this filter keeps AppendBlankRows="1": an existing row
      ' hands the flag to the new one. With no existing row, the new row gets the flag only when
      ' there is a single layer.
      If GroupHeaderFound Then
        If Metadata.SummaryRowLocationBottom = True Then
          Dim CurrentGroupSummary As XmlElement = DirectCast(xmlDoc.SelectSingleNode("//*/DataTable"), XmlElement).SelectSingleNode("//*/GroupSummaryRow[@GroupFilterID='" & GroupSummaryNode.GetAttribute("GroupFilterID") & "']")
          If Not IsNothing(CurrentGroupSummary) Then
            If CurrentGroupSummary.GetAttribute("AppendBlankRows") = "1" Then
              CurrentGroupSummary.SetAttribute("AppendBlankRows", "0")
              GroupSummaryNode.SetAttribute("AppendBlankRows", "1")
            End If
          ElseIf TotalLayers = 1 Then
            GroupSummaryNode.SetAttribute("AppendBlankRows", "1")
          End If
        End If
      End If
    ElseIf (ReportType = ReportType.GROUPED_REPORT Or ReportType = ReportType.GROUPED_SUB_REPORT) And (Metadata.SelectedGroupingType = BaseReportContent.GroupType.GROUP_DRILLDOWN Or Metadata.SelectedGroupingType = BaseReportContent.GroupType.GROUP_DRILLDOWN_W_EXPAND) Then
      ' Drill-down grouping: only the current layer's group-by and aggregate columns are shown,
      ' with the layer's features deciding detail rows and which column triggers the drill-down.
      Dim IsDrilldownColumn As Boolean = False
      Dim GroupFeatures As ahLayerFeatures = Metadata.GetLayerFeatures(Layer)
      Dim GroupColumns As ArrayList = Metadata.GetXGroupByColumns(Layer)

      'Define group by columns
      For Each OrderCol In GroupColumns
        For Each Column In Columns
          If Column.Column Is OrderCol Then
            ' A group column is the drill-down column when the layer enables column drill-down on
            ' grouped columns and the configured ID equals this column's key.
            If GroupFeatures.ColumnDrillDownGrouped AndAlso GroupFeatures.ColumnDrillDownColumnID = OrderCol.ColumnKey Then
              IsDrilldownColumn = True
            Else
              IsDrilldownColumn = False
            End If
            DefineDisplayColumn(DBInfo, ReportType, Layer, Column, ColumnCnt, HasFirstSortColumn, UseNoBreakSpace, False, DBTableElem, IsMobile, IsDrilldownColumn, False)

            Dim DetailHeaderCol As XmlElement = xmlDoc.CreateElement("Column")
            ColCount = ColCount + 1
            DetailHeaderCol.SetAttribute("ID", "c" & ColCount.ToString())
            SummaryRowElem.AppendChild(DetailHeaderCol)
            If Column.Summary.Count > 0 Then
              AggregateDisplayed = True
              AddSummaries(Column, DBTableElem, DetailHeaderCol, ColCount, "")
              If Me.Metadata.SummaryRowLocationBottom = True Then
                DetailHeaderCol.SetAttribute("Class", "summaryRow AlignRight")
              Else
                DetailHeaderCol.SetAttribute("Class", "summaryRowTop AlignRight")
              End If
            Else
              LabelNode = xmlDoc.CreateElement("Label")
              DetailHeaderCol.AppendChild(LabelNode)
            End If
            Exit For
          End If
        Next
      Next

      'Define aggregate columns
      Dim AggregateColumns As ArrayList = Metadata.GetXAggregatedColumns(Layer)
      Dim Aggregate As AggregateColumn
      For Each Aggregate In AggregateColumns
        For Each Column In Columns
          If Column.Column Is Aggregate.DataColumn Then

            ' Aggregate columns are matched to the drill-down setting by their column alias rather
            ' than by column key.
            If GroupFeatures.ColumnDrillDownAggregate AndAlso GroupFeatures.ColumnDrillDownColumnID = Aggregate.ColumnAlias Then
              IsDrilldownColumn = True
            Else
              IsDrilldownColumn = False
            End If
            DefineAggregateDisplayColumn(ReportType, Layer, Column, Aggregate, ColumnCnt, HasFirstSortColumn, UseNoBreakSpace, IsMobile, IsDrilldownColumn)
            AggregateDisplayed = AggregateDisplayed Or Column.Summary.Count > 0
            Dim DetailHeaderCol As XmlElement = xmlDoc.CreateElement("Column")
            ColCount = ColCount + 1
            DetailHeaderCol.SetAttribute("ID", "c" & ColCount.ToString())
            SummaryRowElem.AppendChild(DetailHeaderCol)

            If Column.Summary.Count > 0 Then
              AggregateDisplayed = True
              AddSummaries(Column, DBTableElem, DetailHeaderCol, ColCount, Aggregate.ColumnAlias)
              If Me.Metadata.SummaryRowLocationBottom = True Then
                DetailHeaderCol.SetAttribute("Class", "summaryRow AlignRight")
              Else
                DetailHeaderCol.SetAttribute("Class", "summaryRowTop AlignRight")
              End If
            Else
              LabelNode = xmlDoc.CreateElement("Label")
              DetailHeaderCol.AppendChild(LabelNode)
            End If

            Exit For
          End If
        Next
      Next

      'Define non-group by columns
      If (Not GroupFeatures.NoDetailRows) And (Not (GroupFeatures.ColumnDrillDownGrouped Or GroupFeatures.ColumnDrillDownAggregate)) Then
        Dim DefinitionTable As XmlNode = xmlDoc.SelectSingleNode("//*/DataTable[@ahFeature='ahDataTable']")
        If IsNothing(DefinitionTable) Then
          Throw New Exception("The DataTable element was not found in Definition xml.")
        Else
          If Not String.IsNullOrEmpty(GroupFeatures.DrillDownColumnHeader) Then
            Dim groupColHeader As XmlNode = DefinitionTable.SelectSingleNode("DataTableColumn[@ID='ahGroupColumn']")
            If Not IsNothing(groupColHeader) Then
              groupColHeader.Attributes("Header").Value = GroupFeatures.DrillDownColumnHeader
            End If
          End If
          If Not String.IsNullOrEmpty(GroupFeatures.DrillDownRowSuffix) Then
            Dim groupColCnt As XmlNode = DefinitionTable.SelectSingleNode("DataTableColumn[@ID='ahGroupColumn']/Label[@ID='colGroupCnt']")
            If Not IsNothing(groupColCnt) Then
              Dim groupCntLabel As String = ""
              Dim caption As String = groupColCnt.Attributes("Caption").Value
              ' 17 is the length of "@data.ahgroupcnt~", so the token is kept in its original
              ' casing. If the caption lacks the token, the new caption is just a space and the
              ' suffix.
              If caption.ToLower(CultureInfo.InvariantCulture).Contains("@data.ahgroupcnt~") Then
                groupCntLabel = caption.Substring(caption.ToLower(CultureInfo.InvariantCulture).IndexOf("@data.ahgroupcnt~"), 17)
              End If
              groupColCnt.Attributes("Caption").Value = groupCntLabel & " " & GroupFeatures.DrillDownRowSuffix
            End If
          End If
        End If
      End If

      ' Without detail rows the whole group detail is removed. With column-level drill-down
      ' RemoveGroupDetail gets False instead.
      If GroupFeatures.NoDetailRows Then
        Me.RemoveGroupDetail(True)
      ElseIf GroupFeatures.ColumnDrillDownGrouped Or GroupFeatures.ColumnDrillDownAggregate Then
        Me.RemoveGroupDetail(False)
      Else
        ' One extra summary-row cell is added after the shown columns; it stays empty unless
        ' IncludeSummaryRow fills it with the row count.
        If AggregateDisplayed Or GroupFeatures.IncludeSummaryRow Or GroupFeatures.NoDrillDown Then
          If GroupFeatures.NoDrillDown Then
            RemoveGroupDetailAction()
          End If

          Dim DetailHeaderCol As XmlElement = xmlDoc.CreateElement("Column")
          ColCount = ColCount + 1
          DetailHeaderCol.SetAttribute("ID", "c" & ColCount.ToString())
          SummaryRowElem.AppendChild(DetailHeaderCol)

          If GroupFeatures.IncludeSummaryRow Then
            AggregateDisplayed = True
            Dim DetailRowReportElem As XmlElement = xmlDoc.CreateElement("Rows")
            DetailRowReportElem.SetAttribute("Width", "100")
            DetailRowReportElem.SetAttribute("WidthScale", "%")
            DetailHeaderCol.AppendChild(DetailRowReportElem)

            Dim displayColumnAlias As String
            'Add Aggregate Column
            Dim aggCol As XmlElement = DBTableElem.OwnerDocument.CreateElement("AggregateColumn")
            ' Summing the per-group count column yields the total number of detail rows for the
            ' summary cell.
            aggCol.SetAttribute("AggregateColumn", "AHGROUPCNT")
            aggCol.SetAttribute("AggregateFunction", "SUM")
            aggCol.SetAttribute("DataType", "Number")
            displayColumnAlias = "smryDetail" & Metadata.ActiveContentIndex.ToString()
            aggCol.SetAttribute("ID", displayColumnAlias)

            DBTableElem.AppendChild(aggCol)

            Dim RowElem As XmlElement = DetailRowReportElem.OwnerDocument.CreateElement("Row")
            RowElem.SetAttribute("Class", "summaryRow")
            DetailRowReportElem.AppendChild(RowElem)
            Dim ColElem As XmlElement = DetailRowReportElem.OwnerDocument.CreateElement("Column")
            RowElem.AppendChild(ColElem)

            If Not GroupFeatures.SummaryRowCaption.Trim() = String.Empty Then
              LabelNode = DetailRowReportElem.OwnerDocument.CreateElement("Label")
              LabelNode.SetAttribute("Caption", GroupFeatures.SummaryRowCaption & " ")
              ColElem.AppendChild(LabelNode)
            End If

            LabelNode = DetailRowReportElem.OwnerDocument.CreateElement("Label")
            If String.IsNullOrEmpty(GroupFeatures.DrillDownRowSuffix) Then
              ' With content index 1 the caption becomes "@Data.smryDetail1~ Rows", which reads
              ' the aggregate column added above.
              LabelNode.SetAttribute("Caption", "@Data." & displayColumnAlias & "~" & " Rows")
            Else
              LabelNode.SetAttribute("Caption", "@Data." & displayColumnAlias & "~" & " " & GroupFeatures.DrillDownRowSuffix)
            End If
            LabelNode.SetAttribute("Format", "General Number")
            ColElem.AppendChild(LabelNode)
          End If
        End If
      End If
    Else

      ' Any other report gets one column per display column, each with its own summary-row cell.
      For Each Column In Columns
        If ShouldColumnBeAddedToDataTable(Column, ReportType, Layer) Then
          DefineDisplayColumn(DBInfo, ReportType, Layer, Column, ColumnCnt, HasFirstSortColumn, UseNoBreakSpace, False, DBTableElem, IsMobile, False, False)

          Dim DetailHeaderCol As XmlElement = xmlDoc.CreateElement("Column")
          ColCount = ColCount + 1
          DetailHeaderCol.SetAttribute("ID", "c" & ColCount.ToString())
          SummaryRowElem.AppendChild(DetailHeaderCol)

          If Column.Summary.Count > 0 Then
            AggregateDisplayed = True
            AddSummaries(Column, DBTableElem, DetailHeaderCol, ColCount, "")
            If Me.Metadata.SummaryRowLocationBottom = True Then
              DetailHeaderCol.SetAttribute("Class", "summaryRow AlignRight")
            Else
              DetailHeaderCol.SetAttribute("Class", "summaryRowTop AlignRight")
            End If
          Else
            LabelNode = xmlDoc.CreateElement("Label")
            DetailHeaderCol.AppendChild(LabelNode)
          End If
        End If
      Next
    End If

    ' RemoveGroupDetail(True) is applied to every non-grouped report, whichever branch ran above.
    If Not (ReportType = ReportType.GROUPED_REPORT) And Not (ReportType = ReportType.GROUPED_SUB_REPORT) Then
      ' Only a grouped report can have a group header row.
      Me.RemoveGroupDetail(True)
    End If

    Dim DataTable As XmlElement 'Holds the datatable
    Dim SummaryDivision As XmlElement
    Dim MaxRowDivision As XmlElement
    Dim NoRowsDivision As XmlElement
    Dim RecordCount As XmlElement
    Dim DataSectionDivision As XmlElement

    ' Exactly one paging feature survives for interactive, numbered or append paging, and both are
    ' removed for any other style. A location outside the three listed leaves the template's
    ' Location unchanged.
    Select Case tbPagingStyle
      Case BaseReportContent.PagingStyle.PS_INTERACTIVE
        subSetFeatureAttribute(xmlDoc, "InteractivePaging", "PageRowCount", InteractiveRows.ToString())
        Select Case tbPagingLoc
          Case BaseReportContent.PagingLocation.PL_TOP
            subSetFeatureAttribute(xmlDoc, "InteractivePaging", "Location", "Top")
          Case BaseReportContent.PagingLocation.PL_BOTTOM
            subSetFeatureAttribute(xmlDoc, "InteractivePaging", "Location", "Bottom")
          Case BaseReportContent.PagingLocation.PL_BOTH
            subSetFeatureAttribute(xmlDoc, "InteractivePaging", "Location", "Both")
        End Select
        subRemoveFeature(xmlDoc, "AppendPaging")
      Case BaseReportContent.PagingStyle.PS_NUMBEREDLIST
        subSetFeatureAttribute(xmlDoc, "InteractivePaging", "PageRowCount", InteractiveRows.ToString())
        subSetFeatureAttribute(xmlDoc, "InteractivePaging", "ShowPageNumber", "Numbered")
        Select Case tbPagingLoc
          Case BaseReportContent.PagingLocation.PL_TOP
            subSetFeatureAttribute(xmlDoc, "InteractivePaging", "Location", "Top")
          Case BaseReportContent.PagingLocation.PL_BOTTOM
            subSetFeatureAttribute(xmlDoc, "InteractivePaging", "Location", "Bottom")
          Case BaseReportContent.PagingLocation.PL_BOTH
            subSetFeatureAttribute(xmlDoc, "InteractivePaging", "Location", "Both")
        End Select
        subRemoveFeature(xmlDoc, "AppendPaging")
      Case BaseReportContent.PagingStyle.PS_APPEND
        subSetFeatureAttribute(xmlDoc, "AppendPaging", "PageRowCount", InteractiveRows.ToString())
        subRemoveFeature(xmlDoc, "InteractivePaging")
      Case Else
        subRemoveFeature(xmlDoc, "InteractivePaging")
        subRemoveFeature(xmlDoc, "AppendPaging")
    End Select

    If Not Me.Metadata.ShowRowNumber Then
      subRemoveFeature(xmlDoc, "ahRowNum")
    Else
      If Not IsNothing(DBTableElem) Then
        ' Removing and re-appending moves the row-number sequence column to the end of the data
        ' layer, after every element added above.
        Dim rowNumColumn As XmlNode = DBTableElem.SelectSingleNode("SequenceColumn[@ahFeature='ahRowNum']")
        If Not IsNothing(rowNumColumn) Then
          DBTableElem.RemoveChild(rowNumColumn)
          DBTableElem.AppendChild(rowNumColumn)
        End If
      End If
    End If

    ' Layout uses the column count, sort and no-break-space values carried through each
    ' DefineDisplayColumn call, plus the table width settings.
    SetDataTableLayout(UseNoBreakSpace, HasFirstSortColumn, ColumnCnt, ReportType = ReportType.GROUPED_REPORT Or ReportType = ReportType.GROUPED_SUB_REPORT, Me.Metadata.TableWidth, Me.Metadata.TableWidthScale)

    ' The table is found by its template ID before it is renamed with the content index further
    ' down; after that rename this lookup would no longer match.
    DataTable = DirectCast(xmlDoc.SelectSingleNode("//*/DataTable[@ID='ahDataTable']"), XmlElement)

    If (IsMobile) Then
      DataTable.SetAttribute("Width", "100")
      DataTable.SetAttribute("WidthScale", "%")
    End If

    ' At the bottom the new group row goes after the summary row with the same filter, else before
    ' the first group summary row, else at the end. At the top it is simply appended.
    If GroupHeaderFound AndAlso Metadata.HasGroupedColumns Then
      If Metadata.SummaryRowLocationBottom = True Then
        Dim CurrentGroupSummary As XmlElement = DataTable.SelectSingleNode("//*/GroupSummaryRow[@GroupFilterID='" & GroupSummaryNode.GetAttribute("GroupFilterID") & "']")
        If Not IsNothing(CurrentGroupSummary) Then
          DataTable.InsertAfter(GroupSummaryNode, CurrentGroupSummary)
        Else
          Dim TopGroupSummary As XmlNode = DataTable.SelectSingleNode("//*/GroupSummaryRow")
          If Not IsNothing(TopGroupSummary) Then
            DataTable.InsertBefore(GroupSummaryNode, TopGroupSummary)
          Else
            DataTable.AppendChild(GroupSummaryNode)
          End If
        End If
      Else
        DataTable.AppendChild(GroupSummaryNode)
      End If
    End If

    ' The summary row is attached only if at least one column produced a summary or the drill-down
    ' count row was added.
    If AggregateDisplayed Then
      DataTable.AppendChild(SummaryRowElem)
    End If

    ' Add Summary divisions.
    SummaryDivision = xmlDoc.SelectSingleNode("//*/Division[@ID='divSummary']")
    MaxRowDivision = xmlDoc.SelectSingleNode("//*/Division[@ID='divIfMaxValue']")
    NoRowsDivision = xmlDoc.SelectSingleNode("//*/Division[@ID='divIfNoRows']")
    RecordCount = xmlDoc.SelectSingleNode("//*/Label[@ahFeature='ahRecordCount']")

    ' Need to change the ID to bind the datatable with it's corresponding query.
    DataTable.SetAttribute("ID", "ahDataTable" & Metadata.ActiveContentIndex)

    ' Conditions are pointed at this table's session row count, e.g. with index 3
    ' "@Session.id-RowCnt~" becomes "@Session.ahDataTable3-RowCnt~".
    If Not IsNothing(MaxRowDivision) Then
      Dim MaxRowDivisionCondition As String = MaxRowDivision.GetAttribute("Condition")
      MaxRowDivision.SetAttribute("Condition", MaxRowDivisionCondition.Replace("@Session.id-RowCnt~", "@Session.ahDataTable" & Metadata.ActiveContentIndex & "-RowCnt~"))
    End If

    If Not IsNothing(NoRowsDivision) Then
      Dim NoRowsDivisionCondition As String = NoRowsDivision.GetAttribute("Condition")
      NoRowsDivision.SetAttribute("Condition", NoRowsDivisionCondition.Replace("@Session.id-RowCnt~", "@Session.ahDataTable" & Metadata.ActiveContentIndex & "-RowCnt~"))
    End If

    ' The elements built so far belong to xmlDoc, so each one is imported into xmlRpt before being
    ' appended here.
    DataSectionDivision = DirectCast(xmlRpt.DocumentElement.SelectSingleNode("//*/Division[@ID='DataSection']"), XmlElement)
    If ReportType = ReportType.GROUPED_REPORT AndAlso Me.Metadata.ShowExpandCollapse Then
      Dim GroupActionOptionsElem As XmlElement = GetExpandCollapseAllOption(xmlDoc)
      DataSectionDivision.AppendChild(xmlRpt.ImportNode(GroupActionOptionsElem, True))
    End If

    ' A title is added for top-level tables only; sub-reports of either kind never get one.
    If Me.Metadata.TableTitle <> "" And Not ReportType = ReportType.GROUPED_SUB_REPORT And Not ReportType = ReportType.SUB_REPORT Then
      DefineContentTitle(Me.Metadata.TableTitle, "", DataSectionDivision)
    End If

    ' The order within DataSection is: the table, the summary division, the optional max-row and
    ' no-rows divisions, then a line break.
    DataSectionDivision.AppendChild(xmlRpt.ImportNode(DataTable, True))
    DataSectionDivision.AppendChild(xmlRpt.ImportNode(SummaryDivision, True))
    If Not IsNothing(MaxRowDivision) Then
      DataSectionDivision.AppendChild(xmlRpt.ImportNode(MaxRowDivision, True))
    End If
    If Not IsNothing(NoRowsDivision) Then
      DataSectionDivision.AppendChild(xmlRpt.ImportNode(NoRowsDivision, True))
    End If
    DataSectionDivision.AppendChild(xmlRpt.CreateElement("LineBreak"))


    ' Add the record count to the report
    If Me.Metadata.ShowRecordCount Then
      If ReportType = ReportType.SUB_REPORT Or ReportType = ReportType.GROUPED_SUB_REPORT Then
        RecordCount.SetAttribute("Caption", Me.Metadata.RecCntMsg.Replace(" @Session.ahDataTable ", "@Session.ahDataTable" & Metadata.ActiveContentIndex & "_@Request.ahGroupByValue~-RowCnt~ "))
      Else
        RecordCount.SetAttribute("Caption", Me.Metadata.RecCntMsg.Replace(" @Session.ahDataTable ", "@Session.ahDataTable" & Metadata.ActiveContentIndex & "-RowCnt~ "))
      End If
      RecordCount.SetAttribute("Class", Me.Metadata.RecCntCls)
      RecordCount.SetAttribute("ID", "lblRecordCount" & Metadata.ActiveContentIndex)
      DataSectionDivision.AppendChild(xmlRpt.ImportNode(RecordCount, True))
      DataSectionDivision.AppendChild(xmlRpt.CreateElement("LineBreak"))
    End If

    'add size settings to table
    If Me.Metadata.TableWidth > 0 Then
      ' Width is applied to the report's centered Rows element only when a positive table width is
      ' set and that element exists.
      Dim reportRoot As XmlElement = DirectCast(xmlRpt.DocumentElement.SelectSingleNode("//*/Division[@ID='Report']/Rows[@Class='tblCenter']"), XmlElement)
      If Not IsNothing(reportRoot) Then
        reportRoot.SetAttribute("Width", Me.Metadata.TableWidth.ToString())
        reportRoot.SetAttribute("WidthScale", Me.Metadata.TableWidthScale)
      End If
    End If
  End Sub



End Class
