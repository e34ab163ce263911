/*
 * Holds system settings: a title, an icon given as bytes or a path, and a Styles string of JSON
 * for ES_SettingStyle. Init builds a default model with a grey 14px style and a title from
 * LangHelper. TitleCss reads the style through GetStylesJson on every access and formats it as CSS
 * text. Styles never reads back blank, because a null or whitespace value is replaced by the text
 * of a fresh ES_SettingStyle.
 */
using System.Text;
using MiviBex;
using MiviBex.Common;
using System.Xml.Serialization;

namespace MiviBex.Model
{
    /// <summary>
    /// 系统设置对象类
    /// </summary>
    public class ES_BISettingModel
    {
        /// <summary>
        /// 初始化BI系统设置信息
        /// </summary>
        /// <returns></returns>
        public static ES_BISettingModel Init()
        {
            // Init leaves FontFamily and FontStyle empty rather than null, so TitleCss writes
            // empty values for them.
            ES_SettingStyle style = new ES_SettingStyle();
            style.Color = "#aaaaaa";
            style.FontSize = "14px";
            style.FontFamily = "";
            style.FontStyle = "";
            ES_BISettingModel model = new ES_BISettingModel();
            // The title comes from LangHelper.GetString, called with a key and a Chinese text.
            model.Title = LangHelper.GetString("R65001", "Fabrikam商业智能BI");
            model.Styles = ConvertHelper.ToJson(style);
            return model;
        }
        /// <summary>
        /// 标题
        /// </summary>
        public string Title { get; set; }
        /// <summary>
        /// 图标
        /// </summary>
        public byte[] Icon { get; set; }
        /// <summary>
        /// 图标路径
        /// </summary>
        public string IconPath { get; set; }

        private string m_Styles = ConvertHelper.ToJson(new ES_SettingStyle());
        public string Styles
        {
            get {
                if (string.IsNullOrWhiteSpace(m_Styles))
                {
                    return ConvertHelper.ToJson(new ES_SettingStyle());
                }
                else
                {
                    return m_Styles;
                }
            }
            set { m_Styles = value; }
        }

        /// <summary>
        /// TitleCss parses Styles again on every read and fills four declarations in a fixed order.
        /// For the Init style it yields "Font-Family:;Font-Style:;Font-Size:14px;Color:#aaaaaa".
        /// </summary>
        public string TitleCss {
            get {
                ES_SettingStyle style = GetStylesJson();
                return string.Format("Font-Family:{0};Font-Style:{1};Font-Size:{2};Color:{3}", style.FontFamily, style.FontStyle, style.FontSize, style.Color);
            }
        }



        /// <summary>
        /// GetStylesJson returns a new ES_SettingStyle on each call, so changes to it must be
        /// converted back and assigned to Styles to be kept.
        /// </summary>
        public ES_SettingStyle GetStylesJson()
        {
            if (string.IsNullOrWhiteSpace(Styles))
            {
                return new ES_SettingStyle();
            }
            else
            {
                return ConvertHelper.ToJsonObj<ES_SettingStyle>(Styles);
            }
        }
    }

    /// <summary>
    /// 登录样式对象类
    /// </summary>
    public class ES_SettingStyle
    {
        public string FontFamily { get; set; }
        public string FontStyle { get; set; }
        public string FontSize { get; set; }
        public string Color { get; set; }
    }
}
