using System;
using System.Windows.Forms;

/// <summary>
/// Asks for the sa password of the SQL Server Express that is about to be installed (typed twice).
/// </summary>
public class frmSys_SetDBPwd : baseForm
{
    private TextBox txtPwd;
    private TextBox txtPwd2;
    private Button btnOK;
    private Button btnCancel;

    public frmSys_SetDBPwd()
    {
        InitializeComponent();
    }

    public DialogResult ShowAndReturn(ref string pwd)
    {
        StartPosition = FormStartPosition.CenterParent;
        DialogResult ret = ShowDialog();
        if (ret == DialogResult.OK) pwd = txtPwd.Text;
        return ret;
    }

    private void btnOK_Click(object sender, EventArgs e)
    {
        if (txtPwd.Text != txtPwd2.Text)
        {
            ErrorControl.EchoMsg("两次输入的密码不一致。", false, "");
            return;
        }
        DialogResult = DialogResult.OK;
    }

    private void InitializeComponent()
    {
        Label label1 = new Label();
        Label label2 = new Label();
        txtPwd = new TextBox();
        txtPwd2 = new TextBox();
        btnOK = new Button();
        btnCancel = new Button();
        SuspendLayout();
        label1.Location = new System.Drawing.Point(16, 19);
        label1.Size = new System.Drawing.Size(90, 20);
        label1.Text = "sa 密码:";
        label2.Location = new System.Drawing.Point(16, 49);
        label2.Size = new System.Drawing.Size(90, 20);
        label2.Text = "确认密码:";
        txtPwd.Location = new System.Drawing.Point(110, 16);
        txtPwd.Size = new System.Drawing.Size(200, 21);
        txtPwd.UseSystemPasswordChar = true;
        txtPwd2.Location = new System.Drawing.Point(110, 46);
        txtPwd2.Size = new System.Drawing.Size(200, 21);
        txtPwd2.UseSystemPasswordChar = true;
        btnOK.Location = new System.Drawing.Point(154, 84);
        btnOK.Text = "确定";
        btnOK.Click += new EventHandler(btnOK_Click);
        btnCancel.DialogResult = DialogResult.Cancel;
        btnCancel.Location = new System.Drawing.Point(235, 84);
        btnCancel.Text = "取消";
        AcceptButton = btnOK;
        CancelButton = btnCancel;
        ClientSize = new System.Drawing.Size(330, 120);
        Controls.AddRange(new Control[] { label1, label2, txtPwd, txtPwd2, btnOK, btnCancel });
        FormBorderStyle = FormBorderStyle.FixedDialog;
        MaximizeBox = false;
        MinimizeBox = false;
        Name = "frmSys_SetDBPwd";
        Text = "设置数据库密码";
        ResumeLayout(false);
    }
}
