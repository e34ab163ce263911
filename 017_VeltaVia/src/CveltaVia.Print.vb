' Print setup, printing and merge commands for the CveltaVia class, all working on the active book
' m_oActBook through the shared g_oOperator. Page setup edits the print-property XML tree of the
' active book in a dialog and, when it is accepted, pushes the current sheet's settings to the
' sheet through PageSet. Printing is gated by CanPrint and then uses either the operator's own
' print or the prepare-print dialog and CesControl. m_bCasePrinted carries the outcome from
' CasePrint_Custom_ back to CasePrint, and AfterPrint stamps a print time on case books. The merge
' routines unprotect a writable case book, clip each field touched by the selection to the
' selected rectangle, merge or unmerge it, and then protect the book again.
Option Compare Text
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESCore3
Imports CLDBCommon
Imports CLDBCommon.CLPubStruct
Imports ESSignPad
Imports VeltaVia.ModPubVar
Imports ESPrinter3

Partial Public Class CveltaVia

    ''' <summary>
    ''' Reset to False at the start of every CasePrint_Custom_ call and set True only after the job
    ''' is handed to CesControl.CasePrint.
    ''' </summary>
    Private m_bCasePrinted As Boolean


    ''' <summary>
    ''' Any error is shown through EchoError and then resumes at label 2, which releases the local
    ''' references.
    ''' </summary>
    Private Sub Print_ShowPropSetup(Optional ByVal addr As String = "", Optional ByVal which As Integer = -1)

        'which  -1:页面设置；0：页眉；1：页脚

        Dim bPaperChanged As Boolean

        Dim sAddr As String = ""
        Dim sPrtFileName As String = ""
        Dim oSP As ESSheetProp


        On Error GoTo Err_

        '读取打印机信息和纸张信息
        Call GetPaperInfo()

        '检查服务是否在运行
        If Not gbPrtServiceRunning Then
            ' Leaves before the book's print properties are read or changed.
            EchoMsgInExcel(ResourceControl.LoadResString(346704), MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Dim nSh As Integer = g_oOperator.Sh '不只是打印插件的使用，强验证规则也使用。不能放入:Dim oTmpBook 中。

        Dim oTmpBook As XlTmpBook = m_oActBook
        ' Root holding the print configuration of every sheet; PopulateRTPrintProp and the dialog
        ' both work on this same tree.
        Dim roPrintProp As System.Xml.XmlElement = oTmpBook.Tmp_refreshPrintProp() '所有的打印配置信息节点

        If addr <> "" Then '转换为All
            '-------找到third.dll里头的配置串内容
            Call Print_getAddress(g_oOperator.Org, sAddr, sPrtFileName)
            oSP = New ESSheetProp '构造一个
            With oSP
                .RtId = oTmpBook.RtId
                .Sh = nSh
                .PropType = 0
                ' Only which = 0 picks the page header; -1 and 1 both pick the footer, so a call
                ' with addr and the default which writes a footer entry.
                .PropName = gaPrintPropName(IIf(which = 0, esPropName.ePageHeader, esPropName.ePageFooter))
                .PropValue1 = sPrtFileName
            End With
            Call PopulateRTPrintProp(roPrintProp, oSP) '将oSP配置到[All]的树上
        End If

        ' The current sheet's node is found by prefix + sheet number + tail and deep-copied before
        ' the dialog, so the copy keeps the values from before the edit; if no node matches,
        ' Nothing is passed.
        Dim roCurrSPPrintProp As System.Xml.XmlElement = roPrintProp.SelectSingleNode(gCstNdTmp_Print_Prop_Saxage & CStr(nSh) & gCstNdTmp_Print_Prop_Tail)
        If Not roCurrSPPrintProp Is Nothing Then roCurrSPPrintProp = roCurrSPPrintProp.CloneNode(True)

        m_bShowDialog = True
        ' The node is looked up again in roPrintProp rather than taking the clone, so that page
        ' setup uses the values as edited in the dialog.
        If CesControl.ShowPropSetup(oTmpBook.RtId, g_oOperator.Org, CStr(nSh), which, roPrintProp, roCurrSPPrintProp, bPaperChanged) = True Then '以某个sheet的当前配置为影子
            '改动了当前sheet的页面配置，就执行Excel页面设置
            RefreshExcelPageSetup(roPrintProp.SelectSingleNode(gCstNdTmp_Print_Prop_Saxage & CStr(nSh) & gCstNdTmp_Print_Prop_Tail), bPaperChanged)
        End If

2:
        roPrintProp = Nothing
        roCurrSPPrintProp = Nothing
        oSP = Nothing
        oTmpBook = Nothing

        Exit Sub
Err_:
        ' Resume 2 jumps to the cleanup block, so the routine ends normally after the message.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "", True)
        Resume 2

    End Sub

    '//更新打印设置
    Friend Sub RefreshExcelPageSetup(ByVal sheetNode As System.Xml.XmlElement, ByVal paperChanged As Boolean)
        Dim sPrintArea As String
        Dim sPrintTitleRows As String

        Dim sPrptPaperSize As String

        Dim sPrintQuality As String

        Dim oEx As Exception

        '//打印区域
        sPrintArea = Print_getPropVal(sheetNode, ModPrint.esPropName.ePrintArea, "", "", "")
        '// 顶端标题行
        sPrintTitleRows = Print_getPropVal(sheetNode, ModPrint.esPropName.ePrintTitleRows, "", "", "")
        '// 按纸张大小缩放打印
        sPrptPaperSize = Print_getPropVal(sheetNode, ModPrint.esPropName.ePrptPaperSize, "", "", "")

        ' Print quality is sent only when the dialog reported a paper change; otherwise PageSet
        ' receives an empty string for it.
        sPrintQuality = ""
        If paperChanged Then sPrintQuality = Print_getPropVal(sheetNode, ModPrint.esPropName.PrintQuality, "", "", "")

        ' An exception from PageSet is caught and kept in oEx without being shown, so the caller
        ' carries on.
        Try
            g_oOperator.PageSet(sPrintArea, sPrintTitleRows, sPrptPaperSize, sPrintQuality)

        Catch ex As Exception
            oEx = ex
        End Try

    End Sub

    ''' <summary>
    ''' Public entry point: if CanPrint refuses, nothing is printed and no print time is set.
    ''' </summary>
    Public Sub PrintReport(Optional ByVal useExcelPrint As Boolean = False)


        If Not CanPrint() Then Exit Sub '权限控制
        CasePrint(useExcelPrint)

    End Sub

    Private Sub CasePrint(Optional ByVal useExcelPrint As Boolean = False)
        'useExcelPrint为true,调用Excel的默认打印程序；否者调用中间件

        If useExcelPrint Then
            ' On this path AfterPrint runs as soon as Print returns.
            g_oOperator.Print()
            Call AfterPrint()
        Else
            ' batch False makes CasePrint_Custom_ show the prepare-print dialog.
            CasePrint_Custom_(False)
            ' The print time is recorded only when the job was sent to the middleware.
            If m_bCasePrinted Then Call AfterPrint()
        End If

    End Sub


    'batch为true：静默连续打印
    Private Sub CasePrint_Custom_(Optional ByVal batch As Boolean = False, Optional ByVal sheetName As String = "", Optional ByVal printName As String = "")
        ' sPrt holds the job as tab-separated lines; an empty sPrt means there is nothing to
        ' print.
        Dim sPrt As String

        Dim sAddr As String
        Dim sxCaseName As String
        Dim sCaseLab As String
        Dim sCaseFile As String

        Dim OActBook As XlCaseBook '案件

        sPrt = ""
        m_bCasePrinted = False

        '准备好打印条件（打印设置、配置）===========

        m_bShowDialog = True


        '设置服务器中的打印配置，判断哪些文件打印，在哪台打印机上打印
        If batch = True Then


            ' Silent mode builds a single line itself, e.g. sheetName "" gives "C" + Tab +
            ' "ACTSHEET" + CRLF.
            sPrt = "C" & Chr(9) & IIf(sheetName = "", "ACTSHEET", sheetName)

            sPrt &= vbCrLf
        Else
            '显示预打印对话框
            Call CesControl.ShowForm_PrePrint(sPrt)
        End If

        ' If the dialog leaves sPrt empty, the routine ends with m_bCasePrinted still False.
        m_bShowDialog = False

        '根据需要打印的文件和打印条件打印==========================
        If String.IsNullOrEmpty(sPrt) = False Then

            '获取必须获取的用于打印的关键信息===========================
            sAddr = ""
            sCaseLab = ""
            sCaseFile = ""
            sxCaseName = ""

            OActBook = m_oActBook

            ' Split uses a space as its delimiter, so a line with no spaces, such as "C" + Tab +
            ' "Sheet1" + CRLF, is passed whole; a False result ends the routine without printing.
            If OActBook.CasePrint(Split(sPrt)(0), sAddr, sCaseLab, sCaseFile, sxCaseName) = False Then Exit Sub

            m_bShowDialog = True

            CesControl.CasePrint(sPrt, sAddr, sCaseLab, sCaseFile, sxCaseName, printName)
            ' Set only after the hand-off, so CasePrint records a print time only on this path.
            m_bCasePrinted = True

            m_bShowDialog = False

        End If

    End Sub


    ''' <summary>
    ''' Returns without doing anything when there is no book or the book is not a case book, so it
    ''' can follow any print, and only case books get a print time.
    ''' </summary>
    Public Sub AfterPrint()
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        Dim OActBook As XlCaseBook   '案件
        OActBook = m_oActBook
        OActBook.SetPrintTime()
    End Sub


    ''' <summary>
    ''' Copies the file behind the active link field of a case book to a location the user chooses.
    ''' </summary>
    Private Sub CaseLinkSaveAs()

        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        On Error GoTo Err_
        Dim oCaseBook As XlCaseBook '案件
        oCaseBook = m_oActBook
        If oCaseBook.ActF Is Nothing Then Exit Sub
        Dim AF As XlField = oCaseBook.ActF

        ' The copy is offered only for a field that is not hidden, is not a hidden control and has
        ' link base type.
        If AF.isHidden = False Then
            If AF.CtlType <> CESxlEnum_ctlType.eXlHidden Then
                If AF.BaseType = CESEnum_BaseType.eLink Then

                    Dim xName As String = g_oOperator.objref
                    ' The object reference is split on PROP_DLMT, and its second part becomes the
                    ' default file name, so it needs at least two parts.
                    Dim sF() As String = Split(xName, PROP_DLMT)
                    Dim sFn As String '案件为： 文书分类名 + 文件名 + .doc；附件为前一个部分

                    sFn = sF(1)

                    Dim sDF As String, sCaseLinkPath As String

                    m_bShowDialog = True

                    sDF = ModFolder.SelectFileDlg(sFn, xName, False, "", DialogResult.OK, False)

                    m_bShowDialog = False

                    ' An empty result from the file dialog ends the routine with nothing copied.
                    If sDF = "" Then
                        Exit Sub
                    End If

                    sCaseLinkPath = oCaseBook.GetLinkPath()

                    ' With no link path there is nothing to copy, so control skips to cleanup.
                    If sCaseLinkPath = "" Then GoTo 2


                    ' CopyFile overwrites an existing target; the old file stays if the copy fails.

                    '通过Unc模式路径复制文件
                    My.Computer.FileSystem.CopyFile(sCaseLinkPath, sDF, True)


                End If
            End If
        End If

2:
        ' Errors are ignored in cleanup so that releasing references cannot jump back into Err_.
        On Error Resume Next
        oCaseBook = Nothing
        AF = Nothing
        Exit Sub
Err_:

        ' Shows the error with a context message, then finishes through the cleanup block.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "粘贴超链接文件时出错", True)
        Resume 2

    End Sub

    '//粘贴合并
    Private Sub FillMerge()

        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        On Error GoTo Err_
        Dim nLr1 As Integer, nLc1 As Integer, nLr2 As Integer, nLc2 As Integer
        Dim bInLine As Boolean
        Dim OBook As XlCaseBook
        OBook = m_oActBook
        ' A read-only book is left before it is unprotected, so its protection is never touched.
        If OBook.IsReadonly Then Exit Sub

        ' From here every exit, including errors through Resume 2, passes label 2 and protects the
        ' book again.
        OBook.UnProtectBook(False)

        Dim nStyle As CESEnum_TabStyle
        Dim nRow As Integer
        Dim aFld As XlField

        aFld = Nothing

        Dim bInTab As Boolean
        Dim nC1 As Integer, nR1 As Integer, nC2 As Integer, nR2 As Integer
        Dim bCellLimit As Boolean = False
        Dim xT As XlTable = Nothing
        '取得被选范围
        XlFunc.RngBound(g_oOperator.Objref, nR1, nC1, nR2, nC2, "")
        nRow = g_oOperator.Sh
        bCellLimit = False
        Dim aFlds As New List(Of XlField)
        ' CheckCellInFld fills aFlds, xT and nStyle; unless it sets bCellLimit, nothing is merged.
        bInLine = OBook.CheckCellInFld(nRow, nR1, nC1, nR2, nC2, aFld, nStyle, xT, bInTab, bCellLimit, aFlds)

        If bCellLimit = False Then GoTo 2

        '有外部单元。。。
        Dim oMergeDependF As XlField
        Dim nR3 As Integer
        Dim nC3 As Integer
        Dim nR4 As Integer
        Dim nC4 As Integer
        For Each aFld In aFlds

            ' The dependent field's range goes to MergeCell; when there is none, all four bounds
            ' are zero.
            oMergeDependF = xT(gcCstPreTabField & aFld.MergeDependFld)
            If Not oMergeDependF Is Nothing Then

                nR3 = oMergeDependF.Rng.r1
                nR4 = oMergeDependF.Rng.r2
                nC3 = oMergeDependF.Rng.c1
                nC4 = oMergeDependF.Rng.c2
            Else
                nR3 = 0
                nR4 = 0
                nC3 = 0
                nC4 = 0
            End If

            ' The field is clipped to the selection: field rows 5–10, cols 2–4 with selection rows
            ' 7–12, cols 1–3 gives rows 7–10, cols 2–3.
            nLr1 = System.Math.Max(aFld.Rng.r1, nR1)
            nLc1 = System.Math.Max(aFld.Rng.c1, nC1)
            nLr2 = System.Math.Min(aFld.Rng.r2, nR2)
            nLc2 = System.Math.Min(aFld.Rng.c2, nC2)

            ' The area is unmerged first and then merged again; the flag passed to MergeCell is
            ' True when the link type is not eHori.
            g_oOperator.UnMergeCell(nStyle, nRow, nLr1, nLc1, nLr2, nLc2, aFld.BaseType = CESEnum_BaseType.eTitle)
            g_oOperator.MergeCell(nStyle, nRow, nLr1, nLc1, nLr2, nLc2, aFld.LinkType <> Enum_LinkType.eHori, nR3, nC3, nR4, nC4, aFld.BaseType = CESEnum_BaseType.eTitle)

        Next


2:
        ' Runs on every path after the unprotect above.
        OBook.ProtectBook(0)

        OBook = Nothing

        Exit Sub
Err_:

        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "", True)
        Resume 2

    End Sub
    Private Sub FillUnMerge()

        ' Uses the same selection and field clipping as FillMerge, but only unmerges.
        If m_oActBook Is Nothing Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        On Error GoTo Err_

        Dim nLr1 As Integer, nLc1 As Integer, nLr2 As Integer, nLc2 As Integer
        Dim bInLine As Boolean
        Dim OBook As XlCaseBook
        OBook = m_oActBook
        ' A read-only book exits before it is unprotected.
        If OBook.IsReadonly Then Exit Sub
        OBook.UnProtectBook(False)

        Dim nStyle As CESEnum_TabStyle
        Dim nRow As Integer
        Dim aFld As XlField
        aFld = Nothing

        Dim bInTab As Boolean
        Dim nC1 As Integer, nR1 As Integer, nC2 As Integer, nR2 As Integer
        Dim xT As XlTable = Nothing

        '取得被选范围
        XlFunc.RngBound(g_oOperator.Objref, nR1, nC1, nR2, nC2, "")
        nRow = g_oOperator.Sh
        Dim bCellLimit As Boolean = False
        Dim aFlds As New List(Of XlField)
        bInLine = OBook.CheckCellInFld(nRow, nR1, nC1, nR2, nC2, aFld, nStyle, xT, bInTab, bCellLimit, aFlds)
        ' Nothing is unmerged unless CheckCellInFld sets bCellLimit; the book is still protected
        ' again at label 2.
        If bCellLimit = False Then GoTo 2

        Dim oMergeDependF As XlField

        Dim nLr3 As Integer, nLr4 As Integer, nLc3 As Integer, nLc4 As Integer

        For Each aFld In aFlds

            oMergeDependF = xT(gcCstPreTabField & aFld.MergeDependFld)
            If Not oMergeDependF Is Nothing Then

                nLr3 = oMergeDependF.Rng.r1
                nLr4 = oMergeDependF.Rng.r2
                nLc3 = oMergeDependF.Rng.c1
                nLc4 = oMergeDependF.Rng.c2

            End If

            ' Same clipping as in FillMerge: the field's range is cut down to the selected
            ' rectangle.
            nLr1 = System.Math.Max(aFld.Rng.r1, nR1)
            nLr2 = System.Math.Min(aFld.Rng.r2, nR2)
            nLc1 = System.Math.Max(aFld.Rng.c1, nC1)
            nLc2 = System.Math.Min(aFld.Rng.c2, nC2)

            g_oOperator.UnMergeCell(nStyle, nRow, nLr1, nLc1, nLr2, nLc2, aFld.BaseType = CESEnum_BaseType.eTitle)

        Next

2:
        ' Protects the book again on every path after the unprotect, including errors through
        ' Resume 2.
        OBook.ProtectBook(0)
        OBook = Nothing
        Exit Sub
Err_:

        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "", True)
        Resume 2

    End Sub


End Class
