/*
 * Looks up strings from the embedded resource set "ESCalCln10.Resources.res" for the current
 * thread culture, falling back to caller text or an "Undefined Resource" marker. It also fills "@"
 * placeholders in messages, and SaveByXl builds its required-field errors by passing
 * LoadResString(3, …) to ErrMsg.
 */
using System;
using System.Globalization;
using System.Resources;
using System.Reflection;

public static class ResourceExternal1
{
    private static ResourceManager rm = new ResourceManager("ESCalCln10.Resources.res", Assembly.GetExecutingAssembly());

    /// <summary>
    /// 加载资源中的字符串。
    /// </summary>
    /// <param name="msgId">资源ID。</param>
    /// <param name="defaultText">如果从资源中加载出错，返回的值。</param>
    /// <returns>加载的字符串。</returns>
    public static string LoadResString(int msgId, string defaultText="")
    {
        // Numeric ids map to keys prefixed with "R", so 3 is looked up as "R3".
        return LoadResString("R" + msgId.ToString(), defaultText);
    }

    /// <summary>
    /// 加载资源中的字符串。
    /// </summary>
    /// <param name="msgId">资源ID。</param>
    /// <param name="defaultText">如果从资源中加载出错，返回的值。</param>
    /// <returns>加载的字符串。</returns>
    public static string LoadResString(string msgId, string defaultText = "")
    {
        try
        {
            CultureInfo oCurrentCulture = System.Threading.Thread.CurrentThread.CurrentCulture;
            string ret = "";
            // The lookup uses CurrentCulture, not CurrentUICulture. A key that is missing or holds
            // an empty string falls through to the defaults below.
            ret = rm.GetString(msgId, oCurrentCulture);
            if (string.IsNullOrEmpty(ret))
            {
                if (string.IsNullOrEmpty(defaultText))
                {
                    ret = @"Undefined Resource " + msgId;
                }
                else
                {
                    ret = defaultText;
                }
            }
            return ret;
        }
        catch
        {
            // Any exception during the lookup returns the marker text even when defaultText was
            // supplied, unlike a missing key, which returns defaultText.
            return @"Undefined Resource " + msgId;
        }
    }

    public static string ErrMsg(string errMsg, params string[] paras)
    {
        string retMsg = errMsg;
        int idx = 0;
        for (int i = 0; i < paras.Length; i++)
        {
            idx = retMsg.IndexOf('@');
            if (idx >= 0)
            {
                // Each parameter replaces the leftmost remaining "@", wrapped in brackets:
                // ErrMsg("字段 @ 必填。", "qty") gives "字段 [qty] 必填。". Surplus parameters are dropped
                // and surplus "@" are left in place.
                retMsg = retMsg.Substring(0, idx) + @"[" + paras[i] + @"]" + retMsg.Substring(idx + 1);
            }
        }
        return retMsg;
    }
}
