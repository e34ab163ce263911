' Runs a modal check-in dialog. ShowAndReturn first loads documents into m_oDocs, either from a
' comma-separated id list plus their dependent documents or from a folder and its subfolders, and
' only then shows the form, because Load reads m_oDocs. Load lists, all ticked, only the documents
' checked out by the current user on this computer and IP. OK checks in each ticked row from its
' local path and gathers the ids it could not check in into NotExtDocIds. Option Compare Text
' makes every string comparison here case-insensitive.
Option Compare Text
Imports ESCore3
Imports ESDm
Imports CLDBCommon
Imports ClESRule
Imports Ocx11
Public Class frmDm_CheckIn

    Private m_iType As Integer '0 不包括文件夹  1包括文件夹
    Private m_iDMId As Integer
    Private m_oDocs As DmDocs
    ''' <summary>
    ''' The caller reads this after the dialog closes. It holds a comma-separated list of doc ids
    ''' that were skipped or failed with error 10035.
    ''' </summary>
    Public NotExtDocIds As String = ""
    ''' <summary>
    ''' Rows listed at load, and rows currently ticked. The header and cell click handlers keep the
    ''' second count up to date.
    ''' </summary>
    Private m_iCheckInTotal As Integer
    Private m_iCheckInSel As Integer

    Public Function ShowAndReturn(Optional ByVal type As Integer = 0, Optional ByVal ids As String = "", Optional ByVal dmId As Integer = 0) As DialogResult

        m_iType = type
        m_iDMId = dmId
        m_oDocs = New DmDocs(g_newConnState, "", True)
        If m_iType = 0 Then ''如果不包括文件夹
            Dim aDocIds As String() = ids.Split(","c)
            Dim oDoc As DmDoc
            ' A "-" means the caller already added the child documents, whose ids are negative, so
            ' the dependent lookup is skipped. In both cases each listed id is still fetched and
            ' added below.
            If Not ids.Contains("-") Then '''上层调用时，ids已包含子文档id,子文档的id为负数
                m_oDocs.filters.Add(CESENUM_DMDOCS_FILTER.kFilterDocIdGetDependDocs, ids)
                If Not m_oDocs.GetAll(True) Then
                    EchoError(m_oDocs)
                End If
            End If
            For i = 0 To UBound(aDocIds)
                oDoc = New DmDoc(g_newConnState, "")
                ' CInt throws on any element that is not an integer, including the empty element
                ' produced by an empty ids.
                If Not oDoc.GetOne(CInt(aDocIds(i)), True) Then
                    EchoError(oDoc)
                Else
                    m_oDocs.Add(oDoc)

                End If


            Next

        ElseIf m_iType = 1 Then '''''如果包括子文件夹
            ' In folder mode, ids holds a single folder id.
            If Not m_oDocs.GetAllInFolderIncludeSubDir(CInt(ids), True) Then
                EchoError(m_oDocs)
            End If
        End If

        Dim dRe As DialogResult = Me.ShowDialog
        If dRe = Windows.Forms.DialogResult.OK Then

        End If
        Return dRe
    End Function
    Private Sub frmDm_CheckIn_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oDoc As DmDoc
        Dim oDm As DmRepository
        If m_iDMId <> 0 Then

            oDm = New DmRepository(g_newConnState, "")
            If Not oDm.GetOne(m_iDMId) Then
                EchoError(oDm)
            Else

                txtDmName.Text = oDm.name
            End If
            oDm = Nothing
        End If


        InitGrid()
        For i = 0 To m_oDocs.Count - 1
            oDoc = m_oDocs.Item(i)
            ' And evaluates all four conditions. The name and IP comparisons ignore case because
            ' of Option Compare Text.
            If oDoc.state = CESENUM_DMDOC_STATE.kDmDocStateCheckedout And oDoc.checkoutById = g_newConnState.loginInfo.userId And oDoc.CheckOutComputerName = g_newConnState.clientInfo.computerName And oDoc.CheckOutComputerIp = g_newConnState.clientInfo.ip Then
                ' The columns are the tick, the display path and the docId. btnOk_Click reads the
                ' docId from column 2 to find the document again.
                grdCheckInDocs.Rows.Add(True, oDoc.pathName + "/" + oDoc.filenameUser, oDoc.docId)
            End If
        Next

        ' Every row is added ticked, so the selected count starts equal to the total.
        m_iCheckInTotal = grdCheckInDocs.Rows.Count
        m_iCheckInSel = grdCheckInDocs.Rows.Count

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        If Not ValidMessage() Then
            Exit Sub
        End If

        Try
            Dim oDoc As DmDoc

            For i As Integer = 0 To grdCheckInDocs.Rows.Count - 1

                If grdCheckInDocs.Checked(i) Then
                    oDoc = m_oDocs.FindByKey(CInt(grdCheckInDocs.Text(i, 2)), -1)
                    If oDoc Is Nothing Then Continue For

                    ' With no local file there is nothing to upload, so the doc id is recorded as
                    ' not checked in.
                    If oDoc.localPath = "" Then
                        EchoMsg(ResourceControl.LoadResString("jdoe", 10018))
                        NotExtDocIds = NotExtDocIds & oDoc.docId & ","
                    Else
                        If Not oDoc.CheckIn(oDoc.localPath, chkKeepCheckedOut.Checked, txtCheckInMessage.Text, "", "", CesEnum_DocMatch.EveryDocHasOneRc) Then
                            ' Error 10061 stops the whole loop. The dialog stays open, later rows
                            ' are not processed, and NotExtDocIds keeps its trailing comma.
                            If oDoc.ErrNumber = 10061 Then EchoError(oDoc) : Return
                            If oDoc.ErrNumber = 10035 Then NotExtDocIds = NotExtDocIds & oDoc.docId & ","
                            EchoError(oDoc)
                        Else
                            ' The document is reloaded so that m_oDocs reflects its state after
                            ' check-in.
                            If Not oDoc.GetOne(oDoc.docId, False) Then EchoError(oDoc)
                        End If
                    End If
                End If
            Next

            If Not NotExtDocIds = "" Then
                ' This drops the final separator, for example "12,15," becomes "12,15".
                If NotExtDocIds.EndsWith(",") Then NotExtDocIds = NotExtDocIds.Substring(0, NotExtDocIds.Length - 1)
            End If
            Me.DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub

    Private Sub grdCheckInDocs_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdCheckInDocs.CellContentClick
        Try
            If e.ColumnIndex <> 0 Then Return
            ' EditedFormattedValue gives the tick state after this click, so ticking adds one and
            ' unticking subtracts one.
            If CBool(grdCheckInDocs.EditedFormattedValue(e.RowIndex, e.ColumnIndex)) Then
                m_iCheckInSel = m_iCheckInSel + 1
            Else
                m_iCheckInSel = m_iCheckInSel - 1
            End If
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Private Sub grdCheckInDocs_CheckBoxHeaderClicked(ByVal sender As Object, ByVal e As Ocx11.DataGridViewCheckBoxHeaderEventArgs) Handles grdCheckInDocs.CheckBoxHeaderClicked

        ' The header checkbox sets every row at once, so the count jumps to the total or to zero.
        If e.CheckState Then
            m_iCheckInSel = m_iCheckInTotal
        Else
            m_iCheckInSel = 0
        End If


    End Sub

    Private Sub InitGrid()
        grdCheckInDocs.ClearCols()
        grdCheckInDocs.AddCol(ResourceControl.LoadResString(ResIdDmCommon.resDMC, 51), 435, MyGrid.CESEnum_GridColEditStyle.EDITSTYLE_NONE, MyGrid.CESEnum_GridColDataType.DATATYPE_STRING, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        ' The docId column has width 0, so it stays out of sight but holds the key that
        ' btnOk_Click uses.
        grdCheckInDocs.AddCol("docId", 0, MyGrid.CESEnum_GridColEditStyle.EDITSTYLE_NONE, MyGrid.CESEnum_GridColDataType.DATATYPE_STRING, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)

    End Sub

    Private Function ValidMessage() As Boolean

        ' The message may be at most 499 characters. ErrorControl builds the warning text with 500
        ' as its parameter.
        If txtCheckInMessage.Text.Length > 499 Then
            EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString("jdoe", 10008), 500))
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub chkKeepCheckedOut_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles chkKeepCheckedOut.KeyUp
        ' Enter toggles the checkbox, in the same way a click or Space would.
        If e.KeyCode = Keys.Enter Then
            chkKeepCheckedOut.Checked = Not chkKeepCheckedOut.Checked
        End If
    End Sub

    Private Sub txtCheckInMessage_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtCheckInMessage.KeyPress
        ' Once the text reaches 500 characters, every typed key except Backspace is cancelled by
        ' setting its character to zero.
        If txtCheckInMessage.Text.Length > 499 And e.KeyChar <> ChrW(Keys.Back) Then
            e.KeyChar = ChrW(0)
        End If
    End Sub


End Class
