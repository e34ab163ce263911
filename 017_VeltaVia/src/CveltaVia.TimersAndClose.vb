' Schedules timed saves and a timed query through SetTimer/KillTimer, and also handles rule
' application, state queries, clipboard paste, form preloading, recent-template saving and book
' closing for the active case book. Timed saves are kept in a SortedList keyed by due time, each
' value a comma-joined list of book names. Only one timer is armed at a time, always for the
' earliest key. When that timer fires, ExecTimingSave takes every entry that is due, re-arms the
' timer for the next key, then saves each book. During each save it swaps m_oActBook and the
' book's CloseAfterSave setting, and it restores both afterwards.
Option Compare Text
Option Explicit On

Partial Public Class CveltaVia

    ''' <summary>
    ''' Raised by CloseBook after a close, but only when g_sCmdLoginActionXml is not empty.
    ''' </summary>
    Public Event onCloseExcel As onCloseExcelEventHandler

    ''' <summary>
    ''' RuleCutApply clears this before it calls ExecUpdate.
    ''' </summary>
    Private m_bIsRunByVBA As Boolean

#Region "定时查询"
    '定时器ID
    '记录定时器到时后待执行的函数
    Private m_oTimeDelegate As callBack

    '杂项送审查询-移除定时器
    Private Sub RemoveTimer()
        ' A zero ID means no query timer is armed. The ID is reset only after KillTimer returns,
        ' so if KillTimer throws the old ID is kept.
        If m_iTimerID <> 0 Then
            Try
                KillTimer(0, m_iTimerID)
                m_iTimerID = 0
            Catch ex As Exception
                EchoError(ex, , , AppInstance.ExcelAppHwnd)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' 杂项送审查询-设置定时器
    ''' </summary>
    ''' <param name="execTime"></param>
    ''' <remarks></remarks>
    Private Sub SetTime(ByVal execTime As Date)
        Try
            If m_oTimeDelegate Is Nothing Then
                m_oTimeDelegate = AddressOf ExecTimeQry
            End If
            ' The interval is whole seconds to execTime turned into milliseconds; a time 90 s
            ' ahead gives 90000.
            m_iTimerID = SetTimer(0, 0, DateDiff(DateInterval.Second, Now, execTime) * 1000, m_oTimeDelegate)
        Catch ex As Exception
            EchoError(ex, , , AppInstance.ExcelAppHwnd)
        End Try
    End Sub
#End Region

#Region "延时存储"
    '定时器列表，按日期升序排列
    Private m_oExecTimingSaveBySort As SortedList
    '查询计时器ID
    Private m_iTimingSaveID As Integer
    '记录定时器到时后待执行的函数
    Private m_oTimingSaveDelegate As callBack

    ''' <summary>
    ''' 执行到期的定时存储操作
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub ExecTimingSave()
        ' With nothing queued there is nothing to do, and the timer state is left as it is.
        If m_oExecTimingSaveBySort.Count = 0 Then
            Exit Sub
        End If

        Dim bDisableInterface As Boolean = False
        Dim bDisableAlert As Boolean = False
        Dim bDisableScreenUpdating As Boolean
        Dim bEnableEvents As Boolean
        Dim bCloseAfterSave As Boolean
        Dim sMsg As String = ""
        Dim oActBookBak As XlBook = Nothing
        Dim bActBookSaved As Boolean = False

        Try
            'VBA运行中不处理
            If g_oOperator.EvaluateVBA() Then
                ' While VBA is running the queue is left untouched, so the entries stay due for a
                ' later call.
                Exit Sub
            End If

            Dim sTimer As String
            Dim oTimer As Object
            Dim aExecFullName As String()
            Dim oBook As XlCaseBook

            Dim i As Integer
            Dim sExecBooks As String = ""
            ' One snapshot of the time is used both for the due check and for every book's
            ' ExecTimingSave, so all books in one pass see the same time.
            Dim oCurTime As Date = Now
            Dim bIsValid As Boolean = True
            '遍历找出所有符合时间的任务
            Do While bIsValid AndAlso m_oExecTimingSaveBySort.Count > 0
                ' Entries are drained from the front while their key is not after now. With keys
                ' 10:00:00, 10:00:05 and 10:00:30 and now at 10:00:05, the first two are merged
                ' and removed, and the loop stops at the third.
                bIsValid = DateDiff(DateInterval.Second, CDate(m_oExecTimingSaveBySort.GetKey(0)), oCurTime) >= 0
                If bIsValid Then
                    oTimer = m_oExecTimingSaveBySort.GetByIndex(0)
                    MergeSet(sExecBooks, CStr(oTimer), ",")
                    m_oExecTimingSaveBySort.RemoveAt(0)
                End If
            Loop

            ' If the timer fired before any key was due, the method returns without re-arming the
            ' timer.
            If Len(sExecBooks) = 0 Then
                Exit Sub
            End If
            '移除定时器
            RemoveTimingSaveTimer()
            ' The timer is re-armed for the next pending key before any saving starts, so a failed
            ' save cannot lose the later schedule.
            If m_oExecTimingSaveBySort.Count > 0 Then
                Call SetTimingSaveTime(CDate(m_oExecTimingSaveBySort.GetKey(0)))
            End If

            '按工作簿执行
            aExecFullName = Split(sExecBooks, ",")
            ' The returned flags decide whether Finally calls DisableAlerts(True) and
            ' DisableScreenUpdating(True) again. If this block throws, the flags stay False.
            Try
                bDisableAlert = g_oOperator.DisableAlerts(False)
                bDisableScreenUpdating = g_oOperator.DisableScreenUpdating(False)
            Catch ex As Exception
            End Try
            ' The message is read before saving and shown again in Finally.
            sMsg = g_oOperator.GetMessage()
            oActBookBak = m_oActBook
            ' Finally restores m_oActBook only once this backup has been taken, so the early exits
            ' above never change it.
            bActBookSaved = True
            For i = 0 To UBound(aExecFullName)
                Try
                    oBook = CType(m_oBooks.Item(aExecFullName(i)), XlCaseBook)
                    If Not oBook Is Nothing Then
                        sTimer = oBook.FullName
                        ' Only books that g_oOperator still reports as open are saved. m_oActBook
                        ' points at each one during its save.
                        If g_oOperator.HasSameBook(oBook.FileName) Then
                            m_oActBook = oBook
                            ' CloseAfterSave is forced to False only for the timed save and then
                            ' put back. If the save throws, the value is still put back and the Catch
                            ' also resets the book's timing save.
                            bCloseAfterSave = CType(m_oActBook, XlCaseBook).TmpProp.CloseAfterSave
                            CType(m_oActBook, XlCaseBook).TmpProp.CloseAfterSave = False
                            Try
                                oBook.ExecTimingSave(oCurTime)
                            Finally
                                CType(m_oActBook, XlCaseBook).TmpProp.CloseAfterSave = bCloseAfterSave
                            End Try
                        End If
                    End If
                Catch ex As Exception
                    ' A failure on one book is reported and that book's timing save is reset, and
                    ' the loop goes on to the next book.
                    EchoError(ex, , "ExecTimingSave", AppInstance.ExcelAppHwnd)
                    oBook.InitTimingSave()
                End Try
            Next
        Catch ex As Exception
            EchoError(ex, , "ExecTimingSave", AppInstance.ExcelAppHwnd)
        Finally
            ' Cleanup runs on every path after the backups: the message is shown, the active book
            ' is restored, and screen updating and alerts are handled.
            If Not String.IsNullOrEmpty(sMsg) Then
                g_oOperator.ShowMessage(sMsg)
            End If

            If bActBookSaved Then
                m_oActBook = oActBookBak
            End If

            If bDisableScreenUpdating Then
                g_oOperator.DisableScreenUpdating(True)
            End If

            If bDisableAlert Then
                g_oOperator.DisableAlerts(True)
            End If
        End Try
    End Sub

    '触发定时存储
    '参数说明：
    'execTime  执行时间
    'fileName  文件名称
    Public Sub RaiseOnTimingSave(ByVal execTime As Date, ByVal fileName As String)
        ' An empty file name is ignored and the timer is left unchanged.
        If String.IsNullOrEmpty(fileName) Then
            Exit Sub
        End If

        Dim bWaitExec As Boolean = False

        If m_oExecTimingSaveBySort.Count > 0 Then
            ' A time earlier than the current head kills the armed timer so it can be re-armed for
            ' the new time. With the head at 10:05 and a new time of 10:02, the timer is set for
            ' 10:02. A new time of 10:10 while a timer runs only queues the entry.
            If DateDiff(DateInterval.Second, CDate(m_oExecTimingSaveBySort.GetKey(0)), execTime) < 0 Then
                '新时间需执行的时间比当前的早，此时需移除定时器
                Call RemoveTimingSaveTimer()
            Else
                '已经开始计时
                If m_iTimingSaveID <> 0 Then
                    bWaitExec = True
                End If
            End If
        End If

        ' fileName is recorded under execTime in the sorted list.
        Call SortAppendObjs(execTime, fileName, m_oExecTimingSaveBySort)

        ' The timer is armed for execTime when the queue was empty, when the new time is earlier,
        ' or when no timer was running.
        If Not bWaitExec Then
            '新时间需执行的时间比当前的早，此时需重新设置定时器
            Call SetTimingSaveTime(execTime)
        End If
    End Sub

    ''' <summary>
    ''' 取消定时存储
    ''' </summary>
    ''' <param name="execTime"></param>
    ''' <param name="fileName"></param>
    ''' <remarks></remarks>
    Private Sub RemoveTimingSaveOnTime(ByVal execTime As Date, ByVal fileName As String)
        Dim bIsFirstKey As Boolean
        ' The key must match execTime exactly. Only fileName is taken out of that key's comma
        ' list, so "a.xls,b.xls" minus "a.xls" stores "b.xls".
        If m_oExecTimingSaveBySort.ContainsKey(execTime) Then
            Dim sFileNames As String = CStr(m_oExecTimingSaveBySort.Item(execTime))
            Call RemoveItemFromList(fileName, sFileNames, ",")
            If Len(sFileNames) = 0 Then
                ' When the emptied key is the head, its timer is killed. After the key is removed,
                ' the timer is re-armed for the new head if any entry remains.
                If DateDiff(DateInterval.Second, CDate(m_oExecTimingSaveBySort.GetKey(0)), execTime) = 0 Then
                    '即将要执行的定时任务为此时需移除定时器
                    Call RemoveTimingSaveTimer()
                    bIsFirstKey = True
                End If
                m_oExecTimingSaveBySort.Remove(execTime)
                If bIsFirstKey AndAlso m_oExecTimingSaveBySort.Count > 0 Then
                    Call SetTimingSaveTime(CDate(m_oExecTimingSaveBySort.GetKey(0)))
                End If
            Else
                m_oExecTimingSaveBySort.Item(execTime) = sFileNames
            End If
        End If
    End Sub

    ''' <summary>
    ''' 取消定时查询
    ''' </summary>
    ''' <remarks>定时查询关闭工作簿取消设置，取消定时查询不能取消延时存储，否则会导致延时存储失败</remarks>
    Private Sub RemoveTimingSaveTimer()
        ' Same rule as RemoveTimer: the ID becomes zero only after KillTimer succeeds.
        If m_iTimingSaveID <> 0 Then
            Try
                KillTimer(0, m_iTimingSaveID)
                m_iTimingSaveID = 0
            Catch ex As Exception
                EchoError(ex, , , AppInstance.ExcelAppHwnd)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' 设置定时查询
    ''' </summary>
    ''' <param name="execTime"></param>
    ''' <remarks></remarks>
    Private Sub SetTimingSaveTime(ByVal execTime As Date)
        Try
            If m_oTimingSaveDelegate Is Nothing Then
                ' Created once and reused, so the timed-save callback always goes to
                ' ModESClient.ExecTimingSave.
                m_oTimingSaveDelegate = AddressOf ModESClient.ExecTimingSave
            End If
            ' Milliseconds come from whole seconds to execTime, so a time 30 s ahead gives 30000.
            m_iTimingSaveID = SetTimer(0, 0, DateDiff(DateInterval.Second, Now, execTime) * 1000, m_oTimingSaveDelegate)
        Catch ex As Exception
            EchoError(ex, , , AppInstance.ExcelAppHwnd)
        End Try
    End Sub
#End Region

    '案件影像批注批复操作
    '参数说明：
    '   ruleId      规则ID
    '   ruleName    规则名称
    '   ruleType    规则类型：0-裁剪  9-裁剪（程序支持）
    Public Sub RuleCutApply(ByVal ruleId As String, ByVal ruleName As String, ByVal ruleType As String)
        Dim oBook As XlCaseBook = CType(m_oActBook, XlCaseBook)
        ' ruleType must parse as an integer. Types 0 and 9 go to Rule_Apply on the active case
        ' book, and every other type runs ExecUpdate by ruleName, which leaves ruleId unused.
        If CInt(ruleType) = 0 OrElse CInt(ruleType) = 9 Then

            oBook.Rule_Apply(ruleId, False, True, False, Nothing, Nothing, "", Nothing, "")
            Exit Sub
        End If
        m_bIsRunByVBA = False
        Call ExecUpdate(ruleName)
    End Sub

    ''' <summary>Runs the update rules named (the rule dialog's names) on the active case, and opens the cases they hand back.</summary>
    Public Function ExecUpdate(ByVal ruleNames As String) As Boolean
        Dim openIds As String = ""
        Dim cancel As Boolean
        ' openIds and cancel are passed as variables for ExecURule. The openIds it leaves are then
        ' quick-opened, and the function returns False only when cancel is set.
        CType(m_oActBook, XlCaseBook).ExecURule(ruleNames, openIds, cancel)
        CaseNeedQuickOpen_(openIds)
        Return Not cancel
    End Function

    '获取执行的相关状态
    '参数说明:
    '   bookType    工作簿类型
    '   isReadOnly  是否只读
    Public Function GetState(ByRef bookType As Integer, ByRef isReadOnly As Boolean) As Boolean
        Try
            ' Defaults apply even when there is no active book: a case-book type, not read-only,
            ' and a False result.
            isReadOnly = False
            bookType = CInt(CESEnum_BookType.BkCase)
            If m_oActBook Is Nothing Then
                Return False
            End If
            bookType = CInt(m_oActBook.BookType)
            If bookType = CInt(CESEnum_BookType.BkCase) Then
                ' Read-only status is looked up only for case books. Any other type reports not
                ' read-only.
                isReadOnly = TryCast(m_oActBook, XlCaseBook).IsReadonly
            End If
            Return True
        Catch ex As Exception
            EchoError(ex)
            Return False
        End Try
    End Function

    '从剪贴板粘贴图片
    Public Sub PastePicFromClipboard()
        Try
            If m_oActBook Is Nothing Then
                Exit Sub
            End If
            ' A non-case active book makes this cast throw, and the error is reported by the
            ' Catch.
            Dim oBook As XlCaseBook = CType(m_oActBook, XlCaseBook)
            oBook.PastePicFromClipboard()
        Catch ex As Exception
            EchoError(ex)
        End Try
    End Sub

#Region "预加载窗体方例"
    ''' <summary>
    ''' 客户端第一次打开工作簿事加载已知的四个窗体，以提高相应速度
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub LoadSlowFormsOnFirstOpenExcel_()
        Dim f As Form
        ' Each of the two forms is created and passed to LoadSlowForm_, which shows and closes it.
        f = New frmRun_CaseSave
        LoadSlowForm_(f)
        f = New frmDgn_TmpSave
        LoadSlowForm_(f)
    End Sub

    ''' <summary>
    ''' 加载窗体
    ''' </summary>
    ''' <param name="f"></param>
    ''' <remarks></remarks>
    Private Shared Sub LoadSlowForm_(ByRef f As Form)
        ' The form is shrunk to 1x1, shown so that its load work runs, then hidden and closed.
        ' Because f is ByRef, the caller's variable ends up as Nothing.
        f.Width = 1
        f.Height = 1
        f.Show()
        f.Visible = False
        f.Close()
        f = Nothing
    End Sub
#End Region

#Region "常用设备新增"
    ''' <summary>
    ''' 保存常用设备
    ''' </summary>
    ''' <param name="rtId"></param>
    ''' <remarks></remarks>
    Private Sub SaveURecent_case(ByVal rtId As String, rtName As String, ByVal recent As Boolean)
        ' Agent sessions never save recent entries.
        If g_newConnState.loginInfo.workAsAgent Then
            Exit Sub
        End If


        If Not String.IsNullOrEmpty(goUser.RecentFillTmps) Then
            ' The save is skipped when rtId is already the first entry, followed by "," or "=".
            ' With rtId "12", "12,34" matches but "123,4" does not.
            If goUser.RecentFillTmps.StartsWith(rtId & ",") Then
                Exit Sub
            ElseIf goUser.RecentFillTmps.StartsWith(rtId & "=") Then
                Exit Sub
            End If
        End If

        If String.IsNullOrEmpty(rtName) Then
            ' The name is looked up from the local connection only when the caller passed none.
            rtName = XlCaseBook.GetRtName(rtId, g_oEMnew.localConn)
        End If
        ' The entry is stored for the user first, then added to goUser, then the global variables
        ' are refreshed.
        g_oEMnew.SaveURecent(g_newConnState.loginInfo.userId, Enum_URecType.RecT_ot, rtId)
        goUser.AddRecentTmp(Enum_URecType.RecT_ot, rtId, rtName)
        Call CMControl.UpdateGlobalVariable()

        '更新RecentFillTmps
        If recent Then
            g_oOperator.Sort(goUser.RecentFillTmps)
        End If
    End Sub
#End Region

    '关闭单个工作簿
    '参数说明:
    '   fullName    工作簿全名
    '   noSave      是否存储
    '   closed      是否已关闭
    Private Sub CloseBook(ByVal fullName As String, Optional ByVal noSave As Boolean = True, Optional ByVal noRaiseAfterClose As Boolean = False, Optional ByRef closed As Boolean = False, Optional ByVal fileName As String = "")
        ' After g_oOperator closes the book, AfterClose gets fullName unless the caller asked for
        ' no after-close step.
        g_oOperator.CloseBook(noSave, closed, fileName)
        If Not noRaiseAfterClose Then
            AfterClose(fullName)
        End If
        If Not String.IsNullOrEmpty(g_sCmdLoginActionXml) Then
            '单步调试的情况下，不会执行这句话
            RaiseEvent onCloseExcel()
        End If
    End Sub

    Public Function FileInBooks(ByVal fileName As String) As Boolean
        ' The lookup key is whatever name the caller passes, the same key AfterClose uses.
        Return m_oBooks.Exists(fileName)
    End Function

    ''' <summary>
    ''' 工作簿关闭后操作
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <remarks>
    ''' </remarks>
    Public Sub AfterClose(ByVal fileName As String)
        Dim oBookType As CESEnum_BookType = CESEnum_BookType.BkGeneral
        Dim bNeedRestoreWorkBench As Boolean = False
        ' A banner ID of -1 marks a book that is not in m_oBooks, so the client's AfterClose is
        ' skipped for it.
        Dim iBannerId As Integer = -1
        Dim sRcId As String = ""
        Dim sWiId As String = ""

        If m_oBooks.Exists(fileName) Then
            Dim oBook As XlBook = m_oBooks.Item(fileName)
            oBookType = oBook.BookType
            bNeedRestoreWorkBench = oBook.NeedRestoreWorkBench
            ' Non-case books get banner 0, so they still reach the client's AfterClose when
            ' NeedRestoreWorkBench is set.
            iBannerId = 0
            If oBookType = CESEnum_BookType.BkCase Then
                With CType(oBook, XlCaseBook)
                    iBannerId = .BannerId
                    sRcId = .RcId
                    sWiId = .WiId
                End With
            End If
            ' Type, banner and IDs are copied before RemoveCaseBook drops the book from m_oBooks.
            Call RemoveCaseBook(fileName)
        End If

        ' Reactivation always runs, even when the name was not in m_oBooks.
        Call ActiveActBook(False)
        If bNeedRestoreWorkBench AndAlso iBannerId >= 0 Then
            m_ClientEvent.AfterClose(oBookType, iBannerId, sRcId, sWiId)
        End If
    End Sub

End Class
