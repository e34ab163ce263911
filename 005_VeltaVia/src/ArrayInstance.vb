''' <summary>
''' Creates Object arrays of one or two dimensions whose lower bounds need not be zero. Each public
''' overload packs its bounds and lengths into Integer arrays with one element per dimension, then
''' passes them to the private overload, which calls Array.CreateInstance.
''' </summary>
Public Class ArrayInstance

    #Region "创建一维数组 其中 low 为下限 length为数组长度"
    Friend Shared Function ArrDeclareWithLow(ByVal low As Integer, ByVal length As Integer) As Array
        Dim arrLength() As Integer = New Integer(0) {}
        Dim arrLow() As Integer = New Integer(0) {}

        arrLow(0) = low
        arrLength(0) = length


        ' For example, low 1 and length 5 gives indices 1 through 5.
        ArrDeclareWithLow = ArrDeclareWithLow(arrLow, arrLength)

    End Function
    #End Region

    #Region "创建二维数组 其中 low 为下限 length为数组长度"
    Friend Shared Function ArrDeclareWithLow(ByVal low As Integer, ByVal length As Integer, ByVal low1 As Integer, ByVal length1 As Integer) As Array
        Dim arrLength() As Integer = New Integer(1) {}
        Dim arrLow() As Integer = New Integer(1) {}
        arrLow(0) = low
        arrLow(1) = low1
        arrLength(0) = length
        arrLength(1) = length1
        ' Entry 0 of each array describes the first dimension and entry 1 the second.
        ArrDeclareWithLow = ArrDeclareWithLow(arrLow, arrLength)

    End Function
    #End Region

    ''' <summary>
    ''' Both arrays must have the same number of elements; Array.CreateInstance throws on a negative
    ''' length.
    ''' </summary>
    Private Shared Function ArrDeclareWithLow(ByVal arrLow As Array, ByVal arrLength As Array) As Array
        Return Array.CreateInstance(GetType(Object), CType(arrLength, Integer()), CType(arrLow, Integer()))
    End Function

End Class
