' Edits one standard dropdown definition in a modal dialog, either a fixed list of values typed
' into a grid or a list drawn from a data table with a filter, a value field, an order field and a
' sort direction. ShowAndReturn records the dropdown name and class and shows the form. Load then
' fills the controls from the repository when a name was given. OK validates, copies the controls
' into an ESStdDropdown, checks uniqueness and adds or updates it. The table list is fetched
' lazily the first time the table source is chosen, and choosing a table reloads its field lists.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESCore.PubFunc
Imports ESCore.DataFactory
Imports ESCore
Imports Ocx11

Public Class frmAdm_StdDropdown
    Inherits BaseDialogForm

    ''' <summary>
    ''' Name of the dropdown being edited; empty means a new one is being created. It is replaced by
    ''' the saved name after a successful OK so ShowAndReturn can hand it back.
    ''' </summary>
    Dim m_sName As String
    ''' <summary>
    ''' Loaded from the repository in Load when editing; BtnOK_Click replaces it with a fresh object
    ''' when creating.
    ''' </summary>
    Dim m_oDropdown As ESStdDropdown = New ESStdDropdown
    ''' <summary>
    ''' Connected in Load for an existing dropdown or in BtnOK_Click for a new one, so it is
    ''' connected before Add or Update runs in either case.
    ''' </summary>
    Dim m_oDropdownRepo As ESStdDropdownRepo = New ESStdDropdownRepo
    Dim m_oValSet As ESStdValSet = New ESStdValSet
    Dim m_oTabs As ESDBTables = New ESDBTables
    ''' <summary>
    ''' Lets OptDsChkChanged call GetTables only once, however often the source option is toggled.
    ''' </summary>
    Dim m_bIsGetTables As Boolean   '是否已经获取过数据表的标记

    Dim m_iClassId As Integer
    Dim m_sClassName As String
    ''' <summary>
    ''' Becomes True once a class was added through the class selector, and is never reset;
    ''' ShowAndReturn returns it to the caller.
    ''' </summary>
    Dim m_bAddNew As Boolean = False

    Private Sub BtnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Private Function Valid() As Boolean
        On Error GoTo ErrH
        '检查合法性
        Dim sVals As String = ""
        ' Set False before any check so that an error routed to ErrH returns False and BtnOK_Click
        ' stops.
        Valid = False
        If ClearSpecChar(txtName.Text) = "" Then
            RaiseError(24014, "")
        End If
        ' A fixed-list dropdown must have at least one row.
        If optDs0.Checked = True And grdval.RowCount = 0 Then
            RaiseError(24015, "")
        End If
        If grdval.RowCount > 0 Then
            Dim i As Integer
            For i = 0 To grdval.RowCount - 1
                If optDs0.Checked And ClearSpecChar(grdval.Text(i, 1)) = "" Then
                    RaiseError(54364, "")
                End If
                ' Each row's value is appended to sVals, which is then used to detect repeated
                ' values.
                AppItemToList(ClearSpecChar(grdval.Text(i, 1)), sVals)
                If ItemExists(ClearSpecChar(grdval.Text(i + 1, 1)), sVals) Then
                    RaiseError(54365, "")
                End If
            Next
        End If
        ' A table-sourced dropdown needs a value field picked; GetFields leaves no selection when
        ' the saved field is missing.
        If optDs1.Checked AndAlso cboFields.SelectedIndex = -1 Then
            RaiseError(54364, "")
        End If
        Valid = True
ExitH:
        Exit Function
ErrH:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitH
    End Function
    Private Sub BtnOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnOK.Click
        On Error GoTo ErrH
        Dim i As Integer
        If Valid() = False Then
            Exit Sub
        End If
        '先进行数据的更新
        If m_sName = "" Then
            m_oDropdown = New ESStdDropdown
            m_oDropdownRepo.Connect(g_newConnState, "", "")
        End If
        With m_oDropdown
            .Name = ClearSpecChar(txtName.Text)
            .ClassId = m_iClassId
            .Ds.DsType = IIf(optDs1.Checked, 1, 0)
            If .Ds.DsType = 0 Then
                Dim Cnt1 As Integer
                Cnt1 = grdval.RowCount
                If Cnt1 > 0 Then
                    ' The value set is cleared and rebuilt in grid order, so row order becomes the
                    ' stored order; Valid already rejects an empty grid here.
                    .ValSet.Clear()
                    For i = 0 To Cnt1 - 1
                        .ValSet.Add(grdval.Text(i, 1), "", "")
                    Next
                End If
            Else
                .Ds.DtId = cboDatatables.ItemData
                .Ds.DtFilter = txtcondition.Text
                .Ds.DtName = cboDatatables.Text
                .VFldId = cboFields.ItemData
                .VFldName = cboFields.Text
                .OrderFldId = cboOrderFields.ItemData
                .OrderFldName = cboOrderFields.Text
                .OrderType = IIf(optOrder0.Checked, CESEnum_OrdType.esOrder_Asce, CESEnum_OrdType.esOrder_Desc)
            End If
            .OtherCanDesign = chkOtherCanUpd.Checked
            ' The null option is stored only for table-sourced dropdowns, whatever the checkbox
            ' shows.
            .Ds.UseIsNull = optDs1.Checked And chkUseIsNull.Checked
        End With

        Dim sErr As String = ""
        ' Uniqueness is checked before saving; a failure goes to ErrH, which shows sErr and keeps
        ' the dialog open.
        If m_oDropdownRepo.CheckUnique(m_oDropdown, sErr) = False Then
            RaiseError(24016, "", sErr)
        End If
        If m_sName = "" Then '增加
            If m_oDropdownRepo.Add(m_oDropdown) = False Then
                Err.Raise(m_oDropdownRepo.ErrNumber, , m_oDropdownRepo.ErrDescription)
            End If
        Else
            If m_oDropdownRepo.Update(m_oDropdown) = False Then
                Err.Raise(m_oDropdownRepo.ErrNumber, , m_oDropdownRepo.ErrDescription)
            End If
        End If
        ' Written back so ShowAndReturn returns the name as saved, which may differ from the
        ' original when it was renamed.
        m_sName = m_oDropdown.Name
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
ExitH:
        Exit Sub
ErrH:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitH
    End Sub
    Private Sub CboDatatables_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboDatatables.SelectedIndexChanged
        ' The filter belongs to the previous table, so it is cleared and both field lists are
        ' rebuilt with nothing selected.
        txtcondition.Text = ""
        Call GetFields(0, 0)
    End Sub

    Private Sub CmdAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
        grdval.RowCount = grdval.RowCount + 1
        SetUpDownEnabled()
        SetCmdDeleteEnable()
    End Sub
    Private Sub CmdDelete_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDelete.Click
        Dim i As Integer

        If grdval.RowCount = 0 Then
            Exit Sub
        End If

        ' Checked rows are removed from the last to the first so removing a row does not shift
        ' rows not yet visited.
        For i = grdval.RowCount - 1 To 0 Step -1
            If grdval.Checked(i) = True Then
                grdval.Rows.RemoveAt(i)
            End If
        Next

        SetUpDownEnabled()
        SetCmdDeleteEnable()
    End Sub
    Private Sub SetCmdDeleteEnable()
        If grdval.RowCount = 0 Then
            cmdDelete.Enabled = False
        Else
            cmdDelete.Enabled = True
        End If
    End Sub
    Private Sub CmdSelect_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelect.Click
        Dim bRtn As Boolean
        Dim sId As String
        ' This local records whether SelectTable created a table; it is separate from the
        ' form-level field of the same name.
        Dim m_bAddNew As Boolean
        Dim oTab As ESDBTable
        Try
            sId = cboDatatables.ItemData
            m_bAddNew = False
            bRtn = SelectTable(sId, False, False, False, m_bAddNew, "", False)
            If m_bAddNew Then '新增了数据表
                GetTables()
            End If
            If bRtn Then
                ' sId is looked up in the cached table list after the selection; if it is missing
                ' and no table was added, the list is refetched so the combo can show it.
                oTab = m_oTabs.FindId(sId)
                If m_bAddNew = False AndAlso oTab Is Nothing Then
                    '不是新添加的，并且内存没有，就是没有读取到，刷新一下
                    GetTables()
                End If
                cboDatatables.ItemData = sId
            End If
        Catch ex As Exception
            EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        End Try
    End Sub
    Private Sub CmdUp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdUp.Click
        grdval.UpRow(-1)
        SetUpDownEnabled()
    End Sub

    Private Sub CmdDown_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDown.Click
        grdval.DownRow(-1)
        SetUpDownEnabled()
    End Sub
    Private Sub CmdExpression_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdexpression.Click
        ' InputExp edits Exp; the text box is only written when the expression actually changed.
        Dim Exp As String = Trim(txtcondition.Text)
        Call InputExp(Exp, False, Enum_ExpDataType.Any, Enum_esExpUseFor.esStdWhere, Enum_ExpDataType.Any, cboDatatables.Text, "", "", False, 0, "", "")
        If Exp <> txtcondition.Text Then
            txtcondition.Text = Exp
        End If
    End Sub
    Private Sub frmAdm_StdDropdown_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrH
        ' Init_Page runs first so the grid has its column before saved values are written into it.
        Init_Page()
        If Not m_sName = "" Then
            Dim i As Integer
            Dim Cnt As Integer
            txtName.Text = m_sName
            m_oDropdownRepo.Connect(g_newConnState, "", "")
            m_oDropdown = m_oDropdownRepo.GetOne(Trim(m_sName))
            With m_oDropdown
                If .Ds.DsType = 0 Then
                    optDs0.Checked = True
                ElseIf .Ds.DsType = 1 Then
                    ' Checking this option fires OptDsChkChanged, which fetches the table list, so
                    ' cboDatatables has items before the saved table is selected below.
                    optDs1.Checked = True
                End If
                cboDatatables.Enabled = (.Ds.DsType = 1)
                txtcondition.Enabled = (.Ds.DsType = 1)
                cmdSelect.Enabled = (.Ds.DsType = 1)
                cmdexpression.Enabled = (.Ds.DsType = 1)
                chkUseIsNull.Checked = .Ds.UseIsNull
                If optDs0.Checked Then
                    m_oValSet = .ValSet
                    Cnt = m_oValSet.Count
                    If Cnt > 0 Then
                        grdval.RowCount = Cnt

                        For i = 0 To Cnt - 1
                            grdval.SetRow(i, False, m_oValSet.Item(i).Val)
                        Next
                    End If

                    SetUpDownEnabled()
                Else
                    Cnt = 0
                    cboDatatables.SelectedIndex = Cnt
                    ' Setting Text selects the matching table; if the combo's text still differs,
                    ' the saved table is not in the list, OK is disabled and the error closes the
                    ' form.
                    cboDatatables.Text = .Ds.DtName
                    If cboDatatables.Text <> .Ds.DtName Then
                        btnOK.Enabled = False
                        Err.Raise(24027, , GetErrMsg(LoadResString(24027), .Ds.DtName))
                    End If

                    ' Selecting the table above also fires SelectedIndexChanged, which clears the
                    ' filter and reloads fields with no selection, so fields are reloaded here
                    ' with the saved ids and the filter is restored last.
                    GetFields(.VFldId, .OrderFldId)

                    If .OrderType = CESEnum_OrdType.esOrder_Desc Then
                        optOrder1.Checked = True
                    Else
                        optOrder0.Checked = True
                    End If

                    txtcondition.Text = .Ds.DtFilter
                End If

                chkOtherCanUpd.Checked = .OtherCanDesign

                If .BuiltIn = True Then
                    ' Built-in dropdowns are shown read-only, with OK disabled.
                    SetBuilteState()
                End If
            End With

        Else
            ' New dropdowns start with the null option ticked.
            chkUseIsNull.Checked = True
        End If

ExitH:
        Exit Sub
ErrH:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Me.Close()
        Resume ExitH
    End Sub
    Private Sub SetUpDownEnabled()
        ' Up is disabled on the first row and Down on the last; with zero or one row both are
        ' disabled.
        If grdval.RowCount = 0 Or grdval.RowCount = 1 Then
            cmdUp.Enabled = False
            cmdDown.Enabled = False
        Else
            If grdval.CurrentRowIndex = 0 Then
                cmdUp.Enabled = False
                cmdDown.Enabled = True
            ElseIf grdval.CurrentRowIndex = grdval.RowCount - 1 Then
                cmdUp.Enabled = True
                cmdDown.Enabled = False
            Else
                cmdUp.Enabled = True
                cmdDown.Enabled = True
            End If
        End If
    End Sub

    Private Sub SetBuilteState()
        txtName.Enabled = False
        Frame1.Enabled = False
        picDropdown0.Enabled = False
        picDropdown1.Enabled = False
        chkOtherCanUpd.Enabled = False
        btnOK.Enabled = False
    End Sub

    Private Sub GetTables()
        On Error GoTo ErrHandler
        Dim i As Integer, Cnt As Integer

        ' The combo is rebuilt from scratch, so a refresh after adding a table also picks it up.
        cboDatatables.Clear()

        m_oTabs = GetTablesForDesigner(g_newConnState.loginInfo.userId, True, False, False)
        Cnt = m_oTabs.Count
        If Cnt = 0 Then
            Exit Sub
        End If
        For i = 0 To Cnt - 1
            cboDatatables.AddItem(m_oTabs.Item(i).Id, m_oTabs.Item(i).Name, True)
        Next
        ' Selecting the first table fires SelectedIndexChanged, which clears the filter and loads
        ' that table's fields.
        cboDatatables.SelectedIndex = 0
ExitHandler:
        Exit Sub
ErrHandler:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitHandler
    End Sub
    ''' <summary>
    ''' Fills the value-field and order-field combos from the table selected in cboDatatables and
    ''' preselects the given field ids, or leaves a combo empty when an id is not found.
    ''' </summary>
    Private Sub GetFields(Optional ByVal fieldsId As Integer = 0, Optional ByVal orderFieldId As Integer = 0)
        On Error GoTo ErrHandler
        Dim i As Integer, Cnt As Integer, tabId As Integer
        Dim oField As ESDBField
        Dim oFields As ESDBFields
        Dim oTop As ESDBTable = New ESDBTable
        Dim objTables As ESDBTableRepo = New ESDBTableRepo

        If cboFields.Items.Count > 0 Then
            cboFields.Clear()
        End If
        If cboOrderFields.Items.Count > 0 Then
            cboOrderFields.Clear()
        End If

        tabId = cboDatatables.ItemData

        oFields = New ESDBFields
        objTables.Connect(g_newConnState, "", "")
        oTop = objTables.GetOne(tabId, True, False, False)

        If oTop Is Nothing Then
            ' An unknown table id raises the repository's error, which is shown by ErrHandler.
            Err.Raise(objTables.ErrNumber, , objTables.ErrDescription)
        End If

        oFields = oTop.Fields
        Cnt = oFields.Count
        If Cnt = 0 Then
            Exit Sub
        End If

        Dim nIdx As Integer = 0
        Dim orderFieldIdx As Integer = -1
        Dim fieldsIdx As Integer = -1
        For i = 0 To Cnt - 1
            oField = oFields.Item(i)
            ' Only Currency, Date and Integer fields are listed, and each goes into both combos,
            ' so an index means the same field in both.
            If oField.BaseType = CESEnum_BaseType.esbt_Currency OrElse oField.BaseType = CESEnum_BaseType.esbt_Date OrElse oField.BaseType = CESEnum_BaseType.esbt_Integer Then
                cboFields.AddItem(oField.Id, oField.Name, True)
                cboOrderFields.AddItem(oField.Id, oField.Name, True)

                '序号是从0开始
                nIdx = nIdx + 1
                If oField.Id = fieldsId Then
                    fieldsIdx = nIdx - 1
                End If
                If oField.Id = orderFieldId Then
                    orderFieldIdx = nIdx - 1
                End If
            End If
        Next
        If fieldsIdx = -1 Then
            cboFields.Text = ""
        Else
            cboFields.SelectedIndex = fieldsIdx
        End If
        If orderFieldIdx = -1 Then
            cboOrderFields.Text = ""
        Else
            cboOrderFields.SelectedIndex = orderFieldIdx
        End If

ExitHandler:
        oTop = Nothing
        oFields = Nothing
        Exit Sub
ErrHandler:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitHandler
    End Sub

    Private Sub Init_Page()
        picDropdown0.BorderStyle = BorderStyle.None
        picDropdown1.BorderStyle = BorderStyle.None
        ' The two source panels are stacked at the same spot so that OptDsChkChanged shows just
        ' one of them at a time.
        picDropdown1.Top = picDropdown0.Top
        picDropdown1.Left = picDropdown0.Left
        With grdval
            .ClearCols()
            .MultiSelect = True
            .AddCol(LoadResString(24017), 300, MyGrid.CESEnum_GridColEditStyle.eStyleText, MyGrid.CESEnum_GridColDataType.eColIsString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)

            ' A new dropdown starts with one empty row ready for input.
            .RowCount = 1
        End With

        cmdDelete.Enabled = True
        cmdUp.Enabled = False
        cmdDown.Enabled = False
    End Sub

    Private Sub OptDs0_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optDs0.CheckedChanged
        OptDsChkChanged()
    End Sub

    Private Sub OptDs1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optDs1.CheckedChanged
        OptDsChkChanged()
    End Sub
    ''' <summary>
    ''' Shows the panel for the chosen source and enables only the table-source controls when a
    ''' table source is chosen; the table list is loaded on first use.
    ''' </summary>
    Private Sub OptDsChkChanged()
        picDropdown0.Visible = optDs0.Checked
        picDropdown1.Visible = optDs1.Checked
        cboDatatables.Enabled = optDs1.Checked
        txtcondition.Enabled = optDs1.Checked
        cmdSelect.Enabled = optDs1.Checked
        cmdexpression.Enabled = optDs1.Checked
        chkUseIsNull.Enabled = optDs1.Checked
        If Not m_bIsGetTables And optDs1.Checked Then
            '没有获取过数据表，并且选定了表达式单选按钮
            GetTables()
            m_bIsGetTables = True
        End If
    End Sub


    ''' <summary>
    ''' Shows the form modally. name is returned only when OK saved the dropdown, and addNew reports
    ''' whether a class was added.
    ''' </summary>
    Public Function ShowAndReturn(ByRef name As String, _
                                  ByVal classId As Integer, _
                                  Optional ByRef addNew As Boolean = False) As System.Windows.Forms.DialogResult
        m_sName = name
        m_iClassId = classId
        ' Class id 0 means no class, so an empty class name is shown.
        If m_iClassId <> 0 Then
            Dim oClassRepo As New ESStdClassRepo
            Dim oClass As New ESStdClassItem

            oClassRepo.Connect(g_newConnState, "", "")
            oClass = oClassRepo.GetOne(m_iClassId)
            m_sClassName = oClass.FullName
        Else
            m_sClassName = ""
        End If
        txtStdClass.Text = m_sClassName
        Me.ShowDialog()
        ShowAndReturn = DialogResult
        If ShowAndReturn = System.Windows.Forms.DialogResult.OK Then
            name = m_sName
        End If
        addNew = m_bAddNew
    End Function

    Private Sub Grdval_CellEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdval.CellEnter

        Dim nCnt As Integer = grdval.RowCount
        If nCnt = 0 Then
            Exit Sub
        End If
        ' Moving to another cell can change the current row, so the Up and Down buttons are
        ' refreshed.
        SetUpDownEnabled()
    End Sub

    Private Sub BtnSelectClass_Click(sender As System.Object, e As System.EventArgs) Handles btnSelectClass.Click
        Dim sstype As CESEnum_StdType
        Dim bAddNew As Boolean
        sstype = CESEnum_StdType.Std_ValSet
        bAddNew = False
        ' The selector works on m_iClassId and m_sClassName; the text box is refreshed only when
        ' it reports a selection.
        If (EditSelectStdClass(sstype, m_iClassId, m_sClassName, "", True, bAddNew)) Then
            Me.txtStdClass.Text = m_sClassName
        End If
        ' Only sets the flag, never clears it, so adding a class once is still reported even if
        ' the selection is later cancelled.
        If bAddNew Then
            m_bAddNew = True
        End If
    End Sub
End Class
