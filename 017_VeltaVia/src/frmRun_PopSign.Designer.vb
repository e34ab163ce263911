<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmRun_PopSign
    Inherits VeltaVia.BaseDialogForm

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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ltvSign = New System.Windows.Forms.ListView()
        Me.lstSign = New System.Windows.Forms.ImageList(Me.components)
        Me.picSign = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnSign = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancle = New System.Windows.Forms.Button()
        CType(Me.picSign, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ltvSign
        '
        Me.ltvSign.LargeImageList = Me.lstSign
        Me.ltvSign.Location = New System.Drawing.Point(15, 39)
        Me.ltvSign.MultiSelect = False
        Me.ltvSign.Name = "ltvSign"
        Me.ltvSign.Size = New System.Drawing.Size(378, 123)
        Me.ltvSign.SmallImageList = Me.lstSign
        Me.ltvSign.TabIndex = 0
        Me.ltvSign.UseCompatibleStateImageBehavior = False
        '
        'lstSign
        '
        Me.lstSign.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.lstSign.ImageSize = New System.Drawing.Size(125, 125)
        Me.lstSign.TransparentColor = System.Drawing.Color.Transparent
        '
        'picSign
        '
        Me.picSign.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picSign.Location = New System.Drawing.Point(15, 206)
        Me.picSign.Name = "picSign"
        Me.picSign.Size = New System.Drawing.Size(200, 200)
        Me.picSign.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picSign.TabIndex = 1
        Me.picSign.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(173, 12)
        Me.Label1.TabIndex = 2
        Me.Label1.Tag = ""
        Me.Label1.Text = ""
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(13, 180)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(65, 12)
        Me.Label2.TabIndex = 3
        Me.Label2.Tag = ""
        Me.Label2.Text = ""
        '
        'btnSign
        '
        Me.btnSign.Location = New System.Drawing.Point(245, 255)
        Me.btnSign.Name = "btnSign"
        Me.btnSign.Size = New System.Drawing.Size(120, 29)
        Me.btnSign.TabIndex = 4
        Me.btnSign.Tag = ""
        Me.btnSign.Text = ""
        Me.btnSign.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(245, 342)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(120, 29)
        Me.btnOk.TabIndex = 5
        Me.btnOk.Tag = ""
        Me.btnOk.Text = ""
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancle
        '
        Me.btnCancle.Location = New System.Drawing.Point(245, 377)
        Me.btnCancle.Name = "btnCancle"
        Me.btnCancle.Size = New System.Drawing.Size(120, 29)
        Me.btnCancle.TabIndex = 6
        Me.btnCancle.Tag = ""
        Me.btnCancle.Text = ""
        Me.btnCancle.UseVisualStyleBackColor = True
        '
        'frmRun_PopSign
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(409, 423)
        Me.Controls.Add(Me.btnCancle)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnSign)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.picSign)
        Me.Controls.Add(Me.ltvSign)
        Me.Name = "frmRun_PopSign"
        Me.Tag = ""
        Me.Text = ""
        CType(Me.picSign, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ltvSign As System.Windows.Forms.ListView
    Friend WithEvents picSign As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnSign As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancle As System.Windows.Forms.Button
    Friend WithEvents lstSign As System.Windows.Forms.ImageList
End Class
