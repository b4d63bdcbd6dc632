' Manages the data objects and columns selected into the report's active data structure, and
' builds the value-list queries for a single column. Adding or removing an object or a
' user-defined column changes myActiveDataStructure, and the same change is applied to each entry
' of myContents whose DataStructure is that structure. Most of these changes then end with
' ResolveAliasesAndDefinitions. User-defined columns live under fixed object keys: "-1" holds
' calculated columns, "-2" statistical ones and "-3" custom ones. Formulas name columns as
' «object».«column» labels, and these are turned into bracketed object-key and column-ID pairs so
' later removals can find which formulas depend on a column.
Imports System.Data.OleDb
Imports System.Text.RegularExpressions

Partial Public Class ngReportMetadata
    Implements ICloneable

#Region " Declarations "

#End Region

    ''' <summary>
    ''' Builds a distinct, record-limited query that lists the values of one column through its
    ''' parent object's stored procedure. Every column type is selected by its UniqueColumnAlias,
    ''' with the alias also used as the output name. An "is not null" criterion is added only when
    ''' bNotNull is set. Admin parameters and the object's required filters are applied, and the
    ''' list is sorted ascending unless the column is long text. GetSPQuery2 sends database columns
    ''' here.
    ''' </summary>
    Private Function GetSPQuery(oc As AHDataSourceColumn, IncludeAdminParam As Boolean, bResolveSession As Boolean, _
                                 IgnoreTime As Boolean, bNotNull As Boolean) As ahSPBuilder

        Dim md As New ahMetadata(myDBContext.MetadataConnection)
        Dim ct As ahUtility.DataCategory = ahUtility.GetDataCategory(oc.DataType)

        Dim odb As DatabaseConnection = oc.ParentObject.Database
        Dim query As New ahSPBuilder(odb.DatabaseType, odb.AdHocDBType, odb.dbConnectionType)

        ' MaxListRecords caps the rows and Distinct removes duplicates, so the caller gets a
        ' bounded list of unique values.
        query.RecordLimit = MaxListRecords()
        query.Distinct = True

        ' calculated columns only have keys, not names
        If oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Or oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Then
            ' User-defined and calculated columns go in as calculated selects keyed by the alias,
            ' and the not-null test uses SQLCalculatedColumn to match.
            query.AddSelectCalculatedColumn(oc.UniqueColumnAlias, oc.DataType, oc.UniqueColumnAlias, "")

            If bNotNull Then
                query.AddCriterion(New SQLCalculatedColumn(oc.UniqueColumnAlias, oc.DataType), "AND", "is not null", Nothing, False, False, IgnoreTime, 0, False)
            End If
        ElseIf oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
            ' Extended columns take the same plain alias select and SQLColumn criterion as the
            ' default branch below.
            query.AddSelectColumn(oc.UniqueColumnAlias, oc.DataType, oc.UniqueColumnAlias)
            If bNotNull Then
                query.AddCriterion(New SQLColumn(oc.UniqueColumnAlias, oc.DataType), "AND", "is not null", Nothing, False, False, IgnoreTime, 0, False)
            End If
        Else
            query.AddSelectColumn(oc.UniqueColumnAlias, oc.DataType, oc.UniqueColumnAlias)
            If bNotNull Then
                query.AddCriterion(New SQLColumn(oc.UniqueColumnAlias, oc.DataType), "AND", "is not null", Nothing, False, False, IgnoreTime, 0, False)
            End If
        End If

        ' The query runs against the parent object's procedure, not against a table name.
        query.ProcedureName = oc.ParentObject.ProcedureName


        If IncludeAdminParam Then
            ' bResolveSession is only used when admin parameters are requested at all.
            AdminParamHandler(oc.ParentObject, bResolveSession, query)
        End If

        'If this data object has required filters then add them in
        If (Not IsNothing(oc.ParentObject.RequiredFilters)) AndAlso (oc.ParentObject.RequiredFilters.Count > 0) Then
            ' The null check comes first because AndAlso stops before Count is read on a missing
            ' collection.
            query.AddSQLParameters(oc.ParentObject.RequiredFilters)
        End If

        ' Long-text columns are left unsorted. Other columns sort on QualifiedName even though the
        ' select uses the alias. The direction is passed as "Ascending" here but as "ASC" in
        ' GetSPQuery2.
        If ct <> ahUtility.DataCategory.LongText Then
            query.AddSortColumn(oc.QualifiedName, oc.DataType, oc.UniqueColumnAlias, "Ascending")
        End If

        Return query
    End Function

    ''' <summary>
    ''' Value-list query for any column type. Database columns are sent to GetSPQuery unchanged. All
    ''' other types are selected by their ResolvedColumnDefinition expression under the unique
    ''' alias. Unlike GetSPQuery, this path adds no required filters, and the not-null criterion is
    ''' nested inside the long-text check.
    ''' </summary>
    Public Function GetSPQuery2(ByVal oc As AHDataSourceColumn, ByVal IncludeAdminParam As Boolean, ByVal bResolveSession As Boolean, _
                                ByVal IgnoreTime As Boolean, ByVal bNotNull As Boolean) As ahSPBuilder

        Dim ct As ahUtility.DataCategory = ahUtility.GetDataCategory(oc.DataType)

        If oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_DATABASE Then
            ' Early return, so everything below only handles non-database columns.
            Return GetSPQuery(oc, IncludeAdminParam, bResolveSession, IgnoreTime, bNotNull)
        End If

        Dim odb As DatabaseConnection = oc.ParentObject.Database
        Dim query As New ahSPBuilder(odb.DatabaseType, odb.AdHocDBType, odb.dbConnectionType)

        Dim md As New ahMetadata(myDBContext.MetadataConnection)

        query.RecordLimit = MaxListRecords()
        query.Distinct = True

        ' calculated columns only have keys, not names
        If oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
            ' Both branches select the resolved definition, so extended and other non-database
            ' columns produce the same select.
            query.AddSelectCalculatedColumn(oc.ResolvedColumnDefinition, oc.DataType, oc.UniqueColumnAlias, "")
        Else
            query.AddSelectCalculatedColumn(oc.ResolvedColumnDefinition, oc.DataType, oc.UniqueColumnAlias, "")
        End If

        query.ProcedureName = oc.ParentObject.ProcedureName

        If IncludeAdminParam Then
            AdminParamHandler(oc.ParentObject, bResolveSession, query)
        End If

        ' The not-null criterion sits inside this block, so a long-text column gets neither a sort
        ' nor a not-null filter from this method.
        If ct <> ahUtility.DataCategory.LongText Then
            If oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
                ' Extended columns sort on their resolved expression. Calculated and user-defined
                ' columns sort on QualifiedName.
                query.AddSortColumn(oc.ResolvedColumnDefinition, oc.DataType, oc.UniqueColumnAlias, "ASC")
            Else
                query.AddSortColumn(oc.QualifiedName, oc.DataType, oc.UniqueColumnAlias, "ASC")
            End If

            If bNotNull Then
                If oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED Then
                    query.AddCriterion(New SQLCalculatedColumn(oc.UniqueColumnAlias, oc.DataType), "AND", "is not null", Nothing, False, False, IgnoreTime, 0, False)
                ElseIf odb.DatabaseType <> ahUtility.DatabaseType.DB_TYPE_INFORMIX Then
                    query.AddCriterion(New SQLCalculatedColumn(oc.UniqueColumnAlias, oc.DataType), "AND", "is not null", Nothing, False, False, IgnoreTime, 0, False)
                End If
            End If
        End If

        Return query

    End Function

#Region " DataObject/Column Support "

#Region " Restricted Report Content "
    ''' <summary>
    ''' Passes the key straight to the active content. The data structure is not changed and aliases
    ''' are not re-resolved.
    ''' </summary>
    Public Sub AddTableColumn(ByVal Key As String)
        myActiveContent.AddTableColumn(Key)
    End Sub
    ''' <summary>
    ''' Adds a calculated display column to the active content only, from its name, definition and
    ''' presentation text.
    ''' </summary>
    Public Sub AddCalculatedTableColumn(ByVal sName As String, ByVal sDef As String, ByVal sPres As String)
        myActiveContent.AddCalculatedDisplayColumn(sName, sDef, sPres)
    End Sub

#End Region

    ''' <summary>
    ''' Adds a database object to the active structure unless an object with that key is already
    ''' selected. The object's row is found in the "Tb" table and its connection is looked up by
    ''' DatabaseID. The object is built from the row, and each child column is flagged from the
    ''' row's Deleted value. It is then registered under its ParentObjectKey. Modified is set and
    ''' aliases are re-resolved even when the object was already present.
    ''' </summary>
    Public Sub AddObject(ByVal ObjectKey As String)
        If IsNothing(myActiveDataStructure.GetSelectedDSObjectByKey(ObjectKey)) Then
            ' Rows.Find searches on the table's primary key. A key missing from "Tb" gives
            ' Nothing, and the Item access on the next lines then throws.
            Dim oObjectRow As DataRow = myActiveDataStructure.ObjectsAndColumns.Tables("Tb").Rows.Find(ObjectKey)
            Dim ahMD As New ahMetadata(myDBContext.MetadataConnection)
            Dim odb As DatabaseConnection = myDBContext.SourceConnections.Find(oObjectRow.Item("DatabaseID").ToString)
            Dim oDSO As AHDataSourceObject = SharedFunctions.CreateDataSourceObject(ahMD, myActiveDataStructure, oObjectRow, odb)

            Dim oColumnRow As DataRow
            For Each oColumnRow In oObjectRow.GetChildRows("ObjectsToColumns")
                With oDSO.GetColumnByID(CInt(oColumnRow.Item("ColumnID")))
                    ' Only a Deleted value of exactly 1 marks the column broken. Every column of a
                    ' newly added object starts unrestricted.
                    .Broken = (CInt(oColumnRow.Item("Deleted")) = 1)
                    .Restricted = False
                End With
            Next
            myActiveDataStructure.AddSelectedDSObject(oObjectRow.Item("ObjectKey").ToString, ahMD, myRoles, oDSO, oObjectRow.Item("ParentObjectKey").ToString)
        End If
        myActiveDataStructure.Modified = True
        ResolveAliasesAndDefinitions()
    End Sub

    ''' <summary>
    ''' Removes an object's columns from every content that shares ds, then from ds itself. For the
    ''' calculated ("-1") and statistical ("-2") holders, only their own columns are removed. For
    ''' any other object, including "-3", each removed column is also traced into the calculated,
    ''' custom and statistical holders. Every derived column whose formula references that column is
    ''' removed too, and a holder left empty is removed.
    ''' </summary>
    Private Sub RemoveObject(ByRef ds As DataStructure, ByRef obj As AHDataSourceObject)
        Dim oContent As BaseReportContent
        Dim oc As AHDataSourceColumn

        ' Remove all columns from this object
        If obj.ObjectKey = "-1" Or obj.ObjectKey = "-2" Then
            For Each oc In obj.Columns
                For Each oContent In myContents
                    If oContent.DataStructure Is ds Then
                        oContent.RemoveColumn(oc)
                    End If
                Next
                ds.RemoveColumn(oc)
            Next
        Else
            For Each oc In obj.Columns
                For Each oContent In myContents
                    If oContent.DataStructure Is ds Then
                        oContent.RemoveColumn(oc)
                    End If
                Next

                ds.RemoveColumn(oc)

                If Not IsNothing(ds.DSCalculatedObject) Then
                    ' Walks backwards because ds.RemoveColumn and RemoveCalculatedColumn can
                    ' shrink this list, and going down keeps the remaining indexes valid.
                    For i As Int32 = ds.DSCalculatedObject.Columns.Count - 1 To 0 Step -1
                        Dim cc As AHDataSourceColumn = ds.DSCalculatedObject.Columns(i)

                        ' The label is built as ObjectKey.ColumnID, for example "12.5" for column
                        ' 5 of object "12", to match the unbracketed references stored in
                        ' formulas.
                        If RawFormulaUsesColumn(cc.ColumnDefinition, obj.ObjectKey & "." & oc.ColumnID.ToString) Then
                            For Each oContent In myContents
                                If oContent.DataStructure Is ds Then
                                    oContent.RemoveColumn(cc)
                                End If
                            Next
                            ds.RemoveColumn(cc)
                            ds.RemoveCalculatedColumn(cc)
                        End If
                    Next
                    ' The holder is dropped once it has no columns left, and the null check guards
                    ' against it already being gone.
                    If Not IsNothing(ds.DSCalculatedObject) AndAlso ds.DSCalculatedObject.Columns.Count = 0 Then ds.RemoveCalculatedObject()
                End If

                ' Custom columns are checked against the same object-key and column-ID label as
                ' calculated ones.
                If Not IsNothing(ds.DSCustomObject) Then
                    For i As Int32 = ds.DSCustomObject.Columns.Count - 1 To 0 Step -1
                        Dim cc As AHDataSourceColumn = ds.DSCustomObject.Columns(i)

                        If RawFormulaUsesColumn(cc.ColumnDefinition, obj.ObjectKey & "." & oc.ColumnID.ToString) Then
                            For Each oContent In myContents
                                If oContent.DataStructure Is ds Then
                                    oContent.RemoveColumn(cc)
                                End If
                            Next
                            ds.RemoveColumn(cc)
                            ds.RemoveCustomColumn(cc)
                        End If
                    Next
                    If Not IsNothing(ds.DSCustomObject) AndAlso ds.DSCustomObject.Columns.Count = 0 Then ds.RemoveCustomObject()
                End If

                ' Statistical columns store their base column as a bracketed object-key and
                ' column-ID pair in ColumnDefinition. A statistic over a removed column is
                ' therefore matched and removed here too.
                If Not IsNothing(ds.DSStatisticalObject) Then
                    For i As Int32 = ds.DSStatisticalObject.Columns.Count - 1 To 0 Step -1
                        Dim sc As AHDataSourceColumn = ds.DSStatisticalObject.Columns(i)

                        If RawFormulaUsesColumn(sc.ColumnDefinition, obj.ObjectKey & "." & oc.ColumnID.ToString) Then
                            For Each oContent In myContents
                                If oContent.DataStructure Is ds Then
                                    oContent.RemoveColumn(sc)
                                End If
                            Next
                            ds.RemoveColumn(sc)
                            ds.RemoveStatisticalColumn(sc)
                        End If
                    Next
                    If Not IsNothing(ds.DSStatisticalObject) AndAlso ds.DSStatisticalObject.Columns.Count = 0 Then ds.RemoveStatisticalObject()
                End If

            Next

        End If

    End Sub
    ''' <summary>
    ''' Finds every «object».«column» reference in the formula with the same pattern ResolveFormula
    ''' uses. Each match is unbracketed and compared with sRawLabel by exact string equality. The
    ''' loop stops at the first hit. An empty formula yields no matches and returns False.
    ''' </summary>
    Private Function RawFormulaUsesColumn(ByVal sFormula As String, ByVal sRawLabel As String) As Boolean
        Dim bFound As Boolean = False
        Dim oMatches As MatchCollection = Regex.Matches(sFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")
        For Each oMatch As Match In oMatches
            Dim sValue As String = ahUtility.UnBracket(oMatch.Value)
            If sRawLabel = sValue Then bFound = True
            If bFound Then Exit For
        Next
        Return bFound
    End Function

    ''' <summary>
    ''' Deselects an object, and the path taken depends on the object. A related object (RelationID
    ''' not 0) removes every object listed by GetListOfObjectsToBeRemoved and then the object
    ''' itself. A non-related object whose type is neither "S" nor "C" resets every content and the
    ''' whole structure back to the base dataset. Any other object is removed alone. The key must
    ''' name a selected object, or obj is Nothing and the first check throws.
    ''' </summary>
    Public Sub UnCheckObject(ByVal ObjectKey As String)
        Dim obj As AHDataSourceObject = myActiveDataStructure.GetSelectedDSObjectByKey(ObjectKey)

        If obj.RelationID <> 0 Then
            Dim ao() As String = myActiveDataStructure.GetListOfObjectsToBeRemoved(obj.ObjectKey)
            If Not ao Is Nothing Then
                For Each sKey As String In ao
                    Dim o As AHDataSourceObject = myActiveDataStructure.GetSelectedDSObjectByKey(sKey)
                    RemoveObject(myActiveDataStructure, o)
                    myActiveDataStructure.RemoveSelectedDSObject(o)
                Next
                ' The object itself is dropped only inside the Not Nothing check, so a Nothing
                ' list leaves it in place.
                myActiveDataStructure.RemoveDSObject(obj.ObjectKey)
            End If
        ElseIf obj.ObjectType <> "S" And obj.ObjectType <> "C" Then
            For Each oContent As BaseReportContent In myContents
                If oContent.DataStructure Is myActiveDataStructure Then
                    oContent.ResetData()
                End If
            Next
            myActiveDataStructure.Reset()
            ' DataSet.Copy gives the structure its own copy of the base data, so later edits don't
            ' change myBaseDataset.
            myActiveDataStructure.ObjectsAndColumns = myBaseDataset.Copy
        Else
            RemoveObject(myActiveDataStructure, obj)
            myActiveDataStructure.RemoveSelectedDSObject(obj)
        End If

        ResolveAliasesAndDefinitions()
    End Sub
    ''' <summary>
    ''' Clears every content tied to the active structure and resets the structure. It then reloads
    ''' the roles of myModifiedUserID, sets the new category and restores the base dataset. Unlike
    ''' most other changes here, it does not call ResolveAliasesAndDefinitions.
    ''' </summary>
    Public Sub ChangeObjectCategory(ByVal NewCategoryID As Integer)
        For Each oContent As BaseReportContent In myContents
            If oContent.DataStructure Is myActiveDataStructure Then
                oContent.ResetData()
            End If
        Next
        myActiveDataStructure.Reset()
        Dim ahMD As New ahMetadata(myDBContext.MetadataConnection)
        myRoles = ahMD.GetUserRoles(myModifiedUserID)
        myActiveDataStructure.CategoryID = NewCategoryID
        myActiveDataStructure.ObjectsAndColumns = myBaseDataset.Copy
    End Sub

#Region " User-defined names: Calculated, Custom, Statistical "
    ''' <summary>
    ''' Creates a calculated column in the structure under object "-1". It then rebuilds that object
    ''' from its dataset row and adds only the newly created column, found by its returned ID.
    ''' Finally it registers the object and returns the new column's key. If no child row carries
    ''' the new ID, oc stays Nothing and the return line throws.
    ''' </summary>
    Public Function AddCalculatedColumn(ByRef DBinfo As ahMetadata, ByVal ColumnName As String, ByVal sPresentationFormula As String, ByVal sActualFormula As String, ByVal dtDataType As OleDbType) As String
        Dim iNewColumnID As Integer = myActiveDataStructure.AddCalculatedColumn(0, ColumnName, sActualFormula, sPresentationFormula, dtDataType, False)
        Dim oc As AHDataSourceColumn

        Dim oObjectRow As DataRow = myActiveDataStructure.ObjectsAndColumns.Tables("Tb").Rows.Find("-1")
        ' No database connection is passed for the calculated-column holder.
        Dim oDSO As AHDataSourceObject = SharedFunctions.CreateDataSourceObject(DBinfo, myActiveDataStructure, oObjectRow, Nothing)

        Dim oColumnRow As DataRow
        For Each oColumnRow In oObjectRow.GetChildRows("ObjectsToColumns")
            If CInt(oColumnRow.Item("ColumnID")) = iNewColumnID Then
                ' Only the matching column is attached to the rebuilt object, and Exit For stops
                ' at the first row with that ID.
                oc = SharedFunctions.AddDSObjectColumn(oDSO, oColumnRow, 0)
                oc.Restricted = False
                Exit For
            End If
        Next

        ' This registration passes Nothing for metadata and roles, while AddCustomColumn passes
        ' DBinfo and myRoles.
        myActiveDataStructure.AddSelectedDSObject("", Nothing, Nothing, oDSO, "")
        ResolveAliasesAndDefinitions()
        Return oc.ColumnKey
    End Function
    ''' <summary>
    ''' Rewrites a calculated column in place. ColumnName sets both the name and the label. The
    ''' parsed formula becomes the definition, and the user's formula becomes the presentation and
    ''' explanation. The structure is updated, then each content's display copy, then aliases.
    ''' </summary>
    Public Sub UpdateCalculatedColumn(ByVal ColumnKey As String, ByVal ColumnName As String, ByVal Formula As String, ByVal ParsedFormula As String, ByVal dtDataType As OleDbType)
        Dim ac As AHDataSourceColumn = GetColumnByKey(ColumnKey)

        ac.ColumnName = ColumnName
        ac.ColumnLabel = ColumnName
        ' OleDbType.Empty means no explicit type was given, so the type is derived from the parsed
        ' formula by CalculatedDataType.
        If dtDataType = OleDbType.Empty Then
            ac.DataType = CalculatedDataType(ParsedFormula, True)
        Else
            ac.DataType = dtDataType
        End If
        ac.ColumnDefinition = ParsedFormula
        ac.Presentation = Formula
        ac.ColumnExplanation = Formula

        myActiveDataStructure.UpdateColumn(ac)

        For Each oContent As BaseReportContent In myContents
            If oContent.DataStructure Is myActiveDataStructure Then
                oContent.UpdateDisplayColumn(ac)
            End If
        Next

        ResolveAliasesAndDefinitions()
    End Sub
    ''' <summary>
    ''' When bIsID is True, ColumnKey holds a numeric column ID inside object "-1", and a
    ''' non-numeric value makes CInt throw. Contents drop the column before the structure does.
    ''' </summary>
    Public Sub RemoveCalculatedColumn(ByVal ColumnKey As String, Optional ByVal bIsID As Boolean = False)
        Dim oc As AHDataSourceColumn
        If bIsID = True Then
            oc = GetColumnByObjectKeyAndColumnID("-1", CInt(ColumnKey))
        Else
            oc = GetColumnByKey(ColumnKey)
        End If
        For Each oContent As BaseReportContent In myContents
            If oContent.DataStructure Is myActiveDataStructure Then
                oContent.RemoveColumn(oc)
            End If
        Next
        myActiveDataStructure.RemoveCalculatedColumn(oc)
        ResolveAliasesAndDefinitions()
    End Sub
    ''' <summary>
    ''' Works like AddCalculatedColumn, but for custom columns under object "-3", and it registers
    ''' the object with DBinfo and myRoles.
    ''' </summary>
    Public Function AddCustomColumn(ByRef DBinfo As ahMetadata, ByVal ColumnName As String, ByVal sPresentationFormula As String, ByVal sActualFormula As String, ByVal dtDataType As OleDbType) As String
        Dim iNewColumnID As Integer = myActiveDataStructure.AddCustomColumn(0, ColumnName, sActualFormula, sPresentationFormula, dtDataType, False)
        Dim oc As AHDataSourceColumn

        Dim oObjectRow As DataRow = myActiveDataStructure.ObjectsAndColumns.Tables("Tb").Rows.Find("-3")
        Dim oDSO As AHDataSourceObject = SharedFunctions.CreateDataSourceObject(DBinfo, myActiveDataStructure, oObjectRow, Nothing)

        Dim oColumnRow As DataRow
        For Each oColumnRow In oObjectRow.GetChildRows("ObjectsToColumns")
            If CInt(oColumnRow.Item("ColumnID")) = iNewColumnID Then
                oc = SharedFunctions.AddDSObjectColumn(oDSO, oColumnRow, 0)
                oc.Restricted = False
                Exit For
            End If
        Next

        myActiveDataStructure.AddSelectedDSObject("", DBinfo, myRoles, oDSO, "")
        ResolveAliasesAndDefinitions()
        Return oc.ColumnKey
    End Function

    ''' <summary>
    ''' Works like UpdateCalculatedColumn: an Empty type is derived from the parsed formula, and the
    ''' name is copied to the label.
    ''' </summary>
    Public Sub UpdateCustomColumn(ByVal ColumnKey As String, ByVal ColumnName As String, ByVal Formula As String, ByVal ParsedFormula As String, ByVal dtDataType As OleDbType)

        Dim ac As AHDataSourceColumn = GetColumnByKey(ColumnKey)
        ac.ColumnName = ColumnName
        ac.ColumnLabel = ColumnName
        If dtDataType = OleDbType.Empty Then
            ac.DataType = CalculatedDataType(ParsedFormula, True)
        Else
            ac.DataType = dtDataType
        End If
        ac.ColumnDefinition = ParsedFormula
        ac.Presentation = Formula
        ac.ColumnExplanation = Formula

        myActiveDataStructure.UpdateColumn(ac)

        For Each oContent As BaseReportContent In myContents
            If oContent.DataStructure Is myActiveDataStructure Then
                oContent.UpdateDisplayColumn(ac)
            End If
        Next

        ResolveAliasesAndDefinitions()

    End Sub
    ''' <summary>
    ''' With bIsID set, ColumnKey is a column ID inside the custom holder "-3".
    ''' </summary>
    Public Sub RemoveCustomColumn(ByVal ColumnKey As String, Optional ByVal bIsID As Boolean = False)
        Dim oc As AHDataSourceColumn
        If bIsID = True Then
            oc = GetColumnByObjectKeyAndColumnID("-3", CInt(ColumnKey))
        Else
            oc = GetColumnByKey(ColumnKey)
        End If
        For Each oContent As BaseReportContent In myContents
            If oContent.DataStructure Is myActiveDataStructure Then
                oContent.RemoveColumn(oc)
            End If
        Next
        myActiveDataStructure.RemoveCustomColumn(oc)
        ResolveAliasesAndDefinitions()
    End Sub
    ''' <summary>
    ''' Adds a statistic over the base column. The base column is stored as a bracketed object-key
    ''' and column-ID pair, and its data type and default format are copied. The new column is
    ''' created under object "-2" and its key is returned. An unknown BaseColumnKey adds nothing and
    ''' returns "-1".
    ''' </summary>
    Public Function AddStatisticalColumn(ByRef DBInfo As ahMetadata, BaseColumnKey As String, ByVal ColumnName As String, ByVal Formula As String, ByVal FunctionType As AHDataSourceColumn.StatisticalFunction) As String
        Dim sck As String
        Dim sc As AHDataSourceColumn = GetColumnByKey(BaseColumnKey)
        If Not IsNothing(sc) Then
            ' For example, base column 5 of object "12" gives Bracket("12","5"), the same pair
            ' RemoveObject later searches formulas for.
            Dim sckq As String = ahUtility.Bracket(sc.ParentObject.ObjectKey, sc.ColumnID.ToString)
            Dim iNewColumnID As Integer = myActiveDataStructure.AddStatisticalColumn(ColumnName, Formula, sckq, FunctionType, False, 0, sc.DataType, sc.DefaultFormat)
            Dim oObjectRow As DataRow = myActiveDataStructure.ObjectsAndColumns.Tables("Tb").Rows.Find("-2")
            Dim oDSO As AHDataSourceObject = SharedFunctions.CreateDataSourceObject(DBInfo, myActiveDataStructure, oObjectRow, Nothing)

            Dim oColumnRow As DataRow
            For Each oColumnRow In oObjectRow.GetChildRows("ObjectsToColumns")
                If CInt(oColumnRow.Item("ColumnID")) = iNewColumnID Then
                    sc = SharedFunctions.AddDSObjectColumn(oDSO, oColumnRow, 0)
                    sc.Restricted = False
                    Exit For
                End If
            Next
            myActiveDataStructure.AddSelectedDSObject("", Nothing, Nothing, oDSO, "")
            ResolveAliasesAndDefinitions()
            sck = sc.ColumnKey
        Else
            sck = "-1"
        End If
        Return sck
    End Function
    ''' <summary>
    ''' Rewrites a statistical column against a possibly different base column. Only the label is
    ''' renamed here, and the type is set to Decimal whatever the base column's type is. An unknown
    ''' BaseColumnKey leaves bc as Nothing, and the definition line throws.
    ''' </summary>
    Public Sub UpdateStatisticalColumn(ByVal ColumnKey As String, ByVal BaseColumnKey As String, ByVal ColumnName As String, ByVal Formula As String, ByVal FunctionType As AHDataSourceColumn.StatisticalFunction)
        Dim ac As AHDataSourceColumn = GetColumnByKey(ColumnKey)
        Dim bc As AHDataSourceColumn = GetColumnByKey(BaseColumnKey)

        ac.ColumnLabel = ColumnName
        ac.DataType = OleDbType.Decimal
        ac.ColumnDefinition = ahUtility.Bracket(bc.ParentObject.ObjectKey, bc.ColumnID.ToString)
        ac.Presentation = Formula
        ac.ColumnExplanation = Formula
        ac.FunctionType = FunctionType

        myActiveDataStructure.UpdateColumn(ac)

        For Each oContent As BaseReportContent In myContents
            If oContent.DataStructure Is myActiveDataStructure Then
                oContent.UpdateDisplayColumn(ac)
            End If
        Next

        ResolveAliasesAndDefinitions()

    End Sub
    ''' <summary>
    ''' With bIsID set, ColumnKey is a column ID inside the statistical holder "-2".
    ''' </summary>
    Public Sub RemoveStatisticalColumn(ByVal ColumnKey As String, Optional ByVal bIsID As Boolean = False)
        Dim oc As AHDataSourceColumn
        If bIsID = True Then
            oc = GetColumnByObjectKeyAndColumnID("-2", CInt(ColumnKey))
        Else
            oc = GetColumnByKey(ColumnKey)
        End If
        For Each oContent As BaseReportContent In myContents
            If oContent.DataStructure Is myActiveDataStructure Then
                oContent.RemoveColumn(oc)
            End If
        Next
        myActiveDataStructure.RemoveStatisticalColumn(oc)
        ResolveAliasesAndDefinitions()
    End Sub


    ''' <summary>
    ''' Resolves the column labels used in a formula to column keys
    ''' </summary>
    ''' <param name="alUsedColumns">The columns that are used for this formula.</param>
    Public Function ResolveFormula(ByVal sFormula As String, ByRef sMessage As String, Optional ByRef ds As DataStructure = Nothing, Optional ByRef alUsedColumns As ArrayList = Nothing) As String
        ' Falls back to the active structure when no ds is given. Each «object».«column» label is
        ' looked up through GetParsedFormula. The first unknown label stops the method with an
        ' empty result and sets sMessage from the Err_BadColumn resource, with the label put in
        ' place of @Replace1~. Known labels are replaced throughout the formula.
        If IsNothing(ds) Then ds = myActiveDataStructure
        Dim oMatches As MatchCollection = Regex.Matches(sFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")
        Dim oMatch As Match

        Dim i As Integer = 0
        Dim bIsUserDefined As Boolean
        For Each oMatch In oMatches
            Dim sValue As String = ahUtility.UnBracket(oMatch.Value)
            bIsUserDefined = False

            Dim s As String = GetParsedFormula(sValue, ds, bIsUserDefined, alUsedColumns)
            ' An empty result means no available column has that qualified label.
            If s = "" Then
                'this code gives feedback to the user that their formula is bad
                Dim ahRM As New ahResourceManager("Errors")
                sMessage = ahRM.GetResourceObject("Err_BadColumn").Replace("@Replace1~", sValue)
                Return "" ' formula not valid!
            ElseIf bIsUserDefined Then    ' for calculated columns, can't use indexes because that creates recursive replacements - not good
                ' String.Replace swaps every occurrence of this label at once, so a later match of
                ' the same text has nothing left to replace.
                sFormula = sFormula.Replace(oMatch.Value, s)
            Else    ' for columns, replace with indexes
                ' The key must contain a dot, because IndexOf returns -1 without one and Substring
                ' then throws. For example, key "12.5" splits on the first dot into
                ' Bracket("12","5").
                Dim iDot As Integer = s.IndexOf(".")
                s = ahUtility.Bracket(s.Substring(0, iDot), s.Substring(iDot + 1))
                sFormula = sFormula.Replace(oMatch.Value, s)
            End If
            i += 1
        Next

        Return sFormula
    End Function
    ''' <summary>
    ''' Scans all available columns of ds and returns the ColumnKey of the first whose
    ''' QualifiedLabel equals the label exactly, or "" when none does. IsUserDefined is always reset
    ''' to False. When alUsedColumns is supplied, each newly matched column is recorded there once.
    ''' </summary>
    Private Function GetParsedFormula(ByVal Formula As String, ByRef ds As DataStructure, ByRef IsUserDefined As Boolean, ByRef alUsedColumns As ArrayList) As String
        Dim oDSC As AHDataSourceColumn
        Dim sParsed As String = ""
        Dim al As ArrayList = ds.AvailableColumns(False, False, ahUtility.DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL, False, True, True)

        IsUserDefined = False
        For Each oDSC In al
            If oDSC.QualifiedLabel = Formula Then
                sParsed = oDSC.ColumnKey
                ' OrElse skips the Add when no list was given. A column already in the list still
                ' returns its key and is not added a second time.
                If IsNothing(alUsedColumns) OrElse alUsedColumns.Contains(oDSC) Then
                    Exit For  ' we've already used a column - that's fine for a display, but not for a formula
                End If
                alUsedColumns.Add(oDSC)
                Exit For
            End If
        Next

        Return sParsed
    End Function

    ''' <summary>
    ''' Converts a user entered formula into a formula using ObjectKeys instead of labels
    ''' </summary>
    ''' <param name="sFormula">The formula to convert</param>
    Public Function ResolveFormulaFromLabelToKeys(ByVal sFormula As String) As String
        ' Uses the active content's data structure, not myActiveDataStructure. The formula is
        ' returned unchanged when there is no active content or it has no structure.
        Dim sPar As String = sFormula
        If Not IsNothing(myActiveContent) AndAlso Not IsNothing(myActiveContent.DataStructure) Then
            sPar = myActiveContent.DataStructure.ResolveObjectLabelToKeys(sFormula)
        End If
        Return sPar
    End Function

#End Region

#End Region

End Class
