<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDm_RelationDoc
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDm_RelationDoc))
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.tsrMain = New System.Windows.Forms.ToolStrip()
        Me.btnOpen = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnAddDoc = New System.Windows.Forms.ToolStripButton()
        Me.btnDelRela = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnEdit = New System.Windows.Forms.ToolStripButton()
        Me.btnOperate = New System.Windows.Forms.ToolStripDropDownButton()
        Me.btnOpen2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnDelRela2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnEdit2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnSetDepend = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnCnlDepend = New System.Windows.Forms.ToolStripMenuItem()
        Me.grd = New Ocx11.MyGrid()
        Me.ssrDoc = New System.Windows.Forms.StatusStrip()
        Me.lblDoc = New System.Windows.Forms.ToolStripStatusLabel()
        Me.SearchBox = New Ocx11.SearchBoxControl()
        Me.tsrMain.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ssrDoc.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsrMain
        '
        Me.tsrMain.AutoSize = False
        Me.tsrMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnOpen, Me.ToolStripSeparator1, Me.btnAddDoc, Me.btnDelRela, Me.ToolStripSeparator2, Me.btnEdit, Me.btnOperate})
        Me.tsrMain.Location = New System.Drawing.Point(0, 0)
        Me.tsrMain.Name = "tsrMain"
        Me.tsrMain.Size = New System.Drawing.Size(790, 30)
        Me.tsrMain.TabIndex = 0
        '
        'btnOpen
        '
        Me.btnOpen.Image = CType(resources.GetObject("btnOpen.Image"), System.Drawing.Image)
        Me.btnOpen.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(60, 27)
        Me.btnOpen.Tag = "101"
        Me.btnOpen.Text = "查看"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 30)
        '
        'btnAddDoc
        '
        Me.btnAddDoc.Image = CType(resources.GetObject("btnAddDoc.Image"), System.Drawing.Image)
        Me.btnAddDoc.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnAddDoc.Name = "btnAddDoc"
        Me.btnAddDoc.Size = New System.Drawing.Size(52, 27)
        Me.btnAddDoc.Tag = "102"
        Me.btnAddDoc.Text = "添加"
        '
        'btnDelRela
        '
        Me.btnDelRela.Image = CType(resources.GetObject("btnDelRela.Image"), System.Drawing.Image)
        Me.btnDelRela.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnDelRela.Name = "btnDelRela"
        Me.btnDelRela.Size = New System.Drawing.Size(75, 27)
        Me.btnDelRela.Tag = "103"
        Me.btnDelRela.Text = "删除关联"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 30)
        '
        'btnEdit
        '
        Me.btnEdit.Image = CType(resources.GetObject("btnEdit.Image"), System.Drawing.Image)
        Me.btnEdit.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnEdit.Name = "btnEdit"
        Me.btnEdit.Size = New System.Drawing.Size(50, 27)
        Me.btnEdit.Tag = "105"
        Me.btnEdit.Text = "记载"
        '
        'btnOperate
        '
        Me.btnOperate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnOperate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnOpen2, Me.btnDelRela2, Me.btnEdit2, Me.btnSetDepend, Me.btnCnlDepend})
        Me.btnOperate.Image = CType(resources.GetObject("btnOperate.Image"), System.Drawing.Image)
        Me.btnOperate.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnOperate.Margin = New System.Windows.Forms.Padding(10, 1, 0, 2)
        Me.btnOperate.Name = "btnOperate"
        Me.btnOperate.Size = New System.Drawing.Size(57, 27)
        Me.btnOperate.Tag = "99"
        Me.btnOperate.Text = "操作"
        '
        'btnOpen2
        '
        Me.btnOpen2.Image = CType(resources.GetObject("btnOpen2.Image"), System.Drawing.Image)
        Me.btnOpen2.Name = "btnOpen2"
        Me.btnOpen2.Size = New System.Drawing.Size(139, 22)
        Me.btnOpen2.Tag = "101"
        Me.btnOpen2.Text = "查看"
        '
        'btnDelRela2
        '
        Me.btnDelRela2.Image = CType(resources.GetObject("btnDelRela2.Image"), System.Drawing.Image)
        Me.btnDelRela2.Name = "btnDelRela2"
        Me.btnDelRela2.Size = New System.Drawing.Size(139, 22)
        Me.btnDelRela2.Tag = "103"
        Me.btnDelRela2.Text = "删除关联"
        '
        'btnEdit2
        '
        Me.btnEdit2.Image = CType(resources.GetObject("btnEdit2.Image"), System.Drawing.Image)
        Me.btnEdit2.Name = "btnEdit2"
        Me.btnEdit2.Size = New System.Drawing.Size(139, 22)
        Me.btnEdit2.Tag = "105"
        Me.btnEdit2.Text = "历次修改"
        '
        'btnSetDepend
        '
        Me.btnSetDepend.Name = "btnSetDepend"
        Me.btnSetDepend.Size = New System.Drawing.Size(139, 22)
        Me.btnSetDepend.Tag = "276"
        Me.btnSetDepend.Text = "设为被依赖"
        '
        'btnCnlDepend
        '
        Me.btnCnlDepend.Name = "btnCnlDepend"
        Me.btnCnlDepend.Size = New System.Drawing.Size(139, 22)
        Me.btnCnlDepend.Tag = "277"
        Me.btnCnlDepend.Text = "取消被依赖"
        '
        'grd
        '
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        DataGridViewCellStyle11.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grd.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle11
        Me.grd.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grd.AutoSort = True
        Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd.ChkMultiSelect = False
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle12.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle12.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle12
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(0, 30)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = "grd"
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle9.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.RowHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.grd.RowHeadersWidth = 30
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Window
        Me.grd.RowsDefaultCellStyle = DataGridViewCellStyle10
        Me.grd.RowTemplate.Height = 23
        Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grd.Size = New System.Drawing.Size(790, 432)
        Me.grd.TabIndex = 1
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'ssrDoc
        '
        Me.ssrDoc.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblDoc})
        Me.ssrDoc.Location = New System.Drawing.Point(0, 462)
        Me.ssrDoc.Name = "ssrDoc"
        Me.ssrDoc.Size = New System.Drawing.Size(790, 22)
        Me.ssrDoc.TabIndex = 2
        Me.ssrDoc.Text = "StatusStrip1"
        '
        'lblDoc
        '
        Me.lblDoc.Name = "lblDoc"
        Me.lblDoc.Size = New System.Drawing.Size(173, 17)
        Me.lblDoc.Tag = ""
        Me.lblDoc.Text = "ToolStripStatusLabel1"
        '
        'SearchBox
        '
        Me.SearchBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SearchBox.BackColor = System.Drawing.SystemColors.Control
        Me.SearchBox.Cursor = System.Windows.Forms.Cursors.Default
        Me.SearchBox.Grid = Nothing
        Me.SearchBox.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.SearchBox.Location = New System.Drawing.Point(437, 3)
        Me.SearchBox.Margin = New System.Windows.Forms.Padding(0)
        Me.SearchBox.Name = "SearchBox"
        Me.SearchBox.Size = New System.Drawing.Size(346, 21)
        Me.SearchBox.TabIndex = 3
        '
        'frmDm_RelationDoc
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(790, 484)
        Me.Controls.Add(Me.SearchBox)
        Me.Controls.Add(Me.ssrDoc)
        Me.Controls.Add(Me.grd)
        Me.Controls.Add(Me.tsrMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.MaximizeBox = True
        Me.MinimumSize = New System.Drawing.Size(806, 522)
        Me.Name = "frmDm_RelationDoc"
        Me.Tag = "关联文档"
        Me.Text = "关联文档"
        Me.tsrMain.ResumeLayout(False)
        Me.tsrMain.PerformLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ssrDoc.ResumeLayout(False)
        Me.ssrDoc.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tsrMain As System.Windows.Forms.ToolStrip
    Friend WithEvents btnOpen As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnAddDoc As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDelRela As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnEdit As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnOperate As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents grd As Ocx11.MyGrid
    Friend WithEvents ssrDoc As System.Windows.Forms.StatusStrip
    Friend WithEvents lblDoc As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btnOpen2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnDelRela2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnEdit2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnSetDepend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnCnlDepend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SearchBox As Ocx11.SearchBoxControl
End Class
