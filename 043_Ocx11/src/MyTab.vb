<ToolboxBitmap(GetType(TabControl))> Public Class MyTab

    Public Sub New()
        MyBase.New()
        InitializeComponent()

        ' Paints everything in WM_PAINT into a back buffer to avoid flicker.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.UserPaint, True)

    End Sub


End Class
