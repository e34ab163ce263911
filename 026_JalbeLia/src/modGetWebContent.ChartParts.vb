' Walks an Excel chart's object model through interop and records its title, legend, chart groups,
' axes, fonts, fills and series as elements and attributes of the shared XmlDocument moXML. Each
' routine creates its element with moXML, appends it to the parent node it is given, and then
' fills in attributes, so the caller decides where the result lands. Most routines run under On
' Error Resume Next, so a property read that raises an error only drops that attribute and the
' export carries on. Series data goes from the series formula, split into caption, category and
' value pieces, to helpers that write each part. Fonts and colours go through f_GetFont and
' getHTMLColor, and values equal to a default are left out.
Imports System.Xml
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Module modGetWebContent

#Region "getwebcontent/chart"

    ''' <summary>
    ''' Has no error handler of its own, so an error here returns to f_GetChart_GetOption, which
    ''' then carries on with the legend.
    ''' </summary>
    Private Sub f_GetChart_Title2Xml(ByVal thisChart As Chart, ByVal ParentNode As XmlElement)
        If thisChart.HasTitle = False Then Exit Sub
        Dim thisNode As XmlElement = moXML.CreateElement("title")
        ParentNode.AppendChild(thisNode)

        thisNode.SetAttribute("caption", thisChart.ChartTitle.Caption)
        f_GetChart_TextAreaProp(thisChart.ChartTitle, thisNode)
    End Sub

    Private Sub f_GetChart_GetOption(ByVal thisChart As Chart, ByVal ParentNode As XmlElement)
        On Error Resume Next
        f_GetChart_Title2Xml(thisChart, ParentNode)

        ' The legend element is appended even when the chart has no legend, so a reader can always
        ' find it and check ifHas.
        Dim legendNode As XmlElement = moXML.CreateElement("legend")
        ParentNode.AppendChild(legendNode)
        If thisChart.HasLegend = True Then
            legendNode.SetAttribute("ifHas", 1)
            ' Position starts at 0 and is overwritten only for top (1), bottom (2), left (3) and
            ' right (4); any other position keeps 0.
            legendNode.SetAttribute("position", 0)
            Select Case thisChart.Legend.Position
                Case XlLegendPosition.xlLegendPositionTop
                    legendNode.SetAttribute("position", 1)
                Case XlLegendPosition.xlLegendPositionBottom
                    legendNode.SetAttribute("position", 2)
                Case XlLegendPosition.xlLegendPositionLeft
                    legendNode.SetAttribute("position", 3)
                Case XlLegendPosition.xlLegendPositionRight
                    legendNode.SetAttribute("position", 4)
                Case Else
                    'no action
            End Select
        Else
            legendNode.SetAttribute("ifHas", 0)
        End If
        ' Runs whether or not HasLegend is true; when there is no legend, any error from reading
        ' it is skipped by On Error Resume Next.
        f_GetChart_TextAreaProp(thisChart.Legend, legendNode)

        ' HasDataTable goes on the parent chart node rather than the legend, and only when true,
        ' so its absence means no data table.
        If thisChart.HasDataTable = True Then ParentNode.SetAttribute("HasDataTable", 1)

    End Sub

    ''' <summary>
    ''' Writes a fill colour only for a patterned interior that is not white; an interior whose
    ''' colour getHTMLColor turns into "#FFFFFF" adds nothing.
    ''' </summary>
    Private Sub f_GetChart_BgColor2Xml(ByVal thisInterior As Interior, ByVal Node As XmlElement)
        On Error Resume Next
        If thisInterior Is Nothing Then Exit Sub
        Dim sfillcolor As String
        With thisInterior
            If CInt(.Pattern) = XlPattern.xlPatternNone Then Exit Sub   'no filling
            sfillcolor = getHTMLColor(CInt(.Color))
            If sfillcolor <> "#FFFFFF" Then
                Node.SetAttribute("BGColor", sfillcolor)
                ' Both the HTML form and the raw Color value are kept.
                Node.SetAttribute("BGColor_RGB", .Color)
            End If
        End With
    End Sub

    ''' <summary>
    ''' obj is late bound so one routine serves ChartTitle, Legend and DataLabels: any object with
    ''' Font, Interior and Border members gets its font, fill and border written onto objNode in
    ''' that order.
    ''' </summary>
    Private Sub f_GetChart_TextAreaProp(ByVal obj As Object, ByVal objNode As XmlElement)
        On Error Resume Next
        If obj.Font IsNot Nothing Then
            f_GetChart_Font2Xml(obj.Font, objNode)
        End If
        Dim thisInterior As Interior = obj.Interior
        If thisInterior IsNot Nothing Then
            f_GetChart_BgColor2Xml(thisInterior, objNode)
        End If
        Dim thisBorder As Border = obj.Border
        If thisBorder IsNot Nothing Then
            f_GetChart_Border2Xml(thisBorder, objNode)
        End If
    End Sub

    ''' <summary>
    ''' 将Chart对象的一种chartGroup的信息存入xml，可循环执行，例如：条形图的点线图。
    ''' </summary>
    ''' <param name="thisChartGroup"></param>
    ''' <param name="groupsRoot">存放不同chartgroup的节点</param>
    ''' <remarks></remarks>
    Private Sub f_GetChart_ChartGroup2Xml(ByVal thisChartGroup As ChartGroup, ByVal groupsRoot As XmlElement, ByVal groupType As Enum_ChartGroupType)
        ' Each property is read inside a SetAttribute argument, so under Resume Next a property
        ' that raises an error skips only its own attribute; booleans are stored as 1 or 0.
        On Error Resume Next
        Dim ThisChartNode As XmlElement

        ThisChartNode = moXML.CreateElement("ChartGroup")
        groupsRoot.AppendChild(ThisChartNode)
        ' groupType is the loop index from f_GetChart_ChartGroups2Xml, 1 to 6, and tells which
        ' collection the group came from.
        ThisChartNode.SetAttribute("type", groupType)
        With thisChartGroup
            ThisChartNode.SetAttribute("BubbleScale", .BubbleScale)
            ThisChartNode.SetAttribute("DoughnutHoleSize", .DoughnutHoleSize)
            ThisChartNode.SetAttribute("GapWidth", .GapWidth)
            ThisChartNode.SetAttribute("FirstSliceAngle", .FirstSliceAngle)
            ThisChartNode.SetAttribute("Has3DShading", IIf(.Has3DShading, 1, 0))
            ThisChartNode.SetAttribute("HasDropLines", IIf(.HasDropLines, 1, 0))
            ThisChartNode.SetAttribute("HasHiLoLines", IIf(.HasHiLoLines, 1, 0))
            ThisChartNode.SetAttribute("HasRadarAxisLabels", IIf(.HasRadarAxisLabels, 1, 0))
            ThisChartNode.SetAttribute("HasSeriesLines", IIf(.HasSeriesLines, 1, 0))
            ThisChartNode.SetAttribute("HasUpDownBars", IIf(.HasUpDownBars, 1, 0))
            ThisChartNode.SetAttribute("SecondPlotSize", .SecondPlotSize)
            ThisChartNode.SetAttribute("ShowNegativeBubbles", IIf(.ShowNegativeBubbles, 1, 0))
            ThisChartNode.SetAttribute("Overlap", .Overlap)
            ThisChartNode.SetAttribute("SizeRepresents", .SizeRepresents)
            ThisChartNode.SetAttribute("SplitType", .SplitType)
            ThisChartNode.SetAttribute("SplitValue", .SplitValue)
            ThisChartNode.SetAttribute("VaryByCategories", IIf(.VaryByCategories, 1, 0))
        End With
    End Sub

    Private Sub f_GetChart_ChartGroups2Xml(ByVal chartCtl As Chart, ByVal chartNode As XmlElement)
        On Error Resume Next
        ' Exits before the ChartGroups element is created when the chart has no groups, so an
        ' empty container is never written.
        If TryCast(chartCtl.ChartGroups(System.Reflection.Missing.Value), ChartGroups).Count = 0 Then Exit Sub
        Dim i As Integer, j As Integer, cnt As Integer
        Dim groupsRoot As XmlElement
        groupsRoot = moXML.CreateElement("ChartGroups")
        chartNode.AppendChild(groupsRoot)
        ' The index j doubles as the type written on each group: 1 area, 2 bar, 3 column, 4
        ' doughnut, 5 line, 6 pie.
        For j = 1 To 6
            Dim grps As ChartGroups = Nothing
            Dim theGroup As ChartGroup = Nothing
            Select Case j
                Case 1
                    grps = chartCtl.AreaGroups()
                Case 2
                    grps = chartCtl.BarGroups()
                Case 3
                    grps = chartCtl.ColumnGroups()
                Case 4
                    grps = chartCtl.DoughnutGroups()
                Case 5
                    grps = chartCtl.LineGroups()
                Case 6
                    grps = chartCtl.PieGroups()
                    ' Pie3DGroup is a single group rather than a collection, so it is written
                    ' separately, also with type 6.
                    theGroup = chartCtl.Pie3DGroup
            End Select

            If Not grps Is Nothing Then
                ' cnt is zeroed first so that if reading Count fails, the inner loop runs no times
                ' instead of reusing the previous kind's count.
                cnt = 0
                cnt = grps.Count
                For i = 1 To cnt
                    f_GetChart_ChartGroup2Xml(grps.Item(i), groupsRoot, j)
                Next
            End If

            If Not theGroup Is Nothing Then
                f_GetChart_ChartGroup2Xml(theGroup, groupsRoot, j)
            End If
        Next
    End Sub

    Private Sub f_GetChart_Axes2Xml(ByVal axesObj As Axes, ByVal axesRoot As XmlElement)
        If axesObj.Count = 0 Then Exit Sub
        Dim i As Integer, max As Integer
        Dim thisAxis As Axis
        Dim thistypeStr As String = ""
        ' The loop index i is also used as the axis type, relying on xlCategory, xlValue and
        ' xlSeriesAxis being 1, 2 and 3 in the Excel enumeration.
        max = 3
        ' The handler starts after the Count check, so an error reading Count still goes to the
        ' caller.
        On Error Resume Next
        For i = 1 To max
            ' Reset before each lookup so a failed Item call leaves Nothing and the axis is
            ' skipped instead of the previous axis being written again.
            thisAxis = Nothing
            thisAxis = axesObj.Item(i, XlAxisGroup.xlPrimary)   '没有第三坐标轴，会error              '获取主坐标轴
            If thisAxis Is Nothing Then Continue For
            Select Case i
                Case XlAxisType.xlCategory
                    thistypeStr = "x"
                Case XlAxisType.xlValue
                    thistypeStr = "y"
                Case XlAxisType.xlSeriesAxis
                    thistypeStr = "z"
            End Select

            f_GetChart_Axis2Xml(thistypeStr, axesObj.Item(i, XlAxisGroup.xlPrimary), axesRoot)

            ' Only the value axis (i = 2) is checked for a secondary group; that axis reuses the
            ' "y" type and is told apart by its AxisGroup attribute.
            If i = 2 Then
                thisAxis = Nothing
                thisAxis = axesObj.Item(i, XlAxisGroup.xlSecondary)
                If thisAxis Is Nothing Then Continue For
                f_GetChart_Axis2Xml(thistypeStr, thisAxis, axesRoot)
            End If
        Next
    End Sub

    Private Sub f_GetChart_Axis2Xml(ByVal axisType As String, ByVal axisObj As Axis, ByVal axesRoot As XmlElement)
        On Error Resume Next
        Dim ThisAxisNode As XmlElement

        ThisAxisNode = moXML.CreateElement("axis")
        axesRoot.AppendChild(ThisAxisNode)
        With axisObj
            ThisAxisNode.SetAttribute("type", axisType)
            ThisAxisNode.SetAttribute("AxisGroup", .AxisGroup)
            ThisAxisNode.SetAttribute("AxisBetweenCategories", IIf(.AxisBetweenCategories, 1, 0))
            ThisAxisNode.SetAttribute("BaseUnit", .BaseUnit)
            ThisAxisNode.SetAttribute("BaseUnitIsAuto", IIf(.BaseUnitIsAuto, 1, 0))
            ThisAxisNode.SetAttribute("CategoryType", .CategoryType)
            ThisAxisNode.SetAttribute("Crosses", .Crosses)
            ' CrossesAt only means something for a custom crossing point, so it is written only
            ' then.
            If .Crosses = XlAxisCrosses.xlAxisCrossesCustom Then
                ThisAxisNode.SetAttribute("CrossesAt", .CrossesAt)
            End If
            ThisAxisNode.SetAttribute("HasMajorGridlines", IIf(.HasMajorGridlines, 1, 0))
            ThisAxisNode.SetAttribute("HasMinorGridlines", IIf(.HasMinorGridlines, 1, 0))
            ThisAxisNode.SetAttribute("MajorUnitIsAuto", IIf(.MajorUnitIsAuto, 1, 0))
            ThisAxisNode.SetAttribute("MajorUnit", .MajorUnit)
            ThisAxisNode.SetAttribute("MajorTickMark", .MajorTickMark)
            ThisAxisNode.SetAttribute("MajorUnitScale", .MajorUnitScale)
            ThisAxisNode.SetAttribute("MinorUnitIsAuto", IIf(.MinorUnitIsAuto, 1, 0))
            ThisAxisNode.SetAttribute("MinorUnit", .MinorUnit)
            ThisAxisNode.SetAttribute("MinorTickMark", .MinorTickMark)
            ThisAxisNode.SetAttribute("MinorUnitScale", .MinorUnitScale)
            ThisAxisNode.SetAttribute("MaximumScale", .MaximumScale)
            ThisAxisNode.SetAttribute("MaximumScaleIsAuto", IIf(.MaximumScaleIsAuto, 1, 0))
            ThisAxisNode.SetAttribute("MinimumScale", .MinimumScale)
            ThisAxisNode.SetAttribute("MinimumScaleIsAuto", IIf(.MinimumScaleIsAuto, 1, 0))
            ThisAxisNode.SetAttribute("ScaleType", .ScaleType)
            ThisAxisNode.SetAttribute("TickLabelPosition", .TickLabelPosition)
            ThisAxisNode.SetAttribute("TickLabelSpacing", .TickLabelSpacing)
            ThisAxisNode.SetAttribute("TickMarkSpacing", .TickMarkSpacing)
            ' Read through CObj so the property is resolved by late binding at run time.
            ThisAxisNode.SetAttribute("VaryByCategories", IIf(CObj(axisObj).VaryByCategories, 1, 0))

            If .HasDisplayUnitLabel Then
                ThisAxisNode.SetAttribute("HasDisplayUnitLabel", 1)
                ThisAxisNode.SetAttribute("DisplayUnit", .DisplayUnit)
                'CustomDefine，excell中没有定义常量
                If .DisplayUnit = -4114 Then
                    ThisAxisNode.SetAttribute("DisplayUnitCustom", .DisplayUnitCustom)
                End If
                ' The DisplayUnitLabel child holds only the caption.
                Dim ThisTxtNode As XmlElement = moXML.CreateElement("DisplayUnitLabel")
                ThisAxisNode.AppendChild(ThisTxtNode)
                ThisTxtNode.SetAttribute("caption", .DisplayUnitLabel.Caption)
            End If

            If .HasTitle = True Then
                Dim ThisTxtNode As XmlElement = moXML.CreateElement("title")
                ThisAxisNode.AppendChild(ThisTxtNode)
                ThisTxtNode.SetAttribute("caption", .AxisTitle.Caption)
            End If
        End With

        Dim ThisTickLblNode As XmlElement
        ' The TickLabels element is appended for every axis and carries the number formats plus a
        ' Font child when f_GetChart_Font2Xml finds non-default settings.
        ThisTickLblNode = moXML.CreateElement("TickLabels")
        ThisAxisNode.AppendChild(ThisTickLblNode)
        With axisObj.TickLabels
            ThisTickLblNode.SetAttribute("NumberFormat", .NumberFormat)
            ThisTickLblNode.SetAttribute("NumberFormatLinked", IIf(.NumberFormatLinked, 1, 0))
            ThisTickLblNode.SetAttribute("NumberFormatLocal", .NumberFormatLocal)
            f_GetChart_Font2Xml(.Font, ThisTickLblNode)
        End With

    End Sub

    ''' <summary>
    ''' Gathers font settings through f_GetFont and attaches a Font element only when at least one
    ''' non-default value was found.
    ''' </summary>
    Private Sub f_GetChart_Font2Xml(ByVal fnt As Excel.Font, ByVal ParentNode As XmlElement)
        Dim fntNode As XmlElement
        Dim fName As String, fSize As String, fForeColor As String, fstyle As String
        Dim srgb As Integer
        If fnt Is Nothing Then Exit Sub
        fntNode = moXML.CreateElement("Font")

        ' Start empty because f_GetFont only assigns what it can read; anything left empty counts
        ' as default and is not written.
        fName = ""
        fSize = ""
        fForeColor = ""
        fstyle = ""

        f_GetFont(fnt, fName, fSize, fForeColor, fstyle, srgb)

        With fntNode
            If fName <> "" Then .SetAttribute("FontName", fName)
            If fSize <> "" Then .SetAttribute("FontSize", fSize)
            If fForeColor <> "" Then
                .SetAttribute("ForeColor", fForeColor)
                ' The raw colour is written only alongside ForeColor, so a black font, blanked by
                ' f_GetFont, gets neither attribute.
                .SetAttribute("ForeColor_RGB", srgb)
            End If
            If fstyle <> "" Then .SetAttribute("FontStyle", fstyle)
        End With

        ' Nothing is appended when every value was default, for example a black font at the
        ' default size with no style.
        If fntNode.Attributes.Count = 0 Then Exit Sub
        ParentNode.AppendChild(fntNode)
    End Sub

    Private Sub f_GetFont(ByVal oFont As Excel.Font, ByRef sFontName As String, ByRef sFontSize As String, ByRef sForeColor As String, ByRef sFontStyle As String, ByRef lForeColor_RGB As Integer)
        ' Fills the ByRef outputs; a member that is DBNull is skipped and leaves its output as it
        ' was passed in.
        On Error Resume Next
        If Not IsDBNull(oFont.Name) Then sFontName = oFont.Name.ToString
        Dim i As Integer
        If Not IsDBNull(oFont.Size) Then
            ' Assigning to an Integer rounds the size with banker's rounding: 10.5 becomes "10pt"
            ' and 11.5 becomes "12pt".
            i = oFont.Size
            sFontSize = i & "pt"
        End If
        ' A size equal to cstAttFontSize is blanked so the caller writes no FontSize.
        If sFontSize = cstAttFontSize & "pt" Then sFontSize = ""
        If Not IsDBNull(oFont.Color) Then
            sForeColor = getHTMLColor(CInt(oFont.Color))
            lForeColor_RGB = oFont.Color
        End If
        If sForeColor = "#000000" Then sForeColor = ""  '黑色是默认的
        If Not IsDBNull(oFont.Bold) Then
            ' Styles are joined with a leading space: bold with italic gives "bold italic", while
            ' italic alone gives " italic".
            If oFont.Bold Then sFontStyle = "bold"
        End If
        If Not IsDBNull(oFont.Italic) Then
            If oFont.Italic Then sFontStyle = sFontStyle & " italic"
        End If
        If Not IsDBNull(oFont.Underline) Then
            ' Only an Underline value of 2 adds underline; any other value adds nothing.
            If CInt(oFont.Underline) = 2 Then
                sFontStyle = sFontStyle & " underline"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes series properties, then caption, category and value children built from the series
    ''' formula, then data labels and border.
    ''' </summary>
    Private Sub f_GetChart_Series2Xml(ByVal thisSeries As Series, ByVal seriesNode As XmlElement, ByVal sBk As String, ByRef errMsg As String)
        ' Err is cleared so the check after reading Formula sees only that read's error.
        Err.Clear()
        On Error Resume Next
        f_GetChart_SeriesProp2Xml(thisSeries, seriesNode)

        Err.Clear()
        Dim formula As String = thisSeries.Formula
        Dim arr() As String
        Dim borderObj As Border

        ' When the formula cannot be read, the three pieces come from Name and the addresses of
        ' XValues and Values instead, and no fomula attribute is written.
        If Err.Number <> 0 Then
            Err.Clear()
            ReDim arr(2)
            formula = thisSeries.Name
            arr(0) = formula
            arr(1) = CType(thisSeries.XValues, Range).Address(,,)
            arr(2) = CType(thisSeries.Values, Range).Address(,,)
        Else
            seriesNode.SetAttribute("fomula", formula)
            ' For =SERIES(Sheet1!$B$1,Sheet1!$A$2:$A$5,Sheet1!$B$2:$B$5,1), arr(0) is
            ' "=SERIES(Sheet1!$B$1", arr(1) the category range, arr(2) the value range and arr(3)
            ' "1)".
            arr = Split(formula, ",")
            ' A plain name,categories,values,order formula splits into 4 pieces, or 5 with a
            ' bubble size argument. Any more, or a piece starting with a bracket, means commas
            ' inside a bracketed range, and then the plain split does not line up with caption,
            ' categories and values.
            If UBound(arr) > 4 OrElse Left(arr(1), 1) = "(" OrElse Left(arr(2), 1) = "(" Then
                f_GetChart_ParseSeriesFormula(formula, arr)
            End If
        End If

        Dim ThisNode_CurrSeriesCptn As XmlElement = moXML.CreateElement("caption")
        seriesNode.AppendChild(ThisNode_CurrSeriesCptn)
        ' When the caption cannot be resolved, the series keeps only its caption element, with no
        ' category, values, data labels or border.
        If f_GetChart_SeriesCaption2Xml(arr(0), ThisNode_CurrSeriesCptn, sBk, errMsg) = False Then Exit Sub

        Dim ThisNode_Catagory As XmlElement = moXML.CreateElement("catagory")
        seriesNode.AppendChild(ThisNode_Catagory)
        f_GetChart_Catagory2Xml(thisSeries, arr(1), ThisNode_Catagory, sBk, errMsg)

        Dim ThisNode_xValues As XmlElement = moXML.CreateElement("values")
        seriesNode.AppendChild(ThisNode_xValues)
        f_GetChart_Values2Xml(arr(2), ThisNode_xValues, sBk, errMsg)
        '读数据标签，添加在values标签的属性中。
        f_GetChart_DataLabels2Xml(thisSeries, seriesNode)
        ' The border is written after the child elements, onto the series node itself.
        borderObj = thisSeries.Border
        If borderObj IsNot Nothing Then
            f_GetChart_Border2Xml(borderObj, seriesNode)
        End If
        ThisNode_Catagory = Nothing
        ThisNode_xValues = Nothing
        ThisNode_CurrSeriesCptn = Nothing
    End Sub

    ''' <summary>
    ''' Has no error handler; an error here returns to f_GetChart_Series2Xml, which resumes with the
    ''' border.
    ''' </summary>
    Private Sub f_GetChart_DataLabels2Xml(ByVal thisSeries As Series, ByVal seriesNode As XmlElement)
        Dim thisDL As DataLabels
        Dim thisNode As XmlElement = moXML.CreateElement("dataLabel")
        ' dataLabel is appended for every series, so ifHas 0 marks a series without labels.
        seriesNode.AppendChild(thisNode)

        With thisSeries
            thisNode.SetAttribute("ifHas", IIf(.HasDataLabels, 1, 0))
            If Not .HasDataLabels Then Exit Sub 'no dataLabels
        End With

        thisDL = thisSeries.DataLabels
        With thisDL
            thisNode.SetAttribute("NumberFormat", .NumberFormat)
            thisNode.SetAttribute("NumberFormatLinked", IIf(.NumberFormatLinked, 1, 0))
            thisNode.SetAttribute("NumberFormatLocal", .NumberFormatLocal)
            thisNode.SetAttribute("Orientation", .Orientation)
            thisNode.SetAttribute("Position", .Position)
            thisNode.SetAttribute("ShowBubbleSize", IIf(.ShowBubbleSize, 1, 0))
            thisNode.SetAttribute("ShowCategoryName", IIf(.ShowCategoryName, 1, 0))
            thisNode.SetAttribute("ShowLegendKey", IIf(.ShowLegendKey, 1, 0))
            thisNode.SetAttribute("ShowPercentage", IIf(.ShowPercentage, 1, 0))
            thisNode.SetAttribute("ShowSeriesName", IIf(.ShowSeriesName, 1, 0))
            thisNode.SetAttribute("ShowValue", IIf(.ShowValue, 1, 0))
            thisNode.SetAttribute("Separator", .Separator)
        End With

        ' The label font, fill and border are added last, onto the same dataLabel element.
        f_GetChart_TextAreaProp(thisDL, thisNode)
    End Sub

    ''' <summary>
    ''' Rewrites arr(1) and arr(2) for formulas whose ranges contain commas; arr(0) and any later
    ''' elements stay as the plain comma split left them.
    ''' </summary>
    Private Sub f_GetChart_ParseSeriesFormula(ByVal formula As String, ByRef arr() As String)
        '转化公式为3个数组，解析caption labels
        arr = Split(formula, ",")
        Dim thisInt As Integer
        thisInt = InStr(formula, ",")
        Dim thisInt2 As Integer
        thisInt2 = InStrRev(formula, ",")
        Dim ss As String
        ' ss is everything between the first and last comma; for
        ' =SERIES(Sheet1!$B$1,(Sheet1!$A$2,Sheet1!$A$4),(Sheet1!$B$2,Sheet1!$B$4),1) it is
        ' "(Sheet1!$A$2,Sheet1!$A$4),(Sheet1!$B$2,Sheet1!$B$4)".
        ss = Mid(formula, thisInt + 1, thisInt2 - thisInt - 1)
        If Left(ss, 1) = "(" Then
            ' In that example ")," is found at 25, arr(1) becomes "Sheet1!$A$2,Sheet1!$A$4"
            ' without brackets, and thisInt moves on to the comma at 26.
            thisInt = InStr(ss, "),")
            arr(1) = Mid(ss, 2, thisInt - 2)
            thisInt = thisInt + 1
        Else
            thisInt = InStr(ss, ",")
        End If

        ' When the separating comma is one character before the end of ss, arr(2) is set empty.
        If thisInt + 1 = Len(ss) Then

            arr(2) = ""
        Else
            ss = Mid(ss, thisInt + 1)
            ' In the example the remainder "(Sheet1!$B$2,Sheet1!$B$4)" loses its outer brackets,
            ' leaving "Sheet1!$B$2,Sheet1!$B$4".
            If Left(ss, 1) = "(" Then
                arr(2) = Mid(ss, 2, Len(ss) - 2)
            Else
                arr(2) = ss
            End If

        End If

    End Sub
#End Region
End Module
