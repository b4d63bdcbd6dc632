Imports System.Data.OleDb

''' <summary>
''' Queries run on the source databases for the report designer (formula checks, distinct values,
''' virtual views, drop-down lists of cascading filters), the base objects of a data structure,
''' cascading filters, and the error log.
''' </summary>
Partial Public Class ahMetadata

#Region "Source queries"

    ''' <summary>
    ''' Runs a query on a source database with the SQL parameters a builder collected.
    ''' </summary>
    Public Function ExecuteQuery(ByVal db As DatabaseConnection, ByVal sQuery As String, ByVal alParameters As ArrayList) As DataTable
        Dim con As ahConnection = OpenConnection(db)
        Try
            Return FillTable(NewSourceCommand(db, con, sQuery, alParameters), con, "Query")
        Finally
            con.Close()
        End Try
    End Function

    ''' <summary>
    ''' The query's result columns without rows: the query is wrapped as a derived table that
    ''' returns nothing.
    ''' </summary>
    Private Function GetQuerySchema(ByVal db As DatabaseConnection, ByVal sQuery As String, ByVal alParameters As ArrayList) As DataTable
        Return ExecuteQuery(db, "SELECT * FROM (" & sQuery.Trim.TrimEnd(";"c) & ") ahq WHERE 1 = 0", alParameters)
    End Function

    ''' <summary>
    ''' Runs the stored procedure a builder describes, then applies the builder's criteria, sort
    ''' and distinct selection to the rows it returned.
    ''' </summary>
    Public Function ExecuteStoredProcedure(ByVal db As DatabaseConnection, ByVal oQuery As ahSPBuilder) As DataTable
        Dim dt As DataTable
        Dim con As ahConnection = OpenConnection(db)
        Try
            Dim cmd As ahCommand = NewSourceCommand(db, con, oQuery.GetResolvedProcedureName, oQuery.GetSQLParameters)
            cmd.CommandType = CommandType.StoredProcedure
            dt = FillTable(cmd, con, "Query")
        Finally
            con.Close()
        End Try
        Dim dv As DataView = dt.DefaultView
        Dim sFilter As String = oQuery.GetCriteriaExpression
        If Not String.IsNullOrEmpty(sFilter) AndAlso sFilter.Trim.Length > 0 Then dv.RowFilter = sFilter.Trim
        Dim sSort As String = oQuery.GetSortExpression
        If Not String.IsNullOrEmpty(sSort) Then dv.Sort = sSort
        If oQuery.Distinct AndAlso Not String.IsNullOrEmpty(oQuery.GetColumnsListForDistinct) Then
            Return dv.ToTable("Query", True, oQuery.GetColumnsListForDistinct.Split(","c))
        End If
        Return dv.ToTable("Query")
    End Function

    Private Shared Function ToOleDbType(ByVal t As Type) As OleDbType
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Boolean : Return OleDbType.Boolean
            Case TypeCode.Byte : Return OleDbType.UnsignedTinyInt
            Case TypeCode.SByte : Return OleDbType.TinyInt
            Case TypeCode.Int16 : Return OleDbType.SmallInt
            Case TypeCode.UInt16 : Return OleDbType.UnsignedSmallInt
            Case TypeCode.Int32 : Return OleDbType.Integer
            Case TypeCode.UInt32 : Return OleDbType.UnsignedInt
            Case TypeCode.Int64 : Return OleDbType.BigInt
            Case TypeCode.UInt64 : Return OleDbType.UnsignedBigInt
            Case TypeCode.Single : Return OleDbType.Single
            Case TypeCode.Double : Return OleDbType.Double
            Case TypeCode.Decimal : Return OleDbType.Numeric
            Case TypeCode.DateTime : Return OleDbType.DBTimeStamp
        End Select
        If t Is GetType(Guid) Then Return OleDbType.Guid
        If t Is GetType(Byte()) Then Return OleDbType.Binary
        If t Is GetType(TimeSpan) Then Return OleDbType.DBTime
        Return OleDbType.VarChar
    End Function

    ''' <summary>
    ''' The data type of the first result column of a query (a formula checked as column "x").
    ''' bValid tells whether the query ran.
    ''' </summary>
    Public Function GetDataType(ByVal db As DatabaseConnection, ByVal sQuery As String, ByVal alParameters As ArrayList, ByRef bValid As Boolean) As OleDbType
        bValid = False
        Dim dt As DataTable = GetQuerySchema(db, sQuery, alParameters)
        bValid = True
        If dt.Columns.Count = 0 Then Return OleDbType.VarChar
        Return ToOleDbType(dt.Columns(0).DataType)
    End Function

    ''' <summary>
    ''' The data type of a result column, from its .NET type or, for text, from its values: all
    ''' integers, all numbers, all dates, else text.
    ''' </summary>
    Public Function GuessColumnDataType(ByVal dt As DataTable, ByVal ColumnName As String) As OleDbType
        If IsNothing(dt) OrElse Not dt.Columns.Contains(ColumnName) Then Return OleDbType.VarChar
        Dim col As DataColumn = dt.Columns(ColumnName)
        If col.DataType IsNot GetType(String) Then Return ToOleDbType(col.DataType)
        Dim bInteger As Boolean = True, bNumber As Boolean = True, bDate As Boolean = True, bAny As Boolean = False
        For Each dr As DataRow In dt.Rows
            If IsDBNull(dr(col)) Then Continue For
            Dim s As String = dr(col).ToString
            bAny = True
            Dim n As Long, d As Double, dte As Date
            bInteger = bInteger AndAlso Long.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, n)
            bNumber = bNumber AndAlso Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)
            bDate = bDate AndAlso Date.TryParse(s, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dte)
        Next
        If Not bAny Then Return OleDbType.VarChar
        If bInteger Then Return OleDbType.Integer
        If bNumber Then Return OleDbType.Double
        If bDate Then Return OleDbType.DBTimeStamp
        Return OleDbType.VarChar
    End Function

    ''' <summary>
    ''' True when the text is a SELECT statement that the source database accepts; otherwise the
    ''' database's error (or the reason) is put in Message.
    ''' </summary>
    Public Function IsQueryValid(ByVal db As DatabaseConnection, ByVal sQuery As String, ByRef Message As String) As Boolean
        If String.IsNullOrEmpty(sQuery) OrElse Not (sQuery.TrimStart.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) OrElse sQuery.TrimStart.StartsWith("WITH", StringComparison.OrdinalIgnoreCase)) Then
            Message = "A virtual view must be defined by a SELECT query."
            Return False
        End If
        Try
            GetQuerySchema(db, sQuery, Nothing)
            Return True
        Catch ex As Exception
            Message = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The columns a virtual view query returns, in the shape of the Columns table (ColumnType V,
    ''' Definition = name). Columns the saved view ObjectID already has keep their ID, label and
    ''' alias; Modified is 1 for new columns and changed types. Nothing with Message on a failing
    ''' query.
    ''' </summary>
    Public Function SelectVirtualColumns(ByVal ObjectID As Integer, ByVal db As DatabaseConnection, ByVal sQuery As String, ByVal alParameters As ArrayList, ByRef Message As String) As DataTable
        Dim dtSchema As DataTable
        Try
            dtSchema = GetQuerySchema(db, sQuery, alParameters)
        Catch ex As Exception
            Message = ex.Message
            Return Nothing
        End Try
        Dim dtSaved As DataTable = GetObjectColumns(ObjectID, True)
        Dim dt As New DataTable("Columns")
        For Each s As String() In New String()() {New String() {"ColumnID", "I"}, New String() {"ObjectID", "I"}, New String() {"ColumnName", "S"}, New String() {"Description", "S"},
                                                 New String() {"ColumnAlias", "S"}, New String() {"ColumnType", "S"}, New String() {"Definition", "S"}, New String() {"DataType", "I"},
                                                 New String() {"CharacterMaxLen", "I"}, New String() {"NumericPrecision", "I"}, New String() {"NumericScale", "I"}, New String() {"HideColumn", "I"},
                                                 New String() {"ExplanationID", "I"}, New String() {"LinkRptID", "I"}, New String() {"LinkURL", "S"}, New String() {"FrameID", "S"}, New String() {"Modified", "I"}}
            dt.Columns.Add(s(0), If(s(1) = "I", GetType(Integer), GetType(String)))
        Next
        For Each col As DataColumn In dtSchema.Columns
            Dim nType As Integer = CInt(ToOleDbType(col.DataType))
            Dim saved() As DataRow = dtSaved.Select("ColumnName = '" & col.ColumnName.Replace("'", "''") & "'")
            Dim dr As DataRow = dt.NewRow
            dr("ObjectID") = ObjectID
            dr("ColumnName") = col.ColumnName
            dr("ColumnType") = "V"
            dr("Definition") = col.ColumnName
            dr("DataType") = nType
            dr("CharacterMaxLen") = If(col.MaxLength > 0, col.MaxLength, 0)
            dr("NumericPrecision") = 0
            dr("NumericScale") = 0
            dr("HideColumn") = 0
            dr("ExplanationID") = 0
            dr("LinkRptID") = 0
            dr("LinkURL") = ""
            dr("FrameID") = ""
            If saved.Length > 0 Then
                dr("ColumnID") = saved(0)("ColumnID")
                dr("Description") = saved(0)("Description").ToString
                dr("ColumnAlias") = saved(0)("ColumnAlias").ToString
                dr("HideColumn") = ToInt(saved(0)("HideColumn"))
                dr("Modified") = If(ToInt(saved(0)("DataType")) = nType, 0, 1)
            Else
                dr("ColumnID") = 0
                dr("Description") = col.ColumnName
                dr("ColumnAlias") = ""
                dr("Modified") = 1
            End If
            dt.Rows.Add(dr)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' The distinct values a designer query returns, as table "DistinctValues"; Nothing with the
    ''' error in ErrorMessage when it fails.
    ''' </summary>
    Public Function GetSQLDistinctColumnValues(ByVal db As DatabaseConnection, ByVal sQuery As String, ByRef ErrorMessage As String, ByVal alParameters As ArrayList) As DataTable
        Try
            Dim dt As DataTable = ExecuteQuery(db, sQuery, alParameters)
            dt.TableName = "DistinctValues"
            Return dt
        Catch ex As Exception
            ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function GetSPDistinctColumnValues(ByVal db As DatabaseConnection, ByVal oQuery As ahSPBuilder, ByRef ErrorMessage As String) As DataTable
        Try
            oQuery.Distinct = True
            Dim dt As DataTable = ExecuteStoredProcedure(db, oQuery)
            dt.TableName = "DistinctValues"
            Return dt
        Catch ex As Exception
            ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The runtime value a CompareTo token ("@Request.name~") stands for, as the input-filter
    ''' value the SQL builders turn back into that token.
    ''' </summary>
    Private Shared Function CompareToValues(ByVal CompareTo As String) As ArrayList
        Dim values As New ArrayList
        Dim pv As New ngParamValue
        pv.ValueType = E_ValueType.EVT_InputFilter
        Dim sName As String = CompareTo
        If sName.StartsWith("@Request.") Then sName = sName.Substring(9)
        pv.Value = sName.TrimEnd("~"c)
        values.Add(pv)
        Return values
    End Function

    ''' <summary>
    ''' The SQL of a cascading drop-down list: the distinct value and display columns of the value
    ''' column's object, filtered on FilterColumn by the previous level (CompareTo) when there is
    ''' one, sorted by the display column. The object's required filters go into sqlList.
    ''' bIgnoreTime compares dates without their time part.
    ''' </summary>
    Public Function GetDropdownQuery(ByVal db As DatabaseConnection, ByVal bIgnoreTime As Boolean, ByVal ValueColumn As AHDataSourceColumn, ByVal DisplayColumn As AHDataSourceColumn,
                                     ByVal FilterColumn As AHDataSourceColumn, ByVal CompareTo As String, ByRef sqlList As ArrayList) As String
        Dim obj As AHDataSourceObject = ValueColumn.ParentObject
        Dim q As New ahSQLBuilder(db.DatabaseType, db.AdHocDBType, db.UseANSI, db.dbConnectionType)
        q.Distinct = True
        q.SetTableSource(obj.GetTableSource(db.dbConnectionType))
        q.SetTableType(obj.GetTableType)
        q.SetTableAlias(obj.UniqueObjectAlias)
        q.AddSelectColumn(ValueColumn.QualifiedName, ValueColumn.DataType, ValueColumn.UniqueColumnAlias)
        If Not IsNothing(DisplayColumn) AndAlso DisplayColumn.ColumnID <> ValueColumn.ColumnID Then
            q.AddSelectColumn(DisplayColumn.QualifiedName, DisplayColumn.DataType, DisplayColumn.UniqueColumnAlias)
        End If
        If Not IsNothing(FilterColumn) AndAlso Not String.IsNullOrEmpty(CompareTo) Then
            q.AddCriterion(New SQLColumn(FilterColumn.QualifiedName, FilterColumn.DataType), "AND", "equal to", CompareToValues(CompareTo), False, True, bIgnoreTime)
        End If
        Dim sort As AHDataSourceColumn = If(IsNothing(DisplayColumn), ValueColumn, DisplayColumn)
        q.AddSortColumn(sort.QualifiedName, sort.DataType, sort.UniqueColumnAlias, "ASC", False)
        If Not IsNothing(obj.RequiredFilters) AndAlso obj.RequiredFilters.Count > 0 Then q.AddSQLParameters(obj.RequiredFilters)
        Dim sSQL As String = q.Output(Nothing, False)
        If IsNothing(sqlList) Then sqlList = New ArrayList
        sqlList.AddRange(q.GetSQLParameters)
        Return sSQL
    End Function

    ''' <summary>
    ''' The stored procedure form of GetDropdownQuery: the value column's procedure with its
    ''' required parameters, distinct value and display columns, the filter on the previous level
    ''' and the sort.
    ''' </summary>
    Public Function GetSPDropdownQuery(ByVal db As DatabaseConnection, ByVal bIgnoreTime As Boolean, ByVal ValueColumn As AHDataSourceColumn, ByVal DisplayColumn As AHDataSourceColumn,
                                       ByVal FilterColumn As AHDataSourceColumn, ByVal CompareTo As String) As ahSPBuilder
        Dim obj As AHDataSourceObject = ValueColumn.ParentObject
        Dim q As New ahSPBuilder(db.DatabaseType, db.AdHocDBType, db.dbConnectionType)
        q.ProcedureName = obj.ProcedureName
        q.Distinct = True
        q.AddSelectColumn(ValueColumn.QualifiedName, ValueColumn.DataType, ValueColumn.ColumnName)
        If Not IsNothing(DisplayColumn) AndAlso DisplayColumn.ColumnID <> ValueColumn.ColumnID Then
            q.AddSelectColumn(DisplayColumn.QualifiedName, DisplayColumn.DataType, DisplayColumn.ColumnName)
        End If
        If Not IsNothing(FilterColumn) AndAlso Not String.IsNullOrEmpty(CompareTo) Then
            q.AddCriterion(New SQLColumn(FilterColumn.ColumnName, FilterColumn.DataType), "AND", "equal to", CompareToValues(CompareTo), False, True, bIgnoreTime)
        End If
        Dim sort As AHDataSourceColumn = If(IsNothing(DisplayColumn), ValueColumn, DisplayColumn)
        q.AddSortColumn(sort.ColumnName, sort.DataType, sort.ColumnName, "ASC")
        If Not IsNothing(obj.RequiredFilters) AndAlso obj.RequiredFilters.Count > 0 Then q.AddSQLParameters(obj.RequiredFilters)
        Return q
    End Function

#End Region

#Region "Cascading filters"

    ''' <summary>
    ''' The cascading filters defined on a column of an object: FilterID, FilterName, Description,
    ''' JoinRelationID.
    ''' </summary>
    Public Function GetFiltersForNG(ByVal ObjectID As Integer, ByVal ColumnID As Integer) As DataTable
        Return SetKey(GetTable("SELECT FilterID, FilterName, Description, DatabaseID, ObjectID, ColumnID, JoinRelationID FROM CascadingFilters WHERE ObjectID = @ObjectID AND ColumnID = @ColumnID ORDER BY FilterName",
                               "Filters", "ObjectID", ObjectID, "ColumnID", ColumnID), "FilterID")
    End Function

    ''' <summary>
    ''' The levels of a cascading filter in their order: FilterDetailID, FilterColumnID,
    ''' DisplayColumnID, ValueColumnID, FilterOrder.
    ''' </summary>
    Public Function GetFilterChain(ByVal FilterID As Object) As DataTable
        Return GetTable("SELECT FilterDetailID, FilterID, FilterColumnID, DisplayColumnID, ValueColumnID, FilterOrder FROM CascadingFilterDetails WHERE FilterID = @ID ORDER BY FilterOrder, FilterDetailID",
                        "FilterChain", "ID", ToInt(FilterID))
    End Function

#End Region

#Region "Data structure base objects"

    ''' <summary>
    ''' The objects and columns a report's data structure starts from: table "Tb" with every object
    ''' of the database the roles may see (keyed by ObjectKey, here the ObjectID) and table "Cl" with
    ''' their visible columns, related by "ObjectsToColumns". Role 1 sees everything. DatabaseID 0,
    ''' what a report loaded without a chosen database passes, stands for every database.
    ''' </summary>
    Public Function V10GetBaseObjectsAndColumns(ByVal UserID As Integer, ByVal Roles As String, ByVal DatabaseID As Integer) As DataSet
        Dim roleIDs As List(Of Integer) = ToIDList(Roles)
        Dim bAdmin As Boolean = roleIDs.Contains(1)
        Dim deniedObjects As New List(Of Integer), deniedColumns As New List(Of Integer)
        If Not bAdmin Then
            Dim args As New List(Of Object)
            Dim sRoles As String = InList("R", roleIDs, args)
            For Each dr As DataRow In GetTable("SELECT ObjectID FROM RoleObjects WHERE AccessType = 0 AND RoleID IN (" & sRoles & ")", "Denied", args.ToArray).Rows
                deniedObjects.Add(CInt(dr("ObjectID")))
            Next
            For Each dr As DataRow In GetTable("SELECT ColumnID FROM RoleColumns WHERE AccessType = 0 AND RoleID IN (" & sRoles & ")", "Denied", args.ToArray).Rows
                deniedColumns.Add(CInt(dr("ColumnID")))
            Next
        End If

        Dim ds As New DataSet("ObjectsAndColumns")
        Dim tb As DataTable = ds.Tables.Add("Tb")
        For Each s As String() In New String()() {New String() {"ObjectID", "I"}, New String() {"DatabaseID", "I"}, New String() {"DatabaseName", "S"}, New String() {"JoinedByRelationID", "I"},
                                                 New String() {"JoinDirection", "I"}, New String() {"RelationName", "S"}, New String() {"ObjectKey", "S"}, New String() {"ParentObjectKey", "S"},
                                                 New String() {"Tooltip", "S"}, New String() {"ObjectSchema", "S"}, New String() {"ObjectName", "S"}, New String() {"ObjectLabel", "S"},
                                                 New String() {"ObjectAlias", "S"}, New String() {"ObjectType", "S"}, New String() {"Definition", "S"}, New String() {"Enabled", "I"},
                                                 New String() {"ShowMe", "I"}, New String() {"Checked", "I"}, New String() {"Expanded", "I"}, New String() {"OBJECTORDER", "I"},
                                                 New String() {"HideObject", "I"}, New String() {"IsCatalogue", "I"}, New String() {"Deleted", "I"}}
            tb.Columns.Add(s(0), If(s(1) = "I", GetType(Integer), GetType(String)))
        Next
        tb.PrimaryKey = New DataColumn() {tb.Columns("ObjectKey")}

        Dim dtObjects As DataTable = GetTable("SELECT " & ObjectColumns & ", d.Description AS DatabaseName FROM Objects o LEFT JOIN SourceDatabase d ON d.DatabaseID = o.DatabaseID " &
                                              "WHERE (@ID <= 0 OR o.DatabaseID = @ID) ORDER BY o.Description", "Objects", "ID", DatabaseID)
        For Each dr As DataRow In dtObjects.Rows
            If deniedObjects.Contains(CInt(dr("ObjectID"))) Then Continue For
            tb.Rows.Add(dr("ObjectID"), dr("DatabaseID"), If(IsDBNull(dr("DatabaseName")), DatabaseID.ToString, dr("DatabaseName").ToString), 0, 0, "",
                        dr("ObjectID").ToString, "", dr("Explanation").ToString, dr("ObjectSchema").ToString, dr("ObjectName").ToString, dr("Description").ToString,
                        dr("ObjectAlias").ToString, dr("Type").ToString, dr("Definition").ToString, If(ToInt(dr("HideObject")) = 1, 0, 1), 1, 0, 0, 0,
                        ToInt(dr("HideObject")), ToInt(dr("IsCatalogue"), 1), 0)
        Next

        Dim cl As DataTable = ds.Tables.Add("Cl")
        For Each s As String() In New String()() {New String() {"ObjectID", "I"}, New String() {"ColumnID", "I"}, New String() {"ObjectKey", "S"}, New String() {"ColumnName", "S"},
                                                 New String() {"ColumnAlias", "S"}, New String() {"ColumnType", "S"}, New String() {"Definition", "S"}, New String() {"ColDesc", "S"},
                                                 New String() {"ExplanationID", "I"}, New String() {"Explanation", "S"}, New String() {"Presentation", "S"}, New String() {"Used", "I"},
                                                 New String() {"Checked", "I"}, New String() {"DataType", "I"}, New String() {"DisplayFormat", "S"}, New String() {"Alignment", "S"},
                                                 New String() {"LinkRptID", "I"}, New String() {"LinkURL", "S"}, New String() {"Deleted", "I"}, New String() {"ColumnOrder", "I"},
                                                 New String() {"AccessType", "I"}}
            cl.Columns.Add(s(0), If(s(1) = "I", GetType(Integer), GetType(String)))
        Next
        Dim dtColumns As DataTable = GetTable("SELECT " & ColumnColumns & " FROM Columns c INNER JOIN Objects o ON o.ObjectID = c.ObjectID WHERE (@ID <= 0 OR o.DatabaseID = @ID) AND COALESCE(c.HideColumn, 0) = 0 " &
                                              "ORDER BY c.ObjectID, c.ColumnOrder, c.ColumnID", "Columns", "ID", DatabaseID)
        For Each dr As DataRow In dtColumns.Rows
            If deniedColumns.Contains(CInt(dr("ColumnID"))) OrElse IsNothing(tb.Rows.Find(dr("ObjectID").ToString)) Then Continue For
            Dim nType As Integer = CInt(dr("DataType"))
            cl.Rows.Add(dr("ObjectID"), dr("ColumnID"), dr("ObjectID").ToString, dr("ColumnName").ToString, dr("ColumnAlias").ToString, dr("ColumnType").ToString,
                        dr("Definition").ToString, dr("Description").ToString, ToInt(dr("ExplanationID")), dr("Explanation").ToString, dr("Presentation").ToString, 0, 0, nType,
                        If(String.IsNullOrEmpty(dr("DisplayFormat").ToString), ahUtility.GetColumnDefaultDisplayFormat(nType), dr("DisplayFormat").ToString),
                        If(String.IsNullOrEmpty(dr("Alignment").ToString), ahUtility.GetColumnDefaultAlignment(nType), dr("Alignment").ToString),
                        ToInt(dr("LinkRptID")), dr("LinkURL").ToString, 0, ToInt(dr("ColumnOrder")), 1)
        Next
        ds.Relations.Add("ObjectsToColumns", tb.Columns("ObjectKey"), cl.Columns("ObjectKey"))
        Return ds
    End Function

#End Region

#Region "Plain queries and error log"

    ''' <summary>
    ''' Runs a query written by the caller on the metadata database, as table TableName. On failure
    ''' ErrorMessage receives the error and Nothing is returned.
    ''' </summary>
    Public Function GetDataTable(ByVal sSQL As String, ByVal TableName As String, ByRef ErrorMessage As String) As DataTable
        Try
            Return GetTable(sSQL, TableName)
        Catch ex As Exception
            ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Records an exception in the ErrorLog table; bHandled tells whether the caller dealt with it.
    ''' </summary>
    Public Sub WriteErrorLog(ByVal ex As Exception, ByVal bHandled As Boolean)
        Dim sMessage As String = ex.Message
        If Not IsNothing(ex.InnerException) Then sMessage &= " " & ex.InnerException.Message
        If sMessage.Length > 4000 Then sMessage = sMessage.Substring(0, 4000)
        Execute("INSERT INTO ErrorLog (LogDate, Source, Message, StackTrace, Handled) VALUES (@Now, @Source, @Message, @StackTrace, @Handled)",
                "Now", Now, "Source", If(ex.Source, ""), "Message", sMessage, "StackTrace", If(ex.StackTrace, ""), "Handled", bHandled)
    End Sub

#End Region

End Class
