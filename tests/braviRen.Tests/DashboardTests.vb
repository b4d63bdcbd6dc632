Imports System.Web
Imports System.Xml
Imports braviRen

''' <summary>
''' Dashboards: panels over saved reports, built into a definition and loaded back.
''' </summary>
Public Class DashboardTests

    ''' <summary>
    ''' Points the panel at a saved report both by ID and by the ahReport&lt;ID&gt; target, which is
    ''' the form the built definition's Target Report attribute is checked against.
    ''' </summary>
    Private Shared Function ReportPanel(ByVal sCaption As String, ByVal nReportID As Integer, ByVal nColumn As Integer) As ahPanel
        Dim p As New ahPanel With {.Caption = sCaption, .Description = "", .InitialColumn = nColumn}
        p.PanelContent.AttachedID = nReportID
        p.PanelContent.Target = "ahReport" & nReportID
        Return p
    End Function

    <Fact>
    Public Sub DashboardPanelsAreBuiltIntoADefinitionAndLoadedBack()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim report As ngReportMetadata = ReportTests.CustomerTable(inst, ctx)
        report.Save(1, 1, inst.Path, Nothing)
        Dim md As New ahMetadata(ctx.MetadataConnection)

        Dim dash As New ahDashboard(ctx)
        dash.LoadDefaultStructure(md)
        dash.Name = "Sales board"
        dash.AddPanel(ReportPanel("Customers", report.ID, 1))
        dash.AddPanel(ReportPanel("Customers again", report.ID, 2))
        dash.AddPanel(ReportPanel("Third", report.ID, 1))
        ' Removes the third panel, leaving two, and reorders the remaining panels before the
        ' build.
        dash.RemovePanel(3)
        dash.MovePanelUp(2)
        ' Build writes the ahReport<ID>.cyrefen definition, the DB_<ID>_Base.xml saved dashboard
        ' and the name in metadata, all of which are checked below.
        dash.Build(1, 1, inst.Path)
        Assert.True(dash.ID > 0)

        Dim definition As New XmlDocument
        definition.Load(inst.FilePath("_Definitions", "_Reports", "ahReport" & dash.ID & ".cyrefen"))
        Dim targets As XmlNodeList = definition.SelectNodes("//Dashboard2/Panel/PanelContent/IncludeFrame/Target")
        Assert.Equal(2, targets.Count)
        Assert.Equal("ahReport" & report.ID, CType(targets(0), XmlElement).GetAttribute("Report"))
        ' With panels in columns 1 and 2, the definition records two dashboard columns.
        Assert.Equal("2", CType(definition.SelectSingleNode("//Dashboard2"), XmlElement).GetAttribute("DashboardColumns"))
        Assert.True(IO.File.Exists(inst.FilePath("ahSavedDashboards", "DB_" & dash.ID & "_Base.xml")))
        Assert.Equal("Sales board", md.GetReportName(dash.ID.ToString))

        Dim loaded As New ahDashboard(ctx)
        loaded.Load(dash.ID, 1)
        ' GetPanel takes 1-based positions and returns Nothing past the last panel.
        Assert.Equal("Customers again", loaded.GetPanel(2).Caption)
        Assert.Equal("Customers", loaded.GetPanel(2 - 1).PanelContent.DisplayName)
        Assert.Null(loaded.GetPanel(3))
    End Sub

    <Fact>
    Public Sub DashboardWithoutPanelsOrNameIsRefused()
        Dim inst As New TestInstance(False)
        Dim ctx As DatabaseContext = inst.Context()
        Dim dash As New ahDashboard(ctx)
        dash.LoadDefaultStructure(New ahMetadata(ctx.MetadataConnection))
        ' Build checks the name before the panels. With neither it fails with message 4, and with
        ' a name but no panels it fails with message 1.
        Assert.Equal("4", Assert.Throws(Of InvalidOperationException)(Sub() dash.Build(1, 1, inst.Path)).Message)
        dash.Name = "Empty"
        Assert.Equal("1", Assert.Throws(Of InvalidOperationException)(Sub() dash.Build(1, 1, inst.Path)).Message)
        ' A first argument of 0 raises ArgumentOutOfRangeException instead of a numbered message.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() dash.Build(0, 1, inst.Path))
    End Sub

    <Fact>
    Public Sub DashboardPreviewIsWrittenForTheSession()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()
        Dim dash As New ahDashboard(ctx)
        dash.LoadDefaultStructure(New ahMetadata(ctx.MetadataConnection))
        dash.Name = "Preview"
        dash.AddPanel(ReportPanel("Any", 1, 1))
        ' The one-argument Build makes a preview for the session. Both files are named after the
        ' session ID, and the saved-dashboard file name ends with _1, matching the user ID set
        ' here.
        HttpContext.Current.Session("ahUserID") = 1
        dash.Build(inst.Path)
        Dim sID As String = HttpContext.Current.Session.SessionID
        Assert.True(IO.File.Exists(inst.FilePath("_Definitions", "_Reports", "ahPreviewDash" & sID & ".cyrefen")))
        Assert.True(IO.File.Exists(inst.FilePath("ahSavedDashboards", "DB_Preview_" & sID & "_1.xml")))
    End Sub

End Class
