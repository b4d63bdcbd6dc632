Imports System.IO
Imports System.Web
Imports System.Xml
Imports braviRen

''' <summary>
''' Licensing (the encryption of the scheduler password is checked with the settings). No
''' licence file or key is made here: the only licence file is the trial the code itself writes
''' when the instance has none.
''' </summary>
Public Class LicenceTests

    Private Const AdHoc As String = "110301"

    <Fact>
    Public Sub WithoutLicenceTheCodeStartsItsOwnTrial()
        Dim inst As New TestInstance(False)
        Dim bTrial As Boolean, nDays As Integer, dtExpires As Date
        Assert.False(File.Exists(inst.FilePath("rdTrial12.lic")))

        Assert.True(cyrefenLicense10.CheckLicense(AdHoc, bTrial, nDays, dtExpires))
        Assert.True(File.Exists(inst.FilePath("rdTrial12.lic")))
        Assert.True(bTrial)
        Assert.True(nDays <= 15)
        Assert.Equal(nDays >= 0, cyrefenLicense10.IsOkToRun(GarlanixProducts.AdHoc))
    End Sub

    <Fact>
    Public Sub TamperedTrialIsRefused()
        Dim inst As New TestInstance(False)
        Dim bTrial As Boolean, nDays As Integer, dtExpires As Date
        cyrefenLicense10.CheckLicense(AdHoc, bTrial, nDays, dtExpires)
        ' Pushing the trial's end far out changes its key, which no longer matches its hash.
        Dim sFile As String = inst.FilePath("rdTrial12.lic")
        Dim licence As New XmlDocument
        licence.Load(sFile)
        Dim ele As XmlElement = licence.SelectSingleNode("//LicenseFile/License")
        Dim sKey As String = ele.GetAttribute("LicenseKey")
        ele.SetAttribute("LicenseKey", sKey.Substring(0, sKey.LastIndexOf("_"c) + 1) & "20991231")
        ele.SetAttribute("ExpirationDate", "2099-12-31")
        licence.Save(sFile)
        inst.NewHttpContext()

        Assert.Throws(Of LicenseException)(Function() cyrefenLicense10.IsOkToRun(GarlanixProducts.AdHoc))
        Assert.Contains("assignment key and license key do not match", cyrefenLicense10.GetError())
    End Sub

    <Fact>
    Public Sub UserTrackingCountsUniqueUsers()
        Dim inst As New TestInstance(False)
        Dim sFile As String = inst.FilePath("users.lic.log")
        File.WriteAllText(sFile, "")
        For Each sUser As String In {"a1b2", "c3d4", "a1b2"}
            Call New rdUserTracking(sFile, sUser, "tracked licence").LogUserAuthentication()
        Next
        Dim sContent As String = File.ReadAllText(sFile)
        Assert.Contains("UniqueUserCount=""2""", sContent)
        Assert.Contains("TotalAuthentications=""3""", sContent)
    End Sub

End Class
