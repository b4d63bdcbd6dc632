#If Not DEBUG Then
Option Explicit On
Option Strict On
#End If
Imports System.Xml
''' <summary>
''' Evaluates one script formula per data element; once the error count reaches the limit,
''' evaluation is skipped for the rest of this instance's life.
''' </summary>
Public Class ScriptCalculatedColumn
  Protected _evl As rdServer.rdScriptEvaluator = Nothing
  Protected _sFormula As String = ""
  Protected _sErrorResult As String = Nothing
  Protected _nErrorCnt As Integer = 0
  Protected _nErrorLimit As Integer = Integer.MaxValue
  Protected _iValueCacheCount As Integer = 500
  Protected _bDoCalculation As Boolean = True

  Public Sub New(ByRef eleFilter As XmlElement, ByVal sScriptFile As String)
    _sFormula = eleFilter.GetAttribute("Formula")
    ' Every instance therefore carries a non-empty formula.
    If _sFormula.Length = 0 Then Throw New Exception("The CalculatedColumn Formula attribute cannot be blank.")

    _iValueCacheCount = 500

    _evl = New rdServer.rdScriptEvaluator
    ' An empty path skips loading, so the formula runs against the evaluator's defaults.
    If sScriptFile.Length <> 0 Then _evl.LoadScriptFile(sScriptFile)

  End Sub

  Public Sub ProcessDataElement(ByRef eleData As XmlElement)
    If eleData Is Nothing Then Return

    ' Prepare formula, for example, comments can only be declared using the ' character if VBScript,
    '  And they can be declared using two consecutive forward slash characters if JavaScript. A formula
    '  written, And Thus processed on a single line must therefore idnicate the end of the comment with a new line.
    Dim sFormula As String = _sFormula
    If sFormula.Contains(vbLf) OrElse sFormula.Contains(vbCr) Then
      Select Case _evl.ScriptingLanguage
        Case "VBScript"
          ' Must run before the general newline replacement, which would remove the CR and
          ' strand the underscore. Example: "a _" & vbCr & vbLf & "+ b" becomes "a   + b".
          sFormula = sFormula.Replace("_" & vbCr, " ")
          sFormula = sFormula.Replace(vbLf, " ").Replace(vbCr, " ")
        ' JavaScript keeps its line breaks so that a // comment still ends at the newline.
        Case "JavaScript"
      End Select
    End If

    ' Do not attempt to evaluate the current formula any long if an error has already occured.
    If _bDoCalculation Then
      Try
        ' If a column value is NULL, then catch the error.
        _evl.Eval(sFormula, _sErrorResult, _iValueCacheCount)
      Catch ex As Exception
        ' Evaluation errors are only counted, never rethrown to the caller.
        _nErrorCnt += 1
      End Try
      ' With the default limit of Integer.MaxValue, calculation effectively never stops.
      If _nErrorCnt >= _nErrorLimit Then Me._bDoCalculation = False
    End If
    
  End Sub

End Class
