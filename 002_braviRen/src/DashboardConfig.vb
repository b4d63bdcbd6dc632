''' <summary>
''' Typed data set over App_Data/DashboardConfig.xml: the contents the dashboard wizard offers
''' and the wizard tabs of each content with the control each tab shows. Same layout as
''' ReportConfig, without chart types.
''' </summary>
Public Class DashboardConfig
    Inherits DataSet

    Public ReadOnly AvailableContent As New AvailableContentDataTable
    Public ReadOnly WizardTab As New WizardTabDataTable
    Public ReadOnly ControlDefinition As New ControlDefinitionDataTable

    Public Sub New()
        DataSetName = "DashboardConfig"
        Tables.AddRange(New DataTable() {AvailableContent, WizardTab, ControlDefinition})
        Relations.Add("AvailableContent_WizardTab", AvailableContent.ContentIDColumn, WizardTab.Columns("ContentID"), False)
    End Sub

    Public Class AvailableContentDataTable
        Inherits ConfigDataTable(Of AvailableContentRow)
        Public ReadOnly ContentIDColumn As DataColumn

        Public Sub New()
            MyBase.New("AvailableContent")
            ContentIDColumn = AddKeyColumn("ContentID")
            AddColumns("ContentName", "RightName")
            AddColumn("Position", GetType(Byte))
            AddColumn("DefaultStepIndex", GetType(Byte))
            AddColumns(GetType(Boolean), "DataBound", "SingleInstance")
        End Sub
    End Class

    Public Class WizardTabDataTable
        Inherits ConfigDataTable(Of WizardTabRow)
        Public ReadOnly TabIdColumn As DataColumn

        Public Sub New()
            MyBase.New("WizardTab")
            TabIdColumn = AddKeyColumn("TabId")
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

        Public Function FindByControlDefId(ByVal ControlDefId As Integer) As ControlDefinitionRow
            Return CType(Rows.Find(ControlDefId), ControlDefinitionRow)
        End Function
    End Class

    Public Class AvailableContentRow
        Inherits ConfigDataRow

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

        Public ReadOnly Property RightName() As String
            Get
                Return Field(Of String)("RightName")
            End Get
        End Property

        Public Function GetWizardTabRows() As WizardTabRow()
            Return ChildRows(Of WizardTabRow)("AvailableContent_WizardTab")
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
End Class
