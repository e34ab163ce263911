''' <summary>
''' Declares a read-only contract for an error record: its number, text and origin, a string form,
''' and checks reporting success or failure.
''' </summary>
Public Interface ICesError
    ReadOnly Property ErrNumber() As Integer
    ReadOnly Property ErrDescription() As String
    ReadOnly Property Source() As String
    ReadOnly Property ErrType() As Integer
    ReadOnly Property ErrLocation() As String
    ReadOnly Property ErrMethodName() As String
    Function [ToString]() As String
    Function IsOk() As Boolean
    Function [HasError]() As Boolean
End Interface
