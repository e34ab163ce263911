' Displays an error number and message taken from the query string, both HTML-encoded, beside a
' description text from the resources. Line breaks in the message become double HTML breaks.
Option Strict Off
Imports ESBasic
Imports ESBasic.Security
Imports System.Drawing
Imports ESBasic.Db
Imports ESBasic.Helper
Namespace ESWeb10.ESWeb10
    Public Class Main_showError
        Inherits ESBasePage

        Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

        Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
        Protected WithEvents Label1 As System.Web.UI.WebControls.Label
        Protected WithEvents lblNumber As System.Web.UI.WebControls.Label
        Protected WithEvents Label2 As System.Web.UI.WebControls.Label
        Protected WithEvents lblError As System.Web.UI.WebControls.Label
        Protected WithEvents lblDesc As System.Web.UI.WebControls.Label

#Region "Web 窗体设计器生成的代码 "

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            If mRm Is Nothing = False Then
                Me.Page.DataBind()
            End If
            lblNumber.Text = Server.HtmlEncode(Request.QueryString("errNumber"))
            ' Appending "" turns a missing value into an empty string. Encoding runs before
            ' Replace, so the inserted <br> tags reach the page unencoded while the caller's text
            ' stays encoded.
            lblError.Text = Server.HtmlEncode(Request.QueryString("errMessage") & "").ToString().Replace(vbCrLf, "<br><br>")
            lblDesc.Text = mRm.GetString("S00070")
        End Sub

#End Region

    End Class
End Namespace
