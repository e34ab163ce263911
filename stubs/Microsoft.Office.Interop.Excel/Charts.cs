// Stand-in for the spreadsheet host's charts (Microsoft.Office.Interop.Excel, no host here): the stand-in's sheets
// hold no charts, so the list is empty; the types carry the members the client reads from a chart.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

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
        private readonly Axes m_axes = new Axes();
        /// <summary>The chart's axes; with a type, the one axis of that type and group.</summary>
        public object Axes(object Type = null, object AxisGroup = null) =>
            Type == null ? (object)m_axes : m_axes.Item(Type, AxisGroup ?? XlAxisGroup.xlPrimary);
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
        private readonly DataLabels m_labels = new DataLabels();
        public object DataLabels(object Index = null) => HasDataLabels ? m_labels : null;
    }

    /// <summary>A chart's axes, found by type and group.</summary>
    public class Axes : IEnumerable
    {
        private readonly List<Axis> m_items = new List<Axis>();
        public int Count => m_items.Count;
        public Axis Item(object Type, object AxisGroup = null)
        {
            int group = Convert.ToInt32(AxisGroup ?? XlAxisGroup.xlPrimary);
            Axis found = m_items.Find(a => (int)a.Type == Convert.ToInt32(Type) && (int)a.AxisGroup == group);
            if (found == null) throw new COMException("The chart has no such axis.");
            return found;
        }
        public IEnumerator GetEnumerator() => m_items.GetEnumerator();
    }

    /// <summary>One axis of a chart, with the scale and label settings the client reads.</summary>
    public class Axis
    {
        public XlAxisType Type { get; set; }
        public XlAxisGroup AxisGroup { get; set; }
        public bool AxisBetweenCategories { get; set; }
        public object BaseUnit { get; set; }
        public bool BaseUnitIsAuto { get; set; }
        public object CategoryType { get; set; }
        public XlAxisCrosses Crosses { get; set; }
        public double CrossesAt { get; set; }
        public bool HasMajorGridlines { get; set; }
        public bool HasMinorGridlines { get; set; }
        public bool MajorUnitIsAuto { get; set; }
        public double MajorUnit { get; set; }
        public object MajorTickMark { get; set; }
        public object MajorUnitScale { get; set; }
        public bool MinorUnitIsAuto { get; set; }
        public double MinorUnit { get; set; }
        public object MinorTickMark { get; set; }
        public object MinorUnitScale { get; set; }
        public double MaximumScale { get; set; }
        public bool MaximumScaleIsAuto { get; set; }
        public double MinimumScale { get; set; }
        public bool MinimumScaleIsAuto { get; set; }
        public object ScaleType { get; set; }
        public object TickLabelPosition { get; set; }
        public object TickLabelSpacing { get; set; }
        public object TickMarkSpacing { get; set; }
        public bool HasDisplayUnitLabel { get; set; }
        public int DisplayUnit { get; set; }
        public double DisplayUnitCustom { get; set; }
        public ChartTitle DisplayUnitLabel { get; } = new ChartTitle();
        public bool HasTitle { get; set; }
        public ChartTitle AxisTitle { get; } = new ChartTitle();
        public TickLabels TickLabels { get; } = new TickLabels();
    }

    /// <summary>A title's text (an axis title or a display-unit label).</summary>
    public class ChartTitle
    {
        public string Caption { get; set; } = "";
    }

    public class TickLabels
    {
        public string NumberFormat { get; set; } = "General";
        public bool NumberFormatLinked { get; set; } = true;
        public string NumberFormatLocal { get; set; } = "General";
        /// <summary>The labels' own font; the stand-in keeps fonts on cells only.</summary>
        public Font Font => null;
    }

    /// <summary>A series' data labels and what they show.</summary>
    public class DataLabels
    {
        public string NumberFormat { get; set; } = "General";
        public bool NumberFormatLinked { get; set; } = true;
        public string NumberFormatLocal { get; set; } = "General";
        public object Orientation { get; set; }
        public object Position { get; set; }
        public bool ShowBubbleSize { get; set; }
        public bool ShowCategoryName { get; set; }
        public bool ShowLegendKey { get; set; }
        public bool ShowPercentage { get; set; }
        public bool ShowSeriesName { get; set; }
        public bool ShowValue { get; set; } = true;
        public object Separator { get; set; } = ",";
    }
}
