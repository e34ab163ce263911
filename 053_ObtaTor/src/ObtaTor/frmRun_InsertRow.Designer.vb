Option Compare Text
Namespace ObtaTor
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRun_InsertRow
    Inherits BaseDialogForm

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    Private WithEvents cmdOk As MetroFramework.Controls.MetroButton
    Private WithEvents cmdCancel As MetroFramework.Controls.MetroButton
    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdOk = New MetroFramework.Controls.MetroButton()
        Me.cmdCancel = New MetroFramework.Controls.MetroButton()
        Me.lblPrompt = New MetroFramework.Controls.MetroLabel()
        Me.txtNum = New MetroFramework.Controls.MetroTextBox()
        Me.grpDiRection = New System.Windows.Forms.GroupBox()
        Me.rdoDown = New MetroFramework.Controls.MetroRadioButton()
        Me.rdoUp = New MetroFramework.Controls.MetroRadioButton()
        Me.grpDiRection.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Highlight = True
        Me.cmdOk.Location = New System.Drawing.Point(163, 150)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(60, 23)
        Me.cmdOk.TabIndex = 0
        Me.cmdOk.Tag = "R1"
        Me.cmdOk.Text = "确定"
        Me.cmdOk.UseSelectable = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(229, 150)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(60, 23)
        Me.cmdCancel.TabIndex = 0
        Me.cmdCancel.Tag = "2"
        Me.cmdCancel.Text = "取消"
        Me.cmdCancel.UseSelectable = True
        '
        'lblPrompt
        '
        Me.lblPrompt.AutoSize = True
        Me.lblPrompt.BackColor = System.Drawing.Color.Transparent
        Me.lblPrompt.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPrompt.FontSize = MetroFramework.MetroLabelSize.Small
        Me.lblPrompt.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPrompt.Location = New System.Drawing.Point(23, 40)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(128, 17)
        Me.lblPrompt.TabIndex = 0
        Me.lblPrompt.Tag = ""
        Me.lblPrompt.Text = "请输入要插入的行数："
        '
        'txtNum
        '
        '
        '
        '
        Me.txtNum.CustomButton.Image = Nothing
        Me.txtNum.CustomButton.Location = New System.Drawing.Point(242, 1)
        Me.txtNum.CustomButton.Name = ""
        Me.txtNum.CustomButton.Size = New System.Drawing.Size(23, 23)
        Me.txtNum.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.txtNum.CustomButton.TabIndex = 1
        Me.txtNum.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.txtNum.CustomButton.UseSelectable = True
        Me.txtNum.CustomButton.Visible = False
        Me.txtNum.Lines = New String() {"1"}
        Me.txtNum.Location = New System.Drawing.Point(23, 60)
        Me.txtNum.MaxLength = 32767
        Me.txtNum.Name = "txtNum"
        Me.txtNum.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtNum.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txtNum.SelectedText = "1"
        Me.txtNum.SelectionLength = 1
        Me.txtNum.SelectionStart = 0
        Me.txtNum.ShortcutsEnabled = True
        Me.txtNum.Size = New System.Drawing.Size(266, 25)
        Me.txtNum.TabIndex = 0
        Me.txtNum.Text = "1"
        Me.txtNum.UseSelectable = True
        Me.txtNum.WaterMarkColor = System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer))
        Me.txtNum.WaterMarkFont = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        Me.txtNum.WordWrap = True
        '
        'grpDiRection
        '
        Me.grpDiRection.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpDiRection.BackColor = System.Drawing.Color.Transparent
        Me.grpDiRection.Controls.Add(Me.rdoDown)
        Me.grpDiRection.Controls.Add(Me.rdoUp)
        Me.grpDiRection.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(134, Byte))
        Me.grpDiRection.ForeColor = System.Drawing.SystemColors.ControlText
        Me.grpDiRection.Location = New System.Drawing.Point(23, 91)
        Me.grpDiRection.Name = "grpDiRection"
        Me.grpDiRection.Size = New System.Drawing.Size(264, 53)
        Me.grpDiRection.TabIndex = 0
        Me.grpDiRection.TabStop = False
        Me.grpDiRection.Tag = "28639"
        Me.grpDiRection.Text = "插行方向"
        '
        'rdoDown
        '
        Me.rdoDown.BackColor = System.Drawing.Color.Transparent
        Me.rdoDown.Checked = True
        Me.rdoDown.Cursor = System.Windows.Forms.Cursors.Default
        Me.rdoDown.ForeColor = System.Drawing.SystemColors.ControlText
        Me.rdoDown.Location = New System.Drawing.Point(134, 22)
        Me.rdoDown.Name = "rdoDown"
        Me.rdoDown.Size = New System.Drawing.Size(113, 19)
        Me.rdoDown.TabIndex = 0
        Me.rdoDown.TabStop = True
        Me.rdoDown.Tag = "28641"
        Me.rdoDown.Text = "下方插入"
        Me.rdoDown.UseSelectable = True
        '
        'rdoUp
        '
        Me.rdoUp.BackColor = System.Drawing.Color.Transparent
        Me.rdoUp.Cursor = System.Windows.Forms.Cursors.Default
        Me.rdoUp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.rdoUp.Location = New System.Drawing.Point(15, 22)
        Me.rdoUp.Name = "rdoUp"
        Me.rdoUp.Size = New System.Drawing.Size(113, 19)
        Me.rdoUp.TabIndex = 0
        Me.rdoUp.Tag = "28640"
        Me.rdoUp.Text = "上方插入"
        Me.rdoUp.UseSelectable = True
        '
        'frmRun_InsertRow
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(310, 182)
        Me.Controls.Add(Me.grpDiRection)
        Me.Controls.Add(Me.txtNum)
        Me.Controls.Add(Me.lblPrompt)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdCancel)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(184, 250)
        Me.Name = "frmRun_InsertRow"
        Me.Resizable = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Tag = "R14"
        Me.Text = "提示"
        Me.grpDiRection.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents lblPrompt As MetroFramework.Controls.MetroLabel
    Private WithEvents txtNum As MetroFramework.Controls.MetroTextBox
    Private WithEvents grpDiRection As System.Windows.Forms.GroupBox
    Private WithEvents rdoDown As MetroFramework.Controls.MetroRadioButton
    Private WithEvents rdoUp As MetroFramework.Controls.MetroRadioButton
End Class
End Namespace
