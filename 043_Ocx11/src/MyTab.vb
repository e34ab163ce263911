<ToolboxBitmap(GetType(TabControl))> Public Class MyTab

    Public Sub New()
        MyBase.New()
        InitializeComponent()

        ' Requests WM_PAINT painting into a back buffer; the native control still draws the tabs.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.UserPaint, False)

    End Sub


End Class
