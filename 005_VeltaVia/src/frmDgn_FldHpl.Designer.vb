<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmDgn_FldHpl
#Region "Windows 窗体设计器生成的代码"
	'窗体重写 Dispose，以清理组件列表。
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Windows 窗体设计器所必需的
	Private components As System.ComponentModel.IContainer
	Private WithEvents cmdOk As System.Windows.Forms.Button
	Private WithEvents cmdCancel As System.Windows.Forms.Button
	Private WithEvents cmdSelTmp As Button
	Private WithEvents cboLinkType As Ocx11.MyCbo
	Private WithEvents txtUrl As System.Windows.Forms.TextBox
	Private WithEvents lblTmp As System.Windows.Forms.Label
	Private WithEvents Label6 As System.Windows.Forms.Label
	Private WithEvents fraLink As System.Windows.Forms.GroupBox
    Private WithEvents optOpenType As System.Windows.Forms.RadioButton
    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.fraLink = New System.Windows.Forms.GroupBox()
        Me.tabHp = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.chkCheckAuth = New System.Windows.Forms.CheckBox()
        Me.grdPara = New Ocx11.MyGrid()
        Me.cmdNewRow = New System.Windows.Forms.Button()
        Me.chkIgnoreFill = New System.Windows.Forms.CheckBox()
        Me.cmdDelRow = New System.Windows.Forms.Button()
        Me.lblAction = New System.Windows.Forms.Label()
        Me.cboOpenType = New Ocx11.MyCbo()
        Me.lblPara = New System.Windows.Forms.Label()
        Me.grdTmp = New Ocx11.MyGrid()
        Me.cmdSelTmp = New System.Windows.Forms.Button()
        Me.cboLinkType = New Ocx11.MyCbo()
        Me.txtUrl = New System.Windows.Forms.TextBox()
        Me.lblTmp = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.optOpenType = New System.Windows.Forms.RadioButton()
        Me.fraLink.SuspendLayout()
        Me.tabHp.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.grdPara, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdTmp, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(536, 591)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(73, 24)
        Me.cmdOk.TabIndex = 14
        Me.cmdOk.Tag = "1002"
        Me.cmdOk.Text = "确定(&S)"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(615, 591)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(73, 24)
        Me.cmdCancel.TabIndex = 13
        Me.cmdCancel.Tag = "诗催"
        Me.cmdCancel.Text = "放弃(&C)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'fraLink
        '
        Me.fraLink.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.fraLink.BackColor = System.Drawing.SystemColors.Control
        Me.fraLink.Controls.Add(Me.tabHp)
        Me.fraLink.Controls.Add(Me.cmdSelTmp)
        Me.fraLink.Controls.Add(Me.cboLinkType)
        Me.fraLink.Controls.Add(Me.txtUrl)
        Me.fraLink.Controls.Add(Me.lblTmp)
        Me.fraLink.Controls.Add(Me.Label6)
        Me.fraLink.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraLink.Location = New System.Drawing.Point(6, 8)
        Me.fraLink.Name = "fraLink"
        Me.fraLink.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraLink.Size = New System.Drawing.Size(687, 575)
        Me.fraLink.TabIndex = 0
        Me.fraLink.TabStop = False
        Me.fraLink.Tag = "1060"
        Me.fraLink.Text = "连接关系设置"
        '
        'tabHp
        '
        Me.tabHp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tabHp.Controls.Add(Me.TabPage1)
        Me.tabHp.Location = New System.Drawing.Point(6, 76)
        Me.tabHp.Name = "tabHp"
        Me.tabHp.SelectedIndex = 0
        Me.tabHp.Size = New System.Drawing.Size(675, 489)
        Me.tabHp.TabIndex = 9
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.chkCheckAuth)
        Me.TabPage1.Controls.Add(Me.grdPara)
        Me.TabPage1.Controls.Add(Me.cmdNewRow)
        Me.TabPage1.Controls.Add(Me.chkIgnoreFill)
        Me.TabPage1.Controls.Add(Me.cmdDelRow)
        Me.TabPage1.Controls.Add(Me.lblAction)
        Me.TabPage1.Controls.Add(Me.cboOpenType)
        Me.TabPage1.Controls.Add(Me.lblPara)
        Me.TabPage1.Controls.Add(Me.grdTmp)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(667, 463)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Tag = "1061"
        Me.TabPage1.Text = "设置连接关系"
        '
        'chkCheckAuth
        '
        Me.chkCheckAuth.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkCheckAuth.AutoSize = True
        Me.chkCheckAuth.Location = New System.Drawing.Point(259, 414)
        Me.chkCheckAuth.Name = "chkCheckAuth"
        Me.chkCheckAuth.Size = New System.Drawing.Size(216, 16)
        Me.chkCheckAuth.TabIndex = 23
        Me.chkCheckAuth.Tag = "2105"
        Me.chkCheckAuth.Text = "转入的对象需有””创建““权限时可用"
        Me.chkCheckAuth.UseVisualStyleBackColor = True
        Me.chkCheckAuth.Visible = False
        '
        'grdPara
        '
        Me.grdPara.AllowUserToAddRows = False
        Me.grdPara.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdPara.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grdPara.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.grdPara.AutoSort = True
        Me.grdPara.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdPara.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdPara.ChkMultiSelect = False
        Me.grdPara.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdPara.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grdPara.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdPara.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdPara.ImageValue = Nothing
        Me.grdPara.Location = New System.Drawing.Point(1, 201)
        Me.grdPara.MultiSelectChecked = False
        Me.grdPara.Name = "grdPara"
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdPara.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grdPara.RowHeadersWidth = 30
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        Me.grdPara.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grdPara.RowTemplate.Height = 23
        Me.grdPara.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdPara.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdPara.Size = New System.Drawing.Size(611, 198)
        Me.grdPara.TabIndex = 8
        Me.grdPara.Value = Nothing
        Me.grdPara.ValueIsIcon = False
        '
        'cmdNewRow
        '
        Me.cmdNewRow.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNewRow.BackColor = System.Drawing.Color.Transparent
        Me.cmdNewRow.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdNewRow.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdNewRow.Location = New System.Drawing.Point(618, 202)
        Me.cmdNewRow.Name = "cmdNewRow"
        Me.cmdNewRow.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdNewRow.Size = New System.Drawing.Size(41, 23)
        Me.cmdNewRow.TabIndex = 6
        Me.cmdNewRow.Tag = "插入" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "行"
        Me.cmdNewRow.Text = "增加"
        Me.cmdNewRow.UseVisualStyleBackColor = True
        '
        'chkIgnoreFill
        '
        Me.chkIgnoreFill.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkIgnoreFill.BackColor = System.Drawing.Color.Transparent
        Me.chkIgnoreFill.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkIgnoreFill.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkIgnoreFill.Location = New System.Drawing.Point(259, 436)
        Me.chkIgnoreFill.Name = "chkIgnoreFill"
        Me.chkIgnoreFill.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkIgnoreFill.Size = New System.Drawing.Size(144, 19)
        Me.chkIgnoreFill.TabIndex = 22
        Me.chkIgnoreFill.Tag = "默认模板填入之前数据进行填写"
        Me.chkIgnoreFill.Text = "允许转入对象已有数据"
        Me.chkIgnoreFill.UseVisualStyleBackColor = False
        Me.chkIgnoreFill.Visible = False
        '
        'cmdDelRow
        '
        Me.cmdDelRow.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDelRow.BackColor = System.Drawing.Color.Transparent
        Me.cmdDelRow.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDelRow.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDelRow.Location = New System.Drawing.Point(618, 231)
        Me.cmdDelRow.Name = "cmdDelRow"
        Me.cmdDelRow.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDelRow.Size = New System.Drawing.Size(41, 23)
        Me.cmdDelRow.TabIndex = 5
        Me.cmdDelRow.Tag = "删除" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "行"
        Me.cmdDelRow.Text = "删除"
        Me.cmdDelRow.UseVisualStyleBackColor = True
        '
        'lblAction
        '
        Me.lblAction.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblAction.AutoSize = True
        Me.lblAction.Location = New System.Drawing.Point(15, 412)
        Me.lblAction.Name = "lblAction"
        Me.lblAction.Size = New System.Drawing.Size(65, 12)
        Me.lblAction.TabIndex = 21
        Me.lblAction.Tag = "405"
        Me.lblAction.Text = "动作属性："
        '
        'cboOpenType
        '
        Me.cboOpenType.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cboOpenType.DisplayMember = "DispText"
        Me.cboOpenType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOpenType.FormattingEnabled = True
        Me.cboOpenType.ItemData = Nothing
        Me.cboOpenType.Location = New System.Drawing.Point(86, 409)
        Me.cboOpenType.Name = "cboOpenType"
        Me.cboOpenType.Size = New System.Drawing.Size(155, 20)
        Me.cboOpenType.TabIndex = 20
        Me.cboOpenType.ValueMember = "ItemData"
        '
        'lblPara
        '
        Me.lblPara.BackColor = System.Drawing.Color.Transparent
        Me.lblPara.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPara.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPara.Location = New System.Drawing.Point(3, 185)
        Me.lblPara.Name = "lblPara"
        Me.lblPara.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPara.Size = New System.Drawing.Size(458, 14)
        Me.lblPara.TabIndex = 9
        Me.lblPara.Tag = "404"
        Me.lblPara.Text = "参数内容："
        '
        'grdTmp
        '
        Me.grdTmp.AllowUserToAddRows = False
        Me.grdTmp.AllowUserToDeleteRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdTmp.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.grdTmp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdTmp.AutoSort = True
        Me.grdTmp.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdTmp.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdTmp.ChkMultiSelect = False
        Me.grdTmp.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdTmp.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.grdTmp.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdTmp.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdTmp.ImageValue = Nothing
        Me.grdTmp.Location = New System.Drawing.Point(1, 8)
        Me.grdTmp.MultiSelectChecked = False
        Me.grdTmp.Name = "grdTmp"
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdTmp.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.grdTmp.RowHeadersWidth = 30
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Window
        Me.grdTmp.RowsDefaultCellStyle = DataGridViewCellStyle8
        Me.grdTmp.RowTemplate.Height = 23
        Me.grdTmp.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdTmp.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdTmp.Size = New System.Drawing.Size(611, 165)
        Me.grdTmp.TabIndex = 11
        Me.grdTmp.Value = Nothing
        Me.grdTmp.ValueIsIcon = False
        '
        'cmdSelTmp
        '
        Me.cmdSelTmp.BackColor = System.Drawing.Color.Transparent
        Me.cmdSelTmp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelTmp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelTmp.Location = New System.Drawing.Point(592, 45)
        Me.cmdSelTmp.Name = "cmdSelTmp"
        Me.cmdSelTmp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelTmp.Size = New System.Drawing.Size(30, 21)
        Me.cmdSelTmp.TabIndex = 9
        Me.cmdSelTmp.Tag = "…"
        Me.cmdSelTmp.Text = "……"
        Me.cmdSelTmp.UseVisualStyleBackColor = True
        '
        'cboLinkType
        '
        Me.cboLinkType.DisplayMember = "DispText"
        Me.cboLinkType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLinkType.ItemData = Nothing
        Me.cboLinkType.Location = New System.Drawing.Point(163, 17)
        Me.cboLinkType.Name = "cboLinkType"
        Me.cboLinkType.Size = New System.Drawing.Size(311, 20)
        Me.cboLinkType.TabIndex = 2
        Me.cboLinkType.ValueMember = "ItemData"
        '
        'txtUrl
        '
        Me.txtUrl.Location = New System.Drawing.Point(163, 45)
        Me.txtUrl.Name = "txtUrl"
        Me.txtUrl.Size = New System.Drawing.Size(426, 21)
        Me.txtUrl.TabIndex = 10
        '
        'lblTmp
        '
        Me.lblTmp.BackColor = System.Drawing.Color.Transparent
        Me.lblTmp.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTmp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTmp.Location = New System.Drawing.Point(10, 48)
        Me.lblTmp.Name = "lblTmp"
        Me.lblTmp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTmp.Size = New System.Drawing.Size(104, 18)
        Me.lblTmp.TabIndex = 11
        Me.lblTmp.Tag = "电子模板：："
        Me.lblTmp.Text = "电子模板："
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(10, 21)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(147, 17)
        Me.Label6.TabIndex = 3
        Me.Label6.Tag = "连接方式："
        Me.Label6.Text = "连接方式："
        '
        'optOpenType
        '
        Me.optOpenType.Location = New System.Drawing.Point(0, 0)
        Me.optOpenType.Name = "optOpenType"
        Me.optOpenType.Size = New System.Drawing.Size(104, 24)
        Me.optOpenType.TabIndex = 0
        '
        'frmDgn_FldHpl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(708, 624)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.fraLink)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = True
        Me.MinimumSize = New System.Drawing.Size(724, 627)
        Me.Name = "frmDgn_FldHpl"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Tag = "360"
        Me.Text = "编辑超级连接"
        Me.fraLink.ResumeLayout(False)
        Me.fraLink.PerformLayout()
        Me.tabHp.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        CType(Me.grdPara, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdTmp, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tabHp As System.Windows.Forms.TabControl
	Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
	Private WithEvents lblPara As System.Windows.Forms.Label
	Private WithEvents grdPara As Ocx11.MyGrid
	Friend WithEvents grdTmp As Ocx11.MyGrid
	Private WithEvents chkIgnoreFill As System.Windows.Forms.CheckBox
	Friend WithEvents lblAction As System.Windows.Forms.Label
    Friend WithEvents cboOpenType As Ocx11.MyCbo
    Private WithEvents cmdNewRow As System.Windows.Forms.Button
	Private WithEvents cmdDelRow As System.Windows.Forms.Button
    Friend WithEvents chkCheckAuth As System.Windows.Forms.CheckBox
#End Region
End Class
