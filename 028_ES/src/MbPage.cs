using CLDBCommon;

/// <summary>
/// MbPage 的摘要说明
/// </summary>
public class MbPage
{
    private int _pageId;
    private int _scenarioId;
    private string _pageTitle;
    private int _pageOrder;
    /// <summary>
    /// 页面id
    /// </summary>
    public int PageId
    {
        get { return _pageId; }
        set { _pageId = value; }
    }
    /// <summary>
    /// SCENARIO的id
    /// </summary>
    public int ScenarioId
    {
        get { return _scenarioId; }
        set { _scenarioId = value; }
    }

    public string PageTitle
    {
        get { return _pageTitle; }
        set { _pageTitle = value; }
    }

    public int PageOrder
    {
        get { return _pageOrder; }
        set { _pageOrder = value; }
    }

    /// <summary>The page's ranges and charts, as MbScenarioRepository reads a scenario with its ranges.</summary>
    public System.Collections.Generic.List<MbRange> Ranges { get; set; } = new System.Collections.Generic.List<MbRange>();
    public System.Collections.Generic.List<MbChart> Charts { get; set; } = new System.Collections.Generic.List<MbChart>();
}
