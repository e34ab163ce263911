using System ;
using System . Collections . Generic ;
using System . Linq ;
using System . Text ;
using System . Windows . Forms ;
using System . Drawing;

partial class ReconnectDialog
{
    /// <summary>
    /// 必需的设计器变量。
    /// </summary>
    private System.ComponentModel.IContainer components = null;

    /// <summary>
    /// 清理所有正在使用的资源。
    /// </summary>
    /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
    protected override void Dispose(bool disposing)
    {
        if (disposing && (components != null))
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    #region Windows 窗体设计器生成的代码

    /// <summary>
    /// 设计器支持所需的方法 - 不要
    /// 使用代码编辑器修改此方法的内容。
    /// </summary>
    private void InitializeComponent ( )
    {
        this . btnOk = new System . Windows . Forms . Button ( );
        this . btnCancel = new System . Windows . Forms . Button ( );
        this . label1 = new System . Windows . Forms . Label ( );
        this . SuspendLayout ( );
        // 
        // btnOk
        // 
        this . btnOk . Location = new System . Drawing . Point ( 158 , 55 );
        this . btnOk . Name = "btnOk";
        this . btnOk . Size = new System . Drawing . Size ( 75 , 23 );
        this . btnOk . TabIndex = 2;
        this . btnOk . Tag = "332";
        this . btnOk . Text = "确定";
        this . btnOk . UseVisualStyleBackColor = true;
        this . btnOk . Click += new System . EventHandler ( this . btnOk_Click );
        // 
        // btnCancel
        // 
        this . btnCancel . Location = new System . Drawing . Point ( 239 , 55 );
        this . btnCancel . Name = "btnCancel";
        this . btnCancel . Size = new System . Drawing . Size ( 75 , 23 );
        this . btnCancel . TabIndex = 3;
        this . btnCancel . Tag = "312";
        this . btnCancel . Text = "取消";
        this . btnCancel . UseVisualStyleBackColor = true;
        this . btnCancel . Click += new System . EventHandler ( this . btnCancel_Click );
        // 
        // label1
        // 
        this . label1 . Location = new System . Drawing . Point ( 12 , 18 );
        this . label1 . Name = "label1";
        this . label1 . Size = new System . Drawing . Size ( 296 , 31 );
        this . label1 . TabIndex = 4;
        this . label1 . Tag = "415";
        this . label1 . Text = "连接已断开，请尝试重新连接...";
        // 
        // frmPub_ReConnect
        // 
        this . AutoScaleDimensions = new System . Drawing . SizeF ( 6F , 12F );
        this . AutoScaleMode = System . Windows . Forms . AutoScaleMode . Font;
        this . ClientSize = new System . Drawing . Size ( 320 , 85 );
        this . Controls . Add ( this . label1 );
        this . Controls . Add ( this . btnCancel );
        this . Controls . Add ( this . btnOk );
        this . MinimizeBox = false;
        this . Name = "frmPub_ReConnect";
        this . Tag = "";
        this . Text = "";
        this . Load += new System . EventHandler ( this . frmPub_ReConnect_Load );
        this . ResumeLayout ( false );

    }

    #endregion
    private System.Windows.Forms.Button btnOk;
    private System.Windows.Forms.Button btnCancel;
    private System.Windows.Forms.Label label1;

}
