' Modal paper picker. The caller passes the current paper name to ShowAndReturn. Loading fills a
' grid from ModPrint's paper tables and preselects the matching row. Entering a row tracks the
' chosen name, and OK asks g_oOperator to apply the chosen paper number before the number and name
' are handed back. The handlers share state through the three fields, so the grid must be filled
' before SetRowByName runs. Option Compare Text makes every name comparison here case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Friend Class frmPub_Paper
	Inherits BaseDialogForm

    Private m_sPaperName As String
    Private m_iPaperNoSelected As Integer
	Private m_sPapeNameSelected As String

	Private Enum eGridHeader
		esPaperNo = 1
		esPaperName
		esPaperWidth
		esPaperHeight
		esPaperType
	End Enum

    ''' <summary>
    ''' Returns the ShowDialog result and overwrites paperName and paperNo only on OK, so on Cancel
    ''' the caller keeps its own values.
    ''' </summary>
    Public Function ShowAndReturn(ByRef paperName As String, ByRef paperNo As Integer) As System.Windows.Forms.DialogResult

        m_sPaperName = paperName

        ShowAndReturn = ShowDialog()
        If DialogResult = Windows.Forms.DialogResult.OK Then
            paperNo = m_iPaperNoSelected
            paperName = m_sPapeNameSelected
        End If
    End Function

	Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
	End Sub

	Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
		' Choosing the same name that was passed in closes with Cancel, so callers get OK only
		' when the selection differs.
		If m_sPapeNameSelected <> m_sPaperName Then
			m_iPaperNoSelected = Grid.Text(Grid.CurrentRowIndex, eGridHeader.esPaperNo)
			' If applying the paper fails, the dialog stays open so the user can choose again.
			If Not g_oOperator.SetPrinterPaper(m_iPaperNoSelected) Then
				ErrorControl.EchoMsg(ResourceControl.LoadResString(23409, "选择纸张"))
				Exit Sub
			End If
		
            DialogResult = Windows.Forms.DialogResult.OK
		Else
            DialogResult = Windows.Forms.DialogResult.Cancel
		End If
		Me.Close()
	End Sub

	Private Sub cmdRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRefresh.Click
		On Error GoTo ErrHandler
		
		ModPrint.GetPaperInfo()
		' Re-running the load handler rebuilds the grid from the refreshed tables and keeps the
		' user's current choice, because m_sPapeNameSelected is already set.
		FrmPub_Paper_Load(Me, New System.EventArgs())
		
ExitHandler:
		Exit Sub
ErrHandler: 
		ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
		Resume ExitHandler
	End Sub

	Private Sub FrmPub_Paper_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		On Error GoTo ErrHandler
		
		InitGrid()
		FillGrid()
		
		' The field is seeded from the caller's name only on the first load.
		If m_sPapeNameSelected = "" Then m_sPapeNameSelected = m_sPaperName
		If SetRowByName Then
			cmdOk.Enabled = True
		Else
			' When the name is not found, OK stays enabled only if the user answers Yes to the
			' question.
			cmdOk.Enabled = ErrorControl.EchoMsg(ErrorControl.ErrMsg(23407, m_sPaperName), ErrorControl.QuestionStyle, ResourceControl.LoadResString(14)).Equals(Windows.Forms.DialogResult.Yes)
		End If
		
ExitHandler:
		Exit Sub
ErrHandler: 
		ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
		Resume ExitHandler
	End Sub

	Private Sub InitGrid()
		Dim i As Integer
		
		With Grid
			.ClearCols()
			' Header texts come from resource 23401 plus the column index, so columns 1 to 5 use
			' 23402 to 23406.
			For i = eGridHeader.esPaperNo To eGridHeader.esPaperType
				.AddCol(ResourceControl.LoadResString(23401 + i), 300, Ocx11.MyGrid.CESEnum_GridColEditStyle.esEditNone, Ocx11.MyGrid.CESEnum_GridColDataType.esTypeString, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
			Next 
			' The number column is hidden with zero width, but cmdOk_Click still reads it.
			.SetColumnWidth(eGridHeader.esPaperNo, 0)
		End With
	End Sub

	Private Sub FillGrid()
		Dim i As Integer
		Dim sKey As String
		Grid.RowCount = ModPrint.glNumForms
		i = 0
		For Each sKey In ModPrint.ghPaperName.Keys
			' Sizes are divided by 100 and shown in mm, so X = 21000 displays as "210.00". Only
			' four values are supplied, so the type column stays empty.
			Grid.SetRow(i, New Object() {sKey, ModPrint.ghPaperName.Item(i), VB.Format(ModPrint.gaPaperSize(i).X / 100, "0.00"), VB.Format(ModPrint.gaPaperSize(i).Y / 100, "0.00")})
			i = i + 1
		Next
		
		Grid.AutoResizeColumns()
	End Sub

	Private Sub Grid_DblClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Grid.DoubleClick
		If cmdOk.Enabled Then cmdOk_Click(cmdOk, New System.EventArgs())
	End Sub

	Private Sub Grid_RowColChange(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Grid.RowEnter
		' Row-enter events are ignored while the grid has no rows.
		If Grid.RowCount = 0 Then Exit Sub
		m_sPapeNameSelected = Grid.Text(e.RowIndex, eGridHeader.esPaperName)
		txtPaper.Text = m_sPapeNameSelected & VB.Space(2) & _
		"宽度:" & Grid.Text(e.RowIndex, eGridHeader.esPaperWidth) & "mm, 高度:" & Grid.Text(e.RowIndex, eGridHeader.esPaperHeight) & "mm"
		
	End Sub

	Private Function SetRowByName() As Boolean
		Dim iRow As Integer
		Dim sPaperName As String
		
		SetRowByName = False
		For iRow = 0 To Grid.RowCount - 1
			' The first case-insensitive match wins, and the loop stops there.
			If Grid.Text(iRow, eGridHeader.esPaperName) = m_sPapeNameSelected Then
				SetRowByName = True
				Grid.SelectedRow(iRow)
				txtPaper.Text = m_sPapeNameSelected & VB.Space(2) & _
				"宽度:" & Grid.Text(iRow, eGridHeader.esPaperWidth) & "mm, 高度:" & Grid.Text(iRow, eGridHeader.esPaperHeight) & "mm"
				Exit For
			End If
		Next 
		
		' As a fallback, the search is retried once with the name at ghPaperName index 8. Its
		' result is discarded, so this call still returns False. If that name was already being
		' tried, only row 0's text is shown, and no row is selected.
		If Not SetRowByName Then
			sPaperName = CStr(ModPrint.ghPaperName.Item(8))
			If m_sPapeNameSelected <> ModPrint.ghPaperName.Item(8) Then
				m_sPapeNameSelected = CStr(ModPrint.ghPaperName.Item(8))
				SetRowByName()
			Else
				m_sPapeNameSelected = Grid.Text(0, eGridHeader.esPaperName)
				txtPaper.Text = m_sPapeNameSelected & VB.Space(2) & _
				"宽度:" & Grid.Text(0, eGridHeader.esPaperWidth) & "mm, 高度:" & Grid.Text(0, eGridHeader.esPaperHeight) & "mm"
			End If
		End If
	End Function
End Class
