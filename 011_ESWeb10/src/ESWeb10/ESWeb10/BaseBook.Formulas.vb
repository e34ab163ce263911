' Works out which spreadsheet cells of a book must be recalculated or refreshed, runs the
' calculation, and loads the book's tables and rules. The load-time collectors read XML roots for
' conditional formats, data validations, formulas and custom styles. They either mark cells
' through pushInHashTable with flag 8 or 16, or fill mhFormulaCells with keys from PubWeb.joinId
' and formula values from ESCalculator.getFormulaDeep. CalFormulas passes that collection to
' moCalculator.doCalculate, which updates mhResult, and then empties it, so every collector must
' run before it. The save-time routines write data-definition tables locally, generate automatic
' IDs through cESM, show them on their fields and may then recalculate. GetTables and GetESRules_
' build their objects once and reuse them on later calls.
Imports ESCal3
Imports ESCalCln10
Imports ESBasic
Imports ESBasic.Helper
Imports CodeEngine
Imports ESEXT30
Imports ESEXT30.CnnDBOpr
Imports ESBasic.CheckCondition
Imports ESBasic.Security
Imports Webdiyer
Imports System.Data.SqlClient

Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports ESCore3
Imports ESWeb10.ESWeb10.EXTClass
Namespace ESWeb10.ESWeb10
    Partial Public Class BaseBook

#Region "给客户端会话缓存使用"

#Region "Tables"
#End Region


#Region "与Rule、安全相关的"

#End Region

#End Region


#Region "加载时需执行的计算"
        ''' <summary>
        ''' Marks with flag 8 every cell whose display can change through a conditional format, in
        ''' two passes: the rule ranges themselves, then the cells reached through pc parameter
        ''' elements. Returns early when the conditional-format root is missing or has no children.
        ''' </summary>
        Private Sub getAutoChgByFmtCondition()
            If moFcsAllRoot Is Nothing Then
                Return
            End If
            If moFcsAllRoot.ChildNodes.Count = 0 Then
                Return
            End If

            Dim nodes As Xml.XmlNodeList
            Dim col, col1, col2, row, row1, row2 As Integer
            Dim fcs As Xml.XmlElement
            Dim rng As Xml.XmlElement
            Dim pc As Xml.XmlElement
            Dim sheetName As String
            '获取设置按条件标识的自动变化的动态单元格
            nodes = moFcsAllRoot.SelectNodes("fcs/rng[../fc]")
            ' Each selected rng belongs to a fcs that has at least one fc child; r1..c2 are
            ' inclusive bounds, so r1=2, r2=4, c1=1, c2=1 marks three cells.
            For Each fcs In nodes
                sheetName = fcs.Attributes("sh").Value
                row1 = fcs.GetAttribute("r1")
                col1 = fcs.GetAttribute("c1")
                row2 = fcs.GetAttribute("r2")
                col2 = fcs.GetAttribute("c2")
                For row = row1 To row2
                    For col = col1 To col2
                        pushInHashTable(sheetName, row, col, 8)
                    Next
                Next
            Next

            '获取单元格為輪換顯示時，值改變導致的联动单元格
            nodes = moFcsAllRoot.GetElementsByTagName("pc")
            For Each pc In nodes
                ' The rng read here is the one under the element three levels above the pc, so the
                ' pc must sit at exactly that depth.
                rng = pc.ParentNode.ParentNode.ParentNode.SelectSingleNode("rng") '这种方法有点难看
                sheetName = pc.Attributes("sh").Value
                ' When the rule range covers more than one cell, the parameter range is resolved
                ' separately for each covered cell, so a 2x1 rule can mark two different parameter
                ' ranges. A single-cell rule uses the pc's own bounds instead.
                If (CLng(rng.GetAttribute("r2")) > CLng(rng.GetAttribute("r1")) Or CLng(rng.GetAttribute("c2")) > CLng(rng.GetAttribute("c1"))) Then
                    row1 = rng.GetAttribute("r1")
                    col1 = rng.GetAttribute("c1")
                    row2 = rng.GetAttribute("r2")
                    col2 = rng.GetAttribute("c2")
                    For row = row1 To row2
                        For col = col1 To col2
                            Dim r1, r2, c1, c2 As Integer
                            ' getParamsRng returns, through r1, c1, r2 and c2, the block the
                            ' parameter refers to for this particular cell; every cell of that
                            ' block is then marked.
                            moCalculator.getParamsRng(rng, pc, row, col, r1, c1, r2, c2, False, False)
                            For rr As Integer = r1 To r2
                                For cc As Integer = c1 To c2
                                    pushInHashTable(sheetName, rr, cc, 8)
                                Next
                            Next
                        Next
                    Next
                Else
                    row1 = pc.GetAttribute("r1")
                    col1 = pc.GetAttribute("c1")
                    row2 = pc.GetAttribute("r2")
                    col2 = pc.GetAttribute("c2")
                    For row = row1 To row2
                        For col = col1 To col2
                            pushInHashTable(sheetName, row, col, 8)
                        Next
                    Next
                End If
            Next
        End Sub
        ''' <summary>
        ''' Marks with flag 16 the cells of list-type drop-downs, meaning only dv elements with t=1.
        ''' Returns early when the validation root is missing or empty.
        ''' </summary>
        Private Sub getAutoChgByDataValidation()
            If moDvsAllRoot Is Nothing Then
                Return
            End If
            If moDvsAllRoot.ChildNodes.Count = 0 Then
                Return
            End If

            Dim nodes As Xml.XmlNodeList
            Dim col, col1, col2, row, row1, row2 As Integer
            Dim dvs As Xml.XmlElement
            '获取设置按列表方式的下拉列表（不是按单元格规则设定的下拉列表）
            nodes = moDvsAllRoot.SelectNodes("dvs/rng[../dv/@t=1]")
            For Each dvs In nodes
                Dim sheetName As String = dvs.Attributes("sh").Value
                row1 = dvs.GetAttribute("r1")
                col1 = dvs.GetAttribute("c1")
                row2 = dvs.GetAttribute("r2")
                col2 = dvs.GetAttribute("c2")
                For row = row1 To row2
                    For col = col1 To col2
                        pushInHashTable(sheetName, row, col, 16)
                    Next
                Next
            Next
        End Sub
        ''' <summary>
        ''' Page-load entry point: collects the formula cells first, then calculates them only when
        ''' NeedCalFormulas is set.
        ''' </summary>
        Private Sub calFomulasOnPageLoad(Optional ByVal expandedForm As Boolean = False)
            '用此方法代替 getFomulaCellsOnPageLoad 避免数据量过大造成页面死机
            getFomulaCellsOnPageLoad()

            If Me.NeedCalFormulas Then
                CalFormulas()
            End If
        End Sub

        ''' <summary>
        ''' Re-collects formulas after rows (insertFlag "r") or columns (any other flag) change. The
        ''' affected band runs from insertIdx to insertIdx+lNum-1; for example insertIdx 5 with lNum
        ''' 3 gives 5..7. A count of zero or less does nothing.
        ''' </summary>
        Private Sub calFormulasOnExpened(ByVal isInsert As Boolean, ByVal insertFlag As String, ByVal insertIdx As Integer, _
            ByVal lNum As Integer, ByVal iSheetNo As Integer)
            If moFsRoot.ChildNodes.Count = 0 Then
                Return
            End If
            '行
            If lNum <= 0 Then
                Return
            End If

            GetNeedCalOnRng(insertFlag, iSheetNo, insertIdx, insertIdx + lNum - 1)

            Dim nodes As Xml.XmlNodeList
            Dim node As Xml.XmlElement
            Dim regex As String
            Dim r1, c1, r2, c2 As Long

            ' When isInsert is False, the band is crossed with the sheet's stored RngPrams extents
            ' on the other axis. getProp defaults to 0, so the positive check skips this step when
            ' those extents are not stored.
            If isInsert = False Then
                If insertFlag = "r" Then
                    r1 = insertIdx
                    r2 = insertIdx + lNum - 1

                    ' SheetInfo is indexed by iSheetNo-1 because sheet numbers are 1-based.
                    c1 = CLng(PubWeb.getProp(SheetInfo(iSheetNo - 1), "RngPramsC1", 0))
                    c2 = CLng(PubWeb.getProp(SheetInfo(iSheetNo - 1), "RngPramsC2", 0))
                Else
                    r1 = CLng(PubWeb.getProp(SheetInfo(iSheetNo - 1), "RngPramsR1", 0))
                    r2 = CLng(PubWeb.getProp(SheetInfo(iSheetNo - 1), "RngPramsR2", 0))
                    c1 = insertIdx
                    c2 = insertIdx + lNum - 1
                End If

                If r1 > 0 AndAlso r2 > 0 AndAlso c1 > 0 AndAlso c2 > 0 Then
                    GetNeedCalParamOnRng(iSheetNo, r1, c1, r2, c2)
                End If
            End If

            ' Formulas whose text contains ROW() or COLUMN() depend on their position, so all of
            ' their cells are collected again, filled or not (onlyCalBlank False). The chosen text
            ' is embedded in the XPath contains() test.
            regex = IIf(insertFlag = "r", "ROW()", "COLUMN()")
            nodes = moFsRoot.SelectNodes("fm/rcs/rc[../../txt[contains(text(),'" & regex & "')]]")
            For Each node In nodes
                GetNeedCalOnRCNode(node, False)
            Next

            If Me.NeedCalFormulas Then
                CalFormulas()
            End If
        End Sub
        ''' <summary>
        ''' Fills mhFormulaCells at page load. Cells already present are never added twice, because
        ''' Add would fail on a duplicate key.
        ''' </summary>
        Private Sub getFomulaCellsOnPageLoad()
            Dim node As Xml.XmlElement
            Dim nodes As Xml.XmlNodeList
            Dim row, col As Integer
            Dim fmNode As Xml.XmlElement
            Dim cellId As String
            '获取需计算的公式单元格，并保存在 mhFormulaCells:key为单元格置串（"sheetIdx,row,col"),Flag=0（已计算，无须再计算)/1（未计算，需计算)

            If moFsRoot Is Nothing Then
                Return
            End If
            If moFsRoot.ChildNodes.Count = 0 Then
                Return
            End If
            ' calAllFormulas_ chooses the strategy. In full mode, only formula ranges without pc
            ' children are collected, and dependents come from cells that hold a value. Otherwise
            ' every formula range is collected.
            Dim bNeedGetAll As Boolean = calAllFormulas_()

            '自定义样式中的公式
            nodes = moCsRoot.SelectNodes("cssh/c[@fs=1 and not(@inf)]")
            ' Custom-style cells flagged fs=1 that have no inf attribute; the parent cssh element
            ' supplies the sheet index through its i attribute.
            For Each node In nodes
                Dim cPNode As Xml.XmlElement = node.ParentNode
                Dim sheetIdx As Integer = CType(cPNode.GetAttribute("i"), Integer)
                row = CType(node.GetAttribute("r1"), Integer)
                col = CType(node.GetAttribute("c1"), Integer)
                cellId = PubWeb.joinId(sheetIdx, row, col)
                If mhFormulaCells.ContainsKey(cellId) Then
                    Continue For
                End If
                ' The XPath compares the attributes numerically to find a formula range that
                ' contains the cell; only the first match is used, and a cell with no covering
                ' range is not added.
                fmNode = moFsRoot.SelectSingleNode("fm/rcs/rc[@sh='" & sheetIdx.ToString & "' and  @r1<=" & row.ToString & " and @r2>=" & row.ToString & " and @c1<=" & col.ToString & " and @c2>=" & col.ToString & "]")
                If Not fmNode Is Nothing Then
                    mhFormulaCells.Add(cellId, ESCalculator.getFormulaDeep(row, col, fmNode))
                End If

                ' In full mode, dependents are gathered later from the value-bearing cells, so
                ' they are skipped here.
                If bNeedGetAll Then
                    Continue For
                End If
                moCalculator.getNeedCalCellsByParam(sheetIdx, row, col, mhFormulaCells)
            Next

            If bNeedGetAll Then
                nodes = moFsRoot.SelectNodes("fm/rcs/rc[count(pc)=0]")
                For Each node In nodes
                    GetNeedCalOnRCNode(node, True)
                Next

                ' Only cells whose stored value is neither empty nor "0" are used as starting
                ' points for dependent formulas.
                nodes = moCsRoot.SelectNodes("cssh/c[./val[@v!='' and @v!='0']]")
                For Each node In nodes
                    Dim cPNode As Xml.XmlElement = node.ParentNode
                    Dim sheetIdx As Integer = CType(cPNode.GetAttribute("i"), Integer)
                    row = CType(node.GetAttribute("r1"), Integer)
                    col = CType(node.GetAttribute("c1"), Integer)

                    moCalculator.getNeedCalCellsByParam(sheetIdx, row, col, mhFormulaCells)
                Next
            Else
                ' Without full mode, every formula range is collected, but only for cells that are
                ' still blank.
                nodes = moFsRoot.SelectNodes("fm/rcs/rc")
                For Each node In nodes
                    GetNeedCalOnRCNode(node, True)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Adds each cell of one formula range to mhFormulaCells along with the cells that depend
        ''' on it. With onlyCalBlank True, a cell is added only when its current value "v" in moArrV
        ''' is empty.
        ''' </summary>
        Public Sub GetNeedCalOnRCNode(ByVal oRcNode As Xml.XmlElement, Optional ByVal onlyCalBlank As Boolean = True)
            Dim vLines, vLine As ArrayList
            Dim sheetNo, col1, col2, row, row1, row2 As Integer
            Dim coors As String

            With oRcNode
                sheetNo = CType(.GetAttribute("sh"), Integer)
                row1 = CType(.GetAttribute("r1"), Integer)
                col1 = CType(.GetAttribute("c1"), Integer)
                row2 = CType(.GetAttribute("r2"), Integer)
                col2 = CType(.GetAttribute("c2"), Integer)
                ' moArrV is indexed by sheetNo-1, but its row lists are indexed by the row number
                ' itself, so they must hold an entry at index row2.
                vLines = CType(moArrV(sheetNo - 1), ArrayList)
                For row = row1 To row2
                    If onlyCalBlank = True Then
                        ' The row is fetched only when values are checked; with onlyCalBlank
                        ' False, vLine and oHsh stay Nothing, and the OrElse below never reads
                        ' them.
                        vLine = CType(vLines(row), ArrayList)
                    End If
                    For col = col1 To col2
                        coors = PubWeb.joinId(sheetNo, row, col)
                        If mhFormulaCells.ContainsKey(coors) Then
                            Continue For
                        End If
                        Dim oHsh As Hashtable = Nothing
                        If onlyCalBlank = True Then
                            oHsh = CType(vLine(col), Hashtable)
                        End If
                        If onlyCalBlank = False OrElse oHsh("v") = "" Then

                            mhFormulaCells.Add(coors, ESCalculator.getFormulaDeep(row, col, oRcNode)) '加上
                            moCalculator.getNeedCalCellsByParam(sheetNo, row, col, mhFormulaCells)
                        End If
                    Next
                Next
            End With
        End Sub
        ''' <summary>
        ''' Collects only the dependents of each cell in the rectangle; cells already queued are
        ''' skipped, and the cells themselves are not added.
        ''' </summary>
        Private Sub GetNeedCalParamOnRng(ByVal iSheetNo As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
            Dim row, col As Integer
            Dim strId As String

            For row = r1 To r2
                For col = c1 To c2
                    strId = PubWeb.joinId(iSheetNo, row, col)
                    If mhFormulaCells.ContainsKey(strId) Then
                        Continue For
                    End If

                    moCalculator.getNeedCalCellsByParam(iSheetNo, row, col, mhFormulaCells)
                Next
            Next
        End Sub
        ''' <summary>
        ''' Queues every formula cell of sheet iSheetNo whose range overlaps the band rng1..rng2 on
        ''' the chosen axis, together with its dependents.
        ''' </summary>
        Private Sub GetNeedCalOnRng(ByVal flag As String, ByVal iSheetNo As Integer, ByVal rng1 As Integer, ByVal rng2 As Integer)
            Dim nodes As Xml.XmlNodeList
            Dim node As Xml.XmlElement
            Dim col1, col2, row1, row2, row, col As Integer
            Dim strId As String

            Dim ax As String = IIf(flag = "r", "r", "c")
            ' Overlap test: the range starts at or before rng2 and either ends at or after rng1,
            ' or has no end attribute and starts inside the band.
            nodes = moFsRoot.SelectNodes("fm/rcs/rc[@sh='" & iSheetNo.ToString & "' and  @" & ax & "1<=" & rng2.ToString & " and (@" & ax & "2>=" & rng1.ToString & " or (not(@" & ax & "2) and @" & ax & "1>=" & rng1.ToString & "))]")
            If nodes.Count = 0 Then
                Return
            End If
            For Each node In nodes
                row1 = CType(node.GetAttribute("r1"), Integer)
                col1 = CType(node.GetAttribute("c1"), Integer)

                ' A range without r2 or c2 is treated as a single row or column.
                row2 = CType(IIf(node.HasAttribute("r2"), node.GetAttribute("r2"), row1), Integer)
                col2 = CType(IIf(node.HasAttribute("c2"), node.GetAttribute("c2"), col1), Integer)

                ' Clipping to the band, for example r1=3, r2=10 with band 5..7, yields rows 5..7,
                ' while the columns keep their full span.
                If flag = "r" Then
                    row1 = Math.Max(row1, rng1)
                    row2 = Math.Min(row2, rng2)
                Else
                    col1 = Math.Max(col1, rng1)
                    col2 = Math.Min(col2, rng2)
                End If
                For row = row1 To row2
                    For col = col1 To col2

                        strId = PubWeb.joinId(iSheetNo, row, col)
                        If mhFormulaCells.ContainsKey(strId) Then
                            Continue For
                        End If
                        mhFormulaCells.Add(strId, ESCalculator.getFormulaDeep(row, col, node))
                        moCalculator.getNeedCalCellsByParam(iSheetNo, row, col, mhFormulaCells)

                    Next
                Next
            Next
        End Sub
        ''' <summary>
        ''' Runs the calculator over the queued cells and writes into mhResult. Clearing afterwards
        ''' makes the next collection start from an empty set.
        ''' </summary>
        Public Sub CalFormulas()
            '计算需计算的公式单元格，并更新 mhResult
            If mhFormulaCells.Count = 0 Then
                Return
            End If
            moCalculator.doCalculate(mhFormulaCells, mhResult)
            mhFormulaCells.Clear()
        End Sub
#End Region
#Region "On Save"
        ''' <summary>
        ''' Before a save, generates the automatic IDs of the fields listed in
        ''' fldIdsHasAutoIdBeforeSave, shows them, recalculates when needed and returns ArrVResult
        ''' through resArrV. Does nothing for a read-only book or an empty field list.
        ''' </summary>
        Public Sub CalFormulasOnAutoIdsBeforeSave(ByRef resArrV As ArrayList)
            If Me.BookProp.IsReadOnly Then
                Return
            End If
            ' Must run before m_oFillProp's field list is read.
            Case_FillPropFromLocal1_()
            If String.IsNullOrEmpty(m_oFillProp.fldIdsHasAutoIdBeforeSave) Then
                Return
            End If

            Dim fcells As New Dictionary(Of String, Integer)
            moCalculator.getNeedCalCellsByFlds(m_oFillProp.fldIdsHasAutoIdBeforeSave, fcells)
            ' The field list is comma-separated; IDs that GetFld cannot resolve are skipped.
            Dim fIds() As String = Split(m_oFillProp.fldIdsHasAutoIdBeforeSave, ",")
            '创建自动编号
            For i As Integer = 0 To UBound(fIds)
                Dim fld As xlField = m_oTabs.GetFld(fIds(i))
                If Not fld Is Nothing Then
                    Dim tb As xlTable = fld.Parent
                    ' Only tables in the ShowInDataDef style are written to the local database
                    ' before CreAutoIdBeforeSave runs.
                    If tb.Style = CESEnum_TabStyle.ShowInDataDef Then
                        xl_2_localDb_1(tb, "")
                    End If
                End If
            Next

            Dim sIDs As String = ""
            Dim oESM As New cESM()
            oESM.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            ' A failed ID generation is raised as an error carrying cESM's own number and
            ' description.
            If oESM.CreAutoIdBeforeSave(thisBook.kk, thisBook.RtId, thisBook.wftId, thisBook.RcId, thisBook.WiId, sIDs, "", 0) = False Then
                Err.Raise(oESM.ErrNumber, , oESM.ErrDescription)
                Return
            End If
            ' When no IDs come back, nothing is shown or recalculated and resArrV stays as passed
            ' in.
            If String.IsNullOrEmpty(sIDs) Then
                Return
            End If
            showDataOnFlds(sIDs, False, True, True, False, False)
            If Me.NeedCalFormulas = True Then
                CalFormulas()
            End If
            resArrV = Me.ArrVResult
        End Sub
        ''' <summary>
        ''' Same ID generation and display as CalFormulasOnAutoIdsBeforeSave, but without
        ''' recalculating or returning values.
        ''' </summary>
        Public Sub ApplyRulesOnAutoIdsBeforeSave()
            If Me.BookProp.IsReadOnly Then
                Return
            End If
            Case_FillPropFromLocal1_()
            If String.IsNullOrEmpty(m_oFillProp.fldIdsHasAutoIdBeforeSave) Then
                Return
            End If

            Dim fIds() As String = Split(m_oFillProp.fldIdsHasAutoIdBeforeSave, ",")
            '创建自动编号
            For i As Integer = 0 To UBound(fIds)
                Dim fld As xlField = m_oTabs.GetFld(fIds(i))
                If Not fld Is Nothing Then
                    Dim tb As xlTable = fld.Parent
                    If tb.Style = CESEnum_TabStyle.ShowInDataDef Then
                        xl_2_localDb_1(tb, "")
                    End If
                End If
            Next

            Dim sIDs As String = ""
            Dim oESM As New cESM()
            oESM.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            If oESM.CreAutoIdBeforeSave(thisBook.kk, thisBook.RtId, thisBook.wftId, thisBook.RcId, thisBook.WiId, sIDs, "", 0) = False Then
                Err.Raise(oESM.ErrNumber, , oESM.ErrDescription)
                Return
            End If
            If String.IsNullOrEmpty(sIDs) Then
                Return
            End If
            showDataOnFlds(sIDs, False, True, True, False, False)
        End Sub
#End Region

#Region "GetTables()"
        ''' <summary>
        ''' Builds the xlTables once from the local table definitions. Later calls only re-run
        ''' AdjustXlDtRngFromXml.
        ''' </summary>
        Private Sub GetTables()
            If Me.m_oESTabs IsNot Nothing Then
                AdjustXlDtRngFromXml()
                Return
            End If

            Me.m_oESTabs = New ESRtTables
            Dim oRepo As New ESRtTableRepo
            oRepo.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            m_oESTabs = oRepo.GetAll_Local(thisBook.RtId, DBHelper.CreateDba2Local(thisConn.localDBKey, ""), CESEnum_TabStyle.NotSet, False)

            Me.m_oTabs = New xlTables
            Dim oTable As ESRtTable
            Dim oTables As ESRtTables = Me.m_oESTabs, iCount As Integer = oTables.Count, i As Integer, j As Integer
            Dim tag As String = ""
            ' The list of authorised fields is loaded only the first time and then reused.
            If m_sFldsHasAuth Is Nothing Then
                m_sFldsHasAuth = case_FillPropFromLocal_(thisBook.RtId, thisBook.wftId, tag)
            End If
            Dim flds As String = m_sFldsHasAuth
            Dim nodeIds() As String

            For i = 0 To iCount - 1
                oTable = oTables.Item(i)
                ' Tables in the ShowInMultiPageNode style become three xlTables, for node ids 1, 2
                ' and 0; every other style becomes one table with node id -1.
                If oTable.Style <> CESEnum_TabStyle.ShowInMultiPageNode Then
                    Dim oxlTable As New xlTable
                    initTables_1Tab_(oxlTable, oTable, flds, -1, tag)
                    m_oTabs.Add(oxlTable)
                Else
                    nodeIds = Split("1,2,0", ",")
                    For j = 0 To UBound(nodeIds)
                        Dim oxlTable As New xlTable
                        initTables_1Tab_(oxlTable, oTable, flds, _
                                CInt(nodeIds(j)), tag)
                        m_oTabs.Add(oxlTable)
                    Next
                End If
            Next
            ' The rule, auto-ID and encode triggers are set only after every table has been added.
            Rule_setFldPropTriggerRule()
            SetFldPropTriggerAutoId(flds)
            SetFldPropTriggerEncode(flds)

            AdjustXlDtRngFromXml()

        End Sub
#End Region

#Region "GetESRules_()"
        ''' <summary>
        ''' Loads two rule sets once: new-case rules into m_oRuleQrys and insert-detail rules for
        ''' the ChgCol operation into m_oRuleInsDetails. A non-Nothing m_oRuleQrys skips the whole
        ''' load.
        ''' </summary>
        Private Sub GetESRules_()
            If m_oRuleQrys IsNot Nothing Then
                Return
            End If
            Dim oFilter As New CESType_FilterRule
            '1)实体规则
            oFilter.rtIds = thisBook.RtId
            oFilter.RuleType = CType(Enum_RuleType.eRuleNewCase, String)
            ' The workflow filter is applied only when wftId is positive; otherwise the rules are
            ' filtered by the book's RtId alone.
            If thisBook.wftId > 0 Then
                oFilter.wftId = thisBook.wftId
            End If
            Me.m_oRuleQrys = SimpleQry.GetRuleQrys(oFilter, False, thisConn.m_stateForEsCore3, thisConn.localDBKey)
            '2)插入规则
            oFilter = New CESType_FilterRule
            oFilter.rtIds = thisBook.RtId
            oFilter.RuleType = CType(Enum_RuleType.eRuleInsDetail, String)
            oFilter.Op = CType(CESEnum_OpType.ChgCol, String)
            If thisBook.wftId > 0 Then
                oFilter.wftId = thisBook.wftId
            End If
            m_oRuleInsDetails = SimpleQry.GetRuleInsDetails(oFilter, thisConn.m_stateForEsCore3)

        End Sub

#End Region


    End Class

End Namespace
