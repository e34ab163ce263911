/*
 * Collects name, department and account criteria and passes them to frmPub_AddContacts, together
 * with the ESUsers given to ShowAndReturn. The form hides itself while that form runs, then reacts
 * to its result: it reappears for another search, closes, or closes with DialogResult.OK.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
namespace PELLEVIA
{
    public class frmPub_FindContacts : baseForm
    {
        private IContainer components;
        private Label label1;
        private Label label2;
        private Label label3;
        private TextBox txtName;
        private TextBox txtDept;
        private TextBox txtAccount;
        private Button btnFind;
        private Button btnCancel;
        private GroupBox groupBox1;
        private ESUsers g_Users;

        public frmPub_FindContacts()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// The users are stored before ShowDialog so that find can pass them on. The returned
        /// result is OK only when the add form returned OK.
        /// </summary>
        public DialogResult ShowAndReturn(ESUsers contactUsers)
        {
            this.g_Users = contactUsers;
            ShowDialog();
            return DialogResult;
        }

        private void find(object sender, EventArgs e)
        {
            this.Hide();
            frmPub_AddContacts frm = new frmPub_AddContacts();
            // Retry brings this form back with its text boxes unchanged, and Cancel closes it. OK
            // sets DialogResult first, so ShowAndReturn returns OK.
            DialogResult result = frm.ShowAndReturn(txtName.Text, txtDept.Text, txtAccount.Text, this.g_Users);
            if (result == DialogResult.Retry)
            {
                base.Show();
            }
            else if (result == DialogResult.Cancel)
            {
                Close();
            }
            else if (result == DialogResult.OK)
            {
                base.DialogResult = DialogResult.OK;
                Close();
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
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
            this.label1 = new Label();
            this.label2 = new Label();
            this.label3 = new Label();
            this.txtName = new TextBox();
            this.txtDept = new TextBox();
            this.txtAccount = new TextBox();
            this.btnFind = new Button();
            this.btnCancel = new Button();
            this.groupBox1 = new GroupBox();

            this.groupBox1.SuspendLayout();
            base.SuspendLayout();

            this.label1.AutoSize = true;
            this.label1.Location = new Point(0x43, 0x19);
            this.label1.Name = "label1";
            this.label1.Size = new Size(0x29, 12);
            this.label1.TabIndex = 0;
            this.label1.Tag = "367";
            this.label1.Text = "姓名：";

            this.label2.AutoSize = true;
            this.label2.Location = new Point(0x43, 80);
            this.label2.Name = "label2";
            this.label2.Size = new Size(0x29, 12);
            this.label2.TabIndex = 1;
            this.label2.Tag = "368";
            this.label2.Text = "部门：";

            this.label3.AutoSize = true;
            this.label3.Location = new Point(0x43, 0x87);
            this.label3.Name = "label3";
            this.label3.Size = new Size(0x29, 12);
            this.label3.TabIndex = 2;
            this.label3.Tag = "369";
            this.label3.Text = "账号：";

            this.txtName.Location = new Point(0x7c, 0x16);
            this.txtName.Name = "txtName";
            this.txtName.Size = new Size(0xed, 0x15);
            this.txtName.TabIndex = 3;

            this.txtDept.Location = new Point(0x7c, 0x4d);
            this.txtDept.Name = "txtDept";
            this.txtDept.Size = new Size(0xed, 0x15);
            this.txtDept.TabIndex = 4;

            this.txtAccount.Location = new Point(0x7c, 0x84);
            this.txtAccount.Name = "txtAccount";
            this.txtAccount.Size = new Size(0xed, 0x15);
            this.txtAccount.TabIndex = 5;

            this.btnFind.Location = new Point(0x111, 0xc2);
            this.btnFind.Name = "btnFind";
            this.btnFind.Size = new Size(0x4b, 0x17);
            this.btnFind.TabIndex = 6;
            this.btnFind.Tag = "370";
            this.btnFind.Text = "查找";
            this.btnFind.UseVisualStyleBackColor = true;
            this.btnFind.Click += new EventHandler(this.find);

            this.btnCancel.Location = new Point(0x161, 0xc2);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(0x4b, 0x17);
            this.btnCancel.TabIndex = 7;
            this.btnCancel.Tag = "312";
            this.btnCancel.Text = "取消";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);

            this.groupBox1.Controls.Add(this.txtAccount);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Controls.Add(this.label2);
            this.groupBox1.Controls.Add(this.label3);
            this.groupBox1.Controls.Add(this.txtDept);
            this.groupBox1.Controls.Add(this.txtName);
            this.groupBox1.Location = new Point(12, 12);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new Size(0x1a0, 0xb0);
            this.groupBox1.TabIndex = 9;
            this.groupBox1.TabStop = false;
            this.groupBox1.Tag = "366";
            this.groupBox1.Text = "查找条件";

            base.AutoScaleDimensions = new SizeF(6f, 12f);
            base.AutoScaleMode = AutoScaleMode.Font;
            base.ClientSize = new Size(0x1b9, 0xe1);
            base.Controls.Add(this.groupBox1);
            base.Controls.Add(this.btnCancel);
            base.Controls.Add(this.btnFind);
            base.MinimizeBox = false;
            base.Name = "frmPub_FindContacts";
            this.Tag = "323";
            this.Text = "添加联系人";
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            base.ResumeLayout(false);
        }
    }
}
