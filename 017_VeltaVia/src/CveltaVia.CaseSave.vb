' Saves the active case workbook and runs the follow-up steps. CaseSave_ first checks the book:
' its type, read-only or query-only state, and whether this session still holds the checkout. It
' then gathers the next-node users and may show the save-choice dialog before running PreSave_gen
' and Save. After saving it handles the external-caller callback, the print offer, the next-step
' prompt, closing or check-in/checkout, status events, quick-opening of follow-up cases and
' logout. CaseNeedQuickOpen_ splits the follow-up list that Save returns and opens each entry, and
' CaseNextNew_ replaces the active book with a new or next case. Errors route to SaveErrorHandler,
' which resumes at SaveDone, so its cleanup runs after both normal and failed saves.
Option Compare Text
Imports ESCore.CommFun
Imports ESCore.CommonControl
Imports ESCore

Imports ESCore.CYQModel.Biz
Imports ESDataCore.Biz
Imports ESCore.ManagerControl
Imports ESCore.Model
Imports ESCore.UserControls
Imports ESCore.UserControls.Device
Imports ESCore.UserControls.Device.Printer
Imports ESCore.UserControls.Device.SignPad
Imports CmnBaseForm
Imports ESCore.Utility
Imports ESDataCore.Rules

Imports ESCaseBook

Imports VeltaVia.CommonControl
Imports VeltaVia.UserControls
Imports VeltaVia.CommFun

Imports VeltaVia.UserControls.TaskPane
Imports ESDataCore.BOModel



Imports VeltaVia.CYQControl.TaskPaneControls
Imports VeltaVia.CYQControl

Partial Public Class CveltaVia
#Region "私有属性"
    '对应的客户端宏事件类
    '所有的窗口集合
    '当前操作的工作簿
    '是否正在显示对话框，防止重入
    
#End Region

#Region "方案保存相关实现"
    '保存方案处理（传出打开方案是为了快速打开后续的相关方案）
    Private Function CaseSave_(ByVal thenClose As Boolean, _
                         Optional ByVal saveChoice As Boolean = True, _
                         Optional ByVal temporary As Boolean = False, _
                         Optional ByVal askfillNext As Boolean = True, _
                         Optional ByVal bResave As Boolean = False, Optional ByRef cancel As Boolean = False) As Boolean

        '保存选项对话框中的选择
        Dim eChoice As Enum_ESCBase.CESEnum_SaveChoice
        '保存后需要打开的方案
        Dim openfile As String
        '保存后本地文件名
        Dim LocalfileName As String
        '是否取消
        Dim isCancle As Boolean
        '保存选项对话框中的保存位置
        Dim isSave As Boolean
        '是否选择保存并关闭
        Dim isSaveAndClose As Boolean
        '是否已经通知调用方
        Dim IsNeedCloseFlag As Boolean
        '是否新建方案
        Dim IsNew As Boolean
        '方案id
        Dim rcId As String
        '方案名称
        Dim rcName As String

        ' Captured before saving because ChgKey later needs the old key to re-key this book's
        ' collection entry to openinfos.
        Dim FullName As String

        ' openFileAfterSave collects message text that is shown in the success or next-step
        ' prompt, and openinfos carries the local file name into the dialog and Save.
        Dim openFileAfterSave As String
        Dim openinfos As String = ""
        Dim rtId As String
        Dim WiId1 As String
        Dim PiId1 As String
        Dim WftId As Integer
        Dim bNeedPrompt As Boolean     '已经询问是否进行下一步

        Dim bNeedCloseCase As Boolean
        Dim bRes As Boolean
        Dim IsNeedLogOut As Boolean
        Dim sWiAbstract As String
        Dim oRepCaseRepo As cRepCaseRepo
        Dim isNormalCase As Boolean

        Dim bEnChange As Boolean
        Dim oCaseBook As XlCaseBook

        ' Tested at SaveDone so that external-caller forms are closed only if no earlier step has
        ' already closed them.
        Dim bClosed As Boolean = False  '标记已经被关闭

        Dim bCaxCallBack As Boolean
        Dim bPrint As Boolean
        Dim currentNextWftsUsers As String = ""
        Dim sCurrentEvents As String

        isNormalCase = False

        bClosed = False

        ' From here on any raised error jumps to SaveErrorHandler, which reports it, sets cancel
        ' and resumes at SaveDone.
        On Error GoTo SaveErrorHandler
        If m_oActBook Is Nothing Then
            EchoMsgInExcel(ResourceControl.LoadResString(SREnum_FrmCommon.msgNoActBookInfo, CurrentLanguage), MessageBoxIcon.Information)
            ' These early exits return False before oCaseBook is set, so they bypass SaveDone,
            ' whose cleanup dereferences oCaseBook.
            Exit Function
        End If

        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then
            ' Books other than case books are ignored silently and the function returns False.
            Exit Function
        End If
        oCaseBook = m_oActBook
        '主文件名，用于更新工作簿集合
        FullName = oCaseBook.FullName
        With oCaseBook
            '事项id
            rtId = .RtId
            '方案名称
            rcName = .RtName
            '方案id
            rcId = .RcId
            'wiid
            WiId1 = .WiId
            'piid
            PiId1 = .PiId
            '当前节点
            WftId = .WftId
            '是否新建方案
            IsNew = .IsNew
        End With


        '只是查询或只读，直接关闭当前文件，不需要再保存
        If (oCaseBook.QryOnly AndAlso Not (oCaseBook.SaveLocal AndAlso oCaseBook.TmpProp.QrySaveLocal)) Or oCaseBook.IsReadonly Then
            ' A query-only book is saved only when both SaveLocal and TmpProp.QrySaveLocal are
            ' set; otherwise it is at most closed, and the function returns False.
            If thenClose Then
                CloseBook(oCaseBook.FullName, True, False, bClosed, "")
            End If
        Else

            ' Starts True, so a save without the dialog passes the guard before PreSave_gen.
            bNeedCloseCase = True

            '已经签收的事项直接保存
            Dim bCheckout As Boolean

            bCheckout = False
            ' Only existing cases are checked. New cases skip the ownership test.
            If Not IsNew Then

                '检查此事项是否属于此操作员的。若不属于此操作员，提示方案已经转给其他人处理不能保存。
                If Not g_oEMnew.CheckoutState(rcId, WiId1, g_newConnState.loginInfo.sesId, bCheckout) Then
                    ' A False return means the check itself failed and is raised as an error;
                    ' bCheckout False means another operator holds the case, so the book is closed
                    ' and False returned.
                    Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
                End If
                If Not bCheckout Then
                    EchoMsgInExcel(ResourceControl.LoadResString(SREnum_VeltaVia.CaseNotByCurOperator), MessageBoxIcon.Warning)
                    CloseBook(oCaseBook.FullName, True, False, bClosed, "")
                    GoTo SaveDone

                End If
            End If

            '临时保存，不需要处理后续节点
            If Not temporary And WftId <> 0 Then

                '复制后续节点user到本地缓冲数据库
                If Not oCaseBook.FldNextWftActorToLocalDB(WftId, rcId, oCaseBook.KK) Then
                    ' A failed copy goes straight to the handler, which ends the message display,
                    ' sets cancel and offers to close.
                    GoTo SaveErrorHandler
                End If

                '获取后续节点用户
                If Not g_oEMnew.CheckNextWfts(oCaseBook.KK, rtId, rcId, PiId1, WftId, currentNextWftsUsers) Then
                    ' A non-empty currentNextWftsUsers forces the save dialog below, even when
                    ' saveChoice has been turned off.
                    Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
                End If

            End If

            '提示是否需要保存
            If saveChoice AndAlso Not thenClose Then
                '保存时是否弹出保存选项
                saveChoice = oCaseBook.TmpProp.PopWinOnSave
            End If

            '只读状态上，强制不弹出
            If saveChoice AndAlso oCaseBook.WiIsReadOnly Then
                ' Example: saveChoice True, thenClose False, PopWinOnSave True, WiIsReadOnly True
                ' gives no dialog unless next-node users exist.
                saveChoice = False
            End If


            If saveChoice OrElse Len(currentNextWftsUsers) > 0 Then
                bEnChange = True

                '设置默认选择的保存地址
                isSave = oCaseBook.SaveLocal
                ' Set only while CaseSaveChoice runs and cleared right after it returns.
                m_bShowDialog = True


                If oCaseBook.LocalFileName <> "" Then
                    openinfos = oCaseBook.LocalFileName
                End If
                '获取用户选择的动作 
                CMControl.CaseSaveChoice(rtId, rcName, WftId, currentNextWftsUsers,
                                         isSave, openinfos, oCaseBook.FileFormat, oCaseBook.WiIsReadOnly, eChoice, temporary, oCaseBook.NextWftsUsers)


                ' Whatever openinfos holds after the dialog becomes the book's local file name and
                ' later its new collection key.
                oCaseBook.LocalFileName = openinfos

                m_bShowDialog = False
                '执行命令
                If eChoice = Enum_ESCBase.CESEnum_SaveChoice.eChoiceCancel Then
                    isCancle = True
                ElseIf eChoice = Enum_ESCBase.CESEnum_SaveChoice.eChoiceSave Then
                    bNeedCloseCase = True
                ElseIf eChoice = Enum_ESCBase.CESEnum_SaveChoice.eChoiceClose Then
                    isSaveAndClose = True
                End If
                '只是查询且没有本地文件，应选择保存并关闭
                If Not isCancle AndAlso Not isSaveAndClose AndAlso oCaseBook.QryOnly AndAlso String.IsNullOrEmpty(oCaseBook.LocalFileName) Then
                    ' A query-only book without a local file cannot be saved in place. Example:
                    ' QryOnly, LocalFileName "", choice Save, so the book is closed instead of
                    ' saved.
                    isSaveAndClose = True
                End If
                '方案只读，要关闭
                If isCancle AndAlso oCaseBook.WiIsReadOnly Then
                    ' Cancelling on a read-only work item is turned into a close, so the book does
                    ' not stay open.
                    isSaveAndClose = True
                    isCancle = False
                End If
                If isCancle Then
                    ' A user cancel returns True with cancel set, so callers must read cancel to
                    ' tell it from a completed save.
                    cancel = True
                    CaseSave_ = True
                    GoTo SaveDone
                End If
            End If

            If isSaveAndClose Then
                ' The close choice closes the book without running PreSave_gen or Save and still
                ' reports True.
                CloseBook(oCaseBook.FullName, True, False, bClosed, "")  '关闭方案窗口
                CaseSave_ = True
            Else

                If Not bNeedCloseCase Then
                    ErrorControl.RaiseError(24553, SREnum_VeltaVia.errFailToSave, New Object(-1) {})
                End If

                '保存之前的提交准备
                If Not oCaseBook.PreSave_gen(temporary, g_oEMnew, bResave, False) Then
                    ' A False result with ErrNumber 0 is a silent abort. With a login action
                    ' pending, isCancle keeps SaveDone from signalling ClosedOperaDone.
                    If oCaseBook.ErrNumber <> 0 Then
                        Err.Raise(oCaseBook.ErrNumber, , oCaseBook.ErrDescription)
                    End If
                    If Len(g_sCmdLoginActionXml) > 0 Then
                        isCancle = True
                    End If
                    GoTo SaveDone
                End If

                '显示方案保存信息
                BeginShowMsg(ResourceControl.LoadResString(SREnum_VeltaVia.msgSavingCase))

                openFileAfterSave = ""
                openfile = ""
                sCurrentEvents = ""
                LocalfileName = ""

                ' Save fills openFileAfterSave (message text), openfile (cases to open next),
                ' sCurrentEvents (events to raise) and cancel; failure is raised as an error.
                If Not oCaseBook.Save(temporary, currentNextWftsUsers, openinfos, openFileAfterSave, openfile, sCurrentEvents, cancel) Then
                    If Len(g_sCmdLoginActionXml) > 0 Then
                        isCancle = True
                    End If
                    Err.Raise(oCaseBook.ErrNumber, , oCaseBook.ErrDescription)

                End If

                '调用回调
                If oCaseBook.IsCaxForm Then  '在方案里判断
                    ' External-caller forms skip the next-step prompt and notify the caller now.
                    ' If the callback returns False, nothing is committed and control jumps to
                    ' SaveDone, which closes the book.
                    askfillNext = False '该方案不要求保存后进行下一步
                    IsNeedCloseFlag = True
                    Call m_ClientEvent.CaxCaseExit_cli(oCaseBook.RcId, bCaxCallBack, oCaseBook.m_oCaxCaller)
                    ' Example: an empty openFileAfterSave becomes just the auto-save message; a
                    ' non-empty one gets a newline and then the message.
                    openFileAfterSave = IIf(String.IsNullOrEmpty(openFileAfterSave), "", openFileAfterSave & vbNewLine) & ResourceControl.LoadResString(SREnum_FrmCommon.msgAutoSaveSuccess, CurrentLanguage)
                    If bCaxCallBack = False Then
                        GoTo SaveDone
                    Else
                        ' The commit runs only after the caller's callback accepts the save.
                        If Not g_oEMnew.CaseSaveCommitOutside(sCurrentEvents, oCaseBook.KK) Then '回调后提交
                            Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
                        End If

                    End If
                End If


                '去除新建状态
                If oCaseBook.IsNew Then oCaseBook.IsNew = False
                ' Temporary saves leave IsFirst set, so only a final save clears it.
                If Not temporary And oCaseBook.IsFirst Then oCaseBook.IsFirst = False

                ' Re-keys the open-book collection from the pre-save full name to the post-save
                ' file information.
                m_oBooks.ChgKey(FullName, openinfos)   '更新工作簿集合中的文件信息

                '提交后是否需要注销
                IsNeedLogOut = oCaseBook.LogoutAfterCommit OrElse Len(g_sCmdLoginActionXml) > 0

                ' Also called again after the status events, and in the handler.
                EndShowMsg()

                '通过登录动作打开的方案，保存后关闭
                If Len(g_sCmdLoginActionXml) > 0 Then
                    ' A book opened by a login action is always closed after a successful save.
                    thenClose = True
                End If


                '根据方案设置，自动弹出打印
                If Not temporary AndAlso Not bResave AndAlso oCaseBook.CanPrint AndAlso oCaseBook.TmpProp.PromptPrint AndAlso oCaseBook.PrtEnabled Then
                    ' The print offer appears only on a final, non-resave save, with No as the
                    ' default button.
                    bPrint = EchoQuestionInExcel(ResourceControl.LoadResString(SREnum_Common.msgOfferPrint, CurrentLanguage), _
                                           MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2).Equals(System.Windows.Forms.DialogResult.Yes)
                End If
                If bPrint Then
                    ' The argument tells CasePrint whether the template's PromptPrint setting is
                    ' eCurrentNODE.
                    CasePrint(oCaseBook.TmpProp.PromptPrint = CESEnum_PromptPrint.eCurrentNODE)
                End If

                '根据方案设置，自动弹出下一步等选项

                sWiAbstract = ""
                ' Both are cleared so that CaseNextStep can fill them; sWiAbstract is later passed
                ' to CaseNextNew_ as its wiId.
                rcId = ""

                ' The next-step prompt is skipped when logging out, re-saving, doing a temporary
                ' save, or when follow-up cases are about to be opened.
                If Not IsNeedLogOut AndAlso Not bResave AndAlso openfile = "" AndAlso Not temporary Then
                    ' For a new case, PromptNextSilent sets bRes without asking. CaseNextNew_ then
                    ' gets empty ids and creates another case of the same type.
                    If IsNew And askfillNext AndAlso oCaseBook.TmpProp.PromptNext AndAlso Not temporary Then
                        '新建时选择弹出下一步对话框
                        bNeedPrompt = True
                        '设置为静默时直接进行下一步
                        bRes = oCaseBook.TmpProp.PromptNextSilent OrElse EchoQuestionInExcel(IIf(openFileAfterSave = "", "", openFileAfterSave & vbNewLine) & ResourceControl.LoadResString(SREnum_FrmCommon.msgShowNextStep, CurrentLanguage), _
                                             MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button1).Equals(System.Windows.Forms.DialogResult.Yes)

                    ElseIf Not IsNew Then

                        If askfillNext AndAlso oCaseBook.TmpProp.PromptNext AndAlso WiId1 <> "" AndAlso Not temporary Then
                            ' For an existing work item, CaseNextStep supplies the next case and
                            ' item; the question is asked only if an item came back.
                            Call m_ClientEvent.CaseNextStep(oCaseBook.BannerId, oCaseBook.WiId, rcId, sWiAbstract)

                            '获取到后续事项信息后询问是否进行下一步
                            If sWiAbstract <> "" Then
                                bNeedPrompt = True
                                bRes = EchoQuestionInExcel(IIf(openFileAfterSave = "", "", openFileAfterSave & vbNewLine) & ResourceControl.LoadResString(SREnum_FrmCommon.msgShowNextStep, CurrentLanguage), _
                                                        MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button1).Equals(System.Windows.Forms.DialogResult.Yes)
                            End If
                        End If
                    End If

                End If

                ' The plain success message appears only when no next-step question was asked,
                ' because that question already shows openFileAfterSave.
                If Not bResave AndAlso Not temporary AndAlso Not bNeedPrompt Then
                    '保存成功
                    If openFileAfterSave = "" Then
                        If Not oCaseBook.TmpProp.NoPromptAfterSave Then
                            EchoMsgInExcel(ResourceControl.LoadResString(SREnum_Common.msgSaveSuccess, CurrentLanguage), MessageBoxIcon.Information)
                        End If
                    Else
                        EchoMsgInExcel(openFileAfterSave & vbNewLine & ResourceControl.LoadResString(SREnum_FrmCommon.msgAutoSaveSuccess, CurrentLanguage), MessageBoxIcon.Information)
                    End If
                End If

                '自动进行下一步
                If bRes Then
                    ' CaseNextNew_ closes the active book itself, so the close logic below runs
                    ' only when bRes is False.
                    CaseNextNew_(rcId, sWiAbstract)
                End If

                If Not bRes Then
                    ' The book closes when a close was requested, a work item exists or
                    ' CloseAfterSave is set, but never after a temporary save. Example: WiId1
                    ' "W1", thenClose False, final save closes the book.
                    If (thenClose OrElse WiId1 <> "" OrElse oCaseBook.TmpProp.CloseAfterSave) AndAlso Not temporary Then
                        ' AndAlso binds tighter than OrElse. The workbench is not restored when
                        ' logging out, or when follow-up cases will open after the close.
                        If IsNeedLogOut OrElse Not IsNeedLogOut AndAlso Not bResave AndAlso openfile <> "" Then
                            oCaseBook.NeedRestoreWorkBench = False
                        End If
                        CloseBook(oCaseBook.FullName, True, False, bClosed, "")  '关闭方案窗口
                    Else
                        ' The book stays open, so the case state is re-read. Of CheckState's
                        ' outputs only isNormalCase is used afterwards.
                        oRepCaseRepo = New cRepCaseRepo
                        oRepCaseRepo.Connect(g_newConnState, "", "")
                        Dim bNotReaderOnlyCase As Boolean
                        bNotReaderOnlyCase = False
                        Dim sResult As String = ""
                        If Not oRepCaseRepo.CheckState(oCaseBook.RcId, oCaseBook.RtId, sResult, bNotReaderOnlyCase, sResult, sResult, isNormalCase, bNotReaderOnlyCase) Then
                            Err.Raise(oRepCaseRepo.ErrNumber, , oRepCaseRepo.ErrDescription)
                        End If
                        '暂存不改变只读属性
                        If Not temporary Then
                            '刷新方案，方案的只读属性跟随方案状态
                            oCaseBook.IsReadonly = Not isNormalCase
                        End If
                        '检出
                        If (IsNew AndAlso isNormalCase) OrElse temporary Then
                            ' The case is checked out again after a new normal case or a temporary
                            ' save, so the book stays editable.
                            If Not g_oEMnew.CheckOut(oCaseBook.RcId, oCaseBook.WiId) Then
                                Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
                            End If
                        End If
                        '不是新建且不是暂存方案，检入
                        If Not IsNew AndAlso Not isNormalCase AndAlso Not temporary Then
                            ' An existing case that is no longer normal is checked in, matching
                            ' the read-only flag just set.
                            If Not g_oEMnew.CheckIn(oCaseBook.RcId, oCaseBook.WiId, False, True) Then
                                Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
                            End If
                        End If
                        DealMenuPrint()
                        ' Refreshes the caption so it shows the updated read-only and new state.
                        g_oOperator.ShowBookCaption(BookCaption_(oCaseBook.BookType, rcName, oCaseBook.IsReadonly, oCaseBook.IsNew, WiId1 <> ""), True)
                    End If
                End If
                If Not temporary Then

                    ' WiId1 is merged into sCurrentEvents through AppItemToList with
                    ' ACT_CASE_NEXTNEW; a non-empty list is then raised as a status-change
                    ' command.
                    PubFunc.AppItemToList(WiId1, sCurrentEvents, ACT_CASE_NEXTNEW, False)
                    If sCurrentEvents <> "" Then
                        m_ClientEvent.DealLCommand(CESEnum_IMesop.eStatusChange, , , , sCurrentEvents)
                    End If
                End If

                '结束正在显示消息
                EndShowMsg()

                ' Follow-up cases open only after the current book has been handled, and not when
                ' logging out or re-saving.
                If Not IsNeedLogOut AndAlso Not bResave AndAlso openfile <> "" Then
                    '打开保存后需要打开的方案
                    CaseNeedQuickOpen_(openfile, False)
                End If
                CaseSave_ = True
                ' Logout comes last, after events and follow-up opening.
                If IsNeedLogOut AndAlso Not temporary Then
                    m_ClientEvent.LogOut()
                End If
            End If
        End If
SaveDone:
        ' Reached after success, cancel, an ownership failure, a PreSave_gen abort and the error
        ' handler's Resume.
        oCaseBook.RemoveBigTable()
        ' In login-action sessions the caller is told the operation is done unless the user
        ' cancelled. For query-only or read-only books this happens only when closing was
        ' requested.
        If Len(g_sCmdLoginActionXml) > 0 AndAlso Not isCancle Then
            If oCaseBook.QryOnly Or oCaseBook.IsReadonly Then
                If thenClose Then
                    m_ClientEvent.ClosedOperaDone()
                End If
            Else
                '完成一个方案的特定动作就关掉方案
                m_ClientEvent.ClosedOperaDone()
            End If
        End If


        ' External-caller forms are closed here even after a cancel or an error. The caller
        ' reference is taken before CloseBook, and IsNeedCloseFlag prevents a second notification
        ' after the callback at the save step.
        If oCaseBook.IsCaxForm Then  '在方案里判断
            Dim ofrmCaller As Object
            ofrmCaller = oCaseBook.m_oCaxCaller
            If bClosed = False Then
                CloseBook(oCaseBook.FullName, True, False, bClosed, oCaseBook.FileName)  '关闭方案窗口
            End If

            If IsNeedCloseFlag = False Then   '尚未通知调用方
                If bClosed Then    '关闭窗口后，通知调用方
                    IsNeedCloseFlag = True
                    Call m_ClientEvent.CaxCaseExit_cli(ofrmCaller)

                End If

            End If

        End If


        oCaseBook = Nothing


#Disable Warning BC42353 ' switchSub。如果函数“CaseSave_”离开时并没有返回值，则会发生运行时错误。
        ' Keeps the normal path from falling into the error handler.
        Exit Function
#Enable Warning BC42353 ' switchSub。如果函数“CaseSave_”离开时并没有返回值，则会发生运行时错误。
SaveErrorHandler:
        '结束正在显示消息
        EndShowMsg()
        ' After the error is shown, Resume Next stops failures in the remaining cleanup from
        ' re-entering the handler. The return value keeps whatever was set before the error.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, Err.Source, True)
        On Error Resume Next
        '设置操作中的交互界面状态
        g_oOperator.Refreshing_gen = False
        cancel = True

        If thenClose Then
            ' When closing was requested, the user is asked whether to close anyway, with No as
            ' the default.
            If EchoQuestionInExcel(ResourceControl.LoadResString(SREnum_VeltaVia.QueryIfShutdown, CurrentLanguage), _
                                    MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2).Equals(System.Windows.Forms.DialogResult.Yes) Then
                CloseBook(oCaseBook.FullName, True, False, bClosed, "")
            End If
        End If
        ' Runs the shared SaveDone cleanup after an error.
        Resume SaveDone
    End Function


    '根据传入的方案集合，依次处理
 Private Sub CaseNeedQuickOpen_(ByVal openIds As String, Optional ByVal isAsynCall As Boolean = False)
  ' openIds holds entries separated by carriage returns, each a comma-separated field list.
  ' Example: "a,b" + CR + "c" opens two entries, {"a","b"} and {"c"}.
  If openIds = "" Then
   '无文件要打开
   Exit Sub
  End If
  If isAsynCall Then
   ' Asynchronous callers wait one second before the first open.
   System.Threading.Thread.Sleep(1000)
  End If
  Dim openInfoAfterSaves As String()

  Dim i As Integer
  Dim openfiles() As String

  openInfoAfterSaves = Split(openIds, Chr(&HD))
  For i = 0 To UBound(openInfoAfterSaves)
   openfiles = Split(openInfoAfterSaves(i), ",")
   ' Each entry's fields go to Opencase_ through Me.Invoke, in list order.
   Me.Invoke(New System.Threading.SendOrPostCallback(AddressOf Me.Opencase_), openfiles, False)
  Next

 End Sub
    ''' <summary>
    ''' An empty wiId creates a new case of the active book's type; otherwise rcId/wiId is opened.
    ''' The source book's details are captured first so it can be closed by its old name afterwards.
    ''' </summary>
    Private Sub CaseNextNew_(Optional ByVal rcId As String = "", Optional ByVal wiId As String = "")

        Dim isNextnew As Boolean
        Dim oCsBook As XlCaseBook
        isNextnew = Not (wiId = "")
        Dim bNeedRestoreWorkBench As Boolean
        Dim bannerId As Integer
        Dim frmUserDefineCaptionFileName As String
        Dim fromFileFullName As String
        Dim rtId As String
        fromFileFullName = m_oActBook.FullName
        frmUserDefineCaptionFileName = m_oActBook.FileName
        rtId = m_oActBook.RtId
        bNeedRestoreWorkBench = m_oActBook.NeedRestoreWorkBench '是否需要恢复工作台
        ' The restore-workbench flag is passed to the new book and cleared on the source, so
        ' closing the source does not restore the workbench.
        m_oActBook.NeedRestoreWorkBench = False
        oCsBook = m_oActBook
        bannerId = oCsBook.BannerId
        If Not isNextnew Then

            '新建方案
            NewCase(rtId, "", True, fromFileFullName, False, bNeedRestoreWorkBench, "", Nothing, bannerId, True)
        Else

            OpenCase(rcId, False, wiId, "", False, bNeedRestoreWorkBench, Nothing, True, False, bannerId, False, "", True, False, False, True, True)

        End If

        ' The source book is closed only after the new or next case has been opened.
        CloseBook(fromFileFullName, True, False, False, frmUserDefineCaptionFileName)
    End Sub

#End Region

End Class
