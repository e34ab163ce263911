/*
 * Series display settings for one AFId; Color and ChartType start at the values shown, and the
 * ints start at 0.
 */
namespace MiviBex.Model
{
    public class ES_BIChartColor
    {
        public int AFId;
        public int AxisMaxVal;
        public int AxisIndex;
        public string Color = "#1299ec";
        public string ChartType = "bar";
    }

    
}
