// Stand-in for Spire.Xls's chart and conditional-format classes (not served): NPOI reads neither,
// so a sheet reports no charts and no conditional formats; the members are those the callers read.
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using Spire.Xls.Core;

namespace Spire.Xls.Charts
{
    public class Chart
    {
        public ExcelChartType ChartType { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
        public int Top { get; set; }
        public int Left { get; set; }
        public ChartArea ChartArea { get; } = new ChartArea();
        public ChartArea PlotArea { get; } = new ChartArea();
        public List<ChartSerie> Series { get; } = new List<ChartSerie>();
        public bool HasChartTitle { get; set; }
        public string ChartTitle { get; set; }
        public ChartTextArea ChartTitleArea { get; } = new ChartTextArea();
        public bool HasLegend { get; set; }
        public ChartLegend Legend { get; } = new ChartLegend();
        public bool HasDataTable { get; set; }
        public ChartCategoryAxis PrimaryCategoryAxis { get; } = new ChartCategoryAxis();
        public ChartCategoryAxis SecondaryCategoryAxis { get; } = new ChartCategoryAxis();
        public int DepthPercent { get; set; }
        public int DisplayBlanksAs { get; set; }
        public int Elevation { get; set; }
        public int GapDepth { get; set; }
        public int Rotation { get; set; }
    }

    public class ChartArea
    {
        public IChartBorder Border { get; set; }
        public bool IsBorderCornersRound { get; set; }
        public ChartFill Fill { get; } = new ChartFill();
    }

    public class ChartFill
    {
        public Color ForeColor { get; set; }
    }

    public class ChartLegend
    {
        public LegendPositionType Position { get; set; }
        public ChartTextArea TextArea { get; } = new ChartTextArea();
    }

    public class ChartFrameFormat
    {
        public IChartInterior Interior { get; set; }
        public IChartBorder Border { get; set; }
    }

    public class ChartTextArea
    {
        public IFont Font { get; set; }
        public ChartFrameFormat FrameFormat { get; } = new ChartFrameFormat();
    }

    public class ChartCategoryAxis
    {
        public bool AxisBetweenCategories { get; set; }
        public int BaseUnit { get; set; }
        public bool BaseUnitIsAuto { get; set; }
        public int CategoryType { get; set; }
        public double CrossesAt { get; set; }
        public int CrossingPoint { get; set; }
        public bool HasAxisTitle { get; set; }
        public bool HasMajorGridLines { get; set; }
        public bool HasMinorGridLines { get; set; }
        public bool IsAutoMajor { get; set; }
        public bool IsAutoMax { get; set; }
        public bool IsAutoMin { get; set; }
        public int MajorTickMark { get; set; }
        public double MajorUnit { get; set; }
        public int MajorUnitScale { get; set; }
        public double MaxValue { get; set; }
        public double MinValue { get; set; }
        public int MinorTickMark { get; set; }
        public double MinorUnit { get; set; }
        public int MinorUnitScale { get; set; }
        public string NumberFormat { get; set; }
        public int AxisType { get; set; }
        public int TickLabelPosition { get; set; }
        public int TickLabelSpacing { get; set; }
        public int TickMarkSpacing { get; set; }
        public string Title { get; set; }
        public ChartTextArea TitleArea { get; } = new ChartTextArea();
    }

    public class ChartSerie
    {
        public ExcelChartType SerieType { get; set; }
        public int ChartGroup { get; set; }
        public int Index { get; set; }
        public string NameOrFormula { get; set; }
        public CellRange CategoryLabels { get; set; }
        public IXLSRange Values { get; set; }
        public ChartDataLabels DataLabels { get; set; }
        public ChartSerieFormat Format { get; } = new ChartSerieFormat();
        public ChartDataFormat DataFormat { get; } = new ChartDataFormat();
        public bool HasErrorBarsX { get; set; }
        public bool HasErrorBarsY { get; set; }
        public List<object> TrendLines { get; } = new List<object>();
    }

    public class ChartDataLabels
    {
        public bool HasValue { get; set; }
        public bool HasBubbleSize { get; set; }
        public bool HasCategoryName { get; set; }
        public bool HasLegendKey { get; set; }
        public bool HasPercentage { get; set; }
        public bool HasSeriesName { get; set; }
        public string NumberFormat { get; set; }
        public ChartTextArea TextArea { get; } = new ChartTextArea();
        public ChartFrameFormat FrameFormat { get; } = new ChartFrameFormat();
    }

    public class ChartSerieFormat
    {
        public int BarType { get; set; }
        public bool IsSmoothed { get; set; }
        public int MarkerSize { get; set; }
        public int MarkerStyle { get; set; }
    }

    public class ChartDataFormat
    {
        public bool Has_dPtPieExplosion { get; set; }
        public int Percent { get; set; }
    }

    public class ChartsCollection : IEnumerable
    {
        readonly List<Chart> list = new List<Chart>();
        public int Count { get { return list.Count; } }
        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }
}

namespace Spire.Xls.Core
{
    public interface IChartBorder
    {
        ChartLinePatternType Pattern { get; }
        int Weight { get; }
        Color Color { get; }
    }

    public interface IChartInterior
    {
        ExcelPatternType Pattern { get; }
        Color BackgroundColor { get; }
    }

    public interface IConditionalFormat
    {
        ConditionalFormatType FormatType { get; }
        ComparisonOperatorType Operator { get; }
        string FirstFormula { get; }
        string SecondFormula { get; }
        Color BackColor { get; }
        Color FontColor { get; }
        ExcelPatternType FillPattern { get; }
        bool IsBold { get; }
        bool IsItalic { get; }
        FontUnderlineType Underline { get; }
        LineStyleType TopBorderStyle { get; }
        LineStyleType BottomBorderStyle { get; }
        LineStyleType LeftBorderStyle { get; }
        LineStyleType RightBorderStyle { get; }
    }
}

namespace Spire.Xls.Core.Spreadsheet.Collections
{
    public class XlsConditionalFormats : IEnumerable
    {
        readonly List<IConditionalFormat> list = new List<IConditionalFormat>();
        public string Address { get; set; }
        public int Count { get { return list.Count; } }
        public IConditionalFormat this[int index] { get { return list[index]; } }
        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    public class ConditionalFormatsCollection : IEnumerable
    {
        readonly List<XlsConditionalFormats> list = new List<XlsConditionalFormats>();
        internal ConditionalFormatsCollection(Worksheet sheet) { }
        public int Count { get { return list.Count; } }
        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }
}
