/*
 * Looks up localized strings by id from the assembly's embedded .Resources.res through one
 * ResourceManager and caches each found string per UI culture. The ErrMsg variants load a message
 * the same way and put their parameters into '@' placeholders from left to right.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Resources;
using System.Reflection;
using System.Threading;


static class ResourceExternal
{

    private static ResourceManager rm;

    private static Dictionary<string, string> msgDic;

    /// <summary>
    /// An id without the R prefix gets one, so "1000" and "R1000" name the same entry. The cache
    /// key is the culture name followed by the id. A missing resource is not cached: the method
    /// returns defaultText, or "Undefined Resource" with the id when defaultText is empty.
    /// </summary>
    public static string LoadResString(string msgId, string defaultText = "")
    {

        try
        {
            if (!msgId.StartsWith("R"))
            {
                msgId = "R" + msgId;
            }

            string lpValue = "";
            CultureInfo ci = Thread.CurrentThread.CurrentUICulture;
            bool found;
            // The lock covers only the shared dictionary. Two threads may both load the same id,
            // and both then write the same value.
            lock (msgDic)
            {
                found = msgDic.TryGetValue(ci.Name + msgId, out lpValue);
            }
            if (!found)
            {
                lpValue = rm.GetString(msgId, ci);
                if (lpValue == null)
                {
                    if (!string.IsNullOrEmpty(defaultText))
                    {
                        lpValue = defaultText;
                    }
                    else
                    {
                        lpValue = "Undefined Resource" + " " + msgId;
                    }
                    return lpValue;
                }
                lock (msgDic)
                {
                    msgDic[ci.Name + msgId] = lpValue;
                }
            }
            return lpValue;
        }
        catch (Exception e)
        {
            Console.WriteLine(e.ToString());
            return "Undefined Resource" + " " + msgId;
        }
    }

    /// <summary>
    /// Takes the id as given, without adding a prefix or using the cache, and returns an empty
    /// string when the resource is missing.
    /// </summary>
    internal static string LoadResString(string msgId, CultureInfo ci)
    {
        string lpValue = rm.GetString(msgId, ci);
        if (lpValue == null)
        {
            return string.Empty;
        }
        return lpValue;
    }

    public static string LoadResString(int msgId, string defaultText = "")
    {
        return LoadResString("R" + msgId.ToString(), defaultText);
    }

    public static string ErrMsg(int errCode, params string[] paras)
    {
        string errMsgText = LoadResString("R" + errCode.ToString(), "");
        errMsgText = ErrMsg(errMsgText, paras);
        return errMsgText;
    }

    /// <summary>
    /// Each parameter replaces the leftmost remaining '@' and is wrapped in brackets. Parameters
    /// beyond the number of '@' are dropped. Example: "File @ in @" with "a" and "b" gives "File
    /// [a] in [b]".
    /// </summary>
    public static string ErrMsg(string msg, params string[] paras)
    {
        string errMsgText = msg;
        int n = 0;
        for (int k = 0; k < paras.Length; k++)
        {
            n = errMsgText.IndexOf('@');
            if (n >= 0)
            {
                errMsgText = errMsgText.Substring(0, n) + "[" + paras[k] + "]" + errMsgText.Substring(n + 1);
            }
        }
        return errMsgText;
    }

    /// <summary>
    /// Same substitution as ErrMsg, without the brackets.
    /// </summary>
    public static string ErrMsg2(int errCode, params string[] paras)
    {
        string errMsgText = LoadResString("R" + errCode.ToString(), "");
        int n = 0;
        for (int k = 0; k < paras.Length; k++)
        {
            n = errMsgText.IndexOf('@');
            if (n >= 0)
            {
                errMsgText = errMsgText.Substring(0, n) + paras[k] + errMsgText.Substring(n + 1);
            }
        }
        return errMsgText;
    }

    public static string Name(int recourceId)
    {
        return ResourceExternal.ErrMsg(recourceId);
    }

    static ResourceExternal()
    {

        // Drops the _x64 or _x86 suffix from the assembly name, so an assembly named X_x64 uses
        // the base name X.Resources.res.
        string assName = Assembly.GetExecutingAssembly().FullName.Split(',')[0];
        rm = new ResourceManager(assName.Replace("_x64", "").Replace("_x86", "") + ".Resources.res", Assembly.GetExecutingAssembly());
        msgDic = new Dictionary<string, string>();
    }

}
