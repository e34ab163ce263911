using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.Resources;

[GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), DebuggerNonUserCode]
internal class StringResources
{
	private static ResourceManager resourceManager;

	private static CultureInfo resourceCulture;

	[EditorBrowsable(EditorBrowsableState.Advanced)]
	internal static ResourceManager Manager
	{
		get
		{
			bool flag = object.ReferenceEquals(StringResources.resourceManager, null);
			if (flag)
			{
				ResourceManager resourceManager = new ResourceManager("J{z <0;\\\\t0InHQeU\\+wty2c(y'", typeof(StringResources).Assembly);
				StringResources.resourceManager = resourceManager;
			}
			return StringResources.resourceManager;
		}
	}

	[EditorBrowsable(EditorBrowsableState.Advanced)]
	internal static CultureInfo Culture
	{
		get
		{
			return StringResources.resourceCulture;
		}
		set
		{
			StringResources.resourceCulture = value;
		}
	}

	internal StringResources()
	{
	}
}
