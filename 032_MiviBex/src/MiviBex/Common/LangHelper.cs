/*
 * Chooses a culture code for the current thread from the caller's preferred languages and a
 * configured whitelist. It also looks up text in one resource manager that all threads share. Init
 * must run first; until then lookups return placeholder text.
 */
using System;
using System.Linq;
using System.Resources;

namespace MiviBex.Common
{
    public class LangHelper
    {
        private static ResourceManager mRM = null;
        /// <summary>
        /// Each thread keeps its own culture, so Init on one thread leaves other threads unchanged;
        /// a thread that never ran Init reads null here.
        /// </summary>
        [ThreadStatic]
        private static string rs;
        public static void Init(ResourceManager rm,string[] userLanguages)
        {
            rs = ConfigHelper.GetValue("DefaultCulture");
            try
            {
                if (userLanguages != null && userLanguages.Length > 0)
                {
                    // Only the first language counts, and it is normalized before matching, e.g.
                    // "zh_CN" becomes "zh-cn".
                    string args = userLanguages[0].Replace("_", "-").ToLower();
                    if (userLanguages.Length > 0)
                    {
                        if (ConfigHelper.GetValue("Cultures").ToLower().Split("|".ToCharArray()).Contains(args))
                        {
                            rs = args;
                        }
                    }
                }
            }
            catch (Exception ex)
            { LogHelper.Error("LangHelper->Init", ex); }
            mRM = rm;
        }
        public static string GetRs()
        {
            return rs ?? ConfigHelper.GetValue("DefaultCulture");
        }
        public static string GetString(string msgId,string defaultVal="")
        {
            try
            {
                string str = "";
                // The lookup uses the thread's UI culture, not rs.
                str = mRM.GetString(msgId);
                if (str == null)
                {
                    if (defaultVal == "") str = "Undefined Resource " + msgId;
                    else str = defaultVal;
                }
                return str;
            }
            catch
            {
                return "Undefined Resource " + msgId;
            }
        }
    }
}
