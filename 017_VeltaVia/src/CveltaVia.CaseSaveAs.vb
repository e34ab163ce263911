' Option Compare Text makes string comparisons here case-insensitive. The code registers a new
' case, saves it from a template, releases open books and moves between banner pages. The
' interactive CaseSaveAs runs a template dialog and then g_oEMnew.CaseNew. RegNewBook_ opens the
' new case, CopyCaseFiles copies its model files, links are moved to the new KK and the keyed book
' is removed and checked in. The active book is then refreshed, filled, locked and saved. The
' function overload follows the same steps without the template dialog, returns error text and
' always closes the book it opened. m_bShowDialog is True only while a dialog call is running.
Option Compare Text

Imports ClntPrinterConfig4
Imports CLDBCommon

Imports ESBasic
Imports ESMbCore
Imports ESCore

Imports ClRendering
Imports ClESRule
Imports ESBarcode

Imports VeltaVia.ExceptionHandler

Imports VeltaVia.ClientHelperProvider
Imports VeltaVia.RemoteEvent.SrvMessagesReceived

Imports VeltaVia.InfraManager.CmdInfras

Partial Public Class CveltaVia

#Region "登记中心"
    Private Sub CaseSaveAs()
        On Error GoTo Error_Handle

        ' The command runs only when ShowDialogFormOpened is nonzero.
        If g_oOperator.ShowDialogFormOpened = 0 Then
            Exit Sub
        End If

        Dim newPath As String = ""
        Dim rcPath As String = ""
        ' The flag is True only for the duration of the template dialog and is reset straight
        ' after it.
        m_bShowDialog = True

        Me.ShowForm_SelectTmpToFill(newPath, rcPath)

        m_bShowDialog = False

        ' An empty path means the dialog produced nothing, so the method stops before anything is
        ' registered.
        If newPath = "" Then
            '新征集的允许为空
            Exit Sub
        End If

        Dim newKK As String = ""
        Dim newRcId As String = ""
        Dim newWiId As String = ""

        Dim rtId As String = ""
        Dim rtName As String = ""
        Dim wfdId As String = ""           'rpf 处理器及处理器工作流定义 1,1
        Dim wfId As String = ""
        Dim saveLocal As Integer = 0
        Dim nextWfts As String = ""            'Rpf添加的下一步工作流 50000#60000 -40000#Ab
        Dim newRcPath As String = ""

        Dim bannerComd As String = ""

        ' Page mode is worked out from m_oActBook before the new case is registered. It turns
        ' False once any by-column or by-row table has RecNum0 >= RecNum. For example, a table
        ' with RecNum0 = 5 and RecNum = 5 clears it. A value of 4 against 5 leaves it True.
        Dim casBk As XlCaseBook
        casBk = m_oActBook
        Dim bFrmPageMode As Boolean
        bFrmPageMode = True
        If casBk IsNot Nothing Then
            For Each table As XlTable In casBk.XlTables
                If (table.Style = CESEnum_TabStyle.byCol Or table.Style = CESEnum_TabStyle.byRow) Then
                    If table.RecNum0 >= table.RecNum Then
                        bFrmPageMode = False
                        Exit For
                    End If
                End If
            Next
        End If
        Dim caseOpen As Boolean = False
        ' If CaseNew fails, its error number and description are shown and no book is registered
        ' or copied.
        If Not g_oEMnew.CaseNew(newPath, newKK, newWiId, wfdId, wfId, saveLocal, nextWfts, rtId, rtName, newRcPath, bannerComd, caseOpen, 0, "", False) Then
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, g_oEMnew.ErrNumber, g_oEMnew.ErrDescription, "", True)
            Exit Sub
        End If

        '除了wid ，登记表的其他信息由构建基本信息使用
        Me.RegNewBook_(CESEnum_BookType.BkCase, newKK, newPath, rcPath, False, rtId, newWiId, True, wfdId, saveLocal, nextWfts, wfId, _
                       False, False, False, False, False, CESEnum_fileFormat.Xls, False, True, Nothing, False, -1, False, False)

        ' The model files come from workDir\CaseModels\<rtId>. For example, rtId "12" reads from
        ' "...\CaseModels\12". A failed copy ends the command with the new book already
        ' registered.
        If Not g_oOperator.CopyCaseFiles(g_newConnState.loginInfo.workDir & "\CaseModels\" & rtId, _
                        newKK, "", newRcId) Then
            Exit Sub
        End If

        ' The banner caption is built from rcPath, and its last argument is True whenever
        ' saveLocal is nonzero.
        g_oOperator.InsertBannerByCmd(Me.BookCaption_(CESEnum_BookType.BkCase, rcPath, False, True, saveLocal <> 0))

        ' Links in the book keyed by newRcId are moved to newKK before that book is removed and
        ' checked in.
        Me.CaseSaveAsProcLinks(newRcId, newKK, newWiId)
        Me.RemoveCaseBook(newRcId)
        ' casWt is read from m_oActBook after the removal, so it depends on the newly registered
        ' case still being the active book.
        Dim casWt As XlCaseBook
        casWt = m_oActBook

        casWt.RefreshFieldWithFile(False, bFrmPageMode)
        casWt.ProtectBook(0)

        ' UnProtectBook reports whether protection must be put back, and it is restored only after
        ' the lock is set and the save completes.
        Dim bShouldUnprotect As Boolean
        bShouldUnprotect = casWt.UnProtectBook(False)

        If Len(bannerComd) > 0 Then
            casWt.ShowDataOnFlds(bannerComd, True, False)
        End If

        casWt.SetLock(rtName)
        Me.CaseSave_(False, False, False, True, False, False)
        If bShouldUnprotect Then
            casWt.ProtectBook(0)
        End If

        Exit Sub
Error_Handle:
        ' Any runtime error in the steps above lands here, is shown to the user and ends the
        ' command.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, Err.Source, True)
    End Sub

    ''' <summary>
    ''' Returns an empty string on success, or otherwise the error text. Every path after
    ''' registration falls through to EndShowMsg and closes the book opened here.
    ''' </summary>
    Public Function CaseSaveAs(ByVal filePath As String, ByVal rtId As String, ByVal rtName As String, ByRef nextWfts As String) As String
        Dim strErrInfo As String = ""
        Dim isIssueDraft As String = ""
        Dim bSaveLocal As Boolean

        Dim newPath As String = ""
        Dim newKK As String = ""
        Dim wfId As String = ""
        Dim rcPath As String = ""

        Dim bannerComd As String = ""
        Dim wfdId As String = ""           'rpf 处理器及处理器工作流定义 1,1
        Dim SaveLocal As Integer = 0
        Dim nextWftsUsers As String = ""            'Rpf添加的下一步工作流 50000#60000
        Dim LocalFileName As String = ""
        Dim newRtName As String = ""
        Dim nextActors As String = ""

        Dim activeCaseBook As XlCaseBook = Nothing
        Try
            ' ''新建病历，后续所有用登记中新生成的追联号，以及活动标识id
            Dim caseOpen As Boolean
            ' A failure here returns before any book exists, so there is nothing to close.
            If Not g_oEMnew.CaseNew(rtId, newPath, wfId, wfdId, nextActors, SaveLocal, nextWftsUsers, LocalFileName, newRtName, rcPath, bannerComd, caseOpen, 0, "", False) Then
                strErrInfo = g_oEMnew.ErrDescription
                Return strErrInfo
            End If
            ' ''新建一个登记新的病历信息
            RegNewBook_(CESEnum_BookType.BkCase, newPath, rtId, rtName, False, LocalFileName, wfId, True, wfdId, SaveLocal, nextWftsUsers, nextActors, _
                        False, False, False, False, False, CESEnum_fileFormat.Xls, False, True, Nothing, False, -1, False, False)
            ' The book is captured right after registration, so the closing step at the end
            ' targets this book even when a later step fails.
            activeCaseBook = m_oActBook

            ' ''用新的templdate值替代选择的权限表单，考虑导入的可选字段，包括横表
            g_oOperator.InsertTemplate("", filePath, CESEnum_BookType.BkGeneral)
            If Not g_oOperator.CopyCaseFiles(g_newConnState.loginInfo.workDir & "\CaseModels\" & activeCaseBook.KK, activeCaseBook.FullName, "", newKK) Then
                strErrInfo = ResourceControl.LoadResString("", "复制表单文件出错")
                ' Exit Try skips the rest of the save and goes straight to EndShowMsg and the
                ' close.
                Exit Try
            End If

            ' ''更新表单上的控制信息

            activeCaseBook.RefreshFieldWithFile(False, True)
            activeCaseBook.ProtectBook(0)

            activeCaseBook.UnProtectBook(False)
            If Len(bannerComd) > 0 Then
                activeCaseBook.ShowDataOnFlds(bannerComd, True, False)
            End If
            ' ''下一步工作流预处理
            Dim bSave As Boolean = True
            Dim bClose As Boolean = False
            Dim bCancel As Boolean = False
            Dim saveChoice As Enum_ESCBase.CESEnum_SaveChoice
            ' isIssueDraft starts empty and is handed on only to CheckNextWfts. This means the
            ' choice dialog below can run only when SaveLocal is nonzero and that check passes.
            If SaveLocal <> 0 Then   '登记时选择保存到本地，这里不延用上一次保存到本地的时间
                If Not activeCaseBook.FldNextWftActorToLocalDB(SaveLocal, wfId, activeCaseBook.KK) Then
                    strErrInfo = ResourceControl.LoadResString("50113", "")
                    Exit Try
                End If
                If Not g_oEMnew.CheckNextWfts(activeCaseBook.KK, rtId, wfId, nextActors, SaveLocal, isIssueDraft) Then
                    strErrInfo = g_oEMnew.ErrDescription
                    Exit Try
                End If
            End If

            ' For a String, "= Nothing" is True for both Nothing and "". A caller that passes an
            ' empty nextWfts still reaches the choice dialog.
            If Len(isIssueDraft) > 0 AndAlso nextWfts = Nothing Then
                ''选择不为空
                ''判断是否选择保存到本地，如果是，提示“覆盖”
                ''按是，保存到本地，并发出征集信息；若是,，仍旧保存本地,并发出征集信息
                ''按取消，“发不发，确定发” 是，保存到本地，并发出征集信息；若是,，仍旧保存本地,并发出征集信息；否，不保存到本地
                ''按否，发不发，确定发”按取消 保存到本地，不能发出征集信息；若是，仍旧保存本地,不能发出征集信息；不保存到本地
                bSaveLocal = activeCaseBook.SaveLocal
                m_bShowDialog = True
                ''把保存到本地的文件信息传过去
                If activeCaseBook.LocalFileName <> Nothing Then
                    newPath = activeCaseBook.LocalFileName
                End If
                ''传过去是为了存储到本地数据库
                ' ''事实上登记时只有初始状态新建并运转时才判断是否提交
                CMControl.CaseSaveChoice(rtId, rtName, SaveLocal, isIssueDraft, bSaveLocal, newPath, activeCaseBook.FileFormat, _
                                         activeCaseBook.WiIsReadOnly, saveChoice, False, activeCaseBook.NextWftsUsers)

                activeCaseBook.LocalFileName = newPath

                nextWfts = isIssueDraft

                m_bShowDialog = False

                ' Cancel is handled as Close. Save keeps bSave True, and any other choice leaves
                ' bClose False, so the save goes ahead.
                If saveChoice = Enum_ESCBase.CESEnum_SaveChoice.eChoiceCancel Then  '取消按钮
                    bCancel = True
                ElseIf saveChoice = Enum_ESCBase.CESEnum_SaveChoice.eChoiceSave Then  'save按钮
                    bSave = True
                ElseIf saveChoice = Enum_ESCBase.CESEnum_SaveChoice.eChoiceClose Then
                    bClose = True
                End If

                If bCancel Then  '取消按钮
                    bClose = True
                    bCancel = False
                End If
            Else
                '变量赋值
                activeCaseBook.LocalFileName = newPath
            End If
            ' On close, the caller's nextWfts is cleared and resource 50107 is returned instead of
            ' saving.
            If bClose Then
                nextWfts = ""
                strErrInfo = ResourceControl.LoadResString("50107", "")
                Exit Try
            End If
            ' ''正式保存   
            If Not activeCaseBook.PreSave_gen(False, g_oEMnew, False, True) Then
                ' When the book gives no error description, resource text 50114 is used in its
                ' place.
                strErrInfo = IIf(activeCaseBook.ErrDescription = "", ResourceControl.LoadResString("50114", ""), activeCaseBook.ErrDescription)
                Exit Try
            End If
            ''bBeenReged强制等于False  
            If activeCaseBook.Save(False, nextWfts, newPath, "", "", "", False) Then

            Else
                strErrInfo = activeCaseBook.ErrDescription
                Exit Try
            End If
            ' After a successful save, a non-empty wfdId triggers the send operation on the client
            ' event.
            If wfdId <> Nothing Then
                Me.m_ClientEvent.ShowDataOnFlds(CESEnum_IMesop.eMesopSend, , , , wfdId)
            End If
        Catch ex As Exception
            ' Exceptions become the returned text instead of propagating, so the close below still
            ' runs.
            strErrInfo = ex.Message
        End Try
        EndShowMsg()
        If activeCaseBook IsNot Nothing Then
            Me.CloseBook(activeCaseBook.FullName, True, False, False, "")
        End If
        activeCaseBook = Nothing
        Return strErrInfo
    End Function
    ''' <summary>
    ''' Nothing happens if the key is missing or the book is not a case book. Otherwise the book's
    ''' links are re-pointed to newKk.
    ''' </summary>
    Private Sub CaseSaveAsProcLinks(ByVal oldFile As String, ByVal newKk As String, ByVal newRcId As String)
        If Not m_oBooks.Exists(oldFile) Then
            Return
        End If
        Dim bk As XlBook
        Dim casBk As XlCaseBook
        bk = m_oBooks.Item(oldFile)  ''先认为新的和旧的一起存在
        If bk.BookType <> CESEnum_BookType.BkCase Then  ''类型一致
            Exit Sub
        End If
        casBk = bk
        casBk.ChangeLinksToNewKK(newKk)
    End Sub

    Public Sub Disconnect()
        g_oOperator = Nothing

    End Sub

    ''' <summary>
    ''' The loop runs backward from Count to 1, so removing item i never shifts an entry that has
    ''' not been visited yet. Each case book is checked in through CheckIn_ while it is still in
    ''' m_oBooks, because CheckIn_ looks the book up there. Template books are checked in to the one
    ''' shared cTmpRepo connection by RtId.
    ''' </summary>
    Public Sub RemoveBooks()
        If m_oBooks.Count = 0 Then Exit Sub
        Dim caseBk As XlCaseBook, tmpBk As XlBook
        tmpBk = Nothing
        Dim tmpRepo As New cTmpRepo()
        tmpRepo.Connect(g_newConnState, "", "")
        For i As Integer = m_oBooks.Count To 1 Step -1
            tmpBk = m_oBooks.Item(i)
            If tmpBk.BookType = CESEnum_BookType.BkCase Then
                caseBk = tmpBk
                caseBk.AfterClose()
                CheckIn_(caseBk.FullName)
            ElseIf tmpBk.BookType = CESEnum_BookType.BkTmp Then
                tmpRepo.CheckIn(tmpBk.RtId)
            End If
            tmpBk.Disconnect()
            m_oBooks.Remove(i)
        Next

    End Sub

    ''' <summary>
    ''' A missing key does nothing. Any entry that is present is removed whatever its type, but only
    ''' case and template books are checked in first.
    ''' </summary>
    Private Sub RemoveCaseBook(ByVal key As String)
        If Not m_oBooks.Exists(key) Then
            Exit Sub
        End If
        Dim caseBk As XlCaseBook, tmpBk As XlBook
        tmpBk = m_oBooks.Item(key)
        If tmpBk.BookType = CESEnum_BookType.BkCase Then
            caseBk = tmpBk
            caseBk.AfterClose()

            ' Scheduled execution-time and timing-save entries for this book are cancelled, so
            ' they are not left pointing at a book that is gone.
            If caseBk.HasExecTime Then
                Dim oldExeTime As Date
                oldExeTime = caseBk.ExecTime
                Me.RemoveOnTime(oldExeTime, caseBk.FullName)
            End If

            If caseBk.HasExecTimingSave Then
                Dim oldTimingSaveTime As Date
                oldTimingSaveTime = caseBk.ExecTimeTimingSave
                Me.RemoveTimingSaveOnTime(oldTimingSaveTime, caseBk.FullName)
            End If

            CheckIn_(key)

        ElseIf tmpBk.BookType = CESEnum_BookType.BkTmp Then
            Dim tmpRepo As New cTmpRepo()
            tmpRepo.Connect(g_newConnState, "", "")
            tmpRepo.CheckIn(tmpBk.RtId)
        End If

        m_oBooks.Remove(key)
    End Sub
    ''' <summary>
    ''' Read-only books skip both the check-in and the AutoId release. Errors are shown through the
    ''' handler and are not passed back to the caller. The order matters: if FreeOrdered fails, the
    ''' check-in has already happened.
    ''' </summary>
    Private Sub CheckIn_(ByVal fileName As String)
        On Error GoTo ErrorHandle
        Dim bk As XlCaseBook
        bk = m_oBooks.Item(fileName)
        Dim rcId, wiId As String
        rcId = bk.RcId
        wiId = bk.WiId

        If Not bk.IsReadonly Then
            If Not g_oEMnew.CheckIn(rcId, wiId, False, True) Then
                Err.Raise(g_oEMnew.ErrNumber, , _
                    g_oEMnew.ErrDescription)
            End If
            '还需要检查是否在AutoId目录(消息分发队列)中加锁，去掉加锁
            Dim auPro As New ESStdAutoIdRepo()
            auPro.Connect(g_newConnState, "", "")

            If Not auPro.FreeOrdered(rcId, wiId, g_newConnState.loginInfo.sesId, Nothing) Then
                Err.Raise(auPro.ErrNumber, , _
                    auPro.ErrDescription)
            End If
        End If
        bk = Nothing
        Exit Sub
ErrorHandle:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, Err.Source, True)
    End Sub
#End Region
    ''' <summary>
    ''' Only an active case book is handled. The dialog returns a caller object, which is stored on
    ''' the book only when it is not Nothing.
    ''' </summary>
    Private Sub CaseRelaDocs()
        If m_oActBook Is Nothing Then
            Exit Sub
        End If
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then
            Exit Sub
        End If
        Dim casFile As XlCaseBook
        casFile = m_oActBook
        Dim caller As Object
        caller = Nothing
        m_bShowDialog = True

        CMControl.CaseRelaDocs(casFile.RcId, casFile.RtName, caller)
        m_bShowDialog = False
        If caller IsNot Nothing Then
            casFile.m_oCaxCaller = caller
        End If
    End Sub
    ''' <summary>
    ''' An empty or missing name returns the active book. A name that is not in m_oBooks returns
    ''' Nothing.
    ''' </summary>
    Private Function GetBook(Optional ByVal fileName As String = "") As XlBook
        Dim bk As XlBook = Nothing
        If String.IsNullOrEmpty(fileName) Then
            bk = m_oActBook
        ElseIf m_oBooks.Exists(fileName) Then
            bk = m_oBooks.Item(fileName)
        End If
        GetBook = bk
        bk = Nothing
    End Function

#Region "事件"
    ''' <summary>
    ''' bReadOnly is captured before saving. A new or changed book is saved first, with
    ''' NeedRestoreWorkBench cleared, and navigation happens only when BannerId is zero or more.
    ''' </summary>
    Private Sub NextPage()
        '内核不支持临时存储
        If (Not m_oActBook Is Nothing) AndAlso (m_oActBook.BookType = CESEnum_BookType.BkCase) Then
            Dim casBook As XlCaseBook
            casBook = m_oActBook
            Dim bReadOnly As Boolean
            bReadOnly = casBook.IsReadonly

            If casBook.IsNew OrElse casBook.Changed Then
                casBook.NeedRestoreWorkBench = False
                Me.CaseSave_(True, True, False, False, False, False)
            End If
            If casBook.BannerId >= 0 Then
                Me.m_ClientEvent.NextPage(casBook.BannerId, bReadOnly)
            End If

            casBook = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Mirrors NextPage, with the same save-before-move rule and BannerId check.
    ''' </summary>
    Private Sub PrevPage()
        If (Not m_oActBook Is Nothing) AndAlso (m_oActBook.BookType = CESEnum_BookType.BkCase) Then
            Dim casBook As XlCaseBook
            casBook = m_oActBook
            Dim bReadOnly As Boolean
            bReadOnly = casBook.IsReadOnly


            If casBook.IsNew OrElse casBook.Changed Then
                casBook.NeedRestoreWorkBench = False
                Me.CaseSave_(True, True, False, False, False, False)
            End If
            If casBook.BannerId >= 0 Then
                Me.m_ClientEvent.PrevPage(casBook.BannerId, bReadOnly)
            End If
            casBook = Nothing
        End If

    End Sub
#End Region

End Class
