Option Strict Off
Option Explicit On

Friend Class frmDgn_refInfo
	Inherits BaseDialogForm

	''' <summary>
	''' ShowAndReturn sets these three fields before the dialog opens, so the Load handler, which
	''' runs inside ShowDialog, can read them.
	''' </summary>
	Dim m_sObjIds As String
	Dim m_bTab As Boolean
    Dim m_sName As String

    ''' <summary>
    ''' Stores the object ids, tab flag and display name, shows the form modally and returns the
    ''' dialog result unchanged.
    ''' </summary>
    Public Function ShowAndReturn(ByVal objIds As String, ByVal bTab As Boolean, ByVal sName As String) As System.Windows.Forms.DialogResult
        m_sObjIds = objIds
        m_bTab = bTab
        m_sName = sName
        ' The fields must be assigned before this call, because Load fires during ShowDialog.
        Dim iRes As System.Windows.Forms.DialogResult = Me.ShowDialog()
        If iRes = Windows.Forms.DialogResult.OK Then
        End If
        Return iRes
    End Function

    Private Sub frmDgn_refInfo_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrHandler

        ' Restores the saved layout, and the FormClosing handler saves it with the same empty key
        ' and zero, so the two calls' arguments should stay matched.
        SettingXmlHelper.LoadFormSettingsXml(Me, "", 0)

        ' The title resource key is IDS_REFINFO followed by "35990" when m_bTab is True or "35991"
        ' when False. GetErrMsg then fills that text with m_sName.
        Me.Text = ErrorControl.GetErrMsg(ResourceControl.LoadResString(StringTable.IDS_REFINFO & CStr(35990 + IIf(m_bTab, 0, 1))), m_sName)

        ' The columns must exist before the row count is set and rows are filled below.
        InitGrd()

        Dim rs As CLDBCommon.IESRecordset

        Dim i As Integer

        rs = g_oEMnew.getRefInfo(m_sObjIds, m_bTab)
        ' A nonzero error number from the data object is re-raised so the handler below reports it
        ' with that object's description.
        If g_oEMnew.ErrNumber Then
            Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
        End If

        ' With three records, rows 0, 1 and 2 are filled in order, and MoveNext advances after
        ' each row.
        grdRef.RowCount = rs.rowCount
        For i = 0 To rs.rowCount - 1
            grdRef.SetRow(i, rs.fields(StringTable.FLD_RPCODE, ""), rs.fields(StringTable.FLD_RPNAME, ""), rs.fields(StringTable.FLD_RPFILE, ""), rs.fields(StringTable.FLD_CREATEDATE, ""))
            rs.MoveNext()
        Next

ExitHandler:
        ' This is reached on success and also through Resume after an error, so the recordset
        ' reference is released on both paths.
        rs = Nothing
        Exit Sub

ErrHandler:
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitHandler
    End Sub

    Private Sub frmDgn_refInfo_Close(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.FormClosing
        SettingXmlHelper.SaveFormSettingsXml(Me, "", 0)
    End Sub

    Private Sub InitGrd()
        Dim wGrd As Ocx11.MyGrid = grdRef

        ' Clearing first keeps a repeated call from duplicating the four columns.
        wGrd.ClearCols()

        wGrd.AddCol(ResourceControl.LoadResString(StringTable.IDS_REPORT_CODE), 150, Ocx11.MyGrid.CESEnum_GridColEditStyle.EDIT_Normal, Ocx11.MyGrid.CESEnum_GridColDataType.TYPE_String, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
        wGrd.AddCol(ResourceControl.LoadResString(StringTable.IDS_REPORT_NAME), 150, Ocx11.MyGrid.CESEnum_GridColEditStyle.EDIT_Normal, Ocx11.MyGrid.CESEnum_GridColDataType.TYPE_String, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
        wGrd.AddCol(ResourceControl.LoadResString(StringTable.IDS_REPORT_FILE), 150, Ocx11.MyGrid.CESEnum_GridColEditStyle.EDIT_Normal, Ocx11.MyGrid.CESEnum_GridColDataType.TYPE_String, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
        wGrd.AddCol(ResourceControl.LoadResString(StringTable.IDS_CREATE_DATE, "创建时间"), 150, Ocx11.MyGrid.CESEnum_GridColEditStyle.EDIT_Normal, Ocx11.MyGrid.CESEnum_GridColDataType.TYPE_String, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)

        ' The grid starts with no rows, and the Load handler sets the real count.
        wGrd.RowCount = 0
    End Sub

End Class
