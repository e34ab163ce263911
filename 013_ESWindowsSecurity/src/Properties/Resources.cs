using System.Drawing;

namespace ESWindowsSecurity.Properties
{
    /// <summary>The images the windows show, embedded from this folder's .png files.</summary>
    internal static class Resources
    {
        private static Bitmap Get(string name)
        {
            return new Bitmap(typeof(Resources).Assembly.GetManifestResourceStream("ESWindowsSecurity.Properties." + name + ".png"));
        }

        internal static Bitmap iconmonstr_shield_12_120 { get { return Get("iconmonstr_shield_12_120"); } }
        internal static Bitmap iconmonstr_door_6_120 { get { return Get("iconmonstr_door_6_120"); } }
        internal static Bitmap question_line__1_ { get { return Get("question_line__1_"); } }
        internal static Bitmap settings_4_line { get { return Get("settings_4_line"); } }
        internal static Bitmap search_2_line { get { return Get("search_2_line"); } }
    }
}
