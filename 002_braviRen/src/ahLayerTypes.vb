' Serializable holders made only of public fields, with no behaviour. They carry a layer's number,
' grouped columns and aggregate list, one aggregate's column label, aggregation and label, and
' per-layer drill-down and summary switches.
Option Strict On

Imports System

<Serializable()> _
Public Class ahLayerDetail

    Public Layer As Integer
    Public GroupedColumns As String
    ''' <summary>
    ''' The list is untyped, so its items come back as Object.
    ''' </summary>
    Public AggregateDetails As ArrayList

End Class
<Serializable()> _
Public Class ahAggregateDetail

    Public ColumnLabel As String
    Public Aggregation As String
    Public Label As String

End Class
<Serializable()> _
Public Class ahLayerFeatures

    Public NoDrillDown As Boolean
    Public NoDetailRows As Boolean
    Public ColumnDrillDownGrouped As Boolean
    Public ColumnDrillDownAggregate As Boolean
    Public IncludeSummaryRow As Boolean
    Public SummaryRowCaption As String
    Public DrillDownColumnHeader As String
    Public DrillDownRowSuffix As String
    Public ColumnDrillDownColumnID As String

End Class
