''' <summary>
''' The texts of the dialogs by resource id (ResourceExternal, this library's own resources), and the screen DPI scale
''' the dialogs size themselves by.
''' </summary>
Public Class ResourceControl
    ''' <summary>The resource file of the administration texts; its ids are looked up like the others.</summary>
    Public Const sADM As String = ""
    Public Const ci_v100_1_ReAffirmCancel As String = "ci_v100_1_ReAffirmCancel"
    Public Const ci_v100_1_ConfirmCancel As String = "ci_v100_1_ConfirmCancel"
    Public Shared m_bUseDpi As Boolean = False
    Public Shared m_fDpi As Single = 1.0!
    Public Shared m_fDpiX As Single = 0
    Public Shared m_fDpiY As Single = 0

    ''' <summary>
    ''' A Tag holds a resource id; a form also takes its title from its own Tag. Texts change only when the id is found.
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
    ''' Reads the DPI of the screen the control is on; above 96 the dialogs scale by DpiX / 96.
    ''' </summary>
    Public Shared Sub GetDpi(ctl As Control)
        Using g As Graphics = ctl.CreateGraphics()
            m_fDpiX = g.DpiX
            m_fDpiY = g.DpiY
            If g.DpiX > 96.0! Then
                m_bUseDpi = True
                m_fDpi = g.DpiX / 96.0!
            End If
        End Using
    End Sub

    ''' <summary>
    ''' An id that is not in the resources gives the default text (empty for a Tag that is no id).
    ''' </summary>
    Public Shared Function LoadResString(name As Object, Optional defaultText As String = "") As String
        If String.IsNullOrEmpty(CStr(name)) Then Return defaultText
        Return ResourceExternal.LoadResString(CStr(name), If(defaultText = "", " ", defaultText)).Trim()
    End Function

    ''' <summary>A text of one of the resource files (ResIdDmCommon.resDMC …) by its number.</summary>
    Public Shared Function LoadResString(file As Object, id As Integer) As String
        Return LoadResString(CStr(id))
    End Function

    Public Shared Function GetErrMsg(errMsg As String, ParamArray args() As Object) As String
        Return ErrorControl.GetErrMsg(errMsg, args)
    End Function
End Class

''' <summary>The resource files of the document texts.</summary>
Public Enum ResIdDmCommon
    resDMC
End Enum
