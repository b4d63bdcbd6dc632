Imports System.IO
Imports System.Xml
Imports braviRen

''' <summary>
''' Synchronization packages: an organization's user and report moved to another instance.
''' </summary>
Public Class SynchronizationTests

    <Fact>
    Public Sub PackageCarriesAnOrganizationsUserAndReportToAnotherInstance()
        ' The source instance: organization "Sales team" with user ann and her report.
        Dim source As New TestInstance()
        Dim ctx As DatabaseContext = source.Context()
        Dim md As New ahMetadata(ctx.MetadataConnection)
        Dim sMessage As String = ""
        ' The group becomes the organization the package is made for, and the report's owner
        ' group.
        Dim nGroup As Integer = md.InsertUserGroup("Sales team", "", "")
        Dim nUser As Integer = md.InsertUser(nGroup, "ann", "Ann", "Lee", "ann@example.com", "secret1", sMessage, False, False, True, False)
        Dim report As ngReportMetadata = ReportTests.CustomerTable(source, ctx)
        report.Save(nUser, nGroup, source.Path, Nothing)

        Dim selection As New XmlDocument
        ' Elements are chosen by their source IDs. The destination assigns new IDs, so the checks
        ' below find the user by login name.
        selection.LoadXml("<SynchronizationPackage><SelectedElements>" &
                          "<Element Type=""User""><User ElementID=""" & nUser & """ /></Element>" &
                          "<Element Type=""Report""><Report ElementID=""" & report.ID & """ /></Element>" &
                          "</SelectedElements></SynchronizationPackage>")
        Dim package As New ahSynchronizationPackage("1", nGroup.ToString)
        ' On failure it returns False with the reason in sMessage, which becomes the assertion
        ' message.
        Assert.True(package.GenerateSynchPackageXMLFromAPI(selection, sMessage), sMessage)
        Dim sPackageFile As String = source.FilePath("SalesTeam.xml")
        package.Save(sPackageFile)

        ' The destination instance has its own metadata database, without that organization.
        Dim destination As New TestInstance(True, MetadataDatabase.Name & "_dest")
        ' "Sales" is the description that TestInstance registers for source database 1. The result
        ' log is written as HTML here.
        Call New ahSynchronizationPackage().RunPackageFromCommandLine(sPackageFile, False, "Sales", False, True, "", False, "http://localhost/braviRen")

        Dim dest As New ahMetadata(destination.Context().MetadataConnection)
        Dim nDestUser As Integer = dest.GetUserID("ann")
        ' The user must exist in the destination under a new ID above 1.
        Assert.True(nDestUser > 1)
        Dim dtUser As DataTable = dest.GetUserInfo(nDestUser)
        Assert.Equal("Sales team", dest.GetGroupInfo(CInt(dtUser.Rows(0)("GroupID"))).Rows(0)("GroupName"))
        Dim dtReports As DataTable = dest.GetAdHocReports(False, False)
        ' Exactly one ad hoc report, owned by the new user, whose definition file carries the
        ' destination's report ID.
        Assert.Equal(1, dtReports.Rows.Count)
        Dim nDestReport As Integer = CInt(dtReports.Rows(0)("ReportID"))
        Assert.Equal(nDestUser, CInt(dtReports.Rows(0)("UserID")))
        Assert.True(File.Exists(destination.FilePath("_Definitions", "_Reports", "ahReport" & nDestReport & ".cyrefen")))
        ' The result log is named from the package file name plus _Results_ and a suffix, so a
        ' single match means one run.
        Dim logs As String() = Directory.GetFiles(destination.FilePath("Log"), "SalesTeam_Results_*.html")
        Assert.Single(logs)
        Dim sResults As String = File.ReadAllText(logs(0))
        Assert.Contains("<b>ann</b> - Action: <i>Insert</i> - Result: <i>Success</i>", sResults)
        Assert.Contains("<b>Sales team</b> - Action: <i>Insert</i>", sResults)
        Assert.True(Directory.Exists(destination.FilePath("Database")))
    End Sub

    <Fact>
    Public Sub PackageNamingAnUnknownConnectionOrMissingFileWritesAnErrorResult()
        Dim inst As New TestInstance(False)
        ' A missing package file writes a result file named after the missing file, holding the
        ' error text.
        Call New ahSynchronizationPackage().RunPackageFromCommandLine(inst.FilePath("missing.xml"), False, "Sales", False, False, "", False, "http://localhost")
        Dim results As String() = Directory.GetFiles(inst.FilePath("Log"), "missing_Results_*.xml")
        Assert.Single(results)
        Assert.Contains("Package file does not exists.", File.ReadAllText(results(0)))

        Dim sPackageFile As String = inst.FilePath("empty.xml")
        File.WriteAllText(sPackageFile, "<SynchronizationPackage />")
        ' The empty package passes the file check, then fails on the connection name: "Archive"
        ' matches no source database, and this instance registered none.
        Call New ahSynchronizationPackage().RunPackageFromCommandLine(sPackageFile, False, "Archive", False, True, "", False, "http://localhost")
        results = Directory.GetFiles(inst.FilePath("Log"), "empty_Results_*.xml")
        Assert.Contains("Database Connection was not found", File.ReadAllText(results(0)))
    End Sub

End Class
