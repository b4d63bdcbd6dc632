Imports System.Globalization


''' <summary>
''' class containing the specifics of a given named PDF paper type
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
'''     20051027: created
''' </history>
<Serializable()> _
Public Class PaperType

#Region "PrivateVariables"
    ''' <summary>
    ''' Name of the type of paper
    ''' </summary>
    Private myName As String
    ''' <summary>
    ''' value of the paper type as it will apear in the override attribute of the PDF component
    ''' </summary>
    Private myValue As String
    ''' <summary>
    ''' width in inches of the paper
    ''' </summary>
    Private myWidth As Single

    ''' <summary>
    ''' height in inches of the paper
    ''' </summary>
    Private myHeight As Single

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Value is matched case-insensitively using the invariant culture, so "A4" and "a4" give the
    ''' same size. Value itself is kept as passed. A Nothing Value throws on ToLower.
    ''' </summary>
    Public Sub New(ByVal Value As String, Optional ByVal Name As String = "")

        'Setup the return values
        myName = Name
        myValue = Value

        'Set up the width and height
        'Doing a bunch of static strings here because this is *only* a reporting aware class
        Select Case myValue.ToLower(CultureInfo.InvariantCulture)
            Case "letter"
                myWidth = 8.5
                myHeight = 11.0
            Case "legal"
                myWidth = 8.5
                myHeight = 14.0
            Case "executive"
                myWidth = 7.25
                myHeight = 10.5
            Case "a4"
                myWidth = 8.27
                myHeight = 11.69
            Case "a5"
                myWidth = 5.83
                myHeight = 8.27
            ' An unknown paper name gives 0 by 0. The derived content and landscape sizes then
            ' come out negative.
            Case Else
                myWidth = 0
                myHeight = 0
        End Select

    End Sub
#End Region

#Region "PublicProperties"
    ''' <summary>
    ''' Name of the type of paper
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return myName
        End Get
    End Property

    ''' <summary>
    ''' value of the paper type as it will apear in the override attribute of the PDF component
    ''' </summary>
    Public ReadOnly Property Value() As String
        Get
            Return myValue
        End Get
    End Property
    ''' <summary>
    ''' width in inches of the paper
    ''' </summary>
    Public ReadOnly Property Width() As Single
        Get
            Return myWidth
        End Get
    End Property

    ''' <summary>
    ''' height in inches of the paper
    ''' </summary>
    Public ReadOnly Property Height() As Single
        Get
            Return myHeight
        End Get
    End Property

    ''' <summary>
    ''' Size of printable area as it would appear for a typical report area
    ''' </summary>
    ''' <value></value>
    ''' <returns>returns the printable width</returns>
    ''' <remarks>this accounts for 0.5" all around margins</remarks>
    ''' <history>
    '''     20051111: Created
    ''' </history>
    Public ReadOnly Property ContentWidth() As Single
        Get
            ' This subtracts 0.5" on each side. For letter: 8.5 - 1.0 = 7.5.
            Return myWidth - 1.0
        End Get
    End Property

    ''' <summary>
    ''' For letter: 11 - 1.5 = 9.5.
    ''' </summary>
    Public ReadOnly Property ContentHeight() As Single
        Get
            'this accounts for 0.5 margins as well as 0.5" for a cover page
            Return myHeight - 1.5
        End Get
    End Property

    ''' <summary>
    ''' Width and height swap for landscape. Letter landscape is 11 - 1.0 = 10 wide and 8.5 - 1.5 =
    ''' 7 high.
    ''' </summary>
    Public ReadOnly Property LandscapeWidth() As Single
        Get
            'reverse of content height adjust
            Return myHeight - 1.0
        End Get
    End Property

    Public ReadOnly Property LandscapeHeight() As Single
        Get
            'reverse of content width
            Return myWidth - 1.5
        End Get
    End Property

#End Region

End Class
