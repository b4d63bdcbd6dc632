Imports System.IO
Imports System.Web
Imports System.Xml

''' <summary>
''' The instance folder that ships with braviRen (002_braviRen/instance), set up by braviRen's test
''' host (TestInstance): a temporary copy with its settings pointed at the metadata database made
''' from braviRen's schema script and at the report source database (connection 1) made from its
''' example script, here ahinterface_meta_test and ahinterface_src_test, and its scheduler server
''' at a free port.
''' </summary>
Public Class Instance
    Implements IDisposable

    Public Const MetadataName As String = "ahinterface_meta_test"
    Public Const SourceName As String = "ahinterface_src_test"

    Private ReadOnly myHost As TestInstance

    Public Sub New()
        myHost = New TestInstance(False, MetadataName, SourceName)
        ' ahInterface's own code runs without a web host; a test that needs one starts a request.
        HttpContext.Current = Nothing
        Dim xml As XmlDocument = Settings()
        ' The scheduler server the test serves listens on a port free on this machine.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        CType(xml.SelectSingleNode("//Connection[@ID='GarlanixSchedulerService']"), XmlElement).SetAttribute("Port", CType(listener.LocalEndpoint, Net.IPEndPoint).Port.ToString)
        listener.Stop()
        xml.Save(myHost.SettingsFile)
    End Sub

    Public ReadOnly Property Folder As String
        Get
            Return myHost.Path
        End Get
    End Property

    Public Function Settings() As XmlDocument
        Dim xml As New XmlDocument
        xml.Load(myHost.SettingsFile)
        Return xml
    End Function

    ''' <summary>
    ''' Runs a statement on the metadata database (rows the tests need that no job writes).
    ''' </summary>
    Public Shared Sub ExecuteOnMetadata(ByVal sSQL As String)
        MetadataDatabase.Execute(MetadataDatabase.Connection(MetadataName), sSQL)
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
        myHost.NewHttpContext()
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
