<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmDgn_PrintExp

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Public WithEvents Frame1 As System.Windows.Forms.GroupBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDgn_PrintExp))
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.Toolbar1 = New System.Windows.Forms.ToolStrip
        Me.TextExp = New System.Windows.Forms.RichTextBox
        Me.btnOk = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ImageList1.Images.SetKeyName(0, er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172690))
        Me.ImageList1.Images.SetKeyName(1, er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172712))
        Me.ImageList1.Images.SetKeyName(2, er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172736))
        Me.ImageList1.Images.SetKeyName(3, er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172758))
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.Toolbar1)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(2, -4)
        Me.Frame1.Name = er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172780)
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(84, 193)
        Me.Frame1.TabIndex = 3
        Me.Frame1.TabStop = False
        '
        'Toolbar1
        '
        Me.Toolbar1.ImageList = Me.ImageList1
        Me.Toolbar1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Table
        Me.Toolbar1.Location = New System.Drawing.Point(3, 17)
        Me.Toolbar1.Name = er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172796)
        Me.Toolbar1.Size = New System.Drawing.Size(78, 19)
        Me.Toolbar1.TabIndex = 4
        '
        'TextExp
        '
        Me.TextExp.Font = New System.Drawing.Font(er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172816), 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.TextExp.Location = New System.Drawing.Point(86, 0)
        Me.TextExp.Name = er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172824)
        Me.TextExp.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.TextExp.Size = New System.Drawing.Size(305, 190)
        Me.TextExp.TabIndex = 2
        '
        'btnOk
        '
        Me.btnOk.BackColor = System.Drawing.SystemColors.Control
        Me.btnOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnOk.Location = New System.Drawing.Point(402, 124)
        Me.btnOk.Name = er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172842)
        Me.btnOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnOk.Size = New System.Drawing.Size(81, 25)
        Me.btnOk.TabIndex = 1
        Me.btnOk.Tag = er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172856)
        Me.btnOk.Text = er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172864)
        Me.btnOk.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnCancel.Location = New System.Drawing.Point(402, 156)
        Me.btnCancel.Name = er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172872)
        Me.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCancel.Size = New System.Drawing.Size(81, 25)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Tag = er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172894)
        Me.btnCancel.Text = er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172902)
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'frmDgn_PrintExp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(492, 198)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.TextExp)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(184, 250)
        Me.Name = er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172918)
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Tag = er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172952)
        Me.Text = er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(172968)
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents ImageList1 As System.Windows.Forms.ImageList
    Private WithEvents Toolbar1 As System.Windows.Forms.ToolStrip
    Private WithEvents TextExp As System.Windows.Forms.RichTextBox
    Private WithEvents btnOk As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
End Class
