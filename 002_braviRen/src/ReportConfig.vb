Imports System.Reflection

''' <summary>
''' Typed data set over App_Data/ReportConfig.xml: the contents the report wizard offers (a
''' ContentID is an ahUtility.ContentType, Position 0 header, 1 body, 2 footer), the wizard tabs
''' of each content with the control each tab shows, and the chart type groups and chart types
''' of the chart content. Columns are written as attributes.
''' </summary>
Public Class ReportConfig
    Inherits DataSet

    ''' <summary>
    ''' The five tables are built with the data set and kept in fields, so callers reach typed rows
    ''' without looking tables up by name in Tables.
    ''' </summary>
    Public ReadOnly AvailableContent As New AvailableContentDataTable
    Public ReadOnly WizardTab As New WizardTabDataTable
    Public ReadOnly ControlDefinition As New ControlDefinitionDataTable
    Public ReadOnly ChartTypeGroup As New ChartTypeGroupDataTable
    Public ReadOnly ChartType As New ChartTypeDataTable

    Public Sub New()
        DataSetName = "ReportConfig"
        ' The tables have to be in this data set before the relations below are added, because a
        ' relation joins columns of tables in the same data set.
        Tables.AddRange(New DataTable() {AvailableContent, WizardTab, ControlDefinition, ChartTypeGroup, ChartType})
        ' False means no constraints are created, so a child row whose ContentID or GroupID has no
        ' parent still loads; it is just not returned by the GetXxxRows methods. Parent and child
        ' columns must share a type, which is why the child tables add ContentID and GroupID as
        ' Integer. The relation names are the strings the row classes pass to ChildRows, so a
        ' rename here has to be made there too.
        Relations.Add("AvailableContent_WizardTab", AvailableContent.ContentIDColumn, WizardTab.Columns("ContentID"), False)
        Relations.Add("AvailableContent_ChartTypeGroup", AvailableContent.ContentIDColumn, ChartTypeGroup.Columns("ContentID"), False)
        Relations.Add("ChartTypeGroup_ChartType", ChartTypeGroup.GroupIDColumn, ChartType.Columns("GroupID"), False)
    End Sub

    Public Class AvailableContentDataTable
        Inherits ConfigDataTable(Of AvailableContentRow)
        Public ReadOnly ContentIDColumn As DataColumn

        Public Sub New()
            MyBase.New("AvailableContent")
            ' ContentID becomes the Integer primary key, so it is unique and never null, and a
            ' second row with the same ContentID fails to load.
            ContentIDColumn = AddKeyColumn("ContentID")
            AddColumns("ContentName", "RightName")
            AddColumn("DisplayOrder", GetType(Integer))
            ' Position and DefaultStepIndex are Byte, so an attribute value outside 0 to 255
            ' cannot be stored in them.
            AddColumn("Position", GetType(Byte))
            AddColumn("DefaultStepIndex", GetType(Byte))
            AddColumns(GetType(Boolean), "DataBound", "SingleInstance", "Required", "Mobile")
        End Sub
    End Class

    Public Class WizardTabDataTable
        Inherits ConfigDataTable(Of WizardTabRow)
        Public ReadOnly TabIdColumn As DataColumn

        Public Sub New()
            MyBase.New("WizardTab")
            TabIdColumn = AddKeyColumn("TabId")
            ' The typed overload makes all three columns Integer; the overload without a type
            ' would make them String and break the relation on ContentID.
            AddColumns(GetType(Integer), "ContentID", "TabOrder", "ControlDefId")
        End Sub
    End Class

    Public Class ControlDefinitionDataTable
        Inherits ConfigDataTable(Of ControlDefinitionRow)
        Public ReadOnly ControlDefIdColumn As DataColumn

        Public Sub New()
            MyBase.New("ControlDefinition")
            ControlDefIdColumn = AddKeyColumn("ControlDefId")
            AddColumns("FriendlyName", "SourceFile")
        End Sub

        ''' <summary>
        ''' Rows.Find searches the single key column set by AddKeyColumn and returns Nothing when no
        ''' row has the ID, so callers must check the result.
        ''' </summary>
        Public Function FindByControlDefId(ByVal ControlDefId As Integer) As ControlDefinitionRow
            Return CType(Rows.Find(ControlDefId), ControlDefinitionRow)
        End Function
    End Class

    Public Class ChartTypeGroupDataTable
        Inherits ConfigDataTable(Of ChartTypeGroupRow)
        Public ReadOnly GroupIDColumn As DataColumn

        Public Sub New()
            MyBase.New("ChartTypeGroup")
            GroupIDColumn = AddKeyColumn("GroupID")
            AddColumn("ContentID", GetType(Integer))
            ' ContentName and RightName are columns of the group row itself; they are not read
            ' from the related AvailableContent row.
            AddColumns("GroupName", "ContentName", "RightName")
            AddColumn("Mobile", GetType(Boolean))
        End Sub
    End Class

    Public Class ChartTypeDataTable
        Inherits ConfigDataTable(Of ChartTypeRow)
        Public ReadOnly ChartTypeIDColumn As DataColumn

        Public Sub New()
            MyBase.New("ChartType")
            ChartTypeIDColumn = AddKeyColumn("ChartTypeID")
            AddColumn("GroupID", GetType(Integer))
            AddColumns("ChartTypeName", "RightName")
        End Sub
    End Class

    Public Class AvailableContentRow
        Inherits ConfigDataRow

        ''' <summary>
        ''' The constructor is Protected Friend so that ConfigDataTable.NewRowFromBuilder can reach
        ''' it by reflection with NonPublic binding; every row class needs this DataRowBuilder
        ''' constructor or its table cannot create rows.
        ''' </summary>
        Protected Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public ReadOnly Property ContentID() As Integer
            Get
                Return Field(Of Integer)("ContentID")
            End Get
        End Property

        Public ReadOnly Property ContentName() As String
            Get
                Return Field(Of String)("ContentName")
            End Get
        End Property

        ''' <summary>
        ''' Through Field, a DataBound attribute left out of the XML reads as False, as do the other
        ''' Boolean flags.
        ''' </summary>
        Public ReadOnly Property DataBound() As Boolean
            Get
                Return Field(Of Boolean)("DataBound")
            End Get
        End Property

        Public ReadOnly Property SingleInstance() As Boolean
            Get
                Return Field(Of Boolean)("SingleInstance")
            End Get
        End Property

        Public ReadOnly Property Position() As Byte
            Get
                Return Field(Of Byte)("Position")
            End Get
        End Property

        Public ReadOnly Property DefaultStepIndex() As Byte
            Get
                Return Field(Of Byte)("DefaultStepIndex")
            End Get
        End Property

        Public ReadOnly Property Required() As Boolean
            Get
                Return Field(Of Boolean)("Required")
            End Get
        End Property

        Public ReadOnly Property Mobile() As Boolean
            Get
                Return Field(Of Boolean)("Mobile")
            End Get
        End Property

        Public ReadOnly Property RightName() As String
            Get
                Return Field(Of String)("RightName")
            End Get
        End Property

        ''' <summary>
        ''' Returns the tabs whose ContentID equals this row's, or an empty array when there are
        ''' none; they are not sorted by TabOrder.
        ''' </summary>
        Public Function GetWizardTabRows() As WizardTabRow()
            Return ChildRows(Of WizardTabRow)("AvailableContent_WizardTab")
        End Function

        ''' <summary>
        ''' Groups come from the ChartTypeGroup table joined on ContentID; a content without groups
        ''' gives an empty array.
        ''' </summary>
        Public Function GetChartTypeGroupRows() As ChartTypeGroupRow()
            Return ChildRows(Of ChartTypeGroupRow)("AvailableContent_ChartTypeGroup")
        End Function
    End Class

    Public Class WizardTabRow
        Inherits ConfigDataRow

        Protected Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public ReadOnly Property TabId() As Integer
            Get
                Return Field(Of Integer)("TabId")
            End Get
        End Property

        Public ReadOnly Property TabOrder() As Integer
            Get
                Return Field(Of Integer)("TabOrder")
            End Get
        End Property

        ''' <summary>
        ''' No relation joins this to ControlDefinition, so the control row is found by value
        ''' through FindByControlDefId.
        ''' </summary>
        Public ReadOnly Property ControlDefId() As Integer
            Get
                Return Field(Of Integer)("ControlDefId")
            End Get
        End Property
    End Class

    Public Class ControlDefinitionRow
        Inherits ConfigDataRow

        Protected Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public ReadOnly Property ControlDefId() As Integer
            Get
                Return Field(Of Integer)("ControlDefId")
            End Get
        End Property

        Public ReadOnly Property FriendlyName() As String
            Get
                Return Field(Of String)("FriendlyName")
            End Get
        End Property

        Public ReadOnly Property SourceFile() As String
            Get
                Return Field(Of String)("SourceFile")
            End Get
        End Property
    End Class

    Public Class ChartTypeGroupRow
        Inherits ConfigDataRow

        Protected Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public ReadOnly Property GroupID() As Integer
            Get
                Return Field(Of Integer)("GroupID")
            End Get
        End Property

        Public ReadOnly Property GroupName() As String
            Get
                Return Field(Of String)("GroupName")
            End Get
        End Property

        Public ReadOnly Property ContentName() As String
            Get
                Return Field(Of String)("ContentName")
            End Get
        End Property

        Public ReadOnly Property Mobile() As Boolean
            Get
                Return Field(Of Boolean)("Mobile")
            End Get
        End Property

        Public ReadOnly Property RightName() As String
            Get
                Return Field(Of String)("RightName")
            End Get
        End Property

        ''' <summary>
        ''' The chart types whose GroupID equals this group's, following ChartTypeGroup_ChartType;
        ''' empty when the group has none.
        ''' </summary>
        Public Function GetChartTypeRows() As ChartTypeRow()
            Return ChildRows(Of ChartTypeRow)("ChartTypeGroup_ChartType")
        End Function
    End Class

    Public Class ChartTypeRow
        Inherits ConfigDataRow

        Protected Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public ReadOnly Property ChartTypeID() As Integer
            Get
                Return Field(Of Integer)("ChartTypeID")
            End Get
        End Property

        Public ReadOnly Property ChartTypeName() As String
            Get
                Return Field(Of String)("ChartTypeName")
            End Get
        End Property

        Public ReadOnly Property RightName() As String
            Get
                Return Field(Of String)("RightName")
            End Get
        End Property
    End Class
End Class

''' <summary>
''' Table of a configuration data set (ReportConfig, DashboardConfig) whose rows are TRow. Its
''' columns map to XML attributes; the key column is the table's primary key.
''' </summary>
Public Class ConfigDataTable(Of TRow As DataRow)
    Inherits DataTable

    ''' <summary>
    ''' Only subclasses construct the table; the name they pass is also the element name its rows
    ''' have in the XML.
    ''' </summary>
    Protected Sub New(ByVal tableName As String)
        MyBase.New(tableName)
    End Sub

    Protected Function AddColumn(ByVal columnName As String, ByVal dataType As Type) As DataColumn
        ' Attribute mapping makes the column read from and write to an attribute of the row
        ' element rather than a child element; the Nothing expression means a plain stored column.
        Dim column As New DataColumn(columnName, dataType, Nothing, MappingType.Attribute)
        Columns.Add(column)
        Return column
    End Function

    ''' <summary>
    ''' Columns named without a type are String; this overload just passes GetType(String) to the
    ''' typed one.
    ''' </summary>
    Protected Sub AddColumns(ByVal ParamArray columnNames() As String)
        AddColumns(GetType(String), columnNames)
    End Sub

    Protected Sub AddColumns(ByVal dataType As Type, ByVal ParamArray columnNames() As String)
        For Each columnName As String In columnNames
            AddColumn(columnName, dataType)
        Next
    End Sub

    ''' <summary>
    ''' Each call replaces PrimaryKey with this one column, which also makes it unique and non-null;
    ''' every table here calls it once, before its other columns.
    ''' </summary>
    Protected Function AddKeyColumn(ByVal columnName As String) As DataColumn
        Dim column As DataColumn = AddColumn(columnName, GetType(Integer))
        PrimaryKey = New DataColumn() {column}
        Return column
    End Function

    ''' <summary>
    ''' With GetRowType and NewRowFromBuilder overridden, NewRow and loading from XML produce TRow
    ''' objects instead of plain DataRow.
    ''' </summary>
    Protected Overrides Function GetRowType() As Type
        Return GetType(TRow)
    End Function

    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        ' The binding flags let Activator find the Protected Friend constructor taking a
        ' DataRowBuilder. TRow is constrained only to DataRow, so a row class without that
        ' constructor fails at run time when the first row is created.
        Return CType(Activator.CreateInstance(GetType(TRow), BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, New Object() {builder}, Nothing), DataRow)
    End Function

    ''' <summary>
    ''' DataTable calls this when it needs a new empty table of the same kind, as in Clone; the
    ''' concrete subclass is built through its public parameterless constructor, which adds its
    ''' columns.
    ''' </summary>
    Protected Overrides Function CreateInstance() As DataTable
        Return CType(Activator.CreateInstance(Me.GetType()), DataTable)
    End Function
End Class

''' <summary>
''' Row of a ConfigDataTable. A field left out of the XML reads as the type's default (Nothing
''' for text, 0, False).
''' </summary>
Public MustInherit Class ConfigDataRow
    Inherits DataRow

    Protected Friend Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub

    ''' <summary>
    ''' A DBNull value returns Nothing, which for a value type T is its default, 0 or False; a name
    ''' that is not a column of the table throws.
    ''' </summary>
    Protected Function Field(Of T)(ByVal columnName As String) As T
        If IsNull(columnName) Then Return Nothing
        Return CType(Me(columnName), T)
    End Function

    Protected Function ChildRows(Of TChild As DataRow)(ByVal relationName As String) As TChild()
        ' GetChildRows finds the children through the named relation, and each is cast to TChild;
        ' the cast holds because the child table creates its rows as TChild. An unknown relation
        ' name throws.
        Return Array.ConvertAll(GetChildRows(relationName), Function(row) CType(row, TChild))
    End Function
End Class
