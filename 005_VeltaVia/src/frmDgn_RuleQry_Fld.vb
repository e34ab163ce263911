' A dialog that maps the fields of one destination table to fill operations and expressions, and
' writes the result into the fill settings of a query rule. ShowAndReturn stores the inputs and
' shows the form. On Load the form fills the table combo, and selecting a table rebuilds the grid
' through SetGrd, which recounts the operations in m_oFillOpInfo. That shared summary drives which
' checkboxes and tab pages are enabled. Each change in an op cell is checked by ValidOp before it
' is stored, and cmdOk_Click validates again before it rebuilds FillManner from the grid rows.
Option Compare Text

Friend Class frmDgn_RuleQry_Fld
  Inherits BaseDialogForm

  Private m_sRtId As String
  ''' <summary>
  ''' The rule being edited. Its FillManner supplies the starting rows and the checkbox states, and
  ''' cmdOk_Click rewrites it.
  ''' </summary>
  Private m_oRule As cRuleQry
  Private m_sCaxXmlStr As String '如果是从图档调用，则有一个caxXml
  Private m_iCaxDocType As Integer
  Private m_iObjType As CESEnum_objType
  Private m_sWordParams As String
  ''' <summary>
  ''' Every table of m_sRtId, loaded by InitForm_CboTab. The position of an item matches its index
  ''' in cboTab.
  ''' </summary>
  Private m_oESTabs As New ESRtTables
  ''' <summary>
  ''' The table that is selected in cboTab. SetGrd, the validation and the enable rules all read its
  ''' Style and Fields.
  ''' </summary>
  Private m_oESTab As ESRtTable
  Private m_oRttRepo As New ESRtTableRepo
  '控件的初始文本
  Private m_arrOpText(4) As String
  ''' <summary>
  ''' Labels for head marks 0, 1 and 2, split from three resource strings. A field's HeadMark is
  ''' used directly as the index.
  ''' </summary>
  Private m_arrHeadMarkDesc() As String

  ''' <summary>
  ''' Summary of the grid's op column, rebuilt by GetFillOpInfo_NoCross. DropNum counts ops 1 and 4,
  ''' and FillNum counts ops 0 and 2. FillCrossDataFld is set when an SZ-style table has a fill op
  ''' on a row with HeadMark 0.
  ''' </summary>
  Private Structure typFillOpInfo
    Public HasMatchOp As Boolean
    Public DropNum As Integer
    Public FillNum As Integer
    Public hasOrderBy As Boolean
    Public FillCrossDataFld As Boolean
  End Structure
  Private m_oFillOpInfo As typFillOpInfo
  ''' <summary>
  ''' One-based grid column ids, in the same order that InitGrd adds the columns. The last three
  ''' columns are hidden and hold the raw values of each row.
  ''' </summary>
  Private Enum CESEnum_GH ' grid head
    eExp = 1
    eOpText
    eFldname
    eHeadMarkDesc
    eLocked
    eSort
    eFldId
    eBaseType
    eHeadMark
  End Enum

  Private Enum Enum_CT '是否勾子
    eBlank = -1
    eUnCheck = 0
    eChecked = 1
    eDontCheck = 2
  End Enum

  ''' <summary>
  ''' Values of the op dropdown items, which are also the indexes into m_arrOpText. An empty op cell
  ''' is read as eFtNull.
  ''' </summary>
  Private Enum Enum_fillType
    eFtNull = -1
    eFtFillValue = 0
    eFtDropdown
    eFtFormula
    eFtMatchWith
    eFtEditDropdown
  End Enum

  ''' <summary>
  ''' Stores the table id, the rule, the object type and the word parameters before ShowDialog,
  ''' because the Load handler depends on all of them. The ByRef rule is reassigned only when the
  ''' result is OK.
  ''' </summary>
  Public Function ShowAndReturn(ByVal sRtId As String, _
      ByRef oRule As cRuleQry, _
      Optional ByVal objType As CESEnum_objType = CESEnum_objType.eCaxFile, Optional ByVal wordParams As String = "") _
      As System.Windows.Forms.DialogResult
    m_sRtId = sRtId
    m_oRule = oRule '这里传递的对象，在里面修改后，不需要返回
    m_iObjType = objType
    m_sWordParams = wordParams
    ShowAndReturn = Me.ShowDialog
    If ShowAndReturn = Windows.Forms.DialogResult.OK Then
      oRule = m_oRule
    End If
  End Function

  '更新查询条件
  Private Sub cboTab_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTab.SelectedIndexChanged
    If m_oESTabs Is Nothing Then Exit Sub
    On Error GoTo L1
    ' m_oESTabs and cboTab were filled in the same order by InitForm_CboTab, so the combo index
    ' selects the matching table.
    m_oESTab = m_oESTabs.Item(cboTab.SelectedIndex)
    '先设置，后面如果相同就不改变
    cmdUp.Enabled = False
    cmdDown.Enabled = False
    chkDelRow.Enabled = m_oESTab.Style <> CESEnum_TabStyle.eBhTabFZ
    m_oRule.FillManner.DestTabStyle = m_oESTab.Style
    ' SetGrd has to run before SetChkEnableProp, because it refreshes m_oFillOpInfo, which the
    ' enable rules read.
    Call SetGrd()
    Call SetChkEnableProp()
    ' In config mode, row deletion is fixed on for every style except FZ, and the user cannot
    ' change it.
    If m_iObjType = CESEnum_objType.eConfig Then
      chkDelRow.Checked = m_oESTab.Style <> CESEnum_TabStyle.eBhTabFZ
      chkDelRow.Enabled = False
    End If
    ' The tab set depends on whether any row uses a dropdown op (1 or 4).
    If m_oFillOpInfo.DropNum > 0 Then
      Call InitForm_Tabs("", 0, constNeedSelTab)
    Else
      Call InitForm_Tabs(constPrintTab, 0)
    End If
L0:
    Exit Sub
L1:
    Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
    Resume L0

  End Sub
  ''' <summary>
  ''' FZ tables turn off all four options. Other tables enable re-ordering only when some row has a
  ''' sort value, and leave the rest to SetChkEnableProp_ByOp.
  ''' </summary>
  Private Sub SetChkEnableProp()
    If m_oESTab.Style = CESEnum_TabStyle.eBhTabFZ Then
      chkReOrder.Enabled = False
      chkDelRow.Enabled = False
      chkFillIfNotMatch.Enabled = False
      chkFillAtTop.Enabled = False
    Else
      chkReOrder.Enabled = m_oFillOpInfo.hasOrderBy
      Call SetChkEnableProp_ByOp()
    End If
  End Sub

  ''' <summary>
  ''' 根据操作符属性来禁用/启用几个属性：chkFillIfNotMatch, chkDelRow, chkFillAtTop
  ''' </summary>
  ''' <remarks>此方法保证了chkDelRow在数据行时是失能的</remarks>
  Private Sub SetChkEnableProp_ByOp()
    If m_oESTab.Style = CESEnum_TabStyle.eBhTabFZ Then Exit Sub
    chkDelRow.Enabled = False
    chkFillAtTop.Enabled = False
    chkFillIfNotMatch.Enabled = False
    If grd.RowCount = 0 Then Exit Sub
    If Not m_oFillOpInfo.HasMatchOp And m_oFillOpInfo.DropNum = 0 Then
      chkDelRow.Enabled = True
      chkFillAtTop.Enabled = True
    ElseIf m_oFillOpInfo.HasMatchOp And m_oFillOpInfo.DropNum = 0 Then
      If (m_oESTab.Style = CESEnum_TabStyle.eBhTabSZ And m_oFillOpInfo.FillCrossDataFld) Then
        chkFillIfNotMatch.Enabled = False
      Else
        chkFillIfNotMatch.Enabled = True
      End If
    End If
  End Sub

  ''' <summary>
  ''' curval is the op being chosen for the current row, because grd_SelectedIndexChanged calls this
  ''' before it writes the new value to the cell. With no rows the method returns before the reset,
  ''' so the previous summary stays as it was.
  ''' </summary>
  Private Sub GetFillOpInfo_NoCross(Optional ByVal curval As Object = Nothing)
    If grd.RowCount = 0 Then Exit Sub
    m_oFillOpInfo.HasMatchOp = False
    m_oFillOpInfo.DropNum = 0 ' 一行含多个dropdown算多个
    m_oFillOpInfo.FillNum = 0
    m_oFillOpInfo.FillCrossDataFld = False
    m_oFillOpInfo.hasOrderBy = False
    Dim I As Integer
    Dim iOpStr As Enum_fillType
    ' Example on an SZ table with ops {3, 1, 0 (HeadMark 0), empty}. HasMatchOp becomes True,
    ' DropNum 1 and FillNum 1, and FillCrossDataFld becomes True. Empty rows are skipped, sort
    ' values included.
    For I = 0 To grd.RowCount - 1
      If I = grd.CurrentRowIndex AndAlso curval IsNot Nothing Then
        iOpStr = CInt(curval)
      ElseIf Len(grd.Text(I, CESEnum_GH.eOpText)) > 0 Then
        iOpStr = CInt(grd.Text(I, CESEnum_GH.eOpText))
      Else
        iOpStr = Enum_fillType.eFtNull
      End If

      If iOpStr > Enum_fillType.eFtNull Then
        If iOpStr = Enum_fillType.eFtMatchWith Then
          m_oFillOpInfo.HasMatchOp = True
        ElseIf iOpStr = Enum_fillType.eFtDropdown Or iOpStr = Enum_fillType.eFtEditDropdown Then
          m_oFillOpInfo.DropNum = m_oFillOpInfo.DropNum + 1
        Else
          m_oFillOpInfo.FillNum = m_oFillOpInfo.FillNum + 1
          If (m_oESTab.Style = CESEnum_TabStyle.eBhTabSZ And grd.Text(I, CESEnum_GH.eHeadMark) = 0) Then
            m_oFillOpInfo.FillCrossDataFld = True
          End If
        End If
        If Len(grd.Text(I, CESEnum_GH.eSort)) > 0 Then
          m_oFillOpInfo.hasOrderBy = True
        End If
      End If
    Next
  End Sub
  ''' <summary>
  ''' 若curval存在，表示用这个取代掉cur行的值
  ''' </summary>
  Private Sub GetFillOpInfo_HasOrder(Optional ByVal curval As Object = Nothing)
    m_oFillOpInfo.hasOrderBy = False
    Dim I As Integer
    For I = 0 To grd.RowCount - 1
      If Len(grd.Text(I, CESEnum_GH.eOpText)) > 0 Then ' fill values
        If (I = grd.CurrentRowIndex AndAlso curval IsNot Nothing) Then
          If CInt(curval) > 0 Then m_oFillOpInfo.hasOrderBy = True
        ElseIf Len(grd.Text(I, CESEnum_GH.eSort)) > 0 Then
          m_oFillOpInfo.hasOrderBy = True
        End If
      End If
      If m_oFillOpInfo.hasOrderBy Then Exit Sub
    Next
  End Sub
  ''' <summary>
  ''' 从信息填到grid
  ''' </summary>
  Private Sub SetGrd()
    Dim hFldsFilled As Dictionary(Of String, Integer)
    Dim I As Integer, iFilledNum As Integer, iUnFillNum As Integer
    InitGrd()
    grd.RowCount = m_oESTab.Fields.Count
    hFldsFilled = New Dictionary(Of String, Integer)
    ' Saved rows are shown only when the selected table is the saved destination. Any other table
    ' starts with one empty row per field.
    If m_oESTab.Id = m_oRule.FillManner.RttIdDest Then
      Call SetGrid_Seted(hFldsFilled)
    End If
    iFilledNum = hFldsFilled.Count
    If m_oESTab.Id = m_oRule.FillManner.RttIdDest Then iFilledNum = m_oRule.FillManner.Count
    grd.RowCount = iFilledNum + m_oESTab.Fields.Count - hFldsFilled.Count
    iUnFillNum = -1
    For I = 0 To m_oESTab.Fields.Count - 1
      If Not hFldsFilled.ContainsKey(m_oESTab.Fields.Item(I).Name) Then
        iUnFillNum = iUnFillNum + 1
        Call FillGridOneRow(I, iFilledNum + iUnFillNum)
      End If
    Next I

    Call GetFillOpInfo()

  End Sub

  ''' <summary>
  ''' Every refresh of the op summary goes through this method.
  ''' </summary>
  Private Sub GetFillOpInfo(Optional ByVal curval As Object = Nothing)
    Call GetFillOpInfo_NoCross(curval)
  End Sub

  '初始化表格列
  Private Sub InitGrd()
    grd.ClearCols()
    grd.RowCount = 0
    Dim arr2 As ArrayList
    With grd
      Call .AddCol(ResourceControl.LoadResString(4383), 150)
      ' The op, locked and sort columns carry their real values. This is why other code reads the
      ' op cell as a number and writes it with SetValue.
      Call .AddCol(ResourceControl.LoadResString(2129), 95, Ocx11.MyGrid.CESEnum_GridColEditStyle.ePictureBox)
      Call .AddCol(ResourceControl.LoadResString(2130), 80 + IIf(m_oESTab.Style = CESEnum_TabStyle.eBhTabSZ, 0, 30))
      Call .AddCol(ResourceControl.LoadResString(2506), IIf(m_oESTab.Style = CESEnum_TabStyle.eBhTabSZ, 80, 0))
      Call .AddCol(ResourceControl.LoadResString(4347), 55, Ocx11.MyGrid.CESEnum_GridColEditStyle.eCheckBox, , , , , , , True)
      Call .AddCol(ResourceControl.LoadResString(4399), 50, Ocx11.MyGrid.CESEnum_GridColEditStyle.ePictureBox)

      ' 隐藏的列：始终存在，值取真实值
      Call .AddCol("", 0)
      Call .AddCol("", 0)
      Call .AddCol("", 0)
      ' 针对写入顺序方式的下拉列表
      If m_oESTab Is Nothing Then Exit Sub
      arr2 = New ArrayList
      arr2.Add(New Ocx11.CboItem("", 0))
      arr2.Add(New Ocx11.CboItem(ResourceControl.LoadResString(4353), 1))
      arr2.Add(New Ocx11.CboItem(ResourceControl.LoadResString(4690), 2))
      Call .SetDropDown(CESEnum_GH.eSort, arr2)

      arr2 = New ArrayList
      ' The op list always offers empty (-1) and op 0. Ops 1, 4 and 2 are added only for CaxFile,
      ' and op 3 is added only when the table is not FZ.
      arr2.Add(New Ocx11.CboItem("", -1))
      arr2.Add(New Ocx11.CboItem(m_arrOpText(0), 0))
      If m_iObjType = CESEnum_objType.eCaxFile Then
        arr2.Add(New Ocx11.CboItem(m_arrOpText(1), 1))
        arr2.Add(New Ocx11.CboItem(m_arrOpText(4), 4))
        arr2.Add(New Ocx11.CboItem(m_arrOpText(2), 2))
        If m_oESTab.Style <> CESEnum_TabStyle.eBhTabFZ Then
          arr2.Add(New Ocx11.CboItem(m_arrOpText(3), 3))
        End If
      End If
      Call .SetDropDown(CESEnum_GH.eOpText, arr2)
    End With
  End Sub
  ''' <summary>
  ''' Identity fields get an empty expression. Editing, double-click and row-move handling all exit
  ''' early on an empty expression, so these rows stay inert. Boolean fields are stored with the
  ''' String base type.
  ''' </summary>
  Private Sub FillGridOneRow(ByVal i As Short, ByVal r As Short)
    Dim oFld As ESRtField
    oFld = m_oESTab.Fields.Item(i)
    With grd
      .SetRow(r, _
          IIf(oFld.IsIdentity, "", ResourceControl.LoadResString(4670)), -1, _
          oFld.Name, _
          m_arrHeadMarkDesc(oFld.HeadMark), True, 0, _
          oFld.Id, _
          IIf(oFld.BaseType <> CESEnum_BaseType.eBhBoolean, CInt(oFld.BaseType), CInt(CESEnum_BaseType.eBhString)), _
          oFld.HeadMark _
          )

    End With
    oFld = Nothing

  End Sub
  ''' <summary>
  ''' 只屏蔽已经填的行，不把未填的行添到hFldsFilled
  ''' </summary>
  ''' <param name="hFldsFilled">采用字段的Name</param>
  Private Sub SetGrid_Seted(ByRef hFldsFilled As Dictionary(Of String, Integer))
    If m_oRule.FillManner.Count = 0 Then Exit Sub
    Dim I As Integer, sFldname As String
    Dim itm As ESRuleQry_FillItem
    Dim oFld As ESRtField
    Dim bSetLocked As Boolean

    With grd
      bSetLocked = True
      For I = 0 To m_oRule.FillManner.Count - 1
        itm = m_oRule.FillManner.Item(I)
        sFldname = itm.FldName
        Call .SetText(I, CESEnum_GH.eExp, itm.Expr)
        Call .SetText(I, CESEnum_GH.eOpText, m_arrOpText(itm.Op))
        Call .SetText(I, CESEnum_GH.eFldname, itm.FldName)
        Call .SetText(I, CESEnum_GH.eSort, CStr(itm.Ord))
        Call .SetText(I, CESEnum_GH.eLocked, CStr(itm.Locked))
        oFld = m_oESTab.Fields.Item(itm.FldName)
        If oFld Is Nothing Then GoTo L1
        Call .SetRow(I, itm.Expr, CInt(itm.Op), itm.FldName, _
          m_arrHeadMarkDesc(oFld.HeadMark), _
         itm.Locked, CInt(itm.Ord), _
          oFld.Id, _
          CInt(oFld.BaseType), _
          oFld.HeadMark _
         )
        itm = Nothing
        oFld = Nothing
        If bSetLocked Then bSetLocked = m_oRule.FillManner.Item(I).Op = Enum_RuleFillOp.eFopNull
        ' The key is the field name. SetGrd uses it to skip fields that are already shown, and a
        ' duplicate name among the items would make Add fail.
        hFldsFilled.Add(sFldname, I)
L1:
      Next
    End With
  End Sub
  Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
    Me.DialogResult = Windows.Forms.DialogResult.Cancel
    Me.Close()
  End Sub

  ''' <summary>
  ''' Opens the expression editor for the current row. Rows with an empty expression cell are
  ''' ignored.
  ''' </summary>
  Private Sub cmdExp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExp.Click
    Dim I As Integer, oExp As frmDgn_Exp, iExpType As Enum_ExpDataType

    I = grd.CurrentRowIndex
    If I < 0 Or grd.Text(I, CESEnum_GH.eExp) = "" Then Exit Sub

    oExp = New frmDgn_Exp
    On Error GoTo L1
    Dim defaultValue As String = String.Empty
    '修正第二次打开表达式编辑器，默认值保留第一次选择的值的BUG
    If grd.Text(I, CESEnum_GH.eExp) <> ResourceControl.LoadResString(4777) Then
      defaultValue = grd.Text(I, CESEnum_GH.eExp)
    End If
    iExpType = CInt(grd.Text(I, CESEnum_GH.eBaseType))
    If IsNumeric(grd.Text(I, CESEnum_GH.eOpText)) Then
      ' Op 2 rows are edited as expression type 2, whatever the field's base type is.
      Select Case CInt(grd.Text(I, CESEnum_GH.eOpText))
        Case 2
          iExpType = 2 ' 公式用字符串
      End Select
    End If
    oExp.WordParams = m_sWordParams
    oExp.ObjType = m_iObjType

    ' The caption tells the user the field's name, its data type and its data range. After OK the
    ' code treats defaultValue as the edited expression.
    If oExp.ShowAndReturn(defaultValue, False, 0, Enum_esExpUseFor.eCaxFile, _
      iExpType, m_oRule.Dts, m_sRtId, ResourceControl.LoadResString(3899) & m_oESTab.Fields.Item(grd.Text(I, CESEnum_GH.eFldname)).Name & ResourceControl.LoadResString(3903) & CStr(m_oESTab.Fields.Item(grd.Text(I, CESEnum_GH.eFldname)).DataType) & ResourceControl.LoadResString(3919) & CStr(m_oESTab.Fields.Item(grd.Text(I, CESEnum_GH.eFldname)).DataRng)) = Windows.Forms.DialogResult.OK Then
      ' 可以是空表示清空表达式
      If defaultValue <> "" Then
        grd.SetText(I, CESEnum_GH.eExp, defaultValue)
        If grd.Text(I, CESEnum_GH.eOpText) = ResourceControl.LoadResString(4347) Then
          grd.SetValue(I, CESEnum_GH.eOpText, CInt(Enum_fillType.eFtFillValue)) '直接取值
        End If
      Else ' defalutvalue = ""
        ' An empty result puts the no-expression text back and clears the op to -1, so cmdOk_Click
        ' will leave this row out.
        grd.SetText(I, CESEnum_GH.eExp, ResourceControl.LoadResString(4777))
        grd.SetValue(I, CESEnum_GH.eOpText, -1)
      End If
      ' Refreshes the Up/Down buttons for the row that was just edited.
      Call grd_CellClick(grd, New DataGridViewCellEventArgs(0, I))
    End If
L0:
    oExp = Nothing
    Exit Sub
L1:
    Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
    Resume L0
  End Sub

  ''' <summary>
  ''' 确认映射关系
  ''' </summary>
  Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
    Dim oRule_Fill As ESRuleQry_FillSet
    Dim I As Integer, iOrd As Integer
    On Error GoTo L1
    ' EndEdit commits any cell still in edit, so the checks and the copy below see the last value
    ' typed.
    grd.EndEdit() ' cellvaluechanged自动修正已经完成
    If Not ValidOp(True) Then Exit Sub
    oRule_Fill = m_oRule.FillManner
    ' A sort spec is stored only when the sort tab is present and the option is checked. An empty
    ' spec brings the user to that page and raises, which stops the save through L1.
    If tabs.TabPages.ContainsKey(constSortTab) AndAlso chkSort.Checked Then
      If String.IsNullOrEmpty(txtSpec.Text) Then
        tabs.SelectedTab = T2
        Err.Raise(39896, "", ResourceControl.LoadResString(4378))
      End If
      oRule_Fill.DropdownOrdBy = txtSpec.Text
      oRule_Fill.DropdownOrd = cboOrdBy.ItemData
    Else
      oRule_Fill.DropdownOrdBy = ""
      oRule_Fill.DropdownOrd = CESEnum_OrdType.eOrdNone
    End If
    oRule_Fill.RttIdDest = CType(cboTab.ItemData, Integer)
    oRule_Fill.DtNameDest = cboTab.Text
    oRule_Fill.IfDelRow = chkDelRow.Checked
    ' Each flag is ANDed with Enabled, so an option that the current ops have disabled is never
    ' saved as on, whatever its check state.
    oRule_Fill.IfReOrder = chkReOrder.Enabled And chkReOrder.Checked
    oRule_Fill.FillIfNotMatch = chkFillIfNotMatch.Enabled And chkFillIfNotMatch.Checked
    oRule_Fill.IfClearDataFld = chkClearDataFld.Enabled And chkClearDataFld.Checked
    oRule_Fill.FillAtTop = chkFillAtTop.Enabled And chkFillAtTop.Checked

    ' Items are rebuilt from scratch in grid order. Only rows whose op is greater than -1 are
    ' kept, and iOrd numbers them from 1. Example: ops {empty, 0, empty, 3} give two items with
    ' order 1 and 2.
    oRule_Fill.Clear()
    iOrd = 0
    For I = 0 To grd.RowCount - 1
      If CInt(IIf(grd.Text(I, CESEnum_GH.eOpText) = "", -1, grd.Text(I, CESEnum_GH.eOpText))) > -1 Then
        Dim iOrderValue As Integer = 0
        If IsNumeric(grd.Text(I, CESEnum_GH.eSort)) Then iOrderValue = CInt(grd.Text(I, CESEnum_GH.eSort))
        iOrd = iOrd + 1
        oRule_Fill.Add(CInt(grd.Text(I, CESEnum_GH.eFldId)), grd.Text(I, CESEnum_GH.eFldname), _
                       grd.Text(I, CESEnum_GH.eExp), CType(grd.Text(I, CESEnum_GH.eOpText), Enum_RuleFillOp), _
                       CType(iOrderValue, CESEnum_OrdType), iOrd, IIf(IIf(grd.Text(I, CESEnum_GH.eLocked) = CStr(True), True, False), 1, 0), _
                       CType(grd.Text(I, CESEnum_GH.eBaseType), CESEnum_BaseType), _
                       CInt(grd.Text(I, CESEnum_GH.eHeadMark)))
      End If
    Next

    ' Called after every item has been added, so that the rule description covers the final set of
    ' items.
    oRule_Fill.MakeDesc()

    oRule_Fill = Nothing

    Me.DialogResult = Windows.Forms.DialogResult.OK

    Me.Close()

L0:
    Exit Sub
L1:
    Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
    Resume L0
  End Sub

  ''' <summary>
  ''' Counts ops across all rows and builds a numbered error list. When clickCmdok is False, the
  ''' current row uses currVal in place of its cell, so a choice still pending is tested. On success
  ''' it enables OK and hides the error tab.
  ''' </summary>
  Private Function ValidOp(Optional ByVal clickCmdok As Boolean = False, Optional ByVal currVal As Object = -1) As Boolean
    Dim lTotRow As Integer '一共多少行
    Dim K As Integer
    Dim iImatch As Integer, iIdelRow As Integer, iIreOrder As Integer, iIunFill As Integer, iIfillNotMatch As Integer
    Dim iIfillIfFalse As Integer
    Dim iVal As Integer
    Dim lNumError As Integer
    Dim sErr As String
    Dim iIfillAtTop As Integer

    lTotRow = grd.RowCount
    iVal = -1 '当前行的"操作"列所填值
    iImatch = 0
    iIfillIfFalse = 0
    iIdelRow = 0
    iIreOrder = 0 '写入时排序
    iIunFill = 0
    iIfillNotMatch = 0
    iIfillAtTop = 0

    lNumError = 0
    sErr = ResourceControl.LoadResString(4383) & vbCrLf
    For K = 0 To lTotRow - 1
      If K = grd.CurrentRowIndex And clickCmdok = False Then
        iVal = currVal
      Else
        iVal = IIf(grd.Text(K, CESEnum_GH.eOpText) = "", -1, grd.Text(K, CESEnum_GH.eOpText)) ' -1用于后面select case
      End If
      If iVal > -1 Then
        Select Case iVal
          ' Ops 1 and 4 fall into this group. More than one of them is an error, and so is mixing
          ' them with ops 0 or 2.
          Case 1, 4
            iImatch = iImatch + 1
            If m_oESTab.Style = CESEnum_TabStyle.eBhTabSZ And grd.Text(K, CESEnum_GH.eHeadMark) = 0 Then
              iIfillIfFalse = iIfillIfFalse + 1
            End If
          Case 0, 2
            iIfillAtTop = iIfillAtTop + 1
            ' On SZ tables, fill ops are counted by HeadMark 0, 1 and 2. Any two of these groups
            ' used together is an error.
            If m_oESTab.Style = CESEnum_TabStyle.eBhTabSZ Then
              Select Case CInt(grd.Text(K, CESEnum_GH.eHeadMark))
                Case 0
                  iIdelRow = iIdelRow + 1
                Case 1
                  iIunFill = iIunFill + 1
                Case 2
                  iIfillNotMatch = iIfillNotMatch + 1
              End Select
            End If
          Case 3
            ' Op 3 is rejected on a HeadMark 0 row of an SZ table.
            If Not (m_oESTab.Style = CESEnum_TabStyle.eBhTabSZ And grd.Text(K, CESEnum_GH.eHeadMark) = 0) Then
              iIreOrder = iIreOrder + 1
            Else
              lNumError = lNumError + 1
              sErr = sErr & CStr(lNumError) & "、" & ResourceControl.LoadResString(4780) & vbCrLf
            End If
        End Select
      End If
    Next
    If iImatch > 1 Then
      lNumError = lNumError + 1
      sErr = sErr & CStr(lNumError) & "、" & ErrorControl.GetErrMsg(ResourceControl.LoadResString(4376, ResourceControl.LoadResString(4374) & CStr(iImatch) & ResourceControl.LoadResString(4381)), iImatch) & vbCrLf
    End If
    If iImatch > 0 And iIfillAtTop > 0 Then
      lNumError = lNumError + 1
      sErr = sErr & CStr(lNumError) & "、" & ResourceControl.LoadResString(4414) & vbCrLf
    End If
    If m_oESTab.Style = CESEnum_TabStyle.eBhTabSZ Then
      If (iIdelRow > 0 And iIunFill > 0) Or (iIunFill > 0 And iIfillNotMatch > 0) Or (iIdelRow > 0 And iIfillNotMatch > 0) Then
        lNumError = lNumError + 1
        sErr = sErr & CStr(lNumError) & "、" & ResourceControl.LoadResString(4393) & vbCrLf
      End If
    End If
    If clickCmdok Then
      ' These checks run only on save. At least one row must use an op from the 1/4 group or the
      ' 0/2 group.
      If iImatch = 0 And iIfillAtTop = 0 Then
        lNumError = lNumError + 1
        sErr = sErr & CStr(lNumError) & "、" & ResourceControl.LoadResString(4404) & vbCrLf
      End If
      If m_oESTab.Style = CESEnum_TabStyle.eBhTabSZ Then
        ' If an SZ rule fills only HeadMark 0 rows, each row must be covered. Example: 4 rows with
        ' op 0 on a HeadMark 0 row, op 3 on a HeadMark 1 row and 2 empty rows give 1+0+1 = 2,
        ' which is not 4, so this is an error.
        If iIunFill = 0 And iIfillNotMatch = 0 And (iIdelRow > 0 Or iIfillIfFalse > 0) Then
          If iIfillIfFalse + iIdelRow + iIreOrder <> lTotRow Then
            lNumError = lNumError + 1
            sErr = sErr & CStr(lNumError) & "、" & ResourceControl.LoadResString(4830) & vbCrLf
          End If
        End If
      End If
    End If
    If lNumError > 0 Then
      ValidOp = False
      Me.txtErr.Text = sErr
      Call InitForm_Tabs("", 2, constErrTab)
      If clickCmdok Then Call ErrorControl.EchoError(-1, sErr, Me.Text)
    Else
      ValidOp = True
      Me.cmdOk.Enabled = True
      Me.txtErr.Text = ""
      Call InitForm_Tabs(constErrTab, 0)
    End If
  End Function

  ''' <summary>
  ''' After a row is moved, the Up/Down state is rechecked for the new position.
  ''' </summary>
  Private Sub cmdUp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdUp.Click
    grd.UpRow()
    Call CheckCmd()
  End Sub
  Private Sub cmdDown_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDown.Click
    grd.DownRow()
    Call CheckCmd()
  End Sub

  ''' <summary>
  ''' The fields set by ShowAndReturn must already be in place. Any error disables OK, so the dialog
  ''' can only be cancelled.
  ''' </summary>
  Private Sub frmDgn_RuleQry_Fld_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
    On Error GoTo L0

    If m_iObjType = CESEnum_objType.eCaxFile Then
      m_arrOpText(0) = ResourceControl.LoadResString(4344)
      m_arrOpText(1) = ResourceControl.LoadResString(4345)
      m_arrOpText(4) = ResourceControl.LoadResString(4346)
      m_arrOpText(2) = ResourceControl.LoadResString(4347)
      m_arrOpText(3) = ResourceControl.LoadResString(4348)
    Else
      ReDim m_arrOpText(0)
      m_arrOpText(0) = ResourceControl.LoadResString(4346)
    End If
    ' The resource texts are joined and split again on the same separator, giving one entry for
    ' each head mark.
    m_arrHeadMarkDesc = Split(ResourceControl.LoadResString(2465) & "┆" & _
      ResourceControl.LoadResString(2466) & "┆" & ResourceControl.LoadResString(2467), "┆")
    With m_oRttRepo
      ' The connection must open before InitForm, because InitForm_CboTab loads the tables through
      ' this repository.
      .Connect(g_newConnState)
    End With
    Call InitForm()
    ' Selecting a table inside InitForm has already built the grid. The saved checkbox and sort
    ' settings are then applied on top, but only when the rule already has a destination.
    If m_oRule.FillManner.RttIdDest > 0 Then
      Call SetForm()
    End If
    ' No tables means there is nothing to map.
    If m_oESTabs.Count = 0 Then
      Err.Raise(-1, , ResourceControl.LoadResString(4449))
    End If
    uo_Search.Grid = Me.grd
    uo_Search.HideResult() ' 图标不好看

    Exit Sub
L0:
    cmdOk.Enabled = False
    Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
  End Sub
  ''' <summary>
  ''' Copies the saved fill flags and the dropdown sort spec into the controls. A sort spec that is
  ''' not empty checks chkSort.
  ''' </summary>
  Private Sub SetForm()
    With m_oRule.FillManner
      chkDelRow.Checked = .IfDelRow
      chkReOrder.Checked = .IfReOrder
      chkFillIfNotMatch.Checked = .FillIfNotMatch
      chkClearDataFld.Checked = .IfClearDataFld
      chkFillAtTop.Checked = .FillAtTop
      chkSort.Checked = Not String.IsNullOrEmpty(.DropdownOrdBy)
      txtSpec.Text = .DropdownOrdBy
      If .DropdownOrd <> CESEnum_OrdType.eOrdNone Then
        cboOrdBy.ItemData = .DropdownOrd
      End If
    End With
  End Sub
  ''' <summary>
  ''' Config mode drops the print tab and hides re-ordering. The style and error tabs are removed in
  ''' every mode, and they come back only through InitForm_Tabs inserts.
  ''' </summary>
  Private Sub InitForm()
    If m_iObjType = CESEnum_objType.eConfig Then
      chkReOrder.Visible = False
      chkDelRow.Enabled = False
      Call InitForm_Tabs(constPrintTab)
    End If
    Call InitForm_Tabs(constStyleTab)
    Call InitForm_Tabs(constErrTab)
    Call InitForm_CboTab()
    Call InitForm_CboOrd()
  End Sub

  Private Sub InitForm_CboOrd()
    cboOrdBy.AddItem(1, ResourceControl.LoadResString(4352), True)
    cboOrdBy.AddItem(2, ResourceControl.LoadResString(4351), True)
    cboOrdBy.ItemData = 1
  End Sub

  ''' <param name="removeIndex">需要删除的tabs控件的name属性字符串，一般对应于tabpages的名字，ESClientKeys.m_constPrintTab</param>
  ''' <param name="selectedIndex">当没有要删除的tab时，选中第几页</param>
  ''' <param name="insertNames">maybe of value of ESClientKeys.m_constNeedSelTab or "constSortTab"</param>
  ''' <remarks>当删除所有页面时，再增加页面必须不指定要删除的页面，否则插入无效</remarks>
  Private Sub InitForm_Tabs(Optional ByVal removeIndex As String = "", Optional ByVal selectedIndex As Integer = 0, _
                            Optional ByVal insertNames As String = "")
    If insertNames <> "" AndAlso Not tabs.TabPages.ContainsKey(insertNames) _
      Then ' If Not elements already exist, insert page
      If insertNames = constErrTab Then
        tabs.TabPages.Add(T3)
        tabs.SelectedTab = T3
        txtErr.SelectionLength = 0
      ElseIf insertNames = constSortTab Then
        tabs.TabPages.Add(T2)
        tabs.SelectedTab = T2
      End If
    End If
    If Len(removeIndex) > 0 Then
      If tabs.TabPages.ContainsKey(removeIndex) Then
        tabs.TabPages.Remove(tabs.TabPages.Item(removeIndex)) 'Loses element's place
        tabs.SelectedIndex = 0
      End If
    End If
  End Sub
  ''' <summary>
  ''' Releasing the table list makes a late combo event exit at its Nothing check.
  ''' </summary>
  Private Sub frmDgn_RuleQry_Fld_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    m_oESTabs = Nothing
  End Sub

  ''' <summary>
  ''' Rows whose expression shows the resource 4419 text cannot be moved. Every other row gets the
  ''' normal Up/Down state.
  ''' </summary>
  Private Sub grd_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellClick
    Dim lRow As Integer
    On Error GoTo L1
    lRow = e.RowIndex
    If lRow < 0 Or lRow >= grd.RowCount Then Exit Sub
    If grd.Text(lRow, CESEnum_GH.eExp) = "" Then Exit Sub

    If grd.Text(lRow, CESEnum_GH.eExp) = ResourceControl.LoadResString(4419) Then
      cmdUp.Enabled = False
      cmdDown.Enabled = False
    Else
      Call Me.CheckCmd()
    End If
L0:
    Exit Sub
L1:
    Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
    Resume L0

  End Sub
  ''' <summary>
  ''' Up is enabled off the first row and Down off the last row. With one row or none, both stay
  ''' off.
  ''' </summary>
  Private Sub CheckCmd()
    Dim i As Integer
    With grd
      i = .CurrentRowIndex
      If .RowCount <= 1 Then
        cmdUp.Enabled = False
        cmdDown.Enabled = False
      Else
        cmdUp.Enabled = i > 0
        cmdDown.Enabled = i < .RowCount - 1
      End If
    End With
  End Sub
  ''' <summary>
  ''' A double-click on the expression column opens the same editor as the expression button.
  ''' </summary>
  Private Sub grd_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellDoubleClick
    On Error GoTo L1
    If grd.Text(e.RowIndex, CESEnum_GH.eExp) = "" Then Exit Sub

    If grd.RealColumnIndex(e.ColumnIndex) = CESEnum_GH.eExp Then
      cmdExp_Click(Me.cmdExp, New System.EventArgs())
    End If

L0:
    Exit Sub
L1:
    Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
    Resume L0
  End Sub
  Private Sub grd_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grd.SelectionChanged
    Call CheckCmd()
  End Sub

  ''' <summary>
  ''' Fired when a dropdown cell picks an item. The new op is passed as itemData, and it is written
  ''' to the cell at the end only if ValidOp accepts it. A rejected choice returns before SetValue.
  ''' </summary>
  Private Sub grd_SelectedIndexChanged(ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal itemData As Object, ByVal text As String) Handles grd.SelectedIndexChanged

    If rowIndex < 0 Or rowIndex > grd.RowCount - 1 Then Exit Sub
    If columnIndex = CESEnum_GH.eOpText Then
      If Not ValidOp(, itemData) Then Exit Sub
      Call GetFillOpInfo(itemData)
      chkReOrder.Enabled = m_oESTab.Style <> CESEnum_TabStyle.eBhTabFZ AndAlso m_oFillOpInfo.hasOrderBy
      Call SetChkEnableProp_ByOp()
      If m_oFillOpInfo.DropNum > 0 Then
        Call InitForm_Tabs("", 0, constNeedSelTab)
      Else
        Call InitForm_Tabs(constPrintTab, 0)
      End If
      grd.SetValue(grd.CurrentRowIndex, CESEnum_GH.eOpText, itemData)
    ElseIf grd.RealColumnIndex(columnIndex) = CESEnum_GH.eSort AndAlso m_oESTab.Style <> CESEnum_TabStyle.eBhTabFZ Then
      Call GetFillOpInfo_HasOrder(itemData)
      chkReOrder.Enabled = m_oFillOpInfo.hasOrderBy
    End If

  End Sub

  ''' <summary>
  ''' Loads every table of m_sRtId and preselects the saved destination, falling back to index 0.
  ''' Setting SelectedIndex fires cboTab_SelectedIndexChanged, which builds the grid. If the list is
  ''' empty nothing is selected, and the Load handler then raises.
  ''' </summary>
  Private Sub InitForm_CboTab()
    On Error GoTo L1
    m_oESTabs = m_oRttRepo.GetAll(m_sRtId, True)
    If m_oESTabs Is Nothing Then Err.Raise(m_oRttRepo.ErrNumber, , m_oRttRepo.ErrDescription)
    cboTab.Items.Clear()
    Dim I As Integer, iIndexToSelect As Integer = 0
    For I = 0 To m_oESTabs.Count - 1
      cboTab.AddItem(m_oESTabs.Item(I).Id, m_oESTabs.Item(I).Name, True)
      If m_oESTabs.Item(I).Id = m_oRule.FillManner.RttIdDest Then
        iIndexToSelect = cboTab.Items.Count - 1
      End If
    Next I
    If cboTab.Items.Count - 1 >= iIndexToSelect Then
      cboTab.SelectedIndex = iIndexToSelect
    End If
L0:
    Exit Sub
L1:
    Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
    Resume L0
  End Sub

  ''' <summary>
  ''' 这个事件处理器只屏蔽了显示异常，因此有潜在的BUG
  ''' </summary>
  Private Sub grd_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles grd.DataError
    Try

    Catch ex As Exception

    End Try
  End Sub

 ''' <summary>
 ''' The spec text, its builder button and the order combo are only usable while sorting is checked.
 ''' </summary>
 Private Sub chkSort_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSort.CheckedChanged
    txtSpec.Enabled = chkSort.Checked
    btnSpec.Enabled = chkSort.Checked
    cboOrdBy.Enabled = chkSort.Checked
  End Sub

  ''' <summary>
  ''' The spec is edited as a logical expression, and it is replaced only when the input dialog
  ''' reports success.
  ''' </summary>
  Private Sub btnSpec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSpec.Click
    Dim strExp As String, bUseId As Boolean, strExpCap As String = ""
    strExp = txtSpec.Text
    bUseId = False
    If CMControl.InputExp(strExp, bUseId, 0, Enum_esExpUseFor.eCaxFile, Enum_ExpDataType.eBhLexp, m_oRule.Dts, m_sRtId, , , m_iCaxDocType, m_sCaxXmlStr, , strExpCap) Then
      txtSpec.Text = strExp
    End If
  End Sub

 ''' <summary>
 ''' The current op rows are packed into a temporary fill set in the same way as cmdOk_Click and
 ''' passed to the batch dialog. When it returns OK, every row is reset first, and rows whose field
 ''' id is in the result get that result's expression.
 ''' </summary>
 Private Sub btnBatchAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBatchAdd.Click
    Dim oTip As New frmDgn_RuleQuery_Fld_Simple
    Dim k As Integer, iIndex As Integer
    Dim oRule_Fill As New ESRuleQry_FillSet, oRuleTmp As New ESRuleQry_FillSet
    Dim sngOrderValue As Integer

    For k = 0 To grd.RowCount - 1
      If CInt(IIf(grd.Text(k, CESEnum_GH.eOpText) = "", -1, grd.Text(k, CESEnum_GH.eOpText))) > -1 Then
        sngOrderValue = 0
        If IsNumeric(grd.Text(k, CESEnum_GH.eSort)) Then sngOrderValue = CInt(grd.Text(k, CESEnum_GH.eSort))
        iIndex = iIndex + 1
        oRuleTmp.Add(CInt(grd.Text(k, CESEnum_GH.eFldId)), grd.Text(k, CESEnum_GH.eFldname), _
                       grd.Text(k, CESEnum_GH.eExp), CType(grd.Text(k, CESEnum_GH.eOpText), Enum_RuleFillOp), _
                       CType(sngOrderValue, CESEnum_OrdType), iIndex, IIf(IIf(grd.Text(k, CESEnum_GH.eLocked) = CStr(True), True, False), 1, 0), _
                       CType(grd.Text(k, CESEnum_GH.eBaseType), CESEnum_BaseType), _
                       CInt(grd.Text(k, CESEnum_GH.eHeadMark)))
      End If
    Next
    oRuleTmp.RttIdDest = CInt(CType(cboTab.SelectedItem, Ocx11.CboItem).Item)

    If oTip.ShowAndReturn(m_oESTab, oRuleTmp, m_oRule.Dts, Enum_ExpDataType.eBhLexp, oRule_Fill, -1, "", CBool(m_iObjType)) = Windows.Forms.DialogResult.OK Then
      For k = 0 To grd.RowCount - 1
        grd.SetText(k, CESEnum_GH.eExp, ResourceControl.LoadResString(4419))
        ' The op cell is given resource text 4348 here, and it is not given a numeric op value.
        grd.SetValue(k, CESEnum_GH.eOpText, ResourceControl.LoadResString(4348))
        If oRule_Fill.ContainsId(CInt(grd.Text(k, CESEnum_GH.eFldId))) Then
          grd.SetText(k, CESEnum_GH.eExp, oRule_Fill.ItemById(CInt(grd.Text(k, CESEnum_GH.eFldId))).Expr)
          If grd.Text(k, CESEnum_GH.eOpText) = ResourceControl.LoadResString(4347) Then
            grd.SetValue(k, CESEnum_GH.eOpText, CInt(Enum_fillType.eFtFillValue)) '直接取值
          End If
        End If
      Next
    End If
  End Sub

    ''' <summary>
    ''' Fills rows that still show the resource 4800 text, using expressions offered by each dataset
    ''' listed in Dts. Example: field Qty_OS matches an expr ending in ".Qty". Within one dataset
    ''' the last candidate that verifies wins, and rows that are already filled no longer match the
    ''' text and are skipped for later datasets.
    ''' </summary>
    Private Sub btnMatch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMatch.Click
        If String.IsNullOrEmpty(m_oRule.Dts) Then Exit Sub
        Dim wp As New cExpressionWrapper, iSolved As Integer
        wp.Conn(g_newConnState)
        If m_sRtId <> "" Then
            wp.setRt(m_sRtId)
        End If
        If (Len(m_oRule.Dts) > 0) Then
            wp.setDts(m_oRule.Dts)
        End If


        Dim sErr As String = ""
        iSolved = 0 '返回搜索出来几个表达式
        For Each itm As String In m_oRule.Dts.Split(","c)
            Dim sOpt As String = wp.GetOptions_DT(itm)
            Dim xDoc As New Xml.XmlDocument
            ' With no resolver, loading the option XML resolves no external resources.
            xDoc.XmlResolver = Nothing
            xDoc.LoadXml(sOpt)

            For K As Integer = 0 To grd.Rows.Count - 1
                If grd.Text(K, CESEnum_GH.eExp) <> ResourceControl.LoadResString(4800) Then Continue For
                ' Same type rule as the editor. Op 2 rows are verified as general expressions.
                Dim iType As Enum_ExpDataType = grd.Text(K, CESEnum_GH.eBaseType)
                If IsNumeric(grd.Text(K, CESEnum_GH.eOpText)) Then
                    Select Case CInt(grd.Text(K, CESEnum_GH.eOpText))
                        Case 2
                            iType = Enum_ExpDataType.eBhExp  '公式用字符串
                    End Select
                End If
                Dim sNameDtf As String = grd.Text(K, CESEnum_GH.eFldname)
                For Each xNode As Xml.XmlNode In xDoc.SelectNodes("//itm[@expr]")
                    Dim v As String = xNode.Attributes("expr").Value
                    If v.EndsWith("." & sNameDtf.Replace("_OS", "").Replace("_PD", "")) Then
                        If wp.Verify(iType, v, sErr, True, iSolved) Then
                            grd.SetText(K, CESEnum_GH.eExp, v)
                            If grd.Text(K, CESEnum_GH.eOpText) = ResourceControl.LoadResString(4347) Then
                                grd.SetValue(K, CESEnum_GH.eOpText, CInt(Enum_fillType.eFtFillValue)) '直接取值
                            End If
                        End If

                    End If
                Next
            Next

        Next
    End Sub


  ' 取消勾选
    Private Sub grd_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellContentClick
        ' Commits a checkbox edit as soon as it is clicked, so that CellValueChanged fires at once
        ' and does not wait until the cell is left.
        If e.RowIndex < 0 Then Exit Sub
        If TypeOf grd.Rows(e.RowIndex).Cells(e.ColumnIndex) Is DataGridViewCheckBoxCell Then
            If grd.IsCurrentCellDirty = True Then
                grd.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The column index plus one is compared with the 1-based column ids. Clicking the op or locked
    ''' cell of a selected row would collapse a multi-row selection, so the selected rows are
    ''' captured and selected again once the click has been processed.
    ''' </summary>
    Private Sub grd_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grd.CellMouseDown
        If e.RowIndex < 0 Then Exit Sub
        If e.ColumnIndex + 1 = CESEnum_GH.eOpText OrElse e.ColumnIndex + 1 = CESEnum_GH.eLocked Then
            If grd.Rows(e.RowIndex).Selected Then
                Dim os As System.Windows.Forms.DataGridViewSelectedRowCollection = grd.SelectedRows
                btnMatch.BeginInvoke(CType(Sub()
                                         For Each r As DataGridViewRow In os
                                             r.Selected = True
                                         Next
                                     End Sub, MethodInvoker))
            End If
        End If
    End Sub


    ''' <summary>
    ''' With several rows selected, a new op or locked value is copied to all selected rows.
    ''' Dropdown ops 1 and 4 are not copied, because ValidOp allows only one of them.
    ''' </summary>
    Private Sub grd_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellValueChanged
        If grd.SelectedRows.Count <= 1 Then Exit Sub
        If (grd.RealColumnIndex(e.ColumnIndex) = CESEnum_GH.eOpText OrElse grd.RealColumnIndex(e.ColumnIndex) = CESEnum_GH.eLocked) Then
            If Not grd.Rows(e.RowIndex).Selected Then Exit Sub
            Dim vSel As Object = grd.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
            If grd.RealColumnIndex(e.ColumnIndex) = CESEnum_GH.eOpText Then
                If vSel = Enum_fillType.eFtDropdown OrElse vSel = Enum_fillType.eFtEditDropdown Then Exit Sub
            End If
            For Each rw As DataGridViewRow In grd.SelectedRows
                If rw.Cells(e.ColumnIndex).Value <> vSel Then
                    rw.Cells(e.ColumnIndex).Value = vSel
                End If
            Next
            grd.Update()
        End If

    End Sub


End Class
