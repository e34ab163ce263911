''' <summary>
''' Creates one- or two-dimensional Object arrays with caller-chosen lower bounds; the Friend
''' overloads pack their bounds and lengths into arrays for the private overload.
''' </summary>
Public Class ArrayInstance

    Friend Shared Function ArrDeclareWithLow(ByVal low As Integer, ByVal length As Integer) As Array
        Return ArrDeclareWithLow(New Integer() {low}, New Integer() {length})
    End Function

    Friend Shared Function ArrDeclareWithLow(ByVal low As Integer, ByVal length As Integer, ByVal low1 As Integer, ByVal length1 As Integer) As Array
        Return ArrDeclareWithLow(New Integer() {low, low1}, New Integer() {length, length1})
    End Function

    Private Shared Function ArrDeclareWithLow(ByVal arrLow As Array, ByVal arrLength As Array) As Array
        ' CreateInstance takes lengths before lower bounds, so low 1 with length 3 gives indices 1
        ' to 3.
        Return Array.CreateInstance(GetType(Object), arrLength, arrLow)
    End Function

End Class
