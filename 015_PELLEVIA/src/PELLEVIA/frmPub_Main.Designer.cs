namespace PELLEVIA
{
	partial class frmPub_Main
	{
		private System.ComponentModel.IContainer components = null;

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
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPub_Main));
			this.pnlTop = new System.Windows.Forms.Panel();
			this.lbMenu = new System.Windows.Forms.LinkLabel();
			this.lbSeparator = new System.Windows.Forms.Label();
			this.lbDispName = new System.Windows.Forms.LinkLabel();
			this.linkLbSetting = new System.Windows.Forms.LinkLabel();
			this.pnlLine = new System.Windows.Forms.Panel();
			this.trvNames = new Ocx11.MyTree();
			this.imgList = new System.Windows.Forms.ImageList(this.components);
			this.ctxMnuTyp = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.SendMsg = new System.Windows.Forms.ToolStripMenuItem();
			this.mSgLOg = new System.Windows.Forms.ToolStripMenuItem();
			this.itmGroup = new System.Windows.Forms.ToolStripMenuItem();
			this.deleteContactMng4 = new System.Windows.Forms.ToolStripMenuItem();
			this.logoutMnuItm = new System.Windows.Forms.ToolStripMenuItem();
			this.linkLbHelp = new System.Windows.Forms.LinkLabel();
			this.lb8 = new System.Windows.Forms.LinkLabel();
			this.picHelp = new System.Windows.Forms.PictureBox();
			this.picLog = new System.Windows.Forms.PictureBox();
			this.ctxMenuHelp = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.itmOffline = new System.Windows.Forms.ToolStripMenuItem();
			this.itmFind = new System.Windows.Forms.ToolStripMenuItem();
			this.itmNewGrp = new System.Windows.Forms.ToolStripMenuItem();
			this.ctxMenuSetting = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.itmContactUs = new System.Windows.Forms.ToolStripMenuItem();
			this.itmAbout = new System.Windows.Forms.ToolStripMenuItem();
			this.pnlTop.SuspendLayout();
			this.ctxMnuTyp.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.picHelp)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.picLog)).BeginInit();
			this.ctxMenuHelp.SuspendLayout();
			this.ctxMenuSetting.SuspendLayout();
			this.SuspendLayout();
			// 
			// pnlTop
			// 
			this.pnlTop.BackColor = System.Drawing.Color.White;
			this.pnlTop.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pnlTop.BackgroundImage")));
			this.pnlTop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
			this.pnlTop.Controls.Add(this.lbMenu);
			this.pnlTop.Controls.Add(this.lbSeparator);
			this.pnlTop.Controls.Add(this.lbDispName);
			this.pnlTop.Controls.Add(this.linkLbSetting);
			this.pnlTop.Location = new System.Drawing.Point(0, 0);
			this.pnlTop.Name = "pnlTop";
			this.pnlTop.Size = new System.Drawing.Size(294, 59);
			this.pnlTop.TabIndex = 0;
			// 
			// lbMenu
			// 
			this.lbMenu.AutoSize = true;
			this.lbMenu.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
			this.lbMenu.Location = new System.Drawing.Point(260, 9);
			this.lbMenu.Name = "lbMenu";
			this.lbMenu.Size = new System.Drawing.Size(29, 12);
			this.lbMenu.TabIndex = 9;
			this.lbMenu.TabStop = true;
			this.lbMenu.Text = "帮助";
			this.lbMenu.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.LbMenuLinkClicked);
			// 
			// lbSeparator
			// 
			this.lbSeparator.AutoSize = true;
			this.lbSeparator.Location = new System.Drawing.Point(243, 9);
			this.lbSeparator.Name = "lbSeparator";
			this.lbSeparator.Size = new System.Drawing.Size(11, 12);
			this.lbSeparator.TabIndex = 7;
			this.lbSeparator.Text = "|";
			// 
			// lbDispName
			// 
			this.lbDispName.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
			this.lbDispName.Location = new System.Drawing.Point(144, 40);
			this.lbDispName.Name = "lbDispName";
			this.lbDispName.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.lbDispName.Size = new System.Drawing.Size(145, 18);
			this.lbDispName.TabIndex = 8;
			this.lbDispName.TabStop = true;
			this.lbDispName.Text = "用户";
			this.lbDispName.TextAlign = System.Drawing.ContentAlignment.TopRight;
			this.lbDispName.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lblMyselfLinkClicked);
			// 
			// linkLbSetting
			// 
			this.linkLbSetting.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
			this.linkLbSetting.Location = new System.Drawing.Point(164, 9);
			this.linkLbSetting.Name = "linkLbSetting";
			this.linkLbSetting.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.linkLbSetting.Size = new System.Drawing.Size(73, 15);
			this.linkLbSetting.TabIndex = 8;
			this.linkLbSetting.TabStop = true;
			this.linkLbSetting.Text = "设置";
			this.linkLbSetting.TextAlign = System.Drawing.ContentAlignment.TopRight;
			this.linkLbSetting.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.LinkLbSettingLinkClicked);
			// 
			// pnlLine
			// 
			this.pnlLine.BackColor = System.Drawing.Color.FromArgb(192, 64, 0);
			this.pnlLine.Location = new System.Drawing.Point(0, 61);
			this.pnlLine.Name = "pnlLine";
			this.pnlLine.Size = new System.Drawing.Size(294, 6);
			this.pnlLine.TabIndex = 9;
			// 
			// trvNames
			// 
			this.trvNames.HideSelection = false;
			this.trvNames.ImageIndex = 0;
			this.trvNames.ImageList = this.imgList;
			this.trvNames.ItemHeight = 16;
			this.trvNames.LeafOnly = false;
			this.trvNames.Location = new System.Drawing.Point(6, 73);
			this.trvNames.MultiSelect = false;
			this.trvNames.Name = "trvNames";
			this.trvNames.SelectedImageIndex = 0;
			this.trvNames.Size = new System.Drawing.Size(283, 447);
			this.trvNames.TabIndex = 10;
			this.trvNames.AfterCollapse += new System.Windows.Forms.TreeViewEventHandler(this.TrvNamesAfterCollapse);
			this.trvNames.AfterExpand += new System.Windows.Forms.TreeViewEventHandler(this.TrvNamesAfterExpand);
			this.trvNames.NodeMouseClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(this.trvNamesNodeMouseClick);
			this.trvNames.NodeMouseDoubleClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(this.TrvNamesNodeMouseDClick);
			// 
			// imgList
			// 
			this.imgList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imgList.ImageStream")));
			this.imgList.TransparentColor = System.Drawing.Color.Transparent;
			this.imgList.Images.SetKeyName(0, "offline");
			this.imgList.Images.SetKeyName(1, "online");
			this.imgList.Images.SetKeyName(2, "openfolder");
			this.imgList.Images.SetKeyName(3, "folder");
			// 
			// ctxMnuTyp
			// 
			this.ctxMnuTyp.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.SendMsg,
			this.mSgLOg,
			this.itmGroup,
			this.deleteContactMng4,
			this.logoutMnuItm});
			this.ctxMnuTyp.Name = "ctxMnuTyp";
			this.ctxMnuTyp.Size = new System.Drawing.Size(137, 114);
			// 
			// SendMsg
			// 
			this.SendMsg.Name = "SendMsg";
			this.SendMsg.Size = new System.Drawing.Size(136, 22);
			this.SendMsg.Text = "发送消息";
			this.SendMsg.Click += new System.EventHandler(this.SendMsgClick);
			// 
			// mSgLOg
			// 
			this.mSgLOg.Name = "mSgLOg";
			this.mSgLOg.Size = new System.Drawing.Size(136, 22);
			this.mSgLOg.Text = "删除联系人";
			this.mSgLOg.Click += new System.EventHandler(this.deleteContactMsg);
			// 
			// itmGroup
			// 
			this.itmGroup.Name = "itmGroup";
			this.itmGroup.Size = new System.Drawing.Size(136, 22);
			this.itmGroup.Text = "移至组";
			// 
			// deleteContactMng4
			// 
			this.deleteContactMng4.Name = "deleteContactMng4";
			this.deleteContactMng4.Size = new System.Drawing.Size(136, 22);
			this.deleteContactMng4.Text = "删除组";
			this.deleteContactMng4.Click += new System.EventHandler(this.delGroupClick);
			// 
			// logoutMnuItm
			// 
			this.logoutMnuItm.Name = "logoutMnuItm";
			this.logoutMnuItm.Size = new System.Drawing.Size(136, 22);
			this.logoutMnuItm.Text = "重新登录";
			this.logoutMnuItm.Click += new System.EventHandler(this.ReLogin);
			// 
			// linkLbHelp
			// 
			this.linkLbHelp.AutoSize = true;
			this.linkLbHelp.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
			this.linkLbHelp.Location = new System.Drawing.Point(28, 528);
			this.linkLbHelp.Name = "linkLbHelp";
			this.linkLbHelp.Size = new System.Drawing.Size(65, 12);
			this.linkLbHelp.TabIndex = 9;
			this.linkLbHelp.TabStop = true;
			this.linkLbHelp.Text = "联系人管理";
			this.linkLbHelp.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.LinkLbHelpLinkClicked);
			// 
			// lb8
			// 
			this.lb8.AutoSize = true;
			this.lb8.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
			this.lb8.Location = new System.Drawing.Point(140, 528);
			this.lb8.Name = "lb8";
			this.lb8.Size = new System.Drawing.Size(53, 12);
			this.lb8.TabIndex = 9;
			this.lb8.TabStop = true;
			this.lb8.Text = "消息记录";
			this.lb8.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.Lb8LinkClicked);
			// 
			// picHelp
			// 
			this.picHelp.Image = ((System.Drawing.Image)(resources.GetObject("picHelp.Image")));
			this.picHelp.Location = new System.Drawing.Point(6, 526);
			this.picHelp.Name = "picHelp";
			this.picHelp.Size = new System.Drawing.Size(16, 16);
			this.picHelp.TabIndex = 11;
			this.picHelp.TabStop = false;
			// 
			// picLog
			// 
			this.picLog.Image = ((System.Drawing.Image)(resources.GetObject("picLog.Image")));
			this.picLog.Location = new System.Drawing.Point(118, 526);
			this.picLog.Name = "picLog";
			this.picLog.Size = new System.Drawing.Size(16, 16);
			this.picLog.TabIndex = 12;
			this.picLog.TabStop = false;
			// 
			// ctxMenuHelp
			// 
			this.ctxMenuHelp.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.itmOffline,
			this.itmFind,
			this.itmNewGrp});
			this.ctxMenuHelp.Name = "ctxMenuHelp";
			this.ctxMenuHelp.Size = new System.Drawing.Size(161, 70);
			// 
			// itmOffline
			// 
			this.itmOffline.Checked = true;
			this.itmOffline.CheckState = System.Windows.Forms.CheckState.Checked;
			this.itmOffline.Name = "itmOffline";
			this.itmOffline.Size = new System.Drawing.Size(160, 22);
			this.itmOffline.Text = "显示离线联系人";
			this.itmOffline.Click += new System.EventHandler(this.ToolStripMenuItemClick);
			// 
			// itmFind
			// 
			this.itmFind.Name = "itmFind";
			this.itmFind.Size = new System.Drawing.Size(160, 22);
			this.itmFind.Text = "查找联系人";
			this.itmFind.Click += new System.EventHandler(this.FindToolsStripMenuItemClick);
			// 
			// itmNewGrp
			// 
			this.itmNewGrp.Name = "itmNewGrp";
			this.itmNewGrp.Size = new System.Drawing.Size(160, 22);
			this.itmNewGrp.Text = "新建组";
			this.itmNewGrp.Click += new System.EventHandler(this.NewGrpToolStripMenuItemClick);
			// 
			// ctxMenuSetting
			// 
			this.ctxMenuSetting.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.itmContactUs,
			this.itmAbout});
			this.ctxMenuSetting.Name = "ctxMenuSetting";
			this.ctxMenuSetting.Size = new System.Drawing.Size(137, 48);
			// 
			// itmContactUs
			// 
			this.itmContactUs.Name = "itmContactUs";
			this.itmContactUs.Size = new System.Drawing.Size(136, 22);
			this.itmContactUs.Text = "联系我们";
			this.itmContactUs.Click += new System.EventHandler(this.ContactUsToolStripMenuItemClick);
			// 
			// itmAbout
			// 
			this.itmAbout.Name = "itmAbout";
			this.itmAbout.Size = new System.Drawing.Size(136, 22);
			this.itmAbout.Text = "关于";
			this.itmAbout.Click += new System.EventHandler(this.AboutUsLinkClicked);
			// 
			// frmPub_Main
			// 
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
			this.ClientSize = new System.Drawing.Size(295, 554);
			this.Controls.Add(this.picLog);
			this.Controls.Add(this.picHelp);
			this.Controls.Add(this.lb8);
			this.Controls.Add(this.linkLbHelp);
			this.Controls.Add(this.trvNames);
			this.Controls.Add(this.pnlLine);
			this.Controls.Add(this.pnlTop);
			this.Name = "frmPub_Main";
			this.Text = "即时通讯";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FrmMainFormClosing);
			this.Load += new System.EventHandler(this.FrmMainLoad);
			this.pnlTop.ResumeLayout(false);
			this.pnlTop.PerformLayout();
			this.ctxMnuTyp.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.picHelp)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.picLog)).EndInit();
			this.ctxMenuHelp.ResumeLayout(false);
			this.ctxMenuSetting.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		private System.Windows.Forms.Panel pnlTop;
		private System.Windows.Forms.LinkLabel lbMenu;
		private System.Windows.Forms.Label lbSeparator;
		private System.Windows.Forms.LinkLabel linkLbSetting;
		private System.Windows.Forms.LinkLabel lbDispName;
		private System.Windows.Forms.Panel pnlLine;
		private Ocx11.MyTree trvNames;
		private System.Windows.Forms.LinkLabel linkLbHelp;
		private System.Windows.Forms.LinkLabel lb8;
		private System.Windows.Forms.PictureBox picHelp;
		private System.Windows.Forms.PictureBox picLog;
		private System.Windows.Forms.ContextMenuStrip ctxMenuHelp;
		private System.Windows.Forms.ToolStripMenuItem itmOffline;
		private System.Windows.Forms.ToolStripMenuItem itmFind;
		private System.Windows.Forms.ContextMenuStrip ctxMenuSetting;
		private System.Windows.Forms.ToolStripMenuItem itmContactUs;
		private System.Windows.Forms.ToolStripMenuItem itmAbout;
		private System.Windows.Forms.ToolStripMenuItem itmNewGrp;
		private System.Windows.Forms.ContextMenuStrip ctxMnuTyp;
		private System.Windows.Forms.ToolStripMenuItem SendMsg;
		private System.Windows.Forms.ToolStripMenuItem mSgLOg;
		private System.Windows.Forms.ToolStripMenuItem itmGroup;
		private System.Windows.Forms.ToolStripMenuItem deleteContactMng4;
		private System.Windows.Forms.ToolStripMenuItem logoutMnuItm;
		private System.Windows.Forms.ImageList imgList;
	}
}
