' Loads and writes the report configuration dataset, kept as ReportConfig.xml in App_Data under
' the instance's physical path, including its chart type tables.
Imports System.Web

Public Class ReportConfigManager
    Private Shared SLASH As String = System.IO.Path.DirectorySeparatorChar

    Public Function GetReportConfiguration() As ReportConfig
        Dim config As New ReportConfig()
        Dim ConfigFile As String = ahUtility.GetInstancePhysicalPath() & SLASH & "App_Data" & SLASH & "ReportConfig.xml"
        With config
            ' These key columns get auto-increment before ReadXml so that rows added afterwards
            ' are numbered automatically, including chart type groups and chart types.
            .AvailableContent.ContentIDColumn.AutoIncrement = True
            .WizardTab.TabIdColumn.AutoIncrement = True
            .ControlDefinition.ControlDefIdColumn.AutoIncrement = True
            .ChartTypeGroup.GroupIDColumn.AutoIncrement = True
            .ChartType.ChartTypeIDColumn.AutoIncrement = True
        End With

        config.ReadXml(ConfigFile)
        Return config
    End Function

    Public Sub SaveReportConfiguration()
        ' Saves the dataset cached under "ReportConfig". When no cached copy exists, the file is
        ' read and written back as it was.
        Dim config As ReportConfig = HttpContext.Current.Cache("ReportConfig")

        If config Is Nothing Then
            config = GetReportConfiguration()
        End If

        Dim ConfigFile As String = ahUtility.GetInstancePhysicalPath() & SLASH & "App_Data" & SLASH & "ReportConfig.xml"
        config.WriteXml(ConfigFile)
    End Sub
End Class
