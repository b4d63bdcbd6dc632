' Holds an editable dashboard: columns of panels plus a list of report contents. It can load that
' state from a stored XML definition or from a metadata node, and it saves it as a definition file
' together with a database record. Load, LoadDefaultStructure and LoadFromXML fill myColumns and
' myContents, and the panel methods then move panels between columns. Build turns the state into
' XML through ToXML, adds panel definitions, header content and stylesheets, and saves it;
' Build(AltPath) writes a session-keyed preview instead. IsMobileDashboard must be set before
' loading or building, because it picks the root element name, the definition folder and the
' templates.
Imports System.Xml
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Reflection

''' <summary>
''' Serializable because Clone copies the object through BinaryFormatter; every object reachable
''' from the fields must also be serializable, or Serialize throws.
''' </summary>
<System.Serializable()> _
Public Class ahDashboard
    Implements ICloneable

#Region ".Properties"

    ''' <summary>
    ''' Typed wrapper over the ICloneable implementation, so callers get an ahDashboard without
    ''' casting.
    ''' </summary>
    Public Function Clone() As ahDashboard
        Return CType(CloneImp(), ahDashboard)
    End Function

    ''' <summary>
    ''' Deep copy: the whole object graph, including columns, panels and contents, is serialized
    ''' into memory and read back as new objects, so changes to the clone do not reach this
    ''' instance.
    ''' </summary>
    Private Function CloneImp() As Object Implements ICloneable.Clone
        Dim mstream As MemoryStream = New MemoryStream()
        Dim binaryFormatter As BinaryFormatter = New BinaryFormatter()
        binaryFormatter.Serialize(mstream, Me)
        ' The stream position is at the end after Serialize, so it is rewound before Deserialize
        ' reads from the start.
        mstream.Seek(0, SeekOrigin.Begin)
        Return binaryFormatter.Deserialize(mstream)
    End Function

    ''' <summary>
    ''' Catalog of available contents; GetContents looks up each content's ContentID here to get its
    ''' name, wizard steps and default step.
    ''' </summary>
    Private wizSettings As DashWizardSettings

    ''' <summary>
    ''' Separator prefixed to every relative path handed to FileManager, DefinitionManager and the
    ''' saved-dashboard folder.
    ''' </summary>
    Private Shared SLASH As String = Path.DirectorySeparatorChar
    ''' <summary>
    ''' MoreColumnsAllowed compares the column count with this value.
    ''' </summary>
    Private Const Maximum_Dashboard_Columns As Integer = 4

    Private myID As Integer
    Private myOwnerUserID As Integer
    Private myModifiedUserID As Integer
    Private myFolderType As Integer
    Private myParentFolderID As Integer
    Private myName As String
    Private myDescription As String
    Private myVersion As String
    Private myExpirationDate As String
    ''' <summary>
    ''' Stored as an integer: 1 means mobile and every other value means not mobile, matching the
    ''' Mobile column that Load copies in.
    ''' </summary>
    Private myMobile As Integer = 0
    Private myStylesheet As String

    ''' <summary>
    ''' ArrayList of ahDashboardColumn; a panel's InitialColumn n lives at index n - 1, and
    ''' InitialColumn 0 is placed at index 0.
    ''' </summary>
    Private myColumns As New ArrayList
    Private myMaxColumns As Integer = Maximum_Dashboard_Columns
    ''' <summary>
    ''' -1 means no MaxColumns attribute was read by LoadFromXML; ToXML and Build then use
    ''' _dashboardColumnsCount instead of this value.
    ''' </summary>
    Private dashMaxColumns As Integer = -1
    ''' <summary>
    ''' Kept as the raw attribute text from LoadFromXML and written back unchanged by Build when
    ''' dashMaxColumns is set.
    ''' </summary>
    Private isDashboardTabEnabled As String = "False"

    ''' <summary>
    ''' Supplies the metadata connection for each ahMetadata created by Load, LoadFromXML and Build.
    ''' </summary>
    Private myDBContext As DatabaseContext

    'Used for additional metadta information
    Private mySavedDashPath As String
    ''' <summary>
    ''' Passed to every DefinitionManager that reads or saves definitions.
    ''' </summary>
    Private ExtDef As ExternalDefinition

#Region ".New Dashboard Properties"

    ''' <summary>
    ''' Flags read from and written to the Dashboard2 element's attributes; SetDefaultValues gives
    ''' their starting values.
    ''' </summary>
    Private _allowFreeformLayout As Boolean
    Private _allowDashboardTabs As Boolean
    Private _isDashboardAjustable As Boolean
    Private _dashboardColumnsCount As Integer

#End Region

#End Region

    ''' <summary>
    ''' Reads settings once: the saved-dashboard path chooses DashPath's token and the save folder,
    ''' and ExtDef goes to DefinitionManager.
    ''' </summary>
    Public Sub New(ByVal Context As DatabaseContext)
        myDBContext = Context
        wizSettings = New DashWizardSettings

        SetDefaultValues()
        Dim s As ahSettings = ahUtility.NewSettings()
        mySavedDashPath = s.SavedDashPath
        ExtDef = s.ExtDef
    End Sub

    'Used for standard/custom dashboard Definitions
    Private ReadOnly Property DashPath() As String
        Get
            ' Returns a placeholder token, not a resolved path; Build puts it at the start of the
            ' SaveFile attribute. A configured saved-dashboard path switches it to the second
            ' token.
            Dim sVariableToAssemble As String = "@Function.AppPhysicalPath~"
            If mySavedDashPath <> String.Empty Then
                sVariableToAssemble = "@Constants.ahSavedDashPath~"
            End If
            Return sVariableToAssemble
        End Get
    End Property

#Region ".Properties"

    Public Property ID() As Integer
        Get
            Return myID
        End Get
        Set(ByVal Value As Integer)
            myID = Value
        End Set
    End Property

    Public Property UserID() As Integer
        Get
            Return myOwnerUserID
        End Get
        Set(ByVal Value As Integer)
            myOwnerUserID = Value
        End Set
    End Property

    Public Property ModifiedUserID() As Integer
        Get
            Return myModifiedUserID
        End Get
        Set(ByVal Value As Integer)
            myModifiedUserID = Value
        End Set
    End Property

    Public Property FolderType() As Integer
        Get
            Return myFolderType
        End Get
        Set(ByVal Value As Integer)
            ' Common and Special scopes are both stored as Special, so assigning Common reads back
            ' as Special; every other value is kept as given.
            Select Case Value
                Case ahUtility.Scope.Common, ahUtility.Scope.Special : myFolderType = ahUtility.Scope.Special
                Case Else : myFolderType = Value
            End Select
        End Set
    End Property

    Public Property FolderID() As Integer
        Get
            Return myParentFolderID
        End Get
        Set(ByVal Value As Integer)
            myParentFolderID = Value
        End Set
    End Property

    Public ReadOnly Property MoreColumnsAllowed() As Boolean
        Get
            ' Counts existing columns only; panels added later do not change the result.
            Return (myColumns.Count < Maximum_Dashboard_Columns)
        End Get
    End Property

    Public Property Name() As String
        Get
            Return myName
        End Get
        Set(ByVal Value As String)
            myName = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return myDescription
        End Get
        Set(ByVal Value As String)
            myDescription = Value
        End Set
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return myVersion
        End Get
    End Property

    Public Property ExpirationDate() As String
        Get
            Return myExpirationDate
        End Get
        Set(ByVal Value As String)
            myExpirationDate = Value
        End Set
    End Property

    Public Property IsMobileDashboard() As Boolean
        Get
            ' True only for the stored value 1, so any other number loaded from the database reads
            ' as false.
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

    Public Property Stylesheet() As String
        Get
            Return myStylesheet
        End Get
        Set(ByVal Value As String)
            myStylesheet = Value
        End Set
    End Property

    Public ReadOnly Property Panels() As ArrayList
        Get
            ' Builds a new list on each call, so adding to or removing from it does not change the
            ' columns; the panel objects in it are the same ones the columns hold.
            Dim lstPanels As New ArrayList
            Dim col As ahDashboardColumn

            ' Panels come out in column order and, within a column, in that column's own order.
            For Each col In myColumns
                lstPanels.AddRange(col.Panels)
            Next

            Return lstPanels
        End Get
    End Property

    Public Property ShowDate() As Boolean
        Get
            ' This and the following header properties pass straight through to myActiveContent,
            ' which stays unset until GetContents runs during a load. They also act on whichever
            ' content Build made active last.
            Return myActiveContent.ShowDate
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.ShowDate = Value
        End Set
    End Property

    Public Property ShowTime() As Boolean
        Get
            Return myActiveContent.ShowTime
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.ShowTime = Value
        End Set
    End Property

    Public Property ShowTitle() As Boolean
        Get
            Return myActiveContent.ShowTitle
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.ShowTitle = Value
        End Set
    End Property

    Public Property ShowDescription() As Boolean
        Get
            Return myActiveContent.ShowDescription
        End Get
        Set(ByVal Value As Boolean)
            myActiveContent.ShowDescription = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return myActiveContent.Title
        End Get
        Set(ByVal Value As String)
            myActiveContent.Title = Value
        End Set
    End Property

    Public Property ContentDescription() As String
        Get
            Return myActiveContent.Description
        End Get
        Set(ByVal Value As String)
            myActiveContent.Description = Value
        End Set
    End Property

#Region ".New Dashboard Properties"

    Public Property DashboardColumnsCount() As Integer
        Get
            Return _dashboardColumnsCount
        End Get
        Set(ByVal value As Integer)
            _dashboardColumnsCount = value
        End Set
    End Property
    Public Property IsDashboardAjustable() As Boolean
        Get
            Return _isDashboardAjustable
        End Get
        Set(ByVal value As Boolean)
            _isDashboardAjustable = value
        End Set
    End Property
    Public Property AllowDashboardTabs() As Boolean
        Get
            Return _allowDashboardTabs
        End Get
        Set(ByVal value As Boolean)
            _allowDashboardTabs = value
        End Set
    End Property
    Public Property AllowFreeformLayout() As Boolean
        Get
            Return _allowFreeformLayout
        End Get
        Set(ByVal value As Boolean)
            _allowFreeformLayout = value
        End Set
    End Property

#End Region

#End Region

    ''' <summary>
    ''' Starting state for a new dashboard: ID 0 makes Build insert a new database record, and
    ''' freeform layout and adjustable are on with no columns requested.
    ''' </summary>
    Private Sub SetDefaultValues()
        myID = 0
        myParentFolderID = 0
        myFolderType = ahUtility.Scope.Special
        myExpirationDate = ""

        _allowFreeformLayout = True
        _allowDashboardTabs = False
        _isDashboardAjustable = True
        _dashboardColumnsCount = 0
    End Sub

    Public Sub LoadDefaultStructure(ByRef DBInfo As ahMetadata)
        ' No report ID is passed, so InternalLoad reads this file through FileManager from the
        ' instance path instead of through DefinitionManager.
        InternalLoad(String.Concat(SLASH, "App_Data", SLASH, "DefaultDashboard.xml"), DBInfo, "")
    End Sub

    ''' <summary>
    ''' Shared loader. It reads the XML, parses the version note and the Dashboard2 flags, creates
    ''' columns, places panels and loads contents. sReport's extension picks the folder, and a
    ''' non-empty sReportID switches the read to DefinitionManager.
    ''' </summary>
    Private Sub InternalLoad(ByVal sReport As String, ByRef DBInfo As ahMetadata, Optional ByVal sReportID As String = "")
        Dim oFileProc As New FileManager
        Dim xmlRpt As Xml.XmlDocument = Nothing

        Dim sDefFolder As String = String.Empty
        Try
            Dim s As ahSettings = ahUtility.NewSettings()


            ' Only .cyrefen definitions honour the alternate definition folder, falling back to the
            ' instance path when none is set.
            If sReport.EndsWith(".cyrefen") Then
                sDefFolder = s.AltDefFolder
                If sDefFolder = String.Empty Then sDefFolder = ahUtility.GetInstancePhysicalPath()
            Else
                sDefFolder = ahUtility.GetInstancePhysicalPath()
            End If

            'Load Report
            If sReportID <> String.Empty Then
                ' With an ID, the definition is fetched by name from the mobile or regular report
                ' folder, chosen by IsMobileDashboard; sReport then only served to pick
                ' sDefFolder.
                Dim defMngr As New DefinitionManager(sDefFolder, ExtDef)
                If IsMobileDashboard Then
                    xmlRpt = defMngr.GetXML(FileManager.MOBILE_REPORT_FOLDER, sReportID)
                Else
                    xmlRpt = defMngr.GetXML(FileManager.REPORT_FOLDER, sReportID)
                End If
            Else
                xmlRpt = oFileProc.GetXML(sReport, sDefFolder)
            End If


            'Find Dashboard version
            Try
                ' Takes the text after "version" and the character that follows it. For example, a
                ' note "Made by version 9.1." gives "9.1." and then "9.1" once the trailing dot is
                ' removed and the text trimmed.
                Dim sNote As String = CType(xmlRpt.SelectSingleNode("//*/Note[@Note]"), Xml.XmlElement).GetAttribute("Note")
                myVersion = sNote.Substring(sNote.IndexOf("version") + 8)
                If myVersion.EndsWith(".") Then myVersion = myVersion.Remove(myVersion.Length - 1, 1)
                myVersion = myVersion.Trim()
            Catch ex As Exception
                ' A missing Note element or a note too short to cut leads here, so the version
                ' reads "unknown" rather than failing the load.
                myVersion = "unknown"
            End Try


            'Find Metadata
            Dim eleMetadata As XmlNode
            ' The root name follows IsMobileDashboard, so Load sets the mobile flag before calling
            ' in; LoadDefaultStructure uses whatever flag is current.
            eleMetadata = xmlRpt.SelectSingleNode("/" & GetRootElementName() & "/AdhocMetadata")
            If IsNothing(eleMetadata) Then
                ' A missing AdhocMetadata is created in the in-memory document only, so the later
                ' panel and content queries still have a node to run on.
                eleMetadata = xmlRpt.SelectSingleNode("/" & GetRootElementName()).AppendChild(xmlRpt.CreateElement("AdhocMetadata"))
            End If

            '.NEW DASHBOARD PROPERTIES.#
            Dim eleDashboardProperties As Xml.XmlElement = CType(xmlRpt.SelectSingleNode("//*/Dashboard2"), Xml.XmlElement)
            ' Without a Dashboard2 element every flag keeps its current value. When the element
            ' exists, freeform layout is first turned off and comes back on only through its
            ' attribute; the other flags change only when their attribute is present.
            If Not IsNothing(eleDashboardProperties) Then
                Dim DashboardColumnsCount As String = eleDashboardProperties.GetAttribute("DashboardColumns")
                If Not String.IsNullOrEmpty(DashboardColumnsCount) Then
                    ' CInt and CBool throw on malformed text, and the load then fails with that
                    ' error before columns, panels and contents are loaded.
                    _dashboardColumnsCount = CInt(DashboardColumnsCount)
                End If

                Dim DashboardTabs As String = eleDashboardProperties.GetAttribute("DashboardTabs")
                If Not String.IsNullOrEmpty(DashboardTabs) Then
                    _allowDashboardTabs = CBool(DashboardTabs)
                End If

                Dim DashboardLayout As String = eleDashboardProperties.GetAttribute("AllowFreeformLayout")
                _allowFreeformLayout = False
                If Not String.IsNullOrEmpty(DashboardLayout) Then
                    _allowFreeformLayout = CBool(DashboardLayout)
                End If

                Dim DashboardAdjustable As String = eleDashboardProperties.GetAttribute("DashboardAdjustable")
                If Not String.IsNullOrEmpty(DashboardAdjustable) Then
                    _isDashboardAjustable = CBool(DashboardAdjustable)
                End If
            End If

            'Add default column
            myColumns.Add(New ahDashboardColumn)

            'Add all other columns
            For i As Integer = 2 To _dashboardColumnsCount
                ' Runs only for counts of 2 or more. A DashboardColumns of 3 adds two columns here
                ' after the default one, for three in all; a count of 0 or 1 leaves just the
                ' default column.
                myColumns.Add(New ahDashboardColumn)
            Next


            Dim nd As XmlNode
            ' A path starting with "//" searches the whole document, not just below eleMetadata,
            ' so every Panels/Panel element anywhere in the definition is loaded.
            For Each nd In eleMetadata.SelectNodes("//Panels/Panel")
                Dim p As New ahPanel
                p.Load(nd, DBInfo)
                'By default, assign them to the first column
                If p.InitialColumn < 1 Then p.InitialColumn = 1
                ' InitialColumn n goes to list index n - 1, so the panel keeps its saved column.
                CType(myColumns(p.InitialColumn - 1), ahDashboardColumn).AddPanel(p)
            Next

            ' Contents are loaded after the panels; they also set myActiveContent, which the
            ' header properties rely on.
            GetContents(eleMetadata, DBInfo)

            ' Only panels whose InitialColumn is at most the column count can be placed; a higher
            ' value throws on the index, and the load then fails with that error.
            Dim eleGeneral As System.Xml.XmlElement
            eleGeneral = eleMetadata.SelectSingleNode("General")
            If Not eleGeneral Is Nothing Then
                ' The stored Template name gets ".css" appended, and ToXML strips it off again
                ' when writing. Without a General element, one is added to the in-memory document
                ' and the stylesheet is left as it was.
                myStylesheet = eleGeneral.GetAttribute("Template") & ".css"
            Else
                eleGeneral = eleMetadata.AppendChild(xmlRpt.CreateElement("General"))
            End If

        Catch ex As Exception
            ' The exception is rethrown unchanged, so callers see the original error with its
            ' stack trace.
            Throw
        End Try
    End Sub

    'Used to load dashboard from the XML
    Public Sub Load(ByVal DashboardID As Integer, ByVal UserID As Integer)
        ' IDs below 1 are rejected before any database access.
        If DashboardID < 1 Then Throw New ArgumentOutOfRangeException("DashboardID", DashboardID, "DashboardID must be greater than zero.")
        Dim DBInfo As New ahMetadata(myDBContext.MetadataConnection)

        ' Takes the first row of the report record; with no row for the ID, the Rows(0) lookup
        ' throws.
        Dim dr As DataRow = DBInfo.GetReportInfo(DashboardID).Rows(0)

        myID = DashboardID
        myOwnerUserID = CInt(dr.Item("UserID"))
        ' The owner comes from the stored record, while the modifier is always the caller of this
        ' load.
        myModifiedUserID = UserID 'Remember the last person to access this dashboard
        myParentFolderID = CInt(dr.Item("ParentFolderID"))
        myFolderType = CInt(dr.Item("FolderType"))
        myName = dr.Item("ReportName").ToString
        myDescription = dr.Item("Description").ToString
        myExpirationDate = dr.Item("ExpirationDate").ToString
        ' Copied with late-bound conversion, then read by IsMobileDashboard for the folder choice
        ' in the next step.
        myMobile = dr.Item("Mobile")
        If IsMobileDashboard Then
            ' The ".cyrefen" ending makes InternalLoad use the alternate definition folder when
            ' one is configured, and the ahReport<ID> name makes it read through
            ' DefinitionManager.
            InternalLoad(FileManager.MOBILE_REPORT_FOLDER & "ahReport" & myID & ".cyrefen", DBInfo, "ahReport" & myID)
        Else
            InternalLoad(FileManager.REPORT_FOLDER & "ahReport" & myID & ".cyrefen", DBInfo, "ahReport" & myID)
        End If
    End Sub

    'Used to load dashboard from the XML
    Public Sub LoadFromXML(ByRef eleMetadata As XmlNode, ByVal iUserID As Integer)
        ' Loads from a metadata node already in hand and does not read the Dashboard2 element. The
        ' column count is kept as set or derived from the panels, and MaxColumns and DashboardTabs
        ' come from attributes on the node.
        Try
            'Used to obtain metadata
            Dim DBInfo As New ahMetadata(myDBContext.MetadataConnection)

            'Add default column
            myColumns.Add(New ahDashboardColumn)


            Dim nodeList As XmlNodeList
            Dim nd As XmlNode
            ' Absolute XPath again: panels anywhere in eleMetadata's document are included.
            nodeList = eleMetadata.SelectNodes("//Panels/Panel")

            Dim MaxExistingColumn As Integer = 0

            ' First pass only measures: each panel is loaded to find the highest InitialColumn,
            ' and the panel objects are then discarded. For example, panels in columns 1, 3 and 2
            ' give a count of 3.
            If _dashboardColumnsCount = 0 Then

                For Each nd In nodeList
                    Dim p As New ahPanel
                    p.Load(nd, DBInfo)
                    If p.InitialColumn > MaxExistingColumn Then
                        MaxExistingColumn = p.InitialColumn
                    End If
                Next

                ' If every panel has InitialColumn 0 or there are no panels, the count stays 0 and
                ' only the default column exists.
                _dashboardColumnsCount = MaxExistingColumn

            End If

            'Add all other columns
            For i As Integer = 2 To _dashboardColumnsCount
                ' Grows the list to _dashboardColumnsCount; with the measured count every panel's
                ' column index exists.
                myColumns.Add(New ahDashboardColumn)
            Next



            Dim col As ahDashboardColumn
            ' Second pass: the panels are loaded again, and these are the objects actually placed
            ' in the columns.
            For Each nd In eleMetadata.SelectNodes("//Panels/Panel")
                Dim p As New ahPanel
                p.Load(nd, DBInfo)
                ' Column 0 is treated as the first column, the same as 1. A negative value or one
                ' above the column count throws, and the load fails with that error.
                If (p.InitialColumn = 0) Then
                    col = CType(myColumns(p.InitialColumn), ahDashboardColumn)
                Else
                    col = CType(myColumns(p.InitialColumn - 1), ahDashboardColumn)
                End If

                col.AddPanel(p)
            Next

            ' Reads the Contents elements of the same document and sets the active content.
            GetContents(eleMetadata, DBInfo)


            Dim MaxColumnsAttrib As System.Xml.XmlAttribute
            MaxColumnsAttrib = eleMetadata.Attributes("MaxColumns")
            Dim MaxColumns As Integer = 0

            If Not IsNothing(MaxColumnsAttrib) Then
                ' From here on dashMaxColumns is not -1, so ToXML writes this value as MaxColumns
                ' and Build writes it as DashboardColumns, and Build turns freeform layout off
                ' when it is above 0. Text that is not an integer makes CInt throw.
                MaxColumns = CInt(MaxColumnsAttrib.Value)
                dashMaxColumns = MaxColumns
            End If

            'Support dashboard tabs
            Dim DashboardTabsAttrib As System.Xml.XmlAttribute
            DashboardTabsAttrib = eleMetadata.Attributes("DashboardTabs")
            If Not IsNothing(DashboardTabsAttrib) Then
                ' Stored as raw text; Build writes it back only in the MaxColumns case.
                isDashboardTabEnabled = DashboardTabsAttrib.Value
            End If

            'Rately used on export process
            Dim eleGeneral As System.Xml.XmlElement
            eleGeneral = eleMetadata.SelectSingleNode("General")
            If Not IsNothing(eleGeneral) Then
                myStylesheet = eleGeneral.GetAttribute("Template") & ".css"
            Else
                ' The new General element is created through the node's own document, so it can be
                ' appended without an import.
                eleGeneral = eleMetadata.AppendChild(eleMetadata.OwnerDocument.CreateElement("General"))
            End If


        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub GetContents(ByRef eleMetadata As XmlNode, ByRef DBInfo As ahMetadata)
        Dim eleContent As XmlNode
        Dim count As Integer = 1
        ' Absolute XPath: every Contents/Content element in the document is read, in document
        ' order.
        For Each eleContent In eleMetadata.SelectNodes("//Contents/Content")
            Dim rptContent As BaseReportContent
            Dim ahContent As AvailContentDetails

            ' count is passed as both the content's index and its item ID, so the third Content
            ' element gets 3 for both.
            rptContent = New BaseReportContent(CType(eleContent, System.Xml.XmlElement), count, count, IsMobileDashboard)
            rptContent.Load(CType(eleContent, System.Xml.XmlElement), DBInfo)

            ' Contents whose ContentID is not in the wizard catalog are skipped, though count
            ' still advances past them.
            ahContent = wizSettings.GetContentByContentID(rptContent.ContentID)

            If Not IsNothing(ahContent) Then

                rptContent.ContentName = ahContent.ContentName
                rptContent.Steps = ahContent.WizardTabs
                myContents.Add(rptContent)
                ' Each accepted content replaces the active one, so the last accepted content ends
                ' up active.
                myActiveContent = rptContent

            End If

            count += 1
        Next

        ' When nothing was accepted, a default content with ContentID 1 is made so the header
        ' properties always have an active content after a load.
        If myContents.Count = 0 Then
            Dim index As String = "1"
            Dim iContentID As Integer = 1
            Dim ahContent As AvailContentDetails = wizSettings.GetContentByContentID(iContentID)

            Dim eleNewContent As System.Xml.XmlElement = eleMetadata.OwnerDocument.CreateElement("Content")
            ' The element is created only to seed the constructor and is never attached to the
            ' document; its ItemID is the dashboard's current ID, which is 0 before a save.
            eleNewContent.SetAttribute("ItemID", ID.ToString)
            eleNewContent.SetAttribute("ItemIndex", index)
            eleNewContent.SetAttribute("ContentID", iContentID.ToString)
            eleNewContent.SetAttribute("ContentName", ahContent.ContentName)
            eleNewContent.SetAttribute("ContentTitle", "")

            ' Title, date and time display start off for the synthesized content, and it opens on
            ' the catalog's default step.
            Dim rptContent As New BaseReportContent(eleNewContent, CInt(index), ID, IsMobileDashboard)
            rptContent.ContentName = ahContent.ContentName
            rptContent.Steps = ahContent.WizardTabs
            rptContent.ShowTitle = False
            rptContent.ShowDate = False
            rptContent.ShowTime = False
            rptContent.ActiveStepIndex = ahContent.DefaultStepIndex
            ' Index "1" becomes list position 0; the list is empty at this point, so it is the
            ' only content.
            myContents.Insert(CInt(index) - 1, rptContent)
            myActiveContent = rptContent
        End If
    End Sub

    ''' <summary>
    ''' Ordered report contents; ToXML writes them all, and Build calls DefineHeader for each header
    ''' content among them.
    ''' </summary>
    Private myContents As New ArrayList
    ''' <summary>
    ''' Target of the ShowDate, ShowTime, ShowTitle, ShowDescription, Title and ContentDescription
    ''' properties.
    ''' </summary>
    Private myActiveContent As BaseReportContent

#Region ".Panels"

    Public Function GetPanel(ByVal ID As Integer) As ahPanel
        Dim col As ahDashboardColumn
        Dim p As ahPanel
        Dim rtnVal As ahPanel = Nothing

        ' Columns are searched in order and the first match wins; Nothing comes back when no
        ' column holds the ID.
        For Each col In myColumns
            p = col.GetPanel(ID)
            If Not IsNothing(p) Then
                rtnVal = p
                Exit For
            End If
        Next
        Return rtnVal
    End Function

    Public Sub RemovePanel(ByVal ID As Integer)
        Dim col As ahDashboardColumn
        Dim p As ahPanel

        ' Only the first column holding the ID is changed; an unknown ID does nothing.
        For Each col In myColumns
            p = col.GetPanel(ID)
            If Not IsNothing(p) Then
                col.RemovePanel(p)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Finds the panel's column as RemovePanel does and lets that column reorder it; the panel
    ''' never changes column here.
    ''' </summary>
    Public Sub MovePanelUp(ByVal ID As Integer)
        Dim col As ahDashboardColumn
        Dim p As ahPanel

        For Each col In myColumns
            p = col.GetPanel(ID)
            If Not IsNothing(p) Then
                col.MovePanelUp(p)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counterpart of MovePanelUp, with the same search and the same no-op when the ID is not
    ''' found.
    ''' </summary>
    Public Sub MovePanelDown(ByVal ID As Integer)
        Dim col As ahDashboardColumn
        Dim p As ahPanel

        For Each col In myColumns
            p = col.GetPanel(ID)
            If Not IsNothing(p) Then
                col.MovePanelDown(p)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' One above the largest MaxPanelID across all columns. Columns reporting 3 and 7 give 8; if no
    ''' column reports 1 or more, the result is 1.
    ''' </summary>
    Private Function UniquePanelID() As Integer
        Dim id As Integer = 1
        Dim col As ahDashboardColumn

        For Each col In myColumns
            If col.MaxPanelID >= id Then
                id = col.MaxPanelID + 1
            End If
        Next

        Return id
    End Function

    Public Sub AddPanel(ByRef pnl As ahPanel)
        Dim col As ahDashboardColumn

        ' The new ID is set on the panel object itself, so the caller's reference sees it.
        pnl.PanelID = Me.UniquePanelID()
        ' InitialColumn 0 goes to the first column, as in LoadFromXML; any other value n goes to
        ' index n - 1 and must not exceed the column count.
        If (pnl.InitialColumn = 0) Then
            col = CType(myColumns(pnl.InitialColumn), ahDashboardColumn)
        Else
            col = CType(myColumns(pnl.InitialColumn - 1), ahDashboardColumn)
        End If

        col.AddPanel(pnl)
    End Sub

    Public Sub MovePanel(ByRef pnl As ahPanel)
        'Checks the column assigned to the panel
        'If different from its current column the remove it, and
        'add it to the appropriate column

        Dim col As ahDashboardColumn
        If (pnl.InitialColumn = 0) Then
            col = CType(myColumns(pnl.InitialColumn), ahDashboardColumn)
        Else
            col = CType(myColumns(pnl.InitialColumn - 1), ahDashboardColumn)
        End If

        ' Nothing happens if the target column already holds a panel with this ID. Otherwise the
        ' old copy is removed from the first column that has it, and the passed object is added to
        ' the target, even when no column held it before.
        If IsNothing(col.GetPanel(pnl.PanelID)) Then
            Dim curCol As ahDashboardColumn
            Dim p As ahPanel
            For Each curCol In myColumns
                p = curCol.GetPanel(pnl.PanelID)

                If Not (p Is Nothing) Then
                    curCol.RemovePanel(p)
                    Exit For
                End If
            Next

            col.AddPanel(pnl)
        End If
    End Sub

    Public Sub SetColumnCount(ByVal newCount As Integer)
        ' Only grows the list: a smaller count removes no columns, and _dashboardColumnsCount
        ' stays unchanged. With 2 columns, a count of 4 adds 2.
        If myColumns.Count < newCount Then
            Dim targetColumns = newCount - myColumns.Count
            For i As Integer = 1 To targetColumns
                myColumns.Add(New ahDashboardColumn)
            Next
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Builds the base definition document from the template. It writes MaxColumns, the stylesheet
    ''' template name, every panel's XML in column order, and every content's XML; Build then
    ''' finishes the document.
    ''' </summary>
    Private Function ToXML() As Xml.XmlDocument
        Dim sDefinition As String
        If IsMobileDashboard Then
            sDefinition = "MobileDashboardTemplate"
        Else
            sDefinition = "DashboardTemplate"
        End If
        ' A template under ahCustom overrides the one in App_Data when it exists in the instance
        ' path.
        Dim sFTemplate As String = SLASH & "ahCustom" & SLASH & "DefinitionTemplate" & SLASH & sDefinition & ".xml"

        If Not FileManager.FileExists(sFTemplate, ahUtility.GetInstancePhysicalPath()) Then
            sFTemplate = String.Concat(SLASH, "App_Data", SLASH, sDefinition, ".xml")
        End If

        Dim s As ahSettings = ahUtility.NewSettings()
        Dim rptChart As New Xml.XmlDocument


        Dim oFile As New FileManager()
        Dim xmlT As System.Xml.XmlDocument = oFile.GetXML(sFTemplate, ahUtility.GetInstancePhysicalPath())

        ' Re-parsed with an XML declaration that carries the configured encoding, so the saved
        ' file declares that encoding.
        rptChart.LoadXml("<?xml version=""1.0"" encoding=""" & s.Encoding & """?>" & xmlT.OuterXml)

        Dim eleMetadata As System.Xml.XmlNode = rptChart.SelectSingleNode("/" & GetRootElementName() & "/AdhocMetadata")

        'dashboard

        If dashMaxColumns = -1 Then
            ' With dashMaxColumns at -1 the count comes from the Dashboard2 attribute or the
            ' panels; otherwise the MaxColumns value read by LoadFromXML is written back.
            CType(eleMetadata, System.Xml.XmlElement).SetAttribute("MaxColumns", _dashboardColumnsCount.ToString())
        Else
            CType(eleMetadata, System.Xml.XmlElement).SetAttribute("MaxColumns", dashMaxColumns.ToString())
        End If

        Dim eleGeneral As System.Xml.XmlElement = eleMetadata.SelectSingleNode("General")
        If Not myStylesheet Is Nothing Then
            ' An empty stylesheet becomes "Theme.css", so Template is written as "Theme". A
            ' Nothing stylesheet skips this block, and Build later removes the StyleSheet element
            ' for it.
            If myStylesheet = String.Empty Then
                myStylesheet = myStylesheet.Replace(".css", "") & "Theme.css"
            End If

            ' The template's General element is used without a null check, as are Panels below;
            ' the template has to contain both.
            eleGeneral.SetAttribute("Template", myStylesheet.Replace(".css", ""))
        End If

        Dim eleDashboardPanels As System.Xml.XmlElement = eleMetadata.SelectSingleNode("Panels")
        Dim i As Integer
        Dim p As ahPanel
        Dim col As ahDashboardColumn
        ' Panels are written column by column, which gives the order they are read back in.
        For i = 0 To myColumns.Count - 1
            col = CType(myColumns(i), ahDashboardColumn)

            For Each p In col.Panels
                eleDashboardPanels.AppendChild(rptChart.ImportNode(p.ToXML, True))
            Next
        Next

        Dim eleContents As Xml.XmlElement
        eleContents = eleMetadata.SelectSingleNode("Contents")
        ' A missing Contents element is created under AdhocMetadata before the contents are
        ' appended.
        If IsNothing(eleContents) Then
            eleContents = rptChart.CreateElement("Contents")
            eleMetadata.AppendChild(eleContents)
        End If
        Dim rptContent As BaseReportContent
        For Each rptContent In myContents
            eleContents.AppendChild(rptChart.ImportNode(rptContent.ToXML, True))
        Next

        Return rptChart
    End Function

    ''' <summary>
    ''' The exception messages "3" and "4" are codes, not text. A preview skips the owner check but
    ''' still needs a non-empty name.
    ''' </summary>
    Private Sub Validate(Optional ByVal IsPreview As Boolean = False)
        'check for a valid owner or modifier
        If Not IsPreview AndAlso myOwnerUserID < 1 Then Throw New InvalidOperationException("3")

        'check for an empty name
        If Len(myName) < 1 Then Throw New InvalidOperationException("4")
    End Sub

    Public Sub Build(ByVal UserID As Integer, ByVal GroupID As Integer, ByVal AltPath As String, Optional ByVal SaveAsNewReport As Boolean = False, Optional ByVal sReportGUID As String = "")
        Dim xmlFinal, xmlBaseXML As System.Xml.XmlDocument
        Dim eleBaseXML As System.Xml.XmlElement
        Dim eleFinal As System.Xml.XmlElement

        ' On the first save of a new dashboard (owner and ID both 0) the caller becomes the owner;
        ' in every other case the caller is recorded as the modifier.
        If UserID < 1 Then Throw New ArgumentOutOfRangeException("User", UserID, "Invalid user.")
        If myOwnerUserID = 0 And myID = 0 Then
            myOwnerUserID = UserID
        Else
            myModifiedUserID = UserID
        End If

        ' Runs before any XML or database work, so an invalid dashboard fails with no side
        ' effects.
        Validate()

        xmlFinal = ToXML()

        xmlBaseXML = New System.Xml.XmlDocument
        xmlBaseXML.LoadXml("<rdSavedDashboard />")

        eleBaseXML = xmlBaseXML.SelectSingleNode("rdSavedDashboard")

        ' Dashboard2 and AdhocMetadata are assumed to be present in the template; the flags
        ' written below are what InternalLoad reads on the next load.
        eleFinal = xmlFinal.SelectSingleNode("//Dashboard2")
        Dim eleAdhocBasic As XmlElement = xmlFinal.SelectSingleNode("//AdhocMetadata")

        ' Without a loaded MaxColumns, the internal count and the tab flag go to Dashboard2, and
        ' the tab flag also goes to AdhocMetadata. With one, its value and the raw tab text are
        ' written instead, and any positive MaxColumns turns freeform layout off before it is
        ' written.
        If (dashMaxColumns = -1) Then
            eleFinal.SetAttribute("DashboardColumns", _dashboardColumnsCount.ToString())
            eleFinal.SetAttribute("DashboardTabs", _allowDashboardTabs.ToString())
            eleAdhocBasic.SetAttribute("DashboardTabs", _allowDashboardTabs.ToString())
        Else
            eleFinal.SetAttribute("DashboardColumns", dashMaxColumns.ToString())
            eleFinal.SetAttribute("DashboardTabs", isDashboardTabEnabled)
            If dashMaxColumns > 0 Then
                _allowFreeformLayout = False
            End If
        End If

        eleFinal.SetAttribute("AllowFreeformLayout", _allowFreeformLayout.ToString())
        eleFinal.SetAttribute("DashboardAdjustable", _isDashboardAjustable.ToString())

        Dim eleNote As Xml.XmlElement
        ' The template's Note text holds an "ahVersion" placeholder, replaced here by the assembly
        ' version, with the service pack suffix added when ahUtility reports the current service
        ' pack. InternalLoad later parses this note.
        eleNote = CType(xmlFinal.SelectSingleNode("//*/Note[@Note]"), Xml.XmlElement)

        If ahUtility.IsCurrentSP Then
            eleNote.SetAttribute("Note", eleNote.GetAttribute("Note").Replace("ahVersion", Assembly.GetExecutingAssembly().GetName().Version.ToString() & ahUtility.ServicePackVersion()))
        Else
            eleNote.SetAttribute("Note", eleNote.GetAttribute("Note").Replace("ahVersion", Assembly.GetExecutingAssembly().GetName().Version.ToString()))
        End If

        'Retrieve ahMetadata
        Dim sDatabases As String = ","
        ' Each list starts with a comma, and each panel's usage text is appended to it. Then the
        ' last character and the leading comma are dropped: ",3,5," becomes ",3,5" and then "3,5".
        ' With no usage at all, "," becomes "" and stays empty.
        Dim sObjects As String = ","
        Dim sColumns As String = ","
        Dim sRelationships As String = ","
        Dim sCascadingFilter As String = ","
        Dim sClasses As String = ","
        Dim sFormats As String = ","

        Dim iPanelCount As Integer = 0
        Dim p As ahPanel
        Dim col As ahDashboardColumn
        Dim i As Integer
        For i = 0 To myColumns.Count - 1
            col = CType(myColumns(i), ahDashboardColumn)
            For Each p In col.Panels
                iPanelCount += 1
                eleFinal.AppendChild(xmlFinal.ImportNode(p.DefinePanel, True))
                ' Every panel's usage lists are concatenated, and its base XML goes into the
                ' rdSavedDashboard document that is saved beside the definition.
                sDatabases &= p.UsedDatabases
                sObjects &= p.UsedObjects
                sColumns &= p.UsedColumns
                sRelationships &= p.UsedRelationships
                sCascadingFilter &= p.UsedCascadingFilters
                sClasses &= p.UsedClasses
                sFormats &= p.UsedFormats

                'Adds panel metadata to the final base XML 
                eleBaseXML.AppendChild(xmlBaseXML.ImportNode(p.BaseXML(), True))
            Next
        Next

        ' A dashboard with no panel in any column is rejected with code "1" before anything is
        ' written to the database.
        If iPanelCount = 0 Then Throw New InvalidOperationException("1")

        'Adding contents information
        Dim rptContent As BaseReportContent
        ' Each content is made active in turn, because DefineHeader reads the flags through the
        ' properties that use myActiveContent; afterwards the last content stays active.
        For Each rptContent In myContents
            myActiveContent = rptContent
            Select Case rptContent.ContentType
                Case ahUtility.ContentType.CT_Header
                    DefineHeader(xmlFinal)
            End Select
        Next

        Dim DBInfo As New ahMetadata(myDBContext.MetadataConnection)

        'Trim lists
        sDatabases = sDatabases.Remove(sDatabases.Length - 1)
        sObjects = sObjects.Remove(sObjects.Length - 1)
        sColumns = sColumns.Remove(sColumns.Length - 1)
        sRelationships = sRelationships.Remove(sRelationships.Length - 1)
        sCascadingFilter = sCascadingFilter.Remove(sCascadingFilter.Length - 1)
        sClasses = sClasses.Remove(sClasses.Length - 1)
        sFormats = sFormats.Remove(sFormats.Length - 1)

        ' Only strip a leading comma when something is left after the trailing character was
        ' removed.
        If sDatabases.Length > 0 Then sDatabases = sDatabases.Substring(1)
        If sObjects.Length > 0 Then sObjects = sObjects.Substring(1)
        If sColumns.Length > 0 Then sColumns = sColumns.Substring(1)
        If sRelationships.Length > 0 Then sRelationships = sRelationships.Substring(1)
        If sCascadingFilter.Length > 0 Then sCascadingFilter = sCascadingFilter.Substring(1)
        If sClasses.Length > 0 Then sClasses = sClasses.Substring(1)
        If sFormats.Length > 0 Then sFormats = sFormats.Substring(1)

        Dim bIsNewDashboard As Boolean = False

        ' A new dashboard, or a save-as, gets a fresh record: InsertReport returns the new ID, and
        ' UpdateReport then fills in the name, description and usage lists.
        If myID = 0 OrElse SaveAsNewReport Then
            myID = DBInfo.InsertReport(UserID, myParentFolderID, myFolderType, GroupID, "0", String.Empty, 1, sReportGUID, CType(myMobile, Byte))
            DBInfo.UpdateReport(myID, myName, Description, UserID, "0", sDatabases,
                sObjects, sColumns, sRelationships, sCascadingFilter, sClasses, sFormats,
                True, myExpirationDate, 255)

            bIsNewDashboard = True
        Else
            DBInfo.UpdateReport(myID, myName, Description, UserID, "0", sDatabases,
                sObjects, sColumns, sRelationships, sCascadingFilter, sClasses, sFormats,
                True, myExpirationDate, CType(myMobile, Byte))
        End If


        ' Set only after the insert, so the saved-file name carries the final ID: DB_<ID>_
        ' followed by the session user-ID token and ".xml".
        eleFinal.SetAttribute("SaveFile", DashPath & SLASH & "ahSavedDashboards" & SLASH & "DB_" & myID & "_@Session.ahUserID~" & ".xml")
        xmlFinal.DocumentElement.SetAttribute("ID", myID.ToString)

        'Assign selected stylesheet
        Dim eleStylesheet As XmlElement
        ' For mobile dashboards a second StyleSheet element for Mobile.css is inserted after the
        ' template's one, so it stays even if the main one is removed below.
        eleStylesheet = CType(xmlFinal.SelectSingleNode("//" & GetRootElementName() & "/StyleSheet"), XmlElement)
        If IsMobileDashboard Then
            Dim eleNewStylesheet As XmlElement
            eleNewStylesheet = xmlFinal.CreateElement("StyleSheet")
            eleNewStylesheet.SetAttribute("StyleSheet", "Mobile.css")
            eleStylesheet.ParentNode.InsertAfter(eleNewStylesheet, eleStylesheet)
        End If

        ' Nothing compares equal to an empty string in Visual Basic, so a stylesheet that ToXML
        ' left as Nothing also removes the element here.
        If myStylesheet = String.Empty Then
            eleStylesheet.ParentNode.RemoveChild(eleStylesheet)
        Else
            If myStylesheet.Contains("infotheme") Then
                ' The name is the text after "|" with ".css" dropped: "infotheme|Blue.css" gives
                ' "Blue", written as StyleSheet "BlueTheme.css" with Theme "Blue". Without a "|",
                ' the whole string is used.
                Dim sEzThemeName As String = myStylesheet.Substring(myStylesheet.IndexOf("|") + 1).Replace(".css", "")
                eleStylesheet.SetAttribute("StyleSheet", sEzThemeName & "Theme.css")
                eleStylesheet.SetAttribute("Theme", sEzThemeName)
            Else
                eleStylesheet.SetAttribute("StyleSheet", myStylesheet)
            End If
        End If

        Try
            Dim oFileProc As New FileManager()
            ' The definition is saved under AltPath as ahReport<ID> in the mobile or regular
            ' report folder.
            Dim defMngr As New DefinitionManager(AltPath, ExtDef)
            If IsMobileDashboard Then
                defMngr.SaveXML(FileManager.MOBILE_REPORT_FOLDER, "ahReport" & myID, xmlFinal)
            Else
                defMngr.SaveXML(FileManager.REPORT_FOLDER, "ahReport" & myID, xmlFinal)
            End If

            Dim SavedDashboardPath As String = mySavedDashPath

            If String.IsNullOrEmpty(SavedDashboardPath) Then
                SavedDashboardPath = ahUtility.GetInstancePhysicalPath()
            End If

            ' The saved-dashboard folder falls back to the instance path when no path is
            ' configured.
            oFileProc.FolderExists(String.Concat(SLASH, "ahSavedDashboards"), True, SavedDashboardPath)
            'remove previous config files
            oFileProc.DeleteDashboardConfigFiles("DB_" & myID.ToString() & "_*.xml", SavedDashboardPath)
            ' Old DB_<ID>_ files were deleted just before this, so only the fresh base file
            ' remains for this dashboard.
            oFileProc.SaveXML(SLASH & "ahSavedDashboards" & SLASH & "DB_" & myID & "_Base.xml", xmlBaseXML, SavedDashboardPath)

        Catch unauth As UnauthorizedAccessException
            ' If a record was inserted by this call, it is deleted when the files cannot be
            ' written, so no record is left pointing at a missing definition; updates to an
            ' existing record stay. Code "12" marks access denied and "13" any other failure.
            If bIsNewDashboard Then
                DBInfo.DeleteReport(myID, "", False, "AH", "", "")
            End If
            Throw New InvalidOperationException("12")

        Catch ex As Exception
            If bIsNewDashboard Then
                DBInfo.DeleteReport(myID, "", False, "AH", "", "")
            End If
            Throw New InvalidOperationException("13")
        End Try
    End Sub

    ''' <summary>
    ''' Preview save: no database record and no usage lists. The session ID stands in for the
    ''' dashboard ID in every file name, and the internal column count and flags are written
    ''' whatever MaxColumns was loaded.
    ''' </summary>
    Public Sub Build(ByVal AltPath As String)
        Dim xmlFinal, xmlBaseXML As System.Xml.XmlDocument
        Dim eleBaseXML As System.Xml.XmlElement
        Dim eleFinal As System.Xml.XmlElement

        ' True skips the owner check, so an unsaved dashboard with no owner can still be
        ' previewed.
        Validate(True)

        xmlFinal = ToXML()

        xmlBaseXML = New System.Xml.XmlDocument
        xmlBaseXML.LoadXml("<rdSavedDashboard />")

        eleBaseXML = xmlBaseXML.SelectSingleNode("rdSavedDashboard")

        eleFinal = xmlFinal.SelectSingleNode("//Dashboard2")

        ' Unlike the full Build, dashMaxColumns is ignored here, and AdhocMetadata gets no
        ' DashboardTabs attribute.
        eleFinal.SetAttribute("DashboardColumns", _dashboardColumnsCount.ToString())
        eleFinal.SetAttribute("DashboardTabs", _allowDashboardTabs.ToString())
        eleFinal.SetAttribute("AllowFreeformLayout", _allowFreeformLayout.ToString())
        eleFinal.SetAttribute("DashboardAdjustable", _isDashboardAjustable.ToString())

        Dim eleNote As Xml.XmlElement
        eleNote = CType(xmlFinal.SelectSingleNode("//*/Note[@Note]"), Xml.XmlElement)

        If ahUtility.IsCurrentSP() Then
            eleNote.SetAttribute("Note", eleNote.GetAttribute("Note").Replace("ahVersion", Assembly.GetExecutingAssembly().GetName().Version.ToString() & ahUtility.ServicePackVersion()))
        Else
            eleNote.SetAttribute("Note", eleNote.GetAttribute("Note").Replace("ahVersion", Assembly.GetExecutingAssembly().GetName().Version.ToString()))
        End If

        Dim iPanelCount As Integer = 0
        Dim p As ahPanel
        Dim col As ahDashboardColumn
        Dim i As Integer
        For i = 0 To myColumns.Count - 1
            col = CType(myColumns(i), ahDashboardColumn)
            For Each p In col.Panels
                iPanelCount += 1
                eleFinal.AppendChild(xmlFinal.ImportNode(p.DefinePanel, True))
                'Adds panel metadata to the final base XML 
                eleBaseXML.AppendChild(xmlBaseXML.ImportNode(p.BaseXML(), True))
            Next
        Next

        ' The same "1" code as the full Build when no column holds a panel.
        If iPanelCount = 0 Then Throw New InvalidOperationException("1")

        'Adding contents information
        Dim rptContent As BaseReportContent
        For Each rptContent In myContents
            myActiveContent = rptContent
            Select Case rptContent.ContentType
                Case ahUtility.ContentType.CT_Header
                    DefineHeader(xmlFinal)
            End Select
        Next

        Dim sID As String
        ' Needs a current HTTP request with session state; this ID keys both preview files and the
        ' root ID attribute.
        sID = System.Web.HttpContext.Current.Session.SessionID
        eleFinal.SetAttribute("SaveFile", DashPath & SLASH & "ahSavedDashboards" & SLASH & "DB_Preview_" & sID & "_@Session.ahUserID~" & ".xml")

        xmlFinal.DocumentElement.SetAttribute("ID", sID)

        'Assign selected stylesheet
        Dim eleStylesheet As XmlElement
        eleStylesheet = CType(xmlFinal.SelectSingleNode("//" & GetRootElementName() & "/StyleSheet"), XmlElement)
        If IsMobileDashboard Then
            Dim eleNewStylesheet As XmlElement
            eleNewStylesheet = xmlFinal.CreateElement("StyleSheet")
            eleNewStylesheet.SetAttribute("StyleSheet", "Mobile.css")
            eleStylesheet.ParentNode.InsertAfter(eleNewStylesheet, eleStylesheet)
        End If

        If myStylesheet = String.Empty Then
            eleStylesheet.ParentNode.RemoveChild(eleStylesheet)
        Else
            If myStylesheet.Contains("infotheme") Then
                Dim sEzThemeName As String = myStylesheet.Substring(myStylesheet.IndexOf("|") + 1).Replace(".css", "")
                eleStylesheet.SetAttribute("StyleSheet", sEzThemeName & "Theme.css")
                eleStylesheet.SetAttribute("Theme", sEzThemeName)
            Else
                eleStylesheet.SetAttribute("StyleSheet", myStylesheet)
            End If
        End If

        Try
            Dim oFileProc As New FileManager
            ' The preview definition goes to _Definitions\_Reports under AltPath as
            ' ahPreviewDash<session ID>.cyrefen.
            oFileProc.SaveXML(SLASH & "_Definitions" & SLASH & "_Reports" & SLASH & "ahPreviewDash" & sID & ".cyrefen", xmlFinal, AltPath)
            Dim SavedDashboardPath As String = mySavedDashPath

            If String.IsNullOrEmpty(SavedDashboardPath) Then
                SavedDashboardPath = ahUtility.GetInstancePhysicalPath()
            End If

            oFileProc.FolderExists(String.Concat(SLASH, "ahSavedDashboards"), True, SavedDashboardPath)
            ' The base file name uses the actual ahUserID session value, while SaveFile above
            ' keeps the unresolved session token.
            oFileProc.SaveXML(SLASH & "ahSavedDashboards" & SLASH & "DB_Preview_" & sID & "_" & System.Web.HttpContext.Current.Session("ahUserID").ToString() & ".xml", xmlBaseXML, SavedDashboardPath)

        Catch unauth As UnauthorizedAccessException
            ' Same error codes as the full Build, but there is no record to roll back.
            Throw New InvalidOperationException("12")

        Catch ex As Exception
            Throw New InvalidOperationException("13")
        End Try
    End Sub

    'When the header is already defined 
    'Parameters: The report XML ad the active content
    'Function: Ads the definition of the content into the dashboard definition file
    'Models the FinalizeContent from dashboard manager in classic mode
    Private Sub DefineHeader(ByRef xmlRpt As Xml.XmlDocument)
        'Assign default values if not set
        Title = Name
        ' Title and description are always overwritten from the dashboard's name and description,
        ' so any values stored on the content are replaced before use.
        ContentDescription = Description

        ' When nothing would be visible, no header rows are added. For example, ShowDate on with
        ' ShowTime off keeps the ShowDateTime and ShowDate items and removes the ShowTime ones.
        If ShowDate Or ShowTime Or (ShowTitle And Title <> String.Empty) _
            Or (ShowDescription And ContentDescription <> String.Empty) Then

            Dim xmlHeaderInfo As New Xml.XmlDocument
            Dim eleHeader As Xml.XmlElement
            ' The HeaderInfo template's first Rows element is trimmed below by the ahFeature
            ' markers on its items; the XPath starting with "//" searches that whole template
            ' document.
            eleHeader = CType(LoadDefinition("HeaderInfo").SelectSingleNode("//Rows"), Xml.XmlElement)

            Dim el As Xml.XmlElement
            'Check for datetime item
            If Not (ShowDate Or ShowTime) Then
                For Each el In eleHeader.SelectNodes("//*[@ahFeature='ShowDateTime']")
                    el.ParentNode.RemoveChild(el)
                Next
            End If

            'Check for Date
            If Not ShowDate Then
                For Each el In eleHeader.SelectNodes("//*[@ahFeature='ShowDate']")
                    el.ParentNode.RemoveChild(el)
                Next
            End If

            'Check for Time
            If Not ShowTime Then
                For Each el In eleHeader.SelectNodes("//*[@ahFeature='ShowTime']")
                    el.ParentNode.RemoveChild(el)
                Next
            End If

            'Check Title/Description
            If Not ShowTitle And Not ShowDescription Then
                ' Items marked ShowTitle are removed only when both the title and the description
                ' are hidden.
                For Each el In eleHeader.SelectNodes("//*[@ahFeature='ShowTitle']")
                    el.ParentNode.RemoveChild(el)
                Next
            End If

            'Check name/title
            If Not ShowTitle Or String.IsNullOrEmpty(Title) Then
                ' A hidden or empty title removes the ReportTitle items; otherwise each one gets
                ' the title as its Caption. The description is handled the same way below.
                For Each el In eleHeader.SelectNodes("//*[@ahFeature='ReportTitle']")
                    el.ParentNode.RemoveChild(el)
                Next
            Else
                For Each el In eleHeader.SelectNodes("//*[@ahFeature='ReportTitle']")
                    el.SetAttribute("Caption", Title)
                Next
            End If

            'Check description
            If Not ShowDescription Or String.IsNullOrEmpty(ContentDescription) Then
                For Each el In eleHeader.SelectNodes("//*[@ahFeature='ReportDescription']")
                    el.ParentNode.RemoveChild(el)
                Next
            Else
                For Each el In eleHeader.SelectNodes("//*[@ahFeature='ReportDescription']")
                    el.SetAttribute("Caption", ContentDescription)
                Next
            End If

            ' The trimmed rows are imported into the report document and appended under its
            ' ReportHeader element, which the template has to provide.
            CType(xmlRpt.DocumentElement.SelectSingleNode("//" & GetRootElementName() & "/ReportHeader"), Xml.XmlElement).AppendChild(xmlRpt.ImportNode(eleHeader, True))

        End If
    End Sub

    'Get sub definition from XML
    'Copy of ahReportTools.LoadDefinition
    Private Function LoadDefinition(ByVal Name As String) As Xml.XmlDocument
        ' Same lookup as ToXML: ahCustom\DefinitionTemplate\<Name>.xml when it exists, otherwise
        ' App_Data\<Name>.xml.
        Dim objFileMgr As New FileManager
        Dim sFTemplate As String = SLASH & "ahCustom" & SLASH & "DefinitionTemplate" & SLASH & Name & ".xml"

        If Not FileManager.FileExists(sFTemplate, ahUtility.GetInstancePhysicalPath()) Then
            sFTemplate = String.Concat(SLASH, "App_Data", SLASH, Name, ".xml")
        End If

        Dim s As ahSettings = ahUtility.NewSettings()

        Dim rptChart As New Xml.XmlDocument

        Dim xmlT As System.Xml.XmlDocument = objFileMgr.GetXML(sFTemplate, ahUtility.GetInstancePhysicalPath())


        ' The configured encoding is declared on the re-parsed document, matching ToXML.
        rptChart.LoadXml("<?xml version=""1.0"" encoding=""" & s.Encoding & """?>" & xmlT.OuterXml)
        ' Assigning to the function name sets the return value.
        LoadDefinition = rptChart
    End Function

    ''' <summary>
    ''' Every XPath built from this name depends on IsMobileDashboard, so the flag has to be correct
    ''' before loading or building.
    ''' </summary>
    Private Function GetRootElementName() As String
        If IsMobileDashboard Then
            Return "MobileReport"
        Else
            Return "Report"
        End If
    End Function

End Class
