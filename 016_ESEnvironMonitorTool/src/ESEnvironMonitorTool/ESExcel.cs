/*
 * Checks and repairs the Excel settings that an add-in relies on: its shim DLLs and add-in
 * registration, a trusted location for the application folder, the DisableAllAddins and AccessVBOM
 * security flags, and one class-root registry entry. The constructor resolves the application
 * folder and the Excel install key once, and it throws when no Excel install is reported, so every
 * method can rely on both fields. Each Detect_ method returns a DetectResult whose State is true
 * on a pass; any exception inside it is caught and becomes State false carrying the exception
 * message. Repair routes a DetectObject_Sub value to the matching private Repair_ method, which
 * writes the value its Detect_ counterpart reads. RegistJalbeLiaShim offers the add-in
 * registration outside that detect/repair pairing.
 */
using System;
using System.Linq;
using Microsoft.Win32;
using System.Windows.Forms;
using System.IO;

namespace ESEnvironMonitorTool
{
    /// <summary>
    /// Excel加载项
    /// </summary>
    public class ESExcel
    {
        /// <summary>
        /// Application folder after FileSpec with an empty file name; trusted-location Path values
        /// are compared against this normalized form, and DLL paths are built from it.
        /// </summary>
        private String m_sAppPath;
        /// <summary>
        /// Filled through ref by CheckExcelExist_ and used as the prefix for the per-user Security
        /// keys; the methods still test it for empty before use.
        /// </summary>
        private String m_sExcelInstallKey;

        /// <summary>
        /// Construction can throw (see Init), so callers must be ready to catch when creating the
        /// object.
        /// </summary>
        public ESExcel()
        {
            Init();
        }

        private void Init()
        {
            m_sAppPath = Pubfunc.GetAppPath_();

            m_sAppPath = Pubfunc.FileSpec(m_sAppPath, "");//添加路径后缀

            //查找Excel安装路径
            //如果啥都没安装，则检测无。
            if (!Pubfunc.CheckExcelExist_(ref m_sExcelInstallKey))
            {
                // Throwing here means no instance exists without a successful Excel lookup.
                throw new Exception("Excel not exists");
            }
        }

        /// <summary>
        /// 检测加载项ESClint10Shim
        /// </summary>
        /// <returns></returns>
        public DetectResult Detect_JalbeLiaShim()
        {
            // Runs its checks in order: DLL files present, add-in key registered in the 64- or
            // 32-bit view, LoadBehavior equal to 3, and no entry in Office's disabled items. The
            // first check that fails throws, and its message becomes the result.
            DetectResult retResult = new DetectResult(DetectObject_Sub.JalbeLiaShim);

            try
            {
                String sDllFile_x64 = Pubfunc.FileSpec(m_sAppPath, "JalbeLiaShim_x64.dll");
                String sDllFile = Pubfunc.FileSpec(m_sAppPath, "JalbeLiaShim.dll");
                // Fails only when both DLLs are missing; either one alone is enough, and the
                // message lists both paths joined by a slash.
                if (!File.Exists(sDllFile_x64) && !File.Exists(sDllFile))
                {
                    throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70624, "文件缺失：@"), sDllFile + "/" + sDllFile_x64));
                }
                //检测是否被注册
                bool bRegistExist = modReg.CheckRegKeyExist64("\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect");
                // The 32-bit registry view is consulted only when the key is absent from the
                // 64-bit view.
                if (!bRegistExist)
                {
                    bRegistExist = modReg.CheckRegKeyExist32("\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect");
                }
                if (!bRegistExist)
                {
                    throw new Exception(ResourceExternal.LoadResString(70625, "加载项未成功注册。"));//[Addins]下没有对应加载项的key
                }

                RegistryKey retKey = null;
                bool bEnable = false;
                bool bEnable2 = false;

                //检测是否被disable
                retKey = modReg.GetRegistryKey_CurrentUser("Software\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect", true);
                // The per-user key is tried first and the machine key only as a fallback; bEnable
                // records that the per-user key was found, which means the machine key must also
                // be checked below.
                if (retKey == null)
                {
                    retKey = modReg.GetRegistryKey("\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect", true);
                }
                else
                {
                    bEnable = true;
                }
                // A missing LoadBehavior defaults to 0 and fails; a non-numeric value makes
                // int.Parse throw, which is reported as the failure. Only the value 3 passes.
                bEnable2 = ((int.Parse(retKey.GetValue("LoadBehavior", 0).ToString()) == 3));

                if (bEnable)//currentuser 下的key
                {
                    retKey = modReg.GetRegistryKey("\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect", true);
                    // With a per-user key both values must be 3; for example, user 3 and machine 2
                    // gives false.
                    bEnable2 = bEnable2 && ((int.Parse(retKey.GetValue("LoadBehavior", 0).ToString()) == 3));
                }
                if (!bEnable2)
                {
                    throw new Exception(ResourceExternal.LoadResString(70627, "加载项未启用。"));
                }
                // Even with LoadBehavior correct, any listing in Office's disabled items fails the
                // check.
                if (modReg.FindOfficeAddinDisabledItems())
                {
                    throw new Exception(ResourceExternal.LoadResString("70659", "加载项被禁用。"));
                }


            }
            catch (System.Exception ep)
            {
                retResult.State = false;
                retResult.ResultMsg = ep.Message;
                // Returning here skips the success message, so State is false and ResultMsg is the
                // exception text.
                return retResult;
            }


            retResult.State = true;
            retResult.ResultMsg = ResourceExternal.LoadResString(70614, "检测完成。");

            return retResult;
        }

        /// <summary>
        /// 检测信任位置
        /// </summary>
        /// <returns></returns>
        public DetectResult Detect_TrustedLocations()
        {
            // Passes when any subkey under the per-user Trusted Locations key has a Path that
            // matches the application folder. A missing key or an empty subkey list gives State
            // false with the "not added" message rather than an exception.
            DetectResult retResult = new DetectResult(DetectObject_Sub.TrustedLocations);
            try
            {
                bool bFileFind = false;

                String sAppPath = "";

                if (String.IsNullOrEmpty(m_sExcelInstallKey))
                {
                    throw new Exception(ResourceExternal.LoadResString(70628, "未安装Excel或WPS。"));
                }

                //查找注册表
                RegistryKey currkey = null;
                RegistryKey findKey = null;
                findKey = modReg.GetRegistryKey_CurrentUser(m_sExcelInstallKey + "\\Security\\Trusted Locations", true);
                if (findKey == null)
                {
                    bFileFind = false;
                }
                else
                {
                    string[] lstcurrkey = findKey.GetSubKeyNames();
                    if (lstcurrkey == null || lstcurrkey.Length == 0)
                    {
                        bFileFind = false;
                    }
                    else
                    {
                        for (int i = 0; i < lstcurrkey.Length; i++)
                        {
                            currkey = findKey.OpenSubKey(lstcurrkey[i]);
                            // A subkey with no Path value yields an empty string, which will not
                            // match.
                            sAppPath = currkey.GetValue("Path", "").ToString();
                            // The stored path is normalized the same way m_sAppPath was, then
                            // compared with ordinal equality, so letter case must match exactly.
                            if (Pubfunc.FileSpec(sAppPath, "") == m_sAppPath)
                            {
                                bFileFind = true;
                                // The first matching location ends the scan.
                                break;
                            }
                        }
                    }                
                }

                retResult.State = bFileFind;
                retResult.ResultMsg = bFileFind ? ResourceExternal.LoadResString(70614, "检测完成。") : ResourceExternal.LoadResString(70629, "信任中心-受信任位置未添加ES安装目录。");
            }
            catch (Exception ex)
            {
                retResult.State = false;
                retResult.ResultMsg = ex.Message;
                return retResult;
            }
            return retResult;
        }

        /// <summary>
        /// 检测禁用任何加载项
        /// </summary>
        /// <returns></returns>
        public DetectResult Detect_SecurityDisableAllAddins()
        {
            // Reads DisableAllAddins from the per-user Security key. Only the value 1 fails; a
            // missing value defaults to 0 and passes, and a non-numeric value throws and is
            // reported as the failure.
            DetectResult retResult = new DetectResult(DetectObject_Sub.SecurityDisableAllAddins);
            try
            {
                if (String.IsNullOrEmpty(m_sExcelInstallKey))
                {
                    throw new Exception(ResourceExternal.LoadResString(70628, "未安装Excel或WPS。"));
                }

                //查找注册表

                RegistryKey regSecurity;
                bool blnDisableAll;
                regSecurity = modReg.GetRegistryKey_CurrentUser(m_sExcelInstallKey + "\\Security", true);
                if (regSecurity == null)
                {
                    // A missing Security key is reported as an error that names the full key path.
                    throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70626, "未找到注册项 @"), m_sExcelInstallKey + "\\Security") + " " + ResourceExternal.LoadResString(70630, "请确认Excel或WPS安装正确。"));
                }
                blnDisableAll = (int.Parse(regSecurity.GetValue("DisableAllAddins", 0).ToString()) == 1);
                if (blnDisableAll)
                {
                    retResult.State = false;
                    retResult.ResultMsg = ResourceExternal.LoadResString(70631, "信任中心-加载项，启用了禁用所有应用程序加载项。");
                }
                else
                {
                    retResult.State = true;
                    retResult.ResultMsg = ResourceExternal.LoadResString(70614, "检测完成。");
                }
            }
            catch (Exception ex)
            {
                retResult.State = false;
                retResult.ResultMsg = ex.Message;
                return retResult;
            }
            return retResult;
        }

        /// <summary>
        /// 检测注册表项[HKEY_CLASSES_ROOT\Wow6432Node\CLSID\{00024500-0000-0000-C000-000000000046}]
        /// </summary>
        /// <returns></returns>
        public DetectResult Detect_RegKey()
        {
            // Inspects the Wow6432Node class entry only when Excel is reported present for the
            // true argument and not for the false one. In every other combination the check passes
            // without reading the registry.
            DetectResult retResult = new DetectResult(DetectObject_Sub.RegKey);
            try
            {
                bool has64 = Pubfunc.CheckExcelExist_(true);
                bool has32 = Pubfunc.CheckExcelExist_(false);
                if (has64 && !has32)
                {
                    RegistryKey reg = modReg.GetRegistryKey_ClassesRoot("Wow6432Node\\CLSID\\{00024500-0000-0000-C000-000000000046}\\InprocServer32\\3.0.0.0", true);
                    // The Assembly value is lowercased before the substring test, so the match
                    // ignores case; a missing key or a missing value passes.
                    if (reg != null && reg.GetValue("Assembly", "").ToString().ToLower().Contains("kingsoft"))
                    {
                        throw new Exception(ResourceExternal.LoadResString("70653", "存在错误的32位注册表项。"));
                    }
                }

                retResult.State = true;
                retResult.ResultMsg = ResourceExternal.LoadResString(70614, "检测完成。");
            }
            catch (Exception ex)
            {
                retResult.State = false;
                retResult.ResultMsg = ex.Message;
                return retResult;
            }
            return retResult;
        }

        /// <summary>
        /// 检测选项AccessVBOM
        /// </summary>
        /// <returns></returns>
        public DetectResult Detect_AccessVBOM()
        {
            // The polarity is the reverse of Detect_SecurityDisableAllAddins: AccessVBOM must be 1
            // to pass, and a missing value defaults to 0 and fails.
            DetectResult retResult = new DetectResult(DetectObject_Sub.AccessVBOM);
            try
            {
                if (String.IsNullOrEmpty(m_sExcelInstallKey))
                {
                    throw new Exception(ResourceExternal.LoadResString(70628, "未安装Excel或WPS。"));
                }

                //查找注册表

                RegistryKey regSecurity;
                bool blnAccessVBOM;
                regSecurity = modReg.GetRegistryKey_CurrentUser(m_sExcelInstallKey + "\\Security", true);
                if (regSecurity == null)
                {
                    throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70626, "未找到注册项 @"), m_sExcelInstallKey + "\\Security") + " " + ResourceExternal.LoadResString(70630, "请确认Excel或WPS安装正确。"));
                }
                blnAccessVBOM = (int.Parse(regSecurity.GetValue("AccessVBOM", 0).ToString()) == 1);
                if (blnAccessVBOM)
                {
                    retResult.State = true;
                    retResult.ResultMsg = ResourceExternal.LoadResString(70614, "检测完成。");
                }
                else
                {
                    retResult.State = false;
                    retResult.ResultMsg = ResourceExternal.LoadResString(70654, "未启用\"信任对 VBA 工程对象模型的访问\"。");
                }
            }
            catch (Exception ex)
            {
                retResult.State = false;
                retResult.ResultMsg = ex.Message;
                return retResult;
            }
            return retResult;
        }

        /// <summary>
        /// 修复
        /// </summary>
        /// <param name="subObj"></param>
        /// <returns></returns>
        public DetectResult Repair(DetectObject_Sub subObj)
        {
            // Values that have no case here leave the result null, so callers must handle a null
            // return.
            DetectResult retResult = null;
            switch (subObj)
            {
                case DetectObject_Sub.JalbeLiaShim://加载项JalbeLiaShim
                    retResult = Repair_JalbeLiaShim();
                    break;
                case DetectObject_Sub.TrustedLocations://信任位置
                    retResult = Repair_TrustedLocations();
                    break;
                case DetectObject_Sub.SecurityDisableAllAddins://禁用任何加载项
                    retResult = Repair_SecurityDisableAllAddins();
                    break;
                case DetectObject_Sub.RegKey://[HKEY_CLASSES_ROOT\Wow6432Node\CLSID\{00024500-0000-0000-C000-000000000046}]
                    retResult = Repair_RegKey();
                    break;
                case DetectObject_Sub.AccessVBOM://AccessVBOM
                    retResult = Repair_AccessVBOM();
                    break;
                default:
                    break;
            }

            return retResult;
        }

        /// <summary>
        /// 修复加载项ESClint10Shim
        /// </summary>
        /// <returns></returns>
        private DetectResult Repair_JalbeLiaShim()
        {
            // Clears Office's disabled items, checks the DLL files, unregisters and re-registers
            // both DLLs, and then sets LoadBehavior. Only exceptions and the registry writes
            // decide State; the regsvr32 outcomes are not read.
            DetectResult retResult = new DetectResult(DetectObject_Sub.JalbeLiaShim);

            try
            {
                // Clearing happens before the file check, so the disabled items are already
                // removed even when the method then fails on missing DLLs.
                modReg.DeleteOfficeAddinDisabledItems();

                String sDllFile_x64 = Pubfunc.FileSpec(m_sAppPath, "JalbeLiaShim_x64.dll");
                String sDllFile = Pubfunc.FileSpec(m_sAppPath, "JalbeLiaShim.dll");
                if (!File.Exists(sDllFile_x64) && !File.Exists(sDllFile))
                {
                    throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70624, "文件缺失：@"), sDllFile + "/" + sDllFile_x64));
                }

                //注册dll
                modCmd.runCmd1("regsvr32 -s -u \"" + sDllFile_x64 + "\"", true);
                // Both paths are passed to regsvr32 whether or not each file exists; -s suppresses
                // dialogs, and unregistering first means the later register calls start from a
                // cleared registration.
                modCmd.runCmd1("regsvr32 -s -u \"" + sDllFile + "\"", true);
                modCmd.runCmd1("regsvr32 -s \"" + sDllFile_x64 + "\"", true);
                modCmd.runCmd1("regsvr32 -s \"" + sDllFile + "\"", true);

                RegistryKey retKey = null;
                bool bEnable = false;

                //修正[currentuser\Software\Microsoft\Office\Excel\Addins\JalbeLia.Connect]
                retKey = modReg.GetRegistryKey_CurrentUser("Software\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect", true);
                // Uses the same per-user-then-machine lookup as Detect_JalbeLiaShim; if neither
                // key exists, the SetValue below throws and the repair reports failure.
                if (retKey == null)
                {
                    retKey = modReg.GetRegistryKey("\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect", true);
                }
                else
                {
                    bEnable = true;
                }
                // Sets LoadBehavior to 3 to match what Detect_JalbeLiaShim requires. When the
                // user key exists, the machine key is written as well, so that both checked values
                // agree.
                retKey.SetValue("LoadBehavior", 3, RegistryValueKind.DWord);
                if (bEnable)//currentuser 下的key
                {
                    retKey = modReg.GetRegistryKey("\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect", true);
                    retKey.SetValue("LoadBehavior", 3, RegistryValueKind.DWord);
                }

                retResult.State = true;
                // ErrMsg2 replaces the @ placeholder in the resource string with "Excel".
                retResult.ResultMsg = ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70634, "修复完成。请关闭 @ 重新启动。"), "Excel");
            }
            catch (Exception ex)
            {
                retResult.State = false;
                retResult.ResultMsg = ex.Message;
                return retResult;
            }

            return retResult;
        }

        /// <summary>
        /// 修复信任位置
        ///思路：没有key就创建一个。AppPath和其他值覆盖或者创建。
        /// </summary>
        /// <returns></returns>
        private DetectResult Repair_TrustedLocations()
        {
            // Ensures the per-user Security\Trusted Locations chain exists, then writes one
            // location entry pointing at the application folder with subfolders allowed.
            DetectResult retResult = new DetectResult(DetectObject_Sub.TrustedLocations);
            try
            {
                if (String.IsNullOrEmpty(m_sExcelInstallKey))
                {
                    throw new Exception(ResourceExternal.LoadResString(70635, "请手动安装Excel或WPS。"));
                }

                //查找注册表

                RegistryKey retKey = null;
                RegistryKey regTrustedLocation;
                //Excel曾经启动过
                regTrustedLocation = modReg.GetRegistryKey_CurrentUser(m_sExcelInstallKey + "\\Security\\Trusted Locations", true);
                RegistryKey currKey = null;
                // currKey is set only when Trusted Locations is missing, and it serves as the
                // parent for creating Security and Trusted Locations below.
                if (regTrustedLocation == null)
                {
                    //没启动过，创建一个security和locations的key
                    currKey = modReg.GetRegistryKey_CurrentUser(m_sExcelInstallKey, true);
                    if (currKey == null)
                    {
                        throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70636, "请先启动一次 @。"), "Excel"));
                    }
                }
                if (!modReg.CheckRegKeyExist_CurrentUser(m_sExcelInstallKey + "\\Security"))
                {
                    currKey = currKey.CreateSubKey("Security");
                }
                else if (currKey != null)
                {
                    // When Security already exists, it is opened writable so Trusted Locations can
                    // be created under it.
                    currKey = currKey.OpenSubKey("Security", true);
                }
                if (!modReg.CheckRegKeyExist_CurrentUser(m_sExcelInstallKey + "\\Security\\Trusted Locations"))
                {
                    currKey = currKey.CreateSubKey("Trusted Locations");
                }
                // Reopening by full path gives one writable handle, whichever branch created the
                // keys.
                regTrustedLocation = modReg.GetRegistryKey_CurrentUser(m_sExcelInstallKey + "\\Security\\Trusted Locations", true);
                if (regTrustedLocation == null)
                {
                    throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70626, "未找到注册项 @"), (m_sExcelInstallKey + "\\Security\\Trusted Locations")) + " " + ResourceExternal.LoadResString(70637, "请手动设置受信位置。"));
                }
                // The subkey name is fixed and CreateSubKey opens an existing key, so repeated
                // repairs overwrite the same entry instead of adding new ones.
                retKey = regTrustedLocation.CreateSubKey("Location999");
                retKey.SetValue("AllowSubfolders", 1, RegistryValueKind.DWord);//包含子文件夹
                // Local time in yyyy/MM/dd HH:mm format.
                retKey.SetValue("Date", DateTime.Now.ToString("yyyy/MM/dd HH:mm"), RegistryValueKind.String);
                retKey.SetValue("Description", "add by ESEnvironMonitorTool", RegistryValueKind.String);
                // The same normalization as m_sAppPath, so Detect_TrustedLocations can match this
                // Path.
                retKey.SetValue("Path", Pubfunc.FileSpec(m_sAppPath, ""), RegistryValueKind.String);

                retResult.State = true;
                retResult.ResultMsg = ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70634, "修复完成。请关闭 @ 重新启动。"), "Excel");
            }
            catch (Exception ex)
            {
                retResult.State = false;
                retResult.ResultMsg = ex.Message;
                return retResult;
            }
            return retResult;
        }

        /// <summary>
        /// 修复禁用任何加载项
        /// </summary>
        /// <returns></returns>
        private DetectResult Repair_SecurityDisableAllAddins()
        {
            // Writes DisableAllAddins = 0, the value that Detect_SecurityDisableAllAddins treats
            // as a pass. It does not create the Security key; if that key is missing, an error is
            // returned.
            DetectResult retResult = new DetectResult(DetectObject_Sub.SecurityDisableAllAddins);
            try
            {
                if (String.IsNullOrEmpty(m_sExcelInstallKey))
                {
                    throw new Exception(ResourceExternal.LoadResString(70635, "请手动安装Excel或WPS。"));
                }

                //查找注册表

                RegistryKey regSecurity;
                regSecurity = modReg.GetRegistryKey_CurrentUser(m_sExcelInstallKey + "\\Security", true);
                if (regSecurity == null)
                {
                    throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70626, "未找到注册项 @"), m_sExcelInstallKey + "\\Security") + " " + ResourceExternal.LoadResString(70630, "请确认Excel或WPS安装正确。"));
                }
                regSecurity.SetValue("DisableAllAddins", 0, RegistryValueKind.DWord);

                retResult.State = true;
                retResult.ResultMsg = ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70634, "修复完成。请关闭 @ 重新启动。"), "Excel");
            }
            catch (Exception ex)
            {
                retResult.State = false;
                retResult.ResultMsg = ex.Message;
                return retResult;
            }
            return retResult;
        }

        /// <summary>
        /// 修复注册表项[HKEY_CLASSES_ROOT\Wow6432Node\CLSID\{00024500-0000-0000-C000-000000000046}]
        /// </summary>
        /// <returns></returns>
        private DetectResult Repair_RegKey()
        {
            // Unlike Detect_RegKey, this does not check which Excel bitness is present. When the
            // Assembly value matches, the whole class entry is renamed with a _bak suffix rather
            // than deleted; when it does not match, nothing changes and State is still true.
            DetectResult retResult = new DetectResult(DetectObject_Sub.RegKey);
            try
            {
                RegistryKey reg = modReg.GetRegistryKey_ClassesRoot("Wow6432Node\\CLSID\\{00024500-0000-0000-C000-000000000046}\\InprocServer32\\3.0.0.0", true);
                if (reg != null && reg.GetValue("Assembly", "").ToString().ToLower().Contains("kingsoft"))
                {
                    // The parent CLSID key is opened writable because the rename works on its
                    // child.
                    reg = modReg.GetRegistryKey_ClassesRoot("Wow6432Node\\CLSID", true);
                    modReg.ReName_ClassesRoot(reg, "{00024500-0000-0000-C000-000000000046}", "{00024500-0000-0000-C000-000000000046}_bak");
                }

                retResult.State = true;
                retResult.ResultMsg = ResourceExternal.LoadResString(70616, "修复完成。");
            }
            catch (Exception ex)
            {
                retResult.State = false;
                retResult.ResultMsg = ex.Message;
                return retResult;
            }
            return retResult;
        }

        /// <summary>
        /// 修复选项AccessVBOM
        /// </summary>
        /// <returns></returns>
        private DetectResult Repair_AccessVBOM()
        {
            // Writes AccessVBOM = 1, the only value that Detect_AccessVBOM accepts; a missing
            // Security key is reported instead of created.
            DetectResult retResult = new DetectResult(DetectObject_Sub.AccessVBOM);
            try
            {
                if (String.IsNullOrEmpty(m_sExcelInstallKey))
                {
                    throw new Exception(ResourceExternal.LoadResString(70635, "请手动安装Excel或WPS。"));
                }

                //查找注册表

                RegistryKey regSecurity;
                regSecurity = modReg.GetRegistryKey_CurrentUser(m_sExcelInstallKey + "\\Security", true);
                if (regSecurity == null)
                {
                    throw new Exception(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70626, "未找到注册项 @"), m_sExcelInstallKey + "\\Security") + " " + ResourceExternal.LoadResString(70630, "请确认Excel或WPS安装正确。"));
                }
                regSecurity.SetValue("AccessVBOM", 1, RegistryValueKind.DWord);

                retResult.State = true;
                retResult.ResultMsg = ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70634, "修复完成。请关闭 @ 重新启动。"), "Excel");
            }
            catch (Exception ex)
            {
                retResult.State = false;
                retResult.ResultMsg = ex.Message;
                return retResult;
            }
            return retResult;
        }

        /// <summary>
        /// 支持com、应用程序加载项 注册
        /// </summary>
        /// <returns></returns>
        public DetectResult RegistJalbeLiaShim()
        {
            // Unlike Repair_JalbeLiaShim, this registers each DLL only if it exists and does not
            // fail when both are missing. It still sets LoadBehavior, which throws if the add-in
            // key is absent.
            DetectResult retResult = new DetectResult(DetectObject_Sub.JalbeLiaShim);

            try
            {
                // As in Repair_JalbeLiaShim, the disabled items are cleared before anything else.
                modReg.DeleteOfficeAddinDisabledItems();

                String sDllFile_x64 = Pubfunc.FileSpec(m_sAppPath, "JalbeLiaShim_x64.dll");
                String sDllFile = Pubfunc.FileSpec(m_sAppPath, "JalbeLiaShim.dll");
                // Each DLL is unregistered and then registered only if its file is present, so a
                // missing file is skipped without an error.
                if (File.Exists(sDllFile_x64))
                {
                    //注册dll
                    modCmd.runCmd1("regsvr32 -s -u \"" + sDllFile_x64 + "\"", true);
                    modCmd.runCmd1("regsvr32 -s \"" + sDllFile_x64 + "\"", true);
                }
                if (File.Exists(sDllFile))
                {
                    modCmd.runCmd1("regsvr32 -s -u \"" + sDllFile + "\"", true);
                    modCmd.runCmd1("regsvr32 -s \"" + sDllFile + "\"", true);
                }

                RegistryKey retKey = null;
                bool bEnable = false;

                //修正[currentuser\Software\Microsoft\Office\Excel\Addins\JalbeLia.Connect]
                retKey = modReg.GetRegistryKey_CurrentUser("Software\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect", true);
                if (retKey == null)
                {
                    retKey = modReg.GetRegistryKey("\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect", true);
                }
                else
                {
                    bEnable = true;
                }
                retKey.SetValue("LoadBehavior", 3, RegistryValueKind.DWord);
                if (bEnable)//currentuser 下的key
                {
                    retKey = modReg.GetRegistryKey("\\Microsoft\\Office\\Excel\\Addins\\JalbeLia.Connect", true);
                    retKey.SetValue("LoadBehavior", 3, RegistryValueKind.DWord);
                }

                retResult.State = true;
                retResult.ResultMsg = ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70634, "修复完成。请关闭 @ 重新启动。"), "Excel");
            }
            catch (Exception ex)
            {
                retResult.State = false;
                retResult.ResultMsg = ex.Message;
                return retResult;
            }

            return retResult;
        }
    }
}
