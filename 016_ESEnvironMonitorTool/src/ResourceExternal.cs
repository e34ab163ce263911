/*
 * Returns display strings by id. It first checks a translation table filled once for Chinese
 * cultures from embedded resources, then the resource manager, then the caller's default text.
 * m_res and m_resFileLoaded are shared by every call. ErrMsg and ErrMsg2 fill "@" placeholders,
 * and LoadResStrings_Form applies strings to a form's controls through their Tag ids.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Resources;//资源支持
using System.Globalization;
using System.Reflection;//程序集支持
using System.IO;//流支持
using System.Windows.Forms;

internal static class ResourceExternal
{
    /// <summary>
    /// Takes the assembly's simple name and strips "_x64" and "_x86", so both builds look up the
    /// same base name, e.g. "ESEnvironMonitorTool.Resources.res".
    /// </summary>
    private static ResourceManager rm = new ResourceManager(Assembly.GetExecutingAssembly().FullName.Split(',')[0].Replace("_x64", "").Replace("_x86", "") + ".Resources.res", Assembly.GetExecutingAssembly());
    private static bool m_resFileLoaded = false;
    private static Dictionary<string, string> m_res = new Dictionary<string, string>();

    //资源分为exe内置和独立资源两类，后者是为了添加翻译文件而设计的。
    public static string LoadResString(string msgId, string defaultText)
    {
        try
        {
            //支持独立资源文件
            if (!m_resFileLoaded)//只加载一次
            {
                // The flag is set before loading, so a load that fails part way is not retried,
                // and later calls use whatever m_res holds.
                m_resFileLoaded = true;

                var ci = System.Globalization.CultureInfo.CurrentCulture;
                string curCultural = ci.ToString();//如zh-CN en-US
                string resCult = "";//zhcht zhchs

                // CultureInfo names such as "zh-TW" select the traditional table. Any other name
                // starting with "zh", such as "zh-CN", selects the simplified one. Every other
                // culture leaves m_res empty.
                if (String.Compare(curCultural, "zh-cht", StringComparison.OrdinalIgnoreCase) == 0
                    || String.Compare(curCultural, "zh-tw", StringComparison.OrdinalIgnoreCase) == 0
                    || String.Compare(curCultural, "zh_cht", StringComparison.OrdinalIgnoreCase) == 0
                    || String.Compare(curCultural, "zh_tw", StringComparison.OrdinalIgnoreCase) == 0)//(以下都返回的繁体）
                {
                    resCult = "zhcht";//繁体中文
                }
                else if (curCultural.ToLower().StartsWith("zh"))
                {
                    resCult = "zhchs";//简体中文
                }

                if (!string.IsNullOrEmpty(resCult))
                {
                    //嵌入程序集资源
                    String manifestModuleName = "ESEnvironMonitorTool.Properties.Resources.resources.res_resources_" + resCult + "";
                    Stream stream;
                    // The manifest resource stream is tried first, and the project resource bytes
                    // are used when it is absent. If those bytes are null too, MemoryStream throws
                    // and the outer catch returns defaultText.
                    stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(manifestModuleName);
                    if (stream == null)
                    {
                        byte[] res = (byte[])ESEnvironMonitorTool.Properties.Resources.ResourceManager.GetObject("res_resources_" + resCult + "");
                        stream = new MemoryStream(res);
                    }

                    if (stream!=null)
                    {
                        ResourceReader rs = new ResourceReader(stream);
                        System.Collections.IDictionaryEnumerator rie = rs.GetEnumerator();
                        while (rie.MoveNext())
                        {
                            // Add throws on a repeated key. The catch then returns defaultText for
                            // this call and leaves a partly filled table.
                            m_res.Add(rie.Key.ToString(), rie.Value.ToString());
                        }
                    }
                }      
            }
            // Normalizes ids to the key form: "70652" becomes "R70652", and "R70640" stays the
            // same.
            if (!msgId.ToUpper().StartsWith("R"))
            {
                msgId = "R" + msgId;
            }

            string s="";
            // TryGetValue leaves s null when the key is missing. That null and an empty
            // translation both fall through to the resource manager.
            m_res.TryGetValue(msgId, out s);
            if (string.IsNullOrEmpty(s))
            {
                s = rm.GetString(msgId, CultureInfo.CurrentCulture);
            }
            // The default is used only when it is non-empty, so with no resource and no default
            // the result may be null or "".
            if (string.IsNullOrEmpty(s) && (!string.IsNullOrEmpty(defaultText)))
            {
                s = defaultText;
            }
            return s;
        }
        catch
        {
            return defaultText;
        }
    }

    public static string LoadResString(int msgId, string defaultText)
    {
        // 70619 becomes "R70619" before the string overload runs.
        return LoadResString("R"+msgId.ToString(), defaultText);
    }

    /// <summary>
    /// 资源中对提示信息占位，此时将paras中的字符串，依次替换资源中的占位符@。
    /// </summary>
    /// <param name="errMsg"></param>
    /// <param name="paras"></param>
    /// <returns></returns>
    public static string ErrMsg(string errMsg, params string[] paras)
    {
        if (string.IsNullOrEmpty(errMsg))
        {
            return "";
        }
        int p = 0;
        // Each parameter replaces the first "@" still left, wrapped in brackets: "@ not found in
        // @" with "a" and "b" gives "[a] not found in [b]". Extra parameters are ignored and extra
        // "@" signs stay. Each search starts from the beginning of the text, so an "@" inside an
        // inserted value is taken by the next parameter.
        for (int i = 0; i < paras.Length; i++)
        {
            p = errMsg.IndexOf('@');
            if (p >= 0)
            {
                errMsg = errMsg.Substring(0, p) + "[" + paras[i] + "]" + errMsg.Substring(p+1);
            }
        }
        return errMsg;
    }

    public static string ErrMsg2(string errMsg, params string[] paras)
    {
        if (string.IsNullOrEmpty(errMsg))
        {
            return "";
        }
        int p = 0;
        for (int i = 0; i < paras.Length; i++)
        {
            p = errMsg.IndexOf('@');
            if (p >= 0)
            {
                // Same placement as ErrMsg, but the value is inserted without brackets.
                errMsg = errMsg.Substring(0, p) + paras[i] + errMsg.Substring(p + 1);
            }
        }
        return errMsg;
    }

    //multi-resx window common
    public static void LoadResStrings_Form(Form form)
    {
        try
        {
            // The Tag holds the resource id, and the current Text is passed as the default, so the
            // text stays unchanged when no resource exists. Any exception stops the remaining
            // controls from being updated, without an error.
            if (form.Tag != null)
            {
                string s = form.Tag.ToString();
                string msg = LoadResString(s, form.Text);
                if (!string.IsNullOrEmpty(msg))
                {
                    form.Text = msg;
                }
            }
            foreach (Control child in form.Controls)
            {
                ShowRes(child);
            }
        }
        catch
        {
        }
    }

    private static void ShowRes(Control c)
    {
        if (c.Tag != null)
        {
            string s = c.Tag.ToString();
            string msg = LoadResString(s, c.Text);
            if (!string.IsNullOrEmpty(msg))
            {
                c.Text = msg;
            }
        }

        // Recurses depth-first, so nested controls inside panels and groups are reached too.
        foreach (Control child in c.Controls)
        {
            ShowRes(child);
        }
    }
}
