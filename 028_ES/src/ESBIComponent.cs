/*
 * Holds the settings of one dashboard component as a plain data object. It covers identifiers,
 * data-source table ids, filter settings, chart and static-content display options, and references
 * to field, drill, filter, jump and linkage collections. Every property passes straight through to
 * its private field, with no validation, conversion or side effects, so callers may fill and read
 * it in any order. String and object members stay null and numeric members stay zero until set.
 * Several settings come in pairs, such as CId and CId_0 or TableId and TableId_0, and each half is
 * stored on its own; nothing here keeps a pair in step.
 */
using System;
using CLDBCommon;

public class ESBIComponent
{
    /// <summary>
    /// The three analysis references start null, so any caller that reads AnalyseFldList,
    /// AnalyseDrillList or AnalyseFilter before they are assigned must handle null.
    /// </summary>
    ESBIAnalyseFlds analyseFldList = null;
    ESBIAnalyseDrills analyseDrillList = null;
    ESBIAnalyseFilter analyseFilter = null;
    /// <summary>
    /// Colours, size, margin, hint style and styles are kept as raw strings with no parsing.
    /// ChartSize is stored exactly as given, so its width and height format is whatever the caller
    /// writes.
    /// </summary>
    string bgColor;
    string chartColor;
    string chartFontColor;
    string chartSize;
    /// <summary>
    /// Chart style and type are bare integer codes. The setters accept any int, so an unknown code
    /// is stored as it is rather than rejected.
    /// </summary>
    int chartStyle = 0;
    int chartType = 0;
    int cId = 0;
    /// <summary>
    /// cId0 is a separate slot from cId. Setting CId never updates CId_0, and setting CId_0 never
    /// updates CId.
    /// </summary>
    int cId0 = 0;
    /// <summary>
    /// Both flags start false and read as false until a caller sets them.
    /// </summary>
    bool dtFullData = false;
    bool fillterMultiSelect = false;
    /// <summary>
    /// The filter condition, the field-id lists and the order-by lists are each held as one string
    /// and are never split or checked here, so their separator format is the caller's convention.
    /// </summary>
    string filterCond;
    string filterTableFldIds;
    string filterTableFldIds0;
    string filterOrderByFlds;
    string filterOrderByFlds0;
    /// <summary>
    /// filterTableId and filterTableId0 are independent numbers, as are parentCId and parentCId0.
    /// Changing one member of a pair leaves the other at its old value.
    /// </summary>
    int filterTableId = 0;
    int filterTableId0 = 0;
    /// <summary>
    /// The codes listed on FilterType run from 0 to 4, but the setter takes any int; for example, 7
    /// is stored unchanged. The initial 0 matches the first listed code.
    /// </summary>
    int filterType = 0;
    string hintStyle;
    /// <summary>
    /// interval is stored exactly as given. Zero is the value when it is unset, and negative
    /// numbers are not rejected.
    /// </summary>
    int interval = 0;
    ESBIComponentJumps jumpList = null;
    string margin;
    int objId = 0;
    int parentCId = 0;
    int parentCId0 = 0;
    bool showTitle = false;
    /// <summary>
    /// The custom query text is held as supplied. Nothing in this class inspects or changes it.
    /// </summary>
    string sqlTxt;
    /// <summary>
    /// StaticButtonClick and StaticButtonType use the codes listed on their properties, which start
    /// at 1. Their initial value of 0 is therefore in neither listed set until a caller assigns
    /// one.
    /// </summary>
    int staticButtonClick = 0;
    bool staticButtonJumpParam = false;
    string staticButtonJumpUrl;
    bool staticButtonJumpWin = false;
    string staticButtonPic;
    int staticButtonTheme = 0;
    int staticButtonType = 0;
    string staticPageURL;
    string staticPic;
    string staticPicJump;
    string staticTxt;
    /// <summary>
    /// staticType starts at 0, which matches the first code listed on StaticType.
    /// </summary>
    int staticType = 0;
    string styles;
    /// <summary>
    /// table holds an object, while tableId and tableId0 hold plain numbers. Assigning Table does
    /// not change TableId, so the two can disagree unless the caller keeps them aligned.
    /// </summary>
    ESBITable table = null;
    int tableId = 0;
    int tableId0 = 0;
    string title;
    string titleHtml;
    /// <summary>
    /// type starts at 0, which is none of the codes listed on Type. A freshly built component
    /// therefore has no listed kind until Type is assigned.
    /// </summary>
    int type = 0;
    /// <summary>
    /// defaultVal and linkageList follow the same pattern as the other members: pass-through
    /// storage that is null until set.
    /// </summary>
    string defaultVal;
    ESBILinkages linkageList = null;

    /// <summary>
    /// 分析组件字段列表
    /// </summary>
    public ESBIAnalyseFlds AnalyseFldList
    {
        get
        {
            return this.analyseFldList;
        }
        set
        {
            this.analyseFldList = value;
        }
    }

    /// <summary>
    /// 钻取组件字段列表
    /// </summary>
    public ESBIAnalyseDrills AnalyseDrillList
    {
        get
        {
            return this.analyseDrillList;
        }
        set
        {
            this.analyseDrillList = value;
        }
    }

    /// <summary>
    /// 过滤组件对象
    /// </summary>
    public ESBIAnalyseFilter AnalyseFilter
    {
        get
        {
            return this.analyseFilter;
        }
        set
        {
            this.analyseFilter = value;
        }
    }

    /// <summary>
    /// 背影色
    /// </summary>
    public string BGColor
    {
        get
        {
            return this.bgColor;
        }
        set
        {
            this.bgColor = value;
        }
    }

    /// <summary>
    /// 组件前景色
    /// </summary>
    public string ChartColor
    {
        get
        {
            return this.chartColor;
        }
        set
        {
            this.chartColor = value;
        }
    }

    /// <summary>
    /// 图表字色
    /// </summary>
    public string ChartFontColor
    {
        get
        {
            return this.chartFontColor;
        }
        set
        {
            this.chartFontColor = value;
        }
    }

    /// <summary>
    /// 图表大小，长宽格式
    /// </summary>
    public string ChartSize
    {
        get
        {
            return this.chartSize;
        }
        set
        {
            this.chartSize = value;
        }
    }

    /// <summary>
    /// 图表样式
    /// </summary>
    public int ChartStyle
    {
        get
        {
            return this.chartStyle;
        }
        set
        {
            this.chartStyle = value;
        }
    }

    /// <summary>
    /// 图表类型
    /// </summary>
    public int ChartType
    {
        get
        {
            return this.chartType;
        }
        set
        {
            this.chartType = value;
        }
    }

    /// <summary>
    /// 唯一标识
    /// </summary>
    public int CId
    {
        get
        {
            return this.cId;
        }
        set
        {
            this.cId = value;
        }
    }

    /// <summary>
    /// 关联的组件ID
    /// </summary>
    public int CId_0
    {
        get
        {
            return this.cId0;
        }
        set
        {
            this.cId0 = value;
        }
    }

    /// <summary>
    /// 表原始数据集
    /// </summary>
    public bool DTFullData
    {
        get
        {
            return this.dtFullData;
        }
        set
        {
            this.dtFullData = value;
        }
    }

    /// <summary>
    /// 过滤器是否多选
    /// </summary>
    public bool FillterMultiSelect
    {
        get
        {
            return this.fillterMultiSelect;
        }
        set
        {
            this.fillterMultiSelect = value;
        }
    }

    /// <summary>
    /// 过滤条件
    /// </summary>
    public string FilterCond
    {
        get
        {
            return this.filterCond;
        }
        set
        {
            this.filterCond = value;
        }
    }

    /// <summary>
    /// 过滤器用到的字段ID列表
    /// </summary>
    public string FilterTableFldIds
    {
        get
        {
            return this.filterTableFldIds;
        }
        set
        {
            this.filterTableFldIds = value;
        }
    }

    /// <summary>
    /// 过滤器用到的字段ID列表
    /// </summary>
    public string FilterTableFldIds_0
    {
        get
        {
            return this.filterTableFldIds0;
        }
        set
        {
            this.filterTableFldIds0 = value;
        }
    }

    /// <summary>
    /// 过滤器排序字段
    /// </summary>
    public string FilterOrderByFlds
    {
        get
        {
            return this.filterOrderByFlds;
        }
        set
        {
            this.filterOrderByFlds = value;
        }
    }

    /// <summary>
    /// 过滤器排序字段
    /// </summary>
    public string FilterOrderByFlds_0
    {
        get
        {
            return this.filterOrderByFlds0;
        }
        set
        {
            this.filterOrderByFlds0 = value;
        }
    }

    /// <summary>
    /// 过滤组件的数据源表对象
    /// </summary>
    public int FilterTableId
    {
        get
        {
            return this.filterTableId;
        }
        set
        {
            this.filterTableId = value;
        }
    }

    /// <summary>
    /// 过滤组件的数据源表对象
    /// </summary>
    public int FilterTableId_0
    {
        get
        {
            return this.filterTableId0;
        }
        set
        {
            this.filterTableId0 = value;
        }
    }

    /// <summary>
    /// 过滤类型，0：下拉框， 1：表格，2：标签 3.表格内容作为条件值 4.表格其中的一行可以自动作为切换
    /// </summary>
    public int FilterType
    {
        get
        {
            return this.filterType;
        }
        set
        {
            this.filterType = value;
        }
    }

    /// <summary>
    /// 浮动提示样式
    /// </summary>
    public string HintStyle
    {
        get
        {
            return this.hintStyle;
        }
        set
        {
            this.hintStyle = value;
        }
    }

    /// <summary>
    /// 滚动间隔周期 秒
    /// </summary>
    public int Interval
    {
        get
        {
            return this.interval;
        }
        set
        {
            this.interval = value;
        }
    }

    /// <summary>
    /// 组件跳转对象集合
    /// </summary>
    public ESBIComponentJumps JumpList
    {
        get
        {
            return this.jumpList;
        }
        set
        {
            this.jumpList = value;
        }
    }

    /// <summary>
    /// 组件距离
    /// </summary>
    public string Margin
    {
        get
        {
            return this.margin;
        }
        set
        {
            this.margin = value;
        }
    }

    /// <summary>
    /// 组件对象ID
    /// </summary>
    public int ObjId
    {
        get
        {
            return this.objId;
        }
        set
        {
            this.objId = value;
        }
    }

    /// <summary>
    /// 作用于该过滤器的分析组件ID
    /// </summary>
    public int ParentCId
    {
        get
        {
            return this.parentCId;
        }
        set
        {
            this.parentCId = value;
        }
    }

    /// <summary>
    /// 作用于该过滤器的分析组件ID
    /// </summary>
    public int ParentCId_0
    {
        get
        {
            return this.parentCId0;
        }
        set
        {
            this.parentCId0 = value;
        }
    }

    /// <summary>
    /// 显示标题
    /// </summary>
    public bool ShowTitle
    {
        get
        {
            return this.showTitle;
        }
        set
        {
            this.showTitle = value;
        }
    }

    /// <summary>
    /// 组件自定义SQL
    /// </summary>
    public string SQLTxt
    {
        get
        {
            return this.sqlTxt;
        }
        set
        {
            this.sqlTxt = value;
        }
    }

    /// <summary>
    /// 自定义静态组件点击类型，1.链接，2.按钮
    /// </summary>
    public int StaticButtonClick
    {
        get
        {
            return this.staticButtonClick;
        }
        set
        {
            this.staticButtonClick = value;
        }
    }

    /// <summary>
    /// 自定义静态组件按钮是否记录参数
    /// </summary>
    public bool StaticButtonJumpParam
    {
        get
        {
            return this.staticButtonJumpParam;
        }
        set
        {
            this.staticButtonJumpParam = value;
        }
    }

    /// <summary>
    /// 自定义静态组件按钮跳转地址
    /// </summary>
    public string StaticButtonJumpUrl
    {
        get
        {
            return this.staticButtonJumpUrl;
        }
        set
        {
            this.staticButtonJumpUrl = value;
        }
    }

    /// <summary>
    /// 自定义静态组件按钮是否新窗口打开
    /// </summary>
    public bool StaticButtonJumpWin
    {
        get
        {
            return this.staticButtonJumpWin;
        }
        set
        {
            this.staticButtonJumpWin = value;
        }
    }

    /// <summary>
    /// 自定义静态组件按钮图标
    /// </summary>
    public string StaticButtonPic
    {
        get
        {
            return this.staticButtonPic;
        }
        set
        {
            this.staticButtonPic = value;
        }
    }

    /// <summary>
    /// 自定义静态组件按钮样式
    /// </summary>
    public int StaticButtonTheme
    {
        get
        {
            return this.staticButtonTheme;
        }
        set
        {
            this.staticButtonTheme = value;
        }
    }

    /// <summary>
    /// 自定义静态组件按钮类型，1.按钮，2.SUBMIT
    /// </summary>
    public int StaticButtonType
    {
        get
        {
            return this.staticButtonType;
        }
        set
        {
            this.staticButtonType = value;
        }
    }

    /// <summary>
    /// 嵌入的页面URL
    /// </summary>
    public string StaticPageURL
    {
        get
        {
            return this.staticPageURL;
        }
        set
        {
            this.staticPageURL = value;
        }
    }

    /// <summary>
    /// 组件图片
    /// </summary>
    public string StaticPic
    {
        get
        {
            return this.staticPic;
        }
        set
        {
            this.staticPic = value;
        }
    }

    /// <summary>
    /// 组件图片点击跳转的URL
    /// </summary>
    public string StaticPicJump
    {
        get
        {
            return this.staticPicJump;
        }
        set
        {
            this.staticPicJump = value;
        }
    }

    /// <summary>
    /// 分析组件的说明文字
    /// </summary>
    public string StaticTxt
    {
        get
        {
            return this.staticTxt;
        }
        set
        {
            this.staticTxt = value;
        }
    }

    /// <summary>
    /// 静态内容类型，0.本地图片，2.在线静态组件
    /// </summary>
    public int StaticType
    {
        get
        {
            return this.staticType;
        }
        set
        {
            this.staticType = value;
        }
    }

    /// <summary>
    /// 样式表，例如背景色等
    /// </summary>
    public string Styles
    {
        get
        {
            return this.styles;
        }
        set
        {
            this.styles = value;
        }
    }

    /// <summary>
    /// 组件用到的系统表对象
    /// </summary>
    public ESBITable Table
    {
        get
        {
            return this.table;
        }
        set
        {
            this.table = value;
        }
    }

    /// <summary>
    /// 表格组件的数据源表对象
    /// </summary>
    public int TableId
    {
        get
        {
            return this.tableId;
        }
        set
        {
            this.tableId = value;
        }
    }

    /// <summary>
    /// 表格组件的数据源表对象
    /// </summary>
    public int TableId_0
    {
        get
        {
            return this.tableId0;
        }
        set
        {
            this.tableId0 = value;
        }
    }

    /// <summary>
    /// 分析组件标题
    /// </summary>
    public string Title
    {
        get
        {
            return this.title;
        }
        set
        {
            this.title = value;
        }
    }

    /// <summary>
    /// 标题HTML
    /// </summary>
    public string TitleHtml
    {
        get
        {
            return this.titleHtml;
        }
        set
        {
            this.titleHtml = value;
        }
    }

    /// <summary>
    /// 组件类型：1.嵌入页面，2.表格，100.图表,200.静态类型
    /// </summary>
    public int Type
    {
        get
        {
            return this.type;
        }
        set
        {
            this.type = value;
        }
    }

    /// <summary>
    /// Returns the stored string unchanged, or null if it was never assigned. The setter does no
    /// checking.
    /// </summary>
    public string DefaultVal
    {
        get
        {
            return this.defaultVal;
        }
        set
        {
            this.defaultVal = value;
        }
    }

    /// <summary>
    /// Returns whatever collection was last assigned, or null. The setter replaces the reference
    /// and does not merge with an earlier list.
    /// </summary>
    public ESBILinkages LinkageList
    {
        get
        {
            return this.linkageList;
        }
        set
        {
            this.linkageList = value;
        }
    }
}
