' Shows, for one case file ("Rc") or one document ("Doc"), the list of documents linked to it, and
' lets the user add, remove, open and view the log of those links. For documents, it also lets the
' user set and cancel dependency relations. ShowAndReturn stores the target id, name and type in
' the form fields; the Load handler then calls RefreshToolbar and then ShowGrid, which fills the
' grid through SetData. Every change goes through a new cRelaMgr and is followed by a full
' ShowGrid reload. CanSetDependRela and HasDependCircle refuse any dependency that would close a
' loop. Option Compare Text makes every string test below case-insensitive, so a type of "rc" is
' also treated as a case file.
Option Compare Text

Imports ESCLDBCommon
Imports ESCLDBCommonSvr
Imports ESDm
Imports ESCBO

Public Class frmDm_RelationDoc


    ''' <summary>
    ''' Column indexes used to read the flag, id and name of a grid row. The flag text is "", "依赖"
    ''' or "被依赖", and it drives which buttons are enabled and which rows each action accepts.
    ''' </summary>
    Private Enum CESEnum_DocCols
        Flag = 1
        Id = 2
        Name = 3
    End Enum

    Public Enum CESEnum_RelaDocType
        Rc = 1
        Doc = 2
    End Enum

    ''' <summary>
    ''' These three fields are declared Shadows, so they hide any base-class members with the same
    ''' names. m_sType holds "Rc" or "Doc" and selects the branch in nearly every method below.
    ''' </summary>
    Private Shadows m_sId As String
    Private Shadows m_sName As String
    Private Shadows m_sType As String

    ''' <summary>
    ''' Set only by RefreshToolbar. While it is True, grd_SelectionChanged returns at once, so the
    ''' buttons that RefreshToolbar disabled stay disabled.
    ''' </summary>
    Private m_bRcLocked As Boolean = False ' 案卷是否锁定

    Private m_iDMType As DMTvType = DMTvType.None

    Private m_iFolderType As DMTvType = DMTvType.None
    Private m_oCaller As ICAXCallerForExcel
    Private m_oDocs As DmDocs
    ''' <summary>
    ''' Ids of every listed document, each followed by a comma (for example "12,15,"). ShowGrid
    ''' resets it and SetData appends to it. btnAddDoc_Click uses it to reject links that already
    ''' exist.
    ''' </summary>
    Private m_sRelaDocIds As String = ""
    ''' <summary>
    ''' When False, the set/cancel dependency buttons are hidden, and the flag is also passed on to
    ''' the selection form.
    ''' </summary>
    Private m_bSelectDocRelaType As Boolean = True

    ''' <summary>
    ''' Rebuilds the grid from the database. For a case file it loads only the plain links. For a
    ''' document it appends three batches in order: plain links (flag ""), "被依赖" rows, and "依赖"
    ''' rows. The same DmDocs object is reloaded for each batch before SetData copies it into the
    ''' grid. If any load fails, the message is shown and the method returns, leaving only the rows
    ''' loaded so far and skipping the column resize and the search box binding.
    ''' </summary>
    Private Sub ShowGrid()
        m_sRelaDocIds = ""
        With grd
            .ClearCols()
            .AddCol("")
            ' Second column is created with width 0.
            .AddCol("", 0)

            .AddCol(ResourceControl.LoadResString(StringTable.IDS_文件名称))
            .AddCol(ResourceControl.LoadResString(StringTable.IDS_来源))
            .AddCol(ResourceControl.LoadResString(StringTable.IDS_操作者))
            .AddCol(ResourceControl.LoadResString(StringTable.IDS_版本))
            .AddCol(ResourceControl.LoadResString(StringTable.IDS_操作状态))
            .AddCol(ResourceControl.LoadResString(StringTable.IDS_操作时间))
            .AddCol(ResourceControl.LoadResString(StringTable.IDS_路径名称))
            .RowCount = 0
        End With

        m_oDocs = New ESDm.DmDocs(g_newConnState, "", True)
        If m_sType = "Rc" Then
            If m_oDocs.GetAllLinkToRc(m_sId, False) = False Then
                ErrorControl.EchoMsg(m_oDocs.ErrDescription)
                Return
            End If
            SetData(m_oDocs, "")

        Else
            If m_oDocs.GetAllBeLinked(CInt(m_sId), False) = False Then
                ErrorControl.EchoMsg(m_oDocs.ErrDescription)
                Return
            End If
            SetData(m_oDocs, "")

            '获取被依赖
            If m_oDocs.GetAllBeDepended(CInt(m_sId), False) = False Then
                ErrorControl.EchoMsg(m_oDocs.ErrDescription)
                Return
            End If
            SetData(m_oDocs, "被依赖")

            '获取依赖
            If m_oDocs.GetAllDepend(CInt(m_sId), False) = False Then
                ErrorControl.EchoMsg(m_oDocs.ErrDescription)
                Return
            End If
            SetData(m_oDocs, "依赖")
        End If
        grd.AutoResizeColumns()
        Me.SearchBox.Grid = grd

    End Sub


    ''' <summary>
    ''' Appends one grid row per document, tagged with flag, and records each id in m_sRelaDocIds.
    ''' The state column stays empty unless state is 1. In that case it reads "借阅中" when the current
    ''' login user holds the checkout, and "借出中" when someone else does.
    ''' </summary>
    Private Sub SetData(ByVal oDocs As DmDocs, ByVal flag As String)
        Dim i As Integer
        Dim oDoc As ESDm.DmDoc
        Dim sState As String = ""
        Dim sTemp As String = ""
        For i = 0 To oDocs.Count - 1
            sState = ""
            oDoc = oDocs.Item(i)
            grd.RowCount += 1

            If oDoc.state = 1 Then
                If oDoc.checkoutById = g_newConnState.loginInfo.userId Then
                    sState = ResourceControl.LoadResString(StringTable.IDS_借阅中)
                Else
                    sState = ResourceControl.LoadResString(StringTable.IDS_借出中)
                End If
            End If

            ' sTemp is never assigned, so the operator column is always filled with an empty
            ' string.
            grd.SetRow(grd.RowCount - 1, flag, oDoc.docId, oDoc.docName, oDoc.filenameUser, sTemp, oDoc.revision, sState, oDoc.lastOperateTime, oDoc.pathName)
            ' Re-evaluates the button states for the grid's current row after each row is added.
            Me.grd_SelectionChanged(Nothing, Nothing)
            m_sRelaDocIds = m_sRelaDocIds & oDoc.docId & ","

        Next

    End Sub

    ''' <summary>
    ''' RefreshToolbar must run before ShowGrid: it sets m_bRcLocked before SetData triggers
    ''' grd_SelectionChanged, which would otherwise re-enable buttons on a locked case file.
    ''' </summary>
    Private Sub frmDrm_RelaDoc_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If m_sType = "Rc" Then
            lblDoc.Text = ErrorControl.GetErrMsg(ResourceControl.LoadResString(StringTable.IDS_窗体标题文件), m_sName)
        Else
            lblDoc.Text = ErrorControl.GetErrMsg(ResourceControl.LoadResString(StringTable.IDS_窗体标题文档), m_sName)
        End If
        RefreshToolbar()

        ShowGrid()

    End Sub

    '根据权限刷新用户的工具条
    Private Sub RefreshToolbar()
        Dim oRepCase As cRepCase

        If m_sType = "Rc" Then
            Dim oRepCaseRepo As New cRepCaseRepo

            '打开案卷库，取出案卷
            oRepCaseRepo.Connect(g_newConnState)
            oRepCase = oRepCaseRepo.GetOne(m_sId)
            m_bRcLocked = oRepCase.Locked
            If oRepCase.Locked Then
                btnAddDoc.Enabled = False
                btnDelRela.Enabled = False
                btnOperate.Enabled = False
            End If
        End If
    End Sub

    '////////////////////////////////////////////////////////////////////
    '函数名：ShowAndReturn
    '功能：显示文件
    '///////////////////////////////////////////////////////////////////
    Public Shadows Function ShowAndReturn(ByVal id As String, ByVal name As String, ByRef caller As ICAXCallerForExcel, Optional ByVal typeVisible As Boolean = True) As DialogResult
        ' This overload always opens the form for a document, and shows it through the base
        ' class's ShowAndReturn. Afterwards, if the form holds a caller object (it is passed ByRef
        ' to the selection form in btnAddDoc_Click), that object is handed back through caller.
        m_sType = "Doc"
        m_sId = id
        m_sName = name
        m_bSelectDocRelaType = typeVisible
        btnCnlDepend.Visible = m_bSelectDocRelaType
        btnSetDepend.Visible = m_bSelectDocRelaType

        Call MyBase.ShowAndReturn()
        If Not m_oCaller Is Nothing Then
            caller = m_oCaller
        End If
        ShowAndReturn = DialogResult

    End Function

    '////////////////////////////////////////////////////////////////////
    '函数名：ShowAndReturn
    '功能：显示文件
    '///////////////////////////////////////////////////////////////////
    Public Shadows Function ShowAndReturn(ByVal type As String, ByVal id As String, ByVal name As String, Optional ByVal dmType As DMTvType = DMTvType.DocWithNoManage, Optional ByVal folderType As DMTvType = DMTvType.None, Optional ByVal typeVisible As Boolean = True) As DialogResult
        ' This overload lets the caller choose "Rc" or "Doc" and shows the form modally. dmType
        ' and folderType are kept only for the log view opened by btnEdit_Click and
        ' btnEdit2_Click.
        m_sType = type
        m_sId = id
        m_sName = name
        m_iDMType = dmType
        m_iFolderType = folderType
        m_bSelectDocRelaType = typeVisible
        btnCnlDepend.Visible = m_bSelectDocRelaType
        btnSetDepend.Visible = m_bSelectDocRelaType
        ShowAndReturn = Me.ShowDialog
    End Function

    ''' <summary>
    ''' Removes the links to the selected rows after the user confirms. Ids are joined with commas
    ''' in grid order; for example, selected rows with ids 4 and 9 give "4,9". Each selected "被依赖"
    ''' row is skipped with a message. Both toolbar delete buttons call this method. Any exception
    ''' is reported and leaves the grid unchanged.
    ''' </summary>
    Private Sub DelRelation()
        Dim i As Integer
        Dim oRela As cRelaMgr
        Try

            If grd.SelectedRows.Count = 0 Then
                Exit Sub
            End If

            If MsgBox(ResourceControl.LoadResString(StringTable.IDS_是否删除此关联), MsgBoxStyle.Question + vbOKCancel, ResourceControl.LoadResString(StringTable.IDS_提示)) = MsgBoxResult.Cancel Then
                Exit Sub
            End If
            oRela = New cRelaMgr
            Dim sDocIDs As String = ""
            For i = 0 To grd.RowCount - 1
                If grd.Rows(i).Selected Then
                    '被依赖的文档、法律法规不允许删除
                    If grd.Text(i, CESEnum_DocCols.Flag) <> "被依赖" Then
                        ' The IIf places a comma only before the second and later ids, so the list
                        ' has no leading or trailing comma.
                        sDocIDs = sDocIDs & IIf(sDocIDs = "", grd.Text(i, CESEnum_DocCols.Id), "," & grd.Text(i, CESEnum_DocCols.Id)).ToString
                    Else
                        ErrorControl.EchoMsg(ResourceControl.LoadResString(StringTable.IDS_传统电子数据系统, StringTable.IDS_档案法律法规))
                    End If
                End If
            Next


            Call oRela.Connect(g_newConnState)
            ' Case files pass the id as a string. Documents convert it with CInt, so a non-numeric
            ' id lands in the Catch below.
            If m_sType = "Rc" Then
                If oRela.DeleteDocForRc(m_sId, sDocIDs) = False Then
                    ErrorControl.EchoError(oRela.ErrNumber, oRela.ErrDescription, , True)
                    Return
                End If
            Else
                If oRela.DeleteDocForDoc(CInt(m_sId), sDocIDs) = False Then
                    ErrorControl.EchoError(oRela.ErrNumber, oRela.ErrDescription, , True)
                    Return
                End If

            End If


            ShowGrid()

        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, Me.Text, True)
            Return
        End Try

    End Sub

    Private Sub btnDelRela_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelRela.Click
        DelRelation()
    End Sub

    Private Sub btnDelRela2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelRela2.Click
        DelRelation()
    End Sub

    Private Sub btnAddDoc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddDoc.Click
        Dim oSelectDocForm As New frmDm_SelectDoc
        Dim lResult As Long
        Dim selectedDocIDs As String = ""
        Dim iState As Integer = 0

        ' The selection form returns the chosen ids and iState through ByRef arguments. For
        ' documents, iState 1 means the new link is a dependency.
        lResult = oSelectDocForm.ShowAndReturn(m_sType, m_sId, m_oCaller, selectedDocIDs, iState, m_bSelectDocRelaType)

        If lResult = System.Windows.Forms.DialogResult.OK Then
            Dim bFlag As Boolean
            Dim oRela As cRelaMgr
            If selectedDocIDs = "" Then Exit Sub
            '取消被依赖操作并不改变依赖关系，不影响判断
            If selectedDocIDs.Contains("取消被依赖") = False And PubFunc.ItemExists(selectedDocIDs, m_sRelaDocIds, ",") Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(StringTable.IDS_已经存在, StringTable.IDS_此关联文档))
            Else
                oRela = New cRelaMgr
                Call oRela.Connect(g_newConnState)
                If m_sType = "Rc" Then
                    bFlag = oRela.AddDocForRc(m_sId, selectedDocIDs)
                Else
                    '只需要添加依赖，不需要对目标文档进行判断， 目标文档的被依赖自动处理
                    If iState = 1 Then
                        ' A new dependency is checked for loops before it is written. If one is
                        ' found, CanSetDependRela has already shown the message.
                        If CanSetDependRela(CInt(m_sId), selectedDocIDs) = False Then Exit Sub
                    End If

                    bFlag = oRela.AddDocForDoc(CInt(m_sId), selectedDocIDs, iState)
                End If
                If bFlag = False Then
                    ErrorControl.EchoError(oRela.ErrNumber, oRela.ErrDescription, , True)
                    Exit Sub
                Else
                    ShowGrid()
                End If
            End If
        End If
    End Sub

    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        DocOpen()
    End Sub

    ''' <summary>
    ''' Opens the document in the current grid row with the caller object. A failed open shows an
    ''' error only when the controller reports a non-zero error number; otherwise it returns
    ''' silently.
    ''' </summary>
    Private Sub DocOpen()
        Try
            Dim docId As Integer = 0
            If grd.CurrentRow Is Nothing Then Exit Sub
            If GetCurrentDoc(docId) = False Then Exit Sub

            If Not g_oDmController.OpenDoc(docId, m_oCaller) Then
                If g_oDmController.Err.ErrNumber <> 0 Then
                    ErrorControl.EchoError(g_oDmController.Err)
                End If
                Exit Sub
            End If


        Catch ex As Exception
            ErrorControl.EchoError(ex)
            Return
        End Try
    End Sub
    '//////////////////////////////////////////////////////////////////
    '函数名：GetCurrentDoc
    '功能：获取当前所选的文件,文件名无扩展名
    '参数说明：docId：文件Id
    '          docName：文件名称
    '返回值：True成功，Fasle失败
    '///////////////////////////////////////////////////////////////////
    Private Function GetCurrentDoc(Optional ByRef docId As Integer = 0, _
                                   Optional ByRef docName As String = "") As Boolean

        With grd
            docId = CInt(.Text(grd.CurrentRowIndex, CESEnum_DocCols.Id))
            docName = .Text(grd.CurrentRowIndex, CESEnum_DocCols.Name)
        End With

        Return True
    End Function

    Private Sub btnOpen2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen2.Click
        DocOpen()
    End Sub

    ''' <summary>
    ''' Sets the buttons from the current row's flag. A "依赖" row allows only cancelling the
    ''' dependency, and leaves the delete buttons as they were. A "被依赖" row disables all four
    ''' buttons. Any other row allows deleting and setting a dependency. Nothing changes while the
    ''' case file is locked.
    ''' </summary>
    Private Sub grd_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles grd.SelectionChanged
        If m_bRcLocked Then Exit Sub
        If grd.Text(grd.CurrentRowIndex, CESEnum_DocCols.Flag) = "依赖" Then
            btnCnlDepend.Enabled = True
            btnSetDepend.Enabled = False
        ElseIf grd.Text(grd.CurrentRowIndex, CESEnum_DocCols.Flag) = "被依赖" Then
            btnCnlDepend.Enabled = False
            btnSetDepend.Enabled = False
            btnDelRela.Enabled = False
            btnDelRela2.Enabled = False

        Else
            btnDelRela.Enabled = True
            btnDelRela2.Enabled = True
            btnCnlDepend.Enabled = False
            btnSetDepend.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Shows the log of the current row's document, reading the id from the column named "DocId"
    ''' and the name from the column titled with the file-name resource. btnEdit2_Click does the
    ''' same.
    ''' </summary>
    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        Try
            Dim oFrmDmLogs As New frmDm_showDmLogs

            If grd.CurrentRow Is Nothing Then Exit Sub

            Call oFrmDmLogs.ShowAndReturn(CInt(grd.Text("DocId")), grd.Text(ResourceControl.LoadResString(StringTable.IDS_文件名称)), _
                                          CESENUM_DMLOG_OBJTYPE.COBJTYPE_DOC, m_iDMType, m_iFolderType)
            oFrmDmLogs = Nothing

        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True)
            Return
        End Try
    End Sub

    Private Sub btnEdit2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit2.Click
        Try
            Dim oFrmDmLogs As New frmDm_showDmLogs

            If grd.CurrentRow Is Nothing Then Exit Sub

            Call oFrmDmLogs.ShowAndReturn(CInt(grd.Text("DocId")), grd.Text(ResourceControl.LoadResString(StringTable.IDS_文件名称)), _
                                          CESENUM_DMLOG_OBJTYPE.COBJTYPE_DOC, m_iDMType, m_iFolderType)
            oFrmDmLogs = Nothing

        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True)
            Return
        End Try
    End Sub

    Private Sub btnCnlDepend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCnlDepend.Click
        CancelDepend()
    End Sub

    Private Sub btnSetDepend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetDepend.Click
        SetDepend()
    End Sub

    '取消被依赖
    Private Sub CancelDepend()
        Dim i As Integer
        Dim oRela As cRelaMgr
        Try

            If grd.SelectedRows.Count = 0 Then
                Exit Sub
            End If

            If MsgBox(ResourceControl.LoadResString(StringTable.IDS_是否取消此, StringTable.IDS_被依赖), MsgBoxStyle.Question + vbOKCancel, ResourceControl.LoadResString(StringTable.IDS_提示)) = MsgBoxResult.Cancel Then
                Exit Sub
            End If
            oRela = New cRelaMgr
            Dim sDocIDs As String = ""
            For i = 0 To grd.RowCount - 1
                If grd.Rows(i).Selected Then
                    If grd.Text(i, CESEnum_DocCols.Flag) = "依赖" Or _
                        grd.Text(i, CESEnum_DocCols.Flag) = "可依赖" Then
                        sDocIDs = sDocIDs & IIf(sDocIDs = "", grd.Text(i, CESEnum_DocCols.Id), "," & grd.Text(i, CESEnum_DocCols.Id)).ToString
                    End If
                End If
            Next

            Call oRela.Connect(g_newConnState)
            If m_sType = "Rc" Then
                '被依赖与依赖关系仅在文件间存在，案卷之间不存在
            Else
                If oRela.DeleteDependedForDoc(CInt(m_sId), sDocIDs) = False Then
                    ErrorControl.EchoError(oRela.ErrNumber, oRela.ErrDescription, , True)
                    Return
                End If
            End If


            ShowGrid()

        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, Me.Text, True)
            Return
        End Try

    End Sub
    '设置文档为被依赖,同时设置依赖
    Private Sub SetDepend()
        Dim i As Integer
        Dim oRela As cRelaMgr
        Try

            If grd.SelectedRows.Count = 0 Then
                Exit Sub
            End If

            oRela = New cRelaMgr
            Dim sDocIDs As String = ""
            For i = 0 To grd.RowCount - 1
                If grd.Rows(i).Selected Then
                    If grd.Text(i, CESEnum_DocCols.Flag) = "" Then
                        sDocIDs = sDocIDs & IIf(sDocIDs = "", grd.Text(i, CESEnum_DocCols.Id), "," & grd.Text(i, CESEnum_DocCols.Id)).ToString
                    End If
                End If
            Next

            Call oRela.Connect(g_newConnState)
            If m_sType = "Rc" Then
                '被依赖与依赖关系仅在文件间存在，案卷之间不存在
            Else
                If CanSetDependRela(CInt(m_sId), sDocIDs) = False Then

                    Return
                End If
                If oRela.setDependedForDoc(CInt(m_sId), sDocIDs) = False Then
                    ErrorControl.EchoError(oRela.ErrNumber, oRela.ErrDescription, , True)
                    Return
                End If
            End If
            ShowGrid()

        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, Me.Text, True)
            Return
        End Try
    End Sub
    Private Sub frmDm_RelationDoc_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Fits the grid between the toolbar and the status strip, with a fixed 23-pixel allowance
        ' for the rest of the form.
        grd.Height = Me.Height - ssrDoc.Height - tsrMain.Height - 23
    End Sub

    '判断依赖时是否存在依赖循环
    Private Function HasDependCircle(ByRef dependStack As Stack, ByVal beDependDocId As Integer) As Boolean
        If dependStack.Contains(beDependDocId) Then


            '循环依赖，就不能在循环发现其依赖者是有重复项
            '由于每条依赖都检查，因此，可以在发现有重复项时，表明已经回到了依赖顶端

            Return True

        End If
        dependStack.Push(beDependDocId)

        Dim oDocs As New ESDm.DmDocs(g_newConnState, "", False)
        oDocs.GetAllBeDepended(beDependDocId, False)
        For Each oDoc As ESDm.DmDoc In oDocs.List


            ' Example: the path starts as [5] and id 7 is being checked. 7 is pushed, giving
            ' [5,7]. If GetAllBeDepended(7) returns 5, the recursive call finds 5 on the stack and
            ' the True result propagates up.
            If HasDependCircle(dependStack, oDoc.docId) = True Then
                Return True
            End If

        Next

        oDocs = Nothing

        dependStack.Pop()

        Return False
    End Function

    '判断是否可以设置依赖
    Private Function CanSetDependRela(ByVal deId As Integer, ByVal beDepIds As String) As Boolean
        Dim ids() As String = beDepIds.Split(","c)
        Dim iIndex As Integer
        Dim oDepend As DmDoc
        Dim oBeDepnd As ESDm.DmDoc
        Dim dependStack As New Stack

        For iIndex = 0 To UBound(ids)
            dependStack.Clear()

            dependStack.Push(deId)

            '循环依赖
            If HasDependCircle(dependStack, CInt(ids(iIndex))) Then
                oDepend = New DmDoc(g_newConnState, "")
                oBeDepnd = New DmDoc(g_newConnState, "")

                oDepend.GetOne(deId, False)
                oBeDepnd.GetOne(CInt(ids(iIndex)), False)
                ErrorControl.EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(StringTable.IDS_禁止修改文档依赖关系, StringTable.IDS_解决依赖关系中的循环依赖), oDepend.docName, oBeDepnd.docName))
                Return False
            End If

        Next
        Return True

    End Function


End Class
