' Copies a case's stored values from the local database into worksheet cells, and copies one
' field's cell values back into the xlCell table. ShowDataOnOpenCase_ first calls InsRCOnOpenCase_
' so repeating tables get enough rows or columns. It then sends each table, by its Style, to
' ShowData_1_, ShowData_match, ShowData_n_ or ShowData_Reorder. ShowDataOnFlds does the same
' dispatch for a "table:fields;table:fields" list, turning off refresh and events around the work.
' Every query is filtered by the case key m_sKk.
Imports System.IO
Imports System.Web
Imports System.Drawing
Imports ESCore3

Imports Utils
Imports ChnCharInfo
Imports SpireHelper
Imports EsBarcode

Imports System.Linq
Imports CTimer = System.Timers.Timer
Partial Friend Class XlCaseBook
    Inherits XlBook


#Region "fill lookup '_esCase' by fldId"
    ''' <summary>
    ''' Replaces the xlCell rows of one field for the current case. It deletes the old rows, reads
    ''' the field's range (narrowed by rngLimit when hasMatchRng is set) and inserts one row per
    ''' non-empty cell. Each row stores the absolute sheet position: if the range starts at r1=5,
    ''' c1=3, then arr(2,1) is saved as r=6, c=3.
    ''' </summary>
    Private Sub FldVal_2_xlCell_(ByRef f As XlField, ByVal dba As CLDBCommon.IDBAccessor, _
                            Optional ByVal hasMatchRng As Boolean = False, _
                            Optional ByRef rngLimit As XlRng = Nothing, _
                            Optional ByVal style As CESEnum_TabStyle = CESEnum_TabStyle.na)
        Dim sql As String
        Dim arr As Object(,)
        Dim p As CLDBCommon.cESParams
        Dim rn As Integer, cn As Integer, i As Integer, j As Integer, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer
        Dim R As XlRng
        sql = "delete from xlCell where kk=? and fldId=?"
        p = New CLDBCommon.cESParams
        p.SetText(0, "kk", m_sKk)
        p.SetText(1, "fldId", f.fldId)
        dba.ExecSql(sql, p)

        r1 = f.Rng.r1 : c1 = f.Rng.c1 : r2 = f.Rng.r2 : c2 = f.Rng.c2
        ' arow takes only the row bounds from rngLimit, tcol only the column bounds, and nrc both.
        ' Other styles keep the field's bounds but still use the cloned range.
        If hasMatchRng Then
            If style = CESEnum_TabStyle.arow Then
                r1 = rngLimit.r1 : r2 = rngLimit.r2
            ElseIf style = CESEnum_TabStyle.tcol Then
                c1 = rngLimit.c1 : c2 = rngLimit.c2
            ElseIf style = CESEnum_TabStyle.nrc Then
                r1 = rngLimit.r1 : r2 = rngLimit.r2 : c1 = rngLimit.c1 : c2 = rngLimit.c2
            End If
            ' The narrowed bounds are set on the object returned by f.Rng.Clone, not on f.Rng
            ' itself.
            R = f.Rng.Clone
            R.SetRng(r1, c1, r2, c2)
        Else
            R = f.Rng
        End If

        arr = GetRngVal_(R)

        sql = "insert into xlCell(kk,sheetId,fldId,r,c,vx)"
        sql += " values (?,?,?,?,?,?)"
        ' A single parameter object is reused for every insert, and all six slots are set again on
        ' each pass.
        p = New CLDBCommon.cESParams
        ' The loops run from 1, so they expect GetRngVal_ to return a 1-based two-dimensional
        ' array.
        rn = UBound(arr, 1) : cn = UBound(arr, 2)
        For i = 1 To rn
            For j = 1 To cn
                ' Empty cells are skipped, so only cells that hold a value get an xlCell row.
                If arr(i, j) <> "" Then
                    p.SetText(0, "kk", m_sKk)
                    p.SetInt(1, "sheetId", f.sheetId)
                    p.SetInt(2, "fldId", f.fldId)
                    p.SetInt(3, "r", i + r1 - 1)
                    p.SetInt(4, "c", j + c1 - 1)
                    p.SetText(5, "vx", arr(i, j))
                    dba.ExecSql(sql, p)
                End If
            Next
        Next
    End Sub
#End Region

    ''' <summary>
    ''' flds has the form "tabName:f1,f2;tabName2:f3". Each table name is looked up in m_oTabs, then
    ''' its sheet table is found as "T"+Id and each field as "F"+field Id. Only the barcode results
    ''' reach the caller, because the rule tables gather in local collections that are dropped.
    ''' Errors are recorded in m_err, not rethrown.
    ''' </summary>
    Private Sub GetTriggerBarcodeOnFlds(ByVal flds As String, ByRef hBarcodeTabs As Dictionary(Of String, String), ByRef barcodeTabs As String)
        Dim arrFlds() As String, arrTabs() As String
        Dim hTmpTabs As Dictionary(Of String, String)
        Dim i As Integer, j As Integer
        Dim xlTab As XlTable
        Dim rtTab As ESRtTable
        Dim tmpTabs As String
        Try
            hTmpTabs = New Dictionary(Of String, String)
            tmpTabs = ""
            arrTabs = Split(flds, ";")
            For i = 0 To UBound(arrTabs)
                rtTab = m_oTabs.Item(Split(arrTabs(i), ":")(0))
                xlTab = m_oXlTabs.Item("T" & rtTab.Id)
                arrFlds = Split(Split(arrTabs(i), ":")(1), ",")
                For j = 0 To UBound(arrFlds)
                    GetTriggerObjs(xlTab.LocalName, xlTab.Item("F" & rtTab.Fields.Item(arrFlds(j)).Id), hTmpTabs, tmpTabs, hBarcodeTabs, barcodeTabs, "")
                Next
            Next
        Catch ex As Exception
            ErrorControl.AssignErr(m_err, CStr(Err.Number), Err.Description, "GetTriggerBarcodeOnFlds")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same "table:fields;..." format, but the names are already keys of m_oXlTabs and of
    ''' the table's fields. Both rule targets and barcode targets are added to the caller's
    ''' collections.
    ''' </summary>
    Private Sub GetTriggerRulesOnFlds(ByVal flds As String, ByRef hTabs As Dictionary(Of String, String), ByRef tabs As String, ByRef hBarcodeTabs As Dictionary(Of String, String), ByRef barcodeTabs As String)
        On Error GoTo err_
        Dim arrFlds() As String
        Dim arrTabs() As String = Split(flds, ";")
        Dim i As Integer, j As Integer
        Dim xlTab As XlTable
        For i = 0 To UBound(arrTabs)
            xlTab = m_oXlTabs.Item(Split(arrTabs(i), ":")(0))
            arrFlds = Split(Split(arrTabs(i), ":")(1), ",")
            For j = 0 To UBound(arrFlds)
                GetTriggerObjs(xlTab.LocalName, xlTab.Item(arrFlds(j)), hTabs, tabs, hBarcodeTabs, barcodeTabs, "")
            Next
        Next
exit_sub:
        Exit Sub
err_:
        ErrorControl.AssignErr(m_err, CStr(Err.Number), Err.Description, "GetTriggerRulesOnFlds")
        Resume exit_sub
    End Sub

    ''' <summary>
    ''' 打开附件时，显示数据采集规则(字段名清单)。
    ''' onshow="t2_f1;t2_f2:formula_fld1,...fn;fldn;locked_f1,...fn;fldn;1;0;1,...fn_v"
    ''' details onShow:
    ''' eg. onShow    "fldName1:f1,f2,...fn;fldn;locked_f1,..fn;fldn;1;1,f10,f20,...fn0_v; fldName2:f1,..fn;fldn;l1,..ln;ln;"
    ''' details: a list of fld to compute,   eg. f1,f2,...fn;fldn;locked_f1,...fn; [no;comfirm;fldn_v],[f1,f2,...fn;fldn;lock_1,..fn]
    ''' tabName:f1,f2,...fn;fldn;locked_f1,..fn;fldn;onCaseMove_f1,..fn;fldn
    ''' compute target table once by once, each table has a pair of prop: fld list to compute; fld list to formula and lock；
    ''' </summary> 
    Friend Sub ShowDataOnFlds(ByVal flds As String, Optional ByVal callByOpenCase As Boolean = True, Optional ByRef withmark As Boolean = False, Optional appendUpdStack As Boolean = False)
        ' Any error is recorded in m_err and jumps to exit_sub, so protection, events and refresh
        ' are still restored.
        On Error GoTo err_
        Dim hflds() As String
        Dim hadProteced As Boolean

        hadProteced = False
        ' The flags returned here decide whether EnableEvent and EnableRefresh run at exit, so
        ' these are turned back on only when the calls reported having turned them off.
        Dim hadLockRefresh As Boolean = DisableRefresh()
        Dim hadLockEvent As Boolean = DisableEvent()


        ' When a case is being opened, protection is left as it is. Otherwise the book is
        ' reprotected at exit only if UnProtectBook reported that it was protected.
        If Not callByOpenCase Then
            hadProteced = UnProtectBook
        End If

        hflds = Split(flds, ";")

        Dim tab As XlTable = Nothing
        Dim fldList As String
        For i = 0 To UBound(hflds)
            tab = m_oXlTabs.Item(Split(hflds(i), ":")(0))
            fldList = Split(hflds(i), ":")(1)
            ''如果没有就取t(id)_0 ,t(id)_1 ,t(id)_2
            If tab Is Nothing Then
                tab = m_oXlTabs.Item(Split(hflds(i), ":")(0) & "_0")
                If Not PubFunc.ItemExists(fldList, tab.FldsList, ",") Then
                    tab = m_oXlTabs.Item(Split(hflds(i), ":")(0) & "_1")
                    If Not PubFunc.ItemExists(fldList, tab.FldsList, ",") Then
                        tab = m_oXlTabs.Item(Split(hflds(i), ":")(0) & "_2")
                    End If
                End If
            End If
            ' renumText tables are written field by field. withmark forces ShowData_match with its
            ' marker flag set. tcol and arow tables go to ShowData_n_, and all other styles to
            ' ShowData_match.
            If tab.Style = CESEnum_TabStyle.renumText Then
                ShowData_1_(tab, callByOpenCase, fldList, [appendUpdStack]:=appendUpdStack)
            Else
                If withmark Then
                    ShowData_match(tab, callByOpenCase, fldList, True, "", "", False, False, False, False)
                Else
                    If tab.Style = CESEnum_TabStyle.tcol OrElse tab.Style = CESEnum_TabStyle.arow Then
                        ShowData_n_(tab, callByOpenCase, fldList, "", 1, "", 0, "", False, False, False, False, False, False, appendUpdStack)
                    Else
                        ShowData_match(tab, callByOpenCase, fldList, False, "", "", False, False, False, appendUpdStack)
                    End If
                End If
            End If
        Next

exit_sub:
        ' Resume Next lets each restore step run even if an earlier one fails.
        On Error Resume Next
        If Not callByOpenCase Then
            If hadProteced Then ProtectBook()
        End If

        If hadLockEvent Then EnableEvent()
        If hadLockRefresh Then EnableRefresh()
        Exit Sub
err_:
        ErrorControl.AssignErr(m_err, CStr(Err.Number), Err.Description, "showDataOnFlds")
        Resume exit_sub
    End Sub

    Friend Sub ShowDataOnOpenCase_()
        Dim hadLock As Boolean = False
        Try
            ' Refresh is turned off only on versions older than Excel 2013, and the Finally block
            ' turns it back on only if this call turned it off.
            If Not m_oOperator.IsEqualOrGreaterExcel2013 Then
                hadLock = DisableRefresh() '避免loopDoc机制，打开caseBook时又触发对doc对命令
            End If

            ' Rows and columns are inserted before any filling, so repeating tables already have
            ' room for every local record.
            InsRCOnOpenCase_() '找出有插入行/列的字段，单独根据record的条数来判断插入n行数据
            Dim tabCount As Integer = m_oXlTabs.Count()
            Dim xlTab As XlTable
            Dim tabName As String
            For i As Integer = 1 To tabCount
                xlTab = m_oXlTabs.Item(i)
                If xlTab.Style = CESEnum_TabStyle.renumText Then
                    ShowData_1_(xlTab, True)
                ElseIf xlTab.Style <> CESEnum_TabStyle.nrc Then
                    ' When a login action is set and m_hOrder has entries, only the tables named
                    ' in m_hOrder are filled, through ShowData_Reorder. Other non-nrc tables are
                    ' not filled in this pass.
                    If g_sCmdLoginActionXml <> "" Then
                        If m_hOrder IsNot Nothing AndAlso m_hOrder.Count > 0 Then
                            For Each tabName In m_hOrder.Keys
                                If tabName = xlTab.LocalName Then
                                    ShowData_Reorder(tabName, m_hOrder.Item(tabName))
                                End If
                            Next
                        Else
                            ShowData_n_(xlTab, True, "", "", 1, "", 0, "", False, False, False, False, False, False, False)
                        End If
                    Else
                        ShowData_n_(xlTab, True, "", "", 1, "", 0, "", False, False, False, False, False, False, False)
                    End If
                Else
                    ShowData_match(xlTab, True, "", False, "", "", False, False, False, False)
                End If
            Next
            Return

        Catch ex As Exception
            ' Exceptions are shown against the Excel window and are not rethrown.
            ErrorControl.EchoError(ex, Err.Number, "ShowData", AppInstance.ExcelAppHwnd)
        Finally
            If hadLock Then EnableRefresh()
        End Try
    End Sub

    ''' <summary>
    ''' Fills only system-variable fields, and only in renumText tables.
    ''' </summary>
    Friend Sub ShowSysVarDataOnOpenCase_()
        Dim hadLock As Boolean = False
        Try
            Dim tabCount As Integer, xlTab As XlTable
            If Not m_oOperator.IsEqualOrGreaterExcel2013 Then
                hadLock = DisableRefresh() '避免loopDoc机制，打开caseBook时又触发对doc对命令
            End If
            tabCount = m_oXlTabs.Count()
            For i As Integer = 1 To tabCount
                xlTab = m_oXlTabs.Item(i)
                If xlTab.Style = CESEnum_TabStyle.renumText Then
                    Me.ShowSysVarData_1_(xlTab)
                End If
            Next
            Return

        Catch ex As Exception
            ErrorControl.EchoError(ex, Err.Number, "ShowSysData", AppInstance.ExcelAppHwnd)
        Finally
            If hadLock Then EnableRefresh()
        End Try
    End Sub

    ''' <summary>
    ''' For each arow or tcol table, counts the case's local records and adds however many exceed
    ''' RecNum. For example, RecNum=3 with 5 records gives rn=2, and two rows are inserted at Rng.r2
    ''' (or two columns at Rng.c2 for tcol). With onlyAdjustFldRange, AdjustDtRng is called instead
    ''' of inserting.
    ''' </summary>
    Private Sub InsRCOnOpenCase_(Optional ByVal onlyAdjustFldRange As Boolean = False)
        Dim localRecRealNum As Integer, rn As Integer
        Dim r1 As Integer, Sql As String, p As CLDBCommon.cESParams
        Dim xlTab As XlTable, tabCount As Integer

        tabCount = m_oXlTabs.Count()
        ' The kk parameter is built once and reused for every count query.
        p = New CLDBCommon.cESParams()
        p.SetText(0, "kk", m_sKk)
        Dim ds As CLDBCommon.IESRecordset = Nothing
        For i As Integer = 1 To tabCount
            xlTab = m_oXlTabs.Item(i)
            If xlTab.Style = CESEnum_TabStyle.arow Or xlTab.Style = CESEnum_TabStyle.tcol Then
                Sql = "select count(*) as num from " & xlTab.LocalName & " where kk=? "
                ds = m_oDbaLocal.ExecQuery(Sql, p)
                Using ds
                    localRecRealNum = ds.fields(0)
                End Using

                rn = localRecRealNum - xlTab.RecNum

                If rn > 0 Then
                    r1 = IIf(xlTab.Style = CESEnum_TabStyle.arow, xlTab.Rng.r2, xlTab.Rng.c2)
                    If onlyAdjustFldRange Then
                        AdjustDtRng(xlTab.Style, xlTab.SheetId, r1, rn, True)
                    Else
                        ' If one insertion fails, no later tables are processed.
                        If Not InsertRow(xlTab.Style, xlTab.SheetId, r1, rn, xlTab, 0, True) Then
                            Exit For
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the first record of table "T"+TabId, using flds or else all of the table's fields,
    ''' into each field's top-left cell. A column is written only when its field exists and its
    ''' Status is true. If there is no record, nothing is written.
    ''' </summary>
    Private Sub ShowData_1_(ByRef t As XlTable, Optional ByVal callOnOpenCase As Boolean = False,
        Optional ByVal flds As String = "", Optional ByVal formulaFlds As String = "",
          Optional ByVal lockFlds As String = "", Optional ByVal fillFldsIsAllSetFormula As Boolean = False,
         Optional ByVal isNullLock As Boolean = False, Optional ByVal isUnLock As Boolean = False, Optional appendUpdStack As Boolean = False)
        Dim printAct As Integer, ds As CLDBCommon.IESRecordset, fld As XlField
        Dim hasLock As Boolean, isFormula As Boolean, v As Object, fldName As String, isLocked As Boolean
        Dim lockSth As Boolean

        Dim p As New CLDBCommon.cESParams
        p.SetText(0, "kk", m_sKk)
        ds = m_oDbaLocal.SelectTable("T" & t.TabId,
                                     IIf(Len(flds) > 0, flds, t.FldsList), p)

        Using ds
            If ds.eof Then
                Return
            End If

            For i As Integer = 0 To ds.fieldCount - 1
                fldName = ds.fieldName(i)
                fld = t.Item(fldName)
                hasLock = fld IsNot Nothing : If hasLock Then hasLock = fld.Status
                If hasLock Then
                    '避免将计算表又反算，浪费资源
                    lockSth = InList_(fldName, formulaFlds, ",")
                    If Not lockSth AndAlso fillFldsIsAllSetFormula Then Continue For
                    isLocked = False
                    If Len(lockFlds) > 0 Then isLocked = InList_(fldName, lockFlds, ",")
                    v = ds.fields(i, "")
                    ' Non-empty base64 fields show the fixed cstBase64Desc text instead of their
                    ' stored value.
                    If FldIsBase64(fld.fldId) AndAlso v <> "" Then
                        v = cstBase64Desc
                    End If

                    ' Picture, link and URL fields are drawn by Rule_refreshPicOrLink, with
                    ' picture ranges cleared first. They then still go through the normal write
                    ' below.
                    If fld.BaseType <> CESEnum_BaseType.fpic AndAlso fld.BaseType <> CESEnum_BaseType.flink AndAlso Not fld.isUrl Then GoTo lab_showNormal
                    '防止“文件打开”、“数据采集”时rng.value导致的弹出“无法打开文件：:...”
                    If fld.BaseType = CESEnum_BaseType.fpic Then
                        Rule_clearRng(Enum_RuleFillOp.nullRng, fld.Rng, False, True, True, False, False, False)
                    End If
                    '赋值
                    Rule_refreshPicOrLink(t, fld, CStr(v), 0, 0, "")
lab_showNormal:

                    If fld.FldSpecial Then
                        Rule_refreshFldSpecial(t, fld, 0, 0)
                    End If

                    ' During case open, Nothing values are skipped. In any other call, the write
                    ' happens even for Nothing.
                    If Not IsNothing(v) OrElse Not callOnOpenCase Then
                        ' Formulas are kept only on case open, and not when LockFormula is set
                        ' together with CalculationFormula (read-only) or CalculationFormulaUpd
                        ' (editable).
                        isFormula = callOnOpenCase AndAlso Not (m_oTmpProp.LockFormula AndAlso IIf(IsReadonly, m_oTmpProp.CalculationFormula, m_oTmpProp.CalculationFormulaUpd))
                        printAct = 1
                        ' printAct becomes 1 only when isUnLock is set and the field is not in
                        ' lockFlds. needPrintFormat gets True from 1 and False from 0.
                        If Not isUnLock OrElse isLocked Then
                            printAct = 0
                        End If
                        Dim needPrintFormat As Boolean
                        needPrintFormat = printAct
                        ' And binds tighter than Or, so this reads ((callOnOpenCase Or scrollLink)
                        ' And isLocked) Or (locType <> NA).
                        isLocked = (callOnOpenCase Or fld.LinkType = Enum_LinkType.scrollLink) And isLocked Or Not (fld.locType = CESEnum_LocType.NA)
                        m_oOperator.setRngVal_1(v, t.SheetId, fld.Rng.r1, fld.Rng.c1, fld.BaseType, isFormula, lockSth, isLocked, isNullLock, needPrintFormat)

                        ' With appendUpdStack, the written single cell is also passed to
                        ' ProcFldChangeForShareDoc.
                        If appendUpdStack Then
                            ProcFldChangeForShareDoc(fld.Rng.r1, fld.Rng.c1, fld.Rng.r1, fld.Rng.c1, fld, t, Nothing)
                        End If
                    End If
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Writes only the fields whose Status is true and whose StdType is fSysVar, from the first
    ''' record. Values are written without formulas and marked locked, and Nothing values are
    ''' skipped.
    ''' </summary>
    Private Sub ShowSysVarData_1_(ByRef t As XlTable)
        Dim p As New CLDBCommon.cESParams, ds As CLDBCommon.IESRecordset, fld As XlField, hasLock As Boolean, v As Object
        Dim fldName As String
        p.SetText(0, "kk", m_sKk)
        ds = m_oDbaLocal.SelectTable("T" & t.TabId, t.FldsList, p)
        Using ds
            If ds.eof Then
                Return
            End If
            For i As Integer = 0 To ds.fieldCount - 1
                fldName = ds.fieldName(i)
                fld = t.Item(fldName)
                If fld IsNot Nothing Then
                    hasLock = fld.Status
                    If hasLock AndAlso fld.StdType = CESEnum_StdType.fSysVar Then
                        v = ds.fields(i, "")
                        If Not IsNothing(v) Then
                            m_oOperator.setRngVal_1(v, t.SheetId, fld.Rng.r1, fld.Rng.c1, fld.BaseType, False, False, True, False, False)
                        End If
                    End If
                End If
            Next
        End Using
    End Sub

End Class
