' Turns the report configuration into per-user settings objects. The WizardSettings constructor
' loads ReportConfig through ReportConfigManager and reads the session's "ahUserRights" list. It
' then walks content rows, wizard tabs, chart type groups and chart types, applying the same
' any-listed-right rule at each of the three filtered levels. Kept rows become AvailContentDetails
' objects holding WizardTabSettings and ChartTypeGroupSettings, and each group holds
' ChartTypeSettings. Every class is marked Serializable, so the whole object graph, including its
' ArrayLists, can be serialized together.
Imports System.Collections
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI.Page
Imports System.Web.UI
<Serializable()> _
Public Class WizardSettings

    ''' <summary>
    ''' Filled only by the constructor, in DisplayOrder order, with AvailContentDetails for the
    ''' contents the user may see.
    ''' </summary>
    Public AvailableContents As New ArrayList

    Sub New()
        Dim ReportConfigManager As New ReportConfigManager
        Dim ReportConfig As ReportConfig = ReportConfigManager.GetReportConfiguration()

        ' If the rights list is missing or cannot be read, every content row, group or chart type
        ' that names a right is excluded, while unrestricted items are still listed.
        Dim HasError As Boolean = False
        Dim UserRights As ArrayList = Nothing
        Try
            UserRights = Current.Session("ahUserRights")
            If IsNothing(UserRights) Then
                HasError = True
            End If
        Catch ex As Exception
            HasError = True
        End Try

        ' Unlike the dashboard list, contents are sorted ascending by DisplayOrder, which fixes
        ' the order of AvailableContents.
        For Each ConfigContent As ReportConfig.AvailableContentRow In ReportConfig.AvailableContent.Select("", "DisplayOrder ASC")
            Dim IncludeContent As Boolean = True
            If ConfigContent.RightName <> String.Empty Then
                IncludeContent = False
                If HasError = False Then
                    Dim RightNames() As String = ConfigContent.RightName.Split(",")
                    For Each RightName As String In RightNames
                        ' Any single match keeps the row. For RightName "Reports,Admin" and rights
                        ' holding only "Admin", the result goes false, then true. Names are
                        ' compared exactly, without trimming spaces after commas.
                        IncludeContent = IncludeContent Or UserRights.Contains(RightName)
                    Next
                End If
            End If
            If IncludeContent = False Then
                Continue For
            End If

            Dim _details As New AvailContentDetails
            _details.ContentID = ConfigContent.ContentID
            _details.ContentName = ConfigContent.ContentName
            _details.DataBound = ConfigContent.DataBound
            _details.SingleInstance = ConfigContent.SingleInstance
            _details.Position = ConfigContent.Position
            _details.DefaultStepIndex = ConfigContent.DefaultStepIndex
            ' Required and Mobile are copied only here; the dashboard list leaves them at False.
            _details.Required = ConfigContent.Required
            _details.Mobile = ConfigContent.Mobile

            For Each ConfigTab As ReportConfig.WizardTabRow In ConfigContent.GetWizardTabRows()
                Dim wizTab As New WizardTabSettings
                wizTab.TabId = ConfigTab.TabId
                wizTab.TabIndex = ConfigTab.TabOrder
                With wizTab
                    Dim controlDef As ReportConfig.ControlDefinitionRow = ReportConfig.ControlDefinition.FindByControlDefId(ConfigTab.ControlDefId)
                    .TabName = controlDef.FriendlyName
                    .SourceFile = controlDef.SourceFile
                    .ControlDefId = controlDef.ControlDefId
                    ' The control panel ID is "CtrlPnl" followed by the definition ID, for example
                    ' "CtrlPnl12".
                    .CtrlID = "CtrlPnl" & controlDef.ControlDefId
                End With
                _details.WizardTabs.Add(wizTab)
            Next
            ' A chart type group is filtered by its own RightName, independently of its content
            ' row. A group that passes is added even if none of its chart types pass, leaving
            ' ChartTypes empty.
            For Each ConfigChartTypeGroup As ReportConfig.ChartTypeGroupRow In ConfigContent.GetChartTypeGroupRows()
                Dim IncludeChartTypeGroup As Boolean = True
                If ConfigChartTypeGroup.RightName <> String.Empty Then
                    IncludeChartTypeGroup = False
                    If HasError = False Then
                        Dim RightNames() As String = ConfigChartTypeGroup.RightName.Split(",")
                        For Each RightName As String In RightNames
                            IncludeChartTypeGroup = IncludeChartTypeGroup Or UserRights.Contains(RightName)
                        Next
                    End If
                End If
                If IncludeChartTypeGroup = False Then
                    Continue For
                End If

                Dim _ChartTypeGroupSettings As New ChartTypeGroupSettings
                _ChartTypeGroupSettings.GroupID = ConfigChartTypeGroup.GroupID
                _ChartTypeGroupSettings.GroupName = ConfigChartTypeGroup.GroupName
                _ChartTypeGroupSettings.ContentName = ConfigChartTypeGroup.ContentName
                _ChartTypeGroupSettings.Mobile = ConfigChartTypeGroup.Mobile
                ' Each chart type is checked against its own RightName, so a visible group can
                ' still hide some of its types.
                For Each ConfigChartType As ReportConfig.ChartTypeRow In ConfigChartTypeGroup.GetChartTypeRows
                    Dim IncludeChartType As Boolean = True
                    If ConfigChartType.RightName <> String.Empty Then
                        IncludeChartType = False
                        If HasError = False Then
                            Dim RightNames() As String = ConfigChartType.RightName.Split(",")
                            For Each RightName As String In RightNames
                                IncludeChartType = IncludeChartType Or UserRights.Contains(RightName)
                            Next
                        End If
                    End If
                    If IncludeChartType = False Then
                        Continue For
                    End If

                    Dim _ChartTypeSettings As New ChartTypeSettings
                    ' The configured ChartTypeID is stored in the field spelled CharTypeID, which
                    ' GetChartTypeByChartTypeID compares against.
                    _ChartTypeSettings.CharTypeID = ConfigChartType.ChartTypeID
                    _ChartTypeSettings.ChartTypeName = ConfigChartType.ChartTypeName
                    _ChartTypeGroupSettings.ChartTypes.Add(_ChartTypeSettings)
                Next
                _details.ChartTypeGroups.Add(_ChartTypeGroupSettings)
            Next
            Me.AvailableContents.Add(_details)

        Next
    End Sub


    ''' <summary>
    ''' Returns the first content whose ContentID matches, stopping at that point, or Nothing if
    ''' none matches.
    ''' </summary>
    Public Function GetContentByContentID(ByVal ContentID As Integer) As AvailContentDetails
        Dim retVal As AvailContentDetails = Nothing
        For Each _content As AvailContentDetails In AvailableContents
            If _content.ContentID = ContentID Then
                retVal = _content
                Exit For
            End If
        Next
        Return retVal
    End Function


End Class

''' <summary>
''' Describes one placed report item: its content, title, position index, the tabs it uses and the
''' tab currently shown.
''' </summary>
<Serializable()> _
Public Class ReportContentSettings
    Public ItemID As Integer
    Public ContentTitle As String
    Public ContentID As Integer
    Public ItemIndex As Integer

    Public WizardTabs As New ArrayList
    Public ActiveWizardTab As New WizardTabSettings


End Class

''' <summary>
''' Describes one wizard tab built from a WizardTab row and its control definition. Implementing
''' IComparable lets an ArrayList of these be sorted with Sort.
''' </summary>
<Serializable()> _
Public Class WizardTabSettings
    Implements IComparable

    Public TabIndex As Integer
    Public TabId As Integer
    Public TabName As String
    Public TabOrder As Integer
    Public SourceFile As String
    Public CtrlID As String
    Public ControlDefId As Integer


#Region "Implement IComparable"
    ''' <summary>
    ''' Orders by TabOrder, so TabOrder 2 against 5 gives -1, and equal values give 0. A Nothing
    ''' argument returns 1, which places Nothing first. Any argument that is not a WizardTabSettings
    ''' makes DirectCast throw InvalidCastException.
    ''' </summary>
    Protected Overridable Function CompareTo(ByVal value As [Object]) As Integer Implements IComparable.CompareTo
        If value Is Nothing Then
            Return 1
        End If

        Dim compareTabOrder As Integer = DirectCast(value, WizardTabSettings).TabOrder

        If Me.TabOrder = compareTabOrder Then
            Return 0
        End If
        If Me.TabOrder < compareTabOrder Then
            Return -1
        End If
        If Me.TabOrder > compareTabOrder Then
            Return 1
        End If
        Return 0
    End Function 'CompareTo
#End Region

End Class
''' <summary>
''' ChartTypes holds only the ChartTypeSettings whose rights check passed in WizardSettings.
''' </summary>
<Serializable()> _
Public Class ChartTypeGroupSettings
    Public GroupID As Integer
    Public GroupName As String
    Public ContentName As String
    Public Mobile As Boolean
    Public ChartTypes As New ArrayList
End Class
<Serializable()> _
Public Class ChartTypeSettings
    Public CharTypeID As Integer
    Public ChartTypeName As String
End Class

''' <summary>
''' Describes one content item offered to the user. WizardTabs holds WizardTabSettings, and
''' ChartTypeGroups holds ChartTypeGroupSettings. Position and DefaultStepIndex are Byte, so they
''' hold only 0 to 255.
''' </summary>
<Serializable()> _
Public Class AvailContentDetails
    Private myContentID As Integer
    Private myContentName As String
    Private myDataBound As Boolean
    Private mySingleInstance As Boolean
    Private myPosition As Byte
    Private myDefaultStepIndex As Byte
    Private myRequired As Boolean
    Private myMobile As Boolean

    Public WizardTabs As New ArrayList
    Public ChartTypeGroups As New ArrayList

    Public Property ContentID() As Integer
        Get
            Return myContentID
        End Get
        Set(ByVal value As Integer)
            myContentID = value
        End Set
    End Property

    Public Property ContentName() As String
        Get
            Return myContentName
        End Get
        Set(ByVal value As String)
            myContentName = value
        End Set
    End Property

    Public Property DataBound() As Boolean
        Get
            Return myDataBound
        End Get
        Set(ByVal value As Boolean)
            myDataBound = value
        End Set
    End Property

    Public Property SingleInstance() As Boolean
        Get
            Return mySingleInstance
        End Get
        Set(ByVal value As Boolean)
            mySingleInstance = value
        End Set
    End Property

    Public Property Position() As Byte
        Get
            Return myPosition
        End Get
        Set(ByVal value As Byte)
            myPosition = value
        End Set
    End Property

    Public Property DefaultStepIndex() As Byte
        Get
            Return myDefaultStepIndex
        End Get
        Set(ByVal value As Byte)
            myDefaultStepIndex = value
        End Set
    End Property

    Public Property Required() As Boolean
        Get
            Return myRequired
        End Get
        Set(ByVal value As Boolean)
            myRequired = value
        End Set
    End Property

    Public Property Mobile() As Boolean
        Get
            Return myMobile
        End Get
        Set(ByVal value As Boolean)
            myMobile = value
        End Set
    End Property

    ''' <summary>
    ''' Searches every group in list order and returns the first chart type with a matching ID, or
    ''' Nothing. The inner Exit For leaves only the inner loop, so the check below is what stops the
    ''' outer loop once a match is found.
    ''' </summary>
    Public Function GetChartTypeByChartTypeID(ByVal ChartTypeID As Integer) As ChartTypeSettings
        Dim retVal As ChartTypeSettings = Nothing
        For Each ctgroup As ChartTypeGroupSettings In Me.ChartTypeGroups
            For Each ct As ChartTypeSettings In ctgroup.ChartTypes
                If ct.CharTypeID = ChartTypeID Then
                    retVal = ct
                    Exit For
                End If
            Next
            If Not IsNothing(retVal) Then
                Exit For
            End If
        Next
        Return retVal
    End Function
End Class
