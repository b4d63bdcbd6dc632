' Builds the data-layer elements of the report's XML metadata for stored-procedure data, either
' for the report's primary object or for a tree of joined data objects. The query functions fill
' an ahSPBuilder from the shared Metadata, the preview flag and the settings. That builder holds
' the select columns, sort columns, report filter criteria and admin criteria. DefineSPDataLayer
' then turns the builder into attributes and child elements of a DataLayer node. The recursive
' routine chooses the SP path or the SQL path for each object, and nests a Join element with its
' own DataLayer for every joined object. The ByRef ocAggregate argument travels through all of
' these calls and ends up holding the first column accepted into any query.
#If ENABLE_DEBUGLOG = "1" Then
Imports ahTraceLogger

#End If
Imports System.Web.UI
Imports System.Globalization
#If ENABLE_VECTOR_GRAPHICS = "1" Then
Imports Microsoft.Reporting.WebForms
#End If
Imports System.Linq

Partial Public Class NewReportBuilder
#Region "XML Metadata - System Data Layers"
    ' Defines the data layer for stored procedure based reports
    Private Sub DefineStoredProcedureDataLayer(ByRef ocAggregate As AHDataSourceColumn, ByRef eleDataLayer As System.Xml.XmlElement, _
                                               Optional ByVal ReportType As ReportType = ReportType.SINGLE_REPORT, _
                                               Optional ByVal Layer As Integer = 0, Optional ByVal bMultiLayerCrosstab As Boolean = False)
        ' Only a primary object of type "SP" is handled here. For any other type the element is
        ' left exactly as the caller passed it, and ocAggregate is not touched.
        If Metadata.PrimaryObject.ObjectType = "SP" Then
            Dim SPQuery As ahSPBuilder = GetSPDataLayerQuery(ocAggregate, ReportType, Layer, bMultiLayerCrosstab)
            DefineSPDataLayer(eleDataLayer, SPQuery)
        End If
    End Sub
    ''' <summary>
    ''' Shared, so it depends only on its arguments. The node's first child is captured before
    ''' anything is added. Every new element is then inserted in front of that same original child.
    ''' As a result, the new elements keep the order in which they are created, and all of them come
    ''' ahead of whatever children the node already had. If the node was empty, each one is appended
    ''' instead.
    ''' </summary>
    Protected Shared Sub DefineSPDataLayer(ByRef eleDataLayer As System.Xml.XmlElement, ByRef SPQuery As ahSPBuilder)
        Dim eleFirstChild As Xml.XmlNode = eleDataLayer.FirstChild

        ' A stored-procedure layer is described by its Command attribute rather than by SQL text,
        ' so any Source attribute left over from an earlier definition is dropped.
        eleDataLayer.RemoveAttribute("Source")
        eleDataLayer.SetAttribute("Type", "SP")
        eleDataLayer.SetAttribute("Command", SPQuery.GetResolvedProcedureName)

        ' Set a collection of datalayer parameters, to be inserted under the datalayer node (XML Metadata)
        ' This will hold parameters, defined by an SP object 
        Dim colDataLayerParameters As ArrayList = SPQuery.GetSQLParameters
        ' Parameter elements are written only when the procedure has at least one parameter. They
        ' are written first, so they end up before the calculated columns and filters.
        If colDataLayerParameters.Count > 0 Then SetDataLayerParameters(eleDataLayer, colDataLayerParameters, True, SPQuery.UseParamValues, eleFirstChild)

        ' add calculated columns to the data layer
        Dim lstCalcs As ArrayList = SPQuery.CalculatedColumns
        ' Each calculated term becomes a CalculatedColumn element. Its formula is the term's
        ' Value, and its ID is the term's FriendlyName, so other elements can refer to the
        ' computed column by that name.
        For Each objINCalc As SQLTerm In lstCalcs
            Dim eleCalculatedColumn As Xml.XmlElement = eleDataLayer.OwnerDocument.CreateElement("CalculatedColumn")
            eleCalculatedColumn.SetAttribute("Formula", objINCalc.Value)
            eleCalculatedColumn.SetAttribute("ID", objINCalc.FriendlyName)
            eleCalculatedColumn.SetAttribute("ScriptFile", "CalcFunctions.js")
            If Not IsNothing(eleFirstChild) Then
                eleDataLayer.InsertBefore(eleCalculatedColumn, eleFirstChild)
            Else
                eleDataLayer.AppendChild(eleCalculatedColumn)
            End If
        Next

        ' No ConditionFilter element is written when the builder returns Nothing or an empty
        ' string.
        Dim condFilter As String = SPQuery.GetConditionFilter()
        If Not String.IsNullOrEmpty(condFilter) Then
            Dim eleCondFilter As Xml.XmlElement = eleDataLayer.OwnerDocument.CreateElement("ConditionFilter")
            eleCondFilter.SetAttribute("ID", "ahConditionFilter")
            eleCondFilter.SetAttribute("Condition", condFilter)
            If Not IsNothing(eleFirstChild) Then
                eleDataLayer.InsertBefore(eleCondFilter, eleFirstChild)
            Else
                eleDataLayer.AppendChild(eleCondFilter)
            End If
        End If

        ' The builder writes its own sort elements, using the same original first child as the
        ' anchor. This keeps them in sequence after the calculated columns and the condition
        ' filter.
        SPQuery.AddSortColumns(eleDataLayer, eleFirstChild)

        ' Distinct output is produced by a GroupFilter element that groups on the column list the
        ' builder supplies, rather than by anything in the procedure call.
        If SPQuery.Distinct Then
            Dim columnsForDistinct As String = SPQuery.GetColumnsListForDistinct()
            Dim eleGroupFilter As Xml.XmlElement = eleDataLayer.OwnerDocument.CreateElement("GroupFilter")
            eleGroupFilter.SetAttribute("ID", "ahSPDistinctGroupFilter")
            eleGroupFilter.SetAttribute("GroupColumn", columnsForDistinct)
            If Not IsNothing(eleFirstChild) Then
                eleDataLayer.InsertBefore(eleGroupFilter, eleFirstChild)
            Else
                eleDataLayer.AppendChild(eleGroupFilter)
            End If
        End If

        ' A positive record limit is enforced in the layer itself. A SequenceColumn numbers the
        ' rows, and a RelevanceFilter then keeps that many rows by the ahSeqCol number. The
        ' sequence column is inserted first because the filter names it as its DataColumn. A limit
        ' of 0 or less adds neither element.
        If SPQuery.RecordLimit > 0 Then
            ' First define the sequence column
            Dim eleSeqCol As Xml.XmlElement = eleDataLayer.OwnerDocument.CreateElement("SequenceColumn")
            eleSeqCol.SetAttribute("ID", "ahSeqCol")
            If Not IsNothing(eleFirstChild) Then
                eleDataLayer.InsertBefore(eleSeqCol, eleFirstChild)
            Else
                eleDataLayer.AppendChild(eleSeqCol)
            End If
            ' Then define the filter
            Dim eleNumRowsFilter As Xml.XmlElement = eleDataLayer.OwnerDocument.CreateElement("RelevanceFilter")
            eleNumRowsFilter.SetAttribute("RelevanceType", "NumberOfRows")
            ' For example, a RecordLimit of 100 yields RelevanceValue "100", so only the first 100
            ' rows in sequence order are kept.
            eleNumRowsFilter.SetAttribute("RelevanceValue", SPQuery.RecordLimit.ToString)
            eleNumRowsFilter.SetAttribute("DataColumn", "ahSeqCol")
            If Not IsNothing(eleFirstChild) Then
                eleDataLayer.InsertBefore(eleNumRowsFilter, eleFirstChild)
            Else
                eleDataLayer.AppendChild(eleNumRowsFilter)
            End If
        End If
    End Sub
    ' Returns the SQL Query for the stored procedure based report, according to the report type and layer
    Private Function GetSPDataLayerQuery(ByRef ocAggregate As AHDataSourceColumn, Optional ByVal ReportType As ReportType = ReportType.SINGLE_REPORT, Optional ByVal Layer As Integer = 0, Optional ByVal bMultiLayerCrosstab As Boolean = False) As ahSPBuilder
        ' The builder is created for the dialect of the primary object's database connection, and
        ' everything below is added to it in a fixed order. That order is select columns, sort
        ' columns, the filler column if needed, procedure name and required filters, report
        ' criteria, then admin criteria.
        Dim oDBConn As DatabaseConnection = Metadata.PrimaryObject.Database
        Dim SPQuery As New ahSPBuilder(oDBConn.DatabaseType, oDBConn.AdHocDBType, oDBConn.dbConnectionType)
        SPQuery.RecordLimit = Metadata.TopNSelect
        ' Look to see if the top N select is smaller then the preview rule, this should be applied only if the report is being previewed
        Dim PreviewRowLimit As Integer = GetPreviewRowLimit(oDBConn)
        ' The preview limit applies only while previewing and only when it is non-zero. It
        ' replaces TopNSelect when it is smaller, or when TopNSelect is 0 (no limit). With
        ' TopNSelect 500 and preview 100, the limit becomes 100. With TopNSelect 0 and preview
        ' 100, it also becomes 100. With TopNSelect 50 and preview 100, it stays 50.
        If myIsPreview And (PreviewRowLimit <> 0) Then
            If PreviewRowLimit < Metadata.TopNSelect Or Metadata.TopNSelect = 0 Then
                SPQuery.RecordLimit = PreviewRowLimit
            End If
        End If

        Dim lstGroupBy As ArrayList = Metadata.GetAllXGroupByColumns()
        ' In multi-layer crosstab mode the group-by list comes from the crosstab layer columns;
        ' otherwise it comes from the X group-by columns.
        If bMultiLayerCrosstab = True Then
            lstGroupBy = Metadata.GetAllCrosstabLayerColumns()
        Else
            lstGroupBy = Metadata.GetAllXGroupByColumns()
            If Layer > 0 Then
                Dim lstLayerColumns As ArrayList = CType(lstGroupBy.Item(Layer - 1), ArrayList)
            End If
        End If
        ' Now add the columns selected in the chosen fields
        Dim lstColumns As ArrayList = Metadata.SelectedColumns(False, ahUtility.DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL)
        ' Every selected column of every category and definition type is considered, but
        ' ShouldColumnBeAddedToQuery decides which of them belong to this report type and layer.
        For Each oDSC As AHDataSourceColumn In lstColumns
            Dim QualifiedName As String = oDSC.QualifiedName
            Dim DataType As OleDb.OleDbType = oDSC.DataType
            Dim ColumnAlias As String = oDSC.UniqueColumnAlias

            ' Only add columns for this report type and layer
            If ShouldColumnBeAddedToQuery(oDSC, ReportType, Layer, True) Then
                ' ocAggregate is ByRef. Only the first accepted column is stored, and only when
                ' the caller passed Nothing, so a value already set by an earlier call is kept.
                If IsNothing(ocAggregate) Then
                    ocAggregate = oDSC
                End If
                ' Statistical columns are accepted but add nothing to the select list. Extended
                ' columns are selected by their resolved definition instead of their qualified
                ' name. User-defined and calculated columns are added as calculated select
                ' columns.
                Select Case oDSC.ColumnType
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED
                        QualifiedName = oDSC.ResolvedColumnDefinition
                        SPQuery.AddSelectColumn(QualifiedName, DataType, ColumnAlias)
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED, AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED
                        SPQuery.AddSelectCalculatedColumn(oDSC.ResolvedColumnDefinition, DataType, ColumnAlias, "")
                    Case Else
                        SPQuery.AddSelectColumn(QualifiedName, DataType, ColumnAlias)
                End Select
            End If

        Next

        ' Then get the order by columns
        Dim lstOrderByColumns As ArrayList = Metadata.GetOrderByColumns()
        ' Finally add all the order by columns
        For Each oOrderColumn As OrderColumn In lstOrderByColumns
            ' Single reports and charts sort by every order column regardless of layer. For other
            ' report types, a column is sorted on directly only if it belongs to this layer's
            ' query.
            If ReportType = ReportType.SINGLE_REPORT Or ReportType = ReportType.CHART Or ShouldColumnBeAddedToQuery(oOrderColumn.DataColumn, ReportType, Layer, True) Then
                Dim QualifiedName As String = oOrderColumn.DataColumn.QualifiedName
                Dim DataType As OleDb.OleDbType = oOrderColumn.DataColumn.DataType
                Dim ColumnAlias As String = oOrderColumn.DataColumn.UniqueColumnAlias
                Dim Direction As String = oOrderColumn.Direction

                SPQuery.AddSortColumn(QualifiedName, DataType, ColumnAlias, Direction)
            ElseIf ReportType = ReportType.GROUPED_REPORT Or ReportType = ReportType.GROUPED_SUB_REPORT Then
                ' Sorting of non aggregate columns by subsequent layers  
                Dim lstAggregateColumns As ArrayList = Metadata.GetXAggregatedColumns(Layer)
                ' For grouped reports and sub-reports, an order column outside this layer is still
                ' sorted on if it is one of the layer's aggregated columns. The match is by object
                ' reference, and the aggregate's alias is used, because that is the name the
                ' column carries in this layer.
                For Each oAggregateColumn As AggregateColumn In lstAggregateColumns
                    If oAggregateColumn.DataColumn Is oOrderColumn.DataColumn Then
                        Dim QualifiedName As String = oOrderColumn.DataColumn.QualifiedName
                        Dim DataType As OleDb.OleDbType = oOrderColumn.DataColumn.DataType
                        Dim ColumnAlias As String = oAggregateColumn.ColumnAlias
                        Dim Direction As String = oOrderColumn.Direction

                        SPQuery.AddSortColumn(QualifiedName, DataType, ColumnAlias, Direction)
                        ' Only the first matching aggregate adds a sort, so one order column never
                        ' produces two sort entries.
                        Exit For
                    End If
                Next
            End If
        Next

        ' Add a literal column to avoid sql syntax error in case no columns 
        ' have been chosen and the user hits ok in the conditions screen 
        If Not SPQuery.HasColumns Then
            ' This runs only when nothing above added a column, so the query always has at least
            ' one select column, named ahFiller.
            SPQuery.AddSelectLiteral("'Filler'", "", "ahFiller")
        End If

        ' The procedure name and its required fixed filters come from the primary object and are
        ' set after the columns.
        With Metadata.PrimaryObject
            SPQuery.ProcedureName = .ProcedureName

            ' Add the required fixed filter parameters, if any
            If Not IsNothing(.RequiredFilters) AndAlso .RequiredFilters.Count > 0 Then
                ' Required filters are passed only when the collection exists and has entries.
                SPQuery.AddSQLParameters(.RequiredFilters)
            End If
        End With
        ' Then add the report level filter criteria, if any
        Dim lstParams As ngParameterCollection = Metadata.Parameters
        ' For now only handle system paramters inside stored procedures
        For Each objParameter As ngParameter In lstParams
            ' Only Fixed parameters become criteria. Other parameter types in the report
            ' collection are skipped here.
            If objParameter.ParamType = ngParameter.ParameterType.Fixed Then
                ' Check for the IN CASCADING LIST operator and convert it to EQUAL To for the controls with data type
                ' IN CASCADING LIST is only valid for the StringListControl
                Dim QualifiedName As String = objParameter.BitCmd
                Dim CriterionType As String = objParameter.Operator.InvariantName
                ' The operator rewrite applies only to controls of type "sl". The match ignores
                ' case through the invariant culture, so "IN Cascading List" also becomes "Equal
                ' to".
                If objParameter.ControlType = "sl" Then
                    If CriterionType.ToLower(CultureInfo.InvariantCulture) = "in cascading list" Then
                        CriterionType = "Equal to"
                    ElseIf CriterionType.ToLower(CultureInfo.InvariantCulture) = "not in cascading list" Then
                        CriterionType = "Not equal to"
                    End If
                End If
                Dim Values As ArrayList = objParameter.Values
                Dim bAsk As Boolean = objParameter.Ask
                Dim Level As Integer = objParameter.Level

                ' Calculated and user-defined columns are passed to the builder as
                ' SQLCalculatedColumn. All other columns become a plain SQLColumn. In both cases
                ' the object is keyed by the column's unique alias and carries the runtime
                ' parameter name as its FriendlyName.
                If objParameter.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Or objParameter.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                    Dim calc As New SQLCalculatedColumn(objParameter.Column.UniqueColumnAlias, objParameter.Column.DataType)
                    calc.FriendlyName = objParameter.RuntimeParameterName
                    ' The strings must not be converted to datetimes for informix, which otherwise causes an error
                    If objParameter.Column.ParentObject.Database.DatabaseType = DatabaseType.DB_TYPE_INFORMIX And objParameter.ControlType = "db" Then
                        ' For Informix with a "db" control, the ignore-time argument is forced to
                        ' True instead of taking the parameter's IgnoreTime value.
                        SPQuery.AddCriterion(calc, QualifiedName, CriterionType, Values, bAsk, True, True, Level, objParameter.OfferAllOption)
                    Else
                        SPQuery.AddCriterion(calc, QualifiedName, CriterionType, Values, bAsk, True, objParameter.IgnoreTime, Level, objParameter.OfferAllOption)
                    End If
                Else
                    Dim column As SQLColumn
                    ' Both branches build the SQLColumn the same way, from the unique alias and
                    ' data type.
                    If objParameter.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
                        column = New SQLColumn(objParameter.Column.UniqueColumnAlias, objParameter.Column.DataType)
                    Else
                        column = New SQLColumn(objParameter.Column.UniqueColumnAlias, objParameter.Column.DataType)
                    End If
                    column.FriendlyName = objParameter.RuntimeParameterName
                    ' The strings must not be converted to datetimes for informix, which otherwise causes an error
                    If objParameter.Column.ParentObject.Database.DatabaseType = DatabaseType.DB_TYPE_INFORMIX And objParameter.ControlType = "db" Then
                        SPQuery.AddCriterion(column, QualifiedName, CriterionType, Values, bAsk, True, True, Level, objParameter.OfferAllOption)
                    Else
                        SPQuery.AddCriterion(column, QualifiedName, CriterionType, Values, bAsk, True, objParameter.IgnoreTime, Level, objParameter.OfferAllOption)
                    End If
                End If
            End If
        Next

        ' Add the administration parameters
        InitiateMySettings()
        ' Null rows are included in admin filters only when the setting is on and the builder
        ' reports left or right joins. Both must hold, and the value is computed once for every
        ' admin parameter.
        Dim IncludeNullColumnsInFixedParameters As Boolean = mySettings.IncludeNullsInFixedParameters And SPQuery.UsesLeftRightJoins()
        With Metadata.PrimaryObject
            ' Admin parameters never prompt (bAsk False), and they pass False where report
            ' criteria pass True. Each one is tagged with the primary object's key.
            For Each objParameter As ngParameter In .AdminParameters
                ' Unlike the report criteria, only user-defined columns take the calculated path
                ' here. Calculated columns go through the plain SQLColumn branch.
                If objParameter.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then

                    Dim calc As New SQLCalculatedColumn(objParameter.Column.UniqueColumnAlias, objParameter.Column.DataType)
                    Dim QualifiedName As String = objParameter.BitCmd
                    Dim CriterionType As String = objParameter.Operator.InvariantName
                    Dim Values As ArrayList = objParameter.Values
                    Dim Level As Integer = objParameter.Level
                    Dim bAsk As Boolean = False
                    SPQuery.AddAdminCriterion(calc, QualifiedName, CriterionType, Values, bAsk, False, objParameter.IgnoreTime, Level, .ObjectKey, IncludeNullColumnsInFixedParameters)
                Else
                    Dim column As SQLColumn
                    If objParameter.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
                        column = New SQLColumn(objParameter.Column.UniqueColumnAlias, objParameter.Column.DataType)
                    Else
                        column = New SQLColumn(objParameter.Column.UniqueColumnAlias, objParameter.Column.DataType)
                    End If
                    Dim QualifiedName As String = objParameter.BitCmd
                    Dim CriterionType As String = objParameter.Operator.InvariantName
                    Dim Values As ArrayList = objParameter.Values
                    Dim Level As Integer = objParameter.Level
                    Dim bAsk As Boolean = False
                    SPQuery.AddAdminCriterion(column, QualifiedName, CriterionType, Values, bAsk, False, objParameter.IgnoreTime, Level, .ObjectKey, IncludeNullColumnsInFixedParameters)
                End If
            Next
        End With
        ' The builder is returned unresolved; DefineSPDataLayer turns it into XML.
        Return SPQuery
    End Function

    ' Defines the data layer for a data object and, recursively, for the objects joined to it
    Private Sub DefineInfoDataLayerRecursive(ByRef DBInfo As ahMetadata, ByRef dsObj As AHDataSourceObject, ByRef ocAggregate As AHDataSourceColumn, ByRef eleDataLayer As System.Xml.XmlElement, _
                                               Optional ByVal ReportType As ReportType = ReportType.SINGLE_REPORT, _
                                               Optional ByVal Layer As Integer = 0, Optional ByVal bMultiLayerCrosstab As Boolean = False, Optional ByRef eleFirstChild As Xml.XmlNode = Nothing)

        ' eleFirstChild is only set by the outermost caller. Recursive calls leave it Nothing, so
        ' Join elements in nested layers are appended, while at the top level they are inserted
        ' before that node.
        Dim objJoinedObj As AHDataSourceObject
        Dim eleJoin As Xml.XmlElement
        Dim eleMatchTerm As Xml.XmlElement

        ' The layer ID is built from the object key, so each DataLayer in the join tree gets a
        ' distinct ID. This assumes object keys are distinct.
        If dsObj.ObjectType = "SP" Then
            eleDataLayer.RemoveAttribute("Source")
            eleDataLayer.SetAttribute("Type", "SP")
            eleDataLayer.SetAttribute("ID", "ahDataLayer_" & dsObj.ObjectKey)
            ' ocAggregate is passed on by reference, so the first accepted column of the first
            ' object processed is what the caller ends up with.
            Dim SPQuery As ahSPBuilder = GetInfoSPDataLayerQuery(dsObj, ocAggregate, ReportType, Layer, bMultiLayerCrosstab)
            DefineSPDataLayer(eleDataLayer, SPQuery)
        Else
            ' Non-SP objects get a SQL layer. The SQL text goes into Source, and parameters
            ' gathered while building it become child elements.
            eleDataLayer.SetAttribute("Type", "SQL")
            eleDataLayer.SetAttribute("ID", "ahDataLayer_" & dsObj.ObjectKey)
            Dim arrDataLayerParameters As New ArrayList
            Dim strSQL As String = GetInfoSQLDataLayer(dsObj, ocAggregate, arrDataLayerParameters, ReportType, Layer, bMultiLayerCrosstab)
            eleDataLayer.SetAttribute("Source", strSQL)
            If arrDataLayerParameters.Count > 0 Then
                ' The current first child is captured here. The SQL branch adds nothing before
                ' this point, so this is usually Nothing and the parameters are appended.
                SetDataLayerParameters(eleDataLayer, arrDataLayerParameters, False, False, eleDataLayer.FirstChild)
            End If
        End If

        Dim database As DatabaseConnection = dsObj.Database
        ' While previewing, the connection ID comes from GetPreviewConnectionID instead of the
        ' database's own ID.
        If myIsPreview Then
            eleDataLayer.SetAttribute("ConnectionID", GetPreviewConnectionID(database))
        Else
            eleDataLayer.SetAttribute("ConnectionID", database.ID.ToString)
        End If

        ' Each joined object produces one Join element whose ID comes from its relation ID. The
        ' relationship type and the join column pairs are read from the dataset returned by
        ' SelectJoin.
        For Each objJoinedObj In dsObj.JoinedObjects

            eleJoin = eleDataLayer.OwnerDocument.CreateElement("Join")
            eleJoin.SetAttribute("ID", "Join" & objJoinedObj.RelationID.ToString)
            Dim ds As DataSet = DBInfo.SelectJoin(objJoinedObj.RelationID.ToString)
            ' Only the first Relationship row is used.
            Dim dr As DataRow = ds.Tables("Relationship").Rows(0)
            If Not (IsNothing(dr)) Then
                Dim strJoinType As String = dr.Item("Relation").ToString
                ' Null inclusion for admin filters depends on which side is optional. With the
                ' stored type "Right Outer Join" and dsObj.RelationDirection 0, the current object
                ' gets the flag. With the same type and direction 1, the joined object gets it
                ' instead. "Left Outer Join" mirrors both cases.
                If ((strJoinType = "Right Outer Join") And (dsObj.RelationDirection = 0)) Or ((strJoinType = "Left Outer Join") And (dsObj.RelationDirection = 1)) Then
                    dsObj.IncludeNullsInAdminParams = True
                End If
                If ((strJoinType = "Right Outer Join") And (dsObj.RelationDirection = 1)) Or ((strJoinType = "Left Outer Join") And (dsObj.RelationDirection = 0)) Then
                    objJoinedObj.IncludeNullsInAdminParams = True
                End If
                ' When the joined object's RelationDirection is 1, the stored join is read from
                ' the other side, so left and right are swapped before the type is emitted. Inner
                ' joins are left unchanged.
                If objJoinedObj.RelationDirection = 1 Then
                    If strJoinType = "Left Outer Join" Then
                        strJoinType = "Right Outer Join"
                    ElseIf strJoinType = "Right Outer Join" Then
                        strJoinType = "Left Outer Join"
                    End If
                End If
                ' After the swap, "Left Outer Join" is emitted as LeftOuterJoin and "Right Outer
                ' Join" as FullOuterJoin. Any other relation text becomes InnerJoin.
                If strJoinType = "Left Outer Join" Then
                    eleJoin.SetAttribute("JoinType", "LeftOuterJoin")
                ElseIf strJoinType = "Right Outer Join" Then
                    eleJoin.SetAttribute("JoinType", "FullOuterJoin")
                Else
                    eleJoin.SetAttribute("JoinType", "InnerJoin")
                End If
                Dim dt As DataTable = ds.Tables("JoinColumns")
                Dim drJoinCol As DataRow
                For Each drJoinCol In dt.Rows
                    Dim objCol1, objCol2 As AHDataSourceColumn
                    ' RelationDirection 1 on the current object means ColumnID2 holds its column
                    ' and ColumnID1 holds the joined object's column. This keeps LeftDataColumn on
                    ' the current layer and RightDataColumn on the joined layer.
                    If dsObj.RelationDirection = 1 Then
                        objCol1 = dsObj.GetColumnByID(CInt(drJoinCol.Item("ColumnID2")))
                        objCol2 = objJoinedObj.GetColumnByID(CInt(drJoinCol.Item("ColumnID1")))
                    Else
                        objCol1 = dsObj.GetColumnByID(CInt(drJoinCol.Item("ColumnID1")))
                        objCol2 = objJoinedObj.GetColumnByID(CInt(drJoinCol.Item("ColumnID2")))
                    End If
                    eleMatchTerm = eleDataLayer.OwnerDocument.CreateElement("MatchCondition")
                    eleMatchTerm.SetAttribute("LeftDataColumn", objCol1.UniqueColumnAlias)
                    eleMatchTerm.SetAttribute("RightDataColumn", objCol2.UniqueColumnAlias)
                    eleJoin.AppendChild(eleMatchTerm)
                Next
                Dim eleJoinedTable As Xml.XmlElement
                eleJoinedTable = eleDataLayer.OwnerDocument.CreateElement("DataLayer")
                ' The nested DataLayer is filled by recursing with the same report type, layer and
                ' crosstab flag. Its own joined objects are therefore nested inside it in turn,
                ' and ocAggregate keeps being threaded through.
                DefineInfoDataLayerRecursive(DBInfo, objJoinedObj, ocAggregate, eleJoinedTable, ReportType, Layer, bMultiLayerCrosstab)
                eleJoin.AppendChild(eleJoinedTable)
            End If
            ' Join elements are placed before the caller's anchor node when one was given, and
            ' otherwise appended after the children written above.
            If Not IsNothing(eleFirstChild) Then
                eleDataLayer.InsertBefore(eleJoin, eleFirstChild)
            Else
                eleDataLayer.AppendChild(eleJoin)
            End If
        Next
    End Sub
    ' Returns the SQL Query for the stored procedure based data object, according to the report type and layer
    Private Function GetInfoSPDataLayerQuery(ByRef dsObj As AHDataSourceObject, ByRef ocAggregate As AHDataSourceColumn, Optional ByVal ReportType As ReportType = ReportType.SINGLE_REPORT, Optional ByVal Layer As Integer = 0, Optional ByVal bMultiLayerCrosstab As Boolean = False) As ahSPBuilder
        Dim oDBConn As DatabaseConnection = dsObj.Database
        Dim SPQuery As New ahSPBuilder(oDBConn.DatabaseType, oDBConn.AdHocDBType, oDBConn.dbConnectionType)
        ' The row limit follows the same rule as GetSPDataLayerQuery. The preview limit is looked
        ' up for this object's own database connection.
        SPQuery.RecordLimit = Metadata.TopNSelect
        ' Look to see if the top N select is smaller then the preview rule, this should be applied only if the report is being previewed
        Dim PreviewRowLimit As Integer = GetPreviewRowLimit(oDBConn)
        If myIsPreview And (PreviewRowLimit <> 0) Then
            If PreviewRowLimit < Metadata.TopNSelect Or Metadata.TopNSelect = 0 Then
                SPQuery.RecordLimit = PreviewRowLimit
            End If
        End If

        ' First add all the selected columns form the data Object
        Dim lstAllColumns As ArrayList = dsObj.AvailableColumns(True, False, ahUtility.DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL, False, True)
        ' Columns come from this data object only, not from the report-wide selection.
        For Each oDSC As AHDataSourceColumn In lstAllColumns
            Dim QualifiedName As String = oDSC.QualifiedName
            Dim DataType As OleDb.OleDbType = oDSC.DataType
            Dim ColumnAlias As String = oDSC.UniqueColumnAlias

            ' Only add columns for this report type and layer
            If oDSC.UsedInJoin OrElse ShouldColumnBeAddedToQuery(oDSC, ReportType, Layer, True) Then
                ' A column used in a join is accepted even if the report does not need it, so the
                ' MatchCondition elements always find their columns in this layer.
                If IsNothing(ocAggregate) Then
                    ocAggregate = oDSC
                End If
                ' Here calculated columns, like statistical ones, are accepted but add nothing to
                ' the select list. Only user-defined columns are added as calculated select
                ' columns.
                Select Case oDSC.ColumnType
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED
                        QualifiedName = oDSC.ResolvedColumnDefinition
                        SPQuery.AddSelectColumn(QualifiedName, DataType, ColumnAlias)
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED
                        SPQuery.AddSelectCalculatedColumn(oDSC.ResolvedColumnDefinition, DataType, ColumnAlias, "")
                    Case Else
                        SPQuery.AddSelectColumn(QualifiedName, DataType, ColumnAlias)
                End Select
            End If
        Next

        ' First get the order by columns
        Dim lstOrderByColumns As ArrayList = Metadata.GetOrderByColumns()
        ' Finally add the order by columns that may be from the datalayer
        For Each oOrderColumn As OrderColumn In lstOrderByColumns
            ' Only order columns whose parent object has this object's key are considered. Sorts
            ' on other objects' columns belong to those objects' layers.
            If oOrderColumn.DataColumn.ParentObject.ObjectKey = dsObj.ObjectKey Then
                If ShouldColumnBeAddedToQuery(oOrderColumn.DataColumn, ReportType, Layer, True) Then
                    Dim QualifiedName As String = oOrderColumn.DataColumn.QualifiedName
                    Dim DataType As OleDb.OleDbType = oOrderColumn.DataColumn.DataType
                    Dim ColumnAlias As String = oOrderColumn.DataColumn.UniqueColumnAlias
                    Dim Direction As String = oOrderColumn.Direction

                    SPQuery.AddSortColumn(QualifiedName, DataType, ColumnAlias, Direction)
                ElseIf ReportType = ReportType.GROUPED_REPORT Or ReportType = ReportType.GROUPED_SUB_REPORT Then
                    ' Order non aggregate columns in dataLayer for the report and subreport
                    Dim lstAggregateColumns As ArrayList = Metadata.GetXAggregatedColumns(Layer)
                    ' Matching is by reference, and only the first matching aggregate adds a sort,
                    ' using the aggregate's alias.
                    For Each oAggregateColumn As AggregateColumn In lstAggregateColumns
                        If oAggregateColumn.DataColumn Is oOrderColumn.DataColumn Then
                            Dim QualifiedName As String = oOrderColumn.DataColumn.QualifiedName
                            Dim DataType As OleDb.OleDbType = oOrderColumn.DataColumn.DataType
                            Dim ColumnAlias As String = oAggregateColumn.ColumnAlias
                            Dim Direction As String = oOrderColumn.Direction

                            SPQuery.AddSortColumn(QualifiedName, DataType, ColumnAlias, Direction)
                            Exit For
                        End If
                    Next
                End If
            End If
        Next

        ' Add a literal column to avoid sql syntax error in case no columns 
        ' have been chosen and the user hits ok in the conditions screen 
        If Not SPQuery.HasColumns Then
            ' As in the primary-object query, this ensures at least one select column.
            SPQuery.AddSelectLiteral("'Filler'", "", "ahFiller")
        End If

        ' The procedure name and required filters come from this data object, not from the
        ' report's primary object.
        SPQuery.ProcedureName = dsObj.ProcedureName

        ' Add the required fixed filter parameters, if any
        If Not IsNothing(dsObj.RequiredFilters) AndAlso dsObj.RequiredFilters.Count > 0 Then
            SPQuery.AddSQLParameters(dsObj.RequiredFilters)
        End If

        ' Then add the report level filter criteria, if any
        ' get parameters 
        Dim lstParams As ngParameterCollection = Metadata.Parameters
        ' For now only add the system paramters inside sp 
        For Each objParameter As ngParameter In lstParams
            ' A report parameter applies here only if it is Fixed and its column belongs to this
            ' data object. The ObjectKey comparison relies on keys being distinct across objects.
            If (objParameter.ParamType = ngParameter.ParameterType.Fixed) AndAlso (objParameter.Column.ParentObject.ObjectKey = dsObj.ObjectKey) Then

                Dim QualifiedName As String = objParameter.BitCmd
                ' Check for the IN CASCADING LIST operator and convert it to EQUAL To for the controls with data type
                ' IN CASCADING LIST is only valid for the StringListControl
                Dim CriterionType As String = objParameter.Operator.InvariantName
                ' Same operator rewrite as for the primary object: only "sl" controls, compared
                ' ignoring case.
                If objParameter.ControlType = "sl" Then
                    If CriterionType.ToLower(CultureInfo.InvariantCulture) = "in cascading list" Then
                        CriterionType = "Equal to"
                    ElseIf CriterionType.ToLower(CultureInfo.InvariantCulture) = "not in cascading list" Then
                        CriterionType = "Not equal to"
                    End If
                End If
                Dim Values As ArrayList = objParameter.Values
                Dim bAsk As Boolean = objParameter.Ask
                Dim Level As Integer = objParameter.Level

                If objParameter.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Or objParameter.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                    Dim calc As New SQLCalculatedColumn(objParameter.Column.UniqueColumnAlias, objParameter.Column.DataType)
                    calc.FriendlyName = objParameter.RuntimeParameterName
                    ' The strings must not be converted to datetimes for informix, which otherwise causes an error
                    If objParameter.Column.ParentObject.Database.DatabaseType = DatabaseType.DB_TYPE_INFORMIX And objParameter.ControlType = "db" Then
                        ' For Informix with a "db" control, the ignore-time argument is forced to
                        ' True instead of taking the parameter's IgnoreTime value.
                        SPQuery.AddCriterion(calc, QualifiedName, CriterionType, Values, bAsk, True, True, Level, objParameter.OfferAllOption)
                    Else
                        SPQuery.AddCriterion(calc, QualifiedName, CriterionType, Values, bAsk, True, objParameter.IgnoreTime, Level, objParameter.OfferAllOption)
                    End If
                Else
                    Dim column As SQLColumn
                    If objParameter.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
                        column = New SQLColumn(objParameter.Column.UniqueColumnAlias, objParameter.Column.DataType)
                    Else
                        column = New SQLColumn(objParameter.Column.UniqueColumnAlias, objParameter.Column.DataType)
                    End If
                    column.FriendlyName = objParameter.RuntimeParameterName
                    ' The strings must not be converted to datetimes for informix, which otherwise causes an error
                    If objParameter.Column.ParentObject.Database.DatabaseType = DatabaseType.DB_TYPE_INFORMIX And objParameter.ControlType = "db" Then
                        SPQuery.AddCriterion(column, QualifiedName, CriterionType, Values, bAsk, True, True, Level, objParameter.OfferAllOption)
                    Else
                        SPQuery.AddCriterion(column, QualifiedName, CriterionType, Values, bAsk, True, objParameter.IgnoreTime, Level, objParameter.OfferAllOption)
                    End If
                End If
            End If
        Next

        ' Add the administration parameters
        InitiateMySettings()
        ' Null inclusion for admin filters requires both the setting and left or right joins in
        ' this object's builder.
        Dim IncludeNullColumnsInFixedParameters As Boolean = mySettings.IncludeNullsInFixedParameters And SPQuery.UsesLeftRightJoins()
        ' Admin criteria come from this object's own AdminParameters and are tagged with its key.
        ' They never prompt.
        For Each objParameter As ngParameter In dsObj.AdminParameters
            If objParameter.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                Dim calc As New SQLCalculatedColumn(objParameter.Column.UniqueColumnAlias, objParameter.Column.DataType)
                Dim QualifiedName As String = objParameter.BitCmd
                Dim CriterionType As String = objParameter.Operator.InvariantName
                Dim Values As ArrayList = objParameter.Values
                Dim Level As Integer = objParameter.Level
                Dim bAsk As Boolean = False
                SPQuery.AddAdminCriterion(calc, QualifiedName, CriterionType, Values, bAsk, False, objParameter.IgnoreTime, Level, dsObj.ObjectKey, IncludeNullColumnsInFixedParameters)
            Else
                Dim column As SQLColumn
                If objParameter.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
                    column = New SQLColumn(objParameter.Column.UniqueColumnAlias, objParameter.Column.DataType)
                Else
                    column = New SQLColumn(objParameter.Column.UniqueColumnAlias, objParameter.Column.DataType)
                End If
                Dim QualifiedName As String = objParameter.BitCmd
                Dim CriterionType As String = objParameter.Operator.InvariantName
                Dim Values As ArrayList = objParameter.Values
                Dim Level As Integer = objParameter.Level
                Dim bAsk As Boolean = False
                SPQuery.AddAdminCriterion(column, QualifiedName, CriterionType, Values, bAsk, False, objParameter.IgnoreTime, Level, dsObj.ObjectKey, IncludeNullColumnsInFixedParameters)
            End If
        Next
        ' Returned to DefineInfoDataLayerRecursive, which passes it to DefineSPDataLayer.
        Return SPQuery
    End Function
#End Region
End Class
