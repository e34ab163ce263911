<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_TransProcSelect
    Inherits BaseDialogForm

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.uo_Search = New Ocx11.SearchBoxControl()
        Me.GridWorkflow = New Ocx11.MyGrid()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        CType(Me.GridWorkflow, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'uo_Search
        '
        Me.uo_Search.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.uo_Search.Grid = Nothing
        Me.uo_Search.Location = New System.Drawing.Point(12, 12)
        Me.uo_Search.Name = "uo_Search"
        Me.uo_Search.Size = New System.Drawing.Size(373, 22)
        Me.uo_Search.TabIndex = 0
        '
        'GridWorkflow
        '
        Me.GridWorkflow.AllowUserToAddRows = False
        Me.GridWorkflow.AllowUserToDeleteRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.GridWorkflow.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.GridWorkflow.AutoSort = True
        Me.GridWorkflow.BackgroundColor = System.Drawing.SystemColors.Window
        Me.GridWorkflow.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.GridWorkflow.ChkMultiSelect = False
        Me.GridWorkflow.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.GridWorkflow.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.GridWorkflow.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.GridWorkflow.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.GridWorkflow.ImageValue = Nothing
        Me.GridWorkflow.Location = New System.Drawing.Point(13, 41)
        Me.GridWorkflow.MultiSelectChecked = False
        Me.GridWorkflow.Name = "GridWorkflow"
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.GridWorkflow.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.GridWorkflow.RowHeadersWidth = 30
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Window
        Me.GridWorkflow.RowsDefaultCellStyle = DataGridViewCellStyle8
        Me.GridWorkflow.RowTemplate.Height = 23
        Me.GridWorkflow.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.GridWorkflow.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.GridWorkflow.Size = New System.Drawing.Size(372, 394)
        Me.GridWorkflow.TabIndex = 1
        Me.GridWorkflow.Value = Nothing
        Me.GridWorkflow.ValueIsIcon = False
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(391, 41)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 2
        Me.btnOk.Tag = ""
        Me.btnOk.Text = "确定"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(391, 70)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Tag = ""
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmDgn_TransProcSelect
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(471, 447)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.GridWorkflow)
        Me.Controls.Add(Me.uo_Search)
        Me.Name = "frmDgn_TransProcSelect"
        Me.Tag = ""
        Me.Text = "进程选择"
        CType(Me.GridWorkflow, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents uo_Search As Ocx11.SearchBoxControl
    Friend WithEvents GridWorkflow As Ocx11.MyGrid
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
