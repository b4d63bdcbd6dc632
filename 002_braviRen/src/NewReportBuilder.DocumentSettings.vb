' Prepares the report definition document xmlRpt from Metadata before rendering. It removes
' feature-tagged and prototype elements, sets printable page size, and writes the report ID and
' folder type into action link parameters. It also picks a stylesheet or theme and gathers ask
' parameters for each data structure. Separate helpers build Excel number format strings from a
' CultureInfo's separators, decimal digit count and symbol placement. The methods share xmlRpt and
' Metadata from the partial class, and SetPaging relies on subRemoveFeature for removal.
Imports ahDAL
Imports System.Web
Imports System.IO
Imports rdMetadataHash
Imports System.Xml
Imports ahTypeConverter
Imports System.Globalization
Imports ahTaskScheduler
Imports System.Reflection.Emit
Imports System.Linq
Imports ahui
Imports rdFolderChecker
Imports rdCustomElementHelper
Imports System.Net.Mail
Imports rdHash
Imports System.Xml.Serialization
Imports rdSecurityManager
Imports widgethelper = ahDashboard.clsWidgetXMLHelper
Partial Public Class NewReportBuilder

#Region "NGreport features"
    ''' <summary>
    ''' Deletes every element in the document whose ahFeature attribute equals Feature. Feature is
    ''' placed directly inside the quoted XPath literal, so it must not contain an apostrophe.
    ''' </summary>
    Private Sub subRemoveFeature(ByRef xmlDefinition As XmlDocument, ByVal Feature As String)
        Dim element As XmlElement
        For Each element In xmlDefinition.SelectNodes("//*[@ahFeature='" & Feature & "']")
            element.ParentNode.RemoveChild(element)
        Next
    End Sub
#End Region

#Region "Excel Formats"

    ''' <summary>
    ''' Builds the pattern "#", group separator, "##0", decimal separator, then one "0" per
    ''' CurrencyDecimalDigits, and places the symbol by CurrencyPositivePattern. For example, with
    ''' ",", ".", 2 digits, pattern 0 and "$", the result is "$#,##0.00".
    ''' </summary>
    Private Function ExcelCurrencyFormat(ByVal ci As CultureInfo) As String
        Dim formatString As String = "#" & ci.NumberFormat.CurrencyGroupSeparator & "##0" & ci.NumberFormat.CurrencyDecimalSeparator
        Dim count As Integer
        For count = 1 To ci.NumberFormat.CurrencyDecimalDigits
            formatString += "0"
        Next count

        Select Case ci.NumberFormat.CurrencyPositivePattern
            Case 0
                '$n
                formatString = ci.NumberFormat.CurrencySymbol & formatString
            ' Pattern 1 is "n$", so the symbol is appended with no space.
            Case 1
                formatString += ci.NumberFormat.CurrencySymbol
            Case 2
                '$ n
                formatString = ci.NumberFormat.CurrencySymbol & " " & formatString
            Case 3
                'n $
                formatString = formatString & " " & ci.NumberFormat.CurrencySymbol
        End Select

        Return formatString
    End Function

    ''' <summary>
    ''' Works like the currency builder but takes the percent separators, digit count and symbol.
    ''' PercentPositivePattern decides whether the symbol follows with a space (0), follows directly
    ''' (1) or leads (2).
    ''' </summary>
    Private Function ExcelPercentFormat(ByVal ci As CultureInfo) As String
        Dim formatString As String = "#" & ci.NumberFormat.PercentGroupSeparator & "##0" & ci.NumberFormat.PercentDecimalSeparator
        Dim count As Integer
        For count = 1 To ci.NumberFormat.PercentDecimalDigits
            formatString += "0"
        Next count
        Select Case ci.NumberFormat.PercentPositivePattern
            Case 0
                'n %
                formatString = formatString & " " & ci.NumberFormat.PercentSymbol
            Case 1
                formatString += ci.NumberFormat.PercentSymbol
            Case 2
                '%n
                formatString = ci.NumberFormat.PercentSymbol & formatString
        End Select
        Return formatString
    End Function

    ''' <summary>
    ''' Builds a plain fixed-point pattern with no grouping. With "." and 2 digits it gives "0.00".
    ''' With 0 digits the loop never runs and the pattern ends in the bare separator.
    ''' </summary>
    Private Function ExcelNumberFormat(ByVal ci As CultureInfo) As String
        Dim formatString As String = "0" & ci.NumberFormat.NumberDecimalSeparator
        Dim count As Integer
        For count = 1 To ci.NumberFormat.NumberDecimalDigits
            formatString += "0"
        Next count

        Return formatString
    End Function

    ''' <summary>
    ''' Adds grouping in front of the number pattern. With ",", "." and 2 digits the result is
    ''' "#,##0.00".
    ''' </summary>
    Private Function ExcelTwoDigitFormat(ByVal ci As CultureInfo) As String
        Return "#" & ci.NumberFormat.NumberGroupSeparator & "##" & ExcelNumberFormat(ci)
    End Function

#End Region

    ''' <summary>
    ''' Mobile reports skip paging entirely. Sizes are written with the invariant culture so
    ''' decimals always use "." whatever the server culture.
    ''' </summary>
    Private Sub SetPaging()
        If Not Metadata.IsMobileReport Then
            Dim orientation As String = String.Empty
            ' Any orientation other than the two listed leaves the string empty, and that case
            ' falls into the content-size branch below.
            Select Case Metadata.PrintSettings.Orientation
                Case PrintablePage.PageOrientation.PORTRAIT
                    orientation = "Portrait"
                Case PrintablePage.PageOrientation.LANDSCAPE
                    orientation = "Landscape"
            End Select

            If orientation = "Landscape" Then
                subSetFeatureAttribute(xmlRpt, "PrintablePaging", "PageWidth", Metadata.PrintSettings.PaperSize.LandscapeWidth.ToString(CultureInfo.InvariantCulture))
                subSetFeatureAttribute(xmlRpt, "PrintablePaging", "PageHeight", Metadata.PrintSettings.PaperSize.LandscapeHeight.ToString(CultureInfo.InvariantCulture))
            Else
                subSetFeatureAttribute(xmlRpt, "PrintablePaging", "PageWidth", Metadata.PrintSettings.PaperSize.ContentWidth.ToString(CultureInfo.InvariantCulture))
                subSetFeatureAttribute(xmlRpt, "PrintablePaging", "PageHeight", Metadata.PrintSettings.PaperSize.ContentHeight.ToString(CultureInfo.InvariantCulture))
            End If

            ' When page numbers are turned off, every element tagged PrintablePagingFooter is
            ' removed.
            If Not Metadata.PrintSettings.ShowPageNumber Then
                subRemoveFeature(xmlRpt, "PrintablePagingFooter")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each action lookup is optional, so a template without a given action is simply left alone.
    ''' </summary>
    Private Sub SetReportName()
        xmlRpt.DocumentElement.SetAttribute("ID", Metadata.ID.ToString())

        Dim element As XmlElement
        element = xmlRpt.SelectSingleNode("//*/Action[@ID='actArchive']/LinkParams")
        If Not IsNothing(element) Then
            element.SetAttribute("ReportID", Metadata.ID.ToString())
            element.SetAttribute("DBID", Metadata.PrimaryObject.Database.ID)
        End If

        element = xmlRpt.SelectSingleNode("//*/Action[@ID='actArchiveMultiple']/LinkParams")
        If Not IsNothing(element) Then
            element.SetAttribute("ReportID", Metadata.ID.ToString())
            element.SetAttribute("DBID", Metadata.PrimaryObject.Database.ID)
        End If

        element = xmlRpt.SelectSingleNode("//*/Action[@ID='actSendMail']/LinkParams")
        If Not IsNothing(element) Then
            ' A preview has no saved ID of its own, so the session ID ties the mail link to the
            ' current session's preview.
            If myIsPreview Then
                element.SetAttribute("Report", "ahPreview" & HttpContext.Current.Session.SessionID)
            Else
                element.SetAttribute("Report", "ahReport" & Metadata.ID.ToString())
            End If
        End If

        element = xmlRpt.SelectSingleNode("//*/Action[@ID='actPPT']/LinkParams")
        If Not IsNothing(element) Then
            ' Sets up mySettings before PPTFlag is read on the next line.
            InitiateMySettings()
            ' "AdHoc" passes the bare ID as ReportID. Any other flag passes the
            ' "ahReport"-prefixed name as exportReport.
            If mySettings.PPTFlag = "AdHoc" Then
                element.SetAttribute("ReportID", Metadata.ID.ToString())
            Else
                element.SetAttribute("exportReport", "ahReport" & Metadata.ID.ToString())
            End If
        End If

        element = xmlRpt.SelectSingleNode("//DefaultRequestParams")
        Dim folderType As String
        Dim param As LinkParam
        If Not IsNothing(element) Then
            element.SetAttribute("ahReportName", Metadata.Name)
            folderType = String.Empty
            ' Codes 0 to 3 map to S, P, U and L. Any other value writes an empty ahFolderType.
            Select Case Metadata.FolderType
                Case 0
                    folderType = "S"
                Case 1
                    folderType = "P"
                Case 2
                    folderType = "U"
                Case 3
                    folderType = "L"
            End Select
            element.SetAttribute("ahFolderType", folderType)
            ' The default parameters are written last, so one named ahReportName or ahFolderType
            ' replaces the value set above.
            For Each param In myDefaultParams
                element.SetAttribute(param.Name, param.Value)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The footer test must come after the removals, because only then can a ReportFooter that held
    ''' nothing but prototypes be found empty and dropped.
    ''' </summary>
    Private Sub RemoveColumnPrototypes()
        Dim nodes As XmlNodeList = xmlRpt.SelectNodes("//*/DataTableColumn[@ID='ahDataTableColumnPrototype']")
        Dim node As XmlNode
        Dim footer As XmlNode
        For Each node In nodes
            node.ParentNode.RemoveChild(node)
        Next

        nodes = xmlRpt.SelectNodes("//*[@ahFeature='ahSummaryPrototype']")
        For Each node In nodes
            node.ParentNode.RemoveChild(node)
        Next

        footer = xmlRpt.SelectSingleNode("//ReportFooter")
        If Not IsNothing(footer) AndAlso Not footer.HasChildNodes Then
            footer.ParentNode.RemoveChild(footer)
        End If
    End Sub

#Region "Default Style sheet"

    Private Sub DefineStyleSheet()
        Dim rm As New ahResourceManager("GarlanixAdHoc")
        ' The default stylesheet name is this resource text with its parentheses stripped and
        ' ".css" appended.
        Dim DefaultStyleSheet As String = rm.GetResourceObject("None_enclosed")

        'Temporary code after 11.1 release
        DefaultStyleSheet = DefaultStyleSheet.Replace("(", "").Replace(")", "") & ".css"

        Dim node As XmlElement = xmlRpt.SelectSingleNode("//" & GetRootElementName() & "/StyleSheet")

        ' For mobile reports, a second StyleSheet element is added after the existing one rather
        ' than replacing it, so Mobile.css is applied in addition.
        If (Metadata.IsMobileReport) Then
            Dim newStyleSheetNode As XmlElement = xmlRpt.CreateElement("StyleSheet")
            newStyleSheetNode.SetAttribute("StyleSheet", "Mobile.css")
            node.ParentNode.InsertAfter(newStyleSheetNode, node)
        End If

        ' With no custom stylesheet (empty or the default) and no theme (empty or "(none)"), the
        ' Clarity theme is used. For example, an empty Stylesheet with DefaultTheme "(none)" gives
        ' ClarityTheme.css.
        If (Metadata.Stylesheet = String.Empty Or Metadata.Stylesheet = DefaultStyleSheet) And (Metadata.DefaultTheme = String.Empty Or Metadata.DefaultTheme = "(none)") Then
            node.SetAttribute("Theme", "Clarity")
            node.SetAttribute("StyleSheet", "ClarityTheme.css")
        ElseIf (Directory.Exists(ahUtility.GetInstancePhysicalPath() & SLASH & "rdTemplate" & SLASH & "rdTheme" & SLASH & Metadata.DefaultTheme)) And Metadata.DefaultTheme <> String.Empty Then
            node.SetAttribute("Theme", Metadata.DefaultTheme)
            node.SetAttribute("StyleSheet", Metadata.DefaultTheme & "Theme.css")
        Else
            node.SetAttribute("StyleSheet", Metadata.Stylesheet)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Each data structure that has parameters is made active before AddAskParameters runs. A
    ''' structure with no parameters is still passed, under whichever index was last set. The
    ''' original active index is restored at the end, so the caller sees it unchanged.
    ''' </summary>
    Private Sub DefineRuntimeParameters(ByRef DBInfo As ahMetadata)
        Dim intActiveQueryIndex As Integer

        intActiveQueryIndex = Metadata.ActiveDataIndex

        Dim df As DataStructure
        For Each df In Metadata.DataStructures
            Dim ParCol As ngParameterCollection = df.Parameters
            If ParCol.Count > 0 Then
                Metadata.ActiveDataIndex = df.Index
            End If
            AddAskParameters(ParCol, DBInfo)
        Next

        Metadata.ActiveDataIndex = intActiveQueryIndex
    End Sub

End Class
