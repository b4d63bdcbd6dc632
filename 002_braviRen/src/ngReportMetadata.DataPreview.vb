' Builds small preview queries for report data, prunes parameters whose runtime links no longer
' resolve, and adjusts report contents when the report switches to or from mobile mode. The
' all-objects preview checks the primary object, picks a connection (possibly an alternate preview
' database), then builds either a stored-procedure builder (GetSPDataLayer) or SQL text
' (GetSQLDataLayer) and passes it to ahMetadata's distinct-value fetchers. The single-object
' preview reads one row of the "Tb" table in OCDataSet and its "ObjectsToColumns" child rows, with
' GetDataPreviewFromClause supplying the FROM clause and joins. Every builder path caps results at
' five rows and fills alDisplayColumns with ID/label pairs so result columns can be shown with
' readable headings. Errors come back through sErrMsg rather than exceptions.
Imports System.XML
Imports System.Web
Imports rdServer
Imports System.Globalization
Imports System.Data.OleDb

Partial Public Class ngReportMetadata
    Implements ICloneable


#Region "Show Only Valid Objects Processing"

    ''' <summary>
    ''' For every data structure, removes each non-ask parameter that has an input-filter value with
    ''' no compatible ask parameter. Example: an ask parameter with runtime name "P1" and a Between
    ''' operator matches the values "P1A" and "P1B". If the data categories of the two columns
    ''' agree, the parameter is kept; otherwise, or if nothing matches, its ID is collected for
    ''' removal.
    ''' </summary>
    Public Sub RemoveBrokenParameters()
        Dim ask As ngParameterCollection = Me.AskParameters
        Dim ds As DataStructure
        Dim noValPrm As ngParameter
        ' Holds IDs of the current data structure only; it is cleared at the start of each one,
        ' and removal waits until the scan ends so ds.Parameters is not changed while it is being
        ' enumerated.
        Dim PrmToRemove As New ArrayList
        Dim metaParamMatch As ngParameter
        ' Despite its name, True means a compatible ask parameter was found and the parameter is
        ' kept; False after the search sends the parameter to PrmToRemove.
        Dim ToRemove As Boolean = False
        Dim val As ngParamValue
        For Each ds In myDataStructures
            PrmToRemove.Clear()
            For Each noValPrm In ds.Parameters
                ' Ask parameters themselves are never checked; only fixed parameters that refer to
                ' them by name can be removed.
                If noValPrm.Ask = False Then   'only execution and report view mode
                    For Each val In noValPrm.Values
                        ' Only input-filter values refer to an ask parameter; values of any other
                        ' type never trigger removal.
                        If val.ValueType = E_ValueType.EVT_InputFilter Then
                            ToRemove = False
                            For Each metaParamMatch In ask
                                ' Between and Not Between ask parameters carry two runtime names,
                                ' one for each bound, formed by appending "A" and "B".
                                If metaParamMatch.Operator.ID = ahOperators.OperatorType.OP_BETWEEN Or _
                                        metaParamMatch.Operator.ID = ahOperators.OperatorType.OP_NOTBETWEEN Then
                                    If val.Value = metaParamMatch.RuntimeParameterName & "A" _
                                        Or val.Value = metaParamMatch.RuntimeParameterName & "B" Then
                                        ' The first name match ends the search either way, so a
                                        ' later ask parameter with the same name but a matching
                                        ' category is never considered.
                                        If ahUtility.GetDataCategory(noValPrm.Column.DataType) <> _
                                           ahUtility.GetDataCategory(metaParamMatch.Column.DataType) Then
                                            'missing column compatibility condition
                                            ToRemove = False
                                            Exit For
                                        Else
                                            ToRemove = True
                                            Exit For
                                        End If
                                    End If
                                Else
                                    If val.Value = metaParamMatch.RuntimeParameterName Then
                                        If ahUtility.GetDataCategory(noValPrm.Column.DataType) <> _
                                            ahUtility.GetDataCategory(metaParamMatch.Column.DataType) Then
                                            'missing column compatibility condition
                                            ToRemove = False
                                            Exit For
                                        Else
                                            ToRemove = True
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                            ' One unresolved input-filter value is enough to drop the parameter;
                            ' Exit For stops the value loop so the same ID is not added twice.
                            If ToRemove = False Then
                                PrmToRemove.Add(noValPrm.ID)
                                Exit For
                            End If
                        End If
                    Next
                End If
            Next

            For Each PrmId As Integer In PrmToRemove
                ds.Parameters.RemoveParameter(PrmId)
            Next
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Returns Nothing and sets sErrMsg when the primary object is broken; otherwise returns up to
    ''' five rows for the current report selection. alDisplayColumns is filled by the data-layer
    ''' helper as a side effect.
    ''' </summary>
    Public Function GetPreviewDataForAllSelectedObjects(ByRef DBInfo As ahMetadata, ByRef alDisplayColumns As ArrayList, ByRef sErrMsg As String) As DataTable
        Dim dt As DataTable = Nothing
        If Not PrimaryObject.GetBroken Then
            Dim Connection As DatabaseConnection = Me.PrimaryObject.Database
            ' With the "AltDB" preview method, PreviewAttribute holds the ID of another connection
            ' to preview against. If that lookup throws, the object's own connection is used so
            ' the preview still runs.
            If Connection.PreviewMethod = "AltDB" Then
                Try
                    Connection = ahUtility.NewSettings.GetConnectionFromID(Connection.PreviewAttribute)
                Catch ex As Exception
                    Connection = Me.PrimaryObject.Database
                End Try
            End If
            ' Session parameters are resolved on the builder after all columns and criteria are in
            ' place and before it is executed.
            If PrimaryObject.HasStoredProcedure() Then
                Dim SPBuilder As ahSPBuilder = GetSPDataLayer(alDisplayColumns)
                SPBuilder.ResolveSessionParameters()
                dt = DBInfo.GetSPDistinctColumnValues(Connection, SPBuilder, sErrMsg)
                Return dt
            Else
                Dim AL As New ArrayList
                ' AL receives the builder's SQL parameter list, which is passed with the SQL text
                ' so parameter values travel separately from the statement.
                Dim SelectClause As String = GetSQLDataLayer(alDisplayColumns, AL)
                ahUtility.ResolveTokens(SelectClause)
                dt = DBInfo.GetSQLDistinctColumnValues(Connection, SelectClause, sErrMsg, AL)
            End If
        Else
            sErrMsg = "At least one selected object is broken. Please remove the broken objects and try again."
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Builds the preview SELECT for all available report columns, adds the report's sort order,
    ''' FROM clause, fixed non-ask criteria and each used object's admin parameters. Returns the SQL
    ''' text and hands back the parameter list through alSQLParameters.
    ''' </summary>
    Private Function GetSQLDataLayer(ByRef alDisplayColumns As ArrayList, ByRef alSQLParameters As ArrayList) As String

        Dim Connection As DatabaseConnection = Me.PrimaryObject.Database
        Dim Query As New ahSQLBuilder(Connection.DatabaseType, _
                                        Connection.AdHocDBType, _
                                        Connection.UseANSI, _
                                        Connection.dbConnectionType)
        ' Limits the preview to five rows.
        Query.RecordLimit = 5
        ' Follows the report's distinct setting here, while the single-object preview always sets
        ' Distinct to False.
        Query.Distinct = IsDistinct

        Dim columns As ArrayList = Me.AvailableColumns(False, False, ahUtility.DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL, _
                                                       False, True, True)
        For Each aColumn As AHDataSourceColumn In columns
            If Not aColumn.Broken Then
                Dim dataType As OleDbType, alias_Renamed As String

                dataType = aColumn.DataType
                alias_Renamed = aColumn.UniqueColumnAlias

                ' The pair's ID is the unique column alias, the same alias given to the select
                ' column, so result columns can be matched to their labels.
                Dim sLP As New StringListPair
                sLP.ID = alias_Renamed
                ' With one selected object the plain label is enough; with several, the qualified
                ' label tells apart same-named columns from different objects.
                If SelectedObjectsCount = 1 Then
                    sLP.Value = aColumn.ColumnLabel
                Else
                    sLP.Value = aColumn.QualifiedLabel
                End If
                alDisplayColumns.Add(sLP)
                Select Case aColumn.ColumnType
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED, AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED
                        Query.AddSelectCalculatedColumn(aColumn.ResolvedColumnDefinition, dataType, alias_Renamed, "")
                    ' Statistical columns get a display pair but are not added to the SELECT.
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL
                    Case Else
                        Query.AddSelectColumn(aColumn.ResolvedColumnDefinition, dataType, alias_Renamed)
                End Select
            End If
        Next

        Dim sortColumns As ArrayList = Me.GetOrderByColumns
        For Each aSortColumn As OrderColumn In sortColumns
            If Not aSortColumn.DataColumn.Broken Then
                Dim strColumn As String, dataType As OleDbType, alias_Renamed As String

                strColumn = aSortColumn.DataColumn.QualifiedName
                dataType = aSortColumn.DataColumn.DataType
                alias_Renamed = aSortColumn.DataColumn.UniqueColumnAlias
                Dim direction As String = aSortColumn.Direction
                ' Any direction other than exactly "Descending", including empty, sorts ascending.
                direction = IIf(direction = "Descending", "DESC", "ASC")
                Query.AddSortColumn(strColumn, dataType, alias_Renamed, direction, True)
            End If
        Next

        'Create the appropriate from clause
        Dim UsedAHObjects As New ArrayList
        ' GetFromClause fills UsedAHObjects with the objects it puts in the query; the
        ' admin-parameter loop below depends on that list, so this call must come first.
        GetFromClause(Query, False, UsedAHObjects)

        For Each prm As ngParameter In Me.Parameters
            ' Only fixed parameters that are not ask parameters become criteria here; ask
            ' parameters are left out of the preview.
            If prm.ParamType = ngParameter.ParameterType.Fixed Then
                Dim bitCmd As String = prm.BitCmd
                Dim opInvariant As String = prm.Operator.InvariantName
                ' For the "sl" control type, cascading-list operators become plain Equal to / Not
                ' equal to. The lower-casing uses the invariant culture so the comparison does not
                ' depend on the server's locale.
                If prm.ControlType = "sl" Then
                    If opInvariant.ToLower(CultureInfo.InvariantCulture) = "in cascading list" Then
                        opInvariant = "Equal to"
                    ElseIf opInvariant.ToLower(CultureInfo.InvariantCulture) = "not in cascading list" Then
                        opInvariant = "Not equal to"
                    End If
                End If
                Dim prmValues As ArrayList = prm.Values
                Dim bAsk As Boolean = prm.Ask
                Dim iLevel As Integer = prm.Level
                If Not bAsk Then
                    ' Calculated and user-defined columns are wrapped as SQLCalculatedColumn over
                    ' their resolved definition; every other column type is a plain SQLColumn.
                    If prm.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Or _
                       prm.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                        Dim sqlColumn3 As New SQLCalculatedColumn(prm.Column.ResolvedColumnDefinition, prm.Column.DataType)
                        Query.AddAdminCriterion(sqlColumn3, bitCmd, opInvariant, prmValues, False, False, prm.IgnoreTime, iLevel, "", False)
                    Else
                        Dim sqlColumn As New SQLColumn(prm.Column.ResolvedColumnDefinition, prm.Column.DataType)
                        Query.AddAdminCriterion(sqlColumn, bitCmd, opInvariant, prmValues, False, False, prm.IgnoreTime, iLevel, "", False)
                    End If
                End If
            End If
        Next
        For Each dsObj As AHDataSourceObject In UsedAHObjects
            AdminParamHandler(dsObj, False, Query)
        Next

        ' Read after all criteria and admin parameters are added so the list holds every parameter
        ' the SQL refers to.
        alSQLParameters = Query.GetSQLParameters()

        Return Query.Output(Nothing, False)
    End Function

    ''' <summary>
    ''' Stored-procedure counterpart of GetSQLDataLayer, building an ahSPBuilder instead of SQL
    ''' text. Display pairs use ColumnName as ID, and criteria name columns by UniqueColumnAlias
    ''' rather than by definition. Admin parameters come only from the primary object, and Distinct
    ''' is not set.
    ''' </summary>
    Private Function GetSPDataLayer(ByRef alDisplayColumns As ArrayList) As ahSPBuilder

        Dim Connection As DatabaseConnection = Me.PrimaryObject.Database
        Dim SPBuilder As New ahSPBuilder(Connection.DatabaseType, _
                                        Connection.AdHocDBType, _
                                        Connection.dbConnectionType)
        SPBuilder.RecordLimit = 5

        Dim columns As ArrayList = Me.AvailableColumns(False, False, ahUtility.DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL, _
                                                       False, True, True)
        For Each aColumn As AHDataSourceColumn In columns
            If Not aColumn.Broken Then
                Dim strColumn As String, dataType As OleDbType, alias_Renamed As String
                strColumn = aColumn.QualifiedName
                dataType = aColumn.DataType
                alias_Renamed = aColumn.UniqueColumnAlias

                Dim sLP As New StringListPair
                sLP.ID = aColumn.ColumnName
                If SelectedObjectsCount = 1 Then
                    sLP.Value = aColumn.ColumnLabel
                Else
                    sLP.Value = aColumn.QualifiedLabel
                End If
                alDisplayColumns.Add(sLP)
                ' Extended and calculated columns select their resolved definition; any other
                ' non-statistical column is selected by its qualified name.
                Select Case aColumn.ColumnType
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED
                        strColumn = aColumn.ResolvedColumnDefinition
                        SPBuilder.AddSelectColumn(strColumn, dataType, alias_Renamed)
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED, AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED
                        SPBuilder.AddSelectCalculatedColumn(aColumn.ResolvedColumnDefinition, dataType, alias_Renamed, "")
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL
                    Case Else
                        SPBuilder.AddSelectColumn(strColumn, dataType, alias_Renamed)
                End Select
            End If
        Next

        Dim sortColumns As ArrayList = Me.GetOrderByColumns

        For Each aSortColumn As OrderColumn In sortColumns
            If Not aSortColumn.DataColumn.Broken Then
                Dim strColumn As String, dataType As OleDbType, alias_Renamed As String

                strColumn = aSortColumn.DataColumn.QualifiedName
                dataType = aSortColumn.DataColumn.DataType
                alias_Renamed = aSortColumn.DataColumn.UniqueColumnAlias
                Dim direction As String = aSortColumn.Direction
                direction = IIf(direction = "Descending", "DESC", "ASC")
                SPBuilder.AddSortColumn(strColumn, dataType, alias_Renamed, direction)
            End If
        Next

        ' The procedure to call and its required filters come from the primary object.
        SPBuilder.ProcedureName = PrimaryObject.ProcedureName()
        ' Required filters are added only when the collection exists and is non-empty.
        If Not IsNothing(PrimaryObject.RequiredFilters) Then
            If PrimaryObject.RequiredFilters.Count > 0 Then
                SPBuilder.AddSQLParameters(PrimaryObject.RequiredFilters)
            End If
        End If

        For Each prm As ngParameter In Me.Parameters
            If prm.ParamType = ngParameter.ParameterType.Fixed Then
                Dim bitCmd As String = prm.BitCmd
                Dim opInvariant As String = prm.Operator.InvariantName
                If prm.ControlType = "sl" Then
                    If opInvariant.ToLower(CultureInfo.InvariantCulture) = "in cascading list" Then
                        opInvariant = "Equal to"
                    ElseIf opInvariant.ToLower(CultureInfo.InvariantCulture) = "not in cascading list" Then
                        opInvariant = "Not equal to"
                    End If
                End If
                Dim prmValues As ArrayList = prm.Values
                Dim bAsk As Boolean = prm.Ask
                Dim iLevel As Integer = prm.Level
                If Not bAsk Then
                    If prm.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Or _
                        prm.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                        ' Criteria in this path refer to columns by their unique alias, not by the
                        ' column definition used in the SQL path.
                        Dim sqlColumn3 As New SQLCalculatedColumn(prm.Column.UniqueColumnAlias, prm.Column.DataType)
                        SPBuilder.AddAdminCriterion(sqlColumn3, bitCmd, opInvariant, prmValues, _
                                                    False, False, prm.IgnoreTime, iLevel, "", False)
                    Else

                        If prm.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
                            Dim sqlColumn4 As New SQLColumn(prm.Column.UniqueColumnAlias, prm.Column.DataType)
                            SPBuilder.AddAdminCriterion(sqlColumn4, bitCmd, opInvariant, prmValues, _
                                                        False, False, prm.IgnoreTime, iLevel, "", False)
                        Else

                            Dim sqlColumn As New SQLColumn(prm.Column.UniqueColumnAlias, prm.Column.DataType)
                            SPBuilder.AddAdminCriterion(sqlColumn, bitCmd, opInvariant, prmValues, _
                                         False, False, prm.IgnoreTime, iLevel, "", False)
                        End If
                    End If
                End If
            End If
        Next

        ' Runs last, after all columns, sorts and criteria are on the builder.
        Me.AdminParamHandler(PrimaryObject, False, SPBuilder)
        Return SPBuilder
    End Function

    ''' <summary>
    ''' Previews one object identified by objectKey. The key must exist in the primary key of the
    ''' "Tb" table, since Rows.Find returns Nothing otherwise and the next line reads from the row.
    ''' A row flagged as deleted returns Nothing without setting sErrMsg.
    ''' </summary>
    Public Function GetPreviewDataForObject(ByRef DBInfo As ahMetadata, _
                                            ByVal objectKey As String, _
                                            ByRef alDisplayColumns As ArrayList, _
                                            ByRef sObjectLabel As String, _
                                            ByRef sErrMsg As String) As DataTable
        Dim Tb As DataTable = OCDataSet.Tables("Tb")
        Dim Cl As DataTable = OCDataSet.Tables("Cl")
        Dim dt As DataTable = Nothing
        Dim tbRow As DataRow = Tb.Rows.Find(objectKey)
        Dim isDeleted As Integer = tbRow("Deleted")
        If isDeleted = 1 Then
            Return Nothing
        Else
            ' Object details come from ahMetadata using the row's ObjectID, and the object's own
            ' connection is the default.
            Dim ofsObj As AHDataSourceObject = DBInfo.GetObjectDetails(tbRow("ObjectID"))
            Dim Connection As DatabaseConnection = ofsObj.Database
            If Connection.PreviewMethod = "AltDB" Then
                Try
                    Connection = ahUtility.NewSettings.GetConnectionFromID(Connection.PreviewAttribute)
                Catch ex As Exception
                    Connection = ofsObj.Database
                End Try
            End If
            ' An object type of "SP" selects the stored-procedure builder; any other type goes
            ' through generated SQL.
            If ofsObj.ObjectType = "SP" Then
                Dim SPBuilder As ahSPBuilder = GetSPQueryForDataPreview(DBInfo, ofsObj, alDisplayColumns, sObjectLabel, tbRow)
                SPBuilder.ResolveSessionParameters()
                dt = DBInfo.GetSPDistinctColumnValues(Connection, SPBuilder, sErrMsg)
            Else
                Dim AL As New ArrayList
                Dim SelectClause As String = GetQueryForDataPreview(DBInfo, ofsObj, alDisplayColumns, sObjectLabel, AL, tbRow)
                ' Session tokens are resolved here through the returned string, while the
                ' all-objects path calls ResolveTokens on SelectClause instead.
                SelectClause = ahUtility.ResolveSessionTokensInString(SelectClause)
                dt = DBInfo.GetSQLDistinctColumnValues(Connection, SelectClause, sErrMsg, AL)
            End If
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Builds preview SQL for a single object from its column rows rather than from the report's
    ''' selection. Data type and display label come from each column row, while the definition and
    ''' alias come from the matching column object. Distinct is off, and admin parameters go through
    ''' DBInfo.AdminParamHandler with True rather than this class's own handler.
    ''' </summary>
    Private Function GetQueryForDataPreview(ByVal DBInfo As ahMetadata, ByVal dsObj As AHDataSourceObject, ByRef alDisplayColumns As ArrayList, ByRef sObjectLabel As String, ByRef alSQLParameters As ArrayList, ByRef drObj As DataRow) As String
        Dim rowColumns As New DataTable

        Dim Connection As DatabaseConnection = dsObj.Database
        Dim Query As New ahSQLBuilder(Connection.DatabaseType, _
                                        Connection.AdHocDBType, _
                                        Connection.UseANSI, _
                                        Connection.dbConnectionType)
        Query.RecordLimit = 5
        Query.Distinct = False

        ' The object label is passed back to the caller for display.
        sObjectLabel = drObj("ObjectLabel").ToString()

        Dim drColumn As DataRow
        Dim aColumn As AHDataSourceColumn
        ' Columns come from the "ObjectsToColumns" relation, so only columns linked to this object
        ' row are previewed.
        For Each drColumn In drObj.GetChildRows("ObjectsToColumns")
            aColumn = dsObj.GetColumnByID(drColumn("ColumnID"))
            If Not aColumn.Broken Then
                Dim strColumn As String, dataType As OleDbType, alias_Renamed As String
                alias_Renamed = aColumn.UniqueColumnAlias
                dataType = drColumn("DataType")

                Dim sLP As New StringListPair
                sLP.ID = alias_Renamed
                sLP.Value = drColumn("ColDesc").ToString
                alDisplayColumns.Add(sLP)
                ' Column type "U" is added as a calculated column; "E" and every other type become
                ' plain select columns over the resolved definition.
                Select Case drColumn("ColumnType").ToString()
                    Case "U"
                        If drObj("ObjectType").ToString() = "E" Then
                            strColumn = aColumn.ResolvedColumnDefinition
                            Query.AddSelectCalculatedColumn(strColumn, dataType, alias_Renamed, "")
                        Else
                            strColumn = aColumn.ResolvedColumnDefinition
                            Query.AddSelectCalculatedColumn(strColumn, dataType, alias_Renamed, "")
                        End If
                    Case "E"
                        strColumn = aColumn.ResolvedColumnDefinition
                        Query.AddSelectColumn(strColumn, dataType, alias_Renamed)
                    Case Else
                        strColumn = aColumn.ResolvedColumnDefinition
                        Query.AddSelectColumn(strColumn, dataType, alias_Renamed)
                End Select
            End If
        Next

        'Create the appropriate from clause
        Dim UsedAHObjects As New ArrayList
        ' Fills UsedAHObjects with the object and its joined objects, which the loop below uses
        ' for admin parameters.
        GetDataPreviewFromClause(dsObj, Query, UsedAHObjects)

        For Each dsObjX As AHDataSourceObject In UsedAHObjects
            DBInfo.AdminParamHandler(dsObjX, True, Query)
        Next

        alSQLParameters = Query.GetSQLParameters()

        Return Query.Output(Nothing, False)
    End Function

    ''' <summary>
    ''' Stored-procedure version of GetQueryForDataPreview. Display pairs use ColumnName as ID, and
    ''' ordinary columns are selected by qualified name rather than resolved definition. Procedure
    ''' name, required filters and admin parameters come from dsObj alone.
    ''' </summary>
    Private Function GetSPQueryForDataPreview(ByVal DBInfo As ahMetadata, ByVal dsObj As AHDataSourceObject, ByRef alDisplayColumns As ArrayList, ByRef sObjectLabel As String, ByRef drObj As DataRow) As ahSPBuilder
        Dim rowColumns As New DataTable
        Dim SPBuilder As New ahSPBuilder(dsObj.Database.DatabaseType, _
                                        dsObj.Database.AdHocDBType, _
                                        dsObj.Database.dbConnectionType)

        SPBuilder.RecordLimit = 5

        sObjectLabel = drObj("ObjectLabel").ToString()

        Dim drColumn As DataRow
        Dim aColumn As AHDataSourceColumn
        For Each drColumn In drObj.GetChildRows("ObjectsToColumns")
            aColumn = dsObj.GetColumnByID(drColumn("ColumnID"))
            If Not aColumn.Broken Then
                Dim strColumn As String, dataType As OleDbType, alias_Renamed As String
                alias_Renamed = aColumn.UniqueColumnAlias
                dataType = drColumn("DataType")

                Dim sLP As New StringListPair
                sLP.ID = aColumn.ColumnName
                sLP.Value = drColumn("ColDesc").ToString
                alDisplayColumns.Add(sLP)
                Select Case drColumn("ColumnType").ToString()
                    Case "U"
                        If drObj("ObjectType").ToString() = "E" Then
                            strColumn = aColumn.ResolvedColumnDefinition
                            SPBuilder.AddSelectCalculatedColumn(strColumn, dataType, alias_Renamed, "")
                        Else
                            strColumn = aColumn.ResolvedColumnDefinition
                            SPBuilder.AddSelectCalculatedColumn(strColumn, dataType, alias_Renamed, "")
                        End If
                    Case "E"
                        strColumn = aColumn.ResolvedColumnDefinition
                        SPBuilder.AddSelectColumn(strColumn, dataType, alias_Renamed)
                    Case Else
                        strColumn = aColumn.QualifiedName
                        SPBuilder.AddSelectColumn(strColumn, dataType, alias_Renamed)
                End Select
            End If
        Next

        ' Procedure name and required filters are set after the column loop, before admin
        ' parameters are applied.
        SPBuilder.ProcedureName = dsObj.ProcedureName()
        If Not IsNothing(dsObj.RequiredFilters) Then
            If dsObj.RequiredFilters.Count > 0 Then
                SPBuilder.AddSQLParameters(dsObj.RequiredFilters)
            End If
        End If
        DBInfo.AdminParamHandler(dsObj, True, SPBuilder)

        Return SPBuilder
    End Function


    ''' <summary>
    ''' Sets the builder's table source, table type and alias for dsObj, registers dsObj in
    ''' alUsedObjects, adds its required filters, then lets the object add its joins. alUsedObjects
    ''' may be Nothing, in which case nothing is registered here.
    ''' </summary>
    Public Sub GetDataPreviewFromClause(ByRef dsObj As AHDataSourceObject, ByRef Query As ahSQLBuilder, ByRef alUsedObjects As ArrayList)
        'Get the appropriate from clause


        Dim sAlias As String = dsObj.UniqueObjectAlias
        Dim sScource As String = dsObj.ObjectDefinition

        ' A "VV" object supplies its own definition as the source with table type "V"; an "E"
        ' object takes its alias from its catalog primary object; other objects use their table
        ' source for the builder's connection type.
        If dsObj.ObjectType = "VV" Then
            Query.SetTableSource(sScource)
            Query.SetTableType("V")
        ElseIf dsObj.ObjectType = "E" Then
            sAlias = dsObj.CatalogPrimaryObject.UniqueObjectAlias
            Query.SetTableSource(dsObj.GetTableSource(Query.dbConnectionType))
            Query.SetTableType(dsObj.GetTableType)
        Else
            Query.SetTableSource(dsObj.GetTableSource(Query.dbConnectionType))
        End If
        Query.SetTableAlias(sAlias)
        If Not IsNothing(alUsedObjects) Then
            alUsedObjects.Add(dsObj)
        End If
        If Not IsNothing(dsObj.RequiredFilters) Then
            If dsObj.RequiredFilters.Count > 0 Then
                Query.AddSQLParameters(dsObj.RequiredFilters)
            End If
        End If
        ' A separate ahMetadata over the metadata connection is created for the join lookups.
        Dim oDB As New ahMetadata(Me.myDBContext.MetadataConnection)
        ' Null parameters are reset before joins are added.
        dsObj.ResetNullParameters()
        dsObj.AddJoinsToQuery(oDB, Query, False, alUsedObjects)

    End Sub

    Private Sub LoadMessageSettings()
        Dim oSettings As ahSettings = ahUtility.NewSettings()
        Dim oResManager As New ahResourceManager("GarlanixAdHoc")
        Dim sTmp As String
        Dim sPre As String = oSettings.RecCountPre & " " & "@Session.ahDataTable "
        Dim sPost As String = oSettings.GetValueIfThere("AdHoc", "ahRowCountPost") 'Get the value if the key exists otherwise give us nothing.

        If IsNothing(sPost) Then
            sPost = oResManager.GetResourceObject("RowCountPost").ToString()
        End If
        myRecCntMsg = sPre & sPost

        ' Stays empty when the ahRowCountClass setting is missing or no class row is found for it.
        myRecCntCls = ""
        sTmp = oSettings.GetValueIfThere("AdHoc", "ahRowCountClass") 'Get the value if the key exists otherwise give us nothing.
        Dim oDB As New ahMetadata(Me.myDBContext.MetadataConnection)
        If Not IsNothing(sTmp) Then
            Dim drClass As DataRow

            drClass = oDB.GetClass(sTmp)
            If Not IsNothing(drClass) Then
                myRecCntCls = drClass("Class").ToString()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Root element name depends only on whether the report is a mobile report.
    ''' </summary>
    Private Function GetRootElementName() As String

        If Me.IsMobileReport Then
            Return "MobileReport"
        Else
            Return "Report"
        End If
    End Function

    ''' <summary>
    ''' Walks every content item for a switch to mobile (bMobile True) or back. Tables and crosstabs
    ''' get append paging on mobile and interactive paging otherwise, and always set
    ''' bRefreshPagingCtrls. Links to reports whose mobile flag differs from the new mode are
    ''' cleared. The two ByRef flags are only ever set to True, never reset, so callers should start
    ''' them at False.
    ''' </summary>
    Public Sub UpdateContentsForMobileModeChange(bMobile As Boolean, ByRef bRefreshPagingCtrls As Boolean, ByRef bRefreshforLinks As Boolean)
        'Mobile = True if report is being switched to mobile, False if switched to non-mobile
        Dim aDB As New ahMetadata(Me.myDBContext.MetadataConnection)
        For Each aContent As BaseReportContent In myContents
            If aContent.ContentType = ahUtility.ContentType.CT_Table Then
                If bMobile Then
                    aContent.TablePagingStyle = BaseReportContent.PagingStyle.PS_APPEND
                Else
                    aContent.TablePagingStyle = BaseReportContent.PagingStyle.PS_INTERACTIVE
                End If
                bRefreshPagingCtrls = True
                For Each tblCol As TableColumn In aContent.GetTableColumns
                    ' Calculated table columns skip the link check but still go through the slider
                    ' check below.
                    If tblCol.ColumnType <> AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
                        ' Only columns with a positive link report ID are considered linked to
                        ' another report.
                        If tblCol.Column.LinkRptID > 0 Then
                            If tblCol.IsLinked Then
                                If bMobile Then
                                    If Not aDB.IsMobileReport(tblCol.Column.LinkRptID) Then
                                        tblCol.IsLinked = False
                                    End If
                                Else
                                    If aDB.IsMobileReport(tblCol.Column.LinkRptID) Then
                                        tblCol.IsLinked = False
                                    End If
                                End If
                            End If
                            ' The active content is flagged for link refresh whenever it has such
                            ' a column, whether or not the link was just cleared.
                            If aContent Is myActiveContent Then
                                bRefreshforLinks = True
                            End If
                        End If
                    End If
                    ' Slider visualizations are turned off when switching to mobile; they are not
                    ' restored when switching back.
                    If bMobile Then
                        If tblCol.VisualizationType = IDisplayableColumn.VisualizationType.SliderBG OrElse _
                                tblCol.VisualizationType = IDisplayableColumn.VisualizationType.SliderCL OrElse _
                                tblCol.VisualizationType = IDisplayableColumn.VisualizationType.SliderSQ Then
                            tblCol.VisualizationType = IDisplayableColumn.VisualizationType.None
                            If aContent Is myActiveContent Then
                                bRefreshforLinks = True
                            End If
                        End If
                    End If
                Next
            ElseIf aContent.ContentType = ahUtility.ContentType.CT_Crosstab Then
                If bMobile Then
                    aContent.TablePagingStyle = BaseReportContent.PagingStyle.PS_APPEND
                Else
                    aContent.TablePagingStyle = BaseReportContent.PagingStyle.PS_INTERACTIVE
                End If
                bRefreshPagingCtrls = True
                ' Crosstab label columns get the same link check as table columns; crosstabs have
                ' no slider handling.
                Dim xt As ngCrosstab = aContent.GetCrosstab
                For Each lblCol As ngCrosstabLabelColumn In xt.LabelColumns
                    If lblCol.LabelColumn.LinkRptID > 0 Then
                        If lblCol.IsLinked Then
                            If bMobile Then
                                If Not aDB.IsMobileReport(lblCol.LabelColumn.LinkRptID) Then
                                    lblCol.IsLinked = False
                                End If
                            Else
                                If aDB.IsMobileReport(lblCol.LabelColumn.LinkRptID) Then
                                    lblCol.IsLinked = False
                                End If
                            End If
                        End If
                        If aContent Is myActiveContent Then
                            bRefreshforLinks = True
                        End If
                    End If
                Next
            ElseIf aContent.ContentType = ahUtility.ContentType.CT_Chart Then
                Dim ch As ngChart = aContent.GetChart
                ' Charts keep their settings; a chart with a link column only marks the active
                ' content for link refresh.
                If ch.LinkColumnID > 0 Then
                    If aContent Is myActiveContent Then
                        bRefreshforLinks = True
                    End If
                End If
            End If
        Next
    End Sub

End Class
