/*
 * Shows an About dialog built on baseForm, with a description, a notice, a shield image and a
 * link. On load the version label gets a prefix looked up from resources plus AppSetting.version.
 * Clicking the link opens the string looked up from resources, and OK closes the form.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Diagnostics;
using System.Windows.Forms;

namespace ESWindowsSecurity
{
    class frmAbout : baseForm
    {
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label lblVersion;
        private System.Windows.Forms.Label metroLabel1;
        private System.Windows.Forms.LinkLabel linkLabel1;
        private System.Windows.Forms.Label metroLabel3;
        private System.Windows.Forms.GroupBox GroupBox1;
        private System.Windows.Forms.Button btnOk;
        private System.Windows.Forms.Label lblDisclaimer;
        private System.Windows.Forms.PictureBox pictureBox1;

        public frmAbout()
        {
            InitializeComponent();
        }

        private void frmAbout_Load(System.Object sender, System.EventArgs e)
        {
            // baseForm's Load handler is attached in the base constructor, so it runs before this
            // one.
            this.lblVersion.Text = ResourceExternal.LoadResString("R35", "版本: ") + AppSetting.version;
        }

        private void linkLabel1_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // The looked-up string is handed to Process.Start, which opens it through the shell.
            System.Diagnostics.Process.Start(ResourceControl.LoadResString("R3107", "http://www.vendor.example"));
        }

        private void btnOk_Click_1(object sender, EventArgs e)
        {
            this.Close();
        }
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.lblVersion = new System.Windows.Forms.Label();
            this.metroLabel1 = new System.Windows.Forms.Label();
            this.linkLabel1 = new System.Windows.Forms.LinkLabel();
            this.metroLabel3 = new System.Windows.Forms.Label();
            this.GroupBox1 = new System.Windows.Forms.GroupBox();
            this.btnOk = new System.Windows.Forms.Button();
            this.lblDisclaimer = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // lblVersion
            // 
            this.lblVersion.AutoSize = true;
            this.lblVersion.BackColor = System.Drawing.Color.Transparent;
            this.lblVersion.Location = new System.Drawing.Point(194, 267);
            this.lblVersion.Name = "lblVersion";
            this.lblVersion.Size = new System.Drawing.Size(71, 12);
            this.lblVersion.TabIndex = 25;
            this.lblVersion.Text = "版本: 1.0.0";
            this.lblVersion.Visible = false;
            // 
            // metroLabel1
            // 
            this.metroLabel1.BackColor = System.Drawing.Color.Transparent;
            this.metroLabel1.Location = new System.Drawing.Point(73, 201);
            this.metroLabel1.Name = "metroLabel1";
            this.metroLabel1.Size = new System.Drawing.Size(316, 57);
            this.metroLabel1.TabIndex = 28;
            this.metroLabel1.Tag = "20";
            this.metroLabel1.Text = "此工具用于监控系统日志，发现危险登录信息并进行处理";
            // 
            // linkLabel1
            // 
            this.linkLabel1.AutoSize = true;
            this.linkLabel1.Location = new System.Drawing.Point(166, 305);
            this.linkLabel1.Name = "linkLabel1";
            this.linkLabel1.Size = new System.Drawing.Size(131, 12);
            this.linkLabel1.TabIndex = 40;
            this.linkLabel1.TabStop = true;
            this.linkLabel1.Tag = "3107";
            this.linkLabel1.Text = "http://www.vendor.example";
            this.linkLabel1.LinkClicked += new LinkLabelLinkClickedEventHandler(this.linkLabel1_LinkClicked);
            // 
            // metroLabel3
            // 
            this.metroLabel3.AutoSize = true;
            this.metroLabel3.BackColor = System.Drawing.Color.Transparent;
            this.metroLabel3.Location = new System.Drawing.Point(95, 335);
            this.metroLabel3.Name = "metroLabel3";
            this.metroLabel3.Size = new System.Drawing.Size(269, 12);
            this.metroLabel3.TabIndex = 39;
            this.metroLabel3.Tag = "3100";
            this.metroLabel3.Text = "本软件由示例软件技术有限公司独立制造";
            // 
            // GroupBox1
            // 
            this.GroupBox1.Location = new System.Drawing.Point(33, 370);
            this.GroupBox1.Name = "GroupBox1";
            this.GroupBox1.Size = new System.Drawing.Size(397, 8);
            this.GroupBox1.TabIndex = 44;
            this.GroupBox1.TabStop = false;
            // 
            // btnOk
            // 
            this.btnOk.Location = new System.Drawing.Point(171, 472);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(120, 25);
            this.btnOk.TabIndex = 42;
            this.btnOk.Tag = "21";
            this.btnOk.Text = "确定";
            this.btnOk.Click += new System.EventHandler(this.btnOk_Click_1);
            // 
            // lblDisclaimer
            // 
            this.lblDisclaimer.BackColor = System.Drawing.Color.Transparent;
            this.lblDisclaimer.Location = new System.Drawing.Point(51, 396);
            this.lblDisclaimer.Name = "lblDisclaimer";
            this.lblDisclaimer.Size = new System.Drawing.Size(361, 58);
            this.lblDisclaimer.TabIndex = 41;
            this.lblDisclaimer.Tag = "3108";
            this.lblDisclaimer.Text = "敬请注意：本软件受著作权法和国际公约保护，若未经合法授权擅自复制本软件的部分或全部，将承担严厉的法律责任";
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = global::ESWindowsSecurity.Properties.Resources.iconmonstr_shield_12_120;
            this.pictureBox1.Location = new System.Drawing.Point(171, 63);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(120, 120);
            this.pictureBox1.TabIndex = 45;
            this.pictureBox1.TabStop = false;
            // 
            // frmAbout
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(463, 547);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.GroupBox1);
            this.Controls.Add(this.btnOk);
            this.Controls.Add(this.lblDisclaimer);
            this.Controls.Add(this.linkLabel1);
            this.Controls.Add(this.metroLabel3);
            this.Controls.Add(this.metroLabel1);
            this.Controls.Add(this.lblVersion);
            this.Name = "frmAbout";
            this.Tag = "3101";
            this.Text = "关于";
            this.Load += new System.EventHandler(this.frmAbout_Load);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
