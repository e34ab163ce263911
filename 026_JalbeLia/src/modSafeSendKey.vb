' Sends keystrokes through SendKeys and then puts Num Lock, Caps Lock and Scroll Lock back as they
' were. SafeSendkeys reads the keyboard state before and after calling MySendKeys. For each lock
' key whose state byte changed, it injects a press and a release to toggle the key again.
Imports System.Runtime.InteropServices

Module modSafeSendKey
    Public Enum Enum_SendKeysType
        kEnter = 0
        kTab = 1
        kEsc = 2
        kActiveRibbonTab = 3
    End Enum


    Private Const VK_NUMLOCK = &H90
    Private Const VK_SCROLL = &H91
    Private Const VK_CAPITAL = &H14

    Private Const KEYEVENTF_EXTENDEDKEY = 1
    Private Const KEYEVENTF_KEYUP = 2

    ' 模拟按下或松开key键
    Private Declare Sub keybd_event Lib "user32" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)
    <DllImport("user32.dll")>
    Private Function GetKeyboardState(ByVal keyState() As Byte) As Boolean
    End Function
    Public Declare Function MapVirtualKey Lib "user32" Alias "MapVirtualKeyA" (ByVal code As Integer, ByVal maptype As Integer) As Integer
    Public Declare Function VkKeyScan Lib "user32" Alias "VkKeyScanA" (ByVal c As Byte) As Integer
    Public Sub SafeSendkeys(ByVal keysType As Enum_SendKeysType, ByVal keys As String, Optional ByVal bWait As Object = Nothing)
        On Error Resume Next
        ' GetKeyboardState fills 256 bytes, one per virtual key, so these buffers are large
        ' enough.
        Dim keyState(0 To 256) As Byte
        Dim AfterkeyState(0 To 256) As Byte
        Dim result As Boolean


        result = GetKeyboardState(keyState) ' 取得键盘状态信息
        '
        If bWait Is Nothing Then
            Call MySendKeys(keysType, keys, False)
        Else
            Call MySendKeys(keysType, keys, CBool(bWait))
        End If
        '
        result = GetKeyboardState(AfterkeyState)


        ' The whole state byte is compared, so a change in either the toggle bit or the pressed
        ' bit triggers the extra key press.
        If keyState(VK_NUMLOCK) <> AfterkeyState(VK_NUMLOCK) Then ' key键状态已改变
            keybd_event(VK_NUMLOCK, &H45, KEYEVENTF_EXTENDEDKEY Or 0, 0) ' 按下key键
            keybd_event(VK_NUMLOCK, &H45, KEYEVENTF_EXTENDEDKEY Or KEYEVENTF_KEYUP, 0) ' 松开key键
        End If

        If keyState(VK_CAPITAL) <> AfterkeyState(VK_CAPITAL) Then ' key键状态已改变
            ' The Caps Lock scan code comes from MapVirtualKey, while Num Lock and Scroll Lock use
            ' a fixed scan code with the extended-key flag.
            keybd_event(VK_CAPITAL, CByte(MapVirtualKey(VK_CAPITAL, 0)), 0, 0) ' 按下key键
            keybd_event(VK_CAPITAL, CByte(MapVirtualKey(VK_CAPITAL, 0)), KEYEVENTF_KEYUP, 0) ' 松开key键
        End If

        If keyState(VK_SCROLL) <> AfterkeyState(VK_SCROLL) Then ' key键状态已改变
            keybd_event(VK_SCROLL, &H45, KEYEVENTF_EXTENDEDKEY Or 0, 0) ' 按下key键
            keybd_event(VK_SCROLL, &H45, KEYEVENTF_EXTENDEDKEY Or KEYEVENTF_KEYUP, 0) ' 松开key键
        End If

    End Sub
    Public Sub MySendKeys(ByVal keysType As Enum_SendKeysType, ByVal keys As String, Optional ByVal wait As Object = Nothing)
        ' Waits for the keys to be processed only when wait is given and true; Nothing leads to
        ' Send, which returns at once.
        If If(wait Is Nothing = False AndAlso wait, True, False) Then
            SendKeys.SendWait(keys)
        Else
            SendKeys.Send(keys)
        End If
        Select Case keysType
            ' Ribbon tab activation skips the message pump, while every other type calls DoEvents
            ' after sending.
            Case Enum_SendKeysType.kActiveRibbonTab
            Case Else
                ' 处理 Windows 消息
                System.Windows.Forms.Application.DoEvents()
        End Select
    End Sub


End Module
