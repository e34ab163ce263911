using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;

partial class ScreenCaptureForm
{
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components = null;

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    protected override void Dispose(bool disposing)
    {
        if (disposing && (components != null))
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    #region Windows Form Designer generated code

    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
        this.components = new System.ComponentModel.Container();
        this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
        this.SuspendLayout();
        this.toolTip1.ShowAlways = true;
        // 
        // frmPub_ScreenBody
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(292, 273);
        this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
        this.Name = "frmPub_ScreenBody";
        this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
        this.Text = "frmPub_ScreenBody";
        this.Load += new System.EventHandler(this.showScreen);
        this.DoubleClick += new System.EventHandler(this.CutScreenByDoubleClick);
        this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmPub_ScreenBody_KeyDown);
        this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.frmPub_ScreenBody_MouseDown);
        this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.frmPub_ScreenBody_MouseMove);
        this.MouseUp += new System.Windows.Forms.MouseEventHandler(this.frmPub_ScreenBody_MouseUp);
        this.ResumeLayout(false);

    }

    #endregion

    private System.Windows.Forms.ToolTip toolTip1;
}
