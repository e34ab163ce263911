Imports ZXing.Client.Result
Imports ESMbCore12

Public Class frmAdm_ExtendedResultForm

    ''' <summary>
    ''' The grid's selected object is the only storage; setting Nothing empties the grid and reads
    ''' back as Nothing.
    ''' </summary>
    Public Property Result() As ParsedResult
        Get
            Return DirectCast(propGridResult.SelectedObject, ParsedResult)
        End Get
        Set(ByVal value As ParsedResult)
            propGridResult.SelectedObject = value
        End Set
    End Property

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

End Class
