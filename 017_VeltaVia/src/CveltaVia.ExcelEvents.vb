' Routes Excel application events (sheet activation, cell change, hyperlink follow, selection
' change, workbook activation, close and save) into the add-in's own handlers. Each public Excel_
' handler returns at once when g_oOperator is Nothing or its BlockBook flag is set, and reports
' any exception through EchoError with its own code. Workbook activation looks up the book's full
' name in m_oBooks to set m_oActBook, which the change, hyperlink and save handlers then read to
' check for a case book. Close and save both end in BookSave_, which receives a close flag and the
' cancel value.
Option Compare Text


Imports Microsoft.Win32
Imports ADODB

Imports ESBasic
Imports ESBasic.ObjectManagement
Imports ESBasic.Xml
Imports ESBasic.Security
Imports ESBasic.Threading
Imports ESBasic.Logger
Imports ESBasic.Helpers
Imports ESBasic.EnumCollection
Imports ESBasic.Widgets
Imports ESBasic.Cache
Imports ESBasic.Win32
Imports CMCSBase.Base
Imports ESEXCEL
Imports CMCSExcelTask
Imports CLDBCommon
Imports CLDBCommon.CDBBase
Imports CLDBCommon.DBCommonFunc
Imports CLDBCommon.TableNames
Imports CLDBCommon.GlobalDef
Imports ESCACHEBASE
Imports ESTMTCACHE
Imports ESDMTask
Imports ESDMTask.DMTaskFactory
Imports ESDMTask.EnumDef
Imports ClESRule

Imports CESDgExec
Imports CESDgExec.RuleVar
Imports ESCacheInterface
Imports ESCACHEBASE.TmpProperty
Imports CESDgExec.FzSearchTask

Imports CESDgExec.ESLawTask
Imports ESEventInterface.IDBLoadEventReal
Imports ESEventInterface

Partial Public Class CveltaVia

    '----------------------------------

    Public Sub OnSheetActivate(ByVal shIndex As Integer)
        Try
            '保护限定区域 

            '判断 
            If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkCase Then
                Return
            End If

            ' The cast below relies on the BookType check above: a book of type BkCase is treated
            ' as an XlCaseBook.
            If g_oOperator.CanProtectBook() Then
                CType(m_oActBook, XlCaseBook).ProtectBook(shIndex)
            End If

        Catch ex As Exception
            EchoError(ex, -1556, "sheet激活事件处理异常：", ExcelAppHwnd)
        End Try
    End Sub

    Public Sub Excel_SheetActivate(ByVal sh As Object)
        Try
            '判断 
            If g_oOperator Is Nothing OrElse g_oOperator.BlockBook Then Return

            ' There is no book-type check here, so SelectionChangedOnOpen runs whenever a sheet is
            ' activated, even when the active book is not a case book.
            SelectionChangedOnOpen()
        Catch ex As Exception
            EchoError(ex, -1353, "sheet激活事件处理异常：", ExcelAppHwnd)
        End Try
    End Sub

    Public Sub Excel_SheetChange(ByVal sh As Object, ByVal target As Object)
        Try
            '判断 
            If g_oOperator Is Nothing OrElse g_oOperator.BlockBook Then Return
            If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkCase Then Return

            OnSheetChange(sh, target)
        Catch ex As Exception
            EchoError(ex, -1369, "sheet change事件处理异常：", ExcelAppHwnd)
        End Try

    End Sub

    Private Sub OnSheetChange(ByVal sh As Object, ByVal target As Object)

        '判断
        Dim isMerge As Boolean
        ' An unmerged target is used as given; a merged one has its merge start cell looked up. The
        ' four values in mInfo are passed on in order.
        isMerge = g_oOperator.IsMerged(target)

        Dim mInfo As Object(), tarRange As Object
        If Not isMerge Then
            tarRange = target
        Else
            tarRange = g_oOperator.MergeStartCell(target)
        End If
        ' When GetMergeInfo returns Nothing, the handler ends without calling SheetChange.
        mInfo = g_oOperator.GetMergeInfo(tarRange)
        If mInfo Is Nothing Then Return
        ' isMerge is passed along so SheetChange can tell the merged case apart, because for a
        ' merged target the values come from the merge start cell, not from the cell that was
        ' edited.
        SheetChange(sh.Index, CInt(mInfo(0)), CInt(mInfo(1)), CInt(mInfo(2)), CInt(mInfo(3)), isMerge)

    End Sub

    Public Sub Excel_SheetFollowHyperlink(ByVal sh As Object, ByVal target As Object)
        Try

            '判断 
            If g_oOperator Is Nothing OrElse g_oOperator.BlockBook Then Return
            If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkCase Then Return

            ' 修正无超链接的单元格随意单击跳出时机的问题
            If Len(target.TextToDisplay) > 0 Then Return
            ' GetCurCell receives the target's address string, and a Nothing result ends the
            ' handler.
            Dim curCell As Object() = g_oOperator.GetCurCell(target.Address())

            If curCell Is Nothing Then Return
            SheetFollowHyperlink(sh.Index, CInt(curCell(0)), CInt(curCell(1)), False)

        Catch ex As Exception
            EchoError(ex, -1321, "excel超链接follow事件处理异常：", ExcelAppHwnd)
        End Try

    End Sub

    Public Sub Excel_SheetSelectionChange(ByVal sh As Object, ByVal target As Object)
        Try

            '判断 
            If g_oOperator Is Nothing OrElse g_oOperator.BlockBook Then Return

            SelectionChanged(target, False)
        Catch ex As Exception
            EchoError(ex, -1352, "选择区域改变事件处理异常：", ExcelAppHwnd)
        End Try
    End Sub

    Public Sub Excel_WorkbookActivate(ByVal wb As Object)
        Try
            '判断 
            If g_oOperator Is Nothing OrElse g_oOperator.BlockBook Then Return

            ActiveBookWithObj_(wb, False)
        Catch ex As Exception
            EchoError(ex, -1352, "workbook活动事件处理异常：", ExcelAppHwnd)
        End Try
    End Sub

    Public Sub Excel_WorkbookBeforeClose(ByVal wb As Object, ByRef cancel As Boolean)
        Try
            '判断 
            If g_oOperator Is Nothing OrElse g_oOperator.BlockBook Then Return

            ' Once the flag below has been set and left set, a later close event returns here
            ' without cancelling, so Excel's own close goes ahead.
            If g_oOperator.CanCloseByFloatMenu Then
                Return
            End If

            '有些文本不是在DMIS中打开的，需要判断
            If wb Is Nothing Then Return

            Dim wbSaved As Boolean = False
            Dim fileName As String = wb.FullName()  '工作簿的全称

            ' Only workbooks that FileInBooks accepts are intercepted. Any other workbook closes
            ' through Excel as normal.
            wbSaved = FileInBooks(fileName)
            If Not wbSaved Then Return

            g_oOperator.CanCloseByFloatMenu(True)
            ' Cancelling Excel's close hands control to OnWorkbookBeforeClose. The flag is set
            ' first so that the close event it triggers passes through the check above.
            cancel = True

            OnWorkbookBeforeClose(wb.Saved, fileName)
        Catch ex As Exception
            EchoError(ex, -1383, "workbook关闭事件处理异常：", ExcelAppHwnd)
        End Try
    End Sub

    Private Sub OnWorkbookBeforeClose(ByVal wbSaved As Boolean, ByVal fileName As String)
        ' An unsaved book goes through OnClose, which saves with the close flag and leaves
        ' CanCloseByFloatMenu set. A saved book resets the flag and goes straight to AfterClose.
        If wbSaved = False Then
            OnClose(fileName)
        Else
            g_oOperator.CanCloseByFloatMenu(False)
            AfterClose(fileName)
        End If

    End Sub

    Public Sub Excel_WorkbookBeforeSave(ByVal wb As Object, ByVal saveAsUI As Boolean, ByRef cancel As Boolean)
        Try

            '判断 
            If g_oOperator Is Nothing OrElse g_oOperator.BlockBook Then Return
            ' If an earlier handler has already cancelled the save, nothing here runs.
            If cancel Then Return

            If wb Is Nothing Then Return

            '必须另存为， 是当前书属于工作簿
            ' 意见书模板 保存阻断
            If saveAsUI AndAlso g_oOperator.SaveAsBlocked AndAlso m_oActBook IsNot Nothing AndAlso m_oActBook.BookType = CESEnum_BookType.BkCase Then
                cancel = True
                Return
            End If
            ' Here cancel is set but OnSave still runs, so BookSave_ receives cancel = True and
            ' can act on it.
            If Not g_oOperator.CanSaveByxBar AndAlso m_oActBook IsNot Nothing AndAlso m_oActBook.BookType = CESEnum_BookType.BkCase Then
                cancel = True
            End If

            OnSave(wb.FullName, cancel)
        Catch ex As Exception
            EchoError(ex, -1391, "workbook保存事件处理异常：", ExcelAppHwnd)
        End Try
    End Sub

    '不在包含路径中
    Public Sub OnClose(ByVal fileName As String)
        ' Closing passes True for the close flag and always False for cancel.
        BookSave_(fileName, True, False)
    End Sub

    Public Sub OnSave(ByVal fileName As String, ByRef cancel As Boolean)
        BookSave_(fileName, False, cancel)
    End Sub

    Private Sub ActiveActBook(ByVal onOpening As Boolean)
        Try
            ' With AddinTag at zero or below, activation runs with Nothing. That gives an empty
            ' file name, so m_oActBook is cleared and the menus are set up for BkGeneral.
            If g_oOperator.AddinTag > 0 Then
                ActiveBookWithObj_(g_oOperator.ActWorkbook, onOpening)
            Else
                ActiveBookWithObj_(Nothing, onOpening)
            End If
        Catch ex As Exception
            EchoError(ex, -1352, "workbook活动事件处理异常：", ExcelAppHwnd)
        End Try
    End Sub

    Private Sub ActiveBookWithObj_(ByVal wb As Object, ByVal onOpening As Boolean)
        Dim fileName As String = ""
        Dim name As String = ""
        If Not wb Is Nothing Then
            fileName = wb.FullName
            name = wb.Name
        End If
        ActiveBook_(fileName, name, onOpening)
    End Sub

    Public Sub OnWorkbookActivate(ByVal fileName As String, ByVal name As String)
        ' m_bActiveBookEventStop lets callers suppress activation handling.
        If m_bActiveBookEventStop Then Exit Sub
        ActiveBook_(fileName, name, False)
    End Sub

    Private Sub ActiveBook_(ByVal fileName As String, ByVal name As String, ByVal onOpening As Boolean)
        '活动
        If Not String.IsNullOrEmpty(fileName) AndAlso m_oBooks.Exists(fileName) Then
            m_oActBook = m_oBooks.Item(fileName)
        Else
            m_oActBook = Nothing
        End If
        Dim bkType As CESEnum_BookType = CESEnum_BookType.BkGeneral
        If Not m_oActBook Is Nothing Then
            bkType = m_oActBook.BookType
        End If
        DealMenu(bkType)

        ' Menus, Office items and Excel UI visibility are refreshed on every activation, whether
        ' the book is known or not.
        g_oOperator.DealMsoItem(bkType)

        g_oOperator.HideExcelUI(g_oHome.HideHead, g_oHome.HideGridline, g_oHome.HideEditBox)

        If bkType = CESEnum_BookType.BkCase AndAlso Not onOpening Then   '文件打开过程中，到ComRibbion中再执行命令
            SelectionChangedOnOpen()
        End If

    End Sub

    Private Sub DealMenuPrint()
        Dim bValid As Boolean = CanPrint()
        g_oOperator.DealMenu(CESEnum_MenuPara.FillPrint, bValid)

        ' The export state is updated together with the print menu item.
        g_oOperator.UpdateExportStat()

    End Sub

    Private Function CanPrint() As Boolean
        ' Printing is allowed by default, so any book that is not a case book, or no active book
        ' at all, can be printed.
        Dim bValid As Boolean = True

        If Not m_oActBook Is Nothing AndAlso m_oActBook.BookType = CESEnum_BookType.BkCase Then
            Dim oneCase As XlCaseBook = CType(m_oActBook, XlCaseBook)
            bValid = (oneCase.CanPrint AndAlso oneCase.PrtEnabled())
            If bValid Then
                ' Example: CanPrint True, PrtEnabled True, IsNew True and NoSaveNoPrint True give
                ' False. A new or first-time case book cannot be printed before saving when its
                ' template property forbids it.
                If oneCase.IsNew OrElse oneCase.IsFirst Then '新件 
                    bValid = Not oneCase.TmpProp.NoSaveNoPrint
                End If
            End If
        End If

        Return bValid
    End Function

End Class
