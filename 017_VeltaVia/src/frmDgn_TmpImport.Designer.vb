<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmDgn_TmpImport
    Inherits BaseDialogForm

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents Label8 As System.Windows.Forms.Label
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents Frame5 As System.Windows.Forms.GroupBox
    Private WithEvents chkDelTab As System.Windows.Forms.CheckBox
    Private WithEvents chkDelRule As System.Windows.Forms.CheckBox
    Private WithEvents chkImportData As System.Windows.Forms.CheckBox
    Private WithEvents txtRepName As System.Windows.Forms.TextBox
    Private WithEvents txtRepNo As System.Windows.Forms.TextBox
    Private WithEvents _SSTab1_TabPage0 As System.Windows.Forms.TabPage
    Private WithEvents grdResult As Ocx11.MyGrid
    Private WithEvents _SSTab1_TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents txtErr As System.Windows.Forms.RichTextBox
    Private WithEvents _SSTab1_TabPage2 As System.Windows.Forms.TabPage
    Private WithEvents SSTab1 As System.Windows.Forms.TabControl
    Private WithEvents cmdBrowse As System.Windows.Forms.Button
    Private WithEvents Label1 As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.txtSpec = New System.Windows.Forms.TextBox
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.SSTab1 = New System.Windows.Forms.TabControl
        Me._SSTab1_TabPage0 = New System.Windows.Forms.TabPage
        Me.Frame5 = New System.Windows.Forms.GroupBox
        Me.chkDelTab = New System.Windows.Forms.CheckBox
        Me.chkDelRule = New System.Windows.Forms.CheckBox
        Me.chkImportData = New System.Windows.Forms.CheckBox
        Me.txtRepName = New System.Windows.Forms.TextBox
        Me.txtRepNo = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me._SSTab1_TabPage1 = New System.Windows.Forms.TabPage
        Me.grdResult = New Ocx11.MyGrid
        Me._SSTab1_TabPage2 = New System.Windows.Forms.TabPage
        Me.txtErr = New System.Windows.Forms.RichTextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.cmdBrowse = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.grdDepend = New Ocx11.MyGrid
        Me.SSTab1.SuspendLayout()
        Me._SSTab1_TabPage0.SuspendLayout()
        Me.Frame5.SuspendLayout()
        Me._SSTab1_TabPage1.SuspendLayout()
        CType(Me.grdResult, System.ComponentModel.ISupportInitialize).BeginInit()
        Me._SSTab1_TabPage2.SuspendLayout()
        CType(Me.grdDepend, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtSpec
        '
        Me.txtSpec.Location = New System.Drawing.Point(8, 24)
        Me.txtSpec.Name = "txtSpec"
        Me.txtSpec.Size = New System.Drawing.Size(405, 21)
        Me.txtSpec.TabIndex = 1
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.Enabled = False
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(332, 408)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(81, 23)
        Me.cmdOk.TabIndex = 9
        Me.cmdOk.Tag = "10571"
        Me.cmdOk.Text = "确定"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(419, 408)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(81, 23)
        Me.cmdCancel.TabIndex = 8
        Me.cmdCancel.Tag = "10000"
        Me.cmdCancel.Text = "取消"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'SSTab1
        '
        Me.SSTab1.Controls.Add(Me._SSTab1_TabPage0)
        Me.SSTab1.Controls.Add(Me._SSTab1_TabPage1)
        Me.SSTab1.Controls.Add(Me._SSTab1_TabPage2)
        Me.SSTab1.Enabled = False
        Me.SSTab1.ItemSize = New System.Drawing.Size(42, 18)
        Me.SSTab1.Location = New System.Drawing.Point(7, 52)
        Me.SSTab1.Name = "SSTab1"
        Me.SSTab1.SelectedIndex = 0
        Me.SSTab1.Size = New System.Drawing.Size(493, 350)
        Me.SSTab1.TabIndex = 3
        '
        '_SSTab1_TabPage0
        '
        Me._SSTab1_TabPage0.BackColor = System.Drawing.Color.Transparent
        Me._SSTab1_TabPage0.Controls.Add(Me.Frame5)
        Me._SSTab1_TabPage0.Controls.Add(Me.chkDelTab)
        Me._SSTab1_TabPage0.Controls.Add(Me.chkDelRule)
        Me._SSTab1_TabPage0.Controls.Add(Me.chkImportData)
        Me._SSTab1_TabPage0.Controls.Add(Me.txtRepName)
        Me._SSTab1_TabPage0.Controls.Add(Me.txtRepNo)
        Me._SSTab1_TabPage0.Controls.Add(Me.Label2)
        Me._SSTab1_TabPage0.Controls.Add(Me.Label4)
        Me._SSTab1_TabPage0.Location = New System.Drawing.Point(4, 22)
        Me._SSTab1_TabPage0.Name = "_SSTab1_TabPage0"
        Me._SSTab1_TabPage0.Size = New System.Drawing.Size(485, 324)
        Me._SSTab1_TabPage0.TabIndex = 0
        Me._SSTab1_TabPage0.Tag = "0"
        Me._SSTab1_TabPage0.Text = "导入设置"
        Me._SSTab1_TabPage0.UseVisualStyleBackColor = True
        '
        'Frame5
        '
        Me.Frame5.BackColor = System.Drawing.Color.Transparent
        Me.Frame5.Controls.Add(Me.grdDepend)
        Me.Frame5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame5.Location = New System.Drawing.Point(14, 145)
        Me.Frame5.Name = "Frame5"
        Me.Frame5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame5.Size = New System.Drawing.Size(455, 165)
        Me.Frame5.TabIndex = 6
        Me.Frame5.TabStop = False
        Me.Frame5.Tag = "20082"
        Me.Frame5.Text = "所含相关图档:"
        '
        'chkDelTab
        '
        Me.chkDelTab.BackColor = System.Drawing.Color.Transparent
        Me.chkDelTab.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkDelTab.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkDelTab.Location = New System.Drawing.Point(116, 69)
        Me.chkDelTab.Name = "chkDelTab"
        Me.chkDelTab.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDelTab.Size = New System.Drawing.Size(345, 23)
        Me.chkDelTab.TabIndex = 10
        Me.chkDelTab.Tag = "20085"
        Me.chkDelTab.Text = "删除未定义的表"
        Me.chkDelTab.UseVisualStyleBackColor = False
        '
        'chkDelRule
        '
        Me.chkDelRule.BackColor = System.Drawing.Color.Transparent
        Me.chkDelRule.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkDelRule.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkDelRule.Location = New System.Drawing.Point(116, 92)
        Me.chkDelRule.Name = "chkDelRule"
        Me.chkDelRule.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDelRule.Size = New System.Drawing.Size(345, 23)
        Me.chkDelRule.TabIndex = 11
        Me.chkDelRule.Tag = "20086"
        Me.chkDelRule.Text = "清除关联表达式"
        Me.chkDelRule.UseVisualStyleBackColor = False
        '
        'chkImportData
        '
        Me.chkImportData.BackColor = System.Drawing.Color.Transparent
        Me.chkImportData.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkImportData.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkImportData.Location = New System.Drawing.Point(116, 116)
        Me.chkImportData.Name = "chkImportData"
        Me.chkImportData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkImportData.Size = New System.Drawing.Size(345, 23)
        Me.chkImportData.TabIndex = 14
        Me.chkImportData.Tag = "20087"
        Me.chkImportData.Text = "导入所含相关图档数据"
        Me.chkImportData.UseVisualStyleBackColor = False
        '
        'txtRepName
        '
        Me.txtRepName.Enabled = False
        Me.txtRepName.Location = New System.Drawing.Point(116, 15)
        Me.txtRepName.Name = "txtRepName"
        Me.txtRepName.Size = New System.Drawing.Size(345, 21)
        Me.txtRepName.TabIndex = 5
        '
        'txtRepNo
        '
        Me.txtRepNo.Location = New System.Drawing.Point(116, 42)
        Me.txtRepNo.Name = "txtRepNo"
        Me.txtRepNo.Size = New System.Drawing.Size(345, 21)
        Me.txtRepNo.TabIndex = 12
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(12, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(113, 12)
        Me.Label2.TabIndex = 4
        Me.Label2.Tag = "10090"
        Me.Label2.Text = "编号、名称重复时:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(12, 43)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(101, 12)
        Me.Label4.TabIndex = 13
        Me.Label4.Tag = "10088"
        Me.Label4.Text = "编号重复时编号为:"
        '
        '_SSTab1_TabPage1
        '
        Me._SSTab1_TabPage1.BackColor = System.Drawing.Color.Transparent
        Me._SSTab1_TabPage1.Controls.Add(Me.grdResult)
        Me._SSTab1_TabPage1.Location = New System.Drawing.Point(4, 22)
        Me._SSTab1_TabPage1.Name = "_SSTab1_TabPage1"
        Me._SSTab1_TabPage1.Size = New System.Drawing.Size(485, 324)
        Me._SSTab1_TabPage1.TabIndex = 1
        Me._SSTab1_TabPage1.Tag = "0"
        Me._SSTab1_TabPage1.Text = "导入结果"
        Me._SSTab1_TabPage1.UseVisualStyleBackColor = True
        '
        'grdResult
        '
        Me.grdResult.AllowUserToAddRows = False
        Me.grdResult.AllowUserToDeleteRows = False
        Me.grdResult.AutoSort = True
        Me.grdResult.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdResult.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdResult.ChkMultiSelect = False
        Me.grdResult.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdResult.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grdResult.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdResult.ImageValue = Nothing
        Me.grdResult.Location = New System.Drawing.Point(8, 10)
        Me.grdResult.MultiSelectChecked = False
        Me.grdResult.Name = "grdResult"
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdResult.RowHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grdResult.RowHeadersWidth = 30
        Me.grdResult.RowTemplate.Height = 23
        Me.grdResult.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdResult.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdResult.Size = New System.Drawing.Size(468, 304)
        Me.grdResult.TabIndex = 18
        Me.grdResult.ValueIsIcon = False
        '
        '_SSTab1_TabPage2
        '
        Me._SSTab1_TabPage2.BackColor = System.Drawing.Color.Transparent
        Me._SSTab1_TabPage2.Controls.Add(Me.txtErr)
        Me._SSTab1_TabPage2.Location = New System.Drawing.Point(4, 22)
        Me._SSTab1_TabPage2.Name = "_SSTab1_TabPage2"
        Me._SSTab1_TabPage2.Size = New System.Drawing.Size(485, 324)
        Me._SSTab1_TabPage2.TabIndex = 2
        Me._SSTab1_TabPage2.Tag = "0"
        Me._SSTab1_TabPage2.Text = "错误提示"
        Me._SSTab1_TabPage2.UseVisualStyleBackColor = True
        '
        'txtErr
        '
        Me.txtErr.BackColor = System.Drawing.SystemColors.Window
        Me.txtErr.Location = New System.Drawing.Point(8, 10)
        Me.txtErr.Name = "txtErr"
        Me.txtErr.ReadOnly = True
        Me.txtErr.Size = New System.Drawing.Size(468, 304)
        Me.txtErr.TabIndex = 17
        Me.txtErr.Text = ""
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.SystemColors.Control
        Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(5, 446)
        Me.Label8.Name = "Label8"
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.Size = New System.Drawing.Size(89, 19)
        Me.Label8.TabIndex = 7
        Me.Label8.Text = "保存类型：PDF"
        Me.Label8.Visible = False
        '
        'cmdBrowse
        '
        Me.cmdBrowse.BackColor = System.Drawing.SystemColors.Control
        Me.cmdBrowse.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdBrowse.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdBrowse.Location = New System.Drawing.Point(419, 23)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdBrowse.Size = New System.Drawing.Size(81, 23)
        Me.cmdBrowse.TabIndex = 2
        Me.cmdBrowse.Tag = "10096"
        Me.cmdBrowse.Text = "浏览..."
        Me.cmdBrowse.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(179, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = "10095"
        Me.Label1.Text = "请选择需导入的图档配置文件："
        '
        'grdDepend
        '
        Me.grdDepend.AllowUserToAddRows = False
        Me.grdDepend.AllowUserToDeleteRows = False
        Me.grdDepend.AutoSort = True
        Me.grdDepend.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdDepend.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdDepend.ChkMultiSelect = True
        Me.grdDepend.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdDepend.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grdDepend.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdDepend.ImageValue = Nothing
        Me.grdDepend.Location = New System.Drawing.Point(8, 20)
        Me.grdDepend.MultiSelectChecked = False
        Me.grdDepend.Name = "grdDepend"
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdDepend.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.grdDepend.RowHeadersWidth = 30
        Me.grdDepend.RowTemplate.Height = 23
        Me.grdDepend.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdDepend.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdDepend.Size = New System.Drawing.Size(438, 136)
        Me.grdDepend.TabIndex = 16
        Me.grdDepend.ValueIsIcon = False
        '
        'frmDgn_TmpImport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(508, 440)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.txtSpec)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.SSTab1)
        Me.Controls.Add(Me.cmdBrowse)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_TmpImport"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "10563"
        Me.Text = "导入图档"
        Me.SSTab1.ResumeLayout(False)
        Me._SSTab1_TabPage0.ResumeLayout(False)
        Me._SSTab1_TabPage0.PerformLayout()
        Me.Frame5.ResumeLayout(False)
        Me._SSTab1_TabPage1.ResumeLayout(False)
        CType(Me.grdResult, System.ComponentModel.ISupportInitialize).EndInit()
        Me._SSTab1_TabPage2.ResumeLayout(False)
        CType(Me.grdDepend, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents txtSpec As System.Windows.Forms.TextBox
    Private WithEvents grdDepend As Ocx11.MyGrid
End Class
