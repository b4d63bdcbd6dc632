Partial Public Class BaseReportContent
    Implements ICloneable



    Friend Sub ResetData()
        'NOTES: DON'T RESET THE CONTENT ID HERE EVEN THOUGH IT'S IN UNKNOWN STATE
        'ASSOCIATION BETWEEN ACTUAL CONTENT AND THE LAYOUTCONTENT ITEMS ARE MADE 
        'IN THE BUILD REPORT PROCESS USING THE UNIQUEID ON THE BUILD REPORT PAGES.
        'EVEN RESETTING THE UNIQUEID HERE IS A JOKE BUT THAT IS A REMINDER TO MOVE
        'THE TITLE OUT IF WE WANT THE DATA TO CLEAR BUT THE TITLE TO REMAIN.
        myTableColumns = New ArrayList
        ' Table columns clear for every type; unlisted content types lose nothing else.
        Select Case myContentType
            Case ahUtility.ContentType.CT_Table
                myGroupType = GroupType.GROUP_NONE
                mySQLXGroupColumns = New ArrayList
                mySQLXAggregateColumns = New ArrayList
                myLayerFeatures = New ArrayList
                myPageBreakAfterGroup = False
                myFlatGroupingRollUpDetails = False
                myShowExpandCollapse = False
                myAutoExpandDrillDown = False

            Case ahUtility.ContentType.CT_Crosstab
                Dim mytitle As String = myCrosstab.CrosstabTitle
                myCrosstab = New ngCrosstab
                myCrosstab.CrosstabTitle = mytitle
                myShowExpandCollapse = False
                myAutoExpandDrillDown = False

            ' IDV content lives in myChart and resets the same way.
            Case ahUtility.ContentType.CT_Chart, ahUtility.ContentType.CT_IDV
                ' Settings are copied out before myChart is replaced. A Nothing chart throws here,
                ' and so does a Nothing crosstab or heatmap in its case.
                Dim atypegroup As String = myChart.ChartTypeGroup
                Dim achartType As ahUtility.ChartType = myChart.ahChartType
                Dim atitle As String = myChart.Title
                Dim asize As String = myChart.Size
                Dim acolor As String = myChart.Color
                Dim achartedgecolor As String = myChart.ChartEdgeColor
                Dim acolorsequence As String = myChart.ColorSequence
                myChart = New ngChart
                With myChart
                    ' The new chart gets ID 0, not the old chart's ID.
                    .ID = 0
                    .ChartTypeGroup = atypegroup
                    .ahChartType = achartType
                    .Title = atitle
                    ' The pie flag is True only when the saved type group equals "Pie".
                    .SetDimensions(atypegroup = "Pie", asize)
                    .Color = acolor
                    .ChartEdgeColor = achartedgecolor
                    .ColorSequence = acolorsequence
                End With
                myChart.InitVars()

            Case ahUtility.ContentType.CT_HeatMap
                ' With holds the old heatmap, so .Title and .Size read from it; after the swap,
                ' myHeatmap is named in full so the new object gets the values.
                With myHeatmap
                    Dim mytitle As String = .Title
                    Dim mysize As String = .Size
                    myHeatmap = New Heatmap()
                    myHeatmap.Title = mytitle
                    myHeatmap.Size = mysize
                End With

        End Select
    End Sub

End Class
