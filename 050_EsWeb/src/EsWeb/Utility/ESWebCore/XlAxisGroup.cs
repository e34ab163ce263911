/*
 * Named integer constants for axis, border, chart, tick, time-unit and data-validation settings,
 * so calling code can pass typed values instead of raw numbers. The numbers are fixed identifiers,
 * not an ordered scale: several are large negatives and some enums list members out of numeric
 * order, so compare members by name rather than by size or position.
 */
namespace EsWeb.Utility.ESWebCore {
    /// <summary>
    /// The two members have values 1 and 2 and none has 0, so default(XlAxisGroup) is an unnamed
    /// value.
    /// </summary>
    public enum XlAxisGroup
    {
        xlPrimary = 1,
        xlSecondary = 2,
    }

    /// <summary>
    /// Enumerates line weights that can be applied to a border.
    /// </summary>
    public enum XlBorderWeight
    {
        xlHairline = 1,
        xlThin = 2,
        xlThick = 4,
        /// <summary>
        /// xlMedium is -4138 while xlThick is 4, so comparing or sorting members numerically does
        /// not rank line thickness.
        /// </summary>
        xlMedium = -4138,
    }

    public enum XlCategoryType
    {
        xlCategoryScale = 2,
        /// <summary>
        /// The same -4105 is xlTickLabelOrientationAutomatic below, so casting an int back gives
        /// whichever enum type the caller names.
        /// </summary>
        xlAutomaticScale = -4105,
        xlTimeScale = 3
    }

    /// <summary>
    /// Sequential values 1 to 6, unlike the other enums here.
    /// </summary>
    public enum XlChartGroupsType
    {
        AreaGroups = 1,
        BarGroups = 2,
        ColumnGroups = 3,
        DoughnutGroups = 4,
        LineGroups = 5,
        PieGroups = 6
    }

    /// <summary>
    /// Values are not contiguous (for example 51 to 62, then 92) and include negatives, so looping
    /// over a number range does not visit only chart types.
    /// </summary>
    public enum XlChartType
    {
        xlColumnClustered = 51,
        xlColumnStacked = 52,
        xlColumnStacked100 = 53,
        xl3DColumnClustered = 54,
        xl3DColumnStacked = 55,
        xl3DColumnStacked100 = 56,
        xl3DColumn = -4100,
        xlCylinderColClustered = 92,
        xlCylinderColStacked = 93,
        xlCylinderColStacked100 = 94,
        xlCylinderCol = 98,
        xlConeColClustered = 99,
        xlConeColStacked = 100,
        xlConeColStacked100 = 101,
        xlConeCol = 105,
        xlPyramidColClustered = 106,
        xlPyramidColStacked = 107,
        xlPyramidColStacked100 = 108,
        xlPyramidCol = 112,
        xlLine = 4,
        xlLineStacked = 63,
        xlLineStacked100 = 64,
        xlLineMarkers = 65,
        xlLineMarkersStacked = 66,
        xlLIneMarkersStacked100 = 67,
        xl3DLine = -4101,
        xlPie = 5,
        xl3Dpie = -4102,
        xlPieOfPie = 68,
        xlPieExploded = 69,
        xl3DPieExploded = 70,
        xlBarOfPie = 71,
        xlBarClustered = 57,
        xlBarStacked = 58,
        xlBarStacked100 = 59,
        xl3DBarClustered = 60,
        xl3DBarStacked = 61,
        xl3DBarStacked100 = 62,
        xlCylinderBarClustered = 95,
        xlCylinderBarStacked = 96,
        xlCylinderBarStacked100 = 97,
        xlConeBarClustered = 102,
        xlConeBarStacked = 103,
        xlConeBarStacked100 = 104,
        xlPyramidBarClustered = 109,
        xlPyramidBarStacked = 110,
        xlPyramidBarStacked100 = 111,
        xlArea = 1,
        xlAreaStacked = 76,
        xlAreaStacked100 = 77,
        xl3DArea = -4098,
        xl3DAreaStacked = 78,
        xl3DAreaStacked100 = 79,
        xlXYScatter = -4169,
        xlXYScatterLines = 74,
        xlXYScatterLinesNoMarkers = 75,
        xlXYScatterSmooth = 72,
        xlXYScatterSmoothNoMarkers = 73,
        xlStockHLC = 88,
        xlStockOHLC = 89,
        xlStockVHLC = 90,
        xlStockVOHLC = 91,
        xlSurface = 83,
        xlSurfaceWireframe = 84,
        xlSurfaceTopView = 85,
        xlSurfaceTopViewWireframe = 86,
        xlDoughnut = -4120,
        xlDoughnutExploded = 80,
        xlBubble = 15,
        xlBubble3DEffect = 87,
        xlRadar = -4151,
        xlRadarMarkers = 81,
        xlRadarFilled = 82,
        xlTree = 117,
        xlSunBurst = 120
    }

    /// <summary>
    /// Starts at 0, so default(XlDVAlertStyle) is xlValidAlertNone.
    /// </summary>
    public enum XlDVAlertStyle
    {
        xlValidAlertNone = 0,
        xlValidAlertStop = 1,
        xlValidAlertWarning = 2,
        xlValidAlertInformation = 3
    }

    /// <summary>
    /// Declared out of numeric order: xlNotPlotted is 1, xlZero 2 and xlInterpolated 3.
    /// </summary>
    public enum XlDisplayBlanksAs
    {
        xlInterpolated = 3,
        xlNotPlotted = 1,
        xlZero = 2,
    }

    /// <summary>
    /// All five members are negative, so 0 matches none of them.
    /// </summary>
    public enum XlTickLabelOrientation
    {
        xlTickLabelOrientationUpward = -4171,
        xlTickLabelOrientationDownward = -4170,
        xlTickLabelOrientationVertical = -4166,
        xlTickLabelOrientationHorizontal = -4128,
        xlTickLabelOrientationAutomatic = -4105,
    }

    public enum XlTickMark
    {
        xlTickMarkInside = 2,
        xlTickMarkOutside = 3,
        xlTickMarkCross = 4,
        /// <summary>
        /// xlTickMarkNone is -4142 while the other marks are 2 to 4, so a range check of 2 to 4
        /// rejects it.
        /// </summary>
        xlTickMarkNone = -4142
    }

    /// <summary>
    /// Starts at 0, so default(XlTimeUnit) is xlDays.
    /// </summary>
    public enum XlTimeUnit
    {
        xlDays = 0,
        xlMonths = 1,
        xlYears = 2
    }
}
