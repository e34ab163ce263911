/*
 * Modal error dialog that shows an error number and a description, plus a detail pane holding the
 * same data and runtime environment facts. ShowAndReturn must run first: it stores the values in
 * fields, and the Load handler, raised during ShowDialog, copies them into the controls. The
 * detail button toggles a flag and resizes the window between a short and a tall height to hide or
 * reveal the detail text. OK and the how-to button both close the dialog with DialogResult.OK.
 */
using System;
using System.Text;
using System.Windows.Forms;

public partial class frmPub_EchoError : baseForm
{
    public frmPub_EchoError()
    {
        InitializeComponent();
    }

    private string m_sErrDesc = "";
    private string m_sErrSource = "";

    private int m_iErrNum;
    private bool m_bDetailFlag;
 
    private void frmPub_EchoError_Load(object sender, EventArgs e)
    {
        // The dialog opens collapsed, matching the flag's initial false value.
        HideDetail();
        lblNumber.Text = m_iErrNum.ToString();
        txtDesc.Text = m_sErrDesc;
        if (!string.IsNullOrEmpty(m_sErrSource))
        {
            // A non-empty source replaces the window title; otherwise the existing title stays.
            this.Text = m_sErrSource;
        }
        txtDetail.Text = GetErr() + Environment.NewLine + GetInfo();
    }

    private void btnDetail_Click(object sender, EventArgs e)
    {
        // Because the flag starts false, the first click expands the dialog and the second
        // collapses it.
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
        DialogResult = System.Windows.Forms.DialogResult.OK;
        this.Close();
    }
    private void ShowDetail()
    {
        // Width stays 480 in both states. At 220 the window ends just below the button row at y
        // 152, while txtDetail starts at y 193, so only 490 exposes it.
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

        StartPosition = FormStartPosition.CenterParent;
        // Blocks until the dialog closes and returns its DialogResult.
        return ShowDialog(parent);
    }

    private void btnHowTo_Click(object sender, EventArgs e)
    {
        DialogResult = System.Windows.Forms.DialogResult.OK;
        this.Close();
    }

    private string GetErr()
    {
        return ResourceControl.LoadResString("R52501", "错误代码：") + m_iErrNum.ToString() + Environment.NewLine + ResourceControl.LoadResString("R52502", "错误描述：") + m_sErrDesc + Environment.NewLine;
    }
    private string GetInfo()
    {
        return GetSystemInfo();
    }
    
    private string GetSystemInfo()
    {
        // A blank line and a heading come first, then the OS version, the Environment.Version
        // runtime version, the user name, the culture name, and the culture's long date and time
        // patterns.
        StringBuilder sb = new StringBuilder();

        sb.AppendLine("");
        sb.AppendLine(ResourceControl.LoadResString("R52508", "运行环境"));
        sb.AppendLine(ResourceControl.LoadResString("R52512", "操作系统：") + Environment.OSVersion.ToString());
        sb.AppendLine(ResourceControl.LoadResString("R52516", "版本：") + Environment.Version.ToString());
        sb.AppendLine(ResourceControl.LoadResString("R52517", "用户：") + Environment.UserName);
        sb.AppendLine(ResourceControl.LoadResString("R52518", "语言：") + Application.CurrentCulture.Name);
        sb.AppendLine(ResourceControl.LoadResString("R52519", "日期格式：") + Application.CurrentCulture.DateTimeFormat.LongDatePattern);
        sb.AppendLine(ResourceControl.LoadResString("R52520", "时间格式：") + Application.CurrentCulture.DateTimeFormat.LongTimePattern);
        return sb.ToString();
    }
}
