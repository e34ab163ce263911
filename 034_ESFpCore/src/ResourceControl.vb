''' <summary>
''' Localizes this library's forms and messages from My.Resources.res; a text the resources lack
''' keeps its default.
''' </summary>
Friend Class ResourceControl

    ''' <summary>
    ''' A Tag holds a resource key; a form also takes its title from its own Tag. Child controls are
    ''' visited recursively.
    ''' </summary>
    Public Shared Sub LoadResStrings(ctl As Control, Optional isForm As Boolean = True)
        If isForm Then
            Dim str As String = LoadResString(CStr(ctl.Tag))
            If str <> "" Then ctl.Text = str
        End If
        For Each child As Control In ctl.Controls
            If child.Tag IsNot Nothing Then
                Dim str As String = LoadResString(child.Tag.ToString)
                If str <> "" Then child.Text = str
            End If
            LoadResStrings(child, False)
        Next
    End Sub

    Public Shared Function LoadResString(name As String, Optional defaultText As String = "") As String
        If String.IsNullOrEmpty(name) Then Return defaultText
        Try
            Dim str As String = My.Resources.res.ResourceManager.GetString(name, My.Resources.res.Culture)
            If Not String.IsNullOrEmpty(str) Then Return str
        Catch ex As Resources.MissingManifestResourceException
        End Try
        Return defaultText
    End Function
End Class
