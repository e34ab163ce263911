' Serves the case print page. When the posted option is printerprop, it returns each sheet's saved
' print properties and the default printer's paper list as JSON. When the option is print, it
' stores the dialog values, merges them into the decrypted print property XML, and rewrites the
' template's row heights and column widths from sizes the client measured. It then renders preview
' pages through ESCasePrint and returns each page as a base64 image in JSON. The book data
' hashtable comes from the session during Init, and the book key comes from the k query value.
' SaveConfig must run before Print, because Print reads the per-sheet rows that SaveConfig writes
' into the in-memory m_t_Prop table.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Xml
Imports Newtonsoft.Json
Namespace ESWeb10.ESWeb10
Partial Public Class CasePrint
	Inherits ESBasePage
	''' <summary>
	''' Passed to makeRcXml when Print builds the run-time XML.
	''' </summary>
	Dim mbHasError As Boolean = False
	''' <summary>
	''' Book data and its key are looked up again from the k query value by each handler before use.
	''' </summary>
	Dim thisBookData As BookData
	Dim thisBookKey As String
	''' <summary>
	''' Hashtable of BookData keyed by book key, taken from the session "bookDatas" entry during
	''' Init so it is ready before Load.
	''' </summary>
	Dim mhBookDatas As Hashtable
	''' <summary>
	''' Receives the result of joinClnArrvToSession for the posted data in Print.
	''' </summary>
	Dim mArrV As ArrayList

	''' <summary>
	''' Shared document: MakeShapeXML loads the run-time XML into it and EsShape2Xml creates shape
	''' elements from it, so all shape elements belong to this document.
	''' </summary>
	Dim m_oXml As New System.Xml.XmlDocument
	''' <summary>
	''' Local database accessor opened per request under the session-specific ESPrint name and
	''' closed in Page_Load's Finally block.
	''' </summary>
	Dim m_oDba As CLDBCommon.IDBAccessor
	Dim m_oObj = New Object
	Dim m_sPrintProp As String = ""
	Dim m_dbPath As String = System.AppDomain.CurrentDomain.BaseDirectory() + "\\ESPrint.db"
	'定义一个私有类型，用来存储图形的属性，然后把这些属性按一定格式写入xml中
	Private Structure EsShape
		''' <summary>
		''' Sheet holds the sheet index as text; the row and column fields are the picture's anchor
		''' cells.
		''' </summary>
		Public Sheet As String
		Public TopLeftCellRow As Integer
		Public TopLeftCellCol As Integer
		Public BottomRightCellRow As Integer
		''' <summary>
		''' Top and Left are written as given: for picture cells they are a fixed inset, and for
		''' template pictures they come from the t/l or t_rela/l_rela attributes.
		''' </summary>
		Public Top As Double
		Public Left As Double
		Public Width As Double
		Public Height As Double
		''' <summary>
		''' Base64 PNG data of the picture.
		''' </summary>
		Public src As String
	End Structure
	''' <summary>
	''' Runs on Init so mhBookDatas is available to every handler called from Page_Load; it is
	''' Nothing if the session has no bookDatas entry.
	''' </summary>
	Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
		Me.mhBookDatas = CType(Session("bookDatas"), Hashtable)
	End Sub

	''' <summary>
	''' Dispatches on the posted option value; any value other than printerprop or print produces no
	''' output beyond the data binding.
	''' </summary>
	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As EventArgs) Handles Me.Load
		'权限控制
		Dim oJson As New Hashtable()
		Dim sJson As String = "{isOk:false,errNum:-2,errMsg:'error'}"

		' A missing conn session entry means the user is not logged in; the reply carries errNum
		' -2 and a localized message before the response is ended.
		If Me.Session("conn") Is Nothing Then
			'意味着没有登录
			oJson.Add("isOk", False)
			oJson.Add("errNum", -2)
			oJson.Add("errMsg", mRm.GetString("S00272"))
			sJson = JsonTools.toJson(oJson, False)
			Response.AppendHeader("xh-id", inc.mainfunc.getXHID(Request.Headers))
			Response.Write(sJson)
			'Response.End会触发异常，不能Flush数据，但是asp.NET4阻止了client自动跳转之前，必须有一个Response.Flush
			Response.Flush()
			'在执行Response.End()之前完成对客户端的同步回传
			Response.End()
			Response.Close()
		End If

		'权限控制 end
		If Not Me.mRm Is Nothing Then
			Page.DataBind()
		End If


		' The same session-based name is used later by ESCasePrint.ConnectLocal, so both work
		' against the same local database.
		Dim sessName As String = "ESPrint_" + thisConn.m_stateForEsCore3.loginInfo.sesId
		m_oDba = DBHelper.CreateDba2Local(sessName, "")
		' The property table is created fresh on each request; SaveConfig fills it and Print reads
		' it within the same request.
		m_t_Prop = GetPropTable()
		Try
			Dim option_Str As String = Request.Form("option")

			If Not String.IsNullOrEmpty(option_Str) Then
			Else
				' A missing option becomes an empty string so the ToLower calls below cannot be
				' made on Nothing.
				option_Str = ""

			End If
			If option_Str.ToLower.Equals("printerprop") Then
				Me.GetPrinterProp()
				' Return still runs the Finally block, which closes the accessor.
				Return
			End If
			If option_Str.ToLower.Equals("print") Then
				'打印
				Me.SaveConfig()
				Me.Print()
			End If

		Catch thrEx As System.Threading.ThreadAbortException

		Catch ex As Exception

			' Response.End throws ThreadAbortException, which is caught and ignored above so that
			' normal completions are not reported as errors; any other exception is returned as
			' JSON with its full text.
			oJson.Add("isOk", False)
			oJson.Add("errNum", -2)
			oJson.Add("errMsg", ex.ToString())

			sJson = JsonTools.toJson(oJson, False)
			Response.Write(sJson)
			Response.End()
		Finally
			' Runs on every path, including after Response.End.
			m_oDba.CloseConn()
		End Try

	End Sub
	''' <summary>
	''' Builds a ShapeAttribute element listing the pictures. Template pictures under
	''' WebContent/pics come first, then each picture cell (an f element with bt 6 and a non-empty
	''' src) in the run-time XML. A picture cell's size is the summed height of rows r1..r2 and
	''' width of columns c1..c2 on its sheet.
	''' </summary>
	Private Function MakeShapeXML(ByVal moBaseBook As BaseBook, ByVal rcXML As String) As String


		Dim rootShapes As XmlElement = m_oXml.CreateElement("ShapeAttribute")
		'根据图片json组成xml文件
		Dim rootPics As XmlElement = CType(moBaseBook.moTpRoot.SelectSingleNode("WebContent/pics"), XmlElement)
		If rootPics IsNot Nothing AndAlso rootPics.HasChildNodes Then
			Me.GetPicOnTmp(rootShapes, rootPics)
		End If

		' rootShapes is not attached to the document tree, so loading new contents does not
		' discard the shapes already added.
		Me.m_oXml.LoadXml(rcXML)
		Dim rootRc As XmlElement = Me.m_oXml.DocumentElement

		''获取展开的模板的根元素

		Dim hh As Hashtable = New Hashtable() '放标准行高的hash
		' Caches keyed by sheet index: hh holds the att/standard element and hs holds the att
		' element with rows and cols, so each sheet is queried only once.
		Dim hs As Hashtable = New Hashtable() '放各行列信息的hash

		Dim rowHeight As Double '标准行高
		Dim colWidth As Double '标准列宽
		Dim shHeight As Double '图片所在的行的总高度
		Dim shWidth As Double '图片所在的列的总宽度
		Dim atR, atS As XmlElement
		Dim iRow, iCol As Integer
		Dim c1, c2, r1, r2, shIdx As Integer
		For Each shapeElement As XmlElement In rootRc.SelectNodes("t/r/f[@bt='6' and @src!='']")
			shIdx = CInt(shapeElement.GetAttribute("sh"))
			r1 = CInt(shapeElement.GetAttribute("r1"))
			r2 = CInt(shapeElement.GetAttribute("r2"))
			c1 = CInt(shapeElement.GetAttribute("c1"))
			c2 = CInt(shapeElement.GetAttribute("c2"))

			If Not hh.ContainsKey(shIdx) Then
				atS = CType(moBaseBook.moBkRoot.SelectSingleNode("sh/att/standard[../../@i=" & shIdx & "]"), XmlElement)
				atR = CType(moBaseBook.moBkRoot.SelectSingleNode("sh/att[../@i=" & shIdx & "]"), XmlElement)

				hh.Add(shIdx, atS)
				hs.Add(shIdx, atR)
			Else
				atS = CType(hh(shIdx), XmlElement)
				atR = CType(hs(shIdx), XmlElement)
			End If

			' The standard height and width apply to any row or column not covered by a rowheight
			' or colwidth range.
			rowHeight = CDbl(atS.Attributes("height").Value)
			colWidth = CDbl(atS.Attributes("width").Value)


			shHeight = 0
			shWidth = 0
			' Example: for rows 3 to 4, where row 3 falls in a rowheight range of 20 and row 4
			' uses a standard 13.5, shHeight becomes 33.5.
			For iRow = r1 To r2
				' The matching row element's parent rowheight carries the height for its whole
				' r1..r2 range.
				Dim IROWSELECT As XmlElement = CType(atR.SelectSingleNode("rows/rowheight/row[" & iRow & ">= @r1 and " & iRow & " <= @r2]"), XmlElement)
				If IROWSELECT IsNot Nothing Then
					shHeight += CDbl(IROWSELECT.ParentNode.Attributes("height").Value)
				Else
					shHeight += rowHeight
				End If
			Next


			For iCol = c1 To c2

				Dim ICOLSELECT As XmlElement = CType(atR.SelectSingleNode("cols/colwidth/col[" & iCol & ">= @c1 and " & iCol & " <= @c2]"), XmlElement)
				If ICOLSELECT IsNot Nothing Then
					shWidth += CDbl(ICOLSELECT.ParentNode.Attributes("width").Value)
				Else
					shWidth += colWidth
				End If

			Next

			Dim src As String = ""
			' src is a virtual path mapped to a server file; the image is re-encoded as PNG
			' whatever its original format.
			Dim img = Server.MapPath(shapeElement.GetAttribute("src"))

			Using bitmap As Bitmap = CType(Bitmap.FromFile(img), Bitmap)
				Using ms As New MemoryStream()
					bitmap.Save(ms, ImageFormat.Png)
					src = Convert.ToBase64String(ms.ToArray())
				End Using
			End Using
			Dim shape As New EsShape()
			shape.Sheet = CStr(shIdx)
			shape.TopLeftCellRow = r1
			shape.TopLeftCellCol = c1
			shape.BottomRightCellRow = r2
			' The picture is inset 5.25 on each side of its cell area, so 10.5 is taken off the
			' width and height; for example, shHeight 33.5 gives Height 23.
			shape.Top = 5.25
			shape.Left = 5.25
			shape.Width = shWidth - 10.5
			shape.Height = shHeight - 10.5
			shape.src = src
			EsShape2Xml(shape, rootShapes)
		Next

		Return rootShapes.OuterXml

	End Function
	'获取模板上的图片
	Private Sub GetPicOnTmp(ByVal shapesRoot As XmlElement, ByVal picsRoot As XmlElement)
		' Adds a shape only for template pictures whose utype is 1 and whose file exists under the
		' chart folder one level above this page; all others are skipped without notice.
		For Each picElement As XmlElement In picsRoot.ChildNodes
			If (picElement.GetAttribute("utype") <> "1") Then
				Continue For
			End If


			Dim path As String = Server.MapPath("..") + "\chart\" + picElement.GetAttribute("path")
			''通过格式路径找到文件路径
			If Not System.IO.File.Exists(path) Then
				Continue For
			End If
			Dim src As String = ""
			'把读到的图片转换成string格式
			Using bitmap As Bitmap = CType(Bitmap.FromFile(path), Bitmap)
				Using ms As New MemoryStream()
					bitmap.Save(ms, ImageFormat.Png)
					src = Convert.ToBase64String(ms.ToArray())
				End Using
			End Using
			Dim shape As New EsShape()
			shape.Sheet = picElement.GetAttribute("sh")
			' Position prefers the l_rela and t_rela attributes and falls back to l and t.
			shape.Left = CDbl(picElement.GetAttribute(CStr(IIf(picElement.HasAttribute("l_rela"), "l_rela", "l"))))
			'当原方式不存在l_rela属性且存在l属性时，取l属性的值

			shape.Top = CDbl(picElement.GetAttribute(CStr(IIf(picElement.HasAttribute("t_rela"), "t_rela", "t"))))
			''当原方式不存在t_rela属性且存在t属性时，取t属性的值
			shape.Height = CDbl(picElement.GetAttribute("h"))
			shape.Width = CDbl(picElement.GetAttribute("w"))
			shape.TopLeftCellRow = CInt(picElement.GetAttribute("r"))
			shape.TopLeftCellCol = CInt(picElement.GetAttribute("c"))
			' Without r2, the picture is treated as ending in its top row.
			If picElement.HasAttribute("r2") Then
				shape.BottomRightCellRow = CInt(picElement.GetAttribute("r2"))
			Else
				shape.BottomRightCellRow = CInt(picElement.GetAttribute("r"))
			End If
			shape.src = src
			EsShape2Xml(shape, shapesRoot)
		Next

	End Sub

	''用esshape中的值给新生成的xml添加属性
	Private Sub EsShape2Xml(ByVal shape As EsShape, ByVal shapeRoot As XmlElement)

		' Appends one shape element to shapeRoot; Zorder, HANDLE and type are the same constants
		' for every shape.
		Dim shapeElement As XmlElement = m_oXml.CreateElement("shape")

		shapeRoot.AppendChild(shapeElement)
		shapeElement.SetAttribute("Sheet", shape.Sheet)
		shapeElement.SetAttribute("TopLeftCellRow", CStr(shape.TopLeftCellRow))
		shapeElement.SetAttribute("TopLeftCellCol", CStr(shape.TopLeftCellCol))
		shapeElement.SetAttribute("BottomRightCellRow", CStr(shape.BottomRightCellRow))
		shapeElement.SetAttribute("Top", CStr(shape.Top))
		shapeElement.SetAttribute("Left", CStr(shape.Left))
		shapeElement.SetAttribute("Width", CStr(shape.Width))
		shapeElement.SetAttribute("Height", CStr(shape.Height))
		shapeElement.SetAttribute("Zorder", CStr(1))
		shapeElement.SetAttribute("HANDLE", CStr(-1))
		shapeElement.SetAttribute("src", shape.src)
		shapeElement.SetAttribute("type", "0")

	End Sub

	''实现单元格打印函数

	Private Sub Print()
		' Renders the preview. It builds the run-time, shape, property and template XML, hands
		' them to ESCasePrint, and writes the resulting page bitmaps as JSON.
		thisBookKey = Request.QueryString("k")
		thisBookData = CType(Me.mhBookDatas(thisBookKey), BookData)

		Dim thisBook As BaseBook = New BaseBook(thisConn, Me.mhBookDatas(thisBookKey), False, Nothing, False)

		Dim clnString As String = Request.Form("data")
		mArrV = inc.mainfunc.joinClnArrvToSession(clnString, Me.Page, thisBookKey, False)

		' Anything after the first | in options is dropped here, and |1 is appended when the value
		' is passed to the printer. The third comma-separated field selects active-sheet-only
		' printing; for example, "0,0,1|x" becomes "0,0,1", so only the active sheet prints.
		Dim printParam As String = Request.Form("options")
		'实现水印
		If printParam.IndexOf("|") > 0 Then
			'可能存在水印设置，直接将参数截取
			printParam = printParam.Split("|"c)(0)

		End If

		Dim shees As Integer = -1
		'取传入的打印方式第三位判断是否仅打印sheet页，1表示仅打印活动的sheet页
		If (printParam.Split(","c)(2) = 1) Then
			' activesheet is zero-based while sheet indexes here are one-based; -1 means all
			' sheets.
			shees = Request.Form("activesheet") + 1
		End If
		Dim rcXml As String = thisBook.makeRcXml(thisBook.moTpRoot, False, False, False, mbHasError, -1, Nothing, True, shees, Me.mRm)
		' Captured after makeRcXml; the row and column sizes in this template XML are rewritten
		' below.
		Dim rcXml1 As String = thisBook.moTpRoot.OuterXml
		Dim rcXml_rc As String = rcXml
		Dim shapeXml As String = MakeShapeXML(thisBook, rcXml)
		' The stored property is decrypted and then converted to XML before it can be loaded.
		Dim PrintProp As String
		'PrintProp该属性不是xml格式，需要先使用sec/sec.js 解密
		PrintProp = PubWeb.Decrypt(thisBookData.printProp, PubWeb.esSec_op.printXml)
		'使用DOM xml格式输出
		PrintProp = publicCls.Print_getCasePrintProp(PrintProp)
		Dim rtid As String = thisBookData.thisBook.RtId
		Dim shcount As Integer = 0

		Dim xmlDoc As New Xml.XmlDocument()
		Dim Str_Prop As String = ""
		xmlDoc.LoadXml(PrintProp)
		' Sheets are counted under this template's RT node, and each Sheet is then looked up by
		' its sh value from 1 up to this count.
		shcount = xmlDoc.DocumentElement.SelectNodes(String.Format("RT[@RtId='{0}']/Sheet", rtid)).Count
		''添加模板的信息
		Dim ShNode As XmlNode
		For i As Int32 = 1 To shcount
			'通过模板id获取sheet节点

			ShNode = xmlDoc.DocumentElement.SelectSingleNode(String.Format("RT[@RtId='{0}']/Sheet[@sh='{1}']", rtid, i.ToString()))

			Dim PropNode As XmlNode
			Dim t As XmlElement
			' Each m_t_Prop row for sheet i either overwrites PropValue1 of the existing Prop with
			' that name or becomes a new Prop element with PropType 0 and empty PropValue2 and
			' DisplayValue.
			For j As Int32 = 0 To m_t_Prop.RecordNum - 1
				Dim pName As String = m_t_Prop.GetFldValue(Of String)("PropName", j, False)
				If (m_t_Prop.GetFldValue(Of String)("SheetId", j, False) <> i) Then
					Continue For
				End If
				''根据表的属性获取xml中的属性，用找到该属性的xml节点

				If pName.Equals("Orientation") Then
					PropNode = ShNode.SelectSingleNode("Prop[@PropName='Orientation']")
				ElseIf pName.Equals("Margin") Then
					PropNode = ShNode.SelectSingleNode("Prop[@PropName='Margin']")
				ElseIf pName.Equals("IgnoreColor") Then
					PropNode = ShNode.SelectSingleNode("Prop[@PropName='IgnoreColor']")
				ElseIf pName.Equals("PaperName") Then
					PropNode = ShNode.SelectSingleNode("Prop[@PropName='PaperName']")
				ElseIf pName.Equals("PaperHeight") Then
					PropNode = ShNode.SelectSingleNode("Prop[@PropName='PaperHeight']")
				ElseIf pName.Equals("PaperWidth") Then
					PropNode = ShNode.SelectSingleNode("Prop[@PropName='PaperWidth']")
				ElseIf pName.Equals("Zoom") Then
					PropNode = ShNode.SelectSingleNode("Prop[@PropName='Zoom']")
				ElseIf pName.Equals("FitToPagesWide") Then
					PropNode = ShNode.SelectSingleNode("Prop[@PropName='FitToPagesWide']")
				ElseIf pName.Equals("FitToPagesTall") Then
					PropNode = ShNode.SelectSingleNode("Prop[@PropName='FitToPagesTall']")
				ElseIf pName.Equals("PaperSize") Then
					PropNode = ShNode.SelectSingleNode("Prop[@PropName='PaperSize']")
				End If



				If PropNode IsNot Nothing Then
					PropNode.Attributes.GetNamedItem("PropValue1").InnerText = m_t_Prop.GetFldValue(Of String)("PropValue1", j, False)

				Else
					''生成新的xml添加模板的属性
					t = ShNode.OwnerDocument.CreateElement("Prop")
					t.SetAttribute("PropType", "0")
					t.SetAttribute("PropName", pName)
					t.SetAttribute("PropValue1", m_t_Prop.GetFldValue(Of String)("PropValue1", j, False))
					t.SetAttribute("PropValue2", "")
					t.SetAttribute("DisplayValue", "")
					ShNode.AppendChild(t)
				End If


			Next


		Next
		' The merged properties replace the decrypted text passed to the printer.
		PrintProp = xmlDoc.DocumentElement.OuterXml

		''获取工作表大小
		Dim sheetsSize As String = Request.Form("sheetsSize")
		' sheetsSize is client JSON with one SheetSize per sheet in order; list position index
		' maps to sheet i = index + 1.
		Dim sheetsSizes As List(Of SheetSize) = JsonConvert.DeserializeObject(Of List(Of SheetSize))(sheetsSize)

		xmlDoc.LoadXml(rcXml1)
		''声名字典表用来存放新的行高列宽
		Dim rowsHeight As New Dictionary(Of Double, List(Of SheetRow))
		Dim colsWidth As New Dictionary(Of Double, List(Of SheetCol))
		For index As Integer = 0 To sheetsSizes.Count - 1
			''遍历所有的模板，获取模板原来的宽高
			rowsHeight.Clear()
			colsWidth.Clear()

			Dim standardRow As XmlElement = CType(xmlDoc.DocumentElement.SelectSingleNode("./WebContent/bk/sh[@i=" & CStr((index + 1)) & "]/att/standard"), XmlElement)
			Dim standardRowHeightstr As String = standardRow.GetAttribute("height")
			Dim standardColWidthstr As String = standardRow.GetAttribute("width")
			'获取传递进来的实时大小，获取所有的行高存储到字典中，索引为原来的值，值为新的行高
			Dim shSize As SheetSize = sheetsSizes(index)

			' Entry 0 of Rows and Columns is skipped. Each size is multiplied by 0.75 and rounded
			' to two decimals, so 18 becomes 13.50. Sizes equal to the sheet standard are left out
			' so they fall back to the default.
			For rowIndex As Integer = 1 To shSize.Rows.Count - 1
				Dim tempHeight As Double = (CDbl(shSize.Rows(rowIndex).rowHeight) * 0.75)
				Dim rowHeight As Double = CDbl(tempHeight.ToString("0.00"))
				If rowHeight = CDbl(standardRowHeightstr) Then
					Continue For
				End If
				If Not rowsHeight.ContainsKey(rowHeight) Then
					rowsHeight.Add(rowHeight, New List(Of SheetRow)())
				End If
				rowsHeight(rowHeight).Add(shSize.Rows(rowIndex))


			Next
			For colIndex As Integer = 1 To shSize.Columns.Count - 1

				Dim tempWidth As Double = (CDbl(shSize.Columns(colIndex).colHeight) * 0.75)


				Dim colWidth As Double = CDbl(tempWidth.ToString("0.00"))

				If colWidth = CDbl(standardColWidthstr) Then
					Continue For
				End If
				If Not colsWidth.ContainsKey(colWidth) Then
					colsWidth.Add(colWidth, New List(Of SheetCol))
				End If
				colsWidth(colWidth).Add(shSize.Columns(colIndex))
			Next
			''通过读到模板的xml格式,获取行xml节点，将行节点的修改后的xml格式设置到工作表中
			Dim RowsDes As XmlElement = CType(xmlDoc.DocumentElement.SelectSingleNode("./WebContent/bk/sh[@i=" & CStr((index + 1)) & "]/att/rows"), XmlElement)

			' RemoveAll clears the existing ranges and any attributes of the rows element, so only
			' the client's non-standard sizes remain.
			RowsDes.RemoveAll()
			For Each rowHeight As KeyValuePair(Of Double, List(Of SheetRow)) In rowsHeight
				Dim rowAttr As XmlElement = xmlDoc.CreateElement("rowheight")
				rowAttr.SetAttribute("height", CStr(rowHeight.Key))
				Dim rowele As XmlElement = xmlDoc.CreateElement("row")
				rowele.SetAttribute("r1", CStr(rowHeight.Value(0).rowIndex))
				rowele.SetAttribute("r2", CStr(rowHeight.Value(0).rowIndex))
				rowAttr.AppendChild(rowele)
				' Consecutive indexes merge into one range: rows 2, 3, 4 and 7 with the same
				' height give row r1=2 r2=4 and row r1=7 r2=7. The merge relies on the list being
				' in ascending index order.
				For index1 As Integer = 1 To rowHeight.Value.Count - 1
					If rowHeight.Value(index1 - 1).rowIndex + 1 = rowHeight.Value(index1).rowIndex Then
						rowele.SetAttribute("r2", CStr(rowHeight.Value(index1).rowIndex))
					Else
						rowele = xmlDoc.CreateElement("row")
						rowele.SetAttribute("r1", CStr(rowHeight.Value(index1).rowIndex))
						rowele.SetAttribute("r2", CStr(rowHeight.Value(index1).rowIndex))
						rowAttr.AppendChild(rowele)
					End If

				Next
				RowsDes.AppendChild(rowAttr)
			Next
			''通过读到模板的xml格式,获取列xml节点，将列节点的修改后的xml格式设置到工作表中
			Dim ColsDes As XmlElement = CType(xmlDoc.DocumentElement.SelectSingleNode("./WebContent/bk/sh[@i=" & CStr((index + 1)) & "]/att/cols"), XmlElement)

			ColsDes.RemoveAll()

			' Columns are grouped the same way, with the width read from the colHeight property.
			For Each colWidth As KeyValuePair(Of Double, List(Of SheetCol)) In colsWidth
				Dim csAttr As XmlElement = xmlDoc.CreateElement("colwidth")
				csAttr.SetAttribute("width", CStr(colWidth.Key))
				Dim colele As XmlElement = xmlDoc.CreateElement("col")
				colele.SetAttribute("c1", CStr(colWidth.Value(0).colIndex))
				colele.SetAttribute("c2", CStr(colWidth.Value(0).colIndex))
				csAttr.AppendChild(colele)
				For index1 As Integer = 1 To colWidth.Value.Count - 1
					If colWidth.Value(index1 - 1).colIndex + 1 = colWidth.Value(index1).colIndex Then
						colele.SetAttribute("c2", CStr(colWidth.Value(index1).colIndex))

					Else
						colele = xmlDoc.CreateElement("col")
						colele.SetAttribute("c1", CStr(colWidth.Value(index1).colIndex))
						colele.SetAttribute("c2", CStr(colWidth.Value(index1).colIndex))
						csAttr.AppendChild(colele)
					End If

				Next
				ColsDes.AppendChild(csAttr)
			Next
		Next

		Dim contentPrinter As ESBasePrint.ESCasePrint = New ESBasePrint.ESCasePrint()
		' Uses the same session-based local database name as the accessor opened in Page_Load.
		contentPrinter.ConnectLocal("ESPrint_" + thisConn.m_stateForEsCore3.loginInfo.sesId)
		contentPrinter.App = 2
		contentPrinter.TpXml = xmlDoc.DocumentElement.OuterXml
		contentPrinter.RcXml = rcXml_rc
		contentPrinter.PropXml = PrintProp
		' printParam no longer holds anything after a |, so the suffix added here is the only one
		' passed on.
		contentPrinter.Options = printParam & "|1"
		contentPrinter.ShapeXml = shapeXml
		contentPrinter.KickOff()

		Dim images As List(Of System.Drawing.Bitmap) = contentPrinter.PrintPage()

		Dim previewImages As New List(Of PreviewImage)()
		' Each page is saved as BMP, converted to base64 and disposed right away, so the bitmaps
		' cannot be used after this loop.
		For e As Int32 = 0 To images.Count - 1
			Using ms As New MemoryStream()

				Dim tempimg As New PreviewImage()
				tempimg.Height = images(e).Height
				tempimg.Width = images(e).Width
				images(e).Save(ms, ImageFormat.Bmp)
				images(e).Dispose()
				tempimg.src = Convert.ToBase64String(ms.ToArray())
				previewImages.Add(tempimg)
			End Using

		Next

		' Response.End ends the request by throwing ThreadAbortException, which Page_Load handles.
		Response.Write(JsonConvert.SerializeObject(previewImages))
		Response.End()
	End Sub


	''' <summary>
	''' Returns the first installed GDI+ encoder whose MIME type matches exactly, or Nothing when
	''' none does.
	''' </summary>
	Private Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
		Dim j As Integer
		Dim encoders As ImageCodecInfo()
		encoders = ImageCodecInfo.GetImageEncoders()
		j = 0
		While j < encoders.Length
			If encoders(j).MimeType = mimeType Then
				Return encoders(j)
			End If
			System.Threading.Interlocked.Increment(j)
		End While
		Return Nothing
	End Function

	''获取打印机的默认属性

	Private Sub GetPrinterProp()
		' Answers the printerprop option with a JSON object of per-sheet print properties keyed as
		' name_sh, plus the sheet count and the default printer's paper list.
		Dim RtId As String = ""
		Dim shCount As String
		Dim shNodes As XmlNodeList
		Dim shNode, TempNode As XmlNode
		Dim Str_Prop As String = ""
		Dim shIndex As String = ""
		Dim Temp1, Temp2, Temp3 As Object
		Temp1 = ""
		Temp2 = ""
		Temp3 = ""


		Dim xmlDoc As New Xml.XmlDocument()
		Dim printerProp As New Dictionary(Of String, String)

		thisBookKey = Request.QueryString("k")
		thisBookData = CType(Me.mhBookDatas(thisBookKey), BookData)
		RtId = thisBookData.thisBook.RtId
		' Unlike Print and SaveConfig, the decrypted text is loaded directly, without
		' Print_getCasePrintProp.
		Str_Prop = PubWeb.Decrypt(thisBookData.printProp, PubWeb.esSec_op.printXml)
		xmlDoc.LoadXml(Str_Prop)
		shNodes = xmlDoc.DocumentElement.SelectNodes("RT[@RtId='" & RtId & "']/Sheet")
		For i As Int32 = 0 To shNodes.Count - 1
			shNode = shNodes.Item(i)

			shIndex = shNode.Attributes.GetNamedItem("sh").InnerText
			TempNode = shNode.SelectSingleNode("./Prop[@PropName='Orientation']")
			If TempNode IsNot Nothing Then
				' Dictionary.Add throws if two Sheet nodes share the same sh value.
				printerProp.Add("orientation_" + shIndex, TempNode.Attributes.GetNamedItem("PropValue1").InnerText)
			End If
			TempNode = shNode.SelectSingleNode("./Prop[@PropName='Margin']")
			If TempNode IsNot Nothing Then
				printerProp.Add("margin_" + shIndex, TempNode.Attributes.GetNamedItem("PropValue1").InnerText)
			End If
			TempNode = shNode.SelectSingleNode("./Prop[@PropName='IgnoreColor']")
			If TempNode IsNot Nothing Then
				printerProp.Add("ignoreColor_" + shIndex, TempNode.Attributes.GetNamedItem("PropValue1").InnerText)
			End If
			TempNode = shNode.SelectSingleNode("./Prop[@PropName='PaperName']")

			' PaperHeight, PaperWidth and PaperSize are reported only for sheets that also have a
			' PaperName.
			If TempNode IsNot Nothing Then
				printerProp.Add("paperName_" + shIndex, TempNode.Attributes.GetNamedItem("PropValue1").InnerText)
				TempNode = shNode.SelectSingleNode("./Prop[@PropName='PaperHeight']")
				If TempNode IsNot Nothing Then
					printerProp.Add("paperHeight_" + shIndex, TempNode.Attributes.GetNamedItem("PropValue1").InnerText)
				End If
				TempNode = shNode.SelectSingleNode("./Prop[@PropName='PaperWidth']")
				If TempNode IsNot Nothing Then
					printerProp.Add("paperWidth_" + shIndex, TempNode.Attributes.GetNamedItem("PropValue1").InnerText)
				End If
				TempNode = shNode.SelectSingleNode("./Prop[@PropName='PaperSize']")
				If TempNode IsNot Nothing Then
					printerProp.Add("paperNo_" + shIndex, TempNode.Attributes.GetNamedItem("PropValue1").InnerText)
				End If
			End If

			Temp1 = "" : Temp2 = "" : Temp3 = ""
			TempNode = shNode.SelectSingleNode("./Prop[@PropName='Zoom']")
			If TempNode IsNot Nothing Then
				printerProp.Add("zoom_" + shIndex, TempNode.Attributes.GetNamedItem("PropValue1").InnerText)
			End If
			TempNode = shNode.SelectSingleNode("./Prop[@PropName='FitToPagesWide']")
			If TempNode IsNot Nothing Then
				printerProp.Add("fitToPagesWide_" + shIndex, TempNode.Attributes.GetNamedItem("PropValue1").InnerText)
			End If
			TempNode = shNode.SelectSingleNode("./Prop[@PropName='FitToPagesTall']")
			If TempNode IsNot Nothing Then
				printerProp.Add("fitToPagesTall_" + shIndex, TempNode.Attributes.GetNamedItem("PropValue1").InnerText)
			End If

		Next
		printerProp.Add("sheetCount", CStr(shNodes.Count))

		' PrintDocument uses the server's default printer; the papers_i entries are numbered from
		' 0, and paperCount gives the total.
		Dim printDocument As System.Drawing.Printing.PrintDocument = New System.Drawing.Printing.PrintDocument()
		Dim paperSizes As System.Drawing.Printing.PrinterSettings.PaperSizeCollection = printDocument.PrinterSettings.PaperSizes
		For i As Int32 = 0 To paperSizes.Count - 1
			printerProp.Add("papers_" + CStr(i) + "_name", paperSizes.Item(i).PaperName)
			' RawKind is the numeric paper kind; the client's paperNo_ form field is saved back as
			' the PaperSize property.
			printerProp.Add("papers_" + CStr(i) + "_no", CStr(paperSizes.Item(i).RawKind))
			printerProp.Add("papers_" + CStr(i) + "_width", CStr(paperSizes.Item(i).Width))
			printerProp.Add("papers_" + CStr(i) + "_height", CStr(paperSizes.Item(i).Height))
		Next
		printerProp.Add("paperCount", CStr(paperSizes.Count))
		Response.Write(Newtonsoft.Json.JsonConvert.SerializeObject(printerProp))
		Response.End()

	End Sub

	''从前端获取的打印对话框中的值保存到指定的xml节点中

	Dim m_t_Prop As BOTable
	''' <summary>
	''' Writes ten properties per sheet into m_t_Prop from form fields named name_sheet, using a
	''' default for each empty field.
	''' </summary>
	Private Sub SaveConfig()


		Dim sheetCount As Integer = 0
		Dim rtid As String = ""
		Dim Str_Prop As String = ""
		Dim ShNumber As Integer = 0
		Dim o_Str As String
		Dim p_Str As String
		Dim f_Str As String
		Dim s_Str As String = ""

		Dim ft1 As Integer = 0
		Dim ft2 As Integer = 0
		Dim pr As Integer = 0
		Dim fi As String = ""
		Dim le As String = ""
		Dim m As Object = ""
		Dim pa As String = ""
		Dim pw As String = ""
		Dim pn As String = ""
		Dim mt As String = ""
		Dim ph As String = ""
		Dim ignoreColor As String = ""

		sheetCount = CInt(Request.Form("sheetCount"))


		' A zero sheet count leaves m_t_Prop empty, so Print keeps the stored properties
		' unchanged.
		If sheetCount = 0 Then
			Return
		End If


		thisBookKey = Request.QueryString("k")
		thisBookData = CType(Me.mhBookDatas(thisBookKey), BookData)
		rtid = thisBookData.thisBook.RtId
		' Any failure is swallowed, leaving whatever rows were already written for Print to apply.
		Try
			Dim propDoc As New Xml.XmlDocument()
			propDoc.LoadXml(publicCls.Print_getCasePrintProp(PubWeb.Decrypt(thisBookData.printProp, PubWeb.esSec_op.printXml)))
			' Clamped to the number of Sheet nodes in the stored properties, so extra sheets in
			' the form are ignored.
			sheetCount = Math.Min(sheetCount, propDoc.DocumentElement.SelectNodes(String.Format("RT[@RtId='{0}']/Sheet", rtid)).Count)

			For i As Int32 = 1 To sheetCount
				fi = Request.Form("orientation_" + CStr(i))
				If String.IsNullOrEmpty(fi) Then
					fi = CStr(1)
				End If
				' pr advances once per property, so sheet i uses rows 10*(i-1) to 10*i-1; for
				' example, sheet 2's Orientation is row 10.
				Me.AddSheetProp(CStr(i), "Orientation", fi, pr)
				pr += 1
				le = Request.Form("margin_" + CStr(i))
				If String.IsNullOrEmpty(le) Then
					le = "0|0|0|0"
				End If
				Me.AddSheetProp(CStr(i), "Margin", le, pr)
				pr += 1

				m = Request.Form("ignoreColor_" + CStr(i))
				If String.IsNullOrEmpty(m) Then
					m = 0
				End If
				Me.AddSheetProp(CStr(i), "IgnoreColor", CStr(m), pr)
				pr += 1
				pa = Request.Form("paperName_" + CStr(i))
				If String.IsNullOrEmpty(pa) Then
					pa = "A4"
				End If
				Me.AddSheetProp(CStr(i), "PaperName", pa, pr)
				pr += 1
				pw = Request.Form("paperWidth_" + CStr(i))
				If String.IsNullOrEmpty(pw) Then
					' The 827 and 1169 defaults go with the A4 name and the PaperSize default of
					' 9.
					pw = CStr(827)
				End If
				Me.AddSheetProp(CStr(i), "PaperWidth", pw, pr)
				pr += 1
				pn = Request.Form("paperHeight_" + CStr(i))
				If String.IsNullOrEmpty(pn) Then
					pn = CStr(1169)
				End If
				Me.AddSheetProp(CStr(i), "PaperHeight", pn, pr)
				pr += 1
				mt = Request.Form("zoom_" + CStr(i))
				If String.IsNullOrEmpty(mt) Then
					mt = CStr(100)
				End If
				Me.AddSheetProp(CStr(i), "Zoom", mt, pr)
				pr += 1
				s_Str = Request.Form("fitToPagesWide_" + CStr(i))
				If String.IsNullOrEmpty(s_Str) Then
					s_Str = CStr(0)
				End If
				Me.AddSheetProp(CStr(i), "FitToPagesWide", s_Str, pr)
				pr += 1

				f_Str = Request.Form("fitToPagesTall_" + CStr(i))
				If String.IsNullOrEmpty(f_Str) Then
					f_Str = CStr(0)
				End If
				Me.AddSheetProp(CStr(i), "FitToPagesTall", f_Str, pr)
				pr += 1


				o_Str = Request.Form("paperNo_" + CStr(i))
				If String.IsNullOrEmpty(o_Str) Then '缺省为A4
					o_Str = CStr(9)
				End If
				Me.AddSheetProp(CStr(i), "PaperSize", o_Str, pr)
				pr += 1

			Next
		Catch ex As Exception

		End Try
	End Sub
	''' <summary>
	''' Defines the eight columns of the _prop table; SheetId and PropType are integers and the rest
	''' are strings.
	''' </summary>
	Private Function GetPropTable() As BOTable
		Dim tb As New BOTable

		tb.SetTableName("_prop", "", "", "", "")
		tb.AddField("AppName", CLDBCommon.ESDataTypes.String, "", "", 0, False, Nothing, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
		tb.AddField("RtId", CLDBCommon.ESDataTypes.String, "", "", 0, False, Nothing, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
		tb.AddField("SheetId", CLDBCommon.ESDataTypes.Integer, "", "", 0, False, Nothing, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
		tb.AddField("PropType", CLDBCommon.ESDataTypes.Integer, "", "", 0, False, Nothing, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
		tb.AddField("PropName", CLDBCommon.ESDataTypes.String, "", "", 0, False, Nothing, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
		tb.AddField("PropValue1", CLDBCommon.ESDataTypes.String, "", "", 0, False, Nothing, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
		tb.AddField("PropValue2", CLDBCommon.ESDataTypes.String, "", "", 0, False, Nothing, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
		tb.AddField("DisplayValue", CLDBCommon.ESDataTypes.String, "", "", 0, False, Nothing, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)

		Return tb
	End Function

	''' <summary>
	''' Fills one row. PropType, PropValue2 and DisplayValue are not set here, and Print reads only
	''' SheetId, PropName and PropValue1.
	''' </summary>
	Private Sub AddSheetProp(ByVal sheetId As String, ByVal propName As String, ByVal propValue As String, ByVal rowIndex As Int32)
		' AppName comes from the connection state's db value.
		m_t_Prop.SetFldValue("AppName", thisConn.m_stateForEsCore3.db, rowIndex, False, Nothing, Nothing)
		m_t_Prop.SetFldValue("RtId", thisBookData.thisBook.RtId, rowIndex, False, Nothing, Nothing)
		m_t_Prop.SetFldValue("SheetId", sheetId, rowIndex, False, Nothing, Nothing)
		m_t_Prop.SetFldValue("PropName", propName, rowIndex, False, Nothing, Nothing)
		m_t_Prop.SetFldValue("PropValue1", propValue, rowIndex, False, Nothing, Nothing)
	End Sub

End Class
End Namespace
