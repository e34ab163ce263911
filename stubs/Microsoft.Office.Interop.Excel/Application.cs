// Stand-in for the spreadsheet host (Excel), which can't be had here: an in-memory application with workbooks,
// windows, add-ins and the events the Excel client handles, raised by the calls that cause them. VB's
// CreateObject("Excel.Application") finds it by its ProgId.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using Microsoft.Win32;

namespace Microsoft.Office.Interop.Excel
{
    public delegate void SheetEventHandler(object Sh);
    public delegate void SheetRangeEventHandler(object Sh, Range Target);
    public delegate void SheetRangeCancelEventHandler(object Sh, Range Target, ref bool Cancel);
    public delegate void SheetHyperlinkEventHandler(object Sh, Hyperlink Target);
    public delegate void WorkbookEventHandler(Workbook Wb);
    public delegate void WorkbookCancelEventHandler(Workbook Wb, ref bool Cancel);
    public delegate void WorkbookBeforeSaveEventHandler(Workbook Wb, bool SaveAsUI, ref bool Cancel);

    /// <summary>Holds the member that shares the class's name, which C# keeps off the class itself.</summary>
    public abstract class _Application
    {
        public Application Application => (Application)this;
    }

    [ComVisible(true), ProgId("Excel.Application")]
    public class Application : _Application
    {
        private static int s_nextHwnd = 0x10000;

        public Application()
        {
            Workbooks = new Workbooks(this);
            COMAddIns = new COMAddIns(this);
            Hwnd = s_nextHwnd++;
            LoadRegisteredAddIns();
        }

        /// <summary>As the host does at start: each add-in registered under ...\Office\Excel\Addins with LoadBehavior 3.</summary>
        private void LoadRegisteredAddIns()
        {
            foreach (var root in new[] { Registry.CurrentUser, Registry.LocalMachine })
            {
                using (var key = root.OpenSubKey(@"Software\Microsoft\Office\Excel\Addins"))
                {
                    if (key == null) continue;
                    foreach (var progId in key.GetSubKeyNames())
                    {
                        using (var sub = key.OpenSubKey(progId))
                            if (Convert.ToInt32(sub.GetValue("LoadBehavior", 0)) != 3) continue;
                        if (COMAddIns.Cast<COMAddIn>().Any(a => string.Equals(a.ProgId, progId, StringComparison.OrdinalIgnoreCase))) continue;
                        try { COMAddIns.Add(progId); }
                        catch (Exception ex) { StartupErrors.Add(progId + ": " + ex.Message); }
                    }
                }
            }
        }

        /// <summary>Add-ins that failed to load at start, as the host would report them.</summary>
        public List<string> StartupErrors { get; } = new List<string>();

        public Application Parent => this;
        public Workbooks Workbooks { get; }
        public COMAddIns COMAddIns { get; }
        public CommandBars CommandBars { get; } = new CommandBars();
        public string Version => "16.0";
        public string Build => "0";
        public string Name => "Microsoft Excel";
        public int Hwnd { get; }
        public bool Visible { get; set; }
        public bool UserControl { get; set; }
        public int WindowState { get; set; } = -4143;
        public bool ScreenUpdating { get; set; } = true;
        public bool DisplayAlerts { get; set; } = true;
        public bool EnableEvents { get; set; } = true;
        public bool Interactive { get; set; } = true;
        public bool DisplayFormulaBar { get; set; } = true;
        public int Calculation { get; set; } = -4105;
        public XlReferenceStyle ReferenceStyle { get; set; } = XlReferenceStyle.xlA1;
        public string StandardFont { get; set; } = "Calibri";
        public double StandardFontSize { get; set; } = 11;
        public object Caption { get; set; } = "Excel";
        public object StatusBar { get; set; } = false;
        public object CutCopyMode { get; set; } = false;
        public int Cursor { get; set; } = -4143;
        public string UserName { get; set; } = Environment.UserName;
        public string Path => AppDomain.CurrentDomain.BaseDirectory;
        public string StartupPath => Path;
        public string DefaultFilePath { get; set; } = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
        /// <summary>Keys bound with OnKey, to the macro names the add-in gave.</summary>
        public Dictionary<string, string> KeyBindings { get; } = new Dictionary<string, string>();

        public Workbook ActiveWorkbook { get; internal set; }
        public object ActiveSheet => ActiveWorkbook?.ActiveSheet;
        public Window ActiveWindow => ActiveWorkbook?.Window;
        public Range ActiveCell => ActiveWindow?.ActiveCell;
        public object Selection => ActiveWindow?.Selection;
        public Windows Windows => new Windows(Workbooks.Cast<Workbook>().Select(b => b.Window));
        public Sheets Worksheets => ActiveWorkbook?.Worksheets;
        public Sheets Sheets => ActiveWorkbook?.Sheets;
        public Names Names => ActiveWorkbook?.Names;
        public Range Cells => ((Worksheet)ActiveSheet).Cells;
        public Range Rows => ((Worksheet)ActiveSheet).Rows;
        public Range Columns => ((Worksheet)ActiveSheet).Columns;
        public Range Range(object Cell1, object Cell2 = null) => ((Worksheet)ActiveSheet).Range(Cell1, Cell2);

        public void OnKey(string Key, object Procedure = null)
        {
            if (Procedure == null) KeyBindings.Remove(Key); else KeyBindings[Key] = Procedure.ToString();
        }

        public Range Intersect(Range Arg1, Range Arg2)
        {
            if (Arg1.Sheet != Arg2.Sheet) return null;
            int r1 = Math.Max(Arg1.R1, Arg2.R1), c1 = Math.Max(Arg1.C1, Arg2.C1), r2 = Math.Min(Arg1.R2, Arg2.R2), c2 = Math.Min(Arg1.C2, Arg2.C2);
            return r1 > r2 || c1 > c2 ? null : new Range(Arg1.Sheet, r1, c1, r2, c2);
        }

        /// <summary>The host's help window; the stand-in host has no help content to show.</summary>
        public void Help(object HelpFile = null, object HelpContextID = null) { }

        /// <summary>The host closes: add-ins are disconnected and the workbooks closed without saving.</summary>
        public void Quit()
        {
            COMAddIns.DisconnectAll();
            foreach (var wb in Workbooks.Cast<Workbook>().ToList()) Workbooks.Remove(wb);
        }

        public event SheetEventHandler SheetActivate;
        public event SheetRangeCancelEventHandler SheetBeforeDoubleClick;
        public event SheetRangeCancelEventHandler SheetBeforeRightClick;
        public event SheetRangeEventHandler SheetChange;
        public event SheetHyperlinkEventHandler SheetFollowHyperlink;
        public event SheetRangeEventHandler SheetSelectionChange;
        public event WorkbookEventHandler WorkbookActivate;
        public event WorkbookEventHandler WorkbookOpen;
        public event WorkbookEventHandler NewWorkbook;
        public event WorkbookCancelEventHandler WorkbookBeforeClose;
        public event WorkbookCancelEventHandler WorkbookBeforePrint;
        public event WorkbookBeforeSaveEventHandler WorkbookBeforeSave;

        internal void OnSheetActivate(Worksheet sh) { if (EnableEvents) SheetActivate?.Invoke(sh); }
        internal void OnSheetChange(Range target) { if (EnableEvents) SheetChange?.Invoke(target.Sheet, target); }
        internal void OnSelectionChange(Range target) { if (EnableEvents) SheetSelectionChange?.Invoke(target.Sheet, target); }
        internal void OnFollowHyperlink(Hyperlink link) { if (EnableEvents) SheetFollowHyperlink?.Invoke(link.Range.Sheet, link); }
        internal void OnWorkbookActivate(Workbook wb) { if (EnableEvents) WorkbookActivate?.Invoke(wb); }
        internal void OnWorkbookOpen(Workbook wb, bool isNew)
        {
            if (!EnableEvents) return;
            if (isNew) NewWorkbook?.Invoke(wb); else WorkbookOpen?.Invoke(wb);
        }
        internal bool OnBeforeClose(Workbook wb) { bool cancel = false; if (EnableEvents) WorkbookBeforeClose?.Invoke(wb, ref cancel); return cancel; }
        internal bool OnBeforePrint(Workbook wb) { bool cancel = false; if (EnableEvents) WorkbookBeforePrint?.Invoke(wb, ref cancel); return cancel; }
        internal bool OnBeforeSave(Workbook wb, bool saveAsUI) { bool cancel = false; if (EnableEvents) WorkbookBeforeSave?.Invoke(wb, saveAsUI, ref cancel); return cancel; }

        /// <summary>A user double-clicks a cell: the add-in may cancel the host's own edit.</summary>
        public bool DoubleClick(Range Target) { bool cancel = false; if (EnableEvents) SheetBeforeDoubleClick?.Invoke(Target.Sheet, Target, ref cancel); return cancel; }

        /// <summary>A user right-clicks a cell: the add-in may cancel the host's own menu.</summary>
        public bool RightClick(Range Target) { bool cancel = false; if (EnableEvents) SheetBeforeRightClick?.Invoke(Target.Sheet, Target, ref cancel); return cancel; }
    }

    public class Windows : IEnumerable
    {
        private readonly List<Window> m_items;
        internal Windows(IEnumerable<Window> items) { m_items = items.ToList(); }
        public int Count => m_items.Count;
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public Window this[object Index] => m_items[Convert.ToInt32(Index) - 1];
        public Window Item(object Index) => this[Index];
        public IEnumerator GetEnumerator() => m_items.GetEnumerator();
    }

    /// <summary>The window of a workbook: its selection and view settings.</summary>
    public class Window
    {
        private readonly Workbook m_book;
        internal Window(Workbook book) { m_book = book; }
        public Application Application => m_book.Application;
        public object Parent => m_book;
        public string Caption { get => m_book.Name; set { } }
        public XlWindowType Type => XlWindowType.xlWorkbook;
        public bool Visible { get; set; } = true;
        public int WindowState { get; set; } = -4143;
        public object Zoom { get; set; } = 100;
        public bool FreezePanes { get; set; }
        public int SplitRow { get; set; }
        public int SplitColumn { get; set; }
        public int ScrollRow { get; set; } = 1;
        public int ScrollColumn { get; set; } = 1;
        public bool DisplayZeros { get; set; } = true;
        public bool DisplayGridlines { get; set; } = true;
        public bool DisplayHeadings { get; set; } = true;
        public bool DisplayWorkbookTabs { get; set; } = true;
        public Range Selection { get; internal set; }
        public Range ActiveCell { get; internal set; }
        public object ActiveSheet => m_book.ActiveSheet;
        public void Activate() => m_book.Activate();
    }
}
