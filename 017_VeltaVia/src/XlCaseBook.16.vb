Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Xml
Imports CLDBCommon.ModDBA

Partial Friend Class XlCaseBook
	Inherits XlBook
	
	''' <summary>
	''' Inserts rows for each item of insBatch, split by g_csFS. Each item holds a record offset and
	''' a row count joined by g_csESPrime. insNum returns the total number of rows inserted.
	''' </summary>
	Private Sub Rule_insBatch(ByRef t As XlTable, ByVal insBatch As String, Optional ByRef insNum As Integer = 0)
		
        Dim insEach() As String
        insEach = Split(insBatch, g_csFS)
        Dim i, iRNum, iWipeX As Integer
        Dim nFirstR As Integer
        Dim numInsEach, numIns As Integer
        '
        numInsEach = UBound(insEach)
        Dim bMerge, bScrLock As Boolean
        bMerge = False
        bScrLock = False
        '
        Try
            bMerge = UnMerge(t)
            '
            bScrLock = m_oOperator.IsScrLock(False)
            numIns = 0
            For i = 0 To numInsEach
                iWipeX = CInt(Split(insEach(i), g_csESPrime)(0))
                iRNum = CInt(Split(insEach(i), g_csESPrime)(1))
                ' Rows are inserted after the item's offset, counted from the table start.
                ' Example: byRow with R1=5 and item offset 3 gives nFirstR = 5+3+1 = 9.
                nFirstR = IIf(t.Style = CESEnum_TabStyle.byRow, t.Rng.R1, t.Rng.C1) + iWipeX + 1 'sub InsertRow插入时是先插入，再写数
                '
                If Not InsertRow(t.Style, t.SheetId, nFirstR, iRNum, t, nFirstR, False, True, False) Then
                    ' Raises the error InsertRow recorded in m_err when there is one, otherwise a
                    ' generic -1.
                    If m_err.ErrNumber <> 0 Then
                        Err.Raise(m_err.ErrNumber,, m_err.ErrDescription)
                    Else
                        Err.Raise(-1,, "规则规定的插入不成功！")
                    End If
                End If
                numIns = numIns + iRNum
            Next
            ' The InsertRow link that follows is added once for the whole batch, and only when the
            ' batch has more than one item.
            insNum = numIns
            '
            If numInsEach > 0 Then AddLink_InsertRow(t.Style, t.SheetId, CInt(IIf(t.Style = CESEnum_TabStyle.byRow, t.Rng.R1, t.Rng.C1)), numIns) 'sub InsertRow插入时是先插入，再写数
            '
        Catch excep As Exception
            Throw excep
        Finally
            ' Re-locks the screen only if it was locked when the method was entered.
            If bScrLock Then m_oOperator.LockScr(True)
            Try
                ' Errors from restoring the merge are ignored so that SaveAppSettings still runs
                ' and any insert error still propagates.
                If bMerge Then SetMerge(t)
            Catch
            End Try
            
            m_oOperator.SaveAppSettings()
        End Try
        '
        If numIns = 0 Then Exit Sub
        '
        t.MaxRn = t.MaxRn + numIns
        '
        Dim iFromR, iToR As Integer
        iFromR = CInt(Split(insEach(0), g_csESPrime)(0))
        iToR = Min(t.RecNum - iFromR + 1, CInt(CDbl(Split(insEach(numInsEach), g_csESPrime)(0)) - iFromR + 1 + numIns))
        '
    End Sub
    
    ''' <summary>
    ''' Removes the current case's rows that are flagged as wiped or row-locked from the local
    ''' table.
    ''' </summary>
    Private Sub Rule_delMarkedInLocalDB(ByRef t As XlTable)
        Dim ESParamsObj As New CLDBCommon.cESParams
        Dim lngRn As Integer
        '
        ESParamsObj.SetText(0, "@KK", m_sKk, False, False, Nothing)
        '
        lngRn = m_oDbaLocal.ExecSql("DELETE FROM " & t.LocalName _
            & " WHERE KK=@KK AND ( xlWiped=0x01 OR xlRowLock=0x01 )", ESParamsObj, Nothing, False, Nothing)
        '
    End Sub

    
    ''' <summary>
    ''' Writes query results into the destination table from lStartR. When IfClearDataFld is set,
    ''' lock fields and unmatched input fields are cleared.
    ''' </summary>
    Private Sub Rule_fillNoMatch_(ByRef oRule As cRuleQry, ByRef hFldCleared As Dictionary(Of String, Integer), ByRef lStartR As Integer)
        Dim sInFlds As String = ""
        Dim eM As Enum_RuleFillOp
        Dim slFlds As String = ""
        Dim sLockFlds As String = ""
        Dim sNullLockFlds As String = ""
        Dim bByDesk As Boolean = False
        Dim bIgnoreEmptyRow As Boolean = False
        Dim nLastR As Integer
        '
        '
        Dim t As XlTable
        Dim rng0 As XlRng
        Dim sFC As String = ""
        oRule.GetInfo(sInFlds, eM, slFlds, sFC, bIgnoreEmptyRow, bByDesk, sLockFlds, sNullLockFlds)
        '

        t = m_oXlTabs.Item(oRule.DestTabLocalName)
        '       
        If t.IsCross And oRule.FillManner.IfClearDataFld Then
            ' For a cross table, the data fields live in a companion table whose name is built
            ' from the TabId. That table is cleared along this table's own row/column direction.
            Dim t1 As XlTable = m_oXlTabs.Item(ModXlBook.C_STR_xlt & t.TabId & g_csESSu1)
            Rule_clearFlds(hFldCleared, t1, t1.FldsList, eM, False, rng0, lStartR, t.Style, , sFC)
        End If
        If Len(sLockFlds) > 0 And oRule.FillManner.IfClearDataFld Then Rule_clearFlds(hFldCleared, t, sLockFlds, eM, False, rng0, lStartR, , , sFC) '20141201 lock和查询结果取消交叉合并
        '       
        ShowData_n_(t, False, sInFlds, slFlds, lStartR, sFC, 0, "", oRule.FillManner.IfDelRow, False, oRule.IsNullLock, oRule.IsUnLock)
        nLastR = t.RecNum
        If lStartR <= nLastR Then
            ' Runs after ShowData_n_ so that only input fields missing from slFlds are cleared
            ' from lStartR on. In delete-row mode nothing is cleared here.
            If Not oRule.FillManner.IfDelRow And oRule.FillManner.IfClearDataFld Then Rule_clearFlds(hFldCleared, t, SetMinus(sInFlds, slFlds, g_csFS), eM, , , lStartR, , , sFC)
        End If
    End Sub
    
    
    ''' <summary>
    ''' Copies the values mapped in repVarXml from the sheet tables into the local database. Empty
    ''' XML returns at once, because LoadXml would throw on it.
    ''' </summary>
    Friend Sub Rule_GetRepVar(repVarXml As String, Optional tId As Integer = 0, Optional hasMatchRng As Boolean = False, Optional ByRef rngLimit As XlRng = Nothing, Optional ruleExecCon As Boolean = False)
        If Len(repVarXml) = 0 Then Exit Sub
        
        m_oXml.LoadXml(repVarXml)
        '
        Dim ml As XmlElement
        Dim ccl As XmlElement
        
        Dim f, t As XlTable
        Dim fld As XlField
        Dim locFLds() As String
        Dim remoteFlds() As String
        Dim lbf As Boolean
        '
        Dim defvalue As String
        Dim v As String
        Dim s As String
        Dim fN As String
        Dim i, tabCnt, rCnt As Integer
        Dim hFlds As Hashtable
        '
        Dim tabName As String
        '
        '
        For Each ml In m_oXml.DocumentElement.ChildNodes
            If ml.HasChildNodes() = False Then
                locFLds = Split(ml.GetAttribute("locFld"), ",")
                remoteFlds = Split(ml.GetAttribute("remotefld"), ",")
                '
                '为兼容，要检查下 romotefld是否有分表名(xxxtws.xxxt1)，按*.xxxt1分组，形成*fn,这样当超过一个分表时，可以实现同个本地表的fn可并行
                hFlds = New Hashtable
                For Each fN In locFLds
                    ' Hashtable.Add throws when locFld lists the same name twice.
                    hFlds.Add(fN, "")
                Next
                '
                For Each s In remoteFlds
                    Dim fs() As String = Split(s, ".") ' fs0为fn,fs1为tabl.tabl^fld
                    fN = fs(0)
                    tabName = fs(1)
                    '
                    f = m_oXlTabs.Item("xlTable" & fN)
                    If f IsNot Nothing Then
                        fld = f.Fld(tabName)
                        If fld IsNot Nothing Then
                            If fld.Status Then hFlds.Item(fN) = AppItemToList(tabName, hFlds.Item(fN), g_csFS, False)
                            '
                        End If
                    End If
                    '
                Next
                '兼容 no Match Rng:YES
                For i = 0 To UBound(locFLds)
                    tabName = "xlTable" & locFLds(i)
                    ' The error text takes remotefld at the same index as locFld, so the two lists
                    ' are read as parallel.
                    If Not m_oXlTabs.Exists(tabName) Then Err.Raise(-1, , ResourceControl.GetErrMsg("要填本地表字段" & Split(ml.GetAttribute("remotefld"), ",")(i) & "的录入表已删除！"))
                    t = m_oXlTabs.Item(tabName)
                    '
                    Xl_2_localDb_1(t, hFlds.Item(locFLds(i)), False)
                    '
                Next
            Else
                rCnt = CInt(ml.GetAttribute("locRn"))
                tabName = "xlTable" & rCnt  '
                defvalue = ""
                '
                If ml.Attributes.GetNamedItem("className") IsNot Nothing Then tabName = tabName & "#" & ml.GetAttribute("className")
                '
                If m_oXlTabs.Exists(tabName) Then
                    t = m_oXlTabs.Item(tabName)
                    For Each ccl In ml.ChildNodes
                        ' CDbl throws if remoteCn is missing or not numeric.
                        If CDbl(ccl.GetAttribute("remoteCn")) > 0 Then
                            fld = t.Fld("fld" & ccl.GetAttribute("locCn"))
                            lbf = Not (fld Is Nothing)
                            If lbf Then lbf = fld.Status
                            If lbf Then AppItemToList("fld" & ccl.GetAttribute("locCn"), defvalue, g_csESDot, False)
                        End If
                    Next
                    ' The match range applies only to the table whose TabId equals tId.
                    If Not Xl_2_localDb_nx(t, defvalue, hasMatchRng And t.TabId = tId, rngLimit, ruleExecCon, False) Then Err.Raise(m_err.ErrNumber,, m_err.ErrDescription)
                    '
                Else
                    For Each ccl In ml.ChildNodes
                        If CDbl(ccl.GetAttribute("remoteCn")) > 0 Then AppItemToList("fld" & ccl.GetAttribute("locCn"), defvalue, g_csESDot, False)
                    Next
                    ' Without a direct table, the three sub-tables #0 to #2 must all exist. Each
                    ' one takes the active fields it owns.
                    For i = 0 To 2
                        tabName = "xlTable" & rCnt & "#" & i
                        If Not m_oXlTabs.Exists(tabName) Then Err.Raise(-1, , ResourceControl.GetErrMsg("要填本地表字段" & ml.GetAttribute("locCn") & "的录入表已删除！"))
                        t = m_oXlTabs.Item(tabName)
                        v = ""
                        If Len(defvalue) > 0 Then
                            locFLds = Split(defvalue, g_csESDot)
                            For tabCnt = 0 To UBound(locFLds)
                                s = locFLds(tabCnt)
                                fld = t.Fld(s)
                                lbf = Not (fld Is Nothing)
                                If lbf Then lbf = fld.Status
                                If lbf Then AppItemToList(s, v, g_csxlmarkdot, False)
                            Next
                        End If
                        ' Removes the fields already claimed so that a later sub-table does not
                        ' write them again.
                        If Len(v) > 0 Then defvalue = SetMinus(defvalue, v, g_csESDot)
                        If Not Xl_2_localDb_nx(t, v, hasMatchRng And t.TabId = tId, rngLimit, ruleExecCon, False) Then Err.Raise(m_err.ErrNumber,, m_err.ErrDescription)
                    Next
                End If
            End If
            '
        Next
    End Sub
    
    ''' <summary>
    ''' Clears each listed field once, skipping names already in hFldCleared, and queues that
    ''' field's trigger rules.
    ''' </summary>
    Private Sub Rule_clearFlds(ByRef hFldCleared As Dictionary(Of String, Integer), ByRef t As XlTable, ByVal clearFlds As String, _
        Optional ByVal fillOp As Enum_RuleFillOp = 0, Optional ByVal hasMatchRng As Boolean = False, Optional ByRef rngLimit As XlRng = Nothing, _
        Optional ByVal startRn As Integer = 1, Optional ByVal rcFlag As CESEnum_TabStyle = CESEnum_TabStyle.byRow, Optional ByVal withDD As Boolean = False, Optional ByVal lockFlds As String = "")
        If Len(clearFlds) = 0 Then Exit Sub
        Dim sEach() As String = Split(clearFlds, g_csFS)
        Dim iFms As Integer = 0
        Dim i As Integer
        Dim sFd As String
        Dim f As XlField
        Dim rng As XlRng
        Dim bCallTrig As Boolean
        For i = iFms To UBound(sEach)
            sFd = sEach(i)
            If Not hFldCleared.ContainsKey(sFd) Then
                f = t.Fld(sFd)
                ' Works on a clone so that the field's stored range is not narrowed.
                rng = f.Rng.Clone '局部变量，不要破坏t.fld(nameV).rng
                '
                If t.Style <> CESEnum_TabStyle.simple Then
                    If hasMatchRng Then
                        If t.Style = CESEnum_TabStyle.byRow Then
                            ' With a match range, clearing is limited to the intersection of the
                            ' field range and rngLimit.
                            rng.r1 = Max(rng.r1, rngLimit.r1)
                            rng.r2 = Min(rng.r2, rngLimit.r2)
                        ElseIf t.Style = CESEnum_TabStyle.byCol Then
                            rng.c1 = Max(rng.c1, rngLimit.c1)
                            rng.c2 = Min(rng.c2, rngLimit.c2)
                        ElseIf t.Style = CESEnum_TabStyle.cross Then '暂不考虑cross的填表
                            rng.r1 = Max(rng.r1, rngLimit.r1)
                            rng.r2 = Min(rng.r2, rngLimit.r2)
                            rng.c1 = Max(rng.c1, rngLimit.c1)
                            rng.c2 = Min(rng.c2, rngLimit.c2)
                        End If
                    Else
                        ' Modify and onlyFillData keep earlier records. Other fill modes clear
                        ' from the startRn-th record on: r1=10 with startRn=3 gives r1=12.
                        If startRn > 1 And fillOp <> Enum_RuleFillOp.modify And fillOp <> Enum_RuleFillOp.onlyFillData Then
                            If t.Style = CESEnum_TabStyle.byRow Or (t.Style = CESEnum_TabStyle.cross And rcFlag = CESEnum_TabStyle.byRow) Then rng.r1 = rng.r1 + startRn - 1
                            If t.Style = CESEnum_TabStyle.byCol Or (t.Style = CESEnum_TabStyle.cross And rcFlag = CESEnum_TabStyle.byCol) Then rng.c1 = rng.c1 + startRn - 1
                            If t.Style = CESEnum_TabStyle.cross Then
                                '暂时不支持cross
                            End If
                        End If
                    End If
                End If
                '
                Rule_clearRng(fillOp, rng, Not f.isLock And Not f.isHidden Or f.LinkType <> Enum_LinkType.noLink, t.Style = CESEnum_TabStyle.simple, f.BaseType = CESEnum_BaseType.dropdown_alwaysHideTxt, f.LinkType <> Enum_LinkType.noLink, withDD, bCallTrig) '
                '
                If bCallTrig And Len(f.triggerRule) > 0 And (fillOp = 0 Or (fillOp = Enum_RuleFillOp.modify And withDD)) Then
                    ' Rules are queued only for a plain clear (fillOp 0), or for modify with
                    ' withDD.
                    m_oRuleAgent.AppendRules(f.triggerRule, False, False, 0)
                End If
            End If
        Next

        ' Prompt styles are not applied in query-only mode. g_cs0 is stripped from both field
        ' lists first.
        If Not m_bQryOnly Then SetWorkSectionPromptStyle_(lockFlds.Replace(g_cs0, ""), g_oHome.WorkSectionPromptStyle, clearFlds.Replace(g_cs0, ""))
    End Sub
End Class
