using System;
using System.Windows.Forms;

/// <summary>
/// Progress window of the download: shown modeless while modMain stops the programs and fetches the
/// changed files; one progress step per file.
/// </summary>
public class frmAu_download : baseForm
{
    private Label lblMsg;
    private ProgressBar prg;

    public frmAu_download()
    {
        InitializeComponent();
    }

    public DialogResult ShowAndReturn()
    {
        StartPosition = FormStartPosition.CenterScreen;
        Show();
        return DialogResult;
    }

    public void ShowMsg(string msg)
    {
        lblMsg.Text = msg;
        // The download runs on this thread with no message loop of its own.
        Application.DoEvents();
    }

    public void InitProgress(int count)
    {
        prg.Value = 0;
        prg.Maximum = Math.Max(count, 1);
    }

    public void Progress()
    {
        if (prg.Value < prg.Maximum) prg.Value++;
        Application.DoEvents();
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
        Name = "frmAu_download";
        Text = "ESAutoUpg";
        ResumeLayout(false);
    }
}
