' Removes nested marked XML elements, passes node sets selected by column number to ShiftSubCtrls,
' and narrows each field of a table to listed row or column indexes through SetFieldRange. The
' three methods share no state. Each one works only on the XML node or field it is given.
Imports System.Data.OleDb
Imports System.Xml
Imports ES2Core.MathCore11

Imports ES2Core.GlobalWeb1

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook
    Private Sub RemoveNestedMarkedNodes(ByVal parent As System.Xml.XmlElement, _
                                        ByVal nodeName As String, _
                                        ByVal attrName As String)

        Dim nodes As System.Xml.XmlNodeList = Nothing
        ' The Nothing test forces a first query. After that, the loop repeats until no direct
        ' child still wraps a marked child.
        Do While (nodes Is Nothing) OrElse (nodes.Count > 0)
            If nodes IsNot Nothing Then
                ' The match is the inner marked element, so its ParentNode is the direct child
                ' removed. The query is rerun because the removal changes the tree.
                parent.RemoveChild(nodes.Item(0).ParentNode)
            End If
            ' The leading "./" searches only the direct children of parent.
            nodes = parent.SelectNodes("./" + nodeName + "[@" + attrName + "]/*" + "[@" + attrName + "]")
        Loop
    End Sub
    Private Sub AdjustSubCtrlColumns(ByVal root As System.Xml.XmlNode, _
                                        ByVal nodeName As String, _
                                        ByVal posBehav As String, _
                                        ByVal startCol As Long, _
                                        ByVal colCount As Long)

        ' A negative count is treated as its magnitude. For example, startCol 3 with colCount -2
        ' builds names from columns 3 and 5.
        colCount = System.Math.Abs(colCount)

        Dim nodes As XmlNodeList
        nodes = root.SelectNodes("//" + nodeName + "" + CStr(startCol) + "" + nodeName + "" + CStr(startCol + colCount) + "" + nodeName + "" + nodeName + "" + CStr(startCol) + "" + nodeName + "" + CStr(startCol + colCount) + "")
        If nodes.Count > 0 Then

        End If

        nodes = root.SelectNodes("//" + nodeName + "" + CStr(startCol) + "" + nodeName + "" + CStr(startCol) + "")
        If nodes.Count > 0 Then
            Me.ShiftSubCtrls(nodes, nodeName, startCol, colCount, "", True, False, False, "")
        End If

        nodes = root.SelectNodes("//" + nodeName + "" + CStr(startCol) + "" + nodeName + "" + CStr(startCol + colCount) + "" + nodeName + "" + CStr(startCol + colCount) + "")
        If nodes.Count > 0 Then
            Me.ShiftSubCtrls(nodes, nodeName, startCol, colCount, "", True, False, False, "")
        End If

        ' The element name here is formed from nodeName followed by the end column number.
        nodes = root.SelectNodes("//" + nodeName + "" + CStr(startCol + colCount) + "")
        If nodes.Count > 0 Then
            Me.ShiftSubCtrls(nodes, nodeName, startCol, colCount, "", True, False, False, "")
        End If
    End Sub
    Private Sub ApplyIndexesToFields(ByRef field As xlField, ByVal indexList As String)
        Dim indexes() As String

        Dim tableField As xlField
        Dim i As Integer
        Dim idx As Integer
        Dim j As Integer

        Dim rng As xlRng

        ' The table owning the given field is walked, so every sibling field is updated, not only
        ' field itself.
        With CType(field.Parent, xlTable)
            indexes = indexList.Split(",")
            For i = 1 To .fieldNum
                tableField = .at(i)
                ' One clone per field is reused across all indexes. Each pass overwrites only the
                ' row or column bounds.
                rng = tableField.rng.Clone
                For j = 0 To indexes.Length - 1
                    ' A blank or non-numeric entry in the comma list makes CInt throw.
                    idx = CInt(indexes(j))
                    ' Row-style tables set both row bounds to idx, and other styles set both
                    ' column bounds to idx.
                    If .Style = CESEnum_TabStyle.Row Then
                        rng.r1 = idx : rng.r2 = idx
                    Else
                        rng.c1 = idx : rng.c2 = idx
                    End If

                    Dim lRtn As Boolean = False
                    Me.SetFieldRange(tableField, rng, False, lRtn, True, False)
                Next
            Next
        End With
    End Sub

End Class
End Namespace
