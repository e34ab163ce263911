' Wraps a raw window handle as an IWin32Window, so it can be passed where Windows Forms expects an
' owner window.
Option Compare Text
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Windows.Forms

Public Class WindowWrapper
    Implements System.Windows.Forms.IWin32Window
    Dim m_lHwnd As IntPtr

    Public Sub New(ByVal hwnd As IntPtr)
        m_lHwnd = hwnd
    End Sub
    Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return m_lHwnd
        End Get
    End Property
End Class
