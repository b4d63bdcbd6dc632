' Wraps one of several ADO.NET provider data adapters behind a single class chosen by an
' ahUtility.ConnectionType value, so callers can fill DataTables without naming a provider. A
' constructor picks the provider adapter and keeps it late-bound in myAdapter; the second
' constructor also attaches the given command's provider command as the select command.
' SelectCommand keeps the wrapper command and the provider adapter in step, and ahFill hands the
' table to the provider adapter's Fill.
Imports braviRen.ahUtility.ConnectionType
Imports System.Data.Common

Public Class ahDataAdapter
    Inherits System.Data.Common.DbDataAdapter

    ''' <summary>
    ''' Held as Object so one field can hold any provider's adapter; members such as Fill and
    ''' SelectCommand are resolved by late binding at run time.
    ''' </summary>
    Private myAdapter As Object
    Private myConnectionType As ahUtility.ConnectionType
    Private mySelectCommand As ahCommand

    ''' <summary>
    ''' Creates an adapter with no select command, so SelectCommand must be set before ahFill can
    ''' query anything; CN_TYPE_JDBC reuses the OLE DB adapter.
    ''' </summary>
    Public Sub New(ByVal ConType As ahUtility.ConnectionType)
        myConnectionType = ConType

        Select Case myConnectionType
            Case CN_TYPE_ODBC
                myAdapter = New System.Data.Odbc.OdbcDataAdapter
            Case CN_TYPE_ORACLE
                myAdapter = New System.Data.OracleClient.OracleDataAdapter
            Case CN_TYPE_OLEDB
                myAdapter = New System.Data.OleDb.OleDbDataAdapter
            Case CN_TYPE_SQLSERVER
                myAdapter = New System.Data.SqlClient.SqlDataAdapter
            Case CN_TYPE_MYSQL
                myAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter()
            Case CN_TYPE_POSTGRESQL
                myAdapter = New Npgsql.NpgsqlDataAdapter()
            Case CN_TYPE_SQLCE
                myAdapter = New System.Data.SqlServerCe.SqlCeDataAdapter()
            Case CN_TYPE_JDBC
                myAdapter = New System.Data.OleDb.OleDbDataAdapter()
            Case CN_TYPE_ADODB
        End Select
    End Sub

    ''' <summary>
    ''' selCommand must not be Nothing for the provider cases, since its Command is read at once,
    ''' and that object must be the command class of the same provider, for example an OdbcCommand
    ''' for CN_TYPE_ODBC.
    ''' </summary>
    Public Sub New(ByVal ConType As ahUtility.ConnectionType, ByRef selCommand As ahCommand)
        myConnectionType = ConType
        mySelectCommand = selCommand

        Select Case myConnectionType
            Case CN_TYPE_ODBC
                Dim myAdp As New System.Data.Odbc.OdbcDataAdapter
                myAdp.SelectCommand = selCommand.Command
                myAdapter = myAdp
            Case CN_TYPE_ORACLE
                Dim myAdp As New System.Data.OracleClient.OracleDataAdapter
                myAdp.SelectCommand = selCommand.Command
                myAdapter = myAdp
            Case CN_TYPE_OLEDB
                Dim myAdp As New System.Data.OleDb.OleDbDataAdapter
                myAdp.SelectCommand = selCommand.Command
                myAdapter = myAdp
            Case CN_TYPE_SQLSERVER
                Dim myAdp As New System.Data.SqlClient.SqlDataAdapter
                myAdp.SelectCommand = selCommand.Command
                myAdapter = myAdp
            Case CN_TYPE_MYSQL
                Dim myAdp As New MySql.Data.MySqlClient.MySqlDataAdapter()
                myAdp.SelectCommand = selCommand.Command
                myAdapter = myAdp
            Case CN_TYPE_POSTGRESQL
                Dim myAdp As New Npgsql.NpgsqlDataAdapter()
                myAdp.SelectCommand = selCommand.Command
                myAdapter = myAdp
            Case CN_TYPE_SQLCE
                Dim myAdp As New System.Data.SqlServerCe.SqlCeDataAdapter()
                myAdp.SelectCommand = selCommand.Command
                myAdapter = myAdp
            Case CN_TYPE_JDBC
                Dim myAdp As New System.Data.OleDb.OleDbDataAdapter()
                myAdp.SelectCommand = selCommand.Command
                myAdapter = myAdp
            Case CN_TYPE_ADODB
                If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
        End Select
    End Sub

    Public Property SelectCommand() As ahCommand
        Get
            SelectCommand = mySelectCommand
        End Get
        Set(ByVal SelCmd As ahCommand)
            mySelectCommand = SelCmd
            ' The late-bound assignment succeeds only if the Command object is of the provider
            ' chosen at construction, because each provider adapter's SelectCommand is typed to
            ' its own command class.
            myAdapter.SelectCommand = mySelectCommand.Command
        End Set
    End Property

    ''' <summary>
    ''' Returns the count from the provider adapter's Fill, the number of rows added or refreshed in
    ''' dt; the DbDataAdapter base of this class takes no part in filling.
    ''' </summary>
    Public Function ahFill(ByRef dt As DataTable) As Integer
        Return myAdapter.Fill(dt)
    End Function
End Class
