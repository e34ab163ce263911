' Builds the caption that names the signed-in user for the frameset. When the query string carries
' a positive numeric conid, it also switches the session to work on behalf of that user. Page_Load
' fills the public field a and may call AgentLogin, which replaces a with a delegation message. It
' then appends database and application suffixes, stores the caption in thisConn.loginInfoForShow
' and puts thisConn back in Session("conn"). The outerLogin setting is read as letter flags U, D
' and A that steer the caption.
Imports ESBasic
Imports ESBasic.Algorithm
Imports ESCore.Persistent
Namespace ESWeb10.ESWeb10
Public Class Main_FrameSet
    Inherits ESBasePage

    Public a As String = ""

    Protected WithEvents popMuen As System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' 页面加载事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks> 
    ''' 修改记录
    ''' 2013.12.25    外部代理用户登录ESWeb
    ''' </remarks>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            If Not IsPostBack Then

                Dim sOuterLogin As String = WebPubFunc.GetSettings("outerLogin", "").ToString
                ' An empty outerLogin, or one containing U, adds the user's name. The display name
                ' is preferred, and the login name is used when the display name is null or empty.
                If (sOuterLogin = "" Or sOuterLogin.IndexOf("U") >= 0) Then
                    Dim esUserRepo As New ESUserRepo
                    esUserRepo.Connect(thisConn.m_stateForEsCore3)
                    Dim oUser As ESUser = esUserRepo.GetOne(thisConn.m_stateForEsCore3.loginInfo.userId)
                    ' If the logged-in user cannot be loaded, the method returns here. The conid
                    ' switch, the suffixes and the session save are then all skipped, but the
                    ' Finally block still binds the page when mRm exists.
                    If oUser Is Nothing Then
                        Return
                    End If
                    a = PubWeb.rmFunc(mRm.GetString("S00206"), IIf(String.IsNullOrEmpty(oUser.DispName), oUser.Name, oUser.DispName))
                End If

                '收件箱 卡片模式，返回页面后，点未超时，需要会自动登录该用户
                If Not Request.QueryString("conid") Is Nothing Then
                    ' The value must be numeric and above zero before it is passed to AgentLogin
                    ' as a user id. A missing, non-numeric or zero conid leaves the session
                    ' unchanged.
                    If IsNumeric(Request.QueryString("conid")) Then
                        If Request.QueryString("conid") > 0 Then
                            AgentLogin(Request.QueryString("conid"), sOuterLogin)
                        End If
                    End If
                End If

                ' These suffixes run after AgentLogin, so they extend whichever caption is
                ' current. Example: with outerLogin "DA" and a database X, the text gains " [X]"
                ' and then " (" plus loginAppName plus ")".
                If sOuterLogin.IndexOf("D") >= 0 Then
                    a = a + " [" + thisConn.m_stateForEsCore3.db + "]"
                End If

                If sOuterLogin.IndexOf("A") >= 0 Then
                    a = a + " (" + thisConn.loginAppName + ")" '应用系统
                End If
                thisConn.loginInfoForShow = a
                Session.Item("conn") = thisConn

            End If
        Catch oErr As Exception
            errWindow.errDebug(Me, -92, oErr.Message)
        Finally
            If Not mRm Is Nothing Then
                Me.Page.DataBind()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Makes the current session act as user uid. The session store must accept the switch first;
    ''' then the real user's identity moves into the agent fields, and the target's identity and
    ''' admin flags replace it.
    ''' </summary>
    Private Sub AgentLogin(ByVal uid As Integer, Optional ByVal sOuterLogin As String = "")
        Dim sErrToSyslog As String = ""
        Dim oUser As New ESUser
        Dim oUserMgr As New ESUserRepo
        oUserMgr.Connect(thisConn.m_stateForEsCore3)
        oUser = oUserMgr.GetOne(uid)
        If Not oUser Is Nothing Then
            Dim oSessionMgr As New ESSessionRepo
            oSessionMgr.Connect(thisConn.m_stateForEsCore3)
            ' If OnBehalf fails, the error is reported and nothing in loginInfo or thisConn is
            ' changed.
            If oSessionMgr.OnBehalf(thisConn.m_stateForEsCore3.loginInfo.sesId, uid) = False Then
                errWindow.errDebug(Me, oSessionMgr.ErrNumber, oSessionMgr.ErrDescription)
                Return
            End If

            ' The agent fields must be copied before the user fields are overwritten. If the order
            ' were reversed, the agent fields would record the target's identity instead of the
            ' real user's.
            thisConn.m_stateForEsCore3.loginInfo.agentId = thisConn.m_stateForEsCore3.loginInfo.userId
            thisConn.m_stateForEsCore3.loginInfo.agentLogin = thisConn.m_stateForEsCore3.loginInfo.userLogin
            thisConn.m_stateForEsCore3.loginInfo.agentName = thisConn.m_stateForEsCore3.loginInfo.userName

            thisConn.m_stateForEsCore3.loginInfo.userId = oUser.Id
            thisConn.m_stateForEsCore3.loginInfo.userLogin = oUser.Login
            thisConn.m_stateForEsCore3.loginInfo.userName = oUser.Name

            thisConn.m_stateForEsCore3.loginInfo.workAsAgent = True
            thisConn.m_stateForEsCore3.loginInfo.isAdmin = oUser.IsAdministrator
            thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin = oUser.IsDeptAdmin
            thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin = oUser.IsProcAdmin
            thisConn.m_stateForEsCore3.loginInfo.isAuthAdmin = oUser.IsAuthAdmin
            thisConn.m_stateForEsCore3.loginInfo.isDesigner = oUser.IsDesigner

            ' replacerId and replacerName come from the agent fields just filled, so they name the
            ' real user. head.aspx hides several menu entries while workByReplacer is True.
            thisConn.workByReplacer = True
            thisConn.replacerId = thisConn.m_stateForEsCore3.loginInfo.agentId
            thisConn.replacerName = thisConn.m_stateForEsCore3.loginInfo.agentName

            sErrToSyslog = PubWeb.rmFunc(mRm.GetString("S00501"), thisConn.replacerName, thisConn.m_stateForEsCore3.loginInfo.userName)
            Session.Item("conn") = thisConn

            a = PubWeb.rmFunc(mRm.GetString("S00504"), thisConn.replacerName, thisConn.m_stateForEsCore3.loginInfo.userName)
            If sOuterLogin.IndexOf("D") >= 0 Or sOuterLogin.IndexOf("A") >= 0 Then
                a += mRm.GetString("S00206").Replace("@", "")
            End If

        Else
            If Not Session.Item("conn") Is Nothing Then
                sErrToSyslog = mRm.GetString("S00020")
            End If
        End If

        ' Both the success message and the unknown-user message reach AddLog, because any
        ' non-empty sErrToSyslog is logged.
        If sErrToSyslog <> "" Then
            AddLog(thisConn, mRm.GetString("S00290") & " - " & mRm.GetString("S00020"), sErrToSyslog)
        End If
        oUser = Nothing

    End Sub

End Class
End Namespace
