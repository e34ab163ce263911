<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_View
#Region "代码段 - Windows 窗体设计器生成的代码 "
    
    Inherits BaseDialogForm
    
    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    
    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer
    Private WithEvents txtName As System.Windows.Forms.TextBox
    Private WithEvents cboDirectSql As Ocx11.MyCbo
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cmdOK As System.Windows.Forms.Button
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents cmdSelTable As System.Windows.Forms.Button
    Private WithEvents cmdFilter As System.Windows.Forms.Button
    Private WithEvents cmdFlds As System.Windows.Forms.Button
    Private WithEvents txtDesc As System.Windows.Forms.RichTextBox
    Private WithEvents chkUseIsNull As System.Windows.Forms.CheckBox
    Private WithEvents P0 As System.Windows.Forms.TabPage
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents txtSql As System.Windows.Forms.TextBox
    Private WithEvents P1 As System.Windows.Forms.TabPage
    Private WithEvents Label5 As System.Windows.Forms.Label
    Private WithEvents grdAcl As Ocx11.MyGrid
    Private WithEvents P2 As System.Windows.Forms.TabPage
    Private WithEvents Stab As System.Windows.Forms.TabControl
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents Label1 As System.Windows.Forms.Label
    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.txtName = New System.Windows.Forms.TextBox
        Me.cboDirectSql = New Ocx11.MyCbo
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.Stab = New System.Windows.Forms.TabControl
        Me.P0 = New System.Windows.Forms.TabPage
        Me.chkDistinct = New System.Windows.Forms.CheckBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.cmdSelTable = New System.Windows.Forms.Button
        Me.cmdFilter = New System.Windows.Forms.Button
        Me.cmdFlds = New System.Windows.Forms.Button
        Me.txtDesc = New System.Windows.Forms.RichTextBox
        Me.chkUseIsNull = New System.Windows.Forms.CheckBox
        Me.P1 = New System.Windows.Forms.TabPage
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtSql = New System.Windows.Forms.TextBox
        Me.P2 = New System.Windows.Forms.TabPage
        Me.Label5 = New System.Windows.Forms.Label
        Me.grdAcl = New Ocx11.MyGrid
        Me.P3 = New System.Windows.Forms.TabPage
        Me.txtRemark = New System.Windows.Forms.RichTextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmdSaveAs = New System.Windows.Forms.Button
        Me.lblClass = New System.Windows.Forms.Label
        Me.txtClass = New System.Windows.Forms.TextBox
        Me.btnSelectClass = New System.Windows.Forms.Button
        Me.Stab.SuspendLayout()
        Me.P0.SuspendLayout()
        Me.P1.SuspendLayout()
        Me.P2.SuspendLayout()
        CType(Me.grdAcl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.P3.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(100, 12)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(333, 21)
        Me.txtName.TabIndex = 0
        '
        'cboDirectSql
        '
        Me.cboDirectSql.DisplayMember = "Text"
        Me.cboDirectSql.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDirectSql.ItemData = Nothing
        Me.cboDirectSql.Location = New System.Drawing.Point(100, 74)
        Me.cboDirectSql.Name = "cboDirectSql"
        Me.cboDirectSql.Size = New System.Drawing.Size(333, 20)
        Me.cboDirectSql.TabIndex = 1
        Me.cboDirectSql.ValueMember = "Value"
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(474, 489)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(85, 25)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Tag = "1003"
        Me.cmdCancel.Text = "取消(&C)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(383, 489)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(85, 25)
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Tag = "1002"
        Me.cmdOK.Text = "确定(&O)"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'Stab
        '
        Me.Stab.Controls.Add(Me.P0)
        Me.Stab.Controls.Add(Me.P1)
        Me.Stab.Controls.Add(Me.P2)
        Me.Stab.Controls.Add(Me.P3)
        Me.Stab.ItemSize = New System.Drawing.Size(42, 18)
        Me.Stab.Location = New System.Drawing.Point(8, 109)
        Me.Stab.Name = "Stab"
        Me.Stab.SelectedIndex = 0
        Me.Stab.Size = New System.Drawing.Size(553, 374)
        Me.Stab.TabIndex = 2
        '
        'P0
        '
        Me.P0.BackColor = System.Drawing.Color.Transparent
        Me.P0.Controls.Add(Me.chkDistinct)
        Me.P0.Controls.Add(Me.Label3)
        Me.P0.Controls.Add(Me.cmdSelTable)
        Me.P0.Controls.Add(Me.cmdFilter)
        Me.P0.Controls.Add(Me.cmdFlds)
        Me.P0.Controls.Add(Me.txtDesc)
        Me.P0.Controls.Add(Me.chkUseIsNull)
        Me.P0.Location = New System.Drawing.Point(4, 22)
        Me.P0.Name = "P0"
        Me.P0.Size = New System.Drawing.Size(545, 348)
        Me.P0.TabIndex = 0
        Me.P0.Tag = "1009"
        Me.P0.Text = "表来自于"
        Me.P0.UseVisualStyleBackColor = True
        '
        'chkDistinct
        '
        Me.chkDistinct.AutoSize = True
        Me.chkDistinct.Location = New System.Drawing.Point(7, 323)
        Me.chkDistinct.Name = "chkDistinct"
        Me.chkDistinct.Size = New System.Drawing.Size(84, 16)
        Me.chkDistinct.TabIndex = 18
        Me.chkDistinct.Tag = "1040"
        Me.chkDistinct.Text = "消除重复"
        Me.chkDistinct.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(5, 14)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(257, 19)
        Me.Label3.TabIndex = 14
        Me.Label3.Tag = "1010"
        Me.Label3.Text = "来自于"
        '
        'cmdSelTable
        '
        Me.cmdSelTable.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelTable.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelTable.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelTable.Location = New System.Drawing.Point(440, 36)
        Me.cmdSelTable.Name = "cmdSelTable"
        Me.cmdSelTable.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelTable.Size = New System.Drawing.Size(97, 25)
        Me.cmdSelTable.TabIndex = 7
        Me.cmdSelTable.Tag = "1011"
        Me.cmdSelTable.Text = "设计(&S)"
        Me.cmdSelTable.UseVisualStyleBackColor = True
        '
        'cmdFilter
        '
        Me.cmdFilter.BackColor = System.Drawing.SystemColors.Control
        Me.cmdFilter.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdFilter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdFilter.Location = New System.Drawing.Point(440, 67)
        Me.cmdFilter.Name = "cmdFilter"
        Me.cmdFilter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdFilter.Size = New System.Drawing.Size(97, 25)
        Me.cmdFilter.TabIndex = 8
        Me.cmdFilter.Tag = "1012"
        Me.cmdFilter.Text = "条件(&F)"
        Me.cmdFilter.UseVisualStyleBackColor = True
        '
        'cmdFlds
        '
        Me.cmdFlds.BackColor = System.Drawing.SystemColors.Control
        Me.cmdFlds.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdFlds.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdFlds.Location = New System.Drawing.Point(440, 98)
        Me.cmdFlds.Name = "cmdFlds"
        Me.cmdFlds.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdFlds.Size = New System.Drawing.Size(97, 25)
        Me.cmdFlds.TabIndex = 9
        Me.cmdFlds.Tag = "1013"
        Me.cmdFlds.Text = "筛选字段(&P)"
        Me.cmdFlds.UseVisualStyleBackColor = True
        '
        'txtDesc
        '
        Me.txtDesc.BackColor = System.Drawing.SystemColors.Window
        Me.txtDesc.Location = New System.Drawing.Point(8, 36)
        Me.txtDesc.Name = "txtDesc"
        Me.txtDesc.ReadOnly = True
        Me.txtDesc.Size = New System.Drawing.Size(426, 254)
        Me.txtDesc.TabIndex = 6
        Me.txtDesc.Text = ""
        '
        'chkUseIsNull
        '
        Me.chkUseIsNull.BackColor = System.Drawing.Color.Transparent
        Me.chkUseIsNull.Checked = True
        Me.chkUseIsNull.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseIsNull.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUseIsNull.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUseIsNull.Location = New System.Drawing.Point(8, 296)
        Me.chkUseIsNull.Name = "chkUseIsNull"
        Me.chkUseIsNull.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUseIsNull.Size = New System.Drawing.Size(314, 21)
        Me.chkUseIsNull.TabIndex = 17
        Me.chkUseIsNull.Tag = "1014"
        Me.chkUseIsNull.Text = "将Null值看做是参与计算的最小值"
        Me.chkUseIsNull.UseVisualStyleBackColor = False
        '
        'P1
        '
        Me.P1.BackColor = System.Drawing.Color.Transparent
        Me.P1.Controls.Add(Me.Label4)
        Me.P1.Controls.Add(Me.txtSql)
        Me.P1.Location = New System.Drawing.Point(4, 22)
        Me.P1.Name = "P1"
        Me.P1.Size = New System.Drawing.Size(545, 348)
        Me.P1.TabIndex = 1
        Me.P1.Tag = "1008"
        Me.P1.Text = "Select语句"
        Me.P1.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(5, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(257, 13)
        Me.Label4.TabIndex = 15
        Me.Label4.Tag = "1009"
        Me.Label4.Text = "Select语句"
        '
        'txtSql
        '
        Me.txtSql.Location = New System.Drawing.Point(8, 36)
        Me.txtSql.Multiline = True
        Me.txtSql.Name = "txtSql"
        Me.txtSql.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtSql.Size = New System.Drawing.Size(529, 280)
        Me.txtSql.TabIndex = 10
        '
        'P2
        '
        Me.P2.BackColor = System.Drawing.Color.Transparent
        Me.P2.Controls.Add(Me.Label5)
        Me.P2.Controls.Add(Me.grdAcl)
        Me.P2.Location = New System.Drawing.Point(4, 22)
        Me.P2.Name = "P2"
        Me.P2.Size = New System.Drawing.Size(545, 348)
        Me.P2.TabIndex = 2
        Me.P2.Tag = "1055"
        Me.P2.Text = "授权"
        Me.P2.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(5, 16)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(425, 17)
        Me.Label5.TabIndex = 16
        Me.Label5.Tag = "1043"
        Me.Label5.Text = "选中者能够使用和编辑此对象："
        '
        'grdAcl
        '
        Me.grdAcl.AllowUserToAddRows = False
        Me.grdAcl.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdAcl.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grdAcl.AutoSort = False
        Me.grdAcl.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdAcl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdAcl.ChkMultiSelect = True
        Me.grdAcl.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdAcl.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grdAcl.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdAcl.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdAcl.ImageValue = Nothing
        Me.grdAcl.Location = New System.Drawing.Point(8, 36)
        Me.grdAcl.MultiSelectChecked = False
        Me.grdAcl.Name = "grdAcl"
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdAcl.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grdAcl.RowHeadersWidth = 30
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        Me.grdAcl.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grdAcl.RowTemplate.Height = 23
        Me.grdAcl.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdAcl.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdAcl.Size = New System.Drawing.Size(529, 280)
        Me.grdAcl.TabIndex = 11
        Me.grdAcl.Value = Nothing
        Me.grdAcl.ValueIsIcon = False
        '
        'P3
        '
        Me.P3.Controls.Add(Me.txtRemark)
        Me.P3.Location = New System.Drawing.Point(4, 22)
        Me.P3.Name = "P3"
        Me.P3.Size = New System.Drawing.Size(545, 348)
        Me.P3.TabIndex = 3
        Me.P3.Tag = "1069"
        Me.P3.Text = "说明"
        Me.P3.UseVisualStyleBackColor = True
        '
        'txtRemark
        '
        Me.txtRemark.Location = New System.Drawing.Point(3, 3)
        Me.txtRemark.Name = "txtRemark"
        Me.txtRemark.Size = New System.Drawing.Size(539, 318)
        Me.txtRemark.TabIndex = 0
        Me.txtRemark.Text = ""
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(12, 78)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(89, 17)
        Me.Label2.TabIndex = 13
        Me.Label2.Tag = "1054"
        Me.Label2.Text = "查询类型："
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(12, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(89, 19)
        Me.Label1.TabIndex = 12
        Me.Label1.Tag = "1053"
        Me.Label1.Text = "查询名称："
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.Location = New System.Drawing.Point(6, 489)
        Me.cmdSaveAs.Name = "cmdSaveAs"
        Me.cmdSaveAs.Size = New System.Drawing.Size(93, 25)
        Me.cmdSaveAs.TabIndex = 14
        Me.cmdSaveAs.Tag = "1070"
        Me.cmdSaveAs.Text = "另存为(&A)"
        Me.cmdSaveAs.UseVisualStyleBackColor = True
        '
        'lblClass
        '
        Me.lblClass.AutoSize = True
        Me.lblClass.Location = New System.Drawing.Point(12, 49)
        Me.lblClass.Name = "lblClass"
        Me.lblClass.Size = New System.Drawing.Size(65, 12)
        Me.lblClass.TabIndex = 15
        Me.lblClass.Tag = "1075"
        Me.lblClass.Text = "视图分类："
        '
        'txtClass
        '
        Me.txtClass.Location = New System.Drawing.Point(100, 40)
        Me.txtClass.Name = "txtClass"
        Me.txtClass.ReadOnly = True
        Me.txtClass.Size = New System.Drawing.Size(333, 21)
        Me.txtClass.TabIndex = 16
        '
        'btnSelectClass
        '
        Me.btnSelectClass.Location = New System.Drawing.Point(452, 40)
        Me.btnSelectClass.Name = "btnSelectClass"
        Me.btnSelectClass.Size = New System.Drawing.Size(33, 23)
        Me.btnSelectClass.TabIndex = 17
        Me.btnSelectClass.Text = "..."
        Me.btnSelectClass.UseVisualStyleBackColor = True
        '
        'frmDgn_View
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(569, 521)
        Me.Controls.Add(Me.btnSelectClass)
        Me.Controls.Add(Me.txtClass)
        Me.Controls.Add(Me.lblClass)
        Me.Controls.Add(Me.cmdSaveAs)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.cboDirectSql)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.Stab)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_View"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "1015"
        Me.Text = "视图"
        Me.Stab.ResumeLayout(False)
        Me.P0.ResumeLayout(False)
        Me.P0.PerformLayout()
        Me.P1.ResumeLayout(False)
        Me.P1.PerformLayout()
        Me.P2.ResumeLayout(False)
        CType(Me.grdAcl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.P3.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdSaveAs As System.Windows.Forms.Button
    Friend WithEvents lblClass As System.Windows.Forms.Label
    Friend WithEvents txtClass As System.Windows.Forms.TextBox
    Friend WithEvents btnSelectClass As System.Windows.Forms.Button
    Friend WithEvents P3 As System.Windows.Forms.TabPage
    Friend WithEvents txtRemark As System.Windows.Forms.RichTextBox
    Friend WithEvents chkDistinct As System.Windows.Forms.CheckBox
#End Region
End Class
