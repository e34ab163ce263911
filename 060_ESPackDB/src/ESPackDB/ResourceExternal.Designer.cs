namespace ESPackDB
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Reflection;
    using System.Resources;
    using System.Threading;

    internal static class ResourceExternal
    {
        private static Dictionary<string, string> msgDic = new Dictionary<string, string>();
        private static ResourceManager rm = new ResourceManager(System.Reflection.Assembly.GetExecutingAssembly().FullName.Split(new char[] { ',' })[0].Replace("_x64", "").Replace("_x86", "") + ".Resources.res", System.Reflection.Assembly.GetExecutingAssembly());

        public static string LoadResString(string msgId, string defaultText = "")
        {
            try
            {
                if (!msgId.StartsWith("R"))
                {
                    msgId = "R" + msgId;
                }
                string str = "";
                CultureInfo currentUICulture = Thread.CurrentThread.CurrentUICulture;
                if (!msgDic.TryGetValue(currentUICulture.Name + msgId, out str))
                {
                    str = rm.GetString(msgId, currentUICulture);
                    if (str == null)
                    {
                        if (!string.IsNullOrEmpty(defaultText))
                        {
                            str = defaultText;
                        }
                        else
                        {
                            str = "Undefined Resource " + msgId;
                        }
                        return str;
                    }
                    msgDic.Add(currentUICulture.Name + msgId, str);
                }
                return str;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return "Undefined Resource " + msgId;
            }
        }

        internal static string LoadResString(string msgId, System.Globalization.CultureInfo ci)
        {
            string str = rm.GetString(msgId, ci);
            if (str == null)
            {
                return string.Empty;
            }
            return str;

        }

        public static string LoadResString(int msgId, string defaultText = "")
        {
            return LoadResString("R" + msgId.ToString(), defaultText);
        }

        public static string ErrMsg(int errCode, params string[] paras)
        {
            string text = LoadResString("R" + errCode.ToString());
            return ErrMsg(text, paras);

        }

        public static string ErrMsg(string msg, params string[] paras)
        {
            int i;
            string text = msg;
            int startIndex = 0;
            int lastIndex = paras.Length - 1;
            for (i = 0; i <= lastIndex; i++)
            {
                startIndex = text.IndexOf('@');
                if (startIndex >= 0)
                {
                    text = text.Substring(0, startIndex) + "[" + paras[i] + "]" + text.Substring(startIndex + 1);
                }
            }
            return text;

        }

        public static string ErrMsg2(int errCode, params string[] paras)
        {
            string text = LoadResString("R" + errCode.ToString());
            int startIndex = 0;
            int lastIndex = paras.Length - 1;
            for (int i = 0; i <= lastIndex; i++)
            {
                startIndex = text.IndexOf('@');
                if (startIndex >= 0)
                {
                    text = text.Substring(0, startIndex) + paras[i] + text.Substring(startIndex + 1);
                }
            }
            return text;
        }

        public static string Name(int recourceId)
        {
            return ErrMsg(recourceId);
        }
    }
}
