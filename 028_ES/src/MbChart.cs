using System;
using System.Collections.Generic;

/// <summary>
/// 数据表
/// </summary>
public class MbChart
{
    int chartId;
    /// <summary>
    /// 编码
    /// </summary>
    public int ChartId { get { return chartId; } set { chartId = value; } }

    int pageId;
    /// <summary>
    /// 仪表盘界面Id
    /// </summary>
    public int PageId { get { return pageId; } set { pageId = value; } }

    int rangeId;
    /// <summary>
    /// 数据范围，用于限制用户的可选查看范围
    /// </summary>
    public int RangeId { get { return rangeId; } set { rangeId = value; } }

    int tabId;
    /// <summary>
    /// 业务类型
    /// </summary>
    public int TabId { get { return tabId; } set { tabId = value; } }

    /// <summary>
    /// Integer flag, not a bool.
    /// </summary>
    int showTitle;
    /// <summary>
    /// 是否显示标题
    /// </summary>
    public int ShowTitle { get { return showTitle; } set { showTitle = value; } }

    string title;
    /// <summary>
    /// 图表标题
    /// </summary>
    public string Title { get { return title; } set { title = value; } }

    string type;
    /// <summary>
    /// 图表类型
    /// </summary>
    public string Type { get { return type; } set { type = value; } }

    /// <summary>
    /// 0 keeps X horizontal. Both 1 and 2 swap the axes, and 2 differs only in how the front end
    /// draws them.
    /// </summary>
    int exchange;
    /// <summary>
    /// X-Y轴互换，0不变用X横轴，Y竖向，1互换用X竖轴，Y横向，2也是互换（只是前端显示反了，这时通用的交点模式）
    /// </summary>
    public int Exchange { get { return exchange; } set { exchange = value; } }

    int ind;
    /// <summary>
    /// 序号
    /// </summary>
    public int Ind { get { return ind; } set { ind = value; } }

    /// <summary>
    /// An empty style means the default blue style.
    /// </summary>
    string style;
    /// <summary>
    /// 样式，比如为空时默认蓝色样式
    /// </summary>
    public string Style { get { return style; } set { style = value; } }

    /// <summary>
    /// May be null. Nothing here creates the list.
    /// </summary>
    List<MbChartItem> items;
    /// <summary>
    /// 图表项列表
    /// </summary>
    public List<MbChartItem> Items { get { return items; } set { items = value; } }
}
