''' <summary>
''' Reading Handle in the constructor creates the form's window handle at construction, without
''' showing the form.
''' </summary>
Public Class HiddenForm
    Inherits Form

    Public Sub New()
        Dim formHandle As IntPtr = Me.Handle
    End Sub

End Class
