''' <summary>
''' The window calls the dialogs make on the host's and their own windows. user32 is not to be had on Mono, so each call
''' takes the managed path: a handle of one of this process's forms is found through Control.FromHandle, and a window of
''' another process (the host's) is not found.
''' </summary>
Friend NotInheritable Class NativeMethods
    Friend Enum ShowWindowCommands
        Hide = 0
        Normal = 1
        Minimized = 2
        Maximized = 3
        Restore = 9
    End Enum

    Private Shared Function FormOf(hwnd As Object) As Form
        Dim ctl As Control = Control.FromHandle(New IntPtr(CLng(If(TypeOf hwnd Is IntPtr, CType(hwnd, IntPtr).ToInt64(), CLng(hwnd)))))
        Return If(ctl Is Nothing, Nothing, ctl.FindForm())
    End Function

    Friend Shared Function FindWindowEx(parent As Object, childAfter As Object, className As String, windowName As String) As IntPtr
        Return IntPtr.Zero
    End Function

    ' The registry calls (the add-in's ExcelAddin.delRegKey) on the managed registry: a key opened is kept under its handle.
    Friend Const HKEY_CURRENT_USER As Integer = &H80000001
    Private Shared ReadOnly s_keys As New Dictionary(Of Integer, Microsoft.Win32.RegistryKey)

    Friend Shared Function RegOpenKeyEx(hKey As Integer, subKey As String, options As Integer, samDesired As Integer, ByRef result As Integer) As Integer
        If hKey <> HKEY_CURRENT_USER Then Return 6
        Dim k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKey, True)
        If k Is Nothing Then Return 2
        SyncLock s_keys
            result = s_keys.Count + 1
            s_keys(result) = k
        End SyncLock
        Return 0
    End Function

    ''' <summary>The name of the value index of the open key hKey; 259 (no more items) past the last.</summary>
    Friend Shared Function RegEnumValue(hKey As Integer, index As Integer, name As System.Text.StringBuilder, ByRef nameLen As Integer,
                                        reserved As Integer, ByRef type As Integer, ByRef data As Integer, ByRef dataLen As Integer) As Integer
        Dim names() As String = s_keys(hKey).GetValueNames()
        If index >= names.Length Then Return 259
        name.Clear().Append(names(index))
        nameLen = names(index).Length
        Return 0
    End Function

    Friend Shared Function RegDeleteValue(hKey As Integer, valueName As String) As Integer
        If s_keys(hKey).GetValue(valueName) Is Nothing Then Return 2
        s_keys(hKey).DeleteValue(valueName)
        Return 0
    End Function

    Friend Shared Function GetForegroundWindow() As IntPtr
        Return If(Form.ActiveForm Is Nothing, IntPtr.Zero, Form.ActiveForm.Handle)
    End Function

    Friend Shared Function GetWindowLong(hwnd As Object, index As Integer) As Integer
        Return 0
    End Function

    Friend Shared Function ReleaseCapture() As Boolean
        Return True
    End Function

    Friend Shared Function SendMessage(hwnd As Object, msg As Integer, wParam As Object, lParam As Object) As IntPtr
        Return IntPtr.Zero
    End Function

    Friend Shared Function SetForegroundWindow(hwnd As Object) As Boolean
        Dim frm As Form = FormOf(hwnd)
        If frm Is Nothing Then Return False
        frm.Activate()
        Return True
    End Function

    ''' <summary>hwndInsertAfter -1 keeps the form on top, -2 no longer.</summary>
    Friend Shared Function SetWindowPos(hwnd As Object, hwndInsertAfter As Object, x As Integer, y As Integer, cx As Integer, cy As Integer, flags As Integer) As Boolean
        Dim frm As Form = FormOf(hwnd)
        If frm Is Nothing Then Return False
        frm.TopMost = (CInt(hwndInsertAfter) = -1)
        Return True
    End Function

    Friend Shared Function ShowWindow(hwnd As Object, cmd As ShowWindowCommands) As Boolean
        Dim frm As Form = FormOf(hwnd)
        If frm Is Nothing Then Return False
        If cmd = ShowWindowCommands.Restore Then frm.WindowState = FormWindowState.Normal
        Return True
    End Function
End Class
