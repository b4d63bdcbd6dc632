' Builds the parameter-entry part of a generated report definition as XML, plus small helpers for
' charts, report links and data-layer types. The nested RuntimeParameter class captures one
' parameter's settings in a constructor and exposes them read-only. RuntimeParametersToXML walks
' the outer class's myRuntimeParameters list in order and lays the parameters out as rows and
' stacked columns. It imports each parameter's ToXML, ToXMLNonAskParam and ToPrintableXML output
' into the shared xmlDoc and records default values on a DefaultRequestParams element of xmlRpt.
' AddQuickTip also creates its nodes through xmlDoc, so the chart element it receives must belong
' to that same document.
Imports System.Xml

Partial Public Class NewReportBuilder

#Region "Private Class - RuntimeParameter"
    Partial Private Class RuntimeParameter
        Private xmlRpt As New XmlDocument
        Private iDataType As Integer
        ''' <summary>
        ''' Never set directly: every constructor derives it from the data type through
        ''' ahUtility.GetDataCategory.
        ''' </summary>
        Private eDataCategory As ahUtility.DataCategory
        Private sCaption As String
        Private myOpenParentheses As String
        Private myCloseParentheses As String
        Private sID As String
        Private sDescription As String
        ''' <summary>
        ''' Raw default values, possibly Nothing; for BETWEEN and NOT BETWEEN operators,
        ''' RuntimeParametersToXML reads entries 0 and 1, so such parameters need at least two.
        ''' </summary>
        Private myDefaultValues() As String
        Private myOperator As ahOperator
        Private myColumn As AHDataSourceColumn
        Private myDisplayColumn As AHDataSourceColumn
        Private myControlType As String
        Private myDatabaseType As ahUtility.DatabaseType
        Private myConnectionID As String
        Private myPreviewConnection As String
        Private myValuesQuery As String
        Private mySQLParameters As ArrayList
        Private bSP As Boolean
        Private mySPQuery As ahSPBuilder = Nothing
        Private myIsDropDown As Boolean
        Private myOptionCaptionColumn As String
        Private myOptionValueColumn As String
        Private myFilteredElementID As String
        ''' <summary>
        ''' Separator used by the DefaultValues property to join the default array into one string.
        ''' </summary>
        Private myInputValueDelimiter As String
        ''' <summary>
        ''' A value of 1 makes the parameter start a new layout row; any other value stacks it in
        ''' the next column of the current row.
        ''' </summary>
        Private myParamDisplayMode As Byte = 1
        Private myIgnoreTime As Boolean = False
        Private myOfferAllOption As Boolean = False
        Private myIsPreview As Boolean = False
        Private bAskParameter As Boolean = True   ' used for turning off ask parameter property of users runtime parameters (as used for conditional logic using a runtime parameter)

        ''' <summary>
        ''' Full constructor for a parameter whose data type and option caption/value column names
        ''' are given explicitly. The ArrayList of SQL parameters is stored as the same object the
        ''' caller passed, so later changes to that list are seen here.
        ''' </summary>
        Public Sub New(ByVal DataType As Integer, _
                       ByVal Caption As String, _
                       ByVal ID As String, _
                       ByVal Description As String, _
                       ByVal DefaultValues() As String, _
                       ByVal [Operator] As ahOperator, _
                       ByVal Column As AHDataSourceColumn, _
                       ByVal ValuesQuery As String, _
                       ByRef alSQLParameters As ArrayList, _
                       ByVal ConnectionID As String, _
                       ByVal PreviewConnection As String, _
                       ByVal IsDropDown As Boolean, _
                       ByVal OptionCaptionColumn As String, _
                       ByVal OptionValueColumn As String, _
                       ByVal FilteredElementID As String, _
                       ByVal IVD As String, _
                       ByVal ControlType As String, _
                       ByVal ParamDisplayMode As Byte, _
                       ByVal OpenParentheses As String, _
                       ByVal CloseParentheses As String, _
                       ByVal IgnoreTime As Boolean, _
                       ByVal IsPreview As Boolean, _
                       ByVal OfferAllOption As Boolean, _
                       ByVal DatabaseType As ahUtility.DatabaseType, _
                       ByVal bIsSP As Boolean, _
                       ByRef Query As ahSPBuilder)

            myInputValueDelimiter = IVD

            iDataType = DataType

            eDataCategory = ahUtility.GetDataCategory(iDataType)


            sCaption = Caption
            sID = ID
            sDescription = Description
            myDefaultValues = DefaultValues
            myOperator = [Operator]
            myColumn = Column

            myOpenParentheses = OpenParentheses
            myCloseParentheses = CloseParentheses

            ' if stored proc is supplied, then do not need a values query
            myValuesQuery = ValuesQuery

            mySQLParameters = alSQLParameters

            bSP = bIsSP
            mySPQuery = Query

            myControlType = ControlType
            myParamDisplayMode = ParamDisplayMode
            myConnectionID = ConnectionID
            myPreviewConnection = PreviewConnection
            myIsDropDown = IsDropDown
            myOptionCaptionColumn = OptionCaptionColumn
            myOptionValueColumn = OptionValueColumn
            myFilteredElementID = FilteredElementID
            myIgnoreTime = IgnoreTime
            myIsPreview = IsPreview
            myOfferAllOption = OfferAllOption
            myDatabaseType = DatabaseType
        End Sub
        ''' <summary>
        ''' Variant that takes its data type from Column and its option value/caption names from the
        ''' UniqueColumnAlias of Column and DisplayColumn, so neither column may be Nothing.
        ''' </summary>
        Public Sub New(ByVal Caption As String, _
                ByVal ID As String, _
                ByVal Description As String, _
                ByVal DefaultValues() As String, _
                ByVal [Operator] As ahOperator, _
                ByVal Column As AHDataSourceColumn, _
                ByVal DisplayColumn As AHDataSourceColumn, _
                ByVal ValuesQuery As String, _
                ByRef alSQLParameters As ArrayList, _
                ByVal ConnectionID As String, _
                ByVal PreviewConnection As String, _
                ByVal IsDropDown As Boolean, _
                ByVal FilteredElementID As String, _
                ByVal IVD As String, _
                ByVal ControlType As String, _
                ByVal ParamDisplayMode As Byte, _
                ByVal OpenParentheses As String, _
                ByVal CloseParentheses As String, _
                ByVal IgnoreTime As Boolean, _
                ByVal IsPreview As Boolean, _
                ByVal OfferAllOption As Boolean, _
                ByVal DatabaseType As ahUtility.DatabaseType, _
                ByVal bIsSP As Boolean, _
                ByRef Query As ahSPBuilder)

            myInputValueDelimiter = IVD

            iDataType = Column.DataType

            eDataCategory = ahUtility.GetDataCategory(iDataType)

            sCaption = Caption
            sID = ID
            sDescription = Description
            myDefaultValues = DefaultValues
            myOperator = [Operator]
            myColumn = Column
            myDisplayColumn = DisplayColumn


            myOpenParentheses = OpenParentheses
            myCloseParentheses = CloseParentheses

            myValuesQuery = ValuesQuery

            mySQLParameters = alSQLParameters

            bSP = bIsSP
            mySPQuery = Query

            myControlType = ControlType
            myParamDisplayMode = ParamDisplayMode
            myConnectionID = ConnectionID
            myPreviewConnection = PreviewConnection
            myIsDropDown = IsDropDown
            myOptionCaptionColumn = DisplayColumn.UniqueColumnAlias
            myOptionValueColumn = Column.UniqueColumnAlias
            myFilteredElementID = FilteredElementID
            myIgnoreTime = IgnoreTime
            myIsPreview = IsPreview
            myOfferAllOption = OfferAllOption
            myDatabaseType = DatabaseType
        End Sub

        ''' <summary>
        ''' Minimal constructor for a parameter that is not asked for; column, connection, values
        ''' query, control type and stored-procedure settings all stay unset.
        ''' </summary>
        Public Sub New(ByVal DataType As Integer, _
          ByVal Caption As String, _
          ByVal ID As String, _
          ByVal Description As String, _
          ByVal DefaultValues() As String, _
          ByVal [Operator] As ahOperator, _
          ByVal IVD As String, _
          ByVal ParamDisplayMode As Byte, _
          ByVal OpenParentheses As String, _
          ByVal CloseParentheses As String, _
          ByVal DatabaseType As ahUtility.DatabaseType)
            bAskParameter = False ' setting this indicates that no ask info is being printed

            myInputValueDelimiter = IVD

            iDataType = DataType

            eDataCategory = ahUtility.GetDataCategory(iDataType)


            sCaption = Caption
            sID = ID
            sDescription = Description
            myDefaultValues = DefaultValues
            myOperator = [Operator]

            myOpenParentheses = OpenParentheses
            myCloseParentheses = CloseParentheses

            myParamDisplayMode = ParamDisplayMode
            myDatabaseType = DatabaseType
        End Sub
        ''' <summary>
        ''' Fills a data-layer element that supplies this parameter's selectable values, from either
        ''' the stored-procedure builder or the plain values query. It throws
        ''' InvalidOperationException when the chosen source is missing.
        ''' </summary>
        Private Sub DefineDataLayer(ByRef eleDataLayer As XmlElement)
            ' Preview runs use the separate preview connection; otherwise the normal connection ID
            ' is written.
            If myIsPreview Then
                eleDataLayer.SetAttribute("ConnectionID", myPreviewConnection)
            Else
                eleDataLayer.SetAttribute("ConnectionID", myConnectionID)
            End If
            eleDataLayer.SetAttribute("HandleQuotesInTokens", "True")
            ' The layer ID is the parameter ID with a "dl" prefix, e.g. ID "p1" gives "dlp1".
            eleDataLayer.SetAttribute("ID", "dl" & sID)

            If bSP Then
                If IsNothing(mySPQuery) Then
                    Throw New System.InvalidOperationException("A stored procedure query must be provided with this runtime parameter.")
                End If
                DefineSPDataLayer(eleDataLayer, mySPQuery)
            Else
                ' VB's = treats Nothing as equal to String.Empty, so a query that was never set is
                ' rejected here too, including for parameters built by the third constructor.
                If myValuesQuery = String.Empty Then Throw New System.InvalidOperationException("A values query must be provided with this runtime parameter.")
                eleDataLayer.SetAttribute("Type", "SQL")
                eleDataLayer.SetAttribute("Source", myValuesQuery)
                ' Adds the SQL parameters to the layer, passing its current first child as the
                ' last argument; that is Nothing when the element had no children before this
                ' call.
                NewReportBuilder.SetDataLayerParameters(eleDataLayer, mySQLParameters, False, True, eleDataLayer.FirstChild)
            End If
        End Sub

        Public ReadOnly Property ID() As String
            Get
                Return sID
            End Get
        End Property

        Public ReadOnly Property ParamDisplayMode() As Byte
            Get
                Return myParamDisplayMode
            End Get
        End Property

        ''' <summary>
        ''' Returns the defaults joined with the input delimiter, e.g. {"A","B"} with "," gives
        ''' "A,B", or an empty string (never Nothing) when there are no defaults.
        ''' </summary>
        Public ReadOnly Property DefaultValues() As String
            Get
                DefaultValues = String.Empty

                If Not IsNothing(myDefaultValues) Then
                    DefaultValues = String.Join(myInputValueDelimiter, myDefaultValues)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Unjoined array, used when individual entries are needed, such as the two ends of a
        ''' BETWEEN range.
        ''' </summary>
        Public ReadOnly Property Defaults() As String()
            Get
                Return myDefaultValues
            End Get
        End Property

        Public ReadOnly Property [Operator]() As ahOperator
            Get
                Return myOperator
            End Get
        End Property

        Public ReadOnly Property ControlType() As String
            Get
                Return myControlType
            End Get
        End Property

        ''' <summary>
        ''' VB's &lt;&gt; treats Nothing as an empty string, so an unset value counts as having no
        ''' parenthesis.
        ''' </summary>
        Public ReadOnly Property HasOpenParentheses() As Boolean
            Get
                Return (myOpenParentheses <> String.Empty)
            End Get
        End Property

        ''' <summary>
        ''' False only for parameters built by the third constructor; every other constructor leaves
        ''' the field's initial True.
        ''' </summary>
        Public ReadOnly Property AskParameter() As Boolean
            Get
                Return bAskParameter
            End Get
        End Property

    End Class

#End Region

    ''' <summary>
    ''' Loads the "Parameters" definition and fills its Parameters division with the input controls.
    ''' It then fills the PrintableParameters division and removes the button row when no parameter
    ''' is asked for. It returns the ParameterSection division. A first pass measures the layout and
    ''' a second pass emits the nodes and default values.
    ''' </summary>
    Private Function RuntimeParametersToXML() As XmlElement
        Dim xmlParamNode As XmlNode
        Dim param As RuntimeParameter
        ' Replaces the shared xmlDoc, so every node created below belongs to the loaded definition
        ' document.
        xmlDoc = New XmlDocument
        xmlDoc = LoadDefinition("Parameters")
        Dim objBreak As XmlElement = xmlDoc.CreateElement("LineBreak")
        Dim xmlParams As XmlElement = xmlDoc.SelectSingleNode("//Division[@ID='Parameters']")
        ' Default request values are written as attributes on a single DefaultRequestParams
        ' element, created and appended to xmlRpt when it does not exist yet.
        Dim defaults As XmlElement = xmlRpt.SelectSingleNode("//DefaultRequestParams")
        If IsNothing(defaults) Then
            defaults = xmlRpt.CreateElement("DefaultRequestParams")
            xmlRpt.AppendChild(defaults)
        End If
        Dim IsFirstParameter As Boolean = True
        Dim iParameterCount As Integer = 1
        Dim HasParentheses As Boolean = False
        Dim HasOpenParentheses As Boolean = False
        ' Largest number of parameters in any one row; a row holds its starting parameter plus
        ' every stacked parameter that follows it.
        Dim iMaxColumns As Integer = 1
        Dim iCurrentColumn As Integer = 1
        Dim bIsInParentheses As Boolean = False
        ' Stays True only while no ask parameter has been rendered; at the end it decides whether
        ' the button row is removed.
        Dim bIsAskParam As Boolean = True

        ' loop through params to calc num rows and max columns
        For Each param In myRuntimeParameters
            ' The first parameter always starts row 1 whatever its mode. Example with modes
            ' 1,2,2,1,2: columns reach 3, the fourth parameter starts row 2 and sets iMaxColumns
            ' to 3, and the last one brings iCurrentColumn to 2.
            If Not IsFirstParameter Then
                If param.ParamDisplayMode = 1 Then
                    iParameterCount += 1

                    If iCurrentColumn > iMaxColumns Then
                        iMaxColumns = iCurrentColumn
                    End If

                    iCurrentColumn = 1
                    ' Marks that the next stacked parameter is the first one after a row start;
                    ' only that parameter is checked for an open parenthesis. Rows started by the
                    ' first parameter never set this mark.
                    bIsInParentheses = True
                Else
                    iCurrentColumn += 1

                    If bIsInParentheses Then
                        If param.HasOpenParentheses Then
                            HasOpenParentheses = True
                        End If
                        bIsInParentheses = False
                    End If
                End If
            End If

            ' HasParentheses covers only row-starting parameters, while HasOpenParentheses covers
            ' the first stacked parameter after a later row start.
            If param.ParamDisplayMode = 1 And param.HasOpenParentheses Then
                HasParentheses = True
            End If

            IsFirstParameter = False
        Next

        ' The last row is never closed inside the loop, so its width is checked here.
        If iCurrentColumn > iMaxColumns Then
            iMaxColumns = iCurrentColumn
        End If

        ' now start to add runtime params

        Dim xmlRows As XmlElement
        Dim xmlParent As XmlElement = Nothing

        Dim j As Integer = 0
        Dim iPs As Integer
        Dim iWidth As Integer

        ' Two or more parameters always make either a second row or a second column, so the table
        ' layout is used whenever there is more than one parameter, or a row-starting parameter
        ' has an open parenthesis.
        If iParameterCount > 1 Or HasParentheses = True Or iCurrentColumn > 1 Then
            ' paramaters will be printed in a table
            xmlRows = xmlDoc.CreateElement("Rows")
            xmlParams.AppendChild(xmlRows)
            IsFirstParameter = True
            xmlParent = Nothing

            For i As Integer = 0 To myRuntimeParameters.Count - 1
                param = myRuntimeParameters(i)
                ' A new Row element is created for the first parameter and for every mode-1
                ' parameter; stacked parameters are appended to the most recent row.
                If IsFirstParameter Or param.ParamDisplayMode = 1 Then
                    ' start a new row for non stacked params
                    xmlParent = xmlDoc.CreateElement("Row")
                    xmlRows.AppendChild(xmlParent)
                    j += 1
                    ' j numbers the rows from 1 and is passed to the XML builders; iPs is reset
                    ' here and stays 1 for every parameter in the table.
                    iPs = 1

                    ' determine span width (ie how many columns will the param span)
                    If iMaxColumns > 2 Then
                        ' With more than two columns, the width is counted per row segment: the
                        ' starting parameter plus the stacked ones that follow it until the next
                        ' mode-1 parameter. With modes 1,2,2,1,2 the first segment is 3 wide and
                        ' the second 2.
                        iWidth = 1
                        ' loop ahead to see if any vertically stacked params are part of the same 'segment'
                        Dim s As Integer = i + 1
                        Dim bDone As Boolean = (s = myRuntimeParameters.Count)

                        While bDone = False
                            Dim p As RuntimeParameter = myRuntimeParameters(s)

                            If p.ParamDisplayMode = 1 Then
                                bDone = True
                            Else
                                iWidth += 1
                                s += 1
                                If s = myRuntimeParameters.Count Then bDone = True
                            End If
                        End While
                    Else
                        ' With one or two columns the width is simply the overall maximum.
                        iWidth = iMaxColumns
                    End If

                    ' now create nodes for the param
                    If param.AskParameter Then
                        ' Row-starting ask parameters always pass True as the first argument and
                        ' use the row-level HasParentheses flag.
                        xmlParamNode = xmlDoc.ImportNode(param.ToXML(True, HasParentheses, j, iPs), True)
                        bIsAskParam = False
                    Else
                        xmlParamNode = xmlDoc.ImportNode(param.ToXMLNonAskParam(True, HasParentheses, j, iPs), True)
                    End If

                Else
                    Dim bHasSpan As Boolean = False

                    ' Stacked parameters pass True only when their segment spans more than one
                    ' column, and they use the stacked-level HasOpenParentheses flag.
                    If iWidth > 1 Then bHasSpan = True

                    If param.AskParameter Then
                        xmlParamNode = xmlDoc.ImportNode(param.ToXML(bHasSpan, HasOpenParentheses, j, iPs), True)
                        bIsAskParam = False
                    Else
                        ' Non-ask parameters get the same arguments whether they start a row or
                        ' are stacked.
                        xmlParamNode = xmlDoc.ImportNode(param.ToXMLNonAskParam(True, HasParentheses, j, iPs), True)
                    End If

                End If

                ' now add created nodes to the document
                For Each xmlChild As XmlNode In xmlParamNode.SelectNodes("*")
                    ' Only the element children of the imported node are moved into the row; the
                    ' wrapper node itself is never added.
                    xmlParent.AppendChild(xmlChild)
                Next

                ' Range operators store their two ends as separate attributes, e.g. ID "p1" gives
                ' "p1A" and "p1B".
                If param.Operator.Syntax = "BETWEEN" Or param.Operator.Syntax = "NOT BETWEEN" Then
                    defaults.SetAttribute(param.ID & "A", param.Defaults(0))
                    defaults.SetAttribute(param.ID & "B", param.Defaults(1))
                Else
                    ' VB's And binds tighter than Or, so the condition reads: (in list or not in
                    ' list) with control "ta", or either data-entry-list operator with any
                    ' control.
                    If (param.Operator.InvariantName.ToLower(System.Globalization.CultureInfo.InvariantCulture()) = "in list" Or _
                        param.Operator.InvariantName.ToLower(System.Globalization.CultureInfo.InvariantCulture()) = "not in list") And _
                        param.ControlType = "ta" Or _
                        (param.Operator.InvariantName.ToLower(System.Globalization.CultureInfo.InvariantCulture()) = "in data entry list" Or _
                        param.Operator.InvariantName.ToLower(System.Globalization.CultureInfo.InvariantCulture()) = "not in data entry list") Then
                        ' Multi-line inputs get one value per line, e.g. "A,B" with "," becomes
                        ' "A" CRLF "B". The delimiter used here is the outer class's field, not
                        ' the parameter's.
                        defaults.SetAttribute(param.ID, param.DefaultValues.Replace(myInputValueDelimiter, vbCrLf))
                    ElseIf Not IsNothing(param.DefaultValues) Then
                        ' The DefaultValues property never returns Nothing, so this attribute is
                        ' always written, possibly as an empty string.
                        defaults.SetAttribute(param.ID, param.DefaultValues)
                    End If
                End If

                IsFirstParameter = False
            Next
        Else
            ' single filter, not in table, so no rows/row nodes needed
            IsFirstParameter = True

            ' Reached only with at most one parameter and no row-starting parenthesis, so this
            ' loop runs zero or one time.
            For Each param In myRuntimeParameters
                If param.AskParameter Then
                    ' Here j is still 0 and iPs has its default of 0, because the table branch
                    ' that assigns them did not run.
                    xmlParamNode = xmlDoc.ImportNode(param.ToXML(False, False, j, iPs), True)
                    bIsAskParam = False
                Else
                    xmlParamNode = xmlDoc.ImportNode(param.ToXMLNonAskParam(False, False, j, iPs), True)
                End If

                For Each xmlChild As XmlNode In xmlParamNode.SelectNodes("*")
                    xmlParams.AppendChild(xmlChild)
                Next

                If param.Operator.Syntax = "BETWEEN" Or param.Operator.Syntax = "NOT BETWEEN" Then
                    defaults.SetAttribute(param.ID & "A", param.Defaults(0))
                    defaults.SetAttribute(param.ID & "B", param.Defaults(1))
                Else
                    If (param.Operator.InvariantName.ToLower(System.Globalization.CultureInfo.InvariantCulture()) = "in list" Or _
                        param.Operator.InvariantName.ToLower(System.Globalization.CultureInfo.InvariantCulture()) = "not in list") And _
                        param.ControlType = "ta" Or _
                        (param.Operator.InvariantName.ToLower(System.Globalization.CultureInfo.InvariantCulture()) = "in data entry list" Or _
                        param.Operator.InvariantName.ToLower(System.Globalization.CultureInfo.InvariantCulture()) = "not in data entry list") Then
                        defaults.SetAttribute(param.ID, param.DefaultValues.Replace(myInputValueDelimiter, vbCrLf))
                    ElseIf Not IsNothing(param.DefaultValues) Then
                        If param.ControlType <> "cb" Then
                            defaults.SetAttribute(param.ID, param.DefaultValues)
                        Else
                            ' Unlike the table branch, a single "cb" parameter gets no default
                            ' attribute; the parameter object is added to myLocalParameters
                            ' instead.
                            myLocalParameters.Add(param)
                        End If

                    End If
                End If

                IsFirstParameter = False
            Next

            ' A line break follows the single parameter only when one was actually emitted.
            If IsFirstParameter = False Then xmlParams.AppendChild(objBreak.Clone)
        End If


        Dim xmlPrintableParameters As XmlElement = xmlDoc.SelectSingleNode("//Division[@ID='PrintableParameters']")
        Dim xmlPrintableParametersColumn As XmlElement = xmlDoc.SelectSingleNode("//Column[@ID='cPrintableParameters']")
        Dim xmlRowspanholder As XmlElement = xmlDoc.SelectSingleNode("//Division[@ID='RowSpanHolder']")

        ' Add the Printable Parameters
        Dim intRowsNeeded As Integer = 2

        j += 10

        For Each param In myRuntimeParameters
            ' Every parameter, asked or not, gets a printable entry followed by a line break.
            Dim xmlPrintableParameter As XmlNode = xmlDoc.ImportNode(param.ToPrintableXML(), True)
            xmlPrintableParameters.AppendChild(xmlPrintableParameter)
            xmlPrintableParameters.AppendChild(objBreak.Clone)

            j += 1
            intRowsNeeded += 1
        Next

        ' intRowsNeeded is 2 plus the parameter count. For example, three parameters give a
        ' RowSpan of "5" and the loop from 3 down to 0 adds four breaks to RowSpanHolder.
        If (Not IsNothing(xmlPrintableParametersColumn)) AndAlso intRowsNeeded > 2 Then
            xmlPrintableParametersColumn.SetAttribute("RowSpan", intRowsNeeded.ToString())

            For intLinebreakCount As Integer = intRowsNeeded - 2 To 0 Step -1
                xmlRowspanholder.AppendChild(objBreak.Clone)
            Next
        End If

        ' When no ask parameter was rendered, there is nothing to submit, so the RowButtons row is
        ' taken out of the ReportFilter rows if it exists.
        If bIsAskParam Then
            ' determine if there are ask params, if not remove button row
            Dim xmlReportFilter As XmlElement = xmlDoc.SelectSingleNode("//*/Rows[@ID='ReportFilter']")

            If Not IsNothing(xmlReportFilter) Then
                Dim xmlButtonRow As XmlElement = xmlReportFilter.SelectSingleNode("Row[@ID='RowButtons']")
                If Not IsNothing(xmlButtonRow) Then xmlReportFilter.RemoveChild(xmlButtonRow)
            End If
        End If

        ' The caller receives the ParameterSection division from the loaded definition, not the
        ' whole document.
        RuntimeParametersToXML = xmlDoc.SelectSingleNode("//*/Division[@ID='ParameterSection']")
    End Function
    ''' <summary>
    ''' Sets the attribute on every element whose ahFeature attribute equals Feature, matched
    ''' exactly as written inside a quoted XPath literal.
    ''' </summary>
    Private Sub subSetFeatureAttribute(ByRef xmlDefinition As XmlDocument, ByVal Feature As String, ByVal Attribute As String, ByVal Value As String)
        For Each element As XmlElement In xmlDefinition.SelectNodes("//*[@ahFeature='" & Feature & "']")
            element.SetAttribute(Attribute, Value)
        Next
    End Sub
    ''' <summary>
    ''' Root element name depends only on whether the current report's metadata marks it as mobile.
    ''' </summary>
    Private Function GetRootElementName() As String
        If Metadata.IsMobileReport Then
            GetRootElementName = "MobileReport"
        Else
            GetRootElementName = "Report"
        End If
    End Function
    ''' <summary>
    ''' A linked report is accepted only when it is the same kind (mobile or not) as the current
    ''' report. IDs of 0 or below are always accepted without a lookup. For example, a mobile report
    ''' linking to a non-mobile report 17 gives False.
    ''' </summary>
    Private Function IsLinkValid(ByRef DBInfo As ahMetadata, ByVal ReportID As Integer) As Boolean
        If ReportID > 0 Then
            If Metadata.IsMobileReport Then
                If Not DBInfo.IsMobileReport(ReportID) Then Return False
            ElseIf DBInfo.IsMobileReport(ReportID) Then
                Return False
            End If
        End If
        Return True
    End Function
    Private Sub AddQuickTip(ByRef Chart As ngChart, ByRef eleChart As XmlElement)
        ' Only a Quicktip that is a direct child of this chart is removed, not one belonging to
        ' another chart.
        Dim eleQuickTip As XmlNode = eleChart.SelectSingleNode("Quicktip")
        If Not IsNothing(eleQuickTip) Then
            eleQuickTip.RemoveAll()
            eleQuickTip.ParentNode.RemoveChild(eleQuickTip)
        End If

        ' Rows are gathered first and turned into XML afterwards, so their order is label first,
        ' then data.
        Dim QuickTip As New QuickTip()

        ' add label
        If Chart.LabelColumn IsNot Nothing Then
            Dim Row As New QuickTipRow()
            Row.Caption = Chart.LabelColumn.ColLabel
            Row.ID = "qt" & Chart.LabelColumn.ColLabel
            Row.Value = Chart.LabelColumn.UniqueColumnAlias
            Row.Format = Chart.LabelColumn.DefaultFormat
            QuickTip.QuickTipRows.Add(Row)
        End If

        ' add data
        Dim GroupFilterDataNode As XmlElement = CType(CType(eleChart.SelectSingleNode("DataLayer"), XmlElement).SelectSingleNode("GroupFilter"), XmlElement)
        ' Inside the chart's DataLayer, which must exist or the lookup above fails, a GroupFilter
        ' decides the data row. With a GroupAggregateColumn the row shows the "grpDataCol" value.
        ' With a GroupFilter but no aggregate column, no data row is added at all.
        If GroupFilterDataNode IsNot Nothing Then
            If CType(GroupFilterDataNode.SelectSingleNode("GroupAggregateColumn"), XmlElement) IsNot Nothing Then
                Dim Row As New QuickTipRow()
                Row.Caption = Chart.DataColumn.ColLabel
                Row.ID = "qt" & Chart.DataColumn.ColLabel
                Row.Value = "grpDataCol"
                Row.Format = Chart.DataColumn.DefaultFormat
                QuickTip.QuickTipRows.Add(Row)
            End If
        ElseIf Chart.DataColumn IsNot Nothing Then
            Dim Row As New QuickTipRow()
            Row.Caption = Chart.DataColumn.ColLabel
            Row.ID = "qt" & Chart.DataColumn.ColLabel
            Row.Value = Chart.DataColumn.UniqueColumnAlias
            Row.Format = Chart.DataColumn.DefaultFormat
            QuickTip.QuickTipRows.Add(Row)
        End If

        ' actually draw the quick tip now
        Dim eleQuickTipNode As XmlElement = xmlDoc.CreateElement("Quicktip")
        ' Nodes are created through xmlDoc, so eleChart must belong to xmlDoc or the final
        ' AppendChild throws ArgumentException.
        eleQuickTipNode.SetAttribute("ID", "qt" & Chart.ID)

        For Each TipRow As QuickTipRow In QuickTip.QuickTipRows
            Dim eleQuickTipRow As XmlElement = xmlDoc.CreateElement("QuicktipRow")
            eleQuickTipRow.SetAttribute("ID", TipRow.ID)
            eleQuickTipRow.SetAttribute("Caption", TipRow.Caption & ": ")
            eleQuickTipRow.SetAttribute("Format", TipRow.Format)
            ' Each value is written as a "@Chart.<column>~" token naming the column alias, e.g.
            ' alias "Sales1" gives "@Chart.Sales1~".
            eleQuickTipRow.SetAttribute("Value", "@Chart." & TipRow.Value & "~")
            eleQuickTipNode.AppendChild(eleQuickTipRow)
        Next

        eleChart.AppendChild(eleQuickTipNode)

    End Sub
    ''' <summary>
    ''' Switches a data layer between the ActiveSQL and SQL types and records which one was chosen
    ''' in the SetDLType attribute as "True" or "False".
    ''' </summary>
    Private Sub UpdateDataLayerType(ByRef xmlElement As XmlElement, ByVal bIsActiveSQL As Boolean)
        If bIsActiveSQL Then
            xmlElement.SetAttribute("Type", "ActiveSQL")
            xmlElement.SetAttribute("SetDLType", "True")
        Else
            xmlElement.SetAttribute("Type", "SQL")
            xmlElement.SetAttribute("SetDLType", "False")
        End If
    End Sub
End Class
