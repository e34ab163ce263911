' Turns parts of Excel charts and cell formulas into XML nodes. For charts, the caption, category
' and values parts of a series formula are split on "!" and commas, and the sheet is resolved
' through f_currentSheet. Each range then becomes a child element carrying its sheet and 1-based
' row and column bounds, while series and chart properties are copied as attributes. For formulas,
' fs_getSpec runs a loop in which fs_getToken cuts the next token at a separator from Mise, and
' fs_setSpec turns each range token into a braced reference, records it once as a pa and a pc
' node, and rewrites the spec in place. Both paths share the module-level moXML document and the
' Excel instance m_oXl, whose active workbook supplies the sheets.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Collections
Imports Microsoft.Office.Interop
Imports ESCore3.ESCore3.Reports
Imports ESCore3.ESCore3
Imports JalbeLia.JalbeLia.Utils
Imports ESCore3.ESCore3.Utils
Imports JalbeLia.JalbeLia.Office
Imports JalbeLia.JalbeLia.DataMgr
Imports ESCore3.ESCore3.ElecBanPanels
Imports ESCore3.ESCore3.DataMgrSvr
Imports JalbeLia.JalbeLia.TiCai
Imports ESCore3.ESCore3.ESDBUtils
Imports ESCore3.ESCore3.CoreVars
Partial Module modGetWebContent


#Region "Chart"
    ''' <summary>
    ''' Writes a series caption into captionNode. A literal caption gets type 1 and its text, and a
    ''' cell reference gets type 0 plus the sheet from f_currentSheet, the address without "$" and
    ''' its r1/c1. Returns False only when the sheet cannot be resolved; under On Error Resume Next
    ''' any other failing step is skipped and True is still returned. Example: "=SERIES(Sheet1!$B$1"
    ''' keeps "Sheet1!$B$1" after "(", giving cell "B1", r1 1 and c1 2.
    ''' </summary>
    Private Function f_GetChart_SeriesCaption2Xml(captionInFormula As String, captionNode As XmlElement, bkXml As String, ByRef errMsg As String) As Boolean
        On Error Resume Next
        Dim rn1 As Integer, cn1 As Integer, rn2 As Integer, cn2 As Integer
        f_GetChart_SeriesCaption2Xml = False
        Dim posi As Integer, captionCell As String, captionNameRng As String = ""
        captionCell = ""
        ' Everything after the first "(" is kept; with no "(" InStr gives 0 and the whole string
        ' is kept.
        posi = InStr(1, captionInFormula, "(")
        captionCell = Mid(captionInFormula, posi + 1)
        posi = InStr(1, captionCell, "!")
        If posi = 0 Then
            captionNode.SetAttribute("type", 1)
            If captionCell <> "" Then
                ' Surrounding double quotes are removed only when something lies between them, so
                ' a caption of just two quote characters is kept as written.
                If (Left(captionCell, 1) = """" And Right(captionCell, 1) = """") And Len(captionCell) > 2 Then
                    captionCell = Mid(captionCell, 2, Len(captionCell) - 2)
                End If
            End If
            captionNode.InnerText = captionCell
        Else

            Dim sheetInFormula As String, rngAddress As String
            sheetInFormula = Mid(captionCell, 1, posi - 1)
            rngAddress = Mid(captionCell, posi + 1)
            ' A workbook prefix is dropped, as in "'[Book.xlsx]Name'": the text after "]" is kept
            ' and its last character, the closing quote, removed, leaving "Name".
            posi = InStr(sheetInFormula, "]")
            If posi > 1 Then
                sheetInFormula = Mid(sheetInFormula, posi + 1)
                sheetInFormula = Left(sheetInFormula, Len(sheetInFormula) - 1)
            End If
            If sheetInFormula.StartsWith("'") Then
                '这里有一种情况：excel 那里，有一个sheet为 "JK", 论标准的话带个  ' 也是sheet的一部分，
                '但是在其他地方，比如在C里，sheet里加' 表示转义，如果为 JK',那就是:'JK'''
                '会不会有sheet为 'JK'的情况，（这种需要转移） ，此时的文本为:''JK'',所以要取出 '''JK'' 中的 'JK'
                '                此种情况下的第一个 " ' " 为转义符，第二个为sheet的一部分，是excel那里名字不可变更的一部分
                sheetInFormula = sheetInFormula.Substring(1, sheetInFormula.Length - 2)
            End If

            Dim sheetName As String
            sheetName = f_currentSheet(sheetInFormula, bkXml, "")
            ' An unknown sheet stops here with False and a message appended to errMsg, before any
            ' attribute is written in this branch.
            If sheetName = "" Then
                errMsg = errMsg & " getCharts error: " & Replace(ResourceExternal.LoadResString("R578"), "@", sheetInFormula) & vbCrLf
                Exit Function
            End If

            captionNode.SetAttribute("type", 0)
            captionNode.SetAttribute("sheet", sheetName)
            rngAddress = Replace(rngAddress, "$", "")
            captionNode.SetAttribute("cell", rngAddress)
            ' captionNameRng only receives rngBound's error text and is never reported; only r1
            ' and c1 are stored, so a multi-cell caption range keeps just its top-left corner.
            rngBound(rngAddress, rn1, cn1, rn2, cn2, captionNameRng)
            captionNode.SetAttribute("r1", rn1)
            captionNode.SetAttribute("c1", cn1)

        End If

        f_GetChart_SeriesCaption2Xml = True
    End Function
    ''' <summary>
    ''' Converts an A1 range into normalized bounds: each end goes through CellInterpreter, then
    ''' rows and columns are swapped as needed so r1 &lt;= r2 and c1 &lt;= c2. For "C5:A2" this
    ''' gives r1 2, c1 1, r2 5, c2 3; a single cell gives equal start and end. Any failure returns
    ''' False with the reason in errMsg.
    ''' </summary>
    Private Function rngBound(rng As String, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer, Optional ByRef errMsg As String = "") As Boolean

        On Error GoTo L0
        Dim a As String, b As String, posiColon As Long
        rngBound = False
        posiColon = InStr(rng, ":")
        If posiColon = 0 Then
            a = rng
            b = a
        Else
            a = Mid(rng, 1, posiColon - 1)
            b = Mid(rng, posiColon + 1)
        End If
        If Not CellInterpreter(a, r1, c1, errMsg) Then Exit Function
        If Not CellInterpreter(b, r2, c2, errMsg) Then Exit Function
        Dim t As Long
        If r1 > r2 Then
            t = r1 : r1 = r2 : r2 = t
        End If
        If c1 > c2 Then
            t = c1 : c1 = c2 : c2 = t
        End If
        rngBound = True
        Exit Function
L0:
        errMsg = Err.Description
        rngBound = False
    End Function

    ''' <summary>
    ''' Parses one A1 cell address. "$" signs are removed, letters before the first digit form the
    ''' column part and the rest the row part, so "$AB$12" gives rn 12 and the column ColInterpreter
    ''' finds for "AB". Errors raised inside jump to L0, which replaces errMsg with the description
    ''' and returns False.
    ''' </summary>
    Function CellInterpreter(ByVal CellAddr As String, ByRef rn As Integer, ByRef cn As Integer, Optional ByRef errMsg As String = "") As Boolean

        '解析各种单元格地址
        On Error GoTo L0
        Dim aa As String
        Dim linepart As String, RowPart As String, i As Integer, NumChar As String
        Dim sTemp As String
        Dim lLen As Integer
        sTemp = Replace(CellAddr, "$", "")
        lLen = Len(sTemp)
        ' An empty address appends a message instead of raising, and returns False.
        If lLen = 0 Then
            errMsg = errMsg & Replace(ResourceExternal.LoadResString("R31101"), "@", CellAddr)
            Exit Function
        End If
        linepart = "" : RowPart = ""
        For i = 1 To lLen
            aa = Mid(sTemp, i, 1)
            ' The scan stops at the first digit, so anything after it, letters included, lands in
            ' RowPart and must pass the numeric checks below.
            If IsNumeric(aa) Then RowPart = Mid(sTemp, i) : Exit For
            linepart = linepart & aa
        Next

        ' rn is cleared before validation so a rejected address leaves 0; cn keeps the caller's
        ' value until ColInterpreter runs.
        rn = 0
        If Trim(RowPart) = "" Then CellInterpreter = False : Err.Raise(-1, , "行号错误") : Exit Function
        If Not IsNumeric(RowPart) Then CellInterpreter = False : Err.Raise(-1, , "行号错误") : Exit Function
        If InStr(RowPart, ".") <> 0 Then CellInterpreter = False : Err.Raise(-1, , "行号错误") : Exit Function

        ' The upper limit is the row count of column A in the live Excel instance, so it follows
        ' that application's sheet size.
        If CLng(RowPart) < 1 OrElse CLng(RowPart) > m_oXl.Cells(1, 1).EntireColumn.Rows.Count Then
            CellInterpreter = False
            Err.Raise(-1, , Replace("行号超出范围 @", "@", "1~" & m_oXl.Cells(1, 1).EntireColumn.Rows.Count))
            Exit Function
        End If
        rn = CLng(RowPart)
        cn = ColInterpreter(linepart, errMsg)

        ' A non-positive column fails; when ColInterpreter already wrote errMsg, nothing is raised
        ' and that text is kept.
        If cn <= 0 Then
            CellInterpreter = False
            If errMsg = "" Then
                Err.Raise(-1, , "列号错误")
            End If
            Exit Function
        End If
        CellInterpreter = True
        Exit Function
L0:
        errMsg = Err.Description
        CellInterpreter = False
    End Function

    ''' <summary>
    ''' Writes the category part of a series. A formula is split on commas into separate areas, each
    ''' appended by f_GetChart_rng2Xml; with no formula, literal XValues held as an array are joined
    ''' with commas into the XValues attribute. Errors are skipped under On Error Resume Next.
    ''' </summary>
    Private Sub f_GetChart_Catagory2Xml(thisSeries As Excel.Series, catagoryInFormula As String, catagoryNode As XmlElement, bkXml As String, ByRef errMsg As String)
        On Error Resume Next

        Dim i As Integer, upperBound As Integer
        Dim catagoryCell As String
        catagoryCell = ""

        catagoryCell = catagoryInFormula
        If catagoryCell <> "" Then
            Dim cellRanges() As String
            If InStr(catagoryCell, ",") > 0 Then
                cellRanges = Split(catagoryCell, ",")
            Else
                ReDim cellRanges(0) : cellRanges(0) = catagoryCell
            End If
            upperBound = UBound(cellRanges)
            For i = 0 To upperBound
                f_GetChart_rng2Xml(cellRanges(i), catagoryNode, bkXml, errMsg)
            Next
        ElseIf LCase(TypeName(thisSeries.XValues)) = "variant()" Then
            Dim t As String
            t = ""
            upperBound = UBound(thisSeries.XValues)
            ' The loop starts at 1, matching the 1-based arrays Excel returns; values "Q1" and
            ' "Q2" give the attribute "Q1,Q2".
            For i = 1 To upperBound
                If t.Length = 0 Then t = thisSeries.XValues(i) Else t = t & "," & thisSeries.XValues(i)
            Next
            catagoryNode.SetAttribute("XValues", t)
        End If

    End Sub

    ''' <summary>
    ''' Appends one item under valuesNode per comma-separated area of the values formula; an empty
    ''' formula adds nothing, and unlike categories no literal values are stored.
    ''' </summary>
    Private Sub f_GetChart_Values2Xml(valuesInFormula As String, valuesNode As XmlElement, bkXml As String, ByRef errMsg As String)
        On Error Resume Next
        Dim i As Integer, upperBound As Integer, valuesArr() As String
        Dim valuesCell As String
        valuesCell = ""

        valuesCell = valuesInFormula
        If valuesCell = "" Then
            Exit Sub
        End If
        If InStr(valuesCell, ",") > 0 Then
            valuesArr = Split(valuesCell, ",")
        Else
            ReDim valuesArr(0) : valuesArr(0) = valuesCell
        End If

        upperBound = UBound(valuesArr)
        For i = 0 To upperBound
            f_GetChart_rng2Xml(valuesArr(i), valuesNode, bkXml, errMsg)
        Next

    End Sub

    ''' <summary>
    ''' Splits "Sheet!Range" at the first "!", strips a workbook prefix and a quoted sheet name's
    ''' quotes the same way as the caption code, then lets f_GetChart_appendItem add the item. With
    ''' no handler here, failures reach the caller's On Error.
    ''' </summary>
    Private Sub f_GetChart_rng2Xml(rngAddress As String, parantNode As XmlElement, bkXml As String, ByRef errMsg As String)
        Dim posi As Integer, sheetInFormula As String, rangeInFormula As String
        sheetInFormula = rngAddress
        posi = InStr(1, sheetInFormula, "!")
        rangeInFormula = Mid(sheetInFormula, posi + 1)
        sheetInFormula = Mid(sheetInFormula, 1, posi - 1)
        posi = InStr(sheetInFormula, "]")
        If posi > 1 Then
            sheetInFormula = Mid(sheetInFormula, posi + 1)
            sheetInFormula = Left(sheetInFormula, Len(sheetInFormula) - 1)
        End If
        If sheetInFormula.StartsWith("'") Then
            ' Substring(1, Length - 2) drops the first and last character, so "'My Sheet'" becomes
            ' "My Sheet".
            sheetInFormula = sheetInFormula.Substring(1, sheetInFormula.Length - 2)
        End If
        f_GetChart_appendItem(parantNode, sheetInFormula, rangeInFormula, bkXml, errMsg)
    End Sub

    ''' <summary>
    ''' Copies series formatting to attributes; Explosion is written only when numeric and positive,
    ''' and the error-bar and leader-line flags only when set, as 1. Without an error handler, a
    ''' property Excel refuses for this series ends the copy and the error reaches the caller.
    ''' </summary>
    Private Sub f_GetChart_SeriesProp2Xml(thisSeries As Excel.Series, seriesNode As XmlElement)
        Dim xlS As Excel.Series
        xlS = thisSeries
        seriesNode.SetAttribute("ChartType", xlS.ChartType)
        seriesNode.SetAttribute("AxisGroup", xlS.AxisGroup)
        seriesNode.SetAttribute("BarShape", xlS.BarShape)
        If IsNumeric(thisSeries.Explosion) Then
            If thisSeries.Explosion > 0 Then
                seriesNode.SetAttribute("Explosion", xlS.Explosion)
            End If
        End If
        If xlS.HasErrorBars Then
            seriesNode.SetAttribute("HasErrorBars", 1)
        End If
        If xlS.HasLeaderLines Then
            seriesNode.SetAttribute("HasLeaderLines", 1)
        End If
        seriesNode.SetAttribute("MarkerStyle", xlS.MarkerStyle)
        seriesNode.SetAttribute("MarkerSize", xlS.MarkerSize)


        xlS = Nothing
    End Sub
    ''' <summary>
    ''' Copies chart-wide settings; On Error Resume Next lets a property that raises for this chart
    ''' type be skipped while the rest are still written.
    ''' </summary>
    Private Sub f_getChart_Chart2Xml(chartCtl As Excel.Chart, chartNode As XmlElement)
        On Error Resume Next
        With chartNode
            .SetAttribute("ChartType", chartCtl.ChartType)
            .SetAttribute("DepthPercent", chartCtl.DepthPercent)
            .SetAttribute("DisplayBlanksAs", chartCtl.DisplayBlanksAs)
            .SetAttribute("Elevation", chartCtl.Elevation)
            .SetAttribute("GapDepth", chartCtl.GapDepth)

            .SetAttribute("Rotation", chartCtl.Rotation)
        End With
    End Sub

    ''' <summary>
    ''' Adds an item element under rootNode for one range on one sheet. The sheet name goes through
    ''' f_currentSheet, whose result is used as the worksheet index, and the bounds come from Excel:
    ''' for "B2:D5", Row 2 with 4 rows gives r2 5 and Column 2 with 3 columns gives c2 4. An unknown
    ''' sheet shows a message box and returns False; other errors append to errMsg and return False,
    ''' with the cleanup at L0 run either way.
    ''' </summary>
    Private Function f_GetChart_appendItem(ByRef rootNode As XmlElement, ByRef sheetName As String, rng As String, s As String, ByRef errMsg As String) As Boolean
        On Error GoTo L1
        Dim Item As XmlElement, sheetInFormula As String
        Dim sRng As Excel.Range, thisSheet As Excel.Worksheet, rng1 As Excel.Range
        Dim full_sheetName As String = ""
        sheetInFormula = f_currentSheet(sheetName, s, full_sheetName)
        If sheetInFormula = "" Then
            MsgBox(Replace(ResourceExternal.LoadResString("R578"), "@", "[" & sheetName & "]"), MsgBoxStyle.Exclamation, ResourceExternal.LoadResString("R15"))
            Exit Function
        End If
        ' CreateElement uses the module-level moXML, which must be the document owning rootNode,
        ' or AppendChild throws and the error path is taken.
        Item = moXML.CreateElement("item")
        Item.SetAttribute("type", 0)
        Item.SetAttribute("sheet", sheetInFormula)
        thisSheet = m_oXl.ActiveWorkbook.Worksheets(CInt(sheetInFormula))
        rng1 = thisSheet.Range(rng)
        Item.SetAttribute("r1", rng1.Row.ToString)
        Item.SetAttribute("c1", rng1.Column.ToString)
        Item.SetAttribute("r2", rng1.Row + rng1.Rows.Count - 1)
        Item.SetAttribute("c2", rng1.Column + rng1.Columns.Count - 1)
        Item.SetAttribute("rng", rng)

        ' The node is appended only after every attribute is set, so an earlier failure leaves
        ' rootNode unchanged.
        rootNode.AppendChild(Item)

        f_GetChart_appendItem = True
L0:
        Item = Nothing : rng1 = Nothing : sRng = Nothing
        Exit Function
L1:
        f_GetChart_appendItem = False
        errMsg = errMsg & "getChart error :" & Err.Description & vbCrLf
        Resume L0
    End Function
#End Region

#Region "图表中获取系列的表达式"

    ''' <summary>
    ''' Rewrites spec token by token: fs_getToken returns the next token and moves i past its
    ''' separator, and fs_setSpec may replace the token in spec and shift i by the change in length.
    ''' Mise1 holds the separator before the current token and Mise2 the one after, which fs_setSpec
    ''' needs to rebuild the exact original text. Len(spec) is reread each pass because spec grows
    ''' as references are braced.
    ''' </summary>
    Private Function fs_getSpec(ByRef spec As String, PasNode As XmlElement, rcNode As XmlElement, iSheetIndex As Integer, r As Integer, c As Integer, ByRef errMsg As String, Optional displaceR As Integer = 0, Optional displaceC As Integer = 0, Optional ByVal isValidate As Boolean = False) As Boolean

        On Error GoTo L1
        Dim Mise1 As String, Mise2 As String, sToken As String, i As Integer
        fs_getSpec = False
        Mise1 = "" : Mise2 = ""

        i = 1
        While (i < Len(spec))
            sToken = fs_getToken(spec, i, Mise2)
            fs_setSpec(m_hNames, spec, Mise1, Mise2, sToken, PasNode, rcNode, iSheetIndex, r, c, i, errMsg, displaceR, displaceC, isValidate)
            Mise1 = Mise2
        End While
        fs_getSpec = True
L0:
        Exit Function
L1:
        fs_getSpec = False
        errMsg = errMsg & "fs_getSpec error :" & Err.Description & vbCrLf
        Resume L0
    End Function


    ''' <summary>
    ''' Returns the text from iNewP up to the next character found in Mise, ignoring separators
    ''' inside double quotes and a "-" right after "[" so offsets like R[-1] stay whole; iNewP moves
    ''' past the separator. Example with "+" in Mise: s = "A1+B2" from iNewP 1 reads A, 1 and +,
    ''' giving token "A1", sMise2 "+" and iNewP 4.
    ''' </summary>
    Private Function fs_getToken(s As String, ByRef iNewP As Integer, ByRef sMise2 As String) As String

        On Error GoTo L1
        Dim Ch As String, tempCh As String
        Dim strLen As Integer, iPosi As Integer
        Dim sSection As String, bYinHao As Boolean
        ' An empty string returns "" without moving iNewP.
        If s = "" Then fs_getToken = "" : Exit Function
        iPosi = iNewP
        strLen = Len(s)

        Dim bContinue As Boolean
        bContinue = False
        Ch = ""
        tempCh = ""
        bYinHao = False

        While Not bContinue And (iPosi <= strLen)
            tempCh = Ch
            Ch = Mid(s, iPosi, 1)
            ' Each double quote flips bYinHao, so a doubled quote inside a literal flips it twice
            ' and leaves the state unchanged.
            If Ch = """" Then
                bYinHao = Not bYinHao
            End If

            iPosi = iPosi + 1

            If InStr(Mise, Ch) > 0 Then
                If Ch = "-" Then
                    If tempCh = "[" Then
                    Else
                        If Not bYinHao Then bContinue = True
                    End If
                Else
                    If Not bYinHao Then bContinue = True
                End If
            End If

        End While

        ' The token ends just before the character that stopped the scan. That character goes to
        ' sMise2, or "" when no separator stopped the scan and the token runs to the end.
        sSection = Mid(s, iNewP, If(bContinue, iPosi - iNewP - 1, iPosi - iNewP))
        If Not bContinue Then
            sMise2 = ""
        Else
            sMise2 = Mid(s, iPosi - 1, 1)
        End If

        iNewP = iPosi

        fs_getToken = sSection
L0:
        Exit Function

L1:
        Resume L0

    End Function


    ''' <summary>
    ''' Handles one token of spec. Empty tokens, quoted text and tokens already in braces are left
    ''' alone. Otherwise the sheet comes from a "Sheet!" prefix or SheetIndex, a defined name in
    ''' dNames becomes its A1 address, and areaBound decides whether the text is a range. A range is
    ''' recorded once per sheet and braced text, as a pa node under PasNode and a pc node under
    ''' rcNode sharing the same i, and spec is rewritten with it in braces.
    ''' </summary>
    Private Sub fs_setSpec(ByVal dNames As Hashtable, ByRef spec As String, ByVal mise1 As String, ByVal mise2 As String, ByVal sToken As String, ByVal PasNode As XmlElement,
                           ByVal rcNode As XmlElement, ByVal SheetIndex As Integer, ByVal r As Integer, ByVal c As Integer, ByRef iNewP As Integer, ByRef errMsg As String,
                           Optional ByVal displaceR As Integer = 0, Optional ByVal displaceC As Integer = 0, Optional ByVal isValidate As Boolean = False)
        Dim areaDataBound As tArea, areaExistBound As tArea, b As Boolean
        Dim cp As Integer, cp2 As Integer, rp As Integer, rp2 As Integer, pasNodeChild As XmlElement, usedSheetNode As XmlElement
        Dim Pasi As Integer
        Dim thisRng As Excel.Range, fullAddress As String, tokenNew As String
        Dim thisSheet As Excel.Worksheet = Nothing
        Dim sheetName As String
        areaDataBound = New tArea() : areaExistBound = New tArea()
        On Error GoTo L2
        Dim sOri As String, tokenOri As String

        ' sOri keeps the raw, untrimmed token with both separators so Replace can find the exact
        ' original text in spec.
        sOri = mise1 & sToken & mise2
        sToken = Trim(sToken)

        If sToken = "" Then
            Exit Sub
        ElseIf Left(sToken, 1) = """" AndAlso Right(sToken, 1) = """" Then 'sToken是 "xx" 格式,代表固定文字
            Exit Sub
        ElseIf Left(sToken, 1) = "{" AndAlso Right(sToken, 1) = "}" Then
            Exit Sub
        End If
        If spec.ToUpper.Contains("SUMIFS") AndAlso Left(sToken, 1) = "{" Then     '为了不判断这个人的权限和其他人所看到的不一样
            Exit Sub
        End If
        ' moXML is set to PasNode's document so the nodes created below can be appended to PasNode
        ' and rcNode.
        moXML = PasNode.OwnerDocument
        If InStr(sToken, "!") > 0 Then
            sheetName = Left(sToken, InStr(sToken, "!") - 1)
            If sheetName.StartsWith("'") AndAlso sheetName.EndsWith("'") Then
                sheetName = sheetName.Substring(1, sheetName.Length - 2)
            End If
            thisSheet = m_oXl.ActiveWorkbook.Worksheets(sheetName)
            Pasi = thisSheet.Index
        Else
            Pasi = SheetIndex
            thisSheet = m_oXl.ActiveWorkbook.Worksheets(Pasi)
        End If
        ' With no "!" InStr is 0 and Mid starts at 1, keeping the whole token.
        tokenNew = Mid(sToken, InStr(sToken, "!") + 1)
        b = False
        If dNames.ContainsKey(tokenNew) Then
            thisRng = thisSheet.Range(tokenNew)
            If thisRng Is Nothing Then
                Err.Raise(-2147221404, , r & "行" & c & "列的公式 " & spec & " 有错误：定义" & tokenNew & " 不存在。")
            Else
                ' Address(, , 1) asks for A1 reference style, so the name is replaced by the
                ' range's absolute A1 address.
                tokenNew = thisSheet.Range(tokenNew).Address(, , 1)
            End If
        End If

        Dim iB As Integer = 0
        ' A whole-column relative R1C1 range is limited to the used rows, with row offsets counted
        ' from row r. Example with r 5 and 100 used rows: "C[-1]:C" becomes "R[-4]C[-1]:R[95]C".
        If System.Text.RegularExpressions.Regex.IsMatch(tokenNew, "^C(\[(-)?\d+\])?\:C(\[(-)?\d+\])?$") Then
            '看看表有多少行了
            iB = thisSheet.UsedRange.Rows.Count
            tokenNew = "R[" & 1 - r & "]" & tokenNew.Split(":")(0) & ":R[" & (iB - r) & "]" & tokenNew.Split(":")(1)
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(tokenNew, "^C\d+:C\d+$") Then
            iB = thisSheet.UsedRange.Rows.Count
            tokenNew = "R1" & tokenNew.Split(":")(0) & ":R" & iB & tokenNew.Split(":")(1)
        End If


        ' Only when areaBound returns True is the token treated as a range; otherwise spec keeps
        ' it unchanged.
        If areaBound(tokenNew, r, c, areaExistBound, areaDataBound, errMsg, displaceR, displaceC) Then

            b = True
            rp = areaExistBound.r
            ' rp2 and cp2 take the larger bound, so the pc node spans at least the existing area.
            rp2 = IIf(areaExistBound.r < areaDataBound.r, areaDataBound.r, areaExistBound.r)
            cp = areaExistBound.c
            cp2 = IIf(areaExistBound.c < areaDataBound.c, areaDataBound.c, areaExistBound.c)
            fullAddress = "{" & tokenNew & "}"
            ' The same braced address on the same sheet is recorded once; a repeat only rewrites
            ' spec.
            usedSheetNode = PasNode.SelectSingleNode("pa[@sh='" & Pasi & "' and ./text()='" & fullAddress & "']")
            If usedSheetNode Is Nothing Then
                ' The new index is one more than PasNode's current child count, so the first
                ' recorded range gets 1.
                tokenOri = PasNode.ChildNodes.Count + 1

                pasNodeChild = moXML.CreateElement("pa")
                PasNode.AppendChild(pasNodeChild)
                With pasNodeChild
                    .SetAttribute("sh", Pasi)
                    .SetAttribute("r1", areaExistBound.rtext)
                    .SetAttribute("c1", areaExistBound.ctext)
                    .SetAttribute("r2", areaDataBound.rtext)
                    .SetAttribute("c2", areaDataBound.ctext)
                    .SetAttribute("i", tokenOri)
                    .InnerText = fullAddress
                End With

                pasNodeChild = moXML.CreateElement("pc")
                rcNode.AppendChild(pasNodeChild)
                With pasNodeChild
                    .SetAttribute("sh", Pasi)
                    .SetAttribute("r1", rp)
                    .SetAttribute("c1", cp)
                    .SetAttribute("r2", rp2)
                    .SetAttribute("c2", cp2)
                    .SetAttribute("i", tokenOri)
                End With
            End If
            ' Example: spec "A1+B2", token "A1", separators "" and "+": sOri "A1+" becomes
            ' "{A1}+", spec becomes "{A1}+B2" and iNewP moves from 4 to 6, the "B" of the next
            ' token.
            fullAddress = mise1 & fullAddress & mise2
            tokenOri = spec
            spec = Replace(spec, sOri, fullAddress)
            iNewP = iNewP + Len(fullAddress) - Len(sOri)
        End If

L1:
        pasNodeChild = Nothing : usedSheetNode = Nothing : thisSheet = Nothing
        Exit Sub
L2:
        ' Errors append the sheet index, cell and spec to errMsg and resume at L1, which releases
        ' references; spec keeps any rewriting done before the error.
        errMsg = errMsg & " Sheet" & SheetIndex & " " & r & "行" & c & "列公式错误：" & spec & Err.Description & vbCrLf
        Resume L1

    End Sub
#End Region

End Module
