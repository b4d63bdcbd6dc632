' Brings an installation up to date in three areas: the metadata database schema, the XML settings
' file and the saved report definitions. IsDBUpToDate probes tables, columns and a few row counts
' to classify the metadata database. UpgradeMetadataDatabase sends SQL Server, Oracle and MySQL to
' routines that add whatever those probes would find missing, with each step guarded so a rerun
' skips finished work. UpgradeSettings edits the settings document in memory and saves it once.
' LoopThruReports converts automatic joins to catalogs, then backs up, reloads and re-saves each
' selected report older than the last report change, writing an HTML log.
#Region "Imports directives"
Imports System.Xml
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
#End Region

''' <summary>
''' One instance holds the settings, database context and metadata helper built by the constructor.
''' The report counters and log builders are per-run state that LoopThruReports resets at its start,
''' so one instance cannot keep two report runs apart.
''' </summary>
Public Class ahUpgradeJAVA


#Region "Enumeration"


    ''' <summary>
    ''' Result of IsDBUpToDate. EM_NoDB means opening or probing threw, and EM_Empty means the
    ''' schema listing had no tables. EM_NonAdHoc means tables exist but Objects does not. EM_Old
    ''' means a later probe found a missing column or table, or leftover legacy rows. EM_New means
    ''' the schema passed every probe but Objects has no rows. Anything else is EM_UpToDate.
    ''' </summary>
    Public Enum E_MetaDBStatus
        EM_NoDB = 0
        EM_Old = 1
        EM_UpToDate = 2
        EM_Empty = 3
        EM_NonAdHoc = 4
        EM_New = 5
    End Enum

#End Region

    ''' <summary>
    ''' Filled in the constructor from the executing assembly as Major.Minor.Build, so the revision
    ''' part is dropped. IsReportUpToDate reports this value when no report needs upgrading.
    ''' </summary>
    Public AppVersion As String
    ''' <summary>
    ''' These are Shared fields, so every new instance overwrites them with the same values. Each
    ''' holds the last entry of its change array, which makes the order of the arrays significant:
    ''' the newest version must stay last.
    ''' </summary>
    Public Shared LastChangedReportVersion As String
    Public Shared LastChangedMetaVersion As String
    Public Shared LastChangedRightsVersion As String

    ''' <summary>
    ''' Versions at which the report definition format changed. Only the final entry is read, as
    ''' LastChangedReportVersion. LoopThruReports re-saves a report whose loaded version compares
    ''' below it: a report at 10.0.0 is upgraded against "10.0.9", while one already at 10.0.9
    ''' counts as no change.
    ''' </summary>
    Dim arrReportChanges As String() = New String() {"8.0.0", "8.0.40", "10.0.9"}
    ''' <summary>
    ''' Versions at which the metadata schema changed. The constructor reads only the last entry,
    ''' "10.0.0", into LastChangedMetaVersion, so appending a newer version here updates that value
    ''' without other edits.
    ''' </summary>
    Dim arrMetadataChanges As String() = New String() {"8.0.0", "8.0.40", "8.1.16", "9.0.0", "9.1.0", "9.2.0", "9.2.17", "9.2.33", "9.5.0", "10.0.0"}

    'List of changes (if multiple change on one version, enlist the version only once in arrChangedMetaVer.
    Dim arrRightChanges As String() = New String() {"8.2.12", "9.0.0"}

    ''' <summary>
    ''' Built once in the constructor. Every probe that is not given a connection string falls back
    ''' to its MetadataConnection, and the upgrade routines read the scheduling and report backup
    ''' values from it.
    ''' </summary>
    Private mySettings As ahSettings
    Private objCyrefenSystem As cyrefenSystem
    ''' <summary>
    ''' Initialized in the constructor. Its MetadataConnection feeds DBInfo, and its
    ''' SourceConnections supply the database type for the catalog columns created during automatic
    ''' join conversion.
    ''' </summary>
    Private DBContext As DatabaseContext
    ''' <summary>
    ''' Metadata helper used for reports, folders, relations, catalogs and columns.
    ''' CheckAutomaticJoins replaces it with a new instance over mySettings.MetadataConnection, so
    ''' the UpgradeMeta built later in LoopThruReports receives that replacement.
    ''' </summary>
    Private DBInfo As ahMetadata

    ''' <summary>
    ''' Guillemet brackets delimit object keys and column IDs inside column definitions and
    ''' formulas, as in «12_0_0».«45». BRCT_PRD_BRCT is the separator between the two parts and is
    ''' what FixColumnIDForContent searches for.
    ''' </summary>
    Private Const BRCT_OPN As String = "«"
    Private Const SPC_BRCT_OPN As String = " «"
    Private Const BRCT_CLS As String = "»"
    Private Const BRCT_CLS_SPC As String = "» "
    Private Const BRCT_PRD_BRCT As String = "».«"
    Private Const BRCT_SPC_BRCT As String = "» «"

    'Properties used for recording the report upgrade and transfering the information to the report upgrade page of the browser.
    Private myLogMessage As Text.StringBuilder
    ''' <summary>
    ''' Per-run tallies for LoopThruReports. Each selected report is counted as succeeded, no change
    ''' or failed, and the matching list builder gets its ahReport name followed by an HTML line
    ''' break for the summary log.
    ''' </summary>
    Private mySucceeded As Integer
    Private mySucceededList As Text.StringBuilder
    Private myNoChange As Integer
    Private myNoChangeList As Text.StringBuilder
    Private myFailedList As Text.StringBuilder
    Private myFailed As Integer
    ''' <summary>
    ''' Metadata ID of the user named Admin, looked up once in the constructor. LoopThruReports
    ''' loads and saves every report on that user's behalf.
    ''' </summary>
    Private AdminID As Integer

    ''' <summary>
    ''' The context is initialized before its MetadataConnection is handed to ahMetadata, and the
    ''' admin lookup needs that ahMetadata, so the first lines keep their order. The cyrefenSystem
    ''' object is prepared last, after the version strings are set.
    ''' </summary>
    Public Sub New()
        mySettings = ahUtility.NewSettings()
        DBContext = New DatabaseContext
        DBContext.Init()

        DBInfo = New ahMetadata(DBContext.MetadataConnection)
        AdminID = DBInfo.GetUserID("Admin")

        Dim v As System.Version
        v = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        AppVersion = String.Format("{0}.{1}.{2}", v.Major, v.Minor, v.Build)
        ' Each Last… value is the final array element; for example arrRightChanges yields "9.0.0".
        ' An empty array would make the index -1 and throw here.
        LastChangedReportVersion = arrReportChanges(arrReportChanges.Length - 1)
        LastChangedMetaVersion = arrMetadataChanges(arrMetadataChanges.Length - 1)
        LastChangedRightsVersion = arrRightChanges(arrRightChanges.Length - 1)

        objCyrefenSystem = New cyrefenSystem()
        ' The instance folder decides which application cyrefenSystem loads: AdHocJava when
        ' IsAdHocJavaDir recognizes the physical path, AdHoc otherwise.
        If ahUtility.IsAdHocJavaDir(ahUtility.GetInstancePhysicalPath) Then
            objCyrefenSystem.Load(cyrefenSystem.AppName.AdHocJava)
        Else
            objCyrefenSystem.Load(cyrefenSystem.AppName.AdHoc)
        End If
        objCyrefenSystem.Settings = mySettings
    End Sub

    ''' <summary>
    ''' True for the four engines listed (MySQL, Oracle, SQL CE and SQL Server) and False for any
    ''' other metadata database type. UpgradeMetadataDatabase has routines for three of them; for
    ''' SQL CE it returns True without running any statement.
    ''' </summary>
    Public Function IsMetaSupported() As Boolean
        Select Case mySettings.MetadataConnection.DatabaseType
            Case ahUtility.DatabaseType.DB_TYPE_MYSQL, ahUtility.DatabaseType.DB_TYPE_ORACLE, _
            ahUtility.DatabaseType.DB_TYPE_SQLCE, ahUtility.DatabaseType.DB_TYPE_SQLSERVER
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Classifies a metadata database by probing it in stages. Each stage runs only while the
    ''' status is still EM_UpToDate, so the first failing stage decides the result. With ConStr
    ''' empty, the settings' metadata connection is used, and because ConStr is ByRef the caller
    ''' gets that connection string back. With ConStr given, iDbType and iConnType must also be
    ''' given, since their -1 defaults are cast straight to the enums.
    ''' </summary>
    Public Function IsDBUpToDate(Optional ByRef ConStr As String = "", _
                Optional ByVal iDbType As Integer = -1, _
                Optional ByVal iConnType As Integer = -1) As E_MetaDBStatus

        Dim Connection As ahConnection = Nothing
        Dim sDesc As String = ""
        Dim dbConnection As DatabaseConnection = mySettings.MetadataConnection
        Dim con As ahUtility.ConnectionType
        Dim dbType As ahUtility.DatabaseType

        ' sDesc stays empty on this branch, so every IsTable and IsColumn call below also falls
        ' back to the settings connection.
        If ConStr = "" Then
            ConStr = dbConnection.ConnectionString
            dbType = dbConnection.DatabaseType
            con = dbConnection.dbConnectionType
        Else
            ' Passing the caller's string as sDesc makes each probe open that same database rather
            ' than the configured one.
            sDesc = ConStr
            dbType = CType(iDbType, ahUtility.DatabaseType)
            con = CType(iConnType, ahUtility.ConnectionType)
        End If

        ' The status starts optimistic; each later check only lowers it, and once lowered no
        ' further stage runs.
        Dim eMetaStatus As E_MetaDBStatus = E_MetaDBStatus.EM_UpToDate


        Try
            ' Any exception from here to the end of the Try turns the result into EM_NoDB. That
            ' includes a failed Open, a failed schema read or a failed count query.
            Connection = New ahConnection(ConStr, con)


            Connection.Open()

            ' For any connection type outside this list no probe runs, so a successful Open leaves
            ' the result at EM_UpToDate.
            If con = ahUtility.ConnectionType.CN_TYPE_OLEDB Or _
            con = ahUtility.ConnectionType.CN_TYPE_MYSQL Or _
              con = ahUtility.ConnectionType.CN_TYPE_JDBC Or _
              con = ahUtility.ConnectionType.CN_TYPE_ORACLE Or _
                con = ahUtility.ConnectionType.CN_TYPE_SQLCE Then 'Tables dont exist in CodeBase
                ' Lists the database's tables. An empty list means a blank database and yields
                ' EM_Empty, whatever else is true.
                Dim dtTables As DataTable = ahUtility.GetSchemaTable(ConStr, dbType, _
                                                                     con, dbConnection.CommandTimeOut, False, Nothing, Nothing)
                dtTables.TableName = "Tables"
                If dtTables.Rows.Count > 0 Then 'New meta

                    ' Tables exist but Objects does not. EM_NonAdHoc then skips every later stage,
                    ' because each stage requires EM_UpToDate.
                    If IsTable("Objects", sDesc, dbType, con) = False Then
                        eMetaStatus = E_MetaDBStatus.EM_NonAdHoc
                    ElseIf eMetaStatus = E_MetaDBStatus.EM_UpToDate Then

                        ' Each IsColumn call opens and closes its own connection to the same
                        ' database, separate from Connection, so every check costs one connection.
                        ' VB's Or evaluates every operand, so all three columns are probed even
                        ' after one is found missing.
                        If IsColumn("ReportSchedules", "TaskID", sDesc, dbType, con) = False Or _
                        IsColumn("ReportSchedules", "Server", sDesc, dbType, con) = False Or _
                        IsColumn("ReportSchedules", "Method", sDesc, dbType, con) = False Then
                            eMetaStatus = E_MetaDBStatus.EM_Old

                        ElseIf eMetaStatus = E_MetaDBStatus.EM_UpToDate Then
                            ' Counts user-defined columns whose Definition still contains the
                            ' square-bracket separator "].". The upgrade routines rewrite those
                            ' brackets to guillemets, so any such row means the database is
                            ' EM_Old.
                            Dim objCmd As New ahCommand("SELECT Count(*) AS C FROM Columns Where ColumnType='U' AND Definition LIKE '%].%'", Connection)
                            If CType(objCmd.ExecuteScalar(), Int32) > 0 Then
                                eMetaStatus = E_MetaDBStatus.EM_Old
                            End If
                        End If

                    End If

                    If eMetaStatus = E_MetaDBStatus.EM_UpToDate Then
                        ' Second stage: columns and tables that the upgrade routines add. One
                        ' missing item is enough for EM_Old, and as in the first stage every
                        ' operand is evaluated.
                        If IsColumn("UserReport", "UsedRelationships", sDesc, dbType, con) = False Or _
                        IsColumn("UserReport", "UsedCascadingFilters", sDesc, dbType, con) = False Or _
                        IsColumn("UserReport", "UsedClasses", sDesc, dbType, con) = False Or _
                        IsColumn("UserReport", "UsedFormats", sDesc, dbType, con) = False Or _
                        IsColumn("JoinRelation", "HideJoin", sDesc, dbType, con) = False Or _
                        IsColumn("JoinRelation", "AutoReverse", sDesc, dbType, con) = False Or _
                        IsColumn("JoinRelation", "Description", sDesc, dbType, con) = False Or _
                    IsColumn("Users", "LastPasswordChange", sDesc, dbType, con) = False Or _
                    IsColumn("Objects", "ObjectSchema", sDesc, dbType, con) = False Or _
                    IsColumn("Objects", "ExplanationID", sDesc, dbType, con) = False Or _
                    IsColumn("Columns", "HideColumn", sDesc, dbType, con) = False Or _
                    IsColumn("Objects", "IsCatalogue", sDesc, dbType, con) = False Or _
                        IsTable("Templates", sDesc, dbType, con) = False Or _
                        IsTable("Categories", sDesc, dbType, con) = False Or _
                        IsTable("CategoryObjects", sDesc, dbType, con) = False Then
                            eMetaStatus = E_MetaDBStatus.EM_Old
                        ElseIf eMetaStatus = E_MetaDBStatus.EM_UpToDate Then

                            ' The upgrade routines delete rows with RoleObjects.AccessType 2 or
                            ' RoleColumns.AccessType 1, so finding any marks the database old.
                            ' GoTo L0 leaves the Try, which still runs the Finally block and
                            ' closes the connection before returning.
                            Dim objCmd As New ahCommand("SELECT Count(*) AS C FROM RoleObjects WHERE AccessType=2", Connection)
                            If CInt(objCmd.ExecuteScalar()) > 0 Then
                                eMetaStatus = E_MetaDBStatus.EM_Old
                                GoTo L0
                            End If
                            objCmd.CommandText = "SELECT Count(*) AS C FROM RoleColumns WHERE AccessType=1"
                            If CInt(objCmd.ExecuteScalar()) > 0 Then
                                eMetaStatus = E_MetaDBStatus.EM_Old
                                GoTo L0
                            End If
                        End If
                    End If

                    If eMetaStatus = E_MetaDBStatus.EM_UpToDate Then

                        ' Third stage: the user session table and the columns added alongside it.
                        ' The upgrade routines create the same three items.
                        If IsTable("UserSessions", sDesc, dbType, con) = False Or _
                        IsColumn("SessionParameters", "DataTypeCategory", sDesc, dbType, con) = False Or _
                        IsColumn("ParameterValues", "ParamValueType", sDesc, dbType, con) = False Then
                            eMetaStatus = E_MetaDBStatus.EM_Old
                        End If
                    End If

                    If eMetaStatus = E_MetaDBStatus.EM_UpToDate Then

                        ' Fourth stage: the report GUID, template rights and mobile flag columns.
                        ' The upgrade routines add and backfill each of them.
                        If IsColumn("UserReport", "ReportGUID", sDesc, dbType, con) = False Or _
                        IsColumn("Templates", "RightName", sDesc, dbType, con) = False Or _
                        IsColumn("UserReport", "Mobile", sDesc, dbType, con) = False Then
                            eMetaStatus = E_MetaDBStatus.EM_Old
                        End If
                    End If

                    If eMetaStatus = E_MetaDBStatus.EM_UpToDate Then

                        ' Fifth stage. IsCatalogDefinitionUpToDate fails when any catalog
                        ' definition's root DataSource lacks an ObjectKey attribute; the remaining
                        ' checks cover parameter columns. sDesc, dbType and con are passed on so
                        ' the catalog check reads the same database.
                        If (IsCatalogDefinitionUpToDate(sDesc, dbType, con) = False Or _
                        IsColumn("ObjectParameters", "ParamType", sDesc, dbType, con) = False Or _
                        IsColumn("ObjectParameters", "ParamName", sDesc, dbType, con) = False Or _
                        IsColumn("ObjectParameters", "ParamCaption", sDesc, dbType, con) = False Or _
                        IsColumn("ObjectParameters", "ParamDataType", sDesc, dbType, con) = False Or _
                        IsColumn("ObjectParameters", "ParamDirection", sDesc, dbType, con) = False Or _
                        IsColumn("ReportParameters", "ParamType", sDesc, dbType, con) = False Or _
                        IsColumn("ReportParameters", "ParamName", sDesc, dbType, con) = False) Then
                            eMetaStatus = E_MetaDBStatus.EM_Old
                        End If
                    End If

                    If eMetaStatus = E_MetaDBStatus.EM_UpToDate Then
                        ' Sixth stage: the UsedDatabases column, which each upgrade routine adds
                        ' after converting catalog keys.
                        If IsColumn("UserReport", "UsedDatabases", sDesc, dbType, con) = False Then
                            eMetaStatus = E_MetaDBStatus.EM_Old
                        End If
                    End If

                    If eMetaStatus = E_MetaDBStatus.EM_UpToDate Then
                        ' Reached only when every schema probe passed. A schema with no Objects
                        ' rows is reported as EM_New rather than up to date.
                        Dim objCmd As New ahCommand("SELECT Count(*) AS C FROM Objects", Connection)
                        If CType(objCmd.ExecuteScalar(), Int32) = 0 Then
                            eMetaStatus = E_MetaDBStatus.EM_New
                        End If
                    End If

                Else
                    eMetaStatus = E_MetaDBStatus.EM_Empty
                End If
            End If

        Catch ex As Exception
            ' IsTable, IsColumn and IsCatalogDefinitionUpToDate swallow their own errors, so
            ' exceptions landing here come from opening the connection, listing tables or the
            ' count queries.
            eMetaStatus = E_MetaDBStatus.EM_NoDB
        Finally
            ' Closes only when Open succeeded; Connection stays Nothing if its constructor threw.
            If Not IsNothing(Connection) AndAlso _
                Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try
' Target of the early exits in the second stage; the status set there is returned as is.
L0:
        Return eMetaStatus
    End Function

    ''' <summary>
    ''' Creates one metadata table with engine-specific DDL and seeds its rows through the same
    ''' command. cmd is ByRef, so the caller's command is replaced by the one created here and ends
    ''' holding the last insert's text. DataFormats has DDL for Access and SQL Server; Templates has
    ''' DDL for Access, SQL Server, Oracle and MySQL.
    ''' </summary>
    Private Sub BuildTable(ByVal DBType As ahUtility.DatabaseType, ByVal TableName As String, _
                           ByRef con As ahConnection, ByRef cmd As ahCommand)
        Dim sSQL As String

        Select Case TableName
            Case "DataFormats"
                ' Access DDL uses COUNTER for the auto-numbered key and BYTE for small flags. The
                ' SQL Server branch gives the same columns IDENTITY(1,1) and tinyint.
                If DBType = ahUtility.DatabaseType.DB_TYPE_ACCESS Then
                    sSQL = "CREATE TABLE DataFormats ( " &
                     "FormatID    COUNTER CONSTRAINT PK_DataFormats PRIMARY KEY, " &
                     " FormatKey  TEXT(50), " &
                     " FormatName  TEXT(50) NOT NULL, " &
                     " Format  TEXT(255) NOT NULL, " &
                     " Internal BYTE NOT NULL DEFAULT 0, " &
                     " AppliesTo    INTEGER NOT NULL DEFAULT 0, " &
                     " Explanation  TEXT(255), " &
                     " ExampleBefore  TEXT(50), " &
                     " ExampleAfter  TEXT(50), " &
                     " IsAvailable BYTE NOT NULL DEFAULT 1, " &
                     " SortOrder BYTE DEFAULT 0);"
                ElseIf DBType = ahUtility.DatabaseType.DB_TYPE_SQLSERVER Then
                    sSQL = "CREATE TABLE DataFormats ( " &
                        "FormatID        [int] IDENTITY (1, 1) NOT NULL , " &
                        "FormatKey       [varchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , " &
                        "FormatName      [varchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , " &
                        "Format          [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , " &
                        "Internal        [tinyint] NOT NULL DEFAULT (0) , " &
                        "AppliesTo       [int] NOT NULL DEFAULT (0), " &
                        "Explanation     [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , " &
                        "ExampleBefore   [varchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , " &
                        "ExampleAfter    [varchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , " &
                        "IsAvailable     [tinyint] NOT NULL DEFAULT (1) , " &
                        "SortOrder       [int] DEFAULT (0), " &
                        "CONSTRAINT [PK_DataFormats] PRIMARY KEY  CLUSTERED " &
                        "( [FormatID] ASC " &
                        "));"

                End If
                ' One command runs the CREATE and is then reused for every seed insert that
                ' follows.
                cmd = New ahCommand(sSQL, con)
                cmd.ExecuteNonQuery()

                ' Each seed row clears the previous row's parameter and binds its Explanation text
                ' through the one ? placeholder. FormatID is left to the identity column.
                ' SortOrder runs 1 to 21 in insert order, and rows share the AppliesTo values 9,
                ' 10, 12 or 8 by group.
                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                 "VALUES ('GeneralNumber','General Number', 'General Number', 1, 9, ?, 1);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display number with no thousand separator."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                 "VALUES ('Currency','Currency', 'Currency', 1, 9, ?, 2);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display number with thousand separator, if appropriate; display two digits to the right of the decimal separator. Output is based on system locale settings."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                 "VALUES ('IntegerFormat','Integer', '#0', 1, 9, ?, 3);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display whole number. If zero, then '0' is shown as empty cell."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('Fixed','Fixed', 'Fixed', 1, 9, ?, 4);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display at least one digit to the left and two digits to the right of the decimal separator."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('Standard','Standard', 'Standard', 1, 9, ?, 5);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display number with thousand separator, at least one digit to the left and two digits to the right of the decimal separator."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('Percent','Percent', 'Percent', 1, 9, ?, 6);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display number multiplied by 100 with a percent sign (%) appended to the right; always display two digits to the right of the decimal separator."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('Scientific','Scientific', 'Scientific', 1, 9, ?, 7);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Use standard scientific notation."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('TwoDigit','2-digit place holder', '2-digit place holder', 1, 9, ?, 8);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display number without thousand separator, at least one digit to the left and two digits to the right of the decimal separator."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('ThreeDigit','3-digit place holder', '3-digit place holder', 1, 9, ?, 9);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display number without thousand separator, at least one digit to the left and three digits to the right of the decimal separator."
                cmd.ExecuteNonQuery()


                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('GeneralDate','General Date', 'General Date', 1, 10, ?, 10);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display a date and/or time. For real numbers, display a date and time." &
                    "If there is no fractional part, display only a date. If there is no integer part, display time only. Date display is determined by your system settings."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('LongDate','Long Date', 'Long Date', 1, 10, ?, 11);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display a date according to your system's long date format."
                cmd.ExecuteNonQuery()

                ' MediumDate and, later, MediumTime are the only rows that name IsAvailable,
                ' inserting 0; every other row takes the column default of 1.
                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, IsAvailable, SortOrder) " &
                "VALUES ('MediumDate','Medium Date', 'Medium Date', 1, 10, ?, 0, 12);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display a date using the medium date format appropriate for the language version of the host application."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('ShortDate','Short Date', 'Short Date', 1, 10, ?, 13);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display a date using your system's short date format."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('LongTime','Long Time', 'Long Time', 1, 10, ?, 14);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display a time using your system's long time format; includes hours, minutes, seconds."
                cmd.ExecuteNonQuery()


                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, IsAvailable, SortOrder) " &
                "VALUES ('MediumTime','Medium Time', 'Medium Time', 1, 10, ?, 0, 15);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display time in 12-hour format using hours and minutes and the AM/PM designator."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('ShortTime','Short Time', 'Short Time', 1, 10, ?, 16);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display a time using the 24-hour format, for example, 17:45."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('YesNo','Yes/No', 'Yes/No', 1, 12, ?, 17);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display No if number is 0; otherwise, display Yes."
                cmd.ExecuteNonQuery()


                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                 "VALUES ('TrueFalse','True/False', 'True/False', 1, 12, ?, 18);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display False if number is 0; otherwise, display True."
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('OnOff','On/Off', 'On/Off', 1, 12, ?, 19);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Display Off if number is 0; otherwise, display On."
                cmd.ExecuteNonQuery()


                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('PreserveLineFeeds','Preserve Line Feeds', 'Preserve Line Feeds', 1, 8, ?, 20);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "Displays text with carriage returns recognized."
                cmd.ExecuteNonQuery()

                ' HTML is the only seed row with Internal 2; all the others use 1.
                cmd.CommandText = "INSERT INTO DataFormats (FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, SortOrder) " &
                "VALUES ('HTML','HTML', 'HTML', 2, 8, ?, 21);"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Explanation", OleDbType.VarChar).Value = "'HTML' preserves HTML tags so that they are not encoded - they are embedded rather than shown."
                cmd.ExecuteNonQuery()

            ' The Access, Oracle and MySQL tables allow NULL in RightName, but the SQL Server
            ' table does not. The seed inserts below pass an empty string for templates without a
            ' right, which every variant accepts.
            Case "Templates"
                If DBType = ahUtility.DatabaseType.DB_TYPE_ACCESS Then
                    sSQL = "CREATE TABLE Templates ( " &
                     "TemplateID      COUNTER CONSTRAINT PK_Templates PRIMARY KEY, " &
                     " TemplateName    TEXT(255) NOT NULL, " &
                     " TemplateKey     TEXT(50), " &
                     " TemplateType    BYTE NOT NULL DEFAULT 0, " &
                     " Description     TEXT(255) NOT NULL, " &
                     " OwnerID         INTEGER, " &
                     " UsedObjects     TEXT(255), " &
                     " UsedColumns     MEMO, " &
                     " IsDefault       BYTE NOT NULL DEFAULT 0, " &
                     " IsAvailable     BYTE NOT NULL DEFAULT 1, " &
                     " SortOrder       INTEGER, " &
                     " RightName       TEXT(100) NULL);"
                    cmd = New ahCommand(sSQL, con)
                    cmd.ExecuteNonQuery()
                ElseIf DBType = ahUtility.DatabaseType.DB_TYPE_SQLSERVER Then
                    sSQL = "CREATE TABLE Templates ( " &
                     "TemplateID        [int] IDENTITY (1, 1) NOT NULL , " &
                     "TemplateName      [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , " &
                     "TemplateKey       [varchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , " &
                     "TemplateType      [tinyint] NOT NULL DEFAULT (0) , " &
                     "Description       [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , " &
                     "OwnerID           [int] , " &
                     "UsedObjects       [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , " &
                     "UsedColumns       [varchar] (6000) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , " &
                     "IsDefault         [tinyint] NOT NULL DEFAULT (0) , " &
                     "IsAvailable       [tinyint] NOT NULL DEFAULT (1) , " &
                     "SortOrder         [int] , " &
                     "RightName         [varchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , " &
                     "CONSTRAINT [PK_Templates] PRIMARY KEY  CLUSTERED " &
                     "( [TemplateID] ASC " &
                     "));"
                    cmd = New ahCommand(sSQL, con)
                    cmd.ExecuteNonQuery()
                ElseIf DBType = ahUtility.DatabaseType.DB_TYPE_ORACLE Then
                    ' Oracle gets no identity column here, so the key comes from a sequence plus a
                    ' BEFORE INSERT trigger. The sequence is created first because the trigger
                    ' body selects its NEXTVAL.
                    sSQL = "CREATE SEQUENCE  Templates_TemplateID_SEQ  " &
                     "MINVALUE 1 MAXVALUE 999999999999999999999999 INCREMENT BY 1  NOCYCLE "
                    cmd = New ahCommand(sSQL, con)
                    cmd.ExecuteNonQuery()

                    sSQL = "CREATE TABLE Templates (" &
                     "TemplateID NUMBER(10,0) NOT NULL," &
                     "TemplateName VARCHAR2(255 CHAR)," &
                     "TemplateKey VARCHAR2(50 CHAR)," &
                     "TemplateType NUMBER(3,0) DEFAULT (0) NOT NULL," &
                     "Description VARCHAR2(255 CHAR)," &
                     "OwnerID NUMBER(10,0)," &
                     "UsedObjects VARCHAR2(255 CHAR)," &
                     "UsedColumns CLOB," &
                     "IsDefault NUMBER(3,0) DEFAULT (0) NOT NULL," &
                     "IsAvailable NUMBER(3,0) DEFAULT (1) NOT NULL," &
                     "SortOrder NUMBER(10,0)," &
                     "RightName VARCHAR2(100 CHAR))"
                    cmd = New ahCommand(sSQL, con)
                    cmd.ExecuteNonQuery()

                    sSQL = "ALTER TABLE Templates ADD CONSTRAINT PK_Templates PRIMARY KEY (TemplateID) ENABLE"
                    cmd = New ahCommand(sSQL, con)
                    cmd.ExecuteNonQuery()

                    sSQL = "CREATE INDEX Templates_TemplateTypeIdx ON Templates (TemplateType)"
                    cmd = New ahCommand(sSQL, con)
                    cmd.ExecuteNonQuery()

                    ' Fills TemplateID from the sequence only when an insert leaves it NULL, and
                    ' also assigns the value to sqlserver_utilities.identity. A package of that
                    ' name must therefore exist in the schema for the trigger to work.
                    sSQL = "CREATE OR REPLACE TRIGGER Templates_TemplateID_TRG BEFORE INSERT OR UPDATE ON Templates FOR EACH ROW " &
                    " DECLARE  v_newVal NUMBER(12) := 0; v_incval NUMBER(12) := 0; BEGIN   " &
                    "IF INSERTING AND :new.TemplateID IS NULL THEN     " &
                    "SELECT  Templates_TemplateID_SEQ.NEXTVAL INTO v_newVal FROM DUAL;     " &
                    "sqlserver_utilities.identity := v_newVal;      " &
                    ":new.TemplateID := v_newVal;   END IF; END;"
                    cmd = New ahCommand(sSQL, con)
                    cmd.ExecuteNonQuery()

                ElseIf DBType = ahUtility.DatabaseType.DB_TYPE_MYSQL Then
                    ' IF NOT EXISTS makes this CREATE do nothing when the table already exists.
                    ' AUTO_INCREMENT numbers TemplateID, and the TemplateType index is declared
                    ' inline.
                    sSQL = "CREATE TABLE IF NOT EXISTS `Templates` (" &
                    "`TemplateID` INT(10) NOT NULL AUTO_INCREMENT," &
                       "`TemplateName` VARCHAR(255) NULL," &
                       "`TemplateKey` VARCHAR(50) NULL," &
                       "`TemplateType` TINYINT(3) NOT NULL DEFAULT 0," &
                       "`Description` VARCHAR(255) NULL," &
                       "`OwnerID` INT(10) NULL, " &
                       "`UsedObjects` VARCHAR(255) NULL," &
                       "`UsedColumns` VARCHAR(6000) NULL," &
                       "`IsDefault` TINYINT(3) NOT NULL DEFAULT 0," &
                       "`IsAvailable` TINYINT(3) NOT NULL DEFAULT 1," &
                       "`SortOrder` INT(10) NULL, " &
                       "`RightName` VARCHAR(100) NULL," &
                       "PRIMARY KEY (`TemplateID`)," &
                       "INDEX `Templates_TemplateTypeIdx` (`TemplateType`))"
                    cmd = New ahCommand(sSQL, con)
                    cmd.ExecuteNonQuery()
                End If

                ' Six templates are seeded in a set order, and TemplateID is left to the database,
                ' so a fresh table gives them IDs 1 to 6. UpdateTemplateRights relies on the same
                ' numbering: 'Crosstab Report' is third, gets ID 3 and right RB_CTB. Only the
                ' second template has IsDefault 1.
                cmd.CommandText = "INSERT INTO Templates (TemplateName, Description, IsDefault, SortOrder, RightName) VALUES" &
                                  " ('Tabular Report with Header', 'Start with a tabular report with a header.', 0, 1, '')"
                cmd.Parameters.Clear()
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO Templates (TemplateName, Description, IsDefault, SortOrder, RightName) VALUES" &
                                  " ('Tabular Report without Header', 'Start with a tabular report without a header or style.', 1, 2, '')"
                cmd.Parameters.Clear()
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO Templates (TemplateName, Description, IsDefault, SortOrder, RightName) VALUES" &
                                  " ('Crosstab Report', 'Start with a crosstab, also known as a pivot table.', 0, 3, 'RB_CTB')"
                cmd.Parameters.Clear()
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO Templates (TemplateName, Description, IsDefault, SortOrder, RightName) VALUES" &
                                  " ('Bar Chart', 'Start with a bar chart without header or style.', 0, 4, 'RB_BCT')"
                cmd.Parameters.Clear()
                cmd.ExecuteNonQuery()

                cmd.CommandText = "INSERT INTO Templates (TemplateName, Description, IsDefault, SortOrder, RightName) VALUES" &
                                  " ('Tabular Report with Chart', 'Start with a tabular report and a pie chart.', 0, 5, 'RB_PCT')"
                cmd.Parameters.Clear()
                cmd.ExecuteNonQuery()

                ' RightName can hold several comma-separated rights; here three export rights
                ' apply to one template.
                cmd.CommandText = "INSERT INTO Templates (TemplateName, Description, IsDefault, SortOrder, RightName) VALUES" &
                                  " ('Tabular Report with Export', 'Start with a tabular report with export to Excel, Word, and PDF.', 0, 6, 'RB_XLS,RB_WRD,RB_PDF')"
                cmd.Parameters.Clear()
                cmd.ExecuteNonQuery()
        End Select

    End Sub

    ''' <summary>
    ''' Dispatches on the given database type. For any type without a routine, bSuccess stays True
    ''' and sErrMessage is not touched, so the caller sees success.
    ''' </summary>
    Public Function UpgradeMetadataDatabase(ByVal dbType As ahUtility.DatabaseType, _
                                   ByRef sErrMessage As String) As Boolean


        Dim bSuccess As Boolean = True

        Select Case dbType
            Case ahUtility.DatabaseType.DB_TYPE_SQLSERVER
                bSuccess = UpgradeAHSQLServer(sErrMessage)
            Case ahUtility.DatabaseType.DB_TYPE_ORACLE
                bSuccess = UpgradeAHOracle(sErrMessage)
            Case ahUtility.DatabaseType.DB_TYPE_MYSQL
                bSuccess = UpgradeAHMySQL(sErrMessage)
        End Select

        Return bSuccess

    End Function

    ''' <summary>
    ''' Adds each missing SQL Server column or table, guarded by IsColumn or IsTable so a rerun
    ''' skips finished steps, and widens several varchar columns on every run. Statements run one at
    ''' a time without a transaction. An exception therefore leaves the steps already done in place,
    ''' skips the rest and returns False with a preset message.
    ''' </summary>
    Private Function UpgradeAHSQLServer(ByRef sErrMessage As String) As Boolean
        Dim dbConnection As DatabaseConnection = mySettings.MetadataConnection
        Dim con As ahUtility.ConnectionType = dbConnection.dbConnectionType
        Dim Connection As New ahConnection(dbConnection.ConnectionString, con)
        Connection.Open()
        Dim cmd As New ahCommand("", Connection)
        Dim sSQL As String
        Dim bSuccess As Boolean = True

        sErrMessage = ""

        Try
            ' Checks the configured database type again, so a call whose settings name another
            ' engine runs no step and still returns True.
            If dbConnection.DatabaseType = ahUtility.DatabaseType.DB_TYPE_SQLSERVER Then
                ' IsColumn without connection arguments probes the settings' metadata database,
                ' the same one Connection points to, through a separate connection.
                If IsColumn("ReportSchedules", "TaskID") = False Then
                    sSQL = "ALTER TABLE ReportSchedules ADD TaskID [bigint];"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ReportSchedules", "Server") = False Then
                    sSQL = "ALTER TABLE ReportSchedules ADD [Server] [varchar](255) COLLATE SQL_Latin1_General_CP1_CI_AS;"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    ' A new Server column is backfilled with the configured scheduling server for
                    ' every existing schedule. Single quotes are doubled to stay inside the SQL
                    ' literal, so a'b is written as 'a''b'. An empty setting leaves the column
                    ' NULL.
                    Dim sCurrentServer As String = mySettings.SchedulingServer
                    If Not String.IsNullOrEmpty(sCurrentServer) Then
                        sSQL = "UPDATE ReportSchedules SET Server='" & sCurrentServer.Replace("'", "''") & "'"
                        cmd = New ahCommand(sSQL, Connection)
                        cmd.ExecuteNonQuery()
                    End If
                End If

                ' Method is added and then set on every existing schedule to the configured
                ' scheduling method. The value is numeric, so it is concatenated without quotes.
                If IsColumn("ReportSchedules", "Method") = False Then
                    sSQL = "ALTER TABLE ReportSchedules ADD [Method] [tinyint];"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "UPDATE ReportSchedules SET Method=" & CStr(mySettings.SchedulingMethod)
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                'This is to fix the schema names if any
                Dim objCols As New DataTable("Cols")
                ' Reads the user-defined columns whose definitions still use square brackets
                ' around the object.column separator; these are the same rows IsDBUpToDate counts.
                cmd = New ahCommand("SELECT * FROM Columns Where COLUMNTYPE='U' AND DEFINITION LIKE '%].%'", Connection)
                Dim objda As New ahDataAdapter(dbConnection.dbConnectionType, cmd)
                objda.ahFill(objCols)
                ' Placeholder style follows the connection type: named @ parameters for the native
                ' SQL Server type, ? for the others. Parameters are added in placeholder order, so
                ' positional binding lines up too.
                If dbConnection.dbConnectionType = ahUtility.ConnectionType.CN_TYPE_SQLSERVER Then
                    sSQL = "UPDATE Columns SET [DEFINITION]=@Definition WHERE COLUMNID=@ColumnID"
                Else
                    sSQL = "UPDATE Columns SET [DEFINITION]=? WHERE COLUMNID=?"
                End If

                cmd.CommandText = sSQL

                For Each row As DataRow In objCols.Rows
                    ' Every [ and ] in the definition becomes « and », not only the pair around
                    ' the separator. For example, [12_0_0].[45] becomes «12_0_0».«45».
                    Dim strDefinition As String = row("DEFINITION").ToString().Replace("[", "«").Replace("]", "»")
                    cmd.Parameters.Clear()
                    cmd.AddParameter("Definition", OleDb.OleDbType.VarChar).Value = strDefinition
                    cmd.AddParameter("ColumnID", OleDb.OleDbType.Integer).Value = row("COLUMNID")
                    cmd.ExecuteNonQuery()
                Next
                cmd.Parameters.Clear()

                If IsColumn("ReportSchedules", "Server") = False Then
                    sSQL = "ALTER TABLE ReportSchedules ADD [Server] [varchar](255) COLLATE SQL_Latin1_General_CP1_CI_AS;"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    Dim sCurrentServer As String = mySettings.SchedulingServer
                    If Not String.IsNullOrEmpty(sCurrentServer) Then
                        sSQL = "UPDATE ReportSchedules SET Server='" & sCurrentServer.Replace("'", "''") & "'"
                        cmd = New ahCommand(sSQL, Connection)
                        cmd.ExecuteNonQuery()
                    End If
                End If

                If IsColumn("ReportSchedules", "Method") = False Then
                    sSQL = "ALTER TABLE ReportSchedules ADD [Method] [tinyint];"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "UPDATE ReportSchedules SET Method=" & CStr(mySettings.SchedulingMethod)
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' The four UserReport "Used…" columns are nullable varchar(255) with no default,
                ' so existing reports simply get NULL.
                If IsColumn("UserReport", "UsedRelationships") = False Then
                    sSQL = "ALTER TABLE UserReport ADD [UsedRelationships] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL;"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                End If

                If IsColumn("UserReport", "UsedCascadingFilters") = False Then
                    sSQL = "ALTER TABLE UserReport ADD [UsedCascadingFilters] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL;"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("UserReport", "UsedClasses") = False Then
                    sSQL = "ALTER TABLE UserReport ADD [UsedClasses] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL;"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("UserReport", "UsedFormats") = False Then
                    sSQL = "ALTER TABLE UserReport ADD [UsedFormats] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL;"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("JoinRelation", "HideJoin") = False Then
                    ' On SQL Server, adding a nullable column with DEFAULT leaves existing rows
                    ' NULL unless WITH VALUES is given, so the UPDATE that follows sets 0 on every
                    ' existing row.
                    sSQL = "ALTER TABLE JoinRelation ADD [HideJoin] [tinyint] DEFAULT 0;"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE [JoinRelation] SET [HideJoin]=0"
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("JoinRelation", "AutoReverse") = False Then
                    ' Same pattern with default 1: existing relationships are set to 1 explicitly
                    ' after the column is added.
                    sSQL = "ALTER TABLE JoinRelation ADD [AutoReverse] [tinyint] DEFAULT 1;"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE [JoinRelation] SET [AutoReverse]=1"
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("JoinRelation", "Description") = False Then
                    sSQL = "ALTER TABLE JoinRelation ADD [Description] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL;"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' smalldatetime with no default, so existing users start with no recorded password
                ' change.
                If IsColumn("Users", "LastPasswordChange") = False Then
                    sSQL = "ALTER TABLE Users ADD LastPasswordChange [smalldatetime];"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' Runs on every upgrade: RoleName is redefined as varchar(64) with the set
                ' collation whether or not it already has that type.
                sSQL = "ALTER TABLE [Role] ALTER COLUMN [RoleName] [varchar] (64) COLLATE SQL_Latin1_General_CP1_CI_AS"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                ' ObjectSchema is added empty (NULL) for all existing objects.
                If IsColumn("Objects", "ObjectSchema") = False Then
                    sSQL = "ALTER TABLE [Objects] ADD [ObjectSchema] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("Objects", "ExplanationID") = False Then
                    ' ExplanationID is added as bigint with default 0 and then set to 0 on
                    ' existing rows, for the same reason as the earlier DEFAULT columns.
                    sSQL = "ALTER TABLE [Objects] ADD [ExplanationID] bigint DEFAULT 0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "UPDATE [Objects] SET [ExplanationID]=0"
                    cmd.ExecuteNonQuery()
                End If

                ' IsCatalogue defaults to 1, and every existing object is marked 1 right after the
                ' column is added.
                If IsColumn("Objects", "IsCatalogue") = False Then
                    sSQL = "ALTER TABLE [Objects] ADD [IsCatalogue] tinyint DEFAULT 1"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "UPDATE [Objects] SET [IsCatalogue]=1"
                    cmd.ExecuteNonQuery()
                End If

                ' HideColumn follows the same add-then-backfill pattern with 0, so no existing
                ' column becomes hidden.
                If IsColumn("Columns", "HideColumn") = False Then
                    sSQL = "ALTER TABLE Columns ADD [HideColumn] [tinyint] DEFAULT 0;"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE [Columns] SET [HideColumn]=0"
                    cmd.ExecuteNonQuery()
                End If

                ' Categories and CategoryObjects each sit behind their own existence check, so a
                ' run that created only one of them is completed by the next.
                If IsTable("Categories") = False Then
                    sSQL = "CREATE TABLE [Categories] ( " &
                    "[CategoryID] [int] IDENTITY (1, 1) NOT NULL " &
                    "CONSTRAINT [PK_Categories] PRIMARY KEY CLUSTERED , " &
                    "[DatabaseID] [int] NOT NULL, " &
                    " [CategoryName] [varchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , " &
                    "[Description] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL) "
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' CategoryObjects has a composite primary key on (CategoryID, ObjectID) plus one
                ' index per column.
                If IsTable("CategoryObjects") = False Then
                    sSQL = "CREATE TABLE [CategoryObjects] ( " &
                    "[CategoryID] [int] NOT NULL, " &
                    " [ObjectID] [int] NOT NULL, " &
                    " CONSTRAINT [PK_CategoryObjects] PRIMARY KEY  CLUSTERED " &
                    "( [CategoryID], " &
                    " [ObjectID]))"

                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    ' These indexes name the dbo schema and the PRIMARY filegroup explicitly, so
                    ' they assume CategoryObjects was created in dbo.
                    sSQL = "CREATE INDEX [CategoryObjects_CategoryIDIdx] ON [dbo].[CategoryObjects]([CategoryID]) ON [PRIMARY]"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "CREATE INDEX [CategoryObjects_ObjectIDIdx] ON [dbo].[CategoryObjects]([ObjectID]) ON [PRIMARY]"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' BuildTable creates and seeds Templates and replaces cmd. Templates then already
                ' has RightName, so the later RightName step skips it.
                If IsTable("Templates") = False Then
                    BuildTable(ahUtility.DatabaseType.DB_TYPE_SQLSERVER, "Templates", Connection, cmd)
                End If


                ' Deletes the legacy access rows that IsDBUpToDate treats as a sign of an old
                ' database. The count check only avoids running a DELETE with nothing to remove.
                cmd = New ahCommand("SELECT Count(*) AS C FROM RoleObjects WHERE AccessType=2", Connection)
                If CInt(cmd.ExecuteScalar()) > 0 Then
                    cmd.CommandText = "DELETE FROM RoleObjects WHERE AccessType=2"
                    cmd.ExecuteNonQuery()
                End If
                cmd = New ahCommand("SELECT Count(*) AS C FROM RoleColumns WHERE AccessType=1", Connection)
                If CInt(cmd.ExecuteScalar()) > 0 Then
                    cmd.CommandText = "DELETE FROM RoleColumns WHERE AccessType=1"
                    cmd.ExecuteNonQuery()
                End If


                ' Unconditional, like the RoleName change: Columns.Definition is widened to
                ' varchar(4000) on every run.
                sSQL = "ALTER TABLE [Columns] ALTER COLUMN [Definition] [varchar] (4000) COLLATE SQL_Latin1_General_CP1_CI_AS NULL"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()


                ' UserSessions gets an identity key and two lookup indexes. Unlike the Oracle and
                ' MySQL versions, no primary key constraint is declared here.
                If IsTable("UserSessions") = False Then
                    sSQL = "CREATE TABLE [UserSessions] ( " &
                    "[UserSessionID] [int] IDENTITY (1, 1) NOT NULL, " &
                    " [UserID] [int] NOT NULL, " &
                    " [SessionParameterID] [int] NOT NULL, " &
                    " [SessionParameterValue] [varchar] (4000) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL );"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "CREATE INDEX US_UserIDIdx ON UserSessions(UserID);"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "CREATE INDEX US_SessionParameterIDIdx ON UserSessions(SessionParameterID);"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("SessionParameters", "DataTypeCategory") = False Then
                    ' DataTypeCategory defaults to 2, and existing session parameters are set to 2
                    ' explicitly.
                    sSQL = "ALTER TABLE SessionParameters ADD [DataTypeCategory] [int] DEFAULT 2"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "UPDATE [SessionParameters] SET [DataTypeCategory]=2"
                    cmd.ExecuteNonQuery()
                End If


                ' Three session value columns are widened to 4000 characters on every run; the
                ' UserGroupSessions column keeps NOT NULL.
                sSQL = "ALTER TABLE [SessionParameters] ALTER COLUMN [DefaultValue] [varchar] (4000) COLLATE SQL_Latin1_General_CP1_CI_AS;"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                sSQL = "ALTER TABLE [UserGroupSessions] ALTER COLUMN [SessionParameterValue] [varchar] (4000) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL;"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                sSQL = "ALTER TABLE [ReportSessionParameters] ALTER COLUMN [ParamValue] [varchar] (4000) COLLATE SQL_Latin1_General_CP1_CI_AS;"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                ' ParamValueType is added with default 0 and backfilled to 0.
                If IsColumn("ParameterValues", "ParamValueType") = False Then
                    sSQL = "ALTER TABLE [ParameterValues] ADD [ParamValueType] tinyint DEFAULT (0)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "UPDATE [ParameterValues] SET [ParamValueType]=0"
                    cmd.ExecuteNonQuery()
                End If

                ' The GUID column is filled right after it is created. UpdateReportGUIDs reuses
                ' cmd, rewriting its text and parameters, and leaves it with no parameters.
                If IsColumn("UserReport", "ReportGUID") = False Then
                    sSQL = "ALTER TABLE [UserReport] ADD [ReportGUID] [varchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    UpdateReportGUIDs(dbConnection.dbConnectionType, cmd)
                End If

                ' Only for a Templates table that predates RightName; a table just built by
                ' BuildTable already has the column and seeded rights.
                If IsColumn("Templates", "RightName") = False Then
                    sSQL = "ALTER TABLE [Templates] ADD [RightName] [varchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    UpdateTemplateRights(dbConnection.dbConnectionType, cmd)
                End If

                ' Mobile defaults to 0, and every existing report is set to 0, so none is treated
                ' as a mobile report.
                If IsColumn("UserReport", "Mobile") = False Then
                    sSQL = "ALTER TABLE [UserReport] ADD [Mobile] tinyint DEFAULT (0)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "UPDATE [UserReport] SET [Mobile]=0"
                    cmd.ExecuteNonQuery()
                End If

                ' Replaces the stored text LongcTime with Long Time on FormatID 14. The WHERE
                ' clause matches nothing once the value has been changed, so rerunning it changes
                ' nothing.
                sSQL = "UPDATE DataFormats SET Format='Long Time' WHERE FormatID=14 and Format='LongcTime'"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                ' The ObjectParameters and ReportParameters steps add numeric columns with default
                ' 0 and backfill them. The varchar name, caption and data type columns are left
                ' NULL.
                If IsColumn("ObjectParameters", "ParamType") = False Then
                    sSQL = "ALTER TABLE ObjectParameters ADD [ParamType] [tinyint] DEFAULT 0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "UPDATE [ObjectParameters] SET [ParamType]=0"
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ObjectParameters", "ParamName") = False Then
                    sSQL = "ALTER TABLE [ObjectParameters] ADD [ParamName] [varchar] (128) COLLATE SQL_Latin1_General_CP1_CI_AS"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ObjectParameters", "ParamCaption") = False Then
                    sSQL = "ALTER TABLE [ObjectParameters] ADD [ParamCaption] [varchar] (128) COLLATE SQL_Latin1_General_CP1_CI_AS"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ObjectParameters", "ParamDataType") = False Then
                    sSQL = "ALTER TABLE [ObjectParameters] ADD [ParamDataType] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' ParamDirection starts at 0 for every existing object parameter.
                If IsColumn("ObjectParameters", "ParamDirection") = False Then
                    sSQL = "ALTER TABLE [ObjectParameters] ADD [ParamDirection] [tinyint] DEFAULT 0"

                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "UPDATE [ObjectParameters] SET [ParamDirection]=0"
                    cmd.ExecuteNonQuery()
                End If

                ' ReportParameters gets the same ParamType and ParamName pair as ObjectParameters,
                ' but no caption, data type or direction.
                If IsColumn("ReportParameters", "ParamType") = False Then
                    sSQL = "ALTER TABLE ReportParameters ADD [ParamType] [tinyint] DEFAULT 0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "UPDATE [ReportParameters] SET [ParamType]=0"
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ReportParameters", "ParamName") = False Then
                    sSQL = "ALTER TABLE [ReportParameters] ADD [ParamName] [varchar] (128) COLLATE SQL_Latin1_General_CP1_CI_AS"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' Adds ObjectKey attributes to catalog definitions that lack them, working through
                ' DBInfo rather than Connection. Its errors are swallowed, so a catalog it cannot
                ' convert does not stop this routine; IsDBUpToDate would then keep reporting
                ' EM_Old.
                UpgradeCatalogsForObjectKey()

                ' Added after the catalog conversion, making it the last schema change of the
                ' routine.
                If IsColumn("UserReport", "UsedDatabases") = False Then
                    sSQL = "ALTER TABLE UserReport ADD [UsedDatabases] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL;"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    ' UsedDatabases starts as the report's single DatabaseID; rows with Dashboard
                    ' equal to 1 are left NULL.
                    cmd.CommandText = "UPDATE UserReport SET UsedDatabases=DatabaseID WHERE Dashboard IS NULL OR Dashboard<>1"
                    cmd.ExecuteNonQuery()
                End If

                ' Last step: text-only renames in groups, rights and permissions, each matched on
                ' the old text so values already changed are kept.
                UpdatePermissionsAndRights(Connection)

            End If 'Database is Ad Hoc's SQL Server

            bSuccess = True

        Catch ex As Exception
            ' Any failure in the steps above gives this preset message and False; the exception
            ' itself is not passed on.
            sErrMessage = "SQL Server meta database could not be updated. Please update your meta database using" & _
                    " the ahMetadata_CreateUpdate_SQLServer.sql script and then run this tool."
            bSuccess = False
        Finally
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Oracle counterpart of the SQL Server routine, in a similar order, with Oracle types, MODIFY
    ''' instead of ALTER COLUMN, and keys from a sequence plus a trigger. It also adds
    ''' UserGroups.DefaultTheme, which the SQL Server routine does not. The same rules hold: guarded
    ''' steps are skipped on a rerun, unconditional MODIFY statements run every time, there is no
    ''' transaction, and any exception returns False with a preset message.
    ''' </summary>
    Private Function UpgradeAHOracle(ByRef sErrMessage As String) As Boolean

        Dim dbConnection As DatabaseConnection = mySettings.MetadataConnection
        Dim con As ahUtility.ConnectionType = dbConnection.dbConnectionType
        Dim Connection As New ahConnection(dbConnection.ConnectionString, con)
        Connection.Open()
        Dim cmd As New ahCommand("", Connection)
        Dim sSQL As String
        Dim bSuccess As Boolean = True

        sErrMessage = ""

        Try
            If dbConnection.DatabaseType = ahUtility.DatabaseType.DB_TYPE_ORACLE Then


                ' DefaultTheme is added empty; no backfill follows.
                If IsColumn("UserGroups", "DefaultTheme") = False Then
                    sSQL = "ALTER TABLE UserGroups ADD DefaultTheme VARCHAR2(255)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' TaskID is NUMBER(10,0) here, where the SQL Server routine uses bigint.
                If IsColumn("ReportSchedules", "TaskID") = False Then
                    sSQL = "ALTER TABLE ReportSchedules ADD TaskID NUMBER(10,0)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' Same Server backfill as on SQL Server, with single quotes doubled inside the
                ' literal.
                If IsColumn("ReportSchedules", "Server") = False Then
                    sSQL = "ALTER TABLE ReportSchedules ADD Server VARCHAR2(255)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    Dim sCurrentServer As String = mySettings.SchedulingServer
                    If Not String.IsNullOrEmpty(sCurrentServer) Then
                        sSQL = "UPDATE ReportSchedules SET Server='" & sCurrentServer.Replace("'", "''") & "'"
                        cmd = New ahCommand(sSQL, Connection)
                        cmd.ExecuteNonQuery()
                    End If
                End If

                If IsColumn("ReportSchedules", "Method") = False Then
                    sSQL = "ALTER TABLE ReportSchedules ADD Method NUMBER(3,0)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "UPDATE ReportSchedules SET Method=" & CStr(mySettings.SchedulingMethod)
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                Dim objCols As New DataTable("Cols")

                cmd = New ahCommand("SELECT * FROM Columns Where COLUMNTYPE='U' AND DEFINITION LIKE '%].%'", Connection)

                Dim objda As New ahDataAdapter(dbConnection.dbConnectionType, cmd)

                objda.ahFill(objCols)

                ' Native Oracle connections use the named :Definition and :ColumnID placeholders;
                ' other connection types use ?, filled in the order the parameters are added.
                If dbConnection.dbConnectionType = ahUtility.ConnectionType.CN_TYPE_ORACLE Then
                    sSQL = "UPDATE Columns SET DEFINITION=:Definition WHERE COLUMNID=:ColumnID"
                Else
                    sSQL = "UPDATE Columns SET DEFINITION=? WHERE COLUMNID=?"
                End If

                cmd.CommandText = sSQL

                For Each row As DataRow In objCols.Rows
                    ' Same bracket-to-guillemet rewrite of every [ and ] in the definition.
                    Dim strDefinition As String = row("DEFINITION").ToString().Replace("[", "«").Replace("]", "»")
                    cmd.Parameters.Clear()
                    cmd.AddParameter("Definition", OleDb.OleDbType.VarChar).Value = strDefinition
                    cmd.AddParameter("ColumnID", OleDb.OleDbType.Integer).Value = row("COLUMNID")
                    cmd.ExecuteNonQuery()
                Next
                cmd.Parameters.Clear()

                If IsColumn("ReportSchedules", "Server") = False Then
                    sSQL = "ALTER TABLE ReportSchedules ADD Server VARCHAR2(255)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    Dim sCurrentServer As String = mySettings.SchedulingServer
                    If Not String.IsNullOrEmpty(sCurrentServer) Then
                        sSQL = "UPDATE ReportSchedules SET Server='" & sCurrentServer.Replace("'", "''") & "'"
                        cmd = New ahCommand(sSQL, Connection)
                        cmd.ExecuteNonQuery()
                    End If
                End If

                If IsColumn("ReportSchedules", "Method") = False Then
                    sSQL = "ALTER TABLE ReportSchedules ADD Method NUMBER(3,0)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "UPDATE ReportSchedules SET Method=" & CStr(mySettings.SchedulingMethod)
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("UserReport", "UsedRelationships") = False Then
                    sSQL = "ALTER TABLE UserReport ADD UsedRelationships VARCHAR2(255)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("UserReport", "UsedCascadingFilters") = False Then
                    sSQL = "ALTER TABLE UserReport ADD UsedCascadingFilters VARCHAR2(255)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("UserReport", "UsedClasses") = False Then
                    sSQL = "ALTER TABLE UserReport ADD UsedClasses VARCHAR2(255)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("UserReport", "UsedFormats") = False Then
                    sSQL = "ALTER TABLE UserReport ADD UsedFormats VARCHAR2(255)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("JoinRelation", "HideJoin") = False Then
                    ' The explicit UPDATE sets 0 on existing rows whatever the engine did with the
                    ' DEFAULT.
                    sSQL = "ALTER TABLE JoinRelation ADD HideJoin NUMBER(3,0) DEFAULT (0)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE JoinRelation SET HideJoin=0"
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("JoinRelation", "AutoReverse") = False Then
                    sSQL = "ALTER TABLE JoinRelation ADD AutoReverse NUMBER(3,0) DEFAULT (1)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE JoinRelation SET AutoReverse=1"
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("JoinRelation", "Description") = False Then
                    sSQL = "ALTER TABLE JoinRelation ADD Description VARCHAR2(255)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("Users", "LastPasswordChange") = False Then
                    sSQL = "ALTER TABLE Users ADD LastPasswordChange DATE"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' Redefines ROLENAME as VARCHAR2(64) on every run, like the SQL Server routine.
                sSQL = "ALTER TABLE ROLE MODIFY ROLENAME VARCHAR2(64)"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                If IsColumn("Objects", "ObjectSchema") = False Then
                    sSQL = "ALTER TABLE Objects ADD ObjectSchema VARCHAR2(255)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' Each add-then-update step here builds a new command for the UPDATE instead of
                ' changing CommandText.
                If IsColumn("Objects", "ExplanationID") = False Then
                    sSQL = "ALTER TABLE Objects ADD ExplanationID NUMBER(10,0) DEFAULT (0)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE Objects SET ExplanationID=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' IsCatalogue defaults to 1, and every existing object is set to 1.
                If IsColumn("Objects", "IsCatalogue") = False Then
                    sSQL = "ALTER TABLE Objects ADD IsCatalogue NUMBER(3,0) DEFAULT (1)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE Objects SET IsCatalogue=1"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("Columns", "HideColumn") = False Then
                    sSQL = "ALTER TABLE Columns ADD HideColumn NUMBER(3,0) DEFAULT (0)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "UPDATE Columns SET HideColumn=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' Creates the key sequence first, then the table, the primary key and the trigger.
                ' The trigger body references the sequence, so this order is kept.
                If IsTable("Categories") = False Then
                    sSQL = "CREATE SEQUENCE  Categories_CategoryID_SEQ  " &
                    "MINVALUE 1 MAXVALUE 999999999999999999999999 INCREMENT BY 1  NOCYCLE "
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()


                    sSQL = "CREATE TABLE Categories ( " &
                    "CategoryID NUMBER(10,0) NOT NULL, " &
                    "DatabaseID NUMBER(10,0) DEFAULT (0) NOT NULL, " &
                    "CategoryName VARCHAR2(100 CHAR) NOT NULL, " &
                    "Description VARCHAR2(255 CHAR))"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "ALTER TABLE Categories ADD CONSTRAINT PK_Categories PRIMARY KEY (CategoryID) ENABLE"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    ' Assigns CategoryID from the sequence when an insert leaves it NULL and
                    ' records it in sqlserver_utilities.identity, as the Templates trigger in
                    ' BuildTable does.
                    sSQL = "CREATE OR REPLACE TRIGGER Categories_CategoryID_TRG BEFORE INSERT OR UPDATE ON Categories FOR EACH ROW " &
                    "DECLARE  v_newVal NUMBER(12) := 0; v_incval NUMBER(12) := 0; BEGIN    " &
                    " IF INSERTING AND :new.CategoryID IS NULL THEN         SELECT  Categories_CategoryID_SEQ.NEXTVAL INTO v_newVal FROM DUAL;         " &
                    "sqlserver_utilities.identity := v_newVal;          :new.CategoryID := v_newVal;     END IF; END;"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' Composite primary key on (CategoryID, ObjectID) plus one index per column,
                ' matching the SQL Server layout.
                If IsTable("CategoryObjects") = False Then
                    sSQL = "CREATE TABLE CategoryObjects ( " &
                       "CategoryID NUMBER(10,0) NOT NULL, " &
                       "ObjectID NUMBER(10,0) NOT NULL)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "ALTER TABLE CategoryObjects ADD CONSTRAINT PK_CategoryObjects PRIMARY KEY (CategoryID, ObjectID) ENABLE"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "CREATE INDEX CategoryObjects_CategoryIDIdx ON CategoryObjects (CategoryID)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "CREATE INDEX CategoryObjects_ObjectIDIdx ON CategoryObjects (ObjectID)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsTable("Templates") = False Then
                    BuildTable(ahUtility.DatabaseType.DB_TYPE_ORACLE, "Templates", Connection, cmd)
                End If

                ' Uppercase names here are unquoted Oracle identifiers, which Oracle resolves
                ' case-insensitively, so they address the same tables as the mixed-case statements
                ' elsewhere.
                cmd = New ahCommand("SELECT COUNT(*) AS C FROM ROLEOBJECTS WHERE ACCESSTYPE=2", Connection)
                If CInt(cmd.ExecuteScalar()) > 0 Then
                    cmd.CommandText = "DELETE FROM ROLEOBJECTS WHERE ACCESSTYPE=2"
                    cmd.ExecuteNonQuery()
                End If

                cmd = New ahCommand("SELECT COUNT(*) AS C FROM ROLECOLUMNS WHERE ACCESSTYPE=1", Connection)
                If CInt(cmd.ExecuteScalar()) > 0 Then
                    cmd.CommandText = "DELETE FROM ROLECOLUMNS WHERE ACCESSTYPE=1"
                    cmd.ExecuteNonQuery()
                End If

                ' Widens DEFINITION to VARCHAR2(4000) on every run.
                sSQL = "ALTER TABLE COLUMNS MODIFY DEFINITION VARCHAR2(4000)"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()


                ' UserSessions is built like Categories, with a sequence, a primary key, two
                ' lookup indexes and a trigger.
                If IsTable("UserSessions") = False Then
                    sSQL = "CREATE SEQUENCE  UserSessions_UserSessionID_SEQ " &
                    "MINVALUE 1 MAXVALUE 999999999999999999999999 INCREMENT BY 1  NOCYCLE"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "CREATE TABLE UserSessions (" &
                    "UserSessionID NUMBER(10,0) NOT NULL, " &
                    "UserID NUMBER(10,0) NOT NULL, " &
                    "SessionParameterID NUMBER(10,0) NOT NULL, " &
                    "SessionParameterValue VARCHAR2(4000 CHAR) NOT NULL )"

                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()


                    sSQL = "ALTER TABLE UserSessions ADD CONSTRAINT PK_UserSessions PRIMARY KEY (UserSessionID) ENABLE"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "CREATE INDEX US_UserIDIdx ON UserSessions(UserID)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "CREATE INDEX US_SessionParameterIDIdx ON UserSessions(SessionParameterID)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    ' The trigger is named USERSESSIONS_USERSESSIONID_1, not after the _TRG
                    ' pattern of the other triggers.
                    sSQL = "CREATE OR REPLACE TRIGGER USERSESSIONS_USERSESSIONID_1 BEFORE INSERT OR UPDATE ON " &
                            "UserSessions FOR EACH ROW " &
                     "DECLARE  v_newVal NUMBER(12) := 0; v_incval NUMBER(12) := 0; BEGIN     " &
                     "IF INSERTING AND :new.UserSessionID IS NULL THEN         " &
                     "SELECT  UserSessions_UserSessionID_SEQ.NEXTVAL INTO v_newVal FROM DUAL; " &
                     "        sqlserver_utilities.identity := v_newVal;          :new.UserSessionID := v_newVal;     " &
                        "END IF; END;"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                End If

                ' DataTypeCategory defaults to 2 and is backfilled with 2.
                If IsColumn("SessionParameters", "DataTypeCategory") = False Then
                    sSQL = "ALTER TABLE SessionParameters ADD DataTypeCategory NUMBER(10,0) DEFAULT (2)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "UPDATE SessionParameters SET DataTypeCategory=2"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' Three value columns are widened to VARCHAR2(4000) on every run.
                sSQL = "ALTER TABLE SESSIONPARAMETERS MODIFY DEFAULTVALUE VARCHAR2(4000)"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                sSQL = "ALTER TABLE USERGROUPSESSIONS MODIFY SESSIONPARAMETERVALUE VARCHAR2(4000)"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                sSQL = "ALTER TABLE REPORTSESSIONPARAMETERS MODIFY PARAMVALUE VARCHAR2(4000)"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                If IsColumn("ParameterValues", "ParamValueType") = False Then
                    sSQL = "ALTER TABLE ParameterValues ADD ParamValueType NUMBER(3,0) DEFAULT (0)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE ParameterValues SET ParamValueType=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' ReportGUID is added and then filled per report through UpdateReportGUIDs, which
                ' uses named : placeholders for native Oracle connections.
                If IsColumn("UserReport", "ReportGUID") = False Then
                    sSQL = "ALTER TABLE USERREPORT ADD ReportGUID VARCHAR2(100)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    UpdateReportGUIDs(dbConnection.dbConnectionType, cmd)
                End If

                ' Rights are assigned to templates 3 to 6 only when the RightName column had to be
                ' added.
                If IsColumn("Templates", "RightName") = False Then
                    sSQL = "ALTER TABLE TEMPLATES ADD RightName VARCHAR2(100)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    UpdateTemplateRights(dbConnection.dbConnectionType, cmd)
                End If

                If IsColumn("UserReport", "Mobile") = False Then
                    sSQL = "ALTER TABLE UserReport ADD Mobile NUMBER(3,0) DEFAULT (0)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE UserReport SET Mobile=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If
                sSQL = "UPDATE DataFormats SET Format='Long Time' WHERE FormatID=14 and Format='LongcTime'"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                ' ObjectParameters gets ParamType, ParamName, ParamCaption, ParamDataType and
                ' ParamDirection, each behind its own check.
                If IsColumn("ObjectParameters", "ParamType") = False Then
                    sSQL = "ALTER TABLE ObjectParameters ADD ParamType NUMBER(3,0) DEFAULT (0)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE ObjectParameters SET ParamType=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ObjectParameters", "ParamName") = False Then
                    sSQL = "ALTER TABLE OBJECTPARAMETERS ADD ParamName VARCHAR2(128)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ObjectParameters", "ParamCaption") = False Then
                    sSQL = "ALTER TABLE OBJECTPARAMETERS ADD ParamCaption VARCHAR2(128)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ObjectParameters", "ParamDataType") = False Then
                    sSQL = "ALTER TABLE OBJECTPARAMETERS ADD ParamDataType VARCHAR2(20)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ObjectParameters", "ParamDirection") = False Then
                    sSQL = "ALTER TABLE ObjectParameters ADD ParamDirection NUMBER(3,0) DEFAULT (0)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE ObjectParameters SET ParamDirection=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If


                If IsColumn("ReportParameters", "ParamType") = False Then
                    sSQL = "ALTER TABLE ReportParameters ADD ParamType NUMBER(3,0) DEFAULT (0)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE ReportParameters SET ParamType=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ReportParameters", "ParamName") = False Then
                    sSQL = "ALTER TABLE ReportParameters ADD ParamName VARCHAR2(128)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' Same catalog ObjectKey conversion as in the SQL Server routine, run through
                ' DBInfo with its errors swallowed.
                UpgradeCatalogsForObjectKey()

                ' UsedDatabases is seeded from DatabaseID except for dashboards, as on SQL Server.
                If IsColumn("UserReport", "UsedDatabases") = False Then
                    sSQL = "ALTER TABLE UserReport ADD UsedDatabases VARCHAR2(255)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE UserReport SET UsedDatabases=DatabaseID WHERE Dashboard IS NULL OR Dashboard<>1"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' The rights and permission text renames come last, as in the other routines.
                UpdatePermissionsAndRights(Connection)

            End If 'Database is Ad Hoc's Oracle

            bSuccess = True

        Catch ex As Exception
            sErrMessage = "Oracle metadata database could not be updated. Please update your metadata database using" & _
                    " the ahMetadata_CreateUpdate_Oracle.sql script and then run this tool."
            bSuccess = False
        Finally
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try

        Return bSuccess

    End Function

    'Update the MySQL database
    Private Function UpgradeAHMySQL(ByRef sErrMessage As String) As Boolean

        ' MySQL counterpart, with backtick-quoted identifiers, TINYINT and INT(10) types, MODIFY
        ' for widening, and AUTO_INCREMENT keys created inside CREATE TABLE IF NOT EXISTS.
        ' Failures behave as in the other routines: no transaction, remaining steps skipped, and
        ' False plus a preset message.
        Dim dbConnection As DatabaseConnection = mySettings.MetadataConnection
        Dim con As ahUtility.ConnectionType = dbConnection.dbConnectionType
        Dim Connection As New ahConnection(dbConnection.ConnectionString, con)
        Connection.Open()
        Dim cmd As New ahCommand("", Connection)
        Dim sSQL As String
        Dim bSuccess As Boolean = True

        sErrMessage = ""

        Try
            ' Unlike the other two routines, this guard tests the connection type. A MySQL
            ' database reached through another connection type therefore runs no step and still
            ' returns True.
            If con = ahUtility.ConnectionType.CN_TYPE_MYSQL Then

                If IsColumn("UserGroups", "DefaultTheme") = False Then
                    ' Adds DefaultTheme with a NULL default, as the Oracle routine does.
                    sSQL = "ALTER TABLE `UserGroups` ADD COLUMN `DefaultTheme` varchar(255) default NULL"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' TaskID is INT(10) here.
                If IsColumn("ReportSchedules", "TaskID") = False Then
                    sSQL = "ALTER TABLE ReportSchedules ADD COLUMN TaskID INT(10);"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If
                ' Server is backfilled from the scheduling setting, with single quotes doubled.
                If IsColumn("ReportSchedules", "Server") = False Then
                    sSQL = "ALTER TABLE ReportSchedules ADD COLUMN Server varchar(255) default NULL"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    Dim sCurrentServer As String = mySettings.SchedulingServer
                    If Not String.IsNullOrEmpty(sCurrentServer) Then
                        sSQL = "UPDATE ReportSchedules SET Server='" & sCurrentServer.Replace("'", "''") & "'"
                        cmd = New ahCommand(sSQL, Connection)
                        cmd.ExecuteNonQuery()
                    End If
                End If

                If IsColumn("ReportSchedules", "Method") = False Then
                    sSQL = "ALTER TABLE ReportSchedules ADD COLUMN Method TINYINT(3)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "UPDATE ReportSchedules SET Method=" & CStr(mySettings.SchedulingMethod)
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                Dim objCols As New DataTable("Cols")

                ' Selects the same bracketed user-defined column definitions as the other
                ' routines.
                cmd = New ahCommand("SELECT * FROM Columns Where COLUMNTYPE='U' AND DEFINITION LIKE '%].%'", Connection)

                Dim objda As New ahDataAdapter(dbConnection.dbConnectionType, cmd)

                objda.ahFill(objCols)

                ' Uses MySQL-style ?Definition and ?ColumnID named placeholders; this routine has
                ' no other placeholder form.
                sSQL = "UPDATE Columns SET `DEFINITION`=?Definition WHERE COLUMNID=?ColumnID"

                cmd.CommandText = sSQL

                For Each row As DataRow In objCols.Rows
                    ' Every [ and ] becomes « and », as on SQL Server and Oracle.
                    Dim strDefinition As String = row("DEFINITION").ToString().Replace("[", "«").Replace("]", "»")
                    cmd.Parameters.Clear()
                    cmd.AddParameter("Definition", OleDb.OleDbType.VarChar).Value = strDefinition
                    cmd.AddParameter("ColumnID", OleDb.OleDbType.Integer).Value = row("COLUMNID")
                    cmd.ExecuteNonQuery()
                Next
                cmd.Parameters.Clear()

                If IsColumn("UserReport", "UsedRelationships") = False Then
                    sSQL = "ALTER TABLE `UserReport` ADD `UsedRelationships` varchar(255) default NULL"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                End If

                If IsColumn("UserReport", "UsedCascadingFilters") = False Then
                    sSQL = "ALTER TABLE `UserReport` ADD `UsedCascadingFilters` varchar(255) default NULL"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("UserReport", "UsedClasses") = False Then
                    sSQL = "ALTER TABLE `UserReport` ADD `UsedClasses` varchar(255) default NULL"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("UserReport", "UsedFormats") = False Then
                    sSQL = "ALTER TABLE `UserReport` ADD `UsedFormats` varchar(255) default NULL"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' HideJoin and AutoReverse are added with their defaults and then set explicitly
                ' on existing rows.
                If IsColumn("JoinRelation", "HideJoin") = False Then
                    sSQL = "ALTER TABLE `JoinRelation` ADD `HideJoin` TINYINT(3) DEFAULT 0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE JoinRelation SET HideJoin=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("JoinRelation", "AutoReverse") = False Then
                    sSQL = "ALTER TABLE `JoinRelation` ADD `AutoReverse` TINYINT(3) DEFAULT 1"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE JoinRelation SET AutoReverse=1"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("JoinRelation", "Description") = False Then
                    sSQL = "ALTER TABLE `JoinRelation` ADD `Description` varchar(255) default NULL"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("Users", "LastPasswordChange") = False Then
                    sSQL = "ALTER TABLE `Users` ADD `LastPasswordChange` DATETIME"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' ROLENAME is redefined as varchar(64) on every run.
                sSQL = "ALTER TABLE ROLE MODIFY ROLENAME varchar(64)"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                If IsColumn("Objects", "ObjectSchema") = False Then
                    sSQL = "ALTER TABLE `Objects` ADD `ObjectSchema` varchar(255)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' ExplanationID is INT(10) here and is backfilled with 0.
                If IsColumn("Objects", "ExplanationID") = False Then
                    sSQL = "ALTER TABLE `Objects` ADD `ExplanationID` INT(10) DEFAULT 0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE Objects SET ExplanationID=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("Objects", "IsCatalogue") = False Then
                    sSQL = "ALTER TABLE `Objects` ADD `IsCatalogue` TINYINT(3) DEFAULT 1"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE Objects SET IsCatalogue=1"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' HideColumn uses ADD COLUMN with default 0 and a backfill UPDATE.
                If IsColumn("Columns", "HideColumn") = False Then
                    sSQL = "ALTER TABLE Columns ADD COLUMN HideColumn TINYINT(3) DEFAULT 0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "UPDATE Columns SET HideColumn=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsTable("Categories") = False Then
                    ' Creates the table only if it does not exist, on top of the IsTable check, so
                    ' the statement does not fail when the table is already there.
                    sSQL = "CREATE TABLE IF NOT EXISTS `Categories` ( " &
                    "`CategoryID` INT(10) NOT NULL AUTO_INCREMENT, " &
                    "`DatabaseID` INT(10) NOT NULL, " &
                    "`CategoryName` VARCHAR(100) NOT NULL, " &
                    "`Description` VARCHAR(255) NULL, " &
                    "PRIMARY KEY (`CategoryID`))"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' Primary key and both indexes are declared inline in the CREATE.
                If IsTable("CategoryObjects") = False Then
                    sSQL = "CREATE TABLE IF NOT EXISTS `CategoryObjects` ( " &
                       "`CategoryID` INT(10) NOT NULL, " &
                       "`ObjectID` INT(10) NOT NULL, " &
                       "PRIMARY KEY (`CategoryID`, `ObjectID`), " &
                       "INDEX `CategoryObjects_ObjectIDIdx` (`ObjectID`), " &
                       "INDEX `CategoryObjects_CategoryIDIdx` (`CategoryID`))"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' BuildTable's MySQL branch creates Templates with IF NOT EXISTS and then seeds
                ' the six rows.
                If IsTable("Templates") = False Then
                    BuildTable(ahUtility.DatabaseType.DB_TYPE_MYSQL, "Templates", Connection, cmd)
                End If

                ' Deletes the same legacy access rows as the other routines.
                cmd = New ahCommand("SELECT Count(*) AS C FROM RoleObjects WHERE AccessType=2", Connection)
                If CInt(cmd.ExecuteScalar()) > 0 Then
                    cmd.CommandText = "DELETE FROM RoleObjects WHERE AccessType=2"
                    cmd.ExecuteNonQuery()
                End If
                cmd = New ahCommand("SELECT Count(*) AS C FROM RoleColumns WHERE AccessType=1", Connection)
                If CInt(cmd.ExecuteScalar()) > 0 Then
                    cmd.CommandText = "DELETE FROM RoleColumns WHERE AccessType=1"
                    cmd.ExecuteNonQuery()
                End If

                ' Definition is widened to varchar(4000) on every run; MODIFY restates the whole
                ' column definition.
                sSQL = "ALTER TABLE COLUMNS MODIFY DEFINITION varchar(4000)"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()


                ' Primary key and both indexes are declared inline instead of as separate
                ' statements.
                If IsTable("UserSessions") = False Then
                    sSQL = "CREATE TABLE IF NOT EXISTS `UserSessions` (" &
                    "`UserSessionID` INT(10) NOT NULL AUTO_INCREMENT," &
                    "`UserID` INT(10) NOT NULL," &
                    "`SessionParameterID` INT(10) NOT NULL," &
                    "`SessionParameterValue` VARCHAR(4000) NOT NULL," &
                    "PRIMARY KEY (`UserSessionID`)," &
                    "INDEX `US_UserIDIdx` (`UserID`)," &
                    "INDEX `US_SessionParameterIDIdx` (`SessionParameterID`))"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' DataTypeCategory defaults to 2 and is backfilled with 2.
                If IsColumn("SessionParameters", "DataTypeCategory") = False Then
                    sSQL = "ALTER TABLE `SessionParameters` ADD `DataTypeCategory` INT(10) DEFAULT 2"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE SessionParameters SET DataTypeCategory=2"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' Widens DefaultValue on every run.
                sSQL = "ALTER TABLE SessionParameters MODIFY DefaultValue varchar(4000)"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                ' NOT NULL must be restated because MySQL's MODIFY replaces the full column
                ' definition; leaving it out would make the column nullable.
                sSQL = "ALTER TABLE UserGroupSessions MODIFY SessionParameterValue varchar(4000) NOT NULL"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                sSQL = "ALTER TABLE ReportSessionParameters MODIFY ParamValue varchar(4000)"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                If IsColumn("ParameterValues", "ParamValueType") = False Then
                    sSQL = "ALTER TABLE `ParameterValues` ADD `ParamValueType` TINYINT(3) DEFAULT 0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    sSQL = "UPDATE ParameterValues SET ParamValueType=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                ' ReportGUID is filled by UpdateReportGUIDs using ?name placeholders for MySQL
                ' connections.
                If IsColumn("UserReport", "ReportGUID") = False Then
                    sSQL = "ALTER TABLE UserReport ADD ReportGUID varchar(100)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    UpdateReportGUIDs(dbConnection.dbConnectionType, cmd)
                End If

                ' Rights for templates 3 to 6 are set only when RightName had to be added.
                If IsColumn("Templates", "RightName") = False Then
                    sSQL = "ALTER TABLE Templates ADD RightName varchar(100)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()

                    UpdateTemplateRights(dbConnection.dbConnectionType, cmd)
                End If

                ' Mobile is added with default 0 and backfilled to 0.
                If IsColumn("UserReport", "Mobile") = False Then
                    sSQL = "ALTER TABLE `UserReport` ADD `Mobile` TINYINT(3) DEFAULT 0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE UserReport SET Mobile=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If
                sSQL = "UPDATE DataFormats SET Format='Long Time' WHERE FormatID=14 and Format='LongcTime'"
                cmd = New ahCommand(sSQL, Connection)
                cmd.ExecuteNonQuery()

                ' The parameter columns follow the same pattern as in the other routines: numeric
                ' flags default and backfill to 0, names stay NULL.
                If IsColumn("ObjectParameters", "ParamType") = False Then
                    sSQL = "ALTER TABLE ObjectParameters ADD COLUMN ParamType TINYINT(3) DEFAULT 0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE ObjectParameters SET ParamType=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ObjectParameters", "ParamName") = False Then
                    sSQL = "ALTER TABLE ObjectParameters ADD ParamName varchar(128)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ObjectParameters", "ParamCaption") = False Then
                    sSQL = "ALTER TABLE ObjectParameters ADD ParamCaption varchar(128)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ObjectParameters", "ParamDataType") = False Then
                    sSQL = "ALTER TABLE ObjectParameters ADD ParamDataType varchar(20)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ObjectParameters", "ParamDirection") = False Then
                    sSQL = "ALTER TABLE ObjectParameters ADD COLUMN ParamDirection TINYINT(3) DEFAULT 0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE ObjectParameters SET ParamDirection=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ReportParameters", "ParamType") = False Then
                    sSQL = "ALTER TABLE ReportParameters ADD COLUMN ParamType TINYINT(3) DEFAULT 0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE ReportParameters SET ParamType=0"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                If IsColumn("ReportParameters", "ParamName") = False Then
                    sSQL = "ALTER TABLE ReportParameters ADD ParamName varchar(128)"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If


                UpgradeCatalogsForObjectKey()


                ' UsedDatabases is added with a NULL default and seeded from DatabaseID for
                ' non-dashboard reports.
                If IsColumn("UserReport", "UsedDatabases") = False Then
                    sSQL = "ALTER TABLE `UserReport` ADD `UsedDatabases` varchar(255) default NULL"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                    sSQL = "UPDATE UserReport SET UsedDatabases=DatabaseID WHERE Dashboard IS NULL OR Dashboard<>1"
                    cmd = New ahCommand(sSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If


                ' The text renames in rights and permissions come last.
                UpdatePermissionsAndRights(Connection)

            End If 'Database is Ad Hoc's MySQL

            bSuccess = True

        Catch ex As Exception
            bSuccess = False
            sErrMessage = "MySQL metadata database could not be updated. Please update your metadata database" & _
                    " using the ahMetadata_CreateUpdate_MySQL.sql script and then run this tool."
        Finally
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Each UPDATE matches both the key and the exact old text, so a name or description an
    ''' administrator already changed is left alone, and a second run changes nothing.
    ''' </summary>
    Private Sub UpdatePermissionsAndRights(ByRef con As ahConnection)
        Dim sSQL As String

        ' Renames group 1 only while it still carries the old default name.
        sSQL = "UPDATE UserGroups SET GroupName='Default' WHERE GroupID=1 AND GroupName='Default Group'"
        Dim cmd = New ahCommand(sSQL, con)
        cmd.ExecuteNonQuery()

        sSQL = "UPDATE Rights SET Description='Manage Organizations' WHERE RightName='C_MUG' AND Description='Manage user groups'"
        cmd = New ahCommand(sSQL, con)
        cmd.ExecuteNonQuery()

        sSQL = "UPDATE Rights SET Description='Manage Organization reports' WHERE RightName='RM_MUG' AND Description='Manage user group reports'"
        cmd = New ahCommand(sSQL, con)
        cmd.ExecuteNonQuery()

        ' Permission 12 is matched on its ID and both old texts. '' is the SQL escape for one
        ' apostrophe, so the stored text reads User's.
        sSQL = "UPDATE Permissions SET Permission='Administer Organization', Description='Allow admin rights in report management area plus user management in configuration for the organization.' WHERE PermissionID=12 AND Permission='Administer User''s Group' AND Description='Allow admin rights in report management area plus user management in configuration for the user''s group.'"
        cmd = New ahCommand(sSQL, con)
        cmd.ExecuteNonQuery()

        sSQL = "UPDATE Rights SET Description='View reports in Global Reports area' WHERE RightName='RM_VLR' AND Description='View reports in Linked Reports area'"
        cmd = New ahCommand(sSQL, con)
        cmd.ExecuteNonQuery()

        sSQL = "UPDATE Rights SET Description='Create/Modify/Delete reports from Global Reports area' WHERE RightName='RM_MLR' AND Description='Create/Modify/Delete reports from Linked Reports area'"
        cmd = New ahCommand(sSQL, con)
        cmd.ExecuteNonQuery()

        sSQL = "UPDATE Rights SET Description='Create/Modify/Delete folders from Global Reports area' WHERE RightName='RM_MLF' AND Description='Create/Modify/Delete folders from Linked Reports area'"
        cmd = New ahCommand(sSQL, con)
        cmd.ExecuteNonQuery()

        sSQL = "UPDATE Rights SET Description='Rename reports from Global Reports area' WHERE RightName='RM_RLR' AND Description='Rename reports from Linked Reports area'"
        cmd = New ahCommand(sSQL, con)
        cmd.ExecuteNonQuery()

        sSQL = "UPDATE Rights SET Description='Allow access to Web Studio from Global Reports area' WHERE RightName='RM_WLR' AND Description='Allow access to Web Studio from Linked Reports area'"
        cmd = New ahCommand(sSQL, con)
        cmd.ExecuteNonQuery()

    End Sub

#Region "Helper Functions"

    ''' <summary>
    ''' Reports whether a table exists by running the engine-specific probe from the SQL resource
    ''' ahUtility_IsTable with the table name substituted; any exception counts as absent. It opens
    ''' and closes its own connection on each call, and a connection that cannot be opened also
    ''' yields False.
    ''' </summary>
    Public Function IsTable(ByVal sTableName As String, _
                   Optional ByVal ConStr As String = "", _
                 Optional ByVal iDbType As Integer = -1, _
                   Optional ByVal iConnType As Integer = -1) As Boolean

        Dim dbconnection As DatabaseConnection = mySettings.MetadataConnection
        Dim dbType As ahUtility.DatabaseType
        Dim con As ahUtility.ConnectionType

        ' With ConStr empty, all three values come from the settings. Otherwise iDbType and
        ' iConnType must describe ConStr, since their -1 defaults are cast straight to the enums.
        If String.IsNullOrEmpty(ConStr) Then
            ConStr = mySettings.MetadataConnection.ConnectionString
            dbType = mySettings.MetadataConnection.DatabaseType
            con = mySettings.MetadataConnection.dbConnectionType
        Else
            dbType = CType(iDbType, ahUtility.DatabaseType)
            con = CType(iConnType, ahUtility.ConnectionType)
        End If

        IsTable = False
        Dim Connection = New ahConnection(ConStr, con)
        Try
            Connection.Open()
        Catch ex As Exception
            IsTable = False
            Exit Function
        End Try

        Try
            Dim sSQLManager As New ahSQLManager(dbType, con)
            ' @Replace1~ is the token the resource statement uses for the table name.
            Dim sSQl As String = sSQLManager.GetResourceObject("ahUtility_IsTable").Replace("@Replace1~", sTableName)
            Dim cmd As New ahCommand(sSQl, Connection)

            ' ExecuteNonQuery is called only because it fails when the table is missing; its
            ' result is ignored.
            cmd.ExecuteNonQuery()

            IsTable = True
        Catch ex As Exception
            'nothing
        Finally
            Connection.Close()
        End Try
    End Function

    Private Function IsColumn(ByVal sTableName As String, _
                    ByVal sColumnName As String, _
                  Optional ByVal ConStr As String = "", _
                    Optional ByVal iDbType As Integer = -1, _
                  Optional ByVal iConnType As Integer = -1) As Boolean

        Dim dbconnection As DatabaseConnection = mySettings.MetadataConnection
        Dim dbType As ahUtility.DatabaseType
        Dim con As ahUtility.ConnectionType

        If String.IsNullOrEmpty(ConStr) Then
            ConStr = mySettings.MetadataConnection.ConnectionString
            dbType = mySettings.MetadataConnection.DatabaseType
            con = mySettings.MetadataConnection.dbConnectionType
        Else
            dbType = CType(iDbType, ahUtility.DatabaseType)
            con = CType(iConnType, ahUtility.ConnectionType)
        End If

        IsColumn = False
        Dim Connection = New ahConnection(ConStr, con)
        Try
            Connection.Open()
            'Get correct SQL
            Dim sSQLManager As New ahSQLManager(dbType, con)
            ' The resource is picked by the database and connection types passed to ahSQLManager,
            ' so each engine gets its own probe text.
            Dim sSQl As String = sSQLManager.GetResourceObject("IsColumn")
            sSQl = sSQl.Replace("@Replace1~", sColumnName).Replace("@Replace2~", sTableName)
            'try a simple select from the column
            Dim cmd As New ahCommand(sSQl, Connection)
            cmd.ExecuteNonQuery()
            IsColumn = True
        Catch ex As Exception
            'nothing
        Finally
            Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' True only when all three settings match, each compared after ToLower: source standard, type
    ''' sp and command authenticateuser.
    ''' </summary>
    Private Function IsSPAuthentication() As Boolean

        If mySettings.AuthSource.ToLower() = "standard" AndAlso _
           mySettings.AuthType.ToLower() = "sp" AndAlso _
           mySettings.AuthCmnd.ToLower() = "authenticateuser" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Loads every report row into dtReports, which is ByRef so the caller keeps the table for
    ''' LoopThruReports. The answer depends on the rows left after GetReportVer. If none are left,
    ''' the reports are up to date and ReportVersion becomes AppVersion; otherwise ReportVersion is
    ''' the first remaining row's Version. Either branch overwrites the value GetReportVer returned.
    ''' </summary>
    Public Function IsReportUpToDate(ByRef ReportVersion As String, ByRef dtReports As DataTable) As Boolean
        dtReports = DBInfo.GetAdHocReports(False, False)
        ' With no reports at all, ReportVersion carries a message instead of a version, and the
        ' reports count as current.
        If dtReports.Rows.Count = 0 Then
            ReportVersion = "No reports found."
            Return True
        End If
        ReportVersion = objCyrefenSystem.GetReportVer(ahUtility.GetInstancePhysicalPath, _
                    LastChangedReportVersion, dtReports)

        ' Adds each row's display path before the table goes back to the caller.
        Call PopulateFolderPath(dtReports)

        If dtReports.Rows.Count = 0 Then
            ReportVersion = AppVersion
            Return True
        Else
            ReportVersion = dtReports.Rows(0)("Version").ToString
            Return False
        End If
    End Function

    ''' <summary>
    ''' Fills FolderPath for every row. It starts with a prefix chosen by FolderType, then appends
    ''' each folder name GetFolderPath returns, each followed by a backslash. For a shared report
    ''' whose folder names come back as A then B, the path is Shared\A\B\.
    ''' </summary>
    Private Sub PopulateFolderPath(ByRef dtReports As DataTable)
        Dim objRow As DataRow
        Dim colPath As Collection = New Collection
        Dim Pair As ListPair
        Dim sPath As String
        Dim iFolderType As Integer
        For Each objRow In dtReports.Rows
            'Create a collection of folders in the path.
            colPath = DBInfo.GetFolderPath(CInt(objRow("ParentFolderID")))

            'Populate the FolderPath column.

            iFolderType = CInt(objRow("FolderType"))

            ' User folders start with the row's UserName, so two users' folders with the same name
            ' stay apart; unknown folder types get no prefix.
            Select Case iFolderType
                Case FileManager.FolderType.FT_Shared
                    sPath = "Shared\"
                Case FileManager.FolderType.FT_Users
                    sPath = objRow("UserName") & "\"
                Case FileManager.FolderType.FT_Linked
                    sPath = "Linked\"
                Case Else
                    sPath = ""
            End Select

            For Each Pair In colPath
                sPath = sPath & Pair.Value & "\"
            Next
            objRow("FolderPath") = sPath
        Next
    End Sub

    ''' <summary>
    ''' Brings _Settings.cyrefen up to date and does nothing if the file does not exist. Attributes are
    ''' added only when absent, so user values survive. The file is saved once, after all edits.
    ''' </summary>
    Public Sub UpgradeSettings()
        ' The settings file is _Definitions\_Settings.cyrefen under InstancePhysicalPath. The same
        ' path is rebuilt for the existence check, Load and Save.
        Dim filePath As String = ahUtility.InstancePhysicalPath
        If File.Exists(filePath & FileManager.SLASH & "_Definitions" & FileManager.SLASH & "_Settings.cyrefen") Then
            Dim xmlSettings As New XmlDocument()
            xmlSettings.Load(filePath & FileManager.SLASH & "_Definitions" & FileManager.SLASH & "_Settings.cyrefen")

            ' Constants, Application, Security, General and Setting are expected to exist. If one
            ' is missing, SelectSingleNode returns Nothing, the next attribute access throws, and
            ' the file is left unsaved.
            Dim eleConstants As XmlElement = CType(xmlSettings.SelectSingleNode("//Constants"), XmlElement)
            ' rdNativePdf is the one Constants attribute removed outright here.
            If Not IsNothing(eleConstants.Attributes("rdNativePdf")) Then
                eleConstants.RemoveAttribute("rdNativePdf")
            End If
            If IsNothing(eleConstants.Attributes("rdTempFileCleanupInterval")) Then
                eleConstants.SetAttribute("rdTempFileCleanupInterval", "20")
            End If
            If IsNothing(eleConstants.Attributes("rdTempFileLifespan")) Then
                eleConstants.SetAttribute("rdTempFileLifespan", "240")
            End If

            Dim eleApplication As XmlElement = CType(xmlSettings.SelectSingleNode("//Application"), XmlElement)
            ' A missing caption is set to the current default, and three older default captions
            ' are replaced with it. The comparison lowercases with the invariant culture, so case
            ' differences still match, while any other caption is kept.
            If IsNothing(eleApplication.Attributes("Caption")) Then
                eleApplication.SetAttribute("Caption", "Garlanix Ad Hoc Reporting")
            ElseIf eleApplication.GetAttribute("Caption").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "adhoc report builder" OrElse
                        eleApplication.GetAttribute("Caption").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "garlanix 8 ad hoc reporting" OrElse
                        eleApplication.GetAttribute("Caption").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "garlanix 9 ad hoc reporting" Then
                eleApplication.SetAttribute("Caption", "Garlanix Ad Hoc Reporting")
            End If

            Dim eleSecurity As XmlElement = CType(xmlSettings.SelectSingleNode("//Security"), XmlElement)
            If IsNothing(eleSecurity.Attributes("CacheRights")) Then
                eleSecurity.SetAttribute("CacheRights", "Session")
            End If

            ' eleConstant selects the same Constants element as eleConstants; both names refer to
            ' one node.
            Dim eleConstant As XmlElement = CType(xmlSettings.SelectSingleNode("//Constants"), XmlElement)
            If IsNothing(eleConstant.Attributes("rdScriptingEngine")) Then
                eleConstant.SetAttribute("rdScriptingEngine", "Version10")
            End If

            ' ScriptingLanguage under General is paired with the rdScriptingEngine constant set
            ' just before.
            Dim eleGeneral As XmlElement = CType(xmlSettings.SelectSingleNode("//General"), XmlElement)
            If IsNothing(eleGeneral.Attributes("ScriptingLanguage")) Then
                eleGeneral.SetAttribute("ScriptingLanguage", "JavaScript")
            End If

            Dim bUpdateOrgs As Boolean = False
            ' ahShowFilter still sitting in Constants marks the older layout.
            ' MoveConstantsToAdHocElement then moves it and its siblings to the AdHoc element, and
            ' bUpdateOrgs defers the organizations setting until after the file is saved.
            If Not IsNothing(eleConstants.Attributes("ahShowFilter")) Then
                MoveConstantsToAdHocElement(xmlSettings)
                bUpdateOrgs = True
            End If

            ' Uses the AdHoc element under Setting, creating it when missing, as
            ' MoveConstantsToAdHocElement does.
            Dim eleAdHoc As XmlElement = CType(xmlSettings.SelectSingleNode("//Setting/AdHoc"), XmlElement)
            If IsNothing(eleAdHoc) Then
                eleAdHoc = CType(xmlSettings.SelectSingleNode("//Setting"), XmlElement)
                eleAdHoc = CType(eleAdHoc.AppendChild(xmlSettings.CreateElement("AdHoc")), XmlElement)
            End If
            ' The instance ID is a new GUID created only once; later runs find the attribute and
            ' keep it.
            If IsNothing(eleAdHoc.Attributes("ahInstanceID")) Then
                eleAdHoc.SetAttribute("ahInstanceID", Guid.NewGuid.ToString)
            End If

            ' Both keyword lists are added only when the AdHoc element lacks them, so edited lists
            ' are kept.
            AddDBKeywordsElement(eleAdHoc)

            AddColumnDefinitionKeywordElement(eleAdHoc)

            ' Splits the RunSQL log event in two. The clone, taken before any change, keeps
            ' EventName RunSQL and gets TaskID SQLEvent on its first Action. The original becomes
            ' BuildReport, with action ID actRunReport. When the LogEvent action is the event's
            ' first Action, no RunSQL event has a LogEvent action afterwards, so a later run finds
            ' nothing to split.
            Dim eleEvent As XmlElement = CType(xmlSettings.SelectSingleNode("//LogEvent[@EventName='RunSQL']"), XmlElement)
            If Not IsNothing(eleEvent) Then
                Dim eleDBTaskNode As XmlElement = CType(eleEvent.SelectSingleNode("Action[@TaskID='LogEvent']"), XmlElement)
                If Not IsNothing(eleDBTaskNode) Then
                    'clone eleEvent
                    Dim eleRunReportEvent As XmlElement = CType(eleEvent.CloneNode(True), XmlElement)
                    eleEvent.SetAttribute("EventName", "BuildReport")
                    eleDBTaskNode.SetAttribute("ID", "actRunReport")
                    Dim eleSQLEventNode As XmlElement = CType(eleRunReportEvent.SelectSingleNode("Action"), XmlElement)
                    eleSQLEventNode.SetAttribute("TaskID", "SQLEvent")
                    'Add cloned node after eleEvent
                    eleEvent.ParentNode.InsertAfter(eleRunReportEvent, eleEvent)
                End If
            End If

            ' Everything above edited the in-memory document, and this single Save writes it all.
            ' UpdateOrganizations runs afterwards through mySettings, not through this document.
            xmlSettings.Save(filePath & FileManager.SLASH & "_Definitions" & FileManager.SLASH & "_Settings.cyrefen")

            If bUpdateOrgs Then
                UpdateOrganizations(filePath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves each listed setting from Constants to the AdHoc element, removing it from Constants.
    ''' Three older names gain the ah prefix on the way: ReportTarget, AllowPasswordEntry and
    ''' ShowMenu. When both the old and the prefixed name exist, the prefixed one is handled second
    ''' and its value wins. For example, ShowMenu True with ahShowMenu False leaves ahShowMenu
    ''' False.
    ''' </summary>
    Private Sub MoveConstantsToAdHocElement(ByRef xmlSettings As XmlDocument)
        Dim eleConstants As XmlElement = CType(xmlSettings.SelectSingleNode("//Constants"), XmlElement)
        Dim eleAdHoc As XmlElement = CType(xmlSettings.SelectSingleNode("//Setting/AdHoc"), XmlElement)
        If IsNothing(eleAdHoc) Then
            eleAdHoc = CType(xmlSettings.SelectSingleNode("//Setting"), XmlElement)
            eleAdHoc = CType(eleAdHoc.AppendChild(xmlSettings.CreateElement("AdHoc")), XmlElement)
        End If
        Dim sValue As String

        'ahShowFilter
        If IsNothing(eleConstants.Attributes("ahShowFilter")) Then
            If IsNothing(eleAdHoc.Attributes("ahShowFilter")) Then
                eleAdHoc.SetAttribute("ahShowFilter", "12")
            End If
        Else
            sValue = eleConstants.Attributes("ahShowFilter").Value
            eleConstants.RemoveAttribute("ahShowFilter")
            eleAdHoc.SetAttribute("ahShowFilter", sValue)
        End If

        'ReportTarget
        If Not IsNothing(eleConstants.Attributes("ReportTarget")) Then
            sValue = eleConstants.Attributes("ReportTarget").Value
            eleConstants.RemoveAttribute("ReportTarget")
            eleAdHoc.SetAttribute("ahReportTarget", sValue)
        End If
        'ahReportTarget
        If Not IsNothing(eleConstants.Attributes("ahReportTarget")) Then
            sValue = eleConstants.Attributes("ahReportTarget").Value
            eleConstants.RemoveAttribute("ahReportTarget")
            eleAdHoc.SetAttribute("ahReportTarget", sValue)
        End If

        'AllowPasswordEntry
        If Not IsNothing(eleConstants.Attributes("AllowPasswordEntry")) Then
            sValue = eleConstants.Attributes("AllowPasswordEntry").Value
            eleConstants.RemoveAttribute("AllowPasswordEntry")
            eleAdHoc.SetAttribute("ahAllowPasswordEntry", sValue)
        End If
        'ahAllowPasswordEntry
        If Not IsNothing(eleConstants.Attributes("ahAllowPasswordEntry")) Then
            sValue = eleConstants.Attributes("ahAllowPasswordEntry").Value
            eleConstants.RemoveAttribute("ahAllowPasswordEntry")
            eleAdHoc.SetAttribute("ahAllowPasswordEntry", sValue)
        End If

        'ahPagingRows
        If Not IsNothing(eleConstants.Attributes("ahPagingRows")) Then
            sValue = eleConstants.Attributes("ahPagingRows").Value
            eleConstants.RemoveAttribute("ahPagingRows")
            eleAdHoc.SetAttribute("ahPagingRows", sValue)
        End If

        'ahUseActiveSQL
        If Not IsNothing(eleConstants.Attributes("ahUseActiveSQL")) Then
            sValue = eleConstants.Attributes("ahUseActiveSQL").Value
            eleConstants.RemoveAttribute("ahUseActiveSQL")
            eleAdHoc.SetAttribute("ahUseActiveSQL", sValue)
        Else
            ' With no ahUseActiveSQL in Constants, the AdHoc value is set to False even if AdHoc
            ' already had one.
            eleAdHoc.SetAttribute("ahUseActiveSQL", "False")
        End If

        'ShowMenu
        If Not IsNothing(eleConstants.Attributes("ShowMenu")) Then
            sValue = eleConstants.Attributes("ShowMenu").Value
            eleConstants.RemoveAttribute("ShowMenu")
            eleAdHoc.SetAttribute("ahShowMenu", sValue)
        End If
        'ahShowMenu
        If Not IsNothing(eleConstants.Attributes("ahShowMenu")) Then
            sValue = eleConstants.Attributes("ahShowMenu").Value
            eleConstants.RemoveAttribute("ahShowMenu")
            eleAdHoc.SetAttribute("ahShowMenu", sValue)
        End If

        'ahDeleteArchives
        If Not IsNothing(eleConstants.Attributes("ahDeleteArchives")) Then
            sValue = eleConstants.Attributes("ahDeleteArchives").Value
            eleConstants.RemoveAttribute("ahDeleteArchives")
            eleAdHoc.SetAttribute("ahDeleteArchives", sValue)
        End If

        'ahErrorLog
        If Not IsNothing(eleConstants.Attributes("ahErrorLog")) Then
            sValue = eleConstants.Attributes("ahErrorLog").Value
            eleConstants.RemoveAttribute("ahErrorLog")
            eleAdHoc.SetAttribute("ahErrorLog", sValue)
        End If

        'ahEncoding
        If Not IsNothing(eleConstants.Attributes("ahEncoding")) Then
            sValue = eleConstants.Attributes("ahEncoding").Value
            eleConstants.RemoveAttribute("ahEncoding")
            eleAdHoc.SetAttribute("ahEncoding", sValue)
        End If

        'ahSectionPreview
        If Not IsNothing(eleConstants.Attributes("ahSectionPreview")) Then
            sValue = eleConstants.Attributes("ahSectionPreview").Value
            eleConstants.RemoveAttribute("ahSectionPreview")
            eleAdHoc.SetAttribute("ahSectionPreview", sValue)
        End If

        'PPTFlag
        If Not IsNothing(eleConstants.Attributes("PPTFlag")) Then
            sValue = eleConstants.Attributes("PPTFlag").Value
            eleConstants.RemoveAttribute("PPTFlag")
            eleAdHoc.SetAttribute("PPTFlag", sValue)
        End If

        'ahColorSequence
        If Not IsNothing(eleConstants.Attributes("ahColorSequence")) Then
            sValue = eleConstants.Attributes("ahColorSequence").Value
            eleConstants.RemoveAttribute("ahColorSequence")
            eleAdHoc.SetAttribute("ahColorSequence", sValue)
        End If

        'ahRowsPerPage
        If Not IsNothing(eleConstants.Attributes("ahRowsPerPage")) Then
            sValue = eleConstants.Attributes("ahRowsPerPage").Value
            eleConstants.RemoveAttribute("ahRowsPerPage")
            eleAdHoc.SetAttribute("ahRowsPerPage", sValue)
        End If

        'ahRowsPerSubPage
        If Not IsNothing(eleConstants.Attributes("ahRowsPerSubPage")) Then
            sValue = eleConstants.Attributes("ahRowsPerSubPage").Value
            eleConstants.RemoveAttribute("ahRowsPerSubPage")
            eleAdHoc.SetAttribute("ahRowsPerSubPage", sValue)
        End If

        'ahDefaultPageSize
        If Not IsNothing(eleConstants.Attributes("ahDefaultPageSize")) Then
            sValue = eleConstants.Attributes("ahDefaultPageSize").Value
            eleConstants.RemoveAttribute("ahDefaultPageSize")
            eleAdHoc.SetAttribute("ahDefaultPageSize", sValue)
        End If

        'ahShowMaxMsg
        If Not IsNothing(eleConstants.Attributes("ahShowMaxMsg")) Then
            sValue = eleConstants.Attributes("ahShowMaxMsg").Value
            eleConstants.RemoveAttribute("ahShowMaxMsg")
            eleAdHoc.SetAttribute("ahShowMaxMsg", sValue)
        End If

        'ahShowMinMsg
        If Not IsNothing(eleConstants.Attributes("ahShowMinMsg")) Then
            sValue = eleConstants.Attributes("ahShowMinMsg").Value
            eleConstants.RemoveAttribute("ahShowMinMsg")
            eleAdHoc.SetAttribute("ahShowMinMsg", sValue)
        End If


        'ahRecCountPre
        If Not IsNothing(eleConstants.Attributes("ahRecCountPre")) Then
            sValue = eleConstants.Attributes("ahRecCountPre").Value
            eleConstants.RemoveAttribute("ahRecCountPre")
            eleAdHoc.SetAttribute("ahRecCountPre", sValue)
        End If

        'ahRowCountPost
        If Not IsNothing(eleConstants.Attributes("ahRowCountPost")) Then
            sValue = eleConstants.Attributes("ahRowCountPost").Value
            eleConstants.RemoveAttribute("ahRowCountPost")
            eleAdHoc.SetAttribute("ahRowCountPost", sValue)
        End If

        'ahRowCountClass
        If Not IsNothing(eleConstants.Attributes("ahRowCountClass")) Then
            sValue = eleConstants.Attributes("ahRowCountClass").Value
            eleConstants.RemoveAttribute("ahRowCountClass")
            eleAdHoc.SetAttribute("ahRowCountClass", sValue)
        End If


        'ahFormatExcel
        If Not IsNothing(eleConstants.Attributes("ahFormatExcel")) Then
            sValue = eleConstants.Attributes("ahFormatExcel").Value
            eleConstants.RemoveAttribute("ahFormatExcel")
            eleAdHoc.SetAttribute("ahFormatExcel", sValue)
        End If

        'ahExcelFormat
        If Not IsNothing(eleConstants.Attributes("ahExcelFormat")) Then
            sValue = eleConstants.Attributes("ahExcelFormat").Value
            eleConstants.RemoveAttribute("ahExcelFormat")
            eleAdHoc.SetAttribute("ahExcelFormat", sValue)
        End If

        'ahServerCSV
        If Not IsNothing(eleConstants.Attributes("ahServerCSV")) Then
            sValue = eleConstants.Attributes("ahServerCSV").Value
            eleConstants.RemoveAttribute("ahServerCSV")
            eleAdHoc.SetAttribute("ahServerCSV", sValue)
        End If

        'ahHideConnection
        If Not IsNothing(eleConstants.Attributes("ahHideConnection")) Then
            sValue = eleConstants.Attributes("ahHideConnection").Value
            eleConstants.RemoveAttribute("ahHideConnection")
            eleAdHoc.SetAttribute("ahHideConnection", sValue)
        End If

    End Sub

    ''' <summary>
    ''' Adds a DBKeywords element under AdHoc holding one Allow entry, Select, and eight Prohibited
    ''' entries, built in full before being attached. Nothing happens if DBKeywords already exists,
    ''' so a customized list is not replaced.
    ''' </summary>
    Private Sub AddDBKeywordsElement(ByRef AdHocNode As XmlElement)

        Dim node As XmlElement = CType(AdHocNode.SelectSingleNode("DBKeywords"), XmlElement)
        If IsNothing(node) Then
            ' The element is created through the owner document because elements must belong to
            ' the document they are appended into.
            node = AdHocNode.OwnerDocument.CreateElement("DBKeywords")

            Dim child As XmlElement = AdHocNode.OwnerDocument.CreateElement("Allow")
            child.SetAttribute("Keyword", "Select")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Exec")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Execute")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Delete")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Run")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Alter")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Update")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Insert")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Drop")
            node.AppendChild(child)

            AdHocNode.AppendChild(node)
        End If
    End Sub

    ''' <summary>
    ''' Same shape as AddDBKeywordsElement but for column definitions, where Select is also
    ''' prohibited: nine Prohibited entries and no Allow entry.
    ''' </summary>
    Private Sub AddColumnDefinitionKeywordElement(ByRef AdHocNode As XmlElement)

        Dim node As XmlElement = CType(AdHocNode.SelectSingleNode("ColumnDefinitionKeywords"), XmlElement)

        If IsNothing(node) Then
            node = AdHocNode.OwnerDocument.CreateElement("ColumnDefinitionKeywords")

            Dim child As XmlElement = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Select")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Exec")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Execute")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Delete")
            node.AppendChild(child)


            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Run")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Alter")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Update")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Insert")
            node.AppendChild(child)

            child = AdHocNode.OwnerDocument.CreateElement("Prohibited")
            child.SetAttribute("Keyword", "Drop")
            node.AppendChild(child)

            AdHocNode.AppendChild(node)
        End If
    End Sub

    ''' <summary>
    ''' Sets the Organizations feature once. When the setting is empty, it becomes True if
    ''' GetAllGroupInfo returns more than one group row and False otherwise, so a single group gives
    ''' False. InstancePhysicalPath points at sPath meanwhile and is restored afterwards; because
    ''' errors are swallowed, the restore still runs after one.
    ''' </summary>
    Private Sub UpdateOrganizations(ByVal sPath As String)
        Dim parentPath As String = ahUtility.GetInstancePhysicalPath
        ahUtility.InstancePhysicalPath = sPath
        Try
            ' An existing Organizations value, True or False, is never changed.
            If String.IsNullOrEmpty(mySettings.GetAdHocSetting("Organizations", "AppFeatures")) Then
                If DBInfo.GetAllGroupInfo(0, False).Rows.Count > 1 Then
                    mySettings.SetAdHocSetting("Organizations", "True", "AppFeatures")
                Else
                    mySettings.SetAdHocSetting("Organizations", "False", "AppFeatures")
                End If
            End If
        Catch ex As Exception
        End Try
        ahUtility.InstancePhysicalPath = parentPath
    End Sub

    ''' <summary>
    ''' Upgrades the reports whose Selected column is 1. It builds a dated backup folder and a
    ''' matching log file, then converts automatic joins to catalogs. Each report is loaded through
    ''' UpgradeMeta, backed up and re-saved when its version is below LastChangedReportVersion, and
    ''' counted as succeeded, no change or failed. Failed reports are marked broken in the metadata.
    ''' The table must carry Selected, ReportID, UserID, ReportName, Mobile and Version columns.
    ''' </summary>
    Public Sub LoopThruReports(ByRef dtReports As DataTable)
        Try

            Dim dvReports As DataView = dtReports.DefaultView
            ' The filtered view only supplies the processed count for the summary; the loop below
            ' reads dtReports.Rows and checks Selected itself.
            dvReports.RowFilter = "Selected=1"

            Dim sPhysicalPath As String = ahUtility.GetInstancePhysicalPath()
            Dim sReportPath As String = sPhysicalPath & FileManager.REPORT_FOLDER
            ' Backups go under ReportBackupPath when it is set, with a trailing separator added if
            ' missing, and under the report folder otherwise.
            Dim sDefPath As String = mySettings.ReportBackupPath
            If String.IsNullOrEmpty(sDefPath) Then
                sDefPath = sReportPath
            ElseIf Not sDefPath.EndsWith("/") And Not sDefPath.EndsWith("\") Then
                sDefPath = sDefPath & FileManager.SLASH
            End If
            ' Appends Backup plus a zero-padded year, month and day, so a single-digit month such
            ' as 3 becomes 03.
            sDefPath = sDefPath & "Backup" & Now.Year.ToString.PadLeft(4, CChar("0")) & _
                                            Now.Month.ToString.PadLeft(2, CChar("0")) & _
                                            Now.Day.ToString.PadLeft(2, CChar("0"))
            Dim i As Integer = 1
            ' Fresh builders and zeroed counters for each run, since the fields live on the
            ' instance.
            myLogMessage = New Text.StringBuilder
            mySucceededList = New Text.StringBuilder
            myNoChangeList = New Text.StringBuilder
            myFailedList = New Text.StringBuilder

            mySucceeded = 0
            myNoChange = 0
            myFailed = 0
            ' Picks the first free suffix: if the dated folder with _1 exists but _2 does not,
            ' backups go to _2. The log file name uses the same suffix, pairing each run's log
            ' with its backups.
            While Directory.Exists(sDefPath & "_" & CStr(i))
                i += 1
            End While
            sDefPath = sDefPath & "_" & CStr(i)

            ' The log name is Reports_Upgrade_Log_ plus the same padded date and suffix, with .htm
            ' because the log is written as HTML fragments.
            Dim logFile As String = sPhysicalPath & FileManager.GetLogFolder(sPhysicalPath) & "Reports_Upgrade_Log_" & Now.Year.ToString.PadLeft(4, CChar("0")) & _
                                            Now.Month.ToString.PadLeft(2, CChar("0")) & _
                                            Now.Day.ToString.PadLeft(2, CChar("0")) & "_" & i & ".htm"
            Try
                ' If the backup folder or the first log line cannot be written, the method returns
                ' before touching any report, and no summary is written.
                Directory.CreateDirectory(sDefPath)

                ' This first write creates the log with a start line; the final write replaces the
                ' whole file with the summary.
                If Not WriteFile(logFile, "Update Report - Date/Time: " & Now.ToString) Then
                    Exit Sub
                End If

            Catch ex As Exception
                Exit Sub
            End Try


            ' Report definitions are read from AltDefFolder when it is set, otherwise from the
            ' instance folder.
            Dim strAltDefFolder As String = mySettings.AltDefFolder
            If strAltDefFolder = String.Empty Then
                strAltDefFolder = ahUtility.GetInstancePhysicalPath()
            End If

            ' Built over that folder and the ExtDef setting; every report read, backup and restore
            ' in this run goes through it.
            Dim dm As DefinitionManager = New DefinitionManager(strAltDefFolder, mySettings.ExtDef)

            'Check if the reports have automatic joins. If yes convert them to catalog table.
            Dim sCheckAutomaticResult As String = ""
            ' Runs before the loop, so reports using automatic joins are already rewritten to
            ' catalogs when UpgradeMeta loads them. Its HTML result, if any, is added to the
            ' summary.
            CheckAutomaticJoins(sCheckAutomaticResult, sDefPath, dm)

            Dim dtReportIDs As DataTable = New DataTable()
            Dim dtReportsCopy As DataTable = dtReports.Clone()
            Dim iTotalReports As Integer = dtReports.Rows.Count

            ' One UpgradeMeta serves every report, so GetNewlyAddedRelationships at the end
            ' gathers the relationships added across the whole run.
            Dim UpgradeUtil As New UpgradeMeta(DBContext, DBInfo, sPhysicalPath)

            Dim startTime As String = Now.ToString()

            Dim reportLastUsed As String = ""
            Dim sTargetFolder As String = ""
            Dim bMobile As Boolean = False
            Dim bReportFailed As Boolean = False
            For Each dr As DataRow In dtReports.Rows
                If dr("Selected") = 1 Then
                    Dim ReportID As Integer = dr("ReportID")
                    bReportFailed = False
                    Try
                        Dim iUserID As Integer = dr("UserID")
                        reportLastUsed = "ahReport" & CStr(ReportID)
                        Dim sReportName As String = dr("ReportName")
                        'Copy the report file and the definition file to a backup location. If the copy fails, don't proceed with the conversion.
                        If CInt(dr("Mobile")) = 1 Then
                            sTargetFolder = FileManager.MOBILE_REPORT_FOLDER
                            bMobile = True
                        Else
                            sTargetFolder = FileManager.REPORT_FOLDER
                            bMobile = False
                        End If
                        ' Looks for the definition file named ahReport plus the ID; report 12, for
                        ' example, needs ahReport12.cyrefen in the chosen folder.
                        If dm.FileExists(sTargetFolder, reportLastUsed, ".cyrefen") Then

                            ' Loads as the admin user, passing the version stored with the report
                            ' row. UpgradeMeta then exposes success, the actual version and any
                            ' error through its properties.
                            UpgradeUtil.LoadReport(ReportID, AdminID, dr("Version").ToString)

                            If UpgradeUtil.LoadSuccessful Then
                                ' A negative VersionCompare result means the report's version is
                                ' below the last report change, e.g. 10.0.0 against 10.0.9. An
                                ' equal or newer version counts as no change, and nothing is
                                ' written.
                                If ahUtility.VersionCompare(UpgradeUtil.ActualVersion, LastChangedReportVersion) < 0 Then
                                    Dim xmlReport As XmlDocument = Nothing
                                    Try
                                        ' The backup must succeed before anything is saved. Any
                                        ' copy failure ends the whole run at once, so no report is
                                        ' re-saved without its backup, and the summary log is not
                                        ' written.
                                        CopyReportFiles(reportLastUsed, sDefPath & FileManager.SLASH, bMobile, dm, xmlReport)
                                    Catch ex As Exception
                                        Exit Sub
                                    End Try
                                    'Save the report. If exception occurs then update the summary counts.
                                    If UpgradeUtil.SaveVersion(UpgradeMeta.E_Version.EV_Latest, AdminID) Then
                                        'Save successful
                                        mySucceeded += 1
                                        mySucceededList.AppendLine(reportLastUsed & "<br>")
                                        ' A save with warnings still counts as succeeded; the
                                        ' warnings go only into the detail log.
                                        If UpgradeUtil.WarningMessage <> String.Empty Then
                                            'there are warnings for this report
                                            myLogMessage.AppendLine("Report: " & sReportName & " (" & reportLastUsed & ") has been upgraded with warnings. <br>")

                                            'Add the warnings to the log message.
                                            myLogMessage.AppendLine("Warnings: " & UpgradeUtil.WarningMessage & "<br>")
                                        Else
                                            'No warnings for this report
                                            myLogMessage.AppendLine("Report: " & sReportName & " (" & reportLastUsed & ") has been sucessfully upgraded. <br>")
                                        End If

                                    Else
                                        'Save failed
                                        bReportFailed = True
                                        myFailed += 1
                                        myFailedList.AppendLine(reportLastUsed & "<br>")
                                        myLogMessage.AppendLine("Report: " & sReportName & " (" & reportLastUsed & ") had a problem: " & UpgradeUtil.ErrorMessage & "<br>")
                                        Try
                                            ' xmlReport holds the definition as it was read for
                                            ' the backup, before SaveVersion, so writing it back
                                            ' restores the original after a failed save. An error
                                            ' here is ignored, and the report stays counted as
                                            ' failed.
                                            dm.SaveXML(sTargetFolder, reportLastUsed, xmlReport)
                                        Catch
                                            'ignore
                                        End Try
                                    End If
                                Else
                                    myNoChange += 1
                                    myNoChangeList.AppendLine(reportLastUsed & "<br>")
                                    myLogMessage.AppendLine("Report: " & sReportName & " (" & reportLastUsed & ") is already up-to-date. <br>")
                                End If

                            Else
                                ' Load failure: counted as failed, with UpgradeMeta's error on an
                                ' indented line of the detail log.
                                bReportFailed = True
                                myFailed += 1
                                myFailedList.AppendLine(reportLastUsed & "<br>")
                                myLogMessage.AppendLine("Report: " & sReportName & " (" & reportLastUsed & ") could not be loaded and has not been upgraded. <br>")
                                myLogMessage.AppendLine("&nbsp; &nbsp; &nbsp; &nbsp; &nbsp; The error is: " & UpgradeUtil.ErrorMessage & "<br>")
                            End If

                        Else
                            ' The report row exists but its file does not; the report is counted
                            ' as failed and marked broken.
                            bReportFailed = True
                            myFailed += 1
                            myFailedList.AppendLine(reportLastUsed & "<br>")
                            myLogMessage.AppendLine("Report: " & sReportName & " (" & reportLastUsed & ") is in the database, but the definition file cannot be found. <br>")
                        End If

                    Catch ex As Exception
                        bReportFailed = True
                        myFailed += 1
                        ' Reads ReportID and ReportName from the row again instead of the locals,
                        ' because the exception may have come before they were set.
                        myFailedList.AppendLine("ahReport" & dr("ReportID") & "<br>")
                        myLogMessage.AppendLine("Report: " & dr("ReportName") & " (" & "ahReport" & dr("ReportID") & ") failed to upgrade with the error " & ex.Message & " <br>")
                    End Try
                    If bReportFailed Then
                        ' Every failure path above sets bReportFailed, so each failed report is
                        ' marked fully broken with the upgrade reason.
                        DBInfo.MarkBrokenReport(ReportID, ahUtility.BreakType.B_Full, ahUtility.BreakReasonType.BR_UpgradeReport, "")
                    End If
                End If
            Next

            Dim sLogMessage2 As Text.StringBuilder = New Text.StringBuilder()
            ' The summary header uses the start time captured before the loop and the current time
            ' as the end.
            sLogMessage2.AppendLine("Update Report - Start Date/Time: " & startTime & "<br>")
            sLogMessage2.AppendLine("Update Report - End Date/Time: " & Now.ToString & "<br>")
            sLogMessage2.AppendLine("************************************************************** <br>")
            ' The processed count is the number of Selected rows in the filtered view.
            sLogMessage2.AppendLine("Number of reports processed: " & dvReports.Count & "<br>")
            sLogMessage2.AppendLine("Successful updates: " & mySucceeded.ToString & "<br>")
            sLogMessage2.Append(mySucceededList)
            sLogMessage2.AppendLine("<br>")
            sLogMessage2.AppendLine("Reports with no change: " & myNoChange.ToString & "<br>")
            sLogMessage2.Append(myNoChangeList)
            sLogMessage2.AppendLine("<br>")
            sLogMessage2.AppendLine("Failed updates: " & myFailed.ToString & "<br>")
            sLogMessage2.Append(myFailedList)
            sLogMessage2.AppendLine("<br>")
            sLogMessage2.AppendLine("Location of backup copies: " & sDefPath & "<br>")

            ' The automatic relationship section appears only when CheckAutomaticJoins returned
            ' text.
            If Not String.IsNullOrEmpty(sCheckAutomaticResult) Then
                sLogMessage2.AppendLine("<br>")
                sLogMessage2.Append("<b>Automatic Relationships conversion </b><br/>Automatic Relationships have been deprecated and thus all the reports that use an automatic relationship have been converted to use catalogs.<br/><br/>")
                sLogMessage2.Append(sCheckAutomaticResult)
            End If

            sLogMessage2.AppendLine("************************************************************** <br>")
            sLogMessage2.AppendLine("<br>")
            sLogMessage2.AppendLine("<p> Detail log: </p>")
            sLogMessage2.AppendLine("<br>")
            sLogMessage2.Append(myLogMessage)

            ' Read once after all reports; each relationship is written as one list item.
            Dim newlyAddedRels As ArrayList = UpgradeUtil.GetNewlyAddedRelationships
            If newlyAddedRels.Count > 0 Then
                sLogMessage2.AppendLine("<br>")
                sLogMessage2.AppendLine("<p>The following relationships were added as part of the upgrade process:</p>")
                sLogMessage2.AppendLine("<br>")
                sLogMessage2.AppendLine("<ul>")
                For Each sRelation As String In newlyAddedRels
                    sLogMessage2.AppendLine("<li>" & sRelation & "</li>")
                Next
                sLogMessage2.AppendLine("</ul>")
            End If
            ' Overwrites the log file started earlier with the full summary and detail log.
            WriteFile(logFile, sLogMessage2.ToString)

        Catch ex As System.Threading.ThreadAbortException
            'do nothing
        Catch ex As System.Threading.ThreadInterruptedException
            'do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Writes Content to FullPath, replacing any existing file. A read-only file has that flag
    ''' cleared for the write and its original attributes restored afterwards. Returns False on any
    ''' exception, such as a missing directory, and True otherwise.
    ''' </summary>
    Public Shared Function WriteFile(ByVal FullPath As String, ByRef Content As String) As Boolean
        Dim fa As FileAttributes
        Try
            Dim bFileExists As Boolean = File.Exists(FullPath)
            If bFileExists Then
                fa = File.GetAttributes(FullPath)
                ' fa keeps the original attributes, including ReadOnly, so they can be put back
                ' after the write.
                If (fa And FileAttributes.ReadOnly) <> 0 Then
                    File.SetAttributes(FullPath, fa And Not FileAttributes.ReadOnly)
                End If
            End If
            ' File.CreateText truncates an existing file, so earlier content is replaced rather
            ' than appended to.
            Using objFw As StreamWriter = File.CreateText(FullPath)
                objFw.Write(Content)
                objFw.Flush()
                objFw.Close()
            End Using
            If bFileExists Then
                File.SetAttributes(FullPath, fa)
            End If
        Catch ex As Exception
            Return (False)
        End Try

        Return (True)
    End Function

    ''' <summary>
    ''' Loads the definition from the normal or mobile report folder and saves a copy as TargetPath
    ''' plus name plus .cyrefen, so TargetPath must end with a separator. The loaded document is
    ''' returned through xmlDoc. Any error is passed on to the caller.
    ''' </summary>
    Private Sub CopyReportFiles(ByVal sReportFilename As String, _
                                ByVal TargetPath As String, ByVal bMobile As Boolean, _
                                ByRef dm As DefinitionManager, ByRef xmlDoc As XmlDocument)

        Try
            If bMobile Then
                xmlDoc = dm.GetXML(FileManager.MOBILE_REPORT_FOLDER, sReportFilename)
            Else
                xmlDoc = dm.GetXML(FileManager.REPORT_FOLDER, sReportFilename)
            End If
            ' TargetPath is concatenated directly: backup folder X\ and name ahReport12 give
            ' X\ahReport12.cyrefen.
            xmlDoc.Save(TargetPath & sReportFilename & ".cyrefen")
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Converts every automatic join relationship. When the join's second object is hidden, each
    ''' report using the join is backed up into ReportsWithAutomaticJoins and rewritten to use a new
    ''' catalog. Then the relationship itself is rewritten with 0 as the final argument, the reset
    ''' the result text describes. Returns True with an HTML summary in sResult when there was at
    ''' least one join and no exception escaped; otherwise it returns False and leaves sResult
    ''' unchanged.
    ''' </summary>
    Private Function CheckAutomaticJoins(ByRef sResult As String, ByVal sBackupFolder As String, ByRef dm As DefinitionManager) As Boolean

        Dim sTargetFolder As String = ahUtility.GetInstancePhysicalPath & FileManager.REPORT_FOLDER

        ' Replaces the class's DBInfo with a fresh instance over the settings' metadata
        ' connection. Every later use of DBInfo, including the UpgradeMeta built after this call,
        ' gets this one.
        DBInfo = New ahMetadata(mySettings.MetadataConnection)

        'Check for reports referring to object with automatic joins.
        'I will create a dataview of reports using each automatic object.
        'I will create backup copies of these reports, change relationship to Manual and change the object to catalog table.
        Dim dtAutomaticJoins As DataTable = DBInfo.GetAllAutomaticJoins
        ' With no automatic joins, returns False without touching sResult or creating any folder.
        If dtAutomaticJoins.Rows.Count > 0 Then
            Try
                Dim sbResult As New Text.StringBuilder

                Dim dr As DataRow
                Dim drReport As DataRow
                Dim dtReportAutomaticJoin As DataTable
                Dim iObjectID As Integer
                Dim xmlReport As XmlDocument
                Dim sReportID As String
                Dim bCreatedCatalogs As Boolean = False

                Dim sbResultLocal As New Text.StringBuilder
                sbResultLocal.Append("The following relationship's automatic flag has been reset.<br/>")

                Dim sbCatalogs As New Text.StringBuilder
                sbCatalogs.Append("The following catalogs were added to the application: <br/>")
                Dim sbReports As New Text.StringBuilder
                sbReports.Append("The following reports were changed to use a catalog:<br/>")

                ' A failure to create the folder is ignored; the report copies below then fail and
                ' are ignored too, and conversion still goes ahead.
                Dim sbackUpFolderNew As String = sBackupFolder & FileManager.SLASH & "ReportsWithAutomaticJoins"
                Try
                    Directory.CreateDirectory(sbackUpFolderNew)
                Catch

                End Try
                'Create dataview for reports for each automatic join object.
                For Each dr In dtAutomaticJoins.Rows
                    iObjectID = CInt(dr("ObjectID2")) 'object that should be verified if it is not hidden.
                    'If the object is not hidden, then no use in creating a catalog table
                    If DBInfo.GetObjectDetailsRow(iObjectID)("HideObject") = 1 Then
                        ' Reports are matched on both object IDs of the join.
                        dtReportAutomaticJoin = DBInfo.GetReportsUsingThisAutomaticJoin(CInt(dr("ObjectID1")), CInt(dr("ObjectID2")))

                        'Copy these reports to backup location and change the relationship to Manual, hide the relationship and hide the object.
                        'They will be backup'ed even after the upgrade process.
                        For Each drReport In dtReportAutomaticJoin.Rows
                            ' bCreatedCatalogs is set only when some report uses the join, so the
                            ' catalog and report sections appear in the result only then.
                            bCreatedCatalogs = True
                            sReportID = "ahReport" & CStr(drReport("ID"))
                            Try
                                CopyReportFiles(sReportID, sbackUpFolderNew & FileManager.SLASH, False, dm, Nothing)
                            Catch
                                'ignore
                            End Try
                            'Change the relation to be manual.
                            Try
                                ' Reads and writes the normal report folder, built here from
                                ' _Definitions and _Reports; the backup copy above also uses the
                                ' non-mobile folder.
                                xmlReport = dm.GetXML(FileManager.SLASH + "_Definitions" & FileManager.SLASH + "_Reports" & FileManager.SLASH, sReportID)
                                ' A failure while rewriting or saving one report is recorded as
                                ' Failed for that report and does not stop the others.
                                UpdateReportForAutomaticJoins(xmlReport, dr("JoinRelationID").ToString, dr("DatabaseID").ToString, sbCatalogs)
                                dm.SaveXML(FileManager.SLASH + "_Definitions" + FileManager.SLASH + "_Reports" + FileManager.SLASH, sReportID, xmlReport)
                                sbReports.Append(drReport("ReportName") & " - " & "Success" & "<br/>")
                            Catch ex As Exception
                                sbReports.Append(drReport("ReportName") & " - " & "Failed" & "<br/>")
                            End Try
                        Next
                    End If

                    ' Runs for every automatic join, hidden object or not, rewriting the relation
                    ' with its existing values and 0 as the final argument.
                    DBInfo.UpdateRelation(CInt(dr("JoinRelationID")), _
                                          CInt(dr("DatabaseID")), _
                                          CInt(dr("ObjectID1")), _
                                          CInt(dr("ObjectID2")), _
                                          CStr(dr("Relation")), _
                                          CStr(dr("RelationName")), _
                                          CStr(dr("ObjectLabel1")), _
                                          CStr(dr("ObjectLabel2")), _
                                          CInt(dr("AutoReverse")), 0)

                    sbResultLocal.Append(dr("RelationName") & "<br/>")

                Next
                ' Result layout: the list of reset relationships first, then, only if any report
                ' was converted, the new catalog names and the per-report outcomes.
                sbResult.Append(sbResultLocal.ToString())
                sbResult.Append("<br/>")
                If bCreatedCatalogs Then
                    sbResult.Append(sbCatalogs.ToString())
                    sbResult.Append("<br/>")
                    sbResult.Append(sbReports.ToString())
                    sbResult.Append("<br/>")
                End If
                sResult = sbResult.ToString

                ' An exception anywhere in the conversion skips this return, leaves sResult as
                ' passed in and falls through to False.
                Return True
            Catch ex As Exception
                'nothing 
            End Try
        End If
        Return False

    End Function

    ''' <summary>
    ''' For each DataSource in the report that uses RelationID, replaces the whole data source tree
    ''' of its DataStructure with one new catalog object. It picks a free name, builds the column
    ''' list, inserts the catalog and its columns into the metadata, remaps every column reference
    ''' in the report, and swaps the DataSource and Objects entries. Each catalog name is also
    ''' appended to sbCatalogs for the summary.
    ''' </summary>
    Private Sub UpdateReportForAutomaticJoins(ByRef xmlReport As XmlDocument, ByVal RelationID As String, ByVal DatabaseID As String, ByRef sbCatalogs As Text.StringBuilder)
        Dim xOld As XmlElement
        Dim xNew As XmlElement
        Dim xDSNew As XmlElement
        Dim xOldNew As XmlElement
        Dim xCNew As XmlElement
        Dim eleObjects As XmlElement

        Dim dtColumns As DataTable
        Dim dr As DataRow
        Dim iObjectID As Integer
        Dim sCatalogColumnObjectKey As String
        Dim sNewObjectIdentifier As String

        Dim sCatalogName As String = ""
        Dim sMessage As String = ""

        Dim iCount As Integer = 1
        ' RelationID is inserted unquoted, so XPath compares the attribute as a number; matches at
        ' any depth are processed.
        For Each xOld In xmlReport.SelectNodes("//DataSource[@RelationID=" & RelationID & "]")
            'find out the ancestor datastructure
            xDSNew = CType(xOld.ParentNode, XmlElement)
            ' Climbs to the enclosing DataStructure. The catalog is built from that structure's
            ' top-level DataSource, not only from the matched child, so the whole joined tree
            ' moves into the catalog.
            While xDSNew.Name <> "DataStructure"
                xDSNew = CType(xDSNew.ParentNode, XmlElement)
            End While
            'find a unique catalog name
            sCatalogName = "Catalog" & iCount.ToString
            ' iCount is not reset between matches, so names are tried from Catalog1 upward and
            ' keep climbing. If Catalog1 and Catalog2 are taken, Catalog3 is used, and the next
            ' match starts checking at Catalog3.
            Do While Not DBInfo.IsObjectNameValid("", sCatalogName, CInt(DatabaseID), -1)
                iCount += 1
                sCatalogName = "Catalog" & iCount.ToString
            Loop
            sbCatalogs.Append(sCatalogName & "<br/>")

            'create the new object
            sMessage = ""
            xNew = CType(xDSNew.SelectSingleNode("DataSource"), XmlElement)
            ' Builds one row per column that is not user-defined across the tree. Warnings about
            ' skipped columns or admin parameters are wrapped in a list under this catalog's name.
            dtColumns = LoadObjectsFromDefinition(xNew.OuterXml, sMessage)
            If Not String.IsNullOrEmpty(sMessage) Then
                sbCatalogs.Append("<ul>" & sMessage & "</ul>")
            End If

            'create the catalog table
            iObjectID = DBInfo.InsertCatalog(sCatalogName, "", "E", sCatalogName, CInt(DatabaseID), xNew.OuterXml, sMessage)

            ' The catalog is inserted with type E and the full DataSource XML as its definition. A
            ' non-positive ID means the insert did not produce an object, and this match leaves
            ' the report unchanged.
            If iObjectID > 0 Then
                ' The source database's connection supplies the database type that InsertColumn
                ' needs.
                Dim dbConnection As DatabaseConnection = DBContext.SourceConnections.Find(DatabaseID)
                'Update the columns table first so that AfterAdd BeforeExec will work on the columns also when they are dragged on the report canvas
                'Create a new Object object to be added to sourcedatastructure
                sNewObjectIdentifier = CStr(iObjectID) & "_" & "0" & "_" & "0"
                ' The new object's identifier is the catalog ID followed by _0_0, e.g. 88_0_0, the
                ' same form LoadObjectsFromDefinition gives a root object.
                xOldNew = xmlReport.CreateElement("Object")
                xOldNew.SetAttribute("ObjectID", CStr(iObjectID))
                xOldNew.SetAttribute("ObjectIdentifier", sNewObjectIdentifier)
                xOldNew.SetAttribute("ObjectSchema", "")
                xOldNew.SetAttribute("ObjectName", sCatalogName)
                eleObjects = xmlReport.CreateElement("Columns")
                xOldNew.AppendChild(eleObjects)

                'attach the object creates in Column table
                For Each dr In dtColumns.Rows
                    ' Each catalog column's definition points at the source column through its
                    ' original object key: ObjectKey 7_3_15_0 and ColumnID 46 give
                    ' «7_3_15_0».«46».
                    sCatalogColumnObjectKey = "«" & dr("ObjectKey").ToString() & "».«" & dr("ColumnID").ToString() & "»"
                    ' The new column ID is stored back in the row so FixColumnIDForContent can map
                    ' the old ID to it.
                    dr("CatalogColumnID") = DBInfo.InsertColumn(dbConnection.DatabaseType, CType(dr("ColumnName"), String), "", CType(dr("Description"), String), "E", iObjectID.ToString(), "0", CType(dr("DataType"), String), 0, 0, 0, "", sCatalogColumnObjectKey, sMessage)
                    'Create a new Column object to be added to DS Objects.
                    xCNew = xmlReport.CreateElement("Column")
                    xCNew.SetAttribute("ColumnID", CStr(dr("CatalogColumnID")))
                    xCNew.SetAttribute("ColumnName", CStr(dr("ColumnName")))
                    eleObjects.AppendChild(xCNew)
                    ' Remaps references to this column only within this DataStructure and the
                    ' content bound to it; other data structures using the same column ID are left
                    ' as they are.
                    FixColumnIDForContent(xmlReport, xDSNew.GetAttribute("ID"), CStr(dr("ColumnID")), CStr(dr("CatalogColumnID")), sNewObjectIdentifier)
                Next


                'Create a new DataSource object for new object 
                Dim xDS As XmlElement = xmlReport.CreateElement("DataSource")
                ' The replacement DataSource carries only the catalog's ID and name. Every join
                ' attribute is blank and RelationID is 0, since the joins now live inside the
                ' catalog definition.
                xDS.SetAttribute("ObjectID", iObjectID.ToString())
                xDS.SetAttribute("ObjectSchema", "")
                xDS.SetAttribute("ObjectName", sCatalogName)
                xDS.SetAttribute("Object1Schema", "")
                xDS.SetAttribute("Object1Name", "")
                xDS.SetAttribute("Column1Name", "")
                xDS.SetAttribute("Object2Schema", "")
                xDS.SetAttribute("Object2Name", "")
                xDS.SetAttribute("Column2Name", "")
                xDS.SetAttribute("Relation", "")
                xDS.SetAttribute("RelationID", "0")
                xDS.SetAttribute("RelationDirection", "0")
                'add to DS before (as the sibling of) the old object
                xDSNew.InsertBefore(xDS, xNew)
                xDSNew.RemoveChild(xNew)
                Dim ObjectsElement As XmlElement = CType(xDSNew.SelectSingleNode("Objects"), XmlElement)
                'Remove the old object nodes
                Dim xNodes As XmlNodeList = ObjectsElement.SelectNodes("Object")
                For Each xNodeChildOld As XmlElement In xNodes
                    ' Objects -1 and -2 are kept; they hold the formula columns whose references
                    ' FixColumnIDForContent has already rewritten. All other object entries are
                    ' replaced by the single catalog object.
                    If xNodeChildOld.GetAttribute("ObjectID") <> "-1" And _
                        xNodeChildOld.GetAttribute("ObjectID") <> "-2" Then
                        ObjectsElement.RemoveChild(xNodeChildOld)
                    End If
                Next

                ObjectsElement.AppendChild(xOldNew)

            End If

        Next 'move onto the next relationship in the report
    End Sub

    ''' <summary>
    ''' Parses a catalog definition and lists the columns of the root object and of every joined
    ''' object beneath it, each tagged with the object key the catalog will use. CatalogColumnID is
    ''' left empty for the caller to fill after inserting the column.
    ''' </summary>
    Protected Function LoadObjectsFromDefinition(ByVal definition As String, ByRef sMessage As String) As DataTable
        Dim xmlDef As XmlDocument = New XmlDocument()
        xmlDef.LoadXml(definition)

        Dim dt As DataTable = New DataTable
        dt.Columns.Add("ObjectKey", GetType(String))
        dt.Columns.Add("CatalogColumnID", GetType(Integer))
        dt.Columns.Add("ColumnID", GetType(Integer))
        dt.Columns.Add("ColumnName", GetType(String))
        dt.Columns.Add("Description", GetType(String))
        dt.Columns.Add("DataType", GetType(String))

        ' SelectSingleNode on the document returns the root DataSource element.
        Dim xNode As XmlElement = CType(xmlDef.SelectSingleNode("DataSource"), XmlElement)
        ' The root object's key is its ObjectID followed by _0_0, e.g. 12_0_0.
        AddObjectColumns(xNode.GetAttribute("ObjectID"), xNode.GetAttribute("ObjectID") & "_0_0", dt, sMessage)

        Dim eleChildDS As XmlElement
        For Each eleChildDS In xNode.SelectNodes("DataSource")
            LoadJoinedObject(eleChildDS, xNode.GetAttribute("ObjectID"), dt, sMessage)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' A joined object's key is ObjectID_ParentObjectID_RelationID_RelationDirection: object 7
    ''' joined to object 3 by relation 15 in direction 0 gives 7_3_15_0. The recursion passes this
    ''' object's ID as the parent of its own children.
    ''' </summary>
    Protected Sub LoadJoinedObject(ByVal eleParent As XmlElement, ByVal sMainObjectID As String, _
                            ByRef dtColumns As DataTable, ByRef sMessage As String)
        Dim sObjectKey As String = eleParent.GetAttribute("ObjectID") & _
            "_" & sMainObjectID & "_" & eleParent.GetAttribute("RelationID") & _
            "_" & eleParent.GetAttribute("RelationDirection")
        AddObjectColumns(eleParent.GetAttribute("ObjectID"), sObjectKey, dtColumns, sMessage)

        'Any child datasources need to be processed here.
        Dim eleDS As XmlElement
        For Each eleDS In eleParent.SelectNodes("DataSource")
            LoadJoinedObject(eleDS, eleParent.GetAttribute("ObjectID"), dtColumns, sMessage)
        Next
    End Sub

    ''' <summary>
    ''' Appends one row per column of ObjectID except user-defined ones, which are reported in
    ''' sMessage instead. Names are made unique against the rows already in dtColumns by appending a
    ''' counter: if Name is taken, Name1 is tried, then Name2, and so on. Description repeats the
    ''' final name.
    ''' </summary>
    Protected Sub AddObjectColumns(ByVal ObjectID As String, ByVal ObjectKey As String, ByRef dtColumns As DataTable, ByRef sMessage As String)
        Dim dtColumnsToAdd As DataTable = DBInfo.GetObjectColumns(CInt(ObjectID), False)
        Dim dv As DataView = dtColumns.DefaultView
        Dim drColToAdd, drNew As DataRow
        Dim sColName As String
        Dim bNameExists As Boolean = False
        Dim iColNameCount As Integer = 0

        For Each drColToAdd In dtColumnsToAdd.Rows
            'Exclude UserDefined column from catalog as their defintion is based on the datasources in the catalog and 
            'thus cannot be re-created automatically as a part of upgrade.
            If drColToAdd("ColumnType") <> "U" Then
                sColName = CStr(drColToAdd("ColumnName"))
                bNameExists = False
                iColNameCount = 0
                While Not bNameExists
                    If iColNameCount > 0 Then
                        sColName = drColToAdd("ColumnName") & iColNameCount.ToString()
                    End If
                    ' Single quotes are doubled so the name is a valid string literal in the
                    ' RowFilter expression.
                    dv.RowFilter = "ColumnName='" & sColName.Replace("'", "''") & "'"
                    If dv.Count = 0 Then
                        bNameExists = True
                    End If
                    iColNameCount = iColNameCount + 1
                End While

                'Create new Catalog data table entries for each column in the object
                drNew = dtColumns.NewRow
                drNew("ObjectKey") = ObjectKey
                drNew("ColumnID") = drColToAdd("ColumnID")
                drNew("ColumnName") = sColName
                drNew("Description") = sColName
                drNew("DataType") = drColToAdd("DataType")
                dtColumns.Rows.Add(drNew)
            Else
                sMessage = sMessage & "<li style=""color: Red;"">The column " & drColToAdd("ColumnName") & " is a user-defined column and thus has not been added to the catalog. It needs to be added manually.<li>"
            End If
        Next
        'Get the Admin settings and if there are fixed params, then display a error message.
        If DBInfo.GetFixedAdminParameters(CInt(ObjectID)).Count > 0 Then
            sMessage = sMessage & "<li style=""color: Red;"">The Admin parameters have not been added to the catalog. It needs to be added manually.<li>"
        End If
    End Sub

    ''' <summary>
    ''' Redirects every reference to OrigColID in DataStructure sDSID and in the content bound to
    ''' it. That covers plain ColumnID attributes, formula tokens in the two calculated objects, and
    ''' the Crosstab, Label, Value, Color, Size and Data column attributes in content. Each of the
    ''' ten passes has its own Try, so an error in one pass does not stop the others. Where a
    ''' companion key attribute is set, the ObjectKey form is preferred over the ObjectIdentifier
    ''' form.
    ''' </summary>
    Protected Sub FixColumnIDForContent(ByRef xmlReport As XmlDocument, ByVal sDSID As String, ByVal OrigColID As String, ByVal NewColID As String, ByVal sNewObjIdent As String)
        Dim xNode As XmlElement
        Dim xTemp As XmlElement
        Dim xDS As XmlElement
        Try
            ' Matches any element below that DataStructure that has the old ColumnID, then
            ' confirms that its DataStructure ancestor is the one being rewritten.
            For Each xNode In xmlReport.SelectNodes("//AdhocMetadata/DataStructures/DataStructure[@ID='" & sDSID & "']//*[@ColumnID='" & OrigColID & "']")
                xDS = CType(xNode.ParentNode, XmlElement)
                While Not IsNothing(xDS) And xDS.Name <> "DataStructure"
                    xDS = CType(xDS.ParentNode, XmlElement)
                End While
                If IsNothing(xDS) Then 'this is a column in a non-source object.
                    Continue For
                End If
                If xDS.GetAttribute("ID") = sDSID Then
                    xNode.SetAttribute("ColumnID", NewColID)
                    If Not String.IsNullOrEmpty(xNode.GetAttribute("ObjectKey")) Then
                        xNode.SetAttribute("ObjectKey", sNewObjIdent)
                    ElseIf Not String.IsNullOrEmpty(xNode.GetAttribute("ObjectIdentifier")) Then
                        xNode.SetAttribute("ObjectIdentifier", sNewObjIdent)
                    End If
                End If

            Next
        Catch
            'ignore
        End Try

        Try
            Dim sColFormula As String
            Dim matches As MatchCollection
            For Each xNode In xmlReport.SelectNodes("//AdhocMetadata/DataStructures/DataStructure[@ID='" & sDSID & "']/Objects/Object[@ObjectID='-1']/Columns/Column")
                sColFormula = xNode.GetAttribute("Formula")
                ' Finds «object».«column» tokens in the formula and rewrites only those ending in
                ' ».«OrigColID», so ID 45 does not match a token ending ».«145». With new ID 301
                ' and identifier 88_0_0, «12_0_0».«45»*2 becomes «88_0_0».«301»*2.
                matches = Regex.Matches(sColFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")

                For Each match As Match In matches
                    If match.Value.Contains(BRCT_PRD_BRCT & OrigColID & BRCT_CLS) Then
                        sColFormula = sColFormula.Replace(match.Value, _
                                         BRCT_OPN & sNewObjIdent & BRCT_PRD_BRCT & NewColID & BRCT_CLS)
                    End If
                Next
                xNode.SetAttribute("Formula", sColFormula)

            Next
        Catch
            'ignore
        End Try


        Try
            Dim sColFormula As String
            Dim matches As MatchCollection
            ' Same token rewrite for the formula columns of object -2.
            For Each xNode In xmlReport.SelectNodes("//AdhocMetadata/DataStructures/DataStructure[@ID='" & sDSID & "']/Objects/Object[@ObjectID='-2']/Columns/Column")
                sColFormula = xNode.GetAttribute("Formula")
                matches = Regex.Matches(sColFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")

                For Each match As Match In matches
                    If match.Value.Contains(BRCT_PRD_BRCT & OrigColID & BRCT_CLS) Then
                        sColFormula = sColFormula.Replace(match.Value, _
                                         BRCT_OPN & sNewObjIdent & BRCT_PRD_BRCT & NewColID & BRCT_CLS)
                    End If
                Next
                xNode.SetAttribute("Formula", sColFormula)

            Next
        Catch
            'ignore
        End Try

        Try
            ' Content references are tied to a data structure through the Data child of their
            ' Content ancestor; only content whose DataStructureID is sDSID is changed.
            For Each xNode In xmlReport.SelectNodes("//AdhocMetadata/Contents/Content//*[@ColumnID='" & OrigColID & "']")
                xTemp = CType(xNode.ParentNode, XmlElement)

                ' Climbs to the Content ancestor the same way the first pass climbs to the
                ' DataStructure.
                While Not IsNothing(xTemp) And xTemp.Name <> "Content"
                    xTemp = CType(xTemp.ParentNode, XmlElement)
                End While

                If IsNothing(xTemp) Then 'this is a column in a non-source object.
                    Continue For
                End If
                xDS = CType(xTemp.SelectSingleNode("Data"), XmlElement)
                If xDS.GetAttribute("DataStructureID") = sDSID Then
                    xNode.SetAttribute("ColumnID", NewColID)
                    If Not String.IsNullOrEmpty(xNode.GetAttribute("ObjectKey")) Then
                        xNode.SetAttribute("ObjectKey", sNewObjIdent)
                    ElseIf Not String.IsNullOrEmpty(xNode.GetAttribute("ObjectIdentifier")) Then
                        xNode.SetAttribute("ObjectIdentifier", sNewObjIdent)
                    End If
                End If

            Next
        Catch
            'ignore
        End Try

        Try
            ' The remaining passes repeat the content rewrite for one attribute family each,
            ' keeping the same prefix on the ID and key attributes: CrosstabColumnID goes with
            ' CrosstabObjectKey or CrosstabObjectIdentifier.
            For Each xNode In xmlReport.SelectNodes("//AdhocMetadata/Contents/Content//*[@CrosstabColumnID='" & OrigColID & "']")
                xTemp = CType(xNode.ParentNode, XmlElement)

                While Not IsNothing(xTemp) And xTemp.Name <> "Content"
                    xTemp = CType(xTemp.ParentNode, XmlElement)
                End While

                If IsNothing(xTemp) Then 'this is a column in a non-source object.
                    Continue For
                End If

                xDS = CType(xTemp.SelectSingleNode("Data"), XmlElement)
                If xDS.GetAttribute("DataStructureID") = sDSID Then
                    xNode.SetAttribute("CrosstabColumnID", NewColID)
                    If Not String.IsNullOrEmpty(xNode.GetAttribute("CrosstabObjectKey")) Then
                        xNode.SetAttribute("CrosstabObjectKey", sNewObjIdent)
                    ElseIf Not String.IsNullOrEmpty(xNode.GetAttribute("CrosstabObjectIdentifier")) Then
                        xNode.SetAttribute("CrosstabObjectIdentifier", sNewObjIdent)
                    End If
                End If

            Next
        Catch
            'ignore
        End Try

        Try
            For Each xNode In xmlReport.SelectNodes("//AdhocMetadata/Contents/Content//*[@LabelColumnID='" & OrigColID & "']")
                xTemp = CType(xNode.ParentNode, XmlElement)

                While Not IsNothing(xTemp) And xTemp.Name <> "Content"
                    xTemp = CType(xTemp.ParentNode, XmlElement)
                End While

                If IsNothing(xTemp) Then 'this is a column in a non-source object.
                    Continue For
                End If

                xDS = CType(xTemp.SelectSingleNode("Data"), XmlElement)
                If xDS.GetAttribute("DataStructureID") = sDSID Then
                    xNode.SetAttribute("LabelColumnID", NewColID)
                    If Not String.IsNullOrEmpty(xNode.GetAttribute("LabelObjectKey")) Then
                        xNode.SetAttribute("LabelObjectKey", sNewObjIdent)
                    ElseIf Not String.IsNullOrEmpty(xNode.GetAttribute("LabelObjectIdentifier")) Then
                        xNode.SetAttribute("LabelObjectIdentifier", sNewObjIdent)
                    End If
                End If

            Next
        Catch
            'ignore
        End Try

        Try
            For Each xNode In xmlReport.SelectNodes("//AdhocMetadata/Contents/Content//*[@ValueColumnID='" & OrigColID & "']")
                xTemp = CType(xNode.ParentNode, XmlElement)

                While Not IsNothing(xTemp) And xTemp.Name <> "Content"
                    xTemp = CType(xTemp.ParentNode, XmlElement)
                End While

                If IsNothing(xTemp) Then 'this is a column in a non-source object.
                    Continue For
                End If

                xDS = CType(xTemp.SelectSingleNode("Data"), XmlElement)
                If xDS.GetAttribute("DataStructureID") = sDSID Then
                    xNode.SetAttribute("ValueColumnID", NewColID)
                    If Not String.IsNullOrEmpty(xNode.GetAttribute("ValueObjectKey")) Then
                        xNode.SetAttribute("ValueObjectKey", sNewObjIdent)
                    ElseIf Not String.IsNullOrEmpty(xNode.GetAttribute("ValueObjectIdentifier")) Then
                        xNode.SetAttribute("ValueObjectIdentifier", sNewObjIdent)
                    End If
                End If

            Next
        Catch
            'ignore
        End Try

        Try
            For Each xNode In xmlReport.SelectNodes("//AdhocMetadata/Contents/Content//*[@ColorColumnID='" & OrigColID & "']")
                xTemp = CType(xNode.ParentNode, XmlElement)

                While Not IsNothing(xTemp) And xTemp.Name <> "Content"
                    xTemp = CType(xTemp.ParentNode, XmlElement)
                End While

                If IsNothing(xTemp) Then 'this is a column in a non-source object.
                    Continue For
                End If

                xDS = CType(xTemp.SelectSingleNode("Data"), XmlElement)
                If xDS.GetAttribute("DataStructureID") = sDSID Then
                    xNode.SetAttribute("ColorColumnID", NewColID)
                    If Not String.IsNullOrEmpty(xNode.GetAttribute("ColorObjectKey")) Then
                        xNode.SetAttribute("ColorObjectKey", sNewObjIdent)
                    ElseIf Not String.IsNullOrEmpty(xNode.GetAttribute("ColorObjectIdentifier")) Then
                        xNode.SetAttribute("ColorObjectIdentifier", sNewObjIdent)
                    End If
                End If

            Next
        Catch
            'ignore
        End Try

        Try
            For Each xNode In xmlReport.SelectNodes("//AdhocMetadata/Contents/Content//*[@SizeColumnID='" & OrigColID & "']")
                xTemp = CType(xNode.ParentNode, XmlElement)

                While Not IsNothing(xTemp) And xTemp.Name <> "Content"
                    xTemp = CType(xTemp.ParentNode, XmlElement)
                End While

                If IsNothing(xTemp) Then 'this is a column in a non-source object.
                    Continue For
                End If

                xDS = CType(xTemp.SelectSingleNode("Data"), XmlElement)
                If xDS.GetAttribute("DataStructureID") = sDSID Then
                    xNode.SetAttribute("SizeColumnID", NewColID)
                    If Not String.IsNullOrEmpty(xNode.GetAttribute("SizeObjectKey")) Then
                        xNode.SetAttribute("SizeObjectKey", sNewObjIdent)
                    ElseIf Not String.IsNullOrEmpty(xNode.GetAttribute("SizeObjectIdentifier")) Then
                        xNode.SetAttribute("SizeObjectIdentifier", sNewObjIdent)
                    End If
                End If

            Next
        Catch
            'ignore
        End Try

        Try
            For Each xNode In xmlReport.SelectNodes("//AdhocMetadata/Contents/Content//*[@DataColumnID='" & OrigColID & "']")
                xTemp = CType(xNode.ParentNode, XmlElement)

                While Not IsNothing(xTemp) And xTemp.Name <> "Content"
                    xTemp = CType(xTemp.ParentNode, XmlElement)
                End While

                If IsNothing(xTemp) Then 'this is a column in a non-source object.
                    Continue For
                End If

                xDS = CType(xTemp.SelectSingleNode("Data"), XmlElement)
                If xDS.GetAttribute("DataStructureID") = sDSID Then
                    xNode.SetAttribute("DataColumnID", NewColID)
                    If Not String.IsNullOrEmpty(xNode.GetAttribute("DataObjectKey")) Then
                        xNode.SetAttribute("DataObjectKey", sNewObjIdent)
                    ElseIf Not String.IsNullOrEmpty(xNode.GetAttribute("DataObjectIdentifier")) Then
                        xNode.SetAttribute("DataObjectIdentifier", sNewObjIdent)
                    End If
                End If

            Next
        Catch
            'ignore
        End Try
    End Sub


#End Region

#Region "Helper functions for 10.3 upgrade which needs to be extended to 9.2"

    ''' <summary>
    ''' Gives every report a new value of the form ahReport plus ID, an underscore and a new GUID;
    ''' report 12 gets ahReport12_ followed by the GUID text. All IDs are read first, then one
    ''' parameterized UPDATE runs per row. cmd is ByRef and shared with the caller, and it ends
    ''' holding the UPDATE text and no parameters.
    ''' </summary>
    Private Sub UpdateReportGUIDs(ByVal conType As ahUtility.ConnectionType, ByRef cmd As ahCommand)

        Dim sSQL As String = "SELECT ID FROM UserReport"
        cmd.CommandText = sSQL
        Dim da As New ahDataAdapter(conType, cmd)
        Dim dt As New DataTable
        da.ahFill(dt)

        ' Placeholder syntax depends on the connection type: ?name for MySQL, :name for Oracle,
        ' @name for SQL Server and plain ? for the rest. Parameters are added in placeholder order
        ' either way.
        If conType = ahUtility.ConnectionType.CN_TYPE_MYSQL Then
            sSQL = "UPDATE UserReport SET ReportGUID=?ReportGUID WHERE ID=?ID"
        ElseIf conType = ahUtility.ConnectionType.CN_TYPE_ORACLE Then
            sSQL = "UPDATE UserReport SET ReportGUID=:ReportGUID WHERE ID=:ID"
        ElseIf conType = ahUtility.ConnectionType.CN_TYPE_SQLSERVER Then
            sSQL = "UPDATE UserReport SET ReportGUID=@ReportGUID WHERE ID=@ID"
        Else 'access or oledb
            sSQL = "UPDATE UserReport SET ReportGUID=? WHERE ID=?"
        End If
        cmd.CommandText = sSQL

        For Each dr As DataRow In dt.Rows
            Dim sGUID As String = "ahReport" & dr("ID") & "_" & Guid.NewGuid.ToString
            cmd.Parameters.Clear()
            cmd.AddParameter("ReportGUID", OleDbType.VarChar).Value = sGUID
            cmd.AddParameter("ID", OleDbType.Integer).Value = dr("ID")
            cmd.ExecuteNonQuery()
        Next

        cmd.Parameters.Clear()
    End Sub

    ''' <summary>
    ''' Sets preset rights on templates 3 to 6, the IDs that BuildTable's seed order produces on a
    ''' fresh table; IDs 1 and 2 get no right. Whatever template holds one of these IDs gets the
    ''' listed right, regardless of its name.
    ''' </summary>
    Private Sub UpdateTemplateRights(ByVal conType As ahUtility.ConnectionType, ByRef cmd As ahCommand)
        Dim sSQL As String
        If conType = ahUtility.ConnectionType.CN_TYPE_MYSQL Then
            sSQL = "UPDATE Templates SET RightName=?RightName WHERE TemplateID=?TemplateID"
        ElseIf conType = ahUtility.ConnectionType.CN_TYPE_ORACLE Then
            sSQL = "UPDATE Templates SET RightName=:RightName WHERE TemplateID=:TemplateID"
        ElseIf conType = ahUtility.ConnectionType.CN_TYPE_SQLSERVER Then
            sSQL = "UPDATE Templates SET RightName=@RightName WHERE TemplateID=@TemplateID"
        Else 'access or oledb
            sSQL = "UPDATE Templates SET RightName=? WHERE TemplateID=?"
        End If
        cmd.CommandText = sSQL

        cmd.Parameters.Clear()
        cmd.AddParameter("RightName", OleDbType.VarChar).Value = "RB_CTB"
        cmd.AddParameter("TemplateID", OleDbType.Integer).Value = 3
        cmd.ExecuteNonQuery()
        cmd.Parameters.Clear()
        cmd.AddParameter("RightName", OleDbType.VarChar).Value = "RB_BCT"
        cmd.AddParameter("TemplateID", OleDbType.Integer).Value = 4
        cmd.ExecuteNonQuery()
        cmd.Parameters.Clear()
        cmd.AddParameter("RightName", OleDbType.VarChar).Value = "RB_PCT"
        cmd.AddParameter("TemplateID", OleDbType.Integer).Value = 5
        cmd.ExecuteNonQuery()
        cmd.Parameters.Clear()
        cmd.AddParameter("RightName", OleDbType.VarChar).Value = "RB_XLS,RB_WRD,RB_PDF"
        cmd.AddParameter("TemplateID", OleDbType.Integer).Value = 6
        cmd.ExecuteNonQuery()
        cmd.Parameters.Clear()

    End Sub

    ''' <summary>
    ''' Returns False as soon as any catalog (Objects.Type E) has a definition whose root DataSource
    ''' lacks an ObjectKey attribute. Empty or null definitions, definitions that fail to parse and
    ''' a database that cannot be read all leave the result True. With an empty ConStr it uses the
    ''' settings' metadata connection.
    ''' </summary>
    Public Function IsCatalogDefinitionUpToDate(ByVal ConStr As String, ByVal iDbType As Integer, ByVal iConnType As Integer) As Boolean
        If String.IsNullOrEmpty(ConStr) Then
            ConStr = mySettings.MetadataConnection.ConnectionString
            iDbType = mySettings.MetadataConnection.DatabaseType
            iConnType = mySettings.MetadataConnection.dbConnectionType
        End If
        Try
            Dim conn As New ahConnection(ConStr, CType(iConnType, ahUtility.ConnectionType))
            conn.Open()
            Dim sSQL As String = "SELECT ObjectID, Definition FROM Objects WHERE Type='E'"
            Dim cmd As New ahCommand(sSQL, conn)

            Dim da As New ahDataAdapter(CType(iConnType, ahUtility.ConnectionType), cmd)
            Dim dtCatalogs As New DataTable("Catalogs")
            da.ahFill(dtCatalogs)

            ' The connection is closed once the rows are in memory, before any definition is
            ' parsed.
            conn.Close()

            ' Only the root DataSource is checked; child DataSources are not inspected here.
            For Each drCatalog As DataRow In dtCatalogs.Rows
                Try
                    If Not IsDBNull(drCatalog("Definition")) AndAlso _
                    Not String.IsNullOrEmpty(CType(drCatalog("Definition"), String)) Then
                        Dim strDef As String = CType(drCatalog("Definition"), String)
                        Dim xmlDef As New XmlDocument
                        xmlDef.LoadXml(strDef)
                        Dim eleDS As XmlElement = CType(xmlDef.SelectSingleNode("DataSource"), XmlElement)
                        If Not IsNothing(eleDS) Then
                            If IsNothing(eleDS.Attributes("ObjectKey")) Then
                                Return False
                            End If
                        End If
                    End If
                Catch
                    'ignore
                End Try
            Next

        Catch

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Converts each catalog that lacks an ObjectKey. FixCatalogDataSource sets the keys and
    ''' rewrites the matching column definitions in memory; then the catalog definition and every
    ''' E-type column are written back through DBInfo. Errors are swallowed per catalog and overall,
    ''' so one bad definition does not stop the rest.
    ''' </summary>
    Public Sub UpgradeCatalogsForObjectKey()
        Try
            Dim sSQL As String = "SELECT ObjectID, Definition FROM Objects WHERE Type='E'"
            Dim dtCatalogs As DataTable = DBInfo.GetDataTable(sSQL, "Catalogs", "")
            ' The ObjectID is formatted straight into this query; it comes from the Objects rows
            ' read just before.
            Dim sSQLCols As String = "SELECT ColumnID, ColumnType, Definition FROM Columns WHERE ObjectID={0}"
            Dim sMessage As String = ""
            For Each drCatalog As DataRow In dtCatalogs.Rows
                Try
                    If Not IsDBNull(drCatalog("Definition")) AndAlso _
                    Not String.IsNullOrEmpty(CType(drCatalog("Definition"), String)) Then
                        Dim strDef As String = CType(drCatalog("Definition"), String)
                        Dim xmlDef As New XmlDocument
                        xmlDef.LoadXml(strDef)
                        Dim eleDS As XmlElement = CType(xmlDef.SelectSingleNode("DataSource"), XmlElement)
                        If Not IsNothing(eleDS) Then
                            If IsNothing(eleDS.Attributes("ObjectKey")) Then
                                'No object key. Convert it
                                'get columns
                                sSQL = String.Format(sSQLCols, drCatalog("ObjectID"))
                                Dim dtColumns As DataTable = DBInfo.GetDataTable(sSQL, "Columns", "")
                                'Update the catalog dataSource and its columns to include ObjectKey
                                FixCatalogDataSource(eleDS, dtColumns, "", "")
                                ' The root element's outer XML, now carrying ObjectKey attributes,
                                ' replaces the stored definition.
                                strDef = eleDS.OuterXml
                                'Create a object element for the update. A detail message is expected
                                Dim eleObject As XmlElement = xmlDef.CreateElement("Object")
                                ' UpdateObject receives an Object element that carries only
                                ' ObjectID and the new Definition.
                                eleObject.SetAttribute("ObjectID", CType(drCatalog("ObjectID"), String))
                                eleObject.SetAttribute("Definition", strDef)
                                sMessage = ""
                                DBInfo.UpdateObject(eleObject, sMessage)

                                'update the columns of this catalog
                                For Each dr As DataRow In dtColumns.Rows
                                    ' Every E-type column is written back, whether or not its
                                    ' definition changed.
                                    If dr("ColumnType").ToString = "E" Then
                                        strDef = dr("Definition").ToString
                                        Dim eleCol As XmlElement = xmlDef.CreateElement("Column")
                                        eleCol.SetAttribute("ColumnID", CType(dr("ColumnID"), String))
                                        eleCol.SetAttribute("Definition", strDef)
                                        sMessage = ""
                                        DBInfo.UpdateColumn(eleCol, sMessage)
                                    End If
                                Next
                            End If
                        End If

                    End If
                Catch
                    'ignore
                End Try
            Next 'move to next catalog
        Catch
            'ignore
        End Try

    End Sub

    ''' <summary>
    ''' Assigns an ObjectKey attribute to a DataSource and its children, and rewrites the column
    ''' definitions in dtColumns that start with the object's old key token. For the root, the key
    ''' is the ObjectID and the old token is «ObjectID_0_0». For a child, the key is
    ''' ParentKey_RelationID_ObjectID_RelationDirection and the old token is
    ''' «ObjectID_ParentObjectID_RelationID_RelationDirection», the form LoadJoinedObject builds.
    ''' </summary>
    Private Sub FixCatalogDataSource(ByRef eleDS As XmlElement, ByRef dtColumns As DataTable, _
                                            Optional ByVal sMainObjectKey As String = "", _
                                            Optional ByVal sMainObjectID As String = "")
        Dim sObjectKey As String
        Dim sObjKeyStart As String
        If String.IsNullOrEmpty(sMainObjectKey) Then
            sObjectKey = eleDS.GetAttribute("ObjectID")
            sObjKeyStart = BRCT_OPN & eleDS.GetAttribute("ObjectID") & "_0_0" & BRCT_CLS
        Else
            sObjectKey = sMainObjectKey & "_" & eleDS.GetAttribute("RelationID") & _
            "_" & eleDS.GetAttribute("ObjectID") & "_" & eleDS.GetAttribute("RelationDirection")

            sObjKeyStart = BRCT_OPN & eleDS.GetAttribute("ObjectID") & _
            "_" & sMainObjectID & "_" & eleDS.GetAttribute("RelationID") & _
            "_" & eleDS.GetAttribute("RelationDirection") & BRCT_CLS
        End If
        eleDS.SetAttribute("ObjectKey", sObjectKey)

        'update Columns
        For Each dr As DataRow In dtColumns.Rows
            If dr("ColumnType").ToString = "E" Then
                Dim strDef As String = dr("Definition").ToString
                If strDef.StartsWith(sObjKeyStart) Then
                    ' Under root object 12, a child with ObjectID 7, RelationID 15 and direction 0
                    ' gets key 12_15_7_0, so «7_12_15_0».«46» becomes «12_15_7_0».«46». The root
                    ' itself turns «12_0_0».«45» into «12».«45». Replace changes every occurrence
                    ' of the token, not only the leading one.
                    dr("Definition") = strDef.Replace(sObjKeyStart, BRCT_OPN & sObjectKey & BRCT_CLS)
                End If
            End If
        Next

        'For child datasources
        For Each eleChildDS As XmlElement In eleDS.SelectNodes("DataSource")
            ' Children receive this DataSource's new key and its ObjectID, so keys chain down the
            ' tree.
            FixCatalogDataSource(eleChildDS, dtColumns, sObjectKey, eleDS.GetAttribute("ObjectID"))
        Next
    End Sub

#End Region

End Class
