' Builds an XML description of the active Excel workbook as a string. tmp_createWebContent forces
' the en-US culture, creates a WebContent root with fixed section elements, optionally processes
' field cells listed in a tabs XML, then walks each worksheet's used range and hands every cell to
' helpers for cell nodes, formulas, conditional formats and data validation, before adding
' autofilter columns, charts and pictures. Module-level state is shared by all helpers: moXML
' creates every element, and the mlRcI/mlRcV counters are reset per run. f_getDataValidation and
' f_getFormula_dv turn validation formulas into XML through fs_getSpec. A trapped error returns
' False with a message, and the culture, active sheet, selection and reference style are still
' restored.
Imports Microsoft.Office.Interop

Imports System.Xml

Partial Module modGetWebContent
    ''' <summary>
    ''' Factory for every element in the output. The root is never attached to this document, and
    ''' the result is read from the root's OuterXml, so loading the tabs string into it later does
    ''' not discard the sections already built.
    ''' </summary>
    Dim moXML As New System.Xml.XmlDocument
    ''' <summary>
    ''' Counters reset to 1 at the start of each build; mlRcV supplies the "i" attribute of each rc
    ''' node written for a validation formula and is incremented right after use.
    ''' </summary>
    Dim mlRcI, mlRcV As Integer

    ''' <summary>
    ''' Declared without an element type, so elements are Object; bounds are 0..3 by 0..73.
    ''' </summary>
    Dim maChartType(3, 73)
    Private Const cstAttFontSize As Integer = 10
    ''' <summary>
    ''' Refreshed from the application's StandardFont on every build.
    ''' </summary>
    Dim msAttFont As String

    Private Const msFunc As String = "|ESF_NEWID|ESF_GETFLDVALUE|"

    Private Const Mise As String = "|(|)|,|+|-|/|\|*|=|>|<|&|%|^|>=|<=|<>| |*=|=*|"

    Dim xlVersion As String

    ''' <summary>
    ''' Keys are defined-name texts with any sheet prefix removed, so a sheet-level and a
    ''' workbook-level name with the same text share one key; the value is always 1 and only key
    ''' presence matters. Replaced with a new table on every build.
    ''' </summary>
    Dim m_hNames As New Hashtable

    ''' <summary>
    ''' Returns True and puts the root's OuterXml in xml on success; on failure xml is "" and errMsg
    ''' holds the error. tabs, when not empty, is XML whose children pick a sheet by position
    ''' ("sh"), a source kind ("s") and field cells (r1, c1, i); each field element gets an "xl"
    ''' attribute written back.
    ''' </summary>
    Function tmp_createWebContent(ByRef xml As String, ByVal sBk As String, ByVal tabs As String, Optional ByVal sPath As String = "", Optional ByRef errMsg As String = "") As Boolean
        Dim oSh As Excel.Worksheet
        Dim oRange As Excel.Range
        Dim i As Integer, oRootNode As XmlElement
        Dim oCsNode As XmlElement, oDvsAllNode As XmlElement
        Dim oChartsNode As XmlElement, oOptionNode As XmlElement, oAutofilterNode As XmlElement
        Dim oPicsNode As XmlElement
        Dim oAttNode As XmlElement = Nothing
        Dim oFsNode As XmlElement, oStiNode As XmlElement, oFcsAllNode As XmlElement, oBkNode As XmlElement
        Dim bGetValidataion As Boolean
        Dim iSelectBkIndex As Integer, iBkIndex As Integer, iCurBkIndex As Integer
        Dim lSelRow As Integer, lSelColumn As Integer
        Dim lFldRow As Integer, lFldColumn As Integer
        Dim iBkCount As Integer, iFldSrc As Integer, z As Integer
        Dim oCssNode As XmlElement
        Dim bHasValue, bRel1A1 As Boolean
        Dim oTmpNode As XmlElement
        Dim bTotalC, bTotalR As Integer
        Dim oIfStsNode As XmlElement
        Dim oRg As Excel.Range
        Dim oCurrentSelection As Excel.Range

        Dim tmpCultureInfo As System.Globalization.CultureInfo
        ' Saved so the cleanup path can put the caller's culture back after en-US is forced.
        tmpCultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture

        Dim tabRootNode As XmlElement = Nothing
        Dim Sh1 As Excel.Worksheet
        Dim tabName As String
        Dim ctlNode As XmlElement
        Dim tmpFld As XmlElement

        Dim sCellContent As String = ""

        On Error GoTo L4
        ' With en-US, numbers written through SetAttribute and the CDbl of the version string use
        ' "." as the decimal point, whatever the user's regional settings.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        m_hNames = New Hashtable
        For i = 1 To m_oXl.Names.Count
            ' Keeps the text after the first "!"; e.g. "Sheet1!Total" gives "Total". With no "!",
            ' InStr gives 0 and Mid starts at 1, so the whole name is kept.
            tabName = Mid(m_oXl.Names.Item(i).Name, InStr(m_oXl.Names.Item(i).Name, "!") + 1)
            If Not m_hNames.ContainsKey(tabName) Then
                m_hNames.Add(tabName, 1)
            End If
        Next
        xlVersion = m_oXl.Version

        oRootNode = moXML.CreateElement("WebContent")
        oRootNode.SetAttribute("culture", System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        ' The loop below may activate other sheets, so the starting sheet and selection are
        ' remembered here and restored in the cleanup path.
        iSelectBkIndex = m_oXl.ActiveSheet.Index
        iCurBkIndex = iSelectBkIndex

        If TypeOf m_oXl.ActiveSheet Is Excel.Worksheet Then
            ' If something other than a range is selected, A1 is selected first so Row and Column
            ' can be read from the selection.
            If TypeOf (m_oXl.Selection) Is Excel.Range = False Then TryCast(m_oXl.ActiveSheet, Excel.Worksheet).Range("A1").Select()
            oCurrentSelection = m_oXl.Selection
            lSelRow = oCurrentSelection.Row
            lSelColumn = oCurrentSelection.Column
        End If

        oRootNode.SetAttribute("mw", 1)

        oRootNode.SetAttribute("ver", "1.1")
        msAttFont = m_oXl.Application.StandardFont


        f_getSheetsAtt(oAttNode, sBk, errMsg)
        oRootNode.AppendChild(oAttNode)

        ' The sections are appended in this fixed order before any content exists; later steps
        ' only fill them.
        oCsNode = moXML.CreateElement("cs")
        oRootNode.AppendChild(oCsNode)

        oFsNode = moXML.CreateElement("fs")
        oRootNode.AppendChild(oFsNode)

        oStiNode = moXML.CreateElement("sts")
        oRootNode.AppendChild(oStiNode)

        oChartsNode = moXML.CreateElement("charts")
        oRootNode.AppendChild(oChartsNode)

        oCssNode = moXML.CreateElement("css")
        oRootNode.AppendChild(oCssNode)


        oFcsAllNode = moXML.CreateElement("fcsall")
        oRootNode.AppendChild(oFcsAllNode)

        oPicsNode = moXML.CreateElement("pics")
        oRootNode.AppendChild(oPicsNode)

        oIfStsNode = moXML.CreateElement("ifsts")
        oRootNode.AppendChild(oIfStsNode)

        oDvsAllNode = moXML.CreateElement("dvsall")
        oRootNode.AppendChild(oDvsAllNode)


        oOptionNode = moXML.CreateElement("options")
        oRootNode.AppendChild(oOptionNode)

        oAutofilterNode = moXML.CreateElement("autofilter")
        oRootNode.AppendChild(oAutofilterNode)

        ' Restarts the numbering for this document.
        mlRcI = 1 : mlRcV = 1

        f_GetOptions(oOptionNode)

        If String.IsNullOrEmpty(tabs) = False Then
            moXML.LoadXml(tabs)

            tabRootNode = moXML.DocumentElement
            For Each ctlNode In tabRootNode.ChildNodes
                ' Resume Next only covers the sheet lookup, so a tab node with a bad "sh" position
                ' is skipped instead of aborting the build; both branches switch back to the L4
                ' handler.
                On Error Resume Next
                iBkCount = CType(ctlNode.GetAttribute("sh"), Integer)
                Sh1 = CType(m_oXl.ActiveWorkbook.Worksheets.Item(iBkCount), Excel.Worksheet)
                If Err.Number <> 0 Then
                    Err.Clear()
                    On Error GoTo L4
                Else
                    On Error GoTo L4
                    iFldSrc = ctlNode.GetAttribute("s")
                    For Each tmpFld In ctlNode.ChildNodes
                        lFldRow = tmpFld.GetAttribute("r1")
                        lFldColumn = tmpFld.GetAttribute("c1")
                        oRange = TryCast(Sh1.Cells(lFldRow, lFldColumn), Excel.Range)
                        ' The "i" attribute is passed to both the style and the format helpers for
                        ' this field.
                        Dim iXf As Integer = tmpFld.GetAttribute("i")
                        f_getCellCss(oRange, sCellContent, oCssNode, errMsg, iXf, 0, Nothing)
                        tmpFld.SetAttribute("xl", sCellContent)
                        f_getCellFormat(oRange, oStiNode, iXf, Nothing)
                        ' Source 1 takes the formula from the field cell itself, checked on the
                        ' top-left cell of its merge area; any other source goes to
                        ' f_getFormula_fld.
                        If iFldSrc = 1 Then
                            oRange = TryCast(Sh1.Cells(CInt(tmpFld.GetAttribute("r1")), CInt(tmpFld.GetAttribute("c1"))), Excel.Range)
                            If CType(oRange.MergeArea.Cells(1, 1), Excel.Range).HasFormula Then
                                f_getFormula_cell(iBkCount, oRange, oFsNode, "")
                            End If
                        Else
                            f_getFormula_fld(Sh1, tmpFld, iFldSrc, oFsNode, errMsg)
                        End If
                    Next
                End If
            Next
        End If

        On Error GoTo L4
        bRel1A1 = False
        ' z is the sheet's position in Worksheets and is written as the sheet id "i"; iBkIndex is
        ' its Index among all sheets, which is what ActiveSheet.Index reports, so the two are kept
        ' apart.
        iBkCount = m_oXl.ActiveWorkbook.Worksheets.Count
        For z = 1 To iBkCount
            oSh = m_oXl.ActiveWorkbook.Worksheets.Item(z)
            If oSh.Name = "_workflow" Then Continue For
            iBkIndex = oSh.Index ' 20071219 解决隐藏表中的dv后，所有可读表中的dv丢失的问题
            oBkNode = moXML.CreateElement("cssh")
            oCsNode.AppendChild(oBkNode)
            oBkNode.SetAttribute("i", z)
            oRg = oSh.UsedRange()
            ' Each flag is 1 only when the used range covers every row (or column), so the end
            ' cell below stays inside the sheet.
            bTotalR = IIf(oSh.Rows.Count = oRg.Rows.Count, 1, 0)
            bTotalC = IIf(oSh.Columns.Count = oRg.Columns.Count, 1, 0)

            ' The range always starts at A1 and ends one row and one column past the used range.
            ' Example: used range B3:D5 gives row 3+3-0 = 6 and column 2+3-0 = 5, so A1:E6; a used
            ' range covering all rows keeps the last row instead of going one past it.
            oRg = oSh.Range(oSh.Cells(1, 1), oSh.Cells(oRg.Row + oRg.Rows.Count - bTotalR, oRg.Column + oRg.Columns.Count - bTotalC))

            For Each oRange In oRg
                ' bHasValue becomes True only when the top-left value is not an error, Nothing or
                ' DBNull and its trimmed Value2 is neither "" nor "0".
                bGetValidataion = False : bHasValue = False
                If IsError(CType(oRange.Cells(1, 1), Excel.Range).Value) = False Then
                    If Not CType(oRange.Cells(1, 1), Excel.Range).Value Is Nothing Then
                        If Not IsDBNull(CType(oRange.Cells(1, 1), Excel.Range).Value) Then
                            If Trim(CType(oRange.Cells(1, 1), Excel.Range).Value2) <> "" AndAlso Trim(CType(oRange.Cells(1, 1), Excel.Range).Value2) <> "0" Then
                                bHasValue = True
                            End If
                        End If
                    End If
                End If
                ' On hidden sheets, only merged cells, formula cells and cells with a value get a
                ' cell node; on visible sheets every cell in the range does.
                If oSh.Visible.Equals(Excel.XlSheetVisibility.xlSheetVisible) = False Then
                    If oRange.MergeCells.Equals(True) Then
                        GoTo tmp_cTS
                    ElseIf CType(oRange.Cells(1, 1), Excel.Range).HasFormula.Equals(True) Then
                        GoTo tmp_cTS
                    End If

                    If bHasValue = False Then GoTo tmp_begin
                End If
tmp_cTS:
                ' Only this call can change bGetValidataion, which is reset to False for each
                ' cell; skipped cells on hidden sheets therefore never reach the validation step.
                f_createCellNode(z, oRange, oBkNode, oCssNode, bGetValidataion, tabRootNode, errMsg, sCellContent)
tmp_begin:
                ' Formula cells are read here unless the validation flag was set for them.
                If CType(oRange.Cells(1, 1), Excel.Range).HasFormula.Equals(True) AndAlso bGetValidataion = False Then f_getFormula_cell(z, oRange, oFsNode, errMsg)

                ' Conditional formats are read only on visible sheets, and for merged cells only
                ' from the top-left cell of the merge area.
                If oSh.Visible = Excel.XlSheetVisibility.xlSheetVisible Then
                    If CType(oRange.Cells(1, 1), Excel.Range).FormatConditions.Count > 0 Then
                        If oRange.MergeCells.Equals(True) = False OrElse (oRange.Row <= oRange.MergeArea.Row AndAlso oRange.Column <= oRange.MergeArea.Column) Then
                            '20121126
                            If iBkIndex <> iCurBkIndex Then
                                oSh.Activate()
                                iCurBkIndex = oSh.Index
                                If TypeOf (m_oXl.Selection) Is Excel.Range = False Then oSh.Range("A1").Select()
                                oCurrentSelection = m_oXl.Selection
                                lSelRow = oCurrentSelection.Row
                                lSelColumn = oCurrentSelection.Column
                            End If
                            ' Versions below 12 use the older routine; later versions also fill
                            ' ifsts and get the tabs root.
                            If CDbl(m_oXl.Version) < 12 Then 'Office 2007
                                f_getFormatConditions(z, oRange, sCellContent, oFcsAllNode, oCssNode, oRange.Row - lSelRow, oRange.Column - lSelColumn, errMsg)
                            Else
                                f_getFormatConditions2007(z, oRange, sCellContent, oFcsAllNode, oCssNode, oIfStsNode, tabRootNode, oRange.Row - lSelRow, oRange.Column - lSelColumn, errMsg)
                            End If
                        End If
                    End If
                End If
                If bGetValidataion = True Then
                    ' 检查单元格是否有验证，有验证再进行如下代码 2011/09/01
                    If f_CellHasValidation(oRange) = True Then
                        ' The reference style is switched to R1C1 once, on the first validated
                        ' cell, and only if it was A1; bRel1A1 records this so the cleanup path
                        ' switches it back.
                        If bRel1A1 = False Then
                            If m_oXl.ReferenceStyle = Excel.XlReferenceStyle.xlA1 Then
                                m_oXl.ReferenceStyle = Excel.XlReferenceStyle.xlR1C1
                                bRel1A1 = True
                            End If
                        End If
                        f_getDataValidation(z, oRange, oDvsAllNode, "")
                    End If
                End If
            Next
            ' One rc node is written per distinct visible column start in the filter range. A
            ' merged header cell maps to its merge area's first column, and sCols lists the
            ' columns already written; e.g. a header merged over B1:C1 gives column 2 twice but
            ' one node.
            If oSh.AutoFilterMode = True Then
                Dim oRgTar As Excel.Range
                Dim lCol, lStartCol As Integer, sCols As String = ""
                oRgTar = oSh.AutoFilter.Range
                For lStartCol = 1 To oRgTar.Columns.Count
                    If CType(oRgTar.Columns(lStartCol), Excel.Range).EntireColumn.Hidden.Equals(True) = True Then Continue For
                    lCol = CType(oRgTar.Cells(1, lStartCol), Excel.Range).MergeArea.Column
                    If PubFunc.ItemExists(lCol, sCols, ",") = False Then
                        oTmpNode = moXML.CreateElement("rc")
                        oAutofilterNode.AppendChild(oTmpNode)
                        oTmpNode.SetAttribute("i", z)
                        oTmpNode.SetAttribute("r", oRgTar.Row)
                        oTmpNode.SetAttribute("c", lCol)
                    End If
                    PubFunc.AppItemToList(lCol, sCols, ",", False)
                Next
            End If
        Next

        oRange = Nothing
        f_GetCharts(oChartsNode, sBk, errMsg)  '编写图表代码  11.07.20
        f_GetPics(oPicsNode, sBk, sPath, errMsg)

        ' Formula depth is only computed when at least one formula node was written.
        If oFsNode.HasChildNodes Then
            f_calculateFsDeepth(oFsNode, errMsg)
        End If

        xml = oRootNode.OuterXml
        tmp_createWebContent = True

' Shared exit: the success path falls through to it and the error handler resumes here. Errors
' during restoring are ignored so they cannot jump back into L4.
L3:
        System.Threading.Thread.CurrentThread.CurrentCulture = tmpCultureInfo
        On Error Resume Next
        If m_oXl.ActiveSheet.Index <> iSelectBkIndex Then m_oXl.Sheets.Item(iSelectBkIndex).Activate()
        ' Reselects the original range when the current selection differs, comparing both
        ' addresses in A1 style.
        If oCurrentSelection.Address(, , Excel.XlReferenceStyle.xlA1) <> TryCast(m_oXl.Selection, Excel.Range).Address(, , Excel.XlReferenceStyle.xlA1) Then oCurrentSelection.Select()

        If oRange Is Nothing = False Then oRange = Nothing
        oSh = Nothing
        tabRootNode = Nothing
        oStiNode = Nothing
        oCsNode = Nothing
        oFsNode = Nothing
        oChartsNode = Nothing

        ' Restores A1 style only when this run switched it.
        If bRel1A1 = True Then
            If m_oXl.ReferenceStyle <> Excel.XlReferenceStyle.xlA1 Then m_oXl.ReferenceStyle = Excel.XlReferenceStyle.xlA1
        End If

        Exit Function

' A trapped error clears xml and prefixes the message with the address of the cell being
' processed, when one is known.
L4:
        tmp_createWebContent = False
        xml = ""
        Dim tmpStr As String = "tmp_createCS: "
        If oRange Is Nothing = False Then tmpStr = "tmp_createCS: " & oRange.Address(, , Excel.XlReferenceStyle.xlA1) & " error :"
        errMsg = tmpStr & Err.Description
        Resume L3
    End Function

    ''' <summary>
    ''' Adds one view/window node per workbook-type window of the active workbook, recording
    ''' DisplayZeros. With no windows it exits before setting True, so it returns False, as it does
    ''' on error.
    ''' </summary>
    Private Function f_GetOptions(ByRef options As XmlElement) As Boolean
        Dim view, windowNode As XmlElement
        Dim oWindow As Excel.Window
        On Error GoTo L1
        If m_oXl.Windows.Count <= 0 Then Exit Function
        For Each oWindow In m_oXl.ActiveWorkbook.Windows
            If oWindow.Type = Excel.XlWindowType.xlWorkbook Then
                view = moXML.CreateElement("view")
                options.AppendChild(view)
                windowNode = moXML.CreateElement("window")
                view.AppendChild(windowNode)
                windowNode.SetAttribute("DisplayZeros", oWindow.DisplayZeros)

            End If


        Next
        f_GetOptions = True

L0:
        Exit Function
L1:
        f_GetOptions = False
        Resume L0
    End Function

    ''' <summary>
    ''' Reading Validation.Type raises when the cell has no rule; that case and type 0 both give
    ''' False.
    ''' </summary>
    Private Function f_CellHasValidation(ByVal Target As Excel.Range) As Boolean
        Try
            f_CellHasValidation = Target.Cells(1, 1).Validation.Type <> 0

        Catch ex As Exception
            f_CellHasValidation = False
        End Try
    End Function


    ''' <summary>
    ''' Writes one dvs element for a single cell: a dv with the rule's type, operator, messages and
    ''' flags, an fm child for each non-empty formula, and an rng for the cell. Cells inside a merge
    ''' area other than its top-left are skipped. Because dvs is appended to dvsAllNode only at the
    ''' end, an error leaves nothing partial in the output, though mlRcV may already have advanced.
    ''' </summary>
    Private Function f_getDataValidation(ByVal sheetId As Integer, ByVal c As Excel.Range,
                                         ByRef dvsAllNode As XmlElement, Optional ByRef errMsg As String = "") As Boolean
        Dim dvNode As XmlElement, lRow, lCol As Integer
        Dim oRgNode, oFmNode, oPasNode As XmlElement
        Dim oTmpNode As XmlElement
        Dim sFormula As String

        ' MergeCells can be DBNull for a mix of merged and unmerged cells, so it is checked before
        ' the cast.
        If Not (IsDBNull(c.MergeCells)) Then
            If CType(c.MergeCells, Boolean) = True Then
                If c.Row > c.MergeArea.Row OrElse c.Column > c.MergeArea.Column Then Exit Function
            End If
        End If
        On Error GoTo L1

        ' A cell without a rule raises here and exits through L1.
        If c.Validation.Type = 0 Then Exit Function

        Dim oDvs As XmlElement = moXML.CreateElement("dvs")
        lRow = c.Row
        lCol = c.Column

        oRgNode = moXML.CreateElement("rng")

        dvNode = moXML.CreateElement("dv")
        oDvs.AppendChild(dvNode)
        ' Input and error texts are written only when the matching Show flag is on.
        dvNode.SetAttribute("i", "1")
        dvNode.SetAttribute("t", CType(c.Validation.Type, Integer))
        dvNode.SetAttribute("op", CType(c.Validation.Operator, Integer))
        If c.Validation.ShowInput = True Then
            dvNode.SetAttribute("it", c.Validation.InputTitle)
            dvNode.SetAttribute("im", c.Validation.InputMessage)
        End If
        If c.Validation.ShowError = True Then
            dvNode.SetAttribute("as", CType(c.Validation.AlertStyle, Integer))
            dvNode.SetAttribute("et", c.Validation.ErrorTitle)
            dvNode.SetAttribute("em", c.Validation.ErrorMessage)
        End If
        dvNode.SetAttribute("ib", c.Validation.IgnoreBlank)
        dvNode.SetAttribute("si", c.Validation.ShowInput)
        dvNode.SetAttribute("se", c.Validation.ShowError)
        dvNode.SetAttribute("ime", CType(c.Validation.IMEMode, Integer))

        ' Formula 1 gets fm t=1: txt is the raw text; rcs holds one rc covering just this cell;
        ' pas and txt1 come from fs_getSpec.
        If c.Validation.Formula1 <> "" Then
            sFormula = c.Validation.Formula1

            oFmNode = moXML.CreateElement("fm")
            dvNode.AppendChild(oFmNode)
            oFmNode.SetAttribute("t", 1)
            oFmNode.SetAttribute("sh", sheetId)
            oTmpNode = moXML.CreateElement("txt")
            oFmNode.AppendChild(oTmpNode)
            oTmpNode.InnerText = sFormula

            oTmpNode = moXML.CreateElement("rcs")
            oFmNode.AppendChild(oTmpNode)

            Dim rcNode As XmlElement = moXML.CreateElement("rc")
            oTmpNode.AppendChild(rcNode)
            With rcNode
                .SetAttribute("sh", sheetId)
                .SetAttribute("i", mlRcV) : mlRcV = mlRcV + 1
                .SetAttribute("r1", lRow)
                .SetAttribute("c1", lCol)
                .SetAttribute("r2", lRow)
                .SetAttribute("c2", lCol)
            End With
            oPasNode = moXML.CreateElement("pas")
            oFmNode.AppendChild(oPasNode)


            If sFormula <> "" Then
                ' The leading "=" is dropped and the text is wrapped in commas before fs_getSpec;
                ' afterwards Mid strips the first and last characters. Example: "=A1:A5" becomes
                ' ",A1:A5," and, if unchanged by fs_getSpec, "A1:A5" in txt1.
                If Left(sFormula, 1) = "=" Then sFormula = Mid(sFormula, 2)
            End If
            sFormula = "," & sFormula & ","
            fs_getSpec(sFormula, oPasNode, rcNode, sheetId, lRow, lCol, errMsg, 0, 0, True)
            sFormula = Mid(sFormula, 2, Len(sFormula) - 2)
            oTmpNode = moXML.CreateElement("txt1")
            oFmNode.AppendChild(oTmpNode)
            oTmpNode.InnerText = sFormula
        End If

        ' Formula 2 is written the same way, with t=2 and its own rc id.
        If c.Validation.Formula2 <> "" Then
            sFormula = c.Validation.Formula2

            oFmNode = moXML.CreateElement("fm")
            dvNode.AppendChild(oFmNode)
            oFmNode.SetAttribute("t", 2)
            oFmNode.SetAttribute("sh", sheetId)
            oTmpNode = moXML.CreateElement("txt")
            oFmNode.AppendChild(oTmpNode)
            oTmpNode.InnerText = sFormula

            oTmpNode = moXML.CreateElement("rcs")
            oFmNode.AppendChild(oTmpNode)

            Dim rcNode As XmlElement = moXML.CreateElement("rc")
            oTmpNode.AppendChild(rcNode)
            With rcNode
                .SetAttribute("sh", sheetId)
                .SetAttribute("i", mlRcV) : mlRcV = mlRcV + 1
                .SetAttribute("r1", lRow)
                .SetAttribute("c1", lCol)
                .SetAttribute("r2", lRow)
                .SetAttribute("c2", lCol)
            End With
            oPasNode = moXML.CreateElement("pas")
            oFmNode.AppendChild(oPasNode)

            If sFormula <> "" Then
                If Left(sFormula, 1) = "=" Then sFormula = Mid(sFormula, 2)
            End If
            sFormula = "," & sFormula & ","
            fs_getSpec(sFormula, oPasNode, rcNode, sheetId, lRow, lCol, errMsg, 0, 0, True)
            sFormula = Mid(sFormula, 2, Len(sFormula) - 2)
            oTmpNode = moXML.CreateElement("txt1")
            oFmNode.AppendChild(oTmpNode)
            oTmpNode.InnerText = sFormula
        End If

        dvsAllNode.AppendChild(oDvs)
        oDvs.AppendChild(oRgNode)
        oRgNode.SetAttribute("sh", sheetId)
        oRgNode.SetAttribute("r1", lRow)
        oRgNode.SetAttribute("c1", lCol)
        oRgNode.SetAttribute("r2", lRow)
        oRgNode.SetAttribute("c2", lCol)

L0:
        Exit Function
L1:
        Resume L0
    End Function

    ''' <summary>
    ''' Writes a formula onto one fm element as attributes: txt is the raw text and txt1 the text
    ''' after fs_getSpec. The same element is passed as both parameter and range node, and the
    ''' displacement offsets are passed on.
    ''' </summary>
    Private Sub f_getFormula_dv(ByVal c As Excel.Range, ByVal oFmNode As XmlElement,
                              ByVal sFormula As String, ByVal sheetId As Integer,
                              ByVal r1 As Integer, ByVal c1 As Integer, ByVal displaceR As Integer,
                                 ByVal displaceC As Integer, ByRef errMsg As String)

        oFmNode.SetAttribute("txt", sFormula)
        If sFormula <> "" Then
            If Left(sFormula, 1) = "=" Then sFormula = Mid(sFormula, 2)
        End If

        ' The prefix is a comma plus a space; Mid below removes only the comma, so the leading
        ' space is removed by Trim when txt1 is written.
        sFormula = ", " & sFormula & ","
        fs_getSpec(sFormula, oFmNode, oFmNode, sheetId, r1, c1, errMsg, displaceR, displaceC, True)
        sFormula = Mid(sFormula, 2, Len(sFormula) - 2) '将逗号去掉

        oFmNode.SetAttribute("txt1", sFormula.Trim)
    End Sub
End Module
