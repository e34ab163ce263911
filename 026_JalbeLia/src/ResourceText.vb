''' <summary>
''' The add-in's texts by resource id: cjc(id, default text) reads them as ResourceExternal does (this library's own
''' resources; the default text when the id is not there).
''' </summary>
Friend Module ResourceText
    Friend Function cjc(ByVal id As String, Optional ByVal defaultText As String = "") As String
        Return ResourceExternal.LoadResString(id, defaultText)
    End Function
End Module
