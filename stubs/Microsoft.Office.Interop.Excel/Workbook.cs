// Stand-in for the spreadsheet host's workbooks (Microsoft.Office.Interop.Excel, no host here): workbooks kept in
// memory, opened from and saved to .xlsx/.xls files through NPOI (XlsxFile.cs).
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    public class Workbooks : IEnumerable
    {
        private readonly Application m_app;
        private readonly List<Workbook> m_items = new List<Workbook>();
        private int m_newCount;
        internal Workbooks(Application app) { m_app = app; }
        public Application Application => m_app;
        public int Count => m_items.Count;
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public Workbook this[object Index] => Index is string s
            ? m_items.FirstOrDefault(b => string.Equals(b.Name, s, StringComparison.OrdinalIgnoreCase) || string.Equals(b.FullName, s, StringComparison.OrdinalIgnoreCase))
                ?? throw new COMException("Workbook not found: " + s)
            : m_items[Convert.ToInt32(Index) - 1];
        public Workbook Item(object Index) => this[Index];
        public IEnumerator GetEnumerator() => m_items.GetEnumerator();

        /// <summary>A new workbook with one sheet, or a copy of the template file given.</summary>
        public Workbook Add(object Template = null)
        {
            var wb = new Workbook(m_app, "Book" + ++m_newCount);
            if (Template is string path && path != "") XlsxFile.Read(wb, path);
            else wb.Worksheets.AddNamed("Sheet1");
            return Register(wb, true);
        }

        public Workbook Open(string Filename, object UpdateLinks = null, object ReadOnly = null, object Format = null, object Password = null,
            object WriteResPassword = null, object IgnoreReadOnlyRecommended = null, object Origin = null, object Delimiter = null,
            object Editable = null, object Notify = null, object Converter = null, object AddToMru = null, object Local = null, object CorruptLoad = null)
        {
            // A rooted path keeps the name it was opened by (as a Windows path is its own full name).
            var full = System.IO.Path.IsPathRooted(Filename) ? Filename : System.IO.Path.GetFullPath(Filename);
            if (!File.Exists(full)) throw new COMException("The file could not be found: " + full);
            var open = m_items.FirstOrDefault(b => string.Equals(b.FullName, full, StringComparison.OrdinalIgnoreCase));
            if (open != null) { open.Activate(); return open; }
            var wb = new Workbook(m_app, System.IO.Path.GetFileName(full)) { FullName = full, ReadOnly = ReadOnly != null && Convert.ToBoolean(ReadOnly) };
            XlsxFile.Read(wb, full);
            wb.Saved = true;
            return Register(wb, false);
        }

        private Workbook Register(Workbook wb, bool isNew)
        {
            m_items.Add(wb);
            m_app.OnWorkbookOpen(wb, isNew);
            wb.Activate();
            return wb;
        }

        internal void Remove(Workbook wb)
        {
            m_items.Remove(wb);
            if (m_app.ActiveWorkbook == wb) m_app.ActiveWorkbook = m_items.LastOrDefault();
        }

        public void Close()
        {
            foreach (var wb in m_items.ToList()) wb.Close();
        }
    }

    public interface _Workbook
    {
        void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null);
    }

    public class Workbook : _Workbook
    {
        internal Workbook(Application app, string name)
        {
            Application = app;
            Name = name;
            FullName = name;
            Worksheets = new Sheets(this);
            Names = new Names(this);
            Window = new Window(this);
        }

        public Application Application { get; }
        public object Parent => Application;
        public string Name { get; private set; }
        public string FullName { get; internal set; }
        public string Path => System.IO.Path.IsPathRooted(FullName) ? System.IO.Path.GetDirectoryName(FullName) : "";
        public Sheets Worksheets { get; }
        public Sheets Sheets => Worksheets;
        public Names Names { get; }
        public Window Window { get; }
        public Windows Windows => new Windows(new[] { Window });
        public bool Saved { get; set; }
        public bool ReadOnly { get; internal set; }
        public int FileFormat { get; private set; } = 51;
        public bool ProtectStructure { get; private set; }
        public bool ProtectWindows { get; private set; }
        internal string Password;
        public object Title { get; set; } = "";
        internal Worksheet Active;
        public object ActiveSheet => Active;
        public bool IsClosed { get; private set; }

        public void Activate()
        {
            if (Application.ActiveWorkbook == this) return;
            Application.ActiveWorkbook = this;
            if (Window.Selection == null && Active != null) Window.Selection = Window.ActiveCell = new Range(Active, 1, 1, 1, 1);
            Application.OnWorkbookActivate(this);
        }

        public void Save()
        {
            if (Application.OnBeforeSave(this, false)) return;
            XlsxFile.Write(this, FullName);
            Saved = true;
        }

        public void SaveAs(object Filename = null, object FileFormat = null, object Password = null, object WriteResPassword = null,
            object ReadOnlyRecommended = null, object CreateBackup = null, object AccessMode = null, object ConflictResolution = null,
            object AddToMru = null, object TextCodepage = null, object TextVisualLayout = null, object Local = null)
        {
            if (Application.OnBeforeSave(this, false)) return;
            var full = System.IO.Path.GetFullPath(Filename.ToString());
            XlsxFile.Write(this, full);
            FullName = full;
            Name = System.IO.Path.GetFileName(full);
            if (FileFormat != null) this.FileFormat = Convert.ToInt32(FileFormat);
            ReadOnly = false;
            Saved = true;
        }

        public void SaveCopyAs(object Filename = null) => XlsxFile.Write(this, System.IO.Path.GetFullPath(Filename.ToString()));

        /// <summary>Closes unless a BeforeClose handler cancels; SaveChanges True saves first (to Filename when given).</summary>
        public void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null)
        {
            if (IsClosed || Application.OnBeforeClose(this)) return;
            if (SaveChanges != null && Convert.ToBoolean(SaveChanges))
            {
                if (Filename != null) SaveAs(Filename); else Save();
            }
            IsClosed = true;
            Application.Workbooks.Remove(this);
        }

        public void Protect(object Password = null, object Structure = null, object Windows = null)
        {
            this.Password = Password?.ToString() ?? "";
            ProtectStructure = Structure == null || Convert.ToBoolean(Structure);
            ProtectWindows = Windows != null && Convert.ToBoolean(Windows);
        }

        public void Unprotect(object Password = null)
        {
            if ((this.Password ?? "") != (Password?.ToString() ?? "")) throw new COMException("The password you supplied is not correct.");
            ProtectStructure = ProtectWindows = false;
        }

        /// <summary>Printing: the add-in may cancel it in BeforePrint; there is no printer behind the host.</summary>
        public void PrintOut(object From = null, object To = null, object Copies = null, object Preview = null, object ActivePrinter = null,
            object PrintToFile = null, object Collate = null, object PrToFileName = null, object IgnorePrintAreas = null)
        {
            if (Application.OnBeforePrint(this)) return;
            PrintCount++;
        }

        public void PrintPreview(object EnableChanges = null) => PrintOut();

        /// <summary>How many times the workbook went to the (absent) printer.</summary>
        public int PrintCount { get; private set; }
    }

    public class Sheets : IEnumerable
    {
        private readonly Workbook m_book;
        internal readonly List<Worksheet> Items = new List<Worksheet>();
        internal Sheets(Workbook book) { m_book = book; }
        public Application Application => m_book.Application;
        public object Parent => m_book;
        public int Count => Items.Count;
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public object this[object Index] => Index is string s
            ? Items.FirstOrDefault(w => string.Equals(w.Name, s, StringComparison.OrdinalIgnoreCase)) ?? throw new COMException("Sheet not found: " + s)
            : (object)Items[Convert.ToInt32(Index) - 1];
        public object Item(object Index) => this[Index];
        public IEnumerator GetEnumerator() => Items.GetEnumerator();

        /// <summary>Inserts a sheet before Before, after After, or before the active sheet, and activates it.</summary>
        public object Add(object Before = null, object After = null, object Count = null, object Type = null)
        {
            Worksheet last = null;
            for (int i = 0; i < (Count == null ? 1 : Convert.ToInt32(Count)); i++)
            {
                var n = 1;
                while (Items.Any(w => string.Equals(w.Name, "Sheet" + n, StringComparison.OrdinalIgnoreCase))) n++;
                last = new Worksheet(m_book, "Sheet" + n);
                int at = Before is Worksheet b ? Items.IndexOf(b) : After is Worksheet a ? Items.IndexOf(a) + 1
                    : m_book.Active != null ? Items.IndexOf(m_book.Active) : Items.Count;
                Items.Insert(at, last);
            }
            last.Activate();
            return last;
        }

        internal Worksheet AddNamed(string name)
        {
            var sh = new Worksheet(m_book, name);
            Items.Add(sh);
            if (m_book.Active == null) m_book.Active = sh;
            return sh;
        }
    }
}
