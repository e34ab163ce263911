''' <summary>
''' Base of the dialogs: ShowAndReturn shows the form modally (its texts loaded from the resources by the
''' controls' Tags) and gives back the DialogResult that the form set before closing.
''' </summary>
Public Class BaseDialogForm
    Inherits Form

    ''' <summary>The screen's DPI scale that the dialogs size themselves by (ResourceControl's).</summary>
    Protected Shared ReadOnly Property m_fDpi As Single
        Get
            Return ResourceControl.m_fDpi
        End Get
    End Property

    Protected Shared ReadOnly Property m_bUseDpi As Boolean
        Get
            Return ResourceControl.m_bUseDpi
        End Get
    End Property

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
