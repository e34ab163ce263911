' Lets the user pick which sheets of a template are protected and hands the overall protection
' type back to the caller. ShowAndReturn stores the id and shows the dialog modally. Load builds
' the grid and fills it with that id's sheets. OK writes each tick back to its sheet, saves, and
' only then closes with OK.
Imports ESMbCore12

Public Class frmDgn_TmpProtect

#Region "Fields"

    Private m_sRtId As String
    Private m_oTmp As New cTmp
    Private m_oRepo As New cTmpRepo
    ''' <summary>
    ''' Set only in btnOK_Click; ShowAndReturn reads it after the dialog closes.
    ''' </summary>
    Private m_iProtectType As CESEnum_ProtectType

#End Region

#Region "Methods"

    ''' <summary> 显示并接收ProtectType返回 </summary>
    Public Function ShowAndReturn(ByVal rtId As String, ByRef prtType As CESEnum_ProtectType) As DialogResult
        ' Must be set before ShowDialog, because the Load handler reads it in InitData.
        m_sRtId = rtId

        Dim rtn As DialogResult = ShowDialog()
        ' On Cancel or any other close, prtType is left as the caller passed it.
        If rtn = Windows.Forms.DialogResult.OK Then prtType = m_iProtectType
        Return rtn
    End Function

#End Region

#Region "Form Event"

    Private Sub frmDgn_TmpProtect_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        InitGrd()
        InitData()
    End Sub

    Private Sub InitGrd()
        With grdProtect
            .ClearCols()
            .AddCol(ResourceControl.LoadResString("92380", "Sheet名"), 150, Ocx11.MyGrid.CESEnum_GridColEditStyle.GridColEditStyleTextBox, Ocx11.MyGrid.CESEnum_GridColDataType.GridColDataTypeString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString("94176", "加密"), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.GridColEditStyleCheckBox, Ocx11.MyGrid.CESEnum_GridColDataType.GridColDataTypeString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        End With
    End Sub

    Private Sub InitData()
        m_oRepo.Connect(g_newConnState, "", "")
        m_oTmp.RtId = m_sRtId
        ' A failed read shows the error, but loading goes on and fills the grid from
        ' m_oTmp.Sheets.
        If Not m_oRepo.GetSheets(m_oTmp) Then EchoError(m_oRepo)

        Dim i As Integer
        ' Each row keeps its sheet index in Tag, and btnOK writes the row back to that sheet.
        For i = 0 To m_oTmp.Sheets.Count - 1
            grdProtect.Rows(grdProtect.Rows.Add(New Object() {m_oTmp.Sheets(i).Name, m_oTmp.Sheets(i).IfProtect})).Tag = i
        Next i
    End Sub

#End Region

#Region "Control Event"

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim iCheckedCnt As Integer = 0
        Dim iCheckState As Integer
        For i As Integer = 0 To grdProtect.RowCount - 1
            ' An unticked or empty check cell converts to 0, so the sum below counts ticked rows.
            iCheckState = CInt(IIf(CBool(grdProtect.Rows(i).Cells(1).Value), 1, 0))
            m_oTmp.Sheets(CInt(grdProtect.Rows(i).Tag)).IfProtect = CBool(iCheckState)
            iCheckedCnt += iCheckState
        Next i

        ' The Case 0 test comes first. With 3 rows and 2 ticks the result is PartProtect. With no
        ' rows at all, 0 ticks gives NoneProtect, not AllProtect.
        Select Case iCheckedCnt
            Case 0 : m_iProtectType = CESEnum_ProtectType.NoneProtect
            Case grdProtect.RowCount : m_iProtectType = CESEnum_ProtectType.AllProtect
            Case Else : m_iProtectType = CESEnum_ProtectType.PartProtect
        End Select
        m_oTmp.Prop.ProtectType = m_iProtectType
        ' If the save fails, the error is shown and the dialog stays open, so the user can retry
        ' or cancel.
        If Not m_oRepo.UpdateSheetsProtect(m_oTmp) Then EchoError(m_oRepo) : Return

        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

#End Region

End Class
