''' <summary>
''' Joins a base path and its segments with "/" if the base contains one, otherwise "\", and drops
''' one repeated separator where the two parts meet.
''' </summary>
Public Class PubFunc

    Public Shared Function PathCombine(ByVal path As String, ByVal ParamArray params() As String) As String
        Dim tmp As String
        Dim splitChar As String = CStr(IIf(Not (path.IndexOf("/") = -1), "/", "\"))
        tmp = String.Join(splitChar, params)
        If tmp.StartsWith(splitChar) Then
            tmp = tmp.Substring(1)
        End If
        ' For example, ("a/", "b", "c") gives "a/b/c"; with no segments the result ends in a
        ' separator.
        If path.EndsWith(splitChar) Then
            path = path.Substring(0, path.Length - 1)
        End If
        Return path + splitChar + tmp
    End Function

End Class
