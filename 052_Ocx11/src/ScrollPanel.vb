''' <summary>
''' A Panel that reports scrolling and resizing through its own events: Scroll tells which scroll
''' bar moved, and beforeResize fires ahead of the normal resize handling.
''' </summary>
Public Class ScrollPanel
    Inherits System.Windows.Forms.Panel

    Public Enum ScrollDirection
        Horizontal = 0
        Vertical = 1
    End Enum

    Public Event Scroll(ByVal sender As Object, ByVal scrollDirection As ScrollDirection)

    Public Event beforeResize(ByVal eventargs As EventArgs)

    Private Const WM_VSCROLL As Integer = &H115
    Private Const WM_HSCROLL As Integer = &H114

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' The base handler runs first, so Scroll is raised after the panel has already scrolled.
        MyBase.WndProc(m)
        If (m.Msg = WM_HSCROLL) Then
            RaiseEvent Scroll(Me, ScrollDirection.Horizontal)
        ElseIf (m.Msg = WM_VSCROLL) Then
            RaiseEvent Scroll(Me, ScrollDirection.Vertical)
        End If

    End Sub

    Protected Overrides Sub OnResize(ByVal eventargs As System.EventArgs)
        ' Raised before MyBase.OnResize, so its handlers run before the base class raises Resize.
        RaiseEvent beforeResize(eventargs)
        MyBase.OnResize(eventargs)
    End Sub

    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
