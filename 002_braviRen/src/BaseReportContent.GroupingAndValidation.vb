' Resolves appearance classes and formats against lookup tables, loads report grouping settings
' from XML, and checks that the selected columns suit the content type. FillXGroupByColumns reads
' one GroupBy element into the shared lists myLayerFeatures, mySQLXGroupColumns and
' mySQLXAggregateColumns, which the rest of the class consumes. isObjectValid and Validate apply
' the same column rules per content type. isObjectValid only returns False, while Validate throws
' InvalidOperationException carrying a short code string and also checks the data structure and
' any pending ErrorMessage.
Imports ahQueryEngine
Imports ahTaskScheduler
Imports ahUtility.ahStringHelpers

Partial Public Class BaseReportContent
    Implements ICloneable

    ''' <summary>
    ''' Tries the fast path first: Rows.Find looks the ID up by primary key, so dtClasses must have
    ''' one. If that row's Class equals Appearance, both arguments stay unchanged. Otherwise the
    ''' table is scanned by name and AppearanceID is rewritten to the matching ClassID. For example,
    ''' ID 5 naming "Bold" with Appearance "Italic" and row 8 holding "Italic" returns True with
    ''' AppearanceID 8. With no table, it returns False and leaves both arguments untouched.
    ''' </summary>
    Private Function ResolveClass(ByRef AppearanceID As Integer, ByRef Appearance As String) As Boolean
        If Not IsNothing(dtClasses) Then
            Dim drClass As DataRow
            drClass = dtClasses.Rows.Find(AppearanceID)
            If IsNothing(drClass) = False Then
                If drClass("Class").ToString = Appearance Then
                    Return True
                End If
            End If

            ' Reset before the scan so that a name with no matching row leaves the ID at 0 rather
            ' than the stale value.
            AppearanceID = 0
            For Each drClass In dtClasses.Rows
                If drClass("Class").ToString = Appearance Then
                    AppearanceID = CInt(drClass("ClassID"))
                    Return True
                End If
            Next
            If AppearanceID = 0 Then
                ' A miss also clears the name, so the caller sees both ID and name emptied
                ' together.
                Appearance = ""
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' A null or empty format counts as found, so callers need no special case for "no format".
    ''' Otherwise it does a linear, case-sensitive scan of the Format column and returns on the
    ''' first exact match.
    ''' </summary>
    Private Function FormatExists(ByRef dtFormats As DataTable, ByVal sFormat As String) As Boolean
        If String.IsNullOrEmpty(sFormat) = False Then
            Dim drFormat As DataRow

            FormatExists = False
            For Each drFormat In dtFormats.Rows
                If drFormat("Format").ToString = sFormat Then
                    Return True
                End If
            Next
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The GroupType attribute must be present and numeric, because CInt is applied to it directly.
    ''' </summary>
    Private Sub FillXGroupByColumns(ByRef eleGroupBy As System.Xml.XmlElement)
        myGroupType = CType(CInt(eleGroupBy.GetAttribute("GroupType")), GroupType)

        ' Group type 0 means no grouping: no flags or layers are read, and the shared lists are
        ' left as they were.
        If myGroupType <> 0 Then
            Dim sFlag As String
            sFlag = eleGroupBy.GetAttribute("PageBreakAfterGroup")
            ' Flags are true only for the exact text "True". Missing, "true" or "1" all give
            ' False.
            myPageBreakAfterGroup = (sFlag = "True")
            sFlag = eleGroupBy.GetAttribute("FlatGroupingRollUpDetails")
            myFlatGroupingRollUpDetails = (sFlag = "True")
            sFlag = eleGroupBy.GetAttribute("ShowExpandCollapse")
            myShowExpandCollapse = (sFlag = "True")
            sFlag = eleGroupBy.GetAttribute("AutoExpandDrillDown")
            myAutoExpandDrillDown = (sFlag = "True")

            Dim o As System.Xml.XmlElement
            ' Each Layer element appends exactly one entry to myLayerFeatures, mySQLXGroupColumns
            ' and mySQLXAggregateColumns, in document order. The same index therefore refers to
            ' the same layer in all three lists, and any early exit added inside this loop would
            ' break that alignment.
            For Each o In eleGroupBy.SelectNodes("Layer")

                Dim layerFeature As New ahLayerFeatures

                sFlag = o.GetAttribute("NoDetailRows")
                layerFeature.NoDetailRows = (sFlag = "True")

                sFlag = o.GetAttribute("NoDrillDown")
                layerFeature.NoDrillDown = (sFlag = "True")

                sFlag = o.GetAttribute("ColumnDrillDownGrouped")
                layerFeature.ColumnDrillDownGrouped = (sFlag = "True")

                sFlag = o.GetAttribute("ColumnDrillDownAggregate")
                layerFeature.ColumnDrillDownAggregate = (sFlag = "True")

                sFlag = o.GetAttribute("IncludeSummaryRow")
                layerFeature.IncludeSummaryRow = (sFlag = "True")

                layerFeature.SummaryRowCaption = o.GetAttribute("SummaryRowCaption")
                layerFeature.DrillDownColumnHeader = o.GetAttribute("DrillDownColumnHeader")
                layerFeature.DrillDownRowSuffix = o.GetAttribute("DrillDownRowSuffix")

                ' Stored as read, and possibly rewritten below when one of this layer's group
                ' columns turns out to have been remapped.
                layerFeature.ColumnDrillDownColumnID = o.GetAttribute("ColumnDrillDownColumnID")

                myLayerFeatures.Add(layerFeature)


                Dim oCurList As New ArrayList
                Dim locColID As Integer
                Dim locObjKey As String
                Dim locCol As AHDataSourceColumn
                Dim e As System.Xml.XmlElement
                Dim bOldStructureTypeObject As Boolean = False

                ' A Column with an ObjectKey attribute is resolved the current way; without it,
                ' the legacy ObjectIdentifier lookup is used. bOldStructureTypeObject records
                ' which path was taken so that the matching old key format can be rebuilt.
                For Each e In o.SelectNodes("Column")
                    locColID = CInt(e.GetAttribute("ColumnID"))
                    If IsNothing(e.Attributes("ObjectKey")) Then
                        locObjKey = e.GetAttribute("ObjectIdentifier")
                        locCol = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(locObjKey, locColID)
                        bOldStructureTypeObject = True
                    Else
                        locObjKey = e.GetAttribute("ObjectKey")
                        locCol = myDataStructure.GetColumnByObjectKeyAndColumnID(locObjKey, locColID)
                        bOldStructureTypeObject = False
                    End If
                    ' Group columns that cannot be resolved are dropped without notice, so a
                    ' layer's list may be shorter than its Column elements, or even empty.
                    If IsNothing(locCol) Then Continue For
                    ' A resolved column whose ColumnID differs from the stored one has been
                    ' remapped. When both its parent object and its column ID changed, the
                    ' drill-down reference may still use the old key, built as old object
                    ' identifier or key, then "_", then OrigColumnID. If it matches that key, it
                    ' is repointed to the column's current ColumnKey.
                    If locCol.ColumnID <> locColID Then
                        If locCol.ParentObject.ObjectIDChanged And locCol.bColumnIDChanged Then
                            Dim oldColID As String
                            If bOldStructureTypeObject Then
                                oldColID = locCol.ParentObject.GetOldOriginalObjectIdentifier & "_" & locCol.OrigColumnID
                            Else
                                oldColID = locCol.ParentObject.OrigObjectKey & "_" & locCol.OrigColumnID
                            End If

                            If layerFeature.ColumnDrillDownColumnID = oldColID Then
                                layerFeature.ColumnDrillDownColumnID = locCol.ColumnKey
                            End If

                        End If
                    End If
                    ' The group list holds ColumnKey strings, not column objects.
                    oCurList.Add(locCol.ColumnKey)
                Next e
                mySQLXGroupColumns.Add(oCurList)

                Dim eleAggColumns As System.Xml.XmlNode
                eleAggColumns = o.SelectSingleNode("AggregateColumns")

                ' Created even when AggregateColumns is absent, so an empty list is still added
                ' for the layer and the index alignment holds.
                Dim curaggList As New ArrayList
                If Not IsNothing(eleAggColumns) Then
                    For Each e In eleAggColumns.SelectNodes("Column")
                        locColID = CInt(e.GetAttribute("ColumnID"))
                        Dim aggCol As New AggregateColumn
                        If IsNothing(e.Attributes("ObjectKey")) Then
                            locObjKey = e.GetAttribute("ObjectIdentifier")
                            ' Unlike group columns, an unresolved aggregate column is kept, with
                            ' DataColumn left as Nothing.
                            aggCol.DataColumn = myDataStructure.GetColumnByOldObjectIdentifierAndColumnID(locObjKey, locColID)
                        Else
                            locObjKey = e.GetAttribute("ObjectKey")
                            aggCol.DataColumn = myDataStructure.GetColumnByObjectKeyAndColumnID(locObjKey, locColID)
                        End If

                        ' Lower-cased with the invariant culture so that "SUM" and "Sum" match.
                        ' Unknown or missing text falls back to Maximum; for example "AVERAGE"
                        ' gives Average and "median" gives Maximum.
                        Select Case e.GetAttribute("Aggregation").ToLower(System.Globalization.CultureInfo.InvariantCulture)
                            Case "max", "maximum"
                                aggCol.Aggregation = AggregateColumn.SQLAggregation.Maximum
                            Case "min", "minimum"
                                aggCol.Aggregation = AggregateColumn.SQLAggregation.Minimum
                            Case "sum"
                                aggCol.Aggregation = AggregateColumn.SQLAggregation.Sum
                            Case "count"
                                aggCol.Aggregation = AggregateColumn.SQLAggregation.Count
                            Case "avg", "average"
                                aggCol.Aggregation = AggregateColumn.SQLAggregation.Average
                            Case "stdev"
                                aggCol.Aggregation = AggregateColumn.SQLAggregation.STDEV
                            Case "distinctcount"
                                aggCol.Aggregation = AggregateColumn.SQLAggregation.DistinctCount
                            Case Else
                                aggCol.Aggregation = AggregateColumn.SQLAggregation.Maximum
                        End Select

                        ' Left at the AggregateColumn default when the attribute is empty.
                        ' Otherwise the text must convert with CBool, for example "True", "False"
                        ' or numeric text.
                        If e.GetAttribute("IncludeDetail") <> String.Empty Then
                            aggCol.IncludeDetail = CBool(e.GetAttribute("IncludeDetail"))
                        End If
                        Dim ColumnAliasName As String = e.GetAttribute("SelectAsName")
                        ' The alias case is adjusted to the owning column's database: lower case
                        ' for Informix and PostgreSQL, upper case for DB2, and unchanged for other
                        ' databases or an unresolved column. For example, "TotalQty" becomes
                        ' "totalqty" on PostgreSQL and "TOTALQTY" on DB2.
                        If IsNothing(aggCol.DataColumn) = False Then

                            'Only want to change for informix and postgres
                            If (aggCol.DataColumn.ParentObject.Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_INFORMIX) OrElse
                                (aggCol.DataColumn.ParentObject.Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_POSTGRESQL) Then
                                ColumnAliasName = ColumnAliasName.ToLower
                            ElseIf aggCol.DataColumn.ParentObject.Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_DB2 Then
                                ColumnAliasName = ColumnAliasName.ToUpper
                            End If
                        End If
                        aggCol.ColumnAlias = ColumnAliasName
                        aggCol.AggregationLabel = e.GetAttribute("AggregationLabel")
                        curaggList.Add(aggCol)

                    Next e
                End If
                mySQLXAggregateColumns.Add(curaggList)

            Next o

        End If


    End Sub

    '**********************************************************************************
    'Purpose:   Checks whether the current report content is valid. There are the following
    '           requirements:
    '           CT_Table:       Data structure selected, at least one column selected.
    '           CT_CrossTab:    Data structure selected, one crosstab column, one or more 
    '                           label columns and one or more value columns selected.
    '           CT_Chart:       Data structure selected, one data column, one label column
    '                           and (optionally) a crosstab column selected.
    '           CT_HeatMap:     Data structure selected, one label column, one size and one
    '                           color column selected.
    'Arguments: none
    'Return:    true:   valid report content
    '           false:  invalid report content
    '***********************************************************************************
    ''' <summary>
    ''' Checks whether Report Content is valid. There are the following
    ''' requirements:
    ''' <para>Table: Data structure selected, at least one column selected.</para>
    ''' <para>Crosstab: Data structure selected, one crosstab column, one or more 
    ''' label columns and one or more value columns selected.</para>
    ''' <para>Chart: Data structure selected, one data column, one label column
    ''' and (optionally) a crosstab column selected.</para>
    ''' <para>HeatMap:  Data structure selected, one label column, one size and one
    ''' color column selected.</para>
    ''' </summary>
    ''' <returns>true: if Report Content is valid</returns>
    Friend Function isObjectValid() As Boolean
        ' Checks only the column roles and never throws. Unlike Validate, it ignores the data
        ' structure and ErrorMessage, and content types not listed below count as valid.
        Dim isValid As Boolean = True
        Select Case myContentType
            Case ahUtility.ContentType.CT_Chart
                With myChart
                    If .DataColumn Is Nothing Or .LabelColumn Is Nothing Then
                        isValid = False
                    End If
                End With

            Case ahUtility.ContentType.CT_Table
                If myTableColumns.Count = 0 Then
                    isValid = False
                End If

            Case ahUtility.ContentType.CT_Crosstab
                With myCrosstab
                    If .CrosstabColumn Is Nothing Or .LabelColumns.Count <= 0 Or .ValueColumns.Count <= 0 Then
                        isValid = False
                    End If
                    ' Every value entry must have a column; one empty entry invalidates the
                    ' crosstab even when the counts are positive.
                    Dim myValueCol As ngCrosstabValueColumn
                    For Each myValueCol In .ValueColumns
                        If myValueCol.ValueColumn Is Nothing Then
                            isValid = False
                        End If
                    Next
                End With

            Case ahUtility.ContentType.CT_HeatMap
                With myHeatmap
                    If .ColorColumn Is Nothing Or .LabelColumn Is Nothing Or _
                        .SizeColumn Is Nothing Then
                        isValid = False
                    End If
                    ' The three roles must be different objects, compared by reference with Is, so
                    ' one column cannot serve as both label and color.
                    If .ColorColumn Is .LabelColumn Or .ColorColumn Is .SizeColumn Or _
                        .LabelColumn Is .SizeColumn Then
                        isValid = False
                    End If
                End With
            ' IDV reuses the chart settings, but unlike Chart it also requires a crosstab column.
            Case ahUtility.ContentType.CT_IDV
                With myChart
                    If .DataColumn Is Nothing Or .LabelColumn Is Nothing Or _
                        .CrosstabColumn Is Nothing Then
                        isValid = False
                    End If
                End With
        End Select
        Return isValid
    End Function
    Friend Sub Validate()
        ' A pending ErrorMessage fails validation before any content-type check.
        If ErrorMessage <> String.Empty Then
            Throw New InvalidOperationException("10")
        End If
        ' Each listed type is checked in order: data structure chosen, then columns available,
        ' then column roles, so the first failing step sets the code. Types not listed pass
        ' silently.
        Select Case myContentType
            Case ahUtility.ContentType.CT_Chart
                If myDataStructureID = String.Empty Then Throw New InvalidOperationException("1")
                ' myDataStructure is used without a Nothing check, so it must be loaded whenever
                ' myDataStructureID is non-empty.
                If myDataStructure.AvailableColumns(False).Count = 0 Then Throw New InvalidOperationException("2")
                With myChart
                    If .DataColumn Is Nothing Or .LabelColumn Is Nothing Then Throw New InvalidOperationException("5")
                End With

            Case ahUtility.ContentType.CT_Table
                If myDataStructureID = String.Empty Then Throw New InvalidOperationException("1")
                If myDataStructure.AvailableColumns(False).Count = 0 Then Throw New InvalidOperationException("2")
                If myTableColumns.Count = 0 Then Throw New InvalidOperationException("6")

            Case ahUtility.ContentType.CT_Crosstab
                If myDataStructureID = String.Empty Then Throw New InvalidOperationException("1")
                If myDataStructure.AvailableColumns(False).Count = 0 Then Throw New InvalidOperationException("2")
                With myCrosstab
                    ' A missing role and a value entry without a column share the same code.
                    If .CrosstabColumn Is Nothing Or .LabelColumns.Count <= 0 Or .ValueColumns.Count <= 0 Then Throw New InvalidOperationException("7")
                    Dim myValueCol As ngCrosstabValueColumn
                    For Each myValueCol In .ValueColumns
                        If myValueCol.ValueColumn Is Nothing Then Throw New InvalidOperationException("7")
                    Next
                End With

            Case ahUtility.ContentType.CT_HeatMap
                If myDataStructureID = String.Empty Then Throw New InvalidOperationException("1")
                If myDataStructure.AvailableColumns(False).Count = 0 Then Throw New InvalidOperationException("2")
                With myHeatmap
                    If .ColorColumn Is Nothing Or .LabelColumn Is Nothing Or _
                        .SizeColumn Is Nothing Then Throw New InvalidOperationException("8")
                    ' Duplicate roles get their own code, distinct from the code for missing
                    ' roles.
                    If .ColorColumn Is .LabelColumn Or .ColorColumn Is .SizeColumn Or _
                        .LabelColumn Is .SizeColumn Then Throw New InvalidOperationException("11")
                End With
            Case ahUtility.ContentType.CT_IDV
                If myDataStructureID = String.Empty Then Throw New InvalidOperationException("1")
                If myDataStructure.AvailableColumns(False).Count = 0 Then Throw New InvalidOperationException("2")
                With myChart
                    If .DataColumn Is Nothing Or .LabelColumn Is Nothing Or _
                        .CrosstabColumn Is Nothing Then Throw New InvalidOperationException("9")
                End With
        End Select
    End Sub

End Class
