using System.Drawing.Imaging;
using System.Drawing.Drawing2D;

namespace MiviBex.Common
{
    /// <summary>
    /// Holds the inputs for WaterImageHelper's DrawImage and DrawWords, with Words as the watermark
    /// text.
    /// </summary>
    public class WaterImage
    {
        /// <summary>
        /// 需要添加水印的图片
        /// </summary>
        public string SourcePicture { get; set; }
        /// <summary>
        /// 水印图片
        /// </summary>
        public string WaterPicture { get; set; }
        /// <summary>
        /// 透明通道
        /// </summary>
        public float Alpha { get; set; }
        /// <summary>
        /// 水印位置
        /// </summary>
        public ImagePosition Position { get; set; }
        /// <summary>
        /// 水印文字
        /// </summary>
        public string Words { get; set; } 
    }
}
