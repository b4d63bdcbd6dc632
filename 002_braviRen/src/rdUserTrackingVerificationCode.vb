Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Packs an authentication total, a unique user count and two dates into a 60-character key, and
''' recovers them from such a key. rdUserTracking reads the key stored in its file header and writes
''' a new one built from fresh counts.
''' </summary>
Public Class rdUserTrackingVerificationCode

    Dim sVerificationKey As String
    Dim bIsValid As Boolean
    ''' <summary>
    ''' Defaults to now so the dates hold a value even when LoadKey fails.
    ''' </summary>
    Dim dtCreated As DateTime = DateTime.Now
    Dim dtEdited As DateTime = DateTime.Now
    Dim nTotalAuth As UInt32
    Dim nUserCount As UInt32
    ''' <summary>
    ''' Chosen at random for each key; the stored counts are multiplied by them, so the same counts
    ''' give different keys.
    ''' </summary>
    Dim nTotalAuthMult, nUserCountMult As Integer

    Public ReadOnly Property VerificationKey() As String
        Get
            Return sVerificationKey
        End Get
    End Property
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return bIsValid
        End Get
    End Property
    Public ReadOnly Property Created() As DateTime
        Get
            Return dtCreated
        End Get
    End Property
    Public ReadOnly Property Edited() As DateTime
        Get
            Return dtEdited
        End Get
    End Property
    Public ReadOnly Property TotalAuth() As UInt32
        Get
            Return nTotalAuth
        End Get
    End Property
    Public ReadOnly Property UserCount() As UInt32
        Get
            Return nUserCount
        End Get
    End Property

    ''' <summary>
    ''' Field widths of the plain key add up to 15 + 3 + 15 + 3 + 12 + 12 = 60 characters, the
    ''' length rdUserTracking gives its verification code field.
    ''' </summary>
    Private Const nUserCountLength As Integer = 15
    Private Const nTotalAuthLength As Integer = 15
    Private Const nMultiplierLength As Integer = 3
    Private Const nDateVerificationLength As Integer = 12
    Const sDateFormatVerification As String = "MMddyyhhmmss"

    ''' <summary>
    ''' Builds a key from known values; the result is always valid.
    ''' </summary>
    Public Sub New(ByVal CreatedDate As DateTime, ByVal EditedDate As DateTime, ByVal TotalAuthentication As UInt32, ByVal UniqueUserCount As UInt32)

        dtCreated = CType(CreatedDate, DateTime)
        dtEdited = CType(EditedDate, DateTime)
        nTotalAuth = TotalAuthentication
        nUserCount = UniqueUserCount
        GenerateKey()

    End Sub

    ''' <summary>
    ''' Parses an existing key; IsValid then tells whether it could be read.
    ''' </summary>
    Public Sub New(ByVal sKey As String)

        LoadKey(sKey)

    End Sub
    Private Sub GenerateKey()

        'we have to scramble the numbers in the header and the values as numbers in the key.
        'security by obscurity

        Dim rnd As New Random
        ' Random.Next excludes the upper bound, so multipliers run from 111 to 998 and always take
        ' exactly three digits.
        nUserCountMult = rnd.Next(111, 999)
        nTotalAuthMult = rnd.Next(111, 999)

        Dim sbKey As StringBuilder = New StringBuilder
        'we also pad and trim everything to make the numbers of a certain length.
        sbKey.Append(FixLength((nTotalAuth * nTotalAuthMult).ToString, nTotalAuthLength, True).Replace(" ", 0))    'total number of authentications made.
        sbKey.Append(FixLength((nUserCountMult).ToString, nMultiplierLength, True).Replace(" ", 0))                 'multiplier for unique user count
        sbKey.Append(FixLength((nUserCount * nUserCountMult).ToString, nUserCountLength, True).Replace(" ", 0))     'unique user count
        sbKey.Append(FixLength((nTotalAuthMult).ToString, nMultiplierLength, True).Replace(" ", 0))                 'multiplier for total number of authentications.
        ' This format always yields 12 digits, so the key is made only of digits.
        sbKey.Append(FixLength(dtCreated.ToString(sDateFormatVerification), nDateVerificationLength))               'created date
        sbKey.Append(FixLength(dtEdited.ToString(sDateFormatVerification), nDateVerificationLength))                'edited date
        ' The six fields form 60 digits before the reversible transform.
        sVerificationKey = SuperEncription(sbKey.ToString)
        bIsValid = True

    End Sub
    Private Sub LoadKey(ByVal sKey As String)

        If String.IsNullOrEmpty(sKey) Then
            sVerificationKey = String.Empty
            bIsValid = False
        Else
            sVerificationKey = sKey
            Dim sDecriptedKey As String = SuperDecription(sKey)
            ' Every group is optional, so the match succeeds with seven groups even on garbage.
            ' Validity is decided by the parsing below: an empty date group makes ParseExact
            ' throw, and the key then counts as invalid.
            Dim pattern As String = "([0-9]{" & nTotalAuthLength.ToString & "})?"
            pattern &= "([0-9]{" & nMultiplierLength.ToString & "})?"
            pattern &= "([0-9]{" & nUserCountLength.ToString & "})?"
            pattern &= "([0-9]{" & nMultiplierLength.ToString & "})?"
            pattern &= "([0-9]{" & nDateVerificationLength.ToString & "})?"
            pattern &= "([0-9]{" & nDateVerificationLength.ToString & "})?"
            Dim r As Regex = New Regex(pattern)
            Dim m As Match = r.Match(sDecriptedKey)

            If m.Success AndAlso m.Groups.Count = 7 Then
                Try
                    UInt32.TryParse(m.Groups(1).Value, nTotalAuth)
                    Integer.TryParse(m.Groups(2).Value, nUserCountMult)
                    UInt32.TryParse(m.Groups(3).Value, nUserCount)
                    Integer.TryParse(m.Groups(4).Value, nTotalAuthMult)
                    dtCreated = DateTime.ParseExact(m.Groups(5).Value, sDateFormatVerification, System.Globalization.CultureInfo.InvariantCulture)
                    dtEdited = DateTime.ParseExact(m.Groups(6).Value, sDateFormatVerification, System.Globalization.CultureInfo.InvariantCulture)
                    ' Zero multipliers mean the parses failed. Dividing undoes GenerateKey, so
                    ' 1000 over multiplier 200 gives 5; the division yields a Double that is
                    ' converted back to UInt32.
                    If nUserCountMult > 0 AndAlso nTotalAuthMult > 0 Then
                        nTotalAuth = nTotalAuth / nTotalAuthMult
                        nUserCount = nUserCount / nUserCountMult
                        bIsValid = True
                    Else
                        bIsValid = False
                    End If
                Catch ex As Exception
                    bIsValid = False
                End Try
            Else
                bIsValid = False
            End If
        End If

    End Sub
  
    ''' <summary>
    ''' Reverses character pairs, adds 17 to each ASCII byte, then swaps byte pairs. Digits 48 to 57
    ''' become 65 to 74, the letters A through J, so the result stays ASCII.
    ''' </summary>
    Private Function SuperEncription(ByVal sText As String) As String
        sText = SwipeChars(sText)
        Dim enc As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding
        Dim ba() As Byte = enc.GetBytes(sText)
        For n As Integer = 0 To ba.Length - 1
            ' Byte plus Integer gives Integer, and the assignment back to Byte would overflow
            ' above 255, which an all-digit key never reaches.
            ba(n) = ba(n) + 17
        Next
        SwipeBytes(ba)
        Return enc.GetString(ba)
    End Function
    ''' <summary>
    ''' Runs SuperEncription's steps in reverse order; each swap is its own inverse, so this
    ''' restores the digits. Any exception, such as a byte under 17 overflowing on subtraction,
    ''' returns an empty string, which LoadKey then rejects.
    ''' </summary>
    Private Function SuperDecription(ByVal sText As String) As String
        Dim sReturn As String = ""
        Try
            Dim enc As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding
            Dim ba() As Byte = enc.GetBytes(sText)
            SwipeBytes(ba)
            For n As Integer = 0 To ba.Length - 1
                ba(n) = ba(n) - 17
            Next
            sReturn = enc.GetString(ba)
            sReturn = SwipeChars(sReturn)
       Catch ex As Exception
        End Try
        Return sReturn

    End Function

    ''' <summary>
    ''' Swaps each even position in the first half with its mirror from the end: for "abcd",
    ''' position 0 trades with 3 to give "dbca", and position 1 is left alone. The pairs never
    ''' overlap, so a second call restores the text; strings under two characters return unchanged.
    ''' </summary>
    Private Function SwipeChars(ByVal sText As String) As String
        If IsNothing(sText) OrElse sText.Length < 2 Then
            Return sText
        End If
        Dim nLength As Integer = sText.Length
        Dim cChars() As Char = sText.ToCharArray
        ' nLength / 2 is a Double; for a 60-character key the loop runs from 0 to 29.
        For nPos As Integer = 0 To nLength / 2 - 1
            Dim cTmp As Char = cChars(nPos)
            If (nPos Mod (2)) = 0 Then
                cChars(nPos) = cChars(nLength - nPos - 1)
                cChars(nLength - nPos - 1) = cTmp
            End If
        Next
        Return New String(cChars)

    End Function
    ''' <summary>
    ''' Swaps each odd position in the first half, in place, with the position half the length
    ''' further on. For 60 bytes, 1 swaps with 31, 3 with 33, and so on up to 29 with 59. The pairs
    ''' are disjoint, so applying it twice restores the array.
    ''' </summary>
    Private Sub SwipeBytes(ByRef uBytes() As Byte)
        If Not IsNothing(uBytes) AndAlso uBytes.Length >= 2 Then
            Dim nLength As Integer = uBytes.Length
            For nPos As Integer = 0 To nLength / 2 - 1
                Dim uTmp As Byte = uBytes(nPos)
                If (nPos Mod (2)) = 1 Then
                    Dim nTmp As Integer = nLength / 2 + nPos
                    uBytes(nPos) = uBytes(nTmp)
                    uBytes(nTmp) = uTmp
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Truncation keeps the leftmost characters, so an over-long number would lose its low digits.
    ''' The 15-digit count fields never need it.
    ''' </summary>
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
