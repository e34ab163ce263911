<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_TmpSave
#Region "Windows 窗体设计器生成的代码 "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
        'This call is required by the Windows Form Designer.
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
    Private WithEvents txtName As System.Windows.Forms.TextBox
    Private WithEvents cmdClose As System.Windows.Forms.Button
    Private WithEvents txtFileName As System.Windows.Forms.TextBox
    Private WithEvents grdSheet As Ocx11.MyGrid
    Private WithEvents cmdFile As System.Windows.Forms.Button
    Private WithEvents chkSaveLocal As System.Windows.Forms.CheckBox
    Private WithEvents chkMakeWeb As System.Windows.Forms.CheckBox
    Private WithEvents lblMakeWeb As System.Windows.Forms.Label
    Private WithEvents Frame1 As System.Windows.Forms.GroupBox
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents Label1 As System.Windows.Forms.Label
    '注意: 以下过程是 Windows 窗体设计器所必需的
    '只能使用窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.cboXlFileFormat = New Ocx11.MyCbo()
        Me.lblXlFileFormat = New System.Windows.Forms.Label()
        Me._Line1_3 = New System.Windows.Forms.Label()
        Me.cboProtect = New Ocx11.MyCbo()
        Me.txtFileName = New System.Windows.Forms.TextBox()
        Me.grdSheet = New Ocx11.MyGrid()
        Me.cmdFile = New System.Windows.Forms.Button()
        Me.chkSaveLocal = New System.Windows.Forms.CheckBox()
        Me.chkMakeWeb = New System.Windows.Forms.CheckBox()
        Me.lblMakeWeb = New System.Windows.Forms.Label()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Frame1.SuspendLayout()
        CType(Me.grdSheet, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(106, 8)
        Me.txtName.Name = "txtName"
        Me.txtName.ReadOnly = True
        Me.txtName.Size = New System.Drawing.Size(239, 21)
        Me.txtName.TabIndex = 12
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClose.Location = New System.Drawing.Point(368, 76)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClose.Size = New System.Drawing.Size(81, 25)
        Me.cmdClose.TabIndex = 8
        Me.cmdClose.Tag = "601"
        Me.cmdClose.Text = "关闭(&C)"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.cboXlFileFormat)
        Me.Frame1.Controls.Add(Me.lblXlFileFormat)
        Me.Frame1.Controls.Add(Me._Line1_3)
        Me.Frame1.Controls.Add(Me.cboProtect)
        Me.Frame1.Controls.Add(Me.txtFileName)
        Me.Frame1.Controls.Add(Me.grdSheet)
        Me.Frame1.Controls.Add(Me.cmdFile)
        Me.Frame1.Controls.Add(Me.chkSaveLocal)
        Me.Frame1.Controls.Add(Me.chkMakeWeb)
        Me.Frame1.Controls.Add(Me.lblMakeWeb)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(8, 38)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(349, 368)
        Me.Frame1.TabIndex = 2
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = "406"
        Me.Frame1.Text = " 输入供散户查询的资料信息  "
        '
        'cboXlFileFormat
        '
        Me.cboXlFileFormat.DisplayMember = "Value"
        Me.cboXlFileFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboXlFileFormat.FormattingEnabled = True
        Me.cboXlFileFormat.ItemData = Nothing
        Me.cboXlFileFormat.Location = New System.Drawing.Point(97, 323)
        Me.cboXlFileFormat.Name = "cboXlFileFormat"
        Me.cboXlFileFormat.Size = New System.Drawing.Size(239, 20)
        Me.cboXlFileFormat.TabIndex = 19
        Me.cboXlFileFormat.ValueMember = "Key"
        '
        'lblXlFileFormat
        '
        Me.lblXlFileFormat.AutoSize = True
        Me.lblXlFileFormat.Location = New System.Drawing.Point(9, 326)
        Me.lblXlFileFormat.Name = "lblXlFileFormat"
        Me.lblXlFileFormat.Size = New System.Drawing.Size(59, 12)
        Me.lblXlFileFormat.TabIndex = 18
        Me.lblXlFileFormat.Tag = "5834"
        Me.lblXlFileFormat.Text = "文件版本"
        '
        '_Line1_3
        '
        Me._Line1_3.BackColor = System.Drawing.SystemColors.Window
        Me._Line1_3.Location = New System.Drawing.Point(12, 168)
        Me._Line1_3.Name = "_Line1_3"
        Me._Line1_3.Size = New System.Drawing.Size(324, 1)
        Me._Line1_3.TabIndex = 17
        '
        'cboProtect
        '
        Me.cboProtect.DisplayMember = "Value"
        Me.cboProtect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboProtect.ItemData = Nothing
        Me.cboProtect.Location = New System.Drawing.Point(12, 20)
        Me.cboProtect.Name = "cboProtect"
        Me.cboProtect.Size = New System.Drawing.Size(157, 20)
        Me.cboProtect.TabIndex = 15
        Me.cboProtect.ValueMember = "Key"
        '
        'txtFileName
        '
        Me.txtFileName.Enabled = False
        Me.txtFileName.Location = New System.Drawing.Point(32, 199)
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.Size = New System.Drawing.Size(305, 21)
        Me.txtFileName.TabIndex = 5
        '
        'grdSheet
        '
        Me.grdSheet.AllowUserToAddRows = False
        Me.grdSheet.AllowUserToDeleteRows = False
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdSheet.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle3
        Me.grdSheet.AutoSort = True
        Me.grdSheet.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdSheet.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdSheet.ChkMultiSelect = False
        Me.grdSheet.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdSheet.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.grdSheet.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdSheet.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdSheet.ImageValue = Nothing
        Me.grdSheet.Location = New System.Drawing.Point(12, 46)
        Me.grdSheet.MultiSelectChecked = False
        Me.grdSheet.Name = "grdSheet"
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdSheet.RowHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grdSheet.RowHeadersWidth = 30
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        Me.grdSheet.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.grdSheet.RowTemplate.Height = 23
        Me.grdSheet.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdSheet.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdSheet.Size = New System.Drawing.Size(325, 113)
        Me.grdSheet.TabIndex = 10
        Me.grdSheet.Value = Nothing
        Me.grdSheet.ValueIsIcon = False
        '
        'cmdFile
        '
        Me.cmdFile.BackColor = System.Drawing.SystemColors.Control
        Me.cmdFile.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdFile.Enabled = False
        Me.cmdFile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdFile.Location = New System.Drawing.Point(264, 223)
        Me.cmdFile.Name = "cmdFile"
        Me.cmdFile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdFile.Size = New System.Drawing.Size(73, 23)
        Me.cmdFile.TabIndex = 6
        Me.cmdFile.Tag = "5841"
        Me.cmdFile.Text = "浏览(&V)"
        Me.cmdFile.UseVisualStyleBackColor = True
        '
        'chkSaveLocal
        '
        Me.chkSaveLocal.BackColor = System.Drawing.Color.Transparent
        Me.chkSaveLocal.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkSaveLocal.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkSaveLocal.Location = New System.Drawing.Point(12, 176)
        Me.chkSaveLocal.Name = "chkSaveLocal"
        Me.chkSaveLocal.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkSaveLocal.Size = New System.Drawing.Size(293, 19)
        Me.chkSaveLocal.TabIndex = 4
        Me.chkSaveLocal.Tag = "5839"
        Me.chkSaveLocal.Text = "接收用户上传的文件是否保存到本地"
        Me.chkSaveLocal.UseVisualStyleBackColor = False
        '
        'chkMakeWeb
        '
        Me.chkMakeWeb.BackColor = System.Drawing.Color.Transparent
        Me.chkMakeWeb.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkMakeWeb.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkMakeWeb.Location = New System.Drawing.Point(11, 252)
        Me.chkMakeWeb.Name = "chkMakeWeb"
        Me.chkMakeWeb.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkMakeWeb.Size = New System.Drawing.Size(325, 19)
        Me.chkMakeWeb.TabIndex = 3
        Me.chkMakeWeb.Tag = "5837"
        Me.chkMakeWeb.Text = "生成 Excel 文件发布到对账站点"
        Me.chkMakeWeb.UseVisualStyleBackColor = False
        '
        'lblMakeWeb
        '
        Me.lblMakeWeb.BackColor = System.Drawing.Color.Transparent
        Me.lblMakeWeb.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMakeWeb.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMakeWeb.Location = New System.Drawing.Point(31, 272)
        Me.lblMakeWeb.Name = "lblMakeWeb"
        Me.lblMakeWeb.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMakeWeb.Size = New System.Drawing.Size(305, 32)
        Me.lblMakeWeb.TabIndex = 14
        Me.lblMakeWeb.Tag = "5838"
        Me.lblMakeWeb.Text = "*您可以生成EXCEL文件发布到您的股民对帐站点,供您的股民在线查询,股民可以享受7×24查询服务"
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(368, 108)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(81, 25)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Tag = "3"
        Me.cmdCancel.Text = "取消(&X)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdSave
        '
        Me.cmdSave.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSave.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSave.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSave.Location = New System.Drawing.Point(368, 44)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSave.Size = New System.Drawing.Size(81, 25)
        Me.cmdSave.TabIndex = 0
        Me.cmdSave.Tag = "1023"
        Me.cmdSave.Text = "保存(&S)"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(18, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(69, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Tag = "5835"
        Me.Label1.Text = "版式名称"
        '
        'frmDgn_TmpSave
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(460, 418)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(184, 250)
        Me.Name = "frmDgn_TmpSave"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Tag = "84"
        Me.Text = "版式保存"
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        CType(Me.grdSheet, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents cboProtect As Ocx11.MyCbo
    Private WithEvents cmdSave As System.Windows.Forms.Button
    Private WithEvents _Line1_3 As System.Windows.Forms.Label
    Friend WithEvents cboXlFileFormat As Ocx11.MyCbo
    Friend WithEvents lblXlFileFormat As System.Windows.Forms.Label
#End Region
End Class
