// Stand-in for System.Web.DataVisualization (the ASP.NET chart control): SaveImage draws the chart
// plainly with System.Drawing. Pie and doughnut series draw as a pie (the first such series);
// the other types share one plot: column and bar types as columns, line, point, radar and the
// like as lines with markers, area types filled; stacked types add up. Titles go on top, the
// category labels under the plot, the legend where it is docked. 3D, skins and label positions
// are kept but not drawn.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Web.UI.DataVisualization.Charting
{
    public partial class Chart
    {
        private static readonly Color[] Palette =
        {
            Color.FromArgb(65, 140, 240), Color.FromArgb(252, 180, 65), Color.FromArgb(224, 64, 10), Color.FromArgb(5, 100, 146),
            Color.FromArgb(191, 191, 191), Color.FromArgb(26, 59, 105), Color.FromArgb(255, 227, 130), Color.FromArgb(18, 156, 221)
        };

        public void SaveImage(string imageFileName, ChartImageFormat format)
        {
            using (Bitmap bitmap = new Bitmap(Math.Max(Width, 1), Math.Max(Height, 1)))
            {
                using (Graphics g = Graphics.FromImage(bitmap))
                {
                    g.SmoothingMode = SmoothingMode.AntiAlias;
                    g.Clear(BackColor.IsEmpty || BackColor.A == 0 ? Color.White : BackColor);
                    Draw(g, new Rectangle(0, 0, bitmap.Width, bitmap.Height));
                }
                bitmap.Save(imageFileName, ImageFormat.Png);
            }
        }

        private void Draw(Graphics g, Rectangle bounds)
        {
            if (BorderlineDashStyle != ChartDashStyle.NotSet || BorderSkin.SkinStyle != BorderSkinStyle.None)
            {
                using (Pen pen = NewPen(BorderlineColor, BorderlineWidth, BorderlineDashStyle))
                {
                    g.DrawRectangle(pen, 0, 0, bounds.Width - 1, bounds.Height - 1);
                }
            }
            Rectangle rest = Rectangle.Inflate(bounds, -6, -6);
            foreach (Title title in Titles)
            {
                Font font = title.Font ?? new Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold);
                int height = (int)Math.Ceiling(g.MeasureString(title.Text, font).Height);
                using (Brush brush = new SolidBrush(title.ForeColor))
                {
                    g.DrawString(title.Text, font, brush, new RectangleF(rest.X, rest.Y, rest.Width, height), new StringFormat { Alignment = StringAlignment.Center });
                }
                rest = new Rectangle(rest.X, rest.Y + height + 4, rest.Width, Math.Max(rest.Height - height - 4, 1));
            }
            List<Series> pies = Series.Where(s => s.ChartType == SeriesChartType.Pie || s.ChartType == SeriesChartType.Doughnut).ToList();
            List<Tuple<string, Color>> entries = pies.Count > 0
                ? pies[0].Points.Select((p, i) => Tuple.Create(p.LegendText != "" ? p.LegendText : p.AxisLabel, Palette[i % Palette.Length])).ToList()
                : Series.Select((s, i) => Tuple.Create(s.Name, Palette[i % Palette.Length])).ToList();
            if (Legends.Count > 0 && entries.Count > 0)
            {
                rest = DrawLegend(g, Legends[0], entries, rest);
            }
            if (pies.Count > 0)
            {
                DrawPie(g, pies[0], rest);
            }
            else if (Series.Count > 0)
            {
                DrawPlot(g, rest);
            }
        }

        private Rectangle DrawLegend(Graphics g, Legend legend, List<Tuple<string, Color>> entries, Rectangle rest)
        {
            Font font = legend.Font ?? new Font(FontFamily.GenericSansSerif, 8);
            int lineHeight = (int)Math.Ceiling(g.MeasureString("Ag", font).Height);
            int width = (int)Math.Ceiling(entries.Max(e => g.MeasureString(e.Item1, font).Width)) + lineHeight + 10;
            bool vertical = legend.Docking == Docking.Left || legend.Docking == Docking.Right;
            int boxWidth = vertical ? Math.Min(width, rest.Width / 2) : rest.Width;
            int boxHeight = vertical ? Math.Min(entries.Count * lineHeight + 6, rest.Height) : lineHeight + 6;
            Rectangle box;
            switch (legend.Docking)
            {
                case Docking.Left:
                    box = new Rectangle(rest.X, rest.Y + (rest.Height - boxHeight) / 2, boxWidth, boxHeight);
                    rest = new Rectangle(rest.X + boxWidth + 4, rest.Y, Math.Max(rest.Width - boxWidth - 4, 1), rest.Height);
                    break;
                case Docking.Top:
                    box = new Rectangle(rest.X, rest.Y, boxWidth, boxHeight);
                    rest = new Rectangle(rest.X, rest.Y + boxHeight + 4, rest.Width, Math.Max(rest.Height - boxHeight - 4, 1));
                    break;
                case Docking.Bottom:
                    box = new Rectangle(rest.X, rest.Bottom - boxHeight, boxWidth, boxHeight);
                    rest = new Rectangle(rest.X, rest.Y, rest.Width, Math.Max(rest.Height - boxHeight - 4, 1));
                    break;
                default:
                    box = new Rectangle(rest.Right - boxWidth, rest.Y + (rest.Height - boxHeight) / 2, boxWidth, boxHeight);
                    rest = new Rectangle(rest.X, rest.Y, Math.Max(rest.Width - boxWidth - 4, 1), rest.Height);
                    break;
            }
            if (!legend.BackColor.IsEmpty)
            {
                using (Brush back = new SolidBrush(legend.BackColor))
                {
                    g.FillRectangle(back, box);
                }
            }
            if (legend.BorderDashStyle != ChartDashStyle.NotSet)
            {
                using (Pen pen = NewPen(legend.BorderColor.IsEmpty ? Color.Black : legend.BorderColor, legend.BorderWidth, legend.BorderDashStyle))
                {
                    g.DrawRectangle(pen, box);
                }
            }
            int x = box.X + 3, y = box.Y + 3;
            using (Brush text = new SolidBrush(legend.ForeColor))
            {
                foreach (Tuple<string, Color> entry in entries)
                {
                    using (Brush swatch = new SolidBrush(entry.Item2))
                    {
                        g.FillRectangle(swatch, x, y + 2, lineHeight - 4, lineHeight - 4);
                    }
                    g.DrawString(entry.Item1, font, text, x + lineHeight, y);
                    if (vertical)
                    {
                        y += lineHeight;
                    }
                    else
                    {
                        x += (int)g.MeasureString(entry.Item1, font).Width + lineHeight + 10;
                    }
                }
            }
            return rest;
        }

        private void DrawPie(Graphics g, Series series, Rectangle rest)
        {
            List<DataPoint> points = series.Points.Where(p => !p.IsEmpty && p.YValue > 0).ToList();
            double total = points.Sum(p => p.YValue);
            int size = Math.Max(Math.Min(rest.Width, rest.Height) - 10, 1);
            Rectangle pie = new Rectangle(rest.X + (rest.Width - size) / 2, rest.Y + (rest.Height - size) / 2, size, size);
            float.TryParse(series["PieStartAngle"], NumberStyles.Float, CultureInfo.InvariantCulture, out float angle);
            for (int i = 0; i < points.Count && total > 0; i++)
            {
                float sweep = (float)(points[i].YValue / total * 360);
                using (Brush brush = new SolidBrush(Palette[series.Points.IndexOf(points[i]) % Palette.Length]))
                {
                    g.FillPie(brush, pie, angle, sweep);
                }
                if (series.IsValueShownAsLabel && series["PieLabelStyle"] != "Disabled")
                {
                    double middle = (angle + sweep / 2) * Math.PI / 180;
                    PointF at = new PointF(pie.X + size / 2f + (float)Math.Cos(middle) * size / 3f, pie.Y + size / 2f + (float)Math.Sin(middle) * size / 3f);
                    DrawLabel(g, series, points[i], LabelText(series, points[i], total), at);
                }
                angle += sweep;
            }
            if (series.ChartType == SeriesChartType.Doughnut)
            {
                float.TryParse(series["DoughnutRadius"], NumberStyles.Float, CultureInfo.InvariantCulture, out float radius);
                int hole = (int)(size * (radius > 0 ? 1 - radius / 100 : 0.5f));
                using (Brush back = new SolidBrush(BackColor.IsEmpty || BackColor.A == 0 ? Color.White : BackColor))
                {
                    g.FillEllipse(back, pie.X + (size - hole) / 2, pie.Y + (size - hole) / 2, hole, hole);
                }
            }
        }

        private void DrawPlot(Graphics g, Rectangle rest)
        {
            Axis axisY = ChartAreas.Count > 0 ? ChartAreas[0].AxisY : new Axis();
            Axis axisX = ChartAreas.Count > 0 ? ChartAreas[0].AxisX : new Axis();
            int count = Series.Max(s => s.Points.Count);
            double[] positive = new double[count], negative = new double[count];
            double max = 0, min = 0;
            foreach (Series series in Series)
            {
                for (int i = 0; i < series.Points.Count; i++)
                {
                    double value = series.Points[i].IsEmpty ? 0 : series.Points[i].YValue;
                    if (IsStacked(series.ChartType))
                    {
                        value = value >= 0 ? positive[i] += value : negative[i] += value;
                    }
                    max = Math.Max(max, value);
                    min = Math.Min(min, value);
                }
            }
            if (!double.IsNaN(axisY.Maximum)) max = axisY.Maximum;
            if (!double.IsNaN(axisY.Minimum)) min = axisY.Minimum;
            if (max <= min) max = min + 1;
            Font labelFont = axisX.LabelStyle.Font ?? new Font(FontFamily.GenericSansSerif, 8);
            int labelHeight = (int)Math.Ceiling(g.MeasureString("Ag", labelFont).Height);
            Rectangle plot = new Rectangle(rest.X + 50, rest.Y + 4, Math.Max(rest.Width - 56, 1), Math.Max(rest.Height - labelHeight - 10, 1));
            if (!ChartAreas.FirstOrDefault()?.BackColor.IsEmpty ?? false)
            {
                using (Brush back = new SolidBrush(ChartAreas[0].BackColor))
                {
                    g.FillRectangle(back, plot);
                }
            }
            Func<double, float> toY = v => (float)(plot.Bottom - (Math.Min(Math.Max(v, min), max) - min) / (max - min) * plot.Height);
            using (Pen grid = NewPen(axisY.MajorGrid.LineColor, 1, axisY.MajorGrid.LineDashStyle))
            using (Brush text = new SolidBrush(axisY.LabelStyle.ForeColor))
            {
                for (int step = 0; step <= 5; step++)
                {
                    double value = min + (max - min) * step / 5;
                    float y = toY(value);
                    if (axisY.MajorGrid.LineDashStyle != ChartDashStyle.NotSet)
                    {
                        g.DrawLine(grid, plot.Left, y, plot.Right, y);
                    }
                    string label = value.ToString(axisY.LabelStyle.Format == "" ? "G4" : axisY.LabelStyle.Format, CultureInfo.CurrentCulture);
                    g.DrawString(label, labelFont, text, new RectangleF(rest.X, y - labelHeight / 2f, 46, labelHeight), new StringFormat { Alignment = StringAlignment.Far });
                }
            }
            g.DrawLine(Pens.Black, plot.Left, plot.Top, plot.Left, plot.Bottom);
            g.DrawLine(Pens.Black, plot.Left, toY(0), plot.Right, toY(0));
            float slot = (float)plot.Width / Math.Max(count, 1);
            using (Brush text = new SolidBrush(axisX.LabelStyle.ForeColor))
            {
                Series first = Series.First(s => s.Points.Count == count);
                for (int i = 0; i < count; i++)
                {
                    string label = first.Points[i].AxisLabel != "" ? first.Points[i].AxisLabel : (i + 1).ToString(CultureInfo.InvariantCulture);
                    g.DrawString(label, labelFont, text, new RectangleF(plot.Left + slot * i, plot.Bottom + 3, slot, labelHeight), new StringFormat { Alignment = StringAlignment.Center });
                }
            }
            List<Series> columns = Series.Where(s => IsColumn(s.ChartType) && !IsStacked(s.ChartType)).ToList();
            positive = new double[count];
            negative = new double[count];
            for (int index = 0; index < Series.Count; index++)
            {
                Series series = Series[index];
                Color color = Palette[index % Palette.Length];
                List<PointF> line = new List<PointF>();
                for (int i = 0; i < series.Points.Count; i++)
                {
                    DataPoint point = series.Points[i];
                    if (point.IsEmpty)
                    {
                        continue;
                    }
                    double from = 0, to = point.YValue;
                    if (IsStacked(series.ChartType))
                    {
                        from = to >= 0 ? positive[i] : negative[i];
                        to = to >= 0 ? positive[i] += to : negative[i] += to;
                    }
                    float center = plot.Left + slot * (i + 0.5f);
                    if (IsColumn(series.ChartType))
                    {
                        float width = slot * 0.7f / (IsStacked(series.ChartType) ? 1 : Math.Max(columns.Count, 1));
                        float left = IsStacked(series.ChartType) ? center - width / 2 : center - slot * 0.35f + width * columns.IndexOf(series);
                        RectangleF bar = RectangleF.FromLTRB(left, Math.Min(toY(from), toY(to)), left + width, Math.Max(toY(from), toY(to)));
                        using (Brush brush = new SolidBrush(color))
                        {
                            g.FillRectangle(brush, bar);
                        }
                        line.Add(new PointF(center, bar.Top));
                    }
                    else
                    {
                        line.Add(new PointF(center, toY(to)));
                    }
                }
                if (!IsColumn(series.ChartType) && line.Count > 0)
                {
                    DrawSeriesLine(g, series, line, color, toY(0));
                }
                if (series.IsValueShownAsLabel)
                {
                    int shown = 0;
                    foreach (DataPoint point in series.Points.Where(p => !p.IsEmpty))
                    {
                        DrawLabel(g, series, point, LabelText(series, point, 0), new PointF(line[shown].X, line[shown].Y - labelHeight));
                        shown++;
                    }
                }
            }
        }

        private static void DrawSeriesLine(Graphics g, Series series, List<PointF> line, Color color, float baseline)
        {
            bool area = series.ChartType == SeriesChartType.Area || series.ChartType == SeriesChartType.SplineArea
                || series.ChartType == SeriesChartType.StackedArea || series.ChartType == SeriesChartType.StackedArea100;
            if (area && line.Count > 1)
            {
                List<PointF> polygon = new List<PointF>(line) { new PointF(line[line.Count - 1].X, baseline), new PointF(line[0].X, baseline) };
                using (Brush brush = new SolidBrush(Color.FromArgb(200, color)))
                {
                    g.FillPolygon(brush, polygon.ToArray());
                }
            }
            else if (series.ChartType != SeriesChartType.Point && series.ChartType != SeriesChartType.Bubble && line.Count > 1)
            {
                using (Pen pen = NewPen(color, Math.Max(series.BorderWidth, 2), ChartDashStyle.Solid))
                {
                    g.DrawLines(pen, line.ToArray());
                }
            }
            if (series.MarkerStyle != MarkerStyle.None || series.ChartType == SeriesChartType.Point || series.ChartType == SeriesChartType.Bubble)
            {
                int size = Math.Max(series.MarkerSize, 3);
                using (Brush brush = new SolidBrush(color))
                {
                    foreach (PointF point in line)
                    {
                        g.FillEllipse(brush, point.X - size / 2f, point.Y - size / 2f, size, size);
                    }
                }
            }
        }

        // The label keywords: #SER the series, #VALX the category, #VAL and #PERCENT with an optional {format}.
        private static string LabelText(Series series, DataPoint point, double total)
        {
            string template = series.Label != "" ? series.Label : "#VAL";
            return Regex.Replace(template, @"#(SER|VALX|VAL|PERCENT)(\{([^}]*)\})?", match =>
            {
                string format = match.Groups[3].Value;
                switch (match.Groups[1].Value)
                {
                    case "SER":
                        return series.Name;
                    case "VALX":
                        return point.AxisLabel;
                    case "PERCENT":
                        double sum = total > 0 ? total : series.Points.Where(p => !p.IsEmpty).Sum(p => p.YValue);
                        return (sum == 0 ? 0 : point.YValue / sum).ToString(format == "" ? "P0" : format, CultureInfo.CurrentCulture);
                    default:
                        return point.YValue.ToString(format == "" ? "G" : format, CultureInfo.CurrentCulture);
                }
            });
        }

        private static void DrawLabel(Graphics g, Series series, DataPoint point, string text, PointF at)
        {
            Font font = point.Font ?? series.Font ?? new Font(FontFamily.GenericSansSerif, 8);
            Color color = point.LabelForeColor;
            if (color.A == 0)
            {
                return;
            }
            SizeF size = g.MeasureString(text, font);
            using (Brush brush = new SolidBrush(color))
            {
                g.DrawString(text, font, brush, at.X - size.Width / 2, at.Y);
            }
        }

        private static bool IsColumn(SeriesChartType type)
        {
            switch (type)
            {
                case SeriesChartType.Column:
                case SeriesChartType.StackedColumn:
                case SeriesChartType.StackedColumn100:
                case SeriesChartType.Bar:
                case SeriesChartType.StackedBar:
                case SeriesChartType.StackedBar100:
                    return true;
                default:
                    return false;
            }
        }

        private static bool IsStacked(SeriesChartType type)
        {
            return type.ToString().StartsWith("Stacked", StringComparison.Ordinal);
        }

        private static Pen NewPen(Color color, int width, ChartDashStyle style)
        {
            Pen pen = new Pen(color.IsEmpty ? Color.Black : color, Math.Max(width, 1));
            switch (style)
            {
                case ChartDashStyle.Dash:
                    pen.DashStyle = DashStyle.Dash;
                    break;
                case ChartDashStyle.DashDot:
                    pen.DashStyle = DashStyle.DashDot;
                    break;
                case ChartDashStyle.DashDotDot:
                    pen.DashStyle = DashStyle.DashDotDot;
                    break;
                case ChartDashStyle.Dot:
                    pen.DashStyle = DashStyle.Dot;
                    break;
            }
            return pen;
        }
    }
}
