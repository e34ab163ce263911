' Runs the login on the first request to the page, after ending any session that is still open.
' The HTTP referrer picks the route. With no referrer, the page shows an error on its own label. A
' referrer with a uid query value is a single sign-on call, allowed only from listed sites. Any
' other referrer must post a user name and password. submit sends the login request through
' ESUserConnRepo, stores the result on thisConn, and then sends the browser on by script. doError
' picks how to show failures from mbLocal, so Page_Load must set mbLocal before it calls submit.
Option Strict Off
Imports ESBasic
Imports ESBasic.Security
Imports System.Drawing
Imports ESBasic.Db
Imports ESBasic.Helper
Imports System.Configuration

Namespace ESWeb10.ESWeb10
    Public Class main_Login
        Inherits ESBasePage

        Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

        Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
        Dim thisstyle As New inc.styleInfo
        ''' <summary>
        ''' True means doError writes to lblStatus; it becomes False as soon as a referrer is
        ''' present.
        ''' </summary>
        Dim mbLocal As Boolean = True
        Dim mbUseLDAP As Boolean = False

#Region "Web 窗体设计器生成的代码 "

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            If IsPostBack = False Then
                ' An existing connection is logged out first, so the new login never reuses the
                ' old session's state.
                If Session("conn") Is Nothing = False Then
                    ESVbPub.logout(Me)
                End If
                If mRm Is Nothing = False Then
                    Me.Page.DataBind()
                End If

                Dim m_Service, m_Db As String

                ' These configured defaults are used as they are on the single sign-on route; only
                ' the form route can override them.
                m_Service = WebPubFunc.GetSettings("Server", "")
                m_Db = WebPubFunc.GetSettings("DB", "")
                Dim sourceUrl As String = ""
                If Request.UrlReferrer Is Nothing = False Then
                    sourceUrl = Request.UrlReferrer.AbsoluteUri
                End If

                If sourceUrl <> "" Then ' 从系统发起登陆连接
                    mbLocal = False

                    If Request.QueryString("uid") Is Nothing = False Then ' 从单点登陆连接发起登陆连接

                        mbUseLDAP = True
                        '登录入口控制只允许特定网站前来登录，权力限制依赖环境网站
                        Dim bHadRight As Boolean = False
                        sourceUrl = publicCls.GetURLBeforeSpecialChar(sourceUrl) ' 将Url中携带的参数部分剥离，方便后续比较。
                        Dim rUrl As String = ConfigurationManager.AppSettings("receivedUrl")
                        ' A missing or empty receivedUrl setting leaves bHadRight False, so every
                        ' single sign-on request is rejected.
                        If rUrl Is Nothing = False AndAlso rUrl.Length > 0 Then
                            ' The setting is split on pipes, so "A|B" gives two entries; the
                            ' stripped referrer must equal one whole entry, ignoring case.
                            Dim arr = rUrl.Split("|")
                            For i As Integer = 0 To UBound(arr)
                                If arr(i).ToString.ToLower = sourceUrl.ToLower Then
                                    bHadRight = True
                                    Exit For
                                End If
                            Next
                        End If
                        If bHadRight = False Then
                            doError(mRm.GetString("S00023") & "来源不正确。" & sourceUrl)
                            Return
                        End If
                        ' Single sign-on passes an empty password to submit.
                        submit(Request.QueryString("uid"), "", m_Service, m_Db)
                    Else
                        If Request.Form("txtUser") Is Nothing OrElse Request.Form("txtUser") = "" Then '从浏览器发出的登陆
                            doError("传入参数不正确。")
                            Return
                        End If

                        ' Server and database form fields replace the defaults only when they are
                        ' non-blank after trimming.
                        If Request.Form("txtServer") Is Nothing = False AndAlso Request.Form("txtServer").Trim <> "" Then
                            m_Service = Request.Form("txtServer").Trim
                        End If
                        If Request.Form("txtDB") Is Nothing = False AndAlso Request.Form("txtDB").Trim <> "" Then
                            m_Db = Request.Form("txtDB").Trim
                        End If
                        submit(Request.Form("txtUser"), Request.Form("txtPwd"), m_Service, m_Db)
                    End If
                Else
                    doError("传入参数不正确。")
                End If

            End If

        End Sub

#End Region

        ''' <summary>
        ''' Builds the login request, gets the connection, and either redirects to the main frameset
        ''' or replacer selection, or opens the password-change window.
        ''' </summary>
        Public Sub submit(ByVal sUid As String, ByVal sPwd As String, Optional ByVal sServer As String = "", Optional ByVal DB As String = "")
            ' An empty user id stops before any connection attempt.
            If sUid = "" Then
                doError(mRm.GetString("S00023") & mRm.GetString("S00022"))
                Return
            End If

            Dim repo As New ESUserConnRepo
            Dim conApp As New CESTypeConnApplyInfo
            Dim conRet As New CESTypeConnRet
            Dim m_ClientInfo As CESTypeConnState

            conApp.AppNo = CESEnum_AppNo.AppNo_SaCon
            conApp.changePwd = False
            conApp.db = DB
            conApp.errTimes = 0
            conApp.hostname = Request.UserHostName
            conApp.ipAddr = publicCls.GetIp(Request.UserHostAddress, conApp.hostname)
            conApp.loginAddtional = ""
            conApp.loginName = sUid
            conApp.loginType = CESEnum_LoginType.LoginType_WebSite
            conApp.mustUpgrade = False
            conApp.newPwd = ""
            conApp.noAuthFromCmd = False
            conApp.openId = ""
            ' The port comes from the Port setting and falls back to 7777.
            conApp.port = WebPubFunc.GetSettings("Port", "7777")
            conApp.pwd = sPwd
            conApp.server = sServer
            conApp.uidMatchedByFp = 0
            conApp.userVerifyLevel = 0
            conApp.verCode = ""
            ' On failure the repository's ErrDescription is appended to the error text, and
            ' nothing is stored on thisConn.
            If repo.GetInitConn(conApp, conRet, m_ClientInfo) = False Then
                doError(mRm.GetString("S00023") & repo.ErrDescription)
                Return
            End If


            m_ClientInfo.isWeb = True


            ' thisConn is filled only after a successful GetInitConn; selectReplacer and later
            ' pages read it.
            thisConn.loginType = CESEnum_LoginType.LoginType_WebSite
            thisConn.loginAppName = (DB)
            thisConn.m_stateForEsCore3 = m_ClientInfo
            thisConn.clnVersion = m_ClientInfo.clientInfo.version
            ' An expired password stores the connection in session so the popped-up change page
            ' has one, and returns before AfterLoginOnUI.
            If conRet.pwdExpired = True Then
                doError(mRm.GetString("S00023") & mRm.GetString("S00289"))
                Session.Contents.Add("conn", thisConn)
                errWindow.innerScript(Me, "window.open('../sa/chgPwd.aspx?exp=1','resetpwd','toolbar=0,location=0,status=0,menubar=0,scrollbars=0,resizable=0,width=400,height=320');", "JavaScript", "chkpwd", False, 1)
                Return
            End If

            Dim sScript As String
            Dim bWorkByReplacer As Boolean

            sScript = "window.top.location.href='frameset.aspx'"
            bWorkByReplacer = False
            ' A checked checkbox posts "on". The replacer page is chosen only if the user also has
            ' agent users; otherwise the flow stays on frameset.
            If Request.Form("chkWorkByReplacer") Is Nothing = False Then
                If Request.Form("chkWorkByReplacer") = "on" Then
                    Dim replacerStr As String = ESVbPub.GetAgentUsers(thisConn)
                    If replacerStr.Length > 0 Then
                        sScript = "window.top.location.href='selectReplacer.aspx'"
                        bWorkByReplacer = True
                    End If
                End If
            End If

            ' The redirect script is registered before AfterLoginOnUI, which receives Not
            ' bWorkByReplacer and the chart folder path with a trailing backslash.
            errWindow.innerScript(Me, sScript, "JavaScript", "showMsgClientScript", False, 0)

            ESVbPub.AfterLoginOnUI(thisConn, Not bWorkByReplacer, Me, Me.Page.Server.MapPath("../chart") & "\")
        End Sub

        ''' <summary>
        ''' An empty message falls back to the S00023 resource text.
        ''' </summary>
        Public Sub doError(Optional ByVal sError As String = "")
            If sError = "" Then
                sError = mRm.GetString("S00023")
            End If

            If Not mbLocal Then
                ' For requests that arrived with a referrer, the error goes through errWindow and
                ' the browser is sent back to the previous page.
                errWindow.errDebug(Me, -1, sError, True)
                errWindow.innerScript(Me, "window.history.back();", "JavaScript", "error", False, 1)
            Else
                lblStatus.Text = sError
            End If
        End Sub

    End Class
End Namespace
