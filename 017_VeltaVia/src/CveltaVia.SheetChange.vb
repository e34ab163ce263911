' Handles worksheet events for case books and runs scheduled queries. A click in a linked field
' may open a stored file, show a picture, start a URL, pass values to NFS_OpenDisk, or open or
' create a linked case once the route and the user's rights are worked out. Before a case is
' opened or created, the clicked row's values are gathered into a table and pushed as initial data
' through m_oCVbaPub by AddInitData. Cell edits go straight to the active case book. RaiseOnTime
' and RemoveOnTime keep a time-sorted schedule of book names with one timer armed for its earliest
' entry, and ExecTimeQry drains due entries.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Collections.Generic
Imports CLDBCommon
Imports ESDm
Imports ESCore
Imports CESDBEngine
Imports ESMemberFunc
Imports ESEnumCollection
Imports ESMenuBuildSpace

Partial Public Class CveltaVia
    ''' <summary>
    ''' Schedule keyed by execution time, so index 0 is always the earliest entry; each value is a
    ''' tab-separated list of book names that are looked up in m_oBooks when the time comes.
    ''' </summary>
    Dim m_oExecTimeBySort As SortedList
    ''' <summary>
    ''' RaiseOnTime treats zero as "no timer armed" and keeps an existing timer only when this is
    ''' non-zero.
    ''' </summary>
    Dim m_iTimerID As Integer

    '响应sheet表上超级链结事件,参数r1,c1：被点击单元格所在行列
    Sub SheetFollowHyperlink(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, Optional ByVal closeAfterOpenLink As Boolean = False)
        ' This return comes before the error handler is set and before oBook is assigned, so a
        ' non-case book is never closed here, even when closeAfterOpenLink is True.
        If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkCase Then
            Exit Sub
        End If


        ' From here on, any error is shown by ErrDeal and then resumes at ExitDeal, so the close
        ' requested by closeAfterOpenLink still runs after a failure.
        On Error GoTo ErrDeal
        Dim oBook As XlCaseBook
        oBook = m_oActBook
        Dim oFld As XlField = Nothing
        Dim oTab As XlTable = Nothing

        ' CheckCellInFld fills oFld and oTab for the field under the clicked cell; when the cell
        ' is in no field, nothing happens apart from the optional close.
        If oBook.CheckCellInFld(sheetId, r1, c1, r1, c1, oFld, 0, oTab, False, False, Nothing) Then
            If oFld.isHidden = True Then GoTo ExitDeal

            If oFld.CtlType = CESxlEnum_ctlType.eXlHidden Then GoTo ExitDeal

            ' CLOB fields hold files, not link routes. A multi-file field opens the file list, and
            ' a single file goes to the shell or to DBGetTempFile depending on its extension.
            If oFld.BaseType = CESEnum_BaseType.CLOB Then
                Dim strPath As String
                strPath = oBook.GetLinkPath()
                If oFld.IsMulti Then
                    Dim bEditable As Boolean
                    ' The file list is editable only when neither the book, the work item nor the
                    ' field is read-only, locked or hidden.
                    bEditable = Not (oBook.IsReadonly OrElse oBook.WiIsReadOnly OrElse oFld.isLock OrElse oFld.isHidden)
                    CaseMultiFile(False, bEditable)
                Else
                    If strPath = "" Then GoTo ExitDeal
                    If System.IO.Path.GetExtension(strPath).ToLower = ENV_NOTES_SL_EXTENSION Then
                        Process.Start(strPath)
                    Else
                        g_oOperator.DBGetTempFile(strPath)
                    End If
                End If
            Else
                If oFld.BaseType = CESEnum_BaseType.Photo Then
                    ShowPic()
                End If

                If oFld.LinkType <> Enum_LinkType.NoLink Then
                    Dim oLink As ESRtFldLink
                    Dim ss As String()
                    Dim aLinks() As String
                    Dim aFldInfo() As String
                    Dim iUpper As Integer
                    Dim lTabId As Integer
                    Dim aTempVal(,) As Object
                    Dim iCnt As Integer
                    Dim oFldTmp As XlField
                    Dim varValue As Object
                    Dim strObj As String
                    ' This link type picks its route at click time. A rule is evaluated against
                    ' the clicked cell, and its first non-empty value in the first column is the
                    ' route id, looked up in the field's m_oFldLinks.
                    If oFld.LinkType = Enum_LinkType.eXlLinkIsMax Then
                        Dim strLinkRtId As String
                        Dim strReg As String
                        Dim oRs As CLDBCommon.IESRecordset
                        Dim bHaveLink As Boolean
                        strReg = oFld.OpCondSpecLinkRt
                        bHaveLink = False
                        Dim strSql As String
                        strSql = oBook.RuleAgent.getRepVar(strReg)
                        ' Any table style other than simple is passed to Rule_GetRepVar as True.
                        If oTab.Style <> CESEnum_TabStyle.simple Then
                            bHaveLink = True
                        End If
                        ' The range covers only the clicked cell (r1..r1, c1..c1), so the rule is
                        ' filled with that cell's row context.
                        oBook.Rule_GetRepVar(strSql, oTab.TabId, bHaveLink, New XlRng With {.sheetIdx = sheetId, .r1 = r1, .r2 = r1, .c1 = c1, .c2 = c1}, True)
                        oRs = oBook.RuleAgent.ApplySimple(strReg, 0, 1, "", "", "", "", Nothing)
                        If oBook.RuleAgent.ErrNumber <> 0 Then
                            Err.Raise(oBook.RuleAgent.ErrNumber, , oBook.RuleAgent.ErrDescription)
                        End If
                        strLinkRtId = ""
                        ' Empty route ids are skipped. If every row is empty, strLinkRtId ends up
                        ' holding the last empty value.
                        If oRs.eof = False Then
                            Do
                                strLinkRtId = oRs.fields(0)
                                If Not String.IsNullOrEmpty(strLinkRtId) Then
                                    Exit Do
                                End If
                                oRs.MoveNext()
                            Loop While oRs.eof = False
                        End If
                        oLink = oFld.m_oFldLinks.Item(strLinkRtId)
                        ' With no matching route, the stored route is cleared. This path goes to
                        ' ExitDeal, so closeAfterOpenLink still closes the book.
                        If (oLink Is Nothing) OrElse String.IsNullOrEmpty(oLink.LinkRtId) Then
                            oFld.linkRtId = ""
                            oFld.linkRtName = ""
                            GoTo ExitDeal
                        End If
                        ' The chosen route's settings are copied onto the field only when the
                        ' route changes. Clearing linkRtSql forces the route SQL and the cached
                        ' access flags to be worked out again below.
                        If oLink.LinkRtId <> oFld.linkRtId Then
                            With oLink
                                oFld.linkRtId = .LinkRtId
                                oFld.linkRtName = .LinkRtName
                                oFld.linkPara = .LinkPara
                                oFld.linkEditMode = CInt(.LinkEditMode)
                                oFld.LinkIgnoreFill = .LinkIgnoreFill
                                oFld.linkRtSql = ""
                                oFld.LinkCheckAuth = .CheckAuth
                            End With
                        End If
                    End If
                    ' linkPara holds ";"-separated entries of the form name:id, optionally
                    ' followed by two "=>"-separated flags. For example, "A:12=>1=>0" names
                    ' parameter A, reads field 12 and sets pass-in 1 and editable 0.
                    ss = Split(oFld.linkPara, ";")
                    If IsArray(ss) = False Then
                        GoTo ExitDeal
                    End If
                    iUpper = UBound(ss)
                    ' aTempVal is indexed (row, parameter). Row 0 holds the name, 1 the base type,
                    ' 2 the cell value, 3 the pass-in flag and 4 the editable flag. Row 5 is read
                    ' later as the target field name, and the whole array is handed to
                    ' GetLinkCaseRcId.
                    ReDim aTempVal(5, CInt(IIf(iUpper < 0, 0, iUpper)))
                    ' iCnt is the last filled column, so -1 means none. Empty entries and unknown
                    ' fields are skipped, so columns can stay unused past iCnt.
                    iCnt = -1
                    For i As Integer = 0 To iUpper

                        If ss(i) = "" Then
                            Continue For
                        End If

                        aLinks = Split(ss(i), "=>")
                        aFldInfo = Split(aLinks(0), ":") '先找 oFld
                        lTabId = CInt(aFldInfo(1))

                        oFldTmp = oBook.XlTables.GetFld(lTabId)

                        ' oTab is switched to the source field's own table so that GetVal reads
                        ' that field with its table style at the clicked row and column.
                        If oFldTmp Is Nothing Then Continue For

                        oTab = oFldTmp.Parent
                        iCnt = iCnt + 1
                        aTempVal(0, iCnt) = aFldInfo(0)
                        aTempVal(1, iCnt) = oFldTmp.BaseType
                        ' Xl_getV converts the raw cell value according to the field's base type
                        ' before it is stored as row 2.
                        varValue = oBook.GetVal(oFldTmp, oTab.Style, r1, c1)
                        oBook.Xl_getV(varValue, oFldTmp.BaseType, True, True, CESEnum_TimeFmt.DateOrTime)
                        aTempVal(2, iCnt) = varValue

                        '赋予URL参数值
                        If UBound(aLinks) > 0 Then
                            ' Explicit flags from linkPara take precedence over the defaults
                            ' derived from linkEditMode below.
                            aTempVal(3, iCnt) = CStr(aLinks(1))
                            aTempVal(4, iCnt) = CStr(aLinks(2))
                        Else
                            ' Defaults by edit mode: modes 0 and 1 pass the value and lock it,
                            ' mode 4 passes it editable, and any other mode (for example 2 or 3)
                            ' does not pass it but leaves it editable.
                            If oFld.linkEditMode < 2 Then
                                aTempVal(3, iCnt) = 1 '传入值
                                aTempVal(4, iCnt) = 0 '不可改 
                            ElseIf oFld.linkEditMode = 4 Then
                                aTempVal(3, iCnt) = 1 '传入值
                                aTempVal(4, iCnt) = 1 '可改 
                            Else
                                aTempVal(3, iCnt) = 0 '不传入值
                                aTempVal(4, iCnt) = 1 '可改 
                            End If
                        End If
                    Next
                    ' For a URL link, parameters are appended as name=>value pairs. For example,
                    ' A=1 and B=2 give linkUrl & "?A=>1&B=>2"; with no parameters the bare linkUrl
                    ' is started.
                    If oFld.LinkType = Enum_LinkType.eXlLinkIsUrl Then

                        Dim strUrl As String
                        strUrl = oFld.linkUrl
                        If iCnt >= 0 Then
                            strUrl = strUrl & "?"
                            For i As Integer = 0 To iCnt
                                If i > 0 Then strUrl = strUrl & "&"
                                strUrl = strUrl & aTempVal(0, i) & "=>" & aTempVal(2, i)
                            Next
                        End If
                        '运行超级连接
                        Process.Start(strUrl)
                    ElseIf oFld.LinkType = Enum_LinkType.LinkIsShopDOPUS Then
                        ' This link type needs the card client to be loaded. Otherwise only a
                        ' message is shown and nothing is opened.
                        If Not m_ClientEvent.IsLoad Then
                            Me.EchoMsgInExcel(ResourceControl.LoadResString(StringId.strIDCardNotLoad, "请插入IC卡"), System.Windows.Forms.MessageBoxIcon.Error)
                        Else
                            strObj = oFld.linkUrl
                            If iCnt >= 0 Then
                                For i As Integer = 0 To iCnt
                                    ' Names and values are concatenated with no separator, for
                                    ' example "A" and "1" add "A1" to linkUrl.
                                    strObj = strObj & aTempVal(0, i) & aTempVal(2, i)
                                Next
                            End If
                            Me.NFS_OpenDisk("", "", strObj)
                        End If
                    Else

                        ' linkRtAciU and linkRtAciC cache the user's select and insert rights for
                        ' the route. -1 marks them as unknown, and they are reset whenever no
                        ' route SQL is cached.
                        If Len(oFld.linkRtSql) = 0 Then
                            oFld.linkRtAciU = -1
                            oFld.linkRtAciC = -1
                        End If
                        Dim bHaveReadAuth As Boolean
                        Dim lWorkTplId As Integer
                        Dim strWiId As String
                        Dim bHaveAuth As Boolean
                        Dim strAncestorWiId As String
                        strWiId = ""
                        bHaveReadAuth = False
                        strAncestorWiId = ""
                        Dim sLinkRtSql As String
                        sLinkRtSql = oFld.linkRtSql
                        ' GetLinkCaseRcId looks for the linked case using the collected values. It
                        ' returns its id in strWiId (empty when none is found), along with read
                        ' rights, an ancestor id, a template owner id and an auth flag, and it may
                        ' fill in the route SQL.
                        If Not g_oEMnew.GetLinkCaseRcId(sLinkRtSql, aTempVal, iCnt, oFld.linkRtId, strWiId, bHaveReadAuth, strAncestorWiId, lWorkTplId, bHaveAuth, oFld.linkEditMode) Then
                            Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
                        End If
                        ' The returned SQL is cached on the field, so the next click keeps the
                        ' cached access flags instead of resetting them.
                        If Len(sLinkRtSql) > 0 Then
                            oFld.linkRtSql = sLinkRtSql
                        End If

                        ' In modes 0 and 1, a missing case is never created from here; the click
                        ' just ends.
                        If oFld.linkEditMode < 2 And Len(strWiId) = 0 Then
                            '查不到添加之前案件不让点打开，从权限上保证，添加以后肯定有案件，不存在就是已被删
                            GoTo ExitDeal
                        End If
                        ' Select rights are queried only once per cached route: 1 if the user has
                        ' them, 0 if not.
                        If oFld.linkRtAciU = -1 Then
                            oFld.linkRtAciU = IIf(g_oEMnew.GetTmpAcl_withUser(oFld.linkRtId, g_newConnState.loginInfo.userId, Enum_TmpAcl.accessSel), 1, 0)

                        End If
                        Dim bHandleThisItem As Boolean
                        ' bHandleThisItem is True with read rights or mode 0, and True in mode 4
                        ' when a case exists. Otherwise it is True only when the user lacks select
                        ' rights on the route (linkRtAciU = 0).
                        If bHaveReadAuth Or oFld.linkEditMode = 0 Then
                            bHandleThisItem = True
                        ElseIf oFld.linkEditMode = 4 AndAlso Len(strWiId) > 0 Then
                            bHandleThisItem = True
                        Else
                            bHandleThisItem = oFld.linkRtAciU = 0
                        End If
                        If strWiId <> "" Then
                            m_oCVbaPub.Clear()
                            ' Initial values are pushed only when neither LinkIgnoreFill nor
                            ' bHandleThisItem is set, and only for editable parameters that were
                            ' not passed in (row 4 = 1, row 3 = 0).
                            If Not (oFld.LinkIgnoreFill Or bHandleThisItem) Then
                                '有案件，则遍历其他 vb 赋值到初始值中
                                For i As Integer = 0 To iCnt
                                    If aTempVal(4, i) = 1 And aTempVal(3, i) = 0 Then
                                        AddInitData(CStr(aTempVal(5, i)), aTempVal(2, i), True)
                                    End If
                                Next
                            End If
                            Dim strWfiId As String
                            strWfiId = ""
                            ' In mode 1 with read rights, the user's workflow item id is fetched
                            ' for the case. A failure there throws, and ErrDeal reports it.
                            If oFld.linkEditMode = 1 Then
                                If bHaveReadAuth Then
                                    Dim oJNL As cWorkItemRepo
                                    oJNL = New cWorkItemRepo
                                    With oJNL
                                        .Connect(g_newConnState, "", "")
                                        If Not .GetWiId(goUser.Id, strWiId, strWfiId) Then
                                            Throw New Exception(.ErrDescription)
                                        End If
                                    End With

                                End If
                            End If

                            '使继续进来的case没有附加当前用户及键表用户的附加权限
                            '处于当前工作的流程步骤权限（流程图权限全不考虑）
                            If strWfiId <> "" Then
                                ' A workflow item found for the user turns off handling, so the
                                ' case opens under that workflow step.
                                bHandleThisItem = False
                            End If

                            ' The parent id passed is the workflow item id in mode 1 with read
                            ' rights, and the ancestor id from GetLinkCaseRcId otherwise. The
                            ' later flags are derived from the read, select and handling results
                            ' above.
                            OpenCase(strWiId, bHandleThisItem, CStr(IIf(oFld.linkEditMode = 1 AndAlso bHaveReadAuth, strWfiId, strAncestorWiId)), oBook.FullName, False, False, Nothing, Not oFld.LinkCheckAuth, False, -1, False, "", True, Not bHaveReadAuth AndAlso bHandleThisItem AndAlso oFld.linkRtAciU = 1, bHaveReadAuth AndAlso bHandleThisItem AndAlso Not bHaveAuth AndAlso lWorkTplId = goUser.Id, Not bHandleThisItem, False)

                        Else
                            ' With no existing case, a new one is made only if the user has insert
                            ' rights on the route; that check is also cached, as 1 or 0.
                            If oFld.linkRtAciC = -1 Then
                                oFld.linkRtAciC = IIf(g_oEMnew.GetTmpAcl_withUser(oFld.linkRtId, g_newConnState.loginInfo.userId, Enum_TmpAcl.accessIns), 1, 0)
                            End If
                            ' With insert rights, every editable parameter (row 4 = 1) is pushed
                            ' as initial data, whether passed in or not.
                            If (oFld.linkRtAciC > 0) Then
                                'vb中赋值到初始值中
                                m_oCVbaPub.Clear()
                                For i As Integer = 0 To iCnt
                                    If aTempVal(4, i) = 1 Then
                                        AddInitData(CStr(aTempVal(5, i)), aTempVal(2, i), True)
                                    End If
                                Next

                                NewCase(oFld.linkRtId, oFld.linkRtName, False, oBook.FullName, False, False, "", Nothing, -1, True)
                            End If
                        End If
                    End If
                End If
            End If
        End If

ExitDeal:
        ' This runs on success, on early exit and after an error, so a book opened only to follow
        ' a link is closed in each case.
        If closeAfterOpenLink Then
            Me.CloseBook(oBook.FullName, True, True, False, oBook.FileName)
        End If
        ' Cleanup errors are ignored so that releasing the references cannot re-enter ErrDeal.
        On Error Resume Next
        oBook = Nothing
        oFld = Nothing
        oTab = Nothing
        Exit Sub
ErrDeal:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, StringId.strSheetFollowHyperlink, True)
        ' Resuming at ExitDeal keeps the close and the cleanup on the error path.
        Resume ExitDeal
    End Sub


    '工作表数据被改变时响应事件,参数r1,c1：刚修改单元格所在行列
    Sub SheetChange(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal bIsSingleCell As Boolean)
        On Error GoTo ErrDeal
        ' Only case books react to edits; the whole changed range r1..r2 and c1..c2 is passed on
        ' unchanged.
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        Dim oBook As XlCaseBook
        oBook = m_oActBook
        oBook.SheetChange(sheetId, r1, c1, r2, c2, bIsSingleCell)
        oBook = Nothing
        Exit Sub
ErrDeal:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, StringId.strSheetChange, True)
    End Sub

    '外挂时间API中的定时函数
    Sub ExecTimeQry()
        ' Timer callback. An empty schedule returns before any host state is read, so nothing is
        ' restored either.
        If m_oExecTimeBySort.Count = 0 Then Exit Sub
        Dim iCurSelSheetID As Integer = 0
        iCurSelSheetID = g_oOperator.getCurActiveSheetId()
        Dim bEventIsReg As Boolean = False
        Dim bDisplayIsRec As Boolean = False
        Dim bCalculation As Boolean
        Dim bInAsyncMode As Boolean
        Dim strFiles As String = ""
        Try
            ' Returning here still runs Finally. The flags are still False, so only the sheet
            ' activation and BeforeExecuteQuery(0) run.
            If g_oOperator.isInRecoveryMode Then Exit Sub '如果处于异常恢复，时间已经不可靠
            Try
                ' These four host settings are read with False before the queries run. Only those
                ' read as True are set True again in Finally.
                bEventIsReg = g_oOperator.EventIsReg(False)
                bDisplayIsRec = g_oOperator.DisplayIsRec(False)
                bCalculation = g_oOperator.GetCalculation(False)
                bInAsyncMode = g_oOperator.InAsyncMode(False)
            Catch ex As Exception
                Exit Sub
            End Try


            Dim strPop As String
            Dim dNow As DateTime
            Dim strRtn As String
            Dim bHasOverTimeLst As Boolean
            strPop = ""
            dNow = Now
            bHasOverTimeLst = True
            ' Because the list is sorted, draining stops at the first entry not yet due. For
            ' example, at 10:00:05, keys 10:00:00 and 10:00:05 are taken and 10:01:00 stays.
            Do While bHasOverTimeLst AndAlso m_oExecTimeBySort.Count > 0
                bHasOverTimeLst = (DateDiff(DateInterval.Second, m_oExecTimeBySort.GetKey(0), dNow) >= 0)
                If bHasOverTimeLst Then
                    strRtn = m_oExecTimeBySort.GetByIndex(0)
                    MergeSet(strPop, strRtn)
                    m_oExecTimeBySort.RemoveAt(0)
                End If
            Loop
            ' When nothing is due, no timer is touched and no book is queried.
            If Len(strPop) = 0 Then Exit Sub
            ' The running timer is dropped once due entries have been taken off the schedule, and set
            ' again for the next entry still queued.
            RemoveTimer()
            ' The timer is re-armed for the earliest entry left, so later entries still fire.
            If m_oExecTimeBySort.Count > 0 Then SetTime(CDate(m_oExecTimeBySort.GetKey(0)))
            Dim aryBooks() As String
            Dim oOpenedBook As XlCaseBook
            ' MergeSet has joined the due entries' tab-separated book names into strPop, and each
            ' name is run once through the loop below.
            aryBooks = Split(strPop, vbTab)
            strFiles = g_oOperator.getCaseFileList()
            m_ClientEvent.BeforeExecuteQuery(iCurSelSheetID)
            For p As Integer = 0 To UBound(aryBooks)
                oOpenedBook = m_oBooks.Item(aryBooks(p))
                ' Books that were closed after being scheduled are skipped, and each book left
                ' gets the same dNow as its reference time.
                If oOpenedBook IsNot Nothing AndAlso g_oOperator.IsOpend(oOpenedBook.FileName) Then
                    oOpenedBook.ExecTimeQry(dNow)
                End If
            Next
            Exit Sub
        Catch ex As Exception
            ErrorControl.EchoError(ex, -1, StringId.strExecTimeQry, AppInstance.ExcelAppHwnd)
            Exit Sub
        Finally
            ' The case file list taken before the queries is handed to DBGetTempFile afterwards,
            ' whether or not the queries succeeded.
            If Not String.IsNullOrEmpty(strFiles) Then
                g_oOperator.DBGetTempFile(strFiles)
            End If
            If bDisplayIsRec Then
                g_oOperator.DisplayIsRec(True)
            End If
            If bEventIsReg Then
                g_oOperator.EventIsReg(True)
            End If
            If bInAsyncMode Then
                g_oOperator.InAsyncMode(True)
            End If
            If bCalculation Then
                g_oOperator.SetCalculation(True)
            End If

            ' The sheet that was active before the run is reactivated, and BeforeExecuteQuery(0)
            ' clears the sheet passed in at the start.
            AppInstance.Active(iCurSelSheetID, 0)
            m_ClientEvent.BeforeExecuteQuery(0)
        End Try
    End Sub

    '更新时间定时器  执行计划需要
    Sub RaiseOnTime(ByVal execTime As Date, ByVal fileName As String)
        Dim bHasHaveTimer As Boolean = False
        ' When the new time comes before the current earliest entry, the running timer is dropped
        ' so that it can be re-armed for the new time. Otherwise an existing timer is kept.
        If (m_oExecTimeBySort.Count > 0) Then
            If (DateDiff(DateInterval.Second, m_oExecTimeBySort.GetKey(0), execTime) < 0) Then
                RemoveTimer()
            ElseIf (m_iTimerID <> 0) Then
                bHasHaveTimer = True
            End If
        End If

        ' SortAppendObjs files fileName under execTime in the sorted schedule.
        SortAppendObjs(execTime, fileName, m_oExecTimeBySort)
        ' For example, with 10:00 scheduled and a timer running, adding 10:30 keeps the 10:00
        ' timer, while adding 09:30 re-arms it for 09:30. With an empty schedule or no timer id,
        ' the timer is set for execTime.
        If Not bHasHaveTimer Then
            Call SetTime(execTime)
        End If
    End Sub

    '删除定时器  执行计划需要
    Private Sub RemoveOnTime(ByVal execTime As Date, ByVal fileName As String)
        ' An unknown time does nothing.
        If m_oExecTimeBySort.ContainsKey(execTime) Then
            Dim strFiles As String = m_oExecTimeBySort.Item(execTime)
            ' RemoveItemFromList drops fileName from the tab-separated list in strFiles.
            RemoveItemFromList(fileName, strFiles, vbTab)
            If (Len(strFiles) = 0) Then
                Dim bContainsRef As Boolean = False
                ' Only when the emptied entry is the earliest one is the timer dropped and
                ' re-armed for the next entry. Removing a later entry leaves the timer alone.
                If (DateDiff(DateInterval.Second, m_oExecTimeBySort.GetKey(0), execTime) = 0) Then
                    RemoveTimer()
                    bContainsRef = True
                End If
                m_oExecTimeBySort.Remove(execTime)
                If bContainsRef AndAlso (m_oExecTimeBySort.Count > 0) Then
                    SetTime(CDate(m_oExecTimeBySort.GetKey(0)))
                End If
            Else
                ' Other books are still waiting at this time, so the shortened list is written
                ' back and the timer is unchanged.
                m_oExecTimeBySort.Item(execTime) = strFiles
            End If
        End If

    End Sub

    ''' <summary>A field's initial value for the case opened next (a link's values, the VBA interface's init data): the
    ''' active case is the source (CVbaPub.InitRt), the pair is kept for TransData.</summary>
    Friend Sub AddInitData(ByVal destFld As String, ByVal srcField As Object, Optional ByVal isValue As Boolean = False)
        ' InitRt is called with the active book's route and tables on every pair, so m_oActBook
        ' must be set. Callers clear m_oCVbaPub before a batch, as SheetFollowHyperlink does.
        m_oCVbaPub.InitRt(m_oActBook.RtId, m_oActBook.Tables)
        m_oCVbaPub.PushFldsPair(destFld, srcField, isValue)
    End Sub
End Class
