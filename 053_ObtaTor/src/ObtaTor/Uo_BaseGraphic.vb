' Implements an editable diagram canvas inside a scrolling panel. A picture box holds keyed
' collections of shape nodes and connector lines, redraws them all into a fresh bitmap, and turns
' mouse and arrow-key input into selection, dragging, alignment and connection edits. Mouse
' handlers first map screen points back to diagram space with TranPoint, the inverse of the
' translate-then-scale transform DrawAll applies in zoom mode, and they share selection state
' through _currentS, _currentL, _fisSelect, _flagM and each item's Checked and Selected flags.
' GraphicToXml and XmlToGraphic serialize and rebuild the whole diagram, keeping the Node and Link
' counters above every loaded key number. In Use mode the canvas is read-only: hovering records
' the shape under the cursor and a click raises EventGoTo for it.
Option Compare Text

Imports ObtaTor
Imports System.IO

Namespace ObtaTor
Public Class Uo_BaseGraphic
    Inherits Uo_BaseControl

#Region "定义 事件"
    ''' <summary>
    ''' Raised with the mouse position already converted to diagram coordinates, not the raw control
    ''' position.
    ''' </summary>
    Public Event EventMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
    ''' <summary>
    ''' Carries the key of the shape or line that was double-clicked; both can fire for one
    ''' double-click when a shape and a line both claim the point.
    ''' </summary>
    Public Event EventDoubleClick(ByVal key As String)
    ''' <summary>
    ''' Raised only in Use mode, with the key of the shape the cursor last hovered over, as recorded
    ''' by the mouse-move handler.
    ''' </summary>
    Public Event EventGoTo(ByVal key As String)
    ''' <summary>
    ''' Both carry converted coordinates in their event args; while a new shape or line is being
    ''' placed, raising EventMouseMove is the only work a mouse move does.
    ''' </summary>
    Public Event EventMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event EventMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
#End Region

    ''' <summary>
    ''' True from SetNewShapeOrLine until the next AddShape, AddLine or SetCancelShapeOrLine; while
    ''' set, mouse moves are only forwarded to listeners.
    ''' </summary>
    Private _newShapeOrLine As Boolean
    ''' <summary>
    ''' Set by the Control key in PreviewKeyDown and cleared by any key release; while set, a click
    ''' toggles a shape in the selection instead of replacing the selection.
    ''' </summary>
    Private _isControlKeyPressed As Boolean
    ''' <summary>
    ''' Minimum canvas size recorded by the constructor and FitCanvasToPanel; the scroll handler
    ''' never leaves the picture box smaller than this.
    ''' </summary>
    Private _maxHeight As Single
    Private _maxWidth As Single
    ''' <summary>
    ''' Last mouse position in diagram coordinates while a press that hit a shape is held, Nothing
    ''' otherwise. Mouse move shifts the other selected shapes by the difference from it and then
    ''' advances it.
    ''' </summary>
    Private _flagM As CPoint
    ''' <summary>
    ''' True when the last mouse move over selected shapes happened while _flagM was set, meaning a
    ''' drag; mouse-up uses it to tell a drag from a plain click.
    ''' </summary>
    Private _mouseMoved As Boolean
    ''' <summary>
    ''' Mode passed to XmlToGraphic; when False and the panel is larger than the content,
    ''' FitCanvasToPanel docks the canvas to fill the panel instead of scrolling.
    ''' </summary>
    Private _onePageScroll As Boolean

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' _scrollH caps how far Panel1_Scroll widens the canvas, 6000 pixels unless changed
        ' through ScrollH.
        _scrollV = 8000
        _scrollH = 6000
        ' The designer size is the first scrolling floor; MakeGraphic then enlarges the canvas so
        ' it exceeds the panel by 100 pixels each way.
        _maxWidth = picGraphic.Width
        _maxHeight = picGraphic.Height
        MakeGraphic()
        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    Private _scrollH As Single
    ''' <summary>
    ''' Changing it only affects later horizontal growth in Panel1_Scroll; the current width is not
    ''' clamped here.
    ''' </summary>
    Public Property ScrollH() As Single
        Get
            Return _scrollH
        End Get
        Set(ByVal value As Single)
            _scrollH = value
        End Set
    End Property

    Private _scrollV As Single
    Public Property ScrollV() As Single
        Get
            Return _scrollV
        End Get
        Set(ByVal value As Single)
            _scrollV = value
        End Set
    End Property

    Private _currentS As String
    ''' <summary>
    ''' Key of the current shape, or an empty string when there is none; in Use mode it holds the
    ''' hovered shape rather than a selected one.
    ''' </summary>
    Public Property CurrentS() As String
        Get
            Return _currentS
        End Get
        Set(ByVal value As String)
            _currentS = value
        End Set
    End Property

    Private _currentL As String
    ''' <summary>
    ''' Key of the current line, or an empty string; set when a line is hit, added, or loaded as
    ''' selected.
    ''' </summary>
    Public Property CurrentL() As String
        Get
            Return _currentL
        End Get
        Set(ByVal value As String)
            _currentL = value
        End Set
    End Property

    Private _fisSelect As Integer = 0
    ''' <summary>
    ''' 1-based collection index of the reference shape for Align, 0 when there is none; RemoveShape
    ''' adjusts it when shapes before it are removed.
    ''' </summary>
    Public Property FisSelect() As Integer
        Get
            Return _fisSelect
        End Get
        Set(ByVal value As Integer)
            _fisSelect = value
        End Set
    End Property

    ''' <summary>
    ''' Shapes keyed by their Key string; Collection also accepts a 1-based Integer index. Hit
    ''' testing walks indices in reverse because later shapes are drawn on top.
    ''' </summary>
    Private _shapes As New Collection
    'Shapes(key)
    Public ReadOnly Property Shapes(ByVal keyOrIndex As Object) As CShape
        Get
            Return _shapes.Item(keyOrIndex)
        End Get
    End Property

    ''' <summary>The node under a key or index, as the connectors (CLine) read them.</summary>
    Default Public ReadOnly Property Item(ByVal keyOrIndex As Object) As CShape
        Get
            Return _shapes.Item(keyOrIndex)
        End Get
    End Property

    '所有的任务
    Public ReadOnly Property Shapes() As Collection
        Get
            ' Returns the live collection itself, so adding or removing through it skips the
            ' counters and selection fields this class keeps.
            Return _shapes
        End Get
    End Property

    ''' <summary>
    ''' Connector lines keyed by their Key; DrawAll paints them after all shapes, so they appear
    ''' above nodes.
    ''' </summary>
    Private _lines As New Collection
    'Lines(key)
    Public ReadOnly Property Lines(ByVal keyOrIndex As Object) As CLine
        Get
            Return _lines.Item(keyOrIndex)
        End Get
    End Property

    '所有的连接线
    Public ReadOnly Property Lines() As Collection
        Get
            Return _lines
        End Get
    End Property

    Private _use As Boolean
    ''' <summary>
    ''' Read-only viewing mode: mouse-down navigates through EventGoTo, mouse-move only tracks the
    ''' hovered shape, and double-click does nothing.
    ''' </summary>
    Public Property Use() As Boolean
        Get
            Return _use
        End Get
        Set(ByVal value As Boolean)
            _use = value
        End Set
    End Property

    Private _isLine As Boolean
    ''' <summary>
    ''' When True, mouse-down keeps _currentS only if the click still lands on that shape, and
    ''' otherwise sets it to an empty string before hit testing.
    ''' </summary>
    Public Property IsLine() As Boolean
        Get
            Return _isLine
        End Get
        Set(ByVal value As Boolean)
            _isLine = value
        End Set
    End Property

    Private _nodesNum As Integer
    ''' <summary>
    ''' Highest node number issued or seen. AddShape without a key increments it to build the next
    ''' Node key; supplied or loaded keys raise it to their trailing number.
    ''' </summary>
    Public Property NodesNum() As Integer
        Get
            Return _nodesNum
        End Get
        Set(ByVal value As Integer)
            _nodesNum = value
        End Set
    End Property

    'Num of Lines
    Private _linesNum As Integer
    ''' <summary>
    ''' Plays the same counter role for the Link keys that AddLine builds.
    ''' </summary>
    Public Property LinesNum() As Integer
        Get
            Return _linesNum
        End Get
        Set(ByVal value As Integer)
            _linesNum = value
        End Set
    End Property

    ''' <summary>
    ''' VB reads the condition as _useZoom OrElse (Not _onePageScroll AndAlso panel wider than w
    ''' AndAlso panel taller than h). Zoom mode, or a diagram that fits, fills the panel with
    ''' scrolling off; otherwise the canvas grows to at least w by h with autoscroll on. Content
    ''' needing 1200 by 900 in an 800 by 600 panel takes the Else branch, so the canvas becomes at
    ''' least 1200 by 900. The parent must be an Ocx11.ScrollPanel for the casts to succeed.
    ''' </summary>
    Friend Sub FitCanvasToPanel(ByVal w As Single, ByVal h As Single)
        If _useZoom OrElse Not _onePageScroll _
            AndAlso CType(picGraphic.Parent, Ocx11.ScrollPanel).Width > w AndAlso CType(picGraphic.Parent, Ocx11.ScrollPanel).Height > h Then
            picGraphic.Dock = System.Windows.Forms.DockStyle.Fill
            CType(picGraphic.Parent, Ocx11.ScrollPanel).AutoScroll = False
        Else
            picGraphic.Dock = System.Windows.Forms.DockStyle.None
            CType(picGraphic.Parent, Ocx11.ScrollPanel).AutoScroll = True
            picGraphic.Width = Math.Max(picGraphic.Width, w)
            picGraphic.Height = Math.Max(picGraphic.Height, h)
        End If
        ' The resulting size becomes the floor that Panel1_Scroll restores after it shrinks the
        ' canvas.
        _maxWidth = picGraphic.Width
        _maxHeight = picGraphic.Height
    End Sub
    ''' <summary>
    ''' Tests shapes from the highest index down, then lines, then empty space, and stops at the
    ''' first hit. A shape hit records _flagM for dragging and updates the selection. A line hit
    ''' selects only that line and redraws. Empty space clears everything through IniteAll and, in
    ''' zoom mode, starts panning from the raw screen point.
    ''' </summary>
    Private Sub picGraphic_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picGraphic.MouseDown
        Try
            Dim E1 As System.Windows.Forms.MouseEventArgs
            Dim l, i As Integer
            Dim p5 As System.Drawing.PointF

            ' No editing happens in Use mode; CurrentS was filled by the mouse-move handler with
            ' the shape under the cursor.
            If _use Then
                If CurrentS <> "" Then
                    RaiseEvent EventGoTo(CurrentS)
                End If
                Exit Sub
            End If

            'Convert zoomed point to real point.
            p5 = TranPoint(e.Location)

            ' E1 carries diagram coordinates for hit tests and listeners, while panning below
            ' keeps the raw e.Location because offsets are in screen space.
            E1 = New System.Windows.Forms.MouseEventArgs(e.Button, e.Clicks, p5.X, p5.Y, e.Delta)
            '====================================================================
            Dim keyL As String
            Dim keyS As String

            keyL = ""
            keyS = ""
            ' keyS holds the current shape only if the click still falls on it; only the IsLine
            ' branch below reads it.
            If _currentS <> "" AndAlso TryCast(_shapes.Item(_currentS), CShape).CheckOnArea(E1.X, E1.Y) Then
                keyS = _currentS
            End If
            'Check whether line is out.
            If _currentL <> "" AndAlso TryCast(_lines.Item(_currentL), CLine).CheckOnArea(E1.X, E1.Y) Then
                keyL = _currentL
            End If

            If _isLine Then
                _currentS = keyS
            End If

            l = _shapes.Count
            'XXXXXXXXXXXXXXXXX
            If l > 0 Then
                ' Reverse order finds the topmost shape first, because DrawAll paints in ascending
                ' index order.
                For i = l To 1 Step -1
                    If TryCast(_shapes.Item(i), CShape).CheckOnArea(E1.X, E1.Y) Then
                        _flagM = New CPoint
                        _flagM.SetPoint(E1.X, E1.Y)

                        ' A plain click on an unselected shape replaces the selection: every other
                        ' shape is reset with InitShape, all lines are cleared and the reference
                        ' index restarts. Clicking a shape that is already selected keeps the
                        ' group, so the group can be dragged together.
                        If Not (_isControlKeyPressed) AndAlso Not (TryCast(_shapes.Item(i), CShape).Selected) Then
                            _fisSelect = 0
                            For J As Integer = l To 1 Step -1
                                If TryCast(_shapes.Item(J), CShape).Key <> TryCast(_shapes.Item(i), CShape).Key Then
                                    TryCast(_shapes.Item(J), CShape).InitShape()
                                End If
                            Next
                            For J As Integer = _lines.Count To 1 Step -1
                                TryCast(_lines.Item(J), CLine).Checked = False
                                TryCast(_lines.Item(J), CLine).Selected = False
                            Next
                        End If

                        ' With Control held, clicking a selected shape drops it from the
                        ' selection. Otherwise the hit shape becomes Checked and Selected, and
                        ' becomes current.
                        If _isControlKeyPressed AndAlso TryCast(_shapes.Item(i), CShape).Selected Then
                            TryCast(_shapes.Item(i), CShape).Selected = False
                            TryCast(_shapes.Item(i), CShape).Checked = False
                        Else
                            TryCast(_shapes.Item(i), CShape).Checked = True
                            TryCast(_shapes.Item(i), CShape).Selected = True
                            _currentS = TryCast(_shapes.Item(i), CShape).Key
                            ' This stores the 1-based index of the first shape selected since the
                            ' last IniteAll or plain click on an unselected shape, not a key. Align
                            ' uses it as the reference shape.
                            If _fisSelect = 0 Then
                                _fisSelect = i
                            End If
                        End If
                        ' No redraw happens here; the change shows on the next move or at
                        ' mouse-up, which calls DrawAll.
                        RaiseEvent EventMouseDown(E1)
                        Exit Sub
                    End If
                Next
            End If
            'YYYYYYYYYYYYYYYYY
            l = _lines.Count
            If l > 0 Then
                For i = l To 1 Step -1
                    ' A line hit makes that line the only Checked and Selected line; the shape
                    ' selection is left as it was.
                    If TryCast(_lines.Item(i), CLine).CheckOnArea(E1.X, E1.Y) Then
                        TryCast(_lines.Item(i), CLine).Checked = True
                        TryCast(_lines.Item(i), CLine).Selected = True
                        _currentL = TryCast(_lines.Item(i), CLine).Key
                        'Left Mouse
                        For J As Integer = l To 1 Step -1
                            If TryCast(_lines.Item(J), CLine).Key <> _currentL Then
                                TryCast(_lines.Item(J), CLine).Checked = False
                                TryCast(_lines.Item(J), CLine).Selected = False
                            End If
                        Next
                        DrawAll()
                        RaiseEvent EventMouseDown(E1)
                        Exit Sub
                    End If
                Next
            End If
            'ZZZZZZZZZZZZZZZZZ
            IniteAll()
            If _useZoom Then
                _mouseIsDown = True
                _mouseDownPosition = e.Location
            End If
            RaiseEvent EventMouseDown(E1)
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Clears Checked and Selected on every line and shape and empties _currentS, _currentL and the
    ''' Align reference index. It does not redraw, so callers follow it with DrawAll when the change
    ''' must show.
    ''' </summary>
    Public Sub IniteAll()
        Dim i, l As Integer

        Try
            'Clear to original.
            _fisSelect = 0

            l = _lines.Count
            If l > 0 Then
                For i = 1 To l
                    TryCast(_lines.Item(i), CLine).Checked = False
                    TryCast(_lines.Item(i), CLine).Selected = False
                Next i
            End If
            l = _shapes.Count
            If l > 0 Then
                For i = 1 To l
                    TryCast(_shapes.Item(i), CShape).Checked = False
                    TryCast(_shapes.Item(i), CShape).Selected = False
                Next
            End If
            _currentL = ""
            _currentS = ""
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Renders into a new bitmap the size of the picture box and swaps it in as the image. Shapes
    ''' are painted first and lines after. In zoom mode the transform maps a diagram point p to p *
    ''' _scale + offset, which TranPoint inverts: with scale 2 and offset (10, 0), point (5, 5)
    ''' lands at (20, 10).
    ''' </summary>
    Public Sub DrawAll()
        Dim i As Integer
        Dim lCount As Integer
        Dim b As System.Drawing.Bitmap
        Dim gP As System.Drawing.Graphics = Nothing
        Try

            picGraphic.Refresh()
            b = New Bitmap(picGraphic.Width, picGraphic.Height)
            gP = Graphics.FromImage(b)
            If _useZoom Then
                'Translate offset and zoom
                gP.TranslateTransform(_offsetX, _offsetY)
                gP.ScaleTransform(_scale, _scale)
            End If

            lCount = _shapes.Count
            If lCount > 0 Then
                For i = 1 To lCount
                    CType(_shapes.Item(i), CShape).Draw(gP)
                Next i
            End If

            lCount = _lines.Count
            If lCount > 0 Then
                For i = 1 To lCount
                    CType(_lines.Item(i), CLine).Draw(gP)
                Next i
            End If

            Try
                ' The old image is disposed only after the new bitmap is fully drawn; failures
                ' while disposing are ignored, so the swap still happens.
                If picGraphic.Image IsNot Nothing Then
                    Call picGraphic.Image.Dispose()
                End If
            Catch ex As Exception

            End Try

            picGraphic.Image = b
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        Finally
            ' The Graphics object is released even when drawing throws; the bitmap itself is
            ' handed to the picture box.
            If gP IsNot Nothing Then gP.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Right-button moves are ignored. In Use mode the handler only tracks the shape under the
    ''' cursor, and while placing a new item it only forwards the event. Otherwise selected lines
    ''' and shapes follow the pointer, selected shapes not under the pointer shift by the step since
    ''' the previous move, and in zoom mode a press on empty space pans the view.
    ''' </summary>
    Private Sub picGraphic_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picGraphic.MouseMove
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Exit Sub
        End If

        Try
            Dim p5 As System.Drawing.PointF
            Dim E1 As System.Windows.Forms.MouseEventArgs
            Dim l As Integer
            Dim i As Integer
            'Convert zoomed point to real point.
            p5 = TranPoint(e.Location)

            E1 = New System.Windows.Forms.MouseEventArgs(e.Button, e.Clicks, p5.X, p5.Y, e.Delta)

            '====================================================================
            If _use Then
                ' CurrentS is cleared first so it stays empty when the cursor is over no shape;
                ' the first shape found in ascending order wins.
                CurrentS = ""
                l = _shapes.Count
                For i = 1 To l
                    If TryCast(_shapes.Item(i), CShape).CheckOnArea(E1.X, E1.Y) Then
                        CurrentS = TryCast(_shapes.Item(i), CShape).Key
                        picGraphic.Cursor = Cursors.Hand
                        Exit For
                    Else
                        picGraphic.Cursor = Cursors.Default
                    End If
                Next
                Exit Sub
            End If

            If _newShapeOrLine Then
                RaiseEvent EventMouseMove(sender, E1)
                Exit Sub
            End If

            l = _lines.Count
            If l > 0 Then
                For i = 1 To l
                    ' Selected lines only receive the pointer position; a Checked line is reshaped
                    ' with SetLine and redrawn on every move.
                    If TryCast(_lines.Item(i), CLine).Selected Then
                        TryCast(_lines.Item(i), CLine).SetMouse(E1.X, E1.Y, picGraphic)
                    End If
                    If TryCast(_lines.Item(i), CLine).Checked Then
                        TryCast(_lines.Item(i), CLine).SetLine(E1.X, E1.Y)
                        DrawAll()
                    End If
                Next
            End If

            l = _shapes.Count
            If l > 0 Then
                For i = 1 To l
                    ' Every selected shape receives the pointer and the zoom parameters through
                    ' SetMouse.
                    If TryCast(_shapes.Item(i), CShape).Selected Then
                        TryCast(_shapes.Item(i), CShape).SetMouse(E1.X, E1.Y, picGraphic, _offsetX, _offsetY, _scale)
                        'Multi Selected and move together.
                        If Not _flagM Is Nothing _
                            AndAlso Not TryCast(_shapes.Item(i), CShape).Checked _
                            AndAlso Not String.IsNullOrWhiteSpace(_currentS) Then
                            TryCast(_shapes.Item(i), CShape).SetCenterPoint(E1.X - _flagM.X, E1.Y - _flagM.Y, TryCast(_shapes.Item(_currentS), CShape).State)
                        End If
                        '==========================================================================
                        _mouseMoved = Not (_flagM Is Nothing)
                    End If
                Next
                ' Advancing _flagM makes the next delta incremental rather than measured from the
                ' press point.
                If Not _flagM Is Nothing Then
                    _flagM.SetPoint(E1.X, E1.Y)
                End If
            End If

            RaiseEvent EventMouseMove(sender, E1)
            '=============================================================================
            If _useZoom Then
                ' Pans by the raw screen delta since the last event, then redraws; only a
                ' mouse-down that hit nothing sets _mouseIsDown.
                If _mouseIsDown = True Then
                    'Drag at zoom mode
                    _offsetX += e.X - _mouseDownPosition.X
                    _offsetY += e.Y - _mouseDownPosition.Y
                    _mouseDownPosition = e.Location
                    DrawAll()

                End If
            End If
            '======================================================================================================
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Finishes a drag. The first Checked line stops moving and, unless the right button was used,
    ''' takes the release point. The Checked shape is placed at the release point, other selected
    ''' shapes commit their accumulated offset, every shape's Moved flag is reset, and _flagM is
    ''' dropped.
    ''' </summary>
    Private Sub picGraphic_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picGraphic.MouseUp
        Try

            Dim p5 As System.Drawing.PointF
            Dim E1 As System.Windows.Forms.MouseEventArgs
            Dim l As Integer


            'Convert zoomed point to real point.
            p5 = TranPoint(e.Location)

            E1 = New System.Windows.Forms.MouseEventArgs(e.Button, e.Clicks, p5.X, p5.Y, e.Delta)

            Dim i As Integer
            l = _lines.Count
            If l > 0 Then
                For i = 1 To l
                    ' Only the first Checked line is handled; the loop exits either way.
                    If TryCast(_lines.Item(i), CLine).Checked Then
                        TryCast(_lines.Item(i), CLine).StopMoving()
                        If E1.Button = System.Windows.Forms.MouseButtons.Right Then
                            Exit For
                        End If
                        TryCast(_lines.Item(i), CLine).SetLine(E1.X, E1.Y)
                        Exit For
                    End If
                Next
            End If

            l = _shapes.Count
            If l > 0 Then
                For i = 1 To l
                    If TryCast(_shapes.Item(i), CShape).Checked Then
                        If E1.Button <> System.Windows.Forms.MouseButtons.Right Then
                            TryCast(_shapes.Item(i), CShape).SetShape(E1.X, E1.Y)
                        End If
                    Else
                        If TryCast(_shapes.Item(i), CShape).Selected AndAlso E1.Button <> System.Windows.Forms.MouseButtons.Right Then
                            TryCast(_shapes.Item(i), CShape).SetShapeByOffset()
                        End If
                    End If
                    TryCast(_shapes.Item(i), CShape).Moved = False
                Next
                _flagM = Nothing
                ' In the second pass the pressed shape loses Checked but stays selected. A
                ' selected shape released without a drag and without Control is reset with
                ' InitShape, so a plain click on a group member leaves only the clicked shape
                ' selected.
                For i = 1 To l
                    If TryCast(_shapes.Item(i), CShape).Checked Then
                        TryCast(_shapes.Item(i), CShape).Checked = False
                    Else
                        If TryCast(_shapes.Item(i), CShape).Selected AndAlso Not _mouseMoved AndAlso Not _isControlKeyPressed Then
                            TryCast(_shapes.Item(i), CShape).InitShape()
                            ' If the reset shape was the current one, the current key is cleared
                            ' as well.
                            If CurrentS = TryCast(_shapes.Item(i), CShape).Key Then
                                CurrentS = ""
                            End If
                        End If
                    End If
                Next

            End If
            ' Redraws on every release, whether or not anything was hit.
            DrawAll()
            '=============================================================================
            RaiseEvent EventMouseUp(sender, E1)

            If _useZoom Then
                _mouseIsDown = False
            End If
            '======================================================================================================
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    '=========================================================================================
    '=========================================================================================
    Public Function AddLine(ByVal startS As String, ByVal endS As String, ByVal iLStyle As Integer, ByVal c As System.Drawing.Color, Optional ByVal sKey As String = "", Optional ByVal w As Integer = 3) As String
        Dim L As CLine
        Dim l1 As Integer

        Try

            L = New CLine
            l1 = 0

            AddLine = ""
            ' Only an identical start and end pair counts as a duplicate; a line in the opposite
            ' direction is allowed.
            If HasLineByShape(startS, endS) Then Exit Function

            With L
                .Style = iLStyle
                .LineColor = c
                .LineWidth = w
                .Add(startS, endS, Me)

                If sKey <> "" Then
                    .Key = sKey
                    l1 = GetShapeIndex(sKey)
                    If l1 > _linesNum Then
                        _linesNum = l1
                    End If
                Else
                    _linesNum = _linesNum + 1
                    .Key = "Link" & CStr(_linesNum)
                End If

            End With
            ' The duplicate-key check runs before either shape records the key, so a rejected line
            ' leaves the shapes' line lists untouched.
            If _lines.Contains(L.Key) Then
                Throw New ArgumentException("Add failed. Duplicate key value supplied.")
            End If
            'update shape's line attr
            If sKey = "" Then
                ' A self-loop is recorded once on its single shape; otherwise both end shapes
                ' record the key.
                If startS = endS Then
                    TryCast(_shapes.Item(endS), CShape).AddLine("Link" & CStr(_linesNum))
                Else
                    TryCast(_shapes.Item(startS), CShape).AddLine("Link" & CStr(_linesNum))
                    TryCast(_shapes.Item(endS), CShape).AddLine("Link" & CStr(_linesNum))
                End If
            Else
                If startS = endS Then
                    TryCast(_shapes.Item(endS), CShape).AddLine(sKey)
                Else
                    TryCast(_shapes.Item(startS), CShape).AddLine(sKey)
                    TryCast(_shapes.Item(endS), CShape).AddLine(sKey)
                End If
            End If

            _lines.Add(L, L.Key)
            TryCast(_lines.Item(L.Key), CLine).Selected = True

            If _currentS <> "" Then
                TryCast(_shapes.Item(_currentS), CShape).Selected = False
            End If
            DrawAll()

            _currentL = L.Key
            _currentS = ""

            picGraphic.Cursor = Cursors.Default
            _newShapeOrLine = False
            AddLine = L.Key
        Catch ex As Exception
            AddLine = ""
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Function
    ''' <summary>
    ''' Creates a 64 by 64 node at (x, y), selects it, makes it current and returns its key. An
    ''' empty string is returned on any failure, including a key already in the collection. Key
    ''' numbering follows AddLine's rule with the Node prefix: with NodesNum at 3 and no key given,
    ''' the shape becomes Node4.
    ''' </summary>
    Public Function AddShape(ByVal x As Single, ByVal y As Single, ByVal iShape As Integer, ByVal txt As String _
                             , ByVal imgPath As String, Optional ByVal sKey As String = "", Optional ByVal textAlign As CESEnum_TextAlign = CESEnum_TextAlign.alignMiddle, Optional ByVal nodeStyle As String = "") As String
        Dim g As System.Drawing.Graphics = Nothing
        Dim s As CShape
        Dim l As Integer

        Dim hStyle As New Font("宋体", 10)
        Dim size As SizeF = New System.Drawing.SizeF
        Try
            g = picGraphic.CreateGraphics()
            AddShape = ""
            s = New CShape
            s.Selected = True
            s.Style = iShape
            s.ImgPath = imgPath
            s.Text = txt
            s.TextAlign = textAlign
            s.NodeStyle = nodeStyle
            ' Add receives a Graphics from the picture box, which is disposed in Finally.
            s.Add(x, y, Me, g, 64, 64)

            If sKey <> "" Then
                s.Key = sKey
                l = GetShapeIndex(sKey)
                If l > _nodesNum Then
                    _nodesNum = l
                End If
            Else
                _nodesNum = _nodesNum + 1
                s.Key = "Node" & CStr(_nodesNum)
            End If

            ' Collection.Add throws on a duplicate key; the Catch then returns an empty string.
            _shapes.Add(s, s.Key)
            '=========================================================
            _currentS = s.Key
            _currentL = ""

            DrawAll()
            picGraphic.Cursor = Cursors.Default
            _newShapeOrLine = False
            AddShape = s.Key
        Catch ex As Exception
            AddShape = ""
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        Finally
            If g IsNot Nothing Then g.Dispose()
            hStyle.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds a caller-built shape under the Key it already has, sized 100 by 50. Unlike the other
    ''' overload, it leaves NodesNum, the current keys, the cursor and placement mode unchanged.
    ''' </summary>
    Public Function AddShape(ByVal x As Integer, ByVal y As Integer, ByVal shape As CShape) As String
        Dim s As CShape
        Dim g As System.Drawing.Graphics = Nothing
        Try
            g = picGraphic.CreateGraphics()

            s = shape
            s.Add(x, y, Me, g, 100, 50)

            _shapes.Add(s, s.Key)

            DrawAll()

            AddShape = s.Key
        Catch ex As Exception
            AddShape = ""
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        Finally
            If g IsNot Nothing Then g.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Changes the text, image, alignment and style of an existing shape. SetFWidthHeight runs
    ''' after the new text and image are assigned, so it works from them, and UpdateLineByKey(True)
    ''' lets attached lines follow. An unknown key throws inside the Try and is reported through
    ''' ErrorControl.
    ''' </summary>
    Public Sub UpdateShape(ByVal sKey As String, ByVal txt As String, ByVal imgPath As String _
                           , Optional ByVal textAlign As Integer = 1, Optional ByVal nodeStyle As String = "")
        Dim shape As CShape
        Dim g As System.Drawing.Graphics = Nothing

        Try
            shape = New CShape
            g = picGraphic.CreateGraphics()

            '=========================================================
            With TryCast(_shapes.Item(sKey), CShape)
                .Text = txt
                .ImgPath = imgPath
                .SetFWidthHeight(g)
                .TextAlign = textAlign
                .NodeStyle = nodeStyle
                .UpdateLineByKey(True)
            End With

            DrawAll()
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        Finally
            If g IsNot Nothing Then g.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' An empty key is ignored. Otherwise the line's own Remove is called with its key, the current
    ''' line is cleared and the canvas is redrawn; an unknown key is reported through ErrorControl.
    ''' </summary>
    Public Sub RemoveLine(ByVal sKey As String)
        Try
            If sKey <> "" Then
                TryCast(_lines.Item(sKey), CLine).Remove(sKey)
                _currentL = ""
                DrawAll()
            End If
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Removes every line listed in the shape's comma-separated Lines string, then the shape
    ''' itself, clears _currentS and redraws. Collection indices close up after a removal, so the
    ''' Align reference index is fixed first: removing that shape resets it to 0, and removing an
    ''' earlier shape shifts it down. Removing index 2 while _fisSelect is 4 leaves it at 3.
    ''' </summary>
    Public Sub RemoveShape(ByVal key As String)
        Dim sKey As String
        Dim sLines As String
        Dim arrLines() As String
        Dim i As Integer

        Try
            sLines = TryCast(_shapes.Item(key), CShape).Lines
            ' Each key goes through RemoveLine, which redraws once per line.
            If sLines <> "" Then
                arrLines = Split(sLines, ",")
                For i = 0 To UBound(arrLines)
                    sKey = arrLines(i)
                    RemoveLine(sKey)
                Next
            End If
            For i = 1 To _shapes.Count
                If TryCast(_shapes.Item(i), CShape).Key = key Then
                    If i = _fisSelect Then
                        _fisSelect = 0
                    ElseIf i < _fisSelect Then
                        _fisSelect -= 1
                    End If
                    Exit For
                End If
            Next
            _shapes.Remove(key)
            _currentS = ""
            DrawAll()
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Scans the lines for one starting at s and ending at e. On a match it shows an information
    ''' box naming both shapes' texts and returns True. It returns False when no line matches or
    ''' when the scan fails.
    ''' </summary>
    Private Function HasLineByShape(ByVal s As String, ByVal e As String) As Boolean
        Dim l As Integer
        Dim i As Integer
        Dim CLn As CLine
        Try
            HasLineByShape = False
            l = _lines.Count
            For i = 1 To l
                CLn = CType(_lines.Item(i), CLine)

                If CLn.StartKey = s And CLn.EndKey = e Then
                    Dim msg As String = Localizer.LoadResString("R34630", "任务 @ 与 @ 间已存在流程连线，请重新选择需要连线的任务。")
                    Call MsgBox(ErrorControl.GetErrMsg(msg, New Object() {TryCast(_shapes.Item(s), CShape).Text, TryCast(_shapes.Item(e), CShape).Text}), _
                         MsgBoxStyle.Information, Localizer.LoadResString("R14", "提示"))
                    HasLineByShape = True
                    Exit Function
                End If
            Next
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Function


    ''' <summary>
    ''' Builds a graphic root with w, h and FisSelect attributes, a shapes element holding each
    ''' shape's ToXml and a lines element holding each line's ToXml, in collection order. It returns
    ''' the root's markup, or an empty string on error. Each fragment is parsed with LoadXml into
    ''' the same XmlDocument, so its element belongs to that document and can be appended. The root
    ''' is never attached to the document, so reloading the document's content does not disturb it.
    ''' </summary>
    Public Function GraphicToXml() As String
        Dim w As Single
        Dim h As Single
        Dim r As System.Xml.XmlElement
        Dim ShapeE As System.Xml.XmlElement
        Dim e As System.Xml.XmlElement
        Dim lineE As System.Xml.XmlElement
        Dim xd As Xml.XmlDocument

        Dim s As String
        Dim s1 As String
        Dim Shape As CShape
        Dim Ln As CLine

        Dim i As Integer
        Dim l As Integer
        Try
            xd = New Xml.XmlDocument
            s = "<graphic w='" & CStr(w) & "' h='" & CStr(h) & "' FisSelect='" & CStr(_fisSelect) & "'><lines/><shapes/></graphic>"
            r = xd.CreateElement("graphic")

            With r
                .SetAttribute("w", CStr(w))
                .SetAttribute("h", CStr(h))
                .SetAttribute("FisSelect", CStr(_fisSelect))
            End With


            ShapeE = xd.CreateElement("shapes")
            r.AppendChild(ShapeE)
            'Shapes=================================================================
            l = _shapes.Count
            If l > 0 Then
                For i = 1 To l
                    Shape = CType(_shapes.Item(i), CShape)
                    s1 = Shape.ToXml
                    xd.LoadXml(s1)
                    e = xd.DocumentElement
                    ShapeE.AppendChild(e)
                Next
            End If
            'lines=====================================================================
            lineE = xd.CreateElement("lines")
            r.AppendChild(lineE)

            l = _lines.Count
            If l > 0 Then
                For i = 1 To l
                    Ln = CType(_lines.Item(i), CLine)
                    s1 = Ln.ToXml
                    xd.LoadXml(s1)
                    e = xd.DocumentElement
                    lineE.AppendChild(e)
                Next
            End If
            '=================================================================
            Return r.OuterXml
        Catch ex As Exception
            GraphicToXml = ""

            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Function
#Region "根据XML解析当前图形"
    ''' <summary>
    ''' 根据XML解析当前图形
    ''' </summary>
    ''' <param name="sXml"></param>
    ''' <param name="zoomFactor"></param>
    ''' <param name="onePageScroll">true:展示按照实际宽高；false：根据控件大小自适应，超过滚动条</param>
    ''' <remarks></remarks>
    Public Sub XmlToGraphic(ByVal sXml As String, Optional ByRef zoomFactor As Single = 1, Optional ByVal onePageScroll As Boolean = False)
        Dim Shape As CShape
        Dim Ln As CLine

        Dim xd As System.Xml.XmlDocument
        Dim elShape As System.Xml.XmlElement
        Dim elLine As System.Xml.XmlElement

        Dim sStartKey As String
        Dim sEndKey As String

        Dim lColor As System.Drawing.Color
        Dim lWidth As Integer

        Dim l As Integer
        Dim i As Integer

        Dim w As Single
        Dim h As Single
        Dim oX As Single
        Dim oY As Single
        Dim maxW As Single
        Dim maxH As Single

        Dim provider As System.IFormatProvider

        Dim arr() As String

        Try
            ' Replaces the whole diagram. Both collections are emptied, root attributes restore
            ' the zoom factor, reference index, scale and offsets, and then shapes and lines are
            ' rebuilt and the canvas is sized and redrawn. A parsing failure stops the load in the
            ' Catch and keeps whatever was added before it.
            Me._onePageScroll = onePageScroll

            xd = New System.Xml.XmlDocument
            maxW = 0
            maxH = 0
            _shapes.Clear()
            _lines.Clear()

            xd.LoadXml(sXml)
            Dim r As System.Xml.XmlElement
            r = xd.DocumentElement
            '==========================================================================
            '==========================================================================
            provider = New DftFormat()
            ' zoomFactor is ByRef, so a zf attribute overrides the caller's value and passes it
            ' back. Every stored coordinate and size is divided by it, so x = 300 with zf = 1.5
            ' loads as 200.
            If r.GetAttribute("zf") <> "" Then
                zoomFactor = Convert.ToSingle(r.GetAttribute("zf"), provider)
            End If
            If r.GetAttribute("FisSelect") <> "" Then
                _fisSelect = CInt(r.GetAttribute("FisSelect"))
            End If

            ' Scale and offsets are restored whether or not zoom is enabled, and TranPoint uses
            ' them in either case.
            If r.GetAttribute("scale") <> "" Then
                _scale = Convert.ToDouble(r.GetAttribute("scale"), provider)
            End If
            If r.GetAttribute("offsetX") <> "" Then
                _offsetX = Convert.ToDouble(r.GetAttribute("offsetX"), provider)
            End If
            If r.GetAttribute("offsetY") <> "" Then
                _offsetY = Convert.ToDouble(r.GetAttribute("offsetY"), provider)
            End If

            '==========================================================================
            '==========================================================================
            If r.ChildNodes.Count > 0 Then
                With r
                    w = Convert.ToSingle(.GetAttribute("w"), provider) / zoomFactor
                    h = Convert.ToSingle(.GetAttribute("h"), provider) / zoomFactor
                End With
                For Each elShape In r.SelectNodes("shapes/shape")
                    oX = Convert.ToSingle(elShape.GetAttribute("x"), provider) / zoomFactor
                    oY = Convert.ToSingle(elShape.GetAttribute("y"), provider) / zoomFactor
                    w = Convert.ToSingle(elShape.GetAttribute("w"), provider) / zoomFactor
                    h = Convert.ToSingle(elShape.GetAttribute("h"), provider) / zoomFactor

                    ' The canvas extent tracks each shape's far edge plus a 100-pixel margin; a
                    ' shape at x 500 with width 120 needs at least 720.
                    maxW = Math.Max(maxW, oX + w + 100)
                    maxH = Math.Max(maxH, oY + h + 100)

                    Shape = New CShape
                    With Shape
                        ' The shape's line list is restored from its lines attribute before Add is
                        ' called.
                        .AddLine(elShape.GetAttribute("lines"))
                        .Text = elShape.GetAttribute("text")
                        Using g As System.Drawing.Graphics = picGraphic.CreateGraphics
                            ' Absolute values are used, so negative stored positions or sizes load
                            ' as their magnitudes.
                            .Add(Math.Abs(oX), Math.Abs(oY), Me, g, Math.Abs(w), Math.Abs(h))
                        End Using
                        .Key = elShape.GetAttribute("key")
                        ' Missing attributes fall back to defaults: style 7, not selected, middle
                        ' text alignment, and MakeStyleXml values of 1, 0 and 0 for font, color
                        ' and bgcolor.
                        .Style = IIf(String.IsNullOrWhiteSpace(elShape.GetAttribute("style")), 7, elShape.GetAttribute("style"))
                        .Selected = IIf(String.IsNullOrWhiteSpace(elShape.GetAttribute("selected")), False, elShape.GetAttribute("selected"))

                        .ImgPath = elShape.GetAttribute("imgPath")
                        If elShape.GetAttributeNode("textAlign") Is Nothing OrElse elShape.GetAttribute("textAlign") = "" Then
                            .TextAlign = CESEnum_TextAlign.alignMiddle
                        Else
                            .TextAlign = CInt(elShape.GetAttribute("textAlign"))
                        End If

                        .NodeStyle = .MakeStyleXml(IIf(elShape.HasAttribute("font"), elShape.GetAttribute("font"), 1),
                                                   IIf(elShape.HasAttribute("color"), elShape.GetAttribute("color"), 0),
                                                   IIf(elShape.HasAttribute("bgcolor"), elShape.GetAttribute("bgcolor"), 0))
                        ' When several shapes are stored as selected, the last one read becomes
                        ' current.
                        If .Selected Then
                            _currentS = .Key
                        End If
                    End With

                    _shapes.Add(Shape, Shape.Key)

                    ' NodesNum rises to the largest trailing number among the loaded keys, so
                    ' later generated Node keys skip past them.
                    l = GetShapeIndex(Shape.Key)
                    If l > _nodesNum Then
                        _nodesNum = l
                    End If
                Next
                '=======================================================================
                '=======================================================================
                For Each elLine In r.SelectNodes("lines/line")
                    sStartKey = elLine.GetAttribute("startKey")
                    sEndKey = elLine.GetAttribute("endKey")

                    ' lColor is read as a signed ARGB integer when it is numeric and falls back to
                    ' green otherwise; a missing width defaults to 2 and a missing style to 1.
                    If IsNumeric(elLine.GetAttribute("lColor")) Then
                        lColor = Drawing.Color.FromArgb(CInt(elLine.GetAttribute("lColor")))
                    Else
                        lColor = Drawing.Color.Green
                    End If
                    lWidth = IIf(elLine.GetAttribute("lWidth") = "", 2, elLine.GetAttribute("lWidth"))


                    Ln = New CLine
                    With Ln
                        .Style = IIf(elLine.GetAttribute("style") = "", 1, elLine.GetAttribute("style"))
                        .Add(sStartKey, sEndKey, Me)
                        .LineColor = lColor
                        .LineWidth = lWidth
                        .Key = elLine.GetAttribute("key")
                        .Selected = IIf(String.IsNullOrWhiteSpace(elLine.GetAttribute("selected")), False, elLine.GetAttribute("selected"))

                        ' startPId and endPId must be present and numeric; CInt on an empty value
                        ' throws and ends the load.
                        .StartPId = CInt(elLine.GetAttribute("startPId"))
                        .EndPId = CInt(elLine.GetAttribute("endPId"))
                        ' Angle brackets in the description are escaped to entities before
                        ' storing.
                        .Desc = elLine.GetAttribute("desc").Replace("<", "&lt;").Replace(">", "&gt;")

                        .LineCap = CInt(PubFunc.getNodeAttr(elLine, "lineCap", CStr(0)))

                        If sStartKey = sEndKey Then
                            TryCast(_shapes.Item(sEndKey), CShape).AddLine(.Key)
                        Else
                            TryCast(_shapes.Item(sStartKey), CShape).AddLine(.Key)
                            TryCast(_shapes.Item(sEndKey), CShape).AddLine(.Key)
                        End If
                        ' movePoint must hold at least six comma-separated numbers, read as three
                        ' x,y pairs for points 0 to 2. Each is divided by the zoom factor like
                        ' every other coordinate.
                        If Not String.IsNullOrWhiteSpace(elLine.GetAttribute("movePoint")) Then
                            arr = Split(elLine.GetAttribute("movePoint"), ",")
                            For i = 0 To UBound(arr)
                                arr(i) = Convert.ToSingle(arr(i), provider) / zoomFactor
                            Next
                            .UpdateMovePoint(arr(0), arr(1), 0)
                            .UpdateMovePoint(arr(2), arr(3), 1)
                            .UpdateMovePoint(arr(4), arr(5), 2)
                        End If

                        If .Selected Then
                            _currentL = .Key
                        End If
                    End With

                    _lines.Add(Ln, Ln.Key)

                    ' LinesNum rises the same way from each line key's trailing number.
                    l = GetShapeIndex(Ln.Key)
                    If l > _linesNum Then
                        _linesNum = l
                    End If
                Next
            End If
            ' The canvas is sized from the shapes' extent before the final redraw, so DrawAll's
            ' bitmap matches the new size.
            FitCanvasToPanel(maxW, maxH)

            DrawAll()

        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Clears all selection, redraws and enters placement mode. "s" shows a cross cursor, "l" an
    ''' up-arrow, and any other value leaves the cursor as it was. Placement mode ends in AddShape,
    ''' AddLine or SetCancelShapeOrLine.
    ''' </summary>
    Public Sub SetNewShapeOrLine(ByVal type As String)
        IniteAll()
        DrawAll()
        _newShapeOrLine = True
        If type = "s" Then
            picGraphic.Cursor = Cursors.Cross
        ElseIf type = "l" Then
            picGraphic.Cursor = Cursors.UpArrow
        End If
    End Sub
    ''' <summary>
    ''' Leaves placement mode with the selection cleared and the default cursor.
    ''' </summary>
    Public Sub SetCancelShapeOrLine()
        IniteAll()
        DrawAll()
        _newShapeOrLine = False
        picGraphic.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Returns the integer formed by the trailing run of digits in a key. Node17 gives 17, Link
    ''' gives 0, A12B gives 0 because the last character is not a digit, and 42 gives 42. An empty
    ''' key returns 0, since False converts to 0. A digit run too large for Integer throws, and the
    ''' calling method's Try reports it.
    ''' </summary>
    Private Function GetShapeIndex(ByVal sShape As String) As Integer
        Dim L As Integer
        Dim i As Integer
        Dim M As Integer
        Dim sS As String
        Dim iL As Integer

        L = Len(sShape)
        If L = 0 Then
            GetShapeIndex = False
            Exit Function
        End If
        iL = 0
        ' Walks backward while the characters are digits; iL ends at the first position of that
        ' run.
        For i = L To 1 Step -1
            If Not IsNumeric(Mid(sShape, i, 1)) Then
                Exit For
            End If
            iL = i
        Next
        If iL > 0 Then

            sS = Mid(sShape, iL)
            M = CType(sS, Integer)
        End If
        GetShapeIndex = M
    End Function


    ''' <summary>
    ''' EventArgs carries no position, so the cursor location is read from Control.MousePosition and
    ''' converted to diagram coordinates. Shapes and then lines are tested in ascending order, each
    ''' list raising EventDoubleClick for its first hit. In zoom mode, a double-click on empty space
    ''' resets scale to 1 and offsets to 0, and the view changes at the next DrawAll.
    ''' </summary>
    Private Sub picGraphic_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles picGraphic.DoubleClick

        Try
            If _use Then
                Exit Sub
            End If
            'compute mouse point according to picture layout.
            Dim pointV As System.Drawing.Point = picGraphic.PointToClient(Windows.Forms.Control.MousePosition)
            Dim vx As Integer = pointV.X
            pointV = picGraphic.PointToClient(Windows.Forms.Control.MousePosition)
            Dim vy As Integer = pointV.Y

            'Convert zoomed point to real point.
            Dim sp As Point = New Point(vx, vy)
            Dim p5 As System.Drawing.PointF = TranPoint(sp)

            vx = p5.X
            vy = p5.Y
            Dim i As Integer, l As Integer
            Dim key As String

            l = _shapes.Count
            '调整提示框时，只双击打开任务
            If l > 0 Then
                For i = 1 To l
                    If TryCast(_shapes.Item(i), CShape).CheckOnArea(vx, vy) Then
                        key = TryCast(_shapes.Item(i), CShape).Key
                        RaiseEvent EventDoubleClick(TryCast(_shapes.Item(i), CShape).Key)
                        Exit For
                    End If
                Next
            End If
            l = _lines.Count
            If l > 0 Then
                For i = 1 To l
                    If TryCast(_lines.Item(i), CLine).CheckOnArea(vx, vy) Then
                        key = TryCast(_lines.Item(i), CLine).Key
                        RaiseEvent EventDoubleClick(TryCast(_lines.Item(i), CLine).Key)
                        Exit For
                    End If
                Next
            End If
            '==============================================================
            If _useZoom AndAlso String.IsNullOrEmpty(key) Then
                _scale = 1
                _offsetX = 0
                _offsetY = 0
            End If
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub


    ''' <summary>
    ''' Outside an Enabled change, a Refresh empties both collections and the current keys and
    ''' redraws a blank canvas, so every shape and line must be added again afterwards. NodesNum and
    ''' LinesNum are not reset.
    ''' </summary>
    Public Overrides Sub Refresh()
        '===================================================
        MyBase.Refresh()
        If _enabledChanging Then Return

        _currentL = ""
        _currentS = ""

        _shapes.Clear()
        _lines.Clear()

        picGraphic.Refresh()
        DrawAll()
    End Sub
    ''' <summary>
    ''' Mono repaints a control whose Enabled changes (a modal dialog over the form disables it) by calling Refresh:
    ''' that repaint stays a plain one and leaves the shapes and lines.
    ''' </summary>
    Private _enabledChanging As Boolean
    ''' <summary>
    ''' The flag is cleared in Finally, so a failure in the base handler cannot leave later Refresh
    ''' calls skipped.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        _enabledChanging = True
        Try
            MyBase.OnEnabledChanged(e)
        Finally
            _enabledChanging = False
        End Try
    End Sub
    ''' <summary>
    ''' Before Panel1 resizes, the canvas is enlarged if needed and redrawn, because DrawAll sizes
    ''' its bitmap to the picture box.
    ''' </summary>
    Private Sub Panel1_beforeResize(ByVal e As System.EventArgs) Handles Panel1.beforeResize
        '===================================================
        MakeGraphic()
        DrawAll()
        Panel1.Focus()
    End Sub
    ''' <summary>
    ''' Keeps the canvas at least 100 pixels wider and taller than the panel: an 800-wide panel with
    ''' a 700-wide canvas makes the canvas 900. A larger canvas is left alone.
    ''' </summary>
    Private Sub MakeGraphic()
        '===================================================
        If picGraphic.Width <= Panel1.Width Then
            picGraphic.Width = Panel1.Width + 100
        End If
        If picGraphic.Height <= Panel1.Height Then
            picGraphic.Height = Panel1.Height + 100
        End If
    End Sub

    ''' <summary>
    ''' Grows the canvas by 100 pixels when a scrollbar reaches its last page, capping width at
    ''' ScrollH, and shrinks it back to panel size plus 100 when the scrollbar returns to its
    ''' minimum. Vertical growth has no cap in this handler. Afterwards the canvas is raised back to
    ''' the floor from FitCanvasToPanel: with _maxWidth 1500 and an 800-wide panel, scrolling left
    ''' to 0 first sets 900 and then restores 1500.
    ''' </summary>
    Private Sub Panel1_Scroll(ByVal sender As Object, ByVal direct As Ocx11.ScrollPanel.ScrollDirection) Handles Panel1.Scroll
        '===================================================
        If direct = Ocx11.ScrollPanel.ScrollDirection.horizontal Then
            If Panel1.HorizontalScroll.Value >= Panel1.HorizontalScroll.Maximum - Panel1.HorizontalScroll.LargeChange Then
                picGraphic.Width += 100
                If picGraphic.Width > _scrollH Then
                    picGraphic.Width = _scrollH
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
        If picGraphic.Width <> Math.Max(_maxWidth, picGraphic.Width) Then
            picGraphic.Width = Math.Max(_maxWidth, picGraphic.Width)
        End If
        If picGraphic.Height <> Math.Max(_maxHeight, picGraphic.Height) Then
            picGraphic.Height = Math.Max(_maxHeight, picGraphic.Height)
        End If
    End Sub
    ''' <summary>
    ''' Exposes the drawing surface itself to callers.
    ''' </summary>
    Public Function Graphic() As PictureBox
        Return picGraphic
    End Function
    ''' <summary>
    ''' Gives Panel1 focus on load so that arrow and Control keys reach its key handlers.
    ''' </summary>
    Private Sub Panel1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Panel1.Select()
    End Sub
    ''' <summary>
    ''' Arrow keys nudge every selected shape one step through SetDirOffset and refresh their lines.
    ''' The Control key sets the multi-select flag, and any other key maps to Stoped and returns.
    ''' Nothing happens when there are no shapes.
    ''' </summary>
    Private Sub Panel1_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Panel1.PreviewKeyDown
        Dim i As Integer
        Dim l As Integer
        Dim m As CShape.CESEnum_MoveDir

        Try

            l = _shapes.Count
            If l <= 0 Then
                Exit Sub
            End If
            Select Case e.KeyCode
                Case Keys.Left
                    m = CShape.CESEnum_MoveDir.Left
                Case Keys.Up
                    m = CShape.CESEnum_MoveDir.Up
                Case Keys.Right
                    m = CShape.CESEnum_MoveDir.Right
                Case Keys.Down
                    m = CShape.CESEnum_MoveDir.Down
                Case Keys.ControlKey
                    _isControlKeyPressed = True
                Case Else
                    m = CShape.CESEnum_MoveDir.Stoped
            End Select

            If m = CShape.CESEnum_MoveDir.Stoped Then
                Exit Sub
            End If

            For i = 1 To l
                If TryCast(_shapes.Item(i), CShape).Selected Then
                    TryCast(_shapes.Item(i), CShape).SetDirOffset(m)
                    TryCast(_shapes.Item(i), CShape).UpdateLineByKey(False)
                End If
            Next
            DrawAll()
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Any key release clears the Control flag, not only a release of the Control key.
    ''' </summary>
    Private Sub Panel1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Panel1.KeyUp
        _isControlKeyPressed = False

    End Sub

    ''' <summary>
    ''' Needs at least two selected shapes; otherwise it shows a message and stops. The reference
    ''' shape is the one at index _fisSelect. For each selected shape a start point is taken from
    ''' it, a GetPoint position index per edge direction or its X and Y for Center and Middle, and
    ''' passed to that shape's Align, after which its lines are updated.
    ''' </summary>
    Public Sub Align(ByVal align As CShape.CESEnum_MoveDir)
        Dim l As Integer
        Dim i As Integer
        Dim cnt As Integer
        Dim startpoint As CPoint
        startpoint = New CPoint
        Dim origin As CShape
        Try
            l = _shapes.Count
            If l <= 0 Then Exit Sub
            For i = 1 To l
                If TryCast(_shapes.Item(i), CShape).Selected Then
                    cnt = cnt + 1
                End If
            Next
            If cnt <= 1 Then
                MsgBox("请选择多个图标后对齐")
                Exit Sub
            End If
            ' When _fisSelect is 0 this lookup throws, and the Catch reports it.
            origin = CType(_shapes.Item(_fisSelect), CShape)
            For i = 1 To l
                If TryCast(_shapes.Item(i), CShape).Selected Then
                    Select Case align
                        Case CShape.CESEnum_MoveDir.Left
                            startpoint.SetPoint(origin.GetPoint(7).X, origin.GetPoint(7).Y)
                        Case CShape.CESEnum_MoveDir.Up
                            startpoint.SetPoint(origin.GetPoint(1).X, origin.GetPoint(1).Y)
                        Case CShape.CESEnum_MoveDir.Right
                            startpoint.SetPoint(origin.GetPoint(3).X, origin.GetPoint(3).Y)
                        Case CShape.CESEnum_MoveDir.Down
                            startpoint.SetPoint(origin.GetPoint(5).X, origin.GetPoint(5).Y)
                        Case CShape.CESEnum_MoveDir.Center
                            startpoint.SetPoint(origin.X, origin.Y)
                        Case CShape.CESEnum_MoveDir.Middle
                            startpoint.SetPoint(origin.X, origin.Y)
                    End Select
                    TryCast(_shapes.Item(i), CShape).Align(align, startpoint)
                    TryCast(_shapes.Item(i), CShape).UpdateLineByKey(False)
                End If
            Next
            DrawAll()
        Catch ex As Exception
            ErrorControl.EchoError(ex, -1, "", 0)
        End Try
    End Sub
    ''' <summary>
    ''' Counts selected shapes with the same test Align uses.
    ''' </summary>
    Public Function SelCount() As Integer
        Dim count As Integer
        Dim l As Integer
        Dim i As Integer
        l = _shapes.Count
        If l > 0 Then
            For i = 1 To l
                If TryCast(_shapes.Item(i), CShape).Selected Then
                    count = count + 1
                End If
            Next
        End If
        Return count
    End Function
    ''' <summary>
    ''' Counts selected shapes whose Text is not empty.
    ''' </summary>
    Public Function SelHasTxtCount() As Integer
        Dim count As Integer
        Dim l As Integer
        Dim i As Integer
        l = _shapes.Count
        If l > 0 Then
            For i = 1 To l
                If TryCast(_shapes.Item(i), CShape).Selected AndAlso Not CType(_shapes.Item(i), CShape).Text = "" Then
                    count = count + 1
                End If
            Next
        End If
        Return count
    End Function

    ''' <summary>
    ''' Reselects Panel1 whenever the control becomes visible, so keyboard input keeps reaching it.
    ''' </summary>
    Private Sub Uo_BaseGraphic_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            Panel1.Select()
        End If
    End Sub
    ''' <summary>
    ''' Applies one text alignment to every selected shape and redraws; with no shapes it returns
    ''' without drawing.
    ''' </summary>
    Public Sub TextAlign(ByVal textAlign As CESEnum_TextAlign)
        Dim l As Integer
        Dim i As Integer

        l = _shapes.Count
        If l = 0 Then
            Exit Sub
        End If
        For i = 1 To l
            If TryCast(_shapes.Item(i), CShape).Selected Then
                TryCast(_shapes.Item(i), CShape).TextAlign = textAlign
            End If
        Next
        DrawAll()
    End Sub

    ''' <summary>
    ''' index is the 1-based collection position; a value out of range throws from Collection.
    ''' </summary>
    Public Function IsSelected(ByVal index As Integer) As Boolean
        Return TryCast(_shapes.Item(index), CShape).Selected
    End Function

    ''' <summary>
    ''' Both getters read the shape named by CurrentS, so a shape must be current when they are
    ''' called.
    ''' </summary>
    Public Function GetCurrentNodeTextAlign() As CESEnum_TextAlign
        Return TryCast(_shapes.Item(CurrentS), CShape).TextAlign
    End Function
    Public Function GetCurrentNodeStyle() As String
        Return TryCast(_shapes.Item(CurrentS), CShape).NodeStyle
    End Function

    ''' <summary>
    ''' Sets the same style string on every selected shape, then redraws.
    ''' </summary>
    Public Sub SetNodeStyle(ByVal nodeStyle As String)
        Dim l As Integer
        Dim i As Integer

        l = _shapes.Count
        If l = 0 Then
            Exit Sub
        End If
        For i = 1 To l
            If TryCast(_shapes.Item(i), CShape).Selected Then
                TryCast(_shapes.Item(i), CShape).NodeStyle = nodeStyle
            End If
        Next
        DrawAll()
    End Sub

    ''' <summary>
    ''' 获取选中的一个节点的显示信息（目前只获取索引为最小的一个节点信息），没有则返回空
    ''' 多个节点显示应该是一致的
    ''' </summary>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function GetNodeStyle() As String
        Dim l As Integer
        Dim i As Integer

        l = _shapes.Count
        If l > 0 Then
            For i = 1 To l
                If TryCast(_shapes.Item(i), CShape).Selected Then
                    Return TryCast(_shapes.Item(i), CShape).NodeStyle
                End If
            Next
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Switches to a plain background colour given as an ARGB integer; the background image is
    ''' detached and disposed, and its path is forgotten.
    ''' </summary>
    Public Sub SetBG(ByVal c As Integer)
        picGraphic.BackgroundImage = Nothing
        DisposeBG()
        _bgImgPath = Nothing
        picGraphic.BackColor = System.Drawing.Color.FromArgb(c)
    End Sub
    ''' <summary>
    ''' Copies the image to a free name by appending _1 until the name is unused (bg.png becomes
    ''' bg.png_1, or bg.png_1_1 if that exists) and loads from the copy, so the file Image.FromFile
    ''' keeps open is the copy. The copy from the previous call is deleted first. Layout 5 builds a
    ''' cropped fill through SetBGImgCut; other values are cast straight to WinForms ImageLayout.
    ''' All failures are swallowed.
    ''' </summary>
    Public Sub SetBG(ByVal imgPath As String, ByVal imgLayout As CESEnum_BGImgLayout)
        Dim copyName As String
        ' An empty path leaves the current background unchanged.
        If String.IsNullOrEmpty(imgPath) Then Exit Sub
        Try
            picGraphic.BackgroundImage = Nothing
            DisposeBG()
            Try
                If Not String.IsNullOrEmpty(_bgImgPath) AndAlso File.Exists(_bgImgPath) Then File.Delete(_bgImgPath)
            Catch ex As Exception
            End Try
            copyName = imgPath & "_1"
            While File.Exists(copyName)
                copyName += "_1"
            End While
            File.Copy(imgPath, copyName)
            _bgImgPath = copyName
            _bgImgLayout = imgLayout
            If imgLayout = 5 Then
                SetBGImgCut()
            Else
                _bgImg = System.Drawing.Image.FromFile(copyName)
                picGraphic.BackgroundImage = _bgImg
                picGraphic.BackgroundImageLayout = CType(imgLayout, System.Windows.Forms.ImageLayout)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The cropped background depends on the canvas size, so it is rebuilt on every resize;
    ''' SetBGImgCut returns at once for other layouts.
    ''' </summary>
    Private Sub picGraphic_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles picGraphic.Resize
        SetBGImgCut()
    End Sub

    ''' <summary>
    ''' Owned here and released by DisposeBG before it is replaced and when the control is disposed.
    ''' </summary>
    Private _bgImg As System.Drawing.Image                      '保存背景图片用于释放
    Private _bgImgLayout As CESEnum_BGImgLayout                 '保存背景图片布局
    Private _bgImgPath As String                                '保存背景图片路径
    ''' <summary>
    ''' Works only for layout 5: it disposes the old image and installs a freshly cropped one, drawn
    ''' without further layout scaling. If changeSizeImg returns Nothing, the background is simply
    ''' empty.
    ''' </summary>
    Private Sub SetBGImgCut()
        If _bgImgLayout <> 5 Then Exit Sub
        DisposeBG()
        _bgImg = changeSizeImg(_bgImgPath)
        picGraphic.BackgroundImage = _bgImg
        picGraphic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
    End Sub

    ''' <summary>
    ''' 改变图片大小并居中绘制,并不改变原图
    ''' </summary>
    ''' <param name="imgPath"></param>
    ''' <returns>返回新的大小的新图片，注意释放</returns>
    ''' <remarks></remarks>
    Private Function changeSizeImg(ByVal imgPath As String) As System.Drawing.Image
        Dim tempBmp As System.Drawing.Bitmap = Nothing
        Dim tempImg As System.Drawing.Image = Nothing
        ' A missing path or file returns Nothing.
        If String.IsNullOrEmpty(imgPath) Then Return Nothing
        If Not File.Exists(imgPath) Then Return Nothing
        Try
            Dim width2 As Integer = picGraphic.Width
            Dim height2 As Integer = picGraphic.Height
            tempImg = System.Drawing.Image.FromFile(imgPath)
            Dim width As Integer = tempImg.Width
            Dim height As Integer = tempImg.Height

            ' Compares the width/height ratio of the canvas (ws) with that of the image (hs),
            ' scales the image to cover the canvas, then crops the centred part. With an 800 by
            ' 400 canvas (ws 2) and a 600 by 600 image (hs 1), ws > hs, so the image is scaled to
            ' 800 by 800 and rows 200 to 600 are kept.
            Dim ws As Single = width2 * 1.0F / height2
            Dim hs As Single = width * 1.0F / height

            ' Equal ratios return a fresh image loaded from the file at its own size, without
            ' scaling.
            If ws = hs Then
                '图片宽高比例和控件宽高比例相同
                Return System.Drawing.Image.FromFile(imgPath)
            End If

            Dim flag As Boolean
            flag = ws > hs

            Dim newStartPointX As Integer
            Dim newStartPointY As Integer
            Dim newWidth As Integer
            Dim newHeight As Integer
            If flag Then
                '图片宽高比小于控件宽高比，以控件宽度进行等比例缩放
                newWidth = picGraphic.Width
                newHeight = (newWidth * height / width)
                newStartPointX = 0
                newStartPointY = (newHeight - height2) / 2
            Else
                '图片宽高比大于控件宽高比，以控件高度进行等比例缩放
                newHeight = picGraphic.Height
                newWidth = (newHeight * width / height)
                newStartPointX = (newWidth - width2) / 2
                newStartPointY = 0
            End If

            '创建新图片
            Dim soureBmp As Bitmap = New Bitmap(tempImg, newWidth, newHeight)
            ' The target bitmap is exactly canvas size; the source rectangle at the computed start
            ' offset selects the centred region of the scaled image.
            tempBmp = New System.Drawing.Bitmap(width2, height2)
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(tempBmp)
                Dim cropRect As System.Drawing.Rectangle = New System.Drawing.Rectangle(newStartPointX, newStartPointY, width2, height2)
                Dim targetRect As System.Drawing.Rectangle = New System.Drawing.Rectangle(0, 0, width2, height2)
                g.DrawImage(soureBmp, targetRect, cropRect, System.Drawing.GraphicsUnit.Pixel)
            End Using
            soureBmp.Dispose()
            Return tempBmp
        Catch ex As Exception
            Return Nothing
        Finally
            ' The decoded file image is released on every path; the returned bitmap belongs to the
            ' caller and is freed through DisposeBG.
            If tempImg IsNot Nothing Then
                tempImg.Dispose()
                tempImg = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Detaches the background image from the canvas without disposing _bgImg or touching the
    ''' copied file.
    ''' </summary>
    Public Sub ClearBGImg()
        picGraphic.BackgroundImage = Nothing
        picGraphic.Refresh()
    End Sub

    Private Sub Uo_BaseGraphic_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        DisposeBG()
    End Sub
    '释放BG
    Public Sub DisposeBG()
        ' Calling it again does nothing, because the field is set to Nothing after disposal.
        If _bgImg IsNot Nothing Then
            _bgImg.Dispose()
            _bgImg = Nothing
        End If
    End Sub

#Region "支持缩放与拖动"
#Region "定义变量"
    ''' <summary>
    ''' Enables wheel zoom, drag panning on empty space, and the zoom transform in DrawAll.
    ''' </summary>
    Private _useZoom As Boolean
    Public Property UseZoom() As Boolean
        Get
            Return _useZoom
        End Get
        Set(ByVal value As Boolean)
            _useZoom = value
        End Set
    End Property
    ''' <summary>
    ''' With zoom on, screen point = diagram point * _scale + offset.
    ''' </summary>
    Private _scale As Double = 1
    Private _offsetX As Double = 0
    Private _offsetY As Double = 0
    'Offsets when we scale
    Public ReadOnly Property OffsetX() As Double
        Get
            Return _offsetX
        End Get
    End Property
    Public ReadOnly Property OffsetY() As Double
        Get
            Return _offsetY
        End Get
    End Property
    'Amount to zoom
    Public ReadOnly Property Scale() As Double
        Get
            Return _scale
        End Get
    End Property

    ''' <summary>
    ''' _mouseIsDown marks an active pan; _mouseDownPosition is the last raw screen point used for
    ''' the pan delta.
    ''' </summary>
    Private _mouseIsDown As Boolean
    Private _mouseDownPosition As Point


#End Region

    ''' <summary>
    ''' Zooms by 10 percent per notch around the cursor. The diagram point under the cursor is
    ''' computed with the old scale, then the offsets are recomputed so that point stays under the
    ''' cursor at the new scale. From scale 1 and zero offsets, wheeling up at (200, 100) gives
    ''' scale 1.1 and offsets (-20, -10), and 200 * 1.1 - 20 is still 200. Scale is clamped between
    ''' 0.2 and 4.
    ''' </summary>
    Private Sub picGraphic_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picGraphic.MouseWheel
        If _useZoom = False Then
            Exit Sub
        End If
        ' Marking the args handled stops the wheel message from being passed on, so the panel does
        ' not also scroll.
        If TypeOf e Is HandledMouseEventArgs Then
            CType(e, HandledMouseEventArgs).Handled = True
        End If
        'Zoom in or out depending on delta.
        Dim factor As Double = IIf(e.Delta > 0, 1.1, 0.9)

        'Apply Zoom On mouse position.
        Dim scaleNew As Double = _scale * factor

        If scaleNew < 0.2F Then scaleNew = 0.2F
        If scaleNew > 4 Then scaleNew = 4

        Dim worldX As Double = (e.X - _offsetX) / _scale
        Dim worldY As Double = (e.Y - _offsetY) / _scale

        'Set the zoom.
        _scale = scaleNew

        _offsetX = e.X - worldX * _scale
        _offsetY = e.Y - worldY * _scale

        'Raise the draw event.
        DrawAll()
    End Sub

    ''' <summary>
    ''' Ends a pan without a mouse-up, so later mouse moves stop changing the offsets.
    ''' </summary>
    Public Sub ClearDragging()
        Me._mouseIsDown = False
    End Sub

    ''' <summary>
    ''' Inverse of the DrawAll transform, (p - offset) / _scale. It applies the stored scale and
    ''' offsets whatever UseZoom is, so with scale 1 and zero offsets it returns the point
    ''' unchanged.
    ''' </summary>
    Private Function TranPoint(ByVal p As Point) As System.Drawing.PointF
        'Convert zoomed point to real point.
        Dim xo As Double = (p.X - _offsetX) / _scale
        Dim yo As Double = (p.Y - _offsetY) / _scale

        Return New System.Drawing.PointF(xo, yo)

    End Function
#End Region
End Class
End Namespace
