' Lets a designer edit a workflow step's self-access list: whether the restriction is on, and
' which roles or users it names, each with an optional department scope. ShowAndReturn stores the
' caller's flag and list in fields. The Load handler builds the grid and copies those values into
' the checkbox and rows. btnOk_Click rebuilds the list from the grid and closes with OK, and
' ShowAndReturn then hands the values back. Text comparison mode makes the string equality checks
' against grid cells case-insensitive.
Option Compare Text

Public Class frmDgn_WfProp

    ''' <summary>
    ''' Grid column indexes, in the order InitGrid adds the columns; the last three columns are
    ''' hidden and carry the ids and the role/user flag behind each visible row.
    ''' </summary>
    Private Enum CESEnum_GrdCol
        AuthTypeDesc = 1
        RoleName = 2
        DeptNames = 3
        DeptIds = 4
        AuthBy = 5
        RoleId = 6
    End Enum

    ''' <summary>
    ''' Flag and list received from ShowAndReturn; Load reads them, and only btnOk_Click overwrites
    ''' them.
    ''' </summary>
    Private m_bShowSelf As Boolean
    Private m_oWFSelfAcl As cWfSelfAcl
    ''' <summary>
    ''' Localized first-column labels; SetAciToGrd_ reads them, so they must be loaded before any
    ''' row is filled.
    ''' </summary>
    Private m_sByRole As String
    Private m_sByUser As String

    Private Sub frmDgn_WfProp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo EchoError_Renamed
        m_sByRole = ResourceControl.LoadResString(20630) '按角色指定
        m_sByUser = ResourceControl.LoadResString(20631) '按用户指定

        ' InitGrid must run before ShowData so the rows have the six columns that SetRow fills; an
        ' error in either step is reported through ErrorControl and Load ends.
        InitGrid()
        ShowData()

ExitLoad:
        Exit Sub
EchoError_Renamed:
        ErrorControl.EchoError(Err.Number, Err.Description)
        Resume ExitLoad
    End Sub

    Private Sub InitGrid()
        With Me.grd
            .ClearCols()
            .AddCol(ResourceControl.LoadResString(52989), 70, Ocx11.MyGrid.CESEnum_GridColEditStyle.cesText, Ocx11.MyGrid.CESEnum_GridColDataType.cesString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString(25831), 120, Ocx11.MyGrid.CESEnum_GridColEditStyle.cesText, Ocx11.MyGrid.CESEnum_GridColDataType.cesString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString(25832), 230, Ocx11.MyGrid.CESEnum_GridColEditStyle.cesPopup, Ocx11.MyGrid.CESEnum_GridColDataType.cesString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            ' Width 0 hides the id and flag columns from the user while keeping them readable
            ' through Text.
            .AddCol("DeptIds😍3299b805bb6d", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.cesText, Ocx11.MyGrid.CESEnum_GridColDataType.cesString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol("AuthBy😍3299b805bb6d", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.cesText, Ocx11.MyGrid.CESEnum_GridColDataType.cesString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol("RoleId😍3299b805bb6d", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.cesText, Ocx11.MyGrid.CESEnum_GridColDataType.cesString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        End With

    End Sub

    Private Sub ShowData()
        ' Setting Checked raises CheckedChanged only when the value changes, so ChkSelfChanged is
        ' also called directly to keep the buttons in step.
        Me.chkSelf.Checked = m_bShowSelf
        ChkSelfChanged()
        ' Rows are filled only when the restriction is on; otherwise the grid starts empty.
        If m_bShowSelf Then
            ShowAcl()
        End If
    End Sub

    Private Sub ShowAcl()
        Dim i, nCount As Int32
        nCount = CInt(m_oWFSelfAcl.Count)
        ' Rows are allocated first, then filled by the list's zero-based position.
        Me.grd.RowCount = nCount
        For i = 0 To nCount - 1
            SetAciToGrd_(i, m_oWFSelfAcl.Item(i))
        Next
    End Sub

    ''' <summary>
    ''' Writes one entry into row r; AuthBy 0 means a role and 1 a user. For users, the RoleName and
    ''' RoleId columns hold the user's name and id, e.g. a user with UserId 7 shows 7 in the RoleId
    ''' column.
    ''' </summary>
    Private Sub SetAciToGrd_(ByVal r As Integer, ByVal aci As CESType_WFSelfAci)
        ' User rows have their department cell locked; grd_popup also refuses them.
        Me.grd.CellReadonly(r, CESEnum_GrdCol.DeptNames) = (aci.AuthBy = 1)
        With Me.grd
            ' An empty DeptNames shows the localized "not specified" text instead of a blank.
            .SetRow(r, New Object() {IIf(aci.AuthBy = 0, m_sByRole, m_sByUser), IIf(aci.AuthBy = 0, aci.RoleName, aci.UserName), IIf(aci.DeptNames = "", ResourceControl.LoadResString(20628), aci.DeptNames), aci.DeptIds, aci.AuthBy, IIf(aci.AuthBy = 0, aci.RoleId, aci.UserId)})
        End With
    End Sub

    ''' <summary>
    ''' The by-reference arguments are overwritten only on OK; any other result leaves the caller's
    ''' values as passed in.
    ''' </summary>
    Public Function ShowAndReturn(ByRef showSelf As Boolean, ByRef acl As cWfSelfAcl) As DialogResult
        m_bShowSelf = showSelf
        m_oWFSelfAcl = acl
        Dim dr As DialogResult = Me.ShowDialog
        If dr = Windows.Forms.DialogResult.OK Then
            showSelf = m_bShowSelf
            acl = m_oWFSelfAcl
        End If
        Return dr
    End Function

    Private Sub chkSelf_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSelf.CheckedChanged
        ChkSelfChanged()
    End Sub

    ''' <summary>
    ''' Unchecking only disables the buttons; existing rows stay in the grid, but btnOk_Click saves
    ''' none of them.
    ''' </summary>
    Private Sub ChkSelfChanged()
        Dim f As Boolean = Me.chkSelf.Checked
        Me.btnAddRole.Enabled = f
        Me.btnAddUser.Enabled = f
        Me.btnDelRole.Enabled = f
    End Sub

    ''' <summary>
    ''' Clearing the popup cell removes the row's department scope, which btnOk_Click then saves as
    ''' DeptScope 0.
    ''' </summary>
    Private Sub grd_popClear(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles grd.popClear
        With Me.grd
            .Text(rowIndex, CESEnum_GrdCol.DeptIds) = ""
            .Text(rowIndex, CESEnum_GrdCol.DeptNames) = ResourceControl.LoadResString(20628) '未指定
        End With
    End Sub

    Private Sub grd_popup(ByVal sender As Object, ByVal e As Ocx11.BtnPopupEventArgs) Handles grd.popup
        If grd.Text(e.RowIndex, CESEnum_GrdCol.AuthBy) = "1" Then
            Exit Sub '按用户指定的不能更改部门
        End If

        ' SelectDept receives the row's current ids and, when it returns True, gives back ids and
        ' names joined by Chr(2); e.g. "a" & Chr(2) & "b" sets DeptIds to "a" and DeptNames to
        ' "b". An empty result resets the row to no department.
        Dim sIds As String = "", sDepts As String = ""
        With Me.grd
            If PubSelectFunc.SelectDept(.Text( _
                   e.RowIndex, CESEnum_GrdCol.DeptIds), sIds) Then
                sDepts = ResourceControl.LoadResString(20628) '未指定
                Dim sDeptIds As String = ""
                If sIds.Length > 0 Then
                    Dim s() As String = Split(sIds, Chr(2))
                    sDeptIds = s(0).ToString
                    sDepts = s(1).ToString
                End If
                .Text(e.RowIndex, CESEnum_GrdCol.DeptNames) = sDepts
                .Text(e.RowIndex, CESEnum_GrdCol.DeptIds) = sDeptIds
            End If
        End With
    End Sub

    Private Sub btnAddRole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRole.Click
        Dim sRoleIds As String = "", sRoleNames As String = ""
        Dim sAddedIds As String = Me.GetRolesInGrd()
        ' When SelectRole returns False, nothing is added.
        If PubSelectFunc.SelectRole(sRoleIds, sRoleNames, sAddedIds) = False Then Exit Sub
        AddItem(sRoleIds, sRoleNames, 0)
    End Sub

    ''' <summary>
    ''' Appends one row per selected id. ids is split on Chr(4) and names on Chr(5), and the two
    ''' arrays are read at the same index, so they must be in matching order. authType 0 adds roles
    ''' and 1 adds users.
    ''' </summary>
    Private Sub AddItem(ByVal ids As String, ByVal names As String, ByVal authType As Integer)
        Dim aryIds() As String = Split(ids, Chr(4))
        Dim aryNames() As String = Split(names, Chr(5))
        Dim ubdId As Integer = UBound(aryIds)
        Dim r As Integer
        Dim idx As Integer
        Dim bShow As Boolean
        Dim oNewAci As CESType_WFSelfAci = Nothing

        For idx = 0 To ubdId
            bShow = True
            ' Only users are checked against the grid for duplicates, matching on the flag column
            ' and the id stored in the RoleId column; roles are filtered earlier through
            ' GetRolesInGrd.
            If authType = 1 Then
                For r = 0 To Me.grd.RowCount - 1
                    If Me.grd.Text(r, CESEnum_GrdCol.AuthBy) = authType.ToString AndAlso _
                        Me.grd.Text(r, CESEnum_GrdCol.RoleId) = aryIds(idx) Then
                        bShow = False
                        Exit For
                    End If
                Next
            End If
            If bShow Then

                With Me.grd
                    ' New rows go at the end, with index r taken before the count grows; new
                    ' entries carry no department and so show "not specified".
                    r = .RowCount
                    .RowCount += 1
                End With
                oNewAci = New CESType_WFSelfAci
                With oNewAci
                    .AuthBy = authType
                    .RoleId = CInt(IIf(authType = 0, aryIds(idx), 0))
                    .RoleName = CStr(IIf(authType = 0, aryNames(idx), ""))
                    .UserId = CInt(IIf(authType = 1, aryIds(idx), 0))
                    .UserName = CStr(IIf(authType = 1, aryNames(idx), ""))
                End With
                SetAciToGrd_(r, oNewAci)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Joins the RoleId column of every role row so the role selector can leave out ids already listed.
    ''' </summary>
    Private Function GetRolesInGrd() As String
        If Me.grd.RowCount = 0 Then Return ""
        Dim s As String = ""
        Dim i As Integer
        For i = 0 To Me.grd.RowCount - 1
            ' User rows are skipped because their RoleId column holds a user id.
            If Me.grd.Text(i, CESEnum_GrdCol.AuthBy) = "0" Then
                AppItemToList(Me.grd.Text(i, CESEnum_GrdCol.RoleId), s)
            End If
        Next
        Return s
    End Function

    Private Sub btnAddUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddUser.Click
        Dim sUserIds As String = "", sUserNames As String = "", sRealNames As String = "", _
        sDeptIds As String = "", sDeptNames As String = ""
        If PubSelectFunc.SelectUsers(sUserIds, sRealNames, sDeptIds, sDeptNames, sUserNames, "", 0, "", True) = False Then
            Exit Sub
        End If
        ' The real names, not the login names, become the visible name of each user row.
        AddItem(sUserIds, sRealNames, 1)
    End Sub

    Private Sub btnDelRole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelRole.Click
        ' Only rows in SelectedRows are removed; nothing happens when the grid has no current row.
        If Me.grd.CurrentRow Is Nothing = False Then
            Dim rw As DataGridViewRow
            For Each rw In Me.grd.SelectedRows
                Me.grd.Rows.Remove(rw)
            Next
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        ' An enabled restriction with no roles or users is refused, and the dialog stays open.
        If Me.chkSelf.Checked = True AndAlso Me.grd.RowCount = 0 Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(143207), True) '指定限制后必须至少指定一个角色或用户！
            Me.btnAddRole.Focus()
            Exit Sub
        End If
        ' The list is cleared and rebuilt from the grid in row order, so deletions and edits take
        ' effect by replacement.
        m_oWFSelfAcl.Clear()
        m_bShowSelf = Me.chkSelf.Checked
        If m_bShowSelf = True Then
            Dim i As Integer, oAci As CESType_WFSelfAci
            With Me.grd
                For i = 0 To .RowCount - 1
                    oAci = New CESType_WFSelfAci
                    With oAci
                        .AuthBy = CInt(Me.grd.Text(i, CESEnum_GrdCol.AuthBy))
                        ' The flag splits the RoleId and RoleName columns into role or user
                        ' fields, mirroring SetAciToGrd_.
                        .RoleId = CInt(IIf(.AuthBy = 0, Me.grd.Text(i, CESEnum_GrdCol.RoleId), 0))
                        .RoleName = CStr(IIf(.AuthBy = 0, Me.grd.Text(i, CESEnum_GrdCol.RoleName), ""))
                        .UserId = CInt(IIf(.AuthBy <> 0, Me.grd.Text(i, CESEnum_GrdCol.RoleId), 0))
                        .UserName = CStr(IIf(.AuthBy <> 0, Me.grd.Text(i, CESEnum_GrdCol.RoleName), ""))
                        .DeptIds = Me.grd.Text(i, CESEnum_GrdCol.DeptIds)
                        ' Empty ids mean no scope: DeptScope 0 and DeptNames emptied, so the "not
                        ' specified" display text is never stored; any ids give DeptScope 1.
                        .DeptScope = CInt(IIf(.DeptIds = "", 0, 1))
                        .DeptNames = CStr(IIf(.DeptIds = "", "", Me.grd.Text(i, CESEnum_GrdCol.DeptNames)))
                    End With
                    m_oWFSelfAcl.Add(oAci)
                Next
            End With
        End If
        ' Setting OK here is what lets ShowAndReturn copy the fields back.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
