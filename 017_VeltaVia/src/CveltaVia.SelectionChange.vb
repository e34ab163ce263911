' Handles a change of the selected cell range in a case workbook. It finds the field and table the
' range falls in and records them as the book's active field and table. It then switches each
' field menu item on or off from that field's control type, table style and lock state. When an
' editable field is hit and `opened` is False, it also starts the matching input action: a date or
' list popup, fingerprint check or capture, or an attachment or picture dialog. The two private
' helpers below serve that step. Text comparisons here ignore case because of Option Compare Text.
Option Compare Text
Imports ESCore.MRtBase
Imports ESCore.MRtFld
Imports System.Collections.Generic
Imports ESBaseUtils
Imports ESInterfaces.ESDtFld
Imports ESInterfaces.CliMenus
Imports System.Linq
Imports ESCommon
Imports ESCore
Imports ESBasic.Security
Imports ESBasic
Imports ESBasic.Helpers
Imports ESInterfaces
Imports ESCore.Data
Imports ESBasic.Logger
Imports ESBasic.Filer

Partial Public Class CveltaVia

    ''' <summary>
    ''' Raised only while ValueFromFingerCheck runs the book's fingerprint check, and lowered in its
    ''' cleanup whether or not that check failed.
    ''' </summary>
    Private m_bShowDialog As Boolean

#Region "[-- 事件 /]"
#Region "[-- 选定区域改变 /]"
    '工作表的选定区域改变时发生。   r1/c1:起始行列     r2/c2:结束行列
    Public Sub SelectionChange(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, _
                               ByVal locked As Boolean, ByVal opened As Boolean) '_Workbook_SheetSelectionChange
        Dim bUseMerge As Boolean, bUseExtStd As Boolean
        Dim newTab As Boolean
        Dim eTabStyle As CESEnum_TabStyle
        Dim bUseExtDownward As Boolean, bUseExtRightward As Boolean
        Dim bInFldRange As Boolean
        Dim eMenu As CESEnum_MenuPara
        Dim bItemEnabled As Boolean
        Dim eBase As CESEnum_BaseType
        Dim eCtlType As CESxlEnum_ctlType
        Dim byFing As Boolean

        Dim newFld As Boolean
        Dim fieldSelected As Boolean
        Dim oXlCaseBook As XlCaseBook
        Dim newFtd As XlField
        Dim newTab2 As XlTable
        Dim oFlds As List(Of XlField)

        Try
            If (m_oActBook Is Nothing) Then Exit Sub

            ' Book types numbered 1 or lower get no menu handling at all; the Finally block still
            ' runs but only acts on case books.
            If (CInt(m_oActBook.BookType) <= 1) Then
                Exit Sub
            End If

            oXlCaseBook = m_oActBook
            eCtlType = CESxlEnum_ctlType.eXlReadOnly
            newFtd = Nothing
            newTab2 = Nothing
            oFlds = Nothing

            ' The Boolean result says whether the range hit a field; the field, its table, table
            ' style, in-range flag, merge flag and field list come back through the arguments and
            ' feed every later step.
            newFld = oXlCaseBook.CheckCellInFld(sheetId, r1, c1, r2, c2, newFtd, eTabStyle, newTab2, bInFldRange, bUseMerge, oFlds)

            ' Clearing both when nothing was hit keeps the book from holding the previous
            ' selection's field as active.
            If newFld Then
                oXlCaseBook.ActT = newTab2
                oXlCaseBook.ActF = newFtd
            Else
                oXlCaseBook.ActT = Nothing
                oXlCaseBook.ActF = Nothing
            End If

            ' ActV gets the operator ID in every case except an editable control (not dynamic,
            ' read-only, picture or hidden) without fingerprint input, which jumps past it;
            ' creator, reviser and check-in number fields with StdMia False fall through the empty
            ' branch and always get it.
            If newFld = True Then
                eCtlType = newFtd.CtlType
                If ((newFtd.StdType = CESEnum_StdType.eCreator) OrElse (newFtd.StdType = CESEnum_StdType.eReviser) OrElse (newFtd.StdType = CESEnum_StdType.eCheckinNum)) AndAlso (newFtd.StdMia = False) Then
                    '不做任何处理
                ElseIf (eCtlType <> CESxlEnum_ctlType.eXlDynamic) AndAlso _
                    (eCtlType <> CESxlEnum_ctlType.eXlReadOnly) AndAlso _
                    (eCtlType <> CESxlEnum_ctlType.eXlPic) AndAlso _
                    (eCtlType <> CESxlEnum_ctlType.eXlHidden) AndAlso _
                    (g_oHome.UseFingerPrint = False OrElse newFtd.InputFingerPrint = False) Then
                    GoTo SetMenu
                End If
                oXlCaseBook.ActV = g_oOperator.ID
SetMenu:
                '-- 从变量表添加---还没有打开
                fieldSelected = ((newFtd.BaseType = CESEnum_BaseType.eVariant) And Not (CStr(g_oOperator.Variable) = ""))
                If fieldSelected = True Then
                    '该字段是非客户端是否已操作字段，满足“副本制作”要求
                    fieldSelected = g_oOperator.IsFldSelectedFromVarTab
                End If
                g_oOperator.FldMnuEnableSet(CESEnum_MenuPara.FillLinkSaveAs, fieldSelected)

                '关于“插入来自图片库图片”、“显示图片”、“删除图片”的属性设定
                bUseExtStd = (newFtd.BaseType = CESEnum_BaseType.ePic) And Not (CStr(g_oOperator.PicLibPath) = "")
                g_oOperator.FldMnuEnableSet(CESEnum_MenuPara.ShowPic, bUseExtStd)

                g_oOperator.FldMnuEnableSet(CESEnum_MenuPara.DeletePic, bUseExtStd AndAlso _
                    oXlCaseBook.IsReadonly = False AndAlso newFtd.isLock = False)

                '20060606-02---指纹采集命令
                byFing = (newFtd.BaseType = CESEnum_BaseType.eFingerprint)
            End If

            '自定义图片的工作簿，不提供制作模板/采集副本/自定义插入/增减行列菜单
            If oXlCaseBook.IsReadonly = True Then Exit Sub
            '暂时处理的方法---20060216
            If oXlCaseBook.WiIsReadOnly Then Exit Sub

            ' Read-only books have already left above, so the items set below keep their previous
            ' state for them, though the Finally block still runs.
            If newFld = True Then
                eCtlType = newFtd.CtlType '新添加控件类型
                ' A field counts as a new editable target only if it is visible, unlocked and on
                ' an unlocked sheet; eBase is read only in that case and stays at its default
                ' otherwise.
                If (newFtd.isHidden = False) And (newFtd.isLock = False) And (locked = False) Then
                    '不隐藏、非锁定、表格所在sheet非锁定、打开模式不是冻结
                    newTab = True
                End If
                If newTab = True Then
                    eBase = newFtd.BaseType '新添加基本类型
                End If

                ' The table's own style replaces the style returned by CheckCellInFld; with no
                ' field hit newTab is False, so the row and column items stay off whatever style
                ' remains.
                eTabStyle = newTab2.Style
                bUseExtDownward = newTab2.ExtDownward
                bUseExtRightward = newTab2.ExtRightward
            End If

            '-- 是日期控件---添加日期
            With g_oOperator
                ' With no field hit eCtlType is still eXlReadOnly, so each AndAlso test below
                ' stops before touching newFtd, which is Nothing then.
                eMenu = CESEnum_MenuPara.FillDate

                '日期控件是否显示“添加日期”菜单---用户选项
                bItemEnabled = (eCtlType = CESxlEnum_ctlType.eXlDate) AndAlso (newFtd.ShowFillDate = True)

                .FldMnuEnableSet(eMenu, bItemEnabled)

                '只有图片填入控件才考虑判断是否添加从文件填入（图片、PDF 菜单)
                bUseExtStd = (eCtlType = CESxlEnum_ctlType.eXlPic) AndAlso AppInstance.Host <> ESCore.CESEnum_AppName.WebClient
                '增加是否是条形码表单的判断

                If (bUseExtStd AndAlso newFtd.is2dBarcode) Then
                    '是条形码表单--但不是颜色， 需要添加图片
                    bUseExtStd = newFtd.m_oFldStdList.Count > 0
                    If bUseExtStd Then
                        ' A 2D barcode field gets the picture item only when its first standard
                        ' entry uses the Collor type; an empty standard list turns it off before
                        ' Item(0) is read.
                        bUseExtStd = DirectCast(newFtd.m_oFldStdList, BOList(Of ESRtFldStd)).Item(0).UseTypeOf2dBarcode = CesEnum_UseTypeOf2dBarcode.Collor

                    End If

                ElseIf bUseExtStd AndAlso newFtd.isSignature Then
                    ' Signature picture fields never offer filling from a file.
                    bUseExtStd = False

                End If

                .FldMnuEnableSet(CESEnum_MenuPara.FillPicture, bUseExtStd)

                '附件是否可用的判断   2012.10.31
                bItemEnabled = (eCtlType = CESxlEnum_ctlType.eXlLink)
                .FldMnuEnableSet(CESEnum_MenuPara.FillLink, bItemEnabled)

                '是否选择下拉或者弹出控件添加从列表选择数据   2012.10.31
                bItemEnabled = (eCtlType = CESxlEnum_ctlType.eXlTree) Or (eCtlType = CESxlEnum_ctlType.eXlListSel) Or (eCtlType = CESxlEnum_ctlType.eXlDynamic)
                ' Tree, list-select and dynamic controls all use the list popup.
                .FldMnuEnableSet(CESEnum_MenuPara.FillPopup, bItemEnabled) '2011.5.23 dynamic id 38 19 17  因为颜色选择控件也是25 所以需要添加eXllistsel

                '-- 其他属性设定---
                bItemEnabled = newTab And (eTabStyle = CESEnum_TabStyle.byRow Or eTabStyle = CESEnum_TabStyle.cross) And bUseExtDownward
                ' Example: an unlocked field in a byRow table with ExtDownward True on a book
                ' whose CanDeleteDetails is False enables FillInsRow but not FillDelRow; a byCol
                ' table enables neither.
                .FldMnuEnableSet(CESEnum_MenuPara.FillInsRow, bItemEnabled)

                bItemEnabled = newTab And (eTabStyle = CESEnum_TabStyle.byRow Or eTabStyle = CESEnum_TabStyle.cross) And bUseExtDownward AndAlso oXlCaseBook.CanDeleteDetails  '2011.7.14  原来是b 跟下面添加判断逻辑不对 应该是&
                .FldMnuEnableSet(CESEnum_MenuPara.FillDelRow, bItemEnabled)

                bItemEnabled = newTab And (eTabStyle = CESEnum_TabStyle.byCol Or eTabStyle = CESEnum_TabStyle.cross) And bUseExtRightward
                .FldMnuEnableSet(CESEnum_MenuPara.FillInsColumn, bItemEnabled)

                bItemEnabled = newTab And (eTabStyle = CESEnum_TabStyle.byCol Or eTabStyle = CESEnum_TabStyle.cross) And bUseExtRightward AndAlso oXlCaseBook.CanDeleteDetails '2011.7.14  原来是b 跟上面添加判断逻辑不对 应该是&
                .FldMnuEnableSet(CESEnum_MenuPara.FillDelColumn, bItemEnabled)


                ' Merge and unmerge are always enabled together, both from the merge flag of
                ' CheckCellInFld.
                .FldMnuEnableSet(CESEnum_MenuPara.FillMerge, bUseMerge)
                .FldMnuEnableSet(CESEnum_MenuPara.FillUnMerge, bUseMerge)

                '采集指纹
                .FldMnuEnableSet(CESEnum_MenuPara.GatherFingerprint, byFing)
            End With

            '----------------------------------------------------
            '---被选中的区域为新区域
            If newTab = True Then
                '----------------------------------------------------
                '执行按键中其它类型的填入动作
                If opened = False Then
                    ' Only the first matching branch runs, so fingerprint input takes priority
                    ' over every control-type action.
                    If g_oHome.UseFingerPrint AndAlso newFtd.InputFingerPrint Then
                        '按指纹验证
                        Me.ValueFromFingerCheck(r1, c1)
                    ElseIf (eCtlType = CESxlEnum_ctlType.eXlDate) AndAlso g_oUserOpt.UseDateObj AndAlso newFtd.ShowFillDate Then '-- 自动添加日期
                        CasePopDate_()
                    ElseIf (CInt(eCtlType) >= 4) AndAlso (CInt(eCtlType) <= 6) AndAlso g_oUserOpt.UseTreeObj Then '-- 自动添加列表数据
                        CasePopStd_("")
                    ElseIf eCtlType = CESxlEnum_ctlType.eXlInfoCollection Then
                        CasePopStd_("")
                    ElseIf (eCtlType = CESxlEnum_ctlType.eXlSignature) Then
                        '签章控件不需要弹出窗口
                        CasePopStd_("")
                    ElseIf (eBase = CESEnum_BaseType.eFingerprint) Then
                        '收集指纹
                        If CStr(g_oOperator.CollectFingerDevice) <> "" Then
                            ' When a collection device is configured nothing is captured here;
                            ' otherwise GatherFpTmp captures a fingerprint.
                            Exit Sub
                        End If
                        Me.GatherFpTmp()
                    ElseIf (newFtd.IsMulti = True) Then
                        '多文件控件要么添加文件；要么删除文件
                        If String.IsNullOrEmpty(g_oOperator.ActF.FILEPATH) AndAlso g_oUserOpt.UsePicObj Then
                            ' The file path is read from the operator's active field, not from
                            ' newFtd, so the add dialog opens only when that field has no file
                            ' yet.
                            CaseMultiFile(True, True)
                        End If

                    ElseIf (eCtlType = CESxlEnum_ctlType.eXlLink) Then
                        '添加附件控件要么添加附件；要么删除附件
                        If (String.IsNullOrEmpty(g_oOperator.ActF.FILEPATH)) AndAlso g_oUserOpt.UsePicObj Then
                            CaseAddLink_()
                        End If

                    ElseIf (eCtlType = CESxlEnum_ctlType.eXlPic AndAlso (Not newFtd.is2dBarcode) AndAlso (Not newFtd.isSignature)) OrElse _
                        (newFtd.is2dBarcode AndAlso DirectCast(newFtd.m_oFldStdList, BOList(Of ESRtFldStd)).Item(0).UseTypeOf2dBarcode = CesEnum_UseTypeOf2dBarcode.Collor AndAlso (Not DirectCast(newFtd.m_oFldStdList, BOList(Of ESRtFldStd)).Item(0).BarcodeMia)) Then
                        '图片控件要么添加可自定义图片；要么删除可自定义图片  不是条形码表单时弹出插入图片对话框进行选择
                        If Not g_oOperator.IsPicFromFile AndAlso g_oUserOpt.UsePicObj Then
                            ' The picture dialog is skipped when the operator reports the picture
                            ' already comes from a file or the picture option is off.
                            CaseAddPic_()
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any failure is reported with code -1516 against the Excel window and is not
            ' rethrown.
            ErrorControl.EchoError(ex, -1516, msErrEvent & "工作表选取区域改变事件", AppInstance.ExcelAppHwnd) '2011.4.1 
        Finally
            ' Runs on every exit, including the early Exit Sub calls and exceptions, but only when
            ' the active book is a case book.
            If (Not (m_oActBook Is Nothing)) AndAlso m_oActBook.BookType = CESEnum_BookType.BkCase Then
                '刷新Sheet中的所有连接字段
                '隐藏所有连接
                g_oOperator.RefreshLinkFields()
                '隐藏所有连接菜单
                g_oOperator.FldMnuEnableSet(CESEnum_MenuPara.FillLinkSaveAs)
                g_oOperator.FldMnuEnableSet(CESEnum_MenuPara.ShowPic)
                g_oOperator.FldMnuEnableSet(CESEnum_MenuPara.DeletePic)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' 添加附件
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CaseMultiFile(Optional ByVal isAdd As Boolean = False, Optional ByVal editable As Boolean = False)

        Dim oCase As XlCaseBook = Me.m_oActBook
        ' An existing link path is reused; a new archive path is made only when the book has none.
        Dim sPath As String = oCase.GetLinkPath()
        Dim orgname As String = ""
        Dim frm As New frmRun_PopFiles '弹窗
        If String.IsNullOrEmpty(sPath) Then
            ' The fresh .zip name joins the workbook's folder, the licence domain id and the
            ' current tick count, so each new call gets a different name.
            sPath = System.IO.Path.GetDirectoryName(Me.m_oActBook.FullName) & ESBasic.Env.ESLicense.DomainId & DateTime.Now.Ticks.ToString & ".zip"
        End If

        ' The dialog reports chosen files through OnFileChoosed, which opens a file only when
        ' asked to.
        AddHandler frm.FileSelected, AddressOf Me.OnFileChoosed
        ' The dialog may change sPath and orgname; they are read again below, after it returns.
        If frm.ShowAndReturn(sPath, orgname, oCase.ActF.FileExt, isAdd, editable) = Windows.Forms.DialogResult.OK Then
            '添加或修改附件
            If Not String.IsNullOrEmpty(sPath) Then
                ' A non-empty path after OK adds or replaces the link, bounded by the active
                ' field's size limit and keeping the original file name.
                oCase.AddLink(sPath, 0, 0, 0, oCase.ActF.FileSizeLimit, orgname)
            Else
                ' An emptied path means the files were removed, so the button and line spanning
                ' the operator's active row and column span are taken off.
                Dim r, c1, c2 As Integer
                r = g_oOperator.ActRow
                c1 = g_oOperator.ActColumn_First
                c2 = g_oOperator.ActColumn_Last
                g_oOperator.Removebut(r, c1, c1, c2, c2)
                g_oOperator.RemoveLine(r, c1, c2, "")
            End If
        End If

    End Sub

    ''' <summary>The file list's choice: a file chosen to be opened (Value True) opens in its program; a row only selected does nothing here.</summary>
    Private Sub OnFileChoosed(ByVal arg As KeyValuePair(Of String, Boolean))
        If arg.Value Then OpenFileWithDefaultApp(arg.Key)
    End Sub

    ''' <summary>
    ''' 通过指纹获取信息
    ''' </summary>
    ''' <param name="r"></param>
    ''' <param name="c"></param>
    ''' <remarks></remarks>
    Private Sub ValueFromFingerCheck(ByVal r As Integer, ByVal c As Integer)
        Dim oCase As XlCaseBook
        If (m_oActBook Is Nothing) Then Exit Sub
        If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        ' From here any error jumps to ErrEcho, which reports it and resumes at ErrHandle, so
        ' protection, refresh and the dialog flag are always restored.
        On Error GoTo ErrEcho
        oCase = m_oActBook
        ' Refresh is suppressed and the book unprotected so the fingerprint check can write into
        ' cells; both are undone at ErrHandle.
        oCase.DisableRefresh()
        oCase.UnProtectBook(False)
        m_bShowDialog = True
        oCase.ValueFromFingerCheck(r, c)
ErrHandle:
        ' Cleanup errors are ignored so each restore step is tried even if an earlier one fails.
        On Error Resume Next
        If (oCase Is Nothing) = False Then
            oCase.ProtectBook(0)
        End If
        If (oCase Is Nothing) = False Then
            oCase.EnableRefresh()
        Else
            ' If oCase was never assigned, link fields are refreshed through the operator instead.
            g_oOperator.RefreshLinkFields(True)
        End If
        m_bShowDialog = False
    Exit Sub
ErrEcho:
        ' The error is shown against the Excel window with this method's tag before control
        ' resumes at the cleanup.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, mErrTag & " ValueFromFingerCheck", True)
        Resume ErrHandle
    End Sub

#End Region
#End Region

End Class
