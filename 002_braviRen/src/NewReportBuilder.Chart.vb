' Builds the report markup for one chart and adds it to the report's data section. DefineChart
' loads an animated or static chart template into the shared xmlDoc field and passes it to
' DefineDataLayer. It then reads the chart metadata to set up the chart element and the data
' layer: label and data columns, formatted and time-period columns, type-specific settings for
' pie, scatter and XY charts, either crosstab or group aggregation, legend, scales, sorting,
' relevance, size and an optional link. The data layer is looked up only after DefineDataLayer has
' worked on the document. The finished chart is deep-copied into xmlRpt's DataSection division,
' after any title and before a line break.
Imports System.Xml
Imports rdServer
Imports Microsoft.VisualBasic

Partial Public Class NewReportBuilder

#Region " Chart "

    ''' <summary>
    ''' DBInfo is passed on by reference to DefineDataLayer. mySettings supplies the fallback color
    ''' sequence and is one of two places where ahUseActiveSQL is read; the other is the fresh
    ''' settings object read at the active-query step.
    ''' </summary>
    Private Sub DefineChart(ByRef DBInfo As ahMetadata, ByVal mySettings As ahSettings)

        Dim myChart As ngChart = Me.Metadata.GetChart
        ' The empty document created here is replaced by LoadDefinition in both branches, so xeC
        ' always points into the loaded template, and the rest of the method edits xmlDoc as the
        ' working copy.
        xmlDoc = New XmlDocument

        Dim xeC As XmlElement

        ' Only the static chart gets AltText. The animated template is looked up by its own
        ' element name, and every later lookup of the chart element must match the name chosen
        ' here.
        If myChart.IsAnimated Then

            xmlDoc = LoadDefinition("AnimatedChart")
            xeC = xmlDoc.SelectSingleNode("//AnimatedChart")

        Else

            xmlDoc = LoadDefinition("Chart")
            xeC = xmlDoc.SelectSingleNode("//Chart")
            xeC.SetAttribute("AltText", "Chart Image")

        End If

        '///////////////////////////////////////chart is not abstracted from an adhoc report

        Dim UseActiveStructuredQuery = False
        ' The active structured query is enabled only when the setting is exactly the string
        ' "True". Percentages, a label time period or any statistical column each force it off,
        ' whatever the setting says.
        If ahUtility.NewSettings().GetAdHocSetting("ahUseActiveSQL", "") = "True" Then UseActiveStructuredQuery = True
        If Metadata.GetChart.UsePercentage Or Not String.IsNullOrEmpty(Metadata.GetChart.LabelColTimePeriod) Or Metadata.StatisticalColumns.Count > 0 Then
            UseActiveStructuredQuery = False
        End If

        ' This call runs for a single report at index 0 with the chart's crosstab flag. The
        ' GroupFilter, CrosstabFilter and DataLayer lookups below depend on the document as it
        ' stands after this call.
        Me.DefineDataLayer(DBInfo, xmlDoc, ReportType.SINGLE_REPORT, 0, False, UseActiveStructuredQuery, myChart.UseCrosstab)


        Dim fltChartWidth As Single = myChart.ChartWidth
        Dim fltChartHeight As Single = myChart.ChartHeight
        Dim fltBorderLeft As Single = myChart.ChartBorderLeft
        Dim fltBorderTop As Single = myChart.ChartBorderTop
        Dim fltBorderRight As Single = myChart.ChartBorderRight
        Dim fltBorderBottom As Single = myChart.ChartBorderBottom
        Dim intPieRadius As Integer = myChart.PieRadius

        ' A bottom legend sits 40 units above the chart's bottom edge. For example, a height of
        ' 300.6 is rounded by CInt to 301, giving LegendTop 261, laid out horizontally. Any other
        ' position value puts the legend at 3,3 in a vertical layout. When UseLegend is off these
        ' values are never used.
        Dim legendTop As Integer = 0
        Dim legendLeft As Integer = 0
        Dim legendOrientation As String = ""
        If myChart.UseLegend Then
            If myChart.LegendPosition = "Bottom" Then
                legendTop = CInt(fltChartHeight) - 40
                legendLeft = 3
                legendOrientation = "Horizontal"
            Else
                legendTop = 3
                legendLeft = 3
                legendOrientation = "Vertical"
            End If
        End If

        InitiateMySettings()

        ' The chart's own color sequence takes priority, and a null or empty one falls back to the
        ' settings. The result is used as the pie Colors value and as the crosstab Color value.
        Dim sColorSequence As String = myChart.ColorSequence
        If String.IsNullOrEmpty(sColorSequence) Then
            sColorSequence = mySettings.ColorSequence
        End If

        ' This ID is overwritten near the end with "ahChart" plus the active content index, so
        ' only that later value reaches the report.
        xeC.SetAttribute("ID", "Chart" & myChart.ID.ToString)
        xeC.SetAttribute("ShowDataValues", myChart.ShowChartValues.ToString)
        ' Mobile reports always get an AutoSizer and never a Resizer, regardless of AllowResizing.
        If Metadata.IsMobileReport = True Then
            xeC.AppendChild(xmlDoc.CreateElement("AutoSizer"))
        Else
            If myChart.AllowResizing Then
                xeC.AppendChild(xmlDoc.CreateElement("Resizer"))
            End If
        End If
        xeC.SetAttribute("Color", myChart.Color)

        Dim myLabelCategory As ahUtility.DataCategory = ahUtility.GetDataCategory(myChart.LabelColumn.DataType)

        ' Any non-empty DataFormat appends a FormatData element. A value outside the four listed
        ' cases still appends one, but with no attributes.
        If myChart.DataFormat <> String.Empty Then
            Dim xeFormatData As XmlElement = xmlDoc.CreateElement("FormatData")
            Select Case myChart.DataFormat
                Case "General Number"
                    xeFormatData.SetAttribute("DecimalPoints", "0")
                Case "Currency"
                    xeFormatData.SetAttribute("ChartLabelFormat", "${value}")
                    xeFormatData.SetAttribute("DecimalPoints", "2")
                Case "2-digit place holder"
                    xeFormatData.SetAttribute("DecimalPoints", "2")
                Case "3-digit place holder"
                    xeFormatData.SetAttribute("DecimalPoints", "3")
            End Select
            xeC.AppendChild(xeFormatData)
        End If

        ' The "//" path searches the whole document for the data layer. The extra layer is looked
        ' up only as a direct child of the chart element and may be Nothing, which is why its
        ' removals below check first.
        Dim xeDataLayer As XmlElement = xmlDoc.SelectSingleNode("//DataLayer")
        Dim usesSecondaryAxis As Boolean = False
        Dim xeExtraXYLayer As XmlElement = xeC.SelectSingleNode("ExtraXYLayer")

        Dim labelColume As String = myChart.LabelColumn.UniqueColumnAlias
        Dim labelColumnAlias As String = labelColume
        Dim xeFormatedColumn As XmlElement = Nothing
        ' A formatted label column is considered only when the label alias is non-empty and
        ' LabelFormat is set to something other than "(none)" or "currency", compared
        ' case-insensitively. In every other case the raw label alias is used directly.
        If labelColume.Length > 0 AndAlso (Not String.IsNullOrEmpty(myChart.LabelFormat) AndAlso myChart.LabelFormat.ToLower(System.Globalization.CultureInfo.InvariantCulture) <> "(none)" AndAlso myChart.LabelFormat.ToLower(System.Globalization.CultureInfo.InvariantCulture) <> "currency") Then
            ' The condition is false only when the setting is "True" and the chart is a crosstab.
            ' In that combination the raw label alias is used even though a format is set.
            If mySettings.GetAdHocSetting("ahUseActiveSQL", "") <> "True" OrElse Not myChart.UseCrosstab Then   ' we need to create a formatted Column for the label if we are not using the Active SQL
                ' For example, an active content index of 2 gives "Chrt_LBL_FC_2". The time-period
                ' branch below builds the same alias string, so both refer to the same ID.
                labelColumnAlias = "Chrt_LBL_FC_" & Me.Metadata.ActiveContentIndex
                xeFormatedColumn = xmlDoc.CreateElement("FormattedColumn")
                xeFormatedColumn.SetAttribute("ID", labelColumnAlias)
                xeFormatedColumn.SetAttribute("Format", myChart.LabelFormat)
                xeFormatedColumn.SetAttribute("DataColumn", labelColume)

                ' When the layer is empty, AppendChild gives the same first position that
                ' InsertBefore gives otherwise.
                If xeDataLayer.ChildNodes.Count > 0 Then
                    'Bug Fix: Issue with items disappearing off page then added back on when washed.
                    'Resolved by moving the formated column before the group filter, if there is one.
                    xeDataLayer.InsertBefore(xeFormatedColumn, xeDataLayer.ChildNodes(0))

                Else
                    xeDataLayer.AppendChild(xeFormatedColumn)
                End If

                ' Formatted values are strings, so the label data type is forced to Text whatever
                ' the source column's type is.
                xeC.SetAttribute("ChartLabelColumnDataType", "Text")
                ' Scatter charts plot the label as their X data column, while all other chart
                ' types use it as the category label column.
                If myChart.ChartTypeGroup = "Scatter" Then
                    xeC.SetAttribute("ChartXDataColumn", labelColumnAlias)
                Else
                    xeC.SetAttribute("ChartLabelColumn", labelColumnAlias)
                End If
            Else
                ' The data type is set only for Bar, Spline, Line and Area. A label category other
                ' than DateTime, Numeric or Text, such as Time, leaves the attribute unset.
                If myChart.ChartTypeGroup = "Bar" Or myChart.ChartTypeGroup = "Spline" Or myChart.ChartTypeGroup = "Line" Or myChart.ChartTypeGroup = "Area" Then
                    'For bar and line charts we need to set the ChartLabelColumnDataType attribute
                    Select Case myLabelCategory
                        Case ahUtility.DataCategory.DateTime
                            xeC.SetAttribute("ChartLabelColumnDataType", "Date")
                        Case ahUtility.DataCategory.Numeric
                            xeC.SetAttribute("ChartLabelColumnDataType", "Number")
                        Case ahUtility.DataCategory.Text
                            xeC.SetAttribute("ChartLabelColumnDataType", "Text")
                    End Select
                End If
                If myChart.ChartTypeGroup = "Scatter" Then
                    xeC.SetAttribute("ChartXDataColumn", labelColume)
                Else
                    xeC.SetAttribute("ChartLabelColumn", labelColume)
                End If
            End If
        Else
            If myChart.ChartTypeGroup = "Bar" Or myChart.ChartTypeGroup = "Spline" Or myChart.ChartTypeGroup = "Line" Or myChart.ChartTypeGroup = "Area" Then '-- For bar and line charts we need to set the ChartLabelColumnDataType attribute
                Select Case myLabelCategory
                    Case ahUtility.DataCategory.DateTime
                        xeC.SetAttribute("ChartLabelColumnDataType", "Date")
                    Case ahUtility.DataCategory.Numeric
                        xeC.SetAttribute("ChartLabelColumnDataType", "Number")
                    Case ahUtility.DataCategory.Text
                        xeC.SetAttribute("ChartLabelColumnDataType", "Text")
                End Select
            End If
            If myChart.ChartTypeGroup = "Scatter" Then
                xeC.SetAttribute("ChartXDataColumn", labelColume)
            Else
                xeC.SetAttribute("ChartLabelColumn", labelColume)
            End If
        End If

        ' Pie and Scatter get their own setup. Every other ChartTypeGroup value is treated as an
        ' XY chart whose XYChartType is that group name.
        Select Case myChart.ChartTypeGroup

            Case "Pie"

                xeC.SetAttribute("ChartDataColumn", myChart.DataColumn.UniqueColumnAlias)
                ' For 3D pies an empty D3Width falls back to a depth of "6", and the template's
                ' HoverHighlight child is removed.
                If myChart.Is3D Then
                    Dim d3 As String = String.Empty
                    If String.IsNullOrEmpty(myChart.D3Width) Then
                        d3 = "6"
                    Else
                        d3 = myChart.D3Width
                    End If
                    xeC.SetAttribute("D3", d3)
                    xeC.SetAttribute("D3Angle", myChart.D3Angle)

                    Dim xeHoverHighlight As XmlElement = xeC.SelectSingleNode("HoverHighlight")
                    xeC.RemoveChild(xeHoverHighlight)

                End If
                xeC.SetAttribute("Type", "Pie")
                If myChart.IsAnimated = False Then xeC.SetAttribute("LabelLayout", myChart.LabelLayout)
                xeC.SetAttribute("Colors", sColorSequence)
                If IsNothing(xeExtraXYLayer) = False Then xeC.RemoveChild(xeExtraXYLayer)
                ' This flag is set for Pie and XY charts but not for Scatter. It gates the
                ' crosstab or grouping block further down, so scatter charts never get a
                ' GroupFilter or CrosstabFilter configured.
                usesSecondaryAxis = True
                Me.AddQuickTip(myChart, xeC)

            Case "Scatter"

                xeC.SetAttribute("ChartYDataColumn", myChart.DataColumn.UniqueColumnAlias)
                xeC.SetAttribute("Type", "Scatter")
                xeC.SetAttribute("YAxisTitle", myChart.DataColumnHeader)
                xeC.SetAttribute("XAxisTitle", myChart.LabelColumnHeader)
                xeC.SetAttribute("ChartOrientation", "Vertical")
                ' Size Column
                If myChart.IsAnimated = False Then
                    If Not myChart.ChartSymbolSizeColumn Is Nothing Then
                        xeC.SetAttribute("ChartSymbolSize", myChart.ChartSymbolSizeColumn.UniqueColumnAlias.ToString)
                    Else
                        xeC.SetAttribute("ChartSymbolSize", "5")
                    End If
                End If
                xeC.SetAttribute("ChartSymbol", "SymbolCircle")
                ' When the template supplies no ChartSymbolSize, an animated scatter chart uses
                ' the data column itself as the symbol size.
                If xeC.GetAttribute("ChartSymbolSize") = String.Empty And myChart.IsAnimated = True Then
                    xeC.SetAttribute("ChartSymbolSize", myChart.DataColumn.UniqueColumnAlias)
                End If

                xeC.SetAttribute("ChartSymbolFillColor", myChart.Color)

                If myChart.UseTrendLine Then
                    Dim xeTrendLine As XmlElement = xmlDoc.CreateElement("ChartTrendLine")
                    xeTrendLine.SetAttribute("Color", myChart.TrendLineColor)
                    xeC.AppendChild(xeTrendLine)
                End If

                ' Because "//" is absolute, these lookups remove the first GroupFilter and
                ' CrosstabFilter anywhere in the document, not only under the chart. This leaves
                ' the scatter chart plotting individual rows rather than grouped ones.
                Dim xeTempNode As XmlNode = xeC.SelectSingleNode("//GroupFilter")
                If Not IsNothing(xeTempNode) Then
                    xeTempNode.ParentNode.RemoveChild(xeTempNode)
                End If

                xeTempNode = xeC.SelectSingleNode("//CrosstabFilter")
                If Not IsNothing(xeTempNode) Then
                    xeTempNode.ParentNode.RemoveChild(xeTempNode)
                End If

                If IsNothing(xeExtraXYLayer) = False Then xeC.RemoveChild(xeExtraXYLayer)

                Me.AddQuickTip(myChart, xeC)

            Case Else


                xeC.SetAttribute("ChartDataColumn", myChart.DataColumn.UniqueColumnAlias)

                If labelColume.Length > 0 Then

                    ' Time-period bucketing applies only to a DateTime label with a non-empty
                    ' LabelColTimePeriod. The quarter, month and year periods also get a
                    ' FormattedColumn over the period column, using the formats "yyyy Qqq", "yyyy
                    ' MMM" and "yyyy". Any other period gets only the TimePeriodColumn.
                    If ahUtility.GetDataCategory(myChart.LabelColumn.DataType) = ahUtility.DataCategory.DateTime Then
                        If Not String.IsNullOrEmpty(myChart.LabelColTimePeriod) Then
                            Dim TimePeriodColumnAlias As String = "Chrt_LBL_TPC_" & Me.Metadata.ActiveContentIndex
                            Dim usesTimePeriod As Boolean = False
                            Dim xeTimePeriodColumn As XmlElement = xmlDoc.CreateElement("TimePeriodColumn")
                            xeTimePeriodColumn.SetAttribute("DataColumn", myChart.LabelColumn.UniqueColumnAlias)
                            xeTimePeriodColumn.SetAttribute("ID", TimePeriodColumnAlias)
                            xeTimePeriodColumn.SetAttribute("TimePeriod", myChart.LabelColTimePeriod)
                            If myChart.LabelColTimePeriod = "FirstDayOfQuarter" Then
                                labelColumnAlias = "Chrt_LBL_FC_" & Me.Metadata.ActiveContentIndex
                                Dim xeFormattedColumn As XmlElement = xmlDoc.CreateElement("FormattedColumn")
                                xeFormattedColumn.SetAttribute("ID", labelColumnAlias)
                                xeFormattedColumn.SetAttribute("Format", "yyyy Qqq")
                                xeFormattedColumn.SetAttribute("DataColumn", TimePeriodColumnAlias)
                                xeDataLayer.AppendChild(xeFormattedColumn)
                                usesTimePeriod = True
                            ElseIf myChart.LabelColTimePeriod = "FirstDayOfMonth" Then
                                labelColumnAlias = "Chrt_LBL_FC_" & Me.Metadata.ActiveContentIndex
                                Dim xeFormattedColumn As XmlElement = xmlDoc.CreateElement("FormattedColumn")
                                xeFormattedColumn.SetAttribute("ID", labelColumnAlias)
                                xeFormattedColumn.SetAttribute("Format", "yyyy MMM")
                                xeFormattedColumn.SetAttribute("DataColumn", TimePeriodColumnAlias)
                                xeDataLayer.AppendChild(xeFormattedColumn)
                                usesTimePeriod = True
                            ElseIf myChart.LabelColTimePeriod = "FirstDayOfYear" Then
                                labelColumnAlias = "Chrt_LBL_FC_" & Me.Metadata.ActiveContentIndex
                                Dim xeFormattedColumn As XmlElement = xmlDoc.CreateElement("FormattedColumn")
                                xeFormattedColumn.SetAttribute("ID", labelColumnAlias)
                                xeFormattedColumn.SetAttribute("Format", "yyyy")
                                xeFormattedColumn.SetAttribute("DataColumn", TimePeriodColumnAlias)
                                xeDataLayer.AppendChild(xeFormattedColumn)
                                usesTimePeriod = True
                            End If
                            If myChart.LabelColTimePeriod = "FirstDayOfYear" OrElse myChart.LabelColTimePeriod = "FirstDayOfQuarter" OrElse myChart.LabelColTimePeriod = "FirstDayOfMonth" Then
                                xeC.SetAttribute("ChartLabelColumnDataType", "Text") ' sort order needed to be changed to text for formatted column to get sorted correctly.
                            End If


                            ' If a user-formatted label column was created earlier, it is
                            ' repointed at the period column so the user's format applies to
                            ' period-start dates. Otherwise the chart label is the period column,
                            ' or the period's formatted column when one was added.
                            If Not IsNothing(xeFormatedColumn) Then
                                xeFormatedColumn.SetAttribute("DataColumn", TimePeriodColumnAlias)
                            Else
                                xeC.SetAttribute("ChartLabelColumn", TimePeriodColumnAlias)
                                If usesTimePeriod Then
                                    xeC.SetAttribute("ChartLabelColumn", labelColumnAlias)
                                End If
                            End If

                            ' From here on labelColume holds the period alias. The GroupFilter
                            ' GroupColumn and any SortFilter SortColumn built later therefore
                            ' group and sort by period start rather than by the raw date.
                            labelColume = TimePeriodColumnAlias
                            ' The period column goes in front of everything, so it precedes every
                            ' FormattedColumn that reads its ID: the label format inserted first
                            ' earlier and the period formats appended at the end.
                            If xeDataLayer.ChildNodes.Count > 0 Then
                                xeDataLayer.InsertBefore(xeTimePeriodColumn, xeDataLayer.ChildNodes(0))
                            Else
                                xeDataLayer.AppendChild(xeTimePeriodColumn)
                            End If
                        End If
                    End If

                End If

                ' A positive angle is copied into FontAngle. A static chart with angle 0 gets 45
                ' further down, and a negative angle keeps the template's value.
                If myChart.LabelColumnAngle > 0 Then
                    Dim xe As XmlElement = xeC.SelectSingleNode("//FontLabel")
                    xe.Attributes("FontAngle").Value = myChart.LabelColumnAngle.ToString
                End If
                xeC.SetAttribute("Type", "XY")
                xeC.SetAttribute("XYChartType", myChart.ChartTypeGroup)
                xeC.SetAttribute("BarShading", "BottomLight")
                ' ChartOrientation is kept only for Bar charts, where it takes BarDirection. For
                ' the other XY types it is removed.
                If myChart.ChartTypeGroup = "Bar" Then
                    xeC.SetAttribute("ChartOrientation", myChart.BarDirection)
                Else
                    xeC.RemoveAttribute("ChartOrientation")
                End If

                If myChart.IsAnimated = False Then
                    If myChart.LabelColumnAngle = 0 Then
                        Dim xe As XmlElement = xeC.SelectSingleNode("//FontLabel")
                        xe.Attributes("FontAngle").Value = "45"
                    End If

                    If myChart.UseTrendLine Then
                        Dim xeTrendLine As XmlElement = xmlDoc.CreateElement("ChartTrendLine")
                        xeTrendLine.SetAttribute("Color", myChart.TrendLineColor)
                        xeC.AppendChild(xeTrendLine)
                    End If

                    ' The extra layer is shown only for static, non-crosstab charts with
                    ' ShowExtraLayer set. Its data column, "grpExtraXYLayerCol", is produced by
                    ' the extra GroupAggregateColumn added in the grouping block below under the
                    ' same conditions. When the layer is shown, the main chart gets Transparency
                    ' 4.
                    If myChart.UseCrosstab = False And myChart.IsAnimated = False Then
                        If myChart.ShowExtraLayer = True Then

                            xeExtraXYLayer.SetAttribute("XYChartType", myChart.ExtraLayerChartType)
                            xeExtraXYLayer.SetAttribute("ChartDataColumn", "grpExtraXYLayerCol")
                            xeExtraXYLayer.SetAttribute("Color", myChart.ExtraLayerColor)
                            xeExtraXYLayer.SetAttribute("LegendLabel", myChart.ExtraLayerDataColumn.ColumnLabel)
                            xeExtraXYLayer.SetAttribute("ShowDataValues", myChart.ShowChartValues.ToString)
                            xeC.SetAttribute("Transparency", "4")
                            If Not myChart.Is3D Then xeExtraXYLayer.SetAttribute("D3", "0")

                            ' The secondary axis is titled with the extra layer column's label so
                            ' the two series can be read on separate scales.
                            If myChart.ShowSecondaryAxis = True Then
                                Dim xeSecondaryAxis As XmlElement = xmlDoc.CreateElement("SecondaryAxis")
                                xeSecondaryAxis.SetAttribute("YAxisTitle", myChart.ExtraLayerDataColumn.ColumnLabel)
                                xeC.AppendChild(xeSecondaryAxis)
                            End If
                        Else
                            If Not IsNothing(xeExtraXYLayer) Then xeC.RemoveChild(xeExtraXYLayer)
                        End If
                    Else
                        If Not IsNothing(xeExtraXYLayer) Then xeC.RemoveChild(xeExtraXYLayer)
                    End If
                Else
                    If IsNothing(xeExtraXYLayer) = False Then xeC.RemoveChild(xeExtraXYLayer)
                End If

                xeC.SetAttribute("YAxisTitle", myChart.DataColumnHeader)
                xeC.SetAttribute("XAxisTitle", myChart.LabelColumnHeader)
                usesSecondaryAxis = True
                Me.AddQuickTip(myChart, xeC)
                ' An XY chart in 3D gives the same depth and angle to the main chart and to the
                ' extra layer, with the same default depth of "6" used for pies.
                If myChart.Is3D Then
                    Dim d3 As String = String.Empty
                    If String.IsNullOrEmpty(myChart.D3Width) Then
                        d3 = "6"
                    Else
                        d3 = myChart.D3Width
                    End If
                    xeC.SetAttribute("D3", d3)
                    xeC.SetAttribute("D3Angle", myChart.D3Angle)
                    xeExtraXYLayer.SetAttribute("D3", d3)
                    xeExtraXYLayer.SetAttribute("D3Angle", myChart.D3Angle)

                    Dim xeHoverHighlight As XmlElement = xeC.SelectSingleNode("HoverHighlight")
                    xeC.RemoveChild(xeHoverHighlight)
                End If
        End Select

        If usesSecondaryAxis Then
            ' In a crosstab, the CrosstabFilter's column is either the raw crosstab column or, for
            ' a DateTime column with a time period, a "Chrt_CT_TPC_" period column inserted at the
            ' front of the layer.
            If myChart.UseCrosstab = True Then

                Dim xeCrosstabFilter As XmlElement = xeDataLayer.SelectSingleNode("CrosstabFilter")

                If ahUtility.GetDataCategory(myChart.CrosstabColumn.DataType) = ahUtility.DataCategory.DateTime AndAlso Not String.IsNullOrEmpty(myChart.CrosstabColTimePeriod) Then

                    Dim TimePeriodColumn As String = "Chrt_CT_TPC_" & Me.Metadata.ActiveContentIndex
                    Dim xeTimePeriod As XmlElement = xmlDoc.CreateElement("TimePeriodColumn")
                    xeTimePeriod.SetAttribute("DataColumn", myChart.CrosstabColumn.UniqueColumnAlias)
                    xeTimePeriod.SetAttribute("ID", TimePeriodColumn)
                    xeTimePeriod.SetAttribute("TimePeriod", myChart.CrosstabColTimePeriod)

                    If xeDataLayer.ChildNodes.Count > 0 Then
                        xeDataLayer.InsertBefore(xeTimePeriod, xeDataLayer.ChildNodes(0))
                    Else
                        xeDataLayer.AppendChild(xeTimePeriod)
                    End If

                    xeCrosstabFilter.SetAttribute("CrosstabColumn", TimePeriodColumn)
                Else
                    xeCrosstabFilter.SetAttribute("CrosstabColumn", myChart.CrosstabColumn.UniqueColumnAlias)
                End If

                ' This matches any TimePeriodColumn built over the crosstab column, including the
                ' one just created. It also matches the label's period column when the crosstab
                ' and label columns are the same. In that case labelColumnAlias becomes that
                ' column's ID, the label data type is dropped, and the RelevanceFilter further
                ' down uses the new alias as well.
                Dim xeTimePeriodColumn As XmlElement = xeDataLayer.SelectSingleNode("TimePeriodColumn[@DataColumn='" & myChart.CrosstabColumn.UniqueColumnAlias & "']")
                If Not IsNothing(xeTimePeriodColumn) Then
                    labelColumnAlias = xeTimePeriodColumn.GetAttribute("ID")
                    xeC.RemoveAttribute("ChartLabelColumnDataType")
                End If

                ' Without a crosstab time period the label is labelColumnAlias, which may be a
                ' formatted or period alias. With one, the raw label column alias is used.
                xeCrosstabFilter.SetAttribute("CrosstabLabelColumn", If(String.IsNullOrEmpty(myChart.CrosstabColTimePeriod), labelColumnAlias, myChart.LabelColumn.UniqueColumnAlias))
                xeCrosstabFilter.SetAttribute("CrosstabValueColumn", myChart.DataColumn.UniqueColumnAlias)
                xeCrosstabFilter.SetAttribute("CrosstabValueFunction", myChart.ValueFunction)
                ' InsertAfter moves the existing CrosstabFilter to sit after the first
                ' FormattedColumn, so the formatted column exists before the crosstab reads it.
                ' With no FormattedColumn the filter stays where it was.
                Dim xeFormatedColumn2 As XmlElement = xeDataLayer.SelectSingleNode("FormattedColumn")
                If Not IsNothing(xeFormatedColumn2) Then
                    xeDataLayer.InsertAfter(xeCrosstabFilter, xeFormatedColumn2)
                End If

                ' A crosstab draws several series, so the whole color sequence goes into Color.
                ' The GroupFilter found anywhere in the document and the chart's own Quicktip are
                ' removed.
                xeC.SetAttribute("ExtraBarOptions", myChart.ExtraBarOptions)
                xeC.SetAttribute("Color", sColorSequence)

                Dim xeTempObj As XmlNode = xeC.SelectSingleNode("//GroupFilter")
                If Not IsNothing(xeTempObj) Then
                    xeTempObj.ParentNode.RemoveChild(xeTempObj)
                End If

                Dim xeTempObj2 As XmlElement = xeC.SelectSingleNode("Quicktip")
                If Not IsNothing(xeTempObj2) Then
                    xeC.RemoveChild(xeTempObj2)
                End If

            Else

                ' Grouping happens only when the chart has a label column. The chart plots either
                ' the group aggregate "grpDataCol" or its percentage "pct100", and groups on
                ' labelColume, which may be the period alias.
                If myChart.LabelColumn.UniqueColumnAlias.Length > 0 Then
                    If myChart.UsePercentage Then
                        xeC.SetAttribute("ChartDataColumn", "pct100")
                    Else
                        xeC.SetAttribute("ChartDataColumn", "grpDataCol")
                    End If

                    Dim xeGroupFilter As XmlElement = xeDataLayer.SelectSingleNode("GroupFilter")
                    xeGroupFilter.SetAttribute("GroupColumn", labelColume)

                    Dim alCols As ArrayList = Metadata.GetOrderByColumns
                    Dim oC As OrderColumn
                    ' Only the first order-by column with the same key as the label supplies the
                    ' group sort direction and type, and Exit For ignores any later match. With no
                    ' match, the GroupFilter keeps its template sort settings.
                    For Each oC In alCols
                        If oC.DataColumn.ColumnKey = myChart.LabelColumn.ColumnKey Then
                            xeGroupFilter.SetAttribute("SortSequence", oC.Direction)
                            Select Case ahUtility.GetDataCategory(oC.DataColumn.DataType)
                                Case ahUtility.DataCategory.DateTime, ahUtility.DataCategory.Time
                                    xeGroupFilter.SetAttribute("DataType", "Date")
                                Case ahUtility.DataCategory.Numeric
                                    xeGroupFilter.SetAttribute("DataType", "Number")
                                Case Else
                                    xeGroupFilter.SetAttribute("DataType", "Text")
                            End Select
                            Exit For
                        End If
                    Next

                    Dim xeGroupAggregateColumn As XmlElement = xeGroupFilter.SelectSingleNode("GroupAggregateColumn")
                    xeGroupAggregateColumn.SetAttribute("AggregateFunction", myChart.AggregateFunction)
                    xeGroupAggregateColumn.SetAttribute("ID", "grpDataCol")
                    xeGroupAggregateColumn.SetAttribute("AggregateColumn", myChart.DataColumn.UniqueColumnAlias)

                    ' "pct" is the group's percent of total over grpDataCol, and pct100 multiplies
                    ' it by 100. For example, a pct of 0.25 gives a pct100 of 25.
                    If myChart.UsePercentage Then
                        Dim xeGroupAggregateColumn2 As XmlElement = xmlDoc.CreateElement("PercentOfTotalColumn")
                        xeGroupAggregateColumn2.SetAttribute("DataColumn", "grpDataCol")
                        xeGroupAggregateColumn2.SetAttribute("ID", "pct")
                        xeDataLayer.AppendChild(xeGroupAggregateColumn2)

                        Dim xeGroupAggregateColumn3 As XmlElement = xmlDoc.CreateElement("CalculatedColumn")
                        xeGroupAggregateColumn3.SetAttribute("Formula", "@Data.pct~ * 100")
                        xeGroupAggregateColumn3.SetAttribute("ID", "pct100")
                        xeDataLayer.AppendChild(xeGroupAggregateColumn3)

                    End If

                    ' This adds the aggregate that feeds the extra layer's "grpExtraXYLayerCol".
                    ' Its conditions match the ones that keep the extra layer, since this code
                    ' runs only in the non-crosstab branch.
                    If (myChart.ChartTypeGroup = "Bar" Or myChart.ChartTypeGroup = "Line" Or myChart.ChartTypeGroup = "Area" Or myChart.ChartTypeGroup = "Spline") And myChart.ShowExtraLayer And myChart.IsAnimated = False Then
                        Dim xeExtraAggregateColumn As XmlElement = xmlDoc.CreateElement("GroupAggregateColumn")
                        xeExtraAggregateColumn.SetAttribute("AggregateFunction", myChart.ExtraLayerAggregateFunction)
                        xeExtraAggregateColumn.SetAttribute("ID", "grpExtraXYLayerCol")
                        xeExtraAggregateColumn.SetAttribute("AggregateColumn", myChart.ExtraLayerDataColumn.UniqueColumnAlias)
                        xeGroupFilter.AppendChild(xeExtraAggregateColumn)
                    End If

                End If

                ' A grouped, non-crosstab chart drops the CrosstabFilter, which is found anywhere
                ' in the document.
                Dim xeTempObj As XmlNode = xeC.SelectSingleNode("//CrosstabFilter")
                If Not IsNothing(xeTempObj) Then
                    xeTempObj.ParentNode.RemoveChild(xeTempObj)
                End If

            End If

        End If

        ' The legend uses the position and orientation worked out near the start of the method.
        If myChart.UseLegend Then
            Dim xeLegend As XmlElement = xmlDoc.CreateElement("Legend")
            xeLegend.SetAttribute("LegendTop", legendTop.ToString)
            xeLegend.SetAttribute("LegendLeft", legendLeft.ToString)
            xeLegend.SetAttribute("LegendOrientation", legendOrientation)
            xeC.AppendChild(xeLegend)
            xeC.SetAttribute("LegendLabel", myChart.LegendLabel)
        End If

        ' A bound of -1 and an empty string both mean the setting is not given. With an explicit X
        ' scale, rows are also sorted by labelColume, using the label's category as the sort type.
        If Not IsNothing(myChart.XScale) Then
            Dim xeLabelScale As XmlElement = xmlDoc.CreateElement("LabelScale")
            With myChart.XScale
                If .LowerBound <> -1 Then xeLabelScale.SetAttribute("ScaleLowerBound", .LowerBound.ToString)
                If .UpperBound <> -1 Then xeLabelScale.SetAttribute("ScaleUpperBound", .UpperBound.ToString)
                If .ScalingMode <> String.Empty Then xeLabelScale.SetAttribute("ScalingMode", .ScalingMode)
                If .TickIncrement <> String.Empty Then xeLabelScale.SetAttribute("LinearTickIncrement", .TickIncrement)
            End With
            xeC.AppendChild(xeLabelScale)
            'Determine if rows need to be sorted by label column.
            xeLabelScale = xmlDoc.CreateElement("SortFilter")
            xeLabelScale.SetAttribute("SortColumn", labelColume)
            Select Case myLabelCategory
                Case ahUtility.DataCategory.DateTime, ahUtility.DataCategory.Time
                    xeLabelScale.SetAttribute("DataType", "Date")
                Case ahUtility.DataCategory.Numeric
                    xeLabelScale.SetAttribute("DataType", "Number")
                Case Else
                    xeLabelScale.SetAttribute("DataType", "Text")
            End Select
            xeDataLayer.AppendChild(xeLabelScale)
        Else
            ' Line and Area charts with a numeric or date label get an empty LabelScale, and their
            ' rows are sorted by label so the points connect in label order.
            If (myChart.ChartTypeGroup = "Line" Or myChart.ChartTypeGroup = "Area") And (myLabelCategory = ahUtility.DataCategory.Numeric Or myLabelCategory = ahUtility.DataCategory.DateTime) Then
                Dim xeLabelScale As XmlElement = xmlDoc.CreateElement("LabelScale")
                xeC.AppendChild(xeLabelScale)
                'Determine if rows need to be sorted by label column.
                xeLabelScale = xmlDoc.CreateElement("SortFilter")
                xeLabelScale.SetAttribute("SortColumn", labelColume)
                Select Case myLabelCategory
                    Case ahUtility.DataCategory.DateTime, ahUtility.DataCategory.Time
                        xeLabelScale.SetAttribute("DataType", "Date")
                    Case ahUtility.DataCategory.Numeric
                        xeLabelScale.SetAttribute("DataType", "Number")
                    Case Else
                        xeLabelScale.SetAttribute("DataType", "Text")
                End Select
                xeDataLayer.AppendChild(xeLabelScale)
            Else

                Dim alCols As ArrayList = Metadata.GetOrderByColumns
                ' All order-by columns are joined into parallel comma lists, and Substring(1)
                ' strips the leading comma. For example, aliases colA (text) and colB (numeric)
                ' give SortColumn "colA,colB" and DataType "Text,Number".
                If alCols.Count > 0 Then
                    'rows are sorted.
                    Dim sSortColumn As String = ""
                    Dim sDataTypes As String = ""
                    Dim sSortSequence As String = ""
                    Dim oC As OrderColumn
                    For Each oC In alCols
                        sSortColumn &= "," & oC.DataColumn.UniqueColumnAlias
                        Select Case ahUtility.GetDataCategory(oC.DataColumn.DataType)
                            Case ahUtility.DataCategory.DateTime, ahUtility.DataCategory.Time
                                sDataTypes &= ",Date"
                            Case ahUtility.DataCategory.Numeric
                                sDataTypes &= ",Number"
                            Case Else
                                sDataTypes &= ",Text"
                        End Select
                        sSortSequence &= "," & oC.Direction
                    Next
                    If Not String.IsNullOrEmpty(sSortColumn) Then
                        sSortColumn = sSortColumn.Substring(1)
                        sDataTypes = sDataTypes.Substring(1)
                        sSortSequence = sSortSequence.Substring(1)
                    End If
                    Dim xeSortFilter As XmlElement = xmlDoc.CreateElement("SortFilter")
                    xeSortFilter.SetAttribute("SortColumn", sSortColumn)
                    xeSortFilter.SetAttribute("DataType", sDataTypes)
                    xeSortFilter.SetAttribute("SortSequence", sSortSequence)
                    xeDataLayer.AppendChild(xeSortFilter)
                Else
                    ' With no order-by columns, pie and bar charts (matched case-insensitively)
                    ' get a default sort. Without an aggregate function they sort by label. With a
                    ' label time period they sort by the raw label date, descending. Otherwise
                    ' they sort by the GroupFilter's first aggregate column, numerically and
                    ' descending, so the largest values come first.
                    If myChart.ChartTypeGroup.ToLower() = "pie" OrElse myChart.ChartTypeGroup.ToLower() = "bar" Then
                        Dim xeSortFilter As XmlElement = xmlDoc.CreateElement("SortFilter")
                        If String.IsNullOrEmpty(myChart.AggregateFunction) Then
                            xeSortFilter.SetAttribute("SortColumn", labelColume)
                            Select Case myLabelCategory
                                Case ahUtility.DataCategory.DateTime, ahUtility.DataCategory.Time
                                    xeSortFilter.SetAttribute("DataType", "Date")
                                Case ahUtility.DataCategory.Numeric
                                    xeSortFilter.SetAttribute("DataType", "Number")
                                Case Else
                                    xeSortFilter.SetAttribute("DataType", "Text")
                            End Select
                        ElseIf Not String.IsNullOrEmpty(myChart.LabelColTimePeriod) Then
                            xeSortFilter.SetAttribute("SortColumn", myChart.LabelColumn.UniqueColumnAlias)
                            xeSortFilter.SetAttribute("DataType", "Date")
                            xeSortFilter.SetAttribute("SortSequence", "Descending")
                        Else
                            Dim xeGroupFilter As XmlElement = xeDataLayer.SelectSingleNode("GroupFilter")
                            If Not IsNothing(xeGroupFilter) Then
                                Dim xeGroupAggregateColumn As XmlElement = xeGroupFilter.SelectSingleNode("GroupAggregateColumn")
                                xeSortFilter.SetAttribute("SortColumn", xeGroupAggregateColumn.GetAttribute("ID"))
                                xeSortFilter.SetAttribute("DataType", "Number")
                                xeSortFilter.SetAttribute("SortSequence", "Descending")
                            End If
                        End If

                        ' The SortFilter is appended only if some branch set an attribute on it.
                        ' For example, an aggregate function with no GroupFilter in the layer
                        ' appends nothing.
                        If xeSortFilter.HasAttributes Then
                            xeDataLayer.AppendChild(xeSortFilter)
                        End If
                    End If
                End If
            End If
        End If

        ' For the Y scale, -1 marks each setting as not given, so only the values that were set
        ' become attributes.
        If Not IsNothing(myChart.YScale) Then
            Dim xeDataScale As XmlElement = xmlDoc.CreateElement("DataScale")
            With myChart.YScale
                If .LowerBound <> -1 Then xeDataScale.SetAttribute("ScaleLowerBound", .LowerBound.ToString)
                If .UpperBound <> -1 Then xeDataScale.SetAttribute("ScaleUpperBound", .UpperBound.ToString)
                If .LogScale <> -1 Then xeDataScale.SetAttribute("LogarithmicScale", .LogScale.ToString)
                If .TickDensity <> -1 Then xeDataScale.SetAttribute("TickDensity", .TickDensity.ToString)
                If .ZeroAffinity <> -1 Then xeDataScale.SetAttribute("ZeroAffinity", .ZeroAffinity.ToString)
            End With
            xeC.AppendChild(xeDataScale)
        End If
        ' Relevance filtering needs a label column. It compares labels by "grpDataCol" and names
        ' the leftover bucket "Other". It uses labelColumnAlias, so it follows whichever formatted
        ' or period alias was chosen above.
        If myChart.LabelColumn.UniqueColumnAlias.Length > 0 And myChart.UseRelevance Then
            Dim xeRelevanceFilter As XmlElement = xmlDoc.CreateElement("RelevanceFilter")
            xeRelevanceFilter.SetAttribute("LabelColumn", labelColumnAlias)
            xeRelevanceFilter.SetAttribute("RelevanceValue", myChart.RelevanceValue.ToString)
            xeRelevanceFilter.SetAttribute("RelevanceType", myChart.RelevanceType)
            xeRelevanceFilter.SetAttribute("DataColumn", "grpDataCol")
            xeRelevanceFilter.SetAttribute("IrrelevanceLabel", "Other")
            xeDataLayer.AppendChild(xeRelevanceFilter)
        End If

        ' Width and height are always set. Left and top borders are set only on static charts.
        ' Pies take PieRadius instead of right and bottom borders, and animated charts get neither
        ' border.
        xeC.SetAttribute("ChartWidth", fltChartWidth.ToString)
        xeC.SetAttribute("ChartHeight", fltChartHeight.ToString)
        If myChart.IsAnimated = False Then
            xeC.SetAttribute("BorderLeft", fltBorderLeft.ToString)
            xeC.SetAttribute("BorderTop", fltBorderTop.ToString)
        End If

        If myChart.ChartTypeGroup = "Pie" Then
            xeC.SetAttribute("PieRadius", intPieRadius.ToString)
        Else
            If myChart.IsAnimated = False Then
                xeC.SetAttribute("BorderRight", fltBorderRight.ToString)
                xeC.SetAttribute("BorderBottom", fltBorderBottom.ToString)
            End If
        End If

        ' The action and target IDs are suffixed with the active content index so that several
        ' charts can coexist in one report. SetAttribute replaces existing values, so a repeated
        ' LinkParam name keeps only its last value.
        If myChart.Linked Then
            Dim xeAction As XmlElement = xmlDoc.CreateElement("Action")
            xeAction.SetAttribute("Type", "Link")
            xeAction.SetAttribute("ID", "ahChartLinkAction" & Me.Metadata.ActiveContentIndex)

            Dim xeTarget As XmlElement = xmlDoc.CreateElement("Target")
            xeTarget.SetAttribute("Type", "Link")
            xeTarget.SetAttribute("ID", "ahChartLinkTarget" & Me.Metadata.ActiveContentIndex)
            xeTarget.SetAttribute("Link", myChart.LinkURL)
            xeTarget.SetAttribute("FrameID", myChart.LinkFrame)
            xeAction.AppendChild(xeTarget)

            xeTarget = xmlDoc.CreateElement("LinkParams")
            For Each lp As LinkParam In myChart.alLinkParams
                xeTarget.SetAttribute(lp.Name, lp.Value)
            Next
            xeAction.AppendChild(xeTarget)

            xeC.AppendChild(xeAction)
        End If

        ' The chart element is selected again by the template name chosen at the start. Its ID
        ' then becomes "ahChart" plus the active content index.
        Dim xeCh As XmlElement
        If myChart.IsAnimated = True Then
            xeCh = xmlDoc.SelectSingleNode("//*/AnimatedChart")
        Else
            xeCh = xmlDoc.SelectSingleNode("//*/Chart")
        End If
        xeCh.SetAttribute("ID", "ahChart" & Me.Metadata.ActiveContentIndex)
        ' The title is added to DataSection before the chart is appended, so it appears above the
        ' chart.
        Dim xeDataSection As XmlElement = xmlRpt.DocumentElement.SelectSingleNode("//*/Division[@ID='DataSection']")
        If myChart.Title <> "" Then Me.DefineContentTitle(myChart.Title, "", xeDataSection)
        ' The canvas form is used unless the constant is "False", and only when neither D3 nor
        ' D3Angle is set. Any 3D chart therefore stays in its original form.
        If ahUtility.NewSettings().GetConstant("rdShowChartAsChartCanvas", -1) <> "False" AndAlso String.IsNullOrEmpty(xeCh.GetAttribute("D3Angle")) AndAlso String.IsNullOrEmpty(xeCh.GetAttribute("D3")) Then
            xeCh = rdServer.rdUtility.GetCanvasChart(xeCh)
        End If
        ' xmlDoc and xmlRpt are separate documents, so the chart is deep-imported before it is
        ' appended. The LineBreak separates it from whatever content follows.
        xeDataSection.AppendChild(xmlRpt.ImportNode(xeCh, True))
        xeDataSection.AppendChild(xmlRpt.CreateElement("LineBreak"))

    End Sub


#End Region


End Class
