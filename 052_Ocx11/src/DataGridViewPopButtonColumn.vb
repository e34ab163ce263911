''' <summary>
''' Column whose cells are pop-button cells. The constructor goes through the overridden
''' CellTemplate setter, which throws InvalidCastException for any template that is not a
''' DataGridViewPopButtonCell, including Nothing.
''' </summary>
Public Class DataGridViewPopButtonColumn
    Inherits System.Windows.Forms.DataGridViewColumn

    Public Sub New()
        CellTemplate = New DataGridViewPopButtonCell
    End Sub

    Public Overrides Property CellTemplate() As System.Windows.Forms.DataGridViewCell
        Get
            Return MyBase.CellTemplate

        End Get
        Set(ByVal value As System.Windows.Forms.DataGridViewCell)
            If Not TypeOf (value) Is DataGridViewPopButtonCell Then
                Throw New InvalidCastException("指定CellTemplate必须是DataGridViewPopButtonCell。")
            End If
            MyBase.CellTemplate = value
        End Set
    End Property


End Class
