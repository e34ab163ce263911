/*
 * Fills the static fields of a type with delegates. The type is found by an offset number in this
 * assembly's manifest module, and each field's method is resolved from its metadata token plus a
 * fixed offset.
 */
using System;
using System.Reflection;
namespace RuntimeSupport
{
	internal class DelegateBinder
	{
		internal static Module s_module;

		internal delegate void ObjectCallback(object o);

		internal static void BindDelegates(int typemdt)
		{
			Type type = s_module.ResolveType(0x02000000 + typemdt);
			foreach (FieldInfo fieldInfo in type.GetFields())
			{
				MethodInfo method = (MethodInfo)s_module.ResolveMethod(fieldInfo.MetadataToken + 100663296);
				fieldInfo.SetValue(null, Delegate.CreateDelegate(type, method));
			}
		}

		static DelegateBinder()
		{
			s_module = typeof(DelegateBinder).Assembly.ManifestModule;
		}
	}
}
