Namespace ObtaTor
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_SelectViewFld
    Inherits BaseDialogForm

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.Grid = New Ocx11.MyGrid()
        Me.OkButton = New MetroFramework.Controls.MetroButton()
        Me.CancelButton = New MetroFramework.Controls.MetroButton()
        Me.SearchBox = New Ocx11.SearchBoxControl()
        Me.tv = New Ocx11.MyTree()
        CType(Me.Grid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grd
        '
        Me.Grid.AllowUserToAddRows = False
        Me.Grid.AllowUserToDeleteRows = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.Grid.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        Me.Grid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Grid.AutoSort = True
        Me.Grid.BackgroundColor = System.Drawing.SystemColors.Window
        Me.Grid.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Grid.CanPaste2Popup = False
        Me.Grid.ChkMultiSelect = False
        Me.Grid.ClickCellToChecked = True
        Me.Grid.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle5.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(134, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.Grid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.Grid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.Grid.CtrlShiftSelectMode = True
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(134, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Grid.DefaultCellStyle = DataGridViewCellStyle1
        Me.Grid.DragOnlyRowHeader = False
        Me.Grid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.Grid.GridColor = System.Drawing.SystemColors.Control
        Me.Grid.ImageValue = Nothing
        Me.Grid.Location = New System.Drawing.Point(208, 57)
        Me.Grid.MultiSelectChecked = False
        Me.Grid.Name = "grd"
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle2.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.Grid.RowHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.Grid.RowHeadersWidth = 30
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        Me.Grid.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.Grid.RowTemplate.Height = 23
        Me.Grid.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Grid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.Grid.Size = New System.Drawing.Size(347, 422)
        Me.Grid.TabIndex = 0
        Me.Grid.Value = Nothing
        Me.Grid.ValueIsIcon = False
        '
        'btnOk
        '
        Me.OkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OkButton.Highlight = True
        Me.OkButton.Location = New System.Drawing.Point(399, 485)
        Me.OkButton.Name = "btnOk"
        Me.OkButton.Size = New System.Drawing.Size(75, 25)
        Me.OkButton.TabIndex = 1
        Me.OkButton.Tag = "1"
        Me.OkButton.Text = "确定"
        Me.OkButton.UseSelectable = True
        '
        'btnCancel
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.Location = New System.Drawing.Point(480, 485)
        Me.CancelButton.Name = "btnCancel"
        Me.CancelButton.Size = New System.Drawing.Size(75, 25)
        Me.CancelButton.TabIndex = 2
        Me.CancelButton.Tag = "2"
        Me.CancelButton.Text = "取消"
        Me.CancelButton.UseSelectable = True
        '
        'SearchBox1
        '
        Me.SearchBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SearchBox.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.SearchBox.BackColor = System.Drawing.SystemColors.Control
        Me.SearchBox.CanCollopse = False
        Me.SearchBox.CanUpDownWhenNoResult = False
        Me.SearchBox.CircularSearch = True
        Me.SearchBox.Collopsed = False
        Me.SearchBox.Cursor = System.Windows.Forms.Cursors.Default
        Me.SearchBox.Grid = Nothing
        Me.SearchBox.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.SearchBox.Location = New System.Drawing.Point(208, 33)
        Me.SearchBox.Margin = New System.Windows.Forms.Padding(0)
        Me.SearchBox.Name = "SearchBox1"
        Me.SearchBox.SearchTxtContent = ""
        Me.SearchBox.SelectedIndex = 1
        Me.SearchBox.Size = New System.Drawing.Size(347, 21)
        Me.SearchBox.TabIndex = 3
        '
        'tv
        '
        Me.tv.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tv.Font = New System.Drawing.Font("微软雅黑", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(134, Byte))
        Me.tv.FullRowSelect = True
        Me.tv.HideSelection = False
        Me.tv.HotTracking = True
        Me.tv.ItemHeight = 23
        Me.tv.LeafOnly = False
        Me.tv.Location = New System.Drawing.Point(12, 33)
        Me.tv.MultiSelect = False
        Me.tv.Name = "tv"
        Me.tv.NeedDrawNodeCustom = False
        Me.tv.Scrollable = False
        Me.tv.ShowLines = False
        Me.tv.Size = New System.Drawing.Size(193, 446)
        Me.tv.TabIndex = 4
        '
        'frmDgn_SelectViewFld
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(565, 531)
        Me.Controls.Add(Me.tv)
        Me.Controls.Add(Me.SearchBox)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.Grid)
        Me.MaximizeBox = True
        Me.Name = "frmDgn_SelectViewFld"
        Me.Tag = "R21478"
        Me.Text = "批量设置"
        CType(Me.Grid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Grid As Ocx11.MyGrid
    Friend WithEvents OkButton As MetroFramework.Controls.MetroButton
    Friend WithEvents CancelButton As MetroFramework.Controls.MetroButton
    Friend WithEvents SearchBox As Ocx11.SearchBoxControl
    Private WithEvents tv As Ocx11.MyTree
End Class
End Namespace
