namespace PELLEVIA
{
    partial class frmPub_Main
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

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPub_Main));
            this.imageTreeList = new System.Windows.Forms.ImageList(this.components);
            this.popOperate = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.mPopSend = new System.Windows.Forms.ToolStripMenuItem();
            this.mPopDelContact = new System.Windows.Forms.ToolStripMenuItem();
            this.mPopMove2Grp = new System.Windows.Forms.ToolStripMenuItem();
            this.mPopDelGrp = new System.Windows.Forms.ToolStripMenuItem();
            this.mPopReLogin = new System.Windows.Forms.ToolStripMenuItem();
            this.popMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.mPopShowOfflineContacts = new System.Windows.Forms.ToolStripMenuItem();
            this.mPopAddContacts = new System.Windows.Forms.ToolStripMenuItem();
            this.mPopCreateGroup = new System.Windows.Forms.ToolStripMenuItem();
            this.contextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.mPopContactUs = new System.Windows.Forms.ToolStripMenuItem();
            this.mPopAbout = new System.Windows.Forms.ToolStripMenuItem();
            this.notifyIcon1 = new System.Windows.Forms.NotifyIcon(this.components);
            this.ContextMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.FrmClose = new System.Windows.Forms.ToolStripMenuItem();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.llbMsgLog = new System.Windows.Forms.LinkLabel();
            this.llbContact = new System.Windows.Forms.LinkLabel();
            this.tv = new Ocx11.MyTree();
            this.panel2 = new System.Windows.Forms.Panel();
            this.panel1 = new System.Windows.Forms.Panel();
            this.llbHelp = new System.Windows.Forms.LinkLabel();
            this.lblSp = new System.Windows.Forms.Label();
            this.llbUser = new System.Windows.Forms.LinkLabel();
            this.llbSetting = new System.Windows.Forms.LinkLabel();
            this.popOperate.SuspendLayout();
            this.popMenu.SuspendLayout();
            this.contextMenuStrip1.SuspendLayout();
            this.ContextMenu.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // imageTreeList
            // 
            this.imageTreeList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageTreeList.ImageStream")));
            this.imageTreeList.TransparentColor = System.Drawing.Color.Transparent;
            this.imageTreeList.Images.SetKeyName(0, "offline");
            this.imageTreeList.Images.SetKeyName(1, "online");
            this.imageTreeList.Images.SetKeyName(2, "down");
            this.imageTreeList.Images.SetKeyName(3, "right");
            // 
            // popOperate
            // 
            this.popOperate.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mPopSend,
            this.mPopDelContact,
            this.mPopMove2Grp,
            this.mPopDelGrp,
            this.mPopReLogin});
            this.popOperate.Name = "popOperate";
            this.popOperate.Size = new System.Drawing.Size(137, 114);
            // 
            // mPopSend
            // 
            this.mPopSend.Name = "mPopSend";
            this.mPopSend.Size = new System.Drawing.Size(136, 22);
            this.mPopSend.Tag = "317";
            this.mPopSend.Text = "发送";
            this.mPopSend.Click += new System.EventHandler(this.mPopSend_Click);
            // 
            // mPopDelContact
            // 
            this.mPopDelContact.Name = "mPopDelContact";
            this.mPopDelContact.Size = new System.Drawing.Size(136, 22);
            this.mPopDelContact.Tag = "318";
            this.mPopDelContact.Text = "删除联系人";
            this.mPopDelContact.Click += new System.EventHandler(this.mPopDelContact_Click);
            // 
            // mPopMove2Grp
            // 
            this.mPopMove2Grp.Name = "mPopMove2Grp";
            this.mPopMove2Grp.Size = new System.Drawing.Size(136, 22);
            this.mPopMove2Grp.Tag = "375";
            this.mPopMove2Grp.Text = "移动到组";
            // 
            // mPopDelGrp
            // 
            this.mPopDelGrp.Name = "mPopDelGrp";
            this.mPopDelGrp.Size = new System.Drawing.Size(136, 22);
            this.mPopDelGrp.Tag = "319";
            this.mPopDelGrp.Text = "删除组";
            this.mPopDelGrp.Click += new System.EventHandler(this.mPopDelGrp_Click);
            // 
            // mPopReLogin
            // 
            this.mPopReLogin.Name = "mPopReLogin";
            this.mPopReLogin.Size = new System.Drawing.Size(136, 22);
            this.mPopReLogin.Tag = "376";
            this.mPopReLogin.Text = "重新登录";
            this.mPopReLogin.Click += new System.EventHandler(this.mPopReLogin_Click);
            // 
            // popMenu
            // 
            this.popMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mPopShowOfflineContacts,
            this.mPopAddContacts,
            this.mPopCreateGroup});
            this.popMenu.Name = "popMenu";
            this.popMenu.Size = new System.Drawing.Size(161, 70);
            // 
            // mPopShowOfflineContacts
            // 
            this.mPopShowOfflineContacts.Checked = true;
            this.mPopShowOfflineContacts.CheckState = System.Windows.Forms.CheckState.Checked;
            this.mPopShowOfflineContacts.Name = "mPopShowOfflineContacts";
            this.mPopShowOfflineContacts.Size = new System.Drawing.Size(160, 22);
            this.mPopShowOfflineContacts.Tag = "322";
            this.mPopShowOfflineContacts.Text = "显示离线联系人";
            this.mPopShowOfflineContacts.Click += new System.EventHandler(this.mPopShowOfflineContacts_Click);
            // 
            // mPopAddContacts
            // 
            this.mPopAddContacts.Name = "mPopAddContacts";
            this.mPopAddContacts.Size = new System.Drawing.Size(160, 22);
            this.mPopAddContacts.Tag = "323";
            this.mPopAddContacts.Text = "添加联系人";
            this.mPopAddContacts.Click += new System.EventHandler(this.添加联系人ToolStripMenuItem_Click);
            // 
            // mPopCreateGroup
            // 
            this.mPopCreateGroup.Name = "mPopCreateGroup";
            this.mPopCreateGroup.Size = new System.Drawing.Size(160, 22);
            this.mPopCreateGroup.Tag = "324";
            this.mPopCreateGroup.Text = "创建组";
            this.mPopCreateGroup.Click += new System.EventHandler(this.创建分组ToolStripMenuItem_Click);
            // 
            // contextMenuStrip1
            // 
            this.contextMenuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mPopContactUs,
            this.mPopAbout});
            this.contextMenuStrip1.Name = "contextMenuStrip1";
            this.contextMenuStrip1.Size = new System.Drawing.Size(137, 48);
            // 
            // mPopContactUs
            // 
            this.mPopContactUs.Name = "mPopContactUs";
            this.mPopContactUs.Size = new System.Drawing.Size(136, 22);
            this.mPopContactUs.Tag = "371";
            this.mPopContactUs.Text = "联系我们";
            this.mPopContactUs.Click += new System.EventHandler(this.联系我们ToolStripMenuItem_Click);
            // 
            // mPopAbout
            // 
            this.mPopAbout.Name = "mPopAbout";
            this.mPopAbout.Size = new System.Drawing.Size(136, 22);
            this.mPopAbout.Tag = "372";
            this.mPopAbout.Text = "关于eTALK";
            this.mPopAbout.Click += new System.EventHandler(this.关于eTALKToolStripMenuItem_Click);
            // 
            // notifyIcon1
            // 
            this.notifyIcon1.Icon = ((System.Drawing.Icon)(resources.GetObject("nfyHiden.Icon")));
            this.notifyIcon1.Text = "GARROVEL";
            this.notifyIcon1.DoubleClick += new System.EventHandler(this.notifyIcon1_DoubleClick);
            this.notifyIcon1.MouseClick += new System.Windows.Forms.MouseEventHandler(this.notifyIcon1_MouseClick);
            // 
            // ContextMenu
            // 
            this.ContextMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.FrmClose});
            this.ContextMenu.Name = "ContextMenu";
            this.ContextMenu.Size = new System.Drawing.Size(153, 48);
            // 
            // FrmClose
            // 
            this.FrmClose.Name = "FrmClose";
            this.FrmClose.Size = new System.Drawing.Size(152, 22);
            this.FrmClose.Tag = "R418";
            this.FrmClose.Text = "退出";
            this.FrmClose.Click += new System.EventHandler(this.mFrmClose_Click);
            // 
            // pictureBox2
            // 
            this.pictureBox2.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox2.Image")));
            this.pictureBox2.Location = new System.Drawing.Point(118, 526);
            this.pictureBox2.Name = "pictureBox2";
            this.pictureBox2.Size = new System.Drawing.Size(16, 16);
            this.pictureBox2.TabIndex = 12;
            this.pictureBox2.TabStop = false;
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
            this.pictureBox1.Location = new System.Drawing.Point(6, 526);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(16, 16);
            this.pictureBox1.TabIndex = 11;
            this.pictureBox1.TabStop = false;
            // 
            // llbMsgLog
            // 
            this.llbMsgLog.AutoSize = true;
            this.llbMsgLog.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.llbMsgLog.Location = new System.Drawing.Point(140, 528);
            this.llbMsgLog.Name = "llbMsgLog";
            this.llbMsgLog.Size = new System.Drawing.Size(53, 12);
            this.llbMsgLog.TabIndex = 9;
            this.llbMsgLog.TabStop = true;
            this.llbMsgLog.Tag = "325";
            this.llbMsgLog.Text = "消息记录";
            this.llbMsgLog.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbMsgLog_LinkClicked);
            // 
            // llbContact
            // 
            this.llbContact.AutoSize = true;
            this.llbContact.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.llbContact.Location = new System.Drawing.Point(28, 528);
            this.llbContact.Name = "llbContact";
            this.llbContact.Size = new System.Drawing.Size(65, 12);
            this.llbContact.TabIndex = 9;
            this.llbContact.TabStop = true;
            this.llbContact.Tag = "316";
            this.llbContact.Text = "联系人管理";
            this.llbContact.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbContact_LinkClicked);
            // 
            // tv
            // 
            this.tv.Font = new System.Drawing.Font("微软雅黑", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(134)));
            this.tv.FullRowSelect = true;
            this.tv.HideSelection = false;
            this.tv.HotTracking = true;
            this.tv.ImageIndex = 0;
            this.tv.ImageList = this.imageTreeList;
            this.tv.ItemHeight = 16;
            this.tv.LeafOnly = false;
            this.tv.Location = new System.Drawing.Point(6, 73);
            this.tv.MultiSelect = false;
            this.tv.Name = "tv";
            this.tv.SelectedImageIndex = 0;
            this.tv.ShowLines = false;
            this.tv.Size = new System.Drawing.Size(283, 447);
            this.tv.TabIndex = 10;
            this.tv.AfterCollapse += new System.Windows.Forms.TreeViewEventHandler(this.tv_AfterCollapse);
            this.tv.AfterExpand += new System.Windows.Forms.TreeViewEventHandler(this.tv_AfterExpand);
            this.tv.NodeMouseClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(this.tv_NodeMouseClick);
            this.tv.NodeMouseDoubleClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(this.tv_NodeMouseDoubleClick);
            // 
            // panel2
            // 
            this.panel2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(64)))), ((int)(((byte)(0)))));
            this.panel2.Location = new System.Drawing.Point(0, 61);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(294, 6);
            this.panel2.TabIndex = 9;
            // 
            // panel1
            // 
            this.panel1.BackColor = System.Drawing.Color.White;
            this.panel1.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("panel1.BackgroundImage")));
            this.panel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.panel1.Controls.Add(this.llbHelp);
            this.panel1.Controls.Add(this.lblSp);
            this.panel1.Controls.Add(this.llbUser);
            this.panel1.Controls.Add(this.llbSetting);
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(294, 59);
            this.panel1.TabIndex = 0;
            // 
            // llbHelp
            // 
            this.llbHelp.AutoSize = true;
            this.llbHelp.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.llbHelp.Location = new System.Drawing.Point(260, 9);
            this.llbHelp.Name = "llbHelp";
            this.llbHelp.Size = new System.Drawing.Size(29, 12);
            this.llbHelp.TabIndex = 9;
            this.llbHelp.TabStop = true;
            this.llbHelp.Tag = "305";
            this.llbHelp.Text = "帮助";
            this.llbHelp.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbHelp_LinkClicked);
            // 
            // lblSp
            // 
            this.lblSp.AutoSize = true;
            this.lblSp.Location = new System.Drawing.Point(243, 9);
            this.lblSp.Name = "lblSp";
            this.lblSp.Size = new System.Drawing.Size(11, 12);
            this.lblSp.TabIndex = 7;
            this.lblSp.Text = "|";
            // 
            // llbUser
            // 
            this.llbUser.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.llbUser.Location = new System.Drawing.Point(144, 40);
            this.llbUser.Name = "llbUser";
            this.llbUser.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.llbUser.Size = new System.Drawing.Size(145, 18);
            this.llbUser.TabIndex = 8;
            this.llbUser.TabStop = true;
            this.llbUser.Text = "Admin（在线）";
            this.llbUser.TextAlign = System.Drawing.ContentAlignment.TopRight;
            this.llbUser.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbUser_LinkClicked);
            // 
            // llbSetting
            // 
            this.llbSetting.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.llbSetting.Location = new System.Drawing.Point(164, 9);
            this.llbSetting.Name = "llbSetting";
            this.llbSetting.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.llbSetting.Size = new System.Drawing.Size(73, 15);
            this.llbSetting.TabIndex = 8;
            this.llbSetting.TabStop = true;
            this.llbSetting.Tag = "304";
            this.llbSetting.Text = "设置";
            this.llbSetting.TextAlign = System.Drawing.ContentAlignment.TopRight;
            this.llbSetting.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbSetting_LinkClicked);
            // 
            // frmPub_Main
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.ClientSize = new System.Drawing.Size(295, 554);
            this.Controls.Add(this.pictureBox2);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.llbMsgLog);
            this.Controls.Add(this.llbContact);
            this.Controls.Add(this.tv);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.panel1);
            this.Name = "frmPub_Main";
            this.Tag = "314";
            this.Text = "勤哲eTALK";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmPub_Main_FormClosing);
            this.Load += new System.EventHandler(this.frmPub_Main_Load);
            this.popOperate.ResumeLayout(false);
            this.popMenu.ResumeLayout(false);
            this.contextMenuStrip1.ResumeLayout(false);
            this.ContextMenu.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.LinkLabel llbHelp;
        private System.Windows.Forms.Label lblSp;
        private System.Windows.Forms.LinkLabel llbSetting;
        private System.Windows.Forms.LinkLabel llbUser;
        private System.Windows.Forms.Panel panel2;
        private Ocx11.MyTree tv;
        private System.Windows.Forms.LinkLabel llbContact;
        private System.Windows.Forms.LinkLabel llbMsgLog;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.PictureBox pictureBox2;
        private System.Windows.Forms.ContextMenuStrip popMenu;
        private System.Windows.Forms.ToolStripMenuItem mPopShowOfflineContacts;
        private System.Windows.Forms.ToolStripMenuItem mPopAddContacts;
        private System.Windows.Forms.ContextMenuStrip contextMenuStrip1;
        private System.Windows.Forms.ToolStripMenuItem mPopContactUs;
        private System.Windows.Forms.ToolStripMenuItem mPopAbout;
        private System.Windows.Forms.ToolStripMenuItem mPopCreateGroup;
        private System.Windows.Forms.ContextMenuStrip popOperate;
        private System.Windows.Forms.ToolStripMenuItem mPopSend;
        private System.Windows.Forms.ToolStripMenuItem mPopDelContact;
        private System.Windows.Forms.ToolStripMenuItem mPopMove2Grp;
        private System.Windows.Forms.ToolStripMenuItem mPopDelGrp;
        private System.Windows.Forms.ToolStripMenuItem mPopReLogin;
        private System.Windows.Forms.ImageList imageTreeList;
        internal System.Windows.Forms.NotifyIcon notifyIcon1;
        internal System.Windows.Forms.ContextMenuStrip ContextMenu;
        internal System.Windows.Forms.ToolStripMenuItem FrmClose;
    }
}
