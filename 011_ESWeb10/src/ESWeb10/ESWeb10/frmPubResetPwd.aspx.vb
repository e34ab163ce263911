' Runs the public password-reset page, which is reached from a link that carries the server, app
' and userLogin in the query string. The first load copies those values and the configured port
' into ViewState, and both buttons read them from there. The send button opens a pre-login
' connection, gets a verification code from the user repository, then opens a second connection to
' send that code to the user's phone. It disables itself for a countdown held in SecondLeft. The
' change button opens its own connection, checks the typed code, checks that the two passwords
' match, changes the password and closes the window.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CLDBCommon.DBContext_DBC

Namespace ESWeb10.ESWeb10
''' <summary>
''' 修改密码
''' </summary>
''' <remarks></remarks>
Partial Public Class frmPubResetPwd
    Inherits ESBasePage

#Region "--新加内容"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            btnSendVerCode.Text = mRm.GetString("S5803")
            btnChangePwd.Text = mRm.GetString("S00058") '修改密码

            ' The server from the query string is kept only when f_itemExists accepts it against
            ' the Server setting; otherwise ViewState holds Nothing, and the button handlers then
            ' throw on ToString and show that error.
            ViewState("server") = If(f_itemExists(Request.QueryString("server"), WebPubFunc.GetSettings("Server", "")), Request.QueryString("server"), Nothing)
            ViewState("app") = Request.QueryString("app")
            ViewState("userLogin") = Request.QueryString("userLogin")
            ViewState("port") = WebPubFunc.GetSettings("Port", 7777)
        End If
        ' SecondLeft drives the countdown on each request. At 0 the disabled button is enabled
        ' again; otherwise its caption shows the value plus one, so SecondLeft 59 gives "( 60 )".
        If SecondLeft.Value = 0 AndAlso Not btnSendVerCode.Enabled Then
            btnSendVerCode.Enabled = True
        ElseIf Not btnSendVerCode.Enabled Then
            btnSendVerCode.Text = mRm.GetString("S5803") & "( " & (CInt(SecondLeft.Value) + 1) & " )"
        End If
    End Sub

    ''' <summary>
    ''' 发送验证码
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnSendVerCode_Click(ByVal sender As Object, ByVal e As EventArgs) _
    Handles btnSendVerCode.Click
        Dim bConnected As Boolean = False
        Dim conn As CESTypeConnState
        Dim verCode As String = ""
        Dim userMobilePhone As String = ""
        Dim bNeedSend As Boolean = True
        Dim success As Boolean = False

        Dim intPort As Integer
        Dim oUserRepo As New ESUserRepo()

        Try
            intPort = CInt(ViewState("port"))
            ' The connection is opened before login, so the repository call does no user-based
            ' checks, and the Finally block closes it whenever this line succeeded.
            conn = DBHelper.GetConnBeforeLogin(ViewState("server").ToString, intPort, ViewState("app"), "")
            bConnected = True
            oUserRepo.Connect(conn, "", "")

            '判断验证码，是在登陆前生成、并更新在用户的表里
            '因为未登陆，所以不需要写日志、不需要权限控制

            If oUserRepo.SetVerCode(ViewState("userLogin").ToString, 5, verCode, bNeedSend) = False Then
                lblStatus.Text = oUserRepo.ErrDescription
                Exit Sub
            End If

            ' ResetPwd failing stops here only when no message is to be sent; with bNeedSend True
            ' the handler goes on to send the code anyway.
            If oUserRepo.ResetPwd(ViewState("userLogin").ToString, verCode) = False Then
                If bNeedSend = False Then
                    lblStatus.Text = oUserRepo.ErrDescription
                    Exit Sub
                End If
            Else
                btnSendVerCode.Enabled = False
                SecondLeft.Value = 60
                success = True
            End If

            If bNeedSend Then
                '需要读取基本资料 用户手机号
                Dim modelUser As New ESUser
                modelUser = oUserRepo.GetOne(ViewState("userLogin").ToString, CESEnum_KeyName.keyLogName, Nothing, False, False, False, False, "")
                If modelUser Is Nothing Then
                    lblStatus.Text = mRm.GetString("S5807")
                    Exit Sub
                End If
                If modelUser.MobilePhone = "" Then
                    lblStatus.Text = mRm.GetString("S5804")
                    Exit Sub
                End If
                ' The send target is joined as "Name,Id,MobilePhone", so a user Li with Id 7 and
                ' phone 555 becomes "Li,7,555".
                userMobilePhone = modelUser.Name & "," & modelUser.Id & "," & modelUser.MobilePhone
            End If
        Catch ex As Exception
            lblStatus.Text = ex.Message
            Exit Sub
        Finally
            If bConnected = True Then
                DBHelper.CloseConnBeforeLogin(conn)
            End If
        End Try

        ' The first connection is already closed in the Finally above, so sending opens a new one
        ' with the same server, port and app.
        If bNeedSend Then
            bConnected = False
            Try
                conn = DBHelper.GetConnBeforeLogin(ViewState("server").ToString, intPort, ViewState("app").ToString, "")
                bConnected = True
                oUserRepo.Connect(conn, "", "")
                oUserRepo.SendVerCode(userMobilePhone, verCode, 5)
                btnSendVerCode.Enabled = False
                SecondLeft.Value = 60
            Catch ex As Exception
                lblStatus.Text = ex.Message
                success = False
                Exit Sub
            Finally
                If bConnected = True Then
                    DBHelper.CloseConnBeforeLogin(conn)
                End If
            End Try
            ' This is reached only when SendVerCode did not throw, because the Catch exits the
            ' Sub.
            success = True
        End If
        If success = False Then
            lblStatus.Text = mRm.GetString("S5805")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' 修改密码
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnChangePwd_Click(ByVal sender As Object, ByVal e As EventArgs) _
    Handles btnChangePwd.Click

        Dim bConnected As Boolean = False
        Dim errResult As CESEnum_LoginErrResult = 0
        ' An empty code is rejected before any connection is opened.
        If String.IsNullOrEmpty(txtVerCode.Text) Then
            lblStatus.Text = mRm.GetString("S00479")
            Exit Sub
        End If
        Dim intPort As Integer
        Dim conn As CESTypeConnState

        Dim oUserRepo As New ESUserRepo
        Dim ErrInfo As String

        Try
            intPort = CInt(ViewState("port"))
            conn = DBHelper.GetConnBeforeLogin(ViewState("server").ToString, intPort, ViewState("app").ToString, "")
            bConnected = True
            oUserRepo.Connect(conn, "", "")

            If oUserRepo.VerifyCode(ViewState("userLogin").ToString,
                                    txtVerCode.Text.Trim,
                                    errResult) = False Then
                ' VerifyCode returning False with errResult still successLogin means the
                ' repository failed for another reason, so its own ErrDescription is shown.
                Select Case errResult
                    Case CESEnum_LoginErrResult.successLogin
                        ErrInfo = oUserRepo.ErrDescription
                    Case CESEnum_LoginErrResult.verCodeErr
                        ErrInfo = mRm.GetString("S5806")
                    Case CESEnum_LoginErrResult.verCodeOverdue
                        ErrInfo = mRm.GetString("S00480") '验证码失效，请重新获取
                End Select
                lblStatus.Text = ErrInfo
                Exit Sub
            End If

            ' Both password boxes are compared after trimming, and only after the code has been
            ' verified, so a mismatch still needs a valid code.
            If txtNewPwd.Text.Trim <> txtConfirmPwd.Text.Trim Then
                lblStatus.Text = mRm.GetString("S00059") '密码不一致
                Exit Sub
            End If

            ' ChgPwd gets an empty old password and the login name from ViewState, so this reset
            ' path never asks the user for the current password.
            If oUserRepo.ChgPwd("", txtNewPwd.Text.Trim, ViewState("userLogin").ToString, Nothing, True) = False Then
                lblStatus.Text = oUserRepo.ErrDescription
                Exit Sub
            End If

            lblStatus.Text = mRm.GetString("S00060") '重置密码成功
            ' Setting window.opener to null and reopening the page as _self lets script close a
            ' window the user opened.
            ClientScript.RegisterStartupScript(Page.GetType(), "", "<script>window.opener=null;window.open('','_self');window.close();</script>")
        Catch ex As Exception
            lblStatus.Text = ex.Message
            Exit Sub
        Finally
            ' Finally also runs on each early Exit Sub inside the Try, so the connection is closed
            ' on every path once it has been opened.
            If bConnected = True Then
                DBHelper.CloseConnBeforeLogin(conn)
            End If
        End Try
    End Sub

#End Region

End Class
End Namespace
