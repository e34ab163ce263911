/*
 * Wraps registry access. HKLM lookups try Software and then Software\WOW6432Node; the 64 and 32
 * variants use only one of the two, and there are HKCU and HKCR helpers as well. It can rename a
 * key by copying its whole tree and then deleting the old one. It also searches or clears Office
 * DisabledItems entries under HKCU that mention cstJalbeLiaConnect.
 */
using Microsoft.Win32;
using System;
using System.Linq;
using System.Text;

public class modReg
{
    public const string cstRegKey_Software = @"Software";
    public const string cstRegKey_Software64 = @"Software\WOW6432Node";
    /// <summary>
    /// keyName arguments start with a backslash, so joining them with cstRegKey_Software gives a
    /// full path under HKLM.
    /// </summary>
    public const string cstRegKey_ES = @"\Cynoren\ES2016";
    public const string cstModule = "module";
    public const string cstAppPath= "appPath";
    public const string cstVersion = "version";
    public const string cstVersion1 = "PersonalVersionNumber"; //WPS版本号
    //Office DisabledItems check use
    public const string cstDisabledItems = "DisabledItems"; //禁用项
    public const string cstJalbeLiaConnect = "JalbeLia.Connect";

    public const string cstRegKey_King = @"Software\Kingsoft\Office\6.0\Common";

    /// <summary>
    /// Returns "" and never null when the key or value is missing in both views. Which physical
    /// view "Software" maps to depends on the bitness of this process, because the default registry
    /// view is used.
    /// </summary>
    public static string GetRegKeyValue(string keyName, string valueName)
    {
        string key = cstRegKey_Software + keyName;
        RegistryKey rk = Registry.LocalMachine.OpenSubKey(key, false);
        if (rk == null)
        {
            key = cstRegKey_Software64 + keyName;
            rk = Registry.LocalMachine.OpenSubKey(key, false);
        }

        if (rk == null)
        {
            return "";
        }
        if (rk.GetValue(valueName) == null)
        {
            return "";
        }
        return rk.GetValue(valueName).ToString();
    }

    /// <summary>
    /// Reads under Software only, with no fallback.
    /// </summary>
    public static string GetRegKeyValue64(string keyName, string valueName)
    {
        string key = cstRegKey_Software + keyName;
        RegistryKey rk = Registry.LocalMachine.OpenSubKey(key, false);
        if (rk == null)
        {
            return "";
        }
        if (rk.GetValue(valueName) == null)
        {
            return "";
        }
        return rk.GetValue(valueName).ToString();
    }

    public static string GetRegKeyValue32(string keyName, string valueName)
    {
        // Reads under Software\WOW6432Node only, with no fallback.
        string key = cstRegKey_Software64 + keyName;
        RegistryKey rk = Registry.LocalMachine.OpenSubKey(key, false);
        if (rk == null)
        {
            return "";
        }
        if (rk.GetValue(valueName) == null)
        {
            return "";
        }
        return rk.GetValue(valueName).ToString();
    }

    public static RegistryKey GetRegistryKey(string keyName, bool writable = true)
    {
        string key = cstRegKey_Software + keyName;
        // Opens writable by default, which under HKLM needs the elevation requested in
        // Program.Main. Returns null when the key exists in neither view.
        RegistryKey rk = Registry.LocalMachine.OpenSubKey(key, writable);
        if (rk == null)
        {
            key = cstRegKey_Software64 + keyName;
            rk = Registry.LocalMachine.OpenSubKey(key, writable);
        }
        return rk;
    }

    public static bool CheckRegKeyExist(string keyName)
    {
        string key = cstRegKey_Software + keyName;
        RegistryKey rk = Registry.LocalMachine.OpenSubKey(key, false);
        if (rk == null)
        {
            key = cstRegKey_Software64 + keyName;
            rk = Registry.LocalMachine.OpenSubKey(key, false);
        }
        // True when the key exists in either of the two views.
        return rk != null;
    }

    public static bool CheckRegKeyExist64(string keyName)
    {
        string key = cstRegKey_Software + keyName;
        RegistryKey rk = Registry.LocalMachine.OpenSubKey(key, false);
        return rk != null;
    }

    public static bool CheckRegKeyExist32(string keyName)
    {
        string key = cstRegKey_Software64 + keyName;
        RegistryKey rk = Registry.LocalMachine.OpenSubKey(key, false);
        return rk != null;
    }

    //Current User
    public static RegistryKey GetRegistryKey_CurrentUser(string KeyName, bool writable = true)
    {
        // Unlike the HKLM helpers, no Software prefix is added, so callers pass the full path, as
        // with cstRegKey_King.
        return Registry.CurrentUser.OpenSubKey(KeyName, writable);
    }

    public static bool CheckRegKeyExist_CurrentUser(string KeyName)
    {
        RegistryKey currenserKey = Registry.CurrentUser.OpenSubKey(KeyName, false);
        return currenserKey != null;
    }

    public static string GetRegKeyValue_CurrentUser(string keyName, string valueName)
    {
        RegistryKey rk = Registry.CurrentUser.OpenSubKey(keyName, false);
        if (rk == null)
        {
            return "";
        }
        if (rk.GetValue(valueName) == null)
        {
            return "";
        }
        return rk.GetValue(valueName).ToString();
    }

    //classesroot
    public static RegistryKey GetRegistryKey_ClassesRoot(string KeyName, bool writable = true)
    {
        return Registry.ClassesRoot.OpenSubKey(KeyName, writable);
    }
    /// <summary>
    /// Renames a key by copying all its values and subkeys to newName and then deleting the old
    /// tree. p must be opened writable for CreateSubKey and DeleteSubKeyTree to work. If newName
    /// already exists, the copied values are merged into it.
    /// </summary>
    public static void ReName_ClassesRoot(RegistryKey p, string oldName, string newName)
    {
        if (p == null)
        {
            return;
        }

        RegistryKey sour = p.OpenSubKey(oldName);
        if (sour == null)
        {
            return;
        }

        // The copy finishes before the delete, so the old tree is removed only after the new one
        // is written.
        RegistryKey target = p.CreateSubKey(newName);
        _CopyReg(sour, target);
        p.DeleteSubKeyTree(oldName, false); //这里可以使用false
    }
    /// <summary>
    /// Copies the values of each level before recursing into its subkeys, so old\A\B ends up as
    /// new\A\B.
    /// </summary>
    private static void _CopyReg(RegistryKey source, RegistryKey target)
    {
        _CopyValue(source, target);

        string[] subNames = source.GetSubKeyNames();
        if (subNames.Length == 0)
        {
            return;
        }

        RegistryKey sourceSub; RegistryKey targetSub;
        foreach (string subName in subNames)
        {
            sourceSub = source.OpenSubKey(subName);
            targetSub = target.CreateSubKey(subName);
            _CopyReg(sourceSub, targetSub);
        }
    }
    private static void _CopyValue(RegistryKey source, RegistryKey target)
    {
        string[] aValueNames = source.GetValueNames();
        foreach (string valueName in aValueNames)
        {
            // Passing the value kind keeps the stored type, so a DWORD is written back as a DWORD
            // and not converted to a string.
            target.SetValue(valueName, source.GetValue(valueName), source.GetValueKind(valueName));
        }
    }

    //Office禁用项
    /// <summary>
    /// 查找Office中的禁用项中是否包含对应关键字的内容
    /// </summary>
    public static bool FindOfficeAddinDisabledItems()
    {
        string sKey = @"Software\Microsoft\Office";
        // The search covers every version and application key under HKCU\Software\Microsoft\Office
        // and stops at the first match.
        RegistryKey key = Registry.CurrentUser.OpenSubKey(sKey);
        bool find = false;
        if (key != null) FindOfficeAddinDisabledItems(key, cstJalbeLiaConnect, ref find);
        return find;
    }
    //key：顶级节点
    private static void FindOfficeAddinDisabledItems(RegistryKey key, string addinKeyWord, ref bool find)
    {
        // A key whose full name contains DisabledItems, in any case, is scanned as the list and
        // not descended into.
        if (key.Name.ToUpper().Contains(cstDisabledItems.ToUpper())) //需要找到HKEY_CURRENT_USER\Software\Microsoft\Office\14.0\Excel\Resiliency\DisabledItems 节点
        {
            try
            {
                // Each value is decoded as UTF-16 bytes and matched case-insensitively. A
                // non-binary value makes the cast throw, and the catch leaves find unchanged.
                find = !string.IsNullOrEmpty(key.GetValueNames().FirstOrDefault(s => Encoding.Unicode.GetString((byte[])key.GetValue(s)).ToUpper().Contains(addinKeyWord.ToUpper())));
            }
            catch
            {
            }
        }
        else if (key.SubKeyCount > 0)
        {
            foreach (var sub in key.GetSubKeyNames())
            {
                try
                {
                    // A subkey that cannot be opened gives null, and the exception from the
                    // recursive call is caught, so the scan moves on to the next sibling.
                    FindOfficeAddinDisabledItems(key.OpenSubKey(sub), addinKeyWord, ref find);
                    if (find)
                    {
                        break;
                    }
                }
                catch (Exception)
                {
                }
            }
        }
    }

    //Office禁用项
    /// <summary>
    /// 删除Office中的禁用项中是否包含对应关键字的内容
    /// </summary>
    public static void DeleteOfficeAddinDisabledItems()
    {
        string sKey = @"Software\Microsoft\Office";
        // Opened writable, and each subkey below is opened writable as well, so DeleteValue is
        // allowed at the DisabledItems level.
        RegistryKey key = Registry.CurrentUser.OpenSubKey(sKey, true);
        if (key != null) DeleteOfficeAddinDisabledItems(key, cstJalbeLiaConnect);
    }
    //key：顶级节点
    private static void DeleteOfficeAddinDisabledItems(RegistryKey key, string addinKeyWord)
    {
        if (key.Name.ToUpper().Contains(cstDisabledItems.ToUpper())) //需要找到HKEY_CURRENT_USER\Software\Microsoft\Office\14.0\Excel\Resiliency\DisabledItems 节点
        {
            try
            {
                // GetValueNames returns an array, so deleting values while iterating does not
                // upset the enumeration. An exception stops deletion for the rest of this key
                // only.
                foreach (string s in key.GetValueNames().Where(s => Encoding.Unicode.GetString((byte[])key.GetValue(s)).ToUpper().Contains(addinKeyWord.ToUpper())))
                {
                    key.DeleteValue(s);
                }
            }
            catch
            {
            }
        }
        else if (key.SubKeyCount > 0)
        {
            // Unlike the search, every subkey is visited; there is no early stop.
            foreach (var sub in key.GetSubKeyNames())
            {
                try
                {
                    DeleteOfficeAddinDisabledItems(key.OpenSubKey(sub, true), addinKeyWord);
                }
                catch (Exception)
                {
                }
            }
        }
    }
}
