' Builds the text of single terms in a SQL select list. SQLTerm holds the shared state: raw value,
' alias, normalized aggregate name and OleDb type. Each subclass's Output combines these in a
' fixed order, first wrapping the value in the aggregate call and then appending an AS clause.
' SQLLiteral and SQLColumn emit the stored value as is, while SQLCalculatedColumn keeps a formula
' and adds parentheses around it. Aggregation names pass through TranslateAggregation when set, so
' Output only ever sees the upper-case forms that function returns.
Imports System.Data.OleDb

<Serializable()> Public MustInherit Class SQLTerm
    Protected myValue As String
    Protected myAlias As String
    ''' <summary>
    ''' Holds only values produced by TranslateAggregation: an upper-case function name, "COUNT
    ''' DISTINCT", or an empty string meaning no aggregation.
    ''' </summary>
    Protected myAggregation As String
    Protected myDataType As OleDbType

    Public MustOverride Function Output() As String

    Protected Sub New()

    End Sub

    Public ReadOnly Property IsAliased() As Boolean
        Get
            ' VB string equality treats Nothing as equal to "", so an alias that was never
            ' assigned also counts as not aliased.
            Return Not myAlias = ""
        End Get
    End Property

    Public ReadOnly Property IsAggregated() As Boolean
        Get
            ' Also False after an unrecognized name was assigned to Aggregation, because
            ' TranslateAggregation maps unknown names to an empty string.
            Return Not myAggregation = ""
        End Get
    End Property

    Public Overridable ReadOnly Property IsLiteral() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property DataType() As System.Data.OleDb.OleDbType
        Get
            Return myDataType
        End Get
    End Property

    Public Overridable Property Value() As String
        Get
            Return myValue
        End Get
        Set(ByVal Value As String)
            myValue = Value
        End Set
    End Property

    Public Property FriendlyName() As String
        Get
            Return myAlias
        End Get
        Set(ByVal Value As String)
            myAlias = Value
        End Set
    End Property

    Public Property Aggregation() As String
        Get
            Return myAggregation
        End Get
        Set(ByVal Value As String)
            ' Assigning an unknown name such as "median" stores an empty string, which also clears
            ' any aggregation set earlier.
            myAggregation = TranslateAggregation(Value)
        End Set
    End Property

    Private Function TranslateAggregation(ByVal AggregateFunction As String) As String
        ' Matching ignores case under the invariant culture, so "Average", "AVG" and "avg" all
        ' give "AVG"; stdev and stddev remain separate spellings with separate results.
        Select Case AggregateFunction.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Case "min", "minimum"
                Return "MIN"
            Case "max", "maximum"
                Return "MAX"
            Case "avg", "average"
                Return "AVG"
            Case "count"
                Return "COUNT"
            Case "sum"
                Return "SUM"
            Case "stdev"
                Return "STDEV"
            Case "stddev"
                Return "STDDEV"
            Case "distinctcount"
                ' This is not function-call syntax. SQLLiteral, SQLColumn and SQLCalculatedColumn
                ' test for this exact string to emit the DISTINCT form.
                Return "COUNT DISTINCT"
            Case Else
                Return String.Empty
        End Select
    End Function
End Class

<Serializable()> Class SQLLiteral
    Inherits SQLTerm

    Private Const BRCT_OPN As String = "«"
    Private Const BRCT_CLS As String = "»"
    Private Const BRCT_PRD_BRCT As String = BRCT_CLS & "." & BRCT_OPN

    Public Sub New(ByVal Literal As String)
        myValue = Literal
        ' A literal always reports VarChar, whatever text it holds.
        myDataType = OleDbType.VarChar
    End Sub

    Public Overrides ReadOnly Property IsLiteral() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Trace: value "Price", aggregation set from "sum" and alias "Total" give SUM(Price) AS
    ''' «Total»; with "distinctcount" the same value gives COUNT(DISTINCT Price) AS «Total».
    ''' </summary>
    Public Overrides Function Output() As String
        Dim s As String

        s = myValue

        If Me.IsAggregated Then
            If myAggregation = "COUNT DISTINCT" Then
                s = "COUNT(DISTINCT " & s & ")"
            Else
                s = myAggregation & "(" & s & ")"
            End If
        End If
        If Me.IsAliased Then
            ' An alias that already starts with the opening bracket is treated as pre-quoted and
            ' appended unchanged, so it is not bracketed twice; only the first character is
            ' checked.
            If Not myAlias.StartsWith(BRCT_OPN) Then
                s = s & " AS " & BRCT_OPN & myAlias & BRCT_CLS
            Else
                s = s & " AS " & myAlias
            End If
        End If

        Return s
    End Function
End Class

<Serializable()> Public Class SQLColumn
    Inherits SQLTerm

    Private Const BRCT_OPN As String = "«"
    Private Const BRCT_CLS As String = "»"
    Private Const BRCT_PRD_BRCT As String = BRCT_CLS & "." & BRCT_OPN

    Public Sub New(ByVal QualifiedName As String, ByVal DataType As OleDbType)
        myDataType = DataType
        myValue = QualifiedName
    End Sub

    Public Overrides Property Value() As String
        Get
            Return myValue
        End Get
        Set(ByVal Value As String)
            myValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Same composition as SQLLiteral.Output; the stored qualified name is emitted without any
    ''' added quoting.
    ''' </summary>
    Public Overrides Function Output() As String
        Dim s As String

        s = myValue

        If Me.IsAggregated Then
            If myAggregation = "COUNT DISTINCT" Then
                s = "COUNT(DISTINCT " & s & ")"
            Else
                s = myAggregation & "(" & s & ")"
            End If
        End If
        If Me.IsAliased Then
            If Not myAlias.StartsWith(BRCT_OPN) Then
                s = s & " AS " & BRCT_OPN & myAlias & BRCT_CLS
            Else
                s = s & " AS " & myAlias
            End If
        End If
        Return s
    End Function
End Class

<Serializable()> Public Class SQLCalculatedColumn
    Inherits SQLTerm

    Private Const BRCT_OPN As String = "«"
    Private Const BRCT_CLS As String = "»"
    Private Const BRCT_PRD_BRCT As String = BRCT_CLS & "." & BRCT_OPN

    Public Sub New(ByVal Formula As String, ByVal DataType As OleDbType)
        Me.myDataType = DataType
        myValue = Formula
    End Sub

    Public Overrides Property Value() As String
        Get
            ' The getter returns the formula wrapped in parentheses while the setter stores the
            ' text bare, so writing back a value that was read adds one more pair of parentheses.
            Return "(" & myValue & ")"
        End Get
        Set(ByVal Value As String)
            myValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Example: formula "a*b" gives (a*b) with no aggregation, AVG(a*b) with avg, and COUNT
    ''' (DISTINCT (a*b)) with distinctcount; the aggregate call's own parentheses take the place of
    ''' the plain wrapper.
    ''' </summary>
    Public Overrides Function Output() As String
        Dim s As String
        If Me.IsAggregated Then
            If Me.myAggregation = "COUNT DISTINCT" Then
                s = "COUNT (DISTINCT (" & myValue & "))"
            Else
                s = myAggregation & "(" & myValue & ")"
            End If
        Else
            s = "(" & myValue & ")"
        End If

        If Me.IsAliased Then
            If Not myAlias.StartsWith(BRCT_OPN) Then
                s = s & " AS " & BRCT_OPN & myAlias & BRCT_CLS
            Else
                s = s & " AS " & myAlias
            End If
        End If
        Return s
    End Function
End Class
