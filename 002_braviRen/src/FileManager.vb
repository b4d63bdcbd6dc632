Option Strict On

Imports System.Web
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Xml

Public Class FileManager
    ''' <summary>
    ''' Shared rather than Const because the separator comes from the runtime platform; every folder
    ''' string below is built from it.
    ''' </summary>
    Public Shared SLASH As String = System.IO.Path.DirectorySeparatorChar
    ''' <summary>
    ''' Starts and ends with the separator, so "root + REPORT_FOLDER + name" joins without extra
    ''' separators, for example "C:\site" giving "C:\site\_Definitions\_Reports\name".
    ''' </summary>
    Public Shared REPORT_FOLDER As String = SLASH + "_Definitions" + SLASH + "_Reports" + _
                            SLASH
    Public Shared MOBILE_REPORT_FOLDER As String = SLASH + "_Definitions" + SLASH + "_MobileReports" + SLASH
    Public Const REPORT_PATTERN As String = "ahReport*.cyrefen"

    Public Const ACCESS_DATABASE_FILE As String = "ahData.mdb"
    Public Const SQLCE_DATABASE_FILE As String = "ahData.sdf"
    Public Const DATABASE_LOG As String = "AdHoc_Schema_and_Relation_changes_Log.xml"
    Public Const CALC_SCRIPT_FILE As String = "CalcFunctions.js"
    ''' <summary>
    ''' Like the other folder strings, this is a relative segment that callers prefix with an
    ''' application root.
    ''' </summary>
    Public Shared DATABASE_FOLDER As String = SLASH & "Database" & SLASH
    Public Shared ERROR_LOG_FOLDER As String = SLASH + "rdErrorLog" + SLASH
    Private Shared SCHEDULER_FOLDER As String = SLASH + "ahScheduler" + SLASH
    'This is the default location for all saved dashboards and briefings
    Private Shared DASHBOARD_FOLDER As String = SLASH + "ahSavedDashboards"
    ''' <summary>
    ''' Ends with a separator, so GetLogFolder's result can be followed directly by a file name.
    ''' </summary>
    Private Shared LOG_FOLDER As String = SLASH + "Log" + SLASH

    ''' <summary>
    ''' The FolderType of a report: 0 to 3 are written as S, P, U and L. Reports in the linked
    ''' folder are the external ones.
    ''' </summary>
    Public Enum FolderType
        FT_Shared = 0
        PrivateFolder = 1
        FT_Users = 2
        FT_Linked = 3
        ''' <summary>
        ''' An alias with the same value, 3, so FT_Linked and ExternalReport compare equal.
        ''' </summary>
        ExternalReport = FT_Linked
    End Enum

    ''' <summary>
    ''' Creates the Log folder under sAppPath when it is missing, but returns only the relative
    ''' segment; callers must prefix sAppPath themselves, as WriteErrorLog and AddToLog do.
    ''' </summary>
    Public Shared Function GetLogFolder(ByVal sAppPath As String) As String
        If Not Directory.Exists(sAppPath + LOG_FOLDER) Then
            Directory.CreateDirectory(sAppPath + LOG_FOLDER)
        End If
        Return LOG_FOLDER
    End Function

    ''' <summary>
    ''' Writes one HTML error page into the rdErrorLog folder under GetRootPath; any failure,
    ''' including folder creation, is silently swallowed so error reporting cannot raise a new
    ''' error.
    ''' </summary>
    Public Sub CreateErrorLog(ByVal ErrorHTML As String, ByVal CompanyName As String)

        ' The company name becomes part of the file name, so characters the file system rejects
        ' are removed first; an all-invalid name leaves only " Error <guid>.htm".
        For Each c As Char In Path.GetInvalidFileNameChars
            CompanyName = CompanyName.Replace(CStr(c), "")
        Next

        Try
            FolderExists(ERROR_LOG_FOLDER, True, "")
            Dim root As String = GetRootPath() + ERROR_LOG_FOLDER
            ' The new GUID gives each call its own file, because CreateText would otherwise
            ' overwrite an earlier report with the same name.
            Dim fileName As String = root + CompanyName + " Error " + System.Guid.NewGuid.ToString + ".htm"
            Dim fi As FileInfo = New FileInfo(fileName)
            Dim sw As StreamWriter = fi.CreateText
            sw.Write(ErrorHTML)
            sw.Flush()

            sw.Close()

        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Appends to the file whose path is stored in the session under "ahErrorLog"; outside a web
    ''' request, or when that entry is missing or empty, nothing is written.
    ''' </summary>
    Public Shared Sub AddError(ByVal str As String)
        If IsNothing(HttpContext.Current) = False Then
            If Not IsNothing(HttpContext.Current.Session("ahErrorLog")) Then
                If Not String.IsNullOrEmpty(HttpContext.Current.Session("ahErrorLog").ToString) Then

                    Dim sr As StreamWriter = Nothing
                    Try
                        Dim path As String = HttpContext.Current.Session("ahErrorLog").ToString
                        Dim fi As FileInfo = New FileInfo(path)
                        sr = fi.AppendText
                        ' Each entry is the current local time, ": ", the message and then a blank
                        ' line; AppendText creates the file if it does not exist yet.
                        sr.WriteLine(Now().ToString & ": " & str)
                        sr.WriteLine(" ")
                    Catch ex As Exception
                    Finally
                        If Not IsNothing(sr) Then
                            sr.Flush()
                            sr.Close()
                        End If
                    End Try
                End If

            End If
        End If
    End Sub


    ''' <summary>
    ''' Appends the LogEntry element of LogEntry to the schema-change log in the Log folder,
    ''' creating a fresh log document when none exists yet.
    ''' </summary>
    Public Sub AddToLog(ByVal LogEntry As XmlDocument, ByVal TargetAppPath As String)
        Dim doc As XmlDocument
        Try
            ' GetXML throws FileNotFoundException for a missing file, which is the only case
            ' handled here; a malformed existing log still propagates its exception.
            doc = Me.GetXML(GetLogFolder(TargetAppPath) + DATABASE_LOG, TargetAppPath)
        Catch ex As System.IO.FileNotFoundException
            ' Starts a new log whose root is AdHocLog with a Version attribute; the entry is
            ' appended to it below and then saved.
            doc = New XmlDocument
            Dim root As XmlElement = doc.CreateElement("AdHocLog")
            root.SetAttribute("Version", "1.0.0")
            doc.AppendChild(root)
        End Try
        ' "/LogEntry" matches only when LogEntry is the document element of the passed document;
        ' an entry nested deeper is treated as missing and raises InvalidOperationException.
        Dim newNode As XmlNode = LogEntry.SelectSingleNode("/LogEntry")
        If Not newNode Is Nothing Then
            ' A node from another document cannot be appended directly, so it is deep-copied into
            ' this document first.
            Dim ImportNode As XmlNode = doc.ImportNode(newNode, True)
            doc.DocumentElement.AppendChild(ImportNode)
            doc.Save(TargetAppPath + GetLogFolder(TargetAppPath) + DATABASE_LOG)
        Else
            Throw New InvalidOperationException("AddToLog Function Error: No log entry was provided.")
        End If
    End Sub

    ''' <summary>
    ''' Writes str into a file in the Log folder and returns its full path; unlike CreateErrorLog,
    ''' exceptions reach the caller, and an existing file of that name is overwritten.
    ''' </summary>
    Public Shared Function WriteErrorLog(ByVal sAppPath As String, ByVal sFilename As String, ByVal str As String) As String
        Dim fullPath As String = sAppPath + GetLogFolder(sAppPath) + sFilename
        Dim fi As FileInfo = New FileInfo(fullPath)
        Dim sr As StreamWriter = fi.CreateText
        sr.Write(str)
        sr.Flush()
        sr.Close()
        Return fullPath
    End Function

    ''' <summary>
    ''' Loads an XML file from RootPath, or from GetRootPath when RootPath is empty or Nothing, plus
    ''' RelativePath; RelativePath should therefore begin with a separator.
    ''' </summary>
    Public Function GetXML(ByVal RelativePath As String, Optional ByVal RootPath As String = "") As XmlDocument
        Dim doc As XmlDocument
        Dim Filename As String
        If IsNothing(RootPath) Or RootPath = "" Then
            Filename = GetRootPath() & RelativePath
        Else
            Filename = RootPath & RelativePath
        End If
        ' Checked explicitly so that callers such as AddToLog can tell a missing file apart from a
        ' load failure by the exception type.
        If File.Exists(Filename) = False Then
            Throw New FileNotFoundException("The file was not found. " & Filename)
        End If
        doc = New XmlDocument
        doc.Load(Filename)
        Return doc
    End Function

    ''' <summary>
    ''' Saves XML under AltPath, or under GetRootPath when AltPath is empty, clearing a read-only
    ''' flag first so that Save can overwrite the file.
    ''' </summary>
    Public Sub SaveXML(ByVal RelativePath As String, ByRef XML As XmlDocument, ByVal AltPath As String)
        Dim Path As String
        If AltPath = String.Empty Then
            Path = GetRootPath() + RelativePath
        Else
            Path = AltPath + RelativePath
        End If
        Dim f As New FileInfo(Path)
        ' Setting Attributes to Normal drops every other attribute too, such as hidden or archive,
        ' and not only read-only.
        If f.Exists Then
            If f.IsReadOnly Then
                f.Attributes = FileAttributes.Normal
            End If
        End If
        XML.Save(Path)
    End Sub

    ''' <summary>
    ''' Deletes dashboard files in the saved-dashboards folder whose names match Filename; Filename
    ''' is a search pattern, so wildcards such as "*.xml" remove several files.
    ''' </summary>
    Public Sub DeleteDashboardConfigFiles(ByVal Filename As String, ByVal RootPath As String)
        Dim names(0) As String
        names(0) = Filename
        Dim dashboardPath As String
        If RootPath <> "" Then
            dashboardPath = RootPath + DASHBOARD_FOLDER
        Else
            dashboardPath = GetRootPath() + DASHBOARD_FOLDER
        End If

        Dim folder As DirectoryInfo = New DirectoryInfo(dashboardPath)

        If folder.Exists Then
            For Each Filename In names
                Dim folderfile As FileInfo
                ' Each file is cleared of read-only and deleted in its own Try, so one locked file
                ' does not stop the rest; failures are not reported.
                For Each folderfile In folder.GetFiles(Filename)
                    Try
                        If folderfile.IsReadOnly Then folderfile.Attributes = FileAttributes.Normal
                        folderfile.Delete()
                    Catch
                    End Try
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Deletes scheduler files matching the Filename pattern, with per-file errors swallowed.
    ''' </summary>
    Public Sub DeleteScheduleTaskFile(ByVal Filename As String, ByVal RootPath As String)
        Dim names(0) As String
        names(0) = Filename
        Dim path As String
        ' A non-empty RootPath is used as the folder itself, with no scheduler subfolder appended,
        ' unlike the dashboard and report methods that append their folder to the root.
        If RootPath <> "" Then
            path = RootPath
        Else
            path = GetRootPath() + SCHEDULER_FOLDER
        End If

        Dim folder As DirectoryInfo = New DirectoryInfo(path)

        If folder.Exists Then
            For Each Filename In names
                Dim folderfile As FileInfo
                For Each folderfile In folder.GetFiles(Filename)
                    Try
                        If folderfile.IsReadOnly Then folderfile.Attributes = FileAttributes.Normal
                        folderfile.Delete()
                    Catch
                    End Try
                Next
            Next
        End If
    End Sub


    ''' <summary>
    ''' Works only under GetRootPath's saved-dashboards folder. TimeDifference is in hours, and 0
    ''' deletes every match. For example, with 24 a file created 30 hours ago is deleted and one
    ''' created 20 hours ago is kept.
    ''' </summary>
    Public Sub DeleteTemporaryDashboardFiles(ByVal Filename As String, Optional ByVal TimeDifference As Double = 0)
        Dim dashboardPath As String
        dashboardPath = GetRootPath() + DASHBOARD_FOLDER

        Dim folder As DirectoryInfo = New DirectoryInfo(dashboardPath)
        Dim currentDate As Date = DateTime.Now
        If folder.Exists Then
            Dim folderfile As FileInfo
            For Each folderfile In folder.GetFiles(Filename)
                Try
                    If folderfile.IsReadOnly Then folderfile.Attributes = FileAttributes.Normal
                    ' The read-only flag above is cleared even for files that this age test then
                    ' keeps.
                    If TimeDifference = 0 Then
                        folderfile.Delete()
                    Else
                        ' Age is measured from the file's creation time, not its last write, using
                        ' local time on both sides.
                        Dim diff As TimeSpan = currentDate.Subtract(folderfile.CreationTime)
                        Dim infoDifference As Double = diff.TotalHours
                        If infoDifference > TimeDifference Then folderfile.Delete()
                    End If
                Catch
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Wraps the single name or pattern in a one-element array and uses the array overload, keeping
    ''' the same backup and age rules.
    ''' </summary>
    Public Sub DeleteReports(ByVal Filename As String, ByVal RootPath As String, Optional ByVal BackupReports As Boolean = True, Optional ByVal TimeDifference As Double = 0, Optional ByVal sBackupPath As String = "")
        Dim names(0) As String
        names(0) = Filename
        DeleteReports(names, RootPath, BackupReports, TimeDifference, sBackupPath)
    End Sub

    ''' <summary>
    ''' Removes matching report definitions from both the desktop and the mobile report folders, by
    ''' default moving them into a backup folder instead of deleting them.
    ''' </summary>
    Public Sub DeleteReports(ByVal Filenames() As String, ByVal RootPath As String, Optional ByVal BackupReports As Boolean = True, Optional ByVal TimeDifference As Double = 0, Optional ByVal sBackupPath As String = "")

        ' Adding backup of custom reports to reportpath \ backup folder

        Dim reportPath As String
        Dim mobileReportPath As String
        If RootPath <> "" Then
            reportPath = RootPath + REPORT_FOLDER
            mobileReportPath = RootPath + MOBILE_REPORT_FOLDER
        Else
            reportPath = GetRootPath() + REPORT_FOLDER
            mobileReportPath = GetRootPath() + MOBILE_REPORT_FOLDER
        End If

        ' The backup path is resolved once here and handed to both DeleteFiles calls, so both
        ' folders back up to the same place.
        If BackupReports Then
            If String.IsNullOrEmpty(sBackupPath) Then
                sBackupPath = String.Empty
                If RootPath <> "" Then
                    ' REPORT_FOLDER ends with a separator, so the default is
                    ' "<root>\_Definitions\_Reports\_Backup", a subfolder of the report folder.
                    sBackupPath = RootPath + REPORT_FOLDER & "_Backup"
                Else
                    sBackupPath = GetRootPath() + REPORT_FOLDER & "_Backup"
                End If
            Else
                ' A caller-supplied path has one trailing slash or backslash removed so that
                ' exactly one separator is appended below; for example "D:\bk\" and "D:\bk" both
                ' become "D:\bk\".
                If sBackupPath.EndsWith("/") Or sBackupPath.EndsWith("\") Then
                    sBackupPath = sBackupPath.Substring(0, sBackupPath.Length - 1)
                End If
            End If
            If Not Directory.Exists(sBackupPath) Then
                Try
                    Directory.CreateDirectory(sBackupPath)
                Catch
                End Try
            End If
            ' DeleteFiles appends bare file names to this path, so it must end with a separator. A
            ' failed CreateDirectory is ignored here, and the moves then fail inside DeleteFiles'
            ' per-file Try.
            sBackupPath = sBackupPath + SLASH
        End If

        DeleteFiles(Filenames, reportPath, BackupReports, TimeDifference, sBackupPath)

        ' Mobile files go to the same backup folder, so a mobile file with the same name as a
        ' desktop file replaces the desktop copy moved there by the call above.
        DeleteFiles(Filenames, mobileReportPath, BackupReports, TimeDifference, sBackupPath)

    End Sub


    ''' <summary>
    ''' Each Filenames entry is a GetFiles search pattern within FolderPath only. A missing folder
    ''' is a silent no-op, and any failure on a single file is swallowed so the loop continues.
    ''' </summary>
    Public Sub DeleteFiles(ByVal Filenames() As String, ByVal FolderPath As String, ByVal BackupReports As Boolean, ByVal TimeDifference As Double, ByVal sBackupPath As String)
        Dim folder As DirectoryInfo = New DirectoryInfo(FolderPath)
        Dim CurrentDate As Date = DateTime.Now
        If folder.Exists Then
            Dim filename As String
            For Each filename In Filenames
                Dim infoFile As FileInfo
                ' A file matched by two patterns is already gone by the time the second pattern
                ' runs, so it is not enumerated again.
                For Each infoFile In folder.GetFiles(filename)
                    Try
                        ' Cleared first because both Delete and MoveTo can fail on read-only
                        ' files.
                        If infoFile.IsReadOnly Then infoFile.Attributes = FileAttributes.Normal
                        If TimeDifference = 0 Then
                            If BackupReports Then
                                ' adding backup of custom reports to path \ backup
                                If File.Exists(sBackupPath + infoFile.Name) Then
                                    File.Delete(sBackupPath + infoFile.Name)
                                End If
                                infoFile.MoveTo(sBackupPath + infoFile.Name)
                            Else
                                infoFile.Delete()
                            End If
                        Else
                            ' Age in hours from creation time, as in
                            ' DeleteTemporaryDashboardFiles; with TimeDifference 12, a
                            ' 12.5-hour-old file qualifies.
                            Dim diff As TimeSpan = CurrentDate.Subtract(infoFile.CreationTime)
                            Dim infoDifference As Double = diff.TotalHours
                            If infoDifference > TimeDifference Then
                                If BackupReports Then
                                    ' adding backup of custom reports to path \ backup
                                    If File.Exists(sBackupPath + infoFile.Name) Then
                                        File.Delete(sBackupPath + infoFile.Name)
                                    End If
                                    infoFile.MoveTo(sBackupPath + infoFile.Name)
                                Else
                                    infoFile.Delete()
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Renames a report definition and its subreports to a free name derived from newFilename, and
    ''' returns the name actually used. Each subreport's "old|new" pair is added to subReportNames,
    ''' which must already be an instance.
    ''' </summary>
    Public Function ConvertAdHocReport(ByVal oldFilename As String, ByVal newFilename As String, _
                                       ByVal RootPath As String, ByRef subReportNames As ArrayList) As String
        Dim i As Integer

        Dim reportPath As String
        If RootPath <> "" Then
            reportPath = RootPath + REPORT_FOLDER
        Else
            reportPath = GetRootPath() + REPORT_FOLDER
        End If

        i = 1
        Dim tempFilename As String = newFilename
        ' Probes newFilename, then newFilename1, newFilename2 and so on; for example, if "Sales"
        ' and "Sales1" exist, the report becomes "Sales2".
        Do While File.Exists(reportPath + tempFilename + ".cyrefen")
            tempFilename = newFilename + i.ToString
            i += 1
        Loop

        ' Outside any Try: a missing old file throws here before any subreport is touched.
        File.Move(reportPath + oldFilename + ".cyrefen", _
                  reportPath + tempFilename + ".cyrefen")

        ' Replaces every attribute with Normal, so the renamed main file is writable afterwards.
        File.SetAttributes(reportPath + tempFilename + ".cyrefen", FileAttributes.Normal)

        Dim folder As DirectoryInfo = New DirectoryInfo(reportPath)
        If folder.Exists Then
            Dim infoFile As FileInfo
            Dim subNewName As String
            Dim subOldName As String
            Dim postFix As String
            ' Subreports are the files named oldFilename, then an underscore, then text containing
            ' "sub", with the report extension.
            For Each infoFile In folder.GetFiles(oldFilename + "_*sub*.cyrefen")
                Try
                    If infoFile.IsReadOnly Then infoFile.Attributes = FileAttributes.Normal
                    ' The suffix runs from the last underscore. "ahReport5_sub1.cyrefen" gives
                    ' "_sub1", so with "Sales" the subreport becomes "Sales_sub1", or
                    ' "Sales1_sub1" if that exists.
                    postFix = infoFile.Name.Substring(infoFile.Name.LastIndexOf("_"))
                    postFix = postFix.Replace(".cyrefen", "")
                    subOldName = infoFile.Name.Replace(".cyrefen", "")
                    subNewName = tempFilename + postFix
                    ' The counter restarts for each subreport, so each one gets the first free
                    ' numbered name independently.
                    i = 1
                    Do While File.Exists(reportPath + subNewName + ".cyrefen")
                        subNewName = tempFilename + i.ToString + postFix
                        i += 1
                    Loop
                    infoFile.MoveTo(reportPath + subNewName + ".cyrefen")
                    ' Recorded only after a successful move; a subreport whose rename fails is
                    ' skipped silently and leaves no pair.
                    subReportNames.Add(subOldName + "|" + subNewName)
                Catch
                End Try
            Next
        End If

        Return tempFilename
    End Function
    ''' <summary>
    ''' Cleans a proposed report name and computes its folder and full path. Four arguments are
    ''' ByRef outputs: filename comes back cleaned, MaxLength capped at 200, FolderPath set to the
    ''' desktop or mobile report folder, and fullQlfyName set to the full path.
    ''' </summary>
    Friend Function BasicValidFilename(ByRef filename As String, ByVal RootPath As String,
                                           ByRef MaxLength As Integer, ByRef FolderPath As String, ByRef fullQlfyName As String, ByVal bMobile As Boolean) As String
        Const MAX_FULLFILENAME_LENGTH As Integer = 250
        ' The cap is written back through ByRef, so callers such as GetValidFilename keep using
        ' the capped value.
        MaxLength = Math.Min(MaxLength, 200)

        If RootPath <> "" Then
            If bMobile Then
                FolderPath = RootPath + MOBILE_REPORT_FOLDER
            Else
                FolderPath = RootPath + REPORT_FOLDER
            End If
        Else
            If bMobile Then
                FolderPath = GetRootPath() + MOBILE_REPORT_FOLDER
            Else
                FolderPath = GetRootPath() + REPORT_FOLDER
            End If
        End If

        ' Removes characters the file system rejects; the following replacements also strip
        ' characters that are legal in file names.
        For Each c As Char In Path.GetInvalidFileNameChars
            filename = filename.Replace(CStr(c), "")
        Next

        ' Dots are removed, so the name carries no extension and ".cyrefen" is the only one.
        filename = filename.Replace(".", "")
        filename = filename.Replace("<", "")
        filename = filename.Replace(">", "")
        filename = filename.Replace("'", "")
        filename = filename.Replace("&", "")
        filename = filename.Replace("""", "")
        filename = filename.Replace("#", "")
        ' A single pass halves runs of spaces rather than collapsing them; four spaces become two.
        filename = filename.Replace("  ", " ")
        Dim tempFilename As String = filename
        If tempFilename.Length > MaxLength Then
            tempFilename = tempFilename.Substring(0, MaxLength)
        End If

        fullQlfyName = FolderPath + tempFilename + ".cyrefen"
        ' Keeps the full path within 250 characters by trimming the name. For example, a
        ' 100-character folder and a 200-character name give 100 + 200 + 8 = 308 characters, so 58
        ' are cut and the name keeps 142.
        If fullQlfyName.Length > MAX_FULLFILENAME_LENGTH Then
            tempFilename = tempFilename.Substring(0, tempFilename.Length - (fullQlfyName.Length - MAX_FULLFILENAME_LENGTH))
            fullQlfyName = FolderPath + tempFilename + ".cyrefen"
        End If

        Return tempFilename

    End Function


    ''' <summary>
    ''' Returns a cleaned report name that does not yet exist in the target folder. When the cleaned
    ''' name is taken, it tries "Copy of X", then "Copy (2) of X", "Copy (3) of X" and so on, with
    ''' the same length limits.
    ''' </summary>
    Public Function GetValidFilename(ByVal filename As String, ByVal RootPath As String,
                                           ByVal MaxLength As Integer, ByVal bMobile As Boolean) As String
        Const MAX_FULLFILENAME_LENGTH As Integer = 250
        Dim FolderPath As String = String.Empty, fullQlfyName As String = String.Empty
        ' Passing filename and MaxLength ByRef means the copy names below are built from the
        ' cleaned name and the capped length.
        Dim tempFileName As String = BasicValidFilename(filename, RootPath, MaxLength, FolderPath, fullQlfyName, bMobile)

        Dim i As Integer = 1

        ' Each attempt rebuilds the name from the cleaned name, not from the previous attempt, so
        ' prefixes never pile up.
        Do While File.Exists(fullQlfyName)
            If i = 1 Then
                tempFileName = "Copy of " + filename
            Else
                tempFileName = "Copy (" + i.ToString + ") of " + filename
            End If
            ' Truncating from the end keeps the "Copy (n) of" prefix and shortens the original
            ' name.
            If tempFileName.Length > MaxLength Then
                tempFileName = tempFileName.Substring(0, MaxLength)
            End If
            fullQlfyName = FolderPath + tempFileName + ".cyrefen"
            If fullQlfyName.Length > MAX_FULLFILENAME_LENGTH Then
                tempFileName = tempFileName.Substring(0, tempFileName.Length - (fullQlfyName.Length - MAX_FULLFILENAME_LENGTH))
                fullQlfyName = FolderPath + tempFileName + ".cyrefen"
            End If
            i += 1
        Loop

        Return tempFileName

    End Function

    ''' <summary>
    ''' Duplicates a desktop report definition under a new name in the same folder; File.Copy throws
    ''' if the new name already exists or the old one is missing.
    ''' </summary>
    Public Sub CopyInfoReport(ByVal oldFilename As String, ByVal newFilename As String, ByVal RootPath As String)

        Dim reportPath As String
        If RootPath <> "" Then
            reportPath = RootPath + REPORT_FOLDER
        Else
            reportPath = GetRootPath() + REPORT_FOLDER
        End If

        ' Only the main definition is copied; subreport files are not included.
        File.Copy(reportPath + oldFilename + ".cyrefen", reportPath + newFilename + ".cyrefen")

    End Sub

    ''' <summary>
    ''' Copies every file matching the Filename pattern from one folder to another, each resolved
    ''' against its own application root or GetRootPath. DestinationFolder must end with a
    ''' separator, because file names are appended to it directly.
    ''' </summary>
    Public Sub Copy(ByVal SourceFolder As String, ByVal Filename As String,
                           ByVal DestinationFolder As String, ByVal SourceAppPath As String, _
                           ByVal TargetAppPath As String, Optional ByVal bOverwrite As Boolean = False)

        'Ensure the target folder exists...
        Dim TargetPath As String
        Dim SourcePath As String
        If TargetAppPath = "" Then
            TargetPath = GetRootPath() + DestinationFolder
        Else
            TargetPath = TargetAppPath + DestinationFolder
        End If

        If SourceAppPath = "" Then
            SourcePath = GetRootPath() + SourceFolder
        Else
            SourcePath = SourceAppPath + SourceFolder
        End If

        ' The target folder is created even when no source file matches.
        Dim folder As DirectoryInfo = New DirectoryInfo(TargetPath)
        If Not folder.Exists Then
            folder.Create()
        End If

        'Copy the file(s) from the source folder to the target folder...
        If Directory.GetFiles(SourcePath, Filename, SearchOption.TopDirectoryOnly).Length > 0 Then
            Dim folder2 As DirectoryInfo = New DirectoryInfo(SourcePath)
            Dim infoFile As FileInfo
            Dim filePath As String
            For Each infoFile In folder2.GetFiles(Filename)
                ' Without bOverwrite, an existing target file makes CopyTo throw, which stops the
                ' loop and leaves the remaining files uncopied.
                filePath = TargetPath + infoFile.Name
                infoFile.CopyTo(filePath, bOverwrite)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Both paths are relative to the same root, TargetAppPath or else GetRootPath, and File.Copy
    ''' throws if the target already exists.
    ''' </summary>
    Public Shared Sub CopyFile(ByVal SourcePath As String, ByVal TargetPath As String, ByVal TargetAppPath As String)
        If TargetAppPath = "" Then TargetAppPath = GetRootPath()
        SourcePath = TargetAppPath + SourcePath
        TargetPath = TargetAppPath + TargetPath
        File.Copy(SourcePath, TargetPath)
    End Sub

    ''' <summary>
    ''' Moves an archive folder into a ReportName subfolder of the backup folder. The backup folder
    ''' is resolved by the same rules as DeleteReports: the default is under the report folder, and
    ''' one trailing separator is trimmed from a custom path.
    ''' </summary>
    Public Sub MoveArchives1(ByVal ArchiveSrcPath As String, ByVal rootPath As String,
                            ByVal ReportName As String, Optional ByVal sBackupPath As String = "")
        If String.IsNullOrEmpty(sBackupPath) Then
            sBackupPath = String.Empty
            If rootPath <> "" Then
                sBackupPath = rootPath + REPORT_FOLDER & "_Backup"
            Else
                sBackupPath = GetRootPath() + REPORT_FOLDER & "_Backup"
            End If
        Else
            If sBackupPath.EndsWith("/") Or sBackupPath.EndsWith("\") Then
                sBackupPath = sBackupPath.Substring(0, sBackupPath.Length - 1)
            End If
        End If
        If Not Directory.Exists(sBackupPath) Then
            Try
                Directory.CreateDirectory(sBackupPath)
            Catch
            End Try
        End If
        ' MoveFolder creates this subfolder when it is missing.
        sBackupPath = sBackupPath + SLASH + ReportName

        MoveFolder(ArchiveSrcPath, sBackupPath)
    End Sub

    ''' <summary>
    ''' Moves a directory tree recursively: first its files, then each subfolder, then the emptied
    ''' source folder is deleted; a missing source is a no-op.
    ''' </summary>
    Public Sub MoveFolder(ByVal srcPath As String, ByVal destPath As String)

        Dim srcDir As DirectoryInfo = New DirectoryInfo(srcPath)
        If srcDir.Exists Then
            Dim destDir As DirectoryInfo = New DirectoryInfo(destPath)
            If Not destDir.Exists Then
                destDir.Create()
            End If

            Dim infoFile As FileInfo
            For Each infoFile In srcDir.GetFiles
                ' MoveTo does not overwrite, so a file of the same name in the destination throws
                ' and leaves the tree partly moved.
                infoFile.MoveTo(Path.Combine(destDir.FullName, infoFile.Name))
            Next

            Dim infoFolder As DirectoryInfo
            For Each infoFolder In srcDir.GetDirectories
                MoveFolder(infoFolder.FullName, Path.Combine(destDir.FullName, infoFolder.Name))
            Next

            ' Clears read-only on the folder so that the delete below is not refused.
            srcDir.Attributes = srcDir.Attributes And Not FileAttributes.ReadOnly

            ' A non-recursive delete, which succeeds only because every file and subfolder has
            ' already been moved out.
            Directory.Delete(srcPath)
        End If
    End Sub

    ''' <summary>
    ''' Both paths are relative to the same root, sRootPath or else GetRootPath; File.Move throws if
    ''' the destination exists.
    ''' </summary>
    Public Sub MoveFile(ByVal srcFile As String, ByVal destFile As String, ByVal sRootPath As String)
        ' sRootPath allows use of Move File for archive path and reports path
        Dim srcFilePath As String
        Dim destFilePath As String
        If String.IsNullOrEmpty(sRootPath) Then
            srcFilePath = GetRootPath() + srcFile
            destFilePath = GetRootPath() + destFile
        Else
            srcFilePath = sRootPath + srcFile
            destFilePath = sRootPath + destFile
        End If
        File.Move(srcFilePath, destFilePath)
    End Sub
    ' Signature for moving reports to the backup folder (under the report folder)
    Public Sub MoveFile(ByVal srcFile As String, ByVal destFile As String, ByVal sSrcRootPath As String, ByVal sDestRootPath As String)
        Dim srcFilePath As String
        Dim destFilePath As String
        If String.IsNullOrEmpty(sSrcRootPath) Then
            srcFilePath = GetRootPath() + srcFile
        Else
            srcFilePath = sSrcRootPath + srcFile
        End If
        If String.IsNullOrEmpty(sDestRootPath) Then
            destFilePath = GetRootPath() + destFile
        Else
            destFilePath = sDestRootPath + destFile
        End If
        File.Move(srcFilePath, destFilePath)
    End Sub

    'Returns True if folder exists
    '        False if folder doesn't exist and Create = False
    Public Function FolderExists(ByVal RelativePath As String, ByVal Create As Boolean, ByVal TargetAppPath As String) As Boolean
        Dim Path As String
        If TargetAppPath = "" Then
            Path = GetRootPath() + RelativePath
        Else
            Path = TargetAppPath + RelativePath
        End If
        Dim folder As DirectoryInfo = New DirectoryInfo(Path)
        If Not folder.Exists Then
            If Create Then
                folder.Create()
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Resolves RelativePath against TargetAppPath or GetRootPath and reports whether a file is
    ''' there; directories do not count.
    ''' </summary>
    Public Shared Function FileExists(ByVal RelativePath As String, ByVal TargetAppPath As String) As Boolean
        Dim Path As String = String.Empty
        If TargetAppPath = "" Then
            Path = GetRootPath() + RelativePath
        Else
            Path = TargetAppPath + RelativePath
        End If
        Return File.Exists(Path)
    End Function

    'Added to get the physical location for the report
    ' This is used when the apps server is in off line mod and client passes the filename to be loaded
    Public Shared Function GetAvailableReportDefinitions(ByVal infoPath As String) As DataTable

        ' Always True, so the folder below is listed whatever IsInfoApp returns; VB's Or still
        ' evaluates both operands.
        Dim bIsNotShared As Boolean = True
        Dim infoList As New DataTable("Reports")
        infoList.Columns.Add("FullPath", GetType(String))
        infoList.Columns.Add("Name", GetType(String))

        'until sxp is converted we will still allow inforeport data retrieval
        If (ahUtility.IsInfoApp(infoPath) Or bIsNotShared) Then
            Dim infoFolder As DirectoryInfo = New DirectoryInfo(infoPath)
            ' Lists every file at the top level of infoPath, whatever its extension, as a FullPath
            ' and Name pair; a missing folder makes GetFiles throw.
            For Each infoFile As FileInfo In infoFolder.GetFiles()
                Dim row As DataRow = infoList.NewRow
                row(0) = infoFile.FullName
                row(1) = infoFile.Name
                infoList.Rows.Add(row)
            Next
        End If

        Return infoList

    End Function


    'Brings in the cyrefen related files during backup restore.
    Public Shared Function ImportInfoReportFiles(ByVal SourcePath As String, ByVal TargetPath As String) As String
        ' Returns an empty string on success, or else the first exception's message. A failure in
        ' the first copy skips the second. Files already in the target are replaced by the backup's.
        Dim errStr As String = ""
        ' SourcePath and TargetPath are joined directly to folder names, so both must end with a
        ' separator.
        Try
            '_Definitions
            FileIO.FileSystem.CopyDirectory(SourcePath + "_Definitions", TargetPath + "_Definitions", True)
            '_SupportFiles
            FileIO.FileSystem.CopyDirectory(SourcePath + "_SupportFiles", TargetPath + "_SupportFiles", True)
        Catch ex As Exception
            errStr = ex.Message
        End Try

        Return errStr

    End Function

    ''' <summary>
    ''' Builds a table of report IDs, each a file name without its extension, from the desktop and
    ''' then the mobile report folder; Definition is left empty.
    ''' </summary>
    Public Shared Function GetAllReportDefinitions(ByVal TargetAppPath As String) As DataTable

        Dim ReportPath As String = String.Empty
        Dim mobilePath As String = String.Empty
        If TargetAppPath = "" Then
            ReportPath = GetRootPath() + REPORT_FOLDER
            mobilePath = GetRootPath() + MOBILE_REPORT_FOLDER
        Else
            ReportPath = TargetAppPath + REPORT_FOLDER
            mobilePath = TargetAppPath + MOBILE_REPORT_FOLDER
        End If

        Dim dt As DataTable = New DataTable("Reports")
        dt.Columns.Add("ReportID", GetType(String))
        dt.Columns.Add("Definition", GetType(String))
        ' ReportID is the primary key, which Rows.Find relies on to skip duplicates; Find compares
        ' without case by default, so "Sales" and "sales" count as one report.
        Dim pk(0) As DataColumn
        pk(0) = dt.Columns("ReportID")
        dt.PrimaryKey = pk

        Dim dr As DataRow
        Dim Name As String

        Dim folder As DirectoryInfo = New DirectoryInfo(ReportPath)
        If folder.Exists Then
            ' Extension holds the final extension with its dot, and the substring below removes
            ' exactly that part.
            For Each infoFile In folder.GetFiles("*.cyrefen")
                Name = infoFile.Name
                Name = Name.Substring(0, Name.Length - infoFile.Extension.Length)
                ' For example, "ahReport5_sub1" is skipped as a subreport and "ahReport5" is kept.
                ' The "sub" test is case-sensitive and applies only to names starting with
                ' "ahReport"; other names are always listed.
                If Name.StartsWith("ahReport") Then
                    If Not (Name.Contains("sub")) Then
                        ' A report present in both folders appears once, with the desktop folder
                        ' read first.
                        If IsNothing(dt.Rows.Find(Name)) Then
                            dr = dt.NewRow
                            dr("ReportID") = Name
                            dr("Definition") = ""
                            dt.Rows.Add(dr)
                        End If
                    End If
                Else
                    If IsNothing(dt.Rows.Find(Name)) Then
                        dr = dt.NewRow
                        dr("ReportID") = Name
                        dr("Definition") = ""
                        dt.Rows.Add(dr)
                    End If
                End If
            Next
        End If

        ' Same rules for the mobile folder; a name already taken from the desktop folder is not
        ' added again.
        Dim mFolder As DirectoryInfo = New DirectoryInfo(mobilePath)
        If mFolder.Exists Then
            For Each mFile As FileInfo In mFolder.GetFiles("*.cyrefen")
                Name = mFile.Name
                Name = Name.Substring(0, Name.Length - mFile.Extension.Length)
                If Name.StartsWith("ahReport") Then
                    If Not (Name.Contains("sub")) Then
                        If IsNothing(dt.Rows.Find(Name)) Then
                            dr = dt.NewRow
                            dr("ReportID") = Name
                            dr("Definition") = ""
                            dt.Rows.Add(dr)
                        End If
                    End If
                Else
                    If IsNothing(dt.Rows.Find(Name)) Then
                        dr = dt.NewRow
                        dr("ReportID") = Name
                        dr("Definition") = ""
                        dt.Rows.Add(dr)
                    End If
                End If
            Next
        End If

        Return dt

    End Function

    ''' <summary>
    ''' Wraps an XML fragment in an element named sDocumentElementName so that several top-level
    ''' siblings can be parsed; for example "&lt;a/&gt;&lt;b/&gt;" with "Root" gives
    ''' "&lt;Root&gt;&lt;a/&gt;&lt;b/&gt;&lt;/Root&gt;". LoadXml throws on malformed input.
    ''' </summary>
    Private Function ReformatXML(ByVal sAppDevXML As String, ByVal sDocumentElementName As String) As XmlDocument
        Dim xmlString As String = "<" + sDocumentElementName + ">" +
                                        sAppDevXML + "</" + sDocumentElementName + ">"
        Dim doc As New XmlDocument
        doc.LoadXml(xmlString)
        Return doc
    End Function

    ''' <summary>
    ''' Returns the application's physical root without a trailing separator, so the folder strings,
    ''' which start with a separator, can be appended directly.
    ''' </summary>
    Public Shared Function GetRootPath() As String
        Dim rootPath As String
        Try
            ' Outside a web request HttpContext.Current is Nothing, so this throws and the Catch
            ' falls back to the assembly location.
            rootPath = HttpContext.Current.Request.PhysicalApplicationPath
            ' For example, "C:\site\" becomes "C:\site", while a path without a trailing separator
            ' is left unchanged.
            If rootPath.LastIndexOf(SLASH) = (rootPath.Length - 1) Then
                rootPath = rootPath.Substring(0, rootPath.Length - 1)
            End If
        Catch
            rootPath = GetPhysicalPath()
        End Try

        Return rootPath
    End Function

    ''' <summary>
    ''' Returns the physical location for the path
    ''' </summary>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPhysicalPath() As String
        Dim rootPath As String = ""
        ' CodeBase is a file URI string, so the steps below turn it into a plain directory path.
        rootPath = System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        ' Lowercased first, so the whole result is lowercase and the case-sensitive Replace calls
        ' only match lowercase text.
        rootPath = rootPath.ToLower

        rootPath = rootPath.Replace("file:///", "")
        rootPath = rootPath.Replace("/braviRen.DLL", "")
        rootPath = rootPath.Replace("/braviRen.dll", "")
        rootPath = rootPath.Replace("/braviren.dll", "")

        ' Each listed segment is removed wherever it occurs, so "c:/site/bin" becomes "c:/site",
        ' which the last step turns into "c:\site".
        rootPath = rootPath.Replace("/bin", "")
        rootPath = rootPath.Replace("/ahdbadmin", "")
        rootPath = rootPath.Replace("/ahmanager", "")
        rootPath = rootPath.Replace("/braviren", "")
        rootPath = rootPath.Replace("/", SLASH)

        If Not Directory.Exists(rootPath) Then
            If Directory.Exists(SLASH + rootPath) Then rootPath = SLASH + rootPath
        End If

        Return rootPath

    End Function

End Class
