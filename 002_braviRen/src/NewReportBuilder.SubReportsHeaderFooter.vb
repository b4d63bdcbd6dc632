' Builds pieces of the report definition XML held in xmlRpt: whole sub report definitions, plus
' the header, export footer, label and image sections. Every piece starts from a template read by
' LoadDefinition, which uses a DefinitionTemplate copy under ahCustom when one exists and
' otherwise the one in App_Data. BuildSubReport swaps xmlRpt for a fresh report template and runs
' the shared definition steps against it. It then saves the result under an ID from GetSubReportID
' and puts the caller's document back. The header, footer, label and image methods each load a
' fragment into xmlDoc, drop the elements whose ahFeature marks a feature that is turned off, and
' import the rest into a named section of xmlRpt.
Imports System.Xml
Imports System.Reflection
Partial Public Class NewReportBuilder
#Region " Class Variables "
#End Region
	''' <summary>
	''' Adds the expand-all show modes from Metadata to the root element's comma-separated
	''' DefaultShowModes list. It then bakes that combined list into the ExportShowModes formula.
	''' Example: an existing "Summary" plus new "Detail" gives "Summary,Detail".
	''' </summary>
	Private Sub SetReportDefaultShowModes()
		Dim showmodes As String = Metadata.GetExpandAllShowModes
		If Not String.IsNullOrEmpty(showmodes) Then
			' The root element must exist, since its attribute is read below without a null check.
			Dim xReportDetail As XmlElement = xmlRpt.SelectSingleNode("//" & GetRootElementName() & "")
			Dim sDefaultShowModes As String = xReportDetail.GetAttribute("DefaultShowModes")
			If Not String.IsNullOrEmpty(sDefaultShowModes) Then
				sDefaultShowModes = sDefaultShowModes & "," & showmodes
			Else
				sDefaultShowModes = showmodes
			End If
			xReportDetail.SetAttribute("DefaultShowModes", sDefaultShowModes)
			Dim xExportShowModes As XmlElement = xmlRpt.DocumentElement.SelectSingleNode("//*/DataLayer[@ahFeature='ahLocalDataLayer']/CalculatedColumn[@ID='ExportShowModes']")
			If Not IsNothing(xExportShowModes) Then
				' At run time the formula takes the ExportShowModes request token, or this
				' build-time list when the token is empty, and strips "Interactive" wherever it
				' appears. Example: "Interactive,Summary" passes the ",Interactive" replace
				' unchanged, and the "Interactive," replace then leaves "Summary".
				xExportShowModes.SetAttribute("Formula", "Replace(Replace(Replace(IIF(""@Data.ExportShowModes~""="""", """ & sDefaultShowModes & """, ""@Data.ExportShowModes~""), "",Interactive"", """"), ""Interactive,"", """"), ""Interactive"", """")")
			End If
		End If
	End Sub
	Private Sub InitiateMySettings()
		' Creates the settings only on the first call, so any method may call this before reading
		' mySettings.
		If IsNothing(mySettings) Then mySettings = ahUtility.NewSettings()
	End Sub
	Private Function LoadDefinition(ByVal Name As String) As XmlDocument
		Dim _File As New FileManager
		Dim _Path As String = SLASH & "ahCustom" & SLASH & "DefinitionTemplate" & SLASH & Name & ".xml"
		' Falls back to App_Data only when no custom template of that name exists under the
		' instance path.
		If Not FileManager.FileExists(_Path, ahUtility.GetInstancePhysicalPath()) Then _Path = SLASH & "App_Data" & SLASH & Name & ".xml"
		' Needed before the next lines, because mySettings.Encoding is read when the declaration
		' is built.
		InitiateMySettings()
		Dim _xmlInternal As New XmlDocument
		Dim doc As XmlDocument = _File.GetXML(_Path, ahUtility.GetInstancePhysicalPath())
		' Re-parses the template behind an XML declaration that carries the configured encoding,
		' so saved definitions declare that encoding.
		_xmlInternal.LoadXml("<?xml version=""1.0"" encoding=""" & mySettings.Encoding & """?>" & doc.OuterXml)
		Return _xmlInternal
	End Function

	' Builds the definition of a sub report from the report template and saves it.
	' Returns Boolean indicating whether detail rows are displayed in the sub report

	Private Function BuildSubReport(ByRef DBInfo As ahMetadata, ByVal contentType As ahUtility.ContentType, ByVal sAltPath As String, ByRef ExtDef As ExternalDefinition,
									 ByVal ReportType As ReportType, ByVal Layer As Integer, ByVal SubPagingStyle As BaseReportContent.PagingStyle,
									 ByVal subPagingLocation As BaseReportContent.PagingLocation, ByVal InteractiveRows As Integer, ByVal sGroupStyle As String, ByRef al As ArrayList, ByVal isPreview As Boolean) As Boolean
		' Create empty report XML
		Dim bIsDetailRowDisplayed As Boolean = True
		' Mobile reports build from their own template; the choice is repeated at save time to
		' pick the folder.
		Dim sReportTemplate As String
		If Metadata.IsMobileReport Then
			sReportTemplate = "MobileReportTemplate"
		Else
			sReportTemplate = "ReportTemplate"
		End If
		Dim xmlOriginalRpt As New XmlDocument
		xmlOriginalRpt = xmlRpt
		xmlRpt = LoadDefinition(sReportTemplate)
		' Stays empty unless ReportType is one of the two sub report kinds, and it is also used as
		' the saved file name.
		Dim SubReportID As String = String.Empty
		Dim ParentRptID As String
		If isPreview Then
			' Preview IDs carry the session ID, so previews from different sessions get different
			' definition files.
			ParentRptID = "ahPreview" & System.Web.HttpContext.Current.Session.SessionID
		Else
			ParentRptID = "ahReport" & Metadata.ID.ToString
		End If
		If ReportType = NewReportBuilder.ReportType.GROUPED_SUB_REPORT Then
			' Grouped sub reports use the previous layer's level. Example: Layer 2 grouped gives
			' level 1, so "ahReport42" becomes "ahReport42_0sub" when ActiveContentIndex is 0.
			SubReportID = GetSubReportID(ParentRptID, Layer - 1)
		ElseIf ReportType = NewReportBuilder.ReportType.SUB_REPORT Then
			SubReportID = GetSubReportID(ParentRptID, Layer)
		End If

		' How is this layer displayed...table or crosstab?
		Select Case contentType
			Case ahUtility.ContentType.CT_Table
				DefineDataTable(DBInfo, ReportType, Layer, SubPagingStyle, subPagingLocation, InteractiveRows, Metadata.IsMobileReport)
				Dim _layerfeatures As ahLayerFeatures = Metadata.GetLayerFeatures(Layer)
				' Either flag hides detail rows, and that result is also the function's return
				' value.
				If _layerfeatures.NoDrillDown Or _layerfeatures.NoDetailRows Then
					bIsDetailRowDisplayed = False
				End If

			Case ahUtility.ContentType.CT_Crosstab
				' Set the width of the crosstab rows to 100%.
				Dim xCrosstabRows As XmlElement = xmlRpt.DocumentElement.SelectSingleNode("//*/Division[@ID='Report']/Rows[@Class='tblCenter']")
				If Not IsNothing(xCrosstabRows) Then
					xCrosstabRows.SetAttribute("Width", "100")
					xCrosstabRows.SetAttribute("WidthScale", "%")
				End If

				If ReportType = NewReportBuilder.ReportType.GROUPED_SUB_REPORT Then
					DefineCrosstab(DBInfo, Layer - 1)
				ElseIf ReportType = NewReportBuilder.ReportType.SUB_REPORT Then
					DefineCrosstab(DBInfo, Layer)
				End If
				' A crosstab sub report never shows detail rows, while a grouped crosstab keeps
				' the default of True.
				If ReportType = NewReportBuilder.ReportType.SUB_REPORT Then bIsDetailRowDisplayed = False
		End Select

		' The more-info row links on to the next layer, so it is only added when detail rows are
		' shown.
		If bIsDetailRowDisplayed Then SetMoreInfoRow(sGroupStyle, al, Layer, SubReportID)

		SetPaging()

		DefineRuntimeParameters(DBInfo)

		' Embeds a deep copy of the full metadata XML under the definition's root element.
		Dim xNode As XmlNode = xmlRpt.ImportNode(Metadata.XML, True)
		xmlRpt.DocumentElement.AppendChild(xNode)

		' Previews are not logged as report creations or changes.
		If Not isPreview Then LogReport(Layer)

		SetReportName()

		RemoveColumnPrototypes()

		DefineStyleSheet()

		SetMaxRecordMessage(True)

		subConvertDataLayersToActiveSQL(xmlRpt.DocumentElement)
		' The template must contain a Note element with a Note attribute, whose ahVersion
		' placeholder receives the assembly version. On a current service pack, the service pack
		' text is appended straight after that version.
		Dim _versionNote As XmlElement = xmlRpt.SelectSingleNode("//*/Note[@Note]")
		If ahUtility.IsCurrentSP() Then
			_versionNote.SetAttribute("Note", _versionNote.GetAttribute("Note").Replace("ahVersion", Assembly.GetExecutingAssembly.GetName.Version.ToString & ahUtility.ServicePackVersion()))
		Else
			_versionNote.SetAttribute("Note", _versionNote.GetAttribute("Note").Replace("ahVersion", Assembly.GetExecutingAssembly.GetName.Version.ToString))
		End If

		' Previews are written straight to _Definitions/_Reports as .cyrefen. Saved reports go through
		' DefinitionManager into the mobile or standard report folder.
		If isPreview Then
			Dim _File As New FileManager
			_File.SaveXML(SLASH & "_Definitions" & SLASH & "_Reports" & SLASH & SubReportID & ".cyrefen", xmlRpt, sAltPath)
		Else
			Dim Manager As New DefinitionManager(sAltPath, ExtDef)
			If Metadata.IsMobileReport Then
				Manager.SaveXML(FileManager.MOBILE_REPORT_FOLDER, SubReportID, xmlRpt)
			Else
				Manager.SaveXML(FileManager.REPORT_FOLDER, SubReportID, xmlRpt)

			End If
		End If

		' Returns the caller's own document to xmlRpt, so later steps go on building the parent
		' report.
		xmlRpt = xmlOriginalRpt
		Return bIsDetailRowDisplayed
	End Function

	''' <summary>
	''' Logs a create or modify entry with three key=value parameters: the report ID, its name and a
	''' type letter.
	''' </summary>
	Private Sub LogReport(ByVal Layer As Integer)
		Dim strParams() As String = New String(2) {}

		'Specific to log file
		strParams(0) = "ReportID=ahReport" & Metadata.ID

		Dim LogType As ahLogManager.LogAction
		' Layer 1 adds "sub" and deeper layers add "sub" plus the layer number. Example: ID 42 at
		' layer 3 gives "ReportID=ahReport42sub3". Layer 0 leaves the ID unchanged. Unlike
		' GetSubReportID, no content index is included here.
		If Layer = 1 Then
			strParams(0) += "sub"
		ElseIf Layer > 1 Then
			strParams(0) += "sub" & Layer.ToString()
		End If

		'Generic to log file
		strParams(1) = "ReportName=" & Metadata.Name

		' Folder types 0 to 3 map to S, P, U and L; any other value leaves the third parameter
		' unset.
		Select Case Metadata.FolderType

			Case 0
				strParams(2) = "ReportType=S"

			Case 1
				strParams(2) = "ReportType=P"

			Case 2
				strParams(2) = "ReportType=U"

			Case 3
				strParams(2) = "ReportType=L"

		End Select

		Dim l As New ahLogManager
		' myIsNew decides whether the entry counts as a creation or a modification.
		If myIsNew Then
			LogType = ahLogManager.LogAction.CreateReport
		Else
			LogType = ahLogManager.LogAction.ModifyReport
		End If

		l.InsertLog(LogType, New String() {strParams(0), strParams(1), strParams(2)})
	End Sub

	Private Sub AddPreviewMessage(ByVal bCheckActiveContent As Boolean)
		'There are two types of datasets allowed in Preview Methods, AltDB and LimitRow. To figure out if there is an issue of Subset data in this dataset in preview mode,
		'Check the data definitions present and their preview methods for every data block.
		Dim isSubsetDataObject As Boolean = False
		' With the flag set, only the primary object of the active content is checked; otherwise
		' each data structure is checked in turn.
		If bCheckActiveContent Then
			If Not IsNothing(Metadata.PrimaryObject) Then
				Select Case Metadata.PrimaryObject.Database.PreviewMethod
					Case "AltDB"
						isSubsetDataObject = True
						' A jump to AddMsg ends the search at the first subset preview method
						' found.
						GoTo AddMsg
					Case "LimitRow"
						isSubsetDataObject = True
						GoTo AddMsg
				End Select
			End If
		Else
			For Each DataStruct As DataStructure In Metadata.DataStructures
				If Not IsNothing(DataStruct.PrimaryObject) Then
					Select Case DataStruct.PrimaryObject.Database.PreviewMethod
						Case "AltDB"
							isSubsetDataObject = True
							GoTo AddMsg
						Case "LimitRow"
							isSubsetDataObject = True
							GoTo AddMsg
						Case Else
							Continue For
					End Select
				End If
			Next
		End If
AddMsg:
		If isSubsetDataObject Then
			' The notice becomes the first child of the first Body element, so it shows above the
			' report content. Nothing is added when there is no Body.
			Dim xParent As System.Xml.XmlElement = xmlRpt.SelectSingleNode("//Body")
			If Not IsNothing(xParent) Then
				Dim xLabel As System.Xml.XmlElement = xmlRpt.CreateElement("Label")
				xLabel.SetAttribute("ID", "ahlblPreview")
				xLabel.SetAttribute("Caption", "* Preview data is a subset of the actual data.")
				xParent.InsertBefore(xLabel, xParent.FirstChild)
			End If
		End If
	End Sub
	''' <summary>
	''' Example: parent "ahReport42" with ActiveContentIndex 0 gives "ahReport42_0sub" at level 1
	''' and "ahReport42_0sub3" at level 3.
	''' </summary>
	Private Function GetSubReportID(ByVal ParentReportID As String, ByVal SubReportLevel As Integer) As String
		If SubReportLevel = 1 Then
			Return ParentReportID & "_" & Metadata.ActiveContentIndex & "sub"
		Else
			Return ParentReportID & "_" & Metadata.ActiveContentIndex & "sub" & SubReportLevel.ToString
		End If
	End Function
	''' <summary>
	''' Derives a child ID from the caller's own ID. Example: "ahReport42_0sub" at level 2 gives
	''' "ahReport42_0sub2". At level 3, "ahReport42_0sub2" is cut right after its first "sub" and
	''' becomes "ahReport42_0sub3". Levels above 2 expect "sub" in MyReportID.
	''' </summary>
	Private Function GetMyChildsReportID(ByVal MyReportID As String, ByVal SubReportLevel As Integer) As String
		If SubReportLevel = 1 Then
			Return GetSubReportID(MyReportID, SubReportLevel)
		ElseIf SubReportLevel = 2 Then
			Return MyReportID & SubReportLevel.ToString
		Else
			Dim SubInd As Integer = MyReportID.IndexOf("sub")
			Dim sParentID As String = MyReportID.Remove(SubInd + 3, MyReportID.Length - (SubInd + 3))
			Return sParentID & SubReportLevel.ToString
		End If
	End Function

	Private Sub DefineHeader()
		' Title is copied from Name before the check below, so any report with a name gets a
		' header.
		Metadata.Title = Metadata.Name
		Metadata.ContentDescription = Metadata.Description
		Dim xHeaderInfo As XmlElement

		'Build the header only when something is shown in it.
		If Metadata.ShowDate Or Metadata.ShowTime Or Metadata.ShowTitle Or Metadata.Title <> String.Empty Then
			'Load the HeaderInfo defintion
			xmlDoc = New XmlDocument
			xmlDoc = LoadDefinition("HeaderInfo")
			' The searches below begin with "//", so they scan all of xmlDoc and not just this
			' Rows subtree.
			Dim xDoc As XmlElement = xmlDoc.SelectSingleNode("//Rows")

			'Analyse the report metadata and compute what values of header definition are not required.
			If Not (Metadata.ShowDate Or Metadata.ShowTime) Then
				For Each HeaderElmt As XmlElement In xDoc.SelectNodes("//*[@ahFeature='ShowDateTime']")
					HeaderElmt.ParentNode.RemoveChild(HeaderElmt)
				Next
			End If
			If Not Metadata.ShowDate Then
				For Each HeaderElmt As XmlElement In xDoc.SelectNodes("//*[@ahFeature='ShowDate']")
					HeaderElmt.ParentNode.RemoveChild(HeaderElmt)
				Next
			End If
			If Not Metadata.ShowTime Then
				For Each HeaderElmt As XmlElement In xDoc.SelectNodes("//*[@ahFeature='ShowTime']")
					HeaderElmt.ParentNode.RemoveChild(HeaderElmt)
				Next
			End If
			' The title container stays if either the title or the description is still shown.
			If Not Metadata.ShowTitle And Not Metadata.ShowDescription Then
				For Each HeaderElmt As XmlElement In xDoc.SelectNodes("//*[@ahFeature='ShowTitle']")
					HeaderElmt.ParentNode.RemoveChild(HeaderElmt)
				Next
			End If
			If Not Metadata.ShowTitle Or String.IsNullOrEmpty(Metadata.Title) Then
				For Each HeaderElmt As XmlElement In xDoc.SelectNodes("//*[@ahFeature='ReportTitle']")
					HeaderElmt.ParentNode.RemoveChild(HeaderElmt)
				Next
			Else
				For Each HeaderElmt As XmlElement In xDoc.SelectNodes("//*[@ahFeature='ReportTitle']")
					HeaderElmt.SetAttribute("Caption", Metadata.Title)
				Next
			End If
			If Not Metadata.ShowDescription Or String.IsNullOrEmpty(Metadata.ContentDescription) Then
				For Each HeaderElmt As XmlElement In xDoc.SelectNodes("//*[@ahFeature='ReportDescription']")
					HeaderElmt.ParentNode.RemoveChild(HeaderElmt)
				Next
			Else
				For Each HeaderElmt As XmlElement In xDoc.SelectNodes("//*[@ahFeature='ReportDescription']")
					HeaderElmt.SetAttribute("Caption", Metadata.ContentDescription)
				Next
			End If
			' Only the Rows fragment is imported. The header is skipped without error when the
			' template has no ReportHeader.
			Dim xRptHeader As XmlElement = xmlRpt.DocumentElement.SelectSingleNode("//" & GetRootElementName() & "/ReportHeader")
			If Not IsNothing(xRptHeader) Then
				Dim xNode As XmlNode = xmlRpt.ImportNode(xDoc, True)
				xRptHeader.AppendChild(xNode)
			End If
		End If
	End Sub

	Private Sub DefineFooter()
		With Metadata
			' The footer fragment is built only when at least one of the ten export links is
			' enabled.
			If (.HasArchiveLink Or .HasCSVLink Or .HasExcelLink Or .HasPDFLink Or .HasPrintableLink Or .HasSearchableLink Or .HasSendMail Or .HasWordLink Or .HasXMLLink Or .HasPPTLink) Then
				xmlDoc = New XmlDocument
				xmlDoc = LoadDefinition("Export")
				Dim xDoc As XmlElement = xmlDoc.SelectSingleNode("//Division[@ID='Footer']")

				If Not .HasPrintableLink Then
					Dim rptAttr As XmlElement
					For Each rptAttr In xDoc.SelectNodes("//*[@ahFeature='LinkPrintable']")
						rptAttr.ParentNode.RemoveChild(rptAttr)
					Next
				End If

				If Not .HasSearchableLink Then
					Dim rptAttr As XmlElement
					For Each rptAttr In xDoc.SelectNodes("//*[@ahFeature='LinkSearchable']")
						rptAttr.ParentNode.RemoveChild(rptAttr)
					Next
				End If

				If Not .HasExcelLink Then
					Dim rptAttr As XmlElement
					For Each rptAttr In xDoc.SelectNodes("//*[@ahFeature='LinkExcel']")
						rptAttr.ParentNode.RemoveChild(rptAttr)
					Next
				End If

				If Not .HasWordLink Then
					Dim rptAttr As XmlElement
					For Each rptAttr In xDoc.SelectNodes("//*[@ahFeature='LinkWord']")
						rptAttr.ParentNode.RemoveChild(rptAttr)
					Next
				End If

				'Unless the PPT flag is AdHoc, the plugin PPT link is kept and its export action
				'is set to do the server side processing.
				If Not .HasPPTLink Then
					Dim rptAttr As XmlElement
					For Each rptAttr In xDoc.SelectNodes("//*[@ahFeature='LinkPPT']")
						rptAttr.ParentNode.RemoveChild(rptAttr)
					Next
				Else
					InitiateMySettings()
					' With the AdHoc flag, the plugin link is removed and the ad hoc link kept.
					' Otherwise the ad hoc link goes and the actPPT action is switched to
					' ConvertDoc with the exportHTML task.
					If mySettings.PPTFlag = "AdHoc" Then
						Dim rptAttr As XmlElement
						For Each rptAttr In xDoc.SelectNodes("//*[@ahFeature='LinkPPTPlugin']")
							rptAttr.ParentNode.RemoveChild(rptAttr)
						Next
					Else
						Dim rptAttr As XmlElement
						For Each rptAttr In xDoc.SelectNodes("//*[@ahFeature='LinkPPTAdHoc']")
							rptAttr.ParentNode.RemoveChild(rptAttr)
						Next
						Dim xnAction As XmlElement = xmlDoc.SelectSingleNode("//*/Action[@ID='actPPT']")
						xnAction.SetAttribute("Process", "ConvertDoc")
						xnAction.SetAttribute("TaskID", "exportHTML")
					End If
				End If

				If Not .HasPDFLink Then
					Dim rptAttr As XmlElement
					For Each rptAttr In xDoc.SelectNodes("//*[@ahFeature='LinkPdf']")
						rptAttr.ParentNode.RemoveChild(rptAttr)
					Next
				End If

				If Not .HasCSVLink Then
					Dim rptAttr As XmlElement
					For Each rptAttr In xDoc.SelectNodes("//*[@ahFeature='LinkCSV']")
						rptAttr.ParentNode.RemoveChild(rptAttr)
					Next
				Else
					InitiateMySettings()
					' Only the exact setting value "True" adds the CSV plugin call. It is attached
					' to the report root and runs DataTableToCsv at the LoadDefinition engine
					' event.
					If (mySettings.GetAdHocSetting("ahServerCSV", "") = "True") Then
						Dim xPlugin As XmlElement = xmlRpt.CreateElement("PluginCall")
						xPlugin.SetAttribute("PluginName", "ahPlugin")
						xPlugin.SetAttribute("PluginTypeName", "ahPlugin.ahPlugin")
						xPlugin.SetAttribute("PluginMethod", "DataTableToCsv")
						xPlugin.SetAttribute("EngineEvent", "LoadDefinition")
						xPlugin.SetAttribute("ID", "CsvPlugin")

						Dim xnParent As XmlElement = xmlRpt.DocumentElement.SelectSingleNode("//" & GetRootElementName())
						xnParent.AppendChild(xmlRpt.ImportNode(xPlugin, True))

					End If
				End If

				If Not .HasXMLLink Then
					Dim rptAttr As XmlElement
					For Each rptAttr In xDoc.SelectNodes("//*[@ahFeature='LinkXML']")
						rptAttr.ParentNode.RemoveChild(rptAttr)
					Next
				End If

				If Not .HasArchiveLink Then
					Dim rptAttr As XmlElement
					For Each rptAttr In xDoc.SelectNodes("//*[@ahFeature='LinkArchive']")
						rptAttr.ParentNode.RemoveChild(rptAttr)
					Next
				ElseIf myIsPreview Then
					Dim ArchiveLinks As XmlElement
					Dim AchiveImage As XmlElement
					Dim HandlerNode As XmlElement
					Dim ActionNode As XmlElement
					Dim TargetNode As XmlElement
					For Each ArchiveLinks In xDoc.SelectNodes("//*[@ahFeature='LinkArchive']")
						'In Preview mode the archive link name shows "Link error or timeout". Hence the link is disabled.
						AchiveImage = ArchiveLinks.SelectSingleNode("Image")
						' Clears the image's existing children so the new onclick handler is its
						' only action.
						While AchiveImage.HasChildNodes
							AchiveImage.RemoveChild(AchiveImage.FirstChild)
						End While
						HandlerNode = xmlDoc.CreateElement("EventHandler")
						HandlerNode.SetAttribute("ID", "ehLinkArchive")
						HandlerNode.SetAttribute("DhtmlEvent", "onclick")
						AchiveImage.AppendChild(HandlerNode)

						ActionNode = xmlDoc.CreateElement("Action")
						ActionNode.SetAttribute("Type", "Link")
						ActionNode.SetAttribute("ID", "actLinkArchive")
						HandlerNode.AppendChild(ActionNode)

						TargetNode = xmlDoc.CreateElement("Target")
						TargetNode.SetAttribute("Type", "Link")
						TargetNode.SetAttribute("ID", "tgtLinkArchive")
						TargetNode.SetAttribute("Link", "javascript: alert('This feature is not available in preview mode.'); return false;")
						ActionNode.AppendChild(TargetNode)
					Next
				End If
				If Not .HasSendMail Then
					Dim rptAttr As XmlElement
					For Each rptAttr In xDoc.SelectNodes("//*[@ahFeature='LinkSendMail']")
						rptAttr.ParentNode.RemoveChild(rptAttr)
					Next
				Else
					' The template must hold LinkParams under actSendMail, since it is written
					' without a null check.
					Dim xn As XmlElement = xmlDoc.SelectSingleNode("//*/Action[@ID='actSendMail']/LinkParams")
					xn.SetAttribute("SendMailExportFormat", .SendMailExportType)
				End If
				' Imports the Footer division into ReportFooter; nothing is added when the
				' template lacks that element.
				Dim xReportFooter As XmlElement = xmlRpt.DocumentElement.SelectSingleNode("//" & GetRootElementName() & "/ReportFooter")
				If Not IsNothing(xReportFooter) Then
					Dim xNode As XmlNode = xmlRpt.ImportNode(xDoc, True)
					xReportFooter.AppendChild(xNode)
				End If
			End If
		End With
	End Sub
	Private Sub DefineLabel()
		'Do any files need to be included?
		Dim _label As ngLabel = Metadata.GetLabel
		' An empty caption adds nothing to the report.
		If _label.Caption <> String.Empty Then
			'Load needed files
			xmlDoc = New XmlDocument
			xmlDoc = LoadDefinition("LabelInfo")

			'Set Values 
			Dim xLblLabel As XmlElement = xmlDoc.SelectSingleNode("//Label[@ID='ahLabel']")
			xLblLabel.SetAttribute("Caption", _label.Caption)
			' The content index suffix keeps IDs distinct when several labels go into one report.
			' Example: index 2 gives "ahLabel2".
			xLblLabel.SetAttribute("ID", "ahLabel" & Metadata.ActiveContentIndex)
			xLblLabel.SetAttribute("Format", "Preserve Line Feeds")

			'Full width or wrapped?
			Dim xLblLabelParent As XmlElement
			' FullWidth imports the Rows wrapper with the style on its first Column; otherwise
			' only the Label is imported, with the style set on it.
			If _label.LabelType = "FullWidth" Then
				xLblLabelParent = xmlDoc.SelectSingleNode("//Rows")
				Dim XmlLblColumn As XmlElement = xLblLabelParent.SelectSingleNode("//Column")
				XmlLblColumn.SetAttribute("Class", _label.Appearance)
			Else
				xLblLabelParent = xmlDoc.SelectSingleNode("//Label")
				xLblLabelParent.SetAttribute("Class", _label.Appearance)
			End If

			'Add to the report
			Dim xDataSection As XmlElement = xmlRpt.DocumentElement.SelectSingleNode("//*/Division[@ID='DataSection']")
			' The DataSection division must exist in xmlRpt, since it is used without a null
			' check.
			xDataSection.AppendChild(xmlRpt.ImportNode(xLblLabelParent, True))

			'Add line break after each report element to eliminate scroll bar. Default styles set font-size of .5 which prevents line-height from defaulting to weird fonts across devices
			xDataSection.AppendChild(xmlRpt.CreateElement("LineBreak"))
		End If
	End Sub
	Private Sub DefineImage()
		'Do any files need to be included?
		Dim _image As ngImage = Metadata.GetImage
		' Nothing is added when there is no image or its URL is empty.
		If Not IsNothing(_image) Then
			If _image.ImageURL <> String.Empty Then
				'Load needed files
				xmlDoc = New XmlDocument
				xmlDoc = LoadDefinition("ImageInfo")

				'Set Values 
				Dim xmlImgImage As XmlElement = xmlDoc.SelectSingleNode("//Image[@ID='ahImage']")
				With xmlImgImage
					' The image URL is stored in the Caption attribute.
					.SetAttribute("Caption", _image.ImageURL)
					.SetAttribute("ID", "ahImage" & Metadata.ActiveContentIndex)
					.SetAttribute("Class", _image.Appearance)
					.SetAttribute("AltText", "Image")
				End With
				Dim xmlImgImageParent As XmlElement = xmlDoc.SelectSingleNode("//Division")
				' The wrapping division also takes the content index suffix, as in
				' "ImageSection2", so each image section gets its own ID.
				xmlImgImageParent.SetAttribute("ID", "ImageSection" & Metadata.ActiveContentIndex)
				Dim xDataSection As XmlElement = xmlRpt.DocumentElement.SelectSingleNode("//*/Division[@ID='DataSection']")

				'Add to the report
				xDataSection.AppendChild(xmlRpt.ImportNode(xmlImgImageParent, True))
				'Add line break after each report element to eliminate scroll bar. Default styles set font-size of .5 which prevents line-height from defaulting to weird fonts across devices
				xDataSection.AppendChild(xmlRpt.CreateElement("LineBreak"))
			End If
		End If
	End Sub

End Class
