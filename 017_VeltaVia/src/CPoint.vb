' Holds a marker point with a position, colours and flags; it can test whether a click falls near
' it and paint itself as a small square on a Graphics surface. Both coordinates start at -1, and
' SetPoint treats -1 as "leave unchanged". Every method traps runtime errors into ErrNumber and
' ErrDescription instead of throwing, so callers must read those properties to detect a failure.
Imports System.Drawing.Drawing2D

Public Class CPoint

    Private m_fX As Single = -1
    Private m_fY As Single = -1
    Private m_oFillColor As Color = Color.White
    Private m_oBorderColor As Color = Color.Black
    Private m_sKey As String
    Private m_bChecked As Boolean
    Private m_bVisible As Boolean
    Private m_iStyle As Integer

    ''' <summary>
    ''' Holds the last trapped error from any method; a later successful call does not reset it.
    ''' </summary>
    Private m_iErrNumber As Integer
    Private m_sErrDesc As String

    Public Function CheckOnArea(ByVal x As Single, ByVal y As Single) As Boolean
        On Error GoTo L1
        ' The hit box is open on every side: a point at X=100 matches clicks with x from just
        ' above 95 to just below 105, but not at exactly 95 or 105.
        Dim d As Integer = 5
        CheckOnArea = False

        If m_fX < x + d And m_fX > x - d And m_fY < y + d And m_fY > y - d Then
            CheckOnArea = True
        End If

L0:
        Exit Function
L1:
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description
        Resume L0
    End Function

    Public Sub SetPoint(Optional ByVal x As Single = -1, Optional ByVal y As Single = -1)
        On Error GoTo L1
        ' Because -1 means "omitted", SetPoint cannot move the point to -1; the X and Y properties
        ' can.
        If x <> -1 Then
            m_fX = x
        End If
        If y <> -1 Then
            m_fY = y
        End If
L0:
        Exit Sub
L1:
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description
        Resume L0
    End Sub

    Public Sub Draw(ByVal g As Graphics)
        Dim oPen As Pen = Nothing
        Dim oBrush As SolidBrush = Nothing
        On Error GoTo L1
        ' Style 0 draws a black outline starting at (X-3, Y-3) with the fill starting one pixel
        ' inside it. For a point at (10,10), these start at (7,7) and (8,8).
        If m_iStyle = 0 Then
            oPen = New Pen(Color.Black)
            oBrush = New SolidBrush(m_oFillColor)
            g.DrawRectangle(oPen, m_fX - 3, m_fY - 3, 5, 5)
            g.FillRectangle(oBrush, m_fX - 2, m_fY - 2, 4, 4)
        Else
            ' Any other style value draws a solid black 5x5 square from (X-5, Y-5) to (X, Y), so
            ' the square lies above and to the left of the point.
            oBrush = New SolidBrush(Color.Black)
            g.FillRectangle(oBrush, m_fX - 5, m_fY - 5, 5, 5)
        End If

L0:
        ' Both normal completion and Resume after an error reach this cleanup, and the null checks
        ' cover an error raised before either object was created.
        If Not oPen Is Nothing Then oPen.Dispose()
        If Not oBrush Is Nothing Then oBrush.Dispose()
        Exit Sub
L1:
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description
        Resume L0
    End Sub

    Public WriteOnly Property Style() As Integer
        Set(ByVal Value As Integer)
            m_iStyle = Value
        End Set
    End Property

    Public Property Visible() As Boolean
        Get
            Return m_bVisible
        End Get
        Set(ByVal Value As Boolean)
            m_bVisible = Value
        End Set
    End Property

    Public Property Checked() As Boolean
        Get
            Return m_bChecked
        End Get
        Set(ByVal Value As Boolean)
            m_bChecked = Value
        End Set
    End Property

    Public Property Key() As String
        Get
            Return m_sKey
        End Get
        Set(ByVal Value As String)
            m_sKey = Value
        End Set
    End Property

    Public Property BorderColor() As Color
        Get
            Return m_oBorderColor
        End Get
        Set(ByVal Value As Color)
            m_oBorderColor = Value
        End Set
    End Property

    Public Property FillColor() As Color
        Get
            Return m_oFillColor
        End Get
        Set(ByVal Value As Color)
            m_oFillColor = Value
        End Set
    End Property

    Public Property Y() As Single
        Get
            Return m_fY
        End Get
        Set(ByVal Value As Single)
            m_fY = Value
        End Set
    End Property

    Public Property X() As Single
        Get
            Return m_fX
        End Get
        Set(ByVal Value As Single)
            m_fX = Value
        End Set
    End Property

    Public ReadOnly Property ErrNumber() As Integer
        Get
            Return m_iErrNumber
        End Get
    End Property

    Public ReadOnly Property ErrDescription() As String
        Get
            Return m_sErrDesc
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub
End Class
