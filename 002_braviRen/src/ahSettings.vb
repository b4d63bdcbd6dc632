Imports System.Configuration
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Xml
Imports rdHash
Imports System.Data.SqlServerCe

''' <summary>
''' Caches the parsed settings in fields and keeps the whole settings document as XML text in
''' mySettings. Every read method parses that text again. Every write method edits a fresh parse,
''' stores its OuterXml back into mySettings and usually calls Save, so the file is rewritten
''' straight away. Nested helpers such as SetValue reload mySettings themselves, so a caller must
''' store its own edits into mySettings before calling them, or those edits are overwritten.
''' </summary>
<Serializable()> _
Public Class ahSettings
    ''' <summary>
    ''' mySettings is the one copy of the settings document that all getters parse and all setters
    ''' replace. It must be current before any call that reloads it.
    ''' </summary>
    Private myConnections, mySettings As String
    ''' <summary>
    ''' Both constructors build this first. CreateDatabaseConnectionFromXmlElement reads its type
    ''' and connection string when it fills in numbered source connections, so it must be assigned
    ''' before any of those are created.
    ''' </summary>
    Private myMetadataConnection As DatabaseConnection
    Private myIsLogOn As Boolean
    ''' <summary>
    ''' Holds "-1" when no LogConnectionID constant is set. Initialize then looks up a Connection
    ''' with that ID, so in practice no log connection is built.
    ''' </summary>
    Private myLogConnID As String
    Private myLogConnection As DatabaseConnection
    ''' <summary>
    ''' Only connections whose Type is in the supported list and whose ID is numeric or
    ''' ReportDatabase end up here; see the loop at the end of Initialize.
    ''' </summary>
    Private myDataSourceConnections As DatabaseConnections
    ''' <summary>
    ''' Stays Nothing unless the ExternalDefs section has every element that GetExternalDefinition
    ''' requires.
    ''' </summary>
    Private myExtDef As ExternalDefinition
    ''' <summary>
    ''' Initialize limits this to RC or AL; any other value, including an empty one, becomes AH.
    ''' </summary>
    Private myAhMode As String
    Private myAltDefFolder As String
    Private myAppPath As String
    Private myAppCode As String
    Private myWinSchedServer As String
    Private myGarlanixSchedServer As String
    ''' <summary>
    ''' Set to 1 when the SchedulingMethod constant is exactly Internal and to 0 for any other
    ''' value. It keeps its default of 1 when there is no Constants element.
    ''' </summary>
    Private mySchedulingMethod As Integer
    Private mySchedulingServer As String
    Private mySchedulerAcct As String
    ''' <summary>
    ''' Holds the decrypted password once Initialize has unwrapped a bracketed value, so it is plain
    ''' text in memory.
    ''' </summary>
    Private mySchedulerPassword As String
    Private mySavedDashPath As String
    Private myLogonFailPage As String
    Private myAuthSource As String
    Private myAuthType As String
    Private myAuthCmnd As String
    Private myLogErrors As Boolean
    Private myRedirectURL As String
    Private myReportTarget As String
    Private myShowNoAccessReports As String
    Private myUseTemplate As Boolean
    Private myRepWizType As String
    Private myColorSequence As String
    Private mySectionPreview As Boolean
    Private myReportBackupPath As String
    Private myPPTFlag As String
    Private myShowNonAskParams As Boolean
    Private myShowMaxMsg As Boolean
    Private myShowMinMsg As Boolean
    Private myEncoding As String
    Private myFormatExcel As String
    Private myRowsPerPage As String
    Private myRowsPerSubPage As String
    Private myDefaultPageSize As String
    Private myDefaultExptDate As String
    Private myRecCountPre As String
    Private myCurDF As String
    Private myIntDF As String
    Private myNumDF As String
    Private myDtTmDF As String
    Private myTmDF As String
    Private myLTDF As String

    Private myIncludeNulls As Boolean

    Private myExcelFormat As String

    ''' <summary>
    ''' Path.DirectorySeparatorChar converted to a string. It is used to build the relative path of
    ''' the settings file in Load, Save and ChangeConnectionID.
    ''' </summary>
    Private Shared SLASH As String = Path.DirectorySeparatorChar


    ''' <summary>
    ''' Read from ahUseTemplates in Initialize. Any value other than false in any case, including a
    ''' missing attribute, gives True.
    ''' </summary>
    Public ReadOnly Property UseTemplate() As Boolean
        Get
            Return myUseTemplate
        End Get
    End Property


    Public Property SectionPreview() As Boolean
        Get
            Return mySectionPreview
        End Get
        Set(ByVal value As Boolean)
            ' The cached field changes first, then SetAdHocSetting writes the attribute through
            ' SetValue, which calls Save. Setting this property therefore rewrites the settings
            ' file at once.
            mySectionPreview = value
            Me.SetAdHocSetting("ahSectionPreview", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' An empty string when the AdHoc element or its ReportWizardType attribute is missing.
    ''' </summary>
    Public ReadOnly Property ReportWizardType() As String
        Get
            Return myRepWizType
        End Get
    End Property

    Public Property ColorSequence() As String
        Get
            Return myColorSequence
        End Get
        Set(ByVal value As String)
            myColorSequence = value
            ' The value is stored verbatim under ahColorSequence in the AdHoc element and is read
            ' back unchanged on the next load.
            Me.SetAdHocSetting("ahColorSequence", value)
        End Set
    End Property

    Public Property ReportBackupPath() As String
        Get
            Return myReportBackupPath
        End Get
        Set(ByVal value As String)
            myReportBackupPath = value
            ' The attribute name has no "ah" prefix, unlike most AdHoc settings. It must stay in
            ' step with the name Initialize reads.
            Me.SetAdHocSetting("ReportBackupPath", value)
        End Set
    End Property

    Public ReadOnly Property PPTFlag() As String
        Get
            Return myPPTFlag
        End Get
    End Property

    ''' <summary>
    ''' True only when ahShowNonAskReportParams is true in any case; a missing attribute gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property ShowNonAskParams() As Boolean
        Get
            Return myShowNonAskParams
        End Get
    End Property


    Public Property ShowMaxMsg() As Boolean
        Get
            Return myShowMaxMsg
        End Get
        Set(ByVal value As Boolean)
            myShowMaxMsg = value
            ' Boolean.ToString writes True or False. Initialize treats only the exact text False
            ' as off, so values written here round-trip correctly.
            Me.SetAdHocSetting("ahShowMaxMsg", value.ToString)
        End Set
    End Property

    Public Property ShowMinMsg() As Boolean
        Get
            Return myShowMinMsg
        End Get
        Set(ByVal value As Boolean)
            myShowMinMsg = value
            ' This setting has the same write and reload rules as ShowMaxMsg, under the
            ' ahShowMinMsg attribute.
            Me.SetAdHocSetting("ahShowMinMsg", value.ToString)
        End Set
    End Property

    Public Property Encoding() As String
        Get
            Return myEncoding
        End Get
        Set(ByVal value As String)
            myEncoding = value
            ' An empty value is persisted as empty, but Initialize turns an empty ahEncoding back
            ' into utf-8 on the next load.
            Me.SetAdHocSetting("ahEncoding", value)

        End Set
    End Property


    Public Property FormatExcel() As String
        Get
            Return myFormatExcel
        End Get
        Set(ByVal value As String)
            ' The value is stored as a string and is not checked here.
            myFormatExcel = value
            Me.SetAdHocSetting("ahFormatExcel", value)

        End Set
    End Property

    Public Property ExcelFormat() As String
        Get
            Return myExcelFormat
        End Get
        Set(ByVal value As String)
            myExcelFormat = value
            ' The AdHoc attribute is written first, then SetExcelFormatAttributes writes two
            ' constants. Each of these three writes saves the file separately.
            Me.SetAdHocSetting("ahExcelFormat", value)
            ' Derives the file extension constant from the chosen format so that export code
            ' reading the constants matches this setting.
            Me.SetExcelFormatAttributes(value)
        End Set
    End Property

    Public Property RowsPerPage() As String
        Get
            Return myRowsPerPage
        End Get
        Set(ByVal value As String)
            myRowsPerPage = value
            ' The row count is kept and persisted as text with no numeric check, so callers must
            ' parse it themselves.
            Me.SetAdHocSetting("ahRowsPerPage", value)
        End Set
    End Property

    Public Property RowsPerSubPage() As String
        Get
            Return myRowsPerSubPage
        End Get
        Set(ByVal value As String)
            myRowsPerSubPage = value
            ' Persisted the same way as RowsPerPage, as unchecked text under ahRowsPerSubPage.
            Me.SetAdHocSetting("ahRowsPerSubPage", value)
        End Set
    End Property
    Public Property DefaultExptDate() As String
        Get
            Return myDefaultExptDate
        End Get
        Set(ByVal value As String)
            myDefaultExptDate = value
            ' The raw text is stored. Initialize interprets it on the next load either as a future
            ' date or as a number of days from that load; anything else leaves the default empty.
            Me.SetAdHocSetting("DefaultExptDate", value)
        End Set
    End Property

    Public Property RecCountPre() As String
        Get
            Return myRecCountPre
        End Get
        Set(ByVal value As String)
            myRecCountPre = value
            Me.SetAdHocSetting("ahRecCountPre", value)
        End Set
    End Property

    ''' <summary>
    ''' This and the next five formats are read-only. Each falls back to a built-in format name when
    ''' its AdHoc attribute is missing or empty.
    ''' </summary>
    Public ReadOnly Property CurDF() As String
        Get
            Return myCurDF
        End Get
    End Property
    Public ReadOnly Property IntDF() As String
        Get
            Return myIntDF
        End Get
    End Property
    Public ReadOnly Property NumDF() As String
        Get
            Return myNumDF
        End Get
    End Property
    Public ReadOnly Property DtTmDF() As String
        Get
            Return myDtTmDF
        End Get
    End Property
    Public ReadOnly Property TmDF() As String
        Get
            Return myTmDF
        End Get
    End Property
    Public ReadOnly Property LTDF() As String
        Get
            Return myLTDF
        End Get
    End Property
    Public Property DefaultPageSize() As String
        Get
            Return myDefaultPageSize
        End Get
        Set(ByVal value As String)
            myDefaultPageSize = value
            ' Stored as text under ahDefaultPageSize. The only default is the empty string set in
            ' Initialize.
            Me.SetAdHocSetting("ahDefaultPageSize", value)
        End Set
    End Property

    Public ReadOnly Property IsLogOn() As Boolean
        Get
            ' Derived from the LogEvents attribute of the EventLogging element when the object is
            ' built. SetLogInfo changes the file but not this cached value.
            Return myIsLogOn
        End Get
    End Property

    Public ReadOnly Property LogConnID() As String
        Get
            Return myLogConnID
        End Get
    End Property

    Public ReadOnly Property AhMode() As String
        Get
            ' One of AH, RC or AL after a full Initialize. Product returns it only for sessions
            ' marked as the ad hoc product.
            Return myAhMode
        End Get
    End Property

    Public ReadOnly Property AltDefFolder() As String
        Get
            Return myAltDefFolder
        End Get
    End Property

    ' Returns the path to the Ad Hoc product directory.
    Public ReadOnly Property AppPath() As String
        Get
            Return myAppPath
        End Get
    End Property

    ' Returns the application code.
    Public ReadOnly Property AppCode() As String
        Get
            Return myAppCode
        End Get
    End Property


    Public ReadOnly Property SchedulingMethod() As Integer
        Get
            ' 0 means the server comes from the ahSchedulingServer constant. 1 means it comes from
            ' the ServerName of the Connection whose Type is Scheduler.
            Return mySchedulingMethod
        End Get
    End Property

    Public ReadOnly Property WinSchedServer() As String
        Get
            Return myWinSchedServer
        End Get
    End Property

    Public ReadOnly Property GarlanixSchedServer() As String
        Get
            Return myGarlanixSchedServer
        End Get
    End Property

    Public ReadOnly Property SchedulingServer() As String
        Get
            ' Copies whichever of the two server fields the scheduling method picked, or is empty
            ' when neither source is present.
            Return mySchedulingServer
        End Get
    End Property

    Public ReadOnly Property SchedulerAcct() As String
        Get
            Return mySchedulerAcct
        End Get
    End Property

    Public ReadOnly Property SchedulerPassword() As String
        Get
            ' Returns the decrypted password when the stored value was wrapped in brackets, and
            ' the stored text unchanged otherwise.
            Return mySchedulerPassword
        End Get
    End Property

    Public Property SavedDashPath() As String
        Get
            Return mySavedDashPath
        End Get
        Set(ByVal value As String)
            mySavedDashPath = value
            ' This setting lives in the Constants element through SetConstant, not in the AdHoc
            ' element like the other writable properties.
            SetConstant("ahSavedDashPath", value)
        End Set
    End Property

    Public ReadOnly Property LogonFailPage() As String
        Get
            Return myLogonFailPage
        End Get
    End Property

    Public ReadOnly Property AuthSource() As String
        Get
            ' Empty when there is no Security element. IsSPAuthentication compares it to standard.
            Return myAuthSource
        End Get
    End Property

    Public ReadOnly Property AuthType() As String
        Get
            Return myAuthType
        End Get
    End Property
    Public ReadOnly Property AuthCmnd() As String
        Get
            Return myAuthCmnd
        End Get
    End Property

    Public Property ReportTarget() As String
        Get
            Return myReportTarget
        End Get
        Set(ByVal value As String)
            myReportTarget = value
            ' Any value is persisted, including an empty one, which Initialize turns back into
            ' _blank on the next load.
            SetAdHocSetting("ahReportTarget", value)
        End Set
    End Property

    Public Property ShowNoAccessReports() As String
        Get
            Return myShowNoAccessReports
        End Get
        Set(ByVal value As String)
            myShowNoAccessReports = value
            ' Stored and read back as raw text with no default.
            SetAdHocSetting("ShowNoAccessReports", value)
        End Set
    End Property

    Public Sub New()

        ' A full load: metadata, logging, paths, AdHoc options, scheduler, security and every
        ' supported source connection. It can query the metadata database for each numbered
        ' connection.
        Initialize()

    End Sub


    ''' <summary>
    ''' When bLoadMetadataOnly is True, only mySettings, myConnections and the metadata connection
    ''' are filled. Every other field keeps its type default (Nothing, False or 0), so properties
    ''' such as AuthSource return Nothing rather than an empty string.
    ''' </summary>
    Public Sub New(ByVal bLoadMetadataOnly As Boolean)

        If bLoadMetadataOnly Then
            ' Reads the settings file under the instance's physical path through FileManager in
            ' Load.
            Dim xDoc As XmlDocument = Load(ahUtility.GetInstancePhysicalPath())
            mySettings = xDoc.OuterXml

            ' The Connections element must exist. If it is missing, xNod is Nothing and the lookup
            ' for ahMetadata below raises a NullReferenceException.
            Dim xNod As XmlNode = xDoc.SelectSingleNode("//Setting/Connections")
            myConnections = xNod.OuterXml

            Dim xCons As XmlNode = xDoc.SelectSingleNode("//Setting/Constants")

            Dim metaCon As XmlElement = xNod.SelectSingleNode("Connection[@ID='ahMetadata']")
            If IsNothing(metaCon) Then
                Throw New Exception("Unable to find the ahMetadata Connection in the Settings definition file.")
            End If

            ' Passes False so no database query runs. The label and per-database constants stay
            ' unset, which the metadata connection does not need.
            myMetadataConnection = CreateDatabaseConnectionFromXmlElement(metaCon, xCons, False)

        Else
            Initialize()
        End If

    End Sub

    Private Sub Initialize()
        ' Load the _Settings.cyrefen file into xDoc.
        Dim xDoc As XmlDocument = Load(ahUtility.GetInstancePhysicalPath())
        ' Must be assigned before GetExternalDefinition and the other helpers run, because they
        ' all parse mySettings rather than xDoc.
        mySettings = xDoc.OuterXml

        Dim xnod As XmlNode = xDoc.SelectSingleNode("//Setting/Connections")
        myConnections = xnod.OuterXml

        Dim xCons As XmlNode = xDoc.SelectSingleNode("//Setting/Constants")

        ' Find the ahMetadata connection before anything else.
        ' This connection is needed by subsequent objects.
        Dim metaCon As XmlElement = xnod.SelectSingleNode("Connection[@ID='ahMetadata']")
        If IsNothing(metaCon) Then
            Throw New Exception("Unable to find the ahMetadata Connection in the Settings definition file.")
        End If
        ' The ahMetadata ID is not numeric, so even with population on, no query is made against
        ' the connection that is still being built.
        myMetadataConnection = CreateDatabaseConnectionFromXmlElement(metaCon, xCons, True)

        ' Is logging on?
        Dim elLog As XmlElement = xDoc.SelectSingleNode("//Setting/EventLogging")
        myIsLogOn = False
        If Not IsNothing(elLog) Then
            ' String.Compare with ignoreCase True returns 0 when the attribute reads True in any
            ' case, so logging turns on.
            myIsLogOn = Not String.Compare(elLog.GetAttribute("LogEvents"), "True", True) = -1
        End If

        ' Get ExternalDefinition settings if any.
        myExtDef = GetExternalDefinition()

        ' Path.
        myAltDefFolder = String.Empty
        ' Both path fields start empty so they never stay Nothing when the Path element is absent.
        ' GetAttribute also returns empty for a missing attribute.
        myAppPath = String.Empty
        Dim xePath As XmlNode = xDoc.SelectSingleNode("//Setting/Path")
        If xePath IsNot Nothing Then
            myAltDefFolder = DirectCast(xePath, XmlElement).GetAttribute("AlternativeDefinitionFolder")
            myAppPath = DirectCast(xePath, XmlElement).GetAttribute("AppPath")
        End If

        ' Product.
        myAppCode = String.Empty
        xePath = xDoc.SelectSingleNode("//Setting/Application")
        If xePath IsNot Nothing Then
            ' A missing Application element or Code attribute leaves AppCode as an empty string.
            myAppCode = DirectCast(xePath, XmlElement).GetAttribute("Code")
        End If

        ' These defaults apply when there is no AdHoc element. Inside the AdHoc block below, most
        ' fields are then overwritten from attributes, and a missing attribute yields an empty
        ' string unless a fallback follows.
        myReportTarget = "_blank"
        myShowNoAccessReports = String.Empty
        myUseTemplate = True
        myRepWizType = String.Empty
        myColorSequence = String.Empty
        mySectionPreview = True
        myReportBackupPath = String.Empty
        myPPTFlag = String.Empty
        myShowNonAskParams = False
        myShowMaxMsg = True
        myShowMinMsg = True
        myIncludeNulls = False
        myEncoding = "utf-8"
        myFormatExcel = String.Empty
        myRowsPerPage = String.Empty
        myRowsPerSubPage = String.Empty
        myDefaultPageSize = String.Empty
        myDefaultExptDate = String.Empty
        myRecCountPre = String.Empty
        myCurDF = "Currency"
        myIntDF = "#"
        myNumDF = "General Number"
        myDtTmDF = "Short Date"
        myTmDF = "Short Time"
        myLTDF = "Preserve Line Feeds"

        ' AdHoc.
        Dim sTemp As String
        Dim xlist As XmlNodeList
        Dim elem As XmlElement
        Dim xNode As XmlNode
        ' myExcelFormat is assigned only inside this block, so it stays Nothing when the AdHoc
        ' element is absent.
        xNode = xDoc.SelectSingleNode("//Setting/AdHoc")
        If Not xNode Is Nothing Then
            elem = CType(xNode, XmlElement)
            ' Figure values out and set them.
            sTemp = String.Empty

            ' ReportTarget
            myReportTarget = elem.GetAttribute("ahReportTarget")
            ' An empty target falls back to _blank so report links always open somewhere defined.
            If myReportTarget = String.Empty Then
                myReportTarget = "_blank"
            End If

            ' ShowNoAccessReports
            myShowNoAccessReports = elem.GetAttribute("ShowNoAccessReports")

            ' UseTemplate
            sTemp = elem.GetAttribute("ahUseTemplates")
            ' Comparison is case-insensitive and treats every value but false as on. For example
            ' FALSE gives False, while an empty or missing attribute gives True.
            myUseTemplate = (sTemp.ToLower(System.Globalization.CultureInfo.InvariantCulture) <> "false")

            ' ReportWizardType
            myRepWizType = elem.GetAttribute("ReportWizardType")

            ' ColorSequence
            myColorSequence = elem.GetAttribute("ahColorSequence")

            ' SectionPreview
            sTemp = elem.GetAttribute("ahSectionPreview")
            ' This follows the same rule as UseTemplate: only false in any case turns section
            ' preview off.
            mySectionPreview = (sTemp.ToLower(System.Globalization.CultureInfo.InvariantCulture) <> "false")

            ' ReportBackupPath
            myReportBackupPath = elem.GetAttribute("ReportBackupPath")

            ' PPT flag
            myPPTFlag = elem.GetAttribute("PPTFlag")

            ' ShowNonAskParams
            sTemp = elem.GetAttribute("ahShowNonAskReportParams")
            ' Opt-in flag: only true in any case enables it, so a missing attribute means False.
            myShowNonAskParams = (sTemp.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "true")

            ' ShowMaxMsg
            sTemp = elem.GetAttribute("ahShowMaxMsg")
            ' Case-sensitive and opt-out. Only the exact text False turns it off, so FALSE or
            ' false leave the message shown.
            myShowMaxMsg = (sTemp <> "False")

            ' ShowMinMsg
            sTemp = elem.GetAttribute("ahShowMinMsg")
            myShowMinMsg = (sTemp <> "False")

            ' Encoding
            myEncoding = elem.GetAttribute("ahEncoding")
            If myEncoding = String.Empty Then
                ' A missing or empty ahEncoding attribute falls back to utf-8.
                myEncoding = "utf-8"
            End If

            ' FormatExcel
            myFormatExcel = elem.GetAttribute("ahFormatExcel")

            'ExcelFormat (12.0.2 var)
            myExcelFormat = elem.GetAttribute("ahExcelFormat")

            ' RowsPerPage
            myRowsPerPage = elem.GetAttribute("ahRowsPerPage")

            ' RowsPerSubPage
            myRowsPerSubPage = elem.GetAttribute("ahRowsPerSubPage")

            ' DefaultPageSize
            myDefaultPageSize = elem.GetAttribute("ahDefaultPageSize")

            ' Default data export expiration date
            sTemp = elem.GetAttribute("DefaultExptDate")
            ' A value that parses as a date and lies in the future is kept verbatim. A value that
            ' is not a date but parses as an integer above 0 becomes that many days from now. For
            ' example 30 gives today plus 30 days as a short date string. A past date or 0 leaves
            ' the setting empty.
            If Not String.IsNullOrEmpty(sTemp) Then
                Dim bValidDate As Boolean = False
                Dim dtNow As DateTime
                Dim nExptDays As Integer = -1
                Try
                    ' Parsing uses the current culture, so the same text can be accepted or
                    ' rejected depending on the server's regional settings.
                    Dim dtExpt As DateTime = DateTime.Parse(sTemp, System.Globalization.CultureInfo.CurrentCulture)
                    bValidDate = True
                    ' A date that parses but is already past is rejected. nExptDays is still -1,
                    ' so the else branch stores nothing.
                    If DateTime.Compare(dtExpt, Now) < 0 Then bValidDate = False
                Catch ex As Exception
                    bValidDate = False
                    ' This is reached only when date parsing throws. A failed integer parse leaves
                    ' -1, which the check below ignores.
                    If Not Integer.TryParse(sTemp, nExptDays) Then
                        nExptDays = -1
                    End If
                End Try

                If bValidDate Then
                    myDefaultExptDate = sTemp
                Else
                    If nExptDays > 0 Then
                        dtNow = Now
                        Dim dtExpt As DateTime = dtNow.AddDays(nExptDays)
                        ' The stored result uses the current culture's short date format, so it
                        ' can be read back by the DateTime.Parse above on the next load.
                        myDefaultExptDate = dtExpt.ToShortDateString
                    End If
                End If
            End If

            ' Rec Count Msg Prefix
            myRecCountPre = elem.GetAttribute("ahRecCountPre")

            ' Default Formats.
            myCurDF = elem.GetAttribute("ahCurrencyDefaultFormat")
            ' Each default format falls back to a built-in format name when its attribute is
            ' missing or empty.
            If String.IsNullOrEmpty(myCurDF) Then myCurDF = "Currency"
            myIntDF = elem.GetAttribute("ahIntegerDefaultFormat")
            If String.IsNullOrEmpty(myIntDF) Then myIntDF = "#"
            myNumDF = elem.GetAttribute("ahNumericDefaultFormat")
            If String.IsNullOrEmpty(myNumDF) Then myNumDF = "General Number"
            myDtTmDF = elem.GetAttribute("ahDateTimeDefaultFormat")
            If String.IsNullOrEmpty(myDtTmDF) Then myDtTmDF = "Short Date"
            myTmDF = elem.GetAttribute("ahTimeDefaultFormat")
            If String.IsNullOrEmpty(myTmDF) Then myTmDF = "Short Time"
            myLTDF = elem.GetAttribute("ahLongTextDefaultFormat")
            If String.IsNullOrEmpty(myLTDF) Then myLTDF = "Preserve Line Feeds"

            ' Only true in any case turns on null values for fixed parameters.
            myIncludeNulls = (elem.GetAttribute("NullParameters").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "true")
        End If


        ' Are errors logged?
        Dim sError As String = String.Empty
        myRedirectURL = String.Empty
        xNode = xDoc.SelectSingleNode("//Setting/General")
        If xNode IsNot Nothing Then
            sError = DirectCast(xNode, XmlElement).GetAttribute("LogErrors")
            myRedirectURL = DirectCast(xNode, XmlElement).GetAttribute("RedirectErrorUrl")
        End If
        ' sError stays empty when the General element is missing, so error logging defaults to
        ' off.
        myLogErrors = (sError.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "true")

        ' What mode is this?
        myAhMode = "AH"
        ' Scheduler config.
        mySchedulingMethod = 1
        ' These scheduler fields are reset so they are never Nothing, even when the Constants
        ' element is absent.
        mySchedulingServer = String.Empty
        myWinSchedServer = String.Empty
        myGarlanixSchedServer = String.Empty
        mySchedulerAcct = String.Empty
        mySchedulerPassword = String.Empty
        mySavedDashPath = String.Empty


        ' Figure out what log connection to use (if any).
        myLogConnID = "-1"
        If xCons IsNot Nothing Then
            ' sError is reused here for the SchedulingMethod constant. Any value other than
            ' exactly Internal, including an empty one, selects method 0.
            sError = SimpleGetValue(xCons, "SchedulingMethod")
            If Not sError = "Internal" Then
                mySchedulingMethod = 0
                myWinSchedServer = SimpleGetValue(xCons, "ahSchedulingServer")
                mySchedulingServer = myWinSchedServer
            Else
                mySchedulingMethod = 1
                ' xnod is the Connections element. When no Connection has Type Scheduler, the
                ' scheduler server stays empty.
                Dim xNodeSchedConnection As XmlNode = xnod.SelectSingleNode("Connection[@Type='Scheduler']")
                If xNodeSchedConnection IsNot Nothing Then
                    myGarlanixSchedServer = DirectCast(xNodeSchedConnection, XmlElement).GetAttribute("ServerName")
                    mySchedulingServer = myGarlanixSchedServer
                End If
            End If
            ' Scheduler account information.
            mySchedulerAcct = DirectCast(xCons, XmlElement).GetAttribute("SchedulerAccount")
            mySchedulerPassword = DirectCast(xCons, XmlElement).GetAttribute("SchedulerPassword")

            ' A password wrapped in brackets was encrypted by SetSchedulerPassword. The Substring
            ' removes the first and last characters before decryption. For example a stored value
            ' of [abc] is decrypted from abc.
            If ((mySchedulerPassword.StartsWith("[")) And (mySchedulerPassword.EndsWith("]"))) Then
                mySchedulerPassword = cyrefenEncryption.DecryptPassword(mySchedulerPassword.Substring(1, mySchedulerPassword.Length - 2))
            End If

            myLogConnID = DirectCast(xCons, XmlElement).GetAttribute("LogConnectionID")
            ' An empty attribute becomes "-1" so the lookup below still receives a well-formed ID.
            If myLogConnID = String.Empty Then myLogConnID = "-1"
            myAhMode = DirectCast(xCons, XmlElement).GetAttribute("ahMode")
            ' This normalises the mode so ProductName and Product only ever see AH, RC or AL.
            If Not (myAhMode = "RC" Or myAhMode = "AL") Then myAhMode = "AH"

            ' Get SavedDash path if any.
            mySavedDashPath = DirectCast(xCons, XmlElement).GetAttribute("ahSavedDashPath")

        End If
        ' Get the real log connection, if it exists.
        myLogConnection = Nothing
        ' When there is no Constants element, the ID stays "-1" and this lookup normally finds
        ' nothing. In that case LogConnection stays Nothing.
        metaCon = xnod.SelectSingleNode("Connection[@ID='" & myLogConnID & "']")
        If Not IsNothing(metaCon) Then
            myLogConnection = CreateDatabaseConnectionFromXmlElement(metaCon, xCons, True)
        End If

        ' Logon.
        myAuthSource = String.Empty
        ' The logon fields start empty so IsSPAuthentication can call ToLower on them after a full
        ' load.
        myLogonFailPage = String.Empty
        myAuthType = String.Empty
        myAuthCmnd = String.Empty
        xNode = xDoc.SelectSingleNode("//Setting/Security")
        If Not xNode Is Nothing Then
            myAuthSource = DirectCast(xNode, XmlElement).GetAttribute("AuthenticationSource")
            myLogonFailPage = DirectCast(xNode, XmlElement).GetAttribute("LogonFailPage")
            ' xNode now points at the AuthenticationRule child. When it is missing, AuthType and
            ' AuthCmnd stay empty.
            xNode = xNode.SelectSingleNode("AuthenticationRule")
            If Not xNode Is Nothing Then
                myAuthType = DirectCast(xNode, XmlElement).GetAttribute("Type")
                myAuthCmnd = DirectCast(xNode, XmlElement).GetAttribute("Command")
            End If
        End If

        ' Get the source connections and create a collection of database connections.
        myDataSourceConnections = New DatabaseConnections
        ' The query starts with //, so it searches the whole document even though it is called on
        ' xnod.
        xlist = xnod.SelectNodes("//Setting/Connections/Connection")
        For Each elem In xlist
            sTemp = elem.GetAttribute("Type").ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Dim sDataSource As String = elem.GetAttribute("ConnectionString").ToLower(System.Globalization.CultureInfo.InvariantCulture)

            ' Type is compared in lower case against the supported list. The ID must be numeric or
            ' ReportDatabase in any case. For example Type=ODBC with ID=3 is added, while a Smtp
            ' or Scheduler connection is skipped.
            If (sTemp = "application" Or sTemp = "mysql" Or sTemp = "odbc" Or sTemp = "datamart" Or sTemp = "jdbc" Or sTemp = "oracle" Or sTemp = "postgresql" Or sTemp = "sqlserver") And _
                (IsNumeric(elem.GetAttribute("ID")) Or elem.GetAttribute("ID").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "reportdatabase") Then
                ' Population is on, so each numeric ID triggers a query against the metadata
                ' database for its label and per-database constants.
                myDataSourceConnections.Add(CreateDatabaseConnectionFromXmlElement(elem, xCons, True))
            End If

        Next elem


    End Sub

    Public ReadOnly Property MetadataConnection() As DatabaseConnection
        Get
            Return myMetadataConnection
        End Get
    End Property

    Public ReadOnly Property LogConnection() As DatabaseConnection
        Get
            Return myLogConnection
        End Get
    End Property

    ''' <summary>
    ''' Default indexer: settings("3") returns the source connection with that ID through
    ''' DatabaseConnections.Find.
    ''' </summary>
    Default Public ReadOnly Property SourceConnection(ByVal SelectedDBID As String) As DatabaseConnection
        Get
            Return SourceConnections.Find(SelectedDBID)
        End Get
    End Property

    Public ReadOnly Property ExtDef() As ExternalDefinition
        Get
            Return myExtDef
        End Get
    End Property

    Public ReadOnly Property ExtDefConnection() As DatabaseConnection
        Get
            ' This reads through myExtDef, so it raises a NullReferenceException when ExtDef is
            ' Nothing; callers should check ExtDef first.
            Return myExtDef.ExtDefConnection
        End Get
    End Property

    Public ReadOnly Property SourceConnections() As DatabaseConnections
        Get
            Return myDataSourceConnections
        End Get
    End Property

    Public ReadOnly Property LogonURL() As String
        Get
            ' Parsed fresh from mySettings on every read instead of being cached at load time.
            Return GetLogonURL()
        End Get
    End Property

    Public ReadOnly Property LogErrors() As Boolean
        Get
            Return myLogErrors
        End Get
    End Property
    Public ReadOnly Property RedirectErrorUrl() As String
        Get
            ' Empty when the General element or its RedirectErrorUrl attribute is missing.
            Return myRedirectURL
        End Get
    End Property

    ''' <summary>
    ''' With a DatabaseID of 0 or more, the value is read from the DB-n child of Constants, for
    ''' example DB-3. Otherwise it is read from Constants itself. A missing node or attribute gives
    ''' an empty string through SimpleGetValue.
    ''' </summary>
    Public Function GetConstant(ByVal Name As String, Optional ByVal DatabaseID As Integer = -1) As String
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)

        Dim nod As XmlNode
        If DatabaseID > -1 Then
            nod = xDoc.SelectSingleNode("//Setting/Constants/DB-" & DatabaseID)
        Else
            nod = xDoc.SelectSingleNode("//Setting/Constants")
        End If

        Return SimpleGetValue(nod, Name)
    End Function

    ' Returns the company name, default to Garlanix Analytics, Inc.
    Public Function CompanyName() As String
        Dim CompName As String = GetConstant("ahCompanyName")
        If CompName = String.Empty Then
            ' An empty or missing ahCompanyName constant falls back to a built-in name.
            Return "Garlanix Analytics, Inc."
        End If
        Return CompName
    End Function

    ' Returns the product name, default to Garlanix Ad Hoc Reporting
    Public Function ProductName(Optional ByVal P As String = "") As String
        ' A non-empty ahProductName constant always wins. Otherwise the name is chosen from the
        ' product code: RC, AL, or anything else including Nothing.
        Dim PName As String = GetConstant("ahProductName")
        If PName = String.Empty Then
            If P = "" Then
                ' When no code is passed, Product supplies it, which needs an active HTTP session.
                ' Outside a request, HttpContext.Current is Nothing and the call raises an
                ' exception.
                P = Product()
            End If
            If P = "RC" Then
                Return "Garlanix 12 Reporting Center"
            Else
                If P = "AL" Then
                    Return "Garlanix Ad Hoc Lite Reporting"
                Else
                    Return "Garlanix Ad Hoc Reporting"
                End If
            End If
        End If
        Return PName
    End Function

    ' Same as AhMode, but for other products returns nothing.
    Public Function Product() As String

        ' Will not affect other products.
        Dim amIAdHoc As Object = HttpContext.Current.Session("rdProduct")
        ' Only sessions whose rdProduct value is AdHoc get the mode. Any other session, or one
        ' without the value, gets Nothing, which ProductName treats as the default product.
        If Not IsNothing(amIAdHoc) Then
            If amIAdHoc.ToString = "AdHoc" Then
                Return myAhMode
            End If
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' The Constants and DB-n elements are created here when missing. SetValue can only create a
    ''' direct child of Setting, and CreateElement would reject a name containing a slash.
    ''' </summary>
    Public Function SetConstant(ByVal Name As String, ByVal Value As String, Optional ByVal DatabaseID As Integer = -1) As String
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)

        If DatabaseID > -1 Then
            ' Make sure the Constant and DB-number nodes exist.
            If IsNothing(xDoc.SelectSingleNode("//Setting/Constants")) Then
                xDoc.SelectSingleNode("//Setting").AppendChild(xDoc.CreateElement("Constants"))
                ' The partly updated document must be stored before SetValue runs, because
                ' SetValue parses mySettings again.
                mySettings = xDoc.OuterXml
            End If
            If IsNothing(xDoc.SelectSingleNode("//Setting/Constants/DB-" & DatabaseID)) Then
                xDoc.SelectSingleNode("//Setting/Constants").AppendChild(xDoc.CreateElement("DB-" & DatabaseID))
                mySettings = xDoc.OuterXml
            End If

            ' SetValue writes the attribute and calls Save, so every SetConstant call rewrites the
            ' settings file.
            SetValue("Constants/DB-" & DatabaseID, Name, Value)
        Else
            SetValue("Constants", Name, Value)
        End If

        ' Always returns an empty string; the result carries no status.
        Return ""
    End Function

    ''' <summary>
    ''' With a DatabaseID of 0 or more, the attribute is removed from DB-n under Constants.
    ''' RemoveValue saves the file even when nothing was removed.
    ''' </summary>
    Public Sub RemoveConstant(ByVal Name As String, Optional ByVal DatabaseID As Integer = -1)
        If DatabaseID > -1 Then
            RemoveValue("Constants/DB-" & DatabaseID, Name)
        Else
            RemoveValue("Constants", Name)
        End If
    End Sub

    ''' <summary>
    ''' Turns the EventLogging element into a DataTable by letting DataSet infer tables from the
    ''' XML. An empty DataTable is returned when the element or its LogEvent rows are missing.
    ''' </summary>
    Public Function GetLogEvents() As DataTable
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim nod As XmlNode = xDoc.SelectSingleNode("//EventLogging")
        Dim xDoc2 As XmlDocument = New XmlDocument
        Dim dt As DataTable
        If Not IsNothing(nod) Then
            xDoc2.LoadXml(nod.OuterXml)
            Dim xmlrdr As XmlNodeReader = New XmlNodeReader(xDoc2)
            Dim ds As New DataSet
            ds.ReadXml(xmlrdr)
            dt = ds.Tables("LogEvent")
            If Not IsNothing(dt) Then
                ' DataSet inference links nested elements with a relation and constraint named
                ' after the parent and child, here LogEvent and Action. Removing the constraint
                ' frees rows from that link. This line assumes an Action table exists whenever
                ' LogEvent does.
                ds.Tables("Action").Constraints.Remove("LogEvent_Action")
                Dim daKeyCol(0) As DataColumn
                daKeyCol(0) = dt.Columns("EventName")
                ' Making EventName the primary key lets callers look rows up by event name with
                ' Rows.Find.
                dt.PrimaryKey = daKeyCol
            Else
                dt = New DataTable
            End If
        Else
            dt = New DataTable
        End If
        Return dt
    End Function

    ''' <summary>
    ''' The supplied element replaces the existing EventLogging element. Its LogEvents attribute is
    ''' set from the old element, so this method never changes the on/off state, and the caller's
    ''' element is modified.
    ''' </summary>
    Public Sub SaveLogEvents(ByRef ele As XmlElement)
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim xnode As XmlNode = xDoc.SelectSingleNode("//EventLogging")
        ' Assigning an XmlNode to XmlElement relies on an implicit narrowing conversion; Nothing
        ' passes through when the element is missing.
        Dim elem As XmlElement = xnode
        If Not IsNothing(elem) Then
            ' The comparison is case-sensitive, so only the exact text True keeps logging on. For
            ' example true is saved as False.
            If String.Compare(elem.GetAttribute("LogEvents"), "True") = 0 Then
                ele.SetAttribute("LogEvents", "True")
            Else
                ele.SetAttribute("LogEvents", "False")
            End If
            xnode.ParentNode.RemoveChild(xnode)
        Else
            ele.SetAttribute("LogEvents", "False")
        End If
        xnode = xDoc.SelectSingleNode("//Setting")
        ' ImportNode copies the clone into this document, because a node from another XmlDocument
        ' cannot be appended directly. The element is added as the last child of Setting.
        xnode.AppendChild(xDoc.ImportNode(ele.Clone, True))
        mySettings = xDoc.OuterXml
        Save()
    End Sub

    ''' <summary>
    ''' Not cached: this is read from mySettings on every call, so it reflects writes made after
    ''' construction. Only true in any case enables the filter.
    ''' </summary>
    Public ReadOnly Property UseRequestFilter() As Boolean
        Get
            Dim xDoc As XmlDocument = New XmlDocument
            xDoc.LoadXml(mySettings)
            Dim bInsertReqFilter As Boolean = False
            Dim xNode As XmlNode = xDoc.SelectSingleNode("//Setting/AdHoc")
            If xNode IsNot Nothing Then
                Dim sTemp As String = DirectCast(xNode, XmlElement).GetAttribute("InsertRequestFilter").ToLower(System.Globalization.CultureInfo.InvariantCulture)
                bInsertReqFilter = (sTemp = "true")
            End If

            Return bInsertReqFilter
        End Get
    End Property

    Public ReadOnly Property IncludeNullsInFixedParameters() As Boolean
        Get
            Return myIncludeNulls
        End Get
    End Property

    ''' <summary>
    ''' Returns a fresh parse on each call. Edits to the returned document do not change mySettings
    ''' or the file.
    ''' </summary>
    Friend ReadOnly Property SettingsXML() As XmlDocument
        Get
            Dim xd As XmlDocument = New XmlDocument
            xd.LoadXml(mySettings)
            Return xd
        End Get
    End Property


    ''' <summary>
    ''' Throws when no Connection has the ID. Otherwise builds a fully populated connection, which
    ''' may query the metadata database for a numeric ID.
    ''' </summary>
    Public Function GetConnectionFromID(ByVal ConnID As String) As DatabaseConnection
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim xele As XmlElement = xDoc.SelectSingleNode("//Setting/Connections/Connection[@ID='" & ConnID & "']")
        If IsNothing(xele) Then
            Throw New Exception("Unable to find the " & ConnID & " Connection in the Settings definition file.")
        End If
        Dim xnod As XmlNode = xDoc.SelectSingleNode("//Setting/Constants")
        Return CreateDatabaseConnectionFromXmlElement(xele, xnod, True)
    End Function

    Public Function GetConnectionStringFromID(ByVal ConnID As String) As String
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim xele As XmlElement = xDoc.SelectSingleNode("//Setting/Connections/Connection[@ID='" & ConnID & "']")
        If IsNothing(xele) Then
            Throw New Exception("Unable to find the " & ConnID & " Connection in the Settings definition file.")
        End If
        Dim xnod As XmlNode = xDoc.SelectSingleNode("//Setting/Constants")
        ' This builds the full connection object, including any metadata query, only to return its
        ' resolved connection string, with session tokens already substituted.
        Return CreateDatabaseConnectionFromXmlElement(xele, xnod, True).ConnectionString
    End Function

    Public Function GetDatabaseConnectionFromXmlElement(ByRef xmlConnection As XmlElement) As Object

        ' Passes no constants and turns population off, so the result has its connection string
        ' and type but no label or per-database flags.
        Return CreateDatabaseConnectionFromXmlElement(xmlConnection, Nothing, False)

    End Function

    ''' <summary>
    ''' Turns a Connection element into a DatabaseConnection. ActualConnectionString keeps the
    ''' stored or assembled text, while ConnectionString holds what is used to connect, with session
    ''' tokens resolved. When bPopulateSettings is True, numbered connections are also enriched from
    ''' the metadata database and from their DB-n constants.
    ''' </summary>
    Private Function CreateDatabaseConnectionFromXmlElement(ByVal xmlConnection As XmlElement, _
                                                            ByVal nodConstants As XmlNode, _
                                                            ByVal bPopulateSettings As Boolean) As DatabaseConnection

        Dim sID As String
        Dim dbcon As New DatabaseConnection

        sID = xmlConnection.GetAttribute("ID")
        dbcon.ID = xmlConnection.GetAttribute("ID")

        ' With Tokenized set to exactly True, the type-specific attribute named by the Type holds
        ' a complete string that may contain @Session.name~ tokens. Otherwise the string is built
        ' from separate attributes in the else branch.
        If xmlConnection.GetAttribute("Tokenized") = "True" Then
            Dim x As String = ""
            Dim tokenized As Boolean

            Select Case xmlConnection.GetAttribute("Type").ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Case "mysql"
                    dbcon.dbConnectionType = ahUtility.ConnectionType.CN_TYPE_MYSQL
                    x = xmlConnection.GetAttribute("MySqlConnectionString")
                Case "oracle"
                    dbcon.dbConnectionType = ahUtility.ConnectionType.CN_TYPE_ORACLE
                    x = xmlConnection.GetAttribute("OracleConnectionString")
                Case "postgresql"
                    dbcon.dbConnectionType = ahUtility.ConnectionType.CN_TYPE_POSTGRESQL
                    x = xmlConnection.GetAttribute("PostgreSQLConnectionString")
                Case "sqlserver"
                    dbcon.dbConnectionType = ahUtility.ConnectionType.CN_TYPE_SQLSERVER
                    x = xmlConnection.GetAttribute("SqlServerConnectionString")
                Case "datamart"
                    dbcon.ConnectionTypeString = "ODBC"
                    ' A datamart connection is always ODBC with a fixed driver, namespace and
                    ' port. Only the server, user and password come from attributes, and x stays
                    ' empty.
                    dbcon.ConnectionString = "Driver=InterSystems ODBC; Server = " & xmlConnection.GetAttribute("ServerName") & "; Port = 1972; Namespace = CYREFEN; User ID = " & xmlConnection.GetAttribute("UserID") & "; Password = " & xmlConnection.GetAttribute("Password") & ";"
                    dbcon.AdHocDBType = "CACHE"
                Case Else
                    dbcon.ConnectionTypeString = xmlConnection.GetAttribute("Type")
            End Select

            tokenized = False

            ' we don't want to tokenize an empty connectionstring that was determined by driver type and script pwd
            If x = "" Then x = xmlConnection.GetAttribute("ConnectionString")
            ' The unresolved text is kept so that code writing the settings back can preserve the
            ' tokens rather than one session's values.
            dbcon.ActualConnectionString = x
            dbcon.ConnectionString = ResolveConnectionStringTokens(x, tokenized)
            dbcon.AdHocDBType = xmlConnection.GetAttribute("ahDBType")
            dbcon.IsTokenized = tokenized  'used by updater, connstr would not resolve if tokens were removed

        Else
            If xmlConnection.GetAttribute("Type").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "mysql" Then
                ' MySql type connection
                Dim sConStr As String = ""
                Dim sPort As String = ""
                ' A missing MySqlPort gives the default port 3306.
                If xmlConnection.GetAttribute("MySqlPort").Length = 0 Then
                    sPort = "3306"
                Else
                    sPort = xmlConnection.GetAttribute("MySqlPort")
                End If

                ' For example user u, password p, server s and database d with no port give
                ' User=u;Password=p;Server=s;Database=d;Port=3306;
                sConStr = "User=" & xmlConnection.GetAttribute("MySqlUser") & ";Password=" & xmlConnection.GetAttribute("MySqlPassword") & ";Server=" & xmlConnection.GetAttribute("MySqlServer") & ";Database=" & xmlConnection.GetAttribute("MySqlDatabase") & ";Port=" & sPort & ";"

                ' Add on MySqlParams
                Dim nodeParams As XmlNode = xmlConnection.SelectSingleNode("MySqlParams")
                If Not IsNothing(nodeParams) Then
                    ' Every attribute of a MySqlParams child is appended as name=value;, so extra
                    ' driver options can be added without code changes. The same pattern is used
                    ' for the other built-in types.
                    For Each xattrib As XmlAttribute In nodeParams.Attributes
                        sConStr = sConStr & xattrib.Name & "=" & xattrib.Value & ";"
                    Next
                End If
                dbcon.dbConnectionType = ahUtility.ConnectionType.CN_TYPE_MYSQL
                dbcon.ActualConnectionString = sConStr
                dbcon.ConnectionString = sConStr
                dbcon.AdHocDBType = xmlConnection.GetAttribute("ahDBType")
            Else
                If xmlConnection.GetAttribute("Type").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "oracle" Then
                    ' Oracle type connection
                    Dim sConStr As String = ""
                    Dim sb As StringBuilder = New StringBuilder
                    Dim sProt As String = ""
                    Dim sPort As String = ""
                    ' Protocol defaults to TCP and port to 1521 when their attributes are empty.
                    If xmlConnection.GetAttribute("OracleProtocol").Length = 0 Then
                        sProt = "TCP"
                    Else
                        sProt = xmlConnection.GetAttribute("OracleProtocol")
                    End If
                    If xmlConnection.GetAttribute("OraclePort").Length = 0 Then
                        sPort = "1521"
                    Else
                        sPort = xmlConnection.GetAttribute("OraclePort")
                    End If

                    ' ORACLE
                    sb.Append("SERVER=(DESCRIPTION=(ADDRESS=")
                    If sProt.Length > 0 Then sb.Append(String.Format("(PROTOCOL={0})", sProt))
                    sb.Append(String.Format("(HOST={0})", xmlConnection.GetAttribute("OracleServer")))
                    If sPort.Length > 0 Then sb.Append(String.Format("(PORT={0})", sPort))
                    sb.Append(")")
                    If xmlConnection.GetAttribute("OracleDatabase").Length > 0 Then sb.Append(String.Format("(CONNECT_DATA=(SERVICE_NAME={0}))", xmlConnection.GetAttribute("OracleDatabase")))
                    sb.Append(");")
                    If xmlConnection.GetAttribute("OracleUser").Length > 0 Then sb.Append(String.Format("uid={0};", xmlConnection.GetAttribute("OracleUser")))
                    If xmlConnection.GetAttribute("OraclePassword").Length > 0 Then sb.Append(String.Format("pwd={0};", xmlConnection.GetAttribute("OraclePassword")))
                    ' With protocol TCP, host h, port 1521, service db, user u and password p, the
                    ' result is
                    ' SERVER=(DESCRIPTION=(ADDRESS=(PROTOCOL=TCP)(HOST=h)(PORT=1521))(CONNECT_DATA=(SERVICE_NAME=db)));uid=u;pwd=p;
                    sConStr = sb.ToString

                    ' Add on OracleParams
                    Dim nodeParams As XmlNode = xmlConnection.SelectSingleNode("OracleParams")
                    If Not IsNothing(nodeParams) Then
                        For Each xattrib As XmlAttribute In nodeParams.Attributes
                            sConStr = sConStr & xattrib.Name & "=" & xattrib.Value & ";"
                        Next
                    End If

                    dbcon.dbConnectionType = ahUtility.ConnectionType.CN_TYPE_ORACLE
                    dbcon.ActualConnectionString = sConStr
                    dbcon.ConnectionString = sConStr
                    dbcon.AdHocDBType = xmlConnection.GetAttribute("ahDBType")
                Else
                    If xmlConnection.GetAttribute("Type").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "postgresql" Then
                        ' PostgreSQL type connection
                        Dim sConStr As String = ""

                        ' Each PostgreSQL part is added only when present, with no defaults. For
                        ' example server s, port 5432 and database d with no user or password give
                        ' Server=s;Port=5432;Database=d;
                        If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("PostgreSQLServer")) Then
                            sConStr = sConStr & "Server=" & xmlConnection.GetAttribute("PostgreSQLServer") & ";"
                        End If

                        If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("PostgreSQLPort")) Then
                            sConStr = sConStr & "Port=" & xmlConnection.GetAttribute("PostgreSQLPort") & ";"
                        End If

                        If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("PostgreSQLDatabase")) Then
                            sConStr = sConStr & "Database=" & xmlConnection.GetAttribute("PostgreSQLDatabase") & ";"
                        End If

                        If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("PostgreSQLUser")) Then
                            sConStr = sConStr & "User Id=" & xmlConnection.GetAttribute("PostgreSQLUser") & ";"
                        End If

                        If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("PostgreSQLPassword")) Then
                            sConStr = sConStr & "Password=" & xmlConnection.GetAttribute("PostgreSQLPassword") & ";"
                        End If

                        ' Add on PostgreSQLParams
                        Dim nodeParams As XmlNode = xmlConnection.SelectSingleNode("PostgreSQLParams")
                        If Not IsNothing(nodeParams) Then
                            For Each xattrib As XmlAttribute In nodeParams.Attributes
                                sConStr = sConStr & xattrib.Name & "=" & xattrib.Value & ";"
                            Next
                        End If

                        dbcon.dbConnectionType = ahUtility.ConnectionType.CN_TYPE_POSTGRESQL
                        dbcon.ActualConnectionString = sConStr
                        dbcon.ConnectionString = sConStr
                        dbcon.AdHocDBType = xmlConnection.GetAttribute("ahDBType")
                    Else
                        If xmlConnection.GetAttribute("Type").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "sqlserver" Then
                            ' SqlServer type connection
                            Dim sConStr As String
                            Dim sPort As String = xmlConnection.GetAttribute("SqlServerPort")
                            ' Without a port, Data Source holds only the server. With a port, it
                            ' becomes server,port. For example server s and port 1444 give Data
                            ' Source=s,1444;Initial Catalog=... with user and password following.
                            If sPort.Length = 0 Then
                                ' Old style connection.
                                sConStr = "Data Source=" & xmlConnection.GetAttribute("SqlServer") & ";Initial Catalog=" & xmlConnection.GetAttribute("SqlServerDatabase") & ";User Id=" & xmlConnection.GetAttribute("SqlServerUser") & ";Password=" & xmlConnection.GetAttribute("SqlServerPassword") & ";"
                            Else
                                ' New style port enabled connection.
                                sConStr = "Data Source=" & xmlConnection.GetAttribute("SqlServer") & "," & sPort & ";Initial Catalog=" & xmlConnection.GetAttribute("SqlServerDatabase") & ";User Id=" & xmlConnection.GetAttribute("SqlServerUser") & ";Password=" & xmlConnection.GetAttribute("SqlServerPassword") & ";"
                            End If
                            ' Add on SqlServerParams
                            Dim nodeParams As XmlNode = xmlConnection.SelectSingleNode("SqlServerParams")
                            If Not IsNothing(nodeParams) Then
                                For Each xattrib As XmlAttribute In nodeParams.Attributes
                                    sConStr = sConStr & xattrib.Name & "=" & xattrib.Value & ";"
                                Next
                            End If

                            dbcon.dbConnectionType = ahUtility.ConnectionType.CN_TYPE_SQLSERVER
                            dbcon.ActualConnectionString = sConStr
                            dbcon.ConnectionString = sConStr
                            dbcon.AdHocDBType = xmlConnection.GetAttribute("ahDBType")

                        ElseIf xmlConnection.GetAttribute("Type").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "datamart" Then
                            dbcon.ConnectionTypeString = "ODBC"
                            dbcon.ConnectionString = "Driver=InterSystems ODBC; Server = " & xmlConnection.GetAttribute("ServerName") & "; Port = 1972; Namespace = CYREFEN; User ID = " & xmlConnection.GetAttribute("UserID") & "; Password = " & xmlConnection.GetAttribute("Password") & ";"
                            dbcon.AdHocDBType = "CACHE"
                        Else
                            ' Any other type, such as ODBC, JDBC or Application, takes its
                            ' connection string verbatim from ConnectionString after resolving
                            ' session tokens.
                            Dim tokenized As Boolean = False
                            dbcon.ConnectionTypeString = xmlConnection.GetAttribute("Type")
                            dbcon.ActualConnectionString = xmlConnection.GetAttribute("ConnectionString")
                            dbcon.ConnectionString = ResolveConnectionStringTokens(xmlConnection.GetAttribute("ConnectionString"), tokenized)
                            dbcon.AdHocDBType = xmlConnection.GetAttribute("ahDBType")
                            dbcon.IsTokenized = tokenized  'used by updater, connstr would not resolve if tokens were removed
                        End If
                    End If
                End If
            End If
        End If

        ' Update object from the _Settings.xml file.
        If bPopulateSettings Then
            ' Population applies only to the database types that can appear as source connections.
            ' Other types such as Smtp or Scheduler return the bare object.
            Select Case xmlConnection.GetAttribute("Type").ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Case "application", "mysql", "datamart", "odbc", "jdbc", "oracle", "postgresql", "sqlserver"
                    ' To eliminate references to connections which are possibly gone in upgrades.
                    If IsNumeric(xmlConnection.GetAttribute("ID")) Then
                        Dim connType As ahUtility.ConnectionType = myMetadataConnection.dbConnectionType
                        ' Empty credential pairs are stripped from the metadata connection string
                        ' before connecting, so the driver does not receive blank User Id and
                        ' Password fields.
                        Dim newstring As String = myMetadataConnection.ConnectionString.Replace("User Id=;Password=;", "")
                        Dim cn As New ahConnection(newstring, connType)
                        Try
                            cn.Open()
                            Try
                                Dim sQuery As String
                                Dim cm As ahCommand
                                Dim da As ahDataAdapter
                                Dim dt As DataTable

                                ' The ID is numeric at this point, because of the IsNumeric check
                                ' above, so it is concatenated directly into the query.
                                sQuery = "SELECT * FROM SourceDatabase WHERE DatabaseID = " & dbcon.ID
                                cm = New ahCommand(sQuery, cn)
                                da = New ahDataAdapter(connType, cm)
                                dt = New DataTable("Database")
                                da.ahFill(dt)

                                ' Rows.Count converts to True when it is non-zero. Without a
                                ' matching SourceDatabase row, the label and flags stay unset.
                                If dt.Rows.Count Then
                                    dbcon.Label = dt.Rows(0).Item("Description").ToString

                                    ' The per-database settings live in the DB-n child of
                                    ' Constants. With no constants node, SimpleGetValue returns
                                    ' empty strings and every flag takes its default.
                                    Dim selConsts As XmlNode = If(nodConstants IsNot Nothing, nodConstants.SelectSingleNode("DB-" & dbcon.ID), Nothing)
                                    dbcon.NonSelectFlag = (Me.SimpleGetValue(selConsts, "AllowNonSelect").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "true")
                                    ' Opt-out flag: anything but false keeps broken-subscription
                                    ' email on. The flags around it are opt-in and need true.
                                    dbcon.SubscriptionEmail = (Me.SimpleGetValue(selConsts, "ahSendBrokenSubscriptionEmail").ToLower(System.Globalization.CultureInfo.InvariantCulture) <> "false")
                                    dbcon.SchedulingFlag = (Me.SimpleGetValue(selConsts, "Scheduling").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "true")
                                    dbcon.ArchivalFlag = (Me.SimpleGetValue(selConsts, "Archival").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "true")
                                    dbcon.AutoArchive = (Me.SimpleGetValue(selConsts, "AutoArchive").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "true")
                                    dbcon.ArchivePhysicalPath = Me.SimpleGetValue(selConsts, "ArchivePhysicalPath")
                                    dbcon.ArchiveWebPath = Me.SimpleGetValue(selConsts, "ArchiveWebPath")
                                    dbcon.ArchiveFormat = Me.SimpleGetValue(selConsts, "ArchiveFormat")
                                    dbcon.PreviewMethod = Me.SimpleGetValue(selConsts, "PreviewMethod")
                                    dbcon.PreviewAttribute = Me.SimpleGetValue(selConsts, "PreviewAttribute")

                                    ' An empty or missing DataPreview constant falls back to
                                    ' Always.
                                    Dim sTemp As String = Me.SimpleGetValue(selConsts, "DataPreview")
                                    If String.IsNullOrEmpty(sTemp) Then
                                        sTemp = "Always"
                                    End If
                                    dbcon.ShowDataPreviews = sTemp

                                    sTemp = xmlConnection.GetAttribute("CommandTimeOut")
                                    If String.IsNullOrEmpty(sTemp) Then
                                        sTemp = "90"
                                    End If
                                    ' A missing CommandTimeOut gives 90. A non-numeric value makes
                                    ' CInt throw, which the inner Catch turns into a label equal
                                    ' to the ID.
                                    dbcon.CommandTimeOut = CInt(sTemp)

                                    sTemp = xmlConnection.GetAttribute("ahUseANSI")
                                    If String.IsNullOrEmpty(sTemp) Then
                                        sTemp = "False"
                                    End If
                                    ' Case-sensitive: only the exact text True enables ANSI.
                                    dbcon.UseANSI = (sTemp = "True")
                                End If
                            Catch ex As Exception
                                ' Any failure while querying or reading the row leaves the
                                ' connection usable but labelled with its ID.
                                dbcon.Label = dbcon.ID
                            Finally
                                cn.Close()
                            End Try
                        Catch ex As Exception
                            ' A failure to open the metadata connection is swallowed. The
                            ' connection is still returned, without a label or per-database
                            ' settings.
                            Dim eL As Exception = ex
                        End Try
                    Else
                        ' Adds reportdatabase in case it was somehow left out.
                        If xmlConnection.GetAttribute("Type").ToLower(System.Globalization.CultureInfo.InvariantCulture) = "application" Then
                            ' A non-numeric Application connection keeps its own ID and gets a
                            ' label only when its ID is exactly ReportDatabase.
                            If dbcon.ID = "ReportDatabase" Then
                                dbcon.ID = "ReportDatabase"
                                dbcon.Label = "ReportDatabase"
                            End If
                        End If
                    End If
            End Select
        End If

        Return dbcon

    End Function

    ''' <summary>
    ''' Returns INVALID for a blank string and CONNECT when a connection opens. When an error
    ''' mentions Upgrade(), it upgrades a SQL Server Compact file and tries once more; otherwise it
    ''' returns NOCONNECT. Message is cleared on success and holds the error text on failure. dbType
    ''' is not read.
    ''' </summary>
    Public Function ConnectionStatus(ByVal ConnectionString As String, ByRef Message As String, ByVal dbType As ahUtility.DatabaseType, ByVal connType As ahUtility.ConnectionType) As ahUtility.ConnectionStatusType


        ' We don't want to store empty strings.
        If Len(Trim(ConnectionString)) > 0 Then

            ' JDBC connection string test.
            If connType = ahUtility.ConnectionType.CN_TYPE_JDBC Then
                ' JDBC strings cannot be opened through ahConnection, so a separate test handles
                ' them and sets Message itself.
                Return ahUtility.TestJDBCConnection(ConnectionString, Message)
            End If

            Dim cn As ahConnection = Nothing
            Try
                cn = New ahConnection(ConnectionString, connType)
                cn.ConnectionString = ConnectionString
                cn.Open()
                Message = ""
                Return ahUtility.ConnectionStatusType.CS_TYPE_CONNECT
            Catch ex As Exception
                Dim cStatus As ahUtility.ConnectionStatusType
                ' An error text containing Upgrade() is taken as a database file that needs
                ' upgrading. SqlCeEngine.Upgrade converts it in place and the same connection
                ' object is opened again.
                If ex.Message.Contains("Upgrade()") Then
                    ' Try an upgrade if it happens.
                    Try
                        Using se As SqlCeEngine = New SqlCeEngine
                            se.LocalConnectionString = ConnectionString
                            se.Upgrade()
                        End Using
                        ' Try it again.
                        cn.Open()
                        cStatus = ahUtility.ConnectionStatusType.CS_TYPE_CONNECT
                        Message = ""
                    Catch ex2 As Exception
                        cStatus = ahUtility.ConnectionStatusType.CS_TYPE_NOCONNECT
                    End Try
                Else
                    cStatus = ahUtility.ConnectionStatusType.CS_TYPE_NOCONNECT
                End If
                ' The message reports the original exception, not the one from the failed retry.
                If cStatus <> ahUtility.ConnectionStatusType.CS_TYPE_CONNECT Then
                    Message = "Unable to connect to the database.  " & vbCrLf & ex.Message
                End If
                Return cStatus
            Finally
                If Not IsNothing(cn) Then
                    If cn.State = ConnectionState.Open Then cn.Close()
                End If
            End Try
        Else
            ' Whitespace-only strings count as blank because of the Trim above.
            Message = "Connection string is blank."
            Return ahUtility.ConnectionStatusType.CS_TYPE_INVALID
        End If


    End Function
    ''' <summary>
    ''' Handles connections to both databases and mail servers.
    ''' </summary>
    ''' <param name="ConnectionString"></param>
    ''' <param name="ConnID"></param>
    ''' <param name="Label"></param>
    ''' <param name="dbType"></param>
    ''' <param name="connType"></param>
    ''' <param name="nCmdTimeout">Command timeout (optional)</param>
    ''' <param name="bUseANSI">Whether ANSI is turned on (optional)</param>
    ''' <remarks></remarks>
    Public Sub SaveConnectionWithID(ByVal ConnectionString As String, ByVal ConnID As String, ByVal Label As String, _
                                    ByVal dbType As ahUtility.DatabaseType, ByVal connType As ahUtility.ConnectionType, _
                                    Optional ByVal nCmdTimeout As Integer = -1, Optional ByVal bUseANSI As Boolean = False)
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)

        ' Get the Connection element.
        Dim xele As XmlElement = xDoc.SelectSingleNode("//Setting/Connections/Connection[@ID='" & ConnID & "']")
        ' The AdHoc element is looked up only because the Cache, Sybase and DB2 branches turn off
        ' ahUseActiveSQL on it. For those types it must exist.
        Dim xeleAdHoc As XmlElement = xDoc.SelectSingleNode("//Setting/AdHoc")

        ' Create it if it doesn't exist.
        If IsNothing(xele) Then
            Dim xeleConnections As XmlElement = xDoc.SelectSingleNode("//Setting/Connections")
            If IsNothing(xeleConnections) Then
                Throw New Exception("Unable to find the //Setting/Connections element.")
            End If
            ' New connections are appended with only an ID. The attributes below fill in the rest.
            xele = xeleConnections.AppendChild(xDoc.CreateElement("Connection"))
            xele.SetAttribute("ID", ConnID)
        End If

        ' Set/Remove elements dependending upon whether it's an SQL or JDBC connection.
        xele.SetAttribute("Label", Label)
        xele.SetAttribute("ahDBType", ahUtility.GetDBTypeString(dbType))

        ' ahUseANSI is written only for Oracle databases and removed for every other type,
        ' matching CreateDatabaseConnectionFromXmlElement, which reads it with a default of False.
        If dbType = ahUtility.DatabaseType.DB_TYPE_ORACLE Then
            xele.SetAttribute("ahUseANSI", bUseANSI.ToString)
        Else
            xele.RemoveAttribute("ahUseANSI") ''ahUseANSI only for oracle
        End If

        ' Set the command timeout only if one was given.
        If nCmdTimeout > 0 Then
            ' When no timeout is given, any existing CommandTimeOut is kept instead of being
            ' cleared.
            xele.SetAttribute("CommandTimeOut", nCmdTimeout.ToString)
        End If

        ' --- Strip out the values from ConnectionString and put connectionString value here.
        xele.RemoveAttribute("ConnectionString")

        ' MySql
        xele.RemoveAttribute("MySqlUser")
        ' All type-specific attributes are cleared before the branches below, so switching a
        ' connection from one type to another leaves no stale fields. Each branch then writes only
        ' its own set.
        xele.RemoveAttribute("MySqlPassword")
        xele.RemoveAttribute("MySqlServer")
        xele.RemoveAttribute("MySqlDatabase")
        xele.RemoveAttribute("MySqlPort")
        ' Oracle
        xele.RemoveAttribute("OracleProtocol")
        xele.RemoveAttribute("OraclePort")
        xele.RemoveAttribute("OracleServer")
        xele.RemoveAttribute("OracleDatabase")
        xele.RemoveAttribute("OracleUser")
        xele.RemoveAttribute("OraclePassword")
        ' PostgreSQL
        xele.RemoveAttribute("PostgreSQLDatabase")
        xele.RemoveAttribute("PostgreSQLServer")
        xele.RemoveAttribute("PostgreSQLUser")
        xele.RemoveAttribute("PostgreSQLPassword")
        xele.RemoveAttribute("PostgreSQLPort")
        ' SqlServer
        xele.RemoveAttribute("SqlServer")
        xele.RemoveAttribute("SqlServerDatabase")
        xele.RemoveAttribute("SqlServerUser")
        xele.RemoveAttribute("SqlServerPassword")
        xele.RemoveAttribute("SqlServerPort")

        ' Extract user and password into appropriate column.
        If connType = ahUtility.ConnectionType.CN_TYPE_MYSQL Then
            Dim sTemp As String
            Dim n1, n2 As Integer
            ' A trailing semicolon is added so the last key's value can be cut up to the next
            ' semicolon.
            If Not ConnectionString.EndsWith(";") Then ConnectionString &= ";"
            n1 = ConnectionString.IndexOf("User=")
            If n1 >= 0 Then
                n2 = ConnectionString.IndexOf(";", n1)
                ' Each key is found with a case-sensitive search, and its value runs from just
                ' after the key up to the next semicolon. For example, in User=u;Password=p; User=
                ' is at 0, the semicolon is at 6, and Substring(5, 1) gives u.
                sTemp = ConnectionString.Substring(n1 + 5, n2 - n1 - 5)
            Else
                sTemp = ""
            End If
            xele.SetAttribute("MySqlUser", sTemp)

            n1 = ConnectionString.IndexOf("Password=")
            If n1 >= 0 Then
                n2 = ConnectionString.IndexOf(";", n1)
                sTemp = ConnectionString.Substring(n1 + 9, n2 - n1 - 9)
            Else
                sTemp = ""
            End If
            xele.SetAttribute("MySqlPassword", sTemp)

            ' The searches are plain substring matches, so Server= is found wherever it first
            ' appears in the string. A missing key stores an empty attribute.
            n1 = ConnectionString.IndexOf("Server=")
            If n1 >= 0 Then
                n2 = ConnectionString.IndexOf(";", n1)
                sTemp = ConnectionString.Substring(n1 + 7, n2 - n1 - 7)
            Else
                sTemp = ""
            End If
            xele.SetAttribute("MySqlServer", sTemp)

            n1 = ConnectionString.IndexOf("Database=")
            If n1 >= 0 Then
                n2 = ConnectionString.IndexOf(";", n1)
                sTemp = ConnectionString.Substring(n1 + 9, n2 - n1 - 9)
            Else
                sTemp = ""
            End If
            xele.SetAttribute("MySqlDatabase", sTemp)

            n1 = ConnectionString.IndexOf("Port=")
            If n1 >= 0 Then
                n2 = ConnectionString.IndexOf(";", n1)
                sTemp = ConnectionString.Substring(n1 + 5, n2 - n1 - 5)
            Else
                sTemp = ""
            End If
            xele.SetAttribute("MySqlPort", sTemp)

            ' The Type is rewritten so CreateDatabaseConnectionFromXmlElement rebuilds the string
            ' from the separate MySQL attributes on the next load.
            xele.SetAttribute("Type", "MySql")

        Else
            If connType = ahUtility.ConnectionType.CN_TYPE_ORACLE Then
                Dim sTemp As String
                Dim n1, n2 As Integer
                ' Oracle values end at the next semicolon for uid and pwd and at the next closing
                ' parenthesis for the parts in parentheses, matching the format assembled in
                ' CreateDatabaseConnectionFromXmlElement. No semicolon is appended here, so uid
                ' and pwd must already be followed by one.
                n1 = ConnectionString.IndexOf("uid=")
                If n1 >= 0 Then
                    n2 = ConnectionString.IndexOf(";", n1)
                    sTemp = ConnectionString.Substring(n1 + 4, n2 - n1 - 4)
                Else
                    sTemp = ""
                End If
                xele.SetAttribute("OracleUser", sTemp)

                n1 = ConnectionString.IndexOf("pwd=")
                If n1 >= 0 Then
                    n2 = ConnectionString.IndexOf(";", n1)
                    sTemp = ConnectionString.Substring(n1 + 4, n2 - n1 - 4)
                Else
                    sTemp = ""
                End If
                xele.SetAttribute("OraclePassword", sTemp)

                n1 = ConnectionString.IndexOf("HOST=")
                If n1 >= 0 Then
                    n2 = ConnectionString.IndexOf(")", n1)
                    ' In (HOST=h)(PORT=1521), HOST= is followed by h and the next closing
                    ' parenthesis, so h is stored.
                    sTemp = ConnectionString.Substring(n1 + 5, n2 - n1 - 5)
                Else
                    sTemp = ""
                End If
                xele.SetAttribute("OracleServer", sTemp)

                n1 = ConnectionString.IndexOf("SERVICE_NAME=")
                If n1 >= 0 Then
                    n2 = ConnectionString.IndexOf(")", n1)
                    sTemp = ConnectionString.Substring(n1 + 13, n2 - n1 - 13)
                Else
                    sTemp = ""
                End If
                xele.SetAttribute("OracleDatabase", sTemp)

                n1 = ConnectionString.IndexOf("PROTOCOL=")
                If n1 >= 0 Then
                    n2 = ConnectionString.IndexOf(")", n1)
                    sTemp = ConnectionString.Substring(n1 + 9, n2 - n1 - 9)
                Else
                    sTemp = ""
                End If
                xele.SetAttribute("OracleProtocol", sTemp)

                ' For (PORT=1521), the port 1521 is stored as text. A string without PORT= stores
                ' an empty port, which the loader turns back into 1521.
                n1 = ConnectionString.IndexOf("PORT=")
                If n1 >= 0 Then
                    n2 = ConnectionString.IndexOf(")", n1)
                    sTemp = ConnectionString.Substring(n1 + 5, n2 - n1 - 5)
                Else
                    sTemp = ""
                End If
                xele.SetAttribute("OraclePort", sTemp)

                xele.SetAttribute("Type", "Oracle")
            Else
                If connType = ahUtility.ConnectionType.CN_TYPE_POSTGRESQL Then
                    Dim sTemp As String
                    Dim n1, n2 As Integer
                    ' PostgreSQL keys use the same names that
                    ' CreateDatabaseConnectionFromXmlElement writes, so a string built by that
                    ' method splits back into the same attributes.
                    If Not ConnectionString.EndsWith(";") Then ConnectionString &= ";"

                    n1 = ConnectionString.IndexOf("Database=")
                    If n1 >= 0 Then
                        n2 = ConnectionString.IndexOf(";", n1)
                        sTemp = ConnectionString.Substring(n1 + 9, n2 - n1 - 9)
                    Else
                        sTemp = ""
                    End If
                    xele.SetAttribute("PostgreSQLDatabase", sTemp)


                    n1 = ConnectionString.IndexOf("Server=")
                    If n1 >= 0 Then
                        n2 = ConnectionString.IndexOf(";", n1)
                        sTemp = ConnectionString.Substring(n1 + 7, n2 - n1 - 7)
                    Else
                        sTemp = ""
                    End If
                    xele.SetAttribute("PostgreSQLServer", sTemp)


                    n1 = ConnectionString.IndexOf("User Id=")
                    If n1 >= 0 Then
                        n2 = ConnectionString.IndexOf(";", n1)
                        sTemp = ConnectionString.Substring(n1 + 8, n2 - n1 - 8)
                    Else
                        sTemp = ""
                    End If
                    xele.SetAttribute("PostgreSQLUser", sTemp)


                    n1 = ConnectionString.IndexOf("Password=")
                    If n1 >= 0 Then
                        n2 = ConnectionString.IndexOf(";", n1)
                        sTemp = ConnectionString.Substring(n1 + 9, n2 - n1 - 9)
                    Else
                        sTemp = ""
                    End If
                    xele.SetAttribute("PostgreSQLPassword", sTemp)


                    n1 = ConnectionString.IndexOf("Port=")
                    If n1 >= 0 Then
                        n2 = ConnectionString.IndexOf(";", n1)
                        sTemp = ConnectionString.Substring(n1 + 5, n2 - n1 - 5)
                    Else
                        sTemp = ""
                    End If
                    xele.SetAttribute("PostgreSQLPort", sTemp)

                    xele.SetAttribute("Type", "PostgreSQL")

                Else
                    If connType = ahUtility.ConnectionType.CN_TYPE_SQLSERVER Then
                        Dim sTemp As String
                        Dim n1, n2 As Integer
                        If Not ConnectionString.EndsWith(";") Then ConnectionString &= ";"
                        ' Extract uid.
                        n1 = ConnectionString.IndexOf("user=") ' Old windows style SQL Server.
                        ' The lower-case user= key is tried first. User Id= is used only when it
                        ' is absent. Both searches are case-sensitive.
                        If n1 >= 0 Then
                            n2 = ConnectionString.IndexOf(";", n1)
                            sTemp = ConnectionString.Substring(n1 + 5, n2 - n1 - 5)
                        Else
                            n1 = ConnectionString.IndexOf("User Id=") ' ODBC style SQl Server.
                            If n1 >= 0 Then
                                n2 = ConnectionString.IndexOf(";", n1)
                                sTemp = ConnectionString.Substring(n1 + 8, n2 - n1 - 8)
                            Else
                                sTemp = ""
                            End If
                        End If
                        xele.SetAttribute("SqlServerUser", sTemp)
                        ' Extract pwd.
                        n1 = ConnectionString.IndexOf("password=") ' Old windows style SQl Server.
                        If n1 >= 0 Then
                            n2 = ConnectionString.IndexOf(";", n1)
                            sTemp = ConnectionString.Substring(n1 + 9, n2 - n1 - 9)
                        Else
                            n1 = ConnectionString.IndexOf("Password=") ' ODBC style SQl Server.
                            If n1 >= 0 Then
                                n2 = ConnectionString.IndexOf(";", n1)
                                sTemp = ConnectionString.Substring(n1 + 9, n2 - n1 - 9)
                            Else
                                sTemp = ""
                            End If
                        End If
                        xele.SetAttribute("SqlServerPassword", sTemp)
                        ' Extract database name.
                        n1 = ConnectionString.IndexOf("databasename=") ' Old windows style SQl Server.
                        If n1 >= 0 Then
                            n2 = ConnectionString.IndexOf(";", n1)
                            sTemp = ConnectionString.Substring(n1 + 13, n2 - n1 - 13)
                        Else
                            ' This search runs on a lower-case copy, so Initial Catalog= matches
                            ' in any case. The index is then used to cut the value from the
                            ' original string.
                            n1 = ConnectionString.ToLower.IndexOf("initial catalog=") ' ODBC style SQl Server.
                            If n1 >= 0 Then
                                n2 = ConnectionString.IndexOf(";", n1)
                                sTemp = ConnectionString.Substring(n1 + 16, n2 - n1 - 16)
                            Else
                                sTemp = ""
                            End If
                        End If
                        xele.SetAttribute("SqlServerDatabase", sTemp)

                        ' Get the server and possibly the port.
                        n1 = ConnectionString.IndexOf("JdbcURL=jdbc:sqlserver://") ' JdbcURL style SQl Server with possible port.
                        If n1 >= 0 Then
                            ' Find the server.
                            n2 = ConnectionString.IndexOfAny(New Char() {":"c, ";"c, "/"c}, n1 + 25)
                            ' The server name ends at a colon, semicolon or slash, or at the end
                            ' of the string. For example ...//db1:1500;... gives db1.
                            If n2 < 0 Then n2 = ConnectionString.Length
                            sTemp = ConnectionString.Substring(n1 + 25, n2 - n1 - 25)
                            xele.SetAttribute("SqlServer", sTemp)
                            n1 = n2
                            ' Find the port.
                            If n1 < ConnectionString.Length AndAlso ConnectionString.Chars(n1) = ":"c Then
                                ' A colon right after the server introduces a port, which runs to
                                ' the next semicolon or slash. For example :1500; gives 1500.
                                ' Without a colon, 1433 is stored.
                                n2 = ConnectionString.IndexOfAny(New Char() {";"c, "/"c}, n1 + 1)
                                If n2 < 0 Then n2 = ConnectionString.Length
                                sTemp = ConnectionString.Substring(n1 + 1, n2 - n1 - 1)
                            Else
                                sTemp = "1433"
                            End If
                            xele.SetAttribute("SqlServerPort", sTemp)
                        Else
                            ' Windows style SQl Server.
                            ' Try enhanced data source first.
                            n1 = ConnectionString.IndexOf("Data Source=")
                            If n1 >= 0 Then
                                n2 = ConnectionString.IndexOf(";", n1)
                                sTemp = ConnectionString.Substring(n1 + 12, n2 - n1 - 12)
                            Else
                                sTemp = ""
                            End If

                            ' Do I have a port?
                            If sTemp.Contains(",") Then
                                ' A comma in Data Source separates server and port. For example
                                ' Data Source=s,1444 stores s as SqlServer and 1444 as
                                ' SqlServerPort.
                                Dim s As String = sTemp.Substring(0, sTemp.IndexOf(","))
                                xele.SetAttribute("SqlServer", s)
                                sTemp = sTemp.Substring(sTemp.IndexOf(",") + 1)
                                xele.SetAttribute("SqlServerPort", sTemp)
                            Else
                                ' No I don't.
                                xele.SetAttribute("SqlServer", sTemp)
                                ' A separate Port= key is used only when Data Source had no comma.
                                ' If it is missing as well, no port attribute is written, and the
                                ' loader then builds the string without a port.
                                n1 = ConnectionString.IndexOf("Port=")
                                If n1 >= 0 Then
                                    n2 = ConnectionString.IndexOf(";", n1)
                                    sTemp = ConnectionString.Substring(n1 + 5, n2 - n1 - 5)
                                    xele.SetAttribute("SqlServerPort", sTemp)
                                End If
                            End If
                        End If


                        xele.SetAttribute("Type", "SqlServer")
                    Else
                        ' Original code.
                        xele.SetAttribute("ConnectionString", ConnectionString)
                        ' All other connection types keep the whole string in ConnectionString,
                        ' and Type is named from the connection type, with Application for
                        ' anything not listed.
                        If connType = ahUtility.ConnectionType.CN_TYPE_ODBC Then
                            xele.SetAttribute("Type", "ODBC")
                        Else
                            If connType = ahUtility.ConnectionType.CN_TYPE_JDBC Then
                                xele.SetAttribute("Type", "JDBC")
                            Else
                                If connType = ahUtility.ConnectionType.CN_TYPE_SQLCE Then
                                    xele.SetAttribute("Type", "SqlServerCe")
                                Else
                                    xele.SetAttribute("Type", "Application")
                                End If
                            End If
                        End If
                        ' SqlSyntax follows the database type. Oracle gets it only through OLE DB.
                        If dbType = ahUtility.DatabaseType.DB_TYPE_SQLSERVER Then
                            xele.SetAttribute("SqlSyntax", "SqlServer")
                        End If
                        If dbType = ahUtility.DatabaseType.DB_TYPE_ORACLE AndAlso connType = ahUtility.ConnectionType.CN_TYPE_OLEDB Then
                            xele.SetAttribute("SqlSyntax", "Oracle")
                        End If
                        If dbType = ahUtility.DatabaseType.DB_TYPE_CACHE Then
                            xele.SetAttribute("SqlSyntax", "Cache")
                            ' For Cache, Sybase and DB2 databases, active SQL is switched off in
                            ' the AdHoc element as part of this same save.
                            xeleAdHoc.SetAttribute("ahUseActiveSQL", "False")
                        End If
                        If dbType = ahUtility.DatabaseType.DB_TYPE_SYBASE Then
                            xele.SetAttribute("SqlSyntax", "Sybase")
                            xeleAdHoc.SetAttribute("ahUseActiveSQL", "False")
                        End If
                        If dbType = ahUtility.DatabaseType.DB_TYPE_DB2 Then
                            xele.SetAttribute("SqlSyntax", "DB2")
                            xeleAdHoc.SetAttribute("ahUseActiveSQL", "False")
                        End If
                    End If
                End If
            End If
        End If


        ' Set the ConnectionID into the mySettings mem object.
        mySettings = xDoc.OuterXml

        ' Save the connection.
        If ConnID.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "ahmetadata" Then
            ' Saving the metadata connection may rewrite the authentication rule to suit the new
            ' connection type. mySettings was updated just above, because SetAuthentication parses
            ' it again.
            SetAuthentication(connType, ConnID)
        End If

        ' SetAuthentication may already have saved. This second save writes the same content again
        ' when it did not change anything further.
        Save()
    End Sub

    ''' <summary>
    ''' Renames the connection when it exists and then resets the new ID's per-database constants
    ''' and the scheduler account. ChangedConnID must be numeric, since CInt is applied to it for
    ''' every SetConstant call.
    ''' </summary>
    Public Sub ChangeConnectionID(ByVal OriginalConnID As String, ByVal ChangedConnID As String)
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)

        Dim xele As XmlElement = xDoc.SelectSingleNode("//Setting/Connections/Connection[@ID='" & OriginalConnID & "']")
        If Not IsNothing(xele) Then
            xele.SetAttribute("ID", ChangedConnID)
        End If
        ' This is stored before the SetConstant calls, which reload mySettings. Otherwise the
        ' rename and the username reset would be lost.
        mySettings = xDoc.OuterXml

        ' Reset the scheduler user back to a generic Admin.

        xele = xDoc.SelectSingleNode("//Setting/Security")
        If Not IsNothing(xele) Then
            ' The scheduler user falls back to Admin so later scheduling does not refer to an
            ' account tied to the old ID.
            xele.SetAttribute("SchedulerUsername", "Admin")
            mySettings = xDoc.OuterXml
        End If

        ' Email template paths are absolute, built from the instance's physical path and the
        ' ahEmail folder.
        Dim sPhysDir As String = ahUtility.GetInstancePhysicalPath() & SLASH & "ahEmail" & SLASH

        ' Reset all email reference files.  Note, "ID" is not "DatabaseID".
        Me.SetConstant("Scheduling", "False", CInt(ChangedConnID))
        ' Each SetConstant saves the file, so this sequence rewrites it many times. The first call
        ' also creates Constants and DB-n if they are missing.
        Me.SetConstant("SchedulingPdfEmail", sPhysDir & "Attached.htm", CInt(ChangedConnID))
        Me.SetConstant("SchedulingArchiveEmail", sPhysDir & "Archived.htm", CInt(ChangedConnID))
        Me.SetConstant("BrokenSubscriptionEmail", sPhysDir & "BrokenSubscription.htm", CInt(ChangedConnID))
        Me.SetConstant("ahSendBrokenSubscriptionEmail", "True", CInt(ChangedConnID))
        Me.SetConstant("Archival", "False", CInt(ChangedConnID))
        Me.SetConstant("ArchivePhysicalPath", "", CInt(ChangedConnID))
        Me.SetConstant("ArchiveWebPath", "", CInt(ChangedConnID))

        Me.SetConstant("Subject", "~ReportName", CInt(ChangedConnID))
        Me.SetConstant("FromEmailAddress", "", CInt(ChangedConnID))
        Me.SetConstant("CC", "", CInt(ChangedConnID))
        Me.SetConstant("BCC", "", CInt(ChangedConnID))

        ' Setting password to blank prompts to reenter on next logon.
        Me.SetConstant("SchedulerAccount", "")
        ' Blank values are stored without brackets, so Initialize reads an empty password.
        Me.SetSchedulerPassword("")

        ' Save.
        Save()
    End Sub

    ''' <summary>
    ''' Adds or updates an Application-type connection for a source database. A new element gets a
    ''' command timeout of 90, while an existing element keeps its current timeout.
    ''' </summary>
    Public Sub AddDefaultSourceConnElement(ByVal DatabaseID As String, ByVal Label As String, ByVal ConnectionString As String)

        ' Create the connection element on successful add.

        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim xCons As XmlNode = xDoc.SelectSingleNode("//Setting/Connections")
        ' The Connections element must exist. If it is missing, xCons is Nothing and this lookup
        ' throws.
        Dim xele As XmlElement = xCons.SelectSingleNode("Connection[@ID='" & DatabaseID & "']")

        If IsNothing(xele) Then
            xele = xDoc.CreateElement("Connection")
            xCons.AppendChild(xele)
            xele.SetAttribute("ID", DatabaseID)
            ' Set default command timeout for SQL.
            xele.SetAttribute("CommandTimeOut", "90")
        End If

        xele.SetAttribute("Label", Label)
        ' The connection string is stored verbatim in ConnectionString, so it is later read by the
        ' generic branch of CreateDatabaseConnectionFromXmlElement with token resolution.
        xele.SetAttribute("ConnectionString", ConnectionString)
        xele.SetAttribute("Type", "Application")

        mySettings = xDoc.OuterXml

        Save()

    End Sub

    ''' <summary>
    ''' Removes both the Connection element and its DB-n constants so no per-database settings are
    ''' left behind. Missing elements are skipped and the file is saved in any case.
    ''' </summary>
    Public Sub RemoveSourceConnElement(ByVal DatabaseID As String)
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)

        Dim xele As XmlElement = xDoc.SelectSingleNode("//Setting/Connections/Connection[@ID='" & DatabaseID & "']")
        If Not IsNothing(xele) Then
            xele.ParentNode.RemoveChild(xele)
        End If

        ' Get rid of the constants.
        xele = xDoc.SelectSingleNode("//Setting/Constants/DB-" & DatabaseID)
        If Not IsNothing(xele) Then
            xele.ParentNode.RemoveChild(xele)
        End If

        mySettings = xDoc.OuterXml

        Save()

    End Sub
    ''' <summary>
    ''' Mail settings are stored as attributes on the Connection whose Type is Smtp. The element is
    ''' created with ID Mail on first use, and the Connections element must already exist.
    ''' </summary>
    Public Sub SetSmtpValue(ByVal AttributeName As String, ByVal Value As String)

        ' Store in Connection node.
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim xele As XmlNode = xDoc.SelectSingleNode("//Setting/Connections")
        Dim elSmtp As XmlElement = xele.SelectSingleNode("Connection[@Type='Smtp']")

        If IsNothing(elSmtp) Then
            elSmtp = xDoc.CreateElement("Connection")
            elSmtp.SetAttribute("Type", "Smtp")
            elSmtp.SetAttribute("ID", "Mail")
            xele.AppendChild(elSmtp)
        End If

        elSmtp.SetAttribute(AttributeName, Value)

        mySettings = xDoc.OuterXml

        Save()

    End Sub

    ''' <summary>
    ''' Writes the on/off flag to EventLogging, creating the element if needed, and the log
    ''' connection ID to Constants. The cached IsLogOn, LogConnID and LogConnection values do not
    ''' change until a new object is built.
    ''' </summary>
    Public Sub SetLogInfo(ByVal IsLogOn As Boolean, ByVal LogConnectionID As String)
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)

        Dim xnodSetting As XmlNode = xDoc.SelectSingleNode("//Setting")

        Dim xLog As XmlElement = xDoc.SelectSingleNode("//Setting/EventLogging")
        If IsNothing(xLog) Then
            xLog = xDoc.CreateElement("EventLogging")
            xnodSetting.AppendChild(xLog)
        End If
        Dim LogEventsValue As String = "False"
        If IsLogOn = True Then LogEventsValue = "True"
        xLog.SetAttribute("LogEvents", LogEventsValue)

        ' This must be stored before SetConstant, which parses mySettings again. Otherwise the
        ' EventLogging change would be dropped.
        mySettings = xDoc.OuterXml

        ' Set value in Constants element.
        SetConstant("LogConnectionID", LogConnectionID)

        Save()
    End Sub

    ''' <summary>
    ''' A Path element is created when missing. Empty or Nothing arguments leave the matching
    ''' attribute as it was, so one path can be changed without touching the other.
    ''' </summary>
    Public Sub SetPath(ByVal sAppPath As String, ByVal sAltPath As String)
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)

        Dim xnodSetting As XmlNode = xDoc.SelectSingleNode("//Setting")

        Dim xePath As XmlElement = xDoc.SelectSingleNode("//Setting/Path")
        If IsNothing(xePath) Then
            xePath = xDoc.CreateElement("Path")
            xnodSetting.AppendChild(xePath)
        End If
        If Not String.IsNullOrEmpty(sAppPath) Then
            xePath.SetAttribute("AppPath", sAppPath)
        End If
        If Not String.IsNullOrEmpty(sAltPath) Then
            xePath.SetAttribute("AlternativeDefinitionFolder", sAltPath)
        End If

        mySettings = xDoc.OuterXml

        Save()
    End Sub

    Public Sub SetSchedulerUsername(ByVal Username As String)
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim xele As XmlElement = xDoc.SelectSingleNode("//Setting/Security")
        ' The Security element must exist. If it is missing, xele is Nothing and SetAttribute
        ' throws.
        xele.SetAttribute("SchedulerUsername", Username)
        mySettings = xDoc.OuterXml
        Save()
    End Sub

    Public Sub SetSchedulerPassword(ByVal sPassword As String)
        ' Store encrypted value.

        If Not String.IsNullOrEmpty(sPassword) Then
            ' Non-empty passwords are encrypted and wrapped in brackets. The brackets are what
            ' Initialize looks for before it decrypts the value.
            SetConstant("SchedulerPassword", "[" & cyrefenEncryption.EncryptPassword(sPassword) & "]")
        Else
            SetConstant("SchedulerPassword", sPassword)
        End If
    End Sub

    ''' <summary>
    ''' Returns an attribute of the Connection whose Type is Scheduler, or an empty string when that
    ''' element or attribute is missing.
    ''' </summary>
    Public Function GetGarlanixSchedulerValue(ByVal AttributeName As String) As String
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim sVal As String = String.Empty
        Dim xNode As XmlNode = xDoc.SelectSingleNode("//Setting/Connections/Connection[@Type='Scheduler']")
        If xNode IsNot Nothing Then
            sVal = DirectCast(xNode, XmlElement).GetAttribute(AttributeName)
        End If

        Return sVal
    End Function

    ''' <summary>
    ''' This mirrors SetSmtpValue for the Scheduler connection, which is created with a fixed ID on
    ''' first use.
    ''' </summary>
    Public Sub SetGarlanixSchedulerValue(ByVal AttributeName As String, ByVal Value As String)

        ' Store in Connection node.
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim xele As XmlNode = xDoc.SelectSingleNode("//Setting/Connections")
        Dim elSched As XmlElement = xele.SelectSingleNode("Connection[@Type='Scheduler']")

        If IsNothing(elSched) Then
            elSched = xDoc.CreateElement("Connection")
            elSched.SetAttribute("Type", "Scheduler")
            elSched.SetAttribute("ID", "GarlanixSchedulerService")
            xele.AppendChild(elSched)
        End If

        elSched.SetAttribute(AttributeName, Value)

        mySettings = xDoc.OuterXml

        Save()
    End Sub


    ''' <summary>
    ''' Reads the settings file from the _Definitions folder under RootPath. Both constructors pass
    ''' the instance's physical path.
    ''' </summary>
    Friend Function Load(Optional ByVal RootPath As String = "") As XmlDocument
        Dim fmgr As FileManager = New FileManager
        Return fmgr.GetXML(SLASH & "_Definitions" & SLASH & "_Settings.cyrefen", RootPath)
    End Function

    Public Function ResolveConnectionStringTokens(ByVal sConnStr As String, ByRef bTokenized As Boolean) As String
        Dim sRes As String = sConnStr
        bTokenized = False

        Dim startPosSession As Integer = sConnStr.IndexOf("@Session.")
        If startPosSession > -1 Then

            Dim sSession As String = ""
            Dim sSessVariable As String = ""
            Dim o As Object
            Dim endToken As Integer

            If (Not IsNothing(HttpContext.Current)) AndAlso (Not IsNothing(HttpContext.Current.Session)) Then
                Do While startPosSession > -1
                    sSession = ""
                    ' Every token must end with a tilde. The name is the text between the
                    ' 9-character @Session. prefix and that tilde.
                    endToken = sRes.IndexOf("~", startPosSession)
                    sSessVariable = sRes.Substring(startPosSession + 9, endToken - startPosSession - 9)
                    o = HttpContext.Current.Session(sSessVariable)
                    If Not IsNothing(o) Then sSession = o.ToString
                    sRes = sRes.Substring(0, startPosSession) & sSession & sRes.Substring(endToken + 1)
                    ' The search resumes after the inserted value, so a session value that itself
                    ' contains @Session. is not expanded again.
                    startPosSession = sRes.IndexOf("@Session.", startPosSession + sSession.Length)
                Loop
            End If

            ' The flag is set whenever a token was present, even when no session was available and
            ' the string was returned unchanged.
            bTokenized = True
        End If
        Return sRes
    End Function

    ''' <summary>
    ''' Writes the current mySettings text to the settings file under the instance's physical path.
    ''' Every persisting setter ends here.
    ''' </summary>
    Friend Sub Save()

        ' Save the _Settings.cyrefen file.
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim fm As FileManager = New FileManager
        fm.SaveXML(SLASH & "_Definitions" & SLASH & "_Settings.cyrefen", xDoc, ahUtility.GetInstancePhysicalPath())

    End Sub

    Private Function GetLogonURL() As String
        ' Returns the logon URL.

        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        ' The path starts at the document root. The Security element must exist, because otherwise
        ' DirectCast yields Nothing and GetAttribute throws.
        Return DirectCast(xDoc.SelectSingleNode("/Setting/Security"), XmlElement).GetAttribute("LogonPage")

    End Function

    ''' <summary>
    ''' Returns an attribute of the Smtp connection, or an empty string when that element or
    ''' attribute is missing.
    ''' </summary>
    Public Function GetSmtpValue(ByVal AttributeName As String) As String
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim sVal As String = String.Empty
        Dim xNode As XmlNode = xDoc.SelectSingleNode("//Setting/Connections/Connection[@Type='Smtp']")
        If xNode IsNot Nothing Then
            sVal = DirectCast(xNode, XmlElement).GetAttribute(AttributeName)
        End If

        Return sVal
    End Function

    ''' <summary>
    ''' Returns an empty string both for a Nothing node and for a missing attribute, so callers can
    ''' compare with "" without checking for Nothing.
    ''' </summary>
    Public Function SimpleGetValue(ByVal nod As XmlNode, ByVal AttributeName As String) As String
        Dim sReturn As String = String.Empty
        If nod IsNot Nothing Then
            sReturn = DirectCast(nod, XmlElement).GetAttribute(AttributeName)
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' ElementName is a path relative to Setting, for example AdHoc or Constants/DB-3. A missing
    ''' element or attribute gives an empty string.
    ''' </summary>
    Public Function GetValue(ByVal ElementName As String, ByVal AttributeName As String) As String
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim sVal As String = String.Empty
        Dim xNode As XmlNode = xDoc.SelectSingleNode("//Setting/" & ElementName)
        If xNode IsNot Nothing Then
            sVal = DirectCast(xNode, XmlElement).GetAttribute(AttributeName)
        End If

        Return sVal
    End Function

    ''' <summary>
    ''' Unlike GetValue, this returns Nothing for a missing element or attribute, so callers can
    ''' tell an absent setting from one set to empty.
    ''' </summary>
    Public Function GetValueIfThere(ByVal ElementName As String, ByVal AttributeName As String) As String
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim sVal As String = Nothing
        Dim xNode As XmlNode = xDoc.SelectSingleNode("//Setting/" & ElementName)
        If xNode IsNot Nothing Then
            Dim xAttrib As XmlAttribute = xNode.Attributes(AttributeName)
            If xAttrib IsNot Nothing Then
                sVal = xAttrib.Value.ToString()
            End If
        End If

        Return sVal
    End Function
    ''' <summary>
    ''' A missing element is created as a direct child of Setting. This works only for simple names,
    ''' which is why SetConstant and SetAdHocSetting create nested elements first. The file is
    ''' always saved.
    ''' </summary>
    Public Sub SetValue(ByVal ElementName As String, ByVal AttributeName As String, ByVal AttributeValue As String)

        ' Store in Connection node.
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim xNode As XmlNode = xDoc.SelectSingleNode("//Setting/" & ElementName)

        If xNode IsNot Nothing Then
            DirectCast(xNode, XmlElement).SetAttribute(AttributeName, AttributeValue)
            mySettings = xDoc.OuterXml
        Else
            xNode = xDoc.SelectSingleNode("//Setting")
            Dim xEle As XmlElement = xDoc.CreateElement(ElementName)
            xEle.SetAttribute(AttributeName, AttributeValue)
            xNode.AppendChild(xEle)
            mySettings = xDoc.OuterXml
        End If

        Save()

    End Sub

    ''' <summary>
    ''' Removes the attribute when the element exists. The file is saved even when nothing changed.
    ''' </summary>
    Public Sub RemoveValue(ByVal ElementName As String, ByVal AttributeName As String)
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim xNode As XmlNode = xDoc.SelectSingleNode("//Setting/" & ElementName)

        If xNode IsNot Nothing Then
            If DirectCast(xNode, XmlElement).GetAttribute(AttributeName) IsNot Nothing Then
                DirectCast(xNode, XmlElement).RemoveAttribute(AttributeName)
                mySettings = xDoc.OuterXml
            End If
        End If

        Save()
    End Sub

    ' Roles excluded from security.
    Public Function GetExcludeRoles() As System.Collections.ArrayList
        ' Returns Nothing, not an empty list, when there are no Role elements, so callers must
        ' check for Nothing. Each Role must have a Name attribute.
        Dim xRes As System.Collections.ArrayList = Nothing

        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim xNodeList As XmlNodeList = xDoc.SelectNodes("//Setting/Security/ExcludeRoles/Role")
        If xNodeList.Count > 0 Then
            xRes = New ArrayList
        End If
        Dim xnod As XmlNode
        For Each xnod In xNodeList
            xRes.Add(xnod.Attributes("Name").Value)
        Next xnod

        Return xRes
    End Function

    ''' <summary>
    ''' bAllowed picks the Allow elements and otherwise the Prohibited elements under
    ''' AdHoc/DBKeywords. The result is Nothing when none exist and can be an empty list when every
    ''' Keyword is blank.
    ''' </summary>
    Public Function GetDBKeywords(ByVal bAllowed As Boolean) As System.Collections.ArrayList
        Dim xRes As System.Collections.ArrayList = Nothing
        Dim sName As String = "Prohibited"
        If bAllowed Then sName = "Allow"

        ' Allowed DB Keywords.
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim xNodeList As XmlNodeList = xDoc.SelectNodes("//Setting/AdHoc/DBKeywords/" & sName)
        If xNodeList.Count > 0 Then
            xRes = New ArrayList
        End If
        Dim xnod As XmlNode
        For Each xnod In xNodeList
            ' Elements with a missing or empty Keyword attribute are skipped.
            If Not IsNothing(xnod.Attributes("Keyword")) Then
                If Not String.IsNullOrEmpty(xnod.Attributes("Keyword").Value) Then
                    xRes.Add(xnod.Attributes("Keyword").Value)
                End If
            End If
        Next xnod

        Return xRes
    End Function

    ''' <summary>
    ''' This follows the same rules as GetDBKeywords, but reads from the ColumnDefinitionKeywords
    ''' element.
    ''' </summary>
    Public Function GetColumnDefinitionKeywords(ByVal bAllowed As Boolean) As System.Collections.ArrayList
        Dim xRes As System.Collections.ArrayList = Nothing
        Dim sName As String = "Prohibited"
        If bAllowed Then sName = "Allow"

        ' Allowed Keywords.
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim xNodeList As XmlNodeList = xDoc.SelectNodes("//Setting/AdHoc/ColumnDefinitionKeywords/" & sName)
        If xNodeList.Count > 0 Then
            xRes = New ArrayList
        End If
        Dim xnod As XmlNode
        For Each xnod In xNodeList
            If Not IsNothing(xnod.Attributes("Keyword")) Then
                If Not String.IsNullOrEmpty(xnod.Attributes("Keyword").Value) Then
                    xRes.Add(xnod.Attributes("Keyword").Value)
                End If
            End If
        Next xnod

        Return xRes
    End Function

    ''' <summary>
    ''' Returns Nothing unless DataLayer, all four procedure elements and DefinitionSchema are
    ''' present. A partly configured section is treated as absent.
    ''' </summary>
    Private Function GetExternalDefinition() As ExternalDefinition
        ' Returns the ExternalDefinition parameters.
        Dim eval As ExternalDefinition = Nothing

        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim xd As XmlNode = xDoc.SelectSingleNode("//Setting/ExternalDefs/DataLayer")
        If xd IsNot Nothing Then
            eval = New ExternalDefinition
            eval.DBID = DirectCast(xd, XmlElement).GetAttribute("ConnectionID")
            eval.DataLayerSource = DirectCast(xd, XmlElement).GetAttribute("Source")

            ' Get connection parameters.
            Dim xCon As XmlElement
            ' The connection is looked up by the DataLayer's ConnectionID. A missing connection
            ' leaves ExtDefConnection as Nothing without rejecting the whole definition.
            xCon = xDoc.SelectSingleNode("//Setting/Connections/Connection[@ID='" & eval.DBID & "']")
            If IsNothing(xCon) Then
                eval.ExtDefConnection = Nothing
            Else
                ' The repository connection is built without constants or population, so no
                ' metadata query runs while Initialize is still in progress.
                eval.ExtDefConnection = CreateDatabaseConnectionFromXmlElement(xCon, Nothing, False)
            End If

            xd = xDoc.SelectSingleNode("//Setting/ExternalDefs/SelectProcedure")
            If xd IsNot Nothing Then
                eval.SelectProcedure = DirectCast(xd, XmlElement).GetAttribute("Source")
            Else
                eval = Nothing
                Return eval
            End If
            xd = xDoc.SelectSingleNode("//Setting/ExternalDefs/InsertProcedure")
            If xd IsNot Nothing Then
                eval.InsertProcedure = DirectCast(xd, XmlElement).GetAttribute("Source")
            Else
                eval = Nothing
                Return eval
            End If
            xd = xDoc.SelectSingleNode("//Setting/ExternalDefs/UpdateProcedure")
            If xd IsNot Nothing Then
                eval.UpdateProcedure = DirectCast(xd, XmlElement).GetAttribute("Source")
            Else
                eval = Nothing
                Return eval
            End If
            xd = xDoc.SelectSingleNode("//Setting/ExternalDefs/DeleteProcedure")
            If xd IsNot Nothing Then
                eval.DeleteProcedure = DirectCast(xd, XmlElement).GetAttribute("Source")
            Else
                eval = Nothing
                Return eval
            End If
            xd = xDoc.SelectSingleNode("//Setting/ExternalDefs/DeletePatternProcedure")
            If xd IsNot Nothing Then
                Dim xEl As XmlElement = xd
                eval.DeletePatternProcedure = xEl.GetAttribute("Source")
                eval.Wildcard = xEl.GetAttribute("Wildcard")
            Else
                ' Without an explicit pattern procedure, the delete procedure is reused with every
                ' equals sign turned into LIKE. For example ReportID=@ID becomes ReportID LIKE
                ' @ID.
                Dim delProcedure As String = eval.DeleteProcedure.Replace("=", " LIKE ")
                eval.DeletePatternProcedure = delProcedure
            End If

            ' Everything looks OK, now get the definition schemas if in use.
            xd = xDoc.SelectSingleNode("//Setting/ExternalDefs/DefinitionSchema")
            If xd IsNot Nothing Then
                eval.sTableName = DirectCast(xd, XmlElement).GetAttribute("TableName")
                eval.sReportIDColumnName = DirectCast(xd, XmlElement).GetAttribute("ReportIDColumnName")
                eval.sReportDefColumnName = DirectCast(xd, XmlElement).GetAttribute("ReportDefColumnName")
            Else
                eval = Nothing
                Return eval
            End If
        End If
        Return eval
    End Function

    ''' <summary>
    ''' With a definition, the repository connection is saved under the fixed ID ahRepository and
    ''' every ExternalDefs element is written. With Nothing, both the ExternalDefs section and the
    ''' ahRepository connection are removed.
    ''' </summary>
    Public Sub SetExternalDefinition(ByVal ed As ExternalDefinition)
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)

        If Not IsNothing(ed) Then


            ' SaveConnectionWithID saves and replaces mySettings, so the document is parsed again
            ' afterwards. Otherwise the final write below would overwrite the saved connection.
            Me.SaveConnectionWithID(ed.ExtDefConnection.ConnectionString, "ahRepository", "", ed.ExtDefConnection.DatabaseType, ed.ExtDefConnection.dbConnectionType)
            'under section,Save DefinitionSchema

            xDoc.LoadXml(mySettings)

            Dim xn As XmlNode = xDoc.SelectSingleNode("//Setting")
            Dim elEds As XmlElement = xDoc.SelectSingleNode("//Setting/ExternalDefs")
            If elEds Is Nothing Then
                elEds = xDoc.CreateElement("ExternalDefs")
                xn.AppendChild(elEds)
            End If

            ' Missing child elements are created with fixed IDs. Existing ones are updated in
            ' place, so repeated saves do not add duplicates.
            Dim xe As XmlElement = elEds.SelectSingleNode("DataLayer")
            If xe Is Nothing Then
                xe = xDoc.CreateElement("DataLayer")
                xe.SetAttribute("ID", "dlExtDef")
                elEds.AppendChild(xe)
            End If
            xe.SetAttribute("ConnectionID", "ahRepository")
            xe.SetAttribute("Type", "SQL")
            xe.SetAttribute("Source", ed.DataLayerSource)

            xe = elEds.SelectSingleNode("SelectProcedure")
            If xe Is Nothing Then
                xe = xDoc.CreateElement("SelectProcedure")
                xe.SetAttribute("ID", "dlExtDefSelect")
                elEds.AppendChild(xe)
            End If
            xe.SetAttribute("Source", ed.SelectProcedure)

            xe = elEds.SelectSingleNode("InsertProcedure")
            If xe Is Nothing Then
                xe = xDoc.CreateElement("InsertProcedure")
                xe.SetAttribute("ID", "dlExtDefInsert")
                elEds.AppendChild(xe)
            End If
            xe.SetAttribute("Source", ed.InsertProcedure)

            xe = elEds.SelectSingleNode("UpdateProcedure")
            If xe Is Nothing Then
                xe = xDoc.CreateElement("UpdateProcedure")
                xe.SetAttribute("ID", "dlExtDefUpdate")
                elEds.AppendChild(xe)
            End If
            xe.SetAttribute("Source", ed.UpdateProcedure)

            xe = elEds.SelectSingleNode("DeleteProcedure")
            If xe Is Nothing Then
                xe = xDoc.CreateElement("DeleteProcedure")
                xe.SetAttribute("ID", "dlExtDefDelete")
                elEds.AppendChild(xe)
            End If
            xe.SetAttribute("Source", ed.DeleteProcedure)

            ' DefinitionSchema is created without an ID. Its three column settings are always
            ' overwritten from the definition.
            xe = elEds.SelectSingleNode("DefinitionSchema")
            If xe Is Nothing Then
                xe = xDoc.CreateElement("DefinitionSchema")
                elEds.AppendChild(xe)
            End If
            xe.SetAttribute("TableName", ed.sTableName)
            xe.SetAttribute("ReportIDColumnName", ed.sReportIDColumnName)
            xe.SetAttribute("ReportDefColumnName", ed.sReportDefColumnName)

        Else

            Dim el As XmlElement = xDoc.SelectSingleNode("//Setting/ExternalDefs")
            If Not IsNothing(el) Then
                el.ParentNode.RemoveChild(el)
            End If

            el = xDoc.SelectSingleNode("//Setting/Connections/Connection[@ID='ahRepository']")
            If Not IsNothing(el) Then
                el.ParentNode.RemoveChild(el)
            End If

        End If

        ' Both branches end by storing and saving the document, so removal is persisted the same
        ' way as an update.
        mySettings = xDoc.OuterXml
        Save()

    End Sub

    ''' <summary>
    ''' Without ElementName, the attribute is read from AdHoc itself. Otherwise it is read from a
    ''' child of AdHoc, for example AdHoc/DBKeywords. Missing values give an empty string.
    ''' </summary>
    Public Function GetAdHocSetting(ByVal Name As String, Optional ByVal ElementName As String = "") As String
        Dim sRes As String

        If String.IsNullOrEmpty(ElementName) Then
            sRes = GetValue("AdHoc", Name)
        Else
            sRes = GetValue("AdHoc/" & ElementName, Name)
        End If

        Return sRes
    End Function

    ''' <summary>
    ''' Makes sure the AdHoc element, and the named child when one is given, exist before SetValue
    ''' writes the attribute. SetValue cannot create a nested path. The write always saves the file.
    ''' </summary>
    Public Sub SetAdHocSetting(ByVal Name As String, ByVal Value As String, Optional ByVal ElementName As String = "")
        Dim xDoc As New XmlDocument
        xDoc.LoadXml(mySettings)
        Dim elAdHoc As XmlNode = xDoc.SelectSingleNode("//Setting/AdHoc")
        If IsNothing(elAdHoc) Then
            elAdHoc = xDoc.SelectSingleNode("//Setting")
            elAdHoc = elAdHoc.AppendChild(xDoc.CreateElement("AdHoc"))
            ' This is stored right away because SetValue parses mySettings again and would
            ' otherwise miss the new AdHoc element.
            mySettings = xDoc.OuterXml
        End If

        ' Do it.
        If String.IsNullOrEmpty(ElementName) Then
            SetValue("AdHoc", Name, Value)
        Else
            ' elAdHoc belongs to xDoc, so the new child is part of the document whose OuterXml is
            ' stored just below.
            If IsNothing(elAdHoc.SelectSingleNode(ElementName)) Then
                elAdHoc.AppendChild(xDoc.CreateElement(ElementName))
                mySettings = xDoc.OuterXml
            End If
            SetValue("AdHoc/" & ElementName, Name, Value)
        End If


    End Sub

    ''' <summary>
    ''' True only when the authentication source is standard, the rule type is sp and the command is
    ''' authenticateuser, all compared in any case. After a metadata-only construction these fields
    ''' are Nothing, and ToLower would throw.
    ''' </summary>
    Public Function IsSPAuthentication() As Boolean
        ' Returns True if stored proc authentication is set.

        If myAuthSource.ToLower = "standard" AndAlso myAuthType.ToLower = "sp" AndAlso myAuthCmnd.ToLower = "authenticateuser" Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Sub ChangeAuthentication(ByVal AuthMethod As String)
        ' Changes the authentication method.

        Select Case AuthMethod.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Case "sql"
                SetSQLAuthentication()
            Case "sp"
                SetSPAuthentication()
        End Select


    End Sub

    Private Sub SetSQLAuthentication()

        ' Set to the SQL auth login method.
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)

        Dim xeSec As XmlElement = xDoc.SelectSingleNode("//Setting/Security")
        Dim xeRule As XmlElement = xeSec.SelectSingleNode("AuthenticationRule")

        ' The rule is built for the metadata connection's type and always points at ahMetadata.
        Dim xeRuleNew As XmlElement = CreateSqlAuthenticationRule(xDoc, myMetadataConnection.dbConnectionType, "ahMetadata")
        ' Connection types without a case in CreateSqlAuthenticationRule get no Source, so an
        ' @-parameter query is filled in here.
        If String.IsNullOrEmpty(xeRuleNew.GetAttribute("Source")) Then
            xeRuleNew.SetAttribute("Source", "Select UserName, UserID from Users where UserName=@UserName and Password=@Password")
        End If

        ' The old rule is kept as a copy inside a Remark element, so the previous configuration
        ' stays in the file.
        Dim xRemark As XmlElement = xDoc.CreateElement("Remark")
        xRemark.AppendChild(xeRule.CloneNode(True))
        xeSec.InsertBefore(xeRuleNew, xeRule)
        xeSec.InsertBefore(xRemark, xeRule)
        ' The new rule and the Remark are inserted before the old rule, in that order, and then
        ' the old rule is removed. The new rule thus takes the old one's place, followed by the
        ' Remark. Security and an existing AuthenticationRule are required.
        xeSec.RemoveChild(xeRule)

        mySettings = xDoc.OuterXml
        Save()

    End Sub

    ' Sets the AuthenticationRule element.
    Public Sub SetAuthentication(ByVal conType As ahUtility.ConnectionType, ByVal connID As String)
        ' Changes arguments based upon connection type.

        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.LoadXml(mySettings)

        Dim xeSec As XmlElement = xDoc.SelectSingleNode("//Setting/Security")
        Dim xeRule As XmlElement = xeSec.SelectSingleNode("AuthenticationRule")
        Dim AuthenticationSource As String = xeSec.GetAttribute("AuthenticationSource")
        ' Security and AuthenticationRule must both exist, because their attributes are read
        ' without null checks.
        Dim ruleConnID As String = xeRule.GetAttribute("ConnectionID")


        ' The rule is rebuilt only when it already targets this connection ID, compared in any
        ' case, and the source is standard. Otherwise nothing is written or saved.
        If ruleConnID.ToLower = connID.ToLower And AuthenticationSource.ToLower = "standard" Then
            ' OK, try set to either ODBC, SqlServerCE or MySql DB.
            Dim xeRuleNew As XmlElement = CreateSqlAuthenticationRule(xDoc, conType, ruleConnID)

            Dim xRemark As XmlElement = xDoc.CreateElement("Remark")
            xRemark.AppendChild(xeRule.CloneNode(True))
            xeSec.InsertBefore(xeRuleNew, xeRule)
            xeSec.InsertBefore(xRemark, xeRule)
            xeSec.RemoveChild(xeRule)

            mySettings = xDoc.OuterXml
            Save()


        End If

    End Sub

    ' Builds a parameterized SQL AuthenticationRule element for the given connection type.
    Private Function CreateSqlAuthenticationRule(ByVal xDoc As XmlDocument, ByVal conType As ahUtility.ConnectionType, ByVal ruleConnID As String) As XmlElement
        ' Builds a SQL rule with UserName and Password parameters taken from the request. Only the
        ' query's placeholder style and, for SQL Server Compact, the parameter type change with
        ' the connection type.
        Dim xeRuleNew As XmlElement = xDoc.CreateElement("AuthenticationRule")
        xeRuleNew.SetAttribute("Type", "SQL")

        ' Set the params.
        Dim xeParms As XmlElement = xDoc.CreateElement("SqlParameters")
        Dim xeParm1 As XmlElement = xDoc.CreateElement("SqlParameter")
        xeParm1.SetAttribute("SqlParamType", "dt-200")
        xeParm1.SetAttribute("Value", "@Request.username~")
        xeParm1.SetAttribute("ID", "UserName")
        Dim xeParm2 As XmlElement = xDoc.CreateElement("SqlParameter")
        xeParm2.SetAttribute("SqlParamType", "dt-200")
        xeParm2.SetAttribute("Value", "@Request.password~")
        xeParm2.SetAttribute("ID", "Password")
        xeParms.AppendChild(xeParm1)
        xeParms.AppendChild(xeParm2)

        ' Connection types not listed here get no Source attribute. SetSQLAuthentication adds one
        ' afterwards, but SetAuthentication does not.
        Select Case conType
            Case ahUtility.ConnectionType.CN_TYPE_SQLCE
                xeParm1.SetAttribute("SqlParamType", "dt-202")
                xeParm2.SetAttribute("SqlParamType", "dt-202")
                xeRuleNew.SetAttribute("Source", "Select UserName, UserID from Users where UserName=@UserName and Password=@Password")
            Case ahUtility.ConnectionType.CN_TYPE_ADODB
                xeRuleNew.SetAttribute("Source", "Select UserName, UserID from Users where UserName=@UserName and Password=@Password")
            Case ahUtility.ConnectionType.CN_TYPE_SQLSERVER
                xeRuleNew.SetAttribute("Source", "Select UserName, UserID from Users where UserName=@UserName and Password=@Password")
            Case ahUtility.ConnectionType.CN_TYPE_JDBC
                xeRuleNew.SetAttribute("Source", "Select UserName, UserID from Users where UserName=@UserName and Password=@Password")
            Case ahUtility.ConnectionType.CN_TYPE_ODBC
                xeRuleNew.SetAttribute("Source", "Select UserName, UserID from Users where UserName=@UserName and Password=@Password")
            Case ahUtility.ConnectionType.CN_TYPE_ORACLE
                ' Oracle's provider binds named parameters with a colon prefix, so the query uses
                ' :UserName and :Password.
                xeRuleNew.SetAttribute("Source", "Select UserName, UserID from Users where UserName=:UserName and Password=:Password")
            Case ahUtility.ConnectionType.CN_TYPE_OLEDB
                ' OLE DB binds parameters by position, so the query uses bare question marks in
                ' the order the parameters were appended, UserName first.
                xeRuleNew.SetAttribute("Source", "Select UserName, UserID from Users where UserName=? and Password=? ")
            Case ahUtility.ConnectionType.CN_TYPE_MYSQL
                ' MySQL uses positional question marks when the application runs from a Java
                ' directory and ?UserName style named markers otherwise.
                If ahUtility.IsAdHocJavaDir(FileManager.GetPhysicalPath) Then
                    xeRuleNew.SetAttribute("Source", "Select UserName, UserID from Users where UserName=? and Password=? ")
                Else
                    xeRuleNew.SetAttribute("Source", "Select UserName, UserID from Users where UserName=?UserName and Password=?Password")
                End If
        End Select
        xeRuleNew.SetAttribute("ConnectionID", ruleConnID)
        xeRuleNew.AppendChild(xeParms)

        Return xeRuleNew
    End Function

    Private Sub SetSPAuthentication()


    End Sub

    ''' <summary>
    ''' Excel2007 maps to the xlsx extension and every other value to xls. Both the extension and
    ''' the format name are written as constants, and each write saves the file.
    ''' </summary>
    Private Sub SetExcelFormatAttributes(ByVal value As String)

        Dim extension As String

        If value = "Excel2007" Then
            extension = "xlsx"
        Else
            extension = "xls"
        End If

        SetConstant("ahExcelExt", extension)
        SetConstant("ahExcelOutputFormat", value)

    End Sub


End Class
