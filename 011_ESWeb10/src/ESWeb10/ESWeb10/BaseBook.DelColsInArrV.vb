' Removes a run of columns from a sheet's cell grid and first repairs the merged cells that the
' deletion cuts through. The grid is a list of rows, and each row holds one Hashtable per column.
' A merge start carries colSpan and rowSpan, and each covered cell carries mc, its column offset
' from that start. The first pass shrinks merges that start left of the deleted block. The second
' pass rebuilds a start just after the block when the original start lies inside it.
Imports ESCalc
Imports System.Math
Imports System.Web
Imports System.io
Imports ESSnapShot
Imports ESCalc.Base
Imports ESCalc.Contants
Imports ESCalc.Xls
Imports System.text.RegularExpressions

Imports CoESOakLib
Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook


    ''' <summary>
    ''' baseRC is the zero-based first deleted column and delNum is how many columns go; merge
    ''' repair only looks at rows RngMergedMinR1 to RngMergedMaxR2 from the sheet info.
    ''' </summary>
    Private Sub delColInArrV(ByVal sh As Integer, ByVal baseRC As Integer, ByVal delNum As Integer)
        '删除列，并调整受影响的合并单元格
        Dim arrR, arrV, arrRM As System.Collections.ArrayList
        Dim r, c, mc, rc, rowMCount, colMCount, i As Integer
        Dim p As System.Collections.Hashtable
        Dim rowSpan, colSpan As Integer
        arrV = moArrV(sh)
        '找出删除列前面的列与删除列后面的列中受影响的合并单元格
        Dim moSheet As System.Collections.Hashtable
        Dim intMinMCR1, intMaxMCR2 As Integer, strR As String, strRexp As String
        moSheet = moSheetInfo(sh)
        ' Without this key both bounds stay 0, so both repair passes below are skipped.
        If moSheet.ContainsKey("RngMergedMinR1") = True Then        '移动后的列前面的列的被移动的列影响到的合并的单元格
            intMinMCR1 = moSheet.Item("RngMergedMinR1")
            intMaxMCR2 = moSheet.Item("RngMergedMaxR2")
        End If
        moSheet = Nothing
        strR = ""
        strRexp = ""
        ' strR collects the rows covered by an already handled merge's rowSpan, so the lower rows
        ' of that merge are not shrunk again.
        If baseRC - 1 >= 0 AndAlso intMinMCR1 > 0 Then           '处理行、列前的单元格的被影响的行或列的合并单元格
            For r = intMinMCR1 To intMaxMCR2
                If pubfunc.f_itemExists(r, strR, ",") = True Then
                    Continue For
                End If
                arrR = arrV.Item(r)
                p = arrR(baseRC - 1)
                If p.ContainsKey("colSpan") = False AndAlso p.ContainsKey("mc") = False Then
                    Continue For
                End If
                Dim cc As System.Collections.Hashtable
                If p.ContainsKey("colSpan") Then
                    cc = p
                Else
                    cc = arrR(baseRC - 1 - p.Item("mc"))
                    ' Example: start at column 2 with colSpan 3 and deletion from column 5 gives
                    ' 2+3-1=4 < 5, so the merge is untouched.
                    If baseRC - 1 - p.Item("mc") + cc.Item("colSpan") - 1 < baseRC Then             '合并的行开始列，列跨度索引C=c + colSpan -1，在移动的单元格前面，不处理
                        Continue For
                    End If
                End If
                rowMCount = PubWeb.getProp(cc, "rowSpan", 1) - 1
                For rc = 0 To rowMCount
                    If strR.Length > 0 Then strR &= ","
                    strR &= (r + rc).ToString()
                Next
                colSpan = cc.Item("colSpan")
                ' colMCount counts merged columns surviving right of the block. Start 2, colSpan
                ' 6, p at column 3 (mc 1), delete 4-5: 6-1-2-1=2 and the new colSpan is 4. If the
                ' merge ends inside the block, colMCount is negative and Min adds it back: colSpan
                ' 3 gives 3-2+1=2.
                colMCount = colSpan - PubWeb.getProp(p, "mc", 0) - delNum - 1
                colSpan = colSpan - delNum - Math.Min(colMCount, 0)
                If colSpan > 1 Then
                    cc.Item("colSpan") = colSpan
                Else

                    cc.Remove("colSpan")
                End If
                ' The surviving right-hand cells lose delNum from mc so the offsets match their
                ' positions after removal; listing the rows in strRexp keeps the second pass off
                ' them.
                If colMCount > 0 Then '修改移动行的单元格后面的行开始的跨行合并的合并的列数
                    For rc = 0 To rowMCount
                        If strRexp.Length > 0 Then strRexp &= ","
                        strRexp &= (r + rc).ToString()
                    Next
                    '原来是与行开始的合并列数的跨列一样，如果有跨列行测试，需要先测试跨列的工作表
                    For rc = 0 To rowMCount
                        arrRM = arrV.Item(r + rc)         '行数组，其中含了跨行量
                        For i = 0 To colMCount - 1
                            p = arrRM(baseRC + delNum + i)   '单元格
                            p.Item("mc") = p.Item("mc") - delNum
                        Next
                    Next
                End If

            Next
        End If
        '如果删除列后面的列是合并单元格的一部分，需要在删除列后面重新建立合并的单元格
        If baseRC + delNum <= arrV(intMinMCR1).Count - 1 AndAlso intMinMCR1 > 0 Then
            For r = intMinMCR1 To intMaxMCR2
                If pubfunc.f_itemExists(r, strRexp, ",") = True Then
                    Continue For
                End If

                arrR = arrV.Item(r)
                p = arrR.Item(baseRC + delNum)      '增量列
                If Not p.ContainsKey("mc") Then
                    Continue For
                End If
                Dim pF As System.Collections.Hashtable      '插入列增量的第1个单元格
                pF = arrR(baseRC + delNum - p.Item("mc"))
                rowMCount = PubWeb.getProp(pF, "rowSpan", 1) - 1
                For rc = 0 To rowMCount
                    If strRexp.Length > 0 Then strRexp &= ","
                    strRexp &= (r + rc).ToString()
                Next
                colSpan = pF.Item("colSpan")
                ' Example: start 4, colSpan 4, delete 3-4, p at column 5 with mc 1: three columns
                ' survive, so the new colSpan is 3.
                colMCount = colSpan - p.Item("mc")
                colSpan = colSpan - p.Item("mc")
                If colSpan > 1 Then
                    pF.Item("colSpan") = colSpan
                Else

                    pF.Remove("colSpan")
                End If
                arrR.Remove(p)  '移除插入列的单元格，需要重新插入新的单元格

                ' The clone of the start that is about to be deleted keeps the reduced colSpan and
                ' rowSpan and takes p's place, so it becomes the merge start after the shift.
                p = PubWeb.CloneObject(pF, 1)  '复制复制列的单元格
                PubWeb.appendProp(p, "v", "")
                PubWeb.appendProp(p, "txt", "")
                If p.ContainsKey("src") Then p.Remove("src")
                arrR.Insert(baseRC + delNum, p)

                '剩余的行需要调整移动的列后面的合并的单元格
                For rc = 0 To rowMCount
                    arrRM = arrV.Item(r + rc)         '行数组，其中含了跨行量
                    For i = 0 To colMCount - 1
                        p = arrRM(baseRC + delNum + i)   '单元格
                        If i = 0 Then
                            p.Remove("mc")                      '包括单元格也需要删除
                        Else
                            p.Item("mc") = i
                        End If
                    Next
                Next
            Next
        End If
        c = arrV.Count
        ' Removal comes last because every index above refers to pre-deletion column positions.
        For r = 0 To c - 1
            arrV.Item(r).RemoveRange(baseRC, delNum)
        Next
    End Sub


End Class
End Namespace
