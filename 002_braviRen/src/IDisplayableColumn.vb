''' <summary>
''' Contract for a column as shown to users: naming and alias, layout and format, interactive
''' sorting, visibility, summary, hyperlink target and appearance. The nested enums give the allowed
''' values for the sort kind, the cell-chart style and whether the data is shown.
''' </summary>
Public Interface IDisplayableColumn


    Enum VisualizationType
        None
        Bar
        SliderBG
        SliderCL
        SliderSQ
    End Enum

    Enum SortType
        Text
        Number
        [Date]
    End Enum

    ''' <summary>
    ''' Whether a column with a cell chart still shows its value (ShowData, 1 by default).
    ''' </summary>
    Enum DataVisibility
        No
        Yes
    End Enum

    Property Key() As Integer
    Property ColumnAlias() As String
    Property Name() As String
    Property Label() As String
    Property Header() As String
    Property CssClass() As String
    Property Width() As Integer
    Property Scale() As String
    ''' <summary>
    ''' Typed with the OLE DB type enumeration, so implementers depend on System.Data.OleDb.
    ''' </summary>
    Property DataType() As System.Data.OleDb.OleDbType
    Property InteractiveSortType() As SortType
    Property DisplayFormat() As String
    Property HasInteractiveSort() As Boolean
    Property IsHidden() As Boolean
    Property Summary() As String

    ' Hyperlink defination
    Property LinkRptID() As Integer
    Property LinkURL() As String
    Property IsLinked() As Boolean
    Property LinkFrame() As String
    Property LinkParams() As ArrayList


    ''' <summary>
    ''' An untyped ArrayList, like LinkParams, so the compiler enforces no element type and
    ''' implementers must agree on what it holds.
    ''' </summary>
    Property Appearance() As ArrayList
End Interface
