<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IdCardReaderForm
    Inherits System.Windows.Forms.Form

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(IdCardReaderForm))
        Me.lb_name = New System.Windows.Forms.Label()
        Me.lb_sex = New System.Windows.Forms.Label()
        Me.lb_ethnic = New System.Windows.Forms.Label()
        Me.lb_year = New System.Windows.Forms.Label()
        Me.lb_month = New System.Windows.Forms.Label()
        Me.lb_day = New System.Windows.Forms.Label()
        Me.lb_addr = New System.Windows.Forms.Label()
        Me.lb_id = New System.Windows.Forms.Label()
        Me.lb_office = New System.Windows.Forms.Label()
        Me.lb_date = New System.Windows.Forms.Label()
        Me.lb_newaddr = New System.Windows.Forms.Label()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lb_state = New System.Windows.Forms.Label()
        Me.pic_photo = New System.Windows.Forms.PictureBox()
        Me.pic_state = New System.Windows.Forms.PictureBox()
        Me.t_Reader = New System.Windows.Forms.Timer(Me.components)
        CType(Me.pic_photo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pic_state, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lb_name
        '
        Me.lb_name.BackColor = System.Drawing.Color.Transparent
        Me.lb_name.Font = New System.Drawing.Font("微软雅黑", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lb_name.Location = New System.Drawing.Point(108, 43)
        Me.lb_name.Name = "lb_name"
        Me.lb_name.Size = New System.Drawing.Size(151, 22)
        Me.lb_name.TabIndex = 0
        '
        'lb_sex
        '
        Me.lb_sex.BackColor = System.Drawing.Color.Transparent
        Me.lb_sex.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lb_sex.Location = New System.Drawing.Point(109, 79)
        Me.lb_sex.Name = "lb_sex"
        Me.lb_sex.Size = New System.Drawing.Size(53, 26)
        Me.lb_sex.TabIndex = 1
        '
        'lb_ethnic
        '
        Me.lb_ethnic.BackColor = System.Drawing.Color.Transparent
        Me.lb_ethnic.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lb_ethnic.Location = New System.Drawing.Point(215, 79)
        Me.lb_ethnic.Name = "lb_ethnic"
        Me.lb_ethnic.Size = New System.Drawing.Size(34, 26)
        Me.lb_ethnic.TabIndex = 2
        '
        'lb_year
        '
        Me.lb_year.BackColor = System.Drawing.Color.Transparent
        Me.lb_year.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lb_year.Location = New System.Drawing.Point(109, 114)
        Me.lb_year.Name = "lb_year"
        Me.lb_year.Size = New System.Drawing.Size(51, 24)
        Me.lb_year.TabIndex = 3
        '
        'lb_month
        '
        Me.lb_month.BackColor = System.Drawing.Color.Transparent
        Me.lb_month.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lb_month.Location = New System.Drawing.Point(175, 114)
        Me.lb_month.Name = "lb_month"
        Me.lb_month.Size = New System.Drawing.Size(31, 22)
        Me.lb_month.TabIndex = 4
        '
        'lb_day
        '
        Me.lb_day.BackColor = System.Drawing.Color.Transparent
        Me.lb_day.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lb_day.Location = New System.Drawing.Point(225, 114)
        Me.lb_day.Name = "lb_day"
        Me.lb_day.Size = New System.Drawing.Size(34, 19)
        Me.lb_day.TabIndex = 5
        '
        'lb_addr
        '
        Me.lb_addr.BackColor = System.Drawing.Color.Transparent
        Me.lb_addr.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lb_addr.Location = New System.Drawing.Point(109, 148)
        Me.lb_addr.Name = "lb_addr"
        Me.lb_addr.Size = New System.Drawing.Size(197, 49)
        Me.lb_addr.TabIndex = 6
        '
        'lb_id
        '
        Me.lb_id.BackColor = System.Drawing.Color.Transparent
        Me.lb_id.Font = New System.Drawing.Font("微软雅黑", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lb_id.Location = New System.Drawing.Point(174, 213)
        Me.lb_id.Name = "lb_id"
        Me.lb_id.Size = New System.Drawing.Size(224, 27)
        Me.lb_id.TabIndex = 7
        '
        'lb_office
        '
        Me.lb_office.BackColor = System.Drawing.Color.Transparent
        Me.lb_office.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lb_office.Location = New System.Drawing.Point(195, 444)
        Me.lb_office.Name = "lb_office"
        Me.lb_office.Size = New System.Drawing.Size(192, 25)
        Me.lb_office.TabIndex = 8
        '
        'lb_date
        '
        Me.lb_date.BackColor = System.Drawing.Color.Transparent
        Me.lb_date.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lb_date.Location = New System.Drawing.Point(195, 471)
        Me.lb_date.Name = "lb_date"
        Me.lb_date.Size = New System.Drawing.Size(192, 26)
        Me.lb_date.TabIndex = 9
        '
        'lb_newaddr
        '
        Me.lb_newaddr.BackColor = System.Drawing.Color.Transparent
        Me.lb_newaddr.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lb_newaddr.Location = New System.Drawing.Point(195, 495)
        Me.lb_newaddr.Name = "lb_newaddr"
        Me.lb_newaddr.Size = New System.Drawing.Size(192, 44)
        Me.lb_newaddr.TabIndex = 10
        '
        'btnOk
        '
        Me.btnOk.Font = New System.Drawing.Font("微软雅黑", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btnOk.Location = New System.Drawing.Point(508, 487)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(163, 52)
        Me.btnOk.TabIndex = 11
        Me.btnOk.Text = "确定"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("宋体", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label1.Location = New System.Drawing.Point(504, 43)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 21)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "状态："
        '
        'lb_state
        '
        Me.lb_state.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lb_state.Location = New System.Drawing.Point(508, 85)
        Me.lb_state.Name = "lb_state"
        Me.lb_state.Size = New System.Drawing.Size(163, 174)
        Me.lb_state.TabIndex = 13
        '
        'pic_photo
        '
        Me.pic_photo.BackColor = System.Drawing.Color.Transparent
        Me.pic_photo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.pic_photo.Location = New System.Drawing.Point(312, 43)
        Me.pic_photo.Name = "pic_photo"
        Me.pic_photo.Size = New System.Drawing.Size(111, 140)
        Me.pic_photo.TabIndex = 14
        Me.pic_photo.TabStop = False
        '
        'pic_state
        '
        Me.pic_state.BackColor = System.Drawing.Color.Transparent
        Me.pic_state.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.pic_state.Image = CType(resources.GetObject("pic_state.Image"), System.Drawing.Image)
        Me.pic_state.Location = New System.Drawing.Point(573, 37)
        Me.pic_state.Name = "pic_state"
        Me.pic_state.Size = New System.Drawing.Size(35, 33)
        Me.pic_state.TabIndex = 15
        Me.pic_state.TabStop = False
        '
        't_Reader
        '
        Me.t_Reader.Interval = 1000
        '
        'IdCardReaderForm
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = Global.PribeVo.My.Resources.Resources.IdCardBlue
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ClientSize = New System.Drawing.Size(710, 575)
        Me.Controls.Add(Me.pic_state)
        Me.Controls.Add(Me.pic_photo)
        Me.Controls.Add(Me.lb_state)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.lb_newaddr)
        Me.Controls.Add(Me.lb_date)
        Me.Controls.Add(Me.lb_office)
        Me.Controls.Add(Me.lb_id)
        Me.Controls.Add(Me.lb_addr)
        Me.Controls.Add(Me.lb_day)
        Me.Controls.Add(Me.lb_month)
        Me.Controls.Add(Me.lb_year)
        Me.Controls.Add(Me.lb_ethnic)
        Me.Controls.Add(Me.lb_sex)
        Me.Controls.Add(Me.lb_name)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "IdCardReaderForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "身份证阅读器"
        CType(Me.pic_photo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pic_state, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lb_name As System.Windows.Forms.Label
    Friend WithEvents lb_sex As System.Windows.Forms.Label
    Friend WithEvents lb_ethnic As System.Windows.Forms.Label
    Friend WithEvents lb_year As System.Windows.Forms.Label
    Friend WithEvents lb_month As System.Windows.Forms.Label
    Friend WithEvents lb_day As System.Windows.Forms.Label
    Friend WithEvents lb_addr As System.Windows.Forms.Label
    Friend WithEvents lb_id As System.Windows.Forms.Label
    Friend WithEvents lb_office As System.Windows.Forms.Label
    Friend WithEvents lb_date As System.Windows.Forms.Label
    Friend WithEvents lb_newaddr As System.Windows.Forms.Label
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lb_state As System.Windows.Forms.Label
    Friend WithEvents pic_photo As System.Windows.Forms.PictureBox
    Friend WithEvents pic_state As System.Windows.Forms.PictureBox
    Friend WithEvents t_Reader As System.Windows.Forms.Timer
End Class
