// Stand-in for the spreadsheet host's charts (Microsoft.Office.Interop.Excel, no host here): the stand-in's sheets
// hold no charts, so the list is empty; the types carry the members the client reads from a chart.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Excel
{
    public class ChartObjects : IEnumerable
    {
        private readonly List<ChartObject> m_items = new List<ChartObject>();
        public int Count => m_items.Count;
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public ChartObject this[object Index] => m_items[Convert.ToInt32(Index) - 1];
        public ChartObject Item(object Index) => this[Index];
        public IEnumerator GetEnumerator() => m_items.GetEnumerator();
    }

    public class ChartObject
    {
        public string Name { get; set; }
        public Chart Chart { get; } = new Chart();
        public double Left { get; set; }
        public double Top { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }
        public bool RoundedCorners { get; set; }
        public object Border { get; set; }
    }

    /// <summary>A chart; its parts (areas, axes, groups) are the host's own objects, read late-bound by the client.</summary>
    public class Chart
    {
        public XlChartType ChartType { get; set; }
        public bool HasTitle { get; set; }
        public bool HasLegend { get; set; }
        public bool HasDataTable { get; set; }
        public object ChartTitle { get; set; }
        public object ChartArea { get; set; }
        public object PlotArea { get; set; }
        public object Legend { get; set; }
        public object DepthPercent { get; set; }
        public object DisplayBlanksAs { get; set; }
        public object Elevation { get; set; }
        public object GapDepth { get; set; }
        public object Rotation { get; set; }
        public object Pie3DGroup { get; set; }
        public object Axes(object Type = null, object AxisGroup = null) => null;
        public object SeriesCollection(object Index = null) => new ChartGroups();
        public object ChartGroups(object Index = null) => new ChartGroups();
        public object AreaGroups(object Index = null) => new ChartGroups();
        public object BarGroups(object Index = null) => new ChartGroups();
        public object ColumnGroups(object Index = null) => new ChartGroups();
        public object DoughnutGroups(object Index = null) => new ChartGroups();
        public object LineGroups(object Index = null) => new ChartGroups();
        public object PieGroups(object Index = null) => new ChartGroups();
    }

    public class ChartGroups : IEnumerable
    {
        private readonly List<object> m_items = new List<object>();
        public int Count => m_items.Count;
        public object Item(object Index) => m_items[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => m_items.GetEnumerator();
    }

    public class ChartGroup
    {
        public object BubbleScale { get; set; }
        public object DoughnutHoleSize { get; set; }
        public object FirstSliceAngle { get; set; }
        public object GapWidth { get; set; }
        public object Has3DShading { get; set; }
        public object HasDropLines { get; set; }
        public object HasHiLoLines { get; set; }
        public object HasRadarAxisLabels { get; set; }
        public object HasSeriesLines { get; set; }
        public object HasUpDownBars { get; set; }
        public object Overlap { get; set; }
        public object SecondPlotSize { get; set; }
        public object ShowNegativeBubbles { get; set; }
        public object SizeRepresents { get; set; }
        public object SplitType { get; set; }
        public object SplitValue { get; set; }
        public object VaryByCategories { get; set; }
    }

    public class Series
    {
        public string Name { get; set; }
        public object Formula { get; set; }
        public XlChartType ChartType { get; set; }
        public object AxisGroup { get; set; }
        public object BarShape { get; set; }
        public object Border { get; set; }
        public bool HasErrorBars { get; set; }
        public bool HasLeaderLines { get; set; }
        public bool HasDataLabels { get; set; }
        public object MarkerSize { get; set; }
        public object MarkerStyle { get; set; }
        public object Explosion { get; set; }
        public object Values { get; set; }
        public object XValues { get; set; }
        public object DataLabels(object Index = null) => null;
    }
}
