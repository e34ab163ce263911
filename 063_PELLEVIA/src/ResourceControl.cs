/*
 * Localizes Windows Forms screens by treating each control's or menu item's Tag as a resource key
 * and replacing its Text when a non-empty string comes back. LoadResStrings on a form sets the
 * caption, walks the control tree recursively through containers, tabs, split panels and tool
 * strips, and then records the screen DPI scale in static fields. LoadResString maps numeric keys
 * to an R-prefixed name before calling Languages.dt. GetErrMsg fills @ placeholders in a looked-up
 * message with bracketed arguments.
 */
using System;
using System.Drawing;
using System.Resources;
using System.Windows.Forms;

public class ResourceControl
{
    /// <summary>
    /// Set to true once a form is measured above 96 DPI, and this class never sets it back to
    /// false; m_fDpi holds the matching scale factor.
    /// </summary>
    public static bool m_bUseDpi = false;
    public static double m_fDpi = 1.0;

    public ResourceControl()
    {
    }

    /// <summary>
    /// With isForm true, frm must be a Form, because the cast throws otherwise. With isForm false,
    /// only a ContextMenuStrip is handled and anything else is ignored.
    /// </summary>
    public static void LoadResStrings(object frm, bool isForm = true)
    {
        if (isForm)
        {
            Form form = (Form)frm;
            if (isForm && (form.Tag != null))
            {
                string text = LoadResString(form.Tag.ToString());
                if (text != "")
                {
                    form.Text = text;
                }
            }
            foreach (Control control in form.Controls)
            {
                // Overload resolution picks the Control version, which dispatches on the exact
                // type name.
                LoadResStrings(control);
            }
            // DPI is read after the texts are applied, using this form's own graphics context.
            UpdDpi(form);
        }
        else if (frm is ContextMenuStrip)
        {
            foreach (ToolStripItem item in ((ContextMenuStrip)frm).Items)
            {
                LoadResStrings(item);
            }
        }
    }

    private static void UpdDpi(Form frm)
    {
        Graphics graphics = frm.CreateGraphics();
        if (graphics.DpiX > 96f)
        {
            m_bUseDpi = true;
            // Example: a 144 DPI screen gives 144 / 96 = 1.5. At 96 or below, the previous values
            // stay as they were.
            m_fDpi = graphics.DpiX / 96f;
        }
        graphics.Dispose();
    }

    private static void LoadResStrings(Control ctrl)
    {
        string resText = "";
        if (ctrl.Tag != null)
        {
            resText = LoadResString(ctrl.Tag.ToString());
        }
        // The switch compares the runtime type's short name, so a subclass with a different name
        // matches no case and is skipped together with its children.
        switch (ctrl.GetType().Name)
        {
            case "Label":
            case "Button":
            case "CheckBox":
            case "RadioButton":
            case "ToolStripLabel":
            case "ToolStripStatusLabel":
            case "LinkLabel":
                if (!string.IsNullOrEmpty(resText))
                {
                    ctrl.Text = resText;
                }
                return;

            case "TreeView":
            case "MyTree":
            case "MyGrid":
            case "Uo_BaseGraphic":
            case "MyNewTree":
                if (ctrl.ContextMenuStrip != null)
                {
                    // This goes to the Control overload, whose ContextMenuStrip case walks the
                    // menu's items.
                    LoadResStrings(ctrl.ContextMenuStrip);
                }
                return;

            case "MenuStrip":
            case "ToolStrip":
            case "ContextMenuStrip":
            case "StatusStrip":
                foreach (ToolStripItem item in ((ToolStrip)ctrl).Items)
                {
                    LoadResStrings(item);
                }
                return;

            case "ToolStripMenuItem":
            case "ToolStripDropDownButton":
            case "ToolStripSplitButton":
                if (!string.IsNullOrEmpty(resText))
                {
                    ctrl.Text = resText;
                }
                return;

            case "TabControl":
            {
                TabControl control2 = (TabControl)ctrl;
                foreach (TabPage page in control2.TabPages)
                {
                    LoadResStrings(page);
                }
                return;
            }
            case "TabPage":
                if (!string.IsNullOrEmpty(resText))
                {
                    // Tab pages also get the text as their tooltip, and their child controls are
                    // processed afterwards.
                    ctrl.Text = resText;
                    ((TabPage)ctrl).ToolTipText = resText;
                }
                foreach (Control control3 in ctrl.Controls)
                {
                    LoadResStrings(control3);
                }
                return;

            case "ToolStripButton":
                if (!string.IsNullOrEmpty(resText))
                {
                    ctrl.Text = resText;
                }
                return;

            case "GroupBox":
                if (!string.IsNullOrEmpty(resText))
                {
                    ctrl.Text = resText;
                }
                foreach (Control control4 in ctrl.Controls)
                {
                    LoadResStrings(control4);
                }
                return;

            case "TableLayoutPanel":
            case "FlowLayoutPanel":
            case "Panel":
                foreach (Control control8 in ctrl.Controls)
                {
                    LoadResStrings(control8);
                }
                return;

            case "SplitContainer":
            {
                SplitContainer container = (SplitContainer)ctrl;
                // Both panels are walked; the container itself has no text to localize.
                foreach (Control control5 in container.Panel1.Controls)
                {
                    LoadResStrings(control5);
                }
                foreach (Control control6 in container.Panel2.Controls)
                {
                    LoadResStrings(control6);
                }
                return;
            }
            case "PictureBox":
                foreach (Control control7 in ctrl.Controls)
                {
                    LoadResStrings(control7);
                }
                return;
        }
    }

    /// <summary>
    /// Menu items get the localized text as both caption and tooltip, and their drop-down items are
    /// then processed recursively to any depth.
    /// </summary>
    private static void LoadResStrings(ToolStripItem tsi)
    {
        string resText = "";
        if (tsi.Tag != null)
        {
            resText = LoadResString(tsi.Tag.ToString());
            if (!string.IsNullOrEmpty(resText))
            {
                tsi.Text = resText;
                tsi.ToolTipText = resText;
            }
        }
        if (tsi is ToolStripMenuItem)
        {
            foreach (ToolStripItem item in ((ToolStripMenuItem)tsi).DropDownItems)
            {
                LoadResStrings(item);
            }
        }
    }

    /// <summary>
    /// defaultText is returned only for a null or empty name. Otherwise the result of Languages.dt
    /// is returned unchanged, and an empty default is passed to it.
    /// </summary>
    public static string LoadResString(string name, string defaultText = "")
    {
        if (string.IsNullOrEmpty(name))
        {
            return defaultText;
        }
        string str = "";
        // Numeric keys get an R prefix: Tag "105" and id 105 both look up "R105", and "-5" becomes
        // "R-5".
        if (IsInt(name))
        {
            name = "R" + name;
        }
        str = Languages.dt(name, "");
        return str;
    }

    public static string LoadResString(string name)
    {
        return LoadResString(name, "");
    }

    public static string LoadResString(int id, string defaultText = "")
    {
        return LoadResString(id.ToString(), defaultText);
    }

    private static bool IsInt(string s)
    {
        int num;
        return int.TryParse(s, out num);
    }

    /// <summary>
    /// Replaces each @ in errMsg, left to right, with the next argument in square brackets. Extra
    /// arguments are ignored, and leftover @ signs stay as they are.
    /// </summary>
    public static string GetErrMsg(string errMsg, params string[] args)
    {
        string str = errMsg;
        int start = 0;
        for (int i = 0; i < args.Length; i++)
        {
            int pos = str.IndexOf("@", start);
            if (pos <= -1)
            {
                return str;
            }
            string part = "[" + args[i] + "]";
            str = str.Substring(0, pos) + part + str.Substring(pos + 1);
            // Searching resumes after the inserted text, so an @ inside an argument is not
            // replaced: "File @ at @" with "a@b" and "c" gives "File [a@b] at [c]".
            start = pos + part.Length;
        }
        return str;
    }

    /// <summary>
    /// Loads the template by numeric code, so code 12 reads resource "R12".
    /// </summary>
    public static string GetErrMsg(int errCode, params string[] args)
    {
        return GetErrMsg(LoadResString(errCode, ""), args);
    }
}
