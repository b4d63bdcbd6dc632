' Models report data-source objects (NGObject2) and their columns (NGColumn2), plus condition and
' summary records used by reports. An NGObject2 owns an ordered ArrayList of NGColumn2 entries,
' each pointing back through ParentObject, and the object's label, alias, schema and key feed each
' column's Key, QualifiedLabel and QualifiedName. Formulas are held as «object».«column» tokens,
' which NGObject2 rewrites between label, physical-name and alias forms by matching tokens against
' its own columns. ngConditionalClass turns one parameter condition into an expression string
' built on "@Data.alias~" placeholders, and the nested comparer classes sort conditions and
' summaries by RowOrder.
Imports System.Xml
Imports System.Text.RegularExpressions
Imports rdServer
Imports rdServer.DatabaseEngineType

''' <summary>
''' One data-source object and its column list; column lookups and formula rewriting all scan
''' myColumns in insertion order and take the first match, so the order in which AddColumn is called
''' decides which of two look-alike columns wins.
''' </summary>
<Serializable()> Public Class NGObject2

#Region " Private Constants "

    ''' <summary>
    ''' Opening and closing token brackets; every formula token has the shape BRCT_OPN part
    ''' BRCT_PRD_BRCT part BRCT_CLS, which is also what NGColumn2.TokenFormat matches.
    ''' </summary>
    Private Const BRCT_OPN As String = "«"
    Private Const BRCT_CLS As String = "»"
    ''' <summary>
    ''' Closing bracket, period, opening bracket: joins the object part and the column part of a
    ''' token, so "Orders" and "Total" become «Orders».«Total».
    ''' </summary>
    Private Const BRCT_PRD_BRCT As String = "».«"

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' Prefix of every child column's Key, so changing it after columns are added changes all their
    ''' keys.
    ''' </summary>
    Public ObjectKey As String            'unique key to identify the DataObject in memory
    Public ObjectID As Integer          'Oracle object_id (system generated unique ID for the given object)
    ''' <summary>
    ''' The Original* fields make up OriginalIdentifier the same way ObjectID, JoinedByRelationID
    ''' and JoinDirection make up Identifier.
    ''' </summary>
    Public OriginalObjectID As Integer          'Oracle object_id (system generated unique ID for the given object)
    Public OriginalJoinedByRelationID As Integer = 0
    Public OriginalJoinDirection As Integer
    Public Checked As Boolean
    Public ObjectSchema As String         'name of the schema that the object resides in (for multi-schema databases such as MSSQL)
    Public ObjectName As String           'name of the given database object
    Public ObjectLabel As String          'user-defined label for the given object
    Public ObjectDefinition As String     'the full object name, used for views, tables, functions, user-defined functions
    Public ObjectType As String
    Public JoinedByRelationID As Integer = 0
    Public JoinDirection As Integer
    ''' <summary>
    ''' When True, the AvailableColumns indexer returns an empty list whatever filters are passed.
    ''' </summary>
    Public Broken As Boolean = False
    Public Hidden As Boolean = False
    ''' <summary>
    ''' Set by GetColumnByIDThenName when a column with the requested ID carries a different name.
    ''' </summary>
    Public HasShiftedColumns As Boolean = False
    Public CatalogObjectKey As String = ""
    ''' <summary>
    ''' Owned column list; callers receive this same instance from the Columns property, so changes
    ''' made through it show up here.
    ''' </summary>
    Private myColumns As New ArrayList    'an array of columns for the given db object
    ''' <summary>
    ''' Read through ObjectAlias, which trims it and falls back to "O" plus ObjectID when it is
    ''' blank.
    ''' </summary>
    Private myObjectAlias As String       ' unique object alias

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Comma-separated IDs of used, unrestricted columns, each followed by a comma, so columns 3
    ''' and 7 give "3,7,". ObjectID -1 or -2 short-circuits to an empty string before any column is
    ''' checked.
    ''' </summary>
    Public ReadOnly Property UsedColumns() As String
        Get

            Dim strUsedColumns As String = String.Empty
            If ObjectID = -2 Then Return strUsedColumns
            If ObjectID = -1 Then Return strUsedColumns

            Dim col As NGColumn2

            For Each col In myColumns
                If col.Used And Not col.Restricted Then
                    strUsedColumns &= col.ColumnID & ","
                End If
            Next col

            Return strUsedColumns

        End Get
    End Property

    ''' <summary>
    ''' True as soon as one column is both used and unrestricted; unlike UsedColumns it does not
    ''' check ObjectID, so it can be True while UsedColumns is empty.
    ''' </summary>
    Public ReadOnly Property Used() As Boolean
        Get
            For Each col As NGColumn2 In myColumns
                If col.Used And Not col.Restricted Then
                    Return True
                End If
            Next col
            Return False
        End Get
    End Property

    Public ReadOnly Property Columns() As ArrayList
        Get
            Return myColumns
        End Get
    End Property

    ''' <summary>
    ''' Default indexer that filters the columns and returns either the NGColumn2 instances or
    ''' StringListPair entries, depending on AsList. Inside the getter the Used parameter hides the
    ''' Used property.
    ''' </summary>
    Default Public ReadOnly Property AvailableColumns( _
        ByVal Used As Boolean, _
        ByVal AsList As Boolean, _
        ByVal Category As ahUtility.DataCategory, _
        ByVal ColumnType As NGColumn2.ColumnDefinitionType, _
        Optional ByVal ExcludeCalcStatExplanation As Boolean = False, _
        Optional ByVal bQualifiedLabel As Boolean = True _
        ) As ArrayList
        Get
            Dim retList As New ArrayList

            ' A broken object skips both loops and yields an empty list.
            If Not Broken Then
                If Used Then
                    For Each col As NGColumn2 In myColumns
                        ' Category and ColumnType are bit masks tested with And, so one call can
                        ' accept several kinds; for example ColumnType = CT_CALCULATED Or
                        ' CT_STATISTICAL (8 + 16 = 24) keeps calculated and statistical columns,
                        ' and CT_ALL (127) keeps every kind.
                        If Not col.Broken And Not col.Restricted And col.Used And (Category And ahUtility.GetDataCategory(col.DataType)) > 0 And (col.ColumnType And ColumnType) > 0 Then
                            If AsList Then
                                Dim p As New StringListPair
                                ' The pair ID is the column's Key (ObjectKey & "_" & ColumnID),
                                ' which stays unique across objects only as long as ObjectKey
                                ' differs.
                                p.ID = col.Key
                                If bQualifiedLabel Then
                                    p.Value = col.QualifiedLabel
                                Else
                                    p.Value = col.ColLabel
                                End If
                                ' Explanations are blanked only when both the caller asks for it
                                ' and ObjectID is negative; columns of objects with a non-negative
                                ' ID keep their explanation.
                                If ObjectID < 0 AndAlso ExcludeCalcStatExplanation Then
                                    p.Explanation = String.Empty
                                Else
                                    p.Explanation = col.ColumnExplanation
                                End If
                                retList.Add(p)
                            Else
                                retList.Add(col)
                            End If
                        End If
                    Next col
                Else
                    ' Same filter and output as the branch above except that the Used flag is not
                    ' required.
                    For Each col As NGColumn2 In myColumns
                        If Not col.Broken And Not col.Restricted And (Category And ahUtility.GetDataCategory(col.DataType)) > 0 And (col.ColumnType And ColumnType) > 0 Then
                            If AsList Then
                                Dim p As New StringListPair
                                p.ID = col.Key
                                If bQualifiedLabel Then
                                    p.Value = col.QualifiedLabel
                                Else
                                    p.Value = col.ColLabel
                                End If
                                If ObjectID < 0 AndAlso ExcludeCalcStatExplanation Then
                                    p.Explanation = String.Empty
                                Else
                                    p.Explanation = col.ColumnExplanation
                                End If
                                retList.Add(p)
                            Else
                                retList.Add(col)
                            End If
                        End If
                    Next col
                End If
            End If

            Return retList
        End Get

    End Property

    ''' <summary>
    ''' Joins ObjectID, relation ID and direction with underscores, so ObjectID 15 joined by
    ''' relation 0 in direction 1 gives "15_0_1"; the same table reached by a different relation
    ''' gets a different identifier.
    ''' </summary>
    Public ReadOnly Property Identifier() As String
        Get
            Return ObjectID.ToString() & "_" & JoinedByRelationID.ToString() & "_" & JoinDirection.ToString()
        End Get
    End Property

    Public ReadOnly Property OriginalIdentifier() As String
        Get
            Return OriginalObjectID.ToString() & "_" & OriginalJoinedByRelationID.ToString() & "_" & OriginalJoinDirection.ToString()
        End Get
    End Property

    ''' <summary>
    ''' An empty or Nothing schema yields the bare name; otherwise schema and name are joined with a
    ''' period, which is the object part written into name-form formula tokens.
    ''' </summary>
    Public ReadOnly Property FullObjectName() As String
        Get
            If String.IsNullOrEmpty(ObjectSchema) = True Then
                Return ObjectName
            Else
                Return ObjectSchema & "." & ObjectName    ' the fully-qualified name includes the schema prefix
            End If
        End Get
    End Property

#End Region

#Region " Public Methods "

    Public Sub AddColumn(ByVal col As NGColumn2)
        myColumns.Add(col)
    End Sub

    ''' <summary>
    ''' Rewrites label tokens such as «Orders».«Total» into physical-name tokens
    ''' «schema.Orders».«TOTAL_COL», and records each referenced column in alUsedColumns. A token
    ''' that matches no column is replaced by an empty string and drops out of the result.
    ''' </summary>
    Public Function ParseFormulaFromLabelToName(ByVal Formula As String, ByRef alUsedColumns As ArrayList) As String
        Dim sFormula As String = Formula
        Dim iMatches As MatchCollection = Regex.Matches(sFormula, NGColumn2.TokenFormat)
        Dim bcMatch As Match
        Dim currentIndex As Integer = 0

        For Each bcMatch In iMatches
            Dim sMatchValue As String = bcMatch.Value
            ' Removing only the brackets keeps the period between the two parts, so
            ' «Orders».«Total» becomes "Orders.Total", the same shape as QualifiedLabel; Trim
            ' removes only outer whitespace.
            sMatchValue = sMatchValue.Replace(BRCT_OPN, "")
            sMatchValue = sMatchValue.Replace(BRCT_CLS, "")
            sMatchValue = Trim(sMatchValue)
            Dim foundColumn As NGColumn2
            Dim sReplacedValue As String = ""
            For Each foundColumn In myColumns
                If foundColumn.QualifiedLabel = sMatchValue Then
                    sReplacedValue = BRCT_OPN & FullObjectName & BRCT_PRD_BRCT & foundColumn.ColumnName & BRCT_CLS
                    ' A Nothing list disables tracking, and a column already in the list is not
                    ' added again, so a formula that uses one column twice lists it once.
                    If IsNothing(alUsedColumns) OrElse alUsedColumns.Contains(foundColumn) Then
                        Exit For
                    End If
                    alUsedColumns.Add(foundColumn)
                    Exit For
                End If
            Next foundColumn
            ' String.Replace changes every occurrence of the token at once, so a later match with
            ' the same text finds nothing left to replace.
            sFormula = sFormula.Replace(bcMatch.Value, sReplacedValue)
            currentIndex += 1
        Next bcMatch

        Return sFormula

    End Function

    ''' <summary>
    ''' Reverses ParseFormulaFromLabelToName: a token counts only if its whole text, brackets and
    ''' spacing included, equals «FullObjectName».«ColumnName» exactly; it is then replaced by
    ''' «ObjectLabel».«ColumnLabel», and any other token is replaced by an empty string.
    ''' </summary>
    Public Function ParseFormulaFromNameToLabel(ByVal Formula As String) As String
        Dim sFormula As String = Formula
        Dim iMatches As MatchCollection = Regex.Matches(sFormula, NGColumn2.TokenFormat)
        Dim bcMatch As Match
        Dim currentIndex As Integer = 0

        For Each bcMatch In iMatches
            Dim foundColumn As NGColumn2
            Dim sReplacedValue As String = ""
            For Each foundColumn In myColumns
                If BRCT_OPN & FullObjectName & BRCT_PRD_BRCT & foundColumn.ColumnName & BRCT_CLS = bcMatch.Value Then
                    sReplacedValue = BRCT_OPN & ObjectLabel & BRCT_PRD_BRCT & foundColumn.ColumnLabel & BRCT_CLS
                    Exit For
                End If
            Next foundColumn
            sFormula = sFormula.Replace(bcMatch.Value, sReplacedValue)
            currentIndex += 1
        Next bcMatch

        Return sFormula

    End Function

    ''' <summary>
    ''' Rewrites label tokens into the alias form used when the formula is evaluated; unlike
    ''' ParseFormulaFromLabelToName it keeps no list of used columns, and a token that matches no
    ''' column is replaced by an empty string.
    ''' </summary>
    Public Function ParseFormulaFromLabel_LabelToAlias_Name(ByVal Formula As String) As String
        Dim sFormula As String = Formula
        Dim iMatches As MatchCollection = Regex.Matches(sFormula, NGColumn2.TokenFormat)
        Dim bcMatch As Match
        Dim currentIndex As Integer = 0

        For Each bcMatch In iMatches
            Dim sMatchValue As String = bcMatch.Value
            sMatchValue = sMatchValue.Replace(BRCT_OPN, "")
            sMatchValue = sMatchValue.Replace(BRCT_CLS, "")
            sMatchValue = Trim(sMatchValue)
            Dim foundColumn As NGColumn2
            Dim sReplacedValue As String = ""
            For Each foundColumn In myColumns
                If foundColumn.QualifiedLabel = sMatchValue Then
                    If foundColumn.ColumnType = NGColumn2.ColumnDefinitionType.CT_EXTENDED Then
                        ' Every period in the extended definition becomes "».«", so an extended
                        ' definition "O3.C7" turns into the token «O3».«C7».
                        sReplacedValue = BRCT_OPN & foundColumn.ExtendedDefinition.Replace(".", BRCT_PRD_BRCT) & BRCT_CLS
                        Exit For
                    Else
                        ' Other column types use the object alias, so an object with ObjectID 42
                        ' and no alias set yields «O42».«ColumnName».
                        sReplacedValue = BRCT_OPN & ObjectAlias & BRCT_PRD_BRCT & foundColumn.ColumnName & BRCT_CLS
                        Exit For
                    End If
                End If
            Next foundColumn
            sFormula = sFormula.Replace(bcMatch.Value, sReplacedValue)
            currentIndex += 1
        Next bcMatch

        Return sFormula

    End Function


    ''' <summary>
    ''' Looks up by current ColumnID first and, only if none matches, by OriginalColumnID; returns
    ''' Nothing when neither pass finds the ID.
    ''' </summary>
    Public Function GetColumn(ByVal ColumnID As Integer) As NGColumn2
        Dim rColumn As NGColumn2 = Nothing
        Dim col As NGColumn2

        For Each col In myColumns
            If col.ColumnID = ColumnID Then
                rColumn = col
                Exit For
            End If
        Next col

        If IsNothing(rColumn) Then
            For Each col In myColumns
                If col.OriginalColumnID = ColumnID Then
                    rColumn = col
                    Exit For
                End If
            Next col
        End If

        Return rColumn
    End Function
    ''' <summary>
    ''' Three passes, each tried only when the earlier ones found nothing: ID with matching name,
    ''' original ID with matching name, then name alone. A name-only match still returns a column
    ''' when the ID no longer fits.
    ''' </summary>
    Friend Function GetColumnByIDThenName(ByVal ColumnName As String, ByVal ColumnID As Integer) As NGColumn2
        Dim bShifted As Boolean = False
        Dim rColumn As NGColumn2 = Nothing
        Dim col As NGColumn2

        For Each col In myColumns
            If col.ColumnID = ColumnID Then
                If col.ColumnName = ColumnName Then
                    rColumn = col
                    Exit For
                End If
                ' The scan keeps going after a same-ID column with another name, so bShifted
                ' records that the ID now belongs to a different name even when a later pass finds
                ' the column.
                bShifted = True
            End If
        Next col

        If IsNothing(rColumn) Then
            For Each col In myColumns
                If col.OriginalColumnID = ColumnID AndAlso col.ColumnName = ColumnName Then
                    rColumn = col
                    Exit For
                End If
            Next col
        End If
        If IsNothing(rColumn) Then
            For Each col In myColumns
                If col.ColumnName = ColumnName Then
                    rColumn = col
                    Exit For
                End If
            Next col
        End If

        If Not IsNothing(rColumn) Then
            ' Assigns rather than ORs, so a lookup whose first pass matches with no name mismatch
            ' resets HasShiftedColumns to False on the owning object; nothing is changed when no
            ' column is found.
            rColumn.ParentObject.HasShiftedColumns = bShifted
        End If

        Return rColumn

    End Function

    ''' <summary>
    ''' Builds an Object element with one Column child per used, calculated or statistical column
    ''' that is not restricted. The element belongs to a private XmlDocument created here, so a
    ''' caller adding it to another document must import it first.
    ''' </summary>
    Public Function ToXML() As Xml.XmlElement
        Dim oDoc As New Xml.XmlDocument
        Dim xObj As Xml.XmlElement

        xObj = oDoc.CreateElement("Object")

        xObj.SetAttribute("ObjectID", ObjectID.ToString())
        xObj.SetAttribute("ObjectIdentifier", Identifier)
        xObj.SetAttribute("ObjectSchema", ObjectSchema)
        xObj.SetAttribute("ObjectName", ObjectName)

        ' Add the columns here
        Dim xCols As Xml.XmlElement
        xCols = oDoc.CreateElement("Columns")

        Dim xCol As Xml.XmlElement
        Dim col As NGColumn2
        For Each col In myColumns
            If (col.Used Or col.ColumnType = NGColumn2.ColumnDefinitionType.CT_CALCULATED Or col.ColumnType = NGColumn2.ColumnDefinitionType.CT_STATISTICAL) And (Not col.Restricted) Then
                xCol = oDoc.CreateElement("Column")
                xCol.SetAttribute("ColumnID", col.ColumnID)
                xCol.SetAttribute("ColumnName", col.ColumnName)

                Select Case col.ColumnType

                    Case NGColumn2.ColumnDefinitionType.CT_CALCULATED
                        ' Calculated and statistical columns overwrite the ColumnName attribute
                        ' set just above with their label and store the explanation text as
                        ' Formula.
                        xCol.SetAttribute("ColumnName", col.ColumnLabel)
                        xCol.SetAttribute("Formula", col.ColumnExplanation)
                        ' Enum values are written as their integer codes, so renumbering OleDbType
                        ' or StatisticalFunction members would change what these attributes mean.
                        xCol.SetAttribute("DataType", CInt(col.DataType).ToString)

                    Case NGColumn2.ColumnDefinitionType.CT_STATISTICAL
                        xCol.SetAttribute("ColumnName", col.ColumnLabel)
                        xCol.SetAttribute("Formula", col.ColumnExplanation)
                        xCol.SetAttribute("DataType", CInt(col.DataType).ToString)
                        xCol.SetAttribute("FunctionType", CInt(col.FunctionType).ToString)

                End Select

                xCols.AppendChild(xCol)
            End If
        Next col

        xObj.AppendChild(xCols)

        Return xObj

    End Function

#End Region

#Region " ObjectAlias  "

    ''' <summary>
    ''' Getter trims the stored alias and substitutes "O" plus ObjectID when the result is empty, so
    ''' ObjectID 42 gives "O42"; the setter trims too, so a padded value reads back without its
    ''' spaces.
    ''' </summary>
    Public Property ObjectAlias() As String
        Get

            Dim sTemp As String

            sTemp = myObjectAlias.Trim

            If sTemp = String.Empty Then
                sTemp = "O" & ObjectID
            End If

            Return sTemp

        End Get
        Set(ByVal Value As String)
            myObjectAlias = Value.Trim
        End Set
    End Property

#End Region

End Class

''' <summary>
''' One column of an NGObject2, which it reaches through ParentObject for its key, qualified label
''' and qualified name.
''' </summary>
<Serializable()> Public Class NGColumn2
    Implements ICloneable

#Region " Public Constants "

    ''' <summary>
    ''' Bit-flag values, one bit per parameter kind, so several kinds can be combined with Or into
    ''' one mask.
    ''' </summary>
    Public Enum CalculatedColumnParamType
        PT_NUMBER = &H1
        PT_TEXT = &H2
        PT_DATE = &H4
        PT_BOOLEAN = &H8
        PT_NUMBER_COLUMN = &H10
        PT_TEXT_COLUMN = &H20
        PT_DATE_COLUMN = &H40
        PT_BOOLEAN_COLUMN = &H80
        PT_RANGE = &H100       ' numeric range
    End Enum

    ''' <summary>
    ''' Bit-flag column kinds; CT_ALL sums all seven bits to 127, which passes every And test in
    ''' NGObject2.AvailableColumns.
    ''' </summary>
    Public Enum ColumnDefinitionType
        CT_DATABASE = 1
        CT_USERDEFINED = 2
        CT_VIRTUAL = 4
        CT_CALCULATED = 8
        CT_STATISTICAL = 16
        CT_AGGREGATE = 32
        CT_EXTENDED = 64
        CT_ALL = 1 + 2 + 4 + 8 + 16 + 32 + 64
    End Enum

    ''' <summary>
    ''' Written to XML by NGObject2.ToXML as its integer code for statistical columns.
    ''' </summary>
    Public Enum StatisticalFunction
        Rank = 1
        ReverseRank = 2
        Percentile = 3
        RunningTotal = 4
        DifferenceColumn = 5
    End Enum

    ''' <summary>
    ''' Matches a «object».«column» pair where each part begins with optional spaces, dashes or
    ''' underscores, then a word character. Periods are allowed in the object part, which lets
    ''' FullObjectName "schema.name" fit, but not in the column part.
    ''' </summary>
    Public Const TokenFormat As String = "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\\.""«»]*»"
    ''' <summary>
    ''' The same pattern for a single bracketed column label, again with no periods allowed.
    ''' </summary>
    Public Const ColumnLabelTokenFormat As String = "«[\s-_]*\w[^{}<>\\\.""«»]*»"

#End Region

#Region " Member Variables " ' 

    Public ColumnID As Integer
    Public OriginalColumnID As Integer
    ''' <summary>
    ''' Must be set before Key, QualifiedName or QualifiedLabel is read, since all three go through
    ''' it.
    ''' </summary>
    Public ParentObject As NGObject2  ' Owner (Parent) Object of the column
    Public ColumnType As NGColumn2.ColumnDefinitionType  ' as ColumnDefinitionType

    ''' <summary>
    ''' Used in name-form and alias-form formula tokens, and the last fallback match in
    ''' NGObject2.GetColumnByIDThenName.
    ''' </summary>
    Public ColumnName As String  ' this represents the name by which the physical column will be used when the definition is evaluated.
    Public ColumnDefinition As String
    ''' <summary>
    ''' For calculated and statistical columns this text is written out as the Formula attribute by
    ''' NGObject2.ToXML.
    ''' </summary>
    Public ColumnExplanation As String
    Public ColumnLabel As String
    Public Presentation As String
    Public DataType As System.Data.OleDb.OleDbType
    Public FunctionType As NGColumn2.StatisticalFunction  ' required for specific statistical columns
    Public DefaultFormat As String
    Public DefaultAlignment As String
    Public LinkRptID As Integer
    Public LinkURL As String
    Public Used As Boolean
    Public Broken As Boolean = False
    ''' <summary>
    ''' Restricted columns are left out of every NGObject2 listing: UsedColumns, Used,
    ''' AvailableColumns and ToXML.
    ''' </summary>
    Public Restricted As Boolean = False

    Private myColumnAlias As String
    Private myExtendedDefinition As String

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' ObjectKey and ColumnID joined with an underscore, such as "K1_7"; used as the ID of
    ''' StringListPair entries.
    ''' </summary>
    Public ReadOnly Property Key() As String
        Get
            Return ParentObject.ObjectKey & "_" & CStr(ColumnID)
        End Get
    End Property

    Public Property ExtendedDefinition() As String
        Get
            Return myExtendedDefinition
        End Get
        Set(ByVal Value As String)
            myExtendedDefinition = Value
        End Set
    End Property

    ''' <summary>
    ''' Object alias plus the column definition, so with no aliases set, ObjectID 42 and definition
    ''' TOTAL give "O42.TOTAL".
    ''' </summary>
    Public ReadOnly Property QualifiedName() As String
        Get
            Return ParentObject.ObjectAlias & "." & ColumnDefinition
        End Get
    End Property

    ''' <summary>
    ''' The parent's label and the column label joined by a period; label-form formula tokens are
    ''' compared against this text after their brackets are stripped.
    ''' </summary>
    Public ReadOnly Property QualifiedLabel() As String
        Get
            Return ParentObject.ObjectLabel & "." & ColumnLabel
        End Get
    End Property

    ''' <summary>
    ''' Getter trims and falls back to "C" plus ColumnID when empty, so ColumnID 7 with no alias
    ''' gives "C7"; the setter stores the trimmed value.
    ''' </summary>
    Public Property ColumnAlias() As String
        Get

            Dim sTemp As String

            sTemp = myColumnAlias.Trim

            If sTemp = String.Empty Then
                sTemp = "C" & ColumnID
            End If

            Return sTemp

        End Get
        Set(ByVal Value As String)
            myColumnAlias = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Bare label, chosen by AvailableColumns when bQualifiedLabel is False.
    ''' </summary>
    Public ReadOnly Property ColLabel() As String
        Get
            Return ColumnLabel
        End Get
    End Property

    Public ReadOnly Property ColID() As String
        Get
            Return CStr(ColumnID)
        End Get
    End Property

#End Region

#Region " Constructor "

    Public Sub New()

    End Sub

    'implement copy constructor, clone method, and icloneable
    Protected Sub New(ByVal Column As NGColumn2)

        ' Only the fields listed here are copied. ParentObject is shared with the source. Broken
        ' keeps its default in the copy.
        ColumnID = Column.ColumnID
        ' OriginalColumnID is carried over so GetColumn and GetColumnByIDThenName can still find
        ' the copy by its earlier ID.
        OriginalColumnID = Column.OriginalColumnID
        ParentObject = Column.ParentObject
        ColumnType = Column.ColumnType
        ColumnDefinition = Column.ColumnDefinition
        ColumnExplanation = Column.ColumnExplanation
        ColumnLabel = Column.ColumnLabel
        ColumnName = Column.ColumnName
        ' Copies the stored alias, so an alias that was never set stays unset in the copy.
        myColumnAlias = Column.myColumnAlias
        Presentation = Column.Presentation
        DataType = Column.DataType
        FunctionType = Column.FunctionType
        DefaultFormat = Column.DefaultFormat
        DefaultAlignment = Column.DefaultAlignment
        LinkRptID = Column.LinkRptID
        LinkURL = Column.LinkURL
        Used = Column.Used
        Restricted = Column.Restricted
        ExtendedDefinition = Column.ExtendedDefinition

    End Sub

    ''' <summary>
    ''' Goes through the protected copy constructor, so a clone shares ParentObject but is a
    ''' separate entry that has to be added to a column list on its own.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements ICloneable.Clone

        Return New NGColumn2(Me)

    End Function

#End Region

End Class

#Region " Report Objects "

''' <summary>
''' Kinds of a conditional class: TCT_Condition (0) compares against a data source column.
''' </summary>
Public Class BaseCondition
    Public Enum ConditionType
        TCT_Condition = 0
    End Enum
End Class

''' <summary>
''' One conditional class whose Condition parameter is turned into an expression string by
''' ConvertToString; RowOrder sets its place when sorted with ngConditionalClassComparer.
''' </summary>
<Serializable()> Public Class ngConditionalClass
    Implements ICloneable

    Public Broken As Boolean = False
    Private myConditionID As Integer
    Private myConditionType As Integer
    Private myParam As ngParameter
    Private myConditionClass As String 'used to store untranslated condition class, valid for NG datasource only
    Private myConditionClassID As Integer 'used to store ConditionClassID linking to dataType table, valid for NG datasource only
    ''' <summary>
    ''' Separate from Broken: marks a condition class that can no longer be resolved yet is kept in
    ''' the report.
    ''' </summary>
    Public ConditionClassBroken As Boolean = False 'when the valid object is broken, but still in the report.
    Public RowOrder As Integer

    Property ConditionID() As Integer
        Get
            Return myConditionID
        End Get
        Set(ByVal Value As Integer)
            myConditionID = Value
        End Set
    End Property
    Property ConditionType() As Integer
        Get
            Return myConditionType
        End Get
        Set(ByVal Value As Integer)
            myConditionType = Value
        End Set
    End Property
    Property Condition() As ngParameter
        Get
            Return myParam
        End Get
        Set(ByVal Value As ngParameter)
            myParam = Value
        End Set
    End Property
    Property ConditionClass() As String
        Get
            Return myConditionClass
        End Get
        Set(ByVal Value As String)
            myConditionClass = Value
        End Set
    End Property
    Property ConditionClassID() As Integer
        Get
            Return myConditionClassID
        End Get
        Set(ByVal Value As Integer)
            myConditionClassID = Value
        End Set
    End Property
    Public Overrides Function ToString() As String
        Return ConvertToString("")
    End Function

    Public Function ConvertToString(ByVal sAlias As String) As String
        Dim sWhere As String
        Dim pVal As ngParamValue
        Dim pVal1 As ngParamValue
        'always wrap bracket for the condition

        Dim strNot As String = "" 'in case if the operator is not between, does not contain etc, add not in front of the condition.

        ' Negated operators reuse the positive form behind a "! " prefix; the prefix is added only
        ' in the between, contains, ends-with and starts-with branches, so each negated operator
        ' reaches the result through one of those.
        If Me.Condition.Operator.ID = ahOperators.OperatorType.OP_NOTBETWEEN _
            Or Me.Condition.Operator.ID = ahOperators.OperatorType.OP_DOESNOTCONTAIN _
            Or Me.Condition.Operator.ID = ahOperators.OperatorType.OP_DOESNOTENDWITH _
            Or Me.Condition.Operator.ID = ahOperators.OperatorType.OP_DOESNOTSTARTWITH Then
            strNot = "! "
        End If

        If String.IsNullOrEmpty(sAlias) = True Then
            sAlias = Me.Condition.Column.UniqueColumnAlias
        End If


        Dim nDataCat As ahUtility.DataCategory = ahUtility.GetDataCategory(Me.Condition.Column.DataType)

        Select Case nDataCat

            Case ahUtility.DataCategory.Numeric
                Select Case Me.Condition.Operator.ID 'between and the comma operator
                    Case ahOperators.OperatorType.OP_BETWEEN, ahOperators.OperatorType.OP_NOTBETWEEN
                        ' Between takes two values, lower bound at index 0 and upper at 1, and
                        ' becomes an inclusive pair: column >= first AND column <= second.
                        pVal = CType(Me.Condition.Values(0), ngParamValue)
                        pVal1 = CType(Me.Condition.Values(1), ngParamValue)
                        sWhere = strNot & "((" & "@Data." & sAlias & "~" & " >= " & Me.GetValueString(pVal) & ")" & " AND " & "(" & "@Data." & sAlias & "~" & " <= " & Me.GetValueString(pVal1) & "))"
                    Case Else
                        pVal = CType(Me.Condition.Values(0), ngParamValue)
                        ' For all other numeric operators the operator's Syntax text sits directly
                        ' between the placeholder and the value, with no spaces added here.
                        sWhere = "@Data." & sAlias & "~" & Me.Condition.Operator.Syntax & Me.GetValueString(pVal)
                End Select

            Case ahUtility.DataCategory.DateTime
                ' With IgnoreTime, both sides are cut to their first 10 characters, the date part
                ' of a yyyy-MM-dd style string, before comparing.
                If Me.Condition.IgnoreTime = True Then
                    Select Case Me.Condition.Operator.ID 'between and the comma operator
                        Case ahOperators.OperatorType.OP_BETWEEN, ahOperators.OperatorType.OP_NOTBETWEEN
                            pVal = CType(Me.Condition.Values(0), ngParamValue)
                            pVal1 = CType(Me.Condition.Values(1), ngParamValue)
                            sWhere = strNot & "((" & "LEFT(" & """@Data." & sAlias & "~""" & ",10)" & " >= LEFT(" & """" & Me.GetValueString(pVal) & """,10)" & ") AND (" & "LEFT(" & """@Data." & sAlias & "~""" & ",10)" & " <= LEFT(" & """" & Me.GetValueString(pVal1) & """,10)" & "))"
                        Case Else
                            pVal = CType(Me.Condition.Values(0), ngParamValue)
                            sWhere = "LEFT(" & """@Data." & sAlias & "~""" & ",10)" & Me.Condition.Operator.Syntax & "LEFT(" & """" & Me.GetValueString(pVal) & """,10)"
                    End Select
                Else
                    Select Case Me.Condition.Operator.ID 'between and the comma operator
                        Case ahOperators.OperatorType.OP_BETWEEN, ahOperators.OperatorType.OP_NOTBETWEEN
                            pVal = CType(Me.Condition.Values(0), ngParamValue)
                            pVal1 = CType(Me.Condition.Values(1), ngParamValue)
                            ' Only the data side has its "T" separator swapped for a space and is
                            ' cut to 19 characters (date and time to the second); when the first
                            ' value is itself a data column, both sides are compared as whole
                            ' quoted strings.
                            If pVal.ValueType <> E_ValueType.EVT_DataColumn Then
                                sWhere = strNot & "((" & "Replace(Left(" & """@Data." & sAlias & "~""" & ",19), ""T"", "" "")" & " >= Left(" & """" & Me.GetValueString(pVal) & """,19)" & ") AND (" & "Replace(Left(" & """@Data." & sAlias & "~""" & ",19), ""T"", "" "")" & " <= Left(" & """" & Me.GetValueString(pVal1) & """,19)" & "))"
                            Else
                                sWhere = strNot & "((" & """@Data." & sAlias & "~""" & " >= " & """" & Me.GetValueString(pVal) & """" & ") AND (" & """@Data." & sAlias & "~""" & " <= " & """" & Me.GetValueString(pVal1) & """" & "))"
                            End If
                        Case Else
                            pVal = CType(Me.Condition.Values(0), ngParamValue)
                            If pVal.ValueType <> E_ValueType.EVT_DataColumn Then
                                sWhere = "Replace(Left(" & """@Data." & sAlias & "~""" & ",19), ""T"", "" "") " & Me.Condition.Operator.Syntax & " Left(" & """" & Me.GetValueString(pVal) & """,19)"
                            Else
                                sWhere = """@Data." & sAlias & "~"" " & Me.Condition.Operator.Syntax & " """ & Me.GetValueString(pVal) & """"
                            End If
                    End Select
                End If

            Case ahUtility.DataCategory.Bit
                pVal = CType(Me.Condition.Values(0), ngParamValue)
                ' The value is converted to Boolean and written as the quoted literal "True" or
                ' "False", whatever text it was stored as.
                If CType(pVal.Value, Boolean) = True Then
                    sWhere = """@Data." & sAlias & "~""" & Me.Condition.Operator.Syntax & """True"""
                Else
                    sWhere = """@Data." & sAlias & "~""" & Me.Condition.Operator.Syntax & """False"""
                End If

            Case Else
                Select Case Me.Condition.Operator.ID 'between and the comma operator
                    Case ahOperators.OperatorType.OP_BETWEEN, ahOperators.OperatorType.OP_NOTBETWEEN
                        pVal = CType(Me.Condition.Values(0), ngParamValue)
                        pVal1 = CType(Me.Condition.Values(1), ngParamValue)
                        sWhere = strNot & "((" & """@Data." & sAlias & "~""" & " >= " & """" & Me.GetValueString(pVal) & """" & ") AND (" & """@Data." & sAlias & "~""" & " <= " & """" & Me.GetValueString(pVal1) & """" & "))"
                    Case ahOperators.OperatorType.OP_CONTAINS, ahOperators.OperatorType.OP_DOESNOTCONTAIN
                        pVal = CType(Me.Condition.Values(0), ngParamValue)
                        ' Contains is tested as InStr returning a position above 0; starts-with
                        ' below uses InStr = 1, meaning the value is found at the first character.
                        sWhere = strNot & "(InStr(" & """@Data." & sAlias & "~""" & "," & """" & Me.GetValueString(pVal) & """" & ") > 0)"
                    Case ahOperators.OperatorType.OP_ENDSWITH, ahOperators.OperatorType.OP_DOESNOTENDWITH
                        pVal = CType(Me.Condition.Values(0), ngParamValue)
                        ' Ends-with is tested as the last index of the value plus its length
                        ' equalling the column text's length; for "report.pdf" and ".pdf", 6 + 4 =
                        ' 10, the full length.
                        sWhere = strNot & "((" & """@Data." & sAlias & "~""" & ".lastIndexOf(""" & Me.GetValueString(pVal) & """)" & " + """ & Me.GetValueString(pVal) & """.Length)" & " = " & """@Data." & sAlias & "~""" & ".Length)"
                    Case ahOperators.OperatorType.OP_STARTSWITH, ahOperators.OperatorType.OP_DOESNOTSTARTWITH
                        pVal = CType(Me.Condition.Values(0), ngParamValue)
                        sWhere = strNot & "(InStr(" & """@Data." & sAlias & "~""" & "," & """" & Me.GetValueString(pVal) & """" & ") = 1)"
                    Case Else
                        pVal = CType(Me.Condition.Values(0), ngParamValue)
                        sWhere = """@Data." & sAlias & "~""" & Me.Condition.Operator.Syntax & """" & Me.GetValueString(pVal) & """"
                End Select

        End Select

        Return sWhere

    End Function

    Private Function GetValueString(ByVal paramVal As ngParamValue) As String
        Select Case paramVal.ValueType
            Case E_ValueType.EVT_DataColumn
                Return "@Data." & paramVal.Column.UniqueColumnAlias & "~"
            Case Else
                Return paramVal.Value
        End Select
    End Function
    ' Constructor
    Public Sub New()

    End Sub
    ' protected Constructor (private data memebers will be set by Clone method)
    Protected Sub New(ByVal ConditionalClass As ngConditionalClass)
        myConditionID = ConditionalClass.ConditionID
        myConditionType = ConditionalClass.ConditionType
        ' Condition is copied through MemberClone while the other members are copied directly;
        ' Broken is not copied and keeps its default in the new instance.
        myParam = ConditionalClass.Condition.MemberClone
        myConditionClass = ConditionalClass.ConditionClass
        myConditionClassID = ConditionalClass.ConditionClassID
        ConditionClassBroken = ConditionalClass.ConditionClassBroken
        RowOrder = ConditionalClass.RowOrder
    End Sub

    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        Return New ngConditionalClass(Me)
    End Function

    Public Class ngConditionalClassComparer
        Implements IComparer

        ''' <summary>
        ''' Casts both arguments to ngConditionalClass and compares only RowOrder, so sorting a list
        ''' holding any other type throws at the cast.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim c As New Comparer(Globalization.CultureInfo.InvariantCulture)
            Return c.Compare(CType(x, ngConditionalClass).RowOrder, CType(y, ngConditionalClass).RowOrder)
        End Function

    End Class

End Class
''' <summary>
''' One summary entry for a report, sorted by RowOrder through ahSummaryComparer.
''' </summary>
<Serializable()> Public Class ahSummary
    Implements ICloneable
    Public Aggregation As AggregateColumn.SQLAggregation
    Public AggregationName As String
    Public AggregationLabel As String
    Public AggregationFormat As String
    Public AggregationFormatBroken As Boolean = False
    Public AggregationDefinition As String = ""
    Public RowOrder As Integer
    Public AggregationCalcUsedColumns As ArrayList = Nothing
    Public AggregationCalcUsedAggregations As ArrayList = Nothing
    Public AggregationCalcResolvedDefinition As String = ""
    Public AggregationPresentation As String = ""
    Public AggregationBroken As Boolean = False
    ' Constructor
    Public Sub New()

    End Sub

    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone is a shallow copy, so the clone shares the two ArrayList fields with the
        ' original and a change to either list shows in both.
        Return Me.MemberwiseClone()
    End Function
    Public Class ahSummaryComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim c As New Comparer(Globalization.CultureInfo.InvariantCulture)
            ' Orders summaries by RowOrder alone; entries with equal RowOrder compare as equal.
            Return c.Compare(CType(x, ahSummary).RowOrder, CType(y, ahSummary).RowOrder)
        End Function
    End Class
End Class

''' <summary>
''' Pairs a data-source column with an aggregation and a label.
''' </summary>
<Serializable()> Public Class AggregateColumn
    Implements ICloneable

    Public DataColumn As AHDataSourceColumn
    Public IncludeDetail As Boolean
    Public Aggregation As SQLAggregation
    Public AggregationLabel As String

    Private myColumnAlias As String

    ''' <summary>
    ''' Unlike NGColumn2.ColumnAlias, returns the stored value as is, with no trimming and no
    ''' fallback.
    ''' </summary>
    Public Property ColumnAlias() As String
        Get

            Return myColumnAlias

        End Get
        Set(ByVal Value As String)
            myColumnAlias = Value
        End Set
    End Property

    ''' <summary>
    ''' Members are numbered implicitly from None = 0 to AverageRunningTotals = 10, so inserting a
    ''' member renumbers every member after it.
    ''' </summary>
    Public Enum SQLAggregation
        None
        Sum
        Average
        Count
        Minimum
        Maximum
        STDEV
        DistinctCount
        Calculation
        RunningTotals
        AverageRunningTotals
    End Enum

    Public Sub New()

    End Sub


    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        Return New AggregateColumn
    End Function

End Class

#End Region
