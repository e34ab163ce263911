<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_RuleCase_Adv

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents _OptFiller_0 As System.Windows.Forms.RadioButton
    Private WithEvents _OptFiller_1 As System.Windows.Forms.RadioButton
    Private WithEvents cboFld As Ocx11.MyCbo
    Private WithEvents _SSTab1_TabPage0 As System.Windows.Forms.TabPage
    Private WithEvents SSTab1 As System.Windows.Forms.TabControl
    Private WithEvents OptFiller As System.Windows.Forms.RadioButton
    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDgn_RuleCase_Adv))
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.SSTab1 = New System.Windows.Forms.TabControl()
        Me._SSTab1_TabPage0 = New System.Windows.Forms.TabPage()
        Me._OptFiller_0 = New System.Windows.Forms.RadioButton()
        Me._OptFiller_1 = New System.Windows.Forms.RadioButton()
        Me.cboFld = New Ocx11.MyCbo()
        Me.OptFiller = New System.Windows.Forms.RadioButton()
        Me.SSTab1.SuspendLayout()
        Me._SSTab1_TabPage0.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(362, 214)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(81, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Tag = "0"
        Me.cmdCancel.Text = "取消"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(276, 214)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(81, 23)
        Me.cmdOk.TabIndex = 1
        Me.cmdOk.Tag = "0"
        Me.cmdOk.Text = "保存"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'SSTab1
        '
        Me.SSTab1.Controls.Add(Me._SSTab1_TabPage0)
        Me.SSTab1.ItemSize = New System.Drawing.Size(42, 18)
        Me.SSTab1.Location = New System.Drawing.Point(4, 8)
        Me.SSTab1.Name = "SSTab1"
        Me.SSTab1.SelectedIndex = 0
        Me.SSTab1.Size = New System.Drawing.Size(447, 197)
        Me.SSTab1.TabIndex = 0
        Me.SSTab1.Tag = "0"
        '
        '_SSTab1_TabPage0
        '
        Me._SSTab1_TabPage0.Controls.Add(Me._OptFiller_0)
        Me._SSTab1_TabPage0.Controls.Add(Me._OptFiller_1)
        Me._SSTab1_TabPage0.Controls.Add(Me.cboFld)
        Me._SSTab1_TabPage0.Location = New System.Drawing.Point(4, 22)
        Me._SSTab1_TabPage0.Name = "_SSTab1_TabPage0"
        Me._SSTab1_TabPage0.Size = New System.Drawing.Size(439, 171)
        Me._SSTab1_TabPage0.TabIndex = 0
        Me._SSTab1_TabPage0.Tag = "0"
        Me._SSTab1_TabPage0.Text = "填充内容"
        Me._SSTab1_TabPage0.UseVisualStyleBackColor = True
        '
        '_OptFiller_0
        '
        Me._OptFiller_0.BackColor = System.Drawing.Color.Transparent
        Me._OptFiller_0.Checked = True
        Me._OptFiller_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._OptFiller_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._OptFiller_0.Location = New System.Drawing.Point(28, 40)
        Me._OptFiller_0.Name = "_OptFiller_0"
        Me._OptFiller_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._OptFiller_0.Size = New System.Drawing.Size(349, 27)
        Me._OptFiller_0.TabIndex = 4
        Me._OptFiller_0.TabStop = True
        Me._OptFiller_0.Tag = "0"
        Me._OptFiller_0.Text = "采用编号数据项的内容填充所选字段"
        Me._OptFiller_0.UseVisualStyleBackColor = False
        '
        '_OptFiller_1
        '
        Me._OptFiller_1.BackColor = System.Drawing.Color.Transparent
        Me._OptFiller_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._OptFiller_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._OptFiller_1.Location = New System.Drawing.Point(28, 72)
        Me._OptFiller_1.Name = "_OptFiller_1"
        Me._OptFiller_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._OptFiller_1.Size = New System.Drawing.Size(349, 23)
        Me._OptFiller_1.TabIndex = 5
        Me._OptFiller_1.TabStop = True
        Me._OptFiller_1.Tag = "0"
        Me._OptFiller_1.Text = "填充到其它字段"
        Me._OptFiller_1.UseVisualStyleBackColor = False
        '
        'cboFld
        '
        Me.cboFld.AutoSize = False
        Me.cboFld.DisplayMember = "Name"
        Me.cboFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFld.ItemData = Nothing
        Me.cboFld.Location = New System.Drawing.Point(48, 100)
        Me.cboFld.Name = "cboFld"
        Me.cboFld.Size = New System.Drawing.Size(351, 20)
        Me.cboFld.TabIndex = 6
        Me.cboFld.ValueMember = "Id"
        '
        'OptFiller
        '
        Me.OptFiller.Location = New System.Drawing.Point(0, 0)
        Me.OptFiller.Name = "OptFiller"
        Me.OptFiller.Size = New System.Drawing.Size(104, 24)
        Me.OptFiller.TabIndex = 0
        '
        'frmDgn_RuleCase_Adv
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(455, 244)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.SSTab1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Name = "frmDgn_RuleCase_Adv"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "0"
        Me.Text = "高级设置"
        Me.SSTab1.ResumeLayout(False)
        Me._SSTab1_TabPage0.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
