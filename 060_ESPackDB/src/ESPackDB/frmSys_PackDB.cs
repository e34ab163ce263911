/*
 * A modeless progress window for the upgrade. The caller shows it, sets a step size from the
 * number of stages, then calls ShowMessage once per stage to update the label and advance the bar.
 */
using System;
using System.Windows.Forms;

namespace ESPackDB
{
    public partial class frmSys_PackDB : baseForm
    {
        public frmSys_PackDB()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Show returns immediately, so this returns the form's current DialogResult rather than
        /// waiting for the user.
        /// </summary>
        public DialogResult ShowAndReturn()
        {
            this.StartPosition = FormStartPosition.CenterParent;

            this.Show();

            return this.DialogResult;
        }

        private void frmSys_PackDB_FormClosed(object sender, FormClosedEventArgs e)
        {
        }

        private void frmSys_PackDB_Load(object sender, EventArgs e)
        {
        }

        public void ShowMessage(string txt)
        {
            this.lblStep.Text = txt;
            RefreshProgress();
            // DoEvents lets the label and bar repaint while the calling thread is busy upgrading.
            Application.DoEvents();
        }

        public void InitProgress(int maxStep)
        {
            // Uses integer division against the default Maximum of 100: 4 stages give a step of
            // 25, and 3 give 33. maxStep must be non-zero.
            this.prg.Step = 100 / maxStep;
        }

        private void RefreshProgress()
        {
            // Clamps at Maximum so extra calls cannot push Value past it.
            if (this.prg.Value + this.prg.Step >= prg.Maximum)
            {
                this.prg.Value = prg.Maximum;
            }
            else
            {
                this.prg.Value += this.prg.Step;
            }
        }
    }
}
