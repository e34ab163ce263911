// Stand-in for Spire.Pdf (not served): PDF documents written and read with PDFsharp, with the members the project calls.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using PdfSharp.Drawing;
using PdfSharp.Pdf.IO;
using Spire.Pdf.Graphics;

namespace Spire.Pdf
{
    public enum PdfImageType { Bitmap, Metafile }

    public class PdfDocument
    {
        internal readonly PdfSharp.Pdf.PdfDocument Doc;

        public PdfDocument() { Doc = new PdfSharp.Pdf.PdfDocument(); Pages = new PdfPageCollection(this); }

        public PdfDocument(string fileName)
        {
            Doc = PdfReader.Open(fileName, PdfDocumentOpenMode.Import);
            Pages = new PdfPageCollection(this);
        }

        public PdfPageCollection Pages { get; }

        public void SaveToFile(string fileName)
        {
            foreach (var p in Pages.List) p.Canvas.Flush();
            Doc.Save(fileName);
        }

        public void Close()
        {
            foreach (var p in Pages.List) p.Canvas.Flush();
            Doc.Close();
        }

        /// <summary>Renders a page (0-based) at the given dpi: a white page with the images the page places.</summary>
        public Image SaveAsImage(int pageIndex, PdfImageType type, int dpiX, int dpiY)
        {
            return PdfPageRenderer.Render(Doc.Pages[pageIndex], dpiX, dpiY);
        }
    }

    public class PdfPageCollection
    {
        readonly PdfDocument owner;
        internal readonly List<PdfPageBase> List = new List<PdfPageBase>();

        internal PdfPageCollection(PdfDocument owner)
        {
            this.owner = owner;
            foreach (var p in owner.Doc.Pages) List.Add(new PdfPageBase(p));
        }

        public int Count { get { return List.Count; } }
        public PdfPageBase this[int index] { get { return List[index]; } }

        public PdfPageBase Add(SizeF size)
        {
            var p = owner.Doc.AddPage();
            p.Width = XUnit.FromPoint(size.Width);
            p.Height = XUnit.FromPoint(size.Height);
            var page = new PdfPageBase(p);
            List.Add(page);
            return page;
        }
    }

    public class PdfPageBase
    {
        internal readonly PdfSharp.Pdf.PdfPage Page;
        internal PdfPageBase(PdfSharp.Pdf.PdfPage page) { Page = page; Canvas = new PdfCanvas(page); }
        public PdfCanvas Canvas { get; }
    }
}

namespace Spire.Pdf.Graphics
{
    public class PdfImage
    {
        internal readonly XImage Image;
        PdfImage(XImage image) { Image = image; }

        public static PdfImage FromStream(Stream stream) { return new PdfImage(XImage.FromStream(stream)); }
        public int Width { get { return Image.PixelWidth; } }
        public int Height { get { return Image.PixelHeight; } }
    }

    public class PdfCanvas
    {
        readonly PdfSharp.Pdf.PdfPage page;
        XGraphics gfx;
        internal PdfCanvas(PdfSharp.Pdf.PdfPage page) { this.page = page; }

        public void DrawImage(PdfImage image, float x, float y, float width, float height)
        {
            if (gfx == null) gfx = XGraphics.FromPdfPage(page);
            gfx.DrawImage(image.Image, x, y, width, height);
        }

        internal void Flush()
        {
            gfx?.Dispose();
            gfx = null;
        }
    }
}
