' On first load, binds the page's data expressions when the resource manager exists, then reports
' message S00272 when the session has no connection.
Namespace ESWeb10.ESWeb10
Public Class insertPic
    Inherits ESBasePage
  

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            If mRm IsNot Nothing Then Me.Page.DataBind()
            If Session.Item("conn") Is Nothing Then
                errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If
        End If
    End Sub

End Class
End Namespace
