' Serializable description of how one report column is displayed, exposed through
' IDisplayableColumn: identity, labels, styling, width, scale, data type, sorting, format,
' visibility, summary text and link settings. Each property reads and writes its own private
' field, and only Width, Scale and Summary do more than a plain store. The constructor creates the
' two list fields, so a new instance has non-Nothing LinkParams and Appearance until a caller
' assigns something else.
Imports System.Security.Cryptography
Imports System.IO
Imports System.Data.OleDb

''' <summary>
''' Class that stores information about a display column; an interface for Garlanix Analyzer and Report Server
''' </summary>
''' <remarks></remarks>
''' <history>
'''     8/24/2007   Rename, Refactor and extract interface to be used in report server and analyzer.      
'''     10/16/2013  Copy referenced from ahAnalyzer project to braviren layer.
''' </history>
<Serializable()> _
Public Class DisplayColumn
    Implements IDisplayableColumn


#Region " Initializations "

    ''' <summary>
    ''' Both lists start empty so callers can Add to LinkParams or Appearance straight away. Because
    ''' the getters return the field itself, changes made through the returned list change this
    ''' column.
    ''' </summary>
    Public Sub New()
        myLinkParams = New ArrayList()
        myAppearance = New ArrayList()
    End Sub

#End Region

#Region " Public Functions "
    Public Property Key() As Integer Implements IDisplayableColumn.Key
        Get
            Return myKey
        End Get
        Set(ByVal Value As Integer)
            myKey = Value
        End Set
    End Property

    Public Property ColumnAlias() As String Implements IDisplayableColumn.ColumnAlias
        Get
            Return myColumnAlias
        End Get
        Set(ByVal Value As String)
            myColumnAlias = Value
        End Set
    End Property

    Public Property Name() As String Implements IDisplayableColumn.Name
        Get
            Return myName
        End Get
        Set(ByVal Value As String)
            myName = Value
        End Set
    End Property

    Public Property Label() As String Implements IDisplayableColumn.Label
        Get
            Return myLabel
        End Get
        Set(ByVal Value As String)
            myLabel = Value
        End Set
    End Property

    Public Property Header() As String Implements IDisplayableColumn.Header
        Get
            Return myHeader
        End Get
        Set(ByVal Value As String)
            myHeader = Value
        End Set
    End Property

    ''' <summary>
    ''' CssClass is backed by myAlignment, and no other member reads or writes that field.
    ''' </summary>
    Public Property CssClass() As String Implements IDisplayableColumn.CssClass
        Get
            Return myAlignment
        End Get
        Set(ByVal Value As String)
            myAlignment = Value
        End Set
    End Property

    Public Property Width() As Integer Implements IDisplayableColumn.Width
        Get
            Return myWidth
        End Get
        Set(ByVal Value As Integer)
            ' Values below -1 are stored as -1, which is also the field's initial value. For
            ' example, setting -5 stores -1, setting -1 stores -1, and setting 0 or 120 is stored
            ' unchanged.
            If Value < -1 Then
                myWidth = -1
            Else
                myWidth = Value
            End If
        End Set
    End Property

    Public Property Scale() As String Implements IDisplayableColumn.Scale
        Get
            ' An unset or Nothing scale reads back as an empty string, so callers can use the
            ' result without a null check. The setter still accepts Nothing.
            If myScale Is Nothing Then
                Return ""
            End If
            Return myScale
        End Get
        Set(ByVal Value As String)
            myScale = Value
        End Set
    End Property

    Public Property DataType() As OleDbType Implements IDisplayableColumn.DataType
        Get
            Return myDataType
        End Get
        Set(ByVal Value As OleDbType)
            myDataType = Value
        End Set
    End Property

    ''' <summary>
    ''' The sort type and HasInteractiveSort are separate fields. Setting one never changes the
    ''' other, so a caller must set both to keep them consistent.
    ''' </summary>
    Public Property InteractiveSortType() As IDisplayableColumn.SortType Implements IDisplayableColumn.InteractiveSortType
        Get
            Return mySortType
        End Get
        Set(ByVal Value As IDisplayableColumn.SortType)
            mySortType = Value
        End Set
    End Property

    Public Property DisplayFormat() As String Implements IDisplayableColumn.DisplayFormat
        Get
            Return myFormat
        End Get
        Set(ByVal Value As String)
            myFormat = Value
        End Set
    End Property

    Public Property HasInteractiveSort() As Boolean Implements IDisplayableColumn.HasInteractiveSort
        Get
            Return myHasSort
        End Get
        Set(ByVal Value As Boolean)
            myHasSort = Value
        End Set
    End Property

    Public Property IsHidden() As Boolean Implements IDisplayableColumn.IsHidden
        Get
            Return myIsHidden
        End Get
        Set(ByVal Value As Boolean)
            myIsHidden = Value
        End Set
    End Property

    Public Property Summary() As String Implements IDisplayableColumn.Summary
        Get
            ' This getter follows the same rule as Scale: an unset or Nothing summary comes back
            ' as an empty string.
            If mySummary Is Nothing Then
                Return ""
            End If
            Return mySummary
        End Get
        Set(ByVal Value As String)
            mySummary = Value
        End Set
    End Property

    ''' <summary>
    ''' the reportID to be linked to - this points to a report file stored in the report repository
    ''' </summary>
    Public Property LinkRptID() As Integer Implements IDisplayableColumn.LinkRptID
        Get
            Return myLinkRptID
        End Get
        Set(ByVal rType As Integer)
            myLinkRptID = rType
        End Set
    End Property

    ''' <summary>
    ''' the URL to be linked to - this can either be a relative file path or a full URL to any web source
    ''' </summary>
    Public Property LinkURL() As String Implements IDisplayableColumn.LinkURL
        Get
            Return myLinkURL
        End Get
        Set(ByVal rType As String)
            myLinkURL = rType
        End Set
    End Property

    ''' <summary>
    ''' IsLinked is stored independently. Setting LinkURL or LinkRptID does not turn it on, and
    ''' clearing them does not turn it off.
    ''' </summary>
    Public Property IsLinked() As Boolean Implements IDisplayableColumn.IsLinked
        Get
            Return myIsLinked
        End Get
        Set(ByVal rType As Boolean)
            myIsLinked = rType
        End Set
    End Property

    Public Property LinkFrame() As String Implements IDisplayableColumn.LinkFrame
        Get
            Return myLinkFrame
        End Get
        Set(ByVal rType As String)
            myLinkFrame = rType
        End Set
    End Property

    ''' <summary>
    ''' The setter stores whatever reference it is given, including Nothing. Unlike Scale and
    ''' Summary, Nothing is returned as it is, so a caller that assigns Nothing loses the empty list
    ''' the constructor made.
    ''' </summary>
    Public Property LinkParams() As ArrayList Implements IDisplayableColumn.LinkParams
        Get
            Return myLinkParams
        End Get
        Set(ByVal Value As ArrayList)
            myLinkParams = Value
        End Set
    End Property

    ''' <summary>
    ''' The same rule applies as for LinkParams: the list is shared by reference and a Nothing
    ''' assignment is kept.
    ''' </summary>
    Public Property Appearance() As ArrayList Implements IDisplayableColumn.Appearance
        Get
            Return myAppearance
        End Get
        Set(ByVal Value As ArrayList)
            myAppearance = Value
        End Set
    End Property

#End Region

#Region " Global Variables "

    Private myKey As Integer
    Private myColumnAlias As String
    Private myName As String
    Private myLabel As String
    Private myHeader As String

    Private myAlignment As String
    ''' <summary>
    ''' Width starts at -1, the same floor that the Width setter clamps to.
    ''' </summary>
    Private myWidth As Integer = -1

    ''' <summary>
    ''' myScale and mySummary stay Nothing until set, but their getters turn Nothing into an empty
    ''' string. Other string fields such as myLabel and myLinkURL are returned raw, and may be
    ''' Nothing.
    ''' </summary>
    Private myScale As String
    ''' <summary>
    ''' OleDbType and the sort enum default to their zero members until assigned.
    ''' </summary>
    Private myDataType As OleDbType
    Private mySortType As IDisplayableColumn.SortType

    Private myFormat As String

    Private myHasSort As Boolean = False

    Private myIsHidden As Boolean = False

    ''' <summary>
    ''' Contains column summary if function is applied to column
    ''' </summary>
    Private mySummary As String

    ''' <summary>
    ''' The link report ID defaults to 0 when no value has been assigned.
    ''' </summary>
    Private myLinkRptID As Integer
    Private myLinkURL As String
    Private myIsLinked As Boolean = False
    Private myLinkFrame As String
    Private myLinkParams As ArrayList
    Private myAppearance As ArrayList

#End Region

End Class
