Namespace ExcelUi
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAdm_CaseFldCellFormat
    Inherits BaseDialogForm

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAdm_CaseFldCellFormat))
        Me.TabFill = New System.Windows.Forms.TabPage()
        Me.ClearBackgroundColorButton = New System.Windows.Forms.Button()
        Me.BackgroundColorComboBox = New System.Windows.Forms.ComboBox()
        Me.BackgroundColorLabel = New System.Windows.Forms.Label()
        Me.TabBorder = New System.Windows.Forms.TabPage()
        Me.HintLabel = New System.Windows.Forms.Label()
        Me.BorderGroup = New System.Windows.Forms.GroupBox()
        Me.BorderRightButton = New System.Windows.Forms.Button()
        Me.BorderLeftButton = New System.Windows.Forms.Button()
        Me.BorderBottomButton = New System.Windows.Forms.Button()
        Me.BorderTopButton = New System.Windows.Forms.Button()
        Me.PreviewLabel = New System.Windows.Forms.Label()
        Me.PresetGroup = New System.Windows.Forms.GroupBox()
        Me.BorderOuterButton = New System.Windows.Forms.Button()
        Me.BorderNoneButton = New System.Windows.Forms.Button()
        Me.LineGroup = New System.Windows.Forms.GroupBox()
        Me.LinePanel = New System.Windows.Forms.Panel()
        Me.BorderStyle14Label = New System.Windows.Forms.Label()
        Me.BorderStyle13Label = New System.Windows.Forms.Label()
        Me.BorderStyle12Label = New System.Windows.Forms.Label()
        Me.BorderStyle11Label = New System.Windows.Forms.Label()
        Me.BorderStyle7Label = New System.Windows.Forms.Label()
        Me.BorderStyle6Label = New System.Windows.Forms.Label()
        Me.BorderStyle3Label = New System.Windows.Forms.Label()
        Me.BorderStyle1Label = New System.Windows.Forms.Label()
        Me.BorderColorComboBox = New System.Windows.Forms.ComboBox()
        Me.LineColorLabel = New System.Windows.Forms.Label()
        Me.LineStyleLabel = New System.Windows.Forms.Label()
        Me.Tabs = New System.Windows.Forms.TabControl()
        Me.FontTab = New System.Windows.Forms.TabPage()
        Me.cboTxtFont = New Ocx11.MyNoEditCbo()
        Me.FontColorComboBox = New System.Windows.Forms.ComboBox()
        Me.FontColorLabel = New System.Windows.Forms.Label()
        Me.FontStyleLabel = New System.Windows.Forms.Label()
        Me.OkButton = New MetroFramework.Controls.MetroButton()
        Me.CancelButton = New MetroFramework.Controls.MetroButton()
        Me.TabFill.SuspendLayout()
        Me.TabBorder.SuspendLayout()
        Me.BorderGroup.SuspendLayout()
        Me.PresetGroup.SuspendLayout()
        Me.LineGroup.SuspendLayout()
        Me.LinePanel.SuspendLayout()
        Me.Tabs.SuspendLayout()
        Me.FontTab.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabFill
        '
        Me.TabFill.Controls.Add(Me.ClearBackgroundColorButton)
        Me.TabFill.Controls.Add(Me.BackgroundColorComboBox)
        Me.TabFill.Controls.Add(Me.BackgroundColorLabel)
        Me.TabFill.Location = New System.Drawing.Point(4, 26)
        Me.TabFill.Name = "tabFill"
        Me.TabFill.Padding = New System.Windows.Forms.Padding(3)
        Me.TabFill.Size = New System.Drawing.Size(580, 324)
        Me.TabFill.TabIndex = 1
        Me.TabFill.Tag = "61709"
        Me.TabFill.Text = "填充"
        Me.TabFill.UseVisualStyleBackColor = True
        '
        'ClearBackgroundColorButton
        '
        Me.ClearBackgroundColorButton.Location = New System.Drawing.Point(24, 71)
        Me.ClearBackgroundColorButton.Name = "btnBackgroundColorClear"
        Me.ClearBackgroundColorButton.Size = New System.Drawing.Size(121, 23)
        Me.ClearBackgroundColorButton.TabIndex = 2
        Me.ClearBackgroundColorButton.Tag = "61711"
        Me.ClearBackgroundColorButton.Text = "无颜色"
        Me.ClearBackgroundColorButton.UseVisualStyleBackColor = True
        '
        'BackgroundColorComboBox
        '
        Me.BackgroundColorComboBox.FormattingEnabled = True
        Me.BackgroundColorComboBox.Location = New System.Drawing.Point(24, 40)
        Me.BackgroundColorComboBox.Name = "cboBackgroundColor"
        Me.BackgroundColorComboBox.Size = New System.Drawing.Size(121, 25)
        Me.BackgroundColorComboBox.TabIndex = 1
        '
        'BackgroundColorLabel
        '
        Me.BackgroundColorLabel.AutoSize = True
        Me.BackgroundColorLabel.Location = New System.Drawing.Point(21, 20)
        Me.BackgroundColorLabel.Name = "Label4"
        Me.BackgroundColorLabel.Size = New System.Drawing.Size(47, 17)
        Me.BackgroundColorLabel.TabIndex = 0
        Me.BackgroundColorLabel.Tag = "61710"
        Me.BackgroundColorLabel.Text = "背景色:"
        '
        'TabBorder
        '
        Me.TabBorder.Controls.Add(Me.HintLabel)
        Me.TabBorder.Controls.Add(Me.BorderGroup)
        Me.TabBorder.Controls.Add(Me.PresetGroup)
        Me.TabBorder.Controls.Add(Me.LineGroup)
        Me.TabBorder.Location = New System.Drawing.Point(4, 26)
        Me.TabBorder.Name = "tabBorder"
        Me.TabBorder.Padding = New System.Windows.Forms.Padding(3)
        Me.TabBorder.Size = New System.Drawing.Size(580, 324)
        Me.TabBorder.TabIndex = 0
        Me.TabBorder.Tag = "61701"
        Me.TabBorder.Text = "边框"
        Me.TabBorder.UseVisualStyleBackColor = True
        '
        'HintLabel
        '
        Me.HintLabel.AutoSize = True
        Me.HintLabel.Location = New System.Drawing.Point(20, 232)
        Me.HintLabel.Name = "Label3"
        Me.HintLabel.Size = New System.Drawing.Size(308, 17)
        Me.HintLabel.TabIndex = 3
        Me.HintLabel.Tag = "61707"
        Me.HintLabel.Text = "单击预置选项，预览草图及上面的按钮可以添加边框样式"
        '
        'BorderGroup
        '
        Me.BorderGroup.Controls.Add(Me.BorderRightButton)
        Me.BorderGroup.Controls.Add(Me.BorderLeftButton)
        Me.BorderGroup.Controls.Add(Me.BorderBottomButton)
        Me.BorderGroup.Controls.Add(Me.BorderTopButton)
        Me.BorderGroup.Controls.Add(Me.PreviewLabel)
        Me.BorderGroup.Location = New System.Drawing.Point(147, 83)
        Me.BorderGroup.Name = "GroupBox3"
        Me.BorderGroup.Size = New System.Drawing.Size(266, 146)
        Me.BorderGroup.TabIndex = 2
        Me.BorderGroup.TabStop = False
        Me.BorderGroup.Tag = "61701"
        Me.BorderGroup.Text = "边框"
        '
        'BorderRightButton
        '
        Me.BorderRightButton.BackgroundImage = CType(resources.GetObject("btnBorderRight.BackgroundImage"), System.Drawing.Image)
        Me.BorderRightButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BorderRightButton.Location = New System.Drawing.Point(227, 104)
        Me.BorderRightButton.Name = "btnBorderRight"
        Me.BorderRightButton.Size = New System.Drawing.Size(20, 20)
        Me.BorderRightButton.TabIndex = 9
        Me.BorderRightButton.UseVisualStyleBackColor = True
        Me.BorderRightButton.Visible = False
        '
        'BorderLeftButton
        '
        Me.BorderLeftButton.BackgroundImage = CType(resources.GetObject("btnBorderLeft.BackgroundImage"), System.Drawing.Image)
        Me.BorderLeftButton.Location = New System.Drawing.Point(36, 103)
        Me.BorderLeftButton.Name = "btnBorderLeft"
        Me.BorderLeftButton.Size = New System.Drawing.Size(20, 20)
        Me.BorderLeftButton.TabIndex = 4
        Me.BorderLeftButton.UseVisualStyleBackColor = True
        Me.BorderLeftButton.Visible = False
        '
        'BorderBottomButton
        '
        Me.BorderBottomButton.BackgroundImage = CType(resources.GetObject("btnBorderBottom.BackgroundImage"), System.Drawing.Image)
        Me.BorderBottomButton.Location = New System.Drawing.Point(9, 79)
        Me.BorderBottomButton.Name = "btnBorderBottom"
        Me.BorderBottomButton.Size = New System.Drawing.Size(20, 20)
        Me.BorderBottomButton.TabIndex = 2
        Me.BorderBottomButton.UseVisualStyleBackColor = True
        Me.BorderBottomButton.Visible = False
        '
        'BorderTopButton
        '
        Me.BorderTopButton.BackgroundImage = CType(resources.GetObject("btnBorderTop.BackgroundImage"), System.Drawing.Image)
        Me.BorderTopButton.Location = New System.Drawing.Point(10, 20)
        Me.BorderTopButton.Name = "btnBorderTop"
        Me.BorderTopButton.Size = New System.Drawing.Size(20, 20)
        Me.BorderTopButton.TabIndex = 0
        Me.BorderTopButton.UseVisualStyleBackColor = True
        Me.BorderTopButton.Visible = False
        '
        'PreviewLabel
        '
        Me.PreviewLabel.Location = New System.Drawing.Point(24, 26)
        Me.PreviewLabel.Margin = New System.Windows.Forms.Padding(0)
        Me.PreviewLabel.Name = "lblDisplay"
        Me.PreviewLabel.Size = New System.Drawing.Size(214, 86)
        Me.PreviewLabel.TabIndex = 8
        Me.PreviewLabel.Tag = "61706"
        Me.PreviewLabel.Text = "文本"
        Me.PreviewLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PresetGroup
        '
        Me.PresetGroup.Controls.Add(Me.BorderOuterButton)
        Me.PresetGroup.Controls.Add(Me.BorderNoneButton)
        Me.PresetGroup.Location = New System.Drawing.Point(147, 11)
        Me.PresetGroup.Name = "GroupBox2"
        Me.PresetGroup.Size = New System.Drawing.Size(266, 66)
        Me.PresetGroup.TabIndex = 1
        Me.PresetGroup.TabStop = False
        Me.PresetGroup.Tag = "61705"
        Me.PresetGroup.Text = "预置"
        '
        'BorderOuterButton
        '
        Me.BorderOuterButton.BackgroundImage = CType(resources.GetObject("btnBorderOuter.BackgroundImage"), System.Drawing.Image)
        Me.BorderOuterButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.BorderOuterButton.Location = New System.Drawing.Point(107, 17)
        Me.BorderOuterButton.Name = "btnBorderOuter"
        Me.BorderOuterButton.Size = New System.Drawing.Size(60, 40)
        Me.BorderOuterButton.TabIndex = 1
        Me.BorderOuterButton.UseVisualStyleBackColor = True
        '
        'BorderNoneButton
        '
        Me.BorderNoneButton.BackgroundImage = CType(resources.GetObject("btnBorderNone.BackgroundImage"), System.Drawing.Image)
        Me.BorderNoneButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.BorderNoneButton.Location = New System.Drawing.Point(37, 17)
        Me.BorderNoneButton.Name = "btnBorderNone"
        Me.BorderNoneButton.Size = New System.Drawing.Size(60, 40)
        Me.BorderNoneButton.TabIndex = 0
        Me.BorderNoneButton.UseVisualStyleBackColor = True
        '
        'LineGroup
        '
        Me.LineGroup.Controls.Add(Me.LinePanel)
        Me.LineGroup.Controls.Add(Me.BorderColorComboBox)
        Me.LineGroup.Controls.Add(Me.LineColorLabel)
        Me.LineGroup.Controls.Add(Me.LineStyleLabel)
        Me.LineGroup.Location = New System.Drawing.Point(11, 11)
        Me.LineGroup.Name = "GroupBox1"
        Me.LineGroup.Size = New System.Drawing.Size(125, 218)
        Me.LineGroup.TabIndex = 0
        Me.LineGroup.TabStop = False
        Me.LineGroup.Tag = "61702"
        Me.LineGroup.Text = "线条"
        '
        'LinePanel
        '
        Me.LinePanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LinePanel.Controls.Add(Me.BorderStyle14Label)
        Me.LinePanel.Controls.Add(Me.BorderStyle13Label)
        Me.LinePanel.Controls.Add(Me.BorderStyle12Label)
        Me.LinePanel.Controls.Add(Me.BorderStyle11Label)
        Me.LinePanel.Controls.Add(Me.BorderStyle7Label)
        Me.LinePanel.Controls.Add(Me.BorderStyle6Label)
        Me.LinePanel.Controls.Add(Me.BorderStyle3Label)
        Me.LinePanel.Controls.Add(Me.BorderStyle1Label)
        Me.LinePanel.Location = New System.Drawing.Point(6, 37)
        Me.LinePanel.Name = "Panel1"
        Me.LinePanel.Size = New System.Drawing.Size(111, 119)
        Me.LinePanel.TabIndex = 5
        '
        'BorderStyle14Label
        '
        Me.BorderStyle14Label.Image = CType(resources.GetObject("lblBorderStyle14.Image"), System.Drawing.Image)
        Me.BorderStyle14Label.Location = New System.Drawing.Point(66, 24)
        Me.BorderStyle14Label.Name = "lblBorderStyle14"
        Me.BorderStyle14Label.Size = New System.Drawing.Size(40, 12)
        Me.BorderStyle14Label.TabIndex = 13
        '
        'BorderStyle13Label
        '
        Me.BorderStyle13Label.Image = CType(resources.GetObject("lblBorderStyle13.Image"), System.Drawing.Image)
        Me.BorderStyle13Label.Location = New System.Drawing.Point(66, 6)
        Me.BorderStyle13Label.Name = "lblBorderStyle13"
        Me.BorderStyle13Label.Size = New System.Drawing.Size(40, 12)
        Me.BorderStyle13Label.TabIndex = 12
        '
        'BorderStyle12Label
        '
        Me.BorderStyle12Label.Image = CType(resources.GetObject("lblBorderStyle12.Image"), System.Drawing.Image)
        Me.BorderStyle12Label.Location = New System.Drawing.Point(8, 99)
        Me.BorderStyle12Label.Name = "lblBorderStyle12"
        Me.BorderStyle12Label.Size = New System.Drawing.Size(40, 12)
        Me.BorderStyle12Label.TabIndex = 11
        '
        'BorderStyle11Label
        '
        Me.BorderStyle11Label.Image = CType(resources.GetObject("lblBorderStyle11.Image"), System.Drawing.Image)
        Me.BorderStyle11Label.Location = New System.Drawing.Point(8, 80)
        Me.BorderStyle11Label.Name = "lblBorderStyle11"
        Me.BorderStyle11Label.Size = New System.Drawing.Size(40, 12)
        Me.BorderStyle11Label.TabIndex = 10
        '
        'BorderStyle7Label
        '
        Me.BorderStyle7Label.Image = CType(resources.GetObject("lblBorderStyle7.Image"), System.Drawing.Image)
        Me.BorderStyle7Label.Location = New System.Drawing.Point(9, 61)
        Me.BorderStyle7Label.Name = "lblBorderStyle7"
        Me.BorderStyle7Label.Size = New System.Drawing.Size(40, 12)
        Me.BorderStyle7Label.TabIndex = 6
        Me.BorderStyle7Label.Tag = "s"
        '
        'BorderStyle6Label
        '
        Me.BorderStyle6Label.Image = CType(resources.GetObject("lblBorderStyle6.Image"), System.Drawing.Image)
        Me.BorderStyle6Label.Location = New System.Drawing.Point(8, 42)
        Me.BorderStyle6Label.Name = "lblBorderStyle6"
        Me.BorderStyle6Label.Size = New System.Drawing.Size(40, 12)
        Me.BorderStyle6Label.TabIndex = 5
        '
        'BorderStyle3Label
        '
        Me.BorderStyle3Label.Image = CType(resources.GetObject("lblBorderStyle3.Image"), System.Drawing.Image)
        Me.BorderStyle3Label.Location = New System.Drawing.Point(8, 24)
        Me.BorderStyle3Label.Name = "lblBorderStyle3"
        Me.BorderStyle3Label.Size = New System.Drawing.Size(40, 12)
        Me.BorderStyle3Label.TabIndex = 2
        Me.BorderStyle3Label.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BorderStyle1Label
        '
        Me.BorderStyle1Label.Location = New System.Drawing.Point(8, 4)
        Me.BorderStyle1Label.Name = "lblBorderStyle1"
        Me.BorderStyle1Label.Size = New System.Drawing.Size(40, 14)
        Me.BorderStyle1Label.TabIndex = 0
        Me.BorderStyle1Label.Tag = "61715"
        Me.BorderStyle1Label.Text = "无"
        Me.BorderStyle1Label.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BorderColorComboBox
        '
        Me.BorderColorComboBox.BackColor = System.Drawing.Color.White
        Me.BorderColorComboBox.FormattingEnabled = True
        Me.BorderColorComboBox.Location = New System.Drawing.Point(6, 178)
        Me.BorderColorComboBox.Name = "cboBorderColor"
        Me.BorderColorComboBox.Size = New System.Drawing.Size(109, 25)
        Me.BorderColorComboBox.TabIndex = 3
        Me.BorderColorComboBox.TabStop = False
        '
        'LineColorLabel
        '
        Me.LineColorLabel.AutoSize = True
        Me.LineColorLabel.Location = New System.Drawing.Point(6, 159)
        Me.LineColorLabel.Name = "Label2"
        Me.LineColorLabel.Size = New System.Drawing.Size(51, 17)
        Me.LineColorLabel.TabIndex = 2
        Me.LineColorLabel.Tag = "61704"
        Me.LineColorLabel.Text = "颜色(C):"
        '
        'LineStyleLabel
        '
        Me.LineStyleLabel.AutoSize = True
        Me.LineStyleLabel.Location = New System.Drawing.Point(6, 17)
        Me.LineStyleLabel.Name = "Label1"
        Me.LineStyleLabel.Size = New System.Drawing.Size(50, 17)
        Me.LineStyleLabel.TabIndex = 0
        Me.LineStyleLabel.Tag = "61703"
        Me.LineStyleLabel.Text = "样式(S):"
        '
        'Tabs
        '
        Me.Tabs.Controls.Add(Me.TabBorder)
        Me.Tabs.Controls.Add(Me.TabFill)
        Me.Tabs.Controls.Add(Me.FontTab)
        Me.Tabs.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(134, Byte))
        Me.Tabs.Location = New System.Drawing.Point(13, 44)
        Me.Tabs.Name = "tabs"
        Me.Tabs.SelectedIndex = 0
        Me.Tabs.Size = New System.Drawing.Size(588, 354)
        Me.Tabs.TabIndex = 0
        '
        'FontTab
        '
        Me.FontTab.Controls.Add(Me.cboTxtFont)
        Me.FontTab.Controls.Add(Me.FontColorComboBox)
        Me.FontTab.Controls.Add(Me.FontColorLabel)
        Me.FontTab.Controls.Add(Me.FontStyleLabel)
        Me.FontTab.Location = New System.Drawing.Point(4, 26)
        Me.FontTab.Name = "tbgFont"
        Me.FontTab.Padding = New System.Windows.Forms.Padding(3)
        Me.FontTab.Size = New System.Drawing.Size(580, 324)
        Me.FontTab.TabIndex = 2
        Me.FontTab.Tag = "61712"
        Me.FontTab.Text = "字体"
        Me.FontTab.UseVisualStyleBackColor = True
        '
        'cboTxtFont
        '
        Me.cboTxtFont.DisplayMember = "text"
        Me.cboTxtFont.Font = New System.Drawing.Font("微软雅黑", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(134, Byte))
        Me.cboTxtFont.ItemData = Nothing
        Me.cboTxtFont.ItemHeight = 22
        Me.cboTxtFont.Location = New System.Drawing.Point(53, 16)
        Me.cboTxtFont.Name = "cboTxtFont"
        Me.cboTxtFont.Size = New System.Drawing.Size(121, 28)
        Me.cboTxtFont.TabIndex = 10
        Me.cboTxtFont.UseSelectable = True
        Me.cboTxtFont.ValueMember = "item"
        '
        'FontColorComboBox
        '
        Me.FontColorComboBox.BackColor = System.Drawing.Color.White
        Me.FontColorComboBox.FormattingEnabled = True
        Me.FontColorComboBox.Location = New System.Drawing.Point(53, 50)
        Me.FontColorComboBox.Name = "cboTxtColor"
        Me.FontColorComboBox.Size = New System.Drawing.Size(121, 25)
        Me.FontColorComboBox.TabIndex = 9
        '
        'FontColorLabel
        '
        Me.FontColorLabel.AutoSize = True
        Me.FontColorLabel.Location = New System.Drawing.Point(6, 53)
        Me.FontColorLabel.Name = "lblTxtColor"
        Me.FontColorLabel.Size = New System.Drawing.Size(44, 17)
        Me.FontColorLabel.TabIndex = 7
        Me.FontColorLabel.Tag = "61714"
        Me.FontColorLabel.Text = "颜色："
        '
        'FontStyleLabel
        '
        Me.FontStyleLabel.AutoSize = True
        Me.FontStyleLabel.Location = New System.Drawing.Point(6, 19)
        Me.FontStyleLabel.Name = "Label6"
        Me.FontStyleLabel.Size = New System.Drawing.Size(44, 17)
        Me.FontStyleLabel.TabIndex = 8
        Me.FontStyleLabel.Tag = "61713"
        Me.FontStyleLabel.Text = "字形："
        '
        'OkButton
        '
        Me.OkButton.Highlight = True
        Me.OkButton.Location = New System.Drawing.Point(441, 404)
        Me.OkButton.Name = "btnOk"
        Me.OkButton.Size = New System.Drawing.Size(75, 23)
        Me.OkButton.TabIndex = 1
        Me.OkButton.Tag = "1"
        Me.OkButton.Text = "确定"
        Me.OkButton.UseSelectable = True
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(522, 404)
        Me.CancelButton.Name = "btnCancel"
        Me.CancelButton.Size = New System.Drawing.Size(75, 23)
        Me.CancelButton.TabIndex = 2
        Me.CancelButton.Tag = "2"
        Me.CancelButton.Text = "取消"
        Me.CancelButton.UseSelectable = True
        '
        'frmAdm_CaseFldCellFormat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(612, 449)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.Tabs)
        Me.Name = "frmAdm_CaseFldCellFormat"
        Me.Resizable = False
        Me.Tag = "61700"
        Me.Text = "设置表单字段单元格格式"
        Me.TabFill.ResumeLayout(False)
        Me.TabFill.PerformLayout()
        Me.TabBorder.ResumeLayout(False)
        Me.TabBorder.PerformLayout()
        Me.BorderGroup.ResumeLayout(False)
        Me.PresetGroup.ResumeLayout(False)
        Me.LineGroup.ResumeLayout(False)
        Me.LineGroup.PerformLayout()
        Me.LinePanel.ResumeLayout(False)
        Me.Tabs.ResumeLayout(False)
        Me.FontTab.ResumeLayout(False)
        Me.FontTab.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabFill As System.Windows.Forms.TabPage
    Friend WithEvents TabBorder As System.Windows.Forms.TabPage
    Friend WithEvents Tabs As System.Windows.Forms.TabControl
    Friend WithEvents LineGroup As System.Windows.Forms.GroupBox
    Friend WithEvents LineStyleLabel As System.Windows.Forms.Label
    Friend WithEvents LineColorLabel As System.Windows.Forms.Label
    Friend WithEvents BorderColorComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents PresetGroup As System.Windows.Forms.GroupBox
    Friend WithEvents BorderGroup As System.Windows.Forms.GroupBox
    Friend WithEvents OkButton As MetroFramework.Controls.MetroButton
    Friend WithEvents CancelButton As MetroFramework.Controls.MetroButton
    Friend WithEvents BorderNoneButton As System.Windows.Forms.Button
    Friend WithEvents BorderOuterButton As System.Windows.Forms.Button
    Friend WithEvents BorderTopButton As System.Windows.Forms.Button
    Friend WithEvents BorderBottomButton As System.Windows.Forms.Button
    Friend WithEvents BorderLeftButton As System.Windows.Forms.Button
    Friend WithEvents BorderRightButton As System.Windows.Forms.Button
    Friend WithEvents HintLabel As System.Windows.Forms.Label
    Friend WithEvents LinePanel As System.Windows.Forms.Panel
    Friend WithEvents BorderStyle1Label As System.Windows.Forms.Label
    Friend WithEvents BorderStyle3Label As System.Windows.Forms.Label
    Friend WithEvents BorderStyle6Label As System.Windows.Forms.Label
    Friend WithEvents BorderStyle7Label As System.Windows.Forms.Label
    Friend WithEvents BorderStyle14Label As System.Windows.Forms.Label
    Friend WithEvents BorderStyle13Label As System.Windows.Forms.Label
    Friend WithEvents BorderStyle12Label As System.Windows.Forms.Label
    Friend WithEvents BorderStyle11Label As System.Windows.Forms.Label
    Friend WithEvents BackgroundColorLabel As System.Windows.Forms.Label
    Friend WithEvents BackgroundColorComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents ClearBackgroundColorButton As System.Windows.Forms.Button
    Friend WithEvents PreviewLabel As System.Windows.Forms.Label
    Friend WithEvents FontTab As System.Windows.Forms.TabPage
    Private WithEvents cboTxtFont As Ocx11.MyNoEditCbo
    Friend WithEvents FontColorComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents FontColorLabel As System.Windows.Forms.Label
    Friend WithEvents FontStyleLabel As System.Windows.Forms.Label
End Class
End Namespace
