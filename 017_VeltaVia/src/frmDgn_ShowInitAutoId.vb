''' <summary>
''' Shows, in a modal dialog, the automatic identifier data for one standard id and one rtf id. The
''' caller passes both ids to ShowAndReturn before ShowDialog, because the Load handler reads them.
''' On load, the grid's three columns are built first. The record is then fetched through the
''' repository, its maximum numbers are filled in, and one grid row is written per IdRec. On OK, the
''' fetched record is handed back to the caller.
''' </summary>
Friend Class frmDgn_ShowInitAutoId
    Inherits BaseDialogForm

    Private m_sStdId As String
    Private m_sRtfId As String

    Private m_oStdAutoId As ESStdAutoIdRepo = New ESStdAutoIdRepo()
    Private m_oId As ESStdAutoId


    Public Function ShowAndReturn(ByVal stdId As String, ByVal rtfId As String, ByRef esStdAutoId As ESStdAutoId) As System.Windows.Forms.DialogResult
        ' Both ids must convert with CInt in InitData; otherwise the exception is caught there and
        ' reported, and the grid stays empty.
        m_sStdId = stdId
        m_sRtfId = rtfId

        Dim dr As System.Windows.Forms.DialogResult

        dr = Me.ShowDialog()
        If dr.Equals(System.Windows.Forms.DialogResult.OK) Then
            esStdAutoId = m_oId
        End If
        ShowAndReturn = dr
    End Function

    Private Sub CmdCancle_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancle.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        Try
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()

        Catch e As Exception
            EchoError(-1, e.Message, e.Source, True, 0)
        End Try
    End Sub

    Private Sub frmDgn_ShowInitAutoId_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Try
            ' Columns must exist before InitData writes rows into them, so the grid is set up
            ' first.
            Call InitGrd()
            Call InitData()
        Catch e As Exception
            EchoError(-1, e.Message, e.Source, True, 0)
        End Try
    End Sub

    Private Sub InitData()
        Try
            ' The repository is connected here, on every load, before either query runs.
            m_oStdAutoId.Connect(g_newConnState, "", "")
            m_oId = m_oStdAutoId.GetOne(CInt(m_sStdId))
            If m_oId Is Nothing Then
                ' Throwing carries the repository's error text to the Catch below, which reports
                ' it and skips the grid fill.
                Throw New Exception(m_oStdAutoId.ErrDescription)
            End If

            ' The ids are passed in the order rtf id, then standard id. A False result aborts
            ' before any row is shown.
            If Not m_oStdAutoId.GetMaxNumFromFldValue(m_oId, CInt(m_sRtfId), CInt(m_sStdId)) Then
                Throw New Exception(m_oStdAutoId.ErrDescription)
            End If

            ' If there is no IdRecs collection, or it is empty, the grid gets no rows.
            If Not m_oId.IdRecs Is Nothing AndAlso m_oId.IdRecs.Count > 0 Then
                Dim Cnt As Integer = m_oId.IdRecs.Count
                grd.RowCount = Cnt
                For I As Integer = 0 To Cnt - 1
                    Dim oRec As CESType_IdRec = m_oId.IdRecs.Item(I)
                    ' The cells match the column order: prefix, max number text, next id. For
                    ' example, Prefix "A", NextNumTxt "0005" and Postfix "-X" give a next id of
                    ' "A0005-X".
                    grd.SetRow(I, oRec.Prefix, oRec.MaxNumTxt, oRec.Prefix & (oRec.NextNumTxt & oRec.Postfix))
                Next
            End If

        Catch e As Exception
            EchoError(-1, e.Message, e.Source, True, 0)
        End Try
    End Sub

    Private Sub InitGrd()
        With grd
            ' Existing columns are cleared first, so the three added below are the grid's only
            ' columns.
            .ClearCols()
            .AddCol(LoadResString(FILE_STD_ID, "标识"), 150, MyGrid.CESEnum_GridColEditStyle.eStyleGeneral, MyGrid.CESEnum_GridColDataType.eColIsString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(LoadResString(FILE_MAX_ID, "最大标识"), 150, MyGrid.CESEnum_GridColEditStyle.eStyleGeneral, MyGrid.CESEnum_GridColDataType.eColIsString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(LoadResString(FILE_NEXT_ID, "下一标识"), 150, MyGrid.CESEnum_GridColEditStyle.eStyleGeneral, MyGrid.CESEnum_GridColDataType.eColIsString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        End With
    End Sub
End Class
