''' <summary>
''' Base of the dialogs: ShowAndReturn shows the form modally (its texts loaded from the resources by the
''' controls' Tags) and gives back the DialogResult that the form set before closing.
''' </summary>
Public Class BaseDialogForm
    Inherits Form

    Public Function ShowAndReturn() As DialogResult
        Return ShowDialog()
    End Function

    Private Sub BaseDialogForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ResourceControl.LoadResStrings(Me)
    End Sub
End Class

''' <summary>
''' Base of the user controls: Init is called by the host form once the control is placed.
''' </summary>
Public Class Uo_BaseControl
    Inherits UserControl

    Public Overridable Sub Init()
    End Sub
End Class
