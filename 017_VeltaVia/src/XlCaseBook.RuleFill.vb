' Rule-driven filling of the workbook's tables, plus signature, barcode and picture/link input.
' Rule_GetRepVar reads a rule XML and writes the named sheet fields into the local DB through
' Xl_2_localDb_1 or Xl_2_localDb_nx. Rule_insBatch inserts planned row blocks, and
' Rule_fillNoMatch_ shows query results. Both clear stale cells through Rule_clearFlds, which
' queues field trigger rules on m_oRuleAgent. The shared m_oSignRcs collection is created or
' loaded lazily by SetSignContent and ValidSign_, both keyed by "F" plus the field id. The barcode
' members decode a value and spread its pieces over the bound fields.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Xml
Imports EsBarcode
Imports CLDBCommon.ModDBA

Partial Friend Class XlCaseBook
	Inherits XlBook
	
	''' <summary>
	''' Each item of insBatch is two parts joined by g_csESPrime: an offset into the table, then a
	''' count of rows or columns to insert. Items are joined by g_csFS. For a byRow table with R1=5,
	''' the item "3", "2" gives nFirstR=5+3+1=9 and inserts 2 rows there. The total inserted comes
	''' back through insNum and is added to t.MaxRn.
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
            ' Merged cells are removed before inserting, and the Finally block restores them when
            ' UnMerge reported any.
            bMerge = UnMerge(t)
            '
            bScrLock = m_oOperator.IsScrLock(False)
            numIns = 0
            For i = 0 To numInsEach
                iWipeX = CInt(Split(insEach(i), g_csESPrime)(0))
                iRNum = CInt(Split(insEach(i), g_csESPrime)(1))
                nFirstR = IIf(t.Style = CESEnum_TabStyle.byRow, t.Rng.R1, t.Rng.C1) + iWipeX + 1 'sub InsertRow插入时是先插入，再写数
                '
                If Not InsertRow(t.Style, t.SheetId, nFirstR, iRNum, t, nFirstR, False, True, False) Then
                    If m_err.ErrNumber <> 0 Then
                        Err.Raise(m_err.ErrNumber,, m_err.ErrDescription)
                    Else
                        Err.Raise(-1,, "规则规定的插入不成功！")
                    End If
                End If
                numIns = numIns + iRNum
            Next
            insNum = numIns
            '
            If numInsEach > 0 Then AddLink_InsertRow(t.Style, t.SheetId, CInt(IIf(t.Style = CESEnum_TabStyle.byRow, t.Rng.R1, t.Rng.C1)), numIns) 'sub InsertRow插入时是先插入，再写数
            '
        Catch excep As Exception
            ' The catch only rethrows, so the Finally cleanup runs and the caller still sees the
            ' failure.
            Throw excep
        Finally
            If bScrLock Then m_oOperator.LockScr(True)
            Try
                ' Errors from re-merging are swallowed so they cannot replace the original
                ' exception or skip SaveAppSettings.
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
        ' iFromR is the first item's offset.
        iFromR = CInt(Split(insEach(0), g_csESPrime)(0))
        ' iToR is the smaller of the records left from iFromR and the span from the first to the
        ' last offset plus the rows inserted. With RecNum 20, offsets 3 and 7 and numIns 4, it is
        ' min(18, 9) = 9.
        iToR = Min(t.RecNum - iFromR + 1, CInt(CDbl(Split(insEach(numInsEach), g_csESPrime)(0)) - iFromR + 1 + numIns))
        '
    End Sub
    
    ''' <summary>
    ''' Deletes this KK's rows in the table's local DB table whose xlWiped or xlRowLock flag byte is
    ''' 0x01. KK is passed as a parameter, while the table name is concatenated into the SQL.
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
    ''' Fills the rule's destination table from its query result starting at record lStartR, with no
    ''' match range. It clears stale cells before and after the fill. Fields already listed in
    ''' hFldCleared are not cleared again.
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
        ' GetInfo returns the rule's settings through these ByRef locals: input fields, fill
        ' operation, field lists and the sFC value.
        oRule.GetInfo(sInFlds, eM, slFlds, sFC, bIgnoreEmptyRow, bByDesk, sLockFlds, sNullLockFlds)
        '

        t = m_oXlTabs.Item(oRule.DestTabLocalName)
        '       
        If t.IsCross And oRule.FillManner.IfClearDataFld Then
            ' A cross table's data lives in a companion table whose key is C_STR_xlt, the TabId
            ' and g_csESSu1. When the rule asks for clearing, all of that table's fields are
            ' cleared.
            Dim t1 As XlTable = m_oXlTabs.Item(ModXlBook.C_STR_xlt & t.TabId & g_csESSu1)
            ' rng0 stays Nothing, which works because hasMatchRng is False and Rule_clearFlds then
            ' never reads rngLimit. sFC arrives there as the lockFlds argument.
            Rule_clearFlds(hFldCleared, t1, t1.FldsList, eM, False, rng0, lStartR, t.Style, , sFC)
        End If
        If Len(sLockFlds) > 0 And oRule.FillManner.IfClearDataFld Then Rule_clearFlds(hFldCleared, t, sLockFlds, eM, False, rng0, lStartR, , , sFC) '20141201 lock和查询结果取消交叉合并
        '       
        ShowData_n_(t, False, sInFlds, slFlds, lStartR, sFC, 0, "", oRule.FillManner.IfDelRow, False, oRule.IsNullLock, oRule.IsUnLock)
        ' RecNum is read after ShowData_n_, so it counts the records just shown.
        nLastR = t.RecNum
        If lStartR <= nLastR Then
            ' When rows are kept rather than deleted, the input fields not in slFlds are cleared
            ' from lStartR on. These are the fields the query did not supply.
            If Not oRule.FillManner.IfDelRow And oRule.FillManner.IfClearDataFld Then Rule_clearFlds(hFldCleared, t, SetMinus(sInFlds, slFlds, g_csFS), eM, , , lStartR, , , sFC)
        End If
    End Sub
    
    
    ''' <summary>
    ''' Parses repVarXml and pushes sheet values to the local DB for each child of the root element.
    ''' A child with no children maps local tables (locFld) to remote "table.field" pairs
    ''' (remotefld). A child with children names a local table by locRn and lists its columns as
    ''' child nodes.
    ''' </summary>
    Friend Sub Rule_GetRepVar(repVarXml As String, Optional tId As Integer = 0, Optional hasMatchRng As Boolean = False, Optional ByRef rngLimit As XlRng = Nothing, Optional ruleExecCon As Boolean = False)
        If Len(repVarXml) = 0 Then Exit Sub
        
        ' The shared m_oXml document is reloaded, so its previous content is replaced on every
        ' call.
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
                    ' Hashtable.Add throws if locFld repeats a name, so each local table may
                    ' appear once.
                    hFlds.Add(fN, "")
                Next
                '
                For Each s In remoteFlds
                    ' Each remote item is split at the first dot. The first part selects the table
                    ' "xlTable" & fs(0), and the second is looked up as a field name in that
                    ' table.
                    Dim fs() As String = Split(s, ".") ' fs0为fn,fs1为tabl.tabl^fld
                    fN = fs(0)
                    tabName = fs(1)
                    '
                    f = m_oXlTabs.Item("xlTable" & fN)
                    If f IsNot Nothing Then
                        fld = f.Fld(tabName)
                        If fld IsNot Nothing Then
                            ' Only fields that exist and have Status set are added to that table's
                            ' list. Assigning through Item also creates a key that was not in
                            ' locFLds.
                            If fld.Status Then hFlds.Item(fN) = AppItemToList(tabName, hFlds.Item(fN), g_csFS, False)
                            '
                        End If
                    End If
                    '
                Next
                '兼容 no Match Rng:YES
                For i = 0 To UBound(locFLds)
                    tabName = "xlTable" & locFLds(i)
                    ' Every listed local table must still exist, otherwise an error names the
                    ' remotefld entry at the same index.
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
                        If CDbl(ccl.GetAttribute("remoteCn")) > 0 Then
                            fld = t.Fld("fld" & ccl.GetAttribute("locCn"))
                            lbf = Not (fld Is Nothing)
                            If lbf Then lbf = fld.Status
                            ' Column nodes with remoteCn > 0 add "fld" & locCn to defvalue, joined
                            ' by g_csESDot, but only when that field exists and has Status.
                            If lbf Then AppItemToList("fld" & ccl.GetAttribute("locCn"), defvalue, g_csESDot, False)
                        End If
                    Next
                    ' The match range is applied only when hasMatchRng is set and this table's
                    ' TabId equals tId.
                    If Not Xl_2_localDb_nx(t, defvalue, hasMatchRng And t.TabId = tId, rngLimit, ruleExecCon, False) Then Err.Raise(m_err.ErrNumber,, m_err.ErrDescription)
                    '
                Else
                    For Each ccl In ml.ChildNodes
                        ' Without the base table, every column with remoteCn > 0 is collected
                        ' without checking, and then shared out over sub-tables #0 to #2.
                        If CDbl(ccl.GetAttribute("remoteCn")) > 0 Then AppItemToList("fld" & ccl.GetAttribute("locCn"), defvalue, g_csESDot, False)
                    Next
                    For i = 0 To 2
                        tabName = "xlTable" & rCnt & "#" & i
                        ' All three sub-tables must exist, otherwise an error is raised.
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
                        ' Fields claimed by one sub-table are removed from defvalue, so a later
                        ' sub-table does not write them again.
                        If Len(v) > 0 Then defvalue = SetMinus(defvalue, v, g_csESDot)
                        If Not Xl_2_localDb_nx(t, v, hasMatchRng And t.TabId = tId, rngLimit, ruleExecCon, False) Then Err.Raise(m_err.ErrNumber,, m_err.ErrDescription)
                    Next
                End If
            End If
            '
        Next
    End Sub
    
    ''' <summary>
    ''' Clears the named fields of t cell range by cell range, skipping names already in
    ''' hFldCleared. Each range can be narrowed to a match range or to records from startRn on.
    ''' Linked fields and unlocked visible fields are passed as clearable, and trigger rules of
    ''' cleared fields are queued.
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
                rng = f.Rng.Clone '局部变量，不要破坏t.fld(nameV).rng
                '
                If t.Style <> CESEnum_TabStyle.simple Then
                    ' With a match range, the cloned range is intersected with rngLimit along the
                    ' table's direction, or along both for cross tables.
                    If hasMatchRng Then
                        If t.Style = CESEnum_TabStyle.byRow Then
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
                        ' Modify and onlyFillData fills keep earlier records. For other fills,
                        ' clearing starts at record startRn: r1=10 with startRn=4 gives r1=13,
                        ' leaving the first three records.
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
                    m_oRuleAgent.AppendRules(f.triggerRule, False, False, 0)
                End If
            End If
        Next

        ' Outside query-only mode, the work-section prompt style is updated with both lists after
        ' g_cs0 is removed from them.
        If Not m_bQryOnly Then SetWorkSectionPromptStyle_(lockFlds.Replace(g_cs0, ""), g_oHome.WorkSectionPromptStyle, clearFlds.Replace(g_cs0, ""))
    End Sub
    '用于单纯的设置签章数据,不生效、不触发规则
    Public Function SetSignContent(ByVal RtfId As Integer, ByVal RtId As String, ByVal RttId As Integer,
                                   ByVal SignId As Integer) As Boolean
        ' The current sheet is written to the local DB first, then the signature record is staged
        ' in m_oSignRcs.
        Xl_2_localDb(False, False)

        ' The collection is created on first use, so later lookups by "F" & RtfId work.
        If m_oSignRcs Is Nothing Then
            m_oSignRcs = New ESSignRcInfos
        End If

        Dim oSignRc As ESSignRcInfo
        Dim prtfids As String
        prtfids = m_oActF.m_oFldStdList(0).FldSign.BindRtfIds '获取该对象的绑定rtfId串
        oSignRc = New ESSignRcInfo
        oSignRc.RtfId = RtfId
        oSignRc.RtId = RtId
        oSignRc.RttId = RttId
        oSignRc.SignId = SignId
        oSignRc.changed = True

        ' Any earlier record for the same field is removed first, so each RtfId keeps exactly one
        ' staged record, marked changed.
        If m_oSignRcs.ContainsKey("F" & oSignRc.RtfId.ToString) Then
            m_oSignRcs.Remove("F" & oSignRc.RtfId.ToString)
        End If
        m_oSignRcs.Add("F" & oSignRc.RtfId.ToString, oSignRc, 0)
    End Function

    '绑定字段要重新验证
    Private Function ValidSign_(ByVal rtfId As String) As Boolean
        ' Returns True when the signature record's protected content still matches the current
        ' values of its bound fields. Otherwise it deletes the signature picture from the local
        ' DB. rtfId must be the collection key in its "F" & id form.
        Dim sCurValue As String = ""
        Dim oRtField As ESRtField

        oRtField = New ESRtField

        ' With no collection in memory, the records are loaded from the repository by RcId.
        If m_oSignRcs Is Nothing Then
            Dim [oR] As ESSignRcRepo
            [oR] = New ESSignRcRepo
            Call [oR].Connect(g_newConnState, "", "")
            m_oSignRcs = [oR].GetListByRcId(RcId)
        End If

        Dim oSignRc As ESSignRcInfo
        oSignRc = m_oSignRcs.Item(rtfId)
        If oSignRc Is Nothing Then Return False

        ' The record's own BindRtfIds are used first. Without them, the bound ids come from the
        ' field definition in m_oTabs.
        If oSignRc.BindRtfIds <> "" Then
            '如果是绑定关系则比对其绑定字段
            sCurValue = g_oEMnew.GetSignFldsValues(KK, RtId, oSignRc.BindRtfIds)
        ElseIf oSignRc.ProtectContent <> "" Then
            '如果绑定字段的值被删除、改动过则清除该印章图片
            oRtField = m_oTabs.Item("T" & oSignRc.RttId.ToString).Fields.Item("F" & oSignRc.RtfId.ToString)
            sCurValue = g_oEMnew.GetSignFldsValues(KK, RtId, oRtField.FldStdList(0).FldSign.BindRtfIds)
        End If

        ' If neither branch runs, sCurValue stays "". The signature is then valid exactly when
        ' ProtectContent is also "".
        If sCurValue = oSignRc.ProtectContent Then
            ValidSign_ = True
        Else
            g_oEMnew.DeletePicFromLocalDB(m_sKk, oSignRc.RtId, oSignRc.RttId, oSignRc.RtfId, LoadResString("R28630", "签名已失效"))
        End If
    End Function

    ''' <summary>
    ''' Returns the 2D barcode definition for stdId, cached in hBarcodes when a dictionary is given.
    ''' With Nothing it queries the repository every time. The integer id becomes the string key
    ''' through Option Strict Off.
    ''' </summary>
    Private Function GetBarcode(ByVal stdId As Integer,
                                ByRef hBarcodes As Dictionary(Of String, ESStd2dBarCode)) As ESStd2dBarCode
        Dim [oR] As ESStd2dBarCodeRepo = New ESStd2dBarCodeRepo
        Dim isNeedSearch As Boolean
        If hBarcodes Is Nothing Then
            isNeedSearch = True
        Else
            isNeedSearch = Not hBarcodes.ContainsKey(stdId)
        End If

        If isNeedSearch Then
            Dim res = New ESStd2dBarCode

            Call [oR].Connect(g_newConnState, "", "")

            res = [oR].GetOne(stdId)
            ' A missing definition raises the repository's own error number and text instead of
            ' returning Nothing.
            If res Is Nothing Then
                Err.Raise([oR].ErrNumber, , [oR].ErrDescription)
            End If

            If hBarcodes IsNot Nothing Then
                hBarcodes.Add(stdId, res)
            End If

            Return res
        Else
            Return hBarcodes.Item(stdId)
        End If
    End Function

    ''' <summary>
    ''' Decodes a barcode from the file at path, or uses the result argument when that is not empty.
    ''' It splits the text by the definition's SplitChars and writes piece i into the i-th bound
    ''' field. lr and lc give the row and column used by repeating tables. Triggered objects are
    ''' collected into the ByRef hTabs, tabs, hBarcodeTabs and barcodeTabs arguments.
    ''' </summary>
    Private Function DecodeBarcode(ByVal path As String, ByVal lr As Integer, ByVal lc As Integer, ByRef oFld As XlField,
                                   Optional ByRef hBarcodes As Dictionary(Of String, ESStd2dBarCode) = Nothing,
                                   Optional ByRef hTabs As Dictionary(Of String, String) = Nothing,
                                   Optional ByRef tabs As String = "",
                                   Optional ByRef hBarcodeTabs As Dictionary(Of String, String) = Nothing,
                                   Optional ByRef barcodeTabs As String = "",
                                   Optional ByVal result As String = "") As Boolean
        ' Below login feature level 2 nothing is decoded, and the call still reports success.
        If g_newConnState.loginInfo.feature < 2 Then
            Return True
        End If
        Dim oldProtect = False
        Try
            Dim tmp() As String
            Dim oT As XlTable
            Dim i As Integer
            Dim barcodeRes As String, iR As Integer, iC As Integer

            ' The workbook is unprotected for writing and protected again in Finally, even after
            ' the early returns.
            oldProtect = UnProtectBook(False)

            If Len(result) > 0 Then
                barcodeRes = result
            Else
                Dim helper = New BarcodeHelper
                barcodeRes = helper.DecodeFile(path)
            End If
            If Len(barcodeRes) = 0 Then
                Return False
            End If

            Dim barcode = GetBarcode(oFld.m_oFldStdList.Item(0).StdId, hBarcodes)

            tmp = Split(barcodeRes, barcode.SplitChars)
            Dim bindFldsCount = oFld.m_oFldIdBinds.Count

            Dim tmpLength = CType(UBound(tmp) + 1, Integer)
            ' A field with no bindings returns False after decoding.
            If bindFldsCount = 0 Then
                Return False
            End If
            For i = 0 To bindFldsCount - 1
                Dim oFldTemp = m_oXlTabs.GetFld(oFld.m_oFldIdBinds.Item(i).BindRtfId)

                ' A binding whose field is missing is skipped, but its piece index is still used
                ' up, so later pieces keep their positions.
                If oFldTemp Is Nothing Then Continue For

                oT = oFldTemp.Parent
                ' The cell is chosen by table style. A vertical table uses the field's fixed cell,
                ' a horizontal one row lr, and a check table column lc. Other styles follow
                ' headMark 1 or 2 and return False otherwise, keeping cells already written.
                If oT.Style = CESEnum_TabStyle.TABSTYLE_VERT Then
                    iR = oFldTemp.Rng.r1
                    iC = oFldTemp.Rng.c1
                ElseIf oT.Style = CESEnum_TabStyle.TABSTYLE_HORZ Then
                    iR = lr
                    iC = oFldTemp.Rng.c1
                ElseIf oT.Style = CESEnum_TabStyle.TABSTYLE_CHK Then
                    iR = oFldTemp.Rng.r1
                    iC = lc
                Else
                    If oFldTemp.headMark = 1 Then
                        iR = lr
                        iC = oFldTemp.Rng.c1
                    ElseIf oFldTemp.headMark = 2 Then
                        iR = oFldTemp.Rng.r1
                        iC = lc
                    Else
                        Return False
                    End If
                End If

                ' Bindings beyond the decoded pieces get "". Decoding "A|B" into three bindings
                ' writes A, B and an empty cell.
                If i + 1 > tmpLength Then
                    m_oOperator.setRngVal_1("", oFldTemp.sheetId, iR, iC, oFldTemp.BaseType,
                                            False, False, False, False, False)
                Else
                    m_oOperator.setRngVal_1(tmp(i), oFldTemp.sheetId, iR, iC, oFldTemp.BaseType,
                                            False, False, False, False, False)
                End If

                Call GetTriggerObjs(oT.LocalName, oFldTemp, hTabs, tabs, hBarcodeTabs, barcodeTabs, "")
            Next
            Return True

        Catch ex As Exception
            ' Any exception is reported through EchoError, and the function then returns False.
            Call EchoError(-1, ex.Message, "decodeBarcode", True, 0)

        Finally
            If oldProtect Then
                Call ProtectBook(0)
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' AndAlso keeps Item(0) from being read when the standard list is empty, so only auto-number
    ''' 2D barcode fields pass.
    ''' </summary>
    Private Function CheckDecodeFld(ByRef oFld As XlField) As Boolean
        Return oFld.is2dBarcode AndAlso oFld.m_oFldStdList.Count > 0 AndAlso oFld.m_oFldStdList.Item(0).UseTypeOf2dBarcode = CesEnum_UseTypeOf2dBarcode.UseTypeOf2dBarcode_AutoNumber
    End Function

    ''' <summary>
    ''' 将传入多个文件路径整理为一个对待插入的路径集合，然后处理之。
    ''' </summary>
    ''' <param name="path">路径</param>
    ''' <param name="picOrLink">可能期望的插入图片或链接的类型</param>
    Friend Sub AddPictureOrLink(ByVal path As String, ByVal picOrLink As CESEnum_PicOrLink, ByVal fileSizeLimit As String,
                                Optional ByVal autoCompress As Boolean = False)
        ' Several paths arrive joined by "|".
        Dim res() As String = path.Split("|")
        Dim length = res.Length
        ' A single path, or a multi-value active field, gets the whole string with zero sheet, row
        ' and column.
        If length = 1 OrElse m_oActF.IsMulti Then
            If picOrLink = CESEnum_PicOrLink.PICORLINK_Pic Then
                AddPicture(path, 0, 0, 0, fileSizeLimit, autoCompress)
            Else
                AddLink(path, 0, 0, 0, fileSizeLimit, "")
            End If
        Else
            Dim sheetId = m_oOperator.activeSheetId
            Dim beginRow = m_oOperator.activeRow
            Dim beginCol = m_oOperator.activeColumn
            Dim oT = ActT
            ' Multiple paths are spread from the active cell: downward in a horizontal table and
            ' rightward in a check table. Other table styles receive nothing.
            If oT.Style = CESEnum_TabStyle.TABSTYLE_HORZ OrElse oT.Style = CESEnum_TabStyle.TABSTYLE_CHK Then
                Dim row1 = oT.Rng.r1
                Dim row2 = oT.Rng.r2
                Dim col1 = oT.Rng.c1
                Dim col2 = oT.Rng.c2
                Dim cellCount As Integer
                If oT.Style = CESEnum_TabStyle.TABSTYLE_HORZ Then
                    ' cellCount is the cells left from the active position to the table's end.
                    ' With r2=10 and active row 8 it is 3.
                    cellCount = row2 - beginRow + 1
                ElseIf oT.Style = CESEnum_TabStyle.TABSTYLE_CHK Then
                    cellCount = col2 - beginCol + 1
                End If
                ' When there are more paths than cells and the table may extend, the missing rows
                ' or columns are inserted at the active position. Otherwise the extra paths are
                ' dropped by the loop below.
                If cellCount < length Then
                    If oT.ExtDownward OrElse oT.ExtRightward Then
                        InsertRow(oT.Style, sheetId, If(oT.Style = CESEnum_TabStyle.TABSTYLE_HORZ, beginRow, beginCol),
                                  length - cellCount, oT, 0, False, False, False, False)
                        cellCount = length
                    End If
                End If
                For i As Integer = 0 To res.Length - 1
                    If i >= cellCount Then
                        Exit For
                    End If
                    If picOrLink = CESEnum_PicOrLink.PICORLINK_Pic Then
                        AddPicture(res(i), sheetId,
                                   If(oT.Style = CESEnum_TabStyle.TABSTYLE_HORZ, beginRow + i, beginRow),
                                   If(oT.Style = CESEnum_TabStyle.TABSTYLE_HORZ, beginCol, beginCol + i),
                                   fileSizeLimit, autoCompress)
                    Else
                        AddLink(res(i), sheetId,
                                If(oT.Style = CESEnum_TabStyle.TABSTYLE_HORZ, beginRow + i, beginRow),
                                If(oT.Style = CESEnum_TabStyle.TABSTYLE_HORZ, beginCol, beginCol + i),
                                fileSizeLimit, "")
                    End If
                Next
            End If
        End If
    End Sub
End Class
