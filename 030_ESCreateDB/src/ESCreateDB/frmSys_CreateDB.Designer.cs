namespace ESCreateDB
{
    partial class frmSys_CreateDB
    {
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label lblTitle;
        private System.Windows.Forms.Button btnStart;
        private System.Windows.Forms.Panel pnlHeader;
        private System.Windows.Forms.PictureBox picLogo;
        private System.Windows.Forms.Button btnSearch;
        private System.Windows.Forms.TextBox txtSavePath;
        private System.Windows.Forms.ProgressBar progData;
        private System.Windows.Forms.Button btnExit;
        private System.Windows.Forms.GroupBox gpbAuthInfo;
        private System.Windows.Forms.TextBox txtPwd;
        private System.Windows.Forms.TextBox txtUId;
        private System.Windows.Forms.TextBox txtPort;
        private System.Windows.Forms.ComboBox cmbDBInstance;
        private System.Windows.Forms.Label lblPwd;
        private System.Windows.Forms.Label lblUId;
        private System.Windows.Forms.Label lblPort;
        private System.Windows.Forms.Label lblDBInstance;
        private System.Windows.Forms.CheckBox chkGenScriptFile;
        private System.Windows.Forms.Label lblText;
        public System.Windows.Forms.Label lblMsg;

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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmSys_CreateDB));
            this.lblTitle = new System.Windows.Forms.Label();
            this.btnStart = new System.Windows.Forms.Button();
            this.pnlHeader = new System.Windows.Forms.Panel();
            this.picLogo = new System.Windows.Forms.PictureBox();
            this.btnSearch = new System.Windows.Forms.Button();
            this.txtSavePath = new System.Windows.Forms.TextBox();
            this.progData = new System.Windows.Forms.ProgressBar();
            this.lblMsg = new System.Windows.Forms.Label();
            this.btnExit = new System.Windows.Forms.Button();
            this.gpbAuthInfo = new System.Windows.Forms.GroupBox();
            this.txtPwd = new System.Windows.Forms.TextBox();
            this.txtUId = new System.Windows.Forms.TextBox();
            this.txtPort = new System.Windows.Forms.TextBox();
            this.cmbDBInstance = new System.Windows.Forms.ComboBox();
            this.lblPwd = new System.Windows.Forms.Label();
            this.lblUId = new System.Windows.Forms.Label();
            this.lblPort = new System.Windows.Forms.Label();
            this.lblDBInstance = new System.Windows.Forms.Label();
            this.chkGenScriptFile = new System.Windows.Forms.CheckBox();
            this.lblText = new System.Windows.Forms.Label();
            this.pnlHeader.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picLogo)).BeginInit();
            this.gpbAuthInfo.SuspendLayout();
            this.SuspendLayout();
            // 
            // lblTitle
            // 
            this.lblTitle.AutoSize = true;
            this.lblTitle.Font = new System.Drawing.Font(StringLookup.rOB5xc19N7(33732), 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblTitle.Location = new System.Drawing.Point(12, 20);
            this.lblTitle.Name = StringLookup.rOB5xc19N7(33740);
            this.lblTitle.Size = new System.Drawing.Size(70, 12);
            this.lblTitle.TabIndex = 1;
            this.lblTitle.Tag = StringLookup.rOB5xc19N7(33756);
            this.lblTitle.Text = StringLookup.rOB5xc19N7(33770);
            // 
            // btnStart
            // 
            this.btnStart.Location = new System.Drawing.Point(424, 73);
            this.btnStart.Name = StringLookup.rOB5xc19N7(33784);
            this.btnStart.Size = new System.Drawing.Size(75, 23);
            this.btnStart.TabIndex = 4;
            this.btnStart.Tag = StringLookup.rOB5xc19N7(33798);
            this.btnStart.Text = StringLookup.rOB5xc19N7(33812);
            this.btnStart.UseVisualStyleBackColor = true;
            this.btnStart.Click += new System.EventHandler(this.btnStart_Click);
            // 
            // pnlHeader
            // 
            this.pnlHeader.BackColor = System.Drawing.SystemColors.Window;
            this.pnlHeader.Controls.Add(this.picLogo);
            this.pnlHeader.Controls.Add(this.lblTitle);
            this.pnlHeader.Location = new System.Drawing.Point(0, 1);
            this.pnlHeader.Name = StringLookup.rOB5xc19N7(33820);
            this.pnlHeader.Size = new System.Drawing.Size(508, 52);
            this.pnlHeader.TabIndex = 5;
            // 
            // picLogo
            // 
            this.picLogo.Image = ((System.Drawing.Image)(resources.GetObject(StringLookup.rOB5xc19N7(33836))));
            this.picLogo.Location = new System.Drawing.Point(464, 11);
            this.picLogo.Name = StringLookup.rOB5xc19N7(33874);
            this.picLogo.Size = new System.Drawing.Size(32, 32);
            this.picLogo.TabIndex = 2;
            this.picLogo.TabStop = false;
            // 
            // btnSearch
            // 
            this.btnSearch.Location = new System.Drawing.Point(461, 216);
            this.btnSearch.Name = StringLookup.rOB5xc19N7(33900);
            this.btnSearch.Size = new System.Drawing.Size(38, 23);
            this.btnSearch.TabIndex = 7;
            this.btnSearch.Text = StringLookup.rOB5xc19N7(33918);
            this.btnSearch.UseVisualStyleBackColor = true;
            this.btnSearch.Click += new System.EventHandler(this.txtSavePath_Click);
            // 
            // txtSavePath
            // 
            this.txtSavePath.BackColor = System.Drawing.Color.White;
            this.txtSavePath.Location = new System.Drawing.Point(14, 218);
            this.txtSavePath.Name = StringLookup.rOB5xc19N7(33928);
            this.txtSavePath.Size = new System.Drawing.Size(441, 21);
            this.txtSavePath.TabIndex = 6;
            // 
            // progData
            // 
            this.progData.Location = new System.Drawing.Point(14, 267);
            this.progData.Name = StringLookup.rOB5xc19N7(33946);
            this.progData.Size = new System.Drawing.Size(485, 20);
            this.progData.TabIndex = 8;
            // 
            // lblMsg
            // 
            this.lblMsg.Location = new System.Drawing.Point(14, 299);
            this.lblMsg.Name = StringLookup.rOB5xc19N7(33956);
            this.lblMsg.Size = new System.Drawing.Size(482, 22);
            this.lblMsg.TabIndex = 9;
            // 
            // btnExit
            // 
            this.btnExit.Location = new System.Drawing.Point(424, 100);
            this.btnExit.Name = StringLookup.rOB5xc19N7(33972);
            this.btnExit.Size = new System.Drawing.Size(75, 23);
            this.btnExit.TabIndex = 4;
            this.btnExit.Tag = StringLookup.rOB5xc19N7(33994);
            this.btnExit.Text = StringLookup.rOB5xc19N7(34008);
            this.btnExit.UseVisualStyleBackColor = true;
            this.btnExit.Click += new System.EventHandler(this.btnExit_Click);
            // 
            // gpbAuthInfo
            // 
            this.gpbAuthInfo.Controls.Add(this.txtPwd);
            this.gpbAuthInfo.Controls.Add(this.txtUId);
            this.gpbAuthInfo.Controls.Add(this.txtPort);
            this.gpbAuthInfo.Controls.Add(this.cmbDBInstance);
            this.gpbAuthInfo.Controls.Add(this.lblPwd);
            this.gpbAuthInfo.Controls.Add(this.lblUId);
            this.gpbAuthInfo.Controls.Add(this.lblPort);
            this.gpbAuthInfo.Controls.Add(this.lblDBInstance);
            this.gpbAuthInfo.Location = new System.Drawing.Point(12, 59);
            this.gpbAuthInfo.Name = StringLookup.rOB5xc19N7(34016);
            this.gpbAuthInfo.Size = new System.Drawing.Size(403, 128);
            this.gpbAuthInfo.TabIndex = 10;
            this.gpbAuthInfo.TabStop = false;
            this.gpbAuthInfo.Tag = StringLookup.rOB5xc19N7(34026);
            this.gpbAuthInfo.Text = StringLookup.rOB5xc19N7(34040);
            // 
            // txtPwd
            // 
            this.txtPwd.Location = new System.Drawing.Point(137, 97);
            this.txtPwd.Name = StringLookup.rOB5xc19N7(34048);
            this.txtPwd.PasswordChar = '*';
            this.txtPwd.Size = new System.Drawing.Size(200, 21);
            this.txtPwd.TabIndex = 2;
            // 
            // txtUId
            // 
            this.txtUId.Location = new System.Drawing.Point(137, 70);
            this.txtUId.Name = StringLookup.rOB5xc19N7(34064);
            this.txtUId.Size = new System.Drawing.Size(200, 21);
            this.txtUId.TabIndex = 2;
            this.txtUId.Text = StringLookup.rOB5xc19N7(34080);
            // 
            // txtPort
            // 
            this.txtPort.Location = new System.Drawing.Point(137, 43);
            this.txtPort.Name = StringLookup.rOB5xc19N7(34088);
            this.txtPort.Size = new System.Drawing.Size(200, 21);
            this.txtPort.TabIndex = 2;
            this.txtPort.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Server_KeyPress);
            // 
            // cmbDBInstance
            // 
            this.cmbDBInstance.FormattingEnabled = true;
            this.cmbDBInstance.Location = new System.Drawing.Point(137, 17);
            this.cmbDBInstance.MaxLength = 100;
            this.cmbDBInstance.Name = StringLookup.rOB5xc19N7(34106);
            this.cmbDBInstance.Size = new System.Drawing.Size(200, 20);
            this.cmbDBInstance.TabIndex = 1;
            this.cmbDBInstance.SelectedIndexChanged += new System.EventHandler(this.cmbDBInstance_Click);
            this.cmbDBInstance.TextUpdate += new System.EventHandler(this.cmbDBInstance_Click);
            // 
            // lblPwd
            // 
            this.lblPwd.AutoSize = true;
            this.lblPwd.Location = new System.Drawing.Point(24, 100);
            this.lblPwd.Name = StringLookup.rOB5xc19N7(34120);
            this.lblPwd.Size = new System.Drawing.Size(35, 12);
            this.lblPwd.TabIndex = 0;
            this.lblPwd.Tag = StringLookup.rOB5xc19N7(34136);
            this.lblPwd.Text = StringLookup.rOB5xc19N7(34150);
            // 
            // lblUId
            // 
            this.lblUId.AutoSize = true;
            this.lblUId.Location = new System.Drawing.Point(24, 73);
            this.lblUId.Name = StringLookup.rOB5xc19N7(34160);
            this.lblUId.Size = new System.Drawing.Size(59, 12);
            this.lblUId.TabIndex = 0;
            this.lblUId.Tag = StringLookup.rOB5xc19N7(34176);
            this.lblUId.Text = StringLookup.rOB5xc19N7(34190);
            // 
            // lblPort
            // 
            this.lblPort.AutoSize = true;
            this.lblPort.Location = new System.Drawing.Point(24, 46);
            this.lblPort.Name = StringLookup.rOB5xc19N7(34204);
            this.lblPort.Size = new System.Drawing.Size(47, 12);
            this.lblPort.TabIndex = 0;
            this.lblPort.Tag = StringLookup.rOB5xc19N7(34220);
            this.lblPort.Text = StringLookup.rOB5xc19N7(34234);
            // 
            // lblDBInstance
            // 
            this.lblDBInstance.AutoSize = true;
            this.lblDBInstance.Location = new System.Drawing.Point(22, 20);
            this.lblDBInstance.Name = StringLookup.rOB5xc19N7(34246);
            this.lblDBInstance.Size = new System.Drawing.Size(89, 12);
            this.lblDBInstance.TabIndex = 0;
            this.lblDBInstance.Tag = StringLookup.rOB5xc19N7(34262);
            this.lblDBInstance.Text = StringLookup.rOB5xc19N7(34276);
            // 
            // chkGenScriptFile
            // 
            this.chkGenScriptFile.AutoSize = true;
            this.chkGenScriptFile.Checked = true;
            this.chkGenScriptFile.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkGenScriptFile.Location = new System.Drawing.Point(14, 245);
            this.chkGenScriptFile.Name = StringLookup.rOB5xc19N7(34294);
            this.chkGenScriptFile.Size = new System.Drawing.Size(192, 16);
            this.chkGenScriptFile.TabIndex = 11;
            this.chkGenScriptFile.Tag = StringLookup.rOB5xc19N7(34316);
            this.chkGenScriptFile.Text = StringLookup.rOB5xc19N7(34330);
            this.chkGenScriptFile.UseVisualStyleBackColor = true;
            // 
            // lblText
            // 
            this.lblText.AutoSize = true;
            this.lblText.Location = new System.Drawing.Point(12, 203);
            this.lblText.Name = StringLookup.rOB5xc19N7(34372);
            this.lblText.Size = new System.Drawing.Size(119, 12);
            this.lblText.TabIndex = 0;
            this.lblText.Tag = StringLookup.rOB5xc19N7(34390);
            this.lblText.Text = StringLookup.rOB5xc19N7(34404);
            // 
            // frmSys_CreateDB
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(508, 330);
            this.ControlBox = false;
            this.Controls.Add(this.chkGenScriptFile);
            this.Controls.Add(this.gpbAuthInfo);
            this.Controls.Add(this.lblMsg);
            this.Controls.Add(this.progData);
            this.Controls.Add(this.lblText);
            this.Controls.Add(this.btnSearch);
            this.Controls.Add(this.txtSavePath);
            this.Controls.Add(this.pnlHeader);
            this.Controls.Add(this.btnExit);
            this.Controls.Add(this.btnStart);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmSys_CreateDB";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Tag = StringLookup.rOB5xc19N7(34428);
            this.Text = StringLookup.rOB5xc19N7(34442);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmSys_CreateDB_FormClosed);
            this.Load += new System.EventHandler(this.frmSys_CreateDB_Load);
            this.pnlHeader.ResumeLayout(false);
            this.pnlHeader.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picLogo)).EndInit();
            this.gpbAuthInfo.ResumeLayout(false);
            this.gpbAuthInfo.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
