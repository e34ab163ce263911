' Provides a modal dialog for editing the roles assigned to a workflow task, where each role has a
' department scope and optional departments. ShowAndReturn stores the caller's cWftRoles before
' ShowDialog because the Load handler fills the grid from it. On OK, the grid is checked and then
' turned back into that collection, together with a joined job name. The grid handlers keep the
' scope and the department cells in step: only scope 1 keeps department names and IDs.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Ocx11.CControlUtility

Partial Friend Class frmDgn_wfTaskAuth
    Inherits BaseDialogForm
    ''' <summary>
    ''' Holds the caller's role collection only while the dialog is shown. Load reads it, and OK
    ''' clears and refills that same object.
    ''' </summary>
    Private m_oWftRoles As cWftRoles
    Private m_sJobName As String
    ''' <summary>
    ''' Replaced in Load by the full role list, which is used to look up a role name from its ID.
    ''' </summary>
    Private m_oRoles As New ESRoles

    ''' <summary>
    ''' Values are grid column indexes. Column 0 is the row check box, so the columns run 1 to 5 in
    ''' the order Load adds them.
    ''' </summary>
    Private Enum CESEnum_GrdCol As Integer
        RoleName = 1
        RoleId = 2
        DeptScope
        DeptNames
        DeptIds
    End Enum
    '
    Public Function ShowAndReturn(ByRef roles As cWftRoles, ByRef jobName As String) As DialogResult
        ' Must be set before ShowDialog, since Load reads m_oWftRoles.Count straight away.
        m_oWftRoles = roles
        ShowAndReturn = Me.ShowDialog()
        ' On Cancel the ByRef arguments are left as passed in, and m_sJobName is not copied out.
        If ShowAndReturn = Windows.Forms.DialogResult.OK Then
            roles = m_oWftRoles
            jobName = m_sJobName
        End If
        m_oWftRoles = Nothing
    End Function

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        Dim i As Integer
        Dim lngJobs As Integer

        On Error Resume Next
        ' First pass: stop if any row whose scope cell shows the resource 20092 text has no
        ' department names. The collection is then left untouched and the dialog stays open.
        If grd.RowCount >= 0 Then
            For i = 0 To grd.RowCount - 1
                If grd.Text(i, CInt(CESEnum_GrdCol.DeptScope)) = ResourceControl.LoadResString(20092) Then
                    If grd.Text(i, CInt(CESEnum_GrdCol.DeptNames)) = "" Then
                        ErrorControl.EchoMsg(ResourceControl.LoadResString(20093), True, ResourceControl.LoadResString(20094))
                        grd.Focus()
                        Exit Sub
                    End If
                End If
            Next
            lngJobs = 0
            ' Second pass rebuilds the collection from scratch. Rows with an empty role name are
            ' skipped, including loaded roles whose ID had no match in Load.
            m_oWftRoles.Clear()
            m_sJobName = ""
            For i = 0 To grd.RowCount - 1
                If grd.Text(i, CInt(CESEnum_GrdCol.RoleName)) <> "" Then
                    lngJobs = lngJobs + 1
                    Dim sDeptName As String = ""
                    Dim sDeptId As String = ""
                    If lngJobs = 1 Then
                        m_sJobName = grd.Text(i, CInt(CESEnum_GrdCol.RoleName))
                    Else
                        ' Names are joined with the resource 20091 separator. For example, rows A,
                        ' empty, B give A, separator, B, because the empty row does not raise
                        ' lngJobs.
                        m_sJobName = m_sJobName & ResourceControl.LoadResString(20091) & grd.Text(i, CInt(CESEnum_GrdCol.RoleName))
                    End If
                    Dim role As New CESType_wftRole()
                    With role
                        .RoleId = CInt(grd.Text(i, CInt(CESEnum_GrdCol.RoleId)))
                        .DeptScope = CType(CInt(grd.Text(i, CInt(CESEnum_GrdCol.DeptScope))), CESEnum_wfDeptScope)
                        ' Departments are kept only for scope 1. Every other scope stores empty
                        ' names and IDs.
                        If .DeptScope = 1 Then
                            sDeptName = grd.Text(i, CInt(CESEnum_GrdCol.DeptNames))
                            sDeptId = grd.Text(i, CInt(CESEnum_GrdCol.DeptIds))
                        End If
                        .DeptNames = sDeptName
                        .DeptIds = sDeptId
                    End With
                    m_oWftRoles.Add(role)
                End If
            Next
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdAddRoles_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAddRoles.Click
        Dim iRow As Integer
        On Error Resume Next
        Dim strRoleIDs() As String
        Dim strRoleNames() As String
        Dim lngCount As Integer
        Dim lngUBound As Integer

        Dim sRoleIDs As String = ""
        Dim sRoleNames As String = ""
        If PubSelectFunc.SelectRole(sRoleIDs, sRoleNames) = True Then
            If sRoleNames = "" Then
                Exit Sub
            End If
            ' SelectRole returns parallel semicolon-separated lists, and index n of the IDs
            ' matches index n of the names.
            strRoleIDs = Split(sRoleIDs, ";")
            strRoleNames = Split(sRoleNames, ";")
            lngUBound = UBound(strRoleIDs)
            For lngCount = 0 To lngUBound
                iRow = 0
                ' A role is added only if its name is not already in the grid. For example, with
                ' Clerk present, choosing Clerk;Manager adds just Manager.
                iRow = grd.FindRow(CESEnum_GrdCol.RoleName, strRoleNames(lngCount))
                If iRow < 0 Then
                    grd.RowCount = grd.RowCount + 1
                    ' The check cell (column 0) starts unchecked, and the values fill columns 1 to 5 in
                    ' CESEnum_GrdCol order. New rows start at scope 0 with no departments.
                    grd.SetRow(grd.RowCount - 1, False, strRoleNames(lngCount), CInt(strRoleIDs(lngCount)), 0, "", "")
                End If
            Next
        End If
    End Sub

    Private Sub cmdDeleteRoles_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDeleteRoles.Click
        On Error Resume Next
        If grd.RowCount <= 0 Then Exit Sub
        Dim lngCount As Integer
        Dim iRow As Integer
        Dim i As Integer
        lngCount = grd.RowCount
        iRow = 0
        ' Runs from the last row back to the first, so RemoveAt does not shift rows that have not
        ' been visited yet.
        For i = lngCount - 1 To 0 Step -1
            If grd.Checked(i) = True Then
                iRow = iRow + 1
                grd.Rows.RemoveAt(i)
            End If
        Next
        ' No row was checked, so the user is told and nothing changes.
        If iRow = 0 Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(20095), True, ResourceControl.LoadResString(20096))
            grd.Focus()
        Else
        End If
    End Sub

    Private Sub frmDgn_wfTaskAuth_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim ColList As ArrayList
        Dim lngCount As Integer
        Dim strRoleName As String
        On Error GoTo ErrorHandler
        With grd
            .ClearCols()
            ' The five columns line up with CESEnum_GrdCol values 1 to 5. The role ID and
            ' department ID columns have empty headers.
            .AddCol(ResourceControl.LoadResString(20097, ""), 100)
            .AddCol("")
            .AddCol(ResourceControl.LoadResString(20098), 120, Ocx11.MyGrid.CESEnum_GridColEditStyle.GrdCbo)
            .AddCol(ResourceControl.LoadResString(20099), 200, Ocx11.MyGrid.CESEnum_GridColEditStyle.GrdPopup)
            .AddCol("")
            .RowCount = 0
            .ChkMultiSelect = True
        End With
        '初始化列表
        ColList = New ArrayList()
        With ColList
            ' Scope combo items carry data 0 to 6, taken from resources 35205 to 35211, and item 7
            ' comes from resource 20107. The grid stores this number, and OK converts it to
            ' CESEnum_wfDeptScope.
            For lngCount = 0 To 6
                .Add(New Ocx11.CboItem(ResourceControl.LoadResString(35205 + lngCount), lngCount))
            Next
            .Add(New Ocx11.CboItem(ResourceControl.LoadResString(20107, ""), 7))
        End With
        grd.SetDropDown(CInt(CESEnum_GrdCol.DeptScope), ColList)

        m_oRoles = SimpleQry.GetRoles(False)
        Dim sRoleName As String = ""
        strRoleName = ""
        Dim lngCount2 As Integer
        Dim lngRows As Integer = m_oWftRoles.Count
        grd.RowCount = lngRows
        If lngRows > 0 Then
            Dim tmpRole As CESType_wftRole '工作流向操作者（角色）
            For lngCount2 = 0 To lngRows - 1
                tmpRole = m_oWftRoles.Item(lngCount2)
                strRoleName = ""
                ' Linear search by ID. If nothing matches, the role name stays empty, and OK will
                ' then drop that row.
                For lngCount = 0 To m_oRoles.Count - 1
                    If m_oRoles.Item(lngCount).Id = tmpRole.RoleId Then
                        strRoleName = m_oRoles.Item(lngCount).Name
                        Exit For
                    End If
                Next
                grd.SetRow(lngCount2, False, strRoleName, tmpRole.RoleId, CInt(tmpRole.DeptScope), tmpRole.DeptNames, tmpRole.DeptIds)
            Next
        End If
        Exit Sub
ErrorHandler:
        ' Any failure while building the grid or querying roles is reported here, and the rest of
        ' the setup is skipped.
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True)
    End Sub

    Private Sub Form_Terminate_Renamed()
        ' Releases the role lookup list.
        m_oRoles = Nothing
    End Sub


    ''' <summary>
    ''' columnIndex is the department names column. Its neighbour to the right holds the IDs, so
    ''' both are cleared, and a scope of 1 falls back to 0.
    ''' </summary>
    Private Sub grd_popClear(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles grd.popClear
        grd.Text(rowIndex, columnIndex + 1) = ""
        grd.Text(rowIndex, columnIndex) = ""
        If grd.Rows(rowIndex).Cells(grd.ColumnIndex(CInt(CESEnum_GrdCol.DeptScope))).Value = 1 Then
            '指定机构
            grd.Rows(rowIndex).Cells(grd.ColumnIndex(CInt(CESEnum_GrdCol.DeptScope))).Value = 0
        End If
    End Sub

    Private Sub grd_popup(ByVal sender As Object, ByVal e As Ocx11.BtnPopupEventArgs) Handles grd.popup
        On Error Resume Next
        Dim sRetDept As String = ""
        Dim iffName As Boolean
        Dim strDeptName As String
        Dim strName() As String
        Dim bAllCloseDept As Boolean = False

        ' The current department IDs, from the cell to the right, are passed to the picker as its
        ' starting selection.
        strDeptName = grd.Text(e.RowIndex, e.ColumnIndex + 1)

        iffName = True
        If PubSelectFunc.SelectDept(strDeptName, sRetDept, iffName, "", False, bAllCloseDept, True) = True Then
            If sRetDept = "" Then Exit Sub
            ' Of the semicolon-separated result, element 0 is written to the IDs column and
            ' element 2 to the names column.
            strName = Split(sRetDept, ";")
            grd.Text(e.RowIndex, e.ColumnIndex + 1) = strName(0)
            grd.Text(e.RowIndex, e.ColumnIndex) = strName(2)
            'deptScope设置为1
            grd.Rows(e.RowIndex).Cells(grd.ColumnIndex(CInt(CESEnum_GrdCol.DeptScope))).Value = 1 '指定
            If IsArray(strName) Then
                Erase strName
            End If
        End If
    End Sub

    Private Sub DeptScope_Changed(ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal itemData As Object, ByVal text As String) Handles grd.SelectedIndexChanged
        If columnIndex = CInt(CESEnum_GrdCol.DeptScope) Then
            ' Leaving scope 1 clears the department cells, so a scope without departments never
            ' carries stale values.
            If itemData <> 1 Then
                grd.Text(rowIndex, CInt(CESEnum_GrdCol.DeptNames)) = ""
                grd.Text(rowIndex, CInt(CESEnum_GrdCol.DeptIds)) = ""
            End If
        End If
    End Sub

End Class
