' Builds the data-layer parts of a generated report definition: the SQL text for one data source,
' the XML that declares its SQL or stored-procedure parameters, a row-limit filter, and the
' drill-down and expand/collapse elements of the report template. GetInfoSQLDataLayer feeds an
' ahSQLBuilder with select, join, sort and criteria columns, then hands back the builder's
' parameter collections by reference; SetDataLayerParameters turns those collections into XML.
' ShouldColumnBeAddedToQuery and ShouldColumnBeAddedToDataTable decide column membership from the
' report type and the group layers held in Metadata. The builder's record limit and
' AddRowLimitRelavanceFilter apply the same preview-limit rule. SetMoreInfoRow and
' GetExpandCollapseAllOption rename template elements in xmlRpt by appending the active content
' index to their IDs, with the sub-report level added in SetMoreInfoRow.
Imports System.Xml
Imports System.Globalization
Imports System.Web.HttpContext

Imports ahUtility.AppXmlReader

Partial Public Class NewReportBuilder


#Region "  Build of Document - Data Layer "


	''' <summary>
	''' Returns the SQL for dsObj and sets alSQLParameters to the builder's parameter collections.
	''' If ocAggregate is Nothing on entry, it is set to the first column added to the select list,
	''' taken from either the chosen columns or the join columns.
	''' </summary>
	Private Function GetInfoSQLDataLayer(ByRef dsObj As AHDataSourceObject, ByRef ocAggregate As AHDataSourceColumn, ByRef alSQLParameters As ArrayList, Optional ByVal ReportType As ReportType = ReportType.SINGLE_REPORT, Optional ByVal Layer As Integer = 0, Optional ByVal bMultiLayerCrosstab As Boolean = False) As String

		Dim db As DatabaseConnection = dsObj.Database
		Dim builder As New ahSQLBuilder(db.DatabaseType, db.AdHocDBType, db.UseANSI, db.dbConnectionType)
		builder.RecordLimit = Metadata.TopNSelect

		Dim lPreviewLimit As Integer = GetPreviewRowLimit(db)
		' The preview limit replaces TopNSelect only when previewing, when the preview limit is
		' non-zero, and when it is either smaller or TopNSelect is 0. For example, TopN 500 and
		' preview 100 gives 100; TopN 0 and preview 100 gives 100; TopN 50 and preview 100 keeps
		' 50.
		If myIsPreview And lPreviewLimit <> 0 And (lPreviewLimit < Metadata.TopNSelect Or Metadata.TopNSelect = 0) Then
			builder.RecordLimit = lPreviewLimit
		End If
		builder.Distinct = Metadata.IsDistinct

		' we want all columns of the table in the tablecollection, only the ones not adhoc hidden will be put in the contents collection
		Dim lcAvailColumns As ArrayList = dsObj.AvailableColumns(True, False, ahUtility.DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL, False, True)
		Dim oAvailColumn As AHDataSourceColumn
		Dim lcChosenKeys As New ArrayList

		' Each chosen column's key is recorded in lcChosenKeys, so the join pass below does not
		' select the same column twice.
		For Each oAvailColumn In lcAvailColumns

			Dim sDefinition As String = oAvailColumn.QualifiedName
			Dim eType As System.Data.OleDb.OleDbType = oAvailColumn.DataType
			Dim sUniqueAlias As String = oAvailColumn.UniqueColumnAlias

			' Passes True as the IsSP flag. For single reports and charts,
			' Metadata.IncludeColumnInSelectStatement receives this flag; the ORDER BY pass below
			' passes False.
			If ShouldColumnBeAddedToQuery(oAvailColumn, ReportType, Layer, True) Then
				lcChosenKeys.Add(oAvailColumn.ColumnKey)

				' Set the aggregate column for use later (if necessary)
				If IsNothing(ocAggregate) Then
					ocAggregate = oAvailColumn
				End If

				' Calculated and statistical columns produce no SQL here. Extended columns are
				' selected by their resolved definition, and user-defined columns are added as
				' calculated expressions. All other columns use their qualified name.
				Select Case oAvailColumn.ColumnType

					Case AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED, AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL
						' There will be no associated column to put on the data layer

					Case AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED
						sDefinition = oAvailColumn.ResolvedColumnDefinition
						builder.AddSelectColumn(sDefinition, eType, sUniqueAlias)

					Case AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED
						builder.AddSelectCalculatedColumn(oAvailColumn.ResolvedColumnDefinition, eType, sUniqueAlias, "")

					Case Else
						builder.AddSelectColumn(sDefinition, eType, sUniqueAlias)

				End Select

			End If

		Next

		' Process used in join
		For Each oAvailColumn In dsObj.Columns
			' Scans dsObj.Columns, not the available-column list, so columns flagged UsedInJoin
			' are selected even when they were not chosen. Columns already added through
			' lcChosenKeys are skipped.
			If oAvailColumn.UsedInJoin AndAlso Not lcChosenKeys.Contains(oAvailColumn.ColumnKey) Then

				Dim sDefinition As String = oAvailColumn.QualifiedName
				Dim eType As System.Data.OleDb.OleDbType = oAvailColumn.DataType
				Dim sUniqueAlias As String = oAvailColumn.UniqueColumnAlias

				' We can set an aggregate column here
				If IsNothing(ocAggregate) Then
					ocAggregate = oAvailColumn
				End If

				Select Case oAvailColumn.ColumnType

					Case AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED, AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL
						' There will be no associated column to put on the data layer

					Case AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED
						sDefinition = oAvailColumn.ResolvedColumnDefinition
						builder.AddSelectColumn(sDefinition, eType, sUniqueAlias)

					Case AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED
						builder.AddSelectCalculatedColumn(oAvailColumn.ResolvedColumnDefinition, eType, sUniqueAlias, "")

					Case Else
						builder.AddSelectColumn(sDefinition, eType, sUniqueAlias)

				End Select

			End If
		Next

		' Order by columns
		Dim ocOrderBy As OrderColumn
		Dim alOrderByColumns As ArrayList = Metadata.GetOrderByColumns
		For Each ocOrderBy In alOrderByColumns
			' Only sort columns whose parent object is this data source are considered.
			If ocOrderBy.DataColumn.ParentObject.ObjectKey = dsObj.ObjectKey Then
				If ShouldColumnBeAddedToQuery(ocOrderBy.DataColumn, ReportType, Layer, False) Then
					Dim sColDef As String = ocOrderBy.DataColumn.QualifiedName
					Dim eType As System.Data.OleDb.OleDbType = ocOrderBy.DataColumn.DataType
					Dim sColAlias As String = ocOrderBy.DataColumn.UniqueColumnAlias
					Dim sDirection As String = ocOrderBy.Direction
					' Any direction other than exactly "Descending" becomes ASC, including an
					' empty string.
					sDirection = IIf(sDirection = "Descending", "DESC", "ASC")

					' The last AddSortColumn argument is False for calculated and user-defined
					' columns and True for every other column type.
					If ocOrderBy.DataColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED OrElse ocOrderBy.DataColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
						builder.AddSortColumn(sColDef, eType, sColAlias, sDirection, False)
					Else
						builder.AddSortColumn(sColDef, eType, sColAlias, sDirection, True)
					End If

				ElseIf (ReportType = ReportType.GROUPED_REPORT Or ReportType = ReportType.GROUPED_SUB_REPORT) Then
					Dim alAggregate As ArrayList = Metadata.GetXAggregatedColumns(Layer)
					Dim agCol As AggregateColumn
					For Each agCol In alAggregate
						If agCol.DataColumn Is ocOrderBy.DataColumn Then
							Dim sColDef As String = ocOrderBy.DataColumn.QualifiedName 'can't use the alias in the order by clause for a GROUP BY query
							Dim eType As System.Data.OleDb.OleDbType = ocOrderBy.DataColumn.DataType
							Dim sColAlias As String = agCol.ColumnAlias
							Dim sDirection As String = ocOrderBy.Direction
							sDirection = IIf(sDirection = "Descending", "DESC", "ASC")

							If ocOrderBy.DataColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED OrElse ocOrderBy.DataColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
								builder.AddSortColumn(sColDef, eType, sColAlias, sDirection, False)
							Else
								builder.AddSortColumn(sColDef, eType, sColAlias, sDirection, True)
							End If
							Exit For
						End If
					Next
				End If
			End If
		Next

		'Add dummy ahFiller column only when no column is selected
		If Not builder.HasColumns Then
			' Guarantees the SELECT has at least one item, for example when every chosen column is
			' calculated or statistical.
			builder.AddSelectLiteral("'Filler'", "", "ahFiller")
		End If


		' Process the Info From clause of the SQL Statement
		Dim dsFromDataSources As New ArrayList
		Metadata.GetInfoFromClause(dsObj, builder, True, dsFromDataSources)

		' Now process criteria defined for this data source

		' loop through the parameter collection
		Dim flParameters As ngParameterCollection = Metadata.Parameters
		Dim Parameter As ngParameter
		For Each Parameter In flParameters

			' where the parameter type is fixed and and the associated column belongs to this datasource
			If Parameter.ParamType = ngParameter.ParameterType.Fixed AndAlso Parameter.Column.ParentObject.ObjectKey = dsObj.ObjectKey Then

				' extract the details of the criterion
				Dim sBitCmd As String = Parameter.BitCmd
				Dim sOperator As String = Parameter.Operator.InvariantName
				' For the "sl" control type, the cascading-list operators are compared
				' case-insensitively and mapped to the plain equality operators.
				If Parameter.ControlType = "sl" Then
					If sOperator.ToLower(CultureInfo.InvariantCulture) = "in cascading list" Then
						sOperator = "Equal to"
					ElseIf sOperator.ToLower(CultureInfo.InvariantCulture) = "not in cascading list" Then
						sOperator = "Not equal to"
					End If
				End If

				Dim alValues As ArrayList = Parameter.Values
				Dim bAsk As Boolean = Parameter.Ask
				Dim iLevel As Integer = Parameter.Level
				' Calculated and user-defined columns become SQLCalculatedColumn objects over
				' their resolved definition. Extended columns become SQLColumn objects over the
				' resolved definition, and other columns use the qualified name.
				If Parameter.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Or Parameter.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then

					Dim oSQLColumn As New SQLCalculatedColumn(Parameter.Column.ResolvedColumnDefinition, Parameter.Column.DataType)
					oSQLColumn.FriendlyName = Parameter.RuntimeParameterName
					' For Informix with the "db" control type, the argument that otherwise
					' receives Parameter.IgnoreTime is forced to True.
					If Parameter.Column.ParentObject.Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_INFORMIX And Parameter.ControlType = "db" Then
						builder.AddCriterion(oSQLColumn, sBitCmd, sOperator, alValues, _
						  bAsk, True, True, iLevel, Parameter.OfferAllOption)
					Else
						builder.AddCriterion(oSQLColumn, sBitCmd, sOperator, alValues, _
						  bAsk, True, Parameter.IgnoreTime, iLevel, Parameter.OfferAllOption)
					End If
				Else
					Dim oSQLColumn As SQLColumn
					If Parameter.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
						oSQLColumn = New SQLColumn(Parameter.Column.ResolvedColumnDefinition, Parameter.Column.DataType)
					Else
						oSQLColumn = New SQLColumn(Parameter.Column.QualifiedName, Parameter.Column.DataType)
					End If
					oSQLColumn.FriendlyName = Parameter.RuntimeParameterName
					If Parameter.Column.ParentObject.Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_INFORMIX And Parameter.ControlType = "db" Then
						builder.AddCriterion(oSQLColumn, sBitCmd, sOperator, alValues, _
						  bAsk, True, True, iLevel, Parameter.OfferAllOption)
					Else
						builder.AddCriterion(oSQLColumn, sBitCmd, sOperator, alValues, _
						  bAsk, True, Parameter.IgnoreTime, iLevel, Parameter.OfferAllOption)
					End If
				End If

			End If
		Next

		' add the criteria for admin parameters
		InitiateMySettings()
		Dim bAddNullInAdminParam As Boolean = mySettings.IncludeNullsInFixedParameters
		Dim bIncludeNullsInAdminParams As Boolean = False
		Dim apCol As ngParameterCollection = dsObj.AdminParameters
		If bAddNullInAdminParam Then
			bIncludeNullsInAdminParams = dsObj.IncludeNullsInAdminParams
		Else
			bIncludeNullsInAdminParams = False
		End If
		' Admin criteria are never prompted (bAsk False) and carry dsObj.ObjectKey. Only
		' CT_USERDEFINED columns take the calculated-column branch, so CT_CALCULATED columns fall
		' to the SQLColumn branch with their qualified name.
		For Each apParam As ngParameter In apCol

			If apParam.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then

				Dim oSQLColumn As New SQLCalculatedColumn(apParam.Column.ResolvedColumnDefinition, apParam.Column.DataType)
				Dim sBitCmd As String = apParam.BitCmd
				Dim sOperator As String = apParam.Operator.InvariantName
				Dim alValues As ArrayList = apParam.Values
				Dim iLevel As Integer = apParam.Level
				Dim bAsk As Boolean = False
				builder.AddAdminCriterion(oSQLColumn, sBitCmd, sOperator, alValues, bAsk, False, apParam.IgnoreTime, iLevel, dsObj.ObjectKey, bIncludeNullsInAdminParams)

			Else
				Dim oSQLColumn As SQLColumn
				If apParam.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
					oSQLColumn = New SQLColumn(apParam.Column.ResolvedColumnDefinition, apParam.Column.DataType)
				Else
					oSQLColumn = New SQLColumn(apParam.Column.QualifiedName, apParam.Column.DataType)
				End If
				Dim sBitCmd As String = apParam.BitCmd
				Dim sOperator As String = apParam.Operator.InvariantName
				Dim alValues As ArrayList = apParam.Values
				Dim iLevel As Integer = apParam.Level
				Dim bAsk As Boolean = False
				builder.AddAdminCriterion(oSQLColumn, sBitCmd, sOperator, alValues, bAsk, False, apParam.IgnoreTime, iLevel, dsObj.ObjectKey, bIncludeNullsInAdminParams)

			End If

		Next

		Dim sQuery As String = builder.Output(Nothing, False)
		' The parameter collections are read after Output has produced the query text.
		alSQLParameters = builder.GetSQLParameters

		'Add the Request Filter to the query, if it is used
		If mySettings.UseRequestFilter Then
			' iFromPos actually holds the position of " WHERE ". The insert point defaults to the
			' end of the query. Later checks override earlier ones, so " GROUP BY " takes priority
			' over " ORDER BY ", which takes priority over "; SET ROWCOUNT 0;".
			Dim iFromPos As Integer = sQuery.IndexOf(" WHERE ")
			Dim iOrderByPos As Integer = sQuery.IndexOf("; SET ROWCOUNT 0;")
			Dim iNormalOrderByPos As Integer = sQuery.IndexOf(" ORDER BY ")
			Dim iGroupByPos As Integer = sQuery.IndexOf(" GROUP BY ")
			Dim iInsertPos As Integer = sQuery.Length
			If iOrderByPos <> -1 Then iInsertPos = iOrderByPos
			If iNormalOrderByPos <> -1 Then iInsertPos = iNormalOrderByPos
			If iGroupByPos <> -1 Then iInsertPos = iGroupByPos

			' With no WHERE clause, a new "WHERE 1=1" clause is inserted together with the session
			' filter token.
			If iFromPos = -1 Then
				sQuery = sQuery.Insert(iInsertPos, " WHERE 1=1 @Session.ahQueryFilter~ ")
			Else
				' The value 7 is the length of " WHERE ", so the opening parenthesis lands just
				' after the keyword. The closing part is inserted first, at the later position, so
				' iFromPos stays valid. For example, "... WHERE x=1 ORDER BY a" becomes "... WHERE
				' (x=1) @Session.ahQueryFilter~  ORDER BY a".
				iFromPos += 7
				sQuery = sQuery.Insert(iInsertPos, ") @Session.ahQueryFilter~ ")
				sQuery = sQuery.Insert(iFromPos, " (")
			End If
		End If

		Return sQuery

	End Function

	''' <summary>
	''' alSQLParameters holds ngParameterCollection objects, and every parameter in them becomes one
	''' child element. bSP selects the stored-procedure element names and adds a direction
	''' attribute. The type attribute is "dt-" followed by the integer value of ParamDataType.
	''' </summary>
	Protected Shared Sub SetDataLayerParameters(ByRef eleDataLayer As XmlElement, ByRef alSQLParameters As ArrayList, ByVal bSP As Boolean, ByVal bUseParamValues As Boolean, ByRef eleDLFirstChild As XmlNode)

		Dim eleParameters As XmlElement
		If bSP Then
			eleParameters = eleDataLayer.OwnerDocument.CreateElement("SPParameters")
		Else
			eleParameters = eleDataLayer.OwnerDocument.CreateElement("SqlParameters")
		End If

		For Each flpParameters As ngParameterCollection In alSQLParameters
			For Each param As ngParameter In flpParameters

				Dim eleParameter As XmlElement
				If bSP Then
					eleParameter = eleDataLayer.OwnerDocument.CreateElement("SPParameter")
					If param.ParamDirection = ngParameter.ParameterDirection.Output Then
						eleParameter.SetAttribute("SPParamDirection", "Output")
					Else
						eleParameter.SetAttribute("SPParamDirection", "Input")
					End If
					eleParameter.SetAttribute("SPParamType", "dt-" & CInt(param.ParamDataType).ToString)
				Else
					eleParameter = eleDataLayer.OwnerDocument.CreateElement("SqlParameter")
					eleParameter.SetAttribute("SqlParamType", "dt-" & CInt(param.ParamDataType).ToString)
				End If
				eleParameter.SetAttribute("ID", param.ParamName)
				' Required parameters, or any parameter when bUseParamValues is set, get a literal
				' value. If the first value is a session parameter, the value becomes a session
				' token instead, e.g. Value "UserID" gives "@Session.UserID~". All other
				' parameters read their value at run time from the request, under
				' RuntimeParameterName.
				If param.ParamType = ngParameter.ParameterType.Required Or bUseParamValues Then
					If param.Values.Count > 0 Then
						Select Case DirectCast(param.Values.Item(0), ngParamValue).ValueType
							Case E_ValueType.EVT_SessionParameter
								eleParameter.SetAttribute("Value", "@Session." & param.Value & "~")
							Case Else
								eleParameter.SetAttribute("Value", param.Value)
						End Select
					Else
						eleParameter.SetAttribute("Value", param.Value)
					End If
				Else
					eleParameter.SetAttribute("Value", "@Request." & param.RuntimeParameterName & "~")
				End If
				eleParameters.AppendChild(eleParameter)
			Next
		Next

		' The container is attached only when it has children. It goes before eleDLFirstChild when
		' one is given, otherwise at the end of the data layer.
		If eleParameters.ChildNodes.Count > 0 Then
			If Not IsNothing(eleDLFirstChild) Then
				eleDataLayer.InsertBefore(eleParameters, eleDLFirstChild)
			Else
				eleDataLayer.AppendChild(eleParameters)
			End If
		End If

	End Sub

	''' <summary>
	''' Applies the same preview-limit rule as GetInfoSQLDataLayer. A limit of 0 or less adds
	''' nothing. Otherwise it adds a sequence column ahSeqCol and a NumberOfRows relevance filter on
	''' that column. Both are inserted before eleFirstChild, with the sequence column first.
	''' </summary>
	Protected Sub AddRowLimitRelavanceFilter(ByRef dbConn As DatabaseConnection, ByRef eleDataLayer As XmlElement, ByRef eleFirstChild As XmlElement)
		Dim lRowLimit As Integer = Metadata.TopNSelect

		Dim lPreviewLimit As Integer = GetPreviewRowLimit(dbConn)
		If myIsPreview And lPreviewLimit <> 0 And (lPreviewLimit < Metadata.TopNSelect Or Metadata.TopNSelect = 0) Then
			lRowLimit = lPreviewLimit
		End If

		If lRowLimit > 0 Then
			Dim eleSequenceColumn As XmlElement = eleDataLayer.OwnerDocument.CreateElement("SequenceColumn")
			eleSequenceColumn.SetAttribute("ID", "ahSeqCol")
			If Not IsNothing(eleFirstChild) Then
				eleDataLayer.InsertBefore(eleSequenceColumn, eleFirstChild)
			Else
				eleDataLayer.AppendChild(eleSequenceColumn)
			End If

			Dim eleRelevanceFilter As XmlElement = eleDataLayer.OwnerDocument.CreateElement("RelevanceFilter")
			eleRelevanceFilter.SetAttribute("RelevanceType", "NumberOfRows")
			eleRelevanceFilter.SetAttribute("RelevanceValue", lRowLimit.ToString)
			eleRelevanceFilter.SetAttribute("DataColumn", "ahSeqCol")
			If Not IsNothing(eleFirstChild) Then
				eleDataLayer.InsertBefore(eleRelevanceFilter, eleFirstChild)
			Else
				eleDataLayer.AppendChild(eleRelevanceFilter)
			End If
		End If

	End Sub

	''' <summary>
	''' Report types not listed in the Select Case return False. Column matching uses reference
	''' identity (Is), not keys or names.
	''' </summary>
	Private Function ShouldColumnBeAddedToQuery(ByVal Column As AHDataSourceColumn, ByVal ReportType As ReportType, ByVal Layer As Integer, ByVal IsSP As Boolean) As Boolean
		Dim bShouldAdd As Boolean = False

		Select Case ReportType
			Case ReportType.SINGLE_REPORT, ReportType.CHART ' Catches for single reports and charts
				bShouldAdd = Metadata.IncludeColumnInSelectStatement(Column, IsSP)
			Case ReportType.GROUPED_REPORT, ReportType.GROUPED_SUB_REPORT ' Catches for Grouped Reports
				' A grouped report includes only the group-by columns of the given Layer. GoTo
				' FoundColumn just leaves the search once a match is found.
				Dim alGroups As ArrayList = Metadata.GetXGroupByColumns(Layer)
				For Each ocCol As AHDataSourceColumn In alGroups
					If ocCol Is Column Then
						bShouldAdd = True
						GoTo FoundColumn
					End If
				Next
			' For sub-reports, a column is included by default. Each group layer in which it is a
			' group-by column resets the result: it becomes False unless an aggregate on the same
			' column at that layer has IncludeDetail set. The last matching layer wins, so True at
			' layer 1 and an unaggregated group at layer 2 gives False.
			Case ReportType.SUB_REPORT ' Catches for Subreports 
				bShouldAdd = True
				Dim bFoundAsGroup As Boolean = False
				Dim bFoundAsAggregate As Boolean = False
				Dim iCount As Integer
				Dim iMaxGroupLayer As Integer = Metadata.GetGroupLayerCount

				For iCount = 1 To iMaxGroupLayer
					Dim alGroups As ArrayList = Metadata.GetXGroupByColumns(iCount)
					For Each ocCol As AHDataSourceColumn In alGroups
						If ocCol Is Column Then
							bFoundAsGroup = True
							bShouldAdd = False
							Dim alAggregates As ArrayList = Metadata.GetXAggregatedColumns(iCount)
							For Each ocAggregate As AggregateColumn In alAggregates
								If ocAggregate.DataColumn Is Column Then
									bFoundAsAggregate = True
									bShouldAdd = ocAggregate.IncludeDetail
									If bShouldAdd Then
										GoTo NextGroupLayer
									End If
								End If
							Next
							' Both jumps continue with the next group layer; NextGroupLayer sits
							' just before the outer Next.
							GoTo NextGroupLayer
						End If
					Next
NextGroupLayer:
				Next
				' If the column was never a group-by column, aggregates are scanned across all
				' layers. Each match sets the result to its IncludeDetail value, and the scan
				' stops at the first True. With no match the result stays True; for example, False
				' at layer 1 and True at layer 2 gives True.
				If Not bFoundAsGroup Then
					For iCount = 1 To iMaxGroupLayer
						Dim alAggregates As ArrayList = Metadata.GetXAggregatedColumns(iCount)
						For Each ocCol As AggregateColumn In alAggregates
							If ocCol.DataColumn Is Column Then
								bFoundAsAggregate = True
								bShouldAdd = ocCol.IncludeDetail
								If bShouldAdd Then
									GoTo CheckAggregates
								End If
							End If
						Next
CheckAggregates:
						' Exit For leaves the layer loop once an aggregate with IncludeDetail has
						' been found.
						If bFoundAsAggregate And bShouldAdd Then
							Exit For
						End If
					Next
				End If
		End Select

FoundColumn:
		Return bShouldAdd
	End Function

	''' <summary>
	''' Single reports and charts always add the column, grouped reports never do, and other
	''' unlisted types return False. The sub-report branch applies the same group and aggregate
	''' rules as ShouldColumnBeAddedToQuery, matching on tcColumn.Column.
	''' </summary>
	Private Function ShouldColumnBeAddedToDataTable(ByVal tcColumn As TableColumn, ByVal ReportType As ReportType, ByVal Layer As Integer) As Boolean
		Dim bShouldAdd As Boolean = False

		Select Case ReportType
			Case ReportType.SINGLE_REPORT, ReportType.CHART ' Catches for single reports and charts
				bShouldAdd = True
			Case ReportType.GROUPED_REPORT, ReportType.GROUPED_SUB_REPORT ' Catches for Grouped Reports
				bShouldAdd = False
			Case ReportType.SUB_REPORT ' Catches for Subreports 

				bShouldAdd = True
				Dim bFoundAsGroup As Boolean = False
				Dim bFoundAsAggregate As Boolean = False
				Dim iCount As Integer
				Dim iMaxGroupLayer As Integer = Metadata.GetGroupLayerCount

				For iCount = 1 To iMaxGroupLayer
					Dim alGroups As ArrayList = Metadata.GetXGroupByColumns(iCount)
					For Each ocCol As AHDataSourceColumn In alGroups
						If ocCol Is tcColumn.Column Then
							bFoundAsGroup = True
							bShouldAdd = False
							Dim alAggregates As ArrayList = Metadata.GetXAggregatedColumns(iCount)
							For Each ocAggregate As AggregateColumn In alAggregates
								If ocAggregate.DataColumn Is tcColumn.Column Then
									bFoundAsAggregate = True
									bShouldAdd = ocAggregate.IncludeDetail
									If bShouldAdd Then
										GoTo NextGroupLayer
									End If
								End If
							Next
							GoTo NextGroupLayer
						End If
					Next
NextGroupLayer:
				Next
				If Not bFoundAsGroup Then
					For iCount = 1 To iMaxGroupLayer
						Dim alAggregates As ArrayList = Metadata.GetXAggregatedColumns(iCount)
						For Each ocCol As AggregateColumn In alAggregates
							If ocCol.DataColumn Is tcColumn.Column Then
								bFoundAsAggregate = True
								bShouldAdd = ocCol.IncludeDetail
								If bShouldAdd Then
									GoTo CheckAggregates
								End If
							End If
						Next
CheckAggregates:
						If bFoundAsAggregate And bShouldAdd Then
							Exit For
						End If
					Next
				End If
		End Select

		Return bShouldAdd
	End Function

	''' <summary>
	''' Does nothing if the template has no mirGroup element. The suffix is the active content
	''' index, plus "_" and (level - 1) for levels above 1; for example, index 2 at level 3 gives
	''' "2_2". ShowModes uses the index without the level part.
	''' </summary>
	Private Sub SetMoreInfoRow(ByVal GroupStyle As String, ByVal alGroup As ArrayList, ByVal SubReportLevel As Integer, ByVal sReportID As String)
		Dim sDefaultSuffix As String = Metadata.ActiveContentIndex.ToString
		Dim eleMIRow As XmlElement = DirectCast(xmlRpt.SelectSingleNode("//*[@ID='mirGroup']"), XmlElement)
		If Not IsNothing(eleMIRow) Then ' We use this row also for the SpawnMode version. This may not be present. Fail silent.

			If SubReportLevel > 1 Then
				sDefaultSuffix &= "_" & (SubReportLevel - 1).ToString
			End If
			eleMIRow.SetAttribute("ID", "mirGroup" & sDefaultSuffix)
			eleMIRow.SetAttribute("ShowModes", "None,Embedded" & Metadata.ActiveContentIndex.ToString)

			Dim eleAction As XmlElement = DirectCast(xmlRpt.SelectSingleNode("//Action[@ElementID='mirGroup']"), XmlElement)
			If Not IsNothing(eleAction) Then
				eleAction.SetAttribute("ElementID", "mirGroup" & sDefaultSuffix)
			End If

			Dim eleIncludeFrame As XmlElement = DirectCast(xmlRpt.SelectSingleNode("//IncludeFrame[@ID='incGroup']"), XmlElement)
			If Not IsNothing(eleIncludeFrame) Then
				If GroupStyle = "Expanded" Then
					eleIncludeFrame.SetAttribute("SubReportMode", "Embedded")
				End If
				' The frame must be renamed before the LinkParams lookup below, because that XPath
				' searches for the new suffixed ID.
				eleIncludeFrame.SetAttribute("ID", "incGroup" & sDefaultSuffix)
				If (Metadata.TableWidth > 0) Then
					eleIncludeFrame.SetAttribute("Width", "98")
					eleIncludeFrame.SetAttribute("WidthScale", "%")
				End If
			End If

			Dim eleTarget As XmlElement = DirectCast(xmlRpt.SelectSingleNode("//Target[@ID='tgtGroup']"), XmlElement)
			If Not IsNothing(eleTarget) Then
				' The target report ID comes from GetMyChildsReportID for this report and level.
				eleTarget.SetAttribute("Report", GetMyChildsReportID(sReportID, SubReportLevel))
				eleTarget.SetAttribute("ID", "tgtGroup" & sDefaultSuffix)
			End If

			Dim eleSubRepLinkParams As XmlElement = DirectCast(xmlRpt.SelectSingleNode("//IncludeFrame[@ID='incGroup" & sDefaultSuffix & "']/LinkParams[@ahFeature='SubReportLinkParams']"), XmlElement)
			If Not IsNothing(eleSubRepLinkParams) Then

				Dim iGroupLevel As Integer
				Dim iCount As Integer
				iGroupLevel = 1
				' alGroup holds one list of group aliases per level, and this level's list is at
				' index SubReportLevel - 1. The first alias fills ahGroupByValue, and later
				' aliases fill ahGroupByValue2, 3 and so on from the current data row.
				Dim alGroups As ArrayList = DirectCast(alGroup.Item(SubReportLevel - 1), ArrayList)
				For Each sGroupAlias As String In alGroups

					If iGroupLevel > 1 Then
						eleSubRepLinkParams.SetAttribute("ahGroupByValue" & iGroupLevel.ToString, "@Data." & sGroupAlias & "~")
					Else
						eleSubRepLinkParams.SetAttribute("ahGroupByValue", "@Data." & sGroupAlias & "~")
					End If

					iGroupLevel += 1
				Next

				' Deeper levels pass on the values they received for earlier layers, walking from
				' layer SubReportLevel - 2 down to 0 and continuing the numbering. For example, at
				' level 2 with one alias "Region" here and one alias at layer 0, this gives
				' ahGroupByValue=@Data.Region~ and ahGroupByValue2=@Request.ahGroupByValue~.
				If SubReportLevel > 1 Then
					iCount = 1
					For iLayer As Integer = SubReportLevel - 2 To 0 Step -1
						alGroups = DirectCast(alGroup.Item(iLayer), ArrayList)
						For Each sGroupAlias As String In alGroups
							If iCount > 1 Then
								eleSubRepLinkParams.SetAttribute("ahGroupByValue" & iGroupLevel.ToString, "@Request.ahGroupByValue" & iCount.ToString & "~")
							Else
								eleSubRepLinkParams.SetAttribute("ahGroupByValue" & iGroupLevel.ToString, "@Request.ahGroupByValue~")
							End If
							iCount += 1
							iGroupLevel += 1
						Next
					Next
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Returns the expand/collapse division found in xmlDoc, or Nothing, in which case nothing is
	''' changed. The local data layer that receives the calculated column is looked up in xmlRpt.
	''' </summary>
	Private Function GetExpandCollapseAllOption(ByRef xmlDoc As XmlDocument) As XmlElement
		Dim sDefaultSuffix As String = Metadata.ActiveContentIndex.ToString
		Dim eleLocalDL As XmlElement = DirectCast(xmlRpt.DocumentElement.SelectSingleNode("//*/DataLayer[@ahFeature='ahLocalDataLayer']"), XmlElement)
		' build expand all and collapse options
		Dim eleExpCollDiv As XmlElement = DirectCast(xmlDoc.SelectSingleNode("//*/Division[@ahFeature='ahExpandCollapseAll']"), XmlElement)
		If Not IsNothing(eleExpCollDiv) Then
			eleExpCollDiv.SetAttribute("ID", "divExpandCollapseAll" & sDefaultSuffix)

			Dim eleCalcCol As XmlElement = xmlRpt.CreateElement("CalculatedColumn")
			eleCalcCol.SetAttribute("ID", "MIRShowModes" & sDefaultSuffix)

			' Removes ",EmbeddedN", then "EmbeddedN,", then "EmbeddedN" from ExportShowModes,
			' where N is the suffix. For example, "Interactive,Embedded1" with suffix 1 becomes
			' "Interactive". Removing the comma forms first leaves no stray separator.
			eleCalcCol.SetAttribute("Formula", "Replace(Replace(Replace(""@Data.ExportShowModes~"", "",Embedded" & sDefaultSuffix & """, """"), ""Embedded" & sDefaultSuffix & ","", """"), ""Embedded" & sDefaultSuffix & """, """")")
			eleLocalDL.AppendChild(eleCalcCol)

			Dim eleChildDiv As XmlElement = DirectCast(eleExpCollDiv.SelectSingleNode("//*/Division[@ID='divExpandAllButton']"), XmlElement)
			' With AutoExpandDrillDown, the expand button shows only when the request value is "0"
			' and the collapse button shows when it is not "0". Without it, expand shows unless
			' the value is "1" and collapse shows only when it is "1".
			If Metadata.AutoExpandDrillDown Then
				eleChildDiv.SetAttribute("Condition", """@Request.HideExpandAllButton" & sDefaultSuffix & "~"" = ""0""")
			Else
				eleChildDiv.SetAttribute("Condition", """@Request.HideExpandAllButton" & sDefaultSuffix & "~"" <> ""1""")
			End If

			eleChildDiv = DirectCast(eleExpCollDiv.SelectSingleNode("//*/Division[@ID='divCollapseAllButton']"), XmlElement)
			If Metadata.AutoExpandDrillDown Then
				eleChildDiv.SetAttribute("Condition", """@Request.HideExpandAllButton" & sDefaultSuffix & "~"" <> ""0""")
			Else
				eleChildDiv.SetAttribute("Condition", """@Request.HideExpandAllButton" & sDefaultSuffix & "~"" = ""1""")
			End If

			Dim eleChildTarget As XmlElement = DirectCast(xmlDoc.SelectSingleNode("//*/Target[@ahFeature='ExpandAllTarget']"), XmlElement)
			' Only the expand target adds Embedded plus the suffix to the show modes, while both
			' targets reuse the local MIRShowModes value.
			eleChildTarget.SetAttribute("ReportShowModes", "Interactive,Params,@Local.MIRShowModes" & sDefaultSuffix & "~,Embedded" & sDefaultSuffix)
			eleChildTarget = DirectCast(xmlDoc.SelectSingleNode("//*/Target[@ahFeature='CollapseAllTarget']"), XmlElement)
			eleChildTarget.SetAttribute("ReportShowModes", "Interactive,Params,@Local.MIRShowModes" & sDefaultSuffix & "~")

			eleChildDiv = DirectCast(xmlDoc.SelectSingleNode("//*/LinkParams[@ahFeature='ExpandAllLinkParams']"), XmlElement)
			' Expanding sends "1" and collapsing sends "0", so each click switches which of the
			' two buttons the conditions above display.
			eleChildDiv.SetAttribute("HideExpandAllButton" & sDefaultSuffix, "1")
			eleChildDiv = DirectCast(xmlDoc.SelectSingleNode("//*/LinkParams[@ahFeature='CollapseAllLinkParams']"), XmlElement)
			eleChildDiv.SetAttribute("HideExpandAllButton" & sDefaultSuffix, "0")
		End If

		Return eleExpCollDiv
	End Function

#End Region

End Class
