' Builds a list of notice links for a server and application named in the query. The server must
' match the configured Server setting. Notices are read through a temporary connection that is
' closed even when reading fails, then rendered as an HTML table linking to notice1.aspx.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Namespace ESWeb10.ESWeb10
Partial Class Appfunc_noticeList
    Inherits ESBasePage

    Protected Sub Page_Load1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Page.DataBind()

        If IsPostBack = False Then
            Dim sSvr As String
            Dim sApp As String

            sSvr = Request.QueryString("svr")
            sApp = Request.QueryString("app")
            ' The server must be non-empty and accepted by f_itemExists against the configured
            ' Server setting. Otherwise nothing is shown.
            If sSvr = String.Empty OrElse Not f_itemExists(sSvr, WebPubFunc.GetSettings("Server", "")) Then
                Return
            End If
            If sApp = String.Empty Then
                Return
            End If

            initNoticeList(sSvr, sApp)
        End If
    End Sub

    Private Sub initNoticeList(ByVal sSvr As String, ByVal app As String)

        Dim s As System.Text.StringBuilder = New System.Text.StringBuilder
        Dim i As Integer
        Dim nCount As Integer
        Dim notice As ESNotice
        Dim l As ESNoticeList

        Dim sNoticeId, sRcId, sDB, sCreTime, sTitle As String

        '得到连接信息
        Dim tmpconn As connInfo
        tmpconn = New connInfo
        ESVbPub.GetThisConn(tmpconn, sSvr, WebPubFunc.GetSettings("Port", "7777"), app)

        Dim oRcdSet As New ESNoticeRepo
        Dim bLogin As Boolean
        Dim stateBL As CESTypeConnState

        ' The pre-login connection is closed in the Finally block, even if GetAll throws.
        If tmpconn.m_stateForEsCore3.isLocal <> 0 Then
            tmpconn.m_stateForEsCore3.db = app
            oRcdSet.Connect(tmpconn.m_stateForEsCore3, "", "")
        Else
            stateBL = DBHelper.GetConnBeforeLogin(sSvr, WebPubFunc.GetSettings("Port", 7777), app, "")
            oRcdSet.Connect(stateBL, "", "")
            bLogin = True
        End If

        Try
            l = oRcdSet.GetAll(1, -1, "")
        Finally
            If bLogin Then
                DBHelper.CloseConnBeforeLogin(stateBL)
            End If
        End Try

        If l Is Nothing Then
            Return
        End If

        nCount = l.Count
        If nCount = 0 Then
            Return
        End If

        s.Append("<table>")
        For i = 0 To nCount - 1
            notice = l.Item(i)
            ' Ids are URL-encoded and then HTML-encoded so they stay valid inside the
            ' single-quoted href.
            sNoticeId = Server.HtmlEncode(Server.UrlEncode(CStr(notice.Id)))
            sRcId = Server.HtmlEncode(Server.UrlEncode(CStr(notice.RcId)))
            sDB = Server.HtmlEncode(Server.UrlEncode(CStr(notice.DB)))
            ' Titles are cut to 50 characters before encoding. An empty title gets a non-breaking
            ' space so its row still renders.
            sTitle = Server.HtmlEncode(Left(notice.Title, 50))
            sCreTime = notice.CreTime.Date
            If (sTitle.Length = 0) Then sTitle = "&nbsp;"
            s.Append(String.Format("<tr><td  height='10' class='topiccontent'><h4>({4})&nbsp;·<a href='../Appfunc/notice1.aspx?id={0}&rcid={1}&DB={2}' target=_blank>{3}</a></h4></td>", sNoticeId, sRcId, sDB, sTitle, sCreTime))
        Next
        ' Hides the default panel and shows the list only when at least one notice exists.
        pnlNoticeList.Visible = False
        s.Append("</table>")

        lblNotice.Text = s.ToString
        pList.Visible = True

    End Sub
End Class
End Namespace
