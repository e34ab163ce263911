/*
 * Shows incoming notifications in a read-only rich text box and flashes the window for each one.
 * For the three contact source types, ShowMsg looks up a work item through a repository that is
 * connected on Load. It appends the receive time, name, sender, send date, body and deadline, and
 * keeps the work item's ids for the Open button. For the BOREQCLIENT and BOMSG types it appends
 * the message body. Every message that gets past the lookup ends with a separator line. Open
 * passes the stored ids, the global connection and the login to ESClientAuto.Connect.DealWi, and
 * both buttons clear Global.g_frmIMShow before closing.
 */
namespace PELLEVIA
{
	using System;
	using System.ComponentModel;
	using System.Runtime.InteropServices;
	using System.Windows.Forms;

	public class frmPub_IMShow : baseForm
	{
		/// <summary>
		/// FlashWindow with bInvert true toggles the window's caption highlight once.
		/// </summary>
		[DllImport("User32.dll", EntryPoint = "FlashWindow", CharSet = CharSet.Unicode)]
		private static extern void FlashWindow(IntPtr hwnd, bool bInvert);
		
		private cWorkItemRepo _workItemRepo;
		/// <summary>
		/// Set to true when a contact message resolves and never reset, so Open stays enabled for
		/// later messages. _rcId and _wiId hold the most recently resolved work item.
		/// </summary>
		private bool _canOpen;
		private string _rcId;
		private string _wiId;
		
		public frmPub_IMShow()
		{
			InitializeComponent();
			_workItemRepo = new cWorkItemRepo();
			_rcId = "";
			_wiId = "";
		}
		
		private void frmPub_IMShow_Load(System.Object o, System.EventArgs u)
		{
			_workItemRepo.Connect(Global.g_connState, "", "");
			// Open starts disabled until ShowMsg resolves a work item.
			cmdOpen.Enabled = false;
		}
		
		public void ShowMsg(cMsgInfoNew mi)
		{
			// The receive time shown is the local time at display, not a time taken from the
			// message.
			System.DateTime o = System.DateTime.Now;
			switch (mi.MsgInfo.SourceType) {
				case CESEnum_ImQSourceType.Pub_CESEnum_ImQSourceType_ESCONTACTSALL:
				case CESEnum_ImQSourceType.Pub_CESEnum_ImQSourceType_ESCONTACTSBRANCH:
				case CESEnum_ImQSourceType.Pub_CESEnum_ImQSourceType_ESCONTACTSUSER:
					{
						cWorkItem u = _workItemRepo.GetOne(mi.MsgInfo.SourceId);
						// For an unknown work item, ShowMsg returns before the separator, the
						// button update and the flash, so nothing is shown.
						if (u == null)
						{
							return;
						}
						rtbMsg.AppendText(ResourceControl.LoadResString("UP_RECDATE_S|メール受信時", "受信日時：") + o.ToString("yyyy年M月d日 H時mm分"));
						rtbMsg.AppendText(Environment.NewLine);
						rtbMsg.AppendText(ResourceControl.LoadResString("UP_WINAME_S|メール対象時", "処理名：") + u.TName);
						rtbMsg.AppendText(Environment.NewLine);
						rtbMsg.AppendText(ResourceControl.LoadResString("UP_MAILUSERNAME_S|メール受信時", "発信者：") + u.CreByName);
						rtbMsg.AppendText(Environment.NewLine);
						rtbMsg.AppendText(ResourceControl.LoadResString("UP_MAILSENDDAY_S|メール受信時", "発信日時：") + u.CreDate.ToString("yyyy年M月d日 H時mm分"));
						rtbMsg.AppendText(Environment.NewLine);
						rtbMsg.AppendText(ResourceControl.LoadResString("UP_METIONHONBUN_S|メール受信時", "本文：") + u.RemindText);
						rtbMsg.AppendText(Environment.NewLine);
						// A DlDate in year 1 (the DateTime default) is shown as the no-deadline
						// text instead of a date.
						var date = (u.DlDate.Year == 1) ? ResourceControl.LoadResString("UP_NOEXPIRATION|メール受信時", "期限なし") : u.DlDate.ToString("yyyy年M月d日 H時mm分");
						rtbMsg.AppendText(ResourceControl.LoadResString("UP_LIMIT_S|メール受信時", "期限：") + date);
						rtbMsg.AppendText(Environment.NewLine);
						_rcId = u.RcId;
						_wiId = u.WiId;
						_canOpen = true;
						break;
					}
				case CESEnum_ImQSourceType.Pub_CESEnum_ImQSourceType_BOREQCLIENT:
				case CESEnum_ImQSourceType.Pub_CESEnum_ImQSourceType_BOMSG:
					rtbMsg.AppendText(mi.MsgInfo.Body);
					rtbMsg.AppendText(Environment.NewLine);
					break;
			}
			rtbMsg.AppendText("************************************");
			rtbMsg.AppendText(Environment.NewLine);
			cmdOpen.Enabled = _canOpen;
			FlashWindow(this.Handle, true);
		}
		
		private void cmdClose_Click(System.Object o, System.EventArgs u)
		{
			Global.g_frmIMShow = null;
			this.Close();
		}
		
		private void cmdOpen_Click(System.Object o, System.EventArgs u)
		{
			try
			{
				ESClientAuto.Connect v = new ESClientAuto.Connect();
				v.DealWi(Global.g_connState.server, Global.g_connState.port, Global.g_connState.db, Global.g_user.Login, Global.g_pwd, _rcId, _wiId);
			}
			catch
			{
			}
			Global.g_frmIMShow = null;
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
			rtbMsg = new System.Windows.Forms.RichTextBox();
			cmdOpen = new System.Windows.Forms.Button();
			cmdClose = new System.Windows.Forms.Button();
			SuspendLayout();
			// rtbMsg
			rtbMsg.Location = new System.Drawing.Point(12, 12);
			rtbMsg.Name = "rtbMsg";
			rtbMsg.ReadOnly = true;
			rtbMsg.Size = new System.Drawing.Size(389, 188);
			rtbMsg.TabIndex = 0;
			rtbMsg.Text = "";
			// cmdOpen
			cmdOpen.Location = new System.Drawing.Point(326, 213);
			cmdOpen.Name = "cmdOpen";
			cmdOpen.Size = new System.Drawing.Size(75, 23);
			cmdOpen.TabIndex = 1;
			cmdOpen.Tag = "UP_OPEN_DETAIL_WORK_RECV|メール受信時";
			cmdOpen.Text = "開く";
			cmdOpen.UseVisualStyleBackColor = true;
			cmdOpen.Click += new System.EventHandler(cmdOpen_Click);
			// cmdClose
			cmdClose.Location = new System.Drawing.Point(245, 213);
			cmdClose.Name = "cmdClose";
			cmdClose.Size = new System.Drawing.Size(75, 23);
			cmdClose.TabIndex = 2;
			cmdClose.Tag = "UP_CMD_CLOSE|メール受信時";
			cmdClose.Text = "閉じる";
			cmdClose.UseVisualStyleBackColor = true;
			cmdClose.Click += new System.EventHandler(cmdClose_Click);
			// frmPub_IMShow
			AutoScaleDimensions = new System.Drawing.SizeF(6.0F, 12.0F);
			AutoScaleMode = AutoScaleMode.Font;
			ClientSize = new System.Drawing.Size(413, 248);
			Controls.Add(cmdClose);
			Controls.Add(cmdOpen);
			Controls.Add(rtbMsg);
			Name = "frmPub_IMShow";
			Tag = "UP_FRM_SHOW_YRBOX_TITLE|メール受信時";
			Text = "メール通知";
			Load += new System.EventHandler(frmPub_IMShow_Load);
			ResumeLayout(false);
		}
		
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.RichTextBox rtbMsg;
		private System.Windows.Forms.Button cmdOpen;
		private System.Windows.Forms.Button cmdClose;
	}

}
