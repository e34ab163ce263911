' Provides an editable flowchart canvas that holds keyed node shapes and connecting lines in two
' keyed collections, draws them onto a picture box, and lets the user select, drag, nudge, align,
' add and remove them. Mouse handlers share selection state: MouseDown hit-tests and marks items,
' MouseMove drags what is marked, and MouseUp commits the move and redraws. Lines refer to shapes
' by key, and each shape keeps its own list of line keys, so shapes must exist before lines are
' added or loaded. The whole diagram round-trips through XML via GraphicToXml and XmlToGraphic,
' and a read-only usage mode turns clicks into navigation events. With Option Compare Text, every
' string comparison here, including key and type checks, ignores case.
Option Compare Text
Public Class Uo_BaseGraphic


#Region "成员定义"
    Private m_sCurrentL As String '当前线成员的Key值
    Private m_sCurrentS As String '当前节点成员的Key值
    Private m_oShapes As New Collection() '图形节点成员
    Private m_oLines As New Collection() '线成员
    Private m_iLines As Integer '线数量
    Private m_iNodes As Integer '节点数
    ''' <summary>
    ''' 1-based index into m_oShapes of the shape that Align uses as its reference; 0 means none has
    ''' been recorded yet, and IniteAll resets it to 0.
    ''' </summary>
    Private m_iFirShape As Integer = 0 '选中多节点时，记录第一个选择的节点
    ''' <summary>
    ''' True while the host is placing a new shape or line; MouseMove then only forwards the event,
    ''' and AddShape or AddLine clears it again.
    ''' </summary>
    Private m_bNew As Boolean 'New状态？
    ''' <summary>
    ''' Usage mode: when True, editing is off, hovering tracks the shape under the cursor, and a
    ''' click raises EventGoTo instead of selecting.
    ''' </summary>
    Private m_bUse As Boolean
    Private m_bLine As Boolean '是否是线条
    ''' <summary>
    ''' Set while the Ctrl key is held (PreviewKeyDown sets it, KeyUp clears it); MouseDown then
    ''' keeps the existing selection and toggles the clicked shape.
    ''' </summary>
    Private m_bCtrl As Boolean
    ''' <summary>
    ''' Upper bounds for scrolling growth of the picture box; Panel1_Scroll caps the width at
    ''' m_fScrollH.
    ''' </summary>
    Private m_fScrollV As Single 'PanelV方向滚动值
    Private m_fScrollH As Single 'PanelH方向滚动值
    ''' <summary>
    ''' Smallest size the picture box may shrink back to when scrolled to the start, kept equal to
    ''' the size the content needs by setGriphicSize.
    ''' </summary>
    Private m_fMinScollV As Single
    Private m_fMinScollH As Single

    ''' <summary>
    ''' Background image loaded from a private copy of the chosen file, and that copy's path, so
    ''' SetBG and DisposeBG can release both later.
    ''' </summary>
    Private m_oBGImg As Image
    Private m_sBGCopy As String
#End Region

#Region "事件定义"
    Public Event EventMouseDown(ByVal x As Integer, ByVal y As Integer)
    Public Event EventDoubleClick(ByVal key As String)
    Public Event EventGoTo(ByVal key As String)
    Public Event EventMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event EventMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
#End Region

#Region "对象定义"
    ''' <summary>
    ''' Both scroll caps start at 8000 vertical and 6000 horizontal, the minimum sizes start at the
    ''' picture box's designer size, and ResizePic then ensures the picture is bigger than the panel
    ''' so scrollbars appear.
    ''' </summary>
    Public Sub New()
        ' InitializeComponent()函数为必选项。
        InitializeComponent()
        m_fScrollV = 8000
        m_fScrollH = 6000

        m_fMinScollH = picGraphic.Width
        m_fMinScollV = picGraphic.Height
        ResizePic()
    End Sub

    '滚动标志
    Public Property ScrollH() As Single
        Get
            Return m_fScrollH
        End Get
        Set(ByVal value As Single)
            m_fScrollH = value
        End Set
    End Property
    '滚动标志
    Public Property ScrollV() As Single
        Get
            Return m_fScrollV
        End Get
        Set(ByVal value As Single)
            m_fScrollV = value
        End Set
    End Property
    '当前节点
    Public Property CurrentS() As String
        Get
            CurrentS = m_sCurrentS
        End Get
        Set(ByVal value As String)
            Me.m_sCurrentS = value
        End Set
    End Property
    '当前线
    Public Property CurrentL() As String
        Get
            CurrentL = m_sCurrentL
        End Get
        Set(ByVal value As String)
            Me.m_sCurrentL = value
        End Set
    End Property
    '当前选中第一个
    Public Property FisSelect() As Integer
        Get
            FisSelect = m_iFirShape
        End Get
        Set(ByVal value As Integer)
            m_iFirShape = value
        End Set
    End Property
    ''' <summary>
    ''' Accepts either a 1-based position or a key, as Collection does; a missing key or
    ''' out-of-range index throws.
    ''' </summary>
    Public ReadOnly Property Shapes(ByVal keyOrIndex As Object) As CShape
        Get
            Return DirectCast(m_oShapes(keyOrIndex), CShape)
        End Get
    End Property
    Public ReadOnly Property Shapes() As Microsoft.VisualBasic.Collection
        Get
            Shapes = m_oShapes
        End Get
    End Property

    Public ReadOnly Property Lines(ByVal keyOrIndex As Object) As CLine
        Get
            Return DirectCast(m_oLines(keyOrIndex), CLine)
        End Get
    End Property
    Public ReadOnly Property Lines() As Microsoft.VisualBasic.Collection
        Get
            Lines = m_oLines
        End Get
    End Property

    '使用状态：禁止修改编辑
    Public Property Use() As Boolean
        Get
            Use = m_bUse
        End Get
        Set(ByVal Value As Boolean)
            m_bUse = Value
        End Set
    End Property
    '是否是线条
    Public Property IsLine() As Boolean
        Get
            IsLine = m_bLine
        End Get
        Set(ByVal Value As Boolean)
            m_bLine = Value
        End Set
    End Property

    '节点域
    Public Property NodesNum() As Integer
        Get
            NodesNum = m_iNodes
        End Get
        Set(ByVal Value As Integer)
            m_iNodes = Value
        End Set
    End Property
    Public Property LinesNum() As Integer
        Get
            LinesNum = m_iLines
        End Get
        Set(ByVal Value As Integer)
            m_iLines = Value
        End Set
    End Property
    ''' <summary>
    ''' Grows the picture box only, never shrinks it, then records the result as the minimum so
    ''' Panel1_Scroll cannot shrink it below the loaded content. Example: current width 900 and
    ''' width 1200 gives 1200; width 700 keeps 900.
    ''' </summary>
    Friend Sub setGriphicSize(ByVal width As Single, ByVal height As Single)
        picGraphic.Width = Max(picGraphic.Width, CInt(width))
        picGraphic.Height = Max(picGraphic.Height, CInt(height))

        m_fMinScollH = picGraphic.Width
        m_fMinScollV = picGraphic.Height
    End Sub
    ''' <summary>
    ''' Hit-tests in reverse collection order, so the shape drawn last (on top by DrawAll's order)
    ''' wins; shapes take priority over lines, and only one item is picked per click.
    ''' </summary>
    Private Sub picGraphic_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picGraphic.MouseDown
        Dim iIndex As Integer, ii As Integer
        Dim sCurL As String, sCurN As String

        Try
            If m_bUse Then
                '使用状态
                If CurrentS <> "" Then
                    RaiseEvent EventGoTo(CurrentS)
                End If
                Exit Sub
            End If
            sCurL = ""
            sCurN = ""
            ' These checks run before IniteAll clears the current keys, so whether the click is
            ' still on the current shape is known afterwards.
            If m_sCurrentS <> "" Then
                If m_oShapes.Item(m_sCurrentS).selectOrNot(e.X, e.Y) Then sCurN = m_sCurrentS
            End If
            If m_sCurrentL <> "" Then
                If m_oLines.Item(m_sCurrentL).selectOrNot(e.X, e.Y) Then sCurL = m_sCurrentL
            End If
            '初始化所有所有选择，保留多选择节点
            If Not m_bCtrl Then
                IniteAll()
            End If

            ' In line mode the current shape key is restored after IniteAll cleared it, but only
            ' if the click landed on that same shape; otherwise it stays empty.
            If m_bLine Then
                m_sCurrentS = sCurN
            End If

            iIndex = m_oShapes.Count
            If iIndex > 0 Then
                For ii = iIndex To 1 Step -1
                    If m_oShapes.Item(ii).selectOrNot(e.X, e.Y) Then
                        ' With Ctrl held, clicking an already selected shape deselects it;
                        ' otherwise the shape becomes selected and current, and the first shape
                        ' picked since the last reset is remembered for Align.
                        If m_bCtrl AndAlso m_oShapes.Item(ii).Selected = True Then
                            m_oShapes.Item(ii).Selected = False
                            m_oShapes.Item(ii).bOld = False
                        Else
                            m_oShapes.Item(ii).Selected = True
                            m_oShapes.Item(ii).bOld = True
                            m_sCurrentS = m_oShapes.Item(ii).Key
                            If m_iFirShape = 0 Then m_iFirShape = ii
                        End If
                        RaiseEvent EventMouseDown(e.X, e.Y)
                        Exit Sub
                    End If
                Next ii
            End If

            iIndex = m_oLines.Count
            If iIndex > 0 Then
                For ii = iIndex To 1 Step -1
                    If m_oLines.Item(ii).selectOrNot(e.X, e.Y) Then
                        m_oLines.Item(ii).Selected = True
                        m_oLines.Item(ii).bOld = True
                        m_sCurrentL = m_oLines.Item(ii).Key
                        ' Only the line branch redraws here; a shape selection is drawn once the
                        ' mouse is released, because MouseUp calls DrawAll.
                        DrawAll()
                        RaiseEvent EventMouseDown(e.X, e.Y)
                        Exit Sub
                    End If
                Next ii
            End If
            RaiseEvent EventMouseDown(e.X, e.Y)
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the Selected and bOld flags on every line and shape and empties both current keys, so
    ''' nothing stays marked as selected or being moved.
    ''' </summary>
    Public Sub IniteAll()
        Dim iIndex As Integer, ii As Integer
        Try
            m_iFirShape = 0
            iIndex = m_oLines.Count
            If iIndex > 0 Then
                For ii = 1 To iIndex Step 1
                    m_oLines.Item(ii).Selected = False
                    m_oLines.Item(ii).bOld = False
                Next ii
            End If
            iIndex = m_oShapes.Count
            If iIndex > 0 Then
                For ii = 1 To iIndex Step 1
                    m_oShapes.Item(ii).Selected = False
                    m_oShapes.Item(ii).bOld = False
                Next ii
            End If
            m_sCurrentL = ""
            m_sCurrentS = ""
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Paints everything into a fresh bitmap the size of the picture box, shapes first and lines
    ''' after so lines appear on top, then swaps it in.
    ''' </summary>
    Public Sub DrawAll()
        Dim iIndex As Integer, ii As Integer
        Dim g As Graphics = Nothing
        Dim b As Bitmap
        Try
            picGraphic.Refresh()
            b = New Bitmap(picGraphic.Width, picGraphic.Height)
            g = Graphics.FromImage(b)

            iIndex = m_oShapes.Count
            If iIndex > 0 Then
                For ii = 1 To iIndex Step 1
                    CType(m_oShapes.Item(ii), CShape).Draw(g)
                Next ii
            End If

            iIndex = m_oLines.Count
            If iIndex > 0 Then
                For ii = 1 To iIndex Step 1
                    CType(m_oLines.Item(ii), CLine).Draw(g)
                Next ii
            End If
            ' The old image is disposed only after the new one is assigned, so the picture box
            ' never holds a disposed bitmap.
            Dim oOldImg As Image = picGraphic.Image
            picGraphic.Image = b
            If oOldImg IsNot Nothing Then oOldImg.Dispose()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        Finally
            If g IsNot Nothing Then g.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Right-button moves are ignored entirely, so right-dragging never moves items.
    ''' </summary>
    Private Sub picGraphic_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picGraphic.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Right Then Return
        Dim ii As Integer, iIndex As Integer
        Try
            ' In usage mode the shape under the cursor becomes CurrentS and the cursor turns to a
            ' hand; MouseDown later raises EventGoTo with that key. With no hit, CurrentS stays
            ' empty and the cursor returns to default.
            If m_bUse Then
                '使用状态
                CurrentS = ""
                iIndex = m_oShapes.Count
                For ii = 1 To iIndex Step 1
                    If m_oShapes.Item(ii).selectOrNot(e.X, e.Y) Then
                        CurrentS = m_oShapes.Item(ii).Key
                        picGraphic.Cursor = Cursors.Hand
                        Exit Sub
                    Else
                        picGraphic.Cursor = Cursors.Default
                    End If
                Next ii
                Exit Sub
            End If
            If m_bNew Then
                RaiseEvent EventMouseMove(sender, e)
                Exit Sub
            End If
            ' Lines flagged bOld get a hit-test against the picture box, and each selected line
            ' has its point dragged and the canvas redrawn on every move; selected shapes move via
            ' MoveShape.
            iIndex = m_oLines.Count
            If iIndex > 0 Then
                For ii = 1 To iIndex Step 1
                    If m_oLines.Item(ii).bOld Then
                        m_oLines.Item(ii).selectOrNot(e.X, e.Y, picGraphic)
                    End If
                    If m_oLines.Item(ii).Selected Then
                        m_oLines.Item(ii).MovePoint(e.X, e.Y)
                        DrawAll()
                    End If
                Next ii
            End If
            iIndex = m_oShapes.Count
            If iIndex > 0 Then
                For ii = 1 To iIndex Step 1
                    If m_oShapes.Item(ii).Selected Then
                        m_oShapes.Item(ii).MoveShape(e.X, e.Y, picGraphic)
                    End If
                Next ii
            End If
            RaiseEvent EventMouseMove(sender, e)
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    '移动结束
    Private Sub picGraphic_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picGraphic.MouseUp
        Dim ii As Integer, iIndex As Integer
        Try
            iIndex = m_oLines.Count
            If iIndex > 0 Then
                For ii = 1 To iIndex Step 1
                    If m_oLines.Item(ii).Selected Then
                        m_oLines.Item(ii).SetHightAgain()
                        If e.Button = Windows.Forms.MouseButtons.Right Then Exit For
                        m_oLines.Item(ii).MovePointDone(e.X, e.Y)
                        Exit For
                    End If
                Next ii
            End If
            iIndex = m_oShapes.Count
            If iIndex > 0 Then
                For ii = 1 To iIndex Step 1
                    If m_oShapes.Item(ii).Selected Then
                        m_oShapes.Item(ii).Selected = False
                        If e.Button <> Windows.Forms.MouseButtons.Right Then
                            m_oShapes.Item(ii).MoveShapeDone(e.X, e.Y)
                        End If
                    End If
                    ' The bOld flag is cleared on every shape, selected or not, so no shape
                    ' carries over a pending state into the next click.
                    m_oShapes.Item(ii).bOld = False
                Next ii
            End If
            DrawAll()
            RaiseEvent EventMouseUp(sender, e)
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    ' iLStyle当前线条的样式：正常线条、智能线条，通过toolbar或者menu确定
    Public Function AddLine(ByVal startS As String, ByVal endS As String, ByVal iLStyle As Integer, ByVal c As Color, Optional ByVal sKey As String = "", Optional ByVal w As Integer = 3) As String
        Dim sL As String
        Dim oLine As New CLine()
        Dim iNum As Integer
        Try
            iNum = 0
            sL = ""
            If ExistRoute(startS, endS) Then Exit Try
            oLine.Style = iLStyle 'intStyle
            oLine.LineColor = c
            oLine.LineWidth = w
            oLine.Add(startS, endS, Me)
            ' A given key is used as is, and its trailing number lifts the counter so later
            ' automatic keys stay above it. Example: m_iLines 3 with sKey "Line9" sets m_iLines to
            ' 9, so the next automatic key is "Line10".
            If sKey <> "" Then
                oLine.Key = sKey
                iNum = GetTailNumber(sKey)
                If iNum > m_iLines Then m_iLines = iNum
            Else
                m_iLines = m_iLines + 1
                oLine.Key = "Line" & m_iLines
            End If
            If sKey = "" Then
                ' A self-loop is registered once on its shape; any other line is registered on
                ' both end shapes. The shapes must already exist, since looking up a missing key
                ' throws and the catch returns "".
                If startS = endS Then
                    '自己画线？
                    m_oShapes.Item(endS).AddLine("Line" & m_iLines)
                Else
                    '这里要求在两个状态流程间只能有一条SHAPE；不能绑定多个SHAPE；
                    m_oShapes.Item(startS).AddLine("Line" & m_iLines)
                    m_oShapes.Item(endS).AddLine("Line" & m_iLines)
                End If
            Else
                If startS = endS Then
                    m_oShapes.Item(endS).AddLine(sKey)
                Else
                    '这里要求在两个状态流程间只能有一条SHAPE；不能绑定多个SHAPE；
                    m_oShapes.Item(startS).AddLine(sKey)
                    m_oShapes.Item(endS).AddLine(sKey)
                End If
            End If
            ' Collection.Add throws on a duplicate key, which lands in the catch and makes the
            ' function return "".
            m_oLines.Add(oLine, oLine.Key)
            m_oLines.Item(oLine.Key).bOld = True
            If m_sCurrentS <> "" Then m_oShapes.Item(m_sCurrentS).Selected = False
            DrawAll()
            m_sCurrentL = oLine.Key
            m_sCurrentS = ""
            picGraphic.Cursor = Cursors.Default
            m_bNew = False

            sL = oLine.Key
        Catch ex As Exception
            sL = ""
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

        AddLine = sL

    End Function
    ''' <summary>
    ''' Creates a 64 by 64 shape at (x, y), measured with a temporary Graphics from the picture box,
    ''' selects it and makes it the current shape. The key follows the same rules as in AddLine: a
    ''' given key raises m_iNodes to its tail number, otherwise "Shape" &amp; (m_iNodes + 1) is
    ''' used.
    ''' </summary>
    Public Function AddShape(ByVal x As Single, ByVal y As Single, ByVal iShape As Integer, ByVal txt As String, ByVal imgPath As String, Optional ByVal sKey As String = "", Optional ByVal textAlign As CESEnum_TextAlign = 1) As String
        Dim oShape As CShape
        Dim oGraphics As Graphics = Nothing
        Dim oFont As New Font("宋体", 10)
        Dim sSize As New SizeF()
        Dim iNum As Integer

        Try
            oGraphics = picGraphic.CreateGraphics()
            AddShape = ""

            oShape = New CShape()
            oShape.Selected = True

            oShape.Style = iShape
            oShape.ImgPath = imgPath
            oShape.Text = txt
            oShape.TextAlign = textAlign
            oShape.Add(x, y, Me, oGraphics, 64, 64)


            If sKey <> "" Then
                oShape.Key = sKey
                iNum = GetTailNumber(sKey)
                If iNum > m_iNodes Then m_iNodes = iNum
            Else
                m_iNodes = m_iNodes + 1
                oShape.Key = "Shape" & m_iNodes
            End If
            m_oShapes.Add(oShape, oShape.Key)
            m_sCurrentS = oShape.Key
            m_sCurrentL = ""
            DrawAll()
            picGraphic.Cursor = Cursors.Default
            m_bNew = False

            AddShape = oShape.Key
        Catch ex As Exception
            AddShape = ""
            EchoError(-1, ex.Message, ex.Source, True, 0)
        Finally
            If oGraphics IsNot Nothing Then oGraphics.Dispose()
            oFont.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Adds a shape object built by the caller at 100 by 50, keeping the shape's existing key; it
    ''' does not change m_iNodes, the current keys or the new-item mode.
    ''' </summary>
    Public Function AddShape(ByVal x As Integer, ByVal y As Integer, ByVal shape As CShape) As String
        Dim oGraphics As Graphics
        Try

            Dim oShape As CShape = shape
            oGraphics = picGraphic.CreateGraphics()
            oShape.Add(x, y, Me, oGraphics, 100, 50)
            m_oShapes.Add(oShape, oShape.Key)
            DrawAll()

            Return oShape.Key
        Catch ex As Exception
            AddShape = ""
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Function
    ''' <summary>
    ''' Text and image path are assigned before Init, so Init works with the new values; SetWidth
    ''' then runs after the alignment is set. A key that is not in the collection throws and is
    ''' reported.
    ''' </summary>
    Public Sub UpdateShape(ByVal sKey As String, ByVal txt As String, ByVal imgPath As String, Optional ByVal textAlign As Integer = 1)
        Dim oShape As New CShape()
        Dim oGraphics As Graphics = Nothing

        Try
            oGraphics = picGraphic.CreateGraphics()
            m_oShapes(sKey).Text = txt
            m_oShapes(sKey).ImgPath = imgPath
            m_oShapes(sKey).Init(oGraphics)
            m_oShapes(sKey).TextAlign = textAlign
            m_oShapes(sKey).SetWidth()
            DrawAll()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        Finally
            If oGraphics IsNot Nothing Then oGraphics.Dispose()
        End Try
    End Sub
    Public Sub RemoveLine(ByVal sKey As String)
        '删除线条
        Try
            If sKey <> "" Then
                m_oLines.Item(sKey).Remove(sKey)
                m_sCurrentL = ""
                DrawAll()
            End If

        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    ''' <summary>
    ''' A shape's Lines value holds its line keys separated by CrLf; each is passed to RemoveLine
    ''' before the shape leaves the collection. Example: "Line1" &amp; vbCrLf &amp; "Line3" calls
    ''' RemoveLine for Line1 and then Line3.
    ''' </summary>
    Public Sub RemoveShape(ByVal key As String)
        Dim sRL As String = ""
        Dim sArr() As String
        Dim ii As Integer
        Try

            sRL = CStr(m_oShapes.Item(key).Lines)
            If sRL <> "" Then
                sArr = Split(sRL, vbCrLf)
                For ii = 0 To UBound(sArr)
                    sRL = sArr(ii)
                    RemoveLine(sRL)
                Next ii
            End If

            m_oShapes.Remove(key)
            m_sCurrentS = ""
            DrawAll()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True, after showing a message naming both shapes' texts, when a line already runs
    ''' from startNode to endNode; returns False when none does or when an error occurs.
    ''' </summary>
    Private Function ExistRoute(ByVal startNode As String, ByVal endNode As String) As Boolean
        Dim ii As Integer, iIndex As Integer
        Dim oLine As CLine

        Try
            ExistRoute = False
            iIndex = m_oLines.Count
            For ii = 1 To iIndex Step 1
                oLine = DirectCast(m_oLines(ii), CLine)
                If oLine.StartKey = startNode And oLine.EndKey = endNode Then
                    MsgBox(GetErrMsg(LoadResString(RES_Route_NULL_W, Res_Common), m_oShapes.Item(startNode).Text, m_oShapes.Item(endNode).Text), MsgBoxStyle.Information, LoadResString(RES_Route_NULL_W_C_W, Res_Common))
                    Return True
                End If
            Next ii
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Function


    ''' <summary>
    ''' Builds a Graphic element with Nodes and Lines children and returns its outer XML, or "" on
    ''' error. Each shape and line serializes itself to a string, which is parsed with the same
    ''' XmlDocument so the resulting element belongs to that document and can be appended.
    ''' </summary>
    Public Function GraphicToXml() As String
        Dim ii As Integer, iIndex As Integer
        Dim x As Single
        Dim y As Single
        Dim xmlDoc As Xml.XmlDocument
        Dim xmlElement As Xml.XmlElement
        Dim xmlNode As Xml.XmlElement
        Dim xmlNodes As Xml.XmlElement
        Dim xmlLines As Xml.XmlElement
        Dim sXml As String
        Dim oLine As CLine
        Dim oShape As CShape


        Try
            xmlDoc = New Xml.XmlDocument
            sXml = "<Graphic x=""" & y & """ y=""" & x & """ iFirShape=""" & m_iFirShape & "" & """ />"

            xmlElement = xmlDoc.CreateElement("Graphic")
            With xmlElement
                ' The locals x and y are never assigned, so both attributes are written as 0.
                .SetAttribute("x", y)
                .SetAttribute("y", x)
                .SetAttribute("iFirShape", m_iFirShape)
            End With
            xmlNodes = xmlDoc.CreateElement("Nodes")
            xmlElement.AppendChild(xmlNodes)
            iIndex = m_oShapes.Count
            If iIndex > 0 Then
                For ii = 1 To iIndex Step 1
                    oShape = DirectCast(m_oShapes(ii), CShape)
                    sXml = oShape.ShapesToXml
                    xmlDoc.LoadXml(sXml)
                    xmlNode = xmlDoc.DocumentElement
                    xmlNodes.AppendChild(xmlNode)
                Next ii
            End If

            xmlLines = xmlDoc.CreateElement("Lines")
            xmlElement.AppendChild(xmlLines)
            iIndex = m_oLines.Count
            If iIndex > 0 Then
                For ii = 1 To iIndex Step 1
                    oLine = DirectCast(m_oLines(ii), CLine)
                    sXml = oLine.LinesToXml
                    xmlDoc.LoadXml(sXml)
                    xmlNode = xmlDoc.DocumentElement
                    xmlLines.AppendChild(xmlNode)
                Next ii
            End If

            GraphicToXml = xmlElement.OuterXml
        Catch ex As Exception
            GraphicToXml = ""
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the diagram from XML written in the GraphicToXml format, dividing every stored
    ''' coordinate and size by zoomFactor. zoomFactor is ByRef, so when the XML carries a zoomFactor
    ''' attribute the caller receives that value back.
    ''' </summary>
    Public Sub XmlToGraphic(ByVal sXml As String, Optional ByRef zoomFactor As Single = 1)
        Dim iNum As Integer
        Dim xmlDoc As Xml.XmlDocument
        Dim xmlElement As Xml.XmlElement
        Dim xmlNode As Xml.XmlElement
        Dim oLine As CLine
        Dim oShape As CShape
        Dim x As Single
        Dim y As Single
        Dim nodeX As Single, nodeY As Single
        Dim height As Single, width As Single
        Dim sArr() As String
        Dim ii As Integer
        Dim iStyle As Integer
        Dim lWidth As Integer
        Dim color As Color
        Dim e As String
        Dim startN As String

        Try
            xmlDoc = New Xml.XmlDocument
            ' With no XmlResolver set, the document does not fetch external resources named by the
            ' input.
            xmlDoc.XmlResolver = Nothing

            x = 0
            y = 0

            '初始化Shapes
            m_oShapes.Clear()
            m_oLines.Clear()

            xmlDoc.LoadXml(sXml)

            xmlElement = xmlDoc.DocumentElement
            If xmlElement.GetAttribute("zoomFactor") <> "" Then zoomFactor = xmlElement.GetAttribute("zoomFactor")
            '读取iFirShape值；
            If xmlElement.GetAttribute("iFirShape") <> "" Then m_iFirShape = xmlElement.GetAttribute("iFirShape")

            If xmlElement.ChildNodes.Count > 0 Then
                With xmlElement
                    width = CSng(.GetAttribute("picWidth")) / zoomFactor
                    height = CSng(.GetAttribute("picHeight")) / zoomFactor
                End With
                ' Shapes are loaded before lines, because each line looks up its end shapes by key
                ' as it is added.
                For Each xmlNode In xmlElement.SelectNodes("Nodes/Shape")
                    nodeX = CSng(xmlNode.GetAttribute("x")) / zoomFactor
                    nodeY = CSng(xmlNode.GetAttribute("y")) / zoomFactor
                    width = CSng(xmlNode.GetAttribute("width")) / zoomFactor
                    height = CSng(xmlNode.GetAttribute("height")) / zoomFactor

                    ' x and y keep the furthest right and bottom edges plus a 100 margin, later
                    ' used to size the canvas. Example: a shape at x 300 with width 64 at zoom 1
                    ' gives 464; at zoom 2 it gives 150 + 32 + 100 = 282.
                    x = Max(CInt(x), CInt(nodeX + width + 100))
                    y = Max(CInt(y), CInt(nodeY + height + 100))
                    oShape = New CShape()
                    With oShape
                        .AddLine(xmlNode.GetAttribute("sLines"))
                        .Text = xmlNode.GetAttribute("Text")
                        Using oG As Graphics = picGraphic.CreateGraphics()
                            .Add(Math.Abs(nodeX), Math.Abs(nodeY), Me, oG, Math.Abs(width), Math.Abs(height))
                        End Using
                        .Key = xmlNode.GetAttribute("Key")
                        .Style = xmlNode.GetAttribute("Style")
                        .Selected = CBool(xmlNode.GetAttribute("Selected"))
                        .ImgPath = xmlNode.GetAttribute("ImgPath")
                        ' A missing or empty TextAlign attribute falls back to centered text.
                        If IsNothing(xmlNode.GetAttributeNode("TextAlign")) OrElse xmlNode.GetAttribute("TextAlign") = "" Then
                            oShape.TextAlign = CESEnum_TextAlign.Center
                        Else
                            oShape.TextAlign = CInt(xmlNode.GetAttribute("TextAlign"))
                        End If

                        '用于菜单显示上下文和添加多节点位置；不设置的话，可能报错；
                        If .Selected Then m_sCurrentS = .Key

                    End With
                    m_oShapes.Add(oShape, oShape.Key)
                    iNum = GetTailNumber(oShape.Key)
                    If iNum > m_iNodes Then m_iNodes = iNum
                Next xmlNode

                For Each xmlNode In xmlElement.SelectNodes("Lines/Line")
                    startN = xmlNode.GetAttribute("startN") 'Node
                    e = xmlNode.GetAttribute("endN")  'Node
                    ' Color is an ARGB integer, defaulting to green when not numeric; an empty
                    ' LWidth gives 2 and an empty Style gives 1.
                    If IsNumeric(xmlNode.GetAttribute("color")) Then
                        color = Color.FromArgb(CInt(xmlNode.GetAttribute("color")))
                    Else
                        color = Color.Green
                    End If
                    lWidth = IIf(xmlNode.GetAttribute("LWidth") = "", 2, xmlNode.GetAttribute("LWidth"))
                    '默认多边型

                    oLine = New CLine()
                    With oLine
                        .Style = IIf(xmlNode.GetAttribute("Style") = "", 1, xmlNode.GetAttribute("Style"))
                        .Add(startN, e, Me)
                        .LineColor = color
                        .LineWidth = lWidth
                        .Key = xmlNode.GetAttribute("Key")
                        .Selected = CBool(xmlNode.GetAttribute("Selected"))
                        .StartPId = xmlNode.GetAttribute("startPId")
                        .EndPId = xmlNode.GetAttribute("endPId")
                        .Desc = xmlNode.GetAttribute("Desc").Replace("&lt;", "<").Replace("&gt;", ">")

                        If startN = e Then
                            m_oShapes.Item(e).AddLine(.Key)
                        Else
                            '这里要求在两个状态流程间只能有一条SHAPE；不能绑定多个SHAPE；
                            m_oShapes.Item(startN).AddLine(.Key)
                            m_oShapes.Item(e).AddLine(.Key)
                        End If

                        ' MoveP holds six numbers separated by "§", read as three x,y pairs for
                        ' move points 0, 1 and 2. Fewer than six values raise an index error,
                        ' which the catch reports, leaving the diagram only partly loaded.
                        sArr = Split(xmlNode.GetAttribute("MoveP"), "§")
                        For iNum = 0 To UBound(sArr)
                            sArr(iNum) = CSng(sArr(iNum)) / zoomFactor
                        Next
                        .UpdateMovePoint(sArr(0), sArr(1), 0)
                        .UpdateMovePoint(sArr(2), sArr(3), 1)
                        .UpdateMovePoint(sArr(4), sArr(5), 2)

                        If .Selected Then m_sCurrentL = .Key
                    End With
                    m_oLines.Add(oLine, oLine.Key)
                    iNum = GetTailNumber(oLine.Key)
                    If iNum > m_iLines Then m_iLines = iNum

                Next xmlNode
            End If

            ' Canvas size can only grow here, to fit the furthest shape found above.
            setGriphicSize(x, y)

            DrawAll()

        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Sub
    '新增节点状态
    Public Sub SetNewShapeOrLine(ByVal type As String)
        IniteAll()
        DrawAll()
        m_bNew = True
        If type = "Node" Then
            picGraphic.Cursor = Cursors.Cross
        ElseIf type = "Line" Then
            picGraphic.Cursor = Cursors.UpArrow
        End If
    End Sub
    '取消新增节点状态
    Public Sub SetCancelShapeOrLine()
        IniteAll()
        DrawAll()
        m_bNew = False
        picGraphic.Cursor = Cursors.Default
    End Sub
    '读取字符串中最后的数字；
    Private Function GetTailNumber(ByVal name As String) As Integer
        Dim Lenght As Integer
        Dim ii As Integer
        Dim iL As Integer
        Dim sSTR As String

        Lenght = Len(name)
        If Lenght = 0 Then Exit Function
        iL = 0
        For ii = Lenght To 1 Step -1
            If Not IsNumeric(Mid(name, ii, 1)) Then Exit For
            iL = ii
        Next ii
        If iL > 0 Then
            sSTR = Mid(name, iL)
            GetTailNumber = CInt(sSTR)
        Else
            GetTailNumber = 0
        End If
    End Function

    ''' <summary>
    ''' DoubleClick carries no coordinates, so the current mouse position is converted to
    ''' picture-box coordinates. Both loops run, so a point over a shape and a line raises
    ''' EventDoubleClick once for each.
    ''' </summary>
    Private Sub picGraphic_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles picGraphic.DoubleClick
        Dim iIndex As Integer, ii As Integer
        Dim sKey As String
        Dim iX As Integer
        Dim iY As Integer

        Try
            If m_bUse Then
                Exit Sub
            End If

            iX = picGraphic.PointToClient(Control.MousePosition).X
            iY = picGraphic.PointToClient(Control.MousePosition).Y

            iIndex = m_oShapes.Count
            If iIndex > 0 Then
                For ii = 1 To iIndex Step 1
                    If m_oShapes.Item(ii).selectOrNot(iX, iY) Then
                        sKey = m_oShapes.Item(ii).Key
                        RaiseEvent EventDoubleClick(m_oShapes.Item(ii).Key)
                        Exit For
                    End If
                Next ii
            End If
            iIndex = m_oLines.Count
            If iIndex > 0 Then
                For ii = 1 To iIndex Step 1
                    If m_oLines.Item(ii).selectOrNot(iX, iY) Then
                        sKey = m_oLines.Item(ii).Key
                        RaiseEvent EventDoubleClick(m_oLines.Item(ii).Key)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the diagram and both current keys, but not the key counters, so later automatic keys
    ''' keep counting from the old highest numbers.
    ''' </summary>
    Public Overrides Sub Refresh()
        MyBase.Refresh()

        m_sCurrentL = ""
        m_sCurrentS = ""
        m_oShapes.Clear()
        m_oLines.Clear()
        picGraphic.Refresh()

        DrawAll()
    End Sub

    Private Sub Panel1_beforeResize(ByVal e As System.EventArgs) Handles Panel1.beforeResize
        ResizePic()
        DrawAll()
    End Sub
    ''' <summary>
    ''' Keeps the picture box 100 pixels wider and taller than the panel so scrollbars stay
    ''' available.
    ''' </summary>
    Private Sub ResizePic()
        If picGraphic.Width <= Panel1.Width Then
            picGraphic.Width = Panel1.Width + 100
        End If

        If picGraphic.Height <= Panel1.Height Then
            picGraphic.Height = Panel1.Height + 100
        End If

    End Sub
    ''' <summary>
    ''' Grows the picture by 100 when a scrollbar reaches its end, with width capped at ScrollH;
    ''' scrolling back to the start shrinks that axis to panel size plus 100.
    ''' </summary>
    Private Sub Panel1_Scroll(ByVal sender As Object, ByVal scrollDirection As Ocx11.ScrollPanel.ScrollDirection) Handles Panel1.Scroll
        If scrollDirection = Ocx11.ScrollPanel.ScrollDirection.Horizontal Then
            If Panel1.HorizontalScroll.Value >= Panel1.HorizontalScroll.Maximum - Panel1.HorizontalScroll.LargeChange Then
                picGraphic.Width += 100

                If picGraphic.Width > m_fScrollH Then
                    picGraphic.Width = m_fScrollH
                End If

            End If

            If Panel1.HorizontalScroll.Value = Panel1.HorizontalScroll.Minimum Then
                picGraphic.Width = Panel1.Width + 100

            End If
        Else
            If Panel1.VerticalScroll.Value >= Panel1.VerticalScroll.Maximum - Panel1.VerticalScroll.LargeChange Then
                picGraphic.Height += 100

            End If
            If Panel1.VerticalScroll.Value = Panel1.VerticalScroll.Minimum Then
                picGraphic.Height = Panel1.Height + 100
            End If


        End If

        ' The final checks keep the picture no smaller than the content minimum. Example: panel
        ' width 600 at the start gives 700, but a minimum of 1200 lifts it back to 1200.
        If picGraphic.Width <> Max(m_fMinScollH, picGraphic.Width) Then picGraphic.Width = Max(m_fMinScollH, picGraphic.Width)
        If picGraphic.Height <> Max(m_fMinScollV, picGraphic.Height) Then picGraphic.Height = Max(m_fMinScollV, picGraphic.Height)

    End Sub

    Public Function Graphic() As PictureBox
        Return picGraphic
    End Function

    ''' <summary>
    ''' Panel1 gets focus on load and whenever the control becomes visible, so arrow and Ctrl keys
    ''' reach PreviewKeyDown.
    ''' </summary>
    Private Sub Uo_BaseGraphic_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Panel1.Select()
    End Sub

    ''' <summary>
    ''' Arrow keys nudge every selected shape one step in that direction and redraw; Ctrl only sets
    ''' the multi-select flag. Nothing happens when there are no shapes.
    ''' </summary>
    Private Sub Panel1_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Panel1.PreviewKeyDown
        Dim dir As CShape.CESEnum_MoveDir
        Dim iIndex As Integer
        Try
            iIndex = m_oShapes.Count
            If iIndex <= 0 Then Exit Sub
            Select Case e.KeyCode
                Case Keys.Left
                    dir = CShape.CESEnum_MoveDir.Left
                Case Keys.Up
                    dir = CShape.CESEnum_MoveDir.Up
                Case Keys.Right
                    dir = CShape.CESEnum_MoveDir.Right
                Case Keys.Down
                    dir = CShape.CESEnum_MoveDir.Down
                Case Keys.ControlKey
                    m_bCtrl = True

                Case Else
                    dir = CShape.CESEnum_MoveDir.Stoped
            End Select
            If dir = CShape.CESEnum_MoveDir.Stoped Then Exit Sub
            For ii As Integer = 1 To iIndex Step 1
                If m_oShapes.Item(ii).Selected Then
                    m_oShapes.Item(ii).KeyMoveShape(dir)
                End If
            Next
            DrawAll()

        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Private Sub Panel1_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Panel1.KeyUp
        m_bCtrl = False
    End Sub

    ''' <summary>
    ''' Needs at least two selected shapes; the reference point comes from the shape at index
    ''' m_iFirShape, so when that index is 0 the lookup throws and is reported.
    ''' </summary>
    Public Sub Align(ByVal align As CShape.CESEnum_MoveDir)
        Dim iIndex As Integer
        Dim ii As Integer
        Dim count As Integer
        Dim point As New CPoint
        Try
            iIndex = m_oShapes.Count
            If iIndex <= 0 Then Exit Sub
            For ii = 1 To iIndex Step 1
                If m_oShapes.Item(ii).Selected Then count += 1
            Next
            If count <= 1 Then
                MsgBox("多余一个选择时，才可以对齐！")
                Exit Sub
            End If
            ' The reference point is computed from the same shape for every selected shape, so all
            ' of them align to that first-picked shape, including the reference itself.
            For ii = 1 To iIndex Step 1
                If m_oShapes.Item(ii).Selected Then
                    Select Case align
                        Case CShape.CESEnum_MoveDir.Down
                            point.SetPoint(m_oShapes.Item(m_iFirShape).GetPoint(5).x, m_oShapes.Item(m_iFirShape).GetPoint(5).Y)
                        Case CShape.CESEnum_MoveDir.Left
                            point.SetPoint(m_oShapes.Item(m_iFirShape).GetPoint(7).x, m_oShapes.Item(m_iFirShape).GetPoint(7).Y)
                        Case CShape.CESEnum_MoveDir.Up
                            point.SetPoint(m_oShapes.Item(m_iFirShape).GetPoint(1).x, m_oShapes.Item(m_iFirShape).GetPoint(1).Y)
                        Case CShape.CESEnum_MoveDir.Right
                            point.SetPoint(m_oShapes.Item(m_iFirShape).GetPoint(3).x, m_oShapes.Item(m_iFirShape).GetPoint(3).Y)
                        Case CShape.CESEnum_MoveDir.Center
                            point.SetPoint(m_oShapes.Item(m_iFirShape).Top, m_oShapes.Item(m_iFirShape).Left)
                        Case CShape.CESEnum_MoveDir.Middle
                            point.SetPoint(m_oShapes.Item(m_iFirShape).wid2, m_oShapes.Item(m_iFirShape).hgt2)

                    End Select
                    m_oShapes.Item(ii).Align(align, point)
                End If
            Next
            DrawAll()

        Catch ex As Exception
            EchoError(ex, -1, "", 0)
        End Try
    End Sub
    ''' <summary>
    ''' Counts selected shapes; lines are not included.
    ''' </summary>
    Public Function SelCount() As Integer '获取被选中节点的个数。
        Dim ii As Integer
        Dim iIndex As Integer
        Dim count As Integer

        iIndex = m_oShapes.Count
        If iIndex > 0 Then
            For ii = 1 To iIndex Step 1
                If m_oShapes.Item(ii).Selected Then count += 1
            Next
        End If
        Return count
    End Function
    ''' <summary>
    ''' Counts selected shapes whose text is not empty.
    ''' </summary>
    Public Function SelHasTxtCount() As Integer
        Dim ii As Integer
        Dim iIndex As Integer
        Dim count As Integer

        iIndex = m_oShapes.Count
        If iIndex > 0 Then
            For ii = 1 To iIndex Step 1
                If m_oShapes.Item(ii).Selected AndAlso CType(m_oShapes.Item(ii), CShape).Text <> "" Then count += 1
            Next
        End If
        Return count
    End Function
    Private Sub Uo_BaseGraphic_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then Panel1.Select()
    End Sub

    Public Sub TextAlign(ByVal textAlign As CESEnum_TextAlign)
        Dim ii As Integer
        Dim iIndex As Integer
        iIndex = m_oShapes.Count
        If iIndex = 0 Then Exit Sub
        For ii = 1 To iIndex Step 1
            If m_oShapes.Item(ii).Selected Then
                m_oShapes.Item(ii).TextAlign = textAlign
            End If
        Next
        DrawAll()
    End Sub

    ''' <summary>
    ''' index is 1-based, as in Collection.
    ''' </summary>
    Public Function IsSelected(ByVal index As Integer) As Boolean
        Return m_oShapes.Item(index).Selected
    End Function
    ''' <summary>
    ''' Throws when CurrentS is empty or not a shape key, as there is no Try here.
    ''' </summary>
    Public Function GetCurrentNodeTextAlign() As CESEnum_TextAlign
        Return m_oShapes.Item(CurrentS).TextAlign
    End Function
    '设值背景颜色
    Public Sub SetBG(ByVal c As Integer)
        picGraphic.BackgroundImage = Nothing
        picGraphic.BackColor = Color.FromArgb(c)
    End Sub
    '设置背景
    Public Sub SetBG(ByVal imgPath As String)
        If String.IsNullOrEmpty(imgPath) Then Exit Sub
        Try
            Dim newPath As String = imgPath & "_1"
            Do While IO.File.Exists(newPath)
                newPath &= "_1"
            Loop

            IO.File.Copy(imgPath, newPath)

            ' The new image is shown before the old one is disposed and its copy deleted, so the
            ' picture box never displays a disposed image.
            Dim oOldImg As Image = m_oBGImg
            Dim sOldCopy As String = m_sBGCopy
            m_oBGImg = Image.FromFile(newPath)
            m_sBGCopy = newPath
            picGraphic.BackgroundImage = m_oBGImg
            If oOldImg IsNot Nothing Then oOldImg.Dispose()
            If Not String.IsNullOrEmpty(sOldCopy) Then IO.File.Delete(sOldCopy)

        Catch ex As Exception
        End Try
    End Sub
    Private Sub Uo_BaseGraphic_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        DisposeBG()
    End Sub
    '待查找释放背景图引用问题后调用
    Public Sub DisposeBG()
        If m_oBGImg IsNot Nothing Then
            m_oBGImg.Dispose()
            m_oBGImg = Nothing
        End If
        If Not String.IsNullOrEmpty(m_sBGCopy) Then
            IO.File.Delete(m_sBGCopy)
            m_sBGCopy = Nothing
        End If
    End Sub
#End Region
End Class
