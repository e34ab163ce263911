' A popup dialog that shows a standard list in a grid and hands the chosen rows back to its
' caller. ShowAndReturn stores its arguments in form fields, pushes any expression and group specs
' onto the list object, then shows the form through the base class and copies m_arrReturnVal out
' on OK. In multi-select mode a second grid, grdSelect, holds the chosen rows, and TotalSelect
' sums their numeric total columns into the status bar. Toggling paging reloads the grid through
' RefreshGrid, and on closing the form disposes its local recordset and saves its layout settings.
Option Compare Text

Imports ESCore
Imports ESMbCore
Imports ESDm
Imports VeltaVia.ToolControl

Imports System.Windows.Forms
Imports System.Collections.Generic
Imports CLDBCommon

Partial Friend Class frmRun_PopList
	Inherits BaseDialogForm
	'临时的列表窗体,用来显示标准列表,并有选择返回功能

    Private WithEvents txtFilter As System.Windows.Forms.TextBox
    Private WithEvents cmdFilter1 As System.Windows.Forms.Button
    Private WithEvents cmdFilter As System.Windows.Forms.Button
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents framePage As System.Windows.Forms.GroupBox
    Private WithEvents txtPagesize As System.Windows.Forms.TextBox
    Private WithEvents chkSplitPage As System.Windows.Forms.CheckBox
    Private WithEvents chkMulti As System.Windows.Forms.CheckBox
    Private WithEvents txtPage As System.Windows.Forms.TextBox
    Private WithEvents Lbl_EveryPage As System.Windows.Forms.Label
    Private WithEvents LabPage As System.Windows.Forms.Label
    Private WithEvents LabToPageNum As System.Windows.Forms.Label
    Private WithEvents Label6 As System.Windows.Forms.Label
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents lblRecNum As System.Windows.Forms.Label
    Private WithEvents Label7 As System.Windows.Forms.Label
    Private WithEvents _lblPage_0 As System.Windows.Forms.Label
    Private WithEvents _lblPage_1 As System.Windows.Forms.Label
    Private WithEvents _lblPage_2 As System.Windows.Forms.Label
    Private WithEvents _lblPage_3 As System.Windows.Forms.Label
    Private WithEvents _lblline_0 As System.Windows.Forms.Label
    Private WithEvents lblPageNum As System.Windows.Forms.Label

	'翻页设置
    '如果选中了一个值，检查字段是否已经出于无重复状态，将这个字段与选中值从下拉列表中剔除

    Public Overloads Function ShowAndReturn(rtId As String, kk As String, stdName As String, v As String, spec As String,
                                            listFill As String, multiSelect As Boolean, grpSpec As String, conn As String,
                                            list As ESStdList, ByRef selectedItems As String(,),
                                            Optional distinctFromSelf As Integer = 1) As System.Windows.Forms.DialogResult
        ' The arguments are kept in fields so the form's other handlers can read them after the
        ' base dialog starts.
        m_sExpSpec = spec
        m_sListName = stdName
        m_sListFill = listFill
        m_sRtId = rtId
        m_sKk = kk
        m_bMultiSelect = multiSelect
        m_sGrpSpec = grpSpec
        m_oList = list
        ' An empty spec leaves the list object's existing ExpSpec untouched rather than clearing
        ' it.
        If m_sExpSpec <> "" Then
            m_oList.ExpSpec = m_sExpSpec
        End If
        If m_sGrpSpec <> "" Then
            m_oList.GrpSpec = m_sGrpSpec
        End If
        m_sLocalConn = conn
        m_iDistinctFromSelf = distinctFromSelf

        MyBase.ShowAndReturn()
		' selectedItems is written only on OK, so on cancel the caller's array keeps whatever it
		' held before.
		If Me.DialogResult = System.Windows.Forms.DialogResult.OK Then
			selectedItems = m_arrReturnVal
		End If
		ShowAndReturn = Me.DialogResult
	End Function
    Private Sub TotalSelect()
        '合计
        If chkMulti.Checked = False Then
            Exit Sub
        End If
        Dim dTotal As Double
        Dim i As Integer
        Dim j As Integer
        Dim lLow As Integer
        Dim iTotalNum As Integer
        Dim curListFld As CESType_ListFld
        Dim strErr As String
        ' Row 0 holds column headers and row 1 holds running sums; index 0 stays unused because
        ' total columns are numbered from 1.
        Dim arrTotal(,) As Object = New Object(1, 0) {}
        Dim iTotalCols As Integer
        Dim iRowNum As Integer
        iRowNum = grdSelect.Rows.Count
        iTotalCols = 0
        For i = 0 To grdSelect.Rows.Count - 1
            lLow = 1
            iTotalNum = m_oList.CountListFld
            ' The counter restarts for every row, so a given list field maps to the same arrTotal
            ' column on each row.
            iTotalCols = 0
            For j = lLow To iTotalNum
                curListFld = m_oList.ListFld(j - 1)
                ' Only visible numeric fields flagged for totals are counted.
                If Not curListFld.Hidden And curListFld.DispTotal And curListFld.BaseType = CESEnum_BaseType.esBaseTypeNum Then
                    iTotalCols = iTotalCols + 1
                    If i = 0 Then
                        ' The array grows and headers are captured only on the first row; later
                        ' rows reuse those columns.
                        ReDim Preserve arrTotal(1, iTotalCols)
                        ' Grid columns sit two places after list field indexes, so list field 0 (j
                        ' = 1) is read from grid column 2.
                        arrTotal(0, iTotalCols) = grdSelect.HeaderText(j + 1)
                    End If
                    dTotal = arrTotal(1, iTotalCols)
                    ' The cell text is converted implicitly to Double, so a non-numeric cell
                    ' raises an error here.
                    dTotal = dTotal + grdSelect.Text(i, j + 1)
                    arrTotal(1, iTotalCols) = dTotal
                End If

            Next j
        Next i

        ' With no selected rows iTotalCols stays 0, and the message carries only the row count.
        strErr = ErrorControl.GetErrMsg(ResourceControl.LoadResString("STR_HADSELECTREC", "STR_HADSELECTREC"), iRowNum)
        If iTotalCols > 0 Then
            strErr = strErr & "STR_AND"
        End If
        For j = 1 To iTotalCols
            strErr = strErr & "STR_COL" & arrTotal(0, j) & ErrorControl.GetErrMsg(ResourceControl.LoadResString("STR_TOTALNUM", "STR_TOTALNUM"), arrTotal(1, j))
        Next j
        stBar.Text = strErr
    End Sub
	
	Private Sub chkMulti_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkMulti.CheckedChanged
		' Changing mode discards the current selection, the dictionary and grdSelect's rows so
		' neither mode keeps the other's picks.
		m_sSelectRows = ""
		
		grd.ChkMultiSelect = chkMulti.Checked
		
		If grd.ChkMultiSelect Then
			grd.Columns(0).Frozen = True
		End If
		
		grdSelect.Visible = chkMulti.Checked
        ' In multi-select mode the splitter at 400 leaves room for grdSelect; otherwise it moves
        ' to the full height so only the main grid shows.
        sptGrid.SplitterDistance = IIf(chkMulti.Checked, 400, sptGrid.Height)
		
		grdSelect.Rows.Clear()
		m_oDic.Clear()
		
		frmRun_PopList_Resize(Me, New System.EventArgs())
		
		stBar.Text = ""
	End Sub
	
	Private Sub chkSplitPage_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkSplitPage.CheckedChanged
        On Error GoTo L0
        If chkSplitPage.Checked Then
            ' A page size of 0 means paging is off; a non-numeric page size makes CInt fail and
            ' jumps to L0.
            If m_iPageSize = 0 Then
                m_iPageSize = CInt(txtPagesize.Text)
                ' The grid is reloaded only when the records exceed one page, since otherwise the
                ' view would not change.
                If m_iRecordNum > m_iPageSize Then
                    Me.RefreshGrid(False)
                End If
            End If
        Else
            If m_iPageSize > 0 Then
                m_iPageSize = 0
                ' When paging is turned off, the grid is reloaded only if more than one page was
                ' in use.
                If m_iPageCount > 1 Then
                    Me.RefreshGrid(False)
                End If
            End If
        End If
        Exit Sub
L0:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Me.Close()
	End Sub
	
	Private Sub cmdFilter_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFilter.Click
        Me.FilterData()
		' grdSelect is set up once, after the first filter, and the flag then stops it from being
		' rebuilt.
		If m_bInitGrdSelect Then
			Call Me.InitGridSelect()
			m_bInitGrdSelect = False
		End If
	End Sub
	
	Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
		ClickOk()
	End Sub
    Private Sub frmRun_PopList_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs)
        If Not m_oLocalRs Is Nothing Then
            ' The empty Using block exists only to dispose m_oLocalRs when it ends.
            Using m_oLocalRs

            End Using
        End If

        ' Settings are saved under the runtime id and list id, so they are skipped when no runtime
        ' id was given.
        If Me.m_sRtId <> "" Then
            SettingXmlHelper.SaveFormSettingsXml(Me, Me.m_sRtId, Me.m_oList.Id)
        End If
    End Sub
End Class
