<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_refInfo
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
    'Windows 窗体设计器所必需的 
    Private components As System.ComponentModel.IContainer
    Private WithEvents grdRef As Ocx11.MyGrid
    '注意: 以下过程是 Windows 窗体设计器所必需的 
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。 
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim dataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim dataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim dataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim dataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.grdRef = New Ocx11.MyGrid
        CType(Me.grdRef, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grdRef
        '
        Me.grdRef.AllowUserToAddRows = False
        Me.grdRef.AllowUserToDeleteRows = False
        dataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdRef.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1
        Me.grdRef.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.grdRef.AutoSort = True
        Me.grdRef.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdRef.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdRef.ChkMultiSelect = False
        Me.grdRef.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        dataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdRef.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2
        Me.grdRef.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdRef.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdRef.ImageValue = Nothing
        Me.grdRef.Location = New System.Drawing.Point(8, 6)
        Me.grdRef.MultiSelectChecked = False
        Me.grdRef.Name = "grdRef"
        dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        dataGridViewCellStyle3.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdRef.RowHeadersDefaultCellStyle = dataGridViewCellStyle3
        Me.grdRef.RowHeadersWidth = 30
        dataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        Me.grdRef.RowsDefaultCellStyle = dataGridViewCellStyle4
        Me.grdRef.RowTemplate.Height = 23
        Me.grdRef.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdRef.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdRef.Size = New System.Drawing.Size(492, 362)
        Me.grdRef.TabIndex = 0
        Me.grdRef.Value = Nothing
        Me.grdRef.ValueIsIcon = False
        '
        'frmDgn_refInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(507, 375)
        Me.Controls.Add(Me.grdRef)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.MinimumSize = New System.Drawing.Size(523, 413)
        Me.Name = "frmDgn_refInfo"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "报表过程信息"
        Me.Text = "报表过程信息"
        CType(Me.grdRef, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
