' Fills the report definition's DataLayer element with ID ahDataLayer with its SQL Source,
' parameters, connection and statistical columns. DefineDataLayer takes the SQL from GetDataLayer,
' or hands the work to DefineInfoDataLayer when the primary object uses info joins.
' DefineDataPreview builds a preview query itself with ahSQLBuilder, and also fills the DataTable
' from a prototype column. subConvertDataLayersToActiveSQL is a separate pass over a finished
' report element: when the ahUseActiveSQL setting is True, it rewrites SQL data layers and their
' child filters into ActiveSQL equivalents. All three read the class's shared Metadata,
' myIsPreview and settings state.
Imports System.Xml
Imports System.Web
Imports System.Data.OleDb
Imports ahDataEngineNET20
Imports rdRichReport
Imports ahDBAdmin
Imports RDTaskScheduler
Imports ImportLibrary

Partial Public Class NewReportBuilder

    ''' <summary>
    ''' Fills the existing ahDataLayer element found in xmlDoc instead of creating one, so the
    ''' template must already contain it, and returns that same element. Statistical columns are
    ''' added after the Source and parameters. For table content the data source ID is also recorded
    ''' in ProcessedDataLayers.
    ''' </summary>
    Private Function DefineDataLayer(ByRef DBInfo As ahMetadata, ByRef xmlDoc As XmlDocument, Optional ByVal ReportType As ReportType = NewReportBuilder.ReportType.SINGLE_REPORT, Optional ByVal Layer As Integer = 0, Optional ByVal bMultiLayerCrosstab As Boolean = False, Optional ByVal bIsActiveSQL As Boolean = False, Optional ByVal usesCrossTab As Boolean = False) As XmlElement

        Dim eleDataLayer As XmlElement = xmlDoc.SelectSingleNode("//*/DataLayer[@ID='ahDataLayer']")
        Dim GoActiveSQL As Boolean = False
        ' Any setting value other than exactly "True" counts as off. The layer type is changed
        ' only when the requested mode differs from the setting: for example, setting "True" with
        ' bIsActiveSQL False passes False to UpdateDataLayerType.
        Dim sValue As String = ahUtility.NewSettings.GetAdHocSetting("ahUseActiveSQL", "")
        If sValue = "True" Then GoActiveSQL = True
        If GoActiveSQL <> bIsActiveSQL Then UpdateDataLayerType(eleDataLayer, bIsActiveSQL)

        Dim sqlCol As AHDataSourceColumn = Nothing
        Dim eleCrossFilter As XmlElement = Nothing

        Dim sc As AHDataSourceColumn

        ' Info-join sources build the layer through DefineInfoDataLayer and skip the branch below,
        ' so Source, parameters and ConnectionID are left to that method.
        If Metadata.PrimaryObject.UseInfoJoins Then
            DefineInfoDataLayer(DBInfo, sqlCol, eleDataLayer, ReportType, Layer, bMultiLayerCrosstab, usesCrossTab)
        Else
            Dim arrParams As ArrayList
            Dim sSource As String

            arrParams = New ArrayList

            ' GetDataLayer returns the SQL text and adds the parameters it used to arrParams,
            ' which is why a fresh list is passed in.
            sSource = GetDataLayer(sqlCol, arrParams, ReportType, Layer, bMultiLayerCrosstab, eleDataLayer, bIsActiveSQL, DBInfo)
            eleDataLayer.SetAttribute("Source", sSource)
            ' Parameters are inserted ahead of the layer's current first child, so they come
            ' before whatever the template already holds.
            If arrParams.Count > 0 Then SetDataLayerParameters(eleDataLayer, arrParams, False, False, eleDataLayer.FirstChild)
            Dim db As DatabaseConnection = Metadata.PrimaryObject.Database

            ' Preview runs take their connection from GetPreviewConnectionID. Otherwise the
            ' database's own ID is used.
            If myIsPreview = True Then
                eleDataLayer.SetAttribute("ConnectionID", GetPreviewConnectionID(db))
            Else
                eleDataLayer.SetAttribute("ConnectionID", db.ID.ToString)
            End If

            ' For Informix and PostgreSQL, the group-count label's caption is pointed at the
            ' lowercase ahgroupcnt data token, if the template has that label.
            If db.DatabaseType = ahUtility.DatabaseType.DB_TYPE_INFORMIX OrElse db.DatabaseType = ahUtility.DatabaseType.DB_TYPE_POSTGRESQL Then
                Dim eleRecCnt As XmlElement = xmlDoc.SelectSingleNode("//Label[@ID='colGroupCnt']")
                If Not IsNothing(eleRecCnt) Then eleRecCnt.SetAttribute("Caption", "@Data.ahgroupcnt~ Rows")
            End If

        End If
        ' Looked up after the Source is built, so a CrosstabFilter added by GetDataLayer or
        ' DefineInfoDataLayer is found here.
        eleCrossFilter = eleDataLayer.SelectSingleNode("CrosstabFilter")

        For Each sc In Me.Metadata.StatisticalColumns
            Dim eleNewColumn As XmlElement = Nothing
            ' Rank and Percentile write the enum name as RankType. ReverseRank is written as
            ' RankType Rank with ReverseRank True. Running totals and difference columns are
            ' flagged to recalculate after sorting.
            Select Case sc.FunctionType
                Case AHDataSourceColumn.StatisticalFunction.Rank
                    eleNewColumn = xmlDoc.CreateElement("RankColumn")
                    eleNewColumn.SetAttribute("RankType", sc.FunctionType.ToString)
                    eleNewColumn.SetAttribute("ReverseRank", "False")
                Case AHDataSourceColumn.StatisticalFunction.ReverseRank
                    eleNewColumn = xmlDoc.CreateElement("RankColumn")
                    eleNewColumn.SetAttribute("RankType", "Rank")
                    eleNewColumn.SetAttribute("ReverseRank", "True")
                Case AHDataSourceColumn.StatisticalFunction.Percentile
                    eleNewColumn = xmlDoc.CreateElement("RankColumn")
                    eleNewColumn.SetAttribute("RankType", sc.FunctionType.ToString)
                    eleNewColumn.SetAttribute("ReverseRank", "False")
                Case AHDataSourceColumn.StatisticalFunction.RunningTotal
                    eleNewColumn = xmlDoc.CreateElement("RunningTotalColumn")
                    eleNewColumn.SetAttribute("ReCalculateAfterSort", "True")
                Case AHDataSourceColumn.StatisticalFunction.DifferenceColumn
                    eleNewColumn = xmlDoc.CreateElement("DifferenceColumn")
                    eleNewColumn.SetAttribute("ReCalculateAfterSort", "True")
            End Select
            ' The column's unique alias becomes the element ID, and its resolved definition names
            ' the data column it works on.
            eleNewColumn.SetAttribute("ID", sc.UniqueColumnAlias)
            eleNewColumn.SetAttribute("DataColumn", sc.ResolvedColumnDefinition)
            ' When a CrosstabFilter exists, each statistical column goes just before it in
            ' document order; without one the column is appended at the end.
            If IsNothing(eleCrossFilter) = False Then

                eleDataLayer.InsertBefore(eleNewColumn, eleCrossFilter)
            Else
                eleDataLayer.AppendChild(eleNewColumn)
            End If
        Next

        eleDataLayer.SetAttribute("HandleQuotesInTokens", "True")

        ' Appends the ID followed by a comma, so the list reads like "12,15," and grows by one
        ' entry on every table-content call.
        If Me.Metadata.ActiveContentType = ahUtility.ContentType.CT_Table Then ProcessedDataLayers &= Metadata.DataSourceID & ","

        Return eleDataLayer
    End Function

    ''' <summary>
    ''' Does nothing unless ahUseActiveSQL is exactly "True". Each SQL-typed DataLayer under eleRpt
    ''' whose SetDLType is absent, empty or "True" is retyped to ActiveSQL, and its recognized
    ''' children are replaced by Sql-prefixed counterparts. A layer with any other SetDLType value
    ''' stays plain SQL.
    ''' </summary>
    Private Sub subConvertDataLayersToActiveSQL(ByVal eleRpt As XmlElement)

        Dim oSettings As New ahSettings
        Dim sUseActiveSQL As String
        sUseActiveSQL = oSettings.GetAdHocSetting("ahUseActiveSQL", "")
        If sUseActiveSQL = "True" Then
            Dim eleDL As XmlElement
            For Each eleDL In eleRpt.SelectNodes(".//DataLayer[@Type='SQL']")
                ' GetAttribute returns an empty string for a missing attribute, and VB treats an
                ' empty string as equal to Nothing, so an absent SetDLType counts as opting in.
                If eleDL.GetAttribute("SetDLType") = Nothing OrElse eleDL.GetAttribute("SetDLType") = "True" Then

                    eleDL.SetAttribute("Type", "ActiveSQL")
                    Dim eleFilt As XmlElement
                    ' Each recognized child produces a new element appended to the layer, and the
                    ' original is only marked ahRemove. The actual removals happen in the loop
                    ' below, not during this iteration.
                    For Each eleFilt In eleDL.SelectNodes("*")
                        Dim eleNew As XmlElement = Nothing
                        Select Case eleFilt.Name
                            Case "CalculatedColumn"
                                eleNew = eleDL.OwnerDocument.CreateElement("SqlCalculatedColumn")
                                eleDL.AppendChild(eleNew)
                                eleNew.SetAttribute("SqlFormula", eleFilt.GetAttribute("Formula"))
                            Case "SortFilter"
                                eleNew = eleDL.OwnerDocument.CreateElement("SqlSort")
                                ' A sort is not carried over when the layer already has an
                                ' SqlCrosstab or an SqlSort on the same column. eleNew is still
                                ' set, though, so the original SortFilter is marked for removal
                                ' and that sort is dropped: two SortFilters on one column leave a
                                ' single SqlSort.
                                If IsNothing(eleDL.SelectSingleNode("SqlCrosstab | SqlSort[@SortColumn='" & eleFilt.GetAttribute("SortColumn") & "']")) Then

                                    eleDL.AppendChild(eleNew)
                                    eleNew.SetAttribute("SortColumn", eleFilt.GetAttribute("SortColumn"))
                                    eleNew.SetAttribute("SortSequence", eleFilt.GetAttribute("SortSequence"))
                                End If
                            Case "ConditionFilter"

                                ' Converts by renaming inside the serialized XML text, so nested
                                ' CompareFilter children are renamed as well and the Condition
                                ' attribute becomes SqlExpression. The text is parsed in a scratch
                                ' document and then imported so the node belongs to the report
                                ' document.
                                Dim sFilter As String = eleFilt.OuterXml
                                sFilter = sFilter.Replace("ConditionFilter", "SqlConditionFilter")
                                sFilter = sFilter.Replace("CompareFilter", "SqlCompareFilter")
                                sFilter = sFilter.Replace("Condition=""", "SqlExpression=""")
                                Dim xdoc As New XmlDocument
                                xdoc.LoadXml(sFilter)
                                eleNew = eleDL.OwnerDocument.ImportNode(xdoc.DocumentElement, True)
                                eleDL.AppendChild(eleNew)
                                eleNew.RemoveAttribute("IncludeCondition")
                            Case "GroupFilter"
                                ' Uses the same text-rename approach: the group element becomes
                                ' SqlGroup, and its nested GroupAggregateColumn children become
                                ' SqlAggregateColumn.
                                Dim sFilter As String = eleFilt.OuterXml
                                sFilter = sFilter.Replace("GroupFilter", "SqlGroup")
                                sFilter = sFilter.Replace("GroupAggregateColumn", "SqlAggregateColumn")
                                Dim xdoc As New XmlDocument
                                xdoc.LoadXml(sFilter)
                                eleNew = eleDL.OwnerDocument.ImportNode(xdoc.DocumentElement, True)
                                eleDL.AppendChild(eleNew)
                                eleNew.RemoveAttribute("IncludeCondition")
                            Case "AggregateColumn"
                                eleNew = eleDL.OwnerDocument.CreateElement("SqlAggregateColumn")
                                eleDL.AppendChild(eleNew)
                                eleNew.SetAttribute("AggregateColumn", eleFilt.GetAttribute("AggregateColumn"))
                                eleNew.SetAttribute("AggregateFunction", eleFilt.GetAttribute("AggregateFunction"))
                            Case "TimePeriodColumn"
                                eleNew = eleDL.OwnerDocument.CreateElement("SqlTimePeriodColumn")
                                eleDL.AppendChild(eleNew)
                                eleNew.SetAttribute("AggregateColumn", eleFilt.GetAttribute("AggregateColumn"))
                                eleNew.SetAttribute("AggregateFunction", eleFilt.GetAttribute("AggregateFunction"))
                                eleNew.SetAttribute("ID", eleFilt.GetAttribute("ID"))
                                eleNew.SetAttribute("DataColumn", eleFilt.GetAttribute("DataColumn"))
                                Dim sTP As String = String.Empty
                                ' FirstDayOfYear maps to Year. Every other period name is passed
                                ' through unchanged.
                                Select Case eleFilt.GetAttribute("TimePeriod")
                                    Case "FirstDayOfYear"
                                        sTP = "Year"
                                    Case Else
                                        sTP = eleFilt.GetAttribute("TimePeriod")
                                End Select
                                eleNew.SetAttribute("TimePeriod", sTP)
                                eleNew.SetAttribute("DateGroupByOperator", eleFilt.GetAttribute("DateGroupByOperator"))
                            Case "CrosstabFilter"
                                eleNew = eleDL.OwnerDocument.CreateElement("SqlCrosstab")
                                eleDL.AppendChild(eleNew)
                                eleNew.SetAttribute("CrosstabValueFunction", eleFilt.GetAttribute("CrosstabValueFunction"))
                                eleNew.SetAttribute("CrosstabValueColumn", eleFilt.GetAttribute("CrosstabValueColumn"))
                                eleNew.SetAttribute("CrosstabLabelColumn", eleFilt.GetAttribute("CrosstabLabelColumn"))
                                eleNew.SetAttribute("CrosstabColumn", eleFilt.GetAttribute("CrosstabColumn"))
                            Case Else
                                ' Children this pass does not convert are flagged to move behind
                                ' the new Sql elements. Elements already stamped
                                ' ahActiveSqlConverted, including ones appended earlier in this
                                ' pass, are left where they are.
                                If eleFilt.HasAttribute("ahActiveSqlConverted") = False Then
                                    eleFilt.SetAttribute("ahMoveToEnd", "True")
                                End If
                        End Select

                        ' The replacement keeps the original's ID. Its ahActiveSqlConverted stamp
                        ' stops it from being flagged for moving later on.
                        If IsNothing(eleNew) = False Then
                            eleNew.SetAttribute("ID", eleFilt.GetAttribute("ID"))
                            eleNew.SetAttribute("ahActiveSqlConverted", "True")
                            eleFilt.SetAttribute("ahRemove", "True")
                        End If

                    Next

                    ' Handles one flagged child per pass until none remain. Removed children are
                    ' dropped. Moved children are re-appended and lose their flag, which lets the
                    ' loop end. Because the first flagged node is taken each time, moved children
                    ' keep their original relative order at the end.
                    Do
                        Dim eleRem As XmlElement = eleDL.SelectSingleNode("*[@ahRemove] | *[@ahMoveToEnd]")
                        If IsNothing(eleRem) Then Exit Do
                        If eleRem.HasAttribute("ahRemove") Then
                            eleDL.RemoveChild(eleRem)
                        Else
                            'save it for last
                            eleRem = eleDL.AppendChild(eleDL.RemoveChild(eleRem))
                            eleRem.RemoveAttribute("ahMoveToEnd")
                        End If
                    Loop

                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a standalone preview query from Metadata with ahSQLBuilder instead of GetDataLayer,
    ''' and fills both ahDataLayer and ahDataTable in xmlRpt. The DataTable's
    ''' ahDataTableColumnPrototype column is cloned once per selected column and removed at the end.
    ''' </summary>
    Private Sub DefineDataPreview()


        Dim eleDataLayer As XmlElement = xmlRpt.SelectSingleNode("//*/DataLayer[@ID='ahDataLayer']")
        Dim eleDataTable As XmlElement = xmlRpt.SelectSingleNode("//*/DataTable[@ID='ahDataTable']")

        Dim db As DatabaseConnection = Metadata.PrimaryObject.Database
        Dim sql As New ahSQLBuilder(db.DatabaseType, db.AdHocDBType, db.UseANSI, db.dbConnectionType)

        ''Set select rows limit and distinct properties
        sql.RecordLimit = Metadata.TopNSelect

        Dim previewRowLimit As Integer = GetPreviewRowLimit(db)

        ' The preview limit wins only when it is non-zero and either tighter than TopN or TopN is
        ' 0. For example: TopN 500 with preview 100 gives 100; TopN 50 with preview 100 stays 50;
        ' TopN 0 with preview 100 gives 100; preview 0 keeps TopN.
        If previewRowLimit <> 0 And (previewRowLimit < Metadata.TopNSelect Or Metadata.TopNSelect = 0) Then
            sql.RecordLimit = previewRowLimit
        End If

        sql.Distinct = Metadata.IsDistinct

        Dim arrColumns As ArrayList = Metadata.AvailableColumns(False, False, ahUtility.DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL, False, True, True)
        Dim arrTables As New ArrayList

        Dim col As AHDataSourceColumn
        Dim prototype As XmlNode = xmlRpt.SelectSingleNode("//*/DataTableColumn[@ID='ahDataTableColumnPrototype']")
        ' Stops with an exception before any SQL or table columns are built when the template
        ' lacks the prototype column.
        If IsNothing(prototype) Then Throw New Exception("The DataTableColumn Prototype element was not found in Definition xml.")
        '
        'first define columns
        '
        For Each col In arrColumns
            Dim srcType As System.Data.OleDb.OleDbType = col.DataType
            Dim sColumnExpression As String = col.UniqueColumnAlias

            'handle case of statistical columns and all other cases

            Select Case col.ColumnType
                ' User-defined and calculated columns are added as expressions under the unique
                ' alias. Statistical columns are left out of the SQL, but they still get a table
                ' column below and are added later as computed elements on the data layer.
                Case AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED, AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED
                    sql.AddSelectCalculatedColumn(col.ResolvedColumnDefinition, srcType, sColumnExpression, "")

                Case AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL
                    'Do not include in preview.
                Case Else
                    sql.AddSelectColumn(col.ResolvedColumnDefinition, srcType, sColumnExpression)

            End Select

            'define the data columns for the report

            Dim eleNode As XmlElement = prototype.CloneNode(True)
            ' Inserting each clone before the prototype keeps the table columns in the same order
            ' as arrColumns.
            eleDataTable.InsertBefore(eleNode, prototype)
            eleNode.SetAttribute("ID", sColumnExpression)
            eleNode.SetAttribute("Header", col.ColumnLabel)

            Dim eleDataTableLabel As XmlElement = eleNode.SelectSingleNode("Label")
            eleDataTableLabel.SetAttribute("ID", "lbl" & sColumnExpression)
            ' The caption is a @Data token naming the column alias, so the label shows that
            ' column's value for each row.
            eleDataTableLabel.SetAttribute("Caption", "@Data." & sColumnExpression & "~")

        Next

        '
        'SORTS
        '
        Dim sortCols As ArrayList = Metadata.GetOrderByColumns()

        Dim sortCol As OrderColumn

        For Each sortCol In sortCols
            Dim strColumn As String = sortCol.DataColumn.ResolvedColumnDefinition
            Dim srcType As System.Data.OleDb.OleDbType
            srcType = sortCol.DataColumn.DataType
            Dim sDirection As String = sortCol.Direction
            Dim sFriendlyName As String = ""

            ' Only the exact text "Descending" sorts descending. Any other direction, including an
            ' empty one, becomes ASC.
            sDirection = IIf(sDirection = "Descending", "DESC", "ASC")
            ' Calculated and user-defined sort columns pass False as the last AddSortColumn
            ' argument; all other columns pass True.
            If sortCol.DataColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED OrElse sortCol.DataColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then

                Dim sColumnExpression As String = strColumn
                sql.AddSortColumn(sColumnExpression, srcType, sFriendlyName, sDirection, False)

            Else
                sql.AddSortColumn(strColumn, srcType, sFriendlyName, sDirection, True)
            End If

        Next

        '
        'from table(s)

        Dim objects As New System.Collections.ArrayList
        ' GetFromClause adds the FROM part to sql and fills objects with the data source objects
        ' it used. That list drives the admin criteria loop further down.
        Metadata.GetFromClause(sql, True, objects)


        '
        'Runtime Parameters

        Dim prms As ngParameterCollection = Metadata.Parameters

        For Each prm As ngParameter In prms
            ' Only fixed parameters that are not asked at runtime become criteria here. Asked
            ' parameters are left out of the preview query.
            If prm.ParamType = ngParameter.ParameterType.Fixed AndAlso prm.Ask = False Then
                Dim sCompareAndClause As String = prm.BitCmd
                Dim sOperator As String = prm.Operator.InvariantName
                Dim ParamValues As ArrayList = prm.Values
                Dim sParamLevel As Integer = prm.Level
                'Any runtime fixed parameters for this datalayer should be included as part of the select data layer.
                If prm.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Or prm.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                    ' Calculated and user-defined columns are wrapped as SQLCalculatedColumn, and
                    ' all others as a plain SQLColumn. Each is labeled with the runtime parameter
                    ' name.
                    Dim CalcColumn As New SQLCalculatedColumn(prm.Column.ResolvedColumnDefinition, prm.Column.DataType)
                    CalcColumn.FriendlyName = prm.RuntimeParameterName
                    ' For Informix with a db control type, ignore-time is forced to True. In every
                    ' other case the parameter's own IgnoreTime is used.
                    If prm.Column.ParentObject.Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_INFORMIX And prm.ControlType = "db" Then
                        'Ignore time is set as True for Informix DB
                        sql.AddCriterion(CalcColumn, sCompareAndClause, sOperator, ParamValues, False, True, True, sParamLevel, False)
                    Else
                        sql.AddCriterion(CalcColumn, sCompareAndClause, sOperator, ParamValues, False, True, prm.IgnoreTime, sParamLevel, False)
                    End If
                Else
                    Dim regCol As New SQLColumn(prm.Column.ResolvedColumnDefinition, prm.Column.DataType)
                    regCol.FriendlyName = prm.RuntimeParameterName

                    If prm.Column.ParentObject.Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_INFORMIX And prm.ControlType = "db" Then
                        'Ignore time is set as True for Informix DB
                        sql.AddCriterion(regCol, sCompareAndClause, sOperator, ParamValues, False, True, True, sParamLevel, False)
                    Else
                        sql.AddCriterion(regCol, sCompareAndClause, sOperator, ParamValues, False, True, prm.IgnoreTime, sParamLevel, False)
                    End If

                End If
            End If
        Next

        Dim IncludeNulls As Boolean

        ' InitiateMySettings has to run before mySettings is read on the next line.
        InitiateMySettings()
        IncludeNulls = Me.mySettings.IncludeNullsInFixedParameters
        Dim bObjIncludeNullsInAdmin As Boolean = False

        ' Admin criteria are added for every object in the FROM clause and tagged with its
        ' ObjectKey. Nulls are included only when both the global IncludeNullsInFixedParameters
        ' setting and the object's own flag are True.
        For Each obj As AHDataSourceObject In objects

            Dim PrimParams As ngParameterCollection = obj.AdminParameters
            If IncludeNulls Then
                bObjIncludeNullsInAdmin = obj.IncludeNullsInAdminParams
            Else
                bObjIncludeNullsInAdmin = False
            End If

            ' Now add any primary admin criteria
            For Each primprm As ngParameter In PrimParams


                ' Here only user-defined columns are wrapped as calculated expressions; calculated
                ' columns take the plain SQLColumn branch, unlike the runtime parameters above.
                If primprm.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                    Dim CalcColumn As New SQLCalculatedColumn(primprm.Column.ResolvedColumnDefinition, primprm.Column.DataType)
                    Dim sAndOrClause As String = primprm.BitCmd
                    Dim sCompareOperator As String = primprm.Operator.InvariantName
                    Dim ParamValues As ArrayList = primprm.Values
                    Dim sParamLevel As Integer = primprm.Level
                    sql.AddAdminCriterion(CalcColumn, sAndOrClause, sCompareOperator, ParamValues, False, False, primprm.IgnoreTime, sParamLevel, obj.ObjectKey, bObjIncludeNullsInAdmin)

                Else

                    Dim regCol As New SQLColumn(primprm.Column.ResolvedColumnDefinition, primprm.Column.DataType)
                    Dim sAndOrClause As String = primprm.BitCmd
                    Dim sCompareOperator As String = primprm.Operator.InvariantName
                    Dim ParamValues As ArrayList = primprm.Values
                    Dim sParamLevel As Integer = primprm.Level

                    Dim prmIsString As Boolean = False

                    sql.AddAdminCriterion(regCol, sAndOrClause, sCompareOperator, ParamValues, prmIsString, False, primprm.IgnoreTime, sParamLevel, obj.ObjectKey, bObjIncludeNullsInAdmin)

                End If

            Next


        Next

        Dim sSource As String
        ' The SQL text is produced only after all columns, sorts, the FROM clause and criteria
        ' have been added. The builder's parameters are read from it afterwards.
        sSource = sql.Output(Nothing, False)

        Dim sqlParams As ArrayList
        sqlParams = sql.GetSQLParameters
        ' As in DefineDataLayer, parameters are inserted before the layer's first child.
        ' UseParamValues is taken from the builder.
        SetDataLayerParameters(eleDataLayer, sqlParams, False, sql.UseParamValues, eleDataLayer.FirstChild)

        Dim oSC As AHDataSourceColumn
        ' Uses the same function-type mapping as DefineDataLayer, but every statistical column is
        ' simply appended, with no placement relative to a CrosstabFilter.
        For Each oSC In Metadata.StatisticalColumns
            Dim eleNewColumn As XmlElement = Nothing
            Select Case oSC.FunctionType
                Case AHDataSourceColumn.StatisticalFunction.Rank
                    eleNewColumn = xmlRpt.CreateElement("RankColumn")
                    eleNewColumn.SetAttribute("RankType", oSC.FunctionType.ToString)
                    eleNewColumn.SetAttribute("ReverseRank", "False")
                Case AHDataSourceColumn.StatisticalFunction.ReverseRank
                    eleNewColumn = xmlRpt.CreateElement("RankColumn")
                    eleNewColumn.SetAttribute("RankType", "Rank")
                    eleNewColumn.SetAttribute("ReverseRank", "True")
                Case AHDataSourceColumn.StatisticalFunction.Percentile
                    eleNewColumn = xmlRpt.CreateElement("RankColumn")
                    eleNewColumn.SetAttribute("RankType", oSC.FunctionType.ToString)
                    eleNewColumn.SetAttribute("ReverseRank", "False")
                Case AHDataSourceColumn.StatisticalFunction.RunningTotal
                    eleNewColumn = xmlRpt.CreateElement("RunningTotalColumn")
                    eleNewColumn.SetAttribute("ReCalculateAfterSort", "True")
                Case AHDataSourceColumn.StatisticalFunction.DifferenceColumn
                    eleNewColumn = xmlRpt.CreateElement("DifferenceColumn")
                    eleNewColumn.SetAttribute("ReCalculateAfterSort", "True")
            End Select
            eleNewColumn.SetAttribute("ID", oSC.UniqueColumnAlias)
            eleNewColumn.SetAttribute("DataColumn", oSC.ResolvedColumnDefinition)
            eleDataLayer.AppendChild(eleNewColumn)
        Next


        '
        'remove prototype column
        '

        prototype.ParentNode.RemoveChild(prototype)

        ' The connection choice below follows the same preview rule as DefineDataLayer.
        eleDataLayer.SetAttribute("Source", sSource)

        If myIsPreview = True Then
            eleDataLayer.SetAttribute("ConnectionID", GetPreviewConnectionID(db))
        Else
            eleDataLayer.SetAttribute("ConnectionID", db.ID.ToString)
        End If

    End Sub

End Class
