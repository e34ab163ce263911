using Microsoft.Win32;

namespace BraneNo
{
    /// <summary>
    /// Opens a registry hive in its 64-bit or 32-bit view, whatever the bitness of this process.
    /// </summary>
    internal static class RegistryExtensions
    {
        public enum RegistryHiveType
        {
            X86,
            X64
        }

        public static RegistryKey OpenBaseKey(RegistryHive hive, RegistryHiveType type)
        {
            return RegistryKey.OpenBaseKey(hive, type == RegistryHiveType.X64 ? RegistryView.Registry64 : RegistryView.Registry32);
        }
    }
}
