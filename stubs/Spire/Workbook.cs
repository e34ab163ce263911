// Stand-in for Spire.Xls's workbook (not served): an NPOI workbook with the members the project calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;

namespace Spire.Xls
{
    public enum FileFormat { Version97to2003, Version2016, PDF }
    public enum ExcelVersion { Version97to2003, Version2013, Version2016 }
    public enum ImageType { Bitmap, Metafile }

    public class ConverterSetting
    {
        public bool SheetFitToPage { get; set; }
    }

    public class Workbook : IDisposable
    {
        internal IWorkbook Book = new XSSFWorkbook();
        public WorksheetsCollection Worksheets { get; private set; }
        public ConverterSetting ConverterSetting { get; } = new ConverterSetting();

        public Workbook() { Worksheets = new WorksheetsCollection(this); }

        /// <summary>The workbook's defined names.</summary>
        public List<NamedRange> NameRanges
        {
            get
            {
                var names = new List<NamedRange>();
                for (int i = 0; i < Book.NumberOfNames; i++) names.Add(new NamedRange { Name = Book.GetNameAt(i).NameName });
                return names;
            }
        }

        public void LoadFromFile(string fileName)
        {
            using (var fs = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)) LoadFromStream(fs);
            this.fileName = fileName;
        }

        public void LoadFromStream(Stream stream)
        {
            var ms = new MemoryStream();
            stream.CopyTo(ms);
            ms.Position = 0;
            Book = WorkbookFactory.Create(ms);
            Worksheets = new WorksheetsCollection(this);
        }

        public Worksheet ActiveSheet
        {
            get { return Worksheets.Count == 0 ? null : Worksheets[Math.Min(Book.ActiveSheetIndex, Worksheets.Count - 1)]; }
        }

        public void SaveToFile(string fileName, ExcelVersion version)
        {
            bool xls = version == ExcelVersion.Version97to2003;
            IWorkbook target = xls == (Book is HSSFWorkbook) ? Book : Convert(Book, xls ? (IWorkbook)new HSSFWorkbook() : new XSSFWorkbook());
            var ms = new MemoryStream();
            target.Write(ms, true);
            File.WriteAllBytes(fileName, ms.ToArray());
        }

        public void SaveToFile(string fileName, FileFormat format)
        {
            switch (format)
            {
                case FileFormat.PDF:
                    PdfExport.Save(this, fileName);
                    break;
                case FileFormat.Version97to2003:
                    SaveToFile(fileName, ExcelVersion.Version97to2003);
                    break;
                default:
                    SaveToFile(fileName, ExcelVersion.Version2016);
                    break;
            }
        }

        /// <summary>Saves in the format that the file's extension names.</summary>
        public void SaveToFile(string fileName)
        {
            string ext = Path.GetExtension(fileName).ToLowerInvariant();
            SaveToFile(fileName, ext == ".pdf" ? FileFormat.PDF : ext == ".xls" ? FileFormat.Version97to2003 : FileFormat.Version2016);
        }

        /// <summary>Copies sheets, cell values and formulas, merges, widths and heights into a workbook of the other format.</summary>
        static IWorkbook Convert(IWorkbook from, IWorkbook to)
        {
            for (int i = 0; i < from.NumberOfSheets; i++)
            {
                var src = from.GetSheetAt(i);
                var dst = to.CreateSheet(src.SheetName);
                for (int m = 0; m < src.NumMergedRegions; m++) dst.AddMergedRegion(src.GetMergedRegion(m));
                foreach (IRow row in src)
                {
                    var r = dst.CreateRow(row.RowNum);
                    r.Height = row.Height;
                    foreach (var c in row)
                    {
                        dst.SetColumnWidth(c.ColumnIndex, src.GetColumnWidth(c.ColumnIndex));
                        var d = r.CreateCell(c.ColumnIndex);
                        switch (c.CellType)
                        {
                            case CellType.Numeric: d.SetCellValue(c.NumericCellValue); break;
                            case CellType.String: d.SetCellValue(c.StringCellValue); break;
                            case CellType.Boolean: d.SetCellValue(c.BooleanCellValue); break;
                            case CellType.Formula: d.SetCellFormula(c.CellFormula); break;
                        }
                    }
                }
            }
            to.SetActiveSheet(from.ActiveSheetIndex);
            return to;
        }

        string fileName;
        internal int MaxRows { get { return Book is HSSFWorkbook ? 65536 : 1048576; } }
        internal int MaxColumns { get { return Book is HSSFWorkbook ? 256 : 16384; } }

        public int ActiveSheetIndex { get { return Book.ActiveSheetIndex; } set { Book.SetActiveSheet(value); } }
        public ExcelVersion Version { get { return Book is HSSFWorkbook ? ExcelVersion.Version97to2003 : ExcelVersion.Version2016; } }
        public string DefaultFontName { get { return Book.GetFontAt(0).FontName; } }

        /// <summary>Writes the workbook back to the file it was loaded from.</summary>
        public void Save() { SaveToFile(fileName); }

        readonly Dictionary<ISheet, Collections.PicturesCollection> pictures = new Dictionary<ISheet, Collections.PicturesCollection>();
        internal Collections.PicturesCollection Pictures(ISheet sheet)
        {
            if (!pictures.TryGetValue(sheet, out var p)) pictures[sheet] = p = new Collections.PicturesCollection(sheet);
            return p;
        }

        public void Dispose() { Book?.Close(); }
    }

    public class NamedRange
    {
        public string Name { get; set; }
    }

    public class WorksheetsCollection : IEnumerable
    {
        readonly Workbook book;
        readonly List<Worksheet> sheets = new List<Worksheet>();

        internal WorksheetsCollection(Workbook book)
        {
            this.book = book;
            for (int i = 0; i < book.Book.NumberOfSheets; i++) sheets.Add(new Worksheet(book, book.Book.GetSheetAt(i)));
        }

        public int Count { get { return sheets.Count; } }
        public Worksheet this[int index] { get { return sheets[index]; } }
        /// <summary>The sheet of that name; null when there is none.</summary>
        public Worksheet this[string name] { get { int i = book.Book.GetSheetIndex(name); return i < 0 ? null : sheets[i]; } }

        public void RemoveAt(int index)
        {
            book.Book.RemoveSheetAt(index);
            sheets.RemoveAt(index);
        }

        public IEnumerator GetEnumerator() { return sheets.GetEnumerator(); }
    }
}
