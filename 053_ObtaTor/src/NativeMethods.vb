''' <summary>
''' The window calls of the dialogs. user32 is not to be had on Mono, so each takes the managed path: the mouse hook
''' watches this process's mouse messages through a message filter, and the screen zoom is 1 (Mono's forms are not
''' DPI-scaled).
''' </summary>
Friend NotInheritable Class NativeMethods

    Friend Shared ReadOnly Property Zoom As Integer
        Get
            Return 1
        End Get
    End Property

    ''' <summary>Sends a window message to a form of this process (WM_SETCURSOR shows the form's own cursor).</summary>
    Friend Shared Function SendMessage(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        Dim ctl As Control = Control.FromHandle(hwnd)
        If ctl IsNot Nothing AndAlso msg = &H20 Then Cursor.Current = ctl.Cursor
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Raises MouseEvent(message, screen point) for each mouse message of this process while it is set.
    ''' </summary>
    Friend Class MouseHook
        Implements IMessageFilter

        Public Event MouseEvent(mouseMsg As Integer, cp As Point)
        Private m_set As Boolean

        Public Sub SetHook()
            If m_set Then Return
            Application.AddMessageFilter(Me)
            m_set = True
        End Sub

        Public Sub Unhook()
            If Not m_set Then Return
            Application.RemoveMessageFilter(Me)
            m_set = False
        End Sub

        Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            ' WM_MOUSEMOVE .. WM_MBUTTONDBLCLK
            If m.Msg >= &H200 AndAlso m.Msg <= &H209 Then RaiseEvent MouseEvent(m.Msg, Control.MousePosition)
            Return False
        End Function
    End Class
End Class
