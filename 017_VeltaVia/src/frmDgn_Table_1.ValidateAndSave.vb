' Manages the field grid of a table-definition dialog and turns its rows into ESRtTable fields
' saved through m_oRepo. There are three modes: a new table, fields added to an existing table
' (m_oXlt), or a table mapped to the database table m_oDbt. The grid columns hold: 1 range, 2
' name, 3 source field, 4 data domain, 5 inner type, 6 not-null, 7 virtual flag, 8 standard id, 9
' base type, 10 saved field id, 11 comment and 12 head mark. GetList and GetList2 load m_oDDs and
' m_oStds, and the validation and save methods look entries up in them. Each page is checked by
' ValidInput before Save_NewTable or Save_Add calls AddFldToTab_ to rebuild the field list.
Option Compare Text

Imports ESRule
Imports CLDBCommon
Imports CLBase
Imports ESCore
Imports ES.ESCore
Imports ES.Data

Imports ES.PublicModule

Imports CLBaseCom.ComFunc_Base
Imports CLBaseCom.ComFunc_Data
Imports ES.Ocx11.CBaseCom
Imports Ocx11

Partial Friend Class frmDgn_Table_1
	Inherits BaseDialogForm
	
	' 相关参数
	
	' 数据的获取
	' 增加表的过程中

	' 基本事件----------------------------------------------------------
    '行上数据改变 
    Private Sub grd_SelectedIndexChanged(ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal itemData As Object, ByVal text As String) Handles grd.SelectedIndexChanged
        ' Errors from the lookups below are reported with the form caption as the title.
        On Error GoTo ErrHandler
        ' Choosing a source field in column 3 uses itemData as the key into m_oDbt.Fields and
        ' copies that field's name, comment, domain and types into the row.
        If columnIndex = 3 Then ' 对应简表项
            If Not m_oDbt Is Nothing Then
                With m_oDbt.Fields(itemData)
                    grd.Text(rowIndex, 2) = .Name
                    grd.Text(rowIndex, 11) = .Comment
                    grd.Text(rowIndex, 4) = .DataType
                    grd.Text(rowIndex, 5) = .InnerType
                    grd.Text(rowIndex, 9) = .BaseType
                End With
            End If
            ' The domain just copied into column 4 then re-derives columns 5 and 9, so the
            ' domain's types replace the copied ones.
            Call SetDataType_(rowIndex) ' 处理其它值
            Exit Sub
        End If

        If columnIndex = 4 Then
            Call SetDataType_(rowIndex)
        End If
        Exit Sub
ErrHandler:
        EchoError(Err.Number, Err.Description, Me.Text)
    End Sub

    ' 根据数据域设置其它值
    Private Sub SetDataType_(ByVal r As Integer)
        ' Reads the edited formatted value, so a domain picked but not yet committed still counts.
        ' An empty cell leaves the row alone. An unknown domain resets the base type to 0 and the
        ' inner type to empty. A known domain supplies both values.
        Dim sId As String
        Dim oD As ESDataDomain
        sId = grd.EditedFormattedValue(r, 4)

        If sId <> "" Then   ' 只处理有选的情况，清空就算了
            oD = m_oDDs.Item(sId)
            If oD Is Nothing Then ' 未选过。则取默认值
                grd.Text(r, 9) = 0
                grd.Text(r, 5) = ""
            Else
                grd.Text(r, 9) = oD.BaseType
                grd.Text(r, 5) = oD.InnerType
            End If
        End If
    End Sub

    ' 选择修改方式
    Private Sub optCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optCreate.Click
        ' Option codes are 0 for create, 1 for add and 2 for map, and OptChanged enables only the
        ' input that matches the code.
        Call OptChanged(0)
    End Sub
    Private Sub optAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optAdd.Click
        Call OptChanged(1)
    End Sub
    Private Sub optMap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optMap.Click
        Call OptChanged(2)
    End Sub
    Private Sub OptChanged(ByVal opt As Integer)
        txtTableName.Enabled = opt = 0
        cboRTTab.Enabled = opt = 1
        cboTab.Enabled = opt = 2
        btnSelTable.Enabled = (opt = 2)

        ' Only the map option (code 2) shows the source-field column.
        SelectMap(opt = 2)
    End Sub
    Private Sub SelectMap(ByVal selected As Boolean)
        ' Nothing is changed before the grid has columns. In map mode the source column 3 is shown
        ' and the name and domain columns become read-only, because they are filled from the
        ' source field. Otherwise column 3 is hidden with zero width and the two columns are
        ' editable.
        If grd.Columns.Count() = 0 Then Exit Sub
        If selected Then
            grd.Columns(grd.ColumnIndex(3)).Width = 120
            grd.Columns(grd.ColumnIndex(3)).Visible = True
            grd.Columns(grd.ColumnIndex(2)).ReadOnly = True
            grd.Columns(grd.ColumnIndex(4)).ReadOnly = True
        Else
            grd.Columns(grd.ColumnIndex(3)).Width = 0
            grd.Columns(grd.ColumnIndex(3)).Visible = False
            grd.Columns(grd.ColumnIndex(2)).ReadOnly = False
            grd.Columns(grd.ColumnIndex(4)).ReadOnly = False
        End If
    End Sub
    Private Sub Opt_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optMap.CheckedChanged, optAdd.CheckedChanged, optNew.CheckedChanged
        ' Reads the Checked states directly, so the controls follow whichever option ends up
        ' checked after the change.
        txtTableName.Enabled = optNew.Checked
        cboRTTab.Enabled = optAdd.Checked
        cboTab.Enabled = optMap.Checked
        btnSelTable.Enabled = optMap.Checked

        SelectMap(optMap.Checked)
    End Sub
    Private Sub ShowFlds()
        ' 显示表字段的表头
        Call InitGrid(optMap.Checked)

        Dim bShowNewFlds As Boolean
        Dim i As Integer
        Dim aRow As Integer
        Dim d As ESRtField
        Dim f As String

        ' New mode shows only new rows. Add mode lists m_oXlt's saved fields as read-only rows.
        ' Map mode first runs cboTab_SelectedIndexChanged, then looks m_oXlt up by the cboTab text
        ' and shows saved fields only if that table is found.
        aRow = 0
        If optNew.Checked Then
            bShowNewFlds = True
        ElseIf optAdd.Checked Then
            bShowNewFlds = False
        ElseIf optMap.Checked Then
            m_oXlt = Nothing
            bShowNewFlds = True

            Call cboTab_SelectedIndexChanged() ' 这里会创建m_oXlt、m_iOldFldsCount

            f = cboTab.Text
            m_oXlt = m_oXlTabs.Item(f)
            bShowNewFlds = m_oXlt Is Nothing
            aRow = 0 ' 显示字段时，先不加新行
        End If

        ' m_iOldFldsCount is the number of read-only rows at the top of the grid. Further down,
        ' cmdNext is enabled only when the grid holds at least one row beyond them.
        m_iOldFldsCount = 0 ' 窗体的标记
        If bShowNewFlds = False Then ' 显示旧字段，该情况可能发生在修改中。
            If Not m_oXlt Is Nothing Then ' 从数据库取得的字段数据
                aRow = m_oXlt.Fields.Count
                m_iOldFldsCount = aRow
                grd.RowCount = aRow

                For i = 0 To aRow - 1
                    d = m_oXlt.Fields.Item(i)

                    grd.Text(i, 1) = d.DataRng
                    grd.Text(i, 2) = d.Name
                    ' Column 3 also gets the field's name, so the source-field column shows it for
                    ' saved rows.
                    grd.Text(i, 3) = d.Name
                    grd.Text(i, 4) = d.DataType
                    grd.Text(i, 6) = d.NotNull

                    ' Column 8 shows a standard only when the field has exactly one. Zero or
                    ' several standards leave it empty.
                    If d.FldStdList.Count = 1 Then ' 调整为单值
                        grd.Text(i, 8) = d.FldStdList.Item(0).StdId ' 标准附录ID
                    End If
                    ' Column 10 carries the saved Id. AddFldToTab_ and CanDelete use an empty
                    ' column 10 to recognise new rows.
                    grd.Text(i, 10) = d.Id
                    grd.Text(i, 12) = d.HeadMark

                    grd.Text(i, 5) = d.InnerType
                    grd.Text(i, 9) = d.BaseType

                    d = Nothing
                    grd.Rows(i).ReadOnly = True
                Next
            End If
        End If

        picDataType.Visible = Not optMap.Checked
        ' ShowNewFlds is passed aRow, the count of rows already filled with saved fields (0
        ' outside add mode).
        ShowNewFlds(aRow)

        ' Only editable rows get checked, and cmdSetDataType is enabled only when at least one
        ' such row exists.
        For i = 0 To grd.RowCount - 1 ' 全部可选择
            If grd.Rows(i).ReadOnly Then Continue For
            grd.Checked(i) = True
            cmdSetDataType.Enabled = True
        Next

        cmdNext.Enabled = grd.RowCount > m_iOldFldsCount
        cmdDelete.Enabled = cmdNext.Enabled
    End Sub
    Private Function ValidInput(ByVal pageNo As Integer) As Boolean
        ' Pages: 0 checks the first range, 1 checks the second range unless the table is cross, 2
        ' checks the table choice and 3 checks the fields. For a cross table that is not in add
        ' mode, page 2 also checks the second range after the table passes. For example, a new
        ' cross table has its second range checked on page 2 instead of page 1.
        ValidInput = True
        Select Case pageNo
            Case 0
                ValidInput = ValidInput_Style(0)
            Case 1
                If Not m_iStyle = CESEnum_TabStyle.cross Then ' 简单表不校验
                    ValidInput = ValidInput_Style(1)
                End If
            Case 2
                ValidInput = ValidInput_Table()

                If ValidInput And optAdd.Checked = False And m_iStyle = CESEnum_TabStyle.cross Then ' 刚刚跳过去了
                    ValidInput = ValidInput_Style(1)
                End If
            Case 3
                ValidInput = ValidInput_Flds()
            Case Else
                ValidInput = True
                Exit Function
        End Select
    End Function
    Private Function ValidInput_Style(ByVal index As Integer) As Boolean
        ValidInput_Style = False
        On Error GoTo ErrHandler
        Dim r1 As Integer, r2 As Integer
        Dim c1 As Integer, c2 As Integer
        Dim sCell As System.Windows.Forms.TextBox
        ' Index 0 checks _txtCells_0 and any other index checks _txtCells_1. An empty range is
        ' rejected with a message and returns False.
        sCell = IIf(index = 0, _txtCells_0, _txtCells_1)
        If sCell.Text = "" Then
            EchoMsg(ErrMsg(35722))

            Exit Function
        End If

        If Not m_iStyle = CESEnum_TabStyle.simple Then ' 非简单表的处理
            Dim s As String = ""
            ' RngBound splits the range text into rows r1..r2 and columns c1..c2. A byRow table
            ' needs more than one row, a byCol table more than one column and a cross table both.
            ' For example, r1 = r2 = 3 fails the byRow check.
            XlFunc.RngBound(sCell.Text, r1, c1, r2, c2, s)

            If m_iStyle = CESEnum_TabStyle.byRow Then ' 按行的逻辑判断
                If r2 = r1 Then
                    ' Any error raised in this block goes to ErrHandler, which reports it and
                    ' leaves the result False.
                    RaiseError(35753, "")
                End If
            ElseIf m_iStyle = CESEnum_TabStyle.byCol Then ' 按列的逻辑判断
                If c2 = c1 Then
                    RaiseError(35754, "")
                End If
            ElseIf m_iStyle = CESEnum_TabStyle.cross Then ' 交叉表的逻辑判断
                If r2 = r1 Or c2 = c1 Then
                    RaiseError(35755, "")
                End If
            End If
        End If
        ValidInput_Style = True

        Exit Function
ErrHandler:
        EchoError(Err.Number, Err.Description, "")
        Resume ExitFunc
ExitFunc:
    End Function
    Private Function ValidInput_Table() As Boolean
        ValidInput_Table = False

        ' The cleaned name is written back, so Save_NewTable later reads the same cleaned text.
        txtTableName.Text = PureString(txtTableName.Text, "")

        Dim s As String = ""
        Dim t As New ESDBTable

        ' For a new table the name is checked in order: empty, invalid (message from
        ' Valid_TableName), then already existing. Each failure focuses the text box and returns
        ' False.
        If optNew.Checked Then
            If txtTableName.Text = "" Then
                EchoMsg(ErrMsg(35725))
                txtTableName.Focus()

                Exit Function
            ElseIf Not Valid_TableName(txtTableName.Text, s) Then
                EchoMsg(s)
                txtTableName.Focus()

                Exit Function
            ElseIf CheckDtExists(txtTableName.Text) Then
                EchoMsg(ErrMsg(35726, txtTableName.Text))
                txtTableName.Focus()

                Exit Function
            End If
        ElseIf optAdd.Checked Then
            If cboRTTab.Text = "" Then
                EchoMsg(ErrMsg(35727))

                Exit Function
            End If
        ElseIf optMap.Checked Then
            If cboTab.Text = "" Then
                EchoMsg(ErrMsg(35728))

                Exit Function
            End If
        End If

        ValidInput_Table = True
    End Function
    Private Function Save_Add() As Integer
        On Error GoTo ErrHandler
        ' Returns m_oXlt.Id on success. Every failure path returns 0, including a missing table,
        ' failed range checks and errors caught by ErrHandler.
        If m_oXlt Is Nothing Then
            EchoMsg(LoadResString(pub_ErrMsgBox_NoDataHad))
            Exit Function
        End If
        ' The unsaved fields are rebuilt first. The ranges are then checked within the table and
        ' across all tables in m_oXlTabs before the repository update.
        Call AddFldToTab_(m_oXlt)
        If Not ValidFldsRng(m_oXlt) Then
            Exit Function
        End If
        If Not ValidFldsRngInAllTables(m_oXlTabs) Then
            Exit Function
        End If
        If Not m_oRepo.UpdateFlds(m_oXlt, False) Then
            ' A failed update is rethrown with the repository's error number and text, so
            ' ErrHandler shows it.
            Err.Raise(m_oRepo.ErrNumber, Nothing, m_oRepo.ErrDescription)
        End If

        Return m_oXlt.Id
ErrHandler:
        Save_Add = 0

        EchoError(Err.Number, Err.Description, pub_ErrMsgBox_Cpation)
        Exit Function
    End Function
    Private Sub AddFldToTab_(ByRef t As ESRtTable)
        Dim c As Integer
        Dim r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer
        Dim sMsg As String, n As Integer
        Dim b As Boolean

        Dim d As ESRtField
        Dim oStd As ESRtFldStd = Nothing
        Dim oStdBase As StdBase = Nothing
        Dim standardid As Integer
        ' In add or map mode, unsaved trailing fields (Id 0) are removed from the end backwards
        ' until the first saved field, so saving again does not duplicate them. For example, Ids
        ' [5, 7, 0, 0] lose indexes 3 and 2. In new mode any existing fields are cleared.
        If optAdd.Checked Or optMap.Checked Then
            n = t.Fields.Count
            For c = n - 1 To 0 Step -1
                If Not t.Fields.Item(c).Id = 0 Then
                    '新增加字段会append在原来字段后面，遇到原来字段就停止查找
                    Exit For
                Else
                    t.Fields.Remove(c)
                End If
            Next
        ElseIf t.Fields.Count > 0 Then ' 包括新建与修改（表已有字段的情况下），只有新建是从空开始加
            t.Fields.Clear()
        End If

        sMsg = ""
        b = False
        n = grd.RowCount

        For c = 0 To n - 1

            ' A row with an empty column 10 becomes a new ESRtField. A row with an Id only gets
            ' its number updated.
            If Len(grd.Text(c, 10)) = 0 Then ' 新增
                b = True
                '-------
                d = New ESRtField
                With d
                    .RtId = m_sRtId
                    ' No is the grid row index, so the field order follows the grid.
                    .No = c
                    .DataRng = grd.Text(c, 1) ' DataRng增加在上面

                    .SheetId = m_iSheetId
                    ' A range that cannot be parsed raises error -1 with RngBound's message, which
                    ' stops the whole rebuild.
                    If Not XlFunc.RngBound(.DataRng, r1, c1, r2, c2, sMsg) Then
                        Err.Raise(-1, Nothing, sMsg)
                    End If
                    .Rf = r1
                    .Cf = c1
                    .Rt = r2
                    .Ct = c2

                    .Name = grd.Text(c, 2)
                    .DataType = grd.Text(c, 4)
                    ' Identity and length come from the domain when it is known. Otherwise only
                    ' IsIdentity is set, to False.
                    If Not .DataType = "" AndAlso Not m_oDDs.Item(.DataType) Is Nothing Then
                        .IsIdentity = m_oDDs.Item(.DataType).IsIdentity
                        .L = m_oDDs.Item(.DataType).DataLen
                    Else
                        .IsIdentity = False
                    End If
                    .NotNull = grd.Rows(c).Cells(grd.ColumnIndex(6)).Value

                    ' An empty column 8 means standard id 0, meaning no standard. A non-zero id
                    ' found in m_oStds adds one ESRtFldStd numbered 1.
                    standardid = IIf(Not grd.Text(c, 8) = "", grd.Text(c, 8), 0)
                    If Not (standardid = 0) Then
                        oStdBase = m_oStds.ItemById(standardid)
                        If Not oStdBase Is Nothing Then
                            oStd = New ESRtFldStd
                            With oStd
                                .StdType = oStdBase.StdType
                                .StdId = oStdBase.Id
                                .No = 1
                                ' Run-sequence id generation is used only for CardSeq standards,
                                ' separate tree filling only for Tree standards, and multi-select
                                ' only for DelMultRows standards on tables that are not simple.
                                .AutoIdGen = CType(IIf(oStdBase.StdType = CESEnum_StdType.CardSeq, CesEnum_AutoIdGen.RunSeq, CesEnum_AutoIdGen.UnSet), CesEnum_AutoIdGen)
                                .NoBindNoId = False
                                .TreeSeparateFill = CType(IIf(oStdBase.StdType = CESEnum_StdType.Tree, 1, 0), Boolean)
                                .MultiSel = CType(IIf(oStdBase.StdType = CESEnum_StdType.DelMultRows AndAlso Not (t.Style = CESEnum_TabStyle.simple), 1, 0), Boolean)
                            End With
                            .FldStdList.Add(oStd)
                        End If
                    End If

                    '处理视图字段+遍历数据域，找到数据域的字段。
                    .IsVirtual = IIf(grd.Text(c, 7) = "虚构", True, False)
                    '将显示类型赋值给outerdatatype
                    .BaseType = grd.Text(c, 9)
                    .InnerType = grd.Text(c, 5)

                    ' Map mode links the field to the m_oDbt field named in column 3 through
                    ' BaseFldId. Other modes build RealName from the name, for example Amount
                    ' becomes "RealField_Amount_".
                    If optMap.Checked Then
                        .BaseFldId = m_oDbt.Fields.Item(grd.Text(c, 3)).Id
                    Else
                        .RealName = "RealField_" & .Name & "_"
                    End If

                    If Not grd.Text(c, 12) = "" Then
                        .HeadMark = grd.Text(c, 12)
                    End If

                    .DtName = t.Name '这个很关键

                End With

                t.Fields.Add(d)

            Else ' 旧数据，已有的不动（通过循环改编号，也要去赋值
                ' A saved row is found by the Id in column 10 and renumbered to its current grid
                ' position.
                t.Fields.ItemById(grd.Text(c, 10)).No = c
            End If

        Next

    End Sub
    Private Function Save_NewTable() As Integer
        Dim t As ESRtTable, b As Boolean
        Dim bExternal As Boolean
        ' Extension flags are set only when m_bSimple is False: byRow reads _chkToD_0, byCol reads
        ' _chkToR_0, and cross reads both _1 check boxes.
        t = New ESRtTable
        With t
            .RtId = m_sRtId
            .SheetId = m_iSheetId
            .Name = txtTableName.Text
            .Style = m_iStyle
            If m_bSimple = False Then
                If m_iStyle = CESEnum_TabStyle.byRow Then
                    .ExtDownward = _chkToD_0.Checked
                ElseIf m_iStyle = CESEnum_TabStyle.byCol Then
                    .ExtRightward = _chkToR_0.Checked
                ElseIf m_iStyle = CESEnum_TabStyle.cross Then
                    .ExtDownward = _chkToD_1.Checked
                    .ExtRightward = _chkToR_1.Checked
                End If
            End If
        End With

        Call AddFldToTab_(t)
        If Not ValidFldsRng(t) Then
            Exit Function
        Else
            ' The table is added to m_oXlTabs before the cross-table check, which reads that
            ' collection. If the check or the repository add fails, the table is removed again so
            ' a rejected table does not stay listed.
            m_oXlTabs.Add(t)
            If Not ValidFldsRngInAllTables(m_oXlTabs) Then
                m_oXlTabs.Remove(t.Name)
                Exit Function
            End If
            ' Whether _optCreate_0 is checked decides the bExternal argument passed to
            ' m_oRepo.Add.
            bExternal = _optCreate_0.Checked ' 可合并时，自行选择。
            b = m_oRepo.Add(t, bExternal)
            If Not b Then
                m_oXlTabs.Remove(t.Name)
                Err.Raise(m_oRepo.ErrNumber, Nothing, m_oRepo.ErrDescription)
            End If

            Return t.Id
        End If
    End Function
    Private Function ValidInput_Flds() As Boolean
        Dim c As Integer, n As Integer
        Dim bId As Boolean, rowcounts As Integer
        Dim sMsg As String, d As ESDataDomain
        Dim n1 As String, ss As String, s As String
        Dim sNoDD As String
        ValidInput_Flds = False
        '-------------------------------------------------
        s = ""
        ' ss collects the names already accepted, so ItemExists detects duplicates within the
        ' grid. sNoDD collects names whose domain is not found. n1 keeps the last new identity
        ' field's name.
        ss = "" ' 通用检查
        n1 = ""
        sMsg = ""
        sNoDD = ""

        n = grd.RowCount '先取数据行

        ' A domain is required on every row, except in map mode when m_oDbt has a non-zero DsId.
        bId = Not optMap.Checked ' 标识的数据域必须设置
        If Not bId Then ' 关联，对自创的拉出来的，也要设置数据域
            bId = m_oDbt.DsId = 0
        End If

        For c = 0 To n - 1

            '------------
            s = ClearObjName(grd.Text(c, 2))
            ' The cleaned name is written back into the grid before the checks.
            grd.Text(c, 2) = s

            ' Each row's name is checked in order: empty, duplicate, then invalid. A failure
            ' selects the row, shows the message and jumps to EndHere with the result still False.
            If s = "" Then
                grd.SelectedRow(c)
                grd.Focus()
                EchoMsg(LoadResString(pub_I2ErrMsgBox_NoValue, pub_ErrMsgBox_TableNames))
                GoTo EndHere
            ElseIf ItemExists(s, ss, pub_ErrMsgBox_TableNames) Then
                grd.SelectedRow(c)
                grd.Focus()
                EchoMsg(ErrMsg(35724, s))
                GoTo EndHere
            ElseIf Not Valid_ObjName(s, sMsg) Then
                grd.SelectedRow(c)
                grd.Focus()
                EchoMsg(sMsg)
                GoTo EndHere
            End If

            If bId Then
                If grd.Text(c, 4) = "" Then
                    grd.SelectedRow(c)
                    grd.Focus()
                    EchoMsg(ErrMsg(35723, s))
                    GoTo EndHere
                End If

                d = m_oDDs.Item(grd.Text(c, 4)) ' 通用的数据域类型

                ' An unknown domain does not reject the row. Its name is listed and reported only
                ' after the check passes.
                If d Is Nothing Then
                    AppItemToList(s, sNoDD, pub_ErrMsgBox_TableNames)
                End If

                If Not d Is Nothing Then
                    ' At most one identity field is allowed, counting saved rows as well as new
                    ' ones. A second one fails the check.
                    If d.IsIdentity Then
                        If grd.Text(c, 10) = "" Then
                            n1 = s
                        End If
                        rowcounts = rowcounts + 1

                        If rowcounts > 1 Then
                            EchoMsg(LoadResString(ES_TABLE_OverNumFields))
                            GoTo EndHere
                        End If
                    End If
                End If
            End If

            ' In map mode every new row must name a source field in column 3.
            If optMap.Checked And grd.Text(c, 10) = "" Then
                If grd.Text(c, 3) = "" Then
                    grd.SelectedRow(c)
                    grd.Focus()
                    EchoMsg(ErrMsg(35733, s)) ' 必须选一个字段来源
                    GoTo EndHere
                End If
            End If

            AppItemToList(s, ss, pub_ErrMsgBox_TableNames)
        Next

        If Len(n1) > 0 Then
            ' A new identity field must be confirmed. Answering No fails the check.
            If MsgBox(ErrMsg(35761, n1), MsgBoxStyle.YesNo, LoadResString(pub_ErrMsgBox_Cpation)) = MsgBoxResult.No Then GoTo EndHere
        End If

        ' The result is set to True before the unknown-domain warning, so the warning informs
        ' without blocking.
        ValidInput_Flds = True

        If Not sNoDD = "" Then ' 有问题，则提示用户
            EchoMsg(ErrMsg(35758, sNoDD))
        End If
EndHere:
    End Function

    ' 处理空白行--------------------------------------------------------
    Private Function CanDelete(ByVal r As Integer) As Boolean
        ' Only new rows (empty column 10) can be deleted. An empty grid or a negative row index
        ' returns the default False.
        If Not grd.RowCount = 0 Then
            If r >= 0 Then
                CanDelete = Len(grd.Text(r, 10)) = 0
            End If
        End If

    End Function
    Private Function GetList() As ArrayList
        GetList = New ArrayList
        Dim c As Integer, n As Integer
        Try
            ' m_oDDs, which the other methods search by domain name, is loaded here. If loading
            ' fails, the error is shown and an empty list is returned.
            m_oDDs = SimpleQry.GetDataDomains
        Catch ex As Exception
            EchoError(ex)
            GetList = GetList
            Exit Function
        End Try

        ' Each domain goes into the returned list by name and into cboDataType with its Id. The
        ' first entry is selected when any exist.
        n = m_oDDs.Count
        If n > 0 Then
            For c = 0 To n - 1 ' one value
                With m_oDDs.Item(c)
                    GetList.Add(New CboItem(.Name))

                    Me.cboDataType.Items.Add(New CboItem(.Name, .Id))
                End With
            Next

            cboDataType.SelectedIndex = 0
        End If
    End Function
    '获取附录列表
    Private Function GetList2() As ArrayList
        GetList2 = New ArrayList


        ' m_oStds is loaded here for AddFldToTab_'s lookups by id.
        m_oStds = SimpleQry.GetFillStds(CESEnum_StdType.Undefined, False)
        Dim n As Integer = m_oStds.Count

        If n > 0 Then
            ' The placeholder uses id 0, which AddFldToTab_ treats as no standard. With no
            ' standards the returned list stays empty.
            GetList2.Add(New CboItem("请选择标准附录...", 0))

            Dim c As Integer
            For c = 0 To n - 1
                With m_oStds.Item(c)
                    GetList2.Add(New CboItem(.Name, .Id))
                End With
            Next
        End If
        Exit Function
    End Function
End Class
