/*
 * Translates form and menu captions by reading each control's Tag as a resource key and replacing
 * its text with the string from StringResources, walking nested containers and menus recursively.
 * Numeric keys are prefixed with "R" before the lookup, so a resource can be named by number or by
 * key. TranslateForm also records the screen's DPI scale in static fields, and ReplacePlaceholders
 * fills "@" markers in translated messages.
 */
using System;
using System.Windows.Forms;
using System.Text;
using System.Drawing;

/// <summary>
/// 中英文帮助类
/// </summary>
public class UiTranslator
{
    /// <summary>
    /// Set to true by SetDpi when a form is drawn above 96 DPI.
    /// </summary>
    public static bool IsHighDpi = false;
    /// <summary>
    /// Ratio of horizontal DPI to 96, e.g. 1.5 at 144 DPI; stays 1 until a high-DPI form is seen.
    /// </summary>
    public static double DpiScale = 1d;

    /// <summary>
    /// 设置程序的语言
    /// </summary>
    /// <param name="obj"></param>
    public static void TranslateForm(object obj, bool isForm = true)
    {
        // With isForm true obj must be a Form or the cast throws; with false only a
        // ContextMenuStrip is translated and anything else is ignored.
        if (isForm)
        {
            #region Forms
            Form f = (Form)obj;
            //set caption of form
            if (isForm && f.Tag != null)
            {
                string resText = Translate(f.Tag.ToString());
                // An empty translation leaves the design-time title in place.
                if (resText != "") f.Text = resText;
            }
            //set caption of forms' controls
            foreach (Control c in f.Controls)
                SetControlText(c);

            SetDpi(f);

            #endregion
        }
        else // context menu strip 
        {
            if (obj is ContextMenuStrip)
            {
                foreach (ToolStripItem c in ((ContextMenuStrip)obj).Items)
                    SetControlText(c);
            }
        }
    }

    //设置放大倍数(解决窗体在高DPI下显示问题)
    private static void SetDpi(Form frm)
    {
        Graphics tempgraphics;

        tempgraphics = frm.CreateGraphics();

        // Only raises the values: a later form at 96 DPI leaves IsHighDpi and DpiScale as an
        // earlier high-DPI form set them. DpiX is a float, so 120 DPI gives 1.25.
        if (tempgraphics.DpiX > 96)
        {
            IsHighDpi = true;
            DpiScale = tempgraphics.DpiX / 96;   //设置宽度放大倍数
        }

        tempgraphics.Dispose();

    }

    /// <summary>
    /// 设置控件语言
    /// </summary>
    /// <param name="c"></param>
    private static void SetControlText(Control c)
    {
        string controlText = "";

        if (c.Tag != null)
            controlText = Translate(c.Tag.ToString());

        // Dispatch is on the exact runtime type name, so a derived control with its own class name
        // falls to default and neither it nor its children are translated.
        string controlType = c.GetType().Name;
        switch (controlType)
        {
            case "TreeView":
            case "MyTree":
            case "MyGrid":
            case "Uo_BaseGraphic":
            case "MyNewTree":
                // These controls keep their own text; only their context menu is translated,
                // through the ContextMenuStrip case below.
                if (c.ContextMenuStrip != null) SetControlText(c.ContextMenuStrip);
                break;
            case "Label":
            case "Button":
            case "CheckBox":
            case "RadioButton":
            case "ToolStripLabel":
            case "ToolStripStatusLabel":
            case "LinkLabel":
                // Leaf controls change only when a translation exists, so untagged controls and
                // unknown keys keep their design-time text.
                if (string.IsNullOrEmpty(controlText)) break;

                c.Text = controlText;
                break;
            case "MenuStrip":
            case "ToolStrip":
            case "ContextMenuStrip":
            case "StatusStrip":
                foreach (ToolStripItem item in ((ToolStrip)c).Items)
                    SetControlText(item);
                break;
            case "ToolStripMenuItem":
            case "ToolStripDropDownButton":
            case "ToolStripSplitButton":
                if (string.IsNullOrEmpty(controlText)) break;
                c.Text = controlText;
                break;
            case "TabControl":
                TabControl tab = c as TabControl;
                foreach (TabPage controlItem in tab.TabPages)
                    SetControlText(controlItem);
                break;
            case "TabPage":
                if (!string.IsNullOrEmpty(controlText))
                {
                    // Tab pages also get the translation as tooltip before their children are
                    // processed.
                    c.Text = controlText;
                    ((TabPage)c).ToolTipText = controlText;
                }
      
                foreach (Control controlItem in c.Controls)
                    SetControlText(controlItem);
                break;
            case "ToolStripButton":
                if (string.IsNullOrEmpty(controlText)) break;
                c.Text = controlText;
                break;
            case "GroupBox":
                if (!string.IsNullOrEmpty(controlText))
                {
                    c.Text = controlText;
                }
       
                foreach (Control controlItem in c.Controls)
                    SetControlText(controlItem);
                break;
            case "TableLayoutPanel":
            case "FlowLayoutPanel":
            case "Panel":
                foreach (Control controlItem in c.Controls)
                    SetControlText(controlItem);
                break;
            case "SplitContainer":
                #region
                // A SplitContainer's children live in its two panels, so both panels are walked.
                foreach (Control item in ((SplitContainer)c).Panel1.Controls)
                    SetControlText(item);
                foreach (Control item in ((SplitContainer)c).Panel2.Controls)
                    SetControlText(item);
                #endregion
                break;
            case "PictureBox":
                foreach (Control controlItem in c.Controls)
                    SetControlText(controlItem);
                break;
            default:
                break;
        }
    }

    /// <summary>
    /// set controlItem in toolstripItem's caption
    /// </summary>
    /// <param name="c"></param>
    private static void SetControlText(ToolStripItem c)
    {
        string controlText = "";
        // Text and tooltip are replaced together, and only when the tag yields a non-empty
        // translation.
        if (c.Tag != null)
        {
            controlText = Translate(c.Tag.ToString());
            if (!string.IsNullOrEmpty(controlText))
            {
                c.Text = controlText;
                c.ToolTipText = controlText;
            }
        }

        // Menu items recurse into their drop-down items, so submenus at any depth are handled.
        if (c as ToolStripMenuItem != null)
        {
            foreach (ToolStripItem item in ((ToolStripMenuItem)c).DropDownItems)
                SetControlText(item);
        }
    }

    /// <summary>
    /// get caption by controlItem's tag
    /// </summary>
    /// <param name="tag"></param>
    /// <param name="defStr"></param>
    /// <returns></returns>
    public static string Translate(string tag, string defStr = "")
    {
        // A null or empty tag returns defStr; any other tag passes "" as the default to the
        // lookup, so defStr is not used for it.
        if(string.IsNullOrEmpty(tag))
            return defStr;
        #region
        string str = "";
        if (isInt(tag))
        {
            // A numeric tag such as "56" becomes the key "R56"; TryParse also accepts a sign, so
            // "-5" becomes "R-5".
            tag = "R" + tag;
        }
        str = StringResources.GetResource(tag, "");

        return str;

        #endregion
    }

    /// <summary>
    /// A call with one string argument binds to this overload rather than the one with an optional
    /// parameter, which it forwards to.
    /// </summary>
    public static string Translate(string tag)
    {
       return Translate(tag, "");
    }


    /// <summary>
    /// 8302 becomes "8302" and then the key "R8302".
    /// </summary>
    public static string Translate(int tag, string defStr = "")
    {
        return Translate(tag.ToString(),defStr);
    }


    /// <summary>
    /// 判断是否是整形数据
    /// </summary>
    /// <param name="str"></param>
    /// <returns></returns>
    private static bool isInt(string str)
    {
        int temp;

        return int.TryParse(str, out temp);
    }

    /// <summary>
    /// convert string with [] into string ,the numbers in [] are in params
    /// </summary>
    /// <param name="infomation"></param>
    /// <param name="msgs"></param>
    /// <returns></returns>
    public static string ReplacePlaceholders(string infomation, params string [] msgs)
    {
            // Replaces each "@" in turn with "[" + msg + "]"; the search resumes after the
            // inserted text, so an "@" inside a value is left alone. "@ of @" with "3" and "5"
            // gives "[3] of [5]"; extra values are ignored and leftover "@" marks stay.
            string info = infomation;
            int start = 0;
            for (int i = 0; i < msgs.Length; i++)
            {
                int pos = info.IndexOf("@", start);
                if (pos <= -1)
                    break;
                string part = "[" + msgs[i] + "]";
                info = info.Substring(0, pos) + part + info.Substring(pos + 1);
                start = pos + part.Length;
            }
            return info;
    }

    /// <summary>
    /// convert string with [] into string ,the numbers in [] are in params
    /// </summary>
    /// <param name="infomation"></param>
    /// <param name="msgs"></param>
    /// <returns></returns>
    public static string ReplacePlaceholders(int infomation, params string[] msgs)
    {
        // The template is looked up by resource number first, so the result depends on what
        // Translate returns for that number.
        return ReplacePlaceholders(Translate(infomation, ""), msgs);
    }
}
