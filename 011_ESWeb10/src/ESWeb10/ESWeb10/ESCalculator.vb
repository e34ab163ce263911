' Evaluates spreadsheet-style formulas, conditional formats and data-validation rules stored in an
' XML template against an in-memory grid of cell hashtables, and reports changed cells through an
' IPushResult sink. The constructor caches the template's formula (fs), type (ts),
' format-condition (fcsall), validation (dvsall) and options nodes, and every later lookup is an
' XPath query over them. The getNeedCalCells* methods fill the same Dictionary of cell key to
' depth that doCalculate consumes. doCalculate evaluates those cells in ascending depth and writes
' each result back into the grid before a later cell reads it. Format conditions and validations
' follow a collect-then-apply pattern: getFmtConditionByParam and getDataValidationByParam gather
' the affected nodes, and appFmtCondition and appDataValidation evaluate them. Each formula
' becomes plain text by replacing its parameter tokens with literal cell values, and that text
' goes to a Calculator.
Imports System.Xml
Imports ESCal3
Imports ESWeb10.Excel

Namespace ESWeb10.ESWeb10
    Partial Public Class ESCalculator
        ''' <summary>
        ''' Formatter that Calculate uses to turn a computed value into display text, keyed by the
        ''' cell's "fid" entry.
        ''' </summary>
        Private moFormat As ESFormat
        ''' <summary>
        ''' Second formatter, used only in calFormatConditions after a condition evaluates to True.
        ''' Its Boolean result decides whether the cell's txt is replaced and pushed.
        ''' </summary>
        Private moIfFormat As ESFormat
        ''' <summary>
        ''' Value grid indexed as moArrV(sheet - 1)(row)(column). Each entry is a Hashtable with
        ''' keys such as v, txt, fid, css, s, mc and mr. Formula parameters read from it, and
        ''' Calculate and calFormatConditions write back into it.
        ''' </summary>
        Private moArrV As ArrayList
        Private moTpRoot As System.Xml.XmlElement             '模板文件的根节点
        ''' <summary>
        ''' The WebContent/fs node. In its fm/rcs/rc nodes, rc holds a formula's result range and
        ''' its pc children hold parameter ranges; the formula text sits in the fm's txt1 child.
        ''' cellHasFormula and getNeedCalCellsByParam return early when this node has no children.
        ''' </summary>
        Private moFsRoot As System.Xml.XmlElement
        ''' <summary>
        ''' The ts node. Its t/f children assign a base type "bt" and an id "i" to each rectangle of
        ''' cells, and isString and Calculate read them to decide how a cell value is written into
        ''' formula text.
        ''' </summary>
        Private moTsRoot As System.Xml.XmlElement
        ''' <summary>
        ''' The WebContent/fcsall node, kept for format-condition lookups. Each fcs child pairs an
        ''' rng (applied range) with fc conditions whose fm formulas carry pc parameter ranges.
        ''' </summary>
        Private moFcsAllRoot As System.Xml.XmlElement
        ''' <summary>
        ''' Used by appDataValidation when the caller passes no dvsall node.
        ''' </summary>
        Private moDvsAllRoot As System.Xml.XmlElement         'dvs
        Private moOptions As XmlElement
        ''' <summary>
        ''' True only when the workbook option view/window DisplayZeros reads exactly "False".
        ''' Calculate then blanks the display text of numeric zero results while keeping v.
        ''' </summary>
        Private m_bDontDisplayZeros As Boolean
        ''' <summary>
        ''' Indexed by zero-based sheet. Each item's "isHide" entry stops doCalculate from pushing
        ''' results for that sheet.
        ''' </summary>
        Private m_oSheetInfo As ArrayList
        ''' <summary>
        ''' Result sink. doCalculate, calFormatConditions and calDataValidation push through it or
        ''' its helpers. It is left Nothing when the constructor receives Nothing.
        ''' </summary>
        Friend m_oPushResult As IPushResult
        ''' <summary>
        ''' Created on first use and then reused by Calculate and calFormatConditions_calformula.
        ''' calDataValidation_calformula creates its own instance per call instead.
        ''' </summary>
        Private moCal As Calculator

        Public Sub New(ByRef tpRoot As XmlElement, ByRef arrV As ArrayList, ByRef oESFormat As ESFormat, ByRef oIfESFormat As ESFormat, sheetInfo As ArrayList, ByVal pushResult As IPushResult)
            moArrV = arrV
            moFormat = oESFormat
            moIfFormat = oIfESFormat
            moTpRoot = tpRoot
            ' Each SelectSingleNode returns Nothing when the path is absent. Methods that query
            ' the corresponding field assume the node exists.
            moFsRoot = tpRoot.SelectSingleNode("WebContent/fs")
            moTsRoot = tpRoot.SelectSingleNode("ts")
            moFcsAllRoot = tpRoot.SelectSingleNode("WebContent/fcsall")
            moDvsAllRoot = tpRoot.SelectSingleNode("WebContent/dvsall")
            moOptions = tpRoot.SelectSingleNode("WebContent/options")
            ' The comparison is against the literal string "False", so any other value, including
            ' an empty one, keeps zeros visible.
            m_bDontDisplayZeros = PubWeb.GetWorkBookOptions(moOptions, "view/window", "DisplayZeros") = "False"
            Me.m_oSheetInfo = sheetInfo
            ' Only a non-null sink is stored. Code paths that push results call m_oPushResult
            ' without checking it.
            If pushResult IsNot Nothing Then Me.m_oPushResult = pushResult
        End Sub

        '公式计算
        Public Sub doCalculate(ByVal hCells As Dictionary(Of String, Integer), ByRef arrResult As Hashtable)
            ' No dirty cells means nothing to evaluate or push.
            If hCells.Count = 0 Then
                Return
            End If
            Dim lngDeep As Integer
            ' Two parallel arrays: depths in ShAndCells and cell keys in ParamKeys, filled in the
            ' dictionary's enumeration order.
            Dim ShAndCells(hCells.Count - 1) As Integer
            Dim ParamKeys(hCells.Count - 1) As String
            Dim i As Integer
            Dim oEnumerator As IEnumerator = hCells.GetEnumerator

            i = 0
            Dim oItem As Object

            While (oEnumerator.MoveNext)
                oItem = oEnumerator.Current
                ShAndCells(i) = oItem.value
                ParamKeys(i) = oItem.key
                i += 1
            End While
            ' Array.Sort(keys, items) orders the depth array and moves each cell key with its
            ' depth. For {A:3, B:1, C:2} the evaluation order becomes B, C, A, so lower-depth
            ' cells are written into moArrV before deeper cells read them. The relative order of
            ' equal depths is not defined, because Array.Sort is unstable.
            Array.Sort(ShAndCells, ParamKeys)
            Dim paramKey As String
            Dim item As IEnumerator = ParamKeys.GetEnumerator
            Dim lngR, lngC, lngSh As Integer
            Dim txt As String = ""
            Dim sRC As String = ""
            Dim vChanged As Boolean
            While item.MoveNext
                paramKey = item.Current
                ' The key is split back into a one-based sheet, a row and a column. The sheet
                ' reaches Calculate's String parameter through implicit conversion.
                parseId(paramKey, lngSh, lngR, lngC)
                ' lngDeep is passed as Calculate's fId argument. After the call it holds the "i"
                ' id of the cell's ts/f node, or 0 when there is none, and that id is what PushV
                ' receives.
                Call Calculate(lngSh, lngR, lngC, sRC, txt, Nothing, lngDeep, vChanged)
                ' A result is pushed only when the value or text changed, the caller supplied a
                ' result table, and the sheet is not hidden. m_oSheetInfo is zero-based, hence
                ' lngSh - 1.
                If vChanged AndAlso arrResult IsNot Nothing AndAlso Not Me.m_oSheetInfo(lngSh - 1).Item("isHide") Then Me.m_oPushResult.PushV(arrResult, lngSh - 1, lngR, lngC, sRC, txt, lngDeep)
            End While
        End Sub

        'Param: fcsAllNode:FormatConditions节点
        '       hResult:收集结果的哈希表
        '       sh,r,c:本单元格坐标
        Public Sub getFmtConditionByParam(ByVal fcsAllNode As XmlElement, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByRef hResult As Hashtable)
            ' The key-to-node map is first-writer-wins throughout this method. A cell already
            ' present in hResult keeps its earlier fcs node.
            Dim oFcsRoot As XmlElement = fcsAllNode
            Dim oFcNode, oRngNode, oFcsNode As XmlElement
            Dim oFcsNodes As XmlNodeList
            Dim lngCurR, lngCurC As Integer
            Dim lngRngSh, lngRngR1, lngRngC1, lngRngR2, lngRngC2 As Integer

            Dim strId As String

            ' First pass: fcs nodes holding a type-1 fc whose sibling rng covers the edited cell.
            ' Every match is stored under the same cell key, so only the first one found is kept.
            oFcsNodes = oFcsRoot.SelectNodes("fcs[fc[@type=1 and ../rng/@sh=" & sh & " and ../rng/@r1<=" & r & " and ../rng/@r2>=" & r & " and ../rng/@c1<=" & c & " and ../rng/@c2>=" & c & "]]")
            For Each oFcsNode3 As XmlElement In oFcsNodes
                strId = joinId(sh, r, c)
                If Not hResult.ContainsKey(strId) Then
                    hResult.Add(strId, oFcsNode3)
                End If
            Next

            ' Second pass: finds format-condition formulas whose parameter ranges (pc) reference
            ' the edited cell. The three alternatives match the plain range, the range stretched
            ' down to r2_n, or the range stretched right to c2_n. Example: pc r1=1, r2=2, r2_n=7
            ' matches r=5 through the second alternative.
            Dim sPath As String = "fcs/fc/fm/pc[@sh='" & sh & "' and ("
            sPath &= "(@r1<=" & r.ToString & " and @r2>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & ")"
            sPath &= " or (@r1<=" & r.ToString & " and @r2_n>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & ")"
            sPath &= " or (@r1<=" & r.ToString & " and @r2>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2_n>=" & c.ToString & ")"
            sPath &= ")]"
            oFcsNodes = fcsAllNode.SelectNodes(sPath)
            For Each oFcNode In oFcsNodes
                ' The path pc → fm → fc → fcs climbs to the condition block, whose rng gives the
                ' cells the condition is applied to.
                oFcsNode = oFcNode.ParentNode.ParentNode.ParentNode
                oRngNode = oFcsNode.SelectSingleNode("rng")
                ' For a multi-cell rng, getResultRng narrows it to the rows and columns whose
                ' sliding parameter window includes the edited cell. Each of those cells is then
                ' keyed to this fcs.
                If CLng(oRngNode.GetAttribute("r2")) > CLng(oRngNode.GetAttribute("r1")) Or CLng(oRngNode.GetAttribute("c2")) > CLng(oRngNode.GetAttribute("c1")) Then
                    lngRngSh = oRngNode.GetAttribute("sh")
                    getResultRng(oFcNode, oRngNode, r, c, lngRngR1, lngRngC1, lngRngR2, lngRngC2)
                    For lngCurR = lngRngR1 To lngRngR2
                        For lngCurC = lngRngC1 To lngRngC2
                            strId = joinId(lngRngSh, lngCurR, lngCurC)
                            If Not hResult.ContainsKey(strId) Then hResult.Add(strId, oFcsNode)
                        Next
                    Next
                Else
                    ' A single-cell rng needs no narrowing, so its top-left cell is the only
                    ' target.
                    strId = joinId(CInt(oRngNode.GetAttribute("sh")), CLng(oRngNode.GetAttribute("r1")), CLng(oRngNode.GetAttribute("c1")))
                    If Not hResult.ContainsKey(strId) Then hResult.Add(strId, oFcsNode)
                End If
            Next
        End Sub

        Public Sub getNeedCalCellsByFlds(ByVal fldIds As String, ByRef hFormulaCells As Dictionary(Of String, Integer))
            Dim lngR, lngC As Integer
            Dim lngShAim, lngR1Aim, lngC1Aim, lngR2Aim, lngC2Aim As Integer
            Dim tNodes As XmlNodeList
            Dim tNode As XmlElement
            ' The ids are wrapped in commas so that contains() matches whole ids only. With fldIds
            ' "3,12" the haystack is ",3,12,", which contains ",12," but not ",1,".
            tNodes = Me.moTsRoot.SelectNodes("t/f[contains('," & fldIds & ",',concat(',',@i,','))]")
            For Each tNode In tNodes
                lngShAim = tNode.GetAttribute("sh")
                lngR1Aim = tNode.GetAttribute("r1")
                lngC1Aim = tNode.GetAttribute("c1")
                lngR2Aim = tNode.GetAttribute("r2")
                lngC2Aim = tNode.GetAttribute("c2")
                ' Every cell in the matched type rectangle is treated as edited, and the
                ' dependents of each cell are gathered.
                For lngR = lngR1Aim To lngR2Aim
                    For lngC = lngC1Aim To lngC2Aim
                        getNeedCalCellsByParam(lngShAim, lngR, lngC, hFormulaCells)
                    Next
                Next
            Next
        End Sub

        Public Sub getNeedCalCellsByArrParam(ByRef arrParam As ArrayList, ByRef hFormulaCells As Dictionary(Of String, Integer))
            Dim lngSh, lngR, lngC As Integer
            Dim htPara As Hashtable
            For Each htPara In arrParam
                ' The "t" entry is a zero-based sheet index. Formula nodes use one-based sheets,
                ' hence the +1.
                lngSh = htPara.Item("t") + 1
                lngR = htPara.Item("r")
                lngC = htPara.Item("c")
                getNeedCalCellsByParam(lngSh, lngR, lngC, hFormulaCells)
            Next
        End Sub

        Public Sub getNeedCalCellsByParam(ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByRef hFormulaCells As Dictionary(Of String, Integer))
            ' An empty fs node means the workbook has no formulas, so there are no dependents.
            If Me.moFsRoot.ChildNodes.Count = 0 Then
                Exit Sub
            End If
            Dim oFcsRoot As XmlElement = Me.moFsRoot
            Dim lngCurR, lngCurC As Integer
            Dim lngRngSh, lngRngR1, lngRngC1, lngRngR2, lngRngC2 As Integer

            Dim strPath As String = ""

            ' The same three matching alternatives as getFmtConditionByParam: plain parameter
            ' range, range stretched to r2_n, or range stretched to c2_n. This finds every formula
            ' that reads the cell.
            strPath = "fm/rcs/rc/pc[@sh='" & CStr(sh) & "' and ("

            strPath &= "(@r1<=" & r.ToString & " and @r2>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & ")"
            strPath &= " or (@r1<=" & r.ToString & " and @r2_n>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & ")"
            strPath &= " or (@r1<=" & r.ToString & " and @r2>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2_n>=" & c.ToString & ")"
            strPath &= ")]"

            Dim oFormulasNodes As XmlNodeList
            oFormulasNodes = oFcsRoot.SelectNodes(strPath)
            Dim oRcNode, oRccNode As System.Xml.XmlElement
            Dim strRCK As String
            For Each oRcNode In oFormulasNodes
                ' The parent rc is the formula's result range, that is, the cells that must be
                ' recalculated.
                oRccNode = oRcNode.ParentNode
                lngRngSh = oRccNode.GetAttribute("sh")
                ' A missing r2 or c2 counts as 0. An rc without an end coordinate therefore takes
                ' the single-cell branch.
                If CLng(IIf(oRccNode.HasAttribute("r2"), oRccNode.GetAttribute("r2"), 0)) > CLng(oRccNode.GetAttribute("r1")) Or CLng(IIf(oRccNode.HasAttribute("c2"), oRccNode.GetAttribute("c2"), 0)) > CLng(oRccNode.GetAttribute("c1")) Then
                    ' Narrows a filled range to the result cells whose own parameter window
                    ' includes (r, c), so unrelated rows of a filled-down formula are not
                    ' recalculated.
                    getResultRng(oRcNode, oRccNode, r, c, lngRngR1, lngRngC1, lngRngR2, lngRngC2)
                    For lngCurR = lngRngR1 To lngRngR2
                        For lngCurC = lngRngC1 To lngRngC2
                            strRCK = joinId(lngRngSh, lngCurR, lngCurC)
                            ' The ContainsKey check comes before the recursion. It removes
                            ' duplicates and ends the walk on circular references; without it, a
                            ' cycle would recurse without bound.
                            If Not hFormulaCells.ContainsKey(strRCK) Then
                                ' The stored value is the evaluation depth that doCalculate later
                                ' sorts by.
                                hFormulaCells.Add(strRCK, getFormulaDeep(lngCurR, lngCurC, oRccNode))
                                ' Recursing from the new cell collects, transitively, the formulas
                                ' that depend on it.
                                getNeedCalCellsByParam(lngRngSh, lngCurR, lngCurC, hFormulaCells)
                            End If
                        Next
                    Next
                Else
                    ' Single-cell result range: the key is its top-left cell.
                    lngRngR1 = oRccNode.GetAttribute("r1")
                    lngRngC1 = oRccNode.GetAttribute("c1")
                    strRCK = joinId(lngRngSh, lngRngR1, lngRngC1)
                    If Not hFormulaCells.ContainsKey(strRCK) Then
                        hFormulaCells.Add(strRCK, getFormulaDeep(lngRngR1, lngRngC1, oRccNode))
                        getNeedCalCellsByParam(lngRngSh, lngRngR1, lngRngC1, hFormulaCells)
                    End If
                End If
            Next
        End Sub

        Public Function cellHasFormula(ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer) As Boolean
            If moFsRoot.ChildNodes.Count = 0 Then
                Return False
            End If
            Dim strPath As String = ""
            ' Only result ranges (rc) are tested, not parameter ranges. The method returns True
            ' when any formula writes to the cell.
            strPath = "fm/rcs/rc[@sh='" & CStr(sh) & "' and "
            strPath &= "(@r1<=" & r.ToString & " and @r2>=" & r.ToString & " and"
            strPath &= "@c1<=" & c.ToString & " and @c2>=" & c.ToString & ""
            strPath &= ")]"
            Dim oRcsNodes As XmlNodeList = moFsRoot.SelectNodes(strPath)
            If oRcsNodes.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Function


        '获取公式的结果范围
        Public Sub getResultRng(ByVal pcNode As XmlElement, ByVal rcNode As XmlElement, ByVal r As Integer, ByVal c As Integer, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer)
            Dim i As Integer
            ' The full result range is the default. The row and column blocks below narrow it only
            ' when the parameter range slides as the formula is filled.
            r1 = rcNode.GetAttribute("r1")
            r2 = rcNode.GetAttribute("r2")
            c1 = rcNode.GetAttribute("c1")
            c2 = rcNode.GetAttribute("c2")

            '行范围
            Dim oRIdxFrom As Integer
            Dim oRIdxTo As Integer
            ' The row narrowing applies only when the result spans several rows, the pc has an
            ' r1_n end, and both the start and end of the parameter window move (r1 < r1_n and r2
            ' < r2_n).
            If CLng(IIf(rcNode.HasAttribute("r2"), rcNode.GetAttribute("r2"), 0)) > CLng(rcNode.GetAttribute("r1")) AndAlso _
                pcNode.Attributes.GetNamedItem("r1_n") IsNot Nothing AndAlso _
            (CLng(pcNode.GetAttribute("r1")) < CLng(pcNode.GetAttribute("r1_n")) And CLng(IIf(pcNode.HasAttribute("r2"), pcNode.GetAttribute("r2"), 0)) < CLng(pcNode.GetAttribute("r2_n"))) Then
                oRIdxFrom = -1
                oRIdxTo = -1
                ' Scans each fill offset i and records the first and last offsets whose window
                ' [pc.r1+i, pc.r2+i] contains r. Example: pc r1=1, r2=2, r1_n=6, rc rows 5..10,
                ' r=3. Offsets 1 and 2 match, so the result rows become 6..7.
                For i = 0 To (pcNode.GetAttribute("r1_n") - pcNode.GetAttribute("r1"))
                    If pcNode.GetAttribute("r1") + i <= r And r <= (IIf(pcNode.HasAttribute("r2"), pcNode.GetAttribute("r2"), 0) + i) Then
                        If oRIdxFrom = -1 Then
                            oRIdxFrom = i
                        End If
                    Else
                        If Not oRIdxFrom = -1 Then
                            oRIdxTo = i - 1
                            Exit For
                        End If
                    End If
                Next
                ' If the scan reached its end without leaving the matching run, the For variable
                ' is one past the last offset, so i - 1 is the last matching offset.
                If Not oRIdxFrom = -1 And oRIdxTo = -1 Then
                    oRIdxTo = i - 1
                End If
                ' When no offset matches, both bounds fall back to 0, which leaves only the first
                ' result row.
                If oRIdxFrom = -1 Then
                    oRIdxFrom = 0
                End If
                If oRIdxTo = -1 Then
                    oRIdxTo = 0
                End If
                ' Offsets are relative to the result range's first row.
                r1 = rcNode.GetAttribute("r1") + oRIdxFrom
                r2 = rcNode.GetAttribute("r1") + oRIdxTo
            End If
            '列范围
            Dim oCIdxFrom As Integer
            Dim oCIdxTo As Integer
            ' The same sliding-window narrowing as for rows, using c1_n/c2_n and the column of the
            ' edited cell.
            If CLng(rcNode.GetAttribute("c2")) > CLng(rcNode.GetAttribute("c1")) AndAlso _
                pcNode.Attributes.GetNamedItem("c1_n") IsNot Nothing AndAlso _
            (CLng(pcNode.GetAttribute("c1")) < CLng(pcNode.GetAttribute("c1_n")) And CLng(pcNode.GetAttribute("c2")) < CLng(pcNode.GetAttribute("c2_n"))) Then
                oCIdxFrom = -1
                oCIdxTo = -1
                ' Column scan with the same first-offset and last-offset logic as the row scan
                ' above.
                For i = 0 To (pcNode.GetAttribute("c1_n") - pcNode.GetAttribute("c1"))
                    If pcNode.GetAttribute("c1") + i <= c And c <= (pcNode.GetAttribute("c2") + i) Then
                        If oCIdxFrom = -1 Then
                            oCIdxFrom = i
                        End If
                    Else
                        If Not oCIdxFrom = -1 Then
                            oCIdxTo = i - 1
                            Exit For
                        End If
                    End If
                Next
                If Not oCIdxFrom = -1 And oCIdxTo = -1 Then
                    oCIdxTo = i - 1
                End If
                If oCIdxFrom = -1 Then
                    oCIdxFrom = 0
                End If
                If oCIdxTo = -1 Then
                    oCIdxTo = 0
                End If
                c1 = rcNode.GetAttribute("c1") + oCIdxFrom
                c2 = rcNode.GetAttribute("c1") + oCIdxTo
            End If
            ' The clamps guarantee that callers looping from r1 to r2 and from c1 to c2 visit at
            ' least one cell.
            If r2 < r1 Then r2 = r1
            If c2 < c1 Then c2 = c1
        End Sub

        '获取公式参数的范围(r1, c1, r2, c2)
        Public Sub getParamsRng(ByVal rcNode As XmlElement, ByVal pcNode As XmlElement, ByVal r As Integer, ByVal c As Integer, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer, Optional ByRef formulaIsMergedR As Boolean = False, Optional ByRef formulaIsMergedC As Boolean = False)
            '行范围
            Dim customPas As Boolean = False
            ' Starts from the parameter's literal range. Shifting happens below only for the ends
            ' that move when the formula is filled.
            r1 = IIf(pcNode.GetAttribute("r1"), pcNode.GetAttribute("r1"), 0)
            c1 = IIf(pcNode.GetAttribute("c1"), pcNode.GetAttribute("c1"), 0)
            r2 = IIf(pcNode.HasAttribute("r2"), pcNode.GetAttribute("r2"), 0)
            c2 = IIf(pcNode.GetAttribute("c2"), pcNode.GetAttribute("c2"), 0)
            ' Each moving end (r1 < r1_n, or r2 < r2_n) is offset by the result row's distance
            ' from rc.r1. Example: rc.r1=5, pc r1=1, r2=2, both moving, r=7: the range becomes
            ' rows 3..4. An end equal to its _n value stays fixed.
            If CLng(IIf(rcNode.HasAttribute("r2"), rcNode.GetAttribute("r2"), 0)) > CLng(rcNode.GetAttribute("r1")) AndAlso _
                pcNode.Attributes.GetNamedItem("r1_n") IsNot Nothing Then
                If CLng(pcNode.GetAttribute("r1")) < CLng(pcNode.GetAttribute("r1_n")) Then
                    r1 = pcNode.GetAttribute("r1") + r - rcNode.GetAttribute("r1")
                    formulaIsMergedR = True
                End If
                ' The flag tells callers the rows were shifted, so they can range-check the
                ' shifted rows against the grid.
                If CLng(IIf(pcNode.HasAttribute("r2"), pcNode.GetAttribute("r2"), 0)) < CLng(pcNode.GetAttribute("r2_n")) Then
                    r2 = (IIf(pcNode.HasAttribute("r2"), pcNode.GetAttribute("r2"), 0) + r) - rcNode.GetAttribute("r1")
                    formulaIsMergedR = True
                End If
            End If
            '列范围
            If CLng(rcNode.GetAttribute("c2")) > CLng(rcNode.GetAttribute("c1")) AndAlso _
                pcNode.Attributes.GetNamedItem("c1_n") IsNot Nothing Then
                ' Same as the row logic, driven by the result column's offset from rc.c1.
                ' formulaIsMergedC reports a shift.
                If CLng(pcNode.GetAttribute("c1")) < CLng(pcNode.GetAttribute("c1_n")) Then
                    c1 = pcNode.GetAttribute("c1") + c - rcNode.GetAttribute("c1")
                    formulaIsMergedC = True
                End If
                If CLng(pcNode.GetAttribute("c2")) < CLng(pcNode.GetAttribute("c2_n")) Then
                    c2 = pcNode.GetAttribute("c2") + c - rcNode.GetAttribute("c1")
                    formulaIsMergedC = True
                End If
            End If
            ' The clamps keep r1..r2 and c1..c2 non-empty even when only one end shifted past the
            ' other.
            If r2 < r1 Then r2 = r1
            If c2 < c1 Then c2 = c1
        End Sub

        Public Shared Function getFormulaDeep(ByVal r As Integer, ByVal c As Integer, ByVal rcNode As XmlElement) As Integer
            Dim lngDeep As Integer
            ' Depth = the rc's deep attribute (0 if absent) plus the offset from the range start
            ' times "step". Example: deep=4, step=2, result rows 5..10, r=8 gives 4 + 3×2 = 10.
            ' Without a step attribute, every cell in the range shares the base depth.
            lngDeep = IIf(rcNode.HasAttribute("deep"), rcNode.GetAttribute("deep"), 0)
            Dim rS As Integer = 0
            If CLng(IIf(rcNode.HasAttribute("r2"), rcNode.GetAttribute("r2"), 0)) > CLng(rcNode.GetAttribute("r1")) Then
                If Not (rcNode.Attributes.GetNamedItem("step") Is Nothing) Then
                    rS = rcNode.GetAttribute("step")
                Else
                    rS = 0
                End If
                lngDeep += (r - rcNode.GetAttribute("r1")) * rS
            End If
            ' Column fills use the same step attribute. A range spanning both rows and columns
            ' adds both offsets.
            If CLng(IIf(rcNode.HasAttribute("c2"), rcNode.GetAttribute("c2"), 0)) > CLng(rcNode.GetAttribute("c1")) Then
                If Not (rcNode.Attributes.GetNamedItem("step") Is Nothing) Then
                    rS = rcNode.GetAttribute("step")
                Else
                    rS = 0
                End If
                lngDeep += (c - rcNode.GetAttribute("c1")) * rS
            End If
            Return lngDeep
        End Function

        Private Sub Calculate(ByVal Sheet As String, ByVal r As Integer, ByVal c As Integer, ByRef v As String, ByRef txt As String, Optional ByVal rm As System.Resources.ResourceManager = Nothing, Optional ByRef fId As Integer = 0, Optional ByRef vChanged As Boolean = True)
            Dim arrR As ArrayList
            Dim arrC As ArrayList
            Dim vv As Hashtable
            Dim pR1, pR2, pC1, pC2 As Integer
            Dim lngMaxR, lngMaxC As Integer
            Dim strTxt1 As String
            Dim lngCurR As Integer
            Dim lngCurC As Integer
            Dim strCurParam As String
            Dim strR2 As String
            Dim blnIsDateTime As Boolean
            Dim blnCheckStr As Boolean
            Dim lngStrType As Integer = 0 '0:非文本;1:普通文本；2：不需要加双引号的文本；3：日期
            Dim oRccNode, oPasNode, oPcNode, oPaNode As XmlElement
            Dim vCurChanged As Boolean
            Dim strRV As String
            Dim strResultValue As String
            Dim lngTId As Integer, typeCurChanged As Boolean
            Dim oSheetNode As XmlElement
            fId = 0
            Dim bt As Integer = 0
            oSheetNode = Me.moTsRoot
            ' The ts/f node covering the cell supplies bt, the base type passed to the Calculator,
            ' and fId, its "i" id, which is returned to the caller.
            Dim oCurFNode As XmlElement = oSheetNode.SelectSingleNode("t/f[@sh='" & Sheet & "' and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]")
            If oCurFNode IsNot Nothing Then
                bt = oCurFNode.GetAttribute("bt")
                fId = CInt(oCurFNode.GetAttribute("i"))
            End If
            Dim oFsRoot As XmlElement = Me.moFsRoot
            Dim strPath As String = ""

            ' Finds the formula whose result range covers this cell. The first match in document
            ' order is used.
            strPath = "fm/rcs/rc[@sh='" & Sheet.ToString & "' and @r1<=" & r.ToString & " and @r2>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & "]"

            ' A cell with no formula gets empty v and txt. vChanged is left as passed in.
            oRccNode = oFsRoot.SelectSingleNode(strPath)
            If oRccNode Is Nothing Then
                v = ""
                txt = ""
                Exit Sub
            End If

            ' rc → rcs → fm. The formula text is fm's txt1 child, and its parameter tokens are
            ' listed under the fm's pas node.
            strTxt1 = oRccNode.ParentNode.ParentNode.SelectSingleNode("txt1").InnerText

            oPasNode = oRccNode.ParentNode.ParentNode.SelectSingleNode("pas")

            ' Each pa gives a token (its text), the source sheet ("sh", one-based) and an id "i"
            ' that links it to the pc range stored on this rc.
            For Each oPaNode In oPasNode.ChildNodes
                strCurParam = oPaNode.InnerText
                lngTId = oPaNode.GetAttribute("sh")
                oPcNode = oRccNode.SelectSingleNode("pc[@i=" & oPaNode.GetAttribute("i") & "]")
                typeCurChanged = False
                vCurChanged = False
                ' The two flags report whether the row or column range was shifted for this result
                ' cell.
                getParamsRng(oRccNode, oPcNode, r, c, pR1, pC1, pR2, pC2, typeCurChanged, vCurChanged)
                ' A parameter with sheet 0 is skipped, so its token stays in the formula text
                ' unchanged.
                If lngTId <> 0 Then
                    arrR = moArrV(lngTId - 1)
                    ' If a shifted row range runs past the sheet's last row, the unshifted pc
                    ' range is used instead.
                    If typeCurChanged Then
                        lngMaxR = arrR.Count - 1
                        If pR1 > lngMaxR Or pR2 > lngMaxR Then
                            pR1 = oPcNode.GetAttribute("r1")
                            pR2 = oPcNode.GetAttribute("r2")
                        End If
                    End If
                    ' The column bound is checked against the row pR1, so it relies on pR1 already
                    ' being valid.
                    If vCurChanged Then
                        lngMaxC = arrR(pR1).Count - 1
                        If pC1 > lngMaxC Or pC2 > lngMaxC Then
                            pC1 = oPcNode.GetAttribute("c1")
                            pC2 = oPcNode.GetAttribute("c2")
                        End If
                    End If
                    ' strR2 collects the parameter's cell values as a comma-separated literal
                    ' list, for example "1,2,(-3)".
                    strR2 = ""
                    For lngCurR = pR1 To pR2
                        arrC = arrR(lngCurR)
                        For lngCurC = pC1 To pC2
                            vv = arrC(lngCurC)
                            strRV = vv("v")
                            blnIsDateTime = False
                            blnCheckStr = False
                            ' The cell's base type decides how its value is written into the
                            ' formula text. See the branches below.
                            lngStrType = isString(lngTId, lngCurR, lngCurC, Me.moTsRoot)
                            '起初lngStrType只是用到了1，0两种，现在又加上2,3是为了解决公式的参数中出现了时间会给公式添加双引号的问题
                            If lngStrType = 7 Then
                                ' For type 7, the displayed txt is used instead of the raw value
                                ' and is always quoted.
                                strRV = vv("txt")
                                blnCheckStr = True
                            ElseIf lngStrType = 1 Then '1:普通文本,但是计算的时候当成0处理
                                ' Type 1 numbers are normalised through CDbl, and negatives are
                                ' parenthesised so the sign survives in the expression: "-3.50"
                                ' becomes "(-3.5)". Non-numeric, non-empty text becomes 0.
                                If IsNumeric(strRV) Then
                                    strRV = CDbl(strRV).ToString
                                    If CDbl(strRV) < 0 Then
                                        strRV = "(" & strRV & ")"
                                    End If
                                ElseIf Not strRV = "" Then
                                    strRV = 0
                                End If
                                ' An empty type-1 value becomes 0 only when the formula itself
                                ' contains "token=0", so a test for zero can still succeed on a
                                ' blank cell.
                                If InStr(strTxt1, strCurParam & "=0") > 0 AndAlso strRV = "" Then '处理其他数据单元格含有空单元格的情况，如果其他参数单元格的值为null则取为0，否则无计算结果
                                    strRV = 0
                                End If
                                ' Conversely, when the formula contains token="", a 0 is written
                                ' as an empty string literal so the blank test matches.
                                If InStr(strTxt1, strCurParam & "=""""") > 0 Then
                                    If strRV = "0" Then
                                        strRV = """"""
                                    End If
                                End If
                            ElseIf lngStrType = 0 Then
                                ' Type 0 values first lose one pair of enclosing parentheses:
                                ' "(-5)" becomes "-5", which the numeric step then writes back as
                                ' "(-5)". Dates are wrapped in #…#, and other non-empty text is
                                ' quoted.
                                If strRV IsNot Nothing AndAlso strRV.Length > 2 AndAlso strRV.Substring(0, 1) = "(" AndAlso strRV.Substring(strRV.Length - 1, 1) = ")" Then
                                    strRV = strRV.Substring(1, strRV.Length() - 2)
                                End If
                                If IsNumeric(strRV) Then
                                    strRV = CDbl(strRV).ToString
                                    If CDbl(strRV) < 0 Then
                                        strRV = "(" & strRV & ")"
                                    End If
                                ElseIf IsDate(strRV) Then
                                    strRV = "#" & strRV & "#"
                                ElseIf Not strRV = "" Then
                                    strRV = """" & strRV & """"
                                End If
                            Else '时间和文本
                                ' Other types: a date parse is treated as a date when the type is
                                ' 3 or the string has at least 8 characters. Shorter date-like
                                ' strings and any other non-empty text become quoted strings.
                                If IsDate(strRV) Then
                                    If lngStrType = 3 Then '时间
                                        blnIsDateTime = True
                                    ElseIf strRV.Length >= 8 Then
                                        blnIsDateTime = True
                                    Else
                                        blnCheckStr = True
                                    End If
                                ElseIf Not strRV = "" Then
                                    blnCheckStr = True
                                End If
                            End If
                            ' The flags chosen above decide the final wrapping. Quoted text is
                            ' first passed through instead(…, 2).
                            If blnIsDateTime Then
                                strRV = "#" & strRV & "#"
                            ElseIf blnCheckStr Then
                                strRV = """" & instead(strRV, 2) & """"
                            End If
                            ' For type 3, cells whose mc or mr entry is nonzero are left out of
                            ' the list. This follows the rule that only the first cell of a merged
                            ' block takes part in the calculation.
                            If Not (lngStrType = 3 And (vv("mc") Or vv("mr")) > 0) Then '合并过的单元格只取第一格参与计算(日期型)
                                strR2 &= "," & strRV
                            End If
                        Next
                    Next
                    ' Removes the leading comma added by the first append.
                    If Not strR2 = "" Then strR2 = strR2.Substring(1)
                    ' ROW(token) and COLUMN(token) are replaced with the pc's r1 and c1 before the
                    ' bare token is replaced. Done the other way round, the token inside them
                    ' would already have become a value list.
                    strTxt1 = Replace(strTxt1, "ROW(" & strCurParam & ")", """" & oPcNode.GetAttribute("r1") & """")
                    strTxt1 = Replace(strTxt1, "COLUMN(" & strCurParam & ")", """" & oPcNode.GetAttribute("c1") & """")
                    strTxt1 = Replace(strTxt1, "row(" & strCurParam & ")", """" & oPcNode.GetAttribute("r1") & """")
                    strTxt1 = Replace(strTxt1, "column(" & strCurParam & ")", """" & oPcNode.GetAttribute("c1") & """")
                    ' Every occurrence of the token is replaced with the literal list.
                    strTxt1 = Replace(strTxt1, strCurParam, strR2)
                End If
            Next

            If moCal Is Nothing Then
                moCal = New Calculator
            End If

            '把应用到本单元格的ROW()和COLUMN()函数换成其所在的行和列
            strTxt1 = Replace(strTxt1, "ROW()", """" & r & """")
            ' ROW() and COLUMN() without an argument refer to the cell being calculated, so they
            ' receive its own row and column as quoted text.
            strTxt1 = Replace(strTxt1, "COLUMN()", """" & c & """")
            strTxt1 = Replace(strTxt1, "row()", """" & r & """")
            strTxt1 = Replace(strTxt1, "column()", """" & c & """")

            If strTxt1 IsNot Nothing Then
                ' Percent signs become division by 100: "50%" becomes "50/100".
                strTxt1 = System.Text.RegularExpressions.Regex.Replace(strTxt1, "%", "/100")
            End If

            ' The formula text is evaluated with the cell's base type from the ts node.
            strResultValue = moCal.Calculate(strTxt1, bt, False)

            ' The raw result is passed through clearDblMarks in "cal" mode before it is stored and
            ' compared.
            v = clearDblMarks(strResultValue, "cal")
            'format
            Dim oCurVv As Hashtable
            ' The cell's own hashtable in the grid. Its v and txt are compared and then
            ' overwritten below.
            oCurVv = moArrV(Sheet - 1)(r)(c)


            ' The display text comes from the cell's fid style. getProp supplies "" when the cell
            ' has no fid.
            moFormat.getValByStyle(getProp(oCurVv, "fid", ""), v, txt)
            ' When zeros are hidden, a numeric zero keeps v = "0" but shows an empty txt.
            If Me.m_bDontDisplayZeros AndAlso IsNumeric(v) AndAlso CDbl(v) = 0 Then txt = ""

            ' The cell counts as changed when either the value or the display text differs from
            ' what the grid held.
            vChanged = Not (CStr(oCurVv.Item("v")) = v AndAlso CStr(oCurVv.Item("txt")) = txt)

            ' Writing back before returning is what lets deeper cells in doCalculate's sorted
            ' order read this result.
            oCurVv.Item("v") = v
            oCurVv.Item("txt") = txt
        End Sub

        'param: tsNode:ts节点
        Public Function isString(ByVal index As Integer, ByVal r As Integer, ByVal c As Integer, ByVal tsNode As XmlElement) As Integer
            ' Returns the bt of the ts/f node covering the cell, or 0 when there is no ts node or
            ' no covering node. Callers compare the result with 0, 1, 3 and 7.
            If tsNode Is Nothing Then
                Return 0
            End If
            Dim oSheetNode As XmlElement = tsNode
            Dim CurFNode As XmlElement = oSheetNode.SelectSingleNode("t/f[@sh=" & index & " and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]")
            If CurFNode IsNot Nothing Then
                Return CurFNode.GetAttribute("bt")
            Else
                Return 0
            End If
        End Function

        '条件格式
        Public Sub appFmtCondition(ByVal hCellAppFmtCondition As Hashtable, Optional ByRef arrResult As Hashtable = Nothing)
            Dim oItemRcKey As Object
            Dim CurR, CurC, lngSheet As Integer
            ' Each entry maps a cell key to the fcs node chosen for it. The sheet parsed from the
            ' key is not used, because calFormatConditions takes the sheet from the fcs rng.
            Dim oRcKeyEnum As IEnumerator = hCellAppFmtCondition.GetEnumerator
            Dim oFcsNode As XmlElement '格式条件所在的Fcs节点

            While (oRcKeyEnum.MoveNext)
                oItemRcKey = oRcKeyEnum.Current
                Dim strKey As String = oItemRcKey.key
                parseId(strKey, lngSheet, CurR, CurC)
                oFcsNode = oItemRcKey.value
                Call calFormatConditions(oFcsNode, arrResult, CurR, CurC)
            End While
        End Sub

        '计算条件格式
        Friend Sub calFormatConditions(ByVal oFcsNode As XmlElement, Optional ByRef arrResult As Hashtable = Nothing, Optional ByVal thisR As Integer = 0, Optional ByVal thisC As Integer = 0)
            Dim oConditionValuelt As Object
            Dim arrR As ArrayList
            Dim arrC As ArrayList
            Dim bIsCondition As Object = Nothing '是否符合条件
            Dim CurR, CurC, R1, C1, R2, C2 As Integer
            Dim oValue As Hashtable
            Dim oFcNode As XmlElement
            Dim iSheetIndex As Integer '当前sheet索引
            Dim strDisplayText As String = String.Empty
            ' The rng gives the sheet, the target cells and the base style "xl" that applies when
            ' no condition matches.
            Dim oRngNode As XmlElement = oFcsNode.SelectSingleNode("rng")
            Dim strCellCssStyle As String
            Dim oConditionValue, oConditionValueGt As Object
            Dim lngFId As Integer
            Dim oFcNodes As XmlNodeList
            Dim oCurFNode As XmlElement
            With oRngNode
                iSheetIndex = .GetAttribute("sh") - 1 '所应用的工作表的index

                strCellCssStyle = CStr(.GetAttribute("xl"))

                ' A positive thisR limits evaluation to that single cell. Otherwise the whole rng
                ' is evaluated.
                If thisR > 0 Then
                    R1 = thisR
                    R2 = thisR
                    C1 = thisC
                    C2 = thisC
                Else
                    R1 = .GetAttribute("r1")
                    C1 = .GetAttribute("c1")
                    R2 = R1
                    C2 = C1
                    ' A missing r2 or c2 is written back into the XML as r1 or c1, so the shared
                    ' template node is changed by this call.
                    If .Attributes.GetNamedItem("r2") IsNot Nothing Then
                        R2 = .GetAttribute("r2")
                    Else
                        .SetAttribute("r2", R2)
                    End If
                    If .Attributes.GetNamedItem("c2") IsNot Nothing Then
                        C2 = .GetAttribute("c2")
                    Else
                        .SetAttribute("c2", C2)
                    End If
                End If
            End With
            arrR = moArrV(iSheetIndex)
            For CurR = R1 To R2
                arrC = arrR(CurR)
                For CurC = C1 To C2
                    oValue = arrC(CurC)
                    ' Cells whose "s" entry is -3 or lower are skipped entirely: their style and
                    ' text are left untouched.
                    If CInt(oValue("s")) > -3 Then
                        ' The base style is reset per cell, so a style matched for an earlier cell
                        ' does not carry over.
                        strCellCssStyle = oRngNode.GetAttribute("xl")
                        lngFId = 0
                        ' The covering ts/f node's bt, not its id, is stored in lngFId and drives
                        ' the value coercion below.
                        oCurFNode = moTsRoot.SelectSingleNode("t/f[@sh='" & (iSheetIndex + 1) & "' and @r1<=" & CurR & " and @r2>=" & CurR & " and @c1<=" & CurC & " and @c2>=" & CurC & "]")
                        If oCurFNode IsNot Nothing Then
                            lngFId = CInt(oCurFNode.GetAttribute("bt"))
                        End If
                        ' Conditions are evaluated in document order. The first one that matches
                        ' jumps straight to Implement_Style, so earlier fc nodes take precedence.
                        oFcNodes = oFcsNode.SelectNodes("fc")
                        For Each oFcNode In oFcNodes
                            If Not oFcNode.GetAttribute("type") = String.Empty Then
                                ' Type 1 compares the cell's value with one or two formula
                                ' results, using the operator code in "op".
                                If CDbl(oFcNode.GetAttribute("type")) = 1 Then '格式条件

                                    ' Dates are converted for base type 3. For base type 1,
                                    ' anything non-numeric becomes 0, so blank cells compare as
                                    ' zero.
                                    oConditionValue = oValue("v") '格式条件-表达式值

                                    If lngFId = 3 And IsDate(oConditionValue) Then
                                        oConditionValue = CDate(oConditionValue)
                                    End If

                                    If lngFId = 1 Then
                                        If IsNumeric(oConditionValue) Then
                                            oConditionValue = CDbl(oConditionValue)
                                        Else
                                            oConditionValue = 0
                                        End If
                                    End If

                                    Dim oFcOpNode As Integer
                                    ' An empty op counts as 0, which none of the Case branches
                                    ' below handles, so such a condition never matches.
                                    oFcOpNode = IIf(oFcNode.GetAttribute("op") = "", 0, oFcNode.GetAttribute("op")) '比较方法
                                    ' The first bound comes from the fm with i=1 and is evaluated
                                    ' in the context of this cell. It is then coerced by the same
                                    ' rules as the cell value.
                                    oConditionValueGt = calFormatConditions_calformula(oFcNode.SelectSingleNode("fm[@i=1]"), lngFId, CurR, CurC)

                                    If lngFId = 3 And IsDate(oConditionValueGt) Then
                                        oConditionValueGt = CDate(oConditionValueGt)
                                    End If

                                    If lngFId = 1 Then
                                        If IsNumeric(oConditionValueGt) Then
                                            oConditionValueGt = CDbl(oConditionValueGt)
                                        Else
                                            oConditionValueGt = 0
                                        End If
                                    End If

                                    Dim hasfc2 As Boolean = False
                                    ' Operators 1 (between) and 2 (not between) also need an upper
                                    ' bound from the fm with i=2.
                                    If oFcOpNode = 1 Or oFcOpNode = 2 Then '之间和之外
                                        hasfc2 = True
                                        oConditionValuelt = calFormatConditions_calformula(oFcNode.SelectSingleNode("fm[@i=2]"), lngFId, CurR, CurC)
                                        If lngFId = 3 And IsDate(oConditionValuelt) Then
                                            oConditionValuelt = CDate(oConditionValuelt)
                                        End If

                                        If lngFId = 1 Then
                                            If IsNumeric(oConditionValuelt) Then
                                                oConditionValuelt = CDbl(oConditionValuelt)
                                            Else
                                                oConditionValuelt = 0
                                            End If
                                        End If
                                    End If

                                    ' All-date operands jump straight to the typed comparison,
                                    ' which skips the numeric check that follows.
                                    If IsDate(oConditionValue) AndAlso IsDate(oConditionValueGt) Then
                                        If Not hasfc2 Then
                                            GoTo Compare_Start
                                        ElseIf hasfc2 AndAlso IsDate(oConditionValuelt) Then
                                            GoTo Compare_Start
                                        End If
                                    End If
                                    ' Numeric operands, including the second bound when there is
                                    ' one, use typed comparison. Anything else falls through to
                                    ' string equality or inequality.
                                    If IsNumeric(oConditionValue) AndAlso IsNumeric(oConditionValueGt) AndAlso (Not hasfc2 OrElse _
                                        (hasfc2 AndAlso IsNumeric(oConditionValuelt))) Then
Compare_Start:
                                        ' For base type 2, whole-number values become Long and
                                        ' decimal-looking values become Double. "3.0" becomes 3;
                                        ' "2.5" fails IsLong and matches IsDecimal, so it becomes
                                        ' 2.5.
                                        If lngFId = 2 Then
                                            If publicCls.IsLong(oConditionValue) Then
                                                oConditionValue = CLng(oConditionValue)
                                            End If
                                            If publicCls.IsDecimal(oConditionValue) Then
                                                oConditionValue = CDbl(oConditionValue)
                                            End If
                                            If publicCls.IsLong(oConditionValueGt) Then
                                                oConditionValueGt = CLng(oConditionValueGt)
                                            End If
                                            If publicCls.IsDecimal(oConditionValueGt) Then
                                                oConditionValueGt = CDbl(oConditionValueGt)
                                            End If
                                            If publicCls.IsLong(oConditionValuelt) Then
                                                oConditionValuelt = CLng(oConditionValuelt)
                                            End If
                                            If publicCls.IsDecimal(oConditionValuelt) Then
                                                oConditionValuelt = CDbl(oConditionValuelt)
                                            End If

                                        End If
                                        ' Operator codes: 1 between (inclusive), 2 outside, 3
                                        ' equal, 4 not equal, 5 greater, 6 less, 7 greater or
                                        ' equal, 8 less or equal.
                                        Select Case oFcOpNode
                                            Case 1
                                                ' When the two bounds concatenate to exactly "0",
                                                ' meaning one is empty and the other is 0, the upper
                                                ' bound is set to the lower one.
                                                If CStr(oConditionValuelt) & CStr(oConditionValueGt) = "0" Then
                                                    oConditionValuelt = oConditionValueGt
                                                End If
                                                bIsCondition = (oConditionValue >= oConditionValueGt And oConditionValue <= oConditionValuelt) '判断范围包含的条件
                                            Case 3
                                                bIsCondition = (oConditionValue = oConditionValueGt) '判断相等的条件
                                            Case 5
                                                bIsCondition = (oConditionValue > oConditionValueGt)
                                            Case 7
                                                bIsCondition = (oConditionValue >= oConditionValueGt)
                                            Case 6
                                                bIsCondition = (oConditionValue < oConditionValueGt)
                                            Case 8
                                                bIsCondition = (oConditionValue <= oConditionValueGt)
                                            Case 2
                                                If CStr(oConditionValuelt) & CStr(oConditionValueGt) = "0" Then
                                                    oConditionValuelt = oConditionValueGt
                                                End If
                                                bIsCondition = (oConditionValue < oConditionValueGt Or oConditionValue > oConditionValuelt) '判断范围不包含的条件
                                            Case 4
                                                bIsCondition = (oConditionValue <> oConditionValueGt) '判断不相等的条件
                                        End Select
                                    Else
                                        ' Mixed or non-numeric operands support only equal and
                                        ' not-equal, compared as strings. Every other operator
                                        ' evaluates to False.
                                        Select Case oFcOpNode
                                            Case 3
                                                bIsCondition = (oConditionValue.ToString = oConditionValueGt.ToString)
                                            Case 4
                                                bIsCondition = (oConditionValue.ToString <> oConditionValueGt.ToString)
                                            Case Else
                                                bIsCondition = False
                                        End Select
                                    End If
                                    ' On a match, the condition's own "xl" style replaces the base
                                    ' style.
                                    If bIsCondition Then
                                        strCellCssStyle = oFcNode.GetAttribute("xl")
                                        GoTo Implement_Style
                                    End If

                                ElseIf CDbl(oFcNode.GetAttribute("type")) = 2 Then
                                    ' Types 2 and 11 evaluate a formula with base type 4. Type 2
                                    ' accepts a Boolean True, the text "true" in any case, or a
                                    ' positive numeric string.
                                    bIsCondition = calFormatConditions_calformula(oFcNode.SelectSingleNode("fm[@i=1]"), 4, CurR, CurC) '值
                                    If TypeName(bIsCondition) = "Boolean" Then
                                        If CBool(bIsCondition) Then
                                            strCellCssStyle = oFcNode.GetAttribute("xl")
                                            GoTo Implement_Style
                                        End If
                                    ElseIf TypeName(bIsCondition) = "String" Then
                                        If bIsCondition.tolower = "true" Then
                                            strCellCssStyle = oFcNode.GetAttribute("xl")
                                            GoTo Implement_Style
                                        ElseIf IsNumeric(bIsCondition) AndAlso bIsCondition > 0 Then
                                            strCellCssStyle = oFcNode.GetAttribute("xl")
                                            GoTo Implement_Style
                                        End If
                                    End If

                                ElseIf CDbl(oFcNode.GetAttribute("type")) = 9 Then
                                    ' Type 9 is a text rule. "top" selects the test: 0 contains, 1
                                    ' does not contain, 2 starts with, 3 ends with. A non-numeric
                                    ' top skips this condition.
                                    oConditionValue = oValue("v")
                                    Dim strValue As String = oFcNode.GetAttribute("t")
                                    If Not IsNumeric(oFcNode.GetAttribute("top")) Then
                                        Continue For
                                    End If

                                    If CDbl(oFcNode.GetAttribute("top")) = 0 Then '文本包含
                                        bIsCondition = IIf(InStr(CStr(oConditionValue), strValue) > 0, True, False)
                                    ElseIf CDbl(oFcNode.GetAttribute("top")) = 1 Then '文本不包含
                                        bIsCondition = IIf(InStr(CStr(oConditionValue), strValue) <= 0, True, False)
                                    ElseIf CDbl(oFcNode.GetAttribute("top")) = 3 Then '文本结尾包含
                                        ' The starts-with and ends-with tests compare a single
                                        ' character of the value with the "t" attribute, so they
                                        ' match only when t is that one character.
                                        bIsCondition = IIf(Right(CStr(oConditionValue), 1) = strValue, True, False)
                                    ElseIf CDbl(oFcNode.GetAttribute("top")) = 2 Then '文本开头包含
                                        bIsCondition = IIf(Left(CStr(oConditionValue), 1) = strValue, True, False)
                                    ElseIf String.IsNullOrEmpty(oFcNode.GetAttribute("top")) Then
                                        bIsCondition = False
                                    End If
                                    If TypeName(bIsCondition) = "Boolean" Then
                                        If CBool(bIsCondition) Then
                                            strCellCssStyle = oFcNode.GetAttribute("xl")
                                            GoTo Implement_Style
                                        End If
                                    End If

                                ElseIf CDbl(oFcNode.GetAttribute("type")) = 11 Then
                                    ' Type 11 accepts only a result that is an actual Boolean
                                    ' True. Unlike type 2, strings do not count.
                                    bIsCondition = calFormatConditions_calformula(oFcNode.SelectSingleNode("fm[@i=1]"), 4, CurR, CurC) '值
                                    If TypeName(bIsCondition) = "Boolean" Then
                                        If CBool(bIsCondition) Then
                                            strCellCssStyle = oFcNode.GetAttribute("xl")
                                            GoTo Implement_Style
                                        End If
                                    End If

                                ElseIf CDbl(oFcNode.GetAttribute("type")) = 10 Then
                                    ' Types 10 and 13 test whether the cell's value is empty or
                                    ' not empty.
                                    oConditionValue = oValue("v") '值
                                    If String.IsNullOrEmpty(CStr(oConditionValue)) Then
                                        bIsCondition = True
                                        strCellCssStyle = oFcNode.GetAttribute("xl")
                                        GoTo Implement_Style
                                    Else
                                        bIsCondition = False
                                    End If
                                ElseIf CDbl(oFcNode.GetAttribute("type")) = 13 Then
                                    ' Matches when the cell has any non-empty value, the opposite
                                    ' of type 10.
                                    oConditionValue = oValue("v") '值
                                    If Not String.IsNullOrEmpty(CStr(oConditionValue)) Then
                                        bIsCondition = True
                                        strCellCssStyle = oFcNode.GetAttribute("xl")
                                        GoTo Implement_Style
                                    Else
                                        bIsCondition = False
                                    End If
                                ElseIf CDbl(oFcNode.GetAttribute("type")) = 8 Then 'Color Scales
                                ElseIf CDbl(oFcNode.GetAttribute("type")) = 12 Then 'DataBar
                                ElseIf CDbl(oFcNode.GetAttribute("type")) = 5 Then 'Specific Text
                                ElseIf CDbl(oFcNode.GetAttribute("type")) = 4 Then 'Duplicate Values
                                ElseIf CDbl(oFcNode.GetAttribute("type")) = 3 Then 'Date Occurring
                                ElseIf CDbl(oFcNode.GetAttribute("type")) = 6 Then 'Top/Bottom rules
                                ElseIf CDbl(oFcNode.GetAttribute("type")) = 16 Then '4 items
                                ElseIf CDbl(oFcNode.GetAttribute("type")) = 17 Then '7 items
                                End If
                            End If
                        Next
' Reached after a match, or after all conditions failed, in which case the style is the rng's base
' style.
Implement_Style:
                        '执行单元格样式
                        If Not oValue.ContainsKey("css") OrElse oValue("css") <> strCellCssStyle Then
                            ' The CSS is pushed and stored only when it differs from the cell's
                            ' current css, which keeps pushed results to actual changes.
                            If arrResult IsNot Nothing Then PushCss(arrResult, iSheetIndex, CurR, CurC, strCellCssStyle)
                            appendProp(oValue, "css", strCellCssStyle)
                        End If

                        '执行单元格文本
                        If TypeName(bIsCondition) = "Boolean" AndAlso CBool(bIsCondition) Then
                            ' Only a condition that ended as Boolean True reformats the text
                            ' through moIfFormat. The text is updated and pushed only when that
                            ' formatter returns True.
                            If moIfFormat.getValByStyle(getProp(oValue, "fid", ""), oValue("v"), strDisplayText) Then
                                oValue("txt") = strDisplayText
                                If arrResult IsNot Nothing Then
                                    Dim lngFInd As Integer = 0
                                    If oValue.ContainsKey("fid") Then
                                        lngFInd = oValue("fid")
                                    End If
                                    m_oPushResult.PushV(arrResult, iSheetIndex, CurR, CurC, oValue("v"), strDisplayText, lngFInd)
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End Sub


        Private Function calFormatConditions_calformula(ByVal oFmNode As XmlElement, ByVal iRcBaseType As Integer, ByVal r As Integer, ByVal c As Integer) As Object
            Dim strTxt1 As String
            Dim arrR As ArrayList
            Dim arrC As ArrayList
            Dim vv As Hashtable
            Dim pR1, pR2, pC1, pC2 As Integer
            Dim oPasNode As XmlNodeList
            Dim oPaNode, oPcNode, oRngNode As XmlElement
            Dim lngCurR, lngCurC As Integer
            Dim strCurParam, strR2 As String
            Dim lngTId As Integer
            Dim strV As String
            Dim lngStrType As Integer

            ' Here the formula text is the fm's txt1 attribute, and the pa children sit directly
            ' under fm, unlike the formula nodes read by Calculate.
            strTxt1 = oFmNode.GetAttribute("txt1")
            oPasNode = oFmNode.SelectNodes("pa")
            ' fm → fc → fcs. The fcs rng acts as the result range when parameter windows are
            ' shifted.
            oRngNode = oFmNode.ParentNode.ParentNode.SelectSingleNode("rng")
            '变量替换
            lngStrType = 0
            For Each oPaNode In oPasNode
                strCurParam = oPaNode.InnerText
                lngTId = oPaNode.GetAttribute("sh")
                oPcNode = oFmNode.SelectSingleNode("pc[@i=" & oPaNode.GetAttribute("i") & "]")
                Dim typeCurChanged As Boolean = False, vCurChanged As Boolean = False
                ' Shifts the parameter range relative to the rng for the current cell, as
                ' Calculate does for formula cells.
                getParamsRng(oRngNode, oPcNode, r, c, pR1, pC1, pR2, pC2, typeCurChanged, vCurChanged)
                ' When the current row lies inside a multi-row parameter range and the formula
                ' contains "=", the range is cut down to row r. This is skipped only when both pa
                ' r1 and r2 differ from "0" and neither starts with "+" or "-".
                If r >= pR1 AndAlso r <= pR2 AndAlso pR2 > pR1 AndAlso strTxt1.Contains("=") Then
                    Dim strPResult1 As String = oPaNode.GetAttribute("r1")
                    Dim strPResult2 As String = oPaNode.GetAttribute("r2")
                    If strPResult1 <> "0" Then
                        If strPResult1.Substring(0, 1) = "+" Then
                            GoTo ishere
                        ElseIf strPResult1.Substring(0, 1) = "-" Then
                            GoTo ishere
                        ElseIf strPResult2 <> "0" Then
                            If strPResult2.Substring(0, 1) = "+" Then
                                GoTo ishere
                            ElseIf strPResult2.Substring(0, 1) = "-" Then
                                GoTo ishere
                            Else
                                GoTo noishere
                            End If
                        End If
                    End If
ishere:
                    pR1 = r
                    pR2 = r
                End If
noishere:
                ' Sheet 0 means the token is not a cell reference and is left in the text.
                If Not (lngTId = 0) Then
                    strR2 = ""
                    arrR = moArrV(lngTId - 1)
                    For lngCurR = pR1 To pR2
                        arrC = arrR(lngCurR)
                        For lngCurC = pC1 To pC2
                            vv = arrC(lngCurC)
                            strV = vv("v")
                            lngStrType = isString(lngTId, lngCurR, lngCurC, Me.moTsRoot)
                            ' The literal rules differ from Calculate's. Type 0 strips no
                            ' parentheses and checks no dates. Type 3 wraps dates in #…#. Any
                            ' other non-empty value, including type 7, is quoted through
                            ' instead(…, 2). No merged cells are skipped.
                            If lngStrType = 1 Then
                                If IsNumeric(strV) Then
                                    strV = CDbl(strV).ToString
                                    If CDbl(strV) < 0 Then
                                        strV = "(" & strV & ")"
                                    End If
                                ElseIf Not strV = "" Then
                                    strV = 0
                                End If
                                If InStr(strTxt1, strCurParam & "=0") > 0 AndAlso strV = "" Then
                                    strV = 0
                                End If
                                If InStr(strTxt1, strCurParam & "=""""") > 0 Then
                                    If strV = "0" Then
                                        strV = """"""
                                    End If
                                End If
                            ElseIf lngStrType = 0 Then
                                If IsNumeric(strV) Then
                                    strV = CDbl(strV).ToString
                                    If CDbl(strV) < 0 Then
                                        strV = "(" & strV & ")"
                                    End If
                                ElseIf Not strV = "" Then
                                    strV = """" & strV & """"
                                End If
                            ElseIf lngStrType = 3 AndAlso IsDate(strV) Then '时间
                                strV = "#" & strV & "#"
                            ElseIf Not strV = "" Then
                                strV = """" & instead(strV, 2) & """" '文本
                            End If
                            strR2 &= "," & strV
                        Next
                    Next

                    If Not strR2 = "" Then strR2 = strR2.Substring(1)
                    ' Unlike Calculate, ROW(token) and COLUMN(token) are not pre-substituted here;
                    ' the bare token is replaced directly.
                    strTxt1 = Replace(strTxt1, strCurParam, strR2)
                End If
            Next
            If moCal Is Nothing Then
                moCal = New Calculator
            End If
            '把应用到本单元格的ROW()和COLUMN()函数换成其所在的行和列
            strTxt1 = Replace(strTxt1, "ROW()", """" & r & """")
            strTxt1 = Replace(strTxt1, "COLUMN()", """" & c & """")
            strTxt1 = Replace(strTxt1, "row()", """" & r & """")
            strTxt1 = Replace(strTxt1, "column()", """" & c & """")
            '条件格式中带日历的判断公式
            If oPasNode.Count = 0 AndAlso (iRcBaseType = CESEnum_BaseType.esBaseTypeDate And IsDate(strTxt1) And strTxt1.IndexOf("#") < 0) Then
                ' A constant formula with no parameters, evaluated for base type date, that parses
                ' as a date and has no "#" is wrapped as a date literal.
                strTxt1 = "#" & strTxt1 & "#"
            End If
            strTxt1 = Trim(strTxt1)
            Dim strResultValue As String

            ' The caller's base type (the cell's bt, or 4 for Boolean rules) controls how the
            ' Calculator reads the expression.
            strResultValue = moCal.Calculate(strTxt1, iRcBaseType, False)
            calFormatConditions_calformula = clearDblMarks(strResultValue, "cal")

        End Function

        Public Sub getDataValidationByParam(ByVal dvsAllNode As XmlElement, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByRef hResult As Hashtable)
            Dim oDvsRoot As XmlElement = dvsAllNode
            ' Records the first rc under dvs/dv/fm/rcs whose range covers the cell. Later matches
            ' for the same cell key are ignored.
            Dim oDvsNodes As XmlNodeList = oDvsRoot.SelectNodes("dvs/dv/fm/rcs/rc[@sh=" & sh & " and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]") '确定单元格能够引用到dvs节点
            Dim oRccNode As XmlElement
            Dim strKey As String
            For Each oRccNode In oDvsNodes
                strKey = joinId(sh, r, c)
                If Not hResult.ContainsKey(strKey) Then
                    hResult.Add(strKey, oRccNode)
                End If
            Next
        End Sub

        '数据有效性
        'Param：dvsAllNode:dvsAll节点
        Public Sub appDataValidation(ByRef arrResult As Hashtable, Optional ByVal dvsAllNode As XmlElement = Nothing)
            ' Falls back to the template's dvsall node.
            If dvsAllNode Is Nothing Then
                dvsAllNode = moDvsAllRoot
            End If
            Dim oDvNode, oRngNode As System.Xml.XmlElement
            Dim htDvResult As Hashtable
            Dim CurR, CurC As Integer
            Dim CurRSh As Integer
            For Each oDvNode In dvsAllNode.ChildNodes
                oRngNode = oDvNode.SelectSingleNode("rng")

                ' Each validation block is evaluated once, at its rng's top-left cell.
                CurRSh = oRngNode.GetAttribute("sh")
                CurR = oRngNode.GetAttribute("r1")
                CurC = oRngNode.GetAttribute("c1")
                calDataValidation(dvsAllNode, arrResult, CurRSh, CurR, CurC)
                ' Results are keyed by zero-based sheet, matching what calDataValidation pushes.
                ' An entry whose "re" flag is truthy is removed from the result table again.
                htDvResult = arrResult.Item(joinId(CurRSh - 1, CurR, CurC))
                If htDvResult IsNot Nothing AndAlso htDvResult.Item("re") Then
                    arrResult.Remove(joinId(CurRSh - 1, CurR, CurC))
                End If
            Next
        End Sub


        'param: thisR,thisC为数据有效性的单元格
        'calDataValidation 数据有效性计算
        Public Sub calDataValidation(ByVal dvsAllNode As XmlElement, ByRef arrResult As Hashtable, ByVal sh As Integer, ByVal thisR As Integer, ByVal thisC As Integer)
            Dim oDataValidationAttr As XlDVAlertStyle
            Dim iImeMode As XlIMEMode
            Dim lngFmRight As Object
            Dim lngFmRight2 As Object
            ' MakeDvsNode appends copied formula nodes to a dv. Working on a deep clone keeps
            ' those additions out of the template.
            Dim oDvNode As XmlElement = MakeDvsNode(dvsAllNode.Clone, sh, thisR, thisC) '此处深度克隆，防止修改原始的数据
            ' The method returns early when no validation block applies to the cell or any nearby
            ' cell.
            If oDvNode Is Nothing Then Exit Sub
            Dim arrR As ArrayList
            Dim arrC As ArrayList
            Dim vv As Hashtable
            Dim oCurDvNode As XmlElement
            Dim fmOp As Integer
            Dim objRng As System.Xml.XmlElement = oDvNode.SelectSingleNode("rng")
            Dim bIsVaildVal As Boolean = True

            Dim lngSh As Int32 = objRng.GetAttribute("sh") - 1
            Dim CurR, CurC As Integer
            Dim i32R3 As Int32 = thisR
            Dim i32R4 As Int32 = thisR
            Dim i32C3 As Int32 = thisC
            Dim i32C4 As Int32 = thisC

            Dim strPrompt As String = String.Empty
            Dim vTitle As String = String.Empty
            Dim strValue1 As String = String.Empty
            Dim strFmForClientSet As String = String.Empty
            Dim blnIgnoreBlank As Boolean = True
            Dim blnValidState As Boolean
            Dim blnShowInput As Boolean = False
            blnValidState = False
            Dim vType As XlDVType = XlDVType.xlValidateInputOnly
            arrR = moArrV(lngSh)

            Dim lngFmLeft As Object
            Dim lngTypeSame As Integer
            Dim dataValidationCollection As XmlNodeList
            Dim strSet As String
            ' The row and column bounds are all thisR and thisC, so the loops visit exactly one
            ' cell.
            For CurR = i32R3 To i32R4
                arrC = arrR(CurR)
                For CurC = i32C3 To i32C4
                    vv = arrC(CurC)
                    lngTypeSame = 0

                    dataValidationCollection = oDvNode.SelectNodes("dv")
                    For Each oCurDvNode In dataValidationCollection '有效性的条件
                        ' Each dv re-reads the raw value and overwrites the prompt, title, alert
                        ' style, messages and flags. The attributes of the last dv processed are
                        ' the ones pushed.
                        lngFmLeft = vv("v")
                        strPrompt = oCurDvNode.GetAttribute("it")
                        vTitle = oCurDvNode.GetAttribute("im")
                        oDataValidationAttr = CType(GetXmlAttrInt(oCurDvNode, "as", 0), XlDVAlertStyle)

                        strValue1 = oCurDvNode.GetAttribute("et")

                        strFmForClientSet = oCurDvNode.GetAttribute("em")
                        blnIgnoreBlank = CBool(oCurDvNode.GetAttribute("ib"))

                        blnShowInput = CBool(oCurDvNode.GetAttribute("si"))
                        blnValidState = CBool(oCurDvNode.GetAttribute("se"))
                        iImeMode = CType(CInt(oCurDvNode.GetAttribute("ime")), XlIMEMode)     '输入法
                        ' With ignore-blank set, an empty value skips every check and stays valid.
                        If blnIgnoreBlank AndAlso String.IsNullOrEmpty(CStr(lngFmLeft)) Then
                        Else
                            ' An empty "t" means input-only, which performs no validation.
                            vType = IIf(oCurDvNode.GetAttribute("t") = "", XlDVType.xlValidateInputOnly, oCurDvNode.GetAttribute("t")) '<数据有效性类型>
                            ' Whole-number validation fails at once on a value that is not an
                            ' integral number, and jumps straight to pushing the result.
                            If vType = XlDVType.xlValidateWholeNumber Then
                                lngTypeSame = 1
                                If Not publicCls.IsLong(lngFmLeft) Then
                                    bIsVaildVal = False
                                    GoTo Implement_Style
                                Else
                                    lngFmLeft = CLng(lngFmLeft)
                                End If

                            ElseIf vType = XlDVType.xlValidateDecimal Then
                                ' Decimal, date and time validations likewise fail at once when
                                ' the value does not parse as a number or date. lngTypeSame
                                ' becomes the base type for evaluating the bound formulas.
                                lngTypeSame = 1
                                If Not IsNumeric(lngFmLeft) Then
                                    bIsVaildVal = False
                                    GoTo Implement_Style
                                Else
                                    lngFmLeft = CDbl(lngFmLeft)
                                End If

                            ElseIf vType = XlDVType.xlValidateDate Then
                                lngTypeSame = 3
                                If Not IsDate(lngFmLeft) Then
                                    bIsVaildVal = False
                                    GoTo Implement_Style
                                Else
                                    If IsDate(lngFmLeft) Then lngFmLeft = CDate(lngFmLeft)
                                End If

                            ElseIf vType = XlDVType.xlValidateTime Then
                                lngTypeSame = 3
                                If Not IsDate(lngFmLeft) Then
                                    bIsVaildVal = False
                                    GoTo Implement_Style
                                Else
                                    If IsDate(lngFmLeft) Then lngFmLeft = CDate(lngFmLeft)
                                End If
                            ElseIf vType = XlDVType.xlValidateTextLength Then
                                lngTypeSame = 1
                                ' Text-length validation compares the length of the value's text
                                ' rather than the value itself.
                                lngFmLeft = CStr(lngFmLeft).Length '长度

                            ElseIf vType = XlDVType.xlValidateList Then
                            ElseIf vType = XlDVType.xlValidateCustom Then
                                ' Custom validation evaluates its formula with base type 4 and
                                ' reads the result in the Case Else branch.
                                lngTypeSame = 4
                            End If
                            fmOp = CInt(oCurDvNode.GetAttribute("op"))
                            ' The first bound (fm with t=1) is evaluated for this cell, then
                            ' coerced: dates for type 3, numbers or 0 for type 1.
                            If Not oCurDvNode.SelectSingleNode("fm[@t=1]") Is Nothing Then lngFmRight = calDataValidation_calformula(oCurDvNode.SelectSingleNode("fm[@t=1]"), lngTypeSame, sh, CurR, CurC)

                            If lngTypeSame = 3 AndAlso IsDate(lngFmRight) Then lngFmRight = CDate(lngFmRight)
                            If lngTypeSame = 1 Then
                                If IsNumeric(lngFmRight) Then
                                    lngFmRight = CDbl(lngFmRight)
                                Else
                                    lngFmRight = 0
                                End If
                            End If

                            Select Case vType
                                Case XlDVType.xlValidateWholeNumber, XlDVType.xlValidateDate, XlDVType.xlValidateDecimal, XlDVType.xlValidateTextLength, XlDVType.xlValidateTime
                                    '<判断上下限>
                                    If fmOp = 1 Or fmOp = 2 Then
                                        ' Between (1) and not between (2) also read the upper
                                        ' bound from the fm with t=2, with the same coercion.
                                        If Not oCurDvNode.SelectSingleNode("fm[@t=2]") Is Nothing Then lngFmRight2 = calDataValidation_calformula(oCurDvNode.SelectSingleNode("fm[@t=2]"), lngTypeSame, sh, CurR, CurC)

                                        If lngTypeSame = 3 AndAlso IsDate(lngFmRight2) Then lngFmRight2 = CDate(lngFmRight2)
                                        If lngTypeSame = 1 Then
                                            If IsNumeric(lngFmRight2) Then
                                                lngFmRight2 = CDbl(lngFmRight2)
                                            Else
                                                lngFmRight2 = 0
                                            End If
                                        End If
                                    End If
                                    '<比较>
                                    If CStr(lngFmLeft) & CStr(lngFmRight) = "0" Then lngFmLeft = lngFmRight
                                    ' Same operator codes as the format conditions. An empty value
                                    ' paired with a 0 bound is first replaced by that bound, so it
                                    ' compares as equal.
                                    Select Case fmOp
                                        Case 1
                                            If CStr(lngFmRight2) & CStr(lngFmRight) = "0" Then lngFmRight2 = lngFmRight
                                            bIsVaildVal = (lngFmLeft >= lngFmRight And lngFmLeft <= lngFmRight2) '判断范围包含的条件
                                        Case 3
                                            bIsVaildVal = (lngFmLeft = lngFmRight) '判断相等的条件
                                        Case 5
                                            bIsVaildVal = (lngFmLeft > lngFmRight)
                                        Case 7
                                            bIsVaildVal = (lngFmLeft >= lngFmRight)
                                        Case 6
                                            bIsVaildVal = (lngFmLeft < lngFmRight)
                                        Case 8
                                            bIsVaildVal = (lngFmLeft <= lngFmRight)
                                        Case 2
                                            If CStr(lngFmRight2) & CStr(lngFmRight) = "0" Then lngFmRight2 = lngFmRight
                                            bIsVaildVal = (lngFmLeft < lngFmRight Or lngFmLeft > lngFmRight2) '判断范围不包含的条件
                                        Case 4
                                            bIsVaildVal = (lngFmLeft <> lngFmRight) '判断不相等的条件
                                    End Select
                                Case Else
                                    '<自定义处理>
                                    If vType = XlDVType.xlValidateInputOnly OrElse vType = XlDVType.xlValidateList Then
                                        ' List and input-only rules produce no verdict here and
                                        ' move on to the next dv.
                                        Continue For
                                    ElseIf Not vType = XlDVType.xlValidateCustom Then
                                        Continue For
                                    End If
                                    ' A custom formula result that is numeric is read as a Boolean
                                    ' (nonzero is True). "true" or "false" in any case is parsed.
                                    ' Any other result, or a conversion error, counts as valid.
                                    Try
                                        strSet = CStr(lngFmRight)
                                        If IsNumeric(strSet) Then
                                            bIsVaildVal = CBool(strSet)
                                        ElseIf String.Compare(strSet, "false", True) = 0 OrElse String.Compare(strSet, "true", True) = 0 Then
                                            bIsVaildVal = CBool(strSet)
                                        Else : bIsVaildVal = True
                                        End If
                                    Catch ex As Exception
                                        bIsVaildVal = True
                                    End Try
                            End Select
                        End If
                    Next

Implement_Style:
                    ' bIsVaildVal is declared Boolean, so this test always passes and a result is
                    ' always pushed for the cell.
                    If TypeName(bIsVaildVal) = "Boolean" Then
                        PushDv(arrResult, lngSh, CurR, CurC, strPrompt, vTitle, oDataValidationAttr, strValue1, strFmForClientSet, blnIgnoreBlank, blnShowInput, blnValidState, iImeMode, bIsVaildVal)
                    End If
                Next
            Next
        End Sub

        Private Function MakeDvsNode(ByVal dvsAllNode As XmlElement, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer) As Object
            Dim oRngNode As System.Xml.XmlElement = Nothing
            Dim CurRR, CurRC As Integer
            Dim OldDvNode As System.Xml.XmlElement
            CurRR = r
            CurRC = c
            Dim NewDvNode As System.Xml.XmlElement '自定义节点
            Dim NewDvNodes As System.Xml.XmlNodeList
            Dim oRccNode As System.Xml.XmlElement
            ' A validation block whose rng covers the cell directly is preferred.
            oRngNode = dvsAllNode.SelectSingleNode("dvs/rng[@sh=" & sh & " and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]")

            If oRngNode IsNot Nothing Then
                OldDvNode = oRngNode.ParentNode
                NewDvNodes = OldDvNode.SelectNodes("dv/fm")
                ' If that block's dv already has fm formulas, it is used as is.
                If NewDvNodes.Count > 0 Then Return OldDvNode
                ' Otherwise, the dv whose rc covers the cell is located, and copies of its
                ' children are appended to this block's first dv.
                NewDvNode = dvsAllNode.SelectSingleNode("dvs/dv/fm/rcs/rc[@sh=" & sh & " and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]")
                NewDvNodes = NewDvNode.ParentNode.ParentNode.ParentNode.ChildNodes
                For Each oRccNode In NewDvNodes
                    CType(OldDvNode.SelectSingleNode("dv"), System.Xml.XmlElement).AppendChild(oRccNode.Clone)
                Next

                Return OldDvNode
            Else
                ' With no covering block, a block starting in the same column is searched first.
                ' The search walks up the rows for one whose rng starts exactly there.
                oRngNode = dvsAllNode.SelectSingleNode("dvs/rng[@sh=" & sh & " and @c1=" & c & "]") '同列
                If oRngNode IsNot Nothing Then
                    oRngNode = Nothing
                    Do While oRngNode Is Nothing AndAlso CurRR > 0 '优先选择同列的结果
                        CurRR -= 1
                        oRngNode = GetRngNode(dvsAllNode, sh, CurRR, CurRC)
                    Loop
                Else
                    oRngNode = Nothing
                    Dim bakR As Integer = CurRR
                    ' Otherwise the search walks leftwards through the columns. At each column it
                    ' tries the original row first, then every row above it. The first exact
                    ' top-left match wins.
                    Do While oRngNode Is Nothing AndAlso CurRC > 0
                        CurRC -= 1
                        oRngNode = GetRngNode(dvsAllNode, sh, bakR, CurRC)
                        CurRR = bakR
                        Do While oRngNode Is Nothing AndAlso CurRR > 0 '优先选择同列的结果
                            CurRR -= 1
                            oRngNode = GetRngNode(dvsAllNode, sh, CurRR, CurRC)
                        Loop
                    Loop
                End If
            End If
            ' Nothing is returned when no block was found in the search.
            If oRngNode Is Nothing Then Return Nothing
            OldDvNode = oRngNode.ParentNode
            ' The formulas attached to the found block again come from the dv whose rc covers the
            ' original cell, so the rule text follows the cell while the rng and attributes come
            ' from the nearby block.
            NewDvNode = dvsAllNode.SelectSingleNode("dvs/dv/fm/rcs/rc[@sh=" & sh & " and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]")
            NewDvNodes = NewDvNode.ParentNode.ParentNode.ParentNode.ChildNodes
            For Each oRccNode In NewDvNodes
                CType(OldDvNode.SelectSingleNode("dv"), System.Xml.XmlElement).AppendChild(oRccNode.Clone)
            Next
            Return OldDvNode
        End Function

        Private Function calDataValidation_calformula(ByVal fmNode As XmlElement, ByVal rcBaseType As Integer, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer) As Object
            Dim strTxt1 As String
            Dim arrR As ArrayList
            Dim arrC As ArrayList
            Dim vv As Hashtable
            Dim pR1 As Integer
            Dim pR2 As Integer
            Dim pC1 As Integer
            Dim pC2 As Integer
            Dim lngMaxR, lngMaxC As Integer
            Dim lngCurR, lngCurC As Integer

            Dim strV As String
            Dim blnIsDateTime As Boolean, blnCheckStr As Boolean, lngStrType As Integer = 0
            Dim typeCurChanged As Boolean, vCurChanged As Boolean

            ' Only the rc covering this cell is used, and its pc children give the parameter
            ' ranges. The method returns "" when the formula does not cover the cell.
            Dim oCurRccNode As XmlElement = fmNode.SelectSingleNode("rcs/rc[@sh='" + sh.ToString + "' and @r1<=" + r.ToString + " and @r2>=" + r.ToString + " and @c1<=" + c.ToString + " and @c2>=" + c.ToString + "]")
            If oCurRccNode Is Nothing Then
                Return ""
            End If
            strTxt1 = fmNode.SelectSingleNode("txt1").InnerText
            Dim oPasNode As System.Xml.XmlElement = fmNode.SelectSingleNode("pas")
            Dim oPaNode As XmlElement
            Dim oPcNode As XmlElement
            Dim strCurParam As String
            Dim pTsIndex As Integer
            Dim strR2 As String

            ' The per-parameter substitution mirrors Calculate, including the bounds fallback, the
            ' type-based literals and the ROW(token) and COLUMN(token) handling.
            For Each oPaNode In oPasNode.ChildNodes
                strCurParam = oPaNode.InnerText
                pTsIndex = oPaNode.GetAttribute("sh")
                oPcNode = oCurRccNode.SelectSingleNode("pc[@i=" + oPaNode.GetAttribute("i") + "]") '在oRccNode中，不用限定@i<=oPasNode.ChildNodes.count，因为pas节点中已满足
                typeCurChanged = False
                vCurChanged = False
                getParamsRng(oCurRccNode, oPcNode, r, c, pR1, pC1, pR2, pC2, typeCurChanged, vCurChanged)
                If pTsIndex <> 0 Then
                    arrR = moArrV(pTsIndex - 1)
                    If typeCurChanged Then
                        lngMaxR = arrR.Count - 1
                        If pR1 > lngMaxR OrElse pR2 > lngMaxR Then
                            pR1 = oPcNode.GetAttribute("r1")
                            pR2 = oPcNode.GetAttribute("r2")
                        End If
                    End If
                    If vCurChanged Then
                        lngMaxC = arrR(pR1).Count - 1
                        If pC1 > lngMaxC OrElse pC2 > lngMaxC Then
                            pC1 = oPcNode.GetAttribute("c1")
                            pC2 = oPcNode.GetAttribute("c2")
                        End If
                    End If
                    strR2 = ""
                    For lngCurR = pR1 To pR2
                        arrC = arrR(lngCurR)
                        For lngCurC = pC1 To pC2
                            vv = arrC(lngCurC)
                            strV = vv("v")
                            blnIsDateTime = False
                            blnCheckStr = False
                            lngStrType = isString(pTsIndex, lngCurR, lngCurC, Me.moTsRoot)
                            '起初lngStrType只是用到了1，0两种，现在又加上2,3是为了解决公式的参数中出现了时间会给公式添加双引号的问题
                            If lngStrType = 7 Then
                                ' Type 7 uses the displayed text, as in Calculate.
                                strV = vv("txt")
                                blnCheckStr = True
                            ElseIf lngStrType = 1 Then
                                If IsNumeric(strV) Then
                                    strV = CDbl(strV).ToString
                                    If CDbl(strV) < 0 Then
                                        strV = "(" + strV + ")"
                                    End If
                                ElseIf Not strV = "" Then
                                    strV = 0
                                End If
                                If InStr(strTxt1, strCurParam + "=0") > 0 AndAlso strV = "" Then
                                    strV = 0
                                End If
                                If InStr(strTxt1, strCurParam + "=" + """""") > 0 Then
                                    If strV = "0" Then
                                        strV = """" + """"
                                    End If
                                End If
                            ElseIf lngStrType = 0 Then
                                If strV IsNot Nothing AndAlso strV.Length > 2 AndAlso strV.Substring(0, 1) = "(" AndAlso strV.Substring(strV.Length - 1, 1) = ")" Then
                                    strV = strV.Substring(1, strV.Length() - 2)
                                End If
                                If IsNumeric(strV) Then
                                    strV = CDbl(strV).ToString
                                    If CDbl(strV) < 0 Then
                                        strV = "(" + strV + ")"
                                    End If
                                ElseIf IsDate(strV) Then
                                    strV = "#" + strV + "#"
                                ElseIf Not strV = "" Then
                                    strV = """" + strV + """"
                                End If
                            Else '时间和文本
                                If IsDate(strV) Then
                                    If lngStrType = 3 Then '时间
                                        blnIsDateTime = True
                                    ElseIf strV.Length >= 8 Then
                                        blnIsDateTime = True
                                    Else
                                        blnCheckStr = True
                                    End If
                                ElseIf Not strV = "" Then
                                    blnCheckStr = True
                                End If
                            End If
                            If blnIsDateTime Then
                                strV = "#" + strV + "#"
                            ElseIf blnCheckStr Then
                                strV = """" + instead(strV, 2) + """"
                            End If
                            ' As in Calculate, type-3 cells with a nonzero mc or mr entry are left
                            ' out of the literal list.
                            If Not (lngStrType = 3 AndAlso (vv("mc") Or vv("mr")) > 0) Then
                                strR2 &= "," + strV
                            End If
                        Next
                    Next

                    If Not strR2 = "" Then strR2 = strR2.Substring(1)
                    strTxt1 = Replace(strTxt1, "ROW(" + strCurParam + ")", """" + oPcNode.GetAttribute("r1") + """")
                    strTxt1 = Replace(strTxt1, "COLUMN(" + strCurParam + ")", """" + oPcNode.GetAttribute("c1") + """")
                    strTxt1 = Replace(strTxt1, "row(" + strCurParam + ")", """" + oPcNode.GetAttribute("r1") + """")
                    strTxt1 = Replace(strTxt1, "column(" + strCurParam + ")", """" + oPcNode.GetAttribute("c1") + """")
                    strTxt1 = Replace(strTxt1, strCurParam, strR2)
                End If
            Next
            ' A fresh Calculator is used per call rather than the shared moCal.
            Dim oExpressionCal As New Calculator
            '把应用到本单元格的ROW()和COLUMN()函数换成其所在的行和列
            strTxt1 = Replace(strTxt1, "ROW()", """" + r.ToString + """")
            strTxt1 = Replace(strTxt1, "COLUMN()", """" + c.ToString + """")
            strTxt1 = Replace(strTxt1, "row()", """" + r.ToString + """")
            strTxt1 = Replace(strTxt1, "column()", """" + c.ToString + """")
            '带日历的判断公式
            If oPasNode.ChildNodes.Count = 0 AndAlso rcBaseType = CESEnum_BaseType.esBaseTypeDate AndAlso IsDate(strTxt1) AndAlso strTxt1.IndexOf("#") < 0 Then
                ' A constant date formula is turned into a date literal so the Calculator does not
                ' read it as arithmetic.
                strTxt1 = "#" + strTxt1 + "#"
            End If
            strTxt1 = Trim(strTxt1)

            Dim strResultValue As String
            ' The expression is evaluated with the validation's type code as the base type, and
            ' the result is passed through clearDblMarks like the other formula results.
            strResultValue = oExpressionCal.Calculate(strTxt1, rcBaseType, False)
            oExpressionCal = Nothing
            calDataValidation_calformula = clearDblMarks(strResultValue, "cal")
        End Function

        Private Function GetRngNode(ByVal dvsAllNode As XmlElement, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer) As XmlElement
            Dim oRngNode As System.Xml.XmlElement
            ' Unlike the covering queries above, this requires the rng to start exactly at (r, c).
            oRngNode = dvsAllNode.SelectSingleNode("dvs/rng[@sh=" & sh & " and @r1=" & r & " and @c1=" & c & "]")
            Return oRngNode
        End Function

#Region "根据IO中的代码改写"
        Private Class publicCls
            ''' <summary>
            ''' Matches unsigned digits, a dot and more digits only: "2.50" matches, while "2",
            ''' "-1.5" and "1." do not.
            ''' </summary>
            Private Shared regex As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("^(\d+)(\.\d+)$")
            Public Shared Function IsLong(ByVal Expression As Object) As Boolean
                Try
                    ' CLng rounds, so equality holds only for whole numbers: "3.0" gives True and
                    ' "3.5" gives False. Values too large for Long throw, which is caught and
                    ' reported as False.
                    If IsNumeric(Expression) Then Return (CDbl(Expression) = CLng(Expression))
                Catch ex As Exception
                End Try
                Return False
            End Function

            Public Shared Function IsDecimal(ByVal Expression As Object) As Boolean
                If IsNumeric(Expression) Then
                    ' The text is trimmed first, and the sign-free pattern means negative decimals
                    ' are not recognised.
                    Return regex.IsMatch(Trim(CStr(Expression)))
                Else : Return False
                End If
            End Function
        End Class
#End Region

    End Class
End Namespace
