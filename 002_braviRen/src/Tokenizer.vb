Public Class Tokenizer

    Structure Token
        Dim Text As String
        Dim Type As String
        Dim ID As String
        Dim Name As String
        Dim DoubleQuoted As Boolean
    End Structure

    Public Tokens(-1) As Token

    Sub New(ByVal TokenString As String, Optional ByVal MaxTokens As Integer = 999999, Optional ByVal LookForBracketingQuotes As Boolean = False)
        ' Static, so the list is built once and shared by every instance. Array.IndexOf matches
        ' case-sensitively.
        Static ValidClasses() As String = {"Constant", "Constants", "Data", "DataJScriptLink", "DataJScript", "DataHrefLink", "DataIndex", "Function", "Functions", "Session", "Cookie", "LinkParams", "Request", "RequestLink", "RequestJScriptLink", "RequestJScriptFormLink", "RequestJScriptAppDevLink", "SingleQuote", "Task", "Summary", "Procedure", "CommaDelimitNumbers", "CommaDelimitText"}
        Dim FunctionName As String = ""
        Dim TokenBegin As Integer = TokenString.IndexOf("@")
        Dim NewTokenBegin As Integer
        Dim TokenEnd As Integer

        While TokenBegin <> -1
            TokenEnd = TokenString.IndexOf("~", TokenBegin)
            ' The "~" must sit at least four characters past the "@". A missing "~" (-1) or a
            ' shorter body ends the whole scan, even if later tokens exist.
            If TokenEnd > TokenBegin + 3 Then
                NewTokenBegin = TokenString.IndexOf("@", TokenBegin + 1)
                If NewTokenBegin <> -1 And NewTokenBegin < TokenEnd Then
                    TokenEnd = TokenBegin + 2
                Else
                    FunctionName = TokenString.Substring(TokenBegin + 1, TokenEnd - TokenBegin - 1)
                    Dim Res As String() = FunctionName.Split(".")

                    If Res.Length > 1 Then
                        If Array.IndexOf(ValidClasses, Res(0)) <> -1 Then
                            ' Grows the array by one slot, then fills that new last element.
                            ReDim Preserve Tokens(Tokens.Length)

                            Tokens(Tokens.Length - 1).Text = "@" & FunctionName & "~"
                            If Res.Length = 3 Then
                                Tokens(Tokens.Length - 1).Type = Res(0)
                                Tokens(Tokens.Length - 1).ID = Res(1)
                                Tokens(Tokens.Length - 1).Name = Res(2)
                            ElseIf Res.Length = 2 Then
                                Tokens(Tokens.Length - 1).Type = Res(0)
                                Tokens(Tokens.Length - 1).ID = ""
                                Tokens(Tokens.Length - 1).Name = Res(1)
                            End If
                            ' The bounds checks guarantee a character exists on both sides before
                            ' the quotes are tested.
                            If LookForBracketingQuotes AndAlso TokenBegin > 0 AndAlso TokenEnd < (TokenString.Length - 1) Then
                                If Not (CStr(TokenString(TokenBegin - 1)) = """" AndAlso CStr(TokenString(TokenEnd + 1)) = """") Then
                                Else
                                    Tokens(Tokens.Length - 1).DoubleQuoted = True
                                End If
                            End If

                            ' The count is checked only after a token is added.
                            If Tokens.Length = MaxTokens Then Exit While
                        End If
                    End If
                End If
            Else
                Exit While
            End If
            ' Resumes just before the "~", or after the skipped "@".
            TokenBegin = TokenString.IndexOf("@", TokenEnd - 1)
        End While


    End Sub


End Class
