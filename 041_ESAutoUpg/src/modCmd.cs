/*
 * Starts child processes, and checks for or ends running processes by name. runCmd and runCmd1
 * write one command line to a cmd.exe whose standard streams are redirected, then wait for the
 * shell to exit. runCmd returns the captured standard output through result, while runCmd1
 * discards it. execApp starts a program directly with arguments and polls until it exits.
 * ProcessExist and TerminateTask find processes with Process.GetProcessesByName.
 */
using System;
using System.Runtime.InteropServices; 
using System.Diagnostics;
using System.Threading;

public class modCmd
{
    /// <summary>
    /// 执行cmd命令
    /// </summary>
    /// <param name="cmd">执行的命令</param>
    /// <param name="result">如果有执行结果，返回的结果</param>
    /// <param name="hide">是否隐藏命令窗口</param>
    /// <returns></returns>
    public static bool runCmd(string cmd, ref string result, bool hide = true)
    {
        try
        {
            Process pro = new Process();
            pro.StartInfo.FileName = "cmd.exe";
            pro.StartInfo.UseShellExecute = false;
            pro.StartInfo.RedirectStandardInput = true;
            pro.StartInfo.RedirectStandardOutput = true;
            pro.StartInfo.RedirectStandardError = true;
            pro.StartInfo.CreateNoWindow = hide;
            pro.Start();
            // For cmd "dir" the shell receives "dir&exit". The '&' runs exit after the command
            // whether it succeeded or not, so the output stream reaches its end.
            pro.StandardInput.WriteLine(cmd + "&exit");
            pro.StandardInput.AutoFlush = true;
            // Stdout is drained before waiting, so large output cannot block the exit.
            pro.BeginErrorReadLine();
            result = pro.StandardOutput.ReadToEnd();
            pro.WaitForExit();
            pro.Close();
        }
        catch (Exception ex)
        {
            // A failure to start or talk to cmd.exe is rethrown, so the method only ever returns
            // true.
            throw ex;
        }
        return true;
    }

    /// <summary>
    /// Runs app directly, without a shell; standard input is redirected but nothing is written to
    /// it. Exceptions are caught and ignored, and true is returned in every case. If Start throws,
    /// result keeps the caller's value.
    /// </summary>
    public static bool execApp(string app,string arguments,ref string result, bool hide = true)
    {

        try
        {
            Process pro = new Process();
            pro.StartInfo.FileName = app;
            pro.StartInfo.Arguments = arguments;
            pro.StartInfo.UseShellExecute = false;
            pro.StartInfo.RedirectStandardInput = true;
            pro.StartInfo.RedirectStandardOutput = true;
            pro.StartInfo.CreateNoWindow = hide;
            pro.Start();
            // Stdout is drained before waiting, so large output cannot block the exit.
            result = pro.StandardOutput.ReadToEnd();
            //等待进程退出
            for (int i = 0; i < 50000; i++)
            {
                // Polls HasExited once a second, up to 50000 times (about 13.9 hours). Refresh
                // updates the cached process state between checks.
                if (pro.HasExited)
                    break;
                pro.Refresh();
                Thread.Sleep(1000);
            }
            pro.Close();
            pro.Dispose();
        }
        catch
        {
        }
        return true;
    }

    /// <summary>
    /// 执行cmd命令，有一些命令是不返回结果的，可以使用这个方法
    /// 因为执行命令后没有ReadToEnd
    /// </summary>
    /// <param name="cmd"></param>
    /// <param name="hide"></param>
    /// <returns></returns>
    public static bool runCmd1(string cmd, bool hide = true)
    {
        try
        {
            Process pro = new Process();
            pro.StartInfo.FileName = "cmd.exe";
            pro.StartInfo.UseShellExecute = false;
            pro.StartInfo.RedirectStandardInput = true;
            pro.StartInfo.RedirectStandardOutput = true;
            pro.StartInfo.RedirectStandardError = true;
            pro.StartInfo.CreateNoWindow = hide;
            pro.Start();
            pro.StandardInput.WriteLine(cmd + "&exit");
            pro.StandardInput.AutoFlush = true;
            pro.BeginErrorReadLine();
            // The output is still read to the end and thrown away, so a command that prints a lot
            // cannot fill the pipe before WaitForExit.
            pro.StandardOutput.ReadToEnd();
            pro.WaitForExit();
            pro.Close();
        }
        catch (Exception ex)
        {
            throw ex;
        }
        return true;
    }

    /// <summary>
    /// 检测某个进程是否存在
    /// </summary>
    /// <param name="processName"></param>
    /// <returns></returns>
    public static bool ProcessExist(string processName)
    {
        // processName is the process name without the .exe extension, which is the form
        // GetProcessesByName matches.
        Process[] temp = Process.GetProcessesByName(processName);
        if (temp != null && temp.Length > 0)
            return true;
        return false;
    }

    /// <summary>
    /// 移除进程
    /// </summary>
    /// <param name="processName"></param>
    public static void TerminateTask(string processName)
    {
        Process[] temp = Process.GetProcessesByName(processName);
        if (temp == null || temp.Length == 0)
            return;
        // Processes are killed and awaited one at a time. An exception from Kill or WaitForExit
        // stops the loop, leaves the later matches running and reaches the caller.
        foreach (Process pro in temp)
        {
            pro.Kill();
            pro.WaitForExit();
            pro.Close();
        }
    }

    [DllImport("kernel32", SetLastError = true)]
    static extern bool AttachConsole(int dwProcessId);

}
