<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDat_DataFilter
    Inherits BaseDialogForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.UoDataFilter = New uo_DataFilter()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnApp = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnExpand = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rdoRelaOr = New System.Windows.Forms.RadioButton()
        Me.rdoRelaAnd = New System.Windows.Forms.RadioButton()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnManage = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'UoDataFilter
        '
        Me.UoDataFilter.BackColor = System.Drawing.SystemColors.Window
        Me.UoDataFilter.Location = New System.Drawing.Point(6, 41)
        Me.UoDataFilter.Name = "UoDataFilter"
        Me.UoDataFilter.Size = New System.Drawing.Size(627, 405)
        Me.UoDataFilter.TabIndex = 0
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(12, 10)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(75, 25)
        Me.btnAdd.TabIndex = 1
        Me.btnAdd.Tag = "1004"
        Me.btnAdd.Text = "添加字段"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnApp
        '
        Me.btnApp.Location = New System.Drawing.Point(473, 10)
        Me.btnApp.Name = "btnApp"
        Me.btnApp.Size = New System.Drawing.Size(75, 25)
        Me.btnApp.TabIndex = 2
        Me.btnApp.Tag = "1005"
        Me.btnApp.Text = "应用"
        Me.btnApp.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(554, 10)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Tag = "1006"
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnExpand
        '
        Me.btnExpand.Location = New System.Drawing.Point(12, 452)
        Me.btnExpand.Name = "btnExpand"
        Me.btnExpand.Size = New System.Drawing.Size(75, 25)
        Me.btnExpand.TabIndex = 4
        Me.btnExpand.Text = "展开->>"
        Me.btnExpand.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rdoRelaOr)
        Me.GroupBox1.Controls.Add(Me.rdoRelaAnd)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 490)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(499, 57)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Tag = "1010"
        Me.GroupBox1.Text = "各行间关系"
        '
        'rdoRelaOr
        '
        Me.rdoRelaOr.AutoSize = True
        Me.rdoRelaOr.Location = New System.Drawing.Point(332, 25)
        Me.rdoRelaOr.Name = "rdoRelaOr"
        Me.rdoRelaOr.Size = New System.Drawing.Size(47, 16)
        Me.rdoRelaOr.TabIndex = 1
        Me.rdoRelaOr.Tag = "1012"
        Me.rdoRelaOr.Text = "或者"
        Me.rdoRelaOr.UseVisualStyleBackColor = True
        '
        'rdoRelaAnd
        '
        Me.rdoRelaAnd.AutoSize = True
        Me.rdoRelaAnd.Checked = True
        Me.rdoRelaAnd.Location = New System.Drawing.Point(34, 25)
        Me.rdoRelaAnd.Name = "rdoRelaAnd"
        Me.rdoRelaAnd.Size = New System.Drawing.Size(47, 16)
        Me.rdoRelaAnd.TabIndex = 0
        Me.rdoRelaAnd.TabStop = True
        Me.rdoRelaAnd.Tag = "1011"
        Me.rdoRelaAnd.Text = "并且"
        Me.rdoRelaAnd.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(511, 498)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(118, 25)
        Me.btnOk.TabIndex = 6
        Me.btnOk.Tag = "1013"
        Me.btnOk.Text = "保存筛选条件"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnManage
        '
        Me.btnManage.Location = New System.Drawing.Point(511, 522)
        Me.btnManage.Name = "btnManage"
        Me.btnManage.Size = New System.Drawing.Size(118, 25)
        Me.btnManage.TabIndex = 7
        Me.btnManage.Tag = "1014"
        Me.btnManage.Text = "管理筛选条件"
        Me.btnManage.UseVisualStyleBackColor = True
        '
        'frmDat_DataFilter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.ClientSize = New System.Drawing.Size(638, 566)
        Me.Controls.Add(Me.btnManage)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnExpand)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnApp)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.UoDataFilter)
        Me.Name = "frmDat_DataFilter"
        Me.Tag = "1000"
        Me.Text = "筛选设置"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents btnAdd As System.Windows.Forms.Button
    Private WithEvents UoDataFilter As VeltaVia.uo_DataFilter
    Private WithEvents btnApp As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnExpand As System.Windows.Forms.Button
    Private WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Private WithEvents rdoRelaOr As System.Windows.Forms.RadioButton
    Private WithEvents rdoRelaAnd As System.Windows.Forms.RadioButton
    Private WithEvents btnOk As System.Windows.Forms.Button
    Private WithEvents btnManage As System.Windows.Forms.Button
End Class
