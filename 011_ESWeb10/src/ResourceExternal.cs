using System;
using System.Globalization;
using System.Reflection;
using System.Resources;
using System.Threading;
using System.Collections.Generic;

internal static class ResourceExternal
{
    private static ResourceManager rm;
    static  Dictionary<string, string> msgDic;

    public static string LoadResString(string msgId, string defaultText = "")
    {
        try
        {
            // Ids are given an "R" prefix, so "12" and "R12" share one resource entry and one
            // cache key.
            if (!msgId.StartsWith("R"))
            {
                msgId = "R" + msgId;
            }
            string title = "";
            CultureInfo ci = Thread.CurrentThread.CurrentUICulture;
            // The cache key is the culture name plus the id, for example "zh-TW" and "R12" give
            // "zh-TWR12".
            if (!msgDic.TryGetValue(ci.Name + msgId, out title))
            {
                title = rm.GetString(msgId, ci);
                // Missing resources are not cached, so each call can supply a different default
                // text.
                if (title == null)
                {
                    if (!string.IsNullOrEmpty(defaultText))
                    {
                        title = defaultText;
                    }
                    else
                    {
                        title = "Undefined Resource " + msgId;
                    }
                    return title;
                }
                msgDic.Add(ci.Name + msgId, title);
            }
            return title;
        }
        catch (Exception e)
        {
            // Any failure, such as a null msgId, gives the placeholder text instead of throwing.
            Console.WriteLine(e.ToString());
            return "Undefined Resource " + msgId;
        }
    }
    /// <summary>
    /// This overload adds no prefix, skips the cache and gives an empty string when the resource is
    /// missing.
    /// </summary>
    internal static string LoadResString(string msgId, CultureInfo ci)
    {
        String title = rm.GetString(msgId, ci);
        if (title == null)
        {
            return String.Empty;
        }
        return title;
    }

    public static string LoadResString(int msgId, string defaultText = "")
    {
        return LoadResString("R" + msgId.ToString(), defaultText);
    }

    /// <summary>
    /// ErrMsg 替換使用 .net 2.0 才新增String.Format
    /// </summary>
    /// <param name="errCode"></param>
    /// <param name="paras"></param>
    public static string ErrMsg(int errCode, params string[] paras)
    {
        string strErrMsg = LoadResString("R" + errCode.ToString());
        strErrMsg = ErrMsg(strErrMsg, paras);
        return strErrMsg;
    }
    /// <summary>
    /// 取代錯誤訊息裡有參數的資料
    /// </summary>
    /// <param name="msg">錯誤訊息</param>
    /// <param name="paras">參數內容</param>
    public static string ErrMsg(string msg, params string[] paras)
    {
        string strErrMsg = msg;
        int nIdx = 0;
        for (int i = 0; i < paras.Length; i++)
        {
            // Each parameter replaces the earliest remaining '@' and is wrapped in brackets. "File
            // @ in @" with "a", "b" gives "File [a] in [b]". Extra parameters are dropped and
            // surplus '@' stay. An '@' inside an inserted value is found before later ones.
            nIdx = strErrMsg.IndexOf('@');
            if (nIdx >= 0)
            {
                strErrMsg = strErrMsg.Substring(0, nIdx) + "[" + paras[i] + "]" + strErrMsg.Substring(nIdx + 1);
            }
        }
        return strErrMsg;
    }
    public static string ErrMsg2(int errCode, params string[] paras)
    {
        string strErrMsg = LoadResString("R" + errCode.ToString());
        int nIdx = 0;
        for (int i = 0; i < paras.Length; i++)
        {
            // This works like ErrMsg but inserts the parameters without brackets.
            nIdx = strErrMsg.IndexOf('@');
            if (nIdx >= 0)
            {
                strErrMsg = strErrMsg.Substring(0, nIdx) + paras[i] + strErrMsg.Substring(nIdx + 1);
            }
        }
        return strErrMsg;
    }
    /// <summary>
    /// 取共用程式說明資料
    /// </summary>
    /// <param name="recourceId"></param>
    public static string Name(int recourceId)
    {
        return ErrMsg(recourceId);
    }
    static ResourceExternal()
    {
        // The resource base name is the assembly's simple name without "_x64" or "_x86". "Foo_x64"
        // gives "Foo.Resources.res", so both builds read the same resources.
        string[] name = Assembly.GetExecutingAssembly().FullName.Split(',');
        rm = new ResourceManager(name[0].Replace("_x64","").Replace("_x86", "") + ".Resources.res", Assembly.GetExecutingAssembly());
        msgDic = new Dictionary<string, string>();
    }
}
