' Looks up localized strings in the assembly's embedded "<namespace>.res" resources for the
' current UI culture. An empty name, or a missing or empty entry, returns the default text,
' because comparing Nothing with "" is true in VB.
Imports System.Resources

Public Class ResourceExternal
    Private Shared m_oRm As ResourceManager = New ResourceManager(GetType(ResourceExternal).Namespace + ".res", GetType(ResourceExternal).Assembly)

    Friend Enum CESEnum_ResImage
        CHECKEDLOCK
        UNCHECKEDLOCK
    End Enum

    Friend Shared Function LoadResString(name As String) As String
        LoadResString = LoadResString(name, "")
    End Function
    Friend Shared Function LoadResString(name As String, defaultText As String) As String
        Dim s As String
        If name = "" Then Return defaultText

        Dim culture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture
        s = m_oRm.GetString(name, culture)
        If s = "" Then s = defaultText
        Return s
    End Function

    Friend Shared Function IsEn() As Boolean
        ' A missing R1000 yields "", which does not start with "zh", so it counts as English.
        Return (LoadResString("R1000").ToLower.StartsWith("zh") = False)
    End Function

End Class
