Imports System.Windows.Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPub_EchoError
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
        Me.lblErrNum = New System.Windows.Forms.Label()
        Me.lblNum = New System.Windows.Forms.Label()
        Me.lblErrDesc = New System.Windows.Forms.Label()
        Me.txtDesc = New System.Windows.Forms.TextBox()
        Me.btnDetail = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnHowToDo = New System.Windows.Forms.Button()
        Me.txtDetail = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'lblErrNum
        '
        Me.lblErrNum.AutoSize = True
        Me.lblErrNum.Location = New System.Drawing.Point(12, 20)
        Me.lblErrNum.Name = "lblErrNum"
        Me.lblErrNum.Size = New System.Drawing.Size(65, 12)
        Me.lblErrNum.TabIndex = 0
        Me.lblErrNum.Tag = "valign=left;"
        Me.lblErrNum.Text = "错误代码："
        '
        'lblNum
        '
        Me.lblNum.AutoSize = True
        Me.lblNum.Location = New System.Drawing.Point(100, 20)
        Me.lblNum.Name = "lblNum"
        Me.lblNum.Size = New System.Drawing.Size(41, 12)
        Me.lblNum.TabIndex = 1
        Me.lblNum.Text = "Label2"
        '
        'lblErrDesc
        '
        Me.lblErrDesc.AutoSize = True
        Me.lblErrDesc.Location = New System.Drawing.Point(12, 45)
        Me.lblErrDesc.Name = "lblErrDesc"
        Me.lblErrDesc.Size = New System.Drawing.Size(65, 12)
        Me.lblErrDesc.TabIndex = 2
        Me.lblErrDesc.Tag = "valign=left;"
        Me.lblErrDesc.Text = "错误描述："
        '
        'txtDesc
        '
        Me.txtDesc.BackColor = System.Drawing.SystemColors.Window
        Me.txtDesc.Location = New System.Drawing.Point(12, 65)
        Me.txtDesc.Multiline = True
        Me.txtDesc.Name = "txtDesc"
        Me.txtDesc.ReadOnly = True
        Me.txtDesc.Size = New System.Drawing.Size(370, 68)
        Me.txtDesc.TabIndex = 3
        '
        'btnDetail
        '
        Me.btnDetail.Location = New System.Drawing.Point(12, 150)
        Me.btnDetail.Name = "btnDetail"
        Me.btnDetail.Size = New System.Drawing.Size(75, 25)
        Me.btnDetail.TabIndex = 4
        Me.btnDetail.Tag = "transcontrol=false; termid=90203;"
        Me.btnDetail.Text = "详细信息"
        Me.btnDetail.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(226, 150)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 25)
        Me.btnOk.TabIndex = 5
        Me.btnOk.Tag = "transcontrol=false; termid=255320;"
        Me.btnOk.Text = "确定"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnHowToDo
        '
        Me.btnHowToDo.Location = New System.Drawing.Point(307, 150)
        Me.btnHowToDo.Name = "btnHowToDo"
        Me.btnHowToDo.Size = New System.Drawing.Size(75, 25)
        Me.btnHowToDo.TabIndex = 6
        Me.btnHowToDo.Tag = "transcontrol=false; termid=90202;"
        Me.btnHowToDo.Text = "解决办法"
        Me.btnHowToDo.UseVisualStyleBackColor = True
        '
        'txtDetail
        '
        Me.txtDetail.BackColor = System.Drawing.SystemColors.Window
        Me.txtDetail.Location = New System.Drawing.Point(12, 191)
        Me.txtDetail.Multiline = True
        Me.txtDetail.Name = "txtDetail"
        Me.txtDetail.ReadOnly = True
        Me.txtDetail.Size = New System.Drawing.Size(370, 287)
        Me.txtDetail.TabIndex = 7
        '
        'frmPub_EchoError
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(394, 490)
        Me.Controls.Add(Me.txtDetail)
        Me.Controls.Add(Me.btnHowToDo)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnDetail)
        Me.Controls.Add(Me.txtDesc)
        Me.Controls.Add(Me.lblErrDesc)
        Me.Controls.Add(Me.lblNum)
        Me.Controls.Add(Me.lblErrNum)
        Me.HelpButton = False
        Me.Name = "frmPub_EchoError"
        Me.Tag = "valign=left;"
        Me.Text = ""
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblErrNum As System.Windows.Forms.Label
    Friend WithEvents lblNum As System.Windows.Forms.Label
    Friend WithEvents lblErrDesc As System.Windows.Forms.Label
    Friend WithEvents txtDesc As System.Windows.Forms.TextBox
    Friend WithEvents btnDetail As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnHowToDo As System.Windows.Forms.Button
    Friend WithEvents txtDetail As System.Windows.Forms.TextBox
End Class
