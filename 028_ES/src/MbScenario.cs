using CLDBCommon;
using System.Collections.Generic;

using System.Xml.Serialization;

/// <summary>
/// Trigger condition of an action button: a field id, its name and the value that fires it.
/// </summary>
public class ActTrigger
{
    public string fid;
    public string fname;
    public string v;
}

/// <summary>
/// One button of an action bar. The lowercase public fields suggest JSON mapping, so the field
/// names act as the keys.
/// </summary>
public class ActBtn
{
    public string id;
    public string icon;
    public string label;
    public string color;
    public string fill;
    public string typ;

    public List<object> assigns = new List<object>();
    public bool autoAssign;

    public bool builtIn;
    public List<ActTrigger> triggers = new List<ActTrigger>();
}

public class ActionBars
{
    public string btnShape;
    /// <summary>
    /// Icon position defaults to "top" and the workflow id to an empty string.
    /// </summary>
    public string iconPos = "top";

    public List<ActBtn> btns = new List<ActBtn>();
    public bool dft;
    public string wftid = "";
}
/// <summary>
/// 剧情层
/// 功能 范围
/// </summary>
public class MbScenario
{
    /// <summary>
    /// 场景id
    /// </summary>
    int scenarioId;
    /// <summary>
    ///  场景id
    /// </summary>
    public int ScenarioId
    {
        get { return scenarioId; }
        set { scenarioId = value; }
    }

    /// <summary>
    /// 功能区类型
    /// </summary>
    int funcId;
    /// <summary>
    /// 功能区类型
    /// </summary>
    public int FuncId
    {
        get { return funcId; }
        set { funcId = value; }
    }
    /// <summary>
    /// 场景类型
    /// </summary>
    Enum_ScenarioType scenarioType;
    /// <summary>
    /// 场景类型
    /// </summary>
    public Enum_ScenarioType ScenarioType
    {
        get { return scenarioType; }
        set { scenarioType = value; }
    }
    /// <summary>
    /// 展示类型
    /// </summary>
    Enum_ScenarioShowType showType;
    /// <summary>
    /// 展示类型
    /// </summary>
    public Enum_ScenarioShowType ShowType
    {
        get { return showType; }
        set { showType = value; }
    }
    /// <summary>
    /// 布局类型
    /// </summary>
    Enum_ScenarioLayout layout;
    /// <summary>
    /// 布局类型
    /// </summary>
    public Enum_ScenarioLayout Layout
    {
        get { return layout; }
        set { layout = value; }
    }
    /// <summary>
    /// 关联表
    /// </summary>
    int tId;
    /// <summary>
    /// 关联表
    /// </summary>
    public int TId
    {
        get { return tId; }
        set { tId = value; }
    }
    /// <summary>
    /// 关联表名
    /// </summary>
    string tName;
    /// <summary>
    /// 关联表名
    /// </summary>
    public string TName
    {
        get { return tName; }
        set { tName = value; }
    }

    /// <summary>
    /// Only the values 1, 2 and 3 are described in the property's own comment.
    /// </summary>
    int state;
    /// <summary>
    /// 1最新规划,2运行,3停止
    /// </summary>
    public int State
    {
        get { return state; }
        set { state = value; }
    }
    string funcName;
    public string FuncName {
        get { return funcName; }
        set { funcName = value; }
    }

    public string LinkId { get; set; }
    public int LinkType { get; set; }
    /// <summary>
    /// Action-bar settings as a string, presumably serialised ActionBars.
    /// </summary>
    public string ActionBar { get; set; }

    /// <summary>Whether a layout of the given show type and view ("_read", "_fill", "_prt" or a step id) is kept when a function's scenarios are first saved.</summary>
    public static bool IsShowType(int showType, string wftid)
    {
        int tid;
        return showType == 0 || wftid == "_read" || wftid == "_fill" || wftid == "_prt" || (int.TryParse(wftid, out tid) && tid > 0);
    }

    /// <summary>
    /// 场景关联查表结构页面
    /// </summary>
    private List<MbPage> pageList;

    /// <summary>
    /// 场景关联查表结构页面
    /// </summary>
    public List<MbPage> PageList
    {
        get { return pageList; }
        set { pageList = value; }
    }
    /// <summary>
    /// 场景关联查表结构范围
    /// </summary>
    private List<MbRange> rangeList;
    /// <summary>
    /// 场景关联查表结构范围
    /// </summary>
    public List<MbRange> RangeList
    {
        get { return rangeList; }
        set { rangeList = value; }
    }
    
}
