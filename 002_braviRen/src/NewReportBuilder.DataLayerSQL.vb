' Builds the SQL text of one data layer of an ad hoc report from the report metadata, and returns
' the SQL parameters and the first column used through ByRef arguments. It configures one
' ahSQLBuilder for the primary object's database and then adds to it in a fixed order: record
' limit, group and aggregate columns, selected columns, sort columns, a group count, tables, user
' parameters, drill-down sub-criteria built from request tokens, and admin criteria. After the
' builder renders the SQL, the text is post-processed: the record-limit feature is dropped from
' the owning XML document when no limit applies, and a session filter token can be spliced into
' the WHERE clause. Boolean drill-down columns also add LinkParam entries to the shared
' myDefaultParams collection, and mySettings is refreshed through InitiateMySettings before it is
' read.
Imports System.Web
Imports System.Xml
Imports rdBridge
Imports rdServer
Imports ahWebService
Imports Absolute.Common
Imports Absolute.Logging
Imports rdSchedulerApiServer
Imports rdSchedulerApiServer.rdSchedulerApi
Partial Public Class NewReportBuilder


    ''' <summary>
    ''' Returns the rendered SQL. ocAggregate is only set when it arrives as Nothing, and then it
    ''' holds the first group-by or selected column that was added. alSQLParameters is replaced with
    ''' the builder's parameter list. Layer is a 1-based index into the group-by layer lists, where
    ''' 0 means no layer. eleDataLayer is handed to the builder and must not be Nothing whenever the
    ''' final record limit is below 1, because its owner document is then edited. dbInfo is used
    ''' only by cascading-list parameters.
    ''' </summary>
    Private Function GetDataLayer(ByRef ocAggregate As AHDataSourceColumn, ByRef alSQLParameters As ArrayList, Optional ByVal ReportType As ReportType = ReportType.SINGLE_REPORT, Optional ByVal Layer As Integer = 0,
                                  Optional ByVal bMultiLayerCrosstab As Boolean = False, Optional ByVal eleDataLayer As XmlElement = Nothing, Optional ByVal bIsActiveSQL As Boolean = False, Optional ByVal dbInfo As ahMetadata = Nothing) As String

        ' Inside this block, every member that starts with a dot, such as .DatabaseType, refers to
        ' the primary object's database.
        With Metadata.PrimaryObject.Database


            'Prepare ahSQLBuilderObject
            Dim ahSQLBuilderObject As ahSQLBuilder
            ' The builder takes the database dialect settings here, so all later Add calls render
            ' for that database, for example its quoting and its row-limit syntax.
            ahSQLBuilderObject = New ahSQLBuilder(.DatabaseType, .AdHocDBType, .UseANSI, .dbConnectionType)

            'Add record limit
            ahSQLBuilderObject.RecordLimit = Metadata.TopNSelect
            ' A preview limit of 0 means no preview cap, so the TopN setting stays unchanged.
            Dim iPreviewRowLimit As Integer = GetPreviewRowLimit(Metadata.PrimaryObject.Database)

            If myIsPreview And iPreviewRowLimit <> 0 Then
                ' The smaller limit wins, and a TopN of 0 counts as no limit. With TopN 500 and
                ' preview 100 the limit is 100. With TopN 0 and preview 100 it is 100. With TopN
                ' 50 and preview 100 it stays 50.
                If iPreviewRowLimit < Metadata.TopNSelect Or Metadata.TopNSelect = 0 Then
                    ahSQLBuilderObject.RecordLimit = iPreviewRowLimit
                End If
            End If

            ''Add distinct
            ahSQLBuilderObject.Distinct = Metadata.IsDistinct


            'Add aggregated columns for grouped report (loop behind grouped columns)
            Dim alLayerGroupByCol As ArrayList = Metadata.GetAllXGroupByColumns
            ' Stays Nothing unless this is not a multi-layer crosstab and Layer is greater than 0,
            ' because only then is one layer's column list picked out below.
            Dim alLayerList As ArrayList = Nothing

            ' Filled by the grouped-report branch, then refilled for the same Layer while sort
            ' columns are matched against aggregates.
            Dim alLayerAggregatedCol As ArrayList


            'There are two cases for multilayer crosstabs: one is the data layer for the entire crosstab and the other is for each subreport
            If bMultiLayerCrosstab Then
                ' For a multi-layer crosstab the list of crosstab layers replaces the X group-by
                ' layers. The sub-criteria loop near the end indexes into this list.
                alLayerGroupByCol = Metadata.GetAllCrosstabLayerColumns

            Else
                alLayerGroupByCol = Metadata.GetAllXGroupByColumns
                If Layer > 0 Then
                    ' Layer is 1-based, so Layer 1 selects element 0 of the group-by layer list.
                    alLayerList = CType(alLayerGroupByCol(Layer - 1), ArrayList)
                End If
            End If


            'or grouped reports do not require joins to aggregate tables (file or temporary tables)
            If ReportType = ReportType.GROUPED_REPORT Or ReportType = ReportType.GROUPED_SUB_REPORT Then
                'Add the groupby columns
                Dim xgCol As AHDataSourceColumn

                ' Each group-by column of the current layer becomes a GROUP BY entry under its
                ' unique alias.
                For Each xgCol In alLayerList
                    If IsNothing(ocAggregate) Then
                        ' The first group column becomes ocAggregate only if the caller passed
                        ' Nothing, so a value supplied by the caller is never overwritten.
                        ocAggregate = xgCol
                    End If
                    If xgCol.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Or xgCol.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                        ' Calculated and user-defined columns have no database column, so they are
                        ' grouped by their resolved expression and get "0" instead of a column ID.
                        ahSQLBuilderObject.AddGroupColumn("0", xgCol.ResolvedColumnDefinition, xgCol.DataType, xgCol.UniqueColumnAlias)
                    Else

                        ahSQLBuilderObject.AddGroupColumn(xgCol.ColumnID, xgCol.ResolvedColumnDefinition, xgCol.DataType, xgCol.UniqueColumnAlias)
                    End If
                Next


                ' These are the aggregated columns for the same layer, and each is emitted as an
                ' aggregate select column under its own alias.
                alLayerAggregatedCol = Metadata.GetXAggregatedColumns(Layer)

                For Each xaCol As AggregateColumn In alLayerAggregatedCol


                    Dim aggDatatype As System.Data.OleDb.OleDbType = xaCol.DataColumn.DataType
                    Dim aggAlias As String = xaCol.ColumnAlias
                    ' The name of the aggregation enum member, for example the member for a sum,
                    ' is passed as the SQL aggregate function text.
                    Dim aggName As String = [Enum].GetName(GetType(AggregateColumn.SQLAggregation), xaCol.Aggregation)
                    Select Case xaCol.DataColumn.ColumnType
                        Case AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED, AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED
                            ahSQLBuilderObject.AddSelectCalculatedColumn(xaCol.DataColumn.ResolvedColumnDefinition, aggDatatype, aggAlias, aggName)
                        Case Else
                            ahSQLBuilderObject.AddSelectColumn(xaCol.DataColumn.ResolvedColumnDefinition, aggDatatype, aggAlias, aggName)
                    End Select

                Next



            End If

#Region "Generate Columns"
            ''++++++++++++++++++++++++++++++++++++++++++++++++++++++
            'Sort out columns
            '                   group             detail
            ' crosstab data	    xaggregate        row
            ' crosstab sum      aggregate         column
            ' chart	            xgroup            data
            ' detail report     grouped
            ' grouped report    grouped and x-aggr
            ' sub reports       joined
            ' summary	        joined and aggr
            ''++++++++++++++++++++++++++++++++++++++++++++++++++++++
            'joined + aggr = summary
            'joined = everything else
            Dim alOrderedSelectCols As ArrayList
            ' Columns are visited in the order the metadata returns them.
            ' ShouldColumnBeAddedToQuery then decides which ones fit this report type and layer.
            alOrderedSelectCols = Metadata.SelectedColumns()

            For Each selectCol As AHDataSourceColumn In alOrderedSelectCols
                'This section of code iterates through the selected columns chosen through the User Interface
                Dim selectDatatype As System.Data.OleDb.OleDbType = selectCol.DataType
                Dim selectAlias As String = selectCol.UniqueColumnAlias
                If ShouldColumnBeAddedToQuery(selectCol, ReportType, Layer, False) Then
                    If IsNothing(ocAggregate) Then
                        ' The first selected column that gets added becomes ocAggregate if no
                        ' group column has already claimed it.
                        ocAggregate = selectCol
                    End If

                    Select Case selectCol.ColumnType
                        ' Statistical columns produce no SQL column in this query.
                        Case AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL

                        Case AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED
                            ahSQLBuilderObject.AddSelectColumn(selectCol.ResolvedColumnDefinition, selectDatatype, selectAlias)

                        Case AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED, AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED
                            ' The empty aggregate name means the expression is selected as is,
                            ' without an aggregate wrapper.
                            ahSQLBuilderObject.AddSelectCalculatedColumn(selectCol.ResolvedColumnDefinition, selectDatatype, selectAlias, "")

                        Case Else
                            ahSQLBuilderObject.AddSelectColumn(selectCol.ResolvedColumnDefinition, selectDatatype, selectAlias)

                    End Select


                End If
            Next

#End Region

            'Deal with order by columns. Order by always starts with the lowest level
            Dim alAllOrderCols As ArrayList
            alAllOrderCols = Metadata.GetOrderByColumns()

            Dim oOrdCol As OrderColumn
            For Each oOrdCol In alAllOrderCols

                ' Single reports and charts keep every sort column. Other report types keep only
                ' the sort columns whose data column is part of this query. Otherwise a grouped
                ' report falls through to the aggregate match below.
                If ReportType = ReportType.SINGLE_REPORT Or ReportType = ReportType.CHART Or ShouldColumnBeAddedToQuery(oOrdCol.DataColumn, ReportType, Layer, False) Then
                    'Non grouped order columns are shared by all data modes
                    Dim sOrdDef As String = oOrdCol.DataColumn.ResolvedColumnDefinition
                    Dim sOrdDatatype As System.Data.OleDb.OleDbType = oOrdCol.DataColumn.DataType
                    Dim sOrdAlias As String = oOrdCol.DataColumn.UniqueColumnAlias
                    Dim sOrdDirection As String = oOrdCol.Direction
                    ' Only the exact text "Descending" gives DESC. Any other direction, including
                    ' an empty one, sorts ascending.
                    sOrdDirection = IIf(sOrdDirection = "Descending", "DESC", "ASC")
                    ahSQLBuilderObject.AddSortColumn(sOrdDef, sOrdDatatype, sOrdAlias, sOrdDirection, True)

                ElseIf ReportType = ReportType.GROUPED_REPORT Or ReportType = ReportType.GROUPED_SUB_REPORT Then
                    'The report is grouped, esp. sub-report, need to look at aggregated columns instead
                    ' The reason to do this is because this is the SQL for the main report, the sub reports
                    ' will get it's own layer of group columns, but the sub-report must still adopt the sort
                    ' used in the main report, so we need to use the aggregation level columns here.


                    alLayerAggregatedCol = Metadata.GetXAggregatedColumns(Layer)
                    For Each xaCol As AggregateColumn In alLayerAggregatedCol
                        ' The match is by object reference, not by name, so only the very
                        ' AHDataSourceColumn instance used by the aggregate matches. Exit For
                        ' stops at the first match.
                        If xaCol.DataColumn Is oOrdCol.DataColumn Then
                            ' The qualified name is used as the sort expression, paired with the
                            ' aggregate's alias rather than the column's own alias, so the sort
                            ' refers to the aggregated output.
                            Dim sOrdDef As String = oOrdCol.DataColumn.QualifiedName
                            Dim sOrdDatatype As System.Data.OleDb.OleDbType = oOrdCol.DataColumn.DataType
                            Dim sOrdAlias As String = xaCol.ColumnAlias
                            Dim sOrdDirection As String = oOrdCol.Direction
                            sOrdDirection = IIf(sOrdDirection = "Descending", "DESC", "ASC")
                            ahSQLBuilderObject.AddSortColumn(sOrdDef, sOrdDatatype, sOrdAlias, sOrdDirection, True)
                            Exit For
                        End If

                    Next

                End If


            Next

            'If the report is grouped we will add the record count column here as well. This is also need for the
            'sparkline chart
            If ReportType = ReportType.GROUPED_REPORT Or ReportType = ReportType.GROUPED_SUB_REPORT Then
                ' Adds COUNT(*) as a group row count. Informix and PostgreSQL get the lowercase
                ' function name and alias, while every other database, DB2 included, gets the
                ' uppercase forms.
                If .DatabaseType = ahUtility.DatabaseType.DB_TYPE_INFORMIX Or .DatabaseType = ahUtility.DatabaseType.DB_TYPE_POSTGRESQL Then
                    ahSQLBuilderObject.AddSelectLiteral("*", "count", "ahgroupcnt")
                ElseIf .DatabaseType = ahUtility.DatabaseType.DB_TYPE_DB2 Then
                    ahSQLBuilderObject.AddSelectLiteral("*", "COUNT", "AHGROUPCNT")
                Else
                    ahSQLBuilderObject.AddSelectLiteral("*", "COUNT", "AHGROUPCNT")
                End If

            End If


            'If there are no columns then add the 'filler' column (PG/MY don't like queries without fields)
            If Not ahSQLBuilderObject.HasColumns Then
                ' Only runs when no column of any kind was added, so the SELECT still has one
                ' constant column.
                ahSQLBuilderObject.AddSelectLiteral("'Filler'", "", "ahFiller")
            End If

            ' *****************************************************
            'Add the tables to the sql object in ahQueryPath order.
            ' *****************************************************
            Dim alFromObjects As New ArrayList
            ' Adds the FROM tables and joins to the builder and fills alFromObjects. That list is
            ' needed later, because the admin criteria loop runs only over these objects.
            Metadata.GetFromClause(ahSQLBuilderObject, True, alFromObjects)

            'add the parameter clauses
            Dim ngPC As ngParameterCollection
            ngPC = Metadata.Parameters

            ' Only Fixed parameters become criteria here. The variables below copy the parameter's
            ' bit command, operator, values, ask flag and level into the criterion call.
            For Each ngP As ngParameter In ngPC
                ' Only fixed (column) parameters become criteria here. Other parameter types are ignored by
                ' this query.
                If ngP.ParamType = ngParameter.ParameterType.Fixed Then

                    Dim ngPR As String = ngP.BitCmd
                    Dim ngCmd As String = ngP.Operator.InvariantName
                    ' For "sl" controls the cascading operators are rewritten to plain equality.
                    ' Because ngCmd keeps the rewritten text, the cascading-list block further
                    ' down is reached only for parameters whose control type is not "sl".
                    If ngP.ControlType = "sl" Then
                        If ngCmd.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "in cascading list" Then
                            'the sql generated for In/not in cascading list
                            'is equal to type only
                            ngCmd = "Equal to"
                        ElseIf ngCmd.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "not in cascading list" Then
                            ngCmd = "Not equal to"
                        End If
                    End If

                    Dim ngPV As ArrayList = ngP.Values
                    Dim ngPA As Boolean = ngP.Ask
                    Dim ngPL As Integer = ngP.Level

                    ' Calculated and user-defined columns are wrapped as calculated expressions,
                    ' and the rest are wrapped as plain columns. Only the plain-column branch
                    ' handles cascading lists.
                    If ngP.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Or ngP.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                        Dim ngSCC As New SQLCalculatedColumn(ngP.Column.ResolvedColumnDefinition, ngP.Column.DataType)
                        ngSCC.FriendlyName = ngP.RuntimeParameterName
                        'crosstab prompts for informix cube
                        If ngP.Column.ParentObject.Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_INFORMIX And ngP.ControlType = "db" Then
                            ' For an Informix database with a "db" control, the IgnoreTime
                            ' argument is forced to True. Otherwise the parameter's own setting is
                            ' passed.
                            ahSQLBuilderObject.AddCriterion(ngSCC, ngPR, ngCmd, ngPV, ngPA, True, True, ngPL, ngP.OfferAllOption)
                        Else
                            ahSQLBuilderObject.AddCriterion(ngSCC, ngPR, ngCmd, ngPV, ngPA, True, ngP.IgnoreTime, ngPL, ngP.OfferAllOption)
                        End If

                    Else
                        Dim ngSC As New SQLColumn(ngP.Column.ResolvedColumnDefinition, ngP.Column.DataType)
                        ngSC.FriendlyName = ngP.RuntimeParameterName
                        'crosstab prompts for informix cube
                        If ngP.Column.ParentObject.Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_INFORMIX And ngP.ControlType = "db" Then
                            ahSQLBuilderObject.AddCriterion(ngSC, ngPR, ngCmd, ngPV, ngPA, True, True, ngPL, ngP.OfferAllOption)
                        Else
                            ahSQLBuilderObject.AddCriterion(ngSC, ngPR, ngCmd, ngPV, ngPA, True, ngP.IgnoreTime, ngPL, ngP.OfferAllOption)
                        End If

                        'cascading list parameters
                        If (ngCmd.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "in cascading list" Or ngCmd.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "not in cascading list") Then
                            ' The cascade needs at least one binding. Without one, the parameter
                            ' contributes only the single criterion above.
                            If Not IsNothing(ngP.CascadeFilterBinding) AndAlso ngP.CascadeFilterBinding.Count > 0 Then
                                Dim ahCascadeParam As ahCascadeParameter = Nothing
                                Dim compareTo As String = String.Empty
                                Dim parvalue As ngParamValue
                                ' The first parameter value is read as an integer ID that selects
                                ' the filter chain. dbInfo must be set on this path.
                                parvalue = ngP.Values(0)
                                Dim RefParamId As Integer = parvalue.Value
                                Dim ReportData As DataTable = dbInfo.GetFilterChain(RefParamId)
                                If ReportData.Rows.Count > 0 Then
                                    Dim ahop As New ahOperators()
                                    Dim SameTableList As New List(Of String)
                                    For Each ReportView As DataRow In ReportData.Rows
                                        ahCascadeParam = New ahCascadeParameter
                                        ahCascadeParam.ID = ReportView("FilterDetailID")
                                        Dim toupperid As Integer = ReportView("ValueColumnID")
                                        ' A chain row is used only when its ValueColumnID has a
                                        ' binding and that binding points to a real filter column,
                                        ' which means an ID greater than 0.
                                        If ngP.CascadeFilterBinding.ContainsKey(toupperid) Then
                                            If ngP.CascadeFilterBinding(toupperid).FilterColumnId > 0 Then
                                                ahCascadeParam.ValueColumn = dbInfo.GetColumnDetailsWithObject(ngP.CascadeFilterBinding(toupperid).FilterColumnId)
                                                If (Not IsNothing(ahCascadeParam.ValueColumn.ParentObject)) Then
                                                    ' Records the table of each bound filter column, so
                                                    ' the code can later detect whether the cascade
                                                    ' spans more than one table.
                                                    SameTableList.Add(ahCascadeParam.ValueColumn.ParentObject.UniqueObjectAlias)
                                                End If
                                                ahCascadeParam.Order = ReportView("FilterOrder")
                                                ahCascadeParam.CompareTo = compareTo
                                                Dim CascadesngSC As New SQLColumn(ahCascadeParam.ValueColumn.ResolvedColumnDefinition, ahCascadeParam.ValueColumn.DataType)
                                                CascadesngSC.FriendlyName = ahCascadeParam.RuntimeParameterName
                                                ' "in cascading list" compares with "=" and "not in
                                                ' cascading list" compares with "<>".
                                                Dim opertor As String = "="
                                                If Not ngCmd.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "in cascading list" Then
                                                    opertor = "<>"
                                                End If
                                                ' The row for the parameter's own column is skipped,
                                                ' because that column already got its criterion
                                                ' above.
                                                If Not ngP.Column.ColumnID = ReportView("ValueColumnID") Then
                                                    'crosstab prompts for informix cube
                                                    If ngP.Column.ParentObject.Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_INFORMIX And ngP.ControlType = "db" Then
                                                        ahSQLBuilderObject.AddCriterion(CascadesngSC, ngPR, ngCmd, ngPV, ngPA, True, True, ngPL, ngP.OfferAllOption)
                                                    Else
                                                        ' On this path the symbolic operator is passed
                                                        ' instead of ngCmd, and the ask flag is False, so
                                                        ' the extra cascade columns never prompt on their
                                                        ' own. The Informix "db" branch above keeps ngCmd
                                                        ' and the ask flag.
                                                        ahSQLBuilderObject.AddCriterion(CascadesngSC, ngPR, opertor, ngPV, False, True, ngP.IgnoreTime, ngPL, ngP.OfferAllOption)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                    Dim isJoin As Boolean = False
                                    ' The parameter's own table is added last. A single alias that
                                    ' differs from the first entry is enough to set isJoin.
                                    SameTableList.Add(ngP.Column.ParentObject.UniqueObjectAlias)
                                    For Each tablename As String In SameTableList
                                        If tablename <> SameTableList(0) Then
                                            isJoin = True
                                            Exit For
                                        End If
                                    Next
                                    ' Joins are resolved for the parameter's table only when the
                                    ' builder has no joins yet and the cascade touches more than
                                    ' one table. For example, aliases A and B give isJoin True,
                                    ' while A and A give False.
                                    If Not ahSQLBuilderObject.HasJoins Then
                                        If isJoin Then
                                            Dim parentobj As AHDataSourceObject = dbInfo.GetColumnDetailsWithObject(ngP.Column.ColumnID).ParentObject
                                            Dim NeedResolveTables As New ArrayList()
                                            NeedResolveTables.Add(parentobj)
                                            Metadata.PrimaryObject.AddJoinsToQuery(dbInfo, ahSQLBuilderObject, False, NeedResolveTables)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' ****************************************************
            ' Add additional subcriterion things for various cases
            ' ****************************************************

            If bMultiLayerCrosstab = False Then
                ' Drill-down sub-criteria that tie this query to the parent row's group values. A
                ' plain grouped report adds none.
                Select Case ReportType
                    Case ReportType.GROUPED_REPORT

                    Case ReportType.GROUPED_SUB_REPORT


                        'GroupedSubs
                        Dim iSubCriteria As Integer = 1
                        ' Grouped sub-reports start one layer above the current one. With Layer 3,
                        ' t takes the values 1 and 0. iSubCriteria keeps counting across all
                        ' columns, so the first column reads the token ahGroupByValue, the second
                        ' ahGroupByValue2, and so on.
                        For t As Integer = Layer - 2 To 0 Step -1
                            Dim oLayerList As ArrayList = CType(alLayerGroupByCol(t), ArrayList)

                            Dim oColProp As AHDataSourceColumn
                            For Each oColProp In oLayerList
                                Dim oFinalParam As New ArrayList
                                'Append and prepend our own bit
                                Dim bIsBoolColumn As Boolean = True
                                Dim bIsNumericColumn As Boolean = False


                                'handle the grouped sub reports for boolean columns
                                If oColProp.DataType = OleDb.OleDbType.Boolean Then
                                    Dim npvDefaultValue As ngParamValue
                                    If iSubCriteria > 1 Then
                                        npvDefaultValue = New ngParamValue
                                        npvDefaultValue.Value = "@Request.ahChangedValue" + iSubCriteria.ToString + "~"
                                        oFinalParam.Add(npvDefaultValue)


                                        Dim lpChangedValue As New LinkParam
                                        lpChangedValue.Name = "ahChangedValue" + iSubCriteria.ToString
                                        lpChangedValue.Value = "=iif(""@Request.ahGroupByValue" + iSubCriteria.ToString + "~""=""true"" OR ""@Request.ahGroupByValue" + iSubCriteria.ToString + "~""=""True"",1,0)"
                                        myDefaultParams.Add(lpChangedValue)
                                    Else
                                        npvDefaultValue = New ngParamValue
                                        npvDefaultValue.Value = "@Request.ahChangedValue~"
                                        oFinalParam.Add(npvDefaultValue)

                                        Dim lpChangedValue As New LinkParam
                                        lpChangedValue.Name = "ahChangedValue"
                                        lpChangedValue.Value = "=iif(""@Request.ahGroupByValue~""=""true"" OR ""@Request.ahGroupByValue~""=""True"",1,0)"
                                        myDefaultParams.Add(lpChangedValue)

                                    End If
                                    ' For boolean columns this flag is cleared, so neither the
                                    ' empty-value guard nor the null-match pair below is added for
                                    ' them.
                                    bIsBoolColumn = False
                                Else


                                    Dim npvDefaultValue As ngParamValue
                                    If iSubCriteria > 1 Then
                                        npvDefaultValue = New ngParamValue
                                        If ahUtility.GetDataCategory(oColProp.DataType) = ahUtility.DataCategory.Numeric Then
                                            ' Numeric columns get a leading "0" before the token.
                                            ' If the token is replaced by an empty string, the
                                            ' value becomes "0" instead of an empty number.
                                            npvDefaultValue.Value = "0@Request.ahGroupByValue" + iSubCriteria.ToString + "~"
                                            bIsNumericColumn = True
                                        Else
                                            npvDefaultValue.Value = "@Request.ahGroupByValue" + iSubCriteria.ToString + "~"
                                        End If

                                        oFinalParam.Add(npvDefaultValue)
                                    Else
                                        npvDefaultValue = New ngParamValue
                                        If ahUtility.GetDataCategory(oColProp.DataType) = ahUtility.DataCategory.Numeric Then
                                            npvDefaultValue.Value = "0@Request.ahGroupByValue~"
                                            bIsNumericColumn = True
                                        Else
                                            npvDefaultValue.Value = "@Request.ahGroupByValue~"
                                        End If

                                        oFinalParam.Add(npvDefaultValue)
                                    End If
                                    ' Every non-boolean column takes the null-match branch below,
                                    ' and numeric ones also take the empty-value guard.
                                    bIsBoolColumn = True

                                End If

                                Dim sFinalValue As String
                                ' sFinalValue uses the same numbering as the value token, so the
                                ' literal tests below check the same request value the equality
                                ' uses.
                                If iSubCriteria > 1 Then
                                    sFinalValue = "@Request.ahGroupByValue" + iSubCriteria.ToString + "~"
                                Else
                                    sFinalValue = "@Request.ahGroupByValue~"
                                End If


                                If oColProp.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Or oColProp.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                                    Dim oColDef As New SQLCalculatedColumn(oColProp.ResolvedColumnDefinition, oColProp.DataType)

                                    ' The literal '0' followed by the token is compared with '0'.
                                    ' If the token is empty the literal reads '0', so the "<> '0'"
                                    ' guard fails and the equality at level 2 no longer applies.
                                    If bIsBoolColumn And bIsNumericColumn Then
                                        Dim oEmptyUnknownGroupLiteral As New SQLLiteral("'0" + sFinalValue + "'")
                                        Dim alEmptyUnknownValue As New ArrayList
                                        Dim npvDefaultValue1 As ngParamValue
                                        npvDefaultValue1 = New ngParamValue
                                        npvDefaultValue1.Value = "0"
                                        alEmptyUnknownValue.Add(npvDefaultValue1)

                                        ahSQLBuilderObject.AddSubCriterion(oEmptyUnknownGroupLiteral, "And", "<>", alEmptyUnknownValue, False, False, False, 0)
                                        ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "=", oFinalParam, False, False, False, 2)

                                    Else
                                        ' Non-numeric columns get a plain equality at level 0 with
                                        ' no empty-value guard.
                                        ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "=", oFinalParam, False, False, False, 0)
                                    End If

                                    ' Adds an Or-branch: when the literal equals '0', meaning an
                                    ' empty value, the column must be null. This is how an empty
                                    ' group value selects the rows with a null group key.
                                    If bIsBoolColumn Then
                                        Dim oActiveUnknownGroupLiteral As New SQLLiteral("'0" + sFinalValue + "'")
                                        Dim alNullUnknownValue As New ArrayList
                                        Dim npvDefaultValue2 As ngParamValue
                                        npvDefaultValue2 = New ngParamValue
                                        npvDefaultValue2.Value = "0"
                                        alNullUnknownValue.Add(npvDefaultValue2)

                                        ahSQLBuilderObject.AddSubCriterion(oActiveUnknownGroupLiteral, "Or", "=", alNullUnknownValue, False, False, False, 1)
                                        ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "Is null", Nothing, False, False, False, 2)
                                    End If

                                Else

                                    ' Same sub-criteria as the calculated branch above, except the
                                    ' column is emitted as a plain column reference.
                                    Dim oColDef As New SQLColumn(oColProp.ResolvedColumnDefinition, oColProp.DataType)
                                    If bIsBoolColumn And bIsNumericColumn Then
                                        Dim oEmptyUnknownGroupLiteral As New SQLLiteral("'0" + sFinalValue + "'")
                                        Dim alEmptyUnknownValue As New ArrayList
                                        Dim npvDefaultValue1 As ngParamValue
                                        npvDefaultValue1 = New ngParamValue
                                        npvDefaultValue1.Value = "0"
                                        alEmptyUnknownValue.Add(npvDefaultValue1)

                                        ahSQLBuilderObject.AddSubCriterion(oEmptyUnknownGroupLiteral, "And", "<>", alEmptyUnknownValue, False, False, False, 0)
                                        ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "=", oFinalParam, False, False, False, 2)

                                    Else
                                        ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "=", oFinalParam, False, False, False, 0)
                                    End If

                                    If bIsBoolColumn Then
                                        Dim oActiveUnknownGroupLiteral As New SQLLiteral("'0" + sFinalValue + "'")
                                        Dim alNullUnknownValue As New ArrayList
                                        Dim npvDefaultValue2 As ngParamValue
                                        npvDefaultValue2 = New ngParamValue
                                        npvDefaultValue2.Value = "0"
                                        alNullUnknownValue.Add(npvDefaultValue2)

                                        ahSQLBuilderObject.AddSubCriterion(oActiveUnknownGroupLiteral, "Or", "=", alNullUnknownValue, False, False, False, 1)
                                        ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "Is null", Nothing, False, False, False, 2)
                                    End If

                                End If
                                ' Increments once per column, not once per layer, which keeps the
                                ' token suffixes unique across layers.
                                iSubCriteria = iSubCriteria + 1
                            Next

                        Next

                    ' Plain sub-reports include the current layer as well. With Layer 2, where
                    ' layer index 1 holds columns A and B and index 0 holds C, the tokens are A
                    ' ahGroupByValue, B ahGroupByValue2 and C ahGroupByValue3.
                    Case ReportType.SUB_REPORT


                        'SubReports
                        Dim iSubCriteria As Integer = 1
                        For t As Integer = Layer - 1 To 0 Step -1
                            Dim oLayerList As ArrayList = CType(alLayerGroupByCol(t), ArrayList)
                            Dim fv As String
                            Dim oColProp As AHDataSourceColumn
                            For Each oColProp In oLayerList
                                Dim oFinalParam As New ArrayList

                                Dim bIsBoolColumn As Boolean = True
                                Dim bIsNumericColumn As Boolean = False

                                ' Boolean handling matches the grouped sub-report case: an
                                ' ahChangedValue token plus an iif LinkParam in myDefaultParams,
                                ' and the flag cleared so the null checks are skipped.
                                If oColProp.DataType = OleDb.OleDbType.Boolean Then
                                    Dim npvDefaultValue As ngParamValue
                                    If iSubCriteria > 1 Then
                                        npvDefaultValue = New ngParamValue
                                        npvDefaultValue.Value = "@Request.ahChangedValue" + iSubCriteria.ToString + "~"
                                        oFinalParam.Add(npvDefaultValue)

                                        Dim lpChangedValue As New LinkParam
                                        lpChangedValue.Name = "ahChangedValue" + iSubCriteria.ToString
                                        lpChangedValue.Value = "=iif(""@Request.ahGroupByValue" + iSubCriteria.ToString + "~""=""true"" OR ""@Request.ahGroupByValue" + iSubCriteria.ToString + "~""=""True"",1,0)"
                                        myDefaultParams.Add(lpChangedValue)
                                    Else
                                        npvDefaultValue = New ngParamValue
                                        npvDefaultValue.Value = "@Request.ahChangedValue~"
                                        oFinalParam.Add(npvDefaultValue)

                                        Dim lpChangedValue As New LinkParam
                                        lpChangedValue.Name = "ahChangedValue"
                                        lpChangedValue.Value = "=iif(""@Request.ahGroupByValue~""=""true"" OR ""@Request.ahGroupByValue~""=""True"",1,0)"
                                        myDefaultParams.Add(lpChangedValue)
                                    End If
                                    bIsBoolColumn = False
                                Else
                                    Dim npvDefaultValue As ngParamValue
                                    If iSubCriteria > 1 Then
                                        npvDefaultValue = New ngParamValue
                                        ' As in the grouped case, numeric columns get a "0" prefix
                                        ' and turn on the empty-value guard below.
                                        If ahUtility.GetDataCategory(oColProp.DataType) = ahUtility.DataCategory.Numeric Then
                                            npvDefaultValue.Value = "0@Request.ahGroupByValue" + iSubCriteria.ToString + "~"
                                            bIsNumericColumn = True
                                        Else
                                            npvDefaultValue.Value = "@Request.ahGroupByValue" + iSubCriteria.ToString + "~"
                                        End If

                                        oFinalParam.Add(npvDefaultValue)
                                    Else
                                        npvDefaultValue = New ngParamValue
                                        If ahUtility.GetDataCategory(oColProp.DataType) = ahUtility.DataCategory.Numeric Then
                                            npvDefaultValue.Value = "0@Request.ahGroupByValue~"
                                            bIsNumericColumn = True
                                        Else
                                            npvDefaultValue.Value = "@Request.ahGroupByValue~"
                                        End If

                                        oFinalParam.Add(npvDefaultValue)
                                    End If
                                    bIsBoolColumn = True
                                End If

                                ' fv has the same role as sFinalValue in the grouped case: it is
                                ' the bare request token used inside the '0' literals.
                                If iSubCriteria > 1 Then
                                    fv = "@Request.ahGroupByValue" + iSubCriteria.ToString + "~"
                                Else
                                    fv = "@Request.ahGroupByValue~"
                                End If

                                ' Calculated and user-defined columns are compared by expression.
                                ' The criteria pattern is the same as the grouped sub-report one.
                                If oColProp.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Or oColProp.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                                    Dim oColDef As New SQLCalculatedColumn(oColProp.ResolvedColumnDefinition, oColProp.DataType)

                                    If bIsBoolColumn And bIsNumericColumn Then
                                        Dim oEmptyUnknownGroupLiteral As New SQLLiteral("'0" + fv + "'")
                                        Dim alEmptyUnknownValue As New ArrayList
                                        Dim npvDefaultValue1 As ngParamValue
                                        npvDefaultValue1 = New ngParamValue
                                        npvDefaultValue1.Value = "0"
                                        alEmptyUnknownValue.Add(npvDefaultValue1)

                                        ahSQLBuilderObject.AddSubCriterion(oEmptyUnknownGroupLiteral, "And", "<>", alEmptyUnknownValue, False, False, False, 0)
                                        ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "=", oFinalParam, False, False, False, 2)

                                    Else
                                        ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "=", oFinalParam, False, False, False, 0)
                                    End If

                                    If bIsBoolColumn Then
                                        Dim oActiveUnknownGroupLiteral As New SQLLiteral("'0" + fv + "'")
                                        Dim alNullUnknownValue As New ArrayList
                                        Dim npvDefaultValue2 As ngParamValue
                                        npvDefaultValue2 = New ngParamValue
                                        npvDefaultValue2.Value = "0"
                                        alNullUnknownValue.Add(npvDefaultValue2)

                                        ahSQLBuilderObject.AddSubCriterion(oActiveUnknownGroupLiteral, "Or", "=", alNullUnknownValue, False, False, False, 1)
                                        ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "Is null", Nothing, False, False, False, 2)
                                    End If
                                Else
                                    ' Plain-column counterpart: the optional empty guard, then the
                                    ' equality, then the Or-branch for a null column when the
                                    ' value is empty.
                                    Dim oColDef As New SQLColumn(oColProp.ResolvedColumnDefinition, oColProp.DataType)
                                    If bIsBoolColumn And bIsNumericColumn Then
                                        Dim oEmptyUnknownGroupLiteral As New SQLLiteral("'0" + fv + "'")
                                        Dim alEmptyUnknownValue As New ArrayList
                                        Dim npvDefaultValue1 As ngParamValue
                                        npvDefaultValue1 = New ngParamValue
                                        npvDefaultValue1.Value = "0"
                                        alEmptyUnknownValue.Add(npvDefaultValue1)

                                        ahSQLBuilderObject.AddSubCriterion(oEmptyUnknownGroupLiteral, "And", "<>", alEmptyUnknownValue, False, False, False, 0)
                                        ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "=", oFinalParam, False, False, False, 2)

                                    Else
                                        ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "=", oFinalParam, False, False, False, 0)

                                    End If

                                    If bIsBoolColumn Then

                                        Dim oActiveUnknownGroupLiteral As New SQLLiteral("'0" + fv + "'")
                                        Dim alNullUnknownValue As New ArrayList
                                        Dim npvDefaultValue2 As ngParamValue
                                        npvDefaultValue2 = New ngParamValue
                                        npvDefaultValue2.Value = "0"
                                        alNullUnknownValue.Add(npvDefaultValue2)

                                        ahSQLBuilderObject.AddSubCriterion(oActiveUnknownGroupLiteral, "Or", "=", alNullUnknownValue, False, False, False, 1)
                                        ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "Is null", Nothing, False, False, False, 2)


                                    End If
                                End If
                                ' One step per column, so suffixes keep counting across the
                                ' layers.
                                iSubCriteria += 1
                            Next

                        Next

                End Select
            Else ' For Multi-layer crosstabs
                'If it is multilayer, we need to add the extra criteria to the posted column
                'comparing against the #Params in request
                Dim iSubCriteria As Integer = 1
                ' Multi-layer crosstabs walk the crosstab layers from Layer-1 down to 0. Each
                ' column gets only an equality against its numbered token, with no numeric prefix
                ' and no null or empty handling.
                For t As Integer = Layer - 1 To 0 Step -1
                    Dim oLayerList As ArrayList = CType(alLayerGroupByCol(t), ArrayList)
                    Dim oColProp As AHDataSourceColumn
                    For Each oColProp In oLayerList
                        Dim oFinalParam As New ArrayList


                        ' Boolean crosstab columns still go through the ahChangedValue conversion
                        ' and add their iif LinkParam to myDefaultParams.
                        If oColProp.DataType = OleDb.OleDbType.Boolean Then
                            Dim npvDefaultValue As ngParamValue
                            If iSubCriteria > 1 Then
                                npvDefaultValue = New ngParamValue
                                npvDefaultValue.Value = "@Request.ahChangedValue" + iSubCriteria.ToString + "~"
                                oFinalParam.Add(npvDefaultValue)

                                Dim lpChangedValue As New LinkParam
                                lpChangedValue.Name = "ahChangedValue" + iSubCriteria.ToString
                                lpChangedValue.Value = "=iif(""@Request.ahGroupByValue" + iSubCriteria.ToString + "~""=""true"" OR ""@Request.ahGroupByValue" + iSubCriteria.ToString + "~""=""True"",1,0)"
                                myDefaultParams.Add(lpChangedValue)
                            Else
                                npvDefaultValue = New ngParamValue
                                npvDefaultValue.Value = "@Request.ahChangedValue~"
                                oFinalParam.Add(npvDefaultValue)

                                Dim lpChangedValue As New LinkParam
                                lpChangedValue.Name = "ahChangedValue"
                                lpChangedValue.Value = "=iif(""@Request.ahGroupByValue~""=""true"" OR ""@Request.ahGroupByValue~""=""True"",1,0)"
                                myDefaultParams.Add(lpChangedValue)
                            End If
                        Else
                            Dim npvDefaultValue As ngParamValue
                            If iSubCriteria > 1 Then
                                npvDefaultValue = New ngParamValue
                                npvDefaultValue.Value = "@Request.ahGroupByValue" + iSubCriteria.ToString + "~"
                                oFinalParam.Add(npvDefaultValue)
                            Else
                                npvDefaultValue = New ngParamValue
                                npvDefaultValue.Value = "@Request.ahGroupByValue~"
                                oFinalParam.Add(npvDefaultValue)
                            End If

                        End If

                        ' Calculated and user-defined columns compare their resolved expression.
                        ' Other columns compare their resolved column definition.
                        If oColProp.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Or oColProp.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                            Dim oColDef As New SQLCalculatedColumn(oColProp.ResolvedColumnDefinition, oColProp.DataType)

                            ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "=", oFinalParam, False, False, False, 0)
                        Else
                            Dim oColDef As New SQLColumn(oColProp.ResolvedColumnDefinition, oColProp.DataType)

                            ahSQLBuilderObject.AddSubCriterion(oColDef, "And", "=", oFinalParam, False, False, False, 0)
                        End If
                        iSubCriteria += 1
                    Next

                Next

            End If '  If (Not bMultiLayerCrosstab)

            ' mySettings is read just below and again for the request filter, so it is initialized
            ' first.
            InitiateMySettings()
            Dim myIncludeNulls As Boolean = mySettings.IncludeNullsInFixedParameters
            Dim myAdminIncludeNulls As Boolean = False

            'add the admin criteria
            Dim dso As AHDataSourceObject
            ' Admin parameters are attached per table that actually appears in the FROM clause,
            ' tagged with that object's key.
            For Each dso In alFromObjects

                Dim adminPC As ngParameterCollection
                adminPC = dso.AdminParameters
                ' Nulls are included for admin criteria only when the global fixed-parameter
                ' setting and the object's own flag are both True.
                If myIncludeNulls = True Then
                    myAdminIncludeNulls = dso.IncludeNullsInAdminParams
                Else
                    myAdminIncludeNulls = False
                End If

                For Each p As ngParameter In adminPC

                    ' Only user-defined columns are wrapped as calculated expressions here. Every
                    ' other column type, calculated included, takes the plain SQLColumn path.
                    If p.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                        Dim ngSCC As New SQLCalculatedColumn(p.Column.ResolvedColumnDefinition, p.Column.DataType)

                        Dim sBitCmd As String = p.BitCmd
                        Dim sOper As String = p.Operator.InvariantName
                        Dim alValues As ArrayList = p.Values
                        Dim intLevel As Integer = p.Level
                        Dim bNeg As Boolean = False

                        'pass in include nulls
                        ahSQLBuilderObject.AddAdminCriterion(ngSCC, sBitCmd, sOper, alValues, bNeg, False, p.IgnoreTime, intLevel, dso.ObjectKey, myAdminIncludeNulls)

                    Else
                        ' Admin criteria are never negated here and always carry the object key
                        ' and the combined include-nulls flag.
                        Dim ngSCC As New SQLColumn(p.Column.ResolvedColumnDefinition, p.Column.DataType)

                        Dim sBitCmd As String = p.BitCmd
                        Dim sOper As String = p.Operator.InvariantName
                        Dim alValues As ArrayList = p.Values
                        Dim intLevel As Integer = p.Level
                        Dim bNeg As Boolean = False

                        'pass in include nulls
                        ahSQLBuilderObject.AddAdminCriterion(ngSCC, sBitCmd, sOper, alValues, bNeg, False, p.IgnoreTime, intLevel, dso.ObjectKey, myAdminIncludeNulls)

                    End If

                Next

            Next


            Dim sDataLayerSQL As String

            ' Renders the whole SQL statement. Every criterion, column and join must be added
            ' before this call.
            sDataLayerSQL = ahSQLBuilderObject.Output(eleDataLayer, bIsActiveSQL)


            ' The parameter list is collected from the builder after Output, and it replaces
            ' whatever list the caller passed in.
            alSQLParameters = ahSQLBuilderObject.GetSQLParameters()

            ' With no effective limit, the ahRecordLimit feature is removed from the document that
            ' owns eleDataLayer.
            If ahSQLBuilderObject.RecordLimit < 1 Then
                Dim eleDataLayerTopLevel As XmlDocument
                eleDataLayerTopLevel = eleDataLayer.OwnerDocument()

                Me.subRemoveFeature(eleDataLayerTopLevel, "ahRecordLimit")
            End If

            ' Splices the @Session.ahQueryFilter~ token into the SQL text. The searches are
            ' case-sensitive and need the upper-case keywords with a space on each side.
            If mySettings.UseRequestFilter Then
                'Session filter to sql selects
                'insert "where" or put "(" after where and add @Session.ahQueryFilter~ before " order by "

                Dim iPosWhere As Integer = sDataLayerSQL.IndexOf(" WHERE ")
                Dim iPosSetRowCount As Integer = sDataLayerSQL.IndexOf("; SET ROWCOUNT 0;")
                Dim iPosOrder As Integer = sDataLayerSQL.IndexOf(" ORDER BY ")
                Dim iPosGroup As Integer = sDataLayerSQL.IndexOf(" GROUP BY ")
                Dim iPosEnd As Integer = sDataLayerSQL.Length
                ' Later checks override earlier ones, so the end position is GROUP BY if present,
                ' else ORDER BY, else the row-count reset, else the end of the text.
                If iPosSetRowCount <> -1 Then iPosEnd = iPosSetRowCount
                If iPosOrder <> -1 Then iPosEnd = iPosOrder
                If iPosGroup <> -1 Then iPosEnd = iPosGroup

                ' Without a WHERE, the text " WHERE 1=1 " plus the token is inserted. For example,
                ' "SELECT a FROM t ORDER BY a" becomes "SELECT a FROM t WHERE 1=1
                ' @Session.ahQueryFilter~  ORDER BY a".
                If iPosWhere = -1 Then
                    'no where, insert where 1=1 before end pos
                    sDataLayerSQL = sDataLayerSQL.Insert(iPosEnd, " WHERE 1=1 @Session.ahQueryFilter~ ")
                Else
                    'where present, insert "(" after "where" and ")" before iPosEnd
                    iPosWhere += 7 ' length of " WHERE "
                    ' The closing part is inserted first because it lies after the WHERE.
                    ' Inserting it first keeps iPosWhere valid. For example, "... WHERE x=1 ORDER
                    ' BY a" becomes "... WHERE  (x=1) @Session.ahQueryFilter~  ORDER BY a".
                    sDataLayerSQL = sDataLayerSQL.Insert(iPosEnd, ") @Session.ahQueryFilter~ ")
                    sDataLayerSQL = sDataLayerSQL.Insert(iPosWhere, " (")

                End If

            End If

            ' The returned SQL may still contain @Request and @Session tokens, which this method
            ' leaves as literal text.
            Return sDataLayerSQL
        End With 'End of Primary object database.

    End Function

End Class
