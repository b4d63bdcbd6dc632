' Describes a crosstab built from three columns: a crosstab column, a label column and a value
' column. Each is described by a key, an OLE DB type, a select-as name and a format string. The
' class also holds a value function and optional summary row and summary column settings. It holds
' data only. Its single outside call is in the format getters, which pass each stored format
' through ahUtility.TranslatedFormat.
Option Strict On

<Serializable()>
Public Class CrosstabMetadata

    'This class holds the column ids and data types for the three columns
    'that make up a crosstab table, along with formatting instructions

    Private myCrosstabColumnKey As Integer
    Private myLabelColumnKey As Integer
    Private myValueColumnKey As Integer

    Private myCrosstabColType As System.Data.OleDb.OleDbType
    Private myLabelColType As System.Data.OleDb.OleDbType
    Private myValueColType As System.Data.OleDb.OleDbType

    Private myValueFunction As String

    Private myCrosstabFormat As String
    Private myLabelFormat As String
    Private myValueFormat As String

    Public CrosstabColSelectAsName As String
    Public LabelColSelectAsName As String
    Public ValueColSelectAsName As String

    Public LabelColHeader As String

    ''' <summary>
    ''' Both summary flags start False. The caption, header and function strings paired with them
    ''' have no initial value and remain Nothing until assigned.
    ''' </summary>
    Public IncludeSummaryRow As Boolean = False
    Public IncludeSummaryColumn As Boolean = False
    Public SummaryRowCaption As String
    Public SummaryColHeader As String

    Public SummaryRowFunction As String
    Public SummaryColFunction As String

    Public Property CrosstabColumnKey() As Integer
        Get
            ' This getter returns its value by assigning to the property name, which VB treats as
            ' the return value. The other two key getters work the same way.
            CrosstabColumnKey = myCrosstabColumnKey
        End Get
        Set(ByVal Value As Integer)
            myCrosstabColumnKey = Value
        End Set
    End Property

    Public Property LabelColumnKey() As Integer
        Get
            LabelColumnKey = myLabelColumnKey
        End Get
        Set(ByVal Value As Integer)
            myLabelColumnKey = Value
        End Set
    End Property

    Public Property ValueColumnKey() As Integer
        Get
            ValueColumnKey = myValueColumnKey
        End Get
        Set(ByVal Value As Integer)
            myValueColumnKey = Value
        End Set
    End Property

    ''' <summary>
    ''' The three column types can be set but not read back through any property. They exist only in
    ''' their private fields.
    ''' </summary>
    Public WriteOnly Property CrosstabColType() As System.Data.OleDb.OleDbType
        Set(ByVal Value As System.Data.OleDb.OleDbType)
            myCrosstabColType = Value
        End Set
    End Property
    Public WriteOnly Property LabelColType() As System.Data.OleDb.OleDbType
        Set(ByVal Value As System.Data.OleDb.OleDbType)
            myLabelColType = Value
        End Set
    End Property
    Public WriteOnly Property ValueColType() As System.Data.OleDb.OleDbType
        Set(ByVal Value As System.Data.OleDb.OleDbType)
            myValueColType = Value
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

    Public Property CrosstabFormat() As String
        Get
            ' Each read returns ahUtility.TranslatedFormat applied to the stored text, not the
            ' stored text itself. As a result, copying CrosstabFormat from one instance to another
            ' stores the already translated result as the new raw value, and that value is
            ' translated again when the copy is read.
            Return ahUtility.TranslatedFormat(myCrosstabFormat)
        End Get
        Set(ByVal Value As String)
            myCrosstabFormat = Value
        End Set
    End Property

    Public Property LabelFormat() As String
        Get
            ' This getter applies the same read-time translation as CrosstabFormat.
            Return ahUtility.TranslatedFormat(myLabelFormat)
        End Get
        Set(ByVal Value As String)
            myLabelFormat = Value
        End Set
    End Property

    Public Property ValueFormat() As String
        Get
            ' The value format is translated on read as well, unlike ChartMetadata.ValueFormat,
            ' which is returned unchanged.
            Return ahUtility.TranslatedFormat(myValueFormat)
        End Get
        Set(ByVal Value As String)
            myValueFormat = Value
        End Set
    End Property

End Class
