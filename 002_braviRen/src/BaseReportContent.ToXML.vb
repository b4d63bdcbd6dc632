' Builds an XML description of one report content item. The description is rooted at a "Content"
' element that carries the item's identity attributes, and its child elements depend on
' myContentType. Header, label, image and exports content each add at most one flat child element.
' Table, crosstab, heatmap, chart and IDV content first call AddDataElementToXML and then append
' their own element, so the data element always comes before the type-specific one. The table
' branch is the deepest: it nests columns, summaries and conditional appearance, and then group-by
' layers that pair mySQLXGroupColumns with myLayerFeatures and mySQLXAggregateColumns by position.
' Because Option Strict is off, values passed to SetAttribute without ToString, such as
' myChart.Is3D, are converted to String implicitly where they are not already strings.
Option Strict Off
Option Explicit On

Imports System.Data
Imports rdServer
Imports System.Xml
Imports System.Web.UI

Partial Public Class BaseReportContent
	Implements ICloneable

#Region "[ ------------------------------------ Functions ------------------------------------- ]"

#Region "[ ------------------------------------ Production ------------------------------------- ]"

#Region "   [ ------------------------------ Utilities ------------------------------- ]"

	''' <summary>
	''' Returns a detached element whose owner is a private XmlDocument created on each call. A
	''' caller that wants the element inside its own document must import it into that document
	''' rather than append it directly. The table branch also writes back to myGroupType, so calling
	''' this method can change the object's state.
	''' </summary>
	Public Function ToXML() As XmlElement
		' Every element in the result is created by this document, but the root is never appended
		' to it, so the document acts only as the element factory and owner.
		Dim oXMLDoc As New XmlDocument
		Dim oContentRoot As XmlElement
		Dim oHeaderInfo As XmlElement
		Dim oLabelElement As XmlElement
		Dim oImageElement As XmlElement
		Dim oTableElement As XmlElement
		Dim oColumnElement As XmlElement
		Dim oColumn As TableColumn
		Dim oCondValue As ngParamValue
		Dim oSummaryElement As XmlElement
		Dim oTSummary As ahSummary

		Dim oAppElement As XmlElement
		Dim oCondElement As XmlElement
		Dim oCondCol1 As XmlElement
		Dim oCondCol2 As XmlElement
		Dim oCondition As ngConditionalClass

		Dim oXGroupByElement As XmlElement
		Dim oLayerElement As XmlElement
		Dim oColsList As ArrayList
		Dim oAggrList As ArrayList
		Dim oColumnName As String
		Dim oAggrColumn As AggregateColumn
		Dim iGroupLevel As Integer
		Dim oColumnElement2 As XmlElement
		Dim oColumn1 As AHDataSourceColumn
		Dim oCrosstabElement As XmlElement
		Dim oLabelColumn As ngCrosstabLabelColumn
		Dim oValueColumn As ngCrosstabValueColumn
		Dim oXValueColumnElement As XmlElement
		Dim oValueAppElement As XmlElement
		Dim oValueCondElement As XmlElement
		Dim oCondValue2 As ngParamValue
		Dim oHeatMap As XmlElement
		Dim oChartElement As XmlElement
		Dim oLayout As ngChart
		Dim oXScaleElement As XmlElement
		Dim oXScale As ngXScale
		Dim oYScaleElement As XmlElement
		Dim oYScale As ngYScale
		Dim oExports As XmlElement

		' The root and its five identity attributes are written for every content type; a type not
		' matched below returns just this element.
		oContentRoot = oXMLDoc.CreateElement("Content")

		oContentRoot.SetAttribute("ItemID", myItemID.ToString)
		oContentRoot.SetAttribute("ItemIndex", myItemIndex.ToString)
		oContentRoot.SetAttribute("ContentID", myContentID.ToString)
		oContentRoot.SetAttribute("ContentName", myContentName)
		oContentRoot.SetAttribute("ContentTitle", myContentTitle)

		Select Case myContentType

			Case ahUtility.ContentType.CT_Header
				oHeaderInfo = oXMLDoc.CreateElement("HeaderInfo")
				oHeaderInfo.SetAttribute("ShowDate", myIsDateShown.ToString)
				oHeaderInfo.SetAttribute("ShowTime", myIsTimeShown.ToString)
				oHeaderInfo.SetAttribute("ShowTitle", myIsTitleShown.ToString)
				oHeaderInfo.SetAttribute("ShowDescription", myIsDescriptionShown.ToString)

				oHeaderInfo.SetAttribute("Title", myTitle)
				oHeaderInfo.SetAttribute("Description", myDescription)

				oContentRoot.AppendChild(oHeaderInfo)
			Case ahUtility.ContentType.CT_Label
				' An empty caption skips the Label element entirely, so the Content element for
				' that label has no children.
				If myLabel.Caption <> String.Empty Then
					oLabelElement = oXMLDoc.CreateElement("Label")
					oLabelElement.SetAttribute("Caption", myLabel.Caption)
					oLabelElement.SetAttribute("LabelType", myLabel.LabelType)
					oLabelElement.SetAttribute("AppearanceID", myLabel.AppearanceID.ToString)
					oLabelElement.SetAttribute("Appearance", myLabel.Appearance)
					oContentRoot.AppendChild(oLabelElement)
				End If
			Case ahUtility.ContentType.CT_Image
				If myImage.ImageURL <> String.Empty Then
					oImageElement = oXMLDoc.CreateElement("Image")
					' The image URL is stored under the attribute name "Caption", so readers of
					' this XML must look for the URL there.
					oImageElement.SetAttribute("Caption", myImage.ImageURL)
					oImageElement.SetAttribute("ImageType", CType(myImage.ImageType, String))
					oImageElement.SetAttribute("AppearanceID", myImage.AppearanceID.ToString)
					oImageElement.SetAttribute("Appearance", myImage.Appearance)

					oContentRoot.AppendChild(oImageElement)
				End If
			Case ahUtility.ContentType.CT_Table

				' Called before the DataTable element is created, which places the data element
				' ahead of DataTable among the root's children.
				AddDataElementToXML(oXMLDoc, oContentRoot)

				oTableElement = oXMLDoc.CreateElement("DataTable")
				oTableElement.SetAttribute("Caption", myTableTitle)
				oTableElement.SetAttribute("ShowRecordCount", myShowRecordCount.ToString)
				oTableElement.SetAttribute("ShowRowNumber", myShowRowNumber.ToString)
				' One myPagingStyle value drives three boolean attributes, so at most one of them
				' is "True". For example, PS_APPEND gives UseInteractivePaging="False",
				' UseNumberedList="False" and UseAppendRowsPaging="True". A style matching none of
				' the three gives all "False".
				oTableElement.SetAttribute("UseInteractivePaging", (myPagingStyle = BaseReportContent.PagingStyle.PS_INTERACTIVE).ToString)

				oTableElement.SetAttribute("UseNumberedList", (myPagingStyle = BaseReportContent.PagingStyle.PS_NUMBEREDLIST).ToString())

				oTableElement.SetAttribute("UseAppendRowsPaging", (myPagingStyle = BaseReportContent.PagingStyle.PS_APPEND).ToString())
				' Written as the enum's numeric value rather than its name, so readers must
				' convert the integer back.
				oTableElement.SetAttribute("PagingLocation", CType(myPagingLocation, Integer).ToString)
				oTableElement.SetAttribute("InteractivePagingRows", myInteractivePagingRows.ToString)
				oTableElement.SetAttribute("InteractivePagingSubRows", myInteractivePagingSubRows.ToString)
				oTableElement.SetAttribute("SummaryRowLocationBottom", mySummaryRowLocationBottom.ToString)
				oTableElement.SetAttribute("ShowSummaryRowOnce", myShowSummaryRowOnce.ToString)
				oTableElement.SetAttribute("TableWidth", myTableWidth.ToString)
				oTableElement.SetAttribute("TableWidthScale", myTableWidthScale)

				For Each oColumn In myTableColumns

					' Broken columns produce no Column element at all, together with their
					' summaries and appearance conditions, so they vanish from the output.
					If Not oColumn.Broken Then
						oColumnElement = oXMLDoc.CreateElement("Column")
						oColumnElement.SetAttribute("ColumnType", CType(oColumn.ColumnType, Integer).ToString)
						' Calculated columns are identified by their formula only. Every other
						' column type reads oColumn.Column for ColumnID and ObjectKey, so those
						' columns need a bound data source column.
						If oColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
							oColumnElement.SetAttribute("Formula", oColumn.Definition)
						Else
							oColumnElement.SetAttribute("ColumnID", oColumn.Column.ColumnID.ToString)
							oColumnElement.SetAttribute("ObjectKey", oColumn.Column.ParentObject.ObjectKey)
						End If
						oColumnElement.SetAttribute("Header", oColumn.Header)
						oColumnElement.SetAttribute("Format", oColumn.Format)
						oColumnElement.SetAttribute("Alignment", oColumn.Alignment)
						oColumnElement.SetAttribute("HasSort", CType(oColumn.HasSort, String))
						oColumnElement.SetAttribute("IsLinked", CType(oColumn.IsLinked, String))

						' A width of -1 is written as an empty Width attribute rather than the
						' literal "-1".
						If oColumn.Width = -1 Then
							oColumnElement.SetAttribute("Width", String.Empty)
						Else
							oColumnElement.SetAttribute("Width", CType(oColumn.Width, String))
						End If

						oColumnElement.SetAttribute("Scale", oColumn.Scale)
						' Written as the enum member name, unlike ColumnType above, which is
						' written as a number.
						oColumnElement.SetAttribute("VisualizationType", [Enum].GetName(GetType(IDisplayableColumn.VisualizationType), oColumn.VisualizationType))

						oColumnElement.SetAttribute("ShowData", oColumn.ShowData.ToString())

						' The Column element is appended to the table first; the Summary and
						' Appearance children below are then added to this same element reference.
						oTableElement.AppendChild(oColumnElement)

						' Each summary of the column becomes its own Summary child, in collection
						' order; a column with no summaries gets none.
						For Each oTSummary In oColumn.Summary
							oSummaryElement = oXMLDoc.CreateElement("Summary")
							oSummaryElement.SetAttribute("AggregationName", oTSummary.AggregationName)
							oSummaryElement.SetAttribute("AggregationLabel", oTSummary.AggregationLabel)
							oSummaryElement.SetAttribute("AggregationFormat", oTSummary.AggregationFormat)
							oSummaryElement.SetAttribute("Aggregation", oTSummary.Aggregation.ToString)
							oSummaryElement.SetAttribute("AggregationFormula", oTSummary.AggregationDefinition)
							oColumnElement.AppendChild(oSummaryElement)
						Next

						' The Appearance wrapper is created only when the column has at least one
						' condition, so an empty wrapper is never written.
						If oColumn.Appearance.Count > 0 Then
							oAppElement = oXMLDoc.CreateElement("Appearance")
							oColumnElement.AppendChild(oAppElement)

							For Each oCondition In oColumn.Appearance
								oCondElement = oXMLDoc.CreateElement("Condition")
								oCondElement.SetAttribute("ConditionType", oCondition.ConditionType.ToString)
								' Only TCT_Condition entries reference a real column. Any other
								' condition type writes ColumnID "0" and an empty ObjectKey as
								' placeholders, yet still reads Operator and Value from
								' oCondition.Condition below.
								If oCondition.ConditionType = BaseCondition.ConditionType.TCT_Condition Then
									oCondElement.SetAttribute("ColumnID", oCondition.Condition.Column.ColumnID.ToString)
									oCondElement.SetAttribute("ObjectKey", oCondition.Condition.Column.ParentObject.ObjectKey)
								Else
									oCondElement.SetAttribute("ColumnID", "0")
									oCondElement.SetAttribute("ObjectKey", "")
								End If
								oCondElement.SetAttribute("Operator", oCondition.Condition.Operator.InvariantName)
								oCondElement.SetAttribute("Value", oCondition.Condition.Value)
								' Values.Item(0) is the first operand, so every condition must
								' carry at least one value entry.
								oCondValue = oCondition.Condition.Values.Item(0)
								oCondElement.SetAttribute("ValueType", CType(oCondValue.ValueType, String))
								' When the first operand is itself a data column, a Column1 child
								' describes that column. A null Column just omits the child while
								' still writing ValueType.
								If oCondValue.ValueType = E_ValueType.EVT_DataColumn Then
									If Not IsNothing(oCondValue.Column) Then
										oCondCol1 = oXMLDoc.CreateElement("Column1")
										oCondCol1.SetAttribute("ColumnID", oCondValue.Column.ColumnID)
										oCondCol1.SetAttribute("ObjectKey", oCondValue.Column.ParentObject.ObjectKey)
										oCondCol1.SetAttribute("ColumnName", oCondValue.Column.ColumnName)
										Select Case oCondValue.Column.ColumnType
											Case AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED

												' Calling SetAttribute again replaces the ColumnName
												' written above with the label, because calculated
												' and statistical columns are written by label and
												' formula.
												oCondCol1.SetAttribute("ColumnName", oCondValue.Column.ColumnLabel)
												oCondCol1.SetAttribute("Formula", oCondValue.Column.ColumnExplanation)
												oCondCol1.SetAttribute("DataType", CType(oCondValue.Column.DataType, Integer).ToString)

											Case AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL

												oCondCol1.SetAttribute("ColumnName", oCondValue.Column.ColumnLabel)
												oCondCol1.SetAttribute("Formula", oCondValue.Column.ColumnExplanation)
												oCondCol1.SetAttribute("DataType", CType(oCondValue.Column.DataType, Integer).ToString)
												' Statistical columns differ from calculated ones
												' only by this extra FunctionType, written as its
												' integer value.
												oCondCol1.SetAttribute("FunctionType", CType(oCondValue.Column.FunctionType, Integer).ToString)

										End Select
										oCondElement.AppendChild(oCondCol1)

									End If
								End If

								' Between and not-between are the only operators that use a second
								' operand. For them, Value2, ValueType2 and an optional Column2
								' are written from Values.Item(1), so such conditions must hold at
								' least two values.
								If oCondition.Condition.Operator.ID = ahOperators.OperatorType.OP_BETWEEN Or oCondition.Condition.Operator.ID = ahOperators.OperatorType.OP_NOTBETWEEN Then
									oCondElement.SetAttribute("Value2", oCondition.Condition.Value2)
									oCondValue = oCondition.Condition.Values.Item(1)
									oCondElement.SetAttribute("ValueType2", CType(oCondValue.ValueType, String))
									If oCondValue.ValueType = E_ValueType.EVT_DataColumn Then
										If Not IsNothing(oCondValue.Column) Then
											' Mirrors the Column1 logic for the second operand,
											' including the label and formula override for
											' calculated and statistical columns.
											oCondCol2 = oXMLDoc.CreateElement("Column2")
											oCondCol2.SetAttribute("ColumnID", oCondValue.Column.ColumnID)
											oCondCol2.SetAttribute("ObjectKey", oCondValue.Column.ParentObject.ObjectKey)
											oCondCol2.SetAttribute("ColumnName", oCondValue.Column.ColumnName)
											Select Case oCondValue.Column.ColumnType
												Case AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED

													oCondCol2.SetAttribute("ColumnName", oCondValue.Column.ColumnLabel)
													oCondCol2.SetAttribute("Formula", oCondValue.Column.ColumnExplanation)
													oCondCol2.SetAttribute("DataType", CType(oCondValue.Column.DataType, Integer).ToString)

												Case AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL

													oCondCol2.SetAttribute("ColumnName", oCondValue.Column.ColumnLabel)
													oCondCol2.SetAttribute("Formula", oCondValue.Column.ColumnExplanation)
													oCondCol2.SetAttribute("DataType", CType(oCondValue.Column.DataType, Integer).ToString)
													oCondCol2.SetAttribute("FunctionType", CType(oCondValue.Column.FunctionType, Integer).ToString)

											End Select
											oCondElement.AppendChild(oCondCol2)
										End If
									End If
								End If
								' Each condition carries its own appearance ID and name, which are
								' written after the operand data.
								oCondElement.SetAttribute("AppearanceID", oCondition.ConditionClassID.ToString())
								oCondElement.SetAttribute("Appearance", oCondition.ConditionClass)
								oAppElement.AppendChild(oCondElement)
							Next

						End If

					End If
				Next
				' The DataTable element is appended only after all its columns are built, so it
				' follows the data element.
				oContentRoot.AppendChild(oTableElement)

				oXGroupByElement = oXMLDoc.CreateElement("XGroupBy")
				' With no group columns, myGroupType is forced to GROUP_NONE on the object itself,
				' not just in the output. A later read of the group type sees the reset.
				If mySQLXGroupColumns.Count = 0 Then
					myGroupType = BaseReportContent.GroupType.GROUP_NONE
				End If
				' CType to String on the enum yields its numeric value as text.
				oXGroupByElement.SetAttribute("GroupType", CType(myGroupType, String))
				oXGroupByElement.SetAttribute("PageBreakAfterGroup", myPageBreakAfterGroup.ToString())
				oXGroupByElement.SetAttribute("FlatGroupingRollUpDetails", myFlatGroupingRollUpDetails.ToString())
				oXGroupByElement.SetAttribute("ShowExpandCollapse", myShowExpandCollapse.ToString)
				oXGroupByElement.SetAttribute("AutoExpandDrillDown", myAutoExpandDrillDown.ToString)

				' Group levels are 1-based in the output, while the lists are 0-based. The second
				' group list, for example, is written as Level="2" and reads
				' myLayerFeatures.Item(1) and mySQLXAggregateColumns.Item(1). Both lists therefore
				' need at least as many entries as mySQLXGroupColumns.
				iGroupLevel = 1
				For Each oColsList In mySQLXGroupColumns
					oLayerElement = oXMLDoc.CreateElement("Layer")
					oLayerElement.SetAttribute("Level", iGroupLevel.ToString)

					' myLayerFeatures holds untyped items, so each one is cast to ahLayerFeatures
					' to read the per-layer options.
					With CType(myLayerFeatures.Item(iGroupLevel - 1), ahLayerFeatures)
						oLayerElement.SetAttribute("NoDetailRows", .NoDetailRows.ToString)
						oLayerElement.SetAttribute("NoDrillDown", .NoDrillDown.ToString)
						oLayerElement.SetAttribute("ColumnDrillDownGrouped", .ColumnDrillDownGrouped.ToString)
						oLayerElement.SetAttribute("ColumnDrillDownAggregate", .ColumnDrillDownAggregate.ToString)
						oLayerElement.SetAttribute("IncludeSummaryRow", .IncludeSummaryRow.ToString)
						oLayerElement.SetAttribute("SummaryRowCaption", .SummaryRowCaption)

						oLayerElement.SetAttribute("DrillDownColumnHeader", .DrillDownColumnHeader)
						oLayerElement.SetAttribute("DrillDownRowSuffix", .DrillDownRowSuffix)
						oLayerElement.SetAttribute("ColumnDrillDownColumnID", .ColumnDrillDownColumnID)


					End With




					' Each group list holds column keys, and each key is resolved through
					' myDataStructure.GetColumnByKey. The result is used without a null check, so
					' every key must resolve.
					For Each oColumnName In oColsList
						oColumn1 = myDataStructure.GetColumnByKey(oColumnName)
						oColumnElement2 = oXMLDoc.CreateElement("Column")
						oColumnElement2.SetAttribute("ColumnID", oColumn1.ColumnID)
						oColumnElement2.SetAttribute("ObjectKey", oColumn1.ParentObject.ObjectKey)
						oLayerElement.AppendChild(oColumnElement2)
					Next

					' Every layer gets an AggregateColumns element, even when its aggregate list
					' is empty.
					Dim oSQLXAggregateColumnsElement As XmlElement = oXMLDoc.CreateElement("AggregateColumns")
					oAggrList = mySQLXAggregateColumns.Item(iGroupLevel - 1)
					For Each oAggrColumn In oAggrList
						oColumn1 = oAggrColumn.DataColumn
						oColumnElement2 = oXMLDoc.CreateElement("Column")
						oColumnElement2.SetAttribute("ColumnID", oColumn1.ColumnID.ToString)
						oColumnElement2.SetAttribute("ObjectKey", oColumn1.ParentObject.ObjectKey)
						oColumnElement2.SetAttribute("SelectAsName", oAggrColumn.ColumnAlias)
						' An Aggregation value of 0 writes only the column identity and alias. Any
						' other value adds the enum name, the label and the IncludeDetail flag.
						If Not oAggrColumn.Aggregation = 0 Then
							oColumnElement2.SetAttribute("Aggregation", [Enum].GetName(GetType(AggregateColumn.SQLAggregation), oAggrColumn.Aggregation))
							oColumnElement2.SetAttribute("AggregationLabel", oAggrColumn.AggregationLabel)
							oColumnElement2.SetAttribute("IncludeDetail", CType(oAggrColumn.IncludeDetail, String))
						End If
						oSQLXAggregateColumnsElement.AppendChild(oColumnElement2)
					Next

					oLayerElement.AppendChild(oSQLXAggregateColumnsElement)

					oXGroupByElement.AppendChild(oLayerElement)

					' The level counter advances once per group list and keeps the two indexed
					' lists in step with mySQLXGroupColumns.
					iGroupLevel = iGroupLevel + 1
				Next

				' XGroupBy is always appended for tables, even when it has no Layer children and
				' GroupType has been reset above.
				oContentRoot.AppendChild(oXGroupByElement)
			Case ahUtility.ContentType.CT_Crosstab

				' As with tables, the data element is written before the Crosstab element.
				AddDataElementToXML(oXMLDoc, oContentRoot)

				oCrosstabElement = oXMLDoc.CreateElement("Crosstab")
				oCrosstabElement.SetAttribute("Caption", myCrosstab.CrosstabTitle)
				' Uses the same single-style paging derivation as the table branch, but has no
				' sub-row, record count or summary-location settings.
				oCrosstabElement.SetAttribute("UseInteractivePaging", (myPagingStyle = BaseReportContent.PagingStyle.PS_INTERACTIVE).ToString)

				oCrosstabElement.SetAttribute("UseNumberedList", (myPagingStyle = BaseReportContent.PagingStyle.PS_NUMBEREDLIST).ToString)

				oCrosstabElement.SetAttribute("UseAppendRowsPaging", (myPagingStyle = BaseReportContent.PagingStyle.PS_APPEND).ToString())
				oCrosstabElement.SetAttribute("PagingLocation", CType(myPagingLocation, Integer).ToString)
				oCrosstabElement.SetAttribute("InteractivePagingRows", myInteractivePagingRows.ToString)
				oCrosstabElement.SetAttribute("ShowExpandCollapse", myShowExpandCollapse.ToString)
				oCrosstabElement.SetAttribute("AutoExpandDrillDown", myAutoExpandDrillDown.ToString)

				' Without a crosstab column, the Crosstab element holds only its caption, paging
				' and expand options; no label or value columns are written.
				If Not IsNothing(myCrosstab.CrosstabColumn) Then

					oCrosstabElement.SetAttribute("CrosstabColumnID", myCrosstab.CrosstabColumn.ColumnID.ToString())
					oCrosstabElement.SetAttribute("CrosstabObjectKey", myCrosstab.CrosstabColumn.ParentObject.ObjectKey)
					oCrosstabElement.SetAttribute("CrosstabColumnHeader", myCrosstab.CrosstabColumnHeader)
					oCrosstabElement.SetAttribute("CTHeaderTimePeriod", myCrosstab.CTHeaderTimePeriod)

					' Each label column becomes a LabelColumn child, and every one must have a
					' bound LabelColumn to supply its ID and object key.
					For Each oLabelColumn In myCrosstab.LabelColumns
						oXValueColumnElement = oXMLDoc.CreateElement("LabelColumn")
						oXValueColumnElement.SetAttribute("LabelColumnID", oLabelColumn.LabelColumn.ColumnID.ToString())
						oXValueColumnElement.SetAttribute("LabelObjectKey", oLabelColumn.LabelColumn.ParentObject.ObjectKey)
						oXValueColumnElement.SetAttribute("LabelHeader", oLabelColumn.LabelColHeader)
						oXValueColumnElement.SetAttribute("LabelFormat", oLabelColumn.LabelFormat)
						oXValueColumnElement.SetAttribute("SortLabelColumn", oLabelColumn.SortLabelColumn.ToString())
						oXValueColumnElement.SetAttribute("LabelAlignment", oLabelColumn.LabelAlignment)
						oXValueColumnElement.SetAttribute("IsLinked", CType(oLabelColumn.IsLinked, String))
						oCrosstabElement.AppendChild(oXValueColumnElement)


					Next

					' Value columns follow all label columns in the element's child order.
					For Each oValueColumn In myCrosstab.ValueColumns

						oXValueColumnElement = oXMLDoc.CreateElement("ValueColumn")

						' The unique ID is written in addition to the data column ID, which tells
						' value columns apart when two of them share the same data column.
						oXValueColumnElement.SetAttribute("ValueColumnUniqueID", oValueColumn.ValueColumnUniqueID.ToString())

						oXValueColumnElement.SetAttribute("ValueColumnID", oValueColumn.ValueColumn.ColumnID.ToString())

						oXValueColumnElement.SetAttribute("ValueFormat", oValueColumn.ValueFormat)
						oXValueColumnElement.SetAttribute("SortValueColumn", oValueColumn.SortValueColumn.ToString())
						oXValueColumnElement.SetAttribute("ValueAlignment", oValueColumn.ValueAlignment)
						oXValueColumnElement.SetAttribute("ValueObjectKey", oValueColumn.ValueColumn.ParentObject.ObjectKey)
						oXValueColumnElement.SetAttribute("ValueFunction", oValueColumn.ValueFunction)
						oXValueColumnElement.SetAttribute("ValueHeader", oValueColumn.ValueHeader)
						oXValueColumnElement.SetAttribute("IncludeSummaryRow", oValueColumn.IncludeSummaryRow.ToString())
						oXValueColumnElement.SetAttribute("IncludeSummaryColumn", oValueColumn.IncludeSummaryColumn.ToString())
						oXValueColumnElement.SetAttribute("SummaryRowCaption", oValueColumn.SummaryRowCaption)
						oXValueColumnElement.SetAttribute("SummaryColHeader", oValueColumn.SummaryColHeader)
						oXValueColumnElement.SetAttribute("SummaryRowFunction", oValueColumn.SummaryRowFunction)
						oXValueColumnElement.SetAttribute("SummaryColFunction", oValueColumn.SummaryColFunction)
						oXValueColumnElement.SetAttribute("SummaryRowFormat", oValueColumn.SummaryRowFormat)
						oXValueColumnElement.SetAttribute("SummaryColFormat", oValueColumn.SummaryColFormat)


						' Value-column conditions are written more briefly than table conditions:
						' there is no ObjectKey and no Column1 or Column2 child, only operand
						' values and value types.
						If oValueColumn.Appearance.Count > 0 Then
							oValueAppElement = oXMLDoc.CreateElement("Appearance")
							oXValueColumnElement.AppendChild(oValueAppElement)

							For Each oCondition In oValueColumn.Appearance
								oValueCondElement = oXMLDoc.CreateElement("Condition")
								oValueCondElement.SetAttribute("ConditionType", oCondition.ConditionType.ToString)
								If oCondition.ConditionType = BaseCondition.ConditionType.TCT_Condition Then
									oValueCondElement.SetAttribute("ColumnID", oCondition.Condition.Column.ColumnID.ToString)
								Else
									oValueCondElement.SetAttribute("ColumnID", "0")
								End If
								oValueCondElement.SetAttribute("Operator", oCondition.Condition.Operator.InvariantName)
								oValueCondElement.SetAttribute("Value", oCondition.Condition.Value)
								oCondValue2 = oCondition.Condition.Values.Item(0)
								oValueCondElement.SetAttribute("ValueType", CType(oCondValue2.ValueType, String))
								' As in the table branch, only between and not-between read and
								' write the second operand from Values.Item(1).
								If oCondition.Condition.Operator.ID = ahOperators.OperatorType.OP_BETWEEN Or oCondition.Condition.Operator.ID = ahOperators.OperatorType.OP_NOTBETWEEN Then
									oValueCondElement.SetAttribute("Value2", oCondition.Condition.Value2)
									oCondValue2 = oCondition.Condition.Values.Item(1)
									oValueCondElement.SetAttribute("ValueType2", CType(oCondValue2.ValueType, String))
								End If
								oValueCondElement.SetAttribute("AppearanceID", oCondition.ConditionClassID.ToString())
								oValueCondElement.SetAttribute("Appearance", oCondition.ConditionClass)
								oValueAppElement.AppendChild(oValueCondElement)

							Next

						End If
						oCrosstabElement.AppendChild(oXValueColumnElement)

					Next

				End If

				oContentRoot.AppendChild(oCrosstabElement)


			Case ahUtility.ContentType.CT_HeatMap
				AddDataElementToXML(oXMLDoc, oContentRoot)

				' The element name is "Heatmap" while the content type is CT_HeatMap.
				oHeatMap = oXMLDoc.CreateElement("Heatmap")
				With myHeatmap
					oHeatMap.SetAttribute("Caption", .Title)
					oHeatMap.SetAttribute("Size", .Size)
					oHeatMap.SetAttribute("LeftColor", .LeftColor)
					oHeatMap.SetAttribute("CenterColor", .CenterColor)
					oHeatMap.SetAttribute("RightColor", .RightColor)
					' Column attributes are written only when a label column exists. In that case
					' ColorColumn and SizeColumn are read without checks, so both must be set as
					' well.
					If Not IsNothing(.LabelColumn) Then
						oHeatMap.SetAttribute("LabelColumnID", .LabelColumn.ColumnID.ToString())
						oHeatMap.SetAttribute("LabelObjectKey", .LabelColumn.ParentObject.ObjectKey)
						oHeatMap.SetAttribute("LabelColumnCaption", .LabelColumnCaption)
						oHeatMap.SetAttribute("LabelColumnLinked", .Linked.ToString())
						oHeatMap.SetAttribute("LabelColumnLinkColumnID", .LinkColumnID.ToString)
						oHeatMap.SetAttribute("ColorColumnID", .ColorColumn.ColumnID.ToString)
						oHeatMap.SetAttribute("ColorObjectKey", .ColorColumn.ParentObject.ObjectKey)
						oHeatMap.SetAttribute("ColorColumnCaption", .ColorColumnCaption)
						oHeatMap.SetAttribute("ColorAggregate", .ColorAggregate)

						oHeatMap.SetAttribute("SizeColumnID", .SizeColumn.ColumnID.ToString)
						oHeatMap.SetAttribute("SizeObjectKey", .SizeColumn.ParentObject.ObjectKey)
						oHeatMap.SetAttribute("SizeColumnCaption", .SizeColumnCaption)
						oHeatMap.SetAttribute("SizeAggregate", .SizeAggregate)

					End If
				End With

				oContentRoot.AppendChild(oHeatMap)


			' Chart and IDV content share one Chart element, and the two are told apart by Type
			' and IDVType.
			Case ahUtility.ContentType.CT_Chart, ahUtility.ContentType.CT_IDV
				AddDataElementToXML(oXMLDoc, oContentRoot)

				oChartElement = oXMLDoc.CreateElement("Chart")
				oChartElement.SetAttribute("ID", myChart.ID)
				oChartElement.SetAttribute("Type", myChart.ChartTypeGroup)

				oChartElement.SetAttribute("ahChartType", CType(myChart.ahChartType, Integer).ToString)

				oChartElement.SetAttribute("Title", myChart.Title)
				oChartElement.SetAttribute("Is3D", myChart.Is3D)
				' The depth width and angle are written only for 3D charts; 2D charts omit both
				' attributes.
				If myChart.Is3D Then
					oChartElement.SetAttribute("D3", myChart.D3Width)
					oChartElement.SetAttribute("D3Angle", myChart.D3Angle)
				End If
				oChartElement.SetAttribute("IsAnimated", myChart.IsAnimated)
				' oLayout refers to the same chart object, viewed as ngChart, and is used for the
				' layout and scale properties.
				oLayout = myChart

				oChartElement.SetAttribute("ChartWidth", oLayout.ChartWidth.ToString())
				oChartElement.SetAttribute("ChartHeight", oLayout.ChartHeight.ToString())

				oChartElement.SetAttribute("ChartBorderLeft", oLayout.ChartBorderLeft.ToString())
				oChartElement.SetAttribute("ChartBorderTop", oLayout.ChartBorderTop.ToString())
				oChartElement.SetAttribute("ChartBorderRight", oLayout.ChartBorderRight.ToString())
				oChartElement.SetAttribute("ChartBorderBottom", oLayout.ChartBorderBottom.ToString())

				oChartElement.SetAttribute("PieRadius", oLayout.PieRadius.ToString())

				oChartElement.SetAttribute("LabelLayout", oLayout.LabelLayout)
				oChartElement.SetAttribute("LabelFormat", oLayout.LabelFormat)
				oChartElement.SetAttribute("DataFormat", oLayout.DataFormat)

				' Pie and IDV type groups never write XScale or YScale, even when scales are set
				' on the object.
				If oLayout.ChartTypeGroup <> "Pie" And oLayout.ChartTypeGroup <> "IDV" Then

					If Not IsNothing(oLayout.XScale) Then
						oXScaleElement = oXMLDoc.CreateElement("XScale")

						oXScale = oLayout.XScale

						' A bound of -1 means the bound is not set, so the attribute is left out.
						' A reader missing LowerBound should therefore treat it as -1.
						If oXScale.LowerBound <> -1 Then
							oXScaleElement.SetAttribute("LowerBound", oXScale.LowerBound.ToString())
						End If

						If oXScale.UpperBound <> -1 Then
							oXScaleElement.SetAttribute("UpperBound", oXScale.UpperBound.ToString())
						End If

						' X-scale string settings follow the same rule with empty string as the
						' unset marker.
						If oXScale.ScalingMode <> String.Empty Then
							oXScaleElement.SetAttribute("ScalingMode", oXScale.ScalingMode)
						End If

						If oXScale.TickIncrement <> String.Empty Then
							oXScaleElement.SetAttribute("TickIncrement", oXScale.TickIncrement)
						End If

						oChartElement.AppendChild(oXScaleElement)

						' Clearing these locals does not affect the chart's own scale objects.
						oXScale = Nothing
					End If

					If Not IsNothing(oLayout.YScale) Then
						oYScaleElement = oXMLDoc.CreateElement("YScale")

						oYScale = oLayout.YScale

						If oYScale.LowerBound <> -1 Then
							oYScaleElement.SetAttribute("LowerBound", oYScale.LowerBound.ToString())
						End If

						If oYScale.UpperBound <> -1 Then
							oYScaleElement.SetAttribute("UpperBound", oYScale.UpperBound.ToString())
						End If

						' Every numeric Y-scale setting uses -1 as its unset marker and is omitted
						' when it has that value.
						If oYScale.TickDensity <> -1 Then
							oYScaleElement.SetAttribute("TickDensity", oYScale.TickDensity.ToString())
						End If

						If oYScale.LogScale <> -1 Then
							oYScaleElement.SetAttribute("LogScale", oYScale.LogScale.ToString())
						End If

						If oYScale.ZeroAffinity <> -1 Then
							oYScaleElement.SetAttribute("ZeroAffinity", oYScale.ZeroAffinity.ToString())
						End If

						oChartElement.AppendChild(oYScaleElement)

						oYScale = Nothing
					End If

				End If

				oLayout = Nothing

				oChartElement.SetAttribute("Color", myChart.Color)

				oChartElement.SetAttribute("ChartEdgeColor", myChart.ChartEdgeColor)
				oChartElement.SetAttribute("ColorSequence", myChart.ColorSequence)
				oChartElement.SetAttribute("UseCrosstab", myChart.UseCrosstab)
				oChartElement.SetAttribute("UsePercentage", myChart.UsePercentage)
				oChartElement.SetAttribute("UseLegend", myChart.UseLegend)
				oChartElement.SetAttribute("LegendPosition", myChart.LegendPosition)
				oChartElement.SetAttribute("LegendLabel", myChart.LegendLabel)
				oChartElement.SetAttribute("UseTrendLine", myChart.UseTrendLine)
				oChartElement.SetAttribute("TrendLineColor", myChart.TrendLineColor)
				oChartElement.SetAttribute("ChartOrientation", myChart.BarDirection)

				' Data, label and crosstab column attributes plus the function settings are
				' written only when a data column is set. LabelColumn is then read without a
				' check, so it must also be set.
				If Not IsNothing(myChart.DataColumn) Then

					oChartElement.SetAttribute("DataColumnID", myChart.DataColumn.ColumnID.ToString)
					oChartElement.SetAttribute("DataObjectKey", myChart.DataColumn.ParentObject.ObjectKey)
					' Only the ID of the symbol size column is written, without an object key.
					If Not IsNothing(myChart.ChartSymbolSizeColumn) Then
						oChartElement.SetAttribute("ChartSymbolSizeColumnID", myChart.ChartSymbolSizeColumn.ColumnID.ToString)
					End If

					oChartElement.SetAttribute("DataColumnHeader", myChart.DataColumnHeader)

					oChartElement.SetAttribute("LabelColumnID", myChart.LabelColumn.ColumnID.ToString)
					oChartElement.SetAttribute("LabelObjectKey", myChart.LabelColumn.ParentObject.ObjectKey)
					oChartElement.SetAttribute("LabelColumnHeader", myChart.LabelColumnHeader)
					oChartElement.SetAttribute("LabelColumnLinked", myChart.Linked.ToString)
					oChartElement.SetAttribute("LabelColumnLinkColumnID", myChart.LinkColumnID.ToString)
					oChartElement.SetAttribute("LabelColTimePeriod", myChart.LabelColTimePeriod)
					oChartElement.SetAttribute("LabelColumnAngle", myChart.LabelColumnAngle.ToString)

					' The chart's crosstab column is optional; when it is absent, its four
					' attributes are omitted.
					If Not IsNothing(myChart.CrosstabColumn) Then
						oChartElement.SetAttribute("CrosstabColumnID", myChart.CrosstabColumn.ColumnID.ToString)
						oChartElement.SetAttribute("CrosstabObjectKey", myChart.CrosstabColumn.ParentObject.ObjectKey)
						oChartElement.SetAttribute("CrosstabColumnHeader", myChart.CrosstabColumnHeader)
						oChartElement.SetAttribute("CrosstabColTimePeriod", myChart.CrosstabColTimePeriod)
					End If

					oChartElement.SetAttribute("AggregateFunction", myChart.AggregateFunction)
					oChartElement.SetAttribute("ValueFunction", myChart.ValueFunction)
					oChartElement.SetAttribute("IDVType", myChart.IDVType)
					oChartElement.SetAttribute("ExtraBarOptions", myChart.ExtraBarOptions)

				End If

				' Extra-layer options are always written, whether or not a data column exists.
				oChartElement.SetAttribute("ShowExtraLayer", myChart.ShowExtraLayer)
				oChartElement.SetAttribute("ShowSecondaryAxis", myChart.ShowSecondaryAxis)
				oChartElement.SetAttribute("ExtraLayerChartType", myChart.ExtraLayerChartType)
				oChartElement.SetAttribute("ExtraLayerColor", myChart.ExtraLayerColor)
				oChartElement.SetAttribute("ExtraLayerAggregateFunction", myChart.ExtraLayerAggregateFunction)

				' The extra layer's data column is written only when one is set, identified by ID
				' and object key.
				If Not IsNothing(myChart.ExtraLayerDataColumn) Then
					oChartElement.SetAttribute("ExtraLayerDataColumnID", myChart.ExtraLayerDataColumn.ColumnID.ToString)
					oChartElement.SetAttribute("ExtraLayerDataObjectKey", myChart.ExtraLayerDataColumn.ParentObject.ObjectKey)
				End If

				oChartElement.SetAttribute("UseRelevance", myChart.UseRelevance)
				oChartElement.SetAttribute("RelevanceType", myChart.RelevanceType)
				oChartElement.SetAttribute("RelevanceValue", myChart.RelevanceValue)
				oChartElement.SetAttribute("ShowChartValues", myChart.ShowChartValues)
				oChartElement.SetAttribute("AllowResizing", myChart.AllowResizing)

				oContentRoot.AppendChild(oChartElement)

			' Export content writes one flat element of flags plus the mail export type, with no
			' data element.
			Case ahUtility.ContentType.CT_Exports

				oExports = oXMLDoc.CreateElement("Exports")
				oExports.SetAttribute("LinkSearchable", myIsSearchable.ToString)
				oExports.SetAttribute("LinkPrintable", myIsPrintable.ToString)
				oExports.SetAttribute("LinkExcel", myAllowExcelExport.ToString)
				oExports.SetAttribute("LinkWord", myAllowWordExport.ToString)
				oExports.SetAttribute("LinkPPT", myAllowPPTExport.ToString)
				oExports.SetAttribute("LinkPdf", myAllowPDFExport.ToString)
				oExports.SetAttribute("LinkCSV", myAllowCSVExport.ToString)
				oExports.SetAttribute("LinkXML", myAllowXMLExport.ToString)
				oExports.SetAttribute("LinkArchive", myAllowArchival.ToString)
				oExports.SetAttribute("SendMail", mySendMail.ToString)
				oExports.SetAttribute("SendMailExportType", mySendMailExportType)
				oContentRoot.AppendChild(oExports)

		End Select

		' The returned element still belongs to oXMLDoc, which is not referenced anywhere else
		' once this method returns.
		Return oContentRoot

	End Function


#End Region

#End Region

#End Region

End Class
