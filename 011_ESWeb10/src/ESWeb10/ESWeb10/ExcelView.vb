' Shared helpers that turn spreadsheet cell records (Hashtables keyed by "v", "src", "txt", "css",
' "rowSpan", "colSpan", "s", "bt" and others) into HTML fragments for images, file links, web
' links and text, and that map field type codes to edit styles. Row heights are resolved by
' GetRowHeight and summed by GetCellHeightHasRowspan, and MakeImg and MakeTxt use those sums to
' size images and text boxes. GetPicAfterSelected fetches pictures and files into the chart folder
' through GetPicFileToLocal, writes the resulting "src" back into each cell and records each item
' in case_pic or case_link. MakeImg and MakeHref return an empty string for a cell whose "v" is
' empty or that has no "src" key, so they have nothing to render until a "src" is present.
Imports System.Web
Imports System.Drawing
Namespace ESWeb10.ESWeb10
Partial Public Class ExcelView
    Shared Function stdType2TdStyle(ByVal stdType As Integer) As editStyle
        ' Passes no field, so code 8 always maps to the decode barcode style here.
        Return stdType2TdStyleNew(stdType, Nothing)
    End Function

    Shared Function stdType2TdStyleNew(ByVal stdType As Integer, ByVal f As ESRtField) As editStyle
        Dim ret As editStyle = editStyle.textbox
        ' The raw code is kept as the result first, so zero or a negative code that matches no
        ' case below is returned cast to editStyle unchanged.
        ret = stdType
        Select Case stdType
            Case 3
                ret = editStyle.dropdown
            Case 4
                ret = editStyle.tree
            Case 5
                ret = editStyle.list
            Case 6
                ret = editStyle.dynamic
            Case 8
                ret = editStyle.k2dBarcodeUseTypeDecode
                ' Only the first entry of FldStdList is checked; if it is marked for writing, the
                ' barcode is encoded rather than decoded.
                If f IsNot Nothing AndAlso Not f.FldStdList Is Nothing Then
                    If CType(f.FldStdList.Item(0), ESRtFldStd).UseTypeOf2dBarcode = CesEnum_UseTypeOf2dBarcode.kUseTypeOf2dBarcode_Write Then
                        ret = editStyle.k2dBarcodeUseTypeEncode
                    End If
                End If
            Case 10
                ret = editStyle.sign
            Case 9
                ret = editStyle.infoCollection
            ' Any other positive code, such as 1, 2 or 7, falls back to a plain textbox.
            Case Else
                If stdType > 0 Then
                    ret = editStyle.textbox
                End If
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Sums the rows r1 through r2 inclusive, so hidden rows add 0. Example: rows 5 to 7 with row 6
    ''' hidden, row 7 at 20 and a standard height of 15 give 15 + 0 + 20 = 35.
    ''' </summary>
    Shared Function GetCellHeightHasRowspan(ByVal r1 As Integer, ByVal r2 As Integer, ByVal rowsHidden As Dictionary(Of Integer, Integer), ByRef rowsNotstd As Dictionary(Of Integer, Integer), ByVal stdHeight As Double)
        Dim ret As Double = 0
        For c As Integer = r1 To r2
            ret += GetRowHeight(c, rowsHidden, rowsNotstd, stdHeight)
        Next
        Return ret
    End Function

    Shared Function MakeImg(ByRef oCell As Hashtable, ByVal sheetNo As Integer, ByVal r As Long, ByVal c As Long, ByRef arrT As ArrayList,
                            ByVal mRm As System.Resources.ResourceManager,
                            ByVal rowsHidden As Dictionary(Of Integer, Integer),
                            ByVal rowsNotstd As Dictionary(Of Integer, Integer),
                            ByVal stdHeight As Double,
                            ByVal page As Web.UI.Page,
                            Optional ByRef td As UI.HtmlControls.HtmlGenericControl = Nothing,
                            Optional ByVal colwidths As ArrayList = Nothing) As String
        ' Both an empty value and a missing "src" produce no markup at all.
        If PubWeb.getProp(oCell, "v", "") = "" Then Return ""
        If Not oCell.ContainsKey("src") Then Return ""
        Dim src As String = oCell("src")

        Dim colT, colFromT, colToT As Integer
        Dim height, width As Double
        Dim r1 As Integer
        Dim picElement, picAttr As String
        picElement = ""
        Dim picSpanAttr As String = ""

        src = page.Server.UrlDecode(src)

        ' The hover menu hook is added only when "s" is above -1; the click handler is added
        ' either way.
        If (CInt(oCell("s")) > -1) Then
            picElement = "<img class='contextmenu1' title='" + mRm.GetString("S00273") + "' onclick='javascript:if (window.clickImage) clickImage(event);' onmouseenter='javascript:if (window.createMenu) createMenu(event, 1);' src='../chart/" + src + "'"
        Else
            picElement = "<img class='contextmenu1' title='" + mRm.GetString("S00273") + "' onclick='javascript:if (window.clickImage) clickImage(event);' src='../chart/" + src + "'"
        End If

        picAttr = "style='cursor:pointer;border:0;"

        Dim colWidth As String = ""
        If oCell.ContainsKey("colSpan") = False Then
            ' Widths are stored as text with a two-character unit suffix that is cut off before
            ' the number is used, so "54pt" yields 54.
            If arrT(0)(c).containskey("width") Then
                colWidth = arrT(0)(c).item("width")
                width = colWidth.Substring(0, colWidth.Length - 2)
            Else '配置内容，未设置单元格宽度，以工作表宽度作为div宽度，与网格线区域对应；未设置单元格宽度的(边线间)单元格都改为不占位
                If Not colwidths Is Nothing Then
                    colWidth = colwidths.Item(c).item("width")
                    width = colWidth.Substring(0, colWidth.Length - 2)
                Else
                    colWidth = "100%"
                    width = 0
                End If
            End If
        Else
            ' A merged cell sums the widths of every column from c through c + colSpan - 1; with
            ' colSpan 3 starting at column 2, columns 2, 3 and 4 are added.
            colFromT = c
            colToT = colFromT + oCell("colSpan") - 1
            width = 0
            For colT = colFromT To colToT
                If arrT(0)(colT).containskey("width") Then
                    colWidth = arrT(0)(colT).item("width")
                    width = width + colWidth.Substring(0, colWidth.Length - 2)
                Else '配置内容，未设置单元格宽度，以工作表宽度作为div宽度，与网格线区域对应；未设置单元格宽度的(边线间)单元格都改为不占位
                    If Not colwidths Is Nothing Then
                        colWidth = colwidths.Item(colT).item("width")
                        width = width + colWidth.Substring(0, colWidth.Length - 2)
                    Else
                        colWidth = "100%"
                        width = 0
                    End If
                End If
            Next
        End If


        Dim rowHeight As String = ""
        r1 = r '图片占满第一行
        If oCell.ContainsKey("rowSpan") Then
            ' The height covers rows r through r + rowSpan - 1, so a rowSpan of 2 at row 4 spans
            ' rows 4 and 5.
            r1 = r + oCell("rowSpan") - 1
        End If
        height = GetCellHeightHasRowspan(r, r1, rowsHidden, rowsNotstd, stdHeight)
        ' With no usable width and a height of at most 8, the image just fills its cell at 100%
        ' both ways instead of being scaled.
        If (width <= 0 AndAlso height <= 8) Then
            colWidth = "100%"
            rowHeight = "100%"
            picAttr = picAttr + "width:" + colWidth + ";"
            picAttr = picAttr + "height:" + rowHeight + ";"
        Else
            Dim Img As Bitmap

            ' The summed width is scaled by 96/72 (points to pixels at 96 dpi), so 54 becomes 72.
            ' The height is not scaled.
            width = width * 96 / 72

            Dim OW As Double = width
            Dim OH As Double = height

            Dim offest As Integer
            Dim dReduct As Double
            Dim QRHeight, QRWidth As Single

            Dim rFileWidth, rFileHeight As Integer
            '对象类型（0=rtf去上下左右 1-29保留给以后可能的扩展,22=鉴定报告的母版上图片,23=鉴定报告的母版上二维码)
            If (oCell("bt") = 22 OrElse oCell("bt") = 23) Then
                dReduct = 1
                Dim strPicFileName As String = page.Server.MapPath("../chart/" & src)
                ' The bitmap is opened only to read its pixel size and is disposed at once, so the
                ' file is not held open.
                Img = New Bitmap(strPicFileName)
                rFileWidth = Img.Width
                rFileHeight = Img.Height
                Img.Dispose()
                Img = Nothing

                ' Both the box and the picture are first made square on their smaller side, and
                ' then the smaller of the two squares wins, so a code is never enlarged. Example:
                ' a 100x60 box with dReduct 1 gives 58x58, a 200x150 file gives 150x150, and the
                ' result is 58x58.
                If oCell("fld2dBarCodeType") = CESEnum_CodeType.kQRCode OrElse oCell("fld2dBarCodeType") = CESEnum_CodeType.kDataMatrix Then
                    '二维码图片特殊处理,按照长宽中按照设定分辨率小的一边缩放图片
                    QRWidth = width - dReduct * 2
                    QRHeight = height - dReduct * 2
                    If QRWidth > QRHeight Then '控件宽大于高
                        QRWidth = QRHeight
                    Else
                        QRHeight = QRWidth
                    End If
                    If rFileHeight > rFileWidth Then '图片的高大于宽
                        rFileHeight = rFileWidth
                    Else
                        rFileWidth = rFileHeight
                    End If
                    If rFileHeight > QRHeight Then
                        rFileHeight = QRHeight
                        rFileWidth = QRWidth
                    Else
                        QRHeight = rFileHeight
                        QRWidth = rFileWidth
                    End If
                Else
                    '其他情况再按照原始宽高比例缩放
                    Dim imgHeight, imgWidth As Integer
                    QRWidth = width - dReduct * 2
                    QRHeight = height - dReduct * 2
                    '按原比例缩放
                    Dim dRaw, dStd As Double
                    ' Each ratio measures how far the file overflows the box along one axis. The
                    ' axis that overflows more sets the size and the other axis follows the file's
                    ' aspect ratio, so the picture fits inside the box without distortion.
                    dRaw = rFileWidth / width
                    dStd = rFileHeight / height
                    If dRaw >= dStd Then
                        imgWidth = width - dReduct * 2
                        imgHeight = imgWidth * rFileHeight / rFileWidth
                    Else
                        imgHeight = height - dReduct * 2
                        imgWidth = rFileWidth * imgHeight / rFileHeight
                    End If
                    ' Size is clamped to at least 1 pixel, so a very small box cannot produce a
                    ' zero or negative size.
                    If imgWidth <= 0 Then imgWidth = 1
                    If imgHeight <= 0 Then imgHeight = 1
                    offest = (width - imgWidth) / 2
                    Dim offsetY As Single
                    offsetY = CInt((height - imgHeight) / 2)
                    QRHeight = imgHeight
                    QRWidth = imgWidth
                End If

            Else
                ' Ordinary pictures keep a 5-pixel margin on each side. Example: a 200x100 box and
                ' a 380x100 file give ratios 1.9 and 1, so the width is 200 - 10 = 190 and the
                ' height is 190 * 100 / 380 = 50.
                dReduct = 5
                Dim strPicFileName As String = page.Server.MapPath("../chart/" & src)
                Img = New Bitmap(strPicFileName)
                rFileWidth = Img.Width
                rFileHeight = Img.Height
                Img.Dispose()
                Img = Nothing

                Dim imgWidth, imgHeight As Integer

                Dim dRaw, dStd As Double
                dRaw = rFileWidth / width
                dStd = rFileHeight / height
                If dRaw >= dStd Then
                    '调整控件大小
                    imgWidth = width - dReduct * 2
                    imgHeight = imgWidth * rFileHeight / rFileWidth
                Else
                    imgHeight = height - dReduct * 2
                    imgWidth = rFileWidth * imgHeight / rFileHeight
                End If
                If imgWidth <= 0 Then imgWidth = 1
                If imgHeight <= 0 Then imgHeight = 1
                offest = (width - imgWidth) / 2
                Dim offsetY As Single
                offsetY = CInt((height - imgHeight) / 2)
                QRWidth = imgWidth
                QRHeight = imgHeight

                ' The cell is centred only when the caller passes one, so that the scaled picture
                ' sits in the middle of its box.
                If Not td Is Nothing Then
                    td.Style.Add("text-align", "center")
                    td.Style.Add("vertical-align", "middle")
                End If

            End If

            picAttr = picAttr & "width:" & QRWidth & "px;"
            picAttr = picAttr & "height:" & QRHeight & "px;"
        End If
        picElement = picElement + picAttr + "'></img>"

        Return picElement
    End Function

    Shared Function GetRowHeight(ByVal r As Integer, ByVal rowsHidden As Dictionary(Of Integer, Integer), ByRef rowsNotstd As Dictionary(Of Integer, Integer), ByVal stdHeight As Double) As Double
        ' A hidden row takes precedence over any custom height recorded for the same row.
        If rowsHidden.ContainsKey(r) Then
            Return 0 '隐藏行返回0
        End If
        If (rowsNotstd.ContainsKey(r)) Then
            Return rowsNotstd(r)
        Else
            Return stdHeight
        End If
    End Function

    Shared Function MakeHref(ByRef oCell As Hashtable, ByVal page As Web.UI.Page) As String
        If PubWeb.getProp(oCell, "v", "") = "" Then Return ""
        If Not oCell.ContainsKey("src") Then Return ""

        Dim atr As String
        ' Multi-file cells open through the page's fileview script with no new window; single
        ' files get a direct link in a new tab.
        Dim isMultiFile As Boolean = (PubWeb.getProp(oCell, "multi", 0) = 1)
        Dim hrefT As String = "<a href='"
        Dim cssN As String
        If isMultiFile Then
            hrefT &= "javascript:fileview("""
        End If
        Dim src As String = oCell("src")
        ' Encoding is applied when the setting is absent or "1". The first len("../chart/") = 9
        ' characters of src are then dropped before encoding, so src is expected to start with
        ' that folder prefix.
        If System.Configuration.ConfigurationManager.AppSettings("LinkURLEncode") Is Nothing OrElse System.Configuration.ConfigurationManager.AppSettings("LinkURLEncode") = "1" Then
            hrefT &= "../chart/" & page.Server.UrlPathEncode(src.Substring(Len("../chart/")))
        Else
            hrefT &= src
        End If
        If isMultiFile Then
            hrefT &= """)"
        End If
        hrefT &= "'"

        ' The cell value becomes the anchor id so that the click and menu handlers can identify
        ' the item.
        hrefT = hrefT & " id='" & oCell("v") & "'"
        If Not isMultiFile Then
            hrefT &= " Target='_blank'"
        End If
        cssN = GetHrefCssName_(oCell)

        't模式下用右键菜单
        cssN = cssN + " contextmenu0" '2013-08-05,不区分模板定义文件前十种类型
        ' Trim removes the leading space when the cell has no css class, leaving just
        ' "contextmenu0".
        hrefT = hrefT & " class='" & cssN.Trim() & "'"

        hrefT = hrefT & " onclick='javascript:if (window.clickImage) clickImage(event);'"

        If (CInt(oCell("s")) > -1) Then
            hrefT &= " onmouseenter='javascript:if (window.createMenu) createMenu(event, 0);'"
        End If

        hrefT &= " >"
        ' Display text is HTML-encoded, so markup in "txt" shows up as literal text.
        hrefT &= HttpUtility.HtmlEncode(CStr(oCell("txt"))) & "</a>"

        Return hrefT
    End Function
    Shared Function MakeHrefForUrl(ByRef oCell As Hashtable, ByVal page As Web.UI.Page) As String
        If PubWeb.getProp(oCell, "v", "") = "" Then Return ""

        Dim atr As String
        Dim hrefT As String = "<a href='"
        Dim cssN As String
        Dim v As String = PubWeb.getProp(oCell, "v", "")
        If Not System.Text.RegularExpressions.Regex.IsMatch(v.ToLower, "^(http:|https:|ftp:|mailto:)") Then
            v = IIf(v.IndexOf("@") > 0, "mailto:", "http://") & v
        End If
        ' The whole address is attribute-encoded, so quotes inside it cannot end the href.
        hrefT &= HttpUtility.HtmlAttributeEncode(v)
        hrefT &= "'"

        hrefT &= " Target='_blank'"
        cssN = GetHrefCssName_(oCell)

        't模式下用右键菜单
        cssN = cssN + " contextmenu0" '2013-08-05,不区分模板定义文件前十种类型
        hrefT = hrefT & " class='" & cssN.Trim() & "'"

        hrefT = hrefT & " onclick='javascript:if (window.clickImage) clickImage(event);'"

        If (CInt(oCell("s")) > -1) Then
            hrefT &= " onmouseenter='javascript:if (window.createMenu) createMenu(event, 0);'"
        End If

        hrefT &= " >"
        hrefT &= HttpUtility.HtmlEncode(CStr(oCell("txt"))) & "</a>"

        Return hrefT
    End Function

    Shared Function MakeTxt(ByRef oCell As Hashtable, ByVal r As Integer, ByVal c As Integer, ByVal kk As String, ByVal isNotStdRow As Boolean, ByVal rowsHidden As Dictionary(Of Integer, Integer), ByRef rowsNotstd As Dictionary(Of Integer, Integer), ByVal stdHeight As Integer) As String
        Dim ret As String = ""
        If oCell.ContainsKey("txt") Then
            ret = oCell("txt")
        End If
        '小于号等无法编码
        ret = HttpUtility.HtmlEncode(ret).Replace(vbCrLf, "<br>").Replace(vbLf, "<br>").Replace(" ", "&nbsp;")

        Dim isReportSingleRowline As Boolean = False
        If isNotStdRow = False Then
            isReportSingleRowline = True
        End If

        ' The link target is resolved later by GotoLink from the link value, row, column and kk,
        ' so the row and column passed in are the ones it uses.
        If oCell.ContainsKey("link") Then
            '链接
            '支持相对行列移动，所以不能在调用时生成链接地址
            ''单引号,本单元非空或通过以下途径访问跳转
            ret = "<a href='#' " & GetHrefHtmlCss_(oCell) & " onclick=""javascript:GotoLink(" & oCell("link") & "," & r & "," & c & ",'" & kk & "');"">" & ret & "</a>"

        ElseIf isReportSingleRowline Then
            Dim divStyle As String = ""
            Dim divClssName As String = ""

            If oCell.ContainsKey("css") Then
                divClssName = oCell("css") & "-div"
            End If
            ' Merged cells cap the div at the summed height of their rows, and the expression()
            ' form is the old IE equivalent of max-height. Example: rows of 15 and 20 give 35px.
            If oCell.ContainsKey("rowSpan") Then
                Dim ch As Integer = GetCellHeightHasRowspan(r, oCell.Item("rowSpan") + r - 1, rowsHidden, rowsNotstd, stdHeight)
                divStyle = " style=""max-height:" & ch & "px;_height: expression(this.scrollHeight > " & ch & " ? '" & ch & "px': 'auto');"""
                If divClssName.Length > 0 Then
                    divStyle = divStyle & "class='" & divClssName & "'"
                End If
            Else
                ' Cells without rowSpan get a height class built from the row's custom height, or
                ' from stdHeight if it has none, plus the cell's css-div class when one exists.
                divStyle = " class='" & PubWeb.GetCssClsHeightName(If(rowsNotstd.ContainsKey(r), rowsNotstd(r), stdHeight)) & "-div "
                If divClssName.Length > 0 Then
                    divStyle = divStyle & divClssName
                End If
                divStyle = divStyle & "'"
            End If
            ret = "<div " & divStyle & ">" & ret & "</div>"
        End If

        Return ret
    End Function

    ''' <summary>
    ''' The path argument receives the full local path from picToLocal, and the return value is the
    ''' web path "../chart/" + file name. Example: "C:\x\chart\p1.jpg" returns "../chart/p1.jpg". An
    ''' empty path returns "".
    ''' </summary>
    Shared Function GetPicFileToLocal(ByVal sPicNo As String, ByVal thisConn As connInfo, Optional ByRef path As String = "", Optional ByVal picOrLink As Integer = 1) As String
        Dim f As String = ""
        Dim m As cESM = New cESM()
        m.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        path = m.picToLocal(sPicNo, picOrLink)
        ' Any nonzero error number from cESM is raised as an exception, so the caller's loop stops
        ' at the first failed fetch.
        If m.ErrNumber <> 0 Then
            Throw New Exception("查看图片出错(" & m.ErrNumber & "): " & m.ErrDescription)
        End If
        If Not String.IsNullOrEmpty(path) Then
            f = Mid(path, InStrRev(path, "\", -1, CompareMethod.Binary) + 1)
            f = "../chart/" & f
        End If
        Return f
    End Function

    Public Shared Sub GetPicAfterSelected(ByVal kk As String, ByVal thisConn As connInfo, ByVal page As Web.UI.Page, ByRef arrFill As ArrayList)
        Dim btCode As Integer
        Dim bT As Long
        Dim cT As Long
        Dim oCellTemp As Hashtable
        Dim enumT As IEnumerator
        enumT = arrFill.GetEnumerator

        Dim rT As Long
        Dim sFld As String
        Dim iShT As Integer

        Dim src As String = ""
        Dim localPath As String = ""
        Dim sImgNo As String

        Dim thisDba As CLDBCommon.IDBAccessor = DBHelper.CreateDba2Local(thisConn.localDBKey, "")
        While (enumT.MoveNext)
            oCellTemp = enumT.Current
            btCode = oCellTemp("bt")
            sImgNo = oCellTemp("v")
            ' Only cell types 6, 22 and 7 are processed, and type 7 is fetched as a file
            ' (picOrLink 2) rather than a picture.
            If btCode <> 6 AndAlso btCode <> 22 AndAlso btCode <> 7 Then Continue While
            If sImgNo = "" Then Continue While
            iShT = oCellTemp("t")
            rT = oCellTemp("r")
            bT = oCellTemp("c")
            '查看路径
            src = oCellTemp("src")
            sFld = oCellTemp("fld")
            If (src = "") Then
                ' The fetched src is stored back into the same cell Hashtable, so the renderers
                ' later see it without another fetch.
                src = GetPicFileToLocal(oCellTemp("picNo"), thisConn, localPath, IIf(btCode = 7, 2, 1))

                '保存信息
                oCellTemp("src") = src

            Else
                ' Cells that already have a src are mapped to the local chart folder by file name
                ' alone, which fills in the path column.
                localPath = page.Server.MapPath("../chart") & "\" & System.IO.Path.GetFileName(src)
            End If

            If (src = "") Then
                Continue While
            End If
            If btCode = 7 Then
                Dim fileName As String

                fileName = System.IO.Path.GetFileName(src)
                ' If picNo appears in the file name, the name is cut after len(picNo) + 1
                ' characters. Example: picNo "P12" and "P12_report.pdf" give "report.pdf".
                If InStrRev(fileName, oCellTemp("picNo")) > 0 Then
                    fileName = Mid(fileName, Len(oCellTemp("picNo")) + 2)
                End If
                ' Hashtable.Add raises an error if the cell already has a "display" key.
                oCellTemp.Add("display", fileName) '供激发自动保存时用

                Dim oParams As New CLDBCommon.cESParams

                oParams.SetText(0, "kk", kk)
                oParams.SetText(1, "no", sImgNo)
                oParams.SetInt(2, "state", 1)
                oParams.SetText(3, "name", sImgNo)
                oParams.SetText(4, "type", System.IO.Path.GetExtension(localPath))
                oParams.SetText(5, "path", localPath)
                oParams.SetText(6, "rtfId", sFld)
                oParams.SetInt(7, "sh", iShT)
                oParams.SetInt(8, "r", rT)
                oParams.SetInt(9, "c", bT)
                oParams.SetText(10, "display", fileName)
                oParams.SetText(11, "fileName", fileName)
                ' Links go to case_link with the display and file names; other types go to
                ' case_pic with the same first ten columns.
                thisDba.InsertTable("case_link", oParams)

            Else
                Dim oParams As New CLDBCommon.cESParams

                oParams.SetText(0, "kk", kk)
                oParams.SetText(1, "no", sImgNo)
                oParams.SetInt(2, "state", 1)
                oParams.SetText(3, "name", sImgNo)
                oParams.SetText(4, "type", System.IO.Path.GetExtension(localPath))
                oParams.SetText(5, "path", localPath)
                oParams.SetText(6, "rtfId", sFld)
                oParams.SetInt(7, "sh", iShT)
                oParams.SetInt(8, "r", rT)
                oParams.SetInt(9, "c", bT)
                thisDba.InsertTable("case_pic", oParams)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Returns a ready class attribute, or an empty string when the cell has no css.
    ''' </summary>
    Private Shared Function GetHrefHtmlCss_(ByRef oCell As Hashtable) As String
        Dim hrefT As String
        Dim cssN As String

        hrefT = ""
        cssN = GetHrefCssName_(oCell)
        If cssN.Length > 0 Then
            hrefT = "class='" & cssN & "'"
        End If

        Return hrefT
    End Function

    ''' <summary>
    ''' The "-div" suffix matches the class name MakeTxt gives the text div, so links and text share
    ''' one style.
    ''' </summary>
    Private Shared Function GetHrefCssName_(ByRef oCell As Hashtable) As String
        Dim cssN As String
        cssN = ""
        If oCell.ContainsKey("css") Then
            cssN = oCell("css") & "-div"
        End If
        Return cssN
    End Function
End Class
End Namespace
