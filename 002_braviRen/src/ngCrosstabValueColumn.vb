''' <summary>
''' Describes one value column of a crosstab: its source column, aggregate function, format,
''' alignment, header and appearance list. It also holds optional settings for a summary row and a
''' summary column, each with its own caption or header, function, format and a separate Broken
''' flag. The constructor sets the defaults. These are a ValueFormat of a single space, an empty
''' header, a unique ID of -1 and a new empty appearance list. The nested comparer orders columns by
''' RowOrder alone, so sorting an ArrayList of these columns with it arranges them in ascending
''' RowOrder.
''' </summary>
<Serializable()> Public Class ngCrosstabValueColumn

    'Private variables
    Private myValueColumnUniqueID As Integer
    Private myValueColumn As AHDataSourceColumn
    Private myValueFunction As String
    Private myValueFormat As String
    Private mySortValueColumn As Boolean
    Private myValueAlignment As String
    Private myValueHeader As String
    Private myAppearance As ArrayList

    'Public variables
    Public IncludeSummaryRow As Boolean = False
    Public SummaryRowCaption As String
    Public SummaryRowFunction As String
    Public SummaryRowFormat As String
    Public IncludeSummaryColumn As Boolean = False
    Public SummaryColHeader As String
    Public SummaryColFunction As String
    Public SummaryColFormat As String
    Public ValueFormatBroken As Boolean = False
    Public SummaryRowFormatBroken As Boolean = False
    Public SummaryColFormatBroken As Boolean = False
    ''' <summary>
    ''' The only sort key used by the comparer. Equal values compare as equal, and ArrayList.Sort is
    ''' not stable, so columns sharing a RowOrder may swap places.
    ''' </summary>
    Public RowOrder As Integer

    'Properties for private variables
    Public Property ValueColumnUniqueID() As Integer
        Get
            Return myValueColumnUniqueID
        End Get
        Set(ByVal Value As Integer)
            myValueColumnUniqueID = Value
        End Set
    End Property
    Public Property ValueColumn() As AHDataSourceColumn
        Get
            Return myValueColumn
        End Get
        Set(ByVal Value As AHDataSourceColumn)
            myValueColumn = Value
        End Set
    End Property
    Public Property ValueFunction() As String
        Get
            Return myValueFunction
        End Get
        Set(ByVal Value As String)
            myValueFunction = Value
        End Set
    End Property
    Public Property ValueFormat() As String
        Get
            Return myValueFormat
        End Get
        Set(ByVal Value As String)
            myValueFormat = Value
        End Set
    End Property
    Public Property SortValueColumn() As Boolean
        Get
            Return mySortValueColumn
        End Get
        Set(ByVal Value As Boolean)
            mySortValueColumn = Value
        End Set
    End Property
    Public Property ValueAlignment() As String
        Get
            Return myValueAlignment
        End Get
        Set(ByVal Value As String)
            myValueAlignment = Value
        End Set
    End Property
    Public Property ValueHeader() As String
        Get
            Return myValueHeader
        End Get
        Set(ByVal Value As String)
            myValueHeader = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the list object itself, so a caller that adds to it changes this column's appearance
    ''' directly.
    ''' </summary>
    Public Property Appearance() As ArrayList
        Get
            Return myAppearance
        End Get
        Set(ByVal Value As ArrayList)
            myAppearance = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()

        Me.myAppearance = New ArrayList
        ' The format starts as a single space rather than an empty string.
        Me.myValueFormat = " "
        Me.myValueHeader = ""
        Me.mySortValueColumn = False
        ' Stays -1 until a caller assigns an ID.
        Me.myValueColumnUniqueID = -1

        Me.ValueFormatBroken = False
        Me.SummaryRowFormatBroken = False
        Me.SummaryColFormatBroken = False

    End Sub

    Public Class ngCrosstabValueColumnComparer
        Implements IComparer

        Public Sub New()
            MyBase.new()
        End Sub

        ''' <summary>
        ''' Both arguments are cast to ngCrosstabValueColumn, so passing any other type raises an
        ''' InvalidCastException. The integer RowOrder values are compared through a culture-aware
        ''' Comparer; for example, RowOrder 2 against 5 returns a negative number, placing the first
        ''' item earlier.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim currentItem As ngCrosstabValueColumn = CType(x, ngCrosstabValueColumn)
            Dim comparedToItem As ngCrosstabValueColumn = CType(y, ngCrosstabValueColumn)

            Dim ci As System.Globalization.CultureInfo = _
                System.Globalization.CultureInfo.InvariantCulture
            Dim objCompare As New Comparer(ci)
            Return objCompare.Compare(currentItem.RowOrder, comparedToItem.RowOrder)
        End Function
    End Class
End Class
