// Stand-in for Spire.Xls's worksheet classes (not served): an NPOI sheet with the members the project calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using Spire.Xls.Charts;
using Spire.Xls.Collections;
using Spire.Xls.Core.Spreadsheet.Collections;

namespace Spire.Xls.Core.Spreadsheet
{
    public class XlsWorksheetBase
    {
        internal readonly Workbook Owner;
        internal readonly ISheet Sheet;

        internal XlsWorksheetBase(Workbook owner, ISheet sheet) { Owner = owner; Sheet = sheet; }

        public string Name { get { return Sheet.SheetName; } }
        public int Index { get { return Owner.Book.GetSheetIndex(Sheet); } }
        public void Activate() { Owner.Book.SetActiveSheet(Index); }
        public void Select() { Activate(); }
        public bool HasPictures { get { return Owner.Pictures(Sheet).Count > 0; } }
    }

    public class XlsWorksheet : XlsWorksheetBase
    {
        internal XlsWorksheet(Workbook owner, ISheet sheet) : base(owner, sheet) { }

        public double DefaultRowHeight { get { return Sheet.DefaultRowHeightInPoints; } }
        public double DefaultColumnWidth { get { return Sheet.DefaultColumnWidth; } }
        public bool IsDisplayZeros { get { return Sheet.DisplayZeros; } }
        public bool GridLinesVisible { get { return Sheet.DisplayGridlines; } }
        public bool RowColumnHeadersVisible { get { return Sheet.DisplayRowColHeadings; } }
        public bool IsFreezePanes { get { var p = Sheet.PaneInformation; return p != null && p.IsFreezePane(); } }
        public bool GetRowIsHide(int row) { var r = Sheet.GetRow(row - 1); return r != null && r.ZeroHeight; }
        public bool GetColumnIsHide(int column) { return Sheet.IsColumnHidden(column - 1); }
        public bool GetRowIsAutoFit(int row) { var r = Sheet.GetRow(row - 1); return r == null || r.Height == Sheet.DefaultRowHeight; }
    }
}

namespace Spire.Xls
{
    public class PageSetup
    {
        public double TopMargin { get; set; }
        public double LeftMargin { get; set; }
        public double RightMargin { get; set; }
        public double BottomMargin { get; set; }
        public bool BlackAndWhite { get; set; }
    }

    public class AutoFiltersCollection
    {
        readonly Worksheet sheet;
        internal AutoFiltersCollection(Worksheet sheet) { this.sheet = sheet; }

        CellRangeAddress Area
        {
            get
            {
                // The filtered block is kept as the workbook's hidden _FilterDatabase name of the sheet.
                var name = sheet.Sheet.Workbook.GetAllNames().FirstOrDefault(n => n.NameName == "_xlnm._FilterDatabase" && n.SheetIndex == sheet.Index);
                if (name == null || string.IsNullOrEmpty(name.RefersToFormula)) return null;
                return CellRangeAddress.ValueOf(name.RefersToFormula.Substring(name.RefersToFormula.LastIndexOf('!') + 1).Replace("$", ""));
            }
        }

        public CellRange Range
        {
            get { var a = Area; return a == null ? sheet.Range[1, 1] : new CellRange(sheet, a.FirstRow + 1, a.FirstColumn + 1, a.LastRow + 1, a.LastColumn + 1); }
        }

        public string AddressR1C1
        {
            get { var r = Range; return "R" + r.Row + "C" + r.Column + (r.LastRow == r.Row && r.LastColumn == r.Column ? "" : ":R" + r.LastRow + "C" + r.LastColumn); }
        }
    }

    public class Worksheet : Core.Spreadsheet.XlsWorksheet
    {
        internal Worksheet(Workbook owner, ISheet sheet) : base(owner, sheet) { }

        public PageSetup PageSetup { get; } = new PageSetup();

        /// <summary>The whole sheet; indexing it gives cells by their sheet position.</summary>
        public CellRange Range { get { return new CellRange(this, 1, 1, Owner.MaxRows, Owner.MaxColumns); } }

        internal int FirstRow { get { return Sheet.FirstRowNum + 1; } }
        public int LastRow { get { return Sheet.LastRowNum + 1; } }
        internal int FirstColumn { get { return Sheet.Cast<IRow>().Select(r => (int)r.FirstCellNum).Where(c => c >= 0).DefaultIfEmpty(0).Min() + 1; } }
        public int LastColumn { get { return Sheet.Cast<IRow>().Select(r => (int)r.LastCellNum).DefaultIfEmpty(1).Max(); } }

        /// <summary>The block from the first to the last used cell.</summary>
        public CellRange AllocatedRange { get { return new CellRange(this, FirstRow, FirstColumn, LastRow, Math.Max(LastColumn, FirstColumn)); } }
        public CellRange[] Rows { get { return AllocatedRange.Rows; } }
        public CellRange[] Columns { get { return AllocatedRange.Columns; } }

        public WorksheetVisibility Visibility
        {
            get
            {
                var b = Sheet.Workbook;
                return b.IsSheetVeryHidden(Index) ? WorksheetVisibility.StrongHidden : b.IsSheetHidden(Index) ? WorksheetVisibility.Hidden : WorksheetVisibility.Visible;
            }
        }

        public AutoFiltersCollection AutoFilters { get { return new AutoFiltersCollection(this); } }
        public PicturesCollection Pictures { get { return Owner.Pictures(Sheet); } }
        public ChartsCollection Charts { get { return new ChartsCollection(); } }
        public ConditionalFormatsCollection ConditionalFormats { get { return new ConditionalFormatsCollection(this); } }

        public void GetFreezePanes(out int rowIndex, out int columnIndex)
        {
            var p = Sheet.PaneInformation;
            rowIndex = p == null ? 0 : p.HorizontalSplitPosition + 1;
            columnIndex = p == null ? 0 : p.VerticalSplitPosition + 1;
        }

        public void SaveToImage(Stream stream, int firstRow, int firstColumn, int lastRow, int lastColumn, ImageType type)
        {
            using (var bmp = SheetRenderer.Render(this, firstRow, firstColumn, lastRow, lastColumn))
                bmp.Save(stream, System.Drawing.Imaging.ImageFormat.Bmp);
        }
    }
}
