namespace PELLEVIA
{
    using System;
    using System.Windows.Forms;

    /// <summary>
    /// Picks some of the contacts to send a message on to: each contact a checked line, OK hands back the
    /// checked ones.
    /// </summary>
    public class frmPub_SelContacts : baseForm
    {
        private readonly CheckedListBox lstUsers = new CheckedListBox();
        private readonly Button btnOK = new Button();
        private readonly Button btnCancel = new Button();
        private ESUsers _contactUsers;

        public frmPub_SelContacts()
        {
            this.Text = "选择联系人";
            this.ClientSize = new System.Drawing.Size(260, 320);
            lstUsers.SetBounds(8, 8, 244, 270);
            lstUsers.CheckOnClick = true;
            btnOK.Text = "确定";
            btnOK.SetBounds(96, 288, 75, 23);
            btnOK.DialogResult = DialogResult.OK;
            btnCancel.Text = "取消";
            btnCancel.SetBounds(177, 288, 75, 23);
            btnCancel.DialogResult = DialogResult.Cancel;
            this.Controls.AddRange(new Control[] { lstUsers, btnOK, btnCancel });
            this.AcceptButton = btnOK;
            this.CancelButton = btnCancel;
        }

        /// <summary>Modal; on OK selUsers holds the checked contacts.</summary>
        public DialogResult ShowAndReturn(ESUsers contactUsers, ref ESUsers selUsers)
        {
            _contactUsers = contactUsers;
            foreach (ESUser u in contactUsers)
                lstUsers.Items.Add(string.IsNullOrEmpty(u.DispName) ? u.Name : u.DispName);
            if (ShowDialog() == DialogResult.OK)
            {
                foreach (int i in lstUsers.CheckedIndices)
                {
                    ESUser u = contactUsers[i];
                    selUsers.Add(u.Login, u, u.Id);
                }
            }
            return DialogResult;
        }
    }
}
