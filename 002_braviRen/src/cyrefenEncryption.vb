Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Friend Module cyrefenEncryption
    ''' <summary>
    ''' Checks whether the file is encrypted or not
    ''' </summary>
    ''' <param name="FilePath">The physical path to the file to check for encryption</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function IsEncrypted(ByVal FilePath As String) As Boolean
        Dim FileCrypted As FileStream = Nothing
        Try
            ' File Format of an encrypted report

            ' [Identifier = cyrefen][Encrypted-File Password][File-Contents]

            If Not File.Exists(FilePath) Then
                Return False
            End If

            Dim FileAttributes As FileAttributes
            FileAttributes = File.GetAttributes(FilePath)

            Dim UE As New UnicodeEncoding

            FileCrypted = New FileStream(FilePath, FileMode.Open, FileAccess.Read)

            ' Get the file header file identifier
            Dim Identifier() As Byte = UE.GetBytes("       ")
            ' Read the file header from the start of the file
            Dim ReadCount As Integer = FileCrypted.Read(Identifier, 0, Identifier.Length)

            FileCrypted.Close()

            If ReadCount > 0 Then
                Dim File_Header As String
                File_Header = New String(UE.GetChars(Identifier))
                If File_Header.Equals("cyrefen") Then
                    ' File is encrypted
                    Return True
                Else
                    ' File is not of specific format
                    Return False
                End If
            End If

            Return False
        Catch ex As Exception
            Return False
        Finally

            If Not FileCrypted Is Nothing Then
                FileCrypted.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Encrypts the contents of the file using the provided password
    ''' </summary>
    ''' <param name="Password">The user password used for encryption</param>
    ''' <param name="FilePath">The physical path to the file to encrypt</param>
    ''' <param name="EncryptedFilePath">
    ''' The physical path to the encrypted file to be created.
    ''' If this parameter is provided and even if the value is same as FilePath, 
    ''' then the unencrypted file is retained as it is
    ''' but a new encrypted file is created on the path specified by this parameter
    ''' </param>
    ''' <param name="SuppressErrors">Boolean value denoting whether errors encountered
    ''' during encryption of file needs to be shown to the use or not</param>
    ''' <returns>
    ''' Returns <c>True</c> if the file was encrypted successfully or
    ''' <c>False</c> if there was an error during encryption
    ''' </returns>
    ''' 
    ''' <remarks></remarks>
    Friend Function EncryptFile(ByVal Password As String, ByVal FilePath As String, _
                                Optional ByVal EncryptedFilePath As String = "", Optional ByVal SuppressErrors As Boolean = False) As Boolean


        ' Load key and IV variables.
        Dim strKey As String = "12345678"
        Dim strIV As String = "ABCDEFGH"

        ' Get encoding object.
        Dim encoding As UnicodeEncoding = New UnicodeEncoding

        ' Create byte arrays for key and IV.
        Dim Key() As Byte = encoding.GetBytes(strKey)
        Dim IV() As Byte = encoding.GetBytes(strIV)


        ' The encrypted file has the format 
        ' [Identifier=cyrefen][Encrypted-Password][File-Contents]
        '
        Dim EncryptedFile As String
        EncryptedFile = FilePath & ".encrypted"

        ' Open a filestream used to write to the filesystem.
        Dim FileCrypted As New FileStream(EncryptedFile, FileMode.Create)
        Dim FileStream As FileStream = Nothing

        Try
            ' Get the header bytes
            Dim Header As Byte() = encoding.GetBytes("cyrefen")

            ' Write the file header
            FileCrypted.Write(Header, 0, Header.Length)

            ' Encrypt the password using hard-coded key and write it after the header
            Dim EncryptedPassword As Byte()
            EncryptedPassword = EncryptString(Password)
            FileCrypted.Write(EncryptedPassword, 0, EncryptedPassword.Length)

            ' Create a CryptoStream that can be used to write to the file.
            Dim RMCrypto As RijndaelManaged = New RijndaelManaged
            Dim CryptStream As CryptoStream = New CryptoStream(FileCrypted, RMCrypto.CreateEncryptor(Key, IV), CryptoStreamMode.Write)

            FileStream = New FileStream(FilePath, FileMode.Open)
            Dim FileByteArray(CInt(FileStream.Length - 1)) As Byte
            FileStream.Read(FileByteArray, 0, CInt(FileStream.Length))
            CryptStream.Write(FileByteArray, 0, FileByteArray.Length)

            FileStream.Close()
            CryptStream.Close()
        Finally
            If Not FileStream Is Nothing Then
                FileStream.Close()
            End If
            FileCrypted.Close()
        End Try

        If EncryptedFilePath.Length <> 0 Then
            If File.Exists(EncryptedFilePath) = True Then
                File.Delete(EncryptedFilePath)
            End If

            File.Move(EncryptedFile, EncryptedFilePath)
        End If

        Return True
    End Function


    ''' <summary>
    ''' Decrypts the contents of an encrypted file
    ''' </summary>
    ''' <param name="FilePath">The physical path to the file to decrypt</param>
    ''' <returns>The decrypted contents up to the last end tag</returns>
    ''' <remarks></remarks>
    Friend Function DecryptFile(ByVal FilePath As String) As String
        ' Get encoding object.
        Dim encoding As UnicodeEncoding = New UnicodeEncoding
        Dim FileStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)

        Dim Header() As Byte
        Header = encoding.GetBytes("cyrefen")

        ' The stored password takes as many 8-byte blocks as it needs; its end is the first
        ' length whose bytes decrypt with valid padding.
        Dim EncryptedPassword() As Byte = {}
        Do
            ReDim EncryptedPassword(EncryptedPassword.Length + 7)
            FileStream.Position = Header.Length
            FileStream.Read(EncryptedPassword, 0, EncryptedPassword.Length)
        Loop While DecryptByte(EncryptedPassword) = "Bad_Password" And Header.Length + EncryptedPassword.Length < FileStream.Length

        Dim FileSize As Long
        FileSize = FileStream.Length - EncryptedPassword.Length - Header.Length

        Dim FileBuffer() As Byte
        Dim EncryptedPasswordBuffer() As Byte

        ReDim FileBuffer(CInt((FileSize) - 1))
        ReDim EncryptedPasswordBuffer(EncryptedPassword.Length - 1)

        ' Position FileStream after the "cyrefen" header
        FileStream.Position = Header.Length

        ' Read the encrypted password
        FileStream.Read(EncryptedPasswordBuffer, 0, EncryptedPassword.Length)
        ' Read the contents of the file
        FileStream.Read(FileBuffer, 0, CInt(FileSize))
        FileStream.Close()

        ' Decrypt the file contents into the FileCrypted byte array
        Dim FileCrypted() As Byte
        FileCrypted = DirectCast(DecryptToMemoryStream(FileBuffer), MemoryStream).GetBuffer

        ' FileCrypted contains trailing \0\0...\0 chars and should be trimmed
        Dim DecodedData As String = New ASCIIEncoding().GetString(FileCrypted)

        Dim RegexMatches As MatchCollection
        RegexMatches = Regex.Matches(DecodedData, "</\w+>")
        If RegexMatches.Count = 0 Then
            Return DecodedData.TrimEnd(ChrW(0))
        End If
        Dim LastMatch As Match
        LastMatch = RegexMatches(RegexMatches.Count - 1)

        ' An xml file end tag is always of the form </mytag> where mytag can be anything

        Dim EndTagStartIndex As Long
        Dim EndTagEndIndex As Integer

        EndTagStartIndex = LastMatch.Index
        EndTagEndIndex = LastMatch.Length

        ' Trim so that the decoded xml stops at the end tag
        Return DecodedData.Substring(0, CInt(EndTagStartIndex + EndTagEndIndex))
    End Function
    ''' <summary>
    ''' Decrypts the contents of encrypted file
    ''' </summary>
    ''' <param name="FilePath">The physical path to the file to decrypt</param>
    ''' <param name="Password">The Password entered by the user used for decrypting the file</param>
    ''' <returns><c>True</c> if decryption was successful or an exception if 
    ''' password was incorrect</returns>
    ''' <remarks></remarks>
    Friend Function DecryptFile(ByVal FilePath As String, ByVal Password As String) As Boolean
        Dim EncryptedPath As String
        EncryptedPath = FilePath

        Dim Header() As Byte
        ' Get encoding object.
        Dim encoding As UnicodeEncoding = New UnicodeEncoding

        Header = encoding.GetBytes("cyrefen")

        Dim EncryptedPassword() As Byte
        EncryptedPassword = EncryptString(Password)
        Dim FileStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)

        Dim FileSize As Long
        FileSize = FileStream.Length - EncryptedPassword.Length - Header.Length

        Dim FileBuffer() As Byte
        Dim EncryptedPasswordBuffer() As Byte

        ReDim FileBuffer(CInt((FileSize) - 1))
        ReDim EncryptedPasswordBuffer(EncryptedPassword.Length - 1)

        ' Position FileStream after the "cyrefen" header
        FileStream.Position = Header.Length

        ' Read the encrypted password
        FileStream.Read(EncryptedPasswordBuffer, 0, EncryptedPassword.Length)

        If DecryptByte(EncryptedPasswordBuffer).Equals(Password) Then
            ' Read the contents of the file
            FileStream.Read(FileBuffer, 0, CInt(FileSize))
            FileStream.Close()

            ' Decrypt the file contents into the FileCrypted byte array
            Dim FileCrypted() As Byte
            FileCrypted = DirectCast(DecryptToMemoryStream(FileBuffer), MemoryStream).GetBuffer

            ' FileCrypted contains trailing \0\0...\0 chars and should be trimmed
            Dim Encoder As New UnicodeEncoding
            Dim DecodedData As String = Encoder.GetString(FileCrypted)

            Dim RegexMatches As MatchCollection

            RegexMatches = Regex.Matches(DecodedData, "</\w+>")
            If RegexMatches.Count > 0 Then
                Dim LastMatch As Match
                LastMatch = RegexMatches(RegexMatches.Count - 1)

                ' An xml file end tag is always of the form </mytag> where mytag can be anything

                Dim EndTagStartIndex As Long
                Dim EndTagEndIndex As Integer

                EndTagStartIndex = LastMatch.Index
                EndTagEndIndex = LastMatch.Length

                ' Trim so that the decoded xml stops at the end tag
                DecodedData = DecodedData.Substring(0, CInt(EndTagStartIndex + EndTagEndIndex))
            Else
                DecodedData = DecodedData.TrimEnd(ChrW(0))
            End If

            ' Encode it into the byte array
            Dim DecodedBytes() As Byte = Encoder.GetBytes(DecodedData)

            ' Write to file
            Dim FilePtr As FileStream
            File.Delete(EncryptedPath)
            FilePtr = New FileStream(EncryptedPath, FileMode.OpenOrCreate)
            Try
                FilePtr.Write(DecodedBytes, 0, DecodedBytes.Length)
            Finally
                FilePtr.Close()
            End Try
            Return True
        Else
            FileStream.Close()
            Throw New Exception("The password you entered does not match the encryption password stored with the file " & FilePath & ".")
        End If
    End Function
    Private Function DecryptToMemoryStream(ByVal bytArray() As Byte) As Stream
        Dim lngArrayLength As Long = bytArray.Length
        ' Create a new encoding object.
        Dim encoding As UnicodeEncoding = New UnicodeEncoding

        ' Load key and IV variables.
        Dim Key() As Byte
        Dim IV() As Byte

        ' Create byte arrays for key and IV.
        Key = encoding.GetBytes("12345678")
        IV = encoding.GetBytes("ABCDEFGH")

        ' Create a new MemoryStream using the passed array of encrypted data.
        Dim MS As New MemoryStream(bytArray, 0, CInt(lngArrayLength))

        ' Create a CryptoStream using the MemoryStream and the passed key and IV.
        Dim RMCrypto As RijndaelManaged = New RijndaelManaged
        Dim CryptStream As CryptoStream = New CryptoStream(MS, RMCrypto.CreateDecryptor(Key, IV), CryptoStreamMode.Read)

        ' Read the CryptoStream (and therefore the MemoryStream)
        ' until the end of the data (decrypting it as we go).
        Dim OutputStream As New MemoryStream
        Dim ByteRead As Integer
        ByteRead = CryptStream.ReadByte()

        ' Copy the decrypted bytes into the output stream.
        While ByteRead > -1
            OutputStream.WriteByte(CByte(ByteRead))
            ByteRead = CryptStream.ReadByte()
        End While

        MS.Close()
        CryptStream.Close()

        Return OutputStream
    End Function

    ''' <summary>
    ''' Encrypts a string using the triple DES Algorithm
    ''' </summary>
    ''' <param name="plainText">The string to be encrypted</param>
    ''' <returns>The encrypted string value as sequence of bytes</returns>
    ''' <remarks></remarks>
    Private Function EncryptString(ByVal plainText As String) As Byte()
        Dim objUTF8Encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding

        Dim byteArray As Byte() = objUTF8Encoding.GetBytes(plainText)
        Dim objCryptoServiceProvider As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider
        'use a 24 character key
        Dim desKey As Byte() = objUTF8Encoding.GetBytes("ABCDEFGHIJKLMNOPQRSTUVWX")
        'must be 8 bytes
        Dim desIV As Byte() = objUTF8Encoding.GetBytes("12345678")
        Dim encryptor As ICryptoTransform = objCryptoServiceProvider.CreateEncryptor(desKey, desIV)

        Dim memoryStream As MemoryStream = New MemoryStream
        Dim cryptoStream As CryptoStream = New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)

        cryptoStream.Write(byteArray, 0, byteArray.Length)
        cryptoStream.FlushFinalBlock()
        memoryStream.Position = 0

        Dim result(CType(memoryStream.Length - 1, System.Int32)) As Byte
        memoryStream.Read(result, 0, CType(memoryStream.Length, Integer))
        cryptoStream.Close()

        Return result
    End Function
    '''<summary>
    '''Decrypts an array of bytes into string using the triple DES Algorithm
    '''</summary>
    '''<param name="inputInBytes">Encrypted Data in bytes</param>
    '''<returns>The decrypted string value of the input byte array</returns>
    '''<remarks></remarks>
    Private Function DecryptByte(ByVal inputInBytes() As Byte) As String
        Try
            Dim objUTF8Encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding

            Dim objCryptoServiceProvider As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider
            'must be 24 chars long
            Dim desKey As Byte() = objUTF8Encoding.GetBytes("ABCDEFGHIJKLMNOPQRSTUVWX")
            'must be 8 bytes
            Dim desIV As Byte() = objUTF8Encoding.GetBytes("12345678")
            Dim encryptor As ICryptoTransform = objCryptoServiceProvider.CreateDecryptor(desKey, desIV)

            Dim memoryStream As MemoryStream = New MemoryStream
            Dim cryptoStream As CryptoStream = New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)

            cryptoStream.Write(inputInBytes, 0, inputInBytes.Length)
            cryptoStream.FlushFinalBlock()
            memoryStream.Position = 0

            Dim result(CType(memoryStream.Length - 1, System.Int32)) As Byte
            memoryStream.Read(result, 0, CType(memoryStream.Length, Integer))
            cryptoStream.Close()

            Dim sAns As String
            sAns = New System.Text.UTF8Encoding().GetString(result)

            Return sAns
        Catch ex As Exception
            Return "Bad_Password"
        End Try
    End Function

    '
    ' Parameter:    plainText   String
    ' Purpose:      Encrypt the plainText.
    ' Remarks:      Function encrypt the plainText using triple DES Algorithm
    ' Return:       cipherText  String (Base64)
    '
    Friend Function EncryptPassword(ByVal plainText As String) As String

        'Create an instance of Tripledescryptoserviceprovider class 
        Dim encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding
        Dim providerDES As New TripleDESCryptoServiceProvider

        Dim byteArray() As Byte = encoding.GetBytes(plainText)
        Dim crptKey() As Byte
        Dim IV() As Byte

        crptKey = encoding.GetBytes("ABCDEFGHIJKLMNOPQRSTUVWX")
        IV = encoding.GetBytes("12345678")

        Dim encryptor As ICryptoTransform = providerDES.CreateEncryptor(crptKey, IV)
        Dim memoryStream As MemoryStream = New MemoryStream
        Dim cryptoStream As CryptoStream = New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)

        cryptoStream.Write(byteArray, 0, byteArray.Length)
        cryptoStream.FlushFinalBlock()
        memoryStream.Position = 0

        Dim encrBytes(CInt(memoryStream.Length - 1)) As Byte
        memoryStream.Read(encrBytes, 0, CInt(memoryStream.Length))
        cryptoStream.Close()

        Return Convert.ToBase64String(encrBytes)

    End Function
    '
    ' Parameter:    strInput    String (Base64)
    ' Purpose:      Returns the decrypted string.
    ' Remarks:      Function used to decrypt the encrypted string using triple DES algorithm
    ' Return:       inputText   String
    '
    Friend Function DecryptPassword(ByVal strInput As String) As String

        Try

            Dim encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding
            Dim providerDES As New TripleDESCryptoServiceProvider

            Dim byteArray() As Byte = Convert.FromBase64String(strInput)
            Dim crptkey() As Byte
            Dim IV() As Byte

            crptkey = encoding.GetBytes("ABCDEFGHIJKLMNOPQRSTUVWX")
            IV = encoding.GetBytes("12345678")

            Dim decryptor As ICryptoTransform = providerDES.CreateDecryptor(crptkey, IV)
            Dim memoryStream As MemoryStream = New MemoryStream
            Dim cryptoStream As CryptoStream = New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Write)

            cryptoStream.Write(byteArray, 0, byteArray.Length)
            cryptoStream.FlushFinalBlock()
            memoryStream.Position = 0

            Dim plainBytes(CInt(memoryStream.Length - 1)) As Byte
            memoryStream.Read(plainBytes, 0, CInt(memoryStream.Length))
            cryptoStream.Close()

            Dim sAns As String
            sAns = New System.Text.UTF8Encoding().GetString(plainBytes)

            Return sAns

        Catch ex As Exception
            Return "Bad_Password"
        End Try

    End Function

End Module
