using System.Resources;

/// <summary>The program's string table (LanguageResources): the string of a name, or def when the table has none.</summary>
internal static class Languages
{
    public static string dt(string name, string def)
    {
        try
        {
            return LanguageResources.ResourceManager.GetString(name, LanguageResources.Culture) ?? def;
        }
        catch (MissingManifestResourceException)
        {
            return def;
        }
    }
}
