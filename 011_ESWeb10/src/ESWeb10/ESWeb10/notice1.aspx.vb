' Shows one notice, or hands a record notice over to main.aspx. The server comes from settings,
' with a registry fallback, and thisConn is rebuilt only when its server or database differ from
' the query. The notice repository connects through the existing state, or through a temporary
' pre-login connection that must be closed on every exit path. An id alone renders the title, date
' and body. An rcId stores the server and database in the session and transfers.
Namespace ESWeb10.ESWeb10
Partial Class notice1
    Inherits ESBasePage

    ''' <summary>
    ''' Content counts as HTML only when it starts with this tag, ignoring case.
    ''' </summary>
    Const sHTMLTag As String = "<html>"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' DataBind runs on every request, including postbacks. The rest runs only on the first
        ' load.
        Page.DataBind()
        If IsPostBack = False Then

            Dim sNoticeId, sRcId As String
            sNoticeId = Request.QueryString("id")
            If sNoticeId Is Nothing Then
                sNoticeId = ""
            End If
            sRcId = Request.QueryString("rcId")
            If sRcId Is Nothing Then
                sRcId = ""
            End If

            Dim sDB As String
            sDB = Request.QueryString("DB")
            If sDB Is Nothing Then
                sDB = ""
            End If

            ' Stops when both the notice id and the record id are empty.
            If (sNoticeId Is Nothing OrElse sNoticeId.Length = 0) And (sRcId Is Nothing OrElse sRcId.Length = 0) Then
                Return
            End If

            Dim sSvr As String
            sSvr = WebPubFunc.GetSettings("Server", "")
            If (sSvr = "") Then
                Try
                    Dim regkey As Microsoft.Win32.RegistryKey
                    ' Registry errors are reported but execution continues, so an unresolved
                    ' server still ends at the empty check below.
                    regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Cynoren\Excel Server", False)
                    If (regkey IsNot Nothing) Then
                        sSvr = regkey.GetValue("DBServer")
                        regkey.Close()
                    End If
                    regkey = Nothing
                Catch ex As Exception
                    errWindow.errDebug(Me, -121, ex.Message, True)
                End Try
            End If
            If sSvr = String.Empty Then
                Return
            End If
            If thisConn.m_stateForEsCore3.server <> sSvr OrElse thisConn.m_stateForEsCore3.db <> sDB Then
                ESVbPub.GetThisConn(thisConn, sSvr, WebPubFunc.GetSettings("Port", "7777"), sDB)
            End If

            'REM Set the Path
            Dim sChartDir As String
            ' The chart folder becomes the work directory only when none is set yet.
            sChartDir = Page.Server.MapPath("~") + "\chart" + "\"
            If Not My.Computer.FileSystem.DirectoryExists(sChartDir) Then
                My.Computer.FileSystem.CreateDirectory(sChartDir)
            End If
            If [String].IsNullOrEmpty(thisConn.m_stateForEsCore3.loginInfo.workDir) Then
                thisConn.m_stateForEsCore3.loginInfo.workDir = sChartDir
            End If


            If sRcId.Length > 0 Then
                If thisConn.localDba Is Nothing Then localDB.NewDB(thisConn, "", False)
            End If


            Dim oRcdItem As New ESNotice
            Dim oRcdSet As New ESNoticeRepo
            Dim bLogin As Boolean
            Dim stateBL As CESTypeConnState


            ' bLogin marks that a pre-login connection was opened. Each exit below closes it when
            ' bLogin is set.
            If thisConn.m_stateForEsCore3.isLocal <> 0 Then
                oRcdSet.Connect(thisConn.m_stateForEsCore3, "", "")
            Else
                stateBL = DBHelper.GetConnBeforeLogin(sSvr, WebPubFunc.GetSettings("Port", 7777), sDB, "")
                oRcdSet.Connect(stateBL, "", "")
                bLogin = True
            End If

            If sNoticeId.Length > 0 And sRcId.Length = 0 Then
                oRcdItem = oRcdSet.GetOne(sNoticeId)
                If oRcdItem Is Nothing Then
                    If bLogin Then DBHelper.CloseConnBeforeLogin(stateBL)
                    Return
                End If
                ' A negative ValidDates value hides the notice, leaving the page blank.
                If oRcdItem.ValidDates < 0 Then
                    If bLogin Then DBHelper.CloseConnBeforeLogin(stateBL)
                    Return
                End If

                lblTitle.Text = Server.HtmlEncode(oRcdItem.Title)
                lblSend_Date.Text = oRcdItem.CreTime.Date
                Dim sHTML As String = oRcdItem.Content
                ' HTML content goes through checkHtmlContent. Other text is escaped with line
                ' breaks and spaces kept, so "a<b c" becomes "a&lt;b&nbspc".
                If sHTML.Length >= sHTMLTag.Length Then
                    If (String.Compare(sHTML.Substring(0, 6), sHTMLTag, True) = 0) Then
                        lblBody.Text = publicCls.checkHtmlContent(sHTML)
                    Else
                        lblBody.Text = oRcdItem.Content.Replace("<", "&lt;").Replace(">", "&gt;").Replace(vbCrLf, "<br>").Replace(" ", "&nbsp")
                    End If
                Else
                    lblBody.Text = oRcdItem.Content.Replace("<", "&lt;").Replace(">", "&gt;").Replace(vbCrLf, "<br>").Replace(" ", "&nbsp")
                End If

            Else
                'REM No Login Staff
                Session("notice") = sSvr & "," & sDB
                thisConn.m_stateForEsCore3.server = sSvr
                thisConn.m_stateForEsCore3.db = sDB
                Session("conn") = thisConn
                ' The connection is closed before Server.Transfer because the transfer ends this
                ' request and the code after it never runs.
                If bLogin Then DBHelper.CloseConnBeforeLogin(stateBL)
                Server.Transfer(String.Format("main.aspx?repref=&rcId={0}&flag=R&isReadOnly=1", sRcId))
            End If
            If bLogin Then
                DBHelper.CloseConnBeforeLogin(stateBL)
            End If
        End If
    End Sub
End Class
End Namespace
