Imports TaskScheduler
Imports System.Xml
Imports System.Globalization
Imports System.Web

''' <summary>
''' Wraps Windows Task Scheduler access for report schedules. Each public method impersonates a
''' scheduler account and works through the shared ScheduledTasks object in st. Every task this
''' class creates is paired with a .lgxtask parameter file, named after the task, in the scheduler
''' folder.
''' </summary>
<System.Serializable()>
Public Class WinSchedulerInfo

    ''' <summary>
    ''' Task currently being probed, created or edited. CanCreateTask, CreateTask and UpdateTask set
    ''' it, and SaveTask adds a trigger to it and saves it, so SaveTask must only run after one of
    ''' those has opened or created the task.
    ''' </summary>
    Private mScheduledTask As Task
    ''' <summary>
    ''' Full path of the runner executable, set by the constructors. CreateTask sets it as each
    ''' task's application, and the listing methods only treat a task as this program's own when its
    ''' ApplicationName matches it case-insensitively.
    ''' </summary>
    Private rdRunTaskPath As String = ""
    ''' <summary>
    ''' Folder holding the .lgxtask files. CreateTask points a task's Parameters at a file here, and
    ''' SaveTask, GetTaskProcessXML and DeleteTask write, read and remove those files.
    ''' </summary>
    Private ahSchedulerPath As String = ""
    ''' <summary>
    ''' True only when a scheduler server name was supplied at construction; it is passed to every
    ''' Impersonate call in the class.
    ''' </summary>
    Private bLogonAsService As Boolean
    ''' <summary>
    ''' Metadata access used for the schedule list, subscription details and stored output formats.
    ''' </summary>
    Private DBInfo As ahMetadata

#Region " Scheduled Task "

    ''' <summary>
    ''' Scheduler connection built in the constructor, either local or against a named server, with
    ''' the scheduler credentials; every open, create, delete and enumerate call goes through it.
    ''' </summary>
    Private st As ScheduledTasks
    ''' <summary>
    ''' Row being built or edited. GetDefaultTaskData and GetTaskData fill it, and CreateTask and
    ''' UpdateTask assign the caller's row to it. SaveTask reads it, and any change SaveTask makes
    ''' to it is visible in the caller's row.
    ''' </summary>
    Protected mTaskData As SchedulerTaskData.TaskRow
    ''' <summary>
    ''' Set only by the constructor that takes explicit credentials; while empty, each method reads
    ''' the scheduler account and password from settings instead.
    ''' </summary>
    Private sSchedulerAccountName As String = ""
    Private sSchedulerPassword As String = ""

    ''' <summary>
    ''' Lists the report's schedules that exist as scheduler tasks running this instance's runner,
    ''' one row per task. Each row carries display text for the schedule, run times, frequency, and
    ''' the subscription, broken and folder flags taken from the database row with the same task
    ''' name. The whole enumeration runs under the scheduler account.
    ''' </summary>
    Public Function GetScheduledTaskList(ByVal ReportID As String) As SchedulerTaskData.SchedulerTaskDataTable
        Dim i As Integer = 0
        Dim SchedulerAccountName As String
        Dim SchedulerPassword As String
        Dim taskname As String
        Dim taskSchedule As String
        Dim startdate As DateTime
        Dim enddate As String
        Dim lastRun As String
        Dim nextRun As String
        Dim Account As String
        Dim nTriggerType As Integer = 0
        Dim triggers As TaskScheduler.Trigger
        Dim sFrequency As String = ""
        Dim oTask As Task
        Dim nReportScheduleID As Integer = 1
        Dim nSubscribed As Integer = 0
        Dim nBroken As Integer = 0
        Dim nFolderType As Integer = 0
        Dim rm As New ahResourceManager("DorneDex")
        Dim taskData As New SchedulerTaskData.SchedulerTaskDataTable
        Dim ReportSchedulesTable As DataTable

        ' Get the list of available schedules
        ReportSchedulesTable = DBInfo.GetReportSchedulesList(ReportID)
        ' Keying the schedule table on TaskName lets Rows.Find below look up each scheduler task
        ' by its name in a single call.
        Dim pk(1) As DataColumn
        pk(0) = ReportSchedulesTable.Columns("TaskName")
        ReportSchedulesTable.PrimaryKey = pk

        ' Logon using the ScheduledTasks impersonate prop
        If String.IsNullOrEmpty(sSchedulerAccountName) Then
            ' No account was passed to the constructor, so the scheduler account and password come
            ' from the application settings; the same fallback appears in every method that
            ' impersonates the scheduler account.
            Dim s As ahSettings = ahUtility.NewSettings()

            SchedulerAccountName = s.SchedulerAcct
            SchedulerPassword = s.SchedulerPassword
        Else
            SchedulerAccountName = sSchedulerAccountName
            SchedulerPassword = sSchedulerPassword
        End If

        Dim oImp As ahImpersonation = New ahImpersonation
        ' All scheduler calls below run under this identity until Depersonate near the end of the
        ' method.
        oImp.Impersonate(SchedulerAccountName, SchedulerPassword, bLogonAsService)

        Dim tasknames() As String

        Dim row As DataRow
        Try
            ' If the task names cannot be enumerated, the empty array makes the loop do nothing
            ' and an empty table is returned.
            tasknames = st.GetTaskNames()
        Catch ex As Exception
            tasknames = New String() {}
        End Try
        For Each taskname In tasknames
            oTask = st.OpenTask(taskname)
            If Not IsNothing(oTask) Then
                ' Scheduler names can carry a ".job" suffix, which is cut at its last occurrence,
                ' so "Weekly Sales.job" becomes "Weekly Sales" before matching the database.
                ' Because the test is > 0, a name that starts with ".job" is left unchanged.
                If taskname.LastIndexOf(".job") > 0 Then
                    taskname = taskname.Substring(0, taskname.LastIndexOf(".job"))
                End If
                ' See if this is a ahScheduler task created in the current instance.
                'Get report schedule
                row = ReportSchedulesTable.Rows.Find(taskname)
                If Not (IsNothing(row)) Then
                    ' These values come from the matching database row and feed the output row
                    ' only when the task also passes the runner check below.
                    nReportScheduleID = CType(row("ReportScheduleID"), Integer)
                    ' Subscribed is normalised to 0 or 1: DBNull and values of zero or less give
                    ' 0, and any positive value gives 1.
                    If Not TypeOf (row("Subscribed")) Is DBNull Then
                        If CInt(row("Subscribed")) > 0 Then
                            nSubscribed = 1
                        Else
                            nSubscribed = 0
                        End If
                    Else
                        nSubscribed = 0
                    End If
                    nBroken = CInt(row("Broken"))
                    nFolderType = CInt(row("FolderType"))

                    ' The index advances for every task found in the schedule table, even when the
                    ' runner check below rejects it, so TaskIdx values in the result can skip
                    ' numbers.
                    i = i + 1
                    ' A task with a matching name is listed only if it launches this instance's
                    ' runner; the comparison ignores case on both sides.
                    If oTask.ApplicationName IsNot Nothing AndAlso oTask.ApplicationName.ToLower(CultureInfo.InvariantCulture) = rdRunTaskPath.ToLower(CultureInfo.InvariantCulture) Then
                        Try

                            Account = oTask.AccountName
                            ' A run time whose OLE Automation value is zero is shown as the
                            ' localised "Never" text instead of a date; the same test is applied
                            ' to the next run time below.
                            Dim date1 As String = CType(oTask.MostRecentRunTime.ToOADate, String)
                            If date1 = "0" Or date1 = "0.0" Then
                                lastRun = rm.GetResourceObject("Never")
                            Else
                                lastRun = CType(oTask.MostRecentRunTime, String)
                            End If
                            Dim triggerCount As Integer
                            date1 = (oTask.NextRunTime.ToOADate).ToString
                            If date1 = "0" Or date1 = "0.0" Then
                                nextRun = rm.GetResourceObject("Never")
                            Else
                                nextRun = CType(oTask.NextRunTime, String)
                            End If

                            ' Only the first trigger is read; any further triggers on the task do
                            ' not affect the row.
                            triggerCount = oTask.Triggers.Count()
                            If triggerCount > 0 Then
                                triggers = oTask.Triggers(0)
                                nTriggerType = triggers.ThisTriggerType

                                startdate = triggers.BeginDate
                                Dim startdateStr As String = CType(startdate, String)
                                If triggers.HasEndDate Then
                                    enddate = CType(triggers.EndDate, String)
                                Else
                                    enddate = ""
                                End If
                                taskSchedule = triggers.ToString
                                ' Outside the "en-us" culture name, the trigger's own text is
                                ' rebuilt from "starting " onward using the start and end dates
                                ' converted with the current culture. "starting " is 9 characters,
                                ' so if it begins at index 20, Substring(0, 29) keeps everything
                                ' up to and including that word before the date is appended.
                                If (System.Threading.Thread.CurrentThread.CurrentCulture.Name <> "en-us") Then
                                    Dim k As Integer = taskSchedule.IndexOf("starting ")
                                    If k <> -1 Then
                                        If taskSchedule.IndexOf(" ending ") <> -1 Then
                                            taskSchedule = taskSchedule.Substring(0, k + 9) + startdateStr + " and ending " + enddate
                                        Else
                                            taskSchedule = taskSchedule.Substring(0, k + 9) + startdateStr
                                        End If
                                    End If
                                End If

                                ' Trigger type codes 0 to 4 map to localised frequency names; any
                                ' other code is shown as "Never". GetTaskData and SaveTask use the
                                ' same 0 to 4 numbering.
                                Select Case nTriggerType
                                    Case 0
                                        sFrequency = rm.GetResourceObject("OneTime")
                                    Case 1
                                        sFrequency = rm.GetResourceObject("Daily")
                                    Case 2
                                        sFrequency = rm.GetResourceObject("Weekly")
                                    Case 3
                                        sFrequency = rm.GetResourceObject("Monthly")
                                    Case 4
                                        sFrequency = rm.GetResourceObject("MonthlyDayOfWeek")
                                    Case Else
                                        sFrequency = rm.GetResourceObject("Never")
                                End Select
                            Else
                                ' A task with no trigger gets the date parsed from "1/1/1" as its
                                ' start date, no end date and the "NotScheduled" text.
                                startdate = CType("1/1/1", Date)
                                enddate = ""
                                taskSchedule = rm.GetResourceObject("NotScheduled")
                                sFrequency = rm.GetResourceObject("Never")
                            End If
                            'taskname, status as 'not configured', startdate, enddate, account, lastrun, next run, and password
                            taskData.AddTaskRow(i, "", taskname, taskSchedule, startdate, enddate, Account, lastRun, nextRun, nTriggerType, sFrequency, "", nReportScheduleID, "", "", nFolderType, nSubscribed, nBroken)
                        Catch
                            ' Any failure while reading the task's details deletes it from the
                            ' scheduler under its name without ".job", and no row is added for it.
                            st.DeleteTask(taskname)

                        End Try
                    End If

                End If

                ' Every task that was opened is closed, whether or not it was listed.
                oTask.Close()
            End If
        Next
        ' ReDim gives a fresh array for the result table's key, so TaskIdx alone becomes the
        ' primary key of the returned table.
        ReDim pk(1)
        pk(0) = taskData.Columns("TaskIdx")
        taskData.PrimaryKey = pk

        ' Impersonation ends only after all scheduler calls are done.
        oImp.Depersonate()
        oImp = Nothing
        Return taskData
    End Function

    ''' <summary>
    ''' Reads one named task and returns it as a single row joined with the user's subscription to
    ''' the report, with UserID and Email columns added. Nothing is returned when the task cannot be
    ''' opened, does not run this instance's runner, or fails while being read.
    ''' </summary>
    Public Function GetScheduledTask(ByVal TaskName As String, ByVal UserName As String, ByVal ReportID As String) As DataRow
        Dim taskSchedule As String
        Dim startdate As DateTime
        Dim enddate As String
        Dim lastRun As String
        Dim nextRun As String
        Dim Account As String
        Dim nTriggerType As Integer = 0
        Dim triggers As TaskScheduler.Trigger
        Dim sFrequency As String = ""
        Dim oTask As Task
        Dim SchedulerAccountName As String
        Dim SchedulerPassword As String
        Dim rm As New ahResourceManager("DorneDex")
        Dim taskData As New SchedulerTaskData.SchedulerTaskDataTable
        Dim subscriptionRow As DataRow
        Dim ScheduleRow As DataRow = Nothing

        ' Get the list of available schedules
        subscriptionRow = DBInfo.GetSubscriptionInfo(UserName, ReportID)
        ' Same credential fallback as the other methods: constructor credentials if given,
        ' otherwise the settings.
        If String.IsNullOrEmpty(sSchedulerAccountName) Then
            Dim s As ahSettings = ahUtility.NewSettings()

            SchedulerAccountName = s.SchedulerAcct
            SchedulerPassword = s.SchedulerPassword
        Else
            SchedulerAccountName = sSchedulerAccountName
            SchedulerPassword = sSchedulerPassword
        End If

        Dim oImp As ahImpersonation = New ahImpersonation()
        oImp.Impersonate(SchedulerAccountName, SchedulerPassword, bLogonAsService)

        ' The name is opened exactly as passed; the ".job" suffix is only stripped later for the
        ' returned row.
        oTask = st.OpenTask(TaskName)
        If Not IsNothing(oTask) Then
            ' See if this is a ahScheduler task created in the current instance.
            If oTask.ApplicationName IsNot Nothing AndAlso oTask.ApplicationName.ToLower(CultureInfo.InvariantCulture) = rdRunTaskPath.ToLower(CultureInfo.InvariantCulture) Then
                ' The run-time, trigger and culture handling below mirror GetScheduledTaskList, so
                ' changes to one should be made in both.
                Try

                    Account = oTask.AccountName
                    Dim date1 As String = oTask.MostRecentRunTime.ToOADate.ToString
                    If date1 = "0" Or date1 = "0.0" Then
                        lastRun = rm.GetResourceObject("Never")
                    Else
                        lastRun = CType(oTask.MostRecentRunTime, String)
                    End If

                    date1 = oTask.NextRunTime.ToOADate.ToString
                    If date1 = "0" Or date1 = "0.0" Then
                        nextRun = rm.GetResourceObject("Never")
                    Else
                        nextRun = CType(oTask.NextRunTime, String)
                    End If

                    If oTask.Triggers.Count > 0 Then

                        triggers = oTask.Triggers(0)
                        nTriggerType = triggers.ThisTriggerType

                        startdate = triggers.BeginDate
                        Dim startdateStr As String = CType(startdate, String)
                        If triggers.HasEndDate Then
                            enddate = CType(triggers.EndDate, String)
                        Else
                            enddate = ""
                        End If
                        taskSchedule = triggers.ToString
                        If (System.Threading.Thread.CurrentThread.CurrentCulture.Name <> "en-us") Then
                            Dim k As Integer = taskSchedule.IndexOf("starting ")
                            If k <> -1 Then
                                If taskSchedule.IndexOf(" ending ") <> -1 Then
                                    'custom date and time format
                                    taskSchedule = taskSchedule.Substring(0, k + 9) + startdateStr + " and ending " + enddate
                                Else
                                    'custom date and time format
                                    taskSchedule = taskSchedule.Substring(0, k + 9) + startdateStr
                                End If
                            End If
                        End If
                        Select Case nTriggerType
                            Case 0
                                sFrequency = rm.GetResourceObject("OneTime")
                            Case 1
                                sFrequency = rm.GetResourceObject("Daily")
                            Case 2
                                sFrequency = rm.GetResourceObject("Weekly")
                            Case 3
                                sFrequency = rm.GetResourceObject("Monthly")
                            Case 4
                                sFrequency = rm.GetResourceObject("MonthlyDayOfWeek")
                            Case Else
                                sFrequency = rm.GetResourceObject("Never")
                        End Select
                    Else
                        startdate = CType("1/1/1", Date)
                        enddate = ""
                        taskSchedule = rm.GetResourceObject("NotScheduled")
                        sFrequency = rm.GetResourceObject("Never")
                    End If
                    ' Stripping happens only after the trigger details are read, so the name used
                    ' by the Catch branch's delete depends on how far this block got before
                    ' failing.
                    Dim pos As Integer = TaskName.LastIndexOf(".job")
                    'taskname, status as 'not configured', startdate, enddate, account, lastrun, next run, and password
                    If pos > 0 Then
                        TaskName = TaskName.Substring(0, pos)
                    End If
                    ' TaskIdx is fixed at 1, ReportScheduleID at 0, Subscribed at 1 and Broken at
                    ' 0. The report name, physical name and folder type come from the subscription
                    ' row.
                    taskData.AddTaskRow(1, "", TaskName, taskSchedule, startdate, enddate, Account, lastRun, nextRun, nTriggerType, sFrequency, "", 0, CType(subscriptionRow("ReportName"), String), subscriptionRow("PhysicalName").ToString, CType(subscriptionRow("FolderType"), Integer), 1, 0)
                Catch ex As Exception
                    ' A failure while reading or building the row deletes the scheduler task, and
                    ' the method then returns Nothing.
                    st.DeleteTask(TaskName)

                End Try
            End If

            oTask.Close()
        End If
        ' The count is 1 only when the row above was added. The two extra columns are created
        ' after that row exists, so they start empty and are then filled from the subscription
        ' row.
        If taskData.Rows.Count = 1 Then
            Dim uidcol As New DataColumn
            uidcol.ColumnName = "UserID"
            taskData.Columns.Add(uidcol)

            Dim emailcol As New DataColumn
            emailcol.ColumnName = "Email"
            taskData.Columns.Add(emailcol)

            ScheduleRow = taskData.Rows(0)
            ScheduleRow("UserID") = subscriptionRow("UserID")
            ScheduleRow("Email") = subscriptionRow("Email")
        End If

        oImp.Depersonate()
        oImp = Nothing
        ' ScheduleRow is still Nothing here when no row was built.
        Return ScheduleRow
    End Function

    ''' <summary>
    ''' Builds a detached row holding the editor defaults and stores it in mTaskData. The defaults
    ''' are today's date, an 8:00 start, daily every 1 day, Monday for weekly, every month selected,
    ''' day 1 for monthly, and HTML output.
    ''' </summary>
    Public Function GetDefaultTaskData(ByVal ReportScheduleID As String) As SchedulerTaskData.TaskRow
        Dim ds As New SchedulerTaskData
        mTaskData = ds.Task.NewTaskRow
        mTaskData.TaskIdx = 0
        mTaskData.TaskName = ""
        mTaskData.Schedule = ""
        mTaskData.StartDate = Date.Today.ToShortDateString
        ' TimeSpan.ToString yields "08:00:00", a text that SaveTask later reads back with
        ' Date.Parse to get the hour and minute.
        mTaskData.StartTime = New TimeSpan(8, 0, 0).ToString
        mTaskData.EndDate = ""
        mTaskData.AccountName = ""
        mTaskData.OutputFormat = ahUtility.OutputFormats.HTML
        mTaskData.AttachFilename = ""

        mTaskData.Frequency = 1 'Daily
        Dim rm As New ahResourceManager("DorneDex")
        mTaskData.FrequencyDesc = rm.GetResourceObject("Daily")
        ' An empty schedule ID leaves the column unset rather than failing the conversion.
        If Not String.IsNullOrEmpty(ReportScheduleID) Then
            mTaskData.ReportScheduleID = CInt(ReportScheduleID)
        End If

        ' DailyChoice is set only here; GetTaskData sets the same value again for daily triggers.
        mTaskData.DailyChoice = DailyChoice.EveryNthDay
        mTaskData.DailyEveryNthDay = "1"

        mTaskData.WeeklyEveryNthWeek = "1"
        mTaskData.WeekDays = DaysOfTheWeek.Monday

        mTaskData.Jan = True
        mTaskData.Feb = True
        mTaskData.Mar = True
        mTaskData.Apr = True
        mTaskData.May = True
        mTaskData.Jun = True
        mTaskData.Jul = True
        mTaskData.Aug = True
        mTaskData.Sep = True
        mTaskData.Oct = True
        mTaskData.Nov = True
        mTaskData.Dec = True

        mTaskData.MonthlyChoice = braviRen.MonthlyChoice.Day
        mTaskData.MonthlyDay = "1"
        ' Day-of-week 0 stands for Monday and occurrence 0 for the first week, in the 0-based
        ' encoding that GetTaskData produces and SaveTask converts back.
        mTaskData.MonthlyDayOfWeek = 0
        mTaskData.MonthlyNthOccurrence = 0
        ' Both minute values are copied unchanged onto the trigger by SaveTask.
        mTaskData.DurationMinutes = 0
        mTaskData.IntervalMinutes = 0

        Return mTaskData
    End Function

    ''' <summary>
    ''' Loads an existing task into mTaskData for editing. It starts from the defaults, then
    ''' overlays the account, run times and the fields of the first trigger decoded by trigger type.
    ''' For a positive schedule ID it also fills the output format and attachment name. Returns
    ''' Nothing when the task cannot be opened.
    ''' </summary>
    Public Function GetTaskData(ByVal TaskName As String, ByVal ReportScheduleID As String, ByRef sMessage As String) As SchedulerTaskData.TaskRow
        sMessage = ""

        Dim SchedulerAccountName As String
        Dim SchedulerPassword As String
        ' Logon using the ScheduledTasks impersonate prop
        If String.IsNullOrEmpty(sSchedulerAccountName) Then
            Dim s As ahSettings = ahUtility.NewSettings()

            SchedulerAccountName = s.SchedulerAcct
            SchedulerPassword = s.SchedulerPassword
        Else
            SchedulerAccountName = sSchedulerAccountName
            SchedulerPassword = sSchedulerPassword
        End If

        Dim oImp As ahImpersonation = New ahImpersonation
        oImp.Impersonate(SchedulerAccountName, SchedulerPassword, bLogonAsService)

        Dim rm As New ahResourceManager("DorneDex")

        Dim oTask As Task
        Dim triggers As TaskScheduler.Trigger
        ' This OpenTask overload fills sMessage, which was cleared above so the caller sees only
        ' this call's text.
        oTask = st.OpenTask(TaskName, sMessage)
        If Not IsNothing(oTask) Then
            ' Starting from the defaults means fields that the trigger type does not set keep
            ' their default values, so a weekly task still reports MonthlyDay "1".
            mTaskData = GetDefaultTaskData(ReportScheduleID)
            mTaskData.TaskName = TaskName
            mTaskData.AccountName = oTask.AccountName
            ' Run times are converted directly to strings here, without the "Never" substitution
            ' the listing methods apply.
            mTaskData.LastRun = CType(oTask.MostRecentRunTime, String)
            mTaskData.NextRun = CType(oTask.NextRunTime, String)
            If oTask.Triggers.Count > 0 Then
                triggers = oTask.Triggers(0)
                Select Case triggers.ThisTriggerType
                    Case 0 'trOneTime
                        mTaskData.Frequency = 0
                        mTaskData.FrequencyDesc = rm.GetResourceObject("OneTime")
                        Dim onceTrigger As TaskScheduler.RunOnceTrigger = CType(triggers, TaskScheduler.RunOnceTrigger)
                        ' StartTime is stored as an "hh:mm:ss" text, so hour 14 and minute 30 give
                        ' "14:30:00".
                        mTaskData.StartTime = New TimeSpan(onceTrigger.StartHour, onceTrigger.StartMinute, 0).ToString
                    Case 1 'trDaily
                        mTaskData.Frequency = 1
                        mTaskData.FrequencyDesc = rm.GetResourceObject("Daily")
                        Dim dailyTrigger As TaskScheduler.DailyTrigger = CType(triggers, TaskScheduler.DailyTrigger)
                        mTaskData.DailyChoice = DailyChoice.EveryNthDay
                        ' The interval is stored as text, matching the string column SaveTask
                        ' converts back to Short.
                        mTaskData.DailyEveryNthDay = CStr(dailyTrigger.DaysInterval)
                        mTaskData.DurationMinutes = dailyTrigger.DurationMinutes
                        mTaskData.IntervalMinutes = dailyTrigger.IntervalMinutes
                        mTaskData.StartTime = New TimeSpan(dailyTrigger.StartHour, dailyTrigger.StartMinute, 0).ToString

                    Case 2 'trWeekly
                        mTaskData.Frequency = 2
                        mTaskData.FrequencyDesc = rm.GetResourceObject("Weekly")
                        Dim weeklyTrigger As TaskScheduler.WeeklyTrigger = CType(triggers, TaskScheduler.WeeklyTrigger)
                        mTaskData.WeeklyEveryNthWeek = CStr(weeklyTrigger.WeeksInterval)
                        mTaskData.WeekDays = weeklyTrigger.WeekDays
                        mTaskData.DurationMinutes = weeklyTrigger.DurationMinutes
                        mTaskData.IntervalMinutes = weeklyTrigger.IntervalMinutes
                        mTaskData.StartTime = New TimeSpan(weeklyTrigger.StartHour, weeklyTrigger.StartMinute, 0).ToString

                    Case 3 'trMonthly
                        mTaskData.Frequency = 3
                        mTaskData.FrequencyDesc = rm.GetResourceObject("Monthly")
                        Dim monthlyTrigger As TaskScheduler.MonthlyTrigger = CType(triggers, TaskScheduler.MonthlyTrigger)
                        ' Months is a bit mask. Each And isolates one month's bit and CBool turns
                        ' any nonzero result into True, so a mask of January and March sets only
                        ' Jan and Mar.
                        Dim months As ahUtility.MonthsOfTheYear = monthlyTrigger.Months()
                        mTaskData.Jan = CBool(months And ahUtility.MonthsOfTheYear.January)
                        mTaskData.Feb = CBool(months And ahUtility.MonthsOfTheYear.February)
                        mTaskData.Mar = CBool(months And ahUtility.MonthsOfTheYear.March)
                        mTaskData.Apr = CBool(months And ahUtility.MonthsOfTheYear.April)
                        mTaskData.May = CBool(months And ahUtility.MonthsOfTheYear.May)
                        mTaskData.Jun = CBool(months And ahUtility.MonthsOfTheYear.June)
                        mTaskData.Jul = CBool(months And ahUtility.MonthsOfTheYear.July)
                        mTaskData.Aug = CBool(months And ahUtility.MonthsOfTheYear.August)
                        mTaskData.Sep = CBool(months And ahUtility.MonthsOfTheYear.September)
                        mTaskData.Oct = CBool(months And ahUtility.MonthsOfTheYear.October)
                        mTaskData.Nov = CBool(months And ahUtility.MonthsOfTheYear.November)
                        mTaskData.Dec = CBool(months And ahUtility.MonthsOfTheYear.December)

                        mTaskData.MonthlyChoice = braviRen.MonthlyChoice.Day
                        ' Only the first entry of the trigger's day list is kept, because the
                        ' editor holds a single day.
                        mTaskData.MonthlyDay = CStr(monthlyTrigger.Days(0))
                        mTaskData.DurationMinutes = monthlyTrigger.DurationMinutes
                        mTaskData.IntervalMinutes = monthlyTrigger.IntervalMinutes
                        mTaskData.StartTime = New TimeSpan(monthlyTrigger.StartHour, monthlyTrigger.StartMinute, 0).ToString

                    Case 4 'trMonthlyDOW
                        ' Both monthly trigger types store Frequency 3. MonthlyChoice tells them
                        ' apart, which is the choice SaveTask's Case 3 reads.
                        mTaskData.Frequency = 3
                        mTaskData.FrequencyDesc = rm.GetResourceObject("MonthlyDayOfWeek")
                        Dim monthlyDOWTrigger As TaskScheduler.MonthlyDOWTrigger = CType(triggers, TaskScheduler.MonthlyDOWTrigger)
                        Dim months As ahUtility.MonthsOfTheYear = monthlyDOWTrigger.Months()
                        mTaskData.Jan = CBool(months And ahUtility.MonthsOfTheYear.January)
                        mTaskData.Feb = CBool(months And ahUtility.MonthsOfTheYear.February)
                        mTaskData.Mar = CBool(months And ahUtility.MonthsOfTheYear.March)
                        mTaskData.Apr = CBool(months And ahUtility.MonthsOfTheYear.April)
                        mTaskData.May = CBool(months And ahUtility.MonthsOfTheYear.May)
                        mTaskData.Jun = CBool(months And ahUtility.MonthsOfTheYear.June)
                        mTaskData.Jul = CBool(months And ahUtility.MonthsOfTheYear.July)
                        mTaskData.Aug = CBool(months And ahUtility.MonthsOfTheYear.August)
                        mTaskData.Sep = CBool(months And ahUtility.MonthsOfTheYear.September)
                        mTaskData.Oct = CBool(months And ahUtility.MonthsOfTheYear.October)
                        mTaskData.Nov = CBool(months And ahUtility.MonthsOfTheYear.November)
                        mTaskData.Dec = CBool(months And ahUtility.MonthsOfTheYear.December)

                        mTaskData.MonthlyChoice = braviRen.MonthlyChoice.DayOfWeek
                        ' The trigger's week number is 1-based and the stored value 0-based, so
                        ' WhichWeeks 2 becomes 1; SaveTask adds the one back.
                        mTaskData.MonthlyNthOccurrence = monthlyDOWTrigger.WhichWeeks - 1
                        ' A single weekday flag maps to a Monday-first index from 0 to 6. A value
                        ' matching none of these cases, such as several days combined, keeps the
                        ' default of 0 from GetDefaultTaskData.
                        Select Case monthlyDOWTrigger.WeekDays
                            Case DaysOfTheWeek.Monday
                                mTaskData.MonthlyDayOfWeek = 0
                            Case DaysOfTheWeek.Tuesday
                                mTaskData.MonthlyDayOfWeek = 1
                            Case DaysOfTheWeek.Wednesday
                                mTaskData.MonthlyDayOfWeek = 2
                            Case DaysOfTheWeek.Thursday
                                mTaskData.MonthlyDayOfWeek = 3
                            Case DaysOfTheWeek.Friday
                                mTaskData.MonthlyDayOfWeek = 4
                            Case DaysOfTheWeek.Saturday
                                mTaskData.MonthlyDayOfWeek = 5
                            Case DaysOfTheWeek.Sunday
                                mTaskData.MonthlyDayOfWeek = 6
                        End Select
                        mTaskData.DurationMinutes = monthlyDOWTrigger.DurationMinutes
                        mTaskData.IntervalMinutes = monthlyDOWTrigger.IntervalMinutes
                        mTaskData.StartTime = New TimeSpan(monthlyDOWTrigger.StartHour, monthlyDOWTrigger.StartMinute, 0).ToString
                    Case Else
                        ' Frequency 4 means no active schedule. SaveTask adds no trigger for it,
                        ' and UpdateTask disables the existing trigger instead.
                        mTaskData.Frequency = 4
                        mTaskData.FrequencyDesc = rm.GetResourceObject("Never")
                End Select
                ' A disabled trigger reports "Never" whatever its type, but the fields decoded
                ' above are kept in the row.
                If (triggers.Disabled = True) Then
                    mTaskData.Frequency = 4
                    mTaskData.FrequencyDesc = rm.GetResourceObject("Never")
                End If
                ' StartDate uses the short date form for the editor, while the schedule text below
                ' uses the full default conversion.
                mTaskData.StartDate = triggers.BeginDate.ToShortDateString
                Dim startdateStr As String = CType(triggers.BeginDate, String)
                If triggers.HasEndDate Then
                    mTaskData.EndDate = CType(triggers.EndDate, String)
                Else
                    mTaskData.EndDate = ""
                End If
                ' Same culture-dependent rewrite as in the listing methods, here using the end
                ' date already stored in the row.
                Dim taskSchedule As String = triggers.ToString
                If (System.Threading.Thread.CurrentThread.CurrentCulture.Name <> "en-us") Then
                    Dim k As Integer = taskSchedule.IndexOf("starting ")
                    If k <> -1 Then
                        If taskSchedule.IndexOf(" ending ") <> -1 Then
                            'custom date and time format
                            taskSchedule = taskSchedule.Substring(0, k + 9) + startdateStr + " and ending " + mTaskData.EndDate
                        Else
                            'custom date and time format
                            taskSchedule = taskSchedule.Substring(0, k + 9) + startdateStr
                        End If
                    End If
                End If
                mTaskData.Schedule = taskSchedule

            Else
                ' Never triggered
                mTaskData.Frequency = 4
                mTaskData.FrequencyDesc = rm.GetResourceObject("Never")
            End If

            ' This overwrites any value set by GetDefaultTaskData with the same ID converted
            ' again.
            mTaskData.ReportScheduleID = CInt(ReportScheduleID)

            ' The task is closed and impersonation ended before the database and file reads, so
            ' those run under the original identity.
            oTask.Close()

            oImp.Depersonate()
            oImp = Nothing

            If CDbl(ReportScheduleID) > 0 Then ' From 9.1 OutputFormat is saved in RI so for old tasks get OutputFormat from DB
                Dim nOutputFormat As Integer
                ' The stored output format replaces the HTML default. The attachment name comes
                ' from the LinkParams child of the task's ProcessTask XML; when the .lgxtask file
                ' cannot be loaded, GetTaskProcessXML returns an empty element and AttachFilename
                ' keeps its empty default.
                nOutputFormat = DBInfo.GetOutputformat(CInt(ReportScheduleID))
                mTaskData.OutputFormat = nOutputFormat
                Dim linkParamsNode As XmlElement = CType(GetTaskProcessXML(TaskName).SelectSingleNode("LinkParams"), XmlElement)
                If Not IsNothing(linkParamsNode) Then
                    mTaskData.AttachFilename = linkParamsNode.GetAttribute("AttachmentFilename")
                End If
            End If

            Return mTaskData
        Else

            ' The task could not be opened, so only impersonation is undone before returning
            ' Nothing.
            oImp.Depersonate()
            oImp = Nothing
            Return Nothing
        End If

    End Function

#End Region

    ''' <summary>
    ''' Returns True when no task with this name can be opened under the scheduler account, and
    ''' False when one exists, after closing it.
    ''' </summary>
    Public Function IsTaskNameUnique(ByVal TaskName As String) As Boolean
        Dim SchedulerAccountName As String
        Dim SchedulerPassword As String
        Dim sMessage As String = ""
        ' Logon using the ScheduledTasks impersonate prop
        If String.IsNullOrEmpty(sSchedulerAccountName) Then
            Dim s As ahSettings = ahUtility.NewSettings()

            SchedulerAccountName = s.SchedulerAcct
            SchedulerPassword = s.SchedulerPassword
        Else
            SchedulerAccountName = sSchedulerAccountName
            SchedulerPassword = sSchedulerPassword
        End If

        Dim oImp As ahImpersonation = New ahImpersonation
        oImp.Impersonate(SchedulerAccountName, SchedulerPassword, bLogonAsService)

        Dim rm As New ahResourceManager("DorneDex")

        Dim oTask As Task
        ' The message-returning overload is used only so a missing task yields Nothing; the
        ' message itself is discarded.
        oTask = st.OpenTask(TaskName, sMessage)
        If Not (IsNothing(oTask)) Then
            oTask.Close()
            oImp.Depersonate()
            oImp = Nothing
            Return False
        Else

            oImp.Depersonate()
            oImp = Nothing

            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks that the given account can create a scheduled task by creating, configuring and
    ''' saving a temporary task, then deleting it. On failure, Message receives the reason and False
    ''' is returned.
    ''' </summary>
    Public Function CanCreateTask(ByVal AccountName As String, ByVal Password As String, ByRef Message As String) As Boolean
        Dim result As Boolean
        Dim oImp As ahImpersonation = New ahImpersonation()
        oImp.Impersonate(AccountName, Password, bLogonAsService)
        Try
            'just in case
            mScheduledTask = st.OpenTask("cyrefenAdHocTemp")

            If Not IsNothing(mScheduledTask) Then
                st.DeleteTask("cyrefenAdHocTemp")
            End If
        Catch
        End Try

        Try
            ' If even creating the task fails, the method returns here, before the Try block that
            ' deletes the temporary task.
            mScheduledTask = st.CreateTask("cyrefenAdHocTemp")
        Catch ex As Exception
            Message = ex.Message
            oImp.Depersonate()
            oImp = Nothing
            Return False
        End Try

        Try
            ' Account handling uses the same three cases as CreateTask, so the probe is saved with
            ' the same account setup the real task will receive.
            If AccountName = "" Then
                mScheduledTask.SetAccountInformation(AccountName, CStr(1))
            Else
                If AccountName = System.Environment.UserName Then
                    ' When the account is the process's own user name, the task is marked to run
                    ' only while that user is logged on before the credentials are set.
                    mScheduledTask.Flags = TaskFlags.RunOnlyIfLoggedOn
                    mScheduledTask.SetAccountInformation(AccountName, Password)
                Else
                    mScheduledTask.SetAccountInformation(AccountName, Password)
                End If
            End If

            Dim t As TaskScheduler.Trigger
            ' Date.Parse round-trips today's date through text; its hour is 0, so the one-time
            ' trigger is set for midnight today, giving the temporary task a schedule to save
            ' with.
            Dim date1 As Date = DateAdd(DateInterval.Hour, Date.Parse(Today()).Hour, Date.Parse(Today()).Date)
            t = New TaskScheduler.RunOnceTrigger(date1)

            mScheduledTask.Triggers.Add(t)

            Try
                mScheduledTask.Save()
                result = True
            Catch ex As Exception
                result = False
                ' An "Access is denied." error is replaced by a fuller explanation; any other save
                ' error passes its own message through.
                If (ex.Message.Contains("Access is denied.")) Then
                    Message = "Sorry, your role doesn't have enough permission to create a Windows Scheduled Task. Please verify that your username and password " &
                        vbCrLf & "are correct and your username has permission to create a Windows Scheduled Task." &
                        vbCrLf & "Please note that depending on your operating system, roles and user names may be case sensitive."
                Else
                    Message = ex.Message
                End If
            End Try
        Catch ex As Exception
            result = False
            ' Reached when setting the account or the trigger fails before the save is attempted.
            Message = "Unable to create a Windows Scheduled Task. Please verify that your username and password " &
                        vbCrLf & "are correct and your username has permission to create a Windows Scheduled Task." &
                        vbCrLf & "Please note that depending on your operating system, roles and user names may be case sensitive."
        Finally
            ' The temporary task is deleted whatever happened above, including after a successful
            ' save.
            st.DeleteTask("cyrefenAdHocTemp")
        End Try
        oImp.Depersonate()
        oImp = Nothing
        Return result
    End Function

    ''' <summary>
    ''' Creates a scheduled task for the given row. It first runs the permission probe and replaces
    ''' any task with the same name. The new task runs the runner with its .lgxtask path as the
    ''' parameter, and SaveTask then adds the trigger, writes the file and saves. Returns False with
    ''' Message set when the probe or creation fails.
    ''' </summary>
    Public Function CreateTask(ByVal taskData As SchedulerTaskData.TaskRow, ByVal Params As String, ByVal TaskName As String, ByRef Message As String, Optional ByVal sBaseURL As String = "") As Boolean
        Dim result As Boolean = False
        mTaskData = taskData

        If Not CanCreateTask(mTaskData.AccountName, mTaskData.Password, Message) Then
            ' A failed probe leaves the function with its default return value of False, with
            ' Message already set by CanCreateTask.
            Exit Function
        End If


        Dim oImp As ahImpersonation = New ahImpersonation
        oImp.Impersonate(mTaskData.AccountName, mTaskData.Password, bLogonAsService)

        'just in case
        mScheduledTask = st.OpenTask(TaskName)
        ' An existing task with this name is deleted so that CreateTask can create it fresh.
        If Not IsNothing(mScheduledTask) Then
            st.DeleteTask(TaskName)
        End If

        ' The name is recorded in the row before SaveTask runs, so the caller's row holds the
        ' final task name.
        mTaskData.TaskName = TaskName

        Try
            mScheduledTask = st.CreateTask(TaskName)
        Catch ex As Exception
            Message = ex.Message
            result = False
            oImp.Depersonate()
            oImp = Nothing
            Exit Function
        End Try
        mScheduledTask.ApplicationName = rdRunTaskPath
        CheckDirectory(ahSchedulerPath)
        ' The runner receives the path of this task's parameter file, for example the scheduler
        ' folder followed by "\Weekly Sales.lgxtask".
        mScheduledTask.Parameters = ahSchedulerPath & "\" & TaskName & ".lgxtask"

        mScheduledTask.Comment = ""
        mScheduledTask.Creator = "Creator"
        mScheduledTask.WorkingDirectory = ""

        ' An empty account gets the literal password "1"; the process's own user also gets the
        ' run-only-if-logged-on flag, and any other account is set directly.
        Select Case mTaskData.AccountName
            Case ""
                mScheduledTask.SetAccountInformation(mTaskData.AccountName, CStr(1))
            Case System.Environment.UserName
                mScheduledTask.Flags = TaskFlags.RunOnlyIfLoggedOn
                mScheduledTask.SetAccountInformation(mTaskData.AccountName, mTaskData.Password)
            Case Else
                mScheduledTask.SetAccountInformation(mTaskData.AccountName, mTaskData.Password)
        End Select

        ' Every created task gets these idle wait settings and high process priority.
        mScheduledTask.IdleWaitDeadlineMinutes = 20
        mScheduledTask.IdleWaitMinutes = 10
        mScheduledTask.Priority = System.Diagnostics.ProcessPriorityClass.High
        ' SaveTask impersonates the same account again and writes the .lgxtask file named after
        ' the task.
        result = SaveTask(Params, Message, sBaseURL)

        oImp.Depersonate()
        oImp = Nothing
        Return result
    End Function

    ''' <summary>
    ''' Applies an edited row to an existing task, opened under the row's account. If the task's
    ''' stored account differs, the task is deleted and rebuilt through CreateTask. Otherwise only
    ''' the first trigger is replaced, or disabled for frequency 4. Returns False with Message set
    ''' when the task cannot be found.
    ''' </summary>
    Public Function UpdateTask(ByVal taskData As SchedulerTaskData.TaskRow, ByVal Params As String, ByRef Message As String, Optional ByVal sBaseURL As String = "") As Boolean
        Dim result As Boolean = False
        mTaskData = taskData

        Dim oImp As ahImpersonation = New ahImpersonation
        oImp.Impersonate(mTaskData.AccountName, mTaskData.Password, bLogonAsService)

        mScheduledTask = st.OpenTask(mTaskData.TaskName)
        If IsNothing(mScheduledTask) Then
            Message = "Unable to find the Windows Scheduled Task " & mTaskData.TaskName & "."
            oImp.Depersonate()
            oImp = Nothing
            Return False
        End If
        ' The account comparison ignores case; only a real change of account forces the delete and
        ' re-create.
        If mScheduledTask.AccountName.ToLower(CultureInfo.InvariantCulture) <> mTaskData.AccountName.ToLower(CultureInfo.InvariantCulture) Then
            'Delete task and recreate with new account information.
            Dim taskName As String
            taskName = mTaskData.TaskName
            ' DeleteTask uses the scheduler account and also removes the .lgxtask file, which
            ' CreateTask then writes again.
            DeleteTask(taskName)
            result = CreateTask(taskData, Params, taskName, Message, sBaseURL)
        Else
            If mScheduledTask.Triggers.Count > 0 Then
                ' For "Never", the first trigger is disabled and the task saved without rewriting
                ' the .lgxtask file or the parameters.
                If mTaskData.Frequency = 4 Then
                    Try

                        mScheduledTask.Triggers.Item(0).Disabled = True
                        mScheduledTask.Save()
                        result = True
                    Catch ex As Exception
                        result = False
                        Message = ex.Message
                    End Try
                Else
                    ' The first trigger is removed before SaveTask adds its replacement, so the
                    ' task keeps the same trigger count; any later triggers stay unchanged.
                    mScheduledTask.Triggers.Remove(mScheduledTask.Triggers.Item(0))
                    result = SaveTask(Params, Message, sBaseURL)
                End If
            Else
                ' A task without triggers simply gets the new trigger from SaveTask.
                result = SaveTask(Params, Message, sBaseURL)
            End If
        End If

        oImp.Depersonate()
        oImp = Nothing
        Return result
    End Function

    ''' <summary>
    ''' Adds a trigger built from mTaskData to mScheduledTask, writes the .lgxtask parameter file
    ''' and saves the task enabled. Both fields must already be set by CreateTask or UpdateTask.
    ''' Returns False with Message set when the save fails.
    ''' </summary>
    Private Function SaveTask(ByVal Params As String, ByRef Message As String, Optional ByVal sBaseURL As String = "") As Boolean
        Dim oImp As ahImpersonation = New ahImpersonation
        oImp.Impersonate(mTaskData.AccountName, mTaskData.Password, bLogonAsService)
        Dim result As Boolean = False
        Dim t As TaskScheduler.Trigger

        Dim Jan As Boolean = mTaskData.Jan
        Dim Feb As Boolean = mTaskData.Feb
        Dim Mar As Boolean = mTaskData.Mar
        Dim Apr As Boolean = mTaskData.Apr
        Dim May As Boolean = mTaskData.May
        Dim Jun As Boolean = mTaskData.Jun
        Dim Jul As Boolean = mTaskData.Jul
        Dim Aug As Boolean = mTaskData.Aug
        Dim Sep As Boolean = mTaskData.Sep
        Dim Oct As Boolean = mTaskData.Oct
        Dim Nov As Boolean = mTaskData.Nov
        Dim Dec As Boolean = mTaskData.Dec
        ' The mask starts at zero and gains one flag per checked month, so Jan and Dec give
        ' January Or December. With no month checked it stays zero and is passed to the monthly
        ' triggers as is.
        Dim months As ahUtility.MonthsOfTheYear

        If Jan Then
            months = months Or ahUtility.MonthsOfTheYear.January
        End If
        If Feb Then
            months = months Or ahUtility.MonthsOfTheYear.February
        End If
        If Mar Then
            months = months Or ahUtility.MonthsOfTheYear.March
        End If
        If Apr Then
            months = months Or ahUtility.MonthsOfTheYear.April
        End If
        If May Then
            months = months Or ahUtility.MonthsOfTheYear.May
        End If
        If Jun Then
            months = months Or ahUtility.MonthsOfTheYear.June
        End If
        If Jul Then
            months = months Or ahUtility.MonthsOfTheYear.July
        End If
        If Aug Then
            months = months Or ahUtility.MonthsOfTheYear.August
        End If
        If Sep Then
            months = months Or ahUtility.MonthsOfTheYear.September
        End If
        If Oct Then
            months = months Or ahUtility.MonthsOfTheYear.October
        End If
        If Nov Then
            months = months Or ahUtility.MonthsOfTheYear.November
        End If
        If Dec Then
            months = months Or ahUtility.MonthsOfTheYear.December
        End If

        Select Case mTaskData.Frequency
            Case 0 'OnceOnly
                'Offset the task start hour by the server start hour to convert to UTC
                Dim date1 As Date = DateAdd(DateInterval.Hour, Date.Parse(mTaskData.StartTime).Hour, Date.Parse(mTaskData.StartDate).Date)
                date1 = DateAdd(DateInterval.Minute, Date.Parse(mTaskData.StartTime).Minute, date1)
                t = New TaskScheduler.RunOnceTrigger(date1)

                ' A non-empty end date is converted with the current culture; an empty one clears
                ' HasEndDate. The same pattern repeats for every trigger type below.
                If mTaskData.EndDate <> "" Then
                    t.EndDate = CType(mTaskData.EndDate, Date)
                Else
                    t.HasEndDate = False
                End If

                mScheduledTask.Triggers.Add(t)

            Case 1 'Daily
                ' Hour, minute and day interval are parsed from the row's text, so
                ' DailyEveryNthDay "1" gives a trigger that fires every day.
                t = New TaskScheduler.DailyTrigger(CType(Date.Parse(mTaskData.StartTime).Hour, Short), _
                                                   CType(Date.Parse(mTaskData.StartTime).Minute, Short), CType(mTaskData.DailyEveryNthDay, Short))
                t.BeginDate = Date.Parse(mTaskData.StartDate).Date
                If mTaskData.EndDate <> "" Then
                    t.EndDate = CType(mTaskData.EndDate, Date)
                Else
                    t.HasEndDate = False
                End If
                t.DurationMinutes = mTaskData.DurationMinutes
                t.IntervalMinutes = mTaskData.IntervalMinutes
                mScheduledTask.Triggers.Add(t)

            Case 2 'Weekly
                If mTaskData.WeekDays = 0 Then
                    mTaskData.WeekDays = DaysOfTheWeek.Monday 'Monday if nothing is selected (to keep it from blowing up.
                End If

                ' The WeekDays flags are passed as the day mask and WeeklyEveryNthWeek as the week
                ' interval.
                t = New TaskScheduler.WeeklyTrigger(Date.Parse(mTaskData.StartTime).Hour, Date.Parse(mTaskData.StartTime).Minute, CType(mTaskData.WeekDays, Short), CType(mTaskData.WeeklyEveryNthWeek, Short))
                t.BeginDate = Date.Parse(mTaskData.StartDate).Date

                If mTaskData.EndDate <> "" Then
                    t.EndDate = CType(mTaskData.EndDate, Date)
                Else
                    t.HasEndDate = False
                End If
                t.DurationMinutes = mTaskData.DurationMinutes
                t.IntervalMinutes = mTaskData.IntervalMinutes
                mScheduledTask.Triggers.Add(t)

            Case 3 'Monthly
                Select Case mTaskData.MonthlyChoice
                    Case braviRen.MonthlyChoice.DayOfWeek
                        Dim DOW As DayOfWeek
                        ' Converts the 0-based Monday-first index back to a DaysOfTheWeek flag,
                        ' the inverse of the mapping in GetTaskData; an index outside 0 to 6
                        ' leaves DOW at 0.
                        Select Case mTaskData.MonthlyDayOfWeek
                            Case 0 'Monday
                                DOW = DaysOfTheWeek.Monday
                            Case 1 'Tuesday
                                DOW = DaysOfTheWeek.Tuesday
                            Case 2 'Wednesday
                                DOW = DaysOfTheWeek.Wednesday
                            Case 3 'Thursday
                                DOW = DaysOfTheWeek.Thursday
                            Case 4 'Friday
                                DOW = DaysOfTheWeek.Friday
                            Case 5 'Saturday
                                DOW = DaysOfTheWeek.Saturday
                            Case 6 'Sunday
                                DOW = DaysOfTheWeek.Sunday
                        End Select
                        ' The stored occurrence is 0-based and the trigger's 1-based, so 1 becomes
                        ' 2, the second week.
                        t = New TaskScheduler.MonthlyDOWTrigger(Date.Parse(mTaskData.StartTime).Hour, Date.Parse(mTaskData.StartTime).Minute, CType(DOW, Short), mTaskData.MonthlyNthOccurrence + 1, months)
                        t.BeginDate = Date.Parse(mTaskData.StartDate).Date

                        If mTaskData.EndDate <> "" Then
                            t.EndDate = CType(mTaskData.EndDate, Date)
                        Else
                            t.HasEndDate = False
                        End If
                        t.DurationMinutes = mTaskData.DurationMinutes
                        t.IntervalMinutes = mTaskData.IntervalMinutes
                        mScheduledTask.Triggers.Add(t)

                    Case braviRen.MonthlyChoice.Day
                        ' The array has 32 elements, indices 0 to 31; only index 1 receives the
                        ' chosen day and all other entries stay 0.
                        Dim days(31) As Integer
                        days(1) = CType(mTaskData.MonthlyDay, Integer)
                        t = New TaskScheduler.MonthlyTrigger(Date.Parse(mTaskData.StartTime).Hour, Date.Parse(mTaskData.StartTime).Minute, days, months)
                        t.BeginDate = Date.Parse(mTaskData.StartDate).Date
                        If mTaskData.EndDate <> "" Then
                            t.EndDate = CType(mTaskData.EndDate, Date)
                        Else
                            t.HasEndDate = False
                        End If
                        t.DurationMinutes = mTaskData.DurationMinutes
                        t.IntervalMinutes = mTaskData.IntervalMinutes
                        mScheduledTask.Triggers.Add(t)

                End Select

            ' No trigger is added for "Never"; the file is still written and the task saved below.
            Case 4 'Never
        End Select
        Dim params2 As String = String.Empty
        ' Output formats become the TaskID written to the parameter file. Codes 5 through 9 all
        ' map to "ArchiveReport", and any other code leaves TaskID empty.
        Select Case mTaskData.OutputFormat
            Case ahUtility.OutputFormats.HTML
                params2 = "SendHTMLReport"
            Case ahUtility.OutputFormats.PDF
                params2 = "SendPDFReport"
            Case ahUtility.OutputFormats.Excel
                params2 = "SendExcelReport"
            Case ahUtility.OutputFormats.Word
                params2 = "SendWordReport"
            Case ahUtility.OutputFormats.CSV
                params2 = "SendCSVReport"
            Case 5 'ArchiveReport or 6 for the ArchiveXMLData format, 7 for Cube XLS Format or 8 for XBRL
                params2 = "ArchiveReport"
            Case 6, 7, 8, 9
                params2 = "ArchiveReport"
        End Select

        If String.IsNullOrEmpty(sBaseURL) Then
            ' Without a supplied base URL, the current web request's URL is used, so this path
            ' needs an active HTTP request.
            sBaseURL = sGetBaseURL()
        End If
        Dim paramXML As String

        ' For HTML output this produces a ProcessTask element with TaskID "SendHTMLReport" and the
        ' base URL. Params is inserted verbatim on its own line, so it must be well-formed XML for
        ' GetTaskProcessXML to load the file later.
        paramXML = String.Format("<ProcessTask ProcessFile=""Scheduled"" TaskID=""{0}"" URL=""{1}"">", params2, sBaseURL)
        paramXML &= ControlChars.CrLf & ControlChars.Tab & Params
        paramXML &= ControlChars.CrLf & "</ProcessTask>"
        CheckDirectory(ahSchedulerPath)
        ' CreateText overwrites any existing file of the same name, so each save replaces the
        ' previous parameters.
        Dim sw As IO.StreamWriter = IO.File.CreateText(ahSchedulerPath & "\" & mScheduledTask.Name & ".lgxtask")
        sw.Write(paramXML)
        sw.Flush()
        sw.Close()

        Try
            ' Every save enables the task, so saving through here undoes an earlier DisableTask.
            mScheduledTask.Disabled = False
            mScheduledTask.Save()
            result = True
        Catch ex As Exception
            Message = ex.Message
            result = False
        End Try

        oImp.Depersonate()
        oImp = Nothing
        Return result
    End Function

    ''' <summary>
    ''' Loads a task's .lgxtask file and returns its ProcessTask element. If loading fails, for
    ''' example because the file is missing or holds invalid XML, a new empty ProcessTask element is
    ''' returned instead, so lookups of its children find nothing.
    ''' </summary>
    Public Function GetTaskProcessXML(ByVal TaskName As String) As XmlElement
        Dim xmlDoc As New XmlDocument
        ' With no resolver, external resources referenced by the file are not fetched during
        ' loading.
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.Load(ahSchedulerPath & "\" & TaskName & ".lgxtask")

            Return CType(xmlDoc.SelectSingleNode("//ProcessTask"), XmlElement)
        Catch ex As Exception
            Return xmlDoc.CreateElement("ProcessTask")
        End Try
    End Function

    ''' <summary>
    ''' Deletes the task under the scheduler account, then, after ending impersonation, removes its
    ''' .lgxtask file under the original identity.
    ''' </summary>
    Public Sub DeleteTask(ByVal TaskName As String)
        Dim SchedulerAccountName As String
        Dim SchedulerPassword As String
        ' Logon using the ScheduledTasks impersonate prop
        If String.IsNullOrEmpty(sSchedulerAccountName) Then
            Dim s As ahSettings = ahUtility.NewSettings()

            SchedulerAccountName = s.SchedulerAcct
            SchedulerPassword = s.SchedulerPassword
        Else
            SchedulerAccountName = sSchedulerAccountName
            SchedulerPassword = sSchedulerPassword
        End If

        Dim oImp As ahImpersonation = New ahImpersonation
        oImp.Impersonate(SchedulerAccountName, SchedulerPassword, bLogonAsService)

        st.DeleteTask(TaskName)
        oImp.Depersonate()
        Dim sFile As New FileManager
        sFile.DeleteScheduleTaskFile(TaskName & ".lgxtask", ahSchedulerPath)
    End Sub

    ''' <summary>
    ''' Sets the task's Disabled flag and saves it. The Finally block ends impersonation even when
    ''' opening or saving the task throws.
    ''' </summary>
    Public Sub DisableTask(ByVal TaskName As String, ByVal bDisabled As Boolean)
        Dim SchedulerAccountName As String
        Dim SchedulerPassword As String
        ' Logon using the ScheduledTasks impersonate prop
        If String.IsNullOrEmpty(sSchedulerAccountName) Then
            Dim s As ahSettings = ahUtility.NewSettings()

            SchedulerAccountName = s.SchedulerAcct
            SchedulerPassword = s.SchedulerPassword
        Else
            SchedulerAccountName = sSchedulerAccountName
            SchedulerPassword = sSchedulerPassword
        End If

        Dim oImp As ahImpersonation = New ahImpersonation
        oImp.Impersonate(SchedulerAccountName, SchedulerPassword, bLogonAsService)
        Try
            Dim t As Task
            t = st.OpenTask(TaskName)
            t.Disabled = bDisabled
            t.Save()
        Finally
            oImp.Depersonate()
            oImp = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Starts the named task immediately under the scheduler account. When the task cannot be
    ''' opened, impersonation is ended and an ArgumentException is thrown.
    ''' </summary>
    Public Sub RunTask(ByVal TaskName As String)
        Dim SchedulerAccountName As String
        Dim SchedulerPassword As String
        ' Logon using the ScheduledTasks impersonate prop
        If String.IsNullOrEmpty(sSchedulerAccountName) Then
            Dim s As ahSettings = ahUtility.NewSettings()

            SchedulerAccountName = s.SchedulerAcct
            SchedulerPassword = s.SchedulerPassword
        Else
            SchedulerAccountName = sSchedulerAccountName
            SchedulerPassword = sSchedulerPassword
        End If

        Dim oImp As ahImpersonation = New ahImpersonation
        oImp.Impersonate(SchedulerAccountName, SchedulerPassword, bLogonAsService)
        Dim oTask As Task = st.OpenTask(TaskName)
        If IsNothing(oTask) Then
            oImp.Depersonate()
            Throw New ArgumentException("Unable to find the Windows Scheduled Task " & TaskName & ".")
        End If
        oTask.Run()
        oTask.Close()
        oImp.Depersonate()
    End Sub

    ''' <summary>
    ''' Returns the current request URL up to, but not including, its last "/ahReport/" segment. The
    ''' request URL must contain that segment for the cut to succeed.
    ''' </summary>
    Private Shared Function sGetBaseURL() As String
        Dim url As String = HttpContext.Current.Request.Url.ToString
        url = url.Substring(0, url.LastIndexOf("/ahReport/"))
        Return url
    End Function

    ''' <summary>
    ''' Creates the folder, including any missing parent folders, when it does not exist yet.
    ''' </summary>
    Private Sub CheckDirectory(ByVal sPath As String)
        If Not IO.Directory.Exists(sPath) Then IO.Directory.CreateDirectory(sPath)
    End Sub

    ''' <summary>
    ''' Builds the object from settings alone. An empty server name gives a local scheduler
    ''' connection with bLogonAsService False; otherwise it connects to that server with
    ''' bLogonAsService True. The credential fields stay empty, so each method reads the settings
    ''' again.
    ''' </summary>
    Public Sub New(ByVal MetadataConnection As DatabaseConnection)
        Dim s As ahSettings = ahUtility.NewSettings()

        Dim SchedulerAccountName As String = s.SchedulerAcct
        Dim SchedulerPassword As String = s.SchedulerPassword
        Dim SchedulerServerName As String = s.WinSchedServer

        If String.IsNullOrEmpty(SchedulerServerName) Then
            bLogonAsService = False
        Else
            bLogonAsService = True
        End If

        DBInfo = New ahMetadata(MetadataConnection)
        If String.IsNullOrEmpty(SchedulerServerName) Then
            st = New TaskScheduler.ScheduledTasks(SchedulerAccountName, SchedulerPassword)
        Else
            st = New TaskScheduler.ScheduledTasks(SchedulerServerName, SchedulerAccountName, SchedulerPassword)
        End If
        ' A configured runner folder gets "\rdRunTask.exe" appended; without one, the instance's
        ' bin folder is used.
        Dim settingValue As String = s.GetConstant("rdRunTaskPath", -1)
        If String.IsNullOrEmpty(settingValue) Then
            rdRunTaskPath = ahUtility.GetInstancePhysicalPath() & "\bin\rdRunTask.exe"
        Else
            rdRunTaskPath = settingValue & "\rdRunTask.exe"
        End If

        ' A configured scheduler folder is used as given; without one, the instance's ahScheduler
        ' folder is used.
        settingValue = s.GetConstant("ahSchedulerPath", -1)
        If String.IsNullOrEmpty(settingValue) Then
            ahSchedulerPath = ahUtility.GetInstancePhysicalPath() & "\ahScheduler"
        Else
            ahSchedulerPath = settingValue
        End If

    End Sub

    ''' <summary>
    ''' Builds the object with explicit credentials and an optional server. The credentials are
    ''' stored so later methods impersonate this account instead of the one in settings, while the
    ''' runner and scheduler paths are still read from settings.
    ''' </summary>
    Public Sub New(ByVal MetadataConnection As DatabaseConnection, ByVal sAccountName As String, ByVal sPassword As String, Optional ByVal sServerName As String = "")
        Dim s As ahSettings = ahUtility.NewSettings()

        If String.IsNullOrEmpty(sServerName) Then
            bLogonAsService = False
        Else
            bLogonAsService = True
        End If

        ' Storing these makes every later String.IsNullOrEmpty check choose the passed account
        ' over the settings, unless an empty account was passed.
        sSchedulerAccountName = sAccountName
        sSchedulerPassword = sPassword

        DBInfo = New ahMetadata(MetadataConnection)
        If String.IsNullOrEmpty(sServerName) Then
            st = New TaskScheduler.ScheduledTasks(sAccountName, sPassword)
        Else
            st = New TaskScheduler.ScheduledTasks(sServerName, sAccountName, sPassword)
        End If
        Dim settingValue As String = s.GetConstant("rdRunTaskPath", -1)
        If String.IsNullOrEmpty(settingValue) Then
            rdRunTaskPath = ahUtility.GetInstancePhysicalPath() & "\bin\rdRunTask.exe"
        Else
            rdRunTaskPath = settingValue & "\rdRunTask.exe"
        End If

        settingValue = s.GetConstant("ahSchedulerPath", -1)
        If String.IsNullOrEmpty(settingValue) Then
            ahSchedulerPath = ahUtility.GetInstancePhysicalPath() & "\ahScheduler"
        Else
            ahSchedulerPath = settingValue
        End If

    End Sub

End Class
