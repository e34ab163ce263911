' Runs the check-out dialog, which copies document-management documents into the configured work
' directory. The caller invokes ShowAndReturn with a mode, an id and optionally a comma-separated
' id list. Load then fills grdDepend: for a single document (mode 0) with the documents it depends
' on, and otherwise with a folder's documents or the listed documents. Clicking OK or
' check-out-and-open first totals the sizes of the checked rows against free disk space, then
' checks out each checked row with a progress bar. NotExtDocIds collects ids whose check-out
' failed with particular error numbers so the caller can read them after the dialog closes.
Option Compare Text

Imports ESDm

Public Class frmDm_DmCheckOut
    Inherits BaseDialogForm

    Private m_iId As Integer
    Private m_iType As Integer      '0-检出文档;1-检出文档夹;2-选中的文档
    ''' <summary>
    ''' Comma-separated document ids; when not empty, CheckOutFolder loads exactly these documents
    ''' instead of the folder's contents.
    ''' </summary>
    Private m_sIds As String
    Private m_oDmDoc As DmDoc   '单个文档对象
    Private m_oDmFolder As DmFolder     '文档夹对象
    Public NotExtDocIds As String = ""
    ''' <summary>
    ''' Documents behind the grid rows in mode 0 (dependencies) and in folder mode without an id
    ''' list.
    ''' </summary>
    Private m_oDmDocs As DmDocs
    '选中的文档列表(对空间不足进行统计)
    Private m_arrDocList As ArrayList
    '是否需要退出标志
    Private m_bFlag As Boolean = False
    ''' <summary>
    ''' Set just before a successful close so FormClosing does not turn the OK result into Cancel.
    ''' </summary>
    Private m_bFlag2 As Boolean = False

    '获得当前文档对象
    Public Function GetDmDoc() As DmDoc
        Try
            Return m_oDmDoc
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing, which is DialogResult.None, when the work directory is missing; the mode
    ''' and ids must be stored before ShowDialog because Load reads them.
    ''' </summary>
    Public Function ShowAndReturn(ByVal type As Integer, ByVal id As Integer, Optional ByVal ids As String = "") As System.Windows.Forms.DialogResult
        Dim dir As String = DMConst.g_oDmsetting.GetWorkDir()
        If Not System.IO.Directory.Exists(dir) Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(537, "工作目录不存在,请设置!"))
            Return Nothing
        End If
        Try
            m_iType = type
            m_iId = id
            m_sIds = ids
            Return Me.ShowDialog()
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Function

    ''' <summary>
    ''' Only a close the user starts while no successful check-out has finished counts as cancel; it
    ''' also raises m_bFlag so a running check-out loop stops at its next row.
    ''' </summary>
    Private Sub frmDm_DmCheckOut_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        '用户自己选择关闭窗体时,设为是
        If e.CloseReason = Windows.Forms.CloseReason.UserClosing And Me.m_bFlag2 = False Then
            m_bFlag = True
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    Private Sub frmDm_DmDocCheckOut_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Columns must exist before CheckOutFolder or CheckOutDoc adds rows.
            Init_grdCols()

            pgbCheckOut.Visible = False
            '检出文档进度条
            btnCheckOutAndOpen.Visible = False

            If m_iType = 1 Or m_iType = 2 Then
                lblDesc.Text = ResourceControl.LoadResString(585, "列出文件夹下可作为依赖文档的文件,选择要更新的文档")
                CheckOutFolder()
            ElseIf m_iType = 0 Then
                ' A failed load of the single document yields Nothing, which converts to False, so
                ' the open-after-check-out button stays hidden.
                If Not CheckOutDoc() Then
                    Return
                End If
                btnCheckOutAndOpen.Visible = True
            End If
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Also serves btnCheckOutAndOpen, which passes its own button as sender; that is why the
    ''' sender is disabled and later compared by name.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        btnOk.Enabled = False
        CType(sender, System.Windows.Forms.Button).Enabled = False
        Dim dir As String = DMConst.g_oDmsetting.GetWorkDir()
        If Not System.IO.Directory.Exists(dir) Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(538, "工作目录不存在,请设置!"))
            btnOk.Enabled = True
            CType(sender, System.Windows.Forms.Button).Enabled = True
            Return
        End If
        Dim i As Integer
        Dim k As Integer
        Dim m As Integer
        Dim n As Integer
        Dim iCount As Integer
        Dim oDriveInfo As System.IO.DriveInfo
        ' Free space is taken from the drive named by the work directory's first character.
        oDriveInfo = New System.IO.DriveInfo(dir.Substring(0, 1))

        Dim flag As Boolean = True
        Try
            '判断可用空间是否足够
            If m_iType = 1 Then
                ' Sizes are summed in three integer parts (G, M, KB) and converted to kilobytes
                ' only in the comparison.
                For i = 0 To Me.grdDepend.Rows.Count - 1
                    If grdDepend.Checked(i) = False Then Continue For
                    Dim oCurrDoc As DmDoc = Nothing
                    For j As Integer = 0 To Me.m_oDmDocs.Count - 1
                        oCurrDoc = m_oDmDocs.Item(j)
                        ' Text(i, 7) reads the docId stored as the last value of each grid row;
                        ' the list is searched linearly for the matching document.
                        If oCurrDoc.docId = CInt(grdDepend.Text(i, 7)) Then
                            Exit For
                        End If
                    Next
                    k = k + oCurrDoc.sizeG
                    n = n + oCurrDoc.sizeM
                    m = m + oCurrDoc.sizeKB
                Next
                ' Total is compared in KB against free bytes divided by 1024; for example 1 G, 2 M
                ' and 3 KB give 1048576 + 2048 + 3 = 1050627 KB.
                If k * 1024 * 1024 + n * 1024 + m > oDriveInfo.TotalFreeSpace / 1024 Then
                    btnOk.Enabled = True
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(618, "磁盘空间不足,请清理后再检出！"))
                    Return
                End If
                pgbCheckOut.Visible = True
                For i = 0 To grdDepend.Rows.Count - 1
                    ' Application.DoEvents below lets the Cancel button or a user close run
                    ' mid-loop; that handler sets m_bFlag and the loop leaves here.
                    If m_bFlag = True Then
                        Return
                    End If
                    If grdDepend.Checked(i) = False Then Continue For
                    '记录新检出的文档数
                    iCount = iCount + 1
                    Dim oCurrDoc As DmDoc = Nothing
                    For j As Integer = 0 To Me.m_oDmDocs.Count - 1
                        oCurrDoc = m_oDmDocs.Item(j)
                        If oCurrDoc.docId = CInt(grdDepend.Text(i, 7)) Then
                            Exit For
                        End If
                    Next
                    If oCurrDoc.CheckOut(DMConst.g_oDmsetting.GetWorkDir) = False Then
                        ' Error 20209 stops the whole batch and keeps the dialog open; error -1
                        ' records the id for the caller; any other error is shown and the loop
                        ' continues.
                        If oCurrDoc.ErrNumber = 20209 Then
                            ErrorControl.EchoError(oCurrDoc)
                            flag = False
                            Exit For
                        ElseIf oCurrDoc.ErrNumber = -1 Then
                            NotExtDocIds &= oCurrDoc.docId & ","
                        Else
                            ErrorControl.EchoError(oCurrDoc)
                        End If
                    End If
                    ' Percentage is based on the row index, including unchecked rows; the third
                    ' row of four gives 3 * 100 / 4 = 75.
                    pgbCheckOut.Value = (i + 1) * 100 / grdDepend.Rows.Count
                    Application.DoEvents()
                Next
                ' Zero checked rows means nothing was attempted, so the dialog stays open with a
                ' message.
                If iCount = 0 Then
                    btnOk.Enabled = True
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(539, "没有可检出的文档!"))
                    Return
                End If
            ElseIf m_iType = 0 Then
                ' Mode 0 counts the main document itself plus every checked dependency row.
                k = k + m_oDmDoc.sizeG
                n = n + m_oDmDoc.sizeM
                m = m + m_oDmDoc.sizeKB
                For i = 0 To grdDepend.Rows.Count - 1
                    If grdDepend.Checked(i) = False Then Continue For
                    ' Dependency rows were added in list order by CheckOutDoc, so the grid row
                    ' index doubles as the index into m_oDmDocs.
                    Dim oCurrDoc As DmDoc = Me.m_oDmDocs.Item(i)
                    k = k + oCurrDoc.sizeG
                    n = n + oCurrDoc.sizeM
                    m = m + oCurrDoc.sizeKB
                Next
                If k * 1024 * 1024 + n * 1024 + m > oDriveInfo.TotalFreeSpace / 1024 Then
                    btnOk.Enabled = True
                    CType(sender, System.Windows.Forms.Button).Enabled = True
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(619, "磁盘空间不足，请清理后再检出！"))
                    Return
                End If
                pgbCheckOut.Visible = True
                ' The main document is checked out before its dependencies; error 20209 jumps to
                ' OP, skipping the dependency loop and the id trimming, and leaves the dialog
                ' open.
                If m_oDmDoc.CheckOut(DMConst.g_oDmsetting.GetWorkDir) = False Then
                    If m_oDmDoc.ErrNumber = 20210 Then
                        NotExtDocIds &= m_oDmDoc.docId & ","
                    ElseIf m_oDmDoc.ErrNumber = 20209 Then
                        ErrorControl.EchoError(m_oDmDoc)
                        flag = False
                        GoTo OP
                    Else
                        ErrorControl.EchoError(m_oDmDoc)
                    End If
                End If
                For i = 0 To Me.grdDepend.Rows.Count - 1
                    If m_bFlag = True Then
                        Return
                    End If
                    If grdDepend.Checked(i) = False Then Continue For
                    If Me.m_oDmDocs.Item(i).CheckOut(DMConst.g_oDmsetting.GetWorkDir) = False Then
                        ErrorControl.EchoError(Me.m_oDmDocs.Item(i))
                    End If
                    pgbCheckOut.Value = (i + 1) * 100 / grdDepend.Rows.Count
                    Application.DoEvents()
                Next
                ' Only the check-out-and-open button opens the main document after all check-outs.
                If CType(sender, System.Windows.Forms.Button).Name = Me.btnCheckOutAndOpen.Name Then
                    DocOpen(m_iId)
                End If
            ElseIf m_iType = 2 Then
                For i = 0 To grdDepend.Rows.Count - 1
                    If grdDepend.Checked(i) = False Then Continue For
                    ' m_arrDocList holds one entry per grid row in the same order, so the row
                    ' index selects the document directly.
                    Dim oCurrDoc As DmDoc = m_arrDocList(i)
                    k = k + oCurrDoc.sizeG
                    n = n + oCurrDoc.sizeM
                    m = m + oCurrDoc.sizeKB
                Next
                If k * 1024 * 1024 + n * 1024 + m > oDriveInfo.TotalFreeSpace / 1024 Then
                    btnOk.Enabled = True
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(620, "磁盘空间不足，请清理后再检出！"))
                    Return
                End If
                pgbCheckOut.Visible = True
                For i = 0 To grdDepend.Rows.Count - 1
                    If m_bFlag = True Then
                        Return
                    End If
                    If grdDepend.Checked(i) = False Then Continue For
                    '记录新检出的文档数
                    iCount = iCount + 1
                    If Not m_arrDocList(i).CheckOut(DMConst.g_oDmsetting.GetWorkDir) Then
                        If m_arrDocList(i).ErrNumber = 20209 Then
                            ErrorControl.EchoError(m_arrDocList(i))
                            flag = False
                            Exit For
                        ElseIf m_arrDocList(i).ErrNumber = 20210 Then
                            NotExtDocIds &= m_arrDocList(i).docId & ","
                        Else
                            ErrorControl.EchoError(m_arrDocList(i))
                        End If
                    End If
                    pgbCheckOut.Value = (i + 1) * 100 / grdDepend.Rows.Count
                    Application.DoEvents()
                Next
                If iCount = 0 Then
                    btnOk.Enabled = True
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(586, "没有可检出的文档!"))
                    Return
                End If
            End If
            ' Removes the trailing separator, turning "12,15," into "12,15".
            If NotExtDocIds <> "" Then
                If NotExtDocIds.EndsWith(",") Then
                    NotExtDocIds = NotExtDocIds.Substring(0, NotExtDocIds.Length - 1)
                End If
            End If
OP:
            ' Any 20209 failure leaves the dialog open for another try; otherwise m_bFlag2 is set
            ' before Close so FormClosing keeps the OK result.
            If flag = False Then
                btnOk.Enabled = True
            Else
                btnOk.Enabled = True
                m_bFlag2 = True
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            btnOk.Enabled = True
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' m_bFlag makes any check-out loop still running under DoEvents return at its next row.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        '记录选中用户选择退出操作
        m_bFlag = True
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    '检出文档
    Private Function CheckOutDoc() As Boolean
        ' Loads the document, then lists every document it depends on as an optional row; the
        ' Boolean result tells Load whether to show the open-after-check-out button.
        Me.Text = ResourceControl.LoadResString(587, "检出文档")
        m_oDmDoc = New DmDoc(g_newConnState, "")
        If Not m_oDmDoc.GetOne(m_iId, False) Then
            ErrorControl.EchoError(m_oDmDoc)
            Me.Close()
            ' Nothing converts to False for this Boolean function.
            Return Nothing
        End If
        txtSource.Text = m_oDmDoc.pathName & "\" & m_oDmDoc.docName
        ' Target path is work directory, then the document's stored path, then the user file name.
        txtTarget.Text = DMConst.g_oDmsetting.GetWorkDir() & "\" & m_oDmDoc.pathName & "\" & m_oDmDoc.filenameUser
        m_oDmDocs = New DmDocs(g_newConnState, "", True)
        If Not m_oDmDocs.GetAllBeDepended(m_iId, False) Then
            ErrorControl.EchoError(m_oDmDocs)
            Return Nothing
        End If
        For Each oDmDoc As DmDoc In m_oDmDocs.List
            AddDependDocRow(oDmDoc)
        Next
        Return True
    End Function
    '检出文档夹(不包含子文档夹里面的文件)
    Private Sub CheckOutFolder()
        ' Shared by modes 1 and 2; with no id list it lists the folder's documents in
        ' check-out-ready state, otherwise the listed documents.
        Me.Text = ResourceControl.LoadResString(588, "检出文档夹")
        grpDepend.Text = ResourceControl.LoadResString(590, "将检出的文档:")
        ' An id of 0 skips the folder lookup, leaving the source and target boxes unchanged.
        If m_iId <> 0 Then
            m_oDmFolder = New DmFolder(g_newConnState, "")
            If Not m_oDmFolder.GetOne(m_iId, CESENUM_DMFOLDER_FILTER.enumAll) Then
                ErrorControl.EchoError(m_oDmFolder)
                Return
            End If
            txtSource.Text = m_oDmFolder.pathName
            txtTarget.Text = DMConst.g_oDmsetting.GetWorkDir() & "\" & m_oDmFolder.pathName
        End If

        If m_sIds = "" Then
            m_oDmDocs = New DmDocs(g_newConnState, "", True)
            If Not m_oDmDocs.GetAllInFolderIncludeSubDir(m_iId, False) Then
                ErrorControl.EchoError(m_oDmDocs)
                Return
            End If
            ' Walks backwards so Remove(j) does not shift entries that are still to be visited.
            For j As Integer = m_oDmDocs.Count - 1 To 0 Step -1
                Dim oDoc As DmDoc = m_oDmDocs.Item(j)
                '将已检出的文档移除，只显示未检出的文档
                If oDoc.state <> CESEnum_DMDOC_STATE.enumNormal Then
                    m_oDmDocs.Remove(j)
                    Continue For
                End If
            Next

            ' An empty result shows a message and closes the dialog.
            If m_oDmDocs.List.Count = 0 Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(540, "该文档夹下没有文档!"))
                Me.Close()
            End If
            For Each oDoc As DmDoc In m_oDmDocs.List
                If oDoc.state <> CESEnum_DMDOC_STATE.enumNormal Then
                    Continue For
                End If
                AddDocRow(oDoc)
            Next
        Else
            Me.Text = ResourceControl.LoadResString(591, "检出文档")
            Me.m_arrDocList = New ArrayList
            ' Ids that fail to load are reported and skipped; documents not in the normal state
            ' are skipped silently.
            Dim arrDocIds() As String = m_sIds.Split(",")
            For i As Integer = 0 To UBound(arrDocIds)
                Dim oDoc As New DmDoc(g_newConnState, "")
                If Not oDoc.GetOne(CInt((arrDocIds(i))), False) Then
                    ErrorControl.EchoError(oDoc)
                    Continue For
                End If
                If oDoc.state <> CESEnum_DMDOC_STATE.enumNormal Then
                    Continue For
                End If
                Me.m_arrDocList.Add(oDoc)
            Next
            ' Closes the dialog when none of the listed documents can be checked out.
            If m_arrDocList.Count = 0 Then
                Me.Close()
            End If
            For Each oDoc As DmDoc In Me.m_arrDocList
                AddDocRow(oDoc)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Seven columns are added; the last, DocId, has width 0 so it holds the id without being
    ''' visible.
    ''' </summary>
    Private Sub Init_grdCols()
        '初始化网格
        grdDepend.ClearCols()
        grdDepend.AddCol(ResourceControl.LoadResString(333, "文档名称"), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.enumText, Ocx11.MyGrid.CESEnum_GridColDataType.enumString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        grdDepend.AddCol(ResourceControl.LoadResString(429, "文件名称"), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.enumText, Ocx11.MyGrid.CESEnum_GridColDataType.enumString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        grdDepend.AddCol(ResourceControl.LoadResString(140, "文件类型"), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.enumText, Ocx11.MyGrid.CESEnum_GridColDataType.enumString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        grdDepend.AddCol(ResourceControl.LoadResString(335, "当前版本"), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.enumText, Ocx11.MyGrid.CESEnum_GridColDataType.enumString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        grdDepend.AddCol(ResourceControl.LoadResString(160, "状态"), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.enumText, Ocx11.MyGrid.CESEnum_GridColDataType.enumString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        grdDepend.AddCol(ResourceControl.LoadResString(447, "更新时间"), 120, Ocx11.MyGrid.CESEnum_GridColEditStyle.enumText, Ocx11.MyGrid.CESEnum_GridColDataType.enumString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        grdDepend.AddCol("DocId", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.enumText, Ocx11.MyGrid.CESEnum_GridColDataType.enumString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
    End Sub

    '添加文档网格的行
    Private Sub AddDocRow(ByRef oDoc As DmDoc)
        ' The first value sets the check box (checked only for documents in the normal state); the
        ' name is shown relative to the source folder, so "A\B" as source and "A\B\C\d" as full
        ' name gives "C\d".
        grdDepend.Rows.Add(oDoc.state = CESEnum_DMDOC_STATE.enumNormal, _
                           (oDoc.pathName & "\" & oDoc.docName).Substring(txtSource.Text.Length + 1), _
                           oDoc.filenameUser, _
                           DMConst.cstCaxDocType2(oDoc.caxDocType), _
                           oDoc.version, _
                           GetDocState(oDoc), _
                           oDoc.lastOperateTime, _
                           oDoc.docId)
        ' Documents already checked out stay visible but their rows cannot be edited.
        If oDoc.state = CESEnum_DMDOC_STATE.enumCheckOut Then
            grdDepend.Rows(grdDepend.Rows.Count - 1).ReadOnly = True
        End If
    End Sub

    '添加依赖文档网格的行
    Private Sub AddDependDocRow(ByRef oDoc As DmDoc)
        ' Same layout as AddDocRow except that the full path plus name is shown, because
        ' dependencies need not lie under one folder.
        grdDepend.Rows.Add(oDoc.state = CESEnum_DMDOC_STATE.enumNormal, _
                           oDoc.pathName & "\" & oDoc.docName, _
                           oDoc.filenameUser, _
                           DMConst.cstCaxDocType2(oDoc.caxDocType), _
                           oDoc.version, _
                           GetDocState(oDoc), _
                           oDoc.lastOperateTime, _
                           oDoc.docId)
        If oDoc.state = CESEnum_DMDOC_STATE.enumCheckOut Then
            grdDepend.Rows(grdDepend.Rows.Count - 1).ReadOnly = True
        End If
    End Sub

    '打开文档
    Private Sub DocOpen(ByVal docId As Integer)
        Try
            ' An error is shown only when opening fails and the controller reports a nonzero error
            ' number.
            If Not modDM.g_oDmController.OpenDoc(docId, Nothing) AndAlso modDM.g_oDmController.Err.ErrNumber <> 0 Then
                ErrorControl.EchoError(modDM.g_oDmController.Err)
            End If
        Catch ex As Exception
            ErrorControl.EchoError(ex, -1, "", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards its own sender so btnOk_Click can tell that the document should be opened after
    ''' check-out.
    ''' </summary>
    Private Sub btnCheckOutAndOpen_Click(sender As System.Object, e As System.EventArgs) Handles btnCheckOutAndOpen.Click
        btnOk_Click(sender, e)
    End Sub
End Class
