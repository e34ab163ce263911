/*
 * Checks and repairs two machine-level conditions. The first is that the machine Path variable
 * holds the application folder and no other entry containing either of the two install-folder
 * markers. The second is a mismatch between an installed UI language that is not Chinese and a
 * current culture whose long date pattern uses Chinese date characters. Init records the
 * application folder and whether CheckEtExist_ reports a match. Detect_ methods return a
 * DetectResult with exceptions turned into State false, and Repair routes to Repair_Path, which
 * rewrites the machine Path in the registry, or to Repair_LanguageDateFormat, which changes
 * nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Win32;
using System.IO;

namespace ESEnvironMonitorTool
{
    public class ESRunEnviron
    {
        private string m_sAppPath;
        /// <summary>
        /// False unless CheckEtExist_ returns true during Init.
        /// </summary>
        private bool m_bWps;

        public ESRunEnviron()
        {
            Init();
        }

        private void Init()
        {
            m_sAppPath = Pubfunc.GetAppPath_();

            string sEtAppPath = "";
            if (Pubfunc.CheckEtExist_(ref sEtAppPath))
            {
                m_bWps = true;
            }
        }

        /// <summary>
        /// 检测环境变量
        /// </summary>
        /// <returns></returns>
        public DetectResult Detect_Path()
        {
            // Fails on the first Path entry that contains an install-folder marker but differs
            // from the application folder, and fails when no entry equals the application folder.
            DetectResult retResult = new DetectResult(DetectObject_Sub.ESInstallPath);

            try
            {
                if (string.IsNullOrEmpty(m_sAppPath))
                {
                    throw new Exception(ResourceExternal.LoadResString("R70641","请检查Excel服务器是否安装正确。"));
                }

                string sEnvPath = Environment.GetEnvironmentVariable("Path", EnvironmentVariableTarget.Machine);
                if (string.IsNullOrEmpty(sEnvPath))
                {
                    throw new Exception(ResourceExternal.LoadResString("R70642","未获取到环境变量中Path的值。"));
                }

                // One trailing backslash is removed from both sides and both are lowercased, so
                // "C:\App\" and "c:\app" compare equal.
                string sCheckAppPath = m_sAppPath;
                if (m_sAppPath.EndsWith("\\"))
                {
                    sCheckAppPath = sCheckAppPath.Substring(0, sCheckAppPath.Length - 1);
                }
                bool bExistEsPath = false;
                string[] lstRandom = sEnvPath.Split(';');
                for (int i = 0; i < lstRandom.Length; i++)
                {
                    string strPath = lstRandom[i];

                    if (strPath.EndsWith("\\"))
                    {
                        strPath = strPath.Substring(0, strPath.Length - 1);
                    }
                    // The marker test is case-sensitive Contains, and one wrong entry fails the
                    // check even when the correct entry is also present.
                    if (strPath.Contains("Cynoren\\CAD Server") || strPath.Contains("Cynoren\\Excel Server"))
                    {
                        if (sCheckAppPath.ToLower() != strPath.ToLower())
                        {
                            throw new Exception(ResourceExternal.LoadResString("R70643","环境变量中包含错误的Excel服务器安装目录。"));
                        }
                    }
                    if (sCheckAppPath.ToLower() == strPath.ToLower())
                    {
                        bExistEsPath = true;
                    }

                    // Console output only; it does not affect the result.
                    System.Console.WriteLine(lstRandom[i]);
                }
                if (!bExistEsPath)
                {
                    throw new Exception(ResourceExternal.LoadResString("R70644","环境变量中不包含正确的Excel服务器安装目录。"));
                }

                retResult.State = true;
                // This success message is a literal rather than a resource string.
                retResult.ResultMsg = "检测完成。";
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
        /// 检测语言是英文，系统日期格式是中文日期格式。
        /// </summary>
        /// <returns></returns>
        public DetectResult Detect_LanguageDateFormat()
        {
            // Fails only when the installed UI culture name lacks "zh", the current culture name
            // contains "zh", and the long date pattern contains 年, 月 or 日. For example, an
            // installed culture of en-US with a current culture of zh-CN and a pattern with 年
            // fails; any other combination passes.
            DetectResult retResult = new DetectResult(DetectObject_Sub.LanguageDateFormat);
            try
            {
                string sInstLang = System.Globalization.CultureInfo.InstalledUICulture.Name;//为当前安装的Windows用户界面获取当前区域性。
                if (!sInstLang.ToLower().Contains("zh")
                    && System.Globalization.CultureInfo.CurrentCulture.Name.ToLower().Contains("zh"))
                {
                    //语言不是中文.。。但是日期为中文
                    string sDateFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern;
                    if (sDateFormat.Contains("年") || sDateFormat.Contains("月") || sDateFormat.Contains("日"))
                    {
                        retResult.State = false;
                        retResult.ResultMsg = ResourceExternal.LoadResString(70633, "英文操作系统不支持中文日期格式。");
                        return retResult;
                    }
                }

                retResult.State = true;
                retResult.ResultMsg = ResourceExternal.LoadResString(70614, "检测完成。");
            }
            catch (System.Exception ex)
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
            // Values that have no case here return null.
            DetectResult retResult = null;
            switch (subObj)
            {
                case DetectObject_Sub.ESInstallPath://环境变量路径
                    retResult = Repair_Path();
                    break;
                case DetectObject_Sub.LanguageDateFormat://语言日期设置
                    retResult = Repair_LanguageDateFormat();
                    break;
                default:
                    break;
            }

            return retResult;
        }


        /// <summary>
        /// 修复环境变量
        /// </summary>
        /// <returns></returns>
        private DetectResult Repair_Path()
        {
            // Reads the raw machine Path from the registry with DoNotExpandEnvironmentNames, so
            // entries such as %SystemRoot% are written back unexpanded; expansion is used only for
            // comparison.
            DetectResult retResult = new DetectResult(DetectObject_Sub.ESInstallPath);

            try
            {
                if (string.IsNullOrEmpty(m_sAppPath))
                {
                    throw new Exception(ResourceExternal.LoadResString("R70641","请检查Excel服务器是否安装正确。"));
                }

                string sEnvPath = null;
                using (RegistryKey envKey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Control\Session Manager\Environment"))
                {
                    if (envKey != null)
                    {
                        sEnvPath = envKey.GetValue("Path", null, RegistryValueOptions.DoNotExpandEnvironmentNames) as string;
                    }
                }
                if (string.IsNullOrEmpty(sEnvPath))
                {
                    throw new Exception(ResourceExternal.LoadResString("R70642","未获取到环境变量中Path的值。"));
                }

                string sCheckAppPath = m_sAppPath;
                if (m_sAppPath.EndsWith("\\"))
                {
                    sCheckAppPath = sCheckAppPath.Substring(0, sCheckAppPath.Length - 1);
                }
                bool bExistEsPath = false;
                List<string> lstRandom = sEnvPath.Split(';').ToList();
                // The loop walks backward so that RemoveAt(i) cannot shift entries that have not
                // been visited yet.
                for (int i = lstRandom.Count - 1; i >= 0; i--)
                {
                    // Only this copy is expanded and trimmed; the list keeps each entry's original
                    // text.
                    string strPath = Environment.ExpandEnvironmentVariables(lstRandom[i]);
                    if (strPath.EndsWith("\\"))
                    {
                        strPath = strPath.Substring(0, strPath.Length - 1);
                    }
                    if (strPath.Contains("Cynoren\\CAD Server") || strPath.Contains("Cynoren\\Excel Server"))
                    {
                        // Marker entries that do not equal the application folder are removed,
                        // while all other entries are kept.
                        if (sCheckAppPath.ToLower() != strPath.ToLower())
                        {
                            //删除错误的路径
                            lstRandom.RemoveAt(i);
                        }
                    }
                    if (sCheckAppPath.ToLower() == strPath.ToLower())
                    {
                        bExistEsPath = true;
                    }
                }
                if (!bExistEsPath)
                {
                    //添加es路径
                    lstRandom.Add(m_sAppPath);
                }

                sEnvPath = "";
                foreach (string str in lstRandom)
                {
                    // The list is rebuilt into one string with ";" as the separator, via
                    // f_appItemToList.
                    Pubfunc.f_appItemToList(str, ref sEnvPath, ";", true);
                }

                using (RegistryKey envKey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Control\Session Manager\Environment", true))
                {
                    // ExpandString keeps %VAR% entries expandable when Windows reads the value.
                    envKey.SetValue("Path", sEnvPath, RegistryValueKind.ExpandString);
                }

                retResult.State = true;
                retResult.ResultMsg = ResourceExternal.LoadResString("R70645","修复完成，请重新启动计算机。");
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
        /// 修复语言日期设置
        /// </summary>
        /// <returns></returns>
        private DetectResult Repair_LanguageDateFormat()
        {
            // Makes no change to the system: State is false with a message asking the user to set
            // the date format by hand.
            DetectResult retResult = new DetectResult(DetectObject_Sub.LanguageDateFormat);

            try
            {
                retResult.State = false;
                retResult.ResultMsg = ResourceExternal.LoadResString(70638, "请在控制面板中设置日期格式为英文格式。");
            }
            catch (System.Exception ex)
            {
                retResult.State = false;
                retResult.ResultMsg = ex.Message;
                return retResult;
            }
            return retResult;
        }



    }
}
