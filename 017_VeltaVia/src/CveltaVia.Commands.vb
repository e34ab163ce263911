' Command handlers that act on the workbook held in m_oActBook: case-book commands (attach a
' picture or link, pick a date, return a work item, insert or delete rows or columns, run rules)
' and template-book commands (remove or view a workflow, show rules, define tables, edit
' properties), plus creating a new case from a chosen template. Most handlers first check that
' m_oActBook is set and of the required BookType, then wrap each modal dialog by setting
' m_bShowDialog to True before it and False after it. File selection runs on a separate STA thread
' that leaves its result in m_sFileName for the caller to read after Join. Option Compare Text
' makes plain string comparisons here case-insensitive.
Option Compare Text

Imports System.Threading
Imports System.Windows.Forms

Partial Public Class CveltaVia

    ''' <summary>
    ''' Shared between threads: SelFile writes it on the worker thread, and ShowForm_SelectFile
    ''' reads it only after Join, so the read always sees the finished value.
    ''' </summary>
    Private m_sFileName As String


    ''' <summary>
    ''' Sends ESC to a child window of Excel on each pass, for as long as g_oOperator.IsUserNormal()
    ''' stays True, with at most 10 passes of 200 ms each, so it gives up after about 2 seconds.
    ''' </summary>
    Private Sub ExitExcelEditMode()
        Dim iWaitCount = 0

        While g_oOperator.IsUserNormal() AndAlso iWaitCount < 10
            ' Walks down two window levels by class name: first the "EXCEL7" child of the main
            ' Excel window, then that window's "EXCEL<" child, which is brought to the foreground
            ' to receive the keystroke.
            Dim pe2Hwnd = NativeMethods.FindWindowEx(AppInstance.ExcelAppHwnd, 0, "EXCEL7", Nothing)
            Dim pederftHwnd = NativeMethods.FindWindowEx(pe2Hwnd, 0, "EXCEL<", Nothing)
            NativeMethods.SetForegroundWindow(pederftHwnd)

            ' SendWait blocks until the keystroke has been processed, and the sleep that follows
            ' gives Excel time to react before the condition is checked again.
            System.Windows.Forms.SendKeys.SendWait("{ESC}")
            System.Threading.Thread.Sleep(200)
            iWaitCount += 1
        End While
    End Sub


    ''' <summary>
    ''' Uses the active field's FileExt as the dialog filter and its FileSizeLimit as the size
    ''' limit, then refreshes the picture-field menu after the attachment is added.
    ''' </summary>
    Private Sub CaseAddPic_()
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        Dim oCsBk As XlCaseBook
        oCsBk = m_oActBook
        Dim strFilter As String = oCsBk.ActF.FileExt
        Dim sFileSizeLimit As String = oCsBk.ActF.FileSizeLimit
        Dim sFileName As String
        ' An empty FileExt falls back to an image filter in "description|patterns" form, with the
        ' extensions separated by semicolons.
        If strFilter = "" Then strFilter = "图片文件(*.bmp;*.gif;*.jpg;*.jpeg;*.png)|*.bmp;*.gif;*.jpg;*.jpeg;*.png"
        m_bShowDialog = True
        sFileName = ShowForm_SelectFile(strFilter)
        m_bShowDialog = False
        ' An empty result means the dialog was cancelled; Len also returns 0 for Nothing.
        If Len(sFileName) = 0 Then Exit Sub
        oCsBk.AddPictureOrLink(sFileName, CESEnum_PicOrLink.EPic, sFileSizeLimit)
        Call PicFldMenuChange()

    End Sub


    '添加超链接
    Private Sub CaseAddLink_()
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        Dim bk As XlCaseBook = CType(m_oActBook, XlCaseBook)
        ' When the field accepts several files, the handler passes them to CaseMultiFile and shows
        ' no single-file dialog.
        If bk.ActF.IsMulti Then '此逻辑暂时只供Revit处理批量文件添加的临时逻辑
            CaseMultiFile(True, True)
            Exit Sub
        End If

        Dim strFilter As String = bk.ActF.FileExt  '文件类型
        Dim sFileName As String

        Dim sFileSizeLimit As String = bk.ActF.FileSizeLimit
        m_bShowDialog = True
        sFileName = ShowForm_SelectFile(strFilter)
        m_bShowDialog = False

        If Len(sFileName) = 0 Then Exit Sub
        bk.AddPictureOrLink(sFileName, CESEnum_PicOrLink.ELink, sFileSizeLimit)

    End Sub

    '解决MsgBox在异步调用插件时不能弹出的问题
    '声明一个线程变量，启动一个新的线程来处理这个文件操作
    '当选择文件为文件夹的时候直接显示该文件夹，并且没有选择文件的按钮
    Private Function ShowForm_SelectFile(ByVal filter As String) As String
        Dim oThread As New Thread(AddressOf SelFile)
        ' Common file dialogs need a single-threaded apartment, so the worker thread is set to STA
        ' before it starts.
        oThread.SetApartmentState(ApartmentState.STA)
        oThread.Start(filter)
        ' Join blocks the caller until the dialog closes and SelFile has stored its result.
        oThread.Join()
        Return Me.m_sFileName
    End Function

    Private Sub SelFile(ByVal filter As String)
        ' Cleared first so that an earlier selection never leaks into this call.
        Me.m_sFileName = ""
        ' Lets a filter use "或者" as its separator: "A或者B" becomes "A|B".
        Dim strFilter As String = Replace(filter, "或者", "|")
        ' bDir is True when the active table is laid out by row or by column, or when the field
        ' accepts several files.
        Dim bDir As Boolean = CType(m_oActBook, XlCaseBook).ActT.Style = CESEnum_TabStyle.byRow OrElse CType(m_oActBook, XlCaseBook).ActT.Style = CESEnum_TabStyle.byCol _
                            OrElse CType(m_oActBook, XlCaseBook).ActF.IsMulti
        Me.m_sFileName = ModFolder.SelectFileDlg(strFilter, "", True, "", DialogResult.OK, bDir)

    End Sub

    Private Sub CasePopDate_()
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub

        Dim bk As XlCaseBook = CType(m_oActBook, XlCaseBook)
        Dim bProtect As Boolean, dblPosX As Double, dblPosY As Double
        Dim dtValue As Object
        On Error GoTo ErrHandle
        ' Reads the current value before any change, so that if the popup is cancelled the field
        ' keeps its old value.
        dtValue = g_oOperator.GetFldValue()

        bk.DisableRefresh() '关闭刷新
        If Not g_oOperator.IsUserNormal() Then
            ' bProtect is True only if this call removed the protection, so protection is restored
            ' only in that case.
            bProtect = bk.UnProtectBook(False)
        End If

        ' DPI is measured once and cached; a value of 0 means it has not been measured yet, and a
        ' throwaway frmRun_Date supplies it.
        If ResourceControl.m_fDpiX = 0 Then
            Dim o As New frmRun_Date
            ResourceControl.GetDpi(o)
        End If
        ' dblPosX and dblPosY start at 0, are given to RunMacro together with the DPI, and are
        ' then used as the position of the date popup.
        g_oOperator.RunMacro(dblPosX, dblPosY, ResourceControl.m_fDpiX, ResourceControl.m_fDpiY)

        If bProtect Then
            bk.ProtectBook(0)
        End If

        m_bShowDialog = True
        If CMControl.PopDate(dblPosX, dblPosY, dtValue, bk.ActF.TimeFmt) Then
            g_oOperator.SetFldValue = dtValue
        End If
' Both the normal path and the error handler end here, and Resume Next stops a cleanup step from
' raising again.
ExitProc:
        On Error Resume Next
        m_bShowDialog = False

        If bk IsNot Nothing Then
            ' Pairs with the DisableRefresh call made before the popup.
            bk.EnableRefresh() '开启刷新
            g_oOperator.ReFreshCell(True)
            Return
        End If
        g_oOperator.ReFreshCell(True)
        Exit Sub
ErrHandle:
        On Error Resume Next
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "选择日期", True)
        Resume ExitProc
    End Sub

    Private Sub ReturnWi()

        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        Dim strSubject As String = ""
        Dim strMsgBody As String = ""


        Dim oCsBk As XlCaseBook
        oCsBk = CType(m_oActBook, XlCaseBook)
        '报告退件时，如果参数设置为退回时保存数据，保存文件
        If oCsBk.SaveRetData Then
            If Not oCsBk.PreSave_gen(True, Nothing, False, False) Then
                If oCsBk.ErrNumber <> 0 Then
                    Throw (New Exception("保存文件时出错，错误号：" & oCsBk.ErrNumber & "，错误描述：" & oCsBk.ErrDescription))
                End If
                Exit Sub
            End If
        End If

        ' strSubject and strMsgBody start empty; a back message is sent only if strSubject is
        ' non-empty after this call.
        If Not g_oEMnew.BackWorkItem(oCsBk.WiId, strSubject, oCsBk.RcId, oCsBk.RtId, oCsBk.KK, strMsgBody) Then
            Throw (New Exception("发送信息时出错，错误号：" & g_oEMnew.ErrNumber & "，错误描述：" & g_oEMnew.ErrDescription))
        End If
        PubFunc.AppItemToList(oCsBk.WiId, strSubject, "1", False) '将退件人员加入到快捷通讯录中

        If strSubject <> "" Then
            m_ClientEvent.MesSpecOperator(CESEnum_IMesop.EMesBackMsg, , , , strSubject, strMsgBody)
        End If

        ' Reached only after a successful return; the book is then closed by its full name.
        CloseBook(m_oActBook.FullName, True, False, False, "")

    End Sub

    '插入行 列
    Private Sub InsertRC(ByVal rcFlag As CESEnum_TabStyle)
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        Dim bk As XlCaseBook = CType(m_oActBook, XlCaseBook)
        '插行和列
        Dim strRcName As String = ResourceControl.LoadResString(RcSC.C_InsertRowOrCol & IIf(rcFlag = CESEnum_TabStyle.byRow, RcSC.C_Row, RcSC.C_Col))

        Dim sCount As String

        m_bShowDialog = True
        sCount = g_oOperator.InputBoxEx(strRcName, ResourceControl.LoadResString(RcSC.C_InputAddRc), 1)
        m_bShowDialog = False

        ' Cancel returns an empty string. "0" or "-3" is stopped below with a message, while "3"
        ' reaches InsertRow as the text "3".
        If Len(sCount) = 0 Then Exit Sub
        If Not IsNumeric(sCount) Then
            EchoMsgInExcel(ResourceControl.LoadResString(RcSC.C_PositiveInteger), MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        If CDbl(sCount) < 1 Then
            EchoMsgInExcel(ResourceControl.LoadResString(RcSC.C_AtLeatOne), MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        bk.InsertRow(rcFlag, 0, 0, sCount, Nothing, 0, False, False, True)
    End Sub

    '删除行/列
    Private Sub DeleteRC(ByVal rcFlag As CESEnum_TabStyle)
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        Dim bk As XlCaseBook = CType(m_oActBook, XlCaseBook)

        Dim strRcName As String = ResourceControl.LoadResString(RcSC.C_DeleteRowOrCol & IIf(rcFlag = CESEnum_TabStyle.byRow, RcSC.C_Row, RcSC.C_Col))
        ' The default button is No, so only an explicit Yes deletes anything.
        If Not EchoQuestionInExcel(strRcName, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2).Equals(DialogResult.Yes) Then Exit Sub

        bk.DeleteRC(rcFlag, 0, 0, Nothing, 0, True)
    End Sub

    Private Sub Rule_Apply()
        If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        On Error GoTo ErrorHandler

        Dim strCkRId As String = ""
        Dim strFdRId As String = ""
        Dim bk As XlCaseBook = CType(m_oActBook, XlCaseBook)
        m_bShowDialog = True


        ' The dialog returns two id strings; each non-empty one triggers its own step, so both
        ' steps may run, with Rule_Apply going first.
        CMControl.SelectRules(bk.RuleQrys, bk.RtId, strCkRId, bk.RuleUpdsManualExec, strFdRId)

        m_bShowDialog = False

        If Len(strCkRId) > 0 Then
            bk.Rule_Apply(strCkRId, False, True, False, Nothing, Nothing, "", Nothing, "")
        End If

        If Len(strFdRId) > 0 Then
            ' Cleared before ExecUpdate so that it treats this run as user-started.
            m_bIsRunByVBA = False '不是VBA调起的
            ExecUpdate(strFdRId)
        End If


        Exit Sub
ErrorHandler:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "运行自定义规则", True)
    End Sub


    '删除关联工作流程
    Private Sub RemoveWorkFlow()
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkTmp Then Exit Sub

        ' With a YesNo box, any answer other than No goes on to the removal.
        If EchoQuestionInExcel(ErrorControl.ErrMsg(24576, m_oActBook.RtName), MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2).Equals(DialogResult.No) Then Exit Sub

        ' The wait message is shown only around the server call, and EndShowMsg runs before any
        ' result is reported.
        BeginShowMsg(ResourceControl.LoadResString(RcSC.C_DeleteWfSCT, RcSC.C_PleaseWait))
        Dim bRet As Boolean = g_oEMnew.RemoveWf(m_oActBook.RtId)
        EndShowMsg()
        If bRet Then
            EchoMsgInExcel(ResourceControl.LoadResString(RcSC.C_DeleteWfOk, RcSC.C_Warning), MessageBoxIcon.Information)
        ElseIf g_oEMnew.ErrNumber <> 0 Then
            EchoMsgInExcel(g_oEMnew.ErrDescription, MessageBoxIcon.Exclamation)
        End If
    End Sub

    '查看关联工作流程
    Private Sub ShowWorkFlow()
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkTmp Then Exit Sub

        m_bShowDialog = True

        Call CMControl.ShowWorkFlow(m_oActBook.RtId, m_oActBook.RtName)
        m_bShowDialog = False

    End Sub

    Public Sub ShowRules()
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkTmp Then Exit Sub

        m_bShowDialog = True
        m_ClientEvent.ShowRules(m_oActBook.RtId, m_oActBook.RtName)
        m_bShowDialog = False

    End Sub

    '定义("修改")表
    Private Sub DefineTables()
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkTmp Then Exit Sub

        Dim oGenBk As XlTmpBook, bCloseFlag As Boolean
        Dim strFDstRng As String = "", strTDstRng As String = ""

        oGenBk = CType(m_oActBook, XlTmpBook)
        ' BeforeDefFlds can veto the command; when it sets bCloseFlag, the template must first be
        ' saved with the returned ranges, and a failed save stops the command.
        If Not oGenBk.BeforeDefFlds(bCloseFlag, strFDstRng, strTDstRng) Then Exit Sub
        If bCloseFlag Then If Not TmpSave_("", "", _
            oGenBk.FileFormat, strFDstRng, strTDstRng, False, False, False) Then Exit Sub

        Dim rtId = oGenBk.RtId
        Dim bTabRngChanged As Boolean = False
        Dim strDeleteIds As String = ""
        m_bShowDialog = True
        Call Me.ShowTables(rtId, strDeleteIds, bTabRngChanged)
        m_bShowDialog = False
        ' Only changed table ranges mark the book for saving and sync the field ranges back into
        ' the book.
        If bTabRngChanged Then
            oGenBk.NeedSave = True
            Call SyncFldRng_2_book(0)
        End If

    End Sub

    ''' <summary>
    ''' Thin wrapper that passes deleteIds and tabRngChanged back to DefineTables through ByRef.
    ''' </summary>
    Private Sub ShowTables(ByVal rtId As String, ByRef deleteIds As String, ByRef tabRngChanged As Boolean)
        CMControl.ShowTables(rtId, deleteIds, tabRngChanged)
    End Sub


    '修改模板小版本属性
    Private Sub TmpProp(ByVal tabIndex As Integer)
        Dim strRtId As String, strRtName As String, oEsUserRepo As ESUserRepo
        ' The empty Catch swallows every exception, including the one raised when RefreshUiCustom
        ' fails, so failures end the method with no message.
        Try
            If m_oActBook Is Nothing Then Exit Sub
            If m_oActBook.BookType <> CESEnum_BookType.BkTmp Then Exit Sub
            strRtId = m_oActBook.RtId
            strRtName = m_oActBook.RtName


            '还是采用显式同步的方法
            m_bShowDialog = True
            CMControl.TmpProp(strRtId, strRtName, tabIndex)
            m_bShowDialog = False

            '更新用户设置信息，常用模板。最近选择的文件  快捷键设定
            oEsUserRepo = New ESUserRepo
            ' After the properties dialog closes, goUser is reloaded from the repository so that
            ' its recent lists and shortcuts are current before they are written out.
            oEsUserRepo.Connect(g_newConnState, "", "")
            If Not oEsUserRepo.RefreshUiCustom(goUser) Then
                Err.Raise(oEsUserRepo.ErrNumber,, oEsUserRepo.ErrDescription)
            End If
            '最近报告模板，最近填写报告模板 快捷键
            g_oOperator.SetFldValue(goUser.RecentDgnTmps)
            g_oOperator.SetFldValue(goUser.RecentFillTmps)
            g_oOperator.SetFldValue(goUser.ShortCuts)

            ' Under Option Compare Text, a new name that differs only in letter case, such as
            ' "Report" and "report", counts as equal and is not applied.
            If tabIndex = 0 AndAlso m_oActBook.RtName <> strRtName Then m_oActBook.RtName = strRtName
        Catch ex As Exception

        End Try
    End Sub

    '报告新增
    Private Sub CaseNew()
        ' Exceptions from selection or creation are swallowed; NewCase runs only when the template
        ' selection returned True.
        Try
            Dim strRtId As String = "", strRtName As String = ""
            Dim bRet As Boolean

            m_bShowDialog = True
            bRet = ShowForm_SelectTmpToFill(strRtId, strRtName)
            m_bShowDialog = False

            If Not bRet Then Exit Sub
            NewCase(strRtId, strRtName, True, "", False, True, "", Nothing, -1)
        Catch ex As Exception

        End Try
    End Sub


    '选择模板填写报告
    Private Function ShowForm_SelectTmpToFill(ByRef rtId As String, ByRef rtName As String) As Boolean
        Try
            Dim tmps As New cTmps
            ' The query result replaces the empty cTmps just created; an empty list stops with a
            ' message.
            tmps = SimpleQry.GetTmps(g_newConnState.loginInfo.userId, g_newConnState.loginInfo.agentId, True) '获取人员的模板
            If tmps.Count = 0 Then
                EchoMsgInExcel(ResourceControl.LoadResString(RcSC.C_NoTmpCanBeReport, RcSC.C_Information), MessageBoxIcon.Exclamation)
                Return False
            End If
            Dim strRecentFillTmps As String = goUser.RecentFillTmps

            ' Keeps only the text before the first line feed: "A" & vbLf & "B" gives "A". A line
            ' feed at position 1 makes InStr return 1, which is not greater than 1, so the string
            ' is kept whole.
            If InStr(strRecentFillTmps, vbLf, CompareMethod.Text) > 1 Then
                strRecentFillTmps = Split(strRecentFillTmps, vbLf, , CompareMethod.Text)(0)
            End If

            Return CMControl.ShowForm_SelectTmpToFill(tmps, strRecentFillTmps, rtId, rtName, False)
        Catch ex As Exception
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, ex.Message, "", True)
            Return False
        End Try

    End Function

End Class
