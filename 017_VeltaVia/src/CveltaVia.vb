' Creates and opens case workbooks in the host spreadsheet application, and offers a few
' operations on the active case workbook. NewCase and OpenCase follow the same path. Each checks
' permission or a duplicate open and has g_oEMnew produce the file. Each registers the file
' through RegNewBook while m_bActiveBookEventStop is raised, activates it, may carry data over
' from an earlier book through m_oCVbaPub, then calls Show. The host flags turned off during this
' work, along with view-only state, the client event hook and the command-bar title, are put back
' in nested Finally blocks. With Option Compare Text, the id comparisons with = below ignore case.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports ESBasic
Imports ESBasic.Helper
Imports ESEditorAtom
Imports ESCLDriver
Imports ESBasic.Security
Imports ESCaseEditorLib
Imports ESBasic.Win32

Partial Public Class CveltaVia

    ''' <summary>
    ''' Declared as Object, so Active and m_SelectionChange are late-bound calls, which Option
    ''' Strict Off allows.
    ''' </summary>
    Private m_ClientEvent As Object
    ''' <summary>
    ''' Registered books. They are read both by 1-based position (the duplicate scan in OpenCase)
    ''' and by string key (keyOfLastbook).
    ''' </summary>
    Private m_oBooks As XlBooks
    ''' <summary>
    ''' Current book, set by ActiveActBook(True). NewCase assigns it straight to an XlCaseBook
    ''' variable, relying on Option Strict Off for the narrowing.
    ''' </summary>
    Private m_oActBook As XlBook
    ''' <summary>
    ''' Carries optional initial data: m_bHasInitData gates TransData and Clear, and NewCase calls
    ''' RollBackTrans when it fails.
    ''' </summary>
    Private m_oCVbaPub As CVbaPub
    ''' <summary>
    ''' Raised just before RegNewBook and lowered right after it, and again in both Finally blocks,
    ''' so an early Return or an exception never leaves it raised.
    ''' </summary>
    Private m_bActiveBookEventStop As Boolean

#Region "新建案件"
    ''' <summary>
    ''' Errors are reported through EchoError, never thrown to the caller. When isNextOne is True
    ''' and keyOfLastbook names a registered book, the new case is a follow-on of that book. recent
    ''' is passed on to the recent-case list.
    ''' </summary>
    Public Sub NewCase(ByVal rtId As String, ByVal rtName As String, ByVal isNextOne As Boolean, ByVal keyOfLastbook As String, _
                       ByVal isCaxForm As Boolean, ByVal needRestoreWorkBench As Boolean, ByVal rcId As String, _
                       ByVal caller As Object, ByVal bannerId As Integer, Optional ByVal recent As Boolean = True)
        ' Each flag holds what the g_oOperator getter returned when called with False. The Finally
        ' block makes the matching restore call only when the flag is True.
        Dim bScrUpdate As Boolean = False
        Dim bCalcAuto As Boolean = False
        Dim bDispAlert As Boolean = False
        Dim loginUserHasPermission As Boolean = False
        ' Stays 0 if anything fails before the window handle is read, so the Finally block then
        ' calls AppInstance.Active with 0.
        Dim lExcelAppHwnd As Integer = 0
        Dim strFile As String = ""
        Try
            ' An empty type id raises 24552, which the Catch reports under code -962 with the
            ' raised message.
            If rtId = "" Then
                RaiseError(24552, ResString.GetResString("CESCaseS_EdCard"))
            End If
            Dim userCanNewCase As Boolean
            Dim _ACMgr = New cACMgr
            _ACMgr.Connect(g_newConnState, "", "")
            Dim right_msg As String = ""
            userCanNewCase = _ACMgr.UserCanNewCase(CESEnum_KeyName.KeyNo_rt, rtId, g_newConnState.loginInfo.userId, right_msg)
            If Not userCanNewCase Then
                ' A nonzero ErrNumber from the access manager is re-raised as is. Otherwise the
                ' refusal becomes a no-permission message formatted with rtId. Either way control
                ' goes to the Catch.
                If _ACMgr.ErrNumber <> 0 Then
                    Err.Raise(_ACMgr.ErrNumber, Nothing, _ACMgr.ErrDescription)
                Else
                    Throw New Exception(GetErrMsg(LoadResString(ErrorCode.CES_User_NoPermission), rtId))
                End If
            End If

            Dim sLockFlds As String = ""
            Dim sHideFlds As String = ""
            Dim strWfPassType As String = ""
            Dim strWfPassName As String = ""
            Dim strWiId As String = ""
            Dim lWfId As Integer = 0
            Dim strKK As String = ""
            Dim strWfName = "", strPiId As String = ""
            Dim bWiIsTempSaved As Boolean = False

            ' A follow-on case keeps the current edit mode. Otherwise edit mode is left here and
            ' again after registration.
            If Not isNextOne Then ExitExcelEditMode()

            BeginShowMsg("新建文件，请稍候…")
            bScrUpdate = g_oOperator.GetScreenUpdating(False)
            ' CaseNew fills strFile, the workflow names, strWiId, lWfId, strPiId, the lock and
            ' hide field lists and strKK by reference. On failure the Return skips the Catch, so
            ' no rollback runs, but the Finally still restores the host state.
            If Not g_oEMnew.CaseNew(rtId, _
                                    strFile, strWfPassName, strWfPassType, _
                                    strWiId, lWfId, strWfName, strPiId, sLockFlds, sHideFlds, _
                                    strKK, bWiIsTempSaved, 0, rcId, False) Then
                EchoError(AppInstance.ExcelAppHwnd, g_oEMnew.ErrNumber, g_oEMnew.ErrDescription, "", True)
                Return
            End If
            ' The recent list is updated before registration, so it is recorded even if RegNewBook
            ' then fails.
            ProcRecentCaseMenu(rtId, rtName, isNextOne, keyOfLastbook, recent)
            m_bActiveBookEventStop = True
            ' A non-empty strWiId is passed as a flag telling the registration that a work item
            ' came with the new case.
            If Not RegNewBook(CESEnum_BookType.BkCase, strFile, rtId, rtName, False, strPiId, _
                              strWfPassName, True, strWfPassType, lWfId, strWfName, strWiId, _
                              False, False, (strWiId <> ""), bWiIsTempSaved, False, CESEnum_fileFormat.Xls, _
                              isCaxForm, needRestoreWorkBench, caller, False, bannerId, False, False) Then
                Return
            End If

            If Not isNextOne Then ExitExcelEditMode()
        
            bDispAlert = g_oOperator.GetDisplayAlert(False)
            m_bActiveBookEventStop = False
            bCalcAuto = g_oOperator.GetPerfZero(False)

            lExcelAppHwnd = AppInstance.ExcelAppHwndAtOpening
            m_ClientEvent.Active(lExcelAppHwnd)

            ' The caption's last argument is True only when CaseNew returned a nonzero workflow
            ' id.
            g_oOperator.CumGetActiveWorkbook(BookCaption_(CESEnum_BookType.BkCase, rtName, False, True, lWfId <> 0))
            g_oOperator.SaveWorkbookFormat()
            ActiveActBook(True)
            ' If the book reports view-only, it is set back once Show is done and the flag is
            ' cleared, so the Finally block does not repeat it. After a failure, the Finally block
            ' does the restore instead.
            loginUserHasPermission = g_oOperator.GetWbViewOnly(False)
            Dim oCurBook As XlCaseBook = Nothing
            Dim oLastBook As XlCaseBook = Nothing
            If Len(keyOfLastbook) > 0 Then
                oLastBook = m_oBooks.Item(keyOfLastbook)
            End If
            oCurBook = m_oActBook
            ' Data moves from the last book in one of two ways. A follow-on whose book has
            ' no-clear fields copies through CopyFromLastBook. A non-follow-on with initial data
            ' runs TransData over the KK and tables. Without keyOfLastbook, neither runs.
            If isNextOne And Len(keyOfLastbook) > 0 And oCurBook.HasNoClearFld Then
                oCurBook.CopyFromLastBook(oLastBook, strKK)
            ElseIf Not isNextOne And m_oCVbaPub.m_bHasInitData And Len(keyOfLastbook) > 0 Then
                m_oCVbaPub.TransData(oCurBook.KK, oLastBook.KK, oCurBook.Tables, oCurBook.XlTables, oLastBook.XlTables, strKK)
            End If
            ' A False from Show becomes an error carrying the book's own number and text, which
            ' the Catch reports as -962.
            If Not oCurBook.Show(sLockFlds, sHideFlds, strKK, False, (rcId <> ""), False, g_oHome.WorkSectionPromptStyle, False) Then
                Err.Raise(oCurBook.ErrNumber, , oCurBook.ErrDescription)
            End If

            If loginUserHasPermission Then
                g_oOperator.SetWbViewOnly(True)
                loginUserHasPermission = False
            End If
            SelectionChangedOnOpen()
        Catch ex As Exception
            ' Undoes activation and any data transfer begun by TransData before reporting.
            ActiveActBook(False)
            EndShowMsg()
            m_oCVbaPub.RollBackTrans()
            EchoError(AppInstance.ExcelAppHwnd, -962, ex.Message, "", True)
        Finally
            m_bActiveBookEventStop = False
            ' Errors from Clear are swallowed, so the restoring steps in the inner Finally always
            ' run.
            Try
                If m_oCVbaPub.m_bHasInitData Then m_oCVbaPub.Clear()
            Catch ex As Exception
            Finally
                EndShowMsg()
                If loginUserHasPermission Then g_oOperator.SetWbViewOnly(True)
                If bScrUpdate Then g_oOperator.SetSheetsNoGridLines(True)
                If bDispAlert Then g_oOperator.DispAlert(True)
                If bCalcAuto Then g_oOperator.PerfZero(True)
                AppInstance.Active(lExcelAppHwnd, 0)

                m_ClientEvent.m_SelectionChange(0)
                ' If CaseNew failed, strFile is empty and the title is left alone. Otherwise, for
                ' example, "D:\cases\b1.xls" gives "b1.xls", which is set only if the current text
                ' differs ignoring case, so "B1.XLS" stays.
                Dim strTitle As String = Path.GetFileName(strFile)
                Dim strTargetTemp As String = g_oOperator.GetXlCmdText()

                If Not String.IsNullOrEmpty(strTitle) Then
                    If String.Compare(strTitle, strTargetTemp, True) <> 0 Then
                        g_oOperator.SetXlCmdText(strTitle)
                    End If
                End If
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Records the type in the recent list only for a non-follow-on case whose type differs from
    ''' the last book's. Example: a last book with RtId "A" and rtId "a" compare equal under Option
    ''' Compare Text, so nothing is recorded. With an empty key, bSameBill stays False and the type
    ''' is recorded.
    ''' </summary>
    Private Sub ProcRecentCaseMenu(ByVal rtId As String, ByVal rtName As String, _
                                   ByVal isNextOne As Boolean, ByVal keyOfLastbook As String, ByVal recent As Boolean)
        Dim oLastBook As XlCaseBook = Nothing
        Dim bSameBill As Boolean
        If Len(keyOfLastbook) > 0 Then
            oLastBook = m_oBooks.Item(keyOfLastbook)
            bSameBill = oLastBook.RtId = rtId
        End If
        If Not isNextOne And Not bSameBill Then
            SaveURecent_case(rtId, rtName, recent)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only after Show succeeds. It returns False when a writable copy is already
    ''' open, when CaseOpen or RegNewBook fails, or after an exception, which is reported rather
    ''' than thrown.
    ''' </summary>
    Public Function OpenCase(ByVal rcId As String, ByVal isReadonly As Boolean, _
                            Optional ByVal wiId As String = "", _
                            Optional ByVal keyOfLastbook As String = "", _
                            Optional ByVal isCaxForm As Boolean = False, _
                            Optional ByVal needRestoreWorkBench As Boolean = False, _
                            Optional ByVal caller As Object = Nothing, _
                            Optional ByVal noCheckAuth As Boolean = True, _
                            Optional ByVal noError As Boolean = False, _
                            Optional ByVal bannerId As Integer = -1, _
                            Optional ByVal getFile As Boolean = False, _
                            Optional ByVal localPath As String = "", _
                            Optional ByVal showPromptMessage As Boolean = True, _
                            Optional ByVal canUpd As Boolean = False, _
                            Optional ByVal canRedo As Boolean = False, _
                            Optional ByVal showWi As Boolean = True, _
                            Optional ByVal nextNew As Boolean = False) As Boolean
        Dim bSuccess As Boolean = False
        Dim bScrUpdate As Boolean = False
        Dim bCalcAuto As Boolean = False
        Dim bDispAlert As Boolean = False
        Dim strFile As String = ""
        Dim lExcelAppHwnd As Integer = 0

        Dim bWithFile As Boolean
        Dim sLockFlds As String = ""
        Dim sHideFlds As String = ""
        Dim lPiId As String = ""
        Dim bWiIsTempSaved As Boolean = False
        Dim lIsFirst As Integer
        Dim bLogoutAfterCommit As Boolean
        Dim bSaveRetData As Boolean
        Dim bTaskReadOnly As Boolean

        Dim loginUserHasPermission As Boolean = False
        Try
            Dim strWriteLog As String = ""
            Dim lWaId As Integer = 0, strWaName As String = ""
            Dim strKK As String = ""
            Dim rtId As String = ""
            Dim strRtName As String = ""
            If Not isReadonly Then
                '写者打开案件时检查是否已经被打开，如若已打开，则跳到该案件
                If Not String.IsNullOrEmpty(rcId) AndAlso m_oBooks.Count > 0 Then
                    Dim oBk As XlCaseBook
                    For i = 1 To m_oBooks.Count
                        If m_oBooks.Item(i).BookType = CESEnum_BookType.BkCase Then
                            oBk = TryCast(m_oBooks.Item(i), XlCaseBook)
                            If Not oBk.IsReadonly AndAlso oBk.RcId = rcId Then
                                EchoMsg(ResString.GetResString("CESCaseS_CasopeYet"), ResString.GetResString("CLHSFeedback_FuncTip"))
                                ActiveBook_(oBk.FullName, oBk.FileName, False)
                                Return False
                            End If
                        End If
                    Next
                End If
            End If

            ' Read-only copies are never matched, so several may be open at once.
            If Not nextNew Then ExitExcelEditMode()

            If showPromptMessage Then BeginShowMsg(ResString.GetResString("CESCaseS_NoFDoc"))
            bScrUpdate = g_oOperator.GetScreenUpdating(False)

            Dim oLastBook As XlCaseBook = Nothing
            If Len(keyOfLastbook) > 0 Then
                oLastBook = m_oBooks.Item(keyOfLastbook)
            End If

            Dim openret = New cOpenResult
            ' The work-item id is sent only when showWi is True. A failure with ErrNumber 0
            ' returns False without any message.
            If Not g_oEMnew.CaseOpen(openret, rcId, isReadonly, IIf(showWi, wiId, ""), noCheckAuth, noError, getFile, localPath, False) Then
                If g_oEMnew.ErrNumber <> 0 Then
                    EchoError(AppInstance.ExcelAppHwnd, g_oEMnew.ErrNumber, g_oEMnew.ErrDescription, "", True)
                End If
                Return False
            End If
            ' Every value CaseOpen produced is copied out of the result object before
            ' registration.
            strFile = openret.fileName
            rtId = openret.rtId
            bWithFile = openret.withFile
            strKK = openret.kk
            lWaId = openret.wftId
            strWaName = openret.wftName
            lPiId = openret.piId
            sLockFlds = openret.lockFlds
            sHideFlds = openret.hideFlds
            bWiIsTempSaved = openret.wiIsTempSaved
            lIsFirst = openret.isFirst
            bLogoutAfterCommit = openret.logoutAfterCommit
            bSaveRetData = openret.saveRetData
            bTaskReadOnly = openret.taskReadOnly
            m_bActiveBookEventStop = True

            ' The first-open indicator is passed as True only when isFirst equals 2.
            If Not RegNewBook(CESEnum_BookType.BkCase, strFile, rtId, strRtName, False, strKK, _
                              rcId, False, wiId, lWaId, strWaName, lPiId, _
                              isReadonly, bWiIsTempSaved, (lIsFirst = 2), bLogoutAfterCommit, bSaveRetData, CESEnum_fileFormat.Xls, _
                              isCaxForm, needRestoreWorkBench, caller, bTaskReadOnly, bannerId, canUpd, canRedo) Then
                Return False
            End If

            If Not nextNew Then ExitExcelEditMode()
            bDispAlert = g_oOperator.GetDisplayAlert(False)
            m_bActiveBookEventStop = False
            bCalcAuto = g_oOperator.GetPerfZero(False)

            lExcelAppHwnd = AppInstance.ExcelAppHwndAtOpening
            m_ClientEvent.Active(lExcelAppHwnd)

            g_oOperator.CumGetActiveWorkbook(BookCaption_(CESEnum_BookType.BkCase, strRtName, isReadonly, False, lWaId <> 0))
            g_oOperator.SaveWorkbookFormat()
            ActiveActBook(True)
            loginUserHasPermission = g_oOperator.GetWbViewOnly(False)
            bSuccess = True
            ' DirectCast fails if the activated book is not an XlCaseBook, and that failure lands
            ' in the Catch.
            Dim oCurBook As XlCaseBook = DirectCast(m_oActBook, XlCaseBook)
            If m_oCVbaPub.m_bHasInitData And Len(keyOfLastbook) > 0 Then
                m_oCVbaPub.TransData(oCurBook.KK, oLastBook.KK, oCurBook.Tables, oCurBook.XlTables, oLastBook.XlTables, strWriteLog)
            End If
            ' A False from Show is treated as failure only when the book also has a nonzero
            ' ErrNumber. The last argument is True when a local path is given and getFile is
            ' False.
            If Not oCurBook.Show(sLockFlds, sHideFlds, strWriteLog, bWithFile, False, getFile, _
                                 g_oHome.WorkSectionPromptStyle, Not getFile AndAlso Not String.IsNullOrEmpty(localPath)) AndAlso oCurBook.ErrNumber <> 0 Then
                Throw New Exception(oCurBook.ErrDescription)
            End If

            SelectionChangedOnOpen()
            Return True

        Catch ex As Exception
            ActiveActBook(False)
            EndShowMsg()
            ' After reporting, control falls through the Finally to the closing Return False.
            ErrorControl.EchoError(ex, -1070, ResString.GetResString("CESCaseS_OpenCPro"), AppInstance.ExcelAppHwnd)
        Finally
            m_bActiveBookEventStop = False
            Try
                If m_oCVbaPub.m_bHasInitData Then m_oCVbaPub.Clear()
            Catch ex As Exception
            Finally
                EndShowMsg()
                If loginUserHasPermission Then g_oOperator.SetWbViewOnly(True)
                If bCalcAuto Then g_oOperator.PerfZero(True)
                If bScrUpdate Then g_oOperator.SetSheetsNoGridLines(True)
                If bDispAlert Then g_oOperator.DispAlert(True)
                AppInstance.Active(lExcelAppHwnd, 0)
                m_ClientEvent.m_SelectionChange(0)

                Dim strTitle As String = Path.GetFileName(strFile)
                Dim strTargetTemp As String = g_oOperator.GetXlCmdText()

                If Not String.IsNullOrEmpty(strTitle) Then
                    If String.Compare(strTitle, strTargetTemp, True) <> 0 Then
                        g_oOperator.SetXlCmdText(strTitle)
                    End If
                End If

                ' Focus is handed back to the foreground window when the application reports WPS
                ' rich-text focus.
                If g_oOperator.IsWPSRichtextFocus() Then
                    SetForegroundWindowForWPS()
                End If
            End Try
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Opens the case writable for the given work item with workbench restore, with authorization
    ''' checking on and the work item shown.
    ''' </summary>
    Public Sub DealWi(ByVal rcId As String, ByVal wiId As String, ByVal bannerId As Integer)
        OpenCase(rcId, False, wiId, "", False, True, Nothing, False, False, bannerId, False, "", True, False, False, True, False)
    End Sub

#End Region

#Region "工作表操作、文件级操作"

    ''' <summary>
    ''' Does nothing when there is no active book or the active book is not a case book. The two
    ''' empty strings are passed to the book's AddLink unchanged.
    ''' </summary>
    Public Sub AddLink(ByVal path As String, _
                    ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer)
        If Not m_oActBook Is Nothing Then
            If m_oActBook.BookType <> CESEnum_BookType.BkCase Then
                Return '非案件簿不支持
            End If
            Dim oCurBook As XlCaseBook = DirectCast(m_oActBook, XlCaseBook)
            oCurBook.AddLink(path, sh, r, c, "", "")
        End If
    End Sub

    ''' <summary>
    ''' Same guard as AddLink: only an active case book receives the picture.
    ''' </summary>
    Public Sub AddPicture(ByVal path As String, _
                    ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer)
        If Not m_oActBook Is Nothing Then
            If m_oActBook.BookType <> CESEnum_BookType.BkCase Then
                Return   '非案件簿不支持
            End If
            Dim oCurBook As XlCaseBook = DirectCast(m_oActBook, XlCaseBook)
            oCurBook.AddPicture(path, sh, r, c, "")
        End If
    End Sub


    ''' <summary>
    ''' The book is looked up through GetBook(fileName). The call returns False if no book is found,
    ''' the book is not a case book, or any exception occurs, since exceptions are swallowed.
    ''' </summary>
    Public Function ProtectBook(Optional ByVal fileName As String = "") As Boolean
        Try
            Dim oBk As XlBook = GetBook(fileName)
            If oBk Is Nothing OrElse oBk.BookType <> CESEnum_BookType.BkCase Then Return False
            Dim oCurBook As XlCaseBook = DirectCast(oBk, XlCaseBook)
            oCurBook.ProtectBook(0)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the case book's own UnProtectBook result. A missing or non-case book, or an
    ''' exception, gives False.
    ''' </summary>
    Public Function UnProtectBook(Optional ByVal fileName As String = "") As Boolean
        Try
            Dim oBk As XlBook = GetBook(fileName)
            If oBk Is Nothing OrElse oBk.BookType <> CESEnum_BookType.BkCase Then Return False
            Dim oCurBook As XlCaseBook = DirectCast(oBk, XlCaseBook)
            Return oCurBook.UnProtectBook(True)
        Catch ex As Exception
        End Try
        Return False
    End Function

#End Region

End Class
