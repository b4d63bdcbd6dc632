Imports System.Web
Imports System.Xml
Imports braviRen

''' <summary>
''' Report definition model, report definition building.
''' </summary>
Public Class ReportTests

    ''' <summary>A new report with a table of customers, as the report builder makes it.</summary>
    Friend Shared Function CustomerTable(ByVal inst As TestInstance, ByVal ctx As DatabaseContext) As ngReportMetadata
        ' Connection 1 is the default source connection, and the default structure is loaded for
        ' it. Later tests expect the built data layer to carry ConnectionID 1 because of this.
        Dim md As New ngReportMetadata(ctx)
        md.DefaultDatabaseConnectionID = 1
        md.LoadDefaultStructure("1")
        md.Name = "Customers"
        Dim sError As String = ""
        ' AddNewContent returns a Boolean and fills sError by reference, so on failure the assert
        ' shows the message.
        Assert.True(md.AddNewContent(ahUtility.ContentType.CT_Table, sError), sError)
        md.AddObject(inst.CustomersID.ToString)
        ' inst.ColumnKey returns "objectKey.columnID", the form the drill-down tests split on '.'.
        ' The three columns are added in order CompanyName (index 0), Country (1) and CreditLimit
        ' (2), and UpdateColumn later addresses them by that zero-based index.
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
        ' Save assigns a positive ID and writes the definition as ahReport<ID>.cyrefen under
        ' _Definitions/_Reports. For ID 7 that is ahReport7.cyrefen.
        md.Save(1, 1, inst.Path, Nothing)
        Assert.True(md.ID > 0)
        Assert.True(IO.File.Exists(inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & ".cyrefen")))

        Dim loaded As New ngReportMetadata(ctx)
        ' Load returns an empty string on success and a message otherwise. The message becomes the
        ' assert text.
        Dim sLoad As String = loaded.Load(md.ID, 1, "1")
        Assert.True(sLoad = "", sLoad)
        Dim sError As String = ""
        Dim dt As DataTable = loaded.GetPreviewDataForAllSelectedObjects(New ahMetadata(ctx.MetadataConnection), loaded.GetDisplayColumns(), sError)
        Assert.Equal("", sError)
        ' The source database is expected to hold four customers. The preview is not limited below
        ' that, so all four rows come back.
        Assert.Equal(4, dt.Rows.Count)
    End Sub

    <Fact>
    Public Sub BuilderWritesTheDefinitionWithTheDataLayerSql()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim md As ngReportMetadata = CustomerTable(inst, ctx)
        ' With the Excel export, a credit limit shown as a short time is one in Excel too.
        md.HasExcelLink = True
        ' Index 2 is CreditLimit, the third column added by CustomerTable. It gets the caption
        ' Limit, the Short Time format and right alignment.
        md.UpdateColumn(2, "", "Limit", "", "", "Short Time", "", "", "Right", 2)
        md.Save(1, 1, inst.Path, Nothing)

        Dim builder As New NewReportBuilder(True, md, ",")
        builder.Build(New ahMetadata(ctx.MetadataConnection), inst.Path, Nothing)

        Dim definition As New XmlDocument
        definition.Load(inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & ".cyrefen"))
        ' The Source attribute holds the SQL that the data layer runs. The backtick-quoted table
        ' name is MySQL quoting of the source table.
        Dim layer As XmlElement = definition.SelectSingleNode("//DataTable/DataLayer")
        Assert.Equal("1", layer.GetAttribute("ConnectionID"))
        Assert.Contains("FROM `Customers`", layer.GetAttribute("Source"))
        Assert.Equal(3, definition.SelectNodes("//DataTable/DataTableColumn").Count)
        ' The built definition keeps exactly the three chosen columns and none of the prototype
        ' column.
        Assert.Null(definition.SelectSingleNode("//*[@ID='ahDataTableColumnPrototype']"))
        Assert.NotNull(definition.SelectSingleNode("/Report/AdhocMetadata"))
        Dim excel As XmlElement = definition.SelectSingleNode("//DataTable/DataTableColumn/ExcelColumnFormat[@ExcelFormat]")
        ' The expected Excel format is the current culture's short time pattern, so the value
        ' varies by machine. Under en-US, for example, it is h:mm tt.
        Assert.Equal(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern, excel.GetAttribute("ExcelFormat"))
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
        ' country(0) is the object key and country(1) the column ID, taken from the
        ' "objectKey.columnID" key.
        Dim country As String() = inst.ColumnKey("Customers.Country").Split("."c)
        Dim groupBy As XmlElement = saved.SelectSingleNode("//XGroupBy")
        ' GroupType is stored as the integer value of the enum, not as its name.
        groupBy.SetAttribute("GroupType", CInt(BaseReportContent.GroupType.GROUP_DRILLDOWN).ToString)
        groupBy.InnerXml = "<Layer><Column ColumnID=""" & country(1) & """ ObjectKey=""" & country(0) & """ />" &
                           "<AggregateColumns><Column ColumnID=""" & country(1) & """ ObjectKey=""" & country(0) & """ Aggregation=""Count"" /></AggregateColumns></Layer>"
        ' Every column is 120 pixels wide.
        For Each col As XmlElement In saved.SelectNodes("//Content/DataTable/Column")
            ' Together the three columns are 3 × 120 = 360 pixels wide. The assertion below still
            ' expects the grouped table to be set to 100%.
            col.SetAttribute("Width", "120")
            col.SetAttribute("Scale", "px")
        Next
        saved.Save(sFile)

        Dim grouped As New ngReportMetadata(ctx)
        Dim sLoad As String = grouped.Load(md.ID, 1, "1")
        Assert.True(sLoad = "", sLoad)
        ' Build overwrites the same ahReport<ID>.cyrefen file that was just loaded. The file is
        ' then read back as the main report.
        Call New NewReportBuilder(False, grouped, ",").Build(New ahMetadata(ctx.MetadataConnection), inst.Path, Nothing)

        Dim main As New XmlDocument
        main.Load(sFile)
        Assert.Contains("GROUP BY", main.SelectSingleNode("//DataTable/DataLayer").Attributes("Source").Value)
        ' The grouped table takes the full width.
        Dim table As XmlElement = main.SelectSingleNode("//DataTable[DataLayer]")
        ' The width value and its scale are stored as separate attributes, so they are joined
        ' before the comparison: "100" and "%" give "100%".
        Assert.Equal("100%", table.GetAttribute("Width") & table.GetAttribute("WidthScale"))
        Dim target As XmlElement = main.SelectSingleNode("//Target[starts-with(@ID,'tgtGroup')]")
        ' The drill-down target names the detail report by the main report's name plus _1sub. For
        ' ID 7 that is ahReport7_1sub, which the next lines load from its own file.
        Assert.Equal("ahReport" & md.ID & "_1sub", target.GetAttribute("Report"))
        Dim detail As New XmlDocument
        detail.Load(inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & "_1sub.cyrefen"))
        ' The detail layer's SQL carries the request token ahGroupByValue, so the detail report
        ' takes the chosen group's value from the request.
        Assert.Contains("@Request.ahGroupByValue~", detail.SelectSingleNode("//DataTable/DataLayer").Attributes("Source").Value)
    End Sub

    <Fact>
    Public Sub DrillDownGroupingWithoutLayersWritesAFlatTable()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim md As ngReportMetadata = CustomerTable(inst, ctx)
        md.Save(1, 1, inst.Path, Nothing)
        ' Drill-down is chosen in the grouping step, but no grouping column.
        Dim sFile As String = inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & ".cyrefen")
        Dim saved As New XmlDocument
        saved.Load(sFile)
        ' Only the GroupType changes. XGroupBy keeps whatever children Save wrote, and it gets no
        ' Layer.
        CType(saved.SelectSingleNode("//XGroupBy"), XmlElement).SetAttribute("GroupType", CInt(BaseReportContent.GroupType.GROUP_DRILLDOWN).ToString)
        saved.Save(sFile)

        Dim grouped As New ngReportMetadata(ctx)
        Dim sLoad As String = grouped.Load(md.ID, 1, "1")
        Assert.True(sLoad = "", sLoad)
        Call New NewReportBuilder(False, grouped, ",").Build(New ahMetadata(ctx.MetadataConnection), inst.Path, Nothing)

        Dim main As New XmlDocument
        main.Load(sFile)
        Assert.DoesNotContain("GROUP BY", main.SelectSingleNode("//DataTable/DataLayer").Attributes("Source").Value)
        Assert.Equal(3, main.SelectNodes("//DataTable/DataTableColumn").Count)
        ' Without a grouping layer the builder writes no GROUP BY and no _1sub detail file, and
        ' the table keeps its three columns.
        Assert.False(IO.File.Exists(inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & "_1sub.cyrefen")))
    End Sub

    <Fact>
    Public Sub ReportWithColumnsGoneFromTheStructureStillLoads()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim md As ngReportMetadata = CustomerTable(inst, ctx)
        md.Save(1, 1, inst.Path, Nothing)
        ' Layer 1 groups by country and by a column since removed from the metadata, a fixed
        ' filter with a bit value is on another removed column, and so is a sort.
        Dim sFile As String = inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & ".cyrefen")
        Dim saved As New XmlDocument
        saved.Load(sFile)
        Dim country As String() = inst.ColumnKey("Customers.Country").Split("."c)
        Dim groupBy As XmlElement = saved.SelectSingleNode("//XGroupBy")
        groupBy.SetAttribute("GroupType", CInt(BaseReportContent.GroupType.GROUP_DRILLDOWN).ToString)
        ' ColumnIDs 999999, 999998 and 987654 are expected to exist in no object of the metadata.
        ' The group layer, the sort and the filter each point at one of them.
        groupBy.InnerXml = "<Layer><Column ColumnID=""" & country(1) & """ ObjectKey=""" & country(0) & """ />" &
                           "<Column ColumnID=""999999"" ObjectKey=""" & country(0) & """ /></Layer>"
        saved.SelectSingleNode("//DataStructure/Parameter").InnerXml =
            "<Column ParamType=""0"" ID=""1"" ColumnID=""987654"" ObjectKey=""" & inst.CustomersID & """ Operator=""Equal to"" ControlType=""tb"" " &
            "Ask=""False"" Caption="""" BitCmd=""And"" ParamDisplayMode=""1"" Level=""0""><Value Value=""1"" ValueType=""" & CInt(E_ValueType.EVT_Bit) & """ /></Column>"
        saved.SelectSingleNode("//DataStructure/OrderBy").InnerXml = "<Column ColumnID=""999998"" ObjectKey=""" & country(0) & """ Direction=""Ascending"" />"
        saved.Save(sFile)

        Dim sLoad As String = New ngReportMetadata(ctx).Load(md.ID, 1, "1")
        ' Load is expected to return an empty string even with all three unknown columns present.
        Assert.True(sLoad = "", sLoad)
        ' Without the filter, the report saves again.
        saved.SelectSingleNode("//DataStructure/Parameter").InnerXml = ""
        saved.Save(sFile)
        Dim loaded As New ngReportMetadata(ctx)
        loaded.Load(md.ID, 1, "1")
        ' This test's only check on the second round is that Save completes without an exception.
        loaded.Save(1, 1, inst.Path, Nothing)
    End Sub

    <Fact>
    Public Sub CrosstabWithTwoLabelColumnsWritesARollupLayer()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim md As ngReportMetadata = CustomerTable(inst, ctx)
        ' CustomerID is added before Save, so that it is part of the saved structure when the
        ' crosstab below names it as a second label column.
        md.AddTableColumn(inst.ColumnKey("Customers.CustomerID"))
        md.Save(1, 1, inst.Path, Nothing)
        ' The designer's crosstab: credit limits by country, rows by company, then by customer.
        Dim sFile As String = inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & ".cyrefen")
        Dim saved As New XmlDocument
        saved.Load(sFile)
        Dim content As XmlElement = saved.SelectSingleNode("//Contents/Content")
        content.SetAttribute("ContentID", CInt(ahUtility.ContentType.CT_Crosstab).ToString)
        content.SetAttribute("ContentName", "Crosstab")
        Dim sObject As String = inst.CustomersID.ToString
        ' inst.ColumnIDs gives the bare column ID, unlike ColumnKey. All four crosstab columns use
        ' the customers object as their key.
        content.InnerXml = "<Data DataStructureID=""1"" />" &
            "<Crosstab Caption="""" CrosstabColumnID=""" & inst.ColumnIDs("Customers.Country") & """ CrosstabObjectKey=""" & sObject & """ CrosstabColumnHeader="""">" &
            "<LabelColumn LabelColumnID=""" & inst.ColumnIDs("Customers.CompanyName") & """ LabelObjectKey=""" & sObject & """ IsLinked=""False"" />" &
            "<LabelColumn LabelColumnID=""" & inst.ColumnIDs("Customers.CustomerID") & """ LabelObjectKey=""" & sObject & """ IsLinked=""False"" />" &
            "<ValueColumn ValueColumnID=""" & inst.ColumnIDs("Customers.CreditLimit") & """ ValueObjectKey=""" & sObject & """ ValueFunction=""Sum"" " &
            "IncludeSummaryRow=""False"" IncludeSummaryColumn=""False"" /></Crosstab>"
        saved.Save(sFile)

        Dim crosstab As New ngReportMetadata(ctx)
        Dim sLoad As String = crosstab.Load(md.ID, 1, "1")
        Assert.True(sLoad = "", sLoad)
        Call New NewReportBuilder(False, crosstab, ",").Build(New ahMetadata(ctx.MetadataConnection), inst.Path, Nothing)

        Dim main As New XmlDocument
        main.Load(sFile)
        Dim filter As XmlElement = main.SelectSingleNode("//CrosstabTable/DataLayer/CrosstabFilter")
        Assert.Equal("Sum", filter.GetAttribute("CrosstabValueFunction"))
        Assert.NotEqual("", filter.GetAttribute("CrosstabColumn"))
        ' With two label columns the builder is expected to write a _1sub report next to the main
        ' one. It also writes a CrosstabFilter with the Sum function and a non-empty crosstab
        ' column.
        Assert.True(IO.File.Exists(inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & "_1sub.cyrefen")))
    End Sub

    <Fact>
    Public Sub BarChartGroupsItsDataLayerByTheLabelColumn()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim md As ngReportMetadata = CustomerTable(inst, ctx)
        md.Save(1, 1, inst.Path, Nothing)
        ' The designer's chart: the sum of credit limits by country as bars.
        Dim sFile As String = inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & ".cyrefen")
        Dim saved As New XmlDocument
        saved.Load(sFile)
        Dim content As XmlElement = saved.SelectSingleNode("//Contents/Content")
        content.SetAttribute("ContentID", CInt(ahUtility.ContentType.CT_Chart).ToString)
        content.SetAttribute("ContentName", "Chart")
        ' The chart type 200 is written both on the Content element and as ahChartType on the
        ' Chart element.
        content.SetAttribute("ChartType", "200")
        Dim sObject As String = inst.CustomersID.ToString
        content.InnerXml = "<Data DataStructureID=""1"" />" &
            "<Chart ID=""1"" Type=""Bar"" Is3D=""False"" UseCrosstab=""False"" UseRelevance=""False"" ShowChartValues=""False"" LabelColumnID=""" & inst.ColumnIDs("Customers.Country") & """ LabelObjectKey=""" & sObject & """ " &
            "DataColumnID=""" & inst.ColumnIDs("Customers.CreditLimit") & """ DataObjectKey=""" & sObject & """ AggregateFunction=""Sum"" ahChartType=""200"" />"
        saved.Save(sFile)

        Dim chart As New ngReportMetadata(ctx)
        Dim sLoad As String = chart.Load(md.ID, 1, "1")
        Assert.True(sLoad = "", sLoad)
        Call New NewReportBuilder(False, chart, ",").Build(New ahMetadata(ctx.MetadataConnection), inst.Path, Nothing)

        Dim main As New XmlDocument
        main.Load(sFile)
        ' The instance shows charts as chart canvases (the session flag NewSettings sets).
        Dim chartElement As XmlElement = main.SelectSingleNode("//Division[@ID='DataSection']/ChartCanvas")
        Assert.Equal("Bar", chartElement.GetAttribute("XYChartType"))
        Dim group As XmlElement = chartElement.SelectSingleNode("DataLayer[@ID='ahDataLayer']/GroupFilter")
        ' The data layer groups by the same column that the chart uses for its labels, and it sums
        ' the data column in a GroupAggregateColumn.
        Assert.Equal(chartElement.GetAttribute("ChartLabelColumn"), group.GetAttribute("GroupColumn"))
        Assert.Equal("Sum", CType(group.SelectSingleNode("GroupAggregateColumn"), XmlElement).GetAttribute("AggregateFunction"))
        ' UseCrosstab is False, so no CrosstabFilter is expected in the chart's data layers.
        Assert.Null(chartElement.SelectSingleNode("DataLayer/CrosstabFilter"))
    End Sub

    <Fact>
    Public Sub DeprecatedBarChartContentStaysABarChart()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim md As ngReportMetadata = CustomerTable(inst, ctx)
        md.Save(1, 1, inst.Path, Nothing)
        ' A chart saved under the old bar chart content ID, which carries no chart type.
        Dim sFile As String = inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & ".cyrefen")
        Dim saved As New XmlDocument
        saved.Load(sFile)
        Dim content As XmlElement = saved.SelectSingleNode("//Contents/Content")
        content.SetAttribute("ContentID", CInt(ahUtility.ContentType.CT_BarChart_Deprecated).ToString)
        content.SetAttribute("ContentName", "Chart")
        Dim sObject As String = inst.CustomersID.ToString
        ' The Chart element carries neither a Type nor an ahChartType, and the Content has no
        ' ChartType. The deprecated content ID alone must still lead to a Bar chart.
        content.InnerXml = "<Data DataStructureID=""1"" />" &
            "<Chart ID=""1"" Is3D=""False"" UseCrosstab=""False"" UseRelevance=""False"" ShowChartValues=""False"" LabelColumnID=""" & inst.ColumnIDs("Customers.Country") & """ LabelObjectKey=""" & sObject & """ " &
            "DataColumnID=""" & inst.ColumnIDs("Customers.CreditLimit") & """ DataObjectKey=""" & sObject & """ AggregateFunction=""Sum"" />"
        saved.Save(sFile)

        Dim chart As New ngReportMetadata(ctx)
        Dim sLoad As String = chart.Load(md.ID, 1, "1")
        Assert.True(sLoad = "", sLoad)
        Call New NewReportBuilder(False, chart, ",").Build(New ahMetadata(ctx.MetadataConnection), inst.Path, Nothing)
        Dim main As New XmlDocument
        main.Load(sFile)
        Assert.Equal("Bar", CType(main.SelectSingleNode("//Division[@ID='DataSection']/ChartCanvas"), XmlElement).GetAttribute("XYChartType"))
    End Sub

    <Fact>
    Public Sub PreviewsAreWrittenForTheSessionWithThePreviewRowLimit()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim md As ngReportMetadata = CustomerTable(inst, ctx)
        Dim dbInfo As New ahMetadata(ctx.MetadataConnection)
        Dim sSession As String = HttpContext.Current.Session.SessionID

        ' The fourth argument True makes a preview build. It writes ahPreview<SessionID>.cyrefen
        ' for the current session instead of the report file, which is why the report is never
        ' saved first.
        Call New NewReportBuilder(True, md, ",").Build(dbInfo, inst.Path, Nothing, True)
        Dim preview As New XmlDocument
        preview.Load(inst.FilePath("_Definitions", "_Reports", "ahPreview" & sSession & ".cyrefen"))
        Assert.NotNull(preview.SelectSingleNode("//Label[@ID='ahlblPreview']"))
        ' The preview SQL is expected to end in the exact text " LIMIT 100 ", including the spaces
        ' on both sides.
        Assert.EndsWith(" LIMIT 100 ", CType(preview.SelectSingleNode("//DataTable/DataLayer"), XmlElement).GetAttribute("Source"))

        ' BuildPart writes a second preview file named with the session ID, then _DS, then the
        ' active item ID.
        Call New NewReportBuilder(True, md, ",").BuildPart(dbInfo, inst.Path, True)
        Dim data As New XmlDocument
        data.Load(inst.FilePath("_Definitions", "_Reports", "ahPreview" & sSession & "_DS" & md.ActiveItemID & ".cyrefen"))
        ' The prototype column is left out by the XPath, and four other columns are expected in
        ' the part file.
        Assert.Equal(4, data.SelectNodes("//DataTable/DataTableColumn[@ID!='ahDataTableColumnPrototype']").Count)
        Assert.EndsWith(" LIMIT 100 ", CType(data.SelectSingleNode("//DataTable/DataLayer"), XmlElement).GetAttribute("Source"))
        ' A second BuildPart for the same session and item, with the file already present, is
        ' expected to return True.
        Assert.True(New NewReportBuilder(True, md, ",").BuildPart(dbInfo, inst.Path, True))
    End Sub

    <Fact>
    Public Sub AskedParameterBecomesARequestTokenAndAnInputOfTheReport()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim md As ngReportMetadata = CustomerTable(inst, ctx)
        md.Save(1, 1, inst.Path, Nothing)
        ' The designer's filter step: the country is asked, Canada by default.
        Dim sFile As String = inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & ".cyrefen")
        Dim saved As New XmlDocument
        saved.Load(sFile)
        Dim country As String() = inst.ColumnKey("Customers.Country").Split("."c)
        ' The asked country filter has Canada as its default value and Country as its caption.
        saved.SelectSingleNode("//DataStructure/Parameter").InnerXml =
            "<Column ParamType=""0"" ID=""1"" ColumnID=""" & country(1) & """ ObjectKey=""" & country(0) & """ Operator=""Equal to"" ControlType=""tb"" " &
            "Ask=""True"" Caption=""Country"" BitCmd=""And"" ParamDisplayMode=""1"" Level=""0""><Value Value=""Canada"" ValueType=""0"" /></Column>"
        saved.Save(sFile)

        Dim asked As New ngReportMetadata(ctx)
        Dim sLoad As String = asked.Load(md.ID, 1, "1")
        Assert.True(sLoad = "", sLoad)
        Call New NewReportBuilder(False, asked, ",").Build(New ahMetadata(ctx.MetadataConnection), inst.Path, Nothing)

        Dim built As New XmlDocument
        built.Load(sFile)
        Dim sSource As String = CType(built.SelectSingleNode("//DataTable/DataLayer"), XmlElement).GetAttribute("Source")
        ' The asked value reaches the SQL as an @Request. token, not as the literal Canada.
        Assert.Contains("@Request.", sSource)
        Assert.NotNull(built.SelectSingleNode("/Report/Body/Division[@ID='ParameterSection']/Division[@ID='Parameters']/*"))
        ' The Report division is shown only when the request value FirstTime is "False".
        Assert.Equal("""@Request.FirstTime~"" = ""False""", CType(built.SelectSingleNode("/Report/Body/Division[@ID='Report']"), XmlElement).GetAttribute("Condition"))
        Assert.NotNull(built.SelectSingleNode("//DefaultRequestParams"))
    End Sub

    <Fact>
    Public Sub AskedParameterAfterAHiddenFixedFilterHasNoLeadingOperator()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim md As ngReportMetadata = CustomerTable(inst, ctx)
        md.Save(1, 1, inst.Path, Nothing)
        ' A fixed filter on the company, not shown, then the asked country joined by Or.
        Dim sFile As String = inst.FilePath("_Definitions", "_Reports", "ahReport" & md.ID & ".cyrefen")
        Dim saved As New XmlDocument
        saved.Load(sFile)
        Dim sObject As String = inst.CustomersID.ToString
        ' The first filter is fixed and not asked, joined with And. The second is asked and joined
        ' with Or.
        saved.SelectSingleNode("//DataStructure/Parameter").InnerXml =
            "<Column ParamType=""0"" ID=""1"" ColumnID=""" & inst.ColumnIDs("Customers.CompanyName") & """ ObjectKey=""" & sObject & """ Operator=""Equal to"" ControlType=""tb"" " &
            "Ask=""False"" Caption="""" BitCmd=""And"" ParamDisplayMode=""1"" Level=""0""><Value Value=""X"" ValueType=""0"" /></Column>" &
            "<Column ParamType=""0"" ID=""2"" ColumnID=""" & inst.ColumnIDs("Customers.Country") & """ ObjectKey=""" & sObject & """ Operator=""Equal to"" ControlType=""tb"" " &
            "Ask=""True"" Caption=""Country"" BitCmd=""Or"" ParamDisplayMode=""1"" Level=""0""><Value Value=""Canada"" ValueType=""0"" /></Column>"
        saved.Save(sFile)

        Dim asked As New ngReportMetadata(ctx)
        Dim sLoad As String = asked.Load(md.ID, 1, "1")
        Assert.True(sLoad = "", sLoad)
        Call New NewReportBuilder(False, asked, ",").Build(New ahMetadata(ctx.MetadataConnection), inst.Path, Nothing)

        Dim built As New XmlDocument
        built.Load(sFile)
        Dim caption As XmlElement = built.SelectSingleNode("//Division[@ID='Parameters']//Label[@Class='paramCaption']")
        ' The first caption shown in the Parameters division must be just Country, once trimmed of
        ' spaces, with no And or Or before it.
        Assert.Equal("Country", caption.GetAttribute("Caption").Trim())
    End Sub

End Class
