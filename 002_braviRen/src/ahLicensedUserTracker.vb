Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions

Public Class LicenseException
    Inherits Exception
    Public Sub New()
        Me.New("There is a problem with the Garlanix Analytics license file.  Please obtain a new license.")
    End Sub
    Public Sub New(ByVal message As String)
        Me.New(message, Nothing)
    End Sub
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
        Me.Source = "Garlanix License File Exception"
    End Sub
End Class

Public Class rdUserTracking

    Dim sFileName As String
    Dim sUserName As String
    Dim sLicenseKey As String

    Private Const sFileHeader As String = "<" & "GarlanixUserTracking UniqueUserCount=""{0}"" TotalAuthentications=""{1}"" FirstTime=""{2}"" LastTime=""{3}"" VerificationCode=""{4}"" LicenseKey=""{5}"" >"
    Private Const sFileEntry As String = Chr(9) & "<" & "UserAuthentication AnonymizedUser=""{0}"" LastTime=""{1}"" />" & vbCrLf
    Private Const sFileFooter As String = "</" & "GarlanixUserTracking>"
    Public Const sDateFormat As String = "MM/dd/yy hh:mm:ss"
    Private Const nDateLength As Integer = 17
    Private Const nUserCountLength As Integer = 15
    Private Const nVerificationCodeLength As Integer = 60
    Private Const nUsernameHashcodeLength As Integer = 32
    Private Const nLicenseKeyLength As Integer = 100

    Dim enc As System.Text.Encoding = New System.Text.UTF8Encoding
    Dim nOneCharLength, nHeaderLength, nEntryLength, nFooterLength As Integer

    Public Sub New()
        SetupVariables()
    End Sub
    Public Sub New(ByVal fileName As String, ByVal userName As String, ByVal licenseKey As String)
        sFileName = fileName
        sUserName = userName
        sLicenseKey = licenseKey
        SetupVariables()
    End Sub
    Private Sub SetupVariables()
        nOneCharLength = enc.GetByteCount("0")
        nHeaderLength = enc.GetByteCount(sFileHeader) + nOneCharLength * 206
        nEntryLength = enc.GetByteCount(sFileEntry) + nOneCharLength * 43
        nFooterLength = enc.GetByteCount(sFileFooter)
    end sub

    Public Sub LogUserAuthentication()
        SyncLock cyrefenLicense10.SyncFileHandler

            Dim fs As FileStream = Nothing
            Dim oReturn As rdUserTrackingFileState = rdUserTrackingFileState.Ok
            Try

                Dim nAttempt As Integer = 0
                Do While nAttempt <= 19         'this locks the file and waits for it to open.
                    Try
                        fs = New FileStream(sFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
                        Exit Do
                    Catch ex As IOException
                        System.Threading.Thread.Sleep(New Random().Next(100, 200))
                    End Try
                    nAttempt = nAttempt + 1
                Loop
                If Not IsNothing(fs) Then
                    Dim baHeader(nHeaderLength - 1) As Byte
                    Dim baEntry(nEntryLength - 1) As Byte
                    Dim baFooter() As Byte = enc.GetBytes(sFileFooter)
                    Dim nUserCount As Integer = 0

                    oReturn = CheckAndFixFile(fs)
                    Dim nEntryPosition = -1
                    If oReturn = rdUserTrackingFileState.Ok Then        'if the file is OK then we look for the user name from the Anonymized ID and return the position and total entries so we get unique users.
                        fs.Seek(nHeaderLength, SeekOrigin.Begin)        'skip the header
                        Do Until fs.Length - fs.Position <= nEntryLength
                            nUserCount = nUserCount + 1
                            fs.Read(baEntry, 0, nEntryLength)           'read an entry
                            If enc.GetString(baEntry).IndexOf(sUserName) <> -1 Then
                                nEntryPosition = CType(fs.Position - nEntryLength, Integer)
                                'this will add all the entries since we don't have the data yet.
                                nUserCount = CInt(nUserCount + (fs.Length - fs.Position - nFooterLength) / nEntryLength)
                                Exit Do
                            End If
                        Loop
                    End If
                    If nEntryPosition = -1 Then
                        nUserCount = nUserCount + 1
                    End If

                    Dim nCountByEntries As Integer = GetUserCountByEntries(fs)      'this is not reliable, logins can occur so quickly the anonymized ID will not be unique and some may be missed.

                    Dim VerString As String = ""                                'now we get some info from the head if the file is consistant
                    Dim nTotalAuth As Integer = nUserCount                      'as you can see we give it a reasonable default, in case something goes wrong.
                    Dim dtCreated As DateTime = DateTime.Now
                    If oReturn = rdUserTrackingFileState.Ok Then                'if the file is bad, then we just use the defaults.
                        Dim oHeader As Collections.Specialized.NameValueCollection = GetHeaderAttributes(fs)
                        VerString = oHeader("VerificationCode")
                        DateTime.TryParse(CType(oHeader("FirstTime"), String), dtCreated)
                        If Integer.TryParse(oHeader("TotalAuthentications"), nTotalAuth) Then
                            nTotalAuth = nTotalAuth + 1
                        End If
                    End If

                    Dim oVer As New rdUserTrackingVerificationCode(VerString)
                    Dim oNewVer As rdUserTrackingVerificationCode = Nothing
                    If oVer.IsValid Then        'if we can get a valid version code then we will use the user count and total from it.
                        oNewVer = New rdUserTrackingVerificationCode(oVer.Created, DateTime.Now, CType(oVer.TotalAuth + 1, UInt32), CType(nUserCount, UInt32))
                    Else                        'if we don't have a valid verification code the total and user counts will be equal from then on.
                        oNewVer = New rdUserTrackingVerificationCode(DateTime.Now, DateTime.Now, CType(nUserCount, UInt32), CType(nUserCount, UInt32))
                    End If

                    'this code will always rebuild the header.
                    Dim sVerificationCode As String = FixLength(oNewVer.VerificationKey, nVerificationCodeLength)
                    Dim sHeader As String = String.Format(sFileHeader, nUserCount, nTotalAuth, FixLength(dtCreated.ToString(sDateFormat), nDateLength), FixLength(DateTime.Now.ToString(sDateFormat), nDateLength), FixLength(sVerificationCode, nVerificationCodeLength), sLicenseKey)
                    baHeader = enc.GetBytes(FixLength(sHeader, nHeaderLength - 2) & vbCrLf)
                    fs.Position = 0
                    fs.Write(baHeader, 0, nHeaderLength)

                    baEntry = enc.GetBytes(String.Format(sFileEntry, FixLength(sUserName, nUsernameHashcodeLength), FixLength(DateTime.Now.ToString(sDateFormat), nDateLength)))

                    If nEntryPosition = -1 Then
                        If oReturn <> rdUserTrackingFileState.NewFile Then
                            fs.Seek(-nFooterLength, SeekOrigin.End)
                        End If
                    Else
                        fs.Position = nEntryPosition
                    End If
                    fs.Write(baEntry, 0, nEntryLength)
                    If nEntryPosition = -1 Then
                        baFooter = enc.GetBytes(sFileFooter)
                        fs.Write(baFooter, 0, nFooterLength)
                    End If
                    fs.Flush()
                    fs.Close()
                End If
            Catch ex As Exception
            Finally
                If Not IsNothing(fs) Then
                    fs.Close()
                    fs.Dispose()
                    fs = Nothing
                End If
            End Try
        End SyncLock
    end sub
    Public Function CheckAndFixFile(ByRef fs As FileStream) As rdUserTrackingFileState
        Dim oReturn As rdUserTrackingFileState = rdUserTrackingFileState.Ok
        If fs.Length = 0 Then
            oReturn = rdUserTrackingFileState.NewFile
        Else
            If (fs.Length - nHeaderLength - nFooterLength) Mod nEntryLength <> 0 Then        'if we can't fit a whole number of entries into the file then the file is broken.
                oReturn = rdUserTrackingFileState.BrokenFile
            Else
                oReturn = rdUserTrackingFileState.Ok
            End If
        End If
        If oReturn = rdUserTrackingFileState.BrokenFile Then
            If fs.Length < nHeaderLength Then
                oReturn = rdUserTrackingFileState.NewFile
            Else

                Dim nSize As Integer
                If fs.Length < nHeaderLength + nFooterLength Then
                    nSize = CType(fs.Length - nHeaderLength, Integer)
                Else
                    nSize = CType(fs.Length - nHeaderLength - nFooterLength, Integer)
                End If
                Dim nRemainder As Integer = (nSize) Mod nEntryLength
                fs.Seek(-nFooterLength, SeekOrigin.End)                           'go to where the footer starts.
                Dim ba() As Byte = enc.GetBytes(FixLength("", nEntryLength - nRemainder))

                fs.Write(ba, 0, ba.Length)                         'topoff the file so that everything fits within the header and footer.
                Dim baFooter() As Byte = enc.GetBytes(sFileFooter)                  'add the footer 
                fs.Write(baFooter, 0, baFooter.Length)
                oReturn = rdUserTrackingFileState.Ok
            End If
            fs.Seek(0, SeekOrigin.Begin)
        End If
        Return oReturn
    End Function
    Public Function GetHeaderAttributes(ByRef fs As FileStream) As Collections.Specialized.NameValueCollection

        Dim baHeader(nHeaderLength - 1) As Byte
        fs.Position = 0
        fs.Read(baHeader, 0, nHeaderLength)
        Dim sHeader As String = enc.GetString(baHeader)

        Dim pattern As String = "(?:(\b\w+\b)\s*=\s*(""[^""]*""|'[^']*'|[^""'<>\s]+)\s+)+?"
        Dim r As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex(pattern)
        Dim m As System.Text.RegularExpressions.MatchCollection = r.Matches(sHeader)
        Dim NameValueCollection As New Collections.Specialized.NameValueCollection

        If m.Count > 0 Then
            For Each oMatch As Match In m
                If oMatch.Success AndAlso oMatch.Groups.Count = 3 Then
                    NameValueCollection.Add(oMatch.Groups(1).Value, oMatch.Groups(2).Value.Replace("""", ""))
                End If
            Next
        End If

        Return NameValueCollection

    End Function
    Public Function GetUserCountByEntries(ByRef fs As FileStream) As Integer
        Dim Users As New List(Of String)
        Dim baEntry(nEntryLength - 1) As Byte
        fs.Seek(nHeaderLength, SeekOrigin.Begin)                        'skip the header
        Do Until fs.Length - fs.Position <= nEntryLength
            fs.Read(baEntry, 0, nEntryLength)
            Dim tmp As String = enc.GetString(baEntry)
            Dim r As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("AnonymizedUser=""([^""]+)?""")
            Dim m As System.Text.RegularExpressions.Match = r.Match(tmp)
            If m.Success And m.Groups.Count = 2 Then
                If Not (Users.Contains(m.Groups(1).Value)) Then
                    Users.Add(m.Groups(1).Value)
                End If
            End If
        Loop
        Return Users.Count
    End Function
    Private Function FixLength(ByVal sValue As String, ByVal nLength As Integer, Optional ByVal bNumber As Boolean = False) As String
        '    FixLength: Trims or pads a value to a specific length
        '    Parameters:
        '        sValue   - as String - the value to trim/pad
        '        nLength  - as Integer - the length to trim/pad to
        '        bNumber  - as Boolean (optional) - indicates if sValue represents a number (which pads left instead of right)
        '    Returns: String - the value, trimmed or padded to nLength
        If IsNothing(sValue) Then sValue = String.Empty
        If sValue.Length > nLength Then 'value is longer than allowed length, trim it
            sValue = sValue.Substring(0, nLength)
        ElseIf sValue.Length < nLength Then 'value is less than desired length, pad it
            Do While sValue.Length < nLength
                If bNumber Then 'value is a number, pad to the left
                    sValue = " " + sValue
                Else 'value is a string, pad to the right
                    sValue += " "
                End If
            Loop
        End If
        Return sValue
    End Function
End Class
