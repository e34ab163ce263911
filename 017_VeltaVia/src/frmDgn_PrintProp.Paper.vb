' Loads and saves the paper and print settings of the sheet node held in m_oSheetNode, and runs
' the grid of step-affecting columns on the print-properties dialog. SetForm reads every stored
' property through Print_getPropVal into the controls. It calls GetPaperInfoFromXml before
' SetPaperInfoToForm, so the shared m_oThisPaperInfo is filled before it is shown, and
' SetPaperInfoToXml writes that same structure back. The grid is built by InitGrid and filled by
' FillGrid. Its second column gets a swapped-in combo box and text box in
' GridVars_EditingControlShowing, which feed CboVar_SelectedIndexChanged, while CellSelected and
' GridVars_CellClick keep one blank row at the end.
Option Compare Text
Option Strict Off
Option Explicit On
Imports ESBasic
Imports ESBasic.Helper
Imports ESMbCore12
Imports Ocx11

Partial Friend Class frmDgn_PrintProp
	Inherits BaseDialogForm
	Private Sub SetForm()
		Dim sPropVal As String
		Dim sFldIds As String
		Dim sFldNames As String

		' With no sheet node there is nothing to read, so every control keeps its current value.
		If m_oSheetNode Is Nothing Then Exit Sub
		sFldIds = ""
		sPropVal = ""
		sFldNames = ""

		'页面方向
		sPropVal = Print_getPropVal(m_oSheetNode, esPropName.pageOrien)
		' Only the exact stored text "横向" selects the second orientation option; any other value,
		' including an empty one, falls back to the first.
		If sPropVal = "横向" Then
			_optOrientation_2.Checked = True
		Else
			_optOrientation_1.Checked = True
		End If

		'四边边距
		sPropVal = Print_getPropVal(m_oSheetNode, esPropName.ePageMargin)
		Dim ArrV As Object
		' Margins are stored as one string of point values joined by gc_SEPARATOR and indexed by
		' esMargin. Each is shown in centimetres, e.g. 72 points gives 72 × 0.035 = 2.52, rounded
		' to 2.5. An empty value leaves the margin boxes unchanged.
		If Len(sPropVal) > 0 Then
			ArrV = Split(sPropVal, esDelimiter.gc_SEPARATOR)
			txtMarginL.Text = PointsToCentimeters(ArrV(esMargin.MarginL)).ToString
			txtMarginT.Text = PointsToCentimeters(ArrV(esMargin.MarginT)).ToString
			txtMarginR.Text = PointsToCentimeters(ArrV(esMargin.MarginR)).ToString
			txtMarginB.Text = PointsToCentimeters(ArrV(esMargin.MarginB)).ToString
		End If
		'是否忽略颜色属性
		sPropVal = Print_getPropVal(m_oSheetNode, esPropName.ignoreColor)
		' A non-numeric value leaves the checkbox as it was, because CInt on it would throw.
		If IsNumeric(sPropVal) Then
			chkIgnoreColor.CheckState = CInt(sPropVal)
		End If

		' The paper info must be read into m_oThisPaperInfo before SetPaperInfoToForm copies it
		' into the text boxes.
		GetPaperInfoFromXml()

		SetPaperInfoToForm()

		txtHeader.Text = Print_getPropVal(m_oSheetNode, esPropName.ePageHeader)
		txtFooter.Text = Print_getPropVal(m_oSheetNode, esPropName.ePageFooter)
		' The "0" default makes a missing property map to an unchecked box instead of failing in
		' CInt.
		chkFooterFixed.CheckState = CInt(Print_getPropVal(m_oSheetNode, esPropName.eFooterFixed, , , "0"))
        chkRptFooterFixed.CheckState = CInt(Print_getPropVal(m_oSheetNode, esPropName.eRptFooterFixed, , , "0"))

        FillGrid()

		'获取页眉页脚属性
		txtWebHeader.Text = Print_getPropVal(m_oSheetNode, esPropName.ewebHeader)
		txtWebFooter.Text = Print_getPropVal(m_oSheetNode, esPropName.eweFooter)

		'获取叠加打印字段集
		sPropVal = Print_getPropVal(m_oSheetNode, esPropName.eOverprint, sFldIds, sFldNames, "")
        ' The run-time tables for m_sRtId are loaded once here and scanned twice below, first for
        ' overprint fields and then for no-print fields.
        Dim oRtRepo As New ESRtTableRepo()
        oRtRepo.Connect(g_newConnState, "", "")
        Dim arrRt As ESRtTables = oRtRepo.GetAll(m_sRtId, True, True, True)

        Dim i As Integer
        Dim j As Integer
        For i = 0 To arrRt.Count - 1
            For j = 0 To arrRt(i).Fields.Count - 1
                If arrRt(i).Fields(j).OverPrint Then
                    ' Matching fields are appended to the name and id lists, each joined with its
                    ' own delimiter.
                    PubFunc.AppItemToList(arrRt(i).Fields(j).FullName, sFldNames, g_Delimiter_ValueSeparator, False)
                    PubFunc.AppItemToList(CStr(arrRt(i).Fields(j).Id), sFldIds, g_Delimiter_IdSeparator, False)
                End If
            Next j
        Next i


        ' The collected overprint fields reach the form only when the stored flag is exactly 1.
        ' Any other numeric value just sets the checkbox state.
        If IsNumeric(sPropVal) Then
			chkOverprint.CheckState = CShort(sPropVal)
			If CDbl(sPropVal) = 1 Then
				m_sFldIds = sFldIds
				txtPrintFlds.Text = sFldNames
			End If
		End If
		'不打印区域
		sPropVal = Print_getPropVal(m_oSheetNode, esPropName.eNotPrint_rngType, sFldIds, sFldNames, "")
        Dim iTable As Integer
        Dim iField As Integer
        For iTable = 0 To arrRt.Count - 1
            For iField = 0 To arrRt(iTable).Fields.Count - 1
                If arrRt(iTable).Fields(iField).NoPrint Then
                    PubFunc.AppItemToList(arrRt(iTable).Fields(iField).FullName, sFldNames, g_Delimiter_ValueSeparator, False)
                    PubFunc.AppItemToList(CStr(arrRt(iTable).Fields(iField).Id), sFldIds, g_Delimiter_IdSeparator, False)
                End If
            Next iField
        Next iTable
        ' A stored range type of 0 selects the second combo entry and shows the collected no-print
        ' fields. Other values leave the combo and text box alone.
        If IsNumeric(sPropVal) Then
			If sPropVal = CStr(0) Then '不打印直接字段选中
				cboNotPrintArea.SelectedIndex = 1
				m_sFldsNotPrint = sFldIds
				txtFldsNotPrint.Text = sFldNames
			End If
		End If

        '打印时是否按高度重新计算
        chkRefreshHeight.CheckState = CInt(Print_getPropVal(m_oSheetNode, esPropName.ePrintRowHeight, , , CStr(0)))

        Dim iZoom As Integer = 100
        ' The string property is converted to Integer on assignment. A missing value falls back to
        ' "100".
        iZoom = Print_getPropVal(m_oSheetNode, esPropName.ePrintZoom, , , "100")
        ' A non-zero zoom means percentage mode, so both fit-to-pages counts are reset to 1. Zero
        ' means fit-to-pages mode, which reads the two stored counts instead.
        If iZoom <> 0 Then
            optZoomType0.Checked = True
            Me.txtFitToPagesWide.Text = 1
            Me.txtFitToPagesTall.Text = 1
            Me.txtZoom.Text = iZoom
        Else
            optZoomType1.Checked = True
            txtFitToPagesWide.Text = Print_getPropVal(m_oSheetNode, esPropName.eFitToPagesWide)
            ' The stored text "自定" is shown as an empty box, not as a page count.
            If txtFitToPagesWide.Text = "自定" Then
                txtFitToPagesWide.Text = ""
            End If
            txtFitToPagesTall.Text = Print_getPropVal(m_oSheetNode, esPropName.eFitToPagesTall)
            If txtFitToPagesTall.Text = "自定" Then
                txtFitToPagesTall.Text = ""
            End If
        End If
    End Sub
	Private Sub GetPaperInfoFromXml()
		'获取打印纸型信息
		Dim sPropVal As String


		sPropVal = Print_getPropVal(m_oSheetNode, esPropName.ePaperNo)
		' Each numeric paper property overwrites its field only when the stored text is numeric.
		' Otherwise the field keeps its earlier value, while paperName is always overwritten.
		If IsNumeric(sPropVal) Then
			m_oThisPaperInfo.PaperNo = CInt(sPropVal)
		End If

		sPropVal = Print_getPropVal(m_oSheetNode, esPropName.ePaperName)
		m_oThisPaperInfo.paperName = sPropVal

		sPropVal = Print_getPropVal(m_oSheetNode, esPropName.ePaperUnit)
		If IsNumeric(sPropVal) Then
			m_oThisPaperInfo.PaperSizeUnit = CShort(sPropVal)
		End If

		sPropVal = Print_getPropVal(m_oSheetNode, esPropName.ePaperWidth)
		If IsNumeric(sPropVal) Then
			m_oThisPaperInfo.PaperWidth = CInt(sPropVal)
		End If

		sPropVal = Print_getPropVal(m_oSheetNode, esPropName.ePaperHeight)
		If IsNumeric(sPropVal) Then
			m_oThisPaperInfo.PaperHeight = CInt(sPropVal)
		End If

		' Choosing another paper is only possible when glNumForms reports at least one form.
		cmdSelPaper.Enabled = glNumForms > 0
	End Sub
	''' <summary>
	''' Writes the five paper fields of m_oThisPaperInfo as child properties of oRoot, the reverse
	''' of GetPaperInfoFromXml. The unit is cast to Integer before it is turned into text, so it is
	''' stored as a number.
	''' </summary>
	Private Sub SetPaperInfoToXml(ByRef oRoot As System.Xml.XmlElement)

		SetNode(oRoot, 0, gaPrintPropName(esPropName.ePaperNo), CStr(m_oThisPaperInfo.PaperNo), "", "")

		SetNode(oRoot, 0, gaPrintPropName(esPropName.ePaperName), m_oThisPaperInfo.paperName, "", "")

		SetNode(oRoot, 0, gaPrintPropName(esPropName.ePaperUnit), CStr(CInt(m_oThisPaperInfo.PaperSizeUnit)), "", "")

		SetNode(oRoot, 0, gaPrintPropName(esPropName.ePaperHeight), CStr(m_oThisPaperInfo.PaperHeight), "", "")
		SetNode(oRoot, 0, gaPrintPropName(esPropName.ePaperWidth), CStr(m_oThisPaperInfo.PaperWidth), "", "")

	End Sub

	Private Sub SetPaperInfoToForm()
		txtPaperSize.Text = m_oThisPaperInfo.paperName
		' Stored sizes are divided by 100 and shown with one decimal, e.g. a width of 2100 shows
		' as "21.0". The first unit option is always selected, whatever PaperSizeUnit holds.
		txtPaperWidth.Text = Format(m_oThisPaperInfo.PaperWidth / 100, "0.0")
		txtPaperHeight.Text = Format(m_oThisPaperInfo.PaperHeight / 100, "0.0")
		_optUnit_0.Checked = True
	End Sub


	''' <summary>
	''' 磅转厘米
	''' </summary>
	''' <param name="v">磅</param>
	''' <returns>厘米</returns>
	Private Function PointsToCentimeters(ByVal v As Double) As Double
		If IsNumeric(v) Then
			' One point is taken as 0.035 cm, and the result is rounded to one decimal for
			' display.
			PointsToCentimeters = System.Math.Round(v * 0.035, 1)
		Else

		End If
	End Function
	''' <summary>
	''' 厘米转磅
	''' </summary>
	''' <param name="v">厘米</param>
	''' <returns>磅</returns>
	Private Function CentimetersToPoints(ByVal v As Double) As Double
		If IsNumeric(v) Then
			' This is the inverse of PointsToCentimeters without rounding, e.g. 2.5 cm gives about
			' 71.43 points.
			CentimetersToPoints = v / 0.035
		Else

		End If
	End Function

	Private Sub FillGrid()
        ' Each child element "影响步长的列" of the sheet node becomes one grid row. The row count is set
        ' first so that rows 0 to n-1 can be written by index.
        Dim nodes As Xml.XmlNodeList = m_oSheetNode.SelectNodes("影响步长的列")
        Dim oViewCol As Xml.XmlElement
        If nodes.Count > 0 Then
            GridVars.RowCount = nodes.Count
            Dim i As Integer = 0
            For Each oViewCol In nodes
                '第二列定义格式
                GridVars.Text(i, 1) = oViewCol.GetAttribute("显示名属性")

                'ESRT-418 对于自定义类型，需要进行转换
                GridVars.Text(i, 5) = oViewCol.GetAttribute("表达式类型属性")
                GridVars.Text(i, 4) = oViewCol.GetAttribute("汉化表达式属性")
                ' Expression type "0" marks a stored expression that is converted for display by
                ' m_frmExp against m_sRtId. Other types show the stored text unchanged. Column 4
                ' keeps the stored form and column 2 shows the displayed one.
                If GridVars.Text(i, 5) = "0" Then
                    m_frmExp.RtId = m_sRtId
                    GridVars.Text(i, 2) = m_frmExp.Ascii2Native(GridVars.Text(i, 4))
                Else
                    GridVars.Text(i, 2) = GridVars.Text(i, 4)
                End If
                GridVars.Value(i, 3) = Me.ImageList1.Images.Item("删除行")
                i = i + 1
            Next
        End If
        '增加一行空白行
        AddEmptyRow()
        ' The appended blank row is the last row, so it becomes the selected one.
        GridVars.SelectedRow(GridVars.RowCount - 1)

    End Sub


    Private Sub InitGrid()

        With GridVars
            .ClearCols()
            ' The five columns are addressed as 1 to 5 elsewhere. They hold the display name, the
            ' displayed expression, the delete image, and two zero-width columns for the stored
            ' expression and its type.
            .AddCol(ResourceControl.LoadResString(VeltaVia.regtasResStringConst.RES_STR_DbAlias), 150, MyGrid.CESEnum_GridColEditStyle.EditBox, MyGrid.CESEnum_GridColDataType.DataTypeString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString(VeltaVia.regtasResStringConst.RES_STR_CHNDBNAME), 200, MyGrid.CESEnum_GridColEditStyle.EditBox, MyGrid.CESEnum_GridColDataType.DataTypeString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol("", 40, MyGrid.CESEnum_GridColEditStyle.image, MyGrid.CESEnum_GridColDataType.DataTypeString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(VeltaVia.regtasResStringConst.RES_STR_ExpType, 0, MyGrid.CESEnum_GridColEditStyle.HideText, MyGrid.CESEnum_GridColDataType.DataTypeString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(VeltaVia.regtasResStringConst.RES_STR_CHNEXPRESSION, 0, MyGrid.CESEnum_GridColEditStyle.HideText, MyGrid.CESEnum_GridColDataType.DataTypeString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        End With

        AddEmptyRow()
        AddEmptyRow()
    End Sub
    Private Sub GetCboList()
        ' These six choices back the expression-type combo. The first five carry ids 1 to 5, and
        ' the last one carries id 0, which CboVar_SelectedIndexChanged treats as "open the
        ' expression builder".
        m_arrList.Add(New Ocx11.CboItem(ResourceControl.LoadResString(VeltaVia.regtasResStringConst.RES_CboItem_Desc, 1), 1))
        m_arrList.Add(New Ocx11.CboItem(ResourceControl.LoadResString(VeltaVia.regtasResStringConst.RES_CboItem_Desc, 2), 2))
        m_arrList.Add(New Ocx11.CboItem(ResourceControl.LoadResString(VeltaVia.regtasResStringConst.RES_CboItem_Desc, 3), 3))
        m_arrList.Add(New Ocx11.CboItem(ResourceControl.LoadResString(VeltaVia.regtasResStringConst.RES_CboItem_Desc, 4), 4))
        m_arrList.Add(New Ocx11.CboItem(ResourceControl.LoadResString(VeltaVia.regtasResStringConst.RES_CboItem_Desc, 5), 5))
        m_arrList.Add(New Ocx11.CboItem(ResourceControl.LoadResString(VeltaVia.regtasResStringConst.RES_CboItem_Desc, 6), 0))
    End Sub
    Private Sub CellSelected(ByVal selectionAddress As String)
        On Error GoTo Err_
        If selectionAddress = "" Then GoTo PROC_EXIT

        ' An address that ends in "!" names a sheet but no range, so nothing is written.
        If Mid(selectionAddress, Len(selectionAddress)) = "!" Then GoTo PROC_EXIT
        Dim sSheet As String = ""
        Dim sAddress As String = ""

        Print_getAddress(selectionAddress, sSheet, sAddress)

        ' m_iCmdClick records which command started the selection, so the picked address goes to
        ' the header, the footer or the grid's current row.
        If m_iCmdClick = esPropName.ePageHeader Then
            If txtHeader.Text <> sAddress Then
                txtHeader.Text = sAddress
                CommandSetHeader.Enabled = True
            End If

        ElseIf m_iCmdClick = esPropName.ePageFooter Then
            If txtFooter.Text <> sAddress Then
                txtFooter.Text = sAddress
                CommandSetFooter.Enabled = True
            End If
        Else
            Dim iRow As Integer
            iRow = GridVars.CurrentRowIndex
            m_oTxt.Text = sSheet
            ' The sheet name is written both to the live editing text box and to the cell, so the
            ' edit is not lost when the editor commits.
            GridVars.Text(iRow, 1) = sSheet
            'bug1-8068 没有空白行
            If Not IsThereEmptyRow() Then
                AddEmptyRow()
            End If
        End If

' Normal and early exits bring the dialog back to the front. The error path only reports the
' error.
PROC_EXIT:
        Me.Show()
        Me.Activate()
        Exit Sub
Err_:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub GridVars_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles GridVars.CellClick
        ' A click on the image column (real index 3) deletes that row. A blank row is then added
        ' again if the deleted row was the last empty one.
        If e.RowIndex >= 0 AndAlso GridVars.RealColumnIndex(e.ColumnIndex) = 3 Then
            GridVars.Rows.RemoveAt(e.RowIndex)

            If Not IsThereEmptyRow() Then AddEmptyRow()
        End If

    End Sub
    Private Sub CboVar_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo Err_
        Dim sSel As String
        Dim iVarType As Integer
        ' The displayed text is captured before anything is overwritten, because it is passed to
        ' the expression builder as the starting value.
        sSel = GridVars.Text(GridVars.CurrentRowIndex, 2)
        iVarType = m_oDisplay.SelectedValue
        m_oTxt.Text = m_oDisplay.Text
        GridVars.Text(GridVars.CurrentRowIndex, 5) = CStr(iVarType)
        GridVars.Text(GridVars.CurrentRowIndex, 4) = m_oDisplay.Text
        ' Choosing id 0 opens the expression builder. Its result replaces the stored expression in
        ' column 4, and the edited display text goes back into the text box.
        If iVarType = 0 Then '调用表达式生成器
            Dim sExp As String
            sExp = ""
            CesControl.ShowPrintExp(m_sRtId, sSel, sExp)
            m_oTxt.Text = sSel
            GridVars.Text(GridVars.CurrentRowIndex, 4) = sExp
        End If


        Exit Sub
Err_:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub GridVars_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs) Handles GridVars.EditingControlShowing
        ' The expression column's editor panel is rebuilt as a dropdown plus a text box. Any
        ' earlier combo is unhooked and disposed first, so that only one instance raises
        ' CboVar_SelectedIndexChanged.
        If GridVars.CurrentCell.ColumnIndex = GridVars.ColumnIndex(2) Then
            m_oTxt = TryCast(e.Control, System.Windows.Forms.TextBox)
            Dim Host As System.Windows.Forms.Panel = TryCast(m_oTxt.Parent, System.Windows.Forms.Panel)
            Host.Controls.Clear()
            Host.Dock = System.Windows.Forms.DockStyle.Fill
            If m_oDisplay IsNot Nothing Then
                RemoveHandler m_oDisplay.SelectedIndexChanged, AddressOf CboVar_SelectedIndexChanged
                m_oDisplay.Dispose()
            End If
            m_oDisplay = New System.Windows.Forms.DataGridViewComboBoxEditingControl
            Host.Controls.Add(m_oDisplay)
            m_oDisplay.DropDownStyle = ComboBoxStyle.DropDownList
            m_oDisplay.EditingControlDataGridView = sender
            m_oDisplay.DataSource = m_arrList
            m_oDisplay.DisplayMember = "Des"
            m_oDisplay.ValueMember = "Id"
            ' The initial selection is set before AddHandler, so restoring a row's stored type
            ' does not trigger the expression builder.
            m_oDisplay.SelectedIndex = GetCboIndex(GridVars.Text(GridVars.CurrentRowIndex, 5))
            m_oDisplay.Dock = System.Windows.Forms.DockStyle.Fill
            m_oDisplay.BringToFront()
            '如果没有这个，SelectedIndexChanged事件将不会被触发
            AddHandler m_oDisplay.SelectedIndexChanged, AddressOf CboVar_SelectedIndexChanged
            Host.Controls.Add(m_oTxt)
            m_oTxt.BorderStyle = BorderStyle.Fixed3D
            m_oTxt.Dock = System.Windows.Forms.DockStyle.Fill
        ElseIf GridVars.CurrentCell.ColumnIndex = GridVars.ColumnIndex(1) Then
            m_oTxt = TryCast(e.Control, System.Windows.Forms.TextBox)
            Dim Host As System.Windows.Forms.Panel = TryCast(m_oTxt.Parent, System.Windows.Forms.Panel)
            Host.Controls.Clear()
            Host.Controls.Add(Me.PictureBulb)
            Me.PictureBulb.Dock = System.Windows.Forms.DockStyle.Right
            Me.PictureBulb.Visible = True
            Me.PictureBulb.BringToFront()
            Host.Controls.Add(m_oTxt)
            m_oTxt.BorderStyle = BorderStyle.Fixed3D
            m_oTxt.Dock = System.Windows.Forms.DockStyle.Fill
        End If
    End Sub
    ''' <summary>
    ''' Matches on the item id, not its description. An empty value gives -1, meaning no selection.
    ''' </summary>
    Private Function GetCboIndex(ByVal exp As String) As Integer
        Dim i As Integer
        ' A stored type is matched against the ids of the six items, e.g. "0" returns index 5, the
        ' last item. No match also gives -1.
        If String.IsNullOrEmpty(exp) Then
            Return -1
        End If
        For i = 0 To 5
            If exp = CStr(CType(m_arrList(i), Object).Id) Then
                Return i
            End If
        Next i

        Return -1
    End Function

End Class
