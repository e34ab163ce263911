<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_TmpOpen
    Inherits BaseDialogForm

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents tv As Ocx11.MyTree
    Private WithEvents cmdOpen As System.Windows.Forms.Button
    Private WithEvents cmdNew As System.Windows.Forms.Button
    Private WithEvents cmdSaveAs As System.Windows.Forms.Button
    Private WithEvents cmdClose As System.Windows.Forms.Button
    Private WithEvents cmdDel As System.Windows.Forms.Button
    Private WithEvents fraBtnTop As System.Windows.Forms.Panel
    Private WithEvents ImageList1 As System.Windows.Forms.ImageList
    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDgn_TmpOpen))
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.grd = New Ocx11.MyGrid
        Me.tv = New Ocx11.MyTree
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.fraBtnTop = New System.Windows.Forms.Panel
        Me.cmdOpen = New System.Windows.Forms.Button
        Me.cmdNew = New System.Windows.Forms.Button
        Me.cmdSaveAs = New System.Windows.Forms.Button
        Me.cmdClose = New System.Windows.Forms.Button
        Me.cmdDel = New System.Windows.Forms.Button
        Me.tbl = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me._tbl_Button1 = New System.Windows.Forms.ToolStripDropDownButton()
        Me._tbl_Button1_ButtonMenu1 = New System.Windows.Forms.ToolStripMenuItem()
        Me._tbl_Button1_ButtonMenu2 = New System.Windows.Forms.ToolStripMenuItem()
        Me._tbl_Button1_ButtonMenu3 = New System.Windows.Forms.ToolStripMenuItem()
        Me._tbl_Button1_ButtonMenu4 = New System.Windows.Forms.ToolStripMenuItem()
        Me._tbl_Button1_ButtonMenu5 = New System.Windows.Forms.ToolStripMenuItem()
        Me._tbl_Button1_ButtonMenu6 = New System.Windows.Forms.ToolStripMenuItem()
        Me._tbl_Button1_ButtonMenu7 = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraBtnTop.SuspendLayout()
        Me.tbl.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(630, 461)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(87, 22)
        Me.cmdCancel.TabIndex = 11
        Me.cmdCancel.Tag = "CANCEL"
        Me.cmdCancel.Text = "取消(&C)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'grd
        '
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grd.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grd.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.grd.AutoSort = True
        Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd.ChkMultiSelect = False
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(220, 4)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = "grd"
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grd.RowHeadersWidth = 30
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        Me.grd.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grd.RowTemplate.Height = 23
        Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grd.Size = New System.Drawing.Size(404, 479)
        Me.grd.TabIndex = 1
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'tv
        '
        Me.tv.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tv.HideSelection = False
        Me.tv.ImageIndex = 0
        Me.tv.ImageList = Me.ImageList1
        Me.tv.ItemHeight = 16
        Me.tv.LeafOnly = False
        Me.tv.Location = New System.Drawing.Point(0, 4)
        Me.tv.MultiSelect = False
        Me.tv.Name = "tv"
        Me.tv.SelectedImageIndex = 0
        Me.tv.Size = New System.Drawing.Size(219, 483)
        Me.tv.TabIndex = 0
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "")
        '
        'fraBtnTop
        '
        Me.fraBtnTop.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraBtnTop.BackColor = System.Drawing.SystemColors.Control
        Me.fraBtnTop.Controls.Add(Me.cmdOpen)
        Me.fraBtnTop.Controls.Add(Me.cmdNew)
        Me.fraBtnTop.Controls.Add(Me.cmdSaveAs)
        Me.fraBtnTop.Controls.Add(Me.cmdClose)
        Me.fraBtnTop.Controls.Add(Me.cmdDel)
        Me.fraBtnTop.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraBtnTop.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraBtnTop.Location = New System.Drawing.Point(630, 4)
        Me.fraBtnTop.Name = "fraBtnTop"
        Me.fraBtnTop.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraBtnTop.Size = New System.Drawing.Size(87, 152)
        Me.fraBtnTop.TabIndex = 2
        '
        'cmdOpen
        '
        Me.cmdOpen.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOpen.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOpen.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOpen.Location = New System.Drawing.Point(0, 0)
        Me.cmdOpen.Name = "cmdOpen"
        Me.cmdOpen.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOpen.Size = New System.Drawing.Size(87, 25)
        Me.cmdOpen.TabIndex = 7
        Me.cmdOpen.Tag = "OPEN"
        Me.cmdOpen.Text = "打开(&O)"
        Me.cmdOpen.UseVisualStyleBackColor = True
        '
        'cmdNew
        '
        Me.cmdNew.BackColor = System.Drawing.SystemColors.Control
        Me.cmdNew.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdNew.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdNew.Location = New System.Drawing.Point(0, 32)
        Me.cmdNew.Name = "cmdNew"
        Me.cmdNew.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdNew.Size = New System.Drawing.Size(87, 25)
        Me.cmdNew.TabIndex = 6
        Me.cmdNew.Tag = "NEW"
        Me.cmdNew.Text = "新建(&N)"
        Me.cmdNew.UseVisualStyleBackColor = True
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSaveAs.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSaveAs.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSaveAs.Location = New System.Drawing.Point(0, 63)
        Me.cmdSaveAs.Name = "cmdSaveAs"
        Me.cmdSaveAs.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSaveAs.Size = New System.Drawing.Size(87, 25)
        Me.cmdSaveAs.TabIndex = 5
        Me.cmdSaveAs.Tag = "SAVEAS"
        Me.cmdSaveAs.Text = "另存为(&T)"
        Me.cmdSaveAs.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClose.Location = New System.Drawing.Point(0, 126)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClose.Size = New System.Drawing.Size(87, 25)
        Me.cmdClose.TabIndex = 4
        Me.cmdClose.Tag = "CLOSE"
        Me.cmdClose.Text = "完成(&E)"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmdDel
        '
        Me.cmdDel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDel.Location = New System.Drawing.Point(0, 95)
        Me.cmdDel.Name = "cmdDel"
        Me.cmdDel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDel.Size = New System.Drawing.Size(87, 25)
        Me.cmdDel.TabIndex = 3
        Me.cmdDel.Tag = "DELETE"
        Me.cmdDel.Text = "删除(&D)"
        Me.cmdDel.UseVisualStyleBackColor = True
        '
        'tbl
        '
        Me.tbl.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbl.Dock = System.Windows.Forms.DockStyle.None
        Me.tbl.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tbl.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButton1, Me.ToolStripSeparator1, Me._tbl_Button1})
        Me.tbl.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.tbl.Location = New System.Drawing.Point(608, 431)
        Me.tbl.Name = "tbl"
        Me.tbl.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tbl.Size = New System.Drawing.Size(109, 27)
        Me.tbl.TabIndex = 18
        Me.tbl.Tag = "0"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(49, 24)
        Me.ToolStripButton1.Tag = "7"
        Me.ToolStripButton1.Text = "高级"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 27)
        '
        '_tbl_Button1
        '
        Me._tbl_Button1.AutoSize = False
        Me._tbl_Button1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me._tbl_Button1_ButtonMenu1, Me._tbl_Button1_ButtonMenu2, Me._tbl_Button1_ButtonMenu3, Me._tbl_Button1_ButtonMenu4, Me._tbl_Button1_ButtonMenu5, Me._tbl_Button1_ButtonMenu6, Me._tbl_Button1_ButtonMenu7})
        Me._tbl_Button1.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me._tbl_Button1.Name = "_tbl_Button1"
        Me._tbl_Button1.Size = New System.Drawing.Size(20, 24)
        '
        '_tbl_Button1_ButtonMenu1
        '
        Me._tbl_Button1_ButtonMenu1.Name = "_tbl_Button1_ButtonMenu1"
        Me._tbl_Button1_ButtonMenu1.Size = New System.Drawing.Size(152, 22)
        Me._tbl_Button1_ButtonMenu1.Text = "授权(&T)"
        '
        '_tbl_Button1_ButtonMenu2
        '
        Me._tbl_Button1_ButtonMenu2.Name = "_tbl_Button1_ButtonMenu2"
        Me._tbl_Button1_ButtonMenu2.Size = New System.Drawing.Size(152, 22)
        Me._tbl_Button1_ButtonMenu2.Text = "关联表(&R)"
        '
        '_tbl_Button1_ButtonMenu3
        '
        Me._tbl_Button1_ButtonMenu3.Name = "_tbl_Button1_ButtonMenu3"
        Me._tbl_Button1_ButtonMenu3.Size = New System.Drawing.Size(152, 22)
        Me._tbl_Button1_ButtonMenu3.Text = "规则(&U)"
        '
        '_tbl_Button1_ButtonMenu4
        '
        Me._tbl_Button1_ButtonMenu4.Name = "_tbl_Button1_ButtonMenu4"
        Me._tbl_Button1_ButtonMenu4.Size = New System.Drawing.Size(152, 22)
        Me._tbl_Button1_ButtonMenu4.Text = "工作流(&W)"
        '
        '_tbl_Button1_ButtonMenu5
        '
        Me._tbl_Button1_ButtonMenu5.Name = "_tbl_Button1_ButtonMenu5"
        Me._tbl_Button1_ButtonMenu5.Size = New System.Drawing.Size(152, 22)
        Me._tbl_Button1_ButtonMenu5.Text = "导出格式(&E)"
        '
        '_tbl_Button1_ButtonMenu6
        '
        Me._tbl_Button1_ButtonMenu6.Name = "_tbl_Button1_ButtonMenu6"
        Me._tbl_Button1_ButtonMenu6.Size = New System.Drawing.Size(152, 22)
        Me._tbl_Button1_ButtonMenu6.Text = "导入格式(&I)"
        '
        '_tbl_Button1_ButtonMenu7
        '
        Me._tbl_Button1_ButtonMenu7.Name = "_tbl_Button1_ButtonMenu7"
        Me._tbl_Button1_ButtonMenu7.Size = New System.Drawing.Size(152, 22)
        Me._tbl_Button1_ButtonMenu7.Text = "通知配置(&C)"
        '
        'frmDgn_TmpOpen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(725, 491)
        Me.Controls.Add(Me.tbl)
        Me.Controls.Add(Me.grd)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.tv)
        Me.Controls.Add(Me.fraBtnTop)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Name = "frmDgn_TmpOpen"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Tag = "APPNAME"
        Me.Text = "打开模板文件"
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraBtnTop.ResumeLayout(False)
        Me.tbl.ResumeLayout(False)
        Me.tbl.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents tbl As System.Windows.Forms.ToolStrip
    Private WithEvents _tbl_Button1 As System.Windows.Forms.ToolStripDropDownButton
    Private WithEvents _tbl_Button1_ButtonMenu1 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _tbl_Button1_ButtonMenu2 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _tbl_Button1_ButtonMenu3 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _tbl_Button1_ButtonMenu4 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _tbl_Button1_ButtonMenu5 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _tbl_Button1_ButtonMenu6 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _tbl_Button1_ButtonMenu7 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Private WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
End Class
