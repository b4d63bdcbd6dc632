''' <summary>
''' Typed data set over App_Data/DashboardConfig.xml: the contents the dashboard wizard offers
''' and the wizard tabs of each content with the control each tab shows. Same tables as
''' ReportConfig; its chart type tables stay empty.
''' </summary>
Public Class DashboardConfig
    Inherits ReportConfig

    Public Sub New()
        DataSetName = "DashboardConfig"
    End Sub
End Class
