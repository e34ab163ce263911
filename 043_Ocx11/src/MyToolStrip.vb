''' <summary>
''' A ToolStrip set up for double-buffered, user-drawn painting with standard double-click handling
''' and a repaint on every resize.
''' </summary>
<ToolboxBitmap(GetType(ToolStrip))> Public Class MyToolStrip
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.StandardDoubleClick, True)
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
    End Sub
End Class
