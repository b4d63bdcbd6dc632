' Loads a saved report definition from XML into this report metadata object and returns an error
' message, which is empty on success and is also written to the error log on failure. InternalLoad
' finds the XML either by report name or by file path, reads the version note and makes sure an
' AdhocMetadata element exists. It fills myBaseDataset before calling GetDSsAndContents, because
' each data structure built there starts from a copy of it. GetDSsAndContents builds
' myDataStructures through the recursive SetDataSourceFromXML, adds the object columns and then
' creates the contents in myContents. InternalLoad then applies print and stylesheet settings,
' picks the active content and step, and for stored reports calls ConvertCustomTableColumns to
' turn calculated table columns into custom ones.
Imports System
Imports System.Collections
Imports System.Data
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Linq
Imports System.Xml
Imports System.Web.HttpContext

Imports rdServer
Imports System.Web
Imports ahTaskScheduler

Partial Public Class ngReportMetadata
	Implements ICloneable
	'
	'**************** Report Metadata definition 
	'
#Region "Report Metadata definition"
#End Region


#Region "metadata persistent storage"
	'
	'********************  Report Metadata 
	'
	Private Function InternalLoad(ByVal sReport As String, ByVal Roles As String, ByVal ReportName As String) As String
		Dim oFileManager As New FileManager
		Dim oXMLDoc As XmlDocument
		Dim oResources As New ahResourceManager("GarlanixAdHoc")
		Dim sErrMsg As String = String.Empty
		' Stored before anything else, because SetDataSourceFromXML passes myRoles rather than its
		' own Roles parameter, so both must hold the caller's roles.
		myRoles = Roles
		Try
			Dim mySettings As ahSettings = ahUtility.NewSettings
			Dim sReportsFolder As String
			' Only ".cyrefen" files use the alternate definition folder, falling back to the instance
			' path when that setting is empty.
			If sReport.EndsWith(".cyrefen") Then
				sReportsFolder = mySettings.AltDefFolder
				If sReportsFolder = String.Empty Then sReportsFolder = ahUtility.GetInstancePhysicalPath()

			Else
				'We expect ahUtility.GetInstancePhysicalPath() to be not an empty string
				sReportsFolder = ahUtility.GetInstancePhysicalPath()
			End If

			' Load messages
			LoadMessageSettings()
			Dim eleMetadata As XmlNode
			Dim eleGeneral As XmlElement
			Dim eleStyleSheet As XmlElement
			Dim DbInfo As New ahMetadata(myDBContext.MetadataConnection)
			Dim defaultActiveItemID As Integer
			Dim defaultActiveItemIDAttribute As XmlAttribute
			Dim hasActiveContent As Boolean = True ' false value could be set later when cyrefen has more contents but defaultActiveItemID=0

			' A non-empty ReportName is looked up through DefinitionManager in the mobile or
			' regular report folder, chosen by IsMobileReport; otherwise sReport is treated as a
			' file path resolved against the folder chosen above.
			If ReportName <> String.Empty Then
				Dim oDefinitionManager As New DefinitionManager(sReportsFolder, mySettings.ExtDef)
				If IsMobileReport Then
					oXMLDoc = oDefinitionManager.GetXML(FileManager.MOBILE_REPORT_FOLDER, ReportName)
				Else
					oXMLDoc = oDefinitionManager.GetXML(FileManager.REPORT_FOLDER, ReportName)
				End If
			Else	' contstructor sReport contains name and path to the report definition file 
				oXMLDoc = oFileManager.GetXML(sReport, sReportsFolder)
			End If
			' Version parsing has its own guard so that a malformed note cannot abort the whole
			' load; any exception here just yields "unknown".
			Try
				Dim eleAdhocNote As XmlElement = CType(oXMLDoc.SelectSingleNode("//*/Note[@Note]"), XmlElement)
				If Not IsNothing(eleAdhocNote) Then
					Dim sAdHocNote As String = eleAdhocNote.GetAttribute("Note")
					' The version starts eight characters after the word "version", which is its
					' seven letters plus a separator. For the note "built with version 10.2." this
					' gives "10.2.", and the trailing dot is then removed. Without the word,
					' IndexOf returns -1 and the text starts at index 7; a note shorter than that
					' throws and ends as "unknown".
					myVersion = sAdHocNote.Substring(sAdHocNote.IndexOf("version") + 8)
					'Remove the trailing .
					If myVersion.EndsWith(".") Then
						myVersion = myVersion.Remove(myVersion.Length - 1, 1)
					End If
					myVersion = myVersion.Trim
				Else
					myVersion = "unknown"
				End If
			Catch
				myVersion = "unknown"

			End Try

			'Now try to read basic report metadata
			'In here we populate:
			'  myBaseDataset with available table and column objects
			'  myDataStructures collection with data structures of metadata and resources (datastructures do not use core library classes)
			'
			eleMetadata = oXMLDoc.SelectSingleNode("/" & GetRootElementName() & "/AdhocMetadata")
			' A definition without AdhocMetadata gets a minimal one holding a single Content whose
			' item, index and content IDs are all 1, named from the RC_Header resource, so the
			' later steps still have contents to read.
			If IsNothing(eleMetadata) Then
				eleMetadata = oXMLDoc.SelectSingleNode("/" & GetRootElementName()).AppendChild(oXMLDoc.CreateElement("AdhocMetadata"))
				Dim eleContent As XmlElement = eleMetadata.AppendChild(oXMLDoc.CreateElement("Contents")).AppendChild(oXMLDoc.CreateElement("Content"))
				eleContent.SetAttribute("ItemID", "1")
				eleContent.SetAttribute("ItemIndex", "1")
				eleContent.SetAttribute("ContentID", "1")
				eleContent.SetAttribute("ContentName", oResources.GetResourceObject("RC_Header"))
				eleContent.SetAttribute("ContentTitle", "")
			End If
			' Must run before GetDSsAndContents, which assigns myBaseDataset.Copy to every data
			' structure it creates.
			myBaseDataset = DbInfo.V10GetBaseObjectsAndColumns(myModifiedUserID, myRoles, DefaultDatabaseConnectionID)
			GetDSsAndContents(eleMetadata, DbInfo, myRoles)
			Dim s As String
			' Session parameters are searched in the text of the whole document, not only in the
			' metadata element.
			s = oXMLDoc.OuterXml
			GetSessionParameters(s)
			'
			'report preferences element in the xml.
			'
			eleGeneral = eleMetadata.SelectSingleNode("General")
			If Not eleGeneral Is Nothing Then
				'stylesheet name is comming from the xml and it is not recalculated by the theme
				myStylesheet = eleGeneral.GetAttribute("Template") & ".css"
				' Only the exact value "Portrait" gives portrait; any other value, including a
				' missing attribute, gives landscape.
				If eleGeneral.GetAttribute("PrintablePageOrientation") = "Portrait" Then
					PrintSettings.Orientation = PrintablePage.PageOrientation.PORTRAIT
				Else
					PrintSettings.Orientation = PrintablePage.PageOrientation.LANDSCAPE
				End If

				'
				'Setting print layout just values
				'
				PrintSettings.ShowPageNumber = (eleGeneral.GetAttribute("ShowPrintablePageNr") = "ON")
				' GetAttribute returns an empty string for a missing attribute, so a definition
				' without PrintablePageType passes an empty type to PaperType.
				Dim s_PrintableSize As String = eleGeneral.GetAttribute("PrintablePageType")
				Dim newPaperSize As New PaperType(s_PrintableSize, "")
				PrintSettings.PaperSize = newPaperSize
			Else
				' The General element is added empty, and the print settings keep their current
				' values.
				eleGeneral = eleMetadata.AppendChild(oXMLDoc.CreateElement("General"))
			End If


			' A StyleSheet element anywhere in the document overrides the Template-based
			' stylesheet set above and also supplies the default theme.
			eleStyleSheet = oXMLDoc.SelectSingleNode("//StyleSheet")
			If Not eleStyleSheet Is Nothing Then
				myStylesheet = eleStyleSheet.GetAttribute("StyleSheet")
				myDefaultTheme = eleStyleSheet.GetAttribute("Theme")
			End If

			' Original ask parameters are fetched only when the report has a positive ID.
			If myID > 0 Then
				myOriginalAskParams = DbInfo.GetReportParameters(myID.ToString, "-1", False, False)
			End If

			' set acive content and step index
			'
			defaultActiveItemID = 1 'first content
			' DefaultActiveItemID is a 1-based position in myContents, and the first content is
			' used when the attribute is missing. A value of 0 still activates the first content
			' for its data, but it clears hasActiveContent so that the step index resets to 1.
			defaultActiveItemIDAttribute = CType(eleMetadata.Attributes("DefaultActiveItemID"), XmlAttribute)
			If Not IsNothing(defaultActiveItemIDAttribute) Then
				defaultActiveItemID = CType(defaultActiveItemIDAttribute.Value, Integer)
			End If

			If defaultActiveItemID = 0 Then
				If myContents.Count > 0 Then
					myActiveContent = CType(myContents(0), BaseReportContent)
					SetActiveData()
				End If
				hasActiveContent = False
			Else
				' Example: a DefaultActiveItemID of 3 with four contents picks myContents(2).
				' Nothing is chosen here if a content is already active or if fewer contents exist
				' than the ID.
				If IsNothing(myActiveContent) And (myContents.Count >= defaultActiveItemID) Then
					' if for some reason user does not have selected the first content this code is executed and the active content is set manualy
					myActiveContent = CType(myContents(defaultActiveItemID - 1), BaseReportContent)
				End If
				SetActiveData()
				' Calculated table columns are converted into custom columns only for reports with
				' a positive ID.
				If ID > 0 Then
					ConvertCustomTableColumns(DbInfo)
				End If
			End If

			' myDataStructures is indexed from 1. GetDSsAndContents adds a fallback structure when
			' none was read, so this entry exists.
			If IsNothing(myActiveDataStructure) Then
				myActiveDataStructure = CType(myDataStructures(1), DataStructure)
			End If
			If hasActiveContent Then
				' The saved step index is applied only when there is an active content; otherwise
				' the wizard starts at step 1.
				Dim defaultActiveStepIDAttribute As XmlAttribute = CType(eleMetadata.Attributes("ActiveStepIndex"), XmlAttribute)
				If Not IsNothing(defaultActiveStepIDAttribute) Then
					ActiveStepIndex = CType(defaultActiveStepIDAttribute.Value, Integer)
				End If
			Else
				ActiveStepIndex = 1
			End If
		Catch oEx As Exception
			' The inner exception's message comes first, followed by the outer one, for example
			' "Inner error X Y".
			If Not IsNothing(oEx.InnerException) Then
				sErrMsg = "Inner error " & oEx.InnerException.Message & " "
			End If
			sErrMsg &= oEx.Message
			ahErrorLog.AddEntry("ReportConfigManager", sErrMsg, False, False, "", "")
		End Try
		Return sErrMsg

	End Function


	''' <summary>
	''' Converts every calculated table column of the active content into a custom column, one per
	''' pass. Each pass scans from the start; at the first calculated column it registers a custom
	''' column, deletes the calculated one by position, appends the new one and restarts, because
	''' the list has changed. The loop ends when the list is empty or a full pass finds no
	''' calculated column. Example: from [A, Calc, B], Calc at position 1 is replaced, leaving [A,
	''' B, new], and the next pass runs through all three columns.
	''' </summary>
	Private Sub ConvertCustomTableColumns(ByRef DbInfo As ahMetadata)
		Dim bConvert As Boolean = True
		While bConvert
			Dim tcolls As ArrayList = myActiveContent.GetTableColumns
			If tcolls.Count = 0 Then
				Exit Sub
			End If
			Dim i As Integer = 0
			For Each tcoll As TableColumn In tcolls
				If tcoll.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
					' Here i is the position of the calculated column, because it was only
					' incremented past columns that are not calculated.
					Dim newcolumn As String = AddCustomColumn(DbInfo, tcoll.Header, tcoll.CalculationPresentation, tcoll.Definition, tcoll.DataType)
					myActiveContent.TableColumnDelete(i, False)
					AddTableColumn(newcolumn)
					Exit For
				Else
					i += 1
				End If
				' Reaching the count means a whole pass found no calculated column, so the outer
				' loop stops.
				If i = tcolls.Count Then
					bConvert = False
				End If
			Next
		End While
	End Sub
#End Region

	''' <summary>
	''' Builds myDataStructures from the DataStructure nodes and then myContents from the Content
	''' nodes. The XPath expressions start with "//", so they search the whole document and not only
	''' eleMetadata.
	''' </summary>
	Private Sub GetDSsAndContents(ByRef eleMetadata As XmlNode, ByRef DBInfo As ahMetadata, ByVal Roles As String)
		Dim sDummy As String = String.Empty
		'Init DataStructures
		'
		Dim oChildNode As XmlNode
		Dim oDSNode As XmlNode
		Dim oDataStructure As DataStructure
		Dim j As Integer = 0
		' The content with ContentID 0 supplies the wizard tabs and the name used for every data
		' structure.
		Dim oContentData As AvailContentDetails = wizSettings.GetContentByContentID(0)
		Dim bNewDSStructure As Boolean = False
		For Each oDSNode In eleMetadata.SelectNodes("//DataStructures/DataStructure")
			j += 1
			oDataStructure = New DataStructure
			oDataStructure.Steps = oContentData.WizardTabs
			oDataStructure.Name = oContentData.ContentName
			' A DataStructure without an ID attribute throws here, and InternalLoad catches the
			' exception and reports it.
			oDataStructure.ID = oDSNode.Attributes("ID").Value
			oDataStructure.Index = j
			If Not IsNothing(oDSNode.Attributes("FriendlyName")) Then
				oDataStructure.FriendlyName = oDSNode.Attributes("FriendlyName").Value
			End If
			If Not IsNothing(oDSNode.Attributes("Distinct")) Then
				oDataStructure.IsDistinct = CBool(oDSNode.Attributes("Distinct").Value)
			End If
			If Not IsNothing(oDSNode.Attributes("CategoryID")) Then
				oDataStructure.CategoryID = CInt(oDSNode.Attributes("CategoryID").Value)
			Else
				oDataStructure.CategoryID = 0
			End If
			oDataStructure.ObjectsAndColumns = myBaseDataset.Copy
			' Keyed by ID so that contents can later find their structure by their
			' DataStructureID.
			myDataStructures.Add(oDataStructure, oDataStructure.ID, Nothing, Nothing)

			Dim eleSource As XmlElement = CType(oDSNode.SelectSingleNode("DataSource"), XmlElement)
			' Objects are read only when the structure has a DataSource. Registering the data
			' source tree first allows the regular objects below to be found by key or by
			' identifier.
			If Not IsNothing(eleSource) Then
				SetDataSourceFromXML(0, DBInfo, eleSource, oDataStructure, Roles, "", "0")
				For Each oChildNode In oDSNode.SelectNodes("Objects/Object")
					Dim goodObject As XmlElement = CType(oChildNode, XmlElement)
					Dim iObjectID As Integer = CType(goodObject.GetAttribute("ObjectID"), Integer)
					' An Object without an ObjectKey attribute sets bNewDSStructure, which is
					' passed to the formula helpers. The same missing attribute switches the
					' regular-object lookup below to the identifier.
					If IsNothing(goodObject.Attributes("ObjectKey")) Then
						bNewDSStructure = True
					Else
						bNewDSStructure = False
					End If

					' Negative object IDs select pseudo-objects: -1 is calculated, -2 is
					' statistical and -3 is custom. Any other ID is a regular object that was
					' already registered from the data source tree.
					Select Case iObjectID
						Case -1	'Calculated
							oDataStructure.AddCalculationObject()

							For Each goodColumn As XmlElement In goodObject.SelectNodes("Columns/Column")
								Dim coll_ColumnID As Integer = CType(goodColumn.GetAttribute("ColumnID"), Integer)
								Dim coll_ColumnName As String = goodColumn.GetAttribute("ColumnName")
								Dim coll_formula As String = goodColumn.GetAttribute("Formula")
								Dim coll_label As String
								Dim hasBroken As Boolean
								' The display label is resolved from the formula before the
								' formula is repaired, and hasBroken is set through the call.
								coll_label = oDataStructure.ResolveObjectKeysToLabel(coll_formula, hasBroken, bNewDSStructure)
								Dim dataTypeStr As String = goodColumn.GetAttribute("DataType")
								Dim columnDataType As OleDbType
								' A missing DataType falls back to OleDbType.Integer.
								If dataTypeStr <> "" Then
									columnDataType = CType(CInt(dataTypeStr), OleDbType)
								Else
									columnDataType = OleDbType.Integer
								End If
								coll_formula = oDataStructure.RepairActualFormula(coll_formula, bNewDSStructure)
								oDataStructure.AddCalculatedColumn(coll_ColumnID, coll_ColumnName, coll_formula, coll_label, columnDataType, hasBroken)
							Next

							' Once its columns are added, the pseudo-object row "-1" in table Tb
							' becomes a data source object with all its child columns
							' unrestricted, and it is selected with empty keys.
							Dim oCalcColumnRow As DataRow = oDataStructure.ObjectsAndColumns.Tables("Tb").Rows.Find("-1")
							Dim spObject As AHDataSourceObject
							Dim oColumnRow As DataRow
							spObject = SharedFunctions.CreateDataSourceObject(DBInfo, oDataStructure, oCalcColumnRow, Nothing)
							For Each oColumnRow In oCalcColumnRow.GetChildRows("ObjectsToColumns")
								SharedFunctions.AddDSObjectColumn(spObject, oColumnRow, 0).Restricted = False
							Next
							oDataStructure.AddSelectedDSObject("", DBInfo, Roles, spObject, "")


						Case -2	'Stat objects
							oDataStructure.AddStatisticalObject()
							For Each goodColumn As XmlElement In goodObject.SelectNodes("Columns/Column")
								Dim coll_ColumnID As Integer = CType(goodColumn.GetAttribute("ColumnID"), Integer)
								Dim coll_ColumnName As String = goodColumn.GetAttribute("ColumnName")
								Dim coll_Formula As String = goodColumn.GetAttribute("Formula").Trim
								Dim coll_RollingObjectKey As String
								Dim coll_preventGrouping As Boolean = False
								' Returns the base key used for rolling the statistic and may set
								' coll_preventGrouping through the call.
								coll_RollingObjectKey = oDataStructure.GetBaseKeyForStat(coll_Formula, coll_preventGrouping, bNewDSStructure)
								Dim FuncionTypeStr As String = goodColumn.GetAttribute("FunctionType")
								Dim t As AHDataSourceColumn.StatisticalFunction
								' A missing FunctionType falls back to Rank. Every statistical
								' column is added as Decimal with the "General Number" format.
								If FuncionTypeStr <> "" Then
									t = CType(CInt(FuncionTypeStr), AHDataSourceColumn.StatisticalFunction)
								Else
									t = AHDataSourceColumn.StatisticalFunction.Rank
								End If
								oDataStructure.AddStatisticalColumn(coll_ColumnName, coll_Formula, coll_RollingObjectKey, t, coll_preventGrouping, coll_ColumnID, OleDbType.Decimal, "General Number")
							Next
							Dim oStatColumnRow As DataRow = oDataStructure.ObjectsAndColumns.Tables("Tb").Rows.Find("-2")
							Dim spObject As AHDataSourceObject
							spObject = SharedFunctions.CreateDataSourceObject(DBInfo, oDataStructure, oStatColumnRow, Nothing)
							For Each oColumnRow As DataRow In oStatColumnRow.GetChildRows("ObjectsToColumns")
								SharedFunctions.AddDSObjectColumn(spObject, oColumnRow, 0).Restricted = False
							Next
							oDataStructure.AddSelectedDSObject("", DBInfo, Roles, spObject, "")
						Case -3 ' custom objects
							oDataStructure.AddCustomObject()

							For Each goodColumn As XmlElement In goodObject.SelectNodes("Columns/Column")
								Dim coll_ColumnID As Integer = CType(goodColumn.GetAttribute("ColumnID"), Integer)
								Dim coll_ColumnName As String = goodColumn.GetAttribute("ColumnName")
								Dim coll_formula As String = goodColumn.GetAttribute("Formula")
								Dim coll_label As String
								Dim hasBroken As Boolean
								coll_label = oDataStructure.ResolveObjectKeysToLabel(coll_formula, hasBroken, bNewDSStructure)
								Dim dataTypeStr As String = goodColumn.GetAttribute("DataType")
								Dim columnDataType As OleDbType
								If dataTypeStr <> "" Then
									columnDataType = CType(CInt(dataTypeStr), OleDbType)
								Else
									columnDataType = OleDbType.Integer
								End If
								coll_formula = oDataStructure.RepairActualFormula(coll_formula, bNewDSStructure)
								oDataStructure.AddCustomColumn(coll_ColumnID, coll_ColumnName, coll_formula, coll_label, columnDataType, hasBroken)
							Next

							Dim oCustomColumnRow As DataRow = oDataStructure.ObjectsAndColumns.Tables("Tb").Rows.Find("-3")
							Dim spObject As AHDataSourceObject
							Dim oColumnRow As DataRow
							spObject = SharedFunctions.CreateDataSourceObject(DBInfo, oDataStructure, oCustomColumnRow, Nothing)
							For Each oColumnRow In oCustomColumnRow.GetChildRows("ObjectsToColumns")
								SharedFunctions.AddDSObjectColumn(spObject, oColumnRow, 0).Restricted = False
							Next
							oDataStructure.AddSelectedDSObject("", DBInfo, Roles, spObject, "")

						Case Else	'regular objects
							Dim SelectedObject As AHDataSourceObject = Nothing
							If IsNothing(goodObject.Attributes("ObjectKey")) Then
								Dim objectIdentifier As String = goodObject.GetAttribute("ObjectIdentifier")
								SelectedObject = oDataStructure.GetSelectedObjectByOldIdentifier(objectIdentifier)
							Else
								Dim objectKey As String = goodObject.GetAttribute("ObjectKey")
								SelectedObject = oDataStructure.GetSelectedDSObjectByKey(objectKey)
							End If

							For Each goodColumn As XmlElement In goodObject.SelectNodes("Columns/Column")
								Dim goodColumnID As Integer = CType(goodColumn.GetAttribute("ColumnID"), Integer)
								Dim goodColumnName As String = goodColumn.GetAttribute("ColumnName")
								' Each saved column is matched first by ID and then by name. An
								' unmatched column is kept as a deleted column. It takes its
								' current database name when the ID still belongs to the same
								' object, and otherwise the saved name with " (Broken)" appended,
								' for example "Amount (Broken)".
								Dim vCollColumn As AHDataSourceColumn = SelectedObject.GetColumnByIDThenName(goodColumnID, goodColumnName)
								If vCollColumn Is Nothing Then
									Dim olddbrow As DataRow = DBInfo.GetColumn(goodColumnID)
									sDummy = String.Empty
									If Not IsNothing(olddbrow) AndAlso CInt(olddbrow("ObjectID")) = SelectedObject.ObjectID Then
										sDummy = olddbrow("ColumnName").ToString
									Else
										sDummy = goodColumnName & " (Broken)"
									End If
									Dim deletedrow As DataRow = oDataStructure.AddDeletedColumn(SelectedObject, goodColumnID, sDummy, "D")
									vCollColumn = SharedFunctions.AddDSObjectColumn(SelectedObject, deletedrow, 0)
									vCollColumn.Restricted = False
								Else
									' A column matched by name under a different ID keeps the
									' saved ID as OrigColumnID. A matched column that is
									' restricted for this user is flagged broken rather than
									' dropped.
									If vCollColumn.ColumnID <> goodColumnID Then
										vCollColumn.bColumnIDChanged = True
										vCollColumn.OrigColumnID = goodColumnID
									End If
									If vCollColumn.Restricted = True Then
										vCollColumn.Broken = True
									End If
									vCollColumn.Used = True
								End If
							Next
					End Select
				Next
				' Ordering and parameters are read only after all objects and columns are in
				' place, and they are limited by MaxReportRecords.
				oDataStructure.GetOrderAndParamFromXML(oDSNode, MaxReportRecords, DBInfo)
			End If

		Next

		' in case something is wrong in cyrefen file
		'
		If myDataStructures.Count = 0 Then
			' Runs when no DataStructure node was loaded. It adds one structure with a generated
			' ID and CategoryID -1, so myDataStructures(1) exists here and in InternalLoad.
			oDataStructure = New DataStructure
			oDataStructure.Steps = oContentData.WizardTabs
			oDataStructure.ID = UniqueDataStructureID()
			j += 1
			oDataStructure.Index = j
			oDataStructure.Name = oContentData.ContentName
			oDataStructure.CategoryID = -1
			oDataStructure.ObjectsAndColumns = myBaseDataset.Copy
			myDataStructures.Add(oDataStructure, oDataStructure.ID, Nothing, Nothing)
		End If


		'Init content collection
		'
		Dim ciContent As Integer = 1
		Dim sContainerDataID As String = String.Empty
		Dim cContent As BaseReportContent
		Dim oContentNode As XmlNode
		'make sure to set active data structure - actually the first in collection, if it does not exists
		oDataStructure = CType(myDataStructures(1), DataStructure)
		For Each oContentNode In eleMetadata.SelectNodes("//Contents/Content")
			Dim goodContent As XmlElement = CType(oContentNode, XmlElement)
			' Contents are numbered 1, 2, 3 and so on in document order, and a content dropped
			' below still uses up its number.
			cContent = New BaseReportContent(goodContent, ciContent, ciContent, Me.IsMobileReport)
			If cContent.DataStructureID = String.Empty Then
				cContent.DataStructure = oDataStructure
				cContent.DataStructureID = cContent.DataStructure.ID
			ElseIf cContent.DataStructureID <> "AHNoData" Then
				oDataStructure = CType(myDataStructures.Item(cContent.DataStructureID), DataStructure)
				cContent.DataStructure = oDataStructure
				cContent.DataStructureID = cContent.DataStructure.ID
			End If
			' get the containerdataid
			' IF container data is not defined - set the default to current datastructure
			sContainerDataID = oDataStructure.ID
			If Not IsNothing(oContentNode.Attributes("ContainerDataID")) Then
				sContainerDataID = oContentNode.Attributes("ContainerDataID").Value
			End If

			' fix for broken report definitions (older smart designer used to save data structure id to the content container id attribute)
			If cContent.ContainerDataID = String.Empty And cContent.MayMove Then
				cContent.ContainerDataID = sContainerDataID
			End If

			'get the classes
			' these shoould be from the classes table and not from definition file!
			cContent.dtClasses = dtClasses


			cContent.Load(goodContent, DBInfo)

			' A content is kept only when wizSettings knows its ContentID. Otherwise it is dropped
			' while ciContent still advances, so the numbers of the kept contents can have gaps.
			Dim cUiContent As AvailContentDetails = wizSettings.GetContentByContentID(cContent.ContentID)
			If Not IsNothing(cUiContent) Then
				' overwrite coontent name with translated UI content name (keeps the same language as was set in designer)
				cContent.ContentName = cUiContent.ContentName
				cContent.IsRequired = cUiContent.Required
				cContent.Steps = cUiContent.WizardTabs

				myContents.Add(cContent)
			End If
			ciContent += 1
		Next
		' These run once, after every content has been loaded and added.
		ResetOriginalObjectIDs()
		ResolveAliasesAndDefinitions()

	End Sub

	''' <summary>
	''' Registers one DataSource element in ds and then each nested DataSource element recursively.
	''' Missing RelationID and RelationDirection default to "0", and a missing DatabaseID falls back
	''' to OldDatabaseID. Without an ObjectKey, a root element uses its ObjectID and a child builds
	''' parentKey_RelationID_ObjectID_RelationDirection. Example: parent key "12" with RelationID 4,
	''' ObjectID 30 and direction 1 gives "12_4_30_1".
	''' </summary>
	Friend Sub SetDataSourceFromXML(ByVal ParentObjectID As Integer, ByRef DBInfo As ahMetadata, ByRef eleDataSource As XmlElement, ByRef ds As DataStructure, ByVal Roles As String, ByVal sParentObjectKey As String, ByVal ParentDatabaseID As String)
		Dim ChildNode As XmlNode
		Dim ChildElement As XmlElement
		Dim ObjectID As String = eleDataSource.GetAttribute("ObjectID")
		Dim RelationID As String = eleDataSource.GetAttribute("RelationID")
		If RelationID = String.Empty Then
			RelationID = "0"
		End If
		Dim RelationDirection As String = eleDataSource.GetAttribute("RelationDirection")
		If RelationDirection = String.Empty Then
			RelationDirection = "0"
		End If

		Dim ObjectKey As String = eleDataSource.GetAttribute("ObjectKey")

		Dim DatabaseID As String
		If Not IsNothing(eleDataSource.Attributes("DatabaseID")) Then
			DatabaseID = eleDataSource.GetAttribute("DatabaseID")
		Else
			DatabaseID = OldDatabaseID.ToString
		End If
		If String.IsNullOrEmpty(ObjectKey) Then
			If String.IsNullOrEmpty(sParentObjectKey) Then
				ObjectKey = ObjectID
			Else
				ObjectKey = sParentObjectKey & "_" & RelationID & "_" & ObjectID & "_" & RelationDirection
			End If
		End If

		' The saved values are kept for comparison after VerifyDataSource. A non-numeric ID
		' throws, and the exception goes up to the caller.
		Dim iOldObjectID As Integer = CType(ObjectID, Integer)
		Dim iOldRelationID As Integer = CType(RelationID, Integer)
		Dim iOldRelationDirection As Integer = CType(RelationDirection, Integer)
		Dim oldObjectKey As String = ObjectKey
		Dim oDSrow As DataRow = VerifyDataSource(ObjectID, RelationID, RelationDirection, ObjectKey, eleDataSource, ds, sParentObjectKey, DBInfo, ParentDatabaseID, DatabaseID)

		' The source connection is looked up by the DatabaseID of the verified row, not by the one
		' read from the XML.
		Dim oSourceConnection As DatabaseConnection = myDBContext.SourceConnections.Find(oDSrow.Item("DatabaseID").ToString)
		Dim spObject As AHDataSourceObject = SharedFunctions.CreateDataSourceObject(DBInfo, ds, oDSrow, oSourceConnection)
		' Each column of the object is marked broken when its Deleted value is 1, and all of them
		' are made unrestricted.
		For Each oComputedRow As DataRow In oDSrow.GetChildRows("ObjectsToColumns")
			Dim coll_Column As AHDataSourceColumn = spObject.GetColumnByID(CType(oComputedRow("ColumnID"), Integer))
			coll_Column.Broken = (CType(oComputedRow("Deleted"), Integer) = 1)
			coll_Column.Restricted = False
		Next


		' If verification returned a different object, relation, direction or key, the saved
		' values are recorded on the object as its originals and ObjectIDChanged is set.
		If spObject.ObjectID <> iOldObjectID OrElse spObject.RelationID <> iOldRelationID OrElse spObject.RelationDirection <> iOldRelationDirection OrElse (Not String.IsNullOrEmpty(oldObjectKey) And spObject.ObjectKey <> oldObjectKey) Then
			spObject.ObjectIDChanged = True
			spObject.OrigObjectID = iOldObjectID
			spObject.OrigRelationID = iOldRelationID
			spObject.OrigRelationDirection = iOldRelationDirection
			spObject.OrigObjectKey = oldObjectKey
		End If

		' The object is registered under the object key and parent key from the verified row.
		ds.AddSelectedDSObject(oDSrow.Item("ObjectKey").ToString, DBInfo, myRoles, spObject, oDSrow.Item("ParentObjectKey").ToString)

		For Each ChildNode In eleDataSource.SelectNodes("DataSource")
			ChildElement = CType(ChildNode, XmlElement)
			' Children get this element's XML ObjectID, resolved ObjectKey and DatabaseID as their
			' parent values, so the composed keys chain. For example, a child of "12_4_30_1" with
			' RelationID 7, ObjectID 31 and direction 0 becomes "12_4_30_1_7_31_0".
			SetDataSourceFromXML(CType(ObjectID, Integer), DBInfo, ChildElement, ds, Roles, ObjectKey, DatabaseID)
		Next
		' Each loaded data source marks the structure as modified, after all of its children have
		' been registered.
		ds.Modified = True
	End Sub


End Class
