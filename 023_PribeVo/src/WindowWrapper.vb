' Wraps a raw window handle as an IWin32Window, so it can be passed as the owner of a Windows
' Forms dialog.
Imports System.Windows.Forms
Public Class WindowWrapper
    Implements System.Windows.Forms.IWin32Window

    Private m_lHwnd As IntPtr
    Public Sub New(ByVal hwnd As IntPtr)
        m_lHwnd = hwnd
    End Sub

    Public ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
        Get
            Return m_lHwnd
        End Get
    End Property

End Class
