/*
 * Checks and repairs the WPS spreadsheet setup around the JalbeLia.Connect add-in. It covers the
 * JalbeLiaShim DLLs and their registration, the trusted location for the application folder, the
 * ES version against WPS 2019, the WPS run mode, and trust for VBA project access. The constructor
 * resolves the application folder, the WPS spreadsheet registry key and the ES version once, and
 * the methods read those fields instead of looking them up again. Each Detect_ method returns a
 * DetectResult tagged with its DetectObject_Sub value, and any exception becomes State false with
 * the exception's message. Repair takes that same value, so a failed detection's Sub can be passed
 * straight back to it.
 */
using System;
using System.IO;
using Microsoft.Win32;

public class ESWps
{
    #region 变量
    /// <summary>
    /// Application folder, run through Pubfunc.FileSpec with an empty file name so it has the same
    /// form as the trusted-location paths compared against it.
    /// </summary>
    private string m_sAppPath;
    private string m_sESVersion;
    /// <summary>
    /// Spreadsheet registry key under HKEY_CURRENT_USER. It is filled by Pubfunc.CheckEtExist_
    /// through ref and then extended with "\et" in Init.
    /// </summary>
    private string m_sExcelInstallKey;
    #endregion

    #region 构造函数
    /// <summary>
    /// Construction throws if Init finds no WPS, so callers get no usable instance on a machine
    /// without it.
    /// </summary>
    public ESWps()
    {
        this.Init();
    }
    #endregion

    #region Init环境初始化
    private void Init()
    {
        this.m_sAppPath = Pubfunc.GetAppPath_();
        this.m_sAppPath = Pubfunc.FileSpec(this.m_sAppPath, "");
        // CheckEtExist_ writes the base key into the field. If it returns false, the exception
        // ends Init before the key or the version is set.
        if (!Pubfunc.CheckEtExist_(ref this.m_sExcelInstallKey))
        {
            throw new Exception("Wps not exists");
        }
        // A base key K becomes K\et. The Trusted Locations and Application Settings lookups are
        // built on this suffixed key.
        this.m_sExcelInstallKey += "\\et";
        this.m_sESVersion = Pubfunc.GetESVersion();
    }
    #endregion

    #region Detect检测
    public DetectResult Detect_JalbeLiaShim()
    {
        DetectResult res = new DetectResult(DetectObject_Sub.JalbeLiaShim_Wps);
        try
        {
            string sESManagerx64 = Pubfunc.FileSpec(this.m_sAppPath, "JalbeLiaShim_x64.dll");
            string sESManager = Pubfunc.FileSpec(this.m_sAppPath, "JalbeLiaShim.dll");

            // Only a failure when both DLLs are missing; either the 64-bit or the 32-bit file
            // alone is enough.
            if (!File.Exists(sESManagerx64) && !File.Exists(sESManager))
            {
                throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70624, "文件缺失：@"), new string[] { sESManager + "/" + sESManagerx64 }));
            }
            // The add-in counts as registered if the key exists in either the 64-bit or the 32-bit
            // registry view. The 32-bit view is only tried when the 64-bit check fails.
            bool bState = modReg.CheckRegKeyExist64("\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect");
            if (!bState)
            {
                bState = modReg.CheckRegKeyExist32("\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect");
            }
            if (!bState)
            {
                throw new Exception(ResourceExternal.LoadResString(70625, "加载项未成功注册。"));
            }

            RegistryKey regkey = null;
            bool bLoad = false;

            regkey = modReg.GetRegistryKey_CurrentUser("Software\\Kingsoft\\Office\\ET\\AddinsCL", true);
            if (regkey == null)
            {
                throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70626, "未找到注册项 @"), new string[] { "\\HKEY_CURRENT_USER\\Software\\Kingsoft\\Office\\ET\\AddinsCL" }));
            }
            // A missing value defaults to 0, which reads as not loaded. A non-numeric value makes
            // int.Parse throw, and the catch below reports that as a failed check.
            bLoad = int.Parse(regkey.GetValue("JalbeLia.Connect", 0).ToString()) == 1;

            // The WPS-specific flag is checked first. LoadBehavior 3 under the Excel add-in key is
            // accepted as a fallback when that flag is not 1.
            if (!bLoad)
            {
                regkey = modReg.GetRegistryKey_CurrentUser("Software\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect", true);
                if (regkey != null)
                {
                    bLoad = int.Parse(regkey.GetValue("LoadBehavior", 0).ToString()) == 3;
                }
            }

            if (!bLoad)
            {
                throw new Exception(ResourceExternal.LoadResString(70627, "加载项未启用。"));
            }
            res.State = true;
            res.ResultMsg = ResourceExternal.LoadResString(70614, "检测完成。");
        }
        catch (Exception ex)
        {
            res.State = false;
            res.ResultMsg = ex.Message;
        }
        return res;
    }

    public DetectResult Detect_TrustedLocations()
    {
        DetectResult res = new DetectResult(DetectObject_Sub.TrustedLocations_Wps);
        try
        {
            if (string.IsNullOrEmpty(this.m_sExcelInstallKey))
            {
                throw new Exception(ResourceExternal.LoadResString(70628, "未安装Excel或WPS。"));
            }

            string sPath = "";
            bool bState = false;
            RegistryKey regkey = null;
            // Every location subkey is scanned. A missing Trusted Locations key or one without
            // subkeys leaves bState false and yields the "not added" message rather than an error.
            RegistryKey regkeySub = modReg.GetRegistryKey_CurrentUser(this.m_sExcelInstallKey + "\\Security\\Trusted Locations", true);
            if (regkeySub == null)
            { bState = false; }
            else
            {
                string[] locKeys = regkeySub.GetSubKeyNames();
                if (locKeys == null || locKeys.Length == 0)
                {
                    bState = false;
                }
                else
                {
                    for (int j = 0; j < locKeys.Length; j++)
                    {
                        regkey = regkeySub.OpenSubKey(locKeys[j]);
                        sPath = regkey.GetValue("Path", "").ToString();
                        // Both sides go through FileSpec(…, ""), so a stored path matches only if
                        // it normalizes to exactly the application folder string. The comparison
                        // is an ordinal, case-sensitive string equality.
                        if (Pubfunc.FileSpec(sPath, "") == this.m_sAppPath)
                        {
                            bState = true;
                            break;
                        }
                    }
                }
            }
            res.State = bState;
            res.ResultMsg = bState ? ResourceExternal.LoadResString(70614, "检测完成。") : ResourceExternal.LoadResString(70629, "信任中心-受信任位置未添加ES安装目录。");
        }
        catch (Exception ex)
        {
            res.State = false;
            res.ResultMsg = ex.Message;
        }
        return res;
    }

    public DetectResult Detect_VersionCheck()
    {
        DetectResult res = new DetectResult(DetectObject_Sub.VersionCheck);
        try
        {
            // A prefix test: a version such as "9.4.2" fails the check on WPS 2019, while "9.5" or
            // any version on another WPS passes.
            if (this.m_sESVersion.StartsWith("9.4") && Pubfunc.IsWps2019())
            {
                res.State = false;
                res.ResultMsg = ResourceExternal.LoadResString(70632, "高级企业版9.4不支持wps2019");
                return res;
            }
            res.State = true;
            res.ResultMsg = ResourceExternal.LoadResString(70614, "检测完成。");
        }
        catch (Exception ex)
        {
            res.State = false;
            res.ResultMsg = ex.Message;
        }
        return res;
    }

    /// <summary>
    /// 检测Wps运行模式
    /// </summary>
    /// <returns></returns>
    public DetectResult Detect_WpsRunMode()
    {
        DetectResult res = new DetectResult(DetectObject_Sub.WpsRunMode);
        try
        {
            // Starts as passed, so a missing command key returns State true with "-" instead of
            // reporting a problem.
            res.State = true;
            res.ResultMsg = "-";
            RegistryKey regkey = null;
            regkey = modReg.GetRegistryKey_ClassesRoot("KWPS.Document.12\\shell\\open\\command", true);
            if (regkey == null)
            {
                return res;
            }
            string s = regkey.GetValue("").ToString();
            // Case-insensitive search: if the open command for KWPS.Document.12 contains
            // "prometheus" anywhere, the check fails and asks the user to change the run mode
            // manually.
            if (s.ToLower().IndexOf("prometheus") > -1)
            {
                res.State = false;
                res.ResultMsg = ResourceExternal.LoadResString("R70647", "请手动打开Wps配置工具-高级-其他选项，将运行模式修改为“多组件模式”。");
            }
            else
            {
                res.State = true;
                res.ResultMsg = "检测完成。";
            }
        }
        catch (Exception ex)
        {
            res.State = false;
            res.ResultMsg = ex.Message;
        }
        return res;
    }

    public DetectResult Detect_KDEVBProjectTrust()
    {
        DetectResult res = new DetectResult(DetectObject_Sub.KDEVBProjectTrust);
        try
        {
            if (string.IsNullOrEmpty(this.m_sExcelInstallKey))
            {
                throw new Exception(ResourceExternal.LoadResString(70628, "未安装Excel或WPS。"));
            }

            RegistryKey regkey = modReg.GetRegistryKey_CurrentUser(this.m_sExcelInstallKey + "\\Application Settings", true);
            if (regkey == null)
            {
                throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70626, "未找到注册项 @"), new string[] { this.m_sExcelInstallKey + "\\Application Settings" })
                    + " " + ResourceExternal.LoadResString(70630, "请确认Excel或WPS安装正确。"));
            }
            // Same parsing as the add-in flag: an absent value reads as 0 and fails the check, and
            // a non-numeric value throws into the catch.
            bool bState = int.Parse(regkey.GetValue("KDEVBProjectTrust", 0).ToString()) == 1;
            res.State = bState;
            res.ResultMsg = bState ? ResourceExternal.LoadResString(70614, "检测完成。") : ResourceExternal.LoadResString(70655, "未启用\"信任对于 “Visual Basic 项目” 的访问\"。");
        }
        catch (Exception ex)
        {
            res.State = false;
            res.ResultMsg = ex.Message;
        }
        return res;
    }
    #endregion

    #region Repair修复问题
    /// <summary>
    /// Maps each detection kind to its repair. A DetectObject_Sub value not listed here returns
    /// null, so callers must handle a null result.
    /// </summary>
    public DetectResult Repair(DetectObject_Sub subObj)
    {
        DetectResult res=null;
        switch (subObj)
        { 
            case DetectObject_Sub.JalbeLiaShim_Wps:
                res = Repair_JalbeLiaShim();
                break;
            case DetectObject_Sub.TrustedLocations_Wps:
                res = Repair_TrustedLocations();
                break;
            case DetectObject_Sub.VersionCheck:
                res = Repair_VersionCheck();
                break;
            case DetectObject_Sub.WpsRunMode:
                res = Repair_WpsRunMode();
                break;
            case DetectObject_Sub.KDEVBProjectTrust:
                res = Repair_KDEVBProjectTrust();
                break;
        }
        return res;
    }
    private DetectResult Repair_JalbeLiaShim()
    {
        DetectResult res = new DetectResult(DetectObject_Sub.JalbeLiaShim_Wps);
        try
        {
            string sESManagerx64 = Pubfunc.FileSpec(this.m_sAppPath, "JalbeLiaShim_x64.dll");
            string sESManager = Pubfunc.FileSpec(this.m_sAppPath, "JalbeLiaShim.dll");

            // Same missing-file rule as the detection, but afterwards regsvr32 is still run for
            // both paths, even if only one of them exists.
            if (!File.Exists(sESManagerx64) && !File.Exists(sESManager))
            {
                throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70624, "文件缺失：@"), new string[] { sESManager + "/" + sESManagerx64 }));
            }
            // Each DLL is unregistered before it is registered again, so a stale registration is
            // replaced. The -s switch keeps regsvr32 from showing dialogs.
            modCmd.runCmd1("regsvr32 -s -u \"" + sESManagerx64 + "\"", true);
            modCmd.runCmd1("regsvr32 -s -u \"" + sESManager + "\"", true);

            modCmd.runCmd1("regsvr32 -s \"" + sESManagerx64 + "\"", true);
            modCmd.runCmd1("regsvr32 -s \"" + sESManager + "\"", true);

            RegistryKey regkey = null;

            regkey = modReg.GetRegistryKey_CurrentUser("Software\\Kingsoft\\Office\\ET\\AddinsCL", true);
            if (regkey == null)
            {
                throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70626, "未找到注册项 @"), new string[] { "\\HKEY_CURRENT_USER\\Software\\Kingsoft\\Office\\ET\\AddinsCL" }));
            }
            // This sets the same flag Detect_JalbeLiaShim reads first, so that check passes
            // afterwards.
            regkey.SetValue("JalbeLia.Connect", 1, RegistryValueKind.DWord);


            regkey = modReg.GetRegistryKey_CurrentUser("Software\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect", true);
            if (regkey != null)
            {
                // Sets the LoadBehavior value that Detect_JalbeLiaShim accepts in its fallback
                // check. The Excel add-in key is only updated if it already exists.
                regkey.SetValue("LoadBehavior", 3, RegistryValueKind.DWord);
            }

            res.State = true;
            res.ResultMsg = ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70634, "修复完成。请关闭 @ 重新启动。"), new string[] { "Wps" });
        }
        catch (Exception ex)
        {
            res.State = false;
            res.ResultMsg = ex.Message;
        }
        return res;
    }

    private DetectResult Repair_TrustedLocations()
    {
        DetectResult res = new DetectResult(DetectObject_Sub.TrustedLocations_Wps);
        try
        {
            if (string.IsNullOrEmpty(this.m_sExcelInstallKey))
            {
                throw new Exception(ResourceExternal.LoadResString(70635, "请手动安装Excel或WPS。"));
            }

            RegistryKey regkey = null;
            // When Trusted Locations is missing, the code looks for a parent key to create it
            // under. If the suffixed "et" key is absent too, it creates "et" under the base key.
            RegistryKey regkeySub = modReg.GetRegistryKey_CurrentUser(this.m_sExcelInstallKey + "\\Security\\Trusted Locations", true);
            RegistryKey regkeyParent = null;
            if (regkeySub == null)
            {
                regkeyParent = modReg.GetRegistryKey_CurrentUser(this.m_sExcelInstallKey, true);
                if (regkeyParent == null)
                {
                    // Replace removes every "\et" in the key, so "A\B\et" becomes "A\B" before
                    // "et" is created again beneath it.
                    regkeyParent = modReg.GetRegistryKey_CurrentUser(this.m_sExcelInstallKey.Replace("\\et", ""), true);
                    regkeyParent = regkeyParent.CreateSubKey("et");
                }
            }
            //1 Wps打开word会触发XXX\Security\Trusted Locations，为了消除wps打开word的报错提示对添加XXX\Security
            if (!modReg.CheckRegKeyExist_CurrentUser(this.m_sExcelInstallKey + "\\Security"))
            {
                // The Security key is created here when it is absent. The Trusted Locations lookup
                // below then resolves through the full path, whichever parent handle ended up in
                // use.
                regkeyParent = regkeyParent.CreateSubKey("Security"); 
            }
            else if (regkeyParent != null)
            {
                regkeyParent = regkeyParent.OpenSubKey("Security", true);
            }
            if (!modReg.CheckRegKeyExist_CurrentUser(this.m_sExcelInstallKey + "\\Security\\Trusted Locations"))
            {
                regkeyParent = regkeyParent.CreateSubKey("Trusted Locations");
            }
            // Reopened by full path so the code works the same whether the key existed before or
            // was just created through regkeyParent.
            regkeySub = modReg.GetRegistryKey_CurrentUser(this.m_sExcelInstallKey + "\\Security\\Trusted Locations", true);
            if (regkeySub == null)
            {
                throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70626, "未找到注册项 @"), new string[] { this.m_sExcelInstallKey + "\\Security\\Trusted Locations" }) + " " + ResourceExternal.LoadResString(70637, "请手动设置受信位置。"));
            }

            //2添加位置注册项
            regkey = regkeySub.CreateSubKey("Location999");

            //3添加位置
            regkey.SetValue("AllowSubfolders", 1, RegistryValueKind.DWord);
            // Stamps the time of the repair; nothing in this class reads the Date value back.
            regkey.SetValue("Date",DateTime.Now.ToString("yyyy/MM/dd HH:mm"),RegistryValueKind.String);
            regkey.SetValue("Description","add by ESEnvironMonitorTool",RegistryValueKind.String);
            // Written through the same FileSpec normalization that Detect_TrustedLocations
            // compares with, so a later detection finds this entry.
            regkey.SetValue("Path", Pubfunc.FileSpec(this.m_sAppPath, ""), RegistryValueKind.String);

            res.State = true;
            res.ResultMsg = ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70634, "修复完成。请关闭 @ 重新启动。"), new string[] { "Wps" });
        }
        catch (Exception ex)
        {
            res.State = false;
            res.ResultMsg = ex.Message;
        }
        return res;
    }

    private DetectResult Repair_VersionCheck()
    {
        DetectResult res = new DetectResult(DetectObject_Sub.VersionCheck);
        try
        {
            // Nothing can be changed here. The repair repeats the detection's test and differs
            // only in its success message.
            if (this.m_sESVersion.StartsWith("9.4") && Pubfunc.IsWps2019())
            {
                res.State = false;
                res.ResultMsg = ResourceExternal.LoadResString(70632, "高级企业版9.4不支持wps2019");
                return res;
            }
            res.State = true;
            res.ResultMsg = ResourceExternal.LoadResString(70616, "修复完成。");
        }
        catch (Exception ex)
        {
            res.State = false;
            res.ResultMsg = ex.Message;
        }
        return res;
    }

    /// <summary>
    /// 修复Wps运行模式
    /// </summary>
    /// <returns></returns>
    private DetectResult Repair_WpsRunMode()
    {
        DetectResult res = new DetectResult(DetectObject_Sub.WpsRunMode);
        // No registry change is attempted; the result is always State false with the manual steps,
        // so this check stays failed until the user acts.
        res.State = false;
        res.ResultMsg = ResourceExternal.LoadResString("R70647", "请手动打开Wps配置工具-高级-其他选项，将运行模式修改为“多组件模式”。");
        return res;
    }

    private DetectResult Repair_KDEVBProjectTrust()
    {
        DetectResult res = new DetectResult(DetectObject_Sub.KDEVBProjectTrust);
        // Like the run-mode repair, this only returns instructions. The KDEVBProjectTrust value is
        // never written, and the result is always State false.
        res.State = false;
        res.ResultMsg = ResourceExternal.LoadResString(70656, "请打开Wps表格，到开发工具-宏安全性，勾选\"信任对于 “Visual Basic 项目” 的访问\"");
        return res;
    }
    #endregion

    #region RegistJalbeLiaShim注册
    /// <summary>
    /// Registers the add-in outside the Detect/Repair cycle. It reuses the JalbeLiaShim_Wps tag but
    /// sets only the WPS AddinsCL flag, not LoadBehavior.
    /// </summary>
    public DetectResult RegistJalbeLiaShim()
    {
        DetectResult res = new DetectResult(DetectObject_Sub.JalbeLiaShim_Wps);
        try
        {
            string sESManagerx64 = Pubfunc.FileSpec(this.m_sAppPath, "JalbeLiaShim_x64.dll");
            string sESManager = Pubfunc.FileSpec(this.m_sAppPath, "JalbeLiaShim.dll");

            // Unlike Repair_JalbeLiaShim, this only runs regsvr32 for DLLs that exist, and no
            // missing file is treated as an error.
            if (File.Exists(sESManagerx64))
            {
                modCmd.runCmd1("regsvr32 -s -u \"" + sESManagerx64 + "\"", true);
                modCmd.runCmd1("regsvr32 -s \"" + sESManagerx64 + "\"", true);
            }
            if (File.Exists(sESManager))
            {
                modCmd.runCmd1("regsvr32 -s -u \"" + sESManager + "\"", true);
                modCmd.runCmd1("regsvr32 -s \"" + sESManager + "\"", true);
            }

            RegistryKey regkey = null;
            

            regkey = modReg.GetRegistryKey_CurrentUser("Software\\Kingsoft\\Office\\ET\\AddinsCL", true);
            if (regkey == null)
            {
                throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70626, "未找到注册项 @"), new string[] { "\\HKEY_CURRENT_USER\\Software\\Kingsoft\\Office\\ET\\AddinsCL" }));
            }
            // The only registry write here; a missing AddinsCL key stops the method with the "not
            // found" message above.
            regkey.SetValue("JalbeLia.Connect", 1, RegistryValueKind.DWord);
            

            res.State = true;
            res.ResultMsg = ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70634, "修复完成。请关闭 @ 重新启动。"), new string[] { "Wps" });
        }
        catch (Exception ex)
        {
            res.State = false;
            res.ResultMsg = ex.Message;
        }
        return res;
    }
    #endregion
}
