/*
 * Holds the settings dialog: it loads the auto-start, show-department, local message saving,
 * send-key and port options from modXmlSetting into the controls, and writes them back on Apply or
 * OK. Two buttons switch between two panels placed at the same spot, one for general options and
 * one for the send key. When the auto-start choice differs from the stored value, Save also adds
 * or removes shortcuts in the user's Startup folder that point at the running executable. A caller
 * opens the form through ShowAndReturn, which reports whether the show-department option changed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using ESCore;
using System.IO;
using System.Diagnostics;
using IWshRuntimeLibrary;



namespace PELLEVIA
{
    public partial class frmPub_Setting : baseForm
    {
        private const string MODULE_NAME = "PELLEVIA";
        private bool _callAfterLogin=false;//是否在登录之后调用
        /// <summary>
        /// Set by Save and read by ShowAndReturn after the dialog closes.
        /// </summary>
        private bool _kq_show_dept_change = false;
        /// <summary>
        /// Show-department state captured by the last doInit; Save compares against this, not
        /// against the value from an earlier Apply.
        /// </summary>
        private bool oldval = false;

        public frmPub_Setting()
        {
            InitializeComponent();
            // doInit runs here and again in Load, so the controls are refilled from the stored
            // settings each time the form loads.
            doInit();
        }

        private void frmSetup_Load(object o, EventArgs u)
        {
            doInit();
        }

        private void doInit()
        {
            this.chkAutoStart.Checked = modXmlSetting.GetAutoStart();
            this.chkShowDept.Checked  = modXmlSetting.GetShowDept();
            this.rdoSaveMsg2Local.Checked = modXmlSetting.GetMsg2Local();
            // Each radio pair is set from one stored flag, with the partner set to its inverse, so
            // exactly one of each pair is checked.
            this.rdoNoSaveMsg2Local.Checked = !this.rdoSaveMsg2Local.Checked;
            this.rdoEscOff.Checked = modXmlSetting.GetEnter();
            this.rdoEscOn.Checked = !this.rdoEscOff.Checked;
            edtTcpipPort.Text = modXmlSetting.GetTcpIpPort();
            oldval = this.chkShowDept.Checked;
        }

        /// <summary>
        /// Blocks until the modal dialog closes, then copies the show-department change flag into
        /// the ref argument. callAfterLogin only controls whether Save shows a message when the
        /// port changes.
        /// </summary>
        public DialogResult ShowAndReturn(ref bool showDeptChange, bool callAfterLogin)
        {
            this._callAfterLogin = callAfterLogin;
            this.ShowDialog();
            showDeptChange = _kq_show_dept_change;
            return this.DialogResult;
        }

        /// <summary>
        /// Wired to the general button's Click in the designer, despite its name.
        /// </summary>
        private void rdoSaveMsg2Local_CheckStateChanged(object o, EventArgs u)
        {
            this.ShowSettingPanel(true);
        }

        /// <summary>
        /// Wired to the send-key button's Click in the designer.
        /// </summary>
        private void rdoNoSaveMsg2Local_CheckStateChanged(object o, EventArgs u)
        {
            this.ShowSettingPanel(false);
        }

        private void ShowSettingPanel(bool showMonthReport)
        {
            // Both panels share the same location and size, so hiding one reveals the other.
            this.pnlMonthReport.Visible = showMonthReport; this.pnlDayReport.Visible = !showMonthReport;
        }

        private void frmPub_Setting_btnSave_Click(object o, EventArgs u)
        {
            this.Save();
        }

        private void SetDataFormat_btnOK_Click(object o, EventArgs u)
        {
            // Setting DialogResult on a modal form closes it, so a failed validation keeps the
            // dialog open.
            if (this.Save())
                this.DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// 保存修改
        /// </summary>
        /// <returns></returns>
        private bool Save()
        {
            // On invalid input nothing is written, and the change flag keeps its previous value.
            if (!this.IsSettingAvailable()) return false;

            this._kq_show_dept_change = this.oldval != this.chkShowDept.Checked;
            //自动启动
            if (modXmlSetting.GetAutoStart() != this.chkAutoStart.Checked)
            {
                this.SetComputerAutoStart(this.chkAutoStart.Checked);
            }
            // Booleans are stored as the strings "true" and "false".
            modXmlSetting.SetAutoStart(this.chkAutoStart.Checked ? "true" : "false");
            //显示部门名称
            modXmlSetting.SetShowDept(this.chkShowDept.Checked ? "true" : "false");
            modXmlSetting.SetMsg2Local(this.rdoSaveMsg2Local.Checked ? "true" : "false");
            modXmlSetting.SetEnter(this.rdoEscOff.Checked ? "true" : "false");
            //APP服务端口
            string oldPort = modXmlSetting.GetTcpIpPort();
            modXmlSetting.SetTcpIpPort(this.edtTcpipPort.Text);
            // Shown only when the dialog was opened after login, and only if the port text differs
            // from the stored string, so "80" versus "080" counts as a change.
            if (this._callAfterLogin && oldPort != this.edtTcpipPort.Text)
            {
                ErrorControl.EchoMsg(ResourceControl.LoadResString("App通讯端口", MODULE_NAME), false, "");
            }

            // Updates the in-memory globals so the new send-key and message-saving choices apply
            // without reloading settings.
            Global.g_enter = this.rdoEscOff.Checked;
            Global.g_saveMsg2Local = this.rdoSaveMsg2Local.Checked;

            return true;
        }

        private bool IsSettingAvailable()
        {
            //验证端口设置
            if (String.IsNullOrEmpty(edtTcpipPort.Text))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString("端口不能为空", MODULE_NAME), "");
                return false;
            }
            // Non-empty text that is not an integer is rejected; no range check is made here.
            if (!Pubfunc.IsInt(edtTcpipPort.Text))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString("您输入的端口不是整数", MODULE_NAME), "");
                return false;
            }
            return true;
        }

        private void frmSetAutoRun_btnCancel_Click(object o, EventArgs u)
        {
            // Closes the modal dialog without saving anything not already applied.
            this.DialogResult = DialogResult.Cancel;
        }

        #region "自启动设置"

        /// <summary>
        /// 自启动目录
        /// </summary>
        private string StartupFolder
        {
            get { return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Startup); }
        }

        /// <summary>
        /// 本机程序开机自启动目标目录
        /// </summary>
        private string AppExecutablePath
        {
            // Used as the shortcut target and as the match key.
            get { return Process.GetCurrentProcess().MainModule.FileName; }
        }

        /// <summary>
        /// 设置计算机自动启动
        /// </summary>
        private void SetComputerAutoStart(bool auto)
        {
            // Enabling keeps exactly one matching shortcut: with three matches, indices 1 and 2
            // are deleted and index 0 stays; with none, "AutoStartApp.lnk" is created; with
            // exactly one, nothing happens.
            if (auto)
            {
                List<string> _lnks = GetAutoStartAppPaths(this.StartupFolder, this.AppExecutablePath);
                if (_lnks.Count >= 2)
                {
                    for (int i = 1; i < _lnks.Count; i++)
                    {
                        //更新
                        DeletePath(_lnks[i]);
                    }
                }
                else if (_lnks.Count < 1)
                {
                    //如果没有设置 创建
                    CreateShortCut(this.StartupFolder, "AutoStartApp", this.AppExecutablePath, "AutoStart");
                }
            }
            else
            {
                //取消自启动设置 
                ///启动目录中图标的目标路径为自启动程序(本程序) 的 路径都删除
                List<string> _lnks = GetAutoStartAppPaths(this.StartupFolder, this.AppExecutablePath);
                // Disabling deletes every shortcut in the Startup folder whose target is this
                // executable, whatever its name.
                if (_lnks.Count > 0)
                {
                    for (int i = 0; i < _lnks.Count; i++)
                    {
                        DeletePath(_lnks[i]);
                    }
                }
            }
        }

        /// <summary>
        ///  获取启动目录中容器自动启动应用程序快捷方式列表
        /// </summary>
        /// <param name="dirPath">启动目录完整路径</param>
        /// <returns>自启动快捷方式的列表 如果没有 返回空列表</returns>
        private List<string> GetAutoStartAppPaths(string dirPath, string appFilePath)
        {
            List<string> paths = new List<string>(); paths.Clear();
            string targetpath = null;
            // Only the top level of the folder is searched, and only for .lnk files.
            string[] files = System.IO.Directory.GetFiles(dirPath, "*.lnk"); //获取文件夹下所有快捷方式文件
            if (files == null || files.Length < 1)
            {
                return paths;
            }

            for (int i = 0; i < files.Length; i++)
            {
                targetpath = GetTargetPath(files[i]);
                // Targets are compared with ==, an ordinal, case-sensitive match against the full
                // executable path.
                if (targetpath == appFilePath)
                {
                    paths.Add(files[i]);
                }

            }
            return paths;
        }

        /// <summary>
        /// 获取快捷方式的路径 
        /// </summary>
        /// <param name="targetPath">快捷方式的路径</param>
        /// <returns>返回目标路径</returns>
        private string GetTargetPath(string targetPath)
        {
            // A missing file yields "", which never equals the executable path, so it is never
            // collected.
            if (System.IO.File.Exists(targetPath))
            {
                WshShell sh = new WshShellClass();
                // CreateShortcut on an existing .lnk loads it for reading; nothing is written
                // because Save is not called.
                IWshShortcut idx = (IWshShortcut)sh.CreateShortcut(targetPath);
                return idx.TargetPath;
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// 删除文件夹或者文件
        /// </summary>
        /// <param name="filePath">要删除的文件或文件夹的路径</param>
        private void DeletePath(string filePath)
        {
            FileAttributes attr = System.IO.File.GetAttributes(filePath);
            //判断是否为文件夹
            if (attr == FileAttributes.Directory)
            {
                Directory.Delete(filePath, true);
            }
            else
            {
                System.IO.File.Delete(filePath);
            }
        }


        /// <summary>
        /// 创建应用程序快捷方式
        /// </summary>
        /// <param name="shortcutPath">快捷方式保存目录</param>
        /// <param name="appName">快捷方式名称</param>
        /// <param name="appPath">应用程序文件路径</param>
        /// <param name="description">描述</param>
        /// <param name="iconLocation">快捷方式图标文件位置</param>
        /// <returns>成功返回true 失败返回false</returns>
        private bool CreateShortCut(string shortcutPath,
            string appName,
            string appPath,
            string description = null,
            string iconLocation = null)
        {
            try
            {
                if (!Directory.Exists(shortcutPath))
                {
                    Directory.CreateDirectory(shortcutPath);
                }
                // With appName "AutoStartApp" the file becomes "<folder>\AutoStartApp.lnk",
                // overwriting any shortcut of that name when saved.
                string shortcutFile = System.IO.Path.Combine(shortcutPath, string.Format("{0}.lnk", appName));

                WshShell shell = new WshShellClass();
                IWshShortcut shortcut = (IWshShortcut)shell.CreateShortcut(shortcutFile);
                shortcut.TargetPath = appPath;
                // Working directory is the executable's own folder, so relative paths resolve
                // there when started from the shortcut.
                shortcut.WorkingDirectory = System.IO.Path.GetDirectoryName(appPath);
                // Window style 1 opens the program in a normal window.
                shortcut.WindowStyle = 1;
                shortcut.Description = description;
                // With no icon given, the executable's own icon is used.
                shortcut.IconLocation = string.IsNullOrEmpty(iconLocation) ? appPath : iconLocation;

                shortcut.Save();
                return true;
            }
            catch (Exception)
            {
            }

            // Any exception is swallowed and false returned; SetComputerAutoStart ignores this
            // result.
            return false;
        }
        #endregion
    }
}
