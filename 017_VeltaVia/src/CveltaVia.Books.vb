' Opens a template from the repository and registers the workbook objects that wrap open books.
' TmpOpen_ checks the file out into the session's working folder and updates the recent list. It
' then calls RegNewBook, which uses RegNewBook_ and BookNew_ to create or reuse the active book
' object (m_oActBook) before PreOpenFile runs. With screen updating, sheet events and
' auto-calculation switched off, TmpOpen_ either initialises sheet info or syncs field ranges, and
' afterwards restores only the settings it turned off. The class also builds captions, shows
' signature pictures, gathers fingerprint templates, checks workflow rules before a temporary
' save, and wraps message boxes.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Windows.Forms

Partial Public Class CveltaVia

    Friend Sub TmpOpen_(ByVal rtId As String, Optional ByVal rtName As String = "", Optional ByVal fileName As String = "", Optional ByVal isNew As Boolean = False, Optional ByVal recent As Boolean = True)
        ' These flags start False so that, if an exception is thrown before a setting is switched
        ' off, the Finally block leaves that setting alone.
        Dim bChgSheetEvents As Boolean
        Dim bScreenUpdating As Boolean
        Dim isAutoCalcBefore As Boolean = False
        bScreenUpdating = False
        Dim activeHwnd As Integer = 0
        bChgSheetEvents = False
        Try
            Dim oRepo As New cTmpRepo
            oRepo.Connect(g_newConnState, "", "")
            Dim fileFormat As Integer = AppInstance.XlFileFormat
            ' The checkout target folder is workDir and sesId joined by a backslash. The third
            ' argument is True only for an existing template (isNew False). If CheckOut fails,
            ' Exit Sub still runs the Finally block.
            If Not oRepo.CheckOut(rtId, rtName, Not isNew, g_newConnState.loginInfo.workDir & "\" & g_newConnState.loginInfo.sesId, fileName, fileFormat) Then
                EchoError(AppInstance.ExcelAppHwnd, oRepo.ErrNumber, oRepo.ErrDescription, "文件检出发生错误。", True)
                Exit Sub
            End If

            ' A non-zero error after a successful checkout is reported as a format conversion
            ' error but does not stop the open.
            If oRepo.ErrNumber <> 0 Then
                EchoError(AppInstance.ExcelAppHwnd, oRepo.ErrNumber, oRepo.ErrDescription, "格式转换时发生的错误。", True)
            End If

            ' The template is added to the recent list before the book is registered, so it stays
            ' listed even if a later step fails.
            goUser.AddRecentTmp(Enum_URecType.URecType_Tmp, rtId, rtName)

            CMControl.UpdateGlobalVariable()

            ' recent only controls whether the list is persisted through SaveOperator;
            ' AddRecentTmp above runs either way.
            If recent Then
                g_oOperator.SaveOperator(goUser.RecentDgnTmps)
            End If

            Dim isSaveAs As Boolean
            ' An empty fileName selects save-as mode for the registered book.
            isSaveAs = (fileName = "")

            ' The value returned here is kept so that Finally turns screen updating back on only
            ' when this call reports it.
            bScreenUpdating = g_oOperator.ScreenUpdating(False)
            '打开对象模型
            If Not RegNewBook(CESEnum_BookType.BkTmp, fileName, rtId, rtName, isSaveAs, , , isNew, , , , , , , , , , fileFormat, , True) Then
                ' When RegNewBook fails, it has already called AfterClose for this file name, so
                ' the method simply leaves.
                Exit Sub
            End If

            bChgSheetEvents = g_oOperator.ChgSheetEvents(False)

            Dim bkCaption As String
            bkCaption = BookCaption_(CESEnum_BookType.BkTmp, rtName)

            '保存当前的状态，退出时不改变。
            activeHwnd = AppInstance.ExcelAppHwndAtOpening
            ' The window handle captured at opening is passed to the client event and reactivated
            ' by AppInstance.Active in Finally.
            m_ClientEvent.AppInstance_ExcelAppHwndAtOpening(activeHwnd)

            g_oOperator.AppCaption(bkCaption)
            '先显示，以解决选中的单元格不见了的问题
            ActiveActBook(True)
            If Not isNew Then
                BeginShowMsg(LoadResString(11754, "正在打开..."))
            End If

            ' Auto-calculation stays off while sheet info or field ranges are written; Finally
            ' runs one Calculate(True) only if this call returned True.
            isAutoCalcBefore = g_oOperator.AutoCalc(False)
            ' A new template gets its sheet info initialised, while an existing one has its field
            ' ranges synced into the book.
            If isNew Then
                TmpSaveShInfo_()
            Else
                SyncFldRng_2_book(0)
            End If
        Catch ex As Exception
            ' The exception is reported with code -4490 and is not rethrown, so the caller gets a
            ' normal return either way.
            ActiveActBook(False)
            EchoError(ex, -4490, "打开时发生的错误。", AppInstance.ExcelAppHwnd)
        Finally
            ' EndShowMsg runs even when BeginShowMsg was skipped for a new template.
            EndShowMsg()
            If isAutoCalcBefore Then
                g_oOperator.Calculate(True)
            End If
            If bScreenUpdating Then
                g_oOperator.ScreenUpdate(True)
            End If
            If bChgSheetEvents Then
                g_oOperator.HandleSheetEvent(True)
            End If
            AppInstance.Active(activeHwnd, 0)
            m_ClientEvent.AppInstance_Active(0)

            Dim resultFileName As String
            Dim orignalFileName As String
            ' When fileName is non-empty, the window caption becomes its bare file name unless the
            ' two already match ignoring case. For example, "dir\plan.xls" yields "plan.xls",
            ' which replaces "模板：plan" set earlier but leaves "PLAN.XLS" unchanged. An empty
            ' fileName keeps the caption.
            resultFileName = System.IO.Path.GetFileName(fileName)
            orignalFileName = g_oOperator.AppCaption()
            If Not String.IsNullOrEmpty(resultFileName) AndAlso String.Compare(resultFileName, orignalFileName, True) <> 0 Then
                g_oOperator.AppCaption(resultFileName)
            End If

            ' SetForegroundWindowForWPS is called only when the operator's AutoUnFreeze is set.
            If g_oOperator.AutoUnFreeze Then
                SetForegroundWindowForWPS()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Template books are looked up in m_oBooks by file name and reused, while case books are
    ''' always created new. The resulting book becomes m_oActBook.
    ''' </summary>
    Private Sub BookNew_(ByVal bkType As CESEnum_BookType, ByVal fileName As String, ByVal rtId As String, ByRef rtName As String, Optional ByVal isNewFile As Boolean = False, Optional ByVal isNew As Boolean = False, Optional ByVal fileFormat As CESEnum_fileFormat = CESEnum_fileFormat.Xls, Optional ByVal needRestoreWorkBench As Boolean = False)
        Dim book As XlBook = Nothing
        If bkType = CESEnum_BookType.BkTmp Then
            ' A reused template book is made active as it is, so the rtId, rtName and flags passed
            ' in are not applied to it.
            If m_oBooks.Exists(fileName) Then
                m_oActBook = m_oBooks.Item(fileName)
                Exit Sub
            End If
            Dim tmpBook As New XlTmpBook
            book = tmpBook
        ElseIf bkType = CESEnum_BookType.BkCase Then
            Dim caseBook As New XlCaseBook
            book = caseBook
        End If
        With book
            .FullName = fileName
            .RtId = rtId
            ' FullName and RtId are assigned before Init and the remaining properties after it;
            ' keep this order when adding properties.
            .Init(g_oEMnew.localConn, g_oOperator)
            .RtName = rtName
            .IsNewFile = isNewFile
            .IsNew = isNew
            .FileFormat = fileFormat
            .NeedRestoreWorkBench = needRestoreWorkBench

        End With
        ' A book with an empty name is not stored here. RegNewBook adds it to m_oBooks after
        ' PreOpenFile if its FullName is still empty.
        If Not String.IsNullOrEmpty(fileName) Then
            m_oBooks.Add(book)
        End If

        m_oActBook = book
    End Sub
    ''' <summary>
    ''' Builds the book object first and then asks the operator to pre-open the file. Returns False
    ''' after AfterClose when PreOpenFile refuses, and True once the book is in m_oBooks and the
    ''' operator's book properties are initialised.
    ''' </summary>
    Private Function RegNewBook(ByVal bkType As CESEnum_BookType, ByVal fileName As String, ByVal rtId As String, ByRef rtName As String, _
                      Optional ByVal isNewFile As Boolean = False, Optional ByVal kk As String = "", Optional ByVal rcId As String = "", _
                      Optional ByVal isNew As Boolean = False, Optional ByVal wiId As String = "", Optional ByVal wftId As Integer = 0, _
                      Optional ByVal wftName As String = "", Optional ByVal piId As String = "", Optional ByVal isReadonly As Boolean = False, _
                      Optional ByVal wiIsTempSaved As Boolean = False, Optional ByVal isFirst As Boolean = False, Optional ByVal logoutAfterCommit As Boolean = False, _
                      Optional ByVal saveRetData As Boolean = False, Optional ByVal fileFormat As CESEnum_fileFormat = CESEnum_fileFormat.Xls, Optional ByVal isCaxForm As Boolean = False, _
                      Optional ByVal needRestoreWorkBench As Boolean = False, Optional ByVal caller As Object = Nothing, Optional ByVal wiIsReadOnly As Boolean = False, _
                      Optional ByVal bannerId As Integer = -1, Optional ByVal canUpd As Boolean = False, Optional ByVal canRedo As Boolean = False) As Boolean
        RegNewBook_(bkType, fileName, rtId, rtName, isNewFile, kk, rcId, isNew, wiId, wftId, wftName, piId, isReadonly, _
                                            wiIsTempSaved, isFirst, logoutAfterCommit, saveRetData, fileFormat,
                                             isCaxForm, needRestoreWorkBench, caller, wiIsReadOnly, bannerId, canUpd, canRedo)
        Dim ret As Object
        ret = g_oOperator.PreOpenFile(g_newConnState.loginInfo.workDir & "\" & g_newConnState.loginInfo.sesId, fileName, bkType)

        ' ret is an Object, and Option Strict Off lets Not convert it to Boolean at run time.
        If Not ret Then
            AfterClose(fileName)
            Return False
        End If

        ' This picks up books that BookNew_ left out of m_oBooks because their name was empty.
        If String.IsNullOrEmpty(m_oActBook.FullName) Then
            m_oActBook.FullName = fileName
            m_oBooks.Add(m_oActBook)
        End If
        InitOperatorBookProp(bkType)

        Return True
    End Function

    Private Sub RegNewBook_(ByVal bkType As CESEnum_BookType, ByVal fileName As String, ByVal rtId As String, ByRef rtName As String, _
                      Optional ByVal isNewFile As Boolean = False, Optional ByVal kk As String = "", Optional ByVal rcId As String = "", _
                      Optional ByVal isNew As Boolean = False, Optional ByVal wiId As String = "", Optional ByVal wftId As Integer = 0, _
                      Optional ByVal wftName As String = "", Optional ByVal piId As String = "", Optional ByVal isReadonly As Boolean = False, _
                      Optional ByVal wiIsTempSaved As Boolean = False, Optional ByVal isFirst As Boolean = False, Optional ByVal logoutAfterCommit As Boolean = False, _
                      Optional ByVal saveRetData As Boolean = False, Optional ByVal fileFormat As CESEnum_fileFormat = CESEnum_fileFormat.Xls, Optional ByVal isCaxForm As Boolean = False, _
                      Optional ByVal needRestoreWorkBench As Boolean = False, Optional ByVal caller As Object = Nothing, Optional ByVal wiIsReadOnly As Boolean = False, _
                      Optional ByVal bannerId As Integer = -1, Optional ByVal canUpd As Boolean = False, Optional ByVal canRedo As Boolean = False)
        ' BkGeneral creates no book object, so m_oActBook keeps whatever book was active before.
        If bkType = CESEnum_BookType.BkGeneral Then
            Exit Sub
        End If

        BookNew_(bkType, fileName, rtId, rtName, isNewFile, isNew, fileFormat, needRestoreWorkBench)

        If bkType = CESEnum_BookType.BkTmp Then
            Exit Sub
        End If

        Dim oBook As XlCaseBook
        ' The implicit downcast relies on Option Strict Off and on BookNew_ having created an
        ' XlCaseBook for BkCase.
        oBook = m_oActBook

        Dim oRepo As New ESTmpSafeRepo, sTmpPwd As String = ""
        oRepo.Connect(g_newConnState, "", "")
        ' The session's template password is fetched and stored in g_sTmpPwd before the case book
        ' is initialised. A failure raises the repository error, which propagates out of
        ' RegNewBook to its caller.
        If Not oRepo.GetPwd(g_newConnState.loginInfo.sesId, sTmpPwd) Then
            Err.Raise(oRepo.ErrNumber, , oRepo.ErrDescription)
        End If
        g_sTmpPwd = sTmpPwd

        With oBook
            .KK = kk
            .RcId = rcId
            .WiId = wiId
            .WftId = wftId
            .WftName = wftName
            .PiId = piId
            .IsReadonly = isReadonly
            .WiIsTempSaved = wiIsTempSaved
            .IsFirst = isFirst
            .LogoutAfterCommit = logoutAfterCommit

            .SaveRetData = saveRetData

            .IsCaxForm = isCaxForm

            .WiIsReadOnly = wiIsReadOnly

            .BannerId = bannerId

            ' rtName is ByRef, so a name read from the book here also flows back to RegNewBook's
            ' caller.
            If rtName.Length = 0 Then
                rtName = .GetRtName()
            End If

            .RtName = rtName

            ' InitTables_ must succeed before InitForRule, InitTmpProp and GetAcl run; on failure
            ' the book's own error is raised.
            If Not .InitTables_ Then
                Err.Raise(oBook.ErrNumber, , oBook.ErrDescription)
            End If

            .InitForRule()

            .InitTmpProp()
            .GetAcl()
            .m_oCaxCaller = caller

            .CanUpd = canUpd
            .CanRedo = canRedo
        End With
    End Sub

    ''' <summary>
    ''' Only template books are handled. The sheet info is initialised for the active book's RtId
    ''' using the operator's template password, and any failure is raised to TmpOpen_'s Catch.
    ''' </summary>
    Private Sub TmpSaveShInfo_()
        If m_oActBook.BookType <> CESEnum_BookType.BkTmp Then
            Exit Sub
        End If

        Dim rtId As String

        Dim sTmpPwd As String
        sTmpPwd = g_oOperator.TmpPwd()

        rtId = m_oActBook.RtId

        If Not g_oEMnew.TmpInitSheetInfo(rtId, sTmpPwd) Then
            Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
        End If
    End Sub

    ''' <summary>
    ''' The caption prefix depends on the book type. Types other than template and case get an empty
    ''' caption.
    ''' </summary>
    Private Function BookCaption_(ByVal bkType As CESEnum_BookType, ByVal rtName As String, Optional ByVal isReadOnly As Boolean = False, Optional ByVal isNewcase As Boolean = False, Optional ByVal hasWi As Boolean = False) As String
        If bkType = CESEnum_BookType.BkTmp Then
            BookCaption_ = LoadResString("模板：") + rtName
        ElseIf bkType = CESEnum_BookType.BkCase Then
            ' For case books, read-only takes precedence over new, and new over hasWi. For
            ' example, isReadOnly False, isNewcase False and hasWi True gives "处理：" plus rtName.
            If isReadOnly Then
                BookCaption_ = LoadResString("案件：") + rtName
            Else
                If isNewcase Then
                    BookCaption_ = LoadResString("新建：") + rtName
                ElseIf hasWi Then
                    BookCaption_ = LoadResString("处理：") + rtName
                Else
                    BookCaption_ = LoadResString("查看：") + rtName
                End If
            End If
        Else
            BookCaption_ = ""
        End If

        ' In MDI mode, every "! - " and "-[" substring is removed from the caption.
        If g_oOperator.MDIMode() Then
            BookCaption_ = BookCaption_.Replace("! - ", "").Replace("-[", "")
        End If
    End Function
    '显示图片
    Private Sub ShowPic()
        ' Acts only on a case book whose active field is visible and of signature ID base type.
        ' The picture path comes from GetPicPath and is opened through the operator's Shell, and
        ' an empty path does nothing.
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        On Error GoTo L2

        Dim bk As XlCaseBook
        bk = m_oActBook

        If bk.ActF Is Nothing Then
            Exit Sub
        End If

        Dim f As XlField
        f = bk.ActF
        If f.isHidden Then
        ElseIf f.CtlType <> CESxlEnum_ctlType.eXlHidden Then
            If f.BaseType = CESEnum_BaseType.eSigatureID Then
                Dim sPath As String
                sPath = bk.GetPicPath(g_oEMnew)
                If sPath = "" Then
                ElseIf sPath <> "" Then
                    g_oOperator.Shell(sPath)
                End If
            End If
        End If

L1:
        On Error Resume Next
        bk = Nothing
        f = Nothing

        Exit Sub
L2:
        ' The error is reported, and Resume L1 clears it before the cleanup runs.
        EchoError(Err.Number, Err.Description, "显示图片时发生错误。", True, 0)
        Resume L1
    End Sub
    ''' <summary>
    ''' Unprotects the case book and disables refresh while GetFingerTemplate runs, with
    ''' m_bShowDialog set True for that time.
    ''' </summary>
    Private Sub GatherFpTmp()
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub

        On Error GoTo L1

        Dim oBook As XlCaseBook
        oBook = m_oActBook

        oBook.DisableRefresh()
        oBook.UnProtectBook(False)
        m_bShowDialog = True
        oBook.GetFingerTemplate()

L0:
        ' Cleanup runs on success and after an error. Resume Next ensures a failure in ProtectBook
        ' cannot stop refresh from being re-enabled or m_bShowDialog from being cleared.
        On Error Resume Next
        If Not (oBook Is Nothing) Then
            oBook.ProtectBook(0)
        End If

        If Not (oBook Is Nothing) Then
            oBook.EnableRefresh()
        Else
            g_oOperator.ScreenUpdate(True)
        End If
        m_bShowDialog = False
        Exit Sub
L1:
        EchoError(Err.Number, Err.Description, "获取指纹模版时发生错误。", True, 0)
        Resume L0
    End Sub

    ''' <summary>
    ''' Returns False, with errMsg set, whenever a workflow rule forbids a temporary save. Otherwise
    ''' it returns the result of CaseSave_.
    ''' </summary>
    Private Function SaveTemp(Optional ByRef errMsg As String = "", Optional ByVal thenClose As Boolean = False, Optional ByVal saveChoice As Boolean = True, Optional ByVal askfillNext As Boolean = True) As Boolean
        Dim oCase As XlCaseBook
        Dim oTask As New cWfTask
        Dim oRepo As New cWorkflowRepo
        oCase = m_oActBook

        oRepo.Connect(g_newConnState, "", "")

        ' A read-only case or one without a work item is refused before the repository is queried.
        If oCase.IsReadonly OrElse oCase.WiId = "" Then
            errMsg = LoadResString("由于您没有处理案件的权利，因此无法保存到流程暂存区。")
        Else
            ' The task is looked up by the case's WftId. A missing task, concurrent manual mode or
            ' NoTempSave each put a specific message into errMsg.
            oTask = oRepo.GetOneTask(oCase.WftId, False)
            If oTask Is Nothing Then
                errMsg = oRepo.ErrDescription
            ElseIf oTask.Flag = CESEnum_wftaskCoManner.eWftcConcurrent Then
                errMsg = (LoadResString("该工作处于并行手工模式，不支持流程暂存区"))
            ElseIf oTask.NoTempSave Then
                errMsg = (LoadResString("该工作配置不允许暂存"))
            Else
                ' The third argument, True, is what makes CaseSave_ perform a temporary save
                ' rather than a normal one.
                SaveTemp = CaseSave_(thenClose, saveChoice, True, askfillNext, False, False)
            End If
        End If

        oTask = Nothing
        oCase = Nothing
    End Function

    Private Sub BeginShowMsg(ByVal msg As String)
        CMControl.BeginShowMsg(msg)
    End Sub

    Private Sub EndShowMsg()
        CMControl.EndShowMsg()
    End Sub

    Private Sub EchoMsgInExcel(ByVal msg As String, Optional ByVal icon As MessageBoxIcon = MessageBoxIcon.Information)
        ' An information dialog with only an OK button, titled with the "提示" resource string.
        EchoMsg(msg, MessageBoxButtons.OK, LoadResString("提示"), icon, MessageBoxDefaultButton.Button1)
    End Sub

    Private Function EchoQuestionInExcel(ByVal msg As String, ByVal buttons As MessageBoxButtons, Optional ByVal defaultButton As MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button2) As DialogResult
        ' No icon is shown, the second button is the default unless one is passed, and the button
        ' the user pressed is returned.
        EchoQuestionInExcel = EchoMsg(msg, buttons, LoadResString("问题"), MessageBoxIcon.None, defaultButton)
    End Function

End Class
