<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDm_DocRelaRepCase
    Inherits VeltaVia.BaseDialogForm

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDm_DocRelaRepCase))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.tsrMain = New System.Windows.Forms.ToolStrip()
        Me.tbOpen = New System.Windows.Forms.ToolStripButton()
        Me.tbAdd = New System.Windows.Forms.ToolStripButton()
        Me.tbDelete = New System.Windows.Forms.ToolStripButton()
        Me.tbLog = New System.Windows.Forms.ToolStripButton()
        Me.tbOpt = New System.Windows.Forms.ToolStripDropDownButton()
        Me.tbOpen2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbAdd2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbDelete2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.imgList = New System.Windows.Forms.ImageList(Me.components)
        Me.grd = New Ocx11.MyGrid()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ssrMain = New System.Windows.Forms.StatusStrip()
        Me.lblRc = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsrMain.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ssrMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsrMain
        '
        Me.tsrMain.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.tsrMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbOpen, Me.tbAdd, Me.tbDelete, Me.tbLog, Me.tbOpt})
        Me.tsrMain.Location = New System.Drawing.Point(0, 0)
        Me.tsrMain.Name = "tsrMain"
        Me.tsrMain.Padding = New System.Windows.Forms.Padding(0)
        Me.tsrMain.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsrMain.Size = New System.Drawing.Size(638, 25)
        Me.tsrMain.TabIndex = 0
        Me.tsrMain.Text = "ToolStrip1"
        '
        'tbOpen
        '
        Me.tbOpen.Image = CType(resources.GetObject("tbOpen.Image"), System.Drawing.Image)
        Me.tbOpen.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbOpen.Margin = New System.Windows.Forms.Padding(5, 1, 0, 2)
        Me.tbOpen.Name = "tbOpen"
        Me.tbOpen.Size = New System.Drawing.Size(49, 22)
        Me.tbOpen.Tag = "Open"
        Me.tbOpen.Text = "打开"
        '
        'tbAdd
        '
        Me.tbAdd.Image = CType(resources.GetObject("tbAdd.Image"), System.Drawing.Image)
        Me.tbAdd.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbAdd.Margin = New System.Windows.Forms.Padding(10, 1, 0, 2)
        Me.tbAdd.Name = "tbAdd"
        Me.tbAdd.Size = New System.Drawing.Size(43, 22)
        Me.tbAdd.Tag = "Add"
        Me.tbAdd.Text = "添加"
        '
        'tbDelete
        '
        Me.tbDelete.Image = CType(resources.GetObject("tbDelete.Image"), System.Drawing.Image)
        Me.tbDelete.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbDelete.Margin = New System.Windows.Forms.Padding(10, 1, 0, 2)
        Me.tbDelete.Name = "tbDelete"
        Me.tbDelete.Size = New System.Drawing.Size(61, 22)
        Me.tbDelete.Tag = "Delete"
        Me.tbDelete.Text = "删除关联"
        '
        'tbLog
        '
        Me.tbLog.Image = CType(resources.GetObject("tbLog.Image"), System.Drawing.Image)
        Me.tbLog.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbLog.Margin = New System.Windows.Forms.Padding(230, 1, 0, 2)
        Me.tbLog.Name = "tbLog"
        Me.tbLog.Size = New System.Drawing.Size(43, 22)
        Me.tbLog.Tag = "Log"
        Me.tbLog.Text = "日志"
        '
        'tbOpt
        '
        Me.tbOpt.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tbOpt.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbOpen2, Me.tbAdd2, Me.tbDelete2})
        Me.tbOpt.Image = CType(resources.GetObject("tbOpt.Image"), System.Drawing.Image)
        Me.tbOpt.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbOpt.Margin = New System.Windows.Forms.Padding(10, 1, 0, 2)
        Me.tbOpt.Name = "tbOpt"
        Me.tbOpt.Size = New System.Drawing.Size(54, 22)
        Me.tbOpt.Tag = "Opt"
        Me.tbOpt.Text = "操作"
        '
        'tbOpen2
        '
        Me.tbOpen2.Image = CType(resources.GetObject("tbOpen2.Image"), System.Drawing.Image)
        Me.tbOpen2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tbOpen2.Name = "tbOpen2"
        Me.tbOpen2.Size = New System.Drawing.Size(106, 22)
        Me.tbOpen2.Tag = "Open"
        Me.tbOpen2.Text = "打开案件"
        Me.tbOpen2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tbAdd2
        '
        Me.tbAdd2.Image = CType(resources.GetObject("tbAdd2.Image"), System.Drawing.Image)
        Me.tbAdd2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tbAdd2.Name = "tbAdd2"
        Me.tbAdd2.Size = New System.Drawing.Size(106, 22)
        Me.tbAdd2.Tag = "Add"
        Me.tbAdd2.Text = "添加关联"
        '
        'tbDelete2
        '
        Me.tbDelete2.Image = CType(resources.GetObject("tbDelete2.Image"), System.Drawing.Image)
        Me.tbDelete2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tbDelete2.Name = "tbDelete2"
        Me.tbDelete2.Size = New System.Drawing.Size(106, 22)
        Me.tbDelete2.Tag = "Delete"
        Me.tbDelete2.Text = "删除关联"
        '
        'imgList
        '
        Me.imgList.ImageStream = CType(resources.GetObject("imgList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgList.TransparentColor = System.Drawing.Color.Transparent
        Me.imgList.Images.SetKeyName(0, "123.ico")
        Me.imgList.Images.SetKeyName(1, "actor.ico")
        Me.imgList.Images.SetKeyName(2, "case.ico")
        Me.imgList.Images.SetKeyName(3, "..\Res\Case.ico")
        '
        'grd
        '
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        Me.grd.AutoSort = True
        Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd.ChkMultiSelect = False
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(0, 26)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = "grd"
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.RowHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grd.RowHeadersWidth = 30
        Me.grd.RowTemplate.Height = 23
        Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grd.Size = New System.Drawing.Size(636, 469)
        Me.grd.TabIndex = 1
        Me.grd.ValueIsIcon = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(12, 31)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(615, 2)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Visible = False
        '
        'ssrMain
        '
        Me.ssrMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblRc})
        Me.ssrMain.Location = New System.Drawing.Point(0, 493)
        Me.ssrMain.Name = "ssrMain"
        Me.ssrMain.Size = New System.Drawing.Size(638, 22)
        Me.ssrMain.SizingGrip = False
        Me.ssrMain.TabIndex = 4
        '
        'lblRc
        '
        Me.lblRc.Name = "lblRc"
        Me.lblRc.Size = New System.Drawing.Size(161, 17)
        Me.lblRc.Text = "与案件:<案件名>的关联文档如下："
        '
        'frmDm_DocRelaRepCase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(638, 515)
        Me.Controls.Add(Me.ssrMain)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.grd)
        Me.Controls.Add(Me.tsrMain)
        Me.Name = "frmDm_DocRelaRepCase"
        Me.Tag = "RelaDoc"
        Me.Text = "关联案件"
        Me.tsrMain.ResumeLayout(False)
        Me.tsrMain.PerformLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ssrMain.ResumeLayout(False)
        Me.ssrMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tsrMain As System.Windows.Forms.ToolStrip
    Friend WithEvents tbOpen As System.Windows.Forms.ToolStripButton
    Friend WithEvents imgList As System.Windows.Forms.ImageList
    Friend WithEvents tbAdd As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbDelete As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbLog As System.Windows.Forms.ToolStripButton
    Friend WithEvents grd As Ocx11.MyGrid
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents ssrMain As System.Windows.Forms.StatusStrip
    Friend WithEvents lblRc As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tbOpt As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents tbOpen2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tbAdd2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tbDelete2 As System.Windows.Forms.ToolStripMenuItem
End Class
