Imports System.Xml
Imports System.Text
Imports rdHash

''' <summary>
''' Class used by the Garlanix Analytics Platform to verify license settings.
''' </summary>
Public Class cyrefenLicense10
#Region "Enumerators"

    Private Enum ReasonItFailed
        CorruptFileExpirationDate = 0
        CorruptFileXml = 1
        CorruptFileShortLicenseKey = 2
        CorruptFileShortAssignmentKey = 3
        CorruptFileLicenseKey = 4
        CorruptFileHashError = 5
        CorruptFileKeyExpirationDate = 6

        Expired = 7
        ExpiredGracePeriod = 8
        Invalid = 9
        InvalidFilename = 10
        InGracePeriod = 11
        NoLicenseFiles = 12
        PermissionError = 13
        TrialExpired = 14
        WrongComputer = 15
    End Enum

#End Region

#Region "Constants"

    ''' <summary>
    ''' Session variable prefix
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _sSessionKey As String = "rdSessionKey_"

    ''' <summary>
    ''' Session variable used to store any license errors encountered.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _sLicenseErrors As String = "rdLicenseErrors"

    ''' <summary>
    ''' Salt used for hashing.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _sSalt As String = "Z01M.1Xi"

    ''' <summary>
    ''' Registry entry used by the trial license process.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _sRegistryKey As String = "COMPUTER\HKEY_LOCAL_MACHINE\SOFTWARE\DraviRel"

#End Region

#Region "Public Functions"

    Public Shared SyncFileHandler As New Object

    ''' <summary>
    ''' Checks license for a list of valid licenses.
    ''' </summary>
    ''' <param name="sXmlSettings">Settings file document, to check for OemDistributionLicense. If not set then will default to the settings file.</param>
    ''' <returns>True = license found, False = error.</returns>
    ''' <remarks></remarks>
    Public Shared Function CheckLicense(Optional sXmlSettings As String = "") As Boolean
        Dim bRetVal As Boolean = False

        Try
            If Not System.Web.HttpContext.Current Is Nothing AndAlso _
                Not System.Web.HttpContext.Current.Session Is Nothing Then
                Dim nCnt As Integer = System.Web.HttpContext.Current.Session.Count - 1
                Dim sKey As String
                Dim sProductCode As String
                Dim sHash As String
                For i As Integer = 0 To nCnt
                    sKey = System.Web.HttpContext.Current.Session.Keys(i)
                    If Not String.IsNullOrEmpty(sKey) AndAlso sKey.StartsWith(_sSessionKey) Then
                        sProductCode = sKey.Substring(sKey.IndexOf("_") + 1)
                        sHash = System.Web.HttpContext.Current.Session(sKey)
                        If (sHash = GenerateHash(Date.Now.ToString("yyyyMMdd") & sProductCode)) Then
                            bRetVal = True
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        If bRetVal = False Then
            If sXmlSettings = "" Then sXmlSettings = LoadSettingsFile()
            bRetVal = LoadValidLicenses(sXmlSettings)
        End If

        Return bRetVal
    End Function

    ''' <summary>
    ''' License check for the specified product, using the license file in the license folder.
    ''' </summary>
    ''' <param name="sProductCode">Code for the product.</param>
    ''' <param name="bIsTrialKey">out: Is the license file a trial license file</param>
    ''' <param name="nDaysRemaining">out: Days remaining until expiration.</param>
    ''' <param name="dtDateExpires">out: Expiration date in the license key.</param>
    ''' <returns>True = license found, False = error.</returns>
    ''' <remarks></remarks>
    Public Shared Function CheckLicense(ByVal sProductCode As String, _
                                        ByRef bIsTrialKey As Boolean, _
                                        ByRef nDaysRemaining As Integer, _
                                        ByRef dtDateExpires As Date) As Boolean
        Dim sLicenseFilename As String = LicenseFolder() & IO.Path.DirectorySeparatorChar & "cyrefen" & sProductCode & ".lic"
        Return CheckLicense(sProductCode, sLicenseFilename, bIsTrialKey, nDaysRemaining, dtDateExpires)
    End Function

    ''' <summary>
    ''' License check for the specified product
    ''' </summary>
    ''' <param name="sProductCode">Code for the product.</param>
    ''' <param name="sLicenseFilename">Full path of license file.</param>
    ''' <param name="bIsTrialKey">out: Is the license file a trial license file</param>
    ''' <param name="nDaysRemaining">out: Days remaining until expiration.</param>
    ''' <param name="dtDateExpires">out: Expiration date in the license key.</param>
    ''' <returns>True = license found, False = error.</returns>
    ''' <remarks></remarks>
    Public Shared Function CheckLicense(ByVal sProductCode As String, _
                                        ByVal sLicenseFilename As String, _
                                        ByRef bIsTrialKey As Boolean, _
                                        ByRef nDaysRemaining As Integer, _
                                        ByRef dtDateExpires As Date) As Boolean

        ClearLicenseMessage()
        Dim bRetVal As Boolean = False

        If Not IO.File.Exists(sLicenseFilename) Then
            Dim i As Integer = sLicenseFilename.LastIndexOf(IO.Path.DirectorySeparatorChar)
            If i >= 0 Then
                sLicenseFilename = sLicenseFilename.Substring(0, i + 1) & "rdTrial12.lic"
            Else
                sLicenseFilename = "rdTrial12.lic"
            End If
        End If

        If sLicenseFilename.Contains("rdTrial12.lic") AndAlso Not IO.File.Exists(sLicenseFilename) Then
            GenerateTrialLicense(sProductCode, sLicenseFilename)
        End If

        If IO.File.Exists(sLicenseFilename) Then
            Dim xLicenseFile As New XmlDocument
            xLicenseFile.Load(sLicenseFilename)
            Dim sError As String = ""
            Dim eProductCode As GarlanixProducts = CType(sProductCode, GarlanixProducts)

            ProcessLicenseXML(eProductCode, sLicenseFilename, xLicenseFile, sError)

            Dim eleLicense As XmlElement
            eleLicense = xLicenseFile.SelectSingleNode("//LicenseFile/License")

            If Not eleLicense Is Nothing Then
                Dim sLicenseKey As String = eleLicense.GetAttribute("LicenseKey").Trim()
                Dim dtFileExpirationDate As Date

                Dim sKeyProductCode As String = ""
                ParseFileKey(sLicenseKey, sKeyProductCode, dtFileExpirationDate, sError, bIsTrialKey)
                dtDateExpires = dtFileExpirationDate
                Dim dtTimeSpan As TimeSpan = dtFileExpirationDate.Date - Date.Now.Date
                nDaysRemaining = dtTimeSpan.Days()

                bRetVal = True
            End If
        Else
            ErrorMessage(ReasonItFailed.NoLicenseFiles, ProductCodeToName(sProductCode), sProductCode)
        End If

        Return bRetVal
    End Function

    ''' <summary>
    ''' Checks cached session information for us to determine if onr can run a License specific feature.
    ''' </summary>
    ''' <param name="eGarlanixProduct">The Garlanix product to check (do we have a license for it).</param>
    ''' <returns>True = License OK, false = no license.</returns>
    ''' <remarks>If we have no session object, the license file is checked directly.</remarks>
    Public Shared Function IsOkToRun(ByVal eGarlanixProduct As GarlanixProducts) As Boolean
        Dim bRetVal As Boolean = False

        Dim sProductCode As String = EnumToProductCode(eGarlanixProduct)
        Dim sSessionKey As String = _sSessionKey + sProductCode

        If Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Session Is Nothing Then
            If IsNothing(System.Web.HttpContext.Current.Session(sSessionKey)) Then
                CheckLicense()
            End If

            If Not System.Web.HttpContext.Current.Session(sSessionKey) Is Nothing Then
                If KeyIsValid(sProductCode) Then bRetVal = True
            End If
        Else
            bRetVal = KeyIsValid(sProductCode)
        End If

        Return bRetVal
    End Function

    ''' <summary>
    ''' Checks session variable for license error.
    ''' </summary>
    ''' <returns>Message of the error, returns "" if none was found</returns>
    ''' <remarks></remarks>
    Public Shared Function GetError() As String
        Dim sbError As New StringBuilder
        Dim bHasError As Boolean = False

        If Not System.Web.HttpContext.Current Is Nothing Then
            If Not System.Web.HttpContext.Current.Session(_sLicenseErrors) Is Nothing Then
                Dim sError As String = System.Web.HttpContext.Current.Session(_sLicenseErrors)
                If sError.Length > 0 Then
                    If sbError.ToString().Contains(sError) Then
                        'Already appended this
                    Else
                        If bHasError Then sbError.AppendLine("<br>")
                        sbError.AppendLine(sError)
                        bHasError = True
                    End If
                End If
            End If
        End If

        If bHasError Then sbError.AppendLine("<div style=""border-top: 1px solid red; width: 100%; margin-top: 4px;padding-top: 4px; text-align: left"">" & _
            "<a href=""" & GetLink() & """ target=""_New"">Click here</a> to visit Garlanix DevNet and learn more.</div>")

        Return FormatError(sbError.ToString)
    End Function

    ''' <summary>
    ''' Checks for proper license and throws exception if not found
    ''' </summary>
    ''' <param name="xE">XMlElement with text to name the feature for this License Check.</param>
    ''' <param name="sProduct">Product to check. Current names are Basic, Pro (Prox and Star), Ent, and ETL.</param>
    ''' <param name="eProduct">Enum version of the product code</param>
    ''' <param name="bThrowException">From configuration.  When True the exception is thrown, otherwise the error is stored in the session.</param>
    ''' <remarks></remarks>
    Public Shared Function LicenseCheck(ByVal xE As XmlElement, _
                                         Optional ByVal sProduct As String = "Ent", _
                                         Optional ByVal eProduct As GarlanixProducts = GarlanixProducts.Info_Server, _
                                         Optional ByVal bThrowException As Boolean = True) As String
        Return LicenseCheck(xE.Name & " element", 0, sProduct, eProduct, bThrowException)
    End Function

    ''' <summary>
    ''' Checks for proper license and throws exception if not found
    ''' </summary>
    ''' <param name="sFeature">String that is appended to the error message to help name what feature is needed.</param>
    ''' <param name="nPutZeroHere">Unused except to have other than string in signature.</param>
    ''' <param name="sProduct">Product to check. Current names are Basic, Pro (Prox and Star), Ent, and ETL.</param>
    ''' <param name="eProduct">Enum version of the product code</param>
    ''' <param name="bThrowException">From configuration.  When True the exception is thrown, otherwise the error is stored in the session.</param>
    ''' <remarks></remarks>
    Public Shared Function LicenseCheck(ByVal sFeature As String, _
                                        ByVal nPutZeroHere As Integer, _
                                        Optional ByVal sProduct As String = "Ent", _
                                        Optional ByVal eProduct As GarlanixProducts = GarlanixProducts.Info_Server, _
                                        Optional ByVal bThrowException As Boolean = True) As String
        Return LicenseCheck("In order to use the " & sFeature & ", you will need to obtain and install a Garlanix Info Server license file for this machine " & _
            "(" & System.Environment.MachineName.ToUpper(System.Globalization.CultureInfo.InvariantCulture) & ").", _
            sProduct, eProduct, bThrowException)
    End Function

    ''' <summary>
    ''' This is a backup; tests to be sure we can run.
    ''' </summary>
    ''' <param name="sMessage">String that is appended to the error message to help name what feature is needed.</param>
    ''' <param name="sProduct">Product to check. Current names are Basic, Pro (Prox and Star), Ent, and ETL.</param>
    ''' <param name="eProduct">Enum version of the product code</param>
    ''' <param name="bThrowException">From configuration. When True the exception is thrown, otherwise the error is stored in the session.</param>
    ''' <remarks></remarks>
    Public Shared Function LicenseCheck(ByVal sMessage As String, _
                                        Optional ByVal sProduct As String = "Ent", _
                                        Optional ByVal eProduct As GarlanixProducts = GarlanixProducts.Info_Server, _
                                        Optional ByVal bThrowException As Boolean = True) As String
        Dim sRetval As String = ""

        If Not IsOkToRun(eProduct) Then
            sRetval = sMessage
            If bThrowException Then
                Throw New LicenseException(sMessage)
            Else
                SetLicenseError(sMessage)
            End If
        End If

        Return sRetval
    End Function

    ''' <summary>
    ''' Generates License Key for license revoke list.
    ''' </summary>
    ''' <param name="sProductCode">The ProductCode for which the key is being generated.</param>
    ''' <param name="sLicenseNumber">The license number for which the key is being generated.</param>
    ''' <param name="sCompanyName">the company name for which the key is being generated.</param>
    ''' <param name="sExpirationDate">The expiration date for which the key is being generated.</param>
    ''' <returns>The generated license key.</returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateLicenseKey(ByVal sProductCode As String, _
                                              ByVal sLicenseNumber As String, _
                                              ByVal sCompanyName As String, _
                                              ByVal sExpirationDate As String) As String

        Dim sRetVal As String = ""
        sProductCode = sProductCode.Trim
        sLicenseNumber = sLicenseNumber.Trim
        sCompanyName = sCompanyName.Trim

        Dim sErrorMessage As String = ""

        If sProductCode.Length = 0 Then
            sErrorMessage &= "ProductCode, "
        End If

        If sLicenseNumber.Length = 0 Then
            sErrorMessage &= "LicenseNumber, "
        End If

        If sCompanyName.Length = 0 Then
            sErrorMessage &= "CompanyName, "
        End If

        Dim dtExpirationDate As DateTime
        Dim sExpirationDateToStore As String = sExpirationDate

        If sErrorMessage.Length = 0 Then
            If Date.TryParse(sExpirationDate, dtExpirationDate) Then
                sExpirationDateToStore = dtExpirationDate.ToString("yyyyMMdd")
            Else
                sErrorMessage = "ExpirationDate is invalid."
            End If
        End If


        If sErrorMessage.Length = 0 Then
            sRetVal = String.Format("{0}_{1}_{2}_{3}", sProductCode, sLicenseNumber.PadLeft(6, "0"c), sCompanyName.Replace("_", " "), sExpirationDateToStore)
        Else
            Throw New System.Exception("Missing values for " & sErrorMessage.TrimEnd(", ".ToCharArray))
        End If

        Return sRetVal
    End Function

    ''' <summary>
    ''' Creation of Trial license file
    ''' </summary>
    ''' <param name="sProductCode">licensing product code</param>
    ''' <param name="sSaveTo">Full name of the file</param>
    ''' <remarks></remarks>
    Public Shared Sub GenerateTrialLicense(ByVal sProductCode As String, ByVal sSaveTo As String)

        Try
            Dim sProductName As String = "Garlanix Product Trial License"
            UpdateRegistry(sProductCode)

            Dim lDateValue As Long = -1
            Dim bKeyFound As Boolean = KeyFound(sProductCode, lDateValue)
            Dim dtTempDate As Date = Date.Now.Date
            Dim dtExpirationDate As Date = dtTempDate.AddDays(15)

            Dim sResult As String
            If lDateValue <> -1 Then
                Try
                    dtExpirationDate = New Date(lDateValue)
                    If dtExpirationDate > Now.AddDays(20) Then
                        dtExpirationDate = Now.AddDays(15)
                        AddRegistryKey(sProductCode)
                    End If
                Catch
                End Try
            End If

            If dtExpirationDate < Now.Date.AddYears(-5) Then
                bKeyFound = False
                dtExpirationDate = Date.Now.Date.AddDays(15)
            End If

            sResult = GenerateLicenseFile(sProductName, sProductCode, "96O231", "Trial Key", "support@vendor.example", "Trial Key", System.Environment.MachineName(), dtExpirationDate.ToString("yyyy-MM-dd"), False)

            Dim xDoc As New XmlDocument()
            xDoc.LoadXml(sResult)
            xDoc.Save(sSaveTo)

            If Not bKeyFound Then
                AddRegistryKey(sProductCode)
            End If

        Catch ex As Exception
            System.Diagnostics.EventLog.WriteEntry("Garlanix Analytics Trial License", _
                String.Format("Could not create trial license, please contact Garlanix Analytics (www.vendor.example) to obtain one. Setup will now continue.{0}{0}Reason: {1}{0}{0}Stack Trace:{2}", vbCrLf, ex.Message, ex.StackTrace), _
                System.Diagnostics.EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Generates full XML license file document
    ''' </summary>
    ''' <param name="sProductName">Name of the licensing product.</param>
    ''' <param name="sProductCode">Licensing product code.</param>
    ''' <param name="sLicenseNumber">License number.</param>
    ''' <param name="sCompanyName">Name of the company.</param>
    ''' <param name="sEmail">Contact person email.</param>
    ''' <param name="sContact">Contact name.</param>
    ''' <param name="sComputerName">Name of the licensing computer.</param>
    ''' <param name="sExpirationDate">Date of the license expiration.</param>
    ''' <returns>License key formatted as XML string.</returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateLicenseFile(Byval sProductName As String, _
                                               ByVal sProductCode As String, _
                                               ByVal sLicenseNumber As String, _
                                               ByVal sCompanyName As String, _
                                               ByVal sEmail As String, _
                                               ByVal sContact As String, _
                                               ByVal sComputerName As String, _
                                               ByVal sExpirationDate As String, _
                                               ByVal bCountUniqueUsers As Boolean) As String

        Dim sRetVal As String = Nothing
        Dim sKey As String = "N/A"
        Try
            sProductName = sProductName.Trim()
            sEmail = sEmail.Trim()
            sContact = sContact.Trim()
            sComputerName = sComputerName.Trim.ToUpper(Globalization.CultureInfo.InvariantCulture)
            sExpirationDate = sExpirationDate.Trim

            Dim sErrorMessage As String = ""

            If sProductName.Length = 0 Then
                sErrorMessage &= "ProductName, "
            End If

            If sEmail.Length = 0 Then
                sErrorMessage &= "Email, "
            End If

            If sContact.Length = 0 Then
                sErrorMessage &= "Contact, "
            End If

            If sComputerName.Length = 0 Then
                sErrorMessage &= "ComputerName, "
            End If

            If sExpirationDate.Length = 0 Then
                sErrorMessage &= "ExpirationDate, "
            End If

            If sErrorMessage.Length = 0 Then

                Dim dtExpirationDate As DateTime
                If Date.TryParse(sExpirationDate, dtExpirationDate) Then
                    sExpirationDate = dtExpirationDate.ToString("yyyy-MM-dd")
                Else
                    Throw New System.Exception("The provided expiration date " & sExpirationDate & " is not a valid date.")
                End If


                sKey = GenerateLicenseKey(sProductCode, sLicenseNumber, sCompanyName, sExpirationDate)

                Dim xLicense As New XmlDocument
                '<LicenseFile>
                Dim eleRoot As XmlElement = xLicense.CreateElement("LicenseFile")
                xLicense.AppendChild(eleRoot)
                '    <Product Name="Garlanix.Etl" />
                Dim eleElem As XmlElement = xLicense.CreateElement("Product")
                eleElem.SetAttribute("Name", sProductName)
                eleRoot.AppendChild(eleElem)
                '    <Customer Name="" Email="" Contact="" />
                eleElem = xLicense.CreateElement("Customer")
                eleElem.SetAttribute("Name", sCompanyName)
                eleElem.SetAttribute("Email", sEmail)
                eleElem.SetAttribute("Contact", sContact)
                eleRoot.AppendChild(eleElem)
                '    <License ComputerName="" ExpirationDate="" CountUniqueUsers="" LicenseKey="" AssignmentKey="" />
                eleElem = xLicense.CreateElement("License")
                eleElem.SetAttribute("ComputerName", sComputerName)
                eleElem.SetAttribute("CountUniqueUsers", IIf(bCountUniqueUsers, "True", "False"))
                eleElem.SetAttribute("ExpirationDate", sExpirationDate)
                eleElem.SetAttribute("LicenseKey", sKey)
                eleElem.SetAttribute("AssignmentKey", GenerateHash(sKey & IIf(bCountUniqueUsers = False, "", "_1"), sComputerName))
                eleRoot.AppendChild(eleElem)

                sRetVal = xLicense.OuterXml

            Else
                Throw New System.Exception("Missing values for " & sErrorMessage.TrimEnd(", ".ToCharArray))
            End If
        Catch ex As Exception
            Throw New System.Exception("Error while trying to generate the license file." & ex.Message & _
                                       String.Format(" Parameter values: Product Code = {0}, LicenseNumber = {1}, CompanyName = {2}, ExpirationDate = {3}, Key = {4}, ComputerName = {5}.", _
                                       sProductCode, sLicenseNumber, sCompanyName, sExpirationDate, sKey, sComputerName))
        End Try

        Return sRetVal
    End Function

    Public Shared Function GetFullXPath(ByVal xNode As XmlNode) As String
        Dim sRet As String = ""
        Dim sFullPath As String = ""

        If Not xNode Is Nothing Then

            sFullPath = "/" & xNode.Name

            Dim xParent As XmlNode = xNode
            Dim nTries As Integer = 100
            Do
                Dim xGrandParent As XmlNode = xParent.ParentNode
                If Not xGrandParent Is Nothing Then
                    sFullPath = "/" & xGrandParent.Name & sFullPath

                    xParent = xGrandParent
                End If
                nTries -= 1
            Loop While nTries > 0 AndAlso Not xParent Is Nothing AndAlso Not xParent.Equals(xNode.OwnerDocument.DocumentElement)

            sRet = "/" & sFullPath
        End If

        Return sRet
    End Function


    Public Shared Function FormatSkippedMessage(ByVal xElement As XmlElement) As String
        Return FormatSkippedMessage(String.Format("To use the {0} element you must have at least an Info Server license.", xElement.Name))
    End Function

    Public Shared Function FormatSkippedMessage(ByVal sMessage As String) As String
        Return String.Format("<table style='border: 1px solid #CC0000; text-align: left; padding: 4px 8px; background-color: #FFFFDD;font-size: 14px' cellspacing='0' cellpadding='0'><tr><td style='background-color: #CC0000; color: white;text-align: left;font-size: 14px'>Element Skipped:</td></tr><tr><td style='text-align: left; padding-left: 25px; padding-right: 25px;font-size: 14px'>{0}</td></tr></table>", sMessage)
    End Function

    Public Shared Function ReturnErrorPage(ByVal sError As String) As String
        Return ReturnErrorPage(sError, Nothing)
    End Function

    Public Shared Function ReturnErrorPage(ByVal sError As String, ByVal ex As Exception) As String
        Dim sRetval As String

        Dim sEx As String = ""
        Dim sErrorPage As String = ExceptionToHtmlPage(ex)
        If sErrorPage.Length > 0 Then
            sEx = String.Format("<rdE ADetail=""{0}"" />", System.Xml.XmlConvert.EncodeName(sErrorPage))
        End If

        If System.Web.HttpContext.Current.Server.MapPath(".").Contains("rdWidget") Then
            sRetval = FormatError(sError & String.Format("<div style=""text-align:left;width: 100%; padding-top: 10px;font-size: 14px"" /><a href=""{0}"" target=""_New"" style=""font-size: 14px"">Click here</a> to visit Garlanix DevNet and learn more. ", GetLink))
        Else
            sRetval = "<html><title>License File Error</title><body>" & FormatError(sError & _
                "<div style=""text-align:left;width: 100%; padding-top: 10px;font-size: 14px""><a href=""" & GetLink() & """ target=""_New"" style=""font-size: 14px"">Click here</a> to visit Garlanix DevNet and learn more. ") & _
                sEx & _
            "</body></html>"
        End If

        Return sRetval
    End Function

#End Region

#Region "Friend Functions"

    Private Shared Function ExceptionToHtmlPage(ByVal ex As Exception) As String
        Dim sRetVal As String
        If Not ex Is Nothing Then
            Try
                Dim sbHtml As New Text.StringBuilder
                sbHtml.AppendLine("<html><title>Error Detail</title><body>")
                sbHtml.AppendLine("<div Class=""GroupHdr"">Detailed Error Report</div>")

                Dim sExHdr As String = "There was an error while processing your request."
                While Not IsNothing(ex)
                    sbHtml.AppendLine("<table class='TopError' cellSpacing='0' cellPadding='0' width='100%' border='0'>")
                    sbHtml.AppendLine("<tr><td><b>" & sExHdr & "</b></td></tr>")

                    Try
                        sbHtml.AppendLine("<tr><td><b>Message: </b><br/>" & ex.Message & "</td></tr>")
                        sbHtml.AppendLine("<tr><td><b>Source: </b><br/>" & ex.Source & "</td></tr>")
                        If Not IsNothing(ex.StackTrace) Then
                            sbHtml.AppendLine("<tr><td><b>Stack Trace: </b><br/>" & ex.StackTrace.Replace(vbLf, "<br/>") & "<br/></td></tr>")
                        End If

                    Catch
                    End Try
                    sbHtml.AppendLine("</table>")
                    ex = ex.InnerException
                    sExHdr = "Inner error:"
                End While
                sbHtml.AppendLine("</body></html>")

                sRetVal = sbHtml.ToString
            Catch ex2 As Exception
                sRetVal = ""
            End Try
        Else
            sRetVal = ""
        End If

        Return sRetVal
    End Function

    ''' <summary>
    ''' Process trial license file.
    ''' </summary>
    ''' <param name="sLicenseFilePath">Licanse file location.</param>
    ''' <param name="eFileProductCode">Product to check.</param>
    ''' <returns>True means OK.</returns>
    ''' <remarks>Product part is always checked.</remarks>
    Private Shared Function ProcessTrialLicense(ByVal sLicenseFilePath As String, ByRef eFileProductCode As GarlanixProducts) As Boolean
        Dim bRetVal As Boolean = False
        Dim sError As String = ""


        Dim eOrigProductCode As GarlanixProducts = eFileProductCode
        Try
            Dim xLicenseFile As New XmlDocument
            xLicenseFile.Load(sLicenseFilePath)
            Dim eleLicense As XmlElement
            eleLicense = xLicenseFile.SelectSingleNode("//LicenseFile/License")

            If Not eleLicense Is Nothing And eleLicense.GetAttribute("LicenseKey").StartsWith(EnumToProductCode(eFileProductCode)) Then
                ' Nothing needs to be checked
                bRetVal = True
            ElseIf Not eleLicense Is Nothing Then
                Dim bIsTrialKey As Boolean = False
                Dim bIsOEM As Boolean = False
                Dim sLicenseKey As String = eleLicense.GetAttribute("LicenseKey")
                Dim sAssignmentKey As String = eleLicense.GetAttribute("AssignmentKey")
                Dim sFileComputerName As String = eleLicense.GetAttribute("ComputerName")
                Dim sTempExpirationDate As String = eleLicense.GetAttribute("ExpirationDate")
                If sTempExpirationDate.Contains("T") Then sTempExpirationDate = sTempExpirationDate.Substring(0, sTempExpirationDate.IndexOf("T"))
                Dim dtFileExpirationDate As Date
                Date.TryParse(sTempExpirationDate, dtFileExpirationDate)

                If sLicenseFilePath.Contains("rdTrial12.lic") Then bIsTrialKey = True
                If sFileComputerName = "LOGIOEM" Then bIsOEM = True

                If DoSilentKeyCheck(sLicenseKey, sAssignmentKey, sFileComputerName, dtFileExpirationDate, eFileProductCode, sError, bIsTrialKey, bIsOEM) Then
                    bRetVal = True
                    eFileProductCode = eOrigProductCode
                End If
            End If
        Catch
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Checks for a list of valid licenses.
    ''' </summary>
    ''' <param name="sXmlSettings">
    ''' Settings file document, to check for OemDistributionLicense. 
    ''' If not set then will default to the settings file.
    ''' </param>
    ''' <returns>True = license found, False = error.</returns>
    ''' <remarks></remarks>
    Private Shared Function LoadValidLicenses(ByVal sXmlSettings As String) As Boolean
        Dim bRetVal As Boolean = False
        Dim sError = ""

        Dim bHasLicense As Boolean = False
        Dim eFileProductCode As GarlanixProducts = GarlanixProducts.Report
        Dim bHasLicenseFile As Boolean = False

        Dim aryBreakout As GarlanixProducts() = {GarlanixProducts.AdHoc, _
                                             GarlanixProducts.ETL, _
                                             GarlanixProducts.Info_Studio_And_Server, _
                                             GarlanixProducts.Info_Server, _
                                             GarlanixProducts.Report, _
                                             GarlanixProducts.Product_Trial}
        Dim sbError As New StringBuilder

        ' Settings file check
        If sXmlSettings <> "" Then
            Try
                Dim bHadKey As Boolean = False
                If CheckSettingsFile(sXmlSettings, eFileProductCode, bHadKey) Then
                    If Not bHasLicense Then
                        bHasLicense = True
                    End If
                    bHasLicenseFile = True
                    bRetVal = True
                End If

            Catch ex As LicenseException
                Throw ex
            Catch ex As Exception
                Throw New LicenseException(String.Format("The {0} license key could not be verified. {1}", ProductName(eFileProductCode), ex.Message), ex)
            End Try
        End If

        ' Always load trial license (so that download page works)
        If Not bRetVal Then
            Try
                Dim sFullFileName As String
                For i As Integer = 0 To aryBreakout.Length - 1
                    sFullFileName = LicenseFolder() & LicenseFileName(aryBreakout(i))
                    If IO.File.Exists(sFullFileName) Then
                        bHasLicenseFile = True
                        Dim eNewLicenseFileCode As GarlanixProducts
                        If LoadLicenseFile(aryBreakout(i), sFullFileName, sError, eNewLicenseFileCode) Then
                            sFullFileName = LicenseFolder() & "rdTrial12.lic"

                            If aryBreakout(i) <> GarlanixProducts.Product_Trial AndAlso IO.File.Exists(sFullFileName) Then
                                ' validating and processing trial
                                Dim currentDate As Date = Now.Date
                                Dim eTrialLicenseFileCode As GarlanixProducts = aryBreakout(i)
                                Try
                                    If ProcessTrialLicense(sFullFileName, eTrialLicenseFileCode) = True Then
                                        If (Array.IndexOf(aryBreakout, eTrialLicenseFileCode) < i) Then
                                            bHasLicense = True
                                            eFileProductCode = eTrialLicenseFileCode
                                        End If
                                    End If
                                Catch
                                    ' changes in the public folder shouldn't tear the application down
                                End Try
                            End If

                            If Not bHasLicense AndAlso i <> aryBreakout.Length - 1 Then
                                bHasLicense = True
                                eFileProductCode = aryBreakout(i)
                            ElseIf Not bHasLicense Then
                                bHasLicense = True
                                eFileProductCode = eNewLicenseFileCode
                            End If

                            bRetVal = True
                            Exit For
                        End If
                    End If
                Next
            Catch ex As LicenseException
                Throw ex
            Catch ex As Exception
                Throw ex
            End Try
        End If

        If sbError.Length > 0 Then
            SetLicenseError(sbError.ToString)
        ElseIf Not bHasLicenseFile Then
            eFileProductCode = GarlanixProducts.Info_Server
            ErrorMessage(ReasonItFailed.NoLicenseFiles, ProductName(eFileProductCode), eFileProductCode)
        End If

        ' product default is based on the first product found 
        If Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Session Is Nothing AndAlso _
            IsNothing(System.Web.HttpContext.Current.Session("rdProduct")) Then
            System.Web.HttpContext.Current.Session("rdProduct") = EnumToProductName(eFileProductCode)
        End If

        Return bRetVal
    End Function

    ''' <summary>
    ''' Gets the settings file as a string.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function LoadSettingsFile() As String
        Dim sRetVal As String = ""
        Dim sFullFileName As String = String.Format("{0}{1}_Definitions{1}_Settings.cyrefen", System.Web.HttpContext.Current.Server.MapPath(System.Web.HttpContext.Current.Request.ApplicationPath), IO.Path.DirectorySeparatorChar)
        If IO.File.Exists(sFullFileName) Then
            Dim xSettings As New XmlDocument
            ' we need to load to strip out any of the remarked items
            xSettings.Load(sFullFileName)
            RemoveRemarkedElements(xSettings.DocumentElement)

            sRetVal = xSettings.OuterXml
        End If
        Return sRetVal
    End Function

    Public Shared Sub RemoveRemarkedElements(ByVal eleAppDef As XmlElement)
        Dim xnRemark As XmlElement
        Do
            xnRemark = eleAppDef.SelectSingleNode("//Remark | //AdhocMetadata | //*[@rdRemark] | //*[@rdIdeRemark]")
            If IsNothing(xnRemark) Then Exit Do
            xnRemark.ParentNode.RemoveChild(xnRemark)
        Loop
    End Sub

    ''' <summary>
    ''' Converts the enum value to the code value.
    ''' </summary>
    ''' <param name="eProduct"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function EnumToProductCode(ByVal eProduct As GarlanixProducts) As String
        Dim sRetVal As String = "757575"

        For Each nProduct As Integer In [Enum].GetValues(GetType(GarlanixProducts))
            If nProduct = eProduct Then
                sRetVal = nProduct.ToString()
                Exit For
            End If
        Next

        Return sRetVal
    End Function

    ''' <summary>
    ''' Checks cached information (similarly as isOkToRun does) that a key for the given license is valid,
    ''' or checks the file itself if something was not cached.
    ''' </summary>
    ''' <param name="sProductCode">Code to check the key for.</param>
    ''' <returns>True - OK, false - not a valid key.</returns>
    ''' <remarks>This is an OK test.</remarks>
    Private Shared Function KeyIsValid(ByVal sProductCode As String) As Boolean
        Dim bRetVal As Boolean = False
        Dim sError As String = ""
        Dim sHash As String = GenerateHash(system.DateTime.Now.ToString("yyyyMMdd") & sProductCode)

        If (Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Session Is Nothing) AndAlso _
            (System.Web.HttpContext.Current.Session(_sSessionKey + sProductCode) = sHash) Then
            bRetVal = True
        Else
            Dim nProductCode As Integer
            Dim eFileProductCode As GarlanixProducts
            Integer.TryParse(sProductCode, nProductCode)
            Dim sFullFileName As String = LicenseFolder() & LicenseFileName(nProductCode)
            bRetVal = LoadLicenseFile(nProductCode, sFullFileName, sError, eFileProductCode)
        End If

        Return bRetVal
    End Function

    ''' <summary>
    ''' Formats an error message for on-screen display.
    ''' </summary>
    ''' <param name="sError">Plain-text message to format.</param>
    ''' <returns>Html formatted message.</returns>
    ''' <remarks></remarks>
    Private Shared Function FormatError(ByVal sError As String) As String
        Dim sRetVal As String

        If sError.Length > 0 Then
            Dim sBackColor As String = "#E2F1DA"
            Dim sBorderColor As String = "#83B121"
            sRetVal = String.Format("<table style=""border: 1px solid {1}; text-align: left; padding: 0px 0px; background-color: {2}; font-family: helvetica, verdana;font-size: 14px"" cellspacing=""0"" cellpadding=""0"">" & _
                "<tr>" & _
                "<td style=""background-color: {1}; color: white; padding: 4px 8px; text-align: left;font-weight: bold; font-family: helvetica, verdana;font-size: 14px"">License File Note</td>" & _
                "</tr>" & _
                "<tr>" & _
                "<td style=""text-align: left; padding: 4px 25px; font-family: helvetica, verdana;font-size: 14px"">{0}</td>" & _
                "</tr>" & _
                "</table>", sError, sBorderColor, sBackColor)
        Else
            sRetVal = ""
        End If

        Return sRetVal
    End Function

    ''' <summary>
    ''' Generates the hash for slot #1 of the assignment key.
    ''' </summary>
    ''' <param name="sLicenseKey">The license key.</param>
    ''' <param name="sComputerName">The name of the computer.</param>
    ''' <returns>Formatted hash.</returns>
    ''' <remarks></remarks>
    Private Shared Function GenerateHash(ByVal sLicenseKey As String, ByVal sComputerName As String) As String
        Return GenerateHash(sLicenseKey & sComputerName)
    End Function

    ''' <summary>
    ''' Actual hash generator.
    ''' </summary>
    ''' <param name="sRawKey">String to hash out the value.</param>
    ''' <returns>A Hashed string.</returns>
    ''' <remarks></remarks>
    Friend Shared Function GenerateHash(ByVal sRawKey As String) As String
        Dim sHash As String
        Dim ares() As Byte = New rdHashValue().HashToByteArray(sRawKey)
        Dim srevr As New StringBuilder
        Dim i As Integer
        For i = 0 To ares.Length - 1
            srevr.Append(ares(i).ToString("x2"))
        Next i

        If srevr.Length > 20 Then
            sHash = FormatHash(srevr.ToString())
        Else
            Throw New Exception("License file key serial number could not be generated.")
        End If
        Return sHash
    End Function

    ''' <summary>
    ''' Generates the hash for trial license key.
    ''' </summary>
    ''' <param name="sProductCode">Product code for which we create trial license.</param>
    ''' <returns>Hashed string.</returns>
    ''' <remarks></remarks>
    Private Shared Function GenerateKeyHash(ByVal sProductCode As String) As String
        Dim ares() As Byte = New rdHashValue().HashToByteArray(sProductCode & "2010007")
        Dim srevr As New StringBuilder
        Dim i As Integer
        For i = 0 To ares.Length - 1
            srevr.Append(ares(i).ToString("x2"))
        Next i

        Return srevr.ToString()
    End Function

    ''' <summary>
    ''' Formats the hashed value with dashes the hash value.
    ''' </summary>
    ''' <param name="sHash">The hash value to format.</param>
    ''' <returns>The hash formatted with dashes.</returns>
    ''' <remarks></remarks>
    Private Shared Function FormatHash(ByVal sHash As String) As String

        Dim aHash As Char() = sHash.ToCharArray
        Dim nAdd As Integer = 4
        Dim nNext As Integer = nAdd
        For i As Integer = 0 To aHash.Length - 1
            If i = nNext AndAlso i <> aHash.Length - 1 Then
                aHash(i) = "-"c
                If nAdd - 4 = 1 OrElse nAdd - 4 = 0 Then
                    nAdd = 6
                Else
                    nAdd = 5
                End If
                nNext = nNext + nAdd
            End If
        Next

        Return (New String(aHash)).ToUpper(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Checks the settings file for an OEM distribution license and then
    ''' checks the validity of that key.
    ''' </summary>
    ''' <param name="sXmlSettingsFile">Settings file document</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function CheckSettingsFile(ByVal sXmlSettingsFile As String, _
                                              ByRef eProductCode As GarlanixProducts, _
                                              ByRef bHadKey As Boolean) As Boolean
        Dim bRetVal As Boolean = False
        Dim sError As String
        If sXmlSettingsFile = "" Then sXmlSettingsFile = LoadSettingsFile()

        If sXmlSettingsFile <> "" Then
            Try
                sError = ""

                Dim xLicense As New XmlDocument
                xLicense.LoadXml(sXmlSettingsFile)
                RemoveRemarkedElements(xLicense.DocumentElement)

                Dim xnlSettings As XmlNodeList
                xnlSettings = xLicense.SelectNodes("/Setting/General")
                If Not xnlSettings Is Nothing AndAlso xnlSettings.Count > 0 Then
                    For Each eleGeneral As XmlElement In xnlSettings

                        If eleGeneral.HasAttribute("OemDistributionLicense") Then
                            ' any ability to overwrite the OemDistributionLicense key from the outer space deserves the errors being printed out  
                            ClearLicenseMessage()

                            bHadKey = True
                            Dim sOEM_License As String = eleGeneral.GetAttribute("OemDistributionLicense")
                            If sOEM_License <> "" Then
                                If Not (sOEM_License.StartsWith("<") AndAlso sOEM_License.EndsWith(">")) Then
                                    ' as soon as we are where something was left and it is not an OEM key, throw an exception    
                                    Throw New LicenseException("Incorrect or improperly formatted OEM license.")
                                End If

                                Dim xTempLicense As New XmlDocument
                                xTempLicense.LoadXml(sOEM_License)
                                Dim eleLicense As XmlElement
                                eleLicense = xTempLicense.SelectSingleNode("//LicenseFile/License")
                                If Not eleLicense Is Nothing Then
                                    Dim sCodes As String = eleLicense.GetAttribute("LicenseKey")
                                    sCodes = sCodes.Substring(0, sCodes.IndexOf("_"))
                                    eProductCode = CType(sCodes, GarlanixProducts)
                                End If


                                If ProcessLicenseXML(eProductCode, "", xTempLicense, sError) Then
                                    bRetVal = True
                                    AddKeyToSession(EnumToProductCode(eProductCode))
                                    ' Let all of the Info products off of license #3 get passed to #2
                                    If eProductCode = GarlanixProducts.AdHoc OrElse _
                                     eProductCode = GarlanixProducts.ETL OrElse _
                                     eProductCode = GarlanixProducts.Info_Studio_And_Server Then

                                        AddKeyToSession(EnumToProductCode(GarlanixProducts.Info_Server))
                                    End If
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As LicenseException
                Throw New LicenseException(ex.Message & "  The license checked was found in the settings file.", ex)
            Catch ex As Exception
                Throw New LicenseException(String.Format("The {0} license file could not be verified. {1}", ProductName(eProductCode), ex.Message), ex)
            End Try
        End If

        Return bRetVal
    End Function

    ''' <summary>
    ''' Gets the session variable rdLicenseFolder if set, if not then sets to the current application path.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function LicenseFolder() As String
        Dim sRetVal As String = ""
        Dim bFromSession As Boolean = False

        If Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Session Is Nothing Then
            sRetVal = System.Web.HttpContext.Current.Session("rdLicenseFolder")
            If IsNothing(sRetVal) OrElse sRetVal = "" Then
                sRetVal = System.Web.HttpContext.Current.Server.MapPath(System.Web.HttpContext.Current.Request.ApplicationPath)
            Else
                bFromSession = True
                If Not sRetVal.EndsWith(IO.Path.DirectorySeparatorChar) Then
                    sRetVal &= IO.Path.DirectorySeparatorChar
                End If
            End If
        End If

        ' Get the license file from the Garlanix Info file if one does not exist here.
        If Not bFromSession Then
            Dim i As Integer = sRetVal.IndexOf(IO.Path.DirectorySeparatorChar & "rdTemplate" & IO.Path.DirectorySeparatorChar, StringComparison.CurrentCultureIgnoreCase)
            If i > 0 Then sRetVal = sRetVal.Substring(0, i)

            If Not sRetVal.EndsWith(IO.Path.DirectorySeparatorChar) Then
                sRetVal &= IO.Path.DirectorySeparatorChar
            End If

            ' if Garlanix engine is installed, then we are not located in the WebManager folder
            ' but in the folder application belongs to
            If sRetVal.IndexOf(IO.Path.DirectorySeparatorChar & "WebManager", StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                If sRetVal.EndsWith(IO.Path.DirectorySeparatorChar) Then
                    sRetVal = sRetVal.Substring(0, sRetVal.Length - 1)
                End If
                Dim sProductFolder As String = sRetVal.Substring(0, sRetVal.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)

                If IO.File.Exists(sProductFolder & "bin" & IO.Path.DirectorySeparatorChar & "GarlanixEtlWebService.dll") Then
                    sRetVal = sProductFolder
                End If
            End If
        End If

        Return sRetVal
    End Function

    ''' <summary>
    ''' Returns the license file name based on the product code.
    ''' </summary>
    ''' <param name="nProductCode">The license code of the Garlanix Info file to check.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function LicenseFileName(ByVal nProductCode As Integer) As String
        Dim sRetVal As String
        If nProductCode = 101 Then
            sRetVal = "rdTrial12.lic"
        Else
            sRetVal = String.Format("cyrefen{0}.lic", nProductCode)
        End If

        Return sRetVal
    End Function

    ''' <summary>
    ''' Process license file.
    ''' </summary>
    ''' <param name="eProductCode">Product to check.</param>
    ''' <param name="sFullFileName">Full file path and name.</param>
    ''' <param name="xLicense">Loaded License XmlDocument.</param>
    ''' <param name="sError">Error message.</param>
    ''' <returns>True means OK.</returns>
    ''' <remarks>Product part is always checked.</remarks>
    Private Shared Function ProcessLicenseXML(ByRef eProductCode As GarlanixProducts, ByVal sFullFileName As String, ByVal xLicense As XmlDocument, ByRef sError As String) As Boolean
        Dim bRet As Boolean = False

        Dim eleLicense As XmlElement
        eleLicense = xLicense.SelectSingleNode("//LicenseFile/License")
        If Not eleLicense Is Nothing Then
            Dim bIsTrialKey As Boolean = False
            Dim bIsOemKey As Boolean = False
            Dim sLicenseKey As String = eleLicense.GetAttribute("LicenseKey")
            Dim sAssignmentKey As String = eleLicense.GetAttribute("AssignmentKey")
            Dim sFileComputerName As String = eleLicense.GetAttribute("ComputerName")
            Dim sExpirationDate As String = eleLicense.GetAttribute("ExpirationDate")
            Dim sConcurrentCount As String = eleLicense.GetAttribute("CountUniqueUsers")

            If sConcurrentCount.ToLower = "true" Then
                ' if it is a license that counts concurrent users, the session number has to be added
                sConcurrentCount = "_1"
                If Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Session Is Nothing Then
                    System.Web.HttpContext.Current.Session(_sSessionKey & "2") = System.Guid.NewGuid().ToString()
                    ' for the second license container requirement the first key has to be stored, too
                    System.Web.HttpContext.Current.Session("rdLicenseKey") = sLicenseKey
                End If
            Else
                ' it is a per server license, clear up just in case there are some concurrent stuff left
                sConcurrentCount = String.Empty
                If Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Session Is Nothing AndAlso Not IsNothing(System.Web.HttpContext.Current.Session("rdSessionKey_2")) Then
                    System.Web.HttpContext.Current.Session.Remove("rdSessionKey_2")
                End If
            End If
            If sExpirationDate.Contains("T") Then
                sExpirationDate = sExpirationDate.Substring(0, sExpirationDate.IndexOf("T"))
            End If
            Dim dtExpirationDate As Date
            If Not Date.TryParse(sExpirationDate, dtExpirationDate) Then
                ErrorMessage(ReasonItFailed.CorruptFileExpirationDate, ProductName(eProductCode), eProductCode)
            End If
            If sFullFileName.Contains("rdTrial12.lic") Then bIsTrialKey = True
            If sFileComputerName = "LOGIOEM" Then bIsOemKey = True

            Dim bTempCheck As Boolean = DoKeyCheck(sLicenseKey & sConcurrentCount, sAssignmentKey, sFileComputerName, dtExpirationDate, eProductCode, sError, bIsTrialKey, bIsOemKey)
            If bTempCheck = True Then
                bRet = bTempCheck
                AddKeyToSession(EnumToProductCode(eProductCode))
                ' Let all of the Info products off of license #3 get passed to #2
                If eProductCode = GarlanixProducts.AdHoc OrElse _
                 eProductCode = GarlanixProducts.ETL OrElse _
                 eProductCode = GarlanixProducts.Info_Studio_And_Server Then

                    AddKeyToSession(EnumToProductCode(GarlanixProducts.Info_Server))
                End If
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Loads and checks the license file and key.
    ''' </summary>
    ''' <param name="nProductCode">The license code of the Garlanix Info file to check.</param>
    ''' <param name="sFullFileName">The full file path and name of the license file to verify.</param>
    ''' <param name="sError">Error message, passed out to deal with EventLogEntries and exceptions.</param>
    ''' <returns></returns>
    ''' <remarks>Product part is always checked.</remarks>
    Private Shared Function LoadLicenseFile(ByVal nProductCode As Integer, ByVal sFullFileName As String, ByRef sError As String, ByRef eFileProductCode As GarlanixProducts) As Boolean

        ClearLicenseMessage()

        Dim bRetVal = False
        Try
            If IO.File.Exists(sFullFileName) Then
                Dim xLicense As New XmlDocument()

                Try
                    xLicense.Load(sFullFileName)
                Catch ex As Exception
                    Throw New LicenseException(ErrorMessage(ReasonItFailed.CorruptFileXml, ProductName(nProductCode), nProductCode), ex)
                End Try

                bRetVal = ProcessLicenseXML(nProductCode, sFullFileName, xLicense, sError)
                eFileProductCode = nProductCode
                xLicense = Nothing
            Else
                sError = ErrorMessage(ReasonItFailed.NoLicenseFiles, ProductName(nProductCode), nProductCode)
            End If
        Catch ex As LicenseException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Gets the error message and sets the session variable displaying the license note
    ''' </summary>
    ''' <param name="eReasonItfailed"></param>
    ''' <param name="sProductName"></param>
    ''' <param name="nProductCode"></param>
    ''' <param name="bSetError"></param>
    ''' <param name="sDaysExpired"></param>
    ''' <param name="bThrowException">Determines if LicenseException gets thrown (default = True)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ErrorMessage(ByVal eReasonItfailed As ReasonItFailed, _
                                         ByVal sProductName As String, _
                                         ByVal nProductCode As Integer, _
                                         Optional ByVal bSetError As Boolean = True, _
                                         Optional ByVal sDaysExpired As String = "", _
                                         Optional ByVal bThrowException As Boolean = True, _
                                         Optional ByVal dtDateExpired As Date = Nothing) As String

        ClearLicenseMessage()

        Dim sError As String = "The provided {0} license file is invalid. Please obtain a new license file for this computer ({1})."

        Dim sFileName As String = ""
        If nProductCode <> 0 Then sFileName = " " & LicenseFileName(nProductCode)

        Dim sDayLabel As String = " days ago"
        Dim nDays As Integer = 0

        If Integer.TryParse(sDaysExpired, nDays) AndAlso nDays = 1 Then
            sDaysExpired = ""
            sDayLabel = "yesterday"
        End If

        If Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Session Is Nothing Then
            System.Web.HttpContext.Current.Session("rdProduct") = EnumToProductName(CType(nProductCode, GarlanixProducts))
        End If
        Select Case eReasonItfailed
            Case ReasonItFailed.Invalid
                sError = "The {0} license file{2} is invalid for this computer ({1})."
            Case ReasonItFailed.InvalidFilename
                sError = "The {0} license file name{2} does not match product license in the file. Please obtain the correct product license for this computer ({1})."
            Case ReasonItFailed.Expired
                sError = "The {0} license file{2} for this computer expired on {5:yyyy-MM-dd}."
            Case ReasonItFailed.TrialExpired
                sError = "Your {0} trial period concluded on {5:yyyy-MM-dd}."
            Case ReasonItFailed.InGracePeriod
                sError = "The {0} license file{2} for this computer expired on {5:yyyy-MM-dd}. Running under a grace period until {6:yyyy-MM-dd}."
            Case ReasonItFailed.ExpiredGracePeriod
                sError = "The {0} license file{2} expired on {5:yyyy-MM-dd}. Please renew the license file for this computer."
            Case ReasonItFailed.WrongComputer
                sError = "The {0} license file{2} is registered to a different machine. Please obtain a license file for this computer ({1})."
            Case ReasonItFailed.CorruptFileXml
                sError = "The {0} license file{2} could not be verified. The contents of the file are invalid or corrupted. " & _
                "Please obtain a new license file for this computer ({1})."
            Case ReasonItFailed.CorruptFileExpirationDate
                sError = "The {0} license file{2} contains an invalid expiration date. Please obtain a new license file for this computer ({1})."
            Case ReasonItFailed.CorruptFileShortLicenseKey
                sError = "The {0} license file{2} contains a license key with an invalid length. Please obtain a new license file for this computer ({1})."
            Case ReasonItFailed.CorruptFileShortAssignmentKey
                sError = "The {0} license file{2} contains an assignment key with an invalid length. Please obtain a new license file for this computer ({1})."
            Case ReasonItFailed.CorruptFileLicenseKey
                sError = "The {0} license file{2} contains an improperly formatted license key. Please obtain a new license file for this computer ({1})."
            Case ReasonItFailed.CorruptFileHashError
                sError = "The {0} license file{2} assignment key and license key do not match. Please obtain a new license file for this computer ({1})."
            Case ReasonItFailed.CorruptFileKeyExpirationDate
                sError = "The {0} license file{2} contains an invalid or corrupted license key expiration date. Please obtain a new license file for this computer ({1})."
            Case ReasonItFailed.NoLicenseFiles
                sError = "No Version 11 license file found. In order to use this software you will need a product license file for this computer ({1}). " & _
                         "If you have already downloaded a license file, you may be seeing this error because the file is not available in the current application directory."
            Case ReasonItFailed.PermissionError
                sError = "Could not open the license file{2}, please check the permissions on the file for " & System.Environment.UserDomainName & "\" & System.Environment.UserName & ". " & _
                         "In order to use this software you will need a product license file."
            Case Else
                sError = "The {0} license file{2} is invalid or corrupted. Please obtain a new license file for this computer ({1})."
        End Select

        sError = String.Format(sError, sProductName, System.Environment.MachineName.ToUpper(System.Globalization.CultureInfo.InvariantCulture), sFileName, sDaysExpired, sDayLabel, dtDateExpired.Date, dtDateExpired.Date.AddDays(7))
        SetLicenseNote(sError)
        If bSetError Then SetLicenseError(sError)
        If bThrowException Then Throw New LicenseException(sError)

        Return sError
    End Function

    ''' <summary>
    ''' Set license note to be displayed.
    ''' </summary>
    ''' <param name="sError">Note data given by the error message generator.</param>
    ''' <remarks></remarks>
    Private Shared Sub SetLicenseNote(ByVal sError As String)
        If Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Session Is Nothing Then
            Dim sOldError As String = System.Web.HttpContext.Current.Session("rdLicenseStatus")
            If IsNothing(sOldError) Then
                sOldError = ""
            Else
                If sOldError.StartsWith("** ") Then sOldError = sOldError.Replace("** ", "").Replace(" **", "")
            End If
            If Not sOldError.Contains(sError) Then sOldError += (sError & " ")
            System.Web.HttpContext.Current.Session("rdLicenseStatus") = "** " & sOldError & " **"
        End If
    End Sub

    ''' <summary>
    ''' Removes all the license notes from the session.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub ClearLicenseMessage()
        If Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Session Is Nothing Then
            System.Web.HttpContext.Current.Session.Remove(_sLicenseErrors)
            System.Web.HttpContext.Current.Session.Remove("rdLicenseStatus")
        End If
    End Sub

    ''' <summary>
    ''' Returns the display name for a given product.
    ''' </summary>
    ''' <param name="eGarlanixProduct">The Garlanix product to retrieve the name for.</param>
    ''' <returns>Name of the product.</returns>
    ''' <remarks></remarks>
    Private Shared Function ProductName(ByVal eGarlanixProduct As GarlanixProducts) As String
        Dim sProductName As String
        If eGarlanixProduct = GarlanixProducts.Info_Studio_And_Server Then
            sProductName = "Garlanix " & eGarlanixProduct.ToString().Replace("_"c, " "c) & " For Developers"
        Else
            sProductName = "Garlanix " & eGarlanixProduct.ToString().Replace("_"c, " "c)
        End If

        Return sProductName
    End Function

    Private Shared Function EnumToProductName(ByVal eProduct As GarlanixProducts) As String
        Dim sRetVal As String = "RepDevStd"
        Select Case eProduct
            Case GarlanixProducts.Info_Server
                sRetVal = "RepDevEnt"
            Case GarlanixProducts.Report
                sRetVal = "RepDevStd"
            Case GarlanixProducts.ETL
                sRetVal = "Garlanix.Etl"
            Case GarlanixProducts.AdHoc
                sRetVal = "AdHoc"
            Case GarlanixProducts.Info_Studio_And_Server
                sRetVal = "InfoStudio"
        End Select
        Return sRetVal
    End Function

    ''' <summary>
    ''' Returns the display name for the given product code.
    ''' </summary>
    ''' <param name="nProductCode">The product code to retrieve the name for.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ProductCodeToName(ByVal nProductCode As Integer) As String
        Dim sProductName As String = "Garlanix"
        Try
            sProductName = [Enum].GetName(GetType(GarlanixProducts), nProductCode)
        Catch
        End Try

        Return sProductName
    End Function

    Private Shared Function ProductNameToEnum(ByVal sProductName As String) As GarlanixProducts
        Dim sProductCode As String = CStr(110201)

        Select Case sProductName
            Case "RepDevEnt"
                sProductCode = CStr(110102)
            Case "RepDevStd"
                sProductCode = CStr(110101)
            Case "Garlanix.Etl"
                sProductCode = CStr(110401)
            Case "AdHoc"
                sProductCode = CStr(110301)
            Case "InfoStudio"
                sProductCode = CStr(110201)
        End Select

        Return CType(sProductCode, GarlanixProducts)
    End Function

    ''' <summary>
    ''' Adds the product code and hash to the session variable.
    ''' </summary>
    ''' <param name="sProductCode">The product code to add.</param>
    ''' <remarks></remarks>
    Private Shared Sub AddKeyToSession(ByVal sProductCode As String)
        If Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Session Is Nothing Then
            Dim sHash As String = GenerateHash(Date.Now.ToString("yyyyMMdd") & sProductCode)
            If IsNothing(System.Web.HttpContext.Current.Session(_sSessionKey & sProductCode)) Then
                System.Web.HttpContext.Current.Session.Add(_sSessionKey & sProductCode, sHash)
            Else
                System.Web.HttpContext.Current.Session(_sSessionKey & sProductCode) = sHash
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does LicenseKey and Hash checks against the valid ProductCode.  This routine throws exceptions as the key is
    ''' presented to the licensing code.
    ''' Errors are written to errorMessage on UI server
    ''' </summary>
    ''' <param name="sLicenseKey">Product Key are checked.</param>
    ''' <param name="sAssignmentKey">Assignment key read from the file.</param>
    ''' <param name="sFileComputerName">Computer affiliation of the read key.</param>
    ''' <param name="dtFileExpirationDate">Date of the key expiration.</param>
    ''' <param name="bIsTrialLicenseFile">Is the license file a trial version</param>
    ''' <param name="bIsOEM">Is the license key being used for OEM functionality</param>
    ''' <returns></returns>
    ''' <remarks>Product code concerns itself in Key at this point</remarks>
    Private Shared Function DoKeyCheck(ByVal sLicenseKey As String, _
                                       ByVal sAssignmentKey As String, _
                                       ByVal sFileComputerName As String, _
                                       ByVal dtFileExpirationDate As Date, _
                                       ByRef eThisProductCode As GarlanixProducts, _
                                       ByRef sError As String, _
                                       ByVal bIsTrialLicenseFile As Boolean, _
                                       ByVal bIsOEM As Boolean) As Boolean

        Dim bRetVal As Boolean = False
        Dim sFileKeyProductCode As String = ""
        Dim sComputerName As String
        Dim dtKeyExpirationDate As Date

        Try
            If sLicenseKey.Length < 19 Then
                sError = ErrorMessage(ReasonItFailed.CorruptFileShortLicenseKey, ProductName(eThisProductCode), eThisProductCode)
            End If

            If sAssignmentKey.Length < 30 Then
                sError = ErrorMessage(ReasonItFailed.CorruptFileShortAssignmentKey, ProductName(eThisProductCode), eThisProductCode)
            End If

            Dim sFileName = CInt(eThisProductCode).ToString()
            Dim sKeyCodeFromFile As String = sLicenseKey.Substring(0, CInt(eThisProductCode).ToString().Length)
            If eThisProductCode <> GarlanixProducts.Product_Trial AndAlso Not sFileName.Equals(sKeyCodeFromFile) Then
                sError = ErrorMessage(ReasonItFailed.InvalidFilename, ProductName(eThisProductCode), eThisProductCode)
            End If

            sComputerName = System.Environment.MachineName.ToUpper(Globalization.CultureInfo.InvariantCulture)

            If bIsTrialLicenseFile OrElse bIsOEM Then
                sComputerName = sFileComputerName
            End If

            Dim bIsTrialKey As Boolean = False
            If ParseFileKey(sLicenseKey, sFileKeyProductCode, dtKeyExpirationDate, sError, bIsTrialKey) Then
                If eThisProductCode = GarlanixProducts.Product_Trial Then
                    'Test for trial key
                    eThisProductCode = CType(sFileKeyProductCode, GarlanixProducts)
                    'Fix the key for computer name
                    sComputerName = sFileComputerName
                End If
            Else
                sError = ErrorMessage(ReasonItFailed.Invalid, ProductName(eThisProductCode), eThisProductCode)
            End If

            Dim sHashTest As String = GenerateHash(sLicenseKey & sFileComputerName)
            If sHashTest = sAssignmentKey Then
                Dim dtTimeDif As TimeSpan = dtKeyExpirationDate - Date.Now.Date

                If sFileComputerName <> sComputerName Then
                    sError = ErrorMessage(ReasonItFailed.WrongComputer, ProductName(eThisProductCode), eThisProductCode)
                ElseIf dtKeyExpirationDate.Date < Date.Now.Date Then
                    dtTimeDif = Date.Now.Date - dtKeyExpirationDate.Date
                    If Not bIsTrialLicenseFile AndAlso dtTimeDif.Days >= 7 Then
                        sError = ErrorMessage(ReasonItFailed.ExpiredGracePeriod, ProductName(eThisProductCode), eThisProductCode, True, dtTimeDif.Days.ToString("#,##0"), True, dtKeyExpirationDate)
                    ElseIf Not bIsTrialLicenseFile AndAlso dtTimeDif.Days < 7 Then
                        sError = ErrorMessage(ReasonItFailed.InGracePeriod, ProductName(eThisProductCode), eThisProductCode, True, dtTimeDif.Days.ToString("#,##0"), False, dtKeyExpirationDate)
                    ElseIf bIsTrialLicenseFile Then
                        sError = ErrorMessage(ReasonItFailed.TrialExpired, ProductName(eThisProductCode), eThisProductCode, True, dtTimeDif.Days.ToString("#,##0"), True, dtKeyExpirationDate)
                    Else
                        sError = ErrorMessage(ReasonItFailed.Expired, ProductName(eThisProductCode), eThisProductCode, True, dtTimeDif.Days.ToString("#,##0"), True, dtKeyExpirationDate)
                    End If
                ElseIf bIsTrialLicenseFile Then
                    Dim sLicenseString As String = "Your {0} {1} license file lasts {2} more days ({3:yyyy-MM-dd})."
                    If dtTimeDif.Days = 1 Then sLicenseString = "Your {0} {1} license file lasts {2} more day ({3:yyyy-MM-dd})."
                    Dim sLabel As String = ""
                    If bIsTrialKey = True Then sLabel = "trial"
                    sLicenseString = String.Format(sLicenseString, ProductName(eThisProductCode), sLabel, dtTimeDif.Days, dtKeyExpirationDate.Date)
                    SetLicenseNote(sLicenseString)
                End If

                bRetVal = True
            Else
                sError = ErrorMessage(ReasonItFailed.CorruptFileHashError, ProductName(eThisProductCode), eThisProductCode)
            End If
        Catch ex As LicenseException
            Throw ex
        Catch ex As Exception
            Throw New LicenseException(String.Format("The {0} license key could not be verified. {1}", ProductName(eThisProductCode), ex.Message), ex)
        End Try

        If bRetVal AndAlso eThisProductCode = GarlanixProducts.Product_Trial Then
            eThisProductCode = CType(sFileKeyProductCode, GarlanixProducts)
        End If

        Return bRetVal
    End Function

    ''' <summary>
    ''' Does the license key and hash checks silently.
    ''' </summary>
    ''' <param name="sLicenseKey">Product Key are checked.</param>
    ''' <param name="sAssignmentKey">Assignment key read from the file.</param>
    ''' <param name="sFileComputerName">Computer affiliation of the read key.</param>
    ''' <param name="dtFileExpirationDate">Date of the key expiration</param>
    ''' <param name="bIsTrialLicenseFile">Is the license file a trial version.</param>
    ''' <param name="bIsOEM">Is the license key being used for OEM functionality.</param>
    ''' <returns>True if successful, False if error</returns>
    ''' <remarks>Product code concerns itself in Key at this point</remarks>
    Private Shared Function DoSilentKeyCheck(ByVal sLicenseKey As String, _
                                             ByVal sAssignmentKey As String, _
                                             ByVal sFileComputerName As String, _
                                             ByVal dtFileExpirationDate As Date, _
                                             ByRef eThisProductCode As GarlanixProducts, _
                                             ByRef sError As String, _
                                             ByVal bIsTrialLicenseFile As Boolean, _
                                             ByVal bIsOEM As Boolean) As Boolean

        Dim bRetVal As Boolean = False
        Dim sFileKeyProductCode As String = ""

        Try
            If sLicenseKey.Length < 19 Then
                Return bRetVal
            End If

            If sAssignmentKey.Length < 30 Then
                Return bRetVal
            End If

            Dim sComputerName As String = System.Environment.MachineName.ToUpper(Globalization.CultureInfo.InvariantCulture)

            If bIsTrialLicenseFile OrElse bIsOEM Then
                sComputerName = sFileComputerName
            End If

            Dim dtKeyExpirationDate As Date
            Dim bIsTrialKey As Boolean = False
            If ParseFileKey(sLicenseKey, sFileKeyProductCode, dtKeyExpirationDate, sError, bIsTrialKey) Then
                If eThisProductCode = GarlanixProducts.Product_Trial Then
                    'Test for trial key
                    eThisProductCode = CType(sFileKeyProductCode, GarlanixProducts)
                    'Fix the key for computer name
                    sComputerName = sFileComputerName
                End If
            Else
                Return bRetVal
            End If

            Dim sHashTest As String = GenerateHash(sLicenseKey & sFileComputerName)
            If sHashTest = sAssignmentKey Then
                Dim dtTimeDif As TimeSpan = dtKeyExpirationDate - Date.Now.Date

                If sFileComputerName <> sComputerName Then
                    Return bRetVal
                ElseIf dtKeyExpirationDate.Date < Date.Now.Date Then
                    dtTimeDif = Date.Now.Date - dtKeyExpirationDate.Date
                    If Not bIsTrialLicenseFile AndAlso dtTimeDif.Days >= 7 Then
                        Return bRetVal
                    ElseIf Not bIsTrialLicenseFile AndAlso dtTimeDif.Days < 7 Then
                        Return bRetVal
                    Else
                        Return bRetVal
                    End If
                ElseIf bIsTrialLicenseFile Then
                    Dim sLicenseString As String = "Your {0} {1} license file lasts {2} more days ({3:yyyy-MM-dd})."
                    If dtTimeDif.Days = 1 Then sLicenseString = "Your {0} {1} license file lasts {2} more day ({3:yyyy-MM-dd})."
                    Dim sLabel As String = ""
                    If bIsTrialKey = True Then sLabel = "trial"
                    sLicenseString = String.Format(sLicenseString, ProductName(eThisProductCode), sLabel, dtTimeDif.Days, dtKeyExpirationDate.Date)
                    SetLicenseNote(sLicenseString)
                End If

                bRetVal = True
            Else
                ' hash failure
                Return bRetVal
            End If
        Catch ex As LicenseException
            ' license exception happened
            Return bRetVal
        Catch ex As Exception
            ' this key should be ignored
            Return bRetVal
        End Try

        If bRetVal AndAlso eThisProductCode = GarlanixProducts.Product_Trial Then
            eThisProductCode = CType(sFileKeyProductCode, GarlanixProducts)
        End If

        Return bRetVal
    End Function

    Private Shared Function ParseFileKey(ByVal sLicenseKey As String, _
                                         ByRef sKeyProductCode As String, _
                                         ByRef dtKeyExpirationDate As Date, _
                                         ByRef sError As String, _
                                         ByRef bIsTrialKey As Boolean) As Boolean

        Dim bReturn As Boolean = False
        Try
            Dim sParts() As String = sLicenseKey.Trim().Split("_"c)
            If Not sParts Is Nothing AndAlso sParts.Length >= 4 Then

                sKeyProductCode = sParts(0)
                If sParts(1) = "96O231" Then bIsTrialKey = True
                Dim sDate As String = sParts(3)
                If sDate.Length <> 8 Then ErrorMessage(ReasonItFailed.CorruptFileKeyExpirationDate, ProductName(CType(sKeyProductCode, Integer)), CType(sKeyProductCode, Integer))
                sDate = sDate.Substring(0, 4) & "-" & sDate.Substring(4, 2) & "-" & sDate.Substring(6, 2)

                If Not Date.TryParse(sDate, dtKeyExpirationDate) Then
                    dtKeyExpirationDate = Nothing
                    ErrorMessage(ReasonItFailed.CorruptFileLicenseKey, ProductName(CType(sKeyProductCode, Integer)), CType(sKeyProductCode, Integer))
                End If
                bReturn = True
            Else
                sKeyProductCode = "100201"

                Dim nDummy As Integer
                If Not sParts Is Nothing AndAlso sParts.Length > 0 AndAlso Integer.TryParse(sParts(0), nDummy) Then
                    sKeyProductCode = sParts(0)
                End If

                sError = ErrorMessage(ReasonItFailed.CorruptFileLicenseKey, ProductName(CType(sKeyProductCode, Integer)), CType(sKeyProductCode, Integer))
            End If


            Return bReturn

        Catch ex As LicenseException
            Throw ex
        Catch ex As Exception
            Throw New LicenseException(String.Format("The {0} license key could not be verified. {1}", ProductName(CType(sKeyProductCode, Integer)), ex.Message), ex)
        End Try

    End Function

    ''' <summary>
    ''' Sets the session variable for license errors.
    ''' </summary>
    ''' <param name="sError">Error Message</param>
    ''' <remarks></remarks>
    Private Shared Sub SetLicenseError(ByVal sError As String)
        Try
            If Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Session Is Nothing Then
                Dim sOldError As String = System.Web.HttpContext.Current.Session(_sLicenseErrors)
                ' do not show the error twice (if error is already in the session, do not add it again)
                If Not sOldError Is Nothing AndAlso Not sOldError.Contains(sError) Then
                    System.Web.HttpContext.Current.Session(_sLicenseErrors) &= sError + vbCrLf
                Else
                    System.Web.HttpContext.Current.Session.Add(_sLicenseErrors, sError + vbCrLf)
                End If
            End If
        Catch
            'worst case scenario, session is not activated
        End Try
    End Sub

    ''' <summary>
    ''' Returns the link appropriate for the product being used.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetLink() As String
        Dim sRet As String = "http://devnet.vendor.example/rdPage.aspx?rdreport=licensemsgs&amp;sec=F"
        If Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Session Is Nothing AndAlso Not IsNothing(System.Web.HttpContext.Current.Session("rdProduct")) AndAlso _
            System.Web.HttpContext.Current.Session("rdProduct") <> "" Then

            Select Case ProductNameToEnum(System.Web.HttpContext.Current.Session("rdProduct"))
                Case GarlanixProducts.Info_Studio_And_Server
                    sRet = "http://devnet.vendor.example/rdPage.aspx?rdreport=licensemsgs&amp;sec=B"
                Case GarlanixProducts.AdHoc
                    sRet = "http://devnet.vendor.example/rdPage.aspx?rdreport=licensemsgs&amp;sec=G"
                Case GarlanixProducts.Info_Server
                    sRet = "http://devnet.vendor.example/rdPage.aspx?rdreport=licensemsgs&amp;sec=B"
                Case GarlanixProducts.ETL
                    sRet = "http://devnet.vendor.example/rdPage.aspx?rdreport=licensemsgs&amp;sec=D"
                Case GarlanixProducts.Report
                    sRet = "http://devnet.vendor.example/rdPage.aspx?rdreport=licensemsgs&amp;sec=C"
            End Select
        End If
        Return sRet
    End Function


    Private Shared Function Flip(ByVal sValue As String) As String
        Dim aChars As Char() = sValue.ToCharArray()
        Array.Reverse(aChars)
        Return New String(aChars)
    End Function

    ''' <summary>
    ''' Updates registry
    ''' </summary>
    ''' <param name="sProductCode">Code of the licensing product.</param>
    ''' <remarks></remarks>
    Private Shared Sub UpdateRegistry(ByVal sProductCode As String)

        Dim sProdName As String = "DraviRel"

        Try

            Dim mainKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
            If Not (mainKey Is Nothing) Then

                Dim progKey As Microsoft.Win32.RegistryKey = mainKey.OpenSubKey(sProdName)

                If IsNothing(progKey) Then
                    progKey = mainKey.CreateSubKey(sProdName)
                    progKey.SetValue("ProductKey", sProductCode)
                    progKey.SetValue("GarlanixTrialKey", "021a9a8122f694e7d93bc5055cf29312")
                    progKey.SetValue("Expires", Date.Now.Date.AddDays(15))
                    progKey.SetValue("VersionKey", 34)
                End If
                progKey.Close()

                mainKey.Close()
            End If

        Catch ex As Exception
            System.Diagnostics.EventLog.WriteEntry("Garlanix Analytics Trial License - Update Registry", _
                String.Format("Could not create trial license, please contact Garlanix Analytics (www.vendor.example) to obtain one. Setup will now continue.{0}{0}Reason: {1}{0}{0}Stack Trace:{2}", vbCrLf, ex.Message, ex.StackTrace), _
                System.Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Checks to see if the product code is found in the registry
    ''' </summary>
    ''' <param name="sProductCode">The code of the licensing product.</param>
    ''' <param name="lDateValue">DateValue</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Private Shared Function KeyFound(ByVal sProductCode As String, ByRef lDateValue As Long) As Boolean
        KeyFound = False
        lDateValue = -1
        Try
            Dim trialKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Flip(_sSalt))
            If Not trialKey Is Nothing Then
                Dim sHashKey As String = GenerateKeyHash(sProductCode)
                lDateValue = CLng(trialKey.GetValue(sHashKey))
                KeyFound = True
            End If
        Catch ex As Exception
            System.Diagnostics.EventLog.WriteEntry("Garlanix Analytics Trial License - Read Registry", _
                    String.Format("Could not create trial license, please contact Garlanix Analytics (www.vendor.example) to obtain one. Setup will now continue.{0}{0}Reason: {1}{0}{0}Stack Trace:{2}", vbCrLf, ex.Message, ex.StackTrace), _
                    System.Diagnostics.EventLogEntryType.Error)
        End Try
    End Function

    ''' <summary>
    ''' Adds a new key to the registry
    ''' </summary>
    ''' <param name="sProductCode">Code for the licensing product.</param>
    ''' <remarks></remarks>
    Private Shared Sub AddRegistryKey(ByVal sProductCode As String)

        Try
            Dim sHashKey As String = GenerateKeyHash(sProductCode)

            Dim ldk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Flip(_sSalt), True)
            If IsNothing(ldk) Then
                ldk = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(Flip(_sSalt))
            End If
            If Not ldk Is Nothing Then
                ldk.SetValue(sHashKey, (Date.Now.Date.AddDays(15)).Ticks)
            End If
            ldk.Close()
        Catch ex As Exception
            System.Diagnostics.EventLog.WriteEntry("Garlanix Analytics Trial License - Write To Registry", _
                    String.Format("Could not create trial license, please contact Garlanix Analytics (www.vendor.example) to obtain one. Setup will now continue.{0}{0}Reason: {1}{0}{0}Stack Trace:{2}", vbCrLf, ex.Message, ex.StackTrace), _
                    System.Diagnostics.EventLogEntryType.Error)
        End Try

    End Sub

#End Region

End Class
