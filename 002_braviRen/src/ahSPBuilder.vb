' Builds the pieces of a stored-procedure call from the shared state in ahSQLBuilderBase: the
' procedure name, WHERE-style criteria text, sort text and a select-column list. The procedure
' name is kept in the inherited sTableSource. Criteria come from the inherited colCriteria and
' colAdminCriteria, sort terms from aSortColumns, and selected columns from aSelectColumns.
' Calculated columns are also kept in a local list that callers read through CalculatedColumns.
' The name is passed through FixupSql, using the database type set in the constructor.
Imports ahUtility

Public Class ahSPBuilder
    Inherits ahSQLBuilderBase

#Region "Private Variables"
    ''''''''''''''''''''''''''''''''
    'Private variables
    ''''''''''''''''''''''''''''''''

    'Private parameters
    Private aCalculatedColumns As ArrayList

    Private bUseDistinct As Boolean = False 'flag to indicate the SELECT must use distinct rows only.
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The constructor sets the inherited database and connection settings that FixupSql and the
    ''' criteria later rely on. It must create aCalculatedColumns, because AddSelectCalculatedColumn
    ''' adds to it without a null check.
    ''' </summary>
    Public Sub New(ByVal DatabaseType As ahUtility.DatabaseType, ByVal AHDBType As String, _
                    ByVal conType As ahUtility.ConnectionType)
        eDBType = DatabaseType
        AHDBT = AHDBType
        eConType = conType
        aCalculatedColumns = New ArrayList
    End Sub
#End Region

#Region "Public Properties"

    'The property to set a new stored procedure name.
    Public Property ProcedureName() As String
        Get
            ' The name shares sTableSource with the table-source role of the base class, so
            ' setting one sets the other.
            Return sTableSource
        End Get
        Set(ByVal value As String)
            sTableSource = value
        End Set
    End Property

    ''' <summary>
    ''' This returns the live list, not a copy, so changes made by a caller affect later reads.
    ''' </summary>
    Public ReadOnly Property CalculatedColumns() As ArrayList
        Get
            Return aCalculatedColumns
        End Get
    End Property

    'Flag that indicates that the distinct flag should be set on the select clause.
    Public Property Distinct() As Boolean
        Get
            Return bUseDistinct
        End Get
        Set(ByVal value As Boolean)
            bUseDistinct = value
        End Set
    End Property

    Public Overrides Function UsesLeftRightJoins() As Boolean
        ' This always returns False, whatever criteria or columns have been added.
        Return False
    End Function


#End Region

#Region "Public Methods"
    ''''''''''''''''''''''''''''''''
    'Public Methods 
    ' Some of them has to be duplicated due to default value assignment problem.
    ''''''''''''''''''''''''''''''''
    Public Sub ResolveSessionParameters()
        ' No actions required at this moment. Otherwise, additional parameters, such as user name,
        ' can be added here to organize interaction between layers with environment
    End Sub

    ''' <summary>
    ''' The result starts with a line break and has no WHERE keyword. Example: criteria "A=1" and
    ''' admin "B=2" give CRLF " (A=1) " CRLF " AND (B=2) ". With only admin criteria, AND is left
    ''' out. With neither, the result is "".
    ''' </summary>
    Public Function GetCriteriaExpression() As String
        Dim sCriteria As String = ""
        Dim sAdminCriteria As String = ""
        Dim sMasterCriteria As String = ""
        sCriteria = colCriteria.ToString
        If sCriteria.Length <> 0 Then
            sMasterCriteria = vbCrLf & " (" & sCriteria & ") "
        End If
        sAdminCriteria = colAdminCriteria.ToString
        If sAdminCriteria.Length <> 0 Then
            If sMasterCriteria.Length = 0 Then
                sMasterCriteria = sMasterCriteria & vbCrLf & " (" & sAdminCriteria & ") " 'Append without AND
            Else
                sMasterCriteria = sMasterCriteria & vbCrLf & " AND (" & sAdminCriteria & ") " 'Append with AND
            End If
        End If
        Return sMasterCriteria
    End Function

    ''' <summary>
    ''' The joining logic matches GetCriteriaExpression. The only difference is that each collection
    ''' is rendered with GetCriteriaString(True) instead of ToString.
    ''' </summary>
    Public Function GetConditionFilter() As String
        Dim sCriteria As String = ""
        Dim sAdminCriteria As String = ""
        Dim sMasterCriteria As String = ""
        sCriteria = colCriteria.GetCriteriaString(True)
        If sCriteria.Length <> 0 Then
            sMasterCriteria = vbCrLf & " (" & sCriteria & ") "
        End If
        sAdminCriteria = colAdminCriteria.GetCriteriaString(True)
        If sAdminCriteria.Length <> 0 Then
            If sMasterCriteria.Length = 0 Then
                sMasterCriteria = sMasterCriteria & vbCrLf & " (" & sAdminCriteria & ") " 'Append without AND
            Else
                sMasterCriteria = sMasterCriteria & vbCrLf & " AND (" & sAdminCriteria & ") " 'Append with AND
            End If
        End If
        Return sMasterCriteria
    End Function

    ''' <summary>
    ''' Terms are joined in insertion order with ", " plus a line break and no leading separator. An
    ''' empty list gives "".
    ''' </summary>
    Public Function GetSortExpression() As String
        Dim sSortExpression As String = ""
        Dim bAdd As Boolean
        If aSortColumns.Count > 0 Then
            bAdd = False
            For Each oSortColumn As ahSQLBuilderBase.SortColumn In aSortColumns
                If bAdd Then sSortExpression = sSortExpression & ", " & vbCrLf
                sSortExpression = sSortExpression & oSortColumn.Output
                bAdd = True
            Next
        End If

        Return sSortExpression
    End Function

    ''' <summary>
    ''' Sort terms added here are always created with bracket enclosure off, unlike the overload in
    ''' ahSQLBuilder that takes a flag.
    ''' </summary>
    Public Sub AddSortColumn(ByVal QualifiedName As String, ByVal DataType As System.Data.OleDb.OleDbType, ByVal FriendlyName As String, ByVal Direction As String)

        Dim oColumn As New SQLColumn(QualifiedName, DataType)
        oColumn.FriendlyName = FriendlyName
        Dim oSortColumn As New ahSQLBuilderBase.SortColumn(oColumn, Direction, False)
        aSortColumns.Add(oSortColumn)
    End Sub

    ''' <summary>
    ''' If eleAgg is given, each sort element is inserted just before it, so the elements keep their
    ''' list order ahead of eleAgg. eleAgg must then be a child of eleDL, or InsertBefore throws.
    ''' </summary>
    Public Sub AddSortColumns(ByRef eleDL As System.Xml.XmlElement, ByRef eleAgg As System.Xml.XmlNode)
        If aSortColumns.Count > 0 Then 'Sort them.
            For Each oSortColumn As ahSQLBuilderBase.SortColumn In aSortColumns
                If Not IsNothing(eleAgg) Then
                    eleDL.InsertBefore(oSortColumn.ToXML(eleDL.OwnerDocument), eleAgg)
                Else
                    eleDL.AppendChild(oSortColumn.ToXML(eleDL.OwnerDocument))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only FriendlyName is compared, not the column definition.
    ''' </summary>
    Public Function IsColumnSelectedForDisplay(ByVal sColumnName As String) As Boolean
        For Each oSelectColumn As SQLTerm In aSelectColumns
            If oSelectColumn.FriendlyName = sColumnName Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The base class records the column first. A separate SQLCalculatedColumn with the same
    ''' definition, type, name and aggregation is then kept locally.
    ''' </summary>
    Public Overrides Sub AddSelectCalculatedColumn(ByVal Definition As String, ByVal DataType As System.Data.OleDb.OleDbType, ByVal FriendlyName As String, Optional ByVal AggregateFunction As String = "")
        MyBase.AddSelectCalculatedColumn(Definition, DataType, FriendlyName, AggregateFunction)
        Dim oCalculatedColumn As New SQLCalculatedColumn(Definition, DataType)
        oCalculatedColumn.Aggregation = AggregateFunction
        oCalculatedColumn.FriendlyName = FriendlyName
        aCalculatedColumns.Add(oCalculatedColumn)
    End Sub

    ''' <summary>
    ''' Names are joined with a bare comma, so columns "A" and "B" give "A,B". No columns gives "".
    ''' </summary>
    Public Function GetColumnsListForDistinct() As String
        Dim sColumns As String = ""
        If aSelectColumns.Count > 0 Then
            For Each oSelectColumn As SQLTerm In aSelectColumns
                If Not String.IsNullOrEmpty(sColumns) Then sColumns = sColumns & ","
                sColumns = sColumns & oSelectColumn.FriendlyName
            Next
        End If
        Return sColumns
    End Function

    Public Function GetResolvedProcedureName() As String
        Return FixupSql(ProcedureName, eDBType)
    End Function

#End Region
End Class
