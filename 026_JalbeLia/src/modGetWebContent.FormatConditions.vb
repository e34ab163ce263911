' Serializes conditional formatting of worksheet cells into XML nodes built on the shared document
' moXML, and writes sheet-level attributes into a workbook XML. For one cell, each routine builds
' an <fcs> group. The group holds a <rng> anchor (sheet, top-left cell of the merge area, original
' style id) and one <fc> per condition, carrying its type, operator, a style id from f_getCellCss
' and <fm> formula children produced by f_getFormula_fmt, which hands the formula to fs_getSpec.
' The 2003 routine appends its group at once. The 2007 routine builds it detached, computes
' reference offsets from the condition's applied areas, records number formats through CellInFld
' and f_getCellFormat, and appends the group only when a condition was recorded. f_getSheetsAtt
' replaces moXML's content via LoadXml, fills each matching <sh> node, and restores the originally
' active sheet. Errors are appended to errMsg rather than raised.
Option Strict Off
Option Explicit On
Imports Microsoft.Office.Interop
Imports System.Xml
Imports System.Runtime.InteropServices
Imports JalbeLia.clFunc_String
Imports JalbeLia.clFunc_ExcelA
Imports JalbeLia.Interop

Partial Module modGetWebContent
#Region "获取单元格条件格式定义"
    '************************************************
    ' Name: f_getFormatConditions(Arguments)
    ' Descr: 获取单元格条件格式定义
    ' Para: c   ES模板单元格
    '       rng     [  ] rng=行列	r1,c1,r2,c2
    '       fcsAllNode  []  fcs	条件格式
    '       cssNode	[  ]  css=单元格样式
    ' Returns: Boolean
    ' Caller:	f_getRng() modClass.xls ES模板
    '-------------------------------------------------
    '1、条件格式定义( c.FormatConditions)
    '表示条件定义的子节点<fc>，公式节点<fm>
    '<rng>节点中的xl属性：原单元格样式
    '（条件格式）=<fcs>+<rng>+<fc>+[<fm i=1><fm i=2>]
    '-------------------------------------------------
    'For xl2003
    Private Function f_getFormatConditions( _
            ByVal sheetId As Integer, ByVal c As Excel.Range _
            , ByVal oldXlId As String, ByRef fcsAllNode As XmlElement _
            , ByRef cssNode As XmlElement _
            , ByVal displaceR As Integer, ByVal displaceC As Integer, Optional ByRef errMsg As String = "") As Boolean

        ' Only the top-left cell of a merged area is processed; any other cell of the merge exits
        ' immediately, so a merged block yields a single <fcs> group.
        If (c.MergeCells.Equals(True)) Then
            If (c.Row > c.MergeArea.Row OrElse c.Column > c.MergeArea.Column) Then
                Exit Function
            End If
        End If

        ' Any failure below jumps to Catch_, which appends the cell address and error text to
        ' errMsg and exits; nodes already appended stay in the document.
        On Error GoTo Catch_
        Dim j As Integer
        Dim oFcsNode As XmlElement
        Dim oFctNode As XmlElement
        Dim oFm1Node As XmlElement
        Dim oFm2Node As XmlElement
        Dim oRngNode As XmlElement
        Dim r1 As Integer
        Dim c1 As Integer
        Dim fc As Excel.FormatCondition
        Dim s As String

        ' The group is attached before any condition is read, so a cell with zero conditions still
        ' produces an <fcs> holding only its <rng>.
        oFcsNode = moXML.CreateElement("fcs")
        fcsAllNode.AppendChild(oFcsNode)


        ' The range is collapsed to the anchor cell: for merged B2:D4, r1=c1=r2=c2=2.
        r1 = c.MergeArea.Row
        c1 = c.MergeArea.Column
        oRngNode = moXML.CreateElement("rng")
        oFcsNode.AppendChild(oRngNode)
        oRngNode.SetAttribute("sh", sheetId)
        oRngNode.SetAttribute("r1", r1)
        oRngNode.SetAttribute("c1", c1)
        oRngNode.SetAttribute("r2", r1)
        oRngNode.SetAttribute("c2", c1)
        oRngNode.SetAttribute("xl", oldXlId)

        ' FormatConditions is 1-based, and the i attribute keeps that original position.
        For j = 1 To c.FormatConditions.Count
            s = ""
            fc = CType(c.FormatConditions.Item(j), Excel.FormatCondition)
            oFctNode = moXML.CreateElement("fc")
            oFcsNode.AppendChild(oFctNode)
            oFctNode.SetAttribute("i", j)
            oFctNode.SetAttribute("type", fc.Type)
            ' The operator only means something for cell-value conditions, so op is written only
            ' for that type.
            If fc.Type = CESFormatConditionType.CESCellValue Then
                oFctNode.SetAttribute("op", fc.Operator)
            End If

            '调用函数获取样式定义 f_getCellCss()
            f_getCellCss(c.MergeArea.Cells(1, 1), s, cssNode, errMsg, 0, 1, fc)

            ' s is reset each pass and is non-empty only if f_getCellCss wrote a style id for this
            ' condition; otherwise the <fc> carries no xl attribute.
            If s <> "" Then
                oFctNode.SetAttribute("xl", s)
            End If

            ' The first formula becomes <fm i=1>, shifted by the displacement the caller passed
            ' in.
            If fc.Formula1 <> "" Then
                oFm1Node = moXML.CreateElement("fm")
                oFctNode.AppendChild(oFm1Node)
                oFm1Node.SetAttribute("i", 1)

                f_getFormula_fmt(c, oFm1Node, fc.Formula1, sheetId, r1, c1, displaceR, displaceC, errMsg)
            End If
            If fc.Type = CESFormatConditionType.CESCellValue Then
                ' Per the inline comment, operators 1 and 2 are between and not-between, the only
                ' cases that need a second bound in <fm i=2>.
                If fc.Operator = 1 Or fc.Operator = 2 Then '  ESCellValueNotBetween = 2, ESCellValueBetween = 1
                    If fc.Formula2 <> "" Then
                        oFm2Node = moXML.CreateElement("fm")
                        oFctNode.AppendChild(oFm2Node)
                        oFm2Node.SetAttribute("i", 2)
                        f_getFormula_fmt(c, oFm2Node, fc.Formula2, sheetId, r1, c1, displaceR, displaceC, errMsg)
                    End If
                End If
            End If
        Next j
Finally_:
        Exit Function
Catch_:
        ' The message is accumulated, never thrown, so the caller must inspect errMsg to detect
        ' failure.
        errMsg &= "get cell style: " & c.Address & " error :" & Err.Description & vbCrLf
        Resume Finally_
    End Function
#End Region


#Region "函数f_getFormatConditions2007 "
    ' Name: f_getFormatConditions2007 
    ' Descr: 函数f_getFormatConditions2007 
    ' Returns: Boolean
    ' Caller:	f_getRngFormat() modRng.xls ES模板
    '-------------------------------------------------------------------------------
    'For xl2007
    '当条件格式涉及多单元格区域时，以条件格式区域的第一个单元格为锚定单元格；
    '将每个条件格式的每个引用区域转换以锚定单元格为参照系。
    '1.    遍历条件格式的每个引用区域，获取所有区域涉及的行和列中的最小的，
    '        计算与锚定单元格的距离
    '2.    向条件格式定义节点增加<fc>节点，并为其添加属性:
    '        i: 条件格式顺序号; type; op
    '3.    若条件定义为单元格值型、表达式型或文本型，则
    '        增加<fm>节点，以储存公式定义
    '4.    向<fcs>节点添加<rng>节点，设置区域属性: sh, r1, c1, r2, c2, xl
#End Region

    ''' <summary>
    ''' Unlike the 2003 routine, this one derives its own row and column displacement per condition
    ''' from the condition's applied areas, ignoring the values the caller passes.
    ''' </summary>
    Private Function f_getFormatConditions2007(ByVal sheetId As Integer, ByVal c As Excel.Range _
            , ByVal oldXlId As String, ByRef fcsAllNode As XmlElement _
            , ByRef cssNode As XmlElement, ByRef ifstsNode As XmlElement, ByRef oTsNode As XmlElement _
            , ByVal displaceR As Integer, ByVal displaceC As Integer, Optional ByRef errMsg As String = "") As Boolean

        If (c.MergeCells.Equals(True)) Then
            If (c.Row > c.MergeArea.Row OrElse c.Column > c.MergeArea.Column) Then
                Exit Function
            End If
        End If

        On Error GoTo Catch_
        Dim i As Integer, j As Integer
        Dim oFcsNode As XmlElement
        Dim oFctNode As XmlElement
        Dim oFm1Node As XmlElement
        Dim oFm2Node As XmlElement
        Dim oRngNode As XmlElement
        Dim sRng As String
        Dim r1 As Integer
        Dim c1 As Integer, iStNode As XmlElement, fld As Integer, iSt As Integer
        Dim oXmlDoc As XmlDocument, objSt As Excel.Range
        Dim fc As Object

        ' The <fcs> and <rng> nodes are created detached here and attached only at the end, once
        ' at least one <fc> exists.
        oFcsNode = moXML.CreateElement("fcs")
        r1 = c.MergeArea.Row
        c1 = c.MergeArea.Column
        oRngNode = moXML.CreateElement("rng")

        ' From here on, failing statements are skipped instead of jumping to Catch_; the only
        ' explicit reaction is the check right after Item(j).
        On Error Resume Next
        Dim xl As String
        For j = 1 To c.FormatConditions.Count
            xl = ""
            fc = c.FormatConditions.Item(j)

            ' A condition that cannot be fetched is skipped, and Err is cleared so the stale error
            ' does not trip later checks.
            If Err.Number <> 0 Then
                Err.Clear()
                GoTo Continue_
            End If

            displaceR = 0
            displaceC = 0
            Dim r As Integer, co As Integer
            r = 0 : co = 0

            '某些版本的XL2010中当条件格式为3色阶时，使用fc.AppliesTo 会产生一个不可预知的错误，
            '导致存放定义的fcs 节点为空，样式定义也不能保存/显示和刷新.
            If fc.AppliesTo.Areas.Count > 0 Then
                ' Finds the smallest row and the smallest column over all areas, possibly taken
                ' from different areas; r = 0 or co = 0 means not set yet.
                For i = 1 To fc.AppliesTo.Areas.Count
                    sRng = fc.AppliesTo.Areas.item(i).address
                    objSt = c.Worksheet.Range(sRng)
                    If r = 0 Or r > objSt.Row Then
                        r = objSt.Row
                    End If
                    If co = 0 Or co > objSt.Column Then
                        co = objSt.Column
                    End If
                Next i
                ' Example: a condition on C5:C10 and E3:E4 gives r=3, co=3; for anchor C7 (r1=7,
                ' c1=3) this yields displaceR=4, displaceC=0.
                displaceR = r1 - r
                displaceC = c1 - co
            End If

            oFctNode = moXML.CreateElement("fc")
            oFcsNode.AppendChild(oFctNode)
            oFctNode.SetAttribute("i", j)
            ' fc is late-bound, so Type and Operator are converted explicitly before being written
            ' as attribute text.
            oFctNode.SetAttribute("type", CInt(fc.Type).ToString())
            If fc.Type = CESFormatConditionType.CESCellValue Then
                oFctNode.SetAttribute("op", CInt(fc.Operator).ToString())
            End If

            '-------------------------------------------------------------------
            ' 格式信息: 单元格/字体/边框 
            '-------------------------------------------------------------------
            f_getCellCss(c.MergeArea.Cells(1, 1), xl, cssNode, errMsg, 0, 1, fc)

            '如果没有跟默认的一样,新增
            If xl <> "" Then
                oFctNode.SetAttribute("xl", xl)
            End If

            '条件格式的numberformat：查找单元格所在的字段
            If Not IsNothing(fc.NumberFormat) Then
                ' CellInFld locates the field fld that holds the cell; f_getCellFormat is then
                ' called when no <st> lists this field, or when one does but no <st> has this
                ' number format.
                If CellInFld(sheetId, c.Row, c.Column, fld, iSt, oTsNode, 0, errMsg) Then
                    If fld > 0 Then
                        ' xpathLiteral quotes the number format so any quotes inside it do not
                        ' break the XPath expression.
                        iStNode = ifstsNode.SelectSingleNode("st[@nf=" & xpathLiteral(CStr(fc.NumberFormat)) & "]")
                        oXmlDoc = ifstsNode.OwnerDocument
                        Dim oStF As Object
                        oStF = ifstsNode.SelectSingleNode("st[contains(@flds,'" & fld & "')]")
                        If oStF Is Nothing Then
                            f_getCellFormat(c, ifstsNode, fld, fc)
                        Else
                            If iStNode Is Nothing Then
                                f_getCellFormat(c, ifstsNode, fld, fc)
                            End If
                        End If
                    End If
                End If
            End If

            '单元格值型/表达式型/文本型有公式，其他类型没有公式定义
            If fc.Type = CESFormatConditionType.CESCellValue OrElse fc.Type = CESFormatConditionType.CESExpression _
                OrElse fc.Type = CESFormatConditionType.CESTextString Then
                ' Expression and cell-value formulas are shifted by the computed displacement,
                ' while text-string formulas are passed with zero displacement.
                If fc.Formula1 <> "" Then
                    oFm1Node = moXML.CreateElement("fm")
                    oFctNode.AppendChild(oFm1Node)
                    oFm1Node.SetAttribute("i", 1)

                    If fc.Type = CESFormatConditionType.CESExpression Then
                        f_getFormula_fmt(c, oFm1Node, fc.Formula1, sheetId, r1, c1, displaceR, displaceC, errMsg)
                    ElseIf fc.Type = CESFormatConditionType.CESTextString Then
                        f_getFormula_fmt(c, oFm1Node, fc.Formula1, sheetId, r1, c1, 0, 0, errMsg)
                    Else
                        f_getFormula_fmt(c, oFm1Node, fc.Formula1, sheetId, r1, c1, displaceR, displaceC, errMsg)
                    End If
                End If
            End If


            If fc.Type = CESFormatConditionType.CESCellValue Then
                ' Only between and not-between comparisons carry a second bound, stored as <fm
                ' i=2>.
                If fc.Operator = Excel.XlFormatConditionOperator.xlBetween OrElse fc.Operator = Excel.XlFormatConditionOperator.xlNotBetween Then
                    If fc.Formula2 <> "" Then
                        oFm2Node = moXML.CreateElement("fm")
                        oFctNode.AppendChild(oFm2Node)
                        oFm2Node.SetAttribute("i", 2)
                        f_getFormula_fmt(c, oFm2Node, fc.Formula2, sheetId, r1, c1, displaceR, displaceC, errMsg)
                    End If
                End If
            End If

            ' stopIfTrue is written only when set, so its absence means false.
            If fc.StopIfTrue Then
                oFctNode.SetAttribute("stopIfTrue", "1")
            End If

            '获取条件格式的具体参数
            If fc.Type = CESFormatConditionType.CESCellValue OrElse fc.Type = CESFormatConditionType.CESExpression Then
            ElseIf fc.Type = CESFormatConditionType.CESDatabar Then
            ElseIf fc.Type = CESFormatConditionType.CESColorScale Then
            ElseIf fc.Type = CESFormatConditionType.CESIconSets Then
            ElseIf fc.Type = CESFormatConditionType.CESAboveAverageCondition Then
            ElseIf fc.Type = CESFormatConditionType.CESBlanksCondition Then
            ElseIf fc.Type = CESFormatConditionType.CESNoBlanksCondition Then
            ElseIf fc.Type = CESFormatConditionType.CESNoErrorsCondition Then
            ElseIf fc.Type = CESFormatConditionType.CESErrorsCondition Then
            ElseIf fc.Type = CESFormatConditionType.CESTextString Then
                ' Text conditions store the match text in t and the text operator in top; a
                ' negative operator is not written.
                If fc.text <> "" Then
                    oFctNode.SetAttribute("t", fc.Text)
                End If
                If fc.TextOperator >= 0 Then
                    oFctNode.SetAttribute("top", fc.TextOperator)
                End If
            ElseIf fc.Type = CESFormatConditionType.CESTimePeriod Then

            ElseIf fc.Type = CESFormatConditionType.CESTop10 Then

            ElseIf fc.Type = CESFormatConditionType.CESUniqueValues Then

            End If

Continue_:
        Next

        ' The group and its <rng> are attached only when at least one <fc> was added, so cells
        ' whose conditions all failed leave no trace.
        If oFcsNode.ChildNodes.Count > 0 Then
            fcsAllNode.AppendChild(oFcsNode)

            oFcsNode.AppendChild(oRngNode)
            oRngNode.SetAttribute("sh", sheetId)
            oRngNode.SetAttribute("r1", r1)
            oRngNode.SetAttribute("c1", c1)
            oRngNode.SetAttribute("r2", r1)
            oRngNode.SetAttribute("c2", c1)
            oRngNode.SetAttribute("xl", oldXlId)
        End If


Finally_:
        Exit Function
Catch_:
        errMsg &= "get cell style: " & c.Address & " error :" & Err.Description & vbCrLf
        Resume Finally_
    End Function

    ' Name: f_getFormula_fmt()
    ' Caller:   f_getFormatConditions()
    '--------------------------------------------------
    '1、获取公式<fm>节点
    Private Sub f_getFormula_fmt(ByVal c As Excel.Range, ByVal oFmNode As Xml.XmlElement, ByVal sFormula As String _
            , ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal displaceR As Integer, ByVal displaceC As Integer, ByRef errMsg As String)

        ' txt keeps the formula exactly as read, including any leading '=', and txt1 receives the
        ' processed form.
        oFmNode.SetAttribute("txt", sFormula)

        If sFormula <> "" Then
            If Left(sFormula, 1) = "=" Then
                sFormula = Mid(sFormula, 2)
            End If
        End If
        ' The leading '=' is dropped and the formula is wrapped in commas before fs_getSpec.
        ' Afterwards, one character is cut from each end of whatever sFormula then holds: "=A1>5"
        ' becomes ",A1>5,", and if left unchanged it yields "A1>5".
        sFormula = "," & sFormula & ","
        fs_getSpec(sFormula, oFmNode, oFmNode, sheetId, r1, c1, errMsg, displaceR, displaceC, False)

        sFormula = Mid(sFormula, 2, Len(sFormula) - 2)

        oFmNode.SetAttribute("txt1", sFormula)

    End Sub

    Private Sub f_getSheetsAtt(ByRef bkNode As XmlElement, ByVal s As String, ByRef errMsg As String)
        ' An empty input string leaves bkNode and moXML untouched.
        If s = "" Then Exit Sub
        On Error GoTo Catch_
        ' LoadXml replaces everything moXML held; bkNode is rebound to the new root, so the
        ' caller's reference changes through ByRef.
        moXML.LoadXml(s)
        bkNode = moXML.DocumentElement
        Dim i As Integer, activeSheet As Integer
        Dim shNum As Integer
        shNum = m_oXl.ActiveWorkbook.Worksheets.Count
        Dim shNode As XmlElement, attNode As XmlElement, sh As Excel.Worksheet
        ' The original active sheet index is kept so Finally_ can reactivate it after sheets are
        ' switched in the loop.
        activeSheet = m_oXl.ActiveSheet.index
        bkNode.SetAttribute("activeSh", activeSheet)
        Dim shN As String, sxN As XmlElement
        Dim n As String
        n = ""
        '保存所有表单的工作表属性，使用sh.Name中的工作表名称
        For i = 1 To shNum
            sh = m_oXl.ActiveWorkbook.Worksheets(i)
            shN = sh.Name
            ' The sheet named _workflow, in any letter case, is never written.
            If LCase(shN) = "_workflow" Then Continue For

            ' Only sheets that already have an <sh> node with a matching n attribute are updated;
            ' others are skipped.
            sxN = bkNode.SelectSingleNode("sh[@n=" & xpathLiteral(shN) & "]")
            If sxN Is Nothing Then
                Continue For
            End If
            ' Hidden sheets are flagged with hide=1 and not activated; visible sheets other than
            ' the active one are activated before their attributes are read.
            If sh.Visible <> Excel.XlSheetVisibility.xlSheetVisible Then
                sxN.SetAttribute("hide", 1)
            Else
                If sh.index <> activeSheet Then
                    sh.Activate()
                End If
            End If
            ' The <att> child is replaced if present, otherwise appended, so each <sh> keeps a
            ' single <att>.
            attNode = f_getSheetAttNode(sh, errMsg, 1)
            shNode = sxN.SelectSingleNode("att")
            If shNode Is Nothing Then
                sxN.AppendChild(attNode)
            Else
                sxN.ReplaceChild(attNode, shNode)
            End If

            '工作表的背景颜色=全表单元格默认背景色
            n = ""
            ' bg is taken from the whole sheet's interior only when the pattern is 1 and both
            ' values are non-DBNull; in every other case bg is written as an empty string.
            If Not IsDBNull(sh.Cells.Interior.Pattern) Then
                If CType(sh.Cells.Interior.Pattern, Integer) = 1 Then
                    If Not IsDBNull(sh.Cells.Interior.ColorIndex) Then
                        n = getHTMLColor(CType(sh.Cells.Interior.Color, Integer))
                    End If
                End If
            End If
            sxN.SetAttribute("bg", n)
        Next
Finally_:
        ' Errors are ignored while restoring the active sheet, so a failed restore cannot re-enter
        ' Catch_.
        On Error Resume Next
        If m_oXl.ActiveSheet.index <> activeSheet Then
            m_oXl.ActiveWorkbook.Sheets(activeSheet).Activate()
        End If
        Exit Sub
Catch_:
        On Error Resume Next
        ' The failing sheet's name and error text are appended to errMsg, then control resumes at
        ' Finally_ to restore the active sheet.
        errMsg &= "save " & sh.Name & " error :" & Err.Description & vbCrLf
        Resume Finally_
    End Sub

End Module
