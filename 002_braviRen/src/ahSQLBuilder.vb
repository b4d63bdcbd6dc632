Imports System.Text
Imports System.Xml
Imports ahUtility

Public Class ahSQLBuilder
    Inherits ahSQLBuilderBase

#Region "Private Variables"
    ''''''''''''''''''''''''''''''''
    'Private variables
    ''''''''''''''''''''''''''''''''
    Private bUseDistinct As Boolean
    Private bUseANSI As Boolean ' use ANSI standard for joins

    'Private variables for FROM clause
    Private sTableAlias As String
    Private aJoinRelations As New ArrayList

    'Private variables for WHERE Clause
    Private colSubCriteria As New ahSQLBuilderBase.CriteriaCollection

    'Private variables for GROUPBY cause
    Private aGroupColumns As New ArrayList
#End Region

#Region "Constructor"
    Public Sub New(ByVal DatabaseType As ahUtility.DatabaseType, ByVal AHDBType As String, ByVal UseANSI As Boolean, _
                        ByVal conType As ahUtility.ConnectionType)
        eDBType = DatabaseType
        AHDBT = AHDBType
        ' The ANSI flag only affects Oracle joins. Other databases always get JOIN ... ON
        ' syntax.
        bUseANSI = UseANSI
        eConType = conType
    End Sub
#End Region

#Region "Public Properties"
    ''''''''''''''''''''''''''''''''
    'Public Properties
    ''''''''''''''''''''''''''''''''

    'Flag that indicates that the distinct flag should be set on the select clause.
    Public Property Distinct() As Boolean
        Get
            Return bUseDistinct
        End Get
        Set(ByVal value As Boolean)
            bUseDistinct = value
        End Set
    End Property

    'Flag that indicates that there are joins in this SQL.
    Public ReadOnly Property HasJoins() As Boolean
        Get
            If IsNothing(aJoinRelations) Then
                Return False
            Else
                Return aJoinRelations.Count > 0
            End If
        End Get
    End Property
#End Region

#Region "Public Methods"
    'This subroutine is used to add Group columns to the query.
    Public Sub AddGroupColumn(ByVal ColumnID As String, ByVal QualifiedName As String, ByVal DataType As System.Data.OleDb.OleDbType, ByVal FriendlyName As String)
        ' A ColumnID of "0" stores the name as a calculated expression. Any other ID stores it
        ' as a plain column.
        If ColumnID = "0" Then
            Dim groupOn As New SQLCalculatedColumn(QualifiedName, DataType)
            groupOn.FriendlyName = FriendlyName
            aGroupColumns.Add(groupOn)
        Else
            Dim groupOn As New SQLColumn(QualifiedName, DataType)
            groupOn.FriendlyName = FriendlyName
            aGroupColumns.Add(groupOn)
        End If

    End Sub

    'This subroutine is used to add a joined table to the query.
    Public Sub AddRelation(ByVal JoinType As String, _
                                ByVal TableSchema As String, _
                                ByVal TableName As String, _
                                ByVal TableType As String, _
                                ByVal TableAlias As String, _
                                ByRef cJoinColumns As JoinColumns)
        'Calculate Join Expression here (Outer Join)
        Dim oJoinRelation As New JoinRelation(JoinType, TableSchema, TableName, TableType, TableAlias, cJoinColumns)
        aJoinRelations.Add(oJoinRelation)
    End Sub

    'This subroutine is used to add a subcriterion of the where clause.
    Public Sub AddSubCriterion(ByVal Term As SQLTerm, _
                               ByVal GarlanixOp As String, _
                               ByVal [Operator] As String, _
                               ByVal Values As ArrayList, _
                               ByVal Ask As Boolean, _
                               ByVal Request As Boolean, _
                               ByVal IgnoreTime As Boolean, _
                               ByVal Level As Integer)
        ' Sub-criteria are combined into the WHERE clause after the filter criteria, and
        ' joined to them with AND.
        Dim oCriterion As New Criterion(Term, GarlanixOp, [Operator], Values, Ask, Request, eDBType, AHDBT, IgnoreTime, Level)
        colSubCriteria.Add(oCriterion)
    End Sub

    'This subroutine is used to add a column to the sort part of this query.
    Public Sub AddSortColumn(ByVal QualifiedName As String, ByVal DataType As System.Data.OleDb.OleDbType, ByVal FriendlyName As String, ByVal Direction As String, ByVal bEncloseInBrackets As Boolean)
        Dim oColumn As New SQLColumn(QualifiedName, DataType)
        oColumn.FriendlyName = FriendlyName
        Dim oSortColumn As New ahSQLBuilderBase.SortColumn(oColumn, Direction, bEncloseInBrackets)
        aSortColumns.Add(oSortColumn)
    End Sub

    'This subroutine is used to set the alias of the main table of this query.
    Public Sub SetTableAlias(ByVal TableAlias As String)
        sTableAlias = TableAlias
    End Sub

    ' Builds the SQL statement for this query.
    Public Shadows Function Output(Optional ByVal eleDataLayer As System.Xml.XmlElement = Nothing, _
                                   Optional ByVal bIsActiveSQL As Boolean = False) As String
        'Build the SELECT clause
        Dim sSQLExpression As New StringBuilder(2048) 'Initial buffer size of 2048
        sSQLExpression.Append("SELECT ")
        If bUseDistinct Then
            sSQLExpression.Append("DISTINCT ")
        End If
        sSQLExpression.Append(vbCrLf)

        ' Used to hold new sort columns that do
        ' not exist in select clause for Informix
        Dim colInformixSort As New Collection

        'Add column names here
        If aSelectColumns.Count > 0 Then
            For Each oSelectColumn As SQLTerm In aSelectColumns
                ' DB2, MySQL and PostgreSQL use STDDEV instead of STDEV
                If ((eDBType = DatabaseType.DB_TYPE_DB2) Or (eDBType = DatabaseType.DB_TYPE_MYSQL) Or (eDBType = DatabaseType.DB_TYPE_POSTGRESQL)) AndAlso oSelectColumn.IsAggregated AndAlso oSelectColumn.Aggregation = "STDEV" Then
                    ' This changes the stored term, not just the output text, so the rename
                    ' stays on the term after this call.
                    oSelectColumn.Aggregation = "STDDEV"
                End If

                sSQLExpression.Append(oSelectColumn.Output)
                sSQLExpression.Append(", " & vbCrLf)
            Next
            'Remove last comma
            sSQLExpression.Remove(sSQLExpression.Length - 4, 4)
        End If

        ' Sort (ORDER BY) columns need to be positioned within the SELECT clause
        If aSortColumns.Count > 0 Then
            ' The separator is appended before the loop. The checks on the last four
            ' characters then decide whether each sort item needs a leading comma, and remove
            ' a separator left dangling after the last item.
            sSQLExpression.Append(", " & vbCrLf)
            For Each oSortColumn As ahSQLBuilderBase.SortColumn In aSortColumns
                ' DB2, MySQL and PostgreSQL use STDDEV instead of STDEV
                If ((eDBType = DatabaseType.DB_TYPE_DB2) Or (eDBType = DatabaseType.DB_TYPE_MYSQL) Or (eDBType = DatabaseType.DB_TYPE_POSTGRESQL)) AndAlso oSortColumn.myTerm.IsAggregated AndAlso oSortColumn.myTerm.Aggregation = "STDEV" Then
                    oSortColumn.myTerm.Aggregation = "STDDEV"
                End If
                ' A sort term is added to the select list only if its FriendlyName, in brackets,
                ' does not already appear in the text built so far. The cast requires myTerm
                ' to be an SQLColumn; AddSortColumn here only stores SQLColumn terms.
                If Not sSQLExpression.ToString.Contains("«" & DirectCast(oSortColumn.myTerm, SQLColumn).FriendlyName.Trim("«"c, "»"c) & "»") Then
                    ' Column does not exist in buffer
                    If sSQLExpression.ToString.Substring(sSQLExpression.Length - 4).Contains(",") Then
                        sSQLExpression.Append(oSortColumn.myTerm.Output)
                        sSQLExpression.Append(", " & vbCrLf)
                    Else
                        sSQLExpression.Append(", " & oSortColumn.myTerm.Output)
                        sSQLExpression.Append(", " & vbCrLf)
                    End If
                Else
                    'Ignore if already exists
                    If sSQLExpression.ToString.Substring(sSQLExpression.Length - 4).Contains(",") Then sSQLExpression.Remove(sSQLExpression.Length - 4, 4)
                End If
            Next
            'Remove last comma
            If sSQLExpression.ToString.Substring(sSQLExpression.Length - 4).Contains(",") Then sSQLExpression.Remove(sSQLExpression.Length - 4, 4)
        End If

        ' FROM clause
        If sTableType = "V" Then ' If virtual table (filled dynamically)
            Select Case eDBType
                Case DatabaseType.DB_TYPE_INFORMIX
                    sSQLExpression.Append(vbCrLf & " FROM TABLE(MULTISET(" & sTableSource & "))")
                Case Else
                    sSQLExpression.Append(vbCrLf & " FROM (" & sTableSource & ")")
            End Select
        Else 'For normal tables
            'Determine if sTableSource has embolden quotes, only if with table functions and schema qualifiers
            If sTableSource.IndexOf("(") > -1 Then  'table function with no schema qualifiers
                If sTableSource.IndexOf(".") > -1 Then 'table function with schema qualifiers
                    sSQLExpression.Append(vbCrLf & " FROM «" & sTableSource.Replace(".", BRCT_PRD_BRCT).Replace("(", "»(")) 'remove dot
                Else 'table function with no schema qualifiers
                    sSQLExpression.Append(vbCrLf & " FROM «" & sTableSource.Replace("(", "»("))
                End If
            Else 'Non-table functions
                If sTableSource.IndexOf(".") > -1 Then 'has schema qualifiers
                    sSQLExpression.Append(vbCrLf & " FROM «" & sTableSource.Replace(".", BRCT_PRD_BRCT) & "»") 'remove dot
                Else 'has no schema qualifiers
                    sSQLExpression.Append(vbCrLf & " FROM «" & sTableSource & "»")
                End If
            End If
        End If

        'Check if sTableAlias is empty before output
        If sTableAlias <> "" Then
            sSQLExpression.Append(SPC_BRCT_OPN & sTableAlias & "»")
        End If

        'Add Joins here
        Dim sJoinRule As String = ""
        For Each oJoinRelation As JoinRelation In aJoinRelations
            Select Case eDBType
                'Oracle
                Case DatabaseType.DB_TYPE_ORACLE
                    If bUseANSI Then
                        ' Each join relation must carry at least one join column. The first
                        ' column opens the ON clause and the rest are added with AND.
                        Dim oJoinOn As JoinOn = oJoinRelation.JoinColumns(0)
                        If oJoinRelation.TableType = "VV" Then 'View with join
                            sSQLExpression.Append(vbCrLf & " " & oJoinRelation.JoinType & " (" & oJoinRelation.FullTableName & ")" & " «" & oJoinRelation.TableAlias & "» ON (" & oJoinOn.Column1 & "=" & oJoinOn.Column2)
                            'append the other 'ON' expressions
                            For i As Integer = 1 To oJoinRelation.JoinColumns.Count - 1
                                oJoinOn = oJoinRelation.JoinColumns(i)
                                sSQLExpression.Append(" AND " & oJoinOn.Column1 & "=" & oJoinOn.Column2)
                            Next
                            sSQLExpression.Append(")")
                        Else 'Not view or normal tables
                            If oJoinRelation.FullTableName.IndexOf("(") > -1 Then 'table function with no schema qualifiers
                                If oJoinRelation.FullTableName.IndexOf(".") > -1 Then ' table function with schema qualifiers
                                    sSQLExpression.Append(vbCrLf & " " & oJoinRelation.JoinType & SPC_BRCT_OPN & oJoinRelation.FullTableName.Replace(".", BRCT_PRD_BRCT).Replace("(", "»(") & SPC_BRCT_OPN & oJoinRelation.TableAlias & "» ON (" & oJoinOn.Column1 & "=" & oJoinOn.Column2)
                                Else 'table function with no schema qualifiers
                                    sSQLExpression.Append(vbCrLf & " " & oJoinRelation.JoinType & SPC_BRCT_OPN & oJoinRelation.FullTableName.Replace("(", "»(") & SPC_BRCT_OPN & oJoinRelation.TableAlias & "» ON (" & oJoinOn.Column1 & "=" & oJoinOn.Column2)
                                End If
                            Else
                                If oJoinRelation.FullTableName.IndexOf(".") > -1 Then
                                    sSQLExpression.Append(vbCrLf & " " & oJoinRelation.JoinType & SPC_BRCT_OPN & oJoinRelation.FullTableName.Replace(".", BRCT_PRD_BRCT) & BRCT_SPC_BRCT & oJoinRelation.TableAlias & "» ON (" & oJoinOn.Column1 & "=" & oJoinOn.Column2) 'remove period
                                Else
                                    sSQLExpression.Append(vbCrLf & " " & oJoinRelation.JoinType & SPC_BRCT_OPN & oJoinRelation.FullTableName & BRCT_SPC_BRCT & oJoinRelation.TableAlias & "» ON (" & oJoinOn.Column1 & "=" & oJoinOn.Column2)
                                End If
                            End If
                            'append the other 'ON' expressions
                            For i As Integer = 1 To oJoinRelation.JoinColumns.Count - 1
                                oJoinOn = oJoinRelation.JoinColumns(i)
                                sSQLExpression.Append(" AND " & oJoinOn.Column1 & "=" & oJoinOn.Column2)
                            Next
                            sSQLExpression.Append(")")
                        End If
                    Else 'Non-ANSI join. Use (+) syntax
                        Dim LHSOper As String = ""
                        ' In (+) syntax the marker goes on the optional side. A left outer
                        ' join gives "a.x=b.y(+)", a right outer join gives "a.x(+)=b.y".
                        If oJoinRelation.JoinType = "Left Outer Join" Then LHSOper = "(+)"
                        Dim RHSOper As String = ""
                        If oJoinRelation.JoinType = "Right Outer Join" Then RHSOper = "(+)"

                        If oJoinRelation.TableType = "VV" Then 'View with join
                            ' Without ANSI syntax the joined table is added to the FROM list
                            ' after a comma, and its join condition is moved into the WHERE
                            ' clause.
                            sSQLExpression.Append(vbCrLf & "," & "(" & oJoinRelation.FullTableName & ")" & " «" & oJoinRelation.TableAlias & BRCT_CLS_SPC)
                        Else
                            sSQLExpression.Append(vbCrLf & "," & oJoinRelation.FullTableName & SPC_BRCT_OPN & oJoinRelation.TableAlias & BRCT_CLS_SPC)
                        End If

                        ' The Oracle non-ANSI join conditions build up in sJoinRule across all
                        ' relations. They reach the query only through the WHERE clause
                        ' assembled below.
                        For Each oJoinOn As JoinOn In oJoinRelation.JoinColumns
                            If sJoinRule.Length > 0 Then
                                sJoinRule = sJoinRule & vbCrLf & "AND " & oJoinOn.Column1 & RHSOper & "=" & oJoinOn.Column2 & LHSOper & " "
                            Else
                                sJoinRule = sJoinRule & vbCrLf & oJoinOn.Column1 & RHSOper & "=" & oJoinOn.Column2 & LHSOper & " "
                            End If
                        Next
                    End If

                Case Else
                    If oJoinRelation.TableType = "VV" Then 'View with join
                        Dim oJoinOn As JoinOn = oJoinRelation.JoinColumns(0)
                        sSQLExpression.Append(vbCrLf & " " & oJoinRelation.JoinType & " (" & oJoinRelation.FullTableName & ")" & " «" & oJoinRelation.TableAlias & "» ON (" & oJoinOn.Column1 & "=" & oJoinOn.Column2)
                        'append the other 'ON' expressions
                        For i As Integer = 1 To oJoinRelation.JoinColumns.Count - 1
                            oJoinOn = oJoinRelation.JoinColumns(i)
                            sSQLExpression.Append(" AND " & oJoinOn.Column1 & "=" & oJoinOn.Column2)
                        Next
                        sSQLExpression.Append(")")
                    Else
                        Dim oJoinOn As JoinOn = oJoinRelation.JoinColumns(0)
                        If oJoinRelation.FullTableName.IndexOf("(") > -1 Then 'table function with no schema qualifiers
                            If oJoinRelation.FullTableName.IndexOf(".") > -1 Then ' table function with schema qualifiers
                                sSQLExpression.Append(vbCrLf & " " & oJoinRelation.JoinType & SPC_BRCT_OPN & oJoinRelation.FullTableName.Replace(".", BRCT_PRD_BRCT).Replace("(", "»(") & SPC_BRCT_OPN & oJoinRelation.TableAlias & "» ON (" & oJoinOn.Column1 & "=" & oJoinOn.Column2)
                            Else 'table function with no schema qualifiers
                                sSQLExpression.Append(vbCrLf & " " & oJoinRelation.JoinType & SPC_BRCT_OPN & oJoinRelation.FullTableName.Replace("(", "»(") & SPC_BRCT_OPN & oJoinRelation.TableAlias & "» ON (" & oJoinOn.Column1 & "=" & oJoinOn.Column2)
                            End If
                        Else
                            If oJoinRelation.FullTableName.IndexOf(".") > -1 Then
                                sSQLExpression.Append(vbCrLf & " " & oJoinRelation.JoinType & SPC_BRCT_OPN & oJoinRelation.FullTableName.Replace(".", BRCT_PRD_BRCT) & BRCT_SPC_BRCT & oJoinRelation.TableAlias & "» ON (" & oJoinOn.Column1 & "=" & oJoinOn.Column2) 'remove period
                            Else
                                sSQLExpression.Append(vbCrLf & " " & oJoinRelation.JoinType & SPC_BRCT_OPN & oJoinRelation.FullTableName & BRCT_SPC_BRCT & oJoinRelation.TableAlias & "» ON (" & oJoinOn.Column1 & "=" & oJoinOn.Column2)
                            End If
                        End If
                        'append the other 'ON' expressions
                        For i As Integer = 1 To oJoinRelation.JoinColumns.Count - 1
                            oJoinOn = oJoinRelation.JoinColumns(i)
                            sSQLExpression.Append(" AND " & oJoinOn.Column1 & "=" & oJoinOn.Column2)
                        Next
                        sSQLExpression.Append(")")
                    End If
            End Select
        Next

        Dim sMasterCriteria As String = "" 'term of the WHERE clause
        Dim sFilterCriteria As String = "" 'term of the WHERE clause
        Dim sSubCriteria As String = "" 'term of the WHERE clause
        Dim sSecurityCriterion As String = "" 'term of the WHERE clause

        'Loading filter criteria if not empty
        sFilterCriteria = colCriteria.ToString
        If sFilterCriteria.Length <> 0 Then
            ' The WHERE clause is built in a fixed order: filter criteria, sub-criteria,
            ' Oracle non-ANSI join rules, then administrative criteria. Each part is
            ' parenthesized and joined with AND, so one part's OR cannot widen the others.
            sMasterCriteria = vbCrLf & " (" & sFilterCriteria & ") "
        End If


        'Load criterion from a sub query here if not empty
        sSubCriteria = colSubCriteria.ToString
        If sSubCriteria.Length <> 0 Then
            If sMasterCriteria.Length = 0 Then
                sMasterCriteria = sMasterCriteria & vbCrLf & " (" & sSubCriteria & ") " 'Append without AND
            Else
                sMasterCriteria = sMasterCriteria & vbCrLf & " AND (" & sSubCriteria & ") " 'Append with AND
            End If
        End If

        If sJoinRule.Length <> 0 Then
            If sMasterCriteria.Length = 0 Then
                sMasterCriteria = sMasterCriteria & vbCrLf & " (" & sJoinRule & ") " 'Append without AND
            Else
                sMasterCriteria = sMasterCriteria & vbCrLf & " AND (" & sJoinRule & ") " 'Append with AND
            End If
        End If

        'Load administrative criteria if not empty
        sSecurityCriterion = colAdminCriteria.ToString
        If sSecurityCriterion.Length <> 0 Then
            If sMasterCriteria.Length = 0 Then
                sMasterCriteria = sMasterCriteria & vbCrLf & " (" & sSecurityCriterion & ") " 'Append without AND
            Else
                sMasterCriteria = sMasterCriteria & vbCrLf & " AND (" & sSecurityCriterion & ") " 'Append with AND
            End If
        End If

        'append WHERE clause here
        If sMasterCriteria.Length <> 0 Then sSQLExpression.Append(" WHERE " & sMasterCriteria)

        'Add GROUP columns here
        If aGroupColumns.Count > 0 Then
            Dim iGroupStart As Integer = sSQLExpression.Length
            sSQLExpression.Append(vbCrLf & " GROUP BY ")
            Dim iGroupItemsStart As Integer = sSQLExpression.Length
            For Each oGroupColumn As SQLTerm In aGroupColumns
                ' Informix only support numbers relavant to SELECT clause items here
                If eDBType = DatabaseType.DB_TYPE_INFORMIX Then
                    ' Informix groups by position, using the 1-based index of the first
                    ' matching non-aggregated select column. A group column that matches no
                    ' select column is left out of GROUP BY.
                    Dim iColumns As Integer = 0
                    Dim bIncludes As Boolean = False ' assume false, that SELECT clause does not include current GROUP column
                    If aSelectColumns.Count > 0 Then
                        For Each oOutputColumn As SQLTerm In aSelectColumns
                            iColumns += 1
                            If oOutputColumn.Value = oGroupColumn.Value And Not oOutputColumn.IsAggregated Then
                                bIncludes = True
                                Exit For
                            End If
                        Next
                    End If
                    If bIncludes Then sSQLExpression.Append(iColumns & ", " & vbCrLf)

                Else
                    ' DB2AS400 group expressions that already contain parentheses are used as
                    ' they are. All others are wrapped, for example "(t.Col)".
                    If (AHDBT = "DB2AS400") AndAlso oGroupColumn.Value.Contains("(") AndAlso oGroupColumn.Value.Contains(")") Then
                        sSQLExpression.Append(oGroupColumn.Value & ", " & vbCrLf)
                    Else
                        sSQLExpression.Append("(" & oGroupColumn.Value & "), " & vbCrLf)
                    End If
                End If
            Next
            If sSQLExpression.Length > iGroupItemsStart Then
                'Remove last comma
                sSQLExpression.Remove(sSQLExpression.Length - 4, 4)
            Else
                'No group items were written, so drop the GROUP BY keyword
                sSQLExpression.Length = iGroupStart
            End If
        End If

        Dim bDoActiveSQLProcessing As Boolean = bIsActiveSQL

        'Sort the column names here.
        If aSortColumns.Count > 0 Then
            ' For active SQL no ORDER BY is written. The sort goes into SortFilter as parallel
            ' comma lists, for example SortColumn "Name,Date" with SortSequence holding the
            ' two directions in the same order. The sort terms were still added to the select
            ' list above.
            If bDoActiveSQLProcessing AndAlso Not IsNothing(eleDataLayer) Then
                Dim eleSortFilter As XmlElement = eleDataLayer.OwnerDocument.CreateElement("SortFilter")
                eleDataLayer.AppendChild(eleSortFilter)
                For Each oSortColumn As ahSQLBuilderBase.SortColumn In aSortColumns
                    If String.IsNullOrEmpty(eleSortFilter.GetAttribute("SortColumn")) Then
                        eleSortFilter.SetAttribute("SortColumn", oSortColumn.myTerm.FriendlyName)
                        eleSortFilter.SetAttribute("SortSequence", oSortColumn.myDirection)
                    Else
                        eleSortFilter.SetAttribute("SortColumn", eleSortFilter.GetAttribute("SortColumn") & "," & oSortColumn.myTerm.FriendlyName)
                        eleSortFilter.SetAttribute("SortSequence", eleSortFilter.GetAttribute("SortSequence") & "," & oSortColumn.myDirection)
                    End If
                Next
            ElseIf aSortColumns.Count > 0 Then
                sSQLExpression.Append(vbCrLf & " ORDER BY ")
                For Each SortColumn As ahSQLBuilderBase.SortColumn In aSortColumns
                    sSQLExpression.Append(SortColumn.Output & ", " & vbCrLf)
                Next
                'Remove last comma
                sSQLExpression.Remove(sSQLExpression.Length - 4, 4)
            End If
        End If

        ' Differentiate between Business Intelligence AS/400 and DataAnalysis AS/400
        If AHDBT = "DB2AS400" Then eDBType = DatabaseType.DB_TYPE_DB2

        ' FixupSql gets eDBType after the DB2AS400 remap, so DB2AS400 text is fixed up as DB2.
        ' It runs before the row limit is added, so the limit clauses below are never passed
        ' through it.
        Dim sSQL As String = FixupSql(sSQLExpression.ToString, eDBType)
        If bDoActiveSQLProcessing AndAlso Not IsNothing(eleDataLayer) AndAlso Not IsNothing(eleDataLayer.ParentNode.SelectSingleNode("InteractivePaging")) Then
            ' Interactive paging turns off the row limit by clearing the field itself, so it
            ' stays 0 for later calls. This check requires eleDataLayer to have a parent node.
            iRecordLimit = 0
        End If
        ' An Integer used as a condition is true for any nonzero value, so a negative limit
        ' also enters this block.
        If iRecordLimit Then
            If bDoActiveSQLProcessing AndAlso Not IsNothing(eleDataLayer) Then
                ' For active SQL the limit is passed as the MaxRows attribute instead of being
                ' written into the SQL.
                eleDataLayer.SetAttribute("MaxRows", iRecordLimit)
            Else
                Dim sPrologue As String = String.Empty
                Dim sEpilogue As String = String.Empty
                Select Case eDBType
                    Case DatabaseType.DB_TYPE_ORACLE
                        sPrologue = "SELECT * FROM ( " & vbCrLf
                        ' ROWNUM starts at 1, so a limit of 100 gives ROWNUM < 101 and keeps
                        ' rows 1 to 100. The query is wrapped so the limit applies after its
                        ' WHERE and ORDER BY.
                        sEpilogue = ") WHERE(ROWNUM < " & iRecordLimit + 1 & " )"
                    Case DatabaseType.DB_TYPE_SYBASE
                        sPrologue = "SET ROWCOUNT " & iRecordLimit & " "
                        sEpilogue = " SET ROWCOUNT 0 "
                    Case DatabaseType.DB_TYPE_MYSQL, DatabaseType.DB_TYPE_SAND, DatabaseType.DB_TYPE_POSTGRESQL
                        sPrologue = ""
                        ' LIMIT is appended after any ORDER BY, which is where these databases
                        ' expect it.
                        sEpilogue = String.Format(" LIMIT {0} ", iRecordLimit)
                    Case DatabaseType.DB_TYPE_ACCESS, DatabaseType.DB_TYPE_CACHE, DatabaseType.DB_TYPE_PI
                        ' "SELECT DISTINCT" is 15 characters, so TOP goes after DISTINCT,
                        ' giving "SELECT DISTINCT TOP 100 ...". Otherwise offset 6 follows
                        ' "SELECT". Both offsets assume the fixed-up text still begins with
                        ' SELECT.
                        If sSQL.StartsWith("SELECT DISTINCT ") Then
                            sSQL = sSQL.Insert(15, " TOP " & iRecordLimit)
                        Else
                            sSQL = sSQL.Insert(6, " TOP " & iRecordLimit)
                        End If
                    Case DatabaseType.DB_TYPE_DB2
                        sPrologue = ""
                        sEpilogue = " FETCH FIRST " & iRecordLimit & " ROWS ONLY"
                    Case DatabaseType.DB_TYPE_INFORMIX
                        ' Offset 6 also assumes a leading SELECT. With DISTINCT this gives
                        ' "SELECT FIRST n DISTINCT".
                        sSQL = sSQL.Insert(6, " FIRST " & iRecordLimit)
                    Case Else ' Some DBMSes do not support LIMIT clause
                        ' The row limit is set before the query and reset to 0 afterwards, so
                        ' it does not carry over to later statements on the connection.
                        sPrologue = "SET ROWCOUNT " & iRecordLimit & "; "
                        sEpilogue = "; SET ROWCOUNT 0; "
                End Select
                sSQL = String.Format("{0}{1}{2}", sPrologue, sSQL, sEpilogue)
            End If
        End If

        Return sSQL
    End Function
#End Region

    Public Overrides Function UsesLeftRightJoins() As Boolean
        ' Only these two exact join type strings count. Any other join type returns False.
        For Each oJoinRelation As JoinRelation In aJoinRelations
            If oJoinRelation.JoinType = "Left Outer Join" Then Return True
            If oJoinRelation.JoinType = "Right Outer Join" Then Return True
        Next
        Return False
    End Function

End Class
