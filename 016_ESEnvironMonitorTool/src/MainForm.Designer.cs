partial class MainForm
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
        System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
        this.prg = new System.Windows.Forms.ProgressBar();
        this.btnDetect = new System.Windows.Forms.Button();
        this.pictureBox1 = new System.Windows.Forms.PictureBox();
        this.pnlTop = new System.Windows.Forms.Panel();
        this.label1 = new System.Windows.Forms.Label();
        this.pnlBottom = new System.Windows.Forms.Panel();
        this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
        this.pnlESExcel = new System.Windows.Forms.Panel();
        this.picESExcel = new System.Windows.Forms.PictureBox();
        this.lblESExcel = new System.Windows.Forms.Label();
        this.pnlESWps = new System.Windows.Forms.Panel();
        this.picESWps = new System.Windows.Forms.PictureBox();
        this.label4 = new System.Windows.Forms.Label();
        this.pnlESRunEnviron = new System.Windows.Forms.Panel();
        this.picESRunEnviron = new System.Windows.Forms.PictureBox();
        this.lblESRunEnviron = new System.Windows.Forms.Label();
        this.lblESInfo = new System.Windows.Forms.Label();
        this.grd = new System.Windows.Forms.DataGridView();
        this.rdoServer = new System.Windows.Forms.RadioButton();
        this.rdoClient = new System.Windows.Forms.RadioButton();
        this.lkRepairAll = new System.Windows.Forms.LinkLabel();
        ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
        this.pnlTop.SuspendLayout();
        this.pnlBottom.SuspendLayout();
        this.flowLayoutPanel1.SuspendLayout();
        this.pnlESExcel.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)(this.picESExcel)).BeginInit();
        this.pnlESWps.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)(this.picESWps)).BeginInit();
        this.pnlESRunEnviron.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)(this.picESRunEnviron)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.grd)).BeginInit();
        this.SuspendLayout();
        // 
        // prg
        // 
        this.prg.Location = new System.Drawing.Point(12, 79);
        this.prg.Name = "prg";
        this.prg.Size = new System.Drawing.Size(810, 10);
        this.prg.TabIndex = 1;
        this.prg.Value = 30;
        this.prg.Visible = false;
        // 
        // btnDetect
        // 
        this.btnDetect.Location = new System.Drawing.Point(747, 19);
        this.btnDetect.Name = "btnDetect";
        this.btnDetect.Size = new System.Drawing.Size(75, 43);
        this.btnDetect.TabIndex = 2;
        this.btnDetect.Tag = "70602";
        this.btnDetect.Text = "开始检测";
        this.btnDetect.UseVisualStyleBackColor = true;
        this.btnDetect.Click += new System.EventHandler(this.btnDetec_Click);
        // 
        // pictureBox1
        // 
        this.pictureBox1.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox1.BackgroundImage")));
        this.pictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
        this.pictureBox1.Location = new System.Drawing.Point(12, 15);
        this.pictureBox1.Name = "pictureBox1";
        this.pictureBox1.Size = new System.Drawing.Size(63, 58);
        this.pictureBox1.TabIndex = 3;
        this.pictureBox1.TabStop = false;
        // 
        // pnlTop
        // 
        this.pnlTop.BackColor = System.Drawing.SystemColors.GradientActiveCaption;
        this.pnlTop.Controls.Add(this.label1);
        this.pnlTop.Controls.Add(this.pictureBox1);
        this.pnlTop.Controls.Add(this.prg);
        this.pnlTop.Controls.Add(this.btnDetect);
        this.pnlTop.Location = new System.Drawing.Point(0, 0);
        this.pnlTop.Name = "pnlTop";
        this.pnlTop.Size = new System.Drawing.Size(834, 93);
        this.pnlTop.TabIndex = 4;
        // 
        // label1
        // 
        this.label1.AutoSize = true;
        this.label1.Location = new System.Drawing.Point(81, 34);
        this.label1.Name = "label1";
        this.label1.Size = new System.Drawing.Size(371, 12);
        this.label1.TabIndex = 4;
        this.label1.Tag = "70601";
        this.label1.Text = "此程序用于检测Excel服务器的运行环境，并针对检测结果给予修复。";
        // 
        // pnlBottom
        // 
        this.pnlBottom.Controls.Add(this.flowLayoutPanel1);
        this.pnlBottom.Controls.Add(this.lblESInfo);
        this.pnlBottom.Controls.Add(this.grd);
        this.pnlBottom.Controls.Add(this.rdoServer);
        this.pnlBottom.Controls.Add(this.rdoClient);
        this.pnlBottom.Controls.Add(this.lkRepairAll);
        this.pnlBottom.Location = new System.Drawing.Point(0, 100);
        this.pnlBottom.Name = "pnlBottom";
        this.pnlBottom.Size = new System.Drawing.Size(834, 385);
        this.pnlBottom.TabIndex = 5;
        this.pnlBottom.Click += new System.EventHandler(this.pnlBottom_Click);
        // 
        // flowLayoutPanel1
        // 
        this.flowLayoutPanel1.Controls.Add(this.pnlESExcel);
        this.flowLayoutPanel1.Controls.Add(this.pnlESWps);
        this.flowLayoutPanel1.Controls.Add(this.pnlESRunEnviron);
        this.flowLayoutPanel1.Location = new System.Drawing.Point(12, 3);
        this.flowLayoutPanel1.Name = "flowLayoutPanel1";
        this.flowLayoutPanel1.Size = new System.Drawing.Size(751, 100);
        this.flowLayoutPanel1.TabIndex = 16;
        // 
        // pnlESExcel
        // 
        this.pnlESExcel.Controls.Add(this.picESExcel);
        this.pnlESExcel.Controls.Add(this.lblESExcel);
        this.pnlESExcel.Location = new System.Drawing.Point(3, 3);
        this.pnlESExcel.Name = "pnlESExcel";
        this.pnlESExcel.Size = new System.Drawing.Size(90, 87);
        this.pnlESExcel.TabIndex = 10;
        // 
        // picESExcel
        // 
        this.picESExcel.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("picESExcel.BackgroundImage")));
        this.picESExcel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
        this.picESExcel.Location = new System.Drawing.Point(11, 6);
        this.picESExcel.Name = "picESExcel";
        this.picESExcel.Size = new System.Drawing.Size(63, 58);
        this.picESExcel.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
        this.picESExcel.TabIndex = 3;
        this.picESExcel.TabStop = false;
        this.picESExcel.Click += new System.EventHandler(this.picDetectObject_Click);
        this.picESExcel.MouseLeave += new System.EventHandler(this.picDetectObject_MouseLeave);
        this.picESExcel.MouseHover += new System.EventHandler(this.picDetectObject_MouseHover);
        // 
        // lblESExcel
        // 
        this.lblESExcel.Location = new System.Drawing.Point(4, 69);
        this.lblESExcel.Name = "lblESExcel";
        this.lblESExcel.Size = new System.Drawing.Size(83, 12);
        this.lblESExcel.TabIndex = 4;
        this.lblESExcel.Tag = "70603";
        this.lblESExcel.Text = "Excel环境";
        this.lblESExcel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
        // 
        // pnlESWps
        // 
        this.pnlESWps.Controls.Add(this.picESWps);
        this.pnlESWps.Controls.Add(this.label4);
        this.pnlESWps.Location = new System.Drawing.Point(99, 3);
        this.pnlESWps.Name = "pnlESWps";
        this.pnlESWps.Size = new System.Drawing.Size(90, 87);
        this.pnlESWps.TabIndex = 11;
        // 
        // picESWps
        // 
        this.picESWps.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("picESWps.BackgroundImage")));
        this.picESWps.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
        this.picESWps.Location = new System.Drawing.Point(11, 6);
        this.picESWps.Name = "picESWps";
        this.picESWps.Size = new System.Drawing.Size(63, 58);
        this.picESWps.TabIndex = 3;
        this.picESWps.TabStop = false;
        this.picESWps.Click += new System.EventHandler(this.picDetectObject_Click);
        this.picESWps.MouseLeave += new System.EventHandler(this.picDetectObject_MouseLeave);
        this.picESWps.MouseHover += new System.EventHandler(this.picDetectObject_MouseHover);
        // 
        // label4
        // 
        this.label4.Location = new System.Drawing.Point(3, 69);
        this.label4.Name = "label4";
        this.label4.Size = new System.Drawing.Size(84, 12);
        this.label4.TabIndex = 6;
        this.label4.Tag = "70649";
        this.label4.Text = "Wps环境";
        this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
        // 
        // pnlESRunEnviron
        // 
        this.pnlESRunEnviron.Controls.Add(this.picESRunEnviron);
        this.pnlESRunEnviron.Controls.Add(this.lblESRunEnviron);
        this.pnlESRunEnviron.Location = new System.Drawing.Point(195, 3);
        this.pnlESRunEnviron.Name = "pnlESRunEnviron";
        this.pnlESRunEnviron.Size = new System.Drawing.Size(90, 87);
        this.pnlESRunEnviron.TabIndex = 12;
        // 
        // picESRunEnviron
        // 
        this.picESRunEnviron.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("picESRunEnviron.BackgroundImage")));
        this.picESRunEnviron.Location = new System.Drawing.Point(11, 6);
        this.picESRunEnviron.Name = "picESRunEnviron";
        this.picESRunEnviron.Size = new System.Drawing.Size(63, 58);
        this.picESRunEnviron.TabIndex = 3;
        this.picESRunEnviron.TabStop = false;
        this.picESRunEnviron.Click += new System.EventHandler(this.picDetectObject_Click);
        this.picESRunEnviron.MouseLeave += new System.EventHandler(this.picDetectObject_MouseLeave);
        this.picESRunEnviron.MouseHover += new System.EventHandler(this.picDetectObject_MouseHover);
        // 
        // lblESRunEnviron
        // 
        this.lblESRunEnviron.Location = new System.Drawing.Point(6, 69);
        this.lblESRunEnviron.Name = "lblESRunEnviron";
        this.lblESRunEnviron.Size = new System.Drawing.Size(77, 12);
        this.lblESRunEnviron.TabIndex = 5;
        this.lblESRunEnviron.Tag = "70639";
        this.lblESRunEnviron.Text = "运行环境";
        this.lblESRunEnviron.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
        // 
        // lblESInfo
        // 
        this.lblESInfo.Location = new System.Drawing.Point(10, 366);
        this.lblESInfo.Name = "lblESInfo";
        this.lblESInfo.Size = new System.Drawing.Size(673, 12);
        this.lblESInfo.TabIndex = 15;
        // 
        // grd
        // 
        this.grd.AllowUserToAddRows = false;
        this.grd.BackgroundColor = System.Drawing.SystemColors.Control;
        this.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
        this.grd.Location = new System.Drawing.Point(12, 112);
        this.grd.Name = "grd";
        this.grd.RowTemplate.Height = 23;
        this.grd.Size = new System.Drawing.Size(810, 246);
        this.grd.TabIndex = 14;
        this.grd.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.grd_CellContentClick);
        // 
        // rdoServer
        // 
        this.rdoServer.AutoSize = true;
        this.rdoServer.Location = new System.Drawing.Point(763, 364);
        this.rdoServer.Name = "rdoServer";
        this.rdoServer.Size = new System.Drawing.Size(59, 16);
        this.rdoServer.TabIndex = 13;
        this.rdoServer.TabStop = true;
        this.rdoServer.Tag = "70607";
        this.rdoServer.Text = "服务端";
        this.rdoServer.UseVisualStyleBackColor = true;
        // 
        // rdoClient
        // 
        this.rdoClient.AutoSize = true;
        this.rdoClient.Checked = true;
        this.rdoClient.Location = new System.Drawing.Point(689, 364);
        this.rdoClient.Name = "rdoClient";
        this.rdoClient.Size = new System.Drawing.Size(59, 16);
        this.rdoClient.TabIndex = 13;
        this.rdoClient.TabStop = true;
        this.rdoClient.Tag = "70606";
        this.rdoClient.Text = "客户端";
        this.rdoClient.UseVisualStyleBackColor = true;
        // 
        // lkRepairAll
        // 
        this.lkRepairAll.Location = new System.Drawing.Point(674, 88);
        this.lkRepairAll.Name = "lkRepairAll";
        this.lkRepairAll.Size = new System.Drawing.Size(148, 21);
        this.lkRepairAll.TabIndex = 9;
        this.lkRepairAll.TabStop = true;
        this.lkRepairAll.Tag = "70604";
        this.lkRepairAll.Text = "一键修复";
        this.lkRepairAll.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
        this.lkRepairAll.Visible = false;
        this.lkRepairAll.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lkRepairAll_LinkClicked);
        // 
        // MainForm
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.BackColor = System.Drawing.Color.White;
        this.ClientSize = new System.Drawing.Size(834, 485);
        this.Controls.Add(this.pnlBottom);
        this.Controls.Add(this.pnlTop);
        this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
        this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
        this.MaximizeBox = false;
        this.Name = "MainForm";
        this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
        this.Tag = "70600";
        this.Text = "Excel服务器检测工具";
        this.Load += new System.EventHandler(this.MainForm_Load);
        ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
        this.pnlTop.ResumeLayout(false);
        this.pnlTop.PerformLayout();
        this.pnlBottom.ResumeLayout(false);
        this.pnlBottom.PerformLayout();
        this.flowLayoutPanel1.ResumeLayout(false);
        this.pnlESExcel.ResumeLayout(false);
        this.pnlESExcel.PerformLayout();
        ((System.ComponentModel.ISupportInitialize)(this.picESExcel)).EndInit();
        this.pnlESWps.ResumeLayout(false);
        ((System.ComponentModel.ISupportInitialize)(this.picESWps)).EndInit();
        this.pnlESRunEnviron.ResumeLayout(false);
        ((System.ComponentModel.ISupportInitialize)(this.picESRunEnviron)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.grd)).EndInit();
        this.ResumeLayout(false);

    }

    #endregion

    private System.Windows.Forms.ProgressBar prg;
    private System.Windows.Forms.Button btnDetect;
    private System.Windows.Forms.PictureBox pictureBox1;
    private System.Windows.Forms.Panel pnlTop;
    private System.Windows.Forms.Panel pnlBottom;
    private System.Windows.Forms.Label label1;

    private System.Windows.Forms.Label lblESExcel;
    private System.Windows.Forms.PictureBox picESExcel;

    private System.Windows.Forms.Label label4;
    private System.Windows.Forms.Label lblESRunEnviron;
    private System.Windows.Forms.PictureBox picESRunEnviron;
    private System.Windows.Forms.PictureBox picESWps;
    private System.Windows.Forms.LinkLabel lkRepairAll;
    private System.Windows.Forms.Panel pnlESExcel;
    private System.Windows.Forms.Panel pnlESRunEnviron;
    private System.Windows.Forms.Panel pnlESWps;
    private System.Windows.Forms.RadioButton rdoServer;
    private System.Windows.Forms.RadioButton rdoClient;
    private System.Windows.Forms.DataGridView grd;
    private System.Windows.Forms.Label lblESInfo;
    private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
}
