// Part of the Spire stand-in: a workbook saved as PDF, each sheet drawn as a grid image over A4 pages (PDFsharp).
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using PdfSharp.Drawing;

namespace Spire.Xls
{
    internal static class PdfExport
    {
        const double PageWidth = 595, PageHeight = 842, Margin = 36;

        internal static void Save(Workbook book, string fileName)
        {
            var doc = new PdfSharp.Pdf.PdfDocument();
            foreach (Worksheet ws in book.Worksheets)
            {
                using (var bmp = SheetRenderer.Render(ws, 1, 1, 0, 0))
                {
                    double areaW = PageWidth - 2 * Margin, areaH = PageHeight - 2 * Margin;
                    double sheetW = bmp.Width * 72.0 / 96, sheetH = bmp.Height * 72.0 / 96;
                    double scale = book.ConverterSetting.SheetFitToPage ? Math.Min(1, Math.Min(areaW / sheetW, areaH / sheetH)) : 1;
                    // Without fitting, a sheet larger than the page is cut into page-sized tiles, across and then down.
                    int tileW = (int)(areaW / scale * 96 / 72), tileH = (int)(areaH / scale * 96 / 72);
                    for (int top = 0; top < bmp.Height; top += tileH)
                        for (int left = 0; left < bmp.Width; left += tileW)
                        {
                            var rect = new Rectangle(left, top, Math.Min(tileW, bmp.Width - left), Math.Min(tileH, bmp.Height - top));
                            using (var tile = bmp.Clone(rect, bmp.PixelFormat))
                            using (var ms = new MemoryStream())
                            {
                                tile.Save(ms, ImageFormat.Png);
                                ms.Position = 0;
                                var page = doc.AddPage();
                                page.Width = XUnit.FromPoint(PageWidth);
                                page.Height = XUnit.FromPoint(PageHeight);
                                using (var gfx = XGraphics.FromPdfPage(page))
                                using (var img = XImage.FromStream(ms))
                                    gfx.DrawImage(img, Margin, Margin, rect.Width * 72.0 / 96 * scale, rect.Height * 72.0 / 96 * scale);
                            }
                        }
                }
            }
            doc.Save(fileName);
        }
    }
}
