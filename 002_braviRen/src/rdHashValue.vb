Imports System.Security.Cryptography
Imports System.Text

Namespace Global.rdHash

    ''' <summary>
    ''' Hash of a text: the SHA-256 digest of its UTF-8 bytes, so the same text always gives the
    ''' same 32 bytes. The licence module derives its assignment keys from it.
    ''' </summary>
    Public Class rdHashValue

        Public Function HashToByteArray(ByVal sValue As String) As Byte()
            Using sha As SHA256 = SHA256.Create()
                Return sha.ComputeHash(Encoding.UTF8.GetBytes(sValue))
            End Using
        End Function

    End Class

End Namespace
