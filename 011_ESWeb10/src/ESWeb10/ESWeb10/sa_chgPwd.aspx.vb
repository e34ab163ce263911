' Changes a password, either for the signed-in user or for the account named by the login query
' string. On first load, Page_Load copies login, exp, serverName and dbName into ViewState. It
' then looks up the target user, hiding the form for Admin users and showing a notice when exp is
' 1 or 2. btnOk_Click makes the same connection choice, calls ChgPwd and logs success. In both
' methods, a connection opened before login is tracked by bLogoned1 and closed in Finally.
Imports System.Web.UI.WebControls
Imports ESCore3.ESCore3
Imports ESBP3.Utils
Imports System.Web.UI

Namespace ESWeb10.ESWeb10
Public Class sa_chgPwd
    Inherits ESBasePage

    Private Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        lbl.Text = mRm.GetString("S00288") 'Check your account  争指别个密码修改自己密码
        lblCannotchgPwd.Text = mRm.GetString("S00294") '超级管理员不用修改密码
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Both labels start hidden on every request and are shown below only when their condition
        ' holds.
        lbl.Visible = False
        lblCannotchgPwd.Visible = False
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, DebugID.UserDefine, mRm.GetString("S00272"))
            '您访问的页面没有权限，
            'DataBind()必须放在errWindow.errDebug后，才会使本页上的所有带表达式的内容生效
            DataBind()
            btnOk.Visible = False
            Exit Sub
        End If
        If Not Page.IsPostBack Then
            If mRm IsNot Nothing Then
                Me.Page.DataBind()
            End If
            If Request.QueryString("login") IsNot Nothing Then
                ViewState("login") = Request.QueryString("login")
            Else
                ViewState("login") = ""
            End If
            Dim exp As Integer = 0
            If Request.QueryString("exp") IsNot Nothing Then
                ' CType throws if exp is not numeric, and a missing exp is stored as 0.
                exp = CType(Request.QueryString("exp"), Integer)
            End If
            ViewState("exp") = exp
            If Request.QueryString("serverName") IsNot Nothing Then
                ViewState("serverName") = Request.QueryString("serverName")
            Else
                ViewState("serverName") = ""
            End If
            If Request.QueryString("dbName") IsNot Nothing Then
                ViewState("dbName") = Request.QueryString("dbName")
            Else
                ViewState("dbName") = ""
            End If
        End If
        ' Sessions working by replacer stop here with the OK button hidden, before any user
        ' lookup.
        If Session("conn") Is Nothing OrElse Session("conn").workByReplacer Then
            btnOk.Visible = False
            Exit Sub
        End If
        ' This lookup also runs on postbacks, before btnOk_Click, so a click on the non-local path
        ' opens and closes two connections.
        Dim mLoginUser As New ESUser
        Dim bLogoned1 As Boolean = False
        Dim state As CESTypeConnState
        Dim userSetRepo As New ESUserRepo
        Try
            ' A separate pre-login connection is opened when the session is not local or exp is 2.
            ' For exp 2 it uses the Port setting (default 7777) instead of the session's port.
            If Not thisConn.m_stateForEsCore3.isLocal OrElse ViewState("exp") = 2 Then
                If ViewState("exp") = 2 Then
                    state = DBHelper.GetConnBeforeLogin(thisConn.m_stateForEsCore3.server, CInt(WebPubFunc.GetSettings("Port", 7777)), thisConn.m_stateForEsCore3.db, "")
                Else
                    state = DBHelper.GetConnBeforeLogin(thisConn.m_stateForEsCore3.server, thisConn.m_stateForEsCore3.port, thisConn.m_stateForEsCore3.db, "")
                End If
                ' When assigned is 0, the session state is replaced by the new state, so later
                ' uses of thisConn see it.
                If CInt(thisConn.m_stateForEsCore3.assigned) = 0 Then
                    thisConn.m_stateForEsCore3 = state
                End If
                bLogoned1 = True
                userSetRepo.Connect(state, "", "")
            Else
                '本地方式登录
                '无论是工作文件还是直接打开本类文件或者连接状态改变，都要重新连到服务器上
                userSetRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            End If

            ' An empty login means the signed-in user; otherwise the user named in the query
            ' string is looked up.
            If ViewState("login") = "" Then
                mLoginUser = userSetRepo.GetOne(thisConn.m_stateForEsCore3.loginInfo.userLogin, CESEnum_KeyName.LoginName)
            Else
                mLoginUser = userSetRepo.GetOne(ViewState("login").ToString, CESEnum_KeyName.LoginName)
            End If
        Catch ex As Exception
            errWindow.errDebug(Me, CStr(54), ex.Message)
        Finally
            If bLogoned1 Then
                DBHelper.CloseConnBeforeLogin(state)
            End If
        End Try
        '220711 sysadmin用户不能修改密码
        If mLoginUser.UType = CESEnum_UserType.Admin Then
            lblCannotchgPwd.Visible = True
            t.Visible = False
            Exit Sub
        End If

        ' With exp 1, the S00288 text set in Page_Init1 is shown; with exp 2, it is replaced by
        ' S52461.
        If ViewState("exp") = 1 Then
            lbl.Visible = True
        ElseIf ViewState("exp") = 2 Then
            lbl.Text = mRm.GetString("S52461")
            lbl.Visible = True
        End If

    End Sub
    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.ServerClick
        ' A mismatched confirmation stops here, before any connection is opened.
        If txtNewPwd.Text <> txtNewPwd1.Text Then
            '两次输入的密码不一致
            lblStatus.Text = mRm.GetString("S00059")
            Exit Sub
        End If
        Dim mLoginUser As New ESUser
        Dim bLogoned1 As Boolean = False
        Dim state As CESTypeConnState
        Dim userSetRepo As New ESUserRepo
        Try

            ' This is the same connection choice as Page_Load, except that the local path casts
            ' the existing state, and Connect below serves both paths.
            If Not thisConn.m_stateForEsCore3.isLocal OrElse ViewState("exp") = 2 Then
                If ViewState("exp") = 2 Then
                    state = DBHelper.GetConnBeforeLogin(thisConn.m_stateForEsCore3.server, CInt(WebPubFunc.GetSettings("Port", 7777)), thisConn.m_stateForEsCore3.db, "")
                Else
                    state = DBHelper.GetConnBeforeLogin(thisConn.m_stateForEsCore3.server, thisConn.m_stateForEsCore3.port, thisConn.m_stateForEsCore3.db, "")
                End If
                If CInt(thisConn.m_stateForEsCore3.assigned) = 0 Then
                    thisConn.m_stateForEsCore3 = state
                End If
                bLogoned1 = True
            Else
                state = CType(thisConn.m_stateForEsCore3, CESTypeConnState)
            End If
            userSetRepo.Connect(state, "", "")
            If ViewState("login") = "" Then
                mLoginUser = userSetRepo.GetOne(thisConn.m_stateForEsCore3.loginInfo.userLogin, CESEnum_KeyName.LoginName)
            Else
                mLoginUser = userSetRepo.GetOne(ViewState("login").ToString, CESEnum_KeyName.LoginName)
            End If
            ' The login name passed to ChgPwd follows the same rule as the lookup above. On
            ' failure, the repository's ErrDescription is shown.
            If Not userSetRepo.ChgPwd(txtOldPwd.Text, txtNewPwd.Text, CType(IIf(ViewState("login") = "", thisConn.m_stateForEsCore3.loginInfo.userLogin, ViewState("login")), String)) Then
                lblStatus.Text = userSetRepo.ErrDescription
            Else
                lblStatus.Text = mRm.GetString("S00060")
                ' Only for exp 2 is the login time recorded after a successful change, using the
                ' Id from the lookup.
                If ViewState("exp") = 2 Then
                    userSetRepo.SetLoginTime(mLoginUser.Id)
                End If

                ESVbPub2.AddLog(thisConn, mRm.GetString("S00290") & " - " & mRm.GetString("S00044"), mRm.GetString("S00044"))
                '修改密码成功!	修改密码--用户操作
            End If
        Catch ex As Exception

            errWindow.errDebug(Me, CStr(54), ex.Message)

        Finally
            ' Only a connection opened in this method is closed, and a reused session state stays
            ' open.
            If bLogoned1 Then
                DBHelper.CloseConnBeforeLogin(state)
            End If
        End Try


    End Sub


End Class
End Namespace
