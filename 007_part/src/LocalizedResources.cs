using System.Diagnostics;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Security.Permissions;
using System.ComponentModel.Design.Serialization;
using System.Drawing.Printing;
using System.Reflection;
using System.Resources;
using System.Security;
using System.Drawing.Text;
using Microsoft.Win32;


[GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), DebuggerNonUserCode]
internal class LocalizedResources
{
	private static global::System.Resources.ResourceManager resourceManagerInstance;

	private static global::System.Globalization.CultureInfo resourceCulture;

	internal LocalizedResources()
	{
	}

	[EditorBrowsable(EditorBrowsableState.Advanced)]
	internal static global::System.Resources.ResourceManager Resources
	{
		get
		{
			if (object.ReferenceEquals(resourceManagerInstance, null))
			{
				global::System.Resources.ResourceManager resourceManager = new global::System.Resources.ResourceManager("\\+JsEA!`?<:SuM\\+BDuEjLB=K-!", typeof(LocalizedResources).Assembly);
				resourceManagerInstance = resourceManager;
			}
			return resourceManagerInstance;
		}
	}

	[EditorBrowsable(EditorBrowsableState.Advanced)]
	internal static global::System.Globalization.CultureInfo Culture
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
