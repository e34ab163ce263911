/*
 * Runs a package update on its own thread: reads the target version and a follow-up mode from the
 * arguments and stops early when CanNotUpg_ rejects the version pair. It then shows frmAu_Pack,
 * which fills the version, cancel flag, failure count and failed file through ref arguments. Only
 * when nothing is cancelled or failed does it save the version, clear local data and update files,
 * and report success. After that it starts the program the mode asks for.
 */
using System;
using System.Threading;
using System.IO;
using System.Windows.Forms;
using System.Diagnostics;

internal static class modMain
{
    static string[] m_oParam;
    static string m_sVersion = "";
    static int m_iState = 0;
    static frmAu_Pack m_fAuPack;
    #region userfunction
    static void Main(params string[] param)
    {
        m_oParam = param;
        // Start runs on an STA thread because Windows Forms needs that apartment, and Join keeps
        // Main from returning until the update ends.
        Thread thread = new Thread(new ParameterizedThreadStart(Start));
        thread.SetApartmentState(ApartmentState.STA);
        thread.Start();
        thread.Join();
    }

    static void Start(object sender)
    {
        Application.EnableVisualStyles();
        Application.SetCompatibleTextRenderingDefault(false);

        try
        {
            if (m_oParam != null && m_oParam.Length > 0)
            {
                m_sVersion = m_oParam[0];
                // If only one argument is given, reading index 1 throws, and the catch below
                // reports that message.
                m_iState = int.Parse(m_oParam[1]);
                //m_oParam[2] no use
            }

            if (CanNotUpg_())
            {
                ErrorControl.EchoError(null, -1, ResourceControl.GetErrMsg(ResourceControl.LoadResString(28505, "从当前版本到版本 @ 不能自动升级，请运行补丁程序。"), m_sVersion), "");
                return;
            }

            bool bCancel = false, bSuccess = false;
            int iCount = 0;
            string sFile = "";
            m_fAuPack = new frmAu_Pack();
            // The form may change m_sVersion, so later messages and the saved version use the
            // value it returns.
            m_fAuPack.ShowAndReturn(ref m_sVersion, ref bCancel, ref iCount, ref sFile);

            if (bCancel)
                return;

            // A nonzero count reports how many files failed and which, and skips saving the
            // version so the update is not marked done.
            if (iCount != 0)
            {
                ErrorControl.EchoError(null, -1, ResourceControl.GetErrMsg(ResourceControl.LoadResString(28510, "有 @ 个文件未能更新，本次升级未成功。更新失败的文件是 @。"), iCount.ToString(), sFile)
                    + "\r\n" + ResourceControl.LoadResString(28512, "请重启机器，然后双击运行安装目录下的 ESAutoUpg_1.exe"), "");
                return;
            }

            modCustomSetting.SetLocalVersion(m_sVersion);
            modPackFunc.DeleteLocalDb(); //把本地数据库数据全部清掉
            //升级后清理更新文件
            modClearFile.ClearFile();
            //ES升级成功后要运行AZYC崩溃检测程序
            if (File.Exists(Application.StartupPath + @"\qzaic_64.exe"))
            {
                modCmd.runCmd1("\"" + Application.StartupPath + @"\qzaic_64.exe""");
            }

            ErrorControl.EchoMsg(ResourceControl.GetErrMsg(ResourceControl.LoadResString(28511, "已成功升级到版本 @。"), m_sVersion));

            //升级完成，运行本次升级要求的模块
            if (m_iState == 1)
            {
                if (File.Exists(Application.StartupPath + @"\ESAdmin.exe"))
                {
                    modCmd.runCmd1(Application.StartupPath + @"\ESAdmin.exe");
                }
            }
            else if (m_iState == 2)
            {
                if (File.Exists(Application.StartupPath + @"\ES2012.exe"))
                {
                    string sApp = Application.StartupPath + @"\ES2012.exe"; ;
                    ProcessStartInfo info = new ProcessStartInfo(sApp, "");
                    Process.Start(info);
                }
            }
            else if (m_iState == 3)
            {
                modCmd.runCmd1(@"rundll32.exe url.dll,FileProtocolHandler excel");
            }
        }
        catch (Exception ee)
        {
            ErrorControl.EchoError(null, -1, ee.Message, "");
        }
        finally
        {
            m_fAuPack = null;
        }
    }

    static bool CanNotUpg_()
    {
        string sVersion = modCustomSetting.GetLocalVersion();

        // Returns true when Pubfunc.verle holds for the local version against 9.2.5 and
        // Pubfunc.verge holds for the target against 9.2.6.
        if (Pubfunc.verle(sVersion, "9.2.5") && Pubfunc.verge(m_sVersion, "9.2.6"))
            return true;

        return false;
    }
    #endregion

}
