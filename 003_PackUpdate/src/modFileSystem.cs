/*
 * Replaces program files during an update, handles their COM registration and logs each outcome to
 * an optional text log. UpgFile is the main path. It unregisters an existing target, copies the
 * new file over it and re-registers the old file if the copy fails. It then registers the new
 * file, either through its DllRegisterServer export or by running regasm. Export calls go through
 * InvokeDllFunction, which loads the library, binds the named export to a delegate type, invokes
 * it and frees the library. The log writer is shared static state: OpenLogFile must run first, or
 * WriteLog_ drops every message.
 */
using System;

using System.Runtime.InteropServices;


using System.IO;


using System.Windows.Forms;


using System.Runtime.CompilerServices;

public class modFileSystem
{
    private const string RegisterServerFunction = "DllRegisterServer";
    private const string UnregisterServerFunction = "DllUnregisterServer";
    /// <summary>
    /// Null until OpenLogFile runs. Every WriteLog_ call in this class depends on it.
    /// </summary>
    private static StreamWriter logWriter;
    [DllImport("kernel32", EntryPoint = "LoadLibrary")]
    private static extern int LoadLibrary(string p0);
    [DllImport("kernel32", EntryPoint = "GetProcAddress")]
    private static extern int GetProcAddress(int p0, string p1);
    [DllImport("kernel32", EntryPoint = "FreeLibrary")]
    private static extern int FreeLibrary(int p0);
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void OpenLogFile(string logFile)
    {
        // CreateText overwrites an existing log file rather than appending to it.
        logWriter = File.CreateText(logFile);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void CloseLogFile()
    {
        if (logWriter == null)
            return;
        logWriter.Close();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void WriteLog_(string msg)
    {
        if (logWriter == null)
            return;
        logWriter.WriteLine(msg);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static bool UnRegAsm(string source, string target, bool x64 = false, string msg = "")
    {
        try
        {
            if (!File.Exists(source))
            {
                msg = "不存在注册文件：" + source;
                return false;
            }
            string str = "";
            Pubfunc.GetPureFileName(target, ref str);
            if (File.Exists(target) && target.ToLower().IndexOf("ESAutoUpg_1.exe".ToLower()) == -1)
            {
                if (x64)
                    modCmd.runCmd1("C:\\Windows\\Microsoft.NET\\Framework64\\v4.0.30319\\regasm.exe \"" + target + "\" /unregister", true);
                else
                    modCmd.runCmd1("C:\\Windows\\Microsoft.NET\\Framework\\v4.0.30319\\regasm.exe \"" + target + "\" /unregister", true);
            }
            return true;
        }
        catch (Exception ex)
        {
            msg = "反注册失败：" + target + " 失败原因：" + ex.Message;
            return false;
        }
        finally
        {
            // msg is a by-value parameter, so its text is only logged and never reaches the
            // caller.
            if (!string.IsNullOrEmpty(msg))
                WriteLog_(msg);
        }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static bool UpgFile(string source, string target, bool needReg, bool needRegAsm = false, bool needRegAsm_x64 = false, string msg = "")
    {
        try
        {
            if (!File.Exists(source))
            {
                msg = "不存在要更新的文件：" + source;
                return false;
            }
            string FileName;
            string PathName = "";
            FileName = Pubfunc.GetPureFileName(target, ref PathName);
            bool flag = false;
            if (File.Exists(target))
            {
                flag = true;
                if (needReg)
                    UnregisterFile(target);
            }
            if (!CopyFileOrDirectory(source, target))
            {
                if (flag && needReg)
                    RegisterFile(target);
                return false;
            }
            msg = msg + "更新文件[" + target;
            if (needReg)
            {
                if (!RegisterFile(target))
                {
                    msg = "注册文件失败：" + target;
                    return false;
                }
                msg = msg + "注册 [" + FileName;
            }
            // When both regasm flags are set, the 32-bit Framework regasm is the one run. Targets
            // whose path contains ESAutoUpg_1.exe are copied but never passed to regasm.
            if (needRegAsm || needRegAsm_x64)
            {
                if (target.ToLower().IndexOf("ESAutoUpg_1.exe".ToLower()) == -1)
                {
                    if (needRegAsm)
                    {
                        modCmd.runCmd1("C:\\Windows\\Microsoft.NET\\Framework\\v4.0.30319\\regasm.exe \"" + target + "\" /codebase", true);
                        msg = msg + "注册 [" + FileName;
                    }
                    else
                    {
                        modCmd.runCmd1("C:\\Windows\\Microsoft.NET\\Framework64\\v4.0.30319\\regasm.exe \"" + target + "\" /codebase", true);
                        msg = msg + "注册 [" + FileName;
                    }
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            msg = "更新失败：" + target + " 失败原因：" + ex.Message;
            return false;
        }
        finally
        {
            if (!string.IsNullOrEmpty(msg))
                WriteLog_(msg);
        }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static bool RegisterFile(string FileName)
    {
        // Reports success whatever the registration does, so the re-register and register-failure
        // branches in UpgFile are decided by this constant true.
        SelfRegDll(FileName);
        return true;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static bool CopyFileOrDirectory(string source, string target)
    {
        try
        {
            if (File.Exists(source))
            {
                if (IsDirectory(source))
                    CopyDirectory(source, target);
                else
                    File.Copy(source, target, true);
                return true;
            }
            WriteLog_("不存在要更新的文件：" + source);
        }
        catch (Exception ex)
        {
            WriteLog_("复制文件失败：" + source + " 到：" + target);
        }
        return false;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static void CopyDirectory(string source, string target)
    {
        if (!source.StartsWith("\\"))
            source += "\\";
        if (!target.StartsWith("\\"))
            target += "\\";
        if (!Directory.Exists(target))
            Directory.CreateDirectory(target);
        foreach (string directory in Directory.GetDirectories(source))
            CopyDirectory(directory, target + Path.GetFileName(directory));
        foreach (string file in Directory.GetFiles(source))
            File.Copy(file, target + Path.GetFileName(file), true);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static bool IsDirectory(string source)
    {
        return !File.Exists(source);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static bool UnregisterFile(string FileName)
    {
        InvokeDllFunction(FileName, "DllUnregisterServer", typeof(UnregisterServerDelegate));
        return true;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static bool SelfRegDll(string FileName, string strArch = "")
    {
        try
        {
            if (string.IsNullOrEmpty(strArch))
                InvokeDllFunction(FileName, "DllRegisterServer", typeof(RegisterServerDelegate));
            else if (strArch.ToLower() == "x64")
                InvokeDllFunction(FileName, "DllRegisterServer", typeof(UnregisterServerDelegate));
            else
            {
                WriteLog_("SelfRegDll失败，strArch值域无效,只可指定为空或宽字节64");
                return false;
            }
            return true;
        }
        catch (Exception ex)
        {
            WriteLog_("SelfRegDll失败，错误信息:" + ex.Message);
            return false;
        }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static Delegate GetFunctionDelegate(int hMod, string Name, Type t)
    {
        // GetProcAddress returns zero when the export is missing, which gives null here.
        int procAddress = GetProcAddress(hMod, Name);
        if (procAddress == 0)
            return null;
        return Marshal.GetDelegateForFunctionPointer(new IntPtr(procAddress), t);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static object InvokeDllFunction(
      string strDllName,
      string strFuncName,
      Type tFunction,
      params object[] obj)
    {
        int hModule = 0;
        try
        {
            hModule = LoadLibrary(strDllName);
            if (hModule == 0)
            {
                WriteLog_("装载动态连接库\"" + strDllName);
                return null;
            }
            Delegate procAddress = GetFunctionDelegate(hModule, strFuncName, tFunction);
            if (procAddress == null)
            {
                WriteLog_("取\"" + strFuncName);
                return null;
            }
            object obj1 = procAddress.DynamicInvoke(obj);
            return obj1;
        }
        catch (Exception ex)
        {
            WriteLog_("获取异常\"" + ex.Message);
            return null;
        }
        finally
        {
            // Runs in finally, so the module is released after a call or a failure. A handle of
            // zero means nothing was loaded.
            if (hModule != 0)
                FreeLibrary(hModule);
        }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static string SysDirectory()
    {
        // The system folder, which is where ClearFile looks for its DLLs.
        return Environment.GetFolderPath(Environment.SpecialFolder.System);
    }

    /// <summary>
    /// The shape of DllRegisterServer and DllUnregisterServer: no arguments and an int result.
    /// </summary>
    private delegate int RegisterServerDelegate();

    private delegate int UnregisterServerDelegate();
}
