Imports System.Xml
Imports ahTaskScheduler
Imports System.Web.Mail
Imports System.Security.Cryptography

''' <summary>
''' Class for managing scheduling functionality.  Wraps access to a task scheduler.  Currently non-zero-impact and depends on AC scheduler
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
'''  2005.05.05 - Created to manage the tasks scheduled on Garlanix servers 
'''  2006.11.17 - Added GetTaskData method
'''  2011-10-25 - Account details may be invalid, must be set by business layer.
'''  2011-11-24 - Added CreateTask signature for WinInfo with base url param.
''' </history>
<Serializable()> Public Class SchedulerInfo
    ''' <summary>
    ''' Exactly one of WinSchInfo and LGSchInfo is set, picked in the constructor by bWinSchedule.
    ''' The other stays Nothing, so every method must branch on bWinSchedule before using either
    ''' one.
    ''' </summary>
    Private WinSchInfo As WinSchedulerInfo
    Private LGSchInfo As GarlanixSchedulerInfo
    Private bWinSchedule As Boolean

    Public ReadOnly Property WinSchedule() As Boolean
        Get
            Return bWinSchedule
        End Get
    End Property


    ''' <summary>
    ''' The scheduling method is read from settings once, here. SchedulingMethod 0 selects the
    ''' Windows scheduler and any other value selects the built-in one. A later change to the
    ''' setting does not affect an existing instance.
    ''' </summary>
    Public Sub New(ByVal MetadataConnection As DatabaseConnection)
        Dim oSettings As ahSettings = NewSettings()

        bWinSchedule = oSettings.SchedulingMethod = 0

        If bWinSchedule Then
            WinSchInfo = New WinSchedulerInfo(MetadataConnection)
        Else
            LGSchInfo = New GarlanixSchedulerInfo(MetadataConnection)
        End If

    End Sub

    ''' <summary>
    ''' Server name, key and port are passed only to the built-in scheduler. With the Windows
    ''' scheduler they are ignored.
    ''' </summary>
    Public Sub New(ByVal MetadataConnection As DatabaseConnection, ByVal sServerName As String, ByVal sKey As String, ByVal sPort As String)
        Dim oSettings As ahSettings = NewSettings()

        bWinSchedule = oSettings.SchedulingMethod = 0

        If bWinSchedule Then
            WinSchInfo = New WinSchedulerInfo(MetadataConnection)
        Else
            LGSchInfo = New GarlanixSchedulerInfo(MetadataConnection, sServerName, sKey, sPort)
        End If

    End Sub

    ''' <summary>
    ''' The Windows scheduler always reports as connected. errMsg is never written here.
    ''' </summary>
    Public Function IsConnected(Optional ByRef errMsg As String = "") As Boolean
        Dim bIsConnected As Boolean = True

        If Not bWinSchedule Then
            bIsConnected = LGSchInfo.IsConnected()
        End If

        Return bIsConnected
    End Function

    ''' <summary>
    ''' The Windows scheduler looks tasks up by name, so TaskID is ignored in that branch.
    ''' </summary>
    Public Function GetScheduledTask(ByVal TaskID As String, ByVal TaskName As String, ByVal UserName As String, ByVal ReportID As String) As DataRow

        If bWinSchedule Then
            Return WinSchInfo.GetScheduledTask(TaskName, UserName, ReportID)
        End If

        Return LGSchInfo.GetScheduledTask(TaskID, TaskName, UserName, ReportID)

    End Function

    ' Gets the default Task Data for a new report
    ' to be used for default schedule values
    Public Function GetDefaultTaskData(ByVal ReportScheduleID As String) As SchedulerTaskData.TaskRow

        If bWinSchedule Then
            Return WinSchInfo.GetDefaultTaskData(ReportScheduleID)
        End If

        Return LGSchInfo.GetDefaultTaskData(ReportScheduleID)
    End Function

    Public Function GetTaskProcessXML(ByVal TaskID As String) As XmlElement

        If bWinSchedule Then
            Return WinSchInfo.GetTaskProcessXML(TaskID)
        End If

        Return LGSchInfo.GetTaskProcessXML(TaskID)

    End Function

    ''' <summary>
    ''' With the Windows scheduler this returns empty, because tasks there are keyed by name.
    ''' PortSchedules reads this right after a successful CreateTask to get the ID it stores for the
    ''' schedule.
    ''' </summary>
    Public Function TaskID() As String
        If bWinSchedule Then
            Return ""
        Else
            Return LGSchInfo.TaskID()
        End If
    End Function

    ''' <summary>
    ''' For the Windows scheduler, existence is the inverse of name uniqueness.
    ''' </summary>
    Public Function TaskExists(ByVal sTaskName As String) As Boolean
        If bWinSchedule Then
            Return Not WinSchInfo.IsTaskNameUnique(sTaskName)
        Else
            Return LGSchInfo.TaskExists(sTaskName)
        End If
    End Function

    Public Function CreateTask(ByVal taskData As SchedulerTaskData.TaskRow, ByVal Params As String, ByVal TaskName As String, ByRef Message As String, Optional ByVal sBaseURL As String = "") As Boolean
        Dim bCreate As Boolean = True

        If bWinSchedule Then
            bCreate = WinSchInfo.CreateTask(taskData, Params, TaskName, Message, sBaseURL)
        Else
            bCreate = LGSchInfo.CreateTask(taskData, Params, TaskName, Message, sBaseURL)
        End If

        Return bCreate
    End Function

    Public Sub DeleteTask(ByVal TaskID As String)
        If bWinSchedule Then
            WinSchInfo.DeleteTask(TaskID)
        Else
            LGSchInfo.DeleteTask(TaskID)
        End If
    End Sub

    ''' <summary>
    ''' Empty means no task: always empty for the Windows scheduler. For the built-in one,
    ''' GetUniqueTaskName treats an empty result as a free name.
    ''' </summary>
    Public Function GetTaskID(ByVal TaskName As String) As String
        If bWinSchedule Then
            Return ""
        Else
            Return LGSchInfo.GetTaskID(TaskName)
        End If
    End Function

    ''' <summary>
    ''' TaskID is ignored by the Windows scheduler, which finds the task by TaskName.
    ''' </summary>
    Public Function GetTaskData(ByVal TaskID As String, ByVal TaskName As String, ByVal ReportScheduleID As String, ByRef sMessage As String) As SchedulerTaskData.TaskRow

        If bWinSchedule Then
            Return WinSchInfo.GetTaskData(TaskName, ReportScheduleID, sMessage)
        Else
            Return LGSchInfo.GetTaskData(TaskID, TaskName, ReportScheduleID, sMessage)
        End If

    End Function

    Public Function UpdateTask(ByVal taskData As SchedulerTaskData.TaskRow, ByVal Params As String, ByRef Message As String, Optional ByVal sBaseURL As String = "") As Boolean
        If bWinSchedule Then
            Return WinSchInfo.UpdateTask(taskData, Params, Message, sBaseURL)
        Else
            Return LGSchInfo.UpdateTask(taskData, Params, Message, sBaseURL)
        End If
    End Function

    Public Sub DisableTask(ByVal TaskID As String, ByVal bDisabled As Boolean)
        If bWinSchedule Then
            WinSchInfo.DisableTask(TaskID, bDisabled)
        Else
            LGSchInfo.DisableTask(TaskID, bDisabled)
        End If
    End Sub

    Public Function GetScheduledTaskList(ByVal ReportID As String) As SchedulerTaskData.SchedulerTaskDataTable
        If bWinSchedule Then
            Return WinSchInfo.GetScheduledTaskList(ReportID)
        Else
            Return LGSchInfo.GetScheduledTaskList(ReportID)
        End If

    End Function

    Public Sub RunTask(ByVal TaskID As String)
        If bWinSchedule Then
            WinSchInfo.RunTask(TaskID)
        Else
            LGSchInfo.RunTask(TaskID)
        End If
    End Sub

    ''' <summary>
    ''' Account and password are checked only for the Windows scheduler. The built-in scheduler
    ''' always allows creation.
    ''' </summary>
    Public Function CanCreateTask(ByVal AccountName As String, ByVal Password As String, ByRef Message As String) As Boolean
        If bWinSchedule Then
            Return WinSchInfo.CanCreateTask(AccountName, Password, Message)
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' A True result says nothing about names in the built-in scheduler. GetUniqueTaskName checks
    ''' GetTaskID for that case instead.
    ''' </summary>
    Public Function IsTaskNameUnique(ByVal TaskName As String) As Boolean
        If bWinSchedule Then
            Return WinSchInfo.IsTaskNameUnique(TaskName)
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Migrate schedules to or from Garlanix Report Scheduler
    ''' </summary>
    ''' <param name="MetadataConnection">Metadata database connection</param>
    ''' <param name="sOldSchedulingMethod">Information about the old scheduler</param>
    ''' <param name="sOldWinServerName">Information about the old scheduler</param>
    ''' <param name="sOldAccountName">Information about the old scheduler</param>
    ''' <param name="sOldPassword">Information about the old scheduler</param>
    ''' <param name="sOldServer">Information about the old scheduler</param>
    ''' <param name="sOldPort">Information about the old scheduler</param>
    ''' <param name="sOldPassKey">Information about the old scheduler</param>
    ''' <param name="sNewSchedulingMethod">Information about the new scheduler</param>
    ''' <param name="sNewWinServerName">Information about the new scheduler</param>
    ''' <param name="sNewAccountName">Information about the new scheduler</param>
    ''' <param name="sNewPassword">Information about the new scheduler</param>
    ''' <param name="sNewServer">Information about the new scheduler</param>
    ''' <param name="sNewPort">Information about the new scheduler</param>
    ''' <param name="sNewPassKey">Information about the new scheduler</param>
    ''' <param name="dtSchedules">A table of schedule data</param>
    ''' <returns>Should be true on successful transfer; otherwise false.</returns>
    ''' <remarks>
    ''' This function iterates over all schedules in the schedule table and tries to port them to the old or new scheduler.
    ''' </remarks>
    Public Function PortSchedules(ByVal MetadataConnection As DatabaseConnection, _
                                  ByVal sOldSchedulingMethod As String, ByVal sOldWinServerName As String, ByVal sOldAccountName As String, ByVal sOldPassword As String, ByVal sOldServer As String, ByVal sOldPort As String, ByVal sOldPassKey As String, _
                                  ByVal sNewSchedulingMethod As String, ByVal sNewWinServerName As String, ByVal sNewAccountName As String, ByVal sNewPassword As String, ByVal sNewServer As String, ByVal sNewPort As String, ByVal sNewPassKey As String, _
                                  ByRef dtSchedules As DataTable) As Boolean

        Dim DBInfo As New ahMetadata(MetadataConnection)

        Dim oldWinSchInfo As WinSchedulerInfo = Nothing
        Dim oldLGSchInfo As GarlanixSchedulerInfo = Nothing
        Dim newWinSchInfo As WinSchedulerInfo = Nothing
        Dim newLGSchInfo As GarlanixSchedulerInfo = Nothing

        ' Any value other than "Internal", including empty, selects the Windows scheduler on that
        ' side.
        Dim Old As Boolean = (sOldSchedulingMethod <> "Internal")
        Dim Win As Boolean = (sNewSchedulingMethod <> "Internal")

        ' Only the info object for the chosen side is created and the other stays Nothing. Each
        ' later use must follow the same Old/Win branch.
        If Old Then
            oldWinSchInfo = New WinSchedulerInfo(MetadataConnection, sOldAccountName, sOldPassword, sOldWinServerName)
        Else
            oldLGSchInfo = New GarlanixSchedulerInfo(MetadataConnection, sOldServer, sOldPassKey, sOldPort)
        End If

        If Win Then
            newWinSchInfo = New WinSchedulerInfo(MetadataConnection, sNewAccountName, sNewPassword, sNewWinServerName)
        Else
            newLGSchInfo = New GarlanixSchedulerInfo(MetadataConnection, sNewServer, sNewPassKey, sNewPort)
        End If

        Dim dbReportSchedule As DataRow
        Dim sMessage As String = ""
        Dim idxReportSchedule As Integer = 0
        Dim sBaseURL As String
        Dim bTaskWasCreated As Boolean = False
        Dim sCreateMessage As String = ""
        Dim sTaskID As String = ""
        Dim sTaskName As String = ""

        ' Each row must have TaskName, TaskID, ReportScheduleID, ReportID, OutputFormat, Archive,
        ' ModifiedUserID and Broken columns. A failure on one row is swallowed and the loop moves
        ' on. The function returns True however many rows moved.
        For Each dbReportSchedule In dtSchedules.Rows

            Try

                Dim oldTaskData As SchedulerTaskData.TaskRow = Nothing
                Dim sOldParams As String = ""

                If Old Then
                    ' The old Windows scheduler is keyed by TaskName and the old built-in
                    ' scheduler by TaskID.
                    oldTaskData = oldWinSchInfo.GetTaskData(dbReportSchedule("TaskName"), dbReportSchedule("ReportScheduleID"), sMessage)
                    sOldParams = oldWinSchInfo.GetTaskProcessXML(dbReportSchedule("TaskName")).OuterXml
                Else
                    oldTaskData = oldLGSchInfo.GetTaskData(dbReportSchedule("TaskID"), dbReportSchedule("TaskName"), dbReportSchedule("ReportScheduleID"), sMessage)
                    sOldParams = oldLGSchInfo.GetTaskProcessXML(dbReportSchedule("TaskID")).OuterXml
                End If

                Try
                    ' Support URL for task processing
                    Dim taskProcessingXML As XmlDocument = New XmlDocument()
                    ' The stored process XML must hold a ProcessTask element with a URL attribute
                    ' and a LinkParams element. If either is missing, the null reference throws
                    ' and the row is left where it was.
                    taskProcessingXML.LoadXml(sOldParams)

                    sBaseURL = taskProcessingXML.SelectSingleNode("//ProcessTask").Attributes("URL").Value
                    ' Only the LinkParams fragment becomes the new task's parameters. The URL is
                    ' passed separately as the base URL.
                    sOldParams = taskProcessingXML.SelectSingleNode("//LinkParams").OuterXml

                    ' If no task data is found, the row is left untouched in both schedulers and
                    ' in the metadata.
                    If Not IsNothing(oldTaskData) Then


                        ' These are reset for each row because they are declared outside the loop.
                        ' sTaskID stays empty for the Windows scheduler, which keys tasks by name.
                        bTaskWasCreated = False
                        sCreateMessage = ""
                        sTaskID = ""

                        ' The new name can differ from the old one, and it is the new name that
                        ' gets written back to ReportSchedules.
                        sTaskName = Me.GetUniqueTaskName(DBInfo, dbReportSchedule("TaskName"), dbReportSchedule("ReportID"), dbReportSchedule("ReportScheduleID"), _
                                                        Win, newWinSchInfo, newLGSchInfo)

                        If Win Then
                            ' Windows tasks are created under the new account. Built-in tasks keep
                            ' the account data read from the old scheduler.
                            oldTaskData.AccountName = sNewAccountName
                            oldTaskData.Password = sNewPassword
                            bTaskWasCreated = newWinSchInfo.CreateTask(oldTaskData, sOldParams, sTaskName, sCreateMessage, sBaseURL)
                        Else
                            bTaskWasCreated = newLGSchInfo.CreateTask(oldTaskData, sOldParams, sTaskName, sCreateMessage, sBaseURL)
                            If bTaskWasCreated Then sTaskID = newLGSchInfo.TaskID()
                        End If

                        ' The order is create, then update metadata, then delete the old task. If
                        ' the metadata update throws, the delete is skipped and the task exists in
                        ' both schedulers while ReportSchedules keeps the old name and ID.
                        If bTaskWasCreated Then

                            ' try to update the reportSchedule table on the metadata database
                            DBInfo.UpdateReportSchedule(dbReportSchedule("ReportScheduleID"), sTaskName, sTaskID, dbReportSchedule("OutputFormat"), _
                                                        dbReportSchedule("Archive"), dbReportSchedule("ModifiedUserID"), dbReportSchedule("Broken"))
                            ' if successful then delete the task from the old scheduler

                            If Old Then
                                ' The delete uses the row's original TaskName or TaskID, not the
                                ' new name.
                                oldWinSchInfo.DeleteTask(dbReportSchedule("TaskName"))
                            Else
                                oldLGSchInfo.DeleteTask(dbReportSchedule("TaskID"))
                            End If

                        End If

                    End If
                Catch e As Exception
                    'do not migrate the schedule from the old scheduler to the new scheduler
                    '(e.g. continue to next schedule in the loop)
                End Try

                idxReportSchedule = idxReportSchedule + 1

            Catch e As Exception
                'do not migrate the schedule from the old scheduler to the new scheduler
                '(e.g. continue to next schedule in the loop)
            End Try

        Next

        Return True
    End Function

    ''' <summary>
    ''' Moves schedules from an old internal scheduler to a new internal scheduler
    ''' </summary>
    Public Function UpgradeSchedules(ByVal OldMetadataConnection As DatabaseConnection, ByVal NewMetadataConnection As DatabaseConnection, _
                                     ByVal sOldServer As String, ByVal sOldPort As String, ByVal sOldPassKey As String, _
                                     ByVal sNewServer As String, ByVal sNewPort As String, ByVal sNewPassKey As String, _
                                     ByRef dtSchedules As DataTable) As Boolean

        ' DBInfo uses the new metadata connection. Tasks are read from the old scheduler, and
        ' ReportSchedules is updated in the new database.
        Dim DBInfo As New ahMetadata(NewMetadataConnection)
        Dim oldLGSchInfo As GarlanixSchedulerInfo = Nothing
        Dim newLGSchInfo As GarlanixSchedulerInfo = Nothing

        oldLGSchInfo = New GarlanixSchedulerInfo(OldMetadataConnection, sOldServer, sOldPassKey, sOldPort)
        newLGSchInfo = New GarlanixSchedulerInfo(NewMetadataConnection, sNewServer, sNewPassKey, sNewPort)

        Dim dbReportSchedule As DataRow
        Dim sMessage As String = ""
        Dim idxReportSchedule As Integer = 0
        Dim sBaseURL As String
        Dim sCreateMessage As String = ""
        Dim sTaskID As String = ""

        For Each dbReportSchedule In dtSchedules.Rows

            Try

                Dim oldTaskData As SchedulerTaskData.TaskRow = Nothing
                Dim sOldParams As String = ""

                oldTaskData = oldLGSchInfo.GetTaskData(dbReportSchedule("TaskID"), dbReportSchedule("TaskName"), dbReportSchedule("ReportScheduleID"), sMessage)
                sOldParams = oldLGSchInfo.GetTaskProcessXML(dbReportSchedule("TaskID")).OuterXml

                Try
                    ' Support URL for task processing
                    Dim taskProcessingXML As XmlDocument = New XmlDocument()
                    ' The same XML rule applies as in PortSchedules: a missing ProcessTask/URL or
                    ' LinkParams skips the row.
                    taskProcessingXML.LoadXml(sOldParams)

                    sBaseURL = taskProcessingXML.SelectSingleNode("//ProcessTask").Attributes("URL").Value
                    sOldParams = taskProcessingXML.SelectSingleNode("//LinkParams").OuterXml

                    If Not IsNothing(oldTaskData) Then

                        sCreateMessage = ""
                        sTaskID = ""

                        ' The old task name is kept as is. Unlike PortSchedules, there is no
                        ' uniqueness check against the new scheduler.
                        Dim bTaskWasCreated As Boolean = newLGSchInfo.CreateTask(oldTaskData, sOldParams, oldTaskData.TaskName, sCreateMessage, sBaseURL)
                        ahErrorLog.AddEntry("UpgradeSchedules - inner Try", "Created new task in new scheduler", False, False, "Created new task in new scheduler", "")

                        If bTaskWasCreated Then
                            sTaskID = newLGSchInfo.TaskID()
                        End If

                        If bTaskWasCreated Then

                            ' try to update the reportSchedule table on the metadata database
                            DBInfo.UpdateReportSchedule(dbReportSchedule("ReportScheduleID"), oldTaskData.TaskName, sTaskID, dbReportSchedule("OutputFormat"),
                                                        dbReportSchedule("Archive"), dbReportSchedule("ModifiedUserID"), dbReportSchedule("Broken"))

                            ' if successful then delete the task from the old scheduler
                            oldLGSchInfo.DeleteTask(dbReportSchedule("TaskID"))
                            ahErrorLog.AddEntry("UpgradeSchedules - inner Try", "Deleted task in old scheduler", False, False, "Deleted task in old scheduler", "")

                        End If

                    End If
                Catch Ex As Exception
                    ' Per-row errors are only logged. The row stays in the old scheduler and the
                    ' function still returns True.
                    ahErrorLog.AddEntry("UpgradeSchedules - inner Try", Ex.Message, False, False, Ex.Message, "")
                    'do not migrate the schedule from the old scheduler to the new scheduler
                    '(e.g. continue to next schedule in the loop)
                End Try

                idxReportSchedule = idxReportSchedule + 1

            Catch Ex As Exception
                ' This catches failures reading the old task, such as a missing process XML, and
                ' moves on to the next row.
                ahErrorLog.AddEntry("UpgradeSchedules - outer Try", Ex.Message, False, False, Ex.Message, "")
                'do not migrate the schedule from the old scheduler to the new scheduler
                '(e.g. continue to next schedule in the loop)
            End Try

        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns sTaskName unchanged if it is free both in the target scheduler and in
    ''' ReportSchedules. Otherwise it builds new candidates until one passes both checks. There is
    ''' no upper bound on the attempts.
    ''' </summary>
    Protected Function GetUniqueTaskName(ByRef DBInfo As ahMetadata, _
                                              ByVal sTaskName As String, _
                                              ByVal sReportID As String, _
                                              ByVal sReportScheduleID As String, _
                                              ByVal bWinSch As Boolean, _
                                              ByRef newWinSchInfo As WinSchedulerInfo, _
                                              ByRef newLGSchInfo As GarlanixSchedulerInfo) As String

        Dim bIsUnique As Boolean = False

        If bWinSch Then
            bIsUnique = newWinSchInfo.IsTaskNameUnique(sTaskName)
        Else
            If String.IsNullOrEmpty(newLGSchInfo.GetTaskID(sTaskName)) Then
                bIsUnique = True
            Else
                bIsUnique = False
            End If
        End If

        ' The metadata check runs only once the scheduler check has passed.
        If bIsUnique Then bIsUnique = DBInfo.IsUnique("TaskName", sTaskName, "ReportScheduleID", sReportScheduleID, "ReportSchedules")

        If bIsUnique Then
            Return sTaskName
        End If

        ' if not unique then try to prepend the AppCode to the task name
        Dim sAppCode As String = NewSettings().AppCode
        Dim idxTaskName As Integer = 0
        sTaskName = ""

        While Not bIsUnique

            ' Without an AppCode, every attempt is a fresh GUID. With one, names count up: AppCode
            ' "XY" and report 42 give "XY_ahReport42_1", then "XY_ahReport42_2", and so on. The
            ' original name is never reused as a base.
            If String.IsNullOrEmpty(sAppCode) Then
                sTaskName = System.Guid.NewGuid().ToString()
            Else
                idxTaskName = idxTaskName + 1
                sTaskName = sAppCode + "_ahReport" + sReportID + "_" + idxTaskName.ToString()
            End If

            If bWinSch Then
                bIsUnique = newWinSchInfo.IsTaskNameUnique(sTaskName)
            Else
                If String.IsNullOrEmpty(newLGSchInfo.GetTaskID(sTaskName)) Then
                    bIsUnique = True
                Else
                    bIsUnique = False
                End If
            End If

            If bIsUnique Then bIsUnique = DBInfo.IsUnique("TaskName", sTaskName, "ReportScheduleID", sReportScheduleID, "ReportSchedules")

        End While

        Return sTaskName

    End Function

End Class
