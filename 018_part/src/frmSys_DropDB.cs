/*
 * Lets the user keep or delete the existing server databases before a new Excel server is set up.
 * The constructor loads connection settings from server.ini into m_oSt, decides whether the
 * database host is this machine, and hides the backup controls for OceanBase. On OK with delete
 * chosen, the form validates the input, creates a local backup folder if needed, then DropDB backs
 * up and drops each application database listed in ES_Application, then ESModel, ESSystem and
 * ESUpg. For MySQL and OceanBase it also rewrites server.ini and drops ESMasterDB. Any failure
 * throws, is shown as an error, and leaves the form open.
 */
using System;
using System.Windows.Forms;
using CLDBCommon;

/// 功能: 新建Excel服务器前，清除已经存在的环境


public class frmSys_DropDB : baseForm
{
  #region 变量定义

  /// <summary>
  /// 服务器配置文件对象
  /// </summary>
  private ServerIni m_oServerIni=null;
  /// <summary>
  /// Shared connection settings; assigned == 1 marks them as loaded, and GetState_ returns early
  /// from then on.
  /// </summary>
  private CESTypeConnState m_oSt=new CESTypeConnState();
  private IDBM20 m_oIDBM=null;
  /// <summary>
  /// Row count of ES_Application plus 3, used only to size the progress step.
  /// </summary>
  private int    m_iMaxStep;            // 最大步数
  /// <summary>
  /// Gates the folder browse button and the creation of a missing backup folder.
  /// </summary>
  private bool   m_bIsLocalHost= false;

  private System.ComponentModel.IContainer components = null;
  private System.Windows.Forms.CheckBox chkBackUp;
  private System.Windows.Forms.Label label1;
  private System.Windows.Forms.RadioButton rdoKeepDB;
  private System.Windows.Forms.RadioButton rdoDropDB;
  private System.Windows.Forms.Button btnOK;
  private System.Windows.Forms.Panel panel1;
  private System.Windows.Forms.PictureBox pictureBox1;
  private System.Windows.Forms.Button btnPath;
  private System.Windows.Forms.TextBox txtPath;
  private System.Windows.Forms.ProgressBar prg;
  private System.Windows.Forms.Label lblMsg;

  #endregion

  #region 构造函数
  public frmSys_DropDB()
  {
    InitializeComponent();
    GetState_();
    // If server.ini could not be read, assigned stays 0 and the controls keep their designer
    // state.
    if (m_oSt.assigned == 1)
    {
      string server = m_oSt.dbServer;
      string server1;
      // Drops a named instance, e.g. "HOST\SQLEXPRESS" gives "HOST"; j > 0 means a leading
      // backslash keeps the whole string.
      int j = server.IndexOf("\\");
      if (j > 0)
      {
        server1 = server.Substring(0, j);
      }
      else
      {
        server1 = server;
      }
      m_bIsLocalHost = IsLocalHost_(server1);
      if (!m_bIsLocalHost)
      {
        // For a remote host, the @ in the caption is replaced with the host name and browsing is
        // disabled, so the path must be typed.
        chkBackUp.Text = ResourceControl.GetErrMsg(ResourceControl.LoadResString(39720, "删除前，先备份到数据库服务器 @ 上的以下目录中（要求此目录必须存在）:"), new string[]{ server1 });
        btnPath.Enabled = false;
      }

      if (m_oSt.dbmsType == DBMSTypes.OceanBase)
      {
        this.chkBackUp.Visible = false;
        this.txtPath.Visible = false;
        this.btnPath.Visible = false;
      }
    }
  }

  #endregion

  #region 消息处理

  private void rdoKeepDB_CheckedChanged(object sender, EventArgs e)
  {
    // Keep hides the backup controls and unchecks the box; otherwise they are shown except for
    // OceanBase. Changing Checked triggers chkBackUp_CheckedChanged.
    chkBackUp.Visible = rdoKeepDB.Checked ? false : (m_oSt.dbmsType == DBMSTypes.OceanBase ? false : true);
    txtPath.Visible = rdoKeepDB.Checked ? false : (m_oSt.dbmsType == DBMSTypes.OceanBase ? false : true);
    btnPath.Visible = rdoKeepDB.Checked ? false : (m_oSt.dbmsType == DBMSTypes.OceanBase ? false : true);

    chkBackUp.Checked = rdoKeepDB.Checked ? false : true;
  }

  private void rdoDropDB_CheckedChanged(object sender, EventArgs e)
  {
    // Mirror of the keep handler; both run when the selection switches.
    chkBackUp.Visible = rdoDropDB.Checked ? (m_oSt.dbmsType == DBMSTypes.OceanBase ? false : true) : false;
    txtPath.Visible = rdoDropDB.Checked ? (m_oSt.dbmsType == DBMSTypes.OceanBase ? false : true) : false;
    btnPath.Visible = rdoDropDB.Checked ? (m_oSt.dbmsType == DBMSTypes.OceanBase ? false : true) : false;

    chkBackUp.Checked = rdoDropDB.Checked ? true : false;
  }

  private void chkBackUp_CheckedChanged(object sender, EventArgs e)
  {
    // Each toggle discards a typed path; checking puts the startup folder back as the default.
    txtPath.Text = "";
    txtPath.Enabled = chkBackUp.Checked;
    btnPath.Enabled = m_bIsLocalHost && chkBackUp.Checked;
    if (chkBackUp.Checked)
    {
      txtPath.Text = Application.StartupPath;
    }
    else
    {
      txtPath.Text = "";
    }
  }

  private void btnPath_Click(object sender, EventArgs e)
  {
    ESFolderBrowserDialog dlg = new ESFolderBrowserDialog();
    if (!string.IsNullOrEmpty(txtPath.Text.Trim()))
    {
      dlg.DirectoryPath = txtPath.Text.Trim();
    }
    if (dlg.ShowDialog(null) == DialogResult.OK)
    {
      txtPath.Text = dlg.DirectoryPath;
    }
  }

  /// <summary>
  /// 数据检验，只针对删除数据库操作
  /// </summary>
  /// <returns></returns>
  private bool Valid()
  {
    // Only a delete with backup requested and an empty path on a non-OceanBase server is rejected.
    if (rdoDropDB.Checked && chkBackUp.Checked && string.IsNullOrEmpty(txtPath.Text.Trim()) && (m_oSt.dbmsType != DBMSTypes.OceanBase))
    {
      ErrorControl.EchoError(this, 39709, ResourceControl.LoadResString(39709, "请选择数据库备份目录"), this.Text);
      txtPath.Focus();// 设置焦点
      return false;	
    }
    return true;
  }

  private void btnOK_Click(object sender, EventArgs e)
  {
    if (rdoDropDB.Checked)
    {
      if (!Valid())
      {
        return;
      }
      // 删除时，如果该目录不存在则创建
      if (m_bIsLocalHost && !string.IsNullOrEmpty(txtPath.Text.Trim()))
      {
        if (!System.IO.Directory.Exists(txtPath.Text.Trim()))
        {
          ErrorControl.EchoError(this, 39723, ResourceControl.LoadResString(39723, "此目录不存在将新建"), this.Text);
          try
          {
            System.IO.Directory.CreateDirectory(txtPath.Text.Trim());
          }
          catch (Exception ex)
          {
            ErrorControl.EchoError(this, -1, ex.Message, this.Text);
            txtPath.Focus();
            return;
          }
        }
      }
      // On failure the form stays open so the user can retry.
      if (!DropDB())
      {
        return;
      }
    }
    Close();
  }

  /// <summary>
  /// 删除数据库。判断是否要备份等。
  /// </summary>
  /// <returns></returns>
  private bool DropDB()
  {
    try
    {
      if (!InitDBM())
      {
        return false;
      }

      CESTypeConnState oSt = m_oSt;
      // The list of application databases is read from ESSystem.
      oSt.db = "ESSystem";
      IDBAccessor oDba = DBHelper.CreateDba(oSt);
      string sSQL = "select Db from ES_Application";

      cESParams oParams = new cESParams();
      IESRecordset oRdt = oDba.ExecQuery(sSQL, oParams);
      // Example: 4 applications give 7 steps, one per DropDb_0 call; InitProgress sets the step to
      // 100 / 7 = 14.
      m_iMaxStep = oRdt.rowCount + 3;
      InitProgress();
      while (!oRdt.eof)
      {
        // Backup is never attempted for OceanBase.
        DropDb_0(oRdt.get_fieldsText("Db"), oDba.DBMSType != DBMSTypes.OceanBase);// 判断数据库类型
        oRdt.MoveNext();
      }
      using (oRdt)
      {
        oRdt.Close();
      }

      // Application databases go first, then ESModel, then ESSystem (its recordset is closed
      // above); ESUpg is never backed up.
      DropDb_0("ESModel", oDba.DBMSType != DBMSTypes.OceanBase);
      DropDb_0("ESSystem", oDba.DBMSType != DBMSTypes.OceanBase);
      DropDb_0("ESUpg",false);
    
      DropMainDB();
    }
    catch (Exception ex)
    {
      ErrorControl.EchoError(this, -1, ex.Message, this.Text);
      return false;
    }
    finally
    {
      // Runs on success and on failure, so the controls are always re-enabled.
      ClearMessage();
      HideProgress();
    }
    return true;
  }

  private void DropDb_0(string dbName, bool backupDB = true)
  {
    RefreshProgress();
    string path = txtPath.Text.Trim();
    // An unchecked box empties the path, so no backup is made then.
    backupDB = backupDB && !string.IsNullOrEmpty(path);


    // 在删除前，尝试对数据库进行备份
    if (backupDB)
    {
      ShowMessage(ResourceControl.GetErrMsg(ResourceControl.LoadResString(39717, "备份数据库 @ ......"), new string[]{ dbName}));
      // The backup file is dbName plus ".bak" for MSSQL or ".dmp" otherwise, e.g. "ESModel.bak".
      string manageTool=DBHelper.GetDBManageTool(m_oSt);

      // Oracle为exp/imp, MSSQl为sqlserver.exe，Mysql不动作
      // 失败的话，不能删除数据库
      if (!m_oIDBM.BackupDB(dbName,  path, dbName + (m_oSt.dbmsType == DBMSTypes.MSSQL ? ".bak" : ".dmp"), m_oSt,manageTool))
      {
        // A failed backup throws before the drop, so this database and all later ones are left in
        // place.
        throw new Exception(m_oIDBM.ErrInfo.ErrDescription);
      }
    }

    ShowMessage(ResourceControl.GetErrMsg(ResourceControl.LoadResString(39718, "删除数据库 @ ......"), new string[]{ dbName}));
    if (!m_oIDBM.DropDB(dbName))
    {
      throw new Exception(m_oIDBM.ErrInfo.ErrDescription);
    }
  }

  private void DropMainDB()
  {
    // Only MySQL and OceanBase have a separate ESMasterDB to drop.
    if ((m_oSt.dbmsType == DBMSTypes.MySQL) || (m_oSt.dbmsType == DBMSTypes.OceanBase))
    {
      // 有ESMasterdb另外删除
      // 如果删除了 esmasterdb ，则把数据配置置为默认值,sys数据库为mysql默认值
      m_oServerIni.mainDatabase = m_oServerIni.entryDb;
      // server.ini is rewritten before the drop, so it already points mainDatabase at entryDb.
      m_oServerIni.Write(Application.StartupPath + "\\server.ini");
      // 删除main库时，要设法关闭该数据库的连接池，以致无法删除
      (new cDBAccessorCreator()).ClearSqlServerConns();
      // A new IDBM is created after the connection pool is cleared.
      m_oIDBM = IDBMFactory.CreateIDBM(m_oSt.dbmsType, m_oSt);
      if (!m_oIDBM.DropMainDB("ESMasterDB"))
      {
        throw new Exception(m_oIDBM.ErrInfo.ErrDescription);
      }
    }
  }
  /// <summary>
  /// 初始化IDBM
  /// </summary>
  /// <returns></returns>
  private bool InitDBM()
  {
    // GetState_ returns at once if the constructor already loaded the settings.
    GetState_();
    if (m_oSt.assigned == 1)
    {
      m_oIDBM = IDBMFactory.CreateIDBM(m_oSt.dbmsType, m_oSt);
      return true;
    }
    return false;
  }

  private void GetState_()
  {
    if (m_oSt.assigned == 1)
    {
      return;
    }
    if (!ReadIni_())
    {
      ErrorControl.EchoError(this, 39719, ResourceControl.LoadResString(39719, "服务器配置文件不存在。"), this.Text);
      return;
    }

    // MSSQL connects to master and DM to SYSDBA; other types keep the db from server.ini.
    if (m_oSt.dbmsType == DBMSTypes.MSSQL)
    {
      m_oSt.db = "master";
    }
    else if (m_oSt.dbmsType == DBMSTypes.DM)
    {
        m_oSt.db = "SYSDBA";
    }
    m_oSt.isLocal = 1;
    m_oSt.assigned = 1;
  }

  private bool ReadIni_()
  {
    try
    {
      m_oServerIni = new ServerIni();
      m_oServerIni.Read(Application.StartupPath + "\\server.ini");
      m_oSt.server = m_oServerIni.server;
      m_oSt.port = m_oServerIni.port;
      // 从.ini文件读取
      m_oSt.dtcHost = m_oServerIni.dtcHost;
      m_oSt.dbmsType = m_oServerIni.dbmsType;
      m_oSt.dbServer = m_oServerIni.dbServer;
      m_oSt.dbPort = m_oServerIni.dbPort;
      m_oSt.db = m_oServerIni.db;
      m_oSt.uid = m_oServerIni.dbUid;
      // The password is decrypted here, and pwdPlain = 1 marks it as plain text.
      m_oSt.pwd = DBHelper.DecryptDbPwd_(m_oServerIni.dbPwd, false);
      m_oSt.pwdPlain = 1;
    }
    catch (Exception)
    {
      // Any read error is reported by the caller as a missing configuration file.
      return false;
    }
    return true;
  }
  #endregion

  #region 自定义函数方法

  /// <summary>
  /// 通过比较IP地址，判断访问的数据库服务器是否是本机(IP可能是127.0.0.1、本机IP)
  /// </summary>
  /// <param name="server"></param>
  /// <returns></returns>
  private bool IsLocalHost_(string server)
  {
    return ComputerHelper.IsLocalHost(server);
  }

  #region 进度条
  private void InitProgress()
  {
    // Integer division: with 7 steps the step is 14, so the bar reaches 98. m_iMaxStep is at least
    // 3, so the step is never zero.
    prg.Step = 100 / m_iMaxStep;
    ShowProgress();
  }

  private void RefreshProgress()
  {
    // Clamps to Maximum so rounding or extra calls never overflow the bar.
    if (prg.Value + prg.Step >= prg.Maximum)
    {
      prg.Value = prg.Maximum;
    }
    else
    {
      prg.Value += prg.Step;
    }
  }
  #endregion

  #region 控件显示初始化
  private void ClearMessage()
  {
    lblMsg.Text = "";
  }

  private void ShowMessage(string txt)
  {
    lblMsg.Text = txt;
    // Lets the label repaint while the synchronous backup and drop work runs on the UI thread.
    Application.DoEvents();
  }

  private void ShowProgress()
  {
    prg.Visible = true;
    prg.Focus();
    ControlUnable();
    Application.DoEvents();
  }

  private void HideProgress()
  {
    prg.Visible = false;
    prg.Value = 0;
    ControlEnable();
    Application.DoEvents();
  }

  private void ControlEnable()
  {
    rdoDropDB.Enabled = true;
    rdoKeepDB.Enabled = true;
    chkBackUp.Enabled = true;
    btnOK.Enabled = true;
    // Path controls come back only if backup is checked, and browsing only for a local host,
    // matching chkBackUp_CheckedChanged.
    if (chkBackUp.Checked)
    {
      txtPath.Enabled = true;

      if (m_bIsLocalHost)
      {
        btnPath.Enabled = true;
      }
    }
  }

  private void ControlUnable()
  {
    rdoDropDB.Enabled = false;
    rdoKeepDB.Enabled = false;
    chkBackUp.Enabled = false;
    btnOK.Enabled = false;
    txtPath.Enabled = false;
    btnPath.Enabled = false;
  }
  #endregion
  #endregion

  protected override void Dispose(bool disposing)
  {
    if (disposing && (components != null))
    {
      components.Dispose();
    }
    base.Dispose(disposing);
  }

  private void InitializeComponent()
  {
    System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmSys_DropDB));
    this.chkBackUp = new System.Windows.Forms.CheckBox();
    this.label1 = new System.Windows.Forms.Label();
    this.rdoKeepDB = new System.Windows.Forms.RadioButton();
    this.rdoDropDB = new System.Windows.Forms.RadioButton();
    this.btnOK = new System.Windows.Forms.Button();
    this.panel1 = new System.Windows.Forms.Panel();
    this.pictureBox1 = new System.Windows.Forms.PictureBox();
    this.btnPath = new System.Windows.Forms.Button();
    this.txtPath = new System.Windows.Forms.TextBox();
    this.prg = new System.Windows.Forms.ProgressBar();
    this.lblMsg = new System.Windows.Forms.Label();
    this.panel1.SuspendLayout();
    ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
    this.SuspendLayout();
    // 
    // chkBackUp
    // 
    this.chkBackUp.AutoSize = true;
    this.chkBackUp.Location = new System.Drawing.Point(53, 151);
    this.chkBackUp.Name = "chkBackUp";
    this.chkBackUp.Size = new System.Drawing.Size(174, 16);
    this.chkBackUp.TabIndex = 0;
    this.chkBackUp.Tag = "39705";
    this.chkBackUp.Text = "删除前，先备份到以下目录:";
    this.chkBackUp.UseVisualStyleBackColor = true;
    this.chkBackUp.Visible = false;
    this.chkBackUp.CheckedChanged += new System.EventHandler(this.chkBackUp_CheckedChanged);
    // 
    // label1
    // 
    this.label1.AutoSize = true;
    this.label1.Location = new System.Drawing.Point(12, 20);
    this.label1.Name = "label1";
    this.label1.Size = new System.Drawing.Size(323, 12);
    this.label1.TabIndex = 1;
    this.label1.Tag = "39702";
    this.label1.Text = "这台计算机上安装有Excel服务器的数据库，请选择是否保留";
    // 
    // rdoKeepDB
    // 
    this.rdoKeepDB.AutoSize = true;
    this.rdoKeepDB.Checked = true;
    this.rdoKeepDB.Location = new System.Drawing.Point(36, 85);
    this.rdoKeepDB.Name = "rdoKeepDB";
    this.rdoKeepDB.Size = new System.Drawing.Size(83, 16);
    this.rdoKeepDB.TabIndex = 2;
    this.rdoKeepDB.TabStop = true;
    this.rdoKeepDB.Tag = "39703";
    this.rdoKeepDB.Text = "保留数据库";
    this.rdoKeepDB.UseVisualStyleBackColor = true;
    this.rdoKeepDB.CheckedChanged += new System.EventHandler(this.rdoKeepDB_CheckedChanged);
    // 
    // rdoDropDB
    // 
    this.rdoDropDB.AutoSize = true;
    this.rdoDropDB.Location = new System.Drawing.Point(36, 117);
    this.rdoDropDB.Name = "rdoDropDB";
    this.rdoDropDB.Size = new System.Drawing.Size(83, 16);
    this.rdoDropDB.TabIndex = 3;
    this.rdoDropDB.TabStop = true;
    this.rdoDropDB.Tag = "39704";
    this.rdoDropDB.Text = "删除数据库";
    this.rdoDropDB.UseVisualStyleBackColor = true;
    this.rdoDropDB.CheckedChanged += new System.EventHandler(this.rdoDropDB_CheckedChanged);
    // 
    // btnOK
    // 
    this.btnOK.Location = new System.Drawing.Point(216, 215);
    this.btnOK.Name = "btnOK";
    this.btnOK.Size = new System.Drawing.Size(75, 23);
    this.btnOK.TabIndex = 4;
    this.btnOK.Tag = "39722";
    this.btnOK.Text = "确定";
    this.btnOK.UseVisualStyleBackColor = true;
    this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
    // 
    // panel1
    // 
    this.panel1.BackColor = System.Drawing.SystemColors.Window;
    this.panel1.Controls.Add(this.pictureBox1);
    this.panel1.Controls.Add(this.label1);
    this.panel1.Location = new System.Drawing.Point(0, 1);
    this.panel1.Name = "panel1";
    this.panel1.Size = new System.Drawing.Size(507, 52);
    this.panel1.TabIndex = 5;
    // 
    // pictureBox1
    // 
    this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
    this.pictureBox1.Location = new System.Drawing.Point(464, 11);
    this.pictureBox1.Name = "pictureBox1";
    this.pictureBox1.Size = new System.Drawing.Size(32, 32);
    this.pictureBox1.TabIndex = 2;
    this.pictureBox1.TabStop = false;
    // 
    // btnPath
    // 
    this.btnPath.Location = new System.Drawing.Point(443, 173);
    this.btnPath.Name = "btnPath";
    this.btnPath.Size = new System.Drawing.Size(38, 23);
    this.btnPath.TabIndex = 7;
    this.btnPath.Text = "...";
    this.btnPath.UseVisualStyleBackColor = true;
    this.btnPath.Visible = false;
    this.btnPath.Click += new System.EventHandler(this.btnPath_Click);
    // 
    // txtPath
    // 
    this.txtPath.BackColor = System.Drawing.Color.White;
    this.txtPath.Location = new System.Drawing.Point(53, 173);
    this.txtPath.Name = "txtPath";
    this.txtPath.Size = new System.Drawing.Size(384, 21);
    this.txtPath.TabIndex = 6;
    this.txtPath.Visible = false;
    // 
    // prg
    // 
    this.prg.Location = new System.Drawing.Point(36, 252);
    this.prg.Name = "prg";
    this.prg.Size = new System.Drawing.Size(445, 20);
    this.prg.TabIndex = 8;
    this.prg.Visible = false;
    // 
    // lblMsg
    // 
    this.lblMsg.Location = new System.Drawing.Point(36, 279);
    this.lblMsg.Name = "lblMsg";
    this.lblMsg.Size = new System.Drawing.Size(445, 18);
    this.lblMsg.TabIndex = 9;
    // 
    // frmSys_DropDB
    // 
    this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
    this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
    this.ClientSize = new System.Drawing.Size(508, 306);
    this.Controls.Add(this.lblMsg);
    this.Controls.Add(this.prg);
    this.Controls.Add(this.btnPath);
    this.Controls.Add(this.txtPath);
    this.Controls.Add(this.panel1);
    this.Controls.Add(this.btnOK);
    this.Controls.Add(this.rdoDropDB);
    this.Controls.Add(this.rdoKeepDB);
    this.Controls.Add(this.chkBackUp);
    this.MaximizeBox = false;
    this.MinimizeBox = false;
    this.Name = "frmSys_DropDB";
    this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
    this.Tag = "39704";
    this.Text = "删除数据库";
    this.panel1.ResumeLayout(false);
    this.panel1.PerformLayout();
    ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
    this.ResumeLayout(false);
    this.PerformLayout();
  }
}
