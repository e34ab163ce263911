/*
 * Localizes a Windows Forms form by looking up resource strings keyed by each control's Tag.
 * LoadFormRes sets the form title, then passes each top-level control to ApplyLocalizedText. That
 * method picks its behavior by the control's runtime type name: it sets Text on known text-bearing
 * types and recurses into container types. LoadResString adds a "STR_" prefix to purely numeric
 * keys before querying the resource manager.
 */
using System.Windows.Forms;

public class ResourceControl
{
	private ResourceControl()
	{
	}

	public static void LoadFormRes(Form frm, bool isForm = true)
	{
		// With isForm false the title is left alone and only the child controls are localized.
		if (isForm && frm.Tag != null && !string.IsNullOrEmpty(frm.Tag.ToString()))
		{
			string title = ResourceControl.LoadResString(frm.Tag.ToString(), "");
			if (!string.IsNullOrEmpty(title))
			{
				frm.Text = title;
			}
		}
		foreach (Control control in frm.Controls)
		{
			ResourceControl.ApplyLocalizedText(control);
		}
	}

	internal static void ApplyLocalizedText(Control o)
	{
		string text = "";
		if (o.Tag != null && !string.IsNullOrEmpty(o.Tag.ToString()))
		{
			// GetString yields null for an unknown name, so null is turned into an empty string,
			// because later branches read text.Length.
			text = ResourceControl.LoadResString(o.Tag.ToString(), "") ?? "";
		}
		// Matching uses the exact type name, so subclasses of these controls fall to default and
		// are skipped.
		switch (o.GetType().Name)
		{
		case "ToolStripMenuItem":
		case "MenuStrip":
		case "ToolStripButton":
		case "ToolStripSplitButton":
		case "ToolStripLabel":
		case "StatusStrip":
		case "ToolStripTextBox":
			if (!string.IsNullOrEmpty(text))
			{
				o.Text = text;
				return;
			}
			return;
		case "GroupBox":
		case "Label":
		case "LinkLabel":
			if (text.Length > 0)
			{
				o.Text = text;
				return;
			}
			return;
		case "TabControl":
		{
			TabControl tabControl = (TabControl)o;
			foreach (object page in tabControl.TabPages)
			{
				ResourceControl.ApplyLocalizedText((Control)page);
			}
			return;
		}
		// A TabPage's children are processed even when no text was found for the page itself.
		case "TabPage":
			if (text.Length > 0)
			{
				o.Text = text;
				((TabPage)o).ToolTipText = text;
			}
			foreach (object child in o.Controls)
			{
				ResourceControl.ApplyLocalizedText((Control)child);
			}
			return;
		case "RadioButton":
		case "CheckBox":
		case "Button":
			if (!string.IsNullOrEmpty(text))
			{
				o.Text = text;
				return;
			}
			return;
		case "ListView":
			if (!string.IsNullOrEmpty(text))
			{
				o.Text = text;
			}
			foreach (object child in ((ListView)o).Controls)
			{
				ResourceControl.ApplyLocalizedText((Control)child);
			}
			return;
		case "Panel":
		case "FlowLayoutPanel":
		case "TableLayoutPanel":
			// FlowLayoutPanel and TableLayoutPanel derive from Panel, so this cast holds for all
			// three cases.
			foreach (object child in ((Panel)o).Controls)
			{
				ResourceControl.ApplyLocalizedText((Control)child);
			}
			return;
		case "SplitContainer":
			foreach (object child in ((SplitContainer)o).Panel1.Controls)
			{
				ResourceControl.ApplyLocalizedText((Control)child);
			}
			foreach (object child in ((SplitContainer)o).Panel2.Controls)
			{
				ResourceControl.ApplyLocalizedText((Control)child);
			}
			return;
		case "PictureBox":
			foreach (object child in ((PictureBox)o).Controls)
			{
				ResourceControl.ApplyLocalizedText((Control)child);
			}
			return;
		default:
			return;
		}
	}

	public static string LoadResString(string name, string defaultText = "")
	{
		if (string.IsNullOrEmpty(name))
		{
			return defaultText;
		}
		int number = 0;
		// The key "12" becomes "STR_12", while "Title" is looked up unchanged.
		if (int.TryParse(name, out number))
		{
			name = "STR_" + name;
		}
		return NfsSvrConfig.Resource.ResourceStrings.ResourceManager.GetString(name);
	}
}
