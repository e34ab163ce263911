/*
 * Saves an image given as bytes as a one-page PDF file using Spire.Pdf. Nothing is written when
 * the bytes are null, and the result is true either way.
 */
using System.IO;
using System.Data;
using System.Drawing;
using Spire.Pdf;
using Spire.Pdf.Graphics;

namespace MiviBex.Common
{
    public  class PDFHelper
    {

        public static bool WritePDF(DataSet ds,string file, byte[] picArr, int width=0, int height=0)
        {
            if (picArr != null)
            {
                PdfDocument doc = new PdfDocument();
                PdfImage image = PdfImage.FromStream(new MemoryStream(picArr));
                if (width == 0) width = image.Width;
                if (height == 0) height = image.Height;
                // The page is 100 units larger than the drawn size in each direction, e.g. an
                // 800x600 image gives a 900x700 page with the image at the top left.
                PdfPageBase page = doc.Pages.Add(new SizeF(width + 100, height + 100));
                page.Canvas.DrawImage(image, 0, 0, width, height);

                doc.SaveToFile(file);
                doc.Close();
            }
            return true;

        }

    }
}
