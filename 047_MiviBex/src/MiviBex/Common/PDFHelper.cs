/*
 * Writes one image into a new single-page PDF using Spire.Pdf. The image bytes are loaded and
 * sized to the given width and height, or to the image's own size when these are zero. The image
 * is then drawn at the page's top-left corner and the document is saved to the given path.
 */
using System.Data;
using System.Drawing;

using Spire.Pdf.Tables;
using Spire.Pdf;
using System.Drawing.Imaging;
using System.IO;
using Spire.Pdf.Graphics;
using Spire.Pdf.Texts;

using Spire.Pdf.HtmlConverter;

using System.Windows.Forms;

namespace MiviBex.Common
{
    /// <summary>
    /// PDFHelper 的摘要说明。
    /// </summary>
    public class PDFHelper
    {
        /// <summary>
        /// 生成图片套打文档。
        /// </summary>
        /// <param name="ds">数据</param>
        /// <param name="file">文件路径</param>
        /// <param name="picArr">图片流字节</param>
        /// <returns>生成是否成功</returns>
        public static bool WritePDF(DataSet ds, string file, byte[] picArr, int width = 0, int height = 0)
        {

            // With a null picArr no document is created and no file is written.
            if (picArr != null)
            {
                //--并生成PDF--
                PdfDocument doc = new PdfDocument();

                PdfImage image = PdfImage.FromStream(new MemoryStream(picArr));
                if (width == 0) width = image.Width;
                if (height == 0) height = image.Height;

                // The page is 100 units larger each way than the drawn image, so 800x600 gives a
                // 900x700 page with the spare space on the right and bottom.
                PdfPageBase page = doc.Pages.Add(new SizeF(width + 100, height + 100));

                page.Canvas.DrawImage(image, 0, 0, width, height);

                doc.SaveToFile(file);

                doc.Close();
            }


            return true;
        }

    }
}
