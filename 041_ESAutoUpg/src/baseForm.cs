/*
 * Windows Forms base form whose Load handler passes the form to ResourceControl.LoadResStrings, so
 * derived forms get that step when they load.
 */
using System;
using System.Windows.Forms;

    public class baseForm : Form
    {
        public baseForm()
        {
            // InitializeComponent subscribes baseForm_Load, which is why derived constructors must
            // run this one.
            InitializeComponent();
        }

        private void baseForm_Load(object sender, EventArgs e)
        {
            try {
                ResourceControl.LoadResStrings(this, true);
            }
            catch (Exception ex)
            {               
                throw ex;
            }            
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private System.ComponentModel.IContainer components;
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(baseForm));
            this.SuspendLayout();
            // 
            // baseForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(284, 262);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "baseForm";
            this.Text = "baseForm";
            this.Load += new System.EventHandler(this.baseForm_Load);
            this.ResumeLayout(false);
        }

    }
