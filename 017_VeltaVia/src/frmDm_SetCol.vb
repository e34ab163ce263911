' Lets the current user pick which columns are shown, their order and a sort choice for each. On
' load it restores the saved form layout, builds a three-column grid with a sort drop-down and
' fills it from the user's stored column settings. The up/down buttons move the selected rows, and
' their enabled state follows the selection. OK writes every row back in grid order and saves the
' list; only if that succeeds does it refresh the data object passed to ShowAndReturn and close,
' so the form must be opened through ShowAndReturn.
Option Compare Text
Imports ESCore
Imports ESDm
Imports Ocx11

Partial Public Class frmDm_SetCol
    Inherits BaseDialogForm

    ''' <summary>
    ''' Set by ShowAndReturn and refreshed after a successful save.
    ''' </summary>
    Private m_oUoDmsData As uo_DmsData

#Region "from 描述"
    Private Sub InitGrid()
        Dim aryCboItem As ArrayList
        With grdTb
            .ClearCols()
            ' SaveSetting reads the key from column index 2 and the sort value from index 3, so
            ' these columns must keep this order.
            .AddCol(ResourceControl.LoadResString("1028"), 230, MyGrid.CESEnum_GridColEditStyle.ESEditStyle_Label, MyGrid.CESEnum_GridColDataType.DataType_String, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.NotSortable, False, True, False, "", DataGridViewImageCellLayout.Normal)
            ' Width 0 keeps the key out of view while still holding it for SaveSetting.
            .AddCol("colkey", 0, MyGrid.CESEnum_GridColEditStyle.ESEditStyle_Label, MyGrid.CESEnum_GridColDataType.DataType_String, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString("1029", "True"), 150, MyGrid.CESEnum_GridColEditStyle.ESEditStyle_DropDown, MyGrid.CESEnum_GridColDataType.DataType_String, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.NotSortable, False, True, False, "", DataGridViewImageCellLayout.Normal)

        End With

        aryCboItem = New ArrayList
        ' Value 0 is the blank choice meaning no sort; 1 and 2 are the two sort options, and
        ' SaveSetting stores this value with CInt.
        aryCboItem.Add(New CboItem("", 0))
        aryCboItem.Add(New CboItem(ResourceControl.LoadResString("1030", "True"), 1))
        aryCboItem.Add(New CboItem(ResourceControl.LoadResString("1031", "True"), 2))
        grdTb.SetDropDown(3, aryCboItem)

        ' Rows are filled only after the columns and the drop-down exist.
        SetGrid()
    End Sub

#End Region

#Region " from 事件 "

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click

        If SaveSetting() Then
            ' Runs only when the save succeeded; a failed save leaves the dialog open.
            m_oUoDmsData.RefreshData(True)
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdDown_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDown.Click
        ChangeRow(1)
    End Sub

    Private Sub cmdUp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdUp.Click
        ChangeRow(-1)
    End Sub

#End Region

#Region "Functions"

    Private Sub SetGrid()

        Dim tbs As ESDm.DmColSettings
        Dim tb As ESDm.DmColSetting
        Dim intIdx As Integer

        Try
            tbs = New ESDm.DmColSettings(g_newConnState)
            ' A failed load is turned into an exception so the catch reports it, and the grid gets
            ' no rows.
            If Not tbs.GetAll(g_newConnState.loginInfo.userId) Then
                Throw New Exception(tbs.ErrDescription)
            End If

            With grdTb
                ' Rows are created up front so SetRow can write by index; intIdx supplies the
                ' index that For Each lacks.
                .RowCount = tbs.Count
                intIdx = 0
                For Each tb In tbs.List
                    ' A ShowCol of 1 becomes a checked row; any other value is unchecked.
                    grdTb.SetRow(intIdx,
                                 tb.ShowCol = 1,
                                 tb.ColName,
                                 tb.ColKey,
                                 tb.Sorting)

                    intIdx += 1
                Next ' For Each tb
            End With
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub


    ''' <summary>
    ''' 初始化窗体
    ''' </summary>
    Private Sub frmDm_SelectColumn_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        SettingXmlHelper.LoadFormSettingsXml(Me, "", 0)
        InitGrid()
        ' The buttons' state is only worked out once the grid has rows.
        If grdTb.RowCount > 0 Then SetUpDownEnabled()
    End Sub

    Private Sub frmDm_SetCol_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.FormClosing
        SettingXmlHelper.SaveFormSettingsXml(Me, "", 0)
    End Sub

    ''' <summary>
    ''' Moves the selection one row per step: positive steps go down, negative go up, and zero does
    ''' nothing.
    ''' </summary>
    Private Sub ChangeRow(ByVal step_Renamed As Integer)
        Dim i As Integer

        If step_Renamed > 0 Then
            For i = 1 To step_Renamed
                grdTb.DownRow(-1)
            Next
        Else
            For i = 1 To Math.Abs(step_Renamed)
                grdTb.UpRow(-1)
            Next
        End If
    End Sub

    Private Function SaveSetting() As Boolean

        Try
            Dim newTb As ESDm.DmColSetting
            Dim tbs As ESDm.DmColSettings

            tbs = New ESDm.DmColSettings(g_newConnState)

            With grdTb
                ' The row index becomes the stored position, so the order on screen is the saved
                ' order; for example, the top row is saved with position 0.
                For i As Integer = 0 To .RowCount - 1
                    ' A checked row is stored as 1 and an unchecked row as 0, matching the ShowCol
                    ' = 1 test in SetGrid.
                    newTb = New ESDm.DmColSetting(
                        .Text(i, 2),    'colKey
                        g_newConnState.loginInfo.userId,
                        i,
                        CInt(IIf(.Checked(i), 1, 0)),
                        CInt(.Value(i, 3))    '排序
                        )
                    tbs.Add(newTb)
                Next
            End With

            ' Saves the whole list for the user; on failure the catch shows the error and the
            ' function returns False.
            If Not tbs.Save(g_newConnState.loginInfo.userId) Then
                Throw New Exception(tbs.ErrDescription)
            End If

            Return True
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
        Return False
    End Function

    Private Sub SetUpDownEnabled()
        ' For example, with 5 rows and row 4 selected, Up is enabled and Down is disabled, because
        ' 4 < 4 is false.
        cmdUp.Enabled = grdTb.FristSelectedRowIndex > 0
        cmdDown.Enabled = grdTb.LastSelectedRowIndex < grdTb.RowCount - 1
    End Sub

    ''' <summary>
    ''' Keeps the buttons in step when the selection moves or rows are dragged.
    ''' </summary>
    Private Sub grdTb_CellEnter(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdTb.CellEnter
        SetUpDownEnabled()
    End Sub
    Private Sub grdTb_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles grdTb.DragDrop
        SetUpDownEnabled()
    End Sub

#End Region


    ''' <summary>
    ''' Stores the data object before the modal show so that cmdOk can refresh it.
    ''' </summary>
    Public Function ShowAndReturn(ByRef uoDmsData As uo_DmsData) As DialogResult
        m_oUoDmsData = uoDmsData
        ShowAndReturn = ShowDialog()
    End Function

End Class
