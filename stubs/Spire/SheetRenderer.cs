// Part of the Spire stand-in: draws a sheet's cells as a plain grid with their texts (for SaveToImage and the PDF export).
using System;
using System.Drawing;
using NPOI.SS.UserModel;

namespace Spire.Xls
{
    internal static class SheetRenderer
    {
        /// <summary>The cell's text as shown; a formula shows its value, the cached one when it cannot be evaluated here.</summary>
        internal static string Display(ICell cell)
        {
            var fmt = new DataFormatter();
            if (cell.CellType != CellType.Formula) return fmt.FormatCellValue(cell);
            try { return fmt.FormatCellValue(cell, cell.Sheet.Workbook.GetCreationHelper().CreateFormulaEvaluator()); }
            catch (Exception)
            {
                switch (cell.CachedFormulaResultType)
                {
                    case CellType.Numeric: return cell.NumericCellValue.ToString();
                    case CellType.String: return cell.StringCellValue;
                    case CellType.Boolean: return cell.BooleanCellValue ? "TRUE" : "FALSE";
                    default: return "";
                }
            }
        }

        /// <summary>Renders rows/columns (1-based, a last index below 1 meaning the last used one) to a bitmap.</summary>
        internal static Bitmap Render(Worksheet ws, int firstRow, int firstColumn, int lastRow, int lastColumn)
        {
            var sh = ws.Sheet;
            int r1 = Math.Max(firstRow, 1) - 1, c1 = Math.Max(firstColumn, 1) - 1;
            int r2 = lastRow < 1 ? sh.LastRowNum : lastRow - 1;
            int c2 = lastColumn;
            if (lastColumn < 1)
                for (int r = sh.FirstRowNum; r <= sh.LastRowNum; r++) { var row = sh.GetRow(r); if (row != null) c2 = Math.Max(c2, row.LastCellNum); }
            c2 = Math.Max(c2 - 1, c1);
            r2 = Math.Max(r2, r1);
            var widths = new int[c2 - c1 + 1];
            var heights = new int[r2 - r1 + 1];
            for (int c = c1; c <= c2; c++) widths[c - c1] = Math.Max(1, (int)sh.GetColumnWidthInPixels(c));
            for (int r = r1; r <= r2; r++) { var row = sh.GetRow(r); heights[r - r1] = (int)Math.Ceiling((row != null ? row.HeightInPoints : sh.DefaultRowHeightInPoints) * 96 / 72); }
            int w = 1, h = 1;
            foreach (var x in widths) w += x;
            foreach (var y in heights) h += y;
            var bmp = new Bitmap(w, h);
            using (var g = Graphics.FromImage(bmp))
            using (var font = new System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, 9f))
            {
                g.Clear(Color.White);
                int top = 0;
                for (int r = r1; r <= r2; r++)
                {
                    int left = 0;
                    var row = sh.GetRow(r);
                    for (int c = c1; c <= c2; c++)
                    {
                        var rect = new Rectangle(left, top, widths[c - c1], heights[r - r1]);
                        g.DrawRectangle(Pens.LightGray, rect);
                        var cell = row?.GetCell(c);
                        if (cell != null)
                        {
                            string text = Display(cell);
                            if (text.Length > 0) g.DrawString(text, font, Brushes.Black, rect);
                        }
                        left += widths[c - c1];
                    }
                    top += heights[r - r1];
                }
            }
            return bmp;
        }
    }
}
