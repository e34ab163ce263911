' Defines a single enumeration that names chart types and gives each an integer code. The first
' group of members sets the codes outright. The second group gives further names to the same codes
' by pointing back at first-group members, so two names often yield one value. Turning such a
' value back into a name with ToString or Enum.GetName may return either name.
Option Explicit On 
Option Strict On 
Namespace ESWeb10.Excel
#Region "chart"
    ''' <summary>
    ''' Members carry explicit numbers listed out of numeric order, with gaps such as 12 to 17, so
    ''' list position means nothing. Renumbering a member changes which chart its number selects.
    ''' </summary>
    Public Enum owcChartType
        ''' <summary>
        ''' Being 0, this member is also the value of any field or variable of this enum type that
        ''' is never assigned.
        ''' </summary>
        chChartTypeColumnClustered = 0
        chChartTypeColumnStacked = 1
        chChartTypeColumnStacked100 = 2
        chChartTypeLine = 6
        chChartTypeLineStacked = 8
        chChartTypeLineStacked100 = 10
        chChartTypeLineMarkers = 7
        chChartTypeLineStackedMarkers = 9
        chChartTypeLineStacked100Markers = 11
        chChartTypePie = 18
        chChartTypePieExploded = 19
        '增加柱状图的类型
        chChartTypeBarClustered = 3
        chChartTypeBarStacked = 4
        chChartTypeBarStacked100 = 5
        chChartTypeArea = 29
        chChartTypeAreaStacked = 30
        chChartTypeAreaStacked100 = 31
        chChartTypeScatterMarkers = 21
        chChartTypeScatterLineMarkers = 24
        chChartTypeScatterLine = 25
        chChartTypeScatterSmoothLineMarkers = 22
        chChartTypeScatterSmoothLine = 23

        chChartTypeStockHLC = 39
        chChartTypeStockOHLC = 40


        chChartTypeDoughnut = 32
        chChartTypeDoughnutExploded = 33
        chChartTypeBubble = 27

        chChartTypeRadarLine = 34
        chChartTypeRadarLineMarkers = 35
        ' The same chart types under the names the chart code uses.
        owcChartArea = chChartTypeArea
        owcChartAreaStacked = chChartTypeAreaStacked
        owcChartAreaStacked100 = chChartTypeAreaStacked100
        owcChartBarClustered = chChartTypeBarClustered
        owcChartBarStacked = chChartTypeBarStacked
        owcChartBarStacked100 = chChartTypeBarStacked100
        owcChartBubble = chChartTypeBubble
        owcChartColumnClustered = chChartTypeColumnClustered
        owcChartColumnStacked = chChartTypeColumnStacked
        owcChartColumnStacked100 = chChartTypeColumnStacked100
        owcChartDoughnut = chChartTypeDoughnut
        owcChartDoughnutExploded = chChartTypeDoughnutExploded
        owcChartLine = chChartTypeLine
        owcChartLineMarkers = chChartTypeLineMarkers
        owcChartLineStacked = chChartTypeLineStacked
        owcChartLineStacked100 = chChartTypeLineStacked100
        owcChartPie = chChartTypePie
        ''' <summary>
        ''' Pie3D takes the pie code, 18, just as owcChartPie does, so code reading the number
        ''' cannot tell the two apart.
        ''' </summary>
        owcChartPie3D = chChartTypePie
        owcChartStockHLC = chChartTypeStockHLC
        owcChartStockOHLC = chChartTypeStockOHLC
        ''' <summary>
        ''' The word order differs from its target: LineMarkersStacked takes the value of
        ''' chChartTypeLineStackedMarkers, 9, and the 100 variant below takes 11.
        ''' </summary>
        owcChartLineMarkersStacked = chChartTypeLineStackedMarkers
        owcChartLineMarkersStacked100 = chChartTypeLineStacked100Markers
        owcChartRadar = chChartTypeRadarLine
        owcChartRadarMarkers = chChartTypeRadarLineMarkers
        ''' <summary>
        ''' The XYScatter names map onto the Scatter codes by target, not by list position:
        ''' XYScatterSmooth, for instance, resolves to chChartTypeScatterSmoothLineMarkers, 22,
        ''' while XYScatterSmoothNoMarkers resolves to 23.
        ''' </summary>
        owcChartXYScatter = chChartTypeScatterMarkers
        owcChartXYScatterLines = chChartTypeScatterLineMarkers
        owcChartXYScatterLinesNoMarkers = chChartTypeScatterLine
        owcChartXYScatterSmooth = chChartTypeScatterSmoothLineMarkers
        owcChartXYScatterSmoothNoMarkers = chChartTypeScatterSmoothLine

    End Enum
#End Region
End Namespace
