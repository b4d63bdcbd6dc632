' Loads and writes the dashboard configuration dataset, kept as DashboardConfig.xml in the
' App_Data folder under the instance's physical path.
Imports System.Web

Public Class DashboardConfigManager
    Private Shared SLASH As String = System.IO.Path.DirectorySeparatorChar
    Public Function GetDashboardConfiguration() As DashboardConfig
        Dim config As New DashboardConfig()
        Dim ConfigFile As String = ahUtility.GetInstancePhysicalPath() & SLASH & "App_Data" & SLASH & "DashboardConfig.xml"
        With config
            ' Auto-increment is switched on before ReadXml so that rows added to these tables
            ' later receive generated IDs.
            .AvailableContent.ContentIDColumn.AutoIncrement = True
            .WizardTab.TabIdColumn.AutoIncrement = True
            .ControlDefinition.ControlDefIdColumn.AutoIncrement = True
        End With
        config.ReadXml(ConfigFile)
        Return config
    End Function
    Public Sub SaveDashboardConfiguration()
        ' Writes the copy cached under "DashboardConfig" if one exists. Otherwise it re-reads the
        ' file and writes that content back.
        Dim config As DashboardConfig = HttpContext.Current.Cache("DashboardConfig")

        If config Is Nothing Then
            config = GetDashboardConfiguration()
        End If
        Dim ConfigFile As String = ahUtility.GetInstancePhysicalPath() & SLASH & "App_Data" & SLASH & "DashboardConfig.xml"
        config.WriteXml(ConfigFile)

    End Sub
End Class
