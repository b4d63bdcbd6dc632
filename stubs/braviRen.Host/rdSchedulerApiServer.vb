' Stand-in for the remote scheduler server (rdSchedulerApiServer.rdScheduler) that
' GarlanixSchedulerInfo reaches over .NET Remoting at tcp://<server>:<port>/rdScheduler. The real
' server runs report tasks on other machines; this one keeps the tasks of its own process in
' memory, answers task queries, works out the next run time of each schedule and records "run now"
' requests as the last run time. Nothing is executed. Whoever plays the host publishes it:
'   ChannelServices.RegisterChannel(New TcpChannel(port), False)
'   RemotingServices.Marshal(New rdScheduler(passKey), "rdScheduler")
Imports System.Globalization
Imports System.Xml.Linq

Namespace rdSchedulerApiServer

    ''' <summary>Days of a weekly schedule, one bit each (Sunday 1 … Saturday 64).</summary>
    <Flags()> Public Enum WeekDayFlags
        Sunday = 1
        Monday = 2
        Tuesday = 4
        Wednesday = 8
        Thursday = 16
        Friday = 32
        Saturday = 64
    End Enum

    ''' <summary>The day of a monthly day-of-week schedule, as System.DayOfWeek numbers it.</summary>
    Public Enum DayOfWeekFlags
        Sunday = 0
        Monday = 1
        Tuesday = 2
        Wednesday = 3
        Thursday = 4
        Friday = 5
        Saturday = 6
    End Enum

    ''' <summary>Which such day of the month a monthly day-of-week schedule runs on.</summary>
    Public Enum NthOccurrenceFlags
        First = 0
        Second = 1
        Third = 2
        Fourth = 3
        Last = 4
    End Enum

    Public Class rdScheduler
        Inherits MarshalByRefObject

        Private ReadOnly myPassKey As String
        Private ReadOnly myTasks As New Dictionary(Of String, ScheduledTask)

        ''' <summary>The key the clients must set in PassKey before any other call.</summary>
        Public Sub New(ByVal passKey As String)
            myPassKey = passKey
        End Sub

        Public Property PassKey As String

        ''' <summary>Served for as long as the host runs.</summary>
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        ''' <summary>A new task of that application, with a new TaskID; it is kept on its first Save.</summary>
        Public Function CreateTask(ByVal applicationID As String) As ScheduledTask
            CheckPassKey()
            Return New ScheduledTask(Me, Guid.NewGuid().ToString(), applicationID)
        End Function

        Public Function GetTask(ByVal taskID As String) As ScheduledTask
            CheckPassKey()
            SyncLock myTasks
                If Not myTasks.ContainsKey(taskID) Then Throw New ArgumentException("Task " & taskID & " was not found.")
                Return myTasks(taskID)
            End SyncLock
        End Function

        Public Sub DeleteTask(ByVal taskID As String)
            CheckPassKey()
            SyncLock myTasks
                myTasks.Remove(taskID)
            End SyncLock
        End Sub

        ''' <summary>Records a run of the task now; the task itself is not run.</summary>
        Public Sub RunTaskNow(ByVal taskID As String)
            GetTask(taskID).TimeLastRun = Date.Now
        End Sub

        ''' <summary>
        ''' The kept tasks as &lt;Tasks&gt;&lt;Task TaskID TaskName ApplicationID CustomColumn1
        ''' IsDisabled/&gt;…&lt;/Tasks&gt;. The query &lt;Query ApplicationID TaskName/&gt; keeps
        ''' the tasks whose attributes equal the ones it gives; an empty query keeps all.
        ''' </summary>
        Public Function QueryTasks(ByVal query As String) As String
            CheckPassKey()
            Dim filters As IEnumerable(Of XAttribute) = If(String.IsNullOrEmpty(query), Enumerable.Empty(Of XAttribute)(), XElement.Parse(query).Attributes())
            Dim result As New XElement("Tasks")
            SyncLock myTasks
                For Each task As ScheduledTask In myTasks.Values
                    Dim taskXml As New XElement("Task", New XAttribute("TaskID", task.TaskID), New XAttribute("TaskName", If(task.TaskName, "")),
                        New XAttribute("ApplicationID", If(task.ApplicationID, "")), New XAttribute("CustomColumn1", If(task.CustomColumn1, "")),
                        New XAttribute("IsDisabled", task.IsDisabled))
                    If filters.All(Function(f) CStr(taskXml.Attribute(f.Name)) = f.Value) Then result.Add(taskXml)
                Next
            End SyncLock
            Return result.ToString()
        End Function

        Friend Sub Keep(ByVal task As ScheduledTask)
            CheckPassKey()
            SyncLock myTasks
                myTasks(task.TaskID) = task
            End SyncLock
        End Sub

        Private Sub CheckPassKey()
            If PassKey <> myPassKey Then Throw New UnauthorizedAccessException("The scheduler pass key is not valid.")
        End Sub

        ''' <summary>
        ''' One task: what it runs (ProcessXml), when (ScheduleXml, a &lt;Schedule Type StartDate
        ''' FirstRunTime …/&gt; element) and for which application.
        ''' </summary>
        Public Class ScheduledTask
            Inherits MarshalByRefObject

            Private ReadOnly myScheduler As rdScheduler
            Public ReadOnly Property TaskID As String
            Public Property TaskName As String
            Public Property ApplicationID As String
            Public Property CustomColumn1 As String
            Public Property ScheduleXml As String = "<Schedule />"
            Public Property ProcessXml As String
            Public Property IsDisabled As Boolean
            Public Property TimeLastRun As Date

            Friend Sub New(ByVal scheduler As rdScheduler, ByVal taskID As String, ByVal applicationID As String)
                myScheduler = scheduler
                _TaskID = taskID
                Me.ApplicationID = applicationID
            End Sub

            Public Overrides Function InitializeLifetimeService() As Object
                Return Nothing
            End Function

            Public Sub Save()
                myScheduler.Keep(Me)
            End Sub

            ''' <summary>The first run after now, or Date.MinValue when the task is disabled or has no run left.</summary>
            Public ReadOnly Property TimeNextRun As Date
                Get
                    If IsDisabled Then Return Date.MinValue
                    Dim schedule As XElement = XElement.Parse(ScheduleXml)
                    Dim type As String = CStr(schedule.Attribute("Type"))
                    If String.IsNullOrEmpty(type) OrElse schedule.Attribute("StartDate") Is Nothing Then Return Date.MinValue
                    Dim startDate As Date = Date.Parse(CStr(schedule.Attribute("StartDate")), CultureInfo.InvariantCulture).Date
                    Dim firstRun As TimeSpan = TimeSpan.Parse(If(CStr(schedule.Attribute("FirstRunTime")), "00:00:00"), CultureInfo.InvariantCulture)
                    Dim endText As String = CStr(schedule.Attribute("EndDate"))
                    Dim endDate As Date = If(String.IsNullOrEmpty(endText), Date.MaxValue.Date, Date.Parse(endText, CultureInfo.InvariantCulture).Date)
                    Dim day As Date = If(startDate > Date.Today, startDate, Date.Today)
                    While day <= endDate AndAlso day <= Date.Today.AddYears(5)
                        If day + firstRun > Date.Now AndAlso RunsOn(schedule, type, startDate, day) Then Return day + firstRun
                        day = day.AddDays(1)
                    End While
                    Return Date.MinValue
                End Get
            End Property

            ''' <summary>The schedule in words, e.g. "Daily every 1 day(s) at 08:00:00, starting 01/15/2025".</summary>
            Public ReadOnly Property NextRunPhrase As String
                Get
                    Dim schedule As XElement = XElement.Parse(ScheduleXml)
                    Dim phrase As String
                    Select Case CStr(schedule.Attribute("Type"))
                        Case "Once" : phrase = "Once"
                        Case "Daily" : phrase = "Daily every " & CStr(schedule.Attribute("RunEveryXDays")) & " day(s)"
                        Case "Weekly" : phrase = "Weekly every " & CStr(schedule.Attribute("RunEveryXWeeks")) & " week(s)"
                        Case "Monthly" : phrase = "Monthly on day " & CStr(schedule.Attribute("DayOfMonth"))
                        Case "MonthlyDayOfWeek"
                            phrase = "Monthly on the " & CType(CInt(schedule.Attribute("MonthlyNthOccurrence")), NthOccurrenceFlags).ToString().ToLowerInvariant() &
                                " " & CType(CInt(schedule.Attribute("MonthlyDayOfWeek")), DayOfWeek).ToString()
                        Case Else : Return "Never"
                    End Select
                    phrase &= " at " & CStr(schedule.Attribute("FirstRunTime")) & ", starting " & CStr(schedule.Attribute("StartDate"))
                    If schedule.Attribute("EndDate") IsNot Nothing Then phrase &= " and ending " & CStr(schedule.Attribute("EndDate"))
                    If IsDisabled Then phrase &= " (disabled)"
                    Return phrase
                End Get
            End Property

            Private Shared Function RunsOn(ByVal schedule As XElement, ByVal type As String, ByVal startDate As Date, ByVal day As Date) As Boolean
                Dim months As Integer = If(CType(schedule.Attribute("Months"), Integer?), &HFFF)
                Dim inMonth As Boolean = (months And (1 << (day.Month - 1))) <> 0
                Select Case type
                    Case "Once"
                        Return day = startDate
                    Case "Daily"
                        Return (day - startDate).Days Mod Math.Max(If(CType(schedule.Attribute("RunEveryXDays"), Integer?), 1), 1) = 0
                    Case "Weekly"
                        Dim weeks As Integer = Math.Max(If(CType(schedule.Attribute("RunEveryXWeeks"), Integer?), 1), 1)
                        Dim firstWeek As Date = startDate.AddDays(-CInt(startDate.DayOfWeek))
                        Return (CInt(schedule.Attribute("DaysOfWeek")) And (1 << CInt(day.DayOfWeek))) <> 0 AndAlso ((day - firstWeek).Days \ 7) Mod weeks = 0
                    Case "Monthly"
                        Return inMonth AndAlso day.Day = CInt(schedule.Attribute("DayOfMonth"))
                    Case "MonthlyDayOfWeek"
                        If Not inMonth OrElse CInt(day.DayOfWeek) <> CInt(schedule.Attribute("MonthlyDayOfWeek")) Then Return False
                        Dim nth As Integer = CInt(schedule.Attribute("MonthlyNthOccurrence"))
                        If nth = NthOccurrenceFlags.Last Then Return day.AddDays(7).Month <> day.Month
                        Return (day.Day - 1) \ 7 = nth
                    Case Else
                        Return False
                End Select
            End Function
        End Class
    End Class

End Namespace
