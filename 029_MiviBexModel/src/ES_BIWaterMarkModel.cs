using MiviBex.Common;

namespace MiviBex.Model
{
    /// <summary>
    /// 报表水印
    /// </summary>
    public class ES_BIWaterMarkModel  
    {
        /// <summary>
        /// Alpha is a float, so the transparency level of the watermark is not limited to whole
        /// numbers.
        /// </summary>
        public int Id { get; set; }

        public string WaterWord { get; set; }

        public int FontFamily { get; set; }

        public int FontStyle { get; set; }

        public int FontSize { get; set; }

        public float Alpha { get; set; }

        public int Position { get; set; }

        public string Color { get; set; }

    }
}
