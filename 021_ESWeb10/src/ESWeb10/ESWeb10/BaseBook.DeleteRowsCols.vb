' Removes a block of entries from a sheet held in moArrV while keeping merged-cell bookkeeping
' consistent. Each cell is a Hashtable in which a merge head stores its span in dRow/dCol and
' eRow/eCol, and other cells store offsets back to the head. KDelC removes e entries of the outer
' list at index d. KDelR removes e entries at index d from every inner list. Each method first
' repairs merges that cross the deleted block, working on pre-deletion indices, and only then
' removes the block.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook

    '刪除式：刪除 c工作表 d列 e列數
    Private Sub KDelC(ByVal c As Integer, ByVal d As Integer, ByVal e As Integer)
        ' Deletes outer entries d to d+e-1 of sheet c. The inner index cA runs from aCol to cCol.
        ' Along the outer index, dRow is the head's span and eRow or dCol is a cell's offset back
        ' to its head; eCol is the head's inner width.
        Dim oSheet As ArrayList
        Dim oCopySheet As ArrayList

        oSheet = moArrV(c)
        Dim oRowSheet As ArrayList
        Dim h As Integer, k As Integer, s As Integer
        Dim oCell As Hashtable
        Dim oCopyCell As Hashtable
        Dim oDelCell As Hashtable
        Dim MaxColCount As Integer
        Dim tmpDelColCount As Integer
        Dim LatestConStrB As String
        Dim LatestConStrC As String

        ' The aCol/cCol bounds come from the sheet info. When they are absent, both stay 0 and all
        ' merge repair is skipped, leaving only the RemoveRange.
        Dim oSheetInfo As Hashtable = moSheetInfo(c)
        Dim SheetaCol As Integer = 0
        Dim SheetcCol As Integer = 0
        If oSheetInfo.ContainsKey("aCol") Then
            SheetaCol = oSheetInfo("aCol")
            SheetcCol = oSheetInfo("cCol")
        End If
        oSheetInfo = Nothing

        ' Both strings are comma-joined lists of inner indices. B marks columns already handled
        ' above the cut; C marks columns whose trailing cells below the cut were already reoffset,
        ' so the second pass skips them.
        LatestConStrB = ""
        LatestConStrC = ""

        '合併欄列處理
        If d - 1 >= 0 AndAlso SheetaCol > 0 Then
            oCopySheet = oSheet(d - 1) 'oCopySheet先用該列，合併列與此列相同，不理他
            Dim cA As Integer
            For cA = SheetaCol To SheetcCol
                ' A merge spanning eCol columns is handled once from its first column; its other
                ' columns are listed in B and skipped here.
                If f_itemExists(cA, LatestConStrB, "") = True Then
                    Continue For
                End If
                oCopyCell = oCopySheet(cA)
                If Not oCopyCell.ContainsKey("dCol") AndAlso Not oCopyCell.ContainsKey("eRow") Then
                    Continue For '無合併
                End If
                If oCopyCell.ContainsKey("dRow") Then
                    '在合併儲存格的首欄
                    oDelCell = oCopyCell
                Else
                    ' A cell inside a merge reaches its head by stepping eRow entries back.
                    oDelCell = oSheet(d - 1 - oCopyCell("eRow"))(cA)
                    ' Example: a head at entry 3 with dRow 6 covers entries 3 to 8. With d=5 the
                    ' cell at entry 4 has eRow 1, and 3+6-1=8 is not below 5, so the merge is
                    ' processed.
                    If d - 1 - oCopyCell("eRow") + oDelCell("dRow") - 1 < d Then
                        Continue For '合併儲存格不包括刪除的欄，略過不處理
                    End If
                End If
                ' The eCol value is read through getProp with 1 as the default, so an unmerged
                ' width of one gives MaxColCount 0.
                MaxColCount = getProp(oDelCell, "eCol", 1) - 1

                For k = 0 To MaxColCount
                    If LatestConStrB.Length > 0 Then
                        LatestConStrB = LatestConStrB & ","
                    End If
                    LatestConStrB = LatestConStrB & (cA + k).ToString()
                Next

                ' Continuing the example with e=2: s = 6-0-2-1 = 3 and the head's dRow becomes 4.
                ' A span of 1 or less removes the key, so the head stops being a merge.
                tmpDelColCount = oDelCell("dRow")


                'SheetDo
                s = tmpDelColCount - getProp(oCopyCell, "dRow", 0) - e - 1
                tmpDelColCount = tmpDelColCount - e

                If tmpDelColCount > 1 Then
                    oDelCell("dRow") = tmpDelColCount
                Else
                    oDelCell.Remove("dRow")
                End If

                If s > 0 Then
                    For k = 0 To MaxColCount
                        If LatestConStrC.Length > 0 Then
                            LatestConStrC = LatestConStrC & ","
                        End If
                        LatestConStrC = LatestConStrC & (cA + k).ToString()
                    Next
                    ' The s entries starting at d+e keep their cells but lose e positions between
                    ' them and the head, so their dCol offsets drop by e.
                    For h = 0 To s - 1
                        oRowSheet = oSheet(d + e + h)
                        For k = 0 To MaxColCount
                            oCell = oRowSheet(cA + k)
                            oCell("dCol") = oCell("dCol") - e
                        Next
                    Next
                End If
            Next
        End If


        ' Handles merges that start inside the deleted block and continue past it, found from the
        ' first surviving entry d+e.
        If d + e <= oSheet.Count - 1 AndAlso SheetaCol > 0 Then
            oCopySheet = oSheet(d + e) 'oCopySheet先用該列，合併列與此列相同，不理他
            Dim cA As Integer
            For cA = SheetaCol To SheetcCol
                If f_itemExists(cA, LatestConStrC, "") = True Then
                    Continue For
                End If
                oCopyCell = oCopySheet(cA)
                If Not oCopyCell.ContainsKey("dCol") Then
                    Continue For '無合併
                End If
                ' dCol on a non-head cell is its offset back to the head, which lies inside the
                ' deleted block.
                oDelCell = oSheet(d + e - oCopyCell("dCol"))(cA)
                MaxColCount = getProp(oDelCell, "eCol", 1) - 1

                For k = 0 To MaxColCount
                    If LatestConStrC.Length > 0 Then
                        LatestConStrC = LatestConStrC & ","
                    End If
                    LatestConStrC = LatestConStrC & (cA + k).ToString()
                Next

                tmpDelColCount = oDelCell("dRow")
                s = tmpDelColCount - oCopyCell("dRow")
                tmpDelColCount = tmpDelColCount - oCopyCell("dRow")

                If tmpDelColCount > 1 Then
                    oDelCell("dRow") = tmpDelColCount
                Else
                    oDelCell.Remove("dRow")
                End If
                ' A copy of the old head replaces the cell at column cA of entry d+e, so the merge
                ' has a new head that survives RemoveRange. hMin is dropped from the copy.
                oCopySheet.Remove(oCopyCell)
                oCopyCell = CloneObject(oDelCell, 1)
                appendProp(oCopyCell, "dRow", "")
                appendProp(oCopyCell, "eRow", "")
                If oCopyCell.ContainsKey("hMin") Then
                    oCopyCell.Remove("hMin")
                End If
                oCopySheet.Insert(cA, oCopyCell)

                ' The new head's entries get offsets restarting at 1. On the h=0 entry the eRow
                ' key is removed.
                For h = 0 To s - 1
                    oRowSheet = oSheet(d + e + h)
                    For k = 0 To MaxColCount
                        oCell = oRowSheet(cA + k)
                        If h = 0 Then
                            oCell.Remove("eRow")
                        Else
                            oCell("dCol") = h  '因還是被處理的計數器,所以可自動+1變成相對關係
                        End If
                    Next
                Next
            Next
        End If
        ' Removal comes last because every index above refers to positions before the deletion.
        oSheet.RemoveRange(d, e)
    End Sub

    ''' <summary>
    ''' Mirrors KDelC with the axes swapped. The outer index j runs from b to d and selects an inner
    ''' list; deletion removes inner indices d to d+e-1 from every inner list. Here dCol is the
    ''' head's span along the inner index, eCol or dRow is the offset back to it, and eRow is the
    ''' head's width across outer lists.
    ''' </summary>
    Private Sub KDelR(ByVal c As Integer, ByVal d As Integer, ByVal e As Integer)
        Dim oSheet As ArrayList
        Dim oCopySheet As ArrayList
        oSheet = moArrV(c)
        Dim oCopyRow As ArrayList
        Dim h As Integer, i As Integer, j As Integer, k As Integer, s As Integer
        Dim oCell As Hashtable
        Dim oCopyCell As Hashtable
        Dim oDelCell As Hashtable
        Dim tmpMaxRowCount As Integer
        Dim tmpDelRowCount As Integer
        Dim LatestConStrB As String
        Dim LatestConStrC As String

        ' When the b/d keys are missing, Sheetb stays 0 and both merge passes are skipped.
        Dim oSheetInfo As Hashtable = moSheetInfo(c)
        Dim Sheetb As Integer = 0
        Dim Sheetd As Integer = 0
        If oSheetInfo.ContainsKey("b") Then
            Sheetb = oSheetInfo("b")
            Sheetd = oSheetInfo("d")
        End If
        oSheetInfo = Nothing


        LatestConStrB = ""
        LatestConStrC = ""

        '合併欄列處理
        If d - 1 >= 0 AndAlso Sheetb > 0 Then
            For j = Sheetb To Sheetd
                If f_itemExists(j, LatestConStrB, "") = True Then
                    Continue For
                End If
                oCopySheet = oSheet(j)
                oCopyCell = oCopySheet(d - 1) 'oCopySheet先用該列，合併列與此列相同，不理他
                If Not oCopyCell.ContainsKey("dRow") AndAlso Not oCopyCell.ContainsKey("eCol") Then
                    Continue For '無合併
                End If
                If oCopyCell.ContainsKey("dCol") Then
                    '在合併儲存格的首欄
                    oDelCell = oCopyCell
                Else
                    ' The head sits eCol positions earlier in the same inner list. Merges ending
                    ' before d are skipped.
                    oDelCell = oCopySheet(d - 1 - oCopyCell("eCol"))
                    If d - 1 - oCopyCell("eCol") + oDelCell("dCol") - 1 < d Then
                        Continue For '合併儲存格不包括刪除的欄，略過不處理
                    End If
                End If
                tmpMaxRowCount = getProp(oDelCell, "eRow", 1) - 1

                For k = 0 To tmpMaxRowCount
                    If LatestConStrB.Length > 0 Then
                        LatestConStrB = LatestConStrB & ","
                    End If
                    LatestConStrB = LatestConStrB & (j + k).ToString()
                Next


                ' Unlike KDelC, s has no extra minus one. With a head dCol of 6, no dCol on the
                ' copy cell and e=2, s = 4 and the head keeps dCol 4.
                tmpDelRowCount = oDelCell("dCol")

                'SheetDo
                s = tmpDelRowCount - getProp(oCopyCell, "dCol", 0) - e
                tmpDelRowCount = tmpDelRowCount - e
                If tmpDelRowCount > 1 Then
                    oDelCell("dCol") = tmpDelRowCount
                Else
                    oDelCell.Remove("dCol")
                End If

                If s > 0 Then
                    For k = 0 To tmpMaxRowCount
                        If LatestConStrC.Length > 0 Then
                            LatestConStrC = LatestConStrC & ","
                        End If
                        LatestConStrC = LatestConStrC & (j + k).ToString()
                    Next

                    ' Cells from d+e onward in each of the merge's inner lists move e closer to
                    ' the head, so their dRow offsets shrink by e.
                    For k = 0 To tmpMaxRowCount
                        oCopyRow = oSheet(j + k)
                        For h = 0 To s - 1
                            oCell = oCopyRow(d + e + h)
                            oCell("dRow") = oCell("dRow") - e
                        Next
                    Next
                End If
            Next
        End If

        ' The bound is checked against the length of inner list Sheetb only, and the other inner
        ' lists are assumed to be at least as long.
        If d + e <= oSheet(Sheetb).Count - 1 AndAlso Sheetb > 0 Then
            For h = Sheetb To Sheetd
                If f_itemExists(h, LatestConStrC, "") = True Then
                    Continue For
                End If
                oCopySheet = oSheet(h)
                oCopyCell = oCopySheet(d + e) 'oCopySheet先用該列，合併列與此列相同，不理他
                If Not oCopyCell.ContainsKey("dRow") Then
                    Continue For '無合併
                End If
                ' The head lies inside the deleted block, at offset dRow before the first
                ' surviving cell.
                oDelCell = oCopySheet(d + e - oCopyCell("dRow"))
                tmpMaxRowCount = getProp(oDelCell, "eRow", 1) - 1

                For k = 0 To tmpMaxRowCount
                    If LatestConStrC.Length > 0 Then
                        LatestConStrC = LatestConStrC & ","
                    End If
                    LatestConStrC = LatestConStrC & (h + k).ToString()
                Next


                tmpDelRowCount = oDelCell("dCol")
                s = tmpDelRowCount - oCopyCell("dCol")
                tmpDelRowCount = tmpDelRowCount - oCopyCell("dCol")
                If tmpDelRowCount > 1 Then
                    oDelCell("dCol") = tmpDelRowCount
                Else
                    oDelCell.Remove("dCol")
                End If
                ' The clone of the old head becomes the new head at index d+e. wMin is dropped
                ' from the clone.
                oCopySheet.Remove(oCopyCell)
                oCopyCell = CloneObject(oDelCell, 1)
                appendProp(oCopyCell, "dCol", "")
                appendProp(oCopyCell, "eCol", "")
                If oCopyCell.ContainsKey("wMin") Then
                    oCopyCell.Remove("wMin")
                End If

                oCopySheet.Insert(d + e, oCopyCell)


                ' Renumbers the surviving cells of the merge relative to the new head.
                For k = 0 To tmpMaxRowCount
                    oCopyRow = oSheet(h + k)
                    For j = 0 To s - 1
                        oCell = oCopyRow(d + e + j)
                        If j = 0 Then
                            oCell.Remove("eCol")
                        Else
                            oCell("dRow") = j '因還是被處理的計數器,所以可自動+1變成相對關係
                        End If
                    Next
                Next
            Next
        End If
        ' The range is removed from every inner list, not only those from b to d, so all of them
        ' stay the same length.
        i = oSheet.Count
        For j = 0 To i - 1
            oSheet(j).RemoveRange(d, e)
        Next
    End Sub

End Class
End Namespace
