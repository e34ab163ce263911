' Opens the data collection page only when the session has a connection that does not work by
' replacer, and stores the query value v in a hidden field for the page.
Imports System.Web.UI

Namespace ESWeb10.ESWeb10
''' <summary>
''' 数据采集
''' </summary>
''' <remarks></remarks>
Partial Public Class frmSchedule
    Inherits ESBasePage

#Region "--新加内容"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Page.DataBind()
        ' When there is no session connection or it works by replacer, errWindow shows the message
        ' and nothing else loads.
        If Session("conn") Is Nothing OrElse thisConn.workByReplacer Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Exit Sub
        End If
        If Not Page.IsPostBack Then

            Dim IDtemp As String = Request.QueryString("v")
            If IDtemp Is Nothing OrElse IDtemp = "" Then
                Exit Sub
            End If

            ' The value is written only on the first load; ViewState keeps it for postbacks.
            Me.hidV.Value = IDtemp

        End If

    End Sub

#End Region

End Class
End Namespace
