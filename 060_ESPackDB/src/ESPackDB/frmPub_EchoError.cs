/*
 * A modal error dialog that shows an error number and description, with a toggle that enlarges the
 * window to show a detail text. That text holds the same error plus OS, runtime, user and culture
 * information. ShowAndReturn stores its arguments in fields before calling ShowDialog. The Load
 * handler, which runs during ShowDialog, copies them into the controls, so the fields must be set
 * first. The detail state is a single flag flipped by the detail button; ChangeState resizes the
 * form and swaps the button caption to match.
 */
using System;
using System.Text;
using System.Windows.Forms;

namespace ESPackDB
{
    public partial class frmPub_EchoError : baseForm
    {
        public frmPub_EchoError()
        {
            InitializeComponent();
        }

        /// <summary>
        /// True while the enlarged detail view is shown. It starts false to match the collapsed
        /// size set on load.
        /// </summary>
        private bool m_bDetailFlag = false;
        private int m_iErrNum = 0;
        private string m_sErrDesc = "";
        private string m_sErrSource = "";

        private void frmPub_EchoError_Load(object sender, EventArgs e)
        {
            // Opens collapsed, matching m_bDetailFlag's initial false value.
            HideDetail();

            this.lblNumber.Text = m_iErrNum.ToString();
            this.txtDesc.Text = m_sErrDesc;
            
            // A non-empty source replaces the window caption; otherwise the designer caption
            // stays.
            if (!string.IsNullOrEmpty(m_sErrSource))
            {
                this.Text = m_sErrSource;
            }

            this.txtDetail.Text = GetErr() + Environment.NewLine + GetInfo();
        }

        private void btnDetail_Click(object sender, EventArgs e)
        {
            m_bDetailFlag = !m_bDetailFlag;
            ChangeState();
        }

        private void ChangeState()
        {
            if (m_bDetailFlag)
            {
                btnDetail.Text = ResourceControl.LoadResString("R35", "摘要<<");
                ShowDetail();
            }
            else
            {
                btnDetail.Text = ResourceControl.LoadResString("R34", "详细>>");
                HideDetail();
            }
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void ShowDetail()
        {
            // Both sizes keep width 480 and only the height changes: 490 for the detail view, 220
            // for the short summary view.
            this.Width = 480;
            this.Height = 490;
        }

        private void HideDetail()
        {
            this.Width = 480;
            this.Height = 220;
        }

        public DialogResult ShowAndReturn(Form parent, int number, string description, string source)
        {
            m_iErrNum = number;
            m_sErrDesc = description;
            m_sErrSource = source;

            this.StartPosition = FormStartPosition.CenterParent;

            return ShowDialog(parent);
        }

        /// <summary>
        /// Closes with OK, exactly as btnOk does.
        /// </summary>
        private void btnHowTo_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private string GetErr()
        {
            // Produces two lines, the code and then the description, each prefixed with a
            // localized label and ended with a newline.
            return ResourceControl.LoadResString("R52501", "错误代码：") + m_iErrNum.ToString()
                + Environment.NewLine + ResourceControl.LoadResString("R52502", "错误描述：") + m_sErrDesc + Environment.NewLine;                
        }

        private string GetInfo()
        {
            return GetSystemInfo();
        }

        /// <summary>
        /// Builds a leading blank line and a heading, then one line each for OS version, CLR
        /// runtime version, user name, culture name, and the culture's long date and long time
        /// patterns.
        /// </summary>
        private string GetSystemInfo()
        {
            StringBuilder sb = new StringBuilder();

            // start with a blank line
            sb.AppendLine("");

            // environment
            sb.AppendLine(ResourceControl.LoadResString("R52508", "运行环境"));

            // operating system
            sb.AppendLine(ResourceControl.LoadResString("R52512", "操作系统：") + Environment.OSVersion.ToString());

            // User
            sb.AppendLine(ResourceControl.LoadResString("R52516", "版本：") + Environment.Version.ToString());
            sb.AppendLine(ResourceControl.LoadResString("R52517", "用户：") + Environment.UserName);

            // regional
            sb.AppendLine(ResourceControl.LoadResString("R52518", "语言：") + Application.CurrentCulture.Name);

            // date and time format
            sb.AppendLine(ResourceControl.LoadResString("R52519", "日期格式：") + Application.CurrentCulture.DateTimeFormat.LongDatePattern);
            sb.AppendLine(ResourceControl.LoadResString("R52520", "时间格式：") + Application.CurrentCulture.DateTimeFormat.LongTimePattern);

            return sb.ToString();
        }
    }
}
