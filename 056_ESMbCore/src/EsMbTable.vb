''' <summary>
''' Holds one table entry's settings and its EsMbFields. rttId alone serves as the IBoHasKey key, so
''' entries are told apart by that number.
''' </summary>
Public Class EsMbTable
    Implements IBoHasKey

    Public rtId As String
    Public rttId As Integer
    Public title As String
    Public showStyle As Integer
    Public indexSpec As String
    Public indexDesc As String
    Public sortNo As Integer

    Public fields As EsMbFields
    Public style As Integer

    Public r As Integer
    Public w As Integer

    Public ReadOnly Property Key() As Object Implements IBoHasKey.Key
        Get
            Return rttId
        End Get
    End Property
End Class
