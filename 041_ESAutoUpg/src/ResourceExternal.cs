/*
 * Looks up localized strings in the assembly's embedded resources through one shared
 * ResourceManager and formats them as messages. LoadResString resolves a message ID for the
 * current UI culture and caches each hit in msgDic. The ErrMsg and ErrMsg2 overloads load a
 * numbered message and replace each '@' marker with a parameter, in order. Name returns a message
 * with no parameters. A missing resource gives the default text or an "Undefined Resource" marker
 * rather than an exception.
 */
using System;
using System.Reflection;
using System.Resources;
using System.Threading;
using System.Collections.Generic;
using System.Globalization;

internal static class ResourceExternal
{
    /// <summary>
    /// The base name is the executing assembly's simple name with "_x64" and "_x86" removed, plus
    /// ".Resources.res". An assembly named App_x64 therefore looks up App.Resources.res, and both
    /// builds share one resource set.
    /// </summary>
    static ResourceManager rm = new ResourceManager(Assembly.GetExecutingAssembly().FullName.Split(',')[0].Replace("_x64", "").Replace("_x86", "") + ".Resources.res", Assembly.GetExecutingAssembly());

    /// <summary>
    /// 同时缓存指定的消息ID，此ID指向不同语言资源信息到Dictionary中，key由msgId和语系组成                      
    /// </summary>
    static Dictionary<string, string> msgDic = new Dictionary<string, string>();

    /// <summary>
    /// 获取传入的资源ID指向当前语言的资源信息，如果传入的msgId不以R开头，则加上R 
    /// </summary>
    public static String LoadResString(string msgId,string defaultText="")
    {
        try
        {
            if (!msgId.StartsWith("R")) msgId = "R" + msgId;
            String rs = "";
            System.Globalization.CultureInfo curCulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
            // The cache key is the culture name followed by the ID: "zh-CN" and "R1001" give
            // "zh-CNR1001", so each culture caches its own text.
            if (!msgDic.TryGetValue(curCulture.Name + msgId, out rs))
            {
                rs = rm.GetString(msgId, curCulture);
                // A missing resource returns the fallback without caching it, so the lookup is
                // tried again on the next call.
                if (rs == null)
                {
                    if (!string.IsNullOrEmpty(defaultText))
                        rs = defaultText;
                    else
                        rs = "Undefined Resource " + msgId;
                    return rs;
                }
                msgDic.Add(curCulture.Name + msgId, rs);
            }
            return rs;
        }
        catch (Exception ex)
        {
            // Errors, including a null msgId, are written to the console and turned into the
            // undefined marker.
            Console.WriteLine(ex.ToString());
            return "Undefined Resource " + msgId;
        }
    }

    /// <summary>
    /// Looks up msgId exactly as given for culture ci. It adds no R prefix, uses no cache, and
    /// returns an empty string instead of a marker when the resource is missing.
    /// </summary>
    internal static String LoadResString(string msgId,CultureInfo ci)
    {
        String rs = rm.GetString(msgId, ci);
        if (rs == null) return String.Empty;
        return rs;
    }

    /// <summary>
    /// 载入指定的消息ID，此ID指向不同语言资源信息到Dictionary中，key由msgId和语系组成
    /// </summary>
    public static String LoadResString(Int32 msgId,string defaultText="")
    {
        // Adds the R itself, so 1001 becomes "R1001"; the string overload then sees the prefix and
        // does not add a second one.
        return LoadResString("R" + msgId.ToString(), defaultText);
    }


    /// <summary>
    /// 按照参数顺序依次替换@，参数两边加上[]
    /// </summary>
    public static String ErrMsg(Int32 errCode, params string[] paras)
    {
        string msgText = LoadResString("R" + errCode.ToString(),"");
        msgText = ErrMsg(msgText, paras);
        return msgText;
    }

    /// <summary>
    /// 按照参数顺序依次替换@，参数两边加上[]
    /// </summary>
    public static String ErrMsg(string msg, params string[] paras)
    {
        string msgText = msg;
        int start = 0;
        // Each parameter replaces the first remaining '@' and is wrapped in brackets: "Copy @ to
        // @" with a and b becomes "Copy [a] to [b]". Extra parameters are ignored once no '@' is
        // left, and unused '@' markers stay in the text.
        for (int i = 0; i < paras.Length; i++)
        {
            start = msgText.IndexOf('@');
            if (start >= 0)
                msgText = msgText.Substring(0, start) + "[" + paras[i] + "]" + msgText.Substring(start + 1);
        }

        return msgText;
    }

    /// <summary>
    /// 按照参数顺序依次直接替换@
    /// </summary>
    public static String ErrMsg2(Int32 errCode, params string[] paras)
    {
        // Same substitution as ErrMsg, but without brackets: "Copy @ to @" with a and b gives
        // "Copy a to b".
        string msgText = LoadResString("R" + errCode.ToString(),"");
        int start = 0;
        for (int i = 0; i < paras.Length; i++)
        {
            start = msgText.IndexOf('@');
            if (start >= 0)
                msgText = msgText.Substring(0, start) + paras[i] + msgText.Substring(start + 1);
        }

        return msgText;
    }

    /// <summary>
    /// 名字往往作为显示和标题的内容，没有参数
    /// </summary>
    public static String Name(int recourceId)
    {
        // With no parameters this is the plain message text; an unknown 42 gives "Undefined
        // Resource R42".
        return ResourceExternal.ErrMsg(recourceId);
    }

    /// <summary>Keys of the messages xlFunc reports on a cell address; a key stands for its message where no resource text is found.</summary>
    public static class MsgID
    {
        public const string Invalid_CellRng = "Invalid_CellRng";
        public const string Invalid_CellRow = "Invalid_CellRow";
        public const string BadRowSum = "BadRowSum";
    }
}
