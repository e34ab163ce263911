/*
 * A modal dialog that gathers name, department and phone text and passes them, with the caller's
 * ESUsers collection, to ContactSearch.ShowAddContactsDialog. ShowAndReturn stores the collection
 * before showing the form. The OK handler hides this form while the search runs and acts on its
 * result: Retry shows this form again, Cancel closes it, and OK sets DialogResult to OK and then
 * closes.
 */
namespace PELLEVIA
{
	using System;
	using System.ComponentModel;
	using System.Windows.Forms;

	public class frmPub_FindContacts : baseForm
	{
		
		/// <summary>
		/// Set only by ShowAndReturn and passed unchanged to the search dialog; it stays null if
		/// the form is shown another way.
		/// </summary>
		private ESUsers _contactUsers;
		
		public frmPub_FindContacts()
		{
			InitializeComponent();
		}

		
		public DialogResult ShowAndReturn(ESUsers contactUsers)
		{
			_contactUsers = contactUsers;
			ShowDialog();
			return DialogResult;
		}
		
		private void cmdOK_Click(System.Object o, System.EventArgs u)
		{
			this.Hide();
			ContactSearch v = new ContactSearch();
			DialogResult w = v.ShowAddContactsDialog(txtName.Text, txtDept.Text, txtTel.Text, _contactUsers);
			// A result other than Retry, Cancel or OK leaves this form hidden and still open.
			if (w == DialogResult.Retry)
			{
				this.Show();
			}
			else if (w == DialogResult.Cancel)
			{
				Close();
			}
			else if (w == DialogResult.OK)
			{
				DialogResult = DialogResult.OK;
				Close();
			}
		}
		
		private void cmdCancel_Click(System.Object o, System.EventArgs u)
		{
			Close();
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
			lblName = new Label();
			lblDept = new Label();
			lblTel = new Label();
			txtName = new TextBox();
			txtDept = new TextBox();
			txtTel = new TextBox();
			cmdOK = new Button();
			cmdCancel = new Button();
			fraTuika = new GroupBox();
			fraTuika.SuspendLayout();
			SuspendLayout();
			// lblName
			lblName.AutoSize = true;
			lblName.Location = new System.Drawing.Point(67, 25);
			lblName.Name = "lblName";
			lblName.Size = new System.Drawing.Size(41, 12);
			lblName.TabIndex = 0;
			lblName.Tag = "UP_LBLCASTRED|択一検索: 付加条件";
			lblName.Text = "氏名(&N)";
			// lblDept
			lblDept.AutoSize = true;
			lblDept.Location = new System.Drawing.Point(67, 80);
			lblDept.Name = "lblDept";
			lblDept.Size = new System.Drawing.Size(41, 12);
			lblDept.TabIndex = 1;
			lblDept.Tag = "UP_LBLJYOSCUYASURE|択一検索: 付加条件";
			lblDept.Text = "部署(&B)";
			// lblTel
			lblTel.AutoSize = true;
			lblTel.Location = new System.Drawing.Point(67, 135);
			lblTel.Name = "lblTel";
			lblTel.Size = new System.Drawing.Size(41, 12);
			lblTel.TabIndex = 2;
			lblTel.Tag = "UP_LBLTEL|択一検索: 付加条件";
			lblTel.Text = "電話(&T)";
			// txtName
			txtName.Location = new System.Drawing.Point(124, 22);
			txtName.Name = "txtName";
			txtName.Size = new System.Drawing.Size(237, 21);
			txtName.TabIndex = 3;
			// txtDept
			txtDept.Location = new System.Drawing.Point(124, 77);
			txtDept.Name = "txtDept";
			txtDept.Size = new System.Drawing.Size(237, 21);
			txtDept.TabIndex = 4;
			// txtTel
			txtTel.Location = new System.Drawing.Point(124, 132);
			txtTel.Name = "txtTel";
			txtTel.Size = new System.Drawing.Size(237, 21);
			txtTel.TabIndex = 5;
			// cmdOK
			cmdOK.Location = new System.Drawing.Point(273, 194);
			cmdOK.Name = "cmdOK";
			cmdOK.Size = new System.Drawing.Size(75, 23);
			cmdOK.TabIndex = 6;
			cmdOK.Tag = "UP_CMDOK|択一検索: 付加条件";
			cmdOK.Text = "OK";
			cmdOK.UseVisualStyleBackColor = true;
			cmdOK.Click += new System.EventHandler(cmdOK_Click);
			// cmdCancel
			cmdCancel.Location = new System.Drawing.Point(353, 194);
			cmdCancel.Name = "cmdCancel";
			cmdCancel.Size = new System.Drawing.Size(75, 23);
			cmdCancel.TabIndex = 7;
			cmdCancel.Tag = "UP_CMDCANCEL|択一検索: 付加条件";
			cmdCancel.Text = "キャンセル";
			cmdCancel.UseVisualStyleBackColor = true;
			cmdCancel.Click += new System.EventHandler(cmdCancel_Click);
			// fraTuika
			fraTuika.Controls.Add(txtTel);
			fraTuika.Controls.Add(lblName);
			fraTuika.Controls.Add(lblDept);
			fraTuika.Controls.Add(lblTel);
			fraTuika.Controls.Add(txtDept);
			fraTuika.Controls.Add(txtName);
			fraTuika.Location = new System.Drawing.Point(12, 12);
			fraTuika.Name = "fraTuika";
			fraTuika.Size = new System.Drawing.Size(416, 176);
			fraTuika.TabIndex = 9;
			fraTuika.TabStop = false;
			fraTuika.Tag = "UP_FRATUIKA|択一検索: 付加条件";
			fraTuika.Text = "追加する担当者";
			// frmPub_FindContacts
			AutoScaleDimensions = new System.Drawing.SizeF(6.0F, 12.0F);
			AutoScaleMode = AutoScaleMode.Font;
			ClientSize = new System.Drawing.Size(441, 225);
			Controls.Add(fraTuika);
			Controls.Add(cmdCancel);
			Controls.Add(cmdOK);
			MinimizeBox = false;
			Name = "frmPub_FindContacts";
			Tag = "UP_FRM_TITLE_FIND_COTACT|択一検索: 付加条件";
			Text = "択一検索: 付加条件";
			fraTuika.ResumeLayout(false);
			fraTuika.PerformLayout();
			ResumeLayout(false);
		}
		
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Label lblName;
		private System.Windows.Forms.Label lblDept;
		private System.Windows.Forms.Label lblTel;
		private System.Windows.Forms.TextBox txtName;
		private System.Windows.Forms.TextBox txtDept;
		private System.Windows.Forms.TextBox txtTel;
		private System.Windows.Forms.Button cmdOK;
		private System.Windows.Forms.Button cmdCancel;
		private System.Windows.Forms.GroupBox fraTuika;
	}

}
