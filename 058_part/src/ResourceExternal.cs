/*
 * Looks up localized strings in the executing assembly's embedded resources and caches them per UI
 * culture. The static constructor builds the resource manager, LoadResString reads through the
 * cache, and ErrMsg/ErrMsg2 fill '@' placeholders in the result with arguments.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Resources;
using System.Threading;
using System.Windows.Forms;

internal static class ResourceExternal
{
    private static ResourceManager rm;
    /// <summary>
    /// Cache key is culture name concatenated with the id, so each culture keeps its own entries.
    /// </summary>
    private static Dictionary<string, string> msgDic;

    public static string LoadResString(string msgId)
    {
        try
        {
            string val = "";
            if (!msgDic.TryGetValue(Thread.CurrentThread.CurrentUICulture.Name + msgId, out val))
            {
                val = rm.GetString(msgId, Thread.CurrentThread.CurrentUICulture);
                if (val == null)
                {
                    // Missing ids get fallback text, which is cached too, so later lookups skip
                    // the resource manager.
                    val = "Undefined Resource " + msgId;
                }
                msgDic.Add(Thread.CurrentThread.CurrentUICulture.Name + msgId, val);
            }
            return val;
        }
        catch
        {
            // On any exception the fallback text is returned but not cached.
            return ("Undefined Resource " + msgId);
        }
    }
    /// <summary>
    /// Integer ids map to keys prefixed "R", e.g. 12 becomes "R12".
    /// </summary>
    public static string LoadResString(int msgId)
    {
        return LoadResString("R" + msgId.ToString());
    }
    public static string ErrMsg(int errCode, params string[] paras)
    {
        string resMsg = LoadResString("R" + errCode.ToString());
        int resIndex = 0;
        for (int i = 0; i < paras.Length; i++)
        {
            // Each pass replaces the first remaining '@', so arguments fill placeholders left to
            // right; extra arguments are ignored.
            resIndex = resMsg.IndexOf('@');

            if (resIndex >= 0)
            {
                // E.g. "File @ missing" with "a" gives "File [a] missing".
                resMsg = resMsg.Substring(0, resIndex) + "[" + paras[i] + "]" + resMsg.Substring(resIndex + 1);
            }
        }
        return resMsg;
    }

    public static string ErrMsg2(int errCode, params string[] paras)
    {
        string resMsg = LoadResString("R" + errCode.ToString());
        int resIndex = 0;
        for (int i = 0; i < paras.Length; i++)
        {
            resIndex = resMsg.IndexOf('@');

            if (resIndex >= 0)
            {
                resMsg = resMsg.Substring(0, resIndex) + paras[i] + resMsg.Substring(resIndex + 1);
            }
        }
        return resMsg;
    }

    public static string Name(int recourceId)
    {

        return ErrMsg(recourceId);
    }


    static ResourceExternal()
    {
        string assemblyFullName = Assembly.GetExecutingAssembly().FullName;
        // The first comma token is the simple name, e.g. "App_x64" becomes base name
        // "App.Resources.res".
        string[] fullNameTokens = assemblyFullName.Split(',');

        // 64bit 로 사용하는 Program 도 있고, Ocx Control 가 오는 경우가 있기 때문에 
        // assembly name 을 Control 로 뺏을 때 Program 에서 Assembly name 생성하는 
        // 방법과 동일 ( _x86 제거, _x64 제거)
        rm = new ResourceManager(fullNameTokens[0].Replace("_x64", "").Replace("_x86", "") + @".Resources.res", Assembly.GetExecutingAssembly());
        msgDic = new Dictionary<string, string>();
    }
}
