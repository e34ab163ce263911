' Turns cell descriptions held in Hashtables, keyed by ProNames constants, into HTML fragments for
' a sheet shown in a web page: text blocks, image boxes and hyperlinks, plus a mapping from a
' numeric cell type to an edit style. GetRowHeight gives one row's height, GetCellHeightHasRowspan
' sums it over a merged range, and MakeImg and MakeTxt both size their output from that sum.
' GetPicAfterSelected walks a list of cell records, copies pictures to the local tmp folder
' through GetPicFileToLocal, and inserts one row per picture or sign into a local table. Hidden
' rows and non-standard heights arrive as dictionaries keyed by row number, so callers supply both
' along with the standard height.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports ESWeb10.ESWeb10
Imports CLDBCommon
Namespace ESWeb10.ESWeb10
Partial Public Class ExcelView

    ''' <summary>
    ''' 获得标准td样式
    ''' </summary>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' With no field supplied, type 8 always maps to the barcode-decode style.
    ''' </summary>
    Public Shared Function stdType2TdStyle(ByVal stdType As Integer) As editStyle
        Return stdType2TdStyleNew(stdType, Nothing)
    End Function
#End If
    ''' <summary>
    ''' 根据单元格类型、字段、获得td编辑样式
    ''' </summary>
    ''' <param name="stdType">单元格类型</param>
    ''' <param name="f">如果类型是8，则用到</param>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared Function stdType2TdStyleNew(ByVal stdType As Integer, f As ESRtField) As editStyle
        Dim re As editStyle = editStyle.textbox
        ' The incoming integer is first taken as the style itself, so zero and negative numbers
        ' match no case below and come back as that value converted to editStyle.
        re = stdType
        Select Case stdType
            Case 3
                re = editStyle.dropdown
            Case 4
                re = editStyle.tree
            Case 5
                re = editStyle.list
            Case 6
                re = editStyle.dynamic
            Case 8
                re = editStyle.k2dBarcodeUseTypeDecode
                ' Only the first entry of FldStdList decides between encode and decode; a null
                ' field or null list keeps the decode style.
                If f IsNot Nothing AndAlso f.FldStdList IsNot Nothing AndAlso f.FldStdList(0).UseTypeOf2dBarcode = CesEnum_UseTypeOf2dBarcode.UseTypeOf2dBarcodeEncode Then
                    re = editStyle.k2dBarcodeUseTypeEncode
                End If
            Case 10
                re = editStyle.sign
            Case 9
                re = editStyle.infoCollection
            ' Any other positive type, for example 1, 2 or 7, falls to the plain textbox style.
            Case Is > 0
                re = editStyle.textbox
        End Select
        Return re
    End Function
#End If
    ''' <summary>
    ''' 实现坐标为r->r+rowspan的图片
    ''' </summary>
    ''' <param name="sheetNo">本坐标的图片在哪个sheet显示。如果是-1，表示显示在各个sheet，只在指定sheet上显示时才用</param>
    ''' <param name="rowsHidden">隐藏行数组，存放隐藏行行号（固定是0-none）</param>
    ''' <param name="rowsNotstd">非标准行（固定是0-none），其行高</param>
    ''' <param name="stdHeight">标准行高，单位像素</param>
    ''' <param name="td">图片在td中，所以有此参数，有时候不能用td，所以可以为nothing</param>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Builds an img tag followed by a div whose inline style gives the image box size in pixels,
    ''' fitted inside the cell's width and merged height. Returns an empty string when the cell has
    ''' no value or no colspan key.
    ''' </summary>
    Public Shared Function MakeImg(ByRef oCell As Hashtable, ByVal sheetNo As Integer, ByVal r As Long, ByVal c As Long, ByRef arrT As ArrayList, mRm As System.Resources.ResourceManager _
            , rowsHidden As Dictionary(Of Integer, Integer), rowsNotstd As Dictionary(Of Integer, Integer), stdHeight As Double _
            , page As Page, Optional ByRef td As HtmlGenericControl = Nothing, Optional colwidths As ArrayList = Nothing _
            ) As String
        Dim iii As Double, jjj As Double
        Dim widthsEm As Double
        Dim height As Double
        If PubWeb.getProp(oCell, ProNames.kvalue, "") = "" Then Return ""
        If Not oCell.ContainsKey(ProNames.kcolspan) Then Return ""
        Dim url As String '图片地址
        url = oCell.Item(ProNames.kvalue)
        Dim imgevent As String
        Dim div As String
        imgevent = "" : div = ""
        ' The stored value is URL-decoded before it serves both as the img source and as the file
        ' name read from disk below.
        url = page.Server.UrlDecode(url)
        Dim strWidth As String
        ' Cells with inputType above -1 get no click handler; the others call OnBntClickOttAfRead
        ' with action 7.
        If CInt(oCell.Item(ProNames.kinputType)) > -1 Then
            imgevent = "<img id=""" & mRm.GetString(MultiLang.lanID_pic) & """ src=""" & System.Web.HttpUtility.HtmlAttributeEncode(url) & """ o >"
        Else
            imgevent = "<img id=""" & mRm.GetString(MultiLang.lanID_pic) & """ src=""" & System.Web.HttpUtility.HtmlAttributeEncode(url) & """ onclick=""OnBntClickOttAfRead(7,this)"">"
        End If
        div = "<div class=""divwordimagin"" style="""
        strWidth = ""
        ' Without a data input field only column c's width is used, looked up first in the first
        ' entry of arrT and then in colwidths.
        If oCell.ContainsKey(ProNames.kdataInputFieldID) = False Then
            ' Each width string is parsed by dropping its last two characters, so it must end in a
            ' two-character unit suffix; for example 48 followed by two letters gives 48.
            If arrT(0)(c).ContainsKey("int19184") Then
                strWidth = arrT(0)(c)("int19184")
                widthsEm = CDbl(strWidth.Substring(0, strWidth.Length - 2))
            ElseIf colwidths IsNot Nothing Then
                strWidth = colwidths(c)("int19184")
                widthsEm = CDbl(strWidth.Substring(0, strWidth.Length - 2))
            Else
                strWidth = "100%"
                widthsEm = 0
            End If
        Else
            ' With a data input field the widths of all columns covered by colspan are summed,
            ' e.g. c=2 and colspan 3 sums columns 2 to 4; a column found in neither source resets
            ' the running sum to 0 and later columns add onto that.
            Dim m As Integer, n As Integer
            m = CInt(c)
            n = c + oCell.Item(ProNames.kcolspan) - 1
            widthsEm = 0
            For i As Integer = m To n
                If arrT(0)(i).ContainsKey("int19184") Then
                    strWidth = arrT(0)(i)("int19184")
                    widthsEm += CDbl(strWidth.Substring(0, strWidth.Length - 2))
                Else
                    If colwidths IsNot Nothing Then
                        strWidth = colwidths(i)("int19184")
                        widthsEm += CDbl(strWidth.Substring(0, strWidth.Length - 2))
                    Else
                        strWidth = "100%"
                        widthsEm = 0
                    End If
                End If
            Next
        End If
        Dim styleHeight As String = ""
        Dim r2Nouse As Integer = r
        ' A rowspan makes the height cover rows r to r+rowspan-1; without it only row r counts.
        If oCell.ContainsKey(ProNames.krowspan) Then r2Nouse = r + oCell.Item(ProNames.krowspan) - 1
        height = GetCellHeightHasRowspan(r, r2Nouse, rowsHidden, rowsNotstd, stdHeight)
        ' When the width is unknown and the height is at most 8 pixels, the box is sized in
        ' percent to fill the cell instead of in pixels.
        If widthsEm <= 0 AndAlso height <= 8 Then
            '如果单元格设置太小，这个图也不能获取坐标了，必须给它一定的宽，高
            strWidth = "100%"
            styleHeight = "height:100%"
            div = div & "width:" & strWidth & ";"
            div = div & styleHeight & ";background-size:contain;background-repeat:no-repeat; background-position:center; border:none;  vertical-align:middle;margin:auto;"
        Else
            ' For example, a summed width of 72 becomes 96.
            widthsEm = widthsEm * 96 / 72 '把像素坐标装换为图片计算的坐标 115%
            jjj = widthsEm
            iii = height
            Dim theBordWei As Integer = 0
            Dim pWidth As Integer, pHeight As Integer
            Dim myPicLeft As Single, myPicTop As Single, aWidth As Single, aHeight As Single
            ' Input types 22 and 23 read the image from tmp/TmpImg and keep a 1-pixel border;
            ' every other type reads from tmp and keeps 5 pixels.
            If oCell.Item(ProNames.kinputType) = 22 OrElse oCell.Item(ProNames.kinputType) = 23 Then '标记、手写 
                theBordWei = 1
                ' The bitmap is opened only to read its pixel size and is disposed at once so the
                ' file is not held open.
                Dim bmpT As New System.Drawing.Bitmap(page.Server.MapPath("tmp/TmpImg/" & url))
                pWidth = bmpT.Width : pHeight = bmpT.Height
                bmpT.Dispose() : bmpT = Nothing
                If oCell.Item(ProNames.kcodeType) = CESEnum_CodeType.kQRCode _
                        OrElse oCell.Item(ProNames.kcodeType) = CESEnum_CodeType.kDataMatrix Then
                    ' Square codes get a square box: the smaller side of the cell area, the
                    ' smaller side of the image, then the smaller of those two. E.g. a 96x40 area
                    ' and a 200x150 image give 94x38, squared to 38x38, and the image's 150 is cut
                    ' to 38.
                    aWidth = widthsEm - (theBordWei * 2)
                    aHeight = height - (theBordWei * 2)
                    If aWidth > aHeight Then
                        aWidth = aHeight
                    Else
                        aHeight = aWidth
                    End If
                    If pHeight > pWidth Then
                        pHeight = pWidth
                    Else
                        pWidth = pHeight
                    End If
                    If pHeight > aHeight Then
                        pHeight = aHeight
                        pWidth = aWidth
                    Else
                        aHeight = pHeight
                        aWidth = pWidth
                    End If
                Else
                    aWidth = widthsEm - (theBordWei * 2)
                    aHeight = height - (theBordWei * 2)
                    Dim ratioW As Double, ratioH As Double
                    Dim myPicWid As Integer, myPicHei As Integer
                    ' The ratios compare image size to cell size per axis, with ratioH holding the
                    ' width ratio; the axis with the larger ratio is filled and the other scaled
                    ' to keep the aspect. E.g. a 96x40 cell and a 200x100 image give 2.08 and 2.5,
                    ' so height becomes 38 and width 200*38/100 = 76.
                    ratioH = pWidth / jjj
                    ratioW = pHeight / iii
                    If ratioH >= ratioW Then
                        myPicWid = jjj - (theBordWei * 2)
                        myPicHei = (myPicWid * pHeight) / pWidth
                    Else
                        myPicHei = iii - (theBordWei * 2)
                        myPicWid = (pWidth * myPicHei) / pHeight
                    End If
                    ' Each side is forced to at least 1 pixel so a very small cell still yields a
                    ' box.
                    If myPicWid <= 0 Then
                        myPicWid = 1
                    End If
                    If myPicHei <= 0 Then
                        myPicHei = 1
                    End If
                    myPicLeft = CInt((jjj - myPicWid) / 2)
                    myPicTop = CInt((iii - myPicHei) / 2)
                    aWidth = myPicWid : aHeight = myPicHei
                End If
            Else '标记、手写以外
                theBordWei = 5
                Dim bmpT As New System.Drawing.Bitmap(page.Server.MapPath("tmp/" & url))
                Dim pWidthNo As Integer, pHeightNo As Integer
                Dim dbWidthNo As Double, dbHeightNo As Double
                pWidthNo = bmpT.Width : pHeightNo = bmpT.Height
                bmpT.Dispose() : bmpT = Nothing
                ' Same fit as above with a 5-pixel margin on each side; newmyPicTop holds the
                ' fitted height. E.g. 96x40 and a 300x100 image give 3.125 against 2.5, so width
                ' 86 and height 86*100/300 = 28.67, stored as 29.
                dbWidthNo = pWidthNo / jjj : dbHeightNo = pHeightNo / iii
                Dim newmyPicWid As Integer, newmyPicTop As Integer
                If dbWidthNo >= dbHeightNo Then
                    newmyPicWid = jjj - theBordWei * 2
                    newmyPicTop = (newmyPicWid * pHeightNo) / pWidthNo
                Else
                    newmyPicTop = iii - theBordWei * 2
                    newmyPicWid = (pWidthNo * newmyPicTop) / pHeightNo
                End If
                If newmyPicWid <= 0 Then
                    newmyPicWid = 1
                End If
                If newmyPicTop <= 0 Then
                    newmyPicTop = 1
                End If
                myPicLeft = CInt((jjj - newmyPicWid) / 2)
                myPicTop = CInt((iii - newmyPicTop) / 2)
                aWidth = newmyPicWid : aHeight = newmyPicTop
                ' When a td is given it is stretched and vertically centred so the box sits in the
                ' middle of the cell.
                If td IsNot Nothing Then
                    td.Style.Add("height", "100%")
                    td.Style.Add("vertical-align", "middle")
                End If
            End If
            div = div & "width:" & aWidth & "px;"
            div = div & "height:" & aHeight & "px"
        End If
        ' The div string opened with style=" is closed here, so the style text added above must
        ' not contain a double quote.
        imgevent = imgevent & div & """></div>"
        MakeImg = imgevent
    End Function
#End If
    ''' <summary>
    ''' 单元格有合并行的计算,返回合并后的行高
    ''' </summary>
    ''' <param name="rowsHidden">隐藏行数组，存放隐藏行行号（固定是0-none）</param>
    ''' <param name="rowsNotstd">非标准行（固定是0-none），其行高</param>
    ''' <param name="stdHeight">标准行高，单位像素</param>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Adds GetRowHeight for every row from r1 to r2 inclusive and returns 0 when r2 is below r1.
    ''' The running total is an Integer, so each height is rounded as it is added, and with no
    ''' declared return type the result comes back as Object. E.g. rows 3 to 5 with row 4 hidden,
    ''' row 5 set to 30 and standard 20 give 20+0+30 = 50.
    ''' </summary>
    Public Shared Function GetCellHeightHasRowspan(ByVal r1 As Integer, ByVal r2 As Integer,
                                                rowsHidden As Dictionary(Of Integer, Integer), ByRef rowsNotstd As Dictionary(Of Integer, Integer), stdHeight As Double)
        Dim r As Integer
        Dim height As Integer = 0
        For r = r1 To r2
            height += GetRowHeight(r, rowsHidden, rowsNotstd, stdHeight)
        Next
        GetCellHeightHasRowspan = height
    End Function
#End If
    ''' <summary>
    ''' 获得某行高度
    ''' </summary>
    ''' <param name="r">行号</param>
    ''' <param name="rowsHidden">隐藏行数组，存放隐藏行行号（固定是0-none）</param>
    ''' <param name="rowsNotstd">非标准行（固定是0-none），其行高</param>
    ''' <param name="stdHeight">标准行高，单位像素</param>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared Function GetRowHeight(ByVal r As Integer,
                                                rowsHidden As Dictionary(Of Integer, Integer), ByRef rowsNotstd As Dictionary(Of Integer, Integer), stdHeight As Double) As Double
        ' A hidden row counts as 0 even if it also has a non-standard height.
        If rowsHidden.ContainsKey(r) Then
            '隐藏-结果加上0
            Return 0
        Else
            Return If(rowsNotstd.ContainsKey(r), rowsNotstd.Item(r), stdHeight)
        End If
    End Function
#End If
    ''' <summary>
    ''' 设置超连接的字符串
    ''' </summary>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Builds an anchor whose href points at the cell value and whose text shows the value and the
    ''' cell's temp text, all HTML-encoded. A formLinkKind of 1 adds a click handler with action 3.
    ''' </summary>
    Public Shared Function MakeHref(ByRef oCell As Hashtable, page As Page) As String
        Dim sShow As String
        If PubWeb.getProp(oCell, ProNames.kvalue, "") = "" Then Return ""
        If Not oCell.ContainsKey(ProNames.kvalue) Then Return ""
        Dim blank As Boolean '新窗口标志4 false表示在当前窗口   true打开新窗口
        blank = If(PubWeb.getProp(oCell, ProNames.kformLinkKind, 0) = 1, True, False)
        Dim sHref As String
        sHref = "<a href="""
        If blank Then sHref = "<a onclick=""OnBntClickOttAfRead(3,this)"" href="""
        Dim ur As String
        ur = oCell.Item(ProNames.kvalue)
        ' When the CreamFileServerKind app setting is missing or "smb", the value is expected to
        ' begin with the four-character "tmp/" prefix, which is cut off, the rest path-encoded and
        ' the prefix put back; any other setting uses the value as given.
        If System.Configuration.ConfigurationManager.AppSettings("CreamFileServerKind") Is Nothing OrElse System.Configuration.ConfigurationManager.AppSettings("CreamFileServerKind") = "smb" Then
            sHref = sHref & "tmp/" & System.Web.HttpUtility.HtmlAttributeEncode(page.Server.UrlPathEncode(ur.Substring(Len("tmp/"))))
        Else
            sHref &= System.Web.HttpUtility.HtmlAttributeEncode(ur)
        End If
        sHref &= """"
        sHref = sHref & ">"
        sHref = sHref & ("<span>" & System.Web.HttpUtility.HtmlEncode(ur) & "</span>")
        If Not blank Then sHref &= "&nbsp;"
        ' GetDataFieldId gives the field id plus "in" or an empty string, written as a bare
        ' attribute on an empty span together with a click handler for action 25.
        sShow = GetDataFieldId(oCell)
        sShow = sShow & " onclick=""OnBntClickOttAfRead(25,this)"""
        sHref = sHref & "<span  " & sShow.Trim & "/>"
        sHref &= "<span>"
        ' The inner span is closed only when inputType is above -1.
        If CInt(oCell.Item(ProNames.kinputType)) > -1 Then sHref = sHref & "</span>"
        sHref &= " "
        sHref = sHref & (System.Web.HttpUtility.HtmlEncode(oCell.Item(ProNames.ksTmpValue)) & "</a>")
        MakeHref = sHref
    End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Like MakeHref, but always opens a new window and treats the value as a web address rather
    ''' than a tmp file path.
    ''' </summary>
    Public Shared Function MakeHrefForUrl(ByRef oCell As Hashtable, page As Page) As String
        '日志20140915显示附件，附件名称直接显示出
        Dim sShow As String
        If PubWeb.getProp(oCell, ProNames.kvalue, "") = "" Then Return ""
        Dim sHref As String
        sHref = "<a target=""_blank"" href="""
        Dim ur As String
        ur = PubWeb.getProp(oCell, ProNames.kvalue, "")
        If System.Text.RegularExpressions.Regex.IsMatch(ur.ToLower, "^((https?://)|(ftp://)|(www.))") = False Then  '只能允许http://打头超连接，其它一律认定为是www.baidu.com
            ur = IIf(ur.IndexOf("1.") > 0, "http://", "http://www.") & ur
        End If
        sHref = sHref & System.Web.HttpUtility.HtmlAttributeEncode(ur)
        sHref = sHref & """"
        sHref = sHref & ">"
        sShow = GetDataFieldId(oCell)
        sShow = sShow & " onclick=""OnBntClickOttAfRead(25,this)"""
        sHref = sHref & "<span  " & sShow.Trim & "/>"
        sHref &= "<span>"
        If CInt(oCell.Item(ProNames.kinputType)) > -1 Then sHref = sHref & "</span>"
        sHref &= " "
        sHref = sHref & (System.Web.HttpUtility.HtmlEncode(oCell.Item(ProNames.ksTmpValue)) & "</a>")
        Return sHref
    End Function
#End If
    ''' <summary>
    ''' 根据单元各种属性，产出显示的文本
    ''' </summary>
    ''' <param name="r">行号</param>
    ''' <param name="c">列号</param>
    ''' <param name="kk">结构编号</param>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Produces the HTML for a text cell. The temp value is HTML-encoded first, then newlines
    ''' become &lt;br&gt;, spaces &amp;nbsp; and each tab six &amp;nbsp;, so the inserted markup is
    ''' not escaped again.
    ''' </summary>
    Public Shared Function MakeTxt(ByRef oCell As Hashtable _
            , ByVal r As Integer, ByVal c As Integer _
            , ByVal kk As String, isNotStdRow As Boolean _
            , rowsHidden As Dictionary(Of Integer, Integer) _
            , ByRef rowsNotstd As Dictionary(Of Integer, Integer) _
            , stdHeight As Integer _
            ) As String
        Dim stdWriteKind As Boolean = Not isNotStdRow
        Dim TmpValue As String = ""
        If oCell.ContainsKey(ProNames.ksTmpValue) Then TmpValue = oCell.Item(ProNames.ksTmpValue)
        TmpValue = System.Web.HttpUtility.HtmlEncode(TmpValue).Replace(Chr(10), "<br>") _
        .Replace(" ", "&nbsp;").Replace(vbTab, "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
        ' A cell with a data input field becomes an empty span carrying the text in its value
        ' attribute plus its id, row, column and kk, with no wrapping divs.
        If oCell.ContainsKey(ProNames.kdataInputFieldID) Then
            TmpValue = "<span " & "parentstyle=""myTxt"" " & MakeIdAttr(oCell) & " id=""" & oCell.Item(ProNames.kdataInputFieldID) & """ rowid= """ & r & """ cellid=""" & c & """ kk=""" & kk & """ value=""" & TmpValue & """></span>"
        Else
            ' Non-standard rows without a field return the encoded text unwrapped.
            If stdWriteKind Then
                Dim strSpan As String, myTxt As String = ""
                strSpan = ""
                If oCell.ContainsKey(ProNames.kdivStyleName) Then
                    strSpan = oCell.Item(ProNames.kdivStyleName) & ""
                End If
                ' A merged cell gets a div whose height, max-height and line-height all equal the
                ' summed height of its rows, and any style name goes on an inner span.
                If oCell.ContainsKey(ProNames.krowspan) Then
                    Dim myH As Integer = GetCellHeightHasRowspan(r, r + oCell.Item(ProNames.krowspan) - 1, rowsHidden, rowsNotstd, stdHeight)
                    myTxt = "<div class=""myRowspanC"" style=""height:" & myH & "px;max-height:" & myH & "px;line-height:" & myH & "px;"">"
                    If strSpan.Length > 0 Then
                        myTxt = myTxt & "<span class=""mySpan " & strSpan & """ >"
                    End If
                Else
                    ' Otherwise the row's own height, non-standard or standard, picks a CSS class
                    ' through GetCssClsHeightName, and the style name is appended to the class
                    ' list.
                    myTxt = "<div class=""myTxt " & PubWeb.GetCssClsHeightName(If(rowsNotstd.ContainsKey(r), rowsNotstd(r), stdHeight)) & " "
                    If strSpan.Length > 0 Then
                        myTxt = myTxt & strSpan
                    End If
                    myTxt &= """>"
                End If
                ' The closing span is added only where one was opened: a merged cell with a style
                ' name.
                TmpValue = "<div scope=""td"">" & myTxt & TmpValue & If(oCell.ContainsKey(ProNames.krowspan) AndAlso strSpan.Length > 0, "</span>", "") & "</div></div>"
            End If
        End If
        Return TmpValue
    End Function
#End If

    ''' <summary>
    ''' 取得一个图片文件复制到本地。如果本地已有，则直接取此文件的完全路径。
    ''' </summary>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Asks cESM to copy the picture numbered sPicNo locally, hands back the full path through
    ''' path, and returns the part after the last "tmp\" prefixed with "tmp/". An error number from
    ''' cESM becomes an exception; an empty path gives an empty result.
    ''' </summary>
    Public Shared Function GetPicFileToLocal(ByVal sPicNo As String, ByVal thisConn As connInfo, Optional ByRef path As String = "", Optional picOrLink As Integer = 1) As String
        Dim sLocalPicPath As String = ""
        Dim objESM As New cESM
        objESM.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        path = objESM.picToLocal(sPicNo, picOrLink)
        If objESM.ErrNumber Then Throw New Exception("调用对象報错！错号：" & objESM.ErrNumber & vbCrLf & objESM.ErrDescription())
        If Not String.IsNullOrEmpty(path) Then  'Path=driver:\clouddisk\localdbKey\tmp\storepic\picNo.gif
            sLocalPicPath = Mid(path, InStrRev(path, "tmp\") + Len("tmp\"))
            sLocalPicPath = "tmp/" & sLocalPicPath '得到：tmp/storepic/picNo.gif
        End If
        Return sLocalPicPath
    End Function
#End If
    ''' <summary>
    ''' 可以复制图片到本地，并把文件全路径放在arraylist中的addinfo的picFullPath中
    ''' </summary>
    ''' <param name="page">page.server.path...要用它</param>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' For each record of input type 22, 6 or 7 with a non-empty value, makes sure the picture is
    ''' local and inserts a row describing it: type 7 into tabPicView, types 22 and 6 into
    ''' tabHwSign. The records in arrFill are updated in place.
    ''' </summary>
    Public Shared Sub GetPicAfterSelected(ByVal kk As String, ByVal thisConn As connInfo, ByVal page As Page _
        , ByRef arrFill As ArrayList)
        Dim nType As Integer, sMyValue As String = ""
        Dim sLocalPicPath As String = ""
        Dim objDBA As CLDBCommon.IDBAccessor = DBHelper.CreateDba2Local(thisConn.localDBKey, "")
        For Each addInfo As Hashtable In arrFill
            nType = addInfo(ProNames.kinputType)
            sMyValue = addInfo.Item(ProNames.kvalue)
            Select Case nType
                Case 22, 6, 7 'Common.AddinType.HWSign
                Case Else
                    Continue For
            End Select
            If sMyValue = "" Then Continue For
            Dim kc As Integer, kr As Long, kr2 As Long, att As String, btnName As String
            kc = addInfo(ProNames.kcellId)
            kr = addInfo(ProNames.krowId)
            kr2 = addInfo(ProNames.krowid2)
            att = addInfo(ProNames.kattachFileName)
            btnName = addInfo(ProNames.kbtnName)
            ' Here sLocalPicPath is filled by GetPicFileToLocal through ByRef; type 7 requests
            ' mode 2, the others mode 1.
            If att = "" Then
                '如果只是坐标没有文件地址，则要把路径取出赋上，表示复制到本地了。
                att = GetPicFileToLocal(addInfo(ProNames.kPicFileName), thisConn, sLocalPicPath, IIf(nType = 7, 2, 1))
                addInfo(ProNames.ksPicFullPath) = att
            Else
                '本地和服务器是同一个计算机，但不是同一目录
                sLocalPicPath = page.Server.MapPath("tmp/") & CloudOttUtilityAddin.csUtilAddin.tmpPicFld & "\" & System.IO.Path.GetFileName(att)
            End If
            ' If no path was obtained the record is skipped with no insert.
            If att = "" Then Continue For
            If nType = 7 Then
                Dim FileName As String = System.IO.Path.GetFileName(att)
                ' When the attachment name is found in the file name, the leading guid plus one
                ' separator character is cut off; e.g. a 36-character guid drops the first 37
                ' characters.
                If InStrRev(FileName, addInfo(ProNames.kattachFileName)) > 0 Then
                    FileName = Mid(FileName, Len(addInfo("guid")) + 2)
                End If
                ' Uses Add, so the record must not already hold a kFileName entry or the call
                ' throws.
                addInfo.Add(ProNames.kFileName, FileName)
                ' Both branches fill the same first ten parameters; type 7 also writes the file
                ' name twice, as kFileName and kdownLink.
                Dim cp As New CLDBCommon.cESParams
                cp.SetText(0, ProNames.kPicFileNo, kk, False, False, Nothing)
                cp.SetText(1, ProNames.kguid, sMyValue, False, False, Nothing)
                cp.SetInt(2, ProNames.kjobresultsImageNo, 1, False, Nothing)
                cp.SetText(3, ProNames.kupLoadFile, sMyValue, False, False, Nothing)
                cp.SetText(4, ProNames.kfilesExtName, System.IO.Path.GetExtension(sLocalPicPath), False, False, Nothing)
                cp.SetText(5, ProNames.klocalPicPath, sLocalPicPath, False, False, Nothing)
                cp.SetText(6, ProNames.ksCAattachFileName, btnName, False, False, Nothing)
                cp.SetInt(7, ProNames.kcellId, kc, False, Nothing)
                cp.SetInt(8, ProNames.krowId, kr, False, Nothing)
                cp.SetInt(9, ProNames.krowid2, kr2, False, Nothing)
                cp.SetText(10, ProNames.kFileName, FileName, False, False, Nothing)
                cp.SetText(11, ProNames.kdownLink, FileName, False, False, Nothing)
                objDBA.InsertTable(CloudOttUtilityAddin.csUtilAddin.tabPicView, cp, Nothing, Nothing, Nothing)
            Else
                Dim cp As New CLDBCommon.cESParams
                cp.SetText(0, ProNames.kPicFileNo, kk, False, False, Nothing)
                cp.SetText(1, ProNames.kguid, sMyValue, False, False, Nothing)
                cp.SetInt(2, ProNames.kjobresultsImageNo, 1, False, Nothing)
                cp.SetText(3, ProNames.kupLoadFile, sMyValue, False, False, Nothing)
                cp.SetText(4, ProNames.kfilesExtName, System.IO.Path.GetExtension(sLocalPicPath), False, False, Nothing)
                cp.SetText(5, ProNames.klocalPicPath, sLocalPicPath, False, False, Nothing)
                cp.SetText(6, ProNames.ksCAattachFileName, btnName, False, False, Nothing)
                cp.SetInt(7, ProNames.kcellId, kc, False, Nothing)
                cp.SetInt(8, ProNames.krowId, kr, False, Nothing)
                cp.SetInt(9, ProNames.krowid2, kr2, False, Nothing)
                objDBA.InsertTable(CloudOttUtilityAddin.csUtilAddin.tabHwSign, cp, Nothing, Nothing, Nothing)

            End If
        Next
    End Sub
#End If
    ''' <summary>
    ''' Gives kindeditor="&lt;field id&gt;in" when the cell has a data input field, otherwise an
    ''' empty string.
    ''' </summary>
    Private Shared Function MakeIdAttr(ByRef c As Hashtable) As String
        Dim atttr As String, dataFieldId As String
        atttr = ""
        dataFieldId = GetDataFieldId(c)
        If dataFieldId.Length > 0 Then atttr = "kindeditor=" & """" & dataFieldId & """"
        Return atttr
    End Function
    ''' <summary>
    ''' Returns the field id with "in" appended, or an empty string when the cell has none; MakeTxt
    ''' uses it inside an attribute value and the link builders write it as a bare attribute.
    ''' </summary>
    Private Shared Function GetDataFieldId(ByRef c As Hashtable) As String
        '返回的是Id属性变量
        Dim dataFieldId As String = ""
        If c.ContainsKey(ProNames.kdataInputFieldID) Then
            dataFieldId = c.Item(ProNames.kdataInputFieldID) & "in"
        End If
        Return dataFieldId
    End Function

End Class
End Namespace
