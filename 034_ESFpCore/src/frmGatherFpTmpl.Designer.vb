<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGatherFpTmpl
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmdMain = New System.Windows.Forms.Button
        Me.cmdSnd = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdTest = New System.Windows.Forms.Button
        Me.cmdReGather = New System.Windows.Forms.Button
        Me.GroupBox1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.PictureBox1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 42)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(227, 254)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Tag = "R45520"
        Me.GroupBox1.Text = "指纹采集区"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 229)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(125, 12)
        Me.Label2.TabIndex = 1
        Me.Label2.Tag = "R45515"
        Me.Label2.Text = "请按下手指，然后松开"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.PictureBox1.Location = New System.Drawing.Point(33, 40)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(150, 170)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(257, 12)
        Me.Label1.TabIndex = 1
        Me.Label1.Tag = "R45503"
        Me.Label1.Text = "请连接好指纹仪，点击[采集]按钮进行指纹采集"
        '
        'cmdMain
        '
        Me.cmdMain.Location = New System.Drawing.Point(256, 51)
        Me.cmdMain.Name = "cmdMain"
        Me.cmdMain.Size = New System.Drawing.Size(90, 25)
        Me.cmdMain.TabIndex = 2
        Me.cmdMain.Tag = "R45521"
        Me.cmdMain.Text = "采集主用手指"
        Me.cmdMain.UseVisualStyleBackColor = True
        '
        'cmdSnd
        '
        Me.cmdSnd.Location = New System.Drawing.Point(256, 82)
        Me.cmdSnd.Name = "cmdSnd"
        Me.cmdSnd.Size = New System.Drawing.Size(90, 25)
        Me.cmdSnd.TabIndex = 3
        Me.cmdSnd.Tag = "R45522"
        Me.cmdSnd.Text = "采集备用手指"
        Me.cmdSnd.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(256, 240)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(90, 25)
        Me.cmdOk.TabIndex = 6
        Me.cmdOk.Tag = "R45525"
        Me.cmdOk.Text = "确定(&O)"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(256, 271)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(90, 25)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Tag = "R45526"
        Me.cmdCancel.Text = "取消(&C)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdTest
        '
        Me.cmdTest.Location = New System.Drawing.Point(256, 113)
        Me.cmdTest.Name = "cmdTest"
        Me.cmdTest.Size = New System.Drawing.Size(90, 25)
        Me.cmdTest.TabIndex = 4
        Me.cmdTest.Tag = "R45523"
        Me.cmdTest.Text = "比对测试"
        Me.cmdTest.UseVisualStyleBackColor = True
        '
        'cmdReGather
        '
        Me.cmdReGather.Location = New System.Drawing.Point(256, 144)
        Me.cmdReGather.Name = "cmdReGather"
        Me.cmdReGather.Size = New System.Drawing.Size(90, 25)
        Me.cmdReGather.TabIndex = 5
        Me.cmdReGather.Tag = "R45524"
        Me.cmdReGather.Text = "停止采集"
        Me.cmdReGather.UseVisualStyleBackColor = True
        '
        'frmGatherFpTmpl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(358, 308)
        Me.Controls.Add(Me.cmdReGather)
        Me.Controls.Add(Me.cmdTest)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdSnd)
        Me.Controls.Add(Me.cmdMain)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.HelpButton = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGatherFpTmpl"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Tag = "R45519"
        Me.Text = "采集指纹"
        Me.TopMost = True
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmdMain As System.Windows.Forms.Button
    Friend WithEvents cmdSnd As System.Windows.Forms.Button
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdTest As System.Windows.Forms.Button
    Friend WithEvents cmdReGather As System.Windows.Forms.Button
End Class
