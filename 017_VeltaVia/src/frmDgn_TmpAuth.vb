' Edits the access list of one template in a dialog, with one grid row per role or user entry;
' hidden grid columns hold each entry's read scope, query fields, expression and field lists.
' ShowAndReturn stores the inputs, and the Load handler runs Init, which builds the grid, field
' trees and combos and fills rows from the list. When the current row changes, ShowAdv_ copies
' that row into the side controls. While m_bMonitor is True, each side-control handler writes its
' change back into the current row. btnOk validates the rows, rebuilds the list from them and,
' when Save is set, stores the template through the repository.
Option Compare Text
Option Explicit On

Imports ESCommonClass
Imports ESBaseClass
Imports ADODB
Imports ESSystemModule
Imports Ocx11

Public Class frmDgn_TmpAuth
    Private m_sRtId As String
    ''' <summary>
    ''' Template id; InitFlds loads its tables and the designer and expression editor receive it.
    ''' </summary>
    Public Property RtId() As String
        Get
            RtId = m_sRtId
        End Get
        Set(ByVal value As String)
            m_sRtId = value
        End Set
    End Property
    Private m_sRtName As String
    ''' <summary>
    ''' Template name; when Save is set, Init loads the template's stored list by this name.
    ''' </summary>
    Public Property RtName() As String
        Get
            RtName = m_sRtName
        End Get
        Set(ByVal value As String)
            m_sRtName = value
        End Set
    End Property
    Private m_bSave As Boolean
    ''' <summary>
    ''' When True, Init loads the stored template and btnOk writes it back through m_oRepo; when
    ''' False, the grid only edits the list in memory.
    ''' </summary>
    Public Property Save() As Boolean
        Get
            Save = m_bSave
        End Get
        Set(ByVal value As Boolean)
            m_bSave = value
        End Set
    End Property
    Private m_oAcl As cBOAcl
    ''' <summary>
    ''' The entry list the grid edits; btnOk clears this object and refills it from the grid rows.
    ''' </summary>
    Public Property Acl() As cBOAcl
        Get
            Acl = m_oAcl
        End Get
        Set(ByVal value As cBOAcl)
            m_oAcl = value
        End Set
    End Property
    ''' <summary>
    ''' Sets the four properties before the base ShowAndReturn, since the Load handler reads them in
    ''' Init. After the dialog closes, every entry left in Acl is added to tmpAcl whatever the
    ''' dialog result, so tmpAcl must already exist.
    ''' </summary>
    Public Function ShowAndReturn(ByVal rtId As String, ByVal rtName As String, ByVal acl As cBOAcl, _
                                   ByVal bSave As Boolean, ByRef tmpAcl As cBOAcl) As System.Windows.Forms.DialogResult

        Me.RtId = rtId
        Me.RtName = rtName
        Me.Acl = acl
        Me.Save = bSave
        MyBase.ShowAndReturn()
        ShowAndReturn = DialogResult
        Dim aci As cBOAci
        For Each aci In Me.Acl
            tmpAcl.Add(aci)
        Next
    End Function
    ''' <summary>
    ''' Labels shown in the first grid column for role rows and user rows, loaded once in Init.
    ''' </summary>
    Private m_sByRole As String
    Private m_sByUser As String
    Private m_bMonitor As Boolean 'true 表示实时保存修改到Grid中的Acl
    ''' <summary>
    ''' Template object that m_oRepo.GetAcl fills and m_oRepo.SetAcl stores; used only when Save is
    ''' set.
    ''' </summary>
    Private m_oTmp As cTmp
    Private m_oRepo As cTmpRepo
    ''' <summary>
    ''' Tables and fields of the template, loaded by InitFlds from m_oRttRepo.
    ''' </summary>
    Private m_oTabs As ESRtTables
    Private m_oRttRepo As ESRtTableRepo

    ''' <summary>
    ''' Only creates the helper objects; loading and connecting happen later in Init on the Load
    ''' event.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_oTmp = New cTmp
        m_oRepo = New cTmpRepo
        m_oTabs = New ESRtTables
        m_oRttRepo = New ESRtTableRepo
        Me.InitializeComponent()
    End Sub
    ''' <summary>
    ''' Builds everything in order: grid columns, read-scope list, field trees and combos, then the
    ''' rows. m_bMonitor stays False until the end, so events raised while controls are filled never
    ''' write into the grid.
    ''' </summary>
    Private Sub Init()
        m_sByRole = LoadResString(1317)
        m_sByUser = LoadResString(1318)
        Me.InitGrd()
        Me.InitReadScope(0)
        Me.tvFldHidden.CheckBoxes = True
        Me.tvFldHidden.MultiSelect = True
        Me.tvFldEdit.CheckBoxes = True
        Me.tvFldEdit.MultiSelect = True
        Me.InitFlds()
        With cboHidden
            .Items.Add(LoadResString(1319))
            .Items.Add(LoadResString(1320))
            .SelectedItem = .Items.Item(0)
        End With
        With cboEdit
            .Items.Add(LoadResString(1321))
            .Items.Add(LoadResString(1322))
            .SelectedItem = .Items.Item(0)
        End With
        ' When Save is set, a failed GetAcl shows the repository error and leaves Init early, so
        ' m_bMonitor stays False and later control edits are not copied to the grid.
        Call m_oRepo.Connect(g_newConnState)
        If m_bSave Then
            If Not m_oRepo.GetAcl(m_oTmp, m_sRtName) Then
                Call EchoError(m_oRepo.ErrNumber, m_oRepo.ErrDescription)
                Exit Sub
            End If
            ' A list passed in by the caller wins; the template's stored list is used only when
            ' none was given.
            If m_oAcl Is Nothing Then
                m_oAcl = m_oTmp.Acl
            End If
        End If
        Call Me.ShowAuth_(Me.grdAuth, Me.m_oAcl)
        ' The read-scope list was first built for type 0; once rows exist it is rebuilt for the
        ' first row's type, and IsNumeric keeps a non-numeric cell from reaching InitReadScope.
        If Me.grdAuth.RowCount > 0 AndAlso IsNumeric(grdAuth.Text(0, CESEnum_GrdCol.AuthType)) Then
            Call Me.InitReadScope(grdAuth.Text(0, CESEnum_GrdCol.AuthType))
        End If
        m_bMonitor = True
    End Sub
    ''' <summary>
    ''' Columns are added in the order of CESEnum_GrdCol, whose values start at 1, so a new column
    ''' needs a matching enum member at the same position. Width-0 columns carry the entry's
    ''' advanced settings out of sight.
    ''' </summary>
    Private Sub InitGrd()

        With Me.grdAuth
            .Rows.Clear()
            .ClearCols()
            .AddCol(LoadResString(1401), 60, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.AuthTypeDesc
            .AddCol(LoadResString(1323), 100, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.RoleName
            .AddCol("deptScope", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.DeptScope
            .AddCol("deptIds", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.DeptIds
            .AddCol(LoadResString(1324), 100, MyGrid.CESEnum_GridColEditStyle.ES_Cbo, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.DeptNames
            .AddCol(LoadResString("可填充"), 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.Fill
            .AddCol(LoadResString(1325), 40, MyGrid.CESEnum_GridColEditStyle.ES_Chk, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.C
            .AddCol(LoadResString(1326), 40, MyGrid.CESEnum_GridColEditStyle.ES_Chk, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.U
            .AddCol(LoadResString(1327), 40, MyGrid.CESEnum_GridColEditStyle.ES_Chk, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.D
            .AddCol(LoadResString(1328), 40, MyGrid.CESEnum_GridColEditStyle.ES_Chk, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.Read
            .AddCol(LoadResString(1329), 40, MyGrid.CESEnum_GridColEditStyle.ES_Chk, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.Prt
            .AddCol(LoadResString(1330), 40, MyGrid.CESEnum_GridColEditStyle.ES_Chk, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.CanLock
            .AddCol(LoadResString(1331), 40, MyGrid.CESEnum_GridColEditStyle.ES_Chk, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.CanUnlock
            .AddCol(LoadResString(1332), 60, MyGrid.CESEnum_GridColEditStyle.ES_Chk, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.SaveLocal
            .AddCol(LoadResString(1333), 40, MyGrid.CESEnum_GridColEditStyle.ES_Chk, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.Export
            .AddCol(LoadResString(1334), 80, MyGrid.CESEnum_GridColEditStyle.ES_Chk, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.InitData
            .AddCol(LoadResString(1335), 80, MyGrid.CESEnum_GridColEditStyle.ES_Chk, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.DeleteDetails
            .AddCol(LoadResString(1336), 80, MyGrid.CESEnum_GridColEditStyle.ES_Chk, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.InitPic
            .AddCol(LoadResString(1341, 1342), 80, MyGrid.CESEnum_GridColEditStyle.ES_Chk, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.CanWatchWfProc
            .AddCol("readScope", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.ReadScope
            .AddCol("partInProc", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.PartInProc
            .AddCol("fillBySub", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.FillBySub
            .AddCol("fillBySuper", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.FillBySuper
            .AddCol("可填充单据项", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.FldsEditable
            .AddCol("隐藏单据项", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.FldsHidden
            .AddCol("authId", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.AuthId
            .AddCol("roleId", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.RoleId
            .AddCol("fillBySelfUpd", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.SelfUpd
            .AddCol("readByFlds", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.ByFlds
            .AddCol("readExpSpec", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.ExpSpec
            .AddCol("readExpDesc", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.ExpDesc
            .AddCol("authByUser", 0, MyGrid.CESEnum_GridColEditStyle.ES_Lbl, MyGrid.CESEnum_GridColDataType.ES_S) 'CESEnum_GrdCol.AuthType
            .Columns(1).Frozen = True
        End With
    End Sub
    ''' <summary>
    ''' Role entries get three more workflow scopes than user entries. The selection is then
    ''' restored from the current row's ReadScope cell, or 0 when that cell is empty.
    ''' </summary>
    Private Sub InitReadScope(ByVal authType As Integer)
        With cboReadScope
            .Clear()
            .AddItem(CESEnum_TmpReadScope.ES_WfpAbolish, LoadResString(1343), True)
            .AddItem(CESEnum_TmpReadScope.ES_WfpReject, LoadResString(1344), True)
            .AddItem(CESEnum_TmpReadScope.ES_WfpRetired, LoadResString(1345), True)
            .AddItem(CESEnum_TmpReadScope.ES_WfpAccel, LoadResString(1346), True)
            If authType = AuthBy.ByRole Then
                .AddItem(CESEnum_TmpReadScope.ES_WfpSubmited, LoadResString(1347), True)
                .AddItem(CESEnum_TmpReadScope.ES_WfpInProc, LoadResString(1348), True)
                .AddItem(CESEnum_TmpReadScope.ES_WfpRefused, LoadResString(1349), True)
            End If
            .AddItem(CESEnum_TmpReadScope.ES_UsrBySub, LoadResString(1350), True)
            .AddItem(CESEnum_TmpReadScope.ES_UsrByExpr, LoadResString(1351), True)
        End With
        cboReadScope.ItemData = IIf(grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ReadScope) <> "", grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ReadScope), 0)

    End Sub

    ''' <summary>
    ''' Raises the repository's error when no tables come back. Each table becomes a node keyed "T"
    ''' plus its name, and each field a child keyed "F" plus its id; ShowAdv_ and the tree handlers
    ''' rely on these key forms.
    ''' </summary>
    Private Sub InitFlds()
        Call m_oRttRepo.Connect(g_newConnState)
        Me.m_oTabs = m_oRttRepo.GetAll(Me.RtId)
        If Me.m_oTabs Is Nothing Then
            Call Err.Raise(m_oRttRepo.ErrNumber, , m_oRttRepo.ErrDescription)
        End If
        Dim i As Integer
        Dim j As Integer
        Dim n As Integer
        Dim tTable As ESRtTable
        Dim tTabName As String
        Dim tField As ESRtField
        For i = 0 To m_oTabs.Count - 1
            tTable = m_oTabs.Item(i)
            tTabName = tTable.Name
            n = tTable.Fields.Count
            tvFldHidden.AddNode("T" & tTabName, tTabName, "", "", "", False)
            tvFldEdit.AddNode("T" & tTabName, tTabName, "", "", "", False)
            For j = 0 To n - 1
                tField = tTable.Fields.Item(j)
                tvFldHidden.AddNode("F" & tField.Id, tField.Name, "T" & tTabName, "", "", False)
                tvFldEdit.AddNode("F" & tField.Id, tField.Name, "T" & tTabName, "", "", False)
                ' Only fields of tables whose Created flag is set and whose base type is
                ' ES_FldUser can be chosen as query fields; each goes into all four combos as
                ' "table.field" with its id as item data.
                If m_oTabs.Item(i).Created And tField.BaseType = CESEnum_BaseType.ES_FldUser Then
                    Me.cboFld1.AddItem(tField.Id, tTabName & "." & tField.Name, True)
                    Me.cboFld2.AddItem(tField.Id, tTabName & "." & tField.Name, True)
                    Me.cboFld3.AddItem(tField.Id, tTabName & "." & tField.Name, True)
                    Me.cboFld4.AddItem(tField.Id, tTabName & "." & tField.Name, True)
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Appends one row per list entry in list order, then sizes the columns to their contents.
    ''' </summary>
    Private Sub ShowAuth_(ByVal g As Ocx11.MyGrid, ByVal acl As cBOAcl)
        Dim i As Integer
        For i = 0 To acl.Count - 1
            SetAciToGrd_(i, acl.Item(i))
        Next
        grdAuth.AutoResizeColumns()
    End Sub
    ''' <summary>
    ''' Values are passed in the same order as the InitGrd columns. The Fill column is C Or U Or D;
    ''' the id and name columns hold the role id and name for role entries and the user id and name
    ''' otherwise, with AuthType last.
    ''' </summary>
    Private Sub SetAciToGrd_(ByVal rowIndex As Integer, ByVal aci As cBOAci)
        grdAuth.Rows.Add( _
            IIf(aci.AuthBy = AuthBy.ByRole, m_sByRole, m_sByUser), _
            IIf(aci.AuthBy = AuthBy.ByRole, aci.RoleName, aci.UserName), _
            aci.DeptScope, _
            aci.DeptIds, _
            IIf(aci.DeptNames = "", LoadResString(51756), aci.DeptNames), _
            aci.C Or aci.U Or aci.D, _
            aci.C, aci.U, aci.D, aci.R, aci.Prt, _
            aci.CanLock, aci.CanUnlock, _
            aci.SaveLocal, aci.Export, aci.InitData, aci.DeleteDetails, aci.InitPic, aci.CanWatchWfProc, _
            CInt(aci.AdvRead.ReadScope), aci.AdvRead.PartInProc, aci.AdvRead.FillBySub, aci.AdvRead.FillBySuper, _
            aci.AdvUpd.FillFlds, aci.AdvUpd.HiddenFlds, _
            aci.AuthId, _
            IIf(aci.AuthBy = AuthBy.ByRole, aci.RoleId, aci.UserId), _
            aci.AdvUpd.SelfUpd, aci.AdvRead.ByFlds, aci.AdvRead.ExpSpec, aci.AdvRead.ExpDesc, aci.AuthBy)

    End Sub


#Region " Grid "
    Private Enum CESEnum_GrdCol
        AuthTypeDesc = 1
        RoleName
        DeptScope
        DeptIds
        DeptNames
        Fill
        C
        U
        D
        Read
        Prt
        CanLock
        CanUnlock
        SaveLocal
        Export
        InitData
        DeleteDetails
        InitPic
        CanWatchWfProc
        ReadScope
        PartInProc
        FillBySub
        FillBySuper
        FldsEditable
        FldsHidden
        AuthId
        RoleId
        SelfUpd
        ByFlds
        ExpSpec
        ExpDesc
        AuthType
    End Enum

#End Region

    ''' <summary>
    ''' The roles already in the grid that SimpleQry reports as built in are handed to SelectRole
    ''' along with the output lists, then the chosen ids and names are added as role rows.
    ''' </summary>
    Private Sub btnAddRole_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddRole.Click
        Dim sRoleIds As String = ""
        Dim sRoleNames As String = ""
        Dim sSelectedAuthRoleIds As String
        sSelectedAuthRoleIds = Me.GetRolesInGrd()
        If SelectRole(sRoleIds, sRoleNames, sSelectedAuthRoleIds) Then
            Me.AddItem(sRoleIds, sRoleNames, ESCommonClass.AuthBy.ByRole)
        End If

    End Sub

    ''' <summary>
    ''' Returns a comma-joined list of the RoleId cells that RoleIsBuiltIn accepts, or "" when the
    ''' grid is empty. User rows also keep their id in the RoleId column, so they go through the
    ''' same check.
    ''' </summary>
    Private Function GetRolesInGrd() As String
        If grdAuth.Rows.Count = 0 Then
            GetRolesInGrd = ""
            Exit Function
        End If
        Dim i As Integer
        Dim s As String = ""
        For i = 0 To grdAuth.RowCount - 1

            If SimpleQry.RoleIsBuiltIn(CInt(grdAuth.Text(i, CESEnum_GrdCol.RoleId))) Then
                Call AppItemToList(grdAuth.Text(i, CESEnum_GrdCol.RoleId), s, ",")
            End If
        Next
        GetRolesInGrd = s
    End Function
    ''' <summary>
    ''' ids and names are parallel comma lists, so item i of each describes the same role or user.
    ''' An empty ids string adds nothing. Example: ids "3,8" and names "A,B" add two rows.
    ''' </summary>
    Private Sub AddItem(ByVal ids As String, ByVal names As String, ByVal authType As Integer)

        If ids = "" Then Exit Sub
        Dim strRoleId() As String = Split(ids, ",")
        Dim strRoleName() As String = Split(names, ",")
        Dim i As Integer
        Dim j As Integer
        Dim tAdd As Boolean
        Dim aci As cBOAci

        For i = 0 To UBound(strRoleId)
            tAdd = True
            ' Only user rows are checked for duplicates here: a user whose id already sits in a
            ' row of the same auth type is skipped.
            If authType = AuthBy.ByUser Then
                For j = 0 To grdAuth.RowCount - 1
                    If grdAuth.Text(j, CESEnum_GrdCol.RoleId) = strRoleId(i) AndAlso grdAuth.Text(j, CESEnum_GrdCol.AuthType) = authType Then
                        tAdd = False
                        Exit For
                    End If
                Next
            End If

            If tAdd Then
                With Me.grdAuth
                    j = .RowCount
                End With

                ' New entries get create, update, delete, read, delete-details and workflow-watch
                ' rights and read scope ES_WfpAbolish, while print, export and local save are off.
                aci = New cBOAci()
                With aci
                    .RoleId = IIf(authType = AuthBy.ByRole, strRoleId(i), 0)
                    .RoleName = IIf(authType = AuthBy.ByRole, strRoleName(i), "")
                    .C = True
                    .U = True
                    .D = True
                    .R = True
                    .DeleteDetails = True
                    .CanWatchWfProc = True
                    .AdvRead.ReadScope = CESEnum_TmpReadScope.ES_WfpAbolish
                    .Prt = False
                    .Export = False
                    .SaveLocal = False
                    .AuthBy = authType
                    .UserId = IIf(authType <> AuthBy.ByRole, strRoleId(i), 0)
                    .UserName = IIf(authType <> AuthBy.ByRole, strRoleName(i), "")
                End With
                SetAciToGrd_(j, aci)
            End If
        Next

    End Sub
    ''' <summary>
    ''' AssignTmpAuth2 returns the creator id and whether the current user submitted. The current
    ''' user's id is passed only when submitted, and the creator id goes to SelectUsers as sNotIn
    ''' unless it is -1, in which case sNotIn is empty.
    ''' </summary>
    Private Sub btnAddUser_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddUser.Click
        Dim sUserIds As String = ""
        Dim sUserNames As String = ""
        Dim bCurUserSubmited As Boolean
        Dim iCreator As Integer
        Dim iCurUserId As Integer
        Dim sNotIn As String
        Dim sDeptIds As String = ""
        Dim sDeptNames As String = ""
        Dim sDeptLvls As String = ""

        iCurUserId = 0
        Call SimpleQry.AssignTmpAuth2(iCreator, bCurUserSubmited)
        If bCurUserSubmited Then
            iCurUserId = g_newConnState.loginInfo.userId
        End If
        If iCreator = -1 Then
            sNotIn = ""
        Else
            sNotIn = iCreator
        End If
        If SelectUsers(sUserIds, sUserNames, sDeptIds, sDeptNames, sDeptLvls, sNotIn, iCurUserId, "", True) Then
            Call AddItem(sUserIds, sUserNames, AuthBy.ByUser)
        End If
    End Sub

    ''' <summary>
    ''' Removes only the current row; with no current row nothing happens.
    ''' </summary>
    Private Sub btnDelRole_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelRole.Click
        If Me.grdAuth.CurrentRow Is Nothing Then
            Exit Sub
        End If
        Me.grdAuth.Rows.Remove(grdAuth.CurrentRow)

    End Sub

    ''' <summary>
    ''' Opens the template designer for the same template; its result changes nothing in this
    ''' dialog.
    ''' </summary>
    Private Sub btnDesigner_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDesigner.Click
        Dim f As New frmDgn_TmpDesigner
        If f.ShowAndReturn(Me.m_sRtId, m_sRtName) = System.Windows.Forms.DialogResult.OK Then
            '表单设计
        End If
    End Sub

    ''' <summary>
    ''' Shows grpAddCond for ES_UsrBySub and grpDanCond for ES_UsrByExpr and hides both for other
    ''' scopes. The scope is written to the current row only when rows exist and monitoring is on.
    ''' </summary>
    Private Sub cboReadScope_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboReadScope.SelectedIndexChanged
        Me.grpAddCond.Visible = False
        Me.grpDanCond.Visible = False
        Dim i As CESEnum_TmpReadScope = GetReadScope_()
        If i = CESEnum_TmpReadScope.ES_UsrBySub Then
            Me.grpAddCond.Visible = True
        ElseIf i = CESEnum_TmpReadScope.ES_UsrByExpr Then
            Me.grpDanCond.Visible = True
        End If
        If Me.grdAuth.RowCount = 0 Then Exit Sub

        If Not Me.m_bMonitor Then Exit Sub
        grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ReadScope) = CInt(i)
    End Sub
    Private Function GetReadScope_() As CESEnum_TmpReadScope
        GetReadScope_ = CInt(cboReadScope.ItemData)
    End Function
    ''' <summary>
    ''' Checking or unchecking a query field box clears its combo, so a newly checked box adds
    ''' nothing to ByFlds until a field is chosen in its combo.
    ''' </summary>
    Private Sub chkFld1_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkFld1.CheckedChanged
        Me.cboFld1.Enabled = chkFld1.Checked
        Me.cboFld1.Text = ""
        Me.cboFld1.SelectedIndex = -1
        If Me.m_bMonitor Then
            grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ByFlds) = GetByFlds_()
        End If
    End Sub

    Private Sub chkFld2_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkFld2.CheckedChanged
        Me.cboFld2.Enabled = chkFld2.Checked
        Me.cboFld2.Text = ""
        Me.cboFld2.SelectedIndex = -1
        If Me.m_bMonitor Then
            grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ByFlds) = GetByFlds_()
        End If
    End Sub

    Private Sub chkFld3_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkFld3.CheckedChanged
        Me.cboFld3.Enabled = chkFld3.Checked
        Me.cboFld3.Text = ""
        Me.cboFld3.SelectedIndex = -1
        If Me.m_bMonitor Then
            grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ByFlds) = GetByFlds_()
        End If
    End Sub

    Private Sub chkFld4_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkFld4.CheckedChanged
        Me.cboFld4.Enabled = chkFld4.Checked
        Me.cboFld4.Text = ""
        Me.cboFld4.SelectedIndex = -1
        If Me.m_bMonitor Then
            grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ByFlds) = GetByFlds_()
        End If
    End Sub

    ''' <summary>
    ''' Unchecking the expression box clears the expression text box and, while monitoring, the
    ''' row's ExpSpec and ExpDesc. The select button is enabled only while the box is checked.
    ''' </summary>
    Private Sub chkFld5_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkFld5.CheckedChanged
        If Not chkFld5.Checked Then
            '取消选定表达式，清除已设置的表达式
            If Me.m_bMonitor Then
                grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ExpSpec) = ""
                grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ExpDesc) = ""
            End If

            txtExpDesc.Text = ""
        End If
        If Me.m_bMonitor Then
            grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ByFlds) = GetByFlds_()
        End If
        btnSel.Enabled = chkFld5.Checked

    End Sub
    ''' <summary>
    ''' Builds the row's query-condition string as "fieldId,type" items joined by "|". Type 0 to 3
    ''' stands for chkFld1 to chkFld4, and a checked chkFld5 adds one item with no id and the
    ''' expression type E. Example: field 12 in cboFld1, field 7 in cboFld3 and chkFld5 checked give
    ''' "|12,0|7,2|,E", which is cut to "12,0|7,2|,E". A box that is checked with no field chosen
    ''' adds nothing.
    ''' </summary>
    Private Function GetByFlds_() As String

        Dim byflds As String = ""
        If chkFld1.Checked And (cboFld1.SelectedIndex >= 0) Then
            byflds = byflds & "|" & cboFld1.ItemData & "," & 0
        End If
        If chkFld2.Checked And (cboFld2.SelectedIndex >= 0) Then
            byflds = byflds & "|" & cboFld2.ItemData & "," & 1
        End If
        If chkFld3.Checked And (cboFld3.SelectedIndex >= 0) Then
            byflds = byflds & "|" & cboFld3.ItemData & "," & 2
        End If
        If chkFld4.Checked And (cboFld4.SelectedIndex >= 0) Then
            byflds = byflds & "|" & cboFld4.ItemData & "," & 3
        End If
        If chkFld5.Checked Then
            byflds = byflds & "|" & "," & CInt(CESEnum_ExpDataType.ES_TypeExp)
        End If
        If byflds <> "" Then
            ' Drops the leading "|" that the first appended item brings.
            byflds = Mid(byflds, 2)
        End If


        GetByFlds_ = byflds

    End Function

    ''' <summary>
    ''' Copies the box state into the row; GetAciFromGrd_ later reads the cell as checked when it
    ''' equals resource string 81.
    ''' </summary>
    Private Sub chkInProc_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkInProc.CheckedChanged
        If Not m_bMonitor Then Exit Sub
        grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.PartInProc) = chkInProc.Checked
    End Sub

    Private Sub chkBySub_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkBySub.CheckedChanged
        If Not m_bMonitor Then Exit Sub
        grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.FillBySub) = chkBySub.Checked
    End Sub

    ''' <summary>
    ''' Entries are rebuilt from the grid from scratch, so rows removed in the grid drop out of the
    ''' list. When saving fails, an error is raised and DialogResult is never set to OK.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click

        If Not ValidInput() Then Exit Sub
        Dim aci As cBOAci
        Me.m_oAcl.Clear()
        Dim i As Integer
        ' GetAciFromGrd_ takes a 1-based row number, hence 1 to RowCount.
        For i = 1 To Me.grdAuth.RowCount
            aci = GetAciFromGrd_(i)
            m_oAcl.Add(aci)
        Next
        If m_bSave AndAlso Not m_oRepo.SetAcl(m_oTmp) Then
            Call Err.Raise(m_oRepo.ErrNumber, Description:=m_oRepo.ErrDescription)
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

    End Sub
    ''' <summary>
    ''' Returns False, after a message, for an empty grid, for a readable row with expression scope
    ''' that lacks query fields or an expression text, and for two rows with the same name whose
    ''' department lists overlap.
    ''' </summary>
    Private Function ValidInput() As Boolean
        If grdAuth.RowCount = 0 Then
            EchoMsg(LoadResString(1352), True)
            btnAddRole.Focus()
            Exit Function
        End If
        Dim i As Integer
        Dim strRoleNames() As String
        Dim strDepts() As String
        Dim strRoleId() As String
        Dim strDept() As String
        Dim n As Integer
        Dim sRoleNames As String = ""
        Dim sDepts As String = ""

        For i = 0 To grdAuth.RowCount - 1
            ' Read counts as checked when its text equals resource string 81; only such rows with
            ' scope ES_UsrByExpr need query conditions.
            If IIf(grdAuth.Text(i, CESEnum_GrdCol.Read) = LoadResString(81), True, False) And grdAuth.Text(i, CESEnum_GrdCol.ReadScope) = CInt(CESEnum_TmpReadScope.ES_UsrByExpr) Then '检查表达式
                '查询条件检查
                If grdAuth.Text(i, CESEnum_GrdCol.ByFlds) = "" Then
                    EchoMsg(GetErrMsg(LoadResString(1353), grdAuth.Text(i, CESEnum_GrdCol.RoleName)), True)
                    ' Selects the failing row and reloads its side panel so the user sees the
                    ' setting to fix.
                    Me.grdAuth.SelectedRow(i)
                    GrdAuth_RowColChange()
                    Exit Function
                End If
                ' ByFlds items are "id,type"; an item with the expression type needs a non-empty
                ' ExpDesc on the row.
                strRoleId = Split(grdAuth.Text(i, CESEnum_GrdCol.ByFlds), "|") 'id,type|id,type|.....
                For n = 0 To UBound(strRoleId)
                    strDept = Split(strRoleId(n), ",")
                    If strDept(1) = CInt(CESEnum_ExpDataType.ES_TypeExp) AndAlso grdAuth.Text(i, CESEnum_GrdCol.ExpDesc) = "" Then
                        EchoMsg(GetErrMsg(LoadResString(1354), grdAuth.Text(i, CESEnum_GrdCol.RoleName)), True)
                        Me.grdAuth.SelectedRow(i)
                        GrdAuth_RowColChange()
                        btnSel.Focus()
                        Exit Function
                    End If
                Next

            End If
            ' sRoleNames and sDepts grow in step, comma-joined names and "|"-joined department
            ' lists, so index n of each refers to the same earlier row. A name seen before is
            ' accepted only when IsSame reports no shared department: earlier "Sales,HR" and now
            ' "HR" is rejected, earlier "Sales" and now "HR" passes.
            If sRoleNames <> "" Then
                strRoleNames = Split(sRoleNames, ",")
                strDepts = Split(sDepts, "|")
                For n = 0 To UBound(strRoleNames)
                    If strRoleNames(n) = grdAuth.Text(i, CESEnum_GrdCol.RoleName) And IsSame(strDepts(n), grdAuth.Text(i, CESEnum_GrdCol.DeptNames)) = False Then
                        EchoMsg(LoadResString(1355, 1356))
                        btnAddRole.Focus()
                        Exit Function
                    End If
                Next


                sRoleNames = sRoleNames & "," & grdAuth.Text(i, CESEnum_GrdCol.RoleName)
                sDepts = sDepts & "|" & grdAuth.Text(i, CESEnum_GrdCol.DeptNames)
            Else
                sRoleNames = grdAuth.Text(i, CESEnum_GrdCol.RoleName)
                sDepts = grdAuth.Text(i, CESEnum_GrdCol.DeptNames)
            End If

        Next
        ValidInput = True
    End Function


    ''' <summary>
    ''' Returns True only when the two comma lists share no item. The two resource strings count as
    ''' empty first, and equal lists, including two empty ones, return False. Example: "A,B" and "C"
    ''' give True, "A,B" and "B" give False.
    ''' </summary>
    Private Function IsSame(ByVal sDept1 As String, ByVal sDept2 As String) As Boolean
        If sDept1 = LoadResString(1357) Then
            sDept1 = ""
        End If
        If sDept2 = LoadResString(1358) Then
            sDept2 = ""
        End If
        If sDept1 = sDept2 Then
            IsSame = False
            Exit Function
        End If
        Dim strDept1() As String = Split(sDept1, ",")
        Dim strDept2() As String = Split(sDept2, ",")
        Dim i As Integer
        Dim j As Integer
        For i = 0 To UBound(strDept1)
            For j = 0 To UBound(strDept2)
                If strDept1(i) = strDept2(j) Then
                    IsSame = False
                    Exit Function
                End If
            Next
        Next
        IsSame = True

    End Function
    ''' <summary>
    ''' r is 1-based and turned into the grid's 0-based row. DeptScope is 1 only when DeptIds is
    ''' non-empty, and the department names are kept only then, so a row with names but no ids
    ''' stores none.
    ''' </summary>
    Private Function GetAciFromGrd_(ByVal r As Integer) As cBOAci
        Dim aci As New cBOAci
        r = r - 1
        With grdAuth
            aci.AuthId = .Text(r, CESEnum_GrdCol.AuthId)
            aci.AuthBy = .Text(r, CESEnum_GrdCol.AuthType)
            aci.RoleId = IIf(aci.AuthBy = AuthBy.ByRole, .Text(r, CESEnum_GrdCol.RoleId), 0)
            aci.RoleName = IIf(aci.AuthBy = AuthBy.ByRole, .Text(r, CESEnum_GrdCol.RoleName), "")
            aci.UserId = IIf(aci.AuthBy <> AuthBy.ByRole, .Text(r, CESEnum_GrdCol.RoleId), 0)
            aci.UserName = IIf(aci.AuthBy <> AuthBy.ByRole, .Text(r, CESEnum_GrdCol.RoleName), "")
            aci.DeptIds = .Text(r, CESEnum_GrdCol.DeptIds)
            aci.DeptScope = IIf(aci.DeptIds <> "", 1, 0)
            aci.DeptNames = IIf(aci.DeptIds <> "", .Text(r, CESEnum_GrdCol.DeptNames), "")
            aci.C = IIf(.Text(r, CESEnum_GrdCol.C) = LoadResString(81), True, False)
            aci.U = IIf(.Text(r, CESEnum_GrdCol.U) = LoadResString(81), True, False)
            aci.D = IIf(.Text(r, CESEnum_GrdCol.D) = LoadResString(81), True, False)
            aci.R = IIf(.Text(r, CESEnum_GrdCol.Read) = LoadResString(81), True, False)
            aci.Prt = IIf(.Text(r, CESEnum_GrdCol.Prt) = LoadResString(81), True, False)
            aci.CanLock = IIf(.Text(r, CESEnum_GrdCol.CanLock) = LoadResString(81), True, False)
            aci.CanUnlock = IIf(.Text(r, CESEnum_GrdCol.CanUnlock) = LoadResString(81), True, False)
            aci.SaveLocal = IIf(.Text(r, CESEnum_GrdCol.SaveLocal) = LoadResString(81), True, False)
            aci.Export = IIf(.Text(r, CESEnum_GrdCol.Export) = LoadResString(81), True, False)
            aci.InitData = IIf(.Text(r, CESEnum_GrdCol.InitData) = LoadResString(81), True, False)
            aci.DeleteDetails = IIf(.Text(r, CESEnum_GrdCol.DeleteDetails) = LoadResString(81), True, False)
            aci.InitPic = IIf(.Text(r, CESEnum_GrdCol.InitPic) = LoadResString(81), True, False)
            aci.CanWatchWfProc = IIf(.Text(r, CESEnum_GrdCol.CanWatchWfProc) = LoadResString(81), True, False)
            aci.AdvRead.PartInProc = IIf(.Text(r, CESEnum_GrdCol.PartInProc) = LoadResString(81), True, False)
            aci.AdvRead.FillBySub = IIf(.Text(r, CESEnum_GrdCol.FillBySub) = LoadResString(81), True, False)
            aci.AdvRead.FillBySuper = IIf(.Text(r, CESEnum_GrdCol.FillBySuper) = LoadResString(81), True, False)
            aci.AdvRead.ReadScope = CInt(.Text(r, CESEnum_GrdCol.ReadScope))
            aci.AdvUpd.FillFlds = .Text(r, CESEnum_GrdCol.FldsEditable)
            aci.AdvUpd.HiddenFlds = .Text(r, CESEnum_GrdCol.FldsHidden)
            aci.AdvUpd.SelfUpd = IIf(.Text(r, CESEnum_GrdCol.SelfUpd) = LoadResString(81), True, False)
            aci.AdvRead.ByFlds = .Text(r, CESEnum_GrdCol.ByFlds)
            aci.AdvRead.ExpSpec = .Text(r, CESEnum_GrdCol.ExpSpec)
            aci.AdvRead.ExpDesc = .Text(r, CESEnum_GrdCol.ExpDesc)
        End With
        GetAciFromGrd_ = aci

    End Function
    ''' <summary>
    ''' Turns monitoring off while ShowAdv_ sets the side controls, so those changes do not flow
    ''' back into the row being shown.
    ''' </summary>
    Private Sub GrdAuth_RowColChange()

        If Me.grdAuth.RowCount = 0 Then Exit Sub

        Me.m_bMonitor = False
        Call ShowAdv_()
        Me.m_bMonitor = True

    End Sub
    ''' <summary>
    ''' First resets every side control, then loads the current row's entry. Callers must set
    ''' m_bMonitor to False around it, since the resets would otherwise overwrite the row's cells
    ''' through the change handlers.
    ''' </summary>
    Private Sub ShowAdv_()
        Dim f As Integer
        Dim a() As String
        Dim i As Integer
        Dim k As Integer
        Dim m As Integer
        Dim tById As String

        Dim aci As cBOAci
        f = Me.grdAuth.CurrentRowIndex
        aci = GetAciFromGrd_(f + 1)
        '填充
        cboReadScope.SelectedIndex = 0
        cboHidden.SelectedIndex = 0
        cboEdit.SelectedIndex = 0
        chkFld1.Checked = False
        chkFld2.Checked = False
        chkFld3.Checked = False
        chkFld4.Checked = False
        chkFld5.Checked = False
        Me.cboFld1.SelectedText = ""
        Me.cboFld2.SelectedText = ""
        Me.cboFld3.SelectedText = ""
        Me.cboFld4.SelectedText = ""
        Me.txtExpDesc.Text = ""

        cboReadScope.ItemData = aci.AdvRead.ReadScope
        Me.chkInProc.Checked = aci.AdvRead.PartInProc
        Me.chkBySub.Checked = aci.AdvRead.FillBySub
        Me.chkSelfUpd.Checked = aci.AdvUpd.SelfUpd

        If aci.AdvRead.ReadScope = CESEnum_TmpReadScope.ES_UsrByExpr Then

            ' Items without a comma are skipped. Types 0
            ' to 3 fill the field combos, and a type of 4 or more checks chkFld5.
            a = Split(aci.AdvRead.ByFlds, "|", , CompareMethod.Text)
            For i = 0 To UBound(a)
                ' Example: item "12,2" checks chkFld3 and puts id 12 into cboFld3.
                k = InStr(1, a(i), ",") 'id,type
                If k > 0 Then
                    tById = Mid(a(i), 1, k - 1)
                    m = Mid(a(i), k + 1)
                    Select Case m
                        Case 0
                            chkFld1.Checked = True
                        Case 1
                            chkFld2.Checked = True
                        Case 2
                            chkFld3.Checked = True
                        Case 3
                            chkFld4.Checked = True
                    End Select
                    If m < 4 Then

                        Select Case m
                            Case 0
                                cboFld1.ItemData = CLng(tById)
                            Case 1
                                cboFld2.ItemData = CLng(tById)
                            Case 2
                                cboFld3.ItemData = CLng(tById)
                            Case 3
                                cboFld4.ItemData = CLng(tById)
                        End Select

                    Else
                        chkFld5.Checked = True  '表达式查询
                        txtExpDesc.Text = aci.AdvRead.ExpDesc

                    End If
                End If

            Next

        End If

        '可修改单据项
        Call Me.TvSelectAll(Me.tvFldEdit, False)
        ' Field lists are "|"-separated field ids; any non-empty list selects combo item 1, checks
        ' the matching "F" nodes and expands their table nodes, and ids with no node are skipped.
        If aci.AdvUpd.FillFlds = "" Then
            cboEdit.SelectedItem = cboEdit.Items.Item(0)
        Else
            cboEdit.SelectedItem = cboEdit.Items.Item(1)
            a = Split(aci.AdvUpd.FillFlds, "|", , CompareMethod.Text)
            For i = 0 To UBound(a)
                If a(i) <> "" AndAlso tvFldEdit.GetNode("F" & a(i)) IsNot Nothing Then
                    tvFldEdit.GetNode("F" & a(i)).Checked = True
                    tvFldEdit.GetNode("F" & a(i)).Parent.Expand()
                End If
            Next
        End If

        '隐藏单据项
        Call Me.TvSelectAll(Me.tvFldHidden, False)
        If aci.AdvUpd.HiddenFlds = "" Then
            cboHidden.SelectedItem = cboHidden.Items.Item(0)
        Else
            cboHidden.SelectedItem = cboHidden.Items.Item(1)
            a = Split(aci.AdvUpd.HiddenFlds, "|", , CompareMethod.Text)
            For i = 0 To UBound(a)
                If a(i) <> "" AndAlso tvFldHidden.GetNode("F" & a(i)) IsNot Nothing Then
                    tvFldHidden.GetNode("F" & a(i)).Checked = True
                    tvFldHidden.GetNode("F" & a(i)).Parent.Expand()
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Sets Checked on each node in tv.Nodes; called from ShowAdv_ while monitoring is off, so the
    ''' check handlers neither cascade nor touch the grid.
    ''' </summary>
    Private Sub TvSelectAll(ByRef tv As Ocx11.MyTree, ByVal selected As Boolean)
        If tv.Nodes.Count = 0 Then Exit Sub

        Dim i As Integer
        With tv
            For i = 0 To .Nodes.Count - 1
                .Nodes(i).Checked = selected
            Next
        End With

    End Sub
    ''' <summary>
    ''' A table node passes its check state to its fields; a field node adds or removes its id in
    ''' the current row's FldsHidden list. Nothing happens while monitoring is off.
    ''' </summary>
    Private Sub tvFldHidden_NodeCheckChanged(ByVal node As System.Windows.Forms.TreeNode) Handles tvFldHidden.NodeCheckChanged
        If Not m_bMonitor Then Exit Sub

        If Mid(node.Name, 1, 1) = "T" Then
            Call SelectSubNode(Me.tvFldHidden, node.Name)
        End If
        If Mid(node.Name, 1, 1) = "F" Then
            Dim t As String
            t = Me.grdAuth.Text(Me.grdAuth.CurrentRowIndex, CESEnum_GrdCol.FldsHidden)
            SelectedFlds(Me.tvFldHidden, node.Name, t)
            Me.grdAuth.Text(Me.grdAuth.CurrentRowIndex, CESEnum_GrdCol.FldsHidden) = t
        End If
    End Sub
    ''' <summary>
    ''' The key's first character is the "F" prefix, so "F12" adds or removes field id 12 in
    ''' currentFlds, which the caller then writes back.
    ''' </summary>
    Private Sub SelectedFlds(ByVal tv As Ocx11.MyTree, ByVal key As String, ByRef currentFlds As String)
        Dim selected As Boolean
        Dim fName As String
        selected = tv.GetNode(key).Checked
        fName = Mid(key, 2)
        If selected Then
            Call AppItemToList(fName, currentFlds)
        Else
            Call RemoveItemFromList(fName, currentFlds)
        End If

    End Sub
    ''' <summary>
    ''' Copies the node's check state to its direct children only.
    ''' </summary>
    Private Sub SelectSubNode(ByVal tv As Ocx11.MyTree, ByVal key As String)
        Dim checked As Boolean
        Dim node As TreeNode
        checked = tv.Nodes(key).Checked
        Dim i As Integer
        For i = 0 To tv.Nodes(key).Nodes.Count - 1
            node = tv.Nodes(key).Nodes(i)
            node.Checked = checked
        Next
    End Sub

    Private Sub tvFldEdit_NodeCheckChanged(ByVal node As System.Windows.Forms.TreeNode) Handles tvFldEdit.NodeCheckChanged
        If Not m_bMonitor Then Exit Sub

        If Mid(node.Name, 1, 1) = "T" Then
            Call SelectSubNode(Me.tvFldEdit, node.Name)
        End If
        If Mid(node.Name, 1, 1) = "F" Then
            Dim t As String
            t = Me.grdAuth.Text(Me.grdAuth.CurrentRowIndex, CESEnum_GrdCol.FldsEditable)
            SelectedFlds(Me.tvFldEdit, node.Name, t)
            Me.grdAuth.Text(Me.grdAuth.CurrentRowIndex, CESEnum_GrdCol.FldsEditable) = t

        End If
    End Sub

    ''' <summary>
    ''' Item 0 hides the tree and unchecks every checked node; while monitoring, it also empties
    ''' FldsHidden of the current row. Item 1 only shows the tree.
    ''' </summary>
    Private Sub cboHidden_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboHidden.SelectedIndexChanged
        Me.tvFldHidden.Visible = cboHidden.SelectedIndex <> 0
        If Not Me.tvFldHidden.Visible And Not tvFldHidden.CheckedNodes Is Nothing Then
            Dim a As System.Windows.Forms.TreeNode() = tvFldHidden.CheckedNodes
            Dim i As Integer
            For i = 0 To UBound(a)
                a(i).Checked = False
            Next

        End If

        If Not m_bMonitor Then Exit Sub
        If cboHidden.SelectedIndex = 0 And Not IsNothing(grdAuth.CurrentRow) Then
            grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.FldsHidden) = ""
        End If


    End Sub

    ''' <summary>
    ''' Same rules as cboHidden, for the editable-field tree and the FldsEditable column.
    ''' </summary>
    Private Sub cboEdit_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboEdit.SelectedIndexChanged
        Me.tvFldEdit.Visible = cboEdit.SelectedIndex <> 0
        If Not Me.tvFldEdit.Visible And Not tvFldEdit.CheckedNodes Is Nothing Then
            Dim a As System.Windows.Forms.TreeNode() = tvFldEdit.CheckedNodes
            Dim i As Integer
            For i = 0 To UBound(a)
                a(i).Checked = False
            Next

        End If
        If Not m_bMonitor Then Exit Sub
        If cboEdit.SelectedIndex = 0 And Not IsNothing(grdAuth.CurrentRow) Then
            grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.FldsEditable) = ""
        End If

    End Sub

    Private Sub chkSelfUpd_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkSelfUpd.CheckedChanged
        If Not m_bMonitor Then Exit Sub
        If Not IsNothing(grdAuth.CurrentRow) Then
            grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.SelfUpd) = chkSelfUpd.Checked
        End If
    End Sub
    ''' <summary>
    ''' Opens the expression editor on the current row's ExpDesc. On success the text goes to the
    ''' text box and the row, and ExpSpec is emptied, so the row never holds a spec left from an
    ''' earlier text.
    ''' </summary>
    Private Sub btnSel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSel.Click
        '选择表达式

        If grdAuth.RowCount = 0 Then Exit Sub
        Dim scheData As Enum_ExpDataType = Enum_ExpDataType.ES_TypeBool
        Dim tExp As String = grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ExpDesc)
        Dim tChecked As Boolean = False
        Dim tDataType As Enum_ExpDataType = Enum_ExpDataType.ES_TypeInt
        Dim tUsefor As Enum_esExpUseFor = Enum_esExpUseFor.ES_EXPAUTH
        Dim tRetDataType As Enum_ExpDataType = scheData
        Dim s As String = ""


        If InputExp(tExp, tChecked, tDataType, tUsefor, tRetDataType, s, Me.m_sRtId, LoadResString(1360)) Then
            txtExpDesc.Text = tExp
            grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ExpDesc) = txtExpDesc.Text
            grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ExpSpec) = "" '有待编译
        End If

    End Sub

    ''' <summary>
    ''' Only clicks in the Read column matter; the edited value of that cell decides which tab
    ''' CheckQry_ shows.
    ''' </summary>
    Private Sub grdAuth_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdAuth.CellContentClick
        If grdAuth.RealColumnIndex(e.ColumnIndex) <> CESEnum_GrdCol.Read Then Exit Sub

        Dim tCheck As Boolean = IIf(grdAuth.EditedFormattedValue(e.RowIndex, CESEnum_GrdCol.Read) = LoadResString(81), True, False)
        Call CheckQry_(tCheck)

    End Sub

    ''' <summary>
    ''' Same as GrdAuth_RowColChange, but first picks the tab that fits the new row's Read right.
    ''' </summary>
    Private Sub grdAuth_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles grdAuth.SelectionChanged
        If grdAuth.RowCount = 0 Then Exit Sub
        m_bMonitor = False
        Dim tCheck As Boolean = IIf(grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.Read) = LoadResString(81), True, False)
        Call CheckQry_(tCheck)
        ShowAdv_()
        m_bMonitor = True
    End Sub
    ''' <summary>
    ''' A readable row opens TabPage1, any other row TabPage3; TabControl1_SelectedIndexChanged
    ''' keeps the user off TabPage1 and TabPage2 for rows without read rights.
    ''' </summary>
    Private Sub CheckQry_(ByVal checked As Boolean)
        If checked Then
            TabControl1.SelectedTab = TabPage1
        Else
            TabControl1.SelectedTab = TabPage3
        End If


    End Sub


    Private Sub cboFld1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboFld1.SelectedIndexChanged
        If Not m_bMonitor Then Exit Sub
        grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ByFlds) = GetByFlds_()

    End Sub

    Private Sub cboFld2_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboFld2.SelectedIndexChanged
        If Not m_bMonitor Then Exit Sub
        grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ByFlds) = GetByFlds_()

    End Sub

    Private Sub cboFld3_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboFld3.SelectedIndexChanged
        If Not m_bMonitor Then Exit Sub
        grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ByFlds) = GetByFlds_()


    End Sub

    Private Sub cboFld4_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboFld4.SelectedIndexChanged
        If Not m_bMonitor Then Exit Sub
        grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.ByFlds) = GetByFlds_()

    End Sub

    Private Sub frmDgn_TmpAuth_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Init()

    End Sub


    ''' <summary>
    ''' Clearing the department cell empties the ids and puts back resource text 52977 as the name.
    ''' </summary>
    Private Sub grdAuth_popClear(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles grdAuth.popClear
        grdAuth.Text(rowIndex, CESEnum_GrdCol.DeptIds) = ""
        grdAuth.Text(rowIndex, CESEnum_GrdCol.DeptNames) = ResourceControl.LoadResString(52977)
    End Sub

    ''' <summary>
    ''' User rows have no department choice. SelectDept returns "ids|names", so "5|Sales" stores
    ''' DeptIds "5" and DeptNames "Sales"; an empty result stores no ids and the default name text.
    ''' </summary>
    Private Sub grdAuth_popup(ByVal sender As Object, ByVal e As Ocx11.BtnPopupEventArgs) Handles grdAuth.popup
        Select Case grdAuth.Text(e.RowIndex, CESEnum_GrdCol.AuthType)
            Case ESCommonClass.AuthBy.ByUser
                Exit Sub
        End Select
        Dim sId As String = ""
        Dim sDeptIds As String
        Dim sDeptNames As String
        Dim strDept() As String
        If SelectDept(grdAuth.Text(e.RowIndex, CESEnum_GrdCol.DeptIds), sId) Then
            sDeptNames = ResourceControl.LoadResString(52977)
            sDeptIds = ""
            If sId.Length > 0 Then
                strDept = Split(sId, "|")
                sDeptIds = strDept(0).ToString
                sDeptNames = strDept(1).ToString
            End If

            grdAuth.Text(e.RowIndex, CESEnum_GrdCol.DeptIds) = sDeptIds
            grdAuth.Text(e.RowIndex, CESEnum_GrdCol.DeptNames) = sDeptNames
        End If
    End Sub

    ''' <summary>
    ''' Moves back to TabPage3 whenever TabPage1 or TabPage2 is chosen for a row whose Read cell is
    ''' not checked.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TabControl1.SelectedIndexChanged
        Dim tCheck As Boolean = IIf(grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.Read) = LoadResString(81), True, False)
        If Not tCheck And (TabControl1.SelectedTab Is TabPage1 Or TabControl1.SelectedTab Is TabPage2) Then
            TabControl1.SelectedTab = TabPage3
        End If

    End Sub

    ''' <summary>
    ''' Each move of the current cell rebuilds the read-scope list for that row's auth type, since
    ''' role rows offer more scopes than user rows.
    ''' </summary>
    Private Sub grdAuth_CurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs) Handles grdAuth.CurrentCellChanged
        Me.InitReadScope(grdAuth.Text(grdAuth.CurrentRowIndex, CESEnum_GrdCol.AuthType))

    End Sub


End Class
