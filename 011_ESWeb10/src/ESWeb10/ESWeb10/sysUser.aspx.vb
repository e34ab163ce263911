' Drives a page for creating or editing one user account. On the first request it copies
' query-string values into ViewState, hides tabs, fills the lists, binds the role grid and fills
' the form from the stored user; on each postback it only reapplies the enabled state of the
' superior controls. BuildRoles must bind the grid before showRoleDep and showRoleInfo walk its
' rows, so the call order in InitInfo and Page_Load matters. On OK the form is validated, OTP
' tokens are rebound as needed, and the user is rebuilt from the controls with its superior and
' checked roles. The user is then saved and the parent window is told by script.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI

Namespace ESWeb10.ESWeb10
''' <summary>
''' The class holds no fields of its own. Request state lives in the ViewState keys userId, deptId,
''' deptName, DDeptId, DDeptName, isOuter and pwdSet.
''' </summary>
Public Class sysUser
    Inherits ESBasePage

    ''' <summary>
    ''' On first load the page binds its expressions and stops if the session holds no connection.
    ''' It then runs InitData, InitInfo and showData in that order, because showData fills controls
    ''' that InitInfo builds. On a postback the controls come back from ViewState, so only
    ''' superState runs, to match the disabled flags to the posted radio and checkbox choices.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If IsPostBack = False Then
            If Not mRm Is Nothing Then
                Me.Page.DataBind()
            End If

            ' A missing session connection ends the first load here, before any list or grid is
            ' built.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If

            InitData()
            InitInfo()

            showData()
        Else
            superState()
        End If

    End Sub
    ''' <summary>
    ''' Copies query-string values into ViewState so later methods and postbacks can read them
    ''' without the query string. Any absent key becomes an empty string. isOuter becomes a Boolean
    ''' that is True only for the value "1".
    ''' </summary>
    Private Sub InitData()
        If Not Request.QueryString("userId") Is Nothing Then
            ViewState("userId") = Request.QueryString("userId")
        Else
            ViewState("userId") = ""
        End If

        If Not Request.QueryString("deptId") Is Nothing Then
            ViewState("deptId") = Request.QueryString("deptId")
        Else
            ViewState("deptId") = ""
        End If

        If Not Request.QueryString("deptName") Is Nothing Then
            ' Department names arrive URL-encoded and are decoded once here. Ids are stored as
            ' given.
            ViewState("deptName") = Server.UrlDecode(Request.QueryString("deptName"))
        Else
            ViewState("deptName") = ""
        End If

        If Not Request.QueryString("DDeptId") Is Nothing Then
            ViewState("DDeptId") = Request.QueryString("DDeptId")
        Else
            ViewState("DDeptId") = ""
        End If

        If Not Request.QueryString("DDeptName") Is Nothing Then
            ViewState("DDeptName") = Server.UrlDecode(Request.QueryString("DDeptName"))
        Else
            ViewState("DDeptName") = ""
        End If

        If Not Request.QueryString("isOuter") Is Nothing Then
            ViewState("isOuter") = (Request.QueryString("isOuter") = "1")
        Else
            ViewState("isOuter") = False
        End If

        ' When deptId or deptName is missing, the DDept pair fills it. For example, a request with
        ' only DDeptId=5 ends with deptId "5" as well.
        If String.IsNullOrEmpty(ViewState("deptId")) Then
            ViewState("deptId") = ViewState("DDeptId")
        End If

        If String.IsNullOrEmpty(ViewState("deptName")) Then
            ViewState("deptName") = ViewState("DDeptName")
        End If
    End Sub
    ''' <summary>
    ''' Runs once on first load. It hides tabs 2 to 5 on the server side, presets the password box
    ''' and fills the account-state list. It then builds the role grid, the department text in its
    ''' rows and the superior-user list.
    ''' </summary>
    Private Sub InitInfo()

        tab2.Style.Add("display", "none")
        tab3.Style.Add("display", "none")
        tab4.Style.Add("display", "none")
        tab5.Style.Add("display", "none")


        ' The password box starts with fixed text in password mode. btnOk_Click assigns
        ' txtPwd.Text to the user only after txtPwd_TextChanged has set ViewState("pwdSet"), so an
        ' untouched box never assigns Pwd.
        txtPwd.Text = "1111111111"
        txtPwd.TextMode = TextBoxMode.Password

        ' The item values 0 to 2 double as indexes. showData selects with SelectedIndex =
        ' AccState, and btnOk_Click reads selState.Value back into AccState.
        selState.Items.Add(New ListItem(mRm.GetString("S01098"), "0"))
        selState.Items.Add(New ListItem(mRm.GetString("S01099"), "1"))
        selState.Items.Add(New ListItem(mRm.GetString("S01100"), "2"))

        superState()
        BuildRoles()
        ' showRoleDep must follow BuildRoles because it walks grd.Items, which stays empty until
        ' the grid is bound.
        showRoleDep()
        BuildSuperUsers()

    End Sub
    ''' <summary>
    ''' Enables only the inputs that belong to the checked option. The IP box follows chkIP; the
    ''' role list, superior department box and its button follow rdoThisRole; and the user list
    ''' follows rdoPerson. It runs on first load, on every postback and after showSuperInfo sets a
    ''' radio.
    ''' </summary>
    Private Sub superState()

        txtIp.Disabled = Not chkIP.Checked

        selRole.Disabled = Not rdoThisRole.Checked
        txtSuperDept.Disabled = Not rdoThisRole.Checked
        btnDept.Disabled = Not rdoThisRole.Checked

        selUser.Disabled = Not rdoPerson.Checked
    End Sub
    ''' <summary>
    ''' Loads the roles and fills two controls in one pass. The grid gets one row per assignable
    ''' role, holding the id, the name and a builtIn flag of 1 or 0. selRole gets every role that is
    ''' not built in, whether or not it can be assigned. A department administrator who is not also
    ''' an administrator gets no grid row for the role whose BuiltInId is 2.
    ''' </summary>
    Private Sub BuildRoles()
        Dim oRoles As New ESRoles
        Dim oRole As ESRole
        Dim i As Integer
        Dim oRow As DataRow
        Dim oDt As New DataTable
        Dim oDv As DataView
        Dim oListItem As ListItem
        Dim repo As New ESRoleRepo

        Try
            repo.Connect(Me.thisConn.m_stateForEsCore3, "", "")
            oRoles = repo.GetList(False, "", False, True)

            ' GetList signals failure with Nothing. The repository's own error number and text are
            ' then shown, and the grid stays unbound.
            If oRoles Is Nothing Then
                errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
                Exit Sub
            End If

            With oDt
                .Columns.Add(New DataColumn("id", GetType(String)))
                .Columns.Add(New DataColumn("roleName", GetType(String)))
                .Columns.Add(New DataColumn("builtIn", GetType(String)))
            End With

            For i = 0 To oRoles.Count - 1
                oRole = oRoles.Item(i)

                If oRole.CanAssign Then
                    ' The GoTo skips only the row creation. The selRole step at nextLoop still
                    ' runs for that role.
                    If Me.thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin AndAlso (Not Me.thisConn.m_stateForEsCore3.loginInfo.isAdmin) AndAlso oRole.BuiltInId = 2 Then
                        GoTo nextLoop
                    End If

                    oRow = oDt.NewRow
                    oRow(0) = oRole.Id
                    oRow(1) = oRole.Name
                    ' The flag is stored as 1 or 0 so showRoleInfo can compare the cell text with
                    ' "1".
                    oRow(2) = IIf(oRole.BuiltIn, 1, 0)
                    oDt.Rows.Add(oRow)
                End If

nextLoop:
                If oRole.BuiltIn = False Then
                    oListItem = New ListItem
                    oListItem.Text = oRole.Name
                    oListItem.Value = oRole.Id

                    selRole.Items.Add(oListItem)
                End If
            Next

            oDv = New DataView(oDt)

            With grd
                .CellPadding = 0
                .CellSpacing = 0
                .HeaderStyle.BackColor = Drawing.Color.FromName("#c9d7e4")
                .HeaderStyle.Height = Unit.Parse("24px")
                .Width = Unit.Parse("100%")
                .DataSource = oDv
                ' The handler is attached before DataBind so grid_itemDataBound sees the header
                ' and each row as it is created.
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                .DataBind()
            End With
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Exit Sub
        Finally
            oRoles = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Shapes each grid item, the header included. Cell 0 holds the checkbox and is narrowed. Cells
    ''' 1 and 3 carry the role id and the builtIn flag; they are hidden with CSS but still rendered,
    ''' so later code can read their Text. Only the header gets the localized captions in cells 2
    ''' and 4.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        e.Item.Cells(0).Width = Unit.Parse("40px")
        e.Item.Cells(1).Style.Add("display", "none")
        e.Item.Cells(3).Style.Add("display", "none")
        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells(2).Text = mRm.GetString("S00664")
            e.Item.Cells(4).Text = mRm.GetString("S00810")
        End If
    End Sub
    ''' <summary>
    ''' Fills selUser with candidate superiors. A department administrator gets the users of the
    ''' departments in loginInfo.chargeDeptId, and anyone else gets the full GetList result.
    ''' Built-in users and the user being edited are left out, so nobody can be picked as their own
    ''' superior.
    ''' </summary>
    Private Sub BuildSuperUsers()
        Dim oUsers As New ESUsers
        Dim oUser As ESUser
        Dim oListItem As ListItem
        Dim i, userId As Integer
        Dim repo As New ESUserRepo

        Try
            ' An empty userId (a new user) becomes 0. Any other value is converted to Integer, and
            ' a non-numeric value throws into the Catch below.
            If ViewState("userId") = "" Then
                userId = 0
            Else
                userId = ViewState("userId")
            End If

            repo.Connect(Me.thisConn.m_stateForEsCore3, "", "")

            If Me.thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin Then
                oUsers = repo.GetAllInDepts(Me.thisConn.m_stateForEsCore3.loginInfo.chargeDeptId, True)
                If oUsers Is Nothing Then
                    errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
                    Exit Sub
                End If
            Else
                oUsers = repo.GetList("", 0, -1, "", True, "", False, 0, False)
                If oUsers Is Nothing Then
                    errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
                    Exit Sub
                End If
            End If

            For i = 0 To oUsers.Count - 1
                oUser = oUsers.Item(i)

                ' And evaluates both sides. With userId 7, user 7 and every built-in user are
                ' skipped.
                If (oUser.BuiltIn = False) And (Not oUser.Id = userId) Then
                    oListItem = New ListItem
                    oListItem.Text = oUser.Name
                    oListItem.Value = oUser.Id

                    selUser.Items.Add(oListItem)
                End If
            Next
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Exit Sub
        Finally
            oUsers = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Fills the form on first load. The ESHome settings decide the hidden allow-outer flag and
    ''' whether the OTP cell is shown. A new user (empty userId) gets only a preset department and a
    ''' disabled name box. An existing user is loaded with roles, superior and OTP data, and these
    ''' are copied into the controls.
    ''' </summary>
    Private Sub showData()
        Dim oUser As New ESUser
        Dim oHome As New ESHome
        Dim oHomeRepo As New ESHomeRepo
        Dim repo As New ESUserRepo
        Dim isBuiltInUser As Boolean = False

        Try
            oHomeRepo.Connect(Me.thisConn.m_stateForEsCore3, "", "")
            oHome = oHomeRepo.GetOne(True)

            hidIsAllowOuter.Value = IIf(oHome.AllowOuter, 1, 0)

            ' ViewState("isOuter") is the Boolean set in InitData. Without it, the header cell of
            ' tab 4 is hidden.
            If Not ViewState("isOuter") Then
                tdTab4.Style.Add("display", "none")
            End If

            ' For a new user, deptId and deptName preset the department, and DDeptId then
            ' overrides it when given. With deptId=3 and DDeptId=5, the box ends on department 5.
            If ViewState("userId") = "" And ViewState("deptName") <> "" Then
                txtDept.Value = ViewState("deptName")
                hidDeptId.Value = ViewState("deptId")
            End If

            If ViewState("userId") = "" Then
                txtName.Enabled = False
                If ViewState("DDeptId") <> "" Then
                    txtDept.Value = ViewState("DDeptName")
                    hidDeptId.Value = ViewState("DDeptId")
                End If
                ' chkOffConnection starts disabled. It is re-enabled only for an existing user
                ' whose sync-login flag is off.
                chkOffConnection.Attributes.Add("disabled", "true")
            Else
                repo.Connect(Me.thisConn.m_stateForEsCore3, "", "")

                ' This load passes True for the four flags, unlike the reloads in btnOk_Click and
                ' showRoleDep, which pass False.
                oUser = repo.GetOne(ViewState("userId"), Nothing, True, True, True, True, Nothing)
                If oUser Is Nothing Then
                    errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
                    Exit Sub
                End If

                With oUser
                    txtFirstName.Value = .FirstName
                    txtLastName.Value = .LastName
                    txtName.Text = .Name
                    hidName.Value = .Name
                    txtDept.Value = .DeptName
                    hidDeptId.Value = .DeptId
                    txtLogin.Value = .Login
                    txtPhone.Value = .MobilePhone
                    txtEmail.Value = .Email
                    ' The display name falls back to the full name when it is empty.
                    txtDispName.Text = IIf(.DispName = "", .Name, .DispName)
                    selState.SelectedIndex = .AccState

                    ' The outer contact fields are filled only when the user is outer and the page
                    ' was opened with isOuter=1.
                    If .IsOuter And ViewState("isOuter") Then
                        txtComName.Value = .OuterInfo.Company
                        txtAddress.Value = .OuterInfo.Address
                        txtCode.Value = .OuterInfo.Zipcode
                        txtTel.Value = .OuterInfo.Telephone
                    End If

                    If .IpList <> "" Then
                        chkIP.Checked = True
                        txtIp.Value = .IpList
                    End If

                    chkNotSynLogin.Checked = Not .SynLogin
                    chkNoUpdPwdSelf.Checked = .PwdNoChange
                    chkOffConnection.Checked = oUser.ExitOnNewLogin

                    ' The off-connection checkbox is usable only while sync login is turned off.
                    If chkNotSynLogin.Checked Then
                        chkOffConnection.Attributes.Remove("disabled")
                    Else
                        chkOffConnection.Attributes.Add("disabled", "true")
                    End If

                    ' OTP values are copied only when the site has OTP enabled. Otherwise those
                    ' controls keep their defaults.
                    If oHome.UseOtpAuth Then
                        chkUseOTPAuth.Checked = .UseOtpAuth
                        txtOTPAuth.Value = .OtpTokenId
                    End If

                    ' A built-in user has the identity fields locked and the superior tab hidden,
                    ' and skips showSuperInfo. The flag is passed on to showRoleInfo so that
                    ' built-in roles are shown checked and locked.
                    If .BuiltIn Then
                        isBuiltInUser = True

                        txtFirstName.Disabled = True
                        txtLastName.Disabled = True
                        txtName.Enabled = False
                        txtDept.Disabled = True
                        btnSelDept.Disabled = True
                        txtLogin.Disabled = True
                        tdTab2.Style.Add("display", "none")
                    Else
                        showSuperInfo(oUser)
                    End If
                End With

                showRoleInfo(oUser, isBuiltInUser)
            End If

            ' This runs for new and existing users alike, so the token box is disabled whenever
            ' the OTP checkbox is clear.
            txtOTPAuth.Disabled = Not chkUseOTPAuth.Checked

            If oHome.UseOtpAuth Then
                ' checkOtpAuth reads this display value on save to decide whether to copy the OTP
                ' fields into the user.
                tdOtpAuth.Style.Add("display", "")
            Else
                tdOtpAuth.Style.Add("display", "none")
            End If
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Exit Sub
        Finally
            oUser = Nothing
            oHome = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Loads the user's manager setting through GetManager and checks the matching radio: super, no
    ''' superior, a role within a department, or a specific user. For the role case it also selects
    ''' the role in selRole and shows the department name and id. For the user case it selects the
    ''' user in selUser. superState runs at the end so the enabled controls match the checked radio.
    ''' </summary>
    Private Sub showSuperInfo(ByVal oUser As ESUser)
        Dim userId As Integer
        Dim mgrType As CESEnum_MgrType
        Dim i As Integer
        Dim repo As New ESUserRepo

        repo.Connect(Me.thisConn.m_stateForEsCore3, "", "")

        If Not repo.GetManager(oUser) Then
            errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
            Exit Sub
        End If

        mgrType = oUser.UserMgr.MgrType
        userId = oUser.UserMgr.MgrId

        If (oUser.UserMgr.MgrType = CESEnum_MgrType.ROLE_MGR_TYPE_SUPER) Then
            rdoSuperRole.Checked = True

        ElseIf (oUser.UserMgr.MgrType = CESEnum_MgrType.ROLE_MGR_TYPE_NOSUPER) Then
            rdoNoSuper.Checked = True

        ElseIf (oUser.UserMgr.MgrType = CESEnum_MgrType.ROLE_MGR_TYPE_THISROLE) Then
            rdoThisRole.Checked = True

            For i = 0 To selRole.Items.Count - 1
                ' List values are strings, so converting to Double lets them compare with the
                ' numeric RoleId. If no item matches, the selection is left as it is.
                If CType(selRole.Items(i).Value, Double) = oUser.UserMgr.RoleId Then
                    selRole.SelectedIndex = i

                    Exit For
                End If
            Next

            Dim oDept As New ESDept
            Dim repoDept As New ESDeptRepo

            Try
                repoDept.Connect(Me.thisConn.m_stateForEsCore3, "", "")
                ' A failed department lookup is reported but does not end the method.
                ' hidSuperDeptId is still set below.
                oDept = repoDept.GetOne(oUser.UserMgr.DeptId)
                If oDept Is Nothing Then
                    errWindow.errDebug(Me, repoDept.ErrNumber, repoDept.ErrDescription, True)
                    Exit Try
                End If

                txtSuperDept.Value = oDept.Name
            Catch ex As Exception
                errWindow.errDebug(Me, -3001, ex.Message, True)
            Finally
                oDept = Nothing
            End Try

            hidSuperDeptId.Value = oUser.UserMgr.DeptId
        ElseIf mgrType = CESEnum_MgrType.ROLE_MGR_TYPE_USER Then
            rdoPerson.Checked = True

            For i = 0 To selUser.Items.Count - 1
                ' If BuildSuperUsers filtered the stored superior out of selUser, no item matches
                ' and nothing is selected.
                If CType(selUser.Items(i).Value, Double) = userId Then
                    selUser.SelectedIndex = i

                    Exit For
                End If
            Next
        End If

        superState()
    End Sub
    ''' <summary>
    ''' Checks the grid boxes for the user's roles. The role ids are joined with commas at both
    ''' ends: roles 4 and 12 give ",4,12,", so a search for ",4," cannot match inside ",14,". For a
    ''' built-in user, rows flagged builtIn are checked and locked. Other rows are checked when
    ''' their id is found and cleared otherwise.
    ''' </summary>
    Private Sub showRoleInfo(ByVal oUser As ESUser, ByVal isBuiltInUser As Boolean)
        Dim i As Integer
        Dim userRolesStr As String = ","
        Dim repo As New ESUserRepo

        Try
            repo.Connect(Me.thisConn.m_stateForEsCore3, "", "")
            If repo.GetRoles(oUser) Then
                For i = 0 To oUser.Roles.Count - 1
                    userRolesStr &= oUser.Roles.Item(i).RoleId & ","
                Next
            Else
                errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
            End If

            ' When the user has no roles the string stays "," and the grid is left as bound.
            If (grd.Items.Count > 0) And (Not userRolesStr = ",") Then
                For i = 0 To grd.Items.Count - 1
                    If ((grd.Items(i).Cells(3).Text = "1") And isBuiltInUser) Then
                        ' The checkbox is read as the second control in cell 0, the same position
                        ' btnOk_Click reads.
                        CType(grd.Items(i).Cells(0).Controls(1), HtmlInputCheckBox).Checked = True
                        CType(grd.Items(i).Cells(0).Controls(1), HtmlInputCheckBox).Disabled = True
                    ElseIf (InStr(userRolesStr, "," & grd.Items(i).Cells(1).Text & ",") > 0) Then
                        CType(grd.Items(i).Cells(0).Controls(1), HtmlInputCheckBox).Checked = True
                        CType(grd.Items(i).Cells(0).Controls(1), HtmlInputCheckBox).Disabled = False
                    Else
                        CType(grd.Items(i).Cells(0).Controls(1), HtmlInputCheckBox).Checked = False
                        CType(grd.Items(i).Cells(0).Controls(1), HtmlInputCheckBox).Disabled = False
                    End If
                Next
            End If
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Saves the form. Valid runs first, and on failure the client script onClickRdo runs again to
    ''' restore the radio-dependent layout. An existing user is reloaded and overwritten with the
    ''' form values, while a new user starts as an empty ESUser. OTP, department, uniqueness,
    ''' superior and roles are handled in that order, and any failure reports and returns before
    ''' Save.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim userRepo As New ESUserRepo
        Dim deptRepo As New ESDeptRepo
        Dim oUser As New ESUser
        Dim oDept As New ESDept
        Dim errDesc As String
        Dim sMsg As String

        If Not Valid() Then
            Dim sFunction As String = "onClickRdo()"
            errWindow.innerScript(Me, sFunction, "JavaScript", "showMsgClientScript", True, 1)
            Exit Sub
        End If

        Try
            userRepo.Connect(Me.thisConn.m_stateForEsCore3, "", "")

            If ViewState("userId") <> "" Then
                oUser = userRepo.GetOne(ViewState("userId"), Nothing, False, False, False, False, Nothing)
            End If

            With oUser
                ' checkOtpAuth compares the stored Login with the text in txtLogin, so it must run
                ' before .Login is overwritten below.
                If Not checkOtpAuth(oUser, sMsg) Then
                    errWindow.errDebug(Me, -3001, sMsg, True)
                    Exit Sub
                End If

                ' The department id comes from the hidden field as an Integer. The department's
                ' number and full name are then fetched so the saved user carries every department
                ' field.
                If Not txtDept.Value = "" Then
                    .DeptId = CType(hidDeptId.Value, Integer)
                    .DeptName = txtDept.Value
                    deptRepo.Connect(Me.thisConn.m_stateForEsCore3, "", "")
                    oDept = deptRepo.GetOne(.DeptId)
                    ' ErrNumber is used as a Boolean here, so any nonzero value stops the save.
                    If deptRepo.ErrNumber Then
                        errWindow.errDebug(Me, deptRepo.ErrNumber, deptRepo.ErrDescription, True)
                        Exit Sub
                    End If

                    .DeptNo = oDept.No
                    .DeptFullName = oDept.FullName
                End If

                .FirstName = txtFirstName.Value
                .LastName = txtLastName.Value
                ' The name comes from hidName, which showData seeds with the stored name, not from
                ' the txtName box.
                .Name = hidName.Value
                .DispName = txtDispName.Text.Trim
                .Login = txtLogin.Value

                ' The password is assigned only if txtPwd_TextChanged ran on this postback.
                ' Otherwise Pwd keeps whatever the user object held.
                If Not ViewState("pwdSet") Is Nothing AndAlso ViewState("pwdSet") = True Then
                    .Pwd = txtPwd.Text
                End If

                .MobilePhone = txtPhone.Value
                .Email = txtEmail.Value

                .ExitOnNewLogin = IIf(chkOffConnection.Checked, 1, 0)

                ' selState.Value is the string "0", "1" or "2" added in InitInfo.
                .AccState = selState.Value

                ' Outer info is rebuilt from the form only for a user already marked outer.
                ' IsOuter itself is never changed here.
                If .IsOuter Then
                    Dim oOuterInfo As ESCore3.CESType_UserOuterInfo
                    oOuterInfo.Company = txtComName.Value
                    oOuterInfo.Address = txtAddress.Value
                    oOuterInfo.Zipcode = txtCode.Value
                    oOuterInfo.Telephone = txtTel.Value

                    .OuterInfo = oOuterInfo
                End If

                .SynLogin = Not chkNotSynLogin.Checked

                If chkIP.Checked Then
                    .IpList = txtIp.Value
                Else
                    .IpList = ""
                End If

                .PwdNoChange = chkNoUpdPwdSelf.Checked
            End With

            ' CheckUnique gets the fully filled user and returns its message through errDesc.
            If Not userRepo.CheckUnique(oUser, errDesc) Then
                errWindow.errDebug(Me, userRepo.ErrNumber, errDesc, True)
                Exit Sub
            End If

            Dim bNewUser As Boolean
            If ViewState("userId") = "" Then bNewUser = True

            ' setSuper writes the radio choice into oUser.UserMgr. On failure the user's own
            ' ErrNumber and ErrDescription are shown.
            If Not setSuper(oUser) Then
                errWindow.errDebug(Me, oUser.ErrNumber, oUser.ErrDescription, True)
                Exit Sub
            End If

            Dim oRoles As New ESUserRoles
            Dim oUserRole As ESUserRole
            Dim i As Integer
            Dim id As Integer = 0

            Try
                For i = 0 To grd.Items.Count - 1
                    If CType(grd.Items(i).Cells(0).Controls(1), HtmlInputCheckBox).Checked Then
                        oUserRole = New ESUserRole
                        With oUserRole
                            .UserId = oUser.Id
                            .RoleId = grd.Items(i).Cells(1).Text
                            .DeptIds = CType(grd.Items(i).Cells(4).Controls(3), TextBox).Text

                            ' A role with no department ids, or with only the user's own
                            ' department, is saved with DeptScope 2 and the user's department. Any
                            ' other list gets DeptScope 1 with the names from the first text box.
                            ' With hidDeptId "5", ids "" or "5" give scope 2, and "5,8" gives
                            ' scope 1. showRoleDep reads these same two scopes back.
                            If String.IsNullOrEmpty(.DeptIds) OrElse .DeptIds = hidDeptId.Value Then
                                .DeptIds = hidDeptId.Value
                                .DeptScope = 2
                                .DeptNames = txtDept.Value
                            Else
                                .DeptScope = 1
                                .DeptNames = CType(grd.Items(i).Cells(4).Controls(1), TextBox).Text
                            End If
                        End With

                        oRoles.Add(oUserRole)
                    End If
                Next

                oUser.Roles = oRoles

                If Not userRepo.Save(oUser, True, False, True, Nothing, Nothing, True) Then
                    errWindow.errDebug(Me, userRepo.ErrNumber, userRepo.ErrDescription, True)
                    Exit Sub
                End If
            Catch ex As Exception
                errWindow.errDebug(Me, -3001, ex.Message, True)
                Exit Sub
            Finally
                oRoles = Nothing
            End Try

            ' The script is written straight into the response and calls into the parent frame
            ' only after Save succeeded.
            Response.Write("<script type='text/javascript' language='javascript'>" _
            & "window.parent.ReturnUsersSet(true);</script>")
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            ' The outer Catch also reruns onClickRdo, as the validation failure path does.
            Dim sFunction As String = "onClickRdo()"
            errWindow.innerScript(Me, sFunction, "JavaScript", "showMsgClientScript", True, 1)
            Exit Sub
        Finally
            oUser = Nothing
            oDept = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Checks the form in order and stops at the first failure, showing one message. Name and login
    ''' are required. The role option needs a role and a superior department, and the person option
    ''' needs a chosen user. IP text is required when IP restriction is on, and any IP text must
    ''' pass publicCls.checkIPList, whose error text is placed between two messages.
    ''' </summary>
    Private Function Valid() As Boolean
        If hidName.Value = "" Or txtLogin.Value = "" Then
            errWindow.errDebug(Me, -3001, mRm.GetString("S00748"), True)

            Return False
        End If

        If rdoThisRole.Checked Then
            If selRole.Value = "" Then
                errWindow.errDebug(Me, -3001, mRm.GetString("S00749"), True)

                Return False
            End If

            If txtSuperDept.Value = "" Then
                errWindow.errDebug(Me, -3001, mRm.GetString("S00750"), True)

                Return False
            End If
        End If

        If rdoPerson.Checked And selUser.SelectedIndex = -1 Then
            errWindow.errDebug(Me, -3001, mRm.GetString("S00751"), True)

            Return False
        End If

        If chkIP.Checked And txtIp.Value = "" Then
            errWindow.errDebug(Me, -3001, mRm.GetString("S00752"), True)

            Return False
        End If

        Dim errIp As String
        ' This test runs even when chkIP is clear, since it looks only at whether the box has
        ' text.
        If Not txtIp.Value = "" And Not publicCls.checkIPList(txtIp.Value, errIp) Then
            errWindow.errDebug(Me, -3001, mRm.GetString("S00760") & errIp & mRm.GetString("S00761"), True)

            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Compares the stored OTP state (UseOtpAuth, OtpTokenId, Login) with the form, taking txtLogin
    ''' as the login to bind. It unbinds the old login and token when the user had OTP and the login
    ''' changed, OTP was unchecked, or the token changed. It binds the new pair when OTP is checked
    ''' and the login changed, OTP was off before, or the token changed. The ESOtpAuth object is
    ''' created only when one of these is needed.
    ''' </summary>
    Private Function checkOtpAuth(ByRef oUser As ESUser, ByRef sMsg As String) As Boolean
        Dim bUnbind As Boolean
        Dim bBind As Boolean
        Dim oOtpAuth
        Dim bindInfo As String
        Dim unbindInfo As String
        Dim errre As Long
        Dim loginBefore As String = txtLogin.Value

        Try
            With oUser
                ' Example: stored login a with token T1, and form login a with token T2 and OTP
                ' checked. Both the unbind of "a,T1" and the bind of "a,T2" then run.
                If .UseOtpAuth And (Not .Login = loginBefore Or (.Login = loginBefore _
                    And (Not chkUseOTPAuth.Checked Or (chkUseOTPAuth.Checked And _
                    (Not .OtpTokenId = txtOTPAuth.Value))))) Then
                    bUnbind = True
                    unbindInfo = .Login & "," & .OtpTokenId
                End If

                If chkUseOTPAuth.Checked And (Not .Login = loginBefore Or (.Login = loginBefore _
                    And (Not .UseOtpAuth Or (.UseOtpAuth And (Not .OtpTokenId = _
                    txtOTPAuth.Value))))) Then
                    bBind = True
                    bindInfo = loginBefore & "," & txtOTPAuth.Value
                End If

                If bUnbind OrElse bBind Then
                    oOtpAuth = New CoESDBAdapterLib.ESOtpAuth
                End If

                ' Unbinding runs before binding. A nonzero code from either shows a message, and
                ' Exit Try skips setting checkOtpAuth to True, so the function returns its default
                ' False.
                If bUnbind Then
                    ' The pair is split back on the comma into the login and the token id.
                    Dim aryLoginName = Split(unbindInfo, ",")
                    errre = oOtpAuth.OtpUnbindUser(thisConn.m_stateForEsCore3.server, _
                        thisConn.m_stateForEsCore3.port, aryLoginName(0), aryLoginName(1), _
                        Server.MapPath("."))
                    If (errre <> 0) Then
                        errWindow.errDebug(Me, -3001, _
                        mRm.GetString("S00753") & CStr(errre), True)
                        Exit Try
                    End If
                End If

                If bBind Then
                    Dim aryLoginName = Split(bindInfo, ",")
                    errre = oOtpAuth.OtpBindUser(thisConn.m_stateForEsCore3.server, _
                        thisConn.m_stateForEsCore3.port, aryLoginName(0), aryLoginName(1), _
                        Server.MapPath("."))
                    If (errre <> 0) Then
                        errWindow.errDebug(Me, -3001, _
                        mRm.GetString("S00754") & CStr(errre), True)
                        Exit Try
                    End If
                End If

                ' OTP fields are copied into the user only when showData left the OTP cell
                ' visible.
                If tdOtpAuth.Style.Item("display") = "" Then
                    .UseOtpAuth = chkUseOTPAuth.Checked
                    .OtpTokenId = IIf(chkUseOTPAuth.Checked, txtOTPAuth.Value, "")
                End If
            End With

            checkOtpAuth = True
        Catch ex As Exception
            ' sMsg is set only here, from the exception text.
            sMsg = ex.Message
            errWindow.errDebug(Me, -3001, ex.Message, True)
            checkOtpAuth = False
        Finally
            oOtpAuth = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Turns the checked superior radio into oUser.UserMgr. The role and department ids are set
    ''' only for the role option and the user id only for the person option; the rest stay 0. An
    ''' empty hidSuperDeptId becomes 0. If no radio is checked, mgrType keeps the enum's default
    ''' value.
    ''' </summary>
    Private Function setSuper(ByRef oUser As ESUser) As Boolean
        Dim mgrType As CESEnum_MgrType
        Dim roleId As Integer = 0
        Dim deptId As Integer = 0
        Dim userId As Integer = 0

        Try
            If rdoSuperRole.Checked Then
                mgrType = CESEnum_MgrType.ROLE_MGR_TYPE_SUPER
            ElseIf rdoNoSuper.Checked Then
                mgrType = CESEnum_MgrType.ROLE_MGR_TYPE_NOSUPER
            ElseIf rdoThisRole.Checked Then
                mgrType = CESEnum_MgrType.ROLE_MGR_TYPE_THISROLE
                ' With no selection SelectedIndex is -1, which throws into the Catch and makes the
                ' function return False.
                roleId = selRole.Items.Item(selRole.SelectedIndex).Value

                If hidSuperDeptId.Value = "" Then
                    deptId = 0
                Else
                    deptId = hidSuperDeptId.Value
                End If
            ElseIf rdoPerson.Checked Then
                mgrType = CESEnum_MgrType.ROLE_MGR_TYPE_USER
                userId = selUser.Items.Item(selUser.SelectedIndex).Value
            End If

            With oUser.UserMgr
                .MgrType = mgrType
                .RoleId = roleId
                .DeptId = deptId
                .MgrId = userId
            End With

            Return True
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Marks the password box as edited so btnOk_Click assigns the new password. Change events fire
    ''' before the click event on the same postback.
    ''' </summary>
    Private Sub txtPwd_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPwd.TextChanged
        ViewState("pwdSet") = True
    End Sub
    ''' <summary>
    ''' For an existing user, fills the department text boxes in each grid row whose role the user
    ''' holds. DeptScope 1 shows the role's own id and name lists, scope 2 shows the user's
    ''' department, and scope 0 leaves the boxes empty. Any other scope throws into the Catch.
    ''' </summary>
    Protected Sub showRoleDep()
        Dim oUser As New ESUser
        Dim repo As New ESUserRepo
        Dim i, j As Integer

        Try
            If ViewState("userId") = "" Then Exit Sub

            repo.Connect(Me.thisConn.m_stateForEsCore3, "", "")
            oUser = repo.GetOne(ViewState("userId"), Nothing, False, False, False, False, Nothing)
            If oUser Is Nothing Then
                errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
                Exit Sub
            End If

            If repo.GetRoles(oUser) Then
                If grd.Items.Count > 0 Then
                    For i = 0 To grd.Items.Count - 1
                        For j = 0 To oUser.Roles.Count - 1
                            ' Cell 1 holds the role id as text, so converting to Double lets it
                            ' match the numeric RoleId.
                            If CType(grd.Items(i).Cells(1).Text, Double) = oUser.Roles.Item(j).RoleId Then
                                With oUser.Roles.Item(j)
                                    If .DeptScope = 1 Then
                                        ' Controls(3) holds the ids and Controls(1) the names, the
                                        ' same positions btnOk_Click reads when saving.
                                        CType(grd.Items(i).Cells(4).Controls(3), TextBox).Text = .DeptIds
                                        CType(grd.Items(i).Cells(4).Controls(1), TextBox).Text = .DeptNames
                                    ElseIf .DeptScope = 2 Then
                                        CType(grd.Items(i).Cells(4).Controls(3), TextBox).Text = oUser.DeptId
                                        CType(grd.Items(i).Cells(4).Controls(1), TextBox).Text = oUser.DeptName
                                    ElseIf .DeptScope <> 0 Then
                                        Throw New Exception("unknow deptScope " & .DeptScope)
                                    End If
                                End With
                            End If
                        Next
                    Next
                End If
            Else
                errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
                Exit Sub
            End If
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Exit Sub
        Finally
            oUser = Nothing
        End Try
    End Sub
End Class
End Namespace
