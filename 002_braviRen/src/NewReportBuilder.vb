Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Data
Imports System.Text
Imports System.IO
Imports System.Web
Imports rdTaskScheduler.rdSchedulerApiServer
Imports rdTaskScheduler
Imports Microsoft.VisualBasic

Partial Public Class NewReportBuilder
    ''' <summary>
    ''' Condition text that is true only on a report's first request; SHOW_NEXT_TIME is its
    ''' opposite. AddLocalParams writes the same comparison inline in its formulas.
    ''' </summary>
    Const SHOW_FIRST_TIME As String = """@Request.FirstTime~"" = ""True"""
    Const SHOW_NEXT_TIME As String = """@Request.FirstTime~"" = ""False"""
    ''' <summary>
    ''' Report model that every build reads. Its active content and item indexes select which part
    ''' BuildPart renders and which name the preview file gets.
    ''' </summary>
    Private Metadata As ngReportMetadata
	Private myIsNew As Boolean
    ''' <summary>
    ''' Definition under construction. Each build method reloads it from a template, and the Define
    ''' helpers and later passes edit it in place before it is saved.
    ''' </summary>
    Private xmlRpt As System.Xml.XmlDocument
    Private xmlDoc As System.Xml.XmlDocument
    ''' <summary>
    ''' Platform directory separator as a string, used to build the _Definitions/_Reports save
    ''' paths.
    ''' </summary>
    Shared SLASH As String = Path.DirectorySeparatorChar
    Private ProcessedDataLayers As String = ","
    ''' <summary>
    ''' BuildPart sets this to True; Build sets it to its isPreview argument.
    ''' </summary>
    Private myIsPreview As Boolean = False
    ''' <summary>
    ''' Name/value pairs that BuildPart copies onto the DefaultRequestParams element as attributes.
    ''' </summary>
    Private myDefaultParams As New System.Collections.ArrayList
    ''' <summary>
    ''' Replaced with an empty list before each DefineRuntimeParameters call, so parameters from an
    ''' earlier build on this instance don't carry over.
    ''' </summary>
    Private myRuntimeParameters As New System.Collections.ArrayList
    ''' <summary>
    ''' When non-empty, AddLocalParams turns each entry's request token into a column of a local
    ''' static data layer.
    ''' </summary>
    Private myLocalParameters As New System.Collections.ArrayList
    Private myInputValueDelimiter As String
    Private mySettings As ahSettings = Nothing

    ''' <summary>
    ''' Uses the metadata and input value delimiter passed in instead of reading them from session
    ''' and application state.
    ''' </summary>
    Public Sub New(ByVal IsNew As Boolean, ByVal inpMeta As ngReportMetadata, ByVal IVD As String)
        myIsNew = IsNew
        Metadata = inpMeta
        myInputValueDelimiter = IVD
    End Sub

    ''' <summary>
    ''' Reads metadata from the session's ReportMetadata entry and the delimiter from the
    ''' rdInputValueDelimiter application value. ToString throws if that application value is
    ''' absent.
    ''' </summary>
    Public Sub New(ByVal IsNew As Boolean)
        myIsNew = IsNew
        Metadata = HttpContext.Current.Session("ReportMetadata")
        myInputValueDelimiter = HttpContext.Current.Application.Get("rdInputValueDelimiter").ToString
    End Sub

    ''' <summary>
    ''' Writes the bare template for the active item, with no content defined, to a preview file.
    ''' The root element name depends on whether the report is a mobile report.
    ''' </summary>
    Public Function BuildEmptyPart(ByVal sAltPath As String, ByVal isData As Boolean) As Boolean
        Dim RootName As String
        If Metadata.IsMobileReport Then
            RootName = "MobileReportTemplate"
        Else
            RootName = "ReportTemplate"
        End If

        xmlRpt = LoadDefinition(RootName)

        Dim sItem As String = String.Empty
        ' The DS prefix keeps a data preview's file name apart from the layout preview of the same
        ' item ID.
        If isData Then
            sItem = "DS" & Metadata.ActiveItemID.ToString
        Else
            sItem = Metadata.ActiveItemID.ToString
        End If

        Dim fMngr As New FileManager
        ' Name carries session ID and item ID, e.g. session "abc" with data item 5 gives
        ' "ahPreviewabc_DS5.cyrefen", so data and layout previews of one item don't overwrite each
        ' other.
        fMngr.SaveXML(SLASH & "_Definitions" & SLASH & "_Reports" & SLASH & "ahPreview" & HttpContext.Current.Session.SessionID & "_" & sItem & ".cyrefen", xmlRpt, sAltPath)
    End Function

    ''' <summary>
    ''' Renders only the active item into a per-session preview file. Data items use the Data
    ''' template and DefineDataPreview and skip the layout passes. Otherwise the item's content type
    ''' picks the Define helper. Runtime, default and local parameters and the preview message are
    ''' applied in both cases, and the function returns True once the file is saved.
    ''' </summary>
    Public Function BuildPart(ByRef DBInfo As ahMetadata, ByVal sAltPath As String, ByVal isData As Boolean) As Boolean
        myIsPreview = True
        Dim result As Boolean
        Dim fileSaved As Boolean
        Dim hasAggregationRollups As Boolean = False
        Dim RootName As String
        If Metadata.IsMobileReport Then
            RootName = "MobileReportTemplate"
        Else
            RootName = "ReportTemplate"
        End If

        Dim itemID As String = String.Empty
        If isData Then
            ' The mobile/desktop choice above is overridden here: data previews always load the
            ' Data template.
            RootName = "Data"
            xmlRpt = LoadDefinition(RootName)
            itemID = "DS" & Metadata.ActiveItemID.ToString
            DefineDataPreview()
        Else
            xmlRpt = LoadDefinition(RootName)
            ' ActiveContentIndex is 1-based, so an index of 1 reads the first entry of
            ' ReportContents.
            Dim currentItem As BaseReportContent = Metadata.ReportContents.Item(Metadata.ActiveContentIndex - 1)
            itemID = Metadata.ActiveItemID.ToString

            ' Column usage is refreshed and the metadata cleaned before any Define helper reads
            ' it.
            Metadata.UpdateColumnUsage()
            Metadata.Cleanup()

            Select Case currentItem.ContentType
                Case ahUtility.ContentType.CT_Header
                    DefineHeader()
                Case ahUtility.ContentType.CT_Label
                    DefineLabel()
                Case ahUtility.ContentType.CT_Image
                    DefineImage()
                Case ahUtility.ContentType.CT_Table
                    ' Drill-down grouping with at least one group layer builds a grouped top level
                    ' plus sub-reports. Every other table is built as a single flat report.
                    If (Metadata.SelectedGroupingType = BaseReportContent.GroupType.GROUP_DRILLDOWN Or Metadata.SelectedGroupingType = BaseReportContent.GroupType.GROUP_DRILLDOWN_W_EXPAND) And Metadata.GetGroupLayerCount > 0 Then
                        Dim hasDetailSubReport As Boolean = False
                        If (Metadata.SelectedGroupingType = BaseReportContent.GroupType.GROUP_DRILLDOWN Or Metadata.SelectedGroupingType = BaseReportContent.GroupType.GROUP_DRILLDOWN_W_EXPAND) Then
                            hasDetailSubReport = True
                            ' Layer 1's features decide. If drill-down or detail rows are turned
                            ' off there, only the top level is built and no sub-reports follow.
                            Dim tmpFeature As ahLayerFeatures = Metadata.GetLayerFeatures(1)
                            If tmpFeature.NoDrillDown Or tmpFeature.NoDetailRows Then
                                hasDetailSubReport = False
                            End If
                        End If

                        ' The top level is group layer 1, using the table's own paging style,
                        ' location and row count.
                        DefineDataTable(DBInfo, ReportType.GROUPED_REPORT, 1, Metadata.TablePagingStyle, Metadata.TablePagingLocation, Metadata.InteractivePagingRows, Metadata.IsMobileReport)

                        If hasDetailSubReport Then
                            Dim pStyle As BaseReportContent.PagingStyle = Metadata.TablePagingStyle
                            Dim pLocation As BaseReportContent.PagingLocation = Metadata.TablePagingLocation
                            ' PS_DEFAULT is resolved for the sub-reports: append paging on mobile,
                            ' interactive paging elsewhere. Sub-reports use the sub-row page size
                            ' rather than InteractivePagingRows.
                            If pStyle = BaseReportContent.PagingStyle.PS_DEFAULT Then
                                If Metadata.IsMobileReport Then
                                    pStyle = BaseReportContent.PagingStyle.PS_APPEND
                                Else
                                    pStyle = BaseReportContent.PagingStyle.PS_INTERACTIVE
                                End If
                            End If
                            Dim iRowsPerPage As Integer = Metadata.InteractivePagingSubRows

                            Dim iTotalGroupLayers As Integer = Metadata.GetGroupLayerCount
                            Dim aliasArray As ArrayList = Nothing
                            Dim sMoreInfoRowID As String = ""
                            If hasDetailSubReport Then
                                aliasArray = Metadata.GetXGroupByColumnAliases
                                sMoreInfoRowID = String.Empty
                                ' sMoreInfoRowID starts empty and goes with the group-by aliases
                                ' and the preview definition name to SetMoreInfoRow for layer 1.
                                ' The same ID and alias list are then handed to every sub-report.
                                SetMoreInfoRow(sMoreInfoRowID, aliasArray, 1, "ahPreview" & HttpContext.Current.Session.SessionID)
                            End If

                            ' Grouped sub-reports are built for layers 2 through N, stopping at
                            ' the first that returns False. If none failed, the last layer also
                            ' gets a plain SUB_REPORT. With 3 group layers: grouped layers 2 and
                            ' 3, then SUB_REPORT at layer 3.
                            For index As Integer = 1 To iTotalGroupLayers - 1
                                hasDetailSubReport = BuildSubReport(DBInfo, ahUtility.ContentType.CT_Table, sAltPath, Nothing, ReportType.GROUPED_SUB_REPORT, index + 1, pStyle, pLocation, iRowsPerPage, sMoreInfoRowID, aliasArray, True)
                                If hasDetailSubReport = False Then
                                    Exit For
                                End If
                            Next

                            If hasDetailSubReport Then
                                hasDetailSubReport = BuildSubReport(DBInfo, ahUtility.ContentType.CT_Table, sAltPath, Nothing, ReportType.SUB_REPORT, iTotalGroupLayers, pStyle, pLocation, iRowsPerPage, sMoreInfoRowID, aliasArray, True)
                            End If
                        End If
                    Else
                        DefineDataTable(DBInfo, ReportType.SINGLE_REPORT, Nothing, Metadata.TablePagingStyle, Metadata.TablePagingLocation, Metadata.InteractivePagingRows, Metadata.IsMobileReport)
                    End If
                Case ahUtility.ContentType.CT_Chart
                    DefineChart(DBInfo, mySettings)
                Case ahUtility.ContentType.CT_IDV
                    DefineIDV(DBInfo)
                Case ahUtility.ContentType.CT_Crosstab
                    'Crosstab has no method to calculate its width when exported
                    Dim tbl As System.Xml.XmlElement = xmlRpt.DocumentElement.SelectSingleNode("//*/Division[@ID='Report']/Rows[@Class='tblCenter']")
                    If Not IsNothing(tbl) Then
                        tbl.SetAttribute("Width", "100")
                        tbl.SetAttribute("WidthScale", "%")
                    End If
                    Dim crosstab As ngCrosstab = Metadata.GetCrosstab
                    ' More than one label column makes the crosstab expandable: level 0 is defined
                    ' here and rollup sub-reports follow. A single label column gets one plain
                    ' crosstab.
                    If crosstab.LabelColumns.Count > 1 Then
                        hasAggregationRollups = True
                        Dim iLabelColumns As Integer = crosstab.LabelColumns.Count
                        DefineCrosstab(DBInfo, 0)
                        Dim aliasArray As ArrayList = Nothing
                        Dim crosstabMoreInfoRowID As String = ""
                        If hasAggregationRollups Then
                            aliasArray = Metadata.GetCrosstabLayerColumnAliases
                            crosstabMoreInfoRowID = String.Empty
                            SetMoreInfoRow(crosstabMoreInfoRowID, aliasArray, 1, "ahPreview" & HttpContext.Current.Session.SessionID)
                        End If
                        Dim pStyle As BaseReportContent.PagingStyle = Metadata.TablePagingStyle
                        Dim pLocation As BaseReportContent.PagingLocation = Metadata.TablePagingLocation
                        If pStyle = BaseReportContent.PagingStyle.PS_DEFAULT Then
                            If Metadata.IsMobileReport Then
                                pStyle = BaseReportContent.PagingStyle.PS_APPEND
                            Else
                                pStyle = BaseReportContent.PagingStyle.PS_INTERACTIVE
                            End If
                        End If
                        Dim iRowsPerPage As Integer = Metadata.InteractivePagingSubRows
                        Dim index As Integer
                        ' With L label columns, grouped sub-reports cover levels 2 to L-1,
                        ' stopping at the first False, and then level L-1 also gets a SUB_REPORT.
                        ' For L = 4: grouped levels 2 and 3, then SUB_REPORT at 3. For L = 2 the
                        ' loop doesn't run and only SUB_REPORT at level 1 is built.
                        For index = 1 To iLabelColumns - 2
                            hasAggregationRollups = BuildSubReport(DBInfo, ahUtility.ContentType.CT_Crosstab, sAltPath, Nothing, ReportType.GROUPED_SUB_REPORT, index + 1, pStyle, pLocation, iRowsPerPage, crosstabMoreInfoRowID, aliasArray, True)
                            If hasAggregationRollups = False Then
                                Exit For
                            End If
                        Next
                        If hasAggregationRollups Then
                            hasAggregationRollups = BuildSubReport(DBInfo, ahUtility.ContentType.CT_Crosstab, sAltPath, Nothing, ReportType.SUB_REPORT, iLabelColumns - 1, pStyle, pLocation, iRowsPerPage, crosstabMoreInfoRowID, aliasArray, True)
                        End If
                    Else
                        DefineCrosstab(DBInfo, Nothing)
                    End If
                    ' This flag only records that a crosstab was rendered; it later triggers
                    ' FixShowModesForExpandedCrosstab.
                    fileSaved = True

                Case ahUtility.ContentType.CT_HeatMap
                    DefineHeatmap(DBInfo)
                Case ahUtility.ContentType.CT_Exports
                    DefineFooter()
            End Select
            subConvertDataLayersToActiveSQL(xmlRpt.DocumentElement)

            ' The template must have a StyleSheet element directly under the root, since
            ' eStyleSheet is used below without a Nothing check.
            Dim eStyleSheet As System.Xml.XmlElement = xmlRpt.SelectSingleNode("//" & GetRootElementName() & "/StyleSheet")

            ' Mobile reports get a second StyleSheet element for Mobile.css, placed right after
            ' the main one in document order.
            If Metadata.IsMobileReport Then
                Dim eMobileStyleSheet As System.Xml.XmlElement = xmlRpt.CreateElement("StyleSheet")
                eMobileStyleSheet.SetAttribute("StyleSheet", "Mobile.css")
                eStyleSheet.ParentNode.InsertAfter(eMobileStyleSheet, eStyleSheet)
            End If

            If Metadata.Stylesheet = String.Empty And (Metadata.DefaultTheme = String.Empty Or Metadata.DefaultTheme = "(none)") Then  'Is a review report
                eStyleSheet.SetAttribute("Theme", "Clarity")
                eStyleSheet.SetAttribute("StyleSheet", "ClarityTheme.css")
            ElseIf Directory.Exists(ahUtility.GetInstancePhysicalPath() & SLASH & "rdTemplate" & SLASH & "rdTheme" & SLASH & Metadata.DefaultTheme) And Not Metadata.DefaultTheme = String.Empty Then 'is a modern report using user selected theme
                ' With DefaultTheme Blue and an rdTemplate/rdTheme/Blue folder present, Theme
                ' becomes Blue and StyleSheet becomes BlueTheme.css.
                eStyleSheet.SetAttribute("Theme", Metadata.DefaultTheme)
                eStyleSheet.SetAttribute("StyleSheet", Metadata.DefaultTheme & "Theme.css")
            Else    'Is a classic report let it sit unless its a very old report(7.0) that was passed through modern with bad clarity theme reference   
                eStyleSheet.SetAttribute("StyleSheet", Metadata.Stylesheet)
                ' Only the exact pair Stylesheet = (none)Theme.css with DefaultTheme = (none) adds
                ' the Clarity theme; any other classic stylesheet is kept unchanged.
                If Metadata.Stylesheet = Metadata.DefaultTheme & "Theme.css" And Metadata.DefaultTheme = "(none)" Then
                    eStyleSheet.SetAttribute("Theme", "Clarity")
                End If
            End If

            ' Prototype columns are removed and the max-record message set only for layout items;
            ' the data branch skips both.
            RemoveColumnPrototypes()
            SetMaxRecordMessage(False)
        End If

        myRuntimeParameters = New System.Collections.ArrayList
        DefineRuntimeParameters(DBInfo)
        ' Each default parameter becomes an attribute of DefaultRequestParams, e.g. Name Region
        ' and Value East give Region="East". If the template has no such element, the pairs are
        ' not written.
        Dim eDefaultParams As System.Xml.XmlElement = xmlRpt.SelectSingleNode("//DefaultRequestParams")
        If Not IsNothing(eDefaultParams) Then
            For Each lp As LinkParam In myDefaultParams
                eDefaultParams.SetAttribute(lp.Name, lp.Value)
            Next
        End If
        SetRuntimeParameters()
        ' Runs only when a crosstab was rendered above. It depends on ActiveContentIndex still
        ' pointing at that crosstab item.
        If fileSaved Then
            FixShowModesForExpandedCrosstab()
        End If

        If myLocalParameters.Count > 0 Then
            AddLocalParams()
        End If

        SetReportDefaultShowModes()

        AddPreviewMessage(True)

        Dim fMngr As New FileManager
        'add unique session id because other sessions may be editing same report
        fMngr.SaveXML(SLASH & "_Definitions" & SLASH & "_Reports" & SLASH & "ahPreview" & HttpContext.Current.Session.SessionID & "_" & itemID & ".cyrefen", xmlRpt, sAltPath)
        result = True

        Return result

    End Function

    ''' <summary>
    ''' Builds the whole report by defining each content item, in order, into one document. It then
    ''' embeds the metadata XML, applies report-wide passes and saves. A preview goes to the
    ''' per-session file; otherwise DefinitionManager saves it as ahReport&lt;ID&gt; in the report
    ''' or mobile folder. The function returns True or rethrows, and in both cases the three active
    ''' indexes are put back in Finally.
    ''' </summary>
    Public Function Build(ByRef DBInfo As ahMetadata, ByVal sAltPath As String, ByRef ExtDef As ExternalDefinition, Optional ByVal isPreview As Boolean = False) As Boolean
        Dim savedActiveDataIndex As Integer = Metadata.ActiveDataIndex
        Dim savedActiveContentIndex As Integer = Metadata.ActiveContentIndex
        Dim savedActiveStepIndex As Integer = Metadata.ActiveStepIndex
        myIsPreview = isPreview
        Dim hasAggregationRollups As Boolean = False
        Dim crosstabContentIndex As Integer = 0
        Try
            Metadata.Cleanup()

            Dim RootName As String
            If Metadata.IsMobileReport Then
                RootName = "MobileReportTemplate"
            Else
                RootName = "ReportTemplate"
            End If

            xmlRpt = LoadDefinition(RootName)
            For Each currentItem As BaseReportContent In Metadata.ReportContents
                ' Each item becomes active in turn, and SetActiveData switches the metadata to
                ' that item's data before its Define helper runs. This is why the saved indexes
                ' must be restored at the end.
                Metadata.ActiveContentIndex = currentItem.ItemIndex
                Metadata.SetActiveData()
                Select Case currentItem.ContentType
                    Case ahUtility.ContentType.CT_Header
                        DefineHeader()
                    Case ahUtility.ContentType.CT_Label
                        DefineLabel()
                    Case ahUtility.ContentType.CT_Image
                        DefineImage()
                    Case ahUtility.ContentType.CT_Table
                        If (Metadata.SelectedGroupingType = BaseReportContent.GroupType.GROUP_DRILLDOWN Or Metadata.SelectedGroupingType = BaseReportContent.GroupType.GROUP_DRILLDOWN_W_EXPAND) And Metadata.GetGroupLayerCount > 0 Then
                            Dim hasDetailSubReport As Boolean = False
                            If Metadata.SelectedGroupingType = BaseReportContent.GroupType.GROUP_DRILLDOWN Or Metadata.SelectedGroupingType = BaseReportContent.GroupType.GROUP_DRILLDOWN_W_EXPAND Then
                                hasDetailSubReport = True
                                Dim tmpFeature As ahLayerFeatures = Metadata.GetLayerFeatures(1)
                                If tmpFeature.NoDrillDown Or tmpFeature.NoDetailRows Then
                                    hasDetailSubReport = False
                                End If
                            End If

                            DefineDataTable(DBInfo, ReportType.GROUPED_REPORT, 1, Metadata.TablePagingStyle, Metadata.TablePagingLocation, Metadata.InteractivePagingRows, Metadata.IsMobileReport)

                            If hasDetailSubReport Then
                                Dim pStyle As BaseReportContent.PagingStyle = Metadata.TablePagingStyle
                                Dim pLocation As BaseReportContent.PagingLocation = Metadata.TablePagingLocation
                                If pStyle = BaseReportContent.PagingStyle.PS_DEFAULT Then
                                    If Metadata.IsMobileReport Then
                                        pStyle = BaseReportContent.PagingStyle.PS_APPEND
                                    Else
                                        pStyle = BaseReportContent.PagingStyle.PS_INTERACTIVE
                                    End If
                                End If
                                Dim iRowsPerPage As Integer = Metadata.InteractivePagingSubRows

                                Dim iTotalGroupLayers As Integer = Metadata.GetGroupLayerCount
                                Dim aliasArray As ArrayList = Nothing
                                Dim sMoreInfoRowID As String = ""
                                If hasDetailSubReport Then
                                    aliasArray = Metadata.GetXGroupByColumnAliases
                                    sMoreInfoRowID = String.Empty
                                    ' The more-info row targets the definition that will actually
                                    ' be saved: the session preview name or ahReport<ID>.
                                    If isPreview Then
                                        SetMoreInfoRow(sMoreInfoRowID, aliasArray, 1, "ahPreview" & HttpContext.Current.Session.SessionID)
                                    Else
                                        SetMoreInfoRow(sMoreInfoRowID, aliasArray, 1, "ahReport" & Metadata.ID.ToString)
                                    End If
                                End If

                                Dim iIndex As Integer
                                For iIndex = 1 To iTotalGroupLayers - 1
                                    hasDetailSubReport = BuildSubReport(DBInfo, ahUtility.ContentType.CT_Table, sAltPath, ExtDef, ReportType.GROUPED_SUB_REPORT, iIndex + 1, pStyle, pLocation, iRowsPerPage, sMoreInfoRowID, aliasArray, isPreview)
                                    If hasDetailSubReport = False Then
                                        Exit For
                                    End If
                                Next
                                If hasDetailSubReport Then
                                    hasDetailSubReport = BuildSubReport(DBInfo, ahUtility.ContentType.CT_Table, sAltPath, ExtDef, ReportType.SUB_REPORT, iTotalGroupLayers, pStyle, pLocation, iRowsPerPage, sMoreInfoRowID, aliasArray, isPreview)
                                End If
                            End If
                        Else    'Single Report
                            DefineDataTable(DBInfo, ReportType.SINGLE_REPORT, Nothing, Metadata.TablePagingStyle, Metadata.TablePagingLocation, Metadata.InteractivePagingRows, Metadata.IsMobileReport)
                        End If
                    Case ahUtility.ContentType.CT_Chart
                        DefineChart(DBInfo, mySettings)
                    Case ahUtility.ContentType.CT_IDV
                        DefineIDV(DBInfo)
                    Case ahUtility.ContentType.CT_Crosstab
                        Dim tbl As System.Xml.XmlElement = xmlRpt.DocumentElement.SelectSingleNode("//*/Division[@ID='Report']/Rows[@Class='tblCenter']")
                        If Not IsNothing(tbl) Then
                            tbl.SetAttribute("Width", "100")
                            tbl.SetAttribute("WidthScale", "%")
                        End If
                        Dim crosstab As ngCrosstab = Metadata.GetCrosstab
                        If crosstab.LabelColumns.Count > 1 Then
                            hasAggregationRollups = True
                            Dim iLabelColumns As Integer = crosstab.LabelColumns.Count
                            DefineCrosstab(DBInfo, 0)
                            Dim aliasArray As ArrayList = Nothing
                            Dim crosstabMoreInfoRowID As String = ""
                            If hasAggregationRollups Then
                                aliasArray = Metadata.GetCrosstabLayerColumnAliases
                                crosstabMoreInfoRowID = String.Empty
                                If isPreview Then
                                    SetMoreInfoRow(crosstabMoreInfoRowID, aliasArray, 1, "ahPreview" & HttpContext.Current.Session.SessionID)
                                Else
                                    SetMoreInfoRow(crosstabMoreInfoRowID, aliasArray, 1, "ahReport" & Metadata.ID.ToString)
                                End If
                            End If
                            Dim pStyle As BaseReportContent.PagingStyle = Metadata.TablePagingStyle
                            Dim pLocation As BaseReportContent.PagingLocation = Metadata.TablePagingLocation
                            If pStyle = BaseReportContent.PagingStyle.PS_DEFAULT Then
                                If Metadata.IsMobileReport Then
                                    pStyle = BaseReportContent.PagingStyle.PS_APPEND
                                Else
                                    pStyle = BaseReportContent.PagingStyle.PS_INTERACTIVE
                                End If
                            End If
                            Dim iRowsPerPage As Integer = Metadata.InteractivePagingSubRows
                            Dim iIndex As Integer
                            For iIndex = 1 To iLabelColumns - 2
                                hasAggregationRollups = BuildSubReport(DBInfo, ahUtility.ContentType.CT_Crosstab, sAltPath, ExtDef, ReportType.GROUPED_SUB_REPORT, iIndex + 1, pStyle, pLocation, iRowsPerPage, crosstabMoreInfoRowID, aliasArray, isPreview)
                                If hasAggregationRollups = False Then
                                    Exit For
                                End If
                            Next
                            If hasAggregationRollups Then
                                hasAggregationRollups = BuildSubReport(DBInfo, ahUtility.ContentType.CT_Crosstab, sAltPath, ExtDef, ReportType.SUB_REPORT, iLabelColumns - 1, pStyle, pLocation, iRowsPerPage, crosstabMoreInfoRowID, aliasArray, isPreview)
                            End If
                        Else
                            DefineCrosstab(DBInfo, 0)
                        End If
                        ' Set for every crosstab, expandable or not. When several crosstabs exist,
                        ' crosstabContentIndex keeps the last one's index.
                        hasAggregationRollups = True
                        crosstabContentIndex = currentItem.ItemIndex

                    Case ahUtility.ContentType.CT_HeatMap
                        DefineHeatmap(DBInfo)
                    Case ahUtility.ContentType.CT_Exports
                        DefineFooter()
                End Select
            Next
            subConvertDataLayersToActiveSQL(xmlRpt.DocumentElement)
            SetPaging()
            myRuntimeParameters = New System.Collections.ArrayList
            DefineRuntimeParameters(DBInfo)
            Dim myNode As System.Xml.XmlNode
            ' A deep copy of the metadata XML is imported into this document and appended under
            ' its root, so the saved definition carries the model it was built from.
            myNode = xmlRpt.ImportNode(Metadata.XML, True)
            xmlRpt.DocumentElement.AppendChild(myNode)

            ' Only a permanent save is logged.
            If Not isPreview Then
                LogReport(0)
            End If

            If isPreview Then
                AddPreviewMessage(False)
            End If

            SetReportName()

            RemoveColumnPrototypes()

            DefineStyleSheet()

            SetRuntimeParameters()

            ' Runs after the loop, with ActiveContentIndex set to the crosstab item's index for the
            ' call and put back afterwards.
            If hasAggregationRollups Then
                Dim loopContentIndex As Integer = Metadata.ActiveContentIndex
                Metadata.ActiveContentIndex = crosstabContentIndex
                FixShowModesForExpandedCrosstab()
                Metadata.ActiveContentIndex = loopContentIndex
            End If

            SetMaxRecordMessage(False)

            ' The template's Note element must carry a Note attribute. Its ahVersion placeholder
            ' becomes the executing assembly version, with ServicePackVersion appended when
            ' IsCurrentSP is true.
            Dim note As System.Xml.XmlElement = xmlRpt.SelectSingleNode("//*/Note[@Note]")
            If ahUtility.IsCurrentSP Then
                note.SetAttribute("Note", note.GetAttribute("Note").Replace("ahVersion", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString & ahUtility.ServicePackVersion))
            Else
                note.SetAttribute("Note", note.GetAttribute("Note").Replace("ahVersion", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString))
            End If

            If myLocalParameters.Count > 0 Then
                AddLocalParams()
            End If

            SetReportDefaultShowModes()

            subRemoveFeature(xmlRpt, "ahNoRecord")

            Dim fMngr As New FileManager
            If isPreview Then
                ' This preview name has no item suffix, so it never collides with BuildPart's
                ' per-item files for the same session.
                fMngr.SaveXML(SLASH & "_Definitions" & SLASH & "_Reports" & SLASH & "ahPreview" & HttpContext.Current.Session.SessionID & ".cyrefen", xmlRpt, sAltPath)
            Else
                Dim defMngr As New DefinitionManager(sAltPath, ExtDef)
                If Metadata.IsMobileReport Then
                    defMngr.SaveXML(FileManager.MOBILE_REPORT_FOLDER, "ahReport" & Metadata.ID.ToString, xmlRpt)
                Else
                    defMngr.SaveXML(FileManager.REPORT_FOLDER, "ahReport" & Metadata.ID.ToString, xmlRpt)
                End If

                ' For scheduled reports, stored session parameters are reconciled with the Session
                ' tokens the new definition actually uses.
                If DBInfo.HasReportSchedule(Metadata.ID) Then
                    Dim sessionParms As DataTable = DBInfo.GetSessionParametersList
                    Dim currentParamList As String = String.Empty
                    Dim removed As New ArrayList
                    ' Each Session token's name is added quoted to a comma list, once per
                    ' occurrence, so a name used twice appears twice.
                    Dim tokens As New Tokenizer(xmlRpt.OuterXml, 999999, False)
                    For i As Integer = 0 To tokens.Tokens.Length - 1
                        If tokens.Tokens(i).Type = "Session" OrElse tokens.Tokens(i).ID = "Session" Then
                            Dim att As String = tokens.Tokens(i).Name
                            currentParamList += "'" & att & "',"
                            Select Case att
                                Case "ahHasArchivePermission", "ahHasExcelPermission", "ahHasWordPermission", "ahHasPDFPermission", "ahHasCSVPermission", "ahHasXMLPermission", "ahHasSendMailPermission", "ahHasPPTPermission"  'ignore special parameters as they will not be in the datatable
                                Case Else
                                    ' Names containing -RowCnt are never treated as missing, and
                                    ' neither are the permission names above. Other names are
                                    ' looked up by primary key in the session parameter table, and
                                    ' any not found go to removed. DataTable.Rows.Find requires
                                    ' that table to have a primary key.
                                    If att.Contains("-RowCnt") = False Then
                                        If IsNothing(sessionParms.Rows.Find(att)) Then
                                            removed.Add(att)
                                        End If
                                    End If
                            End Select
                        End If
                    Next
                    tokens = Nothing
                    ' No Session tokens at all clears every stored session parameter for the
                    ' report. Otherwise the trailing comma is trimmed, giving e.g.
                    ' 'Region','Year', which decides which stored parameters are excess.
                    ' Subscriptions are then checked against the removed names.
                    If currentParamList.Length = 0 Then
                        DBInfo.RemoveSessionParametersByReport(Metadata.ID)
                    Else
                        currentParamList = currentParamList.Remove(currentParamList.Length - 1, 1)
                        DBInfo.RemoveExcessSessionParametersByReport(currentParamList, Metadata.ID)
                        DBInfo.VerifySubscriptions(Metadata.ID, removed)
                    End If
                End If
            End If
            Return True

        Catch ex As Exception
            ' Throw with no argument rethrows the same exception with its original stack trace.
            Throw
        Finally
            ' Runs on success and on failure, so the caller's active data, content and step
            ' selection survive the loop above.
            Metadata.ActiveDataIndex = savedActiveDataIndex
            Metadata.ActiveContentIndex = savedActiveContentIndex
            Metadata.ActiveStepIndex = savedActiveStepIndex
        End Try
    End Function

    ''' <summary>
    ''' Acts only when the report has fixed ask-parameters and auto-expands drill-downs. Each Report
    ''' target of a parameter-action button gets Embedded&lt;n&gt; added to ReportShowModes, and
    ''' each such action's LinkParams gets HideExpandAllButton&lt;n&gt;=1. Here n is the current
    ''' ActiveContentIndex, so callers must point it at the crosstab item first.
    ''' </summary>
    Private Sub FixShowModesForExpandedCrosstab()
        If Metadata.AskParameters.FixedParamsCount > 0 Then
            If Metadata.AutoExpandDrillDown Then
                Dim targetNodes As System.Xml.XmlNodeList = xmlRpt.SelectNodes("//Column[@ID='cParameterActions']/Button/Action[@Type='Report']/Target[@Type='Report']")
                If Not IsNothing(targetNodes) Then
                    If targetNodes.Count > 0 Then
                        For Each target As System.Xml.XmlElement In targetNodes
                            Dim show_modes As String = target.GetAttribute("ReportShowModes")
                            Dim embedTarget As String = "Embedded" & Metadata.ActiveContentIndex.ToString
                            ' Empty modes become Embedded4 for index 4, and existing Main becomes
                            ' Main,Embedded4. Each call appends again, so two calls with the same
                            ' index list it twice.
                            If String.IsNullOrEmpty(show_modes) Then
                                show_modes = embedTarget
                            Else
                                show_modes &= "," & embedTarget
                            End If
                            target.SetAttribute("ReportShowModes", show_modes)
                        Next
                    End If
                End If
                Dim linkParamsNodes As System.Xml.XmlNodeList = xmlRpt.SelectNodes("//Column[@ID='cParameterActions']/Button/Action[@Type='Report']/LinkParams")
                If Not IsNothing(linkParamsNodes) Then
                    Dim sHideExpandAllButtonParam As String = "HideExpandAllButton" & Metadata.ActiveContentIndex
                    For Each linkParams As System.Xml.XmlElement In linkParamsNodes
                        linkParams.SetAttribute(sHideExpandAllButtonParam, "1")
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces each local parameter's request token with a local data column. That column yields
    ''' the parameter's default values on the first request, and afterwards 0 when the request value
    ''' is empty and 1 otherwise.
    ''' </summary>
    Private Sub AddLocalParams()
        Dim eLocalData As System.Xml.XmlElement = xmlRpt.CreateElement("LocalData")
        Dim eDataLayer As System.Xml.XmlElement = xmlRpt.CreateElement("DataLayer")
        eDataLayer.SetAttribute("Type", "Static")
        eDataLayer.SetAttribute("ID", "ld")
        eDataLayer.AppendChild(xmlRpt.CreateElement("StaticDataRow"))

        Dim sb As New StringBuilder
        ' Tokens are rewritten in the serialized text before LocalData is attached. This keeps the
        ' formulas below, which must still read @Request.<id>~, from being rewritten themselves.
        sb.Append(xmlRpt.OuterXml)

        Dim rt As RuntimeParameter
        For Each rt In myLocalParameters
            sb.Replace("@Request." & rt.ID & "~", "@Local.ld" & rt.ID & "~")
            Dim eCalculatedColumn As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
            eCalculatedColumn.SetAttribute("ID", "ld" & rt.ID)
            ' For ID Region with DefaultValues 1 this gives column ldRegion:
            ' IIF("@Request.FirstTime~" = "True", 1, IIF("@Request.Region~" = "", 0,1)).
            eCalculatedColumn.SetAttribute("Formula", "IIF(""@Request.FirstTime~"" = ""True"", " & rt.DefaultValues & ", IIF(""@Request." & rt.ID & "~"" = """", 0,1))")
            eDataLayer.AppendChild(eCalculatedColumn)
        Next

        eLocalData.AppendChild(eDataLayer)
        ' LoadXml replaces the document's content with the rewritten text, which drops any earlier
        ' node references. eLocalData was created by this same document, so it can still be
        ' inserted under the new root as its first child.
        xmlRpt.LoadXml(sb.ToString)
        Dim eRoot As System.Xml.XmlElement = xmlRpt.DocumentElement.SelectSingleNode("//" & GetRootElementName() & "")
        eRoot.PrependChild(eLocalData)
    End Sub

End Class
