' Edits the field list of one ESDBView in a grid dialog. ShowForView stores the view in mView and
' shows the form modally. On load, InitGrid builds the columns and writes one row per existing
' field. The user can add, delete, reorder, pick expressions or formats through popups, or
' batch-select fields. On OK, CheckInput validates every row, then cmdOk_Click builds a new
' ESDBFields from the rows in grid order and replaces the view's Fields. mView must be set before
' the form loads. Option Compare Text makes the file's = string tests case-insensitive.
Option Compare Text

Imports Ocx11
Imports MetroFramework.Controls

Namespace ObtaTor
Class ViewFieldForm
    Private mView As ESDBView
    ''' <summary>
    ''' Maps grid column indexes 1 to 6: expression, field name, old name, base type, format name,
    ''' data format. Only BaseType is used by name; elsewhere the same numbers appear as literals.
    ''' </summary>
    Private Enum GridColumn
        Exp = 1
        Fld = 2
        OldName = 3
        BaseType = 4
        FormatName = 5
        DataFormat = 6
    End Enum
    ''' <summary>
    ''' mView keeps the same reference, so on OK the caller's view already has its Fields replaced
    ''' by cmdOk_Click. The return value only tells the caller whether that happened.
    ''' </summary>
    Public Function ShowForView(ByRef view As ESDBView) As System.Windows.Forms.DialogResult
        mView = view
        Dim result As DialogResult = Me.ShowDialog
        If result = DialogResult.OK Then

        End If
        Return result
    End Function
    ''' <summary>
    ''' With zero or one row, both buttons are disabled. The first row can only move down and the
    ''' last row can only move up. Any other index enables both, including one outside the row
    ''' range. Example: with 3 rows, rowIndex 2 enables Up and disables Down.
    ''' </summary>
    Private Sub UpdateMoveButtons(rowIndex As Integer)
        If Me.grd.RowCount <= 1 Then
            Me.cmdUp.Enabled = False
            Me.cmdDown.Enabled = False
            Exit Sub
        End If
        If rowIndex = 0 Then
            Me.cmdUp.Enabled = False
            Me.cmdDown.Enabled = True
        ElseIf rowIndex = Me.grd.RowCount - 1 Then
            Me.cmdUp.Enabled = True
            Me.cmdDown.Enabled = False
        Else
            Me.cmdUp.Enabled = True
            Me.cmdDown.Enabled = True
        End If
    End Sub
    Private Sub cmdAdd_Click(sender As Object, e As System.EventArgs) Handles cmdAdd.Click
        ' Appends an empty row at the end. Its empty old-name column marks it as new when OK is
        ' pressed.
        grd.RowCount = grd.RowCount + 1
        UpdateMoveButtons(grd.CurrentRowIndex)
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub cmdDel_Click(sender As Object, e As System.EventArgs) Handles cmdDel.Click
        Dim i As Integer
        Dim lastIndex As Integer
        If grd.RowCount = 0 Then
            Exit Sub
        End If
        lastIndex = grd.RowCount - 1
        ' Walks from the last row to the first, so RemoveAt never shifts a row that is still to be
        ' checked. Example: with rows 1 and 2 checked out of 3, row 2 is removed first, then row
        ' 1.
        i = lastIndex
        Do While i >= 0

            If grd.Checked(i) = True Then
                grd.Rows.RemoveAt(i)
            End If
            i = i - 1
        Loop
        UpdateMoveButtons(grd.CurrentRowIndex)
    End Sub
    Private Sub cmdUp_Click(sender As Object, e As System.EventArgs) Handles cmdUp.Click
        grd.UpRow(-1)
        UpdateMoveButtons(grd.CurrentRowIndex)
    End Sub

    Private Sub cmdDown_Click(sender As Object, e As System.EventArgs) Handles cmdDown.Click
        grd.DownRow(-1)
        UpdateMoveButtons(grd.CurrentRowIndex)
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As System.EventArgs) Handles cmdOk.Click
        Dim rowCount As Integer
        Dim field As ESDBField
        Dim fields As ESDBFields
        Dim i As Integer
        ' Nothing is changed unless every row passes validation. CheckInput shows its own message.
        If CheckInput() = False Then
            Exit Sub
        End If
        fields = New ESDBFields
        On Error GoTo L1
        rowCount = grd.RowCount
        For i = 0 To rowCount - 1
            ' An empty old name means the row was not loaded from the view. The code then reuses
            ' an existing field with the typed name, unless that field object is already in the
            ' new collection; in that case it makes a fresh field so the same object is not added
            ' twice.
            If grd.Text(i, 3) = "" Then
                field = mView.Fields.Item(grd.Text(i, 2))
                If field Is Nothing Then
                    field = New ESDBField
                Else
                    If fields.ContainsId(field.Id) Then
                        field = New ESDBField
                    End If
                End If
            Else
                ' A loaded row is looked up by its original name, so renaming a field keeps the
                ' same field object.
                field = mView.Fields.Item(grd.Text(i, 3))
            End If
            With field
                .Name = FieldNameTools.PureString(grd.Text(i, 2), "")
                .RealName = .Name
                .Expr = grd.Text(i, 1)
                ' A base type that does not convert to Integer raises an error, which goes to L1.
                .BaseType = CInt(grd.Text(i, 4))
                ' The position in the new collection follows grid order, so moving rows with Up
                ' and Down reorders the fields.
                .No = i
                .DataFormat = grd.Text(i, 6)
            End With
            fields.Add(field)
        Next
        ' Fields is replaced only after every row was built. If an error occurs earlier, the view
        ' is untouched and the dialog stays open.
        mView.Fields = fields
        Me.DialogResult = DialogResult.OK
        Me.Close()
L0:
        fields = Nothing
        field = Nothing
        Exit Sub
L1:
        ' Shows the error, then Resume L0 leaves the sub without closing the form.
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume L0
    End Sub
    Private Sub ViewFieldForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' Errors while filling the grid are reported, but the form still opens.
        On Error GoTo L0
        InitGrid()
        UpdateMoveButtons(grd.CurrentRowIndex)
        Exit Sub
L0:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub
    Private Sub InitGrid()
        Dim index As Object
        Dim fieldCount As Integer
        With grd
            ' Clears rows and columns first, then adds six columns. The old name, base type and
            ' data format columns have width 0, so they only carry data.
            .RowCount = 0
            .ClearCols()
            .AddCol(Localizer.LoadResString("R37026", "表达式"), 200, MyGrid.CESEnum_GridColEditStyle.egcesChooseEditor, MyGrid.CESEnum_GridColDataType.egcdtString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal, False, 0)
            .AddCol(Localizer.LoadResString("R37027", "字段名"), 150, MyGrid.CESEnum_GridColEditStyle.egcesTextBox, MyGrid.CESEnum_GridColDataType.egcdtString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal, False, 0)
            .AddCol("oldName", 0, MyGrid.CESEnum_GridColEditStyle.egcesNothing, MyGrid.CESEnum_GridColDataType.egcdtString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal, False, 0)
            .AddCol("baseType", 0, MyGrid.CESEnum_GridColEditStyle.egcesNothing, MyGrid.CESEnum_GridColDataType.egcdtString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal, False, 0)
            .AddCol(Localizer.LoadResString(CStr(53980), "数据格式"), 100, MyGrid.CESEnum_GridColEditStyle.egcesChooseEditor, MyGrid.CESEnum_GridColDataType.egcdtString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal, False, 0)
            .AddCol("", 0, MyGrid.CESEnum_GridColEditStyle.egcesNothing, MyGrid.CESEnum_GridColDataType.egcdtString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal, False, 0)
        End With
        fieldCount = mView.Fields.Count
        If fieldCount = 0 Then
            Exit Sub
        End If
        grd.RowCount = fieldCount
        For index = 0 To fieldCount - 1
            With mView.Fields.Item(index)
                ' The field name is written twice, as the visible name and as the hidden old name.
                ' cmdOk_Click later uses the old name to find the original field. The format name
                ' column gets the display text derived from FormatClass.
                grd.SetRow(index, False, .expr, .Name, .Name, CInt(.BaseType), FontFormatter.hmi(.FormatClass), .DataFormat)
            End With
        Next
    End Sub
    Private Function CheckInput() As Boolean
        ' Each Err.Raise jumps to L1, which returns False and shows the message. The first failure
        ' ends the check.
        On Error GoTo L1
        If grd.RowCount = 0 Then
            ' An empty grid is rejected before any row is touched.
            Err.Raise(37028, , Localizer.LoadResString("R37028"))
        End If
        Dim hasDuplicate As Boolean = False
        Dim duplicateNames As String
        Dim i As Integer
        Dim j As Integer
        Dim maxLength As Integer
        Dim errorText As String
        hasDuplicate = False
        duplicateNames = ""
        ' Resets every row to white, so red marks left from an earlier check are cleared.
        grd.SetRowColor(0, grd.RowCount - 1, MyGrid.CESEnum_GrdColor.egcWhite)
        For i = 0 To grd.RowCount - 1
            ' Both an expression and a field name are required in every row.
            If grd.Text(i, 1) = "" Or grd.Text(i, 2) = "" Then
                Err.Raise(37029, , Localizer.LoadResString("R37029"))
            End If
            maxLength = 4000
            ' Expressions longer than 4000 characters are rejected. The message names the field,
            ' the limit and the expression.
            If grd.Text(i, 1).Length > maxLength Then
                Err.Raise(-1, , Localizer.GetErrMsg(Localizer.LoadResString("54965", "字段 @ 的限定长度是 @, 赋值内容 @ 超长。"), grd.Text(i, 2), maxLength, grd.Text(i, 1)))
            End If
            For j = i + 1 To grd.RowCount - 1
                ' Compares row i's name, lowercased, with each later row's name and old name. Only
                ' the later row is painted red and added to the list. Example: names "Amt" and
                ' "amt" in rows 0 and 1 mark row 1 and list "amt". Duplicates do not stop the
                ' loop; they are reported together after all rows are checked.
                If grd.Text(i, 2).ToLower = grd.Text(j, 2).ToLower OrElse grd.Text(i, 2).ToLower = grd.Text(j, 3).ToLower Then
                    hasDuplicate = True
                    PubFunc.AppItemToList(grd.Text(j, 2), duplicateNames, ",", False)
                    grd.SetRowColor(j, 0, MyGrid.CESEnum_GrdColor.egcRed)
                End If
            Next
            ' An invalid name selects its row and stops the check at once with the validator's
            ' text.
            If FieldNameTools.Valid_ObjName(grd.Text(i, 2), errorText) = False Then
                grd.SelectedRow(i)
                Err.Raise(-1, , errorText)
            End If
        Next
        If hasDuplicate = True Then
            Err.Raise(37040, , Localizer.GetErrMsg(Localizer.LoadResString("R37040"), duplicateNames))
        End If
        CheckInput = True
L0:
        Exit Function
L1:
        CheckInput = False
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume L0
    End Function

    Private Sub MoveRowDown(rowIndex As Integer)
        grd.DownRow(rowIndex)
        UpdateMoveButtons(grd.CurrentRowIndex)
    End Sub

    Private Sub grd_popClear(rowIndex As Integer, columnIndex As Integer) Handles grd.popClear
        ' Clearing column 1 empties only the expression. Clearing column 5 asks first and also
        ' empties the hidden data format, so the two columns stay in step. An already empty format
        ' cell does nothing.
        If columnIndex = 1 Then
            grd.Text(rowIndex, columnIndex) = ""
        ElseIf columnIndex = 5 Then '清除EXCEL数据格式化表达式
            If grd.Text(rowIndex, columnIndex) = "" Then Exit Sub
            If ErrorControl.EchoMsg(Localizer.LoadResString("R21316", "是否清除数据格式?"), ErrorControl.QuestionStyle(), Localizer.LoadResString(CStr(14))).Equals(DialogResult.No) Then
                Exit Sub
            End If
            grd.Text(rowIndex, columnIndex) = ""
            grd.Text(rowIndex, 6) = ""
        End If
    End Sub

    Private Sub grd_SelectionChanged(sender As Object, e As System.EventArgs) Handles grd.SelectionChanged
        Me.UpdateMoveButtons(grd.CurrentRowIndex)
    End Sub
    '弹出字段值选择框
    Private Sub grd_popup(sender As Object, e As Ocx11.BtnPopupEventArgs) Handles grd.popup
        Dim expForm As frmDgn_Exp
        Dim isField As Boolean
        Dim dataType As Enum_ExpDataType
        Dim expression As String
        Dim parts() As String
        Dim formatEditor As DataFormatEditor
        Dim field As ESRtField
        Dim formatKind As FontFormatter.FormatClass
        ' Column 1 opens the expression designer on the view's base tables, seeded with the
        ' current text.
        If e.ColumnIndex = 1 Then
            dataType = Enum_ExpDataType.EDT_STRING
            expression = grd.Text(e.RowIndex, e.ColumnIndex)
            expForm = New frmDgn_Exp
            If expForm.ShowAndReturn(expression, isField, dataType, Enum_esExpUseFor.esEUF_DefineSearchView, Enum_ExpDataType.EDT_STRING, mView.BaseTables, "", "", False, 0, "", "", "", "", False) = DialogResult.OK Then
                grd.Text(e.RowIndex, e.ColumnIndex) = expression
                ' The data type returned by the designer becomes the row's base type.
                grd.Text(e.RowIndex, 4) = dataType
                If isField = True Then
                    ' For a plain field reference, the text after the first dot becomes the field
                    ' name. Example: "T1.Amount" gives "Amount". Without a dot, the name is left
                    ' as it is.
                    parts = Split(expression, ".", -1, CompareMethod.Text)
                    If UBound(parts) > 0 Then
                        grd.Text(e.RowIndex, 2) = parts(1)
                    End If
                End If
            End If
        ElseIf e.ColumnIndex = 5 Then
            ' A temporary ESRtField carries the row's base type and data format into the format
            ' editor. On OK, both the format name and the data format are written back.
            field = New ESRtField
            field.BaseType = grd.Text(e.RowIndex, 4)
            field.DataFormat = grd.Text(e.RowIndex, 6)
            formatEditor = New DataFormatEditor
            If formatEditor.bsp(field, formatKind, CESEnum_DataFormat_Usefor.esDSU_Doc_View, field.BaseType) = DialogResult.OK Then
                grd.Text(e.RowIndex, 5) = FontFormatter.hmi(formatKind)
                grd.Text(e.RowIndex, 6) = field.DataFormat
            End If
        End If
    End Sub
    '批量添加
    Private Sub BatchSettingCommand_Click(sender As Object, e As System.EventArgs) Handles BatchSettingCommand.Click
        Dim frm As New ObtaTor.frmDgn_SelectViewFld
        ' The handler pre-checks, in the selection form, the expressions already in this grid.
        AddHandler frm.AfterGridLoad, AddressOf Me.SelectViewFld_AfterGridLoad
        Dim str As String = ""
        Dim oldStr As String = ""
        ' Collects the current expressions, so fields that were already added are not added again.
        For i = 0 To Me.grd.RowCount - 1
            PubFunc.AppItemToList(Me.grd.Text(i, 1), oldStr, ",", False)
        Next
        If frm.ShowAndReturn(Me.mView.BaseTables, Enum_ExpDataType.EDT_STRING, str) = DialogResult.OK Then
            Dim selFlds As String = ""
            If Not String.IsNullOrEmpty(str) Then
                ' Each returned item is split on "@" into an expression and a base type. Example:
                ' "T1.Code@2" adds a row with expression "T1.Code", base type "2" and name "Code".
                Dim arr() As String = str.Split(",")
                For i = 0 To arr.Length - 1
                    Dim arr1() As String = arr(i).Split("@")
                    PubFunc.AppItemToList(arr1(0), selFlds, ",", False)
                    ' Every selected expression is recorded in selFlds before the duplicate skip,
                    ' so rows that are kept still count as selected in the removal pass.
                    If PubFunc.ItemExists(arr1(0), oldStr, ",") Then
                        Continue For
                    End If
                    Me.grd.RowCount = Me.grd.RowCount + 1
                    Me.grd.Text(Me.grd.RowCount - 1, 1) = arr1(0)
                    Me.grd.Text(Me.grd.RowCount - 1, 4) = arr1(1)
                    Me.grd.Text(Me.grd.RowCount - 1, 2) = arr1(0).Split(".")(1)
                Next
            End If
            '如果用户选择的字段列表中不包含旧表达式中的字段，则删除这部分表达式
            Dim expWr As New cExpressionWrapper
            expWr.Conn(AppState.ConnState)
            expWr.setDts(Me.mView.BaseTables)
            str = ""
            Dim hasInvalidExp As Boolean = False
            ' Walks backwards so removals do not shift rows still to be visited. A row is dropped
            ' only if its expression is not among the selected ones, Verify returns True and it
            ' sets hasInvalidExp.
            For i = Me.grd.RowCount - 1 To 0 Step -1
                If Not String.IsNullOrEmpty(Me.grd.Text(i, 1)) AndAlso Not PubFunc.ItemExists(Me.grd.Text(i, 1), selFlds, ",") AndAlso
                    expWr.Verify(5, Me.grd.Text(i, 1), str, hasInvalidExp, Me.grd.Text(i, GridColumn.BaseType)) Then
                    '表达式中包含了未引入的字段
                    If hasInvalidExp Then
                        Me.grd.Rows.RemoveAt(i)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs when the selection form's grid has loaded. Each row whose column 3 text matches an
    ''' expression in this grid is checked. If this grid has no expressions, nothing is checked.
    ''' </summary>
    Private Sub SelectViewFld_AfterGridLoad(grid As Ocx11.MyGrid)
        Dim sels As String = ""
        For p = 0 To Me.grd.RowCount - 1
            PubFunc.AppItemToList(Me.grd.Text(p, 1), sels, ",", False)
        Next
        If String.IsNullOrEmpty(sels) Then
            Exit Sub
        End If
        For p = 0 To grid.RowCount - 1
            '如果选择列表中已经有了的  则执行勾选
            If PubFunc.ItemExists(grid.Text(p, 3), sels, ",") Then
                grid.Checked(p) = True
            End If
        Next
    End Sub
End Class
End Namespace
