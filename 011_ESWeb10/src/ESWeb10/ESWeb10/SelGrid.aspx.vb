' Fills the lstUsers list box with users chosen either by department or in Role mode, using
' options passed on the query string. On the first request Page_Load checks for a session
' connection. It then copies the query values into ViewState through InitData and calls
' showDeptUsers or showRoleUsers according to the p value. Postbacks rebuild nothing and rely on
' the list's own view state. Both fillers skip the logged-in user when s is 1, and they list each
' display name only once.
Imports ESCore3
Imports ESDm
Imports ESCommon

Namespace ESWeb10.ESWeb10
Partial Public Class SelGrid
    Inherits ESBasePage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Session.Item("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Exit Sub
        Else
            If Not (mRm Is Nothing) Then
                Me.Page.DataBind()
            End If
        End If

        ' InitData must run before either filler, because both read only the ViewState keys it
        ' sets; any p value other than Dept or Role leaves the list empty.
        If Not Me.IsPostBack Then
            InitData()
            If ViewState("DRflag") = "Dept" Then
                showDeptUsers()
            ElseIf ViewState("DRflag") = "Role" Then
                showRoleUsers()
            End If

        End If
    End Sub
    Private Sub InitData()
        ' A query value missing from the URL is stored as an empty string, so later tests such as
        ' ids = "" compare against text rather than Nothing.
        ViewState("ids") = IIf(Request.QueryString("u") Is Nothing, "", Request.QueryString("u"))
        ViewState("DRflag") = IIf(Request.QueryString("p") Is Nothing, "", Request.QueryString("p"))
        ViewState("selDept") = IIf(Request.QueryString("m") Is Nothing, "", Request.QueryString("m"))
        ViewState("selAllUsers") = IIf(Request.QueryString("n") Is Nothing, "", Request.QueryString("n"))
        ViewState("sExceptCom") = IIf(Request.QueryString("s") Is Nothing, "", Request.QueryString("s"))
        ViewState("rtId") = IIf(Request.QueryString("r") Is Nothing, "", Request.QueryString("r"))
    End Sub
    ''添加一个procedure,显示部门下的用户
    Private Sub showDeptUsers()
        Dim i As Integer
        Dim objUsers As New ESUsers
        Dim objUser As ESUser
        Dim t As String = ViewState("ids")

        Try
            Dim strAssignedUsers As String = ""
            '如果有任务模板ID，则过滤人员
            If Not (Request.QueryString("tId") Is Nothing) Then
                Dim tId As String = Request.QueryString("tId")
                If Not (Session("AssignedUsers_" & tId) Is Nothing) Then
                    strAssignedUsers = Session("AssignedUsers_" & tId).ToString
                End If
            End If
            ' When the session holds an AssignedUsers_ entry for the tId query value, that list is
            ' passed to GetUsers; otherwise an empty string is passed.
            objUsers = SimpleQry.GetUsers(thisConn.m_stateForEsCore3, "", 0, -1, "", False, strAssignedUsers, False, 0)

            If objUsers.Count() = 0 Then Exit Sub

            For i = 0 To objUsers.Count - 1
                objUser = objUsers.Item(i)
                If Not (ViewState("sExceptCom") = "1" And (objUser.Id = thisConn.m_stateForEsCore3.loginInfo.userId)) Then
                    ' Membership is tested on comma-wrapped strings: with ids "3,12" the text
                    ' searched is ",3,12,", so DeptId 12 matches ",12," while DeptId 1 finds no
                    ' ",1," there.
                    If InStr("," & t & ",", "," & objUser.DeptId & ",") > 0 Then
                        ' Users are de-duplicated by display name, so a second user with the same
                        ' name is never listed.
                        If lstUsers.Items.FindByText(objUser.Name) Is Nothing Then
                            lstUsers.Items.Add(New ListItem(objUser.Name, objUser.Id))
                        End If
                    End If
                End If
                objUser = Nothing
            Next
        Catch e As Exception
            ' The rethrown exception carries the original's full text, stack trace included, in
            ' its message rather than as InnerException.
            Throw New Exception(e.ToString)
        Finally
            objUsers = Nothing
        End Try
    End Sub
    Private Sub showRoleUsers()
        Dim i As Integer, j As Integer, selDeptId As Integer
        Dim objUsers As ESUsers
        Dim objUser As ESUser
        Dim DeptIds() As Object
        Dim ids As String = ViewState("ids")

        If ids = "" Then Exit Sub
        ' An empty or "all" department means no department filter (0); any other value is
        ' converted to an Integer, so "14" keeps only users whose DeptId is 14.
        If ViewState("selDept") = "" Or ViewState("selDept") = "all" Then
            selDeptId = 0
        Else
            selDeptId = ViewState("selDept")
        End If
        Dim strAssignedUsers As String = ""
        '如果有任务模板ID，则过滤人员
        If Not (Request.QueryString("tId") Is Nothing) Then
            Dim tId As String = Request.QueryString("tId")
            If Not (Session("AssignedUsers_" & tId) Is Nothing) Then
                strAssignedUsers = Session("AssignedUsers_" & tId).ToString
            End If
        End If

        Try
            ' Each comma-separated id is sent to GetUsers as its third argument, one query per id,
            ' and all results merge into the one list.
            DeptIds = ids.Split(",")
            For i = 0 To UBound(DeptIds)
                objUsers = SimpleQry.GetUsers(thisConn.m_stateForEsCore3, "", DeptIds(i), -1, "", False, "", True, 0)
                If objUsers.Count() = 0 Then Continue For
                For j = 0 To objUsers.Count - 1
                    objUser = objUsers.Item(j)
                    If Not (ViewState("sExceptCom") = "1" And (objUser.Id = thisConn.m_stateForEsCore3.loginInfo.userId)) Then
                        '如果 strAssignedUsers 不为空，则判断当前用户是否在候选人中
                        If Not (String.IsNullOrEmpty(strAssignedUsers)) Then
                            If Not (pubfunc.f_itemExists(objUser.Id, strAssignedUsers, ",")) Then
                                Continue For
                            End If
                        End If
                        If lstUsers.Items.FindByText(objUser.Name) Is Nothing Then
                            If selDeptId = 0 Then
                                lstUsers.Items.Add(New ListItem(objUser.Name, objUser.Id))
                            ElseIf selDeptId = objUser.DeptId Then
                                lstUsers.Items.Add(New ListItem(objUser.Name, objUser.Id))
                            End If
                        End If
                    End If
                    objUser = Nothing
                Next
            Next
        Catch e As Exception
            Throw New Exception(e.ToString)
        Finally
        End Try
    End Sub
End Class
End Namespace
