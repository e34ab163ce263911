/*
 * Holds chart settings for one field by AFId; a new one is a bar series whose series and font
 * colours match.
 */
namespace MiviBex.Model
{
    /// <summary>
    /// 图表字段颜色对象类
    /// </summary>
    public class ES_BIChartColor
    {
        public int AFId;
        public string Color = "#1299ec";
        public string ChartType = "bar";
        public int AxisMaxVal = 0;
        public int AxisIndex = 0;
        public string FontColor = "#1299ec";
    }
}
