Imports System.Data.SqlClient
Imports System.Text

Imports ESCal10
Imports ESCal10.CalDef
Imports ESCore10
Imports ESDm10
Imports ESCal10.CalFactory
Imports ESCalCln10
Imports System.Web

Namespace ESWeb10.ESWeb10
Partial Class main_userreqN
    Inherits ESBasePage

    Protected Sub Page_Init1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '29  登  录
        '80  不匹配
        '332         注  册
        '333         清空内容
        '334         返  回
        '335         *用户名称
        '336         *登录名
        '337         登录密码
        '338         确认密码
        '339         所属部门
        '340         手机号码
        '341         电子邮箱
        '342         描  述
        '343         请输入下列信息：
        '344         系统中存在重名用户，请修改用户名：%1
        '345         系统中存在相同登录名的用户，请修改登录名：%1
        '346         用户注册成功
        rquName.ErrorMessage = mRm.GetString("S00335")
        rquLogin.ErrorMessage = mRm.GetString("S00336")
        sumInfo.HeaderText = mRm.GetString("S00343")
        btnSubmit.Text = mRm.GetString("S00332")
        btnReset.Text = mRm.GetString("S00333")
        btnBack.Text = mRm.GetString("S00334")

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then

            If Request.QueryString("svr") IsNot Nothing Then
                hidServer.Value = Request.QueryString("svr")
            End If

            If Request.QueryString("db") IsNot Nothing Then
                hidDb.Value = Request.QueryString("db")
            End If

            If mRm IsNot Nothing Then
                Page.DataBind()
            End If

            Dim sUserId As String
            sUserId = ""

            ViewState("AepUrl") = "../index.aspx"

        End If
    End Sub

    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        Dim name, login, pwd, firstname, lastname, deptname, deptid, mobile, email, desc As String
        name = txtName.Text
        login = txtLogin.Text
        pwd = txtPwd.Text
        firstname = txtFName.Text
        lastname = txtLName.Text
        deptname = txtDept.Text
        deptid = hidDeptId.Value
        mobile = txtMobile.Text
        email = txtEmail.Text
        desc = txtattribute.Text

        If name = "" Then
            Me.doError(mRm.GetString("S00335"))    '请输入用户名
            Exit Sub
        End If
        If login = "" Then
            Me.doError(mRm.GetString("S00336"))    '请输入登录名
            Exit Sub
        End If

        Dim argEsUser As New ESUser()

        Dim svrId As String = hidServer.Value
        Dim dbId As String = hidDb.Value
        If Not f_itemExists(svrId, WebPubFunc.GetSettings("Server", "")) Then Exit Sub
        Dim port As Integer = CInt(WebPubFunc.GetSettings("Port", "7777"))
        Dim argEsUserRepo As New ESUserRepo()
        Dim conn As CESTypeConnState = Nothing
        Dim sErrMsg As String
        Try
            '32  创建用户失败
            '59  连接失败

            conn = DBHelper.GetConnBeforeLogin(svrId, port, dbId, "")

            argEsUserRepo.Connect(conn, "", "")
            argEsUser.Name = name
            argEsUser.Login = login
            argEsUser.FirstName = firstname
            argEsUser.LastName = lastname

            If pwd <> "" Then
                argEsUser.Pwd = pwd
            End If
            If mobile <> "" Then
                argEsUser.MobilePhone = mobile
            End If
            If email <> "" Then
                argEsUser.Email = email
            End If
            If Not String.IsNullOrEmpty(deptname) Then
                argEsUser.DeptName = deptname
            End If
            If IsNumeric(deptid) Then
                argEsUser.DeptId = CInt(deptid)
            End If
            argEsUser.UserDesc = desc

            '添加用户验证

            sErrMsg = ""
            If Not argEsUserRepo.CheckUnique(argEsUser, sErrMsg) Then
                doError(PubWeb.rmFunc(mRm.GetString("S24582"), sErrMsg))    '此 %1 已存在，请使用其他名称
                Exit Sub
            End If

            If Not argEsUserRepo.Reg(argEsUser) Then
                doError(argEsUserRepo.ErrDescription)
                argEsUser = Nothing
                Exit Sub
            Else 'success
                '添加用户成功

                argEsUser = Nothing
                '346         用户注册成功
                Me.doError(mRm.GetString("S00346"))     '346         用户注册成功!
                Exit Sub

            End If

        Catch ex As Exception
        Finally
            DBHelper.CloseConnBeforeLogin(conn)
        End Try
    End Sub

    Private Sub sendEmail(ByVal name As String, ByVal email As String)
        '邮件发送

    End Sub

    Private Sub doError(ByVal errMsg As String)

        Response.Write("<script type='text/javascript' language='javaScript'>alert('" + HttpUtility.JavaScriptStringEncode(errMsg) + "');</script>")

    End Sub

    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        clearAll()
    End Sub
    Private Sub clearAll()
        txtName.Text = ""
        txtLogin.Text = ""
        txtPwd.Text = ""
        txtDept.Text = ""
        hidDeptId.Value = ""
        txtMobile.Text = ""
        txtEmail.Text = ""
        txtattribute.Text = ""
        txtFName.Text = ""
        txtLName.Text = ""
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect(CStr(ViewState("AepUrl")))
    End Sub
End Class
End Namespace
