' Drives the page that creates or edits a role: its name and description, an optional department
' restriction, an optional superior role and the role's member users. On the first request the
' query string is stored in ViewState, the superior-role list and the department tree are built,
' and only then is the stored role loaded, because showData checks tree nodes that BuildTree must
' already have created. On every postback only setStyle runs, so the controls keep the client's
' choices. btnOk_Click calls valid, which also collects the checked departments into the page
' fields, and then saves the role twice through one accessor before committing.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Namespace ESWeb10.ESWeb10
Partial Public Class sysRole
    Inherits ESBasePage
    ''' <summary>
    ''' Comma-joined values of the checked tree nodes, still carrying their T or O prefix; selDept
    ''' fills it inside valid and btnOk_Click strips the prefixes before saving.
    ''' </summary>
    Private sDeptIds As String
    Private sDeptNames As String
    ''' <summary>
    ''' Set by selDept when at least one tree node is checked; valid reads it to reject a department
    ''' restriction that has no department.
    ''' </summary>
    Private hasDept As Boolean = False
    ''' <summary>
    ''' Shared by showData, GetAclUsers and btnOk_Click. The initializer gives each request a fresh
    ''' role, which is what a brand-new role is saved from; the Finally blocks of showData and
    ''' btnOk_Click set it to Nothing.
    ''' </summary>
    Private oRole As ESRole = New ESRole
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Exit Sub
        End If
        If Not mRm Is Nothing Then
            Page.DataBind()
        End If
        ' On a postback the tree, grid and fields come back from view state, so loading them again
        ' would overwrite what the user changed.
        If Not IsPostBack Then
            InitData()
            InitInfo()
            Dim home As New ESHome
            Dim pHome As New ESHomeRepo
            pHome.Connect(thisConn.m_stateForEsCore3, "", "")
            home = pHome.GetOne(True)
            ' hidIsOuter gets 1 when outer departments are allowed and 0 otherwise, for the client
            ' side.
            hidIsOuter.Value = IIf(home.AllowOuter, 1, 0)
            home = Nothing

            ' BuildTree must run before showData, since setCheckDept inside showData can only
            ' check nodes that already exist.
            BuildTree()
            showData()
        Else
            setStyle()
        End If
    End Sub

    ''' <summary>
    ''' A missing roleId or roleName becomes an empty string; an empty roleName is what marks the
    ''' page as creating a new role everywhere else.
    ''' </summary>
    Private Sub InitData()
        If Not Request.QueryString("roleId") Is Nothing Then
            ViewState.Item("roleId") = Request.QueryString("roleId")
        Else
            ViewState.Item("roleId") = ""
        End If
        If Not Request.QueryString("roleName") Is Nothing Then
            ViewState.Item("roleName") = Server.UrlDecode(Request.QueryString("roleName"))
        Else
            ViewState.Item("roleName") = ""
        End If
    End Sub

    Private Sub InitInfo()
        setStyle()
        '加载角色，授权首先加载当前角色信息
        setSelUsers()
    End Sub

    '根据是否选中相应的设置进行页面是否选中
    Private Sub setStyle()
        ' The superior-role list is usable only when rdoRoleSuper is checked; txtDept and
        ' btnSelDept follow rdotxtDept.
        Dim isCheck As Boolean = rdoRoleSuper.Checked
        selRoles.Disabled = Not isCheck
        txtDept.Disabled = Not isCheck

        isCheck = rdotxtDept.Checked
        txtDept.Disabled = Not isCheck
        btnSelDept.Disabled = Not isCheck

        ' A built-in role never gets a superior role, so the choice is locked whatever the radio
        ' buttons hold.
        If hidBuiltIn.Value = "1" Then
            rdoRoleSuper.Enabled = False
        End If
    End Sub

    '加载角色信息
    Private Sub setSelUsers()
        Dim oRoles As New ESRoles
        Dim pRole As New ESRoleRepo
        Try
            pRole.Connect(thisConn.m_stateForEsCore3, "", "")
            ' Each role from the list is offered as a superior role only if it can be assigned, is
            ' not built in and is not the role being edited, so a role cannot pick itself.
            oRoles = pRole.GetList(False, "", True, True)
            If oRoles Is Nothing Then
                errWindow.errDebug(Me, pRole.ErrNumber, pRole.ErrDescription, True)
                Exit Sub
            End If
            If oRoles.Count = 0 Then Exit Sub
            Dim i As Integer
            For i = 0 To oRoles.Count - 1
                Dim oRole As ESRole = oRoles.Item(i)
                If oRole.CanAssign And Not oRole.BuiltIn And oRole.Name <> ViewState("roleName") Then
                    Dim oItem As New ListItem()
                    oItem.Text = oRole.Name
                    oItem.Value = oRole.Id
                    selRoles.Items.Add(oItem)
                End If
                oRole = Nothing
            Next
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
        Finally
            oRoles = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Nothing is loaded for a new role (empty roleName); the member grid is still built from the
    ''' page's fresh role.
    ''' </summary>
    Private Sub showData()
        Dim pRole As New ESRoleRepo
        Try
            If ViewState("roleName") <> "" Then
                pRole.Connect(thisConn.m_stateForEsCore3, "", "")
                ' The role is read by the numeric roleId here, whereas btnOk_Click reads it again
                ' by roleName.
                oRole = pRole.GetOne(CInt(ViewState("roleId")), True)
                If oRole Is Nothing Then
                    errWindow.errDebug(Me, pRole.ErrNumber, pRole.ErrDescription, True)
                    Exit Sub
                End If
                If ViewState("roleName") = "Everyone" Then
                    btnAdd.Disabled = True
                    btnDel.Disabled = True
                Else
                    btnAdd.Disabled = False
                    btnDel.Disabled = False
                End If
                '显示角色
                With oRole
                    txtName.Value = .Name
                    txtDesc.Value = .Description
                    tvTreeView.Attributes.Remove("disabled")

                    ' Any RestrictDept value other than 1 shows as all departments; with 1, the
                    ' saved ids are checked in the tree that BuildTree created.
                    If .RestrictDept <> 1 Then
                        rdoAllDept.Checked = True
                    Else
                        rdoCheckDept.Checked = True
                        setCheckDept(.RestrictDeptIds)
                    End If

                    ' A built-in role shows only its name, description, restriction and members;
                    ' the superior-role settings are skipped. The Return still runs the Finally,
                    ' after GetAclUsers has used oRole.
                    If .BuiltIn = True Then
                        hidBuiltIn.Value = "1"
                        txtName.Disabled = True
                        txtDesc.Disabled = True
                        rdoRoleSuper.Enabled = True
                        setStyle()
                        GetAclUsers()
                        Return
                    End If
                    rdoNoSuper.Checked = Not .HasSuperRole
                    rdoRoleSuper.Checked = .HasSuperRole

                    If .HasSuperRole = True Then
                        selRoles.Value = .SuperRoleId
                    End If

                    ' SuperDeptType maps 0, 1 and 2 to any department, the same department and one
                    ' named department; only type 2 carries a department name and id.
                    rdoAnyDept.Checked = (.SuperDeptType = 0)
                    rdoSameDept.Checked = (.SuperDeptType = 1)
                    rdotxtDept.Checked = (.SuperDeptType = 2)
                    If .SuperDeptType = 2 Then
                        txtDept.Value = .SuperDeptName
                        hidDeptIds.Value = .SuperDeptId
                    End If

                    setStyle()
                End With
            End If
            GetAclUsers()
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Exit Sub
        Finally
            ' Clearing the field here means a later handler in the same request must load the role
            ' again, as btnOk_Click does.
            oRole = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Turns the users of oRole into a DataTable and binds it to the grid. The column order
    ''' matters: grd_itemDataBound addresses the cells by index.
    ''' </summary>
    Private Sub GetAclUsers()
        Try
            Dim dv As DataView
            Dim i, n As Integer
            Dim oRow As DataRow
            Dim oUser As ESRoleUser
            Dim dt As New DataTable, sBuiltIn As String = ""
            Dim columnId As New DataColumn("id", GetType(String))
            ' Three headers are localized strings, while id, BuiltIn and deptIds keep fixed names.
            Dim columnUserName As DataColumn = New DataColumn(mRm.GetString("S00321"), GetType(String))
            Dim columnLogin As DataColumn = New DataColumn(mRm.GetString("S00630"), GetType(String))
            Dim columnDeptName As DataColumn = New DataColumn(mRm.GetString("S00328"), GetType(String))
            Dim columnBuiltIn As DataColumn = New DataColumn("BuiltIn", GetType(String))
            Dim columnDeptIds As DataColumn = New DataColumn("deptIds", GetType(String))
            With dt
                .Columns.Add(columnId)
                .Columns.Add(columnUserName)
                .Columns.Add(columnLogin)
                .Columns.Add(columnDeptName)
                .Columns.Add(columnBuiltIn)
                .Columns.Add(columnDeptIds)
            End With
            '加载oRole中的Users到dt中
            n = oRole.Users.Count
            If n > 0 Then
                For i = 0 To n - 1
                    oUser = oRole.Users.Item(i)
                    oRow = dt.NewRow()
                    oRow(0) = oUser.UserId
                    oRow(1) = oUser.UserName
                    oRow(2) = oUser.Login
                    oRow(3) = oUser.DeptNames
                    ' BuiltIn is stored as 1 or 0 in text; grd_itemDataBound compares the rendered
                    ' cell text with "1".
                    oRow(4) = IIf(oUser.BuiltIn = True, 1, 0)
                    oRow(5) = oUser.DeptIds
                    dt.Rows.Add(oRow)
                    ' Built-in members are gathered only for a built-in role. For example, users 5
                    ' and 9 give ",5,9", and Mid drops the leading comma to leave "5,9".
                    If oUser.BuiltIn And hidBuiltIn.Value = "1" Then
                        sBuiltIn = sBuiltIn & "," & oUser.UserId
                    End If
                    oUser = Nothing
                Next
            End If
            'Everyone角色，不能添加相应人员
            If ViewState("roleName") = "Everyone" Or ViewState("roleName") = "Creator" Then
                btnAdd.Disabled = True
                btnDel.Disabled = True
                btnOk.Enabled = False
            Else
                btnAdd.Disabled = False
                btnDel.Disabled = False
                btnOk.Enabled = True
            End If
            dv = New DataView(dt)
            builtInIds.Value = Mid(sBuiltIn, 2)
            With grd
                .Width = Unit.Parse("100%")
                .AutoGenerateColumns = True
                .CellPadding = 0
                .CellSpacing = 0
                .HeaderStyle.BackColor = System.Drawing.Color.FromName("#c9d7e4")
                .HeaderStyle.Height = Unit.Parse("24px")
                .DataSource = dv
                ' The handler is attached on each call; the grid is bound by this method only.
                AddHandler .ItemDataBound, AddressOf grd_itemDataBound
                .DataBind()
            End With
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Exit Sub
        Finally

        End Try
    End Sub

    Private Sub grd_itemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        e.Item.Cells(0).Width = Unit.Parse("40px")
        e.Item.Cells(1).Style.Add("display", "none")
        '内置加载的人员或者everyone角色 以外的人员在grid中第一个：全部不能选择，并选中
        If (hidBuiltIn.Value = "1" And e.Item.Cells(5).Text = "1") Or
            (e.Item.ItemIndex > 0 And ViewState("roleName") = "Everyone") Then
            ' Built-in members of a built-in role, and every Everyone row after the first, are
            ' shown as checked and locked. The header's ItemIndex is -1 and its BuiltIn cell holds
            ' the column name, so the header never matches.
            CType(e.Item.Cells(0).Controls(1), System.Web.UI.HtmlControls.HtmlInputCheckBox).Checked = True
            CType(e.Item.Cells(0).Controls(1), System.Web.UI.HtmlControls.HtmlInputCheckBox).Disabled = True
        End If
        ' The BuiltIn and deptIds cells stay in the page for client script but are hidden; the
        ' header cells are hidden too, because this runs before the header check.
        e.Item.Cells(5).Style.Add("display", "none")
        e.Item.Cells(6).Style.Add("display", "none")
        Dim sDeptName As String
        Dim txt As New TextBox, btn As New HtmlButton
        ' Only data rows get the department picker; the header keeps its plain text.
        If e.Item.ItemType = ListItemType.Header Then Exit Sub

        sDeptName = e.Item.Cells(4).Text
        btn.Style.Add("width", "25px")
        btn.InnerText = "..."
        ' The button returns false, so clicking it opens the client-side department chooser
        ' without posting the page back.
        btn.Attributes.Add("onclick", "getSelectDepts(0,this);return false;")

        txt.Style.Value = "border-style: none;width:80%;"
        ' DataGrid renders an empty cell as "&nbsp;".
        txt.Text = IIf(sDeptName = "&nbsp;", "", sDeptName)
        txt.ReadOnly = True
        e.Item.Cells(4).Controls.Add(btn)
        e.Item.Cells(4).Controls.Add(txt)
    End Sub

    ''' <summary>
    ''' The tree's checked departments reach sDeptIds only through valid, so valid must run first.
    ''' On failure the role is shown again and nothing is saved.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
        If valid() = False Then
            showData()
            Exit Sub
        End If
        Dim dba As CLDBCommon.IDBAccessor
        Dim pRole As New ESRoleRepo
        Try
            dba = DBHelper.CreateDba(thisConn.m_stateForEsCore3)
            pRole.Connect(thisConn.m_stateForEsCore3, "", "")
            ' For an existing role the stored record is read again by name, so only the fields set
            ' below change; a new role starts from the fresh field instance.
            If ViewState("roleName") <> "" Then
                oRole = pRole.GetOne(ViewState("roleName").ToString(), False)
            End If

            With oRole
                .Name = txtName.Value
                .Description = txtDesc.Value

                If ViewState("roleName") = "" Then
                    .CreUid = thisConn.m_stateForEsCore3.loginInfo.userId
                    .CreUName = thisConn.m_stateForEsCore3.loginInfo.userName
                Else
                    .UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId
                    .UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName
                End If
                ' The ids are saved only when the restriction is on. Prefixes are removed, so
                ' "T3,O7" is saved as "3,7".
                .RestrictDept = IIf(rdoCheckDept.Checked, 1, 0)
                If .RestrictDept <> 0 Then
                    .RestrictDeptIds = sDeptIds.Replace("T", "").Replace("O", "")
                    .RestrictDeptNames = sDeptNames
                End If
                .HasSuperRole = rdoRoleSuper.Checked
                If .HasSuperRole Then
                    ' SelectedIndex is valid here because valid has rejected an empty selRoles
                    ' value.
                    .SuperRoleId = CInt(selRoles.Items(selRoles.SelectedIndex).Value)
                    .SuperRoleName = selRoles.Items(selRoles.SelectedIndex).Text
                    ' Switch returns the value paired with the first true condition, so the
                    ' checked radio button gives 0, 1 or 2.
                    .SuperDeptType = Interaction.Switch(rdoAnyDept.Checked, 0, rdoSameDept.Checked, 1, rdotxtDept.Checked, 2)
                    If .SuperDeptType = 2 Then
                        If hidDeptIds.Value = "" Then
                            .SuperDeptId = 0
                        Else
                            .SuperDeptId = CInt(hidDeptIds.Value)
                        End If
                    End If
                Else
                    .SuperRoleId = 0
                    .SuperRoleName = ""
                    .SuperDeptType = 0
                    .SuperDeptId = 0
                End If
                Dim sMsg As String
                ' Uniqueness is checked before any write, and the handler ends with an error
                ' message if it fails.
                If pRole.CheckUnique(oRole, sMsg) = False Then
                    errWindow.errDebug(Me, -3001, sMsg, True)
                    Exit Sub
                End If

                ' The first Save stores the role record itself through the shared accessor; the
                ' member list is replaced and saved again below.
                If pRole.Save(oRole, dba) = False Then
                    errWindow.errDebug(Me, pRole.ErrNumber, pRole.ErrDescription, True)
                    Exit Sub
                End If

                Dim oUsers As New ESRoleUsers, oUser As ESRoleUser, oEs As New ESUser
                Dim userRoleListRepo As New ESUserRoleRepo
                Dim pUser As New ESUserRepo
                userRoleListRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                pUser.Connect(thisConn.m_stateForEsCore3, "", "")
                Dim strUserInfo As String
                ' hidUserInfo holds one record per member, separated by "|", with fields separated
                ' by ";": id, name, login, department names, an unused field, then department ids.
                ' An empty value leaves p as Nothing, so the role is saved with no members.
                strUserInfo = hidUserInfo.Value
                Dim p As Array, m As Integer
                If strUserInfo <> "" Then
                    p = strUserInfo.Split("|")
                End If
                If Not p Is Nothing AndAlso p.Length > 0 Then
                    For m = 0 To p.Length - 1
                        Dim q As Array = p(m).ToString().Split(";")
                        oUser = New ESRoleUser
                        ' The user's own department is loaded to tell a member scoped to its home
                        ' department from one scoped to other departments.
                        oEs = pUser.GetOne(CInt(q(0)), Nothing, False, False, False, False, Nothing)
                        With oUser
                            .UserId = q(0)
                            .UserName = q(1)
                            ' A single space marks an empty department list. With no departments
                            ' the scope is 0. If the user's department is 4, ids "4" give scope 2
                            ' and ids "4,9" give scope 1.
                            .DeptIds = IIf(q(5) = " ", "", q(5))
                            If String.IsNullOrEmpty(.DeptIds) Then
                                .DeptScope = 0
                                .DeptNames = ""
                            ElseIf .DeptIds = CStr(oEs.DeptId) Then
                                .DeptScope = 2
                                .DeptNames = q(3)
                            Else
                                .DeptScope = 1
                                .DeptNames = q(3)
                            End If
                            .Login = q(2)
                        End With
                        oUsers.Add(oUser)
                    Next
                End If
                '重新对用户赋值
                oRole.Users = oUsers
                oUsers = Nothing
                oUser = Nothing
                oEs = Nothing
                ' The second Save writes the member list set just above; any failure returns
                ' before CommitTrans.
                If pRole.Save(oRole, dba) = False Then '保存用户与角色之间关系到角色表中 
                    errWindow.errDebug(Me, pRole.ErrNumber, pRole.ErrDescription, True)
                    Exit Sub
                End If

                ' The commit is reached only after both saves succeed.
                dba.CommitTrans()

            End With

            ' The parent window is told that the role was saved; the error paths do not make this
            ' call.
            Response.Write("<script type='text/javascript' language='javascript'>window.parent.setRoleAfter(true);</script>")
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Exit Sub
        Finally
            dba = Nothing
            oRole = Nothing
        End Try
    End Sub 'btnOk_Click

    ''' <summary>
    ''' Joins the hidden id cell of every grid row with commas, for example ids 3 and 8 give "3,8";
    ''' it returns an empty string when the div or the grid is empty.
    ''' </summary>
    Private Function GetUsers() As String
        If divAclUsers.Controls.Count = 0 Then
            GetUsers = ""
            Exit Function
        End If
        If grd.Items.Count = 0 Then
            GetUsers = ""
            Exit Function
        End If
        Dim i As Integer, sUserIds As String
        For i = 0 To grd.Items.Count - 1
            sUserIds = sUserIds & "," & grd.Items(i).Cells(1).Text
        Next
        GetUsers = Mid(sUserIds, 2)
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure. Each department or superior-role
    ''' failure also runs showState on the client, with 1 for the department section and 2 for the
    ''' superior-role section.
    ''' </summary>
    Private Function valid() As Boolean
        If txtName.Value = "" Then
            errWindow.errDebug(Me, 683, mRm.GetString("S00683"), True)
            valid = False
            Exit Function
        End If
        ' Besides validating, this call fills sDeptIds, sDeptNames and hasDept, which btnOk_Click
        ' reads afterwards.
        selDept(tvTreeView.Nodes)
        'radio 选中部门时必须书记数据
        If rdoCheckDept.Checked = True And hasDept = False Then
            errWindow.errDebug(Me, 1037, mRm.GetString("S01037"), True)
            errWindow.innerScript(Me, "showState(1)", "JavaScript", "showMsgClientScript", True, 1)
            valid = False
        ElseIf rdoRoleSuper.Checked = True And selRoles.Value = "" Then
            errWindow.errDebug(Me, -3001, mRm.GetString("S00683"), True)
            errWindow.innerScript(Me, "showState(2)", "JavaScript", "showMsgClientScript", True, 1)
            valid = False
        ElseIf rdotxtDept.Checked = True And txtDept.Value = "" Then
            errWindow.errDebug(Me, -3001, mRm.GetString("S00684"), True)
            errWindow.innerScript(Me, "showState(2)", "JavaScript", "showMsgClientScript", True, 1)
            valid = False
        Else
            valid = True
        End If
    End Function

    Private Sub setCheckDept(ByVal deptIds As String)
        Dim oDept As New TreeNode
        ' Wrapping the list in commas lets every id be matched as ",id," without matching part of
        ' another id.
        deptIds = "," & deptIds & ","
        searchTvDept(tvTreeView.Nodes, deptIds)
    End Sub

    Private Sub searchTvDept(ByVal nodes As TreeNodeCollection, ByVal deptIds As String)
        If nodes Is Nothing Then Exit Sub
        Dim i As Integer, ptr As TreeNode
        For i = 0 To nodes.Count - 1
            ptr = nodes(i)
            '部门id前面加“,”并且后面加“,”，是为了符合判断条件，保证如在“1,12,33，分析比较
            Dim sWith As String = "," & CLng(Replace(Replace(ptr.Value, "T", ""), "O", "")) & ","
            ' Node values carry a T or O prefix, which is stripped first. Searching ",1,12,33,"
            ' finds node T12 as ",12," but not node T2 as ",2,".
            If InStr(deptIds, sWith) > 0 Then
                ptr.Checked = True
                '如果有选中的子节点，就展开所有父节点
                Dim pNode As TreeNode = ptr
                ' Every ancestor of a checked node is expanded so the check is visible when the
                ' page opens.
                While pNode.Parent IsNot Nothing
                    pNode.Parent.Expanded = True
                    pNode = pNode.Parent
                End While
            End If
            ' The search continues into the children of every node, checked or not, so the whole
            ' tree is visited.
            searchTvDept(ptr.ChildNodes, deptIds)
        Next
    End Sub

    ''' <summary>
    ''' One entry of the department hash: the key of its parent, the keys of its children and its
    ''' display text. It is a value type, so any change must be written back into the hash.
    ''' </summary>
    Structure nodeValue
        Public parent As String      '父节点id
        Public children() As String  '子节点id集合
        Public text As String        '显示值
    End Structure
    '绑定 部门 树
    Private Sub BuildTree()
        ' Departments come from the repository as a flat list and are linked into a hash of nodes
        ' keyed by "T" or "O" plus the id. Nodes are then added from the top keys, internal ones
        ' before outer ones.
        Dim oDepts As New ESDepts
        Dim pDept As New ESDeptRepo
        Dim hshDept As New Hashtable() '打开的深度层次(部门1-部门N)
        Dim a As Integer
        Try
            pDept.Connect(thisConn.m_stateForEsCore3, "", "")
            Dim home As New ESHome
            Dim pHome As New ESHomeRepo
            pHome.Connect(thisConn.m_stateForEsCore3, "", "")
            home = pHome.GetOne(True)

            ' Whether outer departments are listed depends on the AllowOuter setting of the home
            ' record.
            If home.AllowOuter Then
                oDepts = pDept.GetList(-1, "")
                If oDepts Is Nothing Then
                    errWindow.errDebug(Me, pDept.ErrNumber, pDept.ErrDescription, True)
                    Exit Sub
                End If
            Else
                oDepts = pDept.GetList(0, "")
                If oDepts Is Nothing Then
                    errWindow.errDebug(Me, pDept.ErrNumber, pDept.ErrDescription, True)
                    Exit Sub
                End If
            End If
            If oDepts.Count = 0 Then Exit Sub
            For a = 0 To oDepts.Count - 1
                Dim oDept As ESDept = oDepts.Item(a)
                ' The prefix keeps an outer department and an internal one with the same id apart;
                ' the parent key takes the prefix of the child.
                If oDept.IsOuter = True Then
                    BuildData(hshDept, "O" & oDept.Id, "O" & oDept.SuperId, oDept.Name)
                Else
                    BuildData(hshDept, "T" & oDept.Id, "T" & oDept.SuperId, oDept.Name)
                End If
                oDept = Nothing
            Next

            ' GetRootNode returns the children of parent keys that never appeared as departments
            ' themselves, such as T0, so those children become the top nodes.
            Dim m_RootKey() As String = GetRootNode(hshDept, False)
            Dim m_str As String
            If Not m_RootKey Is Nothing Then
                For Each m_str In m_RootKey
                    showTree(tvTreeView.Nodes, hshDept, m_str)
                Next
            End If
            Dim m_RootKeyEx() As String = GetRootNode(hshDept, True)
            Dim m_strEx As String
            If Not m_RootKeyEx Is Nothing Then
                For Each m_strEx In m_RootKeyEx
                    showTree(tvTreeView.Nodes, hshDept, m_strEx)
                Next
            End If
        Catch ex As Exception
            ' The error is thrown again with its full text, so the page does not go on with a
            ' partial tree.
            Throw New Exception(ex.ToString())
        Finally
            oDepts = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds one department and links it to its parent, creating an empty placeholder for either key
    ''' that is not yet in the hash. This lets a child arrive before its parent.
    ''' </summary>
    Private Sub BuildData(ByRef oHash As Hashtable, ByVal sKey As String, ByVal sFKey As String, ByVal sText As String)
        Dim oNode2 As nodeValue, oNode As nodeValue, isExist As Boolean = True, isExist2 As Boolean = True
        Dim oEmpty As nodeValue
        ' A missing key reads as Nothing, which becomes an empty nodeValue, so a placeholder's
        ' children are kept when its real department arrives later.
        oNode = oHash(sKey)
        If Not oHash.ContainsKey(sKey) Then
            oHash.Add(sKey, oEmpty)
            isExist = False
        ElseIf oNode.text Is Nothing Then
            isExist = False
        End If
        If Not oHash.ContainsKey(sFKey) Then
            oHash.Add(sFKey, oEmpty)
            isExist2 = False
        End If

        ' A department is skipped only if it already has text and its parent key already exists;
        ' this stops the same department from being added to a parent's children twice.
        If isExist = True And isExist2 = True Then
            Exit Sub
        End If

        ' Example: T1 with parent T0 creates placeholder T0 with children ["T1"]. A later T2 with
        ' parent T1 adds "T2" to T1's children.
        oNode.parent = sFKey
        oNode.text = sText

        oNode2 = oHash(sFKey)
        If oNode2.children Is Nothing Then
            ReDim oNode2.children(0)
        Else
            ReDim Preserve oNode2.children(UBound(oNode2.children) + 1)
        End If
        oNode2.children(UBound(oNode2.children)) = sKey
        ' The structures were changed as copies, so both must be stored back or the hash would
        ' keep the old values.
        oHash(sKey) = oNode
        oHash(sFKey) = oNode2
    End Sub

    '显示部门树形结构
    Public Sub showTree(ByVal nodes As TreeNodeCollection, ByRef oNodes As Hashtable, ByVal oRootKey As String)
        ' Adds the node for one key and then, depth first, the nodes for its children; a key
        ' missing from the hash adds nothing.
        If Not oNodes.ContainsKey(oRootKey) Then Exit Sub
        Dim oRootNode As TreeNodeEx = New TreeNodeEx
        Dim i As Integer
        Dim n2 As nodeValue = oNodes(oRootKey)

        oRootNode.ShowCheckBox = True
        ' Only departments directly under T0 open expanded.
        If n2.parent = "T0" Then
            oRootNode.Expanded = True
        End If
        oRootNode.Text = n2.text
        oRootNode.Value = oRootKey

        ' Ids in ViewState("dept") are compared without their prefix and wrapped in commas, the
        ' same way searchTvDept does it.
        If ViewState("dept") <> "" Then
            If InStr("," & ViewState("dept") & ",", "," + oRootKey.Replace("T", "").Replace("O", "") + ",") > 0 Then
                oRootNode.Checked = True
            End If
        End If

        nodes.Add(oRootNode)

        If n2.children Is Nothing Then
            Exit Sub
        End If

        ' The recursion adds each child under the node just created, so the tree has the shape of
        ' the hash.
        For Each skey In n2.children
            showTree(oRootNode.ChildNodes, oNodes, skey)
        Next
    End Sub
    ''' <summary>
    ''' Walks the whole tree depth first and collects every checked node, its value with the prefix
    ''' and its text, so parent and child can both appear.
    ''' </summary>
    Private Sub selDept(ByVal nodes As TreeNodeCollection)
        If nodes Is Nothing Then Exit Sub
        Dim i As Integer, ptr As TreeNode
        For i = 0 To nodes.Count - 1
            ptr = nodes(i)
            If ptr.Checked = True Then
                ' A comma is added only before the second and later entries, so "T3" and then "O7"
                ' give "T3,O7".
                sDeptIds = sDeptIds & IIf(sDeptIds = "", ptr.Value, "," & ptr.Value)
                sDeptNames = sDeptNames & IIf(sDeptNames = "", ptr.Text, "," & ptr.Text)
                hasDept = True 'All部门选中时不能弹出提示
            End If
            selDept(ptr.ChildNodes)
        Next
    End Sub
    ''' <summary>
    ''' Returns the child keys of the top placeholders for one prefix, or Nothing when the hash is
    ''' empty or no placeholder matches.
    ''' </summary>
    Private Function GetRootNode(ByRef hash As Hashtable, ByVal isOuter As Boolean) As String()
        If hash Is Nothing Then
            Return Nothing
        Else
            If hash.Count = 0 Then Return Nothing
        End If

        Dim allNode() As String
        Dim num As Integer = 0

        For Each obj In hash
            Dim key As String = obj.key
            Dim node As nodeValue = obj.value

            ' Only keys that never appeared as departments have no parent; entries are skipped
            ' unless they have the T prefix for internal or the O prefix for outer.
            If node.parent = Nothing Then
                If key.StartsWith("T") AndAlso (Not isOuter) Then
                ElseIf key.StartsWith("O") AndAlso isOuter = True Then
                Else
                    Continue For
                End If

                ' The array grows by the number of children and they are copied in at the end.
                ' Hashtable order is not defined, so neither is the order of the top nodes.
                ReDim Preserve allNode(num + node.children.Length - 1)
                node.children.CopyTo(allNode, num)
                num = allNode.Length
            End If
        Next
        Return allNode
    End Function

End Class
End Namespace
