// Stand-in for the spreadsheet host's names, shapes, pictures and hyperlinks (Microsoft.Office.Interop.Excel, no
// host here): lists kept with the workbook or sheet; a picture keeps the file it was inserted from.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Excel
{
    public class Names : IEnumerable
    {
        private readonly Workbook m_book;
        private readonly List<Name> m_items = new List<Name>();
        internal Names(Workbook book) { m_book = book; }
        public object Parent => m_book;
        public int Count => m_items.Count;
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public Name this[object Index] => Item(Index);
        public Name Item(object Index = null, object IndexLocal = null, object RefersTo = null) => Index is string s
            ? Find(s) ?? throw new System.Runtime.InteropServices.COMException("Name not found: " + s)
            : m_items[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => m_items.ToList().GetEnumerator();
        internal Name Find(string name) => m_items.FirstOrDefault(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase));

        /// <summary>Defines (or redefines) a name for a range or a "=Sheet!$A$1" reference.</summary>
        public Name Add(object Name = null, object RefersTo = null, object Visible = null, object MacroType = null, object ShortcutKey = null,
            object Category = null, object NameLocal = null, object RefersToLocal = null, object CategoryLocal = null, object RefersToR1C1 = null, object RefersToR1C1Local = null)
        {
            var key = (Name ?? NameLocal).ToString();
            m_items.RemoveAll(n => string.Equals(n.Name, key, StringComparison.OrdinalIgnoreCase));
            var range = (RefersTo ?? RefersToLocal) as Range ?? RangeAddress.Parse((Worksheet)m_book.ActiveSheet ?? m_book.Worksheets.Items[0], (RefersTo ?? RefersToLocal).ToString().TrimStart('='));
            var n = new Name(this, key, range) { Visible = Visible == null || Convert.ToBoolean(Visible) };
            m_items.Add(n);
            return n;
        }

        internal void Remove(Name n) => m_items.Remove(n);
    }

    /// <summary>Holds the member that shares the class's name, which C# keeps off the class itself.</summary>
    public abstract class _Name
    {
        public string Name { get; set; }
    }

    public class Name : _Name
    {
        private readonly Names m_names;
        private Range m_range;
        internal Name(Names names, string name, Range range) { m_names = names; Name = name; m_range = range; }
        public string NameLocal => Name;
        public bool Visible { get; set; }
        public object RefersToRange { get => m_range; internal set => m_range = (Range)value; }
        public string RefersTo => "=" + m_range.Sheet.Name + "!" + m_range.Address();
        public string RefersToR1C1 => "=" + m_range.Sheet.Name + "!" + m_range.Address(ReferenceStyle: XlReferenceStyle.xlR1C1);
        public object Parent => m_range.Sheet.Book;
        public void Delete() => m_names.Remove(this);
    }

    public class Shapes : IEnumerable
    {
        private readonly Worksheet m_sheet;
        internal readonly List<Shape> Items = new List<Shape>();
        private int m_nextId = 1;
        internal Shapes(Worksheet sheet) { m_sheet = sheet; }
        public object Parent => m_sheet;
        public int Count => Items.Count;
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public Shape this[object Index] => Item(Index);
        public Shape Item(object Index) => Index is string s
            ? Items.FirstOrDefault(x => string.Equals(x.Name, s, StringComparison.OrdinalIgnoreCase)) ?? throw new System.Runtime.InteropServices.COMException("Shape not found: " + s)
            : Items[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();

        /// <summary>A picture from a file, at a position in points; a width or height of -1 keeps the image's own size.</summary>
        public Shape AddPicture(string Filename, MsoTriState LinkToFile, MsoTriState SaveWithDocument, float Left, float Top, float Width, float Height)
        {
            if (!System.IO.File.Exists(Filename)) throw new System.Runtime.InteropServices.COMException("The picture file was not found: " + Filename);
            if (Width < 0 || Height < 0)
                using (var img = System.Drawing.Image.FromFile(Filename))
                {
                    if (Width < 0) Width = img.Width * 72f / img.HorizontalResolution;
                    if (Height < 0) Height = img.Height * 72f / img.VerticalResolution;
                }
            return Add(MsoShapeType.msoPicture, "Picture", Left, Top, Width, Height, Filename);
        }

        public Shape AddTextbox(int Orientation, float Left, float Top, float Width, float Height)
            => Add(MsoShapeType.msoTextBox, "TextBox", Left, Top, Width, Height, null);

        internal Shape Add(MsoShapeType type, string kind, float left, float top, float width, float height, string file)
        {
            var id = m_nextId++;
            var shp = new Shape(m_sheet, id, kind + " " + id, type) { Left = left, Top = top, Width = width, Height = height, FileName = file };
            Items.Add(shp);
            m_sheet.Book.Saved = false;
            return shp;
        }
    }

    public class Shape
    {
        private readonly Worksheet m_sheet;
        internal Shape(Worksheet sheet, int id, string name, MsoShapeType type) { m_sheet = sheet; ID = id; Name = name; Type = type; }
        public object Parent => m_sheet;
        public int ID { get; }
        public string Name { get; set; }
        public MsoShapeType Type { get; }
        public float Left { get; set; }
        public float Top { get; set; }
        public float Width { get; set; }
        public float Height { get; set; }
        public bool Visible { get; set; } = true;
        public string AlternativeText { get; set; } = "";
        public string Title { get; set; } = "";
        public string OnAction { get; set; } = "";
        public int Placement { get; set; } = 2;
        public int ZOrderPosition => m_sheet.Shapes.Items.IndexOf(this) + 1;
        public int LockAspectRatio { get; set; } = -1;
        /// <summary>The picture file the shape shows.</summary>
        public string FileName { get; internal set; }
        public Range TopLeftCell => CellAt(Left, Top);
        public Range BottomRightCell => CellAt(Left + Width, Top + Height);

        private Range CellAt(double x, double y)
        {
            int r = 1, c = 1;
            for (double at = Range.RowPoints(m_sheet, 1); at <= y && r < Worksheet.MaxRows; at += Range.RowPoints(m_sheet, ++r)) { }
            for (double at = Range.ColumnPoints(m_sheet, 1); at <= x && c < Worksheet.MaxColumns; at += Range.ColumnPoints(m_sheet, ++c)) { }
            return new Range(m_sheet, r, c, r, c);
        }

        public void Delete() => m_sheet.Shapes.Items.Remove(this);
        public void Select(object Replace = null) => m_sheet.Activate();
    }

    public class Hyperlinks : IEnumerable
    {
        private readonly Worksheet m_sheet;
        private readonly Range m_within;
        internal readonly List<Hyperlink> Items;
        internal Hyperlinks(Worksheet sheet) { m_sheet = sheet; Items = new List<Hyperlink>(); }
        internal Hyperlinks(Worksheet sheet, Range within) { m_sheet = sheet; m_within = within; Items = sheet.Hyperlinks.Items; }
        private IEnumerable<Hyperlink> Visible => m_within == null ? Items : Items.Where(h => m_sheet.Application.Intersect(h.Range, m_within) != null);
        public int Count => Visible.Count();
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public Hyperlink this[object Index] => Visible.ElementAt(Convert.ToInt32(Index) - 1);
        public Hyperlink Item(object Index) => this[Index];
        public IEnumerator GetEnumerator() => Visible.ToList().GetEnumerator();

        /// <summary>A link on a cell (replacing the cell's link), its text shown in the cell.</summary>
        public Hyperlink Add(object Anchor, string Address, object SubAddress = null, object ScreenTip = null, object TextToDisplay = null)
        {
            var cell = (Range)Anchor;
            Items.RemoveAll(h => h.Range.R1 == cell.R1 && h.Range.C1 == cell.C1);
            var link = new Hyperlink(cell) { Address = Address, SubAddress = Convert.ToString(SubAddress ?? ""), ScreenTip = Convert.ToString(ScreenTip ?? "") };
            Items.Add(link);
            cell.Value = TextToDisplay ?? (cell.Value ?? Address);
            return link;
        }

        public void Delete() => Items.RemoveAll(h => Visible.Contains(h));
    }

    public class Hyperlink
    {
        internal Hyperlink(Range range) { Range = range; }
        public Range Range { get; internal set; }
        public object Parent => Range;
        public string Address { get; set; }
        public string SubAddress { get; set; }
        public string ScreenTip { get; set; }
        public string Name => Address;
        public string TextToDisplay { get => Convert.ToString(Range.Value); set => Range.Value = value; }
        public void Delete() => Range.Sheet.Hyperlinks.Items.Remove(this);
        /// <summary>A user follows the link: the host raises SheetFollowHyperlink.</summary>
        public void Follow(object NewWindow = null, object AddHistory = null, object ExtraInfo = null, object Method = null, object HeaderInfo = null)
            => Range.Application.OnFollowHyperlink(this);
    }
}
