/*
 * Describes a visual theme: style strings for the top bar, left navigation, panel, work zone and
 * component title and content, plus background and preview pictures and built-in and default
 * markers.
 */
namespace MiviBex.Model
{
    public class ES_BIThemeModel
    {
        public int ThemeId { get; set; }
        public bool BuiltIn { get; set; }
        public string ThemeName { get; set; }
        public string PreviewPic { get; set; }
        public string TopStyle { get; set; }
        public string LeftNavStyle { get; set; }
        public string PanelStyle { get; set; }
        public string WorkZoneStyle { get; set; }
        public string BGPic { get; set; }
        public string ComponentTitleStyle { get; set; }
        public string ComponentContentStyle { get; set; }
        public string ComponentBGPic { get; set; }
        public int IsDefault { get; set; }

        /// <summary>
        /// Init sets only the six style colors, as hex strings. ThemeId, ThemeName, the pictures,
        /// BuiltIn and IsDefault keep their defaults of 0, null or false.
        /// </summary>
        public static ES_BIThemeModel Init()
        {
           ES_BIThemeModel theme = new ES_BIThemeModel();
           theme.TopStyle = "#000000";
           theme.LeftNavStyle = "#666666";
           theme.PanelStyle = "#E4E4E4";
           theme.WorkZoneStyle = "#FFFFFF";
           theme.ComponentTitleStyle = "#000000";
           theme.ComponentContentStyle = "#FFFFFF";
           return theme;
        }
    }
}
