/*
 * Base window for the program's forms: its Load handler passes the form to
 * ResourceControl.LoadResStrings, so any form derived from it gets that step without wiring its
 * own Load handler.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

public class baseForm : Form
{
  private System.ComponentModel.IContainer components = null;

  public baseForm()
	{
    InitializeComponent();    
  }
  
  #region 加载时读取常规资源串
  private void baseForm_Load(object sender, EventArgs e)
  {
    try
    {
      ResourceControl.LoadResStrings(this,true);
    }
    catch (Exception ex) 
    {
      throw ex;
    }
  }

  #endregion

  protected override void Dispose(bool disposing)
  {
    if (disposing && (components != null))
    {
      components.Dispose();
    }
    base.Dispose(disposing);
  }

  private void InitializeComponent()
  {
    System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(baseForm));
    this.SuspendLayout();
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
