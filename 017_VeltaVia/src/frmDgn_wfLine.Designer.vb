<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_wfLine
#Region "Windows Form 设计器生成的代码"

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Private WithEvents txtToTask As System.Windows.Forms.TextBox
    Private WithEvents txtFromTask As System.Windows.Forms.TextBox
    Private WithEvents chkMf As System.Windows.Forms.CheckBox
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents _optCond_0 As System.Windows.Forms.RadioButton
    Private WithEvents _optCond_1 As System.Windows.Forms.RadioButton
    Private WithEvents cmdExp As System.Windows.Forms.Button
    Private WithEvents txtExp As System.Windows.Forms.TextBox
    Private WithEvents _SSTab1_TabPage0 As System.Windows.Forms.TabPage
    Private WithEvents Frame1 As System.Windows.Forms.GroupBox
    Private WithEvents Label5 As System.Windows.Forms.Label
    Private WithEvents _SSTab1_TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents SSTab1 As System.Windows.Forms.TabControl
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents optCond As System.Windows.Forms.RadioButton
    Private WithEvents optMf As System.Windows.Forms.RadioButton
    Private WithEvents _optMf_1 As System.Windows.Forms.RadioButton
    Private WithEvents _optMf_0 As System.Windows.Forms.RadioButton
    Private WithEvents txtJointNum As System.Windows.Forms.TextBox
    Private WithEvents cboJointType As Ocx11.MyCbo
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents txtLinkDesc As System.Windows.Forms.TextBox
    Friend WithEvents _SSTab1_TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnColor As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtToTask = New System.Windows.Forms.TextBox
        Me.txtFromTask = New System.Windows.Forms.TextBox
        Me.chkMf = New System.Windows.Forms.CheckBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.SSTab1 = New System.Windows.Forms.TabControl
        Me._SSTab1_TabPage0 = New System.Windows.Forms.TabPage
        Me._optCond_0 = New System.Windows.Forms.RadioButton
        Me._optCond_1 = New System.Windows.Forms.RadioButton
        Me.cmdExp = New System.Windows.Forms.Button
        Me.txtExp = New System.Windows.Forms.TextBox
        Me._SSTab1_TabPage1 = New System.Windows.Forms.TabPage
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me._optMf_1 = New System.Windows.Forms.RadioButton
        Me._optMf_0 = New System.Windows.Forms.RadioButton
        Me.txtJointNum = New System.Windows.Forms.TextBox
        Me.cboJointType = New Ocx11.MyCbo
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me._SSTab1_TabPage2 = New System.Windows.Forms.TabPage
        Me.btnColor = New System.Windows.Forms.Button
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.optCond = New System.Windows.Forms.RadioButton
        Me.optMf = New System.Windows.Forms.RadioButton
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtLinkDesc = New System.Windows.Forms.TextBox
        Me.SSTab1.SuspendLayout()
        Me._SSTab1_TabPage0.SuspendLayout()
        Me._SSTab1_TabPage1.SuspendLayout()
        Me.Frame1.SuspendLayout()
        Me._SSTab1_TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtToTask
        '
        Me.txtToTask.Location = New System.Drawing.Point(104, 40)
        Me.txtToTask.Name = "txtToTask"
        Me.txtToTask.Size = New System.Drawing.Size(157, 21)
        Me.txtToTask.TabIndex = 3
        '
        'txtFromTask
        '
        Me.txtFromTask.Location = New System.Drawing.Point(104, 16)
        Me.txtFromTask.Name = "txtFromTask"
        Me.txtFromTask.Size = New System.Drawing.Size(157, 21)
        Me.txtFromTask.TabIndex = 1
        '
        'chkMf
        '
        Me.chkMf.BackColor = System.Drawing.Color.Transparent
        Me.chkMf.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkMf.Enabled = False
        Me.chkMf.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkMf.Location = New System.Drawing.Point(280, 20)
        Me.chkMf.Name = "chkMf"
        Me.chkMf.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkMf.Size = New System.Drawing.Size(117, 19)
        Me.chkMf.TabIndex = 2
        Me.chkMf.TabStop = False
        Me.chkMf.Tag = "1046"
        Me.chkMf.Text = "并发环节(&P)"
        Me.chkMf.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(470, 337)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(75, 25)
        Me.cmdCancel.TabIndex = 10
        Me.cmdCancel.Tag = "32827"
        Me.cmdCancel.Text = "取消"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(389, 337)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(75, 25)
        Me.cmdOk.TabIndex = 9
        Me.cmdOk.Tag = "32841"
        Me.cmdOk.Text = "确定"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'SSTab1
        '
        Me.SSTab1.Controls.Add(Me._SSTab1_TabPage0)
        Me.SSTab1.Controls.Add(Me._SSTab1_TabPage1)
        Me.SSTab1.Controls.Add(Me._SSTab1_TabPage2)
        Me.SSTab1.ItemSize = New System.Drawing.Size(42, 18)
        Me.SSTab1.Location = New System.Drawing.Point(8, 96)
        Me.SSTab1.Name = "SSTab1"
        Me.SSTab1.SelectedIndex = 0
        Me.SSTab1.Size = New System.Drawing.Size(537, 235)
        Me.SSTab1.TabIndex = 4
        Me.SSTab1.Tag = "33852"
        '
        '_SSTab1_TabPage0
        '
        Me._SSTab1_TabPage0.BackColor = System.Drawing.Color.Transparent
        Me._SSTab1_TabPage0.Controls.Add(Me._optCond_0)
        Me._SSTab1_TabPage0.Controls.Add(Me._optCond_1)
        Me._SSTab1_TabPage0.Controls.Add(Me.cmdExp)
        Me._SSTab1_TabPage0.Controls.Add(Me.txtExp)
        Me._SSTab1_TabPage0.Location = New System.Drawing.Point(4, 22)
        Me._SSTab1_TabPage0.Name = "_SSTab1_TabPage0"
        Me._SSTab1_TabPage0.Size = New System.Drawing.Size(529, 209)
        Me._SSTab1_TabPage0.TabIndex = 0
        Me._SSTab1_TabPage0.Text = "跃迁条件"
        Me._SSTab1_TabPage0.UseVisualStyleBackColor = True
        '
        '_optCond_0
        '
        Me._optCond_0.BackColor = System.Drawing.Color.Transparent
        Me._optCond_0.Checked = True
        Me._optCond_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optCond_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optCond_0.Location = New System.Drawing.Point(10, 19)
        Me._optCond_0.Name = "_optCond_0"
        Me._optCond_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optCond_0.Size = New System.Drawing.Size(225, 19)
        Me._optCond_0.TabIndex = 5
        Me._optCond_0.TabStop = True
        Me._optCond_0.Tag = "33854"
        Me._optCond_0.Text = "&0. 无条件"
        Me._optCond_0.UseVisualStyleBackColor = False
        '
        '_optCond_1
        '
        Me._optCond_1.BackColor = System.Drawing.Color.Transparent
        Me._optCond_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optCond_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optCond_1.Location = New System.Drawing.Point(10, 44)
        Me._optCond_1.Name = "_optCond_1"
        Me._optCond_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optCond_1.Size = New System.Drawing.Size(225, 19)
        Me._optCond_1.TabIndex = 6
        Me._optCond_1.TabStop = True
        Me._optCond_1.Tag = "33862"
        Me._optCond_1.Text = "&1. 有条件"
        Me._optCond_1.UseVisualStyleBackColor = False
        '
        'cmdExp
        '
        Me.cmdExp.BackColor = System.Drawing.SystemColors.Control
        Me.cmdExp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdExp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdExp.Location = New System.Drawing.Point(412, 44)
        Me.cmdExp.Name = "cmdExp"
        Me.cmdExp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdExp.Size = New System.Drawing.Size(105, 23)
        Me.cmdExp.TabIndex = 7
        Me.cmdExp.Tag = "33870"
        Me.cmdExp.Text = "表达式编辑(&E)"
        Me.cmdExp.UseVisualStyleBackColor = True
        '
        'txtExp
        '
        Me.txtExp.Enabled = False
        Me.txtExp.Location = New System.Drawing.Point(10, 73)
        Me.txtExp.Multiline = True
        Me.txtExp.Name = "txtExp"
        Me.txtExp.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtExp.Size = New System.Drawing.Size(507, 124)
        Me.txtExp.TabIndex = 8
        '
        '_SSTab1_TabPage1
        '
        Me._SSTab1_TabPage1.BackColor = System.Drawing.Color.Transparent
        Me._SSTab1_TabPage1.Controls.Add(Me.Frame1)
        Me._SSTab1_TabPage1.Controls.Add(Me.Label5)
        Me._SSTab1_TabPage1.Location = New System.Drawing.Point(4, 22)
        Me._SSTab1_TabPage1.Name = "_SSTab1_TabPage1"
        Me._SSTab1_TabPage1.Size = New System.Drawing.Size(529, 209)
        Me._SSTab1_TabPage1.TabIndex = 1
        Me._SSTab1_TabPage1.Text = "汇合类型"
        Me._SSTab1_TabPage1.UseVisualStyleBackColor = True
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.Color.Transparent
        Me.Frame1.Controls.Add(Me._optMf_1)
        Me.Frame1.Controls.Add(Me._optMf_0)
        Me.Frame1.Controls.Add(Me.txtJointNum)
        Me.Frame1.Controls.Add(Me.cboJointType)
        Me.Frame1.Controls.Add(Me.Label4)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(8, 108)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(513, 95)
        Me.Frame1.TabIndex = 14
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = "33881"
        Me.Frame1.Text = "独立"
        '
        '_optMf_1
        '
        Me._optMf_1.BackColor = System.Drawing.Color.Transparent
        Me._optMf_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optMf_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optMf_1.Location = New System.Drawing.Point(24, 49)
        Me._optMf_1.Name = "_optMf_1"
        Me._optMf_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optMf_1.Size = New System.Drawing.Size(50, 19)
        Me._optMf_1.TabIndex = 24
        Me._optMf_1.TabStop = True
        Me._optMf_1.Tag = "33893"
        Me._optMf_1.Text = "&2."
        Me._optMf_1.UseVisualStyleBackColor = False
        '
        '_optMf_0
        '
        Me._optMf_0.BackColor = System.Drawing.Color.Transparent
        Me._optMf_0.Checked = True
        Me._optMf_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optMf_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optMf_0.Location = New System.Drawing.Point(24, 23)
        Me._optMf_0.Name = "_optMf_0"
        Me._optMf_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optMf_0.Size = New System.Drawing.Size(465, 19)
        Me._optMf_0.TabIndex = 23
        Me._optMf_0.TabStop = True
        Me._optMf_0.Tag = "33895"
        Me._optMf_0.Text = "&1. 分配所有用户任务到独立任务，一个用户任务分配给一个独立任务"
        Me._optMf_0.UseVisualStyleBackColor = False
        '
        'txtJointNum
        '
        Me.txtJointNum.Location = New System.Drawing.Point(90, 46)
        Me.txtJointNum.MaxLength = 4
        Me.txtJointNum.Name = "txtJointNum"
        Me.txtJointNum.Size = New System.Drawing.Size(69, 21)
        Me.txtJointNum.TabIndex = 22
        Me.txtJointNum.Text = "0"
        '
        'cboJointType
        '
        Me.cboJointType.DisplayMember = "名称"
        Me.cboJointType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboJointType.ItemData = Nothing
        Me.cboJointType.Location = New System.Drawing.Point(165, 47)
        Me.cboJointType.Name = "cboJointType"
        Me.cboJointType.Size = New System.Drawing.Size(53, 20)
        Me.cboJointType.TabIndex = 25
        Me.cboJointType.ValueMember = "代号"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(224, 53)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(233, 19)
        Me.Label4.TabIndex = 26
        Me.Label4.Tag = "33898"
        Me.Label4.Text = "并发用户任务完成数量等于此值则汇合"
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(24, 28)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(465, 53)
        Me.Label5.TabIndex = 15
        Me.Label5.Tag = "33899"
        Me.Label5.Text = "定义汇合处理，当并发中任务留差汇合时出现汇合，产生多个独立任务"
        '
        '_SSTab1_TabPage2
        '
        Me._SSTab1_TabPage2.Controls.Add(Me.btnColor)
        Me._SSTab1_TabPage2.Controls.Add(Me.Label6)
        Me._SSTab1_TabPage2.Location = New System.Drawing.Point(4, 22)
        Me._SSTab1_TabPage2.Name = "_SSTab1_TabPage2"
        Me._SSTab1_TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me._SSTab1_TabPage2.Size = New System.Drawing.Size(529, 209)
        Me._SSTab1_TabPage2.TabIndex = 2
        Me._SSTab1_TabPage2.Tag = "42156"
        Me._SSTab1_TabPage2.Text = "指定颜色"
        Me._SSTab1_TabPage2.UseVisualStyleBackColor = True
        '
        'btnColor
        '
        Me.btnColor.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnColor.Location = New System.Drawing.Point(70, 14)
        Me.btnColor.Name = "btnColor"
        Me.btnColor.Size = New System.Drawing.Size(75, 23)
        Me.btnColor.TabIndex = 1
        Me.btnColor.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(21, 19)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(29, 12)
        Me.Label6.TabIndex = 0
        Me.Label6.Tag = "42152"
        Me.Label6.Text = "颜色"
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(20, 44)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(74, 16)
        Me.Label3.TabIndex = 13
        Me.Label3.Tag = "33855"
        Me.Label3.Text = "到用户任务："
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(20, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(74, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = "33853"
        Me.Label1.Text = "从用户任务："
        '
        'optCond
        '
        Me.optCond.Location = New System.Drawing.Point(0, 0)
        Me.optCond.Name = "optCond"
        Me.optCond.Size = New System.Drawing.Size(104, 24)
        Me.optCond.TabIndex = 0
        '
        'optMf
        '
        Me.optMf.Location = New System.Drawing.Point(0, 0)
        Me.optMf.Name = "optMf"
        Me.optMf.Size = New System.Drawing.Size(104, 24)
        Me.optMf.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(20, 68)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(74, 16)
        Me.Label2.TabIndex = 13
        Me.Label2.Tag = "33856"
        Me.Label2.Text = "链接描述："
        '
        'txtLinkDesc
        '
        Me.txtLinkDesc.Location = New System.Drawing.Point(104, 64)
        Me.txtLinkDesc.MaxLength = 10
        Me.txtLinkDesc.Name = "txtLinkDesc"
        Me.txtLinkDesc.Size = New System.Drawing.Size(157, 21)
        Me.txtLinkDesc.TabIndex = 3
        '
        'frmDgn_wfLine
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(552, 374)
        Me.Controls.Add(Me.txtLinkDesc)
        Me.Controls.Add(Me.txtToTask)
        Me.Controls.Add(Me.txtFromTask)
        Me.Controls.Add(Me.chkMf)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.SSTab1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_wfLine"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "46013"
        Me.Text = "编辑跃迁线"
        Me.SSTab1.ResumeLayout(False)
        Me._SSTab1_TabPage0.ResumeLayout(False)
        Me._SSTab1_TabPage0.PerformLayout()
        Me._SSTab1_TabPage1.ResumeLayout(False)
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me._SSTab1_TabPage2.ResumeLayout(False)
        Me._SSTab1_TabPage2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

End Class
