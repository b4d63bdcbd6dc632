Imports System.IO
Imports System.Web
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp

''' <summary>
''' Synchronization packages, reports and folders, upgrade, session parameters and the scheduler.
''' </summary>
<Collection("Instance")>
Public Class ReportAndSettingTests

    ''' <summary>
    ''' Shares the collection's instance with DataObjectTests, so data written by either test class
    ''' is visible to the other.
    ''' </summary>
    Private ReadOnly ah As ahInterface
    Private ReadOnly myInstance As Instance

    Public Sub New(ByVal instance As Instance)
        myInstance = instance
        ah = New ahInterface(instance.Folder)
    End Sub

    <Fact>
    Public Sub ASynchronizationPackageCarriesElementsIntoTheDestinationOrganization()
        Dim sMessage As String = ""
        ' Users are created in the head office and carried into the branch office by the package.
        Dim nGroupID As Integer = ah.CreateOrganization("Head office", "", "", sMessage)
        Dim nBranchID As Integer = ah.CreateOrganization("Branch office", "", "", sMessage)
        Dim nUserID As Integer = ah.CreateUser(nGroupID, "remote", "Rita", "Mote", "", "pw", {"1"}, sReturnedMessage:=sMessage)
        Dim xmlTemplate As New XmlDocument
        ' The template selects one element of type User by its ID.
        xmlTemplate.LoadXml("<SynchronizationPackage><SelectedElements><Element Type=""User""><User ElementID=""" & nUserID & """ /></Element></SelectedElements></SynchronizationPackage>")
        Dim xmlPackage As XmlDocument = ah.CreateSynchronizationPackage(xmlTemplate, 1, nGroupID, sMessage)
        Assert.NotNull(xmlPackage)
        ' The user is deleted so that running the package has to recreate it.
        Assert.True(ah.RemoveUser(nUserID, False))
        ' After the run the user is expected back under the same login name in the branch office,
        ' and the package's BackupFolder attribute names a folder that exists.
        Assert.True(ah.RunSynchronizationPackage(xmlPackage, sMessage, "1", nBranchID.ToString), sMessage)
        Dim drUser As DataRow = ah.GetUserInfo(ah.GetUserID("remote"))
        Assert.Equal("Rita", drUser("FirstName"))
        Assert.Equal("Branch office", drUser("GroupName"))
        Assert.True(Directory.Exists(xmlPackage.DocumentElement.GetAttribute("BackupFolder")))
    End Sub

    <Fact>
    Public Sub ReportsAndFoldersOfAUserAreListedAndBrokenReportsRebuilt()
        Dim sMessage As String = ""
        ' Folders are written with fixed IDs: 901 is shared (type 3, no owner), 902 belongs to
        ' user 1 and 903 to user 999.
        Instance.ExecuteOnMetadata("INSERT INTO Folders (FolderID, FolderName, ParentFolderID, FolderType, UserID, GroupID) VALUES " &
                                   "(901, 'Shared', 0, 3, 0, 0), (902, 'Mine', 0, 1, 1, 1), (903, 'Theirs', 0, 1, 999, 1)")
        Dim nSharedID As Integer = Instance.AddReport("Shared report", 1, 3, 901, "", "", "")
        Dim nMineID As Integer = Instance.AddReport("My report", 1, 1, 902, "", "", "")
        Dim nTheirsID As Integer = Instance.AddReport("Their report", 999, 1, 903, "", "", "")
        ' For user 1, shared folders and the user's own folders are expected, but not user 999's.
        ' Rows.Find works because both tables have primary keys, and "FolderReports" relates
        ' folder rows to their reports.
        Dim ds As DataSet = ah.GetReportsAndFolders(1)
        Dim dtFolders As DataTable = ds.Tables("Folders")
        Assert.NotNull(dtFolders.Rows.Find(901))
        Assert.Null(dtFolders.Rows.Find(903))
        Assert.Equal({nMineID}, dtFolders.Rows.Find(902).GetChildRows("FolderReports").Select(Function(dr) CInt(dr("ID"))).ToArray)
        Assert.Null(ds.Tables("Reports").Rows.Find(nTheirsID))

        Dim md As New braviRen.ahMetadata(braviRen.ahUtility.NewSettings().MetadataConnection)
        md.MarkBrokenReport(nSharedID, braviRen.ahUtility.BreakType.B_Full, braviRen.ahUtility.BreakReasonType.BR_Object, "")
        ' With no definition file, RebuildReport fails and its message mentions the report
        ' definition.
        Assert.False(ah.RebuildReport(nSharedID, sMessage))
        Assert.Contains("the report definition", sMessage)
        ' A minimal definition file at _Definitions/_Reports/ahReport<ID>.cyrefen is enough for
        ' the rebuild to succeed and set Broken back to 0. For example, report 7 uses
        ' ahReport7.cyrefen.
        File.WriteAllText(Path.Combine(myInstance.Folder, "_Definitions", "_Reports", "ahReport" & nSharedID & ".cyrefen"), "<Report />")
        Assert.True(ah.RebuildReport(nSharedID, sMessage), sMessage)
        Assert.Equal(0, CInt(md.GetReportInfo(nSharedID).Rows(0)("Broken")))
    End Sub

    <Fact>
    Public Sub SessionParametersHaveDefaultsAndOrganizationAndUserValues()
        Dim sMessage As String = ""
        Dim bUsesDefault As Boolean
        ' Data types 2 and 2048 are accepted, while the next test shows 3 and 8 are refused.
        Dim nID As Integer = ah.InsertGlobalSessionParameter("Region", "North", 2, sMessage)
        Assert.True(nID > 0, sMessage)
        ah.UpdateGlobalSessionParameter(nID, "Region", "South", 2048, sMessage)
        Dim drParameter As DataRow = ah.GetGlobalSessionParameters().Rows.Find(nID)
        Assert.Equal("South", drParameter("DefaultValue"))
        Assert.Equal(2048, CInt(drParameter("DataTypeCategory")))

        ' bUsesDefault is an output. With no organization value the result is "" and the flag is
        ' True.
        Assert.Equal("", ah.GetOrganizationSessionParameter(1, nID, bUsesDefault))
        Assert.True(bUsesDefault)
        ah.SetOrganizationSessionParameter(1, nID, False, "East")
        ' A second set overwrites the first rather than adding a value.
        ah.SetOrganizationSessionParameter(1, nID, False, "West")
        Assert.Equal("West", ah.GetOrganizationSessionParameter(1, nID, bUsesDefault))
        Assert.False(bUsesDefault)
        ' Setting the default flag with an empty value reverts the organization to the default.
        ah.SetOrganizationSessionParameter(1, nID, True, "")
        ah.GetOrganizationSessionParameter(1, nID, bUsesDefault)
        Assert.True(bUsesDefault)

        ' User values work the same way as organization values.
        ah.SetUserSessionParameter(1, nID, False, "East")
        Assert.Equal("East", ah.GetUserSessionParameter(1, nID, bUsesDefault))
        Assert.False(bUsesDefault)
        ah.SetUserSessionParameter(1, nID, True, "")
        ah.GetUserSessionParameter(1, nID, bUsesDefault)
        Assert.True(bUsesDefault)

        Assert.True(ah.RemoveGlobalSessionParameter(nID, sMessage))
        Assert.Null(ah.GetGlobalSessionParameters().Rows.Find(nID))
    End Sub

    <Fact>
    Public Sub AnUnknownSessionParameterDataTypeIsRefused()
        Dim sMessage As String = ""
        ' An unknown data type is refused with -1 on insert.
        Assert.Equal(-1, ah.InsertGlobalSessionParameter("Year", "2024", 3, sMessage))
        Assert.StartsWith("Parameter Data Type must be either", sMessage)
        Dim nID As Integer = ah.InsertGlobalSessionParameter("Year", "2024", 1, sMessage)
        sMessage = ""
        ' On update an unknown type is refused and the stored default value stays unchanged.
        ah.UpdateGlobalSessionParameter(nID, "Year", "2025", 8, sMessage)
        Assert.StartsWith("Parameter Data Type must be either", sMessage)
        Assert.Equal("2024", ah.GetGlobalSessionParameters().Rows.Find(nID)("DefaultValue"))
        ' Names are compared ignoring case, so "YEAR" clashes with "Year".
        Assert.Equal(-1, ah.InsertGlobalSessionParameter("YEAR", "2024", 1, sMessage))
        Assert.Contains("already exists", sMessage)
    End Sub

    <Fact>
    Public Sub UpgradeRestoresTheMetadataAndTheRightsAndGoesThroughTheReports()
        Dim sMessage As String = ""
        ' Removing one right and dropping one column makes the metadata database report itself as
        ' old.
        Instance.ExecuteOnMetadata("DELETE FROM PermissionRights WHERE PermissionID = 1 AND RightID = 13; ALTER TABLE ReportSchedules DROP COLUMN Method")
        Assert.Equal(braviRen.ahUpgradeJAVA.E_MetaDBStatus.EM_Old, New braviRen.ahUpgradeJAVA().IsDBUpToDate())
        ah.UpgradeMetadataAndRights(sMessage)
        Assert.Equal("", sMessage)
        Assert.Contains(13, ah.GetAssignedRightsForPermission(1).Rows.Cast(Of DataRow).Select(Function(dr) CInt(dr("RightID"))))
        Assert.NotEqual(braviRen.ahUpgradeJAVA.E_MetaDBStatus.EM_Old, New braviRen.ahUpgradeJAVA().IsDBUpToDate())

        ' One report is saved with a definition file and one has only its row.
        Dim nSavedID As Integer = SaveReportAsTheBuilderDoes()
        Dim nMissingID As Integer = Instance.AddReport("Report without definition", 1, 3, 0, "", "", "")
        ' Both are given an older version so that UpgradeReports will select them.
        Instance.ExecuteOnMetadata("UPDATE UserReport SET Version = '8.0.0' WHERE ID IN (" & nSavedID & ", " & nMissingID & ")")
        sMessage = ""
        ah.UpgradeReports(sMessage, New ArrayList From {nSavedID, nMissingID})
        Assert.Equal("", sMessage)
        ' The last log file that GetFiles returns is read.
        Dim sLog As String = File.ReadAllText(Directory.GetFiles(Path.Combine(myInstance.Folder, "Log"), "Reports_Upgrade_Log_*").Last)
        Assert.Contains("(ahReport" & nSavedID & ") has been sucessfully upgraded.", sLog)
        Assert.Contains("(ahReport" & nMissingID & ") is in the database, but the definition file cannot be found.", sLog)
        Dim md As New braviRen.ahMetadata(braviRen.ahUtility.NewSettings().MetadataConnection)
        ' The report with a definition gets a new version and stays unbroken. The one without a
        ' definition is marked broken.
        Assert.NotEqual("8.0.0", md.GetReportInfo(nSavedID).Rows(0)("Version"))
        Assert.Equal(0, CInt(md.GetReportInfo(nSavedID).Rows(0)("Broken")))
        Assert.Equal(1, CInt(md.GetReportInfo(nMissingID).Rows(0)("Broken")))
        ' When the list holds only IDs that need no upgrade, UpgradeReports gives the fixed
        ' message.
        ah.UpgradeReports(sMessage, New ArrayList From {-1})
        Assert.Equal("None of the Reports require an upgrade.", sMessage)
    End Sub

    ''' <summary>
    ''' A report listing customers, saved by braviRen's report model on a request of the web host
    ''' the test plays; returns its ID.
    ''' </summary>
    Private Function SaveReportAsTheBuilderDoes() As Integer
        Dim sMessage As String = ""
        ' The object is tied to connection 1 and named after the fixture's source database.
        Dim nObjectID As Integer = ah.InsertObject("Customers", "", "U", "", 1, Instance.SourceName, "", sMessage)
        Dim col As XmlElement = New XmlDocument().CreateElement("Column")
        col.SetAttribute("ObjectID", nObjectID.ToString)
        col.SetAttribute("ColumnName", "CompanyName")
        col.SetAttribute("DataType", "VarChar")
        Dim nColumnID As Integer = ah.InsertColumn(col, sMessage)
        ' The report model reads the request and the session, so a web request is simulated. The
        ' Finally block clears it again, so later tests run without a web host, as the fixture
        ' expects.
        myInstance.NewHttpContext()
        Try
            Dim ctx As New braviRen.DatabaseContext
            ctx.Init()
            Dim md As New braviRen.ngReportMetadata(ctx)
            md.DefaultDatabaseConnectionID = 1
            ' The default structure is loaded before content is added, and Save assigns the ID
            ' returned.
            md.LoadDefaultStructure("1")
            md.Name = "Customers"
            Assert.True(md.AddNewContent(braviRen.ahUtility.ContentType.CT_Table, sMessage), sMessage)
            md.AddObject(nObjectID.ToString)
            md.AddTableColumn(nObjectID & "." & nColumnID)
            md.Save(1, 1, myInstance.Folder, Nothing)
            Return md.ID
        Finally
            HttpContext.Current = Nothing
        End Try
    End Function

    <Fact>
    Public Sub SchedulerChecksAndThePasswordOfTheWindowsScheduler()
        Dim sMessage As String = ""
        ' The port was chosen free when the fixture was created, and the pass key is the one in
        ' the instance settings.
        Dim eleScheduler As XmlElement = myInstance.Settings().SelectSingleNode("//Connection[@ID='GarlanixSchedulerService']")
        Dim sPort As String = eleScheduler.GetAttribute("Port")
        Dim sPassKey As String = eleScheduler.GetAttribute("PassKey")
        ' Hosts the scheduler API through .NET Remoting on that port under the URI "rdScheduler",
        ' so the check reaches it at localhost.
        Dim channel As New TcpChannel(CInt(sPort))
        ChannelServices.RegisterChannel(channel, False)
        Dim server As New rdSchedulerApiServer.rdScheduler(sPassKey)
        RemotingServices.Marshal(server, "rdScheduler")
        Try
            Assert.True(ah.TestGarlanixScheduler("localhost", sPort, sPassKey, sMessage), sMessage)
            ' A wrong pass key is reported as a failed connection.
            Assert.False(ah.TestGarlanixScheduler("localhost", sPort, "wrong" & sPassKey, sMessage))
            Assert.StartsWith("Could not connect to the service.", sMessage)
        Finally
            ' Disconnecting and unregistering in Finally keeps the channel from staying registered
            ' in the process after a failed assertion.
            RemotingServices.Disconnect(server)
            ChannelServices.UnregisterChannel(channel)
        End Try

        Assert.True(ah.TestWindowsScheduler(Environment.UserName, "secret", sMessage), sMessage)
        ' An empty password is refused with a fixed message.
        Assert.False(ah.TestWindowsScheduler(Environment.UserName, "", sMessage))
        Assert.Equal("Scheduler Account and Password cannot be blank.", sMessage)
        Dim sEncrypted As String = ah.GetEncryptedWindowsSchedulerPassword("secret")
        Assert.NotEqual("secret", sEncrypted)
        ah.SetWindowsSchedulerPassword("secret")
        ' The stored setting is the encrypted form in square brackets, and braviRen's settings
        ' read it back as plain text.
        Assert.Equal("[" & sEncrypted & "]", myInstance.Settings().SelectSingleNode("//Setting/Constants/@SchedulerPassword").Value)
        Assert.Equal("secret", braviRen.ahUtility.NewSettings().SchedulerPassword)
    End Sub

End Class
