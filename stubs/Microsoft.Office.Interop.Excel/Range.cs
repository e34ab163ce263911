// Stand-in for the spreadsheet host's range (Microsoft.Office.Interop.Excel, no host here): a rectangle of a
// worksheet's in-memory cells. Writes raise SheetChange, Select raises SheetSelectionChange, as in the host.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Excel
{
    internal enum RangeKind { Cells, Rows, Columns }

    public class Range : IEnumerable
    {
        internal readonly Worksheet Sheet;
        internal readonly int R1, C1, R2, C2;
        internal readonly RangeKind Kind;

        internal Range(Worksheet sheet, int r1, int c1, int r2, int c2, RangeKind kind = RangeKind.Cells)
        {
            if (r1 < 1 || c1 < 1 || r2 > Worksheet.MaxRows || c2 > Worksheet.MaxColumns)
                throw new System.Runtime.InteropServices.COMException("Range outside the sheet.");
            Sheet = sheet; R1 = r1; C1 = c1; R2 = r2; C2 = c2; Kind = kind;
        }

        private int RowCount => R2 - R1 + 1;
        private int ColumnCount => C2 - C1 + 1;
        internal IEnumerable<Range> CellList
        {
            get { for (int r = R1; r <= R2; r++) for (int c = C1; c <= C2; c++) yield return new Range(Sheet, r, c, r, c); }
        }
        /// <summary>The cells that hold something, for ranges as large as whole columns.</summary>
        private IEnumerable<Cell> StoredCells => Sheet.CellMap.Where(kv =>
        {
            long r = kv.Key / Worksheet.MaxColumns + 1, c = kv.Key % Worksheet.MaxColumns + 1;
            return r >= R1 && r <= R2 && c >= C1 && c <= C2;
        }).Select(kv => kv.Value);

        public Application Application => Sheet.Application;
        public Worksheet Worksheet => Sheet;
        public object Parent => Sheet;
        public int Row => R1;
        public int Column => C1;
        public int Count => Kind == RangeKind.Rows ? RowCount : Kind == RangeKind.Columns ? ColumnCount : RowCount * ColumnCount;
        public Range Cells => new Range(Sheet, R1, C1, R2, C2);
        public Range Rows => new Range(Sheet, R1, C1, R2, C2, RangeKind.Rows);
        public Range Columns => new Range(Sheet, R1, C1, R2, C2, RangeKind.Columns);
        public Range EntireRow => new Range(Sheet, R1, 1, R2, Worksheet.MaxColumns, RangeKind.Rows);
        public Range EntireColumn => new Range(Sheet, 1, C1, Worksheet.MaxRows, C2, RangeKind.Columns);

        /// <summary>Cells(row, column) relative to the range's corner; with one index, the n-th row, column or cell.</summary>
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public object this[object RowIndex, object ColumnIndex = null]
        {
            get => Item(RowIndex, ColumnIndex);
            set => ((Range)Item(RowIndex, ColumnIndex)).Value = value;
        }

        public object Item(object RowIndex, object ColumnIndex = null)
        {
            int i = Convert.ToInt32(RowIndex);
            if (ColumnIndex != null)
            {
                int c = ColumnIndex is string s ? RangeAddress.ColumnNumber(s) : Convert.ToInt32(ColumnIndex);
                return new Range(Sheet, R1 + i - 1, C1 + c - 1, R1 + i - 1, C1 + c - 1);
            }
            if (Kind == RangeKind.Rows) return new Range(Sheet, R1 + i - 1, C1, R1 + i - 1, C2, RangeKind.Rows);
            if (Kind == RangeKind.Columns) return new Range(Sheet, R1, C1 + i - 1, R2, C1 + i - 1, RangeKind.Columns);
            int r = R1 + (i - 1) / ColumnCount, col = C1 + (i - 1) % ColumnCount;
            return new Range(Sheet, r, col, r, col);
        }

        public IEnumerator GetEnumerator()
        {
            for (int i = 1; i <= Count; i++) yield return Item(i);
        }

        public Range Offset(object RowOffset = null, object ColumnOffset = null)
        {
            int dr = RowOffset == null ? 0 : Convert.ToInt32(RowOffset), dc = ColumnOffset == null ? 0 : Convert.ToInt32(ColumnOffset);
            return new Range(Sheet, R1 + dr, C1 + dc, R2 + dr, C2 + dc, Kind);
        }

        public Range Resize(object RowSize = null, object ColumnSize = null)
        {
            int rows = RowSize == null ? RowCount : Convert.ToInt32(RowSize), cols = ColumnSize == null ? ColumnCount : Convert.ToInt32(ColumnSize);
            return new Range(Sheet, R1, C1, R1 + rows - 1, C1 + cols - 1, Kind);
        }

        // ---- content ----

        /// <summary>One cell's value, or a 1-based [rows, columns] array for a larger range; a written array fills the cells.</summary>
        public object Value
        {
            get => Read(c => c?.Value);
            set => Write(value, (cell, v) =>
            {
                if (v is string s && s.StartsWith("=") && s.Length > 1) { cell.Formula = s; cell.Value = null; }
                else { cell.Formula = null; cell.Value = v is DBNull ? null : v; }
            });
        }

        public object Value2
        {
            get => Read(c => c?.Value is DateTime d ? d.ToOADate() : c?.Value);
            set => Value = value;
        }

        public object Formula
        {
            get => Read(c => c?.Formula ?? Convert.ToString(c?.Value, CultureInfo.InvariantCulture) ?? "");
            set => Write(value, (cell, v) =>
            {
                var s = Convert.ToString(v, CultureInfo.InvariantCulture);
                if (s != null && s.StartsWith("=") && s.Length > 1) { cell.Formula = s; cell.Value = null; } else { cell.Formula = null; cell.Value = s == "" ? null : v; }
            });
        }

        /// <summary>The formula with references relative to the cell (R[1]C, RC[-2], absolute R1C1).</summary>
        public object FormulaR1C1
        {
            get => Read(c => c?.Formula == null ? Convert.ToString(c?.Value, CultureInfo.InvariantCulture) ?? "" : RangeAddress.ToR1C1(c.Formula, R1, C1));
            set => Formula = value is string s && s.StartsWith("=") ? RangeAddress.FromR1C1(s, R1, C1) : value;
        }

        public object HasFormula
        {
            get
            {
                var f = CellList.Select(r => Sheet.GetCell(r.R1, r.C1, false)?.Formula != null).Distinct().ToList();
                return f.Count == 1 ? (object)f[0] : DBNull.Value;
            }
        }

        /// <summary>The value as the cell shows it, through its number format.</summary>
        public object Text
        {
            get
            {
                var cell = Sheet.GetCell(R1, C1, false);
                if (cell?.Value == null) return "";
                var fmt = Convert.ToString(GetFormat("NumberFormat", "General"));
                if (fmt == "General" || fmt == "@" || cell.Value is string) return Convert.ToString(cell.Value);
                try { return Microsoft.VisualBasic.Strings.Format(cell.Value, fmt); } catch (Exception) { return Convert.ToString(cell.Value); }
            }
        }

        private object Read(Func<Cell, object> get)
        {
            if (R1 == R2 && C1 == C2) return get(Sheet.GetCell(R1, C1, false));
            var a = (object[,])Array.CreateInstance(typeof(object), new[] { RowCount, ColumnCount }, new[] { 1, 1 });
            for (int r = R1; r <= R2; r++) for (int c = C1; c <= C2; c++) a[r - R1 + 1, c - C1 + 1] = get(Sheet.GetCell(r, c, false));
            return a;
        }

        private void Write(object value, Action<Cell, object> set)
        {
            Sheet.CheckEditable(this);
            if (value is Array a && a.Rank == 2)
            {
                int lr = a.GetLowerBound(0), lc = a.GetLowerBound(1);
                for (int r = R1; r <= R2; r++)
                    for (int c = C1; c <= C2; c++)
                    {
                        int i = r - R1 + lr, j = c - C1 + lc;
                        set(Sheet.GetCell(r, c, true), i <= a.GetUpperBound(0) && j <= a.GetUpperBound(1) ? a.GetValue(i, j) : null);
                    }
            }
            else
                for (int r = R1; r <= R2; r++) for (int c = C1; c <= C2; c++) set(Sheet.GetCell(r, c, true), value);
            Sheet.Book.Saved = false;
            Application.OnSheetChange(this);
        }

        public void ClearContents()
        {
            Sheet.CheckEditable(this);
            foreach (var c in StoredCells) { c.Value = null; c.Formula = null; }
            Sheet.Book.Saved = false;
            Application.OnSheetChange(this);
        }

        public void Clear()
        {
            ClearContents();
            ClearFormats();
        }

        public void ClearFormats()
        {
            foreach (var c in StoredCells) c.Format.Clear();
        }

        /// <summary>Copies values, formulas and formats to the destination's corner (to the clipboard range when none).</summary>
        public void Copy(object Destination = null)
        {
            var dest = Destination as Range;
            if (dest == null) { Clipboard = this; return; }
            var cells = new List<Tuple<int, int, Cell>>();
            for (int r = R1; r <= R2; r++) for (int c = C1; c <= C2; c++) cells.Add(Tuple.Create(r - R1, c - C1, Sheet.GetCell(r, c, false)));
            foreach (var t in cells)
            {
                var to = dest.Sheet.GetCell(dest.R1 + t.Item1, dest.C1 + t.Item2, true);
                to.Value = t.Item3?.Value; to.Formula = t.Item3?.Formula;
                to.Format.Clear();
                if (t.Item3 != null) foreach (var f in t.Item3.Format) to.Format[f.Key] = f.Value;
            }
            Application.OnSheetChange(dest.Resize(RowCount, ColumnCount));
        }

        internal static Range Clipboard;

        /// <summary>Inserts or deletes the range's rows (its columns when it is columns or Shift is to the right/left), moving what follows.</summary>
        public void Insert(object Shift = null, object CopyOrigin = null) => ShiftCells(+1, Shift);

        public void Delete(object Shift = null) => ShiftCells(-1, Shift);

        private void ShiftCells(int sign, object shift)
        {
            int sh = shift == null ? 0 : Convert.ToInt32(shift);
            bool rows = Kind == RangeKind.Rows || (Kind == RangeKind.Cells && sh != -4161 && sh != -4159);
            int n = rows ? RowCount : ColumnCount, from = rows ? R1 : C1;
            var moved = new Dictionary<long, Cell>();
            foreach (var kv in Sheet.CellMap)
            {
                int r = (int)(kv.Key / Worksheet.MaxColumns) + 1, c = (int)(kv.Key % Worksheet.MaxColumns) + 1;
                int p = rows ? r : c;
                if (sign < 0 && p >= from && p < from + n) continue;
                if (p >= from) p += sign * n;
                if (rows) r = p; else c = p;
                moved[(long)(r - 1) * Worksheet.MaxColumns + (c - 1)] = kv.Value;
            }
            Sheet.CellMap.Clear();
            foreach (var kv in moved) Sheet.CellMap[kv.Key] = kv.Value;
            foreach (var m in Sheet.Merges)
            {
                int i = rows ? 0 : 1;
                if (m[i] >= from) { m[i] += sign * n; m[i + 2] += sign * n; }
            }
            // Names, links and formulas that point at or past the shifted rows (columns) follow them, as in the host.
            Range moveRange(Range x)
            {
                if (x.Sheet != Sheet) return x;
                int a = rows ? x.R1 : x.C1, b = rows ? x.R2 : x.C2;
                if (a >= from) a = sign > 0 || a >= from + n ? a + sign * n : from;
                if (b >= from) b = sign > 0 || b >= from + n ? b + sign * n : from - 1;
                if (b < a) return x;
                return rows ? new Range(Sheet, a, x.C1, b, x.C2, x.Kind) : new Range(Sheet, x.R1, a, x.R2, b, x.Kind);
            }
            foreach (Name nm in Sheet.Book.Names) nm.RefersToRange = moveRange((Range)nm.RefersToRange);
            foreach (var h in Sheet.Hyperlinks.Items) h.Range = moveRange(h.Range);
            foreach (var cell in Sheet.CellMap.Values.Where(c => c.Formula != null))
                cell.Formula = RangeAddress.ShiftRefs(cell.Formula, rows, from, sign * n);
            Sheet.Book.Saved = false;
            Application.OnSheetChange(this);
        }

        // ---- merge, selection ----

        public object MergeCells
        {
            get
            {
                var m = Sheet.MergeAt(R1, C1);
                return m != null && R2 <= m[2] && C2 <= m[3];
            }
            set { if (Convert.ToBoolean(value)) Merge(); else UnMerge(); }
        }

        public Range MergeArea
        {
            get
            {
                var m = Sheet.MergeAt(R1, C1);
                return m == null ? new Range(Sheet, R1, C1, R1, C1) : new Range(Sheet, m[0], m[1], m[2], m[3]);
            }
        }

        /// <summary>Merges the range (each row apart when Across); the merged cell keeps the top-left value.</summary>
        public void Merge(object Across = null)
        {
            if (Across != null && Convert.ToBoolean(Across))
            {
                for (int r = R1; r <= R2; r++) new Range(Sheet, r, C1, r, C2).Merge();
                return;
            }
            UnMerge();
            foreach (var c in CellList.Skip(1)) { var cell = Sheet.GetCell(c.R1, c.C1, false); if (cell != null) { cell.Value = null; cell.Formula = null; } }
            Sheet.Merges.Add(new[] { R1, C1, R2, C2 });
        }

        public void UnMerge()
        {
            Sheet.Merges.RemoveAll(m => m[0] <= R2 && m[2] >= R1 && m[1] <= C2 && m[3] >= C1);
        }

        /// <summary>Selects the range on its sheet (activating the sheet) and raises SheetSelectionChange.</summary>
        public object Select()
        {
            Sheet.Activate();
            Sheet.Book.Window.Selection = this;
            Sheet.Book.Window.ActiveCell = new Range(Sheet, R1, C1, R1, C1);
            Application.OnSelectionChange(this);
            return true;
        }

        public object Activate() => Select();

        public string Address(object RowAbsolute = null, object ColumnAbsolute = null, XlReferenceStyle ReferenceStyle = XlReferenceStyle.xlA1,
            object External = null, object RelativeTo = null)
        {
            bool ra = RowAbsolute == null || Convert.ToBoolean(RowAbsolute), ca = ColumnAbsolute == null || Convert.ToBoolean(ColumnAbsolute);
            string one(int r, int c) => ReferenceStyle == XlReferenceStyle.xlR1C1 ? "R" + r + "C" + c
                : (ca ? "$" : "") + RangeAddress.ColumnLetters(c) + (ra ? "$" : "") + r;
            var s = one(R1, C1) + (R1 == R2 && C1 == C2 ? "" : ":" + one(R2, C2));
            return External != null && Convert.ToBoolean(External) ? "[" + Sheet.Book.Name + "]" + Sheet.Name + "!" + s : s;
        }

        /// <summary>The workbook name whose range is exactly this one; setting it defines that name.</summary>
        public object Name
        {
            get => Sheet.Book.Names.Cast<Name>().FirstOrDefault(n => n.RefersToRange is Range r && r.Sheet == Sheet && r.R1 == R1 && r.C1 == C1 && r.R2 == R2 && r.C2 == C2)
                ?? throw new System.Runtime.InteropServices.COMException("The range has no name.");
            set => Sheet.Book.Names.Add(value.ToString(), this);
        }

        // ---- formats ----

        internal object GetFormat(string key, object dflt)
        {
            if (Sheet.Defaults.TryGetValue(key, out var d)) dflt = d;
            var vals = CellList.Take(4096).Select(c => Sheet.GetCell(c.R1, c.C1, false)).Select(c => c != null && c.Format.TryGetValue(key, out var v) ? v : dflt).Distinct().ToList();
            return vals.Count == 1 ? vals[0] : DBNull.Value;
        }

        /// <summary>Sets a format on each cell; on the whole sheet it becomes the sheet's default, on whole rows or columns it reaches the cells in use.</summary>
        internal void SetFormat(string key, object value)
        {
            if (RowCount * (long)ColumnCount > 1000000)
            {
                if (RowCount == Worksheet.MaxRows && ColumnCount == Worksheet.MaxColumns)
                {
                    Sheet.Defaults[key] = value;
                    foreach (var c in StoredCells) c.Format.Remove(key);
                }
                else foreach (var c in StoredCells) c.Format[key] = value;
                return;
            }
            for (int r = R1; r <= R2; r++) for (int c = C1; c <= C2; c++) Sheet.GetCell(r, c, true).Format[key] = value;
        }

        public object NumberFormat { get => GetFormat("NumberFormat", "General"); set => SetFormat("NumberFormat", value); }
        public object NumberFormatLocal { get => NumberFormat; set => NumberFormat = value; }
        public object Locked { get => GetFormat("Locked", true); set => SetFormat("Locked", Convert.ToBoolean(value)); }
        public object FormulaHidden { get => GetFormat("FormulaHidden", false); set => SetFormat("FormulaHidden", Convert.ToBoolean(value)); }
        public object HorizontalAlignment { get => GetFormat("HorizontalAlignment", (int)Constants.xlGeneral); set => SetFormat("HorizontalAlignment", Convert.ToInt32(value)); }
        public object VerticalAlignment { get => GetFormat("VerticalAlignment", (int)Constants.xlBottom); set => SetFormat("VerticalAlignment", Convert.ToInt32(value)); }
        public object WrapText { get => GetFormat("WrapText", false); set => SetFormat("WrapText", Convert.ToBoolean(value)); }
        public object ShrinkToFit { get => GetFormat("ShrinkToFit", false); set => SetFormat("ShrinkToFit", Convert.ToBoolean(value)); }
        public object Orientation { get => GetFormat("Orientation", (int)XlOrientation.xlHorizontal); set => SetFormat("Orientation", Convert.ToInt32(value)); }
        public object IndentLevel { get => GetFormat("IndentLevel", 0); set => SetFormat("IndentLevel", Convert.ToInt32(value)); }
        public Font Font => new Font(this, "Font.");
        public Interior Interior => new Interior(this, "Interior.");
        public Borders Borders => new Borders(this);
        public Validation Validation => new Validation(this);
        public FormatConditions FormatConditions => new FormatConditions(this);
        public Hyperlinks Hyperlinks => new Hyperlinks(Sheet, this);
        public Characters Characters(object Start = null, object Length = null) => new Characters(this, Start, Length);

        public object Hidden
        {
            get => Kind == RangeKind.Columns ? Enumerable.Range(C1, ColumnCount).All(Sheet.HiddenColumns.Contains) : Enumerable.Range(R1, RowCount).All(Sheet.HiddenRows.Contains);
            set
            {
                var set = Kind == RangeKind.Columns ? Sheet.HiddenColumns : Sheet.HiddenRows;
                int from = Kind == RangeKind.Columns ? C1 : R1, to = Kind == RangeKind.Columns ? C2 : R2;
                for (int i = from; i <= to; i++) if (Convert.ToBoolean(value)) set.Add(i); else set.Remove(i);
            }
        }

        public object RowHeight
        {
            get => Sheet.RowHeights.TryGetValue(R1, out var h) ? h : Sheet.StandardHeight;
            set { for (int r = R1; r <= R2; r++) Sheet.RowHeights[r] = Convert.ToDouble(value); }
        }

        public object UseStandardHeight => Enumerable.Range(R1, RowCount).All(r => !Sheet.RowHeights.ContainsKey(r));

        public object ColumnWidth
        {
            get => Sheet.ColumnWidths.TryGetValue(C1, out var w) ? w : Sheet.StandardWidth;
            set { for (int c = C1; c <= C2; c++) Sheet.ColumnWidths[c] = Convert.ToDouble(value); }
        }

        /// <summary>Position in points: a column is 7 points a character of width plus 5, a row its height.</summary>
        internal static double ColumnPoints(Worksheet sh, int c) => sh.HiddenColumns.Contains(c) ? 0 : (sh.ColumnWidths.TryGetValue(c, out var w) ? w : sh.StandardWidth) * 5.25 + 3.75;
        internal static double RowPoints(Worksheet sh, int r) => sh.HiddenRows.Contains(r) ? 0 : sh.RowHeights.TryGetValue(r, out var h) ? h : sh.StandardHeight;
        public double Left => Enumerable.Range(1, C1 - 1).Sum(c => ColumnPoints(Sheet, c));
        public double Top => Enumerable.Range(1, R1 - 1).Sum(r => RowPoints(Sheet, r));
        public double Width => Enumerable.Range(C1, ColumnCount).Sum(c => ColumnPoints(Sheet, c));
        public double Height => Enumerable.Range(R1, RowCount).Sum(r => RowPoints(Sheet, r));

    }

    /// <summary>Address parsing and R1C1 conversion for the stand-in's ranges.</summary>
    internal static class RangeAddress
    {
        public static string ColumnLetters(int c)
        {
            var s = "";
            for (; c > 0; c = (c - 1) / 26) s = (char)('A' + (c - 1) % 26) + s;
            return s;
        }

        public static int ColumnNumber(string letters) => letters.ToUpperInvariant().Aggregate(0, (n, ch) => n * 26 + ch - 'A' + 1);

        private static readonly Regex s_part = new Regex(@"^\$?([A-Za-z]{1,3})?\$?(\d+)?$");

        public static Range Parse(Worksheet sheet, string address)
        {
            var text = address.Trim();
            int bang = text.LastIndexOf('!');
            if (bang > 0)
            {
                var name = text.Substring(0, bang).Trim('\'');
                sheet = (Worksheet)sheet.Book.Worksheets[name];
                text = text.Substring(bang + 1);
            }
            var named = sheet.Book.Names.Find(text);
            if (named != null) return (Range)named.RefersToRange;
            var parts = text.Split(':');
            var a = s_part.Match(parts[0]);
            var b = s_part.Match(parts.Length > 1 ? parts[1] : parts[0]);
            if (!a.Success || !b.Success || (a.Groups[1].Value == "" && a.Groups[2].Value == ""))
                throw new System.Runtime.InteropServices.COMException("Not a range address: " + address);
            int r1 = a.Groups[2].Value == "" ? 1 : int.Parse(a.Groups[2].Value), c1 = a.Groups[1].Value == "" ? 1 : ColumnNumber(a.Groups[1].Value);
            int r2 = b.Groups[2].Value == "" ? Worksheet.MaxRows : int.Parse(b.Groups[2].Value), c2 = b.Groups[1].Value == "" ? Worksheet.MaxColumns : ColumnNumber(b.Groups[1].Value);
            var kind = a.Groups[1].Value == "" ? RangeKind.Rows : a.Groups[2].Value == "" ? RangeKind.Columns : RangeKind.Cells;
            return new Range(sheet, Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2), kind);
        }

        private static readonly Regex s_a1 = new Regex(@"(?<![A-Za-z_\d\.""])(\$?)([A-Z]{1,3})(\$?)(\d+)(?![\w\(])");
        private static readonly Regex s_r1c1 = new Regex(@"R(\[-?\d+\]|\d+)?C(\[-?\d+\]|\d+)?(?![\w\(])");

        /// <summary>Moves the A1 references at or past a row (column) by a count.</summary>
        public static string ShiftRefs(string formula, bool rows, int from, int by) => s_a1.Replace(formula, m =>
        {
            int r = int.Parse(m.Groups[4].Value), c = ColumnNumber(m.Groups[2].Value);
            if (rows && r >= from) r += by;
            if (!rows && c >= from) c += by;
            return m.Groups[1].Value + ColumnLetters(c) + m.Groups[3].Value + r;
        });

        public static string ToR1C1(string formula, int row, int col) => s_a1.Replace(formula, m =>
        {
            int r = int.Parse(m.Groups[4].Value), c = ColumnNumber(m.Groups[2].Value);
            string part(bool abs, int v, int at) => abs ? v.ToString() : v == at ? "" : "[" + (v - at) + "]";
            return "R" + part(m.Groups[3].Value == "$", r, row) + "C" + part(m.Groups[1].Value == "$", c, col);
        });

        public static string FromR1C1(string formula, int row, int col) => s_r1c1.Replace(formula, m =>
        {
            string part(string g, int at, out bool abs)
            {
                abs = g != "" && !g.StartsWith("[");
                return (g == "" ? at : abs ? int.Parse(g) : at + int.Parse(g.Trim('[', ']'))).ToString();
            }
            var r = part(m.Groups[1].Value, row, out var ra);
            var c = part(m.Groups[2].Value, col, out var ca);
            return (ca ? "$" : "") + ColumnLetters(int.Parse(c)) + (ra ? "$" : "") + r;
        });
    }
}
