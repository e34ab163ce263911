<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDm_DependStru
    Inherits BaseDialogForm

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDm_DependStru))
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.tspButAddNewNode = New System.Windows.Forms.ToolStripButton
        Me.tspButAddLine = New System.Windows.Forms.ToolStripButton
        Me.tspButDel = New System.Windows.Forms.ToolStripButton
        Me.tspButSave = New System.Windows.Forms.ToolStripButton
        Me.UoGraphic = New VeltaVia.ObtaTor.Uo_BaseGraphic
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tspButAddNewNode, Me.tspButAddLine, Me.tspButDel, Me.tspButSave})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(594, 25)
        Me.ToolStrip1.TabIndex = 0
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'tspButAddNewNode
        '
        Me.tspButAddNewNode.Image = CType(resources.GetObject("tspButAddNewNode.Image"), System.Drawing.Image)
        Me.tspButAddNewNode.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tspButAddNewNode.Name = "tspButAddNewNode"
        Me.tspButAddNewNode.Size = New System.Drawing.Size(73, 22)
        Me.tspButAddNewNode.Tag = "增加文件"
        Me.tspButAddNewNode.Text = "增加文件"
        '
        'tspButAddLine
        '
        Me.tspButAddLine.Image = CType(resources.GetObject("tspButAddLine.Image"), System.Drawing.Image)
        Me.tspButAddLine.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tspButAddLine.Name = "tspButAddLine"
        Me.tspButAddLine.Size = New System.Drawing.Size(73, 22)
        Me.tspButAddLine.Tag = "增加依存"
        Me.tspButAddLine.Text = "增加依存"
        '
        'tspButDel
        '
        Me.tspButDel.Image = CType(resources.GetObject("tspButDel.Image"), System.Drawing.Image)
        Me.tspButDel.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tspButDel.Name = "tspButDel"
        Me.tspButDel.Size = New System.Drawing.Size(49, 22)
        Me.tspButDel.Tag = "删除"
        Me.tspButDel.Text = "删除"
        '
        'tspButSave
        '
        Me.tspButSave.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tspButSave.Image = CType(resources.GetObject("tspButSave.Image"), System.Drawing.Image)
        Me.tspButSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tspButSave.Margin = New System.Windows.Forms.Padding(0, 1, 10, 2)
        Me.tspButSave.Name = "tspButSave"
        Me.tspButSave.Size = New System.Drawing.Size(49, 22)
        Me.tspButSave.Tag = "保存"
        Me.tspButSave.Text = "保存"
        '
        'UoGraphic
        '
        Me.UoGraphic.BackColor = System.Drawing.Color.White
        Me.UoGraphic.CurrentL = Nothing
        Me.UoGraphic.CurrentS = Nothing
        Me.UoGraphic.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UoGraphic.IsLine = False
        Me.UoGraphic.LinesNum = 0
        Me.UoGraphic.Location = New System.Drawing.Point(0, 25)
        Me.UoGraphic.Name = "UoGraphic"
        Me.UoGraphic.NodesNum = 0
        Me.UoGraphic.ScrollH = 6000.0!
        Me.UoGraphic.ScrollV = 8000.0!
        Me.UoGraphic.Size = New System.Drawing.Size(594, 415)
        Me.UoGraphic.TabIndex = 1
        Me.UoGraphic.Use = False
        '
        'frmDm_DependStru
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(594, 440)
        Me.Controls.Add(Me.UoGraphic)
        Me.Controls.Add(Me.ToolStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.Name = "frmDm_DependStru"
        Me.Tag = "文档关联结构"
        Me.Text = "文档关联结构"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents tspButAddNewNode As System.Windows.Forms.ToolStripButton
    Friend WithEvents tspButAddLine As System.Windows.Forms.ToolStripButton
    Friend WithEvents tspButSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents tspButDel As System.Windows.Forms.ToolStripButton
    Friend WithEvents UoGraphic As VeltaVia.ObtaTor.Uo_BaseGraphic
End Class
