''' <summary>
''' Shows errors and messages, and builds error texts from the resources ("@" placeholders filled in order).
''' </summary>
Public Class ErrorControl

    ''' <summary>Sets an error on errInfo, as the case book reports its own (026's copy of this class holds it too).</summary>
    Public Shared Sub AssignErr(errInfo As CesError, errNumber As Integer, errPara As String, errSource As String)
        errInfo.SetError(errNumber, errPara, errSource)
    End Sub

    Public Shared Function EchoError(errNumber As Integer, Optional errDesc As String = "", Optional errSource As String = "", Optional notLogout As Boolean = True, Optional hwnd As Integer = 0) As Boolean
        Dim frm As New frmPub_EchoError()
        frm.ShowAndReturn(errNumber, errDesc, errSource)
        Return True
    End Function

    ''' <summary>The case book's and facade's form: the Excel window first, then the number (026's copy holds it too).</summary>
    Public Shared Function EchoError(hwnd As Integer, errNumber As Integer, Optional errDesc As String = "", Optional errSource As String = "", Optional notLogout As Boolean = True, Optional isTopMost As Boolean = False) As Boolean
        Return EchoError(errNumber, errDesc, errSource, notLogout, hwnd)
    End Function

    Public Shared Sub EchoError(obj As ICesError, Optional hwnd As Integer = 0)
        EchoError(obj.ErrNumber, obj.ErrDescription, obj.Source, True, hwnd)
    End Sub

    Public Shared Sub EchoError(e As Exception, Optional errNum As Integer = -1, Optional source As String = "", Optional hwnd As Integer = 0)
        EchoError(errNum, e.Message, source, True, hwnd)
    End Sub

    Public Shared Function EchoMsg(msg As String, Optional buttons As MessageBoxButtons = MessageBoxButtons.OK, Optional source As String = "", Optional icon As MessageBoxIcon = MessageBoxIcon.Asterisk, Optional defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult
        If buttons <> MessageBoxButtons.OK AndAlso icon = MessageBoxIcon.Asterisk Then icon = MessageBoxIcon.Question
        Return MessageBox.Show(msg, source, buttons, icon, defaultButton)
    End Function

    Public Shared Function EchoMsg(msg As String, isExclamation As Boolean, Optional source As String = "") As DialogResult
        Return EchoMsg(msg, MessageBoxButtons.OK, source, If(isExclamation, MessageBoxIcon.Exclamation, MessageBoxIcon.Asterisk))
    End Function

    Public Shared Function EchoMsg(msg As String, source As String) As DialogResult
        Return EchoMsg(msg, MessageBoxButtons.OK, source)
    End Function

    Public Shared Function QuestionStyle() As MessageBoxButtons
        Return MessageBoxButtons.YesNo
    End Function

    ''' <summary>
    ''' Each param replaces the first remaining "@", in brackets: "@ in @" with "a", "b" gives "[a] in [b]".
    ''' </summary>
    Public Shared Function GetErrMsg(errMsg As String, ParamArray params() As Object) As String
        Dim msg As String = errMsg
        For Each p As Object In params
            Dim pos As Integer = InStr(1, msg, "@")
            If pos = 0 Then Exit For
            msg = Mid(msg, 1, pos - 1) & "[" & CStr(p) & "]" & Mid(msg, pos + 1)
        Next
        Return msg
    End Function

    ''' <summary>The text of resource number, its "@" filled with params.</summary>
    Public Shared Function ErrMsg(number As Integer, ParamArray params() As Object) As String
        Return GetErrMsg(ResourceControl.LoadResString(CStr(number), CStr(number)), params)
    End Function

    ''' <summary>Raises vbObjectError + errNumber with the text of resource errNumber.</summary>
    Public Shared Sub RaiseError(errNumber As Integer, errSource As String, ParamArray params() As Object)
        Err.Raise(vbObjectError + errNumber, errSource, ErrMsg(errNumber, params))
    End Sub

    Public Shared Sub RaiseError(errNumber As Integer)
        RaiseError(errNumber, "")
    End Sub

    Public Shared Function CallStack(method As Reflection.MethodBase) As String
        Return method.DeclaringType.Name & "." & method.Name
    End Function
End Class
