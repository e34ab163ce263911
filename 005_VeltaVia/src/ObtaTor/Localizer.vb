Namespace ObtaTor
    ''' <summary>
    ''' The dialogs' texts by resource id (VeltaVia's resources, through its ResourceControl; an id that is not there
    ''' gives the default text).
    ''' </summary>
    Public Module Localizer
        Public Function LoadResString(resId As Object, Optional defaultText As String = "") As String
            Return ResourceControl.LoadResString(CStr(resId), defaultText)
        End Function
    End Module
End Namespace
