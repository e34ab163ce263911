/*
 * Holds a dashboard theme: its name, system flag, preview and background picture ids with matching
 * byte arrays, six background colour strings, a default marker, and a Styles string of JSON for
 * ES_ThemeStyle. Init fills only the six colours. ThemeId, ThemeName, IsSys, the picture fields
 * and IsDefault keep their type defaults, and Styles keeps the text of a fresh ES_ThemeStyle.
 * Styles and GetStylesJson follow the same non-blank rule as the component and setting models.
 */
using MiviBex.Common;

namespace MiviBex.Model
{
    /// <summary>
    /// 仪表板主题对象类
    /// </summary>
    public class ES_BIThemeModel
    {
        /// <summary>
        /// Init sets black for the top bar and component title, grey tones for the left nav and
        /// panel, and white for the work zone and component content, all as hex strings.
        /// </summary>
        public static ES_BIThemeModel Init()
        {
            ES_BIThemeModel model = new ES_BIThemeModel();
            model.TopStyle = "#000000";
            model.LeftNavStyle = "#666666";
            model.PanelStyle = "#E4E4E4";
            model.WorkZoneStyle = "#FFFFFF";
            model.ComponentTitleStyle = "#000000";
            model.ComponentContentStyle = "#FFFFFF";

            return model;
        }
        /// <summary>
        /// 主题ID
        /// </summary>
        public int ThemeId { get; set; }
        /// <summary>
        /// 是否内置主题，内置主题不可删除
        /// </summary>
        public bool IsSys { get; set; }
        /// <summary>
        /// 主题名称
        /// </summary>
        public string ThemeName { get; set; }
        /// <summary>
        /// 预览图片ID
        /// </summary>
        public string PreviewPic { get; set; }
        /// <summary>
        /// 顶栏背景色
        /// </summary>
        public string TopStyle { get; set; }
        /// <summary>
        /// 左栏背景色
        /// </summary>
        public string LeftNavStyle { get; set; }
        /// <summary>
        /// 菜单面板背景色
        /// </summary>
        public string PanelStyle { get; set; }
        /// <summary>
        /// 工作区背景色
        /// </summary>
        public string WorkZoneStyle { get; set; }
        /// <summary>
        /// 背景图片ID
        /// </summary>
        public string BGPic { get; set; }
        /// <summary>
        /// 组件标题背景色
        /// </summary>
        public string ComponentTitleStyle { get; set; }
        /// <summary>
        /// 组件内容背景色
        /// </summary>
        public string ComponentContentStyle { get; set; }
        /// <summary>
        /// 组件背景图片ID
        /// </summary>
        public string ComponentBGPic { get; set; }
        /// <summary>
        /// 是否默认，用于pc端的默认主题保存
        /// </summary>
        public int IsDefault { get; set; }

        private string m_Styles = ConvertHelper.ToJson(new ES_ThemeStyle());
        /// <summary>
        /// Styles falls back to the text of a new ES_ThemeStyle when the stored value is null or
        /// whitespace, while m_Styles itself keeps what was assigned.
        /// </summary>
        public string Styles
        {
            get {
                if (string.IsNullOrWhiteSpace(m_Styles))
                {
                    return ConvertHelper.ToJson(new ES_ThemeStyle());
                }
                else
                {
                    return m_Styles;
                }
            }
            set { m_Styles = value; }
        }
        /// <summary>
        /// GetStylesJson parses Styles into a new object on every call, so changes must be
        /// converted and assigned back to Styles to persist.
        /// </summary>
        public ES_ThemeStyle GetStylesJson()
        {
            if (string.IsNullOrWhiteSpace(Styles))
            {
                return new ES_ThemeStyle();
            }
            else
            {
                return ConvertHelper.ToJsonObj<ES_ThemeStyle>(Styles);
            }
        }

        public byte[] PreviewPicImg { get; set; }
        public byte[] BGPicImg { get; set; }
    }
    /// <summary>
    /// The theme border defaults are colour "#eee" and width 1.
    /// </summary>
    public class ES_ThemeStyle
    {
        public string ComponentBorderColor = "#eee";
        public int ComponentBorderWidth = 1;
    }
}
