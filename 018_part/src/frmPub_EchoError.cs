/*
 * Modal error dialog that shows an error number, a description and a detail box with runtime
 * environment facts. Callers use ShowAndReturn, which stores the number, description and source in
 * fields before calling ShowDialog; the Load handler then copies them into the controls, so the
 * fields must be set before the form loads. The detail button flips m_bDetailFlag, and ChangeState
 * uses it to set the button caption and switch the window between a short and a tall height. The
 * detail text is built once at load from GetErr and GetInfo.
 */
using System;
using System.Text;
using System.Windows.Forms;

/// 错误窗口，主要根据Number

public class frmPub_EchoError : baseForm
{
  #region 成员变量

  /// <summary>
  /// 错误码
  /// </summary>
  private int     m_iErrNum;

  /// <summary>
  /// 错误描述
  /// </summary>
  private string  m_sErrDesc = ""; 

  /// <summary>
  /// 错误产生源
  /// </summary>
  private string  m_sErrSource = "";

  /// <summary>
  /// 是否显示错误细节
  /// </summary>
  bool            m_bDetailFlag;

  private System.ComponentModel.IContainer components = null;
  private System.Windows.Forms.Label label1;
  private System.Windows.Forms.Label lblNumber;
  private System.Windows.Forms.Label label3;
  private System.Windows.Forms.TextBox txtDesc;
  private System.Windows.Forms.Button btnDetail;
  private System.Windows.Forms.Button btnOk;
  private System.Windows.Forms.Button btnHowTo;
  private System.Windows.Forms.TextBox txtDetail;

  #endregion

  #region 构造函数

  public frmPub_EchoError()
	{
    InitializeComponent();    
	}

  #endregion

  #region 加载时读取常规资源串
  private void frmPub_EchoError_Load(object sender, EventArgs e)
  {
    // The dialog always opens collapsed, which matches m_bDetailFlag starting as false.
    HideDetail();
    lblNumber.Text=m_iErrNum.ToString();
    txtDesc.Text=m_sErrDesc;
    // An empty source keeps the designer title as the caption.
    if(!string.IsNullOrEmpty(m_sErrSource))
      this.Text=m_sErrSource;

    // The detail text is filled only here, so values changed after loading are not shown.
    txtDetail.Text=GetErr()+Environment.NewLine+GetInfo();
  }

  #endregion

  #region 事件处理

  private void btnDetail_Click(object sender, EventArgs e)
  {
    m_bDetailFlag=!m_bDetailFlag;
    ChangeState();    
  }
  /// <summary>
  /// Captions come from R35/R34 with the Chinese text as fallback; the caption names the state the
  /// next click will switch to.
  /// </summary>
  private void ChangeState()
  {
    if (m_bDetailFlag)
    {
      btnDetail.Text=ResourceControl.LoadResString("R35","摘要<<");
      ShowDetail();
    }
    else
    {
      btnDetail.Text=ResourceControl.LoadResString("R34","详细>>");
      HideDetail();
    }
  }

  private void btnOk_Click(object sender, EventArgs e)
  {
    DialogResult=DialogResult.OK;
    Close();
  }
  
  private void ShowDetail()
  {
    // Width stays 480; 490 is tall enough to reveal txtDetail (top 193, height 244).
    this.Width  = 480;
    this.Height = 490;
  }

  private void HideDetail()
  {
    // At 220 the window ends just below the button row (top 152, height 23), which hides
    // txtDetail.
    this.Width  = 480;
    this.Height = 220;
  }

  /// <summary>
  /// 和自定义的错误类关联
  /// </summary>
  /// <param name="parent"></param>
  /// <param name="number"></param>
  /// <param name="description"></param>
  /// <param name="source"></param>
  /// <returns></returns>
  public DialogResult ShowAndReturn(Form parent, int number, string description, string source)
  {
    m_iErrNum=number;
    m_sErrDesc=description;
    m_sErrSource=source;
    //窗体首先显示的位置为父窗体的正中间位置
    StartPosition = FormStartPosition.CenterParent;
    // Returns OK when either button is clicked; closing through the title bar gives the standard
    // Cancel result.
    return (ShowDialog(parent));	
  }

  /// <summary>
  /// Behaves exactly like btnOk: sets OK and closes.
  /// </summary>
  private void btnHowTo_Click(object sender, EventArgs e)
  {
    DialogResult=DialogResult.OK;
    Close();
  }
  #endregion

  #region 获取提示、调试信息内容
  
  /// <summary>
  /// 获取错误针对性信息
  /// </summary>
  /// <returns></returns>
  private string GetErr()
  {
    // Example for number 5 and description "x": "错误代码：5", newline, "错误描述：x", newline.
    return ResourceControl.LoadResString("R52501","错误代码：")+m_iErrNum.ToString()+
      Environment.NewLine+ResourceControl.LoadResString("R52502","错误描述：")+m_sErrDesc+Environment.NewLine;
  }
  
  /// <summary>
  /// 获取出错时并机器状态相关的提示及检查信息
  /// </summary>
  /// <returns></returns>
  private string GetInfo()
  {
    return GetSystemInfo();    
  }

  /// <summary>
  /// 获取系统基本信息
  /// </summary>
  /// <returns></returns>
  private string GetSystemInfo()
  {
    System.Text.StringBuilder sb = new StringBuilder();
    // Blank first line, together with the trailing newline of GetErr and the separator added at
    // load, leaves a gap before the environment block.
    sb.AppendLine("");
    sb.AppendLine(ResourceControl.LoadResString("R52508","运行环境"));
    sb.AppendLine(ResourceControl.LoadResString("R52512","操作系统：")+Environment.OSVersion.ToString());
    sb.AppendLine(ResourceControl.LoadResString("R52516","版本：")+Environment.Version.ToString());
    sb.AppendLine(ResourceControl.LoadResString("R52517","用户：")+Environment.UserName);
    sb.AppendLine(ResourceControl.LoadResString("R52518","语言：")+ Application.CurrentCulture.Name);
    sb.AppendLine(ResourceControl.LoadResString("R52519","日期格式：")+Application.CurrentCulture.DateTimeFormat.LongDatePattern);
    sb.AppendLine(ResourceControl.LoadResString("R52520","时间格式：")+Application.CurrentCulture.DateTimeFormat.LongTimePattern);
    return sb.ToString();    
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
    this.label1 = new System.Windows.Forms.Label();
    this.lblNumber = new System.Windows.Forms.Label();
    this.label3 = new System.Windows.Forms.Label();
    this.txtDesc = new System.Windows.Forms.TextBox();
    this.btnDetail = new System.Windows.Forms.Button();
    this.btnOk = new System.Windows.Forms.Button();
    this.btnHowTo = new System.Windows.Forms.Button();
    this.txtDetail = new System.Windows.Forms.TextBox();
    this.SuspendLayout();
    // 
    // label1
    // 
    this.label1.AutoSize = true;
    this.label1.Location = new System.Drawing.Point(12, 13);
    this.label1.Name = "label1";
    this.label1.Size = new System.Drawing.Size(65, 12);
    this.label1.TabIndex = 0;
    this.label1.Tag = "16";
    this.label1.Text = "错误代码：";
    // 
    // lblNumber
    // 
    this.lblNumber.Location = new System.Drawing.Point(97, 13);
    this.lblNumber.Name = "lblNumber";
    this.lblNumber.Size = new System.Drawing.Size(99, 24);
    this.lblNumber.TabIndex = 1;
    // 
    // label3
    // 
    this.label3.AutoSize = true;
    this.label3.Location = new System.Drawing.Point(12, 37);
    this.label3.Name = "label3";
    this.label3.Size = new System.Drawing.Size(53, 12);
    this.label3.TabIndex = 2;
    this.label3.Tag = "17";
    this.label3.Text = "错误描述";
    // 
    // txtDesc
    // 
    this.txtDesc.BackColor = System.Drawing.SystemColors.Window;
    this.txtDesc.Enabled = false;
    this.txtDesc.Location = new System.Drawing.Point(12, 64);
    this.txtDesc.Multiline = true;
    this.txtDesc.Name = "txtDesc";
    this.txtDesc.ReadOnly = true;
    this.txtDesc.Size = new System.Drawing.Size(439, 82);
    this.txtDesc.TabIndex = 3;
    // 
    // btnDetail
    // 
    this.btnDetail.Location = new System.Drawing.Point(12, 152);
    this.btnDetail.Name = "btnDetail";
    this.btnDetail.Size = new System.Drawing.Size(75, 23);
    this.btnDetail.TabIndex = 4;
    this.btnDetail.Tag = "34";
    this.btnDetail.Text = "详细>>";
    this.btnDetail.UseVisualStyleBackColor = true;
    this.btnDetail.Click += new System.EventHandler(this.btnDetail_Click);
    // 
    // btnOk
    // 
    this.btnOk.Location = new System.Drawing.Point(295, 152);
    this.btnOk.Name = "btnOk";
    this.btnOk.Size = new System.Drawing.Size(75, 23);
    this.btnOk.TabIndex = 5;
    this.btnOk.Tag = "1";
    this.btnOk.Text = "确定";
    this.btnOk.UseVisualStyleBackColor = true;
    this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
    // 
    // btnHowTo
    // 
    this.btnHowTo.Location = new System.Drawing.Point(376, 152);
    this.btnHowTo.Name = "btnHowTo";
    this.btnHowTo.Size = new System.Drawing.Size(75, 23);
    this.btnHowTo.TabIndex = 6;
    this.btnHowTo.Tag = "R36";
    this.btnHowTo.Text = "如何做...";
    this.btnHowTo.UseVisualStyleBackColor = true;
    this.btnHowTo.Click += new System.EventHandler(this.btnHowTo_Click);
    // 
    // txtDetail
    // 
    this.txtDetail.BackColor = System.Drawing.SystemColors.Window;
    this.txtDetail.Enabled = false;
    this.txtDetail.Location = new System.Drawing.Point(16, 193);
    this.txtDetail.Multiline = true;
    this.txtDetail.Name = "txtDetail";
    this.txtDetail.ReadOnly = true;
    this.txtDetail.Size = new System.Drawing.Size(435, 244);
    this.txtDetail.TabIndex = 8;
    // 
    // frmPub_EchoError
    // 
    this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
    this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
    this.ClientSize = new System.Drawing.Size(464, 444);
    this.Controls.Add(this.txtDetail);
    this.Controls.Add(this.btnHowTo);
    this.Controls.Add(this.btnOk);
    this.Controls.Add(this.btnDetail);
    this.Controls.Add(this.txtDesc);
    this.Controls.Add(this.label3);
    this.Controls.Add(this.lblNumber);
    this.Controls.Add(this.label1);
    this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
    this.MaximizeBox = false;
    this.MinimizeBox = false;
    this.Name = "frmPub_EchoError";
    this.Tag = "15";
    this.Text = "错误";
    this.Load += new System.EventHandler(this.frmPub_EchoError_Load);
    this.ResumeLayout(false);
    this.PerformLayout();
  }
}
