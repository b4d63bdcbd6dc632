' Holds the full configuration of one chart: data and label columns, appearance, legend, scales,
' drill-down link settings and an optional extra layer. Size values live in a private
' ChartDimensions object that SetDimensions creates, and the size properties read and write
' through it. InitVars and GuessChartType convert in opposite directions. InitVars expands the
' single ahChartType value into the flags Is3D, IsAnimated, UseCrosstab, ShowExtraLayer and
' ExtraBarOptions. GuessChartType rebuilds ahChartType from ChartTypeGroup plus those flags. Size
' calculations also depend on UseLegend, LegendPosition, Title, ShowExtraLayer and
' ShowSecondaryAxis, so set those before calling SetDimensions or Size.
Imports System.Xml
Imports System.Collections
Imports System.Configuration.ConfigurationManager

''' <summary>
''' Marked Serializable so a configured chart can be stored and restored as one object graph
''' together with its column and scale members.
''' </summary>
<Serializable()> Public Class ngChart

    'Constants
    Public Const DEFAULT_RELEVANCE_TYPE As String = "NumberOfRows"
    Public Const DEFAULT_RELEVANCE_VALUE As Integer = 10

    'Public variables
    Public ID As Integer
    Public ChartTypeGroup As String
    Public ahChartType As ahUtility.ChartType
    Public Title As String = ""
    ''' <summary>
    ''' Backing store for every size-related property below; each SetDimensions call replaces it
    ''' with a new ChartDimensions, discarding earlier sizes.
    ''' </summary>
    Private myDimensions As ChartDimensions
    Public D3Width As String
    Public D3Angle As String
    Public Is3D As Boolean = True
    Public IsAnimated As Boolean = False
    Public Color As String = "AliceBlue"
    Public ChartEdgeColor As String = ""
    Public ColorSequence As String = ""
    Public UseCrosstab As Boolean = False
    Public UsePercentage As Boolean = False
    Public UseLegend As Boolean = False
    Public UseTrendLine As Boolean = False
    Public TrendLineColor As String = "MediumVioletRed"
    Public LegendPosition As String = "Side"
    Public LegendLabel As String = String.Empty
    Public LabelLayout As String = "SideLayout"
    ''' <summary>
    ''' Both axis scales start as Nothing, so readers must handle a chart with no scale configured.
    ''' </summary>
    Public XScale As ngXScale = Nothing
    Public YScale As ngYScale = Nothing
    Public BarDirection As String = "Vertical"
    Public LabelFormat As String
    Public DataFormat As String
    Public DataColumn As AHDataSourceColumn
    Public DataColumnHeader As String
    Public LabelColumn As AHDataSourceColumn
    Public LabelColumnHeader As String
    Public LabelColumnAngle As Integer
    Public CrosstabColumn As AHDataSourceColumn
    Public CrosstabColumnHeader As String
    Public AggregateFunction As String = "COUNT"
    Public ValueFunction As String
    Public ValueFormat As String
    Public IDVType As String
    ''' <summary>
    ''' Takes "SideBySide" or "Stacked"; InitVars sets it for crosstab types, and GuessChartType
    ''' compares it with "Stacked" only in the Bar group.
    ''' </summary>
    Public ExtraBarOptions As String = "SideBySide"
    Public UseRelevance As Boolean
    Public RelevanceType As String = DEFAULT_RELEVANCE_TYPE
    Public RelevanceValue As Integer = DEFAULT_RELEVANCE_VALUE
    Public ShowChartValues As Boolean = False
    Public AllowResizing As Boolean = False
    Public ChartSymbolSizeColumn As AHDataSourceColumn
    Public Linked As Boolean = False
    ''' <summary>
    ''' Assigning Nothing to an Integer yields 0, so LinkColumnID starts at 0.
    ''' </summary>
    Public LinkColumnID As Integer = Nothing
    Public LinkURL As String = ""
    Public alLinkParams As ArrayList
    Public LinkFrame As String
    Public ShowExtraLayer As Boolean = False
    Public ExtraLayerChartType As String = "Line"
    Public ExtraLayerDataColumn As AHDataSourceColumn
    Public ExtraLayerColor As String = ""
    Public ExtraLayerAggregateFunction As String = "COUNT"
    ''' <summary>
    ''' Only takes effect in sizing when ShowExtraLayer is also True, because every size call passes
    ''' ShowExtraLayer And ShowSecondaryAxis.
    ''' </summary>
    Public ShowSecondaryAxis As Boolean = True
    Public LabelColTimePeriod As String = ""
    Public CrosstabColTimePeriod As String = ""

    ''' <summary>
    ''' The dimension setters ignore values of zero or less, so writing ChartWidth = 0 or -5 keeps
    ''' the previous width instead of clearing it. This rule holds for all seven size properties.
    ''' </summary>
    Public Property ChartWidth() As Single
        Get
            Return myDimensions.ChartWidth
        End Get
        Set(ByVal Value As Single)
            If Value > 0 Then
                myDimensions.ChartWidth = Value
            End If
        End Set
    End Property
    Public Property ChartHeight() As Single
        Get
            Return myDimensions.ChartHeight
        End Get
        Set(ByVal Value As Single)
            If Value > 0 Then
                myDimensions.ChartHeight = Value
            End If
        End Set
    End Property
    Public Property ChartBorderLeft() As Single
        Get
            Return myDimensions.ChartBorderLeft
        End Get
        Set(ByVal Value As Single)
            If Value > 0 Then
                myDimensions.ChartBorderLeft = Value
            End If
        End Set
    End Property
    Public Property ChartBorderTop() As Single
        Get
            Return myDimensions.ChartBorderTop
        End Get
        Set(ByVal Value As Single)
            If Value > 0 Then
                myDimensions.ChartBorderTop = Value
            End If
        End Set
    End Property
    Public Property ChartBorderRight() As Single
        Get
            Return myDimensions.ChartBorderRight
        End Get
        Set(ByVal Value As Single)
            If Value > 0 Then
                myDimensions.ChartBorderRight = Value
            End If
        End Set
    End Property
    Public Property ChartBorderBottom() As Single
        Get
            Return myDimensions.ChartBorderBottom
        End Get
        Set(ByVal Value As Single)
            If Value > 0 Then
                myDimensions.ChartBorderBottom = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same positive-only rule as the other dimensions, but stored as an Integer radius for pie
    ''' layouts.
    ''' </summary>
    Public Property PieRadius() As Integer
        Get
            Return myDimensions.PieRadius
        End Get
        Set(ByVal Value As Integer)
            If Value > 0 Then
                myDimensions.PieRadius = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the size as a string. The exact "Pie" group uses the pie-specific format, which
    ''' depends only on the legend. Every other group also passes whether Title is non-empty and
    ''' whether a secondary axis for the extra layer takes space. Title must not be Nothing here,
    ''' because its Length is read.
    ''' </summary>
    Public Property Size() As String
        Get
            If ChartTypeGroup = "Pie" Then
                Return myDimensions.GetSizePie(Me.UseLegend, Me.LegendPosition)
            Else
                Return myDimensions.GetSize(Me.UseLegend, Me.LegendPosition, (Me.Title.Length <> 0), Me.ShowExtraLayer And Me.ShowSecondaryAxis)
            End If
        End Get
        Set(ByVal Value As String)
            If ChartTypeGroup = "Pie" Then
                myDimensions.SetSizePie(Me.UseLegend, Me.LegendPosition, Value)
            Else
                myDimensions.SetSize(Me.UseLegend, Me.LegendPosition, (Me.Title.Length <> 0), Value, Me.ShowExtraLayer And Me.ShowSecondaryAxis)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts from fresh dimensions and loads them from the XML element. The legend, title and
    ''' extra-layer settings are passed in, so they must already hold their final values when this
    ''' is called.
    ''' </summary>
    Sub SetDimensions(ByRef ele As XmlElement)
        myDimensions = New ChartDimensions
        myDimensions.GetDimensions(ele, Me.UseLegend, Me.LegendPosition, (Me.Title.Length <> 0), Me.ShowExtraLayer And Me.ShowSecondaryAxis)
    End Sub
    ''' <summary>
    ''' The caller decides pie versus non-pie explicitly instead of reading ChartTypeGroup, which
    ''' allows dimensions to be built before the group is set.
    ''' </summary>
    Sub SetDimensions(ByVal isPie As Boolean, ByVal size As String)
        myDimensions = New ChartDimensions
        If isPie Then
            myDimensions.SetSizePie(Me.UseLegend, Me.LegendPosition, size)
        Else
            myDimensions.SetSize(Me.UseLegend, Me.LegendPosition, (Me.Title.Length <> 0), size, Me.ShowExtraLayer And Me.ShowSecondaryAxis)
        End If
    End Sub

    ''' <summary>
    ''' Derives the rendering flags from ahChartType. The four flags are reset to False first, so a
    ''' static type such as CT_BarChart_Static ends with all of them False. ExtraBarOptions is not
    ''' reset, so a non-crosstab type keeps whatever value it had before.
    ''' </summary>
    Public Sub InitVars()

        Me.Is3D = False
        Me.IsAnimated = False
        Me.UseCrosstab = False
        Me.ShowExtraLayer = False

        ' For example, CT_BarChart_Stacked_3D gives Is3D = True, UseCrosstab = True and
        ' ExtraBarOptions = "Stacked". CT_Animated_LineChart gives only IsAnimated = True.
        Select Case Me.ahChartType
            Case ahUtility.ChartType.CT_PieChart_3D
                Me.Is3D = True
            Case ahUtility.ChartType.CT_Animated_PieChart
                Me.IsAnimated = True
            Case ahUtility.ChartType.CT_BarChart_3D
                Me.Is3D = True
            Case ahUtility.ChartType.CT_BarChart_Crosstab
                Me.UseCrosstab = True
                Me.ExtraBarOptions = "SideBySide"
            Case ahUtility.ChartType.CT_BarChart_Crosstab_3D
                Me.Is3D = True
                Me.UseCrosstab = True
                Me.ExtraBarOptions = "SideBySide"
            ' Only the two bar types select "Stacked"; every other crosstab type here selects
            ' "SideBySide".
            Case ahUtility.ChartType.CT_BarChart_Stacked
                Me.UseCrosstab = True
                Me.ExtraBarOptions = "Stacked"
            Case ahUtility.ChartType.CT_BarChart_Stacked_3D
                Me.Is3D = True
                Me.UseCrosstab = True
                Me.ExtraBarOptions = "Stacked"
            Case ahUtility.ChartType.CT_BarChart_MultiLayer
                Me.ShowExtraLayer = True
            Case ahUtility.ChartType.CT_BarChart_MultiLayer_3D
                Me.Is3D = True
                Me.ShowExtraLayer = True
            Case ahUtility.ChartType.CT_Animated_BarChart
                Me.IsAnimated = True
            Case ahUtility.ChartType.CT_Animated_BarChart_Crosstab
                Me.IsAnimated = True
                Me.UseCrosstab = True
                Me.ExtraBarOptions = "SideBySide"
            Case ahUtility.ChartType.CT_LineChart_3D
                Me.Is3D = True
            Case ahUtility.ChartType.CT_LineChart_Crosstab
                Me.UseCrosstab = True
                Me.ExtraBarOptions = "SideBySide"
            Case ahUtility.ChartType.CT_LineChart_Crosstab_3D
                Me.Is3D = True
                Me.UseCrosstab = True
                Me.ExtraBarOptions = "SideBySide"
            Case ahUtility.ChartType.CT_LineChart_MultiLayer
                Me.ShowExtraLayer = True
            Case ahUtility.ChartType.CT_LineChart_MultiLayer_3D
                Me.Is3D = True
                Me.ShowExtraLayer = True
            Case ahUtility.ChartType.CT_Animated_LineChart
                Me.IsAnimated = True
            Case ahUtility.ChartType.CT_Animated_LineChart_Crosstab
                Me.IsAnimated = True
                Me.UseCrosstab = True
                Me.ExtraBarOptions = "SideBySide"
            Case ahUtility.ChartType.CT_AreaChart_3D
                Me.Is3D = True
            Case ahUtility.ChartType.CT_AreaChart_Crosstab
                Me.UseCrosstab = True
                Me.ExtraBarOptions = "SideBySide"
            Case ahUtility.ChartType.CT_AreaChart_Crosstab_3D
                Me.Is3D = True
                Me.UseCrosstab = True
                Me.ExtraBarOptions = "SideBySide"
            Case ahUtility.ChartType.CT_AreaChart_MultiLayer
                Me.ShowExtraLayer = True
            Case ahUtility.ChartType.CT_AreaChart_MultiLayer_3D
                Me.Is3D = True
                Me.ShowExtraLayer = True
            Case ahUtility.ChartType.CT_Animated_AreaChart
                Me.IsAnimated = True
            Case ahUtility.ChartType.CT_Animated_AreaChart_Crosstab
                Me.IsAnimated = True
                Me.UseCrosstab = True
                Me.ExtraBarOptions = "SideBySide"
            Case ahUtility.ChartType.CT_SplineChart_3D
                Me.Is3D = True
            Case ahUtility.ChartType.CT_SplineChart_Crosstab
                Me.UseCrosstab = True
                Me.ExtraBarOptions = "SideBySide"
            Case ahUtility.ChartType.CT_SplineChart_Crosstab_3D
                Me.Is3D = True
                Me.UseCrosstab = True
                Me.ExtraBarOptions = "SideBySide"
            Case ahUtility.ChartType.CT_SplineChart_MultiLayer
                Me.ShowExtraLayer = True
            Case ahUtility.ChartType.CT_SplineChart_MultiLayer_3D
                Me.Is3D = True
                Me.ShowExtraLayer = True
            Case ahUtility.ChartType.CT_Animated_SplineChart
                Me.IsAnimated = True
            Case ahUtility.ChartType.CT_Animated_ScatterChart
                Me.IsAnimated = True

        End Select

    End Sub

    ''' <summary>
    ''' Inverse of InitVars: picks ahChartType from ChartTypeGroup and the flags. IsAnimated takes
    ''' precedence over Is3D, and UseCrosstab takes precedence over ShowExtraLayer. For example,
    ''' Line with Is3D, UseCrosstab and ShowExtraLayer all True yields CT_LineChart_Crosstab_3D. A
    ''' group not listed leaves ahChartType unchanged.
    ''' </summary>
    Public Sub GuessChartType()

        Select Case ChartTypeGroup
            Case "Pie"
                If Me.IsAnimated Then
                    Me.ahChartType = ahUtility.ChartType.CT_Animated_PieChart
                Else
                    If Me.Is3D Then
                        Me.ahChartType = ahUtility.ChartType.CT_PieChart_3D
                    Else
                        Me.ahChartType = ahUtility.ChartType.CT_PieChart_Static
                    End If
                End If

            Case "Bar"
                ' In animated mode Is3D and ShowExtraLayer are ignored; only the crosstab choice
                ' matters.
                If Me.IsAnimated Then
                    If Me.UseCrosstab Then
                        Me.ahChartType = ahUtility.ChartType.CT_Animated_BarChart_Crosstab
                    Else
                        Me.ahChartType = ahUtility.ChartType.CT_Animated_BarChart
                    End If
                Else
                    If Me.Is3D Then
                        If Me.UseCrosstab Then
                            ' Only the Bar group distinguishes stacked from side-by-side
                            ' crosstabs; the Line, Area and Spline crosstab branches ignore
                            ' ExtraBarOptions.
                            If ExtraBarOptions = "Stacked" Then
                                Me.ahChartType = ahUtility.ChartType.CT_BarChart_Stacked_3D
                            Else
                                Me.ahChartType = ahUtility.ChartType.CT_BarChart_Crosstab_3D
                            End If
                        ElseIf Me.ShowExtraLayer Then
                            Me.ahChartType = ahUtility.ChartType.CT_BarChart_MultiLayer_3D
                        Else
                            Me.ahChartType = ahUtility.ChartType.CT_BarChart_3D
                        End If
                    Else
                        If Me.UseCrosstab Then
                            If ExtraBarOptions = "Stacked" Then
                                Me.ahChartType = ahUtility.ChartType.CT_BarChart_Stacked
                            Else
                                Me.ahChartType = ahUtility.ChartType.CT_BarChart_Crosstab
                            End If
                        ElseIf Me.ShowExtraLayer Then
                            Me.ahChartType = ahUtility.ChartType.CT_BarChart_MultiLayer
                        Else
                            Me.ahChartType = ahUtility.ChartType.CT_BarChart_Static
                        End If
                    End If
                End If

            Case "Line"
                If Me.IsAnimated Then
                    If Me.UseCrosstab Then
                        Me.ahChartType = ahUtility.ChartType.CT_Animated_LineChart_Crosstab
                    Else
                        Me.ahChartType = ahUtility.ChartType.CT_Animated_LineChart
                    End If
                Else
                    If Me.Is3D Then
                        If Me.UseCrosstab Then
                            Me.ahChartType = ahUtility.ChartType.CT_LineChart_Crosstab_3D
                        ElseIf Me.ShowExtraLayer Then
                            Me.ahChartType = ahUtility.ChartType.CT_LineChart_MultiLayer_3D
                        Else
                            Me.ahChartType = ahUtility.ChartType.CT_LineChart_3D
                        End If
                    Else
                        If Me.UseCrosstab Then
                            Me.ahChartType = ahUtility.ChartType.CT_LineChart_Crosstab
                        ElseIf Me.ShowExtraLayer Then
                            Me.ahChartType = ahUtility.ChartType.CT_LineChart_MultiLayer
                        Else
                            Me.ahChartType = ahUtility.ChartType.CT_LineChart_Static
                        End If
                    End If
                End If

            Case "Area"
                If Me.IsAnimated Then
                    If Me.UseCrosstab Then
                        Me.ahChartType = ahUtility.ChartType.CT_Animated_AreaChart_Crosstab
                    Else
                        Me.ahChartType = ahUtility.ChartType.CT_Animated_AreaChart
                    End If
                Else
                    If Me.Is3D Then
                        If Me.UseCrosstab Then
                            Me.ahChartType = ahUtility.ChartType.CT_AreaChart_Crosstab_3D
                        ElseIf Me.ShowExtraLayer Then
                            Me.ahChartType = ahUtility.ChartType.CT_AreaChart_MultiLayer_3D
                        Else
                            Me.ahChartType = ahUtility.ChartType.CT_AreaChart_3D
                        End If
                    Else
                        If Me.UseCrosstab Then
                            Me.ahChartType = ahUtility.ChartType.CT_AreaChart_Crosstab
                        ElseIf Me.ShowExtraLayer Then
                            Me.ahChartType = ahUtility.ChartType.CT_AreaChart_MultiLayer
                        Else
                            Me.ahChartType = ahUtility.ChartType.CT_AreaChart_Static
                        End If
                    End If
                End If

            ' There is a single animated spline type, so UseCrosstab is ignored when IsAnimated is
            ' set.
            Case "Spline"
                If Me.IsAnimated Then
                    Me.ahChartType = ahUtility.ChartType.CT_Animated_SplineChart
                Else
                    If Me.Is3D Then
                        If Me.UseCrosstab Then
                            Me.ahChartType = ahUtility.ChartType.CT_SplineChart_Crosstab_3D
                        ElseIf Me.ShowExtraLayer Then
                            Me.ahChartType = ahUtility.ChartType.CT_SplineChart_MultiLayer_3D
                        Else
                            Me.ahChartType = ahUtility.ChartType.CT_SplineChart_3D
                        End If
                    Else
                        If Me.UseCrosstab Then
                            Me.ahChartType = ahUtility.ChartType.CT_SplineChart_Crosstab
                        ElseIf Me.ShowExtraLayer Then
                            Me.ahChartType = ahUtility.ChartType.CT_SplineChart_MultiLayer
                        Else
                            Me.ahChartType = ahUtility.ChartType.CT_SplineChart_Static
                        End If
                    End If
                End If

            ' Scatter charts only switch between animated and static; Is3D, UseCrosstab and
            ' ShowExtraLayer have no effect here.
            Case "Scatter"
                If Me.IsAnimated Then
                    Me.ahChartType = ahUtility.ChartType.CT_Animated_ScatterChart
                Else
                    Me.ahChartType = ahUtility.ChartType.CT_ScatterChart_Static
                End If

        End Select

    End Sub

End Class
