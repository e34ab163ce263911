/*
 * Reads and writes values under HKEY_LOCAL_MACHINE and finds installed SQL Server instance names.
 * A value is first read through the managed Registry API. When it is missing there,
 * Get64BitRegistryKey opens the key again through Win32 calls with the 64-bit view flag, so a
 * 32-bit process can reach values kept in the 64-bit view. GetDBInstances_ and GetRegKeyValue both
 * follow this pattern. cstRegKey is the key modCustomSetting falls back to for the version.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Security.AccessControl;

/// <summary>
/// Summary description for modReg.
/// </summary>
public class modReg
{
    [DllImport("Kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern bool Wow64DisableWow64FsRedirection(ref IntPtr ptr);

    [DllImport("Kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern bool Wow64RevertWow64FsRedirection(IntPtr ptr);

    [DllImport("Advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern UInt32 RegOpenKeyEx(
UIntPtr hKey, string lpSubKey, UInt32 ulOptions, int samDesired, out IntPtr phkResult);

    [DllImport("Advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern Int64 RegDisableReflectionKey(IntPtr hKey);

    [DllImport("Advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern Int64 RegEnableReflectionKey(IntPtr hKey);

    [DllImport("Advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
    static extern int RegQueryValueEx(IntPtr hKey, string lpValueName, int lpReserved, out uint lpType, [Out] char[] lpData, ref uint lpcbData);

    #region 二:2007版以后
    /// <summary>
    /// Subkey under HKEY_LOCAL_MACHINE holding this program's values; cstVersion matches the
    /// "version" value used by modCustomSetting.
    /// </summary>
    public const string cstRegKey = @"Software\Cynoren\ES2016";
    public const string cstModule = "module";
    public const string cstVersion = "version";
    public const string cstClientHost = "clientHost";

    public const string cstSqlRegKey = @"Software\Microsoft\Microsoft SQL Server";  //SMC版本
    public const string cstParentKeyName = "HKEY_LOCAL_MACHINE";//以下2个常量用来获取64位服务器SQL多实例时，正确的注册表路径
    public const string cstKeyName = "InstalledInstances";

    /// <summary>
    /// 获取SQL组件实例
    /// </summary>
    /// <returns></returns>
    public static string[] GetDBInstances_()
    {
        // Null, not an empty array, means no instance names were found; every early return passes
        // it on unchanged.
        string[] allInstanceNames = null;
        RegistryKey subkey = Registry.LocalMachine.OpenSubKey(cstSqlRegKey, false);
        if (subkey == null)
            return allInstanceNames;
        if (subkey.GetValue(cstKeyName) == null)//win7及服务器2008不能用这种方式来获取实例
        {
            //软件基于32位编译，获取64位操作系统SQL实例时，读取的是32位注册表路径下的值
            //因此用传统的方法读取64位注册表路径下的值
            string instanceNames = Get64BitRegistryKey(cstParentKeyName, cstSqlRegKey, cstKeyName);
            if (string.IsNullOrEmpty(instanceNames))
                return allInstanceNames;
            // The multi-string value comes back as names separated by NUL characters, so empty
            // entries are skipped.
            string[] ary = instanceNames.Split(new char[] { '\0' });
            string newInstances;
            int i;
            newInstances = "";
            for (i = 0; i < ary.Length; i++)
            {
                if (!string.IsNullOrEmpty(ary[i]))
                    Pubfunc.f_appItemToList(ary[i], ref newInstances, ",", false);
            }
            if (string.IsNullOrEmpty(newInstances))
                return allInstanceNames;
            allInstanceNames = newInstances.Split(new char[] { ',' });
        }
        else
        {
            // Here the value is visible in the current view and is cast straight to a string
            // array. An empty array becomes null, matching the other branch.
            allInstanceNames = (String[])subkey.GetValue(cstKeyName);
            if (allInstanceNames.Length == 0)
                allInstanceNames = null;
        }
        return allInstanceNames;
    }

    /// <summary>
    /// Win32 predefined root key handles, passed to RegOpenKeyEx as hKey.
    /// </summary>
    private static UIntPtr HKEY_CLASSES_ROOT = (UIntPtr)(0x80000000);
    private static UIntPtr HKEY_CURRENT_USER = (UIntPtr)(0x80000001);
    private static UIntPtr HKEY_LOCAL_MACHINE = (UIntPtr)(0x80000002);
    private static UIntPtr HKEY_USERS = (UIntPtr)(0x80000003);
    private static UIntPtr HKEY_CURRENT_CONFIG = (UIntPtr)(0x80000005);

    /// <summary>
    /// Maps a full root key name to its handle. Any name not listed, including short forms such as
    /// "HKLM", falls back to HKEY_CLASSES_ROOT.
    /// </summary>
    private static UIntPtr TransferKeyName(string keyName)
    {
        switch (keyName)
        {
            case "HKEY_CLASSES_ROOT":
                return HKEY_CLASSES_ROOT;
            case "HKEY_CURRENT_USER":
                return HKEY_CURRENT_USER;
            case cstParentKeyName:
                return HKEY_LOCAL_MACHINE;
            case "HKEY_USERS":
                return HKEY_USERS;
            case "HKEY_CURRENT_CONFIG":
                return HKEY_CURRENT_CONFIG;
        }
        return HKEY_CLASSES_ROOT;
    }

    /// <summary>
    /// 编写此方法用于解决软件基于32位编译，获取64位操作系统SQL实例时，读取的是32位注册表路径下的值
    /// </summary>
    /// <param name="parentKeyName"></param>
    /// <param name="subKeyName"></param>
    /// <param name="keyName"></param>
    /// <returns></returns>
    public static string Get64BitRegistryKey(string parentKeyName, string subKeyName, string keyName)
    {
        
        // KEY_QUERY_VALUE allows reading values, and KEY_WOW64_64KEY requests the 64-bit view;
        // together they give 0x0101.
        int KEY_QUERY_VALUE = 0x0001;
        int KEY_WOW64_64KEY = 0x0100;
        int fullDesired = KEY_QUERY_VALUE | KEY_WOW64_64KEY;
        try
        {
            UIntPtr keyType = TransferKeyName(parentKeyName);
            IntPtr open = IntPtr.Zero;
            IntPtr aaa = IntPtr.Zero;
            // The value is read into a buffer of 1024 chars; only the part written is returned,
            // without trailing NULs.
            char[] data = new char[1024];
            string result = "";
            uint size = 1024;
            uint type = 0;
            // The query's return code decides the result; when the key or the value is missing, the
            // result is an empty string.
            if (modReg.Wow64DisableWow64FsRedirection(ref aaa))
            {
                modReg.RegOpenKeyEx(keyType, subKeyName, 0, fullDesired, out open);
                modReg.RegDisableReflectionKey(open);
                if (modReg.RegQueryValueEx(open, keyName, 0, out type, data, ref size) == 0)
                    result = new string(data, 0, Math.Min(data.Length, (int)(size / 2))).TrimEnd('\0');
                modReg.RegEnableReflectionKey(open);
            }
            modReg.Wow64RevertWow64FsRedirection(aaa);
            return result;
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }

    /// <summary>
    /// Returns the ClusterName value under the SQL Server cluster key, or an empty string when the
    /// key or the value is absent. Only the current registry view is searched.
    /// </summary>
    public static string GetCluster()
    {
        RegistryKey subkey = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\MSSQLSERVER\Cluster", false);
        if (subkey == null)
            return "";
        if (subkey.GetValue("ClusterName") == null)
            return "";
        return subkey.GetValue("ClusterName").ToString();
    }

    /// <param name="KeyName">注册表子键名</param>
    /// <param name="valueName">注册表中的字段名称</param>
    /// <returns></returns>
    public static string GetRegKeyValue(string KeyName, string valueName)
    {
        RegistryKey subkey;
        string mValue;
        // The 64-bit fallback runs only when the key exists in the current view but lacks the
        // value; a key missing there returns an empty string at once. A failed 64-bit read also
        // gives an empty string.
        subkey = Registry.LocalMachine.OpenSubKey(KeyName, false);
        if (subkey == null)
            return "";
        //因为注册表应用选择机制问题，有时候在32位系统上编译的路径会跑到64位路径上，这里返回null，取64位路径
        if (subkey.GetValue(valueName) == null)
        {
            try
            {
                mValue = Get64BitRegistryKey(cstParentKeyName, KeyName, valueName);
                return mValue;
            }
            catch (Exception)
            {
                return "";
            }
        }
        else
            return subkey.GetValue(valueName).ToString();
    }

    /// <summary>
    /// 设置指定注册表值
    /// </summary>
    public static void SetRegKeyValue_str(string KeyName, string subKey, string v)
    {
        RegistryKey reg;
        // Opens the key for writing. A missing key is not created, so the write is skipped without
        // error; the value is stored as a string.
        reg = Registry.LocalMachine.OpenSubKey(KeyName, true);
        if (reg == null)
            return;
        reg.SetValue(subKey, v);
    }

    /// <summary>
    /// 判断注册表项是否存在
    /// </summary>
    /// <param name="KeyName">注册表键名</param>
    /// <returns></returns>
    public static bool CheckRegKeyExist(string KeyName)
    {
        // Checks only the current registry view, without the 64-bit fallback that GetRegKeyValue
        // uses.
        RegistryKey subkey = Registry.LocalMachine.OpenSubKey(KeyName, false);
        return subkey != null;
    }
    #endregion
}
