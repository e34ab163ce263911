/*
 * Holds an empty static Initialize method marked never to be inlined, beside a static flag set to
 * false.
 */
namespace LibraryLoader
{
    class LibraryLoaderStub
    {
        static bool loaded=false;
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void Initialize()
        {
        }
    }
}
