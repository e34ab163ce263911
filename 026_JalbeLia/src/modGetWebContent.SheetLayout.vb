' Builds the XML description of a workbook's layout. It covers each sheet's standard size, frozen
' panes and window flags, runs of rows and columns grouped by non-standard height or width, where
' pictures sit, and chart entries. It also checks that formulas around a repeating region stay
' consistent. f_getSheetAttNode creates an att element and hands it to GetCss_GetRowsHeight and
' GetCss_GetColsWidth, which replace any rows or cols child they find. Elements are created
' through the shared moXML document, and pictures and charts are read from m_oXl's active
' workbook, so both must be set before these routines run.
Imports System.Xml
Imports Microsoft.Office.Interop.Excel

Partial Module modGetWebContent

    ' 比较合并单元格是否在当前区域rc_chkByPara
    Private Function fs_mergeRc_chkByPara(ByVal rcNode As XmlElement, ByVal c As Range, ByVal flag As String) As Boolean

        ' rcNode holds the anchor r1/c1 of a region, and each of its child pa elements is checked
        ' in turn. Any failed check leaves through Exit Function, which returns False, the Boolean
        ' default. True is returned only after every child passes.
        Dim r1 As Integer = rcNode.GetAttribute("r1")
        Dim c1 As Integer = rcNode.GetAttribute("c1")
        Dim n As Integer
        Dim i As Integer
        Dim rcNode_c As XmlElement

        Dim delta As Integer

        If flag = "r" Then

            ' delta is how far cell c sits from the anchor along rows (flag "r") or columns (flag
            ' "c"); for example r1=10 and c.Row=12 give delta=2, so a single-row block at row 5 is
            ' compared with row 7.
            delta = c.Row - r1

        Else

            delta = c.Column - c1

        End If

        For Each paNode As XmlElement In rcNode.ChildNodes

            Dim r1_c As Integer = paNode.GetAttribute("r1")
            Dim r2_c As Integer = paNode.GetAttribute("r2")
            Dim c1_c As Integer = paNode.GetAttribute("c1")
            Dim c2_c As Integer = paNode.GetAttribute("c2")
            Dim sh As Integer = paNode.GetAttribute("sh")
            Dim wsh As Worksheet = c.Application.ActiveWorkbook.Sheets(sh)
            Dim r As Range

            ' The matching pa definition is found by its i attribute in the grandparent's pas
            ' list; its r1/r2 or c1/c2 values, chosen by flag, decide which check runs below.
            rcNode_c = rcNode.ParentNode.ParentNode.SelectSingleNode("pas/pa[@i='" + paNode.GetAttribute("i") + "']")

            Dim rc1 As String = rcNode_c.GetAttribute(flag & 1)
            Dim rc2 As String = rcNode_c.GetAttribute(flag & 2)
            Dim re1 As Boolean = True
            Dim re2 As Boolean = True

            ' An edge written as a signed offset or as "0" counts as relative (re False); any
            ' other value keeps re True.
            If Left(rc1, 1) = "+" Or Left(rc1, 1) = "-" Or rc1 = "0" Then
                re1 = False
            End If

            If Left(rc2, 1) = "+" Or Left(rc2, 1) = "-" Or rc2 = "0" Then
                re2 = False
            End If

            ' When both edges are absolute, nothing is checked for this child.
            If re1 = True And re2 = True Then

            ElseIf (flag = "r" And r1_c = r2_c) Or (flag = "c" And c1_c = c2_c) Then

                Dim v1 As String
                Dim v2 As String

                ' Single-row or single-column block: each cell's R1C1 formula must equal that of
                ' the cell delta rows or columns away, or the function fails.
                For n = r1_c To r2_c
                    For i = c1_c To c2_c
                        v1 = ""
                        v2 = ""
                        r = wsh.Cells(n, i).MergeArea

                        ' HasFormula is DBNull when a merge area mixes formula and non-formula
                        ' cells; that case and a real formula both lead to reading the formula,
                        ' while plain values leave v1 empty.
                        If IsDBNull(r.HasFormula) = True OrElse r.HasFormula = True Then
                            If IsDBNull(r.MergeCells) = True OrElse r.MergeCells = False Then
                            ElseIf n > r.Row OrElse i > r.Column Then
                                ' Cells of a merge area other than its top-left cell jump ahead
                                ' with v1 left empty, so each merged block contributes its formula
                                ' once.
                                GoTo nextrc1
                            End If

                            Try
                                v1 = r.FormulaR1C1
                            Catch err As Exception
                                ' When reading the whole area's formula throws, the top-left entry
                                ' of FormulaR1C1 is used instead.
                                v1 = r.FormulaR1C1(1, 1)
                            End Try

                        End If

nextrc1:
                        If flag = "r" Then

                            ' The shifted cell is read the same way; a non-top-left cell of a
                            ' merge leaves v2 empty.
                            r = wsh.Cells(n + delta, i).MergeArea

                            If IsDBNull(r.HasFormula) = True OrElse r.HasFormula = True Then

                                If r.MergeCells.Equals(True) Then
                                    If n + delta > r.Row OrElse i > r.Column Then
                                        GoTo nextrc2
                                    End If
                                End If

                                Try
                                    v2 = r.FormulaR1C1
                                Catch err As Exception
                                    v2 = r.FormulaR1C1(1, 1)
                                End Try

                            End If

                        Else
                            r = wsh.Cells(n, i + delta).MergeArea
                            If IsDBNull(r.HasFormula) = True OrElse r.HasFormula = True Then
                                If r.MergeCells.Equals(True) Then
                                    If n > r.Row OrElse i + delta > r.Column Then
                                        GoTo nextrc2
                                    End If
                                End If

                                Try
                                    v2 = r.FormulaR1C1
                                Catch err As Exception
                                    v2 = r.FormulaR1C1(1, 1)
                                End Try

                            End If

                        End If
nextrc2:
                        ' Two cells without formulas compare equal as empty strings, but a formula
                        ' on only one side fails the check.
                        If v1 <> v2 Then
                            Exit Function
                        End If
                    Next
                Next


            ElseIf re1 = False Then

                If flag = "r" Then
                    ' With a relative start edge, the span is cut to delta rows or columns from
                    ' its start; r1_c=5 and delta=2 check rows 5 to 6.
                    r2_c = r1_c + delta - 1
                Else
                    c2_c = c1_c + delta - 1
                End If

                For n = r1_c To r2_c
                    For i = c1_c To c2_c

                        r = wsh.Cells(n, i).MergeArea

                        ' Fails as soon as a merge area in the span mixes formula and non-formula
                        ' cells.
                        If IsDBNull(r.HasFormula) = True Then
                            Exit Function
                        End If
                    Next
                Next

            ElseIf re2 = False Then
                If flag = "r" Then
                    ' With a relative end edge, the span runs from the old end through delta
                    ' beyond it; r2_c=8 and delta=2 check rows 8 to 10.
                    r1_c = r2_c

                    r2_c = r2_c + delta
                Else
                    c1_c = c2_c

                    c2_c = c2_c + delta
                End If

                For n = r1_c To r2_c
                    For i = c1_c To c2_c
                        r = wsh.Cells(n, i).MergeArea
                        If IsDBNull(r.HasFormula) = True Then
                            Exit Function
                        End If
                    Next
                Next
            End If

        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds the att element for one sheet: a standard child with default height, width, freeze
    ''' split and font, followed by rows and cols children. On error the message is added to errMsg
    ''' and the partly built element is still returned through nextProc_sub.
    ''' </summary>
    Private Function f_getSheetAttNode(ByVal sh As Worksheet, ByRef errMsg As String, Optional ByRef getActiveWindowAtt As Boolean = False) As XmlElement
        Dim ax As XmlElement
        Dim lStandardHeight As Double, lStandardWidth As Double

        ax = moXML.CreateElement("att")
        On Error GoTo err_ren
        Dim axStandard As XmlElement = moXML.CreateElement("standard")
        ax.AppendChild(axStandard)

        lStandardHeight = sh.StandardHeight
        ' Default width is the width in points of column IV, kept at no less than StandardWidth ×
        ' 5.625; a StandardWidth of 8 gives a floor of 45 points.
        lStandardWidth = sh.Range("IV1").Width

        If lStandardWidth < sh.StandardWidth * 5.625 Then
            lStandardWidth = sh.StandardWidth * 5.625
        End If

        ' Zero defaults are stored as 1, and that value is also passed on as the baseline for the
        ' row and column grouping.
        If lStandardHeight = 0 Then lStandardHeight = 1
        If lStandardWidth = 0 Then lStandardWidth = 1


        '------------------------------------------------------------------------------------------
        Dim oActiveSheet = sh.Application.ActiveSheet
        ' ActiveWindow reflects only the active sheet, so sh is activated before the freeze and
        ' display flags are read, and the previous sheet is restored afterwards.
        sh.Activate()

        ' Split position is written only when panes are frozen.
        If sh.Application.ActiveWindow.FreezePanes Then
            axStandard.SetAttribute("splitrow", sh.Application.ActiveWindow.SplitRow)
            axStandard.SetAttribute("splitcolumn", sh.Application.ActiveWindow.SplitColumn)
        End If

        '-----------------------------------------------------------------------------------


        axStandard.SetAttribute("height", lStandardHeight)
        axStandard.SetAttribute("width", lStandardWidth)
        axStandard.SetAttribute("fontname", msAttFont)
        axStandard.SetAttribute("fontsize", cstAttFontSize)


        If getActiveWindowAtt Then
            ' Window display flags are written as 1 or 0, and only when the caller asks for them.
            axStandard.SetAttribute("zero", IIf(sh.Application.ActiveWindow.DisplayZeros, 1, 0))
            axStandard.SetAttribute("gridline", IIf(sh.Application.ActiveWindow.DisplayGridlines, 1, 0))
            axStandard.SetAttribute("header", IIf(sh.Application.ActiveWindow.DisplayHeadings, 1, 0))
        End If

        oActiveSheet.Activate()

        GetCss_GetRowsHeight(ax, sh, lStandardHeight, moXML)
        GetCss_GetColsWidth(ax, sh, lStandardWidth, moXML)
nextProc_sub:
        f_getSheetAttNode = ax
        Exit Function
err_ren:
        ' The message is appended rather than assigned, so text from earlier calls sharing errMsg
        ' is kept.
        errMsg = errMsg & "getSheetAtt error :" & Err.Description & vbCrLf
        Resume nextProc_sub
    End Function

    ''' <summary>
    ''' Replaces the rows child of oAttNode with rowheight groups. Every row from 1 to the last used
    ''' row whose height differs from lStandardHeight, or that is hidden (height 0), is filed under
    ''' its height as runs of consecutive row numbers.
    ''' </summary>
    Public Sub GetCss_GetRowsHeight(ByVal oAttNode As XmlElement, ByVal sh As Worksheet, ByVal lStandardHeight As Double, ByVal oXml As XmlDocument)
        If Not oAttNode.SelectSingleNode("rows") Is Nothing Then
            oAttNode.RemoveChild(oAttNode.SelectSingleNode("rows"))
        End If

        '行
        Dim irow As Integer
        Dim rowHeight As Double
        Dim rowNo As Integer
        Dim lTopRowNo As Integer

        Dim bHasRowHeightNode As Boolean

        Dim axRows As XmlElement
        Dim axRow As XmlElement
        Dim axRowHt As XmlElement

        Dim r = sh.UsedRange
        lTopRowNo = r.Rows.Count

        ' An empty used range leaves no rows child at all, unlike the column routine.
        If lTopRowNo = 0 Then Exit Sub

        Dim lLastUsedRow As Integer

        ' The scan starts at row 1 rather than at the top of the used range, so irow equals the
        ' sheet row number.
        r = sh.Range(sh.Rows(1), sh.Rows((CType(r.Rows(lTopRowNo), Range).EntireRow.Row)))
        lLastUsedRow = r.Rows.Count

        axRows = oXml.CreateElement("rows")
        oAttNode.AppendChild(axRows)

        Dim listStdH As New List(Of String)

        For irow = 1 To lLastUsedRow
            bHasRowHeightNode = False
            rowNo = CType(r.Rows(irow), Range).EntireRow.Row

            If CType(r.Rows(irow), Range).EntireRow.Hidden Then
                rowHeight = 0
            Else
                rowHeight = CType(r.Rows(irow), Range).Height
            End If

            ' Visible rows still on standard height are collected separately and written as a
            ' comma-separated useStandardHeight attribute.
            If rowHeight > 0 AndAlso CType(r.Rows(irow), Range).EntireRow.UseStandardHeight Then
                listStdH.Add(irow)
            End If

            If rowHeight <> lStandardHeight Or rowHeight = 0 Then

                ' The lookup formats the height with up to four decimals, so rows of equal height
                ' land in the same group.
                axRowHt = axRows.SelectSingleNode("rowheight[@height=" & Format(rowHeight, "#####0.####") & "]")

                '检查是否已经存在高度相同的地方，如果存在且当前的行在前一行的后面，则加入到那个地方,否则，新建一个节点
                If axRowHt Is Nothing Then
                    axRowHt = oXml.CreateElement("rowheight")
                    axRows.AppendChild(axRowHt)
                    axRowHt.SetAttribute("height", rowHeight)
                    axRow = oXml.CreateElement("row")
                    axRowHt.AppendChild(axRow)
                    axRow.SetAttribute("r1", rowNo)
                    axRow.SetAttribute("r2", rowNo)
                    bHasRowHeightNode = True
                End If

                If Not bHasRowHeightNode Then
                    ' A run ending at the previous row is extended; rows 3 and 4 at height 30 give
                    ' one row r1=3 r2=4, and a later row 6 at 30 starts a new row r1=6 r2=6 in the
                    ' same group.
                    axRow = axRowHt.SelectSingleNode("row[@r2=" & rowNo - 1 & "]")
                    If Not axRow Is Nothing Then
                        axRow.SetAttribute("r2", rowNo)
                    Else
                        axRow = oXml.CreateElement("row")
                        axRowHt.AppendChild(axRow)
                        axRow.SetAttribute("r1", rowNo)
                        axRow.SetAttribute("r2", rowNo)
                    End If
                End If

            End If


        Next
        axRows.SetAttribute("useStandardHeight", String.Join(",", listStdH))

    End Sub

    ''' <summary>
    ''' Builds the cols child the same way by column width, grouping non-standard and hidden columns
    ''' into runs per width; no standard-width list is written.
    ''' </summary>
    Public Sub GetCss_GetColsWidth(ByVal oAttNode As XmlElement, ByVal sh As Worksheet, ByVal lStandardWidth As Double, ByVal oXml As XmlDocument)

        If Not oAttNode.SelectSingleNode("cols") Is Nothing Then oAttNode.RemoveChild(oAttNode.SelectSingleNode("cols"))

        '列
        Dim lTopColNo As Integer
        Dim lLastCol As Integer

        Dim icol As Integer
        Dim ColWidth As Double
        Dim colNo As Integer

        Dim bHasColWidthNode As Boolean

        Dim axCols As XmlElement
        Dim axColWidth As XmlElement
        Dim axColNode As XmlElement

        Dim r = sh.UsedRange
        lTopColNo = r.Columns.Count

        ' The cols element is appended before the empty check, so an empty used range still leaves
        ' an empty cols child.
        axCols = oXml.CreateElement("cols")
        oAttNode.AppendChild(axCols)


        If lTopColNo = 0 Then Exit Sub

        ' Takes the absolute column number of the last used column, since the used range need not
        ' start at column A.
        lLastCol = CType(r.Columns(lTopColNo), Range).EntireColumn.Column


        'if last col is shr(hide), impossible to find the last used col
        If lLastCol < sh.Columns.Count Then
            ' One column past the last used one is included whenever the sheet has room for it.
            lLastCol = lLastCol + 1
        End If

        r = sh.Range(sh.Columns(1), sh.Columns(lLastCol))

        lTopColNo = r.Columns.Count

        For icol = 1 To lTopColNo
            bHasColWidthNode = False

            colNo = CType(r.Columns(icol), Range).EntireColumn.Column

            If CType(r.Columns(icol), Range).EntireColumn.Hidden Then
                ColWidth = 0
            Else
                ColWidth = CType(r.Columns(icol), Range).EntireColumn.Width
            End If
            If ColWidth <> lStandardWidth Or ColWidth = 0 Then
                axColWidth = axCols.SelectSingleNode("colwidth[@width=" & Format(ColWidth, "#####0.####") & "]")
                '检查是否已经存在宽度相同的地方，如果存在且当前的列和前一个有列合并则加入到那个地方,否则，新建一个节点
                If axColWidth Is Nothing Then

                    axColWidth = oXml.CreateElement("colwidth")
                    axCols.AppendChild(axColWidth)
                    axColWidth.SetAttribute("width", ColWidth)
                    axColNode = oXml.CreateElement("col")
                    axColWidth.AppendChild(axColNode)
                    axColNode.SetAttribute("c1", colNo)
                    axColNode.SetAttribute("c2", colNo)
                    bHasColWidthNode = True
                End If

                If Not bHasColWidthNode Then
                    axColNode = axColWidth.SelectSingleNode("col[@c2=" & colNo - 1 & "]")
                    If Not axColNode Is Nothing Then
                        axColNode.SetAttribute("c2", colNo)
                    Else
                        axColNode = oXml.CreateElement("col")
                        axColWidth.AppendChild(axColNode)
                        axColNode.SetAttribute("c1", colNo)
                        axColNode.SetAttribute("c2", colNo)
                    End If
                End If

            End If
        Next
    End Sub


    ''' <summary>
    ''' Appends a pic element to picsNode for each picture or linked picture on every worksheet of
    ''' the active workbook. Each records size, absolute position, offset from the anchoring cell
    ''' and the anchor cells. Any error ends the scan and returns False, and elements already
    ''' appended stay in place.
    ''' </summary>
    Private Function f_GetPics(ByRef picsNode As XmlElement, ByVal sBk As String, ByVal sPath As String, ByRef errMsg As String) As Boolean
        Dim axPic As XmlElement
        Dim wkb As Workbook
        Dim sh As Worksheet
        Dim pic As Shape
        wkb = m_oXl.ActiveWorkbook
        On Error GoTo angErr
        For Each sh In wkb.Worksheets
            If sh.Shapes.Count > 0 Then
                For Each pic In sh.Shapes
                    Select Case pic.Type
                        Case Microsoft.Office.Core.MsoShapeType.msoPicture, Microsoft.Office.Core.MsoShapeType.msoLinkedPicture
                            axPic = moXML.CreateElement("pic")
                            picsNode.AppendChild(axPic)
                            With pic
                                axPic.SetAttribute("i", .Name)
                                axPic.SetAttribute("State", "1")
                                ' The sheet is identified by its 1-based Index in the workbook's
                                ' sheet collection.
                                axPic.SetAttribute("sh", sh.Index)
                                axPic.SetAttribute("name", .Name)
                                axPic.SetAttribute("type", ".bmp")
                                axPic.SetAttribute("utype", "1")
                                ' The file path is derived from the shape name with a .bmp suffix.
                                axPic.SetAttribute("path", pic.Name & ".bmp")
                                axPic.SetAttribute("h", .Height)
                                axPic.SetAttribute("w", .Width)
                                axPic.SetAttribute("t", .Top)
                                ' Offsets are measured from the top-left cell; a Top of 100 over a
                                ' cell whose top is 90 gives t_rela 10.
                                axPic.SetAttribute("t_rela", .Top - CDbl(.TopLeftCell.Top))
                                axPic.SetAttribute("l", .Left)
                                axPic.SetAttribute("l_rela", .Left - CDbl(.TopLeftCell.Left))
                                axPic.SetAttribute("r", .TopLeftCell.Row)
                                axPic.SetAttribute("c", .TopLeftCell.Column)
                                axPic.SetAttribute("r2", .BottomRightCell.Row)
                                axPic.SetAttribute("ismove", "0")
                            End With
                    End Select
                Next
            End If
        Next
        Return True

angErr:
        Return False
    End Function


    ''' <summary>
    ''' Appends one chart element per chart object on each worksheet and passes it to f_GetChart to
    ''' be filled. On Error Resume Next moves past any failing step, so the function reaches the
    ''' final assignment and returns True.
    ''' </summary>
    Private Function f_GetCharts(ByRef chartsNode As XmlElement, ByVal sBk As String, ByRef errMsg As String) As Boolean
        On Error Resume Next
        Dim objChart As ChartObject
        Dim MaxSheet As Integer
        Dim i As Integer
        Dim axChart As XmlElement
        Dim wkb As Workbook
        Dim sh As Worksheet

        MaxSheet = m_oXl.ActiveWorkbook.Worksheets.Count
        wkb = m_oXl.ActiveWorkbook

        For i = 1 To MaxSheet
            sh = wkb.Worksheets(i)
            If sh.ChartObjects().Count = 0 Then GoTo ContLp

            For Each objChart In sh.ChartObjects()
                axChart = moXML.CreateElement("chart")
                ' Unlike the pictures, the sheet position here is zero-based: the first worksheet
                ' gives sheet 0.
                axChart.SetAttribute("sheet", i - 1)
                ' The element is attached before f_GetChart runs, so it stays in chartsNode even
                ' when filling it fails.
                chartsNode.AppendChild(axChart)
                f_GetChart(objChart, axChart, sBk, errMsg)
            Next
ContLp:
        Next
        f_GetCharts = True
    End Function

End Module
