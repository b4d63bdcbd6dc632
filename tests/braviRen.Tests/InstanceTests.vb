Imports System.Xml
Imports braviRen

''' <summary>
''' Instance context and connection discovery, settings (with the scheduler password they
''' keep encrypted).
''' </summary>
Public Class InstanceTests

    <Fact>
    Public Sub ContextFindsTheMetadataAndTheSourceConnectionsOfTheInstance()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()

        Assert.True(ctx.IsInitialized)
        Assert.Equal(ahUtility.ConnectionType.CN_TYPE_MYSQL, ctx.MetadataConnection.dbConnectionType)
        ' The list holds only 1, the single source connection, which is also the main connection
        ' checked next.
        Assert.Equal("1", ctx.GetConnectionIDList())
        Assert.Equal("Sales", ctx.MainConnection.Label)
        Assert.True(ctx.MainConnection.SchedulingFlag)
    End Sub

    <Fact>
    Public Sub ContextRefusesAnUnknownUserAndSettingsWithoutMetadataConnection()
        Dim inst As New TestInstance(False)
        ' An unknown user name makes WebInit throw, with that name in the message.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Call New DatabaseContext().WebInit("Nobody"))
        Assert.Contains("Nobody", ex.Message)

        ' Probing a copy whose metadata database is gone leaves the instance path as it was.
        Dim sProbe As String = inst.FilePath("Probe")
        ' The probe copy gets the definitions and two empty DLL files in bin, so it looks like an
        ' instance folder whose settings point to a metadata database that does not exist.
        FileIO.FileSystem.CopyDirectory(inst.FilePath("_Definitions"), IO.Path.Combine(sProbe, "_Definitions"))
        IO.Directory.CreateDirectory(IO.Path.Combine(sProbe, "bin"))
        IO.File.WriteAllText(IO.Path.Combine(sProbe, "bin", "rdServer.dll"), "")
        IO.File.WriteAllText(IO.Path.Combine(sProbe, "bin", "braviRen.dll"), "")
        Dim sProbeSettings As String = IO.Path.Combine(sProbe, "_Definitions", "_Settings.cyrefen")
        IO.File.WriteAllText(sProbeSettings, IO.File.ReadAllText(sProbeSettings).Replace(inst.MetaName, "braviren_gone"))
        ' With no current HttpContext, AppType returns 0 for the probe, and the process-wide
        ' instance path still names the test instance.
        System.Web.HttpContext.Current = Nothing
        Assert.Equal(0, ahUtility.AppType(sProbe))
        Assert.Equal(inst.Path, ahUtility.GetInstancePhysicalPath())

        Dim xml As New XmlDocument
        xml.Load(inst.SettingsFile)
        Dim meta As XmlElement = xml.SelectSingleNode("//Connection[@ID='ahMetadata']")
        ' Removing the ahMetadata connection and then starting a fresh HTTP context makes Init
        ' read the changed file and fail with a message naming the missing connection.
        meta.ParentNode.RemoveChild(meta)
        xml.Save(inst.SettingsFile)
        inst.NewHttpContext()
        ex = Assert.ThrowsAny(Of Exception)(Sub() Call New DatabaseContext().Init())
        Assert.Contains("ahMetadata", ex.Message)
    End Sub

    <Fact>
    Public Sub SettingsAreWrittenToTheInstanceFileAndReadBack()
        Dim inst As New TestInstance(False)
        Dim settings As New ahSettings()
        ' The third argument keys each constant, so the same name can hold different values per
        ' key. A key that was never set reads back as an empty string.
        settings.SetConstant("Archival", "False", 1)
        settings.SetConstant("Scheduling", "True", 2)
        Assert.Equal("True", settings.GetConstant("Scheduling", 2))
        settings.SetAdHocSetting("ahRowsPerPage", "50")
        ' The password is stored encrypted: the raw file does not contain it, yet a fresh
        ' ahSettings returns it as plain text.
        settings.SetSchedulerPassword("s3cret")
        settings.SaveConnectionWithID("User=ci;Password=ci;Server=localhost;Database=archive;Port=3307;", "2", "Archive",
                                      ahUtility.DatabaseType.DB_TYPE_MYSQL, ahUtility.ConnectionType.CN_TYPE_MYSQL)
        ' This string lacks the trailing semicolon that appears in the value read back.
        settings.SaveConnectionWithID("User=ci;Password=ci;Server=localhost;Database=archive;Port=3308", "3", "Archive 2",
                                      ahUtility.DatabaseType.DB_TYPE_MYSQL, ahUtility.ConnectionType.CN_TYPE_MYSQL)

        Dim raw As String = IO.File.ReadAllText(inst.SettingsFile)
        Assert.DoesNotContain("s3cret", raw)
        ' A new ahSettings reads everything back from the instance file written above rather than
        ' from memory.
        Dim reread As New ahSettings()
        Assert.Equal("False", reread.GetConstant("Archival", 1))
        Assert.Equal("True", reread.GetConstant("Scheduling", 2))
        Assert.Equal("50", reread.RowsPerPage)
        Assert.Equal("s3cret", reread.SchedulerPassword)
        Assert.Equal("User=ci;Password=ci;Server=localhost;Database=archive;Port=3307;", reread.SourceConnections.Find("2").ConnectionString)
        Assert.Equal("User=ci;Password=ci;Server=localhost;Database=archive;Port=3308;", reread.SourceConnections.Find("3").ConnectionString)
        Assert.Equal("", reread.GetConstant("Archival", 3))
    End Sub

End Class
