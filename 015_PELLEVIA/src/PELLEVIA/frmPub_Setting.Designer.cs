namespace PELLEVIA
{
    partial class frmPub_Setting
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.btnGeneral = new System.Windows.Forms.Button();
            this.btnSendKey = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnSave = new System.Windows.Forms.Button();
            this.grpSystem = new System.Windows.Forms.GroupBox();
            this.chkShowDept = new System.Windows.Forms.CheckBox();
            this.chkAutoStart = new System.Windows.Forms.CheckBox();
            this.grpMessage = new System.Windows.Forms.GroupBox();
            this.rdoSaveMsg2Local = new System.Windows.Forms.RadioButton();
            this.rdoNoSaveMsg2Local = new System.Windows.Forms.RadioButton();
            this.pnlMonthReport = new System.Windows.Forms.Panel();
            this.grpPort = new System.Windows.Forms.GroupBox();
            this.lblPort = new System.Windows.Forms.Label();
            this.edtTcpipPort = new System.Windows.Forms.TextBox();
            this.pnlDayReport = new System.Windows.Forms.Panel();
            this.grpSendKey = new System.Windows.Forms.GroupBox();
            this.rdoEscOff = new System.Windows.Forms.RadioButton();
            this.rdoEscOn = new System.Windows.Forms.RadioButton();
            this.grpSystem.SuspendLayout();
            this.grpMessage.SuspendLayout();
            this.pnlMonthReport.SuspendLayout();
            this.grpPort.SuspendLayout();
            this.pnlDayReport.SuspendLayout();
            this.grpSendKey.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnGeneral
            // 
            this.btnGeneral.Location = new System.Drawing.Point(12, 35);
            this.btnGeneral.Name = "btnGeneral";
            this.btnGeneral.Size = new System.Drawing.Size(75, 23);
            this.btnGeneral.TabIndex = 0;
            this.btnGeneral.Tag = "常规";
            this.btnGeneral.Text = "常规";
            this.btnGeneral.UseVisualStyleBackColor = true;
            this.btnGeneral.Click += new System.EventHandler(this.rdoSaveMsg2Local_CheckStateChanged);
            // 
            // btnSendKey
            // 
            this.btnSendKey.Location = new System.Drawing.Point(12, 64);
            this.btnSendKey.Name = "btnSendKey";
            this.btnSendKey.Size = new System.Drawing.Size(75, 23);
            this.btnSendKey.TabIndex = 1;
            this.btnSendKey.Tag = "热键";
            this.btnSendKey.Text = "热键";
            this.btnSendKey.UseVisualStyleBackColor = true;
            this.btnSendKey.Click += new System.EventHandler(this.rdoNoSaveMsg2Local_CheckStateChanged);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(326, 396);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 2;
            this.btnOK.Tag = "确定";
            this.btnOK.Text = "确定";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.SetDataFormat_btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(407, 396);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 3;
            this.btnCancel.Tag = "取消";
            this.btnCancel.Text = "取消";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.frmSetAutoRun_btnCancel_Click);
            // 
            // btnSave
            // 
            this.btnSave.Location = new System.Drawing.Point(488, 396);
            this.btnSave.Name = "btnSave";
            this.btnSave.Size = new System.Drawing.Size(75, 23);
            this.btnSave.TabIndex = 4;
            this.btnSave.Tag = "应用";
            this.btnSave.Text = "应用";
            this.btnSave.UseVisualStyleBackColor = true;
            this.btnSave.Click += new System.EventHandler(this.frmPub_Setting_btnSave_Click);
            // 
            // grpSystem
            // 
            this.grpSystem.Controls.Add(this.chkShowDept);
            this.grpSystem.Controls.Add(this.chkAutoStart);
            this.grpSystem.Location = new System.Drawing.Point(20, 23);
            this.grpSystem.Name = "grpSystem";
            this.grpSystem.Size = new System.Drawing.Size(435, 68);
            this.grpSystem.TabIndex = 5;
            this.grpSystem.TabStop = false;
            this.grpSystem.Tag = "系统";
            this.grpSystem.Text = "系统";
            // 
            // chkShowDept
            // 
            this.chkShowDept.AutoSize = true;
            this.chkShowDept.Location = new System.Drawing.Point(34, 33);
            this.chkShowDept.Name = "chkShowDept";
            this.chkShowDept.Size = new System.Drawing.Size(96, 16);
            this.chkShowDept.TabIndex = 1;
            this.chkShowDept.Tag = "显示部门";
            this.chkShowDept.Text = "显示部门名称";
            this.chkShowDept.UseVisualStyleBackColor = true;
            // 
            // chkAutoStart
            // 
            this.chkAutoStart.AutoSize = true;
            this.chkAutoStart.Location = new System.Drawing.Point(213, 33);
            this.chkAutoStart.Name = "chkAutoStart";
            this.chkAutoStart.Size = new System.Drawing.Size(96, 16);
            this.chkAutoStart.TabIndex = 0;
            this.chkAutoStart.Tag = "开机启动";
            this.chkAutoStart.Text = "开机自动启动";
            this.chkAutoStart.UseVisualStyleBackColor = true;
            // 
            // grpMessage
            // 
            this.grpMessage.Controls.Add(this.rdoSaveMsg2Local);
            this.grpMessage.Controls.Add(this.rdoNoSaveMsg2Local);
            this.grpMessage.Location = new System.Drawing.Point(20, 97);
            this.grpMessage.Name = "grpMessage";
            this.grpMessage.Size = new System.Drawing.Size(435, 100);
            this.grpMessage.TabIndex = 6;
            this.grpMessage.TabStop = false;
            this.grpMessage.Tag = "消息记录";
            this.grpMessage.Text = "消息记录";
            // 
            // rdoSaveMsg2Local
            // 
            this.rdoSaveMsg2Local.AutoSize = true;
            this.rdoSaveMsg2Local.Checked = true;
            this.rdoSaveMsg2Local.Location = new System.Drawing.Point(34, 61);
            this.rdoSaveMsg2Local.Name = "rdoSaveMsg2Local";
            this.rdoSaveMsg2Local.Size = new System.Drawing.Size(119, 16);
            this.rdoSaveMsg2Local.TabIndex = 1;
            this.rdoSaveMsg2Local.TabStop = true;
            this.rdoSaveMsg2Local.Tag = "保存到本地";
            this.rdoSaveMsg2Local.Text = "消息保存到本地";
            this.rdoSaveMsg2Local.UseVisualStyleBackColor = true;
            // 
            // rdoNoSaveMsg2Local
            // 
            this.rdoNoSaveMsg2Local.AutoSize = true;
            this.rdoNoSaveMsg2Local.Location = new System.Drawing.Point(34, 29);
            this.rdoNoSaveMsg2Local.Name = "rdoNoSaveMsg2Local";
            this.rdoNoSaveMsg2Local.Size = new System.Drawing.Size(143, 16);
            this.rdoNoSaveMsg2Local.TabIndex = 0;
            this.rdoNoSaveMsg2Local.TabStop = true;
            this.rdoNoSaveMsg2Local.Tag = "不保存到本地";
            this.rdoNoSaveMsg2Local.Text = "消息不保存到本地";
            this.rdoNoSaveMsg2Local.UseVisualStyleBackColor = true;
            // 
            // pnlMonthReport
            // 
            this.pnlMonthReport.Controls.Add(this.grpPort);
            this.pnlMonthReport.Controls.Add(this.grpSystem);
            this.pnlMonthReport.Controls.Add(this.grpMessage);
            this.pnlMonthReport.Location = new System.Drawing.Point(93, 12);
            this.pnlMonthReport.Name = "pnlMonthReport";
            this.pnlMonthReport.Size = new System.Drawing.Size(470, 378);
            this.pnlMonthReport.TabIndex = 7;
            // 
            // grpPort
            // 
            this.grpPort.Controls.Add(this.lblPort);
            this.grpPort.Controls.Add(this.edtTcpipPort);
            this.grpPort.Location = new System.Drawing.Point(20, 203);
            this.grpPort.Name = "grpPort";
            this.grpPort.Size = new System.Drawing.Size(435, 62);
            this.grpPort.TabIndex = 7;
            this.grpPort.TabStop = false;
            this.grpPort.Tag = "通讯端口";
            this.grpPort.Text = "通讯端口";
            // 
            // lblPort
            // 
            this.lblPort.Location = new System.Drawing.Point(-2, 29);
            this.lblPort.Name = "lblPort";
            this.lblPort.Size = new System.Drawing.Size(83, 12);
            this.lblPort.TabIndex = 2;
            this.lblPort.Tag = "端口";
            this.lblPort.Text = "端口:";
            this.lblPort.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // edtTcpipPort
            // 
            this.edtTcpipPort.Location = new System.Drawing.Point(92, 26);
            this.edtTcpipPort.Name = "edtTcpipPort";
            this.edtTcpipPort.Size = new System.Drawing.Size(53, 21);
            this.edtTcpipPort.TabIndex = 0;
            this.edtTcpipPort.Text = "";
            // 
            // pnlDayReport
            // 
            this.pnlDayReport.Controls.Add(this.grpSendKey);
            this.pnlDayReport.Location = new System.Drawing.Point(93, 12);
            this.pnlDayReport.Name = "pnlDayReport";
            this.pnlDayReport.Size = new System.Drawing.Size(470, 378);
            this.pnlDayReport.TabIndex = 8;
            // 
            // grpSendKey
            // 
            this.grpSendKey.Controls.Add(this.rdoEscOff);
            this.grpSendKey.Controls.Add(this.rdoEscOn);
            this.grpSendKey.Location = new System.Drawing.Point(20, 23);
            this.grpSendKey.Name = "grpSendKey";
            this.grpSendKey.Size = new System.Drawing.Size(435, 100);
            this.grpSendKey.TabIndex = 0;
            this.grpSendKey.TabStop = false;
            this.grpSendKey.Tag = "发送消息";
            this.grpSendKey.Text = "发送消息";
            // 
            // rdoEscOff
            // 
            this.rdoEscOff.AutoSize = true;
            this.rdoEscOff.Location = new System.Drawing.Point(36, 61);
            this.rdoEscOff.Name = "rdoEscOff";
            this.rdoEscOff.Size = new System.Drawing.Size(53, 16);
            this.rdoEscOff.TabIndex = 1;
            this.rdoEscOff.TabStop = true;
            this.rdoEscOff.Text = "Enter";
            this.rdoEscOff.UseVisualStyleBackColor = true;
            // 
            // rdoEscOn
            // 
            this.rdoEscOn.AutoSize = true;
            this.rdoEscOn.Checked = true;
            this.rdoEscOn.Location = new System.Drawing.Point(35, 28);
            this.rdoEscOn.Name = "rdoEscOn";
            this.rdoEscOn.Size = new System.Drawing.Size(95, 16);
            this.rdoEscOn.TabIndex = 0;
            this.rdoEscOn.TabStop = true;
            this.rdoEscOn.Text = "Ctrl+Enter";
            this.rdoEscOn.UseVisualStyleBackColor = true;
            // 
            // frmPub_Setting
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(575, 431);
            this.Controls.Add(this.btnSave);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnSendKey);
            this.Controls.Add(this.btnGeneral);
            this.Controls.Add(this.pnlMonthReport);
            this.Controls.Add(this.pnlDayReport);
            this.MinimizeBox = false;
            this.Name = "frmPub_Setting";
            this.Tag = "系统设置";
            this.Text = "系统设置";
            this.Load += new System.EventHandler(this.frmSetup_Load);
            this.grpSystem.ResumeLayout(false);
            this.grpSystem.PerformLayout();
            this.grpMessage.ResumeLayout(false);
            this.grpMessage.PerformLayout();
            this.pnlMonthReport.ResumeLayout(false);
            this.grpPort.ResumeLayout(false);
            this.grpPort.PerformLayout();
            this.pnlDayReport.ResumeLayout(false);
            this.grpSendKey.ResumeLayout(false);
            this.grpSendKey.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Button btnGeneral;
        private System.Windows.Forms.Button btnSendKey;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnSave;
        private System.Windows.Forms.GroupBox grpSystem;
        private System.Windows.Forms.GroupBox grpMessage;
        private System.Windows.Forms.Panel pnlMonthReport;
        private System.Windows.Forms.CheckBox chkShowDept;
        private System.Windows.Forms.CheckBox chkAutoStart;
        private System.Windows.Forms.RadioButton rdoNoSaveMsg2Local;
        private System.Windows.Forms.RadioButton rdoSaveMsg2Local;
        private System.Windows.Forms.Panel pnlDayReport;
        private System.Windows.Forms.GroupBox grpSendKey;
        private System.Windows.Forms.RadioButton rdoEscOff;
        private System.Windows.Forms.RadioButton rdoEscOn;
        private System.Windows.Forms.GroupBox grpPort;
        private System.Windows.Forms.TextBox edtTcpipPort;
        private System.Windows.Forms.Label lblPort;
    }
}
