/*
 * Shared base for the app's dialogs: a fixed-size, centred form without minimize or maximize
 * buttons. On Load it hands itself to ResourceControl.LoadResStrings, so derived forms such as
 * frmAbout get their strings loaded.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;


class baseForm : Form
{
    private System.ComponentModel.IContainer components = null;
    public baseForm()
    {
        InitializeComponent();
    }

    private void baseForm_Load(System.Object sender, EventArgs e)
    {
        try
        {
            ResourceControl.LoadResStrings(this, true);
        }
        catch (Exception ex)
        {
            throw ex;
        }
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
        ComponentResourceManager resources = new ComponentResourceManager(typeof(baseForm));
        this.SuspendLayout();
        // 
        // baseForm
        // 
        this.AutoScaleDimensions = new SizeF(6.0f, 12.0f);
        this.AutoScaleMode = AutoScaleMode.Font;
        this.ClientSize = new Size(284, 262);
        this.Icon = (Icon)resources.GetObject("$this.Icon");
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.Name = "baseForm";
        this.Padding = new Padding(20, 30, 20, 20);
        this.StartPosition = FormStartPosition.CenterScreen;
        this.Text = "baseForm";
        this.Load += new System.EventHandler(baseForm_Load);
        this.ResumeLayout(false);
    }
}
