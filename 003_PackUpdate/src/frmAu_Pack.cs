using System;
using System.IO;
using System.Windows.Forms;

/// <summary>
/// Applies the files that ESAutoUpg downloaded: upg.ini beside the program holds the version, the
/// download folder and one "name,ifNeedReg,folder" line per file; each file replaces its copy in
/// the program folder (folder 1: the system folder), registered when ifNeedReg is 1.
/// </summary>
public class frmAu_Pack : baseForm
{
    private Label lblMsg;
    private ProgressBar prg;
    private string m_sVersion = "";
    private bool m_bCancel = false;
    private int m_iFailCount = 0;
    private string m_sFailFiles = "";

    public frmAu_Pack()
    {
        InitializeComponent();
    }

    /// <summary>
    /// version comes back from upg.ini when the caller gave none; cancel is set when nothing was
    /// downloaded; failCount and failFiles name the files that could not be updated.
    /// </summary>
    public DialogResult ShowAndReturn(ref string version, ref bool cancel, ref int failCount, ref string failFiles)
    {
        m_sVersion = version;
        StartPosition = FormStartPosition.CenterScreen;
        DialogResult ret = ShowDialog();
        version = m_sVersion;
        cancel = m_bCancel;
        failCount = m_iFailCount;
        failFiles = m_sFailFiles;
        return ret;
    }

    private void frmAu_Pack_Shown(object sender, EventArgs e)
    {
        try
        {
            string upgIni = Application.StartupPath + "\\upg.ini";
            if (!File.Exists(upgIni))
            {
                m_bCancel = true;
                return;
            }
            string[] lines = File.ReadAllLines(upgIni);
            if (string.IsNullOrEmpty(m_sVersion)) m_sVersion = lines[0].Trim();
            string tmpDir = lines.Length > 1 ? lines[1].Trim() : "";
            prg.Maximum = Math.Max(lines.Length - 2, 1);
            for (int i = 2; i < lines.Length; i++)
            {
                string[] item = lines[i].Split(',');
                if (item.Length < 3) continue;
                string target = (item[2] == "1" ? modFileSystem.SysDirectory() : Application.StartupPath) + "\\" + item[0];
                lblMsg.Text = ResourceControl.GetErrMsg(ResourceControl.LoadResString(28508, "更新文件 @ ......"), item[0]);
                Application.DoEvents();
                if (!modFileSystem.UpgFile(tmpDir + "\\" + item[0], target, item[1] == "1"))
                {
                    m_iFailCount++;
                    Pubfunc.f_appItemToList(item[0], ref m_sFailFiles, ",");
                }
                prg.Value = Math.Min(i - 1, prg.Maximum);
            }
        }
        finally
        {
            Close();
        }
    }

    private void InitializeComponent()
    {
        lblMsg = new Label();
        prg = new ProgressBar();
        SuspendLayout();
        lblMsg.Location = new System.Drawing.Point(16, 16);
        lblMsg.Size = new System.Drawing.Size(368, 36);
        prg.Location = new System.Drawing.Point(16, 60);
        prg.Size = new System.Drawing.Size(368, 20);
        ClientSize = new System.Drawing.Size(400, 100);
        Controls.AddRange(new Control[] { lblMsg, prg });
        ControlBox = false;
        FormBorderStyle = FormBorderStyle.FixedDialog;
        Name = "frmAu_Pack";
        Text = "ESAutoUpg";
        Shown += new EventHandler(frmAu_Pack_Shown);
        ResumeLayout(false);
    }
}
