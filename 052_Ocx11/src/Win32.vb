' Wraps the Win32 tree-view calls needed to read and write a node's state bits directly. Callers
' fill a TVITEMEX with the item handle and masks, then send TVM_GETITEM or TVM_SETITEM through
' SendMessage.
Imports System.Runtime.InteropServices

Friend Class Win32
    Public Const TVM_GETITEM As Integer = &H1100 + 12
    Public Const TVM_SETITEM As Integer = &H1100 + 13

    Public Const TVIF_STATE As UInteger = &H8
    Public Const TVIF_HANDLE As UInteger = &H10
    Public Const TVIF_STATEEX As UInteger = &H100
    Public Const TVIS_STATEIMAGEMASK As Integer = &HF000

    Public Const TVIS_EX_DISABLED As Integer = &H2

    ''' <summary>
    ''' lParam is passed ByRef so the structure goes as a pointer, which lets TVM_GETITEM fill it in
    ''' place.
    ''' </summary>
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As UInteger, ByVal wParam As Integer, ByRef lParam As TVITEMEX) As Integer

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TVITEMEX
        Public mask As UInteger
        Public hItem As IntPtr
        Public state As UInteger
        Public stateMask As UInteger
        Public pszText As IntPtr
        Public cchTextMax As Integer
        Public iImage As Integer
        Public iSelectedImage As Integer
        Public cChildren As Integer
        Public lParam As IntPtr
        Public iIntegral As Integer
        Public uStateEx As UInteger
        Public hwnd As IntPtr
        Public iExpandedImage As Integer
    End Structure

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The state image index sits in bits 12 to 15, so index 1 gives &amp;H1000 and 0 clears the
    ''' image.
    ''' </summary>
    Public Shared Function IndexToStateIndexMask(ByVal index As Integer) As UInteger
        Return CType(index, UInteger) << &HC
    End Function

End Class
