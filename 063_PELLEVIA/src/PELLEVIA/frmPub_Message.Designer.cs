namespace PELLEVIA
{
    partial class frmPub_Message
    {
        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPub_Message));
            this.pnlFile = new System.Windows.Forms.Panel();
            this.pic = new System.Windows.Forms.PictureBox();
            this.rtxSend = new System.Windows.Forms.RichTextBox();
            this.rtxRec = new System.Windows.Forms.RichTextBox();
            this.ContextMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.mForward = new System.Windows.Forms.ToolStripMenuItem();
            this.llbScreen = new System.Windows.Forms.LinkLabel();
            this.llbSendFile = new System.Windows.Forms.LinkLabel();
            this.llbMsgLog = new System.Windows.Forms.LinkLabel();
            this.btnSend = new System.Windows.Forms.Button();
            this.btnClose = new System.Windows.Forms.Button();
            this.picleftA = new System.Windows.Forms.PictureBox();
            this.picrightA = new System.Windows.Forms.PictureBox();
            this.picleftInA = new System.Windows.Forms.PictureBox();
            this.picrightInA = new System.Windows.Forms.PictureBox();
            this.picCloseIcon = new System.Windows.Forms.PictureBox();
            this.picCloseIcon0 = new System.Windows.Forms.PictureBox();
            this.picftpTopBar = new System.Windows.Forms.PictureBox();
            this.pnlWidth = new System.Windows.Forms.Panel();
            ((System.ComponentModel.ISupportInitialize)(this.pic)).BeginInit();
            this.ContextMenu.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picleftA)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picrightA)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picleftInA)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picrightInA)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picCloseIcon)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picCloseIcon0)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picftpTopBar)).BeginInit();
            this.SuspendLayout();
            // 
            // pnlFile
            // 
            this.pnlFile.AutoScroll = true;
            this.pnlFile.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.pnlFile.Location = new System.Drawing.Point(516, 34);
            this.pnlFile.Name = "pnlFile";
            this.pnlFile.Size = new System.Drawing.Size(267, 439);
            this.pnlFile.TabIndex = 8;
            // 
            // pic
            // 
            this.pic.Image = ((System.Drawing.Image)(resources.GetObject("pic.Image")));
            this.pic.Location = new System.Drawing.Point(486, 34);
            this.pic.Name = "pic";
            this.pic.Size = new System.Drawing.Size(13, 439);
            this.pic.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pic.TabIndex = 7;
            this.pic.TabStop = false;
            this.pic.Click += new System.EventHandler(this.picAdd_Click);
            this.pic.MouseLeave += new System.EventHandler(this.picAdd_MouseLeave);
            this.pic.MouseHover += new System.EventHandler(this.picAdd_MouseHover);
            // 
            // rtxSend
            // 
            this.rtxSend.EnableAutoDragDrop = true;
            this.rtxSend.Location = new System.Drawing.Point(12, 315);
            this.rtxSend.Name = "rtxSend";
            this.rtxSend.Size = new System.Drawing.Size(457, 158);
            this.rtxSend.TabIndex = 6;
            this.rtxSend.Text = "";
            this.rtxSend.KeyDown += new System.Windows.Forms.KeyEventHandler(this.rtxSend_KeyDown);
            // 
            // rtxRec
            // 
            this.rtxRec.ContextMenuStrip = this.ContextMenu;
            this.rtxRec.HideSelection = false;
            this.rtxRec.Location = new System.Drawing.Point(12, 34);
            this.rtxRec.Name = "rtxRec";
            this.rtxRec.ReadOnly = true;
            this.rtxRec.Size = new System.Drawing.Size(457, 250);
            this.rtxRec.TabIndex = 5;
            this.rtxRec.Text = "";
            // 
            // ContextMenu
            // 
            this.ContextMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mForward});
            this.ContextMenu.Name = "ContextMenu";
            this.ContextMenu.Size = new System.Drawing.Size(153, 48);
            this.ContextMenu.Opening += new System.ComponentModel.CancelEventHandler(this.ContextMenu_Opening);
            // 
            // mForward
            // 
            this.mForward.Name = "mForward";
            this.mForward.Size = new System.Drawing.Size(152, 22);
            this.mForward.Tag = "419";
            this.mForward.Text = "转发";
            this.mForward.Click += new System.EventHandler(this.mSentTo_Click);
            // 
            // llbScreen
            // 
            this.llbScreen.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.llbScreen.Location = new System.Drawing.Point(404, 292);
            this.llbScreen.Name = "llbScreen";
            this.llbScreen.Size = new System.Drawing.Size(65, 12);
            this.llbScreen.TabIndex = 4;
            this.llbScreen.TabStop = true;
            this.llbScreen.Tag = "330";
            this.llbScreen.Text = "屏幕截图";
            this.llbScreen.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbScreen_LinkClicked);
            // 
            // llbSendFile
            // 
            this.llbSendFile.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.llbSendFile.Location = new System.Drawing.Point(294, 292);
            this.llbSendFile.Name = "llbSendFile";
            this.llbSendFile.Size = new System.Drawing.Size(104, 12);
            this.llbSendFile.TabIndex = 3;
            this.llbSendFile.TabStop = true;
            this.llbSendFile.Tag = "329";
            this.llbSendFile.Text = "文件传输";
            this.llbSendFile.TextAlign = System.Drawing.ContentAlignment.TopRight;
            this.llbSendFile.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbSendFile_LinkClicked);
            // 
            // llbMsgLog
            // 
            this.llbMsgLog.AutoSize = true;
            this.llbMsgLog.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.llbMsgLog.Location = new System.Drawing.Point(416, 9);
            this.llbMsgLog.Name = "llbMsgLog";
            this.llbMsgLog.Size = new System.Drawing.Size(53, 12);
            this.llbMsgLog.TabIndex = 2;
            this.llbMsgLog.TabStop = true;
            this.llbMsgLog.Tag = "325";
            this.llbMsgLog.Text = "消息记录";
            this.llbMsgLog.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.LlbMsgLog_LinkClicked);
            // 
            // btnSend
            // 
            this.btnSend.Location = new System.Drawing.Point(394, 499);
            this.btnSend.Name = "btnSend";
            this.btnSend.Size = new System.Drawing.Size(75, 23);
            this.btnSend.TabIndex = 1;
            this.btnSend.Tag = "317";
            this.btnSend.Text = "发送";
            this.btnSend.UseVisualStyleBackColor = true;
            this.btnSend.Click += new System.EventHandler(this.btnSend_Click);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(313, 499);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(75, 23);
            this.btnClose.TabIndex = 0;
            this.btnClose.Tag = "331";
            this.btnClose.Text = "关闭";
            this.btnClose.UseVisualStyleBackColor = true;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // picleftA
            // 
            this.picleftA.Image = ((System.Drawing.Image)(resources.GetObject("picleftA.Image")));
            this.picleftA.Location = new System.Drawing.Point(486, 34);
            this.picleftA.Name = "picleftA";
            this.picleftA.Size = new System.Drawing.Size(13, 439);
            this.picleftA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picleftA.TabIndex = 9;
            this.picleftA.TabStop = false;
            // 
            // picrightA
            // 
            this.picrightA.Image = ((System.Drawing.Image)(resources.GetObject("picrightA.Image")));
            this.picrightA.Location = new System.Drawing.Point(486, 34);
            this.picrightA.Name = "picrightA";
            this.picrightA.Size = new System.Drawing.Size(13, 439);
            this.picrightA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picrightA.TabIndex = 10;
            this.picrightA.TabStop = false;
            // 
            // picleftInA
            // 
            this.picleftInA.Image = ((System.Drawing.Image)(resources.GetObject("picleftInA.Image")));
            this.picleftInA.Location = new System.Drawing.Point(486, 34);
            this.picleftInA.Name = "picleftInA";
            this.picleftInA.Size = new System.Drawing.Size(13, 439);
            this.picleftInA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picleftInA.TabIndex = 11;
            this.picleftInA.TabStop = false;
            // 
            // picrightInA
            // 
            this.picrightInA.Image = ((System.Drawing.Image)(resources.GetObject("picrightInA.Image")));
            this.picrightInA.Location = new System.Drawing.Point(486, 34);
            this.picrightInA.Name = "picrightInA";
            this.picrightInA.Size = new System.Drawing.Size(13, 439);
            this.picrightInA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picrightInA.TabIndex = 12;
            this.picrightInA.TabStop = false;
            // 
            // picCloseIcon
            // 
            this.picCloseIcon.Image = ((System.Drawing.Image)(resources.GetObject("picCloseIcon.Image")));
            this.picCloseIcon.Location = new System.Drawing.Point(486, 479);
            this.picCloseIcon.Name = "picCloseIcon";
            this.picCloseIcon.Size = new System.Drawing.Size(26, 26);
            this.picCloseIcon.TabIndex = 13;
            this.picCloseIcon.TabStop = false;
            this.picCloseIcon.Visible = false;
            // 
            // picCloseIcon0
            // 
            this.picCloseIcon0.Image = ((System.Drawing.Image)(resources.GetObject("picCloseIcon0.Image")));
            this.picCloseIcon0.Location = new System.Drawing.Point(486, 508);
            this.picCloseIcon0.Name = "picCloseIcon0";
            this.picCloseIcon0.Size = new System.Drawing.Size(26, 26);
            this.picCloseIcon0.TabIndex = 13;
            this.picCloseIcon0.TabStop = false;
            this.picCloseIcon0.Visible = false;
            // 
            // picftpTopBar
            // 
            this.picftpTopBar.Image = ((System.Drawing.Image)(resources.GetObject("picftpTopBar.Image")));
            this.picftpTopBar.Location = new System.Drawing.Point(516, 499);
            this.picftpTopBar.Name = "picftpTopBar";
            this.picftpTopBar.Size = new System.Drawing.Size(276, 2);
            this.picftpTopBar.TabIndex = 13;
            this.picftpTopBar.TabStop = false;
            this.picftpTopBar.Visible = false;
            // 
            // pnlWidth
            // 
            this.pnlWidth.BackColor = System.Drawing.Color.Red;
            this.pnlWidth.Location = new System.Drawing.Point(2, 541);
            this.pnlWidth.Name = "pnlWidth";
            this.pnlWidth.Size = new System.Drawing.Size(512, 1);
            this.pnlWidth.TabIndex = 14;
            this.pnlWidth.Visible = false;
            // 
            // frmPub_Message
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(797, 546);
            this.Controls.Add(this.pnlWidth);
            this.Controls.Add(this.picftpTopBar);
            this.Controls.Add(this.picCloseIcon0);
            this.Controls.Add(this.picCloseIcon);
            this.Controls.Add(this.pnlFile);
            this.Controls.Add(this.pic);
            this.Controls.Add(this.rtxSend);
            this.Controls.Add(this.rtxRec);
            this.Controls.Add(this.llbScreen);
            this.Controls.Add(this.llbSendFile);
            this.Controls.Add(this.llbMsgLog);
            this.Controls.Add(this.btnSend);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.picrightInA);
            this.Controls.Add(this.picleftInA);
            this.Controls.Add(this.picrightA);
            this.Controls.Add(this.picleftA);
            this.KeyPreview = true;
            this.Name = "frmPub_Message";
            this.StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultLocation;
            this.Text = "toUser";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmPub_Message_FormClosing);
            this.Load += new System.EventHandler(this.frmPub_Message_Load);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmPub_Message_KeyDown);
            ((System.ComponentModel.ISupportInitialize)(this.pic)).EndInit();
            this.ContextMenu.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.picleftA)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picrightA)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picleftInA)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picrightInA)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picCloseIcon)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picCloseIcon0)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picftpTopBar)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button btnClose;
        private System.Windows.Forms.Button btnSend;
        private System.Windows.Forms.LinkLabel llbMsgLog;
        private System.Windows.Forms.LinkLabel llbSendFile;
        private System.Windows.Forms.LinkLabel llbScreen;
        private System.Windows.Forms.RichTextBox rtxRec;
        private System.Windows.Forms.RichTextBox rtxSend;
        private System.Windows.Forms.PictureBox pic;
        private System.Windows.Forms.Panel pnlFile;
        private System.Windows.Forms.PictureBox picleftA;
        private System.Windows.Forms.PictureBox picrightA;
        private System.Windows.Forms.PictureBox picleftInA;
        private System.Windows.Forms.PictureBox picrightInA;
        private System.Windows.Forms.PictureBox picCloseIcon;
        private System.Windows.Forms.PictureBox picCloseIcon0;
        private System.Windows.Forms.PictureBox picftpTopBar;
        private System.Windows.Forms.Panel pnlWidth;
        internal System.Windows.Forms.ContextMenuStrip ContextMenu;
        internal System.Windows.Forms.ToolStripMenuItem mForward;
    }
}
