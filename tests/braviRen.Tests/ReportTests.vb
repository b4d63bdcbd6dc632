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

End Class
