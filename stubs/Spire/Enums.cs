// Stand-in for Spire.Xls's enumerations (not served): the members the project names.
namespace Spire.Xls
{
    public enum ExcelChartType
    {
        Area, Area_Stacked, Area_Stacked_100, BarCylinder, Bar_Clustered, Bar_Clustered_3D, Bar_Of_Pie, Bar_Stacked, Bar_Stacked_100,
        Bar_Stacked_100_3D, Bar_Stacked_Cylinder, Bar_Stacked_Cylinder_100, Column_Clustered, Column_Clustered_3D, Column_Clustered_Cone,
        Column_Clustered_Cylinder, Column_Clustered_Parimid, Column_Stacked, Column_Stacked_100, Column_Stacked_100_3D, Column_Stacked_Cone,
        Column_Stacked_Cone_100, Column_Stacked_Cylinder, Column_Stacked_Cylinder_100, Column_Stacked_Parimid, Column_Stacked_Parimid_100,
        Doughnut, Doughnut_Exploide, Line, Line_Markers, Line_Markers_Stacked, Line_Markers_Stacked_100, Line_Stacked, Line_Stacked_100,
        PictorialBar, PictorialCol, PictorialPyramid, Pie, Pie_3D, Pie_Exploide, Pie_Exploide_3D, Pie_Of_Bar, Pie_Of_Pie, Radar, Radar_Filled,
        ScatterSmoothedLine, Scatter_Connected_By_Line, Scatter_Connected_By_Smoothed_Line_Without_Markers, Scatter_Embedded_Line, Scatter_Plain,
        Scatter_Smoothed_Line, Scatter_Smoothed_Line_Without_Markers, Scatter_Straight_Line, Scatter_Straight_Line_Without_Markers,
        XY_Scatter_Filled, XY_Scatter_Filled_No_Border, XY_Scatter_Line_No_Markers, XY_Scatter_Smooth, XY_Scatter_Smooth_No_Markers,
        XY_Scatter_Smooth_Without_Line, XY_Scatter_Without_Line
    }
    public enum CellDataType { None, Integer, Decimal, User, Date, Time, TextLength, Formula }
    public enum AlertStyleType { Stop, Warning, Info }
    public enum WorksheetVisibility { Visible, Hidden, StrongHidden }
    public enum ExcelPatternType { None, Solid, Percent50, Percent25, Percent70, DarkHorizontal, DarkVertical, DarkDownwardDiagonal, DarkUpwardDiagonal, Gradient }
    public enum LineStyleType { None, Thin, Medium, Dashed, Dotted, Thick, Double, Hair, MediumDashed, DashDot, MediumDashDot, DashDotDot, MediumDashDotDot, SlantedDashDot, Solid, Dash, Dot, Square, LongDash, LongDashDot, LongDashDotDot }
    public enum ComparisonOperatorType { None, Between, NotBetween, Equal, NotEqual, Greater, Less, GreaterOrEqual, LessOrEqual }
    public enum ConditionalFormatType { CellValue, Formula, TextString }
    public enum DataLabelPositionType { Default, Center, InsideBase, InsideEnd, Left, OutsideEnd, Right, Top, Bottom, BestFit, Callout, Above }
    public enum ExcelShapeType { Picture, Bitmap }
    public enum HorizontalAlignType { General, Left, Center, Right, Fill, Justify, CenterAcrossSelection, Distributed }
    public enum VerticalAlignType { Top, Center, Bottom, Justify, Distributed }
    public enum FontUnderlineType { None, Single, Double, SingleAccounting, DoubleAccounting }
    public enum ChartLinePatternType { Solid, Dash, Dot, DashDot, DashDotDot, None }
    public enum LegendPositionType { Bottom, Corner, Top, Right, Left }
    public enum GradientStyleType { Horizontal, Vertical, DiagonalUp, DiagonalDown, FromCorner, FromCenter }
    public enum GradientVariantsType { HorizontalCenter, Horizontal_Left_In, FromCornerUpperLeft, FromCornerUpperRight, FromCornerLowerLeft, FromCornerLowerRight }
    public enum BordersLineType { DiagonalDown, DiagonalUp, EdgeLeft, EdgeTop, EdgeBottom, EdgeRight }
}
