Imports System.Windows.Forms
Imports Ocx11
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAdm_StdDropDown_SelTable
#Region "Windows 窗体设计器生成的代码 "
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'该调用是 Windows 窗体设计器所必需的。
		InitializeComponent()
	End Sub
	'窗体重写 Dispose，以清理组件列表。
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Windows 窗体设计器所必需
	Private components As System.ComponentModel.IContainer
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents cmdReadView As System.Windows.Forms.Button
    Private WithEvents cmdView As System.Windows.Forms.Button

#End Region
    Private WithEvents grdSelTable As MyGrid
    Private WithEvents tv As MyTree
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Private WithEvents imlTreeIcons As System.Windows.Forms.ImageList
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents Label1 As System.Windows.Forms.Label
    '''<summary> 
    ''' 设计器支持所需的方法 - 不要使用代码编辑器修改
    ''' 此方法的内容。
    '''</summary> 
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAdm_StdDropDown_SelTable))
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.cmdReadView = New System.Windows.Forms.Button()
        Me.cmdView = New System.Windows.Forms.Button()
        Me.grdSelTable = New Ocx11.MyGrid()
        Me.tv = New Ocx11.MyTree()
        Me.imlTreeIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.searchBoxSelTable = New Ocx11.SearchBoxControl()
        CType(Me.grdSelTable, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(549, 427)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(88, 25)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Tag = "关闭(&C)"
        Me.cmdCancel.Text = "关闭(&C)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(549, 396)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(88, 25)
        Me.cmdOk.TabIndex = 6
        Me.cmdOk.Tag = "确定(&O)"
        Me.cmdOk.Text = "确定(&O)"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdReadView
        '
        Me.cmdReadView.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdReadView.BackColor = System.Drawing.SystemColors.Control
        Me.cmdReadView.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdReadView.Font = New System.Drawing.Font("宋体", 9.0!)
        Me.cmdReadView.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdReadView.Location = New System.Drawing.Point(549, 92)
        Me.cmdReadView.Name = "cmdReadView"
        Me.cmdReadView.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdReadView.Size = New System.Drawing.Size(88, 25)
        Me.cmdReadView.TabIndex = 5
        Me.cmdReadView.Tag = "查看视图(&V)"
        Me.cmdReadView.Text = "查看视图(&V)"
        Me.cmdReadView.UseVisualStyleBackColor = True
        Me.cmdReadView.Visible = False
        '
        'cmdView
        '
        Me.cmdView.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdView.BackColor = System.Drawing.SystemColors.Control
        Me.cmdView.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdView.Font = New System.Drawing.Font("宋体", 9.0!)
        Me.cmdView.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdView.Location = New System.Drawing.Point(549, 61)
        Me.cmdView.Name = "cmdView"
        Me.cmdView.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdView.Size = New System.Drawing.Size(88, 25)
        Me.cmdView.TabIndex = 4
        Me.cmdView.Tag = "新视图(&V)"
        Me.cmdView.Text = "新视图(&V)"
        Me.cmdView.UseVisualStyleBackColor = True
        '
        'grdSelTable
        '
        Me.grdSelTable.AllowUserToAddRows = False
        Me.grdSelTable.AllowUserToDeleteRows = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdSelTable.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grdSelTable.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdSelTable.AutoSort = True
        Me.grdSelTable.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdSelTable.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdSelTable.ChkMultiSelect = False
        Me.grdSelTable.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdSelTable.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.grdSelTable.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdSelTable.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdSelTable.ImageValue = Nothing
        Me.grdSelTable.Location = New System.Drawing.Point(192, 58)
        Me.grdSelTable.MultiSelect = False
        Me.grdSelTable.MultiSelectChecked = False
        Me.grdSelTable.Name = "grdSelTable"
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdSelTable.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.grdSelTable.RowHeadersVisible = False
        Me.grdSelTable.RowHeadersWidth = 30
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Window
        Me.grdSelTable.RowsDefaultCellStyle = DataGridViewCellStyle7
        Me.grdSelTable.RowTemplate.Height = 23
        Me.grdSelTable.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdSelTable.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdSelTable.Size = New System.Drawing.Size(347, 394)
        Me.grdSelTable.TabIndex = 0
        Me.grdSelTable.Value = Nothing
        Me.grdSelTable.ValueIsIcon = False
        '
        'tv
        '
        Me.tv.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tv.HideSelection = False
        Me.tv.ImageIndex = 0
        Me.tv.ImageList = Me.imlTreeIcons
        Me.tv.ItemHeight = 16
        Me.tv.LeafOnly = False
        Me.tv.Location = New System.Drawing.Point(8, 32)
        Me.tv.MultiSelect = False
        Me.tv.Name = "tv"
        Me.tv.SelectedImageIndex = 0
        Me.tv.Size = New System.Drawing.Size(177, 420)
        Me.tv.TabIndex = 1
        '
        'imlTreeIcons
        '
        Me.imlTreeIcons.ImageStream = CType(resources.GetObject("imlTreeIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlTreeIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imlTreeIcons.Images.SetKeyName(0, "")
        Me.imlTreeIcons.Images.SetKeyName(1, "")
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(192, 12)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(65, 17)
        Me.Label2.TabIndex = 3
        Me.Label2.Tag = "查询结果"
        Me.Label2.Text = "查询结果"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(8, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(81, 17)
        Me.Label1.TabIndex = 2
        Me.Label1.Tag = "数据库表设计"
        Me.Label1.Text = "数据库表设计"
        '
        'searchBoxSelTable
        '
        Me.searchBoxSelTable.BackColor = System.Drawing.SystemColors.Control
        Me.searchBoxSelTable.Cursor = System.Windows.Forms.Cursors.Default
        Me.searchBoxSelTable.Grid = Nothing
        Me.searchBoxSelTable.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.searchBoxSelTable.Location = New System.Drawing.Point(193, 34)
        Me.searchBoxSelTable.Margin = New System.Windows.Forms.Padding(0)
        Me.searchBoxSelTable.Name = "searchBoxSelTable"
        Me.searchBoxSelTable.Size = New System.Drawing.Size(346, 21)
        Me.searchBoxSelTable.TabIndex = 8
        '
        'frmAdm_StdDropDown_SelTable
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(645, 464)
        Me.Controls.Add(Me.searchBoxSelTable)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdReadView)
        Me.Controls.Add(Me.cmdView)
        Me.Controls.Add(Me.grdSelTable)
        Me.Controls.Add(Me.tv)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.Location = New System.Drawing.Point(3, 29)
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.MinimumSize = New System.Drawing.Size(661, 502)
        Me.Name = "frmAdm_StdDropDown_SelTable"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Tag = "数据库表选择"
        Me.Text = "数据库表选择"
        CType(Me.grdSelTable, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents searchBoxSelTable As Ocx11.SearchBoxControl
End Class
