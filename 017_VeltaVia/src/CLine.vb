' Models a connector between two shapes hosted by a Uo_BaseGraphic as an eight-point path, drawn
' either as a straight arrow (style 0) or as an orthogonally routed polyline with three draggable
' mid-segment handles. Add must run first: it binds the host, allocates the points, picks
' connection ids from the shapes' relative positions and lays the path out, and every later layout
' reads shape anchors through m_uoF(key).GetPoint(id). During editing the host calls CheckOnArea
' to flag which grip is under the mouse, SetMouse for the cursor and a pre-drag snapshot, SetLine
' to move a handle or reattach an end, and StopMoving to drop the snapshot; Draw shows the
' snapshot solid under a dashed current path while a drag is on. Many methods catch errors with On
' Error and store them in ErrNumber and ErrDescription instead of raising. Option Compare Text
' makes the shape-key comparisons in SetLine and Remove case-insensitive.
Option Compare Text
Imports System.Drawing.Drawing2D
Imports System.Math
Public Class CLine
    Private m_sKey As String
    Private m_bSelected As Boolean
    Private m_bChecked As Boolean
    ''' <summary>
    ''' Keys of the start and end shapes in m_uoF; equal keys mean the line loops back to one shape,
    ''' and SetLine and Remove then treat that shape as listing the line once.
    ''' </summary>
    Private m_sStartKey As String
    Private m_sEndKey As String
    ''' <summary>
    ''' Connection ids passed to the shapes' GetPoint; UpdateCPoint routes 1, 8, 9 as leaving
    ''' upward, 3 rightward, 5, 10, 11 downward and 7 leftward.
    ''' </summary>
    Private m_iStartPId As Integer
    Private m_iEndPId As Integer
    ''' <summary>
    ''' Eight vertices of the path: 0 sits on the start anchor and 7 on the end anchor; in routed
    ''' style 1 and 6 are stubs out of those anchors and 2 to 5 carry the corners. Add allocates
    ''' them, and the layout, hit-test and drawing code assumes it has run.
    ''' </summary>
    Private m_arrP(7) As CPoint
    ''' <summary>
    ''' Drag handles for segments 2–3, 3–4 and 4–5 (index 0, 1, 2); UpdateMovePoint keeps each on
    ''' its segment's midpoint.
    ''' </summary>
    Private m_arrMoveP(2) As CPoint
    Private m_uoF As Uo_BaseGraphic
    ''' <summary>
    ''' Snapshot of m_arrP taken when a drag starts; Nothing in slot 0 means no snapshot, which both
    ''' SetOldPoint and Draw test.
    ''' </summary>
    Private m_arrOldP(7) As CPoint
    ''' <summary>
    ''' Set through Shaping; like m_bChecked it switches Draw to the drag view, but only once a
    ''' snapshot exists.
    ''' </summary>
    Private m_bShaping As Boolean
    ''' <summary>
    ''' Last error captured by an On Error handler, read through ErrNumber and ErrDescription;
    ''' nothing in the class clears it.
    ''' </summary>
    Private m_iErrNumber As Integer
    Private m_sErrDesc As String
    ''' <summary>
    ''' 0 draws a straight line from point 0 to 7; any other value draws the routed polyline.
    ''' </summary>
    Private m_iStyle As Integer
    Private m_oColor As Color
    Private m_iWidth As Integer
    Private m_sDesc As String

    ''' <summary>
    ''' Ends a drag: dropping the snapshot lets the next SetOldPoint record fresh positions, and
    ''' clearing both flags returns Draw to the normal view.
    ''' </summary>
    Public Sub StopMoving()
        Dim ii As Integer
        For ii = 0 To 7
            m_arrOldP(ii) = Nothing
        Next ii
        m_bChecked = False
        m_bShaping = False
    End Sub

    Public Sub SetOldPoint()
        Dim ii As Integer
        ' SetMouse calls this on each mouse move while the line is checked, so only the first call
        ' after StopMoving records positions and later calls keep the pre-drag geometry.
        If Not (m_arrOldP(0) Is Nothing) Then Exit Sub
        For ii = 0 To 7
            If (m_arrOldP(ii) Is Nothing) Then
                m_arrOldP(ii) = New CPoint
            End If
            ' The snapshot lives in its own CPoint objects filled by coordinates, so later changes
            ' to m_arrP leave it as it was.
            m_arrOldP(ii).SetPoint(m_arrP(ii).X, m_arrP(ii).Y)
        Next ii
    End Sub

    ''' <summary>
    ''' Picks the cursor for the position under the mouse: move arrows over either end, a vertical
    ''' or horizontal resize arrow over a handle, the default elsewhere.
    ''' </summary>
    Public Sub SetMouse(ByVal x As Single, ByVal y As Single, ByVal pb As PictureBox)
        On Error GoTo L1
        If m_arrP(0).CheckOnArea(x, y) Or m_arrP(7).CheckOnArea(x, y) Then
            pb.Cursor = Cursors.SizeAll
            ' A snapshot is only taken while the line is checked, so hovering over an end doesn't
            ' start one.
            If m_bChecked Then
                SetOldPoint()
            End If
        Else
            pb.Cursor = Cursors.Default
        End If
        ' Handles are tested after the ends, so a handle under the mouse overrides the end cursor,
        ' and the first handle hit wins.
        For ii As Integer = 2 To 4
            If m_arrMoveP(ii - 2).CheckOnArea(x, y) Then
                ' Endpoints with different X mean a horizontal segment, which UpdateMovePoint
                ' moves up and down, hence SizeNS; a vertical one moves sideways. Example: segment
                ' (100,40)-(300,40) gives SizeNS.
                If m_arrP(ii).X <> m_arrP(ii + 1).X Then
                    pb.Cursor = Cursors.SizeNS
                Else
                    pb.Cursor = Cursors.SizeWE
                End If
                Exit For
            End If
        Next ii
L0:
        Exit Sub
L1:
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description
        Resume L0
    End Sub

    ''' <summary>
    ''' Hit test that also records which grips are under the point: it returns True when the point
    ''' lies within 10 units of the bounding box of any segment from 0–1 to 6–7, and on every call
    ''' it resets Checked on both ends and all three handles for SetLine to read.
    ''' </summary>
    Public Function CheckOnArea(ByVal x As Single, ByVal y As Single) As Boolean
        On Error GoTo L1
        CheckOnArea = False
        Dim sglMinX As Single
        Dim sglMaxX As Single
        Dim sglMinY As Single
        Dim sglMaxY As Single
        Dim iL As Integer
        Dim iMaxErr As Integer
        iMaxErr = 10
        For iL = 0 To UBound(m_arrP) - 1
            sglMinX = IIf(m_arrP(iL).X < m_arrP(iL + 1).X, m_arrP(iL).X, m_arrP(iL + 1).X)
            sglMaxX = IIf(m_arrP(iL).X > m_arrP(iL + 1).X, m_arrP(iL).X, m_arrP(iL + 1).X)
            sglMinY = IIf(m_arrP(iL).Y < m_arrP(iL + 1).Y, m_arrP(iL).Y, m_arrP(iL + 1).Y)
            sglMaxY = IIf(m_arrP(iL).Y > m_arrP(iL + 1).Y, m_arrP(iL).Y, m_arrP(iL + 1).Y)
            ' Strict comparisons against the widened box. Example: segment (100,50)-(200,50) gives
            ' x between 90 and 210 and y between 40 and 60, exclusive, so (150,55) hits and
            ' (150,60) misses. In straight style each short interpolated segment gets its own box,
            ' so the test follows a diagonal line.
            If x > sglMinX - iMaxErr And x < sglMaxX + iMaxErr And y > sglMinY - iMaxErr And y < sglMaxY + iMaxErr Then
                CheckOnArea = True
                Exit For
            End If
        Next iL
        ' Grip flags are set from each grip's own test whatever the segment result, so a miss
        ' clears them all.
        If m_arrP(0).CheckOnArea(x, y) Then
            m_arrP(0).Checked = True
        Else
            m_arrP(0).Checked = False
        End If
        If m_arrP(7).CheckOnArea(x, y) Then
            m_arrP(7).Checked = True
        Else
            m_arrP(7).Checked = False
        End If
        For iL = 0 To 2
            If m_arrMoveP(iL).CheckOnArea(x, y) Then
                m_arrMoveP(iL).Checked = True
            Else
                m_arrMoveP(iL).Checked = False
            End If
        Next iL
L0:
        Exit Function
L1:
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description
        Resume L0
    End Function

    ''' <summary>
    ''' Applies a drag to whatever CheckOnArea last flagged, in fixed priority: handle 0, 1, 2, then
    ''' the start end, then the end end. An end is reattached to the first shape, in the host's
    ''' order, whose own hit test accepts the point, using the id that test leaves in iPId; if none
    ''' accepts, nothing changes.
    ''' </summary>
    Public Sub SetLine(ByVal x As Single, ByVal y As Single)
        On Error GoTo L2
        Dim bii As Integer
        Dim iPId As Integer
        If m_arrMoveP(0).Checked Then
            UpdateMovePoint(x, y, 0)
        ElseIf m_arrMoveP(1).Checked Then
            UpdateMovePoint(x, y, 1)
        ElseIf m_arrMoveP(2).Checked Then
            UpdateMovePoint(x, y, 2)
        ElseIf m_arrP(0).Checked Then
            ' Shapes are walked by 1-based index.
            For bii = 1 To m_uoF.Shapes.Count
                If m_uoF(bii).CheckOnArea(x, y, iPId) Then
                    ' A looping line is listed once by its single shape, which stays its end shape
                    ' after the move, so the old start shape is only left when the ends differed.
                    If m_sStartKey <> m_sEndKey Then
                        m_uoF(m_sStartKey).RemoveLine(m_sKey)
                    End If
                    m_sStartKey = m_uoF(bii).Key
                    ' Not added when the new start shape is the end shape, which already lists the
                    ' line, so that shape doesn't get the key twice.
                    If m_sStartKey <> m_sEndKey Then
                        m_uoF(m_sStartKey).AddLine(m_sKey)
                    End If
                    m_iStartPId = iPId
                    ' Relayout from the new anchor; in routed style this also recentres the
                    ' handles.
                    UpdatePoint()
                    Exit For
                End If
            Next bii
        ElseIf m_arrP(7).Checked Then
            For bii = 1 To m_uoF.Shapes.Count
                If m_uoF(bii).CheckOnArea(x, y, iPId) Then
                    ' Same list bookkeeping as for the start end, mirrored for the end shape.
                    If m_sStartKey <> m_sEndKey Then
                        m_uoF(m_sEndKey).RemoveLine(m_sKey)
                    End If
                    m_sEndKey = m_uoF(bii).Key
                    If m_sStartKey <> m_sEndKey Then
                        m_uoF(m_sEndKey).AddLine(m_sKey)
                    End If
                    m_iEndPId = iPId
                    UpdatePoint()
                    Exit For
                End If
            Next bii
        End If
L1:
        Exit Sub
L2:
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description
        Resume L1
    End Sub

    ''' <summary>
    ''' Moves one middle segment of the routed path, then recentres all handles. Index 0, 1, 2 picks
    ''' segment 2–3, 3–4 or 4–5; a horizontal segment takes the new y and a vertical one the new x,
    ''' and the shared endpoints stretch the neighbouring segments along. A zero-length segment
    ''' matches neither test and stays put; any other index, such as the -1 from UpdateCPoint, only
    ''' recentres.
    ''' </summary>
    Public Sub UpdateMovePoint(ByVal x As Single, ByVal y As Single, ByVal index As Integer)
        On Error GoTo L1
        Select Case index
            Case 0
                If m_arrP(2).X <> m_arrP(3).X Then
                    m_arrP(2).Y = y
                    m_arrP(3).Y = y
                    m_arrMoveP(0).Y = y
                ElseIf m_arrP(2).Y <> m_arrP(3).Y Then
                    m_arrP(2).X = x
                    m_arrP(3).X = x
                    m_arrMoveP(0).X = x
                End If
            Case 1
                If m_arrP(3).X <> m_arrP(4).X Then
                    m_arrP(3).Y = y
                    m_arrP(4).Y = y
                    m_arrMoveP(1).Y = y
                ElseIf m_arrP(3).Y <> m_arrP(4).Y Then
                    m_arrP(3).X = x
                    m_arrP(4).X = x
                    m_arrMoveP(1).X = x
                End If
            Case 2
                If m_arrP(4).X <> m_arrP(5).X Then
                    m_arrP(4).Y = y
                    m_arrP(5).Y = y
                    m_arrMoveP(2).Y = y
                ElseIf m_arrP(4).Y <> m_arrP(5).Y Then
                    m_arrP(4).X = x
                    m_arrP(5).X = x
                    m_arrMoveP(2).X = x
                End If
        End Select

        Dim ii As Integer
        ' Example: p3=(100,40) and p4=(100,120) share X, so handle 1 goes to (100,80).
        For ii = 2 To 4
            If m_arrP(ii).X = m_arrP(ii + 1).X Then
                m_arrMoveP(ii - 2).X = m_arrP(ii).X
                m_arrMoveP(ii - 2).Y = (m_arrP(ii).Y + m_arrP(ii + 1).Y) / 2
            Else
                m_arrMoveP(ii - 2).X = (m_arrP(ii).X + m_arrP(ii + 1).X) / 2
                m_arrMoveP(ii - 2).Y = m_arrP(ii).Y
            End If
        Next ii
L0:
        Exit Sub
L1:
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description
        Resume L0
    End Sub

    ''' <summary>
    ''' Relayout from the shapes' current anchors, choosing straight or routed layout by m_iStyle;
    ''' Add, SetLine and the StartPId and EndPId setters call it.
    ''' </summary>
    Public Sub UpdatePoint()
        If m_iStyle = 0 Then
            UpdateSPoint()
        Else
            UpdateCPoint()
        End If
    End Sub

    ''' <summary>
    ''' Routed layout: 0 and 7 go to the anchors, 1 and 6 step iM out in the direction each id
    ''' implies, and 2 to 5 are placed so consecutive points share an X or a Y. For an id outside
    ''' the listed cases the points that case would set keep their previous positions.
    ''' </summary>
    Public Sub UpdateCPoint()
        On Error GoTo L9
        ' Length of the stubs out of each anchor and of the offset from the shape's own points
        ' when the line returns to its shape.
        Dim iM As Integer = 10

        m_arrP(0).SetPoint(m_uoF(m_sStartKey).GetPoint(m_iStartPId).X, m_uoF(m_sStartKey).GetPoint(m_iStartPId).Y)
        m_arrP(7).SetPoint(m_uoF(m_sEndKey).GetPoint(m_iEndPId).X, m_uoF(m_sEndKey).GetPoint(m_iEndPId).Y)
        ' A line starting and ending on one shape is routed around it, with some corners taken
        ' from the shape's points 0, 2 or 4 offset by iM.
        If m_sStartKey = m_sEndKey Then
            Select Case m_iStartPId
                Case 1, 8, 9
                    m_arrP(1).SetPoint(m_arrP(0).X, m_arrP(0).Y - iM)
                    Select Case m_iEndPId
                        Case 1, 8, 9
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y - iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            ' Both stubs point up, so the crossing runs at the smaller Y of the
                            ' two stub ends.
                            m_arrP(3).SetPoint(m_arrP(1).X, IIf(m_arrP(6).Y > m_arrP(1).Y, m_arrP(1).Y, m_arrP(6).Y))
                            m_arrP(4).SetPoint(m_arrP(6).X, IIf(m_arrP(6).Y > m_arrP(1).Y, m_arrP(1).Y, m_arrP(6).Y))
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 2, 4, 6
                        Case 3
                            m_arrP(6).SetPoint(m_arrP(7).X + iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 7
                            m_arrP(6).SetPoint(m_arrP(7).X - iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 5, 10, 11
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y + iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_uoF(m_sStartKey).GetPoint(2).X + iM, m_arrP(1).Y)
                            m_arrP(4).SetPoint(m_arrP(3).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                    End Select
                Case 3
                    m_arrP(1).SetPoint(m_arrP(0).X + iM, m_arrP(0).Y)
                    Select Case m_iEndPId
                        Case 1, 8, 9
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y - iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 3
                            m_arrP(6).SetPoint(m_arrP(7).X + iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 2, 4, 6
                        Case 7
                            m_arrP(6).SetPoint(m_arrP(7).X - iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_arrP(1).X, m_uoF(m_sStartKey).GetPoint(4).Y + iM)
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(3).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 5, 10, 11
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y + iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                    End Select
                Case 5, 10, 11
                    m_arrP(1).SetPoint(m_arrP(0).X, m_arrP(0).Y + iM)
                    Select Case m_iEndPId
                        Case 1, 8, 9
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y - iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_uoF(m_sStartKey).GetPoint(0).X - iM, m_arrP(1).Y)
                            m_arrP(4).SetPoint(m_arrP(3).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 3
                            m_arrP(6).SetPoint(m_arrP(7).X + iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 5, 10, 11
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y + iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            ' Both stubs point down, so the crossing runs at the larger Y of the
                            ' two.
                            m_arrP(3).SetPoint(m_arrP(1).X, IIf(m_arrP(6).Y < m_arrP(1).Y, m_arrP(1).Y, m_arrP(6).Y))
                            m_arrP(4).SetPoint(m_arrP(6).X, IIf(m_arrP(6).Y < m_arrP(1).Y, m_arrP(1).Y, m_arrP(6).Y))
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 2, 4, 6
                        Case 7
                            m_arrP(6).SetPoint(m_arrP(7).X - iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                    End Select
                Case 7
                    m_arrP(1).SetPoint(m_arrP(0).X - iM, m_arrP(0).Y)
                    Select Case m_iEndPId
                        Case 1, 8, 9
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y - iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 3
                            m_arrP(6).SetPoint(m_arrP(7).X + iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_arrP(1).X, m_uoF(m_sStartKey).GetPoint(0).Y - iM)
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(3).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 5, 10, 11
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y + iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 7
                            m_arrP(6).SetPoint(m_arrP(7).X - iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                    End Select
            End Select
        Else
            Select Case m_iStartPId
                Case 1, 8, 9
                    m_arrP(1).SetPoint(m_arrP(0).X, m_arrP(0).Y - iM)
                    Select Case m_iEndPId
                        Case 1, 8, 9
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y - iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            ' Worked case: p0=(100,200) gives p1=(100,190), p7=(300,100) gives
                            ' p6=(300,90). Since 190 > 90, p3=(100,90) and p4=(300,90): the path
                            ' climbs from the start, crosses at the end stub's height and drops
                            ' into the end.
                            If m_arrP(1).Y > m_arrP(6).Y Then
                                m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                                m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                                m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            End If
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 3
                            m_arrP(6).SetPoint(m_arrP(7).X + iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).X > m_arrP(6).X And m_arrP(1).Y > m_arrP(6).Y Then
                                m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            End If
                            ' Here p4 and p5 both equal p6, so segment 4–5 has zero length and its
                            ' handle sits on p6 without being able to move it.
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 5, 10, 11
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y + iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).Y < m_arrP(6).Y Then
                                ' Start stub above the end stub: the path crosses at the start's
                                ' height to the midway X, then descends. Example: p1=(100,90),
                                ' p6=(300,210) give p3=(200,90) and p4=(200,210).
                                m_arrP(3).SetPoint((m_arrP(1).X + m_arrP(6).X) / 2, m_arrP(1).Y)
                                m_arrP(4).SetPoint(m_arrP(3).X, m_arrP(6).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                                m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            End If
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 2, 4, 6
                        Case 7
                            m_arrP(6).SetPoint(m_arrP(7).X - iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).X < m_arrP(6).X And m_arrP(1).Y > m_arrP(6).Y Then
                                m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            End If
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                    End Select
                Case 3
                    m_arrP(1).SetPoint(m_arrP(0).X + iM, m_arrP(0).Y)
                    Select Case m_iEndPId
                        Case 1, 8, 9
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y - iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).X < m_arrP(6).X And m_arrP(1).Y < m_arrP(6).Y Then
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            End If
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 3
                            m_arrP(6).SetPoint(m_arrP(7).X + iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).X > m_arrP(6).X Then
                                m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            End If
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 5, 10, 11
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y + iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).X < m_arrP(6).X And m_arrP(1).Y > m_arrP(6).Y Then
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            End If
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 2, 4, 6
                        Case 7
                            m_arrP(6).SetPoint(m_arrP(7).X - iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            ' When the start's right stub lies past the end's left stub the path
                            ' doubles back through the middle height; otherwise one corner
                            ' suffices. Example: p1=(110,100), p6=(290,150): 110 < 290 and 100 <
                            ' 150, so p3=(290,100) and p4 is p6.
                            If m_arrP(1).X > m_arrP(6).X Then
                                m_arrP(3).SetPoint(m_arrP(1).X, (m_arrP(1).Y + m_arrP(6).Y) / 2)
                                m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(3).Y)
                            Else
                                If m_arrP(1).Y > m_arrP(6).Y Then
                                    m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                                Else
                                    m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                                End If
                                m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            End If
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                    End Select
                Case 5, 10, 11
                    m_arrP(1).SetPoint(m_arrP(0).X, m_arrP(0).Y + iM)
                    Select Case m_iEndPId
                        Case 1, 8, 9
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y - iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).Y > m_arrP(6).Y Then
                                m_arrP(3).SetPoint((m_arrP(1).X + m_arrP(6).X) / 2, m_arrP(1).Y)
                                m_arrP(4).SetPoint(m_arrP(3).X, m_arrP(6).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                                m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            End If
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 3
                            m_arrP(6).SetPoint(m_arrP(7).X + iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).X > m_arrP(6).X And m_arrP(1).Y < m_arrP(6).Y Then
                                m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            End If
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 5, 10, 11
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y + iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).Y < m_arrP(6).Y Then
                                m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            End If
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 2, 4, 6
                        Case 7
                            m_arrP(6).SetPoint(m_arrP(7).X - iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).X < m_arrP(6).X And m_arrP(1).Y < m_arrP(6).Y Then
                                m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            End If
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                    End Select
                Case 7
                    m_arrP(1).SetPoint(m_arrP(0).X - iM, m_arrP(0).Y)
                    Select Case m_iEndPId
                        Case 1, 8, 9
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y - iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).X > m_arrP(6).X And m_arrP(1).Y < m_arrP(6).Y Then
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            End If
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 3
                            m_arrP(6).SetPoint(m_arrP(7).X + iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).X < m_arrP(6).X Then
                                m_arrP(3).SetPoint(m_arrP(1).X, (m_arrP(1).Y + m_arrP(6).Y) / 2)
                                m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(3).Y)
                            Else
                                If m_arrP(1).Y > m_arrP(6).Y Then
                                    m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                                Else
                                    m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                                End If
                                m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            End If
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 5, 10, 11
                            m_arrP(6).SetPoint(m_arrP(7).X, m_arrP(7).Y + iM)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).X > m_arrP(6).X And m_arrP(1).Y > m_arrP(6).Y Then
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            End If
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                        Case 7
                            m_arrP(6).SetPoint(m_arrP(7).X - iM, m_arrP(7).Y)
                            m_arrP(2).SetPoint(m_arrP(1).X, m_arrP(1).Y)
                            If m_arrP(1).X < m_arrP(6).X Then
                                m_arrP(3).SetPoint(m_arrP(1).X, m_arrP(6).Y)
                            Else
                                m_arrP(3).SetPoint(m_arrP(6).X, m_arrP(1).Y)
                            End If
                            m_arrP(4).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                            m_arrP(5).SetPoint(m_arrP(6).X, m_arrP(6).Y)
                    End Select
            End Select
        End If
        ' Handles follow the new corners; the -1 index skips any segment move.
        UpdateMovePoint(0, 0, -1)
L8:
        Exit Sub
L9:
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description
        Resume L8
    End Sub

    ''' <summary>
    ''' Picks facing connection ids from where the end shape lies relative to the start, using each
    ''' shape's point 0 shifted by 15 in x and y: the larger of the horizontal and vertical gaps
    ''' chooses the side pair 3 and 7 or the top and bottom pair 1 and 5. Example: (115,215) and
    ''' (315,115) differ by 200 across and 100 up, so start 3 and end 7.
    ''' </summary>
    Private Sub GetPId()
        Dim sPS As System.Drawing.Point
        Dim sPE As System.Drawing.Point

        sPS = New System.Drawing.Point(m_uoF(m_sStartKey).GetPoint(0).X + 15, m_uoF(m_sStartKey).GetPoint(0).Y + 15)
        sPE = New System.Drawing.Point(m_uoF(m_sEndKey).GetPoint(0).X + 15, m_uoF(m_sEndKey).GetPoint(0).Y + 15)
        If sPE.X > sPS.X And sPE.Y < sPS.Y Then
            If sPE.X - sPS.X > sPS.Y - sPE.Y Then
                m_iStartPId = 3
                m_iEndPId = 7
            Else
                m_iStartPId = 1
                m_iEndPId = 5
            End If
        ElseIf sPE.X >= sPS.X And sPE.Y >= sPS.Y Then
            If sPE.X - sPS.X > sPE.Y - sPS.Y Then
                m_iStartPId = 3
                m_iEndPId = 7
            Else
                m_iStartPId = 5
                m_iEndPId = 1
            End If
        ElseIf sPE.X <= sPS.X And sPE.Y >= sPS.Y Then
            If sPS.X - sPE.X > sPE.Y - sPS.Y Then
                m_iStartPId = 7
                m_iEndPId = 3
            Else
                m_iStartPId = 5
                m_iEndPId = 1
            End If
        ElseIf sPE.X <= sPS.X And sPE.Y <= sPS.Y Then
            If sPS.X - sPE.X > sPS.Y - sPE.Y Then
                m_iStartPId = 7
                m_iEndPId = 3
            Else
                m_iStartPId = 1
                m_iEndPId = 5
            End If
        End If
    End Sub

    ''' <summary>
    ''' Straight layout: 0 and 7 go to the anchors and 1 to 6 are stepped from 0 toward 7 in
    ''' sevenths, each added to the previous point. The steps are Integer, so the division is
    ''' rounded and the error collects on segment 6–7. Example: (0,0) to (100,30) gives steps 14 and
    ''' 4, putting point 6 at (84,24).
    ''' </summary>
    Private Sub UpdateSPoint()
        m_arrP(0).SetPoint(m_uoF(m_sStartKey).GetPoint(m_iStartPId).X, m_uoF(m_sStartKey).GetPoint(m_iStartPId).Y)
        m_arrP(7).SetPoint(m_uoF(m_sEndKey).GetPoint(m_iEndPId).X, m_uoF(m_sEndKey).GetPoint(m_iEndPId).Y)

        Dim bIncreaseX As Boolean
        Dim bIncreaseY As Boolean
        Dim innii As Integer
        Dim sglTempX As Integer
        Dim sglTempSub As Integer
        Dim sglTempY As Integer
        Dim sglTempYSub As Integer

        ' The flags keep the step itself positive; an equal coordinate takes the decreasing branch
        ' with a zero step.
        If m_arrP(7).X > m_arrP(0).X Then
            bIncreaseX = True
            sglTempSub = (m_arrP(7).X - m_arrP(0).X) / 7
        Else
            bIncreaseX = False
            sglTempSub = (m_arrP(0).X - m_arrP(7).X) / 7
        End If
        If m_arrP(7).Y > m_arrP(0).Y Then
            bIncreaseY = True
            sglTempYSub = (m_arrP(7).Y - m_arrP(0).Y) / 7
        Else
            bIncreaseY = False
            sglTempYSub = (m_arrP(0).Y - m_arrP(7).Y) / 7
        End If

        For innii = 1 To 6
            If bIncreaseX Then
                sglTempX = m_arrP(innii - 1).X + sglTempSub
            Else
                sglTempX = m_arrP(innii - 1).X - sglTempSub
            End If
            If bIncreaseY Then
                sglTempY = m_arrP(innii - 1).Y + sglTempYSub
            Else
                sglTempY = m_arrP(innii - 1).Y - sglTempYSub
            End If
            m_arrP(innii).SetPoint(sglTempX, sglTempY)
        Next innii
    End Sub

    ''' <summary>
    ''' Binds the host, sets the end keys, allocates all eight points and three handles, picks the
    ''' ids with GetPId and lays the path out; the layout, hit-test and drawing methods rely on this
    ''' having run. The first layout reads the current Style, and a style set later shows only after
    ''' the next UpdatePoint.
    ''' </summary>
    Public Sub Add(ByVal startKey As String, ByVal endKey As String, ByVal parent As Object)
        On Error GoTo L1
        ' A parent that isn't a Uo_BaseGraphic raises here, and the handler then leaves every
        ' point unallocated.
        m_uoF = CType(parent, Uo_BaseGraphic)

        m_sStartKey = startKey
        m_sEndKey = endKey
        For ii As Integer = 0 To 7
            m_arrP(ii) = New CPoint
        Next ii
        For ii As Integer = 0 To 2
            m_arrMoveP(ii) = New CPoint
        Next ii

        ' GetPId overwrites any ids set earlier through StartPId or EndPId.
        GetPId()
        UpdatePoint()
L0:
        Exit Sub
L1:
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description
        Resume L0
    End Sub

    ''' <summary>
    ''' Takes the line out of the host's Lines by key, then off the line lists of its shapes,
    ''' skipping the shape whose key matches indexKey. A looping line is taken off its one shape
    ''' once. If the first removal raises, the handler skips the shape updates.
    ''' </summary>
    Public Sub Remove(Optional ByVal indexKey As String = "")
        On Error GoTo L1
        m_uoF.Lines.Remove(m_sKey)
        If m_sStartKey <> m_sEndKey Then
            If indexKey <> m_sStartKey Then
                m_uoF(m_sStartKey).RemoveLine(m_sKey)
            End If
            If indexKey <> m_sEndKey Then
                m_uoF(m_sEndKey).RemoveLine(m_sKey)
            End If
        Else
            If indexKey <> m_sStartKey Then
                m_uoF(m_sStartKey).RemoveLine(m_sKey)
            End If
        End If
L0:
        Exit Sub
L1:
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description
        Resume L0
    End Sub

    ''' <summary>
    ''' Takes the line off its diagram and off the shapes at its ends (the workflow designer's deletion of a route).
    ''' </summary>
    Public Sub Delete()
        m_uoF.RemoveLine(m_sKey)
    End Sub

    ''' <summary>
    ''' Draws the path with the line's colour and width; in the drag view the snapshot and the
    ''' dashed current path are shown, otherwise the path with an arrowhead at point 7, its grips
    ''' when selected, and the description.
    ''' </summary>
    Public Sub Draw(ByVal g As System.Drawing.Graphics)
        Dim bii As Integer
        Dim poly As Pen
        Dim endWHeadCap As New AdjustableArrowCap(4.0F, 4.0F)
        On Error GoTo L1

        ' A colour that is Empty or lacks a usable name is replaced by black and written back to
        ' m_oColor.
        If (m_oColor.Name = "" Or m_oColor.Name = "[unreadable color name]") Or m_oColor = Color.Empty Then
            m_oColor = Color.Black
        End If
        ' The pen and cap are disposed at L0, which the handler also resumes at, so they are
        ' released on error too.
        poly = New Pen(m_oColor, m_iWidth)
        ' And binds tighter than Or: the drag view needs m_bChecked or m_bShaping, and a snapshot
        ' in either case.
        If m_bChecked And Not (m_arrOldP(0) Is Nothing) Or m_bShaping And Not (m_arrOldP(0) Is Nothing) Then
            ' The snapshot is drawn solid and without an arrow, with its grips when selected.
            For bii = 0 To UBound(m_arrOldP) - 1
                g.DrawLine(poly, m_arrOldP(bii + 0).X, m_arrOldP(bii + 0).Y, m_arrOldP(bii + 1).X, m_arrOldP(bii + 1).Y)
                If Selected Then
                    m_arrOldP(bii).Draw(g)
                    m_arrOldP(bii + 1).Draw(g)
                End If
            Next bii
            ' The current path goes on top dashed, and the arrow cap is added only before the last
            ' segment 6–7.
            poly.DashStyle = Drawing2D.DashStyle.Dash
            For bii = 0 To UBound(m_arrP) - 1
                If bii = UBound(m_arrP) - 1 Then
                    poly.CustomEndCap = endWHeadCap
                    g.DrawLine(poly, m_arrP(bii + 0).X, m_arrP(bii + 0).Y, m_arrP(bii + 1).X, m_arrP(bii + 1).Y)
                Else
                    g.DrawLine(poly, m_arrP(bii + 0).X, m_arrP(bii + 0).Y, m_arrP(bii + 1).X, m_arrP(bii + 1).Y)
                End If
            Next bii
        Else
            poly.CustomEndCap = endWHeadCap
            If m_iStyle = 0 Then
                g.DrawLine(poly, m_arrP(0).X, m_arrP(0).Y, m_arrP(7).X, m_arrP(7).Y)
                ' Grips at the ends and at point 3, which in straight style lies three sevenths
                ' along the line, not at its midpoint.
                If Selected Then
                    m_arrP(0).Draw(g)
                    m_arrP(3).Draw(g)
                    m_arrP(7).Draw(g)
                End If
            Else
                For bii = 0 To UBound(m_arrP) - 1
                    ' Only segment 6–7 uses the capped pen; the others get an uncapped pen so no
                    ' arrowhead appears at the corners.
                    If bii = 6 Then
                        g.DrawLine(poly, m_arrP(bii + 0).X, m_arrP(bii + 0).Y, m_arrP(bii + 1).X, m_arrP(bii + 1).Y)
                    Else
                        Dim segPen As New Pen(m_oColor, m_iWidth)
                        g.DrawLine(segPen, m_arrP(bii + 0).X, m_arrP(bii + 0).Y, m_arrP(bii + 1).X, m_arrP(bii + 1).Y)
                        segPen.Dispose()
                    End If
                    If Selected Then
                        m_arrP(bii).Draw(g)
                        m_arrP(bii + 1).Draw(g)
                    End If
                Next bii
                For bii = 0 To 2
                    If Selected Then
                        m_arrMoveP(bii).Draw(g)
                    End If
                Next bii
            End If
            ' The description is drawn only in the normal view, not during a drag.
            DrawDesc(g)
        End If
L0:
        ' Clearing g only affects the local parameter; the caller's Graphics stays usable.
        g = Nothing
        If Not (poly Is Nothing) Then
            poly.Dispose()
        End If
        endWHeadCap.Dispose()
        endWHeadCap = Nothing
        Exit Sub
L1:
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description
        Resume L0
    End Sub

    ''' <summary>
    ''' Writes the description in blue beside the longest straight run of the path. In routed style
    ''' each segment is measured along the axis where its endpoints differ; the first longest wins,
    ''' and zero-length segments are never chosen, so if all are zero nothing is drawn.
    ''' </summary>
    Private Sub DrawDesc(ByVal g As Graphics)
        If m_sDesc = "" Then
            Exit Sub
        End If
        Dim bDrawInLine As Boolean
        Dim iL As Integer
        Dim iM As Integer
        Dim iMW As Integer
        Dim f As Font
        Dim sMaxP As CPoint
        Dim eMaxP As CPoint
        Dim upLP2 As CPoint
        Dim cs As SizeF
        Dim oW As Single
        Dim oH As Single
        Dim vDisplay As String
        Dim VectorX As Integer
        Dim VectorY As Integer

        If String.IsNullOrEmpty(m_sDesc) Then
            vDisplay = ""
        Else
            ' The substitutions change only the displayed text; m_sDesc keeps its value.
            vDisplay = m_sDesc.Replace("[unreadable text 1]", "[unreadable text 2]").Replace("[unreadable text 3]", "[unreadable text 4]")
        End If
        sMaxP = Nothing
        eMaxP = Nothing
        iMW = 0
        bDrawInLine = False
        If m_iStyle = 0 Then
            sMaxP = m_arrP(0)
            eMaxP = m_arrP(7)
        Else
            For iL = 1 To UBound(m_arrP)
                If m_arrP(iL).X = m_arrP(iL - 1).X Then
                    If iMW < Abs((m_arrP(iL)).Y - m_arrP(iL - 1).Y) Then
                        iMW = Abs(m_arrP(iL).Y - m_arrP(iL - 1).Y)
                        sMaxP = m_arrP(iL - 1)
                        eMaxP = m_arrP(iL)
                    End If
                Else
                    If iMW < Abs((m_arrP(iL)).X - m_arrP(iL - 1).X) Then
                        iMW = Abs(m_arrP(iL).X - m_arrP(iL - 1).X)
                        sMaxP = m_arrP(iL - 1)
                        eMaxP = m_arrP(iL)
                    End If
                End If
            Next iL
        End If
        If sMaxP Is Nothing Then
            Exit Sub
        ElseIf eMaxP Is Nothing Then
            Exit Sub
        Else
            ' A horizontal run gets the text above it; otherwise the text goes beside the run.
            If sMaxP.Y = eMaxP.Y Then
                bDrawInLine = True
            End If
        End If

        f = New Font("[unreadable font name]", 10)
        cs = New SizeF()
        upLP2 = New CPoint
        ' Wrapping width for MeasureString: the run's length for straight style or a horizontal
        ' run, else 14, with 14 as the floor.
        If m_iStyle = 0 Then
            iM = Abs((sMaxP).X - eMaxP.X)
        ElseIf bDrawInLine Then
            iM = Abs((sMaxP).X - eMaxP.X)
        Else
            iM = 14
        End If
        iM = IIf(iM < 14, 14, iM)
        cs = g.MeasureString(vDisplay, f, iM)
        ' One unit of slack over the measured size keeps the layout rectangle from being narrower
        ' than the text.
        oW = Round(cs.Width, 2) + 1
        oH = Round(cs.Height, 2) + 1
        If m_iStyle = 0 Then
            ' Midpoint of the straight line; the label is centred there and lifted 8 more units
            ' when the line is horizontal.
            VectorX = sMaxP.X - Round((sMaxP.X - eMaxP.X) / 2)
            VectorY = sMaxP.Y - Round((sMaxP.Y - eMaxP.Y) / 2)

            upLP2.X = VectorX - oW / 2
            upLP2.Y = VectorY - oH / 2
            If bDrawInLine Then
                upLP2.Y = upLP2.Y - 8
            End If
        Else
            If bDrawInLine Then
                If sMaxP.X < eMaxP.X Then
                    ' Centred over the horizontal run with its bottom on the line. Example: run
                    ' (100,50)-(300,50) and text 60 by 17 give top-left (170,33).
                    upLP2.X = sMaxP.X + (Abs((sMaxP).X - eMaxP.X) - oW) / 2
                    upLP2.Y = sMaxP.Y - oH
                Else
                    upLP2.X = eMaxP.X + (Abs((sMaxP).X - eMaxP.X) - oW) / 2
                    upLP2.Y = eMaxP.Y - oH
                End If
            Else
                If sMaxP.Y < eMaxP.Y Then
                    ' Beside a vertical run: shifted right by the text's own width and centred on
                    ' the run's height.
                    upLP2.X = sMaxP.X + oW
                    upLP2.Y = sMaxP.Y + (Abs((sMaxP).Y - eMaxP.Y) - oH) / 2
                Else
                    upLP2.X = eMaxP.X + oW
                    upLP2.Y = eMaxP.Y + (Abs((sMaxP).Y - eMaxP.Y) - oH) / 2
                End If
            End If
        End If
        g.DrawString(vDisplay, f, Brushes.Blue, New Rectangle(upLP2.X, upLP2.Y, oW, oH))
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Element form with handles as x "e" y pairs joined by commas and scaled by zoomFactor;
    ''' numbers are turned to text by concatenation in the current culture, text attributes are
    ''' escaped, Deleted is always False and the colour is its ARGB integer. Example: handles
    ''' (10,20), (30,40), (50,60) at zoom 1 give MovePoint='10e20,30e40,50e60'.
    ''' </summary>
    Public ReadOnly Property Xml(Optional ByVal zoomFactor As Single = 1.0F) As String
        Get
            Dim strMovePoint As String
            strMovePoint = m_arrMoveP(0).X * zoomFactor & "e" & m_arrMoveP(0).Y * zoomFactor & "," & _
                        m_arrMoveP(1).X * zoomFactor & "e" & m_arrMoveP(1).Y * zoomFactor & "," & _
                        m_arrMoveP(2).X * zoomFactor & "e" & m_arrMoveP(2).Y * zoomFactor

            Dim sXml As String
            sXml = "<ESLine Key='" & System.Security.SecurityElement.Escape(m_sKey) & "'"
            sXml = sXml & " Deleted='" & False & "'"
            sXml = sXml & " StartKey='" & System.Security.SecurityElement.Escape(m_sStartKey) & "'"
            sXml = sXml & " EndKey='" & System.Security.SecurityElement.Escape(m_sEndKey) & "'"
            sXml = sXml & " StartPId='" & m_iStartPId & "'"
            sXml = sXml & " EndPId='" & m_iEndPId & "'"
            sXml = sXml & " MovePoint='" & strMovePoint & "'"
            sXml = sXml & " Style='" & m_iStyle & "'"
            sXml = sXml & " Desc='" & System.Security.SecurityElement.Escape(m_sDesc) & "'"
            sXml = sXml & " Width='" & m_iWidth & "'"
            sXml = sXml & " Color='" & m_oColor.ToArgb & "' />" & vbCrLf
            Return sXml
        End Get
    End Property

    ''' <summary>The end style of the line as the diagram XML keeps it (lineCap).</summary>
    Public Property LineCap As Integer

    ''' <summary>
    ''' The line's element in the diagram XML that Uo_BaseGraphic.XmlToGraphic reads back: the handles as
    ''' "x,y,x,y,x,y" at the zoom given (the workflow designer saves at its zoom factor), numbers in the invariant
    ''' culture, the colour as its ARGB integer.
    ''' </summary>
    Public Function ToXml(Optional ByVal zoom As Single = 1) As String
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        ' The document only creates the element; SetAttribute escapes the values and OuterXml
        ' serialises the lone element.
        Dim e As Xml.XmlElement = New Xml.XmlDocument().CreateElement("line")
        e.SetAttribute("key", m_sKey)
        e.SetAttribute("startKey", m_sStartKey)
        e.SetAttribute("endKey", m_sEndKey)
        e.SetAttribute("startPId", CStr(m_iStartPId))
        e.SetAttribute("endPId", CStr(m_iEndPId))
        e.SetAttribute("style", CStr(m_iStyle))
        e.SetAttribute("lColor", CStr(m_oColor.ToArgb))
        e.SetAttribute("lWidth", CStr(m_iWidth))
        e.SetAttribute("desc", m_sDesc)
        ' Booleans go out as True or False.
        e.SetAttribute("selected", CStr(m_bSelected))
        e.SetAttribute("lineCap", CStr(LineCap))
        ' Example: handles (10,20), (30,40), (50,60) at zoom 2 give movePoint
        ' "20,40,60,80,100,120".
        e.SetAttribute("movePoint", String.Join(",", m_arrMoveP.Select(Function(p) (p.X * zoom).ToString(inv) & "," & (p.Y * zoom).ToString(inv))))
        Return e.OuterXml
    End Function

    ''' <summary>
    ''' Setting either connection id relays the path at once through UpdatePoint, so the host and
    ''' both shape keys must already resolve.
    ''' </summary>
    Public Property EndPId() As Integer
        Get
            EndPId = m_iEndPId
        End Get
        Set(ByVal Value As Integer)
            m_iEndPId = Value
            UpdatePoint()
        End Set
    End Property

    Public Property StartPId() As Integer
        Get
            StartPId = m_iStartPId
        End Get
        Set(ByVal Value As Integer)
            m_iStartPId = Value
            UpdatePoint()
        End Set
    End Property

    ''' <summary>
    ''' Unlike the id setters, the key setters neither relayout nor touch the shapes' line lists;
    ''' SetLine does both when an end is dragged.
    ''' </summary>
    Public Property EndKey() As String
        Get
            EndKey = m_sEndKey
        End Get
        Set(ByVal Value As String)
            m_sEndKey = Value
        End Set
    End Property

    Public Property StartKey() As String
        Get
            StartKey = m_sStartKey
        End Get
        Set(ByVal Value As String)
            m_sStartKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Checked lets SetMouse take a drag snapshot and, with a snapshot present, switches Draw to
    ''' the drag view.
    ''' </summary>
    Public Property Checked() As Boolean
        Get
            Checked = m_bChecked
        End Get
        Set(ByVal Value As Boolean)
            m_bChecked = Value
        End Set
    End Property

    Public Property Selected() As Boolean
        Get
            Selected = m_bSelected
        End Get
        Set(ByVal Value As Boolean)
            m_bSelected = Value
        End Set
    End Property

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

    ''' <summary>
    ''' Through CheckOnArea this also resets the grip flags that SetLine reads.
    ''' </summary>
    Public Function IsPointExist(ByVal x As Single, ByVal y As Single) As Boolean
        Return CheckOnArea(x, y)
    End Function

    ''' <summary>
    ''' Like Checked, this switches Draw to the drag view once a snapshot exists; StopMoving clears
    ''' it.
    ''' </summary>
    Public WriteOnly Property Shaping() As Boolean
        Set(ByVal Value As Boolean)
            m_bShaping = Value
        End Set
    End Property

    Public Property Key() As String
        Get
            Key = m_sKey
        End Get
        Set(ByVal Value As String)
            m_sKey = Value
        End Set
    End Property

    Public ReadOnly Property ErrNumber() As Integer
        Get
            ErrNumber = m_iErrNumber
        End Get
    End Property

    Public ReadOnly Property ErrDescription() As String
        Get
            ErrDescription = m_sErrDesc
        End Get
    End Property
    ''' <summary>
    ''' Setting the style doesn't relayout; the points keep the previous style's geometry until
    ''' UpdatePoint runs.
    ''' </summary>
    Public Property Style() As Integer
        Get
            Style = m_iStyle
        End Get
        Set(ByVal Value As Integer)
            m_iStyle = Value
        End Set
    End Property
    ''' <summary>
    ''' Draw replaces an Empty or unnamed colour with black and stores it, so this getter can return
    ''' black after a draw.
    ''' </summary>
    Public Property LineColor() As Color
        Get
            LineColor = m_oColor
        End Get
        Set(ByVal Value As Color)
            m_oColor = Value
        End Set
    End Property
    ''' <summary>
    ''' Pen width Draw uses for every segment and for the drag view.
    ''' </summary>
    Public WriteOnly Property LineWidth() As Integer
        Set(ByVal Value As Integer)
            m_iWidth = Value
        End Set
    End Property
    Public Property Desc() As String
        Get
            Desc = m_sDesc
        End Get
        Set(ByVal Value As String)
            m_sDesc = Value
        End Set
    End Property
End Class
