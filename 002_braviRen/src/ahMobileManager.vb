' Holds a dashboard layout: columns keep ordered panels, and each panel owns one content item that
' points at a report, standard report, folder or URL. ahPanel.Load reads a Panel element and
' passes its PanelContent child to ahPanelContent.Load, which looks up a display name through
' ahMetadata. ToXML writes the same attributes back for storage, while BaseXML and DefinePanel
' emit separate layout and definition elements. Each builder makes its element in a fresh
' XmlDocument and imports child elements into it. The file also holds Windows impersonation,
' session-scoped action logging (ValidateLogConnection must fill the session keys that InsertLog
' reads) and an XML error log.
Imports rdServer
Imports System.IO
Imports System.Web
Imports System.Data
Imports System.Xml

<System.Serializable()> _
Public Class ahDashboardHeader

End Class

''' <summary>
''' Ordered list of the panels in one dashboard column; the move methods shift a single panel by one
''' place.
''' </summary>
<System.Serializable()> _
Public Class ahDashboardColumn
    Private myPanels As New ArrayList

    ''' <summary>
    ''' Returns the live list itself, so a caller that adds to or reorders it changes this column
    ''' directly.
    ''' </summary>
    Friend ReadOnly Property Panels() As ArrayList
        Get
            Return myPanels
        End Get
    End Property


    Friend Sub AddPanel(ByRef pnl As ahPanel)
        myPanels.Add(pnl)
    End Sub
    ''' <summary>
    ''' Returns the highest PanelID in the column, or 0 when the column is empty or every ID is zero
    ''' or negative; for IDs 3, 7 and 5 it returns 7.
    ''' </summary>
    Friend Function MaxPanelID() As Integer

        Dim maxId As Integer = 0
        For Each pnl As ahPanel In myPanels
            If pnl.PanelID > maxId Then
                maxId = pnl.PanelID
            End If
        Next

        Return maxId

    End Function

    ''' <summary>
    ''' Linear search that returns the first panel with a matching ID, or Nothing when none matches.
    ''' </summary>
    Public Function GetPanel(ByVal ID As Integer) As ahPanel
        For Each pnl As ahPanel In myPanels
            If pnl.PanelID = ID Then
                Return pnl
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' ArrayList.Remove drops only the first matching entry and does nothing when the panel is not
    ''' in the column.
    ''' </summary>
    Public Sub RemovePanel(ByVal ahp As ahPanel)
        myPanels.Remove(ahp)
    End Sub

    ''' <summary>
    ''' Swaps the panel with the one before it; for [A, B, C], moving C takes it out of index 2 and
    ''' reinserts it at 1, giving [A, C, B].
    ''' </summary>
    Public Sub MovePanelUp(ByVal ahp As ahPanel)
        Dim iIndex As Integer = myPanels.IndexOf(ahp)
        ' IndexOf gives -1 for a panel not in the list and 0 for the first panel; both leave the
        ' order unchanged.
        If iIndex > 0 And iIndex < myPanels.Count Then
            Dim pnl As ahPanel = myPanels(iIndex)
            myPanels.RemoveAt(iIndex)
            myPanels.Insert(iIndex - 1, pnl)
        End If

    End Sub

    ''' <summary>
    ''' Swaps the panel with the one after it; for [A, B, C], moving A gives [B, A, C], and moving C
    ''' does nothing.
    ''' </summary>
    Public Sub MovePanelDown(ByVal ahp As ahPanel)
        Dim iIndex As Integer = myPanels.IndexOf(ahp)
        ' The upper bound of Count - 1 stops the last panel from moving, because it has no
        ' following slot.
        If iIndex >= 0 And iIndex < myPanels.Count - 1 Then
            Dim pnl As ahPanel = myPanels(iIndex)
            myPanels.RemoveAt(iIndex)
            myPanels.Insert(iIndex + 1, pnl)
        End If

    End Sub

End Class


''' <summary>
''' One dashboard panel: caption, description, starting column and visibility, optional minimum
''' size, and an owned content item.
''' </summary>
<System.Serializable()> _
Public Class ahPanel
    Private myID As Integer
    Private myCaption As String
    Private myDescription As String
    ''' <summary>
    ''' Columns count from 1 here; BaseXML turns this into a zero-based value.
    ''' </summary>
    Private myInitialColumn As Integer = 1
    Private myInitialDisplay As Boolean = True

    ''' <summary>
    ''' Each panel creates its own content object, and Load fills it in place rather than replacing
    ''' it.
    ''' </summary>
    Private myPanelContent As New ahPanelContent

    Public Property PanelID() As Integer
        Get
            Return myID
        End Get
        Set(value As Integer)
            myID = Value
        End Set
    End Property

    Public Property Caption() As String
        Get
            Return myCaption
        End Get
        Set(value As String)
            myCaption = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return myDescription
        End Get
        Set(value As String)
            myDescription = Value
        End Set
    End Property

    Public Property InitialColumn() As Integer
        Get
            Return myInitialColumn
        End Get
        Set(value As Integer)
            myInitialColumn = Value
        End Set
    End Property

    Public Property InitialDisplay() As Boolean
        Get
            Return myInitialDisplay
        End Get
        Set(value As Boolean)
            myInitialDisplay = value
        End Set
    End Property

    Public ReadOnly Property PanelContent() As ahPanelContent
        Get
            Return myPanelContent

        End Get

    End Property

    ''' <summary>
    ''' These Used* properties forward the content item's Friend fields, which start as empty
    ''' strings.
    ''' </summary>
    Friend ReadOnly Property UsedDatabases() As String

        Get
            Return myPanelContent.UsedDatabases
        End Get

    End Property

    Friend ReadOnly Property UsedObjects() As String

        Get
            Return myPanelContent.UsedObjects
        End Get

    End Property

    Friend ReadOnly Property UsedColumns() As String

        Get
            Return myPanelContent.UsedColumns
        End Get

    End Property

    Friend ReadOnly Property UsedRelationships() As String

        Get
            Return myPanelContent.UsedRelationships
        End Get

    End Property

    Friend ReadOnly Property UsedCascadingFilters() As String

        Get
            Return myPanelContent.UsedCascadingFilters
        End Get

    End Property

    Friend ReadOnly Property UsedClasses() As String

        Get
            Return myPanelContent.UsedClasses
        End Get

    End Property

    Friend ReadOnly Property UsedFormats() As String

        Get
            Return myPanelContent.UsedFormats
        End Get

    End Property

    ''' <summary>
    ''' A value of 0 means no minimum; ToXML and DefinePanel write the attribute only when it is
    ''' positive.
    ''' </summary>
    Private _minHeight As Decimal
    Public Property MinHeight() As Decimal
        Get
            Return _minHeight
        End Get
        Set(ByVal value As Decimal)
            _minHeight = value
        End Set
    End Property

    Private _minWidth As Decimal
    Public Property MinWidth() As Decimal
        Get
            Return _minWidth
        End Get
        Set(ByVal value As Decimal)
            _minWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Does nothing when nod is Nothing; otherwise ID, Caption, Description, InitialColumn and
    ''' InitialDisplay must all be present, because reading Value on a missing attribute throws.
    ''' </summary>
    Friend Sub Load(ByRef nod As XmlNode, ByRef DBInfo As ahMetadata)
        If Not IsNothing(nod) Then
            myID = CInt(nod.Attributes("ID").Value)
            myCaption = nod.Attributes("Caption").Value
            myDescription = nod.Attributes("Description").Value
            myInitialColumn = CInt(nod.Attributes("InitialColumn").Value)
            myInitialDisplay = CBool(nod.Attributes("InitialDisplay").Value)

            ' Resetting to 0 first means an element without MinHeight clears a value left from
            ' earlier use.
            _minHeight = 0
            If Not IsNothing(nod.Attributes("MinHeight")) Then
                _minHeight = CDec(nod.Attributes("MinHeight").Value)
            End If

            _minWidth = 0
            If Not IsNothing(nod.Attributes("MinWidth")) Then
                _minWidth = CDec(nod.Attributes("MinWidth").Value)
            End If

            ' The XPath starts with //, so it searches the whole document for a Panel with this
            ' ID; if two panels share an ID, the first in document order supplies the content. For
            ' ID 4 the query is //Panel [@ID='4']/PanelContent.
            myPanelContent.Load(nod.SelectSingleNode("//Panel [@ID='" & myID & "']/PanelContent"), DBInfo)
        End If

    End Sub

    ''' <summary>
    ''' Builds the storage form that Load reads back, with the same attribute names and a nested
    ''' PanelContent child.
    ''' </summary>
    Friend Function ToXML() As XmlElement
        Dim xdoc As New XmlDocument
        Dim xelem As XmlElement = xdoc.CreateElement("Panel")

        xelem.SetAttribute("ID", myID.ToString)
        xelem.SetAttribute("Caption", myCaption)
        xelem.SetAttribute("Description", myDescription)
        xelem.SetAttribute("InitialColumn", myInitialColumn.ToString)
        xelem.SetAttribute("InitialDisplay", myInitialDisplay.ToString)

        If _minHeight > 0 Then
            xelem.SetAttribute("MinHeight", _minHeight.ToString)
        End If

        If _minWidth > 0 Then
            xelem.SetAttribute("MinWidth", _minWidth.ToString)
        End If

        ' The content element belongs to a different XmlDocument, so it must be imported before it
        ' can be appended here.
        xelem.AppendChild(xdoc.ImportNode(myPanelContent.ToXML, True))

        Return xelem

    End Function

    ''' <summary>
    ''' Builds the layout entry for a panel: ID becomes "pnl" plus the number, and the column
    ''' becomes zero-based.
    ''' </summary>
    Friend Function BaseXML() As XmlElement
        Dim xdoc As New XmlDocument
        Dim xelem As XmlElement = xdoc.CreateElement("Panel")

        xelem.SetAttribute("ID", "pnl" & myID)
        ' For example, InitialColumn 1 is written as DashboardColumn "0", and ID 12 is written as
        ' "pnl12".
        xelem.SetAttribute("DashboardColumn", (myInitialColumn - 1).ToString)
        ' Removed is written only for hidden panels, so visible panels carry no Removed attribute
        ' at all.
        If Not myInitialDisplay Then
            xelem.SetAttribute("Removed", "True")
        End If

        Return xelem

    End Function

    ''' <summary>
    ''' Builds the display definition; it uses the same "pnl" ID as BaseXML so the two elements
    ''' match up.
    ''' </summary>
    Friend Function DefinePanel() As XmlElement
        Dim xdoc As New XmlDocument
        Dim xelem As XmlElement = xdoc.CreateElement("Panel")

        xelem.SetAttribute("Caption", myCaption)
        xelem.SetAttribute("PanelDescription", myDescription)
        xelem.SetAttribute("ID", "pnl" & myID)

        If _minHeight > 0 Then
            xelem.SetAttribute("MinHeight", _minHeight.ToString)
        End If

        If _minWidth > 0 Then
            xelem.SetAttribute("MinWidth", _minWidth.ToString)
        End If

        ' Passes the panel number so the generated frame and target IDs share it.
        xelem.AppendChild(xdoc.ImportNode(myPanelContent.DefinePanelContent(myID), True))


        Return xelem
    End Function

End Class

''' <summary>
''' What a panel shows: the source kind, a target, the attached item ID, a height, and link
''' parameters.
''' </summary>
<System.Serializable()> _
Public Class ahPanelContent
    ''' <summary>
    ''' 300 applies only to new objects; Load sets it to 0 when the element has no Height attribute.
    ''' </summary>
    Private myHeight As Decimal = 300

    Public Enum ContentSourceType
        CST_Report
        CST_StandardReport
        CST_Folder
        CST_URL
    End Enum

    Private myContentSource As ContentSourceType = ContentSourceType.CST_Report
    Private myTarget As String = ""
    Private myDisplayName As String = ""
    ''' <summary>
    ''' Read as a folder ID, a standard report number or a report ID, depending on ContentSource,
    ''' when Load resolves the display name.
    ''' </summary>
    Private myAttachedID As Integer

    Friend UsedDatabases As String = String.Empty
    Friend UsedObjects As String = String.Empty
    Friend UsedColumns As String = String.Empty
    Friend UsedRelationships As String = String.Empty
    Friend UsedCascadingFilters As String = String.Empty
    Friend UsedClasses As String = String.Empty
    Friend UsedFormats As String = String.Empty

    ''' <summary>
    ''' Holds LinkParam items with Name and Value; Load appends to this list without clearing it
    ''' first.
    ''' </summary>
    Public LinkParams As ArrayList = New ArrayList

    Public Property Height() As Decimal
        Get
            Return myHeight
        End Get
        Set(value As Decimal)
            myHeight = Value
        End Set
    End Property

    Public Property Target() As String
        Get
            Return myTarget
        End Get
        Set(value As String)
            myTarget = Value
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return myDisplayName
        End Get
        Set(value As String)
            myDisplayName = Value
        End Set
    End Property

    Public Property ContentSource() As ContentSourceType
        Get
            Return myContentSource
        End Get
        Set(value As ContentSourceType)
            myContentSource = Value
        End Set
    End Property

    Public Property AttachedID() As Integer
        Get
            Return myAttachedID
        End Get
        Set(value As Integer)
            myAttachedID = Value
        End Set
    End Property

    ''' <summary>
    ''' Does nothing when nod is Nothing; ID, ContentSource and Target are required, while Height
    ''' and LinkParams are optional.
    ''' </summary>
    Friend Sub Load(ByRef nod As XmlNode, ByRef DBInfo As ahMetadata)
        If Not IsNothing(nod) Then
            myHeight = 0
            If Not IsNothing(nod.Attributes("Height")) Then
                myHeight = CDec(nod.Attributes("Height").Value)
            End If

            myAttachedID = CInt(nod.Attributes("ID").Value)
            ' Parsing ignores case, so "cst_url" also reads as CST_URL; an unknown name throws
            ' ArgumentException.
            myContentSource = [Enum].Parse(GetType(ContentSourceType), nod.Attributes("ContentSource").Value, True)
            myTarget = nod.Attributes("Target").Value

            ' The path is relative to the PanelContent node, so only its own LinkParams/LinkParam
            ' children are read.
            Dim nodList As XmlNodeList = nod.SelectNodes("LinkParams/LinkParam")
            For Each node As XmlNode In nodList
                Dim param As New LinkParam
                param.Name = node.Attributes("Name").Value.ToString
                param.Value = node.Attributes("Value").Value.ToString
                LinkParams.Add(param)
            Next

            ' The display name comes from the source kind: folder and report names come from
            ' metadata, a URL shows as itself, and standard reports use resource strings.
            Select Case myContentSource
                Case ContentSourceType.CST_Folder
                    myDisplayName = DBInfo.GetFolderName(myAttachedID.ToString)

                Case ContentSourceType.CST_StandardReport
                    ' Only attached IDs 1 and 2 have standard report names; any other number
                    ' leaves the display name unchanged.
                    Dim rm As New ahResourceManager("DorneDex")
                    Select Case myAttachedID
                        Case 1
                            myDisplayName = rm.GetResourceObject("stdRptFrequent")
                        Case 2
                            myDisplayName = rm.GetResourceObject("stdRptRecent")
                    End Select

                Case ContentSourceType.CST_URL
                    myDisplayName = myTarget

                ' Covers CST_Report, the default source kind.
                Case Else
                    myDisplayName = DBInfo.GetReportName(myAttachedID.ToString)
                    Return
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Writes the attributes Load expects, so content saved here reads back with the same values.
    ''' </summary>
    Public Function ToXML() As XmlElement
        Dim xdoc As New XmlDocument
        Dim xelem As XmlElement = xdoc.CreateElement("PanelContent")

        ' A height of 0 is left out, and Load then reads the missing attribute back as 0.
        If Me.Height > 0 Then
            xelem.SetAttribute("Height", Me.Height.ToString)
        End If
        xelem.SetAttribute("ID", myAttachedID.ToString)
        ' Writes the enum member name, such as "CST_Folder", which Enum.Parse in Load accepts.
        xelem.SetAttribute("ContentSource", [Enum].GetName(GetType(ContentSourceType), myContentSource))
        xelem.SetAttribute("Target", myTarget)

        If LinkParams.Count > 0 Then
            Dim paramsElement As XmlElement = xdoc.CreateElement("LinkParams")
            xelem.AppendChild(paramsElement)

            For Each param As LinkParam In Me.LinkParams
                Dim lp As XmlElement = xdoc.CreateElement("LinkParam")
                lp.SetAttribute("Name", param.Name)
                lp.SetAttribute("Value", param.Value)

                paramsElement.AppendChild(lp)
            Next

        End If

        ToXML = xelem
    End Function

    ''' <summary>
    ''' Builds the rendering element: PanelContent, then an IncludeFrame section at 100 percent
    ''' width, then a Target inside it.
    ''' </summary>
    Friend Function DefinePanelContent(ByVal ID As Integer) As XmlElement
        Dim xdoc As New XmlDocument
        Dim xelem As XmlElement = xdoc.CreateElement("PanelContent")

        If Me.Height > 0 Then
            xelem.SetAttribute("Height", Me.Height.ToString)
        End If

        Dim section As XmlElement = xelem.AppendChild(xdoc.CreateElement("IncludeFrame"))
        ' For panel 7 this gives section ID "sub7" and target ID "tgt7".
        section.SetAttribute("ID", "sub" & ID.ToString)
        section.SetAttribute("SubReportMode", "IncludeFrame")
        section.SetAttribute("Width", "100")
        section.SetAttribute("WidthScale", "%")
        Dim targetElement As XmlElement = section.AppendChild(xdoc.CreateElement("Target"))
        targetElement.SetAttribute("ID", "tgt" & ID.ToString)

        ' URL content becomes a link frame with a Link attribute; every other source kind becomes
        ' a report frame with a Report attribute.
        Dim incFrameType As String = "IncludeFrameReport"
        If myContentSource = ContentSourceType.CST_URL Then
            incFrameType = "IncludeFrameLink"
            targetElement.SetAttribute("Link", myTarget)
            section.SetAttribute("SubReportMode", "IncludeFrame")
        Else
            targetElement.SetAttribute("Report", myTarget)
        End If
        targetElement.SetAttribute("Type", incFrameType)

        ' Each parameter here becomes an attribute on one LinkParams element, not a child element
        ' as in ToXML. A repeated name overwrites the earlier value, and a name that is not a
        ' valid XML name throws.
        If LinkParams.Count > 0 Then
            Dim paramsElement As XmlElement = xdoc.CreateElement("LinkParams")
            section.AppendChild(paramsElement)

            For Each param As LinkParam In Me.LinkParams
                paramsElement.SetAttribute(param.Name, param.Value)
            Next

        End If

        Return xelem
    End Function
End Class

''' <summary>
''' Runs code as another Windows account by logging on with LogonUser and impersonating the
''' resulting token until Depersonate is called.
''' </summary>
Public Class ahImpersonation
    Private Declare Function LogonUser Lib "advapi32.dll" ( _
                ByVal lpszUsername As String, _
                 ByVal lpszDomain As String, _
                 ByVal lpszPassword As String, _
                 ByVal dwLogonType As Integer, _
                 ByVal dwLogonProvider As Integer, _
                 ByRef phToken As IntPtr _
                ) As Boolean

    Private Declare Function GetLastError Lib "Kernel32.dll" () As Integer

    Private Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As IntPtr) As Boolean

    ''' <summary>
    ''' The impersonation context is kept between calls because Depersonate needs it to undo the
    ''' impersonation.
    ''' </summary>
    Dim mWIC As System.Security.Principal.WindowsImpersonationContext
    Dim mbImpersonated As Boolean

    ' Impersonates the specific user account.
    Public Function Impersonate(ByVal Username As String, ByVal Password As String, ByVal bLogonAsService As Boolean) As Boolean

        ' Returns True only when logon and impersonation both succeed; a failed logon or any
        ' exception leaves the flag False.
        Dim bSuccess As Boolean
        Dim nToken As IntPtr
        mbImpersonated = False

        Try
            Dim userDomain As String = ""
            If Username.IndexOf("\") <> -1 Then
                userDomain = Username.Substring(0, Username.IndexOf("\"))
                Username = Username.Substring(Username.IndexOf("\") + 1)
            End If

            Dim sSid = System.Security.Principal.WindowsIdentity.GetCurrent().Name

            ' make a call to the LogonUser function
            If bLogonAsService Then
                ' Passes logon type 5 (service) when requested and 3 (network) otherwise, with
                ' provider 0 (the default).
                bSuccess = LogonUser(Username, userDomain, Password, 5, 0, nToken)
            Else
                bSuccess = LogonUser(Username, userDomain, Password, 3, 0, nToken)
            End If

            Dim nErrorCode = GetLastError()
            Dim sSid1 = System.Security.Principal.WindowsIdentity.GetCurrent().Name

            ' A WindowsIdentity is built from the logon token, the handle is closed, and
            ' impersonation then starts on the current thread.
            If bSuccess Then
                Dim tokenHandle As System.IntPtr = nToken
                Dim NewId As New System.Security.Principal.WindowsIdentity(tokenHandle)
                CloseHandle(tokenHandle)
                mWIC = NewId.Impersonate

                'check the identity
                Dim sSid2 = System.Security.Principal.WindowsIdentity.GetCurrent().Name
                ' The flag is set only after Impersonate returns, so an exception before this
                ' point leaves it False.
                mbImpersonated = True

            Else
                Return False
            End If
        Catch
        End Try

        ' The empty Catch turns any exception into a False result through the flag.
        Return mbImpersonated

    End Function

    ''' <summary>
    ''' Reports whether Impersonate last succeeded and Depersonate has not yet undone it.
    ''' </summary>
    Public ReadOnly Property Impersonated()
        Get
            Return mbImpersonated
        End Get
    End Property


    ''' <summary>
    ''' Acts only after a successful Impersonate; if Undo throws, the error is ignored and the flag
    ''' stays True.
    ''' </summary>
    Public Sub Depersonate()
        If mbImpersonated Then
            Try
                mWIC.Undo()

                Dim sSid3 = System.Security.Principal.WindowsIdentity.GetCurrent().Name
                mbImpersonated = False
            Catch
                'ignore errors
            End Try
        End If
    End Sub

End Class

''' <summary>
''' Records user actions through rdEventLogging, but only when logging is on for the session and the
''' action is in the enabled list.
''' </summary>
Public Class ahLogManager

    Private DBContext As DatabaseContext

    Public Enum LogAction
        Login = 1
        Logout = 2
        CreateReport = 3
        ModifyReport = 4
        DeleteReport = 5
        RenameReport = 6
        CopyReport = 7
        MoveReport = 8
        ScheduleReport = 9
        SubscribeReport = 10
        UnsubscribeReport = 11
        RunSQL = 12
        BatchSubscribeReport = 13
        BatchUnsubscribeReport = 14
        CreateUser = 15
        ModifyUser = 16
        RemoveUser = 17
        CreateRole = 18
        ModifyRole = 19
        RemoveRole = 20
        CreateUserGroup = 21
        ModifyUserGroup = 22
        RemoveUserGroup = 23
        CreateRelationship = 24
        ModifyRelationship = 25
        RemoveRelationship = 26
        CreatePermission = 27
        ModifyPermission = 28
        RemovePermission = 29
        UnscheduleReport = 30
        CreateUserDefinedColumn = 31
        ModifyUserDefinedColumn = 32
        RemoveUserDefinedColumn = 33
        CreateVirtualView = 34
        ModifyVirtualView = 35
        RemoveVirtualView = 36
        CreateCascadingFilter = 37
        ModifyCascadingFilter = 38
        RemoveCascadingFilter = 39
        SaveSessionParameter = 40
        RemoveSessionParameter = 41
        SavePresentationStyle = 42
        RemovePresentationStyle = 43
        ModifyUGSessionParams = 44
        ModifyReportSettings = 45
        ModifyAppSettings = 46
        SaveDataFormat = 47
        RemoveDataFormat = 48
        SaveCategory = 49
        RemoveCategory = 50
        RunReport = 51
        RunSP = 52
    End Enum

    ''' <summary>
    ''' Depends on the session keys "ahIsLoggingOn" and "ahLogActions" set by ValidateLogConnection.
    ''' If they are missing, the exception is caught and written through FileManager.AddError.
    ''' </summary>
    Public Sub InsertLog(ByVal LogActionID As LogAction, ByVal ParamArray Params() As String)

        Dim eventLogging As New rdEventLogging

        Try

            If HttpContext.Current.Session("ahIsLoggingOn").ToString = "True" Then
                With CType(HttpContext.Current.Session("ahLogActions"), ArrayList)
                    ' The action is matched by its enum name; LogAction.RunReport checks for the
                    ' string "RunReport" among the EventName values loaded earlier.
                    If .Contains(LogActionID.ToString) Then
                        rdEventLogging.LogEvent(LogActionID.ToString, "", rdEventLogging.EventSequence.Successful, Params)
                        ' After the events are processed, the per-request "rdEvents" item is set
                        ' to Nothing.
                        eventLogging.ProcessLoggedEvents()
                        HttpContext.Current.Items.Item("rdEvents") = Nothing
                    End If
                End With
            End If

        Catch thex As Threading.ThreadAbortException
            FileManager.AddError("Logging action: " & LogActionID.ToString & ". There was an Error while writing to Log Database. The Error was: " & thex.ToString)
            ' ResetAbort cancels the pending thread abort, so the request continues after the
            ' error is recorded.
            System.Threading.Thread.ResetAbort()

        Catch ex As Exception
            FileManager.AddError("Logging action: " & LogActionID.ToString & ". There was an Error while writing to Log Database. The Error was: " & ex.ToString)

        End Try

    End Sub


    Const C_TOKEN As String = "@LogItem"
    Const C_ACTION_ID As String = "@LogItem.ActionID~"
    Const C_ACTION_NAME As String = "@LogItem.ActionName~"
    Const C_ACTION_TIME As String = "@LogItem.ActionTimeStamp~"
    Const C_ACTION_DURATION As String = "@LogItem.ActionDuration~"
    Const C_SESSION_ID As String = "@LogItem.SessionID~"
    Const C_USER_ID As String = "@LogItem.UserID~"
    Const C_USER_NAME As String = "@LogItem.UserName~"
    Const C_GROUP_ID As String = "@LogItem.GroupID~"
    Const C_USER_ROLES As String = "@LogItem.UserRoles~"
    Const C_HOST_ADDRESS As String = "@LogItem.HostAddress~"
    Const C_DB_ID As String = "@LogItem.DatabaseID~"
    Const C_REPORT_ID As String = "@LogItem.ReportID~"
    Const C_REPORT_NAME As String = "@LogItem.ReportName~"
    Const C_REPORT_TYPE As String = "@LogItem.ReportType~"
    Const C_QUERY As String = "@LogItem.Query~"
    Const C_USED_TABLES As String = "@LogItem.UsedTables~"
    Const C_USED_COLUMNS As String = "@LogItem.UsedColumns~"
    Const C_PARAMETERS As String = "@LogItem.Parameters~"

    ''' <summary>
    ''' Sets the session flag to "True" only when logging is enabled and the log database connects.
    ''' Every other path, including exceptions, sets "False" so InsertLog skips logging.
    ''' </summary>
    Public Sub ValidateLogConnection(ByVal settings As ahSettings)
        Try
            If settings.IsLogOn then
                Dim connection = settings.LogConnection
                Dim dbExpMessage = ""
                ' dbExpMessage is passed to the connection check and then included in the error
                ' text when the connection fails.
                Dim isConn = settings.ConnectionStatus(connection.ConnectionString, dbExpMessage, connection.DatabaseType, connection.dbConnectionType)
                If isConn = ahUtility.ConnectionStatusType.CS_TYPE_CONNECT Then
                    HttpContext.Current.Session("ahIsLoggingOn") = "True"
                    Dim LogEventsCollection = new ArrayList
                    Dim LogEvents = settings.GetLogEvents()
                    ' Only the EventName column of each row is kept; those strings become the
                    ' enabled action list that InsertLog searches.
                    for each rw As DataRow in LogEvents.Rows
                        LogEventsCollection.Add(rw("EventName") )
                    next
                    HttpContext.Current.Session("ahLogActions") = LogEventsCollection
                Else
                    HttpContext.Current.Session("ahIsLoggingOn") = "False"
                    FileManager.AddError("There was an error in connecting to Log database. Application Logging has been turned OFF for this session. The error was: " & dbExpMessage)
                End If
            Else
                HttpContext.Current.Session("ahIsLoggingOn") = "False"
            End If

        Catch ex As Exception
            HttpContext.Current.Session("ahIsLoggingOn") = "False"
            FileManager.AddError("There was an error while validating the Log database. Application Logging has been turned OFF for this session. The error was: " & ex.ToString)
        End Try
    End Sub

End Class

''' <summary>
''' Adds timestamped entries to an XML error log file under the instance log folder.
''' </summary>
Public Class ahErrorLog

    ''' <summary>
    ''' One shared lock object serializes the load, append and save steps across threads in the
    ''' process.
    ''' </summary>
    Private Shared ReadOnly ErrLogLock As New Object

    Public Shared Sub AddEntry(ByVal Source As String, ByVal Err As String, ByVal Abort As Boolean, ByVal ShowMessage As Boolean, ByVal Message As String, Optional PhysicalPath As String = "")

        ' An empty or missing path falls back to the instance's physical path.
        If String.IsNullOrEmpty(PhysicalPath) Then
            PhysicalPath = ahUtility.GetInstancePhysicalPath()
        End If
        Dim ahErrLogFile As String = PhysicalPath & FileManager.GetLogFolder(PhysicalPath) & "ahErrLog.xml"
        Dim xdoc As New XmlDocument
        ' With no resolver, loading the log does not fetch external resources that the file refers
        ' to.
        xdoc.XmlResolver = Nothing

        ' The lock covers reading and writing together, so two threads cannot both load the old
        ' file and overwrite each other's new entry.
        SyncLock ErrLogLock
        ' Open ahErrLog.xml if it exists, otherwise create a basic structure to hold errors
        If File.Exists(ahErrLogFile) Then
            xdoc.Load(ahErrLogFile)
        Else
            ' A missing file starts as an empty ErrorLog root, and the first save creates the
            ' file.
            xdoc.LoadXml("<ErrorLog></ErrorLog>")
        End If


        ' Add the latest error
        Dim db As XmlNode = xdoc.SelectSingleNode("ErrorLog")
        Dim dbentry As XmlElement = xdoc.CreateElement("Entry")
        dbentry.SetAttribute("Time", Now.ToLocalTime().ToString())
        dbentry.SetAttribute("Source", Source)
        dbentry.SetAttribute("Error", Err)
        db.AppendChild(dbentry)

        ' Write the error to the log file
        Try
            ' Save errors are swallowed, so an entry that cannot be written is lost without
            ' reaching the caller.
            xdoc.Save(ahErrLogFile)

        Catch swex As Exception
            ' nothing can be done with this, likely a permissions issue

        End Try
        End SyncLock

        If ShowMessage Then
            Select Case Message
                Case "", "S"
                    If Abort Then
                        Message = "A major error has happened and the program will abort. Please check the error log for detailed information."
                    Else
                        Message = "A minor error has happened but program will continue. An error log entry with detailed information has been created."
                    End If
                Case "E"
                    Message = Err
            End Select
        End If


    End Sub


End Class
