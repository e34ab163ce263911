/*
 * Launches child processes for the installer. runCmd and runCmd1 pipe one command line into
 * cmd.exe and block until the shell exits; runCmd hands back standard output through its ref
 * parameter, while runCmd1 discards it. execApp starts a program directly, polls it and collects
 * its output. Both cmd launchers rethrow failures, whereas execApp swallows them, and each
 * launcher returns true whenever it does not throw, so the result says nothing about the command's
 * exit code. The last two helpers find or kill processes by name.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.ServiceProcess;
using System.Threading;


//---------------------------------------------
// C                                  版本[6.5.0]
// V modCmd
//--------------------------------------------- 
namespace ESCreateDB
{
    public class modCmd
    {

        [DllImport("kernel32", SetLastError = true)]
        static extern bool AttachConsole(int dwProcessId);

        public static bool runCmd(string cmd, ref string result, bool hide = true)
        {
            try
            {
                Process p = new Process();
                p.StartInfo.FileName = "cmd.exe";
                p.StartInfo.UseShellExecute = false;
                p.StartInfo.RedirectStandardInput = true;
                p.StartInfo.RedirectStandardOutput = true;
                p.StartInfo.RedirectStandardError = true;
                p.StartInfo.CreateNoWindow = hide;
                p.Start();

                // Appending "&exit" makes the shell quit after the command, and that is what lets
                // ReadToEnd and WaitForExit return.
                p.StandardInput.WriteLine(cmd + "&exit");         

                p.StandardInput.AutoFlush = true;
                // Standard error is read asynchronously with no handler attached, so its text is
                // drained and dropped instead of filling the pipe.
                p.BeginErrorReadLine();
                // Output is read to the end before WaitForExit, because waiting first could stall
                // a child that is blocked on a full output pipe.
                result = p.StandardOutput.ReadToEnd();
                p.WaitForExit();

                p.Close();

            }
            catch (Exception e)
            {

                throw e;        
            }


            return true;
        }

        public static bool execApp(string app, string arguments, ref string result, bool hide = true)
        {
            try
            {
                Process p = new Process();
                p.StartInfo.FileName = app;
                p.StartInfo.Arguments = arguments;
                p.StartInfo.UseShellExecute = false;
                p.StartInfo.RedirectStandardInput = true;
                p.StartInfo.RedirectStandardOutput = true;
                p.StartInfo.CreateNoWindow = hide;
                var output = new System.Text.StringBuilder();
                // Output lines arrive on a thread-pool thread, so the buffer is locked both here
                // and when it is copied out.
                p.OutputDataReceived += (s, e) => { if (e.Data != null) lock (output) output.AppendLine(e.Data); };
                p.Start();
                p.BeginOutputReadLine();
                // The loop polls once a second, so a program that is still running is left behind
                // after about 50000 seconds (nearly 14 hours) without being killed.
                for (int i = 0; i < 50000; i++)
                {
                    if (!p.HasExited)
                    {
                        p.Refresh();
                        System.Threading.Thread.Sleep(1000);
                    }
                    else
                        break;
                }

                // The untimed WaitForExit after exit lets pending asynchronous output events
                // finish before the buffer is read.
                if (p.HasExited)
                    p.WaitForExit();
                lock (output) result = output.ToString();

                p.Close();
                p.Dispose();

            }
            catch
            {
            }




            return true;
        }

        public static bool runCmd1(string cmd, bool hide = true)
        {
            try
            {
                Process p = new Process();
                p.StartInfo.FileName = "cmd.exe";
                p.StartInfo.UseShellExecute = false;
                p.StartInfo.RedirectStandardInput = true;
                p.StartInfo.RedirectStandardOutput = true;
                p.StartInfo.RedirectStandardError = true;
                p.StartInfo.CreateNoWindow = hide;
                p.Start();

                // This is the same shell pattern as runCmd, except that the output is read only to
                // let the shell finish.
                p.StandardInput.WriteLine(cmd + "&exit");

                p.StandardInput.AutoFlush = true;
                p.BeginErrorReadLine();
                string result = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                p.Close();

            }
            catch (Exception e)
            {

                throw e;
            }


            return true;
        }

        public static bool ProcessExist(string processName)
        {
            // GetProcessesByName matches the name without its .exe extension; one match or more
            // counts as running.
            System.Diagnostics.Process[] process = System.Diagnostics.Process.GetProcessesByName(processName);
            if (process != null && process.Length > 0)
            {
                return true;
            }
            return false;
        }


        public static void TerminateTask(string processName)
        {
            Process[] process = System.Diagnostics.Process.GetProcessesByName(processName);
            if (process == null  || process.Length <= 0)
                return;
            foreach (Process P in process)
            {
                // Each match is killed and then waited on, so the method returns only after all of
                // them have ended.
                P.Kill();
                P.WaitForExit();
                P.Close();
            }
        }

        
    }
}
