<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_FldDataFormat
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

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.tpgNumeral = New System.Windows.Forms.TabPage
        Me.pnlCustom = New System.Windows.Forms.Panel
        Me.Label7 = New System.Windows.Forms.Label
        Me.lstCustom = New System.Windows.Forms.ListBox
        Me.txtCustom = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.tvClass = New Ocx11.MyTree
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.lblSample = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.pnlNum = New System.Windows.Forms.Panel
        Me.chkThousand = New System.Windows.Forms.CheckBox
        Me.nudDigits = New System.Windows.Forms.NumericUpDown
        Me.Label41 = New System.Windows.Forms.Label
        Me.tvNegative = New Ocx11.MyTree
        Me.Label2 = New System.Windows.Forms.Label
        Me.pnlDate = New System.Windows.Forms.Panel
        Me.tvTimeType = New Ocx11.MyTree
        Me.tvDateTimeType = New Ocx11.MyTree
        Me.Label4 = New System.Windows.Forms.Label
        Me.tbgAlign = New System.Windows.Forms.TabPage
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cboAlign = New Ocx11.MyCbo
        Me.Label5 = New System.Windows.Forms.Label
        Me.tbgFont = New System.Windows.Forms.TabPage
        Me.cboTxtFont = New Ocx11.MyCbo
        Me.cboTxtColor = New System.Windows.Forms.ComboBox
        Me.lblTxtColor = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.tbgFill = New System.Windows.Forms.TabPage
        Me.cboBgColor = New System.Windows.Forms.ComboBox
        Me.lblBgColor = New System.Windows.Forms.Label
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cdgColor = New System.Windows.Forms.ColorDialog
        Me.TabControl1.SuspendLayout()
        Me.tpgNumeral.SuspendLayout()
        Me.pnlCustom.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.pnlNum.SuspendLayout()
        CType(Me.nudDigits, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlDate.SuspendLayout()
        Me.tbgAlign.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.tbgFont.SuspendLayout()
        Me.tbgFill.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tpgNumeral)
        Me.TabControl1.Controls.Add(Me.tbgAlign)
        Me.TabControl1.Controls.Add(Me.tbgFont)
        Me.TabControl1.Controls.Add(Me.tbgFill)
        Me.TabControl1.Location = New System.Drawing.Point(13, 13)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(464, 335)
        Me.TabControl1.TabIndex = 0
        '
        'tpgNumeral
        '
        Me.tpgNumeral.BackColor = System.Drawing.Color.Transparent
        Me.tpgNumeral.Controls.Add(Me.pnlCustom)
        Me.tpgNumeral.Controls.Add(Me.tvClass)
        Me.tpgNumeral.Controls.Add(Me.GroupBox1)
        Me.tpgNumeral.Controls.Add(Me.Label1)
        Me.tpgNumeral.Controls.Add(Me.pnlNum)
        Me.tpgNumeral.Controls.Add(Me.pnlDate)
        Me.tpgNumeral.Location = New System.Drawing.Point(4, 22)
        Me.tpgNumeral.Name = "tpgNumeral"
        Me.tpgNumeral.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgNumeral.Size = New System.Drawing.Size(456, 309)
        Me.tpgNumeral.TabIndex = 0
        Me.tpgNumeral.Tag = "数值"
        Me.tpgNumeral.Text = "格式"
        '
        'pnlCustom
        '
        Me.pnlCustom.Controls.Add(Me.Label7)
        Me.pnlCustom.Controls.Add(Me.lstCustom)
        Me.pnlCustom.Controls.Add(Me.txtCustom)
        Me.pnlCustom.Controls.Add(Me.Label3)
        Me.pnlCustom.Location = New System.Drawing.Point(168, 68)
        Me.pnlCustom.Name = "pnlCustom"
        Me.pnlCustom.Size = New System.Drawing.Size(279, 235)
        Me.pnlCustom.TabIndex = 7
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(4, 154)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(272, 81)
        Me.Label7.TabIndex = 3
        Me.Label7.Tag = "长度"
        Me.Label7.Text = "Y-年，M-月，D-日，H-小时，N-分钟，S-秒"
        '
        'lstCustom
        '
        Me.lstCustom.FormattingEnabled = True
        Me.lstCustom.ItemHeight = 12
        Me.lstCustom.Items.AddRange(New Object() {"YYYY－MM－DD", "YYYY年MM月DD日", "MM/DD/YY", "DD-MMM-YY", "YY年MM月DD日", "YY年MM月", "MM月DD日"})
        Me.lstCustom.Location = New System.Drawing.Point(4, 47)
        Me.lstCustom.Name = "lstCustom"
        Me.lstCustom.Size = New System.Drawing.Size(272, 100)
        Me.lstCustom.TabIndex = 2
        '
        'txtCustom
        '
        Me.txtCustom.Location = New System.Drawing.Point(3, 21)
        Me.txtCustom.Name = "txtCustom"
        Me.txtCustom.Size = New System.Drawing.Size(273, 21)
        Me.txtCustom.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(41, 12)
        Me.Label3.TabIndex = 0
        Me.Label3.Tag = "名称"
        Me.Label3.Text = "格式："
        '
        'tvClass
        '
        Me.tvClass.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvClass.HideSelection = False
        Me.tvClass.ItemHeight = 16
        Me.tvClass.LeafOnly = False
        Me.tvClass.Location = New System.Drawing.Point(3, 22)
        Me.tvClass.MultiSelect = False
        Me.tvClass.Name = "tvClass"
        Me.tvClass.Size = New System.Drawing.Size(157, 281)
        Me.tvClass.TabIndex = 1
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.SystemColors.Window
        Me.GroupBox1.Controls.Add(Me.lblSample)
        Me.GroupBox1.Location = New System.Drawing.Point(168, 22)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(282, 42)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Tag = "示例"
        Me.GroupBox1.Text = "示例"
        '
        'lblSample
        '
        Me.lblSample.AutoSize = True
        Me.lblSample.Location = New System.Drawing.Point(7, 20)
        Me.lblSample.Name = "lblSample"
        Me.lblSample.Size = New System.Drawing.Size(29, 12)
        Me.lblSample.TabIndex = 0
        Me.lblSample.Text = "12345"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 7)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(41, 12)
        Me.Label1.TabIndex = 2
        Me.Label1.Tag = "种类"
        Me.Label1.Text = "种类："
        '
        'pnlNum
        '
        Me.pnlNum.Controls.Add(Me.chkThousand)
        Me.pnlNum.Controls.Add(Me.nudDigits)
        Me.pnlNum.Controls.Add(Me.Label41)
        Me.pnlNum.Controls.Add(Me.tvNegative)
        Me.pnlNum.Controls.Add(Me.Label2)
        Me.pnlNum.Location = New System.Drawing.Point(168, 68)
        Me.pnlNum.Name = "pnlNum"
        Me.pnlNum.Size = New System.Drawing.Size(282, 235)
        Me.pnlNum.TabIndex = 4
        '
        'chkThousand
        '
        Me.chkThousand.AutoSize = True
        Me.chkThousand.Location = New System.Drawing.Point(10, 38)
        Me.chkThousand.Name = "chkThousand"
        Me.chkThousand.Size = New System.Drawing.Size(138, 16)
        Me.chkThousand.TabIndex = 5
        Me.chkThousand.Tag = "千分位"
        Me.chkThousand.Text = "是否使用千分位格式"
        Me.chkThousand.UseVisualStyleBackColor = True
        '
        'nudDigits
        '
        Me.nudDigits.Location = New System.Drawing.Point(79, 11)
        Me.nudDigits.Maximum = New Decimal(New Integer() {6, 0, 0, 0})
        Me.nudDigits.Name = "nudDigits"
        Me.nudDigits.Size = New System.Drawing.Size(48, 21)
        Me.nudDigits.TabIndex = 4
        Me.nudDigits.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.Location = New System.Drawing.Point(8, 13)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(65, 12)
        Me.Label41.TabIndex = 3
        Me.Label41.Tag = "位小数"
        Me.Label41.Text = "小数位数："
        '
        'tvNegative
        '
        Me.tvNegative.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvNegative.HideSelection = False
        Me.tvNegative.ItemHeight = 16
        Me.tvNegative.LeafOnly = False
        Me.tvNegative.Location = New System.Drawing.Point(3, 81)
        Me.tvNegative.MultiSelect = False
        Me.tvNegative.Name = "tvNegative"
        Me.tvNegative.Size = New System.Drawing.Size(276, 154)
        Me.tvNegative.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 66)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 12)
        Me.Label2.TabIndex = 2
        Me.Label2.Tag = "负数"
        Me.Label2.Text = "负数："
        '
        'pnlDate
        '
        Me.pnlDate.Controls.Add(Me.tvTimeType)
        Me.pnlDate.Controls.Add(Me.tvDateTimeType)
        Me.pnlDate.Controls.Add(Me.Label4)
        Me.pnlDate.Location = New System.Drawing.Point(168, 68)
        Me.pnlDate.Name = "pnlDate"
        Me.pnlDate.Size = New System.Drawing.Size(282, 238)
        Me.pnlDate.TabIndex = 6
        '
        'tvTimeType
        '
        Me.tvTimeType.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvTimeType.HideSelection = False
        Me.tvTimeType.ItemHeight = 16
        Me.tvTimeType.LeafOnly = False
        Me.tvTimeType.Location = New System.Drawing.Point(3, 27)
        Me.tvTimeType.MultiSelect = False
        Me.tvTimeType.Name = "tvTimeType"
        Me.tvTimeType.Size = New System.Drawing.Size(276, 208)
        Me.tvTimeType.TabIndex = 3
        '
        'tvDateTimeType
        '
        Me.tvDateTimeType.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvDateTimeType.HideSelection = False
        Me.tvDateTimeType.ItemHeight = 16
        Me.tvDateTimeType.LeafOnly = False
        Me.tvDateTimeType.Location = New System.Drawing.Point(3, 27)
        Me.tvDateTimeType.MultiSelect = False
        Me.tvDateTimeType.Name = "tvDateTimeType"
        Me.tvDateTimeType.Size = New System.Drawing.Size(276, 208)
        Me.tvDateTimeType.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(10, 12)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(41, 12)
        Me.Label4.TabIndex = 2
        Me.Label4.Tag = "显示"
        Me.Label4.Text = "显示："
        '
        'tbgAlign
        '
        Me.tbgAlign.BackColor = System.Drawing.Color.Transparent
        Me.tbgAlign.Controls.Add(Me.GroupBox2)
        Me.tbgAlign.Location = New System.Drawing.Point(4, 22)
        Me.tbgAlign.Name = "tbgAlign"
        Me.tbgAlign.Padding = New System.Windows.Forms.Padding(3)
        Me.tbgAlign.Size = New System.Drawing.Size(456, 309)
        Me.tbgAlign.TabIndex = 1
        Me.tbgAlign.Tag = "对齐"
        Me.tbgAlign.Text = "对齐"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cboAlign)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(444, 49)
        Me.GroupBox2.TabIndex = 0
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Tag = "水平对齐"
        Me.GroupBox2.Text = "水平对齐"
        '
        'cboAlign
        '
        Me.cboAlign.DisplayMember = "Text"
        Me.cboAlign.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAlign.ItemData = Nothing
        Me.cboAlign.Location = New System.Drawing.Point(78, 18)
        Me.cboAlign.Name = "cboAlign"
        Me.cboAlign.Size = New System.Drawing.Size(96, 20)
        Me.cboAlign.TabIndex = 3
        Me.cboAlign.ValueMember = "Tag"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(7, 21)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(65, 12)
        Me.Label5.TabIndex = 0
        Me.Label5.Tag = "对齐方式"
        Me.Label5.Text = "对齐方式："
        '
        'tbgFont
        '
        Me.tbgFont.BackColor = System.Drawing.Color.Transparent
        Me.tbgFont.Controls.Add(Me.cboTxtFont)
        Me.tbgFont.Controls.Add(Me.cboTxtColor)
        Me.tbgFont.Controls.Add(Me.lblTxtColor)
        Me.tbgFont.Controls.Add(Me.Label6)
        Me.tbgFont.Location = New System.Drawing.Point(4, 22)
        Me.tbgFont.Name = "tbgFont"
        Me.tbgFont.Padding = New System.Windows.Forms.Padding(3)
        Me.tbgFont.Size = New System.Drawing.Size(456, 309)
        Me.tbgFont.TabIndex = 2
        Me.tbgFont.Tag = "字形"
        Me.tbgFont.Text = "字体"
        '
        'cboTxtFont
        '
        Me.cboTxtFont.DisplayMember = "Text"
        Me.cboTxtFont.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTxtFont.ItemData = Nothing
        Me.cboTxtFont.Location = New System.Drawing.Point(54, 18)
        Me.cboTxtFont.Name = "cboTxtFont"
        Me.cboTxtFont.Size = New System.Drawing.Size(121, 20)
        Me.cboTxtFont.TabIndex = 6
        Me.cboTxtFont.ValueMember = "Tag"
        '
        'cboTxtColor
        '
        Me.cboTxtColor.BackColor = System.Drawing.Color.Black
        Me.cboTxtColor.FormattingEnabled = True
        Me.cboTxtColor.Location = New System.Drawing.Point(54, 44)
        Me.cboTxtColor.Name = "cboTxtColor"
        Me.cboTxtColor.Size = New System.Drawing.Size(121, 20)
        Me.cboTxtColor.TabIndex = 5
        '
        'lblTxtColor
        '
        Me.lblTxtColor.AutoSize = True
        Me.lblTxtColor.Location = New System.Drawing.Point(7, 47)
        Me.lblTxtColor.Name = "lblTxtColor"
        Me.lblTxtColor.Size = New System.Drawing.Size(41, 12)
        Me.lblTxtColor.TabIndex = 4
        Me.lblTxtColor.Tag = "颜色"
        Me.lblTxtColor.Text = "颜色："
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(7, 21)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(41, 12)
        Me.Label6.TabIndex = 4
        Me.Label6.Tag = "字形"
        Me.Label6.Text = "字形："
        '
        'tbgFill
        '
        Me.tbgFill.BackColor = System.Drawing.Color.Transparent
        Me.tbgFill.Controls.Add(Me.cboBgColor)
        Me.tbgFill.Controls.Add(Me.lblBgColor)
        Me.tbgFill.Location = New System.Drawing.Point(4, 22)
        Me.tbgFill.Name = "tbgFill"
        Me.tbgFill.Padding = New System.Windows.Forms.Padding(3)
        Me.tbgFill.Size = New System.Drawing.Size(456, 309)
        Me.tbgFill.TabIndex = 3
        Me.tbgFill.Tag = "填充"
        Me.tbgFill.Text = "图案"
        '
        'cboBgColor
        '
        Me.cboBgColor.FormattingEnabled = True
        Me.cboBgColor.Location = New System.Drawing.Point(78, 18)
        Me.cboBgColor.Name = "cboBgColor"
        Me.cboBgColor.Size = New System.Drawing.Size(121, 20)
        Me.cboBgColor.TabIndex = 7
        '
        'lblBgColor
        '
        Me.lblBgColor.AutoSize = True
        Me.lblBgColor.Location = New System.Drawing.Point(7, 21)
        Me.lblBgColor.Name = "lblBgColor"
        Me.lblBgColor.Size = New System.Drawing.Size(65, 12)
        Me.lblBgColor.TabIndex = 6
        Me.lblBgColor.Tag = "图案颜色"
        Me.lblBgColor.Text = "图案颜色："
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(402, 354)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 8
        Me.cmdCancel.Tag = "取消"
        Me.cmdCancel.Text = "取消"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(321, 354)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(75, 23)
        Me.cmdOk.TabIndex = 7
        Me.cmdOk.Tag = "确定"
        Me.cmdOk.Text = "确定"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'frmDgn_FldDataFormat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.ClientSize = New System.Drawing.Size(485, 383)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.TabControl1)
        Me.Name = "frmDgn_FldDataFormat"
        Me.Tag = "frmDgn_FldFormat"
        Me.Text = "数据格式"
        Me.TabControl1.ResumeLayout(False)
        Me.tpgNumeral.ResumeLayout(False)
        Me.tpgNumeral.PerformLayout()
        Me.pnlCustom.ResumeLayout(False)
        Me.pnlCustom.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.pnlNum.ResumeLayout(False)
        Me.pnlNum.PerformLayout()
        CType(Me.nudDigits, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlDate.ResumeLayout(False)
        Me.pnlDate.PerformLayout()
        Me.tbgAlign.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.tbgFont.ResumeLayout(False)
        Me.tbgFont.PerformLayout()
        Me.tbgFill.ResumeLayout(False)
        Me.tbgFill.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tpgNumeral As System.Windows.Forms.TabPage
    Friend WithEvents tbgAlign As System.Windows.Forms.TabPage
    Friend WithEvents tbgFont As System.Windows.Forms.TabPage
    Friend WithEvents tbgFill As System.Windows.Forms.TabPage
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents tvClass As Ocx11.MyTree
    Private WithEvents tvNegative As Ocx11.MyTree
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblSample As System.Windows.Forms.Label
    Friend WithEvents pnlNum As System.Windows.Forms.Panel
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents nudDigits As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkThousand As System.Windows.Forms.CheckBox
    Friend WithEvents pnlDate As System.Windows.Forms.Panel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents tvDateTimeType As Ocx11.MyTree
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cboTxtColor As System.Windows.Forms.ComboBox
    Friend WithEvents lblTxtColor As System.Windows.Forms.Label
    Friend WithEvents cboBgColor As System.Windows.Forms.ComboBox
    Friend WithEvents lblBgColor As System.Windows.Forms.Label
    Private WithEvents cboAlign As Ocx11.MyCbo
    Private WithEvents cboTxtFont As Ocx11.MyCbo
    Private WithEvents tvTimeType As Ocx11.MyTree
    Friend WithEvents cdgColor As System.Windows.Forms.ColorDialog
    Friend WithEvents pnlCustom As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lstCustom As System.Windows.Forms.ListBox
    Friend WithEvents txtCustom As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
End Class
