/*
 * Fills the static delegate fields of a type found by metadata token, pointing each one at a
 * method found from that field's own token. The static constructor caches the manifest module,
 * which the binding step needs.
 */
using System;

namespace eMkLRuIQjhWFDUkSDO
{
    using System; using System.Collections.Generic; using System.Linq; using System.Text; using System.Threading.Tasks; using System.IO;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    internal class DelegateProxyLoader
    {
        #region CIL_Code
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void BindProxyDelegates(int typemdt)
        {
            // typemdt is a TypeDef row number, so 5 becomes token 0x02000005.
            Type type = _manifestModule.ResolveType(0x02000000 + typemdt);

            FieldInfo[] fields = type.GetFields();

            foreach (FieldInfo f in fields)
            {
                // Adding 0x06000000 turns field token 0x04000003 into 0x0A000003, a MemberRef
                // token with the same row number.
                MethodInfo m = (MethodInfo)_manifestModule.ResolveMethod(f.MetadataToken + 0x06000000);
                // The resolved type is also the delegate type, and the null target requires every
                // field to be static.
                f.SetValue(null, Delegate.CreateDelegate(type, m));

            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static DelegateProxyLoader()
        {
            LibraryLoader.LibraryLoaderStub.Initialize();
            _manifestModule = typeof(DelegateProxyLoader).Assembly.ManifestModule;
        }
        internal static Module _manifestModule;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public DelegateProxyLoader()
        {
            LibraryLoader.LibraryLoaderStub.Initialize();
        }

        internal delegate void ObjectCallback(Object o);
        #endregion
    }
}
