/*
 * Looks up localized strings in one embedded resource set whose base name comes from the executing
 * assembly, and caches each found string by UI culture name plus key. GetResource is the core
 * path. The id-based helpers build an "R"-prefixed key, call it, and may replace '@' placeholders
 * in order, either wrapped in square brackets or as given. GetResourceForCulture goes straight to
 * the ResourceManager for a chosen culture.
 */
using System;
using System.Collections.Generic;

/// <summary>
/// 资源字符串查找工具，按当前界面区域缓存查找结果。
/// </summary>
internal static class ResourceHelper
{
    
    private static global::System.Resources.ResourceManager resourceMan;
    
    /// <summary>
    /// Cache of found strings, keyed by culture name followed by resource key: "zh-CN" and "R12"
    /// give "zh-CNR12". Misses are never stored, so a missing key reaches the ResourceManager on
    /// every call.
    /// </summary>
    private static global::System.Collections.Generic.Dictionary<string, string> _CultureDir;
    
    
    /// <summary>
    /// 根据指定的资源ID和备用字符串获取当前界面区域的资源字符串。
    /// </summary>
    /// <param name="ResourceID">资源ID，不以 R 开头时自动补上。</param>
    /// <param name="Default">备用字符串。</param>
    /// <returns>如果未找到资源，则返回备用字符串或未定义提示，否则返回对应的资源字符串。</returns>
    public static string GetResource(string ResourceID, string Default="") {
        string tmpKey = ResourceID;
        try
        {
            // A key that already starts with "R" is kept as it is, so the "R12" built by
            // GetResourceById is not prefixed twice, while "12" becomes "R12".
            if (!ResourceID.StartsWith("R"))
                tmpKey = "R" + ResourceID;
            string tmpValue = "";
            System.Globalization.CultureInfo tmpCulture = System.Threading.Thread.CurrentThread.CurrentUICulture;

            if (!_CultureDir.TryGetValue(tmpCulture.Name + tmpKey, out tmpValue))
            {
                tmpValue = resourceMan.GetString(tmpKey, tmpCulture);
                if (tmpValue == null)
                {
                    // An empty Default counts as absent, so the caller gets the "Undefined
                    // Resource" text rather than an empty string.
                    if (!string.IsNullOrEmpty(Default))
                    {
                        return Default;
                    }
                    else
                    {
                        return "Undefined Resource " + tmpKey;
                    }
                }

                _CultureDir.Add(tmpCulture.Name + tmpKey, tmpValue);
            }

            return tmpValue;
        }
        catch (Exception ex)
        {
            // Any exception is printed to the console and becomes the placeholder text. For a null
            // ResourceID, tmpKey is still null, so the result is just "Undefined Resource ".
            Console.WriteLine(ex.ToString());
            return "Undefined Resource " + tmpKey;
        }
    }
    /// <summary>
    /// 根据指定的资源ID和区域信息获取资源字符串。
    /// </summary>
    /// <param name="ResourceID">资源ID。</param>
    /// <param name="Culture">区域信息。</param>
    /// <returns>如果未找到资源，则返回空字符串，否则返回对应的资源字符串。</returns>
    internal static string GetResourceForCulture(string ResourceID, System.Globalization.CultureInfo Culture)
    {
        // Unlike GetResource, no "R" prefix is added and the cache is neither read nor filled.
        string tmpValue = resourceMan.GetString(ResourceID, Culture);
        if (tmpValue == null)
        {
            return string.Empty;
        }
        else
        {
            return tmpValue;
        }
    }
    /// <summary>
    /// 根据指定的资源ID和备用字符串获取资源字符串。
    /// </summary>
    /// <param name="ResourceID">资源ID。</param>
    /// <param name="Default">备用字符串。</param>
    /// <returns>如果未找到指定的资源，则返回备用字符串，否则返回对应的资源字符串。</returns>
    public static string GetResourceById(int ResourceID, string Default="") {
        string tmpkey = "R" + ResourceID.ToString();
        return GetResource(tmpkey, Default);
    }
    /// <summary>
    /// 根据指定的资源ID和替换参数获取资源字符串。
    /// </summary>
    /// <param name="ResourceID">资源ID。</param>
    /// <param name="Replace">要替换的参数列表。</param>
    /// <returns>替换后的资源字符串。</returns>
    public static string FormatBracketedResourceById(int ResourceID, params string[] Replace)
    {
        string myNodeBody = GetResource("R" + ResourceID.ToString(), "");
        myNodeBody = FormatBracketedArguments(myNodeBody, Replace);

        return myNodeBody;
    }
    /// <summary>
    /// 根据指定的资源字符串和替换参数获取资源字符串。
    /// </summary>
    /// <param name="ResourceID">资源字符串。</param>
    /// <param name="Replace">要替换的参数列表。</param>
    /// <returns>替换后的资源字符串。</returns>
    public static string FormatBracketedArguments(string ResourceID, params string[] Replace)
    {
        string myNodeBody = ResourceID;
        int tmpPosfix = 0;
        // Each value replaces the first '@' left in the string, wrapped in brackets: "A @ and @"
        // with "x","y" gives "A [x] and [y]". Extra values are ignored once no '@' remains, and
        // extra '@' marks stay.
        for (int i = 0; i < Replace.Length; i++)
        {
            tmpPosfix = myNodeBody.IndexOf('@');
            if (tmpPosfix >= 0)
            {
                myNodeBody = myNodeBody.Substring(0, tmpPosfix) + "[" + Replace[i] + "]" + myNodeBody.Substring(tmpPosfix + 1);
            }
        }
        return myNodeBody;
    }
    /// <summary>
    /// 根据指定的资源ID和替换参数获取资源字符串，参数不加方括号直接替换。
    /// </summary>
    /// <param name="ResourceID">资源ID。</param>
    /// <param name="Replace">要替换的参数列表。</param>
    /// <returns>替换后的资源字符串。</returns>
    public static string FillResourceById(int ResourceID, params string[] Replace)
    {
        string myNodeBody = GetResource("R" + ResourceID.ToString(), "");
        int tmpPosfix = 0;
        // Same scan as FormatBracketedArguments, but the value goes in without brackets: "@/@"
        // with "1","2" gives "1/2".
        for (int i = 0; i < Replace.Length; i++)
        {
            tmpPosfix = myNodeBody.IndexOf('@');
            if (tmpPosfix >= 0)
            {
                myNodeBody = myNodeBody.Substring(0, tmpPosfix) + Replace[i] + myNodeBody.Substring(tmpPosfix + 1);
            }
        }


        return myNodeBody;
    }
    /// <summary>
    /// 获取指定资源ID对应的字符串
    /// </summary>
    /// <param name="ResourceID">资源ID</param>
    /// <returns>对应资源ID的字符串</returns>
    public static string GetResourceText(int ResourceID)
    {

        // With no replacement values the loop never runs, so this returns the plain GetResource
        // text.
        return FormatBracketedResourceById(ResourceID);
    }
    static ResourceHelper() {
        string tmpassemblyname = System.Reflection.Assembly.GetExecutingAssembly().FullName;
        // The base name is the assembly's short name with "_x64" or "_x86" removed, plus
        // ".Resources.res". An assembly named "Foo_x86" therefore reads "Foo.Resources.res".
        resourceMan = new global::System.Resources.ResourceManager(tmpassemblyname.Split(',')[0].Replace("_x64", "").Replace("_x86", "") + ".Resources.res", global::System.Reflection.Assembly.GetExecutingAssembly());
        _CultureDir = new Dictionary<string, string>();
    }
}
