Imports MySql.Data.MySqlClient

''' <summary>
''' A metadata database made from the schema script that ships with braviRen. The server and
''' account come from BRAVIREN_DB_HOST, BRAVIREN_DB_USER and BRAVIREN_DB_PASSWORD (default
''' localhost, ci, ci); the database name from BRAVIREN_DB_NAME (default braviren_meta_test).
''' </summary>
Public Class MetadataDatabase

    Friend Shared Function Setting(ByVal sName As String, ByVal sDefault As String) As String
        Dim s As String = Environment.GetEnvironmentVariable(sName)
        Return If(String.IsNullOrEmpty(s), sDefault, s)
    End Function

    Public Shared ReadOnly Property Name As String
        Get
            Return Setting("BRAVIREN_DB_NAME", "braviren_meta_test")
        End Get
    End Property

    Private Shared Function ServerConnectionString() As String
        Return "Server=" & Setting("BRAVIREN_DB_HOST", "localhost") & ";User=" & Setting("BRAVIREN_DB_USER", "ci") &
               ";Password=" & Setting("BRAVIREN_DB_PASSWORD", "ci") & ";"
    End Function

    ''' <summary>
    ''' Drops and recreates the database (by default Name) and runs a script of the test's folder on
    ''' it (by default the schema script).
    ''' </summary>
    Public Shared Sub Create(Optional ByVal sName As String = Nothing, Optional ByVal sScriptFile As String = "ahMetadata_CreateUpdate_MySQL.sql")
        sName = If(sName, Name)
        Dim sScript As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sScriptFile))
        Using con As New MySqlConnection(ServerConnectionString())
            con.Open()
            Call New MySqlCommand("DROP DATABASE IF EXISTS `" & sName & "`; CREATE DATABASE `" & sName & "`;", con).ExecuteNonQuery()
            con.ChangeDatabase(sName)
            Call New MySqlScript(con, sScript).Execute()
        End Using
    End Sub

    ''' <summary>
    ''' The metadata connection as the settings file would describe it (Type mysql).
    ''' </summary>
    Public Shared Function Connection(Optional ByVal sName As String = Nothing) As braviRen.DatabaseConnection
        Dim db As New braviRen.DatabaseConnection
        db.ID = "ahMetadata"
        db.ConnectionTypeString = "mysql"
        db.AdHocDBType = "MYSQL"
        db.ConnectionString = ServerConnectionString() & "Database=" & If(sName, Name) & ";"
        Return db
    End Function

    ''' <summary>
    ''' Runs statements on a database of the server (rows or changes a test needs that no job makes).
    ''' </summary>
    Public Shared Sub Execute(ByVal db As braviRen.DatabaseConnection, ByVal sSql As String)
        Using con As New MySqlConnection(db.ConnectionString)
            con.Open()
            Call New MySqlCommand(sSql, con).ExecuteNonQuery()
        End Using
    End Sub

End Class
