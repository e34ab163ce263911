' Builds the in-memory cell grid for each sheet and fills it from database records when a case is
' opened. initSheetCells creates moArrV as nested lists of sheet, then row, then column, with one
' Hashtable per cell, sized from moSheetInfo. showTrnDtl later writes recordset values into those
' same cell Hashtables by sheet, row and column index, so the grid must exist before data is
' shown. afterOpenCase runs the post-open steps in a fixed order: row hiding on a visible book,
' the approval counter update, then showing tab data either for the listed tabs or for every tab.
' showOnOpenCase and showDataOnOpenCase_ both gather rule text for each tab and apply the
' cross-check and range rules once, after all tabs are shown.
Imports System.Web
Imports System.Xml
Imports ESWeb10.ESWeb10.inc
Imports CLDBCommon
Imports ESEnum.InfoTypeEnum
Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook
#Region "私有成員變數"
    ''' <summary>
    ''' Book state read throughout: Visible gates all screen work, IsReadOnly gates the approval
    ''' update, IsNew picks how data is shown, and kk is the warNo key for every query here.
    ''' </summary>
    Private moBookProp As BookProp
    Private moConnInfo As connInfo
    Private moTables As xlTables
    ''' <summary>
    ''' Runs both the approval-count update in afterOpenCase and the selects in selectTrnDtl.
    ''' </summary>
    Private moDbAccessor As CLDBCommon.IDBAccessor

#End Region

#Region "標題隱藏，需要解除隱藏的行列"

#End Region


    ''' <summary>
    ''' Keys are "i_" plus a tab id and values are rule text for Rules.H3Hcx3yxHx in
    ''' showDataOnOpenCase_; a tab with no key gets no rule call.
    ''' </summary>
    Private moTabRuleMap As Dictionary(Of String, String)
#Region "定義樹上節點隱藏的行"


    ''' <summary>
    ''' Row and column loops are inclusive, so a sheet with rowmax 3 and colmax 2 gets 4 rows of 3
    ''' cells; row 0 and column 0 are header positions. Every cell starts with an empty "-maxinfono"
    ''' entry.
    ''' </summary>
    Private Sub initSheetCells()
        Dim rowIndex, sheetIndex As Integer
        Dim rowobj As ArrayList
        Dim sheetObj As ArrayList
        Dim sheetChild As Hashtable
        Dim sheetHasRowTitleNode As Boolean
        Try
            ' Clearing first makes each call rebuild the grid instead of appending to it; moArrV
            ' positions then match moSheetInfo positions, which showTrnDtl relies on through
            ' SheetId - 1.
            moArrV.Clear()
            For sheetIndex = 0 To moSheetInfo.Count - 1
                sheetObj = New ArrayList()
                moArrV.Add(sheetObj)
                sheetChild = moSheetInfo(sheetIndex)
                ' When this flag is true, every cell of the sheet, headers included, gets
                ' editStyle DisplayNone below.
                sheetHasRowTitleNode = CBool(sheetChild("nodisplayrowtitle"))
                For rowIndex = 0 To CInt(sheetChild("rowmax"))
                    rowobj = New ArrayList()
                    sheetObj.Add(rowobj)
                    For columnIndex As Integer = 0 To CInt(sheetChild("colmax"))
                        Dim colobj As New Hashtable()
                        colobj.Add("-maxinfono", "")
                        rowobj.Add(colobj)
                        ' Top-left cell: if displayTopLeft is off it gets empty text, unitAuto and
                        ' a maximum length; otherwise it is only marked editable.
                        If rowIndex = 0 And columnIndex = 0 Then 'a1
                            If Not sheetChild("displayTopLeft") Then
                                appendProp(colobj, "text", "")
                                appendProp(colobj, "unit", "unitAuto")
                                appendProp(colobj, "maxLength", textMaxLength.GetHashCode())
                            Else
                                appendProp(colobj, "contenteditable", "Y")
                            End If
                        ElseIf rowIndex = 0 Then
                            ' Row 0 holds column headers: a column label from ColCombiner for the
                            ' index, plus the sheet's cName as text.
                            appendProp(colobj, "colNo", ColCombiner(columnIndex))
                            appendProp(colobj, "text", sheetChild("cName"))
                        ElseIf (columnIndex = 0) Then
                            ' Column 0 of data rows holds the row number as text, e.g. "5" for row
                            ' 5.
                            appendProp(colobj, "rowNo", rowIndex.ToString())
                        End If
                        If (sheetHasRowTitleNode) Then
                            appendProp(colobj, "editStyle", editStyle.DisplayNone)
                        End If

                    Next columnIndex
                Next rowIndex
            Next sheetIndex
        Catch xe As XmlException
            Throw xe
        End Try
    End Sub

    ''' <summary>
    ''' Exits early on an invisible book, leaving the four lists as they were. Otherwise the lists
    ''' are emptied and then rebuilt by calling AdrleOLjrP and XnLlwWOihd, in that order, on each
    ''' child element of moBkRoot.
    ''' </summary>
    Private Sub resetHiddenRowsCols()
        '畫面未載入時離開
        If Not moBookProp.Visible Then Exit Sub
        'Me只記錄標題隱藏部分行
        Me.m_oRowsHidden.Clear()
        Me.m_oRowsNotstd.Clear()
        Me.m_oRowsStd.Clear()
        Me.m_oColsHidden.Clear()

        Dim mloRNd As XmlElement
        For Each mloRNd In Me.moBkRoot.ChildNodes
            'Me只記錄標題隱藏部分行
            AdrleOLjrP(mloRNd)
            '隱藏非應執行之欄
            XnLlwWOihd(mloRNd)

        Next

    End Sub


    ''' <summary>
    ''' Order matters: row work on a visible book first, then the unkey hiding step, which runs even
    ''' on an invisible book, then the database update, then data display, filtering and the fill
    ''' check.
    ''' </summary>
    Private Sub afterOpenCase(ByVal openCaseTabs As String)
        Dim mloRNd As XmlElement
        Dim moPs As CLDBCommon.cESParams
        Dim msg As String
        Dim rowsAffect As Nullable(Of Integer)
        If moBookProp.Visible Then
            For Each mloRNd In Me.moBkRoot.ChildNodes
                'unRept這種要消失掉
                ASnlihpq11(mloRNd)
            Next
        End If


        ' handle unrept
        If Me.moBookProp.Visible Then
            'fix: 最後再執行以免行隱藏後 資料顯示拿到index location又不一樣
            setupUnreptCycleRow()
        End If

        '開案後再做一次根據unkey將隱藏的行隱藏,因為可能使用者剛輸入unkey,但畫面上不會出現資料,所以再隱藏一次
        du6ln8fQVQ()


        ' Unless the book is read-only, adds one to approvalCnt and clears status on the
        ' es_warInfo row whose warNo is moBookProp.kk; the warNo value is passed as a parameter.
        If Not moBookProp.IsReadOnly Then
            msg = "update es_warInfo set approvalCnt=approvalCnt+1, status='' where warNo=@warNo"
            moPs = New CLDBCommon.cESParams
            moPs.SetText(0, "warNo", moBookProp.kk, False, False, Nothing)
            Me.moDbAccessor.ExecSql(msg, moPs, Nothing, False, rowsAffect)
        End If

        ' A new book with a non-empty tab list shows only those tabs, with isOnOpenCase False; an
        ' existing book shows every tab with CallOnOpenCase True; a new book with an empty list
        ' shows no tab data.
        If moBookProp.IsNew AndAlso openCaseTabs.Length > 0 Then '依真正開案與否決定是否 show OnOpenCase(using come param)
            showOnOpenCase(openCaseTabs, False, False, False, False, False)
        ElseIf moBookProp.IsNew = False Then

            showDataOnOpenCase_(True, False, False, False)
        End If


        ' Runs for every case, visible or not.
        filterAllClAgt_(False) 'FIX: parity 要顯示 warInfo.status='Stop'

        ' The required-field check runs on moDvsAllRoot only when the book is visible.
        If Me.moBookProp.Visible Then
            'fix: 檢查所有tab的欄位必填
            chk8DvsGdsFill(moDvsAllRoot)

        End If

    End Sub

    Private Function isNeedFillAll() As Boolean
        Return chkNeedFillAll()
    End Function

    ''' <summary>
    ''' And binds tighter than Or, so this reads IsNew() Or ((WiId non-empty And isFirst &lt;&gt; 0)
    ''' And IsNewWi()). For example, IsNew false, WiId set, isFirst 1 and IsNewWi true gives True;
    ''' with IsNewWi false it gives False. Or and And do not short-circuit, so every operand is
    ''' evaluated.
    ''' </summary>
    Private Function chkNeedFillAll() As Boolean
        Dim needFill As Boolean

        ' 需要填入所有欄位值部分的邏輯
        needFill = (moBookProp.IsNew() Or ((moBookProp.WiId <> "") And (moBookProp.isFirst <> 0)) And moBookProp.IsNewWi())

        Return needFill
    End Function

    ''' <summary>
    ''' 開啟案件
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub showOnOpenCase(ByVal oCurNd_Xml As String, Optional ByVal isOnOpenCase As Boolean = True, Optional ByVal isRelayNote As Boolean = False, Optional ByVal isLoadedXml As Boolean = False, Optional ByVal isBeginSend As Boolean = False, Optional ByVal returnAtEndDataRowIf8888Only As Boolean = False)
        Dim tabItems() As String

        Dim oTab As xlTable
        Dim rngFormula As String

        Dim rngNames As String = ""
        '給勾稽用
        Dim tabIds As String = ""
        Dim formula As String = ""

        rngFormula = ""
        Dim idx As Integer
        Dim startRow As Integer

        ' oCurNd_Xml is a comma-separated list of "tabId:param" items, e.g. "A:x,B:y" processes
        ' tabs A and B. Each item needs a colon, because index (1) of its split is read.
        tabItems = Split(oCurNd_Xml, ",")
        For idx = 0 To UBound(tabItems)


            ' The part before the colon is the key for moTables; the part after it is both the
            ' display parameter and the rule text.
            oTab = Me.moTables.item(Split(tabItems(idx), ":")(0))

            Dim tabParam As String = Split(tabItems(idx), ":")(1)

            ' Dispatch order: List tabs always go to FglSueSPxP; any other tab goes to GNfl8rNu3e
            ' with the relay flag when isRelayNote is set; TrnHor and TrnVer tabs go to
            ' showTrnDtl; everything else goes to GNfl8rNu3e without the flag.
            If oTab.Style = CESEnum_TabStyle.List Then
                Me.FglSueSPxP(oTab, isOnOpenCase, tabParam, "", "", returnAtEndDataRowIf8888Only, False, False)

            ElseIf isRelayNote Then
                Me.GNfl8rNu3e(oTab, isOnOpenCase, tabParam, True, "", "", False, False, False)
            ElseIf oTab.Style = CESEnum_TabStyle.TrnHor Or oTab.Style = CESEnum_TabStyle.TrnVer Then
                ' startRow is reset to 1 for each tab because showTrnDtl advances it by the record
                ' count.
                startRow = 1
                Call Me.showTrnDtl(oTab, isOnOpenCase, tabParam, "", startRow, "", 0, "", False, False, False)
            Else
                Me.GNfl8rNu3e(oTab, isOnOpenCase, tabParam, False, "", "", False, False, False)
            End If

            ' Rules are skipped only when isLoadedXml and isBeginSend are both true.
            If Not isLoadedXml Or Not isBeginSend Then
                Call Rules.H3Hcx3yxHx(tabParam, oTab, Nothing, tabIds, formula, rngNames, rngFormula)
            End If
        Next

        ' The cross-check and range rules run once, after all tabs, using whatever the per-tab
        ' rule calls left in these strings; each runs only if its string is non-empty.
        If Not String.IsNullOrEmpty(tabIds) Then
            Me.DVISVp5SQ8(tabIds, formula, False, Nothing)
        End If
        If Not String.IsNullOrEmpty(rngNames) Then
            Me.A1rStFgRAH(rngNames, rngFormula, False, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' 開案只顯示有值資料,若無則顯示最後9999999
    ''' </summary>
    ''' <param name="CallOnOpenCase">只show OnOpenCase  from Func: beforeSendXmlFlow</param>
    ''' <remarks></remarks>
    Public Sub showDataOnOpenCase_(Optional ByVal CallOnOpenCase As Boolean = False, Optional ByVal callForShowAutoId As Boolean = False, Optional ByVal callForEncode As Boolean = False, Optional ByVal callForDecode As Boolean = False)

        Dim ruleText As String
        ' vbqljoxiBg runs before any tab is shown.
        Me.vbqljoxiBg()
        Dim TabCount As Integer = Me.moTables.Count
        Dim oTab As xlTable
        Dim formula, rngNames, tabIds, rngFormula As String
        formula = ""
        rngNames = ""
        tabIds = ""
        rngFormula = ""
        ruleText = ""
        ' moTables is read here with one-based indexes, 1 to Count.
        For I As Integer = 1 To TabCount
            '增加tabIds以取rule for 勾稽
            oTab = Me.moTables.item(I)
            ' Rule text for this tab comes from moTabRuleMap, unlike showOnOpenCase, where it
            ' comes from the tab list.
            If moTabRuleMap.ContainsKey("i_" & oTab.tabId) Then
                ruleText = moTabRuleMap("i_" & oTab.tabId).ToString
            End If
            ' Unlike showOnOpenCase, every style that is neither List nor Mul goes to showTrnDtl,
            ' Mul goes to GNfl8rNu3e, and no tab parameter is passed.
            If oTab.Style = CESEnum_TabStyle.List Then
                Call Me.FglSueSPxP(oTab, CallOnOpenCase, "", "", "", False, False, False)
            ElseIf oTab.Style <> CESEnum_TabStyle.Mul Then
                Call Me.showTrnDtl(oTab, CallOnOpenCase, "", "", 1, "", 0, "", False, False, False)
            Else
                Call Me.GNfl8rNu3e(oTab, CallOnOpenCase, "", False, "", "", False, False, False)
            End If
            If Not String.IsNullOrEmpty(ruleText) Then
                Call Rules.H3Hcx3yxHx(ruleText, oTab, Nothing, tabIds, formula, rngNames, rngFormula)
                ' Reset so that a tab with no map entry does not reuse the previous tab's rule
                ' text.
                ruleText = ""
            End If
        Next
        ' The cross-check rules and the range rules are applied here.
        If Not String.IsNullOrEmpty(tabIds) Then
            Me.DVISVp5SQ8(tabIds, formula, False, Nothing)
        End If
        If Not String.IsNullOrEmpty(rngNames) Then
            Me.A1rStFgRAH(rngNames, rngFormula, False, Nothing)
        End If
    End Sub

#End Region

#Region "顯示資料(已知表格型態為交易 依照l_dGfl指定)"
    ''' <summary>
    ''' The selected fields default to oTab.fldsList. When isProve is set, the version columns are
    ''' put in front of them: "h_prove_versionno,h_versionno" for single-record tabs and
    ''' "itemno,h_versionno" for Mul tabs. The command is "main" or "Dtl" unless selectCmd overrides
    ''' it. The returned recordset is owned by the caller, which showTrnDtl disposes with Using.
    ''' </summary>
    Private Function selectTrnDtl(ByRef oTab As xlTable, Optional ByVal fldsList As String = "", Optional ByVal isPrevVersion As Boolean = False, _
     Optional ByVal isProve As Boolean = False,
        Optional ByRef proveVersionNo As Integer = 0, Optional ByRef versionNo As Integer = 0, Optional ByVal selectCmd As String = "") As CLDBCommon.IESRecordset

        Dim moPs As CLDBCommon.cESParams, fdls As String, rs As CLDBCommon.IESRecordset, mySelectCmd As String
        '1021022 增加勾稽參數，SQL判斷要做勾稽，確認資料為最新
        moPs = New CLDBCommon.cESParams
        ' Parameter 0 is always warNo from moBookProp.kk; parameter 1 is added only for the
        ' previous-version query.
        moPs.SetText(0, "warNo", Me.moBookProp.kk, False, False, Nothing)
        If isPrevVersion Then
            '2011/3/3 
            moPs.SetInt(1, "@h_versionno", 1, False, Nothing)
        End If

        Dim iFld As Integer = oTab.fieldNum
        If Len(fldsList) = 0 Then
            fdls = oTab.fldsList
        Else
            fdls = fldsList
        End If
        If oTab.Style <> CESEnum_TabStyle.Mul Then
            '勾稽依每筆資料版本去抓，多筆沒有做所以只做一般型的
            If isProve Then
                fdls = "h_prove_versionno,h_versionno," & fdls
            End If
            mySelectCmd = "main"
        Else
            If isProve Then
                fdls = "itemno," & "h_versionno," & fdls
            End If
            mySelectCmd = "Dtl"
        End If
        ' showTrnDtl passes belowSheet here, so a non-empty belowSheet replaces "main" or "Dtl".
        If Len(selectCmd) > 0 Then
            mySelectCmd = selectCmd
        End If


        rs = Me.moDbAccessor.SelectTable(oTab.LocalName, fdls, moPs, mySelectCmd, Nothing, Nothing)
        '只有n對1找出其最高的版本號與所屬項次,如果要勾稽的話,最高的那筆會是空白,需要找下一筆資料作為參考依據

        If isProve And oTab.Style = CESEnum_TabStyle.Mul And Not rs.eof Then
            Dim sqlStr As String
            Dim rs2 As CLDBCommon.IESRecordset
            ' Rows are ordered so the highest version comes first.
            sqlStr = "select h_prove_versionno,h_versionno from " & oTab.LocalName & " Where warNo=@warNo" '主鍵的條件包括warNo amd 項次
            If isPrevVersion Then
                sqlStr += " and h_versionno<@h_versionno order by h_prove_versionno desc,h_versionno desc"
            Else
                sqlStr += " order by h_prove_versionno desc,h_versionno desc"
            End If
            rs2 = Me.moDbAccessor.ExecQuery(sqlStr, moPs, Nothing)
            ' Using disposes rs2 here, while rs stays open for the caller.
            Using rs2
                ' With no rows, proveVersionNo and versionNo keep the values the caller passed in.
                If Not rs2.eof Then
                    proveVersionNo = CInt(rs2.fields(0, 0)) 'versionno for 勾稽
                    versionNo = CInt(rs2.fields(1, 0)) 'versionno for 勾稽
                End If
            End Using
        End If
        selectTrnDtl = rs

    End Function

    ''' <summary>
    ''' 顯示資料(已知表格型態為交易 依照l_dGfl指定)
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub showTrnDtl(ByVal oTab As xlTable, Optional ByVal callOnOpenCase As Boolean = False, Optional ByVal fldsList As String = "", Optional ByVal filterText As String = "", Optional ByRef startRow As Integer = 1, Optional ByVal fldNms As String = "", Optional ByRef recCount As Integer = 0, Optional ByVal belowSheet As String = "", Optional ByVal preset As Boolean = False, Optional ByVal encode As Boolean = False, Optional ByVal isFormList As Boolean = False)
        'startRow: index of 標題

        Dim rs As CLDBCommon.IESRecordset, fldName, cellValue, fldsText As String, rowStart, recIdx As Integer, colStart, rowEnd As Integer, colEnd As Integer
        Dim fldIdx As Integer, tabStyle As CESEnum_TabStyle, fieldCount As Integer, extraRows As Integer
        Dim fld As xlField, rows As Array, fldNames() As String
        Dim sheetRows, rowCells As ArrayList, rowIdx, colIdx As Integer, isFldNm, isExpand As Boolean, baseType As CESEnum_BaseType
        Dim cell As Hashtable, dependFld As xlField, srcFld As xlField
        Dim mergeRng, fldRng, dependRng As xlRng
        Dim dependFldId As Integer, sheetIdx As Integer
        Dim insPos As Integer
        Dim tabNode As XmlElement
        Dim isMerged, isDataSet, hasDepend As Boolean
        Dim expandFlag As Integer
        Dim fldNm As String

        ' Selects the tab's records, grows or shrinks the sheet area to fit them, writes each
        ' field value into its cells, and then redoes merged-cell hiding; startRow is advanced on
        ' return so repeated calls stack records.
        rs = selectTrnDtl(oTab, fldsList, False, False, 0, 0, belowSheet)
        Using rs
            ' On an empty result, recCount and startRow are left as the caller passed them.
            If rs.eof Then Exit Sub
            recCount = rs.rowCount()
            fieldCount = rs.fieldCount
            tabStyle = oTab.Style

            ' MaxRn grows to the last record's position: startRow 1 with 3 records gives 3.
            If oTab.MaxRn < startRow + recCount - 1 Then
                oTab.MaxRn = startRow + recCount - 1
            End If

            ' Traced values on merged fields are cleared before new data is written.
            If Me.moBookProp.Visible Then
                For fldIdx = 0 To fieldCount - 1
                    fldName = rs.fieldName(fldIdx)

                    fld = oTab(fldName)

                    If Not fld Is Nothing Then
                        If fld.isMerge = True Then
                            mergeRng = fld.rng
                            'PROJ: PARITY20131208-02
                            Me.ClearTracedValues(mergeRng, tabStyle)
                            isMerged = True
                        End If
                    End If
                Next
            End If


            ' Counts positions needed beyond RecNum: startRow 1, 5 records and RecNum 3 give 2, so
            ' 2 rows are inserted, or 2 columns for TrnVer.
            extraRows = startRow + recCount - 1 - oTab.RecNum

            If extraRows > 0 Then

                insPos = CInt(IIf(tabStyle = CESEnum_TabStyle.TrnVer, oTab.rng.r2, oTab.rng.c2))

                ' For a subsheet that already has data, the insert point moves back by one.
                If startRow < oTab.RecNum And oTab.RecNum > 2 Then '當subsheet且已有資料存在
                    insPos = insPos - 1 '增行成功會刪除虛欄或虛列
                End If
                tabNode = CType(moTsNode.SelectSingleNode("table[@tabId='" & oTab.tabId & "']"), XmlElement)
                expandForm(CStr(IIf(tabStyle = CESEnum_TabStyle.TrnVer, "insertColumn", "insertrow")), extraRows, insPos, tabNode, True, False)
                '因為增行後不go to 正確的cell所以bookView會亂掉
            ElseIf (preset And extraRows < 0) Then
                Me.delRC(CStr(IIf(tabStyle = CESEnum_TabStyle.TrnVer, "delColumn", "delrow")), extraRows * -1, CInt(IIf(oTab.Style = CESEnum_TabStyle.TrnVer, oTab(1).rng.r2, oTab(1).rng.c2) + extraRows + 1), oTab(1), 0, 0, 0, True)

            End If

            '寫入tableData
            rows = rs.GetRows(0, 0, False) 'This array is dimensioned to contain a zero-based, two-dimensionsal array of values. The first subscript identifies the field; the second subscript identifies the individual record
            isDataSet = False

            ' SheetId is one-based and moArrV is zero-based.
            sheetIdx = oTab.SheetId - 1
            sheetRows = moArrV.Item(sheetIdx)

            For fldIdx = 0 To fieldCount - 1
                fldName = rs.fieldName(fldIdx)

                fld = oTab(fldName)
                If fld Is Nothing Then Continue For
                baseType = fld.BaseType
                If Len(fldNms) > 0 Then
                    isFldNm = inc.pubfunc.f_itemExists(fldName, fldNms, "fldNms")
                Else
                    isFldNm = False
                End If
                ' expandFlag is 1 only for a form list when the field is not named in fldNms; the
                ' conversion to Boolean makes 1 True.
                If Not isFormList OrElse isFldNm Then
                    expandFlag = 0
                Else
                    expandFlag = 1
                End If

                'IF 展開式
                isExpand = expandFlag

                ' This override comes after expandFlag is set, so it changes isFldNm but not
                ' isExpand.
                If fld.LocType <> 0 And Me.moConnInfo.loginType = CESEnum_LoginType.Log Then
                    isFldNm = True
                End If
                ' The field's range for these records is computed, and its bounds are then read
                ' into rowStart, colStart, rowEnd and colEnd for the loops below.
                fldRng = Me.NmelrBObnY(fld, tabStyle, recCount, startRow, 0, 1)
                recIdx = -1

                fldRng.k9VJFnKCl1(rowStart, colStart, rowEnd, colEnd, -1)
                ' TrnVer writes successive records down rows in one column; other styles write
                ' them across columns in one row. recIdx picks the record in rows(field, record).
                If oTab.Style = CESEnum_TabStyle.TrnVer Then
                    colIdx = colStart
                    For rowIdx = rowStart To rowEnd
                        rowCells = sheetRows.Item(rowIdx)
                        recIdx = recIdx + 1
                        cellValue = CStr(rows(fldIdx, recIdx))
                        'PROJ: PARITY20131203-(In out par=13) input multiple rows datas from xml example: revaluation_d
                        cell = rowCells.Item(colIdx)
                        ' Cells that already hold TmpVal or a formula are skipped, so they keep
                        ' their contents.
                        If Not cell.ContainsKey("TmpVal") AndAlso Not cell.ContainsKey("formula") Then
                            Me.ProcOneCell_(cell, cellValue, fld, callOnOpenCase, sheetIdx, rowIdx, colIdx, isFldNm, False, "", 0, False, False, False, False, True, isExpand)
                        End If
                    Next
                Else
                    rowIdx = rowStart
                    rowCells = sheetRows.Item(rowIdx)
                    For colIdx = colStart To colEnd
                        recIdx = recIdx + 1
                        cellValue = CStr(rows(fldIdx, recIdx))
                        cell = rowCells.Item(colIdx)
                        'insert each field, each corresponding cell from .rs.
                        If Not cell.ContainsKey("TmpVal") AndAlso Not cell.ContainsKey("formula") Then
                            Me.ProcOneCell_(cell, cellValue, fld, callOnOpenCase, sheetIdx, rowIdx, colIdx, isFldNm, False, "", 0, False, False, False, False, True, isExpand)
                        End If
                    Next
                End If
            Next
            ' The full field list of the tab is used below to find source fields that depend on
            ' each field.
            fldsText = oTab.fldsList
            fldNames = fldsText.Split(","c)
            '合併儲存格

            If Me.moBookProp.Visible Then '重新檢查是否屬於隱藏儲存格
                For fldIdx = 0 To fieldCount - 1
                    dependRng = Nothing : dependFld = Nothing : hasDepend = False : srcFld = Nothing
                    fldName = rs.fieldName(fldIdx)
                    fld = oTab(fldName)
                    '合併儲存格(若為合併儲存格則判斷該列是否隱藏，則把自己也隱藏）
                    If Not fld Is Nothing Then
                        If fld.isMerge Then
                            dependFldId = fld.mergeDependFld
                            If dependFldId <> 0 Then
                                ' The dependent field is looked up by the name "myFld_" plus its
                                ' id; id 0 means none.
                                dependFld = oTab("myFld_" & dependFldId)
                            End If
                            If Not dependFld Is Nothing Then
                                hasDepend = True
                                dependRng = Me.NmelrBObnY(dependFld, oTab.Style, recCount, startRow, 0, 1)
                            End If
                            mergeRng = fld.rng
                            Me.ClearValuesMergedIntoEmpty(mergeRng, tabStyle, hasDepend, dependRng)

                        End If

                        '處理合併複値儲存格,來源欄也要變色
                        For Each fldNm In fldNames
                            ' Any source field whose mergeDependFld equals this field's fldId has
                            ' its traced values cleared and is then styled against this field's
                            ' range.
                            srcFld = oTab(fldNm)
                            If srcFld.mergeDependFld = fld.fldId Then
                                '隱藏欄
                                Me.ClearTracedValues(srcFld.rng, tabStyle)
                                '變色顯示
                                Me.ClearValuesMergedIntoEmpty(srcFld.rng, tabStyle, True, fld.rng)
                            End If
                        Next
                    End If

                Next
            End If

        End Using

        ' Advances the caller's startRow past these records: 1 plus 3 records gives 4.
        startRow += recCount
    End Sub
#End Region

End Class
End Namespace
