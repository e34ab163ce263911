' A dialog lists the cases related to one document, and lets the user open, unlink, add or view
' the log of those cases. ShowAndReturn stores the document id and name, then the Load handler
' labels the status bar and calls ShowGrid. ShowGrid fetches the cases through cRelaMgr, refills
' the grid and rebuilds m_sRcIds. Every toolbar handler acts on grid rows and then calls ShowGrid
' again so the grid and m_sRcIds stay in step. Option Compare Text makes string comparisons in
' this file case-insensitive.
Option Compare Text

Imports ESCore

Public Class frmDm_DocRelaRepCase


    Private m_iDocId As Int32
    Private m_sDocName As String
    ''' <summary>
    ''' Holds the ids of the cases shown in the grid, each followed by "|" (for example "12|40|");
    ''' it is passed to the add dialog.
    ''' </summary>
    Private m_sRcIds As String = ""

    ''' <summary>
    ''' The values 1 and 5 match the first (Id) and fifth (RtId) of the five columns added in
    ''' InitGrdAuthCols, counting from one.
    ''' </summary>
    Private Enum CESEnum_GrdCols
        RcId = 1
        RtId = 5
    End Enum

    ''' <summary>
    ''' Rebuilds the column set from scratch on each ShowGrid call, so repeated refreshes never
    ''' stack columns.
    ''' </summary>
    Private Sub InitGrdAuthCols()
        Dim _grd As Ocx11.MyGrid

        grd.ClearCols()

        _grd = Me.grd

        With _grd
            ' A width of 0 keeps the case id out of sight while still letting OpenCase,
            ' DeleteRelation and tbLog_Click read it back by index.
            .AddCol("Id", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.Esgcd_ReadOnly, _
                  Ocx11.MyGrid.CESEnum_GridColDataType.Esgdt_String, _
                  DataGridViewContentAlignment.MiddleCenter)

            .AddCol(ResourceControl.LoadResString("RmsApp0010"), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.Esgcd_ReadOnly, _
                  Ocx11.MyGrid.CESEnum_GridColDataType.Esgdt_String, _
                  DataGridViewContentAlignment.MiddleCenter)   '案件类型

            .AddCol(ResourceControl.LoadResString("frmDm_AddRelaRepCase0040"), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.Esgcd_ReadOnly, _
                  Ocx11.MyGrid.CESEnum_GridColDataType.Esgdt_String, _
                  DataGridViewContentAlignment.MiddleCenter)    '案件名称

            .AddCol(ResourceControl.LoadResString("frmDm_AddRelaRepCase0050"), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.Esgcd_ReadOnly, _
                  Ocx11.MyGrid.CESEnum_GridColDataType.Esgdt_String, _
                  DataGridViewContentAlignment.MiddleCenter)   '建立时间

            .AddCol("RtId", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.Esgcd_ReadOnly, _
                  Ocx11.MyGrid.CESEnum_GridColDataType.Esgdt_String, _
                  DataGridViewContentAlignment.MiddleCenter)
        End With

        _grd = Nothing

    End Sub


    Private Sub ShowGrid()


        Try

            InitGrdAuthCols()

            Dim rm As cRelaMgr = New cRelaMgr()
            Dim rcLst As cRepCases = New cRepCases
            Dim rc As cRepCase
            Dim i As Int32

            rm.Connect(g_newConnState)
            rcLst = rm.GetRcForDoc(m_iDocId)

            ' With no cases, the row-dependent buttons are disabled. The add buttons are not part
            ' of SetEnabled, so a first relation can still be added.
            If rcLst Is Nothing Then
                SetEnabled(False)
                Return
            End If

            If rcLst.Count = 0 Then
                SetEnabled(False)
                Return
            End If

            SetEnabled(True)

            ' The id list is rebuilt only when at least one case comes back.
            m_sRcIds = ""

            grd.RowCount = rcLst.Count
            For i = 0 To rcLst.Count - 1
                rc = rcLst.Item(i)


                ' Argument order must follow the column order set in InitGrdAuthCols, or the enum
                ' indexes read the wrong cells.
                grd.SetRow(i, rc.Id, rc.RtName, rc.Desc, rc.FillDate, rc.RtId)

                m_sRcIds &= rc.Id & "|"
            Next
            grd.AutoResizeColumns()

        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try


    End Sub

    ''' <summary>
    ''' Toggles only the buttons that need a selected row: open, delete, log and options.
    ''' </summary>
    Private Sub SetEnabled(value As Boolean)

        tbOpen.Enabled = value
        tbDelete.Enabled = value
        tbLog.Enabled = value
        tbOpt.Enabled = value

    End Sub

    ''' <summary>
    ''' ShowAndReturn has already set m_sDocName and m_iDocId, which this handler and ShowGrid rely
    ''' on.
    ''' </summary>
    Private Sub frmDrm_DocRelaRepCase_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load

        ssrMain.Items("lblRc").Text = ErrorControl.GetErrMsg(ResourceControl.LoadResString("frmDm_DocRelaRepCase0050"), New Object(0) {m_sDocName})  '与案件:<案件名>的关联文档如下：
        ShowGrid()


    End Sub

    Private Sub tbOpen_Click(sender As System.Object, e As System.EventArgs) Handles tbOpen.Click

        OpenCase()

    End Sub

    Private Sub tbDelete_Click(sender As System.Object, e As System.EventArgs) Handles tbDelete.Click

        DeleteRelation()

    End Sub

    ''' <summary>
    ''' Works on the row holding the current cell, not on the selection.
    ''' </summary>
    Private Sub OpenCase()
        Dim aCmgr As cACMgr
        Dim sRcId, sRtId As String

        Try

            If grd.RowCount = 0 Then
                Exit Sub
            End If

            sRcId = String.Empty
            sRtId = String.Empty

            sRcId = grd.Text(grd.CurrentRowIndex, CESEnum_GrdCols.RcId)
            sRtId = grd.Text(grd.CurrentRowIndex, CESEnum_GrdCols.RtId)

            aCmgr = New cACMgr()
            aCmgr.Connect(g_newConnState)

            ' A false result with ErrNumber 0 is treated as a refusal and gets the resource
            ' message; a non-zero ErrNumber shows the manager's own error text.
            If Not aCmgr.OpenAuthForRcIdByUser(sRcId, goUser.Id, sRtId, True) Then
                If aCmgr.ErrNumber <> 0 Then
                    EchoMsg(aCmgr.ErrDescription, True)
                    Exit Sub
                Else
                    EchoMsg(ResourceControl.LoadResString("RmsApp0015"), False)
                    Exit Sub
                End If
            End If

            ' The case is opened only if MarkOpen succeeds.
            If CesControl.MarkOpen(sRcId, "", True, True) Then
                CesControl.OpenCase(sRcId, True)
            End If
            

        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

        Exit Sub

    End Sub

    ''' <summary>
    ''' The grid is reloaded only when the add dialog returns OK.
    ''' </summary>
    Private Sub AddRepcase()

        Dim frm As frmDm_AddRelaRepCase = New frmDm_AddRelaRepCase
        Dim dr As DialogResult
        dr = frm.ShowAndReturn(m_iDocId, m_sDocName, m_sRcIds)

        If dr = DialogResult.OK Then
            ShowGrid()
        End If

    End Sub

    ''' <summary>
    ''' Unlinks every selected row in one DeleteRcForDoc call after a Yes/No confirmation.
    ''' </summary>
    Private Sub DeleteRelation()

        Dim aryRcIds() As String
        Dim rm As cRelaMgr
        Dim sRcId As String
        Dim i As Int32

        Try

            If grd.SelectedRows.Count = 0 Then
                Exit Sub
            End If


            If EchoMsg(ResourceControl.LoadResString("frmDm_DocRelaRepCase0060"), MessageBoxButtons.YesNo, ResourceControl.LoadResString("frmDm_DocRelaRepCase0070")) = DialogResult.No Then    '是否删除关联的案件，删除询问 
                Exit Sub
            End If

            sRcId = ""
            For i = 0 To grd.SelectedRows.Count - 1
                ' AppItemToList gathers the selected case ids into one "|"-delimited string.
                AppItemToList(grd.Text(grd.SelectedRows.Item(i).Index, CESEnum_GrdCols.RcId), sRcId)
            Next

            rm = New cRelaMgr

            rm.Connect(g_newConnState)
            If Not rm.DeleteRcForDoc(m_iDocId, sRcId) Then
                EchoError(rm.ErrNumber, rm.ErrDescription)
                Exit Sub
            End If

            ' Removing the deleted ids from m_sRcIds keeps it correct even if ShowGrid then finds
            ' no cases, because that path leaves m_sRcIds untouched.
            aryRcIds = sRcId.Split("|")
            For i = 0 To UBound(aryRcIds)
                m_sRcIds = RemoveItemFromList(aryRcIds(i), m_sRcIds)
            Next

            ShowGrid()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Sub

    Private Sub tbOpen2_Click(sender As System.Object, e As System.EventArgs) Handles tbOpen2.Click
        OpenCase()

    End Sub

    Private Sub tbDelete2_Click(sender As System.Object, e As System.EventArgs) Handles tbDelete2.Click
        DeleteRelation()

    End Sub

    Private Sub tbAdd2_Click(sender As System.Object, e As System.EventArgs) Handles tbAdd2.Click
        AddRepcase()
    End Sub

    Private Sub tbAdd_Click(sender As System.Object, e As System.EventArgs) Handles tbAdd.Click
        AddRepcase()
    End Sub

    ''' <summary>
    ''' The dialog must be opened through this method rather than Show, so the document id and name
    ''' are set before Load runs.
    ''' </summary>
    Public Overloads Function ShowAndReturn(ByVal docId As Int32, docName As String) As DialogResult
        m_iDocId = docId
        m_sDocName = docName
        ShowDialog()
        Return DialogResult
    End Function

    Private Sub tbLog_Click(sender As Object, e As EventArgs) Handles tbLog.Click
        Dim sRCId As String

        If grd.SelectedRows.Count = 0 Then
            Exit Sub
        End If


        Dim frm As frmDm_RepCaseLog = New frmDm_RepCaseLog

        ' Uses the first selected row, whereas OpenCase uses the current row.
        sRCId = grd.Text(grd.SelectedRows.Item(0).Index, CESEnum_GrdCols.RcId)

        frm.ShowAndReturn(sRCId)
    End Sub
End Class
