/*
 * Holds one set of application display and behaviour settings: login page text, colours and
 * sizing, theme colours, and list and layout options. Some values are properties over private
 * fields, and others are public fields that start with initialised defaults. The constructor sets
 * only the layout, to updown. Every other property starts at its type default, so strings are
 * null, numbers are zero and flags are false until assigned.
 */
using CLDBCommon;

public class MbSetting
{
    private int _SettingId;
    #region 属性
    /// <summary>
    /// 编号
    /// </summary>
    public int SettingId
    {
        get
        {
            return this._SettingId;
        }
        set
        {
            this._SettingId = value;
        }
    }

    /// <summary>
    /// Stored as a plain int, with no range check on assignment.
    /// </summary>
    private int _FillInReturnPage;
    /// <summary>
    /// 情形填报返回页码
    /// </summary>
    public int FillInReturnPage
    {
        get
        {
            return this._FillInReturnPage;
        }
        set
        {
            this._FillInReturnPage = value;
        }
    }

    /// <summary>
    /// Held as an int rather than a bool, so any number can be assigned; this class gives no
    /// meaning to particular values.
    /// </summary>
    private int _ShowAllClass;
    /// <summary>
    /// 代办列表查询全部
    /// </summary>
    public int ShowAllClass
    {
        get
        {
            return this._ShowAllClass;
        }
        set
        {
            this._ShowAllClass = value;
        }
    }

    /// <summary>
    /// Null until set, since no default is assigned here.
    /// </summary>
    private string _WorkItemPrompt;
    /// <summary>
    /// 待办工作项目提示语
    /// </summary>
    public string WorkItemPrompt
    {
        get
        {
            return this._WorkItemPrompt;
        }
        set
        {
            this._WorkItemPrompt = value;
        }
    }

    private bool _BarcodeSearchForm;
    /// <summary>
    /// 条码搜索页面
    /// </summary>
    public bool BarcodeSearchForm
    {
        get
        {
            return this._BarcodeSearchForm;
        }
        set
        {
            this._BarcodeSearchForm = value;
        }
    }

    private string _AppTitle;
    /// <summary>
    /// 业务系统标题
    /// </summary>
    public string AppTitle
    {
        get
        {
            return this._AppTitle;
        }
        set
        {
            this._AppTitle = value;
        }
    }

    /// <summary>
    /// 登录页面大标题
    /// </summary>
    public string LoginTitle = "";

    /// <summary>
    /// 登录页面大图高度占屏幕比值（百分比）
    /// </summary>
    public int LoginHeightRatio = 20;

    /// <summary>
    /// 登录页面背景色
    /// </summary>
    public string LoginBgColor = "#73D8FF";

    /// <summary>
    /// 登录页面字体颜色
    /// </summary>
    public string LoginFontColor = "#333333";

    /// <summary>
    /// 登录页面字体大小
    /// </summary>
    public int LoginFontSize = 24;

    /// <summary>
    /// Backing field for the layout; the constructor overwrites whatever default value the enum
    /// would give.
    /// </summary>
    private Enum_ScenarioLayout _ScenarioLayout;
    /// <summary>
    /// 支持的OFFICE方案类别（updown  leftright  default全部支持）
    /// </summary>
    public Enum_ScenarioLayout ScenarioLayout
    {
        get
        {
            return this._ScenarioLayout;
        }
        set
        {
            this._ScenarioLayout = value;
        }
    }

    /// <summary>
    /// 10.2	前端标签布局比例     默认4列
    /// </summary>
    public int LabelSpan = 4;

    /// <summary>
    /// 10.3 前端主色（渐变色主色，样式默认色）
    /// </summary>
    public string ThemeColor = "#1890ff";

    /// <summary>
    /// 背景色
    /// </summary>
    public string BgColor = "";

    /// <summary>
    /// 业务标题警示色
    /// </summary>
    public string RequireColor = "#D33115";

    /// <summary>
    /// 登录页面背景图
    /// </summary>
    public string LoginBgImg
    {
        get
        {
            return this._LoginBgImg;
        }
        set
        {
            this._LoginBgImg = value;
        }
    }

    /// <summary>
    /// 登录页面工信部字样
    /// </summary>
    public string LoginFont
    {
        get
        {
            return this._LoginFont;
        }
        set
        {
            this._LoginFont = value;
        }
    }

    /// <summary>
    /// These fields are declared after the properties that use them, which C# allows because member
    /// order within a class does not matter.
    /// </summary>
    private string _LoginBgImg;
    private string _LoginFont;
    private string _Style;

    /// <summary>
    /// 样式
    /// </summary>
    public string Style
    {
        get
        {
            return this._Style;
        }
        set
        {
            this._Style = value;
        }
    }

    /// <summary>
    /// Plain flag that starts as false; nothing in this class reads it.
    /// </summary>
    private bool _Visitor;
    public bool Visitor
    {
        get
        {
            return this._Visitor;
        }
        set
        {
            this._Visitor = value;
        }
    }

    #endregion

    #region 构造函数
    public MbSetting()
    {
        // Only ScenarioLayout gets an explicit starting value here. The colour, size and ratio
        // fields take theirs from their initialisers, for example LoginHeightRatio 20, meaning 20
        // percent of the screen height, and ThemeColor as the hex colour #1890ff.
        this.ScenarioLayout = Enum_ScenarioLayout.updown;
    }
    #endregion
}
