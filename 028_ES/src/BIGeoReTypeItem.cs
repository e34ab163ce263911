/// <summary>
/// A list of chart settings, each with a color, chart type, axis index and axis maximum.
/// </summary>
public class ESBIChartColors: BOList<ESBIChartColor>
{
    public ESBIChartColors(): base()
    { }
}


public class ESBIChartColor
{
    public int AFId;
    public string Color = "#1299ec";  //颜色
    public string ChartType = "bar";  //图形类型
    public int AxisMaxVal;
    public int AxisIndex;

    public ESBIChartColor() { }
}
