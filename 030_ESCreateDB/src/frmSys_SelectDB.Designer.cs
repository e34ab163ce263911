partial class frmSys_SelectDB
{
    private System.ComponentModel.IContainer components = null;

    private System.Windows.Forms.Panel panel1;
    private System.Windows.Forms.PictureBox pictureBox1;
    private System.Windows.Forms.Label label1;
    private System.Windows.Forms.Button btnCancel;
    private System.Windows.Forms.Button btnOK;
    private System.Windows.Forms.ComboBox cboDBProduct;
    private System.Windows.Forms.Label label6;
    private System.Windows.Forms.RadioButton optDbIsLocal;
    private System.Windows.Forms.RadioButton optDbIsNotLocal;
    private System.Windows.Forms.GroupBox groupBox2;
    private System.Windows.Forms.CheckBox chkSample;
    public System.Windows.Forms.Label lblMsg;
    private System.Windows.Forms.ProgressBar prg;
    private System.Windows.Forms.Label lblPath;
    private System.Windows.Forms.Button btnPath;
    private System.Windows.Forms.TextBox txtPath;
    private System.Windows.Forms.Button btnInstall;
    public System.Windows.Forms.Label lblMSSqlServerNotInstall;
    private System.Windows.Forms.ComboBox cboDriver;
    private System.Windows.Forms.Label label8;
    private System.Windows.Forms.GroupBox grpInstall;
    private System.Windows.Forms.GroupBox grpDriver;
    private System.Windows.Forms.Label lblManageTool;
    private System.Windows.Forms.Button btnManageTool;
    private System.Windows.Forms.TextBox txtManageTool;
    private System.Windows.Forms.Label label2;
    private System.Windows.Forms.Label label3;
    private System.Windows.Forms.Label label4;
    private System.Windows.Forms.Label label5;
    private System.Windows.Forms.Button btnTestConn;
    private System.Windows.Forms.TextBox txtPort;
    private System.Windows.Forms.TextBox txtDBServer;
    private System.Windows.Forms.TextBox txtUid;
    private System.Windows.Forms.TextBox txtPwd;
    private System.Windows.Forms.Label lblDatabase;
    private System.Windows.Forms.TextBox txtDatabase;
    private System.Windows.Forms.ComboBox cboDB;
    private System.Windows.Forms.GroupBox grpLogin;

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
        System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmSys_SelectDB));
        this.optDbIsNotLocal = new System.Windows.Forms.RadioButton();
        this.optDbIsLocal = new System.Windows.Forms.RadioButton();
        this.panel1 = new System.Windows.Forms.Panel();
        this.pictureBox1 = new System.Windows.Forms.PictureBox();
        this.label1 = new System.Windows.Forms.Label();
        this.btnCancel = new System.Windows.Forms.Button();
        this.btnOK = new System.Windows.Forms.Button();
        this.cboDBProduct = new System.Windows.Forms.ComboBox();
        this.label6 = new System.Windows.Forms.Label();
        this.groupBox2 = new System.Windows.Forms.GroupBox();
        this.chkSample = new System.Windows.Forms.CheckBox();
        this.prg = new System.Windows.Forms.ProgressBar();
        this.lblPath = new System.Windows.Forms.Label();
        this.btnPath = new System.Windows.Forms.Button();
        this.txtPath = new System.Windows.Forms.TextBox();
        this.lblMsg = new System.Windows.Forms.Label();
        this.btnInstall = new System.Windows.Forms.Button();
        this.lblMSSqlServerNotInstall = new System.Windows.Forms.Label();
        this.cboDriver = new System.Windows.Forms.ComboBox();
        this.label8 = new System.Windows.Forms.Label();
        this.grpInstall = new System.Windows.Forms.GroupBox();
        this.grpDriver = new System.Windows.Forms.GroupBox();
        this.lblManageTool = new System.Windows.Forms.Label();
        this.btnManageTool = new System.Windows.Forms.Button();
        this.txtManageTool = new System.Windows.Forms.TextBox();
        this.label2 = new System.Windows.Forms.Label();
        this.label3 = new System.Windows.Forms.Label();
        this.label4 = new System.Windows.Forms.Label();
        this.label5 = new System.Windows.Forms.Label();
        this.btnTestConn = new System.Windows.Forms.Button();
        this.txtPort = new System.Windows.Forms.TextBox();
        this.txtDBServer = new System.Windows.Forms.TextBox();
        this.txtUid = new System.Windows.Forms.TextBox();
        this.txtPwd = new System.Windows.Forms.TextBox();
        this.lblDatabase = new System.Windows.Forms.Label();
        this.txtDatabase = new System.Windows.Forms.TextBox();
        this.cboDB = new System.Windows.Forms.ComboBox();
        this.grpLogin = new System.Windows.Forms.GroupBox();
        this.panel1.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
        this.groupBox2.SuspendLayout();
        this.grpInstall.SuspendLayout();
        this.grpDriver.SuspendLayout();
        this.grpLogin.SuspendLayout();
        this.SuspendLayout();
        // 
        // optDbIsNotLocal
        // 
        this.optDbIsNotLocal.AutoSize = true;
        this.optDbIsNotLocal.Location = new System.Drawing.Point(30, 121);
        this.optDbIsNotLocal.Name = "optDbIsNotLocal";
        this.optDbIsNotLocal.Size = new System.Drawing.Size(119, 16);
        this.optDbIsNotLocal.TabIndex = 16;
        this.optDbIsNotLocal.Tag = "39436";
        this.optDbIsNotLocal.Text = "数据库在其他机器";
        this.optDbIsNotLocal.UseVisualStyleBackColor = true;
        this.optDbIsNotLocal.CheckedChanged += new System.EventHandler(this.optDbIsNotLocal_CheckedChanged);
        // 
        // optDbIsLocal
        // 
        this.optDbIsLocal.AutoSize = true;
        this.optDbIsLocal.Checked = true;
        this.optDbIsLocal.Location = new System.Drawing.Point(30, 99);
        this.optDbIsLocal.Name = "optDbIsLocal";
        this.optDbIsLocal.Size = new System.Drawing.Size(95, 16);
        this.optDbIsLocal.TabIndex = 17;
        this.optDbIsLocal.TabStop = true;
        this.optDbIsLocal.Tag = "39435";
        this.optDbIsLocal.Text = "数据库在本机";
        this.optDbIsLocal.UseVisualStyleBackColor = true;
        this.optDbIsLocal.CheckedChanged += new System.EventHandler(this.optDbIsLocal_CheckedChanged);
        // 
        // panel1
        // 
        this.panel1.BackColor = System.Drawing.SystemColors.Window;
        this.panel1.Controls.Add(this.pictureBox1);
        this.panel1.Controls.Add(this.label1);
        this.panel1.Location = new System.Drawing.Point(0, 1);
        this.panel1.Name = "panel1";
        this.panel1.Size = new System.Drawing.Size(520, 52);
        this.panel1.TabIndex = 13;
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
        // label1
        // 
        this.label1.AutoSize = true;
        this.label1.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
        this.label1.Location = new System.Drawing.Point(12, 20);
        this.label1.Name = "label1";
        this.label1.Size = new System.Drawing.Size(70, 12);
        this.label1.TabIndex = 1;
        this.label1.Tag = "39433";
        this.label1.Text = "选择数据库";
        // 
        // btnCancel
        // 
        this.btnCancel.Location = new System.Drawing.Point(432, 92);
        this.btnCancel.Name = "btnCancel";
        this.btnCancel.Size = new System.Drawing.Size(75, 23);
        this.btnCancel.TabIndex = 11;
        this.btnCancel.Tag = "39407";
        this.btnCancel.Text = "取消";
        this.btnCancel.UseVisualStyleBackColor = true;
        this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
        // 
        // btnOK
        // 
        this.btnOK.Enabled = false;
        this.btnOK.Location = new System.Drawing.Point(432, 62);
        this.btnOK.Name = "btnOK";
        this.btnOK.Size = new System.Drawing.Size(75, 23);
        this.btnOK.TabIndex = 12;
        this.btnOK.Tag = "39406";
        this.btnOK.Text = "确定";
        this.btnOK.UseVisualStyleBackColor = true;
        this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
        // 
        // cboDBProduct
        // 
        this.cboDBProduct.DropDownHeight = 120;
        this.cboDBProduct.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
        this.cboDBProduct.IntegralHeight = false;
        this.cboDBProduct.Location = new System.Drawing.Point(133, 64);
        this.cboDBProduct.Name = "cboDBProduct";
        this.cboDBProduct.Size = new System.Drawing.Size(275, 20);
        this.cboDBProduct.TabIndex = 20;
        this.cboDBProduct.SelectedIndexChanged += new System.EventHandler(this.cboDBProduct_SelectedIndexChanged);
        // 
        // label6
        // 
        this.label6.AutoSize = true;
        this.label6.Location = new System.Drawing.Point(14, 67);
        this.label6.Name = "label6";
        this.label6.Size = new System.Drawing.Size(77, 12);
        this.label6.TabIndex = 16;
        this.label6.Tag = "39434";
        this.label6.Text = "数据库产品：";
        // 
        // groupBox2
        // 
        this.groupBox2.Controls.Add(this.chkSample);
        this.groupBox2.Controls.Add(this.prg);
        this.groupBox2.Controls.Add(this.lblPath);
        this.groupBox2.Controls.Add(this.btnPath);
        this.groupBox2.Controls.Add(this.txtPath);
        this.groupBox2.Location = new System.Drawing.Point(12, 430);
        this.groupBox2.Name = "groupBox2";
        this.groupBox2.Size = new System.Drawing.Size(492, 117);
        this.groupBox2.TabIndex = 17;
        this.groupBox2.TabStop = false;
        this.groupBox2.Tag = "39439";
        this.groupBox2.Text = "安装";
        // 
        // chkSample
        // 
        this.chkSample.AutoSize = true;
        this.chkSample.Checked = true;
        this.chkSample.CheckState = System.Windows.Forms.CheckState.Checked;
        this.chkSample.Location = new System.Drawing.Point(4, 64);
        this.chkSample.Name = "chkSample";
        this.chkSample.Size = new System.Drawing.Size(192, 16);
        this.chkSample.TabIndex = 17;
        this.chkSample.Tag = "39424";
        this.chkSample.Text = "同时安装示例数据库(ESSample)";
        this.chkSample.UseVisualStyleBackColor = true;
        // 
        // prg
        // 
        this.prg.Location = new System.Drawing.Point(4, 86);
        this.prg.Name = "prg";
        this.prg.Size = new System.Drawing.Size(485, 20);
        this.prg.TabIndex = 15;
        // 
        // lblPath
        // 
        this.lblPath.AutoSize = true;
        this.lblPath.Location = new System.Drawing.Point(2, 22);
        this.lblPath.Name = "lblPath";
        this.lblPath.Size = new System.Drawing.Size(119, 12);
        this.lblPath.TabIndex = 12;
        this.lblPath.Tag = "39405";
        this.lblPath.Text = "选择数据库安装目录:";
        // 
        // btnPath
        // 
        this.btnPath.Location = new System.Drawing.Point(451, 35);
        this.btnPath.Name = "btnPath";
        this.btnPath.Size = new System.Drawing.Size(38, 23);
        this.btnPath.TabIndex = 14;
        this.btnPath.Text = "...";
        this.btnPath.UseVisualStyleBackColor = true;
        this.btnPath.Click += new System.EventHandler(this.btnPath_Click);
        // 
        // txtPath
        // 
        this.txtPath.BackColor = System.Drawing.Color.White;
        this.txtPath.Location = new System.Drawing.Point(4, 37);
        this.txtPath.Name = "txtPath";
        this.txtPath.Size = new System.Drawing.Size(441, 21);
        this.txtPath.TabIndex = 13;
        // 
        // lblMsg
        // 
        this.lblMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
        this.lblMsg.ForeColor = System.Drawing.Color.Red;
        this.lblMsg.Location = new System.Drawing.Point(13, 550);
        this.lblMsg.Name = "lblMsg";
        this.lblMsg.Size = new System.Drawing.Size(494, 50);
        this.lblMsg.TabIndex = 16;
        // 
        // btnInstall
        // 
        this.btnInstall.Location = new System.Drawing.Point(272, 14);
        this.btnInstall.Name = "btnInstall";
        this.btnInstall.Size = new System.Drawing.Size(104, 23);
        this.btnInstall.TabIndex = 18;
        this.btnInstall.Tag = "39439";
        this.btnInstall.Text = "安装";
        this.btnInstall.UseVisualStyleBackColor = true;
        this.btnInstall.Click += new System.EventHandler(this.btnInstall_Click);
        // 
        // lblMSSqlServerNotInstall
        // 
        this.lblMSSqlServerNotInstall.ForeColor = System.Drawing.Color.Red;
        this.lblMSSqlServerNotInstall.Location = new System.Drawing.Point(6, 17);
        this.lblMSSqlServerNotInstall.Name = "lblMSSqlServerNotInstall";
        this.lblMSSqlServerNotInstall.Size = new System.Drawing.Size(236, 15);
        this.lblMSSqlServerNotInstall.TabIndex = 19;
        this.lblMSSqlServerNotInstall.Text = "本机未安装微软Sql Server，请点击安装";
        // 
        // cboDriver
        // 
        this.cboDriver.DropDownHeight = 120;
        this.cboDriver.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
        this.cboDriver.FormattingEnabled = true;
        this.cboDriver.IntegralHeight = false;
        this.cboDriver.Location = new System.Drawing.Point(121, 17);
        this.cboDriver.MaxLength = 100;
        this.cboDriver.Name = "cboDriver";
        this.cboDriver.Size = new System.Drawing.Size(275, 20);
        this.cboDriver.TabIndex = 24;
        // 
        // label8
        // 
        this.label8.AutoSize = true;
        this.label8.Location = new System.Drawing.Point(16, 23);
        this.label8.Name = "label8";
        this.label8.Size = new System.Drawing.Size(77, 12);
        this.label8.TabIndex = 23;
        this.label8.Tag = "39437";
        this.label8.Text = "数据库驱动：";
        // 
        // grpInstall
        // 
        this.grpInstall.Controls.Add(this.lblMSSqlServerNotInstall);
        this.grpInstall.Controls.Add(this.btnInstall);
        this.grpInstall.Location = new System.Drawing.Point(12, 143);
        this.grpInstall.Name = "grpInstall";
        this.grpInstall.Size = new System.Drawing.Size(495, 52);
        this.grpInstall.TabIndex = 25;
        this.grpInstall.TabStop = false;
        // 
        // grpDriver
        // 
        this.grpDriver.Controls.Add(this.lblManageTool);
        this.grpDriver.Controls.Add(this.label8);
        this.grpDriver.Controls.Add(this.cboDriver);
        this.grpDriver.Controls.Add(this.btnManageTool);
        this.grpDriver.Controls.Add(this.txtManageTool);
        this.grpDriver.Location = new System.Drawing.Point(12, 143);
        this.grpDriver.Name = "grpDriver";
        this.grpDriver.Size = new System.Drawing.Size(495, 110);
        this.grpDriver.TabIndex = 21;
        this.grpDriver.TabStop = false;
        // 
        // lblManageTool
        // 
        this.lblManageTool.AutoSize = true;
        this.lblManageTool.Location = new System.Drawing.Point(16, 55);
        this.lblManageTool.Name = "lblManageTool";
        this.lblManageTool.Size = new System.Drawing.Size(257, 12);
        this.lblManageTool.TabIndex = 23;
        this.lblManageTool.Tag = "39431";
        this.lblManageTool.Text = "请选择@数据库的管理工具@在本机的安装目录：";
        // 
        // btnManageTool
        // 
        this.btnManageTool.Location = new System.Drawing.Point(451, 68);
        this.btnManageTool.Name = "btnManageTool";
        this.btnManageTool.Size = new System.Drawing.Size(38, 23);
        this.btnManageTool.TabIndex = 14;
        this.btnManageTool.Text = "...";
        this.btnManageTool.UseVisualStyleBackColor = true;
        this.btnManageTool.Click += new System.EventHandler(this.btnManageTool_Click);
        // 
        // txtManageTool
        // 
        this.txtManageTool.BackColor = System.Drawing.Color.White;
        this.txtManageTool.Enabled = false;
        this.txtManageTool.Location = new System.Drawing.Point(18, 70);
        this.txtManageTool.Name = "txtManageTool";
        this.txtManageTool.Size = new System.Drawing.Size(427, 21);
        this.txtManageTool.TabIndex = 13;
        // 
        // label2
        // 
        this.label2.AutoSize = true;
        this.label2.Location = new System.Drawing.Point(32, 28);
        this.label2.Name = "label2";
        this.label2.Size = new System.Drawing.Size(89, 12);
        this.label2.TabIndex = 0;
        this.label2.Tag = "39402";
        this.label2.Text = "数据库服务器：";
        // 
        // label3
        // 
        this.label3.AutoSize = true;
        this.label3.Location = new System.Drawing.Point(32, 54);
        this.label3.Name = "label3";
        this.label3.Size = new System.Drawing.Size(47, 12);
        this.label3.TabIndex = 0;
        this.label3.Tag = "39423";
        this.label3.Text = "端口号:";
        // 
        // label4
        // 
        this.label4.AutoSize = true;
        this.label4.Location = new System.Drawing.Point(32, 81);
        this.label4.Name = "label4";
        this.label4.Size = new System.Drawing.Size(59, 12);
        this.label4.TabIndex = 0;
        this.label4.Tag = "39403";
        this.label4.Text = "登录帐户:";
        // 
        // label5
        // 
        this.label5.AutoSize = true;
        this.label5.Location = new System.Drawing.Point(32, 108);
        this.label5.Name = "label5";
        this.label5.Size = new System.Drawing.Size(35, 12);
        this.label5.TabIndex = 0;
        this.label5.Tag = "39404";
        this.label5.Text = "口令:";
        // 
        // btnTestConn
        // 
        this.btnTestConn.Location = new System.Drawing.Point(360, 23);
        this.btnTestConn.Name = "btnTestConn";
        this.btnTestConn.Size = new System.Drawing.Size(104, 23);
        this.btnTestConn.TabIndex = 12;
        this.btnTestConn.Tag = "39256";
        this.btnTestConn.Text = "测试连接";
        this.btnTestConn.UseVisualStyleBackColor = true;
        this.btnTestConn.Click += new System.EventHandler(this.btnTestConn_Click);
        // 
        // txtPort
        // 
        this.txtPort.Location = new System.Drawing.Point(145, 51);
        this.txtPort.Name = "txtPort";
        this.txtPort.Size = new System.Drawing.Size(200, 21);
        this.txtPort.TabIndex = 2;
        this.txtPort.Text = "0";
        this.txtPort.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtPort_KeyPress);
        // 
        // txtDBServer
        // 
        this.txtDBServer.Location = new System.Drawing.Point(145, 22);
        this.txtDBServer.Name = "txtDBServer";
        this.txtDBServer.Size = new System.Drawing.Size(200, 21);
        this.txtDBServer.TabIndex = 2;
        this.txtDBServer.Leave += new System.EventHandler(this.txtDBServer_Leave);
        // 
        // txtUid
        // 
        this.txtUid.Location = new System.Drawing.Point(145, 78);
        this.txtUid.Name = "txtUid";
        this.txtUid.Size = new System.Drawing.Size(200, 21);
        this.txtUid.TabIndex = 2;
        // 
        // txtPwd
        // 
        this.txtPwd.Location = new System.Drawing.Point(145, 105);
        this.txtPwd.Name = "txtPwd";
        this.txtPwd.PasswordChar = '*';
        this.txtPwd.Size = new System.Drawing.Size(200, 21);
        this.txtPwd.TabIndex = 2;
        // 
        // lblDatabase
        // 
        this.lblDatabase.AutoSize = true;
        this.lblDatabase.Location = new System.Drawing.Point(32, 135);
        this.lblDatabase.Name = "lblDatabase";
        this.lblDatabase.Size = new System.Drawing.Size(71, 12);
        this.lblDatabase.TabIndex = 18;
        this.lblDatabase.Tag = "39440";
        this.lblDatabase.Text = "入口数据库:";
        this.lblDatabase.Visible = false;
        // 
        // txtDatabase
        // 
        this.txtDatabase.Location = new System.Drawing.Point(145, 132);
        this.txtDatabase.Name = "txtDatabase";
        this.txtDatabase.Size = new System.Drawing.Size(200, 21);
        this.txtDatabase.TabIndex = 19;
        this.txtDatabase.Text = "security";
        this.txtDatabase.Visible = false;
        // 
        // cboDB
        // 
        this.cboDB.FormattingEnabled = true;
        this.cboDB.Location = new System.Drawing.Point(145, 25);
        this.cboDB.MaxLength = 100;
        this.cboDB.Name = "cboDB";
        this.cboDB.Size = new System.Drawing.Size(200, 20);
        this.cboDB.TabIndex = 20;
        // 
        // grpLogin
        // 
        this.grpLogin.Controls.Add(this.cboDB);
        this.grpLogin.Controls.Add(this.txtDatabase);
        this.grpLogin.Controls.Add(this.lblDatabase);
        this.grpLogin.Controls.Add(this.txtPwd);
        this.grpLogin.Controls.Add(this.txtUid);
        this.grpLogin.Controls.Add(this.txtDBServer);
        this.grpLogin.Controls.Add(this.txtPort);
        this.grpLogin.Controls.Add(this.btnTestConn);
        this.grpLogin.Controls.Add(this.label5);
        this.grpLogin.Controls.Add(this.label4);
        this.grpLogin.Controls.Add(this.label3);
        this.grpLogin.Controls.Add(this.label2);
        this.grpLogin.Location = new System.Drawing.Point(12, 259);
        this.grpLogin.Name = "grpLogin";
        this.grpLogin.Size = new System.Drawing.Size(495, 165);
        this.grpLogin.TabIndex = 14;
        this.grpLogin.TabStop = false;
        this.grpLogin.Tag = "39401";
        this.grpLogin.Text = "登录";
        // 
        // frmSys_SelectDB
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(519, 612);
        this.ControlBox = false;
        this.Controls.Add(this.groupBox2);
        this.Controls.Add(this.lblMsg);
        this.Controls.Add(this.optDbIsNotLocal);
        this.Controls.Add(this.optDbIsLocal);
        this.Controls.Add(this.label6);
        this.Controls.Add(this.cboDBProduct);
        this.Controls.Add(this.grpLogin);
        this.Controls.Add(this.panel1);
        this.Controls.Add(this.btnCancel);
        this.Controls.Add(this.btnOK);
        this.Controls.Add(this.grpDriver);
        this.Controls.Add(this.grpInstall);
        this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
        this.Name = "frmSys_SelectDB";
        this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
        this.Tag = "39433";
        this.Text = "选择数据库";
        this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmSys_DBSetting_FormClosed);
        this.Load += new System.EventHandler(this.frmSys_DBSetting_Load);
        this.panel1.ResumeLayout(false);
        this.panel1.PerformLayout();
        ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
        this.groupBox2.ResumeLayout(false);
        this.groupBox2.PerformLayout();
        this.grpInstall.ResumeLayout(false);
        this.grpDriver.ResumeLayout(false);
        this.grpDriver.PerformLayout();
        this.grpLogin.ResumeLayout(false);
        this.grpLogin.PerformLayout();
        this.ResumeLayout(false);
        this.PerformLayout();
    }
}
