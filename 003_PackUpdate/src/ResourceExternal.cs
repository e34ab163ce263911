using System;
using System.Collections.Generic;
using System.Reflection;
using System.Globalization;
using System.Threading;
using System.Resources;

internal static class ResourceExternal
{
    /// <summary>
    /// Resource base name is the assembly short name with any "_x64" or "_x86" removed, so both
    /// platform builds read the same embedded "&lt;name&gt;.Resources.res" table.
    /// </summary>
    static private ResourceManager rm;
    /// <summary>
    /// 读写文件的io阻塞，造成客户端界面无响应现象，这里使用字典变量，避免重复读取文件
    /// </summary>
    static Dictionary<string, string> msgDic;
    static ResourceExternal()
    {
        string assemblyFullName = Assembly.GetExecutingAssembly().FullName;
        rm = new ResourceManager(assemblyFullName.Split(',')[0].Replace("_x64", "").Replace("_x86", "") + ".Resources.res",
                                                                             Assembly.GetExecutingAssembly());

        msgDic = new Dictionary<string, string>();
    }

    #region public FUNCTION
    /// <summary>
    /// Loads a resource string by identifier for the current culture.
    /// this achieves a similar function as VB6's LoadResString() statement.
    /// This works by first converting msgId to "Rxxxxx" format.
    /// Then converts the resource file associated with the current running assembly 
    /// into a read-only resources stream.
    /// Lastly, returns the resources string identified by the "Rxxxxx" format.
    /// </summary>
    /// <param name="msgId">Resource Id</param>
    /// <param name="defaultText">Default text</param>
    /// <returns>Resource string by identifier</returns>
    public static string LoadResString(string msgId, string defaultText = "")
    {
        try
        {
            // A bare id such as "28505" becomes "R28505"; an id already starting with "R" is left
            // as is.
            if (!msgId.StartsWith("R"))
                msgId = "R" + msgId;
            string res = "";
            CultureInfo ci = Thread.CurrentThread.CurrentUICulture;
            // Cache key is culture name plus id, so switching UI culture never returns a string
            // cached for another language.
            if (!msgDic.TryGetValue(ci.Name + msgId, out res))
            {
                res = rm.GetString(msgId, ci);
                // Missing strings are returned without caching, so a later call retries the
                // resource lookup instead of keeping the fallback text.
                if (res == null)
                {
                    if (!string.IsNullOrEmpty(defaultText))
                    {
                        res = defaultText;
                    }
                    else
                    {
                        res = "Undefined Resource " + msgId;
                    }
                    return res;
                }
                msgDic.Add(ci.Name + msgId, res);
            }

            return res;
        }
        catch (Exception e)
        {
            Console.WriteLine(e.ToString());
            return "Undefined Resource " + msgId;
        }
    }

    /// <summary>
    /// 获取本地化资源字典值
    /// </summary>
    /// <param name="msgId"></param>
    /// <param name="ci">地域信息</param>
    /// <returns></returns>
    internal static string LoadResString(string msgId, CultureInfo ci)
    {

        // Unlike the public overload, this one adds no "R" prefix, no cache and no fallback text;
        // a missing key gives an empty string.
        string retStr = rm.GetString(msgId, ci);
        if (retStr == null)
        {
            return string.Empty;
        }
        return retStr;
    }

    /// <summary>
    /// Loads a resource string by identifier for the current culture.
    /// works like: LoadResString("R" + rsc, defaultText)
    /// </summary>
    /// <param name="msgId">Resource Id</param>
    /// <param name="defaultText">Default text</param>
    /// <returns>Resource string by identifier</returns>
    public static string LoadResString(int msgId, string defaultText = "")
    {
        return LoadResString("R" + msgId.ToString(), defaultText);
    }

    #endregion

    #region errmsg
    public static string ErrMsg(int errCode, params string[] paras)
    {
        string sMsg = LoadResString("R" + errCode.ToString(), "");
        sMsg = ErrMsg(sMsg, paras);
        return sMsg;
    }
    public static string ErrMsg(string msg, params string[] paras)
    {
        string sMsg = msg;
        int iStart = 0;
        // Each parameter fills the next '@' in order, wrapped in brackets: "@ of @" with "2","5"
        // becomes "[2] of [5]". Extra parameters with no '@' left are dropped.
        for (int i = 0; i < paras.Length; i++)
        {
            iStart = sMsg.IndexOf('@');
            if (iStart >= 0)
                sMsg = sMsg.Substring(0, iStart) + "[" + paras[i] + "]" + sMsg.Substring(iStart + 1);
        }
        return sMsg;
    }
    /// <summary>
    /// Same substitution as ErrMsg but without brackets around the inserted values.
    /// </summary>
    public static string ErrMsg2(int errCode, params string[] paras)
    {
        string sMsg = LoadResString("R" + errCode.ToString(), "");
        int iStart = 0;
        for (int i = 0; i < paras.Length; i++)
        {
            iStart = sMsg.IndexOf('@');
            if (iStart >= 0)
                sMsg = sMsg.Substring(0, iStart) + paras[i] + sMsg.Substring(iStart + 1);
        }
        return sMsg;
    }

    public static string Name(int recourceId)
    {
        return ErrMsg(recourceId);
    }
    #endregion
}
