/*
 * Lazily creates a ResourceManager over this assembly's embedded resources and caches it in a
 * static field. A culture value is stored beside it.
 */
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.Resources;

[DebuggerNonUserCode, GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
internal class LanguageResources
{
    /// <summary>
    /// Built on first access and then reused for every later read.
    /// </summary>
    private static System.Resources.ResourceManager resourceMan;
    /// <summary>
    /// Stays null until a caller assigns Culture.
    /// </summary>
    private static CultureInfo resourceCulture;

    internal LanguageResources()
    {
    }

    [EditorBrowsable(EditorBrowsableState.Advanced)]
    internal static System.Resources.ResourceManager ResourceManager
    {
        get
        {
            if (ReferenceEquals(resourceMan, null))
            {
                // Resources are looked up under this literal base name, in the assembly that
                // defines this class.
                System.Resources.ResourceManager manager = new System.Resources.ResourceManager("jgB=\\*E4o|m4s0D{I{\\*$T=/\\*3\"", typeof(LanguageResources).Assembly);
                resourceMan = manager;
            }
            return resourceMan;
        }
    }

    [EditorBrowsable(EditorBrowsableState.Advanced)]
    internal static CultureInfo Culture
    {
        get
        {
            return resourceCulture;
        }
        set
        {
            resourceCulture = value;
        }
    }
}
