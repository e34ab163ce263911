using System.Resources;

namespace EsWeb.Resources
{
    /// <summary>The site's message table (EsWeb.Resources.res); the callers give each text's default.</summary>
    public class res
    {
        private static ResourceManager s_rm;

        /// <summary>The culture the texts are looked up in (null: the thread's UI culture).</summary>
        public static System.Globalization.CultureInfo Culture { get; set; }

        public static ResourceManager ResourceManager
        {
            get { return s_rm ?? (s_rm = new ResourceManager("EsWeb.Resources.res", typeof(res).Assembly)); }
        }
    }
}
