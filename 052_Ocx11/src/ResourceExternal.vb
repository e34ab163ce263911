Imports System.Resources

''' <summary>
''' This library's own resources: strings from Ocx11.res, and the lock images a read-only check
''' box cell shows.
''' </summary>
Friend Class ResourceExternal
    Private Shared m_oRm As ResourceManager = New ResourceManager(GetType(ResourceExternal).Namespace + ".res", GetType(ResourceExternal).Assembly)

    Friend Enum CESEnum_ResImage
        CHECKEDLOCK
        UNCHECKEDLOCK
    End Enum

    Private Shared m_hImages As New Dictionary(Of CESEnum_ResImage, Image)

    Friend Shared Function LoadResString(name As String) As String
        Return LoadResString(name, "")
    End Function

    ''' <summary>
    ''' An empty name, or a missing or empty resource, yields defaultText. Lookups use the current
    ''' thread's UI culture.
    ''' </summary>
    Friend Shared Function LoadResString(name As String, defaultText As String) As String
        If name = "" Then Return defaultText
        Dim s As String = m_oRm.GetString(name, System.Threading.Thread.CurrentThread.CurrentUICulture)
        If s = "" Then s = defaultText
        Return s
    End Function

    ''' <summary>
    ''' A greyed (inactive) check box, ticked or not, drawn once and kept.
    ''' </summary>
    Friend Shared Function LoadResImage(image As CESEnum_ResImage) As Image
        If Not m_hImages.ContainsKey(image) Then
            Dim bmp As New Bitmap(13, 13)
            Using g As Graphics = Graphics.FromImage(bmp)
                ControlPaint.DrawCheckBox(g, 0, 0, 13, 13, ButtonState.Inactive Or
                    CType(IIf(image = CESEnum_ResImage.CHECKEDLOCK, ButtonState.Checked, ButtonState.Normal), ButtonState))
            End Using
            m_hImages(image) = bmp
        End If
        Return m_hImages(image)
    End Function
End Class
