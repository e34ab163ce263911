// Stand-in for Spire.Xls's picture classes (not served): the pictures NPOI finds on a sheet's drawing.
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using NPOI.SS.UserModel;
using Spire.Xls.Core.Spreadsheet.Shapes;

namespace Spire.Xls.Core.Spreadsheet.Shapes
{
    public class XlsShape
    {
        internal IPicture Pic;
        internal ISheet Sheet;
        public string Name { get; set; }
        public int TopRow { get { return Pic.ClientAnchor.Row1 + 1; } }
        public int LeftColumn { get { return Pic.ClientAnchor.Col1 + 1; } }
        public int BottomRow { get { return Pic.ClientAnchor.Row2 + 1; } }
        public int RightColumn { get { return Pic.ClientAnchor.Col2 + 1; } }
        /// <summary>Offsets inside the anchor cell, in pixels.</summary>
        public int TopRowOffset { get { return Pic.ClientAnchor.Dy1 / NPOI.Util.Units.EMU_PER_PIXEL; } }
        public int LeftColumnOffset { get { return Pic.ClientAnchor.Dx1 / NPOI.Util.Units.EMU_PER_PIXEL; } }

        /// <summary>Position and size in pixels.</summary>
        public int Left { get { int x = 0; for (int c = 0; c < Pic.ClientAnchor.Col1; c++) x += (int)Sheet.GetColumnWidthInPixels(c); return x + LeftColumnOffset; } }
        public int Top { get { double y = 0; for (int r = 0; r < Pic.ClientAnchor.Row1; r++) y += RowPx(r); return (int)y + TopRowOffset; } }
        public int Width { get { return Picture.Width; } }
        public int Height { get { return Picture.Height; } }

        double RowPx(int r) { var row = Sheet.GetRow(r); return (row != null ? row.HeightInPoints : Sheet.DefaultRowHeightInPoints) * 96 / 72; }

        Image image;
        public Image Picture { get { return image ?? (image = Image.FromStream(new MemoryStream(Pic.PictureData.Data))); } }
    }

    public class XlsBitmapShape : XlsShape
    {
        public ExcelShapeType ShapeType { get { return ExcelShapeType.Picture; } }
    }
}

namespace Spire.Xls
{
    public class ExcelPicture : XlsBitmapShape
    {
        /// <summary>Writes the picture's bytes to a file.</summary>
        public void SaveToImage(string fileName) { File.WriteAllBytes(fileName, Pic.PictureData.Data); }
    }
}

namespace Spire.Xls.Collections
{
    public class PicturesCollection : IEnumerable
    {
        readonly List<ExcelPicture> list = new List<ExcelPicture>();

        internal PicturesCollection(ISheet sheet)
        {
            if (!(sheet.DrawingPatriarch is IDrawing<IShape> drawing)) return;
            int n = 0;
            foreach (var shape in drawing)
                if (shape is IPicture pic) list.Add(new ExcelPicture { Pic = pic, Sheet = sheet, Name = "Picture " + (++n) });
        }

        public int Count { get { return list.Count; } }
        public ExcelPicture this[int index] { get { return list[index]; } }
        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }
}
