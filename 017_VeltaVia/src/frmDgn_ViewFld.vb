' Edits the field list of a view in a grid dialog. ShowAndReturn stores the view in m_oView before
' the form is shown, and the Load handler copies each existing field into a grid row. The user can
' then add, delete and reorder rows, and fill them one expression at a time or in batch from a
' field picker. On OK, Valid checks every row, and cmdOk builds a new field collection from the
' rows and assigns it to the view's Fields. Option Compare Text makes the = string tests in this
' file ignore case.
Option Compare Text

Imports VB = Microsoft.VisualBasic

Partial Friend Class frmDgn_ViewFld
    Inherits BaseDialogForm


    '==========================================================================
    '  Grid列定义结构
    '==========================================================================
    Private Enum CESEnum_GrdCol
        Exp = 1            '表达式
        Fld = 2            '字段名
        ''' <summary>
        ''' Rows loaded from the view carry the field's name here, while rows added in this dialog
        ''' leave it empty; cmdOk uses that difference to tell renamed existing fields from new
        ''' ones.
        ''' </summary>
        OldName = 3        '原字段名
        BaseType = 4       '字段类型
    End Enum
    '==========================================================================
    '=  功能：显示窗体并将传入的m_oView返回
    '==========================================================================
    Private m_oView As ESDBView
    ''' <summary>
    ''' m_oView must be assigned before ShowDialog, because the Load handler reads its Fields and
    ''' the popups read its BaseTables. On OK, cmdOk has already replaced m_oView.Fields, so the
    ''' caller sees the edits through the same view object.
    ''' </summary>
    Public Function ShowAndReturn(ByRef view As ESDBView) As System.Windows.Forms.DialogResult
        '赋值
        m_oView = view

        ShowAndReturn = Me.ShowDialog()
        If ShowAndReturn = Windows.Forms.DialogResult.OK Then

        End If

    End Function
    ''' <summary>
    ''' Both buttons are off for zero or one row; otherwise Up is off on the first row and Down on
    ''' the last. With 3 rows, row 0 gives Up off/Down on, row 2 gives Up on/Down off, and row 1
    ''' enables both.
    ''' </summary>
    Private Sub UpDownState(ByVal iRow As Integer)
        If Me.grd.RowCount <= 1 Then
            Me.cmdUp.Enabled = False
            Me.cmdDown.Enabled = False
        ElseIf iRow = 0 Then
            Me.cmdUp.Enabled = False
            Me.cmdDown.Enabled = True
        ElseIf iRow = Me.grd.RowCount - 1 Then
            Me.cmdUp.Enabled = True
            Me.cmdDown.Enabled = False
        Else
            Me.cmdUp.Enabled = True
            Me.cmdDown.Enabled = True
        End If
    End Sub

    '==========================================================================
    '=  功能：添加一行
    '==========================================================================
    Private Sub cmdAdd_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdAdd.Click

        '添加一行
        Me.grd.RowCount = Me.grd.RowCount + 1

        '设置Up\Down按钮状态
        UpDownState(Me.grd.CurrentRowIndex)
    End Sub
    Private Sub cmdCancel_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    '==========================================================================
    '=  功能删除一行
    '==========================================================================
    Private Sub cmdDel_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdDel.Click
        Dim iCount As Integer
        If Me.grd.RowCount = 0 Then
            Exit Sub
        End If
        ' Walks from the last row down so that RemoveAt only shifts rows already visited. With
        ' rows 1 and 2 checked out of 3, removing 2 then 1 works, whereas a forward loop would
        ' skip the row that slides into the removed slot.
        For iCount = Me.grd.RowCount - 1 To 0 Step -1
            If Me.grd.Checked(iCount) Then
                Me.grd.Rows.RemoveAt(iCount)
            End If
        Next
        '设置Up\Down按钮状态
        UpDownState(Me.grd.CurrentRowIndex)
    End Sub
    Private Sub cmdUp_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdUp.Click
        Me.grd.UpRow(-1)
        '设置Up\Down按钮状态
        UpDownState(Me.grd.CurrentRowIndex)
    End Sub

    Private Sub cmdDown_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdDown.Click
        Me.grd.DownRow(-1)
        '设置Up\Down按钮状态
        UpDownState(Me.grd.CurrentRowIndex)
    End Sub

    Private Sub cmdOk_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdOk.Click
        Dim iCount, m_iCnt As Integer
        Dim oflds As ESDBFields
        Dim oFld As ESDBField
        If Not Valid() Then Exit Sub
        oflds = New ESDBFields
        On Error GoTo ErrProc
        m_iCnt = Me.grd.RowCount
        For iCount = 0 To m_iCnt - 1

            ' An empty OldName marks a row added here, so the field is looked up by its new name
            ' and created if absent. Otherwise it is fetched by the name it was loaded under,
            ' which lets a rename keep the same field object.
            If Me.grd.Text(iCount, CESEnum_GrdCol.OldName) = "" Then
                oFld = m_oView.Fields.Item(Me.grd.Text(iCount, CESEnum_GrdCol.Fld))
                If oFld Is Nothing Then oFld = New ESDBField
            Else
                oFld = m_oView.Fields.Item(Me.grd.Text(iCount, CESEnum_GrdCol.OldName))
            End If

            '新建字段
            With oFld
                .Name = PureString(Me.grd.Text(iCount, CESEnum_GrdCol.Fld), "")

                ' RealName is the cleaned name wrapped in PureName on both sides.
                .RealName = PureName & .Name & PureName
                .Expr = Me.grd.Text(iCount, CESEnum_GrdCol.Exp)
                .BaseType = Me.grd.Text(iCount, CESEnum_GrdCol.BaseType)
                ' No takes the grid position, so the row order set with Up/Down becomes the field
                ' order.
                .No = iCount
            End With

            '加入集合
            oflds.Add(oFld)
        Next
        ' The collection is rebuilt only from grid rows, so fields whose rows were deleted are no
        ' longer in the view.
        m_oView.Fields = oflds
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
ExitProc:
        oflds = Nothing
        oFld = Nothing
        Exit Sub
' An error before Close shows the message and leaves the dialog open, with DialogResult not set to
' OK.
ErrProc:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitProc
    End Sub

    Private Sub frmDgn_ViewFld_Load(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Load
        On Error GoTo ErrProc

        InitGrd()

        'Up\Down按钮状态设置
        UpDownState(Me.grd.CurrentRowIndex)
        Exit Sub

ErrProc:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Exit Sub
    End Sub
    Private Sub InitGrd()
        Dim iCount As Object
        Dim iCnt As Integer
        Dim oField As Object
        With Me.grd
            ' Rows and columns are cleared first, so the grid always starts from an empty state
            ' before the view's fields are loaded.
            .RowCount = 0
            '设置Grid各列标题
            .ClearCols()
            .AddCol(ResourceControl.LoadResString("10976", "字段名"), 200, Ocx11.MyGrid.CESEnum_GridColEditStyle.CESGesButton, Ocx11.MyGrid.CESEnum_GridColDataType.CESGdtText, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString("10975", "数据类型"), 150, Ocx11.MyGrid.CESEnum_GridColEditStyle.CESGesCombList, Ocx11.MyGrid.CESEnum_GridColDataType.CESGdtText, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol("原字段名", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.CESGesNone, Ocx11.MyGrid.CESEnum_GridColDataType.CESGdtText, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol("BaseType", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.CESGesNone, Ocx11.MyGrid.CESEnum_GridColDataType.CESGdtText, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)

        End With
        iCnt = m_oView.Fields.Count
        ' A view with no fields leaves an empty grid with just the column headers.
        If iCnt = 0 Then Exit Sub

        Me.grd.RowCount = iCnt

        '遍历Fields集合加入Grid
        For iCount = 0 To iCnt - 1
            oField = m_oView.Fields(iCount)
            ' The field's name is written to both the Fld and OldName columns, so an edit to Fld
            ' later shows up as a rename of the OldName field.
            Me.grd.SetRow(iCount, False, oField.Expr, oField.Name, oField.Name, CInt(oField.BaseType))
            oField = Nothing
        Next
    End Sub
    Private Function Valid() As Boolean
        Dim strErr As String
        Dim m_INT1, m_INT2 As Integer
        Dim blnErr As Boolean
        Dim strErrName, s, strerrorFld As String

        Valid = False

        On Error GoTo ErrProc

        ' Every failure below raises an error that ErrProc reports, and Valid then returns False.
        If Me.grd.RowCount = 0 Then Err.Raise(37028, , ResourceControl.LoadResString("11279"))

        blnErr = False

        strErrName = ""

        ' Resets all rows to the normal color so that highlights from an earlier failed check are
        ' cleared.
        Me.grd.SetRowColor(0, Me.grd.RowCount - 1, Ocx11.MyGrid.CESEnum_GrdColor.CESColor_Normal)

        For m_INT1 = 0 To Me.grd.RowCount - 1


            ' Both the expression and the field name are required on every row; the first empty
            ' one stops validation at once.
            If Me.grd.Text(m_INT1, CESEnum_GrdCol.Exp) = "" Or Me.grd.Text(m_INT1, CESEnum_GrdCol.Fld) = "" Then

                Err.Raise(37029, , ResourceControl.LoadResString("11339"))

            End If

            ' Compares this row's name, ignoring case, with each later row's new name and loaded
            ' name. For example, row 0 named "Amount" and row 3 named "amount" flags row 3, as
            ' does row 3 loaded as "Amount" and renamed. Flagged names are gathered and colored,
            ' and the check carries on.
            For m_INT2 = m_INT1 + 1 To Me.grd.RowCount - 1

                If Me.grd.Text(m_INT1, CESEnum_GrdCol.Fld).ToLower = Me.grd.Text(m_INT2, CESEnum_GrdCol.Fld).ToLower OrElse Me.grd.Text(m_INT1, CESEnum_GrdCol.Fld).ToLower = Me.grd.Text(m_INT2, CESEnum_GrdCol.OldName).ToLower Then
                    blnErr = True
                    AppItemToList(Me.grd.Text(m_INT2, CESEnum_GrdCol.Fld), strErrName, ",   ", False) ' 前面添加空格，用于输出错误提示。
                    Me.grd.SetRowColor(m_INT2, 0, Ocx11.MyGrid.CESEnum_GrdColor.CESColor_Error)
                End If

            Next

            ' An invalid name selects its row and stops at once, whereas duplicates are collected
            ' over all rows and reported together below.
            If Not Valid_ObjName(Me.grd.Text(m_INT1, CESEnum_GrdCol.Fld), strerrorFld) Then

                Me.grd.SelectedRow(m_INT1)
                Err.Raise(-1, , strerrorFld)
            End If
        Next

        ' Raised only after the loop, so the message lists every duplicate name found.
        If blnErr = True Then

            Err.Raise(37040, , ResourceControl.GetErrMsg(ResourceControl.LoadResString("11286"), strErrName))
        End If

        Valid = True
ExitProc:
        Exit Function
ErrProc:
        Valid = False
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitProc
    End Function


    ''' <summary>
    ''' Moves the current row by stepBy through DownRow, then refreshes the Up/Down buttons for its
    ''' new position.
    ''' </summary>
    Private Sub MoveRow(ByVal stepBy As Integer)
        Me.grd.DownRow(stepBy)

        '设置Up\Down按钮状态
        UpDownState(Me.grd.CurrentRowIndex)
    End Sub

    ''' <summary>
    ''' Blanks the cell the grid's clear request names.
    ''' </summary>
    Private Sub grd_popClear(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles grd.popClear

        Me.grd.Text(rowIndex, columnIndex) = ""
    End Sub


    Private Sub grd_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles grd.SelectionChanged
        '设置Up\Down按钮状态
        UpDownState(Me.grd.CurrentRowIndex)
    End Sub

    Private Sub grd_popup(ByVal sender As Object, ByVal e As Ocx11.BtnPopupEventArgs) Handles grd.popup
        Dim bIsDBfld As Boolean
        Dim iDataType As Enum_ExpDataType = Enum_ExpDataType.esExpUnknow
        Dim sExp As String = Me.grd.Text(e.RowIndex, e.ColumnIndex)
        Using oFrmExp As New frmDgn_Exp
        ' The expression editor starts from the clicked cell's text and works against the view's
        ' base tables. On OK, the expression goes back into that cell and the returned data type
        ' goes into the hidden BaseType column.
        If oFrmExp.ShowAndReturn(sExp, bIsDBfld, iDataType, Enum_esExpUseFor.esExp_ViewFld, Enum_ExpDataType.esExpUnknow, m_oView.BaseTables, "", "", False, 0, "", "", "", "") = Windows.Forms.DialogResult.OK Then
            Me.grd.Text(e.RowIndex, e.ColumnIndex) = sExp
            Me.grd.Text(e.RowIndex, CESEnum_GrdCol.BaseType) = iDataType
            ''编辑字段名称
            If bIsDBfld Then
                Dim spExp() As String
                Dim p As Integer
                ' For a database field, the text after the first dot becomes the field name.
                ' "Orders.Amount" splits into {"Orders","Amount"}, giving "Amount". An expression
                ' with no dot gives p = 0, so the name is left unchanged.
                spExp = Split(sExp, ".")

                p = UBound(spExp)
                If p > 0 Then
                    Me.grd.Text(e.RowIndex, CESEnum_GrdCol.Fld) = spExp(1)
                End If

            End If
        End If
        End Using
    End Sub

    Private Sub btnBatchSetting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBatchSetting.Click
        Using FrmSelectViewFld As New frmDgn_SelectViewFld
        Dim sSelectedCols As String = ""
        Dim sExists As String = "", i As Integer

        Dim expressVal() As String
        Dim fldsVal() As String

        ' The picker raises AfterGridLoad once its grid is filled, so expressions already in this
        ' grid come up pre-checked.
        AddHandler FrmSelectViewFld.AfterGridLoad, AddressOf AfterGridLoad

        For i = 0 To Me.grd.RowCount - 1
            ' sExists holds every expression already in the grid, so the selection loop below adds
            ' only new ones.
            AppItemToList(Me.grd.Text(i, CESEnum_GrdCol.Exp), sExists)
        Next

        If FrmSelectViewFld.ShowAndReturn(m_oView.BaseTables, Enum_ExpDataType.esExpUnknow, sSelectedCols) = Windows.Forms.DialogResult.OK Then
            ' An empty selection adds nothing; leaving the Using block this way still disposes the
            ' picker.
            If String.IsNullOrEmpty(sSelectedCols) Then Exit Sub
            ' Each selected item has the form "expression@type", separated by commas.
            ' "Orders.Amount@<type>" adds a row with expression "Orders.Amount", that type in
            ' BaseType, and field name "Amount".
            expressVal = sSelectedCols.Split(",")
            For i = 0 To expressVal.Length - 1

                fldsVal = expressVal(i).Split("@")

                '与已存在的不重复
                If Not ItemExists(fldsVal(0), sExists) Then

                    '添加一行
                    Me.grd.RowCount = Me.grd.RowCount + 1
                    '表达式
                    Me.grd.Text(Me.grd.RowCount - 1, CESEnum_GrdCol.Exp) = fldsVal(0)
                    '字段类型
                    Me.grd.Text(Me.grd.RowCount - 1, CESEnum_GrdCol.BaseType) = fldsVal(1)
                    '字段名，注意，是字段名，不是表名.字段名，所以只需要获取分隔后的数组的第二个 
                    Me.grd.Text(Me.grd.RowCount - 1, CESEnum_GrdCol.Fld) = fldsVal(0).Split(".")(1)

                End If

            Next

        End If
        End Using
    End Sub

    '必须执行的Grid装载后的事件
    Private Sub AfterGridLoad(ByVal grid As Ocx11.MyGrid)

        Dim allFlds As String = ""
        Dim i As Integer

        '获取所有已配置到的字段
        For i = 0 To Me.grd.RowCount - 1
            AppItemToList(Me.grd.Text(i, CESEnum_GrdCol.Exp), allFlds)
        Next

        If String.IsNullOrEmpty(allFlds) Then Exit Sub

        For i = 0 To grid.RowCount - 1
            ' Checks each picker row whose column 3 text matches an expression already configured
            ' here. If this grid has no expressions, the method returns early and nothing is
            ' checked.
            If ItemExists(grid.Text(i, 3), allFlds) Then
                grid.Checked(i) = True
            End If

        Next

    End Sub

End Class
