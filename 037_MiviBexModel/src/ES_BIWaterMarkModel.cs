/*
 * Watermark settings: the text, font family, style and size codes, a float alpha, a position code
 * and a color string.
 */
namespace MiviBex.Model
{
    public class ES_BIWaterMarkModel
    {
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
