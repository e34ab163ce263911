/*
 * Carries a generated captcha bitmap together with the MIME type and ImageFormat to send or save
 * it with; VCodeHelper.GenerateImage fills it.
 */
using System.Drawing.Imaging;
using System.Drawing;

namespace MiviBex.Common
{
    public class VerifyImageInfo
    {
        private Bitmap image;
        public Bitmap Image
        {
            get { return image; }
            set { image = value; }
        }

        private string contentType;
        public string ContentType
        {
            get { return contentType; }
            set { contentType = value; }
        }

        private ImageFormat imageFormat;
        public ImageFormat ImageFormat
        {
            get { return imageFormat; }
            set { imageFormat = value; }
        }

        /// <summary>
        /// The defaults describe JPEG, so an instance whose fields are left unset still has a
        /// matching type and format.
        /// </summary>
        public VerifyImageInfo()
        {
            // 默认值
            this.contentType = "image/jpeg";
            this.imageFormat = ImageFormat.Jpeg;
        }
    }
}
