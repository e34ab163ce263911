namespace EsWeb.Models
{
    /// <summary>Whether a user shows or hides a field in a table's output (XmlDataOption).</summary>
    public enum DataOptionDefine
    {
        Visible = 0,
        Hidden = 1
    }
}
