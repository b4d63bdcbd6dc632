' Manages a report's layered grouping model. Each layer is one index shared by three parallel
' lists: grouping-column keys (mySQLXGroupColumns), AggregateColumn lists (mySQLXAggregateColumns)
' and ahLayerFeatures (myLayerFeatures), so every add, remove and move touches all three at the
' same position. Public layer numbers are 1-based, while the move methods take 0-based indexes.
' The update methods reconcile edited selections into these lists: a layer is created on its first
' grouping key and dropped when its last key goes, and each referenced column is added to the
' table columns. Aggregatable-column queries exclude columns already grouped by a layer above, and
' calculated-column definitions are rewritten into @Data placeholders.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Web


Partial Public Class BaseReportContent
  Implements ICloneable

#Region "Properties"

#End Region

  ''' <summary>
  ''' Resolves each layer's stored keys to column objects through GetColumnByKey. The result is a
  ''' list of lists in layer order that mirrors mySQLXGroupColumns.
  ''' </summary>
  Friend Function GetAllXGroupByColumns() As ArrayList
    Dim alGroupColumns As New ArrayList
    For Each LayerGroup As ArrayList In mySQLXGroupColumns
      Dim alColumns As New ArrayList
      For Each Key As String In LayerGroup
        Dim GroupColumn As AHDataSourceColumn = myDataStructure.GetColumnByKey(Key)
        alColumns.Add(GroupColumn)
      Next
      alGroupColumns.Add(alColumns)
    Next
    Return alGroupColumns
  End Function

  ''' <summary>
  ''' Wraps each crosstab label column in its own one-element list. The result then has the same
  ''' list-of-lists shape as GetAllXGroupByColumns, with one layer per label column.
  ''' </summary>
  Friend Function GetAllCrosstabLayerColumns() As ArrayList
    Dim alLabelColumns As New ArrayList
    For Each LabelColumn As ngCrosstabLabelColumn In myCrosstab.LabelColumns
      Dim alCol As New ArrayList
      alCol.Add(LabelColumn.LabelColumn)
      alLabelColumns.Add(alCol)
    Next
    Return alLabelColumns
  End Function


  ''' <summary>
  ''' Layer is 1-based. A Layer past the last grouping layer yields an empty list rather than an
  ''' error; for example, with 2 layers, Layer 3 returns nothing.
  ''' </summary>
  Friend Function GetXGroupByColumns(ByVal Layer As Integer) As ArrayList
    Dim Key As String
    Dim alGroupColumns As New ArrayList
    If Layer <= mySQLXGroupColumns.Count Then
      Dim alGroupForLayer As ArrayList = CType(mySQLXGroupColumns(Layer - 1), ArrayList)
      For Each Key In alGroupForLayer
        Dim GroupColumn As AHDataSourceColumn = myDataStructure.GetColumnByKey(Key)
        alGroupColumns.Add(GroupColumn)
      Next
    End If
    Return alGroupColumns
  End Function

  ''' <summary>
  ''' Returns the stored features for a 1-based layer, or a new default ahLayerFeatures when the
  ''' layer does not exist yet. The guard counts grouping layers but indexes myLayerFeatures, so it
  ''' relies on the two lists being parallel.
  ''' </summary>
  Friend Function GetLayerFeatures(ByVal Layer As Integer) As ahLayerFeatures
    Dim myLayerFeatures As New ahLayerFeatures
    If Layer <= mySQLXGroupColumns.Count Then
      myLayerFeatures = CType(Me.myLayerFeatures(Layer - 1), ahLayerFeatures)
    End If
    Return myLayerFeatures
  End Function

  ''' <summary>
  ''' idx is 0-based and must be at least 1. The layer at idx swaps places with the one above it in
  ''' all three parallel lists, so features, aggregates and grouping keys stay aligned.
  ''' </summary>
  Friend Sub GroupingLayerMoveUp(ByVal idx As Integer)
    Dim LayerFeatureFeature As ahLayerFeatures = CType(myLayerFeatures(idx), ahLayerFeatures)
    ' moving grouping and the layer features
    myLayerFeatures.RemoveAt(idx)
    myLayerFeatures.Insert(idx - 1, LayerFeatureFeature)

    ' moving aggregation
    Dim LayerAggregateList As ArrayList = CType(mySQLXAggregateColumns(idx), ArrayList)
    mySQLXAggregateColumns.RemoveAt(idx)
    mySQLXAggregateColumns.Insert(idx - 1, LayerAggregateList)

    ' moving grouping
    Dim LayerGroupingList As ArrayList = CType(mySQLXGroupColumns(idx), ArrayList)
    mySQLXGroupColumns.RemoveAt(idx)
    mySQLXGroupColumns.Insert(idx - 1, LayerGroupingList)

    ' checking whether aggregation statements in the layer are still 
    ' in line with the grouping columns. Go through each aggregation and verify
    ' that any grouping in the preceeding layers does not contain that column.
    Dim AggregationList As ArrayList = CType(mySQLXAggregateColumns(idx), ArrayList)
    ' After the swap, idx holds the layer that moved down and idx-1 holds the one that moved up.
    ' Aggregates of the lower layer on a column that the upper layer now groups by are dropped;
    ' for example, moving the {y} layer above the {x} layer removes an aggregate on y from the {x}
    ' layer. Only the layer directly above is checked.
    LayerGroupingList = CType(mySQLXGroupColumns(idx - 1), ArrayList)
    Dim AggregationsFound As New ArrayList
    For Each AggregateColumn As AggregateColumn In AggregationList
      Dim AggregateHDSCol As AHDataSourceColumn = AggregateColumn.DataColumn
      For Each GroupKey As String In LayerGroupingList
        If AggregateHDSCol.ColumnKey = GroupKey Then
          AggregationsFound.Add(AggregateColumn)
        End If
      Next
    Next
    ' Removal happens in a second pass because removing from an ArrayList while For Each
    ' enumerates it throws an InvalidOperationException.
    For Each found As AggregateColumn In AggregationsFound
      AggregationList.Remove(found)
    Next

    mySQLXAggregateColumns(idx) = AggregationList
  End Sub

  ''' <summary>
  ''' Mirror of GroupingLayerMoveUp: idx is 0-based, and idx+1 must be an existing layer. After the
  ''' swap, the moved layer sits at idx+1 and the former idx+1 layer sits at idx.
  ''' </summary>
  Friend Sub GroupingLayerMoveDown(ByVal idx As Integer)
    Dim LayerFeatureFeature As ahLayerFeatures = CType(myLayerFeatures(idx), ahLayerFeatures)
    ' moving grouping and the layer features
    myLayerFeatures.RemoveAt(idx)
    myLayerFeatures.Insert(idx + 1, LayerFeatureFeature)

    ' moving aggregation
    Dim LayerAggregateList As ArrayList = CType(mySQLXAggregateColumns(idx), ArrayList)
    mySQLXAggregateColumns.RemoveAt(idx)
    mySQLXAggregateColumns.Insert(idx + 1, LayerAggregateList)

    ' moving grouping
    Dim LayerGroupingList As ArrayList = CType(mySQLXGroupColumns(idx), ArrayList)
    mySQLXGroupColumns.RemoveAt(idx)
    mySQLXGroupColumns.Insert(idx + 1, LayerGroupingList)

    ' checking whether aggregation statements in the layer are still 
    ' in line with the grouping columns. Go through each aggregation and verify
    ' that any grouping in the preceeding layers does not contain that column.
    Dim AggregationList As ArrayList = CType(mySQLXAggregateColumns(idx + 1), ArrayList)
    ' The moved-down layer's aggregates are checked against the grouping keys of the layer now
    ' directly above it, at idx.
    LayerGroupingList = CType(mySQLXGroupColumns(idx), ArrayList)
    Dim AggregationsFound As New ArrayList
    For Each AggregateColumn As AggregateColumn In AggregationList
      Dim AggregateHDSCol As AHDataSourceColumn = AggregateColumn.DataColumn
      For Each GroupKey As String In LayerGroupingList
        If AggregateHDSCol.ColumnKey = GroupKey Then
          AggregationsFound.Add(AggregateColumn)
        End If
      Next
    Next
    For Each found As AggregateColumn In AggregationsFound
      AggregationList.Remove(found)
    Next

    mySQLXAggregateColumns(idx + 1) = AggregationList
  End Sub

  ''' <summary>
  ''' Drops the 1-based layer from all three lists at the same position so they stay parallel; a
  ''' Layer beyond the last is ignored. The group and aggregate lists are removed by reference, the
  ''' features by index.
  ''' </summary>
  Friend Sub RemoveLayer(ByVal Layer As Integer)
    If Layer <= mySQLXGroupColumns.Count Then
      Dim ColumnList As ArrayList = CType(mySQLXGroupColumns(Layer - 1), ArrayList)
      mySQLXGroupColumns.Remove(ColumnList)
      ColumnList = CType(mySQLXAggregateColumns(Layer - 1), ArrayList)
      mySQLXAggregateColumns.Remove(ColumnList)
      myLayerFeatures.RemoveAt(Layer - 1)
    End If
  End Sub

  ''' <summary>
  ''' Prefers the in-progress aggregates kept in the web session: when the session's active layer
  ''' equals Layer, the session list replaces the stored one. A Layer one past the last grouping
  ''' layer is a layer being created, which can only have session aggregates. Any other Layer yields
  ''' an empty list.
  ''' </summary>
  Friend Function GetXAggregatedColumns(ByVal Layer As Integer) As ArrayList
    Dim alAggregateColumns As New ArrayList

    If Layer <= mySQLXAggregateColumns.Count Then
      Try
        Dim currentLayer As Object = System.Web.HttpContext.Current.Session.Item("ahActiveLayer")
        If Not IsNothing(currentLayer) Then
          ' The session value is converted through its string form. A missing HttpContext or
          ' session, or a value that is not a number, throws here and falls back to the stored
          ' list in the Catch.
          If CType(currentLayer.ToString, Integer) = Layer Then
            alAggregateColumns = CType(System.Web.HttpContext.Current.Session.Item("ahAggregateColumns"), ArrayList)
          Else
            alAggregateColumns = CType(mySQLXAggregateColumns(Layer - 1), ArrayList)
          End If
        Else
          alAggregateColumns = CType(mySQLXAggregateColumns(Layer - 1), ArrayList)
        End If
      Catch ex As Exception
        alAggregateColumns = CType(mySQLXAggregateColumns(Layer - 1), ArrayList)
      End Try

    ElseIf Layer = mySQLXGroupColumns.Count + 1 Then
      Dim alAggregateColumnsInSession As Object = System.Web.HttpContext.Current.Session.Item("ahAggregateColumns")
      If Not IsNothing(alAggregateColumnsInSession) Then
        alAggregateColumns = CType(alAggregateColumnsInSession, ArrayList)
      End If
    End If
    Return alAggregateColumns
  End Function

  ''' <summary>
  ''' Function determines whether any more aggregatable columns are available for the current layer.
  ''' Aggregatable columns can be of any layer or as per definition of higher Layerood.
  ''' </summary>
  ''' <param name="Layer">Currently selected layer</param>
  ''' <returns>True if there are aggregatable columns available, False if not</returns>
  ''' <remarks>New function, added to address request to have the possibility to preselect the columns
  ''' for a selected function and so create layered ranked reports</remarks>
  Friend Function HasAggregateableColumns(ByVal Layer As Integer) As Boolean
    ' Stops at the first qualifying column. A column qualifies when its definition type is one of
    ' the four listed types, its data category shares a flag with eDataCat, and no layer above
    ' Layer groups by it. For Layer 1 the inner loop does not run, so any qualifying column
    ' returns True.
    Dim rc As Boolean = False
    ' Datacategory to return is all except binary. These can not be aggregated !!
    Dim eDataCat As DataCategory = DataCategory.Numeric Or DataCategory.Text Or DataCategory.DateTime Or DataCategory.Bit Or DataCategory.GUID Or DataCategory.Time
    Dim hdsColumn As AHDataSourceColumn

    Dim tc As TableColumn
    Dim IsColumnInHighOrLayer As Boolean = False
    For Each tc In myTableColumns
      hdsColumn = tc.Column
      ' GetDataCategory yields a flag; the bitwise And is nonzero only when that flag is among the
      ' categories combined in eDataCat.
      If (((hdsColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_DATABASE) Or _
           (hdsColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_VIRTUAL) Or _
           (hdsColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED) Or _
             hdsColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED) _
          And (eDataCat And GetDataCategory(CInt(hdsColumn.DataType))) > 0) Then
        IsColumnInHighOrLayer = False
        ' Layers 1 to Layer-1 are the ones above the current layer. Layer-1 must not exceed the
        ' number of grouping layers, or the index lookup throws.
        For i As Integer = 1 To Layer - 1
          Dim alHighLayer As ArrayList = CType(mySQLXGroupColumns(i - 1), ArrayList)
          If alHighLayer.IndexOf(hdsColumn.ColumnKey) <> -1 Then
            IsColumnInHighOrLayer = True
            Exit For
          End If
        Next

        If Not IsColumnInHighOrLayer Then
          rc = True
          Exit For
        End If
      End If
    Next
    Return rc
  End Function

  ''' <summary>
  ''' Function returns a generic arraylist with the available columns of a layer. If needed, column labels
  ''' are qualified with the table name. This can be useful if the same column exists in multiple tables
  ''' </summary>
  ''' <param name="Layer">The selected Layer</param>
  ''' <param name="bQualifiedLabel">Indicator whether or not to qualify the column label with the table name</param>
  ''' <returns>Arraylist of StringlistPairs with the column ID and label</returns>
  Friend Function SelectLayeredAggregateableColumns(ByVal Layer As Integer, Optional ByVal bQualifiedLabel As Boolean = True) As ArrayList
    ' Applies the same rules as HasAggregateableColumns but collects every match instead of
    ' stopping. It also accepts extended columns and skips table columns whose own ColumnType is
    ' calculated. Output order follows myTableColumns.
    Dim eDataCat As DataCategory = DataCategory.Numeric Or DataCategory.Text Or DataCategory.DateTime Or DataCategory.Bit Or DataCategory.GUID Or DataCategory.Time
    Dim tc As TableColumn
    Dim alAggregateable As New ArrayList
    Dim hdsColumn As AHDataSourceColumn
    Dim IsColumnInHighOrLayer As Boolean

    For Each tc In myTableColumns

      If tc.ColumnType <> AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
        hdsColumn = tc.Column

        If (((hdsColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_DATABASE) Or _
             (hdsColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_VIRTUAL) Or _
             (hdsColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED) Or _
              hdsColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Or _
             (hdsColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED)) And _
            (eDataCat And GetDataCategory(CInt(hdsColumn.DataType))) > 0) Then
          IsColumnInHighOrLayer = False
          For i As Integer = 1 To Layer - 1
            Dim alHighLayer As ArrayList = CType(mySQLXGroupColumns(i - 1), ArrayList)
            If alHighLayer.IndexOf(hdsColumn.ColumnKey) <> -1 Then
              IsColumnInHighOrLayer = True
              Exit For
            End If
          Next

          If Not IsColumnInHighOrLayer Then
            ' add to list
            Dim p As New StringListPair
            p.ID = hdsColumn.ColumnKey
            If bQualifiedLabel Then
              p.Value = hdsColumn.QualifiedLabel
            Else
              p.Value = hdsColumn.ColumnLabel
            End If
            alAggregateable.Add(p)
          End If
        End If
      End If
    Next

    Return alAggregateable
  End Function

  ''' <summary>
  ''' Aliases are assigned by position in alGrp, starting at 0 on every call: three aggregates
  ''' become AGGR0, AGGR1 and AGGR2. They are lowercased to aggr0, aggr1 and so on when the column's
  ''' database is Informix or PostgreSQL.
  ''' </summary>
  Friend Sub UpdateXAggregatedColumn(ByVal alGrp As ArrayList, ByVal Layer As Integer)
    Dim ctr As Integer = 0
    Dim Key As String
    For Each aggrcol As AggregateColumn In alGrp
      Dim hdsColumn As AHDataSourceColumn = aggrcol.DataColumn
      aggrcol.ColumnAlias = "AGGR" & ctr.ToString()
      If hdsColumn.ParentObject.Database.DatabaseType = DatabaseType.DB_TYPE_INFORMIX OrElse hdsColumn.ParentObject.Database.DatabaseType = DatabaseType.DB_TYPE_POSTGRESQL Then
        aggrcol.ColumnAlias = "aggr" & ctr.ToString()
      End If
      ctr += 1
      Dim bColumnFound As Boolean = False
      ' Any aggregated column that is not yet among the table columns is added through
      ' AddTableColumn by its key.
      For Each tc As TableColumn In Me.myTableColumns
        If tc.Column Is hdsColumn Then
          bColumnFound = True
        End If
      Next
      If Not bColumnFound Then
        Key = hdsColumn.ColumnKey
        AddTableColumn(Key)
      End If
    Next

    ' When UpdateXGroupByColumn has already created the layer, AddLayerGroupByColumn appended an
    ' empty aggregate list at Layer-1, and this branch replaces it. Otherwise the list is appended
    ' at the end.
    If Layer <= mySQLXAggregateColumns.Count Then
      mySQLXAggregateColumns(Layer - 1) = alGrp
    Else
      mySQLXAggregateColumns.Add(alGrp)
    End If
  End Sub

  ''' <summary>
  ''' Reconciles a layer's stored keys with alGrp, so the layer ends up with exactly alGrp's keys in
  ''' alGrp's order. A Layer beyond the last is created by the first AddLayerGroupByColumn call, so
  ''' an empty alGrp creates nothing.
  ''' </summary>
  Friend Sub UpdateXGroupByColumn(ByVal alGrp As ArrayList, ByVal Layer As Integer)
    Dim Key As String
    Dim alGrpForLayer As ArrayList
    Dim i As Integer
    Dim idxFound As Integer
    If Layer > mySQLXGroupColumns.Count Then
      For Each Key In alGrp
        AddLayerGroupByColumn(Key, Layer)
      Next
    Else
      alGrpForLayer = CType(mySQLXGroupColumns(Layer - 1), ArrayList)
      i = 0
      ' Each key is moved or inserted at position i. Example: with stored [a,b,c] and alGrp
      ' [c,a,d], c moves from 2 to 0 giving [c,a,b], a is already at 1, and d is inserted at 2
      ' giving [c,a,d,b]. The removal pass below then drops b.
      For Each Key In alGrp
        idxFound = alGrpForLayer.IndexOf(Key)
        If idxFound = -1 Then
          ' add
          If i = alGrpForLayer.Count Then
            AddLayerGroupByColumn(Key, Layer)
          Else
            AddLayerGroupByColumn(Key, Layer, i)
          End If
        ElseIf i <> idxFound Then
          ' remove and insert
          alGrpForLayer.RemoveAt(idxFound)
          alGrpForLayer.Insert(i, Key)
        End If
        i += 1
      Next
      ' remove
      idxFound = alGrpForLayer.Count - 1
      ' Walks backwards so that removing a key does not shift indexes still to be visited.
      ' RemoveXGroupByColumn deletes the whole layer once its last key is gone, for example when
      ' alGrp is empty.
      For i = idxFound To 0 Step -1
        Key = CType(alGrpForLayer(i), String)
        If alGrp.IndexOf(Key) = -1 Then
          RemoveXGroupByColumn(Key, Layer)
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Copies the settings onto the stored features object of the 1-based layer. A Layer beyond the
  ''' aggregate lists is ignored without notice.
  ''' </summary>
  Friend Sub UpdateLayerFeatures(ByVal NoDrillDownValue As Boolean, ByVal NoDetailRowsValue As Boolean, ByVal ColumnDrillDownGrouped As Boolean, ByVal ColumnDrillDownAggregate As Boolean, ByVal ColumnDrillDownColumnID As String, ByVal IncludeSummaryRow As Boolean, ByVal SummaryRowCaption As String, ByVal DrillDownColHeader As String, ByVal DrillDownRowSuffix As String, ByVal Layer As Integer)
    If Layer <= mySQLXAggregateColumns.Count Then
      Dim OneLayerFeatures As ahLayerFeatures = CType(myLayerFeatures(Layer - 1), ahLayerFeatures)
      OneLayerFeatures.NoDetailRows = NoDetailRowsValue
      OneLayerFeatures.NoDrillDown = NoDrillDownValue
      OneLayerFeatures.ColumnDrillDownGrouped = ColumnDrillDownGrouped
      OneLayerFeatures.ColumnDrillDownAggregate = ColumnDrillDownAggregate
      OneLayerFeatures.ColumnDrillDownColumnID = ColumnDrillDownColumnID
      OneLayerFeatures.IncludeSummaryRow = IncludeSummaryRow
      OneLayerFeatures.SummaryRowCaption = SummaryRowCaption
      OneLayerFeatures.DrillDownColumnHeader = DrillDownColHeader
      OneLayerFeatures.DrillDownRowSuffix = DrillDownRowSuffix
    End If
  End Sub

  ''' <summary>
  ''' Marks the column as used and makes sure it is a table column before recording its key. A Layer
  ''' beyond the last starts a new layer appended at the end, adding an empty aggregate list and
  ''' default features at the same time so the three lists stay parallel. Position -1 appends; any
  ''' other value inserts at that index.
  ''' </summary>
  Private Sub AddLayerGroupByColumn(ByVal Key As String, ByVal Layer As Integer, Optional ByVal Position As Integer = -1)
    Dim hdsColumn As AHDataSourceColumn = myDataStructure.GetColumnByKey(Key)
    Dim bColumnFound As Boolean = False
    hdsColumn.Used = True
    For Each tc As TableColumn In Me.myTableColumns
      If tc.Column Is hdsColumn Then
        bColumnFound = True
        Exit For
      End If
    Next
    If Not bColumnFound Then AddTableColumn(hdsColumn.ColumnKey)
    Dim alGrp As ArrayList
    If Layer <= mySQLXGroupColumns.Count Then
      alGrp = CType(mySQLXGroupColumns(Layer - 1), ArrayList)
    Else
      alGrp = New ArrayList()
      mySQLXGroupColumns.Add(alGrp)
      Dim alAggr As New ArrayList
      mySQLXAggregateColumns.Add(alAggr)
      Dim alFeat As New ahLayerFeatures
      myLayerFeatures.Add(alFeat)
    End If
    If Position = -1 Then
      alGrp.Add(Key)
    Else
      alGrp.Insert(Position, Key)
    End If
  End Sub

  ''' <summary>
  ''' With Layer &gt; 0, the key is removed from that 1-based layer only; with the default 0, it is
  ''' removed from every layer. Either way, a layer left without keys is removed together with its
  ''' aggregates and features.
  ''' </summary>
  Private Sub RemoveXGroupByColumn(ByVal Key As String, Optional ByVal Layer As Integer = 0)
    Dim alGrp As ArrayList
    If Layer > 0 Then
      alGrp = CType(mySQLXGroupColumns(Layer - 1), ArrayList)
      If alGrp.IndexOf(Key) <> -1 Then
        alGrp.Remove(Key)
      End If
      If alGrp.Count = 0 Then
        RemoveLayer(Layer)
      End If
    Else
      ' Iterates backwards so that RemoveLayer shifting later layers up cannot cause a layer to be
      ' skipped. A layer that was already empty is removed too.
      For i As Integer = mySQLXGroupColumns.Count - 1 To 0 Step -1
        alGrp = CType(mySQLXGroupColumns(i), ArrayList)
        If alGrp.IndexOf(Key) <> -1 Then
          alGrp.Remove(Key)
        End If
        If alGrp.Count = 0 Then
          RemoveLayer(i + 1)
        End If
      Next
    End If
  End Sub

  Private Function TranslateAggregation(ByVal Aggregation As String) As AggregateColumn.SQLAggregation
    Dim LowerAggregation As String = Aggregation.ToLower(CultureInfo.InvariantCulture)
    Select Case LowerAggregation
      Case "sum"
        Return AggregateColumn.SQLAggregation.Sum
      Case "average"
        Return AggregateColumn.SQLAggregation.Average
      Case "maximum"
        Return AggregateColumn.SQLAggregation.Maximum
      Case "minimum"
        Return AggregateColumn.SQLAggregation.Minimum
      Case "count"
        Return AggregateColumn.SQLAggregation.Count
      Case "stdev"
        Return AggregateColumn.SQLAggregation.STDEV
      Case "distinctcount"
        Return AggregateColumn.SQLAggregation.DistinctCount
    End Select
    ' Any other name, including short forms such as max or min, maps to None.
    Return AggregateColumn.SQLAggregation.None
  End Function

  ''' <summary>
  ''' Only table content is resolved. Calculated table columns get their definition rewritten, and
  ''' each summary with a Calculation aggregation is passed to ResolveCalcAggrDefinition.
  ''' </summary>
  Public Sub ResolveCalculationDefinitions()
    If myContentType = ContentType.CT_Table Then
      For Each tc As TableColumn In myTableColumns
        If tc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
          ResolveColumnCalcDefinition(tc)
        End If
        For Each summary As ahSummary In tc.Summary
          If summary.Aggregation = AggregateColumn.SQLAggregation.Calculation Then
            ResolveCalcAggrDefinition(summary)
          End If
        Next
      Next
    End If

  End Sub

  ''' <summary>
  ''' Rewrites the definition in two passes and stores the result in CalculationResolvedDefinition,
  ''' rebuilding the used-column and used-aggregation lists from scratch on each call. Aggregate
  ''' calls are replaced first, so their inner column references are gone before the bare-reference
  ''' pass runs.
  ''' </summary>
  Private Sub ResolveColumnCalcDefinition(ByRef tc As TableColumn)
    Dim definition As String = tc.Definition
    tc.CalculationUsedAggregations = New ArrayList
    tc.CalculationUsedColumns = New ArrayList

    ' replacing aggregations
    Dim RegExpression As String = "(?<!\w)[sum|average|stdev|distinctcount|count|max|min]+[\s]*\([\s]*«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»[\s]*\)"
    ' The pattern, ignoring case, matches a run of letters not preceded by a word character, then
    ' parentheses around a «...».«...» reference.
    Dim rx As Regex = New Regex(RegExpression, RegexOptions.IgnoreCase)
    Dim matches As MatchCollection = rx.Matches(definition)
    Dim m As Match
    Dim Aggregate As String
    Dim ColumnSqlName As String
    Dim Columns As ArrayList = Me.DataStructure.AvailableColumns(False, False, DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL, False, True, True)
    Dim idx As Integer = 0
    Dim NewAggregation As String = ""
    For Each m In matches
      ' The text before the first parenthesis is the aggregate. The text between the first ( and
      ' the last ), with the guillemets stripped, is compared with ColumnKey. Example:
      ' sum(«orders».«amount») gives the aggregate sum and the key orders.amount.
      Aggregate = m.Value.Substring(0, m.Value.IndexOf("(")).Trim()
      ColumnSqlName = m.Value.Substring(m.Value.IndexOf("(") + 1)
      ColumnSqlName = ColumnSqlName.Substring(0, ColumnSqlName.LastIndexOf(")"))
      ColumnSqlName = ColumnSqlName.Replace("«", "")
      ColumnSqlName = ColumnSqlName.Replace("»", "")
      ColumnSqlName = ColumnSqlName.Trim()
      NewAggregation = ""
      For Each col As AHDataSourceColumn In Columns
        If col.ColumnKey = ColumnSqlName Then
          tc.CalculationUsedColumns.Add(col)
          tc.CalculationUsedAggregations.Add(Aggregate)
          ' For max or min over a column that is neither bit nor numeric, the placeholder is
          ' wrapped in double quotes, so the substituted value stands as a quoted literal. Every
          ' other case gets an unquoted placeholder.
          If (Aggregate.ToLower(CultureInfo.InvariantCulture) = "max") Or (Aggregate.ToLower(CultureInfo.InvariantCulture) = "min") Then
            Select Case GetDataCategory(CInt(col.DataType))
              Case DataCategory.Bit, DataCategory.Numeric
                NewAggregation = "@Data.CFSummary_" & idx.ToString() & "~"
              Case Else
                NewAggregation = """@Data.CFSummary_" & idx.ToString() & "~"""
            End Select
          Else
            NewAggregation = "@Data.CFSummary_" & idx.ToString() & "~"
          End If
          col.Used = True
          Exit For
        End If
      Next
      ' Replace rewrites every identical occurrence, so a repeated sum(«t».«a») becomes
      ' CFSummary_0 both times, and the later match finds nothing left to replace. A call whose
      ' key matches no column is replaced by an empty string. idx advances once per match, so
      ' placeholder numbers follow match order.
      definition = definition.Replace(m.Value, NewAggregation)
      idx += 1
    Next

    ' replacing columns
    matches = Regex.Matches(definition, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")
    For Each m In matches
      ColumnSqlName = m.Value.Replace("«", "")
      ColumnSqlName = ColumnSqlName.Replace("»", "")
      ColumnSqlName = ColumnSqlName.Trim()
      Dim NewColumn As String = ""
      For Each col As AHDataSourceColumn In Columns
        If col.ColumnKey = ColumnSqlName Then
          NewColumn = "@Data." & col.UniqueColumnAlias & "~"
          tc.CalculationUsedColumns.Add(col)
          col.Used = True
          Exit For
        End If
      Next
      definition = definition.Replace(m.Value, NewColumn)
    Next
    tc.CalculationResolvedDefinition = definition
  End Sub
End Class
