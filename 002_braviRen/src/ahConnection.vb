' Wraps a provider-specific connection behind the DbConnection base class, choosing the concrete
' class from a connection type fixed when the object is constructed. Assigning ConnectionString is
' what creates the inner connection, and almost every override forwards to that object through
' late-bound calls. A JDBC string is first translated into an OLE DB or ODBC string.
' DeriveParameters repeats that translation to choose the matching command builder.
Imports System.Data.Common
Public Class DAL

End Class
Public Class ahConnection
  Inherits DbConnection
  ''' <summary>
  ''' Holds the concrete provider connection, typed as Object so member calls are resolved at run
  ''' time; it stays Nothing until ConnectionString is first assigned.
  ''' </summary>
  Private myConnection As Object
  ''' <summary>
  ''' Can change after construction: the setter switches a JDBC type to ODBC when the translated
  ''' string targets an ODBC DSN.
  ''' </summary>
  Private myConnectionType As ahUtility.ConnectionType
  Private myConnectionString As String

  Public Sub New(ByVal ConStr As String, ByVal ConType As ahUtility.ConnectionType)
    ' The type must be stored before ConnectionString is assigned, because the setter branches on
    ' myConnectionType to decide which connection class to build.
    myConnectionType = ConType
    ConnectionString = ConStr
  End Sub
  ''' <summary>
  ''' Exposes the raw provider object to code in the same assembly, for example so commands can be
  ''' bound to it.
  ''' </summary>
  Friend ReadOnly Property Connection() As Object
    Get
      Return myConnection
    End Get
  End Property
  Public ReadOnly Property ConnectionType() As ahUtility.ConnectionType
    Get
      Return myConnectionType
    End Get
  End Property
  ''' <summary>
  ''' Returns Nothing for every type except ADODB; Restrictions and SchemaID go unchanged to the
  ''' inner connection's OpenSchema.
  ''' </summary>
  Public Function OpenADODBSchema(ByVal Schema As ADODB.SchemaEnum, Optional ByVal Restrictions As Object = Nothing, Optional ByVal SchemaID As Object = Nothing) As ADODB.Recordset
    Dim rs As ADODB.Recordset = Nothing
    If myConnectionType = ahUtility.ConnectionType.CN_TYPE_ADODB Then
      Dim adoconn As New ADODB.Connection
      rs = myConnection.OpenSchema(Schema, Restrictions, SchemaID)
    End If
    Return rs
  End Function

  Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As System.Data.IsolationLevel) As System.Data.Common.DbTransaction
    Return myConnection.BeginTransaction(isolationLevel)
  End Function

  Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
    myConnection.ChangeDatabase(databaseName)
  End Sub

  Public Overrides Sub Close()
    myConnection.Close()
  End Sub

  Public Overrides Property ConnectionString() As String
    Get
      Return myConnectionString
    End Get
    Set(ByVal value As String)
      ' Each assignment builds a new underlying connection; a previous one that is still open
      ' is closed first.
      If myConnection IsNot Nothing AndAlso State <> System.Data.ConnectionState.Closed Then myConnection.Close()
      myConnectionString = value
      ' A type that matches no case leaves myConnection untouched (Nothing on the first
      ' assignment), so the forwarding members then have no connection to call.
      Select Case myConnectionType
        Case ahUtility.ConnectionType.CN_TYPE_OLEDB
          myConnection = New OleDb.OleDbConnection(myConnectionString)
        Case ahUtility.ConnectionType.CN_TYPE_ODBC
          myConnection = New Odbc.OdbcConnection(myConnectionString)
        Case ahUtility.ConnectionType.CN_TYPE_MYSQL
          myConnection = New MySql.Data.MySqlClient.MySqlConnection(myConnectionString)
        Case ahUtility.ConnectionType.CN_TYPE_POSTGRESQL
          myConnection = New Npgsql.NpgsqlConnection(myConnectionString)
        Case ahUtility.ConnectionType.CN_TYPE_SQLCE
          ' SQL Server Compact checks this AppDomain flag and will not run under web hosting
          ' without it, so it is set before the connection object is created.
          AppDomain.CurrentDomain.SetData("SQLServerCompactEditionUnderWebHosting", True)
          myConnection = New SqlServerCe.SqlCeConnection(myConnectionString)
        Case ahUtility.ConnectionType.CN_TYPE_ADODB
          Dim cn As New ADODB.Connection
          cn.ConnectionString = myConnectionString
          myConnection = cn
        Case ahUtility.ConnectionType.CN_TYPE_JDBC
          Dim blnOdbcDsn As Boolean = False
          ' The converter returns an empty string when the database has no translation, and sets
          ' blnOdbcDsn by reference when the result is an ODBC DSN string.
          Dim OleDbConnectionString As String = ahUtility.ConvertJDBCConnectionStringToOleDb(myConnectionString, blnOdbcDsn)
          If Not String.IsNullOrEmpty(OleDbConnectionString) Then
            If blnOdbcDsn Then
              myConnection = New Odbc.OdbcConnection(OleDbConnectionString)
              ' Switching the type means later calls, such as DeriveParameters, take the ODBC
              ' branch directly; the OLE DB result keeps the JDBC type, so the string is
              ' translated again there.
              myConnectionType = ahUtility.ConnectionType.CN_TYPE_ODBC
            Else
              myConnection = New OleDb.OleDbConnection(OleDbConnectionString)
            End If
          Else
            Throw New System.NotSupportedException("The current database is not supported for JDBC connection. Please contact support for more information.")
          End If
        Case ahUtility.ConnectionType.CN_TYPE_ORACLE
          myConnection = New System.Data.OracleClient.OracleConnection(myConnectionString)
        Case ahUtility.ConnectionType.CN_TYPE_SQLSERVER
          ' The stored string is rewritten as well, so the getter returns the Trusted_Connection
          ' form rather than the value that was assigned.
          myConnectionString = myConnectionString.Replace("Integrated_Security=", "Trusted_Connection=")
          myConnection = New System.Data.SqlClient.SqlConnection(myConnectionString)
      End Select
    End Set
  End Property

  Protected Overrides Function CreateDbCommand() As System.Data.Common.DbCommand
    Return myConnection.CreateCommand()
  End Function

  ''' <summary>
  ''' The concrete type of cmd.Command must belong to this connection's provider: the OLE DB and
  ''' ODBC branches cast explicitly, while the other branches pass it late-bound.
  ''' </summary>
  Public Sub DeriveParameters(ByRef cmd As ahCommand)
    Select Case myConnectionType
      Case ahUtility.ConnectionType.CN_TYPE_OLEDB
        System.Data.OleDb.OleDbCommandBuilder.DeriveParameters(CType(cmd.Command, System.Data.OleDb.OleDbCommand))
      Case ahUtility.ConnectionType.CN_TYPE_ODBC
        System.Data.Odbc.OdbcCommandBuilder.DeriveParameters(CType(cmd.Command, System.Data.Odbc.OdbcCommand))
      Case ahUtility.ConnectionType.CN_TYPE_MYSQL
        MySql.Data.MySqlClient.MySqlCommandBuilder.DeriveParameters(cmd.Command)
      Case ahUtility.ConnectionType.CN_TYPE_ORACLE
        System.Data.OracleClient.OracleCommandBuilder.DeriveParameters(cmd.Command)
      Case ahUtility.ConnectionType.CN_TYPE_POSTGRESQL
        Npgsql.NpgsqlCommandBuilder.DeriveParameters(cmd.Command)
      Case ahUtility.ConnectionType.CN_TYPE_SQLSERVER
        System.Data.SqlClient.SqlCommandBuilder.DeriveParameters(cmd.Command)
      Case ahUtility.ConnectionType.CN_TYPE_JDBC
        Dim blnOdbcDsn As Boolean = False
        ' The string is translated again only to learn whether the ODBC or the OLE DB builder
        ' applies.
        Dim OleDbConnectionString As String = ahUtility.ConvertJDBCConnectionStringToOleDb(myConnectionString, blnOdbcDsn)
        If Not String.IsNullOrEmpty(OleDbConnectionString) Then
          If blnOdbcDsn Then
            System.Data.Odbc.OdbcCommandBuilder.DeriveParameters(CType(cmd.Command, System.Data.Odbc.OdbcCommand))
          Else
            System.Data.OleDb.OleDbCommandBuilder.DeriveParameters(CType(cmd.Command, System.Data.OleDb.OleDbCommand))
          End If
        Else
          Throw New System.NotSupportedException("The current database is not supported for JDBC connection. Please contact support for more information.")
        End If
      ' ADODB and SQL CE derive nothing, so the command's parameters are left as they are.
      Case ahUtility.ConnectionType.CN_TYPE_ADODB, ahUtility.ConnectionType.CN_TYPE_SQLCE
    End Select
  End Sub

  Public Overrides ReadOnly Property Database As String
    Get
      Return myConnection.Database
    End Get
  End Property
  Public Overrides ReadOnly Property DataSource As String
    Get
      Return myConnection.DataSource
    End Get
  End Property
  Public Overrides Sub Open()
    Try
      myConnection.Open()
    Catch ex As System.Data.SqlServerCe.SqlCeInvalidDatabaseFormatException
      Using eng As New System.Data.SqlServerCe.SqlCeEngine(myConnectionString)
        eng.Upgrade()
      End Using
      myConnection.Open()
    End Try
  End Sub
  Public Overrides ReadOnly Property ServerVersion As String
    Get
      Return myConnection.ServerVersion
    End Get
  End Property
  Public Overrides ReadOnly Property State As System.Data.ConnectionState
    Get
      Return myConnection.State
    End Get
  End Property

  ''' <summary>
  ''' The three schema overloads forward to the provider, so the collections and restriction values
  ''' they accept depend on the provider in use.
  ''' </summary>
  Public Overrides Function GetSchema() As System.Data.DataTable
    Return myConnection.GetSchema()
  End Function
  Public Overrides Function GetSchema(ByVal collectionName As String) As System.Data.DataTable
    Return myConnection.GetSchema(collectionName)
  End Function
  Public Overrides Function GetSchema(ByVal collectionName As String, ByVal restrictionValues() As String) As System.Data.DataTable
    Return myConnection.GetSchema(collectionName, restrictionValues)
  End Function
End Class
