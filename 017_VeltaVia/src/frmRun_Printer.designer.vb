<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRun_Printer
    Inherits BaseDialogForm

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer


    Private WithEvents ctlPrinter1 As ctlPrinter
    Private WithEvents lblFrmCaption As System.Windows.Forms.Label
    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRun_Printer))
        Me.ctlPrinter1 = New VeltaVia.ctlPrinter()
        Me.lblFrmCaption = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ctlPrinter1
        '
        Me.ctlPrinter1.App = VeltaVia.eApp.Run
        Me.ctlPrinter1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlPrinter1.ImgShape = Nothing
        Me.ctlPrinter1.Location = New System.Drawing.Point(0, 0)
        Me.ctlPrinter1.Name = "ctlPrinter1"
        Me.ctlPrinter1.OpStackXml = ""
        Me.ctlPrinter1.Options = ""
        Me.ctlPrinter1.PropXml = ""
        Me.ctlPrinter1.RcXml = ""
        Me.ctlPrinter1.ShapeXml = ""
        Me.ctlPrinter1.Size = New System.Drawing.Size(721, 374)
        Me.ctlPrinter1.TabIndex = 0
        Me.ctlPrinter1.TpXml = ""
        '
        'lblFrmCaption
        '
        Me.lblFrmCaption.AutoSize = True
        Me.lblFrmCaption.BackColor = System.Drawing.Color.Transparent
        Me.lblFrmCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFrmCaption.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.lblFrmCaption.Location = New System.Drawing.Point(6, 4)
        Me.lblFrmCaption.Name = "lblFrmCaption"
        Me.lblFrmCaption.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFrmCaption.Size = New System.Drawing.Size(0, 12)
        Me.lblFrmCaption.TabIndex = 1
        '
        'frmRun_Printer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(894, 688)
        Me.Controls.Add(Me.ctlPrinter1)
        Me.Controls.Add(Me.lblFrmCaption)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.HelpButton = False
        Me.KeyPreview = False
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.Name = "frmRun_Printer"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Tag = "3, 3, 3, 3, 0"
        Me.Text = "联合发文"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
