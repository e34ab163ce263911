Option Compare Text
Imports System.Globalization
Imports System.Xml

''' <summary>
''' A node of the workflow diagram (053's Uo_BaseGraphic, drawn for 017's frmDgn_wf and frmDm_DependStru and for
''' ObtaTor): a box with its text, picture and style, the keys of the connectors (CLine) that end on it, and the anchor
''' points the connectors attach to: 0 top-left, then clockwise 1 top, 2 top-right, 3 right, 4 bottom-right, 5 bottom, 6
''' bottom-left, 7 left; 8 and 9 on the top edge and 10 and 11 on the bottom edge at a quarter and three quarters. A drag
''' moves the box (State Center) or, from an edge, moves that edge. Style is the task kind frmDgn_wf draws: 1 task, 2
''' merge, 3 joint, 4 embedded, 5 transfer, 6 end.
''' </summary>
Public Class CShape
    Public Const iMergeTask As Integer = 2
    Public Const iJointTask As Integer = 3
    Public Const iTransferTask As Integer = 5
    Public Const iEndTask As Integer = 6
    Public Enum CESEnum_MoveDir
        Stoped = 0
        Up = 1
        Down = 2
        Left = 3
        Right = 4
        Center = 5
        Middle = 6
    End Enum

    Private Const EdgeZone As Single = 4
    Private Const MinSize As Single = 20

    Private m_left, m_top, m_width, m_height As Single
    Private m_parent As Uo_BaseGraphic
    Private m_hitX, m_hitY As Single

    Public Property Key As String = ""
    Public Property Text As String = ""
    Public Property ImgPath As String = ""
    Public Property Style As Integer = 7
    Public Property TextAlign As CESEnum_TextAlign = CESEnum_TextAlign.alignMiddle
    ''' <summary>The node's font, text colour and fill, as MakeStyleXml writes them.</summary>
    Public Property NodeStyle As String = ""
    Public Property Selected As Boolean

    ''' <summary>The workflow designer's (frmDgn_wf) names: whether it is selected, whether its selection marks show
    ''' (it sets both together; the marks are drawn by Selected), and the hit test.</summary>
    Public Property IfSelected As Boolean
        Get
            Return Selected
        End Get
        Set(value As Boolean)
            Selected = value
        End Set
    End Property

    Public Property Visible As Boolean

    Public Function IsPointExist(ByVal x As Single, ByVal y As Single) As Boolean
        Return CheckOnArea(x, y)
    End Function
    Public Property Checked As Boolean
    Public Property Moved As Boolean
    ''' <summary>What a drag does: Center moves the box, Up/Down/Left/Right move that edge.</summary>
    Public Property State As CESEnum_MoveDir
    ''' <summary>The keys of the connectors that end on this node, comma separated.</summary>
    Public Property Lines As String = ""

    ''' <summary>The centre of the box.</summary>
    Public ReadOnly Property X As Single
        Get
            Return m_left + m_width / 2
        End Get
    End Property

    Public ReadOnly Property Y As Single
        Get
            Return m_top + m_height / 2
        End Get
    End Property

    ''' <summary>The box's size (the workflow designer copies a task at half of it).</summary>
    Public ReadOnly Property Width As Single
        Get
            Return m_width
        End Get
    End Property

    Public ReadOnly Property Height As Single
        Get
            Return m_height
        End Get
    End Property

    ''' <summary>Places the box with its top-left corner at (x, y) on the diagram parent.</summary>
    Public Sub Add(x As Single, y As Single, parent As Uo_BaseGraphic, g As Graphics, width As Single, height As Single)
        m_parent = parent
        m_left = x
        m_top = y
        m_width = width
        m_height = height
    End Sub

    ''' <summary>Widens and heightens the box so that its text (and picture) fit.</summary>
    Public Sub SetFWidthHeight(g As Graphics)
        Dim sz As SizeF = g.MeasureString(Text, NodeFont())
        Dim img As Image = LoadImage()
        Dim w As Single = sz.Width + 16
        Dim h As Single = sz.Height + 12
        If img IsNot Nothing Then
            w = Math.Max(w, img.Width + 16)
            h += img.Height
            img.Dispose()
        End If
        m_width = Math.Max(m_width, w)
        m_height = Math.Max(m_height, h)
    End Sub

    Public Sub AddLine(keys As String)
        For Each k As String In Split(keys, ",")
            If k <> "" AndAlso Array.IndexOf(Split(Lines, ","), k) < 0 Then Lines = If(Lines = "", k, Lines & "," & k)
        Next
    End Sub

    Public Sub RemoveLine(key As String)
        Lines = String.Join(",", Split(Lines, ",").Where(Function(k) k <> "" AndAlso k <> key))
    End Sub

    ''' <summary>Takes the node off its diagram, with the connectors that end on it: the workflow designer (frmDgn_wf)
    ''' deletes a task so, and a new one that the process refused.</summary>
    Public Sub Delete()
        m_parent.RemoveShape(Key)
    End Sub

    Public Function GetPoint(pid As Integer) As CPoint
        Dim r As Single = m_left + m_width, b As Single = m_top + m_height
        Dim p As New CPoint
        Select Case pid
            Case 0 : p.SetPoint(m_left, m_top)
            Case 1 : p.SetPoint(X, m_top)
            Case 2 : p.SetPoint(r, m_top)
            Case 3 : p.SetPoint(r, Y)
            Case 4 : p.SetPoint(r, b)
            Case 5 : p.SetPoint(X, b)
            Case 6 : p.SetPoint(m_left, b)
            Case 7 : p.SetPoint(m_left, Y)
            Case 8 : p.SetPoint(m_left + m_width / 4, m_top)
            Case 9 : p.SetPoint(m_left + m_width * 3 / 4, m_top)
            Case 10 : p.SetPoint(m_left + m_width / 4, b)
            Case Else : p.SetPoint(m_left + m_width * 3 / 4, b)
        End Select
        Return p
    End Function

    ''' <summary>
    ''' Whether (x, y) is on the box (its edges included). pid gets the anchor a connector dropped there attaches to; the
    ''' point is kept as the start of a drag, and State tells whether the drag moves the box or one edge.
    ''' </summary>
    Public Function CheckOnArea(x As Single, y As Single, Optional ByRef pid As Integer = 0) As Boolean
        If x < m_left - EdgeZone OrElse x > m_left + m_width + EdgeZone OrElse y < m_top - EdgeZone OrElse y > m_top + m_height + EdgeZone Then Return False
        Dim best As Double = Double.MaxValue
        For Each id As Integer In {1, 3, 5, 7, 8, 9, 10, 11}
            Dim p As CPoint = GetPoint(id)
            Dim d As Double = (p.X - x) ^ 2 + (p.Y - y) ^ 2
            If d < best Then
                best = d
                pid = id
            End If
        Next
        m_hitX = x
        m_hitY = y
        State = ZoneAt(x, y)
        Return True
    End Function

    Private Function ZoneAt(x As Single, y As Single) As CESEnum_MoveDir
        If Math.Abs(x - (m_left + m_width)) <= EdgeZone Then Return CESEnum_MoveDir.Right
        If Math.Abs(y - (m_top + m_height)) <= EdgeZone Then Return CESEnum_MoveDir.Down
        If Math.Abs(x - m_left) <= EdgeZone Then Return CESEnum_MoveDir.Left
        If Math.Abs(y - m_top) <= EdgeZone Then Return CESEnum_MoveDir.Up
        Return CESEnum_MoveDir.Center
    End Function

    Public Sub InitShape()
        Selected = False
        Checked = False
        Moved = False
        State = CESEnum_MoveDir.Stoped
    End Sub

    ''' <summary>
    ''' The pointer moved to (x, y) (diagram coordinates): while this node is the clicked one (Checked from the button's
    ''' press to its release) the drag moves it; otherwise the cursor shows what a drag from there would do.
    ''' </summary>
    Public Sub SetMouse(x As Single, y As Single, pb As PictureBox, offsetX As Double, offsetY As Double, scale As Double)
        If Checked Then
            SetCenterPoint(x - m_hitX, y - m_hitY, State)
            m_hitX = x
            m_hitY = y
            Return
        End If
        If x < m_left - EdgeZone OrElse x > m_left + m_width + EdgeZone OrElse y < m_top - EdgeZone OrElse y > m_top + m_height + EdgeZone Then Return
        Select Case ZoneAt(x, y)
            Case CESEnum_MoveDir.Left, CESEnum_MoveDir.Right : pb.Cursor = Cursors.SizeWE
            Case CESEnum_MoveDir.Up, CESEnum_MoveDir.Down : pb.Cursor = Cursors.SizeNS
            Case Else : pb.Cursor = Cursors.SizeAll
        End Select
    End Sub

    ''' <summary>Moves the box (state Center or Middle) or the edge named by state by (dx, dy).</summary>
    Public Sub SetCenterPoint(dx As Single, dy As Single, state As CESEnum_MoveDir)
        Select Case state
            Case CESEnum_MoveDir.Center, CESEnum_MoveDir.Middle
                m_left += dx
                m_top += dy
            Case CESEnum_MoveDir.Left
                Dim w As Single = Math.Max(MinSize, m_width - dx)
                m_left += m_width - w
                m_width = w
            Case CESEnum_MoveDir.Right
                m_width = Math.Max(MinSize, m_width + dx)
            Case CESEnum_MoveDir.Up
                Dim h As Single = Math.Max(MinSize, m_height - dy)
                m_top += m_height - h
                m_height = h
            Case CESEnum_MoveDir.Down
                m_height = Math.Max(MinSize, m_height + dy)
            Case Else
                Return
        End Select
        Moved = True
        UpdateLineByKey(False)
    End Sub

    ''' <summary>The drag of the clicked node ends at (x, y).</summary>
    Public Sub SetShape(x As Single, y As Single)
        SetCenterPoint(x - m_hitX, y - m_hitY, State)
        m_hitX = x
        m_hitY = y
        UpdateLineByKey(False)
    End Sub

    ''' <summary>The drag of the other selected nodes ends (they moved along with it).</summary>
    Public Sub SetShapeByOffset()
        UpdateLineByKey(False)
    End Sub

    ''' <summary>Nudges the box one pixel (arrow keys).</summary>
    Public Sub SetDirOffset(dir As CESEnum_MoveDir)
        Select Case dir
            Case CESEnum_MoveDir.Left : m_left -= 1
            Case CESEnum_MoveDir.Right : m_left += 1
            Case CESEnum_MoveDir.Up : m_top -= 1
            Case CESEnum_MoveDir.Down : m_top += 1
        End Select
    End Sub

    ''' <summary>Lines the box up with the reference point of the first selected node.</summary>
    Public Sub Align(dir As CESEnum_MoveDir, p As CPoint)
        Select Case dir
            Case CESEnum_MoveDir.Left : m_left = p.X
            Case CESEnum_MoveDir.Right : m_left = p.X - m_width
            Case CESEnum_MoveDir.Up : m_top = p.Y
            Case CESEnum_MoveDir.Down : m_top = p.Y - m_height
            Case CESEnum_MoveDir.Center : m_left = p.X - m_width / 2
            Case CESEnum_MoveDir.Middle : m_top = p.Y - m_height / 2
        End Select
    End Sub

    ''' <summary>Re-routes the connectors that end on this node (after it moved or was resized).</summary>
    Public Sub UpdateLineByKey(resized As Boolean)
        If m_parent Is Nothing Then Return
        For Each k As String In Split(Lines, ",")
            If k <> "" AndAlso m_parent.Lines.Contains(k) Then m_parent.Lines(k).UpdatePoint()
        Next
    End Sub

    Public Sub Draw(g As Graphics)
        Dim fill As Integer = StyleValue("bgcolor"), color As Integer = StyleValue("color")
        Dim rect As New RectangleF(m_left, m_top, m_width, m_height)
        Using b As New SolidBrush(If(fill = 0, Drawing.Color.White, Drawing.Color.FromArgb(fill Or &HFF000000)))
            g.FillRectangle(b, rect)
        End Using
        g.DrawRectangle(If(Selected, Pens.Blue, Pens.Black), m_left, m_top, m_width, m_height)
        Dim img As Image = LoadImage()
        Dim textRect As RectangleF = rect
        If img IsNot Nothing Then
            g.DrawImage(img, CSng(X - img.Width / 2), m_top + 4)
            textRect = New RectangleF(m_left, m_top + img.Height + 4, m_width, Math.Max(1, m_height - img.Height - 4))
            img.Dispose()
        End If
        Using sf As New StringFormat() With {.LineAlignment = StringAlignment.Center}
            sf.Alignment = If(TextAlign = CESEnum_TextAlign.alignLeft, StringAlignment.Near, If(TextAlign = CESEnum_TextAlign.alignRight, StringAlignment.Far, StringAlignment.Center))
            Using tb As New SolidBrush(Drawing.Color.FromArgb(color Or &HFF000000))
                g.DrawString(Text, NodeFont(), tb, textRect, sf)
            End Using
        End Using
        If Selected Then
            For pid As Integer = 0 To 7
                Dim p As CPoint = GetPoint(pid)
                g.FillRectangle(Brushes.Blue, p.X - 2, p.Y - 2, 4, 4)
            Next
        End If
    End Sub

    ''' <summary>The node's element in the diagram XML that Uo_BaseGraphic.XmlToGraphic reads back.</summary>
    Public Function ToXml() As String
        Return Graphic(1)
    End Function

    ''' <summary>The node's shape element, position and size at the zoom given: the workflow designer (frmDgn_wf) saves
    ''' it at its zoom factor into the workflow's graphic, and Uo_BaseGraphic.XmlToGraphic divides it out.</summary>
    Public Function Graphic(zoom As Single) As String
        Dim doc As New XmlDocument()
        Dim e As XmlElement = doc.CreateElement("shape")
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        e.SetAttribute("key", Key)
        e.SetAttribute("x", (m_left * zoom).ToString(inv))
        e.SetAttribute("y", (m_top * zoom).ToString(inv))
        e.SetAttribute("w", (m_width * zoom).ToString(inv))
        e.SetAttribute("h", (m_height * zoom).ToString(inv))
        e.SetAttribute("text", Text)
        e.SetAttribute("style", CStr(Style))
        e.SetAttribute("selected", CStr(Selected))
        e.SetAttribute("imgPath", ImgPath)
        e.SetAttribute("textAlign", CStr(CInt(TextAlign)))
        e.SetAttribute("lines", Lines)
        e.SetAttribute("font", CStr(StyleValue("font", 1)))
        e.SetAttribute("color", CStr(StyleValue("color")))
        e.SetAttribute("bgcolor", CStr(StyleValue("bgcolor")))
        Return e.OuterXml
    End Function

    Public Function MakeStyleXml(font As Object, color As Object, bgcolor As Object) As String
        Dim doc As New XmlDocument()
        Dim e As XmlElement = doc.CreateElement("style")
        e.SetAttribute("font", CStr(font))
        e.SetAttribute("color", CStr(color))
        e.SetAttribute("bgcolor", CStr(bgcolor))
        Return e.OuterXml
    End Function

    Private Function StyleValue(name As String, Optional dflt As Integer = 0) As Integer
        If String.IsNullOrEmpty(NodeStyle) Then Return dflt
        Dim doc As New XmlDocument()
        doc.LoadXml(NodeStyle)
        Dim v As String = doc.DocumentElement.GetAttribute(name)
        Return If(IsNumeric(v), CInt(v), dflt)
    End Function

    ''' <summary>Font index as FontFormatter numbers the styles: 0 normal, 1 italic, 2 bold, 3 bold italic.</summary>
    Private Function NodeFont() As Font
        Dim styles() As FontStyle = {FontStyle.Regular, FontStyle.Italic, FontStyle.Bold, FontStyle.Bold Or FontStyle.Italic}
        Dim i As Integer = StyleValue("font", 0)
        Return New Font(SystemFonts.DefaultFont, If(i >= 0 AndAlso i <= 3, styles(i), FontStyle.Regular))
    End Function

    Private Function LoadImage() As Image
        If String.IsNullOrEmpty(ImgPath) OrElse Not IO.File.Exists(ImgPath) Then Return Nothing
        Return Image.FromFile(ImgPath)
    End Function
End Class

''' <summary>Reads the diagram XML's numbers the way ToXml writes them (invariant culture).</summary>
Public Class DftFormat
    Implements IFormatProvider

    Public Function GetFormat(formatType As Type) As Object Implements IFormatProvider.GetFormat
        Return If(formatType Is GetType(NumberFormatInfo), NumberFormatInfo.InvariantInfo, Nothing)
    End Function
End Class
