<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRun_PopTree
#Region "Windows 窗体设计器生成的代码 "
	<Global.System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'该调用是 Windows 窗体设计器所必需的。
		InitializeComponent()
	End Sub
	'Form 重写 Dispose，以清理组件列表。
	<Global.System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Windows 窗体设计器所必需的
	Private components As System.ComponentModel.IContainer
	Public WithEvents txtSelName As System.Windows.Forms.TextBox
	Public WithEvents cmdClear As System.Windows.Forms.Button
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdOk As System.Windows.Forms.Button
	Public WithEvents find As System.Windows.Forms.ToolStripButton
	Public WithEvents last As System.Windows.Forms.ToolStripButton
	Public WithEvents theNext As System.Windows.Forms.ToolStripButton
	Public WithEvents _Toolbar_Button4 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents expandall As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents shrinkall As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents selall As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents unselall As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents _Toolbar_Button5 As System.Windows.Forms.ToolStripDropDownButton
	Public WithEvents Toolbar As System.Windows.Forms.ToolStrip
	Public WithEvents imlToolbarIcons As System.Windows.Forms.ImageList
	Public WithEvents tv As Ocx11.MyTree
	Public WithEvents Label1 As System.Windows.Forms.Label
	'注意: 以下过程是 Windows 窗体设计器所必需的
	'可以使用 Windows 窗体设计器修改它。
	'不要使用代码编辑器修改它。
	<Global.System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRun_PopTree))
        Me.txtSelName = New System.Windows.Forms.TextBox
        Me.cmdClear = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.Toolbar = New System.Windows.Forms.ToolStrip
        Me.imlToolbarIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.find = New System.Windows.Forms.ToolStripButton
        Me.last = New System.Windows.Forms.ToolStripButton
        Me.theNext = New System.Windows.Forms.ToolStripButton
        Me._Toolbar_Button4 = New System.Windows.Forms.ToolStripSeparator
        Me._Toolbar_Button5 = New System.Windows.Forms.ToolStripDropDownButton
        Me.expandall = New System.Windows.Forms.ToolStripMenuItem
        Me.shrinkall = New System.Windows.Forms.ToolStripMenuItem
        Me.selall = New System.Windows.Forms.ToolStripMenuItem
        Me.unselall = New System.Windows.Forms.ToolStripMenuItem
        Me.tv = New Ocx11.MyTree
        Me.Label1 = New System.Windows.Forms.Label
        Me.Toolbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtSelName
        '
        Me.txtSelName.Location = New System.Drawing.Point(8, 46)
        Me.txtSelName.Name = "txtSelName"
        Me.txtSelName.Size = New System.Drawing.Size(365, 21)
        Me.txtSelName.TabIndex = 4
        '
        'cmdClear
        '
        Me.cmdClear.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClear.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClear.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClear.Location = New System.Drawing.Point(378, 46)
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClear.Size = New System.Drawing.Size(25, 21)
        Me.cmdClear.TabIndex = 6
        Me.cmdClear.Text = "清空"
        Me.cmdClear.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(411, 108)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(77, 25)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Tag = "5"
        Me.cmdCancel.Text = "取消(&X)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(411, 74)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(77, 25)
        Me.cmdOk.TabIndex = 1
        Me.cmdOk.Tag = "4"
        Me.cmdOk.Text = "确定(&Q)"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'Toolbar
        '
        Me.Toolbar.ImageList = Me.imlToolbarIcons
        Me.Toolbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.find, Me.last, Me.theNext, Me._Toolbar_Button4, Me._Toolbar_Button5})
        Me.Toolbar.Location = New System.Drawing.Point(0, 0)
        Me.Toolbar.Name = "Toolbar"
        Me.Toolbar.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.Toolbar.Size = New System.Drawing.Size(495, 25)
        Me.Toolbar.TabIndex = 0
        '
        'imlToolbarIcons
        '
        Me.imlToolbarIcons.ImageStream = CType(resources.GetObject("imlToolbarIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlToolbarIcons.TransparentColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.imlToolbarIcons.Images.SetKeyName(0, "find")
        Me.imlToolbarIcons.Images.SetKeyName(1, "last")
        Me.imlToolbarIcons.Images.SetKeyName(2, "next")
        Me.imlToolbarIcons.Images.SetKeyName(3, "expand_node")
        Me.imlToolbarIcons.Images.SetKeyName(4, "shrink_node")
        Me.imlToolbarIcons.Images.SetKeyName(5, "sel_all")
        Me.imlToolbarIcons.Images.SetKeyName(6, "usel_all")
        Me.imlToolbarIcons.Images.SetKeyName(7, "expand_all")
        Me.imlToolbarIcons.Images.SetKeyName(8, "shrink_all")
        '
        'find
        '
        Me.find.AutoSize = False
        Me.find.BackColor = System.Drawing.Color.Transparent
        Me.find.ImageKey = "find"
        Me.find.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.find.Name = "find"
        Me.find.Size = New System.Drawing.Size(64, 22)
        Me.find.Tag = "1"
        Me.find.Text = "查找"
        Me.find.ToolTipText = "查找文本"
        '
        'last
        '
        Me.last.AutoSize = False
        Me.last.BackColor = System.Drawing.Color.Transparent
        Me.last.ImageKey = "last"
        Me.last.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.last.Name = "last"
        Me.last.Size = New System.Drawing.Size(64, 22)
        Me.last.Tag = "2"
        Me.last.Text = "上一个"
        Me.last.ToolTipText = "上一个"
        '
        'theNext
        '
        Me.theNext.AutoSize = False
        Me.theNext.BackColor = System.Drawing.Color.Transparent
        Me.theNext.ImageKey = "next"
        Me.theNext.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.theNext.Name = "theNext"
        Me.theNext.Size = New System.Drawing.Size(64, 22)
        Me.theNext.Tag = "3"
        Me.theNext.Text = "下一个"
        Me.theNext.ToolTipText = "下一个"
        '
        '_Toolbar_Button4
        '
        Me._Toolbar_Button4.AutoSize = False
        Me._Toolbar_Button4.Name = "_Toolbar_Button4"
        Me._Toolbar_Button4.Size = New System.Drawing.Size(10, 22)
        '
        '_Toolbar_Button5
        '
        Me._Toolbar_Button5.AutoSize = False
        Me._Toolbar_Button5.BackColor = System.Drawing.Color.Transparent
        Me._Toolbar_Button5.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.expandall, Me.shrinkall, Me.selall, Me.unselall})
        Me._Toolbar_Button5.ImageKey = "shrink_all"
        Me._Toolbar_Button5.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me._Toolbar_Button5.Name = "_Toolbar_Button5"
        Me._Toolbar_Button5.Size = New System.Drawing.Size(68, 22)
        Me._Toolbar_Button5.Tag = "6"
        Me._Toolbar_Button5.Text = "工具"
        Me._Toolbar_Button5.ToolTipText = "工具"
        '
        'expandall
        '
        Me.expandall.BackColor = System.Drawing.Color.Transparent
        Me.expandall.Name = "expandall"
        Me.expandall.Size = New System.Drawing.Size(124, 22)
        Me.expandall.Tag = "7"
        Me.expandall.Text = "全部展开(&A)"
        '
        'shrinkall
        '
        Me.shrinkall.BackColor = System.Drawing.Color.Transparent
        Me.shrinkall.Name = "shrinkall"
        Me.shrinkall.Size = New System.Drawing.Size(124, 22)
        Me.shrinkall.Tag = "8"
        Me.shrinkall.Text = "全部折叠(&S)"
        '
        'selall
        '
        Me.selall.BackColor = System.Drawing.Color.Transparent
        Me.selall.Name = "selall"
        Me.selall.Size = New System.Drawing.Size(124, 22)
        Me.selall.Tag = "9"
        Me.selall.Text = "全部选中(&D)"
        '
        'unselall
        '
        Me.unselall.BackColor = System.Drawing.Color.Transparent
        Me.unselall.Name = "unselall"
        Me.unselall.Size = New System.Drawing.Size(124, 22)
        Me.unselall.Tag = "10"
        Me.unselall.Text = "全部不选(&N)"
        '
        'tv
        '
        Me.tv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tv.CheckBoxes = True
        Me.tv.HideSelection = False
        Me.tv.ItemHeight = 16
        Me.tv.LeafOnly = False
        Me.tv.Location = New System.Drawing.Point(5, 74)
        Me.tv.MultiSelect = True
        Me.tv.Name = "tv"
        Me.tv.Size = New System.Drawing.Size(398, 450)
        Me.tv.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(8, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(105, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Tag = "2"
        Me.Label1.Text = "已选择内容："
        '
        'frmRun_PopTree
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(495, 529)
        Me.Controls.Add(Me.txtSelName)
        Me.Controls.Add(Me.cmdClear)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.Toolbar)
        Me.Controls.Add(Me.tv)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = True
        Me.Name = "frmRun_PopTree"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "0"
        Me.Text = "选择"
        Me.Toolbar.ResumeLayout(False)
        Me.Toolbar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
