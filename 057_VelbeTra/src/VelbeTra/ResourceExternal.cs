/*
 * Static holder for one shared ResourceManager, null until something assigns it.
 */
namespace VelbeTra
{
    using System.Resources;

    public static class ResourceExternal
    {
        private static ResourceManager resourceManager;
    }
}
