<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_Rules
#Region "Windows 窗体设计器生成的代码 "
   <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
      MyBase.New()
      '该调用是 Windows 窗体设计器所必需的。
      InitializeComponent()
   End Sub
   'Form 重写 Dispose，以清理组件列表。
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
   Private WithEvents grd As Ocx11.MyGrid
   Private WithEvents CmdCancle As System.Windows.Forms.Button
   Private WithEvents cmdDown As System.Windows.Forms.Button
   Private WithEvents cmdUp As System.Windows.Forms.Button
   Private WithEvents cmdAdd As System.Windows.Forms.Button
   Private WithEvents cmdDel As System.Windows.Forms.Button
   Private WithEvents cmdUpd As System.Windows.Forms.Button
   Private WithEvents cmdOk As System.Windows.Forms.Button
   Private WithEvents txtRule As System.Windows.Forms.RichTextBox
   Private WithEvents tv As Ocx11.MyTree
   Private WithEvents Label2 As System.Windows.Forms.Label
   Private WithEvents Label3 As System.Windows.Forms.Label
   Private WithEvents lblType As System.Windows.Forms.Label
   Friend WithEvents cmdUpdateBatch As System.Windows.Forms.Button
   Friend WithEvents SearchBox As Ocx11.SearchBoxControl
   Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
   '注意: 以下过程是 Windows 窗体设计器所必需的
   '可以使用 Windows 窗体设计器修改它。
   '不要使用代码编辑器修改它。
   <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
      Dim CellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
      Dim CellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
      Dim CellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
      Dim CellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
      Me.cmdOk = New System.Windows.Forms.Button
      Me.CmdCancle = New System.Windows.Forms.Button
      Me.cmdDown = New System.Windows.Forms.Button
      Me.cmdUp = New System.Windows.Forms.Button
      Me.cmdAdd = New System.Windows.Forms.Button
      Me.cmdDel = New System.Windows.Forms.Button
      Me.cmdUpd = New System.Windows.Forms.Button
      Me.txtRule = New System.Windows.Forms.RichTextBox
      Me.Label2 = New System.Windows.Forms.Label
      Me.Label3 = New System.Windows.Forms.Label
      Me.lblType = New System.Windows.Forms.Label
      Me.cmdUpdateBatch = New System.Windows.Forms.Button
      Me.SearchBox = New Ocx11.SearchBoxControl
      Me.grd = New Ocx11.MyGrid
      Me.tv = New Ocx11.MyTree
      Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
      CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
      Me.SplitContainer1.Panel1.SuspendLayout()
      Me.SplitContainer1.Panel2.SuspendLayout()
      Me.SplitContainer1.SuspendLayout()
      Me.SuspendLayout()
      '
      'cmdOk
      '
      Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
      Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
      Me.cmdOk.Enabled = False
      Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
      Me.cmdOk.Location = New System.Drawing.Point(500, 158)
      Me.cmdOk.Name = "cmdOk"
      Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cmdOk.Size = New System.Drawing.Size(69, 25)
      Me.cmdOk.TabIndex = 0
      Me.cmdOk.Tag = "1"
      Me.cmdOk.Text = "保  存"
      Me.cmdOk.UseVisualStyleBackColor = True
      '
      'CmdCancle
      '
      Me.CmdCancle.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.CmdCancle.BackColor = System.Drawing.SystemColors.Control
      Me.CmdCancle.Cursor = System.Windows.Forms.Cursors.Default
      Me.CmdCancle.ForeColor = System.Drawing.SystemColors.ControlText
      Me.CmdCancle.Location = New System.Drawing.Point(500, 222)
      Me.CmdCancle.Name = "CmdCancle"
      Me.CmdCancle.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.CmdCancle.Size = New System.Drawing.Size(69, 25)
      Me.CmdCancle.TabIndex = 10
      Me.CmdCancle.Tag = "1"
      Me.CmdCancle.Text = "取  消"
      Me.CmdCancle.UseVisualStyleBackColor = True
      '
      'cmdDown
      '
      Me.cmdDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.cmdDown.BackColor = System.Drawing.SystemColors.Control
      Me.cmdDown.Cursor = System.Windows.Forms.Cursors.Default
      Me.cmdDown.Enabled = False
      Me.cmdDown.ForeColor = System.Drawing.SystemColors.ControlText
      Me.cmdDown.Location = New System.Drawing.Point(500, 127)
      Me.cmdDown.Name = "cmdDown"
      Me.cmdDown.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cmdDown.Size = New System.Drawing.Size(69, 25)
      Me.cmdDown.TabIndex = 9
      Me.cmdDown.Tag = "1"
      Me.cmdDown.Text = "下  移"
      Me.cmdDown.UseVisualStyleBackColor = True
      '
      'cmdUp
      '
      Me.cmdUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.cmdUp.BackColor = System.Drawing.SystemColors.Control
      Me.cmdUp.Cursor = System.Windows.Forms.Cursors.Default
      Me.cmdUp.Enabled = False
      Me.cmdUp.ForeColor = System.Drawing.SystemColors.ControlText
      Me.cmdUp.Location = New System.Drawing.Point(500, 96)
      Me.cmdUp.Name = "cmdUp"
      Me.cmdUp.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cmdUp.Size = New System.Drawing.Size(69, 25)
      Me.cmdUp.TabIndex = 8
      Me.cmdUp.Tag = "1"
      Me.cmdUp.Text = "上  移"
      Me.cmdUp.UseVisualStyleBackColor = True
      '
      'cmdAdd
      '
      Me.cmdAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.cmdAdd.BackColor = System.Drawing.SystemColors.Control
      Me.cmdAdd.Cursor = System.Windows.Forms.Cursors.Default
      Me.cmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
      Me.cmdAdd.Location = New System.Drawing.Point(500, 3)
      Me.cmdAdd.Name = "cmdAdd"
      Me.cmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cmdAdd.Size = New System.Drawing.Size(69, 25)
      Me.cmdAdd.TabIndex = 4
      Me.cmdAdd.Tag = "1"
      Me.cmdAdd.Text = "增  加"
      Me.cmdAdd.UseVisualStyleBackColor = True
      '
      'cmdDel
      '
      Me.cmdDel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.cmdDel.BackColor = System.Drawing.SystemColors.Control
      Me.cmdDel.Cursor = System.Windows.Forms.Cursors.Default
      Me.cmdDel.Enabled = False
      Me.cmdDel.ForeColor = System.Drawing.SystemColors.ControlText
      Me.cmdDel.Location = New System.Drawing.Point(500, 65)
      Me.cmdDel.Name = "cmdDel"
      Me.cmdDel.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cmdDel.Size = New System.Drawing.Size(69, 25)
      Me.cmdDel.TabIndex = 3
      Me.cmdDel.Tag = "1"
      Me.cmdDel.Text = "删  除"
      Me.cmdDel.UseVisualStyleBackColor = True
      '
      'cmdUpd
      '
      Me.cmdUpd.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.cmdUpd.BackColor = System.Drawing.SystemColors.Control
      Me.cmdUpd.Cursor = System.Windows.Forms.Cursors.Default
      Me.cmdUpd.Enabled = False
      Me.cmdUpd.ForeColor = System.Drawing.SystemColors.ControlText
      Me.cmdUpd.Location = New System.Drawing.Point(500, 34)
      Me.cmdUpd.Name = "cmdUpd"
      Me.cmdUpd.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cmdUpd.Size = New System.Drawing.Size(69, 25)
      Me.cmdUpd.TabIndex = 2
      Me.cmdUpd.Tag = "1"
      Me.cmdUpd.Text = "修  改"
      Me.cmdUpd.UseVisualStyleBackColor = True
      '
      'txtRule
      '
      Me.txtRule.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                  Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.txtRule.BackColor = System.Drawing.SystemColors.ScrollBar
      Me.txtRule.Location = New System.Drawing.Point(3, 25)
      Me.txtRule.Name = "txtRule"
      Me.txtRule.ReadOnly = True
      Me.txtRule.Size = New System.Drawing.Size(489, 222)
      Me.txtRule.TabIndex = 7
      Me.txtRule.Tag = ""
      Me.txtRule.Text = ""
      '
      'Label2
      '
      Me.Label2.AutoSize = True
      Me.Label2.BackColor = System.Drawing.Color.Transparent
      Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
      Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
      Me.Label2.Location = New System.Drawing.Point(8, 11)
      Me.Label2.Name = "Label2"
      Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.Label2.Size = New System.Drawing.Size(89, 12)
      Me.Label2.TabIndex = 11
      Me.Label2.Tag = ""
      Me.Label2.Text = "右键菜单功能"
      '
      'Label3
      '
      Me.Label3.AutoSize = True
      Me.Label3.BackColor = System.Drawing.Color.Transparent
      Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
      Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
      Me.Label3.Location = New System.Drawing.Point(6, 6)
      Me.Label3.Name = "Label3"
      Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.Label3.Size = New System.Drawing.Size(125, 12)
      Me.Label3.TabIndex = 6
      Me.Label3.Tag = "5"
      Me.Label3.Text = "当前规则说明窗口:"
      '
      'lblType
      '
      Me.lblType.AutoSize = True
      Me.lblType.BackColor = System.Drawing.Color.Transparent
      Me.lblType.Cursor = System.Windows.Forms.Cursors.Default
      Me.lblType.ForeColor = System.Drawing.SystemColors.ControlText
      Me.lblType.Location = New System.Drawing.Point(192, 11)
      Me.lblType.Name = "lblType"
      Me.lblType.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.lblType.Size = New System.Drawing.Size(119, 12)
      Me.lblType.TabIndex = 1
      Me.lblType.Tag = "5"
      Me.lblType.Text = "<规则类型窗口标题>"
      '
      'cmdUpdateBatch
      '
      Me.cmdUpdateBatch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.cmdUpdateBatch.Location = New System.Drawing.Point(500, 25)
      Me.cmdUpdateBatch.Name = "cmdUpdateBatch"
      Me.cmdUpdateBatch.Size = New System.Drawing.Size(69, 23)
      Me.cmdUpdateBatch.TabIndex = 14
      Me.cmdUpdateBatch.Tag = "1"
      Me.cmdUpdateBatch.Text = "批量"
      Me.cmdUpdateBatch.UseVisualStyleBackColor = True
      '
      'SearchBox
      '
      Me.SearchBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.SearchBox.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
      Me.SearchBox.BackColor = System.Drawing.SystemColors.Control
      Me.SearchBox.Cursor = System.Windows.Forms.Cursors.Default
      Me.SearchBox.Grid = Nothing
      Me.SearchBox.ImeMode = System.Windows.Forms.ImeMode.[On]
      Me.SearchBox.Location = New System.Drawing.Point(338, 7)
      Me.SearchBox.Margin = New System.Windows.Forms.Padding(0)
      Me.SearchBox.Name = "SearchBox"
      Me.SearchBox.Size = New System.Drawing.Size(350, 23)
      Me.SearchBox.TabIndex = 15
      '
      'grd
      '
      Me.grd.AllowUserToAddRows = False
      Me.grd.AllowUserToDeleteRows = False
      CellStyle3.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
      Me.grd.AlternatingRowsDefaultCellStyle = CellStyle3
      Me.grd.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                  Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.grd.AutoSort = False
      Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
      Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me.grd.ChkMultiSelect = True
      Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
      CellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
      CellStyle4.BackColor = System.Drawing.SystemColors.Control
      CellStyle4.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
      CellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
      CellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
      CellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
      Me.grd.ColumnHeadersDefaultCellStyle = CellStyle4
      Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
      Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
      Me.grd.ImageValue = Nothing
      Me.grd.Location = New System.Drawing.Point(5, 3)
      Me.grd.MultiSelect = False
      Me.grd.MultiSelectChecked = False
      Me.grd.Name = "grd"
      CellStyle1.BackColor = System.Drawing.SystemColors.Control
      CellStyle1.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
      CellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
      CellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
      CellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
      Me.grd.RowHeadersDefaultCellStyle = CellStyle1
      Me.grd.RowHeadersWidth = 30
      CellStyle2.BackColor = System.Drawing.SystemColors.Window
      Me.grd.RowsDefaultCellStyle = CellStyle2
      Me.grd.RowTemplate.Height = 23
      Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
      Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
      Me.grd.Size = New System.Drawing.Size(489, 231)
      Me.grd.TabIndex = 12
      Me.grd.Value = Nothing
      Me.grd.ValueIsIcon = False
      '
      'tv
      '
      Me.tv.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                  Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
      Me.tv.HideSelection = False
      Me.tv.ItemHeight = 16
      Me.tv.LeafOnly = False
      Me.tv.Location = New System.Drawing.Point(4, 33)
      Me.tv.MultiSelect = False
      Me.tv.Name = "tv"
      Me.tv.Size = New System.Drawing.Size(185, 493)
      Me.tv.TabIndex = 13
      '
      'SplitContainer1
      '
      Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                  Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.SplitContainer1.Location = New System.Drawing.Point(194, 33)
      Me.SplitContainer1.Name = "SplitContainer1"
      Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
      '
      'SplitContainer1.Panel1
      '
      Me.SplitContainer1.Panel1.Controls.Add(Me.grd)
      Me.SplitContainer1.Panel1.Controls.Add(Me.cmdAdd)
      Me.SplitContainer1.Panel1.Controls.Add(Me.cmdUpd)
      Me.SplitContainer1.Panel1.Controls.Add(Me.cmdDel)
      Me.SplitContainer1.Panel1.Controls.Add(Me.cmdOk)
      Me.SplitContainer1.Panel1.Controls.Add(Me.cmdDown)
      Me.SplitContainer1.Panel1.Controls.Add(Me.cmdUp)
      '
      'SplitContainer1.Panel2
      '
      Me.SplitContainer1.Panel2.Controls.Add(Me.cmdUpdateBatch)
      Me.SplitContainer1.Panel2.Controls.Add(Me.Label3)
      Me.SplitContainer1.Panel2.Controls.Add(Me.CmdCancle)
      Me.SplitContainer1.Panel2.Controls.Add(Me.txtRule)
      Me.SplitContainer1.Panel2.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.SplitContainer1.Size = New System.Drawing.Size(580, 493)
      Me.SplitContainer1.SplitterDistance = 236
      Me.SplitContainer1.TabIndex = 16
      '
      'frmDgn_Rules
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.BackColor = System.Drawing.SystemColors.Control
      Me.ClientSize = New System.Drawing.Size(781, 532)
      Me.Controls.Add(Me.SplitContainer1)
      Me.Controls.Add(Me.SearchBox)
      Me.Controls.Add(Me.tv)
      Me.Controls.Add(Me.Label2)
      Me.Controls.Add(Me.lblType)
      Me.Cursor = System.Windows.Forms.Cursors.Default
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
      Me.Location = New System.Drawing.Point(184, 22)
      Me.MaximizeBox = True
      Me.MinimumSize = New System.Drawing.Size(797, 570)
      Me.Name = "frmDgn_Rules"
      Me.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.ShowInTaskbar = False
      Me.Tag = "3050"
      Me.Text = "规则设计器"
      CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
      Me.SplitContainer1.Panel1.ResumeLayout(False)
      Me.SplitContainer1.Panel2.ResumeLayout(False)
      Me.SplitContainer1.Panel2.PerformLayout()
      Me.SplitContainer1.ResumeLayout(False)
      Me.ResumeLayout(False)
      Me.PerformLayout()

   End Sub
#End Region 
End Class
