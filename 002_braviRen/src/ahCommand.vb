Imports System.Data.Common
''' <summary>
''' Wraps the provider command that matches the connection's type, holding it as Object and
''' forwarding members by late binding.
''' </summary>
Public Class ahCommand
  Inherits DbCommand
  ''' <summary>
  ''' Builds one provider command object for the connection's type when constructed, stores it as
  ''' Object, and forwards each DbCommand member to it. Most members reach the inner command by late
  ''' binding, resolved by name at run time. Parameter, connection and transaction members cast it
  ''' to DbCommand instead. ExecuteReader wraps the provider reader in an ahDataReader. AddParameter
  ''' turns one OleDbType into the parameter type and name prefix that each provider expects.
  ''' </summary>
  Private myCommand As Object
  ''' <summary>
  ''' Kept so that AddParameter can read ConnectionType on each call and choose the prefix and type
  ''' mapping.
  ''' </summary>
  Private myConnection As ahConnection

  ''' <summary>
  ''' The command binds to the connection object that exists now. Reassigning the connection's
  ''' ConnectionString later leaves this command on the old object.
  ''' </summary>
  Public Sub New(ByVal cmdText As String, ByVal con As ahConnection)
    myConnection = con
    ' CType on con.Connection throws InvalidCastException if the connection object is not that
    ' provider's class. A type with no Case here leaves myCommand as Nothing.
    Select Case con.ConnectionType
      Case ahUtility.ConnectionType.CN_TYPE_OLEDB
        myCommand = New OleDb.OleDbCommand(cmdText, CType(con.Connection, System.Data.OleDb.OleDbConnection))
      Case ahUtility.ConnectionType.CN_TYPE_ADODB
        Throw New System.NotSupportedException("Commands cannot run on an ADODB connection. Please use an OLE DB connection instead.")
      Case ahUtility.ConnectionType.CN_TYPE_SQLCE
        myCommand = New System.Data.SqlServerCe.SqlCeCommand(cmdText, CType(con.Connection, System.Data.SqlServerCe.SqlCeConnection))
      Case ahUtility.ConnectionType.CN_TYPE_ODBC
        myCommand = New System.Data.Odbc.OdbcCommand(cmdText, CType(con.Connection, System.Data.Odbc.OdbcConnection))
      Case ahUtility.ConnectionType.CN_TYPE_MYSQL
        myCommand = New MySql.Data.MySqlClient.MySqlCommand(cmdText, CType(con.Connection, MySql.Data.MySqlClient.MySqlConnection))
      Case ahUtility.ConnectionType.CN_TYPE_ORACLE
        myCommand = New System.Data.OracleClient.OracleCommand(cmdText, CType(con.Connection, System.Data.OracleClient.OracleConnection))
      Case ahUtility.ConnectionType.CN_TYPE_POSTGRESQL
        myCommand = New Npgsql.NpgsqlCommand(cmdText, CType(con.Connection, Npgsql.NpgsqlConnection))
      Case ahUtility.ConnectionType.CN_TYPE_JDBC
        ' A JDBC connection reaches this case only when it was converted to OleDb; the ODBC-DSN
        ' case was already switched to CN_TYPE_ODBC.
        myCommand = New System.Data.OleDb.OleDbCommand(cmdText, CType(con.Connection, System.Data.OleDb.OleDbConnection))
      Case ahUtility.ConnectionType.CN_TYPE_SQLSERVER
        myCommand = New System.Data.SqlClient.SqlCommand(cmdText, CType(con.Connection, System.Data.SqlClient.SqlConnection))
    End Select
  End Sub
  ''' <summary>
  ''' Friend, so code in the same assembly can reach the raw provider command without the wrapper.
  ''' </summary>
  Friend ReadOnly Property Command() As Object
    Get
      Return myCommand
    End Get
  End Property

  ''' <summary>
  ''' Calls made through a DbCommand reference do not reach this method. They go to
  ''' ExecuteDbDataReader, which returns the provider reader unwrapped.
  ''' </summary>
  Public Function ExecuteReader() As ahDataReader
    Dim dataReader As New ahDataReader
    ' The late-bound call returns the provider's reader, which is then stored inside the new
    ' wrapper.
    dataReader.Reader = myCommand.ExecuteReader
    Return dataReader
  End Function

  Public Overrides Sub Cancel()
    myCommand.Cancel()
  End Sub

  Public Overrides Property CommandText() As String
    Get
      Return myCommand.CommandText
    End Get
    Set(ByVal value As String)
      myCommand.CommandText = value
    End Set
  End Property
  Public Overrides Property CommandTimeout() As Integer
    Get
      ' Late-bound member lookup in VB ignores case, so CommandTimeOut resolves to the provider's
      ' CommandTimeout.
      Return myCommand.CommandTimeOut
    End Get
    Set(ByVal value As Integer)
      myCommand.CommandTimeOut = value
    End Set
  End Property
  Public Overrides Property CommandType() As System.Data.CommandType
    Get
      Return myCommand.CommandType
    End Get
    Set(ByVal value As System.Data.CommandType)
      myCommand.CommandType = value
    End Set
  End Property

  Protected Overrides Function CreateDbParameter() As System.Data.Common.DbParameter
    ' Each provider class built in the constructor derives from DbCommand, so this cast gives
    ' typed access to members that late binding would also reach.
    Return CType(myCommand, DbCommand).CreateParameter()
  End Function

  Protected Overrides Property DbConnection() As System.Data.Common.DbConnection
    Get
      Return CType(myCommand, DbCommand).Connection
    End Get
    Set(ByVal value As System.Data.Common.DbConnection)
      ' This changes only the inner command's connection. myConnection stays as it was, so
      ' AddParameter keeps choosing by the original connection type.
      CType(myCommand, DbCommand).Connection = value
    End Set
  End Property

  Protected Overrides ReadOnly Property DbParameterCollection() As System.Data.Common.DbParameterCollection
    Get
      Return CType(myCommand, DbCommand).Parameters
    End Get
  End Property

  Protected Overrides Property DbTransaction() As System.Data.Common.DbTransaction
    Get
      Return CType(myCommand, DbCommand).Transaction
    End Get
    Set(ByVal value As System.Data.Common.DbTransaction)
      CType(myCommand, DbCommand).Transaction = value
    End Set
  End Property

  Public Overrides Property DesignTimeVisible() As Boolean
    Get
      Return myCommand.DesignTimeVisible
    End Get
    Set(ByVal value As Boolean)
      myCommand.DesignTimeVisible = value
    End Set
  End Property

  Protected Overrides Function ExecuteDbDataReader(ByVal behavior As System.Data.CommandBehavior) As System.Data.Common.DbDataReader
    ' Passes the behavior flags through and returns the provider's own DbDataReader subclass, not
    ' an ahDataReader.
    Return myCommand.ExecuteReader(behavior)
  End Function

  Public Overrides Function ExecuteNonQuery() As Integer
    Return myCommand.ExecuteNonQuery()
  End Function

  Public Overrides Function ExecuteScalar() As Object
    Return myCommand.ExecuteScalar()
  End Function

  ''' <summary>
  ''' Returns the provider's own collection, untyped, for provider-specific use.
  ''' </summary>
  Public ReadOnly Property Parameters() As Object
    Get
      Return myCommand.Parameters
    End Get
  End Property
  Public Function AddParameter(ByVal sParamName As String, ByVal ParamType As System.Data.OleDb.OleDbType) As System.Data.Common.DbParameter
    Select Case myConnection.ConnectionType
      ' These types receive the OleDbType unchanged.
      Case ahUtility.ConnectionType.CN_TYPE_OLEDB, ahUtility.ConnectionType.CN_TYPE_ADODB, ahUtility.ConnectionType.CN_TYPE_JDBC
        ' Uses the provider's Add(name, OleDbType) overload, and the name gets an "@" prefix, so
        ' "Id" becomes "@Id".
        Return myCommand.Parameters.Add("@" & sParamName, ParamType)
      Case ahUtility.ConnectionType.CN_TYPE_ODBC
        Dim odbcParam As DbParameter = CType(myCommand, DbCommand).CreateParameter()
        odbcParam.ParameterName = "@" & sParamName
        ' A temporary SqlParameter turns the mapped SqlDbType into the generic DbType that the
        ' ODBC parameter takes. For example, SqlDbType.Int gives DbType.Int32.
        odbcParam.DbType = (New System.Data.SqlClient.SqlParameter With {.SqlDbType = ahUtility.ConvertOleDbTypeToSQLDbType(ParamType)}).DbType
        CType(myCommand, DbCommand).Parameters.Add(odbcParam)
        Return odbcParam
      Case ahUtility.ConnectionType.CN_TYPE_SQLSERVER, ahUtility.ConnectionType.CN_TYPE_SQLCE
        ' SQL Server and SQL CE share the SqlDbType mapping and the "@" prefix.
        Return myCommand.Parameters.Add("@" & sParamName, ahUtility.ConvertOleDbTypeToSQLDbType(ParamType))
      Case ahUtility.ConnectionType.CN_TYPE_MYSQL
        ' MySQL names take a "?" prefix, so "Id" becomes "?Id".
        Return myCommand.Parameters.Add("?" & sParamName, ahUtility.ConvertOleDbTypeToMySQLDbType(ParamType))
      Case ahUtility.ConnectionType.CN_TYPE_ORACLE
        ' Oracle names take a ":" prefix, so "Id" becomes ":Id".
        Return myCommand.Parameters.Add(":" & sParamName, ahUtility.ConvertOleDbTypeToOracleType(ParamType))
      Case ahUtility.ConnectionType.CN_TYPE_POSTGRESQL
        ' PostgreSQL gets the name unchanged, with no prefix added.
        Return myCommand.Parameters.Add(sParamName, ahUtility.ConvertOleDbTypeToNpgsqlType(ParamType))
      Case Else
        ' An unlisted connection type yields Nothing, so callers must check the result before
        ' use.
        Return Nothing
    End Select
  End Function

  Public Overrides Sub Prepare()
    ' Forwarded as is, so any preparation work and its errors come from the provider.
    myCommand.Prepare()
  End Sub

  Public Overrides Property UpdatedRowSource() As System.Data.UpdateRowSource
    Get
      Return myCommand.UpdatedRowSource
    End Get
    Set(ByVal value As System.Data.UpdateRowSource)
      myCommand.UpdatedRowSource = value
    End Set
  End Property

End Class
