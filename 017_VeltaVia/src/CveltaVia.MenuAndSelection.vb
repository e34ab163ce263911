' Sets which menu commands the operator object enables, based on the active book, its workflow
' task and its template, and passes cell focus and double-click events on to case-book handling.
' DealMenu works out its flags inside a Try block, so any failure leaves them at their False or
' empty defaults. It then pushes every flag through g_oOperator.SetMenu and ends by calling
' InitOperatorBookProp. SelectionChangedOnOpen and SelectionChanged read the focused range back
' from g_oOperator, unpack it and forward it to SelectionChange. All of these methods share
' m_oActBook and g_oOperator, and the workflow and template lookups connect with g_newConnState.
Option Compare Text

Imports System.Text
Imports System.Windows.Forms
Imports ESBasic.Helpers
Imports ESBasic
Imports CollaborationDm
Imports ESBasic.ObjectManagement
Imports ESBaseControl
Imports ESBasic.Security
Imports gregn6Lib
Imports ESBasic.Parallel
Imports ESCOMCtl
Imports BsSystemOptionAtom
Imports Infragistics.Win.UltraWinTree
Imports ESMbCore12
Imports CESMbCore12
Imports ESFpCore
Imports ClientPub
Imports ESESign
Imports ESMbCore121
Imports Spire.Xls
Imports ESBasic.Loggers
Imports trObjdev
Imports ESClientCheck
Imports GridEx

Imports ClearMeterLib
Imports ESDm

Partial Public Class CveltaVia

    ''' <summary>
    ''' Works out the enabled state of each menu command for the active book. Only case books query
    ''' workflow, template and rule data; other book types only decide Save As and clear the rule
    ''' list.
    ''' </summary>
    Private Sub DealMenu(ByVal bkType As CESEnum_BookType)
        Dim bSaveAs As Boolean = False
        Dim bSaveLocal As Boolean = False
        Dim sCaseEditSaveCaption As String = String.Empty

        Dim bPrint As Boolean = False
        Dim bSaveCurSheet As Boolean = False
        Dim bCanReappendix As Boolean = False
        Dim bCanRedo As Boolean = False
        Dim bCanRedoDelete As Boolean = False
        Dim bCanUpd As Boolean = False
        Dim oTaskMgr As New cWorkflowRepo
        Dim bHasNext As Boolean = False
        Dim bHasPrev As Boolean = False
        Dim bHasReAppendix As Boolean = False
        ' Every step in the case branch below relies on this check, because it casts m_oActBook to
        ' XlCaseBook.
        Dim isCase As Boolean = (m_oActBook IsNot Nothing AndAlso m_oActBook.BookType = CESEnum_BookType.BkCase)
        Try
            If isCase Then
                Dim bk As XlCaseBook = CType(m_oActBook, XlCaseBook)
                bHasReAppendix = (Not bk.IsNew)
                ' Banner media is shown only for books that are already saved and have a banner id
                ' of 0 or more. bHasPrev and bHasNext are passed to ShowBannerMedia and otherwise
                ' stay False.
                If bHasReAppendix Then
                    If bk.BannerId >= 0 Then
                        m_ClientEvent.ShowBannerMedia(bk.BannerId, bHasPrev, bHasNext)
                    End If
                End If
                ' An editable book attached to a work item takes its temp-save, return and print
                ' rights from its current workflow task.
                If (Not bk.IsReadonly) AndAlso bk.WiId <> "" Then
                    Dim oTask As cWfTask
                    oTaskMgr.Connect(g_newConnState, "", "")
                    oTask = oTaskMgr.GetOneTask(bk.WftId, False)
                    If oTask Is Nothing Then
                        ' Err.Raise throws into the Catch below, so the menus are set with default
                        ' (disabled) flags.
                        Err.Raise(oTaskMgr.ErrNumber, , oTaskMgr.ErrDescription)
                    End If


                    ' Temp save needs all three: the task is not completed immediately, the task
                    ' allows temp saving, and the work item is not read-only.
                    bSaveCurSheet = (oTask.Flag <> CESEnum_wftaskCoManner.eImmediateComplete) AndAlso (Not oTask.NoTempSave) AndAlso (Not bk.WiIsReadOnly)
                    ' A book can be returned to an earlier step only if it is saved, is not at the
                    ' first step, the task allows returning and the work item is writable.
                    bCanReappendix = (Not bk.IsNew) AndAlso (Not bk.IsFirst) AndAlso oTask.CanReturn AndAlso Not bk.WiIsReadOnly
                    sCaseEditSaveCaption = oTask.SaveCaption

                    bk.PrtEnabled = oTask.PrtEnabled
                Else
                    Dim oWfMgr As New cWorkflowRepo
                    Dim oTask As cWfTask
                    oWfMgr.Connect(g_newConnState, "", "")
                    ' A WftId of 0 means the book has no current task, so the last completed task
                    ' for its RcId decides the print rights.
                    If bk.WftId <> 0 Then
                        oTask = oWfMgr.GetOneTask(bk.WftId, False)
                    Else
                        oTask = oWfMgr.GetLastCompleteTask(bk.RcId)
                    End If
                    If Not oWfMgr.ErrNumber = 0 Then
                        Throw New Exception(oWfMgr.ErrDescription)
                    End If
                    If Not oTask Is Nothing Then
                        Dim oTmpMgr As New cTmpRepo
                        Dim oTemp As cTmp

                        oTmpMgr.Connect(g_newConnState, "", "")
                        oTemp = oTmpMgr.GetOne(bk.RtId, CESEnum_KeyName.eId, False)
                        ' This is the same as Not UseWfPrintRead OrElse PrtReadEnabled. For
                        ' example, UseWfPrintRead=True with PrtReadEnabled=False gives False,
                        ' while UseWfPrintRead=False gives True whatever the task says.
                        bk.PrtEnabled = (Not oTemp.Prop.UseWfPrintRead) OrElse (oTask.PrtReadEnabled AndAlso oTemp.Prop.UseWfPrintRead)

                    End If
                End If

                bCanRedoDelete = bk.HasRule_manualApp()

                ' Three parallel pipe-separated lists with matching positions: rule id, rule name
                ' and rule type.
                Dim sbRuleIds As New System.Text.StringBuilder, sbRuleNames As New System.Text.StringBuilder, sbRuleTypes As New System.Text.StringBuilder
                ' Query rules are kept only when PubFunc.ItemExists matches EXECMANUAL against
                ' r.Op, using "|" as the separator, and the rule is flagged for the menu.
                For i As Integer = 0 To bk.RuleQrys.Count - 1
                    Dim r As cRuleQry = bk.RuleQrys.Item(i)
                    If PubFunc.ItemExists(CESEnum_RuleDefine.EXECMANUAL, r.Op, "|") Then
                        If r.AppMenu Then
                            sbRuleIds.Append("|" & r.RuleId)
                            sbRuleNames.Append("|" & r.RuleName)
                            sbRuleTypes.Append("|" & CType(r.RuleType, Integer))
                        End If
                    End If
                Next
                ' Manual update rules use the same filter, but match on EXEC_UPDMASTER.
                For i As Integer = 0 To bk.RuleUpdsManualExec.Count - 1
                    Dim r As cRuleBase = bk.RuleUpdsManualExec.Item(i)
                    If PubFunc.ItemExists(CESEnum_RuleDefine.EXEC_UPDMASTER, r.Op, "|") Then
                        If r.AppMenu Then
                            sbRuleIds.Append("|" & r.RuleId)
                            sbRuleNames.Append("|" & r.RuleName)
                            sbRuleTypes.Append("|" & r.RuleType)
                        End If
                    End If
                Next
                If sbRuleIds.Length > 0 AndAlso sbRuleNames.Length > 0 Then
                    ' Every entry is prefixed with "|", so Substring(1) removes the leading
                    ' separator. For example, rules 5 "A" (type 1) and 7 "B" (type 2) give
                    ' "5|7#A|B#1|2".
                    g_oOperator.SetRules(sbRuleIds.ToString.Substring(1) & "#" & sbRuleNames.ToString.Substring(1) & "#" & sbRuleTypes.ToString.Substring(1))
                Else
                    ' An empty string clears any rules left over from the book shown before.
                    g_oOperator.SetRules("")
                End If

                If bk.CanPrint AndAlso bk.PrtEnabled Then
                    bPrint = True
                    ' A new book, or one at its first step, can print only when its template does
                    ' not require saving before printing.
                    If bk.IsNew OrElse bk.IsFirst Then
                        bPrint = Not bk.TmpProp.NoSaveNoPrint
                    End If
                End If

                ' Save As is offered for read-only books and for books with no current task.
                bSaveAs = bk.IsReadonly OrElse bk.WftId = 0

                ' A query-only book also needs its template's QrySaveLocal setting. Any other book
                ' needs only SaveLocal.
                bSaveLocal = (bk.QryOnly AndAlso bk.TmpProp.QrySaveLocal AndAlso bk.SaveLocal) OrElse (Not bk.QryOnly AndAlso bk.SaveLocal)

                ' Only read-only, non-query books get Redo (when tied to a work item) or Edit
                ' (when not).
                If bk.IsReadonly AndAlso Not bk.QryOnly Then
                    If bk.WiId <> "" Then
                        bCanRedo = bk.CanRedo
                    Else
                        bCanUpd = bk.CanUpd
                    End If
                End If
            Else
                ' For books that are not case books, Save As is offered for every type except the
                ' template book.
                bSaveAs = (bkType <> CESEnum_BookType.BkTmp)
                g_oOperator.SetRules("")
            End If

        Catch ex As Exception
            ErrorControl.EchoError(ex, -1, "", 0)
        End Try
        ' These calls run after the Try block, so the menus are updated even when working out the
        ' flags failed.
        g_oOperator.SetMenu(CESEnum_MenuPara.FillPrevPage, bHasPrev)
        g_oOperator.SetMenu(CESEnum_MenuPara.FillNextPage, bHasNext)
        ' The task's save caption both enables CaseSave and supplies its label. An empty caption
        ' disables it.
        g_oOperator.SetMenu(CESEnum_MenuPara.CaseSave, Not String.IsNullOrEmpty(sCaseEditSaveCaption), sCaseEditSaveCaption)
        g_oOperator.SetMenu(CESEnum_MenuPara.ApplyRule, bCanRedoDelete)
        g_oOperator.SetMenu(CESEnum_MenuPara.FillTempSave, bSaveCurSheet)
        g_oOperator.SetMenu(CESEnum_MenuPara.FillUntreadWI, bCanReappendix)
        ' Row, column, merge, link, picture, date and popup fill commands are always switched off
        ' here.
        g_oOperator.SetMenu(CESEnum_MenuPara.FillInsRow, False)
        g_oOperator.SetMenu(CESEnum_MenuPara.FillDelRow, False)
        g_oOperator.SetMenu(CESEnum_MenuPara.FillInsColumn, False)
        g_oOperator.SetMenu(CESEnum_MenuPara.FillDelColumn, False)

        g_oOperator.SetMenu(CESEnum_MenuPara.FillMerge, False)
        g_oOperator.SetMenu(CESEnum_MenuPara.FillUnMerge, False)
        g_oOperator.SetMenu(CESEnum_MenuPara.FillLink, False)
        g_oOperator.SetMenu(CESEnum_MenuPara.FillPicture, False)
        g_oOperator.SetMenu(CESEnum_MenuPara.FillDate, False)
        g_oOperator.SetMenu(CESEnum_MenuPara.FillPopup, False)
        g_oOperator.SetMenu(CESEnum_MenuPara.FillLinkSaveAs, False)

        g_oOperator.SetMenu(CESEnum_MenuPara.FillPrint, bPrint)
        g_oOperator.SetMenu(CESEnum_MenuPara.CaseSaveAs, bSaveAs)
        g_oOperator.SetMenu(CESEnum_MenuPara.FillRelatedDocs, bkType = CESEnum_BookType.BkCase)

        g_oOperator.SetMenu(CESEnum_MenuPara.SaveLocal, bSaveLocal)
        g_oOperator.SetMenu(CESEnum_MenuPara.CaseEdit, bCanUpd)
        g_oOperator.SetMenu(CESEnum_MenuPara.CaseRedo, bCanRedo)

        ' The book properties are set after the menus on every call.
        InitOperatorBookProp(bkType)
    End Sub

    ''' <summary>
    ''' Sends the template's paste and formula-lock rules to the operator. Books that are not case
    ''' books get paste allowed, not limited to values, and formulas unlocked.
    ''' </summary>
    Private Sub InitOperatorBookProp(ByVal bkType As CESEnum_BookType)
        Dim bCanPaste As Boolean = True
        Dim bPasteVOnly As Boolean = False
        Dim bLockFormula As Boolean = False
        Dim bk As XlCaseBook
        If bkType = CESEnum_BookType.BkCase Then
            ' bkType comes from the caller and is not checked against m_oActBook, so a BkCase
            ' value assumes the active book really is an XlCaseBook.
            bk = CType(m_oActBook, XlCaseBook)

            bCanPaste = Not bk.TmpProp.NoPaste
            bPasteVOnly = bk.TmpProp.PasteVOnly
            bLockFormula = bk.TmpProp.LockFormula
        End If
        Call g_oOperator.SetBookProp(bkType, bCanPaste, bPasteVOnly, bLockFormula)
    End Sub
    Private Sub SelectionChangedOnOpen()
        ' On open, the current sheet focus is used as the range to handle, and opened is True.
        Call SelectionChanged(g_oOperator.GetSheetFocus(), True)
    End Sub

    Private Sub SelectionChanged(ByVal rng As Object, ByVal opened As Boolean)
        If m_oActBook Is Nothing Then
            Return
        End If
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then
            Return
        End If
        ' Expected layout: index 0 is the sheet id, 1 is r1, 2 is r2, 3 is c1 and 4 is the merge
        ' flag. No end column is passed on. A Nothing result means there is no usable focus.
        Dim tmps() As Object = g_oOperator.GetSheetFocus(rng)
        If tmps Is Nothing Then
            Exit Sub
        End If
        Dim sheetId As Integer
        Dim r1 As Integer
        Dim c1 As Integer
        Dim r2 As Integer
        Dim bMerge As Boolean

        sheetId = CType(tmps(0), Integer)
        r1 = CType(tmps(1), Integer)
        r2 = CType(tmps(2), Integer)
        c1 = CType(tmps(3), Integer)
        bMerge = CType(tmps(4), Boolean)

        ' The book id is read fresh from the operator rather than taken from m_oActBook.
        Call SelectionChange(g_oOperator.GetBookID(), sheetId, r1, r2, c1, bMerge, opened)
    End Sub

    ''' <summary>
    ''' 当双击单元格时
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SheetBeforeDoubleClick(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
        Try
            If m_oActBook Is Nothing Then
                Return
            End If
            If m_oActBook.BookType <> CESEnum_BookType.BkCase Then
                Return
            End If

            Dim fld As XlField
            Dim oTab As XlTable
            Dim bInField As Boolean
            Dim bk As XlCaseBook

            fld = Nothing
            oTab = Nothing
            bk = CType(m_oActBook, XlCaseBook)

            ' Only the top-left cell (r1, c1) is tested, so r2 and c2 play no part. fld and oTab
            ' are filled in when the cell belongs to a field.
            bInField = bk.CheckCellInFld(sheetId, r1, c1, r1, c1, fld, , oTab)
            If Not bInField Then
                Return
            End If

            ' Hidden fields and fields with a hidden control type ignore double-clicks.
            If fld.isHidden Then
                Return
            End If

            If fld.CtlType = CESxlEnum_ctlType.eXlHidden Then
                Return
            End If

            ' Only image fields react, by opening the picture viewer. Any exception in this
            ' handler is swallowed silently.
            If fld.BaseType = CESEnum_BaseType.eImage Then
                ShowPic()
            End If

        Catch ex As Exception
            '在工作流提交过程中刷新报表，发现当锚单元格是不可编辑单元格时，迷糊了
        End Try
    End Sub

End Class
