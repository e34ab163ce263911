/*
 * Reads and writes registry values under HKEY_LOCAL_MACHINE, chiefly to find installed SQL Server
 * instances and product settings. Most methods use Microsoft.Win32.Registry directly. When a value
 * is missing from the default view, GetRegKeyValue falls back to Get64BitRegistryKey. That method
 * calls the Win32 registry API with the 64-bit view flag, so a 32-bit process can see keys that
 * would otherwise be redirected under Wow6432Node. TransferKeyName maps a root key name to one of
 * the predefined handle constants used on that native path.
 */
using System;
using System.Runtime.InteropServices;
using System.ServiceProcess;

//---------------------------------------------
// C                                  版本[6.6.3]
// V modReg
// D 注册表操作
// ---------------------------------------------     


namespace ESCreateDB
{
    public class modReg
    {
        public const string cstRegKey = @"Software\Cynoren\ES2016";
        public const string cstModule = @"module";
        public const string cstVersion = @"version";
        public const string cstClientHost = @"clientHost";

        /// <summary>
        /// cstSqlRegKey and cstKeyName locate the SQL Server instance list, and cstParentKeyName is
        /// the root that GetRegKeyValue passes to the 64-bit read.
        /// </summary>
        public const string cstSqlRegKey = @"Software\Microsoft\Microsoft SQL Server";
        public const string cstParentKeyName = "HKEY_LOCAL_MACHINE";
        public const string cstKeyName = "InstalledInstances";

        /// <summary>
        /// These are the Win32 predefined root-key handles; 0x80000004 is not among them.
        /// </summary>
        static UIntPtr HKEY_CLASSES_ROOT = new UIntPtr(0x80000000);
        static UIntPtr HKEY_CURRENT_USER = new UIntPtr(0x80000001);
        static UIntPtr HKEY_LOCAL_MACHINE = new UIntPtr(0x80000002);
        static UIntPtr HKEY_USERS = new UIntPtr(0x80000003);
        static UIntPtr HKEY_CURRENT_CONFIG = new UIntPtr(0x80000005);

        [DllImport("Kernel32.dll", CharSet = CharSet.Auto, ExactSpelling = false, SetLastError = true)]
        public static extern bool Wow64DisableWow64FsRedirection(ref IntPtr ptr);


        [DllImport("Kernel32.dll", CharSet = CharSet.Auto, ExactSpelling = false, SetLastError = true)]
        public static extern bool Wow64RevertWow64FsRedirection(IntPtr ptr);


        [DllImport("Advapi32.dll", CharSet = CharSet.Auto, ExactSpelling = false, SetLastError = true)]
        public extern static uint RegOpenKeyEx(UIntPtr hKey, string lpSubKey, uint ulOptions, int samDesired, out IntPtr phkResult);


        [DllImport("Advapi32.dll", CharSet = CharSet.Auto, ExactSpelling = false, SetLastError = true)]
        extern public static long RegDisableReflectionKey(IntPtr hKey);

        [DllImport("Advapi32.dll", CharSet = CharSet.Auto, ExactSpelling = false, SetLastError = true)]
        extern public static long RegEnableReflectionKey(IntPtr hKey);


        [DllImport("Advapi32.dll", CharSet = CharSet.Auto, ExactSpelling = false, SetLastError = true)]
        extern static int RegQueryValueEx(IntPtr hKey, string lpValueName, int lpReserved, out uint lpType, char[] lpData, ref uint lpcbData);


        /// <summary>
        /// 获取注册表中全部的数据库实例名称
        /// </summary>
        /// <returns>若无数据库实例为返回null</returns>
	    public static string[] GetDBInstances_()
        {
            string[] Instance = null;

            // InstalledInstances is a multi-string value of instance names. A missing SQL Server
            // key returns null without trying the Wow6432Node path.
            Microsoft.Win32.RegistryKey reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(cstSqlRegKey, false);

            if (reg == null)
                return null;

            if (reg.GetValue(cstKeyName) == null)
            {
                // The 32-bit node is consulted only when the value is absent from the normal key.
                reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\Microsoft\Microsoft SQL Server", false);
                if (reg == null)
                    return null;

                if (reg.GetValue(cstKeyName) != null)
                {
                    Instance = (string[])reg.GetValue(cstKeyName);
                    // An empty list becomes null, so the method returns either null or a non-empty
                    // array.
                    if (Instance.Length == 0)
                        Instance = null;
                    return Instance;
                }
                else
                    return null;
            }
            else
            {
                Instance = (string[])reg.GetValue(cstKeyName);
                if (Instance.Length == 0)
                    Instance = null;
                return Instance;
            }
        }

        private static UIntPtr TransferKeyName(string keyName)
        {
            switch (keyName)
            {
                // Any unrecognised name, and HKEY_CLASSES_ROOT itself, falls to the default and
                // maps to HKEY_CLASSES_ROOT.
                default:
                    return HKEY_CLASSES_ROOT;

                case "HKEY_CURRENT_USER":
                    return HKEY_CURRENT_USER;

                case "HKEY_LOCAL_MACHINE":
                    return HKEY_LOCAL_MACHINE;

                case "HKEY_USERS":
                    return HKEY_USERS;
                case "HKEY_CURRENT_CONFIG":
                    return HKEY_CURRENT_CONFIG;
            }
        }

        /// <summary>
        /// Reads a value through the 64-bit registry view. The returned string ends before the
        /// first '\0' character, so it is empty when nothing was read.
        /// </summary>
        public static string Get64BitRegistryKey(string parentKeyName, string subKeyName, string keyName)
        {//in 64 bit os, regedit is redirected, word6432node 

            int KEY_QUERY_VALUE = 0x0001;
            int KEY_WOW64_64KEY = 0x0100;
            // KEY_QUERY_VALUE allows reading values, and KEY_WOW64_64KEY asks for the 64-bit
            // registry view even from a 32-bit process.
            int samDesired = (KEY_QUERY_VALUE | KEY_WOW64_64KEY);

            try
            {
                UIntPtr hKey = TransferKeyName(parentKeyName);
                IntPtr regKeyHandle = IntPtr.Zero;
                char[] lpData = new char[1024];
                uint lpcbData = 1024;
                uint lpType = 0;

                IntPtr ptr = IntPtr.Zero;
                // File-system redirection is turned off for the calling thread only around the
                // query. If that call fails, the query is skipped and the zero-filled buffer gives
                // an empty string.
                if (Wow64DisableWow64FsRedirection(ref ptr))
                {
                    RegOpenKeyEx(hKey, subKeyName, 0, samDesired, out regKeyHandle);
                    RegDisableReflectionKey(regKeyHandle);
                    RegQueryValueEx(regKeyHandle, keyName, 0, out lpType, lpData, ref lpcbData);
                    RegEnableReflectionKey(regKeyHandle);
                }

                // Redirection is reverted whether or not disabling it succeeded.
                Wow64RevertWow64FsRedirection(ptr);

                return new string(lpData).Split('\0')[0];
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        /// <summary>
        /// 获取注册表中获得集群名称
        /// </summary>
        /// <returns></returns>
        public static string GetCluster()
        {
            // A missing key or ClusterName value gives an empty string rather than null.
            Microsoft.Win32.RegistryKey reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\MSSQLSERVER\Cluster", false);
            if (reg == null)
                return "";
            if (reg.GetValue("ClusterName") == null)
                return "";
            else
                return reg.GetValue("ClusterName").ToString();
        }

        /// <summary>
        /// 取注册表的值
        /// </summary>
        /// <param name="keyName"></param>
        /// <param name="valueName"></param>
        /// <returns></returns>
        public static string GetRegKeyValue(string KeyName, string valueName)
        {
            // A missing key returns an empty string. A missing value falls back to the 64-bit view
            // read, and any exception from that read also returns an empty string.
            Microsoft.Win32.RegistryKey reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(KeyName, false);
            if (reg == null)
                return "";

            if (reg.GetValue(valueName) == null)
            {
                try
                {
                    string v = Get64BitRegistryKey(cstParentKeyName, KeyName, valueName);
                    return v;
                }
                catch (Exception e)
                {
                    return "";
                }
            }

            else
                return reg.GetValue(valueName).ToString();
        }
        /// <summary>
        /// 保存注册表的值
        /// </summary>
        /// <param name="KeyName"></param>
        /// <param name="subKey"></param>
        /// <param name="v"></param>
	    public static void SetRegKeyValue_str(string KeyName, string subKey, string v)
        {
            // The key is opened writable under HKLM, and a missing key is not created, so the call
            // just returns. subKey is used as the value name, and the value is stored as a string.
            Microsoft.Win32.RegistryKey reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(KeyName, true);
            if (reg == null)
                return;
            reg.SetValue(subKey, v);
        }
        /// <summary>
        /// 检查注册表项是否存在
        /// </summary>
        /// <param name="KeyName"></param>
        /// <returns></returns>
	    public static bool CheckRegKeyExist(string KeyName)
        {
            // Only HKLM is checked, and the opened key serves only as an existence test.
            Microsoft.Win32.RegistryKey reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(KeyName, false);
            if (reg == null)
                return false;
            return true;
        }
    }
}
