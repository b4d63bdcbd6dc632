Public Class ahMetadataTests

    <Fact>
    Public Sub TheSchemaHoldsTheAdminUser()
        MetadataDatabase.Create()
        Dim md As New braviRen.ahMetadata(MetadataDatabase.Connection())
        Assert.Equal(1, md.GetUserID("Admin"))
    End Sub

End Class
