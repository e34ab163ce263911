' Converts Excel charts into XML elements created from the shared document moXML. f_GetChart
' writes a chart object's position, border and background colours, then one series element per
' series, the primary axes and the chart options under the node it is given. f_GetCharts_getSeries
' splits a series' SERIES formula, or its name and ranges when the formula can't be read, into
' caption, category, value and data-label elements, and resolves sheet references through
' f_currentSheet. initChartType fills the table maChartType, which maps Excel chart types to
' numeric kind codes and localized labels. webChartType rebuilds that table on every call before
' it looks a type up.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core

Partial Module modGetWebContent

    ''' <summary>
    ''' Appends one series element to oDS with caption, catagory, values and dataLabel children, in
    ''' that order. A sheet that can't be resolved is reported by appending text to errMsg. Other
    ''' failures only cut the series short, and any children already appended stay in oDS.
    ''' </summary>
    Private Sub f_GetCharts_getSeries(ByVal thisSeries As Excel.Series, ByRef oDS As System.Xml.XmlElement, ByVal sBk As String, ByRef errMsg As String)
        ' An error before the switch to Resume Next jumps to L2, which ends the method with
        ' nothing more done.
        On Error GoTo L2

        Dim allARR() As String
        ' The series and caption nodes are attached at once, so a later failure still leaves a
        ' series element with an empty caption in oDS.
        Dim seriesNode As System.Xml.XmlElement = moXML.CreateElement("series")
        Dim i As Integer, cnt As Integer
        oDS.AppendChild(seriesNode)

        Dim nameNode As System.Xml.XmlElement = moXML.CreateElement("caption")
        seriesNode.AppendChild(nameNode)

        Dim writeNode As System.Xml.XmlElement
        Dim adrNode As System.Xml.XmlElement
        Dim valueNode As System.Xml.XmlElement
        Dim j As Integer

        Err.Clear()
        On Error Resume Next
        ' A readable formula such as =SERIES(Sheet1!$B$1,Sheet1!$A$2:$A$5,Sheet1!$B$2:$B$5,1) is
        ' split on commas into name, category, values and order parts.
        Dim allDS As String = thisSeries.Formula
        If Err.Number <> 0 Then
            Err.Clear()

            ' When Formula can't be read, the same three leading parts are built by hand: the
            ' series name, then the A1 addresses of the category and value ranges.
            ReDim allARR(2)

            allDS = thisSeries.Name
            allARR(0) = allDS

            Dim R As Excel.Range

            R = thisSeries.XValues
            allARR(1) = R.Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1)

            R = thisSeries.Values
            allARR(2) = R.Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1)
        Else
            allARR = Split(allDS, ",")
        End If
        ' From here on, any error jumps to L1, which skips the rest of the series.
        On Error GoTo L1

        '一、设置表头
        allDS = allARR(0)

        ' The text up to "(" is dropped, leaving Sheet1!$B$1 from =SERIES(Sheet1!$B$1. With no "("
        ' InStr gives 0 and Mid from 1 keeps the whole text, so a plain series name passes through
        ' unchanged.
        j = InStr(1, allDS, "(")
        allDS = Mid(allDS, j + 1)

        j = InStr(1, allDS, "!")


        Dim sheetName As String
        Dim cellAdr As String
        Dim adrS As String
        Dim adrV As String
        ' Without "!" the caption is literal text (type 1). With a sheet reference it is type 0
        ' and also carries the sheet and cell.
        If j = 0 Then
            nameNode.SetAttribute("type", 1)
            nameNode.InnerText = allDS
        Else
            adrS = Mid(allDS, 1, j - 1)

            adrV = Mid(allDS, j + 1)

            ' A workbook-qualified reference such as '[Book1.xlsx]Data' keeps the text after "]"
            ' and loses its last character, which leaves Data. The opening quote is gone by then,
            ' so the next quote check no longer applies.
            j = InStr(adrS, "]")
            If j > 1 Then
                adrS = Mid(adrS, j + 1)
                adrS = Left(adrS, Len(adrS) - 1)
            End If

            ' A quoted sheet name such as 'My Sheet' loses its first and last characters.
            If adrS.StartsWith("'") Then
                adrS = adrS.Substring(1, adrS.Length - 2)
            End If


            ' An empty result means the sheet wasn't found. The resource message R578 has "@"
            ' replaced by the bracketed sheet name, and the caption keeps no sheet or cell
            ' attributes.
            sheetName = f_currentSheet(adrS, sBk, "")
            If sheetName = "" Then
                errMsg = errMsg & " getCharts error: " & Replace(ResourceExternal.LoadResString("R578"), "@", "[" & adrS & "]") & vbCrLf
                GoTo L1
            End If

            nameNode.SetAttribute("type", 0)
            nameNode.SetAttribute("sheet", sheetName)

            Dim xlSheet As Excel.Worksheet
            Dim R As Excel.Range

            ' The resolved name is converted with CInt, so f_currentSheet's result is used as a
            ' worksheet index into the active workbook.
            xlSheet = modAddin.m_oXl.ActiveWorkbook.Worksheets(CInt(sheetName))


            R = xlSheet.Range(adrV)

            ' The cell attribute drops "$", so $B$1 is stored as B1 with r1=1 and c1=2 taken from
            ' the range.
            adrV = Replace(adrV, "$", "")
            nameNode.SetAttribute("cell", adrV)
            nameNode.SetAttribute("r1", R.Row.ToString)
            nameNode.SetAttribute("c1", R.Column.ToString)
        End If


        '三、数据目录
        writeNode = moXML.CreateElement("catagory")
        seriesNode.AppendChild(writeNode)

        allDS = allARR(1)

        Dim rStr As String = ""
        ' The category part is empty when the formula has no category reference. For example,
        ' =SERIES(,,Sheet1!$B$2:$B$5,1) splits into "=SERIES(", "", the values reference and "1".
        If allDS <> "" Then
            ' A non-empty category part must contain "!". Without one, Mid gets a length of -1,
            ' which raises and sends control to L1.
            i = InStr(1, allDS, "!")
            adrS = Mid(allDS, 1, i - 1)
            adrV = Mid(allDS, i + 1)

            i = InStr(adrS, "]")
            If i > 1 Then
                adrS = Mid(adrS, i + 1)
                adrS = Left(adrS, Len(adrS) - 1)
            End If

            If adrS.StartsWith("'") Then
                adrS = adrS.Substring(1, adrS.Length - 2)
            End If

            f_GetChart_appendItem(writeNode, adrS, adrV, sBk, errMsg)
        Else
            ' Literal category arrays are read from index 1 to UBound and joined with commas, so
            ' {"Q1","Q2","Q3"} becomes XValues="Q1,Q2,Q3". Other value types produce no attribute.
            If LCase(TypeName(thisSeries.XValues)) = "variant()" Then
                Dim maxColumn As Integer = UBound(thisSeries.XValues)
                For cnt = 1 To maxColumn
                    If rStr.Length = 0 Then
                        rStr = thisSeries.XValues(cnt)
                    Else
                        rStr = rStr & "," & thisSeries.XValues(cnt)
                    End If
                Next

                writeNode.SetAttribute("XValues", rStr)
            End If

        End If


        '四、数据范围
        valueNode = moXML.CreateElement("values")
        seriesNode.AppendChild(valueNode)

        allDS = allARR(2)


        ' The text up to the first "(" is removed, and then the text up to the first ")" if there
        ' is one. Whatever remains must be a sheet!address pair.
        j = InStr(1, allDS, "(")
        If j > 0 Then allDS = Mid(allDS, j + 1)
        j = InStr(1, allDS, ")")
        If j > 0 Then
            allDS = Mid(allDS, j + 1)
        End If

        ' Here too, a part without "!" raises and jumps to L1, so the values element stays empty
        ' and no dataLabel is written.
        j = InStr(1, allDS, "!")
        adrS = Mid(allDS, 1, j - 1)
        adrV = Mid(allDS, j + 1)

        j = InStr(adrS, "]")
        If j > 1 Then
            adrS = Mid(adrS, j + 1)
            adrS = Left(adrS, Len(adrS) - 1)
        End If


        If adrS.StartsWith("'") Then
            adrS = adrS.Substring(1, adrS.Length - 2)
        End If

        f_GetChart_appendItem(valueNode, adrS, adrV, sBk, errMsg)

        Dim labelNode As System.Xml.XmlElement = moXML.CreateElement("dataLabel")
        seriesNode.AppendChild(labelNode)
        ' Booleans are written as 1 or 0. The individual label flags are read only when the series
        ' has data labels.
        labelNode.SetAttribute("ifHas", IIf(thisSeries.HasDataLabels, 1, 0))
        If thisSeries.HasDataLabels Then
            labelNode.SetAttribute("ShowCategoryName", IIf(thisSeries.DataLabels().ShowCategoryName, 1, 0))
            labelNode.SetAttribute("ShowSeriesName", IIf(thisSeries.DataLabels().ShowSeriesName, 1, 0))
            labelNode.SetAttribute("ShowValue", IIf(thisSeries.DataLabels().ShowValue, 1, 0))
            labelNode.SetAttribute("ShowPercentage", IIf(thisSeries.DataLabels().ShowPercentage, 1, 0))
        End If
' L1 only releases local references. The nodes remain attached to oDS.
L1:
        seriesNode = Nothing
        writeNode = Nothing
        valueNode = Nothing
        nameNode = Nothing
        Exit Sub
L2:
    End Sub

    ''' <summary>
    ''' Fills maChartType column by column. Row 0 holds the Excel chart type, row 1 the numeric kind
    ''' code, row 2 a localized label and row 3 its group label.
    ''' </summary>
    Sub initChartType()
        Dim i As Integer, l As Integer
        ' Row 1 is reset to -1 for indexes 0 through the upper bound of the array's first
        ' dimension before the entries are written.
        l = UBound(maChartType, 1)
        For i = 0 To l
            maChartType(1, i) = -1
        Next

        ' i starts at -1 and is incremented before each entry, so entries fill columns from 0 in
        ' the order written. Inserting an entry shifts every later column.
        i = -1
        '一、柱状图
        i = i + 1
        maChartType(0, i) = XlChartType.xlColumnClustered
        maChartType(1, i) = 0
        ' Only the main variant of each type sets labels. The 3D variants that follow share its
        ' kind code and leave rows 2 and 3 as they were.
        maChartType(2, i) = ResourceExternal.LoadResString("R665") 'R665
        maChartType(3, i) = ResourceExternal.LoadResString("R664")

        i = i + 1
        maChartType(0, i) = XlChartType.xl3DColumnClustered
        maChartType(1, i) = 0

        i = i + 1
        maChartType(0, i) = XlChartType.xlColumnStacked
        maChartType(1, i) = 1
        maChartType(2, i) = ResourceExternal.LoadResString("R666") 'R666
        maChartType(3, i) = ResourceExternal.LoadResString("R664")

        i = i + 1
        maChartType(0, i) = XlChartType.xl3DColumnStacked
        maChartType(1, i) = 1

        i = i + 1
        maChartType(0, i) = XlChartType.xlColumnStacked100
        maChartType(1, i) = 2
        maChartType(2, i) = ResourceExternal.LoadResString("R667") 'R667
        maChartType(3, i) = ResourceExternal.LoadResString("R664")

        i = i + 1
        maChartType(0, i) = XlChartType.xl3DColumnStacked100
        maChartType(1, i) = 2

        i = i + 1
        ' xl3DColumn shares code 0 with the clustered column.
        maChartType(0, i) = XlChartType.xl3DColumn
        maChartType(1, i) = 0
        '二、条形图
        i = i + 1
        maChartType(0, i) = XlChartType.xlBarClustered
        maChartType(1, i) = 3
        maChartType(2, i) = ResourceExternal.LoadResString("R669") 'R669
        maChartType(3, i) = ResourceExternal.LoadResString("R668")

        i = i + 1
        maChartType(0, i) = XlChartType.xl3DBarClustered
        maChartType(1, i) = 3

        i = i + 1
        maChartType(0, i) = XlChartType.xlBarStacked
        maChartType(1, i) = 4
        maChartType(2, i) = ResourceExternal.LoadResString("R670") 'R670
        maChartType(3, i) = ResourceExternal.LoadResString("R668")

        i = i + 1
        maChartType(0, i) = XlChartType.xl3DBarStacked
        maChartType(1, i) = 4

        i = i + 1
        maChartType(0, i) = XlChartType.xlBarStacked100
        maChartType(1, i) = 5
        maChartType(2, i) = ResourceExternal.LoadResString("R671") 'R671
        maChartType(3, i) = ResourceExternal.LoadResString("R668")

        i = i + 1
        maChartType(0, i) = XlChartType.xl3DBarStacked100
        maChartType(1, i) = 5
        '三、折线图
        i = i + 1
        maChartType(0, i) = XlChartType.xlLine
        maChartType(1, i) = 6
        maChartType(2, i) = ResourceExternal.LoadResString("R672") 'R672
        maChartType(3, i) = ResourceExternal.LoadResString("R672")

        i = i + 1
        maChartType(0, i) = XlChartType.xlLineMarkers
        maChartType(1, i) = 7
        maChartType(2, i) = ResourceExternal.LoadResString("R673") 'R673
        maChartType(3, i) = ResourceExternal.LoadResString("R672")

        i = i + 1
        maChartType(0, i) = XlChartType.xlLineStacked
        maChartType(1, i) = 8
        maChartType(2, i) = ResourceExternal.LoadResString("R674") 'R674
        maChartType(3, i) = ResourceExternal.LoadResString("R672")

        i = i + 1
        maChartType(0, i) = XlChartType.xlLineMarkersStacked
        maChartType(1, i) = 9
        maChartType(2, i) = ResourceExternal.LoadResString("R675") 'R675
        maChartType(3, i) = ResourceExternal.LoadResString("R672")

        i = i + 1
        maChartType(0, i) = XlChartType.xlLineStacked100
        maChartType(1, i) = 10
        maChartType(2, i) = ResourceExternal.LoadResString("R676") 'R676
        maChartType(3, i) = ResourceExternal.LoadResString("R672")

        i = i + 1
        maChartType(0, i) = XlChartType.xlLineMarkersStacked100
        maChartType(1, i) = 11
        maChartType(2, i) = ResourceExternal.LoadResString("R677") 'R677
        maChartType(3, i) = ResourceExternal.LoadResString("R672")

        i = i + 1
        ' 3D line shares code 6 with the plain line.
        maChartType(0, i) = XlChartType.xl3DLine
        maChartType(1, i) = 6
        '四、饼图
        i = i + 1
        maChartType(0, i) = XlChartType.xlPie
        maChartType(1, i) = 18
        maChartType(2, i) = ResourceExternal.LoadResString("R678") 'R678
        maChartType(3, i) = ResourceExternal.LoadResString("R678")

        i = i + 1
        maChartType(0, i) = XlChartType.xlPieExploded
        maChartType(1, i) = 19
        maChartType(2, i) = ResourceExternal.LoadResString("R679") 'R679
        maChartType(3, i) = ResourceExternal.LoadResString("R678")

        i = i + 1
        maChartType(0, i) = XlChartType.xl3DPie
        maChartType(1, i) = 18

        i = i + 1
        maChartType(0, i) = XlChartType.xl3DPieExploded
        maChartType(1, i) = 19

        ' Pie-of-pie and bar-of-pie both map to the plain pie code 18.
        i = i + 1
        maChartType(0, i) = XlChartType.xlPieOfPie
        maChartType(1, i) = 18

        i = i + 1
        maChartType(0, i) = XlChartType.xlBarOfPie
        maChartType(1, i) = 18
        '五、XY散点图
        i = i + 1
        maChartType(0, i) = XlChartType.xlXYScatter
        maChartType(1, i) = 21
        maChartType(2, i) = ResourceExternal.LoadResString("R681") 'R681
        maChartType(3, i) = ResourceExternal.LoadResString("R680")

        i = i + 1
        maChartType(0, i) = XlChartType.xlXYScatterSmooth
        maChartType(1, i) = 22
        maChartType(2, i) = ResourceExternal.LoadResString("R682") 'R682
        maChartType(3, i) = ResourceExternal.LoadResString("R680")

        i = i + 1
        maChartType(0, i) = XlChartType.xlXYScatterSmoothNoMarkers
        maChartType(1, i) = 23
        maChartType(2, i) = ResourceExternal.LoadResString("R683") 'R683
        maChartType(3, i) = ResourceExternal.LoadResString("R680")

        i = i + 1
        maChartType(0, i) = XlChartType.xlXYScatterLines
        maChartType(1, i) = 24
        maChartType(2, i) = ResourceExternal.LoadResString("R684") 'R684
        maChartType(3, i) = ResourceExternal.LoadResString("R680")

        i = i + 1
        maChartType(0, i) = XlChartType.xlXYScatterLinesNoMarkers
        maChartType(1, i) = 25
        maChartType(2, i) = ResourceExternal.LoadResString("R685") 'R685
        maChartType(3, i) = ResourceExternal.LoadResString("R680")

        i = i + 1
        maChartType(0, i) = XlChartType.xlBubble
        maChartType(1, i) = 27
        maChartType(2, i) = ResourceExternal.LoadResString("R686") 'R686
        maChartType(3, i) = ResourceExternal.LoadResString("R686")

        i = i + 1
        maChartType(0, i) = XlChartType.xlBubble3DEffect
        maChartType(1, i) = 27
        '六、面积图
        i = i + 1
        maChartType(0, i) = XlChartType.xlArea
        maChartType(1, i) = 29
        maChartType(2, i) = ResourceExternal.LoadResString("R687") 'R687
        maChartType(3, i) = ResourceExternal.LoadResString("R687")

        i = i + 1
        maChartType(0, i) = XlChartType.xl3DArea
        maChartType(1, i) = 29

        i = i + 1
        maChartType(0, i) = XlChartType.xlAreaStacked
        maChartType(1, i) = 30
        maChartType(2, i) = ResourceExternal.LoadResString("R688") 'R688
        maChartType(3, i) = ResourceExternal.LoadResString("R687")

        i = i + 1
        maChartType(0, i) = XlChartType.xl3DAreaStacked
        maChartType(1, i) = 30

        i = i + 1
        maChartType(0, i) = XlChartType.xlAreaStacked100
        maChartType(1, i) = 31
        maChartType(2, i) = ResourceExternal.LoadResString("R697") 'R697
        maChartType(3, i) = ResourceExternal.LoadResString("R687")

        i = i + 1
        maChartType(0, i) = XlChartType.xl3DAreaStacked100
        maChartType(1, i) = 31
        '七、圆环图
        i = i + 1
        maChartType(0, i) = XlChartType.xlDoughnut
        maChartType(1, i) = 32
        maChartType(2, i) = ResourceExternal.LoadResString("R689") 'R689
        maChartType(3, i) = ResourceExternal.LoadResString("R689")

        i = i + 1
        maChartType(0, i) = XlChartType.xlDoughnutExploded
        maChartType(1, i) = 33
        maChartType(2, i) = ResourceExternal.LoadResString("R690") 'R690
        maChartType(3, i) = ResourceExternal.LoadResString("R689")
        '八、雷达图
        i = i + 1
        maChartType(0, i) = XlChartType.xlRadar
        maChartType(1, i) = 34
        maChartType(2, i) = ResourceExternal.LoadResString("R691") 'R691
        maChartType(3, i) = ResourceExternal.LoadResString("R691")

        i = i + 1
        maChartType(0, i) = XlChartType.xlRadarMarkers
        maChartType(1, i) = 35
        maChartType(2, i) = ResourceExternal.LoadResString("R692") 'R692
        maChartType(3, i) = ResourceExternal.LoadResString("R691")

        i = i + 1
        ' The viewer has no filled radar kind (its 36 is the tree map), so this maps to radar with markers.
        maChartType(0, i) = XlChartType.xlRadarFilled
        maChartType(1, i) = 35
        maChartType(2, i) = ResourceExternal.LoadResString("R693") 'R693
        maChartType(3, i) = ResourceExternal.LoadResString("R691")
        '九、曲面图
        i = i + 1
        ' All four surface types use code 6, the same code as a line chart.
        maChartType(0, i) = XlChartType.xlSurface
        maChartType(1, i) = 6

        i = i + 1
        maChartType(0, i) = XlChartType.xlSurfaceTopView
        maChartType(1, i) = 6

        i = i + 1
        maChartType(0, i) = XlChartType.xlSurfaceWireframe
        maChartType(1, i) = 6

        i = i + 1
        maChartType(0, i) = XlChartType.xlSurfaceTopViewWireframe
        maChartType(1, i) = 6
        '十、股价图
        i = i + 1
        ' Stock charts pair up: high-low-close with and without volume both get 39, and
        ' open-high-low-close with and without volume both get 40.
        maChartType(0, i) = XlChartType.xlStockHLC
        maChartType(1, i) = 39
        maChartType(2, i) = ResourceExternal.LoadResString("R695") 'R695
        maChartType(3, i) = ResourceExternal.LoadResString("R694")

        i = i + 1
        maChartType(0, i) = XlChartType.xlStockVHLC
        maChartType(1, i) = 39

        i = i + 1
        maChartType(0, i) = XlChartType.xlStockOHLC
        maChartType(1, i) = 40
        maChartType(2, i) = ResourceExternal.LoadResString("R696") 'R696
        maChartType(3, i) = ResourceExternal.LoadResString("R694")

        i = i + 1
        maChartType(0, i) = XlChartType.xlStockVOHLC
        maChartType(1, i) = 40

    End Sub

    ''' <summary>
    ''' Returns the kind code from maChartType for an Excel chart type number, and 6 for any type
    ''' not in the table.
    ''' </summary>
    Private Function webChartType(ByVal xlType As Integer) As Integer
        Dim i As Integer, t As Integer
        Dim u As Integer
        ' The table and its resource strings are rebuilt on every lookup.
        initChartType()

        u = UBound(maChartType, 2)
        ' This is a linear scan over the second dimension, and the first matching column wins.
        For i = 0 To u
            If CInt(maChartType(0, i)) = xlType Then
                t = CInt(maChartType(1, i))
                Exit For
            End If
        Next

        ' If no column matched, the loop ends with i equal to u+1. A type absent from the table,
        ' such as xlCylinderColClustered, therefore falls back to 6.
        If i > u Then
            t = 6
        End If
        webChartType = t
    End Function


    ''' <summary>
    ''' Adds a Border element under ParentNode only for a border with an explicit line style. A
    ''' missing Border element therefore means no line or an automatic one.
    ''' </summary>
    Private Sub f_GetChart_Border2Xml(ByVal thisBorder As Excel.Border, ByVal ParentNode As System.Xml.XmlElement)
        If thisBorder Is Nothing Then Exit Sub
        If CInt(thisBorder.LineStyle) = XlLineStyle.xlLineStyleNone OrElse CInt(thisBorder.LineStyle) = Constants.xlAutomatic Then
            '-4142 xlLineStyleNone | -4105    xlAutomatic
            Exit Sub
        End If

        Dim tmpNode As System.Xml.XmlElement
        tmpNode = moXML.CreateElement("Border")
        ParentNode.AppendChild(tmpNode)

        ' From here on, a property that can't be read only leaves its attribute out.
        On Error Resume Next
        Dim oo As Excel.Border
        oo = thisBorder
        tmpNode.SetAttribute("LineStyle", CInt(oo.LineStyle).ToString())
        tmpNode.SetAttribute("Weight", oo.Weight.ToString())

        Dim sColor As String
        sColor = getHTMLColor(CInt(oo.Color))
        ' Black is left out, so a missing Color means #000000. Color_RGB keeps the raw Excel
        ' colour number next to the HTML form.
        If sColor <> "#000000" Then
            tmpNode.SetAttribute("Color", sColor)
            tmpNode.SetAttribute("Color_RGB", oo.Color)
        End If

        oo = Nothing
    End Sub

    ''' <summary>
    ''' Fills chartNode for one embedded chart: geometry, chart settings, border, colours, a
    ''' datasource with every series, the primary axes, chart options and chart groups.
    ''' </summary>
    Private Function f_GetChart(ByVal chartObj As Excel.ChartObject, ByRef chartNode As System.Xml.XmlElement, ByVal sBk As String, ByRef errMsg As String) As Boolean

        ' Resume Next covers the whole body. A failing call skips only its own statement, so
        ' chartNode can end up partly filled rather than raising.
        On Error Resume Next
        Dim thisChart As Excel.Chart = chartObj.Chart
        With chartNode
            ' Geometry comes from the ChartObject container on the sheet, not from the chart
            ' inside it.
            .SetAttribute("width", chartObj.Width)
            .SetAttribute("height", chartObj.Height)
            .SetAttribute("top", chartObj.Top)
            .SetAttribute("left", chartObj.Left)

            f_getChart_Chart2Xml(thisChart, chartNode)

            f_GetChart_Border2Xml(chartObj.Border, chartNode)

            If chartObj.RoundedCorners Then
                .SetAttribute("RoundedCorners", 1)
            End If

            Dim cl As String
            ' A white chart-area fill is left out, so a missing bgColor means white.
            cl = getHTMLColor(chartObj.Chart.ChartArea.Format.Fill.ForeColor.RGB)
            If cl <> "#FFFFFF" Then
                .SetAttribute("bgColor", cl)
            End If

            cl = getHTMLColor(chartObj.Chart.PlotArea.Format.Fill.ForeColor.RGB)
            ' When the plot-area colour type is mixed, the chart-area colour is used instead. The
            ' value is still written only if it is not white.
            If chartObj.Chart.PlotArea.Format.Fill.ForeColor.Type = MsoColorType.msoColorTypeMixed Then cl = getHTMLColor(chartObj.Chart.ChartArea.Format.Fill.ForeColor.RGB)
            If cl <> "#FFFFFF" Then
                .SetAttribute("bgColorPlot", cl)
            End If

            Dim dataSource As System.Xml.XmlElement
            dataSource = moXML.CreateElement("datasource")
            .AppendChild(dataSource)

            '序列
            Dim i As Integer, cnt As Integer
            Dim rNode As System.Xml.XmlElement, vRange As System.Xml.XmlElement
            Dim oSeries As Excel.Series
            Dim itm As System.Xml.XmlElement
            Dim valueCnt As Integer
            Dim j As Integer
            Dim c As Integer, r As Integer
            ' SeriesCollection is 1-based, so series are read from 1 to Count in chart order.
            cnt = CInt(thisChart.SeriesCollection().Count)

            For i = 1 To cnt
                oSeries = thisChart.SeriesCollection(i)

                ' The series element is created and attached here, then handed to
                ' f_GetChart_Series2Xml to fill.
                rNode = moXML.CreateElement("series")
                dataSource.AppendChild(rNode)
                f_GetChart_Series2Xml(oSeries, rNode, sBk, errMsg)

                ' Only the first values/item of each series counts. PointsCount is the largest
                ' span over all series: a value range B2:B6 gives r2-r1=6-2=4, and a row range
                ' B2:F2 gives c2-c1=4.
                vRange = rNode.SelectSingleNode("values/item")
                If vRange IsNot Nothing Then
                    c = vRange.GetAttribute("r2") - vRange.GetAttribute("r1")
                    If c > valueCnt Then valueCnt = c

                    c = vRange.GetAttribute("c2") - vRange.GetAttribute("c1")
                    If c > valueCnt Then valueCnt = c
                End If
            Next
            ' When every value range is a single cell, or none was found, valueCnt stays 0 and
            ' PointsCount is not written.
            If valueCnt > 0 Then
                chartNode.SetAttribute("PointsCount", valueCnt)
            End If

            Dim axesNode As System.Xml.XmlElement = moXML.CreateElement("axes")
            .AppendChild(axesNode)
            ' Only the primary axis group is exported, into its own axes element.
            f_GetChart_Axes2Xml(thisChart.Axes(, XlAxisGroup.xlPrimary), axesNode)

            Dim chartNodeOption As System.Xml.XmlElement = moXML.CreateElement("chartOption")
            .AppendChild(chartNodeOption)
            f_GetChart_GetOption(thisChart, chartNodeOption)
            ' Chart groups are written onto chartNode itself, not into chartOption, after the
            ' options.
            f_GetChart_ChartGroups2Xml(thisChart, chartNode)
        End With


    End Function


End Module
