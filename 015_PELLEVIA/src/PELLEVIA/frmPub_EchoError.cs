/*
 * A modal error dialog that shows an error number, a description and an optional source as the
 * window title. ShowAndReturn must store these values before ShowDialog runs, because Form_Load
 * reads them when the form opens. Load also builds the detail text once: the number and
 * description, then the connection mode, the program version and the OS, runtime, user and culture
 * facts. The Details button switches a flag that only changes the form's height. The short height
 * keeps the detail box mostly out of view, and the taller height shows it.
 */
using System;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

using System.Diagnostics;
using System.ComponentModel;
namespace PELLEVIA
{
	public class frmPub_EchoError : baseForm
	{
        /// <summary>
        /// These are filled by ShowAndReturn and read in Form_Load, which runs during ShowDialog.
        /// </summary>
        private int m_Number;
        private string m_strDesc;
        private string m_strSrc;
        /// <summary>
        /// Starts false, so the first Details click sets it to true and expands the form.
        /// </summary>
        private bool m_bDetailShown;
        private IContainer components = null;
		private Label Label1;
		private Label m_txtNumber;
		private Label Label2;
		private TextBox m_txtDesc;
		private Button m_cmdDetail;
		private Button m_cmdCancel;
		private Button m_cmdOK;
		private TextBox m_txtDetailInfo;


        [DebuggerNonUserCode()]
        public frmPub_EchoError() : base()
        {
            InitializeComponent();
            // Empty defaults keep the designer's "Error" title, because Form_Load replaces the
            // title only when the source is not empty.
            m_strDesc = "";
            m_strSrc = "";
        }

        private void Form_Load(object o, EventArgs u)
        {
            // Starts collapsed: the 220 pixel height overrides the designer's 444 client height,
            // so the detail box, whose top is at 193, is mostly cut off.
            HideDetail();
            m_txtNumber.Text = m_Number.ToString();
            m_txtDesc.Text = m_strDesc;
            if (!string.IsNullOrEmpty(m_strSrc))
            {
                this.Text = m_strSrc;
            }

            // The detail text is composed only here. Toggling Details later only resizes the form
            // and does not rebuild the text.
            m_txtDetailInfo.Text = getErrInfo() + System.Environment.NewLine + getEnvInfo();
        }

        private void m_cmdDetail_Click(object o, EventArgs u)
        {
            m_bDetailShown = !m_bDetailShown;
            // The button caption is reloaded from resources on each toggle, so it always names the
            // next action.
            ShowOrHidDetail();
        }

        private void ShowOrHidDetail()
        {
            if (m_bDetailShown)
            {
                m_cmdDetail.Text = ResourceControl.LoadResString(ResourceID.IDS_HIDE_DETAIL_ERROR_BTN);
                ShowDetail();
            }
            else
            {
                m_cmdDetail.Text = ResourceControl.LoadResString(ResourceID.IDS_SHOW_DETAIL_ERROR_BTN);
                HideDetail();
            }
        }

        private void m_cmdOK_Click(object o, EventArgs u)
        {
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void ShowDetail()
        {
            // The width stays at 480 in both states. A height of 490 fits the detail box, which
            // ends at 193 + 244 = 437.
            this.Width = 480;
            this.Height = 490;
        }

        private void HideDetail()
        {
            this.Width = 480;
            this.Height = 220;
        }

        [DebuggerStepThrough()]
        public DialogResult ShowAndReturn(Form parent, int number, string description, string source)
        {
            m_Number = number;
            m_strDesc = description;
            m_strSrc = source;
            // CenterParent has an effect because ShowDialog is given the parent form as its owner.
            this.StartPosition = FormStartPosition.CenterParent;
            return this.ShowDialog(parent);
        }

        private void cmdCancel_Click(object o, EventArgs u)
        {
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private string getErrInfo()
        {
            string strInfo;
            // With number 42 the text is the number label followed by "42", and then a line break.
            // The description line is built the same way.
            strInfo = ResourceControl.LoadResString(ResourceID.IDS_CE20_ERROR_NUMBER) + m_Number.ToString() + System.Environment.NewLine;
            strInfo += ResourceControl.LoadResString(ResourceID.IDS_CE20_ERROR_DESC) + m_strDesc + System.Environment.NewLine;
            return strInfo;
        }

        private string getEnvInfo()
        {
            // The order of the sections is fixed: connection, then engine version, then the OS
            // block. Each section adds its own line breaks.
            return getConnInfo() + getEngInfo("") + getOSInfo();
        }

        private string getConnInfo()
        {
            string strInfo = ResourceControl.LoadResString(ResourceID.IDS_CE20_ERROR_INFO_CONN) + System.Environment.NewLine;

            // Any nonzero isLocal value is reported as a local connection. Zero is reported as a
            // domain connection.
            if (Global.g_connState.isLocal != 0)
            {
                strInfo += ResourceControl.LoadResString(ResourceID.IDS_CE20_ERROR_INFO_CONN_LOCAL);
            }
            else
            {
                strInfo += ResourceControl.LoadResString(ResourceID.IDS_CE20_ERROR_INFO_CONN_DOMAIN);
            }
            return strInfo + System.Environment.NewLine;
        }

        private string getEngInfo(string title)
        {
            string info = System.Environment.NewLine + ResourceControl.LoadResString(ResourceID.IDS_CE20_ERROR_INFO_ENG) + Global.g_sVersion + System.Environment.NewLine;

            return info;
        }

        private string getOSInfo()
        {
            StringBuilder osInfo = new StringBuilder();
            // This leading empty line separates the OS block from the version line before it.
            osInfo.AppendLine("");
            osInfo.AppendLine(ResourceControl.LoadResString(ResourceID.IDS_CE20_ERROR_INFO_OS));
            osInfo.AppendLine(ResourceControl.LoadResString(ResourceID.IDS_CE20_ERROR_INFO_OSVER) + Environment.OSVersion.ToString());
            osInfo.AppendLine(ResourceControl.LoadResString(ResourceID.IDS_CE20_ERROR_INFO_CLRVER) + Environment.Version.ToString());
            osInfo.AppendLine(ResourceControl.LoadResString(ResourceID.IDS_CE20_ERROR_INFO_USRNAME) + Environment.UserName);
            osInfo.AppendLine(ResourceControl.LoadResString(ResourceID.IDS_CE20_ERROR_INFO_REGION) + Application.CurrentCulture.Name);
            // These two lines show the culture's long date and time format patterns, not the
            // current date or time.
            osInfo.AppendLine(ResourceControl.LoadResString(ResourceID.IDS_CE20_ERROR_INFO_DATE) + Application.CurrentCulture.DateTimeFormat.LongDatePattern);
            osInfo.AppendLine(ResourceControl.LoadResString(ResourceID.IDS_CE20_ERROR_INFO_TITLE) + Application.CurrentCulture.DateTimeFormat.LongTimePattern);
            return osInfo.ToString();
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
            this.Label1 = new Label();
            this.m_txtNumber = new Label();
            this.Label2 = new Label();
            this.m_txtDesc = new TextBox();
            this.m_cmdDetail = new Button();
            this.m_cmdOK = new Button();
            this.m_cmdCancel = new Button();
            this.m_txtDetailInfo = new TextBox();
            this.SuspendLayout();
            // 
            // Label1
            // 
            this.Label1.AutoSize = true;
            this.Label1.Location = new Point(12, 13);
            this.Label1.Name = "Label1";
            this.Label1.Size = new Size(65, 12);
            this.Label1.TabIndex = 0;
            this.Label1.Tag = "IDS_LBL_ERROR_NUMBER";
            this.Label1.Text = "Error number:";
            // 
            // m_txtNumber
            // 
            this.m_txtNumber.Location = new Point(97, 13);
            this.m_txtNumber.Name = "m_txtNumber";
            this.m_txtNumber.Size = new Size(99, 24);
            this.m_txtNumber.TabIndex = 1;
            // 
            // Label2
            // 
            this.Label2.AutoSize = true;
            this.Label2.Location = new Point(12, 37);
            this.Label2.Name = "Label2";
            this.Label2.Size = new Size(53, 12);
            this.Label2.TabIndex = 2;
            this.Label2.Tag = "IDS_LBL_ERROR_DESC";
            this.Label2.Text = "Description:";
            // 
            // m_txtDesc
            // 
            this.m_txtDesc.BackColor = SystemColors.Window;
            this.m_txtDesc.Enabled = false;
            this.m_txtDesc.Location = new Point(12, 64);
            this.m_txtDesc.Multiline = true;
            this.m_txtDesc.Name = "m_txtDesc";
            this.m_txtDesc.ReadOnly = true;
            this.m_txtDesc.Size = new Size(439, 82);
            this.m_txtDesc.TabIndex = 3;
            // 
            // m_cmdDetail
            // 
            this.m_cmdDetail.Location = new Point(12, 152);
            this.m_cmdDetail.Name = "m_cmdDetail";
            this.m_cmdDetail.Size = new Size(75, 23);
            this.m_cmdDetail.TabIndex = 4;
            this.m_cmdDetail.Tag = "IDS_BTN_DETAIL";
            this.m_cmdDetail.Text = "Details";
            this.m_cmdDetail.UseVisualStyleBackColor = true;
            this.m_cmdDetail.Click += new EventHandler(this.m_cmdDetail_Click);
            // 
            // m_cmdOK
            // 
            this.m_cmdOK.Location = new Point(295, 152);
            this.m_cmdOK.Name = "m_cmdOK";
            this.m_cmdOK.Size = new Size(75, 23);
            this.m_cmdOK.TabIndex = 5;
            this.m_cmdOK.Tag = "IDS_BTN_OK";
            this.m_cmdOK.Text = "OK";
            this.m_cmdOK.UseVisualStyleBackColor = true;
            this.m_cmdOK.Click += new EventHandler(this.m_cmdOK_Click);
            // 
            // m_cmdCancel
            // 
            this.m_cmdCancel.Location = new Point(376, 152);
            this.m_cmdCancel.Name = "m_cmdCancel";
            this.m_cmdCancel.Size = new Size(75, 23);
            this.m_cmdCancel.TabIndex = 6;
            this.m_cmdCancel.Tag = "IDS_BTN_CANCEL";
            this.m_cmdCancel.Text = "Cancel";
            this.m_cmdCancel.UseVisualStyleBackColor = true;
            this.m_cmdCancel.Click += new EventHandler(this.cmdCancel_Click);
            // 
            // m_txtDetailInfo
            // 
            this.m_txtDetailInfo.BackColor = SystemColors.Window;
            this.m_txtDetailInfo.Enabled = false;
            this.m_txtDetailInfo.Location = new Point(16, 193);
            this.m_txtDetailInfo.Multiline = true;
            this.m_txtDetailInfo.Name = "m_txtDetailInfo";
            this.m_txtDetailInfo.ReadOnly = true;
            this.m_txtDetailInfo.Size = new Size(435, 244);
            this.m_txtDetailInfo.TabIndex = 8;
            // 
            // frmPub_EchoError
            // 
            this.AutoScaleDimensions = new SizeF(6F, 12F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(464, 444);
            this.Controls.Add(this.m_txtDetailInfo);
            this.Controls.Add(this.m_cmdCancel);
            this.Controls.Add(this.m_cmdOK);
            this.Controls.Add(this.m_cmdDetail);
            this.Controls.Add(this.m_txtDesc);
            this.Controls.Add(this.Label2);
            this.Controls.Add(this.m_txtNumber);
            this.Controls.Add(this.Label1);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MinimizeBox = false;
            this.Name = "frmPub_EchoError";
            this.Tag = "IDS_FORM_ERROR";
            this.Text = "Error";
            this.Load += new EventHandler(this.Form_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
