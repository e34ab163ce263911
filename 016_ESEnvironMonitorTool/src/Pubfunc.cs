/*
 * Reads installation facts from the registry through modReg: the ES module string, application
 * path and version, whether an Excel install or the cstRegKey_King office key exists, and the Wps
 * major version. It also holds small string helpers for separator lists and paths, plus a log
 * writer.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.Security.Principal;
using System.IO;


public static class Pubfunc
{
    /// <summary>
    /// 获取当前机器安装的ES64/32 client
    /// </summary>
    /// <param name="shim_x64"></param>
    public static void GetClient_(ref bool shim_x64)
    {
        //获取客户端信息 clentKind(es64 es32 wps rs_win...) excel版本 wps版本
        // Excel32 aip:HKY_LOCAL_MACHINE/SOFTWARE/WOW6432Node/Cynoren/ES2016  module
        string module = modReg.GetRegKeyValue(modReg.cstRegKey_ES, modReg.cstModule);
        int pos = 0;
        // GetRegKeyValue returns "" when the key or value is missing, so IndexOf gives -1 and
        // shim_x64 ends up false.
        pos = module.IndexOf(@"AddinExcel_x64");
        shim_x64 = pos > -1;
    }

    public static string GetAppPath_()
    {
        //获取客户端信息 clentKind(es64 es32 wps rs_win...) excel版本 wps版本
        // Excel32 aip:HKY_LOCAL_MACHINE/SOFTWARE/WOW6432Node/Cynoren/ES2016  module
        string path = modReg.GetRegKeyValue(modReg.cstRegKey_ES, modReg.cstAppPath);

        return path;
    }

    /// <summary>
    /// 获取安装的版本号
    /// </summary>
    /// <returns></returns>
    public static string GetESVersion()
    {
        string version = modReg.GetRegKeyValue(modReg.cstRegKey_ES, modReg.cstVersion);
        return version;
    }


    //根据操作系统版本不同，从64或32位注册表中检查分辨率（返回excel安装的prig key）
    public static bool CheckExcelExist_(ref string excelInstallKey)
    {
        // Versions are probed from oldest to newest, then the unversioned key, so the first
        // qualifying match wins.
        string[] ExcelInstallKeys = { @"\Microsoft\Office\11.0\Excel", @"\Microsoft\Office\12.0\Excel"
                                    , @"\Microsoft\Office\14.0\Excel", @"\Microsoft\Office\15.0\Excel"
                                    , @"\Microsoft\Office\16.0\Excel",@"\Microsoft\Office\Excel"
                                    , null, null, null, null, null, null
        };

        string v = "";
        bool b = false;
        for (int i = 0; i < ExcelInstallKeys.Length; i++)
        {
            // CheckRegKeyExist tries Software first and then Software\WOW6432Node.
            b = modReg.CheckRegKeyExist(ExcelInstallKeys[i] + @"\InstallRoot");
            if (b)
            {
                v = modReg.GetRegKeyValue(ExcelInstallKeys[i] + @"\InstallRoot", "path");
                // An InstallRoot whose path contains either excluded substring, in any case, is
                // passed over and the search goes on.
                if (!v.ToLower().Contains("wps") && !v.ToLower().Contains("kingsoft"))
                {
                    //have excel
                    excelInstallKey = "Software" + ExcelInstallKeys[i];
                    break;
                }
            }
        }
        // After a break, b is true and excelInstallKey is set. Otherwise b holds the result of the
        // last probe only.
        return b;
    }

    //根据操作系统版本不同，从64或32位注册表中检查分辨率（返回excel安装的prig key）
    public static bool CheckExcelExist_(bool isx64)
    {
        // Same probe list, but a single registry view is chosen: isx64 reads under Software,
        // otherwise under Software\WOW6432Node, with no fallback between them.
        string[] ExcelInstallKeys = { @"\Microsoft\Office\11.0\Excel", @"\Microsoft\Office\12.0\Excel"
                                    , @"\Microsoft\Office\14.0\Excel", @"\Microsoft\Office\15.0\Excel"
                                    , @"\Microsoft\Office\16.0\Excel",@"\Microsoft\Office\Excel"
        };

        string v = "";
        bool b = false;
        for (int i = 0; i < ExcelInstallKeys.Length; i++)
        {
            if (isx64)
            {
                b = modReg.CheckRegKeyExist64(ExcelInstallKeys[i] + @"\InstallRoot");
            }
            else
            {
                b = modReg.CheckRegKeyExist32(ExcelInstallKeys[i] + @"\InstallRoot");
            }
            if (b)
            {
                if (isx64)
                {
                    v = modReg.GetRegKeyValue64(ExcelInstallKeys[i] + @"\InstallRoot", "path");
                }
                else
                {
                    v = modReg.GetRegKeyValue32(ExcelInstallKeys[i] + @"\InstallRoot", "path");
                }
                if (!v.ToLower().Contains("wps") && !v.ToLower().Contains("kingsoft"))
                {
                    //have excel
                    return true;
                }
            }
        }
        return false;
    }

    /// <summary>
    /// 根据操作系统版本不同，从64或32位注册表中检查分辨率（返回excel安装的prig key）
    /// </summary>
    /// <param name="excelInstallKey"></param>
    /// <returns></returns>
    public static bool CheckEtExist_(ref string excelInstallKey)
    {
        // Only checks whether the key exists; no path filter is applied. On success
        // excelInstallKey is "Software\Kingsoft\Office\6.0".
        string[] ExcelInstallKeys = { @"\Kingsoft\Office\6.0" };//只需要检查一个路径

        bool b = false;
        for (int i = 0; i < ExcelInstallKeys.Length; i++)
        {
            b = modReg.CheckRegKeyExist(ExcelInstallKeys[i]);
            if (b)
            {
                //have et
                excelInstallKey = "Software" + ExcelInstallKeys[i];
                break;
            }
        }
        return b;
    }

    public static bool IsWps2019()
    {
        try
        {
            // Reads from HKCU and tries the "version" value first.
            string v = modReg.GetRegKeyValue_CurrentUser(modReg.cstRegKey_King, "version");
            if (string.IsNullOrEmpty(v))
            {
                // Falls back to PersonalVersionNumber when "version" is missing or empty.
                v = modReg.GetRegKeyValue_CurrentUser(modReg.cstRegKey_King, modReg.cstVersion1);
            }
            if (string.IsNullOrEmpty(v))
            {
                return false;
            }

            string[] vArr = v.Split('.');
            // Only the part before the first dot counts: "11.1.0" gives 11, so the result is true,
            // while "10.2" gives false. A non-numeric part throws, and the catch turns that into
            // false.
            return int.Parse(vArr[0]) >= 11;
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// Appends item to a list joined by splitChar. An empty item is ignored, and an empty list
    /// simply becomes the item.
    /// </summary>
    public static void f_appItemToList(string item, ref string itemList, string splitChar = ",", bool ignoreCheckRepeat=false)
    {
        if (string.IsNullOrEmpty(item))
        {
            return;
        }
        if (string.IsNullOrEmpty(itemList))
        {
            itemList = item;
            return;
        }

        //查重
        int p = -1;
        if (!ignoreCheckRepeat)
        {
            // Wrapping both sides in the separator matches whole items only. With list "a,bc",
            // item "b" looks for ",b," in ",a,bc,", finds nothing and is appended, while item "bc"
            // is found and the list is left as it was.
            p = (splitChar+itemList+splitChar).IndexOf(splitChar + item + splitChar);
        }

        if (p < 0)
        {
            itemList = itemList + splitChar + item;
        }
    }

    //合并目录+文件名
    public static string FileSpec(string path, string fileName)
    {
        string sp=path;
        if (!string.IsNullOrEmpty(path))
        {
            // A backslash is added only when path is non-empty and does not already end with one:
            // "C:\dir" plus "a.txt" gives "C:\dir\a.txt". An empty or null path yields just the
            // file name.
            if (sp.Substring(sp.Length-1,1)!=@"\")
            {
                sp = sp + @"\";
            }
        }
        sp = sp + fileName;
        return sp;
    }

    public static void WriteLog(string s)
    {
        try
        {
            string file = @"c:\1\ces_cax_log.txt";
            // Logging happens only when this file already exists; nothing creates it. Any write
            // error is swallowed.
            if (!File.Exists(file))
            {
                return;
            }
            StreamWriter log = new StreamWriter(file, true);
            log.WriteLine(s);
            log.Close();
        }
        catch (Exception)
        {
        }
    }
}
