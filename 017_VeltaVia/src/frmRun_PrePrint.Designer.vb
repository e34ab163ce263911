<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRun_PrePrint
    Inherits VeltaVia.BaseDialogForm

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRun_PrePrint))
        Me.Label1 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.TextRangeEnd = New System.Windows.Forms.NumericUpDown
        Me.TextRangeStart = New System.Windows.Forms.NumericUpDown
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.OptionRange_Page = New System.Windows.Forms.RadioButton
        Me.OptionRange_All = New System.Windows.Forms.RadioButton
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.OptionTarget_All = New System.Windows.Forms.RadioButton
        Me.OptionTarget_Sel = New System.Windows.Forms.RadioButton
        Me.cmdPrint = New System.Windows.Forms.Button
        Me.cmdPreview = New System.Windows.Forms.Button
        Me.btnCnl = New System.Windows.Forms.Button
        Me.LabelWarning = New System.Windows.Forms.Label
        Me.TextCopies = New System.Windows.Forms.NumericUpDown
        Me.GroupBox1.SuspendLayout()
        CType(Me.TextRangeEnd, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TextRangeStart, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        CType(Me.TextCopies, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(16, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = "186036"
        Me.Label1.Text = "打印数:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.TextRangeEnd)
        Me.GroupBox1.Controls.Add(Me.TextRangeStart)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.OptionRange_Page)
        Me.GroupBox1.Controls.Add(Me.OptionRange_All)
        Me.GroupBox1.Location = New System.Drawing.Point(18, 58)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(346, 91)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Tag = "186057"
        Me.GroupBox1.Text = "打印范围"
        '
        'TextRangeEnd
        '
        Me.TextRangeEnd.Location = New System.Drawing.Point(255, 49)
        Me.TextRangeEnd.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.TextRangeEnd.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.TextRangeEnd.Name = "TextRangeEnd"
        Me.TextRangeEnd.Size = New System.Drawing.Size(69, 21)
        Me.TextRangeEnd.TabIndex = 6
        Me.TextRangeEnd.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'TextRangeStart
        '
        Me.TextRangeStart.Location = New System.Drawing.Point(127, 49)
        Me.TextRangeStart.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.TextRangeStart.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.TextRangeStart.Name = "TextRangeStart"
        Me.TextRangeStart.Size = New System.Drawing.Size(69, 21)
        Me.TextRangeStart.TabIndex = 5
        Me.TextRangeStart.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Location = New System.Drawing.Point(207, 54)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 12)
        Me.Label3.TabIndex = 4
        Me.Label3.Tag = "186079"
        Me.Label3.Text = "ESID至:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(80, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 12)
        Me.Label2.TabIndex = 2
        Me.Label2.Tag = "186095"
        Me.Label2.Text = "ESID从:"
        '
        'OptionRange_Page
        '
        Me.OptionRange_Page.AutoSize = True
        Me.OptionRange_Page.BackColor = System.Drawing.Color.Transparent
        Me.OptionRange_Page.Location = New System.Drawing.Point(15, 54)
        Me.OptionRange_Page.Name = "OptionRange_Page"
        Me.OptionRange_Page.Size = New System.Drawing.Size(59, 16)
        Me.OptionRange_Page.TabIndex = 1
        Me.OptionRange_Page.TabStop = True
        Me.OptionRange_Page.Tag = "186129"
        Me.OptionRange_Page.Text = "ES范围"
        Me.OptionRange_Page.UseVisualStyleBackColor = False
        '
        'OptionRange_All
        '
        Me.OptionRange_All.AutoSize = True
        Me.OptionRange_All.BackColor = System.Drawing.Color.Transparent
        Me.OptionRange_All.Checked = True
        Me.OptionRange_All.Location = New System.Drawing.Point(15, 20)
        Me.OptionRange_All.Name = "OptionRange_All"
        Me.OptionRange_All.Size = New System.Drawing.Size(71, 16)
        Me.OptionRange_All.TabIndex = 0
        Me.OptionRange_All.TabStop = True
        Me.OptionRange_All.Tag = "186163"
        Me.OptionRange_All.Text = "全部ES"
        Me.OptionRange_All.UseVisualStyleBackColor = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.OptionTarget_All)
        Me.GroupBox2.Controls.Add(Me.OptionTarget_Sel)
        Me.GroupBox2.Location = New System.Drawing.Point(18, 166)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(346, 107)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Tag = "186185"
        Me.GroupBox2.Text = "打印对象"
        '
        'OptionTarget_All
        '
        Me.OptionTarget_All.AutoSize = True
        Me.OptionTarget_All.Location = New System.Drawing.Point(15, 60)
        Me.OptionTarget_All.Name = "OptionTarget_All"
        Me.OptionTarget_All.Size = New System.Drawing.Size(107, 16)
        Me.OptionTarget_All.TabIndex = 1
        Me.OptionTarget_All.TabStop = True
        Me.OptionTarget_All.Tag = "186228"
        Me.OptionTarget_All.Text = "打印所有的区间"
        Me.OptionTarget_All.UseVisualStyleBackColor = True
        '
        'OptionTarget_Sel
        '
        Me.OptionTarget_Sel.AutoSize = True
        Me.OptionTarget_Sel.BackColor = System.Drawing.Color.Transparent
        Me.OptionTarget_Sel.Checked = True
        Me.OptionTarget_Sel.Location = New System.Drawing.Point(15, 29)
        Me.OptionTarget_Sel.Name = "OptionTarget_Sel"
        Me.OptionTarget_Sel.Size = New System.Drawing.Size(107, 16)
        Me.OptionTarget_Sel.TabIndex = 0
        Me.OptionTarget_Sel.TabStop = True
        Me.OptionTarget_Sel.Tag = "186256"
        Me.OptionTarget_Sel.Text = "只打印可见的区间"
        Me.OptionTarget_Sel.UseVisualStyleBackColor = False
        '
        'cmdPrint
        '
        Me.cmdPrint.BackColor = System.Drawing.Color.Transparent
        Me.cmdPrint.Image = CType(resources.GetObject("cmdPrint.Image"), System.Drawing.Image)
        Me.cmdPrint.Location = New System.Drawing.Point(378, 64)
        Me.cmdPrint.Name = "cmdPrint"
        Me.cmdPrint.Size = New System.Drawing.Size(64, 56)
        Me.cmdPrint.TabIndex = 5
        Me.cmdPrint.Tag = "186296"
        Me.cmdPrint.Text = "打印(&P)"
        Me.cmdPrint.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdPrint.UseVisualStyleBackColor = False
        '
        'cmdPreview
        '
        Me.cmdPreview.BackColor = System.Drawing.Color.Transparent
        Me.cmdPreview.Image = CType(resources.GetObject("cmdPreview.Image"), System.Drawing.Image)
        Me.cmdPreview.Location = New System.Drawing.Point(378, 137)
        Me.cmdPreview.Name = "cmdPreview"
        Me.cmdPreview.Size = New System.Drawing.Size(64, 56)
        Me.cmdPreview.TabIndex = 6
        Me.cmdPreview.Tag = "186318"
        Me.cmdPreview.Text = "预览(&V)"
        Me.cmdPreview.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdPreview.UseVisualStyleBackColor = False
        '
        'btnCnl
        '
        Me.btnCnl.BackColor = System.Drawing.Color.Transparent
        Me.btnCnl.Location = New System.Drawing.Point(378, 250)
        Me.btnCnl.Name = "btnCnl"
        Me.btnCnl.Size = New System.Drawing.Size(64, 23)
        Me.btnCnl.TabIndex = 7
        Me.btnCnl.Tag = "186349"
        Me.btnCnl.Text = "取消"
        Me.btnCnl.UseVisualStyleBackColor = False
        '
        'LabelWarning
        '
        Me.LabelWarning.AutoSize = True
        Me.LabelWarning.Location = New System.Drawing.Point(200, 21)
        Me.LabelWarning.Name = "LabelWarning"
        Me.LabelWarning.Size = New System.Drawing.Size(0, 12)
        Me.LabelWarning.TabIndex = 8
        '
        'TextCopies
        '
        Me.TextCopies.Location = New System.Drawing.Point(69, 19)
        Me.TextCopies.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.TextCopies.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.TextCopies.Name = "TextCopies"
        Me.TextCopies.Size = New System.Drawing.Size(90, 21)
        Me.TextCopies.TabIndex = 9
        Me.TextCopies.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'frmRun_PrePrint
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(462, 290)
        Me.Controls.Add(Me.TextCopies)
        Me.Controls.Add(Me.LabelWarning)
        Me.Controls.Add(Me.btnCnl)
        Me.Controls.Add(Me.cmdPreview)
        Me.Controls.Add(Me.cmdPrint)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label1)
        Me.Name = "frmRun_PrePrint"
        Me.Tag = "186014"
        Me.Text = "导出文件(&C)"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.TextRangeEnd, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TextRangeStart, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.TextCopies, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Private WithEvents OptionRange_Page As System.Windows.Forms.RadioButton
    Private WithEvents OptionRange_All As System.Windows.Forms.RadioButton
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Private WithEvents OptionTarget_All As System.Windows.Forms.RadioButton
    Private WithEvents OptionTarget_Sel As System.Windows.Forms.RadioButton
    Private WithEvents cmdPrint As System.Windows.Forms.Button
    Private WithEvents cmdPreview As System.Windows.Forms.Button
    Private WithEvents btnCnl As System.Windows.Forms.Button
    Private WithEvents LabelWarning As System.Windows.Forms.Label
    Private WithEvents TextCopies As System.Windows.Forms.NumericUpDown
    Private WithEvents TextRangeEnd As System.Windows.Forms.NumericUpDown
    Private WithEvents TextRangeStart As System.Windows.Forms.NumericUpDown
End Class
