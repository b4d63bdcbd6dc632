' Builds, stores and applies XML synchronization packages that copy chosen configuration elements,
' their dependencies and application settings between instances. On the source side, the selection
' in alSelectedItems and dsSelectedItems and the keyed option table feed GenerateSynchPackageXML,
' which pulls each definition from ahMetadata and then, recursively, its dependencies. On the
' destination side, Load or RunPackageFromAPI rebuild the selection and options from the XML.
' VerifyAndSetDestinationAttributes then resolves connection, organization and base URL, and
' RunPackage backs up metadata and applies settings, then elements. ConvertXMLLogToHTML renders
' the run's document as an HTML report. Every step shares xmlPackage, so one must be generated,
' loaded or supplied first.
Imports System.Text
Imports System.IO
Imports System.Xml

Public Class ahSynchronizationPackage

    'Source instance that contains the elements that need to be synchonized.
    Public SrcInstanceGUID As String
    ''' <summary>
    ''' SrcInstanceGUID and these two IDs are written to the root element as SrcInstanceGUID,
    ''' SrcConnectionID and SrcGroupID, and Load reads them back; no method here compares them with
    ''' the running instance.
    ''' </summary>
    Public SrcInstanceConnectionID As String
    Public SrcInstanceGroupID As String

    ''' <summary>
    ''' Flat option store keyed "&lt;ElementType&gt;_&lt;OptionName&gt;", for example
    ''' "Report_PreserveOwner". Values are Booleans or numbers after LoadDefaultValues or a file
    ''' load, but raw attribute strings after GenerateSynchPackageXMLFromAPI, so readers convert
    ''' with ToString rather than casting.
    ''' </summary>
    Public SynchronizationOptions As Hashtable

    'Selected configuration element to be synchronized
    Public alSelectedItems As ArrayList
    ''' <summary>
    ''' Holds one DataTable per element type, named after the type, each with a single string
    ''' ElementID column that is its primary key. alSelectedItems decides which of these tables are
    ''' written and synchronized, and in what order; a table whose type is not in that list is
    ''' ignored.
    ''' </summary>
    Public dsSelectedItems As DataSet

    ''' <summary>
    ''' The package document that every public operation reads or rebuilds. It stays Nothing until
    ''' Load, GenerateSynchPackageXML or RunPackageFromAPI sets it. SetDestinationAttribute,
    ''' RunPackage and ConvertXMLLogToHTML all assume it has a SynchronizationPackage root.
    ''' </summary>
    Private xmlPackage As XmlDocument

    'Other members
    Private DBInfo As ahMetadata
    ''' <summary>
    ''' Settings of the running instance; they supply the metadata connection, instance ID, backup
    ''' path, product name, base URL and the organization feature flag used below.
    ''' </summary>
    Private mySettings As ahSettings
    ''' <summary>
    ''' Only round-tripped: written as the IsSimpleView root attribute and restored by Load when
    ''' present; nothing else in the class reads it.
    ''' </summary>
    Public IsSimpleView As Boolean = True
    ''' <summary>
    ''' Set only by a successful Load and shown in the HTML report, so packages run through
    ''' RunPackageFromAPI report an empty package name.
    ''' </summary>
    Private sPackageFilename As String = ""

#Region "Constructor"

    ''' <summary>
    ''' With this overload the source instance fields stay unset until Load or the caller fills
    ''' them. Both overloads must create the collections before LoadDefaultValues, because that
    ''' method writes into SynchronizationOptions.
    ''' </summary>
    Public Sub New()
        mySettings = ahUtility.NewSettings
        DBInfo = New ahMetadata(mySettings.MetadataConnection)
        SynchronizationOptions = New Hashtable
        alSelectedItems = New ArrayList
        dsSelectedItems = New DataSet

        LoadDefaultValues()
    End Sub

    ''' <summary>
    ''' Source-side constructor: the instance GUID comes from the "ahInstanceID" ad hoc setting and
    ''' the connection and organization IDs come from the caller, ready for GenerateSynchPackageXML
    ''' to stamp onto the package.
    ''' </summary>
    Public Sub New(ByVal ConnectionID As String, ByVal GroupID As String)
        mySettings = ahUtility.NewSettings
        DBInfo = New ahMetadata(mySettings.MetadataConnection)
        SynchronizationOptions = New Hashtable
        alSelectedItems = New ArrayList
        dsSelectedItems = New DataSet

        SrcInstanceGUID = mySettings.GetAdHocSetting("ahInstanceID", "")
        SrcInstanceConnectionID = ConnectionID
        SrcInstanceGroupID = GroupID

        LoadDefaultValues()
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns the live document, not a copy, so changes a caller makes show up in later Save, run
    ''' or report calls; returns Nothing before any package exists.
    ''' </summary>
    Public ReadOnly Property SynchronizationXML() As XmlDocument
        Get
            Return xmlPackage
        End Get
    End Property
#End Region

#Region "Class Helper Methods"
    ''' <summary>
    ''' GenerateSynchPackageXMLFromAPI walks this list to fill alSelectedItems, so API-built
    ''' packages generate and later synchronize selected types in this order, e.g. Permission before
    ''' Role before User. Types absent here, such as Database, ColumnLink, ReportSchedule and
    ''' Organization, are never picked up from API XML. A new list is built on each call, so callers
    ''' may change it freely.
    ''' </summary>
    Public Shared Function GetOrderOfElements() As ArrayList
        Dim alOrderOfElement As New ArrayList
        alOrderOfElement.Add("Permission")
        alOrderOfElement.Add("Class")
        alOrderOfElement.Add("DataFormat")
        alOrderOfElement.Add("SessionParameter")
        alOrderOfElement.Add("Role")
        alOrderOfElement.Add("OrganizationSessionParameter")
        alOrderOfElement.Add("User")
        alOrderOfElement.Add("Folder")
        alOrderOfElement.Add("Category")
        alOrderOfElement.Add("Object")
        alOrderOfElement.Add("ObjectParameter")
        alOrderOfElement.Add("Relation")
        alOrderOfElement.Add("CascadeFilter")
        alOrderOfElement.Add("Report")
        alOrderOfElement.Add("UserProfile")

        Return alOrderOfElement
    End Function

    ''' <summary>
    ''' Seeds every option key that the Save methods later read, because they call ToString on
    ''' GetSynchronizationOption and a missing Hashtable key yields Nothing. Flags default to False.
    ''' The Preserve* options default to the number 1, except User PreserveRoles, which is stored as
    ''' the string "1". Both constructors call this last, so a loaded or API-supplied package only
    ''' overrides the keys it carries.
    ''' </summary>
    Private Sub LoadDefaultValues()
        SetSynchronizationOption("Category", "SelectAll", False)
        SetSynchronizationOption("Category", "OverwriteExisting", False)
        SetSynchronizationOption("Category", "OverwriteExistingDependencies", False)

        SetSynchronizationOption("Object", "SelectAll", False)
        SetSynchronizationOption("Object", "OverwriteExisting", False)
        SetSynchronizationOption("Object", "OverwriteExistingDependencies", False)
        SetSynchronizationOption("Object", "IncludeLinks", False)
        SetSynchronizationOption("Object", "IncludeAccessRights", False)
        SetSynchronizationOption("Object", "PreserveCategories", 1)
        SetSynchronizationOption("Object", "DeleteUnmatched", False)

        SetSynchronizationOption("ObjectParameter", "SelectAll", False)
        SetSynchronizationOption("ObjectParameter", "OverwriteExisting", False)
        SetSynchronizationOption("ObjectParameter", "OverwriteExistingDependencies", False)

        SetSynchronizationOption("Relation", "SelectAll", False)
        SetSynchronizationOption("Relation", "OverwriteExisting", False)
        SetSynchronizationOption("Relation", "OverwriteExistingDependencies", False)

        SetSynchronizationOption("CascadeFilter", "SelectAll", False)
        SetSynchronizationOption("CascadeFilter", "OverwriteExisting", False)
        SetSynchronizationOption("CascadeFilter", "OverwriteExistingDependencies", False)

        SetSynchronizationOption("Folder", "SelectAll", False)
        SetSynchronizationOption("Folder", "OverwriteExisting", False)
        SetSynchronizationOption("Folder", "OverwriteExistingDependencies", False)
        SetSynchronizationOption("Folder", "IncludeAccessRights", False)
        SetSynchronizationOption("Folder", "PreserveOwner", 1)
        SetSynchronizationOption("Folder", "PreserveFolder", 1)

        SetSynchronizationOption("Report", "SelectAll", False)
        SetSynchronizationOption("Report", "OverwriteExisting", False)
        SetSynchronizationOption("Report", "OverwriteExistingDependencies", False)
        SetSynchronizationOption("Report", "IncludeSchedules", False)
        SetSynchronizationOption("Report", "IncludeSubscribers", False)
        SetSynchronizationOption("Report", "IncludeArchives", False)
        SetSynchronizationOption("Report", "PreserveOwner", 1)
        SetSynchronizationOption("Report", "PreserveFolder", 1)

        SetSynchronizationOption("Class", "SelectAll", False)
        SetSynchronizationOption("Class", "OverwriteExisting", False)
        SetSynchronizationOption("Class", "OverwriteExistingDependencies", False)

        SetSynchronizationOption("DataFormat", "SelectAll", False)
        SetSynchronizationOption("DataFormat", "OverwriteExisting", False)
        SetSynchronizationOption("DataFormat", "OverwriteExistingDependencies", False)

        SetSynchronizationOption("ColumnLink", "SelectAll", False)
        SetSynchronizationOption("ColumnLink", "OverwriteExisting", False)
        SetSynchronizationOption("ColumnLink", "OverwriteExistingDependencies", False)

        SetSynchronizationOption("ReportSchedule", "SelectAll", False)
        SetSynchronizationOption("ReportSchedule", "OverwriteExisting", False)
        SetSynchronizationOption("ReportSchedule", "OverwriteExistingDependencies", False)

        SetSynchronizationOption("Permission", "SelectAll", False)
        SetSynchronizationOption("Permission", "OverwriteExisting", False)
        SetSynchronizationOption("Permission", "OverwriteExistingDependencies", False)

        SetSynchronizationOption("SessionParameter", "SelectAll", False)
        SetSynchronizationOption("SessionParameter", "OverwriteExisting", False)
        SetSynchronizationOption("SessionParameter", "OverwriteExistingDependencies", False)

        SetSynchronizationOption("User", "SelectAll", False)
        SetSynchronizationOption("User", "OverwriteExisting", False)
        SetSynchronizationOption("User", "OverwriteExistingDependencies", False)
        SetSynchronizationOption("User", "IncludeSession", False)
        SetSynchronizationOption("User", "IncludeProfile", False)
        SetSynchronizationOption("User", "PreserveRoles", "1")
        SetSynchronizationOption("UserProfile", "SelectAll", False)
        SetSynchronizationOption("UserProfile", "OverwriteExisting", False)
        SetSynchronizationOption("UserProfile", "OverwriteExistingDependencies", False)

        SetSynchronizationOption("Role", "SelectAll", False)
        SetSynchronizationOption("Role", "OverwriteExisting", False)
        SetSynchronizationOption("Role", "OverwriteExistingDependencies", False)

        SetSynchronizationOption("Organization", "SelectAll", False)
        SetSynchronizationOption("Organization", "OverwriteExisting", False)
        SetSynchronizationOption("Organization", "OverwriteExistingDependencies", False)

        SetSynchronizationOption("Database", "SelectAll", False)
        SetSynchronizationOption("Database", "OverwriteExisting", False)
        SetSynchronizationOption("Database", "OverwriteExistingDependencies", False)
        SetSynchronizationOption("Database", "CopyThisConnection", False)
        SetSynchronizationOption("Database", "CopyConnectionString", False)

        SetSynchronizationOption("OrganizationSessionParameter", "SelectAll", False)
        SetSynchronizationOption("OrganizationSessionParameter", "OverwriteExisting", False)
        SetSynchronizationOption("OrganizationSessionParameter", "OverwriteExistingDependencies", False)

        'AppSettings
        SetSynchronizationOption("AppSettings", "CopyConnectionString", False)
        ' Together with the flag above, this block lists the same AppSettings flags, in the same
        ' order, that GenerateAppSettingsElement writes and LoadAppSettings reads; a new flag has
        ' to be added in all three places.
        SetSynchronizationOption("AppSettings", "CopyGeneralSettings", False)
        SetSynchronizationOption("AppSettings", "CopyUIFeatures", False)
        SetSynchronizationOption("AppSettings", "CopyReportingOptions", False)
        SetSynchronizationOption("AppSettings", "CopyReportingFeatures", False)
        SetSynchronizationOption("AppSettings", "CopySecuritySettings", False)
        SetSynchronizationOption("AppSettings", "MultipleOrganizations", False)
        SetSynchronizationOption("AppSettings", "UniqueReportFolderNames", False)
        SetSynchronizationOption("AppSettings", "CopySchedulerServiceSettings", False)
        SetSynchronizationOption("AppSettings", "CopySchedulingConfiguration", False)
        SetSynchronizationOption("AppSettings", "CopySMTPServerSettings", False)
        SetSynchronizationOption("AppSettings", "CopyEmailConfiguration", False)
        SetSynchronizationOption("AppSettings", "CopyArchiveConfiguration", False)
        SetSynchronizationOption("AppSettings", "CopyArchiveSettings", False)
        SetSynchronizationOption("AppSettings", "CopyEventLogDBConnection", False)
        SetSynchronizationOption("AppSettings", "CopyEventLogConfiguration", False)

    End Sub

    ''' <summary>
    ''' Returns False with a message for a missing file, unparsable XML or a document without a
    ''' SynchronizationPackage root. sPackageFilename is kept only after a successful parse. On
    ''' success the source IDs are copied from the root. LoadSynchronizationPackage then appends the
    ''' package's selection to alSelectedItems and dsSelectedItems, so Load expects an instance
    ''' whose dataset does not already hold tables for those types.
    ''' </summary>
    Public Function Load(ByVal sPackage As String, ByRef sMessage As String) As Boolean
        If System.IO.File.Exists(sPackage) = True Then
            Try
                xmlPackage = New Xml.XmlDocument
                xmlPackage.Load(sPackage)
                sPackageFilename = sPackage
            Catch ex As Exception
                sMessage = "Unable to load package file."
                Return False
            End Try

            ' A bare name evaluated on the document matches only the root element, so a package
            ' wrapped inside another element fails this test.
            Dim eleSyncPkg As XmlElement = xmlPackage.SelectSingleNode("SynchronizationPackage")
            If IsNothing(eleSyncPkg) = False Then
                SrcInstanceGUID = eleSyncPkg.GetAttribute("SrcInstanceGUID")
                SrcInstanceConnectionID = eleSyncPkg.GetAttribute("SrcConnectionID")
                SrcInstanceGroupID = eleSyncPkg.GetAttribute("SrcGroupID")
                ' A missing attribute leaves the current IsSimpleView untouched. A present value
                ' goes through CBool, so "True" and "False" as written by GenerateSynchPackageXML
                ' convert, while other text throws to the caller because this line is outside the
                ' Try.
                If IsNothing(eleSyncPkg.Attributes("IsSimpleView")) = False Then IsSimpleView = CBool(eleSyncPkg.GetAttribute("IsSimpleView"))
                Me.LoadSynchronizationPackage()
                Return True
            Else
                sMessage = "This is not a valid synchronization package."
                Return False
            End If
        Else
            sMessage = "Package file does not exists."
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes nothing when no package exists yet. The path goes straight to XmlDocument.Save, which
    ''' replaces an existing file of that name.
    ''' </summary>
    Public Sub Save(ByVal sPackage As String)
        If IsNothing(xmlPackage) = False Then
            xmlPackage.Save(sPackage)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds xmlPackage from scratch. The root carries the source IDs, assembly version and
    ''' IsSimpleView. It holds SelectedElements (the user's choice per type with its UI options),
    ''' Tasks (definitions filled by AddSynchDefinitionWithDependencies) and AppSettings. Anything
    ''' previously in xmlPackage, including destination attributes, is discarded.
    ''' </summary>
    Public Sub GenerateSynchPackageXML()
        Dim eleSyncPkg, eleSelectedElements, eleSourceTasks, eleItemSynchDef As System.Xml.XmlElement
        Dim sElementType As String
        Dim dtSelectedItemList As DataTable
        Dim rowItem As DataRow

        xmlPackage = New XmlDocument

        ' The element and attribute names written here are the ones Load, RunPackageFromAPI and
        ' the report look for, so renaming any of them stops packages already saved from being
        ' read.
        eleSyncPkg = xmlPackage.CreateElement("SynchronizationPackage")
        eleSyncPkg.SetAttribute("SrcInstanceGUID", SrcInstanceGUID)
        eleSyncPkg.SetAttribute("SrcConnectionID", SrcInstanceConnectionID)
        eleSyncPkg.SetAttribute("SrcGroupID", SrcInstanceGroupID)
        ' SrcVersion records the version of the executing assembly at generation time; no method
        ' here reads it back.
        eleSyncPkg.SetAttribute("SrcVersion", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)
        eleSyncPkg.SetAttribute("IsSimpleView", IsSimpleView.ToString())
        xmlPackage.AppendChild(eleSyncPkg)

        eleSelectedElements = xmlPackage.CreateElement("SelectedElements")
        eleSyncPkg.AppendChild(eleSelectedElements)

        ' Tasks starts empty and is filled only through AddSynchDefinitionWithDependencies, with
        ' one Task per element type.
        eleSourceTasks = xmlPackage.CreateElement("Tasks")
        eleSyncPkg.AppendChild(eleSourceTasks)

        ' Types are processed in alSelectedItems order. A type without a matching table in
        ' dsSelectedItems is skipped entirely and gets no Element entry.
        For Each sElementType In alSelectedItems
            dtSelectedItemList = dsSelectedItems.Tables(sElementType)
            If IsNothing(dtSelectedItemList) = False Then
                'Add source selected items
                Dim eleElement As XmlElement = xmlPackage.CreateElement("Element")
                eleElement.SetAttribute("Type", sElementType)
                ' UI options go on the Element entry so Load can restore the exact choices; the
                ' narrower destination options go on each Task through
                ' SaveDestinationSynchronizationOptions.
                Me.SaveUISynchronizationOptions(sElementType, eleElement)
                eleSelectedElements.AppendChild(eleElement)
                For Each rowItem In dtSelectedItemList.Rows
                    ' ElementID is stored as a string but converted with CInt here, so a
                    ' non-numeric ID throws and aborts generation. The definition and all its
                    ' dependencies are added to Tasks before the selection entry below is
                    ' appended.
                    Me.AddSynchDefinitionWithDependencies(sElementType, CInt(rowItem.Item("ElementID")), xmlPackage)

                    ' The selection entry is an element named after the type, e.g. <Report
                    ' ElementID="12"/>. LoadSelectedElements and the HTML report later read it by
                    ' that same type name.
                    eleItemSynchDef = xmlPackage.CreateElement(sElementType)
                    eleItemSynchDef.SetAttribute("ElementID", rowItem.Item("ElementID").ToString)
                    eleElement.AppendChild(eleItemSynchDef)
                Next
            End If
        Next

        ' AppSettings is always emitted, even when every Copy flag is False.
        ' GenerateAppSettingsElement fills in its flags and asks ahMetadata for the settings
        ' definition.
        Dim eleAppSettings As System.Xml.XmlElement = xmlPackage.CreateElement("AppSettings")
        eleSyncPkg.AppendChild(eleAppSettings)
        Me.GenerateAppSettingsElement(eleAppSettings, xmlPackage)
    End Sub

    Public Function GenerateSynchPackageXMLFromAPI(ByRef xmlPkg As XmlDocument, ByRef sMessage As String) As Boolean
        Dim eleProvidedTaskElement As XmlElement = xmlPkg.SelectSingleNode("SynchronizationPackage")

        If IsNothing(eleProvidedTaskElement) Then
            sMessage = "This is not a valid synchronization package XML."
            Return False
        End If

        Dim eleElementType, eleElement As XmlElement
        Dim attrElement As XmlAttribute
        Dim sElementType As String
        Dim dtSelectedElements As DataTable
        Dim rowElement As DataRow

        ' alSelectedItems is reset, but tables from earlier selections stay in dsSelectedItems.
        ' They are not written, because generation iterates only alSelectedItems.
        alSelectedItems.Clear()
        Dim alOrderOfElement As ArrayList = GetOrderOfElements()
        For Each sElementType In alOrderOfElement
            ' Only the first Element of each type is used; a second entry with the same Type is
            ' ignored.
            eleElementType = eleProvidedTaskElement.SelectSingleNode("SelectedElements/Element[@Type='" & sElementType & "']")
            If IsNothing(eleElementType) = False Then
                alSelectedItems.Add(sElementType)
                For Each attrElement In eleElementType.Attributes
                    ' The comparison ignores case, so "type" or "TYPE" is also skipped. Every
                    ' other attribute, known or not, is stored as a string option under
                    ' "<Type>_<Name>".
                    If attrElement.Name.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "type" Then Continue For
                    SetSynchronizationOption(sElementType, attrElement.Name, attrElement.Value)
                Next

                ' Clearing the rows makes a repeated call replace rather than merge the selection.
                ' ElementID is the table's primary key, so a duplicate ElementID in the provided
                ' XML makes Rows.Add throw.
                dtSelectedElements = GetSelectedItemsList(sElementType)
                dtSelectedElements.Rows.Clear()
                For Each eleElement In eleElementType.SelectNodes(sElementType)
                    rowElement = dtSelectedElements.NewRow
                    rowElement.Item("ElementID") = eleElement.GetAttribute("ElementID")
                    dtSelectedElements.Rows.Add(rowElement)
                Next
            End If
        Next

        ' AppSettings attributes are copied without filtering; only the flags
        ' GenerateAppSettingsElement knows are written back out.
        sElementType = "AppSettings"
        eleElementType = eleProvidedTaskElement.SelectSingleNode(sElementType)
        If IsNothing(eleElementType) = False Then
            For Each attrElement In eleElementType.Attributes
                SetSynchronizationOption(sElementType, attrElement.Name, attrElement.Value)
            Next
        End If

        ' Runs with the options just merged over the current ones; types whose options were not
        ' provided keep their existing values.
        Me.GenerateSynchPackageXML()
        Return True
    End Function

    ''' <summary>
    ''' UI entry point. It runs without calling VerifyAndSetDestinationAttributes, so the caller
    ''' must prepare xmlPackage and the destination attributes beforehand.
    ''' </summary>
    Public Function RunPackageFromUI() As Boolean
        Return Me.RunPackage()
    End Function

    ''' <summary>
    ''' Command-line flow. The results name is chosen first so that success and failure outputs
    ''' share it. After Load and verification, the four flags are stored as "True"/"False"
    ''' destination attributes, the package runs, and the HTML report is written whatever RunPackage
    ''' returns. A load or verification failure writes an Error XML file under that name instead.
    ''' </summary>
    Public Sub RunPackageFromCommandLine(ByVal sPackageFile As String, ByVal bNewConn As Boolean, ByVal sConnLabel As String, ByVal bOverwriteConn As Boolean, ByVal bNewOrg As Boolean, ByVal sGroupName As String, ByVal bOverwriteOrg As Boolean, ByVal sURL As String)
        Dim sResultsFileName As String = GetResultsFilename(sPackageFile)
        Dim sMessage As String = ""
        If Me.Load(sPackageFile, sMessage) = True Then
            ' Verification runs before the flags are added because it may itself set DatabaseID,
            ' GroupID and BaseURL on the same DestinationAttributeValue element.
            If VerifyAndSetDestinationAttributes(bNewConn, sConnLabel, bNewOrg, sGroupName, sURL, sMessage) = True Then
                Me.SetDestinationAttribute("OverwriteConnection", bOverwriteConn.ToString())
                Me.SetDestinationAttribute("OverwriteOrganization", bOverwriteOrg.ToString())
                Me.SetDestinationAttribute("NewConnection", bNewConn.ToString())
                Me.SetDestinationAttribute("NewOrganization", bNewOrg.ToString())
                Me.RunPackage()
                Me.ConvertXMLLogToHTML(sResultsFileName)
            Else
                Me.WriteErrorMessage(sResultsFileName, sMessage)
            End If
        Else
            Me.WriteErrorMessage(sResultsFileName, sMessage)
        End If
    End Sub

    Public Function RunPackageFromAPI(ByRef xmlPkg As XmlDocument, ByRef sMessage As String) As Boolean
        ' The caller's document becomes the working package by reference. The Date and
        ' BackupFolder attributes, and anything ahMetadata writes into xmlPackage during the run,
        ' therefore land in the caller's object.
        xmlPackage = xmlPkg

        If IsNothing(xmlPackage.SelectSingleNode("SynchronizationPackage")) = False Then
            Me.LoadSynchronizationPackage()
            ' With every argument empty, the document must already carry DatabaseID and GroupID in
            ' DestinationAttributeValue. BaseURL falls back to the instance setting when schedules
            ' are present.
            If VerifyAndSetDestinationAttributes(False, "", False, "", "", sMessage) = True Then
                Return Me.RunPackage()
            Else
                Return False
            End If
        Else
            sMessage = "This is not a valid synchronization package."
            Return False
        End If
    End Function

    ''' <summary>
    ''' Order matters: the Date stamp and metadata backup come first, then app settings, then
    ''' elements type by type. Exceptions from individual elements are swallowed so the remaining
    ''' ones still run. True therefore only means the settings step passed, not that every element
    ''' succeeded.
    ''' </summary>
    Private Function RunPackage() As Boolean
        Dim eleSyncPkg As XmlElement = xmlPackage.SelectSingleNode("SynchronizationPackage")
        ' DateTime.Now.ToString uses the current culture's format, and the HTML report shows this
        ' text as is.
        eleSyncPkg.SetAttribute("Date", System.DateTime.Now.ToString())

        BackupMetadata(eleSyncPkg)

        'Synch App Settings
        Dim eleAppSettings As XmlElement = eleSyncPkg.SelectSingleNode("AppSettings")

        ' A package without an AppSettings element skips the settings step and goes straight to
        ' the elements.
        If IsNothing(eleAppSettings) = False Then
            'The function synchronizes App settings.. if function returns true.. continue to other execution.. else return..
            ' basically if any thing fails while updating app settings.. we can not move ahead with other  work.. so if
            ' synchronization fails... return false 
            If DBInfo.SynchronizeAppSettingsForSynch(eleAppSettings, xmlPackage) = False Then
                Return False
            End If
        End If

        Dim sElementType As String
        Dim dtSelectedItemList As DataTable
        Dim rowItem As DataRow

        ' alSelectedItems order is the run order. For API-built packages it follows
        ' GetOrderOfElements; for loaded ones it follows the order of SelectedElements/Element in
        ' the file.
        For Each sElementType In alSelectedItems
            dtSelectedItemList = dsSelectedItems.Tables(sElementType)
            If IsNothing(dtSelectedItemList) = False Then
                For Each rowItem In dtSelectedItemList.Rows
                    ' A failure here affects only this element; the Catch discards the exception
                    ' without logging it.
                    Try
                        Me.DBInfo.SynchronizeElementWithDependencies(sElementType, rowItem.Item("ElementID").ToString, xmlPackage)
                    Catch ex As Exception
                    End Try
                Next
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns "" when nothing is loaded. Otherwise it derives a unique results name from
    ''' sFilename, which stays unchanged despite ByRef, and returns the HTML path that
    ''' ConvertXMLLogToHTML reports.
    ''' </summary>
    Public Function SaveResults(ByRef sFilename As String) As String
        If IsNothing(xmlPackage) = False Then
            Dim sResultsFileName As String = Me.GetResultsFilename(sFilename)
            Return Me.ConvertXMLLogToHTML(sResultsFileName)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Destination choices live in one DestinationAttributeValue element under the root, created on
    ''' first use; setting the same name again overwrites its value. The root must exist, or the
    ''' append throws.
    ''' </summary>
    Public Sub SetDestinationAttribute(ByVal sName As String, ByVal sValue As String)
        Dim eleAttributeValues As XmlElement = xmlPackage.SelectSingleNode("SynchronizationPackage/DestinationAttributeValue")
        If IsNothing(eleAttributeValues) = True Then
            eleAttributeValues = xmlPackage.CreateElement("DestinationAttributeValue")
            xmlPackage.SelectSingleNode("SynchronizationPackage").AppendChild(eleAttributeValues)
        End If
        eleAttributeValues.SetAttribute(sName, sValue)
    End Sub

    ''' <summary>
    ''' Returns "" when the element or attribute is missing. ConvertXMLLogToHTML passes this value
    ''' to CInt for DatabaseID and GroupID, so an empty result makes it fall into its Catch.
    ''' </summary>
    Private Function GetDestinationAttribute(ByVal sAttrName As String) As String
        Dim eleAttributeValues As XmlElement = xmlPackage.SelectSingleNode("SynchronizationPackage/DestinationAttributeValue")
        If IsNothing(eleAttributeValues) = False AndAlso IsNothing(eleAttributeValues.Attributes(sAttrName)) = False Then
            Return eleAttributeValues.Attributes(sAttrName).Value
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Get-or-create. The table is named after the type, has one string ElementID column as its
    ''' primary key and is registered in dsSelectedItems, so UI code and
    ''' GenerateSynchPackageXMLFromAPI share the same table on repeat calls.
    ''' </summary>
    Public Function GetSelectedItemsList(ByVal sElementType As String) As DataTable
        Dim dtSelectedItems As DataTable

        If dsSelectedItems.Tables.Contains(sElementType) = True Then
            dtSelectedItems = dsSelectedItems.Tables(sElementType)
        Else
            dtSelectedItems = New DataTable(sElementType)
            dtSelectedItems.Columns.Add("ElementID", GetType(System.String))
            Dim cols(0) As DataColumn
            cols(0) = dtSelectedItems.Columns("ElementID")
            dtSelectedItems.PrimaryKey = cols
            dsSelectedItems.Tables.Add(dtSelectedItems)
        End If

        Return dtSelectedItems
    End Function

#End Region

#Region "Private Class Helper Methods"

    'Section: Load Package XML to Package object
    '----------------------------------------------
    Private Sub LoadSynchronizationPackage()
        ' Rebuilds the in-memory selection from the package. Each SelectedElements/Element adds
        ' its Type to alSelectedItems, overrides options from its attributes and contributes a
        ' table of IDs; AppSettings flags are restored last. It appends rather than clears, and
        ' Tables.Add rejects a second table with the same name. Each Type may therefore appear
        ' only once, and the dataset must not already hold it.
        Dim eleSyncPkg As XmlElement = xmlPackage.SelectSingleNode("SynchronizationPackage")
        Dim eleSrcElement, eleItem As XmlElement
        Dim dtSelectedItems As DataTable

        ' Element order in the file becomes alSelectedItems order, and therefore the
        ' synchronization order in RunPackage.
        For Each eleSrcElement In eleSyncPkg.SelectNodes("SelectedElements/Element")
            alSelectedItems.Add(eleSrcElement.GetAttribute("Type"))
            Me.LoadUISynchronizationOptions(eleSrcElement.GetAttribute("Type"), eleSrcElement)

            dtSelectedItems = Me.LoadSelectedElements(eleSrcElement)
            dsSelectedItems.Tables.Add(dtSelectedItems)
        Next

        eleItem = eleSyncPkg.SelectSingleNode("AppSettings")
        If IsNothing(eleItem) = False Then Me.LoadAppSettings(eleItem)
    End Sub

    ''' <summary>
    ''' Reads the child elements named after the Type, e.g. &lt;Object ElementID="5"/&gt; under an
    ''' Object entry. The primary key is set after the rows are added, so duplicate IDs make that
    ''' assignment throw. An Element with no children yields an empty keyed table.
    ''' </summary>
    Private Function LoadSelectedElements(ByRef eleItem As XmlElement) As DataTable
        Dim sElementType As String = eleItem.GetAttribute("Type")
        Dim dtSelectedItem As New DataTable(sElementType)
        dtSelectedItem.Columns.Add("ElementID", GetType(System.String))
        Dim rowElement As DataRow
        Dim eleElement As XmlElement

        For Each eleElement In eleItem.SelectNodes(sElementType)
            rowElement = dtSelectedItem.NewRow
            rowElement.Item("ElementID") = eleElement.GetAttribute("ElementID")
            dtSelectedItem.Rows.Add(rowElement)
        Next

        Dim cols(0) As DataColumn
        cols(0) = dtSelectedItem.Columns("ElementID")
        dtSelectedItem.PrimaryKey = cols

        Return dtSelectedItem
    End Function

    'Section: Create Source Synchronization Definition XML from metadata or load tasks based on provided task XML
    '------------------------------------------------------------------------------------------------------------
    Private Sub AddSynchDefinitionWithDependencies(ByVal sElement As String, ByVal ElementID As Integer, ByRef xmlDoc As XmlDocument)
        ' Adds one definition to the Task for its type, then recurses through its
        ' Dependencies/Dependency and Attributes/Attribute references. A Task is created on first
        ' need, capturing the destination options at that moment. Because a definition is appended
        ' before its references are walked, and the ElementID lookup below skips repeats, shared
        ' or circular references are fetched once. Example: Report 7 depending on Folder 3 creates
        ' the Report task and adds Report 7, then creates the Folder task and adds Folder 3.
        Dim eleTasks As XmlElement = xmlDoc.SelectSingleNode("SynchronizationPackage/Tasks")
        Dim eleTask As XmlElement = eleTasks.SelectSingleNode("Task[@Type='" + sElement + "']")

        If IsNothing(eleTask) = True Then
            eleTask = xmlDoc.CreateElement("Task")
            eleTask.SetAttribute("Type", sElement)

            'add destination synchronization options
            Me.SaveDestinationSynchronizationOptions(sElement, eleTask)

            'Add new task element to Tasks element.
            eleTasks.AppendChild(eleTask)
        End If

        ' The lookup uses the ElementID attribute on the definition ahMetadata returned, compared
        ' with the integer's text, e.g. "7".
        Dim eleSynchDef As XmlElement = eleTask.SelectSingleNode(sElement + "[@ElementID='" + ElementID.ToString + "']")

        If IsNothing(eleSynchDef) = True Then
            Try
                ' A failed fetch is swallowed and leaves eleSynchDef Nothing, so the element and
                ' its references are left out; a newly created Task stays in place.
                eleSynchDef = Me.DBInfo.GetElementDefinitionForSynch(sElement, ElementID, xmlDoc)
            Catch ex As Exception
            End Try

            If IsNothing(eleSynchDef) = False Then
                'Add element to the task XML
                eleTask.AppendChild(eleSynchDef)

                Dim eleDependency As XmlElement
                For Each eleDependency In eleSynchDef.SelectNodes("Dependencies/Dependency")
                    ' Reference IDs go through CInt, so a non-numeric ID attribute throws out of
                    ' the whole generation. Types reached this way need no entry in
                    ' alSelectedItems to be included.
                    Me.AddSynchDefinitionWithDependencies(eleDependency.GetAttribute("Type"), CInt(eleDependency.GetAttribute("ID")), xmlDoc)
                Next

                Dim eleAttribute As XmlElement
                For Each eleAttribute In eleSynchDef.SelectNodes("Attributes/Attribute")
                    Me.AddSynchDefinitionWithDependencies(eleAttribute.GetAttribute("Type"), CInt(eleAttribute.GetAttribute("ID")), xmlDoc)
                Next
            End If
        End If
    End Sub

    'Section: Synchronization Options Methods
    '--------------------------------------------------
    Private Sub SaveUISynchronizationOptions(ByVal sElement As String, ByRef eleOptions As XmlElement)
        'Save general options
        eleOptions.SetAttribute("SelectAll", Me.GetSynchronizationOption(sElement, "SelectAll").ToString())
        ' Writes the options as chosen in the UI onto the SelectedElements entry: the three
        ' general flags for every type, plus type-specific ones. Every option read must exist in
        ' SynchronizationOptions, since ToString is called on its value.
        ' LoadUISynchronizationOptions is the reverse, except that it does not read Database
        ' options back.
        eleOptions.SetAttribute("OverwriteExisting", Me.GetSynchronizationOption(sElement, "OverwriteExisting").ToString())
        eleOptions.SetAttribute("OverwriteExistingDependencies", Me.GetSynchronizationOption(sElement, "OverwriteExistingDependencies").ToString())

        'Save element specific options
        Select Case sElement
            ' Cases without statements, here and in the two sibling methods, add nothing beyond
            ' the three general flags.
            Case "Report"
                eleOptions.SetAttribute("IncludeSchedules", Me.GetSynchronizationOption(sElement, "IncludeSchedules").ToString())
                eleOptions.SetAttribute("IncludeSubscribers", Me.GetSynchronizationOption(sElement, "IncludeSubscribers").ToString())
                eleOptions.SetAttribute("IncludeArchives", Me.GetSynchronizationOption(sElement, "IncludeArchives").ToString())
                eleOptions.SetAttribute("PreserveOwner", Me.GetSynchronizationOption(sElement, "PreserveOwner").ToString())
                eleOptions.SetAttribute("PreserveFolder", Me.GetSynchronizationOption(sElement, "PreserveFolder").ToString())
            Case "Folder"
                eleOptions.SetAttribute("IncludeAccessRights", Me.GetSynchronizationOption(sElement, "IncludeAccessRights").ToString())
                eleOptions.SetAttribute("PreserveOwner", Me.GetSynchronizationOption(sElement, "PreserveOwner").ToString())
                eleOptions.SetAttribute("PreserveFolder", Me.GetSynchronizationOption(sElement, "PreserveFolder").ToString())
            Case "Database"
                eleOptions.SetAttribute("CopyThisConnection", Me.GetSynchronizationOption(sElement, "CopyThisConnection").ToString())
                eleOptions.SetAttribute("CopyConnectionString", Me.GetSynchronizationOption(sElement, "CopyConnectionString").ToString())
            Case "Object"
                eleOptions.SetAttribute("IncludeLinks", Me.GetSynchronizationOption(sElement, "IncludeLinks").ToString())
                eleOptions.SetAttribute("IncludeAccessRights", Me.GetSynchronizationOption(sElement, "IncludeAccessRights").ToString())
                eleOptions.SetAttribute("PreserveCategories", Me.GetSynchronizationOption(sElement, "PreserveCategories").ToString())
                eleOptions.SetAttribute("DeleteUnmatched", Me.GetSynchronizationOption(sElement, "DeleteUnmatched").ToString())
            Case "Relation"
            Case "CascadeFilter"
            Case "Class"
            Case "DataFormat"
            Case "ObjectParameter"
            Case "ColumnLink"
            Case "Category"
            Case "ReportSchedule"
            Case "Permission"
            Case "SessionParameter"
            Case "User"
                eleOptions.SetAttribute("IncludeSession", Me.GetSynchronizationOption(sElement, "IncludeSession").ToString())
                eleOptions.SetAttribute("IncludeProfile", Me.GetSynchronizationOption(sElement, "IncludeProfile").ToString())
                eleOptions.SetAttribute("PreserveRoles", Me.GetSynchronizationOption(sElement, "PreserveRoles").ToString())
            Case "Role"
            Case "Organization"
            Case "OrganizationSessionParameter"
        End Select
    End Sub

    ''' <summary>
    ''' Writes the options the destination applies onto a Task's SynchronizationOptions child,
    ''' reusing that child if it exists. Unlike the UI copy, it omits SelectAll. Report tasks lack
    ''' IncludeSubscribers, which goes on ReportSchedule tasks instead.
    ''' </summary>
    Private Sub SaveDestinationSynchronizationOptions(ByVal sElement As String, ByRef eleTask As XmlElement)
        'Check if options element exists
        Dim eleOption As XmlElement = eleTask.SelectSingleNode("SynchronizationOptions")
        If IsNothing(eleOption) Then
            eleOption = eleTask.OwnerDocument.CreateElement("SynchronizationOptions")
            eleTask.AppendChild(eleOption)
        End If

        'Save general options
        eleOption.SetAttribute("OverwriteExisting", Me.GetSynchronizationOption(sElement, "OverwriteExisting").ToString())
        eleOption.SetAttribute("OverwriteExistingDependencies", Me.GetSynchronizationOption(sElement, "OverwriteExistingDependencies").ToString())

        'Save element specific options
        Select Case sElement
            Case "Report"
                eleOption.SetAttribute("IncludeSchedules", Me.GetSynchronizationOption(sElement, "IncludeSchedules").ToString())
                eleOption.SetAttribute("IncludeArchives", Me.GetSynchronizationOption(sElement, "IncludeArchives").ToString())
                eleOption.SetAttribute("PreserveOwner", Me.GetSynchronizationOption(sElement, "PreserveOwner").ToString())
                eleOption.SetAttribute("PreserveFolder", Me.GetSynchronizationOption(sElement, "PreserveFolder").ToString())
            Case "Folder"
                eleOption.SetAttribute("IncludeAccessRights", Me.GetSynchronizationOption(sElement, "IncludeAccessRights").ToString())
                eleOption.SetAttribute("PreserveOwner", Me.GetSynchronizationOption(sElement, "PreserveOwner").ToString())
                eleOption.SetAttribute("PreserveFolder", Me.GetSynchronizationOption(sElement, "PreserveFolder").ToString())
            Case "Database"
                eleOption.SetAttribute("CopyThisConnection", Me.GetSynchronizationOption(sElement, "CopyThisConnection").ToString())
                eleOption.SetAttribute("CopyConnectionString", Me.GetSynchronizationOption(sElement, "CopyConnectionString").ToString())
            Case "Object"
                eleOption.SetAttribute("IncludeLinks", Me.GetSynchronizationOption(sElement, "IncludeLinks").ToString())
                eleOption.SetAttribute("IncludeAccessRights", Me.GetSynchronizationOption(sElement, "IncludeAccessRights").ToString())
                eleOption.SetAttribute("PreserveCategories", Me.GetSynchronizationOption(sElement, "PreserveCategories").ToString())
                eleOption.SetAttribute("DeleteUnmatched", Me.GetSynchronizationOption(sElement, "DeleteUnmatched").ToString())
            Case "Relation"
            Case "CascadeFilter"
            Case "Class"
            Case "DataFormat"
            Case "ObjectParameter"
            Case "ColumnLink"
            Case "Category"
            Case "ReportSchedule"
                ' ReportSchedule has no options of its own; its subscriber flag is the
                ' Report-level IncludeSubscribers, so the Report setting governs both.
                eleOption.SetAttribute("IncludeSubscribers", Me.GetSynchronizationOption("Report", "IncludeSubscribers").ToString())
            Case "Permission"
            Case "SessionParameter"
            Case "User"
                eleOption.SetAttribute("IncludeSession", Me.GetSynchronizationOption(sElement, "IncludeSession").ToString())
                eleOption.SetAttribute("IncludeProfile", Me.GetSynchronizationOption(sElement, "IncludeProfile").ToString())
                eleOption.SetAttribute("PreserveRoles", Me.GetSynchronizationOption(sElement, "PreserveRoles").ToString())
            Case "Role"
            Case "Organization"
            Case "OrganizationSessionParameter"
        End Select
    End Sub

    Private Sub LoadUISynchronizationOptions(ByVal sElement As String, ByVal eleOptions As XmlElement)
        'Set general options
        If IsNothing(eleOptions.Attributes("SelectAll")) = False Then Me.SetSynchronizationOption(sElement, "SelectAll", CBool(eleOptions.Attributes("SelectAll").Value))
        ' Together with the SelectAll line above, restores options only for attributes that are
        ' present and leaves the others as they were. Flags go through CBool and Preserve* values
        ' through CInt, so any other text throws out of Load. Database options are written by
        ' SaveUISynchronizationOptions but not restored here.
        If IsNothing(eleOptions.Attributes("OverwriteExisting")) = False Then Me.SetSynchronizationOption(sElement, "OverwriteExisting", CBool(eleOptions.Attributes("OverwriteExisting").Value))
        If IsNothing(eleOptions.Attributes("OverwriteExistingDependencies")) = False Then Me.SetSynchronizationOption(sElement, "OverwriteExistingDependencies", CBool(eleOptions.Attributes("OverwriteExistingDependencies").Value))

        'Set element specific options
        Select Case sElement
            Case "Report"
                If IsNothing(eleOptions.Attributes("IncludeSchedules")) = False Then Me.SetSynchronizationOption(sElement, "IncludeSchedules", CBool(eleOptions.Attributes("IncludeSchedules").Value))
                If IsNothing(eleOptions.Attributes("IncludeSubscribers")) = False Then Me.SetSynchronizationOption(sElement, "IncludeSubscribers", CBool(eleOptions.Attributes("IncludeSubscribers").Value))
                If IsNothing(eleOptions.Attributes("IncludeArchives")) = False Then Me.SetSynchronizationOption(sElement, "IncludeArchives", CBool(eleOptions.Attributes("IncludeArchives").Value))
                If IsNothing(eleOptions.Attributes("PreserveOwner")) = False Then Me.SetSynchronizationOption(sElement, "PreserveOwner", CInt(eleOptions.Attributes("PreserveOwner").Value))
                If IsNothing(eleOptions.Attributes("PreserveFolder")) = False Then Me.SetSynchronizationOption(sElement, "PreserveFolder", CInt(eleOptions.Attributes("PreserveFolder").Value))
            Case "Folder"
                If IsNothing(eleOptions.Attributes("IncludeAccessRights")) = False Then Me.SetSynchronizationOption(sElement, "IncludeAccessRights", CBool(eleOptions.Attributes("IncludeAccessRights").Value))
                If IsNothing(eleOptions.Attributes("PreserveOwner")) = False Then Me.SetSynchronizationOption(sElement, "PreserveOwner", CInt(eleOptions.Attributes("PreserveOwner").Value))
                If IsNothing(eleOptions.Attributes("PreserveFolder")) = False Then Me.SetSynchronizationOption(sElement, "PreserveFolder", CInt(eleOptions.Attributes("PreserveFolder").Value))
            Case "Database"
            Case "Object"
                If IsNothing(eleOptions.Attributes("IncludeLinks")) = False Then Me.SetSynchronizationOption(sElement, "IncludeLinks", CBool(eleOptions.Attributes("IncludeLinks").Value))
                If IsNothing(eleOptions.Attributes("IncludeAccessRights")) = False Then Me.SetSynchronizationOption(sElement, "IncludeAccessRights", CBool(eleOptions.Attributes("IncludeAccessRights").Value))
                If IsNothing(eleOptions.Attributes("PreserveCategories")) = False Then Me.SetSynchronizationOption(sElement, "PreserveCategories", CInt(eleOptions.Attributes("PreserveCategories").Value))
                If IsNothing(eleOptions.Attributes("DeleteUnmatched")) = False Then Me.SetSynchronizationOption(sElement, "DeleteUnmatched", CBool(eleOptions.Attributes("DeleteUnmatched").Value))
            Case "Relation"
            Case "CascadeFilter"
            Case "Class"
            Case "DataFormat"
            Case "ObjectParameter"
            Case "ColumnLink"
            Case "Category"
            Case "ReportSchedule"
            Case "Permission"
            Case "SessionParameter"
            Case "User"
                If IsNothing(eleOptions.Attributes("IncludeSession")) = False Then Me.SetSynchronizationOption(sElement, "IncludeSession", CBool(eleOptions.Attributes("IncludeSession").Value))
                If IsNothing(eleOptions.Attributes("IncludeProfile")) = False Then Me.SetSynchronizationOption(sElement, "IncludeProfile", CBool(eleOptions.Attributes("IncludeProfile").Value))
                ' PreserveRoles comes back as an Integer, although its default is the string "1";
                ' both print as "1" when saved again.
                If IsNothing(eleOptions.Attributes("PreserveRoles")) = False Then Me.SetSynchronizationOption(sElement, "PreserveRoles", CInt(eleOptions.Attributes("PreserveRoles").Value))
            Case "Role"
            Case "Organization"
            Case "OrganizationSessionParameter"
        End Select
    End Sub

    ''' <summary>
    ''' Keys are formed as Element + "_" + Option and a missing key returns Nothing. Callers that
    ''' call ToString on the result therefore need the key seeded by LoadDefaultValues or a load.
    ''' </summary>
    Public Function GetSynchronizationOption(ByVal sElement As String, ByVal sOptionName As String) As Object
        Dim sOptionKey As String = sElement + "_" + sOptionName
        Return Me.SynchronizationOptions(sOptionKey)
    End Function

    ''' <summary>
    ''' Stores the value as given, whatever its type, so Booleans, integers and strings coexist in
    ''' the table.
    ''' </summary>
    Public Sub SetSynchronizationOption(ByVal sElement As String, ByVal sOptionName As String, ByVal sValue As Object)
        Dim sOptionKey As String = sElement + "_" + sOptionName
        Me.SynchronizationOptions(sOptionKey) = sValue
    End Sub

    ''' <summary>
    ''' Produces a one-element Error document carrying ErrorMessage for command-line failures. Any
    ''' exception while building or saving it is swallowed, so a failed write leaves neither a file
    ''' nor a trace.
    ''' </summary>
    Private Sub WriteErrorMessage(ByVal sFilename As String, ByVal sMessage As String)
        Try
            Dim xmlDoc As New XmlDocument()
            Dim eleRoot As XmlElement = xmlDoc.CreateElement("Error")
            eleRoot.SetAttribute("ErrorMessage", sMessage)
            xmlDoc.AppendChild(eleRoot)
            ' Written beside the results of a run: the log folder, the results name, ".xml".
            xmlDoc.Save(ahUtility.GetInstancePhysicalPath() & FileManager.GetLogFolder(ahUtility.GetInstancePhysicalPath()) & sFilename & ".xml")
        Catch ex As Exception
        End Try
    End Sub


    'Section: Package Run Methods
    '--------------------------------------------------
    Private Function VerifyAndSetDestinationAttributes(ByVal bNewConn As Boolean, ByVal sConnLabel As String, ByVal bNewOrg As Boolean, ByVal GroupName As String, ByVal sURL As String, ByRef sMessage As String) As Boolean
        ' Checks and fills the destination side in three stages: connection, organization, base
        ' URL. Each stage either stores a value in DestinationAttributeValue or returns False with
        ' a message. Later stages are skipped on the first failure, while attributes set earlier
        ' remain. Explicit arguments win over values already in the package. Non-numeric
        ' DatabaseID or GroupID text makes CInt throw rather than return False.
        Dim settings As DatabaseContext = New DatabaseContext()
        settings.Init()

        'Verify and set Database connection
        If bNewConn = True Then
            'If new connection is to be created then existing connection can not be overwritten
            Me.SetDestinationAttribute("DatabaseID", "0")
        Else
            ' Existing-connection branch: a given label is looked up among the source connections;
            ' otherwise the package's own DatabaseID is checked.
            Dim bConnectionFound As Boolean = False
            Dim settingsDbCon As DatabaseConnection
            'Destinationa connection is to be defined as properties and not based on destinationattributevalues element
            If String.IsNullOrEmpty(sConnLabel) = False Then
                Dim sConnID As String = ""
                'Database connection label is defined.. find the connection id based on the label and set the attribute value in memory
                For Each settingsDbCon In settings.SourceConnections
                    ' Labels are compared case-insensitively and the loop has no Exit For, so when
                    ' two connections share a label the last one listed wins.
                    If settingsDbCon.Label.ToLower(System.Globalization.CultureInfo.InvariantCulture) = sConnLabel.ToLower(System.Globalization.CultureInfo.InvariantCulture) Then
                        sConnID = settingsDbCon.ID
                        bConnectionFound = True
                    End If
                Next

                If bConnectionFound = False Then
                    sMessage = "Database Connection was not found in the database."
                    Return False
                Else
                    SetDestinationAttribute("DatabaseID", sConnID)
                End If
            Else
                'Database connection is to be determined based on attributes present in destinationattributevalues element 
                Dim eleAttributeValues As XmlElement = xmlPackage.SelectSingleNode("SynchronizationPackage/DestinationAttributeValue")
                If IsNothing(eleAttributeValues) = True OrElse IsNothing(eleAttributeValues.Attributes("DatabaseID")) = True Then
                    sMessage = "Database Connection was not defined."
                    Return False
                Else
                    Dim sDestDBID As String = eleAttributeValues.Attributes("DatabaseID").Value
                    ' An ID of 0 or less is accepted without lookup, matching the "0" stored for a
                    ' new connection. For example, DatabaseID "0" passes straight through, while
                    ' "12" must equal some connection's ID.
                    If CInt(sDestDBID) > 0 Then
                        For Each settingsDbCon In settings.SourceConnections
                            If settingsDbCon.ID = sDestDBID Then
                                bConnectionFound = True
                                Exit For
                            End If
                        Next
                        If bConnectionFound = False Then
                            sMessage = "Database Connection was not found in the database."
                            Return False
                        End If
                    End If
                End If
            End If
        End If

        'Verify and set organization information
        If bNewOrg = True Then
            'If new organization is to be created then existing organization can not be overwritten
            'Check if app features.. multiple organization is turned on
            Dim eleAppFeatures As XmlElement = xmlPackage.SelectSingleNode("//AppSettings/Setting/AdHoc/AppFeatures")
            ' A new organization needs multiple organizations enabled. If the package carries the
            ' AppFeatures Organizations setting, only the value "false" (in any case) blocks.
            ' Otherwise the instance's own setting must read "true", compared case-insensitively.
            If IsNothing(eleAppFeatures) = False AndAlso IsNothing(eleAppFeatures.Attributes("Organizations")) = False Then
                If eleAppFeatures.GetAttribute("Organizations").ToLower = "false" Then
                    sMessage = "A new organization cannot be added using this package as support for multiple organizations will be disabled with this package."
                    Return False
                End If
            Else
                Dim sDestOrg As String = mySettings.GetAdHocSetting("Organizations", "AppFeatures")
                If sDestOrg.ToLower <> "true" Then
                    sMessage = "A new organization cannot be added using this package as support for multiple organizations is disabled for this instance."
                    Return False
                End If
            End If
            ' GroupID "0" follows the same convention as DatabaseID for a new connection, and the
            ' GroupID check further down accepts it without a lookup.
            Me.SetDestinationAttribute("GroupID", "0")
        Else
            Dim bGroupFound As Boolean = False

            ' The group list is fetched once and serves both the name lookup and the ID check.
            Dim dtGroups As DataTable = Me.DBInfo.GetUserGroups("", "no_role", "")
            Dim dr As DataRow
            'Destination organization is to be defined as properties and not based on destinationattributevalues element
            If String.IsNullOrEmpty(GroupName) = False Then
                ' Unlike the connection label loop, Exit For makes the first name match win.
                bGroupFound = False
                Dim sGroupID As String = ""
                For Each dr In dtGroups.Rows
                    If dr.Item("GroupName").ToString().ToLower(System.Globalization.CultureInfo.InvariantCulture) = GroupName.ToLower(System.Globalization.CultureInfo.InvariantCulture) Then
                        sGroupID = CStr(dr.Item("GroupID"))
                        bGroupFound = True
                        Exit For
                    End If
                Next

                If bGroupFound = False Then
                    sMessage = "Organization was not found in the database."
                    Return False
                Else
                    Me.SetDestinationAttribute("GroupID", sGroupID)
                End If
            Else
                Dim eleAttributeValues As XmlElement = xmlPackage.SelectSingleNode("SynchronizationPackage/DestinationAttributeValue")
                If IsNothing(eleAttributeValues) = True OrElse IsNothing(eleAttributeValues.Attributes("GroupID")) = True Then
                    sMessage = "Organization was not defined."
                    Return False
                Else
                    bGroupFound = False
                    Dim sDestGroupId As String = eleAttributeValues.Attributes("GroupID").Value
                    ' As with DatabaseID, a value of 0 or less skips the lookup, and a positive
                    ' value must match a GroupID in the fetched rows.
                    If CInt(sDestGroupId) > 0 Then
                        For Each dr In dtGroups.Rows
                            If dr.Item("GroupID") = sDestGroupId Then
                                bGroupFound = True
                                Exit For
                            End If
                        Next

                        If bGroupFound = False Then
                            sMessage = "Organization was not found in the database."
                            Return False
                        End If
                    End If
                End If
            End If
        End If

        'Verify and set BaseUrl
        If String.IsNullOrEmpty(sURL) Then
            ' The base URL is checked only when no URL is passed and the package holds at least
            ' one ReportSchedule definition under Tasks; packages without schedules pass with no
            ' BaseURL at all.
            Dim sElementType As String = "ReportSchedule"
            Dim xlScheduleList As XmlNodeList = Me.xmlPackage.SelectNodes("SynchronizationPackage/Tasks/Task[@Type='" + sElementType + "']/" + sElementType)

            'Check for schedules as base url is only required if there are schedules..
            If xlScheduleList.Count > 0 Then
                Dim eleAttributeValues As XmlElement = xmlPackage.SelectSingleNode("SynchronizationPackage/DestinationAttributeValue")
                Dim sAppBaseURL As String

                ' A BaseURL already in the package is kept. Otherwise the instance's AppPath is
                ' used, and an empty AppPath fails verification because schedules need it.
                If IsNothing(eleAttributeValues) = True OrElse IsNothing(eleAttributeValues.Attributes("BaseURL")) = True Then
                    'Check if application base URL is set
                    sAppBaseURL = mySettings.AppPath

                    If String.IsNullOrEmpty(sAppBaseURL) Then
                        sMessage = "Application Base URL was not defined. Base URL is required to synchronize schedules."
                        Return False
                    Else
                        Me.SetDestinationAttribute("BaseURL", sAppBaseURL)
                    End If
                End If
            End If
        Else
            ' An explicit URL always overwrites any BaseURL the package carries, whether or not
            ' schedules are present.
            Me.SetDestinationAttribute("BaseURL", sURL)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes the AppSettings flags in the order LoadDefaultValues seeds them, then hands the
    ''' element and document to ahMetadata to add the settings definition.
    ''' </summary>
    Private Sub GenerateAppSettingsElement(ByRef eleAppSettings As XmlElement, ByRef xmlDoc As XmlDocument)
        'Save general options
        eleAppSettings.SetAttribute("CopyConnectionString", Me.GetSynchronizationOption("AppSettings", "CopyConnectionString").ToString())
        eleAppSettings.SetAttribute("CopyGeneralSettings", Me.GetSynchronizationOption("AppSettings", "CopyGeneralSettings").ToString())
        eleAppSettings.SetAttribute("CopyUIFeatures", Me.GetSynchronizationOption("AppSettings", "CopyUIFeatures").ToString())
        eleAppSettings.SetAttribute("CopyReportingOptions", Me.GetSynchronizationOption("AppSettings", "CopyReportingOptions").ToString())
        eleAppSettings.SetAttribute("CopyReportingFeatures", Me.GetSynchronizationOption("AppSettings", "CopyReportingFeatures").ToString())
        eleAppSettings.SetAttribute("CopySecuritySettings", Me.GetSynchronizationOption("AppSettings", "CopySecuritySettings").ToString())
        eleAppSettings.SetAttribute("MultipleOrganizations", Me.GetSynchronizationOption("AppSettings", "MultipleOrganizations").ToString())
        eleAppSettings.SetAttribute("UniqueReportFolderNames", Me.GetSynchronizationOption("AppSettings", "UniqueReportFolderNames").ToString())
        eleAppSettings.SetAttribute("CopySchedulerServiceSettings", Me.GetSynchronizationOption("AppSettings", "CopySchedulerServiceSettings").ToString())
        eleAppSettings.SetAttribute("CopySchedulingConfiguration", Me.GetSynchronizationOption("AppSettings", "CopySchedulingConfiguration").ToString())
        eleAppSettings.SetAttribute("CopySMTPServerSettings", Me.GetSynchronizationOption("AppSettings", "CopySMTPServerSettings").ToString())
        eleAppSettings.SetAttribute("CopyEmailConfiguration", Me.GetSynchronizationOption("AppSettings", "CopyEmailConfiguration").ToString())
        eleAppSettings.SetAttribute("CopyArchiveConfiguration", Me.GetSynchronizationOption("AppSettings", "CopyArchiveConfiguration").ToString())
        eleAppSettings.SetAttribute("CopyArchiveSettings", Me.GetSynchronizationOption("AppSettings", "CopyArchiveSettings").ToString())
        eleAppSettings.SetAttribute("CopyEventLogDBConnection", Me.GetSynchronizationOption("AppSettings", "CopyEventLogDBConnection").ToString())
        eleAppSettings.SetAttribute("CopyEventLogConfiguration", Me.GetSynchronizationOption("AppSettings", "CopyEventLogConfiguration").ToString())
        DBInfo.GetAppSettingsDefinitionForSynch(eleAppSettings, xmlDoc)
    End Sub

    Private Sub LoadAppSettings(ByRef eleAppSettings As XmlElement)
        'Set general options
        If IsNothing(eleAppSettings.Attributes("CopyConnectionString")) = False Then Me.SetSynchronizationOption("AppSettings", "CopyConnectionString", CBool(eleAppSettings.Attributes("CopyConnectionString").Value))
        ' Together with the first line above, this is the reverse of GenerateAppSettingsElement.
        ' Each flag present is parsed with CBool, so "True"/"False" round-trip while other text
        ' throws; absent flags keep their current values.
        If IsNothing(eleAppSettings.Attributes("CopyGeneralSettings")) = False Then Me.SetSynchronizationOption("AppSettings", "CopyGeneralSettings", CBool(eleAppSettings.Attributes("CopyGeneralSettings").Value))
        If IsNothing(eleAppSettings.Attributes("CopyUIFeatures")) = False Then Me.SetSynchronizationOption("AppSettings", "CopyUIFeatures", CBool(eleAppSettings.Attributes("CopyUIFeatures").Value))
        If IsNothing(eleAppSettings.Attributes("CopyReportingOptions")) = False Then Me.SetSynchronizationOption("AppSettings", "CopyReportingOptions", CBool(eleAppSettings.Attributes("CopyReportingOptions").Value))
        If IsNothing(eleAppSettings.Attributes("CopyReportingFeatures")) = False Then Me.SetSynchronizationOption("AppSettings", "CopyReportingFeatures", CBool(eleAppSettings.Attributes("CopyReportingFeatures").Value))
        If IsNothing(eleAppSettings.Attributes("CopySecuritySettings")) = False Then Me.SetSynchronizationOption("AppSettings", "CopySecuritySettings", CBool(eleAppSettings.Attributes("CopySecuritySettings").Value))
        If IsNothing(eleAppSettings.Attributes("MultipleOrganizations")) = False Then Me.SetSynchronizationOption("AppSettings", "MultipleOrganizations", CBool(eleAppSettings.Attributes("MultipleOrganizations").Value))
        If IsNothing(eleAppSettings.Attributes("UniqueReportFolderNames")) = False Then Me.SetSynchronizationOption("AppSettings", "UniqueReportFolderNames", CBool(eleAppSettings.Attributes("UniqueReportFolderNames").Value))
        If IsNothing(eleAppSettings.Attributes("CopySchedulerServiceSettings")) = False Then Me.SetSynchronizationOption("AppSettings", "CopySchedulerServiceSettings", CBool(eleAppSettings.Attributes("CopySchedulerServiceSettings").Value))
        If IsNothing(eleAppSettings.Attributes("CopySchedulingConfiguration")) = False Then Me.SetSynchronizationOption("AppSettings", "CopySchedulingConfiguration", CBool(eleAppSettings.Attributes("CopySchedulingConfiguration").Value))
        If IsNothing(eleAppSettings.Attributes("CopySMTPServerSettings")) = False Then Me.SetSynchronizationOption("AppSettings", "CopySMTPServerSettings", CBool(eleAppSettings.Attributes("CopySMTPServerSettings").Value))
        If IsNothing(eleAppSettings.Attributes("CopyEmailConfiguration")) = False Then Me.SetSynchronizationOption("AppSettings", "CopyEmailConfiguration", CBool(eleAppSettings.Attributes("CopyEmailConfiguration").Value))
        If IsNothing(eleAppSettings.Attributes("CopyArchiveConfiguration")) = False Then Me.SetSynchronizationOption("AppSettings", "CopyArchiveConfiguration", CBool(eleAppSettings.Attributes("CopyArchiveConfiguration").Value))
        If IsNothing(eleAppSettings.Attributes("CopyArchiveSettings")) = False Then Me.SetSynchronizationOption("AppSettings", "CopyArchiveSettings", CBool(eleAppSettings.Attributes("CopyArchiveSettings").Value))
        If IsNothing(eleAppSettings.Attributes("CopyEventLogDBConnection")) = False Then Me.SetSynchronizationOption("AppSettings", "CopyEventLogDBConnection", CBool(eleAppSettings.Attributes("CopyEventLogDBConnection").Value))
        If IsNothing(eleAppSettings.Attributes("CopyEventLogConfiguration")) = False Then Me.SetSynchronizationOption("AppSettings", "CopyEventLogConfiguration", CBool(eleAppSettings.Attributes("CopyEventLogConfiguration").Value))
    End Sub

    'Section : Backup Destination Metadata
    '---------------------------------------
    Private Sub BackupMetadata(ByRef eleSyncPkg As XmlElement)
        ' Copies destination configuration before RunPackage changes anything. Every exception is
        ' swallowed, so the run continues even without a backup. The chosen folder is recorded as
        ' the BackupFolder attribute before copying, so the report shows it even if a copy fails.
        Try
            Dim fm As New FileManager()
            Dim sProductFolder As String
            Dim sInvChar As Char
            Dim sFolderPath As String
            Dim sBackupBaseFolder As String
            Dim iCount As Integer

            sProductFolder = mySettings.ProductName("AH")
            ' Characters invalid in file names are removed from the product name so it can serve
            ' as a folder name.
            For Each sInvChar In System.IO.Path.GetInvalidFileNameChars()
                sProductFolder = sProductFolder.Replace(sInvChar, "")
            Next

            sBackupBaseFolder = ahUtility.GetInstancePhysicalPath() & FileManager.DATABASE_FOLDER

            'get the backup path
            If String.IsNullOrEmpty(mySettings.GetAdHocSetting("DBBackupPath", "")) = False Then
                'Check if the backup folder exists
                If System.IO.Directory.Exists(mySettings.GetAdHocSetting("DBBackupPath", "")) Then
                    ' The configured DBBackupPath replaces the default base only when it names an
                    ' existing directory; a slash is appended if it ends with neither "\" nor "/".
                    sBackupBaseFolder = mySettings.GetAdHocSetting("DBBackupPath", "")
                    If sBackupBaseFolder.Trim.EndsWith("\") = False And sBackupBaseFolder.Trim.EndsWith("/") = False Then
                        sBackupBaseFolder = sBackupBaseFolder & FileManager.SLASH
                    End If
                End If
            End If

            'Define the folder name in case it needs to be created
            iCount = 0
            ' Picks the first unused numbered folder: with "<Product> Configuration Backup_1" and
            ' "_2" present, iCount stops at 3. Each run therefore gets a new folder and earlier
            ' backups are left in place.
            Do
                iCount = iCount + 1
                ' The trailing SLASH lets the folder name be joined directly with the subfolder
                ' names and file targets used below.
                sFolderPath = sProductFolder & " Configuration Backup_" & iCount & FileManager.SLASH
            Loop Until fm.FolderExists(sFolderPath, False, sBackupBaseFolder) = False

            eleSyncPkg.SetAttribute("BackupFolder", sBackupBaseFolder & sFolderPath)

            'Copy settings Files
            fm.Copy(FileManager.SLASH & "_Definitions" & FileManager.SLASH, "_Settings.cyrefen", sFolderPath, ahUtility.GetInstancePhysicalPath(), sBackupBaseFolder, False)

            'Copy Report Files
            fm.Copy(FileManager.REPORT_FOLDER, "ahReport*.cyrefen", sFolderPath & "_Reports" & FileManager.SLASH, ahUtility.GetInstancePhysicalPath(), sBackupBaseFolder, False)
            ' Report definitions from both the report folder and the mobile report folder are
            ' copied, going into separate _Reports and _MobileReports subfolders of the backup.
            fm.Copy(FileManager.MOBILE_REPORT_FOLDER, "ahReport*.cyrefen", sFolderPath & "_MobileReports" & FileManager.SLASH, ahUtility.GetInstancePhysicalPath(), sBackupBaseFolder, False)

            'Copy database
            If mySettings.MetadataConnection.DatabaseType = ahUtility.DatabaseType.DB_TYPE_ACCESS Then
                ' Only these two file-based metadata database types get their file copied; for
                ' other database types the backup holds settings and reports only.
                fm.Copy(FileManager.DATABASE_FOLDER, "ahData.mdb", sFolderPath, ahUtility.GetInstancePhysicalPath(), sBackupBaseFolder, False)
            ElseIf mySettings.MetadataConnection.DatabaseType = ahUtility.DatabaseType.DB_TYPE_SQLCE Then
                fm.Copy(FileManager.DATABASE_FOLDER, "ahData.sdf", sFolderPath, ahUtility.GetInstancePhysicalPath(), sBackupBaseFolder, False)
            End If
        Catch ex As Exception
        End Try
    End Sub

    'Section : Save Element Synchronization results
    '--------------------------------------
    Private Function ConvertXMLLogToHTML(ByRef sResultsFile As String) As String
        ' Writes two files to the instance log folder: the HTML built here and the package
        ' document as XML, as it stands after the run, under the same base name. Text drawn from
        ' the package or settings is HTML-encoded. If anything throws, the XML is still saved and
        ' the error traced, but the returned HTML path may not exist.
        Dim sLogFilePath As String = ahUtility.GetInstancePhysicalPath()
        Dim sLogFileName As String = FileManager.GetLogFolder(sLogFilePath)
        Dim sLogFileFolder As String = sLogFilePath & sLogFileName
        Dim sResultFileNameHTML As String = sLogFileFolder & sResultsFile & ".html"

        Try
            Dim eleSyncPkg As XmlElement = xmlPackage.SelectSingleNode("SynchronizationPackage")
            Dim sbLogResults As New StringBuilder

            sbLogResults.AppendLine("<HTML>")
            sbLogResults.AppendLine("<HEAD>")
            sbLogResults.AppendLine("<TITLE>")
            sbLogResults.AppendLine(System.Net.WebUtility.HtmlEncode(mySettings.ProductName("AH")))
            sbLogResults.AppendLine("</TITLE>")
            sbLogResults.AppendLine("<BODY>")
            sbLogResults.AppendLine("<H1>")
            sbLogResults.AppendLine("Synchronization Results")
            sbLogResults.AppendLine("</H1>")
            sbLogResults.AppendLine("<H2>")
            sbLogResults.AppendLine("Date: " & System.Net.WebUtility.HtmlEncode(eleSyncPkg.GetAttribute("Date")))
            sbLogResults.AppendLine("</H2>")


            sbLogResults.AppendLine("<b>Destination Application Path: </b> " & System.Net.WebUtility.HtmlEncode(ahUtility.GetInstancePhysicalPath()) & "<br/>")
            sbLogResults.AppendLine("<b>Synchronization Package: </b> " & System.Net.WebUtility.HtmlEncode(sPackageFilename) & "<br/>")
            sbLogResults.AppendLine("<b>Backup Folder: </b> " & System.Net.WebUtility.HtmlEncode(eleSyncPkg.GetAttribute("BackupFolder")) & "<br/>")
            sbLogResults.AppendLine("<br/>")
            ' Empty DatabaseID text from GetDestinationAttribute makes CInt throw here, sending
            ' control to the Catch. Rows.Find searches by the table's primary key, and no match
            ' leaves the connection name empty.
            Dim destDbConn As DataRow = Me.DBInfo.GetDatabases("", "no_role", "").Rows.Find(CInt(Me.GetDestinationAttribute("DatabaseID")))
            Dim sDestDbConn As String = ""
            If IsNothing(destDbConn) = False Then
                sDestDbConn = destDbConn.Item("Description").ToString()
            End If
            sbLogResults.AppendLine("<b>Destination Database Connection: </b> " & System.Net.WebUtility.HtmlEncode(sDestDbConn) & "<br/>")
            sbLogResults.AppendLine("<b>Overwrite Database Connection: </b> " & System.Net.WebUtility.HtmlEncode(Me.GetDestinationAttribute("OverwriteConnection")) & "<br/>")
            sbLogResults.AppendLine("<b>New Database Connection: </b> " & System.Net.WebUtility.HtmlEncode(Me.GetDestinationAttribute("NewConnection")) & "<br/>")
            Dim sDestGroupName As String = ""
            ' Likewise for the organization: when GetGroupInfo returns no rows, the name stays
            ' empty.
            Dim dtGroupInfo As DataTable = Me.DBInfo.GetGroupInfo(CInt(Me.GetDestinationAttribute("GroupID")))
            If dtGroupInfo.Rows.Count > 0 Then sDestGroupName = CStr(dtGroupInfo.Rows(0).Item("GroupName"))
            sbLogResults.AppendLine("<b>Destination Organization: </b> " & System.Net.WebUtility.HtmlEncode(sDestGroupName) & "<br/>")
            sbLogResults.AppendLine("<b>Overwrite Organization: </b> " & System.Net.WebUtility.HtmlEncode(Me.GetDestinationAttribute("OverwriteOrganization")) & "<br/>")
            sbLogResults.AppendLine("<b>New Organization: </b> " & System.Net.WebUtility.HtmlEncode(Me.GetDestinationAttribute("NewOrganization")) & "<br/>")
            sbLogResults.AppendLine("<b>Destination Application URL: </b> " & System.Net.WebUtility.HtmlEncode(Me.GetDestinationAttribute("BaseURL")) & "<br/>")

            sbLogResults.AppendLine("<BR/><BR/>")

            'App Settings
            If xmlPackage.SelectNodes("//AppSettings/AppSettingResultsLog/AppSettingResult").Count > 0 Then
                ' The "//AppSettings" search covers the whole document, so result entries are
                ' found wherever AppSettings sits. A Result of "failure", in any case, also shows
                ' its ErrorMessage.
                sbLogResults.AppendLine("<h3>Application Settings</h3>")
                sbLogResults.Append("<UL>")
                Dim eleAppresult As XmlElement

                For Each eleAppresult In xmlPackage.SelectNodes("//AppSettings/AppSettingResultsLog/AppSettingResult")
                    sbLogResults.AppendLine("<LI>")
                    sbLogResults.Append("<b>" & GetLabelForType(eleAppresult.GetAttribute("Type")) & "</b>")
                    sbLogResults.Append(" - Result: <i>" & System.Net.WebUtility.HtmlEncode(eleAppresult.GetAttribute("Result")) & "</i>")
                    If eleAppresult.GetAttribute("Result").ToLower = "failure" Then
                        sbLogResults.Append(" - Error Message: <i>" & System.Net.WebUtility.HtmlEncode(eleAppresult.GetAttribute("ErrorMessage")) & "</i>")
                    End If
                    sbLogResults.AppendLine(" ")
                    sbLogResults.AppendLine("</LI>")
                Next

                sbLogResults.Append("</UL>")
                sbLogResults.AppendLine("<BR/><BR/>")
            End If

            'Object synch settings
            If IsNothing(eleSyncPkg) = False Then
                sbLogResults.AppendLine("<h3>Element Synchronization</h3>")
                sbLogResults.Append("<UL>")
                Dim eleElementType As XmlElement
                Dim eleElement As XmlElement
                Dim sElementType As String

                ' The report follows the user's selection, not Tasks. Each chosen ID is looked up
                ' in Tasks and printed with its dependency tree, so dependencies pulled in
                ' automatically appear only nested under the items that need them.
                For Each eleElementType In eleSyncPkg.SelectNodes("SelectedElements/Element")
                    sElementType = eleElementType.GetAttribute("Type")

                    ' UserProfile selections are left out of the report's element list.
                    If sElementType = "UserProfile" Then Continue For

                    sbLogResults.AppendLine("<LI>")
                    sbLogResults.AppendLine("<b>" & GetLabelForType(sElementType) & "</b>")
                    sbLogResults.AppendLine("<DIV>")
                    sbLogResults.AppendLine("<UL>")

                    For Each eleElement In eleElementType.SelectNodes(sElementType)
                        Me.AddElementToResultsHTML(sElementType, eleElement.GetAttribute("ElementID"), sbLogResults, xmlPackage)
                    Next

                    sbLogResults.AppendLine("</UL>")
                    sbLogResults.AppendLine("</DIV>")
                    sbLogResults.AppendLine("</LI>")
                Next

                sbLogResults.Append("</UL>")
            End If

            sbLogResults.AppendLine("</BODY>")
            sbLogResults.AppendLine("</HTML>")

            ' The HTML file is created or overwritten at the computed path. GetResultsFilename
            ' picks names that do not exist yet, so normally this is a new file.
            Using writer As StreamWriter = File.CreateText(sResultFileNameHTML)
                writer.Write(sbLogResults.ToString())
                writer.Flush()
                writer.Close()
            End Using

            ' The XML is saved after the HTML under the same base name. The Catch saves it as
            ' well, so the package state survives a failed report.
            xmlPackage.Save(sLogFileFolder & sResultsFile & ".xml")
        Catch ex As Exception
            xmlPackage.Save(sLogFileFolder & sResultsFile & ".xml")
            System.Diagnostics.Trace.TraceError("Error: " & ex.ToString())
        End Try

        Return sResultFileNameHTML
    End Function

    ''' <summary>
    ''' Renders one definition, found by type and ElementID under Tasks, as a list item, then
    ''' recursively renders its dependencies. Nothing is written when the definition is missing,
    ''' e.g. when its fetch failed during generation. Action shows if present; Result shows only
    ''' when Action is not "none"; ErrorMessage shows only when Result is "failure". All three
    ''' checks ignore case.
    ''' </summary>
    Private Sub AddElementToResultsHTML(ByVal sType As String, ByVal sElementID As String, ByRef sbLogResults As StringBuilder, ByRef xmlDoc As XmlDocument)
        Dim eleElement As XmlElement = xmlDoc.SelectSingleNode("/SynchronizationPackage/Tasks/Task[@Type='" & sType & "']/" & sType & "[@ElementID='" & sElementID & "']")
        If IsNothing(eleElement) = False Then
            sbLogResults.AppendLine("<LI>")
            sbLogResults.Append("<b>" & System.Net.WebUtility.HtmlEncode(GetDisplayNameForItem(sType, eleElement)) & "</b>")
            If IsNothing(eleElement.Attributes("Action")) = False Then
                sbLogResults.Append(" - Action: <i>" & System.Net.WebUtility.HtmlEncode(eleElement.GetAttribute("Action")) & "</i>")
                If eleElement.GetAttribute("Action").ToLower <> "none" Then
                    sbLogResults.Append(" - Result: <i>" & System.Net.WebUtility.HtmlEncode(eleElement.GetAttribute("Result")) & "</i>")
                    If eleElement.GetAttribute("Result").ToLower = "failure" Then
                        sbLogResults.Append(" - Error Message: <i>" & System.Net.WebUtility.HtmlEncode(eleElement.GetAttribute("ErrorMessage")) & "</i>")
                    End If
                End If
            End If
            sbLogResults.AppendLine(" ")

            ' Objects also list each Columns/Column child, applying the same Action, Result and
            ' ErrorMessage rules.
            If sType = "Object" Then
                sbLogResults.AppendLine("<DIV>")
                sbLogResults.AppendLine("<i>Columns</i>")
                sbLogResults.AppendLine("<UL>")
                Dim eleObjectColumn As XmlElement
                For Each eleObjectColumn In eleElement.SelectNodes("Columns/Column")
                    sbLogResults.AppendLine("<LI>")
                    sbLogResults.Append("<b>" & System.Net.WebUtility.HtmlEncode(eleObjectColumn.GetAttribute("ColumnName")) & "</b>")
                    If IsNothing(eleObjectColumn.Attributes("Action")) = False Then
                        sbLogResults.Append(" - Action: <i>" & System.Net.WebUtility.HtmlEncode(eleObjectColumn.GetAttribute("Action")) & "</i>")
                        If eleObjectColumn.GetAttribute("Action").ToLower <> "none" Then
                            sbLogResults.Append(" - Result: <i>" & System.Net.WebUtility.HtmlEncode(eleObjectColumn.GetAttribute("Result")) & "</i>")
                            If eleObjectColumn.GetAttribute("Result").ToLower = "failure" Then
                                sbLogResults.Append(" - Error Message: <i>" & System.Net.WebUtility.HtmlEncode(eleObjectColumn.GetAttribute("ErrorMessage")) & "</i>")
                            End If
                        End If
                    End If
                    sbLogResults.AppendLine("</LI>")
                Next
                sbLogResults.AppendLine("</UL>")
                sbLogResults.AppendLine("</DIV>")
            End If

            ' Dependencies are grouped by runs of equal Type, ignoring case. Folder, Folder,
            ' Category yields a Folders group of two followed by a Categories group, while Folder,
            ' Category, Folder yields three groups. Each type change closes the previous group
            ' before opening the next.
            If eleElement.SelectNodes("Dependencies/Dependency").Count > 0 Then
                sbLogResults.AppendLine("<DIV>")
                sbLogResults.AppendLine("<i>Dependencies</i>")
                sbLogResults.AppendLine("<UL>")
                Dim eleDependency As XmlElement
                Dim sDependencyType As String = ""
                For Each eleDependency In eleElement.SelectNodes("Dependencies/Dependency")
                    If eleDependency.GetAttribute("Type").ToLower <> sDependencyType.ToLower Then
                        If String.IsNullOrEmpty(sDependencyType) = False Then
                            sbLogResults.AppendLine("</UL>")
                            sbLogResults.AppendLine("</DIV>")
                            sbLogResults.AppendLine("</LI>")
                        End If

                        sDependencyType = eleDependency.GetAttribute("Type")

                        sbLogResults.AppendLine("<LI>")
                        sbLogResults.AppendLine("<b>" & GetLabelForType(eleDependency.GetAttribute("Type")) & "</b>")
                        sbLogResults.AppendLine("<DIV>")
                        sbLogResults.AppendLine("<UL>")
                    End If

                    ' The recursive call prints each dependency with its own dependencies nested
                    ' beneath it.
                    Me.AddElementToResultsHTML(eleDependency.GetAttribute("Type"), eleDependency.GetAttribute("ID"), sbLogResults, xmlDoc)
                Next
                ' Closes the last open group, then the outer Dependencies list.
                sbLogResults.AppendLine("</UL>")
                sbLogResults.AppendLine("</DIV>")
                sbLogResults.AppendLine("</LI>")
                sbLogResults.AppendLine("</UL>")
                sbLogResults.AppendLine("</DIV>")
            End If

            sbLogResults.AppendLine("</LI>")
        End If
    End Sub

    ''' <summary>
    ''' Picks the name attribute that each definition type carries; a missing attribute gives ""
    ''' from GetAttribute. ColumnLink always shows "Link", and types not listed, ReportSchedule
    ''' among them, show "Unknown".
    ''' </summary>
    Private Function GetDisplayNameForItem(ByVal sElementType As String, ByRef ele As XmlElement) As String
        Dim sItemDisplayName As String = ""
        Select Case sElementType
            Case "Category"
                sItemDisplayName = ele.GetAttribute("CategoryName")
            Case "Object"
                sItemDisplayName = ele.GetAttribute("ObjectName")
            Case "Report"
                sItemDisplayName = ele.GetAttribute("ReportName")
            Case "ObjectParameter"
                sItemDisplayName = ele.GetAttribute("ObjectName")
            Case "Relation"
                sItemDisplayName = ele.GetAttribute("RelationName")
            Case "CascadeFilter"
                sItemDisplayName = ele.GetAttribute("FilterName")
            Case "Folder"
                sItemDisplayName = ele.GetAttribute("FolderName")
            Case "ColumnLink"
                sItemDisplayName = "Link"
            Case "Database"
                sItemDisplayName = ele.GetAttribute("Label")
            Case "Class"
                sItemDisplayName = ele.GetAttribute("FriendlyName")
            Case "DataFormat"
                sItemDisplayName = ele.GetAttribute("FormatName")
            Case "Permission"
                sItemDisplayName = ele.GetAttribute("Permission")
            Case "SessionParameter"
                sItemDisplayName = ele.GetAttribute("ParameterName")
            Case "User"
                sItemDisplayName = ele.GetAttribute("UserName")
            Case "Role"
                sItemDisplayName = ele.GetAttribute("RoleName")
            Case "Organization"
                sItemDisplayName = ele.GetAttribute("GroupName")
            Case "OrganizationSessionParameter"
                sItemDisplayName = ele.GetAttribute("ParameterName")
            Case "UserProfile"
                sItemDisplayName = ele.GetAttribute("UserName")
            Case Else
                sItemDisplayName = "Unknown"
        End Select

        Return sItemDisplayName
    End Function

    ''' <summary>
    ''' Maps element types, and the Type values of app setting results, to report headings; any
    ''' value not listed shows "Unknown".
    ''' </summary>
    Private Function GetLabelForType(ByVal sElementType As String) As String
        Dim sLabel As String = ""
        Select Case sElementType
            Case "Category"
                sLabel = "Categories"
            Case "Object"
                sLabel = "Objects"
            Case "Report"
                sLabel = "Reports"
            Case "ObjectParameter"
                sLabel = "Object Parameters"
            Case "Relation"
                sLabel = "Relationships"
            Case "CascadeFilter"
                sLabel = "Cascading Filters"
            Case "Folder"
                sLabel = "Folders"
            Case "ColumnLink"
                sLabel = "Links"
            Case "Database"
                sLabel = "Database Connection"
            Case "Class"
                sLabel = "Presentation Styles"
            Case "DataFormat"
                sLabel = "Data Formats"
            Case "Permission"
                sLabel = "Permissions"
            Case "SessionParameter"
                sLabel = "Session Parameters"
            Case "User"
                sLabel = "Users"
            Case "Role"
                sLabel = "Roles"
            Case "Organization"
                sLabel = "Organizations"
            Case "OrganizationSessionParameter"
                sLabel = "Organization Session Parameters"
            Case "AppSettings"
                sLabel = "Application Settings"
            Case "ReportSchedule"
                sLabel = "Report Schedules"
            Case "UserProfile"
                sLabel = "User Preferences"
            Case "ahUniqueName"
                sLabel = "Unique report/folder name"
            Case "MultipleOrganizations"
                sLabel = "Multiple Organizations"
            Case "ReportBackupPath"
                sLabel = "Report Backup Folder"
            Case "DBBackupPath"
                sLabel = "Configuration Backup Folder"
            Case "SchedulingConfiguration"
                sLabel = "Scheduling Configuration"
            Case "ArchiveConfiguration"
                sLabel = "Archiving Configuration"
            Case "SchedulingPDFEmail"
                sLabel = "Scheduling email template"
            Case "SchedulingArchiveEmail"
                sLabel = "Aechiving email template"
            Case "BrokenSubscriptionEmail"
                sLabel = "Broken subscription email template"
            Case "ArchivePhysicalPath"
                sLabel = "Archive Folder"
            Case "FromEmailAddress"
                sLabel = "Email configuration - From email address"
            Case "LogEvents"
                sLabel = "Event Logging"
            Case Else
                sLabel = "Unknown"
        End Select

        Return sLabel
    End Function

    ''' <summary>
    ''' Derives a results base name that is still free in the log folder. It drops the directory
    ''' part up to the last FileManager.SLASH and everything from the first ".", then appends
    ''' "_Results_" and the date as yyyyMMdd. If that .html or .xml already exists, "_1", "_2" and
    ''' so on are tried. Any exception returns "&lt;name&gt;_Results" without the uniqueness check.
    ''' </summary>
    Private Function GetResultsFilename(ByVal sPackageFileName As String) As String
        Try
            If sPackageFileName.Contains(FileManager.SLASH) = True Then
                sPackageFileName = sPackageFileName.Substring(sPackageFileName.LastIndexOf(FileManager.SLASH) + 1)
            End If

            If sPackageFileName.Contains(".") = True Then
                ' IndexOf finds the first dot, so "Sales.v2.xml" becomes "Sales", not "Sales.v2".
                sPackageFileName = sPackageFileName.Substring(0, sPackageFileName.IndexOf("."))
            End If

            Dim sLogFilePath As String = ahUtility.GetInstancePhysicalPath()
            Dim sLogFileName As String = FileManager.GetLogFolder(sLogFilePath)
            Dim sLogFileFolder As String = sLogFilePath & sLogFileName
            Dim sResultsFilename As String = sPackageFileName & "_Results_" & System.DateTime.Now.ToString("yyyyMMdd")
            Dim sResultFileNameHTML As String
            Dim sResultFileNameXML As String
            Dim i As Integer = 1

            sResultFileNameXML = sLogFileFolder & sResultsFilename & ".xml"
            sResultFileNameHTML = sLogFileFolder & sResultsFilename & ".html"

            ' Either extension counts as taken, so the HTML and XML written later never overwrite
            ' an earlier pair.
            Do While System.IO.File.Exists(sResultFileNameHTML) Or System.IO.File.Exists(sResultFileNameXML)
                sResultsFilename = sPackageFileName & "_Results_" & System.DateTime.Now.ToString("yyyyMMdd") & "_" & i.ToString
                sResultFileNameXML = sLogFileFolder & sResultsFilename & ".xml"
                sResultFileNameHTML = sLogFileFolder & sResultsFilename & ".html"
                i = i + 1
            Loop

            Return sResultsFilename
        Catch ex As Exception
            Return sPackageFileName & "_Results"
        End Try
    End Function

#End Region

End Class
