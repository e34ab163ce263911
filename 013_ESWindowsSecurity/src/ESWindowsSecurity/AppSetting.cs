using System.Collections.Generic;
using System.Configuration;
using System.Windows.Forms;

namespace ESWindowsSecurity
{
    /// <summary>
    /// The tool's settings, kept in the appSettings of its .config file: failures allowed
    /// (loginFailNumber) within loginFailTimeSpan minutes before an address is blocked, and the
    /// addresses never blocked (whiteList, comma-separated).
    /// </summary>
    internal static class AppSetting
    {
        public static string version = Application.ProductVersion;
        public static int loginFailNumber = 5;
        public static int loginFailTimeSpan = 3;
        public static List<string> m_whiteList = new List<string>();

        static AppSetting()
        {
            var s = ConfigurationManager.AppSettings;
            int.TryParse(s["loginFailNumber"] ?? "5", out loginFailNumber);
            int.TryParse(s["loginFailTimeSpan"] ?? "3", out loginFailTimeSpan);
            m_whiteList.AddRange((s["whiteList"] ?? "").Split(new[] { ',' }, System.StringSplitOptions.RemoveEmptyEntries));
        }

        public static void Save()
        {
            Configuration config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
            KeyValueConfigurationCollection s = config.AppSettings.Settings;
            s.Remove("loginFailNumber");
            s.Add("loginFailNumber", loginFailNumber.ToString());
            s.Remove("loginFailTimeSpan");
            s.Add("loginFailTimeSpan", loginFailTimeSpan.ToString());
            s.Remove("whiteList");
            s.Add("whiteList", string.Join(",", m_whiteList));
            config.Save(ConfigurationSaveMode.Modified);
        }
    }
}
