' Popup routines for case workbooks: CasePopStd_ works out which field sits under the operator's
' current cell, picks the standard that applies, and hands off to the tree, list, info-collection
' or signature popup. Each popup routine reads the active field and table cached on the book
' (ActF/ActT). It sets m_bShowDialog for the length of a CMControl dialog and writes the dialog's
' result back through FillFld. Field state such as stdName, stdObject and ListFill is cached on
' the XlField and reused on later popups. Errors inside the popups are shown through EchoError,
' and the flag is reset at EndFunc.
Option Compare Text
Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports CLDBCommon
Imports ESCore3
Imports ESMbCore12
Imports ClESRule
Imports ESDm
Imports ESFpCore
Imports ESSignPad
Imports PribeVo
Imports Spire.Xls
Imports ICSharpCode.SharpZipLib.Zip
Imports ESPrinter3
Imports VeltaVia.NFSClientLib
Imports ESBarcode

Partial Public Class CveltaVia

	''' <summary>
	''' 弹出标准
	''' </summary>
	''' <remarks></remarks>
    Private Sub CasePopStd_(Optional ByVal stdName As String = "")
        ' Nothing happens without an active book, and only case books go on.
        If Not (m_oActBook Is Nothing) Then
            If m_oActBook.BookType <> CESEnum_BookType.BkCase Then Return

            Dim oXlBook As XlCaseBook
            Dim oActT As XlTable
            Dim oActF As XlField
            Dim eCtlType As CESxlEnum_ctlType
            Dim lCurRow As Integer
            Dim lCurCol As Integer
            Dim lLastRow As Integer
            Dim lLastCol As Integer
            Dim bMatch As Boolean
            Dim bEstablish As Boolean

            Dim oFldStds As ESFillStds

            oXlBook = m_oActBook
            oActF = Nothing
            oActT = Nothing
            ' The cached active field is re-established when there is none, when the operator's
            ' sheet index differs from the field's sheet, or when the top-left cell of the
            ' operator's range differs from the field's r1/c1.
            If oXlBook.ActF Is Nothing Then
                bEstablish = True
            Else
                With oXlBook.ActF.Rng
                    If .sheetIdx <> g_oOperator.Field(OprFld.OpRowColshtIdx) Then
                        bEstablish = True
                    Else
                        ' The range text in OpRowColRngLeft is parsed into row and column bounds,
                        ' which the comparison below uses.
                        Call XlFunc.RngBound(g_oOperator.Field(OprFld.OpRowColRngLeft), lCurRow, lCurCol, lLastRow, lLastCol, "")
                        If .r1 <> lCurRow Or .c1 <> lCurCol Then
                            bEstablish = True
                        End If
                    End If
                End With
            End If
            If bEstablish Then
                ' lCurRow is still 0 when the bounds were not computed above (no cached field, or
                ' a different sheet), so the operator's active range supplies them instead.
                If lCurRow = 0 Then
                    Call XlFunc.RngBound(g_oOperator.Field(OprFld.OpRowColActRng), lCurRow, lCurCol, lLastRow, lLastCol, "")
                End If
                ' CheckCellInFld finds the table and field that cover the range; on a match both
                ' are cached on the book, otherwise both are cleared so no stale field is popped.
                bMatch = oXlBook.CheckCellInFld(g_oOperator.Field(OprFld.OpRowColSheetId), _
                                                lCurRow, lCurCol, _
                                                lLastRow, lLastCol, oActF, 0, oActT, False, False, Nothing)
                If bMatch Then
                    oXlBook.ActT = oActT
                    oXlBook.ActF = oActF
                Else
                    oXlBook.ActT = Nothing
                    oXlBook.ActF = Nothing
                End If
            End If
            oActF = oXlBook.ActF
            ' With no field under the cell there is nothing to pop.
            If oActF Is Nothing Then Return
            eCtlType = oActF.CtlType

            ' An explicit stdName picks the control type from that standard's own type; without
            ' one, the field's configured standards decide.
            If Len(stdName) > 0 Then
                ' When the explicit name equals the field's current standard it is cleared, so the
                ' popup routines fall back to the field's own cached standard.
                If stdName <> oActF.stdName Then
                    oFldStds = New ESFillStds
                    ' The standard is looked up by name across all types; no match raises 24556,
                    ' and so does a match that is not a tree, list, info or signature standard.
                    oFldStds = SimpleQry.GetFillStds(CESEnum_StdType.AllStdType, False, 0, "", stdName)
                    If oFldStds.Count = 0 Then
                        ErrorControl.RaiseError(24556, "eclient.GetStdObj_", stdName)
                    Else
                        If oFldStds(0).StdType = CESEnum_StdType.EnumTree Then
                            eCtlType = CESxlEnum_ctlType.eXlTree
                        ElseIf oFldStds(0).StdType = CESEnum_StdType.EnumList Then
                            eCtlType = CESxlEnum_ctlType.eXlListSel
                        ElseIf oFldStds(0).StdType = CESEnum_StdType.EnumInfo Then
                            eCtlType = CESxlEnum_ctlType.eXlInfoCollection
                        ElseIf oFldStds(0).StdType = CESEnum_StdType.EnumSign Then
                            eCtlType = CESxlEnum_ctlType.eXlSignature
                        Else
                            ErrorControl.RaiseError(24556, "eclient.GetStdObj_", stdName)
                        End If
                    End If
                Else
                    stdName = ""
                End If
            Else
                ' A field with no configured standards has nothing to pop.
                If oActF.m_oFldStdList.Count = 0 Then Return

                ' For dynamic fields the standard is chosen at run time: the variables in
                ' opCondSpec are resolved against the active range, the spec is run, and the first
                ' column of the first row gives the standard id.
                If eCtlType = CESxlEnum_ctlType.eXlDynamic Then
                    Dim porpStdCondSpec As String = oActF.opCondSpec
                    Dim porpStdCond As String = oXlBook.RuleAgent.getRepVar(porpStdCondSpec)
                    Dim bIsClose As Boolean
                    ' bIsClose is True for every table style except simple.
                    If oXlBook.ActT.Style <> CESEnum_TabStyle.simple Then bIsClose = True
                    oXlBook.Rule_GetRepVar(porpStdCond, oXlBook.ActT.TabId, bIsClose, oXlBook.ActiveRng, True)
                    Dim iRecordset As IESRecordset = oXlBook.RuleAgent.ApplySimple(porpStdCondSpec)
                    Dim stdTmp As ESRtFldStd
                    Dim iStdId As Integer

                    ' Rule failures are re-raised with the agent's number and text; this Sub has
                    ' no handler of its own, so the error goes to its caller.
                    If oXlBook.RuleAgent.ErrNumber <> 0 Then
                        Err.Raise(oXlBook.RuleAgent.ErrNumber, , oXlBook.RuleAgent.ErrDescription)
                    End If

                    ' An empty result leaves iStdId at 0. A Nothing lookup or a StdId of 0 then
                    ' resets the field to AllStdType with no name, and no popup is shown.
                    If Not iRecordset.eof Then
                        iStdId = CInt(iRecordset.fields(0, 0))
                    End If
                    stdTmp = oActF.m_oFldStdList.ItemById(iStdId)
                    If (stdTmp Is Nothing) OrElse stdTmp.StdId = 0 Then
                        oActF.StdType = CESEnum_StdType.AllStdType
                        oActF.stdName = ""
                        Return
                    Else
                        ' The chosen standard's settings are copied onto the field only when its
                        ' name or type changed. Clearing stdObject makes the tree or list routine
                        ' reload the standard. For example, a rule yielding a standard with a
                        ' different name updates these properties and forces a fresh fetch.
                        If stdTmp.StdName <> oActF.stdName OrElse stdTmp.StdType <> oActF.StdType Then
                            With stdTmp
                                oActF.StdType = .StdType
                                oActF.stdName = .StdName
                                oActF.StdFilter = .StdFilter
                                oActF.StdFilterSpec = .StdFilterSpec

                                ' StdMia is set when either the standard's StdMia or its
                                ' BarcodeMia flag is set.
                                oActF.StdMia = (.StdMia OrElse .BarcodeMia)
                                oActF.listGrpSpec = .ListGrpSpec
                                oActF.TreeSeparateFill = .TreeSeparateFill
                                oActF.multiSel = .MultiSel
                                oActF.ListFill = .ListFill
                                oActF.filterNoMatch = .FilterNoMatch
                                oActF.treeRtnType = .TreeRtnType
                                oActF.CheckDescendant = .CheckDescendant

                                oActF.stdObject = Nothing
                            End With
                        End If
                        ' Only tree and list are mapped here; any other type keeps the dynamic
                        ' control type and ends in the 24557 error below.
                        If stdTmp.StdType = CESEnum_StdType.EnumTree Then
                            eCtlType = CESxlEnum_ctlType.eXlTree
                        ElseIf stdTmp.StdType = CESEnum_StdType.EnumList Then
                            eCtlType = CESxlEnum_ctlType.eXlListSel
                        End If
                    End If
                End If

            End If

            ' A signature popup also needs DMConst.g_iFeature >= 5. Otherwise, like any control
            ' type not handled, it shows error 24557 with the field name.
            If eCtlType = CESxlEnum_ctlType.eXlTree Then
                CasePopTree_(stdName)
            ElseIf eCtlType = CESxlEnum_ctlType.eXlListSel Then
                CasePopList_(stdName)
            ElseIf eCtlType = CESxlEnum_ctlType.eXlInfoCollection Then
                CasePopInfoCollection_()
            ElseIf eCtlType = CESxlEnum_ctlType.eXlSignature AndAlso DMConst.g_iFeature >= 5 Then
                CasePopSign_()
            Else
                ErrorControl.EchoError(AppInstance.ExcelAppHwnd,
                          24557, ErrorControl.ErrMsg(24557, oActF.FldName), "", True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 弹出树
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CasePopTree_(Optional ByVal stdName As String = "")
        ' Same guard as CasePopStd_; the routine relies on ActF and ActT already being set on the
        ' book.
        If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkCase Then Return

        Dim vArray() As String

        Dim oXlBook As XlCaseBook
        Dim oActT As XlTable
        Dim oTree As ESStdTree
        Dim oActF As XlField

        Dim sReturn As String
        Dim stdFldName As String

        Dim filterNoMatch As Boolean

        oXlBook = m_oActBook

        On Error GoTo ErrHand

        ' The operator id is passed to the dialog as md5Str.
        Dim md5Str As String = g_oOperator.Field(OprFld.OpId)
        oActF = oXlBook.ActF
        oActT = oXlBook.ActT

        ' An explicit name overrides the field's standard; if both are empty the routine returns
        ' before the dialog flag is set.
        If Len(stdName) > 0 Then
            stdFldName = stdName
        Else
            stdFldName = oActF.stdName
        End If
        If Len(stdFldName) = 0 Then Return

        ' The tree is reloaded when none is cached or the name differs. Or (not OrElse) evaluates
        ' both sides.
        If oActF.stdObject Is Nothing Or stdFldName <> oActF.stdName Then
            oTree = SimpleQry.GetTree(stdFldName)

            ' The override name is stored on the field only when no explicit name was given or
            ' UseTreeObj is off. The loaded tree is cached on the field only together with its name.
            If stdName = "" Or Not g_oUserOpt.UseTreeObj Then
                If oActF.stdName <> stdFldName Then oActF.stdName = stdFldName
            End If
            If oActF.stdName = stdFldName Then oActF.stdObject = oTree
        Else
            oTree = oActF.stdObject
        End If

        ' Only trees with DsType 1 and a non-empty field filter are filtered: the filter spec is
        ' set as the tree's ExpSpec and its variables are resolved for the active range.
        If oTree.Ds.DsType = 1 Then
            If Len(oActF.StdFilter) <> 0 Then
                Dim oFldStd As ESRtFldStd
                Dim strCriteria As String
                Dim filterSpec As String = oActF.StdFilterSpec

                oTree.ExpSpec = filterSpec
                strCriteria = oXlBook.RuleAgent.getRepVar(filterSpec)
                ' Simple tables leave filterNoMatch False; other styles use the inverse of
                ' FilterNoMatch, taken from the field standard whose id matches the tree or,
                ' without a standards list, from the field.
                If oActT.Style <> CESEnum_TabStyle.simple Then
                    If Not oActF.m_oFldStdList Is Nothing Then
                        oFldStd = oActF.m_oFldStdList.ItemById(oTree.Id)
                        filterNoMatch = Not oFldStd.FilterNoMatch
                    Else
                        filterNoMatch = Not oActF.filterNoMatch
                    End If
                End If
                oXlBook.Rule_GetRepVar(strCriteria, oActT.TabId, filterNoMatch, oXlBook.ActiveRng, True)
            End If
        End If
        sReturn = ""

        ' The flag stays True while the dialog is up and is cleared at EndFunc on every path after
        ' this line, including errors.
        m_bShowDialog = True
10:     If CMControl.PopTree(oXlBook.RtId, md5Str, oActF.treeRtnType, g_oEMnew.localConn,
           oTree, sReturn, oActF.TreeSeparateFill,
           oActF.multiSel, oXlBook.KK, oActF.CheckDescendant, oActF.StdMia) = False Then
            ' A False dialog result (for example, cancelled) skips the fill.
            GoTo EndFunc
        End If

        vArray = Nothing

        ' The result is split on the tree's SplitChar only for multi-select, separate-fill fields
        ' whose result contains SEPARATE_MIDDLE in a table that is neither cross nor simple; every
        ' other case splits on SEPARATE_BEGIN.
        If oActF.multiSel Then
            If oActF.TreeSeparateFill Then
                If InStr(sReturn, SEPARATE_MIDDLE) > 0 Then
                    If oActT.Style <> CESEnum_TabStyle.cross AndAlso oActT.Style <> CESEnum_TabStyle.simple Then
                        vArray = Split(sReturn, oTree.SplitChar)
                    Else
                        vArray = Split(sReturn, SEPARATE_BEGIN)
                    End If
                Else
                    vArray = Split(sReturn, SEPARATE_BEGIN)
                End If
            Else
                vArray = Split(sReturn, SEPARATE_BEGIN)
            End If
        Else
            vArray = Split(sReturn, SEPARATE_BEGIN)
        End If

        ' A "|" prefix plus the field id targets just this field with the split values.
        oXlBook.FillFld("|" & oActF.fldId, vArray, "", 0, "", "")
EndFunc:
        ' Resume Next keeps the flag reset from raising again during cleanup.
        On Error Resume Next
        m_bShowDialog = False

        Exit Sub
' Errors are shown under ErrMapProc(684), and control resumes at EndFunc so the dialog flag is
' still cleared.
ErrHand:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, _
                  ErrMapProc(684), True)
        Resume EndFunc
    End Sub

    ''' <summary>
    ''' 弹出下拉列表
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CasePopList_(Optional ByVal stdName As String = "")
        ' Guard as in the other popups; ActF and ActT must already be set.
        If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkCase Then Return

        Dim oXlBook As XlCaseBook
        Dim oActF As XlField
        Dim oActT As XlTable

        Dim flID As String
        Dim FldStr As String
        Dim values(,) As String
        Dim filterNoMatch As Boolean
        Dim collec() As String
        Dim space() As String

        Dim filterSpec As String
        Dim strGrpSpec As String

        Dim stdFldName As String
        Dim oFldStd As ESRtFldStd
        Dim oList As ESStdList

        oXlBook = m_oActBook

        On Error GoTo ErrHand

        Dim md5Str As String = g_oOperator.Field(OprFld.OpId)
        oActF = oXlBook.ActF
        oActT = oXlBook.ActT

        If Len(stdName) > 0 Then
            stdFldName = stdName
        Else
            stdFldName = oActF.stdName
        End If
        If Len(stdFldName) = 0 Then Return

        Dim stdList As New ESStdListRepo

        ' The list is loaded through ESStdListRepo when none is cached or the name differs. A
        ' Nothing result raises the repo's error, and a list with Id 0 returns quietly before the
        ' dialog flag is set.
        If oActF.stdObject Is Nothing Or stdFldName <> oActF.stdName Then
            '需要从接口中通过ID导入标准信息
            oList = New ESStdList
            Call stdList.Connect(g_newConnState, "", "")
            oList = stdList.GetOne(stdFldName)
            If oList Is Nothing Then
                Err.Raise(stdList.ErrNumber, , stdList.ErrDescription)
            End If

            If oList.Id = 0 Then Return
            ' Switching to another standard drops the saved ListFill mapping, since it refers to
            ' the old list's fields.
            If oActF.stdName <> stdFldName Then oActF.ListFill = ""
            ' Unlike the tree routine, the loaded list is cached on the field only inside this
            ' condition.
            If stdName = "" Or Not g_oUserOpt.UseTreeObj Then
                If oActF.stdName <> stdFldName Then oActF.stdName = stdFldName
                oActF.stdObject = oList
            End If
        Else
            oList = oActF.stdObject
        End If
        ' With a field filter, the filter and group specs come from the field and the filter's
        ' variables are resolved for the active range; without one, the list's own ExpSpec and
        ' GrpSpec are used.
        If Len(oActF.StdFilter) > 0 Then
            filterSpec = oActF.StdFilterSpec
            strGrpSpec = oActF.listGrpSpec
            Dim strCriteria As String = oXlBook.RuleAgent.getRepVar(filterSpec)
            If oActT.Style <> CESEnum_TabStyle.simple Then
                If Not oActF.m_oFldStdList Is Nothing Then
                    oFldStd = oActF.m_oFldStdList.ItemById(oList.Id)
                    filterNoMatch = Not oFldStd.FilterNoMatch
                Else
                    filterNoMatch = Not oActF.filterNoMatch
                End If
            End If
            oXlBook.Rule_GetRepVar(strCriteria, oActT.TabId, filterNoMatch, oXlBook.ActiveRng, True)
        Else
            filterSpec = oList.ExpSpec
            strGrpSpec = oList.GrpSpec
        End If
        '标识
        flID = oActF.ListFill
        FldStr = ""
        ' Each ListFill record (REC_SEPARATE) is "listFld[FLDVAL_SEPARATE flag]" FLDITM_SEPARATE
        ' "targetFldId". Only records whose list field exists and whose table column "CO"+target
        ' exists with Status True are kept. FldStr collects their list-field ids. For example,
        ' with two records where the second target column is inactive, only the first survives.
        If Len(flID) > 0 Then
            collec = Split(flID, REC_SEPARATE)
            flID = ""
            For iListIdx As Integer = 0 To UBound(collec)
                space = Split(collec(iListIdx), FLDITM_SEPARATE)

                Dim arrTmp() As String = Split(space(0), FLDVAL_SEPARATE)
                Dim oFld As CESType_ListFld = oList.ListFld(arrTmp(0))
                Dim oXlFld As XlField = oActT("CO" & space(1))
                If Not (oFld Is Nothing) AndAlso Not (oXlFld Is Nothing) AndAlso oXlFld.Status = True Then
                    '只取有效字段
                    PubFunc.AppItemToList(collec(iListIdx), flID, , False)
                    PubFunc.AppItemToList(arrTmp(0), FldStr, REC_SEPARATE, True)
                End If
            Next
        End If
        ' If no valid mapping is left, the first list field marked IsReturnText is mapped to this
        ' field, or list field 0 if none is marked, so the dialog always has one return column.
        If Len(flID) = 0 Then
            Dim i As Integer
            For i = 1 To oList.CountListFld
                If oList.ListFld(i - 1).IsReturnText Then
                    flID = oList.ListFld(i - 1).FldId & FLDITM_SEPARATE & _
                           oActF.fldId
                    Exit For
                End If
            Next
            If Len(flID) = 0 Then
                flID = oList.ListFld(0).FldId & FLDITM_SEPARATE & _
                       oActF.fldId
            End If
            FldStr = flID
        End If

        ' The cleaned or default mapping is saved on the field for the next popup.
        oActF.ListFill = flID

        values = Nothing
        m_bShowDialog = True
10:     If CMControl.PopList(oXlBook.RtId, oXlBook.KK, md5Str,
                            filterSpec, FldStr, oActF.multiSel, strGrpSpec, g_oEMnew.localConn, oList, values, CInt(oActF.m_oFldStdList.Item(0).DistinctFromSelf)) = False Then
            GoTo EndFunc
        End If

        ' A dialog that returns no values leaves the cells untouched.
        If values Is Nothing Then GoTo EndFunc

        '退出编辑状态
        ExitExcelEditMode()

        Dim strFldId As String
        Dim strDefaultId As String
        strFldId = ""
        strDefaultId = ""
        ' The target column list is built in ListFill order, which matches the column order of
        ' FldStr and of the returned values.
        Dim listCollection() As String = Split(oActF.ListFill, REC_SEPARATE)
        For i As Integer = 0 To UBound(listCollection)
            Dim vArrayFld() As String = Split(listCollection(i), FLDITM_SEPARATE)
            '向表中与控件绑定的单元格中填充内容
            PubFunc.AppItemToList("CO" & vArrayFld(1), strFldId, , False)

            '如果hwm多值赋值
            Dim vArrayStr() As String = Split(vArrayFld(0), FLDVAL_SEPARATE)
            ' A record whose flag part after FLDVAL_SEPARATE equals 1 (CDbl accepts "1" or "1.0")
            ' also has its column added to strDefaultId. A non-numeric flag raises and goes to
            ' ErrHand.
            If UBound(vArrayStr) = 1 Then
                If CDbl(vArrayStr(1)) = 1.0 Then
                    '对中间表附父值得ID
                    PubFunc.AppItemToList("CO" & vArrayFld(1), strDefaultId, , False)
                End If
            End If
        Next

        ' All mapped columns are filled in one call, with the flagged columns passed separately.
        oXlBook.FillFld(strFldId, values, strDefaultId, 0, "", "")

EndFunc:
        On Error Resume Next
        m_bShowDialog = False

        Exit Sub
ErrHand:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, _
                  ErrMapProc(685), True)
        Resume EndFunc
    End Sub

    ''' <summary>
    ''' 弹出签名
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CasePopSign_()
        ' Guard as in the other popups.
        If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkCase Then Return

        Dim oXlBook As XlCaseBook
        Dim oActF As XlField
        Dim oActT As XlTable

        Dim strPos As String
        Dim str As String
        Dim ArrStr() As String
        Dim lSignId As Integer

        oXlBook = m_oActBook

        On Error GoTo ErrHand

        Dim md5Str As String = g_oOperator.Field(OprFld.OpId)
        oActF = oXlBook.ActF
        oActT = oXlBook.ActT

        m_bShowDialog = True
        ' The dialog sets lSignId; a negative id means no signature is stored or filled.
        lSignId = 0
10:     If CMControl.PopSign(oActF.m_oFldStdList.Item(0).FldSign.UseSignPad, oActF.m_oFldStdList.Item(0).FldSign.UseHW, _
                             lSignId, str, strPos) = False Then
            GoTo EndFunc
        Else
            If lSignId >= 0 Then
                ' The signature id is recorded for this field, row and table first. Then the
                ' single returned text is filled with the field id and position as extra
                ' arguments.
                oXlBook.SetSignContent(oActF.fldId, oXlBook.RtId, oActT.TabId, lSignId)
                ReDim ArrStr(0)
                ArrStr(0) = str
                oXlBook.FillFld("|" & oActF.fldId, ArrStr, "", oActF.fldId, str, strPos)
            End If
        End If
EndFunc:
        On Error Resume Next
        m_bShowDialog = False
        Exit Sub
ErrHand:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, _
                 ErrMapProc(Err.Number), True)
        Resume EndFunc
    End Sub

    ''' <summary>
    ''' 弹出信息点窗体,普通案件与卷宗共用
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CasePopInfoCollection_()
        ' Guard as in the other popups.
        If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkCase Then Return

        Dim oXlBook As XlCaseBook
        Dim oActF As XlField
        Dim oActT As XlTable

        Dim strAllInfoCollection As String
        Dim strTmp As String
        Dim strYear As String
        Dim strMonth As String
        Dim strDay As String
        Dim strMinute As String
        Dim strHour As String
        Dim strSecond As String
        Dim valueArr(,) As String
        Dim myMutiHashTable As System.Collections.Hashtable
        Dim tem As Integer
        Dim num As Integer

        oXlBook = m_oActBook

        On Error GoTo ErrHand

        Dim md5Str As String = g_oOperator.Field(OprFld.OpId)
        oActF = oXlBook.ActF
        oActT = oXlBook.ActT
        myMutiHashTable = New System.Collections.Hashtable

        m_bShowDialog = True
        Dim strPath As String

        '只取主目录
        strPath = g_newConnState.loginInfo.workDir
        ' The last five characters of the work directory are dropped, and the rest is passed to
        ' the card reader as its path.
        strPath = strPath.Substring(0, strPath.Length - 5)

        If CMControl.PopIdCardReader(strPath, myMutiHashTable) = False Then
            GoTo EndFunc
        End If

        ' An empty or missing table, or an empty entry at key 1, counts as a failed read and
        ' nothing is filled.
        If myMutiHashTable Is Nothing OrElse myMutiHashTable.Count = 0 Then
            GoTo EndFunc
        End If

        '弹出结果不是正确的结果
        If myMutiHashTable(1) = "" Then
            GoTo EndFunc
        End If

        strAllInfoCollection = ""
        num = -1
        ' Bound slots among indexes 0–9 are counted; num ends one below the count and becomes
        ' valueArr's upper bound. For example, slots 0, 2 and 5 bound give num = 2 and three rows.
        For i As Integer = 0 To 9
            If oActF.m_oFldIdBinds.Item(i).BindRtfId <> 0 Then
                num = num + 1
            End If
        Next

        ReDim valueArr(num, 0)
        tem = 0
        ' Each bound column "CO"+BindRtfId is paired with the reader entry at the same slot index,
        ' in slot order, so column list and rows line up.
        For i As Integer = 0 To 9
            If oActF.m_oFldIdBinds.Item(i).BindRtfId <> 0 Then
                PubFunc.AppItemToList("CO" & oActF.m_oFldIdBinds.Item(i).BindRtfId, strAllInfoCollection, , False)
                valueArr(tem, 0) = myMutiHashTable(i)
                tem = tem + 1
            End If
        Next

        ' Slot 10 is handled apart: when bound, its id, a time string and reader entry 10 go to
        ' FillFld. The time parts are not zero-padded, so month 3 adds "3", and TimeNumAppend is
        ' appended.
        If oActF.m_oFldIdBinds.Item(10).BindRtfId <> 0 Then
            Dim d As DateTime = DateTime.Now
            strYear = d.Year.ToString
            strMonth = d.Month.ToString
            strDay = d.Day.ToString
            strHour = d.Hour.ToString
            strMinute = d.Minute.ToString
            strSecond = d.Second.ToString
            strTmp = strYear & strMonth & strDay & _
                     strHour & strMinute & strSecond & _
                    PubConst.TimeNumAppend

            oXlBook.FillFld(strAllInfoCollection, valueArr, "", oActF.m_oFldIdBinds.Item(10).BindRtfId, strTmp, myMutiHashTable(10))
        Else
            oXlBook.FillFld(strAllInfoCollection, valueArr, "", 0, "", "")
        End If

EndFunc:
        On Error Resume Next
        m_bShowDialog = False
        Exit Sub
ErrHand:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, _
                  ErrMapProc(686), True)
        Resume EndFunc
    End Sub

    ''' <summary>
    ''' 将窗口置于顶层
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetForegroundWindowForWPS()
        ' The routine walks from the Excel application window to its first XLDESK child, then to
        ' that child's first EXCEL7 child, and brings it to the foreground. A failed lookup leaves
        ' win at 0.
        Dim win As Integer = NativeMethods.FindWindowEx(AppInstance.ExcelAppHwnd, 0, "XLDESK", vbNullString)
        win = NativeMethods.FindWindowEx(win, 0, "EXCEL7", vbNullString)
        NativeMethods.SetForegroundWindow(CType(win, IntPtr))
    End Sub
End Class
