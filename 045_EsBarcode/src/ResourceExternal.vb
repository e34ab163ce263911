''' <summary>
''' Looks up localized strings in the assembly's embedded ".res" resources for the current UI
''' culture, substituting a caller default when a string is missing or empty, and derives a language
''' flag from one of them.
''' </summary>
Public Class ResourceExternal
    Private Shared m_oRm As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ResourceExternal).Namespace + ".res", GetType(ResourceExternal).Assembly)

    Friend Enum CESEnum_ResImage As Integer

        CHECKEDLOCK = 0

        UNCHECKEDLOCK = 1

    End Enum

    Friend Shared Function LoadResString(ByVal name As String) As String
        Return LoadResString(name, "")
    End Function

    Friend Shared Function LoadResString(ByVal name As String, ByVal defaultText As String) As String
        Dim str As String
        If (name = "") Then
            str = defaultText
        Else
            Dim cultureInfo As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
            str = m_oRm.GetString(name, cultureInfo)
            ' VB's = treats Nothing as equal to "", so a key absent from the resources also yields
            ' defaultText.
            If (str = "") Then
                str = defaultText
            End If
        End If
        Return str
    End Function

    Friend Shared Function IsEn() As Boolean
        ' A missing R1000 reads as "" and therefore counts as English; only text beginning "zh",
        ' in any case, returns False.
        Return Not LoadResString("R1000").ToLower.StartsWith("zh")
    End Function
End Class
