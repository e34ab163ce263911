/*
 * Runs a command by starting cmd.exe with redirected streams and writing the command to its input
 * with "&exit" appended, so cmd ends once the command finishes and its output can be read to the
 * end. It can also check for running processes by name and end them.
 */
using System;

public class modCmd
{
    /// <summary>
    /// 执行cmd
    /// </summary>
    /// <param name="cmd">命令</param>
    /// <param name="result">执行命令后cmd返回的字符串</param>
    /// <param name="hide">true:隐藏运行</param>
    /// <returns></returns>
    public static bool runCmd(string cmd, ref string result, bool hide = true)
    {
        try
        {
            //实例一个进程类
            System.Diagnostics.Process process = new System.Diagnostics.Process();

            //要用到cmd，是686机子上的进程 
            process.StartInfo.FileName = "cmd.exe";
            //关掉Shell的使用
            process.StartInfo.UseShellExecute = false;
            //重定向标准输入
            process.StartInfo.RedirectStandardInput = true;
            //重定向标准输出
            process.StartInfo.RedirectStandardOutput = true;
            //重定向错误输出
            process.StartInfo.RedirectStandardError = true;
            //不创建新窗口
            process.StartInfo.CreateNoWindow = hide;
            process.StartInfo.Verb = "runas";
            //启动
            process.Start();
            //从C#写指令到CMD命令行
            process.StandardInput.WriteLine(cmd + "&exit");

            process.StandardInput.AutoFlush = true;
            //文件cmd返回的字符串给result
            process.BeginErrorReadLine();
            // ReadToEnd returns only when cmd exits, which the appended "&exit" ensures. result
            // holds everything cmd writes to standard output during the session, and standard
            // error is read asynchronously so a full error pipe cannot stall cmd.
            result = process.StandardOutput.ReadToEnd();
            //等待程序执行完退出进程
            process.WaitForExit();
            process.Close();
        }
        catch (Exception ex)
        {
            throw ex;
        }
        // Returns true whenever it returns at all; a failure reaches the caller as an exception,
        // never as false.
        return true;
    }

    /// <summary>
    /// 执行cmd
    /// </summary>
    /// <returns></returns>
    public static bool runCmd1(string cmd, bool hide = true)
    {
        try
        {
            //实例一个进程类
            System.Diagnostics.Process process = new System.Diagnostics.Process();

            //要用到cmd，是686机子上的进程 
            process.StartInfo.FileName = "cmd.exe";
            //关掉Shell的使用
            process.StartInfo.UseShellExecute = false;
            //重定向标准输入
            process.StartInfo.RedirectStandardInput = true;
            //重定向标准输出
            process.StartInfo.RedirectStandardOutput = true;
            //重定向错误输出
            process.StartInfo.RedirectStandardError = true;
            //不创建新窗口
            process.StartInfo.CreateNoWindow = hide;

            //启动
            process.Start();
            //从C#写指令到CMD命令行
            process.StandardInput.WriteLine(cmd + "&exit");

            process.StandardInput.AutoFlush = true;

            //文件cmd返回的字符串给result
            process.BeginErrorReadLine();
            // The output is discarded, but it still has to be drained so cmd is not blocked
            // writing to a full pipe before WaitForExit.
            process.StandardOutput.ReadToEnd();
            //等待程序执行完退出进程
            process.WaitForExit();
            process.Close();
        }
        catch (Exception ex)
        {
            throw ex;
        }
        return true;
    }

    /// <summary>
    /// 判断进程是否存在
    /// </summary>
    /// <param name="processName"></param>
    /// <returns></returns>
    public static bool ProcessExist(string processName)
    {
        // The name is given without ".exe". Any match at all, for any user, counts as existing.
        System.Diagnostics.Process[] processes = System.Diagnostics.Process.GetProcessesByName(processName);
        if (processes != null && processes.Length > 0)
        {
            return true;
        }
        return false;
    }

    /// <summary>
    /// 结束进程
    /// </summary>
    /// <param name="processName"></param>
    /// <returns></returns>
    public static void TerminateTask(string processName)
    {
        System.Diagnostics.Process[] processes = System.Diagnostics.Process.GetProcessesByName(processName);
        if (processes == null || processes.Length == 0)
        {
            return;
        }
        foreach (System.Diagnostics.Process p in processes)
        {
            // Each process is killed and waited for before the next one. Kill throws, for example
            // when access is denied, and that exception is not caught, which leaves any remaining
            // processes running.
            p.Kill();
            p.WaitForExit();
            p.Close();
        }
    }

}
