Imports System.Data.OleDb
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Reads and writes the metadata database of an instance (users, organizations, roles, rights,
''' data objects, relationships, reports, schedules, session parameters) through the connection
''' given to the constructor. Every statement goes through ahConnection and ahCommand. Values are
''' written in the SQL text as @Name markers and passed as parameters; NewCommand turns each marker
''' into the form the connection's provider expects.
''' </summary>
Partial Public Class ahMetadata

    Private myConnection As DatabaseConnection

    Public Sub New(ByVal MetadataConnection As DatabaseConnection)
        myConnection = MetadataConnection
    End Sub

#Region "Data access helpers"

    Private Shared ReadOnly ParameterMarker As New Regex("@(\w+)")

    Private Function OpenConnection() As ahConnection
        Return OpenConnection(myConnection)
    End Function

    Private Shared Function OpenConnection(ByVal db As DatabaseConnection) As ahConnection
        Dim con As New ahConnection(db.ConnectionString, db.dbConnectionType)
        con.Open()
        Return con
    End Function

    ''' <summary>
    ''' Builds a command on con. Args holds name/value pairs for the @Name markers of sSQL. MySQL gets
    ''' ?Name, Oracle :Name, SQL Server and PostgreSQL @Name, and the OleDb/ODBC family one positional
    ''' ? per marker, with the parameters added in the order the markers appear.
    ''' </summary>
    Private Shared Function NewCommand(ByVal sSQL As String, ByVal con As ahConnection, ByVal ParamArray Args() As Object) As ahCommand
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To Args.Length - 2 Step 2
            values(CStr(Args(i))) = Args(i + 1)
        Next

        Dim bPositional As Boolean = False
        Dim sPrefix As String = "@"
        Select Case con.ConnectionType
            Case ahUtility.ConnectionType.CN_TYPE_MYSQL
                sPrefix = "?"
            Case ahUtility.ConnectionType.CN_TYPE_ORACLE
                sPrefix = ":"
            Case ahUtility.ConnectionType.CN_TYPE_SQLSERVER, ahUtility.ConnectionType.CN_TYPE_POSTGRESQL
                sPrefix = "@"
            Case Else
                bPositional = True
        End Select

        Dim order As New List(Of String)
        Dim sText As String = ParameterMarker.Replace(sSQL, Function(m As Match)
                                                               order.Add(m.Groups(1).Value)
                                                               If bPositional Then Return "?"
                                                               Return sPrefix & m.Groups(1).Value
                                                           End Function)
        Dim cmd As New ahCommand(sText, con)
        Dim added As New List(Of String)
        For Each sName As String In order
            If Not bPositional AndAlso added.Contains(sName.ToLowerInvariant) Then Continue For
            added.Add(sName.ToLowerInvariant)
            If Not values.ContainsKey(sName) Then Throw New ArgumentException("No value given for SQL parameter " & sName & ".")
            AddValue(cmd, sName, values(sName))
        Next
        Return cmd
    End Function

    Private Shared Sub AddValue(ByVal cmd As ahCommand, ByVal sName As String, ByVal oValue As Object)
        Dim oType As OleDbType = OleDbType.VarChar
        If IsNothing(oValue) OrElse IsDBNull(oValue) Then
            oValue = DBNull.Value
        ElseIf TypeOf oValue Is Boolean Then
            oType = OleDbType.Integer
            oValue = If(CBool(oValue), 1, 0)
        ElseIf TypeOf oValue Is Integer OrElse TypeOf oValue Is Short OrElse TypeOf oValue Is Byte OrElse TypeOf oValue Is Long Then
            oType = OleDbType.Integer
            oValue = CInt(oValue)
        ElseIf TypeOf oValue Is Date Then
            oType = OleDbType.Date
        Else
            oValue = oValue.ToString
        End If
        cmd.AddParameter(sName, oType).Value = oValue
    End Sub

    ''' <summary>
    ''' Runs a query on the metadata database and returns its rows in a table named sTableName.
    ''' </summary>
    Private Function GetTable(ByVal sSQL As String, ByVal sTableName As String, ByVal ParamArray Args() As Object) As DataTable
        Dim con As ahConnection = OpenConnection()
        Try
            Return FillTable(NewCommand(sSQL, con, Args), con, sTableName)
        Finally
            con.Close()
        End Try
    End Function

    Private Shared Function FillTable(ByVal cmd As ahCommand, ByVal con As ahConnection, ByVal sTableName As String) As DataTable
        Dim dt As New DataTable(sTableName)
        Dim da As New ahDataAdapter(con.ConnectionType, cmd)
        da.ahFill(dt)
        Return dt
    End Function

    Private Function GetRow(ByVal sSQL As String, ByVal ParamArray Args() As Object) As DataRow
        Dim dt As DataTable = GetTable(sSQL, "Row", Args)
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    Private Function Execute(ByVal sSQL As String, ByVal ParamArray Args() As Object) As Integer
        Dim con As ahConnection = OpenConnection()
        Try
            Return NewCommand(sSQL, con, Args).ExecuteNonQuery()
        Finally
            con.Close()
        End Try
    End Function

    Private Function GetScalar(ByVal sSQL As String, ByVal ParamArray Args() As Object) As Object
        Dim con As ahConnection = OpenConnection()
        Try
            Dim o As Object = NewCommand(sSQL, con, Args).ExecuteScalar()
            If IsDBNull(o) Then Return Nothing
            Return o
        Finally
            con.Close()
        End Try
    End Function

    Private Function GetInteger(ByVal sSQL As String, ByVal ParamArray Args() As Object) As Integer
        Dim o As Object = GetScalar(sSQL, Args)
        If IsNothing(o) Then Return 0
        Return CInt(o)
    End Function

    ''' <summary>
    ''' Runs an INSERT and returns the identity the database gave the new row, read on the same
    ''' connection.
    ''' </summary>
    Private Function InsertRow(ByVal sSQL As String, ByVal sTable As String, ByVal sKeyColumn As String, ByVal ParamArray Args() As Object) As Integer
        Dim con As ahConnection = OpenConnection()
        Try
            NewCommand(sSQL, con, Args).ExecuteNonQuery()
            Dim sIdentity As String
            Select Case myConnection.DatabaseType
                Case ahUtility.DatabaseType.DB_TYPE_MYSQL
                    sIdentity = "SELECT LAST_INSERT_ID()"
                Case ahUtility.DatabaseType.DB_TYPE_POSTGRESQL
                    sIdentity = "SELECT lastval()"
                Case ahUtility.DatabaseType.DB_TYPE_SQLSERVER, ahUtility.DatabaseType.DB_TYPE_SQLCE, ahUtility.DatabaseType.DB_TYPE_ACCESS
                    sIdentity = "SELECT @@IDENTITY"
                Case Else
                    sIdentity = "SELECT MAX(" & sKeyColumn & ") FROM " & sTable
            End Select
            Return CInt(New ahCommand(sIdentity, con).ExecuteScalar())
        Finally
            con.Close()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list of numbers into a list of Integers, skipping anything that is
    ''' not a number.
    ''' </summary>
    Private Shared Function ToIDList(ByVal sList As String) As List(Of Integer)
        Dim ids As New List(Of Integer)
        If String.IsNullOrEmpty(sList) Then Return ids
        For Each s As String In sList.Split(","c)
            Dim n As Integer
            If Integer.TryParse(s.Trim, n) Then ids.Add(n)
        Next
        Return ids
    End Function

    ''' <summary>
    ''' Writes "@p0, @p1, ..." for an IN list and adds the values to Args.
    ''' </summary>
    Private Shared Function InList(ByVal sPrefix As String, ByVal values As IEnumerable, ByVal Args As List(Of Object)) As String
        Dim sb As New Text.StringBuilder
        Dim i As Integer = 0
        For Each v As Object In values
            If i > 0 Then sb.Append(", ")
            sb.Append("@" & sPrefix & i.ToString)
            Args.Add(sPrefix & i.ToString)
            Args.Add(v)
            i += 1
        Next
        If i = 0 Then
            ' An empty IN list matches nothing.
            sb.Append("@" & sPrefix & "None")
            Args.Add(sPrefix & "None")
            Args.Add(-2147483648)
        End If
        Return sb.ToString
    End Function

    Private Shared Function NullIfEmpty(ByVal s As String) As Object
        If String.IsNullOrEmpty(s) Then Return DBNull.Value
        Return s
    End Function

    Private Shared Function ToInt(ByVal o As Object, Optional ByVal nDefault As Integer = 0) As Integer
        If IsNothing(o) OrElse IsDBNull(o) Then Return nDefault
        Dim n As Integer
        If TypeOf o Is Boolean Then Return If(CBool(o), 1, 0)
        If Integer.TryParse(o.ToString, n) Then Return n
        Return nDefault
    End Function

    Private Shared Function SetKey(ByVal dt As DataTable, ByVal sColumn As String) As DataTable
        If dt.Columns.Contains(sColumn) Then
            Try
                dt.PrimaryKey = New DataColumn() {dt.Columns(sColumn)}
            Catch ex As ArgumentException
                ' Duplicate keys leave the table without a key.
            End Try
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Runs a statement with an open connection to a source database and the ngParameterCollection
    ''' items a SQL builder collected. Each parameter is bound by its ParamName.
    ''' </summary>
    Private Shared Function NewSourceCommand(ByVal db As DatabaseConnection, ByVal con As ahConnection, ByVal sQuery As String, ByVal alParams As ArrayList) As ahCommand
        Dim cmd As New ahCommand(sQuery, con)
        If db.CommandTimeOut > 0 Then cmd.CommandTimeout = db.CommandTimeOut
        If Not IsNothing(alParams) Then
            For Each oParams As Object In alParams
                If TypeOf oParams Is ngParameterCollection Then
                    For Each param As ngParameter In CType(oParams, ngParameterCollection)
                        Dim sValue As String = param.Value
                        If Not IsNothing(sValue) Then ahUtility.ResolveTokens(sValue)
                        cmd.Parameters.AddWithValue(param.ParamName, If(IsNothing(sValue), CObj(DBNull.Value), CObj(sValue)))
                    Next
                ElseIf TypeOf oParams Is ngParameter Then
                    Dim param As ngParameter = CType(oParams, ngParameter)
                    cmd.Parameters.AddWithValue(param.ParamName, If(IsNothing(param.Value), CObj(DBNull.Value), CObj(param.Value)))
                End If
            Next
        End If
        Return cmd
    End Function

#End Region

#Region "Shared members"

    ''' <summary>
    ''' Completes the context's source connections for a user: numeric connections the metadata does
    ''' not know yet are registered in SourceDatabase, connections the user's roles do not reach are
    ''' removed (role 1 reaches every database), the rest is sorted by label and the first becomes
    ''' MainConnection. Returns False with the reason in ErrorMessage when the user is unknown or the
    ''' metadata database cannot be read.
    ''' </summary>
    Public Shared Function FillSourceConnections(ByVal Context As DatabaseContext, ByVal UserName As String, ByRef ErrorMessage As String) As Boolean
        Try
            If IsNothing(Context.MetadataConnection) Then
                ErrorMessage = "The metadata connection (ID ahMetadata) is not defined in the settings."
                Return False
            End If
            Dim md As New ahMetadata(Context.MetadataConnection)
            Dim nUserID As Integer = md.GetUserID(UserName)
            If nUserID <= 0 Then
                ErrorMessage = "User '" & UserName & "' does not exist in the metadata database."
                Return False
            End If
            Dim connections As DatabaseConnections = Context.SourceConnections
            If IsNothing(connections) Then Return True

            Dim dtKnown As DataTable = md.GetTable("SELECT DatabaseID, Description FROM SourceDatabase", "Databases")
            For Each db As DatabaseConnection In connections
                Dim nID As Integer
                If Integer.TryParse(db.ID, nID) AndAlso dtKnown.Select("DatabaseID=" & nID.ToString).Length = 0 Then
                    md.Execute("INSERT INTO SourceDatabase (DatabaseID, Description) VALUES (@DatabaseID, @Description)",
                               "DatabaseID", nID, "Description", If(String.IsNullOrEmpty(db.Label), db.ID, db.Label))
                End If
            Next

            If Not md.IsSystemAdministrator(nUserID) Then
                Dim dtAllowed As DataTable = md.GetTable("SELECT DISTINCT rd.DatabaseID FROM RoleDatabases rd INNER JOIN UserRoles ur ON ur.RoleID = rd.RoleID WHERE ur.UserID = @UserID", "Allowed", "UserID", nUserID)
                For i As Integer = connections.Count - 1 To 0 Step -1
                    Dim nID As Integer
                    If Integer.TryParse(connections(i).ID, nID) AndAlso dtAllowed.Select("DatabaseID=" & nID.ToString).Length = 0 Then
                        connections.Remove(i)
                    End If
                Next
            End If

            For Each db As DatabaseConnection In connections
                If String.IsNullOrEmpty(db.Label) Then db.Label = db.ID
            Next
            connections.Sort()
            If connections.Count > 0 Then Context.MainConnection = connections(0)
            Return True
        Catch ex As Exception
            ErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A friendly name (label) may not contain characters that break the «object».«column» tokens,
    ''' the report definitions or the formulas built from it.
    ''' </summary>
    Public Shared Function IsFriendlyNameValid(ByVal sName As String) As Boolean
        If String.IsNullOrEmpty(sName) OrElse sName.Trim.Length = 0 Then Return False
        Return sName.IndexOfAny(New Char() {"«"c, "»"c, "["c, "]"c, "~"c, "<"c, ">"c, """"c, "\"c, "|"c, ChrW(9), ChrW(10), ChrW(13)}) < 0
    End Function

    ''' <summary>
    ''' Key of an object in a catalog or data structure tree: the parent's key, the relation, the
    ''' object and the direction joined with "_", e.g. "1_7_12_0". An object without a parent key
    ''' is the root, whose key is its ObjectID.
    ''' </summary>
    Public Shared Function GetObjectKey(ByVal ParentKey As String, ByVal RelationID As String, ByVal ObjectID As String, ByVal RelationDirection As String) As String
        If String.IsNullOrEmpty(ParentKey) Then Return ObjectID
        Return ParentKey & "_" & RelationID & "_" & ObjectID & "_" & RelationDirection
    End Function

#End Region

#Region "External report definitions"

    Private Shared ReadOnly ExternalMarker As New Regex("[@?:](\w+)")

    ''' <summary>
    ''' Runs one of the statements of an external definition store. A marker named like the
    ''' definition column receives the XML; every other marker receives the report ID. A statement
    ''' without spaces is taken as a stored procedure name, whose parameters are derived.
    ''' </summary>
    Private Shared Function ExternalCommand(ByVal ExtDef As ExternalDefinition, ByVal con As ahConnection, ByVal sStatement As String, ByVal sReportID As String, ByVal sDefinition As String) As ahCommand
        If String.IsNullOrEmpty(sStatement) Then Throw New InvalidOperationException("The external definition store has no statement for this operation.")
        Dim cmd As ahCommand
        If Not sStatement.Trim.Contains(" ") Then
            cmd = New ahCommand(sStatement.Trim, con)
            cmd.CommandType = CommandType.StoredProcedure
            con.DeriveParameters(cmd)
            For Each p As Common.DbParameter In cmd.Parameters
                If p.Direction = ParameterDirection.Input OrElse p.Direction = ParameterDirection.InputOutput Then
                    p.Value = If(ExternalIsDefinition(ExtDef, p.ParameterName), CObj(sDefinition), CObj(sReportID))
                End If
            Next
            Return cmd
        End If
        cmd = New ahCommand(sStatement, con)
        Dim added As New List(Of String)
        For Each m As Match In ExternalMarker.Matches(sStatement)
            If m.Index > 0 AndAlso Char.IsLetterOrDigit(sStatement(m.Index - 1)) Then Continue For
            Dim sName As String = m.Value
            If added.Contains(sName) AndAlso con.ConnectionType <> ahUtility.ConnectionType.CN_TYPE_OLEDB AndAlso con.ConnectionType <> ahUtility.ConnectionType.CN_TYPE_ODBC Then Continue For
            added.Add(sName)
            cmd.Parameters.AddWithValue(sName, If(ExternalIsDefinition(ExtDef, m.Groups(1).Value), CObj(sDefinition), CObj(sReportID)))
        Next
        Return cmd
    End Function

    Private Shared Function ExternalIsDefinition(ByVal ExtDef As ExternalDefinition, ByVal sName As String) As Boolean
        sName = sName.TrimStart("@"c, "?"c, ":"c)
        Return Not String.IsNullOrEmpty(ExtDef.sReportDefColumnName) AndAlso String.Equals(sName, ExtDef.sReportDefColumnName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reads a definition from the external store; Nothing when it holds no such report.
    ''' </summary>
    Public Shared Function GetReportDefinition(ByVal ExtDef As ExternalDefinition, ByVal ReportName As String) As XmlDocument
        Dim con As ahConnection = OpenConnection(ExtDef.ExtDefConnection)
        Try
            Dim dt As DataTable = FillTable(ExternalCommand(ExtDef, con, ExtDef.SelectProcedure, ReportName, ""), con, "Definition")
            If dt.Rows.Count = 0 Then Return Nothing
            Dim oValue As Object
            If Not String.IsNullOrEmpty(ExtDef.sReportDefColumnName) AndAlso dt.Columns.Contains(ExtDef.sReportDefColumnName) Then
                oValue = dt.Rows(0)(ExtDef.sReportDefColumnName)
            Else
                oValue = dt.Rows(0)(dt.Columns.Count - 1)
            End If
            If IsDBNull(oValue) OrElse String.IsNullOrEmpty(oValue.ToString) Then Return Nothing
            Dim xml As New XmlDocument
            xml.XmlResolver = Nothing
            xml.LoadXml(oValue.ToString)
            Return xml
        Finally
            con.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores a definition: the update statement when the store already holds the report, the
    ''' insert statement otherwise.
    ''' </summary>
    Public Shared Sub SaveReportDefinition(ByVal ExtDef As ExternalDefinition, ByVal xml As XmlDocument, ByVal ReportName As String)
        Dim bExists As Boolean = Not IsNothing(GetReportDefinition(ExtDef, ReportName))
        Dim con As ahConnection = OpenConnection(ExtDef.ExtDefConnection)
        Try
            Dim sStatement As String = If(bExists, ExtDef.UpdateProcedure, ExtDef.InsertProcedure)
            ExternalCommand(ExtDef, con, sStatement, ReportName, xml.OuterXml).ExecuteNonQuery()
        Finally
            con.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a definition, or with bPattern every definition whose name matches the pattern
    ''' (the store's Wildcard standing for any text).
    ''' </summary>
    Public Shared Sub DeleteReportDefinition(ByVal ExtDef As ExternalDefinition, ByVal ReportName As String, ByVal bPattern As Boolean)
        Dim con As ahConnection = OpenConnection(ExtDef.ExtDefConnection)
        Try
            Dim sStatement As String = If(bPattern, ExtDef.DeletePatternProcedure, ExtDef.DeleteProcedure)
            ExternalCommand(ExtDef, con, sStatement, ReportName, "").ExecuteNonQuery()
        Finally
            con.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Every definition of the external store, in the shape FileManager.GetAllReportDefinitions
    ''' gives for files: a table "Reports" with ReportID (the key) and Definition.
    ''' </summary>
    Public Shared Function GetAllReportDefinitions(ByVal ExtDef As ExternalDefinition) As DataTable
        Dim dt As DataTable = New DataTable("Reports")
        dt.Columns.Add("ReportID", GetType(String))
        dt.Columns.Add("Definition", GetType(String))
        dt.PrimaryKey = New DataColumn() {dt.Columns("ReportID")}
        Dim con As ahConnection = OpenConnection(ExtDef.ExtDefConnection)
        Try
            Dim sSQL As String = "SELECT " & ExtDef.sReportIDColumnName & ", " & ExtDef.sReportDefColumnName & " FROM " & ExtDef.sTableName
            Dim dtStore As DataTable = FillTable(New ahCommand(sSQL, con), con, "Store")
            For Each dr As DataRow In dtStore.Rows
                Dim sID As String = dr(0).ToString
                If sID.StartsWith("ahReport") AndAlso sID.Contains("sub") Then Continue For
                If IsNothing(dt.Rows.Find(sID)) Then dt.Rows.Add(sID, dr(1).ToString)
            Next
        Finally
            con.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Copies the predefined (not ad hoc) report definitions of the instance's _Definitions/_Reports
    ''' folder into the external store, so the store follows the metadata the files were rebuilt
    ''' for. The store's own connection decides the SQL dialect, whatever dbType says.
    ''' </summary>
    Public Shared Sub UpdatePredefinedReportsOnMetadataChange(ByVal ExtDef As ExternalDefinition, ByVal dbType As ahUtility.DatabaseType, ByVal PhysicalPath As String)
        If String.IsNullOrEmpty(PhysicalPath) Then PhysicalPath = ahUtility.GetInstancePhysicalPath
        Dim folder As New DirectoryInfo(Path.Combine(PhysicalPath, "_Definitions", "_Reports"))
        If Not folder.Exists Then Return
        For Each fi As FileInfo In folder.GetFiles("*.cyrefen")
            Dim sName As String = Path.GetFileNameWithoutExtension(fi.Name)
            If sName.StartsWith("ahReport") Then Continue For
            Dim xml As New XmlDocument
            xml.XmlResolver = Nothing
            xml.Load(fi.FullName)
            SaveReportDefinition(ExtDef, xml, sName)
        Next
    End Sub

#End Region

End Class
