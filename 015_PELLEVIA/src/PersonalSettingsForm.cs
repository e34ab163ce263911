/*
 * Modal dialog for personal options. On load it copies auto-start, department display, local
 * message saving, the send key and the server port from SettingsStore into its controls.
 * ApplySettings validates the port and writes each option back, as "1"/"0" strings or as text.
 * ShowSettings opens the dialog and, once it closes, reports through its ref argument whether the
 * department-display option differs from its value at load. Turning auto-start on or off adds or
 * deletes shortcuts to the running executable in the user's Startup folder, and two side buttons
 * swap between two overlapping panels.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.ComponentModel;
using System.Drawing;

public class PersonalSettingsForm : BaseForm {
    const string thiscaption = "PELLEVIA";

    public PersonalSettingsForm() {
        InitializeComponent();
    }

    /// <summary>
    /// Runs after InitializeComponent has set the default control values, so the stored settings
    /// replace those defaults.
    /// </summary>
    void frmPub_Setting_Load(object sender, EventArgs e) {
        res_Load();
    }

    //初始化，用来决定对应的选项是否选上。
    void res_Load() {
        chkAutoStart.Checked = SettingsStore.GetAutoStart();
        chkShowDept.Checked = SettingsStore.GetShowDept();

        rdoMsg2Local.Checked = SettingsStore.GetMsg2Local();
        // Each radio pair is set both ways so the stored value wins over whichever button was
        // checked by default.
        rdoMsgNot2Local.Checked = !rdoMsg2Local.Checked;

        rdoEnter.Checked = SettingsStore.GetEnter();
        rdoCtrlEnter.Checked = !rdoEnter.Checked;

        txtPort.Text = SettingsStore.GetTcpIpPort();

        // Snapshot of the department-display option at load; ApplySettings compares against it to
        // detect a change.
        isAutoStart = chkShowDept.Checked;
    }

    /// <summary>
    /// Passed in by ShowSettings; decides whether a port change shows the re-login notice.
    /// </summary>
    bool _bolInited = false;
    /// <summary>
    /// Handed back by ShowSettings and recomputed on every successful apply.
    /// </summary>
    bool _isDeptSet = false;
    bool isAutoStart = false;

    /// <summary>
    /// Blocks until the dialog closes, then copies _isDeptSet into bolchanged; since Apply saves
    /// without closing, bolchanged can be true even when the result is Cancel.
    /// </summary>
    public DialogResult ShowSettings(ref bool bolchanged, bool Inited) {
        _bolInited = Inited;
        this.ShowDialog();
        bolchanged = _isDeptSet;
        return this.DialogResult;
    }

    void btnBaseSetting_Click(object sender, EventArgs e) {
        ShowPanel(true);
    }

    void btnHotKey_Click(object sender, EventArgs e) {
        ShowPanel(false);
    }

    //显示对应的settinng面板
    void ShowPanel(bool isbase) {
        pnlBase.Visible = isbase;
        pnlHotKey.Visible = !isbase;
    }

    /// <summary>
    /// Only a successful apply sets OK, which closes the modal dialog; a validation failure keeps
    /// it open.
    /// </summary>
    void btnOk_Click(object sender, EventArgs e) {
        if (ApplySettings()) {
            this.DialogResult = DialogResult.OK;
        }
    }

    /// <summary>
    /// Saves without closing; the result is ignored because ValidateInput already shows any error.
    /// </summary>
    void btnAccept_Click(object sender, EventArgs e) {
        ApplySettings();
    }

    //应用
    bool ApplySettings() {
        if (!ValidateInput()) {
            return false;
        }

        // Compared with the load-time snapshot, not the last apply, so repeated applies keep
        // reporting a change made since the dialog opened.
        _isDeptSet = (isAutoStart != chkShowDept.Checked);
        bool currautostart = SettingsStore.GetAutoStart();
        // Startup shortcuts are touched only when the checkbox differs from the stored setting, so
        // applying unchanged settings leaves the Startup folder alone.
        if (currautostart != chkAutoStart.Checked) {
            setAutoStart(chkAutoStart.Checked);
        }

        SettingsStore.SetAutoStart(chkAutoStart.Checked ? "1" : "0");//是否自动启动
        SettingsStore.SetShowDept(chkShowDept.Checked ? "1" : "0");//是否显示会话的部门

        SettingsStore.SetMsg2Local(rdoMsg2Local.Checked ? "1" : "0");//是否在本地记录消息
        SettingsStore.SetEnter(rdoEnter.Checked ? "1" : "0");//快捷键是enter

        // The old port is read before being overwritten so the change can be detected below.
        string currport = SettingsStore.GetTcpIpPort();
        SettingsStore.SetTcpIpPort(txtPort.Text);

        // For example, stored 5222 and typed 5223 show the notice only when Inited was true; the
        // new port is saved either way.
        if (_bolInited && currport != txtPort.Text) {
            MessageHelper.ShowMessage(UiTranslator.Translate("361", "远程服务器的端口号已被改变，重新登录后才可生效！"), false, "");
        }

        // Both AppState flags take the current radio choices on every successful apply.
        AppState.IsLoggedIn = rdoEnter.Checked;
        AppState.IsShuttingDown = rdoMsg2Local.Checked;
        return true;
    }

    /// <summary>
    /// Only emptiness and Pubfunc.IsInt are checked; each failure shows a translated error and
    /// makes ApplySettings stop before anything is saved.
    /// </summary>
    bool ValidateInput() {
        if (string.IsNullOrEmpty(txtPort.Text)) {
            MessageHelper.ReportError(this, -1, UiTranslator.Translate("389", "请输入端口号"), "");
            return false;
        }
        if (!Pubfunc.IsInt(txtPort.Text)) {
            MessageHelper.ReportError(this, -1, UiTranslator.Translate("390", "端口号的输入应为整数"), "");
            return false;
        }
        return true;
    }

    void btnCancel_Click(object sender, EventArgs e) {
        this.DialogResult = DialogResult.Cancel;
    }

    //程序的开机启动项的快捷方式的存在的目录
    string strShortCutFolder { get { return Environment.GetFolderPath(Environment.SpecialFolder.Startup); } }

    //获取当前程序的快捷方式的地址
    string strCurreExec { get { return System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName; } }

    //设置开机自动启动
    private void setAutoStart(bool bolChecked) {
        // When turning on: with two or more matches the first found is kept and the rest deleted,
        // with none a PELLEVIA.lnk is created, and exactly one is left as is; for example, three
        // matches delete indexes 1 and 2.
        if (bolChecked) { //选上
            var list = GetLinkShortCut(strShortCutFolder, strCurreExec);//获取指向该程序的快捷方式
            if (list.Count >= 2) {//大于1的话，当前目录里面会有多余的快捷方式，即排除的快捷方式多余1个
                for (int i = 1; i < list.Count; i++) { //删除所有多余的快捷方式
                    DeleteSelf(list[i]);
                }
            } else if (list.Count < 1) {//小于1的话，当前目录没有快捷方式，此时要创建快捷方式
                CreateShortCut(strShortCutFolder, "PELLEVIA", strCurreExec, "PELLEVIA");
            }
        } else { //没有选，不进行开机启动
            // When turning off, every shortcut whose target is this executable is deleted,
            // whatever its file name.
            var list = GetLinkShortCut(strShortCutFolder, strCurreExec);
            if (list.Count > 0) { //删除启动项目录下所有指向当前程序的快捷方式
                for (int i = 0; i < list.Count; i++) {
                    DeleteSelf(list[i]);
                }
            }
        }
    }

    //strPath：从哪里开始找
    //strTarget：目标
    //获取strPath路径下面的指向strTarget的快捷方式
    List<string> GetLinkShortCut(string strPath, string strTarget) {
        List<string> list = new List<string>();
        list.Clear();
        string strTemp = null;
        // Only .lnk files directly in strPath are scanned, not subfolders.
        string[] files = System.IO.Directory.GetFiles(strPath, "*.lnk");
        if (files == null || files.Length < 1) {
            return list;
        }
        for (int i = 0; i < files.Length; i++) {
            strTemp = GetShortCutTragetPath(files[i]); //获取当前快捷方式的目标
            // An exact, case-sensitive string comparison with the process path; a shortcut whose
            // path is written differently does not match.
            if (strTemp == strTarget) {
                list.Add(files[i]);
            }
        }
        return list;
    }

    //实现从指定的快捷方式文件获取其目标路径
    string GetShortCutTragetPath(string lnkPath) {
        // A missing file yields an empty string, which does not match the executable path.
        if (System.IO.File.Exists(lnkPath)) {
            // Opening an existing .lnk through the Windows Script Host shell object loads its
            // stored target.
            IWshRuntimeLibrary.WshShell shell = new IWshRuntimeLibrary.WshShellClass();
            IWshRuntimeLibrary.IWshShortcut sh = (IWshRuntimeLibrary.IWshShortcut)shell.CreateShortcut(lnkPath);
            return sh.TargetPath;
        }
        return "";
    }

    //删除文件或文件夹
    void DeleteSelf(string file) {
        System.IO.FileAttributes FileArr = System.IO.File.GetAttributes(file);
        // Only attributes exactly equal to Directory take the recursive directory branch; anything
        // else is deleted as a file.
        if (FileArr == System.IO.FileAttributes.Directory) {
            System.IO.Directory.Delete(file, true);
        } else {
            System.IO.File.Delete(file);
        }
    }

    //strPath：快捷方式文件夹
    //linkFileName:快捷方式的名称
    //sourcetarget：快捷方式的目标
    //SourceFileName：快捷方式的图标文件
    //Des.快捷方式的描述
    //创建快捷方式
    bool CreateShortCut(string strPath, string linkFileName, string sourcetarget, string Des = null, string SourceFileName = null) {
        try {
            if (!System.IO.Directory.Exists(strPath)) {
                System.IO.Directory.CreateDirectory(strPath);
            }
            var strShortCutPath = System.IO.Path.Combine(strPath, string.Format("{0}.lnk", linkFileName));
            IWshRuntimeLibrary.WshShell shell = new IWshRuntimeLibrary.WshShellClass();
            IWshRuntimeLibrary.IWshShortcut sh = (IWshRuntimeLibrary.IWshShortcut)shell.CreateShortcut(strShortCutPath);
            sh.TargetPath = sourcetarget;
            // The working directory is the folder of the target executable.
            sh.WorkingDirectory = System.IO.Path.GetDirectoryName(sourcetarget);
            sh.WindowStyle = 1;
            sh.Description = Des;
            // Without SourceFileName the icon is taken from the target itself.
            sh.IconLocation = string.IsNullOrEmpty(SourceFileName) ? sourcetarget : SourceFileName;
            sh.Save();
            return true;
        } catch (Exception) {
        }
        // Any exception ends here with false; setAutoStart does not check the result.
        return false;
    }

    #region 组件设计器生成的代码
    private System.ComponentModel.IContainer components = null;
    private System.Windows.Forms.Button btnBaseSetting;
    private System.Windows.Forms.Button btnHotKey;
    private System.Windows.Forms.Button btnOk;
    private System.Windows.Forms.Button btnCancel;
    private System.Windows.Forms.Button btnAccept;
    private System.Windows.Forms.GroupBox groupBox1;
    private System.Windows.Forms.GroupBox groupBox2;
    private System.Windows.Forms.Panel pnlBase;
    private System.Windows.Forms.CheckBox chkShowDept;
    private System.Windows.Forms.CheckBox chkAutoStart;
    private System.Windows.Forms.RadioButton rdoMsgNot2Local;
    private System.Windows.Forms.RadioButton rdoMsg2Local;
    private System.Windows.Forms.Panel pnlHotKey;
    private System.Windows.Forms.GroupBox groupBox3;
    private System.Windows.Forms.RadioButton rdoEnter;
    private System.Windows.Forms.RadioButton rdoCtrlEnter;
    private System.Windows.Forms.GroupBox grpTcpIp;
    private System.Windows.Forms.TextBox txtPort;
    private System.Windows.Forms.Label label2;

    protected override void Dispose(bool disposing) {
        if (disposing && (components != null)) {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// By default local saving and Ctrl + Enter are checked and the port reads 5222 until res_Load
    /// replaces them. pnlBase and pnlHotKey share the same location and size, and pnlBase is added
    /// to Controls first, so it sits in front until ShowPanel hides one of them.
    /// </summary>
    void InitializeComponent() {
        this.btnBaseSetting = new System.Windows.Forms.Button();
        this.btnHotKey = new System.Windows.Forms.Button();
        this.btnOk = new System.Windows.Forms.Button();
        this.btnCancel = new System.Windows.Forms.Button();
        this.btnAccept = new System.Windows.Forms.Button();
        this.groupBox1 = new System.Windows.Forms.GroupBox();
        this.chkShowDept = new System.Windows.Forms.CheckBox();
        this.chkAutoStart = new System.Windows.Forms.CheckBox();
        this.groupBox2 = new System.Windows.Forms.GroupBox();
        this.rdoMsg2Local = new System.Windows.Forms.RadioButton();
        this.rdoMsgNot2Local = new System.Windows.Forms.RadioButton();
        this.pnlBase = new System.Windows.Forms.Panel();
        this.grpTcpIp = new System.Windows.Forms.GroupBox();
        this.label2 = new System.Windows.Forms.Label();
        this.txtPort = new System.Windows.Forms.TextBox();
        this.pnlHotKey = new System.Windows.Forms.Panel();
        this.groupBox3 = new System.Windows.Forms.GroupBox();
        this.rdoEnter = new System.Windows.Forms.RadioButton();
        this.rdoCtrlEnter = new System.Windows.Forms.RadioButton();
        this.groupBox1.SuspendLayout();
        this.groupBox2.SuspendLayout();
        this.pnlBase.SuspendLayout();
        this.grpTcpIp.SuspendLayout();
        this.pnlHotKey.SuspendLayout();
        this.groupBox3.SuspendLayout();
        this.SuspendLayout();
        // 
        // btnBaseSetting
        // 
        this.btnBaseSetting.Location = new System.Drawing.Point(12, 35);
        this.btnBaseSetting.Name = "btnBaseSetting";
        this.btnBaseSetting.Size = new System.Drawing.Size(75, 23);
        this.btnBaseSetting.TabIndex = 0;
        this.btnBaseSetting.Tag = "334";
        this.btnBaseSetting.Text = "基本设置";
        this.btnBaseSetting.UseVisualStyleBackColor = true;
        this.btnBaseSetting.Click += new System.EventHandler(this.btnBaseSetting_Click);
        // 
        // btnHotKey
        // 
        this.btnHotKey.Location = new System.Drawing.Point(12, 64);
        this.btnHotKey.Name = "btnHotKey";
        this.btnHotKey.Size = new System.Drawing.Size(75, 23);
        this.btnHotKey.TabIndex = 1;
        this.btnHotKey.Tag = "335";
        this.btnHotKey.Text = "热键设置";
        this.btnHotKey.UseVisualStyleBackColor = true;
        this.btnHotKey.Click += new System.EventHandler(this.btnHotKey_Click);
        // 
        // btnOk
        // 
        this.btnOk.Location = new System.Drawing.Point(326, 396);
        this.btnOk.Name = "btnOk";
        this.btnOk.Size = new System.Drawing.Size(75, 23);
        this.btnOk.TabIndex = 2;
        this.btnOk.Tag = "332";
        this.btnOk.Text = "确定";
        this.btnOk.UseVisualStyleBackColor = true;
        this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
        // 
        // btnCancel
        // 
        this.btnCancel.Location = new System.Drawing.Point(407, 396);
        this.btnCancel.Name = "btnCancel";
        this.btnCancel.Size = new System.Drawing.Size(75, 23);
        this.btnCancel.TabIndex = 3;
        this.btnCancel.Tag = "312";
        this.btnCancel.Text = "取消";
        this.btnCancel.UseVisualStyleBackColor = true;
        this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
        // 
        // btnAccept
        // 
        this.btnAccept.Location = new System.Drawing.Point(488, 396);
        this.btnAccept.Name = "btnAccept";
        this.btnAccept.Size = new System.Drawing.Size(75, 23);
        this.btnAccept.TabIndex = 4;
        this.btnAccept.Tag = "333";
        this.btnAccept.Text = "应用";
        this.btnAccept.UseVisualStyleBackColor = true;
        this.btnAccept.Click += new System.EventHandler(this.btnAccept_Click);
        // 
        // groupBox1
        // 
        this.groupBox1.Controls.Add(this.chkShowDept);
        this.groupBox1.Controls.Add(this.chkAutoStart);
        this.groupBox1.Location = new System.Drawing.Point(20, 23);
        this.groupBox1.Name = "groupBox1";
        this.groupBox1.Size = new System.Drawing.Size(435, 68);
        this.groupBox1.TabIndex = 5;
        this.groupBox1.TabStop = false;
        this.groupBox1.Tag = "355";
        this.groupBox1.Text = "系统选项";
        // 
        // chkShowDept
        // 
        this.chkShowDept.AutoSize = true;
        this.chkShowDept.Location = new System.Drawing.Point(34, 33);
        this.chkShowDept.Name = "chkShowDept";
        this.chkShowDept.Size = new System.Drawing.Size(96, 16);
        this.chkShowDept.TabIndex = 1;
        this.chkShowDept.Tag = "360";
        this.chkShowDept.Text = "显示组织机构";
        this.chkShowDept.UseVisualStyleBackColor = true;
        // 
        // chkAutoStart
        // 
        this.chkAutoStart.AutoSize = true;
        this.chkAutoStart.Location = new System.Drawing.Point(213, 33);
        this.chkAutoStart.Name = "chkAutoStart";
        this.chkAutoStart.Size = new System.Drawing.Size(96, 16);
        this.chkAutoStart.TabIndex = 0;
        this.chkAutoStart.Tag = "336";
        this.chkAutoStart.Text = "开机自动启动";
        this.chkAutoStart.UseVisualStyleBackColor = true;
        // 
        // groupBox2
        // 
        this.groupBox2.Controls.Add(this.rdoMsg2Local);
        this.groupBox2.Controls.Add(this.rdoMsgNot2Local);
        this.groupBox2.Location = new System.Drawing.Point(20, 97);
        this.groupBox2.Name = "groupBox2";
        this.groupBox2.Size = new System.Drawing.Size(435, 100);
        this.groupBox2.TabIndex = 6;
        this.groupBox2.TabStop = false;
        this.groupBox2.Tag = "337";
        this.groupBox2.Text = "保存会话记录";
        // 
        // rdoMsg2Local
        // 
        this.rdoMsg2Local.AutoSize = true;
        this.rdoMsg2Local.Checked = true;
        this.rdoMsg2Local.Location = new System.Drawing.Point(34, 61);
        this.rdoMsg2Local.Name = "rdoMsg2Local";
        this.rdoMsg2Local.Size = new System.Drawing.Size(119, 16);
        this.rdoMsg2Local.TabIndex = 1;
        this.rdoMsg2Local.TabStop = true;
        this.rdoMsg2Local.Tag = "339";
        this.rdoMsg2Local.Text = "本地保存会话记录";
        this.rdoMsg2Local.UseVisualStyleBackColor = true;
        // 
        // rdoMsgNot2Local
        // 
        this.rdoMsgNot2Local.AutoSize = true;
        this.rdoMsgNot2Local.Location = new System.Drawing.Point(34, 29);
        this.rdoMsgNot2Local.Name = "rdoMsgNot2Local";
        this.rdoMsgNot2Local.Size = new System.Drawing.Size(143, 16);
        this.rdoMsgNot2Local.TabIndex = 0;
        this.rdoMsgNot2Local.TabStop = true;
        this.rdoMsgNot2Local.Tag = "338";
        this.rdoMsgNot2Local.Text = "禁止本地保存会话记录";
        this.rdoMsgNot2Local.UseVisualStyleBackColor = true;
        // 
        // pnlBase
        // 
        this.pnlBase.Controls.Add(this.grpTcpIp);
        this.pnlBase.Controls.Add(this.groupBox1);
        this.pnlBase.Controls.Add(this.groupBox2);
        this.pnlBase.Location = new System.Drawing.Point(93, 12);
        this.pnlBase.Name = "pnlBase";
        this.pnlBase.Size = new System.Drawing.Size(470, 378);
        this.pnlBase.TabIndex = 7;
        // 
        // grpTcpIp
        // 
        this.grpTcpIp.Controls.Add(this.label2);
        this.grpTcpIp.Controls.Add(this.txtPort);
        this.grpTcpIp.Location = new System.Drawing.Point(20, 203);
        this.grpTcpIp.Name = "grpTcpIp";
        this.grpTcpIp.Size = new System.Drawing.Size(435, 62);
        this.grpTcpIp.TabIndex = 7;
        this.grpTcpIp.TabStop = false;
        this.grpTcpIp.Tag = "354";
        this.grpTcpIp.Text = "远程服务器 TCP/IP";
        // 
        // label2
        // 
        this.label2.Location = new System.Drawing.Point(-2, 29);
        this.label2.Name = "label2";
        this.label2.Size = new System.Drawing.Size(83, 12);
        this.label2.TabIndex = 2;
        this.label2.Tag = "362";
        this.label2.Text = "端口号：";
        this.label2.TextAlign = System.Drawing.ContentAlignment.TopRight;
        // 
        // txtPort
        // 
        this.txtPort.Location = new System.Drawing.Point(92, 26);
        this.txtPort.Name = "txtPort";
        this.txtPort.Size = new System.Drawing.Size(53, 21);
        this.txtPort.TabIndex = 0;
        this.txtPort.Text = "5222";
        // 
        // pnlHotKey
        // 
        this.pnlHotKey.Controls.Add(this.groupBox3);
        this.pnlHotKey.Location = new System.Drawing.Point(93, 12);
        this.pnlHotKey.Name = "pnlHotKey";
        this.pnlHotKey.Size = new System.Drawing.Size(470, 378);
        this.pnlHotKey.TabIndex = 8;
        // 
        // groupBox3
        // 
        this.groupBox3.Controls.Add(this.rdoEnter);
        this.groupBox3.Controls.Add(this.rdoCtrlEnter);
        this.groupBox3.Location = new System.Drawing.Point(20, 23);
        this.groupBox3.Name = "groupBox3";
        this.groupBox3.Size = new System.Drawing.Size(435, 100);
        this.groupBox3.TabIndex = 0;
        this.groupBox3.TabStop = false;
        this.groupBox3.Tag = "344";
        this.groupBox3.Text = "消息发送";
        // 
        // rdoEnter
        // 
        this.rdoEnter.AutoSize = true;
        this.rdoEnter.Location = new System.Drawing.Point(36, 61);
        this.rdoEnter.Name = "rdoEnter";
        this.rdoEnter.Size = new System.Drawing.Size(53, 16);
        this.rdoEnter.TabIndex = 1;
        this.rdoEnter.TabStop = true;
        this.rdoEnter.Text = "Enter";
        this.rdoEnter.UseVisualStyleBackColor = true;
        // 
        // rdoCtrlEnter
        // 
        this.rdoCtrlEnter.AutoSize = true;
        this.rdoCtrlEnter.Checked = true;
        this.rdoCtrlEnter.Location = new System.Drawing.Point(35, 28);
        this.rdoCtrlEnter.Name = "rdoCtrlEnter";
        this.rdoCtrlEnter.Size = new System.Drawing.Size(95, 16);
        this.rdoCtrlEnter.TabIndex = 0;
        this.rdoCtrlEnter.TabStop = true;
        this.rdoCtrlEnter.Text = "Ctrl + Enter";
        this.rdoCtrlEnter.UseVisualStyleBackColor = true;
        // 
        // frmPub_Setting
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(575, 431);
        this.Controls.Add(this.btnAccept);
        this.Controls.Add(this.btnCancel);
        this.Controls.Add(this.btnOk);
        this.Controls.Add(this.btnHotKey);
        this.Controls.Add(this.btnBaseSetting);
        this.Controls.Add(this.pnlBase);
        this.Controls.Add(this.pnlHotKey);
        this.MinimizeBox = false;
        this.Name = "frmPub_Setting";
        this.Tag = "343";
        this.Text = "个人选项设置";
        this.Load += new System.EventHandler(this.frmPub_Setting_Load);
        this.groupBox1.ResumeLayout(false);
        this.groupBox1.PerformLayout();
        this.groupBox2.ResumeLayout(false);
        this.groupBox2.PerformLayout();
        this.pnlBase.ResumeLayout(false);
        this.grpTcpIp.ResumeLayout(false);
        this.grpTcpIp.PerformLayout();
        this.pnlHotKey.ResumeLayout(false);
        this.groupBox3.ResumeLayout(false);
        this.groupBox3.PerformLayout();
        this.ResumeLayout(false);

    }
    #endregion
}
