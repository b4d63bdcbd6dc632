Imports ahTaskScheduler
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography
''' <summary>
''' Class that provides functionality working with a managed report
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
'''  2006.09.06 - Created 
''' </history>
<Serializable()> _
Public Class ManagedReport


#Region " ----- Global Variables -----"

    ''' <summary>
    ''' Supplies the metadata connection that Load reads from.
    ''' </summary>
    Private myDBContext As DatabaseContext

    ' -- These are set on load
    Private myID As Integer
    Private myOwnerUserID As Integer
    Private myFolderType As Integer
    Private myParentFolderID As Integer
    Private myName As String
    Private myPhysicalName As String
    Private myDescription As String
    Private myMobile As Integer

    'To create User Parameters
    Private mySessionParameters As ahSessionParameterCollection = New ahSessionParameterCollection
#End Region

    Private Shared SLASH As String = Path.DirectorySeparatorChar


    ''' <summary>
    ''' Creates a new instance of the ManagedReport object
    ''' </summary>
    ''' <param name="Context">The database context that used to configure the newed ManagedReport object</param>
    ''' <remarks>
    ''' A new ManagedReport object instance can be created with a specified DBContext
    ''' </remarks>
    ''' <history>
    '''  2006.09.06 - Created
    '''  7/30/13 New managed report object initialized with default values.
    ''' </history>
    Public Sub New(ByVal Context As DatabaseContext)
        ' myID is 0 until Load succeeds. Load rejects IDs below 1, so 0 means not loaded.
        myDBContext = Context
        'ID value should be set independently, outside of loaders ( Load, LoadReportInfo...)
        SetDefaultValues()
    End Sub

    Public ReadOnly Property ID As Integer
        Get
            Return myID
        End Get
    End Property

    Public ReadOnly Property UserID As Integer
        Get
            Return myOwnerUserID
        End Get
    End Property

    Public Property FolderType() As Integer
        Get
            Return myFolderType
        End Get
        Set(ByVal Value As Integer)
            ' Folder types 1 and 2 are both stored as 1, so setting 2 reads back as 1. Load writes
            ' myFolderType directly and keeps a stored 2.
            Select Case Value
                Case 1, 2 ''Analyzer
                    myFolderType = 1
                Case Else
                    myFolderType = Value
            End Select
        End Set
    End Property

    Public Property FolderID As Integer
        Get

            Return myParentFolderID
        End Get

        Set(ByVal Value As Integer)
            myParentFolderID = Value
        End Set
    End Property


    Public Property Name() As String
        Get
            Return myName
        End Get
        Set(ByVal Value As String)
            myName = Value
        End Set
    End Property

    Public Property PhysicalName As String
        Get
            Return myPhysicalName
        End Get
        Set(ByVal Value As String)
            myPhysicalName = Value
        End Set
    End Property

    Public Property Description As String
        Get
            Return myDescription
        End Get
        Set(ByVal Value As String)
            myDescription = Value
        End Set
    End Property

    Public ReadOnly Property SessionParameters() As ahSessionParameterCollection
        Get
            Return mySessionParameters
        End Get
    End Property

    Public Property IsMobileReport As Boolean
        Get
            ' Only a stored 1 reads as True. The setter stores only 0 or 1, but Load copies the
            ' raw column value.
            Return myMobile = 1
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                myMobile = 1
            Else
                myMobile = 0
            End If
        End Set
    End Property

    Private Sub SetDefaultValues()
        myID = 0
    End Sub

    ''' <summary>
    ''' Loads specific information about a managed report programmatically using the selected report ID
    ''' </summary>
    ''' <param name="ReportID">Initial ID of the report to be loaded. </param>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    '''  2006.09.06 - Created
    '''  7/30/13 Sets ID value.
    ''' </history>
    Public Sub Load(ByVal ReportID As Integer)

        If ReportID < 1 Then
            Throw New ArgumentOutOfRangeException("ReportID", ReportID, "ReportID must be greater than zero.")
        End If

        'Get the database information
        Dim DBInfo As New ahMetadata(myDBContext.MetadataConnection)
        ' Rows(0) throws if GetReportInfo returns no rows for this ID.
        Dim dr As DataRow = DBInfo.GetReportInfo(ReportID).Rows(0)

        ' -- Set the variables from the row
        ' A null in UserID, ParentFolderID, FolderType or Mobile makes the cast throw. Null text
        ' columns become empty strings through ToString.
        myOwnerUserID = CInt(dr("UserID"))
        myParentFolderID = CInt(dr("ParentFolderID"))
        myFolderType = CInt(dr("FolderType"))
        myName = dr("ReportName").ToString()
        myDescription = dr("Description").ToString()
        myPhysicalName = dr("PhysicalName").ToString()
        myMobile = CType(dr("Mobile"), Integer)

        'Determine if the report has any parameters and load them as well
        Dim xmlDef As Xml.XmlDocument
        Dim oSettings As ahSettings = NewSettings()
        Dim FD As String = oSettings.AltDefFolder
        Dim dm As New DefinitionManager(FD, oSettings.ExtDef)
        
        ' myMobile must be set before this point, because it chooses the folder the definition is
        ' read from.
        If IsMobileReport Then
            xmlDef = dm.GetXML(FileManager.MOBILE_REPORT_FOLDER, myPhysicalName)
        Else
            xmlDef = dm.GetXML(FileManager.REPORT_FOLDER, myPhysicalName)
        End If
        Dim i As Integer
        Dim sessionName, sessionValue As String

        'Search through the xml to find session parameters; read them in to one dictionary.
        Dim token As Tokenizer = New Tokenizer(xmlDef.OuterXml, 999999, False)
        With token
            For i = 0 To .Tokens.Length - 1
                ' A token counts as a session parameter when either its Type or its ID is
                ' "Session".
                If .Tokens(i).Type = "Session" OrElse .Tokens(i).ID = "Session" Then
                    sessionName = .Tokens(i).Name
                    sessionValue = ""
                    'while we *need* the values for this function in tokens, the dictionary would end up getting 
                    'rebuilt later... so instead we'll just use the names there and fill the values in later on
                    mySessionParameters.Add(sessionName, sessionValue)
                End If
            Next
        End With
        token = Nothing

        myID = ReportID

    End Sub

End Class
