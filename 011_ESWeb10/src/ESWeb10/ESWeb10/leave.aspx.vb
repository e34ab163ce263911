' Handles the page-leave request on first load: the form field useBy picks the action, and the
' response then ends with an empty body. The values leavemain and leavesavebyxl, compared in
' lowercase, check in the book keyed by query k. The values checkout and checkout_notlog release
' one use of the session connection.
Imports System
Imports ADODB
Namespace ESWeb10.ESWeb10
Public Class leave
    Inherits ESBasePage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        '知道从哪个页面，过来
        If Not IsPostBack Then
            Dim sUseBy As String
            sUseBy = "" & Request.Form("useBy")
            If sUseBy.ToLower = "leavemain" Then
                Call EsWebCore.checkInAtLeave(Me, "" & Request.QueryString("k"), True, False)
            ElseIf sUseBy.ToLower = "leavesavebyxl" Then
                Call EsWebCore.checkInAtLeave(Me, "" & Request.QueryString("k"), True, False)
            ElseIf sUseBy.ToLower = "checkout" Or sUseBy.ToLower = "checkout_notlog" Then
                If Not thisConn.m_stateForEsCore3.loginInfo.sesId Is Nothing Then
                    ' While other uses remain, the shared count is lowered and stored back in
                    ' session. The last use logs out and abandons the session.
                    If thisConn.connCount > 1 Then
                        thisConn.connCount -= 1
                        Session("conn") = thisConn
                    Else
                        Call ESVbPub.logout(Me)
                        Session.Abandon()
                    End If
                End If
            End If
            Response.Flush()
            Response.End()
            Response.Close()
        End If

    End Sub

End Class
End Namespace
