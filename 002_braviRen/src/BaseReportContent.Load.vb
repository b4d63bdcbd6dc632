' Rebuilds a report content object's settings from its saved XML definition, branching on the
' content type the object already holds. Header, export, label and image settings are read
' straight from one child element. Table, crosstab and heatmap content also resolve saved column
' references against the object's data structure, but only when a Data child is present; any other
' type falls through to chart loading. Column references are matched by object key when that
' attribute exists and by the older object identifier otherwise, and matched columns are flagged
' as used. Format names and appearance classes are checked against metadata from the supplied
' DBInfo, setting Broken flags when they no longer exist.
Imports System.Xml
Imports System.Data.OleDb
Imports rdServer.ahUtility
Imports System.Globalization
Imports System.Web


Partial Public Class BaseReportContent
	Implements ICloneable

#Region " Public Methods - Load "
	''' <summary>
	''' Reads eleContent into this instance's fields. myContentType and myDataStructure must already
	''' be set, since the branch choice and every column lookup depend on them. DBInfo supplies the
	''' data format table and appearance class rows. Each content branch returns on its own, so only
	''' one section runs per call.
	''' </summary>
	Friend Sub Load(ByRef eleContent As XmlElement, ByRef DBInfo As ahMetadata)
		Dim eleDataTable As XmlElement
		Dim eleColumn As XmlElement
		Dim eleXGroupBy As XmlElement
		Dim strPropertyValue, strColumnType As String
		Dim intColumnID As Integer
		Dim DTColumn As TableColumn
		Dim strObjectID, strScale As String
		Dim bFormulaBroken As Boolean
		Dim myColumn As AHDataSourceColumn
		Dim dtFormats As DataTable
		Dim eleSummary As XmlElement
		Dim mySummary As ahSummary
		' Starts as Percent and becomes px once any table column has a scale other than Percent;
		' it is copied into myScale after each column.
		Dim strScaleMeasure As String = "Percent"
		Dim eleXScale As XmlElement
		Dim eleYScale As XmlElement

		' These four types carry no data, so they are loaded and the method returns before the
		' Data element is looked up.
		Select Case myContentType
			Case ahUtility.ContentType.CT_Header
				Dim eleHeaderInfo As XmlNode = eleContent.SelectSingleNode("HeaderInfo")
				' Without a HeaderInfo element the header shows date, time and title but no
				' description, and both texts are empty.
				If IsNothing(eleHeaderInfo) Then
					myIsDateShown = True
					myIsTimeShown = True
					myIsTitleShown = True
					myIsDescriptionShown = False
					myTitle = String.Empty
					myDescription = String.Empty
				Else
					' ShowDate, ShowTime and Title are read without a presence check. The
					' remaining attributes fall back to defaults when absent: title shown,
					' description hidden and empty.
					myIsDateShown = CBool(eleHeaderInfo.Attributes("ShowDate").Value)
					myIsTimeShown = CBool(eleHeaderInfo.Attributes("ShowTime").Value)
					myTitle = eleHeaderInfo.Attributes("Title").Value
					If Not IsNothing(eleHeaderInfo.Attributes("Description")) Then
						myDescription = eleHeaderInfo.Attributes("Description").Value
					Else
						myDescription = String.Empty
					End If
					If Not IsNothing(eleHeaderInfo.Attributes("ShowTitle")) Then
						myIsTitleShown = CBool(eleHeaderInfo.Attributes("ShowTitle").Value)
					Else
						myIsTitleShown = True
					End If
					If Not IsNothing(eleHeaderInfo.Attributes("ShowDescription")) Then
						myIsDescriptionShown = CBool(eleHeaderInfo.Attributes("ShowDescription").Value)
					Else
						myIsDescriptionShown = False
					End If
				End If
				Return

			Case ahUtility.ContentType.CT_Exports
				Dim eleExports As XmlNode
				eleExports = eleContent.SelectSingleNode("Exports")
				' A missing Exports element turns every export and link option off, and the mail
				' export type defaults to PDF.
				If IsNothing(eleExports) Then
					myIsSearchable = False
					myIsPrintable = False
					myAllowExcelExport = False
					myAllowWordExport = False
					myAllowPPTExport = False
					myAllowPDFExport = False
					myAllowCSVExport = False
					myAllowXMLExport = False
					myAllowArchival = False
					mySendMail = False
					mySendMailExportType = "PDF"
				Else
					' Attribute text is converted implicitly to Boolean, so values such as True or
					' False are expected. LinkPPT is optional and leaves the current value
					' unchanged when missing.
					myIsSearchable = eleExports.Attributes("LinkSearchable").Value
					myIsPrintable = eleExports.Attributes("LinkPrintable").Value
					myAllowExcelExport = eleExports.Attributes("LinkExcel").Value
					myAllowWordExport = eleExports.Attributes("LinkWord").Value
					If Not IsNothing(eleExports.Attributes("LinkPPT")) Then
						myAllowPPTExport = eleExports.Attributes("LinkPPT").Value
					End If
					myAllowPDFExport = eleExports.Attributes("LinkPdf").Value
					myAllowCSVExport = eleExports.Attributes("LinkCSV").Value
					myAllowXMLExport = eleExports.Attributes("LinkXML").Value
					myAllowArchival = eleExports.Attributes("LinkArchive").Value
					mySendMail = eleExports.Attributes("SendMail").Value
					If Not IsNothing(eleExports.Attributes("SendMailExportType")) Then
						mySendMailExportType = eleExports.Attributes("SendMailExportType").Value
					End If
					' Covers both a missing SendMailExportType and an empty one, so mail export
					' always has a type, PDF by default.
					If String.IsNullOrEmpty(mySendMailExportType) Then
						mySendMailExportType = "PDF"
					End If
				End If
				Return

			Case ahUtility.ContentType.CT_Label
				Dim eleLabel As XmlElement
				eleLabel = DirectCast(eleContent.SelectSingleNode("Label"), XmlElement)
				' With no Label element the label keeps its current values.
				If Not IsNothing(eleLabel) Then
					With myLabel
						.Caption = eleLabel.GetAttribute("Caption")
						.LabelType = eleLabel.GetAttribute("LabelType")
						.AppearanceID = CInt(eleLabel.GetAttribute("AppearanceID"))
						.Appearance = eleLabel.GetAttribute("Appearance")
						' When the class table dtClasses is loaded, ResolveClass works out the
						' class from the ID and the name. Otherwise a positive ID is looked up
						' through DBInfo: a missing row marks the appearance broken, and a found
						' row replaces the stored name with its Class value. An ID of zero or less
						' keeps the name read from XML.
						If Not IsNothing(dtClasses) Then
							ResolveClass(.AppearanceID, .Appearance)
						Else
							If .AppearanceID > 0 Then
								Dim rowClass As DataRow
								rowClass = DBInfo.GetClass(.AppearanceID)
								If IsNothing(rowClass) Then
									.AppearanceBroken = True
								Else
									.Appearance = rowClass.Item("Class").ToString
								End If
							End If
						End If
					End With
				End If
				Return

			Case ahUtility.ContentType.CT_Image
				Dim eleImage As XmlElement
				eleImage = DirectCast(eleContent.SelectSingleNode("Image"), XmlElement)
				If Not IsNothing(eleImage) Then
					' The image location is stored in the Caption attribute. ImageType is parsed
					' without ignoring case, so the text must match an ImageMethod member name
					' exactly.
					myImage.ImageURL = eleImage.GetAttribute("Caption")
					myImage.ImageType = [Enum].Parse(GetType(ngImage.ImageMethod), eleImage.GetAttribute("ImageType"))
					myImage.AppearanceID = CInt(eleImage.GetAttribute("AppearanceID"))
					myImage.Appearance = eleImage.GetAttribute("Appearance")
					' Same class resolution as for labels: dtClasses first, then a DBInfo lookup
					' for positive IDs, which marks the image appearance broken if no row is
					' found.
					If Not IsNothing(dtClasses) Then
						ResolveClass(myImage.AppearanceID, myImage.Appearance)
					Else
						If myImage.AppearanceID > 0 Then
							Dim rowClass As DataRow
							rowClass = DBInfo.GetClass(myImage.AppearanceID)
							If IsNothing(rowClass) Then
								myImage.AppearanceBroken = True
							Else
								myImage.Appearance = rowClass.Item("Class").ToString
							End If
						End If
					End If
				End If
				Return
		End Select

		'One of the below Report Object Types follows - So check to see if Data exists and load if so
		Dim eleDataChild As XmlNode
		eleDataChild = eleContent.SelectSingleNode("Data")

		Select Case myContentType

			' Table display settings come from the DataTable element even when there is no Data
			' child. Columns, summaries, conditions and grouping are loaded only when Data exists.
			Case ahUtility.ContentType.CT_Table
				eleDataTable = DirectCast(eleContent.SelectSingleNode("DataTable"), XmlElement)
				If Not IsNothing(eleDataTable) Then
					myTableTitle = eleDataTable.GetAttribute("Caption")
					strPropertyValue = eleDataTable.GetAttribute("ShowRecordCount")
					' GetAttribute yields an empty string for an absent attribute, so each empty
					' check leaves the field at its existing value.
					If strPropertyValue <> String.Empty Then myShowRecordCount = CBool(strPropertyValue)
					strPropertyValue = eleDataTable.GetAttribute("ShowRowNumber")
					If strPropertyValue <> String.Empty Then myShowRowNumber = CBool(strPropertyValue)
					'Paging
					myPagingStyle = PagingStyle.PS_NONE
					strPropertyValue = eleDataTable.GetAttribute("UseNumberedList")
					' The three paging flags are checked in order and each true one overwrites the
					' previous, so interactive beats append, which beats numbered list. For
					' example, UseNumberedList="True" with UseInteractivePaging="True" gives
					' PS_INTERACTIVE; with none set the style stays PS_NONE.
					If Not String.IsNullOrEmpty(strPropertyValue) AndAlso CBool(strPropertyValue) Then myPagingStyle = PagingStyle.PS_NUMBEREDLIST
					strPropertyValue = eleDataTable.GetAttribute("UseAppendRowsPaging")
					If Not String.IsNullOrEmpty(strPropertyValue) AndAlso CBool(strPropertyValue) Then myPagingStyle = PagingStyle.PS_APPEND
					strPropertyValue = eleDataTable.GetAttribute("UseInteractivePaging")
					If Not String.IsNullOrEmpty(strPropertyValue) AndAlso CBool(strPropertyValue) Then myPagingStyle = PagingStyle.PS_INTERACTIVE
					myPagingLocation = PagingLocation.PL_TOP
					strPropertyValue = eleDataTable.GetAttribute("PagingLocation")
					' PagingLocation is stored as its integer value and converted to the enum; it
					' defaults to top when absent.
					If Not String.IsNullOrEmpty(strPropertyValue) Then myPagingLocation = CInt(strPropertyValue)
					strPropertyValue = eleDataTable.GetAttribute("InteractivePagingRows")
					If strPropertyValue <> String.Empty Then myInteractivePagingRows = CInt(strPropertyValue)
					strPropertyValue = eleDataTable.GetAttribute("InteractivePagingSubRows")
					If strPropertyValue <> String.Empty Then myInteractivePagingSubRows = CInt(strPropertyValue)
					strPropertyValue = eleDataTable.GetAttribute("SummaryRowLocationBottom")
					If strPropertyValue <> String.Empty Then mySummaryRowLocationBottom = CBool(strPropertyValue)

					strPropertyValue = eleDataTable.GetAttribute("ShowSummaryRowOnce")
					' Unlike the other table settings, this one is reset to False when missing
					' rather than kept.
					If strPropertyValue <> String.Empty Then
						myShowSummaryRowOnce = CBool(strPropertyValue)
					Else
						myShowSummaryRowOnce = False
					End If

					strPropertyValue = eleDataTable.GetAttribute("TableWidth")
					If Not String.IsNullOrEmpty(strPropertyValue) Then
						myTableWidth = CInt(strPropertyValue)
					End If
					strPropertyValue = eleDataTable.GetAttribute("TableWidthScale")
					If Not String.IsNullOrEmpty(strPropertyValue) Then myTableWidthScale = strPropertyValue
				End If

				If Not IsNothing(eleDataChild) Then

					' Fetched once and reused by every FormatExists check for the columns and
					' summaries below.
					dtFormats = DBInfo.GetDataFormats()

					'Get Columns
					For Each eleColumn In eleContent.SelectNodes("DataTable/Column")
						' Each column gets a fresh TableColumn. bFormulaBroken records whether
						' this column came from the older attribute form and is later passed on
						' when repairing its summary formulas.
						DTColumn = New TableColumn
						bFormulaBroken = False
						With DTColumn
							'- ColumnID / ObjectIdentifier
							strColumnType = eleColumn.GetAttribute("ColumnType")
							' A missing ColumnType is read as 1.
							If String.IsNullOrEmpty(strColumnType) Then
								strColumnType = "1"
							End If
							.ColumnType = CInt(strColumnType)
							' Type 8 has no source column; its content is a formula. Without a
							' Formula attribute, the older Definition text holds labels, which are
							' converted to keys, and the raw text is kept for display. With
							' Formula, the keys are repaired and converted back to labels for
							' display.
							If CInt(strColumnType) = 8 Then
								.Column = Nothing
								If IsNothing(eleColumn.Attributes("Formula")) Then
									.Definition = myDataStructure.ResolveObjectLabelToKeys(eleColumn.GetAttribute("Definition"))
									.CalculationPresentation = eleColumn.GetAttribute("Definition")
									bFormulaBroken = True
								Else
									.Definition = myDataStructure.RepairActualFormula(eleColumn.GetAttribute("Formula"), False)
									.CalculationPresentation = myDataStructure.ResolveObjectKeysToLabel(eleColumn.GetAttribute("Formula"), .Broken, False)
									bFormulaBroken = False
								End If
								.Format = eleColumn.GetAttribute("Format")
								' Formula columns end up with Broken set to False, after the label
								' resolution above.
								.Broken = False
							Else
								' ColumnID is converted implicitly to Integer. The column is
								' matched by ObjectKey when present. Otherwise it is matched by
								' the older ObjectIdentifier, which also sets bFormulaBroken so
								' that dependent summary formulas get repaired.
								intColumnID = eleColumn.GetAttribute("ColumnID")
								If IsNothing(eleColumn.Attributes("ObjectKey")) Then
									strObjectID = eleColumn.GetAttribute("ObjectIdentifier")
									myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
									bFormulaBroken = True
									'Find the column that matches column id, object id and content style
								Else
									strObjectID = eleColumn.GetAttribute("ObjectKey")
									myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
									bFormulaBroken = False
									.CalculationPresentation = myColumn.ColumnExplanation
								End If

								.Column = myColumn
								' A source column whose default format is HTML always displays as
								' HTML. A saved HTML format on any other column is replaced by
								' that column's default, so HTML can only come from the source
								' column. For example, a saved HTML format on a column whose
								' default is Currency becomes Currency.
								If myColumn.DefaultFormat = "HTML" Then
									.Format = "HTML"
								Else
									.Format = eleColumn.GetAttribute("Format")
									If .Format = "HTML" Then .Format = myColumn.DefaultFormat
								End If
								.Broken = myColumn.Broken
							End If
							.Header = eleColumn.GetAttribute("Header")
							' Set when the chosen format is not found in the data format table.
							.FormatBroken = Not FormatExists(dtFormats, .Format)
							.Alignment = eleColumn.GetAttribute("Alignment")
							' An empty width is the -1 that the definition writes for "no width".
							.Width = If(eleColumn.GetAttribute("Width") = String.Empty, -1, CInt(eleColumn.GetAttribute("Width")))
							strScale = eleColumn.GetAttribute("Scale")
							.Scale = strScale
							' Once set to px this never switches back, so a table whose columns
							' have scales Percent, px and Percent ends with myScale set to px.
							If strScale <> "Percent" Then strScaleMeasure = "px"

							.HasSort = CBool(eleColumn.GetAttribute("HasSort"))
							.IsLinked = CBool(eleColumn.GetAttribute("IsLinked"))
							.VisualizationType = IDisplayableColumn.VisualizationType.None
							' Visualization settings are read only for numeric columns; other
							' columns keep None. The enum text is parsed ignoring case, and
							' ShowData is read only when a visualization type is given.
							If ahUtility.GetDataCategory(.DataType) = ahUtility.DataCategory.Numeric Then
								Dim tempVisualizationType As String = eleColumn.GetAttribute("VisualizationType")
								If tempVisualizationType <> String.Empty Then
									.VisualizationType = [Enum].Parse(GetType(IDisplayableColumn.VisualizationType), tempVisualizationType, True)
									.ShowData = CInt(eleColumn.GetAttribute("ShowData"))
								End If
							End If
							' Set from the count of columns already added, so columns get
							' zero-based order numbers in XML order. The column itself is added
							' only after its conditions are read.
							.RowOrder = myTableColumns.Count

							'Summaries
							For Each eleSummary In eleColumn.SelectNodes("Summary")
								mySummary = New ahSummary
								With mySummary
									'Summary items
									Dim saggPropVals As String = eleSummary.GetAttribute("Aggregation").ToLower(CultureInfo.InvariantCulture)
									Select Case (saggPropVals)
										Case "maximum", "max"
											.Aggregation = AggregateColumn.SQLAggregation.Maximum
										Case "minimum", "min"
											.Aggregation = AggregateColumn.SQLAggregation.Minimum
										Case "sum"
											.Aggregation = AggregateColumn.SQLAggregation.Sum
										Case "count"
											.Aggregation = AggregateColumn.SQLAggregation.Count
										Case "average", "avg"
											.Aggregation = AggregateColumn.SQLAggregation.Average
										Case "stdev"
											.Aggregation = AggregateColumn.SQLAggregation.STDEV
										Case "distinctcount"
											.Aggregation = AggregateColumn.SQLAggregation.DistinctCount
										Case "calculation"
											.Aggregation = AggregateColumn.SQLAggregation.Calculation
										Case Else
											.Aggregation = AggregateColumn.SQLAggregation.Maximum
									End Select

									.AggregationLabel = eleSummary.GetAttribute("AggregationLabel")

									.AggregationFormat = eleSummary.GetAttribute("AggregationFormat")
									' An aggregation format that is not in the data format table
									' marks the summary format broken.
									.AggregationFormatBroken = Not FormatExists(dtFormats, .AggregationFormat)

									' Older definitions store the aggregation with labels in
									' AggregationDefinition, which is converted to keys. Newer
									' ones store keys in AggregationFormula, which is repaired
									' using bFormulaBroken from the parent column and turned into
									' labels for display.
									If IsNothing(eleSummary.Attributes("AggregationFormula")) Then
										.AggregationPresentation = eleSummary.GetAttribute("AggregationDefinition")
										.AggregationDefinition = myDataStructure.ResolveObjectLabelToKeys(eleSummary.GetAttribute("AggregationDefinition"))
									Else
										.AggregationDefinition = myDataStructure.RepairActualFormula(eleSummary.GetAttribute("AggregationFormula"), bFormulaBroken)
										.AggregationPresentation = myDataStructure.ResolveObjectKeysToLabel(eleSummary.GetAttribute("AggregationFormula"), .AggregationBroken, False)
									End If

									' The name comes from AggregationName, else from the label,
									' else AGGR plus one more than the number of summaries already
									' on this column. For example, the third summary of a column,
									' with no name and no label, becomes AGGR3.
									If Not IsNothing(eleSummary.Attributes("AggregationName")) Then
										.AggregationName = eleSummary.GetAttribute("AggregationName")
									ElseIf Not String.IsNullOrEmpty(.AggregationLabel) Then
										.AggregationName = .AggregationLabel
									Else
										.AggregationName = "AGGR" & CStr(DTColumn.Summary.Count + 1)
									End If
									DTColumn.Summary.Add(mySummary)
								End With
							Next eleSummary
						End With
						' Assigned inside the column loop, so after the last column it reflects
						' every column read.
						myScale = strScaleMeasure

						'Appearance
						Dim eleCondition As XmlElement
						Dim ConditionalClass As ngConditionalClass
						' Each Condition under Appearance becomes a conditional class attached to
						' this column, in document order.
						For Each eleCondition In eleColumn.SelectNodes("Appearance/Condition")
							ConditionalClass = New ngConditionalClass
							With ConditionalClass
								intColumnID = CInt(eleCondition.GetAttribute("ColumnID"))
								.ConditionType = eleCondition.GetAttribute("ConditionType")
								.Condition = New ngParameter
								' Condition type 0 tests a data source column, found by key or by
								' old identifier and flagged as used. Other condition types have
								' no column.
								If .ConditionType = 0 Then
									If IsNothing(eleCondition.Attributes("ObjectKey")) Then
										strObjectID = eleCondition.GetAttribute("ObjectIdentifier")
										myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
									Else
										strObjectID = eleCondition.GetAttribute("ObjectKey")
										myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
									End If
									myColumn.Used = True
									.Condition.Column = myColumn
									.Broken = myColumn.Broken
								Else
									.Condition.Column = Nothing
								End If

								Dim op As ahOperators = New ahOperators()
								' The operator text indexes into a new ahOperators collection to
								' get the operator object.
								.Condition.Operator = op(eleCondition.GetAttribute("Operator"))
								.Condition.Value = eleCondition.GetAttribute("Value")
								' A given ValueType sets how the first comparison value is
								' interpreted, and an optional Column1 child binds that value to
								' another column. Without ValueType the value is a specific
								' literal.
								If Not IsNothing(eleCondition.GetAttribute("ValueType")) _
								 AndAlso Not String.IsNullOrEmpty(eleCondition.GetAttribute("ValueType")) Then
									DirectCast(.Condition.Values(0), ngParamValue).ValueType = [Enum].Parse(GetType(E_ValueType), eleCondition.GetAttribute("ValueType"), True)
									Dim col As XmlElement = eleCondition.SelectSingleNode("Column1")
									If Not IsNothing(col) Then
										intColumnID = CInt(col.GetAttribute("ColumnID"))
										If IsNothing(col.Attributes("ObjectKey")) Then
											strObjectID = col.GetAttribute("ObjectIdentifier")
											DirectCast(.Condition.Values(0), ngParamValue).Column = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
										Else
											strObjectID = col.GetAttribute("ObjectKey")
											DirectCast(.Condition.Values(0), ngParamValue).Column = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
										End If
									End If
								Else
									DirectCast(.Condition.Values(0), ngParamValue).ValueType = E_ValueType.EVT_Specific
								End If

								' Between and not between need a second value, so Value2,
								' ValueType2 and an optional Column2 child are read into the
								' second parameter value.
								If .Condition.Operator.ID = ahOperators.OperatorType.OP_BETWEEN Or .Condition.Operator.ID = ahOperators.OperatorType.OP_NOTBETWEEN Then
									.Condition.Value2 = eleCondition.GetAttribute("Value2")
									DirectCast(.Condition.Values(1), ngParamValue).ValueType = [Enum].Parse(GetType(E_ValueType), eleCondition.GetAttribute("ValueType2"), True)
									Dim col As XmlElement = eleCondition.SelectSingleNode("Column2")
									If Not IsNothing(col) Then
										intColumnID = CInt(col.GetAttribute("ColumnID"))
										If IsNothing(col.Attributes("ObjectKey")) Then
											strObjectID = col.GetAttribute("ObjectIdentifier")
											DirectCast(.Condition.Values(1), ngParamValue).Column = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
										Else
											strObjectID = col.GetAttribute("ObjectKey")
											DirectCast(.Condition.Values(1), ngParamValue).Column = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
										End If
									End If
								End If

								' Older conditions name their class by FriendlyName, which is
								' resolved to an ID and a class through DBInfo. Newer ones store
								' AppearanceID and Appearance directly.
								If IsNothing(eleCondition.Attributes("AppearanceID")) Then
									Dim friendlyName As String = eleCondition.GetAttribute("FriendlyName")
									.ConditionClassID = DBInfo.GetClassID(friendlyName)
									.ConditionClass = DBInfo.GetClass(friendlyName)
								Else
									.ConditionClassID = eleCondition.GetAttribute("AppearanceID")
									.ConditionClass = eleCondition.GetAttribute("Appearance")
								End If
								' Same class resolution as for labels and images: dtClasses when
								' loaded, otherwise a DBInfo row lookup for positive IDs that
								' marks the condition class broken when the row is missing.
								If Not IsNothing(dtClasses) Then
									ResolveClass(.ConditionClassID, .ConditionClass)
								Else
									If .ConditionClassID > 0 Then
										Dim rowClass As DataRow
										rowClass = DBInfo.GetClass(.ConditionClassID)
										If IsNothing(rowClass) Then
											.ConditionClassBroken = True
										Else
											.ConditionClass = rowClass.Item("Class").ToString
										End If
									End If
								End If
							End With
							DTColumn.Appearance.Add(ConditionalClass)

						Next eleCondition
						myTableColumns.Add(DTColumn)
					Next eleColumn

					' Grouping is reset to none and is loaded by FillXGroupByColumns only when an
					' XGroupBy element exists.
					myGroupType = GroupType.GROUP_NONE
					eleXGroupBy = DirectCast(eleContent.SelectSingleNode("XGroupBy"), XmlElement)
					If Not IsNothing(eleXGroupBy) Then
						FillXGroupByColumns(eleXGroupBy)
					End If
				End If

				Return


			' Crosstab settings are read only when a Data child exists, and the Crosstab element
			' is then used directly.
			Case ahUtility.ContentType.CT_Crosstab
				If Not IsNothing(eleDataChild) Then
					Dim eleCrosstab As XmlElement
					eleCrosstab = DirectCast(eleContent.SelectSingleNode("Crosstab"), XmlElement)

					'Paging
					myPagingStyle = PagingStyle.PS_NONE
					' Same paging precedence as for tables: interactive overrides append, which
					' overrides numbered list.
					Dim strPropVals As String = eleCrosstab.GetAttribute("UseNumberedList")
					If Not String.IsNullOrEmpty(strPropVals) AndAlso CBool(strPropVals) Then myPagingStyle = PagingStyle.PS_NUMBEREDLIST
					strPropVals = eleCrosstab.GetAttribute("UseAppendRowsPaging")
					If Not String.IsNullOrEmpty(strPropVals) AndAlso CBool(strPropVals) Then myPagingStyle = PagingStyle.PS_APPEND
					strPropVals = eleCrosstab.GetAttribute("UseInteractivePaging")
					If Not String.IsNullOrEmpty(strPropVals) AndAlso CBool(strPropVals) Then myPagingStyle = PagingStyle.PS_INTERACTIVE
					myPagingLocation = PagingLocation.PL_TOP
					strPropVals = eleCrosstab.GetAttribute("PagingLocation")
					If Not String.IsNullOrEmpty(strPropVals) Then myPagingLocation = CInt(strPropVals)
					strPropVals = eleCrosstab.GetAttribute("InteractivePagingRows")
					If strPropVals <> String.Empty Then myInteractivePagingRows = CInt(strPropVals)
					strPropVals = eleCrosstab.GetAttribute("ShowExpandCollapse")
					' Only the exact text True enables these options; any other value, including
					' an empty one, turns them off.
					myShowExpandCollapse = strPropVals = "True"
					strPropVals = eleCrosstab.GetAttribute("AutoExpandDrillDown")
					myAutoExpandDrillDown = strPropVals = "True"

					dtFormats = DBInfo.GetDataFormats()
					With myCrosstab
						.CrosstabTitle = eleCrosstab.GetAttribute("Caption")
						' Apart from the title, everything else in the crosstab depends on the
						' crosstab column ID; when that ID is empty, the existing crosstab setup
						' is left untouched. A column that cannot be found is simply not assigned.
						If eleCrosstab.GetAttribute("CrosstabColumnID") <> String.Empty Then
							intColumnID = CInt(eleCrosstab.GetAttribute("CrosstabColumnID"))
							If IsNothing(eleCrosstab.Attributes("CrosstabObjectKey")) Then
								strObjectID = eleCrosstab.GetAttribute("CrosstabObjectIdentifier")
								myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
							Else
								strObjectID = eleCrosstab.GetAttribute("CrosstabObjectKey")
								myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
							End If
							If Not IsNothing(myColumn) Then
								myColumn.Used = True
								.CrosstabColumn = myColumn
							End If

							.CrosstabColumnHeader = eleCrosstab.GetAttribute("CrosstabColumnHeader")
							If Not IsNothing(eleCrosstab.Attributes("CTHeaderTimePeriod")) Then
								.CTHeaderTimePeriod = eleCrosstab.GetAttribute("CTHeaderTimePeriod")
							Else
								.CTHeaderTimePeriod = ""
							End If


							Dim eleCrosstabColumn As XmlElement
							Dim CrosstabColumn As ngCrosstabLabelColumn
							' A LabelColumnID attribute on the Crosstab element marks the single
							' label column layout, in which the label column is never linked.
							' Otherwise each LabelColumn child adds one label column with its own
							' IsLinked flag. Either way, LabelColumns is replaced with a new list.
							If Not IsNothing(eleCrosstab.Attributes("LabelColumnID")) Then ' if doesn't exist its the old format
								CrosstabColumn = New ngCrosstabLabelColumn
								intColumnID = CInt(eleCrosstab.GetAttribute("LabelColumnID"))
								If IsNothing(eleCrosstab.Attributes("LabelObjectKey")) Then
									strObjectID = eleCrosstab.GetAttribute("LabelObjectIdentifier")
									myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
								Else
									strObjectID = eleCrosstab.GetAttribute("LabelObjectKey")
									myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
								End If
								If Not IsNothing(myColumn) Then
									myColumn.Used = True
									CrosstabColumn.LabelColumn = myColumn
								End If
								CrosstabColumn.LabelFormat = eleCrosstab.GetAttribute("LabelFormat")
								' Sorting is on only when the text is true, ignoring case.
								CrosstabColumn.SortLabelColumn = eleCrosstab.GetAttribute("SortLabelColumn").ToLower(CultureInfo.InvariantCulture) = "true"
								CrosstabColumn.LabelAlignment = eleCrosstab.GetAttribute("LabelAlignment")
								CrosstabColumn.LabelColHeader = eleCrosstab.GetAttribute("LabelHeader")
								CrosstabColumn.LabelFormatBroken = Not FormatExists(dtFormats, CrosstabColumn.LabelFormat)

								CrosstabColumn.IsLinked = False

								.LabelColumns = New ArrayList
								.LabelColumns.Add(CrosstabColumn)
							Else ' new format for 5.2 where can have multiple label columns
								.LabelColumns = New ArrayList
								For Each eleCrosstabColumn In eleCrosstab.SelectNodes("LabelColumn")
									CrosstabColumn = New ngCrosstabLabelColumn
									intColumnID = CInt(eleCrosstabColumn.GetAttribute("LabelColumnID"))
									If IsNothing(eleCrosstabColumn.Attributes("LabelObjectKey")) Then
										strObjectID = eleCrosstabColumn.GetAttribute("LabelObjectIdentifier")
										myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
									Else
										strObjectID = eleCrosstabColumn.GetAttribute("LabelObjectKey")
										myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
									End If
									If Not IsNothing(myColumn) Then
										myColumn.Used = True
										CrosstabColumn.LabelColumn = myColumn
									End If
									CrosstabColumn.LabelFormat = eleCrosstabColumn.GetAttribute("LabelFormat")
									CrosstabColumn.SortLabelColumn = eleCrosstabColumn.GetAttribute("SortLabelColumn").ToLower(CultureInfo.InvariantCulture) = "true"
									CrosstabColumn.LabelAlignment = eleCrosstabColumn.GetAttribute("LabelAlignment")
									CrosstabColumn.LabelColHeader = eleCrosstabColumn.GetAttribute("LabelHeader")
									CrosstabColumn.LabelFormatBroken = Not FormatExists(dtFormats, CrosstabColumn.LabelFormat)
									CrosstabColumn.IsLinked = CBool(eleCrosstabColumn.GetAttribute("IsLinked"))
									.LabelColumns.Add(CrosstabColumn)
								Next eleCrosstabColumn
							End If

							' The same two layouts apply to value columns: attributes on the
							' Crosstab element for a single value column, or one ValueColumn child
							' each. Only the child form carries a unique ID, a header and
							' appearance conditions.
							If Not IsNothing(eleCrosstab.Attributes("ValueColumnID")) Then ' if doesn't exist its the old format
								Dim CrosstabValueColumn As New ngCrosstabValueColumn
								intColumnID = CInt(eleCrosstab.GetAttribute("ValueColumnID"))
								If IsNothing(eleCrosstab.Attributes("ValueObjectKey")) Then
									strObjectID = eleCrosstab.GetAttribute("ValueObjectIdentifier")
									myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
								Else
									strObjectID = eleCrosstab.GetAttribute("ValueObjectKey")
									myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
								End If
								If Not IsNothing(myColumn) Then
									myColumn.Used = True
									CrosstabValueColumn.ValueColumn = myColumn
								End If

								CrosstabValueColumn.ValueFunction = eleCrosstab.GetAttribute("ValueFunction")
								CrosstabValueColumn.ValueFormat = eleCrosstab.GetAttribute("ValueFormat")
								CrosstabValueColumn.SortValueColumn = eleCrosstab.GetAttribute("SortValueColumn").ToLower(CultureInfo.InvariantCulture) = "true"
								CrosstabValueColumn.ValueAlignment = eleCrosstab.GetAttribute("ValueAlignment")
								CrosstabValueColumn.IncludeSummaryRow = CBool(eleCrosstab.GetAttribute("IncludeSummaryRow"))
								CrosstabValueColumn.SummaryRowCaption = eleCrosstab.GetAttribute("SummaryRowCaption")
								CrosstabValueColumn.SummaryRowFunction = eleCrosstab.GetAttribute("SummaryRowFunction")
								CrosstabValueColumn.SummaryRowFormat = eleCrosstab.GetAttribute("SummaryRowFormat")
								CrosstabValueColumn.IncludeSummaryColumn = CBool(eleCrosstab.GetAttribute("IncludeSummaryColumn"))
								CrosstabValueColumn.SummaryColHeader = eleCrosstab.GetAttribute("SummaryColHeader")
								CrosstabValueColumn.SummaryColFunction = eleCrosstab.GetAttribute("SummaryColFunction")
								CrosstabValueColumn.SummaryColFormat = eleCrosstab.GetAttribute("SummaryColFormat")

								' Each of the three formats is flagged broken separately when it
								' is missing from the format table.
								CrosstabValueColumn.ValueFormatBroken = Not FormatExists(dtFormats, CrosstabValueColumn.ValueFormat)
								CrosstabValueColumn.SummaryRowFormatBroken = Not FormatExists(dtFormats, CrosstabValueColumn.SummaryRowFormat)
								CrosstabValueColumn.SummaryColFormatBroken = Not FormatExists(dtFormats, CrosstabValueColumn.SummaryColFormat)

								.ValueColumns = New ArrayList
								.AddValueColumn(CrosstabValueColumn)
							Else ' new format for 5.2 where can have multiple value columns
								.ValueColumns = New ArrayList
								For Each eleCrosstabColumn In eleCrosstab.SelectNodes("ValueColumn")
									Dim CrosstabValueColumn As New ngCrosstabValueColumn
									intColumnID = CInt(eleCrosstabColumn.GetAttribute("ValueColumnID"))
									If IsNothing(eleCrosstabColumn.Attributes("ValueObjectKey")) Then
										strObjectID = eleCrosstabColumn.GetAttribute("ValueObjectIdentifier")
										myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
									Else
										strObjectID = eleCrosstabColumn.GetAttribute("ValueObjectKey")
										myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
									End If
									If Not IsNothing(myColumn) Then
										myColumn.Used = True
										CrosstabValueColumn.ValueColumn = myColumn
									End If

									' ValueColumnUniqueID is optional and is left at the new
									' object's default when absent.
									If Not String.IsNullOrEmpty(eleCrosstabColumn.GetAttribute("ValueColumnUniqueID")) Then
										CrosstabValueColumn.ValueColumnUniqueID = CInt(eleCrosstabColumn.GetAttribute("ValueColumnUniqueID"))
									End If

									CrosstabValueColumn.ValueFunction = eleCrosstabColumn.GetAttribute("ValueFunction")
									CrosstabValueColumn.ValueFormat = eleCrosstabColumn.GetAttribute("ValueFormat")
									CrosstabValueColumn.SortValueColumn = eleCrosstabColumn.GetAttribute("SortValueColumn").ToLower(CultureInfo.InvariantCulture) = "true"
									CrosstabValueColumn.ValueAlignment = eleCrosstabColumn.GetAttribute("ValueAlignment")
									CrosstabValueColumn.ValueHeader = eleCrosstabColumn.GetAttribute("ValueHeader")
									CrosstabValueColumn.IncludeSummaryRow = CBool(eleCrosstabColumn.GetAttribute("IncludeSummaryRow"))
									CrosstabValueColumn.SummaryRowCaption = eleCrosstabColumn.GetAttribute("SummaryRowCaption")
									CrosstabValueColumn.SummaryRowFunction = eleCrosstabColumn.GetAttribute("SummaryRowFunction")
									CrosstabValueColumn.SummaryRowFormat = eleCrosstabColumn.GetAttribute("SummaryRowFormat")
									CrosstabValueColumn.IncludeSummaryColumn = CBool(eleCrosstabColumn.GetAttribute("IncludeSummaryColumn"))
									CrosstabValueColumn.SummaryColHeader = eleCrosstabColumn.GetAttribute("SummaryColHeader")
									CrosstabValueColumn.SummaryColFunction = eleCrosstabColumn.GetAttribute("SummaryColFunction")
									CrosstabValueColumn.SummaryColFormat = eleCrosstabColumn.GetAttribute("SummaryColFormat")
									CrosstabValueColumn.ValueFormatBroken = Not FormatExists(dtFormats, CrosstabValueColumn.ValueFormat)
									CrosstabValueColumn.SummaryRowFormatBroken = Not FormatExists(dtFormats, CrosstabValueColumn.SummaryRowFormat)
									CrosstabValueColumn.SummaryColFormatBroken = Not FormatExists(dtFormats, CrosstabValueColumn.SummaryColFormat)

									'Appearance
									Dim eleCondition As XmlElement
									Dim ConditionalClass As ngConditionalClass
									For Each eleCondition In eleCrosstabColumn.SelectNodes("Appearance/Condition")
										ConditionalClass = New ngConditionalClass
										With ConditionalClass
											intColumnID = CInt(eleCondition.GetAttribute("ColumnID"))
											.ConditionType = eleCondition.GetAttribute("ConditionType")
											.Condition = New ngParameter
											' Crosstab value conditions do not look up the data
											' structure. Type 0 gets a new standalone column
											' holding only the saved ID and a Double data type,
											' and that column is not flagged as used.
											If .ConditionType = 0 Then
												myColumn = New AHDataSourceColumn
												myColumn.ColumnID = intColumnID
												myColumn.DataType = OleDbType.Double
												.Condition.Column = myColumn
											Else
												.Condition.Column = Nothing
											End If

											Dim op As ahOperators = New ahOperators()
											.Condition.Operator = op(eleCondition.GetAttribute("Operator"))
											.Condition.Value = eleCondition.GetAttribute("Value")
											If Not IsNothing(eleCondition.GetAttribute("ValueType")) _
											 AndAlso Not String.IsNullOrEmpty(eleCondition.GetAttribute("ValueType")) Then
												' ValueType is parsed ignoring case and defaults to
												' a specific value; unlike table conditions, no
												' Column1 or Column2 binding is read here.
												DirectCast(.Condition.Values(0), ngParamValue).ValueType = [Enum].Parse(GetType(E_ValueType), eleCondition.GetAttribute("ValueType"), True)
											Else
												DirectCast(.Condition.Values(0), ngParamValue).ValueType = E_ValueType.EVT_Specific
											End If

											If .Condition.Operator.ID = ahOperators.OperatorType.OP_BETWEEN Or .Condition.Operator.ID = ahOperators.OperatorType.OP_NOTBETWEEN Then
												.Condition.Value2 = eleCondition.GetAttribute("Value2")
												DirectCast(.Condition.Values(1), ngParamValue).ValueType = [Enum].Parse(GetType(E_ValueType), eleCondition.GetAttribute("ValueType2"), True)
											End If

											If IsNothing(eleCondition.Attributes("AppearanceID")) Then
												Dim sFriendlyName As String = eleCondition.GetAttribute("FriendlyName")
												.ConditionClassID = DBInfo.GetClassID(sFriendlyName)
												.ConditionClass = DBInfo.GetClass(sFriendlyName)
											Else
												.ConditionClassID = eleCondition.GetAttribute("AppearanceID")
												.ConditionClass = eleCondition.GetAttribute("Appearance")
											End If
											If Not IsNothing(dtClasses) Then
												ResolveClass(.ConditionClassID, .ConditionClass)
											Else
												If .ConditionClassID > 0 Then
													Dim rowClass As DataRow
													rowClass = DBInfo.GetClass(.ConditionClassID)
													If IsNothing(rowClass) Then
														.ConditionClassBroken = True
													Else
														.ConditionClass = rowClass.Item("Class").ToString
													End If
												End If
											End If
										End With
										CrosstabValueColumn.Appearance.Add(ConditionalClass)
									Next eleCondition
									.AddValueColumn(CrosstabValueColumn)
								Next eleCrosstabColumn
								' Called once after all value columns are added, and only for the
								' multi-value layout.
								.UpdateValueColumnLabels(Nothing)
							End If
						End If
					End With


				End If
				Return


			' Heatmap settings need both a Data child and a Heatmap element. Without
			' LabelColumnID, only the title, size and colours are read.
			Case ahUtility.ContentType.CT_HeatMap
				If Not IsNothing(eleDataChild) Then
					Dim eleHeatmap As XmlElement
					eleHeatmap = DirectCast(eleContent.SelectSingleNode("Heatmap"), XmlElement)
					If Not IsNothing(eleHeatmap) Then
						With myHeatmap
							.Title = eleHeatmap.GetAttribute("Caption")
							.Size = eleHeatmap.GetAttribute("Size")
							.LeftColor = eleHeatmap.GetAttribute("LeftColor")
							.CenterColor = eleHeatmap.GetAttribute("CenterColor")
							.RightColor = eleHeatmap.GetAttribute("RightColor")
							If eleHeatmap.GetAttribute("LabelColumnID") <> String.Empty Then
								intColumnID = CInt(eleHeatmap.GetAttribute("LabelColumnID"))
								If IsNothing(eleHeatmap.Attributes("LabelObjectKey")) Then
									strObjectID = eleHeatmap.GetAttribute("LabelObjectIdentifier")
									myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
								Else
									strObjectID = eleHeatmap.GetAttribute("LabelObjectKey")
									myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
								End If
								If Not IsNothing(myColumn) Then
									myColumn.Used = True
									.LabelColumn = myColumn
								End If
								.LabelColumnCaption = eleHeatmap.GetAttribute("LabelColumnCaption")
								Dim labelColumnLinkStr As String = eleHeatmap.GetAttribute("LabelColumnLinked")
								If labelColumnLinkStr <> String.Empty Then .Linked = CBool(labelColumnLinkStr)

								' The link column is searched under the label column's object key
								' or identifier, using the ID from LabelColumnLinkColumnID. If no
								' match is found, the heatmap is marked unlinked with a link ID of
								' 0.
								labelColumnLinkStr = eleHeatmap.GetAttribute("LabelColumnLinkColumnID")
								If labelColumnLinkStr <> String.Empty Then
									Dim linkColumn As AHDataSourceColumn = Nothing
									If IsNothing(eleHeatmap.Attributes("LabelObjectKey")) Then
										strObjectID = eleHeatmap.GetAttribute("LabelObjectIdentifier")
										linkColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, CInt(labelColumnLinkStr))
									Else
										strObjectID = eleHeatmap.GetAttribute("LabelObjectKey")
										linkColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, CInt(labelColumnLinkStr))
									End If

									If Not IsNothing(linkColumn) Then
										.LinkColumnID = linkColumn.ColumnID
									Else
										.Linked = False   ' can't find it so is not linked since its not stored
										.LinkColumnID = 0
									End If
								End If
								' ColorColumnID and SizeColumnID are converted without an empty
								' check, so both must be present whenever a label column is given.
								intColumnID = CInt(eleHeatmap.GetAttribute("ColorColumnID"))
								If IsNothing(eleHeatmap.Attributes("ColorObjectKey")) Then
									strObjectID = eleHeatmap.GetAttribute("ColorObjectIdentifier")
									myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
								Else
									strObjectID = eleHeatmap.GetAttribute("ColorObjectKey")
									myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
								End If
								If Not IsNothing(myColumn) Then
									myColumn.Used = True
									.ColorColumn = myColumn
								End If
								.ColorColumnCaption = eleHeatmap.GetAttribute("ColorColumnCaption")
								.ColorAggregate = eleHeatmap.GetAttribute("ColorAggregate")
								intColumnID = CInt(eleHeatmap.GetAttribute("SizeColumnID"))
								If IsNothing(eleHeatmap.Attributes("SizeObjectKey")) Then
									strObjectID = eleHeatmap.GetAttribute("SizeObjectIdentifier")
									myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
								Else
									strObjectID = eleHeatmap.GetAttribute("SizeObjectKey")
									myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
								End If
								If Not IsNothing(myColumn) Then
									myColumn.Used = True
									.SizeColumn = myColumn
								End If
								.SizeColumnCaption = eleHeatmap.GetAttribute("SizeColumnCaption")
								.SizeAggregate = eleHeatmap.GetAttribute("SizeAggregate")
							End If
						End With
					End If
				End If
				Return

		End Select

		' Any content type not handled above is loaded as a chart, but only when a Data child
		' exists.
		If Not IsNothing(eleDataChild) Then

			Dim eleChart As XmlElement
			eleChart = DirectCast(eleContent.SelectSingleNode("Chart"), XmlElement)

			With myChart
				' ID, Is3D and UseCrosstab are converted without empty checks. The optional
				' settings below keep their current values when the attribute is empty.
				.ID = CInt(eleChart.GetAttribute("ID"))
				.Title = eleChart.GetAttribute("Title")
				.Is3D = CBool(eleChart.GetAttribute("Is3D"))
				.D3Width = eleChart.GetAttribute("D3")
				.D3Angle = eleChart.GetAttribute("D3Angle")
				strPropertyValue = eleChart.GetAttribute("IsAnimated")
				If strPropertyValue <> String.Empty Then .IsAnimated = CBool(strPropertyValue)
				strPropertyValue = eleChart.GetAttribute("Type")
				' ChartTypeGroup changes only when Type is given, and the scatter defaults below
				' test it.
				If strPropertyValue <> String.Empty Then .ChartTypeGroup = strPropertyValue
				.Color = eleChart.GetAttribute("Color")
				.ChartEdgeColor = eleChart.GetAttribute("ChartEdgeColor")
				.ColorSequence = eleChart.GetAttribute("ColorSequence")
				.UseCrosstab = CBool(eleChart.GetAttribute("UseCrosstab"))
				strPropertyValue = eleChart.GetAttribute("UsePercentage")
				If strPropertyValue <> String.Empty Then .UsePercentage = CBool(strPropertyValue)
				strPropertyValue = eleChart.GetAttribute("UseTrendLine")
				' Scatter charts with no saved trend line settings default to a trend line in
				' Blue. For example, Type="Scatter" with no UseTrendLine attribute gives
				' UseTrendLine True.
				If strPropertyValue <> String.Empty Then
					.UseTrendLine = CBool(strPropertyValue)
				ElseIf .ChartTypeGroup = "Scatter" Then
					.UseTrendLine = True
				End If
				strPropertyValue = eleChart.GetAttribute("TrendLineColor")
				If strPropertyValue <> String.Empty Then
					.TrendLineColor = strPropertyValue
				ElseIf .ChartTypeGroup = "Scatter" Then
					.TrendLineColor = "Blue"
				End If
				strPropertyValue = eleChart.GetAttribute("UseLegend")
				If strPropertyValue <> String.Empty Then .UseLegend = CBool(strPropertyValue)
				strPropertyValue = eleChart.GetAttribute("LegendPosition")
				If strPropertyValue <> String.Empty Then .LegendPosition = strPropertyValue
				' default horizontal otherwise
				If Not IsNothing(eleChart.GetAttribute("ChartOrientation")) Then
					strPropertyValue = eleChart.GetAttribute("ChartOrientation")
					If strPropertyValue <> String.Empty Then .BarDirection = strPropertyValue
				Else
					.BarDirection = "Horizontal"
				End If
				.LegendLabel = eleChart.GetAttribute("LegendLabel")
				' The chart reads its own dimensions from the same element.
				.SetDimensions(eleChart)

				strPropertyValue = eleChart.GetAttribute("LabelLayout")
				If strPropertyValue <> String.Empty Then .LabelLayout = strPropertyValue

				' Both formats pass through GetValidFormat before they are stored.
				.LabelFormat = GetValidFormat(eleChart.GetAttribute("LabelFormat"))
				.DataFormat = GetValidFormat(eleChart.GetAttribute("DataFormat"))

				' Column bindings and all the settings that follow are read only when DataColumnID
				' is present; otherwise the chart keeps its existing column setup.
				If eleChart.GetAttribute("DataColumnID") <> String.Empty Then
					intColumnID = CInt(eleChart.GetAttribute("DataColumnID"))
					If IsNothing(eleChart.Attributes("DataObjectKey")) Then
						strObjectID = eleChart.GetAttribute("DataObjectIdentifier")
						myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
					Else
						strObjectID = eleChart.GetAttribute("DataObjectKey")
						myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
					End If
					If Not IsNothing(myColumn) Then
						myColumn.Used = True
						.DataColumn = myColumn
					End If

					' The symbol size column is looked up under the object key or identifier just
					' used for the data column. The lookup kind is chosen by the DataObjectKey
					' attribute, not by a separate one.
					If eleChart.GetAttribute("ChartSymbolSizeColumnID") <> String.Empty Then
						intColumnID = CInt(eleChart.GetAttribute("ChartSymbolSizeColumnID"))
						If IsNothing(eleChart.Attributes("DataObjectKey")) Then
							myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
						Else
							myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
						End If
						If Not IsNothing(myColumn) Then
							myColumn.Used = True
							.ChartSymbolSizeColumn = myColumn
						End If
					End If

					.DataColumnHeader = eleChart.GetAttribute("DataColumnHeader")

					' LabelColumnID is converted without an empty check, so it must be present
					' whenever a data column is given.
					intColumnID = CInt(eleChart.GetAttribute("LabelColumnID"))
					If IsNothing(eleChart.Attributes("LabelObjectKey")) Then
						strObjectID = eleChart.GetAttribute("LabelObjectIdentifier")
						myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
					Else
						strObjectID = eleChart.GetAttribute("LabelObjectKey")
						myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
					End If
					If Not IsNothing(myColumn) Then
						myColumn.Used = True
						.LabelColumn = myColumn
					End If
					.LabelColumnHeader = eleChart.GetAttribute("LabelColumnHeader")
					If Not IsNothing(eleChart.Attributes("LabelColTimePeriod")) Then
						.LabelColTimePeriod = eleChart.GetAttribute("LabelColTimePeriod")
					Else
						.LabelColTimePeriod = ""
					End If
					' A missing angle means 0, and a missing time period means an empty string.
					If Not IsNothing(eleChart.Attributes("LabelColumnAngle")) Then
						.LabelColumnAngle = eleChart.GetAttribute("LabelColumnAngle")
					Else
						.LabelColumnAngle = 0
					End If
					strPropertyValue = eleChart.GetAttribute("LabelColumnLinked")
					If strPropertyValue <> String.Empty Then .Linked = CBool(strPropertyValue)
					strPropertyValue = eleChart.GetAttribute("LabelColumnLinkColumnID")
					' As for heatmaps, the link column is searched under the label column's
					' object. When it is not found, the chart is marked unlinked with a link ID of
					' 0.
					If strPropertyValue <> String.Empty Then
						Dim linkColumn As AHDataSourceColumn = Nothing
						If IsNothing(eleChart.Attributes("LabelObjectKey")) Then
							strObjectID = eleChart.GetAttribute("LabelObjectIdentifier")
							linkColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, CInt(strPropertyValue))
						Else
							strObjectID = eleChart.GetAttribute("LabelObjectKey")
							linkColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, CInt(strPropertyValue))
						End If
						If Not IsNothing(linkColumn) Then
							.LinkColumnID = linkColumn.ColumnID
						Else
							.Linked = False   ' can't find it so is not linked since its not stored
							.LinkColumnID = 0
						End If
					End If

					' Pie and IDV charts skip this block, so X and Y scale settings are read only
					' for other chart groups. Each scale object is replaced only when its element
					' exists.
					If .ChartTypeGroup <> "Pie" And .ChartTypeGroup <> "IDV" Then

						Dim ngx As ngXScale
						Dim ngy As ngYScale

						eleXScale = eleChart.SelectSingleNode("XScale")
						If Not IsNothing(eleXScale) Then
							ngx = New ngXScale
							strPropertyValue = eleXScale.GetAttribute("LowerBound")
							If strPropertyValue <> String.Empty Then ngx.LowerBound = CSng(strPropertyValue)
							strPropertyValue = eleXScale.GetAttribute("UpperBound")
							If strPropertyValue <> String.Empty Then ngx.UpperBound = CSng(strPropertyValue)
							strPropertyValue = eleXScale.GetAttribute("ScalingMode")
							If strPropertyValue <> String.Empty Then ngx.ScalingMode = strPropertyValue
							strPropertyValue = eleXScale.GetAttribute("TickIncrement")
							If strPropertyValue <> String.Empty Then ngx.TickIncrement = strPropertyValue
							.XScale = ngx
						End If

						eleYScale = eleChart.SelectSingleNode("YScale")
						If Not IsNothing(eleYScale) Then
							ngy = New ngYScale
							strPropertyValue = eleYScale.GetAttribute("LowerBound")
							If strPropertyValue <> String.Empty Then ngy.LowerBound = CSng(strPropertyValue)
							strPropertyValue = eleYScale.GetAttribute("UpperBound")
							If strPropertyValue <> String.Empty Then ngy.UpperBound = CSng(strPropertyValue)
							strPropertyValue = eleYScale.GetAttribute("TickDensity")
							If strPropertyValue <> String.Empty Then ngy.TickDensity = CInt(strPropertyValue)
							strPropertyValue = eleYScale.GetAttribute("LogScale")
							If strPropertyValue <> String.Empty Then ngy.LogScale = CInt(strPropertyValue)
							strPropertyValue = eleYScale.GetAttribute("ZeroAffinity")
							If strPropertyValue <> String.Empty Then ngy.ZeroAffinity = CInt(strPropertyValue)
							.YScale = ngy
						End If
					End If

					' The crosstab series column and its header are read only when
					' CrosstabColumnID is set. Its time period defaults to an empty string
					' independently of that.
					strPropertyValue = eleChart.GetAttribute("CrosstabColumnID")
					If strPropertyValue <> String.Empty Then
						intColumnID = CInt(strPropertyValue)
						If IsNothing(eleChart.Attributes("CrosstabObjectKey")) Then
							strObjectID = eleChart.GetAttribute("CrosstabObjectIdentifier")
							myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
						Else
							strObjectID = eleChart.GetAttribute("CrosstabObjectKey")
							myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
						End If
						If Not IsNothing(myColumn) Then
							myColumn.Used = True
							.CrosstabColumn = myColumn
						End If
						.CrosstabColumnHeader = eleChart.GetAttribute("CrosstabColumnHeader")
					End If
					If Not IsNothing(eleChart.Attributes("CrosstabColTimePeriod")) Then
						.CrosstabColTimePeriod = eleChart.GetAttribute("CrosstabColTimePeriod")
					Else
						.CrosstabColTimePeriod = ""
					End If
					.AggregateFunction = eleChart.GetAttribute("AggregateFunction")
					.ValueFunction = eleChart.GetAttribute("ValueFunction")
					.IDVType = eleChart.GetAttribute("IDVType")
					.ExtraBarOptions = eleChart.GetAttribute("ExtraBarOptions")

					.UseRelevance = CBool(eleChart.GetAttribute("UseRelevance"))
					.RelevanceType = eleChart.GetAttribute("RelevanceType")
					' A relevance value that is not numeric, including an empty one, becomes 10;
					' for example, 25 stays 25.
					Dim strRelevanceValue As String = eleChart.GetAttribute("RelevanceValue")
					If Not IsNumeric(strRelevanceValue) Then
						.RelevanceValue = 10
					Else
						.RelevanceValue = CInt(strRelevanceValue)
					End If
					.ShowChartValues = CBool(eleChart.GetAttribute("ShowChartValues"))
					strPropertyValue = eleChart.GetAttribute("AllowResizing")
					If strPropertyValue <> String.Empty Then .AllowResizing = CBool(strPropertyValue)

					' The extra layer settings are read only when ShowExtraLayer is present, and
					' its data column only when ExtraLayerDataColumnID is also present.
					If Not String.IsNullOrEmpty(eleChart.GetAttribute("ShowExtraLayer")) Then
						.ShowExtraLayer = CBool(eleChart.GetAttribute("ShowExtraLayer"))
						.ShowSecondaryAxis = CBool(eleChart.GetAttribute("ShowSecondaryAxis"))
						.ExtraLayerChartType = eleChart.GetAttribute("ExtraLayerChartType")
						.ExtraLayerColor = eleChart.GetAttribute("ExtraLayerColor")
						.ExtraLayerAggregateFunction = eleChart.GetAttribute("ExtraLayerAggregateFunction")
						If Not String.IsNullOrEmpty(eleChart.GetAttribute("ExtraLayerDataColumnID")) Then
							'this might not be, so always protect this
							intColumnID = CInt(eleChart.GetAttribute("ExtraLayerDataColumnID"))
							If IsNothing(eleChart.Attributes("ExtraLayerDataObjectKey")) Then
								strObjectID = eleChart.GetAttribute("ExtraLayerDataObjectIdentifier")
								myColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(strObjectID, intColumnID)
							Else
								strObjectID = eleChart.GetAttribute("ExtraLayerDataObjectKey")
								myColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(strObjectID, intColumnID)
							End If
							If Not IsNothing(myColumn) Then
								myColumn.Used = True
								.ExtraLayerDataColumn = myColumn
							End If
						End If
					End If
				End If
			End With

			' Runs after every chart property has been loaded. Without a saved ahChartType the
			' chart type is set through GuessChartType; otherwise the stored integer is used.
			If IsNothing(eleChart.Attributes("ahChartType")) Then
				myChart.GuessChartType()
			Else
				myChart.ahChartType = CInt(eleChart.GetAttribute("ahChartType"))
			End If

		End If
	End Sub
#End Region

End Class
