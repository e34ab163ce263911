' Adapts the field-standard dialog's layout to the chosen standard type. ShowControl shows or
' hides the tab control, resizes the form, and rebuilds the tabs so that only the pages for that
' type remain. ShowFillOp and ShowListMulti switch the tree and list fill options based on the
' type and the current table style. Clearing the standard empties the stored type, names, ids and
' row, then calls ShowControl again, which hides the tab pages and shrinks the form.
Option Compare Text
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Friend Class frmDgn_FldStds
	Inherits BaseDialogForm

#Region "Windows 窗体设计器生成的代码 "
	Private WithEvents P1 As System.Windows.Forms.TabPage
	Private WithEvents chkNoMatchList As System.Windows.Forms.CheckBox
	Private WithEvents Page2dBarcode As System.Windows.Forms.TabPage
	Private WithEvents GroupBox3 As System.Windows.Forms.GroupBox
	Private WithEvents grd2dBarcodeBind As Ocx11.MyGrid
	Private WithEvents GrpUseType As System.Windows.Forms.GroupBox
	Private WithEvents optUseType1 As System.Windows.Forms.RadioButton
	Private WithEvents optUseType2 As System.Windows.Forms.RadioButton
	Private WithEvents Label4 As System.Windows.Forms.Label
	Private WithEvents Label3 As System.Windows.Forms.Label
	Private WithEvents grdDynamic As Ocx11.MyGrid
	Private WithEvents frmTree As System.Windows.Forms.GroupBox 'tree
	Private WithEvents GroupBox2 As System.Windows.Forms.GroupBox
	Private WithEvents _optTreeFill_0 As System.Windows.Forms.RadioButton
	Private WithEvents _optTreeFill_1 As System.Windows.Forms.RadioButton
	Private WithEvents grpRtn As System.Windows.Forms.GroupBox
	Private WithEvents Radio_key As System.Windows.Forms.RadioButton
	Private WithEvents Radio_text As System.Windows.Forms.RadioButton
	Private WithEvents chkNoMatchTree As System.Windows.Forms.CheckBox
	Private WithEvents chkTreeMia As System.Windows.Forms.CheckBox
	Private WithEvents chkListMia As System.Windows.Forms.CheckBox
	Private WithEvents chkDropDownMia As System.Windows.Forms.CheckBox
#End Region

	Private Sub ShowControl(ByVal stdType As CESEnum_StdType)
		' The refresh checkbox appears only for memo and web-map standards.
		chkRefresh.Visible = IIf(stdType = CESEnum_StdType.cesMemoStd Or stdType = CESEnum_StdType.cesWebMapStd, True, False)
		' Signature standards count as having pages only when g_iFeature is at least 5. Every
		' other type not listed here gets the short, tab-less layout.
		Dim bVisiblePages As Boolean = IIf(stdType = CESEnum_StdType.cesCodeStd Or stdType = CESEnum_StdType.cesTreeStd Or stdType = CESEnum_StdType.cesListStd Or stdType = CESEnum_StdType.cesDataGridStd Or stdType = CESEnum_StdType.cesWebMapStd Or stdType = CESEnum_StdType.cesInfoCollection Or (stdType = CESEnum_StdType.cesSignature And DMConst.g_iFeature >= 5), True, False)
		SSTab1.Visible = bVisiblePages
		' Heights are scaled by m_fDpi. For example, with m_fDpi 1.5 the form becomes 855 tall
		' with pages or 255 without.
		Me.Height = IIf(bVisiblePages, 570, 170) * m_fDpi
		If bVisiblePages Then
			If stdType = CESEnum_StdType.cesCodeStd Then
				P0.Text = GetStdType(stdType)
				' Earlier calls may have left other pages in place, so the tabs are cleared before
				' adding the ones for the current type.
				SSTab1.TabPages.Clear()
				SSTab1.TabPages.Add((P0))
				' P3 is added as a second page only when AutoIdNotUsed returns True.
				If AutoIdNotUsed() Then
					SSTab1.TabPages.Add((P3))
				End If
			ElseIf stdType = CESEnum_StdType.cesWebMapStd Then
				Page2dBarcode.Text = LoadResString("", "")
				SSTab1.TabPages.Clear()
				SSTab1.TabPages.Add((Page2dBarcode))
			ElseIf stdType = CESEnum_StdType.cesInfoCollection Then
				pageInfoCollection.Text = LoadResString("", "")
				SSTab1.TabPages.Clear()
				SSTab1.TabPages.Add((pageInfoCollection))
			ElseIf stdType = CESEnum_StdType.cesSignature Then
				If DMConst.g_iFeature < 5 Then Exit Sub
				pageSignature.Text = LoadResString("", "")
				SSTab1.TabPages.Clear()
				SSTab1.TabPages.Add((pageSignature))
			Else
				' Tree, list and data-grid standards share page P1, which is titled by GetStdType.
				P1.Text = GetStdType(stdType)
				SSTab1.TabPages.Clear()
				SSTab1.TabPages.Add((P1))
			End If
		Else
			' On the short layout, the drop-down checkbox shows only for multi standards.
			chkDropDownMia.Visible = stdType = CESEnum_StdType.cesMultiStd
		End If
	End Sub
	Private Sub ShowFillOp(ByVal stdType As CESEnum_StdType)
		' At most one of the tree and list frames is visible, and every other type hides both.
		frmTree.Visible = stdType = CESEnum_StdType.cesTreeStd
		frmList.Visible = stdType = CESEnum_StdType.cesListStd
	End Sub

	Private Sub ShowListMulti()
		'对于列表而言，是禁用INI中的值的，固定为单选
		_optTreeFill_0.Enabled = False
		_optTreeFill_1.Enabled = False

		' The combo style disables multi-select and hides both no-match checkboxes and the
		' distinct-from-self option. Every other style turns them back on.
		If m_oRt.Style = CESEnum_TabStyle.cesCombo Then
			chkListMulti.Enabled = False
			chkNoMatchList.Visible = False
			chkNoMatchTree.Visible = False
			ShowChkDistinctFromSelf(False)
		Else
			chkListMulti.Enabled = True
			chkNoMatchList.Visible = True
			chkNoMatchTree.Visible = True
			ShowChkDistinctFromSelf(True)
		End If
	End Sub

	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub

	Private Sub cmdClearStd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClearStd.Click
		m_iStdType = CESEnum_StdType.cesUnknown
		m_sStdNames = ""
		m_sStdIds = ""
		' After these fields are reset, ShowControl runs with cesUnknown, which gives the short
		' layout.
		m_iRow = -1
		ShowControl(m_iStdType)
	End Sub
End Class
