' On the first request, copies the repref and flag query values into the session, defaulting to an
' empty string and "TR", and saves the group filter. rcHead reads these session values.
Namespace ESWeb10.ESWeb10
Partial Public Class Appfunc_rcFrame
    Inherits ESBasePage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Unlike the other pages, this one binds on every request, postbacks included.
        If Not mRm Is Nothing Then Page.DataBind()
        If Not IsPostBack Then

            If Not Request.QueryString("repref") Is Nothing Then
                Session("repref") = Request.QueryString("repref")
            Else
                Session("repref") = ""
            End If

            If Not Request.QueryString("flag") Is Nothing Then
                Session("flag") = Request.QueryString("flag")
            Else
                Session("flag") = "TR"
            End If

            publicCls.SaveGrpFilterToSession(Me, Request)
        End If
    End Sub

End Class
End Namespace
