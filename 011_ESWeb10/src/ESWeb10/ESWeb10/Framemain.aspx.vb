' Turns the op query value into a query string, held in the public field sUrl, that forwards
' repref, rcId and wiId with fixed aepUrl, flag and isReadOnly values. It then marks the session
' as logged in and binds the page.
Namespace ESWeb10.ESWeb10
Public Class main_Framemain
    Inherits ESBasePage
    Public sUrl As String
    ''' <summary>
    ''' 页面加载事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks> 
    ''' 修改记录
    '''
    ''' 2017.02.19 增加重做功能
    ''' </remarks>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Dim sOp As String = ""
            If Not Request.QueryString("op") Is Nothing Then
                ' op is trimmed and lower-cased, so " DoWI" and "dowi" take the same branch. A
                ' missing or unknown op leaves sUrl as Nothing.
                sOp = Request.QueryString("op").Trim.ToLower
            End If
            If sOp = "newcase" Then
                sUrl = "?repref=" & Request.QueryString("repref") & "&aepUrl=preMain.aspx&flag=B&isReadOnly=0"
            ElseIf sOp = "dowi" Then
                ' Example: op=dowi, repref=R, rcId=3, wiId=9 gives
                ' ?repref=R&rcId=3&wiId=9&aepUrl=preMain.aspx&isReadOnly=0&flag=B&dowi=1.
                sUrl = "?repref=" & Request.QueryString("repref") & "&rcId=" & Request.QueryString("rcId") _
                    & "&wiId=" & Request.QueryString("wiId") & "&aepUrl=preMain.aspx&isReadOnly=0&flag=B"
                sUrl = sUrl & "&dowi=1"
            ElseIf sOp = "readwi" Then
                sUrl = "?repref=" & Request.QueryString("repref") & "&rcId=" & Request.QueryString("rcId") _
                    & "&wiId=" & Request.QueryString("wiId") & "&flag=B&aepUrl=preMain.aspx&isReadOnly=1"
            ElseIf sOp = "readcase" Then
                sUrl = "?repref=" & Request.QueryString("repref") & "&rcId=" & Request.QueryString("rcId") _
                  & "&flag=B&aepUrl=preMain.aspx&isReadOnly=1"
            ElseIf sOp = "updatecase" Then
                '2009-10-20 流程修改
                sUrl = "?repref=" & Request.QueryString("repref") & "&rcId=" & Request.QueryString("rcId") _
           & "&aepUrl=preMain.aspx&isReadOnly=0&flag=TRW"
            End If
            Dim sLogin As String
            ' OuterLoginState is written only when a connection exists; otherwise any earlier
            ' value stays as it was.
            If Not Session.Item("conn") Is Nothing Then
                sLogin = "1"
                Session.Item("OuterLoginState") = sLogin
            End If
            Me.Page.DataBind()
        End If
    End Sub

End Class
End Namespace
