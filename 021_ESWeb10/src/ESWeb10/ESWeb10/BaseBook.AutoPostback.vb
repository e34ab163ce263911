' Collects a map of cell ids from format ranges and table fields, then writes each collected value
' into the matching cell Hashtable; it also holds helpers that copy a cell's position onto an XML
' element, read and validate cell text, prune header and condition nodes, refresh summary nodes
' and run format conditions. ApplyAutoPostbackCells drives the main path. GetAutoPostbackCells
' clears the shared mhAutoPostbackCells and refills it through collectors that each call
' pushInHashTable with a sheet id, row, column and a flag (1 for format ranges, 32 and 64 for
' table fields). SetAutoPostbackValues then parses every key back into a 1-based sheet, row and
' column and stores the value in moArrV. The collectors must therefore run before the values are
' written.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web
Imports ESCal3


Imports ESWeb10.ESWeb10.PubWeb

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook

#If DUPLICATE_COPY Then ' the book's mhAutoPostbackCells (011's BaseBook.vb)
    ''' <summary>
    ''' Compiled only when DUPLICATE_COPY is defined; keys are cell ids that parseId later splits
    ''' into sheet, row and column, and values are integers written into the cells.
    ''' </summary>
    Dim mhAutoPostbackCells As Dictionary(Of String, Integer)
#End If

    ''' <summary>
    ''' Copies a cell's position onto an XML element: one value taken from the cell, the sheet as a
    ''' 1-based number, the row and column, then an end row and end column. The element is left
    ''' untouched when the cell's stored edit style is below editStyle.cantEdit.
    ''' </summary>
    Private Sub SetCellLocation(ByVal element As Xml.XmlElement, ByVal sheetIndex As Integer, ByVal row As Long, ByVal col As Long)

        Dim cell As Hashtable
        cell = ArrV(sheetIndex)(row)(col)
        If cell(DynamicCast.NQGf5BmJofYlFWlyH1(DynamicCast.pVt7PmX8gyqhQMBlsy2)) < editStyle.cantEdit Then Exit Sub
        With element
            .SetAttribute(DynamicCast.a1v7Ky5QIE1VYldPXp2(DynamicCast.pVt7PmX8gyqhQMBlsy2), CStr(cell(DynamicCast.NM8h6Qo8AcJp63Yzxj1(DynamicCast.pVt7PmX8gyqhQMBlsy2))))
            .SetAttribute(DynamicCast.f5O703jUQ0NdHUUBc52(DynamicCast.pVt7PmX8gyqhQMBlsy2), CStr(sheetIndex + 1))
            .SetAttribute(DynamicCast.JR1GAgY8bXfFYgp4bn(DynamicCast.pVt7PmX8gyqhQMBlsy2), CStr(row))
            .SetAttribute(DynamicCast.gTO383kgdixhSdW1kD0(DynamicCast.pVt7PmX8gyqhQMBlsy2), CStr(col))

            ' Without the checked key the end row equals the start row; otherwise it is the row
            ' plus a count stored in the cell, minus one, so row 5 with a count of 3 gives 7.
            If Not cell.ContainsKey(DynamicCast.bYp7NppT7hyp5fPNnY3(DynamicCast.pVt7PmX8gyqhQMBlsy2)) Then
                .SetAttribute(DynamicCast.uqWO1IhWiVnwy4efd62(DynamicCast.pVt7PmX8gyqhQMBlsy2), CStr(row))
            Else
                .SetAttribute(DynamicCast.j7uCYQoBFZo92RwCr72(DynamicCast.pVt7PmX8gyqhQMBlsy2), CStr(row + cell(DynamicCast.mWa6qx8tF8c653exqj4(DynamicCast.pVt7PmX8gyqhQMBlsy2)) - 1))
            End If
            ' Columns follow the same rule: column 2 with a count of 4 gives an end column of 5.
            If Not cell.ContainsKey(DynamicCast.y2FWgujaYK7FAUlYV3(DynamicCast.pVt7PmX8gyqhQMBlsy2)) Then
                .SetAttribute(DynamicCast.hWY8MZuQBechDkR2TG1(DynamicCast.pVt7PmX8gyqhQMBlsy2), CStr(col))
            Else
                .SetAttribute(DynamicCast.mYpxM5wfKc8CbMRQTu(DynamicCast.pVt7PmX8gyqhQMBlsy2), CStr(col + cell(DynamicCast.sI0Apw4Kejx4q8O5r7n(DynamicCast.pVt7PmX8gyqhQMBlsy2)) - 1))
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns a cell's value as text through getValFmArrv, which also fills cellFormat by
    ''' reference; a Nothing value gives an empty string. With validate set, each failed check
    ''' appends an error record to errors, so that list must exist before the call.
    ''' </summary>
    Private Function GetCellText(ByVal sheets As ArrayList, ByVal sheetIndex As Integer, ByVal row As Integer, ByVal col As Integer, ByRef hasError As Boolean, ByRef errorSheet As Integer, ByRef errors As ArrayList, Optional ByVal validate As Boolean = False, Optional ByVal valueType As Integer = 0, Optional ByRef cellFormat As String = "") As String

        Dim text As String, value As Object
        Dim errorMessage As String
        Dim errorInfo As Hashtable

        text = ""
        value = Me.getValFmArrv(sheets(sheetIndex)(row), sheets(sheetIndex), row, col, cellFormat)

        If Not value Is Nothing Then text = value.ToString

        ' For type 1, fractions strictly between 0 and 1 are rendered again from their Double
        ' value, so "0.50" becomes "0.5"; 0, 1, negatives and larger values keep their text.
        If valueType = 1 AndAlso IsNumeric(text) AndAlso (CDbl(text) > 0 And CDbl(text) < 1) Then
            text = Format(CDbl(text))
        End If

        If validate Then

            errorMessage = ""
            ' Blank or whitespace-only text always passes. Only type 1 (must be numeric) and type
            ' 3 (must parse as a date) are checked, and any other type never produces an error.
            If text.Trim <> "" Then

                Select Case valueType
                    Case 1
                        If Not (IsNumeric(text)) Then errorMessage = DynamicCast.IhfzoewF9Le8Q6e8jmj(DynamicCast.pVt7PmX8gyqhQMBlsy2)

                    Case 3
                        If Not IsDate(text) Then errorMessage = DynamicCast.z1Uzv8NWXzxXkbs7Sc2(DynamicCast.pVt7PmX8gyqhQMBlsy2)

                End Select

                If errorMessage <> "" Then

                    ' Both statements after Then belong to the single-line If, so once hasError is
                    ' true, errorSheet keeps the sheet of the first error across calls.
                    If Not (hasError) Then hasError = True : errorSheet = sheetIndex

                    ' Each error records the sheet index as passed (0-based), the row, the column
                    ' and the message.
                    errorInfo = New Hashtable
                    errorInfo.Add(DynamicCast.y7QTWRCIgBMXq93kex(DynamicCast.pVt7PmX8gyqhQMBlsy2), sheetIndex)
                    errorInfo.Add(DynamicCast.LL9UsrnU0bWc7efl726(DynamicCast.pVt7PmX8gyqhQMBlsy2), row)
                    errorInfo.Add(DynamicCast.J60TIFu5y61AgvAed5(DynamicCast.pVt7PmX8gyqhQMBlsy2), col)
                    errorInfo.Add(DynamicCast.zig5YZsDidLLOajnf58(DynamicCast.pVt7PmX8gyqhQMBlsy2), errorMessage)
                    errors.Add(errorInfo)

                End If

            End If
        End If

        Return text

    End Function

    ''' <summary>
    ''' Gathers ids into a delimited list with f_appItemToList. The first query covers the given
    ''' sheet and is skipped when sheetIndex is below 0; the second runs regardless. Matching
    ''' condition nodes are then deleted from both roots, followed by matching header nodes from
    ''' both roots.
    ''' </summary>
    Private Sub RemoveSheetHeaders(ByRef specialRoot As Xml.XmlElement, ByRef allRoot As Xml.XmlElement, ByVal sheetIndex As Integer)

        ' delete all colHd/rwHd of specified sheet in fcsSpecial and fcsAll!

        Dim nodes As Xml.XmlNodeList
        Dim idList As String = ""
        Dim node As Xml.XmlElement
        Dim match As Xml.XmlElement
        Dim filter As String

        If sheetIndex > -1 Then

            nodes = specialRoot.SelectNodes(DynamicCast.UWSdhISwbWtxn2YnOq(DynamicCast.pVt7PmX8gyqhQMBlsy2) & CStr(sheetIndex) & DynamicCast.fHVRjXN2tLznnypijG4(DynamicCast.pVt7PmX8gyqhQMBlsy2))
            If nodes.Count > 0 Then
                For Each node In nodes
                    f_appItemToList(node.GetAttribute(DynamicCast.qCgf31zEtbrMqtesEZ2(DynamicCast.pVt7PmX8gyqhQMBlsy2)), idList, DynamicCast.VFGggXExgoMMY9WZhC(DynamicCast.pVt7PmX8gyqhQMBlsy2), True)
                Next
            End If

        End If


        nodes = specialRoot.SelectNodes(DynamicCast.d1696WjjOLsjXd9vMZ2(DynamicCast.pVt7PmX8gyqhQMBlsy2))
        If nodes.Count > 0 Then
            For Each node In nodes
                f_appItemToList(node.GetAttribute(DynamicCast.QbAE8w4VYp3NNtWXI92(DynamicCast.pVt7PmX8gyqhQMBlsy2)), idList, DynamicCast.HewmV8HlcIhp4tEXgG1(DynamicCast.pVt7PmX8gyqhQMBlsy2), True)
            Next
        End If


        ' An empty list means neither query found anything, so both trees are left unchanged.
        If idList <> "" Then

            ' remove all conditions in fcsSpecial and fcsAll
            filter = DynamicCast.f7QptqMRF40pQ59lOO(DynamicCast.pVt7PmX8gyqhQMBlsy2) & idList & DynamicCast.fCARU7YnKEGuc1TXeP0(DynamicCast.pVt7PmX8gyqhQMBlsy2)
            nodes = specialRoot.SelectNodes(DynamicCast.kWQUD3KJhMLEGlsGD73(DynamicCast.pVt7PmX8gyqhQMBlsy2) & filter)
            For Each node In nodes
                node.ParentNode.RemoveChild(CType(node, Xml.XmlNode))

                ' A removed node keeps its attributes after RemoveChild, so its attribute can
                ' still key the lookup of the paired node under allRoot; when no pair exists,
                ' nothing further is removed.
                match = allRoot.SelectSingleNode(DynamicCast.HIGUr5R2u5RRkzxQVi1(DynamicCast.pVt7PmX8gyqhQMBlsy2) & node.GetAttribute(DynamicCast.By8ZingHAwnPwvVqmp3(DynamicCast.pVt7PmX8gyqhQMBlsy2)) & DynamicCast.CbLI8RqYK6b7WX4Vuc4(DynamicCast.pVt7PmX8gyqhQMBlsy2))
                If Not match Is Nothing Then match.ParentNode.RemoveChild(match)

            Next


            ' remove all headers in fcsSpecial
            filter = DynamicCast.I3andD2fjQJWszOhgN1(DynamicCast.pVt7PmX8gyqhQMBlsy2) & idList & DynamicCast.Ik0rY1MCfebOvwbHs83(DynamicCast.pVt7PmX8gyqhQMBlsy2)

            nodes = specialRoot.SelectNodes(DynamicCast.PLFRjwr91S3x1paDqr3(DynamicCast.pVt7PmX8gyqhQMBlsy2) & filter)
            For Each node In nodes
                node.ParentNode.RemoveChild(CType(node, Xml.XmlNode))
            Next

            ' remove all headers in fcsAll
            nodes = allRoot.SelectNodes(DynamicCast.CCBOUalBafFF61rhLi1(DynamicCast.pVt7PmX8gyqhQMBlsy2) & filter)

            ' The header query on allRoot reuses the same id filter built for specialRoot.
            For Each node In nodes
                node.ParentNode.RemoveChild(CType(node, Xml.XmlNode))
            Next

        End If

    End Sub

    ''' <summary>
    ''' Refreshes each node selected under moCsRoot with the current text of the cell it points at,
    ''' writing the same text into two attributes.
    ''' </summary>
    Private Sub UpdateSummaryCells(ByVal sheets As ArrayList, ByVal sheetIndex As Integer)

        Dim sheet As Integer
        Dim col As Integer
        Dim row As Integer

        Dim nodes As Xml.XmlNodeList = Me.moCsRoot.SelectNodes(DynamicCast.R1l26bH3a9rjdXgDgm3(DynamicCast.pVt7PmX8gyqhQMBlsy2))
        Dim node As Xml.XmlElement
        Dim text As String

        For Each node In nodes
            ' The sheet number is read from the parent node and is 1-based in the XML, so "2"
            ' addresses sheets(1); row and column are used as stored.
            sheet = CInt(node.ParentNode.Attributes.GetNamedItem(DynamicCast.G0nQlaNgo0mTUyCMbQ3(DynamicCast.pVt7PmX8gyqhQMBlsy2)).InnerText - 1)
            row = CInt(node.GetAttribute(DynamicCast.yCcagUssiopbb8PbBw1(DynamicCast.pVt7PmX8gyqhQMBlsy2)))
            col = CInt(node.GetAttribute(DynamicCast.OpcxAFL7RSMZBFiXmM3(DynamicCast.pVt7PmX8gyqhQMBlsy2)))


            ' Info is reached late-bound on the cell object, which Option Strict Off allows; a
            ' sheet, row or column outside sheets raises an exception rather than being skipped.
            text = CStr(sheets(sheet)(row)(col).Info(DynamicCast.pzJst1Rk5Up6c6wK6ei(DynamicCast.pVt7PmX8gyqhQMBlsy2)))

            node.SetAttribute(DynamicCast.oB1Vd3rIqpabzIeWGK7(DynamicCast.pVt7PmX8gyqhQMBlsy2), text)
            node.SetAttribute(DynamicCast.IYS7vOJkkFPkTzl6lU7(DynamicCast.pVt7PmX8gyqhQMBlsy2), text)

        Next


    End Sub

    ''' <summary>
    ''' Runs moCalculator.calFormatConditions once for each child of moFcsAllRoot, in document
    ''' order. A missing or empty root returns at once.
    ''' </summary>
    Private Sub CalcFormatConditions()

        Dim list As ArrayList
        Dim root As Xml.XmlElement
        root = Me.moFcsAllRoot

        If root Is Nothing Then Exit Sub
        If root.ChildNodes.Count = 0 Then Exit Sub

        list = New ArrayList

        Dim condition As Xml.XmlElement
        For Each condition In root
            moCalculator.calFormatConditions(condition)
        Next

    End Sub

    ''' <summary>
    ''' Collection must come first because it rebuilds mhAutoPostbackCells; writing is skipped when
    ''' nothing was collected.
    ''' </summary>
    Private Sub ApplyAutoPostbackCells()

        GetAutoPostbackCells()
        If mhAutoPostbackCells.Count > 0 Then
            SetAutoPostbackValues()
        End If

    End Sub

#If DUPLICATE_COPY Then ' 011's BaseBook.AutoChange.vb holds the built copy
    ''' <summary>
    ''' Compiled only when DUPLICATE_COPY is defined. Clears the shared map, then runs the
    ''' collectors in a fixed order: format ranges, three further collectors, table fields with
    ''' TriggerAutoId, and finally fields with TriggerEncode.
    ''' </summary>
    Public Sub GetAutoPostbackCells()

        mhAutoPostbackCells.Clear()
        InitFormatRangeAutoPostback()
        FcTlouwUvN()
        gurlPDXj1N()
        GtklFpG13r()
        InitTriggerAutoIdPostback()

        InitTriggerEncodePostback()

    End Sub
#End If

    ''' <summary>
    ''' Writes each collected value into its cell Hashtable in moArrV, overwriting when the checked
    ''' key is present and adding an entry otherwise.
    ''' </summary>
    Private Sub SetAutoPostbackValues()

        Dim col As Integer, sheet As Integer, row As Integer
        Dim enumerator As Collections.IEnumerator
        Dim cell As Hashtable
        Dim entry As Object

        If mhAutoPostbackCells.Count = 0 Then Exit Sub

        enumerator = CType(mhAutoPostbackCells.GetEnumerator, Collections.IEnumerator)

        ' Entries come through a plain IEnumerator, so key and value are read late-bound, and
        ' parseId turns each key back into sheet, row and column.
        Do While enumerator.MoveNext

            entry = enumerator.Current
            parseId(CStr(entry.key), sheet, row, col)
            ' Sheet numbers in the keys are 1-based, while moArrV is indexed from 0.
            sheet = sheet - 1

            ' Any failure, such as a sheet, row or column outside moArrV or a missing cell, is
            ' swallowed, so that entry is skipped and the loop continues.
            Try
                cell = moArrV(sheet)(row)(col)
                If cell.ContainsKey(DynamicCast.qaPmtskHEVWa6rAPK0(DynamicCast.pVt7PmX8gyqhQMBlsy2)) Then
                    cell(DynamicCast.mhClsTdPCS0nzNmGLA(DynamicCast.pVt7PmX8gyqhQMBlsy2)) = entry.value
                Else
                    cell.Add(DynamicCast.m90tJjUEydrrbTr9O1(DynamicCast.pVt7PmX8gyqhQMBlsy2), entry.value)
                End If

            Catch

            End Try
        Loop

    End Sub

    ''' <summary>
    ''' Flags with 1 every cell covered by each range node selected under moFsRoot. Nothing is added
    ''' when moFsRoot is Nothing or has no children.
    ''' </summary>
    Private Sub InitFormatRangeAutoPostback()

        Dim colFirst As Integer
        Dim colLast As Integer
        Dim row As Integer
        Dim col As Integer

        Dim colStart As Integer, colEnd As Integer, rowStart As Integer, rowEnd As Integer

        Dim nodes As Xml.XmlNodeList
        Dim formatNode As Xml.XmlElement
        Dim rangeNode As Xml.XmlElement
        Dim parentElement As Xml.XmlElement
        Dim rowFirst As Integer, rowLast As Integer, sheetId As String
        Dim srcCol As Integer
        Dim srcRow As Integer

        If Not Me.moFsRoot Is Nothing Then
            If Me.moFsRoot.ChildNodes.Count = 0 Then Exit Sub

            nodes = Me.moFsRoot.SelectNodes(DynamicCast.kDTP0vWCAaKn6uN12D1(DynamicCast.pVt7PmX8gyqhQMBlsy2))

            For Each rangeNode In nodes

                parentElement = CType(rangeNode.ParentNode, Xml.XmlElement)

                ' The parent's two optional attributes default to 0 and are compared with two
                ' required ones. If either optional value is larger, the range is expanded per
                ' source cell; otherwise the range node's own bounds are used directly.
                If CLng(IIf(parentElement.HasAttribute(DynamicCast.SjoNkD6uV5Ubcs6P7O5(DynamicCast.pVt7PmX8gyqhQMBlsy2)), parentElement.GetAttribute(DynamicCast.m1iXxbtMMsX3swXHFs2(DynamicCast.pVt7PmX8gyqhQMBlsy2)), 0)) > CLng(parentElement.GetAttribute(DynamicCast.eJCCpo7cAIfT3Pltqf0(DynamicCast.pVt7PmX8gyqhQMBlsy2))) Or CLng(IIf(parentElement.HasAttribute(DynamicCast.VOypGkDNKXZVr7APp67(DynamicCast.pVt7PmX8gyqhQMBlsy2)), parentElement.GetAttribute(DynamicCast.x6XyukX64d8JpaLD5E6(DynamicCast.pVt7PmX8gyqhQMBlsy2)), 0)) > CLng(parentElement.GetAttribute(DynamicCast.QjLxbnnrON3b63LXh82(DynamicCast.pVt7PmX8gyqhQMBlsy2))) Then

                    formatNode = CType(parentElement.ParentNode.ParentNode.SelectSingleNode(DynamicCast.ujv3rIiEipEuip3VHb7(DynamicCast.pVt7PmX8gyqhQMBlsy2) & rangeNode.GetAttribute(DynamicCast.ZCQfeKpR32nymbbtvx4(DynamicCast.pVt7PmX8gyqhQMBlsy2)) & DynamicCast.XwUoDHBC6V43YPljjE2(DynamicCast.pVt7PmX8gyqhQMBlsy2)), Xml.XmlElement)
                    With parentElement
                        rowFirst = CInt(.GetAttribute(DynamicCast.j2WVxOFOr88tDwcsYE4(DynamicCast.pVt7PmX8gyqhQMBlsy2)))
                        colFirst = CInt(.GetAttribute(DynamicCast.FkovjmLk1ZdrahCE5t6(DynamicCast.pVt7PmX8gyqhQMBlsy2)))
                        rowLast = CInt(IIf(.HasAttribute(DynamicCast.ZlT5hUtKvKbxLgVlmB4(DynamicCast.pVt7PmX8gyqhQMBlsy2)), .GetAttribute(DynamicCast.bfaJxvxFIALdFOByebd2(DynamicCast.pVt7PmX8gyqhQMBlsy2)), 0))
                        colLast = CInt(.GetAttribute(DynamicCast.m2qwKxhTudxgYcdSqKh2(DynamicCast.pVt7PmX8gyqhQMBlsy2)))
                        sheetId = rangeNode.GetAttribute(DynamicCast.r025FTPy9J0cq3sUL3(DynamicCast.pVt7PmX8gyqhQMBlsy2))

                        ' For each source cell of the parent's block, moCalculator.getParamsRng
                        ' fills rowStart, colStart, rowEnd and colEnd by reference with a target
                        ' rectangle, and each cell in that rectangle is flagged.
                        For srcRow = rowFirst To rowLast
                            For srcCol = colFirst To colLast
                                Me.moCalculator.getParamsRng(parentElement, rangeNode, srcRow, srcCol, rowStart, colStart, rowEnd, colEnd, False, False)
                                For row = rowStart To rowEnd
                                    For col = colStart To colEnd
                                        pushInHashTable(sheetId, row, col, 1)
                                    Next
                                Next
                            Next
                        Next

                    End With

                Else
                    With rangeNode
                        rowStart = CInt(.GetAttribute(DynamicCast.WC951nSyJR3XKK6Gc72(DynamicCast.pVt7PmX8gyqhQMBlsy2)))
                        colStart = CInt(.GetAttribute(DynamicCast.WEjykqb0Iwftgj1wGv3(DynamicCast.pVt7PmX8gyqhQMBlsy2)))
                        ' A missing end attribute reads as 0, and a For loop whose end is below
                        ' its start runs zero times.
                        rowEnd = CInt(IIf(.HasAttribute(DynamicCast.ABJBFMgjrdkPmzmROr3(DynamicCast.pVt7PmX8gyqhQMBlsy2)), .GetAttribute(DynamicCast.y5CLBgpnF4KC9N4Pn33(DynamicCast.pVt7PmX8gyqhQMBlsy2)), 0))
                        colEnd = CInt(IIf(.HasAttribute(DynamicCast.bl8VM8Ez49AKqDnrlH1(DynamicCast.pVt7PmX8gyqhQMBlsy2)), .GetAttribute(DynamicCast.jd0HXtan64cJukcqy35(DynamicCast.pVt7PmX8gyqhQMBlsy2)), 0))
                        sheetId = .GetAttribute(DynamicCast.jckHYSxF8sznSNZfK11(DynamicCast.pVt7PmX8gyqhQMBlsy2))
                    End With

                    For row = rowStart To rowEnd
                        For col = colStart To colEnd
                            pushInHashTable(sheetId, row, col, 1)
                        Next
                    Next
                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Flags with 32 every cell in the range of each table field whose TriggerAutoId is non-empty.
    ''' Tables and fields are indexed from 1, and the table's SheetId becomes the sheet part of the
    ''' key.
    ''' </summary>
    Private Sub InitTriggerAutoIdPostback()

        Dim field As xlField
        Dim table As xlTable
        Dim sheetId As String
        Dim row As Integer, col As Integer, tableIndex As Integer, fieldIndex As Integer
        Dim ranges As New Hashtable

        For tableIndex = 1 To Tables.Count
            table = Tables.item(tableIndex)
            sheetId = CStr(table.SheetId)

            For fieldIndex = 1 To table.fieldNum
                field = table(fieldIndex)
                With field
                    If Not String.IsNullOrEmpty(.TriggerAutoId) Then
                        ' The range is inclusive at both ends: r1 1 to r2 3 with c1 2 to c2 2
                        ' flags three cells.
                        For row = .rng.r1 To .rng.r2
                            For col = .rng.c1 To .rng.c2
                                pushInHashTable(sheetId, row, col, 32)
                            Next
                        Next
                    End If
                End With
            Next
        Next

    End Sub

    ''' <summary>
    ''' Walks tables and fields the same way as InitTriggerAutoIdPostback, but selects fields with a
    ''' non-empty TriggerEncode and passes flag 64.
    ''' </summary>
    Private Sub InitTriggerEncodePostback()

        Dim field As xlField
        Dim table As xlTable
        Dim sheetId As String
        Dim row As Integer, col As Integer, tableIndex As Integer, fieldIndex As Integer
        Dim ranges As New Hashtable

        For tableIndex = 1 To Tables.Count
            table = Tables.item(tableIndex)
            sheetId = CStr(table.SheetId)

            For fieldIndex = 1 To table.fieldNum
                field = table(fieldIndex)
                With field
                    If Not String.IsNullOrEmpty(.TriggerEncode) Then
                        For row = .rng.r1 To .rng.r2
                            For col = .rng.c1 To .rng.c2
                                pushInHashTable(sheetId, row, col, 64)

                            Next
                        Next
                    End If
                End With
            Next
        Next

    End Sub

End Class
End Namespace
