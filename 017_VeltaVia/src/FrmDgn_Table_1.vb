' Runs a wizard dialog that defines an extraction table over a cell range and saves it as a new,
' appended or mapped table definition. ShowAndReturn stores the caller's values, and the Load
' handler then picks the first page (0 in simple mode, 1 otherwise) and presets the style or
' naming buttons. cmdNext and cmdPrev move m_iCurrentPage, and WizardShowPage brings the matching
' panel forward. Once CanOk_ reports the last page, m_bOk makes the next click run DealOk, which
' validates, saves, raises the range's version and closes with OK so the caller can read the new
' id. Option Compare Text makes string comparisons here ignore case.
Option Compare Text

Imports Ocx11
Imports ESCore3
Imports ESDm

Partial Friend Class frmDgn_Table_1
	Inherits BaseDialogForm


    ''' <summary> 是否成功生成表格抽取表(不管是新建的，还是映射的) </summary>
    Public Shadows Function ShowAndReturn(rtId As String, rtName As String, cells As String, bSimple As Boolean,
                                          hwnd As Int32, ByRef rttId As Integer) As DialogResult
        ' These are stored before the base dialog is shown because the Load handler reads
        ' m_bSimple and m_sRtName; the result is read only after the base call returns.
        m_sRtId = rtId
        m_sRtName = rtName
        m_sCells = cells
        m_bSimple = bSimple
        Call MyBase.ShowAndReturn()

        ShowAndReturn = Me.DialogResult

        ' rttId keeps the caller's value on any result other than OK.
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            rttId = m_iRttId
        End If

    End Function

    ''' <summary>
    ''' Runs from cmdNext once m_bOk is set. iRtt stays 0 when none of the three options is checked
    ''' or a save routine returns 0, and the dialog then stays open.
    ''' </summary>
    Private Sub DealOk()

        '检查输入的正确性
        If ValidInput(m_iCurrentPage) = False Then Exit Sub

        Dim iRtt As Integer
        '合理后，生成表格抽取表定义
        '-----------------------------------------------
        If optNew.Checked = True Then
            iRtt = Save_NewTable()
        ElseIf optAdd.Checked = True Then
            iRtt = Save_Add()
        ElseIf optMap.Checked = True Then
            iRtt = Save_Map()
        End If

        Dim oRepo As New cTmpRepo()
        ' Only a positive id counts as success; Save_Map returns 0 when a range check fails or its
        ' error handler runs.
        If iRtt > 0 Then
            m_iRttId = iRtt
            oRepo.Connect(g_newConnState, "", "")
            ' The version is raised only after the definition is saved; if that fails, the error
            ' is shown and the dialog stays open with m_iRttId already set.
            If oRepo.IncrementVer(m_sRtId) = False Then
                Call EchoError(oRepo.ErrNumber, oRepo.ErrDescription, Me.Text, True, 0)
                Exit Sub
            End If

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Maps an extraction table onto the database table held in m_oDbt. With no existing table
    ''' chosen in cboRTTab (m_oXlt is Nothing), a new ESRtTable is built from the form's name, style
    ''' and extension boxes; otherwise the chosen one is reused. Returns the table's id, or 0 on a
    ''' failed check or error.
    ''' </summary>
    Private Function Save_Map() As Integer
        On Error GoTo ErrHand

        Dim iTable As Integer
        Dim oXlt As ESRtTable

        If m_oXlt Is Nothing Then
            oXlt = New ESRtTable

            With oXlt
                .RtId = m_sRtId
                .SheetId = m_iSheetId
                .Name = txtTableName.Text
                .Style = m_iStyle

                ' Extension flags apply only to non-simple styles: byRow reads the first downward
                ' box, byCol the first rightward box, and cross the second pair. These are the
                ' same boxes btnStyle_Click enables.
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
        Else
            oXlt = m_oXlt
        End If

        ' The range checks run after AddFldToTab_ and test both this table and every table in
        ' m_oXlTabs; either failure ends the function with 0.
        Call AddFldToTab_(oXlt)

        If ValidFldsRng(oXlt) = False Then Exit Function

        If ValidFldsRngInAllTables(Me.m_oXlTabs) = False Then Exit Function

        iTable = m_oDbt.Id

        If m_oRepo.MapToTable(oXlt, iTable) = False Then
            ' Error 10104 is raised again with a resource message instead of the repository's
            ' text. Every failure lands in ErrHand, which shows it, so Save_Map returns 0.
            If m_oRepo.ErrNumber = 10104 Then
                Err.Raise(m_oRepo.ErrNumber, , ResourceControl.LoadResString(35771))
            Else
                Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
            End If
        End If

        Save_Map = oXlt.Id

        Exit Function
ErrHand:
        Call EchoError(Err.Number, Err.Description, "保存一个表的结果出错指定表的结果时", True, 0)

    End Function

    ''' <summary>
    ''' One handler serves all five naming buttons; the last character of the sender's name picks
    ''' the case. For example, _btnName_3 gives 3 and the third-column text, and _btnName_0 clears
    ''' m_sSimpleNaming. Only the clicked button keeps the highlight colour.
    ''' </summary>
    Private Sub btnName_Click(sender As Object, e As EventArgs) Handles _btnName_4.Click, _btnName_2.Click, _btnName_0.Click, _btnName_3.Click, _btnName_1.Click
        Dim i As Integer = CInt(sender.Name.Substring(sender.Name.Length - 1))

        _btnName_0.BackColor = Me.BackColor
        _btnName_1.BackColor = Me.BackColor
        _btnName_2.BackColor = Me.BackColor
        _btnName_3.BackColor = Me.BackColor
        _btnName_4.BackColor = Me.BackColor
        sender.BackColor = System.Drawing.ColorTranslator.FromOle(cstBtnColor)

        Select Case i
            Case 1
                m_sSimpleNaming = "第一列"
            Case 2
                m_sSimpleNaming = "第二列"
            Case 3
                m_sSimpleNaming = "第三列"
            Case 4
                m_sSimpleNaming = "第四列"
            Case Else
                m_sSimpleNaming = ""
        End Select

    End Sub

    ''' <summary>
    ''' Opens the table picker preset to the current table's id. If the picked id is not yet in
    ''' m_oDbTabs, the list is reloaded for the current style before the combo is set to it.
    ''' </summary>
    Private Sub btnSelTable_Click(sender As Object, e As EventArgs) Handles btnSelTable.Click
        On Error GoTo ErrHand
        Dim sTableId As String = ""
        If cboTab.ItemData IsNot Nothing Then sTableId = cboTab.ItemData

        If CMControl.SelectTable(sTableId, True, False, True, False, "", False) = True Then
            If m_oDbTabs.FindId(sTableId) Is Nothing Then
                Call Me.InitTables(m_iStyle)
            End If
            cboTab.ItemData = sTableId
        End If


        Exit Sub
ErrHand:
        Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)

    End Sub

    Private Sub cboRTTab_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboRTTab.SelectedIndexChanged
        On Error GoTo ErrHand
        m_oXlt = m_oXlTabs.Item(cboRTTab.Text)

        ' The head-mark panel is shown only for simple-style tables, and its option is preset from
        ' the direction of fields already in the chosen table.
        If m_oXlt.Style = CESEnum_TabStyle.simple Then
            picHeadMark.Visible = True
            Dim iMark As Integer = GetNewFldsHeadMark_()
            If iMark = 1 Then
                _optHeadMark_0.Checked = True
            ElseIf iMark = 2 Then
                _optHeadMark_1.Checked = True
            End If
        Else
            picHeadMark.Visible = False
        End If

        Exit Sub
ErrHand:
        Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)

    End Sub

    ''' <summary> 获取新插入字段的表头方向 </summary>
    Private Function GetNewFldsHeadMark_() As Integer
        ' Reads the selected range from desc/Selection under m_oRoot and compares it with each
        ' field of m_oXlt, and the first match wins. A mark-1 field on the same rows gives 1, and
        ' a mark-2 field on the same columns gives 2. For example, a selection of rows 3 to 3 and
        ' a mark-1 field with Rf=3, Rt=3 gives 1.
        Dim oSel As Xml.XmlElement
        Dim rg As Xml.XmlElement
        Dim oFld As ESRtField

        Dim iRow1 As Integer
        Dim iRow2 As Integer
        Dim iCol1 As Integer
        Dim iCol2 As Integer

        oSel = m_oRoot.SelectSingleNode("desc/Selection")
        With oSel
            iRow1 = CInt(.GetAttribute("Rf"))
            iCol1 = CInt(.GetAttribute("Cf"))
            iRow2 = CInt(.GetAttribute("Rt"))
            iCol2 = CInt(.GetAttribute("Ct"))
        End With

        For Each oFld In m_oXlt.Fields

            If oFld.HeadMark = 1 And iRow1 = oFld.Rf And iRow2 = oFld.Rt Then
                GetNewFldsHeadMark_ = 1
                Exit Function

            ElseIf oFld.HeadMark = 2 And iCol1 = oFld.Cf And iCol2 = oFld.Ct Then
                GetNewFldsHeadMark_ = 2
                Exit Function

            End If
        Next

        ' A result of 0 leaves both head-mark options as they were in the caller.
        GetNewFldsHeadMark_ = 0

    End Function

    ''' <summary>
    ''' Makes the combo's database table current, loading its fields from the repository when none
    ''' are loaded yet. Grid column 3's drop-down then lists one entry per field name.
    ''' </summary>
    Private Sub cboTab_SelectedIndexChanged()
        On Error GoTo ErrHand

        Dim col1 As ArrayList
        Dim i As Integer
        Dim iFieldsCount As Integer

        m_oDbt = m_oDbTabs.Item(cboTab.Text)
        If m_oDbt.Fields.Count = 0 Then
            Dim oRepo As New ESDBTableRepo()
            oRepo.Connect(g_newConnState, "", "")
            If oRepo.GetFlds_(m_oDbt) = False Then
                Err.Raise(oRepo.ErrNumber, , oRepo.ErrDescription)
            End If
        End If

        iFieldsCount = m_oDbt.Fields.Count

        col1 = New ArrayList

        For i = 0 To iFieldsCount - 1
            With m_oDbt.Fields.Item(i)
                col1.Add(New CboItem(.Name, .Name))
            End With
        Next

        Call grd.SetDropDown(3, col1)


        Exit Sub
ErrHand:
        Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)

    End Sub

    Private Sub cmdCancel_Click(eventSender As Object, eventArgs As EventArgs) Handles cmdCancel.Click

        ' The confirmation defaults to No, so pressing Enter keeps the dialog open.
        If MsgBox(ResourceControl.LoadResString(ResourceControl.ci_v100_1_ReAffirmCancel), MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, ResourceControl.LoadResString(ResourceControl.ci_v100_1_ConfirmCancel)) = MsgBoxResult.Yes Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        End If

    End Sub

    Private Sub cmdDelete_Click(eventSender As Object, eventArgs As EventArgs) Handles cmdDelete.Click
        On Error GoTo Errhand
        Dim iRow As Integer

        iRow = grd.CurrentRowIndex

        ' When the current row may not be deleted, the button is switched off instead of showing
        ' an error.
        If CanDelete(iRow) = False Then
            Me.cmdDelete.Enabled = False
            Exit Sub
        End If

        grd.Rows.RemoveAt(iRow)
        ' After a removal the row above becomes current, and Delete is enabled only if CanDelete
        ' allows that row; removing row 0 selects nothing.
        If iRow > 0 Then
            grd.SelectedRow(iRow - 1)
            Me.cmdDelete.Enabled = CanDelete(iRow - 1)
        End If

        ' Rows up to m_iOldFldsCount are saved fields, so once only they remain, neither Delete
        ' nor Next can be used.
        If grd.RowCount <= m_iOldFldsCount Then
            Me.cmdDelete.Enabled = False
            Me.cmdNext.Enabled = False
        End If

        Exit Sub
Errhand:
        Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)

    End Sub

    Private Sub cmdNext_Click(eventSender As Object, eventArgs As EventArgs) Handles cmdNext.Click
        On Error GoTo Errhand

        ' On the last page this button acts as Finish.
        If m_bOk = True Then
            DealOk()
            Exit Sub
        End If

        If ValidInput(m_iCurrentPage) = False Then Exit Sub

        ' From page 0 (simple mode) the wizard skips page 1 and goes to page 2; every other page
        ' moves on by one.
        If m_iCurrentPage = 0 Then
            m_iCurrentPage += 2
        Else
            m_iCurrentPage = m_iCurrentPage + 1
        End If

        WizardShowPage()

        ' The field list on page 3 is rebuilt each time that page is entered.
        If m_iCurrentPage = 3 Then
            ShowFlds()
        End If

        Exit Sub
Errhand:
        Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub cmdPrev_Click(eventSender As Object, eventArgs As EventArgs) Handles cmdPrev.Click

        ' This mirrors the skip in cmdNext: going back from page 2 returns to the first page, 0 in
        ' simple mode and 1 otherwise.
        If m_iCurrentPage = 2 Then
            m_iCurrentPage = m_iFstPage
        Else
            m_iCurrentPage = m_iCurrentPage - 1
        End If

        WizardShowPage()

        cmdNext.Enabled = True
        m_bOk = False

    End Sub

    Private Sub InitPage()

        ' All five panels take pic_0's bounds, so whichever panel WizardShowPage brings to the
        ' front hides the rest.
        pic_0.BorderStyle = System.Windows.Forms.BorderStyle.None

        pic_1.SetBounds(pic_0.Left, pic_0.Top, pic_0.Width, pic_0.Height)
        pic_1.BorderStyle = System.Windows.Forms.BorderStyle.None

        pic_2.SetBounds(pic_0.Left, pic_0.Top, pic_0.Width, pic_0.Height)
        pic_2.BorderStyle = System.Windows.Forms.BorderStyle.None

        pic_3.SetBounds(pic_0.Left, pic_0.Top, pic_0.Width, pic_0.Height)
        pic_3.BorderStyle = System.Windows.Forms.BorderStyle.None

        pic_4.SetBounds(pic_0.Left, pic_0.Top, pic_0.Width, pic_0.Height)
        pic_4.BorderStyle = System.Windows.Forms.BorderStyle.None

    End Sub

    Private Sub WizardShowPage()
        On Error GoTo ErrHand


        ' Earlier panels are never hidden; they stay covered because every panel shares the same
        ' bounds.
        Select Case m_iCurrentPage
            Case 0
                pic_0.Visible = True
                pic_0.BringToFront()
            Case 1
                pic_1.Visible = True
                pic_1.BringToFront()
            Case 2
                pic_2.Visible = True
                pic_2.BringToFront()
            Case 3
                pic_3.Visible = True
                pic_3.BringToFront()
            Case 4
                pic_4.Visible = True
                pic_4.BringToFront()
        End Select

        ShowPageTitle_(m_iCurrentPage)

        If CanOk_() = True Then
            cmdNext.Text = ResourceControl.LoadResString("f017zdWsEx2al") '完成(&F)
            m_bOk = True
        Else
            cmdNext.Text = ResourceControl.LoadResString("f017C2Ugys72x") '下一步(&N) > 
        End If

        ' Back is off on the first page of the current mode.
        cmdPrev.Enabled = m_iCurrentPage > m_iFstPage

        Exit Sub
ErrHand:
        Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)

    End Sub

    ''' <summary>当前页是否是完成所有定义任务的页</summary>
    Private Function CanOk_() As Boolean
        CanOk_ = False

        ' Map and Add finish on page 3, while New has one more page and finishes on 4.
        If optMap.Checked = True Or optAdd.Checked = True Then
            If m_iCurrentPage = 3 Then CanOk_ = True
        Else
            If m_iCurrentPage = 4 Then CanOk_ = True
        End If

    End Function

    Private Sub ShowPageTitle_(pageNo As Integer)
        ' The caption comes from one of two message groups, chosen by simple mode, with the page
        ' number passed in.
        If m_bSimple Then
            Me.Text = ErrorControl.ErrMsg(35700, pageNo)
        Else
            Me.Text = ErrorControl.ErrMsg(35730, pageNo)
        End If
    End Sub

    ''' <summary>
    ''' All row and column inputs and extension boxes are first cleared and disabled. Then only
    ''' those of the chosen style are enabled and ticked: byRow gets the first row count and
    ''' downward box, byCol the first column count and rightward box, and cross the second row and
    ''' column pair with both boxes. The table list is then reloaded for that style.
    ''' </summary>
    Private Sub btnStyle_Click(eventSender As Object, eventArgs As EventArgs) Handles _btnStyle_0.Click, _btnStyle_1.Click, _btnStyle_2.Click
        _btnStyle_0.BackColor = Me.BackColor
        _btnStyle_1.BackColor = Me.BackColor
        _btnStyle_2.BackColor = Me.BackColor

        eventSender.BackColor = System.Drawing.ColorTranslator.FromOle(cstBtnColor)

        _txtRowNum_0.Enabled = False
        _txtRowNum_1.Enabled = False
        _txtColNum_1.Enabled = False
        _txtColNum_0.Enabled = False

        _chkToD_0.Enabled = False
        _chkToD_1.Enabled = False
        _chkToR_0.Enabled = False
        _chkToR_1.Enabled = False

        _chkToD_0.Checked = False
        _chkToD_1.Checked = False
        _chkToR_0.Checked = False
        _chkToR_1.Checked = False

        ' The sender is matched by control name, a comparison that ignores case here.
        Select Case eventSender.Name
            Case _btnStyle_0.Name
                m_iStyle = CESEnum_TabStyle.byRow
                _txtRowNum_0.Enabled = True

                _chkToD_0.Enabled = True
                _chkToD_0.Checked = True

            Case _btnStyle_1.Name
                m_iStyle = CESEnum_TabStyle.byCol
                _txtColNum_0.Enabled = True

                _chkToR_0.Enabled = True
                _chkToR_0.Checked = True

            Case _btnStyle_2.Name
                m_iStyle = CESEnum_TabStyle.cross

                _txtRowNum_1.Enabled = True
                _chkToD_1.Enabled = True
                _chkToD_1.Checked = True

                _txtColNum_1.Enabled = True
                _chkToR_1.Enabled = True
                _chkToR_1.Checked = True

        End Select

        Call InitTables(m_iStyle)

    End Sub

    Private Sub cmdSetDataType_Click(eventSender As Object, eventArgs As EventArgs) Handles cmdSetDataType.Click
        '给当前所选中的记录的数据类型赋值
        Dim sDt As String
        Dim iRow As Integer
        Dim i As Integer

        sDt = cboDataType.Text

        If sDt = "" Then Exit Sub

        ' Only ticked rows with an empty column 10 take the new type in column 4, and SetDataType_
        ' then updates that row.
        iRow = grd.RowCount

        For i = 0 To iRow - 1
            If Len(grd.Text(i, 10)) = 0 Then '对于已有标准的字段，不能修改其数据类型
                If grd.Checked(i) = True Then
                    grd.Text(i, 4) = sDt
                    Call SetDataType_(i)
                End If
            End If
        Next

    End Sub

    Private Sub frmDgn_Table_1_Load(eventSender As Object, eventArgs As EventArgs) Handles MyBase.Load
        On Error GoTo Errhand

        picHeadMark.BorderStyle = System.Windows.Forms.BorderStyle.None
        picHeadMark.Visible = False

        picDataType.BorderStyle = System.Windows.Forms.BorderStyle.None

        Call InitPage()

        ' Simple mode starts at page 0 with the simple style. Otherwise the wizard starts at page
        ' 1, and the style is set by the style button chosen below.
        If m_bSimple = True Then
            m_iFstPage = 0
            m_iStyle = CESEnum_TabStyle.simple
            txtTableName.Text = m_sRtName & ResourceControl.LoadResString(35785) '单行表
        Else
            m_iFstPage = 1
            txtTableName.Text = m_sRtName & ResourceControl.LoadResString(35786) '行列表
        End If

        m_iCurrentPage = m_iFstPage
        Call WizardShowPage()

        Call InterpretCells(0)

        m_arrDD = GetList()
        m_arrStds = GetList2()    '取出数据标准，放在m_arrStds中

        '先默认为新建抽取表
        optNew.Checked = False
        optNew.Checked = True

        ' Simple mode selects the first naming button and loads the simple table list; otherwise
        ' the first style button is clicked, which also loads the tables.
        If m_bSimple = True Then
            Call btnName_Click(_btnName_1, New EventArgs)
            Call InitTables(CESEnum_TabStyle.simple)
        Else
            Call btnStyle_Click(_btnStyle_0, New EventArgs)
        End If

        Exit Sub
Errhand:
        Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    ''' <summary>btnUp and btnDown move the current new field one place up or down, and the field order with it; the
    ''' saved fields (the first m_iOldFldsCount rows) keep their places.</summary>
    Private Sub btnUp_Click(sender As Object, e As EventArgs) Handles btnUp.Click
        MoveCurrentRow(-1)
    End Sub

    Private Sub btnDown_Click(sender As Object, e As EventArgs) Handles btnDown.Click
        MoveCurrentRow(1)
    End Sub

    Private Sub MoveCurrentRow(ByVal offset As Integer)
        Dim iRow As Integer = grd.CurrentRowIndex
        Dim iTo As Integer = iRow + offset
        ' New rows may not move into or out of the saved block. For example, with
        ' m_iOldFldsCount=2 and 5 rows, row 2 cannot go up (iTo=1) and row 4 cannot go down
        ' (iTo=5).
        If iRow < m_iOldFldsCount OrElse iTo < m_iOldFldsCount OrElse iTo >= grd.RowCount Then Exit Sub
        ' Ending the edit first commits any pending cell value before the row is taken out.
        grd.EndEdit()
        Dim row As DataGridViewRow = grd.Rows(iRow)
        grd.Rows.RemoveAt(iRow)
        ' The same row object is reinserted, so its cell values move with it.
        grd.Rows.Insert(iTo, row)
        grd.SelectedRow(iTo)
    End Sub

    ''' <summary>After fields are listed or another row is chosen: the up and down buttons are on where MoveCurrentRow
    ''' would move the current row.</summary>
    Private Sub RefreshState()
        Dim iRow As Integer = grd.CurrentRowIndex
        ' These mirror the guard in MoveCurrentRow: up needs iRow-1 to stay at or above
        ' m_iOldFldsCount, and down needs a new row below.
        btnUp.Enabled = iRow > m_iOldFldsCount
        btnDown.Enabled = iRow >= m_iOldFldsCount AndAlso iRow < grd.RowCount - 1
    End Sub

    ''' <summary>A field ticked or cleared, one by one (its check cell) or all at once (the header's check box): the data
    ''' type can be set while some field is ticked.</summary>
    Private Sub grd_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grd.CellContentClick
        If e.ColumnIndex <> 0 Then Exit Sub
        ' EndEdit commits the check cell's new value, so the count includes this click.
        grd.EndEdit()
        cmdSetDataType.Enabled = grd.CheckedRowsCount > 0
    End Sub

    Private Sub grd_CheckBoxHeaderClicked(sender As Object, args As DataGridViewCheckBoxHeaderEventArgs) Handles grd.CheckBoxHeaderClicked
        cmdSetDataType.Enabled = grd.CheckedRowsCount > 0
    End Sub
End Class
