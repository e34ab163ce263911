/*
 * Runs a one-shot update of the update component on a dedicated STA thread. The thread shows
 * frmAu_Pack, then records the new version, clears leftover files and may launch a follow-on
 * program. Run stores its arguments in the static startArgs and blocks until the thread ends, so
 * RunUpdate reads them from that field, not from its state parameter. The first argument is the
 * target version and the second is a launch mode. IsConfigRequired can stop the run with a message
 * before the form opens. After the form, a nonzero failure count shows an error, and only a zero
 * count writes the version and runs cleanup.
 */
using System;

using System.Linq;



using System.Windows.Forms;

using System.Threading;

using System.IO;

using System.Runtime.CompilerServices;

namespace PackUpdate
{
    internal static class PackUpdateRunner
    {
        /// <summary>
        /// Set by Run before the worker thread starts. The thread is started with no argument, so
        /// this field is how the arguments reach RunUpdate.
        /// </summary>
        private static string[] startArgs;
        /// <summary>
        /// First argument. It is passed by ref to the form, which may replace it, and the value
        /// after the form is what SetLocalVersion writes and the success message shows.
        /// </summary>
        private static string targetVersion = "";
        /// <summary>
        /// Second argument: 1 launches AutoUp.exe, 2 launches AutoServer.exe and 3 launches
        /// AutoUpgrade.exe. Zero or any other value launches nothing.
        /// </summary>
        private static int launchMode = 0;
        private static frmAu_Pack packForm;

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void Run(params string[] param)
        {
            startArgs = param;
            // Windows Forms needs a single-threaded apartment, so the UI runs on its own STA
            // thread. Join keeps Run from returning until the whole update has finished.
            Thread thread = new Thread(new ParameterizedThreadStart(RunUpdate));
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            thread.Join();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void RunUpdate(object state)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            try
            {
                // When any arguments are given, both are read. With only one argument, the read of
                // startArgs[1] throws, and a non-numeric mode makes int.Parse throw; either way
                // the catch below shows the exception message.
                if (startArgs != null && startArgs.Length != 0)
                {
                    targetVersion = startArgs[0];
                    launchMode = int.Parse(startArgs[1]);
                }
                // When this holds, only the message carrying targetVersion is shown. The form
                // never opens and nothing is written.
                if (IsConfigRequired())
                {
                    string resString = ResourceControl.LoadResString(28505, "需要编写客户端配置文件sysset.ini指定AutoUp服务");
                    string[] msgArgs = new string[1]
                    {
            targetVersion
                    };
                    ErrorControl.EchoError(null, -1, ResourceControl.GetErrMsg(resString, msgArgs), "");
                }
                else
                {
                    bool cancel = false;
                    int failCount = 0;
                    string failFiles = "";
                    packForm = new frmAu_Pack();
                    // Cancel state, failure count and failing file list all come back through the
                    // ref parameters.
                    packForm.ShowAndReturn(ref targetVersion, ref cancel, ref failCount, ref failFiles);
                    // cancel set by the form ends the run with no message, version write or
                    // cleanup.
                    if (cancel)
                        return;
                    if (failCount != 0)
                    {
                        // Message 28510 fills its two %s slots with failCount and failFiles in
                        // that order, and message 28512 is appended after a space.
                        string resString = ResourceControl.LoadResString(28510, "自动更新组件下载失败，错误代码：%s,错误原因：%s");
                        string[] msgArgs = new string[2]
                        {
              failCount.ToString(),
              failFiles
                        };
                        ErrorControl.EchoError(null, -1, ResourceControl.GetErrMsg(resString, msgArgs) + " " + ResourceControl.LoadResString(28512, "自动更新组件更新失败，需要客户端手工下载AutoUp.exe替换原有AutoUp.exe,然后启动AutoUp"), "");
                    }
                    else
                    {
                        // Nonzero failCount means the download failed, so the version is recorded and
                        // cleanup run only on success.
                        modCustomSetting.SetLocalVersion(targetVersion, false);
                        modPackFunc.DeleteLocalDb("");
                        modClearFile.ClearFile();
                        string resString = ResourceControl.LoadResString(28511, "自动更新组件更新成功，当前版本:%s");
                        string[] msgArgs = new string[1]
                        {
              targetVersion
                        };
                        ErrorControl.EchoMsg(ResourceControl.GetErrMsg(resString, msgArgs), false, "");
                        // Modes 1 and 2 first check that the executable exists beside this
                        // program. Mode 3 passes the bare file name with no existence check.
                        if (launchMode == 1)
                        {
                            if (File.Exists(Application.StartupPath + "\\AutoUp.exe"))
                                modCmd.runCmd1(Application.StartupPath + "\\AutoUp.exe", true);
                        }
                        else if (launchMode == 2)
                        {
                            if (File.Exists(Application.StartupPath + "\\AutoServer.exe"))
                                modCmd.runCmd1(Application.StartupPath + "\\AutoServer.exe", true);
                        }
                        else if (launchMode == 3)
                            modCmd.runCmd1("AutoUpgrade.exe", true);
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception from argument parsing, the form or the post-update steps ends here
                // as a message. If a later step threw, the version may already have been written.
                ErrorControl.EchoError(null, -1, ex.Message, "");
            }
            finally
            {
                // Drops the form reference on every path, including cancel and exceptions.
                packForm = null;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static bool IsConfigRequired()
        {
            string localVersion = modCustomSetting.GetLocalVersion();
            if (Pubfunc.verle(localVersion, "1.0.0.0") && Pubfunc.verge(targetVersion, "1.0.0.0"))
                return true;
            return false;
        }
    }
}
