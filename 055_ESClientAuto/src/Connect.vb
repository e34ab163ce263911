' Exposes a COM-visible entry point whose DealWi runs AppInstance.GetApp, Login and DealWi in that
' order and stops silently at the first False; the port arrives as a Long and is passed on as a
' string.
Imports System.Runtime.InteropServices

<ComVisible(True), Guid("FAE3A666-5ACD-41E3-B4E7-547C405EB345")>
Public Interface IConnect
    Sub DealWi(ByVal server As String, ByVal port As Long, ByVal appDb As String, ByVal uid As String, ByVal pwd As String, ByVal rcId As String, ByVal wiId As String)
End Interface

<ClassInterface(ClassInterfaceType.None), Guid("2A42F236-B075-4cfd-A0FC-1415DAE1E253")>
Public Class Connect
    Implements IConnect

    Public Sub DealWi(server As String, port As Long, appDb As String, uid As String, pwd As String, rcId As String, wiId As String) Implements IConnect.DealWi
        If AppInstance.GetApp() = False Then Exit Sub
        If AppInstance.Login(server, CStr(port), appDb, uid, pwd) = False Then Exit Sub
        AppInstance.DealWi(rcId, wiId)
    End Sub

End Class
