' Stand-ins for the pieces of the report engine (namespace rdServer) that 002_braviRen calls. The
' engine itself renders the report definitions braviRen writes and is not part of the project; these
' classes do the plain work their callers expect of them: token replacement from the request,
' session and application state, the canvas form of a chart element, the signed-in user, an event
' log file, and formula evaluation for plain expressions (no script engine).
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml

Namespace rdServer

    ''' <summary>Request state of the engine: resolves @Session.x~, @Request.x~ and @Application.x~ tokens.</summary>
    Public Class rdState

        ''' <summary>
        ''' Replaces each token with its value from the current HTTP request, session or application
        ''' (empty when the name is not there). Without an HTTP context the text is returned as it
        ''' is. Only the text is used; the engine's other options are accepted and ignored.
        ''' </summary>
        Public Function sReplaceTokens(ByVal sText As String, ByVal bOption1 As Boolean, ByVal oOption2 As Object, ByVal sOption3 As String, ByVal bOption4 As Boolean,
                                       ByVal oOption5 As Object, ByVal bOption6 As Boolean, ByVal bOption7 As Boolean, ByVal oOption8 As Object) As String
            Dim context As HttpContext = HttpContext.Current
            If context Is Nothing OrElse String.IsNullOrEmpty(sText) Then Return sText
            Return Regex.Replace(sText, "@(Session|Request|Application)\.([^~@]+)~",
                Function(m As Match) As String
                    Dim name As String = m.Groups(2).Value
                    Dim value As Object = Nothing
                    Select Case m.Groups(1).Value
                        Case "Session" : If context.Session IsNot Nothing Then value = context.Session(name)
                        Case "Request" : value = context.Request.Params(name)
                        Case "Application" : value = context.Application(name)
                    End Select
                    Return If(value Is Nothing, "", value.ToString())
                End Function)
        End Function
    End Class

    Public Class rdUtility

        ''' <summary>The canvas form of a chart: a ChartCanvas element with the chart's attributes and content.</summary>
        Public Shared Function GetCanvasChart(ByVal eleChart As XmlElement) As XmlElement
            Dim canvas As XmlElement = eleChart.OwnerDocument.CreateElement("ChartCanvas")
            For Each attribute As XmlAttribute In eleChart.Attributes
                canvas.SetAttribute(attribute.Name, attribute.Value)
            Next
            For Each child As XmlNode In eleChart.ChildNodes
                canvas.AppendChild(child.CloneNode(True))
            Next
            Return canvas
        End Function
    End Class

    ''' <summary>The engine's security state of a session: the signed-in user.</summary>
    <Serializable()> Public Class rdSecurity
        Public Property UserName As String = ""
    End Class

    ''' <summary>
    ''' Logged events of a request, kept in HttpContext.Items("rdEvents") (or for the process when
    ''' there is no HTTP context) until ProcessLoggedEvents appends them to Log/rdEventLog.txt under
    ''' the application folder.
    ''' </summary>
    Public Class rdEventLogging
        Private Shared ReadOnly ourEvents As New List(Of String)

        Public Enum EventSequence
            Successful
            Failed
        End Enum

        Public Shared Sub LogEvent(ByVal sEventName As String, ByVal sDetail As String, ByVal eSequence As EventSequence, ByVal aParams As String())
            Dim line As String = String.Join(vbTab, New String() {Date.Now.ToString("s"), sEventName, eSequence.ToString(), sDetail, String.Join("|", If(aParams, New String() {}))})
            SyncLock ourEvents
                Events().Add(line)
            End SyncLock
        End Sub

        Public Sub ProcessLoggedEvents()
            Dim folder As String = Path.Combine(If(HttpRuntime.AppDomainAppPath, AppDomain.CurrentDomain.BaseDirectory), "Log")
            Directory.CreateDirectory(folder)
            SyncLock ourEvents
                File.AppendAllLines(Path.Combine(folder, "rdEventLog.txt"), Events())
                Events().Clear()
            End SyncLock
        End Sub

        Private Shared Function Events() As List(Of String)
            Dim context As HttpContext = HttpContext.Current
            If context Is Nothing Then Return ourEvents
            If context.Items("rdEvents") Is Nothing Then context.Items("rdEvents") = New List(Of String)
            Return CType(context.Items("rdEvents"), List(Of String))
        End Function
    End Class

    ''' <summary>
    ''' Evaluates calculated-column formulas. There is no script engine here: a formula is computed
    ''' as a plain expression (arithmetic, comparison, string concatenation, IIF …, by
    ''' DataTable.Compute); functions of the loaded script file cannot be called.
    ''' </summary>
    Public Class rdScriptEvaluator
        Private ReadOnly myResults As New Dictionary(Of String, String)
        Private myScript As String = ""

        Public Property ScriptingLanguage As String = "JavaScript"

        ''' <summary>Reads the script file; its functions are kept, not run.</summary>
        Public Sub LoadScriptFile(ByVal sScriptFile As String)
            myScript = File.ReadAllText(sScriptFile)
        End Sub

        ''' <summary>
        ''' The formula's value as text. A formula that cannot be computed gives sErrorResult, or
        ''' throws when that is Nothing. Up to iCacheCount results are remembered.
        ''' </summary>
        Public Function Eval(ByVal sFormula As String, ByVal sErrorResult As String, ByVal iCacheCount As Integer) As String
            Dim result As String = Nothing
            If myResults.TryGetValue(sFormula, result) Then Return result
            Try
                result = Convert.ToString(New System.Data.DataTable().Compute(sFormula, ""), System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                If sErrorResult Is Nothing Then Throw
                Return sErrorResult
            End Try
            If myResults.Count < iCacheCount Then myResults(sFormula) = result
            Return result
        End Function
    End Class

End Namespace
