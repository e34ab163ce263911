' Turns worksheet cells into XML elements, all created through moXML. f_createCellNode appends one
' "c" element under csNode for each cell worth keeping, handling a merged range only once from its
' top-left cell and attaching a value and a style id looked up through f_getCellCss.
' f_getFormula_cell and f_getFormula_fld append "fm" elements under fsNode, each holding the R1C1
' formula text, a "rcs/rc" cell reference numbered from the module counter mlRcI, and "pas"
' parameters filled by fs_getSpec. fs_mergeRc later widens such an rc range when an adjacent range
' follows, moving the positions of relative parameters by the same amount.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Imports System.Xml
Imports ADODB
Imports System.Windows.Forms
Imports EXCEL = Microsoft.Office.Interop.Excel

Partial Module modGetWebContent
    '-------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------
    '--------------------------------------------------------------------------------------
    '新建單元格節點
    Private Function f_createCellNode(ByVal sheetId As Integer, ByVal c As Excel.Range, _
                                    ByRef csNode As XmlElement, ByRef cssNode As XmlElement, _
                                    Optional ByRef inFld As Boolean = False, Optional ByVal oTs As XmlElement = Nothing, _
                                    Optional ByRef errMsg As String = "", Optional ByRef cssXlId As String = "") As Boolean
        ' Cells inside a merge other than its top-left are skipped entirely. CellInFld decides
        ' whether the cell belongs to a field (iFld > 0), and that decides whether a "c" node, a
        ' "val" child and an "xl" style id are written. cssXlId and inFld report the outcome back
        ' to the caller.
        Dim r As Integer, rMax As Integer
        Dim c1 As Integer, cMax As Integer
        Dim iFld As Integer, tStyle As Integer
        '----------------------------------------------------------------------------
        Dim sXlId As String
        Dim isContent As Boolean, chkCss As Boolean
        '---------------------------------------------------------
        Dim cPre As EXCEL.Range
        Dim oDoc As XmlDocument
        Dim preR As Integer, preC As Integer, preRMax As Integer, preCMax As Integer
        Dim cNode As XmlElement
        Dim vNode As XmlElement
        Dim bIsStyle As Boolean
        '---------------------------------------------------------
        '合併儲存格，只在左上角那格做，其他忽略
        If Not (c.MergeCells.Equals(True) AndAlso (c.Row > c.MergeArea.Row OrElse c.Column > c.MergeArea.Column)) Then
            sXlId = ""
            isContent = False

            '基本單元格樣式設置，合併儲存格左上角要設置樣板
            cPre = c.Cells(1, 1)

            ' CellInFld fills iFld and tStyle through ByRef. If it fails, the function exits
            ' before anything is appended.
            If Not CellInFld(sheetId, c.Row, c.Column, iFld, tStyle, oTs, 0, errMsg) Then Exit Function

            '先判斷是否有內容
            If cPre.Value IsNot Nothing Then
                isContent = True
                ' A whitespace-only value counts as empty for ordinary cells, but a field cell
                ' (iFld <> 0) is still output.
                If Trim(cPre.Value.ToString) = "" Then
                    '空白儲存格視同無內容，資料項則仍輸出
                    If iFld = 0 Then isContent = False
                End If
            End If

            If Not isContent Then
                '無內容的儲存格，若有顯性定義邊框、底紋、公式或為合併儲存格，再判斷是否為資料項
                '-----有顯性定義邊框而本身無內容，則不可忽略 ，如報表模板，可能存在由邊框而非文字組成的橫線或縱線
                With c.MergeArea.Borders
                    ' A blank cell is kept if any outer edge of its merge area has a border, if
                    ' its top-left cell has a formula, if it is merged, or if it has an interior
                    ' pattern, because borders alone can draw template lines.
                    If (Not IsDBNull(.Item(XlBordersIndex.xlEdgeTop).LineStyle) AndAlso CInt(.Item(XlBordersIndex.xlEdgeTop).LineStyle) <> XlLineStyle.xlLineStyleNone) _
                    OrElse (Not IsDBNull(.Item(XlBordersIndex.xlEdgeBottom).LineStyle) AndAlso CInt(.Item(XlBordersIndex.xlEdgeBottom).LineStyle) <> XlLineStyle.xlLineStyleNone) _
                    OrElse (Not IsDBNull(.Item(XlBordersIndex.xlEdgeLeft).LineStyle) AndAlso CInt(.Item(XlBordersIndex.xlEdgeLeft).LineStyle) <> XlLineStyle.xlLineStyleNone) _
                    OrElse (Not IsDBNull(.Item(XlBordersIndex.xlEdgeRight).LineStyle) AndAlso CInt(.Item(XlBordersIndex.xlEdgeRight).LineStyle) <> XlLineStyle.xlLineStyleNone) _
                    OrElse c.Cells(1, 1).hasFormula _
                    OrElse (Not IsDBNull(c.MergeCells) AndAlso CBool(c.MergeCells)) _
                    OrElse CInt(c.Interior.Pattern) <> XlPattern.xlPatternNone Then
                        If Not CellInFld(sheetId, c.Row, c.Column, iFld, tStyle, oTs, 0, errMsg) Then Exit Function
                        ' With iFld = 0 this always gives True. A field cell is kept only when it
                        ' is merged and tStyle is not 1; for example, iFld = 2 on a plain unmerged
                        ' cell gives False.
                        isContent = Not (iFld <> 0 _
                                         AndAlso (IsDBNull(c.MergeCells) OrElse Not CBool(c.MergeCells) OrElse iFld = 0 OrElse tStyle = 1))
                    End If
                End With
            End If
            '要不要新節點，還是要看前面的儲存格背景跟格式
            '先在cssNode裡找，如果有找到，表示已建好底紋邊框的節點
            '合併儲存格只在左上角那一格定樣式

            rMax = c.MergeArea.Row
            ' rMax/cMax hold the merge's top-left row and column, and preRMax/preCMax its
            ' bottom-right. For a merge B2:D3 they are 2, 2, 3, 4; for a single cell all four
            ' coincide.
            cMax = c.MergeArea.Column

            preRMax = c.MergeArea.Row + c.MergeArea.Rows.Count - 1
            preCMax = c.MergeArea.Column + c.MergeArea.Columns.Count - 1
            oDoc = cssNode.OwnerDocument
            '-----------------------------
            chkCss = True
            If iFld > 0 Then
                ' contains() matches iFld as a substring of the flds attribute.
                vNode = cssNode.SelectSingleNode("xl[contains(@flds,'" & iFld & "')]")
                If vNode Is Nothing = False Then
                    f_getCellCss(c.MergeArea.Cells(1, 1), sXlId, cssNode, errMsg, 0, 0, Nothing)
                    '無內容的儲存格
                    If (CType(c.Cells(1, 1), EXCEL.Range).Value Is Nothing) OrElse (CType(c.Cells(1, 1), EXCEL.Range).Value.ToString = "") Then
                        ' An empty, unmerged field cell whose own style id equals the field's xl
                        ' id is dropped along with its style. Any other id forces it to be
                        ' written.
                        If c.MergeCells.Equals(True) = False Then
                            '合併儲存格時不能跳過
                            If sXlId = vNode.GetAttribute("id") Then
                                isContent = False
                                chkCss = False
                            Else
                                isContent = True
                                chkCss = True
                            End If
                        End If
                    End If
                End If
            End If

            If isContent Then
                cNode = moXML.CreateElement("c")
                csNode.AppendChild(cNode)
                With cNode

                    .SetAttribute("r1", rMax)
                    .SetAttribute("c1", cMax)

                    ' r2 and c2 are written only when the range spans more than one row or column,
                    ' so readers must treat missing r2/c2 as equal to r1/c1.
                    If rMax <> preRMax Then
                        .SetAttribute("r2", preRMax)
                    End If

                    If cMax <> preCMax Then
                        .SetAttribute("c2", preCMax)
                    End If

                    If iFld > 0 Then
                        .SetAttribute("inf", iFld)
                    End If
                    '------------------------------------------------------
                    If CType(c.Cells(1, 1), EXCEL.Range).HasFormula Then
                        .SetAttribute("fs", 1)
                    End If
                End With


                '"v"是值，只有當Text不同於Value2，才另存Text
                If Not IsError(cPre.Value) Then
                    If cPre.Value IsNot Nothing Then
                        If cPre.Value.ToString() <> "" Then
                            vNode = moXML.CreateElement("val")
                            cNode.AppendChild(vNode)
                            bIsStyle = False
                            If iFld > 0 Then
                                ' For field cells, tStyle is re-read from the bt attribute of
                                ' oTs's f node with i = iFld. A bt of 3 is the only field case
                                ' that allows date conversion below.
                                tStyle = Integer.Parse(oTs.SelectSingleNode("//f[@i=" & iFld & "]").Attributes("bt").Value)
                                bIsStyle = Not (tStyle = 3)
                            End If
                            With CType(c.Cells(1, 1), EXCEL.Range)
                                ' A value shown as a date but stored as a serial number (Text not
                                ' numeric, Value2 numeric) is converted with F_NumToDate. This
                                ' applies only to non-field cells or fields with bt = 3.
                                If bIsStyle = False AndAlso
                                    ModPubFunc.MyIsDate(.Text) AndAlso
                                    Not IsNumeric(.Text) AndAlso IsNumeric(.Value2) Then
                                    vNode.SetAttribute("v", ModPubFunc.F_NumToDate(.Value2, 0, 0))
                                Else
                                    vNode.SetAttribute("v", .Value2.ToString)
                                End If


                                ' The displayed text is kept as inner text only when it differs
                                ' from Value2, for example "1,000" versus "1000".
                                If .Text.ToString <> .Value2.ToString Then
                                    vNode.InnerText = .Text
                                End If
                            End With
                        End If
                    End If
                End If

                '-----------------------------------------------
                If iFld = 0 Then
                    ' Field cells got their style id earlier, and only when a matching xl node was
                    ' found. Otherwise sXlId stays empty and no xl attribute is written.
                    f_getCellCss(c.MergeArea.Cells(1, 1), sXlId, cssNode, errMsg, 0, 0, Nothing)
                End If

                If chkCss Then
                    If sXlId <> "" Then
                        cNode.SetAttribute("xl", sXlId)
                    End If
                End If
            End If

            ' cssXlId is returned in both branches. inFld is only ever set to True here, so a
            ' caller reusing the variable keeps an earlier True.
            If iFld > 0 Then
                inFld = True
                cssXlId = sXlId
            Else
                cssXlId = sXlId
            End If
        End If
        cNode = Nothing
    End Function
    ''' <summary>
    ''' Writes one "fm" element for a single cell's formula. The reference rc covers exactly that
    ''' cell, and the parameters come from fs_getSpec. For merges it acts only on the top-left cell.
    ''' </summary>
    Private Function f_getFormula_cell(ByVal sheetId As Integer, ByVal c As Excel.Range, _
                    ByRef fsNode As XmlElement, Optional ByRef errMsg As String = "") As Boolean

        '---------------------------------------------------------
        Dim c1 As Integer, r As Integer
        Dim fNode As XmlElement, trNodes As Xml.XmlNodeList
        Dim rcNode As XmlElement, pasNode As XmlElement, txtNode As XmlElement
        Dim cm As String, txt As String

        ' Non-top-left cells of a merge return before anything is appended, so a merge yields at
        ' most one formula.
        If Not IsDBNull(c.MergeCells) AndAlso CBool(c.MergeCells) Then
            If c.Row > c.MergeArea.Row OrElse c.Column > c.MergeArea.Column Then
                fNode = Nothing : txtNode = Nothing : rcNode = Nothing : trNodes = Nothing
                Exit Function
            End If
        End If

        txt = CType(c.Cells(1, 1), EXCEL.Range).FormulaR1C1

        r = c.Row
        c1 = c.Column
        fNode = moXML.CreateElement("fm")
        fsNode.AppendChild(fNode)
        ' Every formula node written here and in f_getFormula_fld gets t = 0.
        fNode.SetAttribute("t", 0)
        fNode.SetAttribute("sh", sheetId)

        txtNode = moXML.CreateElement("txt")
        fNode.AppendChild(txtNode)
        txtNode.InnerText = txt
        'Mark的另外的實現方式，也要在此插入引數的部分，參考WebSpecialHandle的MyProcExcel寫法
        txtNode = moXML.CreateElement("rcs")
        fNode.AppendChild(txtNode)

        rcNode = moXML.CreateElement("rc")
        txtNode.AppendChild(rcNode)
        With rcNode
            .SetAttribute("sh", sheetId)
            '-----------------------------------------------
            .SetAttribute("i", mlRcI)
            ' mlRcI is shared module state, so successive rc nodes get increasing i values across
            ' both formula functions.
            mlRcI = mlRcI + 1
            '-----------------------------------------------

            .SetAttribute("r1", r)
            .SetAttribute("c1", c1)
            .SetAttribute("r2", r)
            .SetAttribute("c2", c1)
        End With

        pasNode = moXML.CreateElement("pas")
        fNode.AppendChild(pasNode)
        ' Mid(txt, 2) drops the leading "=", and commas are added on both sides. For example,
        ' "=R1C2+1" becomes ",R1C2+1,", so the first and last token each have a comma on either
        ' side.
        cm = "," & Mid(txt, 2) & ","

        fs_getSpec(cm, pasNode, rcNode, sheetId, r, c1, errMsg, 0, 0, False)
        ' The wrapping commas are removed again before the text is stored as txt1.
        cm = Mid(cm, 2, Len(cm) - 2)

        txtNode = moXML.CreateElement("txt1")
        fNode.AppendChild(txtNode)
        txtNode.InnerText = cm

        fNode = Nothing : txtNode = Nothing : rcNode = Nothing : trNodes = Nothing
    End Function

    ''' <summary>
    ''' Walks the field rectangle described by f's r1/r2/c1/c2 attributes and writes an "fm" element
    ''' for each formula cell found. In repeating layouts the rc range is stretched to the full
    ''' height or width of the cell's merge. Any runtime error is appended to errMsg.
    ''' </summary>
    Private Function f_getFormula_fld(ByVal sh As EXCEL.Worksheet, ByVal f As XmlElement, ByVal iTStyle As Integer, _
               ByRef fsNode As XmlElement, Optional ByRef errMsg As String = "") As Boolean
        Dim c As EXCEL.Range
        Dim r As Integer, c1 As Integer, iHM As Integer
        Dim r1 As Integer, r2 As Integer, c2 As Integer
        Dim fNode As XmlElement, trNodes As Xml.XmlNodeList
        Dim rcNode As XmlElement, pasNode As XmlElement, txtNode As XmlElement
        Dim f1x1 As EXCEL.Range

        Dim op As Integer
        Dim hMod As String
        Dim cm As String, txt As String
        Dim shIndex As Integer

        shIndex = sh.Index

        On Error GoTo ErrH

        r1 = CInt(f.GetAttribute("r1"))
        r2 = CInt(f.GetAttribute("r2"))
        c1 = CInt(f.GetAttribute("c1"))
        c2 = CInt(f.GetAttribute("c2"))
        ' hm is converted implicitly. A missing or non-numeric value raises an error that ErrH
        ' turns into a line of errMsg.
        iHM = f.GetAttribute("hm")

        '投影、區域，按行（橫）重複；列表，按列（縱）重複
        If iTStyle = 2 OrElse (iTStyle = 4 AndAlso iHM = 1) Then
            ' Row-repeating layouts scan only the first column of the field, because the other
            ' columns repeat it.
            hMod = "r"
            c2 = c1
        ElseIf iTStyle = 3 OrElse (iTStyle = 4 AndAlso iHM = 2) Then
            ' Column-repeating layouts scan only the first row.
            hMod = "c"
            r2 = r1
        Else
            ' Any other style scans the whole rectangle.
            hMod = "x"
        End If
        '公式取第一格，不是左上角也容許，要取第一格，
        '否則非左上角的格多動態定位引數時會漏掉
        For c1 = c1 To c2
            ' c1 doubles as the loop variable, which is why the merge check below re-reads the
            ' field's original c1 from f.
            For r = r1 To r2
                ' MergeArea of an unmerged cell is the cell itself, so f1x1.Cells(1, 1) is always
                ' the cell that holds the formula.
                f1x1 = CType(sh.Cells(r, c1), EXCEL.Range).MergeArea
                If Not IsDBNull(f1x1.MergeCells) AndAlso CBool(f1x1.MergeCells) Then
                    ' Rows below a merge's first row are skipped, and so are columns right of its
                    ' first column once an earlier column of the same merge was visited.
                    If r > f1x1.Row OrElse (c1 > f1x1.Column AndAlso c1 > CInt(f.GetAttribute("c1"))) Then
                        Continue For
                    End If
                End If

                ' Cells without a formula produce nothing.
                If CBool(CType(f1x1.Cells(1, 1), EXCEL.Range).HasFormula) = True Then
                    txt = CStr(CType(f1x1.Cells(1, 1), EXCEL.Range).FormulaR1C1)

                    fNode = moXML.CreateElement("fm")
                    fsNode.AppendChild(fNode)
                    fNode.SetAttribute("t", 0)
                    fNode.SetAttribute("sh", shIndex)

                    txtNode = moXML.CreateElement("txt")
                    fNode.AppendChild(txtNode)
                    txtNode.InnerText = txt
                    'Mark的另外的實現方式，也要在此插入引數的部分，參考WebSpecialHandle的MyProcExcel寫法
                    txtNode = moXML.CreateElement("rcs")
                    fNode.AppendChild(txtNode)

                    rcNode = moXML.CreateElement("rc")
                    txtNode.AppendChild(rcNode)
                    With rcNode
                        .SetAttribute("sh", shIndex)
                        '-----------------------------------------------
                        .SetAttribute("i", mlRcI)
                        mlRcI = mlRcI + 1
                        '-----------------------------------------------

                        .SetAttribute("r1", r)
                        .SetAttribute("c1", c1)
                        ' With hMod "r", a formula in a merge spanning rows 5 to 7 at column 3
                        ' gives r1 = 5, c1 = 3, r2 = 7, c2 = 3. With "c", the width is stretched
                        ' instead.
                        .SetAttribute("r2", IIf(hMod = "r", (f1x1.Row + f1x1.Rows.Count - 1), r))
                        .SetAttribute("c2", IIf(hMod = "c", (f1x1.Column + f1x1.Columns.Count - 1), c1))
                    End With

                    pasNode = moXML.CreateElement("pas")
                    fNode.AppendChild(pasNode)
                    cm = "," & Mid(txt, 2) & ","

                    ' The sheet's Index is passed to fs_getSpec as the sheet id, matching the sh
                    ' attributes written here.
                    fs_getSpec(cm, pasNode, rcNode, shIndex, r, c1, errMsg, 0, 0, False)
                    cm = Mid(cm, 2, Len(cm) - 2)

                    txtNode = moXML.CreateElement("txt1")
                    fNode.AppendChild(txtNode)
                    txtNode.InnerText = cm
                End If
            Next

        Next

        fNode = Nothing : txtNode = Nothing : rcNode = Nothing
        Exit Function

' On Error GoTo sends any failure here. Nodes already appended for earlier cells stay in fsNode.
ErrH:
        errMsg = errMsg & Err.Description & vbCrLf
        Exit Function
    End Function
    '合併行列號
    Private Function fs_mergeRc(ByVal rcNode As XmlElement, ByVal c As EXCEL.Range, ByVal flag As String) As Boolean
        ' Extends rcNode by the range c only when c starts immediately after rcNode's current end
        ' along the chosen direction and fs_mergeRc_chkByPara agrees. It then shifts the _n
        ' positions of rcNode's children, which are matched by i to the pa nodes of the same
        ' formula. It returns False when no merge happens.
        Dim rc1 As Integer, rc2 As Integer
        Dim x As XmlElement
        Dim isOk As Boolean
        Dim sRc1 As String, sRc2 As String
        Dim i As Integer

        isOk = False
        If rcNode Is Nothing Then Exit Function

        ' "x" is treated as row-wise.
        If flag = "x" Then flag = "r"
        ' If r2 or c2 is missing, the range ends at r1 or c1, matching how f_createCellNode omits
        ' them.
        If rcNode.Attributes.GetNamedItem(flag & "2") Is Nothing Then
            rc2 = rcNode.GetAttribute(flag & "1")
        Else
            rc2 = rcNode.GetAttribute(flag & "2")
        End If

        If flag = "r" Then
            ' Adjacency check: the range ends at row 5, so c must start at row 6. rc1 is then the
            ' increment, c's row or column count, not a coordinate.
            If c.Row = rc2 + 1 Then
                isOk = True
                rc1 = c.Rows.Count
            End If
        Else
            If c.Column = rc2 + 1 Then
                isOk = True
                rc1 = c.Columns.Count
            End If
        End If
        If Not isOk Then Exit Function
        ' fs_mergeRc_chkByPara can still refuse the merge, in which case rcNode is left unchanged.
        isOk = fs_mergeRc_chkByPara(rcNode, c, flag)
        If Not isOk Then Exit Function

        ' For example, r1 = 5 with no r2, and c at row 6 spanning 2 rows, gives r2 = 7.
        rc2 = rc2 + rc1
        rcNode.SetAttribute(flag & "2", rc2)

        For Each x In rcNode.ChildNodes
            Dim z As XmlElement
            ' rcNode's grandparent is the fm element, so the lookup finds the pa under that fm's
            ' pas with the same i as the child.
            z = rcNode.ParentNode.ParentNode.SelectSingleNode("pas/pa[@i='" & x.GetAttribute("i") & "']")
            sRc1 = z.GetAttribute(flag & "1")
            sRc2 = z.GetAttribute(flag & "2")

            '相對引數（+n、-n、0）需依增量重新計算
            If Left(sRc1, 1) = "+" _
            Or Left(sRc1, 1) = "-" _
            Or sRc1 = "0" _
                        Then
                ' Relative parameter positions (+n, -n or 0) move by the increment, building on
                ' any earlier _n value so repeated merges accumulate. For example, r1 = 6 becomes
                ' r1_n = 8 after a merge of 2 rows.
                If x.Attributes.GetNamedItem(flag & "1_n") IsNot Nothing Then
                    rc2 = x.GetAttribute(flag & "1_n")
                Else
                    rc2 = x.GetAttribute(flag & "1")
                End If

                rc2 = rc2 + rc1
            Else
                ' Absolute positions keep their original value.
                rc2 = x.GetAttribute(flag & "1")
            End If
            ' The _n attributes hold the shifted coordinates, leaving the original r1/c1 untouched
            ' for later merges.
            x.SetAttribute(flag & "1_n", rc2)

            If Left(sRc2, 1) = "+" _
            Or Left(sRc2, 1) = "-" _
            Or sRc2 = "0" _
            Then
                If x.Attributes.GetNamedItem(flag & "2_n") IsNot Nothing Then
                    rc2 = x.GetAttribute(flag & "2_n")
                Else
                    rc2 = x.GetAttribute(flag & "2")
                End If

                rc2 = rc2 + rc1
            ElseIf sRc2 = "" Then
                ' When the pa has no end position, the end equals the shifted start.
                rc2 = x.GetAttribute(flag & "1_n")
            Else
                rc2 = x.GetAttribute(flag & "2")
            End If
            ' The end is clamped so it never falls before the shifted start.
            If rc2 < x.GetAttribute(flag & "1_n") Then
                rc2 = x.GetAttribute(flag & "1_n")
            End If
            x.SetAttribute(flag & "2_n", rc2)
        Next
        ' Reaching this line means the merge was applied, so isOk is True.
        Return isOk
    End Function

End Module
