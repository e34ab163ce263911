Namespace ObtaTor
    ''' <summary>
    ''' The dialogs of this library name their base in this namespace: the client's dialog base
    ''' (VeltaVia's BaseDialogForm, which loads the texts and shows the form modally).
    ''' </summary>
    Public Class BaseDialogForm
        Inherits VeltaVia.BaseDialogForm

        ''' <summary>Whether the user can size the dialog (a fixed dialog border when not).</summary>
        Public Property Resizable As Boolean
            Get
                Return FormBorderStyle = FormBorderStyle.Sizable
            End Get
            Set(value As Boolean)
                FormBorderStyle = If(value, FormBorderStyle.Sizable, FormBorderStyle.FixedDialog)
            End Set
        End Property

        ''' <summary>Whether the dialog shows its title bar (a drop-down shows none).</summary>
        Public Property DisplayHeader As Boolean
            Get
                Return FormBorderStyle <> FormBorderStyle.None
            End Get
            Set(value As Boolean)
                FormBorderStyle = If(value, FormBorderStyle.FixedDialog, FormBorderStyle.None)
            End Set
        End Property
    End Class
End Namespace
