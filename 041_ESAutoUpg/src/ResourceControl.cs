/*
 * Localization helpers that write looked-up resource text into a form, its nested controls and its
 * menu items, using each object's Tag as the resource name. LoadResStrings starts at a form or a
 * context menu, and the two ShowRes overloads walk the control and item trees recursively. Every
 * lookup goes through LoadResString, which turns bare numbers into "R"-prefixed names before
 * asking ResourceExternal. GetErrMsg builds messages by filling '@' markers with arguments.
 */
using System;
using System.Windows.Forms;

/// <summary>
/// 资源/国际化相关的操作
/// </summary>
public class ResourceControl
{
    /// <summary>
    /// 加载控件中的资源
    /// </summary>
    /// <param name="frm"></param>
    /// <param name="isForm"></param>
    public static void LoadResStrings(object frm, bool isForm = true)
    {
        // Only Form and ContextMenuStrip are handled. Any other object passed with isForm false is
        // left unchanged, and a non-Form passed with isForm true throws on the cast.
        if (isForm)
        {
            //1.form加载资源
            Form oFrm = (Form)frm;
            if (isForm && oFrm.Tag != null)
            {
                string resText = LoadResString(oFrm.Tag.ToString());
                // An empty lookup keeps the title set in the designer.
                if (resText != "")
                {
                    oFrm.Text = resText;
                }
            }

            //2.form中的控件加载资源
            foreach (Control ctl in oFrm.Controls)
            {
                // Only the form's direct children are visited here; containers are descended by
                // ShowRes itself.
                ShowRes(ctl);
            }


        }
        else
        {
            if (frm is ContextMenuStrip)
            {
                foreach (ToolStripItem item in ((ContextMenuStrip)frm).Items)
                {
                    ShowRes(item);
                }
            }


        }


    }

    private static void ShowRes(Control ctl)
    {
        string resText = "";
        if (ctl.Tag != null)
        {
            resText = LoadResString(ctl.Tag.ToString());
        }

        // Dispatch is on the exact runtime type name, so a subclass with its own name falls to
        // default and is neither translated nor descended.
        string sType = ctl.GetType().Name;
        switch (sType)
        {
            case "TreeView":
            case "MyTree":
            case "MyGrid":
            case "Uo_BaseGraphic":
            case "MyNewTree":
                // These controls keep their own text; only an attached context menu is localized,
                // re-entering this overload through its ContextMenuStrip case.
                if (ctl.ContextMenuStrip != null)
                    ShowRes(ctl.ContextMenuStrip);
                return;
            case "Label":
            case "Button":
            case "CheckBox":
            case "RadioButton":
            case "ToolStripLabel":
            case "ToolStripStatusLabel":
            case "LinkLabel":
                if (!string.IsNullOrEmpty(resText))
                    ctl.Text = resText;
                return;
            case "MenuStrip":
            case "ToolStrip":
            case "ContextMenuStrip":
            case "StatusStrip":
                foreach (ToolStripItem item in ((ToolStrip)ctl).Items)
                {
                    ShowRes(item);
                }
                return;
            case "ToolStripMenuItem":
            case "ToolStripDropDownButton":
            case "ToolStripSplitButton":
                if (!string.IsNullOrEmpty(resText))
                    ctl.Text = resText;
                return;
            case "TabControl":
                TabControl tabCtl = ctl as TabControl;
                foreach (TabPage page in tabCtl.TabPages)
                {
                    ShowRes(page);
                }
                return;
            case "TabPage":
                // Tab pages also get the text as their tooltip, and their children are walked
                // whether or not the page itself has a tag.
                if (!string.IsNullOrEmpty(resText))
                {
                    ctl.Text = resText;
                    ((TabPage)ctl).ToolTipText = resText;
                }
                foreach (Control childCtl in ctl.Controls)
                {
                    ShowRes(childCtl);
                }
                return;
            case "ToolStripButton":
                if (!string.IsNullOrEmpty(resText))
                    ctl.Text = resText;
                return;
            case "GroupBox":
                if (!string.IsNullOrEmpty(resText))
                    ctl.Text = resText;
                foreach (Control childCtl in ctl.Controls)
                {
                    ShowRes(childCtl);
                }
                return;
            case "TableLayoutPanel":
            case "FlowLayoutPanel":
            case "Panel":
                foreach (Control childCtl in ctl.Controls)
                {
                    ShowRes(childCtl);
                }
                return;
            case "SplitContainer":
                // The children sit in Panel1 and Panel2 rather than directly in Controls, hence
                // the two loops.
                foreach (Control childCtl in ((SplitContainer)ctl).Panel1.Controls)
                {
                    ShowRes(childCtl);
                }
                foreach (Control childCtl in ((SplitContainer)ctl).Panel2.Controls)
                {
                    ShowRes(childCtl);
                }
                return;
            case "PictureBox":
                foreach (Control childCtl in ctl.Controls)
                {
                    ShowRes(childCtl);
                }
                return;
            // Types not listed, such as TextBox, are neither translated nor descended.
            default:
                return;

        }
    }

    /// <summary>
    /// A tagged item takes the looked-up text and tooltip when they are non-empty. Menu items
    /// recurse into their drop-down items.
    /// </summary>
    private static void ShowRes(ToolStripItem item)
    {
        string resText = "";
        if (item.Tag != null)
        {
            resText = LoadResString(item.Tag.ToString());
            if (!string.IsNullOrEmpty(resText))
            {
                item.Text = resText;

                item.ToolTipText = resText;
            }


        }

        // Only ToolStripMenuItem children are descended; other item types get their own text and
        // nothing more.
        if (item is ToolStripMenuItem)
        {
            foreach (ToolStripItem childItem in ((ToolStripMenuItem)item).DropDownItems)
            {
                ShowRes(childItem);
            }
        }
    }


    public static string LoadResString(string name, string defaultText = "")
    {
        if (string.IsNullOrEmpty(name))
        {
            return defaultText;
        }

        // Designer tags mix forms like "16" and "R36": numbers become "R16", and names that
        // already carry the prefix pass through unchanged. int.TryParse also accepts a sign, so
        // "-5" becomes "R-5".
        if (IsNumeric(name))
        {
            name = "R" + name;
        }

        string buffer = ResourceExternal.LoadResString(name, defaultText);

        return buffer;
    }
    /// <summary>
    /// With a single argument, C# picks this overload over the optional-parameter one; both end in
    /// the same lookup.
    /// </summary>
    public static string LoadResString(string name)
    {
        return LoadResString(name, "");
    }


    /// <summary>
    /// Numeric ids take the same path: 56 becomes "56" and then "R56".
    /// </summary>
    public static string LoadResString(int id, string defaultText = "")
    {
        return LoadResString(id.ToString(), defaultText);
    }


    private static bool IsNumeric(string value)
    {
        int iValue;
        return int.TryParse(value, out iValue);
    }


    /// <summary>
    /// 根据错误码,系统已配置好的信息,组合生成的器具描述.
    /// </summary>
    /// <param name="errMsg"></param>
    /// <param name="args"></param>
    /// <returns></returns>
    public static string GetErrMsg(string errMsg, params string[] args)
    {
        string desc = errMsg;
        // Same '@' filling as ErrorControl.GetErrMsg, but the arguments are already strings and
        // are inserted as they are.
        for (int i = 0; i < args.Length; i++)
        {
            int at = desc.IndexOf("@");
            if (at <= -1)
                break;
            desc = desc.Substring(0, at) + "[" + args[i] + "]" + desc.Substring(at + 1);

        }
        return desc;
    }

    /// <summary>
    /// Looks up the template by number first; with argument "a.dll", the first '@' in that text
    /// becomes "[a.dll]".
    /// </summary>
    public static string GetErrMsg(int errCode, params string[] args)
    {
        return GetErrMsg(LoadResString(errCode), args);
    }
}
