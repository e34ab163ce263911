' Lets the user edit, table by table, the expressions that fill the destination fields of a
' new-case rule. Load reads the rule's FillManner into m_oFillManner, fetches the created tables
' of the destination, and builds one tab per table, each holding a grid with one row per fillable
' field. Grids and tab pages are kept in parallel arrays whose indices follow the tab order, so
' the selected tab index picks the grid. Expressions are edited through frmDgn_Exp, and OK
' rebuilds the fill settings from every grid before closing. Option Compare Text makes the
' comparisons against resource texts ignore case.
Option Compare Text
Option Strict Off
Option Explicit On
Friend Class frmDgn_RuleCase_Fill
    Inherits BaseDialogForm

	Private Const cstLine As String = "->"
	Private m_oRule As cRuleNewCase
	Private m_oFillManner As ESRuleNewC_FillManner
	''' <summary>
	''' Both arrays start empty (upper bound -1) and grow by one per tab in NewTabPageWithGrid, so
	''' entry i belongs to tab page i.
	''' </summary>
	Private m_arrGrid(-1) As Ocx11.MyGrid
	Private m_arrTp(-1) As System.Windows.Forms.TabPage
	
	''' <summary>
	''' The rule must be stored before ShowDialog because the Load handler reads it; the result is
	''' whatever button closed the form.
	''' </summary>
	Public Function ShowAndReturn(ByVal oRule As cRuleNewCase) As System.Windows.Forms.DialogResult
		m_oRule = oRule
		ShowAndReturn = ShowDialog()
		If ShowAndReturn = System.Windows.Forms.DialogResult.OK Then
		End If
	End Function
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		
		' Cancel writes nothing back; the fill settings are only rebuilt on OK.
		Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
		
		Me.Close()
		
	End Sub

	Private Sub cmdExp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExp.Click
        On Error GoTo ErrProc
		
		' Acts on the grid of the selected tab, relying on tab order matching m_arrGrid order.
		PopExp(tabs.SelectedIndex)
		
		Exit Sub
ErrProc: 
		ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
	End Sub
	
	Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
		' Rebuilds the settings before the result is set, so a caller seeing OK reads the edited
		' values.
		MakeFillManner()
		Me.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.Close()
		
	End Sub
	
	Private Sub frmDgn_RuleCase_Fill_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrProc
		m_oFillManner = m_oRule.FillManner
		txtTmp.Text = m_oRule.RtNameDest
		InitForm()
		Exit Sub
ErrProc: 
		' On a load failure, OK and Exp are disabled so an incompletely built form cannot be
		' saved; Cancel still closes it.
		cmdOk.Enabled = False
		cmdExp.Enabled = False
		ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
	End Sub
	
	Private Sub InitForm()
		Dim nxlTabs As Integer
		Dim xlTabs As ESRtTables
        xlTabs = New ESRtTables
        Dim iTmp As ESRtTableRepo
        Dim filter As CESType_FilterRtTable
        iTmp = New ESRtTableRepo
        filter = New CESType_FilterRtTable
        ' Only created tables of the rule's destination are fetched.
        filter.CreatedOnly = True
        filter.RtId = m_oRule.RtIdDest

        iTmp.Connect(g_newConnState, "", "")
		xlTabs = iTmp.GetAll(filter, True, False)

        ' GetAll signals failure by returning Nothing; its stored error is raised so Load's
        ' handler reports it.
        If xlTabs Is Nothing Then
            Err.Raise(iTmp.ErrNumber, Nothing, iTmp.ErrDescription)
        End If

		
		nxlTabs = xlTabs.Count
		' A destination with no tables is treated as an error, which leaves OK disabled.
		If nxlTabs = 0 Then
			
            Err.Raise(-1, Nothing, ResourceControl.LoadResString("9068", ""))
			
		End If
		
        InitForm_Tabs(nxlTabs, xlTabs)
	
	End Sub
	
	'初始化Tabs
	Private Sub InitForm_Tabs(ByVal n As Integer, ByRef xlTabs As ESRtTables)
		tabs.TabPages.Clear()
		For i As Integer = 0 To n - 1
			' Tabs are added in collection order, the same order NewTabPageWithGrid appends to the
			' parallel arrays.
			tabs.TabPages.Add(NewTabPageWithGrid(xlTabs.Item(i)))
		Next
	End Sub
	
	'生成容纳grid的tabpage
	Private Function NewTabPageWithGrid(ByRef xlTab As ESRtTable) As System.Windows.Forms.TabPage
		Dim grid As Ocx11.MyGrid
		NewTabPageWithGrid = New System.Windows.Forms.TabPage
	
		grid = New Ocx11.MyGrid
		
		NewTabPageWithGrid.Text = xlTab.Name
		NewTabPageWithGrid.BackColor = System.Drawing.Color.Transparent
		grid.Width = 200
		grid.Height = 100
		AddHandler grid.CellDoubleClick, AddressOf grd_CellDoubleClick
		AddHandler grid.CellClick, AddressOf grd_CellClick
		
		' Columns must exist before FillGrd writes rows.
		InitGrid(grid, xlTab.Style)
		
		FillGrd(grid, xlTab)
		
		NewTabPageWithGrid.Controls.Add(grid)
		grid.Top = 3
		grid.Left = 1
		grid.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
		
		' Appending here keeps m_arrGrid and m_arrTp aligned with the tab pages just added.
		ReDim Preserve m_arrGrid(UBound(m_arrGrid) + 1)
		ReDim Preserve m_arrTp(UBound(m_arrTp) + 1)
		m_arrGrid(UBound(m_arrGrid)) = grid
		m_arrTp(UBound(m_arrTp)) = NewTabPageWithGrid
	End Function
	
	Private Sub grd_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellDoubleClick
		' Only a double click in column 1, the position CESEnum_GH gives to Exp, opens the editor.
		If grd.RealColumnIndex(e.ColumnIndex) = 1 Then
			PopExp(tabs.SelectedIndex)
		End If
	End Sub
	
	Private Sub PopExp(ByVal index As Integer)
		Dim frm As frmDgn_Exp
		Dim expStr As String
		Dim iRow As Integer
		Dim oGrid As Ocx11.MyGrid
		
		expStr = ""
		frm = New frmDgn_Exp
		
        On Error GoTo ErrH

		oGrid = m_arrGrid(index)
		' Nothing to edit when the grid is empty, no row is current, or the row has no expression
		' text.
		If oGrid.RowCount = 0 Then Exit Sub
		iRow = oGrid.CurrentRowIndex
		
		
		If iRow < 0 Or oGrid.Text(iRow, CESEnum_GH.Exp) = "" Then Exit Sub
		
		' When the cell shows the 14006 resource text, the editor starts blank instead of showing
		' that text as an expression.
		If oGrid.Text(iRow, CESEnum_GH.Exp) = ResourceControl.LoadResString("14006", "") Then
			expStr = ""
		Else
			expStr = oGrid.Text(iRow, CESEnum_GH.Exp)
		End If
		
		Select Case frm.ShowAndReturn(expStr, False, eA_Default, Enum_esExpUseFor.esExpUseTeRuleOfRtFillNewTabVal, oGrid.Text(iRow, CESEnum_GH.BaseType), "", m_oRule.RtId, "", False, 0, "", "", "", "")
			Case System.Windows.Forms.DialogResult.OK
				' The edited value is read back from expStr; a blank result is stored as the 9086
				' resource text, which MakeFillManner later leaves out.
				If Trim(expStr) = "" Then
					oGrid.Text(iRow, CESEnum_GH.Exp) = ResourceControl.LoadResString("9086", "")
					oGrid.SetRowColor(iRow)
				Else
					oGrid.Text(iRow, CESEnum_GH.Exp) = expStr
					oGrid.SetRowColor(iRow)
				End If
		End Select
		
Err_Exit: 
		frm = Nothing
		Exit Sub
ErrH: 
		ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
		Resume Err_Exit
	End Sub
	
	Private Sub grd_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellClick
		Dim index As Integer
		index = Me.tabs.SelectedIndex
		
		Dim iRow As Integer
		Dim canExp As Boolean
        Dim sText As String
        On Error GoTo ErrH
		
		canExp = False
		' The Exp button is enabled only when the current row is in range and its expression cell
		' is not empty; the row is read from the clicked grid itself.
		If m_arrGrid(index).RowCount > 0 Then
			iRow = CInt(sender.CurrentRowIndex())
			If iRow >= 0 And iRow < sender.RowCount Then
				sText = sender.Text(iRow, CESEnum_GH.Exp)
				If sText <> "" Then
					canExp = True
				End If
			End If
		End If
		
		If cmdExp.Enabled <> canExp Then
			cmdExp.Enabled = canExp
		End If
		
Err_Exit: 
		Exit Sub
ErrH: 
		ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
		Resume Err_Exit
	End Sub
	
	Private Sub InitGrid(ByRef grid As Ocx11.MyGrid, ByVal style As Integer)
		With grid
			' Six columns in the order SetRow fills them and CESEnum_GH names them: expression,
			' arrow, field name, then three zero-width columns for field id, base type and index
			' flag.
			.AddCol(ResourceControl.LoadResString("9070", ""), 240, Ocx11.MyGrid.CESEnum_GridColEditStyle.egrdNone, Ocx11.MyGrid.CESEnum_GridColDataType.egrdDataGen, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
			.AddCol("", 50, Ocx11.MyGrid.CESEnum_GridColEditStyle.egrdNone, Ocx11.MyGrid.CESEnum_GridColDataType.egrdDataGen, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
			' The field-name column is 150 wide for esTDhTwo tables and 100 otherwise.
			.AddCol(ResourceControl.LoadResString("9090", ""), IIf(style = CESEnum_TabStyle.esTDhTwo, 150, 100), Ocx11.MyGrid.CESEnum_GridColEditStyle.egrdNone, Ocx11.MyGrid.CESEnum_GridColDataType.egrdDataGen, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
			.AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.egrdNone, Ocx11.MyGrid.CESEnum_GridColDataType.egrdDataGen, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
			.AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.egrdNone, Ocx11.MyGrid.CESEnum_GridColDataType.egrdDataGen, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
			.AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.egrdNone, Ocx11.MyGrid.CESEnum_GridColDataType.egrdDataGen, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
		End With
	End Sub
	
	''SELECT类型，则按照选择项填入信息
	Private Sub FillGrd(ByRef grid As Ocx11.MyGrid, ByRef xlTab As ESRtTable)
        Dim nFld As Integer
		Dim fRow As Integer
		Dim fId As Integer
		Dim isSelected As Boolean
		Dim fExp As String
		
		nFld = xlTab.Fields.Count
		fRow = -1
		grid.RowCount = 0
		
		fExp = ""
		isSelected = False
		With xlTab
			Dim fld As ESRtField
			For Each fld In .Fields
				With fld
                    ' Identity fields get no row, so row numbers count only kept fields: for
                    ' fields identity, A, virtual, B, A lands in row 0 and B in row 1.
                    If .IsIdentity Then GoTo ContFor

                    '虚变量不填值
                    If .IsVirtual Then GoTo ContFor

                    fRow = fRow + 1
					fId = .Id
					' Grows the grid one row at a time so fRow is always the last row.
					grid.RowCount = fRow + 1
					' Fields already in the fill settings show their stored expression and index
					' flag and are colored; others show the 9092 resource text, unselected.
					If m_oFillManner.ContainsId(fId) Then
						fExp = m_oFillManner.ItemById(fId).Expr
						isSelected = m_oFillManner.ItemById(fId).IfIndex
						'为选中的列填成红色
						grid.SetRowColor(fRow)
					Else
						fExp = ResourceControl.LoadResString("9092", "")
						isSelected = False
					End If
					grid.SetRow(fRow, fExp, "->", .Name, fId, CInt(.BaseType), isSelected)
                End With
ContFor:
            Next
		End With
	End Sub
	
	''' <summary>
	''' Clears the fill settings and rebuilds them from every tab's grid. Rows still showing the
	''' 9086 or 9092 resource text or an empty expression are left out, so no entry is kept for them.
	''' </summary>
	Private Sub MakeFillManner()
        On Error GoTo ErrH
		Dim oGrid As Ocx11.MyGrid
        Dim i, j As Integer
        Dim FilState As Integer
        Dim expr As String
        Dim BaseType As CESEnum_BaseType

        With m_oFillManner
			
			' Everything is cleared first, so fields whose rows carry no expression lose any
			' earlier entry.
			.Clear()
			
			For i = 0 To UBound(m_arrGrid)
				oGrid = m_arrGrid(i)
				' If an error occurs mid-loop it is reported and the method returns, keeping only
				' entries added so far; cmdOk_Click still closes with OK.
				For j = 0 To oGrid.RowCount - 1
					expr = oGrid.Text(j, CESEnum_GH.Exp)
					FilState = 0
                    If (expr <> "") And (Trim(expr) <> Trim(ResourceControl.LoadResString("9086", ""))) And (Trim(expr) <> Trim(ResourceControl.LoadResString("9092", ""))) Then
                        ' The hidden IfIndex cell is tested for truth directly, relying on Option
                        ' Strict Off conversion.
                        If oGrid.Text(j, CESEnum_GH.IfIndex) Then
                            FilState = 1
                        End If
                        BaseType = oGrid.Text(j, CESEnum_GH.BaseType)
                        .Add(oGrid.Text(j, CESEnum_GH.RtfIdDest), oGrid.Text(j, CESEnum_GH.FldName), expr, FilState = 1, BaseType, 0, Global.CESEnum_TabStyle.esTDhTwo)
                    End If
				Next
			Next
			
			' Descriptions are built once, after all entries are added.
			.MakeDesc()
		End With
Err_Exit:
        Exit Sub
ErrH:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume Err_Exit
    End Sub

	''' <summary>
	''' Grid column positions used with Text and in the same order as the SetRow values.
	''' </summary>
	Private Enum CESEnum_GH As Integer
		Exp = 1
		Line = 2
		FldName = 3
		RtfIdDest = 4
		BaseType = 5
		IfIndex = 6
	End Enum
End Class
