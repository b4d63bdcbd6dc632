' Describes one column of a data source object and turns it into SQL aliases and XML. Each column
' belongs to a ParentObject, and QualifiedName, QualifiedLabel and ColumnKey are built from that
' parent's alias, label and key, so those properties need ParentObject set. Callers set a
' preferred alias with SetColumnAlias and then call SetUniqueAliases with one list shared across a
' query; that method records every alias it hands out. UniqueColumnAlias stays empty until
' SetUniqueAliases runs. ToXML and FromXML round-trip the ID and name, plus the formula, data type
' and function of calculated and statistical columns, and Clone copies through the protected copy
' constructor.
Imports System.Web
Imports System.Globalization
Imports System.Data.OleDb

<Serializable()> _
Public Class AHDataSourceColumn
    Implements ICloneable

#Region " Public enums "
    <Flags()> _
    Public Enum ColumnDefinitionType
        ''' <summary>
        ''' Each member is a distinct bit so types can be combined; CT_ALL is 1023, all ten bits
        ''' set. CT_BASIC and SQL_SELECT_COLUMNS are combinations.
        ''' </summary>
        CT_DATABASE = 1
        CT_USERDEFINED = 2
        CT_VIRTUAL = 4
        CT_CALCULATED = 8
        CT_STATISTICAL = 16
        CT_AGGREGATE = 32
        CT_EXTENDED = 64
        CT_ALTERNATE = 128
        CT_TRANSFORMED = 256
        CT_ANNOTATION = 512
        CT_ALL = 1023
        ''' <summary>
        ''' CT_BASIC is 1+4 = 5 and SQL_SELECT_COLUMNS is 1+2+4+8+64 = 79; neither equals a single
        ''' member, so test membership with And rather than =.
        ''' </summary>
        CT_BASIC = CT_DATABASE Or CT_VIRTUAL
        SQL_SELECT_COLUMNS = CT_DATABASE Or CT_USERDEFINED Or CT_VIRTUAL Or CT_CALCULATED Or CT_EXTENDED
    End Enum
    Public Enum StatisticalFunction
        Rank = 1
        ReverseRank = 2
        Percentile = 3
        RunningTotal = 4
        DifferenceColumn = 5
        Count = 6
        Sum = 7
        Average = 8
        Minimum = 9
        Maximum = 10
    End Enum
    Public Enum CalculatedColumnParamType
        PT_NUMBER = 1
        PT_TEXT = 2
        PT_DATE = 4
        PT_BOOLEAN = 8
        PT_NUMBER_COLUMN = 16
        PT_TEXT_COLUMN = 32
        PT_DATE_COLUMN = 64
        PT_BOOLEAN_COLUMN = 128
        PT_RANGE = 256
    End Enum
#End Region

#Region " Public instance declarations "
    ''' <summary>
    ''' Pattern for a qualified token: two «…» names joined by a dot, each name beginning with a
    ''' word character after optional leading whitespace or dash/underscore characters, and
    ''' excluding braces, angle brackets, backslash, double quote and guillemets.
    ''' </summary>
    Public Const TokenFormat As String = "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»"
    ''' <summary>
    ''' Same name rule as TokenFormat for a single «…» label, except that the name part also
    ''' excludes the dot.
    ''' </summary>
    Public Const ColumnLabelTokenFormat As String = "«[\s-_]*\w[^{}<>\\\.""«»]*»"
    Public ColumnID As Integer
    Public ColumnType As ColumnDefinitionType
    Public ColumnName As String
    Public ColumnExplanation As String
    Public ColumnLabel As String
    Public Presentation As String
    Public DataType As OleDbType

    Public FunctionType As StatisticalFunction
    Public DefaultFormat As String
    Public DefaultAlignment As String

    Public LinkRptID As Integer
    Public LinkURL As String

    Public Used As Boolean
    Public UsedInJoin As Boolean = False
    Public Broken As Boolean = False
    Public Restricted As Boolean = False
    Public ColumnDefinition As String
    ''' <summary>
    ''' Set only through ResolvedColumnDefinition; nothing in this class derives it from
    ''' ColumnDefinition.
    ''' </summary>
    Private myResolvedColumnDefinition As String
    Private myColumnAlias As String
    ''' <summary>
    ''' Filled only by SetUniqueAliases; it starts as "" so UniqueColumnAlias returns "" until
    ''' aliases are assigned.
    ''' </summary>
    Private myUniqueColumnAlias As String = ""
    Public ParentObject As AHDataSourceObject
    ''' <summary>
    ''' Neither this flag nor OrigColumnID is copied by the copy constructor, so a clone starts with
    ''' False and 0.
    ''' </summary>
    Public bColumnIDChanged As Boolean = False
    Public OrigColumnID As Integer = 0

    Public ReadOnly Property UniqueColumnAlias() As String
        Get
            Return myUniqueColumnAlias
        End Get
    End Property
    Public Property ResolvedColumnDefinition() As String
        Get
            Return myResolvedColumnDefinition
        End Get
        Set(ByVal value As String)
            myResolvedColumnDefinition = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the parent's unique alias with the raw ColumnDefinition, not ResolvedColumnDefinition.
    ''' It throws NullReferenceException when ParentObject is Nothing.
    ''' </summary>
    Public ReadOnly Property QualifiedName() As String
        Get
            Return ParentObject.UniqueObjectAlias & "." & ColumnDefinition
        End Get
    End Property
    Public ReadOnly Property QualifiedLabel() As String
        Get
            Return ParentObject.ObjectLabel & "." & ColumnLabel
        End Get
    End Property
    ''' <summary>
    ''' Example: a parent key K and ColumnID 12 give "K.12"; the integer is turned into text by the
    ''' string concatenation.
    ''' </summary>
    Public ReadOnly Property ColumnKey() As String
        Get
            Return ParentObject.ObjectKey & "." & ColumnID
        End Get
    End Property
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

#Region " Public constructors "
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Shallow copy used by Clone: the copy shares the same ParentObject reference. UsedInJoin,
    ''' Broken, Restricted, the alias fields and ResolvedColumnDefinition keep their declared
    ''' defaults.
    ''' </summary>
    Protected Sub New(ByVal Column As AHDataSourceColumn)
        ColumnID = Column.ColumnID
        ParentObject = Column.ParentObject
        ColumnType = Column.ColumnType
        ColumnDefinition = Column.ColumnDefinition
        ColumnExplanation = Column.ColumnExplanation
        ColumnLabel = Column.ColumnLabel
        ColumnName = Column.ColumnName
        Presentation = Column.Presentation
        DataType = Column.DataType
        FunctionType = Column.FunctionType
        DefaultFormat = Column.DefaultFormat
        DefaultAlignment = Column.DefaultAlignment
        LinkRptID = Column.LinkRptID
        LinkURL = Column.LinkURL
        Used = Column.Used
    End Sub


#End Region

#Region " Public methods "
    ''' <summary>
    ''' Creates the element from xmlDoc but does not append it, so the caller must place it in the
    ''' document. Select Case matches exact values, so a combined type such as CT_CALCULATED Or
    ''' CT_VIRTUAL (12) writes only ColumnID and ColumnName.
    ''' </summary>
    Public Function ToXML(ByRef xmlDoc As Xml.XmlDocument) As Xml.XmlElement
        Dim eleCol As Xml.XmlElement = xmlDoc.CreateElement("Column")

        eleCol.SetAttribute("ColumnID", ColumnID.ToString)
        eleCol.SetAttribute("ColumnName", ColumnName)
        Select Case ColumnType
            Case ColumnDefinitionType.CT_CALCULATED
                ' Calculated and statistical columns store their label under ColumnName,
                ' overwriting the name written above; FromXML reads it back into ColumnLabel.
                eleCol.SetAttribute("ColumnName", ColumnLabel)
                eleCol.SetAttribute("Formula", ColumnDefinition)
                eleCol.SetAttribute("DataType", CInt(DataType).ToString)
            Case ColumnDefinitionType.CT_STATISTICAL
                eleCol.SetAttribute("ColumnName", ColumnLabel)
                eleCol.SetAttribute("Formula", ColumnDefinition)
                eleCol.SetAttribute("DataType", CInt(DataType).ToString)
                eleCol.SetAttribute("FunctionType", CInt(FunctionType).ToString)
        End Select

        Return eleCol

    End Function

    ''' <summary>
    ''' Fills this instance rather than a new one and returns Me, so it can be chained straight
    ''' after New.
    ''' </summary>
    Public Function FromXML(ByRef eleCol As Xml.XmlElement) As AHDataSourceColumn
        ' GetAttribute returns an empty string for a missing attribute and CInt then throws, so
        ' ColumnID must always be present.
        ColumnID = CInt(eleCol.GetAttribute("ColumnID"))
        ColumnName = eleCol.GetAttribute("ColumnName")
        ' ToXML writes no ColumnType: a FunctionType marks a statistical column, a Formula a
        ' calculated one, and neither a database column.
        If eleCol.HasAttribute("ColumnType") Then
            ColumnType = CType(CInt(eleCol.GetAttribute("ColumnType")), ColumnDefinitionType)
        ElseIf eleCol.HasAttribute("FunctionType") Then
            ColumnType = ColumnDefinitionType.CT_STATISTICAL
        ElseIf eleCol.HasAttribute("Formula") Then
            ColumnType = ColumnDefinitionType.CT_CALCULATED
        Else
            ColumnType = ColumnDefinitionType.CT_DATABASE
        End If
        Select Case ColumnType
            Case ColumnDefinitionType.CT_CALCULATED
                ColumnLabel = eleCol.GetAttribute("ColumnName")
                ColumnDefinition = eleCol.GetAttribute("Formula")
                ' DataType must be present for these two types, since CInt of the empty string
                ' returned for a missing attribute throws.
                DataType = CType(CInt(eleCol.GetAttribute("DataType")), OleDbType)
            Case ColumnDefinitionType.CT_STATISTICAL
                ColumnLabel = eleCol.GetAttribute("ColumnName")
                ColumnDefinition = eleCol.GetAttribute("Formula")
                DataType = CType(CInt(eleCol.GetAttribute("DataType")), OleDbType)
                FunctionType = CType(CInt(eleCol.GetAttribute("FunctionType")), StatisticalFunction)
        End Select
        Return Me
    End Function

    ''' <summary>
    ''' SetUniqueAliases builds the final alias, and the stem for numbered retries, from this
    ''' value.
    ''' </summary>
    Public Sub SetColumnAlias(ByVal sAlias As String)
        myColumnAlias = sAlias
    End Sub
    ''' <summary>
    ''' Chooses the alias this column gets in generated SQL and adds it to alUsedAliases, which must
    ''' be shared by every column of one query for the retry loop to work. Example: ColumnID 7 with
    ''' no alias set and a database type other than Informix or PostgreSQL starts as "C7"; if "C7"
    ''' and "C7_1" are already taken, the loop yields "C7_2".
    ''' </summary>
    Public Sub SetUniqueAliases(ByRef alUsedAliases As ArrayList, ByVal dbType As ahUtility.DatabaseType)
        Dim sAlias As String = myColumnAlias
        If String.IsNullOrEmpty(sAlias) Then
            Select Case dbType
                ' Informix and PostgreSQL get a lower-case alias, both here and in the Else branch
                ' below.
                Case ahUtility.DatabaseType.DB_TYPE_INFORMIX, ahUtility.DatabaseType.DB_TYPE_POSTGRESQL
                    sAlias = "c" & ColumnID.ToString
                Case Else
                    ' Informix has issues with object or column aliases that begin with "C" followed by numbers
                    sAlias = "C" & ColumnID.ToString
            End Select
        Else
            Select Case dbType
                Case ahUtility.DatabaseType.DB_TYPE_INFORMIX, ahUtility.DatabaseType.DB_TYPE_POSTGRESQL
                    sAlias = sAlias.ToLower(CultureInfo.InvariantCulture)
            End Select
        End If
        ' Parents of ObjectType "SP" use ColumnName with no uniqueness retry; that name is still
        ' stripped of spaces and tabs below and added to the list.
        If ParentObject.ObjectType = "SP" Then
            sAlias = ColumnName
        Else
            sAlias = sAlias.Replace(" ", "").Replace(vbTab, "")
            Dim sBaseAlias As String = sAlias
            Dim iCount As Integer = 1
            ' Ensure the alias is unique, otherwise SQL syntax error is thrown
            While alUsedAliases.Contains(sAlias)
                sAlias = sBaseAlias & "_" & iCount.ToString
                iCount += 1
            End While

            ' The length is checked after the numeric suffix is added. A 29-character base that
            ' needs "_1" reaches 31 characters and falls back to C_1, C_2 and so on, whichever is
            ' free first.
            If dbType = ahUtility.DatabaseType.DB_TYPE_ORACLE And sAlias.Length > 30 Then
                sAlias = "C_1"
                iCount = 2
                While alUsedAliases.Contains(sAlias)
                    sAlias = "C_" & iCount.ToString
                    iCount += 1
                End While
            End If
        End If

        ' Spaces and tabs are removed before the uniqueness check, and the stripped form is the one
        ' recorded.
        sAlias = sAlias.Replace(" ", "").Replace(vbTab, "")
        myUniqueColumnAlias = sAlias
        alUsedAliases.Add(sAlias)
    End Sub
#End Region

#Region " ICloneable implementation "

    ''' <summary>
    ''' Overridable so a subclass can return its own copy. The base version goes through the
    ''' protected copy constructor, so the clone has no unique alias until SetUniqueAliases runs
    ''' again.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        Return New AHDataSourceColumn(Me)
    End Function

#End Region

End Class
