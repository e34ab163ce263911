' Shifts row-position attributes on XML elements when rows are inserted into or deleted from a
' sheet, so that cell-range (cs) and print (row) records keep pointing at the right rows.
' ExpandTable0_cs and ExpandTable0_print each treat a positive insertRowNum as an insertion after
' row lOldR2 and a negative one as a deletion of that many rows. Insertion is handled inline,
' while deletion picks groups of elements by XPath and passes each group to DelRc_procNode with a
' mode flag. insertAt names the start attribute, and insertAt & "2" (end) and insertAt & "_Type"
' are read alongside it. Option Compare Text makes the type-string comparisons in DelRc_procNode
' case-insensitive.
Option Compare Text

Imports System.Xml

Partial Friend Class XlCaseBook
    Inherits XlBook

#Region "旧的处理类"

    ''' <summary>
    ''' Updates cs elements for a row insertion or deletion at lOldR2; sh and tpNode are not read
    ''' here. Each query starts with //, so it matches cs elements anywhere in the owning document,
    ''' and XPath converts the attribute text to a number for the comparisons.
    ''' </summary>
    Private Sub ExpandTable0_cs(ByVal oCsNode As System.Xml.XmlElement, ByVal insertAt As String, ByVal sh As String _
                , ByVal lOldR2 As Integer, ByVal insertRowNum As Integer, ByRef tpNode As XmlElement)
        '扩展其它表

        Dim i As Integer
        Dim tp As XmlElement
        Dim otps As XmlNodeList
        Dim tmp As XmlElement

        'BatchCopy
        If insertRowNum > 0 Then
            ' Example: lOldR2 = 5 and insertRowNum = 2 move an element starting at 5 to 7 and its
            ' end from 9 to 11; anything above 5 moves the same way.
            otps = oCsNode.SelectNodes("//cs[@" & insertAt & " >= " & lOldR2 & "]")
            For Each tmp In otps
                tmp.SetAttribute(insertAt, CDbl(tmp.GetAttribute(insertAt)) + insertRowNum)
                If tmp.Attributes.GetNamedItem(insertAt & "2") IsNot Nothing Then
                    tmp.SetAttribute(insertAt & "2", CDbl(tmp.GetAttribute(insertAt & "2")) + insertRowNum)
                End If
            Next

            ' Each 'r' element whose start equals lOldR2 at this point gets insertRowNum deep
            ' clones appended to oCsNode, the i-th offset by i on both start and end, so a start
            ' of 5 yields clones at 6 and 7.
            otps = oCsNode.SelectNodes("//cs[@" & insertAt & " = " & lOldR2 & "][@" & insertAt & "_Type = 'r' ]")
            For Each tmp In otps
                For i = 1 To insertRowNum
                    tp = CType(tmp.CloneNode(True), XmlElement)
                    oCsNode.AppendChild(tp)
                    tp.SetAttribute(insertAt, CDbl(tp.GetAttribute(insertAt)) + i)
                    If tp.Attributes.GetNamedItem(insertAt & "2") IsNot Nothing Then
                        tp.SetAttribute(insertAt & "2", CDbl(tp.GetAttribute(insertAt & "2")) + i)
                    End If
                Next
            Next

            ' 将已有的分组+1，然后截止点插入一个元素,R分组，已有的R分组
            otps = oCsNode.SelectNodes("//cs[@" & insertAt & "_Type = 'r' and @" & insertAt & " > " & lOldR2 & "] | //cs[@" & insertAt & "_Type = 'r' and @" & insertAt & " = " & lOldR2 & "] |  //cs[@" & insertAt & "_Type = 'r2' and @" & insertAt & " = " & lOldR2 & "]")
            ' The 'r' elements at or past lOldR2 and the 'r2' elements at lOldR2 have only their
            ' start moved again by insertRowNum; their end attributes are left as they are.
            For i = 0 To otps.Count - 1
                tp = CType(otps.Item(i), XmlElement)
                tp.SetAttribute(insertAt, CDbl(tp.GetAttribute(insertAt)) + insertRowNum)
            Next
        Else
            'DeleteRow
            insertRowNum = Math.Abs(insertRowNum)

            '除垂直方向resizeCell的其它cell区域,删除行后该元素所在行在删除行内了，则删除元素
            otps = oCsNode.SelectNodes("//cs[@" & insertAt & "_Type != 'v'][@" & insertAt & " > " & lOldR2 & "][@" & insertAt & " <= " & lOldR2 + insertRowNum & "]")
            ' A predicate on insertAt_Type is false when an element lacks that attribute, so the
            ' != 'v' filters also skip untyped elements. Non-'v' elements whose start falls inside
            ' the deleted rows are removed outright.
            If otps.Count > 0 Then
                For Each tmp In otps
                    oCsNode.RemoveChild(tmp)
                Next
            End If

            '除垂直方向resizeCell的其它cell区域,置入删除行的元素
            otps = oCsNode.SelectNodes("//cs[@" & insertAt & "_Type != 'v'][@" & insertAt & " = " & lOldR2 & "]")
            If otps.Count > 0 Then
                ' Elements starting exactly at lOldR2 go through Ins mode before any later shift,
                ' so they are judged against the original row numbers.
                DelRc_procNode(otps, insertAt, lOldR2, insertRowNum, "Ins")
            End If

            ' 当前区域
            otps = oCsNode.SelectNodes("//cs[@" & insertAt & " > " & lOldR2 & "][@" & insertAt & " <= " & lOldR2 + insertRowNum & "]")
            If otps.Count > 0 Then
                ' This query has no type filter, so 'v' elements inside the deleted rows reach
                ' Del, which removes those starting before the last deleted row and pulls back the
                ' one starting on it.
                DelRc_procNode(otps, insertAt, lOldR2, insertRowNum, "Del")
            End If

            '除垂直方向resizeCell的其它cell区域,大于删除范围的cell则向上缩小
            otps = oCsNode.SelectNodes("//cs[@" & insertAt & "_Type != 'v'][@" & insertAt & " >= " & lOldR2 + insertRowNum & "]")
            If otps.Count > 0 Then
                ' Elements starting at or after lOldR2 + insertRowNum move up on both attributes;
                ' this query runs after Del has already rewritten some starts.
                DelRc_procNode(otps, insertAt, lOldR2, insertRowNum, "All")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same scheme as ExpandTable0_cs, applied to row elements and without cloning on insert; sh is
    ''' not read.
    ''' </summary>
    Private Sub ExpandTable0_print(ByVal propNode As System.Xml.XmlElement, ByVal insertAt As String, ByVal sh As String _
                , ByVal lOldR2 As Integer, ByVal insertRowNum As Integer)
        '扩展其它表

        Dim onList As XmlNodeList
        Dim tp As XmlElement

        'BatchCopy
        If insertRowNum > 0 Then
            onList = propNode.SelectNodes("//row[@" & insertAt & " >= " & lOldR2 & "]")

            For Each tp In onList
                tp.SetAttribute(insertAt, CDbl(tp.GetAttribute(insertAt)) + insertRowNum)
                If tp.Attributes.GetNamedItem(insertAt & "2") IsNot Nothing Then
                    tp.SetAttribute(insertAt & "2", CDbl(tp.GetAttribute(insertAt & "2")) + insertRowNum)
                End If
            Next
            '替换交叉区域元素
            onList = propNode.SelectNodes("//row[@" & insertAt & "_Type = 'r' and @" & insertAt & " >" & lOldR2 & "]|//row[@" & insertAt & "_Type = 'r' and @" & insertAt & "=" & lOldR2 & "]|//row[@" & insertAt & "_Type = 'r2' and @" & insertAt + "2 = " & lOldR2 & "]")
            ' Unlike the cs version, 'r2' elements are matched by their end attribute equal to
            ' lOldR2, and only their start is shifted.
            For Each tp In onList
                tp.SetAttribute(insertAt, CDbl(tp.GetAttribute(insertAt)) + insertRowNum)
            Next
        Else
            'DeleteRow
            insertRowNum = Math.Abs(insertRowNum)

            '当前区域
            onList = propNode.SelectNodes("//row[@" & insertAt & " > " & lOldR2 & "][@" & insertAt & " <= " & lOldR2 + insertRowNum & "]")
            If onList.Count > 0 Then
            End If
            '起点元素处理
            onList = propNode.SelectNodes("//row[@" & insertAt & " = " & lOldR2 & "]")
            If onList.Count > 0 Then
                ' Rows starting at lOldR2 are trimmed by Ins, then rows inside the deleted span by
                ' Del, then rows beyond it by All; each query runs on the already updated
                ' document.
                DelRc_procNode(onList, insertAt, lOldR2, insertRowNum, "Ins")
            End If
            onList = propNode.SelectNodes("//row[@" & insertAt & " > " & lOldR2 & "][@" & insertAt & " <= " & lOldR2 + insertRowNum & "]")
            If onList.Count > 0 Then
                DelRc_procNode(onList, insertAt, lOldR2, insertRowNum, "Del")
            End If
            '大于范围的元素+1
            onList = propNode.SelectNodes("//row[@" & insertAt & " >= " & lOldR2 + insertRowNum & "]")
            If onList.Count > 0 Then
                DelRc_procNode(onList, insertAt, lOldR2, insertRowNum, "All")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies one deletion mode to every element of oNl: Ins for elements at the anchor row, Del
    ''' for those inside the deleted span, All for those past it.
    ''' </summary>
    Private Sub DelRc_procNode(ByRef oNl As XmlNodeList, ByVal insertAt As String, ByVal lOldR2 As Integer, ByVal insertRowNum As Integer, ByVal flag As String)
        Dim otps As XmlElement
        If oNl.Count < 0 Then Exit Sub

        If flag = "Ins" Then
            For Each otps In oNl
                ' With lOldR2 = 5: for insertRowNum = 1, a start of 5 passes 5 >= 5 and becomes 4;
                ' for insertRowNum = 3, it fails 5 >= 7, stays at 5 and may lose its end
                ' attribute.
                If CDbl(otps.GetAttribute(insertAt)) >= lOldR2 + insertRowNum - 1 Then
                    otps.SetAttribute(insertAt, CDbl(otps.GetAttribute(insertAt)) - insertRowNum)
                Else
                    otps.SetAttribute(insertAt, lOldR2)
                    ' The two types are compared as strings, case-insensitively; when the start
                    ' type sorts at or before the end type, the end attribute is dropped.
                    If otps.GetAttribute(insertAt & "_Type") <= otps.GetAttribute(insertAt & "2_Type") Then
                        otps.RemoveAttribute(insertAt & "2")
                    End If
                End If
            Next
        ElseIf flag = "Del" Then
            For Each otps In oNl
                ' Example with lOldR2 = 5 and insertRowNum = 2: a start of 6 is removed along with
                ' its whole region, while a start of 7 becomes 6 and an end of 10 becomes 8.
                If CDbl(otps.GetAttribute(insertAt)) < lOldR2 + insertRowNum Then
                    '删除元素区域是个整体
                    otps.ParentNode.RemoveChild(otps)
                Else
                    otps.SetAttribute(insertAt, lOldR2 + 1)
                    otps.SetAttribute(insertAt & "2", CDbl(otps.GetAttribute(insertAt & "2")) - insertRowNum)
                    If otps.GetAttribute(insertAt & "_Type") <= otps.GetAttribute(insertAt & "2_Type") Then
                        otps.RemoveAttribute(insertAt & "2")
                    End If
                End If
            Next
        ElseIf flag = "All" Then
            For Each otps In oNl
                ' Every element moves up by insertRowNum, and the end attribute is shifted only
                ' where present, for example from 9 to 7 when two rows are deleted.
                otps.SetAttribute(insertAt, CDbl(otps.GetAttribute(insertAt)) - insertRowNum)
                If (otps.Attributes.GetNamedItem(insertAt & "2") IsNot Nothing) Then
                    otps.SetAttribute(insertAt & "2", CDbl(otps.GetAttribute(insertAt & "2")) - insertRowNum)
                End If
            Next
        End If
    End Sub

#End Region
End Class
