namespace VelbeTra
{
    using Microsoft.Win32;

    public class Reg
    {
        /// <summary>
        /// The first pair of keys is used by 64-bit code, and the Wow6432Node pair is the same
        /// location as a 32-bit process sees it on a 64-bit system.
        /// </summary>
        public const string cstRegKey = @"Software\Cynoren\ES2016";
        public const string cstRegKeyX64 = @"Software\Wow6432Node\Cynoren\ES2016";

        public const string cstRegKey_im = @"Software\Cynoren\eTALK";
        public const string cstRegKey_imX64 = @"Software\Wow6432Node\Cynoren\eTALK";
        public static RegistryKey HKEY_LOCAL_MACHINE = Registry.LocalMachine;

        /// <summary>
        /// The value of name under root\subKey as text; empty when the key or the value is missing.
        /// </summary>
        public static string GetRegKeyValue(RegistryKey root, string subKey, string name)
        {
            using (RegistryKey key = root.OpenSubKey(subKey))
            {
                object v = key == null ? null : key.GetValue(name);
                return v == null ? "" : v.ToString();
            }
        }
    }
}
