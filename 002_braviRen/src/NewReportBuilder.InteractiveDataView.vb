' Builds a single-report interactive data view by loading the IDV definition and filling its data
' layer. It then copies the metadata chart's settings onto the InteractiveDataView element and its
' crosstab filter, and appends that element to the DataSection division of xmlRpt.
Imports System.Xml
Imports ahTaskScheduler
Imports ahWidgets.Sets
Imports ahWidgetCode.Sets
Imports rdApi
Imports ahMetadata

Partial Public Class NewReportBuilder

    Private Sub DefineIDV(ByRef DBInfo As ahMetadata)
        xmlDoc = New XmlDocument
        xmlDoc = LoadDefinition("IDV")
        ' Runs before the CrosstabFilter lookup below, which expects the loaded DataLayer to
        ' contain that child.
        DefineDataLayer(DBInfo, xmlDoc, ReportType.SINGLE_REPORT, 0, False, False, False)
        Dim IDV As ngChart = Metadata.GetChart

        Dim xmlIDV As XmlElement = xmlDoc.SelectSingleNode("//InteractiveDataView")

        xmlIDV.SetAttribute("ID", "Chart" & IDV.ID.ToString)
        xmlIDV.SetAttribute("IdvTitle", IDV.Title)
        xmlIDV.SetAttribute("Width", IDV.ChartWidth.ToString)
        xmlIDV.SetAttribute("Height", IDV.ChartHeight.ToString)
        xmlIDV.SetAttribute("Idv3D", CStr(IDV.Is3D))

        xmlIDV.SetAttribute("IdvTitleX", IDV.LabelColumnHeader)
        xmlIDV.SetAttribute("IdvTitleY", IDV.DataColumnHeader)

        ' Metadata for the chart
        xmlIDV.SetAttribute("IdvChartType", IDV.IDVType)
        xmlIDV.SetAttribute("IdvValueFormat", IDV.ValueFormat)

        Dim xmlFilter As XmlElement = CType(xmlDoc.SelectSingleNode("//DataLayer"), XmlElement).SelectSingleNode("CrosstabFilter")
        xmlFilter.SetAttribute("CrosstabColumn", IDV.CrosstabColumn.UniqueColumnAlias)
        xmlFilter.SetAttribute("CrosstabLabelColumn", IDV.LabelColumn.UniqueColumnAlias)
        xmlFilter.SetAttribute("CrosstabValueColumn", IDV.DataColumn.UniqueColumnAlias)
        xmlFilter.SetAttribute("CrosstabValueFunction", IDV.ValueFunction)

        ' Sets ID a second time; when both queries find the same element, this index-based value
        ' is the one kept.
        Dim xmlReport As XmlElement = xmlDoc.SelectSingleNode("//*/InteractiveDataView")
        xmlReport.SetAttribute("ID", "ahChart" & CStr(Metadata.ActiveContentIndex))

        Dim xmlSection As XmlElement = xmlRpt.DocumentElement.SelectSingleNode("//*/Division[@ID='DataSection']")
        ' ImportNode is required because the element belongs to xmlDoc, and the deep copy keeps
        ' its children.
        xmlSection.AppendChild(xmlRpt.ImportNode(xmlReport, True))

        ' Three line breaks separate this chart from whatever is appended next.
        Dim xmlLineBreak As XmlElement = xmlRpt.CreateElement("LineBreak")
        xmlLineBreak.SetAttribute("LineCount", "3")
        xmlSection.AppendChild(xmlLineBreak)

    End Sub
End Class
