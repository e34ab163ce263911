// Stand-in for the spreadsheet host's cell formats (Microsoft.Office.Interop.Excel, no host here): font, fill,
// borders, validation and conditional formats, read from and written to the range's in-memory cells.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Interop.Excel
{
    public class Font
    {
        private readonly Range m_range;
        private readonly string m_key;
        internal Font(Range range, string key) { m_range = range; m_key = key; }
        private object Get(string name, object dflt) => m_range.GetFormat(m_key + name, dflt);
        private void Set(string name, object v) => m_range.SetFormat(m_key + name, v);
        public object Parent => m_range;
        public object Name { get => Get("Name", m_range.Application.StandardFont); set => Set("Name", value); }
        public object Size { get => Get("Size", m_range.Application.StandardFontSize); set => Set("Size", Convert.ToDouble(value)); }
        public object Bold { get => Get("Bold", false); set => Set("Bold", Convert.ToBoolean(value)); }
        public object Italic { get => Get("Italic", false); set => Set("Italic", Convert.ToBoolean(value)); }
        public object Underline { get => Get("Underline", (int)Constants.xlNone); set => Set("Underline", Convert.ToInt32(value)); }
        public object Strikethrough { get => Get("Strikethrough", false); set => Set("Strikethrough", Convert.ToBoolean(value)); }
        public object Color { get => Get("Color", 0.0); set => Set("Color", Convert.ToDouble(value)); }
        public object ColorIndex { get => Get("ColorIndex", (int)Constants.xlAutomatic); set => Set("ColorIndex", Convert.ToInt32(value)); }
        public object FontStyle { get => (Equals(Bold, true) ? "Bold " : "") + (Equals(Italic, true) ? "Italic" : Equals(Bold, true) ? "" : "Regular"); set { } }
        public object IsSystemFont => false;
    }

    public class Interior
    {
        private readonly Range m_range;
        private readonly string m_key;
        internal Interior(Range range, string key) { m_range = range; m_key = key; }
        private object Get(string name, object dflt) => m_range.GetFormat(m_key + name, dflt);
        private void Set(string name, object v) => m_range.SetFormat(m_key + name, v);
        public object Parent => m_range;
        public object Color { get => Get("Color", 16777215.0); set { Set("Color", Convert.ToDouble(value)); Set("Pattern", (int)XlPattern.xlPatternSolid); } }
        public object ColorIndex { get => Get("ColorIndex", (int)Constants.xlNone); set => Set("ColorIndex", Convert.ToInt32(value)); }
        public object Pattern { get => Get("Pattern", (int)XlPattern.xlPatternNone); set => Set("Pattern", Convert.ToInt32(value)); }
        public object PatternColor { get => Get("PatternColor", 0.0); set => Set("PatternColor", Convert.ToDouble(value)); }
        public object PatternColorIndex { get => Get("PatternColorIndex", (int)Constants.xlAutomatic); set => Set("PatternColorIndex", Convert.ToInt32(value)); }
        /// <summary>The host's gradient fills; the stand-in keeps plain fills only.</summary>
        public object Gradient => null;
    }

    public class LinearGradient
    {
        public double Degree { get; set; }
        public ColorStops ColorStops { get; } = new ColorStops();
    }

    public class RectangularGradient
    {
        public double RectangleLeft { get; set; }
        public double RectangleTop { get; set; }
        public double RectangleRight { get; set; }
        public double RectangleBottom { get; set; }
        public ColorStops ColorStops { get; } = new ColorStops();
    }

    public class ColorStop
    {
        public object Color { get; set; }
        public double Position { get; set; }
    }

    public class ColorStops : IEnumerable
    {
        private readonly List<ColorStop> m_items = new List<ColorStop>();
        public int Count => m_items.Count;
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public ColorStop this[object Index] => m_items[Convert.ToInt32(Index) - 1];
        public ColorStop Item(object Index) => this[Index];
        public IEnumerator GetEnumerator() => m_items.GetEnumerator();
    }

    public class Borders : IEnumerable
    {
        private readonly Range m_range;
        private readonly string m_key;
        internal Borders(Range range, string key = "") { m_range = range; m_key = key; }
        public object Parent => m_range;
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public Border this[XlBordersIndex Index] => new Border(m_range, (int)Index, m_key);
        public Border Item(XlBordersIndex Index) => this[Index];
        public int Count => 6;
        /// <summary>Setting these on Borders sets every edge of the range.</summary>
        public object LineStyle { get => this[XlBordersIndex.xlEdgeTop].LineStyle; set { foreach (Border b in this) b.LineStyle = value; } }
        public object Weight { get => this[XlBordersIndex.xlEdgeTop].Weight; set { foreach (Border b in this) b.Weight = value; } }
        public object Color { get => this[XlBordersIndex.xlEdgeTop].Color; set { foreach (Border b in this) b.Color = value; } }
        public object ColorIndex { get => this[XlBordersIndex.xlEdgeTop].ColorIndex; set { foreach (Border b in this) b.ColorIndex = value; } }
        public IEnumerator GetEnumerator() => new[] { 7, 8, 9, 10, 5, 6 }.Select(i => new Border(m_range, i, m_key)).GetEnumerator();
    }

    /// <summary>One edge: the top edge of a cell is stored as the bottom of the one above, as the host shows it.</summary>
    public class Border
    {
        private readonly Range m_range;
        private readonly int m_index;
        private readonly string m_key;
        internal Border(Range range, int index, string key)
        {
            m_key = key;
            // Constants.xlLeft/xlTop/xlRight/xlBottom name the same edges as the Xl*Edge* indexes.
            m_index = index == (int)Constants.xlLeft ? 7 : index == (int)Constants.xlTop ? 8 : index == (int)Constants.xlBottom ? 9 : index == (int)Constants.xlRight ? 10 : index;
            m_range = m_index == 7 ? range.Columns[1] as Range : m_index == 8 ? range.Rows[1] as Range
                : m_index == 9 ? range.Rows[range.Rows.Count] as Range : m_index == 10 ? range.Columns[range.Columns.Count] as Range : range;
        }
        private string Key(string name) => m_key + "Border" + m_index + "." + name;
        public object Parent => m_range;
        public object LineStyle { get => m_range.GetFormat(Key("LineStyle"), (int)XlLineStyle.xlLineStyleNone); set => m_range.SetFormat(Key("LineStyle"), Convert.ToInt32(value)); }
        public object Weight { get => m_range.GetFormat(Key("Weight"), (int)XlBorderWeight.xlThin); set => m_range.SetFormat(Key("Weight"), Convert.ToInt32(value)); }
        public object Color { get => m_range.GetFormat(Key("Color"), 0.0); set => m_range.SetFormat(Key("Color"), Convert.ToDouble(value)); }
        public object ColorIndex { get => m_range.GetFormat(Key("ColorIndex"), (int)Constants.xlAutomatic); set => m_range.SetFormat(Key("ColorIndex"), Convert.ToInt32(value)); }
    }

    public class Characters
    {
        private readonly Range m_range;
        private readonly int m_start, m_length;
        internal Characters(Range range, object start, object length)
        {
            m_range = range;
            m_start = start == null ? 1 : Convert.ToInt32(start);
            m_length = length == null ? -1 : Convert.ToInt32(length);
        }
        private string All => Convert.ToString(m_range.Text);
        public string Text => m_length < 0 ? All.Substring(Math.Min(All.Length, m_start - 1)) : All.Substring(Math.Min(All.Length, m_start - 1), Math.Min(m_length, Math.Max(0, All.Length - m_start + 1)));
        public int Count => Text.Length;
        public Font Font => m_range.Font;
    }

    /// <summary>A cell's data validation; Type is xlValidateInputOnly (0) until Add.</summary>
    public class Validation
    {
        private readonly Range m_range;
        internal Validation(Range range) { m_range = range; }
        private object Get(string name, object dflt) => m_range.GetFormat("Validation." + name, dflt);
        private void Set(string name, object v) => m_range.SetFormat("Validation." + name, v);
        public object Parent => m_range;
        public object Type => Get("Type", 0);
        public object AlertStyle => Get("AlertStyle", 1);
        public object Operator => Get("Operator", 1);
        public object Formula1 => Get("Formula1", "");
        public object Formula2 => Get("Formula2", "");
        public object IgnoreBlank { get => Get("IgnoreBlank", true); set => Set("IgnoreBlank", value); }
        public object InCellDropdown { get => Get("InCellDropdown", true); set => Set("InCellDropdown", value); }
        public object ShowInput { get => Get("ShowInput", true); set => Set("ShowInput", value); }
        public object ShowError { get => Get("ShowError", true); set => Set("ShowError", value); }
        public object InputTitle { get => Get("InputTitle", ""); set => Set("InputTitle", value); }
        public object InputMessage { get => Get("InputMessage", ""); set => Set("InputMessage", value); }
        public object ErrorTitle { get => Get("ErrorTitle", ""); set => Set("ErrorTitle", value); }
        public object ErrorMessage { get => Get("ErrorMessage", ""); set => Set("ErrorMessage", value); }
        public object IMEMode { get => Get("IMEMode", 0); set => Set("IMEMode", value); }

        public void Add(object Type, object AlertStyle = null, object Operator = null, object Formula1 = null, object Formula2 = null)
        {
            Set("Type", Convert.ToInt32(Type));
            Set("AlertStyle", AlertStyle == null ? 1 : Convert.ToInt32(AlertStyle));
            Set("Operator", Operator == null ? 1 : Convert.ToInt32(Operator));
            Set("Formula1", Formula1 ?? "");
            Set("Formula2", Formula2 ?? "");
        }

        public void Delete()
        {
            foreach (Range c in m_range.CellList)
                m_range.Sheet.GetCell(c.R1, c.C1, false)?.Format.Keys.Where(k => k.StartsWith("Validation.")).ToList().ForEach(k => m_range.Sheet.GetCell(c.R1, c.C1, false).Format.Remove(k));
        }

        public void Modify(object Type = null, object AlertStyle = null, object Operator = null, object Formula1 = null, object Formula2 = null)
            => Add(Type ?? this.Type, AlertStyle ?? this.AlertStyle, Operator ?? this.Operator, Formula1 ?? this.Formula1, Formula2 ?? this.Formula2);
    }

    /// <summary>The conditional formats of the range's first cell.</summary>
    public class FormatConditions : IEnumerable
    {
        private readonly Range m_range;
        internal FormatConditions(Range range) { m_range = range; }
        private List<FormatCondition> List
        {
            get
            {
                var cell = m_range.Sheet.GetCell(m_range.R1, m_range.C1, true);
                if (!cell.Format.TryGetValue("FormatConditions", out var l)) cell.Format["FormatConditions"] = l = new List<FormatCondition>();
                return (List<FormatCondition>)l;
            }
        }
        public int Count => List.Count;
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public object this[object Index] => List[Convert.ToInt32(Index) - 1];
        public object Item(object Index) => this[Index];
        public IEnumerator GetEnumerator() => List.GetEnumerator();

        public object Add(object Type, object Operator = null, object Formula1 = null, object Formula2 = null)
        {
            var fc = new FormatCondition(m_range) { Type = Convert.ToInt32(Type), Operator = Operator == null ? 0 : Convert.ToInt32(Operator), Formula1 = Convert.ToString(Formula1 ?? ""), Formula2 = Convert.ToString(Formula2 ?? "") };
            foreach (Range c in m_range.CellList)
            {
                var conds = new FormatConditions(c).List;
                conds.Add(fc);
            }
            return fc;
        }

        public void Delete()
        {
            foreach (Range c in m_range.CellList) m_range.Sheet.GetCell(c.R1, c.C1, false)?.Format.Remove("FormatConditions");
        }
    }

    public class FormatCondition
    {
        private readonly Range m_range;
        private readonly Dictionary<string, object> m_fmt = new Dictionary<string, object>();
        internal FormatCondition(Range range) { m_range = range; }
        public int Type { get; internal set; }
        public int Operator { get; internal set; }
        public string Formula1 { get; internal set; }
        public string Formula2 { get; internal set; }
        public Range AppliesTo => m_range;
        public bool StopIfTrue { get; set; }
        public Font Font => new Font(m_range, "Condition" + GetHashCode() + ".Font.");
        public Interior Interior => new Interior(m_range, "Condition" + GetHashCode() + ".Interior.");
        public Borders Borders => new Borders(m_range, "Condition" + GetHashCode() + ".");
        public object NumberFormat { get; set; }
        public void Delete() => new FormatConditions(m_range).Delete();
    }
}
