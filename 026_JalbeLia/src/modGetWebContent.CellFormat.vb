' Turns an Excel cell's border lines and number format into entries under shared XML nodes, so
' that identical styles are stored once and cells refer to them by id. f_getCellBorder and
' f_getCellFormat both search the given parent node for a child with a matching key attribute.
' They reuse that child's id, or else append a new child created from the module-level moXML
' document, so the parent nodes must belong to that document. f_checkBorderMerge lets a caller
' swap in a no-line border when any cell along a merged block's edge lacks that line. Number
' formats are normalized (locale tags, trailing ";@", era codes) before matching, with
' f_replaceEraOutsideBrackets doing the last era step.
Imports System.Xml
Imports ESCore
Imports Excel = Microsoft.Office.Interop.Excel
Partial Module modGetWebContent


    '-----------------------------------------------------------------------------
    ' 函数: f_checkBorderMerge
    ' 含义: 若被判定位不需要画边框线的单元格为合并单元格的一部分,则可以判定为不需要画
    ' 参数:
    '       rng As Excel.Range      -需要探测的边框线所在的单元格
    '       line As Excel.Border    -边框线
    '       pos As ESDBWriter.CESBordersIndex   -探测的边框位置
    ' 返回:
    '       Excel.Border            -如果对应的边上有无线的边框,则返回该边框,否则返回line
    '-----------------------------------------------------------------------------    
    Private Function f_checkBorderMerge(ByVal rng As Excel.Range, ByVal line As Excel.Border, _
                                        ByVal pos As CESBordersIndex) As Excel.Border
        Dim currLine As Excel.Border
        Dim rowMax As Integer
        Dim colMax As Integer
        Dim rowIdx As Integer
        Dim colIdx As Integer
        
        ' The sizes come from the merge area, but cells are addressed relative to rng through
        ' rng.Cells, so the walk covers the merged block exactly only when rng is its top-left
        ' cell; for an unmerged cell both counts are 1 and only rng itself is checked.
        rowMax = rng.MergeArea.Rows.Count
        colMax = rng.MergeArea.Columns.Count
        
        If pos = CESBordersIndex.CESEdgeTop Then
            '上边界
            For colIdx = 1 To colMax
                ' Each edge walks the cells along that side and returns the first border whose
                ' style is none, so a single gap anywhere on a merged edge makes the whole edge
                ' count as undrawn.
                currLine = rng.Cells(1, colIdx).Borders(pos)
                If CInt(currLine.LineStyle) = Excel.XlLineStyle.xlLineStyleNone Then
                    Return currLine
                End If
            Next
        End If
        
        If pos = CESBordersIndex.CESEdgeBottom Then
            '下边界
            For colIdx = 1 To colMax
                ' The bottom edge reads the last row (rowMax) of the block, just as the right edge
                ' reads the last column (colMax).
                currLine = rng.Cells(rowMax, colIdx).Borders(pos)
                If CInt(currLine.LineStyle) = Excel.XlLineStyle.xlLineStyleNone Then
                    Return currLine
                End If
            Next
        End If

        If pos = CESBordersIndex.CESEdgeLeft Then
            '左边界
            For rowIdx = 1 To rowMax
                currLine = rng.Cells(rowIdx, 1).Borders(pos)
                If CInt(currLine.LineStyle) = Excel.XlLineStyle.xlLineStyleNone Then
                    Return currLine
                End If
            Next
        End If
 
        If pos = CESBordersIndex.CESEdgeRight Then
            '右边界
            For rowIdx = 1 To rowMax
                currLine = rng.Cells(rowIdx, colMax).Borders(pos)
                If CInt(currLine.LineStyle) = Excel.XlLineStyle.xlLineStyleNone Then
                    Return currLine
                End If
            Next
        End If

        '函数返回已有边线
        Return line
    End Function
    
    
    
    
    
    ' 函数: f_getCellBorder
    ' 含义: 取得边框线的id编号,若边框节点中没有相同的边框线则新建
    ' 参数:
    '       line As Excel.Border            -边框线
    '       oBordersNode As XmlElement      -边框节点
    '       errMsg As String                -错误信息
    ' 返回:
    '       string           -返回该线的id编号,"0"表明在指定边不画线
    '-----------------------------------------------------------------------------
    Private Function f_getCellBorder(ByVal line As Excel.Border, _
                                     ByRef oBordersNode As XmlElement, _
                                     Optional ByRef errMsg As String = "") As String
        Dim borderId As String
        Dim lineStyle As String
        Dim lineColor As String
        Dim lineWeight As Integer
        Dim lineRGB As Integer
        Dim flag As String
        Dim oLineNode As XmlElement
        
        '默认的边框

        flag = ""
        lineWeight = CESBorderWeight.CESThin
        lineStyle = CESLineStyle.CESContinuous
        On Error GoTo errProc
        ' "0" is returned whenever no line is drawn: a DBNull LineStyle (the range mixes styles)
        ' or xlLineStyleNone skips the whole block below.
        borderId = "0"

        '不一样的格式或无边线时不画线
        If Not IsDBNull(line.LineStyle) AndAlso CInt(line.LineStyle) <> Excel.XlLineStyle.xlLineStyleNone Then

            With line
                lineStyle = .LineStyle
                lineWeight = .Weight
                lineColor = getHTMLColor(line.Color)
                lineRGB = line.Color

                ' Black is blanked so that it shares a key with the other colorless cases and its
                ' node gets no color attributes.
                If lineColor = "#000000" Then lineColor = ""
            End With

            '分类添加边框
            '构建标识属性
            flag = flag & lineStyle & "_"
            ' Example key: style 1, weight 2, color "#FF0000" gives "1_2_#FF0000_", while the same
            ' line in black gives "1_2__".
            flag = flag & lineWeight & "_"
            flag = flag & lineColor & "_"


            If flag <> New String("_"c, 3) Then
                ' A border with the same key is reused, so cells with identical lines share one
                ' id.
                oLineNode = oBordersNode.SelectSingleNode("border[@att='" & flag & "']")

                If oLineNode Is Nothing Then
                    ' The new id is the child count plus one, so ids run 1, 2, 3… while
                    ' oBordersNode holds only children added here, and "0" stays free to mean no
                    ' line.
                    borderId = oBordersNode.ChildNodes.Count + 1
                    ' The element comes from moXML; AppendChild throws if oBordersNode belongs to
                    ' a different XmlDocument, and that error lands in errProc.
                    oLineNode = moXML.CreateElement("border")
                    oBordersNode.AppendChild(oLineNode)

                    With oLineNode
                        .SetAttribute("id", borderId)
                        .SetAttribute("style", lineStyle)
                        .SetAttribute("weight", lineWeight)
                        If lineColor <> "" Then
                            .SetAttribute("color", lineColor)
                            .SetAttribute("color_RGB", lineRGB)
                        End If

                        .SetAttribute("att", flag)
                    End With
                Else
                    borderId = oLineNode.GetAttribute("id")
                End If
            End If
        End If

        f_getCellBorder = borderId
        oLineNode = Nothing
        Exit Function
    
errProc:
        ' Messages are appended on new lines so repeated failures accumulate; the function exits
        ' before assigning a result, so the caller gets Nothing rather than "0".
        errMsg = errMsg & vbCrLf & "get border error. "
        Exit Function
    End Function
    
    
    
   
    
    '-----------------------------------------------------------------------------
    ' 函数: f_getCellFormat
    ' 含义: 取得单元格的数字格式,并写入数字格式节点
    ' 参数:
    '       c As Range          -需要探测的数字格式的单元格
    '       stsNode As XMLNode  -数字格式节点
    '       fldId As Integer    -字段编号
    '       oFormatConditon As Object   -条件格式,不为空时取其数字格式
    ' 返回:
    '       Boolean             -False
    '-----------------------------------------------------------------------------
    Private Function f_getCellFormat(ByVal c As Excel.Range, ByRef stsNode As XmlElement, ByVal fldId As Integer, Optional ByVal oFormatConditon As Object = Nothing) As Boolean
        Dim dcn As Integer   '逗号数
        Dim dpn As Integer   '小数位数
        Dim sf As Integer    '格式类型 1-数字或货币, 2-百分比, 3-日期或时间, 0-其他
        Dim dp As Integer, dc As Integer
        Dim stNode As XmlElement
        Dim ns As String, cpos As Integer
        Dim strMark As String
        Dim nf As String
        Dim nfl As String

        '初始化标志
        nf = ""
        nfl = ""
        dcn = 0
        dpn = 0
        ns = ""
        strMark = ""

        On Error GoTo errorProc

        ' With a conditional format, both nf and nfl come from its NumberFormat, so no local
        ' variant is used in that case.
        If oFormatConditon Is Nothing Then
            nf = c.NumberFormat
            nfl = c.NumberFormatLocal
        Else
            nf = oFormatConditon.NumberFormat
            nfl = oFormatConditon.NumberFormat
        End If

        '常规格式不写入
        If InStr("General,G/通用格式", nf) > 0 Then
            ' InStr looks for nf inside the literal list, so "General" or the Chinese general name
            ' writes nothing; the result is never set to True, so callers see False on every path.
            f_getCellFormat = False
            Exit Function
        End If
        
        '去掉本地语言格式
        dp = InStr(nf, "[$-")
        ' Example: "[$-804]yyyy" becomes "yyyy"; the same text is also cut from nfl so the pair
        ' still matches for dedup.
        If dp > 0 Then
            dc = InStr(dp, nf, "]")
            ns = Mid(nf, dp, dc - dp + 1)
            nf = Replace(nf, ns, "")
            nfl = Replace(nfl, ns, "")
        End If
        
        '删除;@
        If Len(nf) > 2 Then
            ' A trailing ";@" (the text section) is dropped from both strings.
            If Right(nf, 2) = ";@" Then
                nf = Left(nf, Len(nf) - 2)
            End If

        End If
        If Len(nfl) > 2 Then
            If Right(nfl, 2) = ";@" Then
                nfl = Left(nfl, Len(nfl) - 2)
            End If

        End If

        
        'Replace 此处存在的问题，mm,m在日期时间格式时希望转化为M，
        'g与生辰字相关，需要本地支持
        dp = Len("")

        If dp > 0 Then
            If Len(nf) > dp Then
                If Right(nf, dp) = "" Then
                    nf = Left(nf, Len(nf) - dp)
                End If

            End If

            If Len(nfl) > dp Then
                If Right(nfl, dp) = "" Then
                    nfl = Left(nfl, Len(nfl) - dp)
                End If

            End If
        End If

        ' The order matters: "ggge" must go before "gge", or "ggge" would turn into "gyyyy"; a
        ' lone "e" is then replaced only outside brackets, so tags such as "[Red]" survive.
        nf = Replace(nf, "ggge", "yyyy")    '年月日
        nf = Replace(nf, "gge", "yyyy")     '年月
        nf = f_replaceEraOutsideBrackets(nf)       '年
                
        ' Formats are deduplicated on the pair nf and nfl; on a match only the field is added to
        ' the comma list, e.g. "3" becomes "3,7".
        stNode = stsNode.SelectSingleNode("st[@nf=" & xpathLiteral(nf) & " and @nfl=" & xpathLiteral(nfl) & "]")
        If stNode IsNot Nothing Then
            stNode.SetAttribute("flds", stNode.GetAttribute("flds") & "," & fldId)
            Exit Function
        End If

        '新建一个
        stNode = moXML.CreateElement("st")
        stsNode.AppendChild(stNode)
        ' The id is set after the append and equals the new child count, so ids are 1-based and
        ' follow creation order.
        stNode.SetAttribute("id", stsNode.ChildNodes.Count)

        If Right(nf, 1) = "%" Then
            '百分比
            sf = 2
            dpn = 0
            ' Decimals are counted in nfl as the run of "0" characters that starts right after the
            ' position where "." sits in nf, which assumes the dot is at the same index in both;
            ' for "0.00%" cpos is 2, positions 3 and 4 are "0", and "%" stops the count at 2.
            cpos = InStr(nf, ".")

            If (cpos = 0) Or (cpos = Len(nfl)) Then
            Else

                '设置小数位
                For dp = cpos + 1 To Len(nfl)
                    If Mid(nfl, dp, 1) = "0" Then
                        dpn = dpn + 1
                    Else
                        Exit For
                    End If
                Next

            End If

        ElseIf InStr(nf, "0") > 0 Or InStr(nf, "#") > 0 Then

            '货币，数字，科学记数法
            sf = 1

            If Left(nf, 1) = "$" Then
                ' When nf starts with "$", the first character of the local format is kept as the
                ' currency symbol.
                strMark = Left(nfl, 1)
            Else
                strMark = ""
            End If

            dpn = 0
            cpos = InStr(nf, ".")

            If (cpos = 0) Or (cpos = Len(nfl)) Then
            Else
                '设置小数位
                For dp = cpos + 1 To Len(nfl)
                    If Mid(nfl, dp, 1) = "0" Then
                        dpn = dpn + 1
                    Else
                        Exit For
                    End If
                Next
            End If

            '是否有千分位
            If InStr(nf, ",") > 0 Then
                ' Any comma counts as a thousands separator; "#,##0.00" yields c=1 and d=2.
                dcn = 1
            Else
                dcn = 0
            End If
        Else

            '日期
            sf = 3
            '先找出是否能通过格式匹配
            ns = ""

            ' Dates and times are matched exactly against fixed patterns, some of which splice
            ' resource text in as quoted literals; a format that matches none keeps t=0 and gets
            ' no s attribute.
            Select Case nf
                Case "[DBNum1]yyyy""" & ResourceExternal.LoadResString("R600") & """m""" & ResourceExternal.LoadResString("R601") & """d""" & ResourceExternal.LoadResString("R602") & """"
                    ns = "d1"
                Case "[DBNum1]yyyy""" & ResourceExternal.LoadResString("R600") & """m""" & ResourceExternal.LoadResString("R601") & """"
                    ns = "d2"
                Case "[DBNum1]m""" & ResourceExternal.LoadResString("R601") & """d""" & ResourceExternal.LoadResString("R602") & """"
                    ns = "d3"
                Case "m""" & ResourceExternal.LoadResString("R601") & """d""" & ResourceExternal.LoadResString("R602") & """yyyy""" & ResourceExternal.LoadResString("R600") & """"
                    ns = "d4"
                Case "yyyy""" & ResourceExternal.LoadResString("R600") & """m""" & ResourceExternal.LoadResString("R601") & """"
                    ns = "d5"
                Case "m""" & ResourceExternal.LoadResString("R601") & """d""" & ResourceExternal.LoadResString("R602") & """"
                    ns = "d6"
                Case "aaaa"
                    ns = "d7"
                Case "aaa"
                    ns = "d8"
                Case "m/d/yyyy"
                    ns = "d9"
                Case "yyyy/m/d h:mm AM/PM"
                    ns = "d10"
                Case "m/d/yyyy h:mm"
                    ns = "d11"

                Case "yy/m/d"
                    ns = "d12"
                Case "m/d"
                    ns = "d13"
                Case "m/d/yy"
                    ns = "d14"
                Case "mm/dd/yy"
                    ns = "d15"
                Case "d-mmm"
                    ns = "d16"
                Case "d-mmm-yy"
                    ns = "d17"
                Case "dd/mmm/yy"
                    ns = "d18"
                Case "mmm-yy"
                    ns = "d19"
                Case "mmmmm/yy"
                    ns = "d20"
                Case "mmmmm"
                    ns = "d21"
                Case "mmmmm/yy"
                    ns = "d22"
                Case "yyyy/m/d h:mm"
                    ns = "d23"

                Case "h:mm"
                    ns = "t1"
                Case "h:mm AM/PM"
                    ns = "t2"
                Case "h:mm:ss"
                    ns = "t3"
                Case "h:mm:ss AM/PM"
                    ns = "t4"

                Case "h""" & ResourceExternal.LoadResString("R603") & """mm""" & ResourceExternal.LoadResString("R711") & """"
                    ns = "t5"
                Case "h""" & ResourceExternal.LoadResString("R603") & """mm""" & ResourceExternal.LoadResString("R711") & """ss""" & ResourceExternal.LoadResString("R712") & """"
                    ns = "t6"
                Case ResourceExternal.LoadResString("R713") & "h""" & ResourceExternal.LoadResString("R603") & """mm""" & ResourceExternal.LoadResString("R711") & """"
                    ns = "t7"
                Case ResourceExternal.LoadResString("R713") & "h""" & ResourceExternal.LoadResString("R603") & """mm""" & ResourceExternal.LoadResString("R711") & """ss""" & ResourceExternal.LoadResString("R712") & """"
                    ns = "t8"

                Case "[DBNum1]h""" & ResourceExternal.LoadResString("R603") & """mm""" & ResourceExternal.LoadResString("R711") & """"
                    ns = "t9"
                Case "[DBNum1]" & ResourceExternal.LoadResString("R713") & "h""" & ResourceExternal.LoadResString("R603") & """mm""" & ResourceExternal.LoadResString("R711") & """"
                    ns = "t10"

                Case Else
                    sf = 0
            End Select
            If Left(ns, 1) = "d" Then
                ' For date codes only, "m" is upper-cased in nfl before the first "h" (found
                ' case-insensitively), so minutes stay lowercase: "yyyy/m/d h:mm" becomes
                ' "yyyy/M/d h:mm".
                cpos = InStr(1, nfl, "h", CompareMethod.Text)
                If cpos > 0 Then
                    nfl = Replace(Left(nfl, cpos - 1), "m", "M") & Mid(nfl, cpos)
                Else
                    nfl = Replace(nfl, "m", "M")
                End If
            End If
        End If

        '------------------------------------------
        '建立XML
        With stNode

            .SetAttribute("nf", nf) '2007及以上的格式
            .SetAttribute("nfl", nfl)

            .SetAttribute("t", sf)
            .SetAttribute("flds", fldId)

            ' d and c are written only when positive, so readers must treat a missing attribute as
            ' zero.
            If dpn > 0 Then
                .SetAttribute("d", dpn)
            End If

            If dcn > 0 Then
                .SetAttribute("c", dcn)
            End If

            If strMark <> "" Then .SetAttribute("m", strMark)

            If ns <> "" Then .SetAttribute("s", ns)
        End With

        Exit Function

errorProc:  '输出错误
        ' Resume Next keeps cleanup from raising again, e.g. when stNode is still Nothing; a
        ' half-built st is removed and the error is not reported.
        On Error Resume Next
        stsNode.RemoveChild(stNode)
        Exit Function

    End Function


    ''' <summary>Replaces the era code "e" with "yyyy", leaving bracketed sections such as color tags untouched.</summary>
    Private Function f_replaceEraOutsideBrackets(ByVal fmt As String) As String
        Dim sb As New System.Text.StringBuilder()
        ' depth tracks bracket nesting; "]" only lowers it when it is positive, so a stray "]"
        ' leaves depth at 0 and replacement goes on.
        Dim depth As Integer = 0
        For Each ch As Char In fmt
            If ch = "["c Then
                depth += 1
            ElseIf ch = "]"c AndAlso depth > 0 Then
                depth -= 1
            End If
            ' In "[Red]e" the "e" of "Red" is at depth 1 and kept, while the last "e" is at depth
            ' 0, giving "[Red]yyyy".
            If ch = "e"c AndAlso depth = 0 Then sb.Append("yyyy") Else sb.Append(ch)
        Next
        Return sb.ToString()
    End Function
End Module
