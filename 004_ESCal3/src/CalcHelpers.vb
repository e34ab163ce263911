Imports System.Resources

''' <summary>
''' Declarations that the FSet files use.
''' </summary>
Friend Module CalcHelpers

    ' The months of 30 and of 31 days, as EDATE and EOMONTH look them up with InStr.
    Friend Const lSmlDate As String = ",4,6,9,11,"
    Friend Const lBigDate As String = ",1,3,5,7,8,10,12,"

    ' The kinds of argument that ClassifyLiteral returns, as EDATE and EOMONTH compare them.
    Friend Enum DATATYPE
        dataNumber = 1
        dataDate = 2
    End Enum

    ''' <summary>
    ''' Text number n of the function texts, read from the "ESCal3.wwwpara" resources; a number
    ''' that the resources don't hold gives "".
    ''' </summary>
    Friend Function wwwpara(ByVal n As Integer) As String
        Return ReadResString("ESCal3.wwwpara", n)
    End Function

    Friend Function ReadResString(ByVal baseName As String, ByVal n As Integer) As String
        Try
            Dim s As String = New ResourceManager(baseName, GetType(CalcHelpers).Assembly).GetString(CStr(n))
            If s Is Nothing Then Return ""
            Return s
        Catch ex As MissingManifestResourceException
            Return ""
        End Try
    End Function

End Module

''' <summary>
''' The constant texts of the worksheet functions, by number.
''' </summary>
Friend Class ConstSet

    ''' <summary>
    ''' Text number n, read from the "ESCal3.ConstSet" resources; a number that the resources don't
    ''' hold gives "".
    ''' </summary>
    Friend Shared Function mConst(ByVal n As Integer) As String
        Return ReadResString("ESCal3.ConstSet", n)
    End Function

End Class
