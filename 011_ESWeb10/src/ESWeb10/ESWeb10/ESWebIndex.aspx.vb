' Drives the login page. On first load it ends any existing session and fills the server, database
' and user fields from settings, saved cookies, request values and the query string. It then
' probes the target database before login to decide whether the self-registration element "re" and
' the notice list appear, and wires client scripts for the optional verification code. On submit,
' btnSubmit_ServerClick gathers the inputs, including optional CA data and a fingerprint-matched
' id, and calls submit. submit asks ESUserConnRepo for a connection and handles the SMS,
' fingerprint, expired-password and failure outcomes, then checks for a forced password change and
' optional OTP before redirecting and saving cookies. ViewState keys bCanSelfReq and HasCALogin
' carry state from load to postback.
Imports ESCore
Imports ESBase.Util
Imports DBCommon
Imports JQ
Imports System.Web.UI.HtmlControls
Imports ESWeb10.Resources
Namespace ESWeb10.ESWeb10
Partial Class index
    Inherits ESBasePage
#Region "定义变量"
    ''' <summary>
    ''' nShow (0) is also used as the index of the first comma-separated field of verifyCodeAtLogin,
    ''' and yShow (1) as the flag that shows the verification panel.
    ''' </summary>
    Private Enum vfshowList As Integer
        nShow = 0
        yShow = 1
    End Enum
    ''' <summary>
    ''' While True, doError writes the message into lblStatus instead of calling errDebug and
    ''' sending the browser back.
    ''' </summary>
    Private mbLocal As Boolean = True
    Public sShowInfo As String = String.Empty
    ''' <summary>
    ''' submit treats a return of 0 as success and shows any other value inside the error message;
    ''' the third argument is the bin directory path.
    ''' </summary>
    Private Declare Function OtpAuth Lib "ESOtpAuth.dll" (ByRef uid As String, ByRef pwd As String, Optional ByRef cfgFillFullPath As String = "") As Int16

    ''' <summary>
    ''' Shared, so it is read once and used by every request. Character 1 = "1" enables cookie
    ''' restore and save; characters 2 (user name) and 3 (database) each count as on when "1" or
    ''' absent. For example, "10" restores server and database but not the user name.
    ''' </summary>
    Private Shared saveLogin As Object = WebPubFunc.GetSettings("saveLogin", "0")

#End Region

#Region "Page_Load"
    Public mLogoVersion As String = ""
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load


        ' Assigned on every request before Page.DataBind runs below, so binding expressions see
        ' this value.
        mLogoVersion = "_2019"




        ' Binding runs only when mRm is set.
        If Not (mRm Is Nothing) Then
            Page.DataBind()
        End If

        'Put user code to initialize the page here
        If Not IsPostBack Then
            ' Any connection left in the session is logged out and the session abandoned, so the
            ' login page always starts without a prior login.
            If Not Session("conn") Is Nothing Then
                ESVbPub.logout(Me)
            End If

            Session.Abandon()

            ' The ESWebOTP cookie remembers the OTP checkbox. If that cookie is absent, the
            ' checkbox and text box keep their markup defaults.
            If WebPubFunc.GetSettings("useOtpAuth", "0") = "1" Then
                pnlUseOtpAuth.Visible = True
                If Not Request.Cookies("ESWebOTP") Is Nothing Then
                    If Request.Cookies("ESWebOTP")("OtpAuth") <> Nothing AndAlso Request.Cookies("ESWebOTP")("OtpAuth") = "1" Then
                        chkOtpAuth.Checked = True
                        txtOtpAuth.Style("display") = ""
                    Else
                        chkOtpAuth.Checked = False
                        txtOtpAuth.Style("display") = "none"
                    End If
                End If
            Else
                pnlUseOtpAuth.Visible = False
                chkOtpAuth.Checked = False
                txtOtpAuth.Style("display") = "none"
            End If

            ' Rows are hidden only when the setting is "0"; the default "1" keeps them visible.
            If WebPubFunc.GetSettings("ShowServer", "1") = "0" Then
                publicCls.HideTr(trDBServer)
                publicCls.HideTr(trDBServer1)
            End If
            If WebPubFunc.GetSettings("ShowDB", "1") = "0" Then
                publicCls.HideTr(trDB)
                publicCls.HideTr(trDB1)
            End If

            ' Server may hold several names separated by commas. The full value goes to
            ' hidServerName, while the text box gets only the part before the first comma, e.g.
            ' "srvA,srvB" -> "srvA"; a leading comma (i = 0) leaves the value unchanged.
            Dim sServer As String = WebPubFunc.GetSettings("Server", "")
            Dim db As String = WebPubFunc.GetSettings("DB", "")
            Dim iPort As Integer = WebPubFunc.GetSettings("Port", 7777)
            hidServerName.Value = sServer
            Dim i As Integer = sServer.IndexOf(",")
            If i > 0 Then
                sServer = sServer.Substring(0, i)
            End If
            txtServerName.Text = sServer
            Me.txtDB.Text = db


            ' Later sources override earlier ones: settings, then cookies, then the
            ' "db"/"loginName" request values, then the s/d/u/p query string further down.
            If Left(saveLogin, 1) = "1" Then
                If Mid(saveLogin, 2, 1) = String.Empty Or Mid(saveLogin, 2, 1) = "1" Then
                    If Not Request.Cookies("ESWeb") Is Nothing Then
                        If Not Request.Cookies("ESWeb")("userName") Is Nothing Then
                            If Request.Cookies("ESWeb")("userName") <> "" Then txtUid.Text = Server.UrlDecode(Request.Cookies("ESWeb")("userName"))
                        End If
                    End If
                End If
                If Mid(saveLogin, 3, 1) = String.Empty Or Mid(saveLogin, 3, 1) = "1" Then
                    If Not Request.Cookies("ESWebdb") Is Nothing Then
                        If Not Request.Cookies("ESWebdb")("db") Is Nothing Then
                            If Request.Cookies("ESWebdb")("db") <> "" Then txtDB.Text = Server.UrlDecode(Request.Cookies("ESWebdb")("db"))
                        End If
                    End If
                End If
                ' The server cookie has no per-field flag. Restoring it also updates sServer, so
                ' the pre-login probe below targets the remembered server.
                If Not Request.Cookies("ESWebserver") Is Nothing Then
                    If Not Request.Cookies("ESWebserver")("server") Is Nothing Then
                        If Request.Cookies("ESWebserver")("server") <> "" Then
                            txtServerName.Text = Server.UrlDecode(Request.Cookies("ESWebserver")("server"))
                            sServer = txtServerName.Text
                        End If
                    End If
                End If
                ' cookie保存登录数据
            End If

            Dim s As String
            ' Request values are URL-decoded and replace whatever the cookies supplied.
            s = CType(WebPubFunc.GetRequest(Request, "db", ""), String)
            If Not String.IsNullOrEmpty(s) Then
                Me.txtDB.Text = Server.UrlDecode(s)
            End If

            s = CType(WebPubFunc.GetRequest(Request, "loginName", ""), String)
            If Not String.IsNullOrEmpty(s) Then
                Me.txtUid.Text = Server.UrlDecode(s)
            End If

            ' Runs only when a server is known. It opens a pre-login connection, reads
            ' RegUserEnabled from ESHome and stores it in ViewState("bCanSelfReq") for doError and
            ' Valid, then shows or hides "re". Exceptions are swallowed so the page still renders,
            ' and Finally closes the pre-login connection on both paths.
            If sServer <> "" Then
                Try
                    Dim sDb As String
                    sDb = txtDB.Text
                    ' GetThisConn fills thisConn. initNoticeList (isLocal check) and
                    ' ShowVersionInfo later read it.
                    GetThisConn(thisConn, txtServerName.Text, CType(iPort, String), sDb)
                    Dim hm As New ESHomeRepo
                    hm.Connect(thisConn.m_stateForEsCore3, "", "")
                    Dim oh As ESHome
                    oh = hm.GetOne(True)
                    Dim bRegUserEnabled As Boolean = oh.RegUserEnabled
                    ViewState("bCanSelfReq") = bRegUserEnabled
                    Dim strinnerScript As String = ""
                    If bRegUserEnabled Then
                        strinnerScript = "document.getElementById(""re"").style.display='inline'"
                    Else
                        strinnerScript = "document.getElementById(""re"").style.display='none'"
                    End If
                    innerScript(Me, strinnerScript, "JavaScript", "showMsgClientScript", False, 1)

                Catch ex As Exception
                Finally
                    DBHelper.CloseConnBeforeLogin(thisConn.m_stateForEsCore3)
                End Try
            End If
            ' Only a first comma field of "1" shows the verification panel, e.g. "1,0" shows it
            ' and "0,1" hides it. A non-numeric first field makes CInt throw, and the Catch falls
            ' back to nShow.
            Dim iVfshowList As Integer = 0
            Try
                Dim sVerifyCodeAtLogin As String = WebPubFunc.GetSettings("verifyCodeAtLogin", "")
                If sVerifyCodeAtLogin <> Nothing OrElse sVerifyCodeAtLogin <> "" Then
                    Dim sList As String() = sVerifyCodeAtLogin.Split(",")
                    If CInt(sList(vfshowList.nShow)) = 1 Then
                        iVfshowList = vfshowList.yShow
                    End If
                End If
            Catch
                iVfshowList = vfshowList.nShow
            End Try

#Region "优化增加短信验证码+密码登陆"
            ' With the panel shown, both the button and Enter run the page validators and then
            ' onCheckVfCode before posting back. The button hides itself after validation so it
            ' cannot be clicked twice; Enter in either box posts back as btnSubmit.
            If iVfshowList = vfshowList.yShow Then
                pnlVerifyCode.Visible = True
                Me.btnSubmit.Attributes.Add("onclick", "javascript:{if (typeof(Page_ClientValidate) != 'function' ||  Page_ClientValidate()) {if (!onCheckVfCode()){ return false;};this.style.visibility = 'hidden'}}")
                Me.txtUid.Attributes.Add("onkeydown", "if(event.keyCode==13){if (typeof(Page_ClientValidate) != 'function' ||  Page_ClientValidate()){if (!onCheckVfCode()){ return false;}else{ __doPostBack('btnSubmit','');}}}")
                Me.txtPwd.Attributes.Add("onkeydown", "if(event.keyCode==13){if (typeof(Page_ClientValidate) != 'function' ||  Page_ClientValidate()) {if (!onCheckVfCode()){ return false;}else{ __doPostBack('btnSubmit','');}}}")

            Else
                pnlVerifyCode.Visible = False
                Me.btnSubmit.Attributes.Add("onclick", "javascript:{if (typeof(Page_ClientValidate) != 'function' ||  Page_ClientValidate()) {this.style.visibility = 'hidden'}} ")
                Me.txtUid.Attributes.Add("onkeydown", "if(event.keyCode==13){if (typeof(Page_ClientValidate) != 'function' ||  Page_ClientValidate()) {__doPostBack('btnSubmit','')}}")
                Me.txtPwd.Attributes.Add("onkeydown", "if(event.keyCode==13){if (typeof(Page_ClientValidate) != 'function' ||  Page_ClientValidate()) {__doPostBack('btnSubmit','')}}")
            End If
#End Region
            ' Called after the server and database fields are final, so notices come from the same
            ' database the user will log into.
            initNoticeList()
            Dim v As Boolean = True
            If WebPubFunc.GetSettings("showNews", "0") = "0" Then
                v = False
            End If
            If v Then
                ' The client function showMIndex runs unless showNews is "0".
                innerScript(Me, "showMIndex();", "JavaScript", "showNews", False, 1)
            End If

            '可以查看被代理人数据时进行的处理，放在最后一步
            trChkWorkByReplacer.Visible = False
            ' The replacer row stays hidden unless canWorkByReplacer is "1". Its checkbox decides
            ' in submit whether agent users are examined.
            If WebPubFunc.GetSettings("canWorkByReplacer", "0") = "1" Then
                trChkWorkByReplacer.Visible = True
            End If

        Else
            ' On postback the OTP box visibility follows the posted checkbox state.
            If chkOtpAuth.Checked Then
                txtOtpAuth.Style("display") = ""
            Else
                txtOtpAuth.Style("display") = "none"
            End If

        End If

        ' The user-id validator is off when fingerprint login is supported, matching submit, which
        ' allows an empty uid only in that case.
        Me.rfvUid.Enabled = Not AppSettings.SupportLoginWithFp()

        ' This block runs on postbacks too, and Load precedes the click event. So non-empty
        ' s/d/u/p values in the URL replace the typed fields before btnSubmit_ServerClick reads
        ' them.
        If Request.QueryString("s") <> "" Then
            txtServerName.Text = Request.QueryString("s")
        End If
        If Request.QueryString("d") <> "" Then
            txtDB.Text = Request.QueryString("d")
        End If
        If Request.QueryString("u") <> "" Then
            txtUid.Text = Request.QueryString("u")
        End If
        If Request.QueryString("p") <> "" Then
            txtPwd.Text = Request.QueryString("p")
        End If
        ' thisConn here has only been set up if the pre-login probe ran.
        If WebPubFunc.GetSettings("showVersion", "1") = "1" Then
            sShowInfo = publicCls.ShowVersionInfo(thisConn, mRm, m_sTitle)
        End If

        '验证CA功能是否可用
        LoadWebAddtionalConfigXml()

    End Sub

    ''' <summary>
    ''' HasCALogin is reset to False on every load. It becomes True only when CACheck.Load succeeds,
    ''' after the CA script has been linked; the submit handler reads it.
    ''' </summary>
    Private Sub LoadWebAddtionalConfigXml()
        ViewState("HasCALogin") = False

        Dim objCA As CACheck
        objCA = New CACheck()
        If objCA.Load(Page.Server, False) = False Then
            Exit Sub
        End If
        WebPubFunc.LinkJs(Page, objCA.JsFilePath)

        ViewState("HasCALogin") = True
    End Sub

#End Region

#Region "按钮事件"
    ''' <summary>
    ''' Reads the fields, adds CA input only when HasCALogin is set and the hidden txtAdditionalInfo
    ''' exists, and passes everything to submit. Any exception ends in doError, with a prior logout
    ''' when a session id was already assigned.
    ''' </summary>
    Protected Sub btnSubmit_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.ServerClick
        Dim sUid As String = txtUid.Text
        Dim sPwd As String = txtPwd.Text
        Dim sOtpAuth As String = txtOtpAuth.Text

        Dim sVerCode As String

        sVerCode = txtSmsVerCode.Text
        Try

            Dim loginAddtional As String = ""

            If Not ViewState("HasCALogin") Is Nothing AndAlso ViewState("HasCALogin") = True Then
                Dim txtAdditionalInfo As HtmlInputHidden = form1.FindControl("txtAdditionalInfo")

                If Not txtAdditionalInfo Is Nothing Then
                    Dim objCACheck As CACheck = New CACheck()
                    loginAddtional = objCACheck.GetAddtionalInput(txtAdditionalInfo.Value)
                End If
            End If

            Dim nUidMatchedByFp As Integer = 0
            ' A numeric value such as "12" becomes 12; an empty or non-numeric value stays 0.
            If IsNumeric(txtUidMatchedByFp.Value) Then
                nUidMatchedByFp = CType(txtUidMatchedByFp.Value, Integer)
            End If

            submit(sUid, sPwd, txtServerName.Text, txtDB.Text, sOtpAuth, nUidMatchedByFp, loginAddtional, sVerCode)
        Catch ex As Exception
            If thisConn.m_stateForEsCore3.loginInfo.sesId <> "" Then
                EsWebCore.logout(Session)
            End If
            doError(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Builds a CESTypeConnApplyInfo, calls GetInitConn and branches on the result. On success it
    ''' stores the connection in Session("conn"), runs the forced-password and OTP checks, picks the
    ''' redirect target and saves cookies.
    ''' </summary>
    Private Sub submit(ByVal sUid As String, ByVal sPwd As String, Optional ByVal sServer As String = "", Optional ByVal DB As String = "", Optional ByVal sOtpPwd As String = "", Optional ByVal uidMatchedByFp As Long = 0, Optional ByVal loginAddtional As String = "", Optional ByVal smsVerCode As String = "")
        ' An empty uid is let through only when fingerprint login is supported, so the server can
        ' answer with ELR_NeedMatchFp.
        If Not AppSettings.SupportLoginWithFp() AndAlso sUid = "" Then
            doError(res.S00023 & res.S00022)
            Exit Sub
        End If
        Dim sVer As String = GetReg("version")
#Region "生成thisConn"
        ' A missing session value converts to 0.
        Dim iErrNubmer As Integer = Session("iErrPwdTimes")
        Dim isSuccess As Boolean
        Dim eLoginErrResult As CESEnum_LoginErrResult
        Dim strErrorInfo As String
        Dim sFpTemplates As String
        Dim sFpUserIds As String
        Dim ohm As ESUserConnRepo
        ohm = New ESUserConnRepo()
        Dim loginInfo As New CESTypeConnApplyInfo
        Dim ret As New CESTypeConnRet
        Dim oSt As New CESTypeConnState
        loginInfo.AppNo = CESEnum_AppNo.ES_AppNo_Web
        loginInfo.changePwd = False
        loginInfo.db = DB
        loginInfo.errTimes = 0
        loginInfo.hostname = Request.UserHostName
        loginInfo.ipAddr = publicCls.GetIp(Request.UserHostAddress, loginInfo.hostname)
        loginInfo.loginAddtional = loginAddtional
        loginInfo.loginName = sUid
        loginInfo.loginType = CESEnum_LoginType.ES_LoginType_LoginName
        loginInfo.mustUpgrade = False
        loginInfo.newPwd = ""
        loginInfo.noAuthFromCmd = False
        loginInfo.openId = ""
        ' The port comes from the same setting as the probe, here with a string default.
        loginInfo.port = WebPubFunc.GetSettings("Port", "7777")
        loginInfo.pwd = sPwd
        loginInfo.server = sServer
        loginInfo.uidMatchedByFp = uidMatchedByFp
        loginInfo.userVerifyLevel = 0
        loginInfo.verCode = smsVerCode
        ' GetInitConn reports success and fills ret and oSt. oSt is marked as web only after the
        ' call.
        isSuccess = ohm.GetInitConn(loginInfo, ret, oSt)
        oSt.isWeb = True
        eLoginErrResult = ret.loginErrResult
        strErrorInfo = ohm.ErrDescription
#End Region
        ' Failure branches are tested in order: error 24607, the three SMS states, fingerprint
        ' matching, expired password, then everything else. Only the last branch counts toward
        ' iErrPwdTimes.
        If Not isSuccess Then
            If ohm.ErrNumber = 24607 Then
                doError(strErrorInfo)
                Exit Sub

            ElseIf eLoginErrResult = CESEnum_LoginErrResult.ELR_NeedInputSmsCode OrElse eLoginErrResult = CESEnum_LoginErrResult.ELR_NeedCheckSmsCode OrElse eLoginErrResult = CESEnum_LoginErrResult.ELR_SmsCodeInvalid Then
                ' Shows the SMS row. The first prompt (NeedInputSmsCode) clears the status, while
                ' check or invalid states show the error.
                Me.trSmsVerCode.Visible = True
                Me.rtfSmsVerCode.Enabled = True
                Me.rtfSmsVerCode.Style.Clear()
                Me.rtfSmsVerCode.Style.Add("display", "block")
                If eLoginErrResult = CESEnum_LoginErrResult.ELR_NeedInputSmsCode Then
                    lblStatus.Text = ""
                Else
                    doError(strErrorInfo)
                End If
                ' Script puts the typed password back into txtPwd, so the user only adds the code.
                ' JavaScriptStringEncode keeps quotes in the password from ending the string
                ' literal.
                Dim instrer As String = "jQuery('#txtPwd').val('" & System.Web.HttpUtility.JavaScriptStringEncode(txtPwd.Text) & "');"
                instrer = instrer & "jQuery('#rtfSmsVerCode').css('visibility', 'visible');"
                innerScript(Me, instrer, "JavaScript", "inputSmsVercode", False, 1)
                Exit Sub
            ElseIf eLoginErrResult = CESEnum_LoginErrResult.ELR_NeedMatchFp Then
                doError(strErrorInfo)


                ' Declares the two client variables, then opens the fingerprint window; Return
                ' ends without counting an error.
                Dim sFpScript As String = "var sFpTemplates = '" + sFpTemplates + "';"
                sFpScript += "var sFpUserIds = '" + sFpUserIds + "';"
                sFpScript += "OpenFpWindow();"

                innerScript(Me, sFpScript, "JavaScript", "matchFp", False, 1)
                Return
            ElseIf ret.pwdExpired Then
                txtPwd.Text = ""
                doError(res.S00023 + res.S00289)
                ' The returned state is stored in the session so chgPwd.aspx (exp=1) can work with
                ' it. The login name is URL-encoded and then JavaScript-encoded for the script
                ' literal.
                thisConn.m_stateForEsCore3 = oSt
                thisConn.m_stateForEsCore3.db = DB
                Session("conn") = thisConn
                innerScript(Me, "window.open('sa/chgPwd.aspx?exp=1&login=" + System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(txtUid.Text)) + "','resetpwd','toolbar=0,location=0,status=0,menubar=0,scrollbars=0,resizable=0,width=400,height=320');", "JavaScript", "chkpwd", False, 1)
                Exit Sub

            Else
                ' Only generic failures increment the session error counter.
                iErrNubmer = iErrNubmer + 1
                Session("iErrPwdTimes") = iErrNubmer
                doError(strErrorInfo)
                Exit Sub
            End If
        End If
        ' Session("conn") is set before the user checks, so a later exception reaches the handler
        ' with a session id and triggers logout.
        thisConn.m_stateForEsCore3 = oSt
        Session("conn") = thisConn
        Dim ohu As ESUserRepo
        ohu = New ESUserRepo()
        ohu.Connect(oSt, "", "")
        Dim mustChangePwd As Boolean = False
        ' Failures are raised as errors carrying the repository's number and text; the click
        ' handler catches them.
        If Not ohu.CheckMustChgPwd(oSt.loginInfo.userId, mustChangePwd) Then
            Err.Raise(ohu.ErrNumber, , ohu.ErrDescription)
        End If
        ' A forced change ends the server session, then alerts and opens chgPwd.aspx with exp=2
        ' plus the server and database names.
        If mustChangePwd = True Then
            txtPwd.Text = ""
            Session("conn") = thisConn
            TerminateSession(thisConn)
            innerScript(Me, "alert('" & mRm.GetString("S52461") & "');window.open('sa/chgPwd.aspx?exp=2&login=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(txtUid.Text)) & "&serverName=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(txtServerName.Text)) & "&dbName=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(txtDB.Text)) & "','resetpwd','toolbar=0,location=0,status=0,menubar=0,scrollbars=0,resizable=0,width=400,height=320');", "JavaScript", "chkpwd", False, 1)
            Exit Sub
        End If
        If Not ohu.SetLoginTime(oSt.loginInfo.userId) Then
            Err.Raise(ohu.ErrNumber, , ohu.ErrDescription)
        End If

        ' A successful login resets the error counter.
        Session("iErrPwdTimes") = 0
        thisConn.loginAppName = DB
        thisConn.loginType = CESEnum_LoginType.ES_LoginType_LoginName
        thisConn.m_stateForEsCore3 = oSt

        thisConn.clnVersion = oSt.clientInfo.version


        Dim hm As New ESHomeRepo
        hm.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim lwh As ESHome = hm.GetOne(True)
        ' OTP is demanded only when both ESHome.UseOtpAuth and ret.useOTPAuth are set. A missing
        ' code logs out and shows the ticked box so the user can retry.
        If lwh.UseOtpAuth And ret.useOTPAuth Then
            Dim cfgFileFullpath As String
            cfgFileFullpath = Server.MapPath(".") & "\bin"
            If chkOtpAuth.Checked = False Or sOtpPwd = "" Then
                doError(res.S00023 + res.S00636)
                chkOtpAuth.Checked = True
                txtOtpAuth.Style("display") = ""
                EsWebCore.logout(Session)
                Exit Sub
            End If

            Dim iRet As Int16
            ' A non-zero result, e.g. 3, logs out and shows res.S00637 formatted by rmFunc with
            ' that number.
            iRet = OtpAuth(sUid, sOtpPwd, cfgFileFullpath)
            If iRet <> 0 Then
                doError(res.S00023 + rmFunc(res.S00637, iRet))
                EsWebCore.logout(Session)
                Exit Sub
            End If

        End If


        ' Default target is the frameset. Agent users come as comma-separated entries whose '|'
        ' fields are read at index 2; the first entry whose third field is not "1" (e.g. "a|b|0")
        ' switches to selectReplacer.aspx. An entry with fewer than three fields raises an
        ' exception that the click handler catches.
        Dim sStrScript As String = "window.top.location.href='main/frameset.aspx'"
        Dim bIsChild As Boolean = False
        If chkWorkByReplacer.Checked Then
            Dim sChildUsers As String = GetAgentUsers(thisConn)
            If sChildUsers.Length > 0 Then
                Dim childArr() As String = sChildUsers.Split(",")
                For I As Integer = 0 To UBound(childArr)
                    If CBool(IIf(Split(childArr(I), "|")(2) = "1", True, False)) = False Then
                        sStrScript = "window.top.location.href='main/selectReplacer.aspx'"
                        bIsChild = True
                        Exit For
                    End If
                Next
            End If
        End If

        ' The second argument is False exactly when selectReplacer.aspx was chosen.
        AfterLoginOnUI(thisConn, Not bIsChild, Me, Me.Page.Server.MapPath("~") & "\chart\")
        Session("ChangeAppPwd") = txtPwd.Text

        Session("ServerName") = txtServerName.Text
        innerScript(Me, sStrScript, "JavaScript", "showMsgClientScript", False, 0)

        ' Cookies are written only after a successful login.
        SaveCookie()

    End Sub
#End Region
    ''' <summary>
    ''' Mirrors the restore flags in saveLogin. The user and database cookies are rewritten, with a
    ''' one-year expiry, only when missing, empty, or different from the decoded stored value. The
    ''' server cookie is always rewritten while saving is on, and the OTP cookie depends only on
    ''' useOtpAuth.
    ''' </summary>
    Public Sub SaveCookie()
        If Mid(saveLogin, 1, 1) = "1" Then
            If Mid(saveLogin, 2, 1) = String.Empty Or Mid(saveLogin, 2, 1) = "1" Then
                If Not Request.Cookies("ESWeb") Is Nothing Then
                    If Request.Cookies("ESWeb")("userName") Is Nothing OrElse Request.Cookies("ESWeb")("userName") = "" Then
                        Response.Cookies("ESWeb")("userName") = Server.UrlEncode(txtUid.Text)
                        Response.Cookies("ESWeb").Expires = DateTime.Now.AddYears(1)
                    Else
                        Dim sData As String
                        sData = Server.UrlDecode(Request.Cookies("ESWeb")("userName"))
                        If Not sData.Equals(txtUid.Text) Then
                            Response.Cookies("ESWeb")("userName") = Server.UrlEncode(txtUid.Text)
                            Response.Cookies("ESWeb").Expires = DateTime.Now.AddYears(1)
                        End If
                    End If
                Else
                    Response.Cookies("ESWeb")("userName") = Server.UrlEncode(txtUid.Text)
                    Response.Cookies("ESWeb").Expires = DateTime.Now.AddYears(1)
                End If
            End If
            If Mid(saveLogin, 3, 1) = String.Empty Or Mid(saveLogin, 3, 1) = "1" Then
                If Not Request.Cookies("ESWebdb") Is Nothing Then
                    If Request.Cookies("ESWebdb")("db") Is Nothing OrElse Request.Cookies("ESWebdb")("db") = "" Then
                        Response.Cookies("ESWebdb")("db") = Server.UrlEncode(txtDB.Text)
                        Response.Cookies("ESWebdb").Expires = DateTime.Now.AddYears(1)
                    Else
                        Dim sData As String
                        sData = Server.UrlDecode(Request.Cookies("ESWebdb")("db"))
                        If Not sData.Equals(txtDB.Text) Then
                            Response.Cookies("ESWebdb")("db") = Server.UrlEncode(txtDB.Text)
                            Response.Cookies("ESWebdb").Expires = DateTime.Now.AddYears(1)
                        End If
                    End If
                Else
                    Response.Cookies("ESWebdb")("db") = Server.UrlEncode(txtDB.Text)
                    Response.Cookies("ESWebdb").Expires = DateTime.Now.AddYears(1)
                End If
            End If

            Response.Cookies("ESWebserver")("server") = Server.UrlEncode(txtServerName.Text)
            Response.Cookies("ESWebserver").Expires = DateTime.Now.AddYears(1)

        End If

        If WebPubFunc.GetSettings("useOtpAuth", "0") = "1" Then
            Response.Cookies("ESWebOTP")("OtpAuth") = IIf(chkOtpAuth.Checked, "1", "0")
            Response.Cookies("ESWebOTP").Expires = DateTime.Now.AddYears(1)
        End If

    End Sub

    '传入信息错误提示
    Private Sub doError(Optional ByVal sError As String = "")

        ' An empty message falls back to res.S00023.
        If sError = "" Then
            sError = res.S00023
        End If
        If Not mbLocal Then
            errDebug(Me, -1, sError, True)
            innerScript(Me, "window.history.back();", "JavaScript", "error", False, 1)
        Else
            lblStatus.Text = sError
        End If

        Dim strinnerScript As String
        ' The probe's toggle script is registered only on first load, so each error re-emits it to
        ' keep "re" in the state stored in ViewState.
        If (Not (ViewState("bCanSelfReq") Is Nothing) AndAlso ViewState("bCanSelfReq")) Then
            strinnerScript = "document.getElementById(""re"").style.display='inline'"
        Else
            strinnerScript = "document.getElementById(""re"").style.display='none'"
        End If
        innerScript(Me, strinnerScript, "JavaScript", "showMsgClientScript", False, 1)


    End Sub


    ''' <summary>
    ''' Needs both server and database; otherwise nothing is shown. A local connection reuses
    ''' thisConn with the login database resolved. A remote one opens a pre-login connection that
    ''' Finally closes. Errors are swallowed, leaving oList as constructed before the Try.
    ''' </summary>
    Private Sub initNoticeList()
        Dim sServerName As String = txtServerName.Text
        If sServerName = String.Empty Then
            Exit Sub
        End If
        Dim sDB As String = txtDB.Text
        If String.IsNullOrEmpty(sDB) Then
            Exit Sub
        End If
        Dim oList As New ESNoticeList
        Dim conn As CESTypeConnState
        Dim nListNums As Integer
        Dim sHtml As New System.Text.StringBuilder
        Dim bDisconn As Boolean = False
        Dim sDate As String
        Try
            Dim iDao As New ESNoticeRepo()
            If thisConn.m_stateForEsCore3.isLocal = CESEnum_IsLocal.ES_local Then
                sDB = DBHelper._GetLoginDb(sDB, thisConn.m_stateForEsCore3)
                thisConn.m_stateForEsCore3.db = sDB
                iDao.Connect(thisConn.m_stateForEsCore3)
            Else
                conn = DBHelper.GetConnBeforeLogin(txtServerName.Text.Trim, CType(WebPubFunc.GetSettings("Port", 7777), Integer), sDB, "")
                iDao.Connect(conn)
                bDisconn = True
            End If
            oList = iDao.GetAll()
        Catch ex As Exception

        Finally
            If bDisconn Then
                DBHelper.CloseConnBeforeLogin(conn)
            End If
        End Try
        If oList Is Nothing Then
            Exit Sub
        End If
        nListNums = oList.Count
        If nListNums = 0 Then
            Exit Sub
        End If

        ' Fewer than 9 notices make the table full width.
        If nListNums < 9 Then
            sHtml.Append("<table style='width:100%;'>")
        Else
            sHtml.Append("<table>")
        End If
        ' The loop stops after I = 6, so at most 7 rows appear; e.g. 10 notices give rows 0 to 6.
        For I As Integer = 0 To nListNums - 1
            Dim oRec As ESNotice
            oRec = oList.Item(I)
            Dim sId As String = oRec.Id
            Dim sRcId As String = oRec.RcId
            Dim sDb1 As String = oRec.DB
            Dim sTitle As String = oRec.Title
            ' Titles over 50 characters keep 49 characters plus "...". An empty title becomes
            ' non-breaking spaces so the link still has content.
            If sTitle.Length() > 50 Then
                sTitle = sTitle.Substring(0, 49) & "..."
            End If
            sDate = oRec.CreTime.Date
            sTitle = System.Web.HttpUtility.HtmlEncode(sTitle)
            If sTitle.Length = 0 Then sTitle = "&nbsp;&nbsp;&nbsp;&nbsp;"

            ' Query values are URL-encoded, then HTML-encoded for the attribute; the title was
            ' HTML-encoded above.
            sHtml.Append(String.Format("<tr><td  height='10' class='topiccontent'><h4>({4})&nbsp;·<a href='Appfunc/notice1.aspx?id={0}&rcid={1}&DB={2}' target=_blank>{3}</a></h4></td></tr>" _
                                     , System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.UrlEncode(sId)), System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.UrlEncode(sRcId)), System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.UrlEncode(sDb1)), sTitle, System.Web.HttpUtility.HtmlEncode(sDate)))

            If I >= 6 Then
                Exit For
            End If
        Next
        oList = Nothing
        ' The panel is hidden when there are 6 or fewer notices, so with exactly 7 notices all
        ' rows show and the panel stays visible.
        If nListNums <= 6 Then
            pnlNoticeList.Visible = False
        End If
        sHtml.Append("</table>")
        lblNotice.Text = sHtml.ToString()
        pList.Visible = True
    End Sub

#Region "valid校验函数"

    ''' <summary>
    ''' Checks server, user and database in that order and reports only the first empty one through
    ''' errDebug. On success it re-emits the "re" toggle from ViewState("bCanSelfReq").
    ''' </summary>
    Private Function Valid() As Boolean
        Valid = False
        If txtServerName.Text.Trim = "" Then
            errDebug(Me, 24583, mRm.GetString("S24583"), True)
            Valid = False
        ElseIf txtUid.Text.Trim = "" Then
            errDebug(Me, 24584, mRm.GetString("S24584"), True)
            Valid = False
        ElseIf txtDB.Text.Trim = "" Then
            errDebug(Me, 24585, mRm.GetString("S24585"), True)
            Valid = False
        Else
            Dim strinnerScript As String
            If (Not (ViewState("bCanSelfReq") Is Nothing) AndAlso ViewState("bCanSelfReq")) Then
                strinnerScript = "document.getElementById(""re"").style.display='inline'"
            Else
                strinnerScript = "document.getElementById(""re"").style.display='none'"
            End If
            innerScript(Me, strinnerScript, "JavaScript", "showMsgClientScript", False, 1)

            Valid = True
        End If
    End Function
#End Region



End Class
End Namespace
