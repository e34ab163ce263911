<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_RuleUpd_Table
#Region "Windows Form Designer generated code "
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private WithEvents txtTb As System.Windows.Forms.TextBox
    Private WithEvents grdTb As Ocx11.MyGrid
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents Frame1 As System.Windows.Forms.GroupBox
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents tvTb As Ocx11.MyTree
    Private WithEvents imlTreeIcons As System.Windows.Forms.ImageList
    Private WithEvents Label1 As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim GridCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim GridCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim GridCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim GridCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDgn_RuleUpd_Table))
        Me.txtTb = New System.Windows.Forms.TextBox
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.grdTb = New Ocx11.MyGrid
        Me.tvTb = New Ocx11.MyTree
        Me.imlTreeIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.uo_Search = New Ocx11.SearchBoxControl
        Me.Frame1.SuspendLayout()
        CType(Me.grdTb, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtTb
        '
        Me.txtTb.BackColor = System.Drawing.SystemColors.Window
        Me.txtTb.Location = New System.Drawing.Point(96, 8)
        Me.txtTb.Name = "txtTb"
        Me.txtTb.ReadOnly = True
        Me.txtTb.Size = New System.Drawing.Size(288, 21)
        Me.txtTb.TabIndex = 6
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.uo_Search)
        Me.Frame1.Controls.Add(Me.grdTb)
        Me.Frame1.Controls.Add(Me.tvTb)
        Me.Frame1.Controls.Add(Me.Label3)
        Me.Frame1.Controls.Add(Me.Label2)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(7, 34)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(557, 357)
        Me.Frame1.TabIndex = 3
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = "1070"
        Me.Frame1.Text = "数据表"
        '
        'grdTb
        '
        Me.grdTb.AllowUserToAddRows = False
        Me.grdTb.AllowUserToDeleteRows = False
        GridCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdTb.AlternatingRowsDefaultCellStyle = GridCellStyle1
        Me.grdTb.AutoSort = True
        Me.grdTb.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdTb.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdTb.ChkMultiSelect = False
        Me.grdTb.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        GridCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        GridCellStyle2.BackColor = System.Drawing.SystemColors.Control
        GridCellStyle2.Font = New System.Drawing.Font("PMingLiU", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        GridCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        GridCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        GridCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdTb.ColumnHeadersDefaultCellStyle = GridCellStyle2
        Me.grdTb.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdTb.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdTb.ImageValue = Nothing
        Me.grdTb.Location = New System.Drawing.Point(280, 57)
        Me.grdTb.MultiSelect = False
        Me.grdTb.MultiSelectChecked = False
        Me.grdTb.Name = "grdTb"
        GridCellStyle3.BackColor = System.Drawing.SystemColors.Control
        GridCellStyle3.Font = New System.Drawing.Font("PMingLiU", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        GridCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        GridCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        GridCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdTb.RowHeadersDefaultCellStyle = GridCellStyle3
        Me.grdTb.RowHeadersWidth = 30
        GridCellStyle4.BackColor = System.Drawing.SystemColors.Window
        Me.grdTb.RowsDefaultCellStyle = GridCellStyle4
        Me.grdTb.RowTemplate.Height = 23
        Me.grdTb.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.False
        Me.grdTb.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdTb.Size = New System.Drawing.Size(265, 288)
        Me.grdTb.TabIndex = 8
        Me.grdTb.Value = Nothing
        Me.grdTb.ValueIsIcon = False
        '
        'tvTb
        '
        Me.tvTb.HideSelection = False
        Me.tvTb.ImageIndex = 0
        Me.tvTb.ImageList = Me.imlTreeIcons
        Me.tvTb.ItemHeight = 16
        Me.tvTb.LeafOnly = False
        Me.tvTb.Location = New System.Drawing.Point(8, 32)
        Me.tvTb.MultiSelect = False
        Me.tvTb.Name = "tvTb"
        Me.tvTb.SelectedImageIndex = 0
        Me.tvTb.Size = New System.Drawing.Size(265, 313)
        Me.tvTb.TabIndex = 7
        '
        'imlTreeIcons
        '
        Me.imlTreeIcons.ImageStream = CType(resources.GetObject("imlTreeIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlTreeIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imlTreeIcons.Images.SetKeyName(0, "TreeView_Leaf.bmp")
        Me.imlTreeIcons.Images.SetKeyName(1, "TreeView_Closed.bmp")
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(278, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(101, 12)
        Me.Label3.TabIndex = 5
        Me.Label3.Tag = "1086"
        Me.Label3.Text = "预定义数据表"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(8, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(101, 12)
        Me.Label2.TabIndex = 4
        Me.Label2.Tag = "1092"
        Me.Label2.Text = "待选数据表"
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(489, 5)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(75, 25)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Tag = "1006"
        Me.cmdCancel.Text = "放弃(&C)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.Enabled = False
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(408, 5)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(75, 25)
        Me.cmdOk.TabIndex = 1
        Me.cmdOk.Tag = "2015"
        Me.cmdOk.Text = "确定(&O)"
        Me.cmdOk.UseVisualStyleBackColor = True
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
        Me.Label1.Size = New System.Drawing.Size(113, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = "1094"
        Me.Label1.Text = "你选择的数据表："
        '
        'uo_Search
        '
        Me.uo_Search.BackColor = System.Drawing.SystemColors.Control
        Me.uo_Search.Cursor = System.Windows.Forms.Cursors.Default
        Me.uo_Search.Grid = Nothing
        Me.uo_Search.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.uo_Search.Location = New System.Drawing.Point(280, 33)
        Me.uo_Search.Margin = New System.Windows.Forms.Padding(0)
        Me.uo_Search.Name = "uo_Search"
        Me.uo_Search.Size = New System.Drawing.Size(265, 21)
        Me.uo_Search.TabIndex = 9
        '
        'frmDgn_RuleUpd_Table
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(571, 396)
        Me.Controls.Add(Me.txtTb)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Name = "frmDgn_RuleUpd_Table"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Tag = "2246"
        Me.Text = "数据表选择"
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        CType(Me.grdTb, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents uo_Search As Ocx11.SearchBoxControl
#End Region
End Class
