''' <summary>The add-in's texts by resource id, under the names its files call: VeltaVia's ResourceControl.</summary>
Friend Module ResourceText
    Friend Function cjc(ByVal id As String, Optional ByVal defaultText As String = "") As String
        Return ResourceControl.LoadResString(id, defaultText)
    End Function

    Friend Function GetText(ByVal id As String, Optional ByVal defaultText As String = "") As String
        Return ResourceControl.LoadResString(id, defaultText)
    End Function
End Module

''' <summary>What the desktop client hands the add-in at login (ConnectBase.outerLogin reads it from its JSON).</summary>
Friend Class InitParams
    Public conn As CESTypeConnState
    Public appPath As String
    Public cmdxml As String
    Public scax As String
    Public xlformat As Integer
    Public xlhost As Integer
    Public ES2011useDpi As Boolean
    Public ES2011fDpi As Single
End Class
