Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports System.Xml
Imports MySql.Data.MySqlClient

''' <summary>
''' The instance folder that ships with braviRen (002_braviRen/instance), copied to a temporary
''' folder with its settings pointed at the test databases (the metadata database made from
''' braviRen's schema script, the report source database, connection 1, from its example script)
''' and its scheduler server at a free port. The server and account come from AHINTERFACE_DB_HOST,
''' AHINTERFACE_DB_USER and AHINTERFACE_DB_PASSWORD (default localhost, ci, ci); the databases are
''' ahinterface_meta_test and ahinterface_src_test.
''' </summary>
Public Class Instance
    Implements IDisposable

    Public Const MetadataName As String = "ahinterface_meta_test"
    Public Const SourceName As String = "ahinterface_src_test"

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
        Dim sBase As String = AppDomain.CurrentDomain.BaseDirectory
        Using con As New MySqlConnection(ConnectionString(Nothing))
            con.Open()
            Call New MySqlCommand("DROP DATABASE IF EXISTS " & MetadataName & "; CREATE DATABASE " & MetadataName & ";" &
                                  "DROP DATABASE IF EXISTS " & SourceName & "; CREATE DATABASE " & SourceName & ";", con).ExecuteNonQuery()
            con.ChangeDatabase(MetadataName)
            Call New MySqlScript(con, File.ReadAllText(Path.Combine(sBase, "ahMetadata_CreateUpdate_MySQL.sql"))).Execute()
            con.ChangeDatabase(SourceName)
            Call New MySqlScript(con, File.ReadAllText(Path.Combine(sBase, "SourceDatabase_MySQL.sql"))).Execute()
        End Using

        _Folder = Path.Combine(Path.GetTempPath(), "ahInterface.Tests." & Guid.NewGuid().ToString("N"))
        CopyFolder(Path.Combine(sBase, "instance"), Folder)
        Dim xml As XmlDocument = Settings()
        For Each sID As String In New String() {"ahMetadata", "1"}
            Dim con As XmlElement = xml.SelectSingleNode("//Connection[@ID='" & sID & "']")
            con.SetAttribute("MySqlServer", Host)
            con.SetAttribute("MySqlUser", User)
            con.SetAttribute("MySqlPassword", Password)
            con.SetAttribute("MySqlDatabase", If(sID = "1", SourceName, MetadataName))
        Next
        ' The scheduler server the test serves listens on a port free on this machine.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        CType(xml.SelectSingleNode("//Connection[@ID='GarlanixSchedulerService']"), XmlElement).SetAttribute("Port", CType(listener.LocalEndpoint, Net.IPEndPoint).Port.ToString)
        listener.Stop()
        xml.Save(SettingsFile)
    End Sub

    Private Shared Sub CopyFolder(ByVal sFrom As String, ByVal sTo As String)
        Directory.CreateDirectory(sTo)
        For Each sFile As String In Directory.GetFiles(sFrom)
            File.Copy(sFile, Path.Combine(sTo, Path.GetFileName(sFile)))
        Next
        For Each sDir As String In Directory.GetDirectories(sFrom)
            CopyFolder(sDir, Path.Combine(sTo, Path.GetFileName(sDir)))
        Next
    End Sub

    Public ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(Folder, "_Definitions", "_Settings.cyrefen")
        End Get
    End Property

    Public Function Settings() As XmlDocument
        Dim xml As New XmlDocument
        xml.Load(SettingsFile)
        Return xml
    End Function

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

    ''' <summary>
    ''' Plays the web host for code that reads the request or the session: a new request of a new
    ''' session on the instance.
    ''' </summary>
    Public Sub NewHttpContext()
        Dim sAppPath As String = Folder & Path.DirectorySeparatorChar
        AppDomain.CurrentDomain.SetData(".appPath", sAppPath)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim ctx As New HttpContext(New SimpleWorkerRequest("/", sAppPath, "default.aspx", "", New StringWriter))
        SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), New SessionStateItemCollection,
            New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseUri, SessionStateMode.InProc, False))
        HttpContext.Current = ctx
    End Sub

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
