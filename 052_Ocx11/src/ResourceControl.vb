''' <summary>
''' Localizes this library's forms and controls from ResourceExternal, and keeps the screen DPI
''' scale the controls size themselves by.
''' </summary>
Friend Class ResourceControl
    Public Shared m_bUseDpi As Boolean = False
    Public Shared m_fDpi As Single = 1.0!

    ''' <summary>
    ''' A Tag holds a resource key. A form also takes its title from its own Tag. Texts change
    ''' only when the lookup is non-empty; child controls are visited recursively.
    ''' </summary>
    Public Shared Sub LoadResStrings(ctl As Control, Optional isForm As Boolean = True)
        If isForm Then
            Dim str As String = LoadResString(CStr(ctl.Tag))
            If str <> "" Then ctl.Text = str
            GetDpi(ctl)
        End If
        For Each child As Control In ctl.Controls
            If child.Tag IsNot Nothing Then
                Dim str As String = LoadResString(child.Tag.ToString)
                If str <> "" Then child.Text = str
            End If
            LoadResStrings(child, False)
        Next
    End Sub

    ''' <summary>
    ''' Reads the DPI of the screen the control is on; above 96 the controls scale by DpiX / 96.
    ''' </summary>
    Public Shared Sub GetDpi(ctl As Control)
        Using g As Graphics = ctl.CreateGraphics()
            If g.DpiX > 96.0! Then
                m_bUseDpi = True
                m_fDpi = g.DpiX / 96.0!
            End If
        End Using
    End Sub

    ''' <summary>
    ''' A numeric name gets an "R" prefix, so 28503 and "28503" both look up "R28503".
    ''' </summary>
    Public Shared Function LoadResString(name As String, Optional defaultText As String = "") As String
        If String.IsNullOrEmpty(name) Then Return defaultText
        Dim n As Integer
        If Integer.TryParse(name, n) Then name = "R" & name
        Return ResourceExternal.LoadResString(name, defaultText)
    End Function

    ''' <summary>
    ''' Fills the @ placeholders of errMsg in order, each argument in brackets.
    ''' </summary>
    Public Shared Function GetErrMsg(errMsg As String, ParamArray args() As Object) As String
        Dim desc As String = errMsg
        For i As Integer = 0 To args.Length - 1
            Dim p As Integer = desc.IndexOf("@")
            If p < 0 Then Exit For
            desc = desc.Substring(0, p) & "[" & CStr(args(i)) & "]" & desc.Substring(p + 1)
        Next
        Return desc
    End Function
End Class
