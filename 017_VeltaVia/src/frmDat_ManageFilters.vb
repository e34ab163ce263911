' Shows the current user's saved data filters for a data type, filter type and tId, and hands one
' back to the caller. ShowAndReturn stores these criteria and opens the form modally. The Load
' handler then builds the grid columns and fills the rows from the repository. Each button handler
' either sets m_oDataFilter and closes with OK, or changes stored filters and reloads the grid.
' m_oDataFilter is both the result given to the caller and the filter whose DfId InitGrdData
' reselects after a reload.
Option Compare Text

Partial Public Class frmDat_ManageFilters
    Private m_iTp As CesEnum_FilterType
    Private m_sRtId As String
    Private m_iTId As Integer
    Private m_oDataFilter As New CESType_DataFilter
    Private m_oDataFilters As ESDataFilters
    Private m_oRepo As New cDataFilterRepo

    Public Sub New()
        InitializeComponent()
        m_oDataFilters = New ESDataFilters
        ' The repository is connected once here, and every later GetAll and DeleteFilters call
        ' uses this connection.
        m_oRepo.Connect(g_newConnState, "", "")
    End Sub

    '******************************************
    '功能：显示选择窗体，并返回用户所选筛选方案
    '参数：rtId 数据类型标识，可以为空。
    '      tp 筛选方案类型
    '      dataFilter 返回用户所选筛选方案
    '返回：对话框结果
    Public Function ShowAndReturn(rtId As String,
                                  tp As CesEnum_FilterType,
                                  tId As Integer,
                                  ByRef dataFilter As CESType_DataFilter) As Windows.Forms.DialogResult
        ' These must be set before ShowDialog, because Load runs InitGrdData, which reads them to
        ' query the repository.
        m_iTp = tp
        m_sRtId = rtId
        m_iTId = tId

        Dim rs As Windows.Forms.DialogResult = ShowDialog()
        ' On Cancel or any other close, the caller's dataFilter is left as it was.
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            dataFilter = m_oDataFilter
        End If

        Return rs
    End Function

    ' 功能: 另存为方案
    Private Sub btnSaveAs_Click(sender As Object, e As EventArgs) Handles btnSaveAs.Click
        If grd.RowCount = 0 Then
            Return
        End If

        If grd.CurrentRow Is Nothing Then
            Return
        End If

        ' The current row's column 1 holds the FilterName written by SetRow, and that text is the
        ' lookup key into m_oDataFilters.
        m_oDataFilter = m_oDataFilters.Item(grd.Text(1))
        With m_oDataFilter
            ' Blanking DfId and FilterName strips the source filter's identity from what
            ' SaveFilter receives; if SaveFilter returns False the grid is not reloaded.
            .DfId = 0
            .FilterName = ""
        End With

        If Not SaveFilter(m_oDataFilter) Then
            Return
        End If

        Call InitGrdData()
    End Sub

    Private Sub InitGrdData()
        On Error GoTo errH

        ' Emptying the grid first means a failed query leaves no stale rows.
        grd.RowCount = 0
        m_oDataFilters = m_oRepo.GetAll(goUser.Id, m_sRtId, m_iTp, 0, m_iTId, True, 0)
        ' Nothing signals a repository failure, so its error is raised into errH and shown.
        If m_oDataFilters Is Nothing Then Call Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)

        Dim iCCnt As Integer = m_oDataFilters.Count

        grd.RowCount = iCCnt
        Dim i As Integer
        Dim iFt As CESType_DataFilter

        For i = 0 To iCCnt - 1
            iFt = m_oDataFilters.Item(i)
            With iFt
                grd.SetRow(i, False, .FilterName, .FilterDesc, .DfId)
                ' The row matching the held filter's DfId becomes current, so the selection
                ' survives a reload.
                If m_oDataFilter.DfId = .DfId Then
                    grd.CurrentCell = grd.Rows(i).Cells(1)
                End If
            End With
        Next
        grd.AutoResizeColumn(1)
        Return
errH:
        EchoError(Err.Number, Err.Description, "", True, 0)
    End Sub

    Private Sub InitGrdHead()
        With grd
            .ClearCols()
            .AddCol(LoadResString(27535), 250, MyGrid.CESEnum_GridColEditStyle.eStyleGeneral, MyGrid.CESEnum_GridColDataType.eColIsString, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
            .AddCol(LoadResString(27536), 400, MyGrid.CESEnum_GridColEditStyle.eStyleGeneral, MyGrid.CESEnum_GridColDataType.eColIsString, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
            ' This zero-width column receives DfId from SetRow, and btnDel reads it back as column
            ' 3.
            .AddCol("", 0, MyGrid.CESEnum_GridColEditStyle.eStyleGeneral, MyGrid.CESEnum_GridColDataType.eColIsString, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
        End With

        Call InitGrdData()
    End Sub

    Private Sub frmDatManageFilters_Load(sender As Object, e As EventArgs) Handles Me.Load
        Call Me.InitGrdHead()
    End Sub

    Private Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        ' New hands back an empty filter with DfId 0 and closes with OK, without touching the
        ' repository.
        With m_oDataFilter
            .DataFilter = ""
            .DfId = 0
            .FilterDesc = ""
            .FilterName = ""
            .DataType = 0
        End With
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        If grd.RowCount = 0 Then
            Return
        End If

        If grd.CurrentRow Is Nothing Then
            Return
        End If

        m_oDataFilter = m_oDataFilters.Item(grd.Text(1))
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnDel_Click(sender As Object, e As EventArgs) Handles btnDel.Click
        Dim iIdxL As Integer
        Dim iIdxU As Integer

        Dim objStr As String = ""

        iIdxU = grd.RowCount
        If iIdxU <= 0 Then
            Return
        End If

        iIdxL = 0
        On Error GoTo errH
        ' Each checked row adds its DfId to a "." separated list; the scan runs from the last row
        ' up to row 0.
        For i As Integer = iIdxU - 1 To 0 Step -1
            If grd.Checked(i) Then
                iIdxL = iIdxL + 1
                Call AppItemToList(grd.Text(i, 3), objStr, ".", False)
            End If
        Next i

        ' With no row checked, the user is told so and focus returns to the grid.
        If objStr = "" Then
            Call EchoMsg(LoadResString(27534))
            grd.Select()
            Return
        End If

        ' Deletion runs only after the user answers Yes. A failed delete raises into errH, so the
        ' grid is then not reloaded.
        If (EchoMsg(LoadResString("21551", ""), QuestionStyle)).Equals(System.Windows.Forms.DialogResult.Yes) Then
            If Not m_oRepo.DeleteFilters(objStr) Then
                Call Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
            End If
            Call InitGrdData()
        End If

        Return
errH:
        EchoError(Err.Number, Err.Description, "", True, 0)


    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
