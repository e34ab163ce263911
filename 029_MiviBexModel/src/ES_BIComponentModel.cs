/*
 * Holds the full settings of one report component. These cover its ids, title, refresh interval,
 * query text, static text, image and button options, filter options and chart options, plus lists
 * of fields, filters, drill data, linkage filters and jumps. AnalyseFldList and UserDrillData
 * start as empty lists. DynamicFilter, AnalyseDrillList, DrillFilter, LinkageFilter and JumpList
 * stay null until assigned. Styles and DefaultVal are JSON strings that never read back blank, and
 * GetStylesJson turns Styles into an ES_BIComponentStyle. Interval1 and DBMSType are computed on
 * each read and cannot be set.
 */
using System;
using System.Collections.Generic;
using MiviBex.Common;
using System.Runtime.Serialization;

namespace MiviBex.Model
{
    /// <summary>
    /// The model is plain data: only Styles, DefaultVal, Interval1, DBMSType and GetStylesJson
    /// contain logic.
    /// </summary>
    public class ES_BIComponentModel
    {
        /// <summary>
        /// CId
        /// </summary>
        public int CId { get; set; }
        // When the component was made, as ES_BIComponentDAL writes it.
        public DateTime? CreateTime { get; set; }
        /// <summary>
        /// AId1
        /// </summary>
        public int TableId { get; set; }
        /// <summary>
        /// 报表ID
        /// </summary>
        public int ObjId { get; set; }
        /// <summary>
        /// 报表标题
        /// </summary>
        public string Title { get; set; }
        /// <summary>
        /// 标题文字对齐方式
        /// </summary>
        public string TitleHtml { get; set; }
        /// <summary>
        /// 是否显示标题Y1开启 N1禁用
        /// </summary>
        public bool ShowTitle { get; set; }
        /// <summary>
        /// 父级报表ID
        /// </summary>
        public int ParentCId { get; set; }
        /// <summary>
        /// 背景色
        /// </summary>
        public string BGColor { get; set; }

        public string HintStyle { get; set; }
        /// <summary>
        /// 组件刷新频率,0为不刷新,N1为秒,N2为分钟,N3为小时
        /// </summary>
        public int Interval { get; set; }
        //前台自动刷新用，重写实体类json序列化的json属性，设置为Interval1，前台接收时，获取为Interval1
        public int Interval1 {
            // Interval1 has no setter, so it can only change through Interval; for example,
            // Interval = 30 makes Interval1 read 30.
            get
            {
                return Interval;
            }
        }
        /// <summary>
        /// 取数T-SQL语句
        /// </summary>
        [IgnoreDataMember]
        public string SQLTxt { get; set; }
        /// <summary>
        /// 组件类型
        /// </summary>
        public int Type { get; set; }
        /// <summary>
        /// 静态组件类型
        /// </summary>
        public int StaticType { get; set; }
        /// <summary>
        /// 静态文本
        /// </summary>
        public string StaticTxt { get; set; }
        /// <summary>
        /// 静态图片ID
        /// </summary>
        public string StaticPic { get; set; }
        /// <summary>
        /// 静态图片跳转URL
        /// </summary>
        public string StaticPicJump { get; set; }
        /// <summary>
        /// 静态图片嵌入的公式网址
        /// </summary>
        public string StaticPageURL { get; set; }
        /// <summary>
        /// 按钮类型
        /// </summary>
        public int StaticButtonType { get; set; }
        /// <summary>
        /// 按钮PIC
        /// </summary>
        public string StaticButtonPic { get; set; }
        /// <summary>
        /// 按钮主题
        /// </summary>
        public int StaticButtonTheme { get; set; }
        /// <summary>
        /// 按钮类型
        /// </summary>
        public int StaticButtonClick { get; set; }
        /// <summary>
        /// 跳转链接URL
        /// </summary>
        public string StaticButtonJumpUrl { get; set; }
        /// <summary>
        /// 弹出浏览器窗口
        /// </summary>
        public bool StaticButtonJumpWin { get; set; }
        /// <summary>
        /// 传递参数
        /// </summary>
        public bool StaticButtonJumpParam { get; set; }
        /// <summary>
        /// 过滤组件类型
        /// </summary>
        public int FilterType { get; set; }
        /// <summary>
        /// 过滤组件查看过滤内容表
        /// </summary>
        public int FilterTableId { get; set; }
        /// <summary>
        /// 过滤内容
        /// </summary>
        public string FilterTableFldIds { get; set; }
        /// <summary>
        /// 全部过滤内容排序
        /// </summary>
        public string FilterOrderByFlds { get; set; }
        /// <summary>
        /// 控制过滤区值多选
        /// </summary>
        public bool FillterMultiSelect { get; set; }
        /// <summary>
        /// 过滤条件
        /// </summary>
        public string FilterCond { get; set; }
        /// <summary>
        /// 图表类型
        /// </summary>
        public int ChartType { get; set; }
        /// <summary>
        /// 图表样式
        /// </summary>
        public int ChartStyle { get; set; }
        /// <summary>
        /// 图表颜色
        /// </summary>
        public string ChartColor { get; set; }
        /// <summary>
        /// 图表尺寸
        /// </summary>
        public string ChartSize { get; set; }
        /// <summary>
        /// 图表字体颜色
        /// </summary>
        public string ChartFontColor { get; set; }
        /// <summary>
        /// 段落样式
        /// </summary>
        public string Margin { get; set; }
        /// <summary>
        /// 表格数据为全部数据
        /// </summary>
        public bool DTFullData { get; set; }
        /// <summary>
        /// 报表内字段
        /// </summary>
        public List<ES_BIAnalyseFldModel> AnalyseFldList = new List<ES_BIAnalyseFldModel>();
        /// <summary>
        /// 报表内字段
        /// </summary>
        public ES_BITableModel Table { get; set; }
        /// <summary>
        /// 报表过滤器
        /// </summary>
        public ES_BIAnalyseFilterModel AnalyseFilter { get; set; }
        /// <summary>
        /// 报表动态过滤器
        /// </summary>
        public List<ES_BIAnalyseFilterModel> DynamicFilter { get; set; }
        /// <summary>
        /// 报表下钻器
        /// </summary>
        public List<ES_BIAnalyseDrillModel> AnalyseDrillList { get; set; }
        /// <summary>
        /// 下钻条件列表
        /// </summary>
        public List<ES_BIAnalyseUserDrillDataModel> UserDrillData = new List<ES_BIAnalyseUserDrillDataModel>();
        /// <summary>
        /// 下钻条件列表
        /// </summary>
        public List<ES_BIAnalyseFilterModel> DrillFilter { get; set; }
        /// <summary>
        /// 联动条件序列化列表
        /// </summary>
        public List<ES_BIAnalyseFilterModel> LinkageFilter { get; set; }
        /// <summary>
        /// 组件按钮跳转配置
        /// </summary>
        public List<ES_BIComponentJumpModel> JumpList { get; set; }
        /// <summary>
        /// 远程静态按钮图标路径
        /// </summary>
        public string RemoteStaticButtonPic { get; set; }
        /// <summary>
        /// 远程静态图片路径
        /// </summary>
        public string RemoteStaticPic { get; set; }

        /// <summary>
        /// 报表内数据
        /// </summary>
        private string m_Styles = ConvertHelper.ToJson(new ES_BIComponentStyle());
        /// <summary>
        /// Styles stores the component style as a string built by ConvertHelper.ToJson from
        /// ES_BIComponentStyle. The field starts as the text of a default style object.
        /// </summary>
        public string Styles
        {
            get {
                // A blank stored value is replaced on read and left as it is in the field; for
                // example, after Styles = "  " the getter returns the default style text while
                // m_Styles still holds the spaces.
                if (string.IsNullOrWhiteSpace(m_Styles))
                {
                    return ConvertHelper.ToJson(new ES_BIComponentStyle());
                }
                else
                {
                    return m_Styles;
                }
            }
            // The setter stores any string unchecked, including null, and null also reads back as
            // the default text.
            set { m_Styles = value; }
        }
        /// <summary>
        /// Each call builds a new ES_BIComponentStyle from the current Styles string, so edits to
        /// the returned object are lost unless they are converted back and assigned to Styles.
        /// </summary>
        public ES_BIComponentStyle GetStylesJson()
        {
            if (string.IsNullOrWhiteSpace(Styles))
            {
                return new ES_BIComponentStyle();
            }
            else
            {
                return ConvertHelper.ToJsonObj<ES_BIComponentStyle>(Styles);
            }
        }

        /// <summary>
        /// DBMSType comes from DBFactory.GetDBMSType on each read, takes no input from this
        /// component, and is never stored on it.
        /// </summary>
        public int DBMSType
        {
            get
            {
                return DBFactory.GetDBMSType();
            }
        }

        /// <summary>
        /// DefaultVal follows the same pattern as Styles, but is based on ES_BIComponentDefaultVal.
        /// </summary>
        private string m_sDefaultVal = ConvertHelper.ToJson(new ES_BIComponentDefaultVal());
        public string DefaultVal
        {
            get 
            {
                // A null or whitespace value reads back as the text of a fresh
                // ES_BIComponentDefaultVal, whose four values are empty strings.
                if (string.IsNullOrWhiteSpace(m_sDefaultVal))
                {
                    return ConvertHelper.ToJson(new ES_BIComponentDefaultVal());
                }
                else
                {
                    return m_sDefaultVal;
                }
            }
            set { m_sDefaultVal = value; }
        }

        /// <summary>
        /// StaticImg is a raw byte array with no link to StaticPic in this class.
        /// </summary>
        public byte[] StaticImg { get; set; }
    }

    /// <summary>
    /// These are the style defaults that GetStylesJson falls back to. MinVal and MaxVal start null,
    /// while every other member starts with the literal shown, and TableColWidthAuto is the only
    /// one that starts negative.
    /// </summary>
    public class ES_BIComponentStyle
    {
        public string MinVal { get; set; }
        public string MaxVal { get; set; }
        public int YAxisLeft = 60;
        public int XAxisBottom = 40;
        public int YAxisLabelMargin = 20;
        public int XAxisLabelMargin = 20;
        public string QuotaShowPos = "";
        public int FontSize = 12;
        public string BGColor = "";
        public string TableHeadBGColor = "";
        public string TableBGColor = "";
        public string TableFootBGColor = "";
        public int ChartSpanSize = 0;
        public int ChartPageSize = 50;
        public int SliderPos = 0;
        public int HSliderPos = 0;
        public int AlwaysShowSlider = 0;
        public int YAxisLabelRotate = 0;
        public int XAxisLabelRotate = 0;
        public int XAxisDirect = 0;
        public int TableHeadFix = 1;
        public int TableMergeCell = 1;
        public int TableColWidthAuto = -1;
        public string TableColWidthPercent = "";
        public int TableColFix = 0;
        public int TableLeftFixColNum = 0;
        public int ScrollSpeed = 0; 
        public string YAxisFormatter = "";
        public string YAxisFormatter2 = "";
        public int TableHeadLeft = 0;
    }

    /// <summary>
    /// These are four string slots, all empty by default, that give DefaultVal its fallback text.
    /// </summary>
    public class ES_BIComponentDefaultVal
    {
        public string Value1 = "";
        public string Value2 = "";
        public string Value3 = "";
        public string Value4 = "";
    }
}
