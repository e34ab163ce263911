' Shifts the row- or column-indexed positions in a workbook's XML after rows or columns are
' inserted into or deleted from a block on one sheet. ShiftSheetCells is the entry point. It works
' out the split index n, grows the block itself, moves or stretches the other blocks and their f
' children on the same sheet, and updates the sheet's count and its row heights or column widths.
' It then passes n and the signed count to ShiftCellReferences for cell entries and to
' ShiftPropertyReferences for comment entries. For deletion, both of those send groups of entries
' to AdjustRangeAttributes, which trims, collapses or slides ranges. Attribute names join the axis
' letter "r" or "c" with "1" (start), "2" (end) or "n" (count), and string values are converted
' implicitly for arithmetic.
Imports System.Xml

Partial Friend Class AttachmentManager
    Inherits BookBase

#Region "方法"

    ''' <summary>
    ''' 插入行或列
    ''' </summary>
    Public Function ShiftSheetCells(ByRef wbInfo As XmlElement, ByRef wbFormula As XmlElement, ByRef wbComms As XmlElement, _
                             ByVal inse As Integer, ByVal isCrow As String, ByRef l_Index As Integer) As Boolean
        ' Stays False unless every step below completes; any exception leaves it False.
        Dim bReturn As Boolean
        Dim m As Integer, n As Integer
        Dim iStart As Integer, iEnd As Integer
        Dim iId As Integer

        Dim elMerge As XmlElement
        Dim elMergeList As XmlNodeList
        Dim elFormula As XmlElement
        Dim elsh As XmlElement
        Dim sshId As String

        Try
            ' m is the hm value that exempts a child from growing: 2 for rows, 1 for columns.
            If isCrow = "r" Then
                m = 2
            Else
                m = 1
            End If
            ' When s is 3, the range bounds come from the f child whose hm is 0 instead of from
            ' the block's own attributes.
            If wbFormula.GetAttribute("s") = 3 Then
                iStart = wbFormula.SelectSingleNode("f[@hm=0]").Attributes.GetNamedItem(isCrow & "1").Value
                iEnd = wbFormula.SelectSingleNode("f[@hm=0]").Attributes.GetNamedItem(isCrow & "2").Value
            Else
                iStart = wbFormula.GetAttribute(isCrow & "1")
                iEnd = wbFormula.GetAttribute(isCrow & "2")
            End If
            iId = wbFormula.GetAttribute("i")
            ' With no index from the caller, n comes from the block: insertion uses end-1 and
            ' deletion uses start+1. Example: r1=3, r2=10, inse=2 gives n=9; with l_Index 7, n
            ' would be 6.
            If l_Index <= 0 Then
                If inse < 0 Then
                    n = wbFormula.GetAttribute(isCrow & "1") + 1
                Else
                    n = wbFormula.GetAttribute(isCrow & "2") - 1
                End If
            Else
                n = l_Index - 1
            End If
            ' n never lands before the range start. With a start of 5 and l_Index 3, n would be 2
            ' and becomes 5.
            If iStart > n Then n = iStart
            sshId = wbFormula.GetAttribute("sh")
            ' Only the block's end moves; r2 of 10 with inse -2 becomes 8 while r1 stays.
            wbFormula.SetAttribute(isCrow & "2", wbFormula.GetAttribute(isCrow & "2") + inse)
            ' Children whose hm differs from m grow with the block; children whose hm equals m
            ' keep their end.
            For Each elMerge In wbFormula.ChildNodes()
                If elMerge.GetAttribute("hm") <> m Then    '非合并区域
                    elMerge.SetAttribute(isCrow & "2", elMerge.GetAttribute(isCrow & "2") + inse)
                End If
            Next

            ' Other blocks on this sheet that lie wholly after n slide at both ends. The i filter
            ' keeps the block already grown above from being shifted twice.
            elMergeList = wbInfo.SelectNodes( _
                                    "ts/t[@i!='" & iId & "' " & _
                                    "and @sh=" & sshId & " " & _
                                    "and @" & isCrow & "1>" & n & "]")
            For Each elMerge In elMergeList
                elMerge.SetAttribute(isCrow & "1", elMerge.GetAttribute(isCrow & "1") + inse)
                elMerge.SetAttribute(isCrow & "2", elMerge.GetAttribute(isCrow & "2") + inse)
            Next

            ' Blocks containing n (start<=n<end) stretch only at the end. A block ending exactly
            ' at n matches neither query and is left unchanged.
            elMergeList = wbInfo.SelectNodes( _
                                    "ts/t[@i!='" & iId & "' " & _
                                    "and @sh=" & sshId & " " & _
                                    "and (@" & isCrow & "1<=" & n & " and @" & isCrow & "2>" & n & ")]")
            For Each elMerge In elMergeList
                elMerge.SetAttribute(isCrow & "2", elMerge.GetAttribute(isCrow & "2") + inse)
            Next

            ' The same two rules are applied to the f children of the other blocks, with the sh
            ' test made on f itself.
            elMergeList = wbInfo.SelectNodes( _
                                    "ts/t/f[../@i!='" & iId & "' " & _
                                    "and @sh=" & sshId & " " & _
                                    "and @" & isCrow & "1>" & n & "]")
            For Each elMerge In elMergeList
                elMerge.SetAttribute(isCrow & "1", elMerge.GetAttribute(isCrow & "1") + inse)
                elMerge.SetAttribute(isCrow & "2", elMerge.GetAttribute(isCrow & "2") + inse)
            Next

            elMergeList = wbInfo.SelectNodes( _
                                    "ts/t/f[../@i!='" & iId & "' " & _
                                    "and @sh=" & sshId & " " & _
                                    "and (@" & isCrow & "1<=" & n & " and @" & isCrow & "2>" & n & ")]")
            For Each elMerge In elMergeList
                elMerge.SetAttribute(isCrow & "2", elMerge.GetAttribute(isCrow & "2") + inse)
            Next

            ' The sheet's rn or cn count follows the change. If no sh element matches, the
            ' dereference throws into the Catch and the call returns False.
            elsh = wbInfo.SelectSingleNode("WebContent/bk/sh[@i='" & sshId & "']")
            elsh.SetAttribute(isCrow & "n", elsh.GetAttribute(isCrow & "n") + inse)

            If isCrow = "r" Then
                ' Start and end are shifted by separate queries. With n=9 and inse 2, a height
                ' entry 4..12 becomes 4..14, and one at 11..12 becomes 13..14.
                elMergeList = elsh.SelectNodes("att/rows/rowheight/row[@r1>" & n & "]")
                For Each elMerge In elMergeList
                    elMerge.SetAttribute("r1", elMerge.GetAttribute("r1") + inse)
                Next
                elMergeList = elsh.SelectNodes("att/rows/rowheight/row[@r2>" & n & "]")
                For Each elMerge In elMergeList
                    elMerge.SetAttribute("r2", elMerge.GetAttribute("r2") + inse)
                Next
            End If

            ' Column widths use the same split start/end shifting as row heights.
            If isCrow = "c" Then
                elMergeList = elsh.SelectNodes("att/cols/colwidth/col[@c1>" & n & "]")
                For Each elMerge In elMergeList
                    elMerge.SetAttribute("c1", elMerge.GetAttribute("c1") + inse)
                Next
                elMergeList = elsh.SelectNodes("att/cols/colwidth/col[@c2>" & n & "]")
                For Each elMerge In elMergeList
                    elMerge.SetAttribute("c2", elMerge.GetAttribute("c2") + inse)
                Next
            End If

            '处理公式
            elFormula = wbInfo.SelectSingleNode("WebContent/cs/cssh[@i=" & sshId & "]")
            ' Cell entries are adjusted only when a cs/cssh element with this sheet's id exists.
            If Not elFormula Is Nothing Then
                ShiftCellReferences(elFormula, isCrow, sshId, n, inse, wbInfo)
            End If

            '处理备注
            If Not wbComms Is Nothing Then
                ' wbComms may be Nothing; comment entries are shifted only when an RT/Sheet for
                ' this sheet exists.
                elsh = wbComms.SelectSingleNode("RT/Sheet[@sh=" & sshId & "]")
                If Not elsh Is Nothing Then
                    ShiftPropertyReferences(elsh, isCrow, sshId, n, inse)
                End If
            End If
            bReturn = True
            ' The caller receives the clamped n, and only on success.
            l_Index = n
        Catch ex As Exception
            ' The error is reported with -1 and the function returns False.
            ErrorReporter.SetError(ex, -1)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Updates a sheet's c entries. A positive inseN inserts after ReloIndex; a negative one
    ''' removes |inseN| positions starting at ReloIndex. An entry without an end attribute is a
    ''' single cell.
    ''' </summary>
    Private Sub ShiftCellReferences(ByVal ele_XmlF As XmlElement, ByVal inserTel As String, ByVal inserSheetI As String, _
                    ByVal ReloIndex As Integer, ByVal inseN As Integer, ByRef xmlOldF As XmlElement)

        Dim int_Count As Integer
        Dim ele_Col As XmlElement
        Dim arr_NodeList As XmlNodeList
        Dim ele_XmlCF As XmlElement

        If inseN > 0 Then
            '增加行或列
            arr_NodeList = ele_XmlF.SelectNodes("c[@" & inserTel & "1>" & ReloIndex & "]")
            ' Entries starting after ReloIndex slide first, so the copies made below, which also
            ' start after ReloIndex, are not shifted again.
            For Each ele_Col In arr_NodeList
                ele_Col.SetAttribute(inserTel & "1", ele_Col.GetAttribute(inserTel & "1") + inseN)
                If ele_Col.Attributes.GetNamedItem(inserTel & "2") Is Nothing = False Then
                    ele_Col.SetAttribute(inserTel & "2", ele_Col.GetAttribute(inserTel & "2") + inseN)
                End If
            Next

            '原index被覆盖的情况，复制原index属性值到新增的单元格
            arr_NodeList = ele_XmlF.SelectNodes("c[@" & inserTel & "1=" & ReloIndex & " and not(@" & inserTel & "2) ]")
            ' Each single cell at ReloIndex is copied inseN times onto the newly opened slots.
            ' With ReloIndex 9 and inseN 2, copies land at 10 and 11.
            For Each ele_Col In arr_NodeList
                For int_Count = 1 To inseN
                    ele_XmlCF = ele_Col.CloneNode(True)
                    ele_XmlF.AppendChild(ele_XmlCF)
                    ele_XmlCF.SetAttribute(inserTel & "1", ele_XmlCF.GetAttribute(inserTel & "1") + int_Count)
                    If ele_XmlCF.Attributes.GetNamedItem(inserTel & "2") Is Nothing = False Then
                        ele_XmlCF.SetAttribute(inserTel & "2", ele_XmlCF.GetAttribute(inserTel & "2") + int_Count)
                    End If

                Next
            Next

            '合并区域的第二个Index加
            arr_NodeList = ele_XmlF.SelectNodes("c[(@" & inserTel & "1<=" & ReloIndex & " and @" & inserTel & "2>=" & ReloIndex & ") and @" & inserTel & "1!=@" & inserTel & "2]")
            ' Ranges covering ReloIndex start at or before it, so the first loop skipped them;
            ' only their end stretches.
            For int_Count = 0 To arr_NodeList.Count - 1
                ele_Col = arr_NodeList.Item(int_Count)
                ele_Col.SetAttribute(inserTel & "2", ele_Col.GetAttribute(inserTel & "2") + inseN)
            Next
        Else
            ' From here on, deletion works with the positive count.
            inseN = System.Math.Abs(inseN)
            '删除行或列
            arr_NodeList = ele_XmlF.SelectNodes("c[@" & inserTel & "1>=" & ReloIndex & " and @" & inserTel & "1<" & ReloIndex + inseN & " and (not(@" & inserTel & "2) or @" & inserTel & "2>=" & ReloIndex & " and @" & inserTel & "2<" & ReloIndex + inseN & " ) ]")
            ' Entries lying wholly inside the deleted block are removed first, so the range
            ' queries below see only surviving entries. With ReloIndex 5 and inseN 3, cells at 5,
            ' 6 and 7 and a range 5..7 or 6..7 are removed.
            If arr_NodeList.Count > 0 Then
                For Each ele_Col In arr_NodeList
                    ele_XmlF.RemoveChild(ele_Col)
                Next
            End If

            '判断index<且index2>等于的情况
            arr_NodeList = ele_XmlF.SelectNodes("c[@" & inserTel & "1<" & ReloIndex & " and @" & inserTel & "2>=" & ReloIndex & "]")
            ' Ranges that start before the block and reach into or past it are trimmed by the up
            ' rule.
            If arr_NodeList.Count > 0 Then
                '处理IndexString里合并单元格的数量
                AdjustRangeAttributes(arr_NodeList, inserTel, ReloIndex, inseN, "up")
            End If

            '有合并的情况
            arr_NodeList = ele_XmlF.SelectNodes("c[@" & inserTel & "1>=" & ReloIndex & "and @" & inserTel & "1<" & ReloIndex + inseN & " and @" & inserTel & "2>=" & ReloIndex + inseN & "]")
            ' Ranges that start inside the block and end beyond it take the middle rule.
            If arr_NodeList.Count > 0 Then
                AdjustRangeAttributes(arr_NodeList, inserTel, ReloIndex, inseN, "middle")
            End If


            ' Entries starting after the deleted block slide back by inseN.
            arr_NodeList = ele_XmlF.SelectNodes("c[@" & inserTel & "1>=" & ReloIndex + inseN & "]")
            If arr_NodeList.Count > 0 Then
                AdjustRangeAttributes(arr_NodeList, inserTel, ReloIndex, inseN, "down")
            End If
        End If
    End Sub

    '批注
    Private Sub ShiftPropertyReferences(ele_XmlM As XmlElement, inserTel As String, inserSheetI As String, _
                        ReloIndex As Integer, inseN As Integer)
        Dim arr_NodeList As XmlNodeList
        Dim ele_Col As XmlElement

        ' Prop entries follow the cell rules with a few differences. Insertion also moves entries
        ' that start exactly at ReloIndex, and nothing is copied. On deletion, Props lying wholly
        ' inside the block match none of the three queries and keep their indexes.
        If inseN > 0 Then
            arr_NodeList = ele_XmlM.SelectNodes("Prop[@" & inserTel & "1>=" & ReloIndex & "]")
            For Each ele_Col In arr_NodeList
                ele_Col.SetAttribute(inserTel & "1", ele_Col.GetAttribute(inserTel & "1") + inseN)
                If ele_Col.Attributes.GetNamedItem(inserTel & "2") Is Nothing = False Then
                    ele_Col.SetAttribute(inserTel & "2", ele_Col.GetAttribute(inserTel & "2") + inseN)
                End If
            Next
            '合并区域的第二个Index加
            arr_NodeList = ele_XmlM.SelectNodes("Prop[(@" & inserTel & "1<=" & ReloIndex & " and @" & inserTel & "2>=" & ReloIndex & ") and @" & inserTel & "1!=@" & inserTel & "2]")
            ' A Prop starting at ReloIndex was already moved above, so only ranges starting before
            ' it stretch here.
            For Each ele_Col In arr_NodeList
                ele_Col.SetAttribute(inserTel & "2", ele_Col.GetAttribute(inserTel & "2") + inseN)
            Next
        Else
            inseN = System.Math.Abs(inseN)

            '判断index<且index2>等于的情况
            arr_NodeList = ele_XmlM.SelectNodes("Prop[@" & inserTel & "1<" & ReloIndex & " and @" & inserTel & "2>=" & ReloIndex & "]")
            If arr_NodeList.Count > 0 Then
                '处理IndexString里合并单元格的数量
                AdjustRangeAttributes(arr_NodeList, inserTel, ReloIndex, inseN, "up")
            End If

            '有合并的情况
            arr_NodeList = ele_XmlM.SelectNodes("Prop[@" & inserTel & "1>=" & ReloIndex & "and @" & inserTel & "1<" & ReloIndex + inseN & " and @" & inserTel & "2>=" & ReloIndex + inseN & "]")
            If arr_NodeList.Count > 0 Then
                AdjustRangeAttributes(arr_NodeList, inserTel, ReloIndex, inseN, "middle")
            End If

            arr_NodeList = ele_XmlM.SelectNodes("Prop[@" & inserTel & "1>=" & ReloIndex + inseN & "]")
            If arr_NodeList.Count > 0 Then
                AdjustRangeAttributes(arr_NodeList, inserTel, ReloIndex, inseN, "down")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies one deletion rule, chosen by iZD, where inseI is the first deleted index, jy is the
    ''' count and StringCR picks the axis. An end that drops to or below its start is removed, which
    ''' turns the entry into a single cell.
    ''' </summary>
    Private Sub AdjustRangeAttributes(ByRef arr_Node As XmlNodeList, ByVal StringCR As String, ByVal inseI As Integer, ByVal jy As Integer, ByVal iZD As String)
        Dim ele_Col As XmlElement
        If arr_Node.Count < 0 Then Return
        If iZD = "up" Then ' 正数在上面
            For Each ele_Col In arr_Node
                ' With inseI 5 and jy 3, indexes 5..7 are deleted. Range 2..10 reaches 7, so it
                ' becomes 2..7. Range 2..6 is cut to 2..4. Range 4..5 is cut to 4..4 and loses its
                ' end.
                If ele_Col.GetAttribute(StringCR & "2") >= inseI + jy - 1 Then
                    ele_Col.SetAttribute(StringCR & "2", ele_Col.GetAttribute(StringCR & "2") - jy)
                Else
                    ele_Col.SetAttribute(StringCR & "2", inseI - 1)
                    If Val(ele_Col.GetAttribute(StringCR & "2")) <= Val(ele_Col.GetAttribute(StringCR & "1")) Then
                        ele_Col.RemoveAttribute(StringCR & "2")
                    End If
                End If
            Next
        ElseIf iZD = "middle" Then ' 正数在中间，删除
            For Each ele_Col In arr_Node
                ' An entry ending inside the deleted block is removed from its parent.
                If ele_Col.GetAttribute(StringCR & "2") < (inseI + jy) Then
                    ele_Col.ParentNode.RemoveChild(ele_Col)
                Else
                    ' With inseI 5 and jy 3, the range 6..12 becomes 5..9.
                    ele_Col.SetAttribute(StringCR & "1", inseI)
                    ele_Col.SetAttribute(StringCR & "2", ele_Col.GetAttribute(StringCR & "2") - jy)
                    If Val(ele_Col.GetAttribute(StringCR & "2")) <= Val(ele_Col.GetAttribute(StringCR & "1")) Then
                        ele_Col.RemoveAttribute(StringCR & "2")
                    End If
                End If
            Next
        ElseIf iZD = "down" Then
            For Each ele_Col In arr_Node
                ' With inseI 5 and jy 3, range 9..11 becomes 6..8; an entry without an end only
                ' has its start moved.
                ele_Col.SetAttribute(StringCR & "1", ele_Col.GetAttribute(StringCR & "1") - jy)
                If ele_Col.Attributes.GetNamedItem(StringCR & "2") Is Nothing = False Then
                    ele_Col.SetAttribute(StringCR & "2", ele_Col.GetAttribute(StringCR & "2") - jy)
                End If
            Next
        End If
    End Sub

#End Region


End Class
