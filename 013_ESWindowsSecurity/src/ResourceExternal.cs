using System.Resources;
using System.Windows.Forms;

/// <summary>
/// Texts by resource id ("R35" or "35"): the id's entry in this assembly's string table
/// "ESWindowsSecurity.Resources.res", else the default text the caller gives.
/// </summary>
internal static class ResourceExternal
{
    private static readonly ResourceManager rm = new ResourceManager("ESWindowsSecurity.Resources.res", typeof(ResourceExternal).Assembly);

    public static string LoadResString(string msgId, string defaultText = "")
    {
        if (!msgId.StartsWith("R"))
        {
            msgId = "R" + msgId;
        }
        try
        {
            return rm.GetString(msgId) ?? defaultText;
        }
        catch (MissingManifestResourceException)
        {
            return defaultText;
        }
    }
}

/// <summary>
/// Fills a window's texts from the string table: each control whose Tag holds a resource id gets
/// that entry, and keeps its own text where the table has none.
/// </summary>
internal static class ResourceControl
{
    public static string LoadResString(string name, string defaultText = "")
    {
        return ResourceExternal.LoadResString(name, defaultText);
    }

    public static void LoadResStrings(Control ctrl, bool isForm)
    {
        if (ctrl.Tag != null && ctrl.Tag.ToString() != "")
        {
            ctrl.Text = LoadResString(ctrl.Tag.ToString(), ctrl.Text);
        }
        foreach (Control child in ctrl.Controls)
        {
            LoadResStrings(child, false);
        }
    }
}
