''' <summary>
''' Shows errors and messages to the user and builds error texts from resource strings. Every
''' EchoMsg overload fills in defaults (no owner window, empty source, an Asterisk icon with OK, a
''' Question icon when buttons are given) and ends in the six-argument overload, which calls
''' MessageBox. Every EchoError overload unpacks a number, object, interface or exception and ends
''' in the hwnd-first overload. That overload sends connection-closed errors to Logout and shows any
''' other error in frmPub_EchoError. GetErrMsg, GetErrMsg1, RaiseError and ErrMsg fill a text the
''' same way: each parameter in turn replaces the first remaining "@".
''' </summary>
Public Class ErrorControl

    ''' <summary>
    ''' Puts itm on top of a newline-separated stack, adding the line break only when the stack is
    ''' non-empty: Push("b", "a") gives "b" &amp; vbCrLf &amp; "a", and Push("b", "") gives "b".
    ''' </summary>
    Public Shared Function Push(itm As String, stack As String) As String
        Return itm & IIf(stack = "", "", vbCrLf & stack).ToString()
    End Function

    Public Shared Sub AssignErr(errInfo As CesError, errNumber As Integer, errPara As String, errSource As String)
        errInfo.SetError(errNumber, errPara, errSource)
    End Sub

    ''' <summary>
    ''' Reorders the arguments for the hwnd-first overload and always passes isTopMost as False.
    ''' </summary>
    Public Shared Function EchoError(errNumber As Integer, Optional errDesc As String = "", Optional errSource As String = "", Optional notLogout As Boolean = True, Optional hwnd As Integer = 0) As Boolean
        Return EchoError(hwnd, errNumber, errDesc, errSource, notLogout, False)
    End Function

    Public Shared Function EchoError(hwnd As Integer, errNumber As Integer, Optional errDesc As String = "", Optional errSource As String = "", Optional notLogout As Boolean = True, Optional isTopMost As Boolean = False) As Boolean
        CesControl.EndWaiting()
        Dim result As Boolean
        Dim frm As frmPub_EchoError
        Dim num As Integer
        ' A number between vbObjectError and 0 is shifted back by vbObjectError, so an error
        ' raised by RaiseError as vbObjectError + 40208 is compared here as 40208.
        If errNumber < 0 And errNumber > vbObjectError Then
            num = errNumber - vbObjectError
        Else
            num = errNumber
        End If
        ' The logout branch leaves result False, so the caller gets True only after the error form
        ' has been shown. The notice from resource R56 appears only when notLogout is True.
        If num = 40208 OrElse CheckConnClose_(errDesc) Then
            If notLogout Then
                EchoMsg(hwnd, ResourceText.GetText("R56"))
            End If
            Logout(notLogout)
        Else
            Dim caption As String = GetCaption(errSource)
            frm = New frmPub_EchoError()
            ' The form receives the unshifted errNumber, not num, and its dialog result does not
            ' change what is returned.
            If frm.ShowAndReturn(errNumber, errDesc, caption, hwnd) = DialogResult.OK Then
            End If
            frm = Nothing
            result = True
        End If
        Return result
    End Function

    Private Shared Sub Logout(notLogout As Boolean)
    End Sub

    ''' <summary>
    ''' InStr is 1-based and returns 0 when the text is absent, so the result is True if errDesc
    ''' contains either resource text.
    ''' </summary>
    Public Shared Function CheckConnClose_(errDesc As String) As Boolean
        Return InStr(1, errDesc, ResourceText.GetText("R8302")) > 0 OrElse InStr(1, errDesc, ResourceText.GetText("R8303")) > 0
    End Function

    Public Shared Function EchoMsg(msg As String) As DialogResult
        Return EchoMsg(msg, "")
    End Function

    Public Shared Function EchoMsg(hwnd As Integer, msg As String) As DialogResult
        Return EchoMsg(hwnd, msg, "")
    End Function

    Public Shared Function EchoMsg(msg As String, isExclamation As Boolean) As DialogResult
        Return EchoMsg(msg, isExclamation, "")
    End Function

    Public Shared Function EchoMsg(hwnd As Integer, msg As String, isExclamation As Boolean) As DialogResult
        Return EchoMsg(hwnd, msg, isExclamation, "")
    End Function

    Public Shared Function EchoMsg(msg As String, source As String) As DialogResult
        Return EchoMsg(0, msg, MessageBoxButtons.OK, source, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
    End Function

    Public Shared Function EchoMsg(hwnd As Integer, msg As String, source As String) As DialogResult
        Return EchoMsg(hwnd, msg, MessageBoxButtons.OK, source, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
    End Function

    Public Shared Function EchoMsg(msg As String, isExclamation As Boolean, source As String) As DialogResult
        Return EchoMsg(0, msg, MessageBoxButtons.OK, source, CType(IIf(isExclamation, MessageBoxIcon.Exclamation, MessageBoxIcon.Asterisk), MessageBoxIcon), MessageBoxDefaultButton.Button1)
    End Function

    Public Shared Function EchoMsg(hwnd As Integer, msg As String, isExclamation As Boolean, source As String) As DialogResult
        Return EchoMsg(hwnd, msg, MessageBoxButtons.OK, source, CType(IIf(isExclamation, MessageBoxIcon.Exclamation, MessageBoxIcon.Asterisk), MessageBoxIcon), MessageBoxDefaultButton.Button1)
    End Function

    Public Shared Function EchoMsg(msg As String, buttons As MessageBoxButtons) As DialogResult
        Return EchoMsg(msg, buttons, "")
    End Function

    Public Shared Function EchoMsg(msg As String, buttons As MessageBoxButtons, defaultButton As MessageBoxDefaultButton) As DialogResult
        Return EchoMsg(msg, buttons, "", MessageBoxIcon.Question, defaultButton)
    End Function

    Public Shared Function EchoMsg(msg As String, buttons As MessageBoxButtons, source As String) As DialogResult
        Return EchoMsg(0, msg, buttons, source, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
    End Function

    Public Shared Function EchoMsg(msg As String, buttons As MessageBoxButtons, source As String, icon As MessageBoxIcon, defaultButton As MessageBoxDefaultButton) As DialogResult
        Return EchoMsg(0, msg, buttons, source, icon, defaultButton)
    End Function

    ''' <summary>
    ''' With hwnd 0 the box has no explicit owner. Any other handle is wrapped in WindowWrapper and
    ''' passed as the IWin32Window owner. The caption is the source text unchanged.
    ''' </summary>
    Public Shared Function EchoMsg(hwnd As Integer, msg As String, buttons As MessageBoxButtons, source As String, icon As MessageBoxIcon, defaultButton As MessageBoxDefaultButton) As DialogResult
        Dim result As DialogResult
        Dim caption As String = GetCaption(source)
        If hwnd = 0 Then
            result = MessageBox.Show(msg, caption, buttons, icon, defaultButton)
        Else
            result = MessageBox.Show(New WindowWrapper(CType(hwnd, IntPtr)), msg, caption, buttons, icon, defaultButton)
        End If
        Return result
    End Function

    Private Shared Function GetCaption(source As String) As String
        Return source
    End Function

    ''' <summary>
    ''' Always passes notLogout as True, so a connection-closed error shows the R56 notice before
    ''' Logout.
    ''' </summary>
    Public Shared Sub EchoError(obj As ICesError, Optional hwnd As Integer = 0)
        EchoError(obj.ErrNumber, obj.ErrDescription, obj.Source, True, hwnd)
    End Sub

    ''' <summary>
    ''' Type.GetProperty is case-sensitive by default and returns Nothing when the property is
    ''' missing, so a Nothing object or a wrong letter case both give False.
    ''' </summary>
    Public Shared Function HasProperty(obj As Object, propertyName As String) As Boolean
        Dim result As Boolean
        If obj Is Nothing Then
            result = False
        Else
            Dim prop As System.Reflection.PropertyInfo
            Dim objType As Type = obj.GetType()
            prop = objType.GetProperty(propertyName)
            result = prop IsNot Nothing
        End If
        Return result
    End Function

    ''' <summary>
    ''' The three spellings are tried in order through late binding, and the number and description
    ''' are read the same way. An object that has none of them shows nothing.
    ''' </summary>
    Public Shared Sub EchoError(obj As Object, Optional hwnd As Integer = 0)
        If HasProperty(obj, "errDescription") Then
            EchoError(obj.errNumber, obj.errDescription, hwnd:=hwnd)
        ElseIf HasProperty(obj, "ErrDescription") Then
            EchoError(obj.errNumber, obj.errDescription, hwnd:=hwnd)
        ElseIf HasProperty(obj, "ErrDesc") Then
            EchoError(obj.errNumber, obj.ErrDesc, hwnd:=hwnd)
        End If
    End Sub

    ''' <summary>
    ''' With the default errNum of -1, the number falls between vbObjectError and 0 and is shifted
    ''' to 2147221503. It therefore reaches the logout path only if e.Message contains a
    ''' connection-closed text.
    ''' </summary>
    Public Shared Sub EchoError(e As Exception, Optional errNum As Integer = -1, Optional source As String = "", Optional hwnd As Integer = 0)
        EchoError(errNum, e.Message, source, True, hwnd)
    End Sub

    Public Shared Function QuestionStyle() As MessageBoxButtons
        Return MessageBoxButtons.YesNo
    End Function

    ''' <summary>
    ''' Looks up the text for resNum, falling back to defaultV, and then fills it as GetErrMsg does.
    ''' </summary>
    Public Shared Function GetErrMsgFromRes(resNum As String, defaultV As String, ParamArray params() As Object) As String
        Dim msg As String = ResourceText.GetText(resNum, defaultV)
        Return GetErrMsg(msg, params)
    End Function

    ''' <summary>
    ''' Example: GetErrMsg("File @ in @", "a.txt", "C:\") gives "File [a.txt] in [C:\]". Parameters
    ''' left over once no "@" remains are ignored, and any "@" beyond the parameter count stays in
    ''' the text. With no parameters, UBound is -1 and the loop does not run.
    ''' </summary>
    Public Shared Function GetErrMsg(errMsg As String, ParamArray params() As Object) As String
        Dim i As Integer, upper As Integer, pos As Integer
        Dim msg As String = errMsg
        If IsArray(params) Then
            upper = UBound(params, 1)
            For i = 0 To upper
                pos = InStr(1, msg, "@")
                If pos > 0 Then
                    msg = Mid(msg, 1, pos - 1) & "[" & params(i) & "]" & Mid(msg, pos + 1)
                Else
                    Exit For
                End If
            Next
        End If
        Return msg
    End Function

    ''' <summary>
    ''' Works like GetErrMsg but inserts each parameter without brackets: ("File @", "a.txt") gives
    ''' "File a.txt".
    ''' </summary>
    Public Shared Function GetErrMsg1(errMsg As String, ParamArray params() As Object) As String
        Dim i As Integer, upper As Integer, pos As Integer
        Dim msg As String = errMsg
        If IsArray(params) Then
            upper = UBound(params, 1)
            For i = 0 To upper
                pos = InStr(1, msg, "@")
                If pos > 0 Then
                    msg = Mid(msg, 1, pos - 1) & params(i) & Mid(msg, pos + 1)
                Else
                    Exit For
                End If
            Next
        End If
        Return msg
    End Function

    ''' <summary>
    ''' The message text is looked up under the decimal string of errNumber. The raised number is
    ''' offset by vbObjectError, which EchoError later undoes.
    ''' </summary>
    Public Shared Sub RaiseError(errNumber As Integer, errSource As String, ParamArray params() As Object)
        Dim i As Integer, upper As Integer, pos As Integer
        Dim msg As String = ResourceText.GetText(CStr(errNumber))
        If IsArray(params) Then
            upper = UBound(params, 1)
            For i = 0 To upper
                pos = InStr(1, msg, "@")
                If pos > 0 Then
                    msg = Mid(msg, 1, pos - 1) & "[" & params(i) & "]" & Mid(msg, pos + 1)
                Else
                    Exit For
                End If
            Next
        End If
        Err.Raise(vbObjectError + errNumber, errSource, msg)
    End Sub

    ''' <summary>
    ''' The result is built in the function-name variable. With On Error Resume Next, a failed
    ''' lookup leaves the number as the text and switches to joining the parameters with commas. For
    ''' example, ErrMsg(5, "a", "b") gives "a,b", because the number is dropped at i = 0. With no
    ''' parameters the result is "5".
    ''' </summary>
    Public Shared Function ErrMsg(number As Integer, ParamArray params() As Object) As String
        On Error Resume Next
        Dim notFound As Boolean
        Dim i As Integer, upper As Integer, pos As Integer
        ErrMsg = ResourceText.GetText(CStr(number))
        If Err.Number <> 0 Then
            ErrMsg = CStr(number)
            notFound = True
        End If
        If IsArray(params) Then
            upper = UBound(params, 1)
            For i = 0 To upper
                If notFound Then
                    ErrMsg = IIf(i = 0, "", ErrMsg & ",") & params(i)
                Else
                    pos = InStr(1, ErrMsg, "@")
                    If pos > 0 Then
                        ErrMsg = Mid(ErrMsg, 1, pos - 1) & "[" & params(i) & "]" & Mid(ErrMsg, pos + 1)
                    Else
                        Exit For
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Shows msg through frmPub_EchoMsg instead of a MessageBox.
    ''' </summary>
    Public Shared Sub EchoCustomMsg(msg As String)
        Dim frm As frmPub_EchoMsg = New frmPub_EchoMsg()
        frm.ShowAndReturn(msg)
        frm = Nothing
    End Sub

End Class
