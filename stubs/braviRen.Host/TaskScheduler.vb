' Stand-in for the old (version 1) Windows Task Scheduler wrapper library, namespace TaskScheduler,
' which WinSchedulerInfo drives. The Windows Task Scheduler does not exist here: each task and its
' triggers are kept as one XML file per task in a folder for the machine named (or "localhost"),
' under the user's local application data. Nothing is ever executed; Run only records the run time.
Imports System.IO
Imports System.Xml.Linq

Namespace TaskScheduler

    ''' <summary>
    ''' ScheduledTasks maps each task name to a ".job" XML file in its machine folder. OpenTask
    ''' builds a Task from that file, CreateTask builds one from an empty element, and only Save
    ''' writes a task back. Each trigger is written by ToXml plus its WriteSettings and read back by
    ''' FromXml according to its Type number. Next run times are worked out locally: NextRunTime
    ''' asks each enabled trigger for NextRunAfter(now) and keeps the earliest, and each trigger
    ''' type decides day by day in RunsOn.
    ''' </summary>
    <Flags()> Public Enum TaskFlags
        None = 0
        RunOnlyIfLoggedOn = &H2000
    End Enum

    ''' <summary>The scheduled tasks of one machine.</summary>
    Public Class ScheduledTasks
        Private ReadOnly myFolder As String

        Public Sub New(ByVal accountName As String, ByVal password As String)
            Me.New("", accountName, password)
        End Sub

        Public Sub New(ByVal machineName As String, ByVal accountName As String, ByVal password As String)
            If String.IsNullOrEmpty(machineName) Then machineName = "localhost"
            ' A machine name here only picks a local folder under the current user's profile
            ' rather than reaching that computer, and the account name and password given are not
            ' used.
            myFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TaskScheduler", machineName)
            Directory.CreateDirectory(myFolder)
        End Sub

        ''' <summary>Names of the stored tasks, each with the ".job" suffix.</summary>
        Public Function GetTaskNames() As String()
            Return Directory.GetFiles(myFolder, "*.job").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n).ToArray()
        End Function

        ''' <summary>The task of that name, or Nothing when there is none.</summary>
        Public Function OpenTask(ByVal name As String) As Task
            Dim file As String = TaskFile(name)
            If Not IO.File.Exists(file) Then Return Nothing
            Return New Task(file, XElement.Load(file))
        End Function

        Public Function OpenTask(ByVal name As String, ByRef message As String) As Task
            Dim result As Task = OpenTask(name)
            message = If(result Is Nothing, "The task " & name & " does not exist.", "")
            Return result
        End Function

        ''' <summary>A new task, stored on its first Save. A name already taken is refused.</summary>
        Public Function CreateTask(ByVal name As String) As Task
            Dim file As String = TaskFile(name)
            If IO.File.Exists(file) Then Throw New ArgumentException("The task " & name & " already exists.")
            Return New Task(file, New XElement("Task"))
        End Function

        Public Function DeleteTask(ByVal name As String) As Boolean
            Dim file As String = TaskFile(name)
            If Not IO.File.Exists(file) Then Return False
            IO.File.Delete(file)
            Return True
        End Function

        Private Function TaskFile(ByVal name As String) As String
            If name.EndsWith(".job", StringComparison.OrdinalIgnoreCase) Then name = name.Substring(0, name.Length - 4)
            Return Path.Combine(myFolder, name & ".job")
        End Function
    End Class

    ''' <summary>One task: the program it would start, its account, its settings and triggers.</summary>
    Public Class Task
        Private ReadOnly myFile As String
        Public Property ApplicationName As String = ""
        Public Property Parameters As String = ""
        Public Property Comment As String = ""
        Public Property Creator As String = ""
        Public Property WorkingDirectory As String = ""
        Public Property Flags As TaskFlags
        Public Property Priority As System.Diagnostics.ProcessPriorityClass = System.Diagnostics.ProcessPriorityClass.Normal
        Public Property IdleWaitMinutes As Integer
        Public Property IdleWaitDeadlineMinutes As Integer
        Public Property Disabled As Boolean
        Public Property MostRecentRunTime As Date
        Public ReadOnly Property AccountName As String = ""
        Public ReadOnly Property Triggers As New TriggerList

        Friend Sub New(ByVal file As String, ByVal xml As XElement)
            myFile = file
            ApplicationName = CStr(xml.Attribute("ApplicationName"))
            Parameters = CStr(xml.Attribute("Parameters"))
            Comment = CStr(xml.Attribute("Comment"))
            Creator = CStr(xml.Attribute("Creator"))
            WorkingDirectory = CStr(xml.Attribute("WorkingDirectory"))
            _AccountName = If(CStr(xml.Attribute("AccountName")), "")
            Flags = CType(If(CType(xml.Attribute("Flags"), Integer?), 0), TaskFlags)
            Priority = CType(If(CType(xml.Attribute("Priority"), Integer?), CInt(Priority)), System.Diagnostics.ProcessPriorityClass)
            IdleWaitMinutes = If(CType(xml.Attribute("IdleWaitMinutes"), Integer?), 0)
            IdleWaitDeadlineMinutes = If(CType(xml.Attribute("IdleWaitDeadlineMinutes"), Integer?), 0)
            Disabled = If(CType(xml.Attribute("Disabled"), Boolean?), False)
            MostRecentRunTime = If(CType(xml.Attribute("MostRecentRunTime"), Date?), Date.MinValue)
            For Each triggerXml As XElement In xml.Elements("Trigger")
                Triggers.Add(Trigger.FromXml(triggerXml))
            Next
        End Sub

        ''' <summary>The task's name: its file name without ".job".</summary>
        Public ReadOnly Property Name As String
            Get
                Return Path.GetFileNameWithoutExtension(myFile)
            End Get
        End Property

        ''' <summary>The earliest coming run of the enabled triggers, or Date.MinValue for none.</summary>
        Public ReadOnly Property NextRunTime As Date
            Get
                If Disabled Then Return Date.MinValue
                Dim times = Triggers.Where(Function(t) Not t.Disabled).Select(Function(t) t.NextRunAfter(Date.Now)).Where(Function(d) d <> Date.MinValue).ToList()
                Return If(times.Count = 0, Date.MinValue, times.Min())
            End Get
        End Property

        ''' <summary>An empty account name means the system account; the password is not kept.</summary>
        Public Sub SetAccountInformation(ByVal accountName As String, ByVal password As String)
            _AccountName = accountName
        End Sub

        Public Sub Save()
            Dim xml As New XElement("Task",
                New XAttribute("ApplicationName", If(ApplicationName, "")), New XAttribute("Parameters", If(Parameters, "")),
                New XAttribute("Comment", If(Comment, "")), New XAttribute("Creator", If(Creator, "")),
                New XAttribute("WorkingDirectory", If(WorkingDirectory, "")), New XAttribute("AccountName", AccountName),
                New XAttribute("Flags", CInt(Flags)), New XAttribute("Priority", CInt(Priority)),
                New XAttribute("IdleWaitMinutes", IdleWaitMinutes), New XAttribute("IdleWaitDeadlineMinutes", IdleWaitDeadlineMinutes),
                New XAttribute("Disabled", Disabled), New XAttribute("MostRecentRunTime", MostRecentRunTime),
                Triggers.Select(Function(t) t.ToXml()))
            xml.Save(myFile)
        End Sub

        ''' <summary>Records a run now; the program is not started.</summary>
        Public Sub Run()
            MostRecentRunTime = Date.Now
            Save()
        End Sub

        ''' <summary>
        ''' Close does nothing here, whereas the real Task releases the underlying scheduler task
        ''' object; anything not saved is lost with the object.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class TriggerList
        Inherits System.Collections.ObjectModel.Collection(Of Trigger)
    End Class

    ''' <summary>
    ''' When a task runs: from BeginDate (and up to EndDate when HasEndDate) at StartHour:StartMinute,
    ''' repeated every IntervalMinutes for DurationMinutes. ThisTriggerType is 0 once, 1 daily,
    ''' 2 weekly, 3 monthly on days, 4 monthly on a day of a week.
    ''' </summary>
    Public MustInherit Class Trigger
        Private myEndDate As Date
        Public Property BeginDate As Date = Date.Today
        Public Property HasEndDate As Boolean
        Public Property Disabled As Boolean
        Public Property DurationMinutes As Integer
        Public Property IntervalMinutes As Integer
        Public Property StartHour As Integer
        Public Property StartMinute As Integer

        Public MustOverride ReadOnly Property ThisTriggerType As Integer

        ''' <summary>Setting an end date also sets HasEndDate.</summary>
        Public Property EndDate As Date
            Get
                Return myEndDate
            End Get
            Set(ByVal value As Date)
                myEndDate = value
                HasEndDate = True
            End Set
        End Property

        ''' <summary>Whether the trigger starts the task on this day (BeginDate and EndDate aside).</summary>
        Protected MustOverride Function RunsOn(ByVal day As Date) As Boolean

        Protected MustOverride Function Describe() As String

        ''' <summary>The first start time after the given moment, or Date.MinValue when none is left.</summary>
        Public Function NextRunAfter(ByVal moment As Date) As Date
            Dim day As Date = If(BeginDate.Date > moment.Date, BeginDate.Date, moment.Date)
            ' The scan stops after 1,831 days (0 to 366 × 5), so a run further off gives
            ' Date.MinValue. Only StartHour:StartMinute is tried on each day, so IntervalMinutes
            ' and DurationMinutes never add further starts, unlike the real scheduler, whose next
            ' run time counts repetitions.
            For i As Integer = 0 To 366 * 5
                If HasEndDate AndAlso day > EndDate.Date Then Exit For
                Dim start As Date = day.AddHours(StartHour).AddMinutes(StartMinute)
                If start > moment AndAlso RunsOn(day) Then Return start
                day = day.AddDays(1)
            Next
            Return Date.MinValue
        End Function

        Public Overrides Function ToString() As String
            Dim text As String = String.Format("{0} at {1:00}:{2:00} starting {3}", Describe(), StartHour, StartMinute, BeginDate.ToShortDateString())
            If HasEndDate Then text &= " ending " & EndDate.ToShortDateString()
            Return text
        End Function

        Friend Function ToXml() As XElement
            Dim xml As New XElement("Trigger", New XAttribute("Type", ThisTriggerType), New XAttribute("BeginDate", BeginDate),
                New XAttribute("HasEndDate", HasEndDate), New XAttribute("EndDate", myEndDate), New XAttribute("Disabled", Disabled),
                New XAttribute("DurationMinutes", DurationMinutes), New XAttribute("IntervalMinutes", IntervalMinutes),
                New XAttribute("StartHour", StartHour), New XAttribute("StartMinute", StartMinute))
            WriteSettings(xml)
            Return xml
        End Function

        Protected Overridable Sub WriteSettings(ByVal xml As XElement)
        End Sub

        Friend Shared Function FromXml(ByVal xml As XElement) As Trigger
            Dim hour As Integer = CInt(xml.Attribute("StartHour"))
            Dim minute As Integer = CInt(xml.Attribute("StartMinute"))
            Dim months As Short = CShort(If(CType(xml.Attribute("Months"), Integer?), 0))
            Dim result As Trigger
            Select Case CInt(xml.Attribute("Type"))
                Case 0
                    result = New RunOnceTrigger(CDate(xml.Attribute("BeginDate")).AddHours(hour).AddMinutes(minute))
                Case 1
                    result = New DailyTrigger(CShort(hour), CShort(minute), CShort(CInt(xml.Attribute("DaysInterval"))))
                Case 2
                    result = New WeeklyTrigger(hour, minute, CShort(CInt(xml.Attribute("WeekDays"))), CShort(CInt(xml.Attribute("WeeksInterval"))))
                Case 3
                    Dim days As Integer() = CStr(xml.Attribute("Days")).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(d) CInt(d)).ToArray()
                    result = New MonthlyTrigger(hour, minute, days, months)
                Case Else
                    result = New MonthlyDOWTrigger(hour, minute, CShort(CInt(xml.Attribute("WeekDays"))), CInt(xml.Attribute("WhichWeeks")), months)
            End Select
            result.BeginDate = CDate(xml.Attribute("BeginDate"))
            result.myEndDate = CDate(xml.Attribute("EndDate"))
            result.HasEndDate = CBool(xml.Attribute("HasEndDate"))
            result.Disabled = CBool(xml.Attribute("Disabled"))
            result.DurationMinutes = CInt(xml.Attribute("DurationMinutes"))
            result.IntervalMinutes = CInt(xml.Attribute("IntervalMinutes"))
            Return result
        End Function

        ''' <summary>Whether the bit for this day of the week (Sunday 1 … Saturday 64) is set.</summary>
        Protected Shared Function HasWeekDay(ByVal weekDays As Short, ByVal day As Date) As Boolean
            Return (weekDays And (1 << CInt(day.DayOfWeek))) <> 0
        End Function

        ''' <summary>Whether the bit for this month (January 1 … December 2048) is set.</summary>
        Protected Shared Function HasMonth(ByVal months As Short, ByVal day As Date) As Boolean
            Return (months And (1 << (day.Month - 1))) <> 0
        End Function
    End Class

    Public Class RunOnceTrigger
        Inherits Trigger

        Public Sub New(ByVal runTime As Date)
            BeginDate = runTime.Date
            StartHour = runTime.Hour
            StartMinute = runTime.Minute
        End Sub

        Public Overrides ReadOnly Property ThisTriggerType As Integer
            Get
                Return 0
            End Get
        End Property

        Protected Overrides Function RunsOn(ByVal day As Date) As Boolean
            Return day = BeginDate.Date
        End Function

        Protected Overrides Function Describe() As String
            Return "Once"
        End Function
    End Class

    Public Class DailyTrigger
        Inherits Trigger
        Public Property DaysInterval As Short

        Public Sub New(ByVal hour As Short, ByVal minute As Short, ByVal daysInterval As Short)
            StartHour = hour
            StartMinute = minute
            Me.DaysInterval = Math.Max(daysInterval, 1S)
        End Sub

        Public Overrides ReadOnly Property ThisTriggerType As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function RunsOn(ByVal day As Date) As Boolean
            Return (day - BeginDate.Date).Days Mod DaysInterval = 0
        End Function

        Protected Overrides Function Describe() As String
            Return "Every " & DaysInterval & " day(s)"
        End Function

        Protected Overrides Sub WriteSettings(ByVal xml As XElement)
            xml.Add(New XAttribute("DaysInterval", DaysInterval))
        End Sub
    End Class

    Public Class WeeklyTrigger
        Inherits Trigger
        Public Property WeekDays As Short
        Public Property WeeksInterval As Short

        Public Sub New(ByVal hour As Integer, ByVal minute As Integer, ByVal weekDays As Short, ByVal weeksInterval As Short)
            StartHour = hour
            StartMinute = minute
            Me.WeekDays = weekDays
            Me.WeeksInterval = Math.Max(weeksInterval, 1S)
        End Sub

        Public Overrides ReadOnly Property ThisTriggerType As Integer
            Get
                Return 2
            End Get
        End Property

        Protected Overrides Function RunsOn(ByVal day As Date) As Boolean
            Dim firstWeek As Date = BeginDate.Date.AddDays(-CInt(BeginDate.DayOfWeek))
            Return HasWeekDay(WeekDays, day) AndAlso ((day - firstWeek).Days \ 7) Mod WeeksInterval = 0
        End Function

        Protected Overrides Function Describe() As String
            Return "Every " & WeeksInterval & " week(s)"
        End Function

        Protected Overrides Sub WriteSettings(ByVal xml As XElement)
            xml.Add(New XAttribute("WeekDays", WeekDays), New XAttribute("WeeksInterval", WeeksInterval))
        End Sub
    End Class

    Public Class MonthlyTrigger
        Inherits Trigger
        Private ReadOnly myDays As Integer()
        Public Property Months As Short

        ''' <summary>Days outside 1 to 31 in the list are ignored.</summary>
        Public Sub New(ByVal hour As Integer, ByVal minute As Integer, ByVal days As Integer(), ByVal months As Short)
            StartHour = hour
            StartMinute = minute
            myDays = days.Where(Function(d) d >= 1 AndAlso d <= 31).Distinct().OrderBy(Function(d) d).ToArray()
            Me.Months = months
        End Sub

        ''' <summary>The days of the month it runs on, in order.</summary>
        Public ReadOnly Property Days As Integer()
            Get
                Return myDays
            End Get
        End Property

        Public Overrides ReadOnly Property ThisTriggerType As Integer
            Get
                Return 3
            End Get
        End Property

        Protected Overrides Function RunsOn(ByVal day As Date) As Boolean
            Return HasMonth(Months, day) AndAlso myDays.Contains(day.Day)
        End Function

        Protected Overrides Function Describe() As String
            Return "Monthly on day " & String.Join(", ", myDays)
        End Function

        Protected Overrides Sub WriteSettings(ByVal xml As XElement)
            xml.Add(New XAttribute("Days", String.Join(",", myDays)), New XAttribute("Months", Months))
        End Sub
    End Class

    Public Class MonthlyDOWTrigger
        Inherits Trigger
        Public Property WeekDays As Short
        Public Property WhichWeeks As Integer
        Public Property Months As Short

        ''' <summary>WhichWeeks is 1 to 4 for the first to fourth such day of the month, 5 for the last.</summary>
        Public Sub New(ByVal hour As Integer, ByVal minute As Integer, ByVal daysOfTheWeek As Short, ByVal whichWeeks As Integer, ByVal months As Short)
            StartHour = hour
            StartMinute = minute
            WeekDays = daysOfTheWeek
            Me.WhichWeeks = whichWeeks
            Me.Months = months
        End Sub

        Public Overrides ReadOnly Property ThisTriggerType As Integer
            Get
                Return 4
            End Get
        End Property

        Protected Overrides Function RunsOn(ByVal day As Date) As Boolean
            If Not HasMonth(Months, day) OrElse Not HasWeekDay(WeekDays, day) Then Return False
            If WhichWeeks >= 5 Then Return day.AddDays(7).Month <> day.Month
            Return (day.Day - 1) \ 7 + 1 = WhichWeeks
        End Function

        Protected Overrides Function Describe() As String
            Return "Monthly on week " & WhichWeeks
        End Function

        Protected Overrides Sub WriteSettings(ByVal xml As XElement)
            xml.Add(New XAttribute("WeekDays", WeekDays), New XAttribute("WhichWeeks", WhichWeeks), New XAttribute("Months", Months))
        End Sub
    End Class

End Namespace
