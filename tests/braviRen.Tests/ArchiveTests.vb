Imports System.IO
Imports braviRen

''' <summary>
''' Managed reports and report archives.
''' </summary>
Public Class ArchiveTests

    <Fact>
    Public Sub ManagedReportListsTheSessionParametersOfItsDefinition()
        Dim inst As New TestInstance(False)
        Dim ctx As DatabaseContext = inst.Context()
        File.WriteAllText(inst.FilePath("_Definitions", "_Reports", "SalesSummary.cyrefen"),
                          "<Report ID=""SalesSummary""><Body><Label Caption=""@Session.Region~ sales for @Session.ahUserName~"" /></Body></Report>")
        Dim md As New ahMetadata(ctx.MetadataConnection)
        ' Only the physical name SalesSummary ties this metadata row to the definition file
        ' written above.
        Dim nID As Integer = md.InsertReport(1, 0, CInt(FileManager.FolderType.FT_Shared), 1, "1", "SalesSummary", 0, "", 0)

        Dim managed As New ManagedReport(ctx)
        managed.Load(nID)
        Assert.Equal("SalesSummary", managed.PhysicalName)
        ' The caption holds two @Session.…~ tokens, Region and ahUserName, which gives two session
        ' parameters.
        Assert.Equal(2, managed.SessionParameters.Count)
        ' An ID of 0 is rejected instead of loading nothing.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() managed.Load(0))
    End Sub

    <Fact>
    Public Sub ArchivesOfAReportAreListedAndDeleted()
        Dim inst As New TestInstance()
        Dim sArchive As String = inst.FilePath("Archive")
        ' The archive path is stored as constant 1 before the HTTP context and the database
        ' context are built.
        Call New ahSettings().SetConstant("ArchivePhysicalPath", sArchive, 1)
        inst.NewHttpContext()
        Dim ctx As DatabaseContext = inst.Context()
        Dim report As ngReportMetadata = ReportTests.CustomerTable(inst, ctx)
        report.Save(1, 1, inst.Path, Nothing)
        ' Two runs archived by the Admin (user 1), one archive of a report that no longer exists.
        Dim sRun1 As String = Guid.NewGuid().ToString & "_1"
        Dim sRun2 As String = Guid.NewGuid().ToString & "_1"
        For Each sRun As String In {sRun1, sRun2}
            Directory.CreateDirectory(Path.Combine(sArchive, "ahReport" & report.ID, sRun))
            ' The HTML file is named after the first 36 characters of the run, which is the GUID
            ' without its _1 suffix.
            File.WriteAllText(Path.Combine(sArchive, "ahReport" & report.ID, sRun, sRun.Substring(0, 36) & ".html"), "<html/>")
        Next
        Directory.CreateDirectory(Path.Combine(sArchive, "ahReport999", Guid.NewGuid().ToString))

        Dim archive As New ahArchive(ctx)
        ' The Archives table has one row for the existing report with its run count of two, while
        ' the ahReport999 folder lands in OrphanedArchives.
        Dim all As DataSet = archive.GetArchivedReportsInDB(0)
        Assert.Equal(1, all.Tables("Archives").Rows.Count)
        Assert.Equal("Customers", all.Tables("Archives").Rows(0)("ReportName"))
        Assert.Equal(2, CInt(all.Tables("Archives").Rows(0)("ArchiveCount")))
        Assert.Equal(1, all.Tables("OrphanedArchives").Rows.Count)

        ' The second argument matches the user suffix of the run folders: 2 finds no runs and 1
        ' finds both.
        Dim runs As DataTable = archive.GetArchivedReports(report.ID.ToString, 2, False, False)
        Assert.Equal(0, runs.Rows.Count)
        runs = archive.GetArchivedReports(report.ID.ToString, 1, False, False)
        Assert.Equal(2, runs.Rows.Count)
        Assert.Equal("Admin", runs.Rows(0)("UserName"))

        ' Deleting one run leaves the report archived. Deleting the last run also removes the
        ' report's archive folder.
        archive.DeleteArchive(report.ID.ToString, sRun1)
        Assert.True(archive.IsArchived(report.ID.ToString, 1, False))
        archive.DeleteArchive(report.ID.ToString, sRun2)
        Assert.False(archive.IsArchived(report.ID.ToString, 1, False))
        Assert.False(Directory.Exists(Path.Combine(sArchive, "ahReport" & report.ID)))
    End Sub

End Class
