' Keeps a report content item's column bookkeeping in step with its chart, IDV, crosstab, heatmap
' or table layout. MarkUsedColumns and RemoveColumn branch on myContentType to flag as Used, or
' detach, the data-source columns each layout refers to. For tables they also walk the per-layer
' lists in mySQLXGroupColumns and mySQLXAggregateColumns, which run in parallel and are indexed by
' layer number minus one. The link methods read link metadata from an ahMetadata, build LinkParam
' lists and flag extra source columns as Used, returning those newly needed. The grouping methods
' describe layers and list candidate columns, reading the session values ahActiveLayer,
' ahGroupedColumns and ahAggregateColumns when they are set.
Imports System.Web

Partial Public Class BaseReportContent

    ''' <summary>
    ''' indicate the source columns used in calculated columns and calculated filters, summaries, so that the report will already be set up with the right columns/
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub MarkUsedColumns()
        'mark all columns used in all definitions (all in ngExpressions)

        'loop thru, marking the appropriate columns
        'assume , at first, left = right for calculated columns
        With Me
            ' Each content type refers to source columns through different properties, so only the
            ' current layout's columns get Used set; the deprecated chart types, labels, headers
            ' and exports mark nothing.
            Select Case .myContentType
                Case ahUtility.ContentType.CT_Chart
                    'use all
                    Dim oChart As ngChart = Me.myChart
                    With oChart
                        ' The crosstab column counts only when UseCrosstab is on, so a chart that
                        ' still holds a crosstab column with UseCrosstab off leaves that column
                        ' unmarked.
                        If .UseCrosstab AndAlso Not IsNothing(.CrosstabColumn) Then
                            .CrosstabColumn.Used = True
                        End If
                        If Not IsNothing(.DataColumn) Then
                            .DataColumn.Used = True
                        End If
                        If Not IsNothing(.LabelColumn) Then
                            .LabelColumn.Used = True
                        End If
                        ' The extra layer column is marked only for the Bar, Line, Area and Spline
                        ' groups and only with ShowExtraLayer set; for any other group it stays
                        ' unmarked even if assigned.
                        If .ChartTypeGroup = "Bar" Or
                            .ChartTypeGroup = "Line" Or
                            .ChartTypeGroup = "Area" Or
                            .ChartTypeGroup = "Spline" Then
                            If .ShowExtraLayer AndAlso Not IsNothing(.ExtraLayerDataColumn) Then
                                .ExtraLayerDataColumn.Used = True
                            End If
                        End If
                        If .ChartTypeGroup = "Scatter" Then
                            If Not IsNothing(.ChartSymbolSizeColumn) Then
                                .ChartSymbolSizeColumn.Used = True
                            End If
                        End If
                    End With
                ' Unlike CT_Chart, IDV marks the crosstab column whenever it is set, with no
                ' UseCrosstab check, and ignores the extra layer and symbol size columns.
                Case ahUtility.ContentType.CT_IDV
                    Dim oChart As ngChart = Me.myChart
                    With oChart
                        If Not IsNothing(.CrosstabColumn) Then
                            .CrosstabColumn.Used = True
                        End If
                        If Not IsNothing(.DataColumn) Then
                            .DataColumn.Used = True
                        End If
                        If Not IsNothing(.LabelColumn) Then
                            .LabelColumn.Used = True
                        End If
                    End With

                Case ahUtility.ContentType.CT_Crosstab
                    Dim oCrosstab As ngCrosstab = Me.myCrosstab
                    With oCrosstab
                        If Not IsNothing(.CrosstabColumn) Then
                            .CrosstabColumn.Used = True
                        End If
                        ' Label and value entries are dereferenced without a Nothing check, so
                        ' every entry must hold a column; RemoveColumn keeps this true by dropping
                        ' any entry whose column it clears.
                        For Each cLabel As ngCrosstabLabelColumn In Me.myCrosstab.LabelColumns
                            cLabel.LabelColumn.Used = True
                        Next
                        For Each cValue As ngCrosstabValueColumn In Me.myCrosstab.ValueColumns
                            cValue.ValueColumn.Used = True
                        Next
                    End With
                Case ahUtility.ContentType.CT_HeatMap
                    Dim oMap As Heatmap = Me.myHeatmap
                    With oMap
                        If Not IsNothing(.ColorColumn) Then
                            .ColorColumn.Used = True
                        End If
                        If Not IsNothing(.SizeColumn) Then
                            .SizeColumn.Used = True
                        End If
                        If Not IsNothing(.LabelColumn) Then
                            .LabelColumn.Used = True
                        End If
                    End With
                Case ahUtility.ContentType.CT_Table
                    Dim ocol As TableColumn
                    For Each ocol In myTableColumns
                        'calculated sql Column
                        If ocol.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
                            myDataStructure.MarkUsedColumnsFromDefinition(ocol.Definition)
                        Else
                            ocol.Column.Used = True
                        End If
                        'mark the columns in the appearance
                        Dim oCon As ngConditionalClass
                        ' Appearance conditions test a column and may compare it against other
                        ' data columns, so those columns must be selected too; values of any other
                        ' ValueType need no column.
                        For Each oCon In ocol.Appearance
                            oCon.Condition.Column.Used = True
                            Dim oval As ngParamValue
                            For Each oval In oCon.Condition.Values
                                If oval.ValueType = E_ValueType.EVT_DataColumn Then
                                    oval.Column.Used = True
                                End If
                            Next
                        Next
                        'mark the columns in every summary
                        Dim oSum As ahSummary
                        For Each oSum In ocol.Summary
                            ' Only calculation summaries refer to columns through a definition;
                            ' summaries with other aggregations add nothing here.
                            If oSum.Aggregation = AggregateColumn.SQLAggregation.Calculation Then
                                myDataStructure.MarkUsedColumnsFromDefinition(oSum.AggregationDefinition)
                            End If
                        Next
                    Next

                    'layer columns
                    Dim ssID As String
                    ' Layers run from last to first, and j - 1 is used because the lists are
                    ' zero-based while layers are numbered from 1. With two layers, the aggregate
                    ' and group columns of layer 2 are flagged, then those of layer 1.
                    For j As Integer = mySQLXGroupColumns.Count To 1 Step -1
                        Dim bTest As Boolean = False
                        'add all group columns for this layer and order so group columns are at the end
                        Dim alDelete As ArrayList = CType(mySQLXAggregateColumns(j - 1), ArrayList)
                        Dim oAgg As AggregateColumn
                        For Each oAgg In alDelete
                            oAgg.DataColumn.Used = True
                        Next
                        alDelete = CType(mySQLXGroupColumns(j - 1), ArrayList)
                        For Each ssID In alDelete
                            ' The lookup result is used directly, so every stored group key must
                            ' resolve to a column.
                            myDataStructure.GetColumnByKey(ssID).Used = True
                        Next
                    Next
                Case ahUtility.ContentType.CT_BarChart_Deprecated, ahUtility.ContentType.CT_LineChart_Deprecated, ahUtility.ContentType.CT_ScatterChart_Deprecated
                Case ahUtility.ContentType.CT_Label
                Case ahUtility.ContentType.CT_Header
                Case ahUtility.ContentType.CT_Exports
            End Select
        End With
    End Sub

    ''' <summary>
    ''' removes all references to a given column in columns, filters, summaries, groups, joins. May or may not free it. Does not remove the join itself. 
    ''' </summary>
    Friend Sub RemoveColumn(ByRef oc As AHDataSourceColumn)
        ' References are matched by object identity (Is), not by key, so only this exact
        ' AHDataSourceColumn instance is detached.
        Select Case Me.myContentType
            Case ahUtility.ContentType.CT_Chart, ahUtility.ContentType.CT_IDV
                With Me.myChart
                    If .CrosstabColumn Is oc Then .CrosstabColumn = Nothing
                    If .DataColumn Is oc Then .DataColumn = Nothing
                    If .LabelColumn Is oc Then .LabelColumn = Nothing
                    If .ChartSymbolSizeColumn Is oc Then .ChartSymbolSizeColumn = Nothing
                    ' Without its column the extra layer cannot be drawn, so ShowExtraLayer is
                    ' switched off along with it.
                    If .ExtraLayerDataColumn Is oc Then
                        .ExtraLayerDataColumn = Nothing
                        .ShowExtraLayer = False
                    End If
                End With
            Case ahUtility.ContentType.CT_Crosstab
                With Me.myCrosstab
                    If .CrosstabColumn Is oc Then .CrosstabColumn = Nothing
                    ' Matches are collected first and removed after the loop, so LabelColumns and
                    ' ValueColumns are not changed while their For Each is running.
                    Dim alDel As New ArrayList
                    'remove from grouping 
                    For Each cLabel As ngCrosstabLabelColumn In Me.myCrosstab.LabelColumns
                        If cLabel.LabelColumn Is oc Then
                            cLabel.LabelColumn = Nothing
                            alDel.Add(cLabel)
                        End If
                    Next
                    For Each cLabel As ngCrosstabLabelColumn In alDel
                        Me.myCrosstab.LabelColumns.Remove(cLabel)
                    Next
                    ' The same holding list is emptied and reused for the value columns.
                    alDel.Clear()
                    For Each cValue As ngCrosstabValueColumn In Me.myCrosstab.ValueColumns
                        If cValue.ValueColumn Is oc Then
                            cValue.ValueColumn = Nothing
                            alDel.Add(cValue)
                        End If
                    Next cValue
                    For Each cValue As ngCrosstabValueColumn In alDel
                        Me.myCrosstab.ValueColumns.Remove(cValue)
                    Next
                End With
            Case ahUtility.ContentType.CT_HeatMap
                With Me.myHeatmap
                    If .ColorColumn Is oc Then .ColorColumn = Nothing
                    If .SizeColumn Is oc Then .SizeColumn = Nothing
                    If .LabelColumn Is oc Then .LabelColumn = Nothing
                End With
            Case ahUtility.ContentType.CT_Table
                Dim j, i As Integer
                ' Table columns are walked backwards so removing the current one does not shift
                ' entries still to be visited; Continue For skips the appearance check for a
                ' column that was just removed. Only oCol.Column is compared, so calculated
                ' definitions and summaries are left as they are.
                For j = myTableColumns.Count - 1 To 0 Step -1
                    Dim oCol As TableColumn = CType(myTableColumns(j), TableColumn)
                    If oCol.Column Is oc Then myTableColumns.Remove(oCol) : Continue For

                    For i = oCol.Appearance.Count - 1 To 0 Step -1
                        Dim ocond As ngConditionalClass = CType(oCol.Appearance(i), ngConditionalClass)
                        If ocond.Condition.Column Is oc Then
                            oCol.Appearance.Remove(ocond)
                        End If
                    Next
                Next
                ' Each group key is resolved to its column before comparing; ArrayList.Remove
                ' drops the first equal key string.
                For i = mySQLXGroupColumns.Count To 1 Step -1
                    Dim alGroup As ArrayList = CType(mySQLXGroupColumns(i - 1), ArrayList)
                    For j = alGroup.Count - 1 To 0 Step -1
                        Dim sKey As String = CStr(alGroup(j))
                        If myDataStructure.GetColumnByKey(sKey) Is oc Then
                            alGroup.Remove(sKey)
                        End If
                    Next j
                    ' When a layer loses its last group key, the whole layer goes to RemoveLayer
                    ' with its 1-based number. Otherwise only that layer's aggregates on oc are
                    ' removed. For example, if layer 2 groups only on oc, it ends with zero keys
                    ' and RemoveLayer(2) is called.
                    If alGroup.Count = 0 Then
                        'there are no group columns left, so remove whole layer
                        'assume:
                        '1) only group columns can be removed
                        RemoveLayer(i)
                    Else
                        alGroup = CType(mySQLXAggregateColumns(i - 1), ArrayList)
                        For j = alGroup.Count - 1 To 0 Step -1
                            Dim oAgg As AggregateColumn = CType(alGroup(j), AggregateColumn)
                            If oAgg.DataColumn Is oc Then
                                alGroup.Remove(oAgg)
                            End If
                        Next j
                    End If
                Next
        End Select
    End Sub

    'returns the linkcolumns for a given object
    Friend Function GetLinkSelectColumns(ByRef DBInfo As ahMetadata) As ArrayList
        ' Rebuilds the link parameters of every linked table column and returns the source columns
        ' that were not yet Used. When ParameterSourceType is 0, ParameterSource is read as a
        ' column ID within the linked column's parent object. Otherwise its text becomes the
        ' literal parameter value.
        Dim alSelect As ArrayList = New ArrayList
        Dim alLinkColumns As ArrayList = New ArrayList
        Dim sTableDatabase As String = String.Empty
        Dim oColumn As TableColumn, oDSColumn As AHDataSourceColumn
        Dim iCID As Integer, drRow As DataRow, dtLink As DataTable
        With Me
            Dim j As Integer = -1, oLink As LinkParam
            For Each oColumn In .myTableColumns
                ' LinkParams is cleared for every column, linked or not, so a column that is no
                ' longer linked keeps no parameters from an earlier call.
                oColumn.LinkParams.Clear()
                If oColumn.IsLinked Then
                    dtLink = DBInfo.GetLinkInfo(oColumn.Column.ColumnID)
                    For Each drRow In dtLink.Rows
                        oLink = New LinkParam
                        oLink.Name = drRow("ParameterName").ToString
                        If CInt(drRow("ParameterSourceType")) = 0 Then
                            iCID = CInt(drRow("ParameterSource"))
                            oDSColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(oColumn.Column.ParentObject.ObjectKey, iCID)
                            ' Only columns not already Used are flagged and returned, so each is
                            ' returned at most once. A repeat call returns an empty list once all
                            ' have been marked.
                            If Not oDSColumn.Used Then
                                oDSColumn.Used = True
                                alSelect.Add(oDSColumn)
                            End If
                            ' The value puts the column's UniqueColumnAlias between the @Data.
                            ' prefix and a ~ terminator, so it follows the alias the column is
                            ' selected under.
                            oLink.Value = "@Data." & oDSColumn.UniqueColumnAlias & "~"
                            oLink.ColumnKey = oDSColumn.ColumnKey
                        Else
                            oLink.Value = drRow("ParameterSource").ToString
                        End If
                        oColumn.LinkParams.Add(oLink)
                    Next
                    ' LinkFrame comes from the FrameID in the linked column's own metadata row,
                    ' not from the parameter rows.
                    drRow = DBInfo.GetColumn(oColumn.Column.ColumnID)
                    oColumn.LinkFrame = drRow.Item("FrameID").ToString
                End If
            Next oColumn
        End With
        Return alSelect
    End Function

    Friend Function GetCrosstabLinkSelectColumns(ByRef DBInfo As ahMetadata) As ArrayList
        Dim alSelect As ArrayList = New ArrayList
        Dim alLinkColumns As ArrayList = New ArrayList
        Dim drRow As DataRow, iCID As Integer
        Dim oLink As LinkParam, oDSColumn As AHDataSourceColumn
        With Me
            ' Only the last label column in LabelColumns gets its link parameters rebuilt; an
            ' empty LabelColumns list returns an empty result.
            If .myCrosstab.LabelColumns.Count > 0 Then
                Dim oColumn As ngCrosstabLabelColumn = CType(.myCrosstab.LabelColumns(.myCrosstab.LabelColumns.Count - 1), ngCrosstabLabelColumn)
                Dim j As Integer = -1, dtLink As DataTable
                oColumn.LinkParams.Clear()
                If oColumn.IsLinked Then
                    dtLink = DBInfo.GetLinkInfo(oColumn.LabelColumn.ColumnID)
                    For Each drRow In dtLink.Rows
                        oLink = New LinkParam
                        oLink.Name = drRow("ParameterName").ToString
                        If CInt(drRow("ParameterSourceType")) = 0 Then
                            iCID = CInt(drRow("ParameterSource"))
                            oDSColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(oColumn.LabelColumn.ParentObject.ObjectKey, iCID)
                            If Not oDSColumn.Used Then
                                oDSColumn.Used = True
                                alSelect.Add(oDSColumn)
                            End If
                            oLink.Value = "@Data." & oDSColumn.UniqueColumnAlias & "~"
                            ' Unlike the table version, the LinkParam also keeps the column object
                            ' itself as well as its key.
                            oLink.Column = oDSColumn
                            oLink.ColumnKey = oDSColumn.ColumnKey
                        Else
                            oLink.Value = drRow("ParameterSource").ToString
                        End If
                        oColumn.LinkParams.Add(oLink)
                    Next
                    drRow = DBInfo.GetColumn(oColumn.LabelColumn.ColumnID)
                    oColumn.LinkFrame = drRow.Item("FrameID").ToString
                End If
            End If
        End With
        Return alSelect
    End Function

    Friend Sub GetLinksForChart(ByRef DBInfo As ahMetadata)
        'All objects in the chart must be from the same frame. The linkframe for the chart is that of the 
        'objects in it

        'The link information for the chart is just stored in the ngChart (unlike a table, where the linkinfo for
        'each column is stored in the tablecolumn
        Dim drRow As DataRow
        ' Link metadata is looked up only for a Linked chart. If no metadata row is found,
        ' LinkFrame, LinkURL and alLinkParams are left as they were.
        If Me.myChart.Linked Then
            drRow = DBInfo.GetColumn(Me.myChart.LinkColumnID)
            If Not IsNothing(drRow) Then
                Me.myChart.LinkFrame = drRow("FrameID").ToString
                ' A positive LinkRptID points to another report, named by PhysicalName when that
                ' is non-empty. Otherwise the name is the ahReport prefix plus the ID, so
                ' LinkRptID 42 with an empty PhysicalName gives rdReport=ahReport42. Zero or less
                ' uses the stored LinkURL as is.
                If CInt(drRow("LinkRptID")) > 0 Then
                    If String.IsNullOrEmpty(drRow("PhysicalName").ToString) Then
                        Me.myChart.LinkURL = "rdPage.aspx?rdReport=ahReport" & drRow("LinkRptID").ToString
                    Else
                        Me.myChart.LinkURL = "rdPage.aspx?rdReport=" & drRow("PhysicalName").ToString
                    End If
                Else
                    Me.myChart.LinkURL = drRow("LinkURL").ToString
                End If

                Dim oLink As LinkParam, oDSColumn As AHDataSourceColumn
                ' alLinkParams is replaced with a new list rather than cleared, and it is filled
                ' in the order of the metadata rows.
                Me.myChart.alLinkParams = New ArrayList
                Dim dtLink As DataTable = DBInfo.GetLinkInfo(Me.myChart.LinkColumnID)
                For Each drRow In dtLink.Rows
                    oLink = New LinkParam
                    oLink.Name = drRow("ParameterName").ToString
                    If CInt(drRow("ParameterSourceType")) = 0 Then
                        Dim iCID As Integer = CInt(drRow("ParameterSource"))
                        ' Parameter columns are resolved within the object of the chart's
                        ' LabelColumn, following the single-frame rule stated above. Unlike the
                        ' table methods, they are neither marked Used nor returned, and their
                        ' token uses the @Chart. prefix.
                        oDSColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(myChart.LabelColumn.ParentObject.ObjectKey, iCID)
                        oLink.Value = "@Chart." & oDSColumn.UniqueColumnAlias & "~"
                        oLink.ColumnKey = oDSColumn.ColumnKey
                    Else
                        oLink.Value = drRow("ParameterSource").ToString
                    End If
                    Me.myChart.alLinkParams.Add(oLink)
                Next
            End If
        End If
    End Sub

    Friend Sub GetLinksForHeatmap(ByRef DBInfo As ahMetadata)
        'All objects in the chart must be from the same frame. The linkframe for the chart is that of the 
        'objects in it

        'The link information for the chart is just stored in the ngChart (unlike a table, where the linkinfo for
        'each column is stored in the tablecolumn
        Dim drRow As DataRow
        ' Follows GetLinksForChart step for step, but writes to myHeatmap, resolves parameter
        ' columns through the heatmap's LabelColumn object, and uses the @Heatmap. prefix.
        If Me.myHeatmap.Linked Then
            drRow = DBInfo.GetColumn(Me.myHeatmap.LinkColumnID)
            If Not IsNothing(drRow) Then
                Me.myHeatmap.LinkFrame = drRow("FrameID").ToString
                If CInt(drRow("LinkRptID")) > 0 Then
                    If String.IsNullOrEmpty(drRow("PhysicalName").ToString) Then
                        Me.myHeatmap.LinkURL = "rdPage.aspx?rdReport=ahReport" & drRow("LinkRptID").ToString
                    Else
                        Me.myHeatmap.LinkURL = "rdPage.aspx?rdReport=" & drRow("PhysicalName").ToString
                    End If
                Else
                    Me.myHeatmap.LinkURL = drRow("LinkURL").ToString
                End If

                Dim oLink As LinkParam, oDSColumn As AHDataSourceColumn
                Me.myHeatmap.alLinkParams = New ArrayList
                Dim dtLink As DataTable = DBInfo.GetLinkInfo(Me.myHeatmap.LinkColumnID)
                For Each drRow In dtLink.Rows
                    oLink = New LinkParam
                    oLink.Name = drRow("ParameterName").ToString
                    If CInt(drRow("ParameterSourceType")) = 0 Then
                        Dim iCID As Integer = CInt(drRow("ParameterSource"))
                        oDSColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(myHeatmap.LabelColumn.ParentObject.ObjectKey, iCID)
                        oLink.Value = "@Heatmap." & oDSColumn.UniqueColumnAlias & "~"
                        oLink.ColumnKey = oDSColumn.ColumnKey
                    Else
                        oLink.Value = drRow("ParameterSource").ToString
                    End If
                    Me.myHeatmap.alLinkParams.Add(oLink)
                Next
            End If
        End If
    End Sub

    Friend Function GetGroupDetails() As ArrayList
        'returns a list of groupsData object ( a description of each group in a potential grouping scheme
        Dim alOut As New ArrayList
        Dim i, j As Integer
        Dim alGroup, alAggregate, alSummary As ArrayList
        Dim sGroupedColumns, ssID As String
        Dim oLayer As ahLayerDetail
        Dim oCol As AHDataSourceColumn, oSummary As ahSummary
        Dim lLayerFeature As ahLayerFeatures
        Dim osum As AggregateColumn

        ' Builds one ahLayerDetail per stored layer, numbered from 1. GroupedColumns joins each
        ' group column's QualifiedLabel with a newline after every label. For example, two columns
        ' A and B give A, newline, B, newline, with a trailing newline.
        For j = 1 To mySQLXGroupColumns.Count
            alGroup = CType(mySQLXGroupColumns(j - 1), ArrayList)
            lLayerFeature = CType(myLayerFeatures(j - 1), ahLayerFeatures)

            oLayer = New ahLayerDetail
            sGroupedColumns = ""

            oLayer.Layer = j
            For Each ssID In alGroup
                oCol = myDataStructure.GetColumnByKey(ssID)
                sGroupedColumns = sGroupedColumns & oCol.QualifiedLabel & System.Environment.NewLine
            Next
            oLayer.GroupedColumns = sGroupedColumns

            alAggregate = CType(mySQLXAggregateColumns(j - 1), ArrayList)

            alSummary = New ArrayList

            For Each osum In alAggregate
                oCol = osum.DataColumn
                Dim oAggregateDetail As New ahAggregateDetail
                oAggregateDetail.ColumnLabel = oCol.QualifiedLabel
                ' Aggregation is stored as the enum member's name through ToString, not as its
                ' numeric value.
                oAggregateDetail.Aggregation = osum.Aggregation.ToString
                oAggregateDetail.Label = osum.AggregationLabel
                alSummary.Add(oAggregateDetail)
            Next
            oLayer.AggregateDetails = alSummary
            alOut.Add(oLayer)
        Next
        Return alOut
    End Function

    Friend Function GetGroupLayerCount() As Integer
        Return mySQLXGroupColumns.Count
    End Function

    Friend Function GetXGroupByKeys(ByVal Layer As Integer, Optional ByVal bQualifiedLabel As Boolean = True) As ArrayList
        'returns an arraylist of 'stringlistpair' objects (id = keyix and name = Label)
        'by default, it returns the qualified label. It can also return the columnlabel
        Dim alOut As New ArrayList

        Dim alGroup As ArrayList, alSelect As ArrayList
        Dim sKey As String, oColumn As AHDataSourceColumn

        ' Layers 1 to Count return that layer's group columns. Count + 1 stands for a new layer
        ' and is filled only from the session's ahGroupedColumns. Any other layer number returns
        ' an empty list.
        If Layer <= mySQLXGroupColumns.Count Then
            alGroup = CType(mySQLXGroupColumns(Layer - 1), ArrayList)
            Dim oLayer As Object
            'if the current session has a layer set that is less than the number of layers, and the layernumber equals the
            'group, then get all of the selected columns from the session variable, otherwise get just the group columns
            oLayer = HttpContext.Current.Session("ahActiveLayer")
            ' When the session's ahActiveLayer equals the requested layer, a non-null
            ' ahGroupedColumns list replaces the stored group for that layer.
            If Not IsNothing(oLayer) AndAlso CInt(oLayer.ToString) = Layer Then
                oLayer = HttpContext.Current.Session("ahGroupedColumns")
                If Not IsNothing(oLayer) Then
                    alGroup = CType(oLayer, ArrayList)
                End If
            End If

            For Each sKey In alGroup
                oColumn = myDataStructure.GetColumnByKey(sKey)
                Dim slp As New StringListPair
                slp.ID = oColumn.ColumnKey
                If bQualifiedLabel Then
                    slp.Value = oColumn.QualifiedLabel
                Else
                    slp.Value = oColumn.ColumnLabel
                End If

                alOut.Add(slp)
            Next
        ElseIf Layer = (mySQLXGroupColumns.Count + 1) Then
            'get the last set of selected columns
            Dim oLayer As Object = HttpContext.Current.Session("ahGroupedColumns")
            If Not IsNothing(oLayer) Then
                alSelect = CType(oLayer, ArrayList)

                For Each sKey In alSelect
                    oColumn = myDataStructure.GetColumnByKey(sKey)
                    Dim slp As New StringListPair
                    slp.ID = oColumn.ColumnKey
                    If bQualifiedLabel Then
                        slp.Value = oColumn.QualifiedLabel
                    Else
                        slp.Value = oColumn.ColumnLabel
                    End If

                    alOut.Add(slp)
                Next
            End If
        End If
        Return alOut
    End Function

    Friend Function GetXGroupByColumnAliases() As ArrayList
        Dim alOut As New ArrayList
        Dim alGroup As ArrayList
        Dim sKey As String, oColumn As AHDataSourceColumn
        ' Returns one inner list of UniqueColumnAlias values per layer, in layer order; for
        ' example, groups [a,b] then [c] give [[a,b],[c]].
        For Each alGroup In mySQLXGroupColumns
            Dim alAliases As ArrayList = New ArrayList
            For Each sKey In alGroup
                oColumn = myDataStructure.GetColumnByKey(sKey)
                alAliases.Add(oColumn.UniqueColumnAlias)
            Next
            alOut.Add(alAliases)
        Next
        Return alOut
    End Function

    Friend Function GetCrosstabLayerColumnAliases() As ArrayList
        Dim alOut As New ArrayList
        ' Each crosstab label column becomes its own one-alias layer, so the result has the same
        ' nested shape as GetXGroupByColumnAliases.
        For Each oColumn As ngCrosstabLabelColumn In Me.myCrosstab.LabelColumns
            Dim alAliases As ArrayList = New ArrayList
            alAliases.Add(oColumn.LabelColumn.UniqueColumnAlias)
            alOut.Add(alAliases)
        Next
        Return alOut
    End Function

    Friend Function SelectNongroupedColumns(ByVal Category As ahUtility.DataCategory, ByVal Layer As Integer, _
                                        Optional ByVal bQualifiedLabel As Boolean = True) As ArrayList
        Dim alOut As New ArrayList
        'returns a list of all available columns except anything in the sql,
        'sorts, filters or currently selected data/agg columns of a given layer (and if necessary, the previous group for a layer)

        'in assigning groups/aggregate layers, you cannot assign a column to a group if it has already been grouped earlier (within or in a higher level)
        'ie if you group[SID, year] then aggregate and group by [year], you cannot go back to layer 1 and add [ID] to just that layer (because it would become
        'redundant.

        '[SID] can be added to layer 1 again. [ID] and [year] can be added to layer 2 (and further layers) but not for a step without grouping on 
        'year or ID
        Dim bIsInUse As Boolean = False

        Dim alGroup, alAggregate As ArrayList, sID As String, i As Integer
        Dim alLatestGroup As ArrayList = Nothing
        If Layer <= Me.mySQLXGroupColumns.Count Then
            alAggregate = CType(Me.mySQLXAggregateColumns(Layer - 1), ArrayList)
        End If

        ' alLatestGroup defaults to the group keys of the last stored layer, or stays Nothing when
        ' there are no layers.
        If Me.mySQLXGroupColumns.Count > 0 Then
            alLatestGroup = CType(Me.mySQLXGroupColumns(Me.mySQLXGroupColumns.Count - 1), ArrayList)
        End If

        ' When any active layer is set in session, non-null ahAggregateColumns and
        ' ahGroupedColumns lists replace the stored ones. The session layer number itself is not
        ' compared with Layer here.
        Dim oLayer As Object = HttpContext.Current.Session("ahActiveLayer")
        If Not IsNothing(oLayer) Then
            oLayer = HttpContext.Current.Session("ahAggregateColumns")
            If Not IsNothing(oLayer) Then
                alAggregate = CType(oLayer, ArrayList)
            End If
            oLayer = HttpContext.Current.Session("ahGroupedColumns")
            If Not IsNothing(oLayer) Then
                alLatestGroup = CType(oLayer, ArrayList)
            End If
        End If

        Dim oCol As AHDataSourceColumn
        ' Candidates come from myDataStructure's default member, filtered by Category and by the
        ' SQL_SELECT_COLUMNS Or CT_BASIC definition flags.
        Dim alAll As ArrayList = Me.myDataStructure(False, False, Category, _
                                       AHDataSourceColumn.ColumnDefinitionType.SQL_SELECT_COLUMNS Or _
                                       AHDataSourceColumn.ColumnDefinitionType.CT_BASIC _
                                       , False, True, True)
        For Each oCol In alAll
            '<<rowcheck>> see if it is in the layer's grouped or aggregated columns
            'the loop should start with the current layer because we can add an 
            bIsInUse = False

            ' A column is left out if its key is in a group of any layer before Layer, in the
            ' latest group, or in a group of any layer after Layer; the requested layer's own
            ' stored group is not checked. For groups [SID,year] then [year] and Layer 1 with no
            ' session values, year is excluded by the latest group while SID is still offered.
            For i = 1 To Layer - 1
                If CType(Me.mySQLXGroupColumns(i - 1), ArrayList).IndexOf(oCol.ColumnKey) <> -1 Then
                    bIsInUse = True
                    Exit For
                End If
            Next
            'check the latest group for a new layer (wait until the select statement is written
            If Not bIsInUse And Not IsNothing(alLatestGroup) Then
                If alLatestGroup.IndexOf(oCol.ColumnKey) <> -1 Then
                    bIsInUse = True
                End If
            End If
            If Not bIsInUse Then
                'check subsequent layers
                For i = Layer + 1 To Me.mySQLXGroupColumns.Count
                    If CType(Me.mySQLXGroupColumns(i - 1), ArrayList).IndexOf(oCol.ColumnKey) <> -1 Then
                        bIsInUse = True
                        Exit For
                    End If
                Next
            End If

            If Not bIsInUse Then
                Dim slp As New StringListPair
                slp.ID = oCol.ColumnKey
                ' Each remaining column is returned as a StringListPair of its key and either its
                ' qualified label or its plain column label, in the order myDataStructure supplied
                ' them.
                If bQualifiedLabel Then
                    slp.Value = oCol.QualifiedLabel
                Else
                    slp.Value = oCol.ColumnLabel
                End If
                alOut.Add(slp)
            End If
        Next
        Return alOut
    End Function

End Class
