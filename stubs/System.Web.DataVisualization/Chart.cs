// Stand-in for System.Web.DataVisualization (the ASP.NET chart control, neither served nor in Mono):
// the chart model that EsMsChart fills (areas, series with their points, titles, legends, axes) and
// SaveImage, which draws it as a plain picture with System.Drawing: columns or bars, lines or areas,
// or a pie, with the title, the category labels and the legend.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;

namespace System.Web.UI.DataVisualization.Charting
{
    public enum SeriesChartType
    {
        Point, Line, Spline, StepLine, Bar, StackedBar, StackedBar100, Column, StackedColumn, StackedColumn100,
        Area, SplineArea, StackedArea, StackedArea100, Pie, Doughnut, Stock, Candlestick, Range, SplineRange,
        Radar, Polar, Bubble
    }

    public enum MarkerStyle { None, Square, Circle, Diamond, Triangle, Cross, Star4, Star5, Star6 }

    public enum ChartDashStyle { NotSet, Dash, DashDot, DashDotDot, Dot, Solid }

    public enum BorderSkinStyle { None, Emboss }

    public enum ChartImageFormat { Png }

    public enum AxisType { Primary, Secondary }

    public enum TickMarkStyle { None, OutsideArea, InsideArea, AcrossAxis }

    public enum DateTimeIntervalType { Auto, Days, Months, Years }

    public enum Docking { Top, Right, Bottom, Left }

    [Flags]
    public enum LabelAutoFitStyles { None = 0, LabelsAngleStep90 = 1 }

    public class ElementPosition
    {
        public ElementPosition(float x, float y, float width, float height)
        {
            X = x;
            Y = y;
            Width = width;
            Height = height;
        }

        internal float X { get; }
        internal float Y { get; }
        internal float Width { get; }
        internal float Height { get; }
    }

    public class BorderSkin
    {
        public BorderSkinStyle SkinStyle { get; set; }
    }

    public class ChartArea3DStyle
    {
        public bool Enable3D { get; set; }
        public bool IsClustered { get; set; }
    }

    public class Grid
    {
        public ChartDashStyle LineDashStyle { get; set; }
        public Color LineColor { get; set; } = Color.Gray;
        public double Interval { get; set; }
        public DateTimeIntervalType IntervalType { get; set; }
    }

    public class TickMark
    {
        public TickMarkStyle TickMarkStyle { get; set; } = TickMarkStyle.OutsideArea;
        public bool Enabled { get; set; } = true;
        public double Interval { get; set; }
        public DateTimeIntervalType IntervalType { get; set; }
    }

    public class LabelStyle
    {
        public double Interval { get; set; }
        public DateTimeIntervalType IntervalType { get; set; }
        public string Format { get; set; } = "";
        public Font Font { get; set; }
        public Color ForeColor { get; set; } = Color.Black;
        public bool IsEndLabelVisible { get; set; } = true;
    }

    public class Axis
    {
        public string Title { get; set; } = "";
        public Font TitleFont { get; set; }
        public Color TitleForeColor { get; set; } = Color.Black;
        public Grid MajorGrid { get; } = new Grid { LineDashStyle = ChartDashStyle.Solid };
        public Grid MinorGrid { get; } = new Grid();
        public TickMark MajorTickMark { get; } = new TickMark();
        public TickMark MinorTickMark { get; } = new TickMark { Enabled = false };
        public LabelStyle LabelStyle { get; } = new LabelStyle();
        public double Maximum { get; set; } = double.NaN;
        public double Minimum { get; set; } = double.NaN;
        public bool IsLabelAutoFit { get; set; } = true;
        public LabelAutoFitStyles LabelAutoFitStyle { get; set; }
    }

    public class ChartArea
    {
        public ChartArea(string name)
        {
            Name = name;
        }

        internal string Name { get; }
        public Color BackColor { get; set; } = Color.Empty;
        public ElementPosition Position { get; set; }
        public ElementPosition InnerPlotPosition { get; set; }
        public ChartArea3DStyle Area3DStyle { get; } = new ChartArea3DStyle();
        public Axis AxisX { get; } = new Axis();
        public Axis AxisY { get; } = new Axis();
        public Axis AxisX2 { get; } = new Axis();
        public Axis AxisY2 { get; } = new Axis();
    }

    // The named custom attributes (such as "PieStartAngle") that series and points keep as text.
    public abstract class DataPointCustomProperties
    {
        private readonly Dictionary<string, string> attributes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public string this[string name]
        {
            get { return attributes.TryGetValue(name, out string value) ? value : null; }
            set { attributes[name] = value; }
        }

        public Font Font { get; set; }
        public Color LabelForeColor { get; set; } = Color.Black;
        public Color BorderColor { get; set; } = Color.Empty;
        public int BorderWidth { get; set; } = 1;
        public ChartDashStyle BorderDashStyle { get; set; } = ChartDashStyle.Solid;
        public MarkerStyle MarkerStyle { get; set; }
        public int MarkerSize { get; set; } = 5;
        public bool IsValueShownAsLabel { get; set; }
        public string Label { get; set; } = "";
        public string LegendText { get; set; } = "";
        public string AxisLabel { get; set; } = "";
    }

    public class DataPoint : DataPointCustomProperties
    {
        internal double XValue { get; set; }
        internal double YValue { get; set; }
        internal bool IsEmpty { get; set; }
    }

    public class DataPointCollection : List<DataPoint>
    {
        public void DataBindXY(IEnumerable xValues, params IEnumerable[] yValues)
        {
            Clear();
            List<object> xs = new List<object>();
            foreach (object x in xValues)
            {
                xs.Add(x);
            }
            int i = 0;
            foreach (object y in yValues[0])
            {
                DataPoint point = NewPoint(y, i);
                object x = i < xs.Count ? xs[i] : null;
                if (x != null && double.TryParse(Convert.ToString(x, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, out double xValue))
                {
                    point.XValue = xValue;
                }
                point.AxisLabel = x is DateTime date ? date.ToShortDateString() : Convert.ToString(x, CultureInfo.InvariantCulture) ?? "";
                Add(point);
                i++;
            }
        }

        public void DataBindY(params IEnumerable[] yValues)
        {
            Clear();
            int i = 0;
            foreach (object y in yValues[0])
            {
                Add(NewPoint(y, i));
                i++;
            }
        }

        // A missing value (null or DBNull) gives an empty point; text that is no number counts as 0.
        private static DataPoint NewPoint(object y, int index)
        {
            DataPoint point = new DataPoint { XValue = index + 1 };
            if (y == null || y is DBNull)
            {
                point.IsEmpty = true;
                return point;
            }
            double.TryParse(Convert.ToString(y, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, out double value);
            point.YValue = value;
            return point;
        }
    }

    public class Series : DataPointCustomProperties
    {
        public Series(string name)
        {
            Name = name;
        }

        internal string Name { get; }
        public SeriesChartType ChartType { get; set; } = SeriesChartType.Column;
        public bool IsXValueIndexed { get; set; }
        public string ChartArea { get; set; } = "";
        public AxisType YAxisType { get; set; }
        public DataPointCollection Points { get; } = new DataPointCollection();
    }

    public class Title
    {
        public Title(string text)
        {
            Text = text;
        }

        internal string Text { get; }
        public Font Font { get; set; }
        public Color ForeColor { get; set; } = Color.Black;
    }

    public class Legend
    {
        public Legend(string name)
        {
        }

        public Docking Docking { get; set; } = Docking.Right;
        public StringAlignment Alignment { get; set; }
        public Font Font { get; set; }
        public Color ForeColor { get; set; } = Color.Black;
        public Color BackColor { get; set; } = Color.Empty;
        public int BorderWidth { get; set; } = 1;
        public ChartDashStyle BorderDashStyle { get; set; }
        public Color BorderColor { get; set; } = Color.Empty;
    }

    public class ChartAreaCollection : List<ChartArea>
    {
        public ChartArea Add(string name)
        {
            ChartArea area = new ChartArea(name);
            Add(area);
            return area;
        }
    }

    public class SeriesCollection : List<Series>
    {
        public Series Add(string name)
        {
            Series series = new Series(name);
            Add(series);
            return series;
        }
    }

    public class TitleCollection : List<Title>
    {
        public Title Add(string text)
        {
            Title title = new Title(text);
            Add(title);
            return title;
        }
    }

    public class LegendCollection : List<Legend>
    {
        public Legend Add(string name)
        {
            Legend legend = new Legend(name);
            Add(legend);
            return legend;
        }
    }

    public partial class Chart : IDisposable
    {
        // The stand-in keeps no drawing resources between calls: SaveImage releases its own.
        public void Dispose() { }

        public ChartAreaCollection ChartAreas { get; } = new ChartAreaCollection();
        public SeriesCollection Series { get; } = new SeriesCollection();
        public TitleCollection Titles { get; } = new TitleCollection();
        public LegendCollection Legends { get; } = new LegendCollection();
        public BorderSkin BorderSkin { get; } = new BorderSkin();
        public ChartDashStyle BorderlineDashStyle { get; set; }
        public Color BorderlineColor { get; set; } = Color.Black;
        public int BorderlineWidth { get; set; } = 1;
        public Color BackColor { get; set; } = Color.White;
        public int Width { get; set; } = 300;
        public int Height { get; set; } = 300;
    }
}
