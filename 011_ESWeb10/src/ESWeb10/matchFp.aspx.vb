' Page whose load handler is empty, so its code-behind does nothing.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Namespace ESWeb10
Public Class matchFp
    Inherits System.Web.UI.Page
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
End Namespace
