' Wraps a remote rdScheduler object, reached over .NET remoting TCP, to create, read, update,
' disable, run and list scheduled report tasks for one application code. Schedule settings move
' between an editable SchedulerTaskData.TaskRow and the scheduler's Schedule XML. SaveTask turns
' the row into that XML plus a ProcessTask document. GetTaskData and the two list methods parse
' the XML back into rows with localized frequency labels and culture-formatted dates. The
' mTaskData field is the shared working row: GetDefaultTaskData, GetTaskData, CreateTask and
' UpdateTask assign it, and SaveTask and TaskID read it, so one of those must run first.
Imports rdSchedulerApiServer
Imports System.Xml
Imports System.Web
Imports System.Runtime.Remoting.Channels.Tcp
''' <summary>
''' Instances hold a remoting proxy, a metadata accessor and the current working task row.
''' </summary>
<Serializable()> _
Public Class GarlanixSchedulerInfo

	''' <summary>
	''' Metadata accessor built from the connection given to either constructor; it supplies
	''' subscription details, report schedule lists and output formats.
	''' </summary>
	Private DBInfo As ahMetadata
	Private ahSchedulerPath As String = ""	'path of ahScheduler executable
	Private AppCode As String = ""

	''' <summary>
	''' Working row shared between calls; SaveTask builds the schedule from it, and the weekly
	''' branch there can write a default into its WeekDays field.
	''' </summary>
	Protected mTaskData As SchedulerTaskData.TaskRow

	Private Scheduler As rdScheduler		'the scheduler ref to schedule server
	Private sSchedulerServerName As String = "" 'the scheduler server name
	Private sSchedulerPort As String = ""	'the scheduler server port
	Private sSchedulerPassKey As String = ""	'the scheduler server passkey


	''' <summary>
	''' Reads server name, pass key and port from the settings object, with a hard-coded fallback
	''' for each one that is empty.
	''' </summary>
	Public Sub New(ByVal MetadataConnection As DatabaseConnection)
		Dim objSettings As ahSettings = ahUtility.NewSettings()
		Dim sSServerName As String = objSettings.GetGarlanixSchedulerValue("ServerName")
		If String.IsNullOrEmpty(sSServerName) Then sSServerName = "localhost"
		Dim sSPassKey As String = objSettings.GetGarlanixSchedulerValue("PassKey")
		If String.IsNullOrEmpty(sSPassKey) Then sSPassKey = "myKey"
		Dim sSPort As String = objSettings.GetGarlanixSchedulerValue("Port")
		If String.IsNullOrEmpty(sSPort) Then sSPort = "56112"
		Me.AppCode = objSettings.AppCode
		Me.DBInfo = New ahMetadata(MetadataConnection)


		'connect to the scheduler server
		Dim tcpChan As New TcpClientChannel
		' Activator.GetObject only builds a proxy for the rdScheduler endpoint at that host and
		' port; nothing here checks that the server is really there.
		Scheduler = CType(Activator.GetObject(GetType(rdSchedulerApiServer.rdScheduler), "tcp://" & sSServerName & ":" & sSPort & "/rdScheduler"), rdSchedulerApiServer.rdScheduler)
		' Any exception from setting PassKey is ignored, so construction succeeds even when the
		' server cannot be reached; IsConnected is the way to test the link afterwards.
		Try
			Scheduler.PassKey = sSPassKey
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Same setup as the settings-based constructor, but the server, key and port come from the
	''' arguments; each empty argument falls back to the same default, and the settings object
	''' supplies only AppCode.
	''' </summary>
	Public Sub New(ByVal MetadataConnection As DatabaseConnection, ByVal sServerName As String, ByVal sKey As String, ByVal sPort As String)
		Dim objSettings As ahSettings = ahUtility.NewSettings()
		If String.IsNullOrEmpty(sServerName) Then sServerName = "localhost"
		If String.IsNullOrEmpty(sKey) Then sKey = "myKey"
		If String.IsNullOrEmpty(sPort) Then sPort = "56112"

		Me.AppCode = objSettings.AppCode
		Me.DBInfo = New ahMetadata(MetadataConnection)

		'connect to the scheduler server
		Dim tcpChan As New TcpClientChannel
		Scheduler = CType(Activator.GetObject(GetType(rdSchedulerApiServer.rdScheduler), "tcp://" & sServerName & ":" & sPort & "/rdScheduler"), rdSchedulerApiServer.rdScheduler)
		Try
			Scheduler.PassKey = sKey
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>Determines whether the server is available or not.</summary>
	''' <param name="errMsg">If there is a server connection error, this will contain the server exception's error message.</param>
	''' <returns>True if connection to server is successful.</returns>
	Public Function IsConnected(Optional ByRef errMsg As String = "") As Boolean
		' Probes the server with a real QueryTasks call for this application code; any exception
		' counts as not connected, and its message goes back through errMsg.
		Dim bConnected As Boolean = True
		Dim sQuery As String = "<Query ApplicationID=""" & Me.AppCode & """ />"
		Try
			Scheduler.QueryTasks(sQuery)
		Catch ex As Exception
			errMsg = ex.Message
			bConnected = False
		End Try
		Return bConnected
	End Function

	''' <summary>
	''' Turns the task's last and next run times into display strings, using the localized "Never"
	''' label when a time is unset or no further run can happen.
	''' </summary>
	Private Sub GetTimes(ByRef rm As ahResourceManager, ByRef task As rdScheduler.ScheduledTask, ByRef sLastRun As String, ByRef sNextRun As String)
		Dim dateLastRun As DateTime = task.TimeLastRun
		' An unset DateTime (DateTime.MinValue) gives 0 from ToOADate, so its string "0" is what
		' marks a task that has never run.
		Dim res As String = dateLastRun.ToOADate.ToString
		If res = "0" Or res = "0.0" Then
			sLastRun = rm.GetResourceObject("Never")
		Else
			sLastRun = dateLastRun.ToString()
		End If

		Dim dateNextRun As DateTime = task.TimeNextRun
		res = dateNextRun.ToOADate.ToString
		' A next-run time already in the past also shows as "Never", so an expired one-time task
		' does not show a stale time.
		If res = "0" Or res = "0.0" Or dateNextRun < Now Then	'if there is no next run date, or time run is before now, no more runs for this task (TimeNextRun if not set will default to 12/31/1899)
			sNextRun = rm.GetResourceObject("Never")
		Else
			sNextRun = dateNextRun.ToString()
		End If
	End Sub

	''' <summary>
	''' Builds a one-row task table for a single task joined with the user's subscription details,
	''' then adds UserID and Email columns to that row.
	''' </summary>
	Public Function GetScheduledTask(ByVal TaskID As String, ByVal TaskName As String, ByVal UserName As String, ByVal ReportID As String) As DataRow
		Dim drReturn As DataRow = Nothing
		Dim sLastRun As String = ""
		Dim sNextRun As String = ""
		Dim sStartTime As String
		Dim sSchedule As String
		Dim iFrequency As Integer = 0
		Dim sFrequency As String = ""
		Dim sEndDate As String
		Dim rm As New ahResourceManager("GarlanixAdHoc")
		' With no ID given, the task is looked up by name; if none matches, the empty ID goes on
		' to Scheduler.GetTask.
		If TaskID = "" Then	'TaskID may not be known by caller, in this case, TaskName will be defined
			TaskID = GetTaskID(TaskName)
		End If
		'get the ScheduledTask from the task id
		Dim dt As New SchedulerTaskData.SchedulerTaskDataTable
		Dim drSubscription As DataRow = DBInfo.GetSubscriptionInfo(UserName, ReportID)
		Dim actualTask As rdScheduler.ScheduledTask = Scheduler.GetTask(TaskID)
		GetTimes(rm, actualTask, sLastRun, sNextRun)
		Dim scheduleXml As New XmlDocument
		scheduleXml.XmlResolver = Nothing
		scheduleXml.LoadXml(actualTask.ScheduleXml)
		' Only the first Schedule element is read; its Type attribute picks the frequency code and
		' label.
		Dim scheduleEl As XmlElement = scheduleXml.SelectSingleNode("//Schedule")
		'this is how we actually do weekly :
		'- runs every xx weeks (1 by default)
		'- on sunday, monday, tuesday... (one or more)
		'- in jan,feb, mar... (all checked by default)
		'- starting some arbitrary date, at some arbitrary time
		Dim sSchedType As String = scheduleEl.GetAttribute("Type")
		'oneTime = 0,  daily = 1, weekly = 2, monthly = 3, monthlyDayOfWeek = 4

		Select Case sSchedType
			' This display scale gives MonthlyDayOfWeek the code 4 and unknown or missing types 5,
			' which differs from the edit-row scale in SaveTask and GetTaskData, where 4 means a
			' disabled task.
			Case "Once"
				iFrequency = 0
				sFrequency = rm.GetResourceObject("OneTime")
			Case "Daily"
				iFrequency = 1
				sFrequency = rm.GetResourceObject("Daily")
			Case "Weekly"
				iFrequency = 2
				sFrequency = rm.GetResourceObject("Weekly")
			Case "Monthly"
				iFrequency = 3
				sFrequency = rm.GetResourceObject("Monthly")
			Case "MonthlyDayOfWeek"
				iFrequency = 4
				sFrequency = rm.GetResourceObject("MonthlyDayOfWeek")
			Case Else
				iFrequency = 5
				sFrequency = rm.GetResourceObject("Never")
		End Select
		' Schedule XML stores dates in invariant short-date form, so they are parsed with the
		' invariant culture and then shown in the current culture.
		Dim datStartDate As DateTime = DateTime.Parse(scheduleEl.GetAttribute("StartDate"), System.Globalization.CultureInfo.InvariantCulture)
		If Not String.IsNullOrEmpty(scheduleEl.GetAttribute("EndDate")) Then
			sEndDate = DateTime.Parse(scheduleEl.GetAttribute("EndDate"), System.Globalization.CultureInfo.InvariantCulture).ToString("d", System.Globalization.CultureInfo.CurrentCulture)
		Else
			sEndDate = ""
		End If
		sSchedule = actualTask.NextRunPhrase
		' The report name, physical name and folder type come from the subscription row, so a
		' subscription must exist for this user and report.
		dt.AddTaskRow(1, actualTask.TaskID, TaskName, sSchedule, datStartDate, sEndDate, sStartTime, sLastRun, sNextRun, iFrequency, sFrequency, "", 0, _
		 drSubscription("ReportName"), drSubscription("PhysicalName").ToString(), CInt(drSubscription("FolderType")), 1, 0)
		' The table is new and has just had one row added, so the count check picks out that row
		' as the result.
		If dt.Rows.Count = 1 Then
			Dim col As DataColumn = New DataColumn
			col.ColumnName = "UserID"
			dt.Columns.Add(col)
			col = New DataColumn
			col.ColumnName = "Email"
			dt.Columns.Add(col)

			drReturn = dt.Rows(0)
			drReturn("UserID") = drSubscription("UserID")
			drReturn("Email") = drSubscription("Email")
		End If
		Return drReturn
	End Function

	''' <summary>
	''' Makes a fresh working row with default settings: daily, every 1 day, Mondays for weekly use,
	''' all twelve months selected, day 1 for monthly use, HTML output and no interval or duration.
	''' </summary>
	Public Function GetDefaultTaskData(ByVal ReportScheduleID As String) As SchedulerTaskData.TaskRow
		Dim taskData As New SchedulerTaskData
		mTaskData = taskData.Task.NewTaskRow
		mTaskData.TaskIdx = 0
		mTaskData.TaskName = ""
		mTaskData.TaskID = ""
		mTaskData.Schedule = ""
		mTaskData.StartDate = DateTime.Today.ToShortDateString
		' TimeSpan(8, 0, 0).ToString gives "08:00:00", the default first run time.
		mTaskData.StartTime = New TimeSpan(8, 0, 0).ToString
		mTaskData.EndDate = ""
		mTaskData.AccountName = ""
		mTaskData.OutputFormat = ahUtility.OutputFormats.HTML
		mTaskData.AttachFilename = ""
		mTaskData.Frequency = 1
		Dim rm As New ahResourceManager("GarlanixAdHoc")
		mTaskData.FrequencyDesc = rm.GetResourceObject("Daily")
		' ReportScheduleID stays unset when none is given; otherwise it must parse as an integer.
		If Not String.IsNullOrEmpty(ReportScheduleID) Then mTaskData.ReportScheduleID = CInt(ReportScheduleID)
		mTaskData.DailyChoice = DailyChoice.EveryNthDay
		mTaskData.DailyEveryNthDay = "1"
		mTaskData.WeeklyEveryNthWeek = "1"
		mTaskData.WeekDays = WeekDayFlags.Monday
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
		mTaskData.MonthlyChoice = MonthlyChoice.Day
		mTaskData.MonthlyDay = "1"
		mTaskData.MonthlyDayOfWeek = DayOfWeekFlags.Sunday
		mTaskData.MonthlyNthOccurrence = NthOccurrenceFlags.First
		mTaskData.DurationMinutes = 0
		mTaskData.IntervalMinutes = 0
		Return mTaskData
	End Function

	''' <summary>
	''' Returns the ProcessTask element from the task's stored process XML, or a new empty
	''' ProcessTask element when that XML cannot be parsed.
	''' </summary>
	Public Function GetTaskProcessXML(ByVal TaskID As String) As XmlElement
		Dim processXml As XmlElement
		Dim actualTask As rdScheduler.ScheduledTask = Scheduler.GetTask(TaskID)
		Dim processDoc As New XmlDocument
		processDoc.XmlResolver = Nothing
		Try
			processDoc.LoadXml(actualTask.ProcessXml)
			processXml = processDoc.SelectSingleNode("//ProcessTask")
		Catch ex As Exception
			processXml = processDoc.CreateElement("ProcessTask")
		End Try
		Return processXml
	End Function

	'get the base url for this instance of Garlanix Ad Hoc
	Private Shared Function sGetBaseURL() As String
		' Keeps everything before the last "/ahReport/" in the current request URL, so it needs an
		' active HttpContext and a URL with that segment; otherwise Substring gets -1 and throws.
		Dim sBaseURL As String = HttpContext.Current.Request.Url.ToString
		sBaseURL = sBaseURL.Substring(0, sBaseURL.LastIndexOf("/ahReport/"))
		Return sBaseURL
	End Function

	''' <summary>
	''' Writes the working row into the given scheduler task as schedule XML and process XML, then
	''' saves it, returning False with the exception text in Message if saving fails.
	''' </summary>
	Private Function SaveTask(ByVal Params As String, ByRef Message As String, ByRef task As rdScheduler.ScheduledTask, Optional ByVal sBaseURL As String = "") As Boolean
		Dim bReturn As Boolean = False
		Dim lpDoc As New XmlDocument
		lpDoc.XmlResolver = Nothing
		' Params must be well-formed XML with a LinkParams element; its ReportID ends up in
		' CustomColumn1 of the task.
		lpDoc.LoadXml(Params)
		Dim lpEl As XmlElement = lpDoc.SelectSingleNode("//LinkParams")
		Dim sReportID As String = lpEl.GetAttribute("ReportID")

		' The document is reloaded only to act as a factory for the Schedule element, which is
		' never attached; only its OuterXml is used.
		lpDoc.LoadXml("<rdSchedule></rdSchedule>")
		Dim schedEl As XmlElement = lpDoc.CreateElement("Schedule")


		' Builds the months bitmask by OR-ing one flag per selected month; only the monthly
		' branches write it out.
		Dim iMonths As ahUtility.MonthsOfTheYear
		If mTaskData.Jan Then iMonths = (iMonths Or ahUtility.MonthsOfTheYear.January)
		If mTaskData.Feb Then iMonths = (iMonths Or ahUtility.MonthsOfTheYear.February)
		If mTaskData.Mar Then iMonths = (iMonths Or ahUtility.MonthsOfTheYear.March)
		If mTaskData.Apr Then iMonths = (iMonths Or ahUtility.MonthsOfTheYear.April)
		If mTaskData.May Then iMonths = (iMonths Or ahUtility.MonthsOfTheYear.May)
		If mTaskData.Jun Then iMonths = (iMonths Or ahUtility.MonthsOfTheYear.June)
		If mTaskData.Jul Then iMonths = (iMonths Or ahUtility.MonthsOfTheYear.July)
		If mTaskData.Aug Then iMonths = (iMonths Or ahUtility.MonthsOfTheYear.August)
		If mTaskData.Sep Then iMonths = (iMonths Or ahUtility.MonthsOfTheYear.September)
		If mTaskData.Oct Then iMonths = (iMonths Or ahUtility.MonthsOfTheYear.October)
		If mTaskData.Nov Then iMonths = (iMonths Or ahUtility.MonthsOfTheYear.November)
		If mTaskData.Dec Then iMonths = (iMonths Or ahUtility.MonthsOfTheYear.December)

		' Start and end dates are parsed with the current culture, matching the way GetTaskData
		' formats them, and written in invariant short-date form.
		schedEl.SetAttribute("StartDate", DateTime.Parse(mTaskData.StartDate).Date.ToString("d", System.Globalization.CultureInfo.InvariantCulture))
		schedEl.SetAttribute("FirstRunTime", mTaskData.StartTime)
		If mTaskData.EndDate <> "" Then
			schedEl.SetAttribute("EndDate", DateTime.Parse(mTaskData.EndDate).Date.ToString("d", System.Globalization.CultureInfo.InvariantCulture))
			' With an end date, the last run time is set to the same time of day as the first run.
			schedEl.SetAttribute("LastRunTime", mTaskData.StartTime)
		End If
		' Zero interval or duration leaves the attribute out, and GetTaskData then keeps its
		' default of 0.
		If mTaskData.IntervalMinutes > 0 Then schedEl.SetAttribute("RunEveryXMinutes", CStr(mTaskData.IntervalMinutes))
		If mTaskData.DurationMinutes > 0 Then schedEl.SetAttribute("RunForXMinutes", CStr(mTaskData.DurationMinutes))
		'oneTime = 0,  daily = 1, weekly = 2, monthly = 3, monthlyDayOfWeek = 4
		Select Case mTaskData.Frequency
			Case 0 'oneTime
				schedEl.SetAttribute("Type", "Once")
				' Each real schedule type clears IsDisabled, so saving a schedule re-enables a
				' task that had been disabled.
				task.IsDisabled = False
			Case 1 'daily
				schedEl.SetAttribute("Type", "Daily")
				schedEl.SetAttribute("RunEveryXDays", mTaskData.DailyEveryNthDay)
				task.IsDisabled = False
			Case 2 'weekly
				' Enum.Parse uses the start date's day name, such as "Monday", so WeekDayFlags
				' needs a member with each DayOfWeek name; the chosen flag is written back into
				' the working row.
				If mTaskData.WeekDays = 0 Then 'Weekdays not selected so default to day of week of "start date".
					Dim sDate As Date = CType(mTaskData.StartDate, Date)
					mTaskData.WeekDays = CInt([Enum].Parse(GetType(WeekDayFlags), sDate.DayOfWeek.ToString()))
				End If
				schedEl.SetAttribute("Type", "Weekly")
				schedEl.SetAttribute("RunEveryXWeeks", mTaskData.WeeklyEveryNthWeek)
				schedEl.SetAttribute("DaysOfWeek", CStr(mTaskData.WeekDays))
				task.IsDisabled = False
			Case 3 'monthly
				Select Case CType(mTaskData.MonthlyChoice, MonthlyChoice)
					Case MonthlyChoice.Day
						schedEl.SetAttribute("Type", "Monthly")
						' The months bitmask is written as a Short number.
						schedEl.SetAttribute("Months", CStr(CType(iMonths, Short)))
						schedEl.SetAttribute("DayOfMonth", mTaskData.MonthlyDay)
					Case MonthlyChoice.DayOfWeek
						schedEl.SetAttribute("Type", "MonthlyDayOfWeek")
						schedEl.SetAttribute("Months", CStr(CType(iMonths, Short)))
						schedEl.SetAttribute("MonthlyDayOfWeek", CStr(mTaskData.MonthlyDayOfWeek))
						schedEl.SetAttribute("MonthlyNthOccurrence", CStr(mTaskData.MonthlyNthOccurrence))
				End Select
				task.IsDisabled = False
			Case 4 'never
				' No Type attribute is written here, so reading the task back falls to the Case
				' Else branch and shows "Never".
				task.IsDisabled = True ' This causes the task to be installed but in a disabled state.
		End Select

		'Get the process task from the output format
		Dim sProcFile As String = String.Empty
		' The output format picks the process file name; any format not listed leaves it empty.
		Select Case mTaskData.OutputFormat
			Case ahUtility.OutputFormats.HTML
				sProcFile = "SendHTMLReport"
			Case ahUtility.OutputFormats.PDF
				sProcFile = "SendPDFReport"
			Case ahUtility.OutputFormats.Excel
				sProcFile = "SendExcelReport"
			Case ahUtility.OutputFormats.Word
				sProcFile = "SendWordReport"
			Case ahUtility.OutputFormats.CSV
				sProcFile = "SendCSVReport"
			Case ahUtility.OutputFormats.Custom1, ahUtility.OutputFormats.Custom2, ahUtility.OutputFormats.Custom3, _
			   ahUtility.OutputFormats.PPT, ahUtility.OutputFormats.Rtf
				sProcFile = "ArchiveReport"
		End Select

		If String.IsNullOrEmpty(sBaseURL) Then sBaseURL = sGetBaseURL()
		' The ProcessTask attribute named TaskID carries the process name chosen above, not the
		' scheduler's task ID; the base URL defaults to one taken from the current request.
		Dim processXML As String = String.Format("<ProcessTask ProcessFile=""Scheduled"" TaskID=""{0}"" URL=""{1}"">", sProcFile, sBaseURL)
		' Params goes in as raw inner XML, so GetTaskData can later find it at
		' ProcessTask/LinkParams.
		processXML &= vbCrLf & vbTab & Params
		processXML &= vbCrLf & "</ProcessTask>"
		Try
			task.ApplicationID = Me.AppCode
			task.TaskName = mTaskData.TaskName
			task.ScheduleXml = schedEl.OuterXml
			task.CustomColumn1 = sReportID
			task.ProcessXml = processXML
			task.Save()
			bReturn = True
		Catch ex As Exception
			Message = ex.Message
			bReturn = False
		End Try
		Return bReturn
	End Function

	''' <summary>
	''' Returns the working row's TaskID, or an empty string when that field is DBNull; mTaskData
	''' must already be set.
	''' </summary>
	Public Function TaskID() As String
		Dim returnvalue As String = String.Empty
		If Not IsDBNull(mTaskData.TaskID) Then
			returnvalue = mTaskData.TaskID
		End If
		Return returnvalue
	End Function

	''' <summary>
	''' Stores the given row as the working row, renames it, creates a new scheduler task under
	''' AppCode and saves the schedule into it.
	''' </summary>
	Public Function CreateTask(ByVal taskData As SchedulerTaskData.TaskRow, ByVal Params As String, ByVal TaskName As String, ByRef Message As String, Optional ByVal sBaseURL As String = "") As Boolean
		Dim bReturn As Boolean = False
		mTaskData = taskData
		mTaskData.TaskName = TaskName
		Try
			Dim task As rdScheduler.ScheduledTask = Scheduler.CreateTask(AppCode)
			task.IsDisabled = False
			bReturn = SaveTask(Params, Message, task, sBaseURL)
			' The new task's ID is copied back even when SaveTask returned False, so the row can
			' hold the ID of a task whose save failed.
			mTaskData.TaskID = task.TaskID
		Catch ex As Exception
			Message = ex.Message
			bReturn = False
		End Try
		Return bReturn
	End Function

	Public Sub DeleteTask(ByVal TaskID As String)
		Scheduler.DeleteTask(TaskID)
	End Sub

	''' <summary>
	''' True when a query by name finds at least one task for this application code.
	''' </summary>
	Public Function TaskExists(ByVal sTaskName As String) As Boolean
		If String.IsNullOrEmpty(GetTaskID(sTaskName)) Then
			Return False
		Else
			Return True
		End If
	End Function

	Public Function GetTaskID(ByVal TaskName As String) As String
		Dim res As String = ""
		Dim taskXml As New XmlDocument
		taskXml.XmlResolver = Nothing
		' SecurityElement.Escape turns quotes and angle brackets in the name into entities, so the
		' name cannot break out of the attribute value.
		Dim sQuery As String = "<Query ApplicationID=""" & Me.AppCode & """ TaskName=""" & System.Security.SecurityElement.Escape(TaskName) & """ />"
		Dim taskListStr As String = Scheduler.QueryTasks(sQuery)
		If Not String.IsNullOrEmpty(taskListStr) Then
			taskXml.LoadXml(taskListStr)
			' When several tasks share the name, only the first Task element found gives the ID;
			' no match gives an empty string.
			Dim taskEl As XmlElement = taskXml.SelectSingleNode("//*/Task")
			If Not IsNothing(taskEl) Then
				res = taskEl.GetAttribute("TaskID")
			End If
		End If


		Return res
	End Function

	Public Function GetAllTasks() As XmlDocument
		' Loads whatever an empty query returns; LoadXml throws if the result is not XML.
		Dim taskList As String = Scheduler.QueryTasks("")
		Dim taskListXML As New XmlDocument
		taskListXML.XmlResolver = Nothing
		taskListXML.LoadXml(taskList)
		Return taskListXML
	End Function

	''' <summary>
	''' Starts from the default row, finds the task by ID or name, and overwrites the defaults with
	''' the scheduler's stored settings; fields the schedule does not hold keep their defaults.
	''' </summary>
	Public Function GetTaskData(ByVal TaskID As String, ByVal TaskName As String, ByVal ReportScheduleID As String, ByRef sMessage As String) As SchedulerTaskData.TaskRow
		'giving user a choice of actions if a broken schedule is deleted from the scheduler but still exists in the database
		sMessage = ""
		mTaskData = GetDefaultTaskData(ReportScheduleID)

		If TaskID = "" Then	'TaskID may not be known by caller, in this case, TaskName will be defined
			TaskID = GetTaskID(TaskName)
		End If

		If TaskID <> "" Then
			Dim ahResMgr As New ahResourceManager("GarlanixAdHoc")

			Dim scheduleXml As New XmlDocument
			scheduleXml.XmlResolver = Nothing
			Dim actualTask As rdScheduler.ScheduledTask = Scheduler.GetTask(TaskID)
			mTaskData.TaskName = TaskName
			mTaskData.TaskID = TaskID
			Dim sLastRun As String = ""
			Dim sNextRun As String = ""
			GetTimes(ahResMgr, actualTask, sLastRun, sNextRun)
			mTaskData.LastRun = sLastRun
			mTaskData.NextRun = sNextRun

			scheduleXml.LoadXml(actualTask.ScheduleXml)
			Dim scheduleEl As XmlElement = scheduleXml.SelectSingleNode("//Schedule")
			'this is how we actually do weekly :
			'- runs every xx weeks (1 by default)
			'- on sunday, monday, tuesday... (one or more)
			'- in jan,feb, mar... (all checked by default)
			'- starting some arbitrary date, at some arbitrary time
			Dim sSchedType As String = scheduleEl.GetAttribute("Type")
			' MonthlyDayOfWeek maps to Frequency 3 with MonthlyChoice set to DayOfWeek, matching
			' the way SaveTask writes monthly schedules.
			Select Case sSchedType
				Case "Once"
					mTaskData.Frequency = 0
					mTaskData.FrequencyDesc = ahResMgr.GetResourceObject("OneTime")
				Case "Daily"
					mTaskData.Frequency = 1
					mTaskData.FrequencyDesc = ahResMgr.GetResourceObject("Daily")
					mTaskData.DailyEveryNthDay = scheduleEl.GetAttribute("RunEveryXDays")
				Case "Weekly"
					mTaskData.Frequency = 2
					mTaskData.FrequencyDesc = ahResMgr.GetResourceObject("Weekly")
					mTaskData.WeeklyEveryNthWeek = scheduleEl.GetAttribute("RunEveryXWeeks")
					mTaskData.WeekDays = CInt(scheduleEl.GetAttribute("DaysOfWeek"))
				Case "Monthly"
					mTaskData.Frequency = 3
					mTaskData.FrequencyDesc = ahResMgr.GetResourceObject("Monthly")
					' Example: a Months value with only the January and June flags set gives True
					' for Jan and Jun and False for the other ten.
					Dim iMonths As ahUtility.MonthsOfTheYear = CType(CShort(scheduleEl.GetAttribute("Months")), ahUtility.MonthsOfTheYear)
					mTaskData.Jan = ((iMonths And ahUtility.MonthsOfTheYear.January) = ahUtility.MonthsOfTheYear.January)
					mTaskData.Feb = ((iMonths And ahUtility.MonthsOfTheYear.February) = ahUtility.MonthsOfTheYear.February)
					mTaskData.Mar = ((iMonths And ahUtility.MonthsOfTheYear.March) = ahUtility.MonthsOfTheYear.March)
					mTaskData.Apr = ((iMonths And ahUtility.MonthsOfTheYear.April) = ahUtility.MonthsOfTheYear.April)
					mTaskData.May = ((iMonths And ahUtility.MonthsOfTheYear.May) = ahUtility.MonthsOfTheYear.May)
					mTaskData.Jun = ((iMonths And ahUtility.MonthsOfTheYear.June) = ahUtility.MonthsOfTheYear.June)
					mTaskData.Jul = ((iMonths And ahUtility.MonthsOfTheYear.July) = ahUtility.MonthsOfTheYear.July)
					mTaskData.Aug = ((iMonths And ahUtility.MonthsOfTheYear.August) = ahUtility.MonthsOfTheYear.August)
					mTaskData.Sep = ((iMonths And ahUtility.MonthsOfTheYear.September) = ahUtility.MonthsOfTheYear.September)
					mTaskData.Oct = ((iMonths And ahUtility.MonthsOfTheYear.October) = ahUtility.MonthsOfTheYear.October)
					mTaskData.Nov = ((iMonths And ahUtility.MonthsOfTheYear.November) = ahUtility.MonthsOfTheYear.November)
					mTaskData.Dec = ((iMonths And ahUtility.MonthsOfTheYear.December) = ahUtility.MonthsOfTheYear.December)
					mTaskData.MonthlyChoice = MonthlyChoice.Day
					mTaskData.MonthlyDay = scheduleEl.GetAttribute("DayOfMonth")
				Case "MonthlyDayOfWeek"
					mTaskData.Frequency = 3
					mTaskData.FrequencyDesc = ahResMgr.GetResourceObject("MonthlyDayOfWeek")
					Dim iMonths As ahUtility.MonthsOfTheYear = CType(CShort(scheduleEl.GetAttribute("Months")), ahUtility.MonthsOfTheYear)
					mTaskData.Jan = ((iMonths And ahUtility.MonthsOfTheYear.January) = ahUtility.MonthsOfTheYear.January)
					mTaskData.Feb = ((iMonths And ahUtility.MonthsOfTheYear.February) = ahUtility.MonthsOfTheYear.February)
					mTaskData.Mar = ((iMonths And ahUtility.MonthsOfTheYear.March) = ahUtility.MonthsOfTheYear.March)
					mTaskData.Apr = ((iMonths And ahUtility.MonthsOfTheYear.April) = ahUtility.MonthsOfTheYear.April)
					mTaskData.May = ((iMonths And ahUtility.MonthsOfTheYear.May) = ahUtility.MonthsOfTheYear.May)
					mTaskData.Jun = ((iMonths And ahUtility.MonthsOfTheYear.June) = ahUtility.MonthsOfTheYear.June)
					mTaskData.Jul = ((iMonths And ahUtility.MonthsOfTheYear.July) = ahUtility.MonthsOfTheYear.July)
					mTaskData.Aug = ((iMonths And ahUtility.MonthsOfTheYear.August) = ahUtility.MonthsOfTheYear.August)
					mTaskData.Sep = ((iMonths And ahUtility.MonthsOfTheYear.September) = ahUtility.MonthsOfTheYear.September)
					mTaskData.Oct = ((iMonths And ahUtility.MonthsOfTheYear.October) = ahUtility.MonthsOfTheYear.October)
					mTaskData.Nov = ((iMonths And ahUtility.MonthsOfTheYear.November) = ahUtility.MonthsOfTheYear.November)
					mTaskData.Dec = ((iMonths And ahUtility.MonthsOfTheYear.December) = ahUtility.MonthsOfTheYear.December)
					mTaskData.MonthlyChoice = MonthlyChoice.DayOfWeek
					mTaskData.MonthlyDayOfWeek = CInt(scheduleEl.GetAttribute("MonthlyDayOfWeek"))
					mTaskData.MonthlyNthOccurrence = CInt(scheduleEl.GetAttribute("MonthlyNthOccurrence"))
				Case Else
					mTaskData.Frequency = 4 ' never
					mTaskData.FrequencyDesc = ahResMgr.GetResourceObject("Never")
			End Select
			' A disabled task shows as "Never" whatever its stored Type, which matches the way
			' UpdateTask only disables the task when Frequency is 4.
			If actualTask.IsDisabled Then
				mTaskData.Frequency = 4     'Some other task in the scheduler disabled it.
				mTaskData.FrequencyDesc = ahResMgr.GetResourceObject("Never")
			End If
			Dim datStartDate As DateTime = DateTime.Parse(scheduleEl.GetAttribute("StartDate"), System.Globalization.CultureInfo.InvariantCulture)
			mTaskData.StartDate = datStartDate.ToString("d", System.Globalization.CultureInfo.CurrentCulture)
			If Not String.IsNullOrEmpty(scheduleEl.GetAttribute("EndDate")) Then
				Dim datEndDate As DateTime = DateTime.Parse(scheduleEl.GetAttribute("EndDate"), System.Globalization.CultureInfo.InvariantCulture)
				mTaskData.EndDate = datEndDate.ToString("d", System.Globalization.CultureInfo.CurrentCulture)
			Else
				mTaskData.EndDate = scheduleEl.GetAttribute("EndDate")
			End If
			' The first run time is copied as the stored string, such as "08:00:00", with no
			' parsing.
			mTaskData.StartTime = scheduleEl.GetAttribute("FirstRunTime")
			If Not String.IsNullOrEmpty(scheduleEl.GetAttribute("RunEveryXMinutes")) Then
				mTaskData.IntervalMinutes = CInt(scheduleEl.GetAttribute("RunEveryXMinutes"))
			End If
			If Not String.IsNullOrEmpty(scheduleEl.GetAttribute("RunForXMinutes")) Then
				mTaskData.DurationMinutes = CInt(scheduleEl.GetAttribute("RunForXMinutes"))
			End If
			Dim sNextRunPhrase As String = actualTask.NextRunPhrase
			mTaskData.Schedule = sNextRunPhrase
			' ReportScheduleID must parse as an integer here once a task has been found.
			mTaskData.ReportScheduleID = CInt(ReportScheduleID)
			If ReportScheduleID > 0 Then
				'can get output format for scheduled tasks from ReportSchedules table in metadata
				Dim iOutputFormat As Integer = DBInfo.GetOutputformat(CInt(ReportScheduleID))
				mTaskData.OutputFormat = iOutputFormat

				' Get attachment filename from ProcessXml if available.
				Dim processDoc As New XmlDocument
				processDoc.XmlResolver = Nothing
				' A missing or unreadable process XML leaves AttachFilename at its default.
				Try
					processDoc.LoadXml(actualTask.ProcessXml)
					Dim linkParamsEL As XmlElement = processDoc.SelectSingleNode("//ProcessTask/LinkParams")
					If Not IsNothing(linkParamsEL) Then
						mTaskData.AttachFilename = linkParamsEL.GetAttribute("AttachmentFilename")
					End If
				Catch ex As Exception
				End Try
			End If
		Else
			' The defaults row is still returned, with this message, so the caller can choose what
			' to do with a schedule that no longer exists in the scheduler.
			sMessage = ("Scheduled Task was not found.")
		End If
		Return mTaskData
	End Function

	''' <summary>
	''' Frequency 4 only disables the existing task and leaves its schedule and process XML
	''' unchanged; any other frequency rewrites the existing task through SaveTask.
	''' </summary>
	Public Function UpdateTask(ByVal taskData As SchedulerTaskData.TaskRow, ByVal Params As String, ByRef Message As String, Optional ByVal sBaseURL As String = "") As Boolean
		Dim bReturn As Boolean = False
		mTaskData = taskData
		' A row without an ID is resolved by name before the task is fetched.
		If mTaskData.TaskID = "" Then
			mTaskData.TaskID = GetTaskID(taskData.TaskName)
		End If
		If mTaskData.Frequency = 4 Then
			Try
				DisableTask(mTaskData.TaskID, True) 'Disables the task so that it can't run.
				bReturn = True
			Catch ex As Exception
				bReturn = False
				Message = ex.Message
			End Try
		Else
			Dim task As rdScheduler.ScheduledTask = Scheduler.GetTask(mTaskData.TaskID)
			bReturn = SaveTask(Params, Message, task, sBaseURL)
		End If
		Return bReturn
	End Function

	Public Sub DisableTask(ByVal TaskID As String, ByVal bDisabled As Boolean)
		Try
			Dim task As rdScheduler.ScheduledTask = Scheduler.GetTask(TaskID)
			task.IsDisabled = bDisabled
			task.Save()
		Catch ex As Exception
			' The bare Throw passes the original exception and stack to the caller; UpdateTask
			' turns it into a message.
			Throw
		End Try
	End Sub

	''' <summary>
	''' Builds one row per report schedule in metadata that has a task ID and a task the scheduler
	''' can still read; rows that throw anywhere are skipped without notice.
	''' </summary>
	Public Function GetScheduledTaskList(ByVal ReportID As String) As SchedulerTaskData.SchedulerTaskDataTable
		'by convention, if the task is never run, LastRunTime is set to 12/31/1899, NextRunTime is SET TO 12:00:00 am on some date in the near future
		Dim lastRun As String = ""
		Dim nextRun As String = ""
		Dim sStartTime As String = ""
		Dim iFrequency As Integer = 0
		Dim sFrequency As String = ""
		Dim iFolderType As Integer = 0
		Dim bAllowExcel As Integer = 1
		Dim bAllowPDF As Integer = 0
		Dim iBroken As Integer = 0
		Dim sEndDate As String
		Dim rm As New ahResourceManager("GarlanixAdHoc")
		Dim dt As New SchedulerTaskData.SchedulerTaskDataTable
		Dim drReportSchedule As DataRow
		Dim dtTasks As DataTable
		Dim doc As New XmlDocument
		doc.XmlResolver = Nothing
		Dim actualTask As rdScheduler.ScheduledTask
		Dim scheduleEl As XmlElement


		Dim sKeys As String
		Dim colTasks() As DataColumn
		'get the ScheduledTask from the task id
		dtTasks = DBInfo.GetReportSchedulesList(ReportID)
		Dim i As Integer = 0
		' Rows without a task ID are skipped entirely.
		For Each drReportSchedule In dtTasks.Rows	'for each pass in which a unique ScheduledTask is obtained
			sKeys = ""
			If Not IsDBNull(drReportSchedule("TaskID")) Then		 'task id is null, the scheduler could not be reached
				sKeys = drReportSchedule("TaskID").ToString()
				Try
					actualTask = Scheduler.GetTask(sKeys)
					' This slot of the added row receives the metadata ReportScheduleID.
					bAllowExcel = CInt(drReportSchedule("ReportScheduleID"))
					'oneTime = 0,  daily = 1, weekly = 2, monthly = 3, monthlyDayOfWeek = 4
					If Not (TypeOf drReportSchedule("Subscribed") Is DBNull) AndAlso CInt(drReportSchedule("Subscribed")) > 0 Then
						' Any positive Subscribed value sets the flag to 1; DBNull or zero sets it
						' to 0.
						bAllowPDF = 1
					Else
						bAllowPDF = 0
					End If
					iBroken = CInt(drReportSchedule("Broken"))
					iFolderType = CInt(drReportSchedule("FolderType"))
					' The counter goes up before the schedule is parsed, so a row that fails after
					' this point leaves a gap in the TaskIdx numbers.
					i += 1
					GetTimes(rm, actualTask, lastRun, nextRun)

					'Get the start/end dates as datetime objects so that they can be converted to a string based on the browser setting
					doc.LoadXml(actualTask.ScheduleXml)
					scheduleEl = doc.SelectSingleNode("//Schedule")
					'this is how we actually do weekly :
					'- runs every xx weeks (1 by default)
					'- on sunday, monday, tuesday... (one or more)
					'- in jan,feb, mar... (all checked by default)
					'- starting some arbitrary date, at some arbitrary time
					Dim sSchedType As String = scheduleEl.GetAttribute("Type")
					'oneTime = 0,  daily = 1, weekly = 2, monthly = 3, monthlyDayOfWeek = 4
					Select Case sSchedType
						' Uses the same display codes as GetScheduledTask: 4 for MonthlyDayOfWeek
						' and 5 for anything unknown.
						Case "Once"
							iFrequency = 0
							sFrequency = rm.GetResourceObject("OneTime")
						Case "Daily"
							iFrequency = 1
							sFrequency = rm.GetResourceObject("Daily")

						Case "Weekly"
							iFrequency = 2
							sFrequency = rm.GetResourceObject("Weekly")

						Case "Monthly"
							iFrequency = 3
							sFrequency = rm.GetResourceObject("Monthly")

						Case "MonthlyDayOfWeek"
							iFrequency = 4
							sFrequency = rm.GetResourceObject("MonthlyDayOfWeek")
						Case Else
							iFrequency = 5
							sFrequency = rm.GetResourceObject("Never")
					End Select
					Dim datStartDate As DateTime = DateTime.Parse(scheduleEl.GetAttribute("StartDate"), System.Globalization.CultureInfo.InvariantCulture)

					If Not String.IsNullOrEmpty(scheduleEl.GetAttribute("EndDate")) Then
						sEndDate = DateTime.Parse(scheduleEl.GetAttribute("EndDate"), System.Globalization.CultureInfo.InvariantCulture).ToString("d", System.Globalization.CultureInfo.CurrentCulture)
					Else
						sEndDate = ""
					End If

					Dim sSchedule As String = actualTask.NextRunPhrase
					Dim sTaskName As String = actualTask.TaskName
					' The start time column always gets an empty string, and the report name and
					' physical name are left empty in this list.
					dt.AddTaskRow(i, actualTask.TaskID, sTaskName, sSchedule, datStartDate, sEndDate, sStartTime, lastRun, nextRun, iFrequency, sFrequency, "", bAllowExcel, _
					  "", "", iFolderType, bAllowPDF, iBroken)

				Catch e As Exception
				End Try
			End If
		Next drReportSchedule
		' TaskIdx is set as the primary key; the counter only goes up, so its values cannot
		' repeat.
		ReDim colTasks(0)
		colTasks(0) = dt.Columns("TaskIdx")
		dt.PrimaryKey = colTasks
		Return dt
	End Function

	''' <summary>
	''' Asks the scheduler to run the task at once, outside its schedule.
	''' </summary>
	Public Sub RunTask(ByVal TaskID As String)
		Scheduler.RunTaskNow(TaskID)
	End Sub
End Class
