// Stand-in for the spreadsheet host's worksheet (Microsoft.Office.Interop.Excel, no host here): cells, merged
// areas, row and column sizes, shapes, hyperlinks and protection kept in memory.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>One cell's content and formats.</summary>
    internal class Cell
    {
        public object Value;
        public string Formula;
        public readonly Dictionary<string, object> Format = new Dictionary<string, object>();
    }

    public class Worksheet
    {
        public const int MaxRows = 1048576, MaxColumns = 16384;
        internal readonly Dictionary<long, Cell> CellMap = new Dictionary<long, Cell>();
        internal readonly List<int[]> Merges = new List<int[]>();
        internal readonly Dictionary<int, double> RowHeights = new Dictionary<int, double>();
        internal readonly Dictionary<int, double> ColumnWidths = new Dictionary<int, double>();
        /// <summary>Formats set on the whole sheet, which cells without their own take.</summary>
        internal readonly Dictionary<string, object> Defaults = new Dictionary<string, object>();
        internal readonly HashSet<int> HiddenRows = new HashSet<int>(), HiddenColumns = new HashSet<int>();
        internal string Password;

        internal Worksheet(Workbook book, string name)
        {
            Book = book;
            Name = name;
            Shapes = new Shapes(this);
            Hyperlinks = new Hyperlinks(this);
            PageSetup = new PageSetup();
        }

        internal Workbook Book;
        public Application Application => Book.Application;
        public Workbook Parent => Book;
        public string Name { get; set; }
        public int Index => Book.Worksheets.Items.IndexOf(this) + 1;
        public XlSheetVisibility Visible { get; set; } = XlSheetVisibility.xlSheetVisible;
        public Shapes Shapes { get; }
        public Hyperlinks Hyperlinks { get; }
        public PageSetup PageSetup { get; }
        public Names Names => Book.Names;
        public double StandardWidth { get; set; } = 8.43;
        public double StandardHeight { get; set; } = 15;
        public bool ProtectContents { get; private set; }
        public bool ProtectDrawingObjects { get; private set; }
        public bool AutoFilterMode { get; set; }
        public AutoFilter AutoFilter => AutoFilterMode ? new AutoFilter { Range = UsedRange } : null;
        public bool FilterMode { get; private set; }
        public int EnableSelection { get; set; }
        public object Tab => null;

        public Range Cells => new Range(this, 1, 1, MaxRows, MaxColumns);
        public Range Rows => new Range(this, 1, 1, MaxRows, MaxColumns, RangeKind.Rows);
        public Range Columns => new Range(this, 1, 1, MaxRows, MaxColumns, RangeKind.Columns);

        /// <summary>The cells from A1... to the last one that holds anything (A1 alone on an empty sheet).</summary>
        public Range UsedRange
        {
            get
            {
                var keys = CellMap.Where(kv => kv.Value.Value != null || kv.Value.Formula != null).Select(kv => kv.Key).ToList();
                if (keys.Count == 0) return new Range(this, 1, 1, 1, 1);
                return new Range(this, keys.Min(k => (int)(k / MaxColumns)) + 1, keys.Min(k => (int)(k % MaxColumns)) + 1,
                    keys.Max(k => (int)(k / MaxColumns)) + 1, keys.Max(k => (int)(k % MaxColumns)) + 1);
            }
        }

        /// <summary>A range by address ("A1", "$A$1:B2", "A:C", "2:3", "Sheet1!A1"), by workbook name, or between two ranges.</summary>
        public Range Range(object Cell1, object Cell2 = null)
        {
            var a = Cell1 as Range ?? RangeAddress.Parse(this, Cell1.ToString());
            if (Cell2 == null) return a;
            var b = Cell2 as Range ?? RangeAddress.Parse(this, Cell2.ToString());
            return new Range(this, Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2));
        }

        public ChartObjects ChartObjects(object Index = null) => new ChartObjects();

        internal Cell GetCell(int r, int c, bool create)
        {
            long key = (long)(r - 1) * MaxColumns + (c - 1);
            if (!CellMap.TryGetValue(key, out var cell) && create) CellMap[key] = cell = new Cell();
            return cell;
        }

        internal int[] MergeAt(int r, int c) => Merges.FirstOrDefault(m => r >= m[0] && r <= m[2] && c >= m[1] && c <= m[3]);

        /// <summary>Makes the sheet its workbook's active sheet (raising SheetActivate), with A1 selected the first time.</summary>
        public void Activate()
        {
            Book.Activate();
            if (Book.Active == this) return;
            Book.Active = this;
            Book.Window.Selection = Book.Window.ActiveCell = new Range(this, 1, 1, 1, 1);
            Application.OnSheetActivate(this);
        }

        public void Select(object Replace = null) => Activate();

        public void Delete()
        {
            if (Book.Worksheets.Count == 1) throw new COMException("A workbook must contain at least one visible worksheet.");
            int i = Book.Worksheets.Items.IndexOf(this);
            Book.Worksheets.Items.Remove(this);
            if (Book.Active == this) Book.Worksheets.Items[Math.Max(0, i - 1)].Activate();
        }

        public void Protect(object Password = null, object DrawingObjects = null, object Contents = null, object Scenarios = null,
            object UserInterfaceOnly = null, object AllowFormattingCells = null, object AllowFormattingColumns = null,
            object AllowFormattingRows = null, object AllowInsertingColumns = null, object AllowInsertingRows = null,
            object AllowInsertingHyperlinks = null, object AllowDeletingColumns = null, object AllowDeletingRows = null,
            object AllowSorting = null, object AllowFiltering = null, object AllowUsingPivotTables = null)
        {
            this.Password = Password?.ToString() ?? "";
            ProtectContents = Contents == null || Convert.ToBoolean(Contents);
            ProtectDrawingObjects = DrawingObjects == null || Convert.ToBoolean(DrawingObjects);
        }

        public void Unprotect(object Password = null)
        {
            if ((this.Password ?? "") != (Password?.ToString() ?? "")) throw new COMException("The password you supplied is not correct.");
            ProtectContents = ProtectDrawingObjects = false;
        }

        /// <summary>Refused on a protected sheet where the cell is locked, as the host refuses a user's edit.</summary>
        internal void CheckEditable(Range r)
        {
            if (ProtectContents && r.CellList.Any(c => !Equals(c.Locked, false)))
                throw new COMException("The cell or chart that you are trying to change is protected and therefore read-only.");
        }

        public void PrintOut(object From = null, object To = null, object Copies = null, object Preview = null, object ActivePrinter = null)
            => Book.PrintOut(From, To, Copies, Preview, ActivePrinter);

        public void ShowAllData() { FilterMode = false; HiddenRows.Clear(); }

        /// <summary>Copies the sheet with its cells before or after another sheet (at the end when neither is given).</summary>
        public void Copy(object Before = null, object After = null)
        {
            var copy = new Worksheet(Book, Name + " (2)");
            foreach (var kv in CellMap)
            {
                var c = new Cell { Value = kv.Value.Value, Formula = kv.Value.Formula };
                foreach (var f in kv.Value.Format) c.Format[f.Key] = f.Value;
                copy.CellMap[kv.Key] = c;
            }
            copy.Merges.AddRange(Merges.Select(m => (int[])m.Clone()));
            foreach (var kv in Defaults) copy.Defaults[kv.Key] = kv.Value;
            foreach (var kv in RowHeights) copy.RowHeights[kv.Key] = kv.Value;
            foreach (var kv in ColumnWidths) copy.ColumnWidths[kv.Key] = kv.Value;
            var items = Book.Worksheets.Items;
            int at = Before is Worksheet b ? items.IndexOf(b) : After is Worksheet a ? items.IndexOf(a) + 1 : items.Count;
            items.Insert(at, copy);
            copy.Activate();
        }
    }

    public class AutoFilter
    {
        public Range Range { get; internal set; }
    }

    /// <summary>Page settings the client reads and writes before printing.</summary>
    public class PageSetup
    {
        public string PrintArea { get; set; } = "";
        public string PrintTitleRows { get; set; } = "";
        public string PrintTitleColumns { get; set; } = "";
        public int Orientation { get; set; } = 1;
        public int PaperSize { get; set; } = 9;
        public object Zoom { get; set; } = 100;
        public object FitToPagesWide { get; set; } = 1;
        public object FitToPagesTall { get; set; } = 1;
        public double LeftMargin { get; set; } = 51;
        public double RightMargin { get; set; } = 51;
        public double TopMargin { get; set; } = 54;
        public double BottomMargin { get; set; } = 54;
        public double HeaderMargin { get; set; } = 22;
        public double FooterMargin { get; set; } = 22;
        public string LeftHeader { get; set; } = "";
        public string CenterHeader { get; set; } = "";
        public string RightHeader { get; set; } = "";
        public string LeftFooter { get; set; } = "";
        public string CenterFooter { get; set; } = "";
        public string RightFooter { get; set; } = "";
        public bool CenterHorizontally { get; set; }
        public bool CenterVertically { get; set; }
        public bool PrintGridlines { get; set; }
        public bool BlackAndWhite { get; set; }
    }
}
