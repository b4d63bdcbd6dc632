Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports MySql.Data.MySqlClient
Imports braviRen

''' <summary>
''' Scheduling through SchedulerInfo: the Windows path on the task scheduler stand-in and the
''' Internal path on the scheduler server stand-in, which the test serves over .NET Remoting TCP on
''' loopback with the port and pass key of the instance settings.
''' </summary>
Public Class SchedulerTests

    ''' <summary>
    ''' nServerPort stays 0 until the first ServeScheduler call in the process. After that it holds
    ''' the port already being served, so the Remoting channel is registered only once.
    ''' </summary>
    Private Shared nServerPort As Integer = 0

    ''' <summary>
    ''' Serves the scheduler server once per run on a free port, and writes that port into the
    ''' instance settings the code reads.
    ''' </summary>
    Private Shared Sub ServeScheduler()
        Dim settings As New ahSettings()
        If nServerPort = 0 Then
            ' Port 0 makes the system choose a free loopback port. The probe listener is stopped
            ' at once so that the TcpChannel can bind the same port.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            nServerPort = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            settings.SetGarlanixSchedulerValue("Port", nServerPort.ToString)
            ' The port is read back through a new ahSettings. The channel thus listens on the
            ' value as the settings give it back, and the served object is built with the PassKey
            ' from those same settings.
            Dim reread As New ahSettings()
            ChannelServices.RegisterChannel(New TcpChannel(CInt(reread.GetGarlanixSchedulerValue("Port"))), False)
            RemotingServices.Marshal(New rdSchedulerApiServer.rdScheduler(reread.GetGarlanixSchedulerValue("PassKey")), "rdScheduler")
        Else
            ' Later calls write the already-served port into the current settings again. The
            ' channel and object registered by the first call keep serving.
            settings.SetGarlanixSchedulerValue("Port", nServerPort.ToString)
        End If
    End Sub

    ''' <summary>A saved report with one schedule row for sTaskName; returns the schedule's ID.</summary>
    Private Shared Function ScheduledReport(ByVal inst As TestInstance, ByVal ctx As DatabaseContext, ByVal sTaskName As String, ByRef nReportID As Integer) As Integer
        Dim report As ngReportMetadata = ReportTests.CustomerTable(inst, ctx)
        report.Save(1, 1, inst.Path, Nothing)
        nReportID = report.ID
        Using con As New MySqlConnection(ctx.MetadataConnection.ConnectionString)
            con.Open()
            ' LAST_INSERT_ID runs on the same connection right after the INSERT, so ExecuteScalar
            ' returns the new schedule row's ID.
            Dim cmd As New MySqlCommand("INSERT INTO ReportSchedules (ReportID, UserID, TaskName, OutputFormat, Subscribed) VALUES (@R, 1, @T, 1, 1); SELECT LAST_INSERT_ID();", con)
            cmd.Parameters.AddWithValue("@R", nReportID)
            cmd.Parameters.AddWithValue("@T", sTaskName)
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>How either path shows a time that never comes.</summary>
    Private Shared Function IsNever(ByVal sTime As String) As Boolean
        ' Both forms are accepted, because the two paths report a time that never comes
        ' differently. CStr of Date.MinValue follows the current culture, so the check is a string
        ' comparison.
        Return sTime = "Never" OrElse sTime = CStr(Date.MinValue)
    End Function

    ''' <summary>Creates, reads, updates, disables, lists, runs and deletes one task.</summary>
    Private Shared Sub RunTaskLifeCycle(ByVal inst As TestInstance, ByVal ctx As DatabaseContext, ByVal scheduler As SchedulerInfo)
        ' The GUID in N format, 32 hex digits, keeps the task name unique across runs and across
        ' both scheduling tests.
        Dim sTaskName As String = "braviRen test " & Guid.NewGuid().ToString("N")
        Dim nReportID As Integer
        Dim nScheduleID As Integer = ScheduledReport(inst, ctx, sTaskName, nReportID)
        Dim sParams As String = "<LinkParams ReportID=""" & nReportID & """ AttachmentFilename=""customers.pdf"" />"
        Dim md As New ahMetadata(ctx.MetadataConnection)
        Dim sMessage As String = ""

        Dim task As SchedulerTaskData.TaskRow = scheduler.GetDefaultTaskData(nScheduleID.ToString)
        task.AccountName = ""
        task.Password = ""
        task.OutputFormat = 1
        Assert.True(scheduler.CreateTask(task, sParams, sTaskName, sMessage, "http://localhost/braviRen"), sMessage)
        md.UpdateReportSchedule(nScheduleID, sTaskName, scheduler.TaskID(), 1, 0, 1, 0)
        Assert.True(scheduler.TaskExists(sTaskName))
        ' On the Windows path a task is addressed by its name, and on the server path by the ID
        ' that GetTaskID finds for that name.
        Dim sTaskID As String = If(scheduler.WinSchedule, sTaskName, scheduler.GetTaskID(sTaskName))

        task = scheduler.GetTaskData(sTaskID, sTaskName, nScheduleID.ToString, sMessage)
        Assert.Equal(1, task.Frequency)
        Assert.Equal("customers.pdf", task.AttachFilename)
        Assert.Equal("SendPDFReport", scheduler.GetTaskProcessXML(sTaskID).GetAttribute("TaskID"))

        task.AccountName = ""
        task.Password = ""
        task.Frequency = 2
        task.WeekDays = 0
        task.WeeklyEveryNthWeek = "2"
        ' The start date's weekday becomes a bit flag, 1 << DayOfWeek. Sunday gives 1, Monday 2
        ' and Wednesday 8, so the Windows path's value of 2 is the Monday flag.
        Dim nStartDayFlag As Integer = 1 << CInt(CDate(task.StartDate).DayOfWeek)
        Assert.True(scheduler.UpdateTask(task, sParams, sMessage, "http://localhost/braviRen"), sMessage)
        task = scheduler.GetTaskData(sTaskID, sTaskName, nScheduleID.ToString, sMessage)
        Assert.Equal(2, task.Frequency)
        Assert.Equal("2", task.WeeklyEveryNthWeek)
        ' No weekday checked: Monday on the Windows path, the start date's weekday on the server.
        Assert.Equal(If(scheduler.WinSchedule, 2, nStartDayFlag), task.WeekDays)

        Dim list As SchedulerTaskData.SchedulerTaskDataTable = scheduler.GetScheduledTaskList(nReportID.ToString)
        Assert.Equal(1, list.Rows.Count)
        Assert.Equal(sTaskName, list.Rows(0)("TaskName"))
        ' LastRun is expected to read as never before RunTask and as a real time right after it.
        Assert.True(IsNever(task.LastRun))
        scheduler.RunTask(sTaskID)
        task = scheduler.GetTaskData(sTaskID, sTaskName, nScheduleID.ToString, sMessage)
        Assert.False(IsNever(task.LastRun))

        Assert.False(IsNever(task.NextRun))
        ' Disabling the task makes NextRun read as never, and enabling it again brings back a real
        ' next run.
        scheduler.DisableTask(sTaskID, True)
        Assert.True(IsNever(scheduler.GetTaskData(sTaskID, sTaskName, nScheduleID.ToString, sMessage).NextRun))
        scheduler.DisableTask(sTaskID, False)
        Assert.False(IsNever(scheduler.GetTaskData(sTaskID, sTaskName, nScheduleID.ToString, sMessage).NextRun))

        ' DeleteTask takes the ID from the path, but TaskExists takes the name.
        scheduler.DeleteTask(sTaskID)
        Assert.False(scheduler.TaskExists(sTaskName))
    End Sub

    <Fact>
    Public Sub WindowsSchedulingKeepsTheTaskInTheTaskScheduler()
        Dim inst As New TestInstance()
        ' SchedulingMethod is set to Windows before NewHttpContext. The SchedulerInfo built next
        ' is expected to report WinSchedule.
        Call New ahSettings().SetConstant("SchedulingMethod", "Windows")
        inst.NewHttpContext()
        Dim ctx As DatabaseContext = inst.Context()
        Dim scheduler As New SchedulerInfo(ctx.MetadataConnection)
        Assert.True(scheduler.WinSchedule)
        RunTaskLifeCycle(inst, ctx, scheduler)
    End Sub

    <Fact>
    Public Sub InternalSchedulingKeepsTheTaskOnTheSchedulerServer()
        Dim inst As New TestInstance()
        ' The scheduler server is served and its port written before NewHttpContext. The
        ' SchedulerInfo built next is then expected to take the server path and to connect.
        ServeScheduler()
        inst.NewHttpContext()
        Dim ctx As DatabaseContext = inst.Context()
        Dim scheduler As New SchedulerInfo(ctx.MetadataConnection)
        Assert.False(scheduler.WinSchedule)
        Assert.True(scheduler.IsConnected())
        RunTaskLifeCycle(inst, ctx, scheduler)
    End Sub

End Class
