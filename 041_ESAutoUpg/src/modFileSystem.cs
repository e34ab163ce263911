/*
 * Copies upgrade files into place and registers or unregisters them as COM components, writing
 * progress to one shared log file. OpenLogFile must run first; until then WriteLog_ writes
 * nothing. UpgFile copies a source to its target and then runs regsvr32, RegAsm or both through
 * modCmd.runCmd1. UnRegAsm and UnRegFile run the reverse commands. Each of these builds a message
 * along the way and writes it to the log in its finally block. A separate private path loads a DLL
 * with LoadLibrary and calls its registration export directly.
 */
using System;
using System.IO;
using System.Runtime.InteropServices; 

public class modFileSystem
{
    private const string cstDllRegisterServer = "DllRegisterServer";
    private const string cstDllUnregisterServer = "DllUnregisterServer";

    /// <summary>
    /// The single writer shared by every logging call in this class; it stays null until
    /// OpenLogFile runs.
    /// </summary>
    private static StreamWriter m_oLogFile;

    [DllImport("kernel32")]
    private static extern int LoadLibrary(string lpLibFileName);
    [DllImport("kernel32")]
    private static extern int GetProcAddress(int hModule, string lpProcName);
    [DllImport("kernel32")]
    private static extern int FreeLibrary(int hLibModule);

    public static void OpenLogFile(string logFile)
    {
        // File.CreateText replaces any existing file of that name, so each call starts an empty
        // log.
        m_oLogFile = File.CreateText(logFile);
    }

    public static void CloseLogFile()
    {
        if (m_oLogFile != null)
            m_oLogFile.Close();
    }

    public static void WriteLog_(string msg)
    {
        if (m_oLogFile != null)
            m_oLogFile.WriteLine(msg);
    }

    /// <summary>
    /// 按照指定路径反注册
    /// </summary>
    public static bool UnRegAsm(string source, string target, bool x64 = false,string msg="")
    {
        try
        {
            // Only the source's existence is checked here; the unregistration acts on target, and
            // only when target exists.
            if (!File.Exists(source))
            {
                msg = "File not found: " + source;
                return false;
            }
            string ocx = "";
            string target1=Pubfunc.GetPureFileName(target,ref ocx);

            if (File.Exists(target))
            {
                // Paths containing "\interop." in any case are skipped, so interop assemblies are
                // never passed to RegAsm.
                if (target.ToLower().IndexOf(@"\interop.".ToLower()) == -1)
                {
                    // With x64 set, RegAsm_x64 runs only on a 64-bit OS; on a 32-bit OS nothing
                    // runs and the method still returns true. Without x64, the plain RegAsm is
                    // used.
                    if (x64)
                    {
                        if (ModOSInfo.Is64Bit())
                            modCmd.runCmd1("RegAsm_x64 -unregister \"" + target + "\" /codebase");
                    }
                    else
                        modCmd.runCmd1("RegAsm -unregister \"" + target + "\" /codebase");
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            msg = "unRegAsm file failed: " + target + "---" + ex.Message;
            return false;
        }
        finally
        {
            // msg starts as the caller's value and is overwritten on failure. Whatever it holds at
            // exit is logged once here, including after a return inside try.
            if (!string.IsNullOrEmpty(msg))
                WriteLog_(msg);
        }
    }
     
    #region 文件更新

    /// <summary>
    /// 更新文件
    /// </summary>
    /// <param name="source">源文件</param>
    /// <param name="target">目标文件</param>
    /// <param name="needReg">是否需要注册</param>
    /// <param name="needRegAsm">是否需要RegAsm程序集</param>
    /// <returns>操作结果</returns>
    public static bool UpgFile(string source, string target, bool needReg, bool needRegAsm = false,bool needRegAsm_x64=false,string msg="")
    {
        try
        {
            if (!File.Exists(source))
            {
                msg = "File not found: " + source;
                return false;
            }
            string ocx = "";
            string target1 = Pubfunc.GetPureFileName(target, ref ocx);

            // Whether the target existed before the copy decides what happens when the copy fails.
            bool exist=false;
            if (File.Exists(target))
            {                
                exist = true;
            }
            if (!CopyFile(source, target))
            {
                // When the copy fails and an earlier target file is still there, that file is
                // registered again with regsvr32 if needReg is set. The method still reports
                // false.
                if (exist)
                {
                    if (needReg)
                        RegFile(target);
                }
                return false;
            }
            // msg collects a trace of each step, such as " copy file: <target>  --regsvr32
            // <name>", and the finally block writes it to the log as one line.
            msg = msg + " copy file: " + target;
                     
            if (needReg)
            {
                if (!RegFile(target))
                {
                    msg = "register error: " + target;
                    return false;
                }
                msg = msg + "  --regsvr32 " + target1;
            }
            // needRegAsm takes precedence: when both flags are set, only the 32-bit RegAsm runs.
            // RegAsm_x64 runs only on a 64-bit OS, and interop assemblies are skipped as in
            // UnRegAsm.
            if (needRegAsm || needRegAsm_x64)
            {
                if (target.ToLower().IndexOf(@"\interop.".ToLower()) == -1)
                {
                    if (needRegAsm)
                    {
                        modCmd.runCmd1("RegAsm \"" + target + "\" /codebase");
                        msg = msg + "  --regAsm " + target1;
                    }
                    else
                        if (ModOSInfo.Is64Bit())
                        {
                            modCmd.runCmd1("RegAsm_x64 \"" + target + "\" /codebase");

                            msg = msg + "  --regAsm_x64 " + target1;
                        }
                 }
            }
            return true;
        }
        catch (Exception ex)
        {
            // An exception from any step, including one rethrown by runCmd1, replaces the
            // collected trace with this failure text.
            msg = "update file failed: " + target + "---" + ex.Message;
            return false;
        }
        finally
        {
            if(!string.IsNullOrEmpty(msg))
                WriteLog_(msg);
        }

    }

    //注册文件file对应的服务
    private static bool RegFile(string fileSpec)
    {
        // Runs regsvr32 silently (-s) with the path quoted. True is returned whatever regsvr32
        // does; only an exception from runCmd1 stops the method.
        modCmd.runCmd1("regsvr32 -s \"" + fileSpec + "\" ");
        return true;
    }
    

    // 把源文件拷贝到目标文件
    private static bool CopyFile(string source, string target)
    {
        try
        {
            // A missing source is logged and gives false. A copy exception is also logged and
            // gives false, so callers see only the boolean.
            if (File.Exists(source))
            {
                // 保证目标路径之前存在
                if (IsFolder(source))
                    CopyFolder(source, target);
                else
                {
                    // The target folder is created first because File.Copy does not create
                    // folders; the copy overwrites an existing target file.
                    string dir=Path.GetDirectoryName(target);
                    if (!Directory.Exists(dir))
                        Directory.CreateDirectory(dir);
                    File.Copy(source, target, true);
                }
                return true;
            }
            else
                WriteLog_("File does not exist: " + source);
        }
        catch (Exception)
        {
            WriteLog_("Fail to copy " + source + " to " + target);
        }        
        return false;
    }

    private static void CopyFolder(string source, string target)
    {
        // Trailing backslashes let names be joined by plain concatenation: target "D:\b" and file
        // "x.dll" give "D:\b\x.dll".
        if (!source.EndsWith("\\"))
            source += "\\";
        if (!target.EndsWith("\\"))
           target += "\\";

        if (!Directory.Exists(target))
            Directory.CreateDirectory(target);

        // 递归所有子文件夹
        foreach (string name in Directory.GetDirectories(source))
            CopyFolder(name, target + Path.GetFileName(name));

        // 拷贝所有的文件
        foreach (string name in Directory.GetFiles(source))
            File.Copy(name, target + Path.GetFileName(name), true);
    }

    private static bool IsFolder(string name)
    {
        // Any path that is not an existing file counts as a folder, including a path that does not
        // exist at all.
        return !File.Exists(name);     
    }

#endregion

    /// <summary>
    /// 反注册文件（通常用于服务器端），使用cmd命令regsvr32
    /// </summary>
    /// <param name="fileSpec">文件路径名</param>
    /// <returns></returns>
    public static bool UnRegFile(string fileSpec)
    {
        // Runs regsvr32 silently in unregister mode (-u). Like RegFile, it returns true whatever
        // regsvr32 does.
        modCmd.runCmd1("regsvr32 -s -u \"" + fileSpec + "\" ");
        return true;
    }

    private static bool RegUnReg(
        string inFileSpec, string inHandle = "")
    {
        try
        {
            // An empty handle selects DllRegisterServer, and "u" in any case selects
            // DllUnregisterServer; any other handle is logged and gives false. True only means the
            // export was called, because DynamicInvoke's return value is not examined.
            if (String.IsNullOrEmpty(inHandle))
                DynamicInvoke(inFileSpec, cstDllRegisterServer,
                    typeof(DllRegisterHandler));
            else if (inHandle.ToLower() == "u")
                DynamicInvoke(inFileSpec, cstDllUnregisterServer,
                    typeof(DllUnRegisterHandler));
            else
            {
                WriteLog_("Unknown command handle");
                return false;
            }
            return true;       
        }
        catch (Exception ex)
        {
            WriteLog_("RegUnReg error:" + ex.Message);
            return false;
        }
    }

    /// <summary>
    /// Both exports take no arguments and return an int status code; these delegate types describe
    /// that signature for marshalling.
    /// </summary>
    private delegate int DllRegisterHandler();
    private delegate int DllUnRegisterHandler();

    private static Delegate GetFuncAddress(int dllModule,
        string funcName, Type t)
    {
        // GetProcAddress returns 0 when the module has no export of that name, and that becomes a
        // null delegate here.
        int addr = GetProcAddress(dllModule, funcName);
        if (addr == 0)
            return null;        
        return Marshal.GetDelegateForFunctionPointer(new IntPtr(addr), t);
    }

    private static object DynamicInvoke(string dllPath, string funcName,
        Type delegateType, params object[] par)
    {
        int dllModule = 0;
        try
        {
            // Loading, lookup and the call happen in this order on one module handle. Each failure
            // is logged and gives null. The finally block frees the module only when LoadLibrary
            // succeeded, including after an early return.
            dllModule = LoadLibrary(dllPath);
            if (dllModule == 0)
            {
                WriteLog_("Failure loading control DLL: " + dllPath);
                return null;
            }
            Delegate func = GetFuncAddress(dllModule, funcName, delegateType);
            if (func == null)
            {
                WriteLog_("Failure GetFuncAddress: " + funcName);
                return null;
            }
            object ret = func.DynamicInvoke(par);
            return ret;
        }
        catch (Exception ex)
        {
            WriteLog_("Failure DynamicInvoke: " + ex.Message);
            return null;
        }
        finally
        {
            if (dllModule != 0)
                FreeLibrary(dllModule);
        }
    }

    public static string SysDirectory()
    {
        // Returns the Windows system folder path as reported by Environment.GetFolderPath.
        return Environment.GetFolderPath(Environment.SpecialFolder.System);
    }

}
