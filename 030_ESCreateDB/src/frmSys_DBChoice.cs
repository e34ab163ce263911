using System;
using System.Windows.Forms;
using CLDBCommon;

/// <summary>
/// Asked when the system databases already exist: keep them and upgrade, or install anew (the old
/// ones are dropped); either way they may be backed up first into a folder on the database server
/// (openGauss has no backup here, so that choice is off for it).
/// </summary>
public class frmSys_DBChoice : baseForm
{
    private RadioButton optKeep;
    private RadioButton optNew;
    private CheckBox chkBackup;
    private TextBox txtBakPath;
    private Button btnOK;
    private Button btnCancel;

    public frmSys_DBChoice()
    {
        InitializeComponent();
    }

    public DialogResult ShowAndReturn(string bakPath, DBMSTypes dbmsType, ref bool keepDb, ref bool backupDb, ref string bakPathChosen)
    {
        txtBakPath.Text = bakPath;
        chkBackup.Enabled = dbmsType != DBMSTypes.OpenGauss;
        StartPosition = FormStartPosition.CenterParent;
        DialogResult ret = ShowDialog();
        keepDb = optKeep.Checked;
        backupDb = chkBackup.Enabled && chkBackup.Checked;
        bakPathChosen = txtBakPath.Text.Trim();
        return ret;
    }

    private void chkBackup_CheckedChanged(object sender, EventArgs e)
    {
        txtBakPath.Enabled = chkBackup.Checked;
    }

    private void InitializeComponent()
    {
        optKeep = new RadioButton();
        optNew = new RadioButton();
        chkBackup = new CheckBox();
        txtBakPath = new TextBox();
        btnOK = new Button();
        btnCancel = new Button();
        SuspendLayout();
        optKeep.Checked = true;
        optKeep.Location = new System.Drawing.Point(20, 16);
        optKeep.Size = new System.Drawing.Size(360, 20);
        optKeep.Text = "保留原数据库并升级";
        optNew.Location = new System.Drawing.Point(20, 40);
        optNew.Size = new System.Drawing.Size(360, 20);
        optNew.Text = "删除原数据库, 重新安装";
        chkBackup.Location = new System.Drawing.Point(20, 72);
        chkBackup.Size = new System.Drawing.Size(360, 20);
        chkBackup.Text = "先备份原数据库到:";
        chkBackup.CheckedChanged += new EventHandler(chkBackup_CheckedChanged);
        txtBakPath.Enabled = false;
        txtBakPath.Location = new System.Drawing.Point(38, 96);
        txtBakPath.Size = new System.Drawing.Size(342, 21);
        btnOK.DialogResult = DialogResult.OK;
        btnOK.Location = new System.Drawing.Point(224, 132);
        btnOK.Text = "确定";
        btnCancel.DialogResult = DialogResult.Cancel;
        btnCancel.Location = new System.Drawing.Point(305, 132);
        btnCancel.Text = "取消";
        AcceptButton = btnOK;
        CancelButton = btnCancel;
        ClientSize = new System.Drawing.Size(400, 168);
        Controls.AddRange(new Control[] { optKeep, optNew, chkBackup, txtBakPath, btnOK, btnCancel });
        FormBorderStyle = FormBorderStyle.FixedDialog;
        MaximizeBox = false;
        MinimizeBox = false;
        Name = "frmSys_DBChoice";
        Text = "数据库已存在";
        ResumeLayout(false);
    }
}
