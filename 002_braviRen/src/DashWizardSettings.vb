' Builds the list of dashboard content items that the current session's user may use. It reads the
' dashboard configuration through DashboardConfigManager and copies each permitted content row,
' with its wizard tabs, into AvailContentDetails objects. A row whose RightName is a
' comma-separated list of rights is kept if the session's "ahUserRights" list contains at least
' one of them. GetContentByContentID then searches the finished list.
Imports System.IO
Imports System.Collections
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI.Page
Imports System.Web.UI

<Serializable()> _
Public Class DashWizardSettings

 
    ''' <summary>
    ''' Holds AvailContentDetails objects in the order that Select with an empty sort returns the
    ''' rows; it is filled only by the constructor.
    ''' </summary>
    Public AvailableContents As New ArrayList
    Private Shared SLASH As String = System.IO.Path.DirectorySeparatorChar

    Sub New()
        Dim DashConfigManager As New DashboardConfigManager
        Dim DashConfig As DashboardConfig = DashConfigManager.GetDashboardConfiguration()

        ' HasError is set when no session list can be read, either because it is missing or
        ' because the access throws. In that case every content row with a RightName is dropped,
        ' and only unrestricted rows are kept.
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


        For Each ConfigContent As DashboardConfig.AvailableContentRow In DashConfig.AvailableContent.Select("", "")
            Dim IncludeContent As Boolean = True
            If ConfigContent.RightName <> String.Empty Then
                IncludeContent = False
                If HasError = False Then
                    ' The split does not trim, so "Edit, View" yields " View", which must match a
                    ' right exactly. With RightName "Edit,View" and rights holding "View", the
                    ' loop ORs false, then true, and the row is included.
                    Dim RightNames() As String = ConfigContent.RightName.Split(",")
                    For Each RightName As String In RightNames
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

            For Each ConfigTab As DashboardConfig.WizardTabRow In ConfigContent.GetWizardTabRows()
                Dim wizTab As New WizardTabSettings
                wizTab.TabId = ConfigTab.TabId
                wizTab.TabIndex = ConfigTab.TabOrder
                With wizTab
                    Dim controlDef As DashboardConfig.ControlDefinitionRow = DashConfig.ControlDefinition.FindByControlDefId(ConfigTab.ControlDefId)
                    .TabName = controlDef.FriendlyName
                    .SourceFile = controlDef.SourceFile
                    .ControlDefId = controlDef.ControlDefId
                    ' The panel ID is derived from the control definition, so ControlDefId 7 gives
                    ' "CtrlPnl7".
                    .CtrlID = "CtrlPnl" & controlDef.ControlDefId
                End With
                _details.WizardTabs.Add(wizTab)
            Next

            Me.AvailableContents.Add(_details)

        Next
    End Sub


    ''' <summary>
    ''' The loop never exits early, so if ContentIDs repeat, the last match wins; it returns Nothing
    ''' when no item matches.
    ''' </summary>
    Public Function GetContentByContentID(ByVal ContentID As Integer) As AvailContentDetails
        Dim retVal As AvailContentDetails = Nothing
        For Each _content As AvailContentDetails In AvailableContents
            If _content.ContentID = ContentID Then
                retVal = _content
            End If
        Next
        Return retVal
    End Function


End Class
