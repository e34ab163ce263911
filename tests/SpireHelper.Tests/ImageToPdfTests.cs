using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Xunit;

namespace SpireHelper.Tests
{
    public class ImageToPdfTests
    {
        static byte[] Png(int w, int h, Color color)
        {
            using (var bmp = new Bitmap(w, h))
            using (var g = Graphics.FromImage(bmp))
            using (var ms = new MemoryStream())
            {
                g.Clear(color);
                bmp.Save(ms, ImageFormat.Png);
                return ms.ToArray();
            }
        }

        [Fact]
        public void ImageWrittenToPdfComesBackAsJpegWithTopStripCut()
        {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            string pdf = Path.Combine(dir, "scan.pdf"), jpg = Path.Combine(dir, "scan.jpg");

            SpireHelper.ImgWritePDF(Png(200, 100, Color.Red), pdf, 200, 100);
            Assert.StartsWith("%PDF", File.ReadAllText(pdf).Substring(0, 4));

            SpireHelper.PdfToImage(pdf, jpg);
            using (var img = (Bitmap)Image.FromFile(jpg))
            {
                // The page is 300×200 pt; at 150 dpi that is 625×416 px, less the 45 px cut from the top.
                Assert.Equal(625, img.Width);
                Assert.Equal(416 - 45, img.Height);
                var px = img.GetPixel(50, 50);
                Assert.True(px.R > 200 && px.G < 60, "the image's red is drawn at the page's top left: " + px);
                var blank = img.GetPixel(600, 300);
                Assert.True(blank.R > 200 && blank.G > 200, "the 100 pt margin stays white");
            }
        }

        [Fact]
        public void NoImageWritesNoFile()
        {
            string pdf = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".pdf");
            SpireHelper.ImgWritePDF(null, pdf);
            Assert.False(File.Exists(pdf));
        }
    }
}
