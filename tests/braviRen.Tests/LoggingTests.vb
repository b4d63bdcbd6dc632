Imports System.Configuration
Imports System.IO
Imports System.Web
Imports System.Xml
Imports braviRen

''' <summary>
''' Logging of user actions, the error log and the profile provider.
''' </summary>
Public Class LoggingTests

    ''' <summary>Logging on, to connection sConnectionID, of report creations.</summary>
    Private Shared Sub LogReportCreations(ByVal inst As TestInstance, ByVal sConnectionID As String)
        ' LogReportCreations writes two settings, the logging switch with its connection and then
        ' the event list, each through its own new ahSettings, and calls NewHttpContext only after
        ' both are saved. The callers then read HttpContext.Current.Session, which belongs to this
        ' new context.
        Dim settings As New ahSettings()
        settings.SetLogInfo(True, sConnectionID)
        ' The event list holds a single LogEvent that ties the CreateReport event to a LogEvent
        ' action. It has no entry for DeleteReport.
        Dim events As XmlElement = New XmlDocument().CreateElement("EventLogging")
        events.InnerXml = "<LogEvent EventName=""CreateReport""><Action TaskID=""LogEvent"" ID=""actLogCreateReport"" /></LogEvent>"
        Call New ahSettings().SaveLogEvents(events)
        inst.NewHttpContext()
    End Sub

    <Fact>
    Public Sub BuildingANewReportIsLoggedWhenLoggingIsOn()
        Dim inst As New TestInstance()
        LogReportCreations(inst, "1")
        Dim ctx As DatabaseContext = inst.Context()
        ' ValidateLogConnection gets freshly read settings from ahUtility.NewSettings. The test
        ' expects it to leave its verdict in the session key ahIsLoggingOn as the string "True",
        ' not as a Boolean, since Assert.Equal compares the string with the stored object.
        Call New ahLogManager().ValidateLogConnection(ahUtility.NewSettings())
        Assert.Equal("True", HttpContext.Current.Session("ahIsLoggingOn"))

        Dim report As ngReportMetadata = ReportTests.CustomerTable(inst, ctx)
        report.Save(1, 1, inst.Path, Nothing)
        Call New NewReportBuilder(True, report, ",").Build(New ahMetadata(ctx.MetadataConnection), inst.Path, Nothing)
        ' The build and this explicit DeleteReport insert are two chances to write a log line. The
        ' assertions below accept exactly one line, which must name CreateReport and carry this
        ' report's ID, for example ReportID=ahReport7 for ID 7.
        Call New ahLogManager().InsertLog(ahLogManager.LogAction.DeleteReport, "ReportID=ahReport" & report.ID)

        Dim lines As String() = File.ReadAllLines(inst.FilePath("Log", "rdEventLog.txt"))
        ' Assert.Single fails both on an empty log file and on one with two or more lines.
        Dim line As String = Assert.Single(lines)
        Assert.Contains("CreateReport", line)
        Assert.Contains("ReportID=ahReport" & report.ID, line)
    End Sub

    <Fact>
    Public Sub UnreachableLogDatabaseTurnsLoggingOffAndIsNoted()
        Dim inst As New TestInstance(False)
        ' Connection ID 9 points at a MySQL database that the schema never creates. It is saved
        ' before LogReportCreations so that logging is switched on against a target that cannot be
        ' opened.
        Call New ahSettings().SaveConnectionWithID("User=ci;Password=ci;Server=localhost;Database=braviren_no_such_log;Port=3306;", "9", "Log",
                                                   ahUtility.DatabaseType.DB_TYPE_MYSQL, ahUtility.ConnectionType.CN_TYPE_MYSQL)
        LogReportCreations(inst, "9")
        Dim sErrorFile As String = inst.FilePath("Log", "session.log")
        ' The Log folder is created and the session's ahErrorLog is set to a file in it before
        ' validation, because the test reads that file afterwards for the turned-off notice.
        Directory.CreateDirectory(inst.FilePath("Log"))
        HttpContext.Current.Session("ahErrorLog") = sErrorFile
        Call New ahLogManager().ValidateLogConnection(ahUtility.NewSettings())
        Assert.Equal("False", HttpContext.Current.Session("ahIsLoggingOn"))
        Assert.Contains("Application Logging has been turned OFF", File.ReadAllText(sErrorFile))
    End Sub

    <Fact>
    Public Sub ErrorLogEntriesAreAppended()
        Dim inst As New TestInstance(False)
        ' The two calls differ in every argument but the source, and the test expects both
        ' messages to come back in call order. The second entry is therefore added after the first
        ' rather than replacing it.
        ahErrorLog.AddEntry("Builder", "first", False, False, "")
        ahErrorLog.AddEntry("Builder", "second", True, True, "S")
        Dim log As New XmlDocument
        log.Load(inst.FilePath("Log", "ahErrLog.xml"))
        Assert.Equal({"first", "second"}, log.SelectNodes("/ErrorLog/Entry").Cast(Of XmlElement).Select(Function(e) e.GetAttribute("Error")))
    End Sub

    ''' <summary>
    ''' ProfileProperties builds a collection of string-typed, string-serialized properties by name.
    ''' A caller can then index it by name, as the profile test does to get a single
    ''' SettingsProperty.
    ''' </summary>
    Private Shared Function ProfileProperties(ByVal ParamArray names As String()) As SettingsPropertyCollection
        Dim properties As New SettingsPropertyCollection
        For Each sName As String In names
            properties.Add(New SettingsProperty(sName) With {.PropertyType = GetType(String), .SerializeAs = SettingsSerializeAs.String})
        Next
        Return properties
    End Function

    <Fact>
    Public Sub ProfileIsKeptPerUserAndTheThemeComesFromTheOrganization()
        Dim inst As New TestInstance(False)
        Dim ctx As DatabaseContext = inst.Context()
        ' User group 1 gets the theme Dark here, directly in the metadata. The provider is later
        ' expected to return it as ApplicationTheme, although no value for that property is ever
        ' set through the provider.
        Call New ahMetadata(ctx.MetadataConnection).UpdateUserGroup(1, "Default", "", "Dark")
        ' The provider runs against this session state: the product code, a security object for
        ' user Admin, the database context and user group 1.
        HttpContext.Current.Session("ahProduct") = "AH"
        HttpContext.Current.Session("rdSecurity") = New rdServer.rdSecurity With {.UserName = "Admin"}
        HttpContext.Current.Session("ahDBContext") = ctx
        HttpContext.Current.Session("ahUserGroupID") = 1
        Dim provider As New ahDataProfileProvider
        provider.Initialize("ahProfile", New Specialized.NameValueCollection)

        Dim values As New SettingsPropertyValueCollection
        values.Add(New SettingsPropertyValue(ProfileProperties("Language")("Language")) With {.PropertyValue = "fr"})
        provider.SetPropertyValues(New SettingsContext, values)

        Dim read As SettingsPropertyValueCollection = provider.GetPropertyValues(New SettingsContext, ProfileProperties("Language", "ApplicationTheme"))
        Assert.Equal("fr", read("Language").PropertyValue)
        Assert.Equal("Dark", read("ApplicationTheme").PropertyValue)

        ' After only the product code changes, the same user's Language reads back as Nothing. The
        ' saved "fr" is therefore kept per product as well as per user.
        HttpContext.Current.Session("ahProduct") = "AL"
        Assert.Null(provider.GetPropertyValues(New SettingsContext, ProfileProperties("Language"))("Language").PropertyValue)
    End Sub

End Class
