Namespace ObtaTor
    ''' <summary>
    ''' Names of the cell font styles, in the order their index is stored (0 normal, 1 italic, 2 bold, 3 bold italic).
    ''' </summary>
    Public NotInheritable Class FontFormatter
        Public Enum FontStyle2
            Normal = 0
            Italic = 1
            Bold = 2
            BoldAndItalic = 3
        End Enum

        Public Shared Function GetFontStyle(style As FontStyle2) As String
            Select Case style
                Case FontStyle2.Italic
                    Return Localizer.LoadResString("R26901", "倾斜")
                Case FontStyle2.Bold
                    Return Localizer.LoadResString("R26902", "加粗")
                Case FontStyle2.BoldAndItalic
                    Return Localizer.LoadResString("R26903", "加粗 倾斜")
                Case Else
                    Return Localizer.LoadResString("R26900", "常规")
            End Select
        End Function
    End Class

End Namespace
