/*
 * Base window for the program's forms. The designer setup gives it a 284 by 262 client area and an
 * icon from the form's resources. On Load, the form passes itself to
 * ResourceControl.LoadResStrings.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace ESPackDB
{
	public class baseForm : System.Windows.Forms.Form
	{
		private System.ComponentModel.IContainer components;


        public baseForm()
		{
			InitializeComponent();
		}

		#region Windows Form Designer generated code


		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if( components != null )
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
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
		#endregion

        
		#region Events

		private void baseForm_Load(object sender, System.EventArgs e)
		{
            try
            {
                // This runs on Load and not in the constructor, so controls added by a derived
                // form's constructor already exist when LoadResStrings receives the form.
                ResourceControl.LoadResStrings(this, true);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
            }
		}
		#endregion
	}
}
