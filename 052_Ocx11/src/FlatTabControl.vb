''' <summary>
''' Draws a TabControl entirely by itself: a flat background, a border around the page area, and
''' tabs with clipped corners, each with an optional image and centred text. OnPaint calls
''' DrawTagControl, which fills the background, draws the border and calls DrawTabs for each tab.
''' DrawTabs takes its fill and text colours from GetTabBgColor and GetTabFontColor.
''' SelectedColorStyle picks those colours: 0 uses each page's own colours, while other values give
''' the selected tab special colours. Style 1 also makes AdjustProp recolour the pages and border.
''' Changing the selection invalidates the control so the colours are redrawn.
''' </summary>
Public Class FlatTabControl
	Inherits System.Windows.Forms.TabControl

	Public Sub New()
		MyBase.New()
		' This call is required by the Windows Form Designer.
		InitializeComponent()
		' Add any initialization after the InitializeComponent() call.
		SetStyle(ControlStyles.AllPaintingInWmPaint, True)
		SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
		SetStyle(ControlStyles.StandardDoubleClick, True)
		SetStyle(ControlStyles.ResizeRedraw, True)
		SetStyle(ControlStyles.UserPaint, True)

		m_bReDraw = True
	End Sub

	Private m_bReDraw As Boolean
	Public Property ReDraw() As Boolean
		Get
			Return Me.m_bReDraw
		End Get
		Set(ByVal value As Boolean)
			Me.m_bReDraw = value
		End Set
	End Property

	Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
		' With ReDraw off, even the base painting is skipped, so the control is left unpainted
		' until ReDraw is set again and the control is invalidated.
		If Me.m_bReDraw = False Then Return

		MyBase.OnPaint(e)

		DrawTagControl(e.Graphics)
	End Sub

	Private m_oBackColor As System.Drawing.Color = SystemColors.Control
	Public Property BackColors() As System.Drawing.Color
		Get
			Return m_oBackColor
		End Get
		Set(ByVal Value As Color)
			m_oBackColor = Value
		End Set
	End Property

	Private m_iBorderWidth As Integer = SystemInformation.Border3DSize.Width
	Public Property BorderWidth() As Integer
		Get
			Return m_iBorderWidth
		End Get
		Set(ByVal Value As Integer)
			m_iBorderWidth = Value
		End Set
	End Property

	Private m_oBorderColor As System.Drawing.Color = SystemColors.ControlDark
	Public Property BorderColor() As System.Drawing.Color
		Get
			Return m_oBorderColor
		End Get
		Set(ByVal Value As Color)
			m_oBorderColor = Value
		End Set
	End Property

	Private m_oSelectedTabBgColor As System.Drawing.Color = SystemColors.ControlLightLight
	Public Property SelectedTabBgColor() As System.Drawing.Color
		Get
			Return m_oSelectedTabBgColor
		End Get
		Set(ByVal Value As System.Drawing.Color)
			m_oSelectedTabBgColor = Value
			AdjustProp()
		End Set
	End Property

	Private m_oUnselectedTabBgColor As System.Drawing.Color = SystemColors.Control
	Public Property UnselectedTabBgColor() As System.Drawing.Color
		Get
			Return m_oUnselectedTabBgColor
		End Get
		Set(ByVal Value As System.Drawing.Color)
			m_oUnselectedTabBgColor = Value
		End Set
	End Property

	Private m_oSelectedTabFontColor As System.Drawing.Color = SystemColors.ControlText
	Public Property SelectedTabFontColor() As System.Drawing.Color
		Get
			Return m_oSelectedTabFontColor
		End Get
		Set(ByVal Value As System.Drawing.Color)
			m_oSelectedTabFontColor = Value
		End Set
	End Property

	Private m_iSelectedColorStyle As Integer
	Public Property SelectedColorStyle() As Integer
		Get
			Return m_iSelectedColorStyle
		End Get
		Set(ByVal Value As Integer)
			m_iSelectedColorStyle = Value
			AdjustProp()
		End Set
	End Property

	''' <summary>
	''' Only style 1 acts: the border takes the background colour and every page present at this
	''' moment gets SelectedTabBgColor. Pages added later keep their own colour.
	''' </summary>
	Private Sub AdjustProp()
		If m_iSelectedColorStyle = 1 Then
			m_oBorderColor = m_oBackColor
			For i As Integer = 0 To TabCount - 1
				TabPages(i).BackColor = m_oSelectedTabBgColor
			Next
		End If
	End Sub

	''' <summary>
	''' Under a non-zero style, the selected tab uses its page's BackColor, which style 1 has set to
	''' SelectedTabBgColor; every other tab uses UnselectedTabBgColor.
	''' </summary>
	Private Function GetTabBgColor(ByVal tIndex As Integer) As Color
		If m_iSelectedColorStyle = 0 Then
			Return (TabPages(tIndex).BackColor)
		ElseIf Me.SelectedIndex = tIndex Then
			Return (TabPages(tIndex).BackColor)
		Else
			Return (m_oUnselectedTabBgColor)
		End If
	End Function

	''' <summary>
	''' SelectedTabFontColor applies only to the selected tab and only when the style is non-zero;
	''' every other case uses the page's ForeColor.
	''' </summary>
	Private Function GetTabFontColor(ByVal tIndex As Integer) As Color
		If Me.SelectedIndex = tIndex Then
			If m_iSelectedColorStyle = 0 Then
				Return (TabPages(tIndex).ForeColor)
			Else
				Return (m_oSelectedTabFontColor)
			End If
		Else
			Return (TabPages(tIndex).ForeColor)
		End If
	End Function

	Sub DrawTagControl(ByVal g As Graphics)
		If Me.Visible = False Then Exit Sub

		'画背景
		Dim ClientRect As Rectangle = Me.ClientRectangle
		Dim brush As New SolidBrush(BackColors)
		g.FillRectangle(brush, ClientRect)
		brush.Dispose()

		'画TabPage工作区间边框
		Dim rect As Rectangle = Me.DisplayRectangle
		Dim pen As New Drawing.Pen(BorderColor, BorderWidth)
		' The border is drawn just outside the page area; with DisplayRectangle (4,24,192,172) and
		' BorderWidth 2, the rectangle becomes (2,22,196,176).
		rect.Inflate(BorderWidth, BorderWidth)
		g.DrawRectangle(pen, rect)
		pen.Dispose()

		'画Tab标签
		If Me.TabCount > 0 Then
			For i As Integer = 0 To Me.TabCount - 1
				DrawTabs(g, Me.TabPages(i), i)
			Next
		End If

		If Me.SelectedTab IsNot Nothing Then
			Dim t As TabPage = Me.SelectedTab
			Dim c As Color = t.BackColor
			Dim p As New Pen(c)
			' Two one-pixel outlines in the selected page's BackColor are drawn just inside the
			' border, the second one pixel smaller.
			rect.Offset(1, 1)
			rect.Width -= 2
			rect.Height -= 2
			g.DrawRectangle(p, rect)
			rect.Width -= 1
			rect.Height -= 1
			g.DrawRectangle(p, rect)
			p.Dispose()
		End If
	End Sub

	Sub DrawTabs(ByVal g As Graphics, ByVal tabpage As TabPage, ByVal tIndex As Integer)

		Dim trect As Rectangle = Me.GetTabRect(tIndex)
		Dim trectf As RectangleF = CType(Me.GetTabRect(tIndex), RectangleF)

		Dim p1 As Point
		Dim p2 As Point
		Dim p3 As Point
		Dim p4 As Point
		Dim p5 As Point
		Dim p6 As Point
		Dim p7 As Point


		If (Me.Alignment = TabAlignment.Top) Then
			' Outline of a top tab, traced from bottom-left up and around: corners are cut by 3
			' pixels, the sides reach 2 pixels below the tab rectangle into the border, and the
			' left edge is moved right by BorderWidth.
			p1 = New Point(trect.Left + Me.BorderWidth, trect.Bottom + 2)
			p2 = New Point(trect.Left + Me.BorderWidth, trect.Top + 3)
			p3 = New Point(trect.Left + Me.BorderWidth + 3, trect.Top)
			p4 = New Point(trect.Right - 3, trect.Top)
			p5 = New Point(trect.Right, trect.Top + 3)
			p6 = New Point(trect.Right, trect.Bottom + 2)
			p7 = p1
		ElseIf (Me.Alignment = TabAlignment.Bottom) Then
			' Bottom tabs are the mirror image: traced from 2 pixels below the tab's top, with the
			' cut corners along its bottom edge.
			p1 = New Point(trect.Left, trect.Top + 2)
			p2 = New Point(trect.Left, trect.Bottom - 3)
			p3 = New Point(trect.Left + 3, trect.Bottom)
			p4 = New Point(trect.Right - 3, trect.Bottom)
			p5 = New Point(trect.Right, trect.Bottom - 3)
			p6 = New Point(trect.Right, trect.Top + 2)
			p7 = p1
		End If

		Dim br As SolidBrush

		Dim points() As Point = {p1, p2, p3, p4, p5, p6, p7}
		Dim c As Color = GetTabBgColor(tIndex)
		br = New SolidBrush(c)
		g.FillPolygon(br, points)
		br.Dispose()

		points = {p1, p2, p3, p4, p5, p6}
		Dim p As New Drawing.Pen(BorderColor, BorderWidth)
		g.DrawPolygon(p, points)
		p.Dispose()

		'Image
		If tabpage.ImageIndex >= 0 Then
			' Needs ImageList to be set whenever ImageIndex is 0 or more. The image sits 8 pixels
			' in and is centred vertically; the text area then starts after it. For a tab at X=2,
			' Width=80 with a 16-pixel image, the image is drawn at X=10 and the text area becomes
			' X=26, Width=56.
			Dim left As Integer = 8

			Dim img As Image = Me.ImageList.Images(tabpage.ImageIndex)

			Dim top As Single = trectf.Y + (trectf.Height - img.Height) / 2 + 1
			g.DrawImage(img, New PointF(left + trectf.X, top))
			trectf.X += left + img.Width
			trectf.Width = (trectf.Width - left - img.Width)
		End If

		'Text
		Dim sf As New StringFormat
		' Text is centred both ways within whatever part of the tab the image left free, using the
		' control's Font.
		sf.Alignment = StringAlignment.Center
		sf.LineAlignment = StringAlignment.Center
		br = New SolidBrush(GetTabFontColor(tIndex))
		g.DrawString(Me.TabPages(tIndex).Text, Me.Font, br, trectf, sf)
		br.Dispose()
		sf.Dispose()

	End Sub

	Private Sub FlatControl_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SelectedIndexChanged
		' A full repaint is needed because the old and new selected tabs both change colour.
		Me.Invalidate()
	End Sub
End Class
