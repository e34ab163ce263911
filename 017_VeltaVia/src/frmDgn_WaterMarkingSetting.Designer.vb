<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_WaterMarkingSetting
    Inherits VeltaVia.BaseDialogForm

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
        Me.Label10 = New System.Windows.Forms.Label
        Me.optImage = New System.Windows.Forms.RadioButton
        Me.optText = New System.Windows.Forms.RadioButton
        Me.txtContent = New System.Windows.Forms.TextBox
        Me.Label22 = New System.Windows.Forms.Label
        Me.txtFontName = New System.Windows.Forms.TextBox
        Me.Label21 = New System.Windows.Forms.Label
        Me.btnSelFont = New System.Windows.Forms.Button
        Me.FontSize = New System.Windows.Forms.NumericUpDown
        Me.Label20 = New System.Windows.Forms.Label
        Me.btnFontColor = New System.Windows.Forms.Button
        Me.Label24 = New System.Windows.Forms.Label
        Me.Label23 = New System.Windows.Forms.Label
        Me.Angle = New System.Windows.Forms.NumericUpDown
        Me.Label25 = New System.Windows.Forms.Label
        Me.Label26 = New System.Windows.Forms.Label
        Me._Opacity = New System.Windows.Forms.NumericUpDown
        Me.Label27 = New System.Windows.Forms.Label
        Me.picPreview = New System.Windows.Forms.PictureBox
        Me.btnSelImage = New System.Windows.Forms.Button
        Me.Label28 = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.rdoCenter = New System.Windows.Forms.RadioButton
        Me.rdoBottomRight = New System.Windows.Forms.RadioButton
        Me.rdoBottomMiddle = New System.Windows.Forms.RadioButton
        Me.rdoBottomLeft = New System.Windows.Forms.RadioButton
        Me.rdoTopRight = New System.Windows.Forms.RadioButton
        Me.rdoTopMiddle = New System.Windows.Forms.RadioButton
        Me.rdoTopLeft = New System.Windows.Forms.RadioButton
        Me.Label29 = New System.Windows.Forms.Label
        Me.btnOk = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        CType(Me.FontSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Angle, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._Opacity, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPreview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(16, 18)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(65, 12)
        Me.Label10.TabIndex = 10
        Me.Label10.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175ADET")
        Me.Label10.Text = CrypterDemo.DataDecrypt("FFB09040A381B9B9B2D0B57C6F85F742DE7C")
        '
        'optImage
        '
        Me.optImage.AutoSize = True
        Me.optImage.Location = New System.Drawing.Point(152, 18)
        Me.optImage.Name = "optImage"
        Me.optImage.Size = New System.Drawing.Size(59, 16)
        Me.optImage.TabIndex = 13
        Me.optImage.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD3F373D")
        Me.optImage.Text = CrypterDemo.DataDecrypt("9F1B583E886E9F1B5F79")
        Me.optImage.UseVisualStyleBackColor = True
        '
        'optText
        '
        Me.optText.AutoSize = True
        Me.optText.Checked = True
        Me.optText.Location = New System.Drawing.Point(87, 18)
        Me.optText.Name = "optText"
        Me.optText.Size = New System.Drawing.Size(59, 16)
        Me.optText.TabIndex = 12
        Me.optText.TabStop = True
        Me.optText.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD2B413D")
        Me.optText.Text = CrypterDemo.DataDecrypt("8F3D584E886E8F3D5F79")
        Me.optText.UseVisualStyleBackColor = True
        '
        'txtContent
        '
        Me.txtContent.Location = New System.Drawing.Point(87, 44)
        Me.txtContent.Name = "txtContent"
        Me.txtContent.Size = New System.Drawing.Size(124, 21)
        Me.txtContent.TabIndex = 30
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(16, 47)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(65, 12)
        Me.Label22.TabIndex = 29
        Me.Label22.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175ADE763005F09")
        Me.Label22.Text = CrypterDemo.DataDecrypt("FFB09040A381115704A1A04E4E8A")
        '
        'txtFontName
        '
        Me.txtFontName.Location = New System.Drawing.Point(87, 77)
        Me.txtFontName.Name = "txtFontName"
        Me.txtFontName.ReadOnly = True
        Me.txtFontName.Size = New System.Drawing.Size(124, 21)
        Me.txtFontName.TabIndex = 34
        Me.txtFontName.Text = CrypterDemo.DataDecrypt("E8B64F5B4F53E8B64ECF0C471BE7")
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(16, 80)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(65, 12)
        Me.Label21.TabIndex = 33
        Me.Label21.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD5B577D537C766A315405190C4C")
        Me.Label21.Text = CrypterDemo.DataDecrypt("FFB09040A381B0684F2D5B5753519065A77A")
        '
        'btnSelFont
        '
        Me.btnSelFont.Location = New System.Drawing.Point(217, 77)
        Me.btnSelFont.Name = "btnSelFont"
        Me.btnSelFont.Size = New System.Drawing.Size(36, 23)
        Me.btnSelFont.TabIndex = 37
        Me.btnSelFont.Text = CrypterDemo.DataDecrypt("86667F16525F")
        Me.btnSelFont.UseVisualStyleBackColor = True
        '
        'FontSize
        '
        Me.FontSize.Location = New System.Drawing.Point(87, 110)
        Me.FontSize.Maximum = New Decimal(New Integer() {400, 0, 0, 0})
        Me.FontSize.Name = "FontSize"
        Me.FontSize.Size = New System.Drawing.Size(124, 21)
        Me.FontSize.TabIndex = 36
        Me.FontSize.Value = New Decimal(New Integer() {12, 0, 0, 0})
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(17, 112)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(65, 12)
        Me.Label20.TabIndex = 35
        Me.Label20.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD5B577D5426532C6212000F61")
        Me.Label20.Text = CrypterDemo.DataDecrypt("FFB09040A3817279002E53D776D80290")
        '
        'btnFontColor
        '
        Me.btnFontColor.BackColor = System.Drawing.Color.Black
        Me.btnFontColor.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnFontColor.Location = New System.Drawing.Point(87, 141)
        Me.btnFontColor.Name = "btnFontColor"
        Me.btnFontColor.Size = New System.Drawing.Size(124, 23)
        Me.btnFontColor.TabIndex = 39
        Me.btnFontColor.UseVisualStyleBackColor = False
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(17, 146)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(65, 12)
        Me.Label24.TabIndex = 38
        Me.Label24.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD5B577D547F157814FFB09040A381B9B9B27A")
        Me.Label24.Text = CrypterDemo.DataDecrypt("FFB09040A38165B250015B577F169038")
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.ForeColor = System.Drawing.Color.Blue
        Me.Label23.Location = New System.Drawing.Point(156, 176)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(59, 12)
        Me.Label23.TabIndex = 42
        Me.Label23.Text = CrypterDemo.DataDecrypt("8BBE1755001635EC892653721A")
        '
        'Angle
        '
        Me.Angle.Location = New System.Drawing.Point(87, 174)
        Me.Angle.Maximum = New Decimal(New Integer() {359, 0, 0, 0})
        Me.Angle.Name = "Angle"
        Me.Angle.Size = New System.Drawing.Size(63, 21)
        Me.Angle.TabIndex = 41
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(17, 176)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(65, 12)
        Me.Label25.TabIndex = 40
        Me.Label25.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD9F318015774F87")
        Me.Label25.Text = CrypterDemo.DataDecrypt("FFB09040A381BE5430260314CE085473")
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.ForeColor = System.Drawing.Color.Blue
        Me.Label26.Location = New System.Drawing.Point(157, 209)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(59, 12)
        Me.Label26.TabIndex = 47
        Me.Label26.Text = CrypterDemo.DataDecrypt("8BBE1755001635EC892653724E0D08BE")
        '
        '_Opacity
        '
        Me._Opacity.Location = New System.Drawing.Point(87, 204)
        Me._Opacity.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me._Opacity.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me._Opacity.Name = "_Opacity"
        Me._Opacity.Size = New System.Drawing.Size(63, 21)
        Me._Opacity.TabIndex = 46
        Me._Opacity.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(29, 206)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(53, 12)
        Me.Label27.TabIndex = 45
        Me.Label27.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD5FC573B0EC90009B0C")
        Me.Label27.Text = CrypterDemo.DataDecrypt("fFB09040A381A465F64E0948")
        '
        'picPreview
        '
        Me.picPreview.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picPreview.Location = New System.Drawing.Point(339, 16)
        Me.picPreview.Name = "picPreview"
        Me.picPreview.Size = New System.Drawing.Size(100, 92)
        Me.picPreview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picPreview.TabIndex = 51
        Me.picPreview.TabStop = False
        '
        'btnSelImage
        '
        Me.btnSelImage.Location = New System.Drawing.Point(468, 18)
        Me.btnSelImage.Name = "btnSelImage"
        Me.btnSelImage.Size = New System.Drawing.Size(37, 23)
        Me.btnSelImage.TabIndex = 50
        Me.btnSelImage.Text = CrypterDemo.DataDecrypt("86667F165BFE50CF")
        Me.btnSelImage.UseVisualStyleBackColor = True
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(268, 18)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(65, 12)
        Me.Label28.TabIndex = 49
        Me.Label28.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD7FE462336D25341A04")
        Me.Label28.Text = CrypterDemo.DataDecrypt("FFB09040A381B658FE76088102845EDB")
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.rdoCenter)
        Me.Panel1.Controls.Add(Me.rdoBottomRight)
        Me.Panel1.Controls.Add(Me.rdoBottomMiddle)
        Me.Panel1.Controls.Add(Me.rdoBottomLeft)
        Me.Panel1.Controls.Add(Me.rdoTopRight)
        Me.Panel1.Controls.Add(Me.rdoTopMiddle)
        Me.Panel1.Controls.Add(Me.rdoTopLeft)
        Me.Panel1.Location = New System.Drawing.Point(339, 122)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(166, 97)
        Me.Panel1.TabIndex = 53
        '
        'rdoCenter
        '
        Me.rdoCenter.AutoSize = True
        Me.rdoCenter.Checked = True
        Me.rdoCenter.Location = New System.Drawing.Point(6, 76)
        Me.rdoCenter.Name = "rdoCenter"
        Me.rdoCenter.Size = New System.Drawing.Size(47, 16)
        Me.rdoCenter.TabIndex = 6
        Me.rdoCenter.TabStop = True
        Me.rdoCenter.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD73583901636E3D")
        Me.rdoCenter.Text = CrypterDemo.DataDecrypt("3D4787155B9E")
        Me.rdoCenter.UseVisualStyleBackColor = True
        '
        'rdoBottomRight
        '
        Me.rdoBottomRight.AutoSize = True
        Me.rdoBottomRight.Location = New System.Drawing.Point(82, 53)
        Me.rdoBottomRight.Name = "rdoBottomRight"
        Me.rdoBottomRight.Size = New System.Drawing.Size(59, 16)
        Me.rdoBottomRight.TabIndex = 5
        Me.rdoBottomRight.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD5E553D58763890B33806516B")
        Me.rdoBottomRight.Text = CrypterDemo.DataDecrypt("5E558E0055F36B627684")
        Me.rdoBottomRight.UseVisualStyleBackColor = True
        '
        'rdoBottomMiddle
        '
        Me.rdoBottomMiddle.AutoSize = True
        Me.rdoBottomMiddle.Location = New System.Drawing.Point(6, 53)
        Me.rdoBottomMiddle.Name = "rdoBottomMiddle"
        Me.rdoBottomMiddle.Size = New System.Drawing.Size(47, 16)
        Me.rdoBottomMiddle.TabIndex = 4
        Me.rdoBottomMiddle.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD5E5590456C890389")
        Me.rdoBottomMiddle.Text = CrypterDemo.DataDecrypt("5E558E003D4787155B9E")
        Me.rdoBottomMiddle.UseVisualStyleBackColor = True
        '
        'rdoBottomLeft
        '
        Me.rdoBottomLeft.AutoSize = True
        Me.rdoBottomLeft.Location = New System.Drawing.Point(83, 28)
        Me.rdoBottomLeft.Name = "rdoBottomLeft"
        Me.rdoBottomLeft.Size = New System.Drawing.Size(59, 16)
        Me.rdoBottomLeft.TabIndex = 3
        Me.rdoBottomLeft.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD5E5590529168")
        Me.rdoBottomLeft.Text = CrypterDemo.DataDecrypt("5E559C0055F36B627684")
        Me.rdoBottomLeft.UseVisualStyleBackColor = True
        '
        'rdoTopRight
        '
        Me.rdoTopRight.AutoSize = True
        Me.rdoTopRight.Location = New System.Drawing.Point(5, 29)
        Me.rdoTopRight.Name = "rdoTopRight"
        Me.rdoTopRight.Size = New System.Drawing.Size(59, 16)
        Me.rdoTopRight.TabIndex = 2
        Me.rdoTopRight.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD90618A0281C2796ECE0B6144")
        Me.rdoTopRight.Text = CrypterDemo.DataDecrypt("908255FF4E1B6B627684")
        Me.rdoTopRight.UseVisualStyleBackColor = True
        '
        'rdoTopMiddle
        '
        Me.rdoTopMiddle.AutoSize = True
        Me.rdoTopMiddle.Location = New System.Drawing.Point(83, 7)
        Me.rdoTopMiddle.Name = "rdoTopMiddle"
        Me.rdoTopMiddle.Size = New System.Drawing.Size(47, 16)
        Me.rdoTopMiddle.TabIndex = 1
        Me.rdoTopMiddle.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD90618A028135528279A1706905")
        Me.rdoTopMiddle.Text = CrypterDemo.DataDecrypt("908255FF52863D4787155B9E")
        Me.rdoTopMiddle.UseVisualStyleBackColor = True
        '
        'rdoTopLeft
        '
        Me.rdoTopLeft.AutoSize = True
        Me.rdoTopLeft.Location = New System.Drawing.Point(4, 7)
        Me.rdoTopLeft.Name = "rdoTopLeft"
        Me.rdoTopLeft.Size = New System.Drawing.Size(59, 16)
        Me.rdoTopLeft.TabIndex = 0
        Me.rdoTopLeft.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD90618A02812C5366030513441755A17070")
        Me.rdoTopLeft.Text = CrypterDemo.DataDecrypt("908255FF53D36B627684")
        Me.rdoTopLeft.UseVisualStyleBackColor = True
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(292, 122)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(41, 12)
        Me.Label29.TabIndex = 52
        Me.Label29.Tag = CrypterDemo.DataDecrypt("1F5312000E5837335F1755A175AD908062945712")
        Me.Label29.Text = CrypterDemo.DataDecrypt("FFB09040A3817E53572C663D533F")
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(349, 252)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 54
        Me.btnOk.Text = CrypterDemo.DataDecrypt("860270815E55")
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(430, 252)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 55
        Me.btnCancel.Text = CrypterDemo.DataDecrypt("6D88536457285496")
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmDgn_WaterMarkingSetting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(518, 283)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Label29)
        Me.Controls.Add(Me.picPreview)
        Me.Controls.Add(Me.btnSelImage)
        Me.Controls.Add(Me.Label28)
        Me.Controls.Add(Me.Label26)
        Me.Controls.Add(Me._Opacity)
        Me.Controls.Add(Me.Label27)
        Me.Controls.Add(Me.Label23)
        Me.Controls.Add(Me.Angle)
        Me.Controls.Add(Me.Label25)
        Me.Controls.Add(Me.btnFontColor)
        Me.Controls.Add(Me.Label24)
        Me.Controls.Add(Me.btnSelFont)
        Me.Controls.Add(Me.FontSize)
        Me.Controls.Add(Me.Label20)
        Me.Controls.Add(Me.txtFontName)
        Me.Controls.Add(Me.Label21)
        Me.Controls.Add(Me.txtContent)
        Me.Controls.Add(Me.Label22)
        Me.Controls.Add(Me.optImage)
        Me.Controls.Add(Me.optText)
        Me.Controls.Add(Me.Label10)
        Me.Name = "frmDgn_WaterMarkingSetting"
        Me.Text = CrypterDemo.DataDecrypt("54E453E4E3B18F3D555E5BC14EAC6C1455E34EAC52A255B56CF4521C5001")
        CType(Me.FontSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Angle, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._Opacity, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPreview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents optImage As System.Windows.Forms.RadioButton
    Friend WithEvents optText As System.Windows.Forms.RadioButton
    Friend WithEvents txtContent As System.Windows.Forms.TextBox
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents txtFontName As System.Windows.Forms.TextBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents btnSelFont As System.Windows.Forms.Button
    Friend WithEvents FontSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents btnFontColor As System.Windows.Forms.Button
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Angle As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents _Opacity As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents picPreview As System.Windows.Forms.PictureBox
    Friend WithEvents btnSelImage As System.Windows.Forms.Button
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents rdoCenter As System.Windows.Forms.RadioButton
    Friend WithEvents rdoBottomRight As System.Windows.Forms.RadioButton
    Friend WithEvents rdoBottomMiddle As System.Windows.Forms.RadioButton
    Friend WithEvents rdoBottomLeft As System.Windows.Forms.RadioButton
    Friend WithEvents rdoTopRight As System.Windows.Forms.RadioButton
    Friend WithEvents rdoTopMiddle As System.Windows.Forms.RadioButton
    Friend WithEvents rdoTopLeft As System.Windows.Forms.RadioButton
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
