/*
 * A modal dialog that asks for a new contact group name and shows the current user's display name
 * and IM id as the owner. OK checks that the name is not empty, connects an ESUserRepo and asks it
 * to add the group for the current user. Only a successful add stores the name, sets DialogResult
 * to OK and closes the form. ShowAndReturn shows the form modally and then copies the stored name
 * into its ref argument.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;

using PELLEVIA;

namespace PELLEVIA
{
	public class frmPub_CreateGroup : baseForm
    {
        /// <summary>
        /// Set only after the repository accepts the group, so it stays null when the user cancels
        /// or the add fails.
        /// </summary>
        private string m_strNewGrp;
        private IContainer components = null;
		private Label Label3;
		private Label Label1;
		private TextBox m_cmbGrpName;
		private TextBox m_imID;
		private Button m_btnOK;
		private Button m_btnCancel;


        [DebuggerNonUserCode()]
        public frmPub_CreateGroup() : base()
        {
            InitializeComponent();
        }
        
        [DebuggerStepThrough()]
        public DialogResult ShowAndReturn(ref string grpName)
        {
            // ShowDialog blocks until the form closes, so the ref value is read only after OK or
            // Cancel has finished.
            this.ShowDialog();
            grpName = m_strNewGrp;
            return this.DialogResult;
        }

        private void Form_Load(object o, EventArgs u)
        {
            m_imID.Text = Global.g_user.DispName + "(" + Global.g_imUser.ImId + ")";
        }

        private void m_btnOK_Click(object o, EventArgs u)
        {

            if (!isInputEnough())
            {
                return;
            }

            ESUserRepo esUserRepo = new ESUserRepo();
            esUserRepo.Connect(Global.g_connState, "", "");

            // On failure the error is shown and the dialog stays open with the typed name, so the
            // user can retry or cancel.
            if (!esUserRepo.AddContactGrp(Global.g_user.Id, m_cmbGrpName.Text))
            {
                ErrorControl.EchoError(this, esUserRepo.ErrNumber, esUserRepo.ErrDescription, "");
                return;
            }

            m_strNewGrp = m_cmbGrpName.Text;

            // Setting DialogResult before Close makes ShowAndReturn report OK; Cancel's plain
            // Close on a modal form reports Cancel instead.
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void m_btnCancel_Click(object o, EventArgs u)
        {
            this.Close();
        }

        private bool isInputEnough()
        {
            // Only null or empty text is rejected, so a name of spaces alone passes.
            if (string.IsNullOrEmpty(m_cmbGrpName.Text))
            {
                ErrorControl.EchoMsg(ResourceControl.LoadResString(ResourceID.IDS_INVALID_INPUT_GROUP_NAME), false, "");
                return false;
            }
            return true;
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
            this.m_btnCancel = new Button();
            this.m_btnOK = new Button();
            this.m_imID = new TextBox();
            this.m_cmbGrpName = new TextBox();
            this.Label1 = new Label();
            this.Label3 = new Label();
            this.SuspendLayout();
            // 
            // m_btnCancel
            // 
            this.m_btnCancel.Location = new Point(260, 109);
            this.m_btnCancel.Name = "m_btnCancel";
            this.m_btnCancel.Size = new Size(75, 23);
            this.m_btnCancel.TabIndex = 5;
            this.m_btnCancel.Tag = "IDS_BTN_CANCEL";
            this.m_btnCancel.Text = "Cancel";
            this.m_btnCancel.UseVisualStyleBackColor = true;
            this.m_btnCancel.Click += new EventHandler(this.m_btnCancel_Click);
            // 
            // m_btnOK
            // 
            this.m_btnOK.Location = new Point(179, 109);
            this.m_btnOK.Name = "m_btnOK";
            this.m_btnOK.Size = new Size(75, 23);
            this.m_btnOK.TabIndex = 4;
            this.m_btnOK.Tag = "IDS_BTN_OK";
            this.m_btnOK.Text = "OK";
            this.m_btnOK.UseVisualStyleBackColor = true;
            this.m_btnOK.Click += new EventHandler(this.m_btnOK_Click);
            // 
            // m_imID
            // 
            this.m_imID.Enabled = false;
            this.m_imID.Location = new Point(106, 59);
            this.m_imID.Name = "m_imID";
            this.m_imID.Size = new Size(229, 21);
            this.m_imID.TabIndex = 3;
            // 
            // m_cmbGrpName
            // 
            this.m_cmbGrpName.Location = new Point(106, 25);
            this.m_cmbGrpName.Name = "m_cmbGrpName";
            this.m_cmbGrpName.Size = new Size(229, 21);
            this.m_cmbGrpName.TabIndex = 2;
            // 
            // Label1
            // 
            this.Label1.Location = new Point(-6, 62);
            this.Label1.Name = "Label1";
            this.Label1.Size = new Size(97, 18);
            this.Label1.TabIndex = 1;
            this.Label1.Tag = "IDS_LBL_OWNER";
            this.Label1.Text = "Owner:";
            this.Label1.TextAlign = ContentAlignment.TopRight;
            // 
            // Label3
            // 
            this.Label3.Location = new Point(3, 28);
            this.Label3.Name = "Label3";
            this.Label3.Size = new Size(88, 18);
            this.Label3.TabIndex = 0;
            this.Label3.Tag = "IDS_LBL_GROUP_NAME";
            this.Label3.Text = "Group name:";
            this.Label3.TextAlign = ContentAlignment.TopRight;
            // 
            // frmPub_CreateGroup
            // 
            this.AutoScaleDimensions = new SizeF(6F, 12F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(347, 144);
            this.Controls.Add(this.m_btnCancel);
            this.Controls.Add(this.m_btnOK);
            this.Controls.Add(this.m_imID);
            this.Controls.Add(this.m_cmbGrpName);
            this.Controls.Add(this.Label1);
            this.Controls.Add(this.Label3);
            this.MinimizeBox = false;
            this.Name = "frmPub_CreateGroup";
            this.Tag = "IDS_FORM_CREATE_GROUP";
            this.Text = "Create Group";
            this.Load += new EventHandler(this.Form_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
