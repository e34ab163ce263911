' Lists the current user's shortcuts and opens the one clicked. The ShortCuts string holds two
' comma-separated lists split by "|", paired by index; for example "1,2|Sales,Stock" gives (1,
' Sales) and (2, Stock). A click stores the item's command argument in Session("repref") and
' redirects to the main page with it.
Namespace ESWeb10.ESWeb10
Public Class shortCuts
    Inherits ESBasePage
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents tplList As System.Web.UI.WebControls.DataList
    ''' <summary>
    ''' Set at the start of every load and sent back as the aepUrl parameter of the redirect.
    ''' </summary>
    Dim aepUrl As String
#Region " Web Form Designer 生成的代码 "

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        aepUrl = "../Appfunc/shortCuts.aspx"
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            If Not mRm Is Nothing Then
                Page.DataBind()
            End If
            Exit Sub
        End If
        If Not Me.IsPostBack Then
            If Not mRm Is Nothing Then
                Page.DataBind()
            End If
            InitShortcuts()
        End If
    End Sub
    Private Sub InitShortcuts()
        Dim aSysmenu As New ESUser
        Dim isysmenu As New ESUserRepo
        isysmenu.Connect(thisConn.m_stateForEsCore3, "", "")
        aSysmenu = isysmenu.GetOne(thisConn.m_stateForEsCore3.loginInfo.userId, Nothing, False, True, False, False, Nothing)

        '更新快捷菜单的信息
        If String.IsNullOrEmpty(aSysmenu.ShortCuts) Then
            Exit Sub
        End If
        ' The string must contain "|" and the second list must have at least as many entries as
        ' the first; extra entries in the second list are ignored.
        Dim sdatas() As String = aSysmenu.ShortCuts.Split("|")(0).Split(",")
        Dim sdatat() As String = aSysmenu.ShortCuts.Split("|")(1).Split(",")
        Dim i As Integer
        Dim slist As New List(Of KeyValuePair(Of String, String))
        For i = 0 To sdatas.Length - 1
            slist.Add(New KeyValuePair(Of String, String)(sdatas(i), sdatat(i)))
        Next
        tplList.DataSource = slist
        tplList.DataBind()
    End Sub


#End Region

    Protected Sub tplList_ItemCommand(source As Object, e As System.Web.UI.WebControls.DataListCommandEventArgs) Handles tplList.ItemCommand
        ' 处理项模板中命令源的 Click 事件
        Dim tid As String = e.CommandArgument
        ' The id goes both into the session and into the query string; Redirect ends the response
        ' here.
        Session("repref") = tid
        Response.Redirect(String.Format("~/Appfunc/main.aspx?repref={0}&aepUrl={1}&flag=TRWC&isReadOnly=0&isNew=1", tid, aepUrl))
    End Sub
End Class
End Namespace
