// Stand-in for Spire.Xls's CellRange (not served): a block of cells of an NPOI sheet, 1-based like the callers use it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using NPOI.SS.UserModel;
using NPOI.SS.Util;

namespace Spire.Xls
{
    public class CellRange : Core.IXLSRange, IEnumerable<CellRange>
    {
        public Worksheet Worksheet { get; }
        public int Row { get; }
        public int Column { get; }
        public int LastRow { get; }
        public int LastColumn { get; }

        internal CellRange(Worksheet sheet, int row, int column, int lastRow, int lastColumn)
        {
            Worksheet = sheet; Row = row; Column = column; LastRow = Math.Max(row, lastRow); LastColumn = Math.Max(column, lastColumn);
        }

        internal ICell Cell(bool create)
        {
            var r = Worksheet.Sheet.GetRow(Row - 1) ?? (create ? Worksheet.Sheet.CreateRow(Row - 1) : null);
            return r == null ? null : (r.GetCell(Column - 1) ?? (create ? r.CreateCell(Column - 1) : null));
        }

        /// <summary>A cell or block relative to this range (1-based), as rng[1, 1].</summary>
        public CellRange this[int row, int column] { get { return new CellRange(Worksheet, Row + row - 1, Column + column - 1, Row + row - 1, Column + column - 1); } }
        public CellRange this[int row, int column, int lastRow, int lastColumn] { get { return new CellRange(Worksheet, Row + row - 1, Column + column - 1, Row + lastRow - 1, Column + lastColumn - 1); } }
        public CellRange this[string address]
        {
            get
            {
                var a = CellRangeAddress.ValueOf(address.Contains("!") ? address.Substring(address.LastIndexOf('!') + 1) : address);
                return this[a.FirstRow + 1, a.FirstColumn + 1, a.LastRow + 1, a.LastColumn + 1];
            }
        }

        public CellRange[] Rows { get { return Enumerable.Range(Row, LastRow - Row + 1).Select(r => new CellRange(Worksheet, r, Column, r, LastColumn)).ToArray(); } }
        public CellRange[] Columns { get { return Enumerable.Range(Column, LastColumn - Column + 1).Select(c => new CellRange(Worksheet, Row, c, LastRow, c)).ToArray(); } }
        public List<CellRange> CellList { get { return this.ToList(); } }
        public IEnumerator<CellRange> GetEnumerator()
        {
            for (int r = Row; r <= LastRow; r++)
                for (int c = Column; c <= LastColumn; c++) yield return new CellRange(Worksheet, r, c, r, c);
        }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        public CellRange EntireRow { get { return new CellRange(Worksheet, Row, 1, LastRow, Worksheet.Owner.MaxColumns); } }
        public CellRange EntireColumn { get { return new CellRange(Worksheet, 1, Column, Worksheet.Owner.MaxRows, LastColumn); } }

        public string Address { get { return "$" + CellReference.ConvertNumToColString(Column - 1) + "$" + Row + (IsSingle ? "" : ":$" + CellReference.ConvertNumToColString(LastColumn - 1) + "$" + LastRow); } }
        public string RangeAddress { get { return Worksheet.Name + "!" + RangeAddressLocal; } }
        string RangeAddressLocal { get { return CellReference.ConvertNumToColString(Column - 1) + Row + (IsSingle ? "" : ":" + CellReference.ConvertNumToColString(LastColumn - 1) + LastRow); } }
        public string RangeGlobalAddressWithoutSheetName { get { return Address; } }
        public string RangeGlobalAddress { get { return "'" + Worksheet.Name + "'!" + Address; } }
        bool IsSingle { get { return Row == LastRow && Column == LastColumn; } }

        public CellStyle Style { get { return new CellStyle(this); } }
        public Collections.BordersCollection Borders { get { return Style.Borders; } }
        public HorizontalAlignType HorizontalAlignment { get { return (HorizontalAlignType)(int)Style.S.Alignment; } }
        public VerticalAlignType VerticalAlignment { get { return (VerticalAlignType)(int)Style.S.VerticalAlignment; } }
        public int IndentLevel { get { return Style.S.Indention; } }
        public string NumberFormat { get { return Style.S.GetDataFormatString(); } }

        public double ColumnWidth { get { return Worksheet.Sheet.IsColumnHidden(Column - 1) ? 0 : Worksheet.Sheet.GetColumnWidth(Column - 1) / 256.0; } }
        public double RowHeight
        {
            get { var r = Worksheet.Sheet.GetRow(Row - 1); return r == null ? Worksheet.Sheet.DefaultRowHeightInPoints : (r.ZeroHeight ? 0 : r.HeightInPoints); }
        }

        /// <summary>The merged block this cell belongs to, or null.</summary>
        public CellRange MergeArea
        {
            get
            {
                var sh = Worksheet.Sheet;
                for (int i = 0; i < sh.NumMergedRegions; i++)
                {
                    var m = sh.GetMergedRegion(i);
                    if (m.IsInRange(Row - 1, Column - 1)) return new CellRange(Worksheet, m.FirstRow + 1, m.FirstColumn + 1, m.LastRow + 1, m.LastColumn + 1);
                }
                return null;
            }
        }
        public bool HasMerged { get { return MergeArea != null; } }

        public bool HasFormula { get { var c = Cell(false); return c != null && c.CellType == CellType.Formula; } }
        public string FormulaR1C1 { get { return HasFormula ? "=" + ToR1C1(Cell(false).CellFormula, Row, Column) : Value; } }
        public string FormulaArrayR1C1 { get { var c = Cell(false); return c != null && c.IsPartOfArrayFormulaGroup ? FormulaR1C1 : ""; } }
        public object FormulaValue
        {
            get
            {
                var c = Cell(false);
                if (c == null || c.CellType != CellType.Formula) return null;
                switch (c.CachedFormulaResultType)
                {
                    case CellType.Numeric: return c.NumericCellValue;
                    case CellType.Boolean: return c.BooleanCellValue;
                    case CellType.String: return c.StringCellValue;
                    default: return null;
                }
            }
        }

        /// <summary>The cell's content as text (a formula's text for a formula cell).</summary>
        public string Value
        {
            get
            {
                var c = Cell(false);
                if (c == null) return "";
                switch (c.CellType)
                {
                    case CellType.Formula: return "=" + c.CellFormula;
                    case CellType.Numeric: return c.NumericCellValue.ToString(System.Globalization.CultureInfo.InvariantCulture);
                    case CellType.Boolean: return c.BooleanCellValue ? "TRUE" : "FALSE";
                    case CellType.String: return c.StringCellValue;
                    default: return "";
                }
            }
        }

        /// <summary>The cell's value: a double, bool or string, null when blank.</summary>
        public object Value2
        {
            get
            {
                var c = Cell(false);
                if (c == null) return null;
                var t = c.CellType == CellType.Formula ? c.CachedFormulaResultType : c.CellType;
                switch (t)
                {
                    case CellType.Numeric: return c.NumericCellValue;
                    case CellType.Boolean: return c.BooleanCellValue;
                    case CellType.String: return c.StringCellValue;
                    default: return null;
                }
            }
        }

        public string Text
        {
            get { var c = Cell(false); return c == null ? "" : SheetRenderer.Display(c); }
        }
        public string DisplayedText { get { return Text; } }

        public bool HasDataValidation { get { return FindValidation() != null; } }
        public Validation DataValidation { get { return new Validation(FindValidation()); } }

        IDataValidation FindValidation()
        {
            foreach (var v in Worksheet.Sheet.GetDataValidations())
                foreach (var a in v.Regions.CellRangeAddresses)
                    if (a.IsInRange(Row - 1, Column - 1)) return v;
            return null;
        }

        static readonly Regex CellRef = new Regex(@"(?<![A-Za-z0-9_.""'])(\$?)([A-Z]{1,3})(\$?)(\d+)(?![A-Za-z0-9_(])");

        /// <summary>Rewrites the A1 references of a formula as R1C1, relative to the cell at row/col.</summary>
        internal static string ToR1C1(string formula, int row, int col)
        {
            var parts = formula.Split('"');
            for (int i = 0; i < parts.Length; i += 2)
                parts[i] = CellRef.Replace(parts[i], m =>
                {
                    int c = CellReference.ConvertColStringToIndex(m.Groups[2].Value) + 1, r = int.Parse(m.Groups[4].Value);
                    string rs = m.Groups[3].Value == "$" ? "R" + r : (r == row ? "R" : "R[" + (r - row) + "]");
                    string cs = m.Groups[1].Value == "$" ? "C" + c : (c == col ? "C" : "C[" + (c - col) + "]");
                    return rs + cs;
                });
            return string.Join("\"", parts);
        }
    }

    public class Validation
    {
        readonly IDataValidation v;
        internal Validation(IDataValidation v) { this.v = v; }

        public CellDataType AllowType { get { return v == null ? CellDataType.None : (CellDataType)v.ValidationConstraint.GetValidationType(); } }
        public ValidationComparisonOperator CompareOperator { get { return v == null ? ValidationComparisonOperator.Between : (ValidationComparisonOperator)v.ValidationConstraint.Operator; } }
        public AlertStyleType AlertStyle { get { return v == null ? AlertStyleType.Stop : (AlertStyleType)v.ErrorStyle; } }
        public string Formula1 { get { return v == null ? "" : Explicit(v.ValidationConstraint.Formula1); } }
        public string Formula2 { get { return v?.ValidationConstraint.Formula2 ?? ""; } }
        public string ErrorTitle { get { return v?.ErrorBoxTitle ?? ""; } }
        public string ErrorMessage { get { return v?.ErrorBoxText ?? ""; } }
        public string InputTitle { get { return v?.PromptBoxTitle ?? ""; } }
        public string InputMessage { get { return v?.PromptBoxText ?? ""; } }
        public bool ShowError { get { return v != null && v.ShowErrorBox; } }
        public bool ShowInput { get { return v != null && v.ShowPromptBox; } }
        public bool IgnoreBlank { get { return v != null && v.EmptyCellAllowed; } }

        string Explicit(string formula)
        {
            var list = v.ValidationConstraint.ExplicitListValues;
            return formula ?? (list == null ? "" : string.Join(",", list));
        }
    }

    public enum ValidationComparisonOperator { Between, NotBetween, Equal, NotEqual, Greater, Less, GreaterOrEqual, LessOrEqual }
}

namespace Spire.Xls.Core
{
    public interface IXLSRange : IEnumerable
    {
        string Value { get; }
        int Row { get; }
        int Column { get; }
        string Text { get; }
    }
}
