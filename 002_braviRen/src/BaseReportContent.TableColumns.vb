' Keeps the report content's ordered list of table columns and decides which data-source columns
' the content needs. Entries are either database-backed, pointing at a source column, or
' calculated, holding an expression and no source column. Each entry carries a one-based RowOrder
' that the move, set-position and delete routines keep in step with its list position.
' UpdateColumnTableColumn sets RowOrder directly, and ResetTableColumnOrder then re-sorts the list
' with the comparer. The select-statement section checks, per content type, whether a column must
' be queried. UsesColumn reports whether a column is used and sets the Used flag on the columns it
' visits.
Imports System.Web
Imports System.Data
Imports System.Math
Imports System.Collections
Imports System.Collections.Generic

Partial Public Class BaseReportContent

#Region " Declarations "

#End Region

    ''' <summary>
    ''' The element is created by xmlDoc so it belongs to the same document as eleContent, which
    ''' AppendChild requires; it carries only the structure ID attribute and no children.
    ''' </summary>
    Private Sub AddDataElementToXML(ByRef xmlDoc As System.Xml.XmlDocument, ByRef eleContent As System.Xml.XmlElement)
        Dim ele As System.Xml.XmlElement
        ele = xmlDoc.CreateElement("Data")
        ele.SetAttribute("DataStructureID", myDataStructureID)
        eleContent.AppendChild(ele)
    End Sub

#Region "TableColumn Procedures"

    ''' <summary>
    ''' Resolves the key through the data structure and hands the column to AddDisplayColumn, so the
    ''' new entry always lands at the end of the list.
    ''' </summary>
    Friend Function AddTableColumn(ByVal Key As String) As TableColumn
        Dim oc As AHDataSourceColumn
        oc = myDataStructure.GetColumnByKey(Key)
        Return AddDisplayColumn(oc)
    End Function

    ''' <summary>
    ''' Seeds a database-backed entry from the source column's label, default alignment and default
    ''' format, appends it and marks the source column Used; TableColumnDelete clears that flag
    ''' again.
    ''' </summary>
    Private Function AddDisplayColumn(ByRef oc As AHDataSourceColumn) As TableColumn
        Dim tc As TableColumn

        tc = New TableColumn
        tc.Column = oc
        tc.ToStay = False

        tc.Header = oc.ColumnLabel
        tc.Alignment = oc.DefaultAlignment
        ' -1 is the same value UpdateColumnTableColumn stores when the width text is empty.
        tc.Width = -1
        tc.Scale = ""
        tc.VisualizationType = IDisplayableColumn.VisualizationType.None
        tc.ShowData = 1
        tc.Format = oc.DefaultFormat
        tc.HasSort = False
        tc.Summary = New ArrayList
        ' Linked only when the source column has a non-empty link URL; the link parameter list
        ' still starts empty.
        tc.IsLinked = (oc.LinkURL <> String.Empty)
        tc.LinkFrame = ""
        tc.LinkParams = New ArrayList
        tc.Appearance = New ArrayList

        ' One-based: with three entries already present, the new entry gets 4, matching its
        ' position plus one while the existing orders are contiguous.
        tc.RowOrder = myTableColumns.Count + 1

        tc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_DATABASE
        tc.Definition = ""
        tc.CalculationPresentation = ""

        myTableColumns.Add(tc)

        oc.Used = True
        Return tc
    End Function

    ''' <summary>
    ''' A calculated entry has no source column, so alignment and format come from the Decimal
    ''' defaults and no Used flag is set; other routines check ColumnType before touching Column
    ''' because it is Nothing here.
    ''' </summary>
    Friend Function AddCalculatedDisplayColumn(ByRef sName As String, ByRef sDef As String, ByVal sPres As String) As TableColumn
        Dim tc As TableColumn

        tc = New TableColumn
        tc.Column = Nothing
        tc.ToStay = False

        tc.Header = sName
        tc.Alignment = ahUtility.GetColumnDefaultAlignment(OleDb.OleDbType.Decimal)
        tc.Width = -1
        tc.Scale = ""
        tc.VisualizationType = IDisplayableColumn.VisualizationType.None
        tc.ShowData = 1
        tc.Format = ahUtility.GetColumnDefaultDisplayFormat(OleDb.OleDbType.Decimal)
        tc.HasSort = False
        tc.Summary = New ArrayList
        tc.IsLinked = False
        tc.LinkFrame = ""
        tc.LinkParams = New ArrayList
        tc.Appearance = New ArrayList

        tc.RowOrder = myTableColumns.Count + 1

        tc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED
        tc.Definition = sDef
        tc.CalculationPresentation = sPres

        myTableColumns.Add(tc)

        Return tc
    End Function

    ''' <summary>
    ''' Matches entries by object reference, so every entry for the same source column gets the new
    ''' label; entries flagged ToStay keep their own header.
    ''' </summary>
    Friend Sub UpdateDisplayColumn(ByRef oc As AHDataSourceColumn)
        Dim tc As TableColumn

        For Each tc In myTableColumns
            If tc.Column Is oc And (Not tc.ToStay) Then
                tc.Header = oc.ColumnLabel
            End If
        Next
    End Sub

    ''' <summary>
    ''' Swaps RowOrder values with the previous entry before swapping list positions, so orders stay
    ''' aligned; idx must be at least 1. Example: entries at index 2 and 3 with orders 3 and 4 end
    ''' up swapped, the moved one holding 3 at index 2.
    ''' </summary>
    Friend Sub TableColumnMoveUp(ByVal idx As Integer)
        Dim tc As TableColumn
        Dim ro As Integer

        tc = CType(myTableColumns(idx), TableColumn)
        ro = tc.RowOrder
        tc.RowOrder = CType(myTableColumns(idx - 1), TableColumn).RowOrder
        CType(myTableColumns(idx - 1), TableColumn).RowOrder = ro
        myTableColumns.RemoveAt(idx)
        myTableColumns.Insert(idx - 1, tc)
    End Sub

    ''' <summary>
    ''' Mirror of TableColumnMoveUp; idx must be below Count - 1. After RemoveAt, the former next
    ''' entry sits at idx, so inserting at idx + 1 places the moved entry right after it.
    ''' </summary>
    Friend Sub TableColumnMoveDown(ByVal idx As Integer)
        Dim tc As TableColumn
        Dim ro As Integer

        tc = CType(myTableColumns(idx), TableColumn)
        ro = tc.RowOrder
        tc.RowOrder = CType(myTableColumns(idx + 1), TableColumn).RowOrder
        CType(myTableColumns(idx + 1), TableColumn).RowOrder = ro
        myTableColumns.RemoveAt(idx)
        myTableColumns.Insert(idx + 1, tc)
    End Sub

    ''' <summary>
    ''' newIdx is applied to the list after removal: with five entries, moving index 0 to 4 removes
    ''' it, leaving four, and inserting at 4 appends it at the end. All RowOrder values are then
    ''' rebuilt as 1 to n from list positions.
    ''' </summary>
    Friend Sub TableColumnSetPosition(ByVal existingIdx As Integer, ByVal newIdx As Integer)
        Dim tc As TableColumn
        Dim ro As Integer

        tc = CType(myTableColumns(existingIdx), TableColumn)
        myTableColumns.RemoveAt(existingIdx)
        myTableColumns.Insert(newIdx, tc)
        ro = 1
        For Each tc In myTableColumns
            tc.RowOrder = ro
            ro = ro + 1
        Next
    End Sub

    ''' <summary>
    ''' Returns the freed source column for a database entry, or Nothing for a calculated entry.
    ''' With skipCustom set, an entry whose source column's parent key is "-3" stays in place and
    ''' Nothing is returned.
    ''' </summary>
    Friend Function TableColumnDelete(ByVal idx As Integer, Optional ByVal skipCustom As Boolean = False) As AHDataSourceColumn
        Dim tc As TableColumn
        Dim oc As AHDataSourceColumn = Nothing
        Dim n As Integer

        tc = CType(myTableColumns(idx), TableColumn)
        If skipCustom AndAlso Not IsNothing(tc.Column) AndAlso tc.Column.ParentObject.ObjectKey = "-3" Then Return oc
        If tc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
            myTableColumns.RemoveAt(idx)
        Else
            oc = tc.Column
            oc.Used = False
            myTableColumns.RemoveAt(idx)

            ' With grouping active, the column is also dropped from the group-by set and from
            ' every aggregate list, so no grouping level keeps referring to it.
            If myGroupType <> GroupType.GROUP_NONE Then
                RemoveXGroupByColumn(oc.ColumnKey, 0)

                For Each a As ArrayList In mySQLXAggregateColumns
                    ' Walks backwards so RemoveAt does not shift items the loop has yet to visit.
                    For m As Integer = a.Count - 1 To 0 Step -1
                        If CType(a(m), AggregateColumn).DataColumn Is oc Then a.RemoveAt(m)
                    Next
                Next
            End If
        End If

        ' tc still refers to the removed entry here, because the loop below reassigns it only
        ' afterwards; calculated entries have no Column and are skipped.
        If Not IsNothing(tc.Column) AndAlso tc.Column.ParentObject.ObjectKey = "-3" Then DataStructure.RemoveCustomColumn(tc.Column)

        n = 1
        ' Renumbers the remaining entries 1 to n to close the gap left by the removal.
        For Each tc In myTableColumns
            tc.RowOrder = n
            n = n + 1
        Next

        Return oc
    End Function

    ''' <summary>
    ''' Returns a new empty list when none exists. Otherwise it returns a shallow copy: the entries
    ''' are the same objects, so the alias assignment below also changes the stored entries.
    ''' </summary>
    Friend Function GetTableColumns() As ArrayList
        Dim c As Integer
        Dim tc As TableColumn
        Dim tcs As ArrayList

        If IsNothing(myTableColumns) Then
            Return New ArrayList
        Else
            tcs = myTableColumns.Clone

            '=== Need to know when to change the calculation alias name
            c = 0
            ' Aliases are numbered by order of appearance among calculated entries only: for
            ' [database, calculated, database, calculated] they become CFCALC_0 and CFCALC_1, and
            ' they are rebuilt on each call so they follow the current order.
            For Each tc In tcs
                If tc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
                    tc.CalculationColumnAlias = "CFCALC_" & c.ToString
                    c = c + 1
                End If
            Next

            Return tcs
        End If
    End Function

    ''' <summary>
    ''' Applies edited settings as strings: only "ON" turns link or sort on, an empty width becomes
    ''' -1, and a non-numeric width makes CInt throw. RowOrder is set without moving the entry, so
    ''' ResetTableColumnOrder is needed to reorder the list.
    ''' </summary>
    Friend Sub UpdateColumnTableColumn(ByVal Index As Integer, ByVal Key As String, ByVal Header As String, ByVal Link As String, ByVal Sort As String, ByVal DisplayFormat As String, ByVal Width As String, ByVal Scale As String, ByVal Alignment As String, ByVal nRowOrder As Integer)
        Dim tc As TableColumn

        tc = CType(myTableColumns(Index), TableColumn)
        tc.Header = Header
        tc.IsLinked = (Link = "ON")
        If Sort = "ON" Then
            tc.HasSort = True
        Else
            tc.HasSort = False
        End If
        tc.Format = DisplayFormat
        If Width = String.Empty Then Width = "-1"
        tc.Width = CInt(Width)
        ' Any scale other than "px", including an empty one, is stored as "Percent".
        If Scale <> "px" Then Scale = "Percent"
        tc.Scale = Scale
        tc.Alignment = Alignment
        tc.RowOrder = nRowOrder
    End Sub

    ''' <summary>
    ''' Reorders list positions by the TableColumn comparer, whereas the move and delete routines
    ''' derive RowOrder from list positions.
    ''' </summary>
    Friend Sub ResetTableColumnOrder()
        Dim Comparer As TableColumn.TableColumnComparer

        Comparer = New TableColumn.TableColumnComparer()
        myTableColumns.Sort(Comparer)
    End Sub

    ''' <summary>
    ''' Shallow copy: the caller gets its own list but shares the condition objects with the stored
    ''' entry.
    ''' </summary>
    Friend Function GetAppearance(ByVal Index As Integer) As ArrayList
        Dim tc As TableColumn
        tc = CType(myTableColumns(Index), TableColumn)
        Return tc.Appearance.Clone
    End Function

    ''' <summary>
    ''' Stores the result of each item's Clone in a new list, so the stored appearance does not
    ''' share the list or its items with the caller's list.
    ''' </summary>
    Friend Sub SetAppearance(ByVal Index As Integer, ByRef Appearance As ArrayList)
        Dim tc As TableColumn
        Dim n As ArrayList
        Dim cc As ngConditionalClass

        tc = CType(myTableColumns(Index), TableColumn)
        n = New ArrayList
        For Each cc In Appearance
            n.Add(cc.Clone)
        Next

        tc.Appearance = n
    End Sub

    Friend Function GetSummary(ByVal Index As Integer) As ArrayList
        Dim tc As TableColumn
        tc = CType(myTableColumns(Index), TableColumn)
        Return tc.Summary.Clone
    End Function

    ''' <summary>
    ''' Only the list is copied; summary items stay shared with the caller.
    ''' </summary>
    Friend Sub SetSummary(ByVal Index As Integer, ByRef Summary As ArrayList)
        Dim tc As TableColumn
        Dim s As ArrayList

        tc = CType(myTableColumns(Index), TableColumn)
        s = Summary.Clone
        tc.Summary = s
    End Sub

    ''' <summary>
    ''' Parses the name ignoring case, and an unknown name makes Enum.Parse throw. The "None" check
    ''' is case-sensitive, so "none" parses but keeps the ShowData passed in, while "None" forces it
    ''' to 1.
    ''' </summary>
    Friend Sub SetVisualization(ByVal Index As Integer, ByVal Visualization As String, ByVal ShowData As Integer)
        Dim tc As TableColumn

        tc = CType(myTableColumns(Index), TableColumn)
        tc.VisualizationType = System.Enum.Parse(GetType(IDisplayableColumn.VisualizationType), Visualization, True)
        tc.ShowData = ShowData
        If Visualization = "None" Then
            tc.ShowData = 1
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for an index at or past the end; a negative index still throws.
    ''' </summary>
    Friend Function GetTableColumnByIndex(ByVal Index As Integer) As TableColumn
        Dim tc As TableColumn = Nothing

        If Index < myTableColumns.Count Then
            tc = CType(myTableColumns(Index), TableColumn)
        End If

        Return tc
    End Function

#End Region

#Region " Select Statement Procedures "

    ''' <summary>
    ''' For every listed content type, the data structure's own check runs first, then the content's
    ''' references are checked, returning at the first match. Columns are matched by object
    ''' reference and link parameters by column key. Any unlisted content type returns False.
    ''' </summary>
    Friend Function IncludeColumnInSelectStatement(ByRef oc As AHDataSourceColumn, ByVal IsSP As Boolean) As Boolean
        Select Case myContentType
            Case ahUtility.ContentType.CT_Chart
                If DataStructure.IncludeColumnInSelectStatement(oc, IsSP) Then
                    Return True
                End If

                '=== need to include any order by column even if it is not used in the content.
                For Each grb As OrderColumn In DataStructure.GetOrderByColumns
                    If grb.DataColumn Is oc Then Return True
                Next

                With myChart
                    If .UseCrosstab Then
                        If .CrosstabColumn Is oc Or .DataColumn Is oc Or .LabelColumn Is oc Then
                            Return True
                        End If
                    Else
                        If .DataColumn Is oc Or .LabelColumn Is oc Then Return True
                    End If

                    ' The extra layer counts only for these chart groups and only when shown;
                    ' scatter charts instead use the symbol size column.
                    If .ChartTypeGroup = "Bar" Or .ChartTypeGroup = "Line" Or .ChartTypeGroup = "Area" Or .ChartTypeGroup = "Spline" Then
                        If .ShowExtraLayer Then
                            If .ExtraLayerDataColumn Is oc Then Return True
                        End If
                    ElseIf .ChartTypeGroup = "Scatter" Then
                        If .ChartSymbolSizeColumn Is oc Then Return True
                    End If

                    '=== Check Link Colums
                    If .Linked Then
                        For Each lp As LinkParam In .alLinkParams
                            If lp.ColumnKey = oc.ColumnKey Then Return True
                        Next
                    End If
                End With

            Case ahUtility.ContentType.CT_IDV
                If DataStructure.IncludeColumnInSelectStatement(oc, IsSP) Then
                    Return True
                End If

                With myChart
                    ' Unlike the chart case, the crosstab column is checked whether or not
                    ' UseCrosstab is set.
                    If .CrosstabColumn Is oc Or .DataColumn Is oc Or .LabelColumn Is oc Then
                        Return True
                    End If
                End With

            Case ahUtility.ContentType.CT_Crosstab
                If DataStructure.IncludeColumnInSelectStatement(oc, IsSP) Then
                    Return True
                End If

                If myCrosstab.CrosstabColumn Is oc Then Return True

                For Each lc As ngCrosstabLabelColumn In myCrosstab.LabelColumns
                    If lc.LabelColumn Is oc Then
                        Return True
                    End If

                    If lc.IsLinked Then
                        For Each lp As LinkParam In lc.LinkParams
                            If lp.ColumnKey = oc.ColumnKey Then Return True
                        Next
                    End If
                Next

                For Each vc As ngCrosstabValueColumn In myCrosstab.ValueColumns
                    If vc.ValueColumn Is oc Then Return True
                Next

                'CT_CUSTOM is not applicable

            Case ahUtility.ContentType.CT_HeatMap
                If DataStructure.IncludeColumnInSelectStatement(oc, IsSP) Then
                    Return True
                End If

                With myHeatmap
                    If .ColorColumn Is oc Or .SizeColumn Is oc Or .LabelColumn Is oc Then
                        Return True
                    End If

                    '=== Check Link Colums
                    If .Linked Then
                        For Each lp As LinkParam In .alLinkParams
                            If lp.ColumnKey = oc.ColumnKey Then Return True
                        Next
                    End If
                End With

            Case ahUtility.ContentType.CT_Table
                If DataStructure.IncludeColumnInSelectStatement(oc, IsSP) Then
                    Return True
                End If

                ' A calculated entry matches through the columns its expression uses, and a
                ' database entry through its source column. Appearance conditions, data-column
                ' parameter values, calculation summaries and link parameters are also checked.
                For Each tc As TableColumn In myTableColumns
                    If tc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
                        For Each oc2 As AHDataSourceColumn In tc.CalculationUsedColumns
                            If oc2 Is oc Then Return True
                        Next
                    Else
                        If tc.Column Is oc Then Return True
                    End If

                    For Each cc As ngConditionalClass In tc.Appearance
                        If cc.Condition.Column Is oc Then Return True
                        For Each pv As ngParamValue In cc.Condition.Values
                            If pv.ValueType = E_ValueType.EVT_DataColumn Then
                                If pv.Column Is oc Then Return True
                            End If
                        Next
                    Next

                    For Each ag As ahSummary In tc.Summary
                        If ag.Aggregation = AggregateColumn.SQLAggregation.Calculation Then
                            For Each oc2 As AHDataSourceColumn In ag.AggregationCalcUsedColumns
                                If oc2 Is oc Then Return True
                            Next
                        End If
                    Next

                    If tc.IsLinked Then
                        For Each lp As LinkParam In tc.LinkParams
                            If lp.ColumnKey = oc.ColumnKey Then Return True
                        Next
                    End If
                Next

                ' Walks grouping levels from last to first; the aggregate list is indexed in
                ' parallel, so it needs at least as many levels as the group list.
                For i As Integer = mySQLXGroupColumns.Count To 1 Step -1
                    Dim ags As ArrayList = CType(mySQLXAggregateColumns.Item(i - 1), ArrayList)
                    For Each ag As AggregateColumn In ags
                        ' Aggregate columns visited before a match are flagged Used as a side
                        ' effect; the early return stops the flagging at the match.
                        ag.DataColumn.Used = True
                        If ag.DataColumn Is oc Then Return True
                    Next

                    Dim igs As ArrayList = CType(mySQLXGroupColumns.Item(i - 1), ArrayList)
                    Dim ColumnKey As String
                    For Each ColumnKey In igs
                        If myDataStructure.GetColumnByKey(ColumnKey) Is oc Then Return True
                    Next
                Next

        End Select

        Return False
    End Function

    ''' <summary>
    ''' Unlike IncludeColumnInSelectStatement, this does not consult the data structure or link
    ''' parameters. It sets Used on the referenced columns it visits, so it expects each referenced
    ''' column to be set.
    ''' </summary>
    Friend Function UsesColumn(ByRef oc As AHDataSourceColumn) As Boolean
        Dim HasColumn As Boolean = False

        Select Case myContentType
            Case ahUtility.ContentType.CT_Chart
                With myChart
                    If .UseCrosstab Then
                        HasColumn = (.CrosstabColumn Is oc Or .DataColumn Is oc Or .LabelColumn Is oc)
                        ' The crosstab column is flagged only when the chart uses a crosstab; the
                        ' data and label columns are flagged in both cases.
                        .CrosstabColumn.Used = True
                    Else
                        HasColumn = (.DataColumn Is oc Or .LabelColumn Is oc)
                    End If
                    .DataColumn.Used = True
                    .LabelColumn.Used = True

                    If .ChartTypeGroup = "Bar" Or .ChartTypeGroup = "Line" Or .ChartTypeGroup = "Area" Or .ChartTypeGroup = "Spline" Then
                        If .ShowExtraLayer Then
                            If Not HasColumn Then
                                HasColumn = (.ExtraLayerDataColumn Is oc)
                            End If
                            .ExtraLayerDataColumn.Used = True
                        End If
                    End If
                End With

            Case ahUtility.ContentType.CT_IDV
                With myChart
                    HasColumn = (.CrosstabColumn Is oc Or .DataColumn Is oc Or .LabelColumn Is oc)
                    .CrosstabColumn.Used = True
                    .DataColumn.Used = True
                    .LabelColumn.Used = True
                End With

            Case ahUtility.ContentType.CT_Crosstab
                With myCrosstab
                    HasColumn = (.CrosstabColumn Is oc)
                    .CrosstabColumn.Used = True
                End With

                For Each lc As ngCrosstabLabelColumn In myCrosstab.LabelColumns
                    If lc.LabelColumn Is oc Then
                        HasColumn = True
                    End If
                    lc.LabelColumn.Used = True
                Next

                For Each vc As ngCrosstabValueColumn In myCrosstab.ValueColumns
                    If vc.ValueColumn Is oc Then
                        HasColumn = True
                    End If
                    vc.ValueColumn.Used = True
                Next

                'CT_CUSTOM is not applicable

            Case ahUtility.ContentType.CT_HeatMap
                With myHeatmap
                    HasColumn = (.ColorColumn Is oc Or .SizeColumn Is oc Or .LabelColumn Is oc)
                    .ColorColumn.Used = True
                    .SizeColumn.Used = True
                    .LabelColumn.Used = True
                End With

            Case ahUtility.ContentType.CT_Table
                For Each tc As TableColumn In myTableColumns
                    ' Every database entry's source column is flagged Used, even after a match is
                    ' found.
                    If tc.ColumnType <> AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
                        tc.Column.Used = True
                        If tc.Column Is oc Then HasColumn = True
                    End If

                    ' Once a match is found, later entries' appearance conditions are no longer
                    ' visited, so their columns are not flagged by this call.
                    If Not HasColumn Then
                        For Each cc As ngConditionalClass In tc.Appearance
                            cc.Condition.Column.Used = True
                            If cc.Condition.Column Is oc Then
                                HasColumn = True
                            Else
                                For Each pv As ngParamValue In cc.Condition.Values
                                    If pv.ValueType = E_ValueType.EVT_DataColumn Then
                                        If pv.Column Is oc Then HasColumn = True
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next

                ' Grouping levels are scanned only when nothing matched yet. The loop stops at the
                ' first level that matches, so earlier levels keep their flags unchanged.
                If Not HasColumn Then
                    For i As Integer = mySQLXGroupColumns.Count To 1 Step -1
                        Dim ags As ArrayList = CType(mySQLXAggregateColumns.Item(i - 1), ArrayList)
                        For Each ag As AggregateColumn In ags
                            ag.DataColumn.Used = True
                            If ag.DataColumn Is oc Then HasColumn = True
                        Next

                        If Not HasColumn Then
                            ags = CType(mySQLXGroupColumns.Item(i - 1), ArrayList)
                            Dim ColumnKey As String
                            For Each ColumnKey In ags
                                Dim oc1 As AHDataSourceColumn = myDataStructure.GetColumnByKey(ColumnKey)
                                oc1.Used = True
                                If oc1 Is oc Then HasColumn = True
                            Next
                        End If

                        If HasColumn Then
                            Exit For
                        End If
                    Next
                End If
        End Select

        Return HasColumn
    End Function

#End Region

End Class
