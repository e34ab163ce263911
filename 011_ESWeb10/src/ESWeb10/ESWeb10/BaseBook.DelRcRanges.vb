' Adjusts a workbook's XML model after rows or columns are deleted from one sheet, editing XML
' roots that other parts of this partial class hold. The single method takes the table node where
' the deletion happened, an axis letter, the first deleted index and the deleted count. It then
' walks in turn through the table layout, lock areas, row heights or column widths, cell comments,
' an optional print-layout XML string, formula ranges and difference-formula ranges. Most sets are
' split by three XPath queries according to where each node starts relative to the deleted band,
' and each split is handed to delRc_procNode with the label "up", "middle" or "down". The layout
' root is reloaded only after all of these edits.
Imports System.Xml
Imports ADODB

Namespace ESWeb10.ESWeb10
    Partial Public Class BaseBook

#Region "公有接口"

#End Region

#Region "内部函数"

#Region "删除行列"
    ''' <summary>
    ''' insertAt picks the attribute names: "r" makes the code read and write r1, r2 and rn, and "c"
    ''' makes it use c1, c2 and cn. The deleted band runs from lBaseRc to lBaseRc+lDelNumOnTp-1.
    ''' printProp is ByRef, and a non-empty value is replaced with the rewritten print XML.
    ''' </summary>
    Private Sub delRc_procTp(ByVal insertAt As String, ByRef tNode As XmlElement, ByVal lBaseRc As Integer, ByVal lDelNumOnTp As Integer, Optional ByRef printProp As String = "")
        Dim sSh As String = tNode.GetAttribute("sh")
        ' Child nodes whose hm equals this value (2 for rows, 1 for columns) keep their end index,
        ' and every other child has its end index reduced.
        Dim hmTp As Integer = 2
        If insertAt = "c" Then
            hmTp = 1
        End If

        ' The owner table's end index drops by the deleted count while its start stays the same;
        ' for example, r2=20 with 3 rows deleted becomes 17.
        tNode.SetAttribute(insertAt & "2", CStr(CDbl(tNode.GetAttribute(insertAt & "2")) - lDelNumOnTp))
        Dim cNode As XmlElement
        For Each cNode In tNode.ChildNodes
            If CDbl(cNode.GetAttribute("hm")) <> hmTp Then
                cNode.SetAttribute(insertAt & "2", CStr(CDbl(cNode.GetAttribute(insertAt & "2")) - lDelNumOnTp))
            End If
        Next

        ' The owner id is excluded from every table and f query below, because its own end index
        ' was already adjusted above.
        Dim sOwnerTId As String = tNode.GetAttribute("i")
        Dim nList As XmlNodeList
        Dim curNode As XmlElement

        '删除后不空的表格
        nList = moTpRoot.SelectNodes("ts/t[@i!='" & sOwnerTId & "' and @sh=" & sSh & " and @" & insertAt & "1>=" & lBaseRc + lDelNumOnTp & "]")
        ' Tables starting at or past the first index after the band move both ends back by the
        ' count; with base 10 and count 3, a table at r1=15, r2=18 becomes 12, 15.
        For Each curNode In nList
            curNode.SetAttribute(insertAt & "1", CStr(CDbl(curNode.GetAttribute(insertAt & "1")) - lDelNumOnTp))
            curNode.SetAttribute(insertAt & "2", CStr(CDbl(curNode.GetAttribute(insertAt & "2")) - lDelNumOnTp))
        Next

        '删除后空表格的处理：删除后表格的起终行号相同时，则将终值设为起值+2
        nList = moTpRoot.SelectNodes("ts/t[@i!='" & sOwnerTId & "' and @sh=" & sSh & " and (@" & insertAt & "1<=" & lBaseRc & " and @" & insertAt & "2>" & lBaseRc & ")]")
        ' Tables that straddle the base index lose the count from their end only. If fewer than
        ' two rows or columns remain, the end is reset to start+2. For example, r1=5, r2=7, base 6
        ' and count 3 give r2=4 and a span of 0, so r2 becomes 7.
        For Each curNode In nList
            curNode.SetAttribute(insertAt & "2", CStr(CDbl(curNode.GetAttribute(insertAt & "2")) - lDelNumOnTp))
            If CDbl(curNode.GetAttribute(insertAt & "2")) - CDbl(curNode.GetAttribute(insertAt & "1")) + 1 < 2 Then
                curNode.SetAttribute(insertAt & "2", CStr(CDbl(curNode.GetAttribute(insertAt & "1")) + 2))
            End If
        Next

        '工作表内表格的f值处理：整行在删除行的下方的，f值减少
        nList = moTpRoot.SelectNodes("ts/t/f[../@i!='" & sOwnerTId & "' and @sh=" & sSh & " and @" & insertAt & "1>=" & lBaseRc + lDelNumOnTp & "]")
        ' This applies the same shift to f children of other tables, but the sheet and range tests
        ' read the f node's own sh and start attributes; only the table id is read from the
        ' parent.
        For Each curNode In nList
            curNode.SetAttribute(insertAt & "1", CStr(CDbl(curNode.GetAttribute(insertAt & "1")) - lDelNumOnTp))
            curNode.SetAttribute(insertAt & "2", CStr(CDbl(curNode.GetAttribute(insertAt & "2")) - lDelNumOnTp))
        Next

        '删除部分行列的不在删除区域内的表格内容格，其f值减少。f值的计算依据“删除部分行列的不在删除区域内的合并单元格，其f值减少”
        nList = moTpRoot.SelectNodes("ts/t/f[../@i!='" & sOwnerTId & "' and @sh=" & sSh & " and (@" & insertAt & "1<=" & lBaseRc & " and @" & insertAt & "2>" & lBaseRc & ")]")
        ' Straddling f nodes get the same end reduction and the same start+2 clamp as the
        ' straddling tables above.
        For Each curNode In nList
            curNode.SetAttribute(insertAt & "2", CStr(CDbl(curNode.GetAttribute(insertAt & "2")) - lDelNumOnTp))

            '删除后表格的起终行号相同
            If CDbl(curNode.GetAttribute(insertAt & "2")) - CDbl(curNode.GetAttribute(insertAt & "1")) + 1 < 2 Then
                curNode.SetAttribute(insertAt & "2", CStr(CDbl(curNode.GetAttribute(insertAt & "1")) + 2))
            End If
        Next


        '锁定区域的处理
        If Not IsNothing(moLockAreaRoot) Then
            '处理在删除区域的起点的锁定区域，删除后起点为删除起点
            nList = moLockAreaRoot.SelectNodes("sh/cell[../@i=" & sSh & " and @" & insertAt & "1<=" & lBaseRc & " and @" & insertAt & "2>=" & lBaseRc & "]")
            ' The three queries are disjoint: "up" covers areas that contain the base index,
            ' "middle" covers areas starting inside the band after the base, and "down" covers
            ' areas starting past the band. Areas that end before the base are never selected.
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "up", True, False, False, "")
            End If

            '处理在删除区域的中间的锁定区域
            nList = moLockAreaRoot.SelectNodes("sh/cell[../@i=" & sSh & " and @" & insertAt & "1>" & lBaseRc & " and @" & insertAt & "1<" & lBaseRc + lDelNumOnTp & "]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "middle", True, False, False, "")
            End If

            '处理在删除区域的尾后的锁定区域
            nList = moLockAreaRoot.SelectNodes("sh/cell[../@i=" & sSh & " and @" & insertAt & "1>=" & lBaseRc + lDelNumOnTp & "]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "down", True, False, False, "")
            End If
        End If

        '行列高度或宽度的更新
        Dim shNode As XmlElement = moTpRoot.SelectSingleNode("WebContent/bk/sh[@i='" & sSh & "']")
        ' The sheet's rn or cn count drops by the deleted count, so a sheet element with a
        ' matching i must exist under WebContent/bk, or this line fails on Nothing.
        shNode.SetAttribute(insertAt & "n", CStr(CDbl(shNode.GetAttribute(insertAt & "n")) - lDelNumOnTp))
        If insertAt = "r" Then
            '行高信息
            nList = shNode.SelectNodes("att/rows/rowheight/row[@r1<=" & lBaseRc & " and @r2>=" & lBaseRc & "]")
            If nList.Count > 0 Then
                ' Row-height ranges use the same three-way split as lock areas, but all three
                ' boolean arguments are False.
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "up", False, False, False, "")
            End If
            nList = shNode.SelectNodes("att/rows/rowheight/row[@r1>" & lBaseRc & " and @" & insertAt & "1<" & lBaseRc + lDelNumOnTp & "]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "middle", False, False, False, "")
            End If
            nList = shNode.SelectNodes("att/rows/rowheight/row[@r1>=" & lBaseRc + lDelNumOnTp & "]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "down", False, False, False, "")
            End If
        End If
        ' Column widths mirror the row-height handling, using c1 and c2 under att/cols/colwidth.
        If insertAt = "c" Then
            '列宽信息
            nList = shNode.SelectNodes("att/cols/colwidth/col[@c1<=" & lBaseRc & " and @c2>=" & lBaseRc & "]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "up", False, False, False, "")
            End If
            nList = shNode.SelectNodes("att/cols/colwidth/col[@c1>" & lBaseRc & " and @" & insertAt & "1<" & lBaseRc + lDelNumOnTp & "]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "middle", False, False, False, "")
            End If
            nList = shNode.SelectNodes("att/cols/colwidth/col[@c1>=" & lBaseRc + lDelNumOnTp & "]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "down", False, False, False, "")
            End If
        End If

        '删除批注中删除行列范围内的对象
        Dim csNode As XmlElement = moCsRoot.SelectSingleNode("cssh[@i=" & sSh & "]")
        '删除开始行列不为批注原点，但结束行列已经超过删除行列的批注
        nList = csNode.SelectNodes("c[@" & insertAt & "1>=" & lBaseRc & " and @" & insertAt & "1<" & lBaseRc + lDelNumOnTp & " and not(@" & insertAt & "2)]")
        ' Comments with no end attribute whose start lies inside the band are removed outright
        ' instead of being passed on for shifting.
        If nList.Count > 0 Then
            For Each curNode In nList
                csNode.RemoveChild(curNode)
            Next
        End If

        '删除开始行列为批注原点，结束行列也在删除行列范围内的批注
        nList = csNode.SelectNodes("c[@" & insertAt & "1<=" & lBaseRc & " and @" & insertAt & "2>=" & lBaseRc & "]")
        If nList.Count > 0 Then
            ' The remaining comment ranges are split into "up", "middle" and "down" with the same
            ' boolean arguments as lock areas.
            delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "up", True, False, False, "")
        End If
        '删除开始行列为批注原点，但结束列在批注右边的批注
        nList = csNode.SelectNodes("c[@" & insertAt & "1>" & lBaseRc & "and @" & insertAt & "1<" & lBaseRc + lDelNumOnTp & " and @" & insertAt & "2>=" & lBaseRc + lDelNumOnTp & "]")
        If nList.Count > 0 Then
            delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "middle", True, False, False, "")
        End If
        '此范围内的批注在删除区域右边
        nList = csNode.SelectNodes("c[@" & insertAt & "1>=" & lBaseRc + lDelNumOnTp & "]")
        If nList.Count > 0 Then
            delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "down", True, False, False, "")
        End If

        '2008-08-26: 处理套打属性
        If printProp IsNot Nothing AndAlso printProp.Length > 0 Then
            '有套打信息处理
            Dim odoc As New XmlDocument
            ' Clearing the resolver means no external entities or DTDs are fetched while the
            ' string is parsed.
            odoc.XmlResolver = Nothing
            odoc.LoadXml(printProp)

            Dim oRtRoot As XmlElement = odoc.DocumentElement
            ' Only the Sheet entry whose sh matches is passed to delRc_print, but the whole
            ' document element is serialised back into printProp even when no entry matches.
            Dim prtNode As XmlElement = oRtRoot.SelectSingleNode("RT/Sheet[@sh=" & sSh & "]")
            If prtNode Is Nothing = False Then
                delRc_print(prtNode, insertAt, sSh, lBaseRc, lDelNumOnTp)
            End If
            printProp = oRtRoot.OuterXml
        End If


        Dim fsRoot As XmlElement
        '公式信息修改
        fsRoot = Me.moFsRoot
        If fsRoot Is Nothing = False Then

            ' sRegion is passed to delRc_procNode for each rc set, and the pc queries then read it
            ' as a comma-separated list of rc ids.
            Dim sRegion As String = ""
            '增加、删除联动栏位公式时,针对外联数值表的联动栏位信息做增加、删除
            nList = fsRoot.SelectNodes("fm/rcs/rc[@sh=" & sSh & " and @" & insertAt & "1<=" & lBaseRc & " and @" & insertAt & "2>=" & lBaseRc & "]")
            If nList.Count > 0 Then
                ' Formula ranges (rc) use the three-way split with the first two boolean arguments
                ' True and the third False.
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "up", True, True, False, sRegion)
            End If

            nList = fsRoot.SelectNodes("fm/rcs/rc[@sh=" & sSh & " and @" & insertAt & "1>" & lBaseRc & " and @" & insertAt & "1<" & lBaseRc + lDelNumOnTp & "]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "middle", True, True, False, sRegion)
            End If

            nList = fsRoot.SelectNodes("fm/rcs/rc[@sh=" & sSh & " and @" & insertAt & "1>=" & lBaseRc + lDelNumOnTp & "]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "down", True, True, False, sRegion)
            End If

            '公式本身
            nList = fsRoot.SelectNodes("fm/rcs/rc/pc[@sh=" & sSh & " and @" & insertAt & "1<=" & lBaseRc & " and @" & insertAt & "2>=" & lBaseRc & " and not(contains('," & sRegion & ",',concat(',',../@i,',')))]")
            If nList.Count > 0 Then
                ' Formula source cells (pc) pass True for all three boolean arguments, which sets
                ' them apart from their rc parents.
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "up", True, True, True, "")
            End If

            nList = fsRoot.SelectNodes("fm/rcs/rc/pc[@sh=" & sSh & " and @" & insertAt & "1>" & lBaseRc & " and @" & insertAt & "1<" & lBaseRc + lDelNumOnTp & " and not(contains('," & sRegion & ",',concat(',',../@i,',')))]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "middle", True, True, True, "")
            End If

            nList = fsRoot.SelectNodes("fm/rcs/rc/pc[@sh=" & sSh & " and @" & insertAt & "1>=" & lBaseRc + lDelNumOnTp & " and not(contains('," & sRegion & ",',concat(',',../@i,',')))]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "down", True, True, True, "")
            End If
        End If


        Dim fcsAll As Object
        '差异公式修改
        fcsAll = Me.moFcsAllRoot
        ' fcsAll is declared as Object, so SelectNodes here is late-bound, and the code compiles
        ' only with Option Strict off.
        If fcsAll Is Nothing = False Then
            nList = fcsAll.SelectNodes("fcs/rng[@sh=" & sSh & " and @" & insertAt & "1<=" & lBaseRc & " and @" & insertAt & "2>=" & lBaseRc & "]")
            If nList.Count > 0 Then
                ' Difference-formula ranges use the same boolean arguments as formula rc ranges.
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "up", True, True, False, "")
            End If

            nList = fcsAll.SelectNodes("fcs/rng[@sh=" & sSh & " and @" & insertAt & "1>" & lBaseRc & " and @" & insertAt & "1<" & lBaseRc + lDelNumOnTp & "]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "middle", True, True, False, "")
            End If

            nList = fcsAll.SelectNodes("fcs/rng[@sh=" & sSh & " and @" & insertAt & "1>=" & lBaseRc + lDelNumOnTp & "]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "down", True, True, False, "")
            End If
            '差异公式源
            nList = fcsAll.SelectNodes("fcs/fc/fm/pc[@sh=" & sSh & " and @" & insertAt & "1<=" & lBaseRc & " and @" & insertAt & "2>=" & lBaseRc & "]")
            If nList.Count > 0 Then
                ' Difference-formula source cells pass False as the first boolean argument, unlike
                ' formula pc nodes.
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "up", False, True, True, "")
            End If

            nList = fcsAll.SelectNodes("fcs/fc/fm/pc[@sh=" & sSh & " and @" & insertAt & "1>" & lBaseRc & " and @" & insertAt & "1<" & lBaseRc + lDelNumOnTp & "]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "middle", False, True, True, "")
            End If

            ' After this last shift, delRc_delFcsOnDelRange handles difference formulas tied to
            ' the deleted range, and loadRoot then reloads moTpRoot so that it reflects every
            ' coordinate changed above.
            nList = fcsAll.SelectNodes("fcs/fc/fm/pc[@sh=" & sSh & " and @" & insertAt & "1>=" & lBaseRc + lDelNumOnTp & "]")
            If nList.Count > 0 Then
                delRc_procNode(nList, insertAt, lBaseRc, lDelNumOnTp, "down", False, True, True, "")
            End If

            '删除选择了删除范围内部的行、列、单元格的差异公式和公式源
            Me.delRc_delFcsOnDelRange(fcsAll, sSh, insertAt)
        End If

        '删除后重新加载tp
        loadRoot(Me.moTpRoot)
    End Sub
#End Region

#End Region

    End Class
End Namespace
