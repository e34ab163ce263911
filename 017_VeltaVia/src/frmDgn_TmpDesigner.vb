' Lets the user mark, per operator, query, rewrite and map rights on a template and saves them as
' its designer list. ShowAndReturn stores the template name. The Load handler then connects the
' repository, loads the stored list into m_oTmp, shows one grid row per entry and appends an empty
' row for each operator not yet listed. The Dgn column sets all three right columns at once, for
' one row or, from its header, for all editable rows. On OK the list in m_oTmp is rebuilt from the
' grid and written back through the same repository.
Option Compare Text

Imports ADODB
Imports Ocx11
Imports ESMbCore12
Imports CLDBCommon
Imports ESCore3

Partial Public Class frmDgn_TmpDesigner : Inherits BaseDialogForm

#Region "ctrType"
    ''' <summary>
    ''' Grid column positions, matching the literal indexes used elsewhere in the form. UserId holds
    ''' the operator id in a zero-width column.
    ''' </summary>
    Private Enum CESEnum_GrdCol'字段序号
        UserName = 1
        Dgn = 2
        Qry = 3
        Rewrite = 4
        Map = 5
        UserId = 6
    End Enum
#End Region

#Region "公共函数"
    Private m_sRtId As String'Rt id
    Private m_sRtName As String'Rt name
    ''' <summary>
    ''' Init later uses the stored name to load the designer list and fill the name box. The result
    ''' is the DialogResult that the OK or Cancel handler set before closing.
    ''' </summary>
    Public Function ShowAndReturn(ByVal rtId As String, ByVal rtName As String) As DialogResult
        m_sRtId = rtId
        m_sRtName = rtName
        Call MyBase.ShowAndReturn()
        ShowAndReturn = Me.DialogResult
    End Function
#End Region

    ''' <summary>
    ''' Init fills DesignAcl from the repository, and btnOK_Click clears and rebuilds it from the
    ''' grid. The repository is connected only in Init, so saving depends on the form having loaded.
    ''' </summary>
    Dim m_oTmp As New cTmp
    Dim m_oRepo As New cTmpRepo

#Region "系统函数"

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try         
            '1、检查是否选了角色
            Dim i As Integer
            Dim iCheckCount As Integer = 0
            Dim oDesignAci As cBODesignAci
            With m_oTmp
                ' The list is rebuilt from scratch. A row is kept only if at least one of query,
                ' rewrite or map is marked.
                .DesignAcl.Clear()
                For i = 0 To grd.RowCount - 1
                    If IIf(grd.Text(i, 3) = "有", True, False) Or _
                       IIf(grd.Text(i, 4) = "有", True, False) Or _
                       IIf(grd.Text(i, 5) = "有", True, False) Then
                        oDesignAci = New cBODesignAci
                        With oDesignAci 
                            .DesignerName = grd.Text(i, 1)
                            .DesignerId = grd.Text(i, 6)
                            .Qry = IIf(grd.Text(i, 3) = "有", 1, 0)
                            .Rewrite = IIf(grd.Text(i, 4) = "有", 1, 0)
                            .Map = IIf(grd.Text(i, 5) = "有", 1, 0)
                            ' This is an integer And of 1/0 flags, so 1 And 1 And 0 gives 0. Dgn
                            ' is 1 only when all three rights are set.
                            .Dgn = .Qry And .Rewrite And .Map
                            iCheckCount += IIf(.Dgn, 1, 0)
                        End With
                        .DesignAcl.Add(oDesignAci)
                    End If
                Next
            End With
            ' Saving needs at least one row with all three rights. Rows with partial rights still
            ' join the list but are not counted, so a grid with only such rows shows the message
            ' and saves nothing.
            If iCheckCount = 0 Then 
                ErrorControl.EchoMsg(ResourceControl.LoadResString(EscmIDS.ID_MsgDenote13, "请选择操作员定流程取值角色"), Me.Text)
                Exit Sub
            End If
            '8、调用Repo的方法修改数据
            If m_oRepo.SetDesigners(m_oTmp) = False Then
                ' A repository failure becomes an exception, so the Catch below shows its message
                ' and the dialog stays open.
                Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
            End If
            Me.DialogResult = DialogResult.OK
            Me.Close() 
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    '初始化Grid
    Private Sub InitGrid()
        With grd
            .ClearCols()
            .AddCol(ResourceControl.LoadResString(EscmIDS.ID_Nname), 80, MyGrid.CESEnum_GridColEditStyle.Edit_ReadOnly)
            .AddCol(ResourceControl.LoadResString(EscmIDS.ID_Dgn), 60, MyGrid.CESEnum_GridColEditStyle.Edit_CheckBox)
            .AddCol(ResourceControl.LoadResString(EscmIDS.ID_QryDgn), 120, MyGrid.CESEnum_GridColEditStyle.Edit_CheckBox)
            .AddCol(ResourceControl.LoadResString(EscmIDS.IDS_String1580), 120, MyGrid.CESEnum_GridColEditStyle.Edit_CheckBox)
            .AddCol(ResourceControl.LoadResString(EscmIDS.ID_MapDgn), 120, MyGrid.CESEnum_GridColEditStyle.Edit_CheckBox)
            .AddCol("UserId", 0, MyGrid.CESEnum_GridColEditStyle.Edit_ReadOnly)
            .AutoResizeColumns()
        End With
    End Sub
    '初始化
    Private Sub frmDgn_TmpDesigner_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Init()
    End Sub
    '初始化
    Private Sub Init()
        Dim iRows As Integer
        Dim iRowFind As Integer
        Dim oUSer As ESUser
        Dim oUsers As New ESUsers
        '1、初始化Grid列
        InitGrid()
        '2、获取角色、权限的方法
        m_oRepo.Connect(gModule.g_newConnState, "", "")
        ' Fills m_oTmp.DesignAcl with the stored entries for this template name, and the grid rows
        ' below follow its order.
        m_oRepo.GetDesigners(m_oTmp, m_sRtName)
        txtTmpName.Text = m_sRtName
        '3、获取所有操作员
        oUsers = SimpleQry.GetDesigners()
        '4、把所有的操作员填入Grid中
        grd.RowCount = m_oTmp.DesignAcl.Count
        For iRows = 0 To m_oTmp.DesignAcl.Count - 1
            With m_oTmp.DesignAcl.Item(iRows)
                ' Stored flags are numeric, so any nonzero value shows as checked.
                grd.SetRow(iRows, .DesignerName, IIf(.Dgn = 0, False, True), _
                        IIf(.Qry = 0, False, True), _
                        IIf(.Rewrite = 0, False, True), _
                        IIf(.Map = 0, False, True), .DesignerId)

                ' Stored entries are matched to current operators by name. An entry with no match
                ' is locked, and the header select-all skips it.
                oUSer = oUsers.Item(.DesignerName)
                If oUSer Is Nothing Then
                    grd.Rows(iRows).ReadOnly = True
                End If
            End With

        Next
        '5、如果操作员组中有新增加的操作员，则增加行
        For iRows = 0 To oUsers.Count - 1
            oUSer = oUsers.Item(iRows)
            ' New operators are looked up by id in the UserId column, so an operator already
            ' listed is not added twice. A negative result means no row matched.
            iRowFind = grd.FindRow(6, oUSer.Id, 0)
            If iRowFind < 0 Then
                grd.RowCount += 1
                grd.SetRow(grd.RowCount - 1, oUSer.Name, False, False, False, False, oUSer.Id)
            End If
        Next

    End Sub

#End Region

#Region "CheckBox事件"

    Private Sub grd_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellContentClick
        If e.RowIndex < 0 Then
            Exit Sub
        End If
        If grd.RealColumnIndex(e.ColumnIndex) = CESEnum_GrdCol.Dgn Then
            ' Reads the edited value so the state just clicked is used, not the value still
            ' waiting to be committed to the cell.
            Dim checked As Boolean = CBool(grd.EditedFormattedValue(e.RowIndex, CESEnum_GrdCol.Dgn))
            ' Set the CheckBox selection 
            Me.DynamicChecked(e.RowIndex, checked)
        End If
    End Sub
    ''' <summary>
    ''' 全选CheckBox
    ''' </summary>
    Private Sub DynamicChecked(ByVal rowIndex As Integer, ByVal checked As Boolean)
        ' Columns 3, 4 and 5 are query, rewrite and map, matching the enum.
        Me.grd.Text(rowIndex, 3) = checked
        Me.grd.Text(rowIndex, 4) = checked
        Me.grd.Text(rowIndex, 5) = checked
    End Sub

    Private Sub grd_CheckBoxHeaderClicked(ByVal sender As Object, ByVal e As Ocx11.DataGridViewCheckBoxHeaderEventArgs) Handles grd.CheckBoxHeaderClicked
        If e.ColumnIndex = CESEnum_GrdCol.Dgn Then
            For i As Integer = 0 To grd.RowCount - 1
                ' Rows locked in Init because their operator no longer exists keep their current
                ' rights.
                If grd.Rows(i).ReadOnly = False Then
                    DynamicChecked(i, e.CheckState)
                End If
            Next
        End If

    End Sub
#End Region

End Class
