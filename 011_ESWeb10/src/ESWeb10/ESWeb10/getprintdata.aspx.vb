' Builds the print data for one workbook held in session and writes it back as a single JSON
' object. Page_Load finds the book by the "k" query key and merges the posted sheet data. It then
' builds the rc and template XML and replaces each sheet's row-height and column-width lists with
' the sizes the client posted. After that it collects picture shapes from the template and from
' picture cells, and decrypts the print properties. Page_Init1 must run first so that mhBookDatas
' is filled. Any exception turns into an isOk:false reply. MakeShapeXML, GetPicOnTmp and
' EsShape2Xml share m_oXml, which creates every shape element.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports ESCalCln10
Imports ESWeb10.JsonTools
Imports ESWeb10.ESWeb10.inc
Imports System.Text
Imports Newtonsoft.Json
Namespace ESWeb10.ESWeb10
Public Class getPrintData
    Inherits ESBasePage

    ''' <summary>
    ''' Error state for Page_Load. It keeps these starting values unless the session check or the
    ''' Try block fails, and it decides which keys go into the JSON reply.
    ''' </summary>
    Dim mbHasError As Boolean = False
    Dim miErrNum As Integer = -1
    Dim msErrMsg As String = "error"
    Dim mArrV As ArrayList

    ''' <summary>
    ''' Book entry for the current key; its printProp is decrypted near the end of Page_Load.
    ''' </summary>
    Dim thisBookData As BookData '当前的BookData

    Dim thisBookKey As String


    ''' <summary>
    ''' Books keyed by their unique key, read from session during Init. If the session has no table,
    ''' indexing it in Page_Load throws inside the Try and the reply carries error -107.
    ''' </summary>
    Dim mhBookDatas As Hashtable
    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        mhBookDatas = Session("bookDatas")
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sStu As Hashtable

        Dim SpStr As String
        Dim printProp As String
        Dim clnsXmlStr As String
        Dim clnsPictures As String
        ' With no connection in session nothing is built, and the reply carries error 64 with a
        ' resource message and no tp, rc, sp or prop.
        If Session("conn") Is Nothing Then
            mbHasError = True
            miErrNum = 64
            msErrMsg = mRm.GetString("S00272")
        Else

            Try

                thisBookKey = Request.QueryString("k") '传参数Key ，这个就是唯一码。

                thisBookData = mhBookDatas(thisBookKey)

                Dim moBaseBook As New BaseBook(thisConn, mhBookDatas(thisBookKey), False, Nothing, False)

                Dim clnsXml As String
                Dim options As String

                Dim sActiveSheet As String = Request.Form("data")
                mArrV = joinClnArrvToSession(sActiveSheet, Me.Page, thisBookKey, False) '加入到Session

                options = Request.Form("options")
                ' Only the text before the first "|" is kept, and only when "|" is not the first
                ' character; e.g. "0,1,1|x" becomes "0,1,1".
                If options.IndexOf("|") > 0 Then
                    options = options.Split("|")(0)
                End If


                ' Stays -1 (all sheets) unless the third comma-separated options field equals 1.
                ' In that case the posted 0-based activesheet is shifted to 1-based, so 0 becomes
                ' 1.
                Dim activeSheetIndex As Integer = -1

                '判断是单前工作表还是所有工作表，用 iPrintSheetMode 参数，然后判断 iActiveSheetIndex  activeSheetIndex从0开始的
                If options.Split(",")(2) = 1 Then
                    '当前工作表
                    activeSheetIndex = Request.Form("activesheet") + 1
                End If


                clnsXml = moBaseBook.makeRcXml(moBaseBook.moTpRoot, False, False, False, mbHasError, -1, Nothing, True, activeSheetIndex, mRm)
                ' The template root is read only after makeRcXml has run on it.
                SpStr = moBaseBook.moTpRoot.OuterXml


                Dim sSheetsSize As String = Request.Form("sheetsSize")


                ' One SheetSize per sheet, in sh order: list item idx is matched to sh[@i=idx+1].
                ' Too few items leaves later sheets untouched, and too many makes the lookup
                ' return Nothing and throw.
                Dim sheets As List(Of SheetSize) = JsonConvert.DeserializeObject(Of List(Of SheetSize))(sSheetsSize)
                Dim bookXmlDoc As New XmlDocument
                bookXmlDoc.LoadXml(SpStr)
                Dim sheetXmlElement As XmlElement

                For idx As Integer = 0 To sheets.Count - 1
                    Dim rowNodes As Dictionary(Of Double, List(Of SheetRow)) = New Dictionary(Of Double, List(Of SheetRow))
                    Dim colNodes As Dictionary(Of Double, List(Of SheetCol)) = New Dictionary(Of Double, List(Of SheetCol))
                    sheetXmlElement = bookXmlDoc.DocumentElement.SelectSingleNode("./WebContent/bk/sh[@i=" & (idx + 1) & "]/att/standard")
                    ' The sheet's default height and width, kept as strings for the comparisons
                    ' below.
                    Dim originHeight As String = sheetXmlElement.GetAttribute("height")
                    Dim originWidth As String = sheetXmlElement.GetAttribute("width")

                    Dim sheetSize As SheetSize = sheets(idx)
                    ' Starts at 1, so Rows(0) is never used. Each height is scaled by 0.75 and
                    ' rounded to two decimals through the "0.00" string before it becomes a Double
                    ' again. E.g. 20 gives 15.00, which is 15. That row is then skipped when the
                    ' default height is "15", because the comparison turns the string into a
                    ' number. Other rows are grouped by their rounded height.
                    For rowIndex As Integer = 1 To sheetSize.Rows.Count - 1
                        Dim rh As Double = sheetSize.Rows(rowIndex).rowHeight * 0.75
                        Dim realRowHeight As Double = rh.ToString("0.00")
                        If realRowHeight = originHeight Then
                            Continue For
                        End If
                        If Not rowNodes.ContainsKey(realRowHeight) Then
                            rowNodes.Add(realRowHeight, New List(Of SheetRow))
                        End If
                        rowNodes(realRowHeight).Add(sheetSize.Rows(rowIndex))
                    Next

                    ' Same grouping for columns; the colHeight value is used as the width.
                    For coIndex As Integer = 1 To sheetSize.Columns.Count - 1
                        Dim rh As Double = sheetSize.Columns(coIndex).colHeight * 0.75
                        Dim realColWidth As Double = rh.ToString("0.00")
                        If realColWidth = originWidth Then
                            Continue For
                        End If
                        If Not colNodes.ContainsKey(realColWidth) Then
                            colNodes.Add(realColWidth, New List(Of SheetCol))
                        End If
                        colNodes(realColWidth).Add(sheetSize.Columns(coIndex))
                    Next

                    Dim rows As XmlElement = bookXmlDoc.DocumentElement.SelectSingleNode("./WebContent/bk/sh[@i=" & (idx + 1) & "]/att/rows")
                    ' RemoveAll drops both the children and the attributes of rows, so only the
                    ' non-default heights collected above remain.
                    rows.RemoveAll()


                    ' Each distinct height becomes one rowheight element, and rows with
                    ' consecutive indexes merge into one range. E.g. rows 3,4,5,8 at 18 give r1=3
                    ' r2=5 and r1=8 r2=8. Only neighbours in posted order are compared, so rows
                    ' posted out of ascending order produce extra single-row ranges.
                    For Each item As KeyValuePair(Of Double, List(Of SheetRow)) In rowNodes
                        Dim rowheight As XmlElement = bookXmlDoc.CreateElement("rowheight")
                        rowheight.SetAttribute("height", item.Key)
                        Dim row As XmlElement = bookXmlDoc.CreateElement("row")
                        row.SetAttribute("r1", item.Value(0).rowIndex)
                        row.SetAttribute("r2", item.Value(0).rowIndex)
                        rowheight.AppendChild(row)
                        For idr As Integer = 1 To item.Value.Count - 1
                            If item.Value(idr - 1).rowIndex + 1 = item.Value(idr).rowIndex Then
                                row.SetAttribute("r2", item.Value(idr).rowIndex)
                            Else
                                row = bookXmlDoc.CreateElement("row")
                                row.SetAttribute("r1", item.Value(idr).rowIndex)
                                row.SetAttribute("r2", item.Value(idr).rowIndex)
                                rowheight.AppendChild(row)
                            End If
                        Next
                        rows.AppendChild(rowheight)
                    Next

                    Dim cols As XmlElement = bookXmlDoc.DocumentElement.SelectSingleNode("./WebContent/bk/sh[@i=" & (idx + 1) & "]/att/cols")
                    cols.RemoveAll()
                    ' Builds column ranges the same way, under colwidth elements with c1 and c2.
                    For Each item As KeyValuePair(Of Double, List(Of SheetCol)) In colNodes
                        Dim colwidth As XmlElement = bookXmlDoc.CreateElement("colwidth")
                        colwidth.SetAttribute("width", item.Key)
                        Dim col As XmlElement = bookXmlDoc.CreateElement("col")
                        col.SetAttribute("c1", item.Value(0).colIndex)
                        col.SetAttribute("c2", item.Value(0).colIndex)
                        colwidth.AppendChild(col)
                        For idc As Integer = 1 To item.Value.Count - 1
                            If item.Value(idc - 1).colIndex + 1 = item.Value(idc).colIndex Then
                                col.SetAttribute("c2", item.Value(idc).colIndex)
                            Else
                                col = bookXmlDoc.CreateElement("col")
                                col.SetAttribute("c1", item.Value(idc).colIndex)
                                col.SetAttribute("c2", item.Value(idc).colIndex)
                                colwidth.AppendChild(col)
                            End If
                        Next
                        cols.AppendChild(colwidth)
                    Next
                Next
                ' The tp result becomes the rewritten document, replacing the outer XML taken
                ' before the loop.
                SpStr = bookXmlDoc.DocumentElement.OuterXml

                clnsXmlStr = clnsXml

                Dim shapeAttr As Object = "<ShapeAttribute><Shape Sheet='1' TopLeftCellRow='3' TopLeftCellCol='6' BottomRightCellRow='7' Top='5.25' Left='5.25' Width='64.5' Height='64.5' Zorder='1' HANDLE='1627726364'>Picture 1</Shape></ShapeAttribute>"

                clnsPictures = MakeShapeXML(moBaseBook, clnsXml)

                ' The stored print properties are decrypted, then passed through
                ' Print_getCasePrintProp, and the result is sent as prop.
                printProp = Decrypt(thisBookData.printProp, esSec_op.printXml)

                printProp = Print_getCasePrintProp(printProp)

            Catch ex As Exception

                mbHasError = True
                miErrNum = -107
                msErrMsg = ex.Message

            End Try


        End If

        Dim jstr As String = "{isOk:false,errNum:-29,errMsg:'error'}"

        sStu = New Hashtable

        ' isOk is the inverse of the error flag; the reply carries either errNum and errMsg or tp,
        ' rc, sp and prop, never both sets.
        sStu.Add("isOk", Not (mbHasError))

        If mbHasError Then
            sStu.Add("errNum", miErrNum)
            sStu.Add("errMsg", msErrMsg)

        Else
            sStu.Add("tp", SpStr)

            sStu.Add("rc", clnsXmlStr)

            sStu.Add("sp", clnsPictures)

            sStu.Add("prop", printProp)

        End If

        jstr = JsonTools.toJson(sStu, False)

        ' The xh-id header is set from getXHID of the request headers before the body is written.
        Response.AppendHeader("xh-id", getXHID(Request.Headers))
        Response.Write(jstr)

        Response.Flush()
        Response.End()
        Response.Close()

    End Sub
    Private m_oXml As New XmlDocument
    ''' <summary>
    ''' Returns a ShapeAttribute element holding template pictures first, then one shape for each rc
    ''' cell with bt='6' and a non-empty src. Sizes come from moBkRoot, not from the rc XML.
    ''' </summary>
    Private Function MakeShapeXML(ByVal moBaseBook As BaseBook, ByVal rcXML As String) As String
        '直接附件中获取到表页中的SHAPE，不再从RCXML中获取，RCXML中包含的可能是扩大或压缩过的点
        Dim sBaseUrl As String = GetBaseUrl()

        Dim rcRoot As XmlElement
        Dim shapesRoot As XmlElement
        ' Created before LoadXml replaces m_oXml's content. The element stays detached but keeps
        ' m_oXml as its owner, so the shapes EsShape2Xml creates can still be appended to it.
        shapesRoot = m_oXml.CreateElement("ShapeAttribute")
        Dim picsRoot As XmlElement = moBaseBook.moTpRoot.SelectSingleNode("WebContent/pics")
        If (Not (picsRoot Is Nothing) AndAlso picsRoot.HasChildNodes) Then
            GetPicOnTmp(shapesRoot, picsRoot)
        End If

        m_oXml.LoadXml(rcXML)
        rcRoot = m_oXml.DocumentElement
        Dim sheetStanderdeColl As New Hashtable
        Dim sheetAttrColl As New Hashtable
        For Each f As XmlElement In rcRoot.SelectNodes("t/r/f[@bt='6' and @src!='']")
            Dim iSheet As Integer = f.GetAttribute("sh")
            Dim r1 As Integer = f.GetAttribute("r1")
            Dim r2 As Integer = f.GetAttribute("r2")
            Dim c1 As Integer = f.GetAttribute("c1")
            Dim c2 As Integer = f.GetAttribute("c2")

            Dim sheetAttr As XmlElement
            Dim standerde As XmlElement
            ' Caches each sheet's standard and att elements, so moBkRoot is queried once per sheet
            ' however many picture cells the sheet has.
            If Not sheetStanderdeColl.ContainsKey(iSheet) Then

                '从原始表页中获取当前条件下的行高列宽
                standerde = moBaseBook.moBkRoot.SelectSingleNode("sh/att/standard[../../@i=" & iSheet & "]")
                sheetAttr = moBaseBook.moBkRoot.SelectSingleNode("sh/att[../@i=" & iSheet & "]")
                sheetStanderdeColl.Add(iSheet, standerde)
                sheetAttrColl.Add(iSheet, sheetAttr)
            Else
                standerde = sheetStanderdeColl(iSheet)
                sheetAttr = sheetAttrColl(iSheet)
            End If


            Dim eHeight As Double = standerde.Attributes("height").Value
            Dim eWidth As Double = standerde.Attributes("width").Value

            ' Top and Left end up as the total height of the spanned rows and the total width of
            ' the spanned columns, not as positions.
            Dim Top As Double = 0
            Dim Left As Double = 0

            For i As Integer = r1 To r2
                ' A row takes the height of the first rowheight range covering it, else the sheet
                ' default; e.g. rows 3..4 with no override at 13.5 give 27.
                Dim rowheightItem As XmlElement = sheetAttr.SelectSingleNode("rows/rowheight/row[" & i & ">= @r1 and " & i & " <= @r2]")
                If rowheightItem IsNot Nothing Then
                    Top += rowheightItem.ParentNode.Attributes("height").Value
                Else
                    Top += eHeight
                End If
            Next

            For j As Integer = c1 To c2
                Dim colwidthItem As XmlElement = sheetAttr.SelectSingleNode("cols/colwidth/col[" & j & ">= @c1 and " & j & " <= @c2]")
                If colwidthItem IsNot Nothing Then
                    Left += colwidthItem.ParentNode.Attributes("width").Value
                Else
                    Left += eWidth
                End If
            Next

            Dim objShape As New EsShape
            objShape.Sheet = iSheet
            objShape.TopLeftCellRow = r1
            objShape.TopLeftCellCol = c1
            objShape.BottomRightCellRow = r2
            ' The picture is inset 5.25 on every side, so each dimension loses 10.5; e.g. columns
            ' totalling 108 give Width 97.5.
            objShape.Top = 5.25
            objShape.Left = 5.25
            objShape.Width = Left - 10.5
            objShape.Height = Top - 10.5
            objShape.src = f.GetAttribute("src")
            objShape.baseUrl = sBaseUrl

            Call EsShape2Xml(objShape, shapesRoot)

        Next
        Return shapesRoot.OuterXml
    End Function

    Private Structure EsShape
        Dim Sheet As String
        Dim TopLeftCellRow As Integer
        Dim TopLeftCellCol As Integer
        Dim BottomRightCellRow As Integer
        Dim Top As Double
        Dim Left As Double
        Dim Width As Double
        Dim Height As Double
        Dim src As String
        Dim baseUrl As String
    End Structure
    ''' <summary>
    ''' Adds one shape for each template picture of utype "1" whose file exists under the chart
    ''' folder in the parent of the application folder. Other entries are skipped.
    ''' </summary>
    Private Sub GetPicOnTmp(ByVal shapesRoot As XmlElement, ByVal picsRoot As XmlElement)
        Dim objShape As EsShape
        Dim sBaseUrl As String = GetBaseUrl()
        For Each f As XmlElement In picsRoot.ChildNodes
            If f.GetAttribute("utype") <> "1" Then
                Continue For
            End If

            Dim localPath As String = Server.MapPath("..") & "\chart\" & f.GetAttribute("path")
            If Not System.IO.File.Exists(localPath) Then
                Continue For
            End If

            objShape = New EsShape

            ' The existence check uses the physical path, while the shape's src is the relative
            ' "../chart/" URL.
            localPath = "../chart/" & f.GetAttribute("path")
            objShape.Sheet = f.GetAttribute("sh")
            Dim leftAttr As String = "l"
            ' Relative offsets l_rela and t_rela win over l and t when present.
            If f.HasAttribute("l_rela") Then
                leftAttr = "l_rela"
            End If
            objShape.Left = f.GetAttribute(leftAttr)
            Dim topAttr As String = "t"
            If f.HasAttribute("t_rela") Then
                topAttr = "t_rela"
            End If
            objShape.Top = f.GetAttribute(topAttr)
            objShape.Height = f.GetAttribute("h")
            objShape.Width = f.GetAttribute("w")
            objShape.TopLeftCellRow = f.GetAttribute("r")
            objShape.TopLeftCellCol = f.GetAttribute("c")
            ' Without r2 the picture is treated as spanning one row, so BottomRightCellRow equals
            ' r.
            If f.HasAttribute("r2") Then
                objShape.BottomRightCellRow = f.GetAttribute("r2")
            Else
                objShape.BottomRightCellRow = f.GetAttribute("r")
            End If

            objShape.src = localPath
            objShape.baseUrl = sBaseUrl
            Call EsShape2Xml(objShape, shapesRoot)
        Next

    End Sub
    ''' <summary>
    ''' Appends a shape element to shapeRoot and copies every field as an attribute; Zorder is 1 and
    ''' HANDLE is -1 for every shape.
    ''' </summary>
    Private Sub EsShape2Xml(ByVal shape As EsShape, ByVal shapeRoot As XmlElement)
        Dim shapeNode As XmlElement
        shapeNode = m_oXml.CreateElement("shape")
        shapeRoot.AppendChild(shapeNode)
        shapeNode.SetAttribute("Sheet", shape.Sheet)
        shapeNode.SetAttribute("TopLeftCellRow", shape.TopLeftCellRow)
        shapeNode.SetAttribute("TopLeftCellCol", shape.TopLeftCellCol)
        shapeNode.SetAttribute("BottomRightCellRow", shape.BottomRightCellRow)
        shapeNode.SetAttribute("Top", shape.Top)
        shapeNode.SetAttribute("Left", shape.Left)
        shapeNode.SetAttribute("Width", shape.Width)
        shapeNode.SetAttribute("Height", shape.Height)
        shapeNode.SetAttribute("Zorder", 1)
        shapeNode.SetAttribute("HANDLE", -1)
        shapeNode.SetAttribute("src", shape.src)
        shapeNode.SetAttribute("baseUrl", shape.baseUrl)

    End Sub
    Private Function GetBaseUrl() As String
        Dim baseAddress As String = String.Empty
        Dim context As System.Web.HttpContext = System.Web.HttpContext.Current
        If Not context Is Nothing Then
            Dim rq = context.Request
            Dim url As String = rq.Url.GetLeftPart(UriPartial.Authority)
            If rq.ApplicationPath Is Nothing Or rq.ApplicationPath = "/" Then
                baseAddress = url
            Else
                baseAddress = url + rq.ApplicationPath
            End If
        End If
        Return baseAddress
    End Function
End Class
End Namespace
