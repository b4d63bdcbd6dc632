' Works out version numbers for a web reporting product and its saved report definitions.
' GetReportVer filters a report table down to reports older than a target version, using the
' version recorded in each report's definition file. GetEngineVer reads the installed engine
' version, either from a Java web.xml or from a server DLL's file version. Load must run before
' GetEngineVer, because the product it records picks the branch. Settings must be assigned before
' GetReportVer, which reads it straight away.
Imports System.Security.Cryptography
Imports System.io
Imports System.xml
Imports Microsoft.Win32
Public Class cyrefenSystem
    Public Const REPORT_PATTERN As String = "ahReport*.cyrefen"
    ''' <summary>
    ''' The platform's separator character, held as a String so it can be joined with "&amp;" into
    ''' paths.
    ''' </summary>
    Public Shared SLASH As String = System.IO.Path.DirectorySeparatorChar
    Public Settings As ahSettings

    Protected m_Applications As New ArrayList
    Public Property Applications() As ArrayList
        Get
            Return Me.m_Applications
        End Get
        Set(ByVal value As ArrayList)
            Me.m_Applications = value
        End Set
    End Property

    Public sFirstSiteNumber As String = ""
    ''' <summary>
    ''' Defaults to AppDev (0) until Load assigns it.
    ''' </summary>
    Private m_app As AppName
    Public Sub Load(ByVal iProduct As AppName)
        m_app = iProduct
    End Sub

    ''' <summary>
    ''' Replaces dtReports (ByRef) with a new table holding only the rows that are kept. It returns
    ''' the last version read from a definition, or TargetVersion if no definition was read.
    ''' </summary>
    Public Function GetReportVer(ByVal sAppDir As String, ByVal TargetVersion As String, ByRef dtReports As DataTable) As String
        Dim sReportVer As String = TargetVersion
        Dim sProjFolder As String = Settings.AltDefFolder
        If sProjFolder = String.Empty Then
            sProjFolder = ahUtility.GetInstancePhysicalPath()
        End If
        Dim oDM As New DefinitionManager(sProjFolder, Settings.ExtDef)

        Dim oXML As XmlDocument
        Dim [oR] As DataRow
        Dim dtNewReports As New DataTable
        ' Clone copies only the schema, so the new table starts empty and receives rows through
        ' ImportRow.
        dtNewReports = dtReports.Clone

        Dim bHasCYREFEN, bOk As Boolean
        Dim sFolder As String = ""
        For Each [oR] In dtReports.Rows
            Dim ver As String = [oR]("Version").ToString()
            bOk = False
            ' A shorter version string is taken as older without comparing. For example, "9.2"
            ' against target "10.1.0" is kept because 3 < 6. Otherwise only the leading
            ' TargetVersion.Length characters are compared.
            If ver.Length < TargetVersion.Length Then
                bOk = True
            ElseIf ahUtility.VersionCompare(ver.Substring(0, TargetVersion.Length), TargetVersion) < 0 Then
                bOk = True
            End If
            If bOk Then
                Dim reportName As String = "ahReport" + [oR]("ReportID").ToString()
                Dim bIsMobile As Integer = CInt([oR]("Mobile"))
                If bIsMobile = 1 Then
                    sFolder = FileManager.MOBILE_REPORT_FOLDER
                Else
                    sFolder = FileManager.REPORT_FOLDER
                End If
                ' Rows that pass the first filter but have no .cyrefen definition are dropped, not
                ' kept.
                bHasCYREFEN = oDM.FileExists(sFolder, reportName, ".cyrefen")
                If bHasCYREFEN Then
                    Try
                        oXML = oDM.GetXML(sFolder, reportName)
                        Try
                            bOk = False
                            ' If no Note element has a Note attribute, DirectCast yields Nothing
                            ' and GetAttribute throws, which the inner Catch handles.
                            Dim note As String = DirectCast(oXML.SelectSingleNode("//*/Note[@Note]"), XmlElement).GetAttribute("Note")
                            ' The "+ 8" skips "version" plus one following character. For example,
                            ' "Saved with version 9.2.1" gives "9.2.1".
                            sReportVer = note.Substring(note.IndexOf("version") + 8)
                            sReportVer = ahUtility.TrimVersion(sReportVer)
                            If ahUtility.VersionCompare(sReportVer, TargetVersion) < 0 Then
                                bOk = True
                            End If
                        Catch ex As Exception
                            ' A definition whose version cannot be read is still kept, with its
                            ' Version set to "unknown".
                            bOk = True
                            sReportVer = "unknown"
                        End Try
                        If bOk Then
                            ' The row's Version is overwritten before ImportRow, so the returned
                            ' table shows the definition's version, not the one the table held.
                            [oR]("Version") = sReportVer
                            dtNewReports.ImportRow([oR])
                        End If
                    Catch ex As Exception
                        Dim exs As Exception = ex
                        EventLog.WriteEntry("GarlanixAdHoc", exs.ToString, EventLogEntryType.Error)
                    End Try
                End If
            End If
        Next
        dtReports = dtNewReports
        Return sReportVer
    End Function
    ''' <summary>
    ''' Compares components numerically, only up to the shorter length. "10.1" vs "9.5" gives 1,
    ''' while "9.2" vs "9.2.1" gives 0 because the extra component is ignored. A component that is
    ''' not numeric makes CInt throw.
    ''' </summary>
    Public Function CompareVersion(ByVal Version1 As String, ByVal Version2 As String) As Integer
        Dim ver1 As String() = Version1.Split(New [Char]() {"."c})
        Dim ver2 As String() = Version2.Split(New [Char]() {"."c})
        Dim len1 As Integer = ver1.Length
        Dim len2 As Integer = ver2.Length
        Dim len As Integer = len1
        If len2 < len1 Then
            len = len2
        End If
        Dim i As Integer
        Dim res As Integer = 0
        For i = 0 To len - 1
            If CInt(ver1(i)) > CInt(ver2(i)) Then
                res = 1
                Exit For
            ElseIf CInt(ver1(i)) < CInt(ver2(i)) Then
                res = -1
                Exit For
            End If
        Next
        Return res
    End Function
    Public Function GetEngineVer(ByVal sAppDir As String) As String
        Dim sEngineVer As String
        ' If web.xml is missing or has no display-name, sEngineVer is never assigned and Nothing
        ' is returned.
        If m_app = AppName.AdHocJava Then
            Dim filePath As String = sAppDir & SLASH & "WEB-INF" & SLASH & "web.xml"
            Try
                Dim myXml As New System.Xml.XmlDocument
                myXml.Load(filePath)
                Dim fileContentNode As System.Xml.XmlNode
                fileContentNode = myXml.SelectSingleNode("/web-app/display-name")
                If Not IsNothing(fileContentNode) Then
                    Dim fileContent As String = fileContentNode.InnerText
                    Dim index As Integer = fileContent.IndexOf("-")
                    ' The text is cut at the first "-" only when it is not at position 0. Then
                    ' everything after "Version" plus one character is taken. "AdHoc Version
                    ' 9.1.2-beta" gives "9.1.2".
                    If index > 0 Then
                        fileContent = fileContent.Substring(0, index)
                    End If
                    fileContent = fileContent.Substring(fileContent.IndexOf("Version") + 8)
                    sEngineVer = fileContent
                End If
            Catch ex As Exception
                EventLog.WriteEntry("GarlanixAdHoc", ex.ToString, EventLogEntryType.Error)
            End Try
        Else
            Dim sSubPath, sAppFile As String
            If m_app = AppName.AppDev Then
                sAppFile = "cyrefenServer.dll"
            ElseIf m_app = AppName.ReportDev Then
                sAppFile = "rdServer.dll"
            Else
                sAppFile = "GarlanixAdHoc.dll"
            End If
            ' Tries the product's server library first, then AdHoc.dll, then GarlanixAdHoc9.dll. It
            ' returns "" if none exists.
            sSubPath = SLASH & "bin" & SLASH
            sEngineVer = ""
            Try
                Dim serverfile As String = sAppDir & sSubPath & sAppFile
                If System.IO.File.Exists(serverfile) Then
                    ' Builds major.minor.build from the DLL's file version. The revision part is
                    ' not included.
                    sEngineVer = System.Diagnostics.FileVersionInfo.GetVersionInfo(serverfile).FileMajorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(serverfile).FileMinorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(serverfile).FileBuildPart
                Else
                    sAppFile = "AdHoc.dll"
                    serverfile = sAppDir & sSubPath & sAppFile
                    If System.IO.File.Exists(serverfile) Then
                        sEngineVer = System.Diagnostics.FileVersionInfo.GetVersionInfo(serverfile).FileMajorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(serverfile).FileMinorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(serverfile).FileBuildPart
                    Else
                        sAppFile = "GarlanixAdHoc9.dll"
                        serverfile = sAppDir & sSubPath & sAppFile
                        If System.IO.File.Exists(serverfile) Then
                            sEngineVer = System.Diagnostics.FileVersionInfo.GetVersionInfo(serverfile).FileMajorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(serverfile).FileMinorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(serverfile).FileBuildPart
                        End If
                    End If
                End If
            Catch ex As Exception
                EventLog.WriteEntry("GarlanixAdHoc", ex.ToString, EventLogEntryType.Error)
            End Try
        End If
        Return sEngineVer
    End Function
    ''' <summary>
    ''' AdHocJava selects the web.xml branch of GetEngineVer. AdHoc and any other value fall through
    ''' to GarlanixAdHoc.dll.
    ''' </summary>
    Public Enum AppName
        AppDev = 0
        ReportDev = 1
        AdHoc = 2
        AdHocJava = 3
    End Enum
End Class
