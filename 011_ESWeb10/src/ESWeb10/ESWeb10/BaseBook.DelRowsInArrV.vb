' Keeps one sheet's stored layout consistent after rows or columns are deleted. delRowInArrV
' rewrites the in-memory grid of per-cell Hashtables for a sheet, shrinking or re-homing merged
' cells whose span touches the deleted rows, and only then removes those rows. delRc_print sorts
' XML Prop nodes by where their start and end fall relative to the deleted block and passes each
' group to delRc_procNode. delRc_procNode shifts, clamps or drops the r1/r2 or c1/c2 attributes
' (and their _n variants) of those nodes. delRc_delFcsOnDelRange drops fcs entries whose range
' start ends up beyond its end, and clearRow blanks given rows or columns across every field of a
' table.
Imports System.Collections.Generic
Imports ESCore.CommonConst
Imports ESBp.Log
Imports ESCal
Imports System.Runtime.InteropServices
Imports System.Xml
Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook

    ''' <summary>
    ''' Removes every fcs element under fcsAllNode whose rng child on sheet sh has its start
    ''' attribute greater than its end (e.g. r1=8, r2=5). sh is spliced into the XPath unquoted, so
    ''' it is compared as a number.
    ''' </summary>
    Private Sub delRc_delFcsOnDelRange(ByVal fcsAllNode As XmlElement, ByVal sh As String, ByVal insertAt As String)
        Dim oNl As XmlNodeList = Nothing
        ' oNl starts as Nothing, so the body runs once before any query. The query is re-run after
        ' each removal, so the next match is always taken from the current tree. The loop ends
        ' when a query finds nothing.
        Do While oNl Is Nothing OrElse (oNl.Count > 0)
            If Not oNl Is Nothing Then
                ' The fcs parent of the matched rng is removed, not just the rng, so the whole
                ' entry goes.
                fcsAllNode.RemoveChild(oNl.Item(0).ParentNode)
            End If
            oNl = fcsAllNode.SelectNodes("fcs/rng[@sh=" & sh & " and @" & insertAt & "1>@" & insertAt & "2]")
        Loop
    End Sub

    ''' <summary>
    ''' Adjusts the Prop children of propNode after insertRowNum rows, or columns when insertAt is
    ''' "c", starting at lOldR2 were deleted. Each XPath group goes to delRc_procNode with
    ''' removeAtt2 True. Each query sees the tree as already changed by the step before, so their
    ''' order matters. Example: with lOldR2=5 and 3 deleted (rows 5–7), r1=2,r2=10 is "up";
    ''' r1=6,r2=10 is "middle"; r1=9 is "down" and becomes 6.
    ''' </summary>
    Private Sub delRc_print(ByVal propNode As XmlNode, ByVal insertAt As String, ByVal sh As String, ByVal lOldR2 As Long, ByVal insertRowNum As Long)
        Dim oNl As XmlNodeList
        ' Taking the absolute value lets a negative count describe the same deletion.
        insertRowNum = Math.Abs(insertRowNum)
        'BP00513 删除的行是要被删除的,不作调整
        oNl = propNode.SelectNodes("Prop[@" & insertAt & "1>=" & CStr(lOldR2) & " and @" & insertAt & "1<" & CStr(lOldR2 + insertRowNum) & " and (not(@" & insertAt & "2) or @" & insertAt & "2>=" & CStr(lOldR2) & " and @" & insertAt & "2<" & CStr(lOldR2 + insertRowNum) & " ) ]")
        If oNl.Count > 0 Then
        End If
        '删除区域下行
        oNl = propNode.SelectNodes("Prop[@" & insertAt & "1<" & CStr(lOldR2) & " and @" & insertAt & "2>=" & CStr(lOldR2) & "]")
        ' Props that start above the block and end at or below its first row; only their end
        ' attribute is trimmed.
        If oNl.Count > 0 Then
            '处理行只有后一行在删除区域
            Me.delRc_procNode(oNl, insertAt, CType(lOldR2, Integer), CType(insertRowNum, Integer), "up", True, False, False)
        End If
        '删除区域只有中间部分行的处理
        oNl = propNode.SelectNodes("Prop[@" & insertAt & "1>=" & CStr(lOldR2) & " and @" & insertAt & "1<" & CStr(lOldR2 + insertRowNum) & " and @" & insertAt & "2>=" & CStr(lOldR2 + insertRowNum) & "]")
        ' Props that start inside the block and end at or past the first row after it.
        If oNl.Count > 0 Then
            '处理行部分在删除区域
            Me.delRc_procNode(oNl, insertAt, CType(lOldR2, Integer), CType(insertRowNum, Integer), "middle", True, False, False)
        End If
        '删除区域行排后
        oNl = propNode.SelectNodes("Prop[@" & insertAt & "1>=" & CStr(lOldR2 + insertRowNum) & "]")
        ' Props starting after the block are shifted back by the count.
        If oNl.Count > 0 Then
            '排除行不在删除区域或上下行
            Me.delRc_procNode(oNl, insertAt, CType(lOldR2, Integer), CType(insertRowNum, Integer), "down", True, False, False)
        End If
    End Sub
    ''' <summary>
    ''' 清空行内容
    ''' </summary>
    ''' <param name="f"></param>
    ''' <remarks></remarks>
    Private Sub clearRow(ByRef f As xlField, ByVal rowLst As String)
        ' rowLst is a comma-separated list of row or column numbers; each entry is converted
        ' implicitly when assigned to a range bound.
        Dim lst() As String
        lst = rowLst.Split(",")
        Dim field As xlField
        Dim r, c As Integer
        Dim rng As xlRng
        ' f only identifies the table: every field of f's parent table is cleared, not just f.
        Dim tbl As xlTable = f.Parent
        For c = 1 To tbl.fieldNum
            field = tbl.fld(c)
            ' A clone is edited so the field's own range keeps its bounds. The clone is reused and
            ' overwritten for each entry, and the other axis keeps the field's full extent.
            rng = CType(field.rng, xlRng).clone
            For r = 0 To lst.Length - 1
                '清空行
                If tbl.Style = CESEnum_TabStyle.RowPropInclude Then
                    rng.r1 = lst(r)
                    rng.r2 = lst(r)
                Else
                    rng.c1 = lst(r)
                    rng.c2 = lst(r)
                End If
                ' Clears the one-row or one-column slice of this field's range.
                Me.ClearRngVal(field, rng, False, Nothing, True, False)
            Next
        Next

    End Sub
    ''' <summary>
    ''' 行列属性的调整
    ''' </summary>
    ''' <param name="oNl">已经过滤的行列属性单元</param>
    ''' <param name="insertAt">行改动时填r,列是填c</param>
    ''' <param name="lOldR2">插入的位置</param>
    ''' <param name="insertRowNum">插入行数</param>
    ''' <param name="flag">暂定的标志：up/middle/down</param>
    ''' <param name="removeAtt2">结束行(列)与起始行(列)相等时是否删除</param>
    ''' <param name="removeAtt_n">是否处理不连续的属性</param>
    ''' <remarks>2008-1-8
    ''' 1、处理行列属性的结束行(列)
    ''' 2、处理不连续属性</remarks>
    Private Sub delRc_procNode(ByRef oNl As XmlNodeList, ByVal insertAt As String, ByVal lOldR2 As Integer, ByVal insertRowNum As Integer, ByVal flag As String, ByVal removeAtt2 As Boolean, Optional ByVal removeAtt_n As Boolean = False, Optional ByVal isPara As Boolean = False, Optional ByRef attIInRc As String = "")
        If oNl.Count < 0 Then
            Exit Sub
        End If
        ' attR keeps a node's original start or end before it is overwritten, so the _n attributes
        ' can be moved by the same distance.
        Dim iss As XmlElement, attR As Integer, nls As XmlNodeList = Nothing, cis As XmlElement
        ' "up": nodes that start before the deleted block and end inside or after it; only the end
        ' attribute changes.
        If flag = "up" Then
            For Each iss In oNl
                ' If the end reaches at least the last deleted row, the range covers the whole
                ' block and the end moves back by the count: lOldR2=5, count 3, r2=10 gives 7.
                If CDbl(iss.GetAttribute(insertAt & "2")) >= lOldR2 + insertRowNum - 1 Then
                    attR = CInt(iss.GetAttribute(insertAt & "2"))
                    iss.SetAttribute(insertAt & "2", CDbl(iss.GetAttribute(insertAt & "2")) - insertRowNum)
                    '不连续属性
                    If removeAtt_n Then
                        '处理rc时整行是要删除的，不去掉不连续的属性
                        If Not isPara Then
                            ' For an rc element, its "i" attribute is added to the caller's
                            ' attIInRc list and its child nodes are adjusted. For an rng, the pc
                            ' nodes found under its parent's fc/fm path are adjusted.
                            If iss.Name = "rc" Then
                                pubfunc.f_appItemToList(iss.GetAttribute("i"), attIInRc, ",", True)
                                nls = iss.ChildNodes
                            ElseIf iss.Name = "rng" Then
                                nls = iss.ParentNode.SelectNodes("fc/fm/pc")
                            End If
                            For Each cis In nls
                                ' Only children of an rc that start at or after the first row past
                                ' the block are shifted wholesale.
                                If iss.Name = "rc" AndAlso CLng(cis.GetAttribute(insertAt & "1")) >= lOldR2 + insertRowNum Then
                                    cis.SetAttribute(insertAt & "1", CDbl(cis.GetAttribute(insertAt & "1")) - insertRowNum)
                                    If Not cis.Attributes.GetNamedItem(insertAt & "2") Is Nothing Then
                                        cis.SetAttribute(insertAt & "2", CDbl(cis.GetAttribute(insertAt & "2")) - insertRowNum)
                                    End If
                                    '不连续属性
                                    If Not cis.Attributes.GetNamedItem(insertAt & "1_n") Is Nothing Then
                                        cis.SetAttribute(insertAt & "1_n", CDbl(cis.GetAttribute(insertAt & "1_n")) - insertRowNum)
                                    End If
                                    If Not cis.Attributes.GetNamedItem(insertAt & "2_n") Is Nothing Then
                                        cis.SetAttribute(insertAt & "2_n", CDbl(cis.GetAttribute(insertAt & "2_n")) - insertRowNum)
                                    End If
                                End If
                                ' Separately from that shift, any 1_n or 2_n still beyond its own
                                ' start or end is moved back by the count.
                                If Not cis.Attributes.GetNamedItem(insertAt & "1_n") Is Nothing AndAlso CLng(cis.GetAttribute(insertAt & "1_n")) > CLng(cis.GetAttribute(insertAt & "1")) Then
                                    cis.SetAttribute(insertAt & "1_n", CDbl(cis.GetAttribute(insertAt & "1_n")) - insertRowNum)
                                End If
                                If Not cis.Attributes.GetNamedItem(insertAt & "2_n") Is Nothing AndAlso CLng(cis.GetAttribute(insertAt & "2_n")) > CLng(cis.GetAttribute(insertAt & "2")) Then
                                    cis.SetAttribute(insertAt & "2_n", CDbl(cis.GetAttribute(insertAt & "2_n")) - insertRowNum)
                                End If
                            Next
                        Else
                            ' When isPara is set, the node's own 2_n moves back if it is at or
                            ' past the old end.
                            If Not iss.Attributes.GetNamedItem(insertAt & "2_n") Is Nothing AndAlso CLng(iss.GetAttribute(insertAt & "2_n")) >= attR Then
                                iss.SetAttribute(insertAt & "2_n", CDbl(iss.GetAttribute(insertAt & "2_n")) - insertRowNum)
                            End If
                        End If
                    End If
                Else
                    ' Otherwise the end lies inside the deleted block and is clamped to lOldR2;
                    ' r1=2, r2=6 with lOldR2=5 gives r2=5.
                    attR = CInt(iss.GetAttribute(insertAt & "2"))
                    iss.SetAttribute(insertAt & "2", lOldR2)
                    If removeAtt2 Then
                        ' Values are compared as text. A range that now starts and ends on the
                        ' same row loses its end attribute, and with removeAtt_n its _n attributes
                        ' are discarded too.
                        If iss.GetAttribute(insertAt & "2") = iss.GetAttribute(insertAt & "1") Then
                            iss.RemoveAttribute(insertAt & "2")
                            If removeAtt_n Then
                                If Not isPara Then
                                    If iss.Name = "rc" Then
                                        nls = iss.ChildNodes
                                    ElseIf iss.Name = "rng" Then
                                        nls = iss.ParentNode.SelectNodes("fc/fm/pc")
                                    End If
                                    For Each cis In nls
                                        cis.RemoveAttribute(insertAt & "1_n")
                                        cis.RemoveAttribute(insertAt & "2_n")
                                    Next
                                Else
                                    iss.RemoveAttribute(insertAt & "2_n")
                                End If
                            End If
                        ElseIf removeAtt_n Then
                            If Not isPara Then
                                If iss.Name = "rc" Then
                                    nls = iss.ChildNodes
                                ElseIf iss.Name = "rng" Then
                                    nls = iss.ParentNode.SelectNodes("fc/fm/pc")
                                End If
                                For Each cis In nls
                                    If Not cis.Attributes.GetNamedItem(insertAt & "1_n") Is Nothing AndAlso CLng(cis.GetAttribute(insertAt & "1_n")) > CLng(cis.GetAttribute(insertAt & "1")) Then
                                        ' The _n values move by the same amount the end did
                                        ' (lOldR2 - attR): an old end of 6 clamped to 5 moves an
                                        ' r1_n of 9 to 8.
                                        cis.SetAttribute(insertAt & "1_n", CDbl(cis.GetAttribute(insertAt & "1_n")) - attR + lOldR2)
                                    End If
                                    If Not cis.Attributes.GetNamedItem(insertAt & "2_n") Is Nothing AndAlso CLng(cis.GetAttribute(insertAt & "2_n")) > CLng(cis.GetAttribute(insertAt & "2")) Then
                                        cis.SetAttribute(insertAt & "2_n", CDbl(cis.GetAttribute(insertAt & "2_n")) - attR + lOldR2)
                                    End If
                                Next
                            Else
                                If Not iss.Attributes.GetNamedItem(insertAt & "2_n") Is Nothing AndAlso CLng(iss.GetAttribute(insertAt & "2_n")) > attR Then
                                    iss.SetAttribute(insertAt & "2_n", CDbl(iss.GetAttribute(insertAt & "2_n")) - attR + lOldR2)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        ElseIf flag = "middle" Then 'rc:rng删除的应在已经处理rc
            ' "middle": nodes that start inside the deleted block.
            For Each iss In oNl
                ' A node with no end, or ending before the first row after the block, lies wholly
                ' inside it. A pc is collapsed onto lOldR2, an rng held directly by fcs takes its
                ' whole fcs entry with it, and anything else is removed from its parent.
                If iss.Attributes.GetNamedItem(insertAt & "2") Is Nothing OrElse CDbl(iss.GetAttribute(insertAt & "2")) < lOldR2 + insertRowNum Then
                    If iss.LocalName = "pc" Then
                        iss.SetAttribute(insertAt & "1", lOldR2)
                        If iss.Attributes.GetNamedItem(insertAt & "2") Is Nothing Then
                            ' Because the start was just set to lOldR2, a pc without an end gets
                            ' an end equal to lOldR2.
                            iss.SetAttribute(insertAt & "2", iss.GetAttribute(insertAt & "1"))
                        End If
                    ElseIf iss.LocalName = "rng" AndAlso iss.ParentNode.LocalName = "fcs" Then
                        iss.ParentNode.ParentNode.RemoveChild(iss.ParentNode)
                    Else
                        iss.ParentNode.RemoveChild(iss)
                    End If
                Else
                    ' The node runs past the block: its start becomes lOldR2+1 and its end moves
                    ' back by the count. With lOldR2=5, count 3, r1=6 and r2=10, this gives r1=6,
                    ' r2=7.
                    attR = CInt(iss.GetAttribute(insertAt & "1"))
                    iss.SetAttribute(insertAt & "1", lOldR2 + 1)
                    iss.SetAttribute(insertAt & "2", CDbl(iss.GetAttribute(insertAt & "2")) - insertRowNum)
                    If removeAtt2 Then
                        If iss.GetAttribute(insertAt & "2") = iss.GetAttribute(insertAt & "1") Then
                            iss.RemoveAttribute(insertAt & "2")
                            If removeAtt_n Then
                                If Not isPara Then
                                    If iss.Name = "rc" Then
                                        nls = iss.ChildNodes
                                    ElseIf iss.Name = "rng" Then
                                        nls = iss.ParentNode.SelectNodes("fc/fm/pc")
                                    End If
                                    For Each cis In nls
                                        cis.RemoveAttribute(insertAt & "1_n")
                                        cis.RemoveAttribute(insertAt & "2_n")
                                    Next
                                Else
                                    iss.RemoveAttribute(insertAt & "2_n")
                                End If
                            End If
                        ElseIf removeAtt_n Then
                            If Not isPara Then
                                If iss.Name = "rc" Then
                                    nls = iss.ChildNodes
                                ElseIf iss.Name = "rng" Then
                                    nls = iss.ParentNode.SelectNodes("fc/fm/pc")
                                End If
                                For Each cis In nls
                                    If Not cis.Attributes.GetNamedItem(insertAt & "1_n") Is Nothing AndAlso CLng(cis.GetAttribute(insertAt & "1_n")) > CLng(cis.GetAttribute(insertAt & "1")) Then
                                        ' _n values shift by attR - lOldR2 - 1 minus the count;
                                        ' with attR=6, lOldR2=5 and count 3, that is -3.
                                        cis.SetAttribute(insertAt & "1_n", CDbl(cis.GetAttribute(insertAt & "1_n")) - insertRowNum + attR - lOldR2 - 1)
                                    End If
                                    If Not cis.Attributes.GetNamedItem(insertAt & "2_n") Is Nothing AndAlso CLng(cis.GetAttribute(insertAt & "2_n")) > CLng(cis.GetAttribute(insertAt & "2")) Then
                                        cis.SetAttribute(insertAt & "2_n", CDbl(cis.GetAttribute(insertAt & "2_n")) - insertRowNum + attR - lOldR2 - 1)
                                    End If
                                Next
                            Else
                                If Not iss.Attributes.GetNamedItem(insertAt & "1_n") Is Nothing AndAlso CLng(iss.GetAttribute(insertAt & "1_n")) > attR Then
                                    ' When isPara is set, 1_n follows the start's own change
                                    ' (lOldR2 + 1 - attR). 2_n moves back by the count only when
                                    ' it lay past the old end, which is the current end plus the
                                    ' count.
                                    iss.SetAttribute(insertAt & "1_n", CDbl(iss.GetAttribute(insertAt & "1_n")) - attR + lOldR2 + 1)
                                End If
                                If Not iss.Attributes.GetNamedItem(insertAt & "2_n") Is Nothing AndAlso CLng(iss.GetAttribute(insertAt & "2_n")) > CDbl(iss.GetAttribute(insertAt & "2")) + insertRowNum Then
                                    iss.SetAttribute(insertAt & "2_n", CDbl(iss.GetAttribute(insertAt & "2_n")) - insertRowNum)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        ElseIf flag = "down" Then 'rc 不处理incolspan
            ' "down": nodes after the block. Each position attribute present, including the _n
            ' ones, moves back by the count, e.g. r1=9 becomes 6.
            For Each iss In oNl
                iss.SetAttribute(insertAt & "1", CDbl(iss.GetAttribute(insertAt & "1")) - insertRowNum)
                If Not iss.Attributes.GetNamedItem(insertAt & "2") Is Nothing Then
                    iss.SetAttribute(insertAt & "2", CDbl(iss.GetAttribute(insertAt & "2")) - insertRowNum)
                End If
                If Not iss.Attributes.GetNamedItem(insertAt & "1_n") Is Nothing Then
                    iss.SetAttribute(insertAt & "1_n", CDbl(iss.GetAttribute(insertAt & "1_n")) - insertRowNum)
                End If
                If Not iss.Attributes.GetNamedItem(insertAt & "2_n") Is Nothing Then
                    iss.SetAttribute(insertAt & "2_n", CDbl(iss.GetAttribute(insertAt & "2_n")) - insertRowNum)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Updates moArrV(sh), a list of rows each holding per-column Hashtable cells, for deleting
    ''' delNum rows from index baseRC. A merge master carries "rowSpan" and optionally "colSpan"; a
    ''' covered cell carries "mr", its row offset from the master. Only columns from RngMergedMinC1
    ''' to RngMergedMaxC2 are scanned. Without those keys iss stays 0 and all merge handling is
    ''' skipped.
    ''' </summary>
    Private Sub delRowInArrV(ByVal sh As Integer, ByVal baseRC As Integer, ByVal delNum As Integer)
        Dim arrRn As ArrayList, arrR As ArrayList = moArrV(sh), arrRc As ArrayList, pp As Hashtable, cii As Integer, delCc As Integer
        Dim cc As Integer, rr As Integer, ii As Integer, jj As Integer, hts As Hashtable, iss As Integer, ies As Integer
        Dim attIR, attIInRc As String
        With CType(moSheetInfo(sh), Hashtable)
            If .ContainsKey("RngMergedMinC1") Then
                iss = CType(.Item("RngMergedMinC1"), Integer)
                ies = CType(.Item("RngMergedMaxC2"), Integer)
            End If
        End With
        ' attIInRc collects columns already handled through a master's colSpan in the upper pass.
        ' attIR collects columns the lower pass must not touch again.
        attIInRc = "" : attIR = ""
        ' Upper pass: merges that reach the deleted block from the row just above it.
        If baseRC - 1 >= 0 AndAlso iss > 0 Then
            arrRc = arrR(baseRC - 1)
            '上半部分合并单元格处理
            For cc = iss To ies
                '处理已包含的单元格
                If pubfunc.f_itemExists(cc, attIInRc, ",") Then Continue For
                hts = CType(arrRc(cc), Hashtable)
                ' A cell with neither key is not merged.
                If Not hts.ContainsKey("rowSpan") AndAlso Not hts.ContainsKey("mr") Then Continue For
                '找到主单元格
                If hts.ContainsKey("rowSpan") Then
                    pp = hts
                Else
                    ' The master sits mr rows above. If its span ends before baseRC, the merge
                    ' does not reach the deleted rows and is left alone.
                    pp = arrR(baseRC - 1 - hts("mr"))(cc)
                    If baseRC - 1 - hts("mr") + pp("rowSpan") - 1 < baseRC Then
                        Continue For
                    End If
                End If
                ' Every column the master spans is recorded, so later columns of the same merge
                ' are skipped.
                delCc = PubWeb.getProp(pp, "colSpan", 1) - 1
                For cii = 0 To delCc
                    If attIInRc.Length > 0 Then
                        attIInRc &= ","
                    End If
                    attIInRc &= CStr(cc + cii)
                Next
                rr = CType(pp("rowSpan"), Integer)
                ' jj counts the merged rows that survive below the block, and rr becomes the new
                ' span. Master at row 3, rowSpan 6, baseRC=5, delNum=2: row 4 has mr=1, so
                ' jj=6-1-2-1=2 and rr=6-2=4. If the merge ended inside the block, the negative jj
                ' is added back: rowSpan 3 gives jj=-1 and rr=3-(2-1)=2.
                jj = rr - PubWeb.getProp(hts, "mr", 0) - delNum - 1
                rr -= delNum + Math.Min(jj, 0)
                ' A span of one means no merge, so the key is dropped.
                If rr > 1 Then
                    pp("rowSpan") = rr
                Else
                    pp.Remove("rowSpan")
                End If
                '处理不存在的单元格下移问题
                If jj > 0 Then
                    For cii = 0 To delCc '生成新的单元格起始位置列表
                        If attIR.Length > 0 Then
                            attIR &= ","
                        End If
                        attIR &= CStr(cc + cii)
                    Next
                    '下移一行
                    For ii = 0 To jj - 1
                        arrRn = arrR(baseRC + delNum + ii)
                        For cii = 0 To delCc
                            hts = arrRn(cc + cii)
                            hts("mr") = hts("mr") - delNum
                        Next
                    Next
                End If
            Next
        End If

        '处理下半部分合并单元
        If baseRC + delNum <= arrR.Count - 1 Then
            If iss > 0 Then
                arrRc = arrR(baseRC + delNum)
                '设置未设置的单元格信息
                For cc = iss To ies
                    '处理已包含的单元格
                    If pubfunc.f_itemExists(cc, attIR, ",") Then Continue For
                    hts = CType(arrRc(cc), Hashtable)
                    ' Covered cells whose master is above the block were already put in attIR by
                    ' the upper pass, so only masters inside the block reach here.
                    If Not hts.ContainsKey("mr") Then Continue For
                    '找到主单元格
                    pp = arrR(baseRC + delNum - hts("mr"))(cc)
                    delCc = PubWeb.getProp(pp, "colSpan", 1) - 1
                    For cii = 0 To delCc
                        If attIR.Length > 0 Then
                            attIR &= ","
                        End If
                        attIR &= CStr(cc + cii)
                    Next
                    rr = CType(pp("rowSpan"), Integer)
                    ' rr and jj become the number of rows from this row to the end of the merge.
                    ' Master at row 5, rowSpan 5, baseRC=5, delNum=2: row 7 has mr=2, so rr=jj=3.
                    jj = rr - hts("mr")
                    rr = rr - hts("mr")
                    If rr > 1 Then
                        pp("rowSpan") = rr
                    Else
                        pp.Remove("rowSpan")
                    End If
                    '主单元格
                    arrRc.Remove(hts)
                    hts = CType(PubWeb.CloneObject(pp, 1), Hashtable)
                    PubWeb.appendProp(hts, "v", "")
                    PubWeb.appendProp(hts, "txt", "")
                    If hts.ContainsKey("src") Then
                        hts.Remove("src")
                    End If
                    arrRc.Insert(cc, hts)
                    '下移一行，jj默认等于1
                    For ii = 0 To jj - 1 '与粘贴时的处理有所不同，好象粘贴时涉及的行多包含一行
                        arrRn = arrR(baseRC + delNum + ii)
                        For cii = 0 To delCc
                            hts = arrRn(cc + cii)
                            If ii = 0 Then
                                hts.Remove("mr")
                            Else
                                hts("mr") = ii
                            End If
                        Next
                    Next
                Next
            End If
        End If
        ' Rows are dropped last, because removing them earlier would shift every index used above.
        arrR.RemoveRange(baseRC, delNum)
    End Sub

End Class
End Namespace
