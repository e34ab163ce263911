<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Uo_PageData
    Inherits Uo_BaseControl

    'UserControl 重写 Dispose，以清理组件列表。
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
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Uo_PageData))
        Me.grdDetail = New Ocx11.MyGrid()
        Me.pgDetail = New Ocx11.MyPage()
        Me.imageList1 = New System.Windows.Forms.ImageList(Me.components)
        CType(Me.grdDetail, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grdDetail
        '
        Me.grdDetail.AllowUserToAddRows = False
        Me.grdDetail.AllowUserToDeleteRows = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdDetail.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grdDetail.AutoSort = True
        Me.grdDetail.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdDetail.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdDetail.ChkMultiSelect = False
        Me.grdDetail.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font(LS(196100), 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdDetail.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.grdDetail.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdDetail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdDetail.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdDetail.FilteringEnabled = True
        Me.grdDetail.GridColor = System.Drawing.SystemColors.Control
        Me.grdDetail.ImageValue = Nothing
        Me.grdDetail.Location = New System.Drawing.Point(0, 0)
        Me.grdDetail.MultiSelect = False
        Me.grdDetail.MultiSelectChecked = False
        Me.grdDetail.Name = LS(196116)
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font(LS(196138), 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdDetail.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.grdDetail.RowHeadersWidth = 30
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Window
        Me.grdDetail.RowsDefaultCellStyle = DataGridViewCellStyle7
        Me.grdDetail.RowTemplate.Height = 23
        Me.grdDetail.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdDetail.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdDetail.Size = New System.Drawing.Size(640, 539)
        Me.grdDetail.TabIndex = 0
        Me.grdDetail.Value = Nothing
        Me.grdDetail.ValueIsIcon = False
        '
        'pgDetail
        '
        Me.pgDetail.BackColor = System.Drawing.SystemColors.Control
        Me.pgDetail.CurrentPageIndex = 1
        Me.pgDetail.Cursor = System.Windows.Forms.Cursors.Default
        Me.pgDetail.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pgDetail.Location = New System.Drawing.Point(0, 539)
        Me.pgDetail.MultiSelect = False
        Me.pgDetail.MultiValue = False
        Me.pgDetail.Name = LS(196154)
        Me.pgDetail.PreviewChecked = False
        Me.pgDetail.PreviewSelect = False
        Me.pgDetail.ShowTitle = False
        Me.pgDetail.Size = New System.Drawing.Size(640, 31)
        Me.pgDetail.StatisticSelect = False
        Me.pgDetail.StatisticValue = False
        Me.pgDetail.TabIndex = 1
        '
        'imageList1
        '
        Me.imageList1.ImageStream = CType(resources.GetObject(LS(196174)), System.Windows.Forms.ImageListStreamer)
        Me.imageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.imageList1.Images.SetKeyName(0, LS(196222))
        Me.imageList1.Images.SetKeyName(1, LS(196234))
        '
        'Uo_PageData
        '
        Me.Controls.Add(Me.grdDetail)
        Me.Controls.Add(Me.pgDetail)
        Me.Name = LS(196250)
        CType(Me.grdDetail, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents pgDetail As Ocx11.MyPage
    Private WithEvents grdDetail As Ocx11.MyGrid
    Friend WithEvents imageList1 As System.Windows.Forms.ImageList

End Class
