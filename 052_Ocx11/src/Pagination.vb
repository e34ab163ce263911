''' <summary>
''' Holds one public constant, cstControlSpace, with the value 5.
''' </summary>
Public Class Pagination
    Public Const cstControlSpace As Integer = 5
End Class
