<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDm_showDmLogs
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
        Me.components = New System.ComponentModel.Container
        Me.lblName = New System.Windows.Forms.Label
        Me.UoLogs = New Uo_PageData
        Me.btnOk = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.txtName = New System.Windows.Forms.TextBox
        Me.cmsLogs = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsmOpenDoc = New System.Windows.Forms.ToolStripMenuItem
        Me.tsmSepOpenDoc = New System.Windows.Forms.ToolStripSeparator
        Me.tsmProp = New System.Windows.Forms.ToolStripMenuItem
        Me.tsmSepProp = New System.Windows.Forms.ToolStripSeparator
        Me.tsmSaveAs = New System.Windows.Forms.ToolStripMenuItem
        Me.cmsLogs.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(7, 8)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(47, 12)
        Me.lblName.TabIndex = 1
        Me.lblName.Tag = "No"
        Me.lblName.Text = "摘要:"
        '
        'UoLogs
        '
        Me.UoLogs.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.UoLogs.BackColor = System.Drawing.SystemColors.Window
        Me.UoLogs.CurrentPageIndex = 1
        Me.UoLogs.Location = New System.Drawing.Point(5, 30)
        Me.UoLogs.MultiChecked = False
        Me.UoLogs.Name = "UoLogs"
        Me.UoLogs.PageOnTop = True
        Me.UoLogs.RefreshData = True
        Me.UoLogs.ShowMultiSelect = False
        Me.UoLogs.ShowTitle = False
        Me.UoLogs.Size = New System.Drawing.Size(630, 442)
        Me.UoLogs.TabIndex = 2
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(479, 478)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 25)
        Me.btnOk.TabIndex = 3
        Me.btnOk.Tag = "No"
        Me.btnOk.Text = "确定(&O)"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(560, 478)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Tag = "No"
        Me.btnCancel.Text = "取消(&C)"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(66, 5)
        Me.txtName.Name = "txtName"
        Me.txtName.ReadOnly = True
        Me.txtName.Size = New System.Drawing.Size(241, 21)
        Me.txtName.TabIndex = 5
        '
        'cmsLogs
        '
        Me.cmsLogs.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmOpenDoc, Me.tsmSepOpenDoc, Me.tsmProp, Me.tsmSepProp, Me.tsmSaveAs})
        Me.cmsLogs.Name = "cmsLogs"
        Me.cmsLogs.Size = New System.Drawing.Size(125, 82)
        '
        'tsmOpenDoc
        '
        Me.tsmOpenDoc.Name = "tsmOpenDoc"
        Me.tsmOpenDoc.Size = New System.Drawing.Size(124, 22)
        Me.tsmOpenDoc.Text = "打开文件"
        '
        'tsmSepOpenDoc
        '
        Me.tsmSepOpenDoc.Name = "tsmSepOpenDoc"
        Me.tsmSepOpenDoc.Size = New System.Drawing.Size(121, 6)
        '
        'tsmProp
        '
        Me.tsmProp.Name = "tsmProp"
        Me.tsmProp.Size = New System.Drawing.Size(124, 22)
        Me.tsmProp.Text = "属性"
        '
        'tsmSepProp
        '
        Me.tsmSepProp.Name = "tsmSepProp"
        Me.tsmSepProp.Size = New System.Drawing.Size(121, 6)
        '
        'tsmSaveAs
        '
        Me.tsmSaveAs.Name = "tsmSaveAs"
        Me.tsmSaveAs.Size = New System.Drawing.Size(124, 22)
        Me.tsmSaveAs.Text = "文件另存为"
        '
        'frmDm_showDmLogs
        '
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(638, 514)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.UoLogs)
        Me.Controls.Add(Me.lblName)
        Me.Name = "frmDm_showDmLogs"
        Me.Tag = "No"
        Me.Text = "日志 - "
        Me.cmsLogs.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents lblName As System.Windows.Forms.Label
    Private WithEvents UoLogs As Uo_PageData
    Private WithEvents btnOk As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Private WithEvents cmsLogs As System.Windows.Forms.ContextMenuStrip
    Private WithEvents tsmOpenDoc As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents tsmSepOpenDoc As System.Windows.Forms.ToolStripSeparator
    Private WithEvents tsmProp As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents tsmSepProp As System.Windows.Forms.ToolStripSeparator
    Private WithEvents tsmSaveAs As System.Windows.Forms.ToolStripMenuItem
End Class
