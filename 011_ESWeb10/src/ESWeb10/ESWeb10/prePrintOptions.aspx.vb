' Binds the page's data expressions on the first request when the resource manager is present.
Namespace ESWeb10.ESWeb10
Public Class prePrintOptions
    Inherits ESBasePage

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack AndAlso Not mRm Is Nothing Then
            Page.DataBind()
        End If
    End Sub

End Class
End Namespace
