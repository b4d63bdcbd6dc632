Imports System.IO
Imports MySql.Data.MySqlClient

''' <summary>
''' The instance folder the tests run ahInterface on, built in a temporary directory:
''' _Definitions/_Settings.cyrefen names the metadata database (made from braviRen's schema script)
''' and one report source database, connection 1, holding the tables Customers and Orders. The
''' server and account come from AHINTERFACE_DB_HOST, AHINTERFACE_DB_USER and
''' AHINTERFACE_DB_PASSWORD (default localhost, ci, ci); the databases are ahinterface_meta_test
''' and ahinterface_src_test. The scheduler server the settings name listens on SchedulerPort with
''' SchedulerPassKey.
''' </summary>
Public Class Instance
    Implements IDisposable

    Public Const MetadataName As String = "ahinterface_meta_test"
    Public Const SourceName As String = "ahinterface_src_test"
    Public Const SchedulerPort As Integer = 56119
    Public Const SchedulerPassKey As String = "ahInterfaceTestKey"

    Public ReadOnly Property Folder As String

    Private Shared Function Setting(ByVal sName As String, ByVal sDefault As String) As String
        Dim s As String = Environment.GetEnvironmentVariable(sName)
        Return If(String.IsNullOrEmpty(s), sDefault, s)
    End Function

    Public Shared ReadOnly Property Host As String = Setting("AHINTERFACE_DB_HOST", "localhost")
    Public Shared ReadOnly Property User As String = Setting("AHINTERFACE_DB_USER", "ci")
    Public Shared ReadOnly Property Password As String = Setting("AHINTERFACE_DB_PASSWORD", "ci")

    Public Shared Function ConnectionString(ByVal sDatabase As String) As String
        Return "Server=" & Host & ";User=" & User & ";Password=" & Password & ";" & If(sDatabase Is Nothing, "", "Database=" & sDatabase & ";")
    End Function

    Public Sub New()
        Using con As New MySqlConnection(ConnectionString(Nothing))
            con.Open()
            Call New MySqlCommand("DROP DATABASE IF EXISTS " & MetadataName & "; CREATE DATABASE " & MetadataName & ";" &
                                  "DROP DATABASE IF EXISTS " & SourceName & "; CREATE DATABASE " & SourceName & ";", con).ExecuteNonQuery()
            con.ChangeDatabase(MetadataName)
            Call New MySqlScript(con, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ahMetadata_CreateUpdate_MySQL.sql"))).Execute()
            con.ChangeDatabase(SourceName)
            Call New MySqlCommand("CREATE TABLE Customers (CustomerID INT PRIMARY KEY, Name VARCHAR(50), City VARCHAR(50));" &
                                  "CREATE TABLE Orders (OrderID INT PRIMARY KEY, CustomerID INT, Amount DECIMAL(10,2));" &
                                  "INSERT INTO Customers VALUES (1, 'Ann', 'Oslo'), (2, 'Bo', 'Bergen');" &
                                  "INSERT INTO Orders VALUES (10, 1, 5.50), (11, 2, 7.25);", con).ExecuteNonQuery()
        End Using

        _Folder = Path.Combine(Path.GetTempPath(), "ahInterface.Tests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Folder, "_Definitions"))
        Dim sConnection As String = " Type=""mysql"" ahDBType=""MYSQL"" MySqlServer=""" & Host & """ MySqlUser=""" & User & """ MySqlPassword=""" & Password & """"
        File.WriteAllText(Path.Combine(Folder, "_Definitions", "_Settings.cyrefen"),
            "<Setting><Connections>" &
            "<Connection ID=""ahMetadata""" & sConnection & " MySqlDatabase=""" & MetadataName & """ />" &
            "<Connection ID=""1""" & sConnection & " MySqlDatabase=""" & SourceName & """ />" &
            "<Connection ID=""GarlanixSchedulerService"" Type=""Scheduler"" ServerName=""localhost"" Port=""" & SchedulerPort & """ PassKey=""" & SchedulerPassKey & """ />" &
            "</Connections><Constants SchedulingMethod=""Internal"" /></Setting>")
    End Sub

    ''' <summary>
    ''' Runs a statement on the report source database.
    ''' </summary>
    Public Shared Sub ExecuteOnSource(ByVal sSQL As String)
        Using con As New MySqlConnection(ConnectionString(SourceName))
            con.Open()
            Call New MySqlCommand(sSQL, con).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs a statement on the metadata database (rows the tests need that no job writes).
    ''' </summary>
    Public Shared Sub ExecuteOnMetadata(ByVal sSQL As String)
        Using con As New MySqlConnection(ConnectionString(MetadataName))
            con.Open()
            Call New MySqlCommand(sSQL, con).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Saves a report row of the user as the report builder does (through braviRen's ahMetadata),
    ''' using the objects, columns and relationships listed (comma separated); returns its ID.
    ''' </summary>
    Public Shared Function AddReport(ByVal sName As String, ByVal nUserID As Integer, ByVal nFolderType As Integer, ByVal nFolderID As Integer, ByVal sObjects As String, ByVal sColumns As String, ByVal sRelationships As String) As Integer
        Dim md As New braviRen.ahMetadata(braviRen.ahUtility.NewSettings().MetadataConnection)
        Dim nReportID As Integer = md.InsertReport(nUserID, nFolderID, nFolderType, 1, "1", "", 0, Guid.NewGuid().ToString, 0)
        md.UpdateReport(nReportID, sName, "", 1, "1", "1", sObjects, sColumns, sRelationships, "", "", "", False, "", 255)
        Return nReportID
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class

<CollectionDefinition("Instance")>
Public Class InstanceCollection
    Implements ICollectionFixture(Of Instance)
End Class
