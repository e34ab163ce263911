' Drives a record-picking dialog in which a tree narrows a paged grid, a text box adds a
' contains-style search, and a second grid holds the rows picked so far. Selecting a tree node
' turns that node, or in the other mode its whole subtree, into conditions in m_oTreeFilter and
' the XML strings m_sTreeFilter or m_sStdFilter, then calls RefreshGrid. RefreshGrid turns
' m_sDataFilter into a condition object and passes the tree, data and text filters, page size and
' page number to m_oListRepo.Execute. The page and page-size boxes validate their input and rerun
' RefreshGrid, and ShowPageInfo recomputes the page count and lays out the pager strip. The shared
' m_bNonNumberEntered flag links each box's KeyDown handler to its KeyPress handler.
Option Compare Text

Imports ESBaseWinForm
Imports ESCore.DataBase
Imports ESCore.UserDataAuth
Imports ESCore.Utils
Imports System.Collections.Generic
Imports ESCore.Utils.Label
Imports System.Linq
Imports ESCore.ErrorControl
Imports ESCore.Utils.BOList
Imports ESCore.Utils.DataType
Imports ESCore.Utils.List
Imports VeltaVia.ToolDB
Imports Ocx11
Imports System.Xml

Partial Class frmRun_PopList
    Inherits BaseDialogForm

    ''' <summary>
    ''' Rebuilds the tree filter from the selected node and reloads the grid. Any error, including
    ''' one raised by RefreshGrid, goes to the handler below, which reports it and still runs the
    ''' cleanup at exit_line.
    ''' </summary>
    Private Sub tv_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterSelect
        On Error GoTo Error_Handler
        stBar.Text = ""
        Dim v As String = ""
        Dim iId As Integer
        Dim oDoc As New XmlDocument, oAttr As XmlAttribute
        Dim oCondItem As CESType_DataFilterCondItem
        Dim oElemCond As XmlElement
        Dim X As XmlElement

        ' Cleared first so that conditions from the previous selection never add up with the new
        ' ones.
        m_oTreeFilter.CondList.Clear()

        If m_bOther = False Then
            oElemCond = oDoc.CreateElement("filter")

            Dim ids() As String, NodeKeyes() As String, iLevel As Integer, i As Integer, Pnode As TreeNode
            ' m_sFld lists one list-field index per tree level. For a path "Root\A\B", UBound is 2
            ' and iLevel is 1, so B is matched against ids(1) and A against ids(0).
            ids = Split(m_sFld, ",")
            NodeKeyes = Split(e.Node.FullPath, "\")
            iLevel = UBound(NodeKeyes) - 1

            Pnode = e.Node

            If m_sFld <> "" And iLevel > -1 Then
                ' Walks up from the selected node to the root node, adding one equality condition
                ' per level. When the root itself is selected, iLevel is -1 and no condition is
                ' added.
                Do Until Pnode.Text = LoadResString(20011, "所有记录")
                    If iLevel = -1 Then Exit Do
                    X = oDoc.CreateElement("condition")
                    With X
                        .SetAttribute("fld", m_oList.ListFld(ids(iLevel)).RealName)
                        .SetAttribute("op", BaseQry.c_sEq)
                        ' The value is wrapped in 【】 in both the XML and the condition item, so
                        ' the two forms stay the same.
                        .SetAttribute("v", "【" & Pnode.Text & "】")
                    End With

                    oElemCond.AppendChild(X)

                    oCondItem = New CESType_DataFilterCondItem()
                    oCondItem.FName = m_oList.ListFld(ids(iLevel)).RealName
                    oCondItem.op = BaseQry.c_sEq
                    oCondItem.v = "【" & Pnode.Text & "】"
                    oCondItem.BaseType = m_oList.ListFld(ids(iLevel)).BaseType

                    m_oTreeFilter.CondList.Add(oCondItem)

                    Pnode = Pnode.Parent
                    iLevel = iLevel - 1
                Loop
            End If
            ' An empty string means that no tree condition applies.
            If oElemCond.ChildNodes.Count > 0 Then
                m_sTreeFilter = oElemCond.OuterXml
            Else
                m_sTreeFilter = ""
            End If
        Else
            ' In this mode a single condition on m_iListFldId matches the node and all its
            ' descendants. Selecting the grid-select node leaves both filters empty.
            m_sStdFilter = ""
            If e.Node.Name <> c_sGrdSelectNodeName Then
                ' Fills v with a comma-separated list of this node's key and the keys of all its
                ' descendants.
                Call GetValue(v, e.Node)

                ' A leaf whose key contains "_" is wrapped in 【】, as in the level-by-level branch.
                If v.Contains("_") AndAlso e.Node.Nodes.Count = 0 Then
                    v = "【" & v & "】"
                End If

                ' The marker swap applies only when v holds a single value, not a list.
                If v.Contains(",") = False Then
                    v = v.Replace(PubFunc.c_strNotExist, PubFunc.c_strNotExist2)
                End If

                oElemCond = oDoc.CreateElement("filter")
                oElemCond.SetAttribute("op", BaseQry.c_sAnd)

                X = oDoc.CreateElement("condition")
                oElemCond.AppendChild(X)

                With X
                    .SetAttribute("type", 1)
                    .SetAttribute("op", QryType.Eq)
                    .SetAttribute("v", v)
                    .SetAttribute("fld", m_iListFldId)
                    .SetAttribute("v1", "")
                    .SetAttribute("dispv", "")
                End With

                ' The standard filter is later merged into the data filter by GetDataFilter.
                If oElemCond.HasChildNodes Then m_sStdFilter = oElemCond.OuterXml

                '添加到treefilter中,用于查询记录条数
                oCondItem = New CESType_DataFilterCondItem()
                oCondItem.op = BaseQry.c_sEq
                oCondItem.FName = m_oList.TreeLinkFldName
                oCondItem.v = v
                oCondItem.BaseType = m_oList.TreeLinkFldBaseType
                m_oTreeFilter.CondList.Add(oCondItem)
            End If

        End If
        RefreshGrid()

exit_line:
        oDoc = Nothing
        oElemCond = Nothing
        X = Nothing
        Exit Sub
Error_Handler:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume exit_line
    End Sub

    ''' <summary>
    ''' Appends node's key, then the keys of its whole subtree, to v in depth-first order.
    ''' </summary>
    Private Sub GetValue(ByRef v As String, ByVal node As TreeNode)
        Dim chn As TreeNode, i As Integer
        ' With more than 1000 nodes the tree loads children on demand. A c_sWaiting placeholder in
        ' the first child slot is removed and the real children are loaded before they are walked.
        If m_iNodeCount > 1000 Then

            If node.Nodes.Count > 0 Then
                chn = node.Nodes(0)

                If chn IsNot Nothing AndAlso chn.Text = c_sWaiting Then
                    chn.Remove()
                    ' The node name, minus its first character, identifies the parent to load; the
                    ' root passes "".
                    ShowTree_part(CStr(IIf(node.Name = c_sListRoot, "", Mid(node.Name, 2, Len(node.Name)))), False)
                End If
            End If
        Else
            ' In a fully loaded tree, a placeholder node adds nothing to v.
            If node.Text = c_sWaiting Then
                Exit Sub
            End If
        End If

        ' Either the shown text or the name minus its first character is used as the key,
        ' depending on m_bDisplay.
        Dim iName As String = If(m_bDisplay, node.Text, Mid(node.Name, 2))

        AppItemToList(iName, v, ",", False)

        For i = 0 To node.Nodes.Count - 1
            chn = node.Nodes.Item(i)
            GetValue(v, chn)
        Next

    End Sub

    ''' <summary>
    ''' Recomputes the page count, clamps the current page and enables the pager controls to match.
    ''' If the count is still 0, it is taken from the row count of the result set.
    ''' </summary>
    Private Sub ShowPageInfo()

        If m_oRs IsNot Nothing AndAlso m_iRecordNum = 0 Then
            m_iRecordNum = m_oRs.rowCount
        End If

        ' A page size of 0 means no paging, so everything shows on one page.
        If m_iPageSize = 0 Then
            m_iPageCount = 1
            m_iPageNo = 1
            txtPagesize.Enabled = False
        Else
            ' Ceiling division: 45 records at 20 per page gives 45 \ 20 = 2, plus 1 for the
            ' remainder of 5, so 3 pages. Zero records is clamped to 1 page.
            m_iPageCount = m_iRecordNum \ m_iPageSize
            If (m_iRecordNum Mod m_iPageSize) > 0 Then m_iPageCount = m_iPageCount + 1
            If m_iPageCount < 1 Then m_iPageCount = 1
            If m_iPageNo > m_iPageCount Then m_iPageNo = m_iPageCount
            txtPagesize.Text = CStr(m_iPageSize)
            txtPagesize.Enabled = True
        End If

        If m_iPageCount > 1 Then
            txtPage.Enabled = True
        Else
            txtPage.Enabled = False
        End If

        lblRecNum.Text = CStr(m_iRecordNum)
        lblPageNum.Text = CStr(m_iPageNo) & "/" & CStr(m_iPageCount)
        txtPage.Text = CStr(m_iPageNo)

        ' Labels 0 and 1 are disabled on the first page, and labels 2 and 3 on the last. A single
        ' page disables all four.
        If m_iPageNo = 1 Then
            _lblPage_0.Enabled = False
            _lblPage_1.Enabled = False
        Else
            _lblPage_0.Enabled = True
            _lblPage_1.Enabled = True
        End If
        If m_iPageNo = m_iPageCount Then
            _lblPage_2.Enabled = False
            _lblPage_3.Enabled = False
        Else
            _lblPage_2.Enabled = True
            _lblPage_3.Enabled = True
        End If
        ReLayout()

    End Sub

    ''' <summary>
    ''' Lines up the pager controls from left to right with 5-pixel gaps starting at x = 3. Layout
    ''' is suspended so that the moves cause only one layout pass.
    ''' </summary>
    Private Sub ReLayout()
        framePage.SuspendLayout()
        SuspendLayout()

        ' txtPage takes the width of the "page/count" label, so it grows with the page count.
        txtPage.Width = lblPageNum.Width

        Label7.Left = 3
        lblRecNum.Left = Label7.Left + Label7.Width + 5
        Label6.Left = lblRecNum.Left + lblRecNum.Width + 5
        _lblPage_0.Left = Label6.Left + Label6.Width + 5
        _lblPage_1.Left = _lblPage_0.Left + _lblPage_0.Width + 5
        _lblPage_2.Left = _lblPage_1.Left + _lblPage_1.Width + 5
        _lblPage_3.Left = _lblPage_2.Left + _lblPage_2.Width + 5
        Label4.Left = _lblPage_3.Left + _lblPage_3.Width + 5
        lblPageNum.Left = Label4.Left + Label4.Width + 5
        LabToPageNum.Left = lblPageNum.Left + lblPageNum.Width + 5
        txtPage.Left = LabToPageNum.Left + LabToPageNum.Width + 5
        LabPage.Left = txtPage.Left + txtPage.Width + 5
        chkSplitPage.Left = LabPage.Left + LabPage.Width + 5
        Lbl_EveryPage.Left = chkSplitPage.Left + chkSplitPage.Width + 5
        txtPagesize.Left = Lbl_EveryPage.Left + Lbl_EveryPage.Width + 5
        chkMulti.Left = txtPagesize.Left + txtPagesize.Width + 5

        framePage.ResumeLayout(False)
        framePage.PerformLayout()
        ResumeLayout(False)

    End Sub

    Private Sub txtPage_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPage.LostFocus
        OnPageChanged()
    End Sub

    ''' <summary>
    ''' Marks any key that is not a top-row digit (48–57), a keypad digit (96–105) or Backspace, so
    ''' that KeyPress drops its character. Enter commits the page number.
    ''' </summary>
    Private Sub txtPage_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPage.KeyDown
        m_bNonNumberEntered = False
        If e.KeyCode = Keys.Return Then
            OnPageChanged()
        ElseIf (e.KeyCode < 48 OrElse e.KeyCode > 57) AndAlso (e.KeyCode < 96 OrElse e.KeyCode > 105) AndAlso e.KeyCode <> Keys.Back Then
            m_bNonNumberEntered = True
        End If
    End Sub
    Private Sub txtPage_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPage.KeyPress
        If m_bNonNumberEntered Then e.Handled = True
    End Sub
    ''' <summary>
    ''' Validates the typed page number and reloads the grid only if it differs from the current
    ''' page. For example, typing 7 with 3 pages shows 3 and loads page 3.
    ''' </summary>
    Private Sub OnPageChanged()
        On Error GoTo Error_Handler
        If m_iRecordNum = 0 Then
            txtPage.Text = CStr(m_iPageNo)
            Exit Sub
        End If
        If Not IsNumeric(txtPage.Text) Then
            txtPage.Text = CStr(m_iPageNo)
        ElseIf CDbl(txtPage.Text) > m_iPageCount Then
            txtPage.Text = CStr(m_iPageCount)
        ElseIf CDbl(txtPage.Text) < 1 Then
            txtPage.Text = CStr(1)
        End If
        ' CInt rounds a fractional entry, so "2.5" becomes page 2.
        If CDbl(txtPage.Text) <> m_iPageNo Then
            m_iPageNo = CInt(txtPage.Text)

            RefreshGrid()
        End If
        Exit Sub
Error_Handler:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub txtPagesize_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPagesize.LostFocus
        OnPageSizeChanged()
    End Sub
    ''' <summary>
    ''' Applies a new page size. There is no range check here, and 0 turns paging off in
    ''' ShowPageInfo.
    ''' </summary>
    Private Sub OnPageSizeChanged()
        On Error GoTo Error_Handler
        If m_iRecordNum = 0 Then
            txtPagesize.Text = CStr(m_iPageSize)
            Exit Sub
        End If
        If Not IsNumeric(txtPagesize.Text) Then txtPagesize.Text = CStr(m_iPageSize)
        If CDbl(txtPagesize.Text) <> m_iPageSize Then
            m_iPageSize = CInt(txtPagesize.Text)

            RefreshGrid()
        End If
        Exit Sub
Error_Handler:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub txtPagesize_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPagesize.KeyDown
        m_bNonNumberEntered = False
        If e.KeyCode = Keys.Return Then
            OnPageSizeChanged()
        ElseIf (e.KeyCode < 48 OrElse e.KeyCode > 57) AndAlso (e.KeyCode < 96 OrElse e.KeyCode > 105) AndAlso e.KeyCode <> Keys.Back Then
            m_bNonNumberEntered = True
        End If
    End Sub
    Private Sub txtPagesize_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPagesize.KeyPress
        If m_bNonNumberEntered Then e.Handled = True
    End Sub

    ''' <summary>
    ''' A hidden tree gives its width back to the grid.
    ''' </summary>
    Private Sub tv_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tv.Resize
        If tv.Visible = False Then
            SizeControls(0)
        Else
            SizeControls(tv.Width)
        End If
    End Sub

    '+++------------------------------------------------------------------------------------------------
    '刷新网格,第一次,某些参数一次确定
    Private Sub RefreshGrid(Optional ByVal fstCall As Boolean = False)
        Dim so As SortOrder
        Dim fld As String = ""

        ' Reloads the current page with every filter applied. When Execute returns nothing, the
        ' repository's error is raised, which leaves handling to the caller's On Error or Try
        ' block.
        m_oDataFilter = _DataFilterStr2Object(m_sDataFilter)

        ' The count is reset to 0 before Execute, so the check after the call can tell whether a
        ' total came back.
        m_iRecordNum = 0
        m_sSelectRows = ""

        m_oRs = m_oListRepo.Execute(m_oList, m_iRecordNum, m_iPageSize, m_iPageNo, _
                                    m_oTreeFilter, m_oDataFilter, GetFilter(), fld, so, m_sRtId, m_sKk, "")

        If m_oRs Is Nothing Then
            Err.Raise(m_oListRepo.ErrNumber, , m_oListRepo.ErrDescription)
        End If
        ShowGrd(fld, SortOrder.None)
        If m_iRecordNum = 0 Then
            m_iRecordNum = m_oRs.rowCount
        End If
        ' On the first call, a total that differs from the returned row count means the result is
        ' split over pages.
        If fstCall = True Then m_bMultiPage = m_oRs.rowCount <> m_iRecordNum
    End Sub

    ''' <summary>
    ''' Parses filter XML into a condition list. The root's "op" attribute becomes the list
    ''' operator, and each child becomes one condition. An empty string gives an empty condition
    ''' object.
    ''' </summary>
    Private Function _DataFilterStr2Object(ByVal filter As String) As CESType_DataFilterCond

        Dim f As New CESType_DataFilterCond
        If filter = "" Then Return f

        Dim oCondItem As CESType_DataFilterCondItem
        Dim e As XmlElement, c As XmlElement   '过滤器和条件节点
        Dim fldid As Integer, j As Integer, oFld As CESType_ListFld, i As Integer
        Dim doc As New XmlDocument, op As String
        doc.LoadXml(filter)
        c = DirectCast(doc.DocumentElement, XmlElement)
        f.op = c.GetAttribute("op")
        '遍历解析condition
        fldid = 0 : i = 0
        For Each e In c.ChildNodes
            fldid = SimpleQry._getNodeAttr(e, "fld", 0)

            oCondItem = New CESType_DataFilterCondItem()

            ' Maps the numeric "fld" attribute to a list field. If no field matches, FName and
            ' BaseType stay unset.
            For j = 0 To m_oList.CountListFld Step 1
                oFld = m_oList.ListFld(j)
                If oFld.FldId = fldid Then
                    oCondItem.FName = oFld.RealName
                    oCondItem.BaseType = oFld.BaseType
                    Exit For
                End If
            Next

            ' Missing attributes default to Eq, empty values and date type 0.
            oCondItem.op = SimpleQry._getNodeAttr(e, "op", CESEnum_BaseOper.Eq)
            oCondItem.v = SimpleQry._getNodeAttr(e, "v", "")
            oCondItem.v1 = SimpleQry._getNodeAttr(e, "v1", "")
            oCondItem.DateValueType = SimpleQry._getNodeAttr(e, "dvtype", 0)
            f.CondList.Add(oCondItem)
        Next
        Return f

    End Function

    ''' <summary>
    ''' Merges the standard filter into the data filter. If either is empty, the other is returned
    ''' unchanged.
    ''' </summary>
    Private Function GetDataFilter() As String
        Dim oDoc As XmlDocument, eStd As XmlElement, eStdCondition As XmlElement
        Dim eInst As XmlElement

        If m_sStdFilter = "" Then
            Return m_sDataFilter
        ElseIf m_sDataFilter = "" Then
            Return m_sStdFilter
        End If

        oDoc = New XmlDocument
        oDoc.LoadXml(m_sDataFilter)
        eInst = CType(oDoc.DocumentElement, XmlElement)

        '标准过滤条件
        oDoc.LoadXml(m_sStdFilter)
        ' LoadXml on the same document replaces its content. eInst stays usable, and both elements
        ' share one owner document, so the append below needs no import.
        eStd = oDoc.DocumentElement
        eStdCondition = CType(eStd.LastChild, XmlElement)
        ' Only the last condition of the standard filter is carried over; the one built in
        ' tv_AfterSelect has exactly one.
        eInst.AppendChild(eStdCondition)

        GetDataFilter = eInst.OuterXml
        oDoc = Nothing : eInst = Nothing : eStd = Nothing : eStdCondition = Nothing
    End Function

    Private Sub cmdFilter1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFilter1.Click
        Query()
        ' The selection grid is set up once, after the first filter run.
        If m_bInitGrdSelect Then
            InitGridSelect()
            m_bInitGrdSelect = False
        End If
    End Sub
    Private Sub Query()
        Query(False)
    End Sub
    Private Sub Query(ByVal lostfoucs As Boolean)
        ' A lost-focus query with an empty search box is skipped, so leaving the box does not
        ' reload for nothing.
        If lostfoucs AndAlso txtFilter.Text.Trim.Length = 0 Then Exit Sub
        Try
            m_iPageNo = 1

            RefreshGrid()

        Catch ex As Exception
            EchoError(-1, ex.Message, Text, True, 0)
        Finally
            ' Focus moves to the grid even when the query fails.
            grd.Focus()
        End Try
    End Sub

    Private Sub txtFilter_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtFilter.KeyDown
        If e.KeyCode = Keys.Enter Then e.Handled = True
    End Sub

    Private Sub txtFilter_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtFilter.KeyUp
        If e.KeyCode = Keys.Enter Then
            '修改按回车自动返回第1页
            m_bLostFocusEnabled = False
            ' LostFocus is switched off so that the focus move in Query's Finally block does not
            ' start a second query through txtFilter_LostFocus.
            Query()
            m_bLostFocusEnabled = True
        End If
    End Sub
    Private Sub txtFilter_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFilter.LostFocus
        If m_bLostFocusEnabled = False Then Exit Sub
        Query(True)
    End Sub

    Private Function GetFilter() As String
        Dim v As String = Trim(txtFilter.Text)
        If v.Length > 0 Then
            ' Unless the user wrote a % at either end, the text becomes a contains pattern: "abc"
            ' becomes "%abc%", while "abc%" is kept as typed.
            If Strings.Left(v, 1) <> "%" And Strings.Right(v, 1) <> "%" Then
                v = "%" & v & "%"
            End If
        End If
        GetFilter = v
    End Function

    Private Sub grd_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grd.KeyDown
        ' Enter is marked handled on KeyDown, and the action runs on KeyUp.
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
        End If
    End Sub

    '回车的时候触发确定
    Private Sub grd_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grd.KeyUp
        ' Enter confirms the choice only in single-select mode.
        If e.KeyCode = Keys.Enter AndAlso grd.ChkMultiSelect = False Then
            ClickOk()
        End If
    End Sub

    Private Sub tv_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tv.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
        End If
    End Sub

    Private Sub tv_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tv.KeyUp
        If e.KeyCode = Keys.Enter Then
            grd.Focus()
        End If
    End Sub

    '用于删除右边选择框的记录
    Private Sub grdSelect_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdSelect.CellClick
        ' Only a click in the first column of a data row removes a row. The key in the row's last
        ' column is used to update m_oDic and uncheck the row in the main grid.
        If e.ColumnIndex <> 0 OrElse e.RowIndex < 0 Then Exit Sub

        Dim iCol As Integer '要从第几列开始记录查找
        Dim sValue As String = ""
        Dim sRow As String = ""

        '删除节点
        sValue = grdSelect.Text(grdSelect.CurrentRowIndex, grdSelect.ColumnCount - 1)

        grdSelect.Rows.RemoveAt(grdSelect.CurrentRowIndex)

        ' m_oDic counts the selected rows per key, and the key is dropped when its count reaches
        ' 0.
        m_oDic(sValue) = m_oDic(sValue) - 1
        If m_oDic(sValue) <= 0 Then m_oDic.Remove(sValue)


        '行选择的时候,要注意选择的key列
        If m_oRs.fieldName(0) = c_sGrdSelectNodeName Then iCol = 1

        ' When the result set begins with the grid-select column, iCol shifts the key columns one
        ' to the right. The key is rebuilt as delimiter + value for each column from 1 + iCol to
        ' the second-to-last column, the same form as sValue.
        Dim i As Integer, j As Integer
        '删除选择的节人员时
        For i = 0 To grd.RowCount - 1
            sRow = ""
            For j = 1 + iCol To grd.ColumnCount - 2
                sRow = sRow & c_sItemDelimiter & grd.Text(i, j)
            Next j
            '把选择框中的 行跟右边的表格的行比较
            If sValue = sRow Then
                ' Only the first row of the main grid with a matching key is unchecked.
                grd.Checked(i) = False
                Exit For
            End If
        Next i

        ' The status bar shows the selection total, or is cleared once nothing is selected.
        If grdSelect.RowCount > 0 Then
            TotalSelect()
        Else
            stBar.Text = ""
        End If
    End Sub

    '全选事件 从左边复选框的表头获取全选或全填事件
    Private Sub grd_CheckBoxHeaderClicked(ByVal sender As Object, ByVal e As Ocx11.DataGridViewCheckBoxHeaderEventArgs) Handles grd.CheckBoxHeaderClicked
        ' The header checkbox is applied row by row through ClickGrid, and the total is updated
        ' once at the end.
        For i As Integer = 0 To grd.RowCount - 1
            ClickGrid(i, e.ChangedRows)
        Next

        TotalSelect()
    End Sub
End Class
