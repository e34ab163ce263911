/*
 * Reads values and subkey names from the registry for CaxRegistry, turning absent keys into empty
 * results instead of errors. GetSubKeyNamesAllViews opens the hive in both the 64-bit and 32-bit
 * views, so products are found whichever view holds them. GetRegistryValue reads a single value as
 * text.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;
using System.Windows.Forms;
using BraneNo;

class RegistryReader
{
    /// <summary>
    /// 读取指定基健下子健的值
    /// </summary>
    /// <param name="key"></param>
    /// <param name="sSubKeyName"></param>
    /// <param name="pName"></param>
    /// <returns></returns>
    public static string GetRegistryValue(RegistryKey key, string sSubKeyName, string pName)
    {
        // Returns an empty string both when the subkey cannot be opened and when the value is
        // absent.
        string sSubKeyValue = "";
        string sTempValue = "";
        bool bCon = TryGetRegistryValue(key, sSubKeyName, pName, ref sTempValue);
        if (bCon)
        {
            sSubKeyValue = sTempValue;
        }
        return sSubKeyValue;
    }

    private static bool TryGetRegistryValue(RegistryKey key, string subKey, string vName, ref string rv)
    {
        RegistryKey hKey = key.OpenSubKey(subKey, false);
        if (hKey == null)
        {
            return false;
        }
        // A missing value yields the default empty string; non-string data goes through ToString,
        // so a DWORD comes back as decimal text.
        rv = hKey.GetValue(vName, "").ToString();
        return true;
    }

    /// <summary>
    /// 分别在x64和x86注册表视图中读取指定路径下的子项名称，并合并返回（先x64，后x86）。
    /// 防止程序位数跟操作系统不匹配而读不到子项的问题。
    /// </summary>
    /// <param name="selectHiv"></param>
    /// <param name="regHiveValue"></param>
    /// <returns></returns>
    internal static string[] GetSubKeyNamesAllViews(RegistryHive selectHiv, string regHiveValue)
    {

        string[] keys = new string[] { };
        string[] X64keys = new string[] { };
        string[] X86keys = new string[] { };
        // A failure opening either view is swallowed, leaving that view's list empty.
        try
        {
            RegistryKey currKey_x64 = RegistryExtensions.OpenBaseKey(selectHiv, RegistryExtensions.RegistryHiveType.X64);
            X64keys = GetSubKeyNames(currKey_x64, regHiveValue);
        }
        catch
        {
        }
        if (X64keys == null)
        {
            X64keys = new string[] { };
        }
        try
        {

            RegistryKey currKey_x86 = RegistryExtensions.OpenBaseKey(selectHiv, RegistryExtensions.RegistryHiveType.X86);
            X86keys = GetSubKeyNames(currKey_x86, regHiveValue);

        }
        catch
        {
        }
        if (X86keys == null)
        {
            X86keys = new string[] { };
        }
        if (X64keys.Length == 0 && X86keys.Length == 0)
        {
            return keys;
        }
        // Concatenates without removing duplicates: 2 x64 names and 1 x86 name give 3 entries,
        // with the x86 name at index 2.
        keys = new string[X64keys.Length + X86keys.Length];
        if (X64keys.Length > 0)
        {
            X64keys.CopyTo(keys, 0);
        }
        if (X86keys.Length > 0)
        {
            Array.Copy(X86keys, 0, keys, X64keys.Length, X86keys.Length);
        }
        return keys;
    }

    internal static string[] GetSubKeyNames(RegistryKey key, string subKey)
    {
        RegistryKey hKey = key.OpenSubKey(subKey, false);
        if (hKey == null)
        {
            // Null, not an empty array, signals a missing path; GetSubKeyNamesAllViews turns it
            // back into an empty array.
            return null;
        }
        return hKey.GetSubKeyNames();
    }

    public static RegistryKey LocalMachineRoot = Registry.LocalMachine;
}
