Imports System.Xml
Imports braviRen

''' <summary>
''' B1 instance context and connection discovery, B2 settings.
''' </summary>
Public Class InstanceTests

    <Fact>
    Public Sub ContextFindsTheMetadataAndTheSourceConnectionsOfTheInstance()
        Dim inst As New TestInstance()
        Dim ctx As DatabaseContext = inst.Context()

        Assert.True(ctx.IsInitialized)
        Assert.Equal(ahUtility.ConnectionType.CN_TYPE_MYSQL, ctx.MetadataConnection.dbConnectionType)
        Assert.Equal("1", ctx.GetConnectionIDList())
        Assert.Equal("Sales", ctx.MainConnection.Label)
        Assert.True(ctx.MainConnection.SchedulingFlag)
    End Sub

    <Fact>
    Public Sub ContextRefusesAnUnknownUserAndSettingsWithoutMetadataConnection()
        Dim inst As New TestInstance(False)
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Call New DatabaseContext().WebInit("Nobody"))
        Assert.Contains("Nobody", ex.Message)

        Dim xml As New XmlDocument
        xml.Load(inst.SettingsFile)
        Dim meta As XmlElement = xml.SelectSingleNode("//Connection[@ID='ahMetadata']")
        meta.ParentNode.RemoveChild(meta)
        xml.Save(inst.SettingsFile)
        inst.NewHttpContext()
        ex = Assert.ThrowsAny(Of Exception)(Sub() Call New DatabaseContext().Init())
        Assert.Contains("ahMetadata", ex.Message)
    End Sub

End Class
