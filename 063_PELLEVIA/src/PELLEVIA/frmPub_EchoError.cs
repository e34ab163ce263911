/*
 * Shows an error in a modal dialog. ShowAndReturn stores a number, a description and an optional
 * caption in fields, and the Load handler copies them into the controls. The form opens at a short
 * summary size. The detail button toggles isDetail and resizes the window to show or hide a
 * read-only text box. That box holds the number, the description, where the error occurred, the
 * versions and the user and culture settings.
 */
namespace PELLEVIA
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Text;
    using System.Windows.Forms;

    public class frmPub_EchoError : baseForm
    {
        private int g_number;
        /// <summary>
        /// False when the form opens, which matches the summary size set in Load and the button's
        /// initial caption; each click of btnDetail flips it.
        /// </summary>
        private bool isDetail;
        private IContainer components;
        private Label label1;
        private Label lblNumber;
        private Label label3;
        private TextBox txtDesc;
        private Button btnDetail;
        private Button btnOk;
        private Button btnHowTo;
        private TextBox txtDetail;
        private string temp_description = "";
        private string temp_source = "";

        public frmPub_EchoError()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Runs from the ShowDialog call in ShowAndReturn, so the fields it reads are already set.
        /// A null or empty source leaves the caption set in InitializeComponent.
        /// </summary>
        private void frmError_Load(object sender, EventArgs e)
        {
            this.showSummaryControl();
            this.lblNumber.Text = this.g_number.ToString();
            this.txtDesc.Text = this.temp_description;
            if (!string.IsNullOrEmpty(this.temp_source))
            {
                this.Text = this.temp_source;
            }
            // getDetailInfo already ends with a newline and one more is added here, so a blank
            // line separates the number and description from the system section.
            this.txtDetail.Text = this.getDetailInfo() + Environment.NewLine + this.getSystemInfo();
        }

        private void btnDetail_Click(object sender, EventArgs e)
        {
            this.isDetail = !this.isDetail;
            this.changeStyle();
        }

        /// <summary>
        /// Caption and size are chosen together from isDetail, so the button names the view that
        /// its next click switches to.
        /// </summary>
        private void changeStyle()
        {
            if (this.isDetail)
            {
                this.btnDetail.Text = ResourceControl.LoadResString("R35", "摘要<<");
                this.showDetailControl();
            }
            else
            {
                this.btnDetail.Text = ResourceControl.LoadResString("R34", "详细>>");
                this.showSummaryControl();
            }
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            base.DialogResult = DialogResult.OK;
            base.Close();
        }

        /// <summary>
        /// Only the height differs between the two views. The detail text box sits below the
        /// buttons, so the taller 490 height is what gives it room.
        /// </summary>
        private void showDetailControl()
        {
            base.Width = 480;
            base.Height = 490;
        }

        private void showSummaryControl()
        {
            base.Width = 480;
            base.Height = 220;
        }

        /// <summary>
        /// The fields must be set before ShowDialog because Load reads them. The call blocks until
        /// the dialog closes and returns OK from either button, or Cancel if the window is closed
        /// from its title bar.
        /// </summary>
        public DialogResult ShowAndReturn(Form parent, int number, string description, string source)
        {
            this.g_number = number;
            this.temp_description = description;
            this.temp_source = source;
            base.StartPosition = FormStartPosition.CenterParent;
            return base.ShowDialog(parent);
        }

        private void btnHowTo_Click(object sender, EventArgs e)
        {
            base.DialogResult = DialogResult.OK;
            base.Close();
        }

        private string getDetailInfo()
        {
            return (ResourceControl.LoadResString("R52501", "错误代码：") + this.g_number.ToString() + Environment.NewLine + ResourceControl.LoadResString("R52502", "错误描述：") + this.temp_description + Environment.NewLine);
        }

        private string getSystemInfo()
        {
            return (this.GetOccurLocation() + this.GetSoftwareVersion() + this.GetRunEnvironment());
        }

        private string GetSoftwareVersion()
        {
            return (Environment.NewLine + ResourceControl.LoadResString("R52516", "版本：") + Global.g_sVersion + Environment.NewLine);
        }

        /// <summary>
        /// An isLocal of 0 reports the server computer, and any other value reports the client
        /// computer.
        /// </summary>
        private string GetOccurLocation()
        {
            string errorOccurLocation = ResourceControl.LoadResString("R52509", "出错位置：") + Environment.NewLine;
            if (Global.g_connState.isLocal == 0)
            {
                return (errorOccurLocation + ResourceControl.LoadResString("R52510", "服务器计算机") + Environment.NewLine);
            }
            return (errorOccurLocation + ResourceControl.LoadResString("R52511", "客户计算机") + Environment.NewLine);
        }

        /// <summary>
        /// The empty AppendLine puts a blank line above the heading. The second version line reuses
        /// the R52516 label from GetSoftwareVersion but shows Environment.Version, the runtime
        /// version, rather than Global.g_sVersion.
        /// </summary>
        private string GetRunEnvironment()
        {
            StringBuilder environment = new StringBuilder();
            environment.AppendLine("");
            environment.AppendLine(ResourceControl.LoadResString("R52508", "运行环境"));
            environment.AppendLine(ResourceControl.LoadResString("R52512", "操作系统：") + Environment.OSVersion.ToString());
            environment.AppendLine(ResourceControl.LoadResString("R52516", "版本：") + Environment.Version.ToString());
            environment.AppendLine(ResourceControl.LoadResString("R52517", "用户：") + Environment.UserName);
            environment.AppendLine(ResourceControl.LoadResString("R52518", "语言：") + Application.CurrentCulture.Name);
            environment.AppendLine(ResourceControl.LoadResString("R52519", "日期格式：") + Application.CurrentCulture.DateTimeFormat.LongDatePattern);
            environment.AppendLine(ResourceControl.LoadResString("R52520", "时间格式：") + Application.CurrentCulture.DateTimeFormat.LongTimePattern);
            return environment.ToString();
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
            this.lblNumber = new Label();
            this.label3 = new Label();
            this.txtDesc = new TextBox();
            this.btnDetail = new Button();
            this.btnOk = new Button();
            this.btnHowTo = new Button();
            this.txtDetail = new TextBox();

            base.SuspendLayout();

            this.label1.AutoSize = true;
            this.label1.Location = new Point(12, 13);
            this.label1.Name = "label1";
            this.label1.Size = new Size(65, 12);
            this.label1.TabIndex = 0;
            this.label1.Tag = "16";
            this.label1.Text = "错误代码：";

            this.lblNumber.Location = new Point(97, 13);
            this.lblNumber.Name = "lblNumber";
            this.lblNumber.Size = new Size(99, 24);
            this.lblNumber.TabIndex = 1;

            this.label3.AutoSize = true;
            this.label3.Location = new Point(12, 37);
            this.label3.Name = "label3";
            this.label3.Size = new Size(53, 12);
            this.label3.TabIndex = 2;
            this.label3.Tag = "17";
            this.label3.Text = "错误描述";

            this.txtDesc.BackColor = SystemColors.Window;
            this.txtDesc.Location = new Point(12, 0x40);
            this.txtDesc.Multiline = true;
            this.txtDesc.Name = "txtDesc";
            this.txtDesc.ReadOnly = true;
            this.txtDesc.Size = new Size(0x1b7, 0x52);
            this.txtDesc.TabIndex = 3;

            this.btnDetail.Location = new Point(12, 0x98);
            this.btnDetail.Name = "btnDetail";
            this.btnDetail.Size = new Size(0x4b, 0x17);
            this.btnDetail.TabIndex = 4;
            this.btnDetail.Tag = "34";
            this.btnDetail.Text = "详细>>";
            this.btnDetail.UseVisualStyleBackColor = true;
            this.btnDetail.Click += new EventHandler(this.btnDetail_Click);

            this.btnOk.Location = new Point(0x127, 0x98);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new Size(0x4b, 0x17);
            this.btnOk.TabIndex = 5;
            this.btnOk.Tag = "1";
            this.btnOk.Text = "确定";
            this.btnOk.UseVisualStyleBackColor = true;
            this.btnOk.Click += new EventHandler(this.btnOk_Click);

            this.btnHowTo.Location = new Point(0x178, 0x98);
            this.btnHowTo.Name = "btnHowTo";
            this.btnHowTo.Size = new Size(0x4b, 0x17);
            this.btnHowTo.TabIndex = 6;
            this.btnHowTo.Tag = "R36";
            this.btnHowTo.Text = "如何做...";
            this.btnHowTo.UseVisualStyleBackColor = true;
            this.btnHowTo.Click += new EventHandler(this.btnHowTo_Click);

            this.txtDetail.BackColor = SystemColors.Window;
            this.txtDetail.Location = new Point(0x10, 0xc1);
            this.txtDetail.Multiline = true;
            this.txtDetail.Name = "txtDetail";
            this.txtDetail.ReadOnly = true;
            this.txtDetail.Size = new Size(0x1b3, 0xf4);
            this.txtDetail.TabIndex = 8;

            base.AutoScaleDimensions = new SizeF(6f, 12f);
            base.AutoScaleMode = AutoScaleMode.Font;
            base.ClientSize = new Size(0x1d0, 0x1bc);
            base.Controls.Add(this.txtDetail);
            base.Controls.Add(this.btnHowTo);
            base.Controls.Add(this.btnOk);
            base.Controls.Add(this.btnDetail);
            base.Controls.Add(this.txtDesc);
            base.Controls.Add(this.label3);
            base.Controls.Add(this.lblNumber);
            base.Controls.Add(this.label1);
            base.FormBorderStyle = FormBorderStyle.FixedDialog;
            base.MinimizeBox = false;
            base.Name = "frmPub_EchoError";
            this.Tag = "15";
            this.Text = "错误0";
            base.Load += new EventHandler(this.frmError_Load);
            base.ResumeLayout(false);
            base.PerformLayout();
        }
    }
}
