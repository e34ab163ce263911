// Stand-in for the spreadsheet host's file handling (no host here): a workbook's sheets, cells, formulas, merged
// areas, sizes and names read from and written to .xlsx/.xls files through NPOI.
using System;
using System.IO;
using System.Linq;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;

namespace Microsoft.Office.Interop.Excel
{
    internal static class XlsxFile
    {
        public static void Read(Workbook wb, string path)
        {
            IWorkbook book;
            using (var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)) book = WorkbookFactory.Create(fs);
            for (int i = 0; i < book.NumberOfSheets; i++)
            {
                var src = book.GetSheetAt(i);
                var sh = wb.Worksheets.AddNamed(src.SheetName);
                if (book.IsSheetHidden(i)) sh.Visible = XlSheetVisibility.xlSheetHidden;
                if (book.IsSheetVeryHidden(i)) sh.Visible = XlSheetVisibility.xlSheetVeryHidden;
                sh.StandardHeight = src.DefaultRowHeightInPoints;
                foreach (IRow row in src)
                {
                    if (row.Height != src.DefaultRowHeight) sh.RowHeights[row.RowNum + 1] = row.HeightInPoints;
                    if (row.ZeroHeight) sh.HiddenRows.Add(row.RowNum + 1);
                    foreach (var c in row.Cells)
                    {
                        var cell = sh.GetCell(c.RowIndex + 1, c.ColumnIndex + 1, true);
                        var type = c.CellType;
                        if (type == CellType.Formula) { cell.Formula = "=" + c.CellFormula; type = c.CachedFormulaResultType; }
                        cell.Value = type == CellType.Numeric ? (DateUtil.IsCellDateFormatted(c) ? (object)c.DateCellValue : c.NumericCellValue)
                            : type == CellType.String ? c.StringCellValue : type == CellType.Boolean ? (object)c.BooleanCellValue : null;
                        var fmt = c.CellStyle.GetDataFormatString();
                        if (!string.IsNullOrEmpty(fmt) && fmt != "General") cell.Format["NumberFormat"] = fmt;
                        if (!c.CellStyle.IsLocked) cell.Format["Locked"] = false;
                    }
                }
                for (int m = 0; m < src.NumMergedRegions; m++)
                {
                    var r = src.GetMergedRegion(m);
                    sh.Merges.Add(new[] { r.FirstRow + 1, r.FirstColumn + 1, r.LastRow + 1, r.LastColumn + 1 });
                }
                int last = src.Select(r => (int)r.LastCellNum).DefaultIfEmpty(0).Max();
                for (int c = 0; c < last; c++)
                {
                    if (src.IsColumnHidden(c)) sh.HiddenColumns.Add(c + 1);
                    if (src.GetColumnWidth(c) != src.DefaultColumnWidth * 256) sh.ColumnWidths[c + 1] = src.GetColumnWidth(c) / 256.0;
                }
                if (src.Protect) sh.Protect("");
            }
            if (wb.Worksheets.Count == 0) wb.Worksheets.AddNamed("Sheet1");
            foreach (var n in book.GetAllNames().Where(n => !n.IsFunctionName && !string.IsNullOrEmpty(n.RefersToFormula)))
            {
                try { wb.Names.Add(n.NameName, "=" + n.RefersToFormula); } catch (Exception) { }
            }
        }

        public static void Write(Workbook wb, string path)
        {
            IWorkbook book = path.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) ? (IWorkbook)new HSSFWorkbook() : new XSSFWorkbook();
            var dateStyle = book.CreateCellStyle();
            dateStyle.DataFormat = book.CreateDataFormat().GetFormat("yyyy-mm-dd hh:mm:ss");
            var styles = new System.Collections.Generic.Dictionary<string, ICellStyle>();
            foreach (Worksheet sh in wb.Worksheets)
            {
                var dst = book.CreateSheet(sh.Name);
                int index = book.GetSheetIndex(dst);
                if (sh.Visible != XlSheetVisibility.xlSheetVisible) book.SetSheetHidden(index, sh.Visible == XlSheetVisibility.xlSheetVeryHidden ? SheetState.VeryHidden : SheetState.Hidden);
                foreach (var kv in sh.CellMap.OrderBy(kv => kv.Key))
                {
                    int r = (int)(kv.Key / Worksheet.MaxColumns), c = (int)(kv.Key % Worksheet.MaxColumns);
                    var row = dst.GetRow(r) ?? dst.CreateRow(r);
                    var cell = row.CreateCell(c);
                    var v = kv.Value.Value;
                    if (v is DateTime d) { cell.SetCellValue(d); cell.CellStyle = dateStyle; }
                    else if (v is bool b) cell.SetCellValue(b);
                    else if (v != null && v.GetType().IsPrimitive || v is decimal) cell.SetCellValue(Convert.ToDouble(v));
                    else if (v != null) cell.SetCellValue(Convert.ToString(v));
                    if (kv.Value.Formula != null)
                    {
                        try { cell.SetCellFormula(kv.Value.Formula.Substring(1)); } catch (Exception) { cell.SetCellValue(kv.Value.Formula); }
                    }
                    if (!kv.Value.Format.TryGetValue("NumberFormat", out var fmt)) sh.Defaults.TryGetValue("NumberFormat", out fmt);
                    if (!kv.Value.Format.TryGetValue("Locked", out var locked)) sh.Defaults.TryGetValue("Locked", out locked);
                    if ((fmt != null && fmt.ToString() != "General") || Equals(locked, false))
                    {
                        var key = fmt + "|" + locked;
                        if (!styles.TryGetValue(key, out var st))
                        {
                            styles[key] = st = book.CreateCellStyle();
                            if (fmt != null) st.DataFormat = book.CreateDataFormat().GetFormat(fmt.ToString());
                            st.IsLocked = !Equals(locked, false);
                        }
                        cell.CellStyle = st;
                    }
                }
                foreach (var m in sh.Merges) dst.AddMergedRegion(new CellRangeAddress(m[0] - 1, m[2] - 1, m[1] - 1, m[3] - 1));
                foreach (var kv in sh.RowHeights) (dst.GetRow(kv.Key - 1) ?? dst.CreateRow(kv.Key - 1)).HeightInPoints = (float)kv.Value;
                foreach (var r in sh.HiddenRows) (dst.GetRow(r - 1) ?? dst.CreateRow(r - 1)).ZeroHeight = true;
                foreach (var kv in sh.ColumnWidths) dst.SetColumnWidth(kv.Key - 1, (int)Math.Min(255 * 256, kv.Value * 256));
                foreach (var c in sh.HiddenColumns) dst.SetColumnHidden(c - 1, true);
                if (sh.ProtectContents) dst.ProtectSheet(sh.Password ?? "");
            }
            foreach (Name n in wb.Names)
            {
                var name = book.CreateName();
                name.NameName = n.Name;
                name.RefersToFormula = "'" + ((Range)n.RefersToRange).Sheet.Name + "'!" + ((Range)n.RefersToRange).Address();
            }
            // The host stores each formula with its last result; NPOI computes them as the host would on saving.
            try { book.GetCreationHelper().CreateFormulaEvaluator().EvaluateAll(); } catch (Exception) { }
            var dir = Path.GetDirectoryName(path);
            if (dir != "") Directory.CreateDirectory(dir);
            using (var fs = new FileStream(path, FileMode.Create, FileAccess.Write)) book.Write(fs);
        }
    }
}
