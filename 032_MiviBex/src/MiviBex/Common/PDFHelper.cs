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
                PdfPageBase page = doc.Pages.Add(new SizeF(width + 100, height + 100));
                page.Canvas.DrawImage(PdfImage.FromStream(new MemoryStream(picArr)), 0, 0, width, height);

                doc.SaveToFile(file);
                doc.Close();
            }
            return true;

        }

    }
}
