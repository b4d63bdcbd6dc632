Option Explicit On

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.OracleClient
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports rdServer

''' <summary>
''' Every member is Shared and the enums are nested, so callers need no instance. The two Shared
''' fields, InstancePhysicalPath and SessionID, hold one value per application domain, not one per
''' session or request.
''' </summary>
Public Class ahUtility

    Public Const C_NewReportName As String = "New Report"
    ''' <summary>
    ''' Relative URL ending in a slash, so an image file name can be appended directly.
    ''' </summary>
    Public Const UserImagesUrl As String = "_Images/UserImages/"

#Region "Enumerated Types"

    ''' <summary>
    ''' Each member has an explicit number, so reordering the list or inserting a member leaves
    ''' existing values alone. 5 to 7 keep their slots under deprecated names, which keeps CT_IDV at
    ''' 8 and the later members where they are.
    ''' </summary>
    Public Enum ContentType
        CT_Section = 0
        CT_Header = 1
        CT_Table = 2
        CT_Crosstab = 3
        CT_Chart = 4
        CT_BarChart_Deprecated = 5
        CT_LineChart_Deprecated = 6
        CT_ScatterChart_Deprecated = 7
        CT_IDV = 8
        CT_HeatMap = 9
        CT_Label = 10
        CT_Exports = 11
        CT_Image = 12
        CT_Column = 13
        CT_Panel = 14
    End Enum

    ''' <summary>
    ''' The values are distinct bits (1, 2, 4), so they can be combined with Or and tested with And.
    ''' There is no Flags attribute, so ToString on a combined value prints a number such as 3
    ''' rather than names.
    ''' </summary>
    Public Enum BreakType
        B_Partial = 1
        B_Full = 2
        Invalid = 4
    End Enum

    ''' <summary>
    ''' Each reason is its own bit from 1 to 128, so several reasons fit in one Integer. BR_Relation
    ''' Or BR_Column gives 5, and (reasons And BR_Column) &lt;&gt; 0 tests for one of them. A new
    ''' reason needs the next free power of two, 256.
    ''' </summary>
    Public Enum BreakReasonType
        BR_Relation = 1
        BR_Object = 2
        BR_Column = 4
        BR_Database = 8
        BR_CascadingFilter = 16
        BR_RecompileReport = 32
        BR_UpgradeReport = 64
        ReportBuilderChange = 128
    End Enum

    ''' <summary>
    ''' Members after the first take the next integer, so DB_TYPE_SQLSERVER is 1, DB_TYPE_ACCESS is
    ''' 2, and so on up to DB_TYPE_SQLCE at 13. Inserting a member anywhere but the end shifts every
    ''' later number. No member is 0, which is the value GetDBType returns when given nothing.
    ''' </summary>
    Public Enum DatabaseType
        DB_TYPE_SQLSERVER = 1
        DB_TYPE_ACCESS
        DB_TYPE_MYSQL
        DB_TYPE_ORACLE
        DB_TYPE_SYBASE
        DB_TYPE_SAND
        DB_TYPE_CACHE
        DB_TYPE_DB2
        DB_TYPE_PI
        DB_TYPE_INFORMIX
        DB_TYPE_OTHER
        DB_TYPE_POSTGRESQL
        DB_TYPE_SQLCE
    End Enum

    ''' <summary>
    ''' Numbering is implicit after the first member and runs 1 to 9 in declared order, from OLEDB
    ''' at 1 to SQLSERVER at 9. A new type therefore belongs at the end to keep the existing
    ''' numbers.
    ''' </summary>
    Public Enum ConnectionType
        CN_TYPE_OLEDB = 1
        CN_TYPE_ODBC
        CN_TYPE_MYSQL
        CN_TYPE_ADODB
        CN_TYPE_JDBC
        CN_TYPE_ORACLE
        CN_TYPE_POSTGRESQL
        CN_TYPE_SQLCE
        CN_TYPE_SQLSERVER

        '  IMPORTANT NOTE:
        '  If any new connection type will be added to this Enum then the
        '  AHPermissionManager.bIsValidConnType function will require a change.
        '  AHPermissionManager.bIsValidConnType function verifies that only a
        '  connection of one of these types can be used for an upload. Inside
        '  AHPermissionManager.bIsValidConnType function, the verification logic
        '  is based on the index of the connection type not upon the name
        '  of the connection type.

    End Enum

    ''' <summary>
    ''' The values are 1 to 3, so an unassigned ConnectionStatusType variable holds 0, which matches
    ''' none of them. TestJDBCConnection starts from such a variable.
    ''' </summary>
    Public Enum ConnectionStatusType
        CS_TYPE_INVALID = 1
        CS_TYPE_NOCONNECT
        CS_TYPE_CONNECT
    End Enum

    'Minimum Seperator in order to break out categories and their values
    Public Const BRCT_OPN As String = "«"
    Public Const SPC_BRCT_OPN As String = " «"
    Public Const BRCT_CLS As String = "»"
    Public Const BRCT_CLS_SPC As String = "» "
    ''' <summary>
    ''' Separator between two bracketed parts. Bracket uses it to build «a».«b».
    ''' </summary>
    Public Const BRCT_PRD_BRCT As String = "».«"
    Public Const BRCT_SPC_BRCT As String = "» «"

    '<openbracket>Category<closebracket>Value<closebracket>Property<closebracket>SubValue<closebracket>

#End Region

#Region "Private Utility Functions"

    ''' <summary>
    ''' Strips every opening and closing guillemet wherever it appears, then trims, so
    ''' «Orders».«Total» becomes Orders.Total. A Nothing input throws on the first Replace.
    ''' </summary>
    Public Shared Function UnBracket(ByVal sInput As String) As String
        Return Trim(sInput.Replace(ahUtility.BRCT_OPN, "").Replace(ahUtility.BRCT_CLS, ""))
    End Function

    ''' <summary>
    ''' Wraps the two parts without escaping, so Bracket("Orders", "Total") gives «Orders».«Total».
    ''' If either part already holds a guillemet, the result can no longer be split back into the
    ''' same two parts.
    ''' </summary>
    Public Shared Function Bracket(ByVal sInput1 As String, ByVal sInput2 As String) As String
        Return ahUtility.BRCT_OPN & sInput1 & ahUtility.BRCT_PRD_BRCT & sInput2 & ahUtility.BRCT_CLS
    End Function

    ''' <summary>
    ''' Splits at the first dot only, so dbo.Orders.Total becomes «dbo».«Orders.Total». IndexOf
    ''' returns -1 when there is no dot and 0 for a leading dot. The test iPoint &gt; 0 returns the
    ''' input unchanged in both cases, so .Total stays as it is.
    ''' </summary>
    Public Shared Function BracketDot(ByVal sInput As String) As String
        Dim result As String

        Dim iPoint As Integer
        iPoint = sInput.IndexOf(".")
        If iPoint > 0 Then
            result = ahUtility.BRCT_OPN & sInput.Substring(0, iPoint) & ahUtility.BRCT_PRD_BRCT & sInput.Substring(iPoint + 1) & ahUtility.BRCT_CLS
        Else
            result = sInput
        End If

        Return result
    End Function

    ''' <summary>
    ''' The two words go into the pattern unescaped, so any regex metacharacters in them act as
    ''' syntax. The match starts after leftWord plus one whitespace. Because .* is greedy and stops
    ''' at line breaks, it runs to the last whitespace-plus-rightWord on that line: SELECT a FROM t
    ''' WHERE x FROM y, with SELECT and FROM, gives a FROM t WHERE x. No match gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetTextBetween(ByVal source As String, ByVal leftWord As String, ByVal rightWord As String) As String
        Dim result As String = String.Empty
        Dim rx As New Regex(String.Format("(?<={0}\s).*(?=\s{1})", leftWord, rightWord))
        Dim m As Match = rx.Match(source)
        If m.Success Then
            result = m.Value
        End If
        Return result
    End Function

    ''' <summary>
    ''' Cache for the instance's physical folder; an empty string means it is not yet resolved.
    ''' GetInstancePhysicalPath fills it lazily. AppType overwrites it while probing another folder
    ''' and then puts back the earlier value.
    ''' </summary>
    Public Shared InstancePhysicalPath As String = ""

    ''' <summary>
    ''' Resolves the folder once and reuses it. Setting InstancePhysicalPath to an empty string
    ''' makes the next call ask FileManager again.
    ''' </summary>
    Public Shared Function GetInstancePhysicalPath() As String

        If String.IsNullOrEmpty(ahUtility.InstancePhysicalPath) Then
            ahUtility.InstancePhysicalPath = FileManager.GetPhysicalPath()
        End If

        Return ahUtility.InstancePhysicalPath

    End Function

#End Region

#Region "File Operation Function"
    ''' <summary>
    ''' The platform's directory separator as a one-character string, so the path concatenations
    ''' below give backslashes on Windows and forward slashes elsewhere.
    ''' </summary>
    Private Shared SLASH As String = CType(System.IO.Path.DirectorySeparatorChar, String)

    ''' <summary>
    ''' Reads the Empty _Settings file from the _Definitions folder under the given path. When that
    ''' file is missing, the returned document is empty, so SelectSingleNode on it yields Nothing
    ''' instead of throwing. A file that exists but is not well-formed XML makes Load throw to the
    ''' caller.
    ''' </summary>
    Public Shared Function GetMCSettingsXML(ByVal sApplicationPath As String) As Xml.XmlDocument

        Dim xdDoc As New Xml.XmlDocument

        If System.IO.File.Exists(sApplicationPath & SLASH & "_Definitions" & SLASH & "Empty _Settings.cyrefen") = True Then
            xdDoc.Load(sApplicationPath & SLASH & "_Definitions" & SLASH & "Empty _Settings.cyrefen")
        End If

        Return xdDoc

    End Function

#End Region

#Region "Service Pack Functions"

    ''' <summary>
    ''' Returns the ahSPversion setting with a leading dash, or an empty string when the setting is
    ''' blank; a value of SP3 gives -SP3. This matches the form of MCServicePackVersion, whose
    ''' result CreateErrorHTML appends straight after the assembly version.
    ''' </summary>
    Public Shared Function ServicePackVersion() As String
        Dim ahSet As New ahSettings
        Dim sVersion As String = String.Empty

        If Not String.IsNullOrEmpty(ahSet.GetAdHocSetting("ahSPversion", "")) Then
            sVersion = "-" & ahSet.GetAdHocSetting("ahSPversion", "")
        End If

        Return sVersion
    End Function

    ''' <summary>
    ''' Finds the application root by cutting the executing assembly's path at the last occurrence
    ''' of bin and dropping the separator before it, so C:\app\bin\x.dll gives C:\app. A path
    ''' without bin makes Substring throw. The ahSPversion attribute of Setting/AdHoc in the Empty
    ''' _Settings file is returned as -value, or as an empty string when the file, node or attribute
    ''' is missing.
    ''' </summary>
    Public Shared Function MCServicePackVersion() As String
        Dim sVersion As String = String.Empty
        Dim sPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        sPath = sPath.Substring(0, sPath.LastIndexOf("bin") - 1)

        Dim xNode As Xml.XmlNode = GetMCSettingsXML(sPath).SelectSingleNode("//Setting/AdHoc")
        Dim sSPVersion As String = String.Empty
        If Not IsNothing(xNode) Then
            sSPVersion = CType(xNode, Xml.XmlElement).GetAttribute("ahSPversion")
        End If

        If Not String.IsNullOrEmpty(sSPVersion) Then
            sVersion = "-" & sSPVersion
        End If

        Return sVersion
    End Function

    ''' <summary>
    ''' Strips the -T and -SP markers so only the number is left, then compares the two as integers;
    ''' a part that fails to parse counts as 0. Current -SP3 against target -T5 gives 3 &gt;= 5, so
    ''' False. When neither version is set, both sides are 0 and the result is True.
    ''' </summary>
    Public Shared Function IsSPUpToDate() As Boolean
        Dim bUpToDate As Boolean = False
        Dim sCurrent As String = ServicePackVersion().Replace("-T", "").Replace("-SP", "")
        Dim sTarget As String = MCServicePackVersion().Replace("-T", "").Replace("-SP", "")

        Dim nCurrent As Integer
        Integer.TryParse(sCurrent, nCurrent)
        Dim nTarget As Integer
        Integer.TryParse(sTarget, nTarget)

        If nCurrent >= nTarget Then
            bUpToDate = True
        End If

        Return bUpToDate
    End Function

    ''' <summary>
    ''' True when the Empty _Settings version contains an uppercase T or SP anywhere. Or evaluates
    ''' both sides, so the settings file is read twice per call.
    ''' </summary>
    Public Shared Function IsTargetSP() As Boolean
        Return MCServicePackVersion().Contains("T") Or MCServicePackVersion().Contains("SP")
    End Function

    ''' <summary>
    ''' Same test on the version from ahSettings. A value like -SP2 or -T4 counts, as does any value
    ''' that contains an uppercase T.
    ''' </summary>
    Public Shared Function IsCurrentSP() As Boolean
        Return ServicePackVersion().Contains("T") Or ServicePackVersion().Contains("SP")
    End Function

    ''' <summary>
    ''' Copies the current session's ID into the Shared field that SessionEnd reads. Without an HTTP
    ''' context or a session, the exception is swallowed and the previous ID stays.
    ''' </summary>
    Public Shared Sub SessionStart()
        Try
            ahUtility.SessionID = HttpContext.Current.Session.SessionID
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Deletes this session's preview report, dashboard preview and DB_Preview files by name
    ''' pattern. It then sweeps those families again for every session, passing 24 instead of 0 in
    ''' the age argument. If SessionID is Nothing, concatenation treats it as empty, so the first
    ''' patterns shrink to ahPreview* and DB_Preview_* and match files of all sessions.
    ''' </summary>
    Public Shared Sub SessionEnd()
        Dim objFileMgr As New FileManager
        Dim sArgs As String

        sArgs = "ahPreview" & ahUtility.SessionID
        objFileMgr.DeleteReports(sArgs & "*.cyrefen", "", False, 0, "")

        sArgs = "ahPreviewDash" & ahUtility.SessionID
        objFileMgr.DeleteReports(sArgs & "*.cyrefen", "", False, 0, "")

        sArgs = "DB_Preview_" & ahUtility.SessionID & "*.xml"
        objFileMgr.DeleteTemporaryDashboardFiles(sArgs, 0)

        '  Deleting the remaining ahPreview* and DB_Preview_* files
        '  in case the session was abandoned and these files were left.
        objFileMgr.DeleteReports("ahPreview*.cyrefen", "", False, 24, "")
        objFileMgr.DeleteTemporaryDashboardFiles("DB_Preview_*.xml", 24)
    End Sub

    ''' <summary>
    ''' Runs the license check, which writes the trial flag and remaining days through ByRef, and
    ''' swallows any exception from it. The three session values are saved before the check and
    ''' written back after it, whether or not it threw. HttpContext.Current is required, because the
    ''' session reads sit outside the Try. nDays keeps the caller's value if the check leaves it
    ''' untouched.
    ''' </summary>
    Public Shared Function IsAdHocTrial(ByRef nDays As Integer) As Boolean

        Dim bTrial As Boolean = False
        Dim dtExpDate As DateTime

        Dim sLicenseStatus As String = HttpContext.Current.Session("rdLicenseStatus")
        Dim sLicenseErrors As String = HttpContext.Current.Session("rdLicenseErrors")
        Dim sProductCode As String = HttpContext.Current.Session("rdProduct")

        Try

            bTrial = False

            cyrefenLicense10.CheckLicense("110301", bTrial, nDays, dtExpDate)

        Catch
        End Try

        ' The CheckLicense call can mess up global product hosting variables.
        HttpContext.Current.Session("rdLicenseStatus") = sLicenseStatus
        HttpContext.Current.Session("rdLicenseErrors") = sLicenseErrors
        HttpContext.Current.Session("rdProduct") = sProductCode

        Return bTrial
    End Function
#End Region

#Region "Module Level Parameters"
    ''' <summary>
    ''' Written by SessionStart and read by SessionEnd. Being Shared, it holds whichever session ID
    ''' was stored last, which may belong to a different session than the one that is ending.
    ''' </summary>
    Public Shared SessionID As String
#End Region

#Region "Scripting Functions"

    ''' <summary>
    ''' Returns the blank value configured for the category: the AllDate, AllNumber or AllText
    ''' setting, with 01/01/01, -1 and (All) as fallbacks when a setting is empty. Select Case
    ''' compares the whole value. A flag combination such as Text Or Numeric, and categories like
    ''' Bit or GUID, therefore fall through to an empty string.
    ''' </summary>
    Public Shared Function GetDefaultBlankValueForAskParameters(ByVal iCategory As DataCategory) As String

        Dim ahSet As ahSettings = NewSettings()
        Dim sDate As String

        Select Case iCategory
            Case DataCategory.DateTime
                sDate = ahSet.GetAdHocSetting("AllDate", "")
                If String.IsNullOrEmpty(sDate) = True Then
                    sDate = "01/01/01"
                End If
                Return sDate
            Case DataCategory.Numeric
                sDate = ahSet.GetAdHocSetting("AllNumber", "")
                If String.IsNullOrEmpty(sDate) = True Then
                    sDate = "-1"
                End If
                Return sDate
            Case DataCategory.Text, DataCategory.LongText
                sDate = ahSet.GetAdHocSetting("AllText", "")
                If String.IsNullOrEmpty(sDate) = True Then
                    sDate = "(All)"
                End If
                Return sDate
        End Select

        Return ""
    End Function

    ''' <summary>
    ''' Replaces tokens in place on each ngParamValue whose Value contains an @, so the objects in
    ''' the caller's list change. One exception ends the loop: items already processed keep their
    ''' new value and later ones keep the old. A Nothing Value stops the loop the same way.
    ''' </summary>
    Public Shared Sub ResolveSessionVars(ByRef alValues As ArrayList)
        Try
            Dim rdState As New rdServer.rdState
            Dim i As Integer
            Dim NGP As ngParamValue

            For i = 0 To alValues.Count - 1
                NGP = CType(alValues(i), ngParamValue)
                If NGP.Value.IndexOf("@") > -1 Then
                    NGP.Value = rdState.sReplaceTokens(NGP.Value, False, Nothing, "", False, Nothing, False, False, Nothing)
                End If
            Next
        Catch ex As Exception
            'Cannot resolve, leave as is
        End Try
    End Sub

    ''' <summary>
    ''' Single-string form of ResolveSessionVars. The ByRef string is overwritten only when it
    ''' contains an @ and the replacement succeeds. On any exception, including a Nothing input, it
    ''' keeps its previous value.
    ''' </summary>
    Public Shared Sub ResolveTokens(ByRef sValue As String)
        Try
            If sValue.IndexOf("@") > -1 Then
                Dim rdState As New rdServer.rdState
                sValue = rdState.sReplaceTokens(sValue, False, Nothing, "", False, Nothing, False, False, Nothing)
            End If
        Catch ex As Exception
            'Cannot resolve, leave as is
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the session tokens found by Tokenizer. A Session token becomes the text of the
    ''' session item, and a missing item becomes an empty string. Each value is resolved again by
    ''' recursion, so session values that themselves hold tokens expand depth-first. Replace swaps
    ''' every occurrence of a token's text, so a token repeated in the input is resolved in one
    ''' step.
    ''' </summary>
    Public Shared Function ResolveSessionTokensInString(ByVal sToken As String) As String

        Dim sResult As String = sToken

        Dim tkz As Tokenizer = New Tokenizer(sResult, 999999, False)
        Dim nToken As Integer
        Dim sName As String
        Dim sValue As String
        Dim objValue As Object
        Dim sSessionParameterDelimiter As String = ""

        'Support @Session.token| and @Session,token.
        objValue = HttpContext.Current.Application.Get("rdInputValueDelimiter")
        ' The delimiter comes from the application-level rdInputValueDelimiter value and stays
        ' empty when that is not set. The two comma-list branches below swap it for commas.
        If Not (IsNothing(objValue)) Then
            sSessionParameterDelimiter = objValue.ToString
        End If

        For nToken = 0 To tkz.Tokens.Length - 1
            If tkz.Tokens(nToken).Type = "Session" Then
                sName = tkz.Tokens(nToken).Name
                If Not (IsNothing(HttpContext.Current.Session.Item(sName))) Then
                    sValue = HttpContext.Current.Session.Item(sName).ToString
                Else
                    sValue = ""
                End If
                sValue = ahUtility.ResolveSessionTokensInString(sValue)
                sResult = sResult.Replace(tkz.Tokens(nToken).Text, sValue)

            ElseIf (tkz.Tokens(nToken).Type = "CommaDelimitNumbers" AndAlso tkz.Tokens(nToken).ID = "Session") Then
                sName = tkz.Tokens(nToken).Name
                If Not (IsNothing(HttpContext.Current.Session.Item(sName))) Then
                    sValue = HttpContext.Current.Session.Item(sName).ToString
                Else
                    sValue = ""
                End If
                sValue = ahUtility.ResolveSessionTokensInString(sValue)
                ' With a delimiter of |, a session value 1|2|3 becomes the comma-separated list
                ' 1,2,3.
                sValue = sValue.Replace(sSessionParameterDelimiter, ",")
                sResult = sResult.Replace(tkz.Tokens(nToken).Text, sValue)
            ElseIf (tkz.Tokens(nToken).Type = "CommaDelimitText" AndAlso tkz.Tokens(nToken).ID = "Session") Then
                sName = tkz.Tokens(nToken).Name
                If Not (IsNothing(HttpContext.Current.Session.Item(sName))) Then
                    sValue = HttpContext.Current.Session.Item(sName).ToString
                Else
                    sValue = ""
                End If
                sValue = ahUtility.ResolveSessionTokensInString(sValue)
                ' Each item is wrapped in single quotes: a|b becomes 'a','b', and an empty value
                ' becomes ''. Quote characters inside an item pass through as they are.
                sValue = "'" & sValue.Replace(sSessionParameterDelimiter, "','") & "'"
                sResult = sResult.Replace(tkz.Tokens(nToken).Text, sValue)
            End If
        Next
        tkz = Nothing

        Return sResult

    End Function

#End Region

#Region "Chart Type Group"
    ''' <summary>
    ''' Groups chart types by family name by listing the members explicitly, not by their numeric
    ''' blocks, so a new ChartType member needs its own Case here. Any member not listed returns an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetChartTypeGroup(ByVal ct As ChartType) As String
        Select Case ct
            Case ChartType.CT_PieChart_Static, ChartType.CT_PieChart_3D, ChartType.CT_Animated_PieChart
                Return "Pie"
            Case ChartType.CT_BarChart_Static, ChartType.CT_BarChart_3D, ChartType.CT_BarChart_Crosstab, ChartType.CT_BarChart_Crosstab_3D, _
                  ChartType.CT_BarChart_MultiLayer, ChartType.CT_BarChart_MultiLayer_3D, ChartType.CT_BarChart_Stacked, ChartType.CT_BarChart_Stacked_3D, _
                  ChartType.CT_Animated_BarChart, ChartType.CT_Animated_BarChart_Crosstab
                Return "Bar"
            Case ChartType.CT_LineChart_Static, ChartType.CT_LineChart_3D, ChartType.CT_LineChart_Crosstab, ChartType.CT_LineChart_Crosstab_3D, _
                 ChartType.CT_LineChart_MultiLayer, ChartType.CT_LineChart_MultiLayer_3D, _
                ChartType.CT_Animated_LineChart, ChartType.CT_Animated_LineChart_Crosstab
                Return "Line"
            Case ChartType.CT_AreaChart_Static, ChartType.CT_AreaChart_3D, ChartType.CT_AreaChart_Crosstab, ChartType.CT_AreaChart_Crosstab_3D, _
                ChartType.CT_AreaChart_MultiLayer, ChartType.CT_AreaChart_MultiLayer_3D, ChartType.CT_Animated_AreaChart, _
                ChartType.CT_Animated_AreaChart_Crosstab
                Return "Area"
            Case ChartType.CT_SplineChart_Static, ChartType.CT_SplineChart_3D, ChartType.CT_SplineChart_Crosstab, ChartType.CT_SplineChart_Crosstab_3D, _
                ChartType.CT_SplineChart_MultiLayer, ChartType.CT_SplineChart_MultiLayer_3D
                Return "Spline"
            Case ChartType.CT_ScatterChart_Static, ChartType.CT_Animated_ScatterChart
                Return "Scatter"
            Case Else
                Return ""
        End Select
    End Function
#End Region

    Public Enum ChartType
        CT_PieChart_Static = 100
        CT_PieChart_3D
        CT_BarChart_Static = 200
        CT_BarChart_3D
        CT_BarChart_Crosstab
        CT_BarChart_Crosstab_3D
        CT_BarChart_Stacked
        CT_BarChart_Stacked_3D
        CT_BarChart_MultiLayer
        CT_BarChart_MultiLayer_3D
        CT_LineChart_Static = 300
        CT_LineChart_3D
        CT_LineChart_Crosstab
        CT_LineChart_Crosstab_3D
        CT_LineChart_MultiLayer
        CT_LineChart_MultiLayer_3D
        CT_AreaChart_Static = 400
        CT_AreaChart_3D
        CT_AreaChart_Crosstab
        CT_AreaChart_Crosstab_3D
        CT_AreaChart_MultiLayer
        CT_AreaChart_MultiLayer_3D
        CT_SplineChart_Static = 500
        CT_SplineChart_3D
        CT_SplineChart_Crosstab
        CT_SplineChart_Crosstab_3D
        CT_SplineChart_MultiLayer
        CT_SplineChart_MultiLayer_3D
        CT_ScatterChart_Static = 600
        CT_Animated_PieChart = 1300
        CT_Animated_BarChart = 800
        CT_Animated_BarChart_Crosstab = 801
        CT_Animated_LineChart = 900
        CT_Animated_LineChart_Crosstab = 901
        CT_Animated_AreaChart = 1000
        CT_Animated_AreaChart_Crosstab = 1001
        CT_Animated_SplineChart = 1100
        CT_Animated_ScatterChart = 1200
    End Enum

    ''' <summary>
    ''' Output format of a scheduled report, as stored with its schedule.
    ''' </summary>
    Public Enum OutputFormats
        HTML = 0
        PDF = 1
        Excel = 2
        Word = 3
        CSV = 4
        Custom1 = 5
        Custom2 = 6
        Custom3 = 7
        PPT = 8
        Rtf = 9
    End Enum

    ''' <summary>
    ''' Folder scope of a dashboard: Special is the owner's own folder (1), Common the users' one (2).
    ''' </summary>
    Public Enum Scope
        Special = 1
        Common = 2
    End Enum

#Region "Single Sign=On Password Token"
    ''' <summary>
    ''' Each month is its own bit in a Short, so any set of months fits in twelve bits: January Or
    ''' March is 5, and all twelve give 4095. The Flags attribute makes ToString list the names, as
    ''' in January, March.
    ''' </summary>
    <Flags()> _
    Public Enum MonthsOfTheYear As Short
        January = 1
        February = 2
        March = 4
        April = 8
        May = 16
        June = 32
        July = 64
        August = 128
        September = 256
        October = 512
        November = 1024
        December = 2048
    End Enum

#End Region
    '***************************
    '****** New Functions ******
    '***************************
#Region "New Objects"
    ''' <summary>
    ''' Returns the session's cached ahSettings, creating it and storing it under ahSettings on
    ''' first use; outside a web request it builds a new object on every call. Each call with a
    ''' context also rewrites the session's rdShowChartAsChartCanvas. It becomes False only when the
    ''' constant reads false in any letter case, and True otherwise, including when the constant is
    ''' unset. A context without a session makes the Session lookup throw.
    ''' </summary>
    Public Shared Function NewSettings() As ahSettings
        Dim ahSet As ahSettings

        If Not (IsNothing(HttpContext.Current)) Then
            If IsNothing(HttpContext.Current.Session.Item("ahSettings")) Then
                ahSet = New ahSettings
                HttpContext.Current.Session.Item("ahSettings") = ahSet
            Else
                ahSet = CType(HttpContext.Current.Session.Item("ahSettings"), ahSettings)
            End If
        Else
            ahSet = New ahSettings
        End If

        If Not (HttpContext.Current Is Nothing) Then
            If Not (String.IsNullOrEmpty(ahSet.GetConstant("rdShowChartAsChartCanvas", -1))) _
                    AndAlso ahSet.GetConstant("rdShowChartAsChartCanvas", -1).ToLower = "false" Then
                HttpContext.Current.Session.Item("rdShowChartAsChartCanvas") = "False"
            Else
                HttpContext.Current.Session.Item("rdShowChartAsChartCanvas") = "True"
            End If
        End If

        Return ahSet
    End Function

#End Region
    ''' <summary>
    ''' Passes the plain text to EncryptPassword and returns that result unchanged.
    ''' </summary>
    Public Shared Function GetEncryptedWindowsSchedulerPassword(ByVal sPlainTextPassword As String) As String
        Return cyrefenEncryption.EncryptPassword(sPlainTextPassword)
    End Function
#Region "Version Methods"
    ''' <summary>
    ''' Returns the text before the first dot: 10.2.3 gives 10, and a string without a dot comes
    ''' back whole. The parameter is ByVal, so CutToDot's ByRef trimming changes only the local
    ''' copy.
    ''' </summary>
    Public Shared Function VersionMajor(ByVal InputVersion As String) As String
        Return CutToDot(InputVersion)
    End Function

    Public Shared Function TrimVersion(ByVal InputVersion As String) As String
        'Pull formated digit strings out of version
        Dim s1 As String = "0"
        Dim s2 As String = "0"
        Dim s3 As String = "0"
        Dim done As Boolean = InputVersion.Length > 0
        If done Then
            s1 = Val(CutToDot(InputVersion)).ToString
            done = InputVersion.Length > 0
        End If
        If done Then
            s2 = Val(CutToDot(InputVersion)).ToString
            done = InputVersion.Length > 0
        End If
        If done Then
            s3 = Val(CutToDot(InputVersion)).ToString
        End If
        Return s1 & "." & s2 & "." & s3
    End Function

    Public Shared Function VersionCompare(ByVal VersionThis As String, ByVal VersionTarget As String) As Integer
        'Compares two versions (returns -1 if Version This comes before Version Target)
        Dim Result As Integer = 0
        Dim done As Boolean = True
        Dim v1 As Integer
        Dim v2 As Integer
        v1 = CType(Val(CutToDot(VersionThis)), Integer)
        v2 = CType(Val(CutToDot(VersionTarget)), Integer)

        Result = v1 - v2
        done = (Result = 0)

        If done Then
            v1 = CType(Val(CutToDot(VersionThis)), Integer)
            v2 = CType(Val(CutToDot(VersionTarget)), Integer)
            Result = v1 - v2
            done = (Result = 0)
        End If

        If done Then
            v1 = CType(Val(CutToDot(VersionThis)), Integer)
            v2 = CType(Val(CutToDot(VersionTarget)), Integer)
            Result = v1 - v2
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Returns the part before the first dot and removes that part and the dot from the ByRef
    ''' argument: 1.2.3 returns 1 and leaves 2.3. Without a dot, the whole string is returned and
    ''' the argument becomes empty. Once the input is used up, further calls return empty strings.
    ''' </summary>
    Private Shared Function CutToDot(ByRef InputString As String) As String
        'Pulls a section delminated by a period from a string and 'cuts' it from the string
        Dim Result As String = InputString
        Dim Period As Integer


        Period = InputString.IndexOf(".")
        If Period > -1 Then
            Result = InputString.Substring(0, Period)
            InputString = InputString.Substring(Period + 1)
        Else
            InputString = ""
        End If

        Return Result
    End Function

#End Region

#Region "Numeric Input Conversion"
    ''' <summary>
    ''' Builds a number format from the current culture's first group size, group separator, decimal
    ''' separator and decimal digit count. With group size 3, a comma, a dot and 2 digits it gives
    ''' ###,##0.00: three #, the separator, two more #, a 0, the decimal point and two zeros. Only
    ''' NumberGroupSizes(0) is read.
    ''' </summary>
    Public Shared Function InternalNumeric() As String
        Dim formatStr As String = ""
        Dim nfi As System.Globalization.NumberFormatInfo = System.Globalization.NumberFormatInfo.CurrentInfo
        Dim GroupSize As Integer = nfi.NumberGroupSizes(0)
        Dim i As Integer
        For i = 1 To GroupSize
            formatStr = formatStr & "#"
        Next
        formatStr = formatStr & nfi.NumberGroupSeparator
        For i = 2 To GroupSize
            formatStr = formatStr & "#"
        Next
        formatStr = formatStr & "0"
        formatStr = formatStr & nfi.NumberDecimalSeparator

        For i = 1 To nfi.NumberDecimalDigits
            formatStr = formatStr & "0"
        Next
        nfi = Nothing
        InternalNumeric = formatStr
    End Function

#End Region

#Region "Aggregation Functions"

    ''' <summary>
    ''' Lower-cases with the invariant culture, so MIN, Min and min all match. Each short or long
    ''' name then maps to one display name, such as avg to Average and distinctcount to Count
    ''' Distinct. Any other name returns an empty string, and Nothing throws.
    ''' </summary>
    Public Shared Function DecodeAggregation(ByVal AggregateFunction As String) As String
        Select Case AggregateFunction.ToLower(CultureInfo.InvariantCulture)
            Case "min", "minimum"
                Return "Minimum"
            Case "max", "maximum"
                Return "Maximum"
            Case "avg", "average"
                Return "Average"
            Case "count"
                Return "Count"
            Case "sum"
                Return "Sum"
            Case "stdev"
                Return "Standard Deviation"
            Case "distinctcount"
                Return "Count Distinct"
            Case Else
                Return String.Empty
        End Select
    End Function

#End Region

#Region "OleDB Types"
    ''' <summary>
    ''' Dim DataTypes(21) sets the upper bound and so gives 22 slots, each filled below; adding a
    ''' type means raising the bound. A new array is built on every call, so callers may change it
    ''' freely.
    ''' </summary>
    Public Shared Function OleDBTypes() As OleDbType()
        Dim DataTypes(21) As OleDbType
        DataTypes(0) = OleDbType.BigInt
        DataTypes(1) = OleDbType.Boolean
        DataTypes(2) = OleDbType.BSTR
        DataTypes(3) = OleDbType.Char
        DataTypes(4) = OleDbType.Currency
        DataTypes(5) = OleDbType.Date
        DataTypes(6) = OleDbType.DBTime
        DataTypes(7) = OleDbType.DBTimeStamp
        DataTypes(8) = OleDbType.Decimal
        DataTypes(9) = OleDbType.Double
        DataTypes(10) = OleDbType.Guid
        DataTypes(11) = OleDbType.Integer
        DataTypes(12) = OleDbType.LongVarChar
        DataTypes(13) = OleDbType.LongVarWChar
        DataTypes(14) = OleDbType.Numeric
        DataTypes(15) = OleDbType.Single
        DataTypes(16) = OleDbType.SmallInt
        DataTypes(17) = OleDbType.TinyInt
        DataTypes(18) = OleDbType.VarChar
        DataTypes(19) = OleDbType.VarNumeric
        DataTypes(20) = OleDbType.VarWChar
        DataTypes(21) = OleDbType.WChar
        Return DataTypes
    End Function

    ''' <summary>
    ''' Maps integer type codes to OleDbType, and several codes share a target: 10, 12 and 13 all
    ''' give Date, and 750 and 751 both give LongVarChar. A code without a Case falls off the end of
    ''' the function, which returns the default OleDbType value 0 rather than throwing.
    ''' </summary>
    Public Shared Function ConvertToOleDBType(ByVal DataType As Integer) As OleDbType
        Select Case DataType
            Case 600
                Return OleDbType.Binary
            Case 751
                Return OleDbType.LongVarChar
            Case 750
                Return OleDbType.LongVarChar
            Case 14
                Return OleDbType.Date
            Case 246
                Return OleDbType.Decimal
            Case 749
                Return OleDbType.VarChar
            Case 501
                Return OleDbType.UnsignedSmallInt
            Case 502
                Return OleDbType.UnsignedInt
            Case 509
                Return OleDbType.UnsignedSmallInt
            Case 503
                Return OleDbType.UnsignedInt
            Case 508
                Return OleDbType.UnsignedBigInt
            Case 601
                Return OleDbType.VarBinary
            Case 15
                Return OleDbType.VarChar
            Case 8
                Return OleDbType.BigInt
            Case 1
                Return OleDbType.SmallInt
            Case 10, 12, 13
                Return OleDbType.Date
            Case 0
                Return OleDbType.Decimal
            Case 5
                Return OleDbType.Double
            Case 4
                Return OleDbType.Numeric
            Case 3
                Return OleDbType.Integer
            Case 9
                Return OleDbType.SmallInt
            Case 253, 752
                Return OleDbType.VarChar
            Case 11
                Return OleDbType.DBTime
            Case 7
                Return OleDbType.DBTimeStamp
            Case 2
                Return OleDbType.SmallInt
            Case 16
                Return OleDbType.Boolean
            Case 254
                Return OleDbType.Char
        End Select
    End Function

    ''' <summary>
    ''' Same pattern for the codes listed. Codes 5 and 16 map to IUnknown rather than to a scalar
    ''' type, and an unlisted code returns OleDbType 0 because the function ends without a Return.
    ''' </summary>
    Public Shared Function ConvertOracleToOleDBType(ByVal DataType As Integer) As OleDbType
        'These numbers are for ODP.NET or OracleClient.
        Select Case DataType
            Case 1
                Return OleDbType.VarBinary
            Case 2
                Return OleDbType.VarBinary
            Case 23
                Return OleDbType.Binary
            Case 3
                Return OleDbType.Char
            Case 4
                Return OleDbType.LongVarChar
            Case 5
                Return OleDbType.IUnknown
            Case 6
                Return OleDbType.DBTimeStamp
            Case 30
                Return OleDbType.Double
            Case 29
                Return OleDbType.Double
            Case 27
                Return OleDbType.SmallInt
            Case 28
                Return OleDbType.Integer
            Case 7
                Return OleDbType.DBTime
            Case 8
                Return OleDbType.Integer
            Case 9
                Return OleDbType.LongVarBinary
            Case 10
                Return OleDbType.LongVarChar
            Case 11
                Return OleDbType.WChar
            Case 12
                Return OleDbType.LongVarChar
            Case 13
                Return OleDbType.Numeric
            Case 14
                Return OleDbType.VarWChar
            Case 15
                Return OleDbType.VarBinary
            Case 16
                Return OleDbType.IUnknown
            Case 26
                Return OleDbType.Binary
            Case 18
                Return OleDbType.DBTimeStamp
            Case 20
                Return OleDbType.DBTimeStamp
            Case 24
                Return OleDbType.UnsignedSmallInt
            Case 25
                Return OleDbType.UnsignedInt
            Case 22
                Return OleDbType.VarChar
        End Select
    End Function

    ''' <summary>
    ''' Matches the PostgreSQL type name in lower case. Geometric, network, array, xml and refcursor
    ''' names map to IUnknown. A name not listed, such as int or varchar(20) with a length, returns
    ''' OleDbType 0, and Nothing throws on ToLower.
    ''' </summary>
    Public Shared Function ConvertPostgreSQLToOleDBType(ByVal sDataType As String) As OleDbType
        ' look at all PSQL data types
        Select Case sDataType.ToLower(CultureInfo.InvariantCulture)
            Case "array"
                Return OleDbType.IUnknown
            Case "int8"
                Return OleDbType.BigInt
            Case "bit"
                Return OleDbType.Boolean
            Case "bool"
                Return OleDbType.Boolean
            Case "box"
                Return OleDbType.IUnknown
            Case "bytea"
                Return OleDbType.Binary
            Case "char"
                Return OleDbType.Char
            Case "bpchar"
                Return OleDbType.VarChar
            Case "circle"
                Return OleDbType.IUnknown
            Case "date"
                Return OleDbType.Date
            Case "float8"
                Return OleDbType.Double
            Case "inet"
                Return OleDbType.IUnknown
            Case "int4"
                Return OleDbType.Integer
            Case "interval"
                Return OleDbType.DBTimeStamp
            Case "line"
                Return OleDbType.IUnknown
            Case "lseg"
                Return OleDbType.IUnknown
            Case "money"
                Return OleDbType.Currency
            Case "numeric"
                Return OleDbType.Numeric
            Case "oidvector"
                Return OleDbType.IUnknown
            Case "path"
                Return OleDbType.IUnknown
            Case "point"
                Return OleDbType.IUnknown
            Case "polygon"
                Return OleDbType.IUnknown
            Case "float4"
                Return OleDbType.Single
            Case "refcursor"
                Return OleDbType.IUnknown
            Case "int2"
                Return OleDbType.SmallInt
            Case "text"
                Return OleDbType.VarChar
            Case "time"
                Return OleDbType.DBTime
            Case "timestamp"
                Return OleDbType.DBTimeStamp
            Case "timestamptz"
                Return OleDbType.DBTimeStamp
            Case "timetz"
                Return OleDbType.DBTime
            Case "uuid"
                Return OleDbType.Guid
            Case "varchar"
                Return OleDbType.VarChar 'change if VarBinary
            Case "xml"
                Return OleDbType.IUnknown
        End Select
    End Function


#End Region

#Region "MySqlTypes"

    ''' <summary>
    ''' Every SqlDbType member has a Case, so result keeps its initial 0 only for a value outside
    ''' the enum. DateTimeOffset, Image, Structured, Udt and Xml all map to IUnknown.
    ''' </summary>
    Public Shared Function ConvertSQLDbTypeToOleDbType(ByVal dataType As System.Data.SqlDbType) As System.Data.OleDb.OleDbType

        Dim result As System.Data.OleDb.OleDbType

        Select Case dataType
            Case SqlDbType.BigInt
                result = System.Data.OleDb.OleDbType.BigInt
            Case SqlDbType.Binary
                result = System.Data.OleDb.OleDbType.Binary
            Case SqlDbType.Bit
                result = System.Data.OleDb.OleDbType.Boolean
            Case SqlDbType.Char
                result = System.Data.OleDb.OleDbType.Char
            Case SqlDbType.Date
                result = System.Data.OleDb.OleDbType.Date
            Case SqlDbType.DateTime
                result = System.Data.OleDb.OleDbType.DBTimeStamp
            Case SqlDbType.DateTime2
                result = System.Data.OleDb.OleDbType.DBTimeStamp
            Case SqlDbType.DateTimeOffset
                result = System.Data.OleDb.OleDbType.IUnknown
            Case SqlDbType.Decimal
                result = System.Data.OleDb.OleDbType.Decimal
            Case SqlDbType.Float
                result = System.Data.OleDb.OleDbType.Single
            Case SqlDbType.Image
                result = System.Data.OleDb.OleDbType.IUnknown
            Case SqlDbType.Int
                result = System.Data.OleDb.OleDbType.Integer
            Case SqlDbType.Money
                result = System.Data.OleDb.OleDbType.Currency
            Case SqlDbType.NChar
                result = System.Data.OleDb.OleDbType.WChar
            Case SqlDbType.NText
                result = System.Data.OleDb.OleDbType.LongVarWChar
            Case SqlDbType.NVarChar
                result = System.Data.OleDb.OleDbType.VarWChar
            Case SqlDbType.Real
                result = System.Data.OleDb.OleDbType.Double
            Case SqlDbType.SmallDateTime
                result = System.Data.OleDb.OleDbType.Date
            Case SqlDbType.SmallInt
                result = System.Data.OleDb.OleDbType.SmallInt
            Case SqlDbType.SmallMoney
                result = System.Data.OleDb.OleDbType.Currency
            Case SqlDbType.Structured
                result = System.Data.OleDb.OleDbType.IUnknown
            Case SqlDbType.Text
                result = System.Data.OleDb.OleDbType.LongVarChar
            Case SqlDbType.Time
                result = System.Data.OleDb.OleDbType.DBTime
            Case SqlDbType.Timestamp
                result = System.Data.OleDb.OleDbType.DBTimeStamp
            Case SqlDbType.TinyInt
                result = System.Data.OleDb.OleDbType.TinyInt
            Case SqlDbType.Udt
                result = System.Data.OleDb.OleDbType.IUnknown
            Case SqlDbType.UniqueIdentifier
                result = System.Data.OleDb.OleDbType.Guid
            Case SqlDbType.VarBinary
                result = System.Data.OleDb.OleDbType.VarBinary
            Case SqlDbType.VarChar
                result = System.Data.OleDb.OleDbType.VarChar
            Case SqlDbType.Variant
                result = System.Data.OleDb.OleDbType.Variant
            Case SqlDbType.Xml
                result = System.Data.OleDb.OleDbType.IUnknown
        End Select

        Return result

    End Function

    ''' <summary>
    ''' Only five OleDb types are mapped; any other input returns the MySqlDbType value 0 that
    ''' result starts with. TinyInt maps to Int16.
    ''' </summary>
    Public Shared Function ConvertOleDbTypeToMySQLDbType(ByVal dataType As System.Data.OleDb.OleDbType) As MySql.Data.MySqlClient.MySqlDbType
        Dim result As MySql.Data.MySqlClient.MySqlDbType

        Select Case dataType
            Case OleDbType.VarChar
                result = MySql.Data.MySqlClient.MySqlDbType.VarChar
            Case OleDbType.Integer
                result = MySql.Data.MySqlClient.MySqlDbType.Int32
            Case OleDbType.Date
                result = MySql.Data.MySqlClient.MySqlDbType.DateTime
            Case OleDbType.TinyInt
                result = MySql.Data.MySqlClient.MySqlDbType.Int16
            Case OleDbType.LongVarChar
                result = MySql.Data.MySqlClient.MySqlDbType.Text
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Maps the common scalar OleDb types. Unlisted ones, such as Boolean, Guid or Decimal, return
    ''' OracleType 0 from the initial value of result. Date, DBDate and DBTimeStamp all become
    ''' DateTime.
    ''' </summary>
    Public Shared Function ConvertOleDbTypeToOracleType(ByVal dataType As System.Data.OleDb.OleDbType) As System.Data.OracleClient.OracleType
        Dim result As OracleType

        Select Case dataType
            Case OleDbType.VarChar
                result = OracleType.VarChar
            Case OleDbType.Integer
                result = OracleType.Int32
            Case OleDbType.Date
                result = OracleType.DateTime
            Case OleDbType.TinyInt
                result = OracleType.Int16
            Case OleDbType.LongVarChar
                result = OracleType.Clob
            Case OleDbType.LongVarWChar
                result = OracleType.NVarChar
            Case OleDbType.Binary
                result = OracleType.Byte
            Case OleDbType.Char
                result = OracleType.Char
            Case OleDbType.DBTimeStamp
                result = OracleType.DateTime
            Case OleDbType.Double
                result = OracleType.Double
            Case OleDbType.SmallInt
                result = OracleType.Int16
            Case OleDbType.Numeric
                result = OracleType.Number
            Case OleDbType.UnsignedSmallInt
                result = OracleType.UInt16
            Case OleDbType.UnsignedInt
                result = OracleType.UInt32
            Case OleDbType.BigInt
                result = OracleType.Int32
            Case OleDbType.DBDate
                result = OracleType.DateTime
        End Select

        Return result

    End Function

    ''' <summary>
    ''' Same five inputs as the MySQL mapping; any other OleDbType returns NpgsqlDbType 0.
    ''' </summary>
    Public Shared Function ConvertOleDbTypeToNpgsqlType(ByVal dataType As System.Data.OleDb.OleDbType) As NpgsqlTypes.NpgsqlDbType
        Dim result As NpgsqlTypes.NpgsqlDbType

        Select Case dataType
            Case OleDbType.VarChar
                result = NpgsqlTypes.NpgsqlDbType.Varchar
            Case OleDbType.Integer
                result = NpgsqlTypes.NpgsqlDbType.Integer
            Case OleDbType.Date
                result = NpgsqlTypes.NpgsqlDbType.Date
            Case OleDbType.TinyInt
                result = NpgsqlTypes.NpgsqlDbType.Smallint
            Case OleDbType.LongVarChar
                result = NpgsqlTypes.NpgsqlDbType.Text
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Every OleDbType member has a Case, so result keeps its initial 0 only for a value outside
    ''' the enum. BSTR, Empty, Error, IDispatch, IUnknown and PropVariant become Udt, and the three
    ''' long types become NVarChar. This is not the inverse of ConvertSQLDbTypeToOleDbType: NVarChar
    ''' goes to VarWChar there, and VarWChar comes back here as VarChar.
    ''' </summary>
    Public Shared Function ConvertOleDbTypeToSQLDbType(ByVal dataType As System.Data.OleDb.OleDbType) As System.Data.SqlDbType
        Dim result As System.Data.SqlDbType

        Select Case dataType
            Case OleDbType.BigInt
                result = SqlDbType.BigInt
            Case OleDbType.Binary
                result = SqlDbType.Binary
            Case OleDbType.Boolean
                result = SqlDbType.Bit
            Case OleDbType.BSTR
                result = SqlDbType.Udt
            Case OleDbType.Char
                result = SqlDbType.Char
            Case OleDbType.Currency
                result = SqlDbType.Money
            Case OleDbType.Date
                result = SqlDbType.DateTime
            Case OleDbType.DBDate
                result = SqlDbType.DateTime
            Case OleDbType.DBTime
                result = SqlDbType.Time
            Case OleDbType.DBTimeStamp
                result = SqlDbType.DateTime
            Case OleDbType.Decimal
                result = SqlDbType.Decimal
            Case OleDbType.Double
                result = SqlDbType.Real
            Case OleDbType.Empty
                result = SqlDbType.Udt
            Case OleDbType.Error
                result = SqlDbType.Udt
            Case OleDbType.Filetime
                result = SqlDbType.DateTime
            Case OleDbType.Guid
                result = SqlDbType.UniqueIdentifier
            Case OleDbType.IDispatch
                result = SqlDbType.Udt
            Case OleDbType.Integer
                result = SqlDbType.Int
            Case OleDbType.IUnknown
                result = SqlDbType.Udt
            Case OleDbType.LongVarBinary
                result = SqlDbType.NVarChar
            Case OleDbType.LongVarChar
                result = SqlDbType.NVarChar
            Case OleDbType.LongVarWChar
                result = SqlDbType.NVarChar
            Case OleDbType.Numeric
                result = SqlDbType.Real
            Case OleDbType.PropVariant
                result = SqlDbType.Udt
            Case OleDbType.Single
                result = SqlDbType.Real
            Case OleDbType.SmallInt
                result = SqlDbType.SmallInt
            Case OleDbType.TinyInt
                result = SqlDbType.TinyInt
            Case OleDbType.UnsignedBigInt
                result = SqlDbType.BigInt
            Case OleDbType.UnsignedInt
                result = SqlDbType.Int
            Case OleDbType.UnsignedSmallInt
                result = SqlDbType.SmallInt
            Case OleDbType.UnsignedTinyInt
                result = SqlDbType.TinyInt
            Case OleDbType.VarBinary
                result = SqlDbType.VarBinary
            Case OleDbType.VarChar
                result = SqlDbType.VarChar
            Case OleDbType.Variant
                result = SqlDbType.Variant
            Case OleDbType.VarNumeric
                result = SqlDbType.VarChar
            Case OleDbType.VarWChar
                result = SqlDbType.VarChar
            Case OleDbType.WChar
                result = SqlDbType.VarChar
        End Select

        Return result
    End Function

#End Region

#Region "DataTypeConversion"

    ''' <summary>
    ''' Turns a type's member name into its integer value for Cache (OdbcType), MySQL (MySqlDbType)
    ''' and PI (OleDbType). Other database types, and an empty name, give 0. Enum.Parse is
    ''' case-sensitive here and throws ArgumentException for an unknown name. It also accepts a
    ''' numeric string, so 5 parses to 5.
    ''' </summary>
    Public Shared Function GetNativeDataType(ByVal DBType As ahUtility.DatabaseType, ByVal NativeDataType As String) As Integer
        Dim nType As Integer = 0

        If NativeDataType = "" Then
            nType = 0
        Else
            Select Case DBType
                Case DatabaseType.DB_TYPE_CACHE
                    nType = CInt([Enum].Parse(GetType(System.Data.Odbc.OdbcType), NativeDataType))
                Case DatabaseType.DB_TYPE_MYSQL
                    nType = CInt([Enum].Parse(GetType(MySql.Data.MySqlClient.MySqlDbType), NativeDataType))
                Case DatabaseType.DB_TYPE_PI
                    nType = CInt([Enum].Parse(GetType(System.Data.OleDb.OleDbType), NativeDataType))
            End Select
        End If

        Return nType
    End Function

    ''' <summary>
    ''' Case-insensitive match on four generic names; NUMERIC and NUMBER both give Numeric. Every
    ''' other name reaches the empty Case Else and falls off the end, returning OleDbType 0.
    ''' </summary>
    Public Shared Function ConvertToOleDBType(ByVal DataType As String) As OleDbType
        Select Case DataType.ToUpper(CultureInfo.InvariantCulture)
            Case "TEXT"
                Return (OleDbType.VarChar)
            Case "NUMERIC"
                Return (OleDbType.Numeric)
            Case "NUMBER"
                Return (OleDbType.Numeric)
            Case "DATE"
                Return (OleDbType.Date)
            Case Else

        End Select
    End Function

#Region "convert ODBC to OleDB"
    ' ODBC vs ADO 2.1
    Public Shared Function ConvertODBCToOleDBType(ByVal DataType As Integer) As OleDbType
        'Convert ODBC Type to OleDB Type

        Select Case DataType

            ' ODBCType                    Equivalent ADO Type
            Case OdbcType.BigInt 'SQL_BIGINT   adBigInt
                ' Each Case compares the Integer argument with OdbcType members, so callers pass
                ' CInt of an OdbcType. Unicode and non-Unicode kinds fold together: NChar goes
                ' into Char, and NText, NVarChar and Text go into VarChar. A member without a Case
                ' returns OleDbType 0.
                Return OleDbType.BigInt

            Case OdbcType.Binary 'SQL_BINARY   adBinary
                Return OleDbType.Binary

            Case OdbcType.Bit 'SQL_BIT   adBoolean
                Return OleDbType.Boolean

            Case OdbcType.Char, OdbcType.NChar 'SQL_CHAR   adChar
                Return OleDbType.Char

            ' DateTime, SmallDateTime and Date all map to Date, while Time and Timestamp keep
            ' separate targets below.
            Case OdbcType.DateTime, OdbcType.SmallDateTime, OdbcType.Date 'SQL_DATE   adDate
                Return OleDbType.Date

            Case OdbcType.Decimal 'SQL_DECIMAL   adDecimal
                Return OleDbType.Decimal

            Case OdbcType.Double 'SQL_DOUBLE   

                Return OleDbType.Double

            Case OdbcType.Int 'SQL_INTEGER   
                Return OleDbType.Integer

            Case OdbcType.Numeric, OdbcType.Real 'SQL_NUMERIC   

                Return OleDbType.Numeric

            Case OdbcType.SmallInt 'SQL_SMALLINT   
                Return OleDbType.SmallInt

            Case OdbcType.NText, OdbcType.NVarChar, OdbcType.Text, OdbcType.VarChar 'SQL_VARCHAR   adLongVarChar
                Return OleDbType.VarChar

            Case OdbcType.Time 'SQL_TIME   adDBTime
                Return OleDbType.DBTime

            Case OdbcType.Timestamp 'SQL_TIMESTAMP   
                Return OleDbType.DBTimeStamp

            Case OdbcType.TinyInt 'SQL_TINYINT   
                Return OleDbType.TinyInt

            Case OdbcType.UniqueIdentifier 'SQL_GUID   adGUID
                Return OleDbType.Guid

            Case OdbcType.VarBinary 'SQL_VARBINARY   adVarBinary
                Return OleDbType.VarBinary

        End Select


    End Function
#End Region

    ''' <summary>
    ''' Unlike the Select Cases above, this one has a Case Else, so any DbType not listed, such as
    ''' Guid or Xml, becomes VarChar instead of 0. A round trip through ConvertOleDbToDbType does
    ''' not always return the input: Byte goes to UnsignedTinyInt, which comes back as UInt16.
    ''' </summary>
    Public Shared Function ConvertDbTypeToOleDbType(ByVal DbTypeValue As DbType) As OleDbType
        Select Case DbTypeValue
            Case DbType.Int16
                Return OleDbType.SmallInt
            Case DbType.Int32
                Return OleDbType.Integer
            Case DbType.Int64
                Return OleDbType.BigInt
            Case DbType.Binary
                Return OleDbType.Binary
            Case DbType.Byte
                Return OleDbType.UnsignedTinyInt
            Case DbType.AnsiString
                Return OleDbType.VarChar
            Case DbType.AnsiStringFixedLength
                Return OleDbType.Char
            Case DbType.String
                Return OleDbType.VarWChar
            Case DbType.Boolean
                Return OleDbType.Boolean
            Case DbType.Currency
                Return OleDbType.Currency
            Case DbType.Date
                Return OleDbType.Date
            Case DbType.DateTime
                Return OleDbType.DBDate
            Case DbType.Decimal
                Return OleDbType.Decimal
            Case DbType.Double
                Return OleDbType.Double
            Case DbType.Time
                Return OleDbType.Filetime
            Case DbType.Single
                Return OleDbType.Single
            Case DbType.UInt16
                Return OleDbType.UnsignedSmallInt
            Case DbType.UInt32
                Return OleDbType.UnsignedInt
            Case DbType.UInt64
                Return OleDbType.UnsignedBigInt
            Case DbType.Object
                Return OleDbType.Variant
            Case Else
                Return OleDbType.VarChar
        End Select
    End Function

    ''' <summary>
    ''' Case Else gives AnsiString, so OleDb types without a Case here, such as Guid or DBDate, come
    ''' back as AnsiString. Char and WChar both give String.
    ''' </summary>
    Public Shared Function ConvertOleDbToDbType(ByVal oleType As OleDbType) As DbType
        Select Case oleType
            Case OleDbType.BigInt
                Return DbType.Int64
            Case OleDbType.Binary
                Return DbType.Binary
            Case OleDbType.BSTR
                Return DbType.String
            Case OleDbType.Boolean
                Return DbType.Boolean
            Case OleDbType.Char
                Return DbType.String
            Case OleDbType.Currency
                Return DbType.Currency
            Case OleDbType.Date
                Return DbType.Date
            Case OleDbType.DBTime
                Return DbType.DateTime
            Case OleDbType.DBTimeStamp
                Return DbType.DateTime
            Case OleDbType.Decimal
                Return DbType.Decimal
            Case OleDbType.Double
                Return DbType.Double
            Case OleDbType.Filetime
                Return DbType.Time
            Case OleDbType.Integer
                Return DbType.Int32
            Case OleDbType.LongVarBinary
                Return DbType.Binary
            Case OleDbType.LongVarChar
                Return DbType.AnsiString
            Case OleDbType.LongVarWChar
                Return DbType.String
            Case OleDbType.Numeric
                Return DbType.Decimal
            Case OleDbType.Single
                Return DbType.Single
            Case OleDbType.SmallInt
                Return DbType.Int16
            Case OleDbType.TinyInt
                Return DbType.Int16
            Case OleDbType.UnsignedBigInt
                Return DbType.UInt64
            Case OleDbType.UnsignedInt
                Return DbType.UInt32
            Case OleDbType.UnsignedSmallInt
                Return DbType.UInt16
            Case OleDbType.UnsignedTinyInt
                Return DbType.UInt16
            Case OleDbType.VarBinary
                Return DbType.Binary
            Case OleDbType.VarChar
                Return DbType.AnsiString
            Case OleDbType.Variant
                Return DbType.Object
            Case OleDbType.VarNumeric
                Return DbType.Decimal
            Case OleDbType.VarWChar
                Return DbType.String
            Case OleDbType.WChar
                Return DbType.String
            Case Else
                Return DbType.AnsiString
        End Select
    End Function
#End Region

#Region "Data Type Enumeration"

    ''' <summary>
    ''' None through Time are single bits, and All is their sum, 1+2+4+8+16+32+64 = 127. The list,
    ''' Boolean, DateTimeString and Binary bits start at 1024, outside All, so value And All drops
    ''' them. A test such as (value And Numeric) &lt;&gt; 0 works for combined values, where a
    ''' Select Case on the whole value does not.
    ''' </summary>
    <Flags()> _
    Public Enum DataCategory
        None = 0
        Numeric = 1
        Text = 2
        DateTime = 4
        Bit = 8
        GUID = 16
        LongText = 32
        Time = 64
        All = 127
        NumericList = 1024
        TextList = 2048
        [Boolean] = 4096
        DateTimeString = 8192
        Binary = 16384
    End Enum

    ''' <summary>
    ''' Maps integer type codes, in groups, to one category each. TranslateDisplayDataType passes
    ''' CInt of an OleDbType here, and the column format and alignment helpers pass their DataType
    ''' as is. Codes not listed give None. The result is None or a single basic bit, never a
    ''' combination or one of the bits above All.
    ''' </summary>
    Public Shared Function GetDataCategory(ByVal DataType As Integer) As DataCategory
        Select Case DataType

            Case 11
                Return DataCategory.Bit
            Case 7, 64, 133, 135
                Return DataCategory.DateTime
            Case 134
                Return DataCategory.Time
            Case 8, 129, 130, 200, 202
                Return DataCategory.Text
            Case 2, 3, 4, 5, 6, 14, 16, 17, 18, 19, 20, 21, 131, 139
                Return DataCategory.Numeric
            Case 72
                Return DataCategory.GUID
            Case 201, 203 'Text or BLOB
                Return DataCategory.LongText
            Case Else
                Return DataCategory.None
        End Select
    End Function

    ''' <summary>
    ''' Compares the text with OleDbType member names via ToString, exactly and case-sensitively:
    ''' VarChar gives Text but varchar gives None. Unlike the Integer overload, every time type
    ''' lands in DateTime here, so this overload never returns Time. Binary types fall to None.
    ''' </summary>
    Public Shared Function GetDataCategory(ByVal DataType As String) As DataCategory
        Select Case DataType
            Case OleDbType.Boolean.ToString
                Return DataCategory.Bit
            Case OleDbType.Date.ToString
                Return DataCategory.DateTime
            Case OleDbType.DBDate.ToString
                Return DataCategory.DateTime
            Case OleDbType.DBTime.ToString
                Return DataCategory.DateTime
            Case OleDbType.DBTimeStamp.ToString
                Return DataCategory.DateTime
            Case OleDbType.Filetime.ToString
                Return DataCategory.DateTime
            Case OleDbType.BSTR.ToString
                Return DataCategory.Text
            Case OleDbType.Char.ToString
                Return DataCategory.Text
            Case OleDbType.VarChar.ToString
                Return DataCategory.Text
            Case OleDbType.VarWChar.ToString
                Return DataCategory.Text
            Case OleDbType.WChar.ToString
                Return DataCategory.Text
            Case OleDbType.BigInt.ToString
                Return DataCategory.Numeric
            Case OleDbType.Currency.ToString
                Return DataCategory.Numeric
            Case OleDbType.Decimal.ToString
                Return DataCategory.Numeric
            Case OleDbType.Double.ToString
                Return DataCategory.Numeric
            Case OleDbType.Integer.ToString
                Return DataCategory.Numeric
            Case OleDbType.Numeric.ToString
                Return DataCategory.Numeric
            Case OleDbType.Single.ToString
                Return DataCategory.Numeric
            Case OleDbType.SmallInt.ToString
                Return DataCategory.Numeric
            Case OleDbType.TinyInt.ToString
                Return DataCategory.Numeric
            Case OleDbType.UnsignedBigInt.ToString
                Return DataCategory.Numeric
            Case OleDbType.UnsignedInt.ToString
                Return DataCategory.Numeric
            Case OleDbType.UnsignedSmallInt.ToString
                Return DataCategory.Numeric
            Case OleDbType.UnsignedTinyInt.ToString
                Return DataCategory.Numeric
            Case OleDbType.VarNumeric.ToString
                Return DataCategory.Numeric
            Case OleDbType.Guid.ToString
                Return DataCategory.GUID
            Case OleDbType.LongVarChar.ToString 'Text or BLOB
                Return DataCategory.LongText
            Case OleDbType.LongVarWChar.ToString
                Return DataCategory.LongText
            Case Else
                Return DataCategory.None
        End Select
    End Function

#End Region

#Region "Encryption Support"

    ''' <summary>
    ''' Encrypts the UTF-16 bytes of the password with Triple DES, passing the same 24 bytes as both
    ''' key and IV. Those bytes are the UTF-16 form of the first 12 characters of the password
    ''' followed by a fixed suffix. The suffix guarantees the 12 characters exist even for an empty
    ''' password; a Nothing password makes GetBytes throw. Equal passwords give equal strings. With
    ''' the default padding, a password of 35 characters gives 96 Base64 characters and one of 36
    ''' gives 108, so cutting to 98 begins at 36. The result is wrapped in square brackets.
    ''' </summary>
    Public Shared Function sGetPasswordHash100(ByVal sPassword As String) As String

        Dim DataToEncrypt() As Byte
        Dim Encoder As New UnicodeEncoding
        Dim passw As New TripleDESCryptoServiceProvider
        Dim mStream As New IO.MemoryStream
        Dim dummy1() As Char
        Dim dummy2() As Char
        Dim dummy3() As Byte
        Dim cStream As CryptoStream
        Dim Shreded As String

        DataToEncrypt = Encoder.GetBytes(sPassword)
        dummy2 = (sPassword & "DraviRel is the Greatest!").ToCharArray
        dummy1 = dummy2
        dummy3 = Encoder.GetBytes(dummy1, 0, 12)

        Dim Encryptor As ICryptoTransform = passw.CreateEncryptor(dummy3, dummy3)
        cStream = New CryptoStream(mStream, Encryptor, CryptoStreamMode.Write)
        cStream.Write(DataToEncrypt, 0, DataToEncrypt.Length)
        cStream.FlushFinalBlock()

        Shreded = System.Convert.ToBase64String(mStream.ToArray)
        If Shreded.Length > 98 Then Shreded = Shreded.Substring(0, 98)

        Return "[" & Shreded & "]"
    End Function

    ''' <summary>
    ''' Same computation as sGetPasswordHash100, but cut to 18 Base64 characters, so the two results
    ''' are not interchangeable. A password of up to 3 characters fits one 8-byte block and gives 12
    ''' Base64 characters, kept whole. From 4 characters on, the ciphertext is at least 16 bytes, or
    ''' 24 Base64 characters, so it is cut and the result is 20 characters with the brackets.
    ''' </summary>
    Public Shared Function sGetPasswordHash(ByVal sPassword As String) As String

        Dim DataToEncrypt() As Byte
        Dim Encoder As New UnicodeEncoding
        Dim passw As New TripleDESCryptoServiceProvider
        Dim mStream As New IO.MemoryStream
        Dim dummy1() As Char
        Dim dummy2() As Char
        Dim dummy3() As Byte
        Dim cStream As CryptoStream
        Dim Shreded As String

        DataToEncrypt = Encoder.GetBytes(sPassword)
        dummy2 = (sPassword & "DraviRel is the Greatest!").ToCharArray
        dummy1 = dummy2
        dummy3 = Encoder.GetBytes(dummy1, 0, 12)

        Dim Encryptor As ICryptoTransform = passw.CreateEncryptor(dummy3, dummy3)
        cStream = New CryptoStream(mStream, Encryptor, CryptoStreamMode.Write)
        cStream.Write(DataToEncrypt, 0, DataToEncrypt.Length)
        cStream.FlushFinalBlock()

        Shreded = System.Convert.ToBase64String(mStream.ToArray)
        If Shreded.Length > 18 Then Shreded = Shreded.Substring(0, 18)

        Return "[" & Shreded & "]"
    End Function

#End Region

#Region "Array Copy"

    ''' <summary>
    ''' Returns the full four-part assembly version as major.minor.build.revision. CreateErrorHTML
    ''' shows it in the Version row.
    ''' </summary>
    Friend Shared Function GetVersion() As String

        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

    End Function

    Public Shared Sub CopyToString(ByRef alValues As ArrayList, ByRef Values() As String)
        Dim i As Integer
        Dim NGP As ngParamValue

        For i = 0 To alValues.Count - 1
            NGP = CType(alValues(i), ngParamValue)

            If NGP.ValueType = E_ValueType.EVT_DataColumn Then
                Dim colMember As AHDataSourceColumn = NGP.Column
                Values(i) = colMember.ColLabel
            ElseIf NGP.ValueType = E_ValueType.EVT_InputFilter Then
                Values(i) = "@Request." & NGP.Value & "~"
            ElseIf NGP.ValueType = E_ValueType.EVT_SessionParameter Then
                Values(i) = "@Session." & NGP.Value & "~"
            Else
                Values(i) = NGP.Value
            End If
        Next
    End Sub

    Public Shared Function CopyToString(ByRef alValues As ArrayList, ByRef sDelimiter As String) As String

        Dim alResult As New ArrayList
        Dim i As Integer
        Dim NGP As ngParamValue

        For i = 0 To alValues.Count - 1
            NGP = CType(alValues(i), ngParamValue)
            If Not (NGP.CascadeFilterColumnID.HasValue) Then
                If NGP.ValueType = E_ValueType.EVT_DataColumn Then
                    Dim colMember As AHDataSourceColumn = NGP.Column
                    alResult.Add(colMember.ColLabel)
                ElseIf NGP.ValueType = E_ValueType.EVT_InputFilter Then
                    alResult.Add("@Request." & NGP.Value & "~")
                ElseIf NGP.ValueType = E_ValueType.EVT_SessionParameter Then
                    alResult.Add("@Session." & NGP.Value & "~")
                Else
                    alResult.Add(NGP.Value)
                End If
            End If
        Next

        Dim Values() As String
        Values = CType(alResult.ToArray(GetType(System.String)), String())
        Return String.Join(sDelimiter, Values)

    End Function

#End Region

#Region "Get Valid Name (SQL case-sensitivity)"

    ''' <summary>
    ''' Informix and PostgreSQL names are lower-cased and Oracle and DB2 names upper-cased, using
    ''' the current culture. Other database types return the name as given.
    ''' </summary>
    Public Shared Function GetValidName(ByVal inName As String, ByVal DBType As DatabaseType) As String
        Dim result As String
        result = inName
        Select Case DBType
            Case DatabaseType.DB_TYPE_INFORMIX
                result = result.ToLower()
            Case DatabaseType.DB_TYPE_ORACLE
                result = result.ToUpper()
            Case DatabaseType.DB_TYPE_POSTGRESQL
                result = result.ToLower()
            Case DatabaseType.DB_TYPE_DB2
                result = result.ToUpper()
        End Select
        Return result
    End Function

#End Region

#Region "Date Conversions"

    ''' <summary>
    ''' Tries the current culture first and the invariant culture second, and writes the result as
    ''' yyyy-MM-dd with no time part. Text that neither culture can parse, including Nothing, is
    ''' returned unchanged instead of throwing.
    ''' </summary>
    Public Shared Function ConvertDateToISO(ByVal sInput As String) As String
        Try
            Return Date.Parse(sInput).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
        Catch
            Try
                Return Date.Parse(sInput, System.Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
            Catch
                Return sInput
            End Try
        End Try
    End Function

    ''' <summary>
    ''' IsDate and Date.Parse both read the text in the current culture. The output is yyyy-MM-dd,
    ''' followed by HH:mm:ss in 24-hour form unless ignoreTime is True. Text that is not a date
    ''' comes back unchanged.
    ''' </summary>
    Public Shared Function GetInvariantDate(ByVal sInput As String, ByVal ignoreTime As Boolean) As String
        If (IsDate(sInput)) Then
            Dim dtDate As Date = Date.Parse(sInput)
            Dim dateFormat As String = "yyyy-MM-dd"
            If (Not ignoreTime) Then dateFormat = dateFormat & " HH:mm:ss"

            'We shouldn't be putting the milliseconds on as it is not valid SQL syntax
            Return dtDate.ToString(dateFormat, System.Globalization.CultureInfo.InvariantCulture)
        Else
            Return sInput
        End If
    End Function

    ''' <summary>
    ''' Reads the number in the current culture and writes it in the invariant one. Under a culture
    ''' with a decimal comma, 1234,5 becomes 1234.5, and group separators disappear. Non-numeric
    ''' text is returned as is.
    ''' </summary>
    Public Shared Function GetInvariantNumber(ByVal sInput As String) As String
        If (IsNumeric(sInput)) Then
            Dim d As Double = Double.Parse(sInput)
            Return d.ToString(CultureInfo.InvariantCulture)
        Else
            Return sInput
        End If
    End Function

#End Region

#Region "Get Display Date"

    ''' <summary>
    ''' Works in the opposite direction from GetInvariantDate and GetInvariantNumber: it parses
    ''' invariant text and formats it for the current culture. Numeric 1234.5 shows as 1234,5 under
    ''' a culture with a decimal comma. Time gives the short time; DateTime gives the short date or
    ''' the full date and time. Empty text, Nothing (which VB treats as equal to an empty string),
    ''' other categories and parse failures return the input unchanged.
    ''' </summary>
    Public Shared Function GetLocalizedString(ByVal sInput As String, ByVal dc As DataCategory, ByVal IgnoreTime As Boolean) As String
        If sInput <> "" Then
            Try
                Select Case dc
                    Case DataCategory.DateTime
                        Dim dtDateTime As Date = Date.Parse(sInput, System.Globalization.CultureInfo.InvariantCulture)
                        If IgnoreTime Then Return dtDateTime.ToShortDateString Else Return dtDateTime.ToString
                    Case DataCategory.Time
                        Dim dtDateTime As Date = Date.Parse(sInput, System.Globalization.CultureInfo.InvariantCulture)
                        Return dtDateTime.ToShortTimeString
                    Case DataCategory.Numeric
                        Dim n As Double = Double.Parse(sInput, System.Globalization.CultureInfo.InvariantCulture)
                        Return n.ToString
                    Case Else
                        Return sInput
                End Select
            Catch
                Return sInput
            End Try
        Else
            Return sInput
        End If
    End Function

#End Region

#Region "Create Error Html"

    ''' <summary>
    ''' Builds a self-contained error page. The exception's message, source and stack trace are
    ''' HTML-encoded, while CompanyName and ProductName are inserted as given. The details table is
    ''' always in the page and is only hidden by CSS until the link's onClick shows it. The relative
    ''' stylesheet path resolves against the page's URL, so it looks for rdTemplate one folder up.
    ''' </summary>
    Public Shared Function CreateErrorHTML(ByVal ex As Exception, ByVal CompanyName As String, ByVal ProductName As String) As String
        Dim sb As New Text.StringBuilder
        sb.Append("<html>")
        sb.Append("<head>")
        sb.Append("<title>")
        sb.Append(ProductName)
        sb.Append("</title>")
        sb.Append("<link rel=""stylesheet"" type=""text/css"" href=""../rdTemplate/rdDebug.css"" />")
        sb.Append("</head>")
        sb.Append("<body><h1>")
        sb.Append(CompanyName)
        sb.Append(" ")
        sb.Append(ProductName)
        sb.Append(" Error</h1>")
        sb.Append("<p class=""ErrHeader"">There was an error while processing your request.</p>")
        sb.Append("<p class=""ErrMessage"">The error was:</p>")
        sb.Append("<p class=""ErrMessage"">")
        sb.Append(HttpUtility.HtmlEncode(ex.Message))
        sb.Append("</p>")
        sb.Append("<a class=""ErrMessage"" ID=""MoreDetail"" href=""javascript:void 0"" onClick=""document.getElementById('DetailedReport').style.display='block';document.getElementById('MoreDetail').style.display='none'"">Click here for more detailed information.</a>")
        sb.Append("<div id=""DetailedReport"" style=""display:none"">")
        sb.Append("<table id=""Table1"" cellspacing=""1"" cellpadding=""1"" width=""100%"" border=""1"">")
        sb.Append("<tr>")
        sb.Append("<td>Time:</td>")
        sb.Append("<td>" & Now.ToString & "</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>Product Edition:</td><td>")
        sb.Append(ProductName)
        sb.Append("</td></tr>")
        sb.Append("<tr>")
        sb.Append("<td>Version:</td>")
        ' The service pack suffix is added only when IsTargetSP finds T or SP in the Empty
        ' _Settings version. That file is then read once more for MCServicePackVersion.
        If ahUtility.IsTargetSP = True Then
            sb.Append("<td>" & GetVersion() & MCServicePackVersion() & "</td>")
        Else
            sb.Append("<td>" & GetVersion() & "</td>")
        End If

        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>Source:</td>")
        sb.Append("<td>" & HttpUtility.HtmlEncode(ex.Source) & "</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>Message:</td>")
        sb.Append("<td>" & HttpUtility.HtmlEncode(ex.Message) & "</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>Stack trace:</td>")
        sb.Append("<td>" & HttpUtility.HtmlEncode(ex.StackTrace) & "</td>")
        sb.Append("</tr>")
        sb.Append("</table>")
        sb.Append("</div>")
        sb.Append("</body>")
        sb.Append("</html>")
        Return sb.ToString
    End Function

#End Region

#Region "Show Help Files"

    ''' <summary>
    ''' Opens the help file through the shell on the machine running this code. It tries the ahHelp
    ''' folder one level above Path, then two levels above. A failure on the second try is
    ''' swallowed, so the caller gets no sign that nothing opened.
    ''' </summary>
    Public Shared Sub ShowHTMLHelp(ByVal Path As String, ByVal FileName As String)

        Try
            Process.Start(Path & SLASH & ".." & SLASH & "ahHelp" & SLASH & FileName)
        Catch
            Try
                Process.Start(Path & SLASH & ".." & SLASH & ".." & SLASH & "ahHelp" & SLASH & FileName)
            Catch
            End Try
        End Try
    End Sub

#End Region

#Region "Set Column Display Defaults"

    ''' <summary>
    ''' A few integer codes get their own format before the category lookup: 6 gives the currency
    ''' format, and the listed codes give the integer format, though GetDataCategory classes all of
    ''' them as Numeric. Other codes go by category to the number, date-time, time or long-text
    ''' format. Text, Bit, GUID and None give an empty string. The formats come from NewSettings,
    ''' which means the session's settings inside a web request.
    ''' </summary>
    Public Shared Function GetColumnDefaultDisplayFormat(ByVal DataType As Integer) As String
        Dim sInputFormat As String = String.Empty
        Dim ahSet As ahSettings = ahUtility.NewSettings
        Select Case (DataType)
            Case 6
                sInputFormat = ahSet.CurDF
            Case 3, 20, 4, 2, 16, 21, 19, 18, 17
                sInputFormat = ahSet.IntDF
            Case Else
                Select Case (GetDataCategory(DataType))
                    Case ahUtility.DataCategory.Numeric
                        sInputFormat = ahSet.NumDF
                    Case ahUtility.DataCategory.DateTime
                        sInputFormat = ahSet.DtTmDF
                    Case ahUtility.DataCategory.Time
                        sInputFormat = ahSet.TmDF
                    Case ahUtility.DataCategory.LongText
                        sInputFormat = ahSet.LTDF
                End Select
        End Select
        Return sInputFormat
    End Function

#End Region

#Region "Get Column Default Alignment"

    ''' <summary>
    ''' Right-aligns only the codes that GetDataCategory classes as Numeric; dates, times and every
    ''' other category are left-aligned.
    ''' </summary>
    Public Shared Function GetColumnDefaultAlignment(ByVal DataType As Integer) As String

        If DataCategory.Numeric = GetDataCategory(DataType) Then
            Return "Right"
        Else
            Return "Left"
        End If
    End Function

#End Region

#Region "Get Function Display String"

    'This shouldn't be a drop down... why not add a localizable drop down array in xml?
    'we could then use that to find the localized version
    Public Shared Function GetFunctionDisplayString(ByVal sFunction As String) As String
        Dim sDisplay As String = ""
        ' Matches the aggregate name exactly and case-sensitively against Sum, Average, STDEV and
        ' Count, and returns the localized resource text. Any other name, including Minimum and
        ' Maximum, returns an empty string. Of the names DecodeAggregation produces, only Sum,
        ' Average and Count match here.
        Dim lr As New ahResourceManager("GarlanixAdHoc")
        Select Case sFunction
            Case "Sum"
                sDisplay = lr.GetResourceObject("Sum")
            Case "Average"
                sDisplay = lr.GetResourceObject("Average")
            Case "STDEV"
                sDisplay = lr.GetResourceObject("StandardDeviation")
            Case "Count"
                sDisplay = lr.GetResourceObject("Count")
        End Select

        Return sDisplay
    End Function

#End Region

#Region "Function to test if a table is a metadata table"

    'see sql commands for meta data table
    Public Shared Function IsTable(ByRef Connection As DatabaseConnection, ByVal sTableName As String, Optional ByRef sErrorMsg As String = "") As Boolean

        ' Opens its own connection from the DatabaseConnection's string and type; if that fails,
        ' it sets the message and returns False. Existence is inferred rather than read: the
        ' ahSQLManager template, with @Replace1~ replaced by the name, is executed, and True means
        ' it ran without a DbException. Other exception types pass to the caller after Finally
        ' closes the connection.
        Dim ahConn As New ahConnection(Connection.ConnectionString, Connection.dbConnectionType)
        Try
            ahConn.Open()
        Catch ex As Exception
            sErrorMsg = "Unable to connect to metadata database defined in _Settings.cyrefen file."
            Return False
        End Try
        Try
            ' A name holding anything other than letters, digits, underscores and dots returns
            ' False before any SQL runs, so dbo.Objects is checked but Order Details counts as not
            ' a table. An empty or Nothing name skips this test and is substituted as empty text.
            If Not String.IsNullOrEmpty(sTableName) AndAlso Not Regex.IsMatch(sTableName, "^[\w\.]+$") Then
                Return False
            End If

            Dim sql As String
            Dim resMgr As New ahSQLManager(Connection.DatabaseType, Connection.dbConnectionType)
            sql = resMgr.GetResourceObject("ahUtility_IsTable")
            sql = sql.Replace("@Replace1~", sTableName)
            Dim result As Integer

            Dim ocmm As New ahCommand(sql, ahConn)
            result = ocmm.ExecuteNonQuery()

            Return True
        Catch oleex As Common.DbException
            Return False
        Finally
            ahConn.Close()
        End Try

    End Function

#End Region

#Region "Previewer Enhancements"

    ''' <summary>
    ''' On the first call, with debugLog Nothing, it creates the document and a root element stamped
    ''' with Message and GeneratedAt, and ignores eleParent. Later calls append a child holding only
    ''' Message, either to eleParent or, when that is Nothing, to the document's first child, which
    ''' is the root for documents built here. The new element is returned so callers can nest
    ''' entries under it, as GetSchemaTable does for each object.
    ''' </summary>
    Public Shared Function AddToDebugLog(ByVal sElementName As String, ByVal sMessage As String, ByRef debugLog As Xml.XmlDocument _
                                         , Optional ByVal eleParent As Xml.XmlElement = Nothing) As Xml.XmlElement

        Dim eleLog As Xml.XmlElement

        If IsNothing(debugLog) = True Then
            debugLog = New Xml.XmlDocument
            eleLog = debugLog.CreateElement(sElementName)
            eleLog.SetAttribute("Message", sMessage)
            eleLog.SetAttribute("GeneratedAt", Now.ToString)
            debugLog.AppendChild(eleLog)
        Else
            If IsNothing(eleParent) = True Then
                eleParent = CType(debugLog.FirstChild, Xml.XmlElement)
            End If
            eleLog = debugLog.CreateElement(sElementName)
            eleLog.SetAttribute("Message", sMessage)
            eleParent.AppendChild(eleLog)
        End If

        Return eleLog

    End Function

    ''' <summary>
    ''' Unpacks the connection's string, database type, connection type and timeout into the main
    ''' overload. The log arguments pass straight through ByRef, so a log document created there
    ''' also reaches this caller.
    ''' </summary>
    Public Shared Function GetSchemaTable(ByRef dbc As DatabaseConnection _
                            , ByVal WriteLog As Boolean _
                            , Optional ByRef eleMain As Xml.XmlElement = Nothing _
                            , Optional ByRef debugLog As Xml.XmlDocument = Nothing _
                            ) As DataTable

        Return GetSchemaTable(dbc.ConnectionString, dbc.DatabaseType, dbc.dbConnectionType, dbc.CommandTimeOut, WriteLog _
                              , eleMain, debugLog)

    End Function

    ''' <summary>
    ''' Opens a connection for the given type, lists tables and views into a DataTable through one
    ''' branch per connection or database type, and closes the connection. The branches return
    ''' different column sets. MySQL gives only TABLE_TYPE and TABLE_NAME; SQL Server builds
    ''' TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME and TABLE_TYPE; the other branches keep what the
    ''' provider returns. cn is typed Object, so calls such as Open and GetOleDbSchemaTable bind
    ''' late, at run time.
    ''' </summary>
    Public Shared Function GetSchemaTable(ByVal connStr As String _
                            , ByVal dbType As ahUtility.DatabaseType _
                            , ByVal connType As ahUtility.ConnectionType, ByVal cmdTimeout As Integer _
                            , ByVal WriteLog As Boolean _
                            , Optional ByRef eleMain As Xml.XmlElement = Nothing _
                            , Optional ByRef debugLog As Xml.XmlDocument = Nothing _
                            ) As DataTable

        Dim cn As Object

        ' Logging is optional: every call that writes to the log in this method is guarded by
        ' WriteLog, so with WriteLog False, debugLog and eleMain are never touched.
        If WriteLog = True Then
            ahUtility.AddToDebugLog("Debug", "Instantiating Database Connection...", debugLog, eleMain)
        End If

        ' Only the ByRef flag from the JDBC conversion is used here. It switches connType to ODBC
        ' for the PostgreSQL driver and to OleDb otherwise, and the steps below branch on that new
        ' type.
        If (connType = ahUtility.ConnectionType.CN_TYPE_JDBC) Then
            Dim bIsSQLServerOrPostgresODBC As Boolean = False
            ConvertJDBCConnectionStringToOleDb(connStr, bIsSQLServerOrPostgresODBC)
            If bIsSQLServerOrPostgresODBC Then
                connType = ahUtility.ConnectionType.CN_TYPE_ODBC
            Else
                connType = ahUtility.ConnectionType.CN_TYPE_OLEDB
            End If
        End If

        ' Informix is tested by database type before any connection type, so it always opens
        ' through ADODB. The SQL Server branch creates a SqlConnection but leaves it closed; its
        ' listing uses a separate connection further down.
        If dbType = ahUtility.DatabaseType.DB_TYPE_INFORMIX Then
            cn = New ADODB.Connection
            cn.Open(connStr)
        ElseIf connType = ahUtility.ConnectionType.CN_TYPE_MYSQL Then
            cn = New MySql.Data.MySqlClient.MySqlConnection(connStr)
            cn.Open()
        ElseIf connType = ahUtility.ConnectionType.CN_TYPE_ORACLE Then
            cn = New System.Data.OracleClient.OracleConnection(connStr)
            cn.Open()
        ElseIf connType = ahUtility.ConnectionType.CN_TYPE_POSTGRESQL Then
            cn = New Npgsql.NpgsqlConnection(connStr)
            cn.Open()
        ElseIf connType = ahUtility.ConnectionType.CN_TYPE_ODBC Then
            cn = New System.Data.Odbc.OdbcConnection(connStr)
            cn.Open()
        ElseIf connType = ahUtility.ConnectionType.CN_TYPE_SQLSERVER Then
            cn = New System.Data.SqlClient.SqlConnection(connStr)
        ElseIf connType = ahUtility.ConnectionType.CN_TYPE_SQLCE Then
            cn = New System.Data.SqlServerCe.SqlCeConnection(connStr)
            CType(cn, System.Data.SqlServerCe.SqlCeConnection).Open()
        Else
            cn = New System.Data.OleDb.OleDbConnection(connStr)
            cn.Open()
        End If

        If WriteLog = True Then
            ahUtility.AddToDebugLog("Debug", "Getting the list of Tables and Views...", debugLog, eleMain)
        End If

        Dim dtRelations As New DataTable("Relations")
        Dim dt As DataTable
        Dim eleDebug As Xml.XmlElement

        If connType = ahUtility.ConnectionType.CN_TYPE_MYSQL Then

            If WriteLog = True Then
                eleDebug = AddToDebugLog("Debug", "Populating List of Tables and Views for MySQL...", debugLog, eleMain)
            End If

            Dim mySqlCmd As New MySql.Data.MySqlClient.MySqlCommand

            mySqlCmd.Connection = CType(cn, MySql.Data.MySqlClient.MySqlConnection)
            ' SHOW FULL TABLES returns each name together with a Table_type column. If it fails,
            ' the catch below retries with plain SHOW TABLES, and bHasViewsBeenAdded records which
            ' of the two ran.
            mySqlCmd.CommandText = "SHOW FULL TABLES"
            mySqlCmd.CommandTimeout = cmdTimeout

            Dim dataReader As MySql.Data.MySqlClient.MySqlDataReader
            Dim bHasViewsBeenAdded As Boolean

            Try
                dataReader = mySqlCmd.ExecuteReader
                bHasViewsBeenAdded = True

            Catch mySqlEx As Exception
                'ELSE, in case that FULL is unsupported in the current MySQL version
                'SHOW FULL TABLES not supported in MySQL < 5.x
                mySqlCmd.CommandText = "SHOW TABLES"
                dataReader = mySqlCmd.ExecuteReader
                bHasViewsBeenAdded = False
            End Try

            dt = New DataTable

            Dim dcColumn As DataColumn
            dcColumn = New DataColumn
            dcColumn.ColumnName = "TABLE_TYPE"
            dt.Columns.Add(dcColumn)

            dcColumn = New DataColumn
            dcColumn.ColumnName = "TABLE_NAME"
            dt.Columns.Add(dcColumn)

            Dim nr As DataRow
            While dataReader.Read

                nr = dt.NewRow()

                If bHasViewsBeenAdded Then
                    ' Only the exact text VIEW is kept; BASE TABLE and any other type text become
                    ' TABLE.
                    nr("TABLE_TYPE") = IIf(dataReader("Table_type") = "VIEW", "VIEW", "TABLE")

                Else
                    nr("TABLE_TYPE") = "TABLE"

                End If

                ' Column 0 holds the name under both commands, so the name is read by position
                ' rather than by column name.
                nr("TABLE_NAME") = dataReader(0)

                If WriteLog = True Then
                    AddToDebugLog("Object", "(MySQL) Object: " & nr("TABLE_NAME").ToString(), debugLog, eleDebug)
                End If

                dt.Rows.Add(nr)

            End While

            dataReader.Close()

        ElseIf connType = ahUtility.ConnectionType.CN_TYPE_POSTGRESQL Then

            Dim myRemoveList As ArrayList = New ArrayList

            ' System-schema rows are collected first and removed after the loop, because removing
            ' rows from dt.Rows inside the For Each would make the enumerator throw. BASE TABLE is
            ' renamed to TABLE; other types keep their text.
            dt = CType(cn, Npgsql.NpgsqlConnection).GetSchema("Tables")

            For Each dr As DataRow In dt.Rows
                If (dr("TABLE_SCHEMA").ToString.ToUpper = "PG_CATALOG") Or (dr("TABLE_SCHEMA").ToString.ToUpper = "INFORMATION_SCHEMA") Then
                    'the postgre table contains tons of system tables, remove them from the table
                    myRemoveList.Add(dr)

                ElseIf dr("TABLE_TYPE") = "BASE TABLE" Then
                    dr("TABLE_TYPE") = "TABLE"

                End If

            Next

            For Each dr As DataRow In myRemoveList
                dt.Rows.Remove(dr)
            Next

        ElseIf connType = ahUtility.ConnectionType.CN_TYPE_SQLCE Then

            ' SQL CE rows get a constant empty TABLE_SCHEMA column, so the table has the three
            ' columns callers read from other branches. TABLE_TYPE keeps the provider's text.
            Dim sQuery As String = "SELECT '' AS TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES"

            Dim myCommand As New System.Data.SqlServerCe.SqlCeCommand(sQuery, CType(cn, System.Data.SqlServerCe.SqlCeConnection))

            Dim da As New System.Data.SqlServerCe.SqlCeDataAdapter(myCommand)

            dt = New DataTable("SQLCE")


            da.Fill(dt)

        ElseIf dbType = ahUtility.DatabaseType.DB_TYPE_INFORMIX Then

            If WriteLog = True Then
                eleDebug = AddToDebugLog("Debug", "Populating List of Tables and Views for ODBC...", debugLog, eleMain)
            End If

            ' Copies every field of the ADODB tables schema recordset into a column of the same
            ' name, as text. Null fields are stored as the text (null), so the resulting table
            ' holds no DBNull values. The debug line reads the field named TABLE_NAME.
            Dim rS As ADODB.Recordset
            rS = cn.OpenSchema(ADODB.SchemaEnum.adSchemaTables)

            dt = New DataTable

            Dim i As Integer, iTotal As Integer

            iTotal = rS.Fields.Count
            Dim sFieldName As String
            Dim dcColumn As DataColumn

            For i = 0 To iTotal - 1
                sFieldName = rS.Fields(i).Name
                dcColumn = New DataColumn(sFieldName)
                dt.Columns.Add(dcColumn)
            Next

            Dim nr As DataRow

            While Not rS.EOF
                nr = dt.NewRow()
                For i = 0 To iTotal - 1
                    If IsDBNull(rS.Fields(i).Value) Then
                        sFieldName = "(null)"
                    Else
                        sFieldName = CStr(rS.Fields(i).Value)
                    End If
                    nr(i) = sFieldName
                Next

                If WriteLog = True Then
                    AddToDebugLog("Object", "(ODBC) Object: " & nr("TABLE_NAME"), debugLog, eleDebug)
                End If

                dt.Rows.Add(nr)
                rS.MoveNext()

            End While

        ElseIf connType = ahUtility.ConnectionType.CN_TYPE_ODBC Then


            ' For Oracle over ODBC, the connection already opened above is closed and a new one is
            ' opened on the same string before the catalog query runs.
            If dbType = ahUtility.DatabaseType.DB_TYPE_ORACLE Then

                cn.close()

                cn = New System.Data.Odbc.OdbcConnection(connStr)
                cn.Open()

                If WriteLog = True Then
                    AddToDebugLog("Debug", "Populating List of Tables and Views for Oracle ODBC...", debugLog, eleMain)
                End If

                ' The owner list has no outer quotes; the query adds (' before it and ') after it,
                ' so the clause reads NOT IN ('SYS','SYSTEM',...,'ORDDATA'). The same list and
                ' query appear in both Oracle branches below, so a change has to be made in all
                ' three places.
                Dim sExcludedOwners As String = "SYS','SYSTEM','SYSMAN','DBSNMP','OUTLN','MDSYS','ORDSYS','ORDPLUGINS','CTXSYS','DSSYS','PERFSTAT','WKPROXY','WKSYS','WMSYS','XDB','ODM','ODM_MTR','OLAPSYS','TRACESVR','DMSYS','EXFSYS','ORDDATA"

                Dim sOracleTableQuery As String = "SELECT OWNER AS TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM ALL_CATALOG WHERE TABLE_TYPE IN ('TABLE','VIEW') AND OWNER NOT IN ('" & sExcludedOwners & "')"

                Dim command As New System.Data.Odbc.OdbcCommand

                Dim da As New System.Data.Odbc.OdbcDataAdapter
                command.Connection = CType(cn, System.Data.Odbc.OdbcConnection)
                command.CommandText = sOracleTableQuery
                command.CommandTimeout = cmdTimeout

                da.SelectCommand = command

                dt = New DataTable
                da.Fill(dt)

            Else

                ' Drivers name the schema column differently, so the first of TABLE_OWNER or
                ' TABLE_SCHEM that is found is renamed to TABLE_SCHEMA. Views come from a second
                ' GetSchema call. ImportRow copies values by column name, so only the columns the
                ' views table shares by name with dt are carried over.
                dt = CType(cn, System.Data.Odbc.OdbcConnection).GetSchema("Tables")

                If IsNothing(dt.Columns("TABLE_SCHEMA")) Then
                    If Not (IsNothing(dt.Columns("TABLE_OWNER"))) Then
                        dt.Columns("TABLE_OWNER").ColumnName = "TABLE_SCHEMA"
                    Else
                        If Not (IsNothing(dt.Columns("TABLE_SCHEM"))) Then
                            dt.Columns("TABLE_SCHEM").ColumnName = "TABLE_SCHEMA"
                        End If
                    End If
                End If

                Dim dtViews As DataTable = CType(cn, System.Data.Odbc.OdbcConnection).GetSchema("Views")
                For Each row As DataRow In dtViews.Rows
                    dt.ImportRow(row)
                Next
            End If


        ElseIf dbType = ahUtility.DatabaseType.DB_TYPE_ORACLE And connType = ahUtility.ConnectionType.CN_TYPE_OLEDB Then

            If WriteLog = True Then
                ahUtility.AddToDebugLog("Debug", "Populating List of Tables and Views for Oracle OleDb...", debugLog, eleMain)
            End If

            If WriteLog = True Then
                ahUtility.AddToDebugLog("Debug", "Populating List of Tables and Views for Oracle ODBC...", debugLog, eleMain)
            End If

            Dim sExcludedOwners As String = "SYS','SYSTEM','SYSMAN','DBSNMP','OUTLN','MDSYS','ORDSYS','ORDPLUGINS','CTXSYS','DSSYS','PERFSTAT','WKPROXY','WKSYS','WMSYS','XDB','ODM','ODM_MTR','OLAPSYS','TRACESVR','DMSYS','EXFSYS','ORDDATA"

            Dim sOracleTableQuery As String = "SELECT OWNER AS TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM ALL_CATALOG WHERE TABLE_TYPE IN ('TABLE','VIEW') AND OWNER NOT IN ('" & sExcludedOwners & "')"

            ' This branch closes cn and disposes the adapter itself. The cn.close() at the end of
            ' the method then runs on an already closed connection, which ADO.NET connections
            ' accept without error.
            Dim command As New System.Data.OleDb.OleDbCommand(sOracleTableQuery, CType(cn, System.Data.OleDb.OleDbConnection))
            command.CommandTimeout = cmdTimeout
            Dim da As New System.Data.OleDb.OleDbDataAdapter
            da.SelectCommand = command
            dt = New DataTable
            da.Fill(dt)
            cn.Close()
            da.Dispose()

        ElseIf dbType = ahUtility.DatabaseType.DB_TYPE_ORACLE And connType = ahUtility.ConnectionType.CN_TYPE_ORACLE Then

            If WriteLog = True Then
                AddToDebugLog("Debug", "Populating List of Tables and Views for Oracle Native...", debugLog, eleMain)
            End If

            ' As in the ODBC case, the connection opened above is closed and a fresh
            ' OracleConnection is opened before the query.
            cn.close()
            cn = New System.Data.OracleClient.OracleConnection(connStr)
            cn.Open()

            If WriteLog = True Then
                AddToDebugLog("Debug", "Populating List of Tables and Views for Oracle ODBC...", debugLog, eleMain)
            End If

            Dim sExcludedOwners As String = "SYS','SYSTEM','SYSMAN','DBSNMP','OUTLN','MDSYS','ORDSYS','ORDPLUGINS','CTXSYS','DSSYS','PERFSTAT','WKPROXY','WKSYS','WMSYS','XDB','ODM','ODM_MTR','OLAPSYS','TRACESVR','DMSYS','EXFSYS','ORDDATA"

            Dim sOracleTableQuery As String = "SELECT OWNER AS TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM ALL_CATALOG WHERE TABLE_TYPE IN ('TABLE','VIEW') AND OWNER NOT IN ('" & sExcludedOwners & "')"

            Dim command As New System.Data.OracleClient.OracleCommand(sOracleTableQuery, CType(cn, System.Data.OracleClient.OracleConnection))
            command.CommandTimeout = cmdTimeout

            Dim da As New System.Data.OracleClient.OracleDataAdapter
            da.SelectCommand = command

            dt = New DataTable
            da.Fill(dt)

        ElseIf connType = ahUtility.ConnectionType.CN_TYPE_SQLSERVER Then

            ' Builds a typed table and fills it through a second SqlConnection, sqlCN, opened
            ' below; cn from above stays unopened.
            dt = New DataTable("Schema")
            'Add definition
            Dim col0 As DataColumn = New DataColumn("TABLE_CATALOG")
            col0.DataType = Type.GetType("System.String")
            dt.Columns.Add(col0)

            Dim col1 As DataColumn = New DataColumn("TABLE_SCHEMA")
            col1.DataType = Type.GetType("System.String")
            dt.Columns.Add(col1)

            Dim col2 As DataColumn = New DataColumn("TABLE_NAME")
            col2.DataType = Type.GetType("System.String")
            dt.Columns.Add(col2)

            Dim col3 As DataColumn = New DataColumn("TABLE_TYPE")
            col3.DataType = Type.GetType("System.String")
            dt.Columns.Add(col3)

            Dim sqlCmd As New SqlClient.SqlCommand
            sqlCmd.CommandText = "SELECT TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES"

            Dim sqlCN As New SqlClient.SqlConnection(connStr)
            sqlCN.Open()

            'Get the test database name
            Dim indexStart As Integer = connStr.ToLower.IndexOf("databasename=")
            ' The database name is read from databasename= first, or else from database=, up to
            ' the next semicolon, and the connection switches to it with ChangeDatabase;
            ' ...;Database=Sales;... gives Sales. The offsets 13 and 9 are the lengths of the two
            ' keys. A name with no semicolon after it is not switched to, so the connection's
            ' default database is listed instead.
            If indexStart > -1 Then
                Dim indexEnd As Integer = connStr.IndexOf(";", indexStart + 13)
                If indexEnd > -1 Then
                    indexStart = indexStart + 13
                    Dim dbname As String = connStr.Substring(indexStart, indexEnd - indexStart)
                    sqlCN.ChangeDatabase(dbname)
                End If
            Else
                indexStart = connStr.ToLower.IndexOf("database=")
                If indexStart > -1 Then
                    Dim indexEnd As Integer = connStr.IndexOf(";", indexStart + 9)
                    If indexEnd > -1 Then
                        indexStart = indexStart + 9
                        Dim dbname As String = connStr.Substring(indexStart, indexEnd - indexStart)
                        sqlCN.ChangeDatabase(dbname)
                    End If
                End If
            End If
            'now sqlCN should point to the right database

            sqlCmd.Connection = sqlCN


            ' Rows come straight from INFORMATION_SCHEMA.TABLES. Values are stored with ToString,
            ' so a DBNull catalog or schema becomes an empty string.
            Dim sdr As SqlClient.SqlDataReader = sqlCmd.ExecuteReader

            Dim i As Integer = 0
            While sdr.Read
                i = i + 1
                Dim r As DataRow = dt.NewRow()
                r("TABLE_CATALOG") = sdr.GetValue(0).ToString
                r("TABLE_SCHEMA") = sdr.GetValue(1).ToString
                r("TABLE_NAME") = sdr.GetValue(2).ToString

                Dim tableType As String = sdr.GetValue(3).ToString
                ' BASE TABLE becomes TABLE and VIEW is left as it is, matching the MySQL and
                ' PostgreSQL branches.
                tableType = tableType.Replace("BASE ", "")
                r("TABLE_TYPE") = tableType

                dt.Rows.Add(r)

            End While

            sdr.Close()
            sqlCN.Close()


        Else 'OleDB

            If WriteLog = True Then
                ahUtility.AddToDebugLog("Debug", "Populating List of Tables and Views for OleDb...", debugLog, eleMain)
            End If

            ' Four Nothing restrictions, for catalog, schema, table name and type, mean no
            ' filtering. The provider's full table list comes back with its own column set and
            ' type names.
            dt = cn.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, Nothing})

        End If

        ' Closes whatever cn holds last. For branches that already closed it, and for the SQL
        ' Server branch that never opened it, Close does nothing further.
        cn.close()

        Return dt

    End Function

#Region "PI Connection Status"

    ''' <summary>
    ''' Tests a JDBC connection through an external Java program. The settings go into an XML
    ''' request file, java -jar ahJDBCTest.jar runs in the bin folder, and its result file is read
    ''' back. Both file names are fixed and shared with GetJDBCSchema; old copies are deleted first,
    ''' and a failed delete is ignored. The status is CS_TYPE_CONNECT or CS_TYPE_NOCONNECT from the
    ''' result file, or CS_TYPE_INVALID when the process cannot start, and Message carries the
    ''' reason.
    ''' </summary>
    Public Shared Function TestJDBCConnection(ByVal ConnectionString As String, ByRef Message As String) As ConnectionStatusType
        Dim result As ConnectionStatusType
        Dim sJAVAPath As String = FileManager.GetPhysicalPath
        Dim sFileXML As String = sJAVAPath & SLASH & "rdDownload" & SLASH & "JDBCConnectionTest.xml"
        Dim sFileXMLout As String = sFileXML.Replace(".xml", "_Result.xml")

        'Delete existing files
        If System.IO.File.Exists(sFileXML) Then
            Try
                System.IO.File.Delete(sFileXML)
            Catch
            End Try
        End If
        If System.IO.File.Exists(sFileXMLout) Then
            Try
                System.IO.File.Delete(sFileXMLout)
            Catch
            End Try
        End If

        'File does not exist create it
        Dim xDoc As New Xml.XmlDocument
        Dim eleCon As Xml.XmlElement = xDoc.CreateElement("DatabaseConnection")
        xDoc.AppendChild(eleCon)

        Dim sClass As String = readConnectionStringToken("JdbcDriverClassName=", ConnectionString)
        Dim sURL As String = readConnectionStringToken("JdbcURL=", ConnectionString)
        Dim sCatalog As String = ""
        Dim sSchema As String = ""

        ' Fills sSchema and sCatalog according to the driver class; every branch there leaves the
        ' schema empty.
        GetJDBCSchemaInformation(ConnectionString, sClass, sURL, sSchema, sCatalog)

        eleCon.SetAttribute("ConnectionClassName", sClass)
        eleCon.SetAttribute("ConnectionURL", sURL)
        eleCon.SetAttribute("ConnectionUser", readConnectionStringToken("user=", ConnectionString))
        eleCon.SetAttribute("ConnectionPassword", readConnectionStringToken("password=", ConnectionString))
        eleCon.SetAttribute("Schema", sSchema)
        eleCon.SetAttribute("Catalog", sCatalog)
        ' This value of 1 is what separates the request from the one GetJDBCSchema writes with 0;
        ' the other attributes are filled the same way.
        eleCon.SetAttribute("TestConnection", "1")

        xDoc.Save(sFileXML)

        'Run the process
        Dim sJavaOutput As String = ""
        Try
            Dim myProcess As New Process
            myProcess.StartInfo.WorkingDirectory = sJAVAPath & SLASH & "bin"
            myProcess.StartInfo.FileName = "java"
            myProcess.StartInfo.Arguments = "-jar ahJDBCTest.jar """ & sFileXML & """"
            myProcess.StartInfo.RedirectStandardOutput = True
            myProcess.StartInfo.RedirectStandardError = True
            myProcess.StartInfo.UseShellExecute = False
            myProcess.StartInfo.CreateNoWindow = True
            myProcess.Start()
            ' The code waits for the process to exit before reading its streams. Standard output
            ' is read and discarded; standard error is kept as the fallback message for when no
            ' result file appears.
            myProcess.WaitForExit()
            myProcess.StandardOutput.ReadToEnd()

            sJavaOutput = myProcess.StandardError.ReadToEnd()

        Catch myex As Exception
            Message = "Running a JAVA process failed. The error was " & ControlChars.NewLine & myex.Message
            result = ConnectionStatusType.CS_TYPE_INVALID
        End Try

        'Running the process should result with a XML file dispayed beside the "old file". Read that file

        If System.IO.File.Exists(sFileXMLout) Then

            xDoc = New Xml.XmlDocument
            xDoc.Load(sFileXMLout)

            ' The result document's root, DatabaseConnectionTest, carries Result, which is Success
            ' for a working connection. Otherwise its Error text goes into Message.
            eleCon = CType(xDoc.SelectSingleNode("DatabaseConnectionTest"), Xml.XmlElement)

            If eleCon.GetAttribute("Result") = "Success" Then
                result = ConnectionStatusType.CS_TYPE_CONNECT
                Message = ""
            Else
                result = ConnectionStatusType.CS_TYPE_NOCONNECT
                Message = "Unable to connect to the database.  " & ControlChars.NewLine & eleCon.GetAttribute("Error")
            End If
        ElseIf String.IsNullOrEmpty(Message) Then

            'There was some problem creating the new file. The connection failed

            result = ConnectionStatusType.CS_TYPE_NOCONNECT
            ' Reached only when no result file appeared and Message is still empty; the Java error
            ' output is shown if there is any, otherwise a generic text. Because the test reads
            ' Message as the caller passed it in, a non-empty incoming Message skips this block
            ' and result stays 0.
            If Not String.IsNullOrEmpty(sJavaOutput) Then
                Message = "Testing the connection failed. The error was: " & ControlChars.NewLine & sJavaOutput
            Else
                Message = "Testing the connection failed."
            End If

        End If

        Return result

    End Function

    ''' <summary>
    ''' Runs the same Java program with TestConnection set to 0 and turns the returned tables and
    ''' columns into rows of dtFriendly, one row per column. The table is returned even on failure,
    ''' then empty, with Message set; an empty Message marks success. -Xmx512m sets the Java heap
    ''' ceiling to 512 MB, a flag the connection test does not pass.
    ''' </summary>
    Public Shared Function GetJDBCSchema(ByVal ConnectionString As String, ByRef Message As String) As DataTable
        Dim sJAVAPath As String = FileManager.GetPhysicalPath
        Dim sFileXML As String = sJAVAPath & SLASH & "rdDownload" & SLASH & "JDBCConnectionTest.xml"
        Dim sFileXMLout As String = sFileXML.Replace(".xml", "_Result.xml")

        'Delete existing files
        If System.IO.File.Exists(sFileXML) Then
            Try
                System.IO.File.Delete(sFileXML)
            Catch
            End Try
        End If
        If System.IO.File.Exists(sFileXMLout) Then
            Try
                System.IO.File.Delete(sFileXMLout)
            Catch
            End Try
        End If

        'Create a return datatable
        Dim dtFriendly As New DataTable("Friendly")
        ' Column layout of the returned table. DataType receives the mapped OleDbType, while
        ' NativeDataType keeps the JDBC type number as text.
        dtFriendly.Columns.Add("ObjectSchema", GetType(System.String))
        dtFriendly.Columns.Add("ObjectName", GetType(System.String))
        dtFriendly.Columns.Add("QualifiedName", GetType(System.String))
        dtFriendly.Columns.Add("ObjectDesc", GetType(System.String))
        dtFriendly.Columns.Add("ObjectType", GetType(System.String))
        dtFriendly.Columns.Add("ColumnName", GetType(System.String))
        dtFriendly.Columns.Add("Explanation", GetType(System.String))

        dtFriendly.Columns.Add("OrdinalPosition", GetType(System.Int32))

        dtFriendly.Columns.Add("DataType", GetType(System.String))
        dtFriendly.Columns.Add("NativeDataType", GetType(System.String))
        dtFriendly.Columns.Add("CharacterMaxLength", GetType(System.Int32))
        dtFriendly.Columns.Add("NumericPrecision", GetType(System.Int32))
        dtFriendly.Columns.Add("NumericScale", GetType(System.Int32))

        'File does not exist create it
        Dim doc As New Xml.XmlDocument
        Dim eleCon As Xml.XmlElement = doc.CreateElement("DatabaseConnection")
        doc.AppendChild(eleCon)

        Dim sClass As String = readConnectionStringToken("JdbcDriverClassName=", ConnectionString)
        Dim sURL As String = readConnectionStringToken("JdbcURL=", ConnectionString)
        Dim sCatalog As String = ""
        Dim sSchema As String = ""

        GetJDBCSchemaInformation(ConnectionString, sClass, sURL, sSchema, sCatalog)
        eleCon.SetAttribute("ConnectionClassName", sClass)
        eleCon.SetAttribute("ConnectionURL", sURL)
        eleCon.SetAttribute("ConnectionUser", readConnectionStringToken("user=", ConnectionString))
        eleCon.SetAttribute("ConnectionPassword", readConnectionStringToken("password=", ConnectionString))
        eleCon.SetAttribute("Schema", sSchema)
        eleCon.SetAttribute("Catalog", sCatalog)
        eleCon.SetAttribute("TestConnection", "0")

        doc.Save(sFileXML)

        'Run the process
        Dim output As String = ""
        Try
            Dim myProcess As New Process
            myProcess.StartInfo.WorkingDirectory = sJAVAPath & SLASH & "bin"
            myProcess.StartInfo.FileName = "java"
            myProcess.StartInfo.Arguments = "-Xmx512m -jar ahJDBCTest.jar """ & sFileXML & """"
            myProcess.StartInfo.RedirectStandardOutput = True
            myProcess.StartInfo.RedirectStandardError = True
            myProcess.StartInfo.UseShellExecute = False
            myProcess.StartInfo.CreateNoWindow = True
            myProcess.Start()
            myProcess.WaitForExit()
            myProcess.StandardOutput.ReadToEnd()

            output = myProcess.StandardError.ReadToEnd()

        Catch myex As Exception
            Message = "Running a JAVA process failed. The error was " & ControlChars.NewLine & myex.Message
        End Try

        'Running the process should result with a XML file dispayed beside the "old file". Read that file

        If System.IO.File.Exists(sFileXMLout) Then
            doc = New Xml.XmlDocument
            doc.Load(sFileXMLout)
            eleCon = CType(doc.SelectSingleNode("DatabaseConnectionTest"), Xml.XmlElement)
            If eleCon.GetAttribute("Result") = "Success" Then
                'Extract table nodes and create return dataset.
                Message = ""

                Dim eleTable As Xml.XmlElement
                Dim eleFld As Xml.XmlElement
                Dim iDT As OleDb.OleDbType
                ' Every Table element anywhere in the result, and then each of its Column
                ' children, becomes one row. The schema is read per table, so tables from
                ' different schemas in one result are qualified separately. Schema sales and table
                ' Orders give the QualifiedName sales.Orders, while dbo or no schema gives just
                ' Orders.
                For Each eleTable In doc.SelectNodes("//Table")
                    sSchema = eleTable.GetAttribute("Schema")
                    For Each eleFld In eleTable.SelectNodes("Column")

                        Dim drowObj As DataRow
                        drowObj = dtFriendly.NewRow
                        'for SQLServer, do not add schema as this will cause invalid object name error if no relation is defined
                        If String.IsNullOrEmpty(sSchema) OrElse sSchema = "dbo" Then
                            drowObj("ObjectSchema") = ""
                            drowObj("ObjectName") = eleTable.GetAttribute("Name")
                            drowObj("ObjectDesc") = eleTable.GetAttribute("Name")
                            drowObj("QualifiedName") = eleTable.GetAttribute("Name")
                        Else
                            drowObj("ObjectSchema") = sSchema
                            drowObj("ObjectName") = eleTable.GetAttribute("Name")
                            drowObj("ObjectDesc") = sSchema & "." & eleTable.GetAttribute("Name")
                            drowObj("QualifiedName") = sSchema & "." & eleTable.GetAttribute("Name")
                        End If

                        drowObj("ObjectType") = eleTable.GetAttribute("Type")
                        drowObj("ColumnName") = eleFld.GetAttribute("Name")
                        drowObj("Explanation") = ""
                        drowObj("OrdinalPosition") = eleFld.GetAttribute("OrdinalPosition")

                        ' Columns whose JDBC type maps to IUnknown, the object-like and unknown
                        ' types, are left out of the table. NumericPrecision and NumericScale get
                        ' 255 on every row rather than values from the result file.
                        iDT = ConvertJDBCTypeToOleDb(CInt(eleFld.GetAttribute("DataType")))
                        drowObj("DataType") = iDT
                        drowObj("NativeDataType") = eleFld.GetAttribute("DataType")
                        drowObj("CharacterMaxLength") = eleFld.GetAttribute("ColumnSize")
                        drowObj("NumericPrecision") = 255
                        drowObj("NumericScale") = 255
                        If iDT <> OleDb.OleDbType.IUnknown Then
                            dtFriendly.Rows.Add(drowObj)
                        End If
                    Next
                Next

            Else
                Message = "Unable to connect to the database.  " & ControlChars.NewLine & eleCon.GetAttribute("Error")
            End If
        Else
            'There was some problem creating the new file. The connection failed

            If String.IsNullOrEmpty(Message) Then
                If Not String.IsNullOrEmpty(output) Then
                    Message = "Testing the connection failed. The error was: " & ControlChars.NewLine & output
                Else
                    Message = "Testing the connection failed."
                End If
            End If

        End If
        Return dtFriendly
    End Function

    ''' <summary>
    ''' Maps the JDBC type numbers named in the trailing comments to OleDbType. BLOB and CLOB both
    ''' become LongVarChar, and NULL becomes Empty. The object-like types and any unlisted number
    ''' become IUnknown, which GetJDBCSchema uses to drop a column.
    ''' </summary>
    Private Shared Function ConvertJDBCTypeToOleDb(ByVal JDBCType As Integer) As OleDbType
        Select Case JDBCType ' look at all JDBC data types 
            Case -5 : Return OleDbType.BigInt ' BIGINT
            Case -2 : Return OleDbType.Binary ' BINARY
            Case -7 : Return OleDbType.Boolean ' BIT
            Case 2004 : Return OleDbType.LongVarChar ' BLOB
            Case 16 : Return OleDbType.Boolean ' BOOLEAN
            Case 1 : Return OleDbType.Char ' CHAR
            Case 2005 : Return OleDbType.LongVarChar ' CLOB
            Case 91 : Return OleDbType.Date ' DATE
            Case 3 : Return OleDbType.Decimal ' DECIMAL
            Case 8 : Return OleDbType.Double ' DOUBLE
            Case 6 : Return OleDbType.Double ' FLOAT
            Case 4 : Return OleDbType.Integer ' INTEGER
            Case -4 : Return OleDbType.VarBinary ' LONGVARBINARY
            Case -1 : Return OleDbType.LongVarChar ' LONGVARCHAR
            Case 0 : Return OleDbType.Empty ' NULL
            Case 2 : Return OleDbType.Numeric ' NUMERIC
            Case 7 : Return OleDbType.Double ' REAL
            Case 5 : Return OleDbType.SmallInt ' SMALLINT
            Case -6 : Return OleDbType.TinyInt ' TINYINT
            Case -3 : Return OleDbType.VarBinary ' VARBINARY
            Case 12 : Return OleDbType.VarChar ' VARCHAR
            Case 92 : Return OleDbType.DBTime ' TIME
            Case 93 : Return OleDbType.DBTimeStamp ' TIMESTAMP
            Case 70, 1111, 2000, 2001, 2002, 2003, 2006 ' DATALINK, OTHER, JAVA_OBJECT, DISTINCT, STRUCT, ARRAY, REF
                Return OleDbType.IUnknown
            Case Else
                Return OleDbType.IUnknown
        End Select

    End Function

    ''' <summary>
    ''' Finds the first case-insensitive occurrence of token, which includes its =, anywhere in the
    ''' string. It returns the characters after it up to the next semicolon or the end: for
    ''' ...;databaseName=Sales;... and databasename= it returns Sales. A missing token gives an
    ''' empty string. A value cannot contain a semicolon, and a token that also appears inside a
    ''' longer key or a value matches there first.
    ''' </summary>
    Private Shared Function readConnectionStringToken(ByVal token As String, ByVal str As String) As String

        Dim result As String = ""
        Dim i As Integer = str.ToLower(CultureInfo.InvariantCulture).IndexOf(token.ToLower(CultureInfo.InvariantCulture))
        If i <> -1 Then
            i += token.Length
            While i < str.Length AndAlso str.Chars(i) <> ";"
                result += str.Chars(i)
                i += 1
            End While
            Return result
        Else
            Return ""
        End If

    End Function

    Private Shared Sub GetJDBCSchemaInformation(ByVal ConnectionString As String, _
                                                ByVal sClassName As String, ByVal sJDBCURL As String, _
                                                ByRef sSchema As String, ByRef sCatalog As String)

        sSchema = ""
        sCatalog = ""

        Select Case sClassName.ToLower(CultureInfo.InvariantCulture)
            Case "com.microsoft.sqlserver.jdbc.sqlserverdriver"
                sSchema = ""
                sCatalog = readConnectionStringToken("databasename=", ConnectionString)
                Exit Sub
            Case "oracle.jdbc.oracledriver"
                sSchema = "" ' This has to be the owner specified by the user
                ' In this case, the attribute Catalog should also be empty
                sCatalog = ""
                Exit Sub
            Case "com.ibm.db2.jdbc.net.db2driver"
                Dim sElements() As String = sJDBCURL.Split(":")
                sSchema = ""  ' This has to be the owner specified by the user
                ' In this case, the attribute Catalog should be the database name - read from the sJDBCURL
                sCatalog = sElements(3).Split("/")(1) ' "//servernamehere:port/databaseNameHere"
                Exit Sub
            Case "com.informix.jdbc.ifxdriver"
                Dim sElements() As String = sJDBCURL.Split(":")
                sSchema = ""  ' This has to be the owner specified by the user
                ' In this case, the attribute Catalog should be the database name - read from the sJDBCURL
                sCatalog = sElements(3).Split("/")(1)  ' "//servernamehere:port/databaseNameHere"
                Exit Sub
            Case "com.sybase.jdbc2.jdbc.sybdriver"
                Dim sElements() As String = sJDBCURL.Split(":")
                sSchema = ""  ' This has to be dbo or something in that database, or the one specified by the user
                ' In this case, the attribute Catalog should be the database name - read from the sJDBCURL
                sCatalog = sElements(4).Split("/")(1)
                Exit Sub
            Case Else
                sSchema = ""
                sCatalog = readConnectionStringToken("databasename=", ConnectionString)
                Exit Sub

        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds a JDBC connection string as an OleDb string for the known driver classes, or as an
    ''' ODBC string for PostgreSQL, which also sets bODBC to True. An unknown driver gives an empty
    ''' string with bODBC False. Host and database come from fixed positions in the colon-split
    ''' JdbcURL; user and password come from their own keys.
    ''' </summary>
    Public Shared Function ConvertJDBCConnectionStringToOleDb(ByVal JDBCConnStr As String, ByRef bODBC As Boolean) As String

        Dim sOLEDBConnection As String = ""
        bODBC = False

        Select Case readConnectionStringToken("JdbcDriverClassName=", JDBCConnStr).ToLower(CultureInfo.InvariantCulture) ' look at all JDBC DrvierNames
            Case "com.microsoft.sqlserver.jdbc.sqlserverdriver"
                Dim sServer As String = readConnectionStringToken("JdbcURL=", JDBCConnStr)
                sServer = sServer.Split(":")(2).Replace("//", "")
                Dim sCatalog As String = readConnectionStringToken("databasename=", JDBCConnStr)
                Dim sUser As String = readConnectionStringToken("user=", JDBCConnStr)
                Dim sPassword As String = readConnectionStringToken("password=", JDBCConnStr)
                sOLEDBConnection = "Provider=SQLOLEDB.1;Persist Security Info=False;Initial Catalog=" & sCatalog & ";Data Source=" & sServer & ";User ID=" & sUser & ";Password=" & sPassword & ";"
                Exit Select


            Case "oracle.jdbc.oracledriver"
                'Use OLEDB (simple provider)
                Dim elements() As String = readConnectionStringToken("JdbcURL=", JDBCConnStr).Split(":")
                ' For jdbc:oracle:thin:@host:port:name, part 3 is @host, which becomes Data Source
                ' without the @. Part 5, the last segment, is read into sCatalog.
                Dim sServer As String = elements(3).Replace("@", "")
                Dim sCatalog As String = elements(5)
                Dim sUser As String = readConnectionStringToken("user=", JDBCConnStr)
                Dim sPassword As String = readConnectionStringToken("password=", JDBCConnStr)
                sOLEDBConnection = "Provider=OraOLEDB.Oracle.1;Persist Security Info=True;Data Source=" & sServer & ";User ID=" & sUser & ";Password=" & sPassword & ";"
            Case "com.ibm.db2.jdbc.net.db2driver"
                Dim elements() As String = readConnectionStringToken("JdbcURL=", JDBCConnStr).Split(":")
                Dim sServer As String = elements(2).Replace("//", "")
                Dim sCatalog As String = elements(3).Split("/")(1)
                Dim sUser As String = readConnectionStringToken("user=", JDBCConnStr)
                Dim sPassword As String = readConnectionStringToken("password=", JDBCConnStr)

                sOLEDBConnection = "Provider=IBMDADB2.1;Persist Security Info=True;Location=" & sServer & ";Data Source=" & sCatalog & ";User ID=" & sUser & ";Password=" & sPassword & ";"

            Case "com.informix.jdbc.ifxdriver"
                Dim elements() As String = readConnectionStringToken("JdbcURL=", JDBCConnStr).Split(":")
                Dim sServer As String = elements(2).Replace("//", "")
                Dim sCatalog As String = elements(3).Split("/")(1)
                Dim sUser As String = readConnectionStringToken("user=", JDBCConnStr)
                Dim sPassword As String = readConnectionStringToken("password=", JDBCConnStr)

                sOLEDBConnection = "Provider=Ifxoledbc;Persist Security Info=True;Data Source=" & sCatalog & "@" & sServer & ";User ID=" & sUser & ";Password=" & sPassword & ";"
            Case "com.sybase.jdbc2.jdbc.sybdriver"
                Dim elements() As String = readConnectionStringToken("JdbcURL=", JDBCConnStr).Split(":")
                Dim sServer As String = elements(3).Replace("//", "")
                Dim sCatalog As String = elements(4).Split("/")(1)
                Dim sUser As String = readConnectionStringToken("user=", JDBCConnStr)
                Dim sPassword As String = readConnectionStringToken("password=", JDBCConnStr)

                sOLEDBConnection = "Provider=Sybase.ASEOLEDBProvider.2;Persist Security Info=False;Data Source=" & sServer & ";Initial Catalog=" & sCatalog & ";User ID=" & sUser & ";Password=" & sPassword & ";"
            Case "org.postgresql.driver"
                Dim elements() As String = readConnectionStringToken("JdbcURL=", JDBCConnStr).Split(":")
                Dim sServer As String = elements(2).Replace("//", "")
                Dim sCatalog As String = elements(3).Split("/")(1)
                Dim sUser As String = readConnectionStringToken("user=", JDBCConnStr)
                Dim sPassword As String = readConnectionStringToken("password=", JDBCConnStr)

                ' PostgreSQL gets an ODBC driver string instead of an OleDb provider, and bODBC
                ' tells GetSchemaTable to treat the connection as ODBC.
                sOLEDBConnection = "Driver={PostgreSQL ANSI};Server=" & sServer & ";Database=" & sCatalog & ";Uid=" & sUser & ";Pwd=" & sPassword & ";BOOLSASCHAR=0;"

                bODBC = True


        End Select

        Return sOLEDBConnection

    End Function

#End Region

#End Region

#Region "Get Database Type"

    ''' <summary>
    ''' Classifies the string with substring tests in a fixed order, and the first hit wins. Any
    ''' string containing oledb, such as an SQLOLEDB or OraOLEDB provider, is OleDb before the
    ''' database is looked at. Then come odbc, jdbc, an Oracle descriptor and GetDBType's result.
    ''' Data Source=srv;Initial Catalog=Sales;Integrated Security=True starts with Data Source= and
    ''' holds Initial Catalog=, so it becomes CN_TYPE_SQLSERVER. Anything left over defaults to
    ''' OleDb.
    ''' </summary>
    Public Shared Function GetConnectionType(ByVal connStr As String) As ahUtility.ConnectionType

        If InStr(1, connStr.ToLower(CultureInfo.InvariantCulture), "oledb", vbTextCompare) <> 0 Then
            Return ahUtility.ConnectionType.CN_TYPE_OLEDB
        ElseIf InStr(1, connStr.ToLower(CultureInfo.InvariantCulture), "odbc", vbTextCompare) <> 0 Then
            Return ahUtility.ConnectionType.CN_TYPE_ODBC
        ElseIf InStr(1, connStr.ToLower(CultureInfo.InvariantCulture), "jdbc", vbTextCompare) <> 0 Then
            Return ahUtility.ConnectionType.CN_TYPE_JDBC
        ElseIf InStr(1, connStr.ToLower(CultureInfo.InvariantCulture), "server=(description=", vbTextCompare) <> 0 Then
            Return ahUtility.ConnectionType.CN_TYPE_ORACLE
        ElseIf GetDBType("", connStr) = ahUtility.DatabaseType.DB_TYPE_SQLCE Then
            Return ahUtility.ConnectionType.CN_TYPE_SQLCE
        ElseIf GetDBType("", connStr) = ahUtility.DatabaseType.DB_TYPE_MYSQL Then
            Return ahUtility.ConnectionType.CN_TYPE_MYSQL
        ElseIf GetDBType("", connStr) = ahUtility.DatabaseType.DB_TYPE_POSTGRESQL And InStr(1, connStr.ToLower(CultureInfo.InvariantCulture), "jdbc", vbTextCompare) = 0 And InStr(1, connStr.ToLower(CultureInfo.InvariantCulture), "postgresql", vbTextCompare) <> 0 Then
            Return ahUtility.ConnectionType.CN_TYPE_ODBC
        ElseIf GetDBType("", connStr) = ahUtility.DatabaseType.DB_TYPE_POSTGRESQL And InStr(1, connStr.ToLower(CultureInfo.InvariantCulture), "jdbc", vbTextCompare) = 0 Then
            Return ahUtility.ConnectionType.CN_TYPE_POSTGRESQL
        ElseIf connStr.StartsWith("Data Source=") And InStr(1, connStr.ToLower(CultureInfo.InvariantCulture), "Initial Catalog=", vbTextCompare) <> 0 Then
            Return ahUtility.ConnectionType.CN_TYPE_SQLSERVER
        Else
            Return ahUtility.ConnectionType.CN_TYPE_OLEDB
        End If

    End Function

    ''' <summary>
    ''' With neither argument it returns Nothing, which is 0 and matches no DatabaseType member. A
    ''' type name wins over the connection string, and unknown names default to SQL Server.
    ''' Otherwise the string is probed by substrings in order, the first hit wins, and SQL Server is
    ''' the fallback. InStr's position is used as a Boolean, so any match counts.
    ''' </summary>
    Public Shared Function GetDBType(Optional ByVal sDBType As String = "", Optional ByVal ConnStr As String = "") As ahUtility.DatabaseType
        If sDBType = "" And ConnStr = "" Then
            Return Nothing
        End If
        If sDBType <> "" Then
            Select Case sDBType.ToUpper(CultureInfo.InvariantCulture)
                Case "SQLCE"
                    Return DatabaseType.DB_TYPE_SQLCE
                Case "ACCESS"
                    Return DatabaseType.DB_TYPE_ACCESS
                Case "CACHE"
                    Return DatabaseType.DB_TYPE_CACHE
                Case "DB2"
                    Return DatabaseType.DB_TYPE_DB2
                Case "INFORMIX"
                    Return DatabaseType.DB_TYPE_INFORMIX
                Case "MYSQL"
                    Return DatabaseType.DB_TYPE_MYSQL
                Case "ORACLE"
                    Return DatabaseType.DB_TYPE_ORACLE
                Case "PI"
                    Return DatabaseType.DB_TYPE_PI
                Case "SAND"
                    Return DatabaseType.DB_TYPE_SAND
                Case "SQLSERVER"
                    Return DatabaseType.DB_TYPE_SQLSERVER
                Case "SYBASE"
                    Return DatabaseType.DB_TYPE_SYBASE
                Case "POSTGRESQL"
                    Return DatabaseType.DB_TYPE_POSTGRESQL
                Case "OTHER"
                    Return DatabaseType.DB_TYPE_OTHER
                Case Else
                    Return DatabaseType.DB_TYPE_SQLSERVER
            End Select
        ElseIf ConnStr <> "" Then
            If InStr(1, ConnStr, ".Jet", vbTextCompare) Then
                'changed from 'Provider' to '.Jet' to allow for multiple providers (Access 10 and 12)
                'Provider=Microsoft.Jet.OLEDB.4.0;Persist Security... 'Access 2003
                'Provider=Microsoft.ACE.OLEDB.12.0; Persist Security... 'Access 2007
                Return DatabaseType.DB_TYPE_ACCESS
            ElseIf ConnStr.ToLower(CultureInfo.InvariantCulture).IndexOf(".sdf") > -1 Then
                Return DatabaseType.DB_TYPE_SQLCE
            ElseIf InStr(1, ConnStr, ".Oracle", vbTextCompare) Then
                Return DatabaseType.DB_TYPE_ORACLE
            ElseIf InStr(1, ConnStr, "ORAOLEDB", vbTextCompare) Then
                Return DatabaseType.DB_TYPE_ORACLE
            ElseIf InStr(1, ConnStr, "MSDAORA", vbTextCompare) Then
                Return DatabaseType.DB_TYPE_ORACLE
            ElseIf InStr(1, ConnStr, "Sybase", vbTextCompare) Then
                Return DatabaseType.DB_TYPE_SYBASE
            ElseIf InStr(1, ConnStr, "SandProv", vbTextCompare) Then
                Return DatabaseType.DB_TYPE_SAND
            ElseIf ConnStr.ToLower(CultureInfo.InvariantCulture).IndexOf("sqlserver") > -1 Then
                Return DatabaseType.DB_TYPE_SQLSERVER
            ElseIf ConnStr.ToLower(CultureInfo.InvariantCulture).IndexOf("intersystems") > -1 Then
                Return DatabaseType.DB_TYPE_CACHE
            ElseIf ConnStr.ToUpper(CultureInfo.InvariantCulture).IndexOf("IBMDA400") > -1 Or ConnStr.ToUpper(CultureInfo.InvariantCulture).IndexOf("IBMDADB2") > -1 Then
                Return DatabaseType.DB_TYPE_DB2
            ElseIf ConnStr.ToUpper(CultureInfo.InvariantCulture).IndexOf("PIOLEDB") > -1 Then
                Return DatabaseType.DB_TYPE_PI
            ElseIf ConnStr.ToUpper(CultureInfo.InvariantCulture).IndexOf("IBM INFORMIX") > -1 Or ConnStr.ToUpper(CultureInfo.InvariantCulture).IndexOf("IFXOLEDBC") > -1 Then
                Return DatabaseType.DB_TYPE_INFORMIX
            ElseIf ConnStr.ToLower(CultureInfo.InvariantCulture).IndexOf("postgresql") > -1 Then
                Return DatabaseType.DB_TYPE_POSTGRESQL
            ElseIf InStr(1, ConnStr.ToLower(CultureInfo.InvariantCulture), "server=(description=", vbTextCompare) <> 0 Then
                Return DatabaseType.DB_TYPE_ORACLE
            ElseIf InStr(1, ConnStr, "MySql", vbTextCompare) Or InStr(1, ConnStr, "User=", vbTextCompare) Then
                Return DatabaseType.DB_TYPE_MYSQL
            Else
                Return DatabaseType.DB_TYPE_SQLSERVER
            End If
        End If
    End Function

    ''' <summary>
    ''' Inverse of the name branch of GetDBType: each member has a Case, and GetDBType maps each
    ''' returned name back to the same member. Values outside the enum, including 0, give SQLSERVER.
    ''' </summary>
    Public Shared Function GetDBTypeString(ByVal dbType As ahUtility.DatabaseType) As String
        Select Case dbType
            Case DatabaseType.DB_TYPE_SQLCE
                Return "SQLCE"
            Case DatabaseType.DB_TYPE_ACCESS
                Return "ACCESS"
            Case DatabaseType.DB_TYPE_CACHE
                Return "CACHE"
            Case DatabaseType.DB_TYPE_DB2
                Return "DB2"
            Case DatabaseType.DB_TYPE_INFORMIX
                Return "INFORMIX"
            Case DatabaseType.DB_TYPE_MYSQL
                Return "MYSQL"
            Case DatabaseType.DB_TYPE_ORACLE
                Return "ORACLE"
            Case DatabaseType.DB_TYPE_PI
                Return "PI"
            Case DatabaseType.DB_TYPE_SAND
                Return "SAND"
            Case DatabaseType.DB_TYPE_SQLSERVER
                Return "SQLSERVER"
            Case DatabaseType.DB_TYPE_SYBASE
                Return "SYBASE"
            Case DatabaseType.DB_TYPE_POSTGRESQL
                Return "POSTGRESQL"
            Case DatabaseType.DB_TYPE_OTHER
                Return "OTHER"
            Case Else
                Return "SQLSERVER"
        End Select
    End Function

#End Region

#Region "Service Check"

    ''' <summary>
    ''' True when the folder has _Definitions and rdServer, either as a DLL in bin or as a JAR in
    ''' WEB-INF/lib, so both the .NET and the Java layout pass.
    ''' </summary>
    Public Shared Function IsInfoApp(ByVal sPath As String) As Boolean
        If System.IO.Directory.Exists(sPath & SLASH & "_Definitions") = False Then
            Return False
        ElseIf System.IO.File.Exists(sPath & SLASH & "bin" & SLASH & "rdServer.dll") = False _
                        AndAlso _
             System.IO.File.Exists(sPath & SLASH & "WEB-INF" & SLASH & "lib" & SLASH & "rdServer.jar") = False Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds the same either-layout check for the ad hoc assembly on top of IsInfoApp.
    ''' </summary>
    Public Shared Function IsAdHocApp(ByVal sPath As String) As Boolean
        If IsInfoApp(sPath) = False Then
            Return False
        ElseIf System.IO.File.Exists(sPath & SLASH & "bin" & SLASH & "braviRen.dll") = False _
                        AndAlso _
             System.IO.File.Exists(sPath & SLASH & "WEB-INF" & SLASH & "lib" & SLASH & "braviRen.jar") = False Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Turns AppType's code into a two-letter code. 0 and any other value give an empty string, and
    ''' AppType's error message is dropped.
    ''' </summary>
    Public Shared Function ProductType(ByVal sPath As String) As String
        Dim sErrorMsg As String = ""

        Select Case AppType(sPath, sErrorMsg)
            Case 1
                Return "AH"
            Case 2
                Return "RC"
            Case 4
                Return "AL"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Classifies the folder, returning 0 when it is not usable and 1, 2 or 4 otherwise. Without
    ''' _Settings, a folder that has Empty _Settings returns 1 at once. With _Settings, the
    ''' ahMetadata connection must exist, connect and contain the Objects table, and ahMode then
    ''' picks 1, 2 or 4. If the connection works but the Objects check fails, the result is 2 when
    ''' no message was set and 0 when one was.
    ''' </summary>
    Public Shared Function AppType(ByVal sPath As String, Optional ByRef sErrorMsg As String = "") As Integer
        Dim ahSet As ahSettings
        Dim sAppPath As String

        Dim xdDoc As Xml.XmlDocument
        Dim xNode As Xml.XmlNode

        Dim sFileXML As String

        If IsInfoApp(sPath) = False Then
            Return 0
        ElseIf System.IO.File.Exists(sPath & SLASH & "bin" & SLASH & "braviRen.dll") = False _
                        AndAlso _
             System.IO.File.Exists(sPath & SLASH & "WEB-INF" & SLASH & "lib" & SLASH & "braviRen.jar") = False Then
            Return 0 'No AH dll/jar
        End If

        sFileXML = sPath & SLASH & "_Definitions" & SLASH & "_Settings.cyrefen"

        xdDoc = New Xml.XmlDocument
        If System.IO.File.Exists(sFileXML) = False Then
            'The file does not exist use empty _Setting file instead

            If System.IO.File.Exists(sPath & SLASH & "_Definitions" & SLASH & "Empty _Settings.cyrefen") = True Then
                'This is a Mission Critical
                Return 1

            Else

                Return 0
            End If
        Else
            xdDoc.Load(sFileXML)
        End If

        xNode = xdDoc.SelectSingleNode("//Setting/Connections/Connection[@ID='ahMetadata']")

        If IsNothing(xNode) Then
            sErrorMsg = "AdHoc metadata database connection was not found in _Settings.cyrefen file."
            Return 0
        End If

        ' GetInstancePhysicalPath is called before the swap, so the value put back later is the
        ' resolved path even if the cache was empty. InstancePhysicalPath points at sPath while
        ' NewSettings and the metadata checks run, and each return below restores it.
        sAppPath = ahUtility.GetInstancePhysicalPath

        ahUtility.InstancePhysicalPath = sPath

        ahSet = ahUtility.NewSettings()

        Dim sConnection As String = ahSet.MetadataConnection.ConnectionString.Trim
        If ahSet.ConnectionStatus(sConnection, sErrorMsg, ahSet.MetadataConnection.DatabaseType, ahSet.MetadataConnection.dbConnectionType) = ConnectionStatusType.CS_TYPE_CONNECT Then
            Dim dbcMetadata As DatabaseConnection = ahSet.MetadataConnection
            If IsTable(dbcMetadata, "Objects", sErrorMsg) = True Then
                ahUtility.InstancePhysicalPath = sAppPath

                'Instance
                Dim xNode2 As Xml.XmlNode
                ' ahMode on the Constants node picks the code by exact, case-sensitive value: AL
                ' gives 4 and RC gives 2. Any other value, a missing attribute or a missing node
                ' gives 1.
                xNode2 = xdDoc.SelectSingleNode("//Setting/Constants")
                If IsNothing(xNode2) Then
                    Return 1
                ElseIf Not (IsNothing(xNode2.Attributes("ahMode"))) Then
                    Select Case xNode2.Attributes("ahMode").Value
                        Case "AL"
                            Return 4
                        Case "RC"
                            Return 2
                        Case Else
                            Return 1
                    End Select
                Else
                    Return 1
                End If
            Else
                ahUtility.InstancePhysicalPath = sAppPath
                If String.IsNullOrEmpty(sErrorMsg) Then
                    Return 2 'This is not an ad hoc instance
                Else
                    Return 0
                End If
            End If
        Else
            ahUtility.InstancePhysicalPath = sAppPath
            Return 0
        End If


    End Function

    ''' <summary>
    ''' File-only version of AppType: no database is contacted. Unlike AppType, a missing _Settings
    ''' file means False even when Empty _Settings exists. A _Settings file that is not well-formed
    ''' XML makes Load throw.
    ''' </summary>
    Public Shared Function IsAdHocDir(ByVal sPath As String) As Boolean
        Dim xdDoc As Xml.XmlDocument
        Dim xNode As Xml.XmlNode
        Dim sFileXML As String

        If IsInfoApp(sPath) = False Then
            Return False
        End If

        If System.IO.File.Exists(sPath & SLASH & "bin" & SLASH & "braviRen.dll") = False _
                    AndAlso _
             System.IO.File.Exists(sPath & SLASH & "WEB-INF" & SLASH & "lib" & SLASH & "braviRen.jar") = False Then
            Return False
        End If

        sFileXML = sPath & SLASH & "_Definitions" & SLASH & "_Settings.cyrefen"
        If System.IO.File.Exists(sFileXML) = False Then Return False
        xdDoc = New Xml.XmlDocument
        xdDoc.Load(sFileXML)
        xNode = xdDoc.SelectSingleNode("//Setting/Connections/Connection[@ID='ahMetadata']")

        If IsNothing(xNode) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Checks only for the Java layout's JAR, so a .NET folder gives False.
    ''' </summary>
    Public Shared Function IsAdHocJavaDir(ByVal sPath As String) As Boolean

        If System.IO.File.Exists(sPath & SLASH & "WEB-INF" & SLASH & "lib" & SLASH & "braviRen.jar") Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads the version from the ad hoc DLL's file version as major.minor.build, without the
    ''' revision. Failing that, it reads the display-name in WEB-INF/web.xml and takes the text
    ''' starting eight characters after Version, so Name Version abc gives abc. bAdHocJava is set
    ''' only when one of the two files is found; otherwise it keeps the caller's value and an empty
    ''' string is returned.
    ''' </summary>
    Public Shared Function GetAdHocVersion(ByVal sPath As String, ByRef bAdHocJava As Boolean) As String

        Dim sFileXML As String
        Dim sVersion As String = ""

        If System.IO.File.Exists(sPath & SLASH & "bin" & SLASH & "GarlanixAdHoc.dll") Then

            sFileXML = sPath & SLASH & "bin\GarlanixAdHoc.dll"
            sVersion = FileVersionInfo.GetVersionInfo(sFileXML).FileMajorPart.ToString & "." & _
                       FileVersionInfo.GetVersionInfo(sFileXML).FileMinorPart.ToString & "." & _
                       FileVersionInfo.GetVersionInfo(sFileXML).FileBuildPart.ToString

            bAdHocJava = False

        ElseIf System.IO.File.Exists(sPath & SLASH & "WEB-INF" & SLASH & "web.xml") Then

            sFileXML = sPath & SLASH & "WEB-INF" & SLASH & "web.xml"
            Dim xdDoc As New Xml.XmlDocument
            xdDoc.Load(sFileXML)
            Dim xElement As Xml.XmlNode
            xElement = xdDoc.SelectSingleNode("/web-app/display-name")
            If Not IsNothing(xElement) Then
                Dim sTmp As String = xElement.InnerText
                sVersion = sTmp.Substring(sTmp.IndexOf("Version") + 8)
            End If

            bAdHocJava = True
        End If

        Return sVersion

    End Function
#End Region

#Region "Translation Functions"
    ''' <summary>
    ''' Turns named presets into format strings, matched case-insensitively. 2-digit place holder
    ''' gives ###,###,##0.00, so 1234.5 prints as 1,234.50 in a culture with comma groups and a dot
    ''' decimal. (none) and none clear the format, and other text is returned unchanged. Nothing is
    ''' returned as Nothing before ToLower is reached.
    ''' </summary>
    Public Shared Function TranslatedFormat(ByVal sFormat As String) As String
        If sFormat Is Nothing Then
            Return sFormat
        End If

        Dim sResult As String = sFormat
        Select Case sFormat.ToLower(CultureInfo.InvariantCulture)
            Case "2-digit place holder"
                sResult = "###,###,##0.00"
            Case "3-digit place holder"
                sResult = "###,###,##0.000"
            Case "(none)", "none"
                sResult = String.Empty
        End Select

        Return sResult
    End Function

    ''' <summary>
    ''' Casts the OleDbType to its integer and uses the Integer GetDataCategory. Numeric sorts as
    ''' numbers and DateTime as dates; every other category, including Time, Bit and GUID, sorts as
    ''' text.
    ''' </summary>
    Public Shared Function TranslateDisplayDataType(ByVal DataType As OleDbType) As IDisplayableColumn.SortType
        'Translates from OleDb data types to sort types
        'for initiation of sort in displayable column definitions
        Select Case GetDataCategory(CInt(DataType))
            Case DataCategory.Numeric
                Return IDisplayableColumn.SortType.Number
            Case DataCategory.DateTime
                Return IDisplayableColumn.SortType.Date
            Case Else
                Return IDisplayableColumn.SortType.Text
        End Select
    End Function
    ''' <summary>
    ''' Collects every character outside ASCII letters, digits and underscore and replaces each with
    ''' an underscore, then adds a leading underscore if the alias starts with a digit: 1st Qtr (%)
    ''' becomes _1st_Qtr____. Labels that differ only in such characters, like a b and a-b, get the
    ''' same alias. Accented letters are replaced too, and Nothing throws in Regex.Replace.
    ''' </summary>
    Public Shared Function ConvertColumnLabelToValidAlias(ByVal sLabel As String) As String
        Dim sAlias As String = sLabel

        Dim sInvalidCharacters As String = Regex.Replace(sLabel, "[a-zA-Z0-9_]", "")
        For Each ic As Char In sInvalidCharacters.ToCharArray
            sAlias = sAlias.Replace(ic, "_"c)
        Next

        ' The test catches any leading digit: 0 directly, and 1 to 9 because their Val is
        ' non-zero. An empty alias skips the test.
        If Not String.IsNullOrEmpty(sAlias) AndAlso (sAlias.Substring(0, 1) = "0" Or Val(sAlias.Substring(0, 1)) <> 0) Then
            sAlias = "_" & sAlias
        End If

        Return sAlias
    End Function

#End Region

End Class
