''' <summary>
''' Defines a typed ADO.NET DataSet that holds one table of scheduled tasks. Its 45 columns cover a
''' task's identity, schedule text, run times, linked report, output settings, month flags, and
''' daily, weekly or monthly recurrence settings. The outer dataset creates the table in its
''' constructor and caches a reference to it, re-reading that reference by name whenever a table or
''' relation is removed. The nested table class builds the columns, caches each one in a field and
''' wraps row creation and the four row events, so callers work with TaskRow objects. TaskRow
''' exposes each cell as a typed property through those cached columns, and TaskRowChangeEvent
''' carries a row and its action to the typed event handlers.
''' </summary>
<Serializable(), _
 System.ComponentModel.DesignerCategory("code"), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.ToolboxItem(True)> _
Public Class SchedulerTaskData
    Inherits DataSet

    ''' <summary>
    ''' Cached reference to the "Task" table that the Task property returns. InitClass sets it and
    ''' InitVars resets it, and it becomes Nothing once that table is removed from Tables.
    ''' </summary>
    Private tableTask As SchedulerTaskDataTable

    ''' <summary>
    ''' Builds the schema first and subscribes to the Tables and Relations change events only
    ''' afterwards, so adding the table inside InitClass never reaches SchemaChanged. One handler
    ''' instance serves both collections.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.InitClass()
        ' A single delegate instance is shared by both AddHandler calls, so a later RemoveHandler
        ' with this same instance would detach it from each collection.
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler Me.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub

    ''' <summary>
    ''' Returns the cached field rather than looking the table up on each call, so it reflects the
    ''' last InitClass or InitVars and returns Nothing after the table has been removed from Tables.
    ''' It is hidden from the property grid, but the designer still serializes its contents.
    ''' </summary>
    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Task() As SchedulerTaskDataTable
        Get
            Return Me.tableTask
        End Get
    End Property

    ''' <summary>
    ''' Re-resolves the cached table from Tables by the name "Task", then lets that table re-resolve
    ''' its own column fields. A missing table gives Nothing, which the guard skips. A table with
    ''' that name that is not a SchedulerTaskDataTable makes the CType throw InvalidCastException.
    ''' </summary>
    Friend Sub InitVars()
        Me.tableTask = CType(Me.Tables("Task"), SchedulerTaskDataTable)
        ' Without this guard, removing the table would end in a NullReferenceException, because
        ' SchemaChanged calls InitVars exactly when the table may be gone.
        If Not (Me.tableTask Is Nothing) Then
            Me.tableTask.InitVars()
        End If
    End Sub

    ''' <summary>
    ''' Sets the dataset-wide XML and comparison settings before it adds the single table.
    ''' DataSetName becomes the root element name when the dataset is written as XML. CaseSensitive
    ''' False makes string comparisons in Select, sorting and constraints ignore case.
    ''' EnforceConstraints True makes any constraint added later be checked on each edit.
    ''' </summary>
    Private Sub InitClass()
        Me.DataSetName = "TaskData"
        Me.Prefix = ""
        ' XML namespace of the dataset's root element; the table's InitClass overrides it per
        ' column with an empty namespace.
        Me.Namespace = "http://tempuri.org/TasksData.xsd"
        Me.CaseSensitive = False
        Me.EnforceConstraints = True
        ' The table constructor has already created every column by this point, so the dataset
        ' holds its full schema as soon as the table is added.
        Me.tableTask = New SchedulerTaskDataTable()
        Me.Tables.Add(Me.tableTask)
    End Sub

    ''' <summary>
    ''' Runs for changes to both Tables and Relations. Only removals are acted on, because only a
    ''' removal can take away the cached table; additions are ignored.
    ''' </summary>
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs)
        If (e.Action = System.ComponentModel.CollectionChangeAction.Remove) Then
            Me.InitVars()
        End If
    End Sub

    ''' <summary>
    ''' Signature shared by the four typed row events that SchedulerTaskDataTable raises, with the
    ''' table itself passed as sender.
    ''' </summary>
    Public Delegate Sub TaskRowChangeEventHandler(ByVal sender As Object, ByVal e As TaskRowChangeEvent)

    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Serializable(), _
     System.Diagnostics.DebuggerStepThrough()> _
    Public Class SchedulerTaskDataTable
        Inherits DataTable
        Implements System.Collections.IEnumerable
        ''' <summary>
        ''' Each column field below is filled twice: InitClass creates the column, and InitVars
        ''' re-reads it by name after cloning or schema changes. A column renamed in one of those
        ''' methods must therefore be renamed in the other. Every row of this table is a TaskRow,
        ''' because NewRowFromBuilder creates them.
        ''' </summary>
        Private columnTaskIdx As DataColumn
        Private columnTaskID As DataColumn
        Private columnTaskName As DataColumn
        Private columnSchedule As DataColumn
        Private columnBeginDateTime As DataColumn
        Private columnEndDate As DataColumn
        Private columnAccountName As DataColumn
        Private columnLastRun As DataColumn
        Private columnNextRun As DataColumn
        Private columnFrequency As DataColumn
        Private columnFrequencyDesc As DataColumn
        Private columnGroupName As DataColumn
        Private columnReportID As DataColumn
        Private columnReportName As DataColumn
        Private columnPhysicalName As DataColumn
        Private columnFolderType As DataColumn
        Private columnSubscribed As DataColumn
        Private columnBroken As DataColumn
        Private columnStartDate As DataColumn
        Private columnStartTime As DataColumn
        Private columnOutputFormat As DataColumn
        Private columnPassword As DataColumn
        Private columnAttachFilename As DataColumn
        Private columnJan As DataColumn
        Private columnFeb As DataColumn
        Private columnMar As DataColumn
        Private columnApr As DataColumn
        Private columnMay As DataColumn
        Private columnJun As DataColumn
        Private columnJul As DataColumn
        Private columnAug As DataColumn
        Private columnSep As DataColumn
        Private columnOct As DataColumn
        Private columnNov As DataColumn
        Private columnDec As DataColumn
        Private columnDailyChoice As DataColumn
        Private columnDailyEveryNthDay As DataColumn
        Private columnWeeklyEveryNthWeek As DataColumn
        Private columnWeekDays As DataColumn
        Private columnMonthlyChoice As DataColumn
        Private columnMonthlyDay As DataColumn
        Private columnMonthlyNthOccurrence As DataColumn
        Private columnMonthlyDayOfWeek As DataColumn
        Private columnDurationMinutes As DataColumn
        Private columnIntervalMinutes As DataColumn

        ''' <summary>
        ''' Passes "Task" as the table name, then builds the columns. The dataset's InitVars looks
        ''' the table up under that name, and each row is written as an element of that name in XML.
        ''' </summary>
        Friend Sub New()
            MyBase.New("Task")
            Me.InitClass()
        End Sub

        '''<summary>
        '''Gets the count of items in the table.
        '''</summary>
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property Count() As Integer
            Get
                ' Counts every entry in Rows, including rows marked Deleted but not yet accepted,
                ' because DataRowCollection keeps those until AcceptChanges.
                Return Me.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' The column accessors are Friend, so only code in this assembly, chiefly TaskRow, reaches
        ''' the DataColumn objects. They return the cached fields, which are only as current as the
        ''' last InitClass or InitVars.
        ''' </summary>
        Friend ReadOnly Property TaskIdxColumn() As DataColumn
            Get
                Return Me.columnTaskIdx
            End Get
        End Property

        Friend ReadOnly Property TaskIDColumn() As DataColumn
            Get
                Return Me.columnTaskID
            End Get
        End Property

        Friend ReadOnly Property TaskNameColumn() As DataColumn
            Get
                Return Me.columnTaskName
            End Get
        End Property

        Friend ReadOnly Property ScheduleColumn() As DataColumn
            Get
                Return Me.columnSchedule
            End Get
        End Property

        Friend ReadOnly Property BeginDateTimeColumn() As DataColumn
            Get
                Return Me.columnBeginDateTime
            End Get
        End Property

        Friend ReadOnly Property StartDateColumn() As DataColumn
            Get
                Return Me.columnStartDate
            End Get
        End Property

        Friend ReadOnly Property StartTimeColumn() As DataColumn
            Get
                Return Me.columnStartTime
            End Get
        End Property

        Friend ReadOnly Property EndDateColumn() As DataColumn
            Get
                Return Me.columnEndDate
            End Get
        End Property

        Friend ReadOnly Property AccountNameColumn() As DataColumn
            Get
                Return Me.columnAccountName
            End Get
        End Property

        Friend ReadOnly Property LastRunColumn() As DataColumn
            Get
                Return Me.columnLastRun
            End Get
        End Property

        Friend ReadOnly Property NextRunColumn() As DataColumn
            Get
                Return Me.columnNextRun
            End Get
        End Property

        Friend ReadOnly Property FrequencyColumn() As DataColumn
            Get
                Return Me.columnFrequency
            End Get
        End Property

        Friend ReadOnly Property FrequencyDescColumn() As DataColumn
            Get
                Return Me.columnFrequencyDesc
            End Get
        End Property

        Friend ReadOnly Property GroupNameColumn() As DataColumn
            Get
                Return Me.columnGroupName
            End Get
        End Property

        ''' <summary>
        ''' Returns the field columnReportID, whose column is named "ReportScheduleID"; InitVars
        ''' looks it up under that name.
        ''' </summary>
        Friend ReadOnly Property ReportScheduleIDColumn() As DataColumn
            Get
                Return Me.columnReportID
            End Get
        End Property

        Friend ReadOnly Property ReportNameColumn() As DataColumn
            Get
                Return Me.columnReportName
            End Get
        End Property

        Friend ReadOnly Property PhysicalNameColumn() As DataColumn
            Get
                Return Me.columnPhysicalName
            End Get
        End Property

        Friend ReadOnly Property FolderTypeColumn() As DataColumn
            Get
                Return Me.columnFolderType
            End Get
        End Property

        Friend ReadOnly Property SubscribedColumn() As DataColumn
            Get
                Return Me.columnSubscribed
            End Get
        End Property

        Friend ReadOnly Property BrokenColumn() As DataColumn
            Get
                Return Me.columnBroken
            End Get
        End Property

        Friend ReadOnly Property OutputFormatColumn() As DataColumn
            Get
                Return Me.columnOutputFormat
            End Get
        End Property

        Friend ReadOnly Property AttachFilenameColumn() As DataColumn
            Get
                Return Me.columnAttachFilename
            End Get
        End Property

        Friend ReadOnly Property PasswordColumn() As DataColumn
            Get
                Return Me.columnPassword
            End Get
        End Property

        ''' <summary>
        ''' The twelve month columns, Jan through Dec, are created as String columns, while TaskRow
        ''' exposes them as Boolean.
        ''' </summary>
        Friend ReadOnly Property JanColumn() As DataColumn
            Get
                Return Me.columnJan
            End Get
        End Property

        Friend ReadOnly Property FebColumn() As DataColumn
            Get
                Return Me.columnFeb
            End Get
        End Property

        Friend ReadOnly Property MarColumn() As DataColumn
            Get
                Return Me.columnMar
            End Get
        End Property

        Friend ReadOnly Property AprColumn() As DataColumn
            Get
                Return Me.columnApr
            End Get
        End Property

        Friend ReadOnly Property MayColumn() As DataColumn
            Get
                Return Me.columnMay
            End Get
        End Property

        Friend ReadOnly Property JunColumn() As DataColumn
            Get
                Return Me.columnJun
            End Get
        End Property

        Friend ReadOnly Property JulColumn() As DataColumn
            Get
                Return Me.columnJul
            End Get
        End Property

        Friend ReadOnly Property AugColumn() As DataColumn
            Get
                Return Me.columnAug
            End Get
        End Property

        Friend ReadOnly Property SepColumn() As DataColumn
            Get
                Return Me.columnSep
            End Get
        End Property

        Friend ReadOnly Property OctColumn() As DataColumn
            Get
                Return Me.columnOct
            End Get
        End Property

        Friend ReadOnly Property NovColumn() As DataColumn
            Get
                Return Me.columnNov
            End Get
        End Property

        Friend ReadOnly Property DecColumn() As DataColumn
            Get
                Return Me.columnDec
            End Get
        End Property

        ''' <summary>
        ''' From DailyChoice through IntervalMinutes, InitClass makes the Choice, WeekDays,
        ''' NthOccurrence, DayOfWeek and minute columns Int32, and the EveryNth and MonthlyDay
        ''' columns String.
        ''' </summary>
        Friend ReadOnly Property DailyChoiceColumn() As DataColumn
            Get
                Return Me.columnDailyChoice
            End Get
        End Property

        Friend ReadOnly Property DailyEveryNthDayColumn() As DataColumn
            Get
                Return Me.columnDailyEveryNthDay
            End Get
        End Property

        Friend ReadOnly Property WeeklyEveryNthWeekColumn() As DataColumn
            Get
                Return Me.columnWeeklyEveryNthWeek
            End Get
        End Property

        Friend ReadOnly Property WeekDaysColumn() As DataColumn
            Get
                Return Me.columnWeekDays
            End Get
        End Property

        Friend ReadOnly Property MonthlyChoiceColumn() As DataColumn
            Get
                Return Me.columnMonthlyChoice
            End Get
        End Property

        Friend ReadOnly Property MonthlyDayColumn() As DataColumn
            Get
                Return Me.columnMonthlyDay
            End Get
        End Property

        Friend ReadOnly Property MonthlyNthOccurrenceColumn() As DataColumn
            Get
                Return Me.columnMonthlyNthOccurrence
            End Get
        End Property

        Friend ReadOnly Property MonthlyDayOfWeekColumn() As DataColumn
            Get
                Return Me.columnMonthlyDayOfWeek
            End Get
        End Property

        Friend ReadOnly Property DurationMinutesColumn() As DataColumn
            Get
                Return Me.columnDurationMinutes
            End Get
        End Property

        Friend ReadOnly Property IntervalMinutesColumn() As DataColumn
            Get
                Return Me.columnIntervalMinutes
            End Get
        End Property

        ''' <summary>
        ''' Casts the row at the given position to TaskRow. Valid positions run from 0 to Count - 1,
        ''' and any other index makes the Rows indexer throw IndexOutOfRangeException. The cast
        ''' itself holds for every row this table creates.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As TaskRow
            Get
                Return CType(Me.Rows(index), TaskRow)
            End Get
        End Property

        ''' <summary>
        ''' Raised after a row change is applied, once the base RowChanged handlers have run; see
        ''' OnRowChanged.
        ''' </summary>
        Public Event TaskRowChanged As TaskRowChangeEventHandler

        ''' <summary>
        ''' Raised before a change is applied, after the base RowChanging handlers. An exception
        ''' thrown by a handler propagates out of the edit that triggered it.
        ''' </summary>
        Public Event TaskRowChanging As TaskRowChangeEventHandler

        ''' <summary>
        ''' Raised after a row has been deleted, with the row already in the Deleted state.
        ''' </summary>
        Public Event TaskRowDeleted As TaskRowChangeEventHandler

        ''' <summary>
        ''' Raised before a row is deleted, after the base RowDeleting handlers.
        ''' </summary>
        Public Event TaskRowDeleting As TaskRowChangeEventHandler

        ''' <summary>
        ''' Adds a row created earlier with NewTaskRow. The row must belong to this table and must
        ''' not already be in Rows, or Rows.Add throws.
        ''' </summary>
        Public Overloads Sub AddTaskRow(ByVal row As TaskRow)
            Me.Rows.Add(row)
        End Sub

        ''' <summary>
        ''' Positional overload that builds a fresh TaskRow, fills it from an array and adds it. The
        ''' array order must match the column order set in InitClass. Only the first 12 or 18
        ''' columns receive values; the rest, from StartDate onward, keep their default DBNull, so
        ''' their getters throw until something sets them.
        ''' </summary>
        Public Overloads Function AddTaskRow( _
                    ByVal TaskIdx As Long, _
                    ByVal TaskID As String, _
                    ByVal TaskName As String, _
                    ByVal Schedule As String, _
                    ByVal BeginDateTime As Date, _
                    ByVal EndDate As String, _
                    ByVal AccountName As String, _
                    ByVal LastRun As String, _
                    ByVal NextRun As String, _
                    ByVal Frequency As Integer, _
                    ByVal FrequencyDesc As String, _
                    ByVal GroupName As String, _
                    ByVal ReportScheduleID As Integer, _
                    ByVal ReportName As String, _
                    ByVal PhysicalName As String, _
                    ByVal FolderType As Integer, _
                    ByVal Subscribed As Integer, _
                    ByVal Broken As Integer _
                    ) As TaskRow
            ' NewRow goes through NewRowFromBuilder, so the result is a TaskRow already tied to
            ' this table but not yet in Rows.
            Dim rowTaskRow As TaskRow = CType(Me.NewRow(), TaskRow)
            ' A ReportScheduleID of -1 selects the short array. ReportScheduleID through Broken
            ' then get no values and stay DBNull, IsReportIDNull returns True, and the ReportName,
            ' PhysicalName, FolderType, Subscribed and Broken arguments are dropped. Any other
            ' value, 0 included, fills all 18 columns; for example, 7 lands in ReportScheduleID,
            ' followed by the five report values.
            If ReportScheduleID = -1 Then
                ' Assigning an array shorter than the column count sets only the leading columns.
                ' Items 0 to 11 here land in TaskIdx through GroupName.
                rowTaskRow.ItemArray = New Object() {TaskIdx, TaskID, TaskName, Schedule, BeginDateTime, EndDate, AccountName, LastRun, NextRun, Frequency, FrequencyDesc, GroupName}
            Else
                ' Items 12 to 17 land in ReportScheduleID, ReportName, PhysicalName, FolderType,
                ' Subscribed and Broken, the ordinals InitClass gives those columns.
                rowTaskRow.ItemArray = New Object() {TaskIdx, TaskID, TaskName, Schedule, BeginDateTime, EndDate, AccountName, LastRun, NextRun, Frequency, FrequencyDesc, GroupName, ReportScheduleID, ReportName, PhysicalName, FolderType, Subscribed, Broken}
            End If
            ' Adding raises the Changing and Changed events with action Add, so TaskRowChanging
            ' and TaskRowChanged both fire before the row is returned.
            Me.Rows.Add(rowTaskRow)
            ' The returned row is already in Rows, so the caller can set the later columns, such
            ' as StartDate or the month flags, on it directly.
            Return rowTaskRow
        End Function

        ''' <summary>
        ''' Enumerates Rows directly, so For Each over the table yields the TaskRow objects in
        ''' collection order, typed as Object.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return Me.Rows.GetEnumerator()
        End Function

        ''' <summary>
        ''' The base Clone builds the copy through CreateInstance and copies this table's schema
        ''' into it, without rows. InitVars then re-reads the copy's column fields by name, so they
        ''' point at the columns the copy actually holds.
        ''' </summary>
        Public Overrides Function Clone() As DataTable
            Dim cln As SchedulerTaskDataTable = CType(MyBase.Clone(), SchedulerTaskDataTable)
            cln.InitVars()
            Return cln
        End Function

        ''' <summary>
        ''' Lets base operations such as Clone and Copy create a SchedulerTaskDataTable instead of a
        ''' plain DataTable, so the typed overrides keep working in the copy. The new instance runs
        ''' its own InitClass first.
        ''' </summary>
        Protected Overrides Function CreateInstance() As DataTable
            Return New SchedulerTaskDataTable()
        End Function

        ''' <summary>
        ''' Looks each column up by name. A name with no matching column leaves its field Nothing,
        ''' and the TaskRow members that use that field then fail. The dataset's InitVars calls this
        ''' whenever its Tables or Relations lose an entry, and Clone calls it on the copy.
        ''' </summary>
        Friend Sub InitVars()
            Me.columnTaskIdx = MyBase.Columns("TaskIdx")
            Me.columnTaskID = MyBase.Columns("TaskID")
            Me.columnTaskName = MyBase.Columns("TaskName")
            Me.columnSchedule = MyBase.Columns("Schedule")
            Me.columnBeginDateTime = MyBase.Columns("BeginDateTime")
            Me.columnEndDate = MyBase.Columns("EndDate")
            Me.columnAccountName = MyBase.Columns("AccountName")
            Me.columnLastRun = MyBase.Columns("LastRun")
            Me.columnNextRun = MyBase.Columns("NextRun")
            Me.columnFrequency = MyBase.Columns("Frequency")
            Me.columnFrequencyDesc = MyBase.Columns("FrequencyDesc")
            Me.columnGroupName = MyBase.Columns("GroupName")
            ' The column name here is "ReportScheduleID", not the field's name.
            Me.columnReportID = MyBase.Columns("ReportScheduleID")
            Me.columnReportName = MyBase.Columns("ReportName")
            Me.columnPhysicalName = MyBase.Columns("PhysicalName")
            Me.columnFolderType = MyBase.Columns("FolderType")
            Me.columnSubscribed = MyBase.Columns("Subscribed")
            Me.columnBroken = MyBase.Columns("Broken")
            Me.columnStartDate = MyBase.Columns("StartDate")
            Me.columnStartTime = MyBase.Columns("StartTime")
            Me.columnOutputFormat = MyBase.Columns("OutputFormat")
            Me.columnAttachFilename = MyBase.Columns("AttachFilename")
            Me.columnPassword = MyBase.Columns("Password")
            Me.columnJan = MyBase.Columns("Jan")
            Me.columnFeb = MyBase.Columns("Feb")
            Me.columnMar = MyBase.Columns("Mar")
            Me.columnApr = MyBase.Columns("Apr")
            Me.columnMay = MyBase.Columns("May")
            Me.columnJun = MyBase.Columns("Jun")
            Me.columnJul = MyBase.Columns("Jul")
            Me.columnAug = MyBase.Columns("Aug")
            Me.columnSep = MyBase.Columns("Sep")
            Me.columnOct = MyBase.Columns("Oct")
            Me.columnNov = MyBase.Columns("Nov")
            Me.columnDec = MyBase.Columns("Dec")
            Me.columnDailyChoice = MyBase.Columns("DailyChoice")
            Me.columnDailyEveryNthDay = MyBase.Columns("DailyEveryNthDay")
            Me.columnWeeklyEveryNthWeek = MyBase.Columns("WeeklyEveryNthWeek")
            Me.columnWeekDays = MyBase.Columns("WeekDays")
            Me.columnMonthlyChoice = MyBase.Columns("MonthlyChoice")
            Me.columnMonthlyDay = MyBase.Columns("MonthlyDay")
            Me.columnMonthlyNthOccurrence = MyBase.Columns("MonthlyNthOccurrence")
            Me.columnMonthlyDayOfWeek = MyBase.Columns("MonthlyDayOfWeek")
            Me.columnDurationMinutes = MyBase.Columns("DurationMinutes")
            Me.columnIntervalMinutes = MyBase.Columns("IntervalMinutes")
        End Sub

        ''' <summary>
        ''' Creates every column with no expression and with MappingType.Attribute, so WriteXml
        ''' writes each row as one Task element with its cells as attributes and leaves DBNull cells
        ''' out. The order of the Add calls fixes the column ordinals: TaskIdx is 0, GroupName 11
        ''' and Broken 17, and the positional AddTaskRow depends on that order.
        ''' </summary>
        Private Sub InitClass()
            ' TaskIdx is Int64 and BeginDateTime is DateTime. EndDate, StartDate, StartTime,
            ' LastRun and NextRun are text, and Frequency plus the report codes ReportScheduleID,
            ' FolderType, Subscribed and Broken are Int32.
            Me.columnTaskIdx = New DataColumn("TaskIdx", GetType(System.Int64), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnTaskIdx)
            Me.columnTaskID = New DataColumn("TaskID", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnTaskID)
            Me.columnTaskName = New DataColumn("TaskName", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnTaskName)
            Me.columnSchedule = New DataColumn("Schedule", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnSchedule)
            Me.columnBeginDateTime = New DataColumn("BeginDateTime", GetType(System.DateTime), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnBeginDateTime)
            Me.columnEndDate = New DataColumn("EndDate", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnEndDate)
            Me.columnAccountName = New DataColumn("AccountName", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnAccountName)
            Me.columnLastRun = New DataColumn("LastRun", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnLastRun)
            Me.columnNextRun = New DataColumn("NextRun", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnNextRun)
            Me.columnFrequency = New DataColumn("Frequency", GetType(System.Int32), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnFrequency)
            Me.columnFrequencyDesc = New DataColumn("FrequencyDesc", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnFrequencyDesc)
            Me.columnGroupName = New DataColumn("GroupName", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnGroupName)
            Me.columnReportID = New DataColumn("ReportScheduleID", GetType(System.Int32), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnReportID)
            Me.columnReportName = New DataColumn("ReportName", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnReportName)
            Me.columnPhysicalName = New DataColumn("PhysicalName", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnPhysicalName)
            Me.columnFolderType = New DataColumn("FolderType", GetType(System.Int32), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnFolderType)
            Me.columnSubscribed = New DataColumn("Subscribed", GetType(System.Int32), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnSubscribed)
            Me.columnBroken = New DataColumn("Broken", GetType(System.Int32), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnBroken)
            Me.columnStartDate = New DataColumn("StartDate", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnStartDate)
            Me.columnStartTime = New DataColumn("StartTime", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnStartTime)
            Me.columnOutputFormat = New DataColumn("OutputFormat", GetType(System.Int32), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnOutputFormat)
            Me.columnAttachFilename = New DataColumn("AttachFilename", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnAttachFilename)
            Me.columnPassword = New DataColumn("Password", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnPassword)
            ' The month columns are text columns, and TaskRow converts them to and from Boolean on
            ' each access.
            Me.columnJan = New DataColumn("Jan", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnJan)
            Me.columnFeb = New DataColumn("Feb", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnFeb)
            Me.columnMar = New DataColumn("Mar", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnMar)
            Me.columnApr = New DataColumn("Apr", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnApr)
            Me.columnMay = New DataColumn("May", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnMay)
            Me.columnJun = New DataColumn("Jun", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnJun)
            Me.columnJul = New DataColumn("Jul", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnJul)
            Me.columnAug = New DataColumn("Aug", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnAug)
            Me.columnSep = New DataColumn("Sep", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnSep)
            Me.columnOct = New DataColumn("Oct", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnOct)
            Me.columnNov = New DataColumn("Nov", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnNov)
            Me.columnDec = New DataColumn("Dec", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnDec)
            Me.columnDailyChoice = New DataColumn("DailyChoice", GetType(System.Int32), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnDailyChoice)
            Me.columnDailyEveryNthDay = New DataColumn("DailyEveryNthDay", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnDailyEveryNthDay)
            Me.columnWeeklyEveryNthWeek = New DataColumn("WeeklyEveryNthWeek", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnWeeklyEveryNthWeek)
            Me.columnWeekDays = New DataColumn("WeekDays", GetType(System.Int32), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnWeekDays)
            Me.columnMonthlyChoice = New DataColumn("MonthlyChoice", GetType(System.Int32), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnMonthlyChoice)
            Me.columnMonthlyDay = New DataColumn("MonthlyDay", GetType(System.String), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnMonthlyDay)
            ' Added before MonthlyNthOccurrence, so its ordinal is one lower even though its field
            ' and accessor come after.
            Me.columnMonthlyDayOfWeek = New DataColumn("MonthlyDayOfWeek", GetType(System.Int32), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnMonthlyDayOfWeek)
            Me.columnMonthlyNthOccurrence = New DataColumn("MonthlyNthOccurrence", GetType(System.Int32), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnMonthlyNthOccurrence)
            Me.columnDurationMinutes = New DataColumn("DurationMinutes", GetType(System.Int32), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnDurationMinutes)
            Me.columnIntervalMinutes = New DataColumn("IntervalMinutes", GetType(System.Int32), Nothing, System.Data.MappingType.Attribute)
            MyBase.Columns.Add(Me.columnIntervalMinutes)
            ' Pins the XML namespace of every column to empty, so the attributes are written
            ' unqualified, whatever namespace the table or dataset carries.
            Me.columnTaskIdx.Namespace = ""
            Me.columnTaskID.Namespace = ""
            Me.columnTaskName.Namespace = ""
            Me.columnSchedule.Namespace = ""
            Me.columnBeginDateTime.Namespace = ""
            Me.columnEndDate.Namespace = ""
            Me.columnStartDate.Namespace = ""
            Me.columnStartTime.Namespace = ""
            Me.columnAccountName.Namespace = ""
            Me.columnLastRun.Namespace = ""
            Me.columnNextRun.Namespace = ""
            Me.columnFrequency.Namespace = ""
            Me.columnFrequencyDesc.Namespace = ""
            Me.columnGroupName.Namespace = ""
            Me.columnReportID.Namespace = ""
            Me.columnReportName.Namespace = ""
            Me.columnPhysicalName.Namespace = ""
            Me.columnFolderType.Namespace = ""
            Me.columnSubscribed.Namespace = ""
            Me.columnBroken.Namespace = ""
            Me.columnOutputFormat.Namespace = ""
            Me.columnAttachFilename.Namespace = ""
            Me.columnPassword.Namespace = ""
            Me.columnJan.Namespace = ""
            Me.columnFeb.Namespace = ""
            Me.columnMar.Namespace = ""
            Me.columnApr.Namespace = ""
            Me.columnMay.Namespace = ""
            Me.columnJun.Namespace = ""
            Me.columnJul.Namespace = ""
            Me.columnAug.Namespace = ""
            Me.columnSep.Namespace = ""
            Me.columnOct.Namespace = ""
            Me.columnNov.Namespace = ""
            Me.columnDec.Namespace = ""
            Me.columnDailyChoice.Namespace = ""
            Me.columnDailyEveryNthDay.Namespace = ""
            Me.columnWeeklyEveryNthWeek.Namespace = ""
            Me.columnWeekDays.Namespace = ""
            Me.columnMonthlyChoice.Namespace = ""
            Me.columnMonthlyDay.Namespace = ""
            Me.columnMonthlyNthOccurrence.Namespace = ""
            Me.columnMonthlyDayOfWeek.Namespace = ""
            Me.columnDurationMinutes.Namespace = ""
            Me.columnIntervalMinutes.Namespace = ""
        End Sub

        ''' <summary>
        ''' Returns a detached TaskRow with this table's schema and every cell DBNull. Fill it and
        ''' pass it to AddTaskRow(row) to insert it.
        ''' </summary>
        Public Function NewTaskRow() As TaskRow
            Return CType(Me.NewRow(), TaskRow)
        End Function

        ''' <summary>
        ''' The base calls this for every row it creates, including through NewRow, so every row of
        ''' this table is a TaskRow and the casts in the event overrides and the indexer hold.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New TaskRow(builder)
        End Function

        ''' <summary>
        ''' Tells the base the row type, which it uses when it creates arrays of rows, such as the
        ''' ones Select returns.
        ''' </summary>
        Protected Overrides Function GetRowType() As System.Type
            Return GetType(TaskRow)
        End Function

        ''' <summary>
        ''' Calls the base first, so plain RowChanged handlers run before TaskRowChanged. The action
        ''' is passed through unchanged, for example Add after AddTaskRow or Change after a property
        ''' set.
        ''' </summary>
        Protected Overrides Sub OnRowChanged(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent TaskRowChanged(Me, New TaskRowChangeEvent(CType(e.Row, TaskRow), e.Action))
        End Sub

        ''' <summary>
        ''' Same wrapping for the before-change notification: base RowChanging handlers first, then
        ''' TaskRowChanging with the same row and action.
        ''' </summary>
        Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent TaskRowChanging(Me, New TaskRowChangeEvent(CType(e.Row, TaskRow), e.Action))
        End Sub

        ''' <summary>
        ''' The row passed along is already Deleted, so reading its current values through the typed
        ''' properties throws DeletedRowInaccessibleException. Handlers can rely on Row identity and
        ''' Action instead.
        ''' </summary>
        Protected Overrides Sub OnRowDeleted(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent TaskRowDeleted(Me, New TaskRowChangeEvent(CType(e.Row, TaskRow), e.Action))
        End Sub

        ''' <summary>
        ''' Raised while the row still holds its values, so TaskRowDeleting handlers can still read
        ''' the typed properties.
        ''' </summary>
        Protected Overrides Sub OnRowDeleting(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent TaskRowDeleting(Me, New TaskRowChangeEvent(CType(e.Row, TaskRow), e.Action))
        End Sub

        ''' <summary>
        ''' Removes the row from Rows outright instead of marking it Deleted, so no Deleted row
        ''' remains in the table afterwards.
        ''' </summary>
        Public Sub RemoveTaskRow(ByVal row As TaskRow)
            Me.Rows.Remove(row)
        End Sub

    End Class

    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    <Serializable(), _
     System.Diagnostics.DebuggerStepThrough()> _
    Public Class TaskRow
        Inherits DataRow
        ''' <summary>
        ''' Every typed getter in this class reads through the cached table's column fields and
        ''' converts the value with CType. A DBNull cell cannot be converted, so the resulting
        ''' InvalidCastException is rethrown as StrongTypingException with the original as the inner
        ''' exception. The IsXNull and SetXNull pairs further down test and clear cells, so callers
        ''' can avoid that exception.
        ''' </summary>
        Private tableTask As SchedulerTaskDataTable

        ''' <summary>
        ''' Only the table's NewRowFromBuilder calls this. The base constructor ties the row to its
        ''' table, so Me.Table is already a SchedulerTaskDataTable when it is cached here.
        ''' </summary>
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
            Me.tableTask = CType(Me.Table, SchedulerTaskDataTable)
        End Sub

        Public Property TaskIdx() As Long
            Get
                Try
                    ' TaskIdx is the only Int64 column. On rows where it may be unset, for example
                    ' rows from NewTaskRow, check IsTaskIdxNull before reading.
                    Return CType(Me(Me.tableTask.TaskIdxColumn), Long)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Long)
                ' The setter goes through the DataRow indexer, so the value is checked against the
                ' column type and the column and row change events fire, including the typed ones
                ' the table wraps around them.
                Me(Me.tableTask.TaskIdxColumn) = value
            End Set
        End Property

        Public Property TaskID() As String
            Get
                Try
                    ' Assigning Nothing through a String setter stores DBNull, so reading the cell
                    ' afterwards throws StrongTypingException rather than returning Nothing; test
                    ' IsTaskIDNull first.
                    Return CType(Me(Me.tableTask.TaskIDColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.TaskIDColumn) = value
            End Set
        End Property

        Public Property TaskName() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.TaskNameColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.TaskNameColumn) = value
            End Set
        End Property

        Public Property Schedule() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.ScheduleColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.ScheduleColumn) = value
            End Set
        End Property

        Public Property BeginDateTime() As Date
            Get
                Try
                    ' Returns the value held in the only DateTime column. A DBNull cell throws
                    ' StrongTypingException, as with every other getter.
                    Return CType(Me(Me.tableTask.BeginDateTimeColumn), Date)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Date)
                Me(Me.tableTask.BeginDateTimeColumn) = value
            End Set
        End Property

        Public Property EndDate() As String
            Get
                Try
                    ' Kept as plain text, like StartDate, StartTime, LastRun and NextRun. No date
                    ' parsing happens in this class, so the format is whatever was stored.
                    Return CType(Me(Me.tableTask.EndDateColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.EndDateColumn) = value
            End Set
        End Property

        Public Property StartDate() As String
            Get
                Try
                    ' StartDate and StartTime sit after the report block in column order, so the
                    ' positional AddTaskRow never fills them and they stay DBNull until set.
                    Return CType(Me(Me.tableTask.StartDateColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.StartDateColumn) = value
            End Set
        End Property

        Public Property StartTime() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.StartTimeColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.StartTimeColumn) = value
            End Set
        End Property

        Public Property AccountName() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.AccountNameColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.AccountNameColumn) = value
            End Set
        End Property

        Public Property LastRun() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.LastRunColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.LastRunColumn) = value
            End Set
        End Property

        Public Property NextRun() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.NextRunColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.NextRunColumn) = value
            End Set
        End Property

        Public Property Frequency() As Integer
            Get
                Try
                    ' Frequency is stored as a number and FrequencyDesc as separate text, and
                    ' nothing in this class keeps the two in step.
                    Return CType(Me(Me.tableTask.FrequencyColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Integer)
                Me(Me.tableTask.FrequencyColumn) = value
            End Set
        End Property

        Public Property FrequencyDesc() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.FrequencyDescColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.FrequencyDescColumn) = value
            End Set
        End Property

        Public Property GroupName() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.GroupNameColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.GroupNameColumn) = value
            End Set
        End Property

        Public Property ReportScheduleID() As Integer
            Get
                Try
                    ' Throws StrongTypingException on rows added through AddTaskRow with
                    ' ReportScheduleID -1, because those rows leave this cell DBNull; check
                    ' IsReportIDNull first.
                    Return CType(Me(Me.tableTask.ReportScheduleIDColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Integer)
                Me(Me.tableTask.ReportScheduleIDColumn) = value
            End Set
        End Property

        Public Property ReportName() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.ReportNameColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.ReportNameColumn) = value
            End Set
        End Property

        Public Property PhysicalName() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.PhysicalNameColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.PhysicalNameColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' The column stores Int32 while this property exposes text. A read gives the number as
        ''' digits, so 3 reads as "3", and a written string must convert to Int32 or the column
        ''' rejects it with an exception.
        ''' </summary>
        Public Property FolderType() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.FolderTypeColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.FolderTypeColumn) = value
            End Set
        End Property

        Public Property Subscribed() As Integer
            Get
                Try
                    ' Subscribed, Broken, OutputFormat, FolderType, AttachFilename and Password
                    ' have no IsNull or SetNull helpers in this class; DataRow.IsNull with the
                    ' column name tests them instead.
                    Return CType(Me(Me.tableTask.SubscribedColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Integer)
                Me(Me.tableTask.SubscribedColumn) = value
            End Set
        End Property

        Public Property Broken() As Integer
            Get
                Try
                    Return CType(Me(Me.tableTask.BrokenColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Integer)
                Me(Me.tableTask.BrokenColumn) = value
            End Set
        End Property

        Public Property OutputFormat() As Integer
            Get
                Try
                    ' OutputFormat is never filled by the positional AddTaskRow, so a row built
                    ' that way throws here until the value is set.
                    Return CType(Me(Me.tableTask.OutputFormatColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Integer)
                Me(Me.tableTask.OutputFormatColumn) = value
            End Set
        End Property

        Public Property AttachFilename() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.AttachFilenameColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.AttachFilenameColumn) = value
            End Set
        End Property

        Public Property Password() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.PasswordColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.PasswordColumn) = value
            End Set
        End Property

        Public Property Jan() As Boolean
            Get
                Try
                    ' The column holds text, so CType converts the stored string with Visual
                    ' Basic's rules. "True" or "False" in any letter case converts, numeric text
                    ' converts as nonzero for True, and any other text makes the conversion throw,
                    ' which is also rethrown as StrongTypingException.
                    Return CType(Me(Me.tableTask.JanColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                ' Stores the Boolean into the text column, which keeps its string form; reading it
                ' back goes through the conversion described above.
                Me(Me.tableTask.JanColumn) = value
            End Set
        End Property

        Public Property Feb() As Boolean
            Get
                Try
                    Return CType(Me(Me.tableTask.FebColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.tableTask.FebColumn) = value
            End Set
        End Property

        Public Property Mar() As Boolean
            Get
                Try
                    Return CType(Me(Me.tableTask.MarColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.tableTask.MarColumn) = value
            End Set
        End Property

        Public Property Apr() As Boolean
            Get
                Try
                    Return CType(Me(Me.tableTask.AprColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.tableTask.AprColumn) = value
            End Set
        End Property

        Public Property May() As Boolean
            Get
                Try
                    Return CType(Me(Me.tableTask.MayColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.tableTask.MayColumn) = value
            End Set
        End Property

        Public Property Jun() As Boolean
            Get
                Try
                    Return CType(Me(Me.tableTask.JunColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.tableTask.JunColumn) = value
            End Set
        End Property

        Public Property Jul() As Boolean
            Get
                Try
                    Return CType(Me(Me.tableTask.JulColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.tableTask.JulColumn) = value
            End Set
        End Property

        Public Property Aug() As Boolean
            Get
                Try
                    Return CType(Me(Me.tableTask.AugColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.tableTask.AugColumn) = value
            End Set
        End Property

        Public Property Sep() As Boolean
            Get
                Try
                    Return CType(Me(Me.tableTask.SepColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.tableTask.SepColumn) = value
            End Set
        End Property

        Public Property Oct() As Boolean
            Get
                Try
                    Return CType(Me(Me.tableTask.OctColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.tableTask.OctColumn) = value
            End Set
        End Property

        Public Property Nov() As Boolean
            Get
                Try
                    Return CType(Me(Me.tableTask.NovColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.tableTask.NovColumn) = value
            End Set
        End Property

        Public Property [Dec]() As Boolean
            Get
                Try
                    ' Reads the December flag the same way as the other months, converting the
                    ' column's text to Boolean.
                    Return CType(Me(Me.tableTask.DecColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(Me.tableTask.DecColumn) = value
            End Set
        End Property

        Public Property DailyChoice() As Integer
            Get
                Try
                    ' DailyChoice is an Int32 cell. Which values it takes is decided by the code
                    ' that writes it, since this class only stores and returns it.
                    Return CType(Me(Me.tableTask.DailyChoiceColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Integer)
                Me(Me.tableTask.DailyChoiceColumn) = value
            End Set
        End Property

        Public Property DailyEveryNthDay() As String
            Get
                Try
                    ' Stored and returned as text, even though the neighbouring choice and
                    ' day-of-week cells are Int32.
                    Return CType(Me(Me.tableTask.DailyEveryNthDayColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.DailyEveryNthDayColumn) = value
            End Set
        End Property

        Public Property WeeklyEveryNthWeek() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.WeeklyEveryNthWeekColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.WeeklyEveryNthWeekColumn) = value
            End Set
        End Property

        Public Property WeekDays() As Integer
            Get
                Try
                    ' Returned as a single Int32; this class does not split it into separate days.
                    Return CType(Me(Me.tableTask.WeekDaysColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Integer)
                Me(Me.tableTask.WeekDaysColumn) = value
            End Set
        End Property

        Public Property MonthlyChoice() As Integer
            Get
                Try
                    Return CType(Me(Me.tableTask.MonthlyChoiceColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Integer)
                Me(Me.tableTask.MonthlyChoiceColumn) = value
            End Set
        End Property

        Public Property MonthlyDay() As String
            Get
                Try
                    Return CType(Me(Me.tableTask.MonthlyDayColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(Me.tableTask.MonthlyDayColumn) = value
            End Set
        End Property

        Public Property MonthlyNthOccurrence() As Integer
            Get
                Try
                    ' Its column comes after MonthlyDayOfWeek in ordinal order, although this
                    ' property and its field come first.
                    Return CType(Me(Me.tableTask.MonthlyNthOccurrenceColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Integer)
                Me(Me.tableTask.MonthlyNthOccurrenceColumn) = value
            End Set
        End Property

        Public Property MonthlyDayOfWeek() As Integer
            Get
                Try
                    Return CType(Me(Me.tableTask.MonthlyDayOfWeekColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Integer)
                Me(Me.tableTask.MonthlyDayOfWeekColumn) = value
            End Set
        End Property

        Public Property DurationMinutes() As Integer
            Get
                Try
                    ' DurationMinutes and IntervalMinutes are Int32 cells. Like every recurrence
                    ' cell, they stay DBNull on rows from the positional AddTaskRow until set.
                    Return CType(Me(Me.tableTask.DurationMinutesColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Integer)
                Me(Me.tableTask.DurationMinutesColumn) = value
            End Set
        End Property

        Public Property IntervalMinutes() As Integer
            Get
                Try
                    Return CType(Me(Me.tableTask.IntervalMinutesColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Integer)
                Me(Me.tableTask.IntervalMinutesColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' Each IsXNull asks the base whether the cell's current value is DBNull. Each SetXNull
        ''' writes DBNull through the indexer, which raises the same change events as an ordinary
        ''' set.
        ''' </summary>
        Public Function IsTaskIdxNull() As Boolean
            Return Me.IsNull(Me.tableTask.TaskIdxColumn)
        End Function

        Public Sub SetTaskIdxNull()
            ' Convert.DBNull is DBNull.Value, so after this call IsTaskIdxNull returns True and
            ' the TaskIdx getter throws StrongTypingException.
            Me(Me.tableTask.TaskIdxColumn) = System.Convert.DBNull
        End Sub

        Public Function IsTaskIDNull() As Boolean
            Return Me.IsNull(Me.tableTask.TaskIDColumn)
        End Function

        Public Sub SetTaskIDNull()
            Me(Me.tableTask.TaskIDColumn) = System.Convert.DBNull
        End Sub

        Public Function IsTaskNameNull() As Boolean
            Return Me.IsNull(Me.tableTask.TaskNameColumn)
        End Function

        Public Sub SetTaskNameNull()
            Me(Me.tableTask.TaskNameColumn) = System.Convert.DBNull
        End Sub

        Public Function IsScheduleNull() As Boolean
            Return Me.IsNull(Me.tableTask.ScheduleColumn)
        End Function

        Public Sub SetScheduleNull()
            Me(Me.tableTask.ScheduleColumn) = System.Convert.DBNull
        End Sub

        ''' <summary>
        ''' Used before reading BeginDateTime on rows that did not come through the positional
        ''' AddTaskRow, which always fills that cell.
        ''' </summary>
        Public Function IsBeginDateTimeNull() As Boolean
            Return Me.IsNull(Me.tableTask.BeginDateTimeColumn)
        End Function

        Public Sub SetBeginDateTimeNull()
            Me(Me.tableTask.BeginDateTimeColumn) = System.Convert.DBNull
        End Sub

        Public Function IsEndDateNull() As Boolean
            Return Me.IsNull(Me.tableTask.EndDateColumn)
        End Function

        Public Sub SetEndDateNull()
            Me(Me.tableTask.EndDateColumn) = System.Convert.DBNull
        End Sub

        Public Function IsStartDateNull() As Boolean
            Return Me.IsNull(Me.tableTask.StartDateColumn)
        End Function

        Public Sub SetStartDateNull()
            Me(Me.tableTask.StartDateColumn) = System.Convert.DBNull
        End Sub

        Public Function IsStartTimeNull() As Boolean
            Return Me.IsNull(Me.tableTask.StartTimeColumn)
        End Function

        Public Sub SetStartTimeNull()
            Me(Me.tableTask.StartTimeColumn) = System.Convert.DBNull
        End Sub

        Public Function IsAccountNameNull() As Boolean
            Return Me.IsNull(Me.tableTask.AccountNameColumn)
        End Function

        Public Sub SetAccountNameNull()
            Me(Me.tableTask.AccountNameColumn) = System.Convert.DBNull
        End Sub

        Public Function IsLastRunNull() As Boolean
            Return Me.IsNull(Me.tableTask.LastRunColumn)
        End Function

        Public Sub SetLastRunNull()
            Me(Me.tableTask.LastRunColumn) = System.Convert.DBNull
        End Sub

        Public Function IsNextRunNull() As Boolean
            Return Me.IsNull(Me.tableTask.NextRunColumn)
        End Function

        Public Sub SetNextRunNull()
            Me(Me.tableTask.NextRunColumn) = System.Convert.DBNull
        End Sub

        Public Function IsFrequencyNull() As Boolean
            Return Me.IsNull(Me.tableTask.FrequencyColumn)
        End Function

        Public Sub SetFrequencyNull()
            Me(Me.tableTask.FrequencyColumn) = System.Convert.DBNull
        End Sub

        Public Function IsFrequencyDescNull() As Boolean
            Return Me.IsNull(Me.tableTask.FrequencyDescColumn)
        End Function

        Public Sub SetFrequencyDescNull()
            Me(Me.tableTask.FrequencyDescColumn) = System.Convert.DBNull
        End Sub

        Public Function IsGroupNameNull() As Boolean
            Return Me.IsNull(Me.tableTask.GroupNameColumn)
        End Function

        Public Sub SetGroupNameNull()
            Me(Me.tableTask.GroupNameColumn) = System.Convert.DBNull
        End Sub

        ''' <summary>
        ''' The method is named after the field rather than the column: it tests the
        ''' ReportScheduleID cell, which is DBNull on rows added with ReportScheduleID -1.
        ''' </summary>
        Public Function IsReportIDNull() As Boolean
            Return Me.IsNull(Me.tableTask.ReportScheduleIDColumn)
        End Function

        ''' <summary>
        ''' Clearing the cell makes the row read like one added with ReportScheduleID -1, although
        ''' ReportName and the other report cells keep their values.
        ''' </summary>
        Public Sub SetReportIDNull()
            Me(Me.tableTask.ReportScheduleIDColumn) = System.Convert.DBNull
        End Sub

        Public Function IsReportNameNull() As Boolean
            Return Me.IsNull(Me.tableTask.ReportNameColumn)
        End Function

        Public Sub SetReportNameNull()
            Me(Me.tableTask.ReportNameColumn) = System.Convert.DBNull
        End Sub

        Public Function IsPhysicalNameNull() As Boolean
            Return Me.IsNull(Me.tableTask.PhysicalNameColumn)
        End Function

        Public Sub SetPhysicalNameNull()
            Me(Me.tableTask.PhysicalNameColumn) = System.Convert.DBNull
        End Sub

        Public Function IsDailyChoiceNull() As Boolean
            Return Me.IsNull(Me.tableTask.DailyChoiceColumn)
        End Function

        Public Sub SetDailyChoiceNull()
            Me(Me.tableTask.DailyChoiceColumn) = System.Convert.DBNull
        End Sub

        Public Function IsDailyEveryNthDayNull() As Boolean
            Return Me.IsNull(Me.tableTask.DailyEveryNthDayColumn)
        End Function

        Public Sub SetDailyEveryNthDayNull()
            Me(Me.tableTask.DailyEveryNthDayColumn) = System.Convert.DBNull
        End Sub

        Public Function IsWeeklyEveryNthWeekNull() As Boolean
            Return Me.IsNull(Me.tableTask.WeeklyEveryNthWeekColumn)
        End Function

        Public Sub SetWeeklyEveryNthWeekNull()
            Me(Me.tableTask.WeeklyEveryNthWeekColumn) = System.Convert.DBNull
        End Sub

        Public Function IsWeekDaysNull() As Boolean
            Return Me.IsNull(Me.tableTask.WeekDaysColumn)
        End Function

        Public Sub SetWeekDaysNull()
            Me(Me.tableTask.WeekDaysColumn) = System.Convert.DBNull
        End Sub

        ''' <summary>
        ''' A month cell that is DBNull does not read as False; the getter throws, so test it here
        ''' before reading Jan.
        ''' </summary>
        Public Function IsJanNull() As Boolean
            Return Me.IsNull(Me.tableTask.JanColumn)
        End Function

        Public Sub SetJanNull()
            Me(Me.tableTask.JanColumn) = System.Convert.DBNull
        End Sub

        Public Function IsFebNull() As Boolean
            Return Me.IsNull(Me.tableTask.FebColumn)
        End Function

        Public Sub SetFebNull()
            Me(Me.tableTask.FebColumn) = System.Convert.DBNull
        End Sub

        Public Function IsMarNull() As Boolean
            Return Me.IsNull(Me.tableTask.MarColumn)
        End Function

        Public Sub SetMarNull()
            Me(Me.tableTask.MarColumn) = System.Convert.DBNull
        End Sub

        Public Function IsAprNull() As Boolean
            Return Me.IsNull(Me.tableTask.AprColumn)
        End Function

        Public Sub SetAprNull()
            Me(Me.tableTask.AprColumn) = System.Convert.DBNull
        End Sub

        Public Function IsMayNull() As Boolean
            Return Me.IsNull(Me.tableTask.MayColumn)
        End Function

        Public Sub SetMayNull()
            Me(Me.tableTask.MayColumn) = System.Convert.DBNull
        End Sub

        Public Function IsJunNull() As Boolean
            Return Me.IsNull(Me.tableTask.JunColumn)
        End Function

        Public Sub SetJunNull()
            Me(Me.tableTask.JunColumn) = System.Convert.DBNull
        End Sub

        Public Function IsJulNull() As Boolean
            Return Me.IsNull(Me.tableTask.JulColumn)
        End Function

        Public Sub SetJulNull()
            Me(Me.tableTask.JulColumn) = System.Convert.DBNull
        End Sub

        Public Function IsAugNull() As Boolean
            Return Me.IsNull(Me.tableTask.AugColumn)
        End Function

        Public Sub SetAugNull()
            Me(Me.tableTask.AugColumn) = System.Convert.DBNull
        End Sub

        Public Function IsSepNull() As Boolean
            Return Me.IsNull(Me.tableTask.SepColumn)
        End Function

        Public Sub SetSepNull()
            Me(Me.tableTask.SepColumn) = System.Convert.DBNull
        End Sub

        Public Function IsOctNull() As Boolean
            Return Me.IsNull(Me.tableTask.OctColumn)
        End Function

        Public Sub SetOctNull()
            Me(Me.tableTask.OctColumn) = System.Convert.DBNull
        End Sub

        Public Function IsNovNull() As Boolean
            Return Me.IsNull(Me.tableTask.NovColumn)
        End Function

        Public Sub SetNovNull()
            Me(Me.tableTask.NovColumn) = System.Convert.DBNull
        End Sub

        ''' <summary>
        ''' Last of the month checks; the same rule holds for Dec as for the other eleven months.
        ''' </summary>
        Public Function IsDecNull() As Boolean
            Return Me.IsNull(Me.tableTask.DecColumn)
        End Function

        Public Sub SetDecNull()
            Me(Me.tableTask.DecColumn) = System.Convert.DBNull
        End Sub

        Public Function IsMonthlyChoiceNull() As Boolean
            Return Me.IsNull(Me.tableTask.MonthlyChoiceColumn)
        End Function

        Public Sub SetMonthlyChoiceNull()
            Me(Me.tableTask.MonthlyChoiceColumn) = System.Convert.DBNull
        End Sub

        Public Function IsMonthlyDayNull() As Boolean
            Return Me.IsNull(Me.tableTask.MonthlyDayColumn)
        End Function

        Public Sub SetMonthlyDayNull()
            Me(Me.tableTask.MonthlyDayColumn) = System.Convert.DBNull
        End Sub

        Public Function IsMonthlyNthOccurrenceNull() As Boolean
            Return Me.IsNull(Me.tableTask.MonthlyNthOccurrenceColumn)
        End Function

        Public Sub SetMonthlyNthOccurrenceNull()
            Me(Me.tableTask.MonthlyNthOccurrenceColumn) = System.Convert.DBNull
        End Sub

        Public Function IsMonthlyDayOfWeekNull() As Boolean
            Return Me.IsNull(Me.tableTask.MonthlyDayOfWeekColumn)
        End Function

        Public Sub SetMonthlyDayOfWeekNull()
            Me(Me.tableTask.MonthlyDayOfWeekColumn) = System.Convert.DBNull
        End Sub

        Public Function IsDurationMinutesNull() As Boolean
            Return Me.IsNull(Me.tableTask.DurationMinutesColumn)
        End Function

        Public Sub SetDurationMinutesNull()
            Me(Me.tableTask.DurationMinutesColumn) = System.Convert.DBNull
        End Sub

        ''' <summary>
        ''' IntervalMinutes is the final column, and this pair closes the null helpers, which cover
        ''' every column except the six without helpers noted at Subscribed.
        ''' </summary>
        Public Function IsIntervalMinutesNull() As Boolean
            Return Me.IsNull(Me.tableTask.IntervalMinutesColumn)
        End Function

        Public Sub SetIntervalMinutesNull()
            Me(Me.tableTask.IntervalMinutesColumn) = System.Convert.DBNull
        End Sub

    End Class

    '''<summary>
    '''Row event argument class
    '''</summary>
    <Serializable(), _
     System.Diagnostics.DebuggerStepThrough()> _
    Public Class TaskRowChangeEvent
        Inherits EventArgs
        ''' <summary>
        ''' Immutable carrier for the typed events: the row and the action are set once in the
        ''' constructor and can only be read afterwards.
        ''' </summary>
        Private eventRow As TaskRow
        Private eventAction As DataRowAction

        ''' <summary>
        ''' The table's On... overrides call this with the row cast to TaskRow and the action taken
        ''' unchanged from the base event arguments.
        ''' </summary>
        Public Sub New(ByVal row As TaskRow, ByVal action As DataRowAction)
            MyBase.New()
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As TaskRow
            Get
                ' The same TaskRow instance that is in the table, not a copy, so a handler's
                ' changes to it act on the table.
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As DataRowAction
            Get
                ' Tells handlers which kind of change fired the event, for example Add, Change or
                ' Delete.
                Return Me.eventAction
            End Get
        End Property
    End Class

End Class
