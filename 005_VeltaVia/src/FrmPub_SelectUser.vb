' Implements a user-picker dialog. ShowAndReturn stores the caller's preselection and filters. The
' Load handler then builds a department tree and a user grid from the repository, and picking a
' tree node filters the grid to one department path. The shared state is m_sSelUsers, a
' '|'-separated list of 'id,name,deptName,login,deptId' records. The grid click handlers add
' records to it or remove them, and after each change GetValues rebuilds the comma lists and the
' text box. On OK the lists go back through ByRef arguments, and Option Compare Text makes = and
' the InStr, Split and Replace calls without a compare argument case-insensitive.
Option Compare Text

Imports CLDBCommon.BaseFunc
Imports CLDBCommon.IESRecordset
Imports CLDBCommon.Exceptions
Imports CLDBCommon.InitBO
Imports CLDBCommon.SimpleQry
Imports Ocx11
Imports Ocx11.ShowData
Imports System.Windows.Forms
Imports CLDBCommon
Imports ESMbCore

Public Class FrmPub_SelectUser
    Inherits BaseDialogForm

    ''' <summary>
    ''' Grid column indexes; each is one more than the recordset field index GetUserInfos reads for
    ''' the same value (name 0, login 1, dept name 2, id 3, dept id 4).
    ''' </summary>
    Private Enum grdCol As Integer
        UserName = 1
        UserLogin = 2
        DeptName = 3
        UserId = 4
        DeptId = 5
        Path = 6
        OrdNum = 7
    End Enum

    ''' <summary>
    ''' Comma-separated output lists in matching order, rebuilt from m_sSelUsers by GetValues; on
    ''' entry m_sIds, m_sNames and m_sLogins hold the caller's preselection.
    ''' </summary>
    Private m_sIds As String
    Private m_sNames As String
    Private m_sLogins As String
    Private m_sDeptNames As String

    ''' <summary>
    ''' Semicolon-separated department ids; Load makes each listed department a tree root and passes
    ''' the string to GetUserLists.
    ''' </summary>
    Private m_sRootDeptId As String
    Private m_iSameRolesUid As Integer
    Private m_sDeptIds As String
    Private m_sExceptUsers As String

    '已选用户
    Private m_sSelUsers As String
    ''' <summary>
    ''' True lets the checkbox handlers (CellContentClick, header click) edit the selection; False
    ''' lets CellClick replace it with a single record.
    ''' </summary>
    Private m_bMultiSelect As Boolean

    ''' <summary>
    ''' Splits m_sSelUsers on '|' and then on ',', where positions 0-4 are id, name, dept name,
    ''' login and dept id. Each value is appended after a leading comma that Mid(…, 2) strips at the
    ''' end. Example: '7,Ann,Sales,ann,3|9,Bob,IT,bob,4' gives ids '7,9' and names 'Ann,Bob'. An
    ''' empty selection leaves every list empty, which also empties txtUsers and so blocks OK.
    ''' </summary>
    Private Sub GetValues()
        Dim i As Integer
        Dim arrTmp() As String '保存 “用户ID, 用户名称,部门名称,用户登录” 的临时数组
        Dim arrSub() As String '保存 用户ID, 用户名称,部门名称,用户登录 其中一个信息的临时数组

        m_sIds = ""
        m_sNames = ""
        m_sDeptNames = ""
        m_sLogins = ""
        m_sDeptIds = ""

        If m_sSelUsers <> "" Then
            '如果vSelUsers有数据，则每组信息保存在vSelUsers中，以 “|” 为分隔符，在init事件处vSelUsers为空
            arrTmp = Split(m_sSelUsers, "|")

            For i = 0 To UBound(arrTmp)
                '每组信息中用 “,” 为分隔符
                arrSub = Split(arrTmp(i), ",")
                m_sIds = m_sIds & "," & arrSub(0)
                m_sNames = m_sNames & "," & arrSub(1)
                m_sDeptNames = m_sDeptNames & "," & arrSub(2)
                m_sLogins = m_sLogins & "," & arrSub(3)
                m_sDeptIds = m_sDeptIds & "," & arrSub(4)
            Next

            m_sIds = Mid(m_sIds, 2)
            m_sNames = Mid(m_sNames, 2)
            m_sDeptNames = Mid(m_sDeptNames, 2)
            m_sLogins = Mid(m_sLogins, 2)
            m_sDeptIds = Mid(m_sDeptIds, 2)
        End If

        '已选用户
        txtUsers.Text = m_sNames
    End Sub

    ''' <summary>
    ''' Applies the header checkbox to every grid row. When checked, each row's record is appended
    ''' if its id is not yet selected; when cleared, each selected row's record is cut out.
    ''' GetValues then refreshes the lists once for the whole pass.
    ''' </summary>
    Private Sub grdUser_CheckBoxHeaderClicked(ByVal sender As Object, ByVal e As Ocx11.DataGridViewCheckBoxHeaderEventArgs) Handles grdUser.CheckBoxHeaderClicked
        Dim i As Integer
        Dim sUid As String
        Dim sUnm As String
        Dim sDnm As String
        Dim sUlg As String
        Dim sTmp As String
        Dim sDid As String

        Try
            '选中所有行
            '没有数据时不操作
            If grdUser.RowCount = 0 Then
                Exit Sub
            End If

            For i = 0 To grdUser.RowCount - 1
                sUid = grdUser.Text(i, grdCol.UserId)
                sUnm = grdUser.Text(i, grdCol.UserName)
                sDnm = grdUser.Text(i, grdCol.DeptName)
                sUlg = grdUser.Text(i, grdCol.UserLogin)
                sDid = grdUser.Text(i, grdCol.DeptId)
                sTmp = sUid & "," & sUnm & "," & sDnm & "," & sUlg & "," & sDid

                If e.CheckState = True Then '全选
                    ' Prefixing '|' lets the first record match too, and the trailing ',' keeps id
                    ' 1 from matching a record that starts with 12.
                    If InStr("|" & m_sSelUsers, "|" & grdUser.Text(i, grdCol.UserId) & ",") = 0 Then
                        '用户ID在已选用户列表中不存在，将此用户添加到用户列表中
                        If m_sSelUsers = "" Then
                            m_sSelUsers = m_sSelUsers & sTmp
                        Else
                            m_sSelUsers = m_sSelUsers & "|" & sTmp
                        End If
                    End If
                Else '反选
                    If m_sSelUsers = "" Then '已选用户列表为空，跳出
                        Continue For
                    Else
                        '已选人员中存在要删除的用户
                        If InStr("|" & m_sSelUsers, "|" & grdUser.Text(i, grdCol.UserId) & ",") > 0 Then
                            ' Wrapping in '|' gives every record a delimiter on both sides, so
                            ' Replace can match the full '|record|' text and collapse it to one
                            ' '|'. The outer pipes are then removed: '|7,…|9,…|' minus record 9
                            ' becomes '|7,…|', then '7,…'.
                            m_sSelUsers = "|" & m_sSelUsers & "|"
                            '将用户"|人员信息|"替换为空
                            m_sSelUsers = Replace(m_sSelUsers, "|" & sTmp & "|", "|", 1, -1, vbTextCompare)
                            '当已选用户列表为空时，midstr()函数返回值为"||"，此处作处理
                            If m_sSelUsers = "||" Then
                                m_sSelUsers = ""
                            Else
                                m_sSelUsers = Mid(m_sSelUsers, 2, Len(m_sSelUsers) - 2)
                            End If
                        End If
                    End If
                End If
            Next

            GetValues()
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the output lists and returns Cancel, so ShowAndReturn leaves the caller's arguments
    ''' unchanged.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        '取消时，值都设为“”
        On Error Resume Next
        m_sIds = ""
        m_sNames = ""
        m_sLogins = ""
        m_sDeptNames = ""
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click

        ' OK is set only when at least one user is chosen; otherwise the dialog closes without OK
        ' and ShowAndReturn copies nothing back.
        If txtUsers.Text <> "" Then

            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        End If

        Me.Close()
    End Sub


    ''' <summary>
    ''' Multi-select only: reads the row's checkbox state after the click, then adds or removes that
    ''' row's record while keeping ids unique.
    ''' </summary>
    Private Sub grdUser_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdUser.CellContentClick
        Dim sUid As String
        Dim sUnm As String
        Dim sDnm As String
        Dim sUlg As String
        Dim sTmp As String
        Dim sDid As String


        Try
            If m_bMultiSelect = False Then
                Exit Sub
            End If
            ' A row index below 0 is the column header, which holds no user.
            If e.RowIndex < 0 Then Exit Sub
            sUid = grdUser.Text(e.RowIndex, grdCol.UserId)
            sUnm = grdUser.Text(e.RowIndex, grdCol.UserName)
            sDnm = grdUser.Text(e.RowIndex, grdCol.DeptName)
            sUlg = grdUser.Text(e.RowIndex, grdCol.UserLogin)
            sDid = grdUser.Text(e.RowIndex, grdCol.DeptId)
            sTmp = sUid & "," & sUnm & "," & sDnm & "," & sUlg & "," & sDid

            If grdUser.Checked(e.RowIndex) = True Then '选择了此行
                If InStr("|" & m_sSelUsers, "|" & grdUser.Text(e.RowIndex, grdCol.UserId) & ",") = 0 Then
                    '用户ID在已选用户列表中不存在，将此用户添加到用户列表中
                    If m_sSelUsers = "" Then
                        m_sSelUsers = m_sSelUsers & sTmp
                    Else
                        m_sSelUsers = m_sSelUsers & "|" & sTmp
                    End If
                End If
            Else '反选
                If m_sSelUsers = "" Then '已选用户列表为空，跳出
                    Exit Sub
                End If

                '已选人员中存在要删除的用户
                If InStr("|" & m_sSelUsers, "|" & grdUser.Text(e.RowIndex, grdCol.UserId) & ",") > 0 Then
                    ' Same wrap, replace and strip as in the header handler; Replace removes the
                    ' record only if its whole text, not just the id, matches the grid row.
                    m_sSelUsers = "|" & m_sSelUsers & "|"
                    '将用户"|人员信息|"替换为空
                    m_sSelUsers = Replace(m_sSelUsers, "|" & sTmp & "|", "|", 1, -1, vbTextCompare)
                    '当已选用户列表为空时，midstr()函数返回值为"||"，此处作处理
                    If m_sSelUsers = "||" Then
                        m_sSelUsers = ""
                    Else
                        m_sSelUsers = Mid(m_sSelUsers, 2, Len(m_sSelUsers) - 2)
                    End If
                End If
            End If

            GetValues()
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Single-select only: the clicked row's record replaces the whole selection, so m_sSelUsers
    ''' holds one record here.
    ''' </summary>
    Private Sub grdUser_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdUser.CellClick
        Dim sUid As String
        Dim sUnm As String
        Dim sDnm As String
        Dim sUlg As String
        Dim sTmp As String
        Dim sDid As String

        If m_bMultiSelect = True Then
            Exit Sub
        End If

        If e.RowIndex < 0 Then Exit Sub
        sUid = grdUser.Text(e.RowIndex, grdCol.UserId)
        sUnm = grdUser.Text(e.RowIndex, grdCol.UserName)
        sDnm = grdUser.Text(e.RowIndex, grdCol.DeptName)
        sUlg = grdUser.Text(e.RowIndex, grdCol.UserLogin)
        sDid = grdUser.Text(e.RowIndex, grdCol.DeptId)
        sTmp = sUid & "," & sUnm & "," & sDnm & "," & sUlg & "," & sDid

        m_sSelUsers = sTmp

        GetValues()
    End Sub

    ''' <summary>
    ''' Turns the caller's preselection into m_sSelUsers by matching recordset rows. Ids are used if
    ''' given, else names, else logins, and iCol is the recordset field that holds that value. Each
    ''' row is compared with every value, so a row matching several values is passed to
    ''' AppItemToList several times.
    ''' </summary>
    Private Sub GetUserInfos(ByVal oRs As CLDBCommon.IESRecordset)
        Dim iCol As Integer
        Dim arr() As String
        Dim sUid As String
        Dim sUnm As String
        Dim sDnm As String
        Dim sUlg As String
        Dim sTmp As String
        Dim sDid As String
        Dim i, j As Int16

        '传入的ID,名称,登录名，检索列按ID,名称，Login的顺序优先级
        If m_sIds <> "" Then
            iCol = 3
            arr = Split(m_sIds, ",")
        ElseIf m_sNames <> "" Then
            iCol = 0
            arr = Split(m_sNames, ",")
        ElseIf m_sLogins <> "" Then
            iCol = 1
            arr = Split(m_sLogins, ",")
        End If

        '传过来的参数都是空的，直接退出
        If arr Is Nothing Then Exit Sub

        '已选人员中按传入的ID,名称,登录名进行初始选择
        m_sSelUsers = ""
        ' The recordset is walked with MoveNext; i only counts rows.
        For i = 0 To oRs.rowCount - 1
            For j = 0 To arr.Length - 1
                If oRs.fields(iCol) = arr(j) Then
                    sUid = oRs.fields(3)
                    sUnm = oRs.fields(0)
                    sDnm = oRs.fields(2)
                    sUlg = oRs.fields(1)
                    sDid = oRs.fields(4)
                    sTmp = sUid & "," & sUnm & "," & sDnm & "," & sUlg & "," & sDid
                    PubFunc.AppItemToList(sTmp, m_sSelUsers, "|", False)
                End If
            Next
            oRs.MoveNext()
        Next

        ' Rewinds so the recordset starts at its first row when Load binds it to the grid.
        oRs.MoveFirst()
        GetValues()
    End Sub

    ''' <summary>
    ''' Shows only the users of the chosen department, then re-marks preselected ids that are
    ''' visible in the filtered grid.
    ''' </summary>
    Private Sub tvDept_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvDept.AfterSelect
        Dim arr() As String
        Dim i As Integer
        Dim iRow As Integer
        Dim sAll As String
        Dim sTmp As String

        Try
            ' Apostrophes are doubled so a node name containing one still forms a valid quoted
            ' filter value.
            grdUser.SetFilter("Path = '" & Replace(e.Node.Name, "'", "''") & "'")

            '显示选中的用户
            If Len(m_sIds) > 0 Then
                sAll = ""
                sTmp = ""
                arr = Split(m_sIds, ",")
                iRow = 0
                For i = 0 To UBound(arr)
                    iRow = grdUser.FindRow(grdCol.UserId, arr(i), 0)
                    If iRow >= 0 Then
                        If m_bMultiSelect = True Then
                            grdUser.Checked(iRow) = True
                        Else
                            grdUser.SelectedRow(iRow)
                        End If
                    Else
                        ' In single-select, an id that is not among the filtered rows clears any
                        ' highlighted row.
                        If m_bMultiSelect = False Then
                            grdUser.ClearSelection()
                        End If
                    End If
                Next
            End If

            grdUser.AutoResizeColumns()
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the department tree, loads the user list, derives the preselection, binds the grid
    ''' and selects the first tree node. Any failure, including a Nothing recordset turned into an
    ''' error by Err.Raise, is reported through ErrorControl.
    ''' </summary>
    Private Sub Frm_User_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oDepts As ESDepts
        Dim oRs As IESRecordset
        Dim oBO As ESUserRepo
        Dim ii As Integer
        Dim oDept As ESDept
        Dim clrTemp As System.Drawing.Color

        Try
            oDepts = New ESDepts
            oDepts = GetDeptsById(m_sRootDeptId)

            For ii = 0 To oDepts.Count - 1
                oDept = oDepts.Item(ii)
                ' Departments with SuperId 0, or whose id is in the root list, become top-level
                ' nodes; the others hang under the department at index SuperNo. Wrapping both
                ' sides in ';' makes the test match whole ids only, so the root list '3;12' does
                ' not match id 1.
                If oDept.SuperId = 0 Or InStr(1, ";" & m_sRootDeptId & ";", ";" & oDept.Id & ";", vbTextCompare) > 0 Then
                    Me.tvDept.AddNode(oDept.Path, oDept.Name, "", "", "", False, False, False, clrTemp)
                Else
                    Me.tvDept.AddNode(oDept.Path, oDept.Name, oDepts.Item(oDept.SuperNo).Path, "", "", False, False, False, clrTemp)
                End If
                oDept = Nothing
            Next


            oBO = New ESUserRepo
            oBO.Connect(g_newConnState, "", "")

            oRs = oBO.GetUserLists(m_iSameRolesUid, m_sRootDeptId, m_sExceptUsers)
            If oRs Is Nothing Then
                Err.Raise(oBO.ErrNumber, , oBO.ErrDescription)
            End If

            '已选用户信息
            GetUserInfos(oRs)

            Me.grdUser.FilteringEnabled = True
            Me.grdUser.ChkMultiSelect = m_bMultiSelect

            ' GetUserInfos must run before this binding, since it reads the recordset and rewinds
            ' it.
            ShowData.SetDataSource(grdUser, oRs, "", "", System.Windows.Forms.SortOrder.None)
            '刷新树形菜单
            If tvDept.Nodes.Count > 0 Then
                ' Setting SelectedNode raises AfterSelect, which applies the department filter and
                ' marks the preselection.
                Me.tvDept.SelectedNode = Me.tvDept.Nodes(0)
                Me.tvDept.SelectedNode.Expand()
            End If

            '注意，挂接过滤控件一定要在最后
            Me.uo_Search.Grid = grdUser '挂接查询控件
            Me.uo_Search.HideResult() '隐藏查询结果
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' 提供三个值，分别是为ID,name和Login: 三个值需要用","隔开分界，不允许用“|”隔开分界！
    ''' </summary>
    ''' <param name="rootDeptId">根节点</param>
    ''' <param name="sameRoleUid">与此用户具有相同角色的用户</param>
    ''' <param name="exceptUsers">除此用户之外的其他用户，可以用";"隔开多个id或者单个id</param>
    ''' <param name="multiSelect">默认多选</param>
    ''' <returns>DialogResult</returns>
    ''' <remarks></remarks>
    Public Function ShowAndReturn(Optional ByRef ids As String = "", Optional ByRef names As String = "", Optional ByRef logins As String = "", _
                                Optional ByRef deptIds As String = "", Optional ByRef deptNames As String = "", Optional ByVal rootDeptId As String = "", _
                                Optional ByVal sameRoleUid As Integer = 0, Optional ByVal exceptUsers As String = "", Optional ByVal multiSelect As Boolean = True) As System.Windows.Forms.DialogResult
        ' Only ids, names and logins are read as the preselection; deptIds and deptNames are only
        ' written, on OK.
        m_sIds = ids
        m_sNames = names
        m_sLogins = logins
        m_sRootDeptId = rootDeptId
        m_iSameRolesUid = sameRoleUid
        m_sExceptUsers = exceptUsers
        m_bMultiSelect = multiSelect

        MyBase.ShowAndReturn()

        Dim result As DialogResult = Me.DialogResult
        ' Outputs are copied back only on OK; on any other result the ByRef arguments keep the
        ' caller's values.
        If result = Windows.Forms.DialogResult.OK Then
            ids = m_sIds
            names = m_sNames
            logins = m_sLogins
            deptIds = m_sDeptIds
            deptNames = m_sDeptNames
        End If
        Return result
    End Function
End Class
