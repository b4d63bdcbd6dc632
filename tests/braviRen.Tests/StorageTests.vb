Imports System.IO
Imports System.Xml
Imports braviRen

''' <summary>
''' File and definition storage: report definitions in the instance folder, and in a table of
''' a database when the settings name an external definition store.
''' </summary>
Public Class StorageTests

    ''' <summary>
    ''' A minimal definition whose root ID attribute lets a test tell which document it read back.
    ''' </summary>
    Private Shared Function Definition(ByVal sID As String) As XmlDocument
        Dim xml As New XmlDocument
        xml.LoadXml("<Report ID=""" & sID & """><Body /></Report>")
        Return xml
    End Function

    <Fact>
    Public Sub DefinitionsAreSavedCopiedListedAndDeletedWithBackup()
        Dim inst As New TestInstance(False)
        ' With Nothing as the external store, definitions are files under the instance's reports
        ' folder.
        Dim dm As New DefinitionManager(inst.Path, Nothing)
        ' The _1sub name is what DeleteSubReports removes when given the parent name ahReport7.
        dm.SaveXML(FileManager.REPORT_FOLDER, "ahReport7", Definition("7"))
        dm.SaveXML(FileManager.REPORT_FOLDER, "ahReport7_1sub", Definition("7_1sub"))
        dm.SaveXML(FileManager.REPORT_FOLDER, "Sales report", Definition("Sales report"))

        Assert.True(dm.FileExists(FileManager.REPORT_FOLDER, "ahReport7", ".cyrefen"))
        Assert.Equal("7", dm.GetXML(FileManager.REPORT_FOLDER, "ahReport7").DocumentElement.GetAttribute("ID"))
        ' The first free copy name is "Copy of ...". Once that file exists, the next one is "Copy
        ' (2) of ...".
        Assert.Equal("Copy of Sales report", dm.GetValidFilename("Sales report", 50))
        dm.CopyInfoReport("Sales report", "Copy of Sales report")
        Assert.Equal("Copy (2) of Sales report", dm.GetValidFilename("Sales report", 50))
        ' Rows.Find needs a primary key, and here it matches the name without the .cyrefen
        ' extension.
        Dim all As DataTable = CType(dm.GetAllReportDefinitions(), DataTable)
        Assert.NotNull(all.Rows.Find("ahReport7"))
        ' The static listing reads a folder path directly. Each row is named by file name with
        ' extension and carries the full path.
        Dim listed As DataRow = FileManager.GetAvailableReportDefinitions(inst.FilePath("_Definitions", "_Reports")).Select("Name = 'Sales report.cyrefen'").Single()
        Assert.Equal(inst.FilePath("_Definitions", "_Reports", "Sales report.cyrefen"), listed("FullPath"))

        ' Both deletions leave copies in _Backup inside the reports folder, as the File.Exists
        ' checks below expect.
        dm.DeleteSubReports("ahReport7", "")
        Assert.False(dm.FileExists(FileManager.REPORT_FOLDER, "ahReport7_1sub", ".cyrefen"))
        dm.DeleteReports("ahReport7", "")
        Assert.False(dm.FileExists(FileManager.REPORT_FOLDER, "ahReport7", ".cyrefen"))
        Dim sBackup As String = inst.FilePath("_Definitions", "_Reports", "_Backup")
        Assert.True(File.Exists(Path.Combine(sBackup, "ahReport7.cyrefen")))
        Assert.True(File.Exists(Path.Combine(sBackup, "ahReport7_1sub.cyrefen")))

        Dim fm As New FileManager
        ' The folder constants joined with a file name are resolved against the instance path
        ' given last.
        fm.MoveFile(FileManager.REPORT_FOLDER & "Sales report.cyrefen", FileManager.MOBILE_REPORT_FOLDER & "Sales report.cyrefen", inst.Path)
        Assert.True(File.Exists(inst.FilePath("_Definitions", "_MobileReports", "Sales report.cyrefen")))
        ' Copies every .cyrefen file of the mobile folder into Exported. The source root and the
        ' target root are both the instance here.
        fm.Copy(FileManager.MOBILE_REPORT_FOLDER, "*.cyrefen", FileManager.SLASH & "Exported" & FileManager.SLASH, inst.Path, inst.Path)
        Assert.True(File.Exists(inst.FilePath("Exported", "Sales report.cyrefen")))
        ' A missing definition raises FileNotFoundException rather than returning Nothing.
        Assert.Throws(Of FileNotFoundException)(Sub() fm.GetXML(FileManager.REPORT_FOLDER & "ahReport99.cyrefen", inst.Path))

        ' A backup restore brings both folders of the backup into the instance.
        Dim sRestored As String = inst.FilePath("Restored")
        ' A file in _SupportFiles gives the restore a second folder to carry over. An empty result
        ' string means no error.
        Directory.CreateDirectory(inst.FilePath("_SupportFiles"))
        File.WriteAllText(inst.FilePath("_SupportFiles", "style.css"), "")
        Assert.Equal("", FileManager.ImportInfoReportFiles(inst.Path & FileManager.SLASH, sRestored & FileManager.SLASH))
        Assert.True(File.Exists(Path.Combine(sRestored, "_Definitions", "_Reports", "Copy of Sales report.cyrefen")))
        Assert.True(File.Exists(Path.Combine(sRestored, "_SupportFiles", "style.css")))
    End Sub

    <Fact>
    Public Sub ExternalDefinitionStoreKeepsTheReportsBuiltDefinition()
        ' The default registers the source tables, which the report built below needs.
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        MetadataDatabase.Execute(ctx.MetadataConnection, "CREATE TABLE ReportDefinitions (ReportID VARCHAR(100) NOT NULL PRIMARY KEY, ReportDef LONGTEXT)")
        Dim xml As New XmlDocument
        xml.Load(inst.SettingsFile)
        Dim defs As XmlElement = xml.CreateElement("ExternalDefs")
        ' Each statement takes @ReportID and @ReportDef. The pattern delete uses LIKE with % as
        ' its wildcard, which deleting sub-reports by parent name relies on.
        defs.InnerXml = "<DataLayer ConnectionID=""ahMetadata"" />" &
            "<SelectProcedure Source=""SELECT ReportDef FROM ReportDefinitions WHERE ReportID = @ReportID"" />" &
            "<InsertProcedure Source=""INSERT INTO ReportDefinitions (ReportID, ReportDef) VALUES (@ReportID, @ReportDef)"" />" &
            "<UpdateProcedure Source=""UPDATE ReportDefinitions SET ReportDef = @ReportDef WHERE ReportID = @ReportID"" />" &
            "<DeleteProcedure Source=""DELETE FROM ReportDefinitions WHERE ReportID = @ReportID"" />" &
            "<DeletePatternProcedure Source=""DELETE FROM ReportDefinitions WHERE ReportID LIKE @ReportID"" Wildcard=""%"" />" &
            "<DefinitionSchema TableName=""ReportDefinitions"" ReportIDColumnName=""ReportID"" ReportDefColumnName=""ReportDef"" />"
        xml.DocumentElement.AppendChild(defs)
        xml.Save(inst.SettingsFile)
        ' ahSettings below is created in a new request, after the settings file gained the
        ' ExternalDefs section.
        inst.NewHttpContext()
        Dim extDef As ExternalDefinition = New ahSettings().ExtDef
        Assert.NotNull(extDef)

        Dim report As ngReportMetadata = ReportTests.CustomerTable(inst, ctx)
        ' Save and Build both receive the store, so the built definition goes to the table, not to
        ' the reports folder.
        report.Save(1, 1, inst.Path, extDef)
        Call New NewReportBuilder(True, report, ",").Build(New ahMetadata(ctx.MetadataConnection), inst.Path, extDef)
        Assert.False(File.Exists(inst.FilePath("_Definitions", "_Reports", "ahReport" & report.ID & ".cyrefen")))

        Dim dm As New DefinitionManager(inst.Path, extDef)
        Dim built As XmlDocument = dm.GetXML(FileManager.REPORT_FOLDER, "ahReport" & report.ID)
        Assert.Contains("FROM `Customers`", CType(built.SelectSingleNode("//DataTable/DataLayer"), XmlElement).GetAttribute("Source"))
        dm.SaveXML(FileManager.REPORT_FOLDER, "ahReport" & report.ID & "_1sub", Definition("sub"))
        Dim stored As DataTable = CType(dm.GetAllReportDefinitions(), DataTable)
        ' The sub-report just saved is not listed, so the one row is the main report.
        Assert.Equal("ahReport" & report.ID, Assert.Single(stored.Rows.Cast(Of DataRow)())("ReportID"))
        dm.DeleteSubReports("ahReport" & report.ID, "")
        ' With a store, the folder is passed empty and existence is checked against the table.
        Assert.False(dm.FileExists("", "ahReport" & report.ID & "_1sub", ".cyrefen"))
        dm.DeleteReports("ahReport" & report.ID, "")
        Assert.False(dm.FileExists("", "ahReport" & report.ID, ".cyrefen"))
    End Sub

End Class
