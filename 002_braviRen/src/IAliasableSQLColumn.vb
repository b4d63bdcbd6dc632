''' <summary>
''' Contract for a column whose alias can be both read and set.
''' </summary>
Public Interface IAliasableSQLColumn
    Property ColumnAlias() As String
End Interface
