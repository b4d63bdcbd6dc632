' Turns a report's parameter collection into runtime prompt parameters, and also holds small
' helpers for preview connections, preview row limits, XML title rows and aggregate names.
' AddAskParameters reads mySettings, so it calls InitiateMySettings before anything else. It then
' makes two passes over params. The first pass decides whether grouping parentheses are emitted.
' The second pass builds, for each parameter, a leading operator, the parentheses derived from
' Level values and a caption, and appends RuntimeParameter objects to myRuntimeParameters.
' Cascading-list operators are expanded through DBInfo's filter chain, giving one extra runtime
' parameter per intermediate level before the prompt itself.
Imports System.Xml

Partial Public Class NewReportBuilder

#Region "Member Variables"

#End Region

#Region "Params"

    ''' <summary>
    ''' params is only enumerated and indexed, never reassigned. DBInfo supplies the cascading
    ''' filter chain, column details and dropdown queries. Query building for ordinary lists goes
    ''' through Me.Metadata instead.
    ''' </summary>
    Private Sub AddAskParameters(ByRef params As ngParameterCollection, ByRef DBInfo As ahMetadata)
        ' Must run before mySettings.ShowNonAskParams is read, both in the parentheses decision
        ' below and in the non-ask branch near the end.
        InitiateMySettings()
        Dim param As ngParameter
        ' Nothing in this method changes this flag, so the non-ask display test later depends only
        ' on ShowNonAskParams.
        Dim fullNonAsksAdded As Boolean = True
        Dim shouldAddNonAsksFull As Boolean = True
        Dim hasNonAsks As Boolean = False
        Dim hasAsks As Boolean = False
        Dim iHasMultilevelParamsFull As Boolean = False

        ' First pass: records whether there are ask and non-ask parameters and whether any ask
        ' parameter is nested (Level > 0).
        For Each param In params
            'added level checking for multilevel parameters
            If param.Ask = True Then
                hasAsks = True
                If param.Level > 0 Then
                    iHasMultilevelParamsFull = True
                End If
            Else
                hasNonAsks = True
            End If
        Next

        ' Parentheses are suppressed for every parameter only when non-ask parameters are hidden
        ' and the collection mixes asks, non-asks and at least one nested ask. In every other case
        ' shouldAddNonAsksFull stays True.
        If mySettings.ShowNonAskParams = False Then
            If hasAsks = True And hasNonAsks = True And iHasMultilevelParamsFull = True Then
                shouldAddNonAsksFull = False
            End If
        End If

        Dim parameterCaption As String = String.Empty
        Dim strParamValue As String
        Dim parameterLabel As String
        Dim parameterValue() As String
        Dim operatorDescription As String
        Dim paramDataType As Integer
        ' Stays True until some parameter actually adds a runtime parameter, so the first visible
        ' prompt gets no leading operator.
        Dim blnFirstPrompt As Boolean = True

        For Each param In params
            Dim strShowModes As String = String.Empty
            ' Count snapshot compared at the end of the loop. A parameter that adds nothing, such
            ' as a hidden non-ask or a skipped cascade, does not use up the first-prompt slot.
            Dim iPromptsBefore As Integer = Me.myRuntimeParameters.Count

            If Not (blnFirstPrompt) Then
                ' Every prompt after the first is prefixed with its own BitCmd and a space.
                strShowModes = strShowModes & param.BitCmd & " "
            Else
                'the first prompt gets no operator in front of it
            End If

            Dim iLastParam As Integer = params.Count - 1
            ' Used as the parameter's position, not a level: it is compared with Count - 1 and
            ' used to read the next parameter's Level.
            Dim iCurParamLevel As Integer = params.FindIndex(param.ID)

            Dim paramLev, paramLevCount As Integer
            If shouldAddNonAsksFull = True Then
                'add opening parentheses to the front of the statement
                If iCurParamLevel = 0 And param.Level > 0 Then
                    For paramLev = 1 To param.Level
                        strShowModes = strShowModes & " ( "
                    Next
                End If
                ' Opens one parenthesis for each level the next parameter goes deeper. Current
                ' Level 1 and next Level 3 loop 1 to 2, giving two " ( ". If the next level is not
                ' higher, the loop runs zero times.
                If iCurParamLevel < iLastParam Then
                    For paramLev = param.Level To params(iCurParamLevel + 1).Level - 1
                        strShowModes = strShowModes & " ( "
                    Next
                End If
            End If

            Dim endParatheses As String = String.Empty
            If shouldAddNonAsksFull = True Then
                If iCurParamLevel < iLastParam Then
                    ' Closes one parenthesis for each level the next parameter climbs back.
                    ' Current 2 and next 0 loop 1 to 2, giving two " ) ". The last parameter
                    ' closes all of its levels. For Levels 1, 2, 0, the first parameter opens two,
                    ' the second closes two and the third adds none.
                    For paramLevCount = params(iCurParamLevel + 1).Level + 1 To param.Level   'add the closing parentheses needed
                        endParatheses = endParatheses & " ) "
                    Next
                Else
                    For paramLevCount = 0 To param.Level - 1
                        endParatheses = endParatheses & " ) "
                    Next
                End If
            End If

            ' Fixed parameters take their label, operator and data type from the bound column. All
            ' others use their friendly name, their own data type and a fixed "Equal to" operator.
            If param.ParamType = ngParameter.ParameterType.Fixed Then
                parameterLabel = param.Column.ColumnLabel
                operatorDescription = param.Operator.InvariantName
                paramDataType = param.Column.DataType
            Else
                parameterLabel = param.ParamFriendlyName
                operatorDescription = "Equal to"
                paramDataType = param.ParamDataType
            End If

            Dim strCascadePreListCaption As String = String.Empty
            Dim cascadeParam As ahCascadeParameter = Nothing
            Dim compareString As String = String.Empty

            ' Builds strCascadePreListCaption, which becomes the default caption of an ask prompt
            ' and the caption of a shown non-ask parameter. A non-Fixed parameter always lands in
            ' Case Else, for example "Region equal to ".
            Select Case operatorDescription.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Case "in list"
                    strCascadePreListCaption = parameterLabel & " in list "
                Case "not in list"
                    strCascadePreListCaption = parameterLabel & " not in list "
                Case "in cascading list", "not in cascading list"
                    Dim dataTbl As Data.DataTable
                    Dim strCascadingListValue As ngParamValue
                    ' The first stored value is used as the key of the filter chain whose rows
                    ' define the cascade levels.
                    strCascadingListValue = param.Values(0)
                    dataTbl = DBInfo.GetFilterChain(strCascadingListValue.Value)
                    ' With no rows, cascadeParam stays Nothing and the caption stays empty. The
                    ' cascading dropdown branches below then skip this parameter with Continue
                    ' For.
                    If dataTbl.Rows.Count > 0 Then
                        Dim operat As New ahOperators
                        Dim objOprParam As ahOperator = operat("equal to")
                        Dim cascadeParamCol As New ArrayList
                        Dim dRow As DataRow
                        Dim column As AHDataSourceColumn

                        ' Each chain row becomes one ahCascadeParameter, kept in the order the
                        ' rows are returned; FilterOrder is stored but not used to sort here.
                        For Each dRow In dataTbl.Rows
                            'assign data row values to the object
                            cascadeParam = New ahCascadeParameter
                            cascadeParam.ID = dRow("FilterDetailID")
                            ' A null FilterColumnID leaves FilterColumn unset on that level.
                            If Not TypeOf (dRow("FilterColumnID")) Is System.DBNull Then
                                column = New AHDataSourceColumn
                                column = DBInfo.GetColumnDetailsWithObject(dRow("FilterColumnID"))
                                cascadeParam.FilterColumn = column
                            End If

                            column = New AHDataSourceColumn
                            column = DBInfo.GetColumnDetailsWithObject(dRow("DisplayColumnID"))
                            cascadeParam.DisplayColumn = column

                            column = New AHDataSourceColumn
                            column = DBInfo.GetColumnDetailsWithObject(dRow("ValueColumnID"))
                            cascadeParam.ValueColumn = column

                            cascadeParam.Order = dRow("FilterOrder")

                            ' The first level gets an empty CompareTo. Each later level gets
                            ' "@Request.<previous level's RuntimeParameterName>~", set just below,
                            ' which links its dropdown query to the previous level's choice.
                            cascadeParam.CompareTo = compareString
                            cascadeParamCol.Add(cascadeParam)

                            compareString = "@Request." & cascadeParam.RuntimeParameterName & "~"
                        Next

                        'add runtime parameters for all except the last one of the cascade list
                        Dim i As Int32
                        ' Adds runtime parameters for every level except the last. After the loop
                        ' completes, i equals Count - 1, including when there is a single row and
                        ' the loop body never runs. For example, 3 rows run i = 0 and 1 and leave
                        ' i = 2.
                        For i = 0 To cascadeParamCol.Count - 2 Step 1
                            cascadeParam = CType(cascadeParamCol(i), ahCascadeParameter)
                            Dim sqlList As New ArrayList
                            Dim sqlStr As String = ""
                            Dim bIsSP As Boolean = False
                            Dim cDatabase As DatabaseConnection = cascadeParam.ValueColumn.ParentObject.Database
                            Dim spbuilderCascade As ahSPBuilder

                            ' A column whose parent object type is "SP" gets an ahSPBuilder and an
                            ' empty SQL string. Any other column gets query text from
                            ' GetDropdownQuery, which is also handed sqlList.
                            If cascadeParam.ValueColumn.ParentObject.ObjectType = "SP" Then
                                bIsSP = True
                                spbuilderCascade = DBInfo.GetSPDropdownQuery(cDatabase, False, cascadeParam.ValueColumn, cascadeParam.DisplayColumn, cascadeParam.FilterColumn, cascadeParam.CompareTo)
                            Else
                                Dim Query As String
                                bIsSP = False
                                Query = DBInfo.GetDropdownQuery(cDatabase, False, cascadeParam.ValueColumn, cascadeParam.DisplayColumn, cascadeParam.FilterColumn, cascadeParam.CompareTo, sqlList)
                                sqlStr = Query
                            End If

                            ' The initial value is "-1", or a date literal when the value column
                            ' falls in the DateTime category.
                            ReDim parameterValue(0)
                            parameterValue(0) = "-1"

                            If ahUtility.GetDataCategory(CType(cascadeParam.ValueColumn.DataType, Integer)) = ahUtility.DataCategory.DateTime Then
                                parameterValue(0) = "1753-01-01"
                            End If

                            Dim fullCascListParams As New ArrayList
                            'symbolic dropdown value
                            Dim j As Integer

                            ' Lists the runtime names of the remaining intermediate levels after
                            ' this one, then the main parameter's name. With 4 levels and i = 0,
                            ' that gives "<level1>,<level2>,<param>". The last level's own name is
                            ' left out because the main prompt stands in for it.
                            For j = i + 1 To cascadeParamCol.Count - 2
                                Dim cParam As ahCascadeParameter = cascadeParamCol(j)
                                fullCascListParams.Add(cParam.RuntimeParameterName)
                            Next
                            fullCascListParams.Add(param.RuntimeParameterName)

                            Dim symbolicName As String = String.Join(",", fullCascListParams.ToArray(GetType(String)))
                            ' The level caption defaults to the display column label. It is
                            ' replaced by a non-empty FilterLevelCaption bound to that display
                            ' column's ColID in CascadeFilterBinding.
                            Dim cascadeFltLevel As String = cascadeParam.DisplayColumn.ColumnLabel
                            If Not IsNothing(param.CascadeFilterBinding) Then
                                If param.CascadeFilterBinding.ContainsKey(cascadeParam.DisplayColumn.ColID) Then
                                    Dim CascadeFltCap As String = param.CascadeFilterBinding(cascadeParam.DisplayColumn.ColID).FilterLevelCaption
                                    If Not String.IsNullOrEmpty(CascadeFltCap) Then
                                        cascadeFltLevel = CascadeFltCap
                                    End If
                                End If
                            End If

                            ' Intermediate levels always use the "equal to" operator and the "dd"
                            ' control type. They also pass True plus the symbolic name, unlike the
                            ' main prompt built later.
                            Dim rParam As New RuntimeParameter(cascadeFltLevel, cascadeParam.RuntimeParameterName, cascadeParam.DisplayColumn.ColumnLabel, parameterValue, objOprParam, cascadeParam.ValueColumn, cascadeParam.DisplayColumn, sqlStr,
                                                               sqlList, cDatabase.ID, Me.GetPreviewConnectionID(cDatabase), True, symbolicName, Me.myInputValueDelimiter, "dd", param.ParamDisplayMode, strShowModes, endParatheses, param.IgnoreTime, myIsPreview, param.OfferAllOption, cDatabase.DatabaseType, bIsSP, spbuilderCascade)
                            Me.myRuntimeParameters.Add(rParam)
                        Next

                        'the last level of the cascade list
                        cascadeParam = CType(cascadeParamCol(i), ahCascadeParameter)
                        ' The cascade caption reads "in list" or "not in list", matching the
                        ' operator.
                        If operatorDescription.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "in cascading list" Then
                            strCascadePreListCaption = parameterLabel & " in list "
                        Else
                            strCascadePreListCaption = parameterLabel & " not in list "
                        End If
                    End If
                Case Else
                    strCascadePreListCaption = parameterLabel & " " & operatorDescription.ToLower(System.Globalization.CultureInfo.InvariantCulture) & " "
            End Select

            ' Ask parameters become prompts. An empty Caption falls back to the operator caption
            ' built above.
            If param.Ask = True Then

                'Using prompt fields
                '**********************************************

                parameterCaption = param.Caption
                If parameterCaption = String.Empty Then
                    parameterCaption = strCascadePreListCaption
                End If

                strParamValue = param.RuntimeParameterName

                ' Copies the stored values as strings. An empty Values gives ReDim(-1), an empty
                ' array.
                ReDim parameterValue(param.Values.Count - 1)
                ahUtility.CopyToString(param.Values, parameterValue)

                ' The first group of control types gets a runtime parameter with no list query,
                ' using the parameter's data type as the display mode and the primary object's
                ' database type.
                Select Case param.ControlType
                    Case "tb", "nb", "db", "ta", "cb"
                        Dim paramDisplayMode As Integer
                        paramDisplayMode = paramDataType

                        Dim parameterKey As New RuntimeParameter(paramDisplayMode, parameterCaption, strParamValue, parameterLabel, parameterValue, param.Operator, param.Column, "", Nothing, "", "", False, "", "", "", myInputValueDelimiter, param.ControlType, param.ParamDisplayMode, strShowModes, endParatheses, param.IgnoreTime, myIsPreview, param.OfferAllOption, Metadata.PrimaryObject.Database.DatabaseType, False, Nothing)
                        myRuntimeParameters.Add(parameterKey)
                    ' For the dropdown-style types, cascading operators take the last level's
                    ' value and display columns and its database. Any other operator lists values
                    ' of param.Column through Metadata.
                    Case "dd", "ml", "sl"
                        'Dropdown
                        Select Case param.Operator.InvariantName.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                            Case "in cascading list", "not in cascading list"
                                ' The filter chain had no rows, so no prompt is added; the
                                ' first-prompt check at the end of the loop is skipped as well.
                                If IsNothing(cascadeParam) Then
                                    Continue For
                                End If
                                Dim SqlList As New ArrayList
                                Dim sSQLStrSkipped As String = ""
                                Dim bIsSP2 As Boolean = False

                                Dim cDatabase As DatabaseConnection = cascadeParam.ValueColumn.ParentObject.Database
                                Dim spbuilderCascade As ahSPBuilder

                                If cascadeParam.ValueColumn.ParentObject.ObjectType = "SP" Then
                                    bIsSP2 = True
                                    spbuilderCascade = DBInfo.GetSPDropdownQuery(cDatabase, False, cascadeParam.ValueColumn, cascadeParam.DisplayColumn, cascadeParam.FilterColumn, cascadeParam.CompareTo)
                                Else
                                    bIsSP2 = False
                                    Dim Query As String
                                    Query = DBInfo.GetDropdownQuery(cDatabase, False, cascadeParam.ValueColumn, cascadeParam.DisplayColumn, cascadeParam.FilterColumn, cascadeParam.CompareTo, SqlList)
                                    sSQLStrSkipped = Query
                                End If

                                ' Discards the values copied above and uses the single "-1" or
                                ' date placeholder, as the intermediate levels do.
                                ReDim parameterValue(0)
                                parameterValue(0) = "-1"
                                Dim strValueDataType As ahUtility.DataCategory = ahUtility.GetDataCategory(CType(cascadeParam.ValueColumn.DataType, Integer))
                                If (strValueDataType = ahUtility.DataCategory.DateTime) Then
                                    parameterValue(0) = "1753-01-01"
                                End If

                                Dim rParam2 As New RuntimeParameter(parameterCaption, strParamValue, parameterLabel, parameterValue, param.Operator, cascadeParam.ValueColumn, cascadeParam.DisplayColumn, sSQLStrSkipped, SqlList, cDatabase.ID, Me.GetPreviewConnectionID(cDatabase), False, "", myInputValueDelimiter, param.ControlType, param.ParamDisplayMode, strShowModes, endParatheses, param.IgnoreTime, myIsPreview, param.OfferAllOption, cDatabase.DatabaseType, bIsSP2, spbuilderCascade)
                                Me.myRuntimeParameters.Add(rParam2)
                            Case Else
                                Dim dataListColumn As AHDataSourceColumn = param.Column
                                Dim sList As New ArrayList
                                Dim sSQLStrSkipped As String = ""
                                Dim bIsSP As Boolean = False
                                Dim spbuilder As ahSPBuilder
                                If dataListColumn.ParentObject.ObjectType = "SP" Then
                                    bIsSP = True
                                    spbuilder = Me.Metadata.GetSPQuery2(dataListColumn, True, False, param.IgnoreTime, True)
                                Else
                                    bIsSP = False
                                    sSQLStrSkipped = Me.Metadata.GetQuery2(dataListColumn, True, False, param.IgnoreTime, True, sList)
                                End If

                                Dim parameterR As New RuntimeParameter(paramDataType, parameterCaption, strParamValue, parameterLabel, parameterValue, param.Operator, param.Column, sSQLStrSkipped, sList, dataListColumn.ParentObject.Database.ID, Me.GetPreviewConnectionID(dataListColumn.ParentObject.Database), False, "", "", "", Me.myInputValueDelimiter, param.ControlType, param.ParamDisplayMode, strShowModes, endParatheses, param.IgnoreTime, Me.myIsPreview, param.OfferAllOption, dataListColumn.ParentObject.Database.DatabaseType, bIsSP, spbuilder)
                                Me.myRuntimeParameters.Add(parameterR)
                        End Select

                    ' Remaining control types are split by operator: list operators get a
                    ' value-list query, cascading operators get the last level's query, and
                    ' anything else gets no query.
                    Case Else

                        Select Case param.Operator.InvariantName.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                            Case "in list", "not in list"

                                Dim dataListColumn As AHDataSourceColumn = param.Column
                                Dim sList As New ArrayList
                                Dim sSQLStrSkipped As String = ""
                                Dim bIsSP As Boolean = False
                                Dim spbuilder As ahSPBuilder

                                If dataListColumn.ParentObject.ObjectType = "SP" Then
                                    bIsSP = True
                                    spbuilder = Me.Metadata.GetSPQuery2(dataListColumn, True, False, param.IgnoreTime, True)
                                Else
                                    bIsSP = False
                                    sSQLStrSkipped = Me.Metadata.GetQuery2(dataListColumn, True, False, param.IgnoreTime, True, sList)
                                End If

                                Dim parameterR As New RuntimeParameter(paramDataType, parameterCaption, strParamValue, parameterLabel, parameterValue, param.Operator, param.Column, sSQLStrSkipped, sList, dataListColumn.ParentObject.Database.ID, Me.GetPreviewConnectionID(dataListColumn.ParentObject.Database), False, "", "", "", Me.myInputValueDelimiter, param.ControlType, param.ParamDisplayMode, strShowModes, endParatheses, param.IgnoreTime, Me.myIsPreview, param.OfferAllOption, dataListColumn.ParentObject.Database.DatabaseType, bIsSP, spbuilder)
                                Me.myRuntimeParameters.Add(parameterR)
                            Case "in cascading list", "not in cascading list"
                                If IsNothing(cascadeParam) Then
                                    Continue For
                                End If
                                Dim sList As New ArrayList
                                Dim sSQLStrSkipped As String = ""
                                Dim bIsSP As Boolean = False
                                Dim cDatabase As DatabaseConnection = cascadeParam.ValueColumn.ParentObject.Database
                                Dim spbuilder As ahSPBuilder
                                If cascadeParam.ValueColumn.ParentObject.ObjectType = "SP" Then
                                    bIsSP = True
                                    spbuilder = DBInfo.GetSPDropdownQuery(cDatabase, False, cascadeParam.ValueColumn, cascadeParam.DisplayColumn, cascadeParam.FilterColumn, cascadeParam.CompareTo)
                                Else
                                    bIsSP = False
                                    Dim Query As String
                                    Query = DBInfo.GetDropdownQuery(cDatabase, False, cascadeParam.ValueColumn, cascadeParam.DisplayColumn, cascadeParam.FilterColumn, cascadeParam.CompareTo, sList)
                                    sSQLStrSkipped = Query
                                End If

                                ReDim parameterValue(0)
                                parameterValue(0) = "-1"
                                Dim strValueDataType As ahUtility.DataCategory = ahUtility.GetDataCategory(CType(cascadeParam.ValueColumn.DataType, Integer))
                                If (strValueDataType = ahUtility.DataCategory.DateTime) Then
                                    parameterValue(0) = "1753-01-01"
                                End If
                                ' Unlike the dropdown cascade branch, this passes paramDataType
                                ' and param.Column, plus the display and value columns'
                                ' UniqueColumnAlias.
                                Dim parameterR As New RuntimeParameter(paramDataType, parameterCaption, strParamValue, parameterLabel, parameterValue, param.Operator, param.Column, sSQLStrSkipped, sList, cDatabase.ID, Me.GetPreviewConnectionID(cDatabase), False, cascadeParam.DisplayColumn.UniqueColumnAlias, cascadeParam.ValueColumn.UniqueColumnAlias, "", Me.myInputValueDelimiter, param.ControlType, param.ParamDisplayMode, strShowModes, endParatheses, param.IgnoreTime, Me.myIsPreview, param.OfferAllOption, cDatabase.DatabaseType, bIsSP, spbuilder)
                                Me.myRuntimeParameters.Add(parameterR)

                            Case Else

                                Dim parameterR As New RuntimeParameter(paramDataType, parameterCaption, strParamValue, parameterLabel, parameterValue, param.Operator, param.Column, "", Nothing, "", "", False, "", "", "", Me.myInputValueDelimiter, param.ControlType, param.ParamDisplayMode, strShowModes, endParatheses, param.IgnoreTime, Me.myIsPreview, param.OfferAllOption, Me.Metadata.PrimaryObject.Database.DatabaseType, False, Nothing)
                                Me.myRuntimeParameters.Add(parameterR)
                        End Select
                End Select

            Else

                'Not using prompt fields
                '**********************************************

                ReDim parameterValue(param.Values.Count - 1)
                ' Non-ask parameters always register their values as fixed defaults. A visible
                ' runtime parameter is added only when ShowNonAskParams is on.
                ahUtility.CopyToString(param.Values, parameterValue)

                AddFixedParameterDefaultValues(param.RuntimeParameterName, parameterValue, param.Operator)
                If mySettings.ShowNonAskParams = True And fullNonAsksAdded = True Then
                    strParamValue = param.RuntimeParameterName

                    ' Uses the shorter constructor with the operator caption, for example "Region
                    ' in list ", and the primary object's database type.
                    Dim parameterR As New RuntimeParameter(paramDataType, strCascadePreListCaption, strParamValue, parameterLabel, parameterValue, param.Operator, myInputValueDelimiter, param.ParamDisplayMode, strShowModes, endParatheses, Me.Metadata.PrimaryObject.Database.DatabaseType)
                    Me.myRuntimeParameters.Add(parameterR)
                End If

            End If
            ' Only a parameter that added at least one runtime parameter ends the first-prompt
            ' state.
            If Me.myRuntimeParameters.Count > iPromptsBefore Then
                blnFirstPrompt = False
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the connection's own ID as a string, or PreviewAttribute when PreviewMethod is
    ''' "AltDB". Any other method leaves the ID unchanged.
    ''' </summary>
    Private Function GetPreviewConnectionID(ByRef dbConn As DatabaseConnection) As String
        ' assume the preview does not change the connection
        Dim sDbId As String = dbConn.ID.ToString
        ' looking for the preview method
        Dim sPreviewMethod As String = dbConn.PreviewMethod

        Select Case sPreviewMethod
            Case "AltDB"
                ' use the alternate database for the preview
                sDbId = dbConn.PreviewAttribute
            Case Else
                ' do nothing
        End Select

        Return sDbId
    End Function

    ''' <summary>
    ''' Returns 0 for no limit, or PreviewAttribute as an integer when PreviewMethod is "LimitRow".
    ''' CInt throws if that attribute is not numeric.
    ''' </summary>
    Private Function GetPreviewRowLimit(ByRef dbConn As DatabaseConnection) As Integer
        ' assume there is no restriction
        Dim iRowLimit As Integer = 0
        ' looking for the restriction
        Dim sPreviewMethod As String = dbConn.PreviewMethod

        Select Case sPreviewMethod
            Case "LimitRow"
                iRowLimit = CInt(dbConn.PreviewAttribute)
            Case Else
                ' do nothing
        End Select

        Return iRowLimit
    End Function

    ''' <summary>
    ''' Appends Rows (width 100 %) &gt; Row &gt; Column &gt; Label under eleReportBody, with the
    ''' title as the label caption. Elements are created from xmlRpt, so eleReportBody must belong
    ''' to that document.
    ''' </summary>
    Private Sub DefineContentTitle(ByVal sTitle As String, ByVal sShowModes As String, ByRef eleReportBody As System.Xml.XmlElement)
        Dim eleRows As XmlElement
        Dim eleRow As XmlElement
        Dim eleContentTitle As XmlElement

        eleRows = eleReportBody.AppendChild(xmlRpt.CreateElement("Rows"))
        eleRows.SetAttribute("Width", "100")
        eleRows.SetAttribute("WidthScale", "%")

        eleRow = eleRows.AppendChild(xmlRpt.CreateElement("Row"))

        ' ShowModes is written only when non-empty, so a title row with no modes carries no such
        ' attribute.
        If Not String.IsNullOrEmpty(sShowModes) Then
            eleRow.SetAttribute("ShowModes", sShowModes)
        End If

        eleContentTitle = eleRow.AppendChild(xmlRpt.CreateElement("Column")).AppendChild(xmlRpt.CreateElement("Label"))
        eleContentTitle.SetAttribute("Caption", sTitle)
        eleContentTitle.SetAttribute("Class", "ThemeHeaderLarger")
    End Sub

    ''' <summary>
    ''' Maps an aggregate name to its upper-case keyword, ignoring case and accepting long forms.
    ''' For example, "Average" gives "AVG", while an unknown name such as "median" gives an empty
    ''' string.
    ''' </summary>
    Private Function TranslateAggregation(ByVal AggregateFunction As String) As String
        Dim sOperator As String
        Select Case AggregateFunction.ToLower(Globalization.CultureInfo.InvariantCulture)
            Case "min", "minimum"
                sOperator = "MIN"
            Case "max", "maximum"
                sOperator = "MAX"
            Case "avg", "average"
                sOperator = "AVG"
            Case "count"
                sOperator = "COUNT"
            Case "sum"
                sOperator = "SUM"
            Case "stdev"
                sOperator = "STDEV"
            Case "distinctcount"
                sOperator = "DISTINCTCOUNT"
            Case Else
                sOperator = String.Empty
        End Select
        Return sOperator

    End Function

#End Region

End Class
