Imports rdServer.ngDataTypes

''' <summary>
''' Abstract holder for the parts of one query: select columns, table source and type, user
''' criteria, admin criteria, sort columns and parameter sets. Identifiers are written with the
''' neutral « and » markers, and FixupSql swaps those for the quoting that each DBMS expects.
''' Subclasses supply the DBMS-specific answers, such as UsesLeftRightJoins.
''' </summary>
Public MustInherit Class ahSQLBuilderBase
    ' Bracket constants
    Protected Const BRCT_OPN As String = "«"
    ''' <summary>
    ''' Combined forms let callers emit a marker together with its spacing in one append.
    ''' </summary>
    Protected Const SPC_BRCT_OPN As String = " «"
    Protected Const BRCT_CLS As String = "»"
    Protected Const BRCT_CLS_SPC As String = "» "
    ''' <summary>
    ''' Joins the two parts of a qualified name, as FormatQualifiedName does when it turns o.id into
    ''' «o».«id».
    ''' </summary>
    Protected Const BRCT_PRD_BRCT As String = "».«"
    Protected Const BRCT_SPC_BRCT As String = "» «"

#Region "Protected member variables"

    ' These are intialized when the class is constructed
    Protected eDBType As DatabaseType
    ''' <summary>
    ''' Exposed read-only through dbConnectionType; nothing here changes it.
    ''' </summary>
    Protected eConType As ConnectionType
    ''' <summary>
    ''' Finer database tag, kept next to eDBType. The code compares it with "DB2AS400" to choose DB2
    ''' date handling, both in RemoveTime and in the Criterion formatting.
    ''' </summary>
    Protected AHDBT As String

    ' Collections, etc for the component parts of the query
    Protected iRecordLimit As Integer
    ''' <summary>
    ''' Only stored and exposed through UseParamValues in this class.
    ''' </summary>
    Protected bUseParamValues As Boolean = False
    ''' <summary>
    ''' Untyped list that keeps insertion order and holds SQLColumn, SQLLiteral and
    ''' SQLCalculatedColumn objects side by side. Readers must cast each entry by its runtime type.
    ''' </summary>
    Protected aSelectColumns As New ArrayList
    Protected sTableSource As String
    Protected sTableType As String
    ''' <summary>
    ''' User criteria, rendered through CriteriaCollection.GetCriteriaString. They are kept apart
    ''' from colAdminCriteria so the two sets can be rendered and combined separately.
    ''' </summary>
    Protected colCriteria As New CriteriaCollection
    ''' <summary>
    ''' Admin criteria. These differ from colCriteria in carrying a group ID and an include-nulls
    ''' flag, and they never use the offer-all option.
    ''' </summary>
    Protected colAdminCriteria As New CriteriaCollection
    Protected aSortColumns As New ArrayList
    ''' <summary>
    ''' Each entry is one whole ngParameterCollection added by AddSQLParameters, not a single
    ''' parameter.
    ''' </summary>
    Protected aSQLParameters As New ArrayList
#End Region
#Region "Constructor"

#End Region

#Region "Public properties"

    ''' <summary>
    ''' True once any select entry exists, whether it is a column, literal or calculated column.
    ''' </summary>
    Public ReadOnly Property HasColumns() As Boolean
        Get
            Return aSelectColumns.Count > 0
        End Get
    End Property

    Public Property RecordLimit() As Integer
        Get
            Return iRecordLimit
        End Get
        Set(ByVal Value As Integer)
            iRecordLimit = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only view of eConType.
    ''' </summary>
    Public ReadOnly Property dbConnectionType() As ConnectionType
        Get
            Return eConType
        End Get
    End Property

    Public Property UseParamValues() As Boolean
        Get
            Return bUseParamValues
        End Get
        Set(ByVal Value As Boolean)
            bUseParamValues = Value
        End Set
    End Property

#End Region

#Region "MustOverride methods depending on DBMS"

    ''' <summary>
    ''' Each DBMS subclass reports whether its join syntax uses LEFT/RIGHT join keywords.
    ''' </summary>
    Public MustOverride Function UsesLeftRightJoins() As Boolean

    ''' <summary>
    ''' Wraps a column or quoted value expression so the DBMS compares only the date part, keeping
    ''' the first ten characters of an ISO text where needed. Example: Oracle with col «o».«d» gives
    ''' TO_DATE(SUBSTR(«o».«d»,1,10),'YYYY-MM-DD'). The dt argument does not affect the result.
    ''' IsISO matters only for Sybase.
    ''' </summary>
    Public Shared Function RemoveTime(ByVal col As String, ByVal dbt As DatabaseType, ByVal ahdbt As String, ByVal dt As System.Data.OleDb.OleDbType, Optional ByVal IsISO As Boolean = False) As String
        'Remove the T if any and adds text operators for functions like DATE...
        Dim strSql As String = col
        ' Cache wraps the input in an ODBC {ts } escape without trimming. Most other branches cut
        ' the text to ten characters before converting it.
        Select Case dbt
            Case DatabaseType.DB_TYPE_CACHE : strSql = "{ts " & col & "}"
            ' AS400 DB2 applies DATE to the expression directly. Other DB2 variants first take the
            ' first ten characters.
            Case DatabaseType.DB_TYPE_DB2 : If ahdbt = "DB2AS400" Then strSql = String.Format("DATE({0})", col) Else strSql = String.Format("DATE(SUBSTR({0},1,10))", col)
            Case DatabaseType.DB_TYPE_INFORMIX : strSql = String.Format("EXTEND(SUBSTR({0}, 0, 10), YEAR TO DAY)", col)
            Case DatabaseType.DB_TYPE_MYSQL : strSql = String.Format("STR_TO_DATE({0}, '%Y-%m-%dT%H:%i:%s')", col)
            Case DatabaseType.DB_TYPE_ORACLE : strSql = String.Format("TO_DATE(SUBSTR({0},1,10),'YYYY-MM-DD')", col)
            Case DatabaseType.DB_TYPE_PI : strSql = String.Format("REPLACE(SUBSTR({0},1,10),'T',' ')", col)
            ' Sybase uses a varchar(10) cut when IsISO is set and varchar(11) otherwise, then
            ' converts back to datetime.
            Case DatabaseType.DB_TYPE_SYBASE : If IsISO Then strSql = "CONVERT(datetime,CONVERT(varchar(10)," & col & ",0),0)" Else strSql = "CONVERT(datetime,CONVERT(varchar(11)," & col & ",0),0)"
            Case DatabaseType.DB_TYPE_POSTGRESQL : strSql = String.Format("to_date(SUBSTR({0},1,10),'YYYY-MM-DD')", col)
            ' SQL Server and any database not listed above take the first ten characters and
            ' convert them with CONVERT style 121.
            Case Else : strSql = "CONVERT(datetime,SUBSTRING(" & col & ",1,10),121)"
        End Select
        Return strSql
    End Function

    ''' <summary>
    ''' Turns the neutral markers into the DBMS's identifier quotes. Replacement is plain text over
    ''' the whole statement, so every « and » is affected, including any inside string literals. Any
    ''' type not listed, PI among them, comes back unchanged with its markers still in place.
    ''' </summary>
    Public Shared Function FixupSql(ByVal Sql As String, ByVal DBType As ahUtility.DatabaseType) As String
        Select Case DBType
            Case ahUtility.DatabaseType.DB_TYPE_ACCESS, ahUtility.DatabaseType.DB_TYPE_SQLSERVER
                Sql = Sql.Replace("«", "[").Replace("»", "]")
            Case ahUtility.DatabaseType.DB_TYPE_ORACLE
                Sql = Sql.Replace("«", """").Replace("»", """")
            Case ahUtility.DatabaseType.DB_TYPE_POSTGRESQL
                Sql = Sql.Replace("«", """").Replace("»", """")
            Case ahUtility.DatabaseType.DB_TYPE_MYSQL
                Sql = Sql.Replace("«", "`").Replace("»", "`")
            Case ahUtility.DatabaseType.DB_TYPE_CACHE, ahUtility.DatabaseType.DB_TYPE_DB2, ahUtility.DatabaseType.DB_TYPE_INFORMIX, ahUtility.DatabaseType.DB_TYPE_SAND, ahUtility.DatabaseType.DB_TYPE_SYBASE
                ' These databases receive bare identifiers, so the markers are simply removed.
                Sql = Sql.Replace("«", String.Empty).Replace("»", String.Empty)
            Case Else

        End Select
        Return Sql
    End Function

#End Region

#Region "Add query elements public methods"

    ''' <summary>
    ''' The column's display name and aggregation stay at whatever SQLColumn sets by default.
    ''' </summary>
    Public Sub AddSelectColumn(ByVal QualifiedName As String, ByVal DataType As System.Data.OleDb.OleDbType)
        Dim myColumn As New SQLColumn(QualifiedName, DataType)
        aSelectColumns.Add(myColumn)
    End Sub

    Public Sub AddSelectColumn(ByVal QualifiedName As String, ByVal DataType As System.Data.OleDb.OleDbType, ByVal FriendlyName As String)
        Dim myColumn As New SQLColumn(QualifiedName, DataType)
        myColumn.FriendlyName = FriendlyName
        aSelectColumns.Add(myColumn)
    End Sub

    ''' <summary>
    ''' Aggregation is assigned before FriendlyName. Both are plain property sets, so their order
    ''' makes no difference here.
    ''' </summary>
    Public Sub AddSelectColumn(ByVal QualifiedName As String, ByVal DataType As System.Data.OleDb.OleDbType, ByVal FriendlyName As String, ByVal AggregateFunction As String)
        Dim myColumn As New SQLColumn(QualifiedName, DataType)

        myColumn.Aggregation = AggregateFunction
        myColumn.FriendlyName = FriendlyName
        aSelectColumns.Add(myColumn)
    End Sub

    ''' <summary>
    ''' A literal carries no data type, unlike the column overloads.
    ''' </summary>
    Public Sub AddSelectLiteral(ByVal Literal As String, ByVal Aggregation As String, ByVal FriendlyName As String)
        Dim myLiteral As New SQLLiteral(Literal)

        myLiteral.Aggregation = Aggregation
        myLiteral.FriendlyName = FriendlyName
        aSelectColumns.Add(myLiteral)
    End Sub

    ''' <summary>
    ''' Overridable so a DBMS subclass can change how calculated columns are recorded. An empty
    ''' AggregateFunction means no aggregation is given.
    ''' </summary>
    Public Overridable Sub AddSelectCalculatedColumn(ByVal Definition As String, ByVal DataType As System.Data.OleDb.OleDbType, ByVal FriendlyName As String, Optional ByVal AggregateFunction As String = "")
        Dim myColumn As New SQLCalculatedColumn(Definition, DataType)

        myColumn.Aggregation = AggregateFunction
        myColumn.FriendlyName = FriendlyName
        aSelectColumns.Add(myColumn)
    End Sub

    ''' <summary>
    ''' GarlanixOp becomes the criterion's LogicalOperation, which GetCriteriaString writes in front
    ''' of every criterion except the first. Level sets the nesting depth, and the group ID stays
    ''' empty, so all user criteria share one group.
    ''' </summary>
    Public Sub AddCriterion(ByVal Term As SQLTerm, ByVal GarlanixOp As String, ByVal [Operator] As String, ByVal Values As ArrayList, ByVal Ask As Boolean, ByVal Request As Boolean, ByVal IgnoreTime As Boolean, Optional ByVal Level As Integer = 0, Optional ByVal bOfferAllOption As Boolean = False)
        Dim oCriterion As New Criterion(Term, GarlanixOp, [Operator], Values, Ask, Request, eDBType, AHDBT, IgnoreTime, Level, bOfferAllOption)
        colCriteria.Add(oCriterion)
    End Sub

    ''' <summary>
    ''' The empty argument slot keeps bOfferAllOption at False. sGroupID lets GetCriteriaString
    ''' close and reopen parentheses where the group changes. bIncludeNulls adds an OR ... IS NULL
    ''' branch.
    ''' </summary>
    Public Sub AddAdminCriterion(ByVal Term As SQLTerm, ByVal GarlanixOp As String, ByVal [Operator] As String, ByVal Values As ArrayList, ByVal Ask As Boolean, ByVal Request As Boolean, ByVal IgnoreTime As Boolean, Optional ByVal Level As Integer = 0, Optional ByVal sGroupID As String = "", Optional ByVal bIncludeNulls As Boolean = False)
        Dim oCriterion As New Criterion(Term, GarlanixOp, [Operator], Values, Ask, Request, eDBType, AHDBT, IgnoreTime, Level, , sGroupID, bIncludeNulls)
        colAdminCriteria.Add(oCriterion)
    End Sub

    ''' <summary>
    ''' Overwrites any earlier source. Only the last call counts.
    ''' </summary>
    Public Sub SetTableSource(ByVal TableName As String)
        sTableSource = TableName
    End Sub

    Public Sub SetTableType(ByVal TableType As String)
        sTableType = TableType
    End Sub

#End Region

#Region "SQL Parameters methods"
    ''' <summary>
    ''' Adds a reference to the collection as a single entry. Duplicate additions are not detected,
    ''' so the same collection can appear twice.
    ''' </summary>
    Public Sub AddSQLParameters(ByRef params As ngParameterCollection)
        aSQLParameters.Add(params)
    End Sub

    ''' <summary>
    ''' Returns the live list, not a copy, so changes made by the caller show up in the builder.
    ''' </summary>
    Public Function GetSQLParameters() As ArrayList
        Return aSQLParameters
    End Function
#End Region

#Region "Protected member classes"

    ''' <summary>
    ''' Strongly typed list of Criterion that also renders its members as one parenthesised boolean
    ''' expression.
    ''' </summary>
    Protected Class CriteriaCollection
        Inherits CollectionBase
        Public Sub Add(ByVal oCriterion As Criterion)
            List.Add(oCriterion)
        End Sub

        ''' <summary>
        ''' An index outside 0..Count-1 is silently ignored instead of raising an error.
        ''' </summary>
        Public Sub Remove(ByVal index As Integer)
            If index > Count - 1 Or index < 0 Then
                Exit Sub
            End If
            List.RemoveAt(index)
        End Sub

        ''' <summary>
        ''' Out-of-range indexes throw from the underlying list. DirectCast throws if an entry is
        ''' not a Criterion.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As Criterion
            Get
                Return DirectCast(List(index), Criterion)
            End Get
        End Property

        ''' <summary>
        ''' Gives SQL syntax; script syntax needs GetCriteriaString(True).
        ''' </summary>
        Public Overrides Function ToString() As String
            Return GetCriteriaString(False)
        End Function

        ''' <summary>
        ''' Despite its name, iCurrentLevel is the position of the current criterion. Levels are
        ''' compared with the next criterion's level to open or close the difference. Example with A
        ''' at level 0 and B at level 1 joined by OR: ( ( ( A ) OR ( B ) ) ). An empty collection
        ''' returns an empty string. The first criterion's LogicalOperation is never written.
        ''' </summary>
        Public Function GetCriteriaString(Optional ByVal bScriptSyntax As Boolean = False) As String
            Dim sResult As New System.Text.StringBuilder()
            Dim oCriterion As Criterion
            Dim iCount As Integer = Me.Count - 1
            Dim iCurrentLevel As Integer = 0
            Dim j As Integer
            ' "-1" is a sentinel meaning that no group has been opened yet. The first criterion
            ' replaces it and opens the outer parenthesis.
            Dim sCurrentGroupID As String = "-1"
            For Each oCriterion In Me
                If sCurrentGroupID = "-1" Then
                    sCurrentGroupID = oCriterion.GroupID
                    sResult.Append(" ( ")
                ElseIf sCurrentGroupID <> oCriterion.GroupID Then
                    ' A change of group closes the previous group before the logical operator is
                    ' written, producing ) AND ( between groups.
                    sResult.Append(" ) ")
                End If
                If iCurrentLevel > 0 Then
                    sResult.Append(oCriterion.LogicalOperation & " ")
                End If
                If sCurrentGroupID <> oCriterion.GroupID Then
                    sResult.Append(" ( ")
                    sCurrentGroupID = oCriterion.GroupID
                End If
                ' A first criterion that starts deeper than level 0 opens one parenthesis for each
                ' level it starts below zero.
                If iCurrentLevel = 0 And oCriterion.Level > 0 Then
                    For j = 1 To oCriterion.Level
                        sResult.Append(" ( ")
                    Next
                End If
                ' When the next criterion is deeper, this opens enough parentheses to reach its
                ' level. For example, going from level 1 to level 3 opens two. When the next one
                ' is not deeper, the loop runs zero times.
                If iCurrentLevel < iCount Then
                    For j = oCriterion.Level To Me(iCurrentLevel + 1).Level - 1
                        sResult.Append(" ( ")
                    Next
                End If
                sResult.Append(" ( ")
                If bScriptSyntax Then
                    sResult.Append(oCriterion.ScriptOutput)
                Else
                    sResult.Append(oCriterion.Output)
                End If
                sResult.Append(" ) ")
                ' When the next criterion is shallower, this closes the difference; from level 3
                ' to level 1 it closes two.
                If iCurrentLevel < iCount Then
                    For j = Me(iCurrentLevel + 1).Level + 1 To oCriterion.Level
                        sResult.Append(" ) ")
                    Next
                Else
                    For j = 0 To oCriterion.Level - 1
                        sResult.Append(" ) ")
                    Next
                    sResult.Append(" ) ")
                End If
                iCurrentLevel += 1
            Next

            Return sResult.ToString()
        End Function
    End Class

    ''' <summary>
    ''' One condition: a term, an operator name, its values and flags. It renders either as SQL
    ''' (Output) or as a script expression (ScriptOutput).
    ''' </summary>
    Protected Class Criterion
        Private myTerm As SQLTerm
        Private sLogicalOperation As String
        Private sOperator As String
        Private alValues As ArrayList
        Private bAsk As Boolean
        Private bRequest As Boolean
        Private myDBType As DatabaseType
        Private myAHDBType As String
        ''' <summary>
        ''' Public so GetCriteriaString can read the nesting depth of neighbouring criteria.
        ''' </summary>
        Public Level As Integer = 0
        ''' <summary>
        ''' Criteria with equal GroupID values that sit next to each other share one parenthesised
        ''' group.
        ''' </summary>
        Public GroupID As String = ""
        Private myIgnoreTime As Boolean = False
        Private myOfferAllOption As Boolean = False
        Private myIncludeNulls As Boolean = False

        ''' <summary>
        ''' The DBMS type and tag are captured here so that rendering later does not depend on the
        ''' builder.
        ''' </summary>
        Public Sub New(ByVal SQLTerm As SQLTerm, ByVal LogicalOperation As String, ByVal [Operator] As String, ByVal Values As ArrayList, ByVal Ask As Boolean, ByVal Request As Boolean, ByVal DatabaseType As DatabaseType, ByVal AHDBType As String, ByVal IgnoreTime As Boolean, Optional ByVal Level As Integer = 0, Optional ByVal bOfferAllOption As Boolean = False, Optional ByVal grpID As String = "", Optional ByVal bIncludeNulls As Boolean = False)
            myDBType = DatabaseType
            sLogicalOperation = LogicalOperation
            myTerm = SQLTerm
            sOperator = [Operator]
            alValues = Values
            ' Only the first value is inspected, and only the exact strings "0" and "1" change.
            ' Any other text, and any later list entries, stay as they are.
            If ((Not IsNothing(alValues)) AndAlso alValues.Count > 0 AndAlso myTerm.DataType = OleDb.OleDbType.Boolean AndAlso myDBType = DatabaseType.DB_TYPE_POSTGRESQL) Then
                'the values from FES show bit, not boolean, values. For PostgreSQL, we need the value to be true/false, not 1/0.
                Dim tmpParam As ngParamValue = alValues.Item(0)
                If (tmpParam.Value = "0") Then
                    tmpParam.Value = "false"
                ElseIf (tmpParam.Value = "1") Then
                    tmpParam.Value = "true"
                End If
            End If
            bAsk = Ask
            bRequest = Request
            myAHDBType = AHDBType
            Me.Level = Level
            Me.GroupID = grpID
            myIgnoreTime = IgnoreTime
            myOfferAllOption = bOfferAllOption
            myIncludeNulls = bIncludeNulls
        End Sub

        Public Property LogicalOperation() As String
            Get
                Return sLogicalOperation
            End Get
            Set(ByVal Value As String)
                sLogicalOperation = Value
            End Set
        End Property

        ''' <summary>
        ''' Builds "term operator value", then optionally wraps it for the offer-all or
        ''' include-nulls cases. The term text comes first, and the operator is appended or inserted
        ''' around it depending on the branch.
        ''' </summary>
        Public Function Output() As String
            Dim s As New System.Text.StringBuilder()

            Dim iDataCategory As DataCategory
            Dim sOp As String
            Dim sReturn As String
            Dim dataType As System.Data.OleDb.OleDbType

            iDataCategory = GetDataCategory(myTerm.DataType)
            sOp = sOperator.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            dataType = myTerm.DataType
            s.Append(myTerm.Value & " ")
            ' Prompted Oracle criteria on Unicode text columns get special list handling. All
            ' other combinations append the translated operator normally.
            If (bAsk Or bRequest) AndAlso myDBType = DatabaseType.DB_TYPE_ORACLE Then
                'We want a like, not equal, for Oracle text.
                If dataType = OleDb.OleDbType.LongVarWChar OrElse dataType = OleDb.OleDbType.VarWChar OrElse dataType = OleDb.OleDbType.WChar Then
                    Select Case sOperator.ToLower()
                        ' For prompted Oracle text lists, the pipe-delimited list text is later
                        ' placed in front and matched against '%|' || term || '|%'. The whole
                        ' result reads <list> LIKE '%|' || term || '|%', so a value matches only
                        ' as a complete pipe-bounded entry.
                        Case "in list", "in cascading list"
                            s.Insert(0, " LIKE '%|' || ")
                            s.Append(" || '|%'")
                        Case "not in list", "not in cascading list"
                            s.Insert(0, " NOT LIKE '%|' || ")
                            s.Append(" || '|%'")
                        Case Else
                            s.Append(TranslateOperator(sOperator) & " ")
                    End Select
                Else
                    s.Append(TranslateOperator(sOperator) & " ")
                End If

            Else
                s.Append(TranslateOperator(sOperator) & " ")
            End If
            ' Null tests take no value, so nothing follows the operator.
            If sOp <> "is null" And sOp <> "is not null" Then
                If (sOperator.ToLower() = "in list" OrElse sOperator.ToLower() = "not in list" OrElse sOperator.ToLower() = "in cascading list" OrElse sOperator.ToLower() = "not in cascading list") AndAlso (bAsk Or bRequest) AndAlso myDBType = DatabaseType.DB_TYPE_ORACLE Then
                    If dataType = OleDb.OleDbType.LongVarWChar OrElse dataType = OleDb.OleDbType.VarWChar OrElse dataType = OleDb.OleDbType.WChar Then
                        ' Inserting at position 0 puts the list text before the LIKE that was
                        ' built above.
                        s.Insert(0, TranslateValue(iDataCategory, sOperator, alValues, myTerm.DataType) & " ")
                    Else
                        s.Append(TranslateValue(iDataCategory, sOperator, alValues, myTerm.DataType) & " ")
                    End If
                Else
                    s.Append(TranslateValue(iDataCategory, sOperator, alValues, myTerm.DataType) & " ")
                End If
            End If

            ' Produces ( 'ask' = 'default' OR expr ). When the request token resolves to the blank
            ' default that GetDefaultBlankValueForAskParameters returns, the whole condition is
            ' true, which offers an "all" choice. DateTime and Text are quoted; Numeric and any
            ' other category are left bare.
            If myOfferAllOption Then
                Dim ask As String
                ask = "@Request." + myTerm.FriendlyName + "~"
                Dim defval As String
                defval = GetDefaultBlankValueForAskParameters(iDataCategory)
                Select Case iDataCategory
                    Case ahUtility.DataCategory.DateTime
                        defval = "'" + defval + "'"
                        ask = "'" + ask + "'"
                    Case ahUtility.DataCategory.Numeric
                    Case ahUtility.DataCategory.Text
                        defval = "'" + defval + "'"
                        ask = "'" + ask + "'"
                End Select
                'build a sql statement that allows all to be chosen
                sReturn = " ( " + ask + " = " + defval + " OR " + s.ToString() + " ) "
            ElseIf myIncludeNulls = True And sOp <> "is null" And sOp <> "is not null" Then
                ' The OR is not wrapped here. GetCriteriaString puts each Output inside ( ... ),
                ' which keeps the OR from mixing with neighbouring criteria. Null tests are
                ' excluded because they already address NULL.
                sReturn = s.ToString() + " OR " + myTerm.Value + " IS NULL "
            Else
                sReturn = s.ToString()
            End If

            Return sReturn

        End Function

        Public Function ScriptOutput() As String
            ' Output the criterion in script syntax
            Dim s As New System.Text.StringBuilder()

            Dim iDataCategory As DataCategory
            Dim sOp As String
            Dim sReturn As String

            iDataCategory = GetDataCategory(myTerm.DataType)
            sOp = sOperator.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Dim ahOps As New ahOperators()
            Dim myOp As ahOperator = ahOps.Item(sOperator)

            ' Every branch below compares against this single data token.
            Dim value As String = "@Data." + myTerm.Value + "~"

            Select Case myOp.ID
                ' In script form a null test becomes a comparison with an empty string.
                Case ahOperators.OperatorType.OP_ISNULL : s.Append("""" + value + """ = """"")
                Case ahOperators.OperatorType.OP_ISNOTNULL : s.Append("""" + value + """ <> """"")
                Case ahOperators.OperatorType.OP_STARTSWITH, ahOperators.OperatorType.OP_DOESNOTSTARTWITH
                    If myOp.ID = ahOperators.OperatorType.OP_DOESNOTSTARTWITH Then s.Append("NOT ")
                    ' Numeric data tokens stay bare; other categories are quoted so that the
                    ' string methods apply to text.
                    If iDataCategory = DataCategory.Numeric Then s.Append(value) Else s.Append("""" & value & """")
                    s.Append(".StartsWith(")
                    s.Append(TranslateValueForScript(iDataCategory, sOperator, alValues, myTerm.DataType) & " ")
                    s.Append(")")
                Case ahOperators.OperatorType.OP_CONTAINS, ahOperators.OperatorType.OP_DOESNOTCONTAIN, ahOperators.OperatorType.OP_LIKE, ahOperators.OperatorType.OP_NOTLIKE
                    If myOp.ID = ahOperators.OperatorType.OP_DOESNOTCONTAIN OrElse myOp.ID = ahOperators.OperatorType.OP_NOTLIKE Then s.Append("NOT ")
                    If iDataCategory = DataCategory.Numeric Then s.Append(value) Else s.Append("""" & value & """")
                    s.Append(".Contains(")
                    s.Append(TranslateValueForScript(iDataCategory, sOperator, alValues, myTerm.DataType) & " ")
                    s.Append(")")
                Case ahOperators.OperatorType.OP_ENDSWITH, ahOperators.OperatorType.OP_DOESNOTENDWITH
                    If myOp.ID = ahOperators.OperatorType.OP_DOESNOTENDWITH Then s.Append("NOT ")
                    If iDataCategory = DataCategory.Numeric Then s.Append(value) Else s.Append("""" & value & """")
                    s.Append(".EndsWith(")
                    s.Append(TranslateValueForScript(iDataCategory, sOperator, alValues, myTerm.DataType) & " ")
                    s.Append(")")
                ' The script has no IN operator, so list membership is tested as a substring
                ' match.
                Case ahOperators.OperatorType.OP_INLIST, ahOperators.OperatorType.OP_NOTINLIST, ahOperators.OperatorType.OP_INDATAENTRYLIST, ahOperators.OperatorType.OP_NOTINDATAENTRYLIST, ahOperators.OperatorType.OP_INCASCADINGLIST, ahOperators.OperatorType.OP_NOTINCASCADINGLIST
                    If myOp.ID = ahOperators.OperatorType.OP_NOTINLIST OrElse myOp.ID = ahOperators.OperatorType.OP_NOTINCASCADINGLIST OrElse myOp.ID = ahOperators.OperatorType.OP_NOTINDATAENTRYLIST Then s.Append("NOT ")
                    s.Append("(")
                    Dim tmp As String = TranslateValueForScript(iDataCategory, sOperator, alValues, myTerm.DataType)
                    ' Both sides are padded with commas so only whole entries match. For numbers
                    ' this gives ("," + "@CommaDelimitNumbers.Request.F~" + ",").Contains("," +
                    ' "@Data.T~" + ","). For non-numbers the list text is already quoted by
                    ' TranslateValueForScript, and the data token is wrapped in apostrophes.
                    If iDataCategory = DataCategory.Numeric Then s.Append("("","" + """ & tmp & """ + "","").Contains("","" + """ & value & """ + "","")") Else s.Append("("","" + " & tmp & " + "","").Contains("","" + ""'" & value & "'"" + "","")")
                    s.Append(")")
                Case ahOperators.OperatorType.OP_BETWEEN, ahOperators.OperatorType.OP_NOTBETWEEN
                    If myOp.ID = ahOperators.OperatorType.OP_NOTBETWEEN Then s.Append("NOT ")
                    s.Append("(")
                    ' For between, TranslateValueForScript returns a format string with {0} where
                    ' the data token goes. Numeric and DateTime substitute the bare token; other
                    ' categories quote it first.
                    Dim tmp As String = TranslateValueForScript(iDataCategory, sOperator, alValues, myTerm.DataType)
                    Select Case iDataCategory
                        Case DataCategory.Numeric : s.Append(String.Format(tmp, value))
                        Case DataCategory.DateTime : s.Append(String.Format(tmp, value))
                        Case Else
                            Dim s2 As String = """" & value & """"
                            s.Append(String.Format(tmp, s2))
                    End Select
                    s.Append(")")
                Case Else
                    Select Case iDataCategory
                        Case DataCategory.Numeric : s.Append(value)
                        ' Dates are compared on their first ten characters on both sides, so the
                        ' time of day is ignored.
                        Case DataCategory.DateTime : s.Append("LEFT(""" & value & """,10)")
                        Case Else : s.Append("""" & value & """")
                    End Select
                    s.Append(" ")
                    ' Equality is written as == here; every other operator uses the syntax from
                    ' ahOperators.
                    If myOp.ID = ahOperators.OperatorType.OP_EQUALTO Then
                        s.Append("== ")
                    Else
                        s.Append(myOp.Syntax & " ")
                    End If
                    If iDataCategory = DataCategory.DateTime Then
                        s.Append("LEFT(")
                        s.Append(TranslateValueForScript(iDataCategory, sOperator, alValues, myTerm.DataType) & " ")
                        s.Append(",10)")
                    Else
                        s.Append(TranslateValueForScript(iDataCategory, sOperator, alValues, myTerm.DataType) & " ")
                    End If
            End Select

            'build a sql statement that allows all to be chosen
            If myOfferAllOption Then
                Dim ask As String
                ask = "@Request." + myTerm.FriendlyName + "~"
                Dim defval As String
                defval = GetDefaultBlankValueForAskParameters(iDataCategory)
                Select Case iDataCategory
                    Case ahUtility.DataCategory.DateTime
                        defval = """" + defval + """"
                        ask = """" + ask + """"
                    Case ahUtility.DataCategory.Numeric
                    Case ahUtility.DataCategory.Text
                        defval = """" + defval + """"
                        ask = """" + ask + """"
                End Select
                sReturn = " ( " + ask + " = " + defval + " OR " + s.ToString() + " ) "
            ElseIf myIncludeNulls = True And sOp <> "is null" And sOp <> "is not null" Then
                ' In the script, a missing value counts as an empty data token, so "include nulls"
                ' becomes a comparison with "".
                sReturn = s.ToString() + " OR """ + value + """ = """" "
            Else
                sReturn = s.ToString()
            End If
            Return sReturn
        End Function

        ''' <summary>
        ''' Creates a new ahOperators on each call and returns the SQL syntax of the named operator.
        ''' </summary>
        Private Function TranslateOperator(ByVal OperatorName As String) As String
            Dim o As New ahOperators()

            Return o.Item(OperatorName).Syntax

        End Function

        Private Function RemoveT(ByVal col As String, ByVal dt As System.Data.OleDb.OleDbType) As String
            Dim strSql As String = col
            'Remove the T if any and adds text operators for functions like DATE...
            Select Case myDBType
                ' DB2, Informix and PostgreSQL choose a timestamp or a date conversion from dt.
                ' Callers pass the term's data type.
                Case DatabaseType.DB_TYPE_DB2 : If dt = OleDb.OleDbType.DBTimeStamp Then strSql = String.Format("TIMESTAMP(REPLACE(SUBSTR('{0}',1,19), 'T', ' '))", col) Else strSql = String.Format("DATE(SUBSTR('{0}',1,10))", col)
                Case DatabaseType.DB_TYPE_INFORMIX : If dt = OleDb.OleDbType.DBTimeStamp Then strSql = String.Format("EXTEND(REPLACE(SUBSTR('{0}', 0, 19),'T',' '), YEAR TO SECOND)", col) Else strSql = String.Format("EXTEND(SUBSTR('{0}', 0, 10), YEAR TO DAY)", col)
                Case DatabaseType.DB_TYPE_CACHE : strSql = "{ts '" & col & "'}"
                Case DatabaseType.DB_TYPE_MYSQL : strSql = String.Format("STR_TO_DATE(REPLACE('{0}', 'T', ' '), '%Y-%m-%d %H:%i:%s')", col)
                Case DatabaseType.DB_TYPE_ORACLE : strSql = String.Format("TO_DATE(REPLACE(SUBSTR('{0}',1,19),'T',' '),'YYYY-MM-DD HH24:MI:SS')", col)
                Case DatabaseType.DB_TYPE_PI : strSql = String.Format("REPLACE(SUBSTR('{0}',1,19),'T',' ')", col)
                Case DatabaseType.DB_TYPE_SYBASE
                    'Cannot include the value side of a WHERE clause in a stored procedure if you use the CONVERT command.
                    'So I'm using the two-fold method of pulling the parts out and putting them back together.
                    strSql = String.Format("CONVERT(datetime, ISNULL(STUFF(SUBSTRING('{0}',1,19), CHARINDEX('T','{0}'), 1, ' '), SUBSTRING('{0}',1,19)))", col)
                Case DatabaseType.DB_TYPE_POSTGRESQL : If dt = OleDb.OleDbType.DBTimeStamp Then strSql = String.Format("to_timestamp(REPLACE('{0}', 'T', ' '), 'YYYY-MM-DD HH24:MI:SS')", col) Else strSql = String.Format("to_date(REPLACE('{0}', 'T', ' '), 'YYYY-MM-DD HH24:MI:SS')", col)
                ' SQL Server and any database not listed use CONVERT style 121 after the same
                ' T-to-space change.
                Case Else : strSql = String.Format("CONVERT(datetime, REPLACE(SUBSTRING('{0}',1,19),'T',' '), 121)", col)
            End Select
            Return strSql
        End Function

        ''' <summary>
        ''' Works in three stages: choose the raw text of each value (request tokens when prompted,
        ''' otherwise the stored values); quote or convert each value by data category; join the
        ''' results according to the operator. iParams is the last index the middle stage formats,
        ''' and -1 skips that stage entirely. sValues starts with one slot so that prompted paths
        ''' can write index 0 even with no stored values.
        ''' </summary>
        Private Function TranslateValue(ByVal iDataCategory As Integer, ByVal sOperator As String, ByVal alValues As ArrayList, Optional ByVal dbt As System.Data.OleDb.OleDbType = OleDb.OleDbType.Empty) As String
            Dim sValues() As String = New String(0) {}
            Dim iParams As Integer
            Dim value As ngParamValue
            If alValues.Count > 0 Then
                ReDim sValues(alValues.Count - 1)
                iParams = sValues.Length - 1
            Else
                iParams = -1
            End If

            ' Put parentheses around the values of operators that expect it
            Dim sOp As String = sOperator.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Dim AhResources As New ahResourceManager("DorneDex")
            Dim i As Integer
            Dim bIsString As Boolean = (dbt = OleDb.OleDbType.LongVarWChar OrElse dbt = OleDb.OleDbType.VarWChar OrElse dbt = OleDb.OleDbType.WChar)

            ' Prompted criteria take their values from request tokens named after the term's
            ' FriendlyName. Stored values only decide whether a data column's term or a named
            ' input filter is used instead.
            If bAsk Or bRequest Then
                Select Case sOp
                    Case "between", "not between"
                        ' Guarantees two slots even when zero or one value was supplied. The upper
                        ' bound then falls back to the B token.
                        If sValues.Length < 2 Then ReDim Preserve sValues(1)
                        If alValues.Count > 0 Then
                            value = CType(alValues(0), ngParamValue)
                            If value.ValueType = E_ValueType.EVT_DataColumn Then
                                sValues(0) = value.Term
                            ElseIf value.ValueType = E_ValueType.EVT_InputFilter Then
                                ' For between, the lower bound token gets suffix A and the upper
                                ' bound suffix B. With no stored values, a term named F yields
                                ' @Request.FA~ and @Request.FB~.
                                sValues(0) = "@Request." & value.Value & "~"
                            Else
                                sValues(0) = "@Request." & myTerm.FriendlyName & "A~"
                            End If
                        Else
                            sValues(0) = "@Request." & myTerm.FriendlyName & "A~"
                        End If
                        If alValues.Count > 1 Then
                            value = CType(alValues(1), ngParamValue)
                            If value.ValueType = E_ValueType.EVT_DataColumn Then
                                sValues(1) = value.Term
                            ElseIf value.ValueType = E_ValueType.EVT_InputFilter Then
                                sValues(1) = "@Request." & value.Value & "~"
                            Else
                                sValues(1) = "@Request." & myTerm.FriendlyName & "B~"
                            End If
                        Else
                            sValues(1) = "@Request." & myTerm.FriendlyName & "B~"
                        End If
                        iParams = 1
                    ' The list becomes a single token that expands to a delimited list, so only
                    ' slot 0 is used.
                    Case "in list", "not in list", "in cascading list", "not in cascading list"
                        If iDataCategory = DataCategory.Numeric Then
                            sValues(0) = "@CommaDelimitNumbers.Request." & myTerm.FriendlyName & "~"
                        ElseIf myDBType = DatabaseType.DB_TYPE_ORACLE AndAlso bIsString Then
                            ' Oracle Unicode text turns the application's "rdInputValueDelimiter"
                            ' separator into pipes and wraps the list in pipes, which pairs with
                            ' the LIKE form built in Output. This needs a current HTTP context
                            ' with that application value set.
                            sValues(0) = "'|' || REPLACE(N'@Request." & myTerm.FriendlyName + "~', '" & System.Web.HttpContext.Current.Application.Get("rdInputValueDelimiter").ToString() & "', '|') || '|'"
                        Else
                            sValues(0) = "@CommaDelimitText.Request." & myTerm.FriendlyName & "~"
                        End If
                        iParams = 0
                    Case "in data entry list", "not in data entry list"
                        If iDataCategory = DataCategory.Numeric Then
                            sValues(0) = "@CommaDelimitNumbers.Request." & myTerm.FriendlyName & "~"
                        Else
                            sValues(0) = "@CommaDelimitText.Request." & myTerm.FriendlyName & "~"
                        End If
                        iParams = 0
                    Case Else
                        ' Select @params based on control type
                        If alValues.Count > 0 Then
                            value = CType(alValues(0), ngParamValue)
                            If value.ValueType = E_ValueType.EVT_DataColumn Then
                                sValues(0) = value.Term
                            ElseIf value.ValueType = E_ValueType.EVT_InputFilter Then
                                sValues(0) = "@Request." & value.Value & "~"
                            Else
                                sValues(0) = "@Request." & myTerm.FriendlyName & "~"
                            End If
                        Else
                            sValues(0) = "@Request." & myTerm.FriendlyName & "~"
                        End If
                        iParams = 0
                End Select
            Else
                ' Non-prompted criteria take each stored value in order. Data columns give their
                ' term, input filters give a request token, session parameters give a session
                ' token, and anything else gives its literal value.
                For i = 0 To alValues.Count - 1
                    value = CType(alValues(i), ngParamValue)
                    If sOp = "in list" OrElse sOp = "not in list" OrElse sOp = "in data entry list" OrElse sOp = "not in data entry list" OrElse sOp = "in cascading list" OrElse sOp = "not in cascading list" Then
                        ' A session parameter inside a list stands for a whole delimited list.
                        ' iParams is set to 0, so only the first slot is quoted later.
                        If value.ValueType = E_ValueType.EVT_SessionParameter Then
                            If iDataCategory = DataCategory.Numeric Then
                                sValues(i) = "@CommaDelimitNumbers.Session." & value.Value & "~"
                            ElseIf myDBType = DatabaseType.DB_TYPE_ORACLE AndAlso bIsString Then
                                sValues(i) = "'|' || REPLACE(N'@Session." & value.Value + "~', '" & System.Web.HttpContext.Current.Application.Get("rdInputValueDelimiter").ToString() & "', '|') || '|'"
                            Else
                                sValues(i) = "@CommaDelimitText.Session." & value.Value & "~"
                            End If
                            iParams = 0
                        Else
                            sValues(i) = value.Value
                        End If
                    ElseIf value.ValueType = E_ValueType.EVT_DataColumn Then
                        sValues(i) = value.Term
                    ElseIf value.ValueType = E_ValueType.EVT_InputFilter Then
                        sValues(i) = "@Request." & value.Value & "~"
                    ElseIf value.ValueType = E_ValueType.EVT_SessionParameter Then
                        sValues(i) = "@Session." & value.Value & "~"
                    Else
                        sValues(i) = value.Value
                    End If
                Next
            End If
            ' Numeric values appear in neither case, so they pass through unquoted. Text-like
            ' values have apostrophes doubled first, then wildcards added, then quotes. For a
            ' contains criterion on ab'c the result is '%ab''c%'.
            Select Case iDataCategory
                Case DataCategory.Text, DataCategory.Boolean, DataCategory.DateTimeString, _
                  DataCategory.Binary
                    For i = 0 To iParams
                        If alValues.Count > i Then
                            value = CType(alValues(i), ngParamValue)
                            If value.ValueType <> E_ValueType.EVT_DataColumn Then
                                If value.ValueType = E_ValueType.EVT_SessionParameter Then
                                    ' List session tokens are skipped because the comma-delimit
                                    ' token already produces the list form.
                                    If sOp <> "in list" AndAlso sOp <> "not in list" AndAlso sOp <> "in data entry list" AndAlso sOp <> "not in data entry list" AndAlso sOp <> "in cascading list" AndAlso sOp <> "not in cascading list" Then
                                        If myDBType = DatabaseType.DB_TYPE_ORACLE AndAlso bIsString Then
                                            sValues(i) = "N'" & FormatWildcardValue(sOperator, HandleApostrophe(sValues(i).ToString())) & "'"
                                        Else
                                            sValues(i) = "'" & FormatWildcardValue(sOperator, HandleApostrophe(sValues(i).ToString())) & "'"
                                        End If
                                    End If
                                ElseIf value.ValueType = E_ValueType.EVT_Filter Then
                                    ' For Oracle Unicode columns, EVT_Filter values that contain a
                                    ' request token are fully quoted with the N prefix. Otherwise
                                    ' only N is prefixed to the formatted value.
                                    If myDBType = DatabaseType.DB_TYPE_ORACLE AndAlso bIsString Then
                                        If (sValues(i).Contains("@Request.")) Then
                                            sValues(i) = "N'" & FormatWildcardValue(sOperator, HandleApostrophe(sValues(i).ToString())) & "'"
                                        Else
                                            sValues(i) = "N" + FormatWildcardValue(sOperator, HandleApostrophe(sValues(i).ToString()))
                                        End If
                                    Else
                                        sValues(i) = "'" & FormatWildcardValue(sOperator, HandleApostrophe(sValues(i).ToString())) & "'"
                                    End If
                                Else
                                    If myDBType = DatabaseType.DB_TYPE_ORACLE AndAlso bIsString Then
                                        sValues(i) = "N'" & FormatWildcardValue(sOperator, HandleApostrophe(sValues(i).ToString())) & "'"
                                    Else
                                        sValues(i) = "'" & FormatWildcardValue(sOperator, HandleApostrophe(sValues(i).ToString())) & "'"
                                    End If
                                End If
                            End If
                        Else
                            ' No value supplied (since this is admin view criteria probably)
                            sValues(i) = "'" & FormatWildcardValue(sOperator, HandleApostrophe(sValues(i).ToString())) & "'"
                        End If
                    Next
                Case DataCategory.DateTime

                    For i = 0 To iParams
                        If alValues.Count > i Then
                            value = CType(alValues(i), ngParamValue)
                            If value.ValueType <> E_ValueType.EVT_DataColumn Then
                                ' AS400 DB2 wraps the value in DATE('...'). Non-prompted values
                                ' containing "ahGroupByValue" are cut to ten characters first.
                                If myAHDBType = "DB2AS400" Then
                                    If (Not bAsk And Not bRequest) And sValues(i).ToString().IndexOf("ahGroupByValue") > -1 Then
                                        sValues(i) = String.Format("DATE(SUBSTR('{0}',1,10))", HandleApostrophe(sValues(i)))
                                    Else
                                        sValues(i) = String.Format("DATE('{0}')", HandleApostrophe(sValues(i)))
                                    End If
                                Else
                                    If myIgnoreTime Then
                                        ' With IgnoreTime both sides are reduced to the date.
                                        ' Passing True for IsISO changes only the Sybase cut
                                        ' width, here versus the default used for missing values
                                        ' below.
                                        sValues(i) = RemoveTime("'" & HandleApostrophe(sValues(i)) & "'", myDBType, myAHDBType, myTerm.DataType, True)
                                    Else
                                        ' Without IgnoreTime the full date and time is kept
                                        ' through RemoveT.
                                        sValues(i) = RemoveT(HandleApostrophe(sValues(i)), dbt)
                                    End If
                                End If
                            End If
                        Else
                            If myIgnoreTime Then
                                sValues(i) = RemoveTime("'" & HandleApostrophe(sValues(i)) & "'", myDBType, myAHDBType, myTerm.DataType)
                            Else
                                sValues(i) = RemoveT(HandleApostrophe(sValues(i)), dbt)
                            End If
                        End If
                    Next
            End Select
            Dim sReturn As String

            sReturn = String.Empty

            ' Between gives "a AND b". Lists give "(...)". Null tests give an empty string. Every
            ' other operator uses only the first value.
            Select Case sOp.ToLower
                Case "between", "not between"
                    sReturn = sValues(0) & " AND " & sValues(1)
                Case "in list", "not in list", "in data entry list", "not in data entry list", "in cascading list", "not in cascading list"
                    If bAsk Or bRequest Then
                        If myDBType = DatabaseType.DB_TYPE_ORACLE AndAlso bIsString Then
                            ' Oracle list text went through HandleApostrophe and quoting above, so
                            ' tripled and doubled apostrophes are collapsed back to single ones to
                            ' restore the REPLACE expression.
                            sReturn = "(" & sValues(0).Replace("'''", "'").Replace("''", "'") & ")"
                        Else
                            ' The quotes added around the delimit token are stripped, so
                            ' '@CommaDelimitText.Request.F~' becomes
                            ' (@CommaDelimitText.Request.F~).
                            sReturn = "(" & sValues(0).Replace("'", "") & ")"
                        End If
                    Else
                        ' Stored text values a and b become ('a','b').
                        sReturn = String.Join(",", sValues)
                        sReturn = "(" & sReturn & ")"
                    End If
                Case "is null", "is not null"

                Case Else
                    sReturn = sValues(0).ToString()
            End Select

            Return sReturn
        End Function

        Private Function TranslateValueForScript(ByVal iDataCategory As Integer, ByVal sOperator As String, ByVal alValues As ArrayList, Optional ByVal dbt As System.Data.OleDb.OleDbType = OleDb.OleDbType.Empty) As String
            Dim sValues() As String = New String(0) {}
            Dim iParams As Integer
            Dim value As ngParamValue
            If alValues.Count > 0 Then
                ReDim sValues(alValues.Count - 1)
                iParams = sValues.Length - 1
            Else
                iParams = -1
            End If

            ' Put parentheses around the values of operators that expect it
            Dim sOp As String = sOperator.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Dim AhResources As New ahResourceManager("DorneDex")
            Dim i As Integer

            If bAsk Or bRequest Then
                Select Case sOp
                    Case "between", "not between"
                        If sValues.Length < 2 Then ReDim Preserve sValues(1)
                        If alValues.Count > 0 Then
                            value = CType(alValues(0), ngParamValue)
                            If value.ValueType = E_ValueType.EVT_DataColumn Then
                                sValues(0) = "@Data." & value.Term & "~"
                            ElseIf value.ValueType = E_ValueType.EVT_InputFilter Then
                                sValues(0) = "@Request." & value.Value & "~"
                            Else
                                sValues(0) = "@Request." & myTerm.FriendlyName & "A~"
                            End If
                        Else
                            sValues(0) = "@Request." & myTerm.FriendlyName & "A~"
                        End If
                        If alValues.Count > 1 Then
                            value = CType(alValues(1), ngParamValue)
                            If value.ValueType = E_ValueType.EVT_DataColumn Then
                                sValues(1) = "@Data." & value.Term & "~"
                            ElseIf value.ValueType = E_ValueType.EVT_InputFilter Then
                                sValues(1) = "@Request." & value.Value & "~"
                            Else
                                sValues(1) = "@Request." & myTerm.FriendlyName & "B~"
                            End If
                        Else
                            sValues(1) = "@Request." & myTerm.FriendlyName & "B~"
                        End If
                        iParams = 1
                    Case "in list", "not in list", "in data entry list", "not in data entry list", "in cascading list", "not in cascading list"
                        If iDataCategory = DataCategory.Numeric Then
                            sValues(0) = "@CommaDelimitNumbers.Request." & myTerm.FriendlyName & "~"
                        Else
                            sValues(0) = "@CommaDelimitText.Request." & myTerm.FriendlyName & "~"
                        End If
                        iParams = 0
                    Case Else
                        ' Select @params based on control type
                        If alValues.Count > 0 Then
                            value = CType(alValues(0), ngParamValue)
                            If value.ValueType = E_ValueType.EVT_DataColumn Then
                                sValues(0) = "@Data." & value.Term & "~"
                            ElseIf value.ValueType = E_ValueType.EVT_InputFilter Then
                                sValues(0) = "@Request." & value.Value & "~"
                            Else
                                sValues(0) = "@Request." & myTerm.FriendlyName & "~"
                            End If
                        Else
                            sValues(0) = "@Request." & myTerm.FriendlyName & "~"
                        End If
                        iParams = 0
                End Select
            Else
                For i = 0 To alValues.Count - 1
                    value = CType(alValues(i), ngParamValue)
                    If sOp = "in list" OrElse sOp = "not in list" OrElse sOp = "in data entry list" OrElse sOp = "not in data entry list" OrElse sOp = "in cascading list" OrElse sOp = "not in cascading list" Then
                        If value.ValueType = E_ValueType.EVT_SessionParameter Then
                            If iDataCategory = DataCategory.Numeric Then
                                sValues(i) = "@CommaDelimitNumbers.Session." & value.Value & "~"
                            Else
                                sValues(i) = "@CommaDelimitText.Session." & value.Value & "~"
                            End If
                            iParams = 0
                        Else
                            sValues(i) = value.Value
                        End If
                    ElseIf value.ValueType = E_ValueType.EVT_DataColumn Then
                        sValues(i) = "@Data." & value.Term & "~"
                    ElseIf value.ValueType = E_ValueType.EVT_InputFilter Then
                        sValues(i) = "@Request." & value.Value & "~"
                    ElseIf value.ValueType = E_ValueType.EVT_SessionParameter Then
                        sValues(i) = "@Session." & value.Value & "~"
                    Else
                        sValues(i) = value.Value
                    End If
                Next
            End If

            Select Case iDataCategory
                ' DateTime is quoted here as text because the script compares dates with
                ' LEFT(...,10), not with DBMS functions.
                Case DataCategory.Text, DataCategory.Boolean, DataCategory.DateTimeString, DataCategory.DateTime, _
                    DataCategory.Binary
                    For i = 0 To iParams
                        If alValues.Count > i Then
                            value = CType(alValues(i), ngParamValue)
                            If value.ValueType = E_ValueType.EVT_SessionParameter Then
                                If sOp <> "in list" AndAlso sOp <> "not in list" AndAlso sOp <> "in data entry list" AndAlso sOp <> "not in data entry list" AndAlso sOp <> "in cascading list" AndAlso sOp <> "not in cascading list" Then
                                    ' List session tokens stay unquoted because they expand into a
                                    ' delimited list themselves.
                                    sValues(i) = """" & HandleApostrophe(sValues(i).ToString()) & """"
                                End If
                            Else
                                sValues(i) = """" & HandleApostrophe(sValues(i).ToString()) & """"
                            End If
                        Else
                            ' No value supplied (since this is admin view criteria probably)
                            sValues(i) = """" & HandleApostrophe(sValues(i).ToString()) & """"
                        End If
                    Next
            End Select
            Dim sReturn As String

            sReturn = String.Empty

            Select Case sOp.ToLower
                Case "between", "not between"
                    If iDataCategory = DataCategory.DateTime Then
                        ' Returns a format string whose {0} ScriptOutput fills with the data
                        ' token. Dates compare only their first ten characters, so the between
                        ' test is inclusive of whole days at both ends.
                        sReturn = "((LEFT(""{0}"",10) >= LEFT(" & sValues(0) & ",10)) AND (LEFT(""{0}"",10) <= LEFT(" & sValues(1) & ",10)))"
                    Else
                        ' Numeric and other categories compare the whole values with >= and <=.
                        sReturn = "( {0} >= " & sValues(0) & " ) AND ( {0} <= " & sValues(1) & " )"
                    End If
                Case "in list", "not in list", "in data entry list", "not in data entry list", "in cascading list", "not in cascading list"
                    If bAsk Or bRequest Then
                        ' Formatting with "{0}" returns the string as it is, so the result is the
                        ' list token with apostrophes removed, without parentheses.
                        sReturn = String.Format("{0}", sValues(0).Replace("'", ""))
                    Else
                        sReturn = String.Join(",", sValues)
                        sReturn = String.Format("{0}", sReturn)
                    End If
                Case "is null", "is not null"

                Case Else
                    sReturn = sValues(0).ToString()
            End Select

            Return sReturn
        End Function

        ''' <summary>
        ''' The operator name is matched case-insensitively. Contains wraps the value in %,
        ''' starts-with appends %, ends-with prepends %, and the negated forms do the same. For
        ''' example, "starts with" on ab gives ab%.
        ''' </summary>
        Private Function FormatWildcardValue(ByVal sOp As String, ByVal sVal As String) As String
            Dim sTmp As String
            Select Case sOp.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                Case "CONTAINS", "DOES NOT CONTAIN"
                    sTmp = "%" + sVal + "%"
                Case "STARTS WITH", "DOES NOT START WITH"
                    sTmp = sVal + "%"
                Case "ENDS WITH", "DOES NOT END WITH"
                    sTmp = "%" + sVal
                Case Else
                    sTmp = sVal
            End Select
            Return sTmp
        End Function

        ''' <summary>
        ''' Doubles every single quote, the SQL escape inside a quoted literal. Callers apply it
        ''' before adding the surrounding quotes.
        ''' </summary>
        Public Function HandleApostrophe(ByVal Value As String) As String
            Return Value.Replace("'", "''")
        End Function
    End Class

    ''' <summary>
    ''' One ORDER BY entry plus its XML description for the sort filter.
    ''' </summary>
    Protected Class SortColumn
        Public myTerm As SQLTerm
        Public myDirection As String
        Private bEncloseInBrackets As Boolean

        ''' <summary>
        ''' Direction defaults to ascending, and identifiers are wrapped in markers unless bBrackets
        ''' is False.
        ''' </summary>
        Public Sub New(ByRef Term As SQLTerm, Optional ByVal Direction As String = "ASC", Optional ByVal bBrackets As Boolean = True)
            myTerm = Term
            myDirection = TranslateDirection(Direction)
            bEncloseInBrackets = bBrackets
        End Sub

        ''' <summary>
        ''' Any spelling not recognised falls back to ASC, so a direction is always produced.
        ''' </summary>
        Private Function TranslateDirection(ByVal Direction As String) As String

            Select Case Direction.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Case "asc", "ascending"
                    Return "ASC"
                Case "dsc", "desc", "descending"
                    Return "DESC"
                Case Else
                    Return "ASC"
            End Select

        End Function

        ''' <summary>
        ''' Called with the already translated ASC or DESC. Lower-casing maps those to Ascending or
        ''' Descending.
        ''' </summary>
        Private Function TranslateDirectionToInfo(ByVal Direction As String) As String

            Select Case Direction.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Case "asc", "ascending"
                    Return "Ascending"
                Case "dsc", "desc", "descending"
                    Return "Descending"
                Case Else
                    Return "Ascending"
            End Select

        End Function

        ''' <summary>
        ''' Aliased terms sort by their friendly name, others by their value. Example: unaliased
        ''' Total with DESC gives «Total» DESC. A name that already starts with « is used as it is.
        ''' </summary>
        Public Function Output() As String
            Dim s As String
            ' Generate output for SELECT statement
            If myTerm.IsAliased Then
                s = myTerm.FriendlyName
            Else
                s = myTerm.Value
            End If
            If bEncloseInBrackets Then
                If Not s.StartsWith(BRCT_OPN) Then
                    s = BRCT_OPN + s + BRCT_CLS_SPC + myDirection
                Else
                    s = s + " " + myDirection
                End If
            Else
                s = s + " " + myDirection
            End If
            Return s
        End Function

        ''' <summary>
        ''' The element ID is "srtCol" plus the friendly name, so two sorts on the same friendly
        ''' name get the same ID. Any category other than Numeric or DateTime is reported as Text.
        ''' </summary>
        Public Function ToXML(ByRef xmlDoc As System.Xml.XmlDocument) As System.Xml.XmlElement
            Dim Element As System.Xml.XmlElement
            Element = xmlDoc.CreateElement("SortFilter")
            Element.SetAttribute("SortColumn", myTerm.FriendlyName)
            Select Case GetDataCategory(myTerm.DataType)
                Case DataCategory.Numeric
                    Element.SetAttribute("DataType", "Number")
                Case DataCategory.DateTime
                    Element.SetAttribute("DataType", "Date")
                Case Else
                    Element.SetAttribute("DataType", "Text")
            End Select
            Element.SetAttribute("ID", "srtCol" + myTerm.FriendlyName)
            Element.SetAttribute("SortSequence", TranslateDirectionToInfo(myDirection))
            Return Element
        End Function
    End Class

    ''' <summary>
    ''' One joined table with its join type and join column pairs.
    ''' </summary>
    Protected Class JoinRelation
        Private sJoinType As String
        Private sTableSchema As String
        Private sTableName As String
        Private sTableType As String
        Private sTableAlias As String
        Private myJoinColumns As JoinColumns

        Public Sub New(ByVal JoinType As String, ByVal TableSchema As String, ByVal TableName As String, ByVal TableType As String, ByVal sTableAlias As String, ByRef cJoinColumns As JoinColumns)
            sJoinType = JoinType
            sTableSchema = TableSchema
            sTableName = TableName
            sTableType = TableType
            Me.sTableAlias = sTableAlias
            myJoinColumns = cJoinColumns
            ' Each JoinOn has its two column names rewritten through FormatQualifiedName once,
            ' during construction.
            For Each oJoin As JoinOn In myJoinColumns
                oJoin.Column1 = FormatQualifiedName(oJoin.Column1, oJoin.Column1Type)
                oJoin.Column2 = FormatQualifiedName(oJoin.Column2, oJoin.Column2Type)
            Next
        End Sub

        Public ReadOnly Property JoinType() As String
            Get
                Return sJoinType
            End Get
        End Property

        Public ReadOnly Property TableSchema() As String
            Get
                Return sTableSchema
            End Get
        End Property

        Public ReadOnly Property TableName() As String
            Get
                Return sTableName
            End Get
        End Property

        Public ReadOnly Property TableType() As String
            Get
                Return sTableType
            End Get
        End Property

        Public ReadOnly Property TableAlias() As String
            Get
                Return sTableAlias
            End Get
        End Property

        Public ReadOnly Property JoinColumns() As JoinColumns
            Get
                Return myJoinColumns
            End Get
        End Property

        ''' <summary>
        ''' Joins schema and table with a period when a schema is present. No identifier markers are
        ''' added here.
        ''' </summary>
        Public ReadOnly Property FullTableName() As String
            Get
                Dim s As String
                If String.IsNullOrEmpty(sTableSchema) Then
                    s = sTableName
                Else
                    s = sTableSchema & "." & sTableName
                End If
                Return s
            End Get
        End Property

        ''' <summary>
        ''' Names of type "U", and names already starting with «, are left alone. Otherwise the name
        ''' is split at its first period: o.id becomes «o».«id», and a.b.c becomes «a».«b.c». The
        ''' name must contain a period, or Substring throws.
        ''' </summary>
        Private Function FormatQualifiedName(ByVal sQualifiedName As String, ByVal sType As String) As String
            Dim s As String = sQualifiedName
            If Not s.StartsWith(BRCT_OPN) And sType <> "U" Then
                Dim i As Integer = s.IndexOf(".")
                s = BRCT_OPN & s.Substring(0, i) & BRCT_PRD_BRCT & s.Substring(i + 1) & BRCT_CLS
            End If
            Return s
        End Function
    End Class

#End Region

End Class
