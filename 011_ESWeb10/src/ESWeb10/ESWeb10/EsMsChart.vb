' Turns each chart definition in a report template's XML into a PNG file with the ASP.NET chart
' control, translating Excel chart types, markers, tick marks, borders and number formats into the
' control's own settings. ExportChartImages walks the chart nodes and hands each one to
' ExprotOneChartImage. That routine builds a chart, adds one series per datasource/series node
' through ExportOneSeries, then applies title, axes and legend before sizing and saving the image.
' Series data comes from mArrV, a per-sheet table of cell records, read through the sheet, row and
' column ranges in the XML. The format object and template root are cached in thread-static fields
' so getValues can look up number formats and date flags, and either entry point must set them
' before series are read.
Imports System.Drawing
Imports ESWeb10.Resources

Namespace ESWeb10.ESWeb10

''' <summary>
''' Renders chart elements from a report template into PNG files with MS Chart. The error text and
''' the cached format and template are kept per thread and persist between its calls.
''' </summary>
Public Class EsMsChart
    ''' <summary>
    ''' Number-format source that getValues uses for value ranges. It is replaced only when a caller
    ''' passes a non-Nothing object, so a later call without one reuses the object from the previous
    ''' call on the same thread.
    ''' </summary>
    <ThreadStatic> Shared m_oEsFormat As esFormat
    ''' <summary>
    ''' Template root that getValues searches for the ts/t/f entry covering a range's first cell, to
    ''' decide whether the range holds dates. Like m_oEsFormat, it keeps the last non-Nothing value
    ''' passed on this thread.
    ''' </summary>
    <ThreadStatic> Shared m_oTpRoot As Xml.XmlElement

    ''' <summary>
    ''' Text of the last failure in ExportChartImages, cleared at the start of each call; callers
    ''' read it after a False return.
    ''' </summary>
    <ThreadStatic> Public Shared m_sErr As String = ""
    ''' <summary>
    ''' Lookup from OWC chart-type codes to Excel chart types. It is not thread-static, so all
    ''' threads share it. InitOwCType fills it once, and it is touched only inside owCType2xlType's
    ''' lock on the dictionary itself.
    ''' </summary>
    Shared m_hOwcChartTypes As New Generic.Dictionary(Of String, Excel.XlChartType)

    ''' <summary>
    ''' Renders every child of ChartsNode and returns True, or returns False with m_sErr set as soon
    ''' as one chart throws. Charts before the failing one are already saved and later ones are not
    ''' attempted. A Nothing or childless node counts as success.
    ''' </summary>
    Public Shared Function ExportChartImages(ByVal ChartsNode As Xml.XmlElement, ByVal arrTotal As ArrayList, ByVal esFormat As ESFormat, ByVal tpRoot As Xml.XmlElement) As Boolean
        ' The context is cached before the early returns, so even a call with nothing to draw
        ' updates what later calls on this thread will use.
        If esFormat IsNot Nothing Then m_oEsFormat = esFormat
        If tpRoot IsNot Nothing Then m_oTpRoot = tpRoot
        m_sErr = ""
        If ChartsNode Is Nothing Then Return True
        If ChartsNode.ChildNodes.Count = 0 Then Return True
        Try
            ' Each child is cast to XmlElement, so the charts node is expected to hold element
            ' children only; each chart is built and saved on its own.
            For Each oNode As Xml.XmlElement In ChartsNode
                ExprotOneChartImage(oNode, arrTotal)
            Next
            Return True
        Catch ex As Exception
            ' The full exception text, stack trace included, is kept. One recognised load failure,
            ' a TypeLoadException whose text mentions both mscorlib and System.DateTimeOffset, is
            ' replaced by a resource message.
            m_sErr = ex.ToString
            If m_sErr.IndexOf("System.TypeLoadException") >= 0 Then
                If (m_sErr.IndexOf("mscorlib") >= 0 AndAlso m_sErr.IndexOf("System.DateTimeOffset") >= 0) Then
                    m_sErr = res.S24588
                End If
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True for Pie and Doughnut series. Elsewhere these get their own chart areas, start angles,
    ''' ring sizes and pie label styles.
    ''' </summary>
    Private Shared Function IsPieOrDoughnutChart(ChartType As System.Web.UI.DataVisualization.Charting.SeriesChartType) As Boolean
        If ChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Pie _
            OrElse ChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Doughnut Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' True for plain Column alone; stacked columns and bars skip the point-width calculation in
    ''' ExportChartGroup.
    ''' </summary>
    Private Shared Function IsColoumnChart(ChartType As System.Web.UI.DataVisualization.Charting.SeriesChartType) As Boolean
        Return (ChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Column)
    End Function
    ''' <summary>
    ''' Builds one chart from a chart node and saves it as PNG to the path in its fileName
    ''' attribute. Series are added first because they decide the 3D flags and may replace the chart
    ''' areas; the image size is set just before saving. The optional context arguments allow direct
    ''' calls outside ExportChartImages, with the same caching rule.
    ''' </summary>
    Shared Shadows Sub ExprotOneChartImage(ByVal ChartNode As Xml.XmlElement, ByVal mArrV As ArrayList _
                                           , Optional ByVal esFormat As ESFormat = Nothing, Optional ByVal tpRoot As Xml.XmlElement = Nothing)
        If esFormat IsNot Nothing Then m_oEsFormat = esFormat
        If tpRoot IsNot Nothing Then m_oTpRoot = tpRoot

        Dim chartarea As System.Web.UI.DataVisualization.Charting.ChartArea
        ' The Using block disposes the chart control after the image is written, and also when an
        ' exception escapes.
        Using chart As New System.Web.UI.DataVisualization.Charting.Chart
        chartarea = chart.ChartAreas.Add("DefaultArea")

        ' Rounded corners use the Emboss skin. Otherwise a Border element is applied, and without
        ' one the chart gets a solid grey border with alpha 64.
        If GetXmlAttrBool(ChartNode, "RoundedCorners", False) = True Then
            chart.BorderSkin.SkinStyle = System.Web.UI.DataVisualization.Charting.BorderSkinStyle.Emboss
        Else
            ' VB passes these properties ByRef by copying them in and writing them back after the
            ' call, so SetBorder updates the chart directly. When it returns False it has assigned
            ' nothing.
            If SetBorder(ChartNode, chart.BorderlineWidth, chart.BorderlineDashStyle, chart.BorderlineColor) = False Then
                chart.BorderlineDashStyle = Web.UI.DataVisualization.Charting.ChartDashStyle.Solid
                chart.BorderlineColor = Color.FromArgb(64, 64, 64, 64)
            End If
        End If

        Dim bgColor As String = GetXmlAttrStr(ChartNode, "bgColor", "")
        ' Colours are HTML colour strings read by ColorTranslator.FromHtml, such as "#FFFFFF" or a
        ' colour name.
        If String.IsNullOrEmpty(bgColor) = False Then chart.BackColor = Drawing.ColorTranslator.FromHtml(bgColor)

        Dim bgColorPlot As String = GetXmlAttrStr(ChartNode, "bgColorPlot", "")
        ' The plot area takes bgColorPlot when given and otherwise falls back to bgColor, so a
        ' chart with only bgColor gets one uniform colour. With neither, the control's defaults
        ' stay.
        If String.IsNullOrEmpty(bgColorPlot) = False OrElse String.IsNullOrEmpty(bgColor) = False Then
            chartarea.BackColor = Drawing.ColorTranslator.FromHtml(IIf(String.IsNullOrEmpty(bgColorPlot), bgColor, bgColorPlot))
        End If

        Dim serialNodes As Xml.XmlNodeList = ChartNode.SelectNodes("datasource/series")
        Dim bIs3D As Boolean = False
        Dim bArea3DStyleIsClustered As Boolean = False

        Dim iTotalCharType As Integer
        ' A ChartType attribute is taken as an Excel chart type as it stands. Without the
        ' attribute, the chartType element must exist; its text is an OWC code converted through
        ' the shared table. If that text is not numeric, the chart-level type stays 0.
        If ChartNode.HasAttribute("ChartType") Then
            iTotalCharType = ChartNode.GetAttribute("ChartType")
        Else
            Dim oChartTypeNode As Xml.XmlElement = ChartNode.SelectSingleNode("chartType")
            If IsNumeric(oChartTypeNode.InnerText) Then
                iTotalCharType = oChartTypeNode.InnerText
                iTotalCharType = owCType2xlType(iTotalCharType)
            End If
        End If

        Dim idx As Integer = 0
        ' Blank-cell handling for value ranges, 1 when the attribute is absent; getValues only
        ' tells xlNotPlotted apart from every other value.
        Dim iDisplayBlanksAs As Excel.XlDisplayBlanksAs = GetXmlAttrInt(ChartNode, "DisplayBlanksAs", 1)
        ' idx is the series' position among the datasource/series nodes. It drives marker cycling,
        ' the per-series pie areas and the doughnut ring sizes.
        For Each oNodeSer As Xml.XmlElement In serialNodes
            ExportOneSeries(chart, oNodeSer, mArrV, idx, serialNodes.Count, iTotalCharType _
                        , iDisplayBlanksAs, bIs3D, bArea3DStyleIsClustered)
            idx += 1
        Next

        ' Applied only after every series has been seen, because any one series may switch these
        ' on and none switches them off; one 3D series makes the whole area 3D.
        If bIs3D Then chartarea.Area3DStyle.Enable3D = True
        If (bArea3DStyleIsClustered) Then chartarea.Area3DStyle.IsClustered = True

        ExportTitle(chart, ChartNode)

        ExportAxes(chartarea, ChartNode)

        ExportLegend(chart, ChartNode)
        ' Width and height are in points and converted to pixels, so both attributes must be
        ' present. A zero or negative result falls back to 100 pixels.
        Dim iWidth As Integer = Pt2Px(CSng(ChartNode.Attributes("width").Value))
        Dim iHeight As Integer = Pt2Px(CSng(ChartNode.Attributes("height").Value))
        If iWidth <= 0 Then iWidth = 100
        If iHeight <= 0 Then iHeight = 100
        chart.Width = iWidth
        chart.Height = iHeight

        chart.SaveImage(ChartNode.GetAttribute("fileName"), System.Web.UI.DataVisualization.Charting.ChartImageFormat.Png)
        End Using
    End Sub
    ''' <summary>
    ''' Adds one series from a datasource/series node. It resolves the caption, maps the chart type,
    ''' gives several pies or doughnuts nested areas, reads categories and values from the cell
    ''' table, then applies data labels, chart-group sizing and the border. is3D and
    ''' Area3DStyleIsClustered are only ever set to True here, so they accumulate across the
    ''' caller's loop.
    ''' </summary>
    Private Shared Sub ExportOneSeries(ByVal chartCtl As Web.UI.DataVisualization.Charting.Chart _
            , ByVal seriesNode As Xml.XmlElement, ByVal mArrV As ArrayList, ByVal idx As Integer, ByVal seriesCount As Integer _
            , ByVal totalChartType As Integer, ByVal displayBlanksAs As Excel.XlDisplayBlanksAs _
            , ByRef is3D As Boolean, ByRef Area3DStyleIsClustered As Boolean)
        Dim oNodeCaption As Xml.XmlElement = seriesNode.SelectSingleNode("caption")

        Dim serial As Web.UI.DataVisualization.Charting.Series
        Dim sTitle As String = ""
        ' Caption type 0 is a cell reference. The 1-based sheet becomes the index into mArrV, and
        ' r1 and c1 index the row and column collections as given. Any other type uses the
        ' element's text.
        If GetXmlAttrInt(oNodeCaption, "type", 1) = 0 Then
            sTitle = mArrV(oNodeCaption.GetAttribute("sheet") - 1)(oNodeCaption.GetAttribute("r1"))(oNodeCaption.GetAttribute("c1")).item("v")
        Else
            sTitle = oNodeCaption.InnerText
        End If
        If String.IsNullOrEmpty(sTitle) = False Then sTitle = Trim(sTitle)
        serial = chartCtl.Series.Add(sTitle)
        ' With indexed X values, points are placed by position, so text categories and repeated
        ' labels each get their own slot.
        serial.IsXValueIndexed = True
        Dim itype As Integer = 0
        ' A ChartType attribute on the series overrides the chart-level type, so one chart can mix
        ' series types.
        If seriesNode.HasAttribute("ChartType") Then
            itype = seriesNode.GetAttribute("ChartType")
        Else
            itype = totalChartType
        End If
        Dim bExploredPie As Boolean = False
        Dim bShowMarker As Boolean = False
        Dim blIs3D As Boolean = False
        Dim blArea3DStyleIsClustered As Boolean = False
        ' Uses fresh locals so that a 2D series cannot clear flags that an earlier 3D series set
        ' on the caller's variables.
        SetSerisPropByXlChartType(itype, blIs3D, serial, blArea3DStyleIsClustered, bExploredPie, bShowMarker)
        If blIs3D = True Then is3D = True
        If blArea3DStyleIsClustered = True Then Area3DStyleIsClustered = True
        ' Marker settings are applied when the type mapping asks for markers; MarkerSize is in
        ' points, defaults to 7 and is converted to pixels.
        If bShowMarker Then
            serial("ShowMarkerLines") = True
            serial.MarkerStyle = XlMarkerStyle2MarkerStyle(seriesNode, idx)
            serial.MarkerSize = Pt2Px(GetXmlAttrInt(seriesNode, "MarkerSize", 7))
        End If

        ' Line and Spline series get a 2.25-point line in pixels. The test uses the type already
        ' set on the series, so scatter types mapped to Line or Spline get it too.
        If serial.ChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Line OrElse serial.ChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Spline Then
            serial.BorderWidth = Pt2Px(2.25)
        End If

        '多个饼图或多个圆环图放到不同的Area
        If (seriesCount > 1 AndAlso IsPieOrDoughnutChart(serial.ChartType)) Then
            ' The first series clears all areas, which drops DefaultArea. Each pie series then
            ' gets its own full-size area named AREA plus its index, and the areas are stacked on
            ' top of one another.
            If idx = 0 Then chartCtl.ChartAreas.Clear()
            ' iTotalSize is the share of the radius that the rings take up: 100 for pies, and for
            ' doughnuts 100 minus the group's DoughnutHoleSize.
            Dim iTotalSize As Integer = 100
            If serial.ChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Doughnut Then
                Dim chartGroupsRootNode As Xml.XmlElement = seriesNode.ParentNode.ParentNode.SelectSingleNode("ChartGroups/ChartGroup[@type=" & IIf(serial.ChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Pie, Excel.XlChartGroupsType.PieGroups, Excel.XlChartGroupsType.DoughnutGroups) & "]")
                iTotalSize = 100 - GetXmlAttrInt(chartGroupsRootNode, "DoughnutHoleSize", 0)
            End If
            ' Each later series shrinks by one ring width so the charts nest. Example: two
            ' doughnut series with DoughnutHoleSize 50 give iTotalSize 50 and a ring width of 25.
            ' Series 0 plots at 100 percent; series 1 plots at 75 percent, offset by (100 - 75) /
            ' 2 = 12.5 on both axes.
            Dim iSingleRealSize As Single = CSng(iTotalSize / seriesCount)
            Dim iCurWidthPercent As Single = 100
            iCurWidthPercent = iCurWidthPercent - (iSingleRealSize * idx)
            Dim ca As New Web.UI.DataVisualization.Charting.ChartArea("AREA" & idx)
            ca.Position = New System.Web.UI.DataVisualization.Charting.ElementPosition(0, 0, 100, 100)
            ca.InnerPlotPosition = New System.Web.UI.DataVisualization.Charting.ElementPosition((100 - iCurWidthPercent) / 2, (100 - iCurWidthPercent) / 2, iCurWidthPercent, iCurWidthPercent)
            ' Transparent backgrounds let the areas stacked on top still show the larger rings of
            ' the areas beneath them.
            ca.BackColor = Color.Transparent
            chartCtl.ChartAreas.Add(ca)
            serial.ChartArea = "AREA" & idx
        End If

        ' Categories are read first because value reading may remove a category whose value is
        ' skipped, which keeps both lists aligned index by index.
        Dim arrCatagrory As New ArrayList
        Dim oNodesC As Xml.XmlNodeList = seriesNode.SelectNodes("catagory/item")
        For Each oNodeC As Xml.XmlElement In oNodesC
            getValues(oNodeC, mArrV, "catagory", arrCatagrory, Nothing)
        Next
        Dim arrValues As New ArrayList
        oNodesC = seriesNode.SelectNodes("values/item")
        Dim sDataLabelNumberFormat As String = ""
        Dim sDataLabelNumberFormatLocal As String = ""
        ' The source cells' number format comes back through the ByRef arguments. With several
        ' value items, the last item that sets it wins.
        For Each oNodeC As Xml.XmlElement In oNodesC
            getValues(oNodeC, mArrV, "value", arrCatagrory, arrValues _
                      , displayBlanksAs, sDataLabelNumberFormat, sDataLabelNumberFormatLocal)
        Next
        ' Lists of different lengths are cut to the shorter before binding. Example: 5 categories
        ' and 4 values bind the first 4 categories with all 4 values. Without categories the
        ' values are bound by index alone, and with both lists empty no points are added.
        If arrCatagrory.Count > 0 Then
            If arrCatagrory.Count > arrValues.Count Then
                serial.Points.DataBindXY(arrCatagrory.GetRange(0, arrValues.Count), arrValues)
            ElseIf arrCatagrory.Count < arrValues.Count Then
                serial.Points.DataBindXY(arrCatagrory, arrValues.GetRange(0, arrCatagrory.Count))
            Else
                serial.Points.DataBindXY(arrCatagrory, arrValues)
            End If
        ElseIf arrValues.Count > 0 Then
            serial.Points.DataBindY(arrValues)
        End If

        ' Exploded pie and doughnut types set the Exploded property on each point, which can only
        ' happen after binding has created the points.
        If bExploredPie Then
            For Each Point As Web.UI.DataVisualization.Charting.DataPoint In serial.Points
                Point("Exploded") = True
            Next
        End If

        Dim oDataLabelNode As Xml.XmlElement = seriesNode.SelectSingleNode("dataLabel")
        ' ExportDataLabel receives the format read from the source cells and uses it when the
        ' label node marks its number format as linked.
        ExportDataLabel(oDataLabelNode, serial, sDataLabelNumberFormat, sDataLabelNumberFormatLocal)

        ' Leader lines are shown by giving pie labels a black connecting-line colour.
        If GetXmlAttrBool(seriesNode, "HasLeaderLines", False) Then
            serial("PieLineColor") = Drawing.Color.Black.ToArgb
        End If
        ' AxisGroup 2 plots the series on the secondary Y axis; ExportAxis sets that axis up from
        ' the axis node that has the same AxisGroup.
        If GetXmlAttrInt(seriesNode, "AxisGroup", 1) = 2 Then
            serial.YAxisType = System.Web.UI.DataVisualization.Charting.AxisType.Secondary
        End If

        'ChartGroup
        oDataLabelNode = seriesNode.ParentNode.ParentNode.SelectSingleNode("ChartGroups")
        ' ChartGroups is looked up on the series node's grandparent, the element holding
        ' datasource. The series' parent is passed so that column sizing can count sibling series.
        If oDataLabelNode IsNot Nothing Then
            ExportChartGroup(serial, oDataLabelNode, seriesNode.ParentNode, idx, seriesCount, totalChartType)
        End If

        ' The series border is applied last. Without a Border element, the series keeps the width
        ' set above, such as the line width for Line and Spline.
        SetBorder(seriesNode, serial.BorderWidth, serial.BorderDashStyle, serial.BorderColor)
    End Sub
    ''' <summary>
    ''' Maps a series' Excel marker style to a chart-control marker, with Diamond as the fallback; a
    ''' missing attribute reads as -4105.
    ''' </summary>
    Private Shared Function XlMarkerStyle2MarkerStyle(ByVal seriesNode As Xml.XmlElement, ByVal idx As Integer) As System.Web.UI.DataVisualization.Charting.MarkerStyle
        XlMarkerStyle2MarkerStyle = System.Web.UI.DataVisualization.Charting.MarkerStyle.Diamond
        Dim xlMarkerStyle As Excel.XlMarkerStyle = GetXmlAttrInt(seriesNode, "MarkerStyle", -4105)
        ' The automatic style cycles a fixed list by series index so neighbouring series differ.
        ' Example: idx 12 gives 12 Mod 10 = 2, Triangle. idx 7 lands on None, so the eighth series
        ' shows no marker.
        If xlMarkerStyle = Excel.XlMarkerStyle.xlMarkerStyleAutomatic Then
            Dim arrDefaultDCStyles() As System.Web.UI.DataVisualization.Charting.MarkerStyle = {Web.UI.DataVisualization.Charting.MarkerStyle.Diamond _
                                                                        , Web.UI.DataVisualization.Charting.MarkerStyle.Square _
                                                                        , Web.UI.DataVisualization.Charting.MarkerStyle.Triangle _
                                                                        , Web.UI.DataVisualization.Charting.MarkerStyle.Cross _
                                                                        , Web.UI.DataVisualization.Charting.MarkerStyle.Star4 _
                                                                        , Web.UI.DataVisualization.Charting.MarkerStyle.Circle _
                                                                        , Web.UI.DataVisualization.Charting.MarkerStyle.Cross _
                                                                        , Web.UI.DataVisualization.Charting.MarkerStyle.None _
                                                                        , Web.UI.DataVisualization.Charting.MarkerStyle.Star5 _
                                                                        , Web.UI.DataVisualization.Charting.MarkerStyle.Star6}
            XlMarkerStyle2MarkerStyle = arrDefaultDCStyles(idx Mod arrDefaultDCStyles.Length)
        Else
            ' Dash, Dot, Picture and Plus have no assignment, so they keep the Diamond fallback,
            ' as do values without a case.
            Select Case xlMarkerStyle
                Case Excel.XlMarkerStyle.xlMarkerStyleCircle
                    XlMarkerStyle2MarkerStyle = System.Web.UI.DataVisualization.Charting.MarkerStyle.Circle
                Case Excel.XlMarkerStyle.xlMarkerStyleDash
                Case Excel.XlMarkerStyle.xlMarkerStyleDiamond
                    XlMarkerStyle2MarkerStyle = System.Web.UI.DataVisualization.Charting.MarkerStyle.Diamond
                Case Excel.XlMarkerStyle.xlMarkerStyleDot
                Case Excel.XlMarkerStyle.xlMarkerStyleNone
                    XlMarkerStyle2MarkerStyle = System.Web.UI.DataVisualization.Charting.MarkerStyle.None
                Case Excel.XlMarkerStyle.xlMarkerStylePicture
                Case Excel.XlMarkerStyle.xlMarkerStylePlus
                Case Excel.XlMarkerStyle.xlMarkerStyleSquare
                    XlMarkerStyle2MarkerStyle = System.Web.UI.DataVisualization.Charting.MarkerStyle.Square
                Case Excel.XlMarkerStyle.xlMarkerStyleStar
                    XlMarkerStyle2MarkerStyle = System.Web.UI.DataVisualization.Charting.MarkerStyle.Star4
                Case Excel.XlMarkerStyle.xlMarkerStyleTriangle
                    XlMarkerStyle2MarkerStyle = System.Web.UI.DataVisualization.Charting.MarkerStyle.Triangle
                Case Excel.XlMarkerStyle.xlMarkerStyleX
                    XlMarkerStyle2MarkerStyle = System.Web.UI.DataVisualization.Charting.MarkerStyle.Cross
            End Select
        End If
    End Function
    ''' <summary>
    ''' Applies the ChartGroup settings that depend on series type: start angle and ring size for
    ''' pies and doughnuts, point width for plain columns. Other types, or a missing group of the
    ''' needed type, leave the series unchanged.
    ''' </summary>
    Private Shared Sub ExportChartGroup(seri As Web.UI.DataVisualization.Charting.Series, ByVal chartGroupsRoot As Xml.XmlElement _
                                        , seriesParentNode As Xml.XmlElement _
                                        , ByVal idx As Integer, ByVal seriesCount As Integer, ByVal totalChartType As Integer)
        Dim oChartGroupNode As Xml.XmlElement

        If IsPieOrDoughnutChart(seri.ChartType) Then
            ' The group is chosen by its type attribute, the PieGroups or DoughnutGroups value
            ' according to the series type.
            oChartGroupNode = chartGroupsRoot.SelectSingleNode("ChartGroup[@type=" & IIf(seri.ChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Pie, Excel.XlChartGroupsType.PieGroups, Excel.XlChartGroupsType.DoughnutGroups) & "]")
            If oChartGroupNode Is Nothing Then Return
            Dim iFirstSliceAngle As Integer = GetXmlAttrInt(oChartGroupNode, "FirstSliceAngle", 0)
            ' Shifts the group's first-slice angle by 270 degrees to get the control's start
            ' angle. Example: 0 gives 270 and 30 gives 300. An angle of 90 gives 0, which is not
            ' set, so the control's default remains.
            iFirstSliceAngle = (iFirstSliceAngle + 270) Mod 360
            If iFirstSliceAngle > 0 AndAlso iFirstSliceAngle < 360 Then seri("PieStartAngle") = iFirstSliceAngle
            If seri.ChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Doughnut Then
                Dim iDoughnutHoleSize As Integer = 100
                ' What remains is the ring share. With several series, each ring is rescaled
                ' against its own shrunken area from ExportOneSeries. Example: DoughnutHoleSize 50
                ' and two series give a share of 25. Series 0 gets 25 * (100 / 100) = 25; series 1
                ' gets 25 * (100 / 75), about 33, which is again 25 percent of the full chart.
                iDoughnutHoleSize = 100 - GetXmlAttrInt(oChartGroupNode, "DoughnutHoleSize", 0)
                If seriesCount > 1 Then
                    Dim iSingleRealSize As Single = CSng(iDoughnutHoleSize / seriesCount)
                    iDoughnutHoleSize = CInt(iSingleRealSize * (100 / (100 - iSingleRealSize * idx)))
                End If
                ' A value of 0 or less, or 100 or more, is not set, so the control's own radius
                ' applies.
                If iDoughnutHoleSize > 0 And iDoughnutHoleSize < 100 Then seri("DoughnutRadius") = iDoughnutHoleSize
            End If
        ElseIf IsColoumnChart(seri.ChartType) Then
            ' Columns use the ChartGroup whose type attribute is 3.
            oChartGroupNode = chartGroupsRoot.SelectSingleNode("ChartGroup[@type=" & 3 & "]")
            If oChartGroupNode Is Nothing Then Return
            Dim iOverlap As Integer = GetXmlAttrInt(oChartGroupNode, "Overlap", 0)
            Dim dwith As Double = 0.4
            ' Counts the sibling series whose own ChartType is one of the clustered column or bar
            ' types; these share each category slot.
            Dim itemIdx As Integer = seriesParentNode.SelectNodes("series[@ChartType=" & Excel.XlChartType.xlColumnClustered & " or @ChartType=" & Excel.XlChartType.xlCylinderColClustered & " or @ChartType=" & Excel.XlChartType.xlConeColClustered & " or @ChartType=" & Excel.XlChartType.xlPyramidColClustered & " or @ChartType=" & Excel.XlChartType.xlBarClustered & " or @ChartType=" & Excel.XlChartType.xl3DBarClustered & " or @ChartType=" & Excel.XlChartType.xlCylinderBarClustered & " or @ChartType=" & Excel.XlChartType.xlConeBarClustered & " or @ChartType=" & Excel.XlChartType.xlPyramidBarClustered & "]").Count
            ' Series without their own ChartType take a clustered chart-level type and are counted too.
            If Array.IndexOf({Excel.XlChartType.xlColumnClustered, Excel.XlChartType.xlCylinderColClustered, Excel.XlChartType.xlConeColClustered,
                Excel.XlChartType.xlPyramidColClustered, Excel.XlChartType.xlBarClustered, Excel.XlChartType.xl3DBarClustered,
                Excel.XlChartType.xlCylinderBarClustered, Excel.XlChartType.xlConeBarClustered, Excel.XlChartType.xlPyramidBarClustered},
                CType(totalChartType, Excel.XlChartType)) >= 0 Then itemIdx += seriesParentNode.SelectNodes("series[not(@ChartType)]").Count
            ' Splits the slot into one bar per counted series plus a gap of GapWidth percent of a
            ' bar (default 150), and gives this series their combined width. Example: 3 counted
            ' series with GapWidth 150 give 1 / (3 + 1.5) = 0.222 per bar, so PointWidth is 0.667.
            dwith = 1 / (itemIdx + GetXmlAttrInt(oChartGroupNode, "GapWidth", 150) / 100)
            seri("PointWidth") = dwith * itemIdx
        End If
    End Sub

    ''' <summary>
    ''' Turns a dataLabel node into a label template. With no node, or ifHas false, labels stay off,
    ''' and pie or doughnut series also get their pie labels disabled. Otherwise the enabled parts
    ''' are joined with the separator in a fixed order (series name, category, value, percentage),
    ''' then position and font are applied.
    ''' </summary>
    Private Shared Sub ExportDataLabel(node As Xml.XmlElement, seri As Web.UI.DataVisualization.Charting.Series _
                                       , ByVal numberFormat As String, ByVal numberFormatLocal As String)
        If node Is Nothing OrElse GetXmlAttrBool(node, "ifHas", False) = False Then
            If (seri.ChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Pie _
                    OrElse seri.ChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Doughnut) Then
                seri("PieLabelStyle") = "Disabled"
            End If
            Return
        End If
        ' Switched on first so that plain values show even when no template is assigned below.
        seri.IsValueShownAsLabel = True
        Dim sLable As String = ""
        Dim sSep As String = GetXmlAttrStr(node, "Separator", "")
        ' #SER, #VALX, #VAL and #PERCENT are chart-control keywords for series name, X value, Y
        ' value and percentage. Each one is passed with the separator to f_appItemToList, which
        ' builds sLable.
        If GetXmlAttrBool(node, "ShowSeriesName", False) = True Then f_appItemToList("#SER", sLable, sSep, False)
        If GetXmlAttrBool(node, "ShowCategoryName", False) = True Then f_appItemToList("#VALX", sLable, sSep, False)
        If GetXmlAttrBool(node, "ShowValue", False) = True Then
            Dim sLable_Value As String = "#VAL"
            ' When the label is not linked to its source, its own NumberFormat attributes replace
            ' the format read from the cells.
            If GetXmlAttrBool(node, "NumberFormatLinked", False) = False Then
                numberFormat = GetXmlAttrStr(node, "NumberFormat", "")
                numberFormatLocal = GetXmlAttrStr(node, "NumberFormatLocal", "")
            End If
            ' A converted format is appended in braces; for example "0.00%" turns the value part
            ' into #VAL{P2}.
            Dim sLabelFormat As String = XlFormat2MsChartFormat(numberFormat, numberFormatLocal)
            If String.IsNullOrEmpty(sLabelFormat) = False Then
                sLable_Value = sLable_Value & "{" & sLabelFormat & "}"
            End If
            f_appItemToList(sLable_Value, sLable, sSep, False)
        End If
        ' Percentages always use P0 whole numbers, whatever format the value part has.
        If GetXmlAttrBool(node, "ShowPercentage", False) = True Then f_appItemToList("#PERCENT{P0}", sLable, sSep, False)

        ' A template that is just #VAL is not assigned, because IsValueShownAsLabel already shows
        ' plain values. For pies and doughnuts with a custom template, each point's legend text is
        ' pinned to its axis label.
        If String.IsNullOrEmpty(sLable) = False AndAlso sLable <> "#VAL" Then
            seri.Label = sLable
            If IsPieOrDoughnutChart(seri.ChartType) Then
                For Each poit As Web.UI.DataVisualization.Charting.DataPoint In seri.Points
                    poit.LegendText = poit.AxisLabel
                Next
            End If
        End If
        SetDataLabelPosition(node, seri)
        Dim labelFont As Drawing.Font
        Dim foreColor As Drawing.Color
        ' The font is set only when the node has a Font child, and it is set point by point.
        ' Without a Font child, label fonts stay as the control sets them.
        If Not (node.SelectSingleNode("Font") Is Nothing) Then
            foreColor = Drawing.Color.Black
            labelFont = ExportFont(node, foreColor)
            For Each poit As Web.UI.DataVisualization.Charting.DataPoint In seri.Points
                poit.Font = labelFont
                poit.LabelForeColor = foreColor
            Next
        End If
    End Sub
    ''' <summary>
    ''' Chooses a label placement from the dataLabel Position code (default 5) for three groups of
    ''' series types and writes it to the matching custom property. Codes without an entry, and
    ''' other series types, leave placement alone.
    ''' </summary>
    Private Shared Sub SetDataLabelPosition(dlNode As Xml.XmlElement, seri As Web.UI.DataVisualization.Charting.Series)
        Dim iDLLabelPosition As Integer = GetXmlAttrInt(dlNode, "Position", 5)
        Dim xlDLPosition As String = ""
        Select Case seri.ChartType
            Case Web.UI.DataVisualization.Charting.SeriesChartType.Pie _
                , Web.UI.DataVisualization.Charting.SeriesChartType.Doughnut
                ' For pies, -4108, 7 and 3 give Inside and 2 gives Outside; 5 and any other code
                ' leave PieLabelStyle unset.
                Select Case iDLLabelPosition
                    Case -4108, 7
                        xlDLPosition = "Inside"
                    Case 3
                        xlDLPosition = "Inside"
                    Case 2
                        xlDLPosition = "Outside"
                    Case 5

                End Select
                If String.IsNullOrEmpty(xlDLPosition) = False Then seri("PieLabelStyle") = xlDLPosition
            Case Web.UI.DataVisualization.Charting.SeriesChartType.Bar
                ' For bars, -4108 and 7 give Center, -4131 and 6 give Left, and -4152 gives Right;
                ' 2 and other codes set nothing.
                Select Case iDLLabelPosition
                    Case -4108
                        xlDLPosition = "Center"
                    Case 7
                        xlDLPosition = "Center"
                    Case -4131
                        xlDLPosition = "Left"
                    Case 6
                        xlDLPosition = "Left"
                    Case 2
                    Case -4152
                        xlDLPosition = "Right"
                End Select
                If String.IsNullOrEmpty(xlDLPosition) = False Then seri("BarLabelStyle") = xlDLPosition
            Case Web.UI.DataVisualization.Charting.SeriesChartType.Point, Web.UI.DataVisualization.Charting.SeriesChartType.Column _
                , Web.UI.DataVisualization.Charting.SeriesChartType.Bubble _
                , Web.UI.DataVisualization.Charting.SeriesChartType.Line _
                , Web.UI.DataVisualization.Charting.SeriesChartType.Spline _
                , Web.UI.DataVisualization.Charting.SeriesChartType.StepLine _
                , Web.UI.DataVisualization.Charting.SeriesChartType.Area _
                , Web.UI.DataVisualization.Charting.SeriesChartType.SplineArea _
                , Web.UI.DataVisualization.Charting.SeriesChartType.Range _
                , Web.UI.DataVisualization.Charting.SeriesChartType.SplineRange _
                , Web.UI.DataVisualization.Charting.SeriesChartType.Radar _
                , Web.UI.DataVisualization.Charting.SeriesChartType.Polar
                xlDLPosition = ""
                ' For point, column, bubble, line, area, range, radar and polar series, 0 and 2
                ' give Top, 1, 3 and 4 give Bottom, and -4108 gives Center.
                Select Case iDLLabelPosition
                    Case 0
                        xlDLPosition = "Top"
                    Case 1
                        xlDLPosition = "Bottom"
                    Case 4
                        xlDLPosition = "Bottom"
                    Case 3
                        xlDLPosition = "Bottom"
                    Case 5
                    Case -4108
                        xlDLPosition = "Center"
                    Case 7
                    Case -4131
                    Case 6
                    Case 2
                        xlDLPosition = "Top"
                    Case -4152
                End Select
                If String.IsNullOrEmpty(xlDLPosition) = False Then seri("LabelStyle") = xlDLPosition
        End Select
    End Sub
    ''' <summary>
    ''' Adds a title only when chartOption/title has a non-empty caption attribute; without a Font
    ''' child its font is bold 14-point Trebuchet MS.
    ''' </summary>
    Private Shared Sub ExportTitle(chartCtl As Web.UI.DataVisualization.Charting.Chart, chartNode As Xml.XmlElement)
        Dim oTitleNodeOption As Xml.XmlElement = chartNode.SelectSingleNode("chartOption/title")
        If oTitleNodeOption Is Nothing Then Return
        If Not (oTitleNodeOption.Attributes("caption") Is Nothing) Then
            If oTitleNodeOption.Attributes("caption").Value = "" Then Return
            Dim foreColor As Drawing.Color = Drawing.Color.Black
            Dim labelFont As Drawing.Font = ExportFont(oTitleNodeOption, foreColor, True)
            With chartCtl.Titles.Add(oTitleNodeOption.Attributes("caption").Value)
                .Font = labelFont
                .ForeColor = foreColor
            End With
        End If
    End Sub
    ''' <summary>
    ''' Reads a Border element into line style, width and colour. It starts from a solid black
    ''' 1-pixel line, so absent attributes keep those values.
    ''' </summary>
    Private Shared Sub ExportBorder(ByVal oBorderNode As Xml.XmlElement, ByRef lineStyle As Web.UI.DataVisualization.Charting.ChartDashStyle, ByRef lineWidth As Integer, ByRef lineColor As Drawing.Color)
        lineWidth = 1
        lineStyle = Web.UI.DataVisualization.Charting.ChartDashStyle.Solid
        lineColor = Color.Black
        If oBorderNode.HasAttribute("Weight") Then
            Dim tmep As String = oBorderNode.GetAttribute("Weight")
            Dim iWidth As Integer = 1
            ' Weight -4138 becomes 2, 4 becomes 3, and any other number gives 1. The text is
            ' compared with numbers through VB's implicit conversion, so a non-numeric weight
            ' throws.
            If tmep = -4138 Then
                iWidth = 2
            ElseIf tmep = 4 Then
                iWidth = 3
            End If
            lineWidth = iWidth
        End If

        If oBorderNode.HasAttribute("LineStyle") Then
            Dim tmep As String = oBorderNode.GetAttribute("LineStyle")
            Dim xlLinStyle As Web.UI.DataVisualization.Charting.ChartDashStyle = Web.UI.DataVisualization.Charting.ChartDashStyle.Solid
            ' Dash, dot, dash-dot and dash-dot-dot styles map across, with code 13 also giving
            ' DashDot; every other value stays Solid.
            Select Case tmep
                Case XlLineStyle.xlDash
                    xlLinStyle = Web.UI.DataVisualization.Charting.ChartDashStyle.Dash
                Case XlLineStyle.xlDashDot, 13
                    xlLinStyle = Web.UI.DataVisualization.Charting.ChartDashStyle.DashDot
                Case XlLineStyle.xlDashDotDot
                    xlLinStyle = Web.UI.DataVisualization.Charting.ChartDashStyle.DashDotDot
                Case XlLineStyle.xlDot
                    xlLinStyle = Web.UI.DataVisualization.Charting.ChartDashStyle.Dot
            End Select
            lineStyle = xlLinStyle
        End If
        If oBorderNode.HasAttribute("Color") Then
            lineColor = Drawing.ColorTranslator.FromHtml(oBorderNode.GetAttribute("Color"))
        End If
    End Sub
    ''' <summary>
    ''' Builds a font from a Font child of parentNode and writes ForeColor into foreColor only when
    ''' that attribute exists, so the caller's default colour otherwise stays. Without a Font child
    ''' it returns Trebuchet MS: bold 14 point for titles, regular 10 point otherwise.
    ''' </summary>
    Private Shared Function ExportFont(parentNode As Xml.XmlElement, ByRef foreColor As Drawing.Color, Optional ByVal isTitle As Boolean = False) As Drawing.Font
        Dim oFontNode As Xml.XmlElement = parentNode.SelectSingleNode("Font")
        If oFontNode IsNot Nothing Then
            Dim sFontsize As String = GetXmlAttrStr(oFontNode, "FontSize", IIf(isTitle = True, "14pt", "10pt"))
            Dim fontStyle As Drawing.FontStyle = GetFontStyle(oFontNode)
            ' A size such as "12pt" loses its last two characters to give 12. CInt then rounds the
            ' size to a whole number, so "10.5" becomes 10.
            If (Not IsNumeric(sFontsize)) Then
                sFontsize = Left(sFontsize, sFontsize.Length - 2)
            End If
            Dim labelFont As New Drawing.Font(GetXmlAttrStr(oFontNode, "FontName", "Trebuchet MS") _
                                              , CInt(sFontsize), fontStyle)
            If oFontNode.HasAttribute("ForeColor") Then
                foreColor = Drawing.ColorTranslator.FromHtml(oFontNode.GetAttribute("ForeColor"))
            End If
            Return labelFont
        Else
            If isTitle = True Then
                Return New Drawing.Font("Trebuchet MS", 14, FontStyle.Bold)
            Else
                Return New Drawing.Font("Trebuchet MS", 10, FontStyle.Regular)
            End If
        End If
    End Function

    ''' <summary>
    ''' Uses the chartOption/axes nodes when any exist, otherwise the axes/axis nodes, and
    ''' configures each in turn; with neither it does nothing.
    ''' </summary>
    Private Shared Sub ExportAxes(area As Web.UI.DataVisualization.Charting.ChartArea, chartNode As Xml.XmlElement)
        Dim axisNodes As Xml.XmlNodeList = chartNode.SelectNodes("chartOption/axes")
        If (axisNodes Is Nothing OrElse axisNodes.Count = 0) Then axisNodes = chartNode.SelectNodes("axes/axis")
        If axisNodes IsNot Nothing Then
            If axisNodes.Count = 0 Then Return
            For Each oNodeAxis As Xml.XmlElement In axisNodes
                ExportAxis(oNodeAxis, area)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Configures one axis from an axis node. The type and AxisGroup pick the primary or secondary
    ''' X or Y axis; then come title, gridlines, tick marks, fixed bounds, intervals, date interval
    ''' types and tick labels. A z type, or any other type text, is skipped.
    ''' </summary>
    Private Shared Sub ExportAxis(ByVal axisNode As Xml.XmlElement, ByVal area As Web.UI.DataVisualization.Charting.ChartArea)
        Dim bXAxis As Boolean = False, bYAxis As Boolean = False
        Dim aix As Web.UI.DataVisualization.Charting.Axis = Nothing
        Select Case axisNode.Attributes("type").Value.ToLower
            Case "x"
                If GetXmlAttrInt(axisNode, "AxisGroup", 1) = 2 Then
                    aix = area.AxisX2
                Else
                    aix = area.AxisX
                End If
                bXAxis = True
            Case "y"
                If GetXmlAttrInt(axisNode, "AxisGroup", 1) = 2 Then
                    aix = area.AxisY2
                Else
                    aix = area.AxisY
                End If
                bYAxis = True
            Case "z"
                aix = Nothing
        End Select

        If aix Is Nothing Then Return
        Dim oTitleNodeOption As Xml.XmlElement = axisNode.SelectSingleNode("title")
        ' The title font comes from a Font child of the axis node itself, not of its title node,
        ' and is applied only when that child exists.
        If (oTitleNodeOption IsNot Nothing AndAlso oTitleNodeOption.HasAttribute("caption")) Then
            aix.Title = oTitleNodeOption.Attributes("caption").Value
            If Not (axisNode.SelectSingleNode("Font") Is Nothing) Then
                Dim foreColor As Drawing.Color = Drawing.Color.Black
                Dim labelFont As Drawing.Font = ExportFont(axisNode, foreColor)
                aix.TitleFont = labelFont
                aix.TitleForeColor = foreColor
            End If
        End If
        ' Gridlines are solid when enabled and NotSet otherwise, and only enabled ones get the
        ' semi-transparent grey colour.
        aix.MajorGrid.LineDashStyle = IIf(GetXmlAttrBool(axisNode, "HasMajorGridlines", False), Web.UI.DataVisualization.Charting.ChartDashStyle.Solid, Web.UI.DataVisualization.Charting.ChartDashStyle.NotSet)
        aix.MinorGrid.LineDashStyle = IIf(GetXmlAttrBool(axisNode, "HasMinorGridlines", False), Web.UI.DataVisualization.Charting.ChartDashStyle.Solid, Web.UI.DataVisualization.Charting.ChartDashStyle.NotSet)
        If aix.MajorGrid.LineDashStyle <> Web.UI.DataVisualization.Charting.ChartDashStyle.NotSet Then aix.MajorGrid.LineColor = Color.FromArgb(64, 64, 64, 64)
        If aix.MinorGrid.LineDashStyle <> Web.UI.DataVisualization.Charting.ChartDashStyle.NotSet Then aix.MinorGrid.LineColor = Color.FromArgb(64, 64, 64, 64)
        If axisNode.HasAttribute("MajorTickMark") Then
            aix.MajorTickMark.TickMarkStyle = XlTickMark2MsChartTickMark(axisNode.GetAttribute("MajorTickMark"))
        End If
        If axisNode.HasAttribute("MinorTickMark") Then
            ' Minor tick marks are switched on when the mapped style is anything other than None.
            aix.MinorTickMark.TickMarkStyle = XlTickMark2MsChartTickMark(axisNode.GetAttribute("MinorTickMark"))
            If aix.MinorTickMark.TickMarkStyle <> Web.UI.DataVisualization.Charting.TickMarkStyle.None Then
                aix.MinorTickMark.Enabled = True
            End If
        End If
        ' A fixed bound is applied when auto scaling is off and the value, read as a whole number,
        ' is above zero. A zero or negative fixed bound leaves the axis automatic.
        If GetXmlAttrBool(axisNode, "MaximumScaleIsAuto", True) = False AndAlso GetXmlAttrInt(axisNode, "MaximumScale", 0) > 0 Then
            aix.Maximum = GetXmlAttrInt(axisNode, "MaximumScale", 0)
        End If
        If GetXmlAttrBool(axisNode, "MinimumScaleIsAuto", True) = False AndAlso GetXmlAttrInt(axisNode, "MinimumScale", 0) > 0 Then
            aix.Minimum = GetXmlAttrInt(axisNode, "MinimumScale", 0)
        End If
        ' On X axes the label and tick spacings count categories and are applied when positive.
        If bXAxis Then
            If GetXmlAttrInt(axisNode, "TickLabelSpacing", 0) > 0 Then
                aix.LabelStyle.Interval = GetXmlAttrInt(axisNode, "TickLabelSpacing", 0)
            End If
            If GetXmlAttrInt(axisNode, "TickMarkSpacing", 0) > 0 Then
                aix.MajorTickMark.Interval = GetXmlAttrInt(axisNode, "TickMarkSpacing", 0)
            End If
        ElseIf bYAxis Then
            Dim dValue As Double = 0
            ' A fixed major unit is accepted in two attribute forms: HasAutoMajorUnit equal to 0,
            ' or MajorUnitIsAuto false. The gate checks that the integer reading is positive,
            ' while the interval itself is read as a Double from the attribute text.
            If axisNode.HasAttribute("HasAutoMajorUnit") Then
                If axisNode.GetAttribute("HasAutoMajorUnit") = 0 Then
                    If GetXmlAttrInt(axisNode, "MajorUnit", 0) > 0 Then
                        dValue = axisNode.GetAttribute("MajorUnit")
                    End If
                End If
            Else
                If GetXmlAttrBool(axisNode, "MajorUnitIsAuto", True) = False Then
                    If GetXmlAttrInt(axisNode, "MajorUnit", 0) > 0 Then
                        dValue = axisNode.GetAttribute("MajorUnit")
                    End If
                End If
            End If
            ' One major unit drives the major gridlines, the major ticks and the label spacing
            ' together.
            If dValue > 0 Then
                aix.MajorGrid.Interval = dValue
                aix.MajorTickMark.Interval = dValue
                aix.LabelStyle.Interval = dValue
            End If
            dValue = 0
            If Not (GetXmlAttrBool(axisNode, "MinorUnitIsAuto", True)) Then
                If GetXmlAttrInt(axisNode, "MinorUnit", 0) > 0 Then
                    dValue = axisNode.GetAttribute("MinorUnit")
                End If
            End If
            If dValue > 0 Then
                aix.MinorGrid.Interval = dValue
                aix.MinorTickMark.Interval = dValue
            End If
        End If
        ' With CategoryType 3, BaseUnit sets the label interval type, MajorUnitScale sets the
        ' major gridline and tick interval types, and MinorUnitScale sets the minor ones.
        If bXAxis AndAlso GetXmlAttrInt(axisNode, "CategoryType", 2) = 3 Then
            Dim iUnitScale As Integer = GetXmlAttrInt(axisNode, "BaseUnit", -1)
            ' Each interval-type property is passed ByRef and written back after the call;
            ' XlUnitScale2IntervalType leaves it unchanged for codes it does not map.
            XlUnitScale2IntervalType(iUnitScale, aix.LabelStyle.IntervalType)
            iUnitScale = GetXmlAttrInt(axisNode, "MajorUnitScale", -1)
            XlUnitScale2IntervalType(iUnitScale, aix.MajorGrid.IntervalType)
            iUnitScale = GetXmlAttrInt(axisNode, "MajorUnitScale", -1)
            XlUnitScale2IntervalType(iUnitScale, aix.MajorTickMark.IntervalType)

            iUnitScale = GetXmlAttrInt(axisNode, "MinorUnitScale", -1)
            XlUnitScale2IntervalType(iUnitScale, aix.MinorGrid.IntervalType)
            iUnitScale = GetXmlAttrInt(axisNode, "MinorUnitScale", -1)
            XlUnitScale2IntervalType(iUnitScale, aix.MinorTickMark.IntervalType)

        End If

        ' Tick labels are formatted last, and the end label is hidden on every axis that gets this
        ' far.
        ExportTickLabels(aix, axisNode)
        aix.LabelStyle.IsEndLabelVisible = False

    End Sub
    ''' <summary>
    ''' Applies the TickLabels node's number format, font and colour to the axis labels and lets the
    ''' labels auto-fit by turning in 90-degree steps. Without the node the labels keep the
    ''' control's defaults.
    ''' </summary>
    Private Shared Sub ExportTickLabels(ax As Web.UI.DataVisualization.Charting.Axis, axisNode As Xml.XmlElement)
        Dim oTLNode As Xml.XmlElement = axisNode.SelectSingleNode("TickLabels")
        If (oTLNode Is Nothing) Then Return
        Dim sLabelFormat As String = "", sNumberFormat As String, sNumberFormatLocal As String
        sNumberFormat = GetXmlAttrStr(oTLNode, "NumberFormat", "")
        sNumberFormatLocal = GetXmlAttrStr(oTLNode, "NumberFormatLocal", "")
        sLabelFormat = XlFormat2MsChartFormat(sNumberFormat, sNumberFormatLocal)
        If String.IsNullOrEmpty(sLabelFormat) = False Then ax.LabelStyle.Format = sLabelFormat
        Dim foreColor As Drawing.Color = Drawing.Color.Black
        ' Unlike data labels and axis titles, tick labels always get a font; ExportFont returns
        ' its regular 10-point default when there is no Font child.
        Dim labelFont As Drawing.Font = ExportFont(oTLNode, foreColor)

        ax.LabelStyle.Font = labelFont
        ax.LabelStyle.ForeColor = foreColor
        ax.IsLabelAutoFit = True
        ax.LabelAutoFitStyle = Web.UI.DataVisualization.Charting.LabelAutoFitStyles.LabelsAngleStep90
    End Sub
    ''' <summary>
    ''' Converts an Excel number format into a .NET format string for the chart control, or returns
    ''' an empty string for no format. Percent formats become P plus a decimal count, numeric
    ''' formats C, N or F plus a count, and anything else becomes a date or time pattern taken from
    ''' the local format.
    ''' </summary>
    Private Shared Function XlFormat2MsChartFormat(ByVal sNumberFormat As String, ByVal sNumberFormatLocal As String)
        ' Both forms of the format are required; "general" and ";;;", in any letter case, also
        ' mean no formatting.
        If String.IsNullOrEmpty(sNumberFormat) Or String.IsNullOrEmpty(sNumberFormatLocal) Then Return ""
        If sNumberFormat.ToLower = "general" Then Return ""
        If sNumberFormat.ToLower = ";;;" Then Return ""
        Dim iPos As Integer = 0, DecimalPosIdx As Integer = 0, DecimalCount As Integer = 0
        Dim nFS As Integer = 0
        Dim sPre As String = ""
        Dim nDec As Integer = 0
        Dim sSuf As String = ""
        Dim nThousandsSep As Integer = 0
        Dim sDateFormat As String = ""
        Dim sRef As String, sDPL As String


        ' Decimals are the run of 0 characters in the local format after the position of the dot
        ' in the invariant format. Example: "0.00%" with the same local text has its dot at 2;
        ' positions 3 and 4 are 0 and position 5 is %, giving P2.
        If Right(sNumberFormat, 1) = "%" Then
            nFS = 2
            ' Percentage
            iPos = 0
            DecimalPosIdx = InStr(sNumberFormat, ".")
            If DecimalPosIdx <> 0 Then
                If DecimalPosIdx <> Len(sNumberFormatLocal) Then
                    For iPos = DecimalPosIdx + 1 To Len(sNumberFormatLocal)
                        If Mid(sNumberFormatLocal, iPos, 1) <> "0" Then Exit For
                        DecimalCount = DecimalCount + 1
                    Next
                End If
            End If
            sSuf = "P" & DecimalCount
        ElseIf InStr(sNumberFormat, "0") > 0 Or InStr(sNumberFormat, "#") > 0 Then
            nFS = 1
            ' Numeric
            If Left(sNumberFormat, 1) = "$" Then
                sPre = Left(sNumberFormatLocal, 1)
            Else
                sPre = ""
            End If
            iPos = 0
            DecimalPosIdx = InStr(sNumberFormat, ".")
            ' No dot, or a dot at the very end, means zero decimals.
            If DecimalPosIdx = 0 Or DecimalPosIdx = Len(sNumberFormatLocal) Then
            Else
                For iPos = DecimalPosIdx + 1 To Len(sNumberFormatLocal)
                    If Mid(sNumberFormatLocal, iPos, 1) <> "0" Then Exit For
                    DecimalCount = DecimalCount + 1
                Next
            End If

            If InStr(sNumberFormat, ",") > 0 Then
                nThousandsSep = 1
            Else
                nThousandsSep = 0
            End If

            ' Currency takes precedence over the thousands separator. Example: "#,##0.00" has its
            ' dot at 6, followed by two zeros, and contains a comma, so it gives N2; "0.0" gives
            ' F1 and "$#,##0" gives C0.
            If sPre <> "" Then
                sSuf = "C"
            ElseIf nThousandsSep = 1 Then
                sSuf = "N"
            Else
                sSuf = "F"
            End If

            sDPL = DecimalCount
            sSuf = sSuf & sDPL

        Else
            nFS = 3
            sDateFormat = ""

            ' Only the first section of a multi-section format is kept; a ; at the very start does
            ' not count as a section break.
            If sNumberFormat.IndexOf(";") > 0 Then
                sNumberFormat = sNumberFormat.Split(";")(0)
            End If
            Dim tempNFLocal As String
            If sNumberFormatLocal.IndexOf(";") > 0 Then
                sNumberFormatLocal = sNumberFormatLocal.Split(";")(0)
            End If

            ' The invariant format chooses the case. Several patterns embed resource strings as
            ' quoted literals. The case codes are only tested by their first letter below: d for
            ' dates, t for times.
            tempNFLocal = sNumberFormat
            Select Case tempNFLocal
                Case "[DBNum1]yyyy""" & res.S00248 & """m""" & res.S00249 & """d""" & res.S00250 & """"
                    sDateFormat = "d1" '"[DBNum1]yyyy-m-d"
                Case "[DBNum1]yyyy""" & res.S00248 & """m""" & res.S00249 & """"
                    sDateFormat = "d2" '"[DBNum1]yyyy-m"
                Case "[DBNum1]m""" & res.S00249 & """d""" & res.S00250 & """"
                    sDateFormat = "d3" '"[DBNum1]m-d"
                Case "m""" & res.S00249 & """d""" & res.S00250 & """yyyy""" & res.S00248 & """"
                    sDateFormat = "d4"
                Case "yyyy""" & res.S00248 & """m""" & res.S00249 & """"
                    sDateFormat = "d5"
                Case "m""" & res.S00249 & """d""" & res.S00250 & """"
                    sDateFormat = "d6"
                Case "aaaa"
                    sDateFormat = "d7"
                Case "aaa"
                    sDateFormat = "d8"
                Case "m/d/yyyy"
                    sDateFormat = "d9"
                Case "yyyy/m/d h:mm AM/PM"
                    sDateFormat = "d10"
                Case "m/d/yyyy h:mm"
                    sDateFormat = "d11"
                Case "yy/m/d"
                    sDateFormat = "d12"
                Case "m/d"
                    sDateFormat = "d13"
                Case "m/d/yy"
                    sDateFormat = "d14"
                Case "mm/dd/yy"
                    sDateFormat = "d15"
                Case "d-mmm"
                    sDateFormat = "d16"
                Case "d-mmm-yy"
                    sDateFormat = "d17"
                Case "dd/mmm/yy"
                    sDateFormat = "d18"
                Case "mmm-yy"
                    sDateFormat = "d19"
                Case "mmmmm/yy"
                    sDateFormat = "d20"
                Case "mmmmm"
                    sDateFormat = "d21"
                Case "mmmmm/yy"
                    sDateFormat = "d22"
                Case "yyyy/m/d h:mm"
                    sDateFormat = "d23"
                Case "h:mm"
                    sDateFormat = "t1"
                Case "h:mm AM/PM"
                    sDateFormat = "t2"
                Case "h:mm:ss"
                    sDateFormat = "t3"
                Case "h:mm:ss AM/PM"
                    sDateFormat = "t4"
                Case "h""" & res.S00251 & """mm""" & res.S00252 & """"
                    sDateFormat = "t5"
                Case "h""" & res.S00251 & """mm""" & res.S00252 & """ss""" & res.S00253 & """"
                    sDateFormat = "t6"
                Case res.S00269 & "h""" & res.S00251 & """mm""" & res.S00252 & """"
                    sDateFormat = "t7"
                Case res.S00269 & "h""" & res.S00251 & """mm""" & res.S00252 & """ss""" & res.S00253 & """"
                    sDateFormat = "t8"
                Case "[DBNum1]h""" & res.S00251 & """mm""" & res.S00252 & """"
                    sDateFormat = "t9"
                Case "[DBNum1]" & res.S00269 & "h""" & res.S00251 & """mm""" & res.S00252 & """"
                    sDateFormat = "t10"
                ' Plain yyyy/m/d maps straight to the standard short-date specifier d and skips
                ' the local-format rewrite.
                Case "yyyy/m/d"
                    sSuf = "d"
                ' An unrecognised format still falls through to the rewrite below and returns the
                ' local format text.
                Case Else
                    nFS = 0
            End Select

            '时间或日期格式的 默认是中国的，使用本地化的格式，对于分或秒的子类，如果其后还有秒或分，
            '则可能存在m的歧义，替换为M：
            If String.IsNullOrEmpty(sSuf) Then
                ' For date cases, m becomes M so .NET reads months, not minutes. When a time part
                ' follows a space, only the date part changes m to M, and the time part changes h
                ' to H for a 24-hour clock, leaving mm as minutes. Example: "m/d/yyyy h:mm"
                ' becomes "M/d/yyyy H:mm". Time cases keep the local text unchanged.
                If Left(sDateFormat, 1) = "d" Then
                    If sNumberFormatLocal.IndexOf(" ") > 0 Then
                        Dim sTmp1 As String = sNumberFormatLocal.Substring(0, sNumberFormatLocal.IndexOf(" "))
                        Dim sTmp2 As String = sNumberFormatLocal.Substring(sNumberFormatLocal.IndexOf(" "))
                        sTmp1 = sTmp1.Replace("m", "M")
                        sTmp2 = sTmp2.Replace("h", "H")
                        sNumberFormatLocal = sTmp1 & sTmp2
                    Else
                        sNumberFormatLocal = Replace(sNumberFormatLocal, "m", "M")
                    End If
                End If
                sSuf = sNumberFormatLocal
            End If

        End If
        Return sSuf
    End Function
    ''' <summary>
    ''' Turns an Excel unit-scale code into the control's interval-type value: 0 gives 5, 1 gives 3,
    ''' 2 gives 2. Other codes, including the -1 used when the attribute is missing, leave
    ''' intervalType unchanged.
    ''' </summary>
    Private Shared Sub XlUnitScale2IntervalType(ByVal XlUnitScale As Integer, ByRef intervalType As Integer)
        Dim iIntervalType As Integer = -1
        Select Case XlUnitScale
            Case 0
                iIntervalType = 5
            Case 1
                iIntervalType = 3
            Case 2
                iIntervalType = 2
        End Select
        If iIntervalType > -1 Then
            intervalType = iIntervalType
        End If
    End Sub
    ''' <summary>
    ''' Maps an Excel tick-mark style to the control's style; values without a case fall back to
    ''' OutsideArea.
    ''' </summary>
    Private Shared Function XlTickMark2MsChartTickMark(ByVal iMajorTickMark As Excel.XlTickMark) As System.Web.UI.DataVisualization.Charting.TickMarkStyle
        XlTickMark2MsChartTickMark = Web.UI.DataVisualization.Charting.TickMarkStyle.OutsideArea
        Select Case iMajorTickMark
            Case Excel.XlTickMark.xlTickMarkCross
                XlTickMark2MsChartTickMark = Web.UI.DataVisualization.Charting.TickMarkStyle.AcrossAxis
            Case Excel.XlTickMark.xlTickMarkInside
                XlTickMark2MsChartTickMark = Web.UI.DataVisualization.Charting.TickMarkStyle.InsideArea
            Case Excel.XlTickMark.xlTickMarkNone
                XlTickMark2MsChartTickMark = Web.UI.DataVisualization.Charting.TickMarkStyle.None
            Case Excel.XlTickMark.xlTickMarkOutside
                XlTickMark2MsChartTickMark = Web.UI.DataVisualization.Charting.TickMarkStyle.OutsideArea
        End Select

    End Function
    ''' <summary>
    ''' Adds a legend named Default when chartOption/legend exists and its required ifHas attribute
    ''' is not 0; without the node no legend is added here. Position 1 to 4 docks it at the top,
    ''' bottom, left or right, while 0 or no position keeps the control's docking.
    ''' </summary>
    Private Shared Sub ExportLegend(chartCtl As Web.UI.DataVisualization.Charting.Chart, chartNode As Xml.XmlElement)
        Dim oLegendNodeOption As Xml.XmlElement = chartNode.SelectSingleNode("chartOption/legend")
        If (oLegendNodeOption IsNot Nothing) Then
            If oLegendNodeOption.Attributes("ifHas").Value = 0 Then Return
            Dim legend As Web.UI.DataVisualization.Charting.Legend = chartCtl.Legends.Add("Default")
            If (Not oLegendNodeOption.Attributes("position") Is Nothing) AndAlso oLegendNodeOption.GetAttribute("position") <> "0" Then
                Select Case oLegendNodeOption.Attributes("position").Value
                    Case 1
                        legend.Docking = Web.UI.DataVisualization.Charting.Docking.Top
                    Case 2
                        legend.Docking = Web.UI.DataVisualization.Charting.Docking.Bottom
                    Case 3
                        legend.Docking = Web.UI.DataVisualization.Charting.Docking.Left
                    Case 4
                        legend.Docking = Web.UI.DataVisualization.Charting.Docking.Right
                End Select
            End If

            With legend
                If Not (oLegendNodeOption.SelectSingleNode("Font") Is Nothing) Then
                    Dim foreColor As Drawing.Color = Drawing.Color.Black
                    Dim labelFont As Drawing.Font = ExportFont(oLegendNodeOption, foreColor)
                    .Font = labelFont
                    .ForeColor = foreColor
                End If
                If oLegendNodeOption.HasAttribute("BGColor") Then
                    .BackColor = Drawing.ColorTranslator.FromHtml(oLegendNodeOption.GetAttribute("BGColor"))
                End If
                ' The border reaches the legend through ByRef properties; without a Border element
                ' the legend border is left untouched.
                SetBorder(oLegendNodeOption, .BorderWidth, .BorderDashStyle, .BorderColor)
            End With
        End If
    End Sub
    ''' <summary>
    ''' Applies a Border child of borderParentNode to the three ByRef targets and returns True, or
    ''' returns False without touching them when no Border child exists. Going through locals means
    ''' the targets are assigned only after ExportBorder has finished.
    ''' </summary>
    Private Shared Function SetBorder(ByRef borderParentNode As Xml.XmlElement, ByRef borderWidth As Integer, ByRef borderDashStyle As System.Web.UI.DataVisualization.Charting.ChartDashStyle, ByRef borderColor As System.Drawing.Color) As Boolean
        Dim oBorderNodeOption As Xml.XmlElement = borderParentNode.SelectSingleNode("Border")
        If (oBorderNodeOption Is Nothing) Then Return False
        Dim borderWidth_T As Integer = 1
        Dim borderDashStyle_T As Web.UI.DataVisualization.Charting.ChartDashStyle = Web.UI.DataVisualization.Charting.ChartDashStyle.Solid
        Dim borderColor_T As Drawing.Color = Drawing.Color.Black
        ExportBorder(oBorderNodeOption, borderDashStyle_T, borderWidth_T, borderColor_T)
        borderWidth = borderWidth_T
        borderDashStyle = borderDashStyle_T
        borderColor = borderColor_T
        Return True
    End Function
    ''' <summary>
    ''' Sets a series' chart type and drawing style from an Excel chart type and reports through
    ''' ByRef flags whether it needs 3D, clustered 3D, exploded points or markers. Types without a
    ''' case, the surface types among them, leave the type at -1 and throw. ExportChartImages turns
    ''' that into a False return with the message in m_sErr.
    ''' </summary>
    Private Shared Function SetSerisPropByXlChartType(ByVal xlType As Excel.XlChartType, ByRef is3D As Boolean, ByVal seri As Web.UI.DataVisualization.Charting.Series, ByRef Area3DStyleIsClustered As Boolean, ByRef isExploredPie As Boolean, ByRef showMarker As Boolean) As System.Web.UI.DataVisualization.Charting.SeriesChartType
        isExploredPie = False   '是否是展开型饼图
        showMarker = False
        Dim dawStyle As String = ""
        Dim bShowMarker As Boolean = False
        Dim vpiepicName As String = ""
        Dim bIs3D As Boolean = False
        Dim vChartType As System.Web.UI.DataVisualization.Charting.SeriesChartType = -1
        Dim AreaDrawingStyle As String = ""
        ' Cylinder, cone and pyramid variants reuse column or bar types with DrawingStyle
        ' Cylinder, Emboss or Wedge. Stacked line variants map to plain Line, so their values are
        ' drawn unstacked.
        Select Case xlType
            Case Excel.XlChartType.xlColumnClustered
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Column
            Case Excel.XlChartType.xlColumnStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedColumn
            Case Excel.XlChartType.xlColumnStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedColumn100
            Case Excel.XlChartType.xl3DColumnClustered
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Column
                bIs3D = True
                Area3DStyleIsClustered = True
            Case Excel.XlChartType.xl3DColumnStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedColumn
                bIs3D = True
            Case Excel.XlChartType.xl3DColumnStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedColumn100
                bIs3D = True
            Case Excel.XlChartType.xl3DColumn
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Column
                bIs3D = True
            Case Excel.XlChartType.xlCylinderColClustered
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Column
                bIs3D = True
                dawStyle = "Cylinder"
                Area3DStyleIsClustered = True
            Case Excel.XlChartType.xlCylinderColStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedColumn
                bIs3D = True
                dawStyle = "Cylinder"
            Case Excel.XlChartType.xlCylinderColStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedColumn100
                bIs3D = True
                dawStyle = "Cylinder"
            Case Excel.XlChartType.xlCylinderCol
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Column
                bIs3D = True
                dawStyle = "Cylinder"
            Case Excel.XlChartType.xlConeColClustered
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Column
                bIs3D = True
                Area3DStyleIsClustered = True
                dawStyle = "Emboss"
            Case Excel.XlChartType.xlConeColStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedColumn
                bIs3D = True
                dawStyle = "Emboss"
            Case Excel.XlChartType.xlConeColStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedColumn100
                bIs3D = True
                dawStyle = "Emboss"
            Case Excel.XlChartType.xlConeCol
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Column
                bIs3D = True
                dawStyle = "Emboss"
            Case Excel.XlChartType.xlPyramidColClustered
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Column
                bIs3D = True
                Area3DStyleIsClustered = True
                dawStyle = "Wedge"
            Case Excel.XlChartType.xlPyramidColStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedColumn
                bIs3D = True
                dawStyle = "Wedge"
            Case Excel.XlChartType.xlPyramidColStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedColumn100
                bIs3D = True
                dawStyle = "Wedge"
            Case Excel.XlChartType.xlPyramidCol
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Column
                bIs3D = True
                dawStyle = "Wedge"
            Case Excel.XlChartType.xlLine
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Line
            Case Excel.XlChartType.xlLineStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Line
            Case Excel.XlChartType.xlLineStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Line
            Case Excel.XlChartType.xlLineMarkers
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Line
                bShowMarker = True
            Case Excel.XlChartType.xlLineMarkersStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Line
                bShowMarker = True
            Case Excel.XlChartType.xlLIneMarkersStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Line
                bShowMarker = True
            Case Excel.XlChartType.xl3DLine
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Line
                bIs3D = True
            Case Excel.XlChartType.xlPie
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Pie
            Case Excel.XlChartType.xl3Dpie
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Pie
                bIs3D = True
            Case Excel.XlChartType.xlPieOfPie
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Pie
            Case Excel.XlChartType.xlPieExploded
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Pie
                isExploredPie = True
            Case Excel.XlChartType.xl3DPieExploded
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Pie
                bIs3D = True
                isExploredPie = True
            Case Excel.XlChartType.xlBarOfPie
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Pie
            Case Excel.XlChartType.xlBarClustered
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Bar
            Case Excel.XlChartType.xlBarStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedBar
            Case Excel.XlChartType.xlBarStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedBar100
            Case Excel.XlChartType.xl3DBarClustered
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Bar
                bIs3D = True
                Area3DStyleIsClustered = True
            Case Excel.XlChartType.xl3DBarStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedBar
                bIs3D = True
            Case Excel.XlChartType.xl3DBarStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedBar100
                bIs3D = True
            Case Excel.XlChartType.xlCylinderBarClustered
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Bar
                bIs3D = True
                Area3DStyleIsClustered = True
                dawStyle = "Cylinder"
            Case Excel.XlChartType.xlCylinderBarStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedBar
                bIs3D = True
                dawStyle = "Cylinder"
            Case Excel.XlChartType.xlCylinderBarStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedBar100
                bIs3D = True
                dawStyle = "Cylinder"
            Case Excel.XlChartType.xlConeBarClustered
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Bar
                bIs3D = True
                Area3DStyleIsClustered = True
                dawStyle = "Emboss"
            Case Excel.XlChartType.xlConeBarStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedBar
                bIs3D = True
                dawStyle = "Emboss"
            Case Excel.XlChartType.xlConeBarStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedBar100
                bIs3D = True
                dawStyle = "Emboss"
            Case Excel.XlChartType.xlPyramidBarClustered
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Bar
                bIs3D = True
                Area3DStyleIsClustered = True
                dawStyle = "Wedge"
            Case Excel.XlChartType.xlPyramidBarStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedBar
                bIs3D = True
                dawStyle = "Wedge"
            Case Excel.XlChartType.xlPyramidBarStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedBar100
                bIs3D = True
                dawStyle = "Wedge"
            Case Excel.XlChartType.xlArea
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Area
            Case Excel.XlChartType.xlAreaStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedArea
            Case Excel.XlChartType.xlAreaStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedArea100
            Case Excel.XlChartType.xl3DArea
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Area
                bIs3D = True
            Case Excel.XlChartType.xl3DAreaStacked
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedArea
                bIs3D = True
            Case Excel.XlChartType.xl3DAreaStacked100
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.StackedArea100
                bIs3D = True
            Case Excel.XlChartType.xlXYScatter
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Point
                bShowMarker = True
            Case Excel.XlChartType.xlXYScatterLines
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Line
                bShowMarker = True
            Case Excel.XlChartType.xlXYScatterLinesNoMarkers
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Line
            Case Excel.XlChartType.xlXYScatterSmooth
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Spline
                bShowMarker = True
            Case Excel.XlChartType.xlXYScatterSmoothNoMarkers
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Spline
            Case Excel.XlChartType.xlStockHLC
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Stock
            Case Excel.XlChartType.xlStockOHLC
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Candlestick
            Case Excel.XlChartType.xlStockVHLC
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Stock
            Case Excel.XlChartType.xlStockVOHLC
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Candlestick
            Case Excel.XlChartType.xlSurface, Excel.XlChartType.xlSurfaceWireframe, Excel.XlChartType.xlSurfaceTopView, Excel.XlChartType.xlSurfaceTopViewWireframe
            Case Excel.XlChartType.xlDoughnut
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Doughnut
            Case Excel.XlChartType.xlDoughnutExploded
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Doughnut
                isExploredPie = True
            Case Excel.XlChartType.xlBubble
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Bubble
            Case Excel.XlChartType.xlBubble3DEffect
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Bubble
                bIs3D = True
            ' Radar types set their drawing styles directly on the series; for plain radar,
            ' AreaDrawingStyle is applied after the switch instead.
            Case Excel.XlChartType.xlRadar
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Radar
                AreaDrawingStyle = "Polygon"
                seri("RadarDrawingStyle") = "Line"
            Case Excel.XlChartType.xlRadarMarkers
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Radar
                seri("AreaDrawingStyle") = "Polygon"
                seri("RadarDrawingStyle") = "Line"
                bShowMarker = True
            Case Excel.XlChartType.xlRadarFilled
                vChartType = Web.UI.DataVisualization.Charting.SeriesChartType.Radar
                seri("AreaDrawingStyle") = "Polygon"
                seri("RadarDrawingStyle") = "Area"
        End Select

        ' An unsupported type stops the whole chart with an exception whose message includes the
        ' numeric type.
        If vChartType = -1 Then Throw New Exception("类型 " & xlType & " 不支持。")

        seri.ChartType = vChartType
        ' The drawing style is written only for cylinder, cone and pyramid types; other series
        ' keep the control's default bar and column shape.
        If String.IsNullOrEmpty(dawStyle) = False Then '部分设置无法交换。
            seri("DrawingStyle") = dawStyle
        End If
        showMarker = bShowMarker

        If String.IsNullOrEmpty(AreaDrawingStyle) = False Then
            seri("AreaDrawingStyle") = AreaDrawingStyle
        End If
        ' is3D, isExploredPie and showMarker are overwritten on every call, while
        ' Area3DStyleIsClustered is only ever set to True, so callers must start it at False.
        is3D = bIs3D
        Return vChartType
    End Function
    ''' <summary>
    ''' Reads one category or value item into the lists. A type 0 item is a cell range (sheet, r1 to
    ''' r2, c1 to c2) read from mArrV row by row, then column by column; any other type adds the
    ''' element's text as one entry. For values it also returns the first cell's number format and
    ''' keeps categories aligned by dropping empty pairs.
    ''' </summary>
    Private Shared Sub getValues(ByVal oNodeC As Xml.XmlElement, ByVal mArrV As ArrayList, ByVal flag As String, ByRef arrCatagory As ArrayList _
                                 , ByRef arrValues As ArrayList, Optional ByVal displayBlanksAs As Excel.XlDisplayBlanksAs = Excel.XlDisplayBlanksAs.xlNotPlotted, Optional ByRef numberFormat As String = "", Optional ByRef numberFormatLocal As String = "")
        Dim bNumeric As Boolean
        Dim lCol As Long, lRow As Long, cc As Long, rc As Long
        Dim lStartCol As Long, lStartRow As Long, lEndCol As Long, lEndRow As Long
        Dim iSheet As Integer
        Dim sTmp As String = String.Empty
        Dim cell As Object
        If CDbl(oNodeC.Attributes("type").Value) = 0 Then
            With oNodeC
                lStartRow = CLng(.GetAttribute("r1"))
                lEndRow = CLng(.GetAttribute("r2"))
                lStartCol = CLng(.GetAttribute("c1"))
                lEndCol = CLng(.GetAttribute("c2"))
                iSheet = CInt(.Attributes("sheet").Value)
            End With
            ' Values alone ask for a number format, and only for the first cell of the range, when
            ' a format object has been cached.
            If flag = "value" AndAlso m_oEsFormat IsNot Nothing Then numberFormat = m_oEsFormat.getCellNumberFormat(m_oTpRoot, iSheet, lStartRow, lStartCol, numberFormatLocal)
            Dim bIsDate As Boolean = False
            If m_oTpRoot IsNot Nothing Then
                ' A template f entry on the same sheet whose row and column spans cover the first
                ' cell decides, through bt = 3, whether the whole range is read as dates.
                Dim oNodeT As Xml.XmlElement = m_oTpRoot.SelectSingleNode("ts/t/f[@sh='" & iSheet & "' and @r1<=" & lStartRow & " and @r2>=" & lStartRow & " and @c1<=" & lStartCol & " and @c2>=" & lStartCol & "]")
                If oNodeT IsNot Nothing Then
                    bIsDate = oNodeT.GetAttribute("bt") = 3
                End If
            End If
            For lRow = lStartRow To lEndRow
                For lCol = lStartCol To lEndCol
                    cell = mArrV(iSheet - 1)(lRow)(lCol).item("v")
                    ' Converting to Date makes date strings reach the chart as Date values rather
                    ' than text.
                    If bIsDate AndAlso IsDate(cell) Then cell = CType(cell, Date)
                    If flag = "catagory" Then
                        ' Blank categories become growing runs of spaces (" ", "  ", and so on)
                        ' within one item, so each blank still has a label distinct from the
                        ' others.
                        If cell Is Nothing OrElse cell.ToString = "" Then
                            sTmp &= " "
                            cell = sTmp
                        End If
                        arrCatagory.Add(cell)
                    ElseIf flag = "value" Then
                        bNumeric = True
                        If Not (cell Is Nothing) Then
                            ' A blank or "0" value is dropped together with its category (the one
                            ' at index arrValues.Count) when that category is also blank or "0",
                            ' so both lists stay aligned. Example: categories A and 0 with values
                            ' 1 and 0 lose the second pair, and only A = 1 is plotted.
                            If cell.ToString = "" OrElse cell.ToString = "0" Then
                                If arrCatagory.Count > arrValues.Count Then
                                    If arrCatagory.Item(arrValues.Count).ToString = "" OrElse arrCatagory.Item(arrValues.Count).ToString = "0" Then
                                        bNumeric = False
                                        arrCatagory.RemoveAt(arrValues.Count)
                                    End If
                                End If
                            End If
                        End If
                        ' An empty value becomes Nothing when blanks are not plotted and an empty
                        ' string otherwise; a Nothing cell is added as Nothing.
                        If bNumeric Then
                            If Not (cell Is Nothing) AndAlso String.IsNullOrEmpty(cell.ToString) Then
                                If displayBlanksAs = Excel.XlDisplayBlanksAs.xlNotPlotted Then
                                    cell = Nothing
                                Else
                                    cell = ""
                                End If
                            End If
                            arrValues.Add(cell)
                        End If
                    End If
                Next lCol
            Next lRow
        Else
            ' Literal items add their text unconverted, so numeric literals arrive as strings.
            cell = oNodeC.InnerText
            If flag = "catagory" Then
                arrCatagory.Add(cell)
            ElseIf flag = "value" Then
                arrValues.Add(cell)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds a style from the lower-case words bold, italic and underline found anywhere in the
    ''' FontStyle attribute, with case-sensitive matching. Example: "bold italic" gives Bold Or
    ''' Italic, while "Bold" matches nothing and stays Regular.
    ''' </summary>
    Private Shared Function GetFontStyle(ByVal fontNode As Xml.XmlElement) As Drawing.FontStyle
        Dim ret As Drawing.FontStyle = FontStyle.Regular
        Dim tmp As String = GetXmlAttrStr(fontNode, "FontStyle", "")
        If (String.IsNullOrEmpty(tmp)) Then Return ret
        If tmp.IndexOf("bold") >= 0 Then ret = ret Or FontStyle.Bold
        If tmp.IndexOf("italic") >= 0 Then ret = ret Or FontStyle.Italic
        If tmp.IndexOf("underline") >= 0 Then ret = ret Or FontStyle.Underline
        Return ret
    End Function
    ''' <summary>
    ''' Converts an OWC chart-type code to an Excel chart type through the shared table, filling it
    ''' on first use. The lock covers both the fill and the read because every thread shares the
    ''' table. A code without an entry makes the dictionary indexer throw KeyNotFoundException.
    ''' </summary>
    Friend Shared Function owCType2xlType(ByVal owCType As Excel.owcChartType) As Excel.XlChartType
        SyncLock m_hOwcChartTypes
            InitOwCType()
            Return m_hOwcChartTypes(owCType)
        End SyncLock
    End Function
    ''' <summary>
    ''' Fills the table once; the Count check makes later calls return at once. Callers must hold
    ''' the lock on m_hOwcChartTypes, as owCType2xlType does, because two threads filling it
    ''' together would make Add throw on a duplicate key.
    ''' </summary>
    Private Shared Sub InitOwCType()
        If m_hOwcChartTypes.Count > 0 Then Return
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartColumnClustered, Excel.XlChartType.xlColumnClustered)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartColumnStacked, Excel.XlChartType.xlColumnStacked)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartColumnStacked100, Excel.XlChartType.xlColumnStacked100)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartLine, Excel.XlChartType.xlLine)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartLineStacked, Excel.XlChartType.xlLineStacked)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartLineStacked100, Excel.XlChartType.xlLineStacked100)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartLineMarkers, Excel.XlChartType.xlLineMarkers)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartLineMarkersStacked, Excel.XlChartType.xlLineMarkersStacked)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartLineMarkersStacked100, Excel.XlChartType.xlLIneMarkersStacked100)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartPie, Excel.XlChartType.xlPie)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartPie3D, Excel.XlChartType.xl3Dpie)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartBarClustered, Excel.XlChartType.xlBarClustered)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartBarStacked, Excel.XlChartType.xlBarStacked)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartBarStacked100, Excel.XlChartType.xlBarStacked100)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartArea, Excel.XlChartType.xlArea)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartAreaStacked, Excel.XlChartType.xlAreaStacked)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartAreaStacked100, Excel.XlChartType.xlAreaStacked100)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartXYScatter, Excel.XlChartType.xlXYScatter)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartXYScatterLines, Excel.XlChartType.xlXYScatterLines)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartXYScatterLinesNoMarkers, Excel.XlChartType.xlXYScatterLinesNoMarkers)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartXYScatterSmooth, Excel.XlChartType.xlXYScatterSmooth)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartXYScatterSmoothNoMarkers, Excel.XlChartType.xlXYScatterSmoothNoMarkers)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartStockHLC, Excel.XlChartType.xlStockHLC)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartStockOHLC, Excel.XlChartType.xlStockOHLC)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartDoughnut, Excel.XlChartType.xlDoughnut)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartDoughnutExploded, Excel.XlChartType.xlDoughnutExploded)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartBubble, Excel.XlChartType.xlBubble)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartRadar, Excel.XlChartType.xlRadar)
        m_hOwcChartTypes.Add(Excel.owcChartType.owcChartRadarMarkers, Excel.XlChartType.xlRadarMarkers)
    End Sub
End Class

End Namespace
