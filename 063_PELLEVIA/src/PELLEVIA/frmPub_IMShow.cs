/*
 * Collects incoming messages in a read-only rich text box and flashes the window. Load connects a
 * cWorkItemRepo to the shared connection state. Each ShowMsg call then either looks up a work item
 * by the message's source id and writes its details, or writes the message body, and adds a
 * separator line. After a work item is shown the deal button is enabled and the latest item's ids
 * are kept. The cancel button clears the global form reference and closes the form.
 */
namespace PELLEVIA
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;

    public class frmPub_IMShow : baseForm
    {
        /// <summary>
        /// Set by the first work-item message and never cleared here, so btnDeal stays enabled from
        /// then on.
        /// </summary>
        private bool haveNoCompletedWorkItems;
        private cWorkItemRepo g_WorkItems = new cWorkItemRepo();
        /// <summary>
        /// Ids of the most recent work item shown; each later work-item message overwrites them.
        /// </summary>
        private string g_currentRcId = "";
        private string g_currenWiId = "";
        private IContainer components;
        private RichTextBox rtx;
        private Button btnDeal;
        private Button btnCancel;

        /// <summary>
        /// Win32 FlashWindow: with bInvert true, each call flips the caption once between its
        /// active and inactive look.
        /// </summary>
        [DllImport("User32.dll", CharSet = CharSet.Unicode)]
        private static extern void FlashWindow(IntPtr hwnd, bool bInvert);
        public frmPub_IMShow()
        {
            this.InitializeComponent();
        }

        private void frmPub_IMShow_Load(object sender, EventArgs e)
        {
            // Connects the repository that ShowMsg later queries for work items. The deal button
            // starts disabled until a work item is shown.
            this.g_WorkItems.Connect(Global.g_connState, "", "");
            this.btnDeal.Enabled = false;
        }

        public void ShowMsg(cMsgInfoNew mi)
        {
            DateTime dtCurrenttime = DateTime.Now;
            switch (mi.MsgInfo.SourceType)
            {
                case CESEnum_ImQSourceType.pddb:
                case CESEnum_ImQSourceType.pddb_check:
                case CESEnum_ImQSourceType.pddb_delegate:
                    // A null result returns here, so nothing is written, no separator is added and
                    // the window does not flash.
                    cWorkItem wi = this.g_WorkItems.GetOne(mi.MsgInfo.SourceId);
                    if (wi == null)
                    {
                        return;
                    }
                    this.rtx.AppendText(ResourceControl.LoadResString("379", "系统消息： ") + dtCurrenttime.ToString("yyyy-MM-dd HH:mm:ss"));
                    this.rtx.AppendText(Environment.NewLine);
                    this.rtx.AppendText(ResourceControl.LoadResString("380", "待办事宜： ") + wi.TName);
                    this.rtx.AppendText(Environment.NewLine);
                    this.rtx.AppendText(ResourceControl.LoadResString("381", "交办人： ") + wi.CreByName);
                    this.rtx.AppendText(Environment.NewLine);
                    this.rtx.AppendText(ResourceControl.LoadResString("382", "交办时间： ") + wi.CreDate.ToString("yyyy-MM-dd HH:mm:ss"));
                    this.rtx.AppendText(Environment.NewLine);
                    this.rtx.AppendText(ResourceControl.LoadResString("383", "说明： ") + wi.RemindText);
                    this.rtx.AppendText(Environment.NewLine);
                    // A deadline in year 1, the value of an unset DateTime, prints the no-deadline
                    // text instead of a date.
                    string dtLimitTime = wi.DlDate.Year == 1 ? ResourceControl.LoadResString("385", "无") : wi.DlDate.ToString("yyyy-MM-dd HH:mm:ss");
                    this.rtx.AppendText(ResourceControl.LoadResString("384", "截止时间： ") + dtLimitTime);
                    this.rtx.AppendText(Environment.NewLine);
                    g_currentRcId = wi.RcId;
                    g_currenWiId = wi.WiId;
                    haveNoCompletedWorkItems = true;
                    break;
                case CESEnum_ImQSourceType.users:
                case CESEnum_ImQSourceType.groups:
                case CESEnum_ImQSourceType.email:
                case CESEnum_ImQSourceType.email_undo:
                case CESEnum_ImQSourceType.email_reminder:
                    this.rtx.AppendText(mi.MsgInfo.Body);
                    this.rtx.AppendText(Environment.NewLine);
                    break;
                // Other source types write nothing of their own but still get the separator and
                // the flash below.
                default:
                    break;
            }
            this.rtx.AppendText("------------------------------");
            this.rtx.AppendText(Environment.NewLine);
            this.btnDeal.Enabled = this.haveNoCompletedWorkItems;
            FlashWindow(this.Handle, true);
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // The shared reference is cleared before closing, so code that reads
            // Global.g_frmIMShow afterwards finds null.
            Global.g_frmIMShow = null;
            Close();
        }

        private void btnDeal_Click(object sender, EventArgs e)
        {
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.rtx = new RichTextBox();
            this.btnDeal = new Button();
            this.btnCancel = new Button();

            base.SuspendLayout();

            this.rtx.Location = new Point(12, 12);
            this.rtx.Name = "rtx";
            this.rtx.ReadOnly = true;
            this.rtx.Size = new Size(0x185, 0xbc);
            this.rtx.TabIndex = 0;
            this.rtx.Text = "";

            this.btnDeal.Location = new Point(0x146, 0xd5);
            this.btnDeal.Name = "btnDeal";
            this.btnDeal.Size = new Size(0x4b, 0x17);
            this.btnDeal.TabIndex = 1;
            this.btnDeal.Tag = "346";
            this.btnDeal.Text = "现在办理";
            this.btnDeal.UseVisualStyleBackColor = true;
            this.btnDeal.Click += new EventHandler(this.btnDeal_Click);

            this.btnCancel.Location = new Point(0xf5, 0xd5);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(0x4b, 0x17);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Tag = "347";
            this.btnCancel.Text = "回头再说";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);

            base.AutoScaleDimensions = new SizeF(6f, 12f);
            base.AutoScaleMode = AutoScaleMode.Font;
            base.ClientSize = new Size(0x19d, 0xf8);
            base.Controls.Add(this.btnCancel);
            base.Controls.Add(this.btnDeal);
            base.Controls.Add(this.rtx);
            base.Name = "frmPub_IMShow";
            this.Tag = "345";
            this.Text = "待办事宜提醒";
            base.Load += new EventHandler(this.frmPub_IMShow_Load);
            base.ResumeLayout(false);
        }
    }
}
