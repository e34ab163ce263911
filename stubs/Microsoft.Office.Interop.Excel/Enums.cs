// Stand-in for the spreadsheet host's interop enums (Microsoft.Office.Interop.Excel, not served): the members the
// Excel client names, with the host's numbers, which the client also compares as literals (-4142 and the like).
namespace Microsoft.Office.Interop.Excel
{
    public enum Constants
    {
        xlNone = -4142, xlLeft = -4131, xlCenter = -4108, xlRight = -4152, xlTop = -4160, xlBottom = -4107,
        xlGeneral = 1, xlJustify = -4130, xlDistributed = -4117, xlAutomatic = -4105, xlSolid = 1
    }

    public enum XlBordersIndex
    {
        xlDiagonalDown = 5, xlDiagonalUp = 6, xlEdgeLeft = 7, xlEdgeTop = 8, xlEdgeBottom = 9, xlEdgeRight = 10,
        xlInsideVertical = 11, xlInsideHorizontal = 12
    }

    public enum XlLineStyle
    {
        xlContinuous = 1, xlDash = -4115, xlDashDot = 4, xlDashDotDot = 5, xlDot = -4118, xlDouble = -4119,
        xlSlantDashDot = 13, xlLineStyleNone = -4142
    }

    public enum XlBorderWeight { xlHairline = 1, xlThin = 2, xlMedium = -4138, xlThick = 4 }

    public enum XlReferenceStyle { xlA1 = 1, xlR1C1 = -4150 }

    public enum XlSheetVisibility { xlSheetVisible = -1, xlSheetHidden = 0, xlSheetVeryHidden = 2 }

    public enum XlOrientation { xlDownward = -4170, xlHorizontal = -4128, xlUpward = -4171, xlVertical = -4166 }

    public enum XlFormatConditionOperator
    {
        xlBetween = 1, xlNotBetween = 2, xlEqual = 3, xlNotEqual = 4, xlGreater = 5, xlLess = 6, xlGreaterEqual = 7,
        xlLessEqual = 8
    }

    public enum XlWindowType { xlChartAsWindow = 5, xlChartInPlace = 4, xlClipboard = 3, xlInfo = -4129, xlWorkbook = 1 }

    public enum XlPattern { xlPatternNone = -4142, xlPatternSolid = 1, xlPatternAutomatic = -4105 }

    public enum XlAxisGroup { xlPrimary = 1, xlSecondary = 2 }

    public enum XlAxisType { xlCategory = 1, xlValue = 2, xlSeriesAxis = 3 }

    public enum XlAxisCrosses { xlAxisCrossesAutomatic = -4105, xlAxisCrossesCustom = -4114, xlAxisCrossesMaximum = 2, xlAxisCrossesMinimum = 4 }

    public enum XlLegendPosition
    {
        xlLegendPositionBottom = -4107, xlLegendPositionCorner = 2, xlLegendPositionLeft = -4131,
        xlLegendPositionRight = -4152, xlLegendPositionTop = -4160
    }

    public enum XlChartType
    {
        xlArea = 1, xlAreaStacked = 76, xlBarClustered = 57, xlBarOfPie = 71, xlBarStacked = 58, xlBubble = 15,
        xlColumnClustered = 51, xlColumnStacked = 52, xlDoughnut = -4120, xlDoughnutExploded = 80, xlLine = 4,
        xlLineMarkers = 65, xlLineMarkersStacked = 66, xlLineStacked = 63, xlPie = 5, xlPieExploded = 69,
        xlPieOfPie = 68, xlRadar = -4151, xlRadarFilled = 82, xlRadarMarkers = 81, xlStockHLC = 88, xlStockOHLC = 89,
        xlStockVHLC = 90, xlStockVOHLC = 91, xlSurface = 83, xlSurfaceTopView = 85, xlSurfaceTopViewWireframe = 86,
        xlSurfaceWireframe = 84, xlXYScatter = -4169, xlXYScatterLines = 74, xlXYScatterLinesNoMarkers = 75,
        xlXYScatterSmooth = 72, xlXYScatterSmoothNoMarkers = 73, xl3DArea = -4098, xl3DAreaStacked = 78,
        xl3DAreaStacked100 = 79, xl3DBarClustered = 60, xl3DBarStacked = 61, xl3DBarStacked100 = 62, xl3DColumn = -4100,
        xl3DColumnClustered = 54, xl3DColumnStacked = 55, xl3DColumnStacked100 = 56, xl3DLine = -4101, xl3DPie = -4102,
        xl3DPieExploded = 70, xlAreaStacked100 = 77, xlBarStacked100 = 59, xlBubble3DEffect = 87, xlColumnStacked100 = 53,
        xlLineMarkersStacked100 = 67, xlLineStacked100 = 64
    }
}
