' Validates calculated-column formulas by building and running a small probe query, builds the
' FROM clause from the primary data source object, and forwards most content and ordering
' operations to the active content or the active data structure. A formula check first picks the
' target connection, which may be an alternate preview connection. It then branches on whether the
' primary object is a stored procedure: the SQL path uses an ahSQLBuilder with the FROM clause,
' joins and admin parameters, and the procedure path uses an ahSPBuilder with the procedure name
' and required filters. The delegating members rely on myActiveContent and myActiveDataStructure
' being set, and SetActiveData keeps the second in step with the first. The column-name helpers
' check and repair names against the active data structure's available columns.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Globalization

Partial Public Class ngReportMetadata
    Implements ICloneable

#Region "Member Variables"
#End Region
    ''' <summary>
    ''' Returns the database type of a formula by selecting it as column "x" in a one-row query over
    ''' the primary object's FROM clause and asking ahMetadata for the type; bValid is passed
    ''' through by reference to GetDataType. When DesignTimeValidation is not "On", no query is
    ''' built and VarChar is returned.
    ''' </summary>
    Function CalculatedDataType(ByVal sFormula As String, Optional ByRef bValid As Boolean = True) As OleDb.OleDbType
        Dim oMetadata As New ahMetadata(myDBContext.MetadataConnection)
        If DesignTimeValidation = "On" Then

            Dim db As DatabaseConnection = PrimaryObject.Database
            'get alt databse
            If db.PreviewMethod = "AltDB" Then
                ' If the alternate preview connection cannot be loaded, the exception is swallowed
                ' and the primary database is used instead.
                Try
                    db = ahUtility.NewSettings().GetConnectionFromID(db.PreviewAttribute)
                Catch ex As Exception
                    db = PrimaryObject.Database
                End Try
            End If
            Dim oQuery As New ahSQLBuilder(db.DatabaseType, db.AdHocDBType, db.UseANSI, db.dbConnectionType)
            ' Only the result type is wanted, so one row is enough.
            oQuery.RecordLimit = 1
            Dim rsql As String
            ' Object keys in the formula are rewritten to table aliases so that the expression
            ' matches the aliases GetFromClause assigns.
            rsql = myActiveDataStructure.ResolveObjectKeysToAlias(sFormula)
            ' The Integer type given here is not the result; the type returned comes from
            ' GetDataType on the generated SQL.
            oQuery.AddSelectCalculatedColumn(rsql, OleDb.OleDbType.Integer, "x", "")
            ' Nothing is passed for the used-object list, so joins are added without collecting
            ' the joined objects.
            GetFromClause(oQuery, False, Nothing)
            Dim sQuery As String = oQuery.Output(Nothing, False)
            Return oMetadata.GetDataType(db, sQuery, oQuery.GetSQLParameters, bValid)
        Else
            'No real validation
            Return OleDb.OleDbType.VarChar
        End If
    End Function

    ''' <summary>
    ''' Returns True when the probe query runs, with up to five sample rows in dt and the column
    ''' type in dtType. On failure it returns False, puts the exception text in ErrMessage and sets
    ''' dt to Nothing. The alternate preview database is used only when bUseAltDB is True and the
    ''' primary database's PreviewMethod is "AltDB"; if loading it throws, the primary database is
    ''' used.
    ''' </summary>
    Function IsFormulaValid(ByVal sFormula As String, ByRef dtType As OleDb.OleDbType, ByRef ErrMessage As String, ByRef dt As DataTable, Optional ByRef alUsedColumns As ArrayList = Nothing, Optional ByVal bUseAltDB As Boolean = False, Optional ByRef bValid As Boolean = True) As Boolean

        Dim db As DatabaseConnection = PrimaryObject.Database
        'get alt databse
        If bUseAltDB AndAlso db.PreviewMethod = "AltDB" Then
            Try
                db = ahUtility.NewSettings().GetConnectionFromID(db.PreviewAttribute)
            Catch ex As Exception
                db = PrimaryObject.Database
            End Try
        End If
        ' Stored-procedure sources have no table to select from, so they go through the procedure
        ' builder instead of the SQL builder.
        If PrimaryObject.HasStoredProcedure Then
            Return IsSPFormulaValid(sFormula, dtType, ErrMessage, dt, alUsedColumns, bValid, db)
        Else
            Return IsSQLFormulaValid(sFormula, dtType, ErrMessage, dt, alUsedColumns, bValid, db)
        End If

    End Function
    ''' <summary>
    ''' Builds a SELECT of the formula (alias "x") plus the given columns over the full FROM clause
    ''' with joins, applies admin parameters to every object used, then runs it with a five-row
    ''' limit.
    ''' </summary>
    Private Function IsSQLFormulaValid(ByVal sFormula As String, ByRef dtType As OleDb.OleDbType, ByRef ErrMessage As String, ByRef dt As DataTable, ByRef alUsedColumns As ArrayList, ByRef bValid As Boolean, ByRef rDatabase As DatabaseConnection) As Boolean
        Dim rsql As String
        rsql = myActiveDataStructure.ResolveObjectKeysToAlias(sFormula)
        Dim oQuery As New ahSQLBuilder(rDatabase.DatabaseType, rDatabase.AdHocDBType, rDatabase.UseANSI, rDatabase.dbConnectionType)
        oQuery.AddSelectCalculatedColumn(rsql, OleDb.OleDbType.Integer, "x", "")

        ' Columns passed in alUsedColumns are added to the select list. User-defined and
        ' calculated columns are added as expressions, statistical columns are skipped, and all
        ' others are added as plain columns.
        If Not IsNothing(alUsedColumns) Then
            Dim oc As AHDataSourceColumn
            For Each oc In alUsedColumns
                Dim colType As OleDb.OleDbType = oc.DataType
                Dim UColAlias As String = oc.UniqueColumnAlias
                Select Case oc.ColumnType
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED, AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED
                        oQuery.AddSelectCalculatedColumn(oc.ResolvedColumnDefinition, colType, UColAlias, "")

                    Case AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL

                    Case Else
                        oQuery.AddSelectColumn(oc.ResolvedColumnDefinition, colType, UColAlias)
                End Select
            Next
        End If

        ' GetFromClause fills this list with the primary object and any objects added by
        ' AddJoinsToQuery, so admin parameters can be applied to each one below.
        Dim alUsedObjects As New ArrayList
        GetFromClause(oQuery, False, alUsedObjects)

        Dim oDataSourceObject As AHDataSourceObject

        For Each oDataSourceObject In alUsedObjects
            AdminParamHandler(oDataSourceObject, True, oQuery)
        Next


        ' Parameters are read only after the FROM clause, joins and admin parameters have all been
        ' added, so every parameter they contribute is included.
        Dim sqlParams As ArrayList = oQuery.GetSQLParameters
        oQuery.RecordLimit = 5
        Dim sQuery As String = oQuery.Output(Nothing, False)
        ' Session tokens are replaced in the final SQL text, after Output has produced it.
        sQuery = ahUtility.ResolveSessionTokensInString(sQuery)

        Try
            Dim oMetadataAH As New ahMetadata(myDBContext.MetadataConnection)
            ' A failure here goes to the outer Catch, so the formula is reported invalid along
            ' with the database error text.
            dt = oMetadataAH.ExecuteQuery(rDatabase, sQuery, sqlParams)
            ' A failure to get the type is ignored: dtType keeps whatever value it came in with
            ' and the method still returns True.
            Try
                dtType = oMetadataAH.GetDataType(rDatabase, sQuery, sqlParams, bValid)
            Catch ex As Exception
            End Try
            Return True
        Catch ex As Exception
            ErrMessage = ex.Message
            dt = Nothing
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Procedure variant: keys are resolved to data tokens rather than aliases, and no FROM clause
    ''' is built, so only the primary object receives admin parameters.
    ''' </summary>
    Private Function IsSPFormulaValid(ByVal sFormula As String, ByRef dtType As OleDb.OleDbType, ByRef ErrMessage As String, ByRef dt As DataTable, ByRef alUsedColumns As ArrayList, ByRef bValid As Boolean, ByRef rDatabase As DatabaseConnection) As Boolean
        Dim rsql As String = myActiveDataStructure.ResolveObjectKeysToDataToken(sFormula)
        Dim oQuery As New ahSPBuilder(rDatabase.DatabaseType, rDatabase.AdHocDBType, rDatabase.dbConnectionType)
        oQuery.AddSelectCalculatedColumn(rsql, OleDb.OleDbType.Integer, "x", "")

        If Not IsNothing(alUsedColumns) Then
            Dim oc As AHDataSourceColumn
            For Each oc In alUsedColumns
                Dim qcn As String = oc.QualifiedName
                Dim colType As OleDb.OleDbType = oc.DataType
                Dim UColAlias As String = oc.UniqueColumnAlias
                Select Case oc.ColumnType
                    ' Extended columns are selected by their resolved definition; other plain
                    ' columns use the qualified name.
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED
                        qcn = oc.ResolvedColumnDefinition
                        oQuery.AddSelectColumn(qcn, colType, UColAlias)
                    Case AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED, AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED
                        oQuery.AddSelectCalculatedColumn(oc.ResolvedColumnDefinition, colType, UColAlias, "")

                    Case AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL

                    Case Else
                        oQuery.AddSelectColumn(qcn, colType, UColAlias)
                End Select
            Next

        End If


        oQuery.ProcedureName = PrimaryObject.ProcedureName()

        ' The primary object's required filters become procedure parameters when it has any.
        If Not IsNothing(PrimaryObject.RequiredFilters) AndAlso PrimaryObject.RequiredFilters.Count > 0 Then
            oQuery.AddSQLParameters(PrimaryObject.RequiredFilters)
        End If

        Dim oDataSourceObject As AHDataSourceObject
        oDataSourceObject = PrimaryObject
        AdminParamHandler(oDataSourceObject, True, oQuery)

        oQuery.RecordLimit = 5
        ' Session values are resolved on the builder's parameters here, not by string replacement
        ' as in the SQL path.
        oQuery.ResolveSessionParameters()

        Try
            Dim oMetadataAH As New ahMetadata(myDBContext.MetadataConnection)
            dt = oMetadataAH.ExecuteStoredProcedure(rDatabase, oQuery)
            ' The type is guessed from the returned data in column "x", whereas the SQL path asks
            ' the metadata layer for it.
            dtType = oMetadataAH.GuessColumnDataType(dt, "x")
            Return True
        Catch ex As Exception
            ErrMessage = ex.Message
            dt = Nothing
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets the builder's table source and alias from PrimaryObject, records that object in
    ''' alUsedObjects when a list is given, and adds its required filters as parameters. It then
    ''' resets null parameters and appends joins. A "VV" object uses its definition text as the
    ''' source with table type "V". An "E" object takes its alias from the catalog primary object
    ''' and its table type from GetTableType. Any other type gets a source chosen for the connection
    ''' type and no table type.
    ''' </summary>
    Sub GetFromClause(ByRef Query As ahSQLBuilder, ByVal Used As Boolean, ByRef alUsedObjects As ArrayList)
        Dim oDSO As AHDataSourceObject = PrimaryObject
        Dim oa As String = oDSO.UniqueObjectAlias
        Dim tc As String = oDSO.ObjectDefinition

        If oDSO.ObjectType = "VV" Then
            Query.SetTableSource(tc)
            Query.SetTableType("V")
        ElseIf (oDSO.ObjectType = "E") Then
            oa = oDSO.CatalogPrimaryObject.UniqueObjectAlias
            Query.SetTableSource(oDSO.GetTableSource(Query.dbConnectionType))
            Query.SetTableType(oDSO.GetTableType)
        Else
            Query.SetTableSource(oDSO.GetTableSource(Query.dbConnectionType))
        End If
        Query.SetTableAlias(oa)

        ' alUsedObjects may be Nothing, as when CalculatedDataType calls this, and then nothing is
        ' recorded.
        If Not IsNothing(alUsedObjects) Then
            alUsedObjects.Add(oDSO)
        End If

        If Not IsNothing(oDSO.RequiredFilters) AndAlso oDSO.RequiredFilters.Count > 0 Then
            Query.AddSQLParameters(oDSO.RequiredFilters)
        End If

        Dim oMetadata As New ahMetadata(myDBContext.MetadataConnection)

        oDSO.ResetNullParameters()
        ' AddJoinsToQuery receives the same list, so joined objects are appended after the primary
        ' object.
        oDSO.AddJoinsToQuery(oMetadata, Query, Used, alUsedObjects)

    End Sub
    ''' <summary>
    ''' Same table-source logic as GetFromClause, but for any object passed in. Joins are added only
    ''' for "E" objects, through their catalog primary object with Used False and no collection
    ''' list. Null parameters are reset after the filters are added.
    ''' </summary>
    Sub GetInfoFromClause(ByRef dsObj As AHDataSourceObject, ByRef Query As ahSQLBuilder, ByVal Used As Boolean, ByRef alUsedObjects As ArrayList)
        Dim oa As String = dsObj.UniqueObjectAlias
        Dim tc As String = dsObj.ObjectDefinition
        Dim oMetadata As New ahMetadata(myDBContext.MetadataConnection)
        If dsObj.ObjectType = "VV" Then
            Query.SetTableSource(tc)
            Query.SetTableType("V")
        ElseIf (dsObj.ObjectType = "E") Then
            oa = dsObj.CatalogPrimaryObject.UniqueObjectAlias
            Query.SetTableSource(dsObj.GetTableSource(Query.dbConnectionType))
            Query.SetTableType(dsObj.GetTableType)
            dsObj.CatalogPrimaryObject.AddJoinsToQuery(oMetadata, Query, False, Nothing)
        Else
            Query.SetTableSource(dsObj.GetTableSource(Query.dbConnectionType))
        End If
        Query.SetTableAlias(oa)

        If Not IsNothing(alUsedObjects) Then
            alUsedObjects.Add(dsObj)
        End If


        If Not IsNothing(dsObj.RequiredFilters) AndAlso dsObj.RequiredFilters.Count > 0 Then
            Query.AddSQLParameters(dsObj.RequiredFilters)
        End If

        dsObj.ResetNullParameters()

    End Sub
    Function GetIncludedObjects() As ArrayList
        Return PrimaryObject.GetIncludedObjects
    End Function
    ''' <summary>
    ''' Calls Cleanup on the primary object of each data structure, skipping data structures that
    ''' have none.
    ''' </summary>
    Sub Cleanup()
        Dim ds As DataStructure
        For Each ds In myDataStructures
            If Not IsNothing(ds.PrimaryObject) Then ds.PrimaryObject.Cleanup()
        Next
    End Sub
    ''' <summary>
    ''' Ordering members forward to the active data structure, so they act on whatever SetActiveData
    ''' last selected.
    ''' </summary>
    Function GetOrderByTriplet() As ArrayList
        Return myActiveDataStructure.GetOrderByTriplet()
    End Function
    Function GetOrderableColumns() As ArrayList
        Return myActiveDataStructure.GetOrderableColumns
    End Function
    Function GetOrderByColumns() As ArrayList
        Return myActiveDataStructure.GetOrderByColumns
    End Function
    ''' <summary>
    ''' Grouping, layer and aggregation members forward to the active content; Layer is passed
    ''' through unchanged.
    ''' </summary>
    Function GetGroupDetails() As ArrayList
        Return myActiveContent.GetGroupDetails()
    End Function
    Function GetGroupLayerCount() As Integer
        Return myActiveContent.GetGroupLayerCount
    End Function
    Function GetXGroupByKeys(ByVal Layer As Integer, Optional ByVal bQualifiedLabel As Boolean = True) As ArrayList
        Return myActiveContent.GetXGroupByKeys(Layer, bQualifiedLabel)
    End Function

    Function GetXGroupByColumnAliases() As ArrayList
        Return myActiveContent.GetXGroupByColumnAliases()
    End Function

    Function GetCrosstabLayerColumnAliases() As ArrayList
        Return myActiveContent.GetCrosstabLayerColumnAliases()
    End Function

    Function SelectNongroupedColumns(ByVal Category As ahUtility.DataCategory, ByVal Layer As Integer, Optional ByVal bQualifiedLabel As Boolean = True) As ArrayList
        Return myActiveContent.SelectNongroupedColumns(Category, Layer, bQualifiedLabel)
    End Function

    Function GetAllXGroupByColumns() As ArrayList
        Return myActiveContent.GetAllXGroupByColumns()
    End Function
    Function GetAllCrosstabLayerColumns() As ArrayList
        Return myActiveContent.GetAllCrosstabLayerColumns
    End Function

    Function GetXGroupByColumns(ByVal Layer As Integer) As ArrayList
        Return myActiveContent.GetXGroupByColumns(Layer)
    End Function

    Function GetLayerFeatures(ByVal Layer As Integer) As ahLayerFeatures
        Return myActiveContent.GetLayerFeatures(Layer)
    End Function
    Sub RemoveLayer(ByVal Layer As Integer)
        myActiveContent.RemoveLayer(Layer)
    End Sub

    Sub GroupingLayerMoveUp(ByVal Layer As Integer)
        myActiveContent.GroupingLayerMoveUp(Layer)
    End Sub
    Sub GroupingLayerMoveDown(ByVal Layer As Integer)
        myActiveContent.GroupingLayerMoveDown(Layer)
    End Sub
    Function GetXAggregatedColumns(ByVal Layer As Integer) As ArrayList
        Return myActiveContent.GetXAggregatedColumns(Layer)
    End Function

    Function HasAggregateableColumns(ByVal Layer As Integer) As Boolean
        Return myActiveContent.HasAggregateableColumns(Layer)
    End Function

    Function SelectLayeredAggregateableColumns(ByVal Layer As Integer, ByVal bQualifiedLabel As Boolean) As ArrayList
        Return myActiveContent.SelectLayeredAggregateableColumns(Layer, bQualifiedLabel)
    End Function

    Sub UpdateXAggregatedColumn(ByVal alGrp As ArrayList, ByVal Layer As Integer)
        myActiveContent.UpdateXAggregatedColumn(alGrp, Layer)
    End Sub
    Sub UpdateXGroupByColumn(ByVal alGrp As ArrayList, ByVal Layer As Integer)
        myActiveContent.UpdateXGroupByColumn(alGrp, Layer)
    End Sub

    Public Sub UpdateLayerFeatures(ByVal NoDrillDownValue As Boolean, ByVal NoDetailRowsValue As Boolean, ByVal ColumnDrillDownGrouped As Boolean, ByVal ColumnDrillDownAggregate As Boolean, ByVal ColumnDrillDownColumnID As String, ByVal IncludeSummaryRow As Boolean, ByVal SummaryRowCaption As String, ByVal DrillDownColHeader As String, ByVal DrillDownRowSuffix As String, ByVal Layer As Integer)
        myActiveContent.UpdateLayerFeatures(NoDrillDownValue, NoDetailRowsValue, ColumnDrillDownGrouped, ColumnDrillDownAggregate, ColumnDrillDownColumnID, IncludeSummaryRow, SummaryRowCaption, DrillDownColHeader, DrillDownRowSuffix, Layer)
    End Sub
    ''' <summary>
    ''' Checks whether a saved report uses a join. It loads the definition "ahReport" followed by
    ''' the ID (for example ReportID 12 gives "ahReport12") from the mobile or standard report
    ''' folder, then looks for any DataSource element under AdhocMetadata whose RelationID matches.
    ''' With bCheckOnlyReverse, RelationDirection must also be '1'. Only ReportID below 1 throws;
    ''' any error while loading or querying returns False.
    ''' </summary>
    Public Function UsesJoin(ByVal ReportID As Integer, ByVal JoinID As Integer, ByVal AltPath As String, Optional ByVal bCheckOnlyReverse As Boolean = False) As Boolean
        Dim bReturn As Boolean = False
        If ReportID < 1 Then
            Throw New ArgumentOutOfRangeException("ReportID", ReportID, "ReportID must be greater than zero.")
        End If
        Try
            Dim settings As ahSettings = ahUtility.NewSettings()
            Dim xDoc As XmlDocument
            Dim oDef As New DefinitionManager(AltPath, settings.ExtDef)
            If IsMobileReport Then
                xDoc = oDef.GetXML(FileManager.MOBILE_REPORT_FOLDER, "ahReport" + ReportID.ToString)
            Else
                xDoc = oDef.GetXML(FileManager.REPORT_FOLDER, "ahReport" + ReportID.ToString)
            End If
            Dim oNodes As XmlNodeList
            If bCheckOnlyReverse Then
                oNodes = xDoc.SelectNodes("/" & GetRootElementName() & "/AdhocMetadata//*/DataSource[@RelationID='" & JoinID.ToString & "' and @RelationDirection='1']")
            Else
                oNodes = xDoc.SelectNodes("/" & GetRootElementName() & "/AdhocMetadata//*/DataSource[@RelationID='" & JoinID.ToString & "']")
            End If
            If oNodes.Count > 0 Then
                bReturn = True
            End If
        Catch ex As Exception
        End Try
        Return bReturn
    End Function
    Friend Function IncludeColumnInSelectStatement(ByRef oc As AHDataSourceColumn, ByVal IsSP As Boolean) As Boolean
        Return myActiveContent.IncludeColumnInSelectStatement(oc, IsSP)
    End Function

    ''' <summary>
    ''' Picks out the external parameters from this report's session parameters and stores them
    ''' against the report ID and user, only when there is at least one.
    ''' </summary>
    Public Sub UpdateCurrentUsersSessionParameters(ByVal UserID As Integer)

        Dim oMetadata As New ahMetadata(myDBContext.MetadataConnection)
        Dim alExtSessParams As ArrayList = oMetadata.GetExternalSessionParameters(Me.mySessionParameters)
        If alExtSessParams.Count > 0 Then
            oMetadata.UpdateExternalSessionParameters(Me.myID, UserID, alExtSessParams)
        End If
    End Sub

    Function GetColumnByKey(ByVal Key As String) As AHDataSourceColumn

        Return myActiveDataStructure.GetColumnByKey(Key)
    End Function

    Function GetTableColumnByIndex(ByVal Index As Integer) As TableColumn
        Return myActiveContent.GetTableColumnByIndex(Index)
    End Function

    Function GetColumnByObjectKeyAndColumnID(ByVal ObjectKey As String, ByVal ColumnID As Integer) As AHDataSourceColumn
        Return myActiveDataStructure.GetColumnByObjectKeyAndColumnID(ObjectKey, ColumnID)
    End Function

    ''' <summary>
    ''' After the removal the remaining order columns are renumbered so each Key equals its
    ''' position. For example, keys 0,1,2 with index 1 removed become 0,1.
    ''' </summary>
    Public Sub RemoveOrderByColumn(ByVal idx As Integer)
        myActiveDataStructure.SQLOrderColumns.RemoveAt(idx)
        Dim i As Integer = 0
        Dim oc As OrderColumn
        For Each oc In myActiveDataStructure.SQLOrderColumns
            oc.Key = i
            i += 1
        Next
    End Sub

    Sub SetOrderByColumn(ByRef OrdColKey As Integer, ByVal ColKey As String, ByVal Direction As String, ByVal nRowOrder As Integer)
        myActiveDataStructure.SetOrderByColumn(OrdColKey, ColKey, Direction, nRowOrder)
    End Sub

    Public Sub ResetOrderByColumnsOrder()
        myActiveDataStructure.ResetOrderByColumnsOrder()
    End Sub

    Public Function GetDisplayColumns() As ArrayList
        Return myActiveContent.GetTableColumns

    End Function

    Public Sub UpdateColumn(ByVal Index As Integer, ByVal Key As String, ByVal Header As String, ByVal Link As String, ByVal Sort As String, ByVal DisplayFormat As String, ByVal Width As String, Scale As String, ByVal Alignment As String, ByVal nRowOrder As Integer)
        myActiveContent.UpdateColumnTableColumn(Index, Key, Header, Link, Sort, DisplayFormat, Width, Scale, Alignment, nRowOrder)
    End Sub

    Public Sub ResetTableColumnsOrder()
        myActiveContent.ResetTableColumnOrder()
    End Sub

    Public Function GetAppearance(ByVal Index As Integer) As ArrayList

        Return myActiveContent.GetAppearance(Index)
    End Function

    Public Sub SetAppearance(ByVal Index As Integer, ByRef Appearance As ArrayList)
        myActiveContent.SetAppearance(Index, Appearance)
    End Sub

    Public Function GetSummary(ByVal Index As Integer) As ArrayList

        Return myActiveContent.GetSummary(Index)
    End Function

    ''' <summary>
    ''' Active content definitions are resolved again after the summary changes, so they reflect the
    ''' new summary settings.
    ''' </summary>
    Public Sub SetSummary(ByVal Index As Integer, ByRef Summary As ArrayList)
        myActiveContent.SetSummary(Index, Summary)
        ResolveActiveContentDefinitions()
    End Sub
    Public Sub SetVisualization(ByVal Index As Integer, ByVal Visualization As String, ByVal ShowData As Integer)
        myActiveContent.SetVisualization(Index, Visualization, ShowData)
    End Sub

    ''' <summary>
    ''' The active data structure changes only when there is active content with a non-empty
    ''' ContainerDataID; otherwise the current one is kept.
    ''' </summary>
    Sub SetActiveData()
        ' Set the active datastructure
        If Not IsNothing(myActiveContent) AndAlso myActiveContent.ContainerDataID <> String.Empty Then
            myActiveDataStructure = GetDataStructureByID(myActiveContent.ContainerDataID)
        End If
    End Sub
    ''' <summary>
    ''' Returns the first data structure whose ID matches. If none matches, it returns the element
    ''' at index 1 of myDataStructures.
    ''' </summary>
    Private Function GetDataStructureByID(ByVal ID As String) As DataStructure
        ' Default to the initial "defined" datastructure
        Dim ds As DataStructure
        Dim retval As DataStructure
        retval = myDataStructures(1)
        For Each ds In myDataStructures
            If ds.ID = ID Then
                retval = ds
                Exit For
            End If
        Next
        Return retval
    End Function
    Public Function GetCrosstab() As ngCrosstab
        Return myActiveContent.GetCrosstab()
    End Function
    Public Function GetHeatmap() As Heatmap
        Return myActiveContent.GetHeatmap()
    End Function
    Public Function GetChart() As ngChart
        Return myActiveContent.GetChart()
    End Function
    Public Sub UpdateChart(ByVal ID As Integer)
        myActiveContent.UpdateChart(ID)
    End Sub
    ''' <summary>
    ''' Fills the label's Appearance with the class name looked up by AppearanceID; an ID of 0 gives
    ''' an empty string. If the lookup returns no row, Appearance is left as it was.
    ''' </summary>
    Public Function GetLabel() As ngLabel
        Dim rLabel As ngLabel = myActiveContent.Label
        With rLabel
            If .AppearanceID = 0 Then
                .Appearance = ""
            Else
                Dim oMetadata As New ahMetadata(myDBContext.MetadataConnection)
                Dim dr As DataRow = oMetadata.GetClass(.AppearanceID)
                If Not IsNothing(dr) Then
                    .Appearance = dr("Class").ToString
                End If
            End If
        End With
        Return rLabel
    End Function
    ''' <summary>
    ''' Same appearance resolution as GetLabel, applied to the active content's image.
    ''' </summary>
    Public Function GetImage() As ngImage
        Dim rImage As ngImage = myActiveContent.Image
        With rImage
            If .AppearanceID = 0 Then
                .Appearance = ""
            Else
                Dim oMetadata As New ahMetadata(myDBContext.MetadataConnection)
                Dim dr As DataRow = oMetadata.GetClass(.AppearanceID)
                If Not IsNothing(dr) Then
                    .Appearance = dr("Class").ToString
                End If
            End If
        End With
        Return rImage
    End Function


    ''' <summary>
    ''' Fails when another column, with a different key, has the same name under an invariant
    ''' case-insensitive comparison. Renaming a column to its own current name therefore passes. The
    ''' friendly-name check runs only when there is no duplicate, and each failure sets its own
    ''' resource message from "Errors".
    ''' </summary>
    Public Function IsColumnNameValid(ByVal ColumnKey As String, ByVal ColumnName As String, ByRef ErrorMessage As String) As Boolean
        Dim bReturn As Boolean = True
        Dim ocs As AHDataSourceColumn
        For Each ocs In myActiveDataStructure.AvailableColumns(False)
            If ocs.ColumnKey <> ColumnKey And ocs.ColumnName.ToLower(CultureInfo.InvariantCulture) = ColumnName.ToLower(CultureInfo.InvariantCulture) Then
                bReturn = False
                Exit For
            End If
        Next
        Dim orm As New ahResourceManager("Errors")
        If Not bReturn Then
            ErrorMessage = orm.GetResourceObject("Err_ColumnNameUsed")
        ElseIf Not ahMetadata.IsFriendlyNameValid(ColumnName) Then
            bReturn = False
            ErrorMessage = orm.GetResourceObject("Err_ObjectDescriptionValid")
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Makes a usable column name. Leading digits are removed one at a time, and when one character
    ''' or less remains the name becomes "C". For example, "2024Sales" becomes "Sales", while "12"
    ''' and "1A" both become "C". On Oracle, names over 30 characters are cut to 27.
    ''' </summary>
    Public Function GetValidColumnName(ByVal ColumnKey As String, ByVal ColumnName As String) As String

        'check for numeric first character
        Dim sName As String = ColumnName
        Dim rgx As New Regex("^\d{1}")
        While rgx.IsMatch(sName)
            sName = sName.Substring(1)
            If sName.Length <= 1 Then
                sName = "C"
            End If
        End While
        ColumnName = sName

        If PrimaryObject.Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_ORACLE AndAlso sName.Length > 30 Then
            ' Cutting to 27 characters means a numeric suffix of up to three digits still keeps
            ' the name within 30 characters.
            sName = sName.Substring(0, 27)
        End If

        ColumnName = sName
        'adjust for duplicate

        Dim oColumns As ArrayList = myActiveDataStructure.AvailableColumns(False)
        Dim bFound As Boolean
        Dim ocs As AHDataSourceColumn
        Dim n As Integer = 1
        bFound = False
        ' bFound means the candidate is free. Pass n=1 tries the name itself, and later passes try
        ' the name with 2, 3 and so on appended. For example, if "Total" belongs to another column
        ' and "Total2" does not, the result is "Total2".
        While Not bFound
            If n > 1 Then
                sName = ColumnName & n.ToString
            End If

            bFound = True
            For Each ocs In oColumns
                If ocs.ColumnKey <> ColumnKey And ocs.ColumnName.ToLower(CultureInfo.InvariantCulture) = sName.ToLower(CultureInfo.InvariantCulture) Then
                    bFound = False
                    Exit For
                End If
            Next
            n += 1
        End While

        Return sName
    End Function


    ''' <summary>
    ''' Returns the FormatID of the first row whose Format text equals sFormat, or "0" when no row
    ''' matches.
    ''' </summary>
    Private Function GetFormatID(ByRef dtFormats As DataTable, ByVal sFormat As String) As String

        Dim drFormat As DataRow
        For Each drFormat In dtFormats.Rows
            If drFormat("Format").ToString = sFormat Then
                Return drFormat("FormatID").ToString
            End If
        Next
        Return "0"

    End Function


End Class
