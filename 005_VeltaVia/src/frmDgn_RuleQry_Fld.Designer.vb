Option Compare Text

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmDgn_RuleQry_Fld
#Region "Windows 窗体设计器生成的代码 "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
    End Sub
    'Windows 窗体重写 dispose 以清理组件列表。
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
	Private WithEvents cmdUp As System.Windows.Forms.Button
	Private WithEvents cmdDown As System.Windows.Forms.Button
	Private WithEvents cmdExp As System.Windows.Forms.Button
	Private WithEvents cmdCancel As System.Windows.Forms.Button
	Private WithEvents cmdOk As System.Windows.Forms.Button
	Private WithEvents cboTab As Ocx11.MyCbo
	Private WithEvents tabs As System.Windows.Forms.TabControl
	Private WithEvents grd As Ocx11.MyGrid
	Private WithEvents Label2 As System.Windows.Forms.Label
	Private WithEvents Label1 As System.Windows.Forms.Label
	Private WithEvents fra_tab As System.Windows.Forms.GroupBox
	'注意: 以下过程是 Windows 窗体设计器所必需的
	'可以使用 Windows 窗体设计器修改它。
	'不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim CellStyle As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim CellStyle_3d As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim CellStyle_4d As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim CellStyle_5d As DataGridViewCellStyle = New DataGridViewCellStyle()
        Me.cmdUp = New System.Windows.Forms.Button()
        Me.cmdDown = New System.Windows.Forms.Button()
        Me.cmdExp = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.tabs = New System.Windows.Forms.TabControl()
        Me.T0 = New System.Windows.Forms.TabPage()
        Me.chkReOrder = New System.Windows.Forms.CheckBox()
        Me.chkDelRow = New System.Windows.Forms.CheckBox()
        Me.T1 = New System.Windows.Forms.TabPage()
        Me.chkFillAtTop = New System.Windows.Forms.CheckBox()
        Me.chkClearDataFld = New System.Windows.Forms.CheckBox()
        Me.chkFillIfNotMatch = New System.Windows.Forms.CheckBox()
        Me.T2 = New System.Windows.Forms.TabPage()
        Me.btnSpec = New System.Windows.Forms.Button()
        Me.txtSpec = New System.Windows.Forms.TextBox()
        Me.chkSort = New System.Windows.Forms.CheckBox()
        Me.cboOrdBy = New Ocx11.MyCbo()
        Me.T3 = New System.Windows.Forms.TabPage()
        Me.txtErr = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.fra_tab = New System.Windows.Forms.GroupBox()
        Me.btnBatchAdd = New System.Windows.Forms.Button()
        Me.cboTab = New Ocx11.MyCbo()
        Me.grd = New Ocx11.MyGrid()
        Me.uo_Search = New Ocx11.SearchBoxControl()
        Me.btnMatch = New System.Windows.Forms.Button()
        Me.tabs.SuspendLayout()
        Me.T0.SuspendLayout()
        Me.T1.SuspendLayout()
        Me.T2.SuspendLayout()
        Me.T3.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdUp
        '
        Me.cmdUp.BackColor = System.Drawing.SystemColors.Control
        Me.cmdUp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdUp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdUp.Location = New System.Drawing.Point(530, 61)
        Me.cmdUp.Name = "cmdUp"
        Me.cmdUp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdUp.Size = New System.Drawing.Size(81, 25)
        Me.cmdUp.TabIndex = 3
        Me.cmdUp.Tag = "高"
        Me.cmdUp.Text = "上移(&E)"
        Me.cmdUp.UseVisualStyleBackColor = True
        '
        'cmdDown
        '
        Me.cmdDown.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDown.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDown.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDown.Location = New System.Drawing.Point(530, 92)
        Me.cmdDown.Name = "cmdDown"
        Me.cmdDown.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDown.Size = New System.Drawing.Size(81, 25)
        Me.cmdDown.TabIndex = 4
        Me.cmdDown.Tag = "高"
        Me.cmdDown.Text = "下移(&C)"
        Me.cmdDown.UseVisualStyleBackColor = True
        '
        'cmdExp
        '
        Me.cmdExp.BackColor = System.Drawing.SystemColors.Control
        Me.cmdExp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdExp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdExp.Location = New System.Drawing.Point(530, 251)
        Me.cmdExp.Name = "cmdExp"
        Me.cmdExp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdExp.Size = New System.Drawing.Size(81, 25)
        Me.cmdExp.TabIndex = 5
        Me.cmdExp.Tag = "高"
        Me.cmdExp.Text = "表达式(&Q)"
        Me.cmdExp.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(534, 440)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(81, 25)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Tag = "高"
        Me.cmdCancel.Text = "取消"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(447, 440)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(81, 25)
        Me.cmdOk.TabIndex = 6
        Me.cmdOk.Tag = "高"
        Me.cmdOk.Text = "确认(&O)"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'tabs
        '
        Me.tabs.Controls.Add(Me.T0)
        Me.tabs.Controls.Add(Me.T1)
        Me.tabs.Controls.Add(Me.T2)
        Me.tabs.Controls.Add(Me.T3)
        Me.tabs.Location = New System.Drawing.Point(8, 291)
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        Me.tabs.Size = New System.Drawing.Size(607, 143)
        Me.tabs.TabIndex = 8
        '
        'T0
        '
        Me.T0.BackColor = System.Drawing.Color.Transparent
        Me.T0.Controls.Add(Me.chkReOrder)
        Me.T0.Controls.Add(Me.chkDelRow)
        Me.T0.Location = New System.Drawing.Point(4, 22)
        Me.T0.Name = "T0"
        Me.T0.Size = New System.Drawing.Size(599, 117)
        Me.T0.TabIndex = 0
        Me.T0.Tag = "高"
        Me.T0.Text = "写入方式"
        Me.T0.UseVisualStyleBackColor = True
        '
        'chkReOrder
        '
        Me.chkReOrder.BackColor = System.Drawing.Color.Transparent
        Me.chkReOrder.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkReOrder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkReOrder.Location = New System.Drawing.Point(15, 45)
        Me.chkReOrder.Name = "chkReOrder"
        Me.chkReOrder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkReOrder.Size = New System.Drawing.Size(521, 18)
        Me.chkReOrder.TabIndex = 10
        Me.chkReOrder.Tag = "高"
        Me.chkReOrder.Text = "写入后自动对表排序(&R)"
        Me.chkReOrder.UseVisualStyleBackColor = False
        '
        'chkDelRow
        '
        Me.chkDelRow.BackColor = System.Drawing.Color.Transparent
        Me.chkDelRow.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkDelRow.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkDelRow.Location = New System.Drawing.Point(15, 13)
        Me.chkDelRow.Name = "chkDelRow"
        Me.chkDelRow.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDelRow.Size = New System.Drawing.Size(269, 18)
        Me.chkDelRow.TabIndex = 9
        Me.chkDelRow.Tag = "高"
        Me.chkDelRow.Text = "不匹配之前的内容时删除数据行(&D)"
        Me.chkDelRow.UseVisualStyleBackColor = False
        '
        'T1
        '
        Me.T1.BackColor = System.Drawing.Color.Transparent
        Me.T1.Controls.Add(Me.chkFillAtTop)
        Me.T1.Controls.Add(Me.chkClearDataFld)
        Me.T1.Controls.Add(Me.chkFillIfNotMatch)
        Me.T1.Location = New System.Drawing.Point(4, 22)
        Me.T1.Name = "T1"
        Me.T1.Size = New System.Drawing.Size(599, 117)
        Me.T1.TabIndex = 1
        Me.T1.Tag = "高"
        Me.T1.Text = "对空附加"
        Me.T1.UseVisualStyleBackColor = True
        '
        'chkFillAtTop
        '
        Me.chkFillAtTop.BackColor = System.Drawing.Color.Transparent
        Me.chkFillAtTop.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkFillAtTop.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkFillAtTop.Location = New System.Drawing.Point(15, 78)
        Me.chkFillAtTop.Name = "chkFillAtTop"
        Me.chkFillAtTop.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkFillAtTop.Size = New System.Drawing.Size(569, 18)
        Me.chkFillAtTop.TabIndex = 13
        Me.chkFillAtTop.Tag = "高"
        Me.chkFillAtTop.Text = "对空附加行时，插入到第一行（取消时，插入到最后一行）(&A)"
        Me.chkFillAtTop.UseVisualStyleBackColor = False
        '
        'chkClearDataFld
        '
        Me.chkClearDataFld.BackColor = System.Drawing.Color.Transparent
        Me.chkClearDataFld.Checked = True
        Me.chkClearDataFld.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkClearDataFld.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkClearDataFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkClearDataFld.Location = New System.Drawing.Point(15, 45)
        Me.chkClearDataFld.Name = "chkClearDataFld"
        Me.chkClearDataFld.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkClearDataFld.Size = New System.Drawing.Size(569, 18)
        Me.chkClearDataFld.TabIndex = 12
        Me.chkClearDataFld.Tag = "高"
        Me.chkClearDataFld.Text = "不写入时，清空无操作符字段的内容(&C)"
        Me.chkClearDataFld.UseVisualStyleBackColor = False
        '
        'chkFillIfNotMatch
        '
        Me.chkFillIfNotMatch.BackColor = System.Drawing.Color.Transparent
        Me.chkFillIfNotMatch.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkFillIfNotMatch.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkFillIfNotMatch.Location = New System.Drawing.Point(15, 13)
        Me.chkFillIfNotMatch.Name = "chkFillIfNotMatch"
        Me.chkFillIfNotMatch.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkFillIfNotMatch.Size = New System.Drawing.Size(569, 18)
        Me.chkFillIfNotMatch.TabIndex = 11
        Me.chkFillIfNotMatch.Tag = "高"
        Me.chkFillIfNotMatch.Text = "不匹配时，对目标表写入(&F)"
        Me.chkFillIfNotMatch.UseVisualStyleBackColor = False
        '
        'T2
        '
        Me.T2.Controls.Add(Me.btnSpec)
        Me.T2.Controls.Add(Me.txtSpec)
        Me.T2.Controls.Add(Me.chkSort)
        Me.T2.Controls.Add(Me.cboOrdBy)
        Me.T2.Location = New System.Drawing.Point(4, 22)
        Me.T2.Name = "T2"
        Me.T2.Size = New System.Drawing.Size(599, 117)
        Me.T2.TabIndex = 3
        Me.T2.Tag = "高"
        Me.T2.Text = "排序参照"
        Me.T2.UseVisualStyleBackColor = True
        '
        'btnSpec
        '
        Me.btnSpec.Enabled = False
        Me.btnSpec.Location = New System.Drawing.Point(563, 53)
        Me.btnSpec.Name = "btnSpec"
        Me.btnSpec.Size = New System.Drawing.Size(33, 25)
        Me.btnSpec.TabIndex = 16
        Me.btnSpec.Text = "..."
        Me.btnSpec.UseVisualStyleBackColor = True
        '
        'txtSpec
        '
        Me.txtSpec.Enabled = False
        Me.txtSpec.Location = New System.Drawing.Point(105, 13)
        Me.txtSpec.Multiline = True
        Me.txtSpec.Name = "txtSpec"
        Me.txtSpec.ReadOnly = True
        Me.txtSpec.Size = New System.Drawing.Size(452, 64)
        Me.txtSpec.TabIndex = 15
        '
        'chkSort
        '
        Me.chkSort.AutoSize = True
        Me.chkSort.Location = New System.Drawing.Point(15, 13)
        Me.chkSort.Name = "chkSort"
        Me.chkSort.Size = New System.Drawing.Size(84, 16)
        Me.chkSort.TabIndex = 14
        Me.chkSort.Tag = "高"
        Me.chkSort.Text = "自定义排序"
        Me.chkSort.UseVisualStyleBackColor = True
        '
        'cboOrdBy
        '
        Me.cboOrdBy.DisplayMember = "text"
        Me.cboOrdBy.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOrdBy.Enabled = False
        Me.cboOrdBy.ItemData = Nothing
        Me.cboOrdBy.Location = New System.Drawing.Point(105, 83)
        Me.cboOrdBy.Name = "cboOrdBy"
        Me.cboOrdBy.Size = New System.Drawing.Size(132, 20)
        Me.cboOrdBy.TabIndex = 17
        Me.cboOrdBy.ValueMember = "item"
        '
        'T3
        '
        Me.T3.BackColor = System.Drawing.Color.Transparent
        Me.T3.Controls.Add(Me.txtErr)
        Me.T3.Location = New System.Drawing.Point(4, 22)
        Me.T3.Name = "T3"
        Me.T3.Size = New System.Drawing.Size(599, 117)
        Me.T3.TabIndex = 2
        Me.T3.Tag = "高"
        Me.T3.Text = "提示"
        Me.T3.UseVisualStyleBackColor = True
        '
        'txtErr
        '
        Me.txtErr.BackColor = System.Drawing.SystemColors.Window
        Me.txtErr.ForeColor = System.Drawing.Color.Red
        Me.txtErr.Location = New System.Drawing.Point(6, 8)
        Me.txtErr.Multiline = True
        Me.txtErr.Name = "txtErr"
        Me.txtErr.ReadOnly = True
        Me.txtErr.Size = New System.Drawing.Size(585, 100)
        Me.txtErr.TabIndex = 21
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(8, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(203, 12)
        Me.Label2.TabIndex = 14
        Me.Label2.Tag = "高"
        Me.Label2.Text = "数据填充区域(不包括字表)"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(8, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(107, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = "高"
        Me.Label1.Text = "目标手签表单表"
        '
        'fra_tab
        '
        Me.fra_tab.Location = New System.Drawing.Point(0, 0)
        Me.fra_tab.Name = "fra_tab"
        Me.fra_tab.Size = New System.Drawing.Size(200, 100)
        Me.fra_tab.TabIndex = 0
        Me.fra_tab.TabStop = False
        '
        'btnBatchAdd
        '
        Me.btnBatchAdd.Location = New System.Drawing.Point(530, 220)
        Me.btnBatchAdd.Name = "btnBatchAdd"
        Me.btnBatchAdd.Size = New System.Drawing.Size(81, 25)
        Me.btnBatchAdd.TabIndex = 15
        Me.btnBatchAdd.Tag = "高"
        Me.btnBatchAdd.Text = "批量增加..."
        Me.btnBatchAdd.UseVisualStyleBackColor = True
        '
        'cboTab
        '
        Me.cboTab.DisplayMember = "text"
        Me.cboTab.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTab.ItemData = Nothing
        Me.cboTab.Location = New System.Drawing.Point(100, 8)
        Me.cboTab.Name = "cboTab"
        Me.cboTab.Size = New System.Drawing.Size(369, 20)
        Me.cboTab.TabIndex = 1
        Me.cboTab.ValueMember = "item"
        '
        'grd
        '
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        CellStyle.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grd.AlternatingRowsDefaultCellStyle = CellStyle
        Me.grd.AutoSort = True
        Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd.ChkMultiSelect = False
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        CellStyle_3d.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        CellStyle_3d.BackColor = System.Drawing.SystemColors.Control
        CellStyle_3d.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        CellStyle_3d.ForeColor = System.Drawing.SystemColors.WindowText
        CellStyle_3d.SelectionBackColor = System.Drawing.SystemColors.Highlight
        CellStyle_3d.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = CellStyle_3d
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(8, 64)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = "grd"
        CellStyle_4d.BackColor = System.Drawing.SystemColors.Control
        CellStyle_4d.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        CellStyle_4d.ForeColor = System.Drawing.SystemColors.WindowText
        CellStyle_4d.SelectionBackColor = System.Drawing.SystemColors.Highlight
        CellStyle_4d.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.RowHeadersDefaultCellStyle = CellStyle_4d
        Me.grd.RowHeadersWidth = 30
        CellStyle_5d.BackColor = System.Drawing.SystemColors.Window
        Me.grd.RowsDefaultCellStyle = CellStyle_5d
        Me.grd.RowTemplate.Height = 23
        Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grd.Size = New System.Drawing.Size(517, 212)
        Me.grd.TabIndex = 2
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'uo_Search
        '
        Me.uo_Search.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.uo_Search.Grid = Nothing
        Me.uo_Search.Location = New System.Drawing.Point(218, 38)
        Me.uo_Search.Name = "uo_Search"
        Me.uo_Search.Size = New System.Drawing.Size(310, 22)
        Me.uo_Search.TabIndex = 16
        '
        'btnMatch
        '
        Me.btnMatch.Location = New System.Drawing.Point(531, 189)
        Me.btnMatch.Name = "btnMatch"
        Me.btnMatch.Size = New System.Drawing.Size(81, 25)
        Me.btnMatch.TabIndex = 17
        Me.btnMatch.Tag = "高"
        Me.btnMatch.Text = "自动匹配"
        Me.btnMatch.UseVisualStyleBackColor = True
        '
        'frmDgn_RuleQry_Fld
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(626, 472)
        Me.Controls.Add(Me.btnMatch)
        Me.Controls.Add(Me.uo_Search)
        Me.Controls.Add(Me.btnBatchAdd)
        Me.Controls.Add(Me.cmdUp)
        Me.Controls.Add(Me.cmdDown)
        Me.Controls.Add(Me.cmdExp)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cboTab)
        Me.Controls.Add(Me.tabs)
        Me.Controls.Add(Me.grd)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_RuleQry_Fld"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "高"
        Me.Text = "值域并配参照"
        Me.tabs.ResumeLayout(False)
        Me.T0.ResumeLayout(False)
        Me.T1.ResumeLayout(False)
        Me.T2.ResumeLayout(False)
        Me.T2.PerformLayout()
        Me.T3.ResumeLayout(False)
        Me.T3.PerformLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents T0 As System.Windows.Forms.TabPage
	Private WithEvents T1 As System.Windows.Forms.TabPage
	Private WithEvents T3 As System.Windows.Forms.TabPage
	Private WithEvents chkReOrder As System.Windows.Forms.CheckBox
	Private WithEvents chkDelRow As System.Windows.Forms.CheckBox
	Private WithEvents chkFillAtTop As System.Windows.Forms.CheckBox
	Private WithEvents chkClearDataFld As System.Windows.Forms.CheckBox
	Private WithEvents chkFillIfNotMatch As System.Windows.Forms.CheckBox
	Private WithEvents txtErr As System.Windows.Forms.TextBox
	Private WithEvents T2 As System.Windows.Forms.TabPage
	Private WithEvents txtSpec As System.Windows.Forms.TextBox
	Private WithEvents chkSort As System.Windows.Forms.CheckBox
	Private WithEvents cboOrdBy As Ocx11.MyCbo
	Private WithEvents btnSpec As System.Windows.Forms.Button
	Friend WithEvents btnBatchAdd As System.Windows.Forms.Button
	Friend WithEvents uo_Search As Ocx11.SearchBoxControl
	Friend WithEvents btnMatch As System.Windows.Forms.Button
#End Region
End Class
