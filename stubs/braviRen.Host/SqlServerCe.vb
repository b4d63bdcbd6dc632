' Stand-in for System.Data.SqlServerCe (SQL Server Compact), a Windows-only embedded database that
' 002_braviRen supports as CN_TYPE_SQLCE. It is not available here: connections, commands, adapters
' and the engine keep what they are given, and opening, reading or upgrading a database reports that
' SQL Server Compact is not supported.
Imports System.Data
Imports System.Data.Common

Namespace Global.System.Data.SqlServerCe

    ''' <summary>
    ''' Apart from throwing on open, this connection reports State as Closed at all times. It also
    ''' throws NotSupportedException from CreateCommand (through CreateDbCommand) and
    ''' BeginTransaction, where the real SqlCeConnection returns a command or a transaction.
    ''' </summary>
    Public Class SqlCeConnection
        Inherits DbConnection

        Private myConnectionString As String

        Public Sub New(ByVal connectionString As String)
            myConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return myConnectionString
            End Get
            Set(ByVal value As String)
                myConnectionString = value
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return ConnectionState.Closed
            End Get
        End Property

        Public Overrides Sub Open()
            Throw NotSupported()
        End Sub

        Public Overrides Sub Close()
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw NotSupported()
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Throw NotSupported()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Throw NotSupported()
        End Function

        Friend Shared Function NotSupported() As NotSupportedException
            Return New NotSupportedException("SQL Server Compact (SqlServerCe) databases are not supported on this platform; use a MySQL/MariaDB, PostgreSQL or SQL Server connection.")
        End Function
    End Class

    ''' <summary>
    ''' Unlike the real SqlCeCommand, this class does not derive from DbCommand, so it cannot be
    ''' passed where a DbCommand or IDbCommand is expected.
    ''' </summary>
    Public Class SqlCeCommand
        Public Property CommandText As String
        Public Property Connection As SqlCeConnection
        Public Property CommandTimeout As Integer = 30
        Public Property CommandType As CommandType = CommandType.Text

        Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Throw SqlCeConnection.NotSupported()
        End Function

        Public Function ExecuteScalar() As Object
            Throw SqlCeConnection.NotSupported()
        End Function

        Public Function ExecuteReader(Optional ByVal behavior As CommandBehavior = CommandBehavior.Default) As DbDataReader
            Throw SqlCeConnection.NotSupported()
        End Function
    End Class

    Public Class SqlCeDataAdapter
        Public Property SelectCommand As SqlCeCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommand As SqlCeCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Throw SqlCeConnection.NotSupported()
        End Function
    End Class

    Public Class SqlCeEngine
        Implements IDisposable

        Public Property LocalConnectionString As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            LocalConnectionString = connectionString
        End Sub

        Public Sub Upgrade()
            Throw SqlCeConnection.NotSupported()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Raised by a real engine for a database file of an older format; never raised here.</summary>
    Public Class SqlCeInvalidDatabaseFormatException
        Inherits Exception
    End Class

End Namespace
