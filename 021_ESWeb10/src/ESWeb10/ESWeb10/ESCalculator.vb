' Recalculates the formula cells of a workbook template stored as XML, using per-cell value
' tables, and tracks which formula, format-condition and data-validation cells depend on a changed
' cell. Callers first fill a dictionary of dependent cells with depths through the getNeedCalCells
' methods. doCalculate then orders those cells by depth and evaluates each one through
' calcCellFormula. calcCellFormula writes parameter values from arrayV into the formula text,
' hands the text to ESCal3.Calculator, stores the result in the cell's hashtable and reports
' changed cells through pushResult. Data validation follows a parallel path: appDataValidation
' feeds each rule to calDataValidation. calDataValidation builds a cell-specific node with
' getDvsNode, evaluates parameters with calcParamFormula and records outcomes with PubWeb.PushDv,
' all sharing arrayV and the XML sections located by the constructor.
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Resources
Imports ESCal3
Imports dbo


Namespace ESWeb10.ESWeb10
    Public Class ESCalculator
        Private fmt As ESFormat
        Private ifFmt As ESFormat
        ''' <summary>
        ''' Cell values are indexed as sheet (0-based), then row, then column, and each cell is a
        ''' Hashtable. Both calcCellFormula and calcParamFormula read it as arrayV(sheet -
        ''' 1)(row)(col), while calcCellFormula also writes the FORMULASTR and FORMULASTC entries
        ''' back into it.
        ''' </summary>
        Private arrayV As ArrayList
        ''' <summary>
        ''' Root of the template XML; the section fields below are child nodes found once in the
        ''' constructor, so every later query runs against the same document.
        ''' </summary>
        Private tplRoot As XmlElement
        ''' <summary>
        ''' Section holding the formula definitions and their parameter ranges.
        ''' getNeedCalCellsByParam, cellHasFormula and calcCellFormula all query it, and the first
        ''' two treat an empty section as "no formulas".
        ''' </summary>
        Private tsAllNode As XmlElement
        ''' <summary>
        ''' Section of per-cell format items; supplies the calc type and otRow for a formula cell
        ''' and the data type code returned by isString for each parameter cell.
        ''' </summary>
        Private fmtItemsNode As XmlElement
        Private ifFmtItemsNode As XmlElement
        ''' <summary>
        ''' Default data-validation section used by appDataValidation when no node is passed in.
        ''' </summary>
        Private dvsAllNode As XmlElement
        Private rptPropertyNode As XmlElement
        ''' <summary>
        ''' True when the workbook style option equals the flat-carbon value; calcCellFormula then
        ''' blanks the display text of numeric zero results.
        ''' </summary>
        Private isFlatCarbon As Boolean
        Private sheetInfo As ArrayList
        ''' <summary>
        ''' Receives each recalculated cell whose stored result changed; doCalculate calls its PushV
        ''' for every such cell that is not on a finance-report sheet.
        ''' </summary>
        Friend pushResult As IPushResult
        ''' <summary>
        ''' Created on the first calcCellFormula call and reused for every later cell of this
        ''' instance.
        ''' </summary>
        Dim objCal As ESCal3.Calculator

        ''' <summary>
        ''' Locates each template section by XPath from the root. SelectSingleNode returns Nothing
        ''' for an absent section, and the methods that read tsAllNode.ChildNodes or fmtItemsNode
        ''' need those sections present.
        ''' </summary>
        Sub New(ByRef tpRoot As XmlElement, ByRef arrV As ArrayList, ByRef oESFormat As ESFormat, ByRef oIfESFormat As ESFormat, ByVal sheetInfo As ArrayList, ByVal pushResult As IPushResult)
            arrayV = arrV
            fmt = oESFormat
            ifFmt = oIfESFormat
            tplRoot = tpRoot
            tsAllNode = tpRoot.SelectSingleNode(ConstantUI.TS_ALL)
            fmtItemsNode = tpRoot.SelectSingleNode(ConstantUI.FMT_ITEMS)
            ifFmtItemsNode = tpRoot.SelectSingleNode(ConstantUI.IF_FMTS)
            dvsAllNode = tpRoot.SelectSingleNode(ConstantUI.DV_ALL)
            rptPropertyNode = tpRoot.SelectSingleNode(ConstantUI.RPT_PROPERTY)
            ' Reads the fix-style entry of the workbook options under the report property node and
            ' compares it with the flat-carbon constant.
            isFlatCarbon = PubWeb.GetWorkBookOptions(rptPropertyNode, ConstantUI.WB_OPTIONS, ConstantUI.FIXSTYLE) = ConstantUI.FLATCARBON
            Me.sheetInfo = sheetInfo
            ' A Nothing argument leaves the field unchanged instead of overwriting it.
            If pushResult IsNot Nothing Then
                Me.pushResult = pushResult
            End If
        End Sub

        '计算，返回结果以哈希保存"1|2" => value
        Public Sub doCalculate(ByVal hCells As Dictionary(Of String, Integer), ByRef arrResult As Hashtable)
            ' needCalcVal, otRow and the coordinates are refilled by each calcCellFormula call
            ' inside the loop, so stale values from the previous cell are never reused.
            Dim needCalcVal As Boolean
            Dim c As Integer, otRow As Integer, r As Integer, sh As Integer
            ' An empty dictionary returns at once, leaving arrResult untouched.
            If (hCells.Count = 0) Then
                Return
            End If
            Dim i As Integer

            ' The keys are copied into a string array and the depths into a parallel integer
            ' array, so that Array.Sort can reorder the keys by depth.
            Dim p() As Integer = New Integer(hCells.Count - 1) {}
            Dim v() As String = New String(hCells.Count - 1) {}
            i = 0
            ' Iterating the dictionary yields KeyValuePair items; because key is declared As
            ' Object, .Value and .Key are resolved by late binding.
            For Each key As Object In hCells
                p(i) = key.Value
                v(i) = key.Key
                i = i + 1
            Next
            ' Sorts the cell ids by ascending depth, so cells with a smaller getFormulaDeep value
            ' are evaluated before the cells that read their results. For example, ids A with
            ' depth 5 and B with depth 0 come out as B then A. Array.Sort does not keep the input
            ' order among equal depths.
            System.Array.Sort(p, v)

            Dim vKey As String
            ' origR and origC are passed ByRef and overwritten on every call: origR receives the
            ' raw calculator result and origC the formatted text.
            Dim origR As String = "", origC As String = ""
            For Each vKey In v
                ' Splits the stored id back into the sheet, row and column numbers that
                ' calcCellFormula expects.
                PubWeb.parseId(vKey, sh, r, c)

                ' No resource manager is passed. otRow and needCalcVal are filled by the call, and
                ' needCalcVal becomes False when the cell has no formula node or its result is
                ' unchanged.
                calcCellFormula(sh, r, c, origR, origC, Nothing, otRow, needCalcVal)

                ' A result is pushed only when it differs from the values already stored in the
                ' cell and the caller supplied a result table.
                If (needCalcVal AndAlso arrResult IsNot Nothing) Then
                    ' sheetInfo is 0-based while sh is 1-based, hence sh - 1.
                    If (Not sheetInfo(sh - 1).getIsFinanceReport(ConstantUI.ISFINANCERPT)) Then '如果表页是财务报表格式，则表页范围所有单元格都显示
                        pushResult.PushV(arrResult, sh - 1, r, c, origR, origC, otRow)
                    End If
                End If
            Next

        End Sub

        '获取单元格对应的格式条件
        Public Sub getFmtConditionByParam(ByVal fcsAllNode As XmlElement, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByRef hResult As Hashtable)
            ' Collects format-condition nodes for cell (sh, r, c) into hResult keyed by cell id.
            ' Conditions whose result is the cell itself are collected first. Then come conditions
            ' that use the cell as a parameter, keyed by each result cell they affect. For a
            ' duplicate id the first node stored is kept.
            Dim fcsAll As XmlElement = fcsAllNode
            Dim fcsNd As XmlElement, fcsRCNode As XmlElement
            Dim fcsNodes As XmlNodeList
            Dim rowIndex As Integer, colIndex As Integer, resultRowBegin As Integer, resultRowEnd As Integer,
                resultColBegin As Integer, resultColEnd As Integer
            Dim resultSh As Integer
            ' Matches condition nodes whose result row and column ranges are exactly r..r and c..c
            ' on sheet sh; each such node is stored under this cell's own id.
            fcsNodes = fcsAll.SelectNodes(ConstantUI.FCROWCOL & sh & ConstantUI.ATTR_RSTROW & r & ConstantUI.MARK_SPLIT &
                                          r & ConstantUI.ATTR_RSTCOL & c & ConstantUI.MARK_SPLIT & c & "']")
            For Each fcsNd In fcsNodes
                Dim cellId As String = PubWeb.joinId(sh, r, c)
                If Not hResult.ContainsKey(cellId) Then
                    hResult.Add(cellId, fcsNd)
                End If
            Next

            ' Builds one XPath predicate with three alternatives for parameter ranges covering (r,
            ' c): an ordinary range and the left and right outer forms. Each alternative closes
            ' itself with MARK_CLOSE, and the final "']" closes the whole predicate.
            Dim sts As String = ConstantUI.FCROWCOL & sh & ConstantUI.ATTR_FCRNG
            sts &= ConstantUI.ATTR_RNGROWBEGIN & r.ToString & ConstantUI.ATTR_RNGROWEND & r.ToString & ConstantUI.ATTR_RNGCOLBEGIN & c.ToString & ConstantUI.ATTR_RNGCOLEND & c.ToString & ConstantUI.MARK_CLOSE '如果不用范围查找，取出同一单元格由于拆分而产生的多个压缩节点
            sts &= ConstantUI.FC_OUTL_ROWBEGIN & r.ToString & ConstantUI.FC_OUTL_ROWEND & r.ToString & ConstantUI.FC_OUTL_COLBEGIN & c.ToString & ConstantUI.FC_OUTL_COLEND & c.ToString & ConstantUI.MARK_CLOSE '取出左外压缩节点
            sts &= ConstantUI.FC_OUTR_ROWBEGIN & r.ToString & ConstantUI.FC_OUTR_ROWEND & r.ToString & ConstantUI.FC_OUTR_COLBEGIN & c.ToString & ConstantUI.FC_OUTR_COLEND & c.ToString & ConstantUI.MARK_CLOSE '取出右外压缩节点
            sts &= "']"

            fcsNodes = fcsAllNode.SelectNodes(sts)

            For Each fcsNd In fcsNodes
                ' Climbs three levels from the matched parameter element to the condition
                ' container that holds the FCRESULTRNG element.
                fcsRCNode = fcsNd.ParentNode.ParentNode.ParentNode
                Dim resultRng As XmlElement = fcsRCNode.SelectSingleNode(ConstantUI.FCRESULTRNG)
                ' A result range covering more than one row or column is narrowed by getResultRng
                ' to the part tied to (r, c). For example, result rows 3..5 in column 2 take this
                ' branch, while a single-cell result takes the Else branch and is stored under its
                ' own id.
                If (CLng(resultRng.GetAttribute(ConstantUI.ATTR_RESULTROWEND)) > CLng(resultRng.GetAttribute(ConstantUI.ATTR_RESULTROWBEG))) Or _
                     (CLng(resultRng.GetAttribute(ConstantUI.ATTR_RESULTCOLEND)) > CLng(resultRng.GetAttribute(ConstantUI.ATTR_RESULTCOLBEG))) Then
                    resultSh = CInt(resultRng.GetAttribute(ConstantUI.ATTR_RESULTSHEET))
                    ' getResultRng returns a rectangle with end values no lower than the begin
                    ' values, so the nested loops run at least once.
                    getResultRng(fcsNd, resultRng, r, c, resultRowBegin, resultColBegin, resultRowEnd, resultColEnd)
                    For rowIndex = resultRowBegin To resultRowEnd
                        For colIndex = resultColBegin To resultColEnd
                            Dim cellId As String = PubWeb.joinId(resultSh, rowIndex, colIndex)
                            If Not hResult.ContainsKey(cellId) Then
                                hResult.Add(cellId, fcsRCNode)
                            End If
                        Next
                    Next
                Else
                    ' The sheet, row and column come straight from the result-range attributes,
                    ' and CLng converts the attribute text before joinId builds the id.
                    Dim cellId As String = PubWeb.joinId(CInt(resultRng.GetAttribute(ConstantUI.ATTR_RESULTSHEET)), CLng( _
                        resultRng.GetAttribute(ConstantUI.ATTR_RESULTROWBEG)), CLng(resultRng.GetAttribute(ConstantUI.ATTR_RESULTCOLBEG)))
                    If Not hResult.ContainsKey(cellId) Then
                        hResult.Add(cellId, fcsRCNode)
                    End If
                End If
            Next
        End Sub

        '获取所有依赖此字段的单元格对应的格式条件或数据验证
        Public Sub getNeedCalCellsByFlds(ByVal fldIds As String, ByRef hFormulaCells As Dictionary(Of String, Integer))
            ' Expands every dependency rectangle recorded under the format item of the given field
            ' ids into single cells. Each cell is then passed to getNeedCalCellsByParam, so
            ' hFormulaCells ends up holding all cells reachable from those fields.
            Dim sh As Integer, rowIndex As Integer, colIndex As Integer, resultRowBegin As Integer, resultRowEnd As Integer _
                , resultColBegin As Integer, resultColEnd As Integer

            ' fldIds is concatenated directly into the XPath, so it has to form valid predicate
            ' text between the ITEM and DEPS fragments.
            Dim nodes As XmlNodeList = Me.fmtItemsNode.SelectNodes(ConstantUI.ITEM & fldIds & ConstantUI.DEPS)
            Dim dep As XmlElement
            For Each dep In nodes
                sh = CInt(dep.GetAttribute(ConstantUI.ATTR_SH))
                ' The attribute strings are converted to Integer implicitly; a missing attribute
                ' yields an empty string, which cannot be converted.
                resultRowBegin = dep.GetAttribute(ConstantUI.ATTR_ROWBEG)
                resultColBegin = dep.GetAttribute(ConstantUI.ATTR_COLBEG)
                resultRowEnd = dep.GetAttribute(ConstantUI.ATTR_ROWEND)
                resultColEnd = dep.GetAttribute(ConstantUI.ATTR_COLEND)
                For rowIndex = resultRowBegin To resultRowEnd
                    For colIndex = resultColBegin To resultColEnd
                        getNeedCalCellsByParam(sh, rowIndex, colIndex, hFormulaCells)
                    Next
                Next
            Next
        End Sub

        '获取所有依赖数组参数的单元格对应的格式条件或数据验证。arrParam结构：arrResult(col, row, sh)
        Public Sub getNeedCalCellsByArrParam(ByRef arrParam As ArrayList, ByRef hFormulaCells As Dictionary(Of String, Integer))
            ' Each entry of arrParam is a Hashtable with a 0-based sheet index and a row and
            ' column number. The sheet is shifted to the 1-based numbering used by the XML queries
            ' before getNeedCalCellsByParam is called.
            Dim c As Integer, r As Integer, param As Hashtable
            For Each param In arrParam
                Dim sh As Integer = CInt(param.Item(ConstantUI.ATTR_SH) + 1)
                r = param.Item(ConstantUI.ATTR_ROW)
                c = param.Item(ConstantUI.ATTR_COL)
                getNeedCalCellsByParam(sh, r, c, hFormulaCells)
            Next
        End Sub

        '获取所有依赖此单元格的单元格对应的格式条件或数据验证
        Public Sub getNeedCalCellsByParam(ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByRef hFormulaCells As Dictionary(Of String, Integer))
            ' With no formula definitions at all, no cell can depend on (sh, r, c), so the
            ' dictionary is left as it is.
            If (Me.tsAllNode.ChildNodes.Count = 0) Then
                Return
            End If
            Dim rowIndex As Integer, colIndex As Integer, resultRowBegin As Integer, resultRowEnd As Integer _
                , resultColBegin As Integer, resultColEnd As Integer
            Dim resultSh As Integer
            Dim nodes As XmlNodeList, par As XmlElement, resultRng As XmlElement
            Dim sts As String = ""
            ' The XPath selects, on sheet sh, every parameter range that contains (r, c) in any of
            ' three forms: plain row/column bounds, left/right outer bounds or top/bottom outer
            ' bounds.
            sts = ConstantUI.DEPCELL & sh & ConstantUI.PARAM_RNG
            sts &= ConstantUI.PARAM_ROWBEG & r.ToString & ConstantUI.MARK_SPLIT & r.ToString & ConstantUI.PARAM_COLBEG & c.ToString & ConstantUI.MARK_SPLIT & c.ToString & ConstantUI.MARK_CLOSE
            sts &= ConstantUI.PARAM_RNGOUTL & r.ToString & ConstantUI.MARK_SPLIT & r.ToString & ConstantUI.PARAM_RNGOUTR & c.ToString & ConstantUI.MARK_SPLIT & c.ToString & ConstantUI.MARK_CLOSE
            sts &= ConstantUI.PARAM_RNGOUTT & r.ToString & ConstantUI.MARK_SPLIT & r.ToString & ConstantUI.PARAM_RNGOUTB & c.ToString & ConstantUI.MARK_SPLIT & c.ToString & ConstantUI.MARK_CLOSE
            sts &= "']"

            nodes = Me.tsAllNode.SelectNodes(sts)
            For Each par In nodes
                ' The parent of a matched parameter range is the result-range element of the
                ' formula that reads this cell.
                resultRng = par.ParentNode
                resultSh = CInt(resultRng.GetAttribute(ConstantUI.ATTR_RESULTSHEET))
                ' A missing end attribute counts as 0, so a result without end bounds is handled
                ' as a single cell in the Else branch.
                If (CLng(IIf(resultRng.HasAttribute(ConstantUI.ATTR_RESULTROWEND), resultRng.GetAttribute(ConstantUI.ATTR_RESULTROWEND), 0)) > CLng(resultRng.GetAttribute(ConstantUI.ATTR_RESULTROWBEG))) _
                 Or (CLng(IIf(resultRng.HasAttribute(ConstantUI.ATTR_RESULTCOLEND), resultRng.GetAttribute(ConstantUI.ATTR_RESULTCOLEND), 0)) > CLng(resultRng.GetAttribute(ConstantUI.ATTR_RESULTCOLBEG))) Then
                    ' Restricts a multi-cell result to the cells actually fed by (r, c); see
                    ' getResultRng.
                    getResultRng(par, resultRng, r, c, resultRowBegin, resultColBegin, resultRowEnd, resultColEnd)
                    For rowIndex = resultRowBegin To resultRowEnd
                        For colIndex = resultColBegin To resultColEnd
                            Dim key As String = PubWeb.joinId(resultSh, rowIndex, colIndex)
                            ' Adding the cell before recursing is what ends the recursion: a cell
                            ' already in the dictionary is never expanded again, so cycles and
                            ' shared dependents are visited once. For example, if A feeds B and B
                            ' feeds C, the call for A adds B, the recursive call for B adds C, and
                            ' the call for C finds no dependents.
                            If Not hFormulaCells.ContainsKey(key) Then
                                ' The stored value is the cell's depth, which doCalculate later
                                ' uses to order evaluation.
                                hFormulaCells.Add(key, getFormulaDeep(rowIndex, colIndex, resultRng))
                                getNeedCalCellsByParam(resultSh, rowIndex, colIndex, hFormulaCells) '递归的函数层次可调整，便于使用缓存
                            End If
                        Next
                    Next
                Else
                    ' Single-cell result: only the begin coordinates are used.
                    resultRowBegin = CInt(resultRng.GetAttribute(ConstantUI.ATTR_RESULTROWBEG))
                    resultColBegin = CInt(resultRng.GetAttribute(ConstantUI.ATTR_RESULTCOLBEG))
                    Dim key As String = PubWeb.joinId(resultSh, resultRowBegin, resultColBegin)
                    If Not hFormulaCells.ContainsKey(key) Then
                        hFormulaCells.Add(key, getFormulaDeep(resultRowBegin, resultColBegin, resultRng))
                        getNeedCalCellsByParam(resultSh, resultRowBegin, resultColBegin, hFormulaCells) '递归的函数层次可调整，便于使用缓存
                    End If
                End If
            Next
        End Sub

        '单元格r,c为undefined返回假
        Public Function cellHasFormula(ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer) As Boolean
            ' Returns True when at least one node under the formula section on sheet sh has a
            ' parameter range whose row bounds are r..r and column bounds are c..c. The query uses
            ' the same prefix pieces as getNeedCalCellsByParam but leaves out the outer-range
            ' forms.
            If Me.tsAllNode.ChildNodes.Count = 0 Then '没有公式的就不进行公式分析
                Return False
            End If
            Dim nodes As XmlNodeList
            Dim sts As String = ""
            sts = ConstantUI.DEPCELL & sh & ConstantUI.PARAM_RNG
            sts &= ConstantUI.PARAM_ROWBEG & r.ToString & ConstantUI.MARK_SPLIT & r.ToString & ConstantUI.MARK_CLOSE
            sts &= ConstantUI.PARAM_COLBEG & c.ToString & ConstantUI.MARK_SPLIT & c.ToString & ConstantUI.MARK_CLOSE
            sts &= "']"
            nodes = Me.tsAllNode.SelectNodes(sts)
            If nodes.Count > 0 Then
                Return True
            End If
            Return False
        End Function

        '获取前置公式的结果范围
        Public Sub getResultRng(ByVal pcNode As XmlElement, ByVal rcNode As XmlElement, ByVal r As Integer, ByVal c As Integer, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer)
            ' The full result range of rcNode is the default answer; the row and column parts are
            ' narrowed separately below only when both the result and the parameter span several
            ' rows or columns.
            r1 = rcNode.GetAttribute(ConstantUI.ATTR_RESULTROWBEG)
            r2 = rcNode.GetAttribute(ConstantUI.ATTR_RESULTROWEND)
            c1 = rcNode.GetAttribute(ConstantUI.ATTR_RESULTCOLBEG)
            c2 = rcNode.GetAttribute(ConstantUI.ATTR_RESULTCOLEND)
            Dim i As Integer

            ' The row narrowing applies only when the result spans more than one row and the
            ' parameter node carries a row-begin attribute.
            If CLng(IIf(rcNode.HasAttribute(ConstantUI.ATTR_RESULTROWEND), rcNode.GetAttribute(ConstantUI.ATTR_RESULTROWEND), 0)) > CLng(rcNode.GetAttribute(ConstantUI.ATTR_RESULTROWBEG)) AndAlso _
                pcNode.Attributes.GetNamedItem(ConstantUI.ATTR_ROWBEG) IsNot Nothing Then
                ' The parameter's own rows must also span several rows, and its min row must be
                ' below its max row; otherwise the full result rows are kept.
                If (CLng(pcNode.GetAttribute(ConstantUI.ATTR_ROWBEG)) < CLng(pcNode.GetAttribute(ConstantUI.ATTR_ROWEND)) And CLng(IIf(pcNode.HasAttribute(ConstantUI.ATTR_RCMINROW), pcNode.GetAttribute(ConstantUI.ATTR_RCMINROW), 0)) < CLng(pcNode.GetAttribute(ConstantUI.ATTR_RCMAXROW))) Then
                    Dim rowBegin As Integer = -1, rowEnd As Integer = -1
                    ' Slides the window [min + i, max + i] over the offsets 0..(max - min) and
                    ' records the first and last offsets whose window contains r. For example,
                    ' with min 2, max 4 and r = 5: i = 0 misses, i = 1 and i = 2 hit. The loop
                    ' then ends with i = 3, so rowBegin = 1 and rowEnd = 2.
                    For i = 0 To (pcNode.GetAttribute(ConstantUI.ATTR_RCMAXROW) - pcNode.GetAttribute(ConstantUI.ATTR_RCMINROW))
                        If (pcNode.GetAttribute(ConstantUI.ATTR_RCMINROW) + i <= r And r <= IIf(pcNode.HasAttribute(ConstantUI.ATTR_RCMAXROW), pcNode.GetAttribute(ConstantUI.ATTR_RCMAXROW), 0) + i) Then
                            If rowBegin = -1 Then
                                rowBegin = i
                            End If
                        Else
                            If rowBegin <> -1 Then
                                rowEnd = i - 1
                                Exit For
                            End If
                        End If
                    Next
                    ' When the hits run to the end of the loop, i has passed the last offset by
                    ' one, so i - 1 is the last hit.
                    If rowBegin <> -1 And rowEnd = -1 Then
                        rowEnd = i - 1
                    End If

                    ' If no offset contains r, both offsets fall back to 0 and the unshifted row
                    ' bounds are used.
                    If (rowBegin = -1) Then rowBegin = 0
                    If (rowEnd = -1) Then rowEnd = 0

                    ' Unlike the default above, the narrowed range is offset from the ROWBEG and
                    ' ROWEND attributes of rcNode, not from its result-range attributes.
                    r1 = rcNode.GetAttribute(ConstantUI.ATTR_ROWBEG) + rowBegin
                    r2 = rcNode.GetAttribute(ConstantUI.ATTR_ROWEND) + rowEnd
                End If
            End If

            ' Same sliding-window narrowing for columns, using the parameter's min and max column
            ' and the column c.
            If CLng(rcNode.GetAttribute(ConstantUI.ATTR_RESULTCOLEND)) > CLng(rcNode.GetAttribute(ConstantUI.ATTR_RESULTCOLBEG)) AndAlso _
                pcNode.Attributes.GetNamedItem(ConstantUI.ATTR_COLBEG) IsNot Nothing _
                    Then
                If (CLng(pcNode.GetAttribute(ConstantUI.ATTR_COLBEG)) < CLng(pcNode.GetAttribute(ConstantUI.ATTR_COLEND))) And _
                    (CLng(pcNode.GetAttribute(ConstantUI.ATTR_RCMINCOL)) < CLng(pcNode.GetAttribute(ConstantUI.ATTR_RCMAXCOL))) Then
                    Dim colBegin As Integer = -1, colEnd As Integer = -1
                    For i = 0 To (pcNode.GetAttribute(ConstantUI.ATTR_RCMAXCOL) - pcNode.GetAttribute(ConstantUI.ATTR_RCMINCOL))
                        If (pcNode.GetAttribute(ConstantUI.ATTR_RCMINCOL) + i <= c And c <= pcNode.GetAttribute(ConstantUI.ATTR_RCMAXCOL) + i) Then
                            If colBegin = -1 Then
                                colBegin = i
                            End If
                        Else
                            If colBegin <> -1 Then
                                colEnd = i - 1
                                Exit For
                            End If
                        End If
                    Next
                    If colBegin <> -1 And colEnd = -1 Then
                        colEnd = i - 1
                    End If
                    If (colBegin = -1) Then colBegin = 0
                    If (colEnd = -1) Then colEnd = 0
                    c1 = rcNode.GetAttribute(ConstantUI.ATTR_COLBEG) + colBegin
                    c2 = rcNode.GetAttribute(ConstantUI.ATTR_COLEND) + colEnd
                End If
            End If
            ' Clamps the ends so the caller's nested loops always cover at least one row and one
            ' column.
            If (r2 < r1) Then
                r2 = r1
            End If
            If (c2 < c1) Then
                c2 = c1
            End If
        End Sub

        '获取后置公式关联的前置公式位置
        Public Sub getParamsRng(ByVal rcNode As XmlElement, ByVal pcNode As XmlElement, ByVal r As Integer, ByVal c As Integer, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer, Optional ByRef formulaIsMergedR As Boolean = False, Optional ByRef formulaIsMergedC As Boolean = False)
            ' For a result cell (r, c), computes the rectangle of parameter cells it reads. The
            ' start is the parameter node's min and max bounds. When both the result and the
            ' parameter span several rows or columns, the bounds are shifted by the cell's offset
            ' inside the result, and the merged flags report that a shift took place.
            Dim isSameFmtBtwnRNC = False
            r1 = IIf(pcNode.GetAttribute(ConstantUI.ATTR_RCMINROW), pcNode.GetAttribute(ConstantUI.ATTR_RCMINROW), 0)
            c1 = IIf(pcNode.GetAttribute(ConstantUI.ATTR_RCMINCOL), pcNode.GetAttribute(ConstantUI.ATTR_RCMINCOL), 0)
            r2 = IIf(pcNode.HasAttribute(ConstantUI.ATTR_RCMAXROW), pcNode.GetAttribute(ConstantUI.ATTR_RCMAXROW), 0)
            c2 = IIf(pcNode.GetAttribute(ConstantUI.ATTR_RCMAXCOL), pcNode.GetAttribute(ConstantUI.ATTR_RCMAXCOL), 0)
            ' Row shift: applies only when rcNode spans several rows and pcNode has a row-begin
            ' attribute.
            If CLng(IIf(rcNode.HasAttribute(ConstantUI.ATTR_ROWEND), rcNode.GetAttribute(ConstantUI.ATTR_ROWEND), 0)) > CLng(rcNode.GetAttribute(ConstantUI.ATTR_ROWBEG)) AndAlso _
                pcNode.Attributes.GetNamedItem(ConstantUI.ATTR_ROWBEG) IsNot Nothing Then
                If (CLng(pcNode.GetAttribute(ConstantUI.ATTR_ROWBEG)) < CLng(pcNode.GetAttribute(ConstantUI.ATTR_ROWEND))) Then
                    ' r1 moves by r's distance from the result's first row and r2 by its distance
                    ' from the result's last row. For example, parameter rows 10..12 with result
                    ' rows 3..5 and r = 4 give r1 = 10 + 4 - 3 = 11 and r2 = 12 + 4 - 5 = 11, so a
                    ' single row is read.
                    r1 = pcNode.GetAttribute(ConstantUI.ATTR_ROWBEG) + r - rcNode.GetAttribute(ConstantUI.ATTR_ROWBEG)
                    formulaIsMergedR = True
                End If
                If (CLng(IIf(pcNode.HasAttribute(ConstantUI.ATTR_ROWBEG), pcNode.GetAttribute(ConstantUI.ATTR_ROWBEG), 0)) < CLng(pcNode.GetAttribute(ConstantUI.ATTR_ROWEND))) Then
                    r2 = IIf(pcNode.HasAttribute(ConstantUI.ATTR_ROWEND), pcNode.GetAttribute(ConstantUI.ATTR_ROWEND), 0) + r - rcNode.GetAttribute(ConstantUI.ATTR_ROWEND)
                    formulaIsMergedR = True
                End If
            End If
            ' Column shift, built the same way from the column attributes and c.
            If CLng(rcNode.GetAttribute(ConstantUI.ATTR_COLEND)) > CLng(rcNode.GetAttribute(ConstantUI.ATTR_COLBEG)) AndAlso _
                pcNode.Attributes.GetNamedItem(ConstantUI.ATTR_COLBEG) IsNot Nothing Then
                If (CLng(pcNode.GetAttribute(ConstantUI.ATTR_COLBEG)) < CLng(pcNode.GetAttribute(ConstantUI.ATTR_COLEND))) Then
                    c1 = pcNode.GetAttribute(ConstantUI.ATTR_COLBEG) + c - rcNode.GetAttribute(ConstantUI.ATTR_COLBEG)
                    formulaIsMergedC = True
                End If
                If (CLng(pcNode.GetAttribute(ConstantUI.ATTR_COLBEG)) < CLng(pcNode.GetAttribute(ConstantUI.ATTR_COLEND))) Then
                    c2 = pcNode.GetAttribute(ConstantUI.ATTR_COLEND) + c - rcNode.GetAttribute(ConstantUI.ATTR_COLEND)
                    formulaIsMergedC = True
                End If
            End If
            ' Clamps the ends so at least one parameter cell is read.
            If (r2 < r1) Then
                r2 = r1
            End If
            If (c2 < c1) Then
                c2 = c1
            End If
        End Sub

        '获取单元格的依赖深度。深度越大，依赖层次越深，被依赖次数可能较少
        Public Shared Function getFormulaDeep(ByVal r As Integer, ByVal c As Integer, ByVal rcNode As XmlElement) As Integer
            ' The depth starts at the node's DEP_VAL (0 when the attribute is absent) and grows by
            ' a step for each row or column the cell lies past the start of a multi-cell result.
            ' For example, DEP_VAL 2, rows 3..7, row step 1 and r = 5 give 2 + (5 - 3) * 1 = 4.
            Dim deep As Integer = IIf(rcNode.HasAttribute(ConstantUI.DEP_VAL), rcNode.GetAttribute(ConstantUI.DEP_VAL), 0)
            Dim dp As Integer = 0
            If CLng(IIf(rcNode.HasAttribute(ConstantUI.ATTR_ROWEND), rcNode.GetAttribute(ConstantUI.ATTR_ROWEND), 0)) > CLng(rcNode.GetAttribute(ConstantUI.ATTR_ROWBEG)) Then
                ' A missing step attribute means cells along that direction share the base depth.
                If (rcNode.Attributes.GetNamedItem(ConstantUI.ATTR_STPROW) IsNot Nothing) Then
                    dp = rcNode.GetAttribute(ConstantUI.ATTR_STPROW)
                Else
                    dp = 0
                End If
                deep = deep + (r - rcNode.GetAttribute(ConstantUI.ATTR_ROWBEG)) * dp
            End If

            If CLng(IIf(rcNode.HasAttribute(ConstantUI.ATTR_COLEND), rcNode.GetAttribute(ConstantUI.ATTR_COLEND), 0)) > CLng(rcNode.GetAttribute(ConstantUI.ATTR_COLBEG)) Then
                If (rcNode.Attributes.GetNamedItem(ConstantUI.ATTR_STPCOL) IsNot Nothing) Then
                    dp = rcNode.GetAttribute(ConstantUI.ATTR_STPCOL)
                Else
                    dp = 0
                End If
                deep = deep + (c - rcNode.GetAttribute(ConstantUI.ATTR_COLBEG)) * dp
            End If
            Return deep
        End Function

        ''' <summary>
        ''' Evaluates the formula of one cell and stores its raw and formatted result in the cell's
        ''' hashtable. sh is declared String but is used both in XPath text and, through implicit
        ''' conversion, in arrayV(sh - 1). needCalcVal tells the caller whether the stored result
        ''' changed.
        ''' </summary>
        Private Sub calcCellFormula(ByVal sh As String, ByVal row As Integer, ByVal col As Integer, ByRef origR As String, ByRef origC As String, Optional ByVal rm As ResourceManager = Nothing, Optional ByRef otRow As Integer = 0, Optional ByRef needCalcVal As Boolean = True)
            Dim sFormula As String
            Dim paramLst As XmlElement
            Dim shtRows As ArrayList
            Dim rowCells As ArrayList
            Dim cellHash As Hashtable

            Dim paramVal As String
            Dim paramVals As String

            ' otRow is reset so a cell without a format item reports 0.
            otRow = 0
            Dim calcType As Integer = 0
            Dim tsPos As XmlElement = Me.tsAllNode
            Dim irow As Integer, icol As Integer
            Dim dataTp As Integer = 0
            Dim paramShIdx As Integer
            Dim paramNode As XmlElement

            Dim paramRNG As XmlElement
            Dim tpRow As Integer, tpCol As Integer
            Dim tpRow1 As Integer, tpCol1 As Integer
            Dim pValue As String = ""
            Dim isDateVal As Boolean
            Dim formulaIsMerged As Boolean
            Dim formulaIsMerged1 As Boolean

            Dim checkResult As Boolean
            Dim tpChk As String

            Dim tpFmtNode As XmlElement
            ' The format item of the cell supplies the calc type passed to the calculator and the
            ' otRow value returned to doCalculate.
            tpFmtNode = Me.fmtItemsNode.SelectSingleNode(ConstantUI.ITEM & sh & ConstantUI.ATTR_RSTROW & row & ConstantUI.MARK_SPLIT & row & ConstantUI.ATTR_RSTCOL & col & ConstantUI.MARK_SPLIT & col & "']")
            If Not tpFmtNode Is Nothing Then
                calcType = tpFmtNode.GetAttribute(ConstantUI.ATTR_CALCTYPE)
                otRow = tpFmtNode.GetAttribute(ConstantUI.ATTR_IFXROWBE)
            End If

            Dim cellNd As XmlElement = tsPos.SelectSingleNode(ConstantUI.CELL & sh.ToString & ConstantUI.ATTR_RSTROW & row.ToString & ConstantUI.MARK_SPLIT & row.ToString & ConstantUI.ATTR_RSTCOL & col.ToString & ConstantUI.MARK_SPLIT & col.ToString & "']")
            ' A cell without a formula node blanks both outputs and returns. needCalcVal is set
            ' to False on this path.
            If (cellNd Is Nothing) Then
                origR = ""
                origC = ""
                needCalcVal = False
                Return
            End If
            ' The formula container sits two levels above the cell node and holds the formula text
            ' and its parameter list.
            Dim rcNode As XmlElement = cellNd.ParentNode.ParentNode
            sFormula = rcNode.SelectSingleNode(ConstantUI.FORMULA).InnerText

            paramLst = rcNode.SelectSingleNode(ConstantUI.PARAMLST)
            ' pValue is the placeholder text of a parameter inside the formula. NEWIDX is the
            ' 1-based sheet of its source cells, and parameters with NEWIDX 0 are left unreplaced.
            For Each paramNode In paramLst.ChildNodes
                pValue = paramNode.InnerText
                paramShIdx = CInt(paramNode.GetAttribute(ConstantUI.ATTR_NEWIDX))

                ' The cell's own parameter range is picked by the parameter's OLDIDX, so each
                ' result cell can read a different source rectangle.
                paramRNG = cellNd.SelectSingleNode(ConstantUI.PARAM_RNG & paramNode.GetAttribute(ConstantUI.ATTR_OLDIDX) & "']")

                checkResult = False
                formulaIsMerged1 = False
                ' checkResult receives the row-shift flag and formulaIsMerged1 the column-shift
                ' flag.
                getParamsRng(cellNd, paramRNG, row, col, tpRow, tpCol, tpRow1, tpCol1, checkResult, formulaIsMerged1) '合并单元格 运算结果数组

                If (paramShIdx <> 0) Then
                    shtRows = arrayV(paramShIdx - 1)
                    ' If a shifted row range runs past the last row held for the source sheet, the
                    ' parameter's full result rows are used instead.
                    If checkResult Then
                        Dim lstRow As Integer = shtRows.Count - 1
                        If (tpRow > lstRow Or tpRow1 > lstRow) Then
                            tpRow = paramRNG.GetAttribute(ConstantUI.ATTR_RESULTROWBEG)
                            tpRow1 = paramRNG.GetAttribute(ConstantUI.ATTR_RESULTROWEND)
                        End If
                    End If

                    ' The column bound is checked against the width of row tpRow, and a column
                    ' range that runs past it falls back to the full result columns.
                    If (formulaIsMerged1) Then
                        Dim lstCol As Integer = CType(shtRows(tpRow), ArrayList).Count - 1
                        If (tpCol > lstCol Or tpCol1 > lstCol) Then
                            tpCol = paramRNG.GetAttribute(ConstantUI.ATTR_RESULTCOLBEG)
                            tpCol1 = paramRNG.GetAttribute(ConstantUI.ATTR_RESULTCOLEND)
                        End If
                    End If
                    paramVals = ""
                    ' Every source cell in the rectangle is converted to formula text and appended
                    ' after MARK_PU, so the placeholder is replaced by a MARK_PU-separated list;
                    ' the leading separator is removed after the loop.
                    For irow = tpRow To tpRow1
                        rowCells = shtRows(irow)
                        For icol = tpCol To tpCol1
                            cellHash = rowCells(icol)
                            paramVal = cellHash.Item(ConstantUI.PARAM_VALUE)
                            isDateVal = False
                            formulaIsMerged = False
                            ' The data type code of the source cell picks the conversion. Code 7
                            ' uses the stored formula text as a string, code 1 is numeric, code 0
                            ' is general, and any other code leaves the value as is unless it is a
                            ' date or non-empty text.
                            dataTp = isString(paramShIdx, irow, icol, Me.fmtItemsNode)
                            If (dataTp = 7) Then
                                paramVal = cellHash.Item(ConstantUI.PARAM_FORMULA)
                                formulaIsMerged = True
                            ElseIf (dataTp = 1) Then
                                ' Numeric text is normalised through CDbl and negatives are
                                ' wrapped in the FK markers. Other non-empty text becomes 0, so a
                                ' numeric parameter never passes arbitrary text to the calculator.
                                If IsNumeric(paramVal) Then
                                    paramVal = CDbl(paramVal).ToString
                                    If CDbl(paramVal) < 0 Then paramVal = ConstantUI.FK_LFT & paramVal & ConstantUI.FK_RT
                                ElseIf (paramVal <> "") Then
                                    paramVal = 0
                                End If
                                ' An empty numeric value becomes 0 when the formula has the
                                ' placeholder directly followed by FK_RT.
                                If (InStr(sFormula, pValue & ConstantUI.FK_RT, vbBinaryCompare) > 0 AndAlso paramVal = "") Then
                                    paramVal = 0
                                End If
                                If (InStr(sFormula, pValue & ConstantUI.FK_LFT, vbBinaryCompare) > 0) Then
                                    If (paramVal = ConstantUI.MK_0ON) Then
                                        paramVal = ConstantUI.MK_0ZR
                                    End If
                                End If
                            ElseIf (dataTp = 0) Then
                                ' A value of three or more characters wrapped in QUES_Mark at both
                                ' ends loses those two characters before it is classified; for
                                ' example, a five-character value keeps its inner three.
                                If (Not (paramVal Is Nothing)) AndAlso paramVal.Length > 2 AndAlso paramVal.Substring(0, 1) = ConstantUI.QUES_Mark AndAlso paramVal.Substring(paramVal.Length - 1, 1) = ConstantUI.QUES_Mark Then
                                    paramVal = paramVal.Substring(1, paramVal.Length - 2)
                                End If
                                If IsNumeric(paramVal) Then
                                    paramVal = CDbl(paramVal).ToString
                                    If CDbl(paramVal) < 0 Then paramVal = ConstantUI.SQ_LFT & paramVal & ConstantUI.SQ_RT
                                ElseIf IsDate(paramVal) Then
                                    paramVal = ConstantUI.SQ_LFT & paramVal & ConstantUI.SQ_RT
                                ElseIf (paramVal <> "") Then
                                    paramVal = ConstantUI.SQ_LFT & paramVal & ConstantUI.SQ_RT
                                End If
                            ElseIf (IsDate(paramVal)) Then
                                If (dataTp = 3) Then
                                    isDateVal = True
                                Else
                                    If (paramVal.Length >= 8) Then
                                        isDateVal = True
                                    Else
                                        formulaIsMerged = True
                                    End If
                                End If
                            ElseIf (paramVal <> "") Then
                                formulaIsMerged = True
                            End If
                            If (isDateVal) Then
                                paramVal = ConstantUI.WH_LFT & paramVal & ConstantUI.WH_RT
                            ElseIf formulaIsMerged Then
                                ' String values pass through PubWeb.instead with mode 2 before
                                ' being wrapped in the RO markers.
                                paramVal = ConstantUI.RO_LFT & PubWeb.instead(paramVal, 2) & ConstantUI.RO_RT
                            End If
                            If Not (dataTp = 3 AndAlso (cellHash.Item(ConstantUI.PARAM_VALUE) Or cellHash.Item(ConstantUI.PARAM_FORMULA)) > 0) Then
                                paramVals = paramVals & ConstantUI.MARK_PU & paramVal
                            End If
                        Next
                    Next
                    If paramVals <> "" Then
                        paramVals = paramVals.Substring(1)
                    End If
                    ' The four marker-wrapped forms of the placeholder are rewritten to the
                    ' range's PARAM_VEROLD value before the bare placeholder is replaced. This
                    ' order matters, because the final Replace would otherwise also hit the
                    ' placeholder inside those marked forms.
                    sFormula = Replace(sFormula, ConstantUI.MARK_1 & pValue & ConstantUI.MARK_2, ConstantUI.MARK_3 & paramRNG.GetAttribute(ConstantUI.PARAM_VEROLD) & ConstantUI.MARK_4, 1, -1, vbBinaryCompare)
                    sFormula = Replace(sFormula, ConstantUI.MARK_5 & pValue & ConstantUI.MARK_6, ConstantUI.MARK_7 & paramRNG.GetAttribute(ConstantUI.PARAM_VEROLD) & ConstantUI.MARK_8, 1, -1, vbBinaryCompare)
                    sFormula = Replace(sFormula, ConstantUI.MARK_9 & pValue & ConstantUI.MARK_A, ConstantUI.MARK_B & paramRNG.GetAttribute(ConstantUI.PARAM_VEROLD) & ConstantUI.MARK_C, 1, -1, vbBinaryCompare)
                    sFormula = Replace(sFormula, ConstantUI.MARK_D & pValue & ConstantUI.MARK_E, ConstantUI.MARK_F & paramRNG.GetAttribute(ConstantUI.PARAM_VEROLD) & ConstantUI.MARK_G, 1, -1, vbBinaryCompare)
                    sFormula = Replace(sFormula, pValue, paramVals, 1, -1, vbBinaryCompare)
                End If
            Next
            If objCal Is Nothing Then
                objCal = New ESCal3.Calculator
            End If
            ' Built-in keyword tokens in the formula are replaced with marker-wrapped text
            ' carrying the current row or column number.
            sFormula = Replace(sFormula, ConstantUI.SHEET_NM, ConstantUI.SH_SCH & row & ConstantUI.WH_RT, 1, -1, CompareMethod.Binary)
            sFormula = Replace(sFormula, ConstantUI.ROW_NUM, ConstantUI.MARK_RH & col & ConstantUI.MARK_SH, 1, -1, CompareMethod.Binary)
            sFormula = Replace(sFormula, ConstantUI.SHT_NUM, ConstantUI.MARK_GS & row & ConstantUI.MARK_HS, 1, -1, CompareMethod.Binary)
            sFormula = Replace(sFormula, ConstantUI.COL_NUM, ConstantUI.MARK_JH & col & ConstantUI.MARK_KH, 1, -1, CompareMethod.Binary)

            If (sFormula IsNot Nothing) Then '去除多余的空格
                sFormula = Regex.Replace(sFormula, ConstantUI.MARK_LH, ConstantUI.MARK_MH)
            End If
            ' The prepared text is evaluated with the calc type from the format item.
            tpChk = objCal.Calculate(sFormula, calcType, False)

            ' Doubled QOT_MK marks are removed from the calculator output before it is stored.
            origR = EsPubFunc.clearDblMarks(tpChk, ConstantUI.QOT_MK)

            ' The hashtable of the target cell provides the style name used for formatting and
            ' keeps the previous results for change detection.
            Dim tpStyleHash As Hashtable = arrayV(sh - 1)(row)(col)
            ' getValByStyle formats origR through the named style and writes the display text into
            ' origC.
            fmt.getValByStyle(CStr(PubWeb.getProp(tpStyleHash, ConstantUI.DEFNM, "")), origR, origC)

            ' In flat-carbon mode a numeric zero result gets no display text, while origR still
            ' keeps the zero.
            If (Me.isFlatCarbon AndAlso IsNumeric(origR) AndAlso origR = 0) Then
                origC = ""
            End If

            ' The cell counts as changed unless both the raw and the display result equal the
            ' stored ones. On a first run the stored items are absent and CStr gives "", so any
            ' non-empty result is pushed. The new values are then stored for the next comparison.
            needCalcVal = Not (CStr(tpStyleHash.Item(ConstantUI.FORMULASTR)) = origR AndAlso CStr(tpStyleHash.Item(ConstantUI.FORMULASTC)) = origC)
            tpStyleHash.Item(ConstantUI.FORMULASTR) = origR
            tpStyleHash.Item(ConstantUI.FORMULASTC) = origC

        End Sub

        '判定原公式里面的参数是否为字符 0 不是，1 是数值 2 字符（非数值） 3   4见 InStr(sFormula, I7row & ConstantUI.FK_RT, vbBinaryCompare)中的判定
        Public Function isString(ByVal index As Integer, ByVal r As Integer, ByVal c As Integer, ByVal tsNode As XmlElement) As Integer
            ' Returns the PARAM_DTTP code of the format item at (index, r, c) under the given
            ' node, with 0 when no node is passed or no item exists. The callers pass
            ' fmtItemsNode, and index is the 1-based sheet number.
            If (tsNode Is Nothing) Then
                Return 0
            End If

            Dim tsPos As XmlElement = tsNode

            Dim tpFmtNode As XmlElement
            tpFmtNode = tsPos.SelectSingleNode(ConstantUI.ITEM & index & ConstantUI.ATTR_RSTROW & r & ConstantUI.MARK_SPLIT & r & ConstantUI.ATTR_RSTCOL & c & ConstantUI.MARK_SPLIT & c & "']")
            If (Not tpFmtNode Is Nothing) Then

                Return tpFmtNode.GetAttribute(ConstantUI.PARAM_DTTP)
            End If
            Return 0
        End Function

        '以下是格式条件、数据验证等对象的对外接口

        '计算指定单元格符合条件的格式条件，范围从索引的范围依次扩大到公共的范围
        Public Sub calFormatConditions(ByVal oFcsNode As XmlElement)

        End Sub

        '获取单元格对应的数据验证
        Public Sub getDataValidationByParam(ByVal dvsAllNode As XmlElement, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByRef hResult As Hashtable)
            ' Collects the validation nodes whose result cell is exactly (sh, r, c) under that
            ' cell's id. For a duplicate id the first node is kept.
            Dim dvsAll As XmlElement = dvsAllNode

            Dim dvNodes As XmlNodeList
            Dim dvNd As XmlElement
            dvNodes = dvsAll.SelectNodes(ConstantUI.DVROWCOL & sh & ConstantUI.ATTR_RSTROW & r & ConstantUI.MARK_SPLIT & r & ConstantUI.ATTR_RSTCOL & c & ConstantUI.MARK_SPLIT & c & "']")
            For Each dvNd In dvNodes
                Dim cellId As String = PubWeb.joinId(sh, r, c)
                If Not hResult.ContainsKey(cellId) Then
                    hResult.Add(cellId, dvNd)
                End If
            Next
        End Sub

        '计算所有单元格的数据验证
        Public Sub appDataValidation(ByRef arrResult As Hashtable, Optional ByVal dvsAllNode As XmlElement = Nothing)
            ' Without an explicit section the validation section located by the constructor is
            ' used.
            If dvsAllNode Is Nothing Then
                dvsAllNode = Me.dvsAllNode
            End If
            Dim dvNds As XmlElement, rstNode As XmlElement
            Dim resultHash As Hashtable
            Dim columnIndex As Integer, rowIndex As Integer, thisSh As Integer

            ' Each child describes one validated cell. DVCELLSS gives its 1-based sheet and its
            ' row and column, and calDataValidation adds the outcome to arrResult under the
            ' 0-based sheet id that is checked right after.
            For Each dvNds In dvsAllNode.ChildNodes
                rstNode = dvNds.SelectSingleNode(ConstantUI.DVCELLSS)
                thisSh = CInt(rstNode.GetAttribute(ConstantUI.SHTIDX))
                rowIndex = CInt(rstNode.GetAttribute(ConstantUI.ATTR_ROW))
                columnIndex = CInt(rstNode.GetAttribute(ConstantUI.ATTR_COL))
                calDataValidation(dvsAllNode, arrResult, thisSh, rowIndex, columnIndex)
                resultHash = arrResult(PubWeb.joinId(CInt(thisSh - 1), CInt(rowIndex), CInt(columnIndex)))
                If (Not resultHash Is Nothing) AndAlso resultHash.Item(ConstantUI.DVIFTRUE) Then '数据验证为false + 选项指定数据不正确时显示样式 为隐藏，则删除该值
                    arrResult.Remove(PubWeb.joinId(CInt(thisSh - 1), CInt(rowIndex), CInt(columnIndex)))
                End If
            Next
        End Sub

        '计算单个单元格的数据验证，删除 印数据并显示 的结果，不删除 隐藏 的结果
        Public Sub calDataValidation(ByVal dvsAllNode As XmlElement, ByRef arrResult As Hashtable, ByVal sh As Integer, ByVal thisR As Integer, ByVal thisC As Integer)
            ' Checks every rule that applies to cell (sh, thisR, thisC) against the cell's COMPVAL
            ' and records the outcome with PubWeb.PushDv. The first failing type check stops the
            ' remaining rules; otherwise condValue holds the result of the last rule evaluated.
            Dim modeValue As eDvExpMode
            Dim tipStyle As eDvTpp
            Dim p1DataVal As Object = Nothing
            Dim p2DataVal As Object = Nothing
            ' getDvsNode appends cloned nodes to the tree it is given; passing a deep clone
            ' (XmlNode.Clone copies the whole subtree) keeps those additions out of the template.
            Dim newDvsAllNode As XmlElement = CType(getDvsNode(CType(dvsAllNode.Clone(), XmlElement), sh, thisR, thisC), XmlElement)
            '克隆参数原始节点（参数不一定在同一个节点下）或保存相同的参数节点，有多个子节点，确定 跟此单元格相关的 数据验证节点
            If (newDvsAllNode Is Nothing) Then
                Return
            End If
            Dim operMode As Integer
            Dim dvExpNd As XmlElement = CType(newDvsAllNode.SelectSingleNode(ConstantUI.DVSMODE), XmlElement)
            Dim deExpMod As XmlElement

            Dim condValue As Boolean = True
            ' SHTIDX is 1-based in the XML; the 0-based value indexes arrayV and is also the sheet
            ' passed to PushDv.
            Dim shtIdx As Integer = CInt(dvExpNd.GetAttribute(ConstantUI.SHTIDX) - 1)
            Dim modeArr As ArrayList

            Dim resultRowBegin As Integer, resultColBegin As Integer, resultRowEnd As Integer, resultColEnd As Integer
            Dim rowIndex As Integer, colIndex As Integer
            Dim dvSingle As ArrayList
            Dim tpHash5 As Hashtable

            ' The range is the single target cell, so the row and column loops below run exactly
            ' once.
            resultRowBegin = thisR
            resultRowEnd = thisR
            resultColBegin = thisC
            resultColEnd = thisC
            Dim param1 As String = String.Empty
            Dim param2 As String = String.Empty
            Dim param1FormulaResult As String = String.Empty
            Dim param2FormulaResult As String = String.Empty
            Dim param1IsAll As Boolean = True
            Dim IsFormulaP1 As Boolean = False
            Dim IsFormulaP2 As Boolean = False
            Dim enableMode As eValidationType = eValidationType.dtNull
            modeArr = arrayV(shtIdx)
            For rowIndex = resultRowBegin To resultRowEnd
                dvSingle = modeArr(rowIndex)
                For colIndex = resultColBegin To resultColEnd
                    tpHash5 = dvSingle(colIndex)
                    Dim dataType As Integer = 0

                    ' Every rule expression in the cell-specific node is checked against the same
                    ' cell value.
                    For Each deExpMod In newDvsAllNode.SelectNodes(ConstantUI.RxCcDVS)
                        Dim cellVal As Object = tpHash5(ConstantUI.COMPVAL)

                        param1 = deExpMod.GetAttribute(ConstantUI.PARAM1)
                        param2 = deExpMod.GetAttribute(ConstantUI.PARAM2)
                        modeValue = PubWeb.GetXmlAttrInt(deExpMod, ConstantUI.ATTR_MODE, 0)
                        param1FormulaResult = deExpMod.GetAttribute(ConstantUI.PARAM1FML)
                        param2FormulaResult = deExpMod.GetAttribute(ConstantUI.PARAM2FML)
                        param1IsAll = deExpMod.GetAttribute(ConstantUI.ALLPLBR)
                        IsFormulaP1 = deExpMod.GetAttribute(ConstantUI.P1ISFML)
                        IsFormulaP2 = deExpMod.GetAttribute(ConstantUI.P2ISFML)
                        tipStyle = CType(CInt(deExpMod.GetAttribute(ConstantUI.DVTP)), eDvTpp)
                        ' When the ALLPLBR flag is true, an empty cell value skips the rule
                        ' entirely.
                        If param1IsAll AndAlso String.IsNullOrEmpty(cellVal) Then
                            Continue For
                        End If

                        ' An empty type attribute means dtNull, for which no type check or
                        ' comparison is done.
                        enableMode = IIf(deExpMod.GetAttribute(ConstantUI.ATTR_DVTYP) = "", eValidationType.dtNull, deExpMod.GetAttribute(ConstantUI.ATTR_DVTYP))

                        ' The type check comes first: a value of the wrong kind sets condValue to
                        ' False and leaves the rule loop. A passing value is converted so the
                        ' later comparison works on numbers or dates, and dataType is set to the
                        ' type code passed on to calcParamFormula.
                        Select Case enableMode
                            Case eValidationType.dtNull
                            Case eValidationType.dtInt
                                dataType = 1
                                If Not NumberCheck.IsWholeNumber(cellVal) Then
                                    condValue = False
                                    Exit For
                                End If
                                cellVal = CLng(cellVal)
                            Case eValidationType.dtDecimal
                                dataType = 1
                                If Not IsNumeric(cellVal) Then
                                    condValue = False
                                    Exit For
                                End If
                                cellVal = CDbl(cellVal)
                            Case eValidationType.dtDateTime
                                dataType = 3
                                If Not IsDate(cellVal) Then
                                    condValue = False
                                    Exit For
                                End If
                                If IsDate(cellVal) Then
                                    cellVal = CDate(cellVal)
                                End If
                            Case eValidationType.dtTime
                                dataType = 3
                                If Not IsDate(cellVal) Then
                                    condValue = False
                                    Exit For
                                End If
                                If IsDate(cellVal) Then
                                    cellVal = CDate(cellVal)
                                End If
                            ' For text-length rules the value compared is the length of the text,
                            ' so a limit such as "between 2 and 5" is checked numerically.
                            Case eValidationType.dtTextLength
                                dataType = 1
                                cellVal = CStr(cellVal).Length
                            Case eValidationType.dtList
                            Case eValidationType.dtLogical
                                dataType = 4
                        End Select

                        operMode = CInt(deExpMod.GetAttribute(ConstantUI.ATTR_OPER))
                        '（要取同一个单元格的节点，因为同一个参数可能有不同的位置，不能去掉此段代码）参数1
                        If (Not (deExpMod.SelectSingleNode(ConstantUI.PARAM1P) Is Nothing)) Then
                            ' p1DataVal is evaluated for this exact cell. When a rule has no
                            ' PARAM1P node, p1DataVal keeps the value from the previous rule, or
                            ' Nothing for the first rule.
                            p1DataVal = calcParamFormula(deExpMod.SelectSingleNode(ConstantUI.PARAM1P), dataType, sh, rowIndex, colIndex)
                        End If

                        If (dataType = 3 AndAlso IsDate(p1DataVal)) Then
                            p1DataVal = CDate(p1DataVal)
                        End If
                        ' For numeric rules a parameter that is not numeric is compared as 0.
                        If (dataType = 1) Then
                            If (IsNumeric(p1DataVal)) Then
                                p1DataVal = CDbl(p1DataVal)
                            Else
                                p1DataVal = 0
                            End If
                        End If
                        Select Case enableMode
                            Case eValidationType.dtInt, eValidationType.dtDateTime, eValidationType.dtDecimal, eValidationType.dtTextLength, eValidationType.dtTime
                                ' Only between and not-between rules need the second parameter,
                                ' which is converted the same way as the first.
                                If (operMode = eDvExpMode.betw Or operMode = eDvExpMode.nbet) Then
                                    '（要取同一个单元格的节点，因为同一个参数可能有不同的位置，不能去掉此段代码）参数2
                                    If (Not (deExpMod.SelectSingleNode(ConstantUI.PARAM2P) Is Nothing)) Then
                                        p2DataVal = calcParamFormula(deExpMod.SelectSingleNode(ConstantUI.PARAM2P), dataType, sh, rowIndex, colIndex)
                                    End If
                                    If (dataType = 3 AndAlso IsDate(p2DataVal)) Then
                                        p2DataVal = CDate(p2DataVal)
                                    End If
                                    If (dataType = 1) Then
                                        If (IsNumeric(p2DataVal)) Then
                                            p2DataVal = CDbl(p2DataVal)
                                        Else
                                            p2DataVal = 0
                                        End If
                                    End If
                                End If
                                ' When the text of the cell value followed by p1 equals D_ON, the
                                ' cell value is replaced by p1.
                                If (CStr(cellVal) & CStr(p1DataVal) = ConstantUI.D_ON) Then
                                    cellVal = p1DataVal
                                End If

                                Select Case operMode
                                    Case eDvExpMode.betw
                                        If (CStr(p2DataVal) & CStr(p1DataVal) = ConstantUI.D_ON) Then
                                            p2DataVal = p1DataVal
                                        End If
                                        ' Comparisons are late bound on the converted values. For
                                        ' example, between 1 and 10 with cellVal 5 gives True, and
                                        ' not-between with the same bounds gives False.
                                        condValue = (cellVal >= p1DataVal) And (cellVal <= p2DataVal)
                                    Case eDvExpMode.eqal
                                        condValue = (cellVal = p1DataVal)
                                    Case eDvExpMode.Grea
                                        condValue = cellVal > p1DataVal
                                    Case eDvExpMode.GtOE
                                        condValue = cellVal >= p1DataVal
                                    Case eDvExpMode.ltth
                                        condValue = cellVal < p1DataVal
                                    Case eDvExpMode.ltOe
                                        condValue = cellVal <= p1DataVal
                                    Case eDvExpMode.nbet
                                        If (CStr(p2DataVal) & CStr(p1DataVal) = ConstantUI.D_ON) Then
                                            p2DataVal = p1DataVal
                                        End If
                                        condValue = (cellVal < p1DataVal) Or (cellVal > p2DataVal)
                                    Case eDvExpMode.neql
                                        condValue = cellVal <> p1DataVal
                                    Case Else
                                End Select
                            Case eValidationType.dtNull, eValidationType.dtList

                            ' Logical rules look only at p1. Numeric text goes through CBool (0
                            ' gives False, other numbers True), "TRUE" or "FALSE" in any letter
                            ' case give their value, and any other text or a conversion error
                            ' gives True.
                            Case eValidationType.dtLogical
                                Try
                                    Dim tag As String = p1DataVal
                                    If IsNumeric(tag) Then
                                        condValue = CBool(tag)
                                    Else
                                        ' 将逻辑型字符TRUE或FALSE转化成逻辑表达式
                                        If (String.Compare(tag, "TRUE", True) = 0 OrElse String.Compare(tag, "FALSE", True) = 0) Then
                                            condValue = CBool(tag)
                                        Else
                                            condValue = True  '对于非逻辑型的数值返回TRUE
                                        End If
                                    End If
                                Catch ex As Exception
                                    condValue = True
                                End Try
                        End Select
                    Next

                    '（根据不同的数据验证模式以及OK、确定表达式，禁止模式输入等来依次检查或显示或删除错误值）,依次遍历每个参考单元格并记录结果
                    If Not TypeName(condValue) = "Object" Then
                        ' The outcome is recorded with the parameters and tip style of the last
                        ' rule read for the cell.
                        PubWeb.PushDv(arrResult, shtIdx, rowIndex, colIndex, param1, param2, modeValue, param1FormulaResult, param2FormulaResult, _
                        param1IsAll, IsFormulaP1, IsFormulaP2, tipStyle, condValue)
                    End If
                Next
            Next
        End Sub

        '获取指定的单元格对应的验证节点克隆节点（只要一个相应的子节点）
        Private Function getDvsNode(ByVal dvsAllNode As XmlElement, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer)
            ' Finds, in the given validation tree, the container node that applies to (sh, r, c)
            ' and returns it. It first tries a node for the cell itself, then searches earlier
            ' cells. Found nodes may get cloned parameter nodes appended to their DVSMODE child,
            ' which is why the caller passes a clone.
            Dim tempCol As Integer
            Dim tempRow As Integer
            Dim tempDvaNode As XmlElement
            Dim dvAllNd As XmlElement = Nothing
            tempRow = r
            tempCol = c

            Dim dvsAll As XmlElement = dvsAllNode
            Dim dvNodes As XmlNodeList
            Dim dvHav As XmlElement, dvaDv As XmlElement, dvNd As XmlElement
            Dim tempRowFirst As Integer

            '先假设参数是当前单元格，取同一个单元格的节点
            dvHav = dvsAll.SelectSingleNode(ConstantUI.DVROWCOL & sh & ConstantUI.ATTR_RSTROW & r & ConstantUI.MARK_SPLIT & r & ConstantUI.ATTR_RSTCOL & c & ConstantUI.MARK_SPLIT & c & "']")

            ' A node for the cell itself was found. If its container already holds rule
            ' expressions it is returned unchanged; otherwise the nodes next to this cell's
            ' parameter entry are cloned into the container.
            If (Not dvHav Is Nothing) Then

                dvAllNd = dvHav.ParentNode

                dvNodes = dvAllNd.SelectNodes(ConstantUI.RxCcDVS)
                If (dvNodes.Count > 0) Then
                    Return dvAllNd
                Else '克隆参数原始节点（参数不一定在同一个节点下）或保存相同的参数节点，有多个子节点
                    dvaDv = dvsAll.SelectSingleNode(ConstantUI.DVPARAMCELL & sh & ConstantUI.ATTR_RSTROW & r & ConstantUI.MARK_SPLIT & r & _
                    ConstantUI.ATTR_RSTCOL & c & ConstantUI.MARK_SPLIT & c & "']")
                    ' The nodes copied are all children of the element three levels above the
                    ' parameter-cell entry.
                    dvNodes = dvaDv.ParentNode.ParentNode.ParentNode.ChildNodes
                    tempDvaNode = dvAllNd.SelectSingleNode(ConstantUI.DVSMODE)
                    For Each dvNd In dvNodes
                        tempDvaNode.AppendChild(dvNd.Clone)
                    Next

                    Return dvAllNd
                End If
            Else '参数取不同的单元格，定位到指定的单元格（不超过当前单元格）
                ' No node for the cell itself. When the column has any validation node, rows above
                ' are searched one by one in the same column; otherwise columns to the left are
                ' tried, and each is scanned from the original row upward. For example, (5, 3)
                ' with no match in column 3 checks (5, 2), then rows 4 down to 0 of column 2, then
                ' column 1 from row 5.
                dvHav = dvsAll.SelectSingleNode(ConstantUI.DVROWCOL & sh & ConstantUI.ATTR_RSTCOL & c & "']")
                If (Not dvHav Is Nothing) Then '先在同一列中向上查找
                    dvHav = Nothing
                    While (dvHav Is Nothing AndAlso tempRow > 0)
                        tempRow = tempRow - 1
                        dvHav = getPreFormulaNode(dvsAllNode, sh, tempRow, tempCol)
                    End While
                Else '逐列向左查找

                    dvHav = Nothing
                    tempRowFirst = tempRow
                    While (dvHav Is Nothing AndAlso tempCol > 0)
                        tempCol = tempCol - 1
                        dvHav = getPreFormulaNode(dvsAllNode, sh, tempRowFirst, tempCol)
                        tempRow = tempRowFirst
                        While (dvHav Is Nothing AndAlso tempRow > 0)
                            tempRow = tempRow - 1
                            dvHav = getPreFormulaNode(dvsAllNode, sh, tempRow, tempCol)
                        End While
                    End While
                End If

                ' Nothing found: the caller treats this as "no validation for this cell" and
                ' returns.
                If (dvHav Is Nothing) Then
                    Return Nothing
                Else

                    dvAllNd = dvHav.ParentNode
                    ' The parameter entry is still looked up at the original (r, c), not at the
                    ' earlier cell where the rule was found.
                    dvaDv = dvsAllNode.SelectSingleNode(ConstantUI.DVPARAMCELL & sh & ConstantUI.ATTR_RSTROW & r & ConstantUI.MARK_SPLIT & r & _
                    ConstantUI.ATTR_RSTCOL & c & ConstantUI.MARK_SPLIT & c & "']")
                    dvNodes = dvaDv.ParentNode.ParentNode.ParentNode.ChildNodes
                    tempDvaNode = dvAllNd.SelectSingleNode(ConstantUI.DVSMODE)

                    '克隆参数有效范围包括此节点的子节点，有多个子节点
                    For Each dvNd In dvNodes
                        tempDvaNode.AppendChild(dvNd.Clone)
                    Next
                    Return dvAllNd
                End If
            End If
        End Function

        '获取后置公式需要的前置公式结果范围
        Private Function calcParamFormula(ByVal rcNode As XmlElement, ByVal dataType As Integer, ByVal sh As Integer, ByVal row As Integer, ByVal col As Integer)
            ' Evaluates one parameter formula node for cell (sh, row, col) with the same
            ' placeholder substitution as calcCellFormula. It returns the calculator result
            ' without doubled quote marks, or "" when the node has no entry for this cell.
            Dim colBegin As Integer, colEnd As Integer, rowBegin As Integer, rowEnd As Integer
            Dim shtRows As ArrayList
            Dim rowCells As ArrayList
            Dim mergedC As Boolean, mergedR As Boolean
            Dim iRow As Integer
            Dim dataTp As Integer = 0
            Dim iCol As Integer, maxCol As Integer, maxRow As Integer
            Dim calc As ESCal3.Calculator
            Dim cellHash As Hashtable
            Dim paramNode As XmlElement, paramLst As XmlElement, paramRng As XmlElement, cellNode As XmlElement
            Dim formulaStr As String
            Dim paramShIdx As Integer
            Dim paramVals As String, pValue As String, ret As String, paramVal As String
            Dim isDateVal As Boolean, isStrVal As Boolean

            ' The node must list this cell among its parameter cells, otherwise there is nothing
            ' to evaluate for it.
            cellNode = rcNode.SelectSingleNode(ConstantUI.PL_SHUT & sh.ToString & ConstantUI.ATTR_RSTROW & row.ToString & ConstantUI.MARK_SPLIT & row.ToString & _
                ConstantUI.ATTR_RSTCOL & col.ToString & ConstantUI.MARK_SPLIT & col.ToString & "']")

            If cellNode Is Nothing Then
                Return ""
            End If

            formulaStr = rcNode.SelectSingleNode(ConstantUI.FORMULA).InnerText
            paramLst = rcNode.SelectSingleNode(ConstantUI.PARAMLST)

            For Each paramNode In paramLst.ChildNodes
                pValue = paramNode.InnerText
                paramShIdx = CInt(paramNode.GetAttribute(ConstantUI.ATTR_NEWIDX))
                paramRng = cellNode.SelectSingleNode(ConstantUI.PARAM_RNG & paramNode.GetAttribute(ConstantUI.ATTR_OLDIDX) & "']")

                mergedR = False
                mergedC = False
                ' mergedR and mergedC receive the row and column shift flags used for the bounds
                ' checks below.
                getParamsRng(cellNode, paramRng, row, col, rowBegin, colBegin, rowEnd, colEnd, mergedR, mergedC)

                If paramShIdx <> 0 Then
                    shtRows = arrayV(paramShIdx - 1)

                    If mergedR Then
                        maxRow = shtRows.Count - 1
                        If rowBegin > maxRow OrElse rowEnd > maxRow Then
                            rowBegin = paramRng.GetAttribute(ConstantUI.ATTR_RESULTROWBEG)
                            rowEnd = paramRng.GetAttribute(ConstantUI.ATTR_RESULTROWEND)
                        End If
                    End If

                    If mergedC Then
                        ' Column bounds are checked against the width of row rowBegin of the
                        ' source sheet.
                        maxCol = CType(shtRows(rowBegin), ArrayList).Count - 1
                        If colBegin > maxCol OrElse colEnd > maxCol Then
                            colBegin = paramRng.GetAttribute(ConstantUI.ATTR_RESULTCOLBEG)
                            colEnd = paramRng.GetAttribute(ConstantUI.ATTR_RESULTCOLEND)
                        End If
                    End If

                    paramVals = ""
                    For iRow = rowBegin To rowEnd
                        rowCells = shtRows(iRow)

                        For iCol = colBegin To colEnd
                            cellHash = rowCells(iCol)
                            paramVal = cellHash.Item(ConstantUI.PARAM_VALUE)

                            isDateVal = False
                            isStrVal = False
                            ' The same type codes and conversions as in calcCellFormula are
                            ' applied, so parameter values have the same form in both paths.
                            dataTp = isString(paramShIdx, iRow, iCol, Me.fmtItemsNode)

                            If dataTp = 7 Then
                                paramVal = cellHash.Item(ConstantUI.PARAM_FORMULA)
                                isStrVal = True
                            ElseIf dataTp = 1 Then

                                If IsNumeric(paramVal) Then
                                    paramVal = CDbl(paramVal).ToString

                                    If CDbl(paramVal) < 0 Then
                                        paramVal = ConstantUI.FK_LFT & paramVal & ConstantUI.FK_RT
                                    End If
                                ElseIf (paramVal <> "") Then
                                    paramVal = 0
                                End If

                                If InStr(formulaStr, pValue & ConstantUI.FK_RT, vbBinaryCompare) > 0 AndAlso paramVal = "" Then
                                    paramVal = 0
                                End If
                                If InStr(formulaStr, pValue & ConstantUI.FK_LFT, vbBinaryCompare) > 0 Then
                                    If (paramVal = ConstantUI.MK_0ON) Then
                                        paramVal = ConstantUI.MK_0ZR
                                    End If
                                End If
                            ElseIf dataTp = 0 Then

                                If Not (paramVal Is Nothing) AndAlso paramVal.Length > 2 AndAlso paramVal.Substring(0, 1) = ConstantUI.QUES_Mark AndAlso paramVal.Substring(paramVal.Length - 1, 1) = ConstantUI.QUES_Mark Then
                                    paramVal = paramVal.Substring(1, paramVal.Length - 2)
                                End If

                                If IsNumeric(paramVal) Then
                                    paramVal = CDbl(paramVal).ToString

                                    If CDbl(paramVal) < 0 Then
                                        paramVal = ConstantUI.SQ_LFT & paramVal & ConstantUI.SQ_RT
                                    End If
                                ElseIf IsDate(paramVal) Then
                                    paramVal = ConstantUI.SQ_LFT & paramVal & ConstantUI.SQ_RT
                                ElseIf (paramVal <> "") Then
                                    paramVal = ConstantUI.SQ_LFT & paramVal & ConstantUI.SQ_RT
                                End If
                            ElseIf IsDate(paramVal) Then
                                If dataTp = 3 Then
                                    isDateVal = True
                                Else
                                    If (paramVal.Length >= 8) Then
                                        isDateVal = True
                                    Else
                                        isStrVal = True
                                    End If

                                End If
                            ElseIf paramVal <> "" Then
                                isStrVal = True

                            End If
                            If isDateVal Then
                                paramVal = ConstantUI.WH_LFT & paramVal & ConstantUI.WH_RT
                            ElseIf isStrVal Then
                                paramVal = ConstantUI.RO_LFT & PubWeb.instead(paramVal, 2) & ConstantUI.RO_RT
                            End If

                            If Not (dataTp = 3 AndAlso (cellHash.Item(ConstantUI.PARAM_VALUE) OrElse cellHash.Item(ConstantUI.PARAM_FORMULA)) > 0) Then
                                paramVals = paramVals & ConstantUI.MARK_PU & paramVal
                            End If
                        Next
                    Next

                    If paramVals <> "" Then
                        paramVals = paramVals.Substring(1)
                    End If

                    ' Marked placeholder forms are rewritten before the bare placeholder, in the
                    ' same order as in calcCellFormula.
                    formulaStr = Replace(formulaStr, ConstantUI.MARK_1 & pValue & ConstantUI.MARK_2, ConstantUI.MARK_3 & paramRng.GetAttribute(ConstantUI.PARAM_VEROLD) & ConstantUI.MARK_4, 1, -1, vbBinaryCompare)
                    formulaStr = Replace(formulaStr, ConstantUI.MARK_5 & pValue & ConstantUI.MARK_6, ConstantUI.MARK_7 & paramRng.GetAttribute(ConstantUI.PARAM_VEROLD) & ConstantUI.MARK_8, 1, -1, vbBinaryCompare)
                    formulaStr = Replace(formulaStr, ConstantUI.MARK_9 & pValue & ConstantUI.MARK_A, ConstantUI.MARK_B & paramRng.GetAttribute(ConstantUI.PARAM_VEROLD) & ConstantUI.MARK_C, 1, -1, vbBinaryCompare)
                    formulaStr = Replace(formulaStr, ConstantUI.MARK_D & pValue & ConstantUI.MARK_E, ConstantUI.MARK_F & paramRng.GetAttribute(ConstantUI.PARAM_VEROLD) & ConstantUI.MARK_G, 1, -1, vbBinaryCompare)
                    formulaStr = Replace(formulaStr, pValue, paramVals, 1, -1, vbBinaryCompare)
                End If

            Next

            ' A new calculator is created for each call, whereas calcCellFormula reuses objCal.
            calc = New ESCal3.Calculator()

            formulaStr = Replace(formulaStr, ConstantUI.SHEET_NM, ConstantUI.SH_SCH & row & ConstantUI.WH_RT, 1, -1, CompareMethod.Binary)
            formulaStr = Replace(formulaStr, ConstantUI.ROW_NUM, ConstantUI.MARK_RH & col & ConstantUI.MARK_SH, 1, -1, vbBinaryCompare)
            formulaStr = Replace(formulaStr, ConstantUI.SHT_NUM, ConstantUI.MARK_GS & row & ConstantUI.MARK_HS, 1, -1, vbBinaryCompare)
            formulaStr = Replace(formulaStr, ConstantUI.COL_NUM, ConstantUI.MARK_JH & col & ConstantUI.MARK_KH, 1, -1, vbBinaryCompare)

            ' A formula without parameters that is itself a date for a date rule is wrapped in the
            ' WH markers unless it already contains WH_LFT, so the calculator receives it as a
            ' date literal.
            If paramLst.ChildNodes.Count = 0 AndAlso dataType = 3 AndAlso IsDate(formulaStr) AndAlso formulaStr.IndexOf(ConstantUI.WH_LFT) < 0 Then
                formulaStr = ConstantUI.WH_LFT & formulaStr & ConstantUI.WH_RT
            End If
            formulaStr = Trim(formulaStr)
            ' dataType, set by calDataValidation from the rule's type, is passed as the calc type.
            ret = calc.Calculate(formulaStr, dataType, False)
            calc = Nothing

            Return EsPubFunc.clearDblMarks(ret, ConstantUI.QOT_MK)
        End Function

        '获取后置公式的前置公式
        Private Function getPreFormulaNode(ByVal rcNode As XmlElement, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer) As XmlElement

            ' Looks for the parameter-cell entry at (r, c) on sheet sh that also meets the EFXPFN
            ' condition; getDvsNode uses it to step back through earlier cells.
            Dim paramNode As XmlElement
            '获取指定的公式项目的前置公式的参考单元格XML对象
            paramNode = rcNode.SelectSingleNode(ConstantUI.PL_SHUT & sh & ConstantUI.CRR_DUT & r & ConstantUI.CRR_DUC & c & ConstantUI.EFXPFN)
            Return paramNode
        End Function

        ''' <summary>
        ''' Number checks used by the data-validation whole-number rule.
        ''' </summary>
        Private Class NumberCheck
            ''' <summary>
            ''' Matches an optional sign, digits, an optional dot and only zeros after it: "12",
            ''' "-7." and "12.00" match, while "12.5" does not.
            ''' </summary>
            Const INT_PATTERN As String = "^[+-]?[0-9]*[.]?0*$"
            Private Shared intRegex As Regex = New Regex(INT_PATTERN)
            Public Shared Function IsWholeNumber(ByVal v As Object) As Boolean
                Try
                    If Not IsNumeric(v) Then
                        Return False
                    End If
                    ' True only when rounding to Long does not change the value: "3.0" gives True
                    ' and "2.5" gives False. A value too large for Long throws in CLng, and the
                    ' Catch turns that into False.
                    Return (CDbl(v) = CLng(v))
                Catch
                    Return False
                End Try
            End Function
            Public Shared Function IsIntegerText(ByVal v As Object) As Boolean
                If Not IsNumeric(v) Then
                    Return False
                End If
                ' Non-numeric input returns before the regex, so only numeric text is matched
                ' against the pattern after trimming.
                Return intRegex.IsMatch(Trim(v))
            End Function
        End Class

    End Class
End Namespace
