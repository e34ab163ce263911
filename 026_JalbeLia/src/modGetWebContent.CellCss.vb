' Turns the formatting of an Excel cell into entries of an XML stylesheet held under cssNode,
' reusing any entry that already matches. f_getCellCss reads the fill, alignment, indent, wrap and
' shrink settings itself, and gets a border id string from f_getCellBorders and a font id from
' f_getCellFonts. It joins all of these into a key and finds or creates an "xl" element for that
' key. The "fonts" and "borders" containers are created in cssNode before any "xl" element, so
' they count toward the "xl" ids. With useBy = 1 a FormatCondition is laid over the cell's own
' fill, borders and font, and all new elements are created through the shared moXML document.
Imports JalbeLia.IxsaZo.Word
Partial Module modGetWebContent

    ''' <summary>
    ''' Sets cssXlId to the id of the "xl" element matching the cell's style and may add fldId to
    ''' that element's "flds" list. cssXlId keeps the caller's value when every style part is empty
    ''' or when an error occurs. Errors are added to errMsg instead of being raised.
    ''' </summary>
    Private Sub f_getCellCss(ByRef c As Microsoft.Office.Interop.Excel.Range, ByRef cssXlId As String, ByRef cssNode As Xml.XmlElement, ByRef errMsg As String _
                      , Optional ByVal fldId As Integer = 0 _
                      , Optional ByRef useBy As Integer = 0 _
                      , Optional ByRef fmtCondition As Microsoft.Office.Interop.Excel.FormatCondition = Nothing)
        Dim ss As String = ""
        Dim aw As String = ""
        Dim fontid As String = ""
        Dim hAlign As String
        Dim vAlign As String
        Dim textDirection As String = ""
        Dim indent As Integer = 0
        Dim shinkToFit As Boolean
        Dim cellStyle As String = ""
        Dim xlNode As Xml.XmlElement
        Dim fontsNode As Xml.XmlElement
        Dim borderNode As Xml.XmlElement
        Dim crN As Integer
        Dim i As Integer
        Dim strFlds As String
        Dim cellBgColor As Integer
        ' From here on, an error not covered by a Resume Next section goes to L1, which records it
        ' and leaves the Sub without touching cssXlId.
        On Error GoTo L1

        ' Both containers are looked up or created on every call, so the first call on an empty
        ' cssNode adds them as its first two children.
        fontsNode = cssNode.SelectSingleNode("fonts")
        If fontsNode Is Nothing Then
            fontsNode = moXML.CreateElement("fonts")
            cssNode.AppendChild(fontsNode)
        End If
        borderNode = cssNode.SelectSingleNode("borders")
        If borderNode Is Nothing Then
            borderNode = moXML.CreateElement("borders")
            cssNode.AppendChild(borderNode)
        End If

        ' For a cell in a hidden row or column this branch is empty, so ss stays "" and no fill is
        ' written.
        If c.EntireRow.Hidden.Equals(True) OrElse c.EntireColumn.Hidden.Equals(True) Then
        Else
            ' A fill that has a pattern gives its colour as an HTML colour, and the raw integer is
            ' kept in cellBgColor for the color_RGB attribute.
            If Not CInt(c.Interior.Pattern) = Microsoft.Office.Interop.Excel.XlPattern.xlPatternNone Then
                ss = getHTMLColor(CInt(c.Interior.Color))
                cellBgColor = CInt(c.Interior.Color)
                ' When the pattern is not 1, a suffix of pattern colour and pattern number is
                ' appended, giving a value shaped like "<fill>[<patternColour>:<pattern>]".
                If Not CInt(c.Interior.Pattern) = 1 Then
                    ss = ss & String.Format("[{0}:{1}]", getHTMLColor(CInt(c.Interior.PatternColor)) _
                                    , CInt(c.Interior.Pattern))
                End If
            End If
            'rendred gradient
            'vertical:ColorStops[1.8,13160660,13160660].Degree = 270
            'horizontal:ColorStops(0.1)(2)  .Degree = 90
            'There is none Shared Color, all in ColorStops
            Dim cgH As String
            ' In the gradient block, errors are skipped instead of going to L1. A failing
            ' property leaves its variable as it was.
            On Error Resume Next
            ' A gradient replaces ss completely, since the gradient colours live only in its
            ' ColorStops.
            If Not c.Interior.Gradient Is Nothing Then

                If TypeOf c.Interior.Gradient Is Microsoft.Office.Interop.Excel.LinearGradient Then
                    Dim oLineG As Microsoft.Office.Interop.Excel.LinearGradient = c.Interior.Gradient
                    cgH = getHTMLColor(CInt(oLineG.ColorStops(1).Color)) & "," & getHTMLColor(CInt(oLineG.ColorStops(2).Color))
                    If oLineG.ColorStops.Count = 3 Then
                        cgH = cgH & "," & getHTMLColor(CInt(oLineG.ColorStops(3).Color))
                    End If
                    ' Two or three stops and the angle give a value such as
                    ' "[#FFFFFF,#000000:90]".
                    ss = String.Format("[{0}:{1}]", cgH, oLineG.Degree)
                End If

                'rectangular:
                If TypeOf c.Interior.Gradient Is Microsoft.Office.Interop.Excel.RectangularGradient Then
                    Dim oRecG As Microsoft.Office.Interop.Excel.RectangularGradient = c.Interior.Gradient
                    ' Only the first two stops are used, followed by the four rectangle edges in
                    ' top, right, bottom, left order.
                    ss = String.Format("[{0},{1}:{2},{3},{4},{5}]", getHTMLColor(CInt(oRecG.ColorStops(1).Color)) _
                                    , getHTMLColor(CInt(oRecG.ColorStops(2).Color)) _
                                    , oRecG.RectangleTop _
                                    , oRecG.RectangleRight _
                                    , oRecG.RectangleBottom _
                                    , oRecG.RectangleLeft _
                                    )
                End If
            End If
            On Error GoTo L1

            ' With a condition, its fill replaces whatever was worked out above. When its Pattern
            ' is DBNull, ColorIndex decides whether the condition has a fill at all.
            If useBy = 1 Then
                If Not IsDBNull(fmtCondition.Interior.Pattern) Then
                    If CInt(fmtCondition.Interior.Pattern) = Microsoft.Office.Interop.Excel.XlPattern.xlPatternNone Then
                        ss = ""
                    Else
                        ss = getHTMLColor(CInt(fmtCondition.Interior.Color))
                    End If
                Else
                    If IsDBNull(fmtCondition.Interior.ColorIndex) Then
                        ss = ""
                    Else
                        ss = getHTMLColor(CInt(fmtCondition.Interior.Color))
                    End If
                End If
            End If
        End If

        If c.EntireRow.Hidden.Equals(True) OrElse c.EntireColumn.Hidden.Equals(True) Then
        Else
            If useBy = 0 Then
                ' aw is the space-separated list of border ids for the merge area, or "" when
                ' there is no border. A useBy value other than 0 or 1 leaves aw empty.
                aw = f_getCellBorders(c.MergeArea.Borders, borderNode, "", 0, Nothing)
            ElseIf useBy = 1 Then
                aw = f_getCellBorders(c.MergeArea.Borders, borderNode, errMsg, useBy, fmtCondition.Borders)
            End If
        End If

        If useBy = 0 Then
            ' Errors while picking a font are skipped, so a failed lookup leaves oFont as Nothing
            ' and the cell font is used.
            On Error Resume Next
            Dim oFont = Nothing
            ' A DBNull Font.Size means the characters have mixed sizes. In that case the font of
            ' the middle character stands for the whole cell. With 5 characters i is 5 \ 2 = 2,
            ' and with 1 character i is 0, which is raised to 1.
            If IsDBNull(c.Font.Size) Then
                'For Mixed Value
                If c.Characters.Count > 0 Then
                    i = c.Characters.Count \ 2
                    If i < 1 Then
                        i = 1
                    End If
                    oFont = c.Characters(i, 1).Font
                End If
            End If
            If oFont Is Nothing Then
                oFont = c.Font
            End If
            fontid = f_getCellFonts(oFont, fontsNode, errMsg, 0, Nothing, c)
            On Error GoTo L1
        ElseIf useBy = 1 Then
            ' With a condition, the cell font is passed together with the condition font, which
            ' f_getCellFonts lays over it.
            fontid = f_getCellFonts(c.Font, fontsNode, errMsg, useBy, fmtCondition.Font, c)
        End If


        '"xlLeft    xlRight   xlTop     xlBottom  xlCenter"      
        'can't horiAlign and vertAlign:justified, distributed
        Select Case CType(c.HorizontalAlignment, Microsoft.Office.Interop.Excel.Constants)
            ' Only left, center and right are kept. General, justify, distributed and any other
            ' value give "", which is treated below as general alignment.
            Case Microsoft.Office.Interop.Excel.Constants.xlLeft
                hAlign = "left"
            Case Microsoft.Office.Interop.Excel.Constants.xlCenter
                hAlign = "center"
            Case Microsoft.Office.Interop.Excel.Constants.xlRight
                hAlign = "right"
            Case Else
                hAlign = ""
        End Select

        ' General alignment stores the indent as a negative number and right alignment as a
        ' positive one. For example, IndentLevel 2 gives -2 under general and 2 under right. Left
        ' and center keep 0.
        If hAlign = "" Then
            indent = -1 * CInt(c.IndentLevel)
        ElseIf hAlign = "right" Then
            indent = CInt(c.IndentLevel)
        End If

        'css no shrink, shrink to fit is in excel amp html export option
        If Not CBool(c.ShrinkToFit) = True OrElse CBool(c.WrapText) Then
            ' Shrink is recorded only when ShrinkToFit is on and WrapText is off. crN is then
            ' turned into the Boolean shinkToFit.
            crN = 0
        Else
            crN = 1
        End If
        shinkToFit = crN

        ' Any value other than top, center or bottom is treated as center.
        Select Case CType(c.VerticalAlignment, Microsoft.Office.Interop.Excel.Constants)
            Case Microsoft.Office.Interop.Excel.Constants.xlTop
                vAlign = "top"
            Case Microsoft.Office.Interop.Excel.Constants.xlCenter
                vAlign = "center"
            Case Microsoft.Office.Interop.Excel.Constants.xlBottom
                vAlign = "bottom"
            Case Else
                vAlign = "center"
        End Select
        ' Center is the default, so it is written as empty to keep the key short.
        If vAlign = "center" Then
            vAlign = ""
        End If

        ' The align value has four comma-separated fields: horizontal, vertical, "1" for
        ' xlVertical, and the orientation number when it is not xlHorizontal. For example, left,
        ' top, 45 degrees gives "left,top,,45". An xlVertical cell fills both the third and fourth
        ' fields.
        hAlign = hAlign & "," & vAlign
        hAlign = hAlign & ","
        If CInt(c.Orientation) = Microsoft.Office.Interop.Excel.XlOrientation.xlVertical Then
            hAlign = hAlign & "1"
        End If
        hAlign = hAlign & ","
        If IsNumeric(c.Orientation) Then
            If CInt(c.Orientation) <> Microsoft.Office.Interop.Excel.XlOrientation.xlHorizontal Then
                hAlign = hAlign & CInt(c.Orientation).ToString
            End If
        End If
        'clear if direction=""
        If hAlign = ",,," Then
            ' Four empty fields join to ",,,", which is cleared so that the key part and the align
            ' attribute stay empty.
            hAlign = ""
        End If

        'css no textoverflow, text overflow is in excel amp html export option
        If CBool(c.WrapText) Then
            ' Wrapped text is marked with "1" and later stored in the xl "aw" attribute.
            textDirection = "1"
        End If


        ' The key is seven parts, each followed by "_". For example, a red fill, no border, font
        ' 1, left alignment and nothing else gives "#FF0000__1__left,,,___".
        cellStyle = cellStyle & ss & "_"
        cellStyle = cellStyle & aw & "_"
        cellStyle = cellStyle & fontid & "_"
        cellStyle = cellStyle & textDirection & "_"
        cellStyle = cellStyle & hAlign & "_"
        cellStyle = cellStyle & IIf(indent = 0, "", indent) & "_"
        cellStyle = cellStyle & IIf(shinkToFit, "1", "") & "_"
        ' Seven underscores alone mean every part is empty, so no element is made and cssXlId is
        ' left as it was.
        If cellStyle = New String("_"c, 7) Then
            Exit Sub
        End If

        ' Identical keys share one "xl" element, so cells with the same formatting get the same
        ' id.
        xlNode = cssNode.SelectSingleNode("xl[@att='" & cellStyle & "']")
        If xlNode Is Nothing Then
            ' The id counts every child of cssNode, including "fonts", "borders" and any other
            ' child present. With only the two containers present, the first new style is "xl2".
            cssXlId = "xl" & (cssNode.ChildNodes.Count - 1 + 1)
            xlNode = moXML.CreateElement("xl")
            cssNode.AppendChild(xlNode)

            With xlNode
                .SetAttribute("id", cssXlId)
                .SetAttribute("att", cellStyle)
                If Not ss = "" Then
                    .SetAttribute("color", ss)
                    ' cellBgColor is set only in the patterned-fill branch, so a fill that comes
                    ' only from a gradient or a condition stores 0 here.
                    .SetAttribute("color_RGB", cellBgColor)
                End If
                If Not aw = "" Then .SetAttribute("border", aw)
                If Not fontid = "" Then .SetAttribute("fontid", fontid)
                If Not textDirection = "" Then .SetAttribute("aw", textDirection)
                If Not hAlign = "" Then .SetAttribute("align", hAlign)
                If Not indent = 0 Then .SetAttribute("indent", indent)
                If shinkToFit Then .SetAttribute("shrinkToFit", "1")
            End With
        Else
            ' An existing element keeps its attributes, and only its id is returned.
            cssXlId = xlNode.GetAttribute("id")
        End If
        strFlds = ""
        ' Field ids pile up as a comma list on the shared element. For example, "3" followed by
        ' fldId 7 becomes "3,7".
        If Not fldId = 0 Then
            If Not xlNode.Attributes.GetNamedItem("flds") Is Nothing Then
                strFlds = xlNode.GetAttribute("flds") & ","
            End If
            xlNode.SetAttribute("flds", strFlds & fldId)
        End If
L0:
        Exit Sub
L1:
        ' Resume L0 clears the error and leaves through Exit Sub.
        errMsg = errMsg & "get cell style: " & c.Address & " error :" & Err.Description & vbCrLf
        Resume L0
    End Sub

    ''' <summary>
    ''' Returns the id of a matching "font" element under oFontsNode, creating one if needed. It
    ''' returns "" when every font part is empty. The key and id rules mirror those of the "xl"
    ''' elements in f_getCellCss.
    ''' </summary>
    Private Function f_getCellFonts(ByVal oFont As Microsoft.Office.Interop.Excel.Font _
            , ByRef oFontsNode As Xml.XmlElement _
            , Optional ByRef errMsg As String = "" _
            , Optional ByVal useBy As Integer = 0 _
            , Optional ByVal oFmtFont As Microsoft.Office.Interop.Excel.Font = Nothing _
            , Optional ByVal c As Microsoft.Office.Interop.Excel.Range = Nothing _
             ) As String
        Dim fontId As String
        Dim fontNode As Xml.XmlElement
        Dim fontname As String = ""
        Dim fontsize As String = ""
        Dim fontstyle As String
        Dim fontcolor As String = ""
        Dim tmpStr As String = ""
        On Error GoTo L0
        fontId = ""
        fontstyle = ""
        Dim fontColor_RGB As Integer
        ' f_GetFont fills the name, size, colour, style and colour integer through its ByRef
        ' arguments.
        f_GetFont(oFont, fontname, fontsize, fontcolor, fontstyle, fontColor_RGB)

        If Not c Is Nothing Then
            If c.EntireRow.Hidden.Equals(True) OrElse c.EntireColumn.Hidden.Equals(True) Then
                ' A cell in a hidden row or column gets size "0pt", so it gets a font entry
                ' separate from the same font shown normally.
                fontsize = "0pt"
            End If
        End If

        ' Each condition font property that is not DBNull overrides the value from f_GetFont.
        ' DBNull means the condition leaves that property unset.
        If useBy = 1 Then
            If Not IsDBNull(oFmtFont.Color) Then
                fontcolor = getHTMLColor(CInt(oFmtFont.Color))
            End If
            ' Black is blanked, whether it comes from the condition or from f_GetFont, so no color
            ' attribute is written.
            If fontcolor = "#000000" Then
                fontcolor = ""
            End If
            If Not IsDBNull(oFmtFont.Bold) Then
                ' Bold replaces the whole style string, while italic and underline are appended
                ' with a leading space. A condition that is italic only therefore gives the base
                ' style followed by " italic".
                If CBool(oFmtFont.Bold) = True Then
                    fontstyle = "bold"
                End If
            End If
            If Not IsDBNull(oFmtFont.Italic) Then
                If CBool(oFmtFont.Italic) = True Then
                    fontstyle = fontstyle & " italic"
                End If
            End If
            If Not IsDBNull(oFmtFont.Underline) Then
                If CInt(oFmtFont.Underline) <> Microsoft.Office.Interop.Excel.Constants.xlNone Then
                    fontstyle = fontstyle & " underline"
                End If
            End If
        End If


        ' The key is name, size, colour and style, each followed by "_", for example
        ' "Arial_10pt__bold_".
        tmpStr = tmpStr & fontname & "_"
        tmpStr = tmpStr & fontsize & "_"
        tmpStr = tmpStr & fontcolor & "_"
        tmpStr = tmpStr & fontstyle & "_"

        ' Four underscores alone mean no font information, and fontId stays "".
        If Not tmpStr = New String("_"c, 4) Then
            fontNode = oFontsNode.SelectSingleNode("font[@att='" & tmpStr & "']")
            If fontNode Is Nothing Then
                ' Ids are sequential from 1, because oFontsNode holds only "font" children added
                ' here.
                fontId = oFontsNode.ChildNodes.Count + 1
                fontNode = moXML.CreateElement("font")
                oFontsNode.AppendChild(fontNode)
                With fontNode
                    .SetAttribute("id", fontId)
                    If Not fontname = "" Then .SetAttribute("name", fontname)
                    If Not fontsize = "" Then .SetAttribute("size", fontsize)
                    If Not fontcolor = "" Then
                        .SetAttribute("color", fontcolor)
                        .SetAttribute("color_RGB", fontColor_RGB)
                    End If
                    If Not fontstyle = "" Then .SetAttribute("style", fontstyle)
                    .SetAttribute("att", tmpStr)
                End With
            Else
                fontId = fontNode.GetAttribute("id")
            End If
        End If
        ' fontNode is released before the normal exit, so execution does not reach the error
        ' label.
        f_getCellFonts = fontId
        fontNode = Nothing
        Exit Function
L0:
        ' On error, the id returned is empty and the message carries the error description.
        errMsg = errMsg & vbCrLf & "get font error at " & Err.Description
    End Function

    ''' <summary>
    ''' Returns six border ids, for the top, bottom, left and right edges and then the down and up
    ''' diagonals, separated by spaces. It returns "" when the cell has no border at all. Each id
    ''' comes from f_getCellBorder, which records its border under oBordersNode.
    ''' </summary>
    Private Function f_getCellBorders(ByVal oBorders As Microsoft.Office.Interop.Excel.Borders _
            , ByRef oBordersNode As Xml.XmlElement _
            , Optional ByRef errMsg As String = "" _
            , Optional useBy As Integer = 0 _
            , Optional oFmtBorders As Microsoft.Office.Interop.Excel.Borders = Nothing _
            ) As String
        On Error GoTo L0
        Dim oBorderTop As Microsoft.Office.Interop.Excel.Border
        Dim oBorderBottom As Microsoft.Office.Interop.Excel.Border
        Dim oBorderLeft As Microsoft.Office.Interop.Excel.Border
        Dim oBorderRight As Microsoft.Office.Interop.Excel.Border
        Dim oBorderDiagonalDown As Microsoft.Office.Interop.Excel.Border
        Dim oBorderDiagonalUp As Microsoft.Office.Interop.Excel.Border

        Dim bordersStyle As String = ""

        ' The early "no border" result applies only to a cell's own format. A DBNull LineStyle,
        ' meaning mixed styles across a range, counts as no line.
        If useBy = 0 _
                AndAlso (IsDBNull(oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop).LineStyle) OrElse CInt(oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) _
                AndAlso (IsDBNull(oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).LineStyle) OrElse CInt(oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) _
                AndAlso (IsDBNull(oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft).LineStyle) OrElse CInt(oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) _
                AndAlso (IsDBNull(oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).LineStyle) OrElse CInt(oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) _
                AndAlso (IsDBNull(oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalDown).LineStyle) OrElse CInt(oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalDown).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) _
                AndAlso (IsDBNull(oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalUp).LineStyle) OrElse CInt(oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalUp).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) _
                Then
            'no border
        Else

            ' With a condition, each edge whose condition LineStyle is set and not none replaces
            ' the cell's own edge.
            oBorderTop = oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop)
            If useBy = 1 Then
                If Not IsDBNull(oFmtBorders(Microsoft.Office.Interop.Excel.Constants.xlTop).LineStyle) Then
                    If Not CInt(oFmtBorders(Microsoft.Office.Interop.Excel.Constants.xlTop).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Then
                        oBorderTop = oFmtBorders(Microsoft.Office.Interop.Excel.Constants.xlTop)
                    End If
                End If
            End If

            oBorderBottom = oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom)
            If useBy = 1 Then
                If Not IsDBNull(oFmtBorders(Microsoft.Office.Interop.Excel.Constants.xlBottom).LineStyle) Then
                    If Not CInt(oFmtBorders(Microsoft.Office.Interop.Excel.Constants.xlBottom).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Then
                        oBorderBottom = oFmtBorders(Microsoft.Office.Interop.Excel.Constants.xlBottom)
                    End If
                End If
            End If

            oBorderLeft = oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft)
            If useBy = 1 Then
                If Not IsDBNull(oFmtBorders(Microsoft.Office.Interop.Excel.Constants.xlLeft).LineStyle) Then
                    If Not CInt(oFmtBorders(Microsoft.Office.Interop.Excel.Constants.xlLeft).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Then
                        oBorderLeft = oFmtBorders(Microsoft.Office.Interop.Excel.Constants.xlLeft)
                    End If
                End If
            End If


            oBorderRight = oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight)
            If useBy = 1 Then
                If Not IsDBNull(oFmtBorders(Microsoft.Office.Interop.Excel.Constants.xlRight).LineStyle) Then
                    If Not CInt(oFmtBorders(Microsoft.Office.Interop.Excel.Constants.xlRight).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Then
                        oBorderRight = oFmtBorders(Microsoft.Office.Interop.Excel.Constants.xlRight)
                    End If
                End If
            End If

            'check cell diag border are not merge
            oBorderDiagonalDown = oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalDown)
            ' The diagonals are never taken from the condition.
            oBorderDiagonalUp = oBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalUp)

            ' For a merged area, each edge that has a line is passed to f_checkBorderMerge, and
            ' the Border it returns is used instead.
            If useBy = 0 AndAlso oBorders.Parent.MergeCells AndAlso g_bIsWps = False Then
                ' oBorders.Parent is the range the borders belong to, and its Row and Column are
                ' those of its top-left cell. That cell is taken from the worksheet, which is the
                ' range's Parent.
                Dim oFirstCell As Microsoft.Office.Interop.Excel.Range = oBorders.Parent.Parent.Cells(oBorders.Parent.Row, oBorders.Parent.Column)
                If Not IsDBNull(oBorderTop.LineStyle) Then
                    If CInt(oBorderTop.LineStyle) <> Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Then
                        oBorderTop = f_checkBorderMerge(oFirstCell, oBorderTop, CESBordersIndex.CESEdgeTop)
                    End If
                End If
                If Not IsDBNull(oBorderBottom.LineStyle) Then
                    If CInt(oBorderBottom.LineStyle) <> Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Then
                        oBorderBottom = f_checkBorderMerge(oFirstCell, oBorderBottom, CESBordersIndex.CESEdgeBottom)
                    End If
                End If
                If Not IsDBNull(oBorderLeft.LineStyle) Then
                    If CInt(oBorderLeft.LineStyle) <> Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Then
                        oBorderLeft = f_checkBorderMerge(oFirstCell, oBorderLeft, CESBordersIndex.CESEdgeLeft)
                    End If
                End If
                If Not IsDBNull(oBorderRight.LineStyle) Then
                    If CInt(oBorderRight.LineStyle) <> Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Then
                        oBorderRight = f_checkBorderMerge(oFirstCell, oBorderRight, CESBordersIndex.CESEdgeRight)
                    End If
                End If
                If Not IsDBNull(oBorderDiagonalDown.LineStyle) Then
                    If CInt(oBorderDiagonalDown.LineStyle) <> Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Then
                        oBorderDiagonalDown = f_checkBorderMerge(oFirstCell, oBorderDiagonalDown, CESBordersIndex.CESDiagonalDown)
                    End If
                End If
                If Not IsDBNull(oBorderDiagonalUp.LineStyle) Then
                    If CInt(oBorderDiagonalUp.LineStyle) <> Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Then
                        oBorderDiagonalUp = f_checkBorderMerge(oFirstCell, oBorderDiagonalUp, CESBordersIndex.CESDiagonalUp)
                    End If
                End If
            End If

            ' The order here fixes the meaning of each position in the "border" attribute and in
            ' the style key built by f_getCellCss.
            bordersStyle = bordersStyle & f_getCellBorder(oBorderTop, oBordersNode, errMsg) & " "
            bordersStyle = bordersStyle & f_getCellBorder(oBorderBottom, oBordersNode, errMsg) & " "
            bordersStyle = bordersStyle & f_getCellBorder(oBorderLeft, oBordersNode, errMsg) & " "
            bordersStyle = bordersStyle & f_getCellBorder(oBorderRight, oBordersNode, errMsg) & " "
            bordersStyle = bordersStyle & f_getCellBorder(oBorderDiagonalDown, oBordersNode, errMsg) & " "
            bordersStyle = bordersStyle & f_getCellBorder(oBorderDiagonalUp, oBordersNode, errMsg)
        End If
        ' Return leaves before the error label, so only a raised error runs the L0 code.
        Return bordersStyle
L0:
        ' On error, the border string returned is empty and the message carries the error description.
        errMsg = errMsg & vbCrLf & "get borders error at " & Err.Description
    End Function

End Module
