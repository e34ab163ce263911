/*
 * Bundles a Bitmap with the MIME content type and GDI+ ImageFormat to write it with. Both default
 * to JPEG, so a caller that only sets Image gets matching image/jpeg output. The setters accept
 * any values, so keeping ContentType and ImageFormat consistent is left to the caller.
 */
using System.Drawing.Imaging;
using System.Drawing;

namespace MiviBex.Common
{
    /// <summary>
    /// 验证码
    /// </summary>
    public class VerifyImageInfo
    {
        /// <summary>
        /// 图片
        /// </summary>
        private Bitmap image;
        public Bitmap Image
        {
            get { return image; }
            set { image = value; }
        }

        /// <summary>
        /// 类型，image/jpeg
        /// </summary>
        private string contentType = "image/jpeg";
        public string ContentType
        {
            get { return contentType; }
            set { contentType = value; }
        }

        /// <summary>
        /// 格式，jpeg
        /// </summary>
        private ImageFormat imageFormat = ImageFormat.Jpeg;
        public ImageFormat ImageFormat
        {
            get { return imageFormat; }
            set { imageFormat = value; }
        }
    }
}
