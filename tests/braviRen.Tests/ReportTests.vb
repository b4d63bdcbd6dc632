Imports System.Web
Imports System.Xml
Imports braviRen

''' <summary>
''' B6 report definition model, B7 report definition building.
''' </summary>
Public Class ReportTests

    ''' <summary>A new report with a table of customers, as the report builder makes it.</summary>
    Friend Shared Function CustomerTable(ByVal inst As TestInstance, ByVal ctx As DatabaseContext) As ngReportMetadata
        Dim md As New ngReportMetadata(ctx)
        md.DefaultDatabaseConnectionID = 1
        md.LoadDefaultStructure("1")
        md.Name = "Customers"
        Dim sError As String = ""
        Assert.True(md.AddNewContent(ahUtility.ContentType.CT_Table, sError), sError)
        md.AddObject(inst.CustomersID.ToString)
        md.AddTableColumn(inst.ColumnKey("Customers.CompanyName"))
        md.AddTableColumn(inst.ColumnKey("Customers.Country"))
        md.AddTableColumn(inst.ColumnKey("Customers.CreditLimit"))
        Return md
    End Function

    <Fact>
    Public Sub ReportIsSavedLoadedAndPreviewedFromTheSourceDatabase()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim md As ngReportMetadata = CustomerTable(inst, ctx)
        md.Save(1, 1, inst.Path, Nothing)
        Assert.True(md.ID > 0)
        Assert.True(IO.File.Exists(inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & ".cyrefen")))

        Dim loaded As New ngReportMetadata(ctx)
        Dim sLoad As String = loaded.Load(md.ID, 1, "1")
        Assert.True(sLoad = "", sLoad)
        Dim sError As String = ""
        Dim dt As DataTable = loaded.GetPreviewDataForAllSelectedObjects(New ahMetadata(ctx.MetadataConnection), loaded.GetDisplayColumns(), sError)
        Assert.Equal("", sError)
        Assert.Equal(4, dt.Rows.Count)
    End Sub

    <Fact>
    Public Sub BuilderWritesTheDefinitionWithTheDataLayerSql()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim md As ngReportMetadata = CustomerTable(inst, ctx)
        md.Save(1, 1, inst.Path, Nothing)

        Dim builder As New NewReportBuilder(True, md, ",")
        builder.Build(New ahMetadata(ctx.MetadataConnection), inst.Path, Nothing)

        Dim definition As New XmlDocument
        definition.Load(inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & ".cyrefen"))
        Dim layer As XmlElement = definition.SelectSingleNode("//DataTable/DataLayer")
        Assert.Equal("1", layer.GetAttribute("ConnectionID"))
        Assert.Contains("FROM `Customers`", layer.GetAttribute("Source"))
        Assert.Equal(3, definition.SelectNodes("//DataTable/DataTableColumn").Count)
        Assert.Null(definition.SelectSingleNode("//*[@ID='ahDataTableColumnPrototype']"))
        Assert.NotNull(definition.SelectSingleNode("/Report/AdhocMetadata"))
    End Sub

    <Fact>
    Public Sub DrillDownGroupingWritesASubReportForTheDetailLayer()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim md As ngReportMetadata = CustomerTable(inst, ctx)
        md.Save(1, 1, inst.Path, Nothing)
        ' The designer's grouping step: layer 1 groups the customers by country, with a count.
        Dim sFile As String = inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & ".cyrefen")
        Dim saved As New XmlDocument
        saved.Load(sFile)
        Dim country As String() = inst.ColumnKey("Customers.Country").Split("."c)
        Dim groupBy As XmlElement = saved.SelectSingleNode("//XGroupBy")
        groupBy.SetAttribute("GroupType", CInt(BaseReportContent.GroupType.GROUP_DRILLDOWN).ToString)
        groupBy.InnerXml = "<Layer><Column ColumnID=""" & country(1) & """ ObjectKey=""" & country(0) & """ />" &
                           "<AggregateColumns><Column ColumnID=""" & country(1) & """ ObjectKey=""" & country(0) & """ Aggregation=""Count"" /></AggregateColumns></Layer>"
        saved.Save(sFile)

        Dim grouped As New ngReportMetadata(ctx)
        Dim sLoad As String = grouped.Load(md.ID, 1, "1")
        Assert.True(sLoad = "", sLoad)
        Call New NewReportBuilder(False, grouped, ",").Build(New ahMetadata(ctx.MetadataConnection), inst.Path, Nothing)

        Dim main As New XmlDocument
        main.Load(sFile)
        Assert.Contains("GROUP BY", main.SelectSingleNode("//DataTable/DataLayer").Attributes("Source").Value)
        Dim target As XmlElement = main.SelectSingleNode("//Target[starts-with(@ID,'tgtGroup')]")
        Assert.Equal("ahReport" & md.ID & "_1sub", target.GetAttribute("Report"))
        Dim detail As New XmlDocument
        detail.Load(inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & "_1sub.cyrefen"))
        Assert.Contains("@Request.ahGroupByValue~", detail.SelectSingleNode("//DataTable/DataLayer").Attributes("Source").Value)
    End Sub

End Class
