' Serves the pop-up list of a grid cell that is bound to a standard list. It resolves the target
' runtime field, loads the named standard list, and returns the list rows page by page, along with
' grouping data and a map from list columns back to record fields. A caller connects through the
' constructor and supplies the template XML and cell context (SetTpXml or SetTpRoot, InitForCase,
' InitFldWithId). It must then call InitStd before GetReturnMap, GetGrpData or GetListData,
' because these read m_stdList and m_rtField. GetGrpData fills m_grpData and m_grpFldIdx, which
' BuildFilterCond later reads to turn the user's chosen group or tree node into conditions in
' m_filterCond.
Imports Es.CesOakLib
Imports ES.CLDBCommon
Imports ES.CalcV3
Imports System.Xml
Imports ES.DBHelper
Imports ES.PubWeb
Imports System.Text
Imports System.Text.RegularExpressions
Imports ES.CalcServer


Namespace ESWeb10.ESWeb10

Partial Public Class EsPopList

#Region "列表单元格弹出列表"
	'依据RtFieldId和Pos(字段排列和位移)获得封装相关信息的目标单元格的数据有效性列表的弹出列表的数据

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
	Public m_err As New CesError
#End If

	Dim m_conn As connInfo
	Dim m_thisBook As BookProp
	''' <summary>
	''' When False, InitForCase stores nothing, and InitStd loads tables through the server
	''' repository instead of the local database.
	''' </summary>
	Dim m_hasKK As Boolean '标记：当前Book是否有KK

	''' <summary>
	''' Passed unchanged to Rules.getTreeParams together with m_row and m_col when BuildFilterXml
	''' resolves each external filter entry.
	''' </summary>
	Dim m_arrV As ArrayList  '变化Id记录数组
	Dim m_stdName As String  '处理的标准名称
	''' <summary>
	''' Loaded lazily by EnsureStdList and then reused by every later method; it stays Nothing until
	''' the first successful load.
	''' </summary>
	Dim m_stdList As ESStdList
	Dim m_stdListRepo As New ESStdListRepo
	Dim m_stdTreeRepo As New ESStdTreeRepo
	Dim m_res As System.Resources.ResourceManager = Global.ESWeb10.Resources.res.ResourceManager

	''' <summary>
	''' Reused across queries; BuildFilterCond clears CondList on every call before adding new
	''' items, so stale conditions never reach the next Execute.
	''' </summary>
	Private m_filterCond As New CESType_DataFilterCond
	'列表过滤控件中的过滤方法是直接生成条件描述Xml文件，再控制条件弹出列表的过滤

	Private m_grpData = Nothing

	''' <summary>
	''' Comma-separated zero-based ListFld indexes of the grouping fields, e.g. "1,3". GetGrpData
	''' writes it and BuildFilterCond reads it, so grouped filtering depends on GetGrpData having
	''' run first.
	''' </summary>
	Private m_grpFldIdx As String = ""
	''' <summary>
	''' Either set directly by InitFldWithId or found by InitStd as the first table that contains
	''' field "f" &amp; id.
	''' </summary>
	Private m_rtField As ESRtField
	Private m_rtTable As ESRtTable
	Private m_rtTables As ESRtTables

	''' <summary>
	''' Cell coordinates of the target. They come either from InitForCase or from the field range
	''' plus offset in InitFldWithId.
	''' </summary>
	Private m_row As Integer, m_col As Integer
	Private m_tpDoc As New XmlDocument
	''' <summary>
	''' Must be set before BuildFilterXml runs, because that method queries field elements beneath
	''' it with XPath.
	''' </summary>
	Private m_tpRoot As Xml.XmlElement  '当前Tp的Xml信息中，处理视图的表元素的根节点，如为主表是它本身，如果是子表，是那个parent节点
	Private m_filterDoc As New Xml.XmlDocument
	Private m_tpXmlFlow As String = ""
	Private m_tpXmlSelf As String = ""
	Private m_filterSpec As String = ""
	''' <summary>
	''' Accumulates the target field ids of every mapping that GetReturnMap keeps, joined with "*",
	''' and is never cleared between calls.
	''' </summary>
	Private m_retFlds As String = ""
	Private m_fldId As Integer

	''' <summary>
	''' Split on "|" in BuildFilterXml, one entry per field named in the FilterOnLine attribute,
	''' matched by position.
	''' </summary>
	Private m_extFilter As String = "" '过滤列表的过滤条件，从InitForCase方法获得，只服务于条件类型的列表行分类要求！！
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
	''' <summary>
	''' Both repositories are connected here with the same state and local key, so later GetOne
	''' calls need no further setup.
	''' </summary>
	Public Sub New(ByVal conn As connInfo, ByVal hasKK As Boolean, ByVal paraThisBook As BookProp)
		m_conn = conn
		m_thisBook = paraThisBook
		m_hasKK = hasKK

		m_stdListRepo.Connect(m_conn.m_stateForEsCore3, "", m_conn.localDBKey)
		m_stdTreeRepo.Connect(m_conn.m_stateForEsCore3, "", m_conn.localDBKey)
	End Sub
#End If
	'为列表事件的处理构建相关参数，这些参数是一次性赋予的
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
	Sub SetTpXml(ByVal tpXml As Byte())
		' The template arrives as encrypted bytes and is decrypted with the Tpxml operation before
		' parsing; its document element becomes the default root for the main table.
		Dim sTpXml As String = PubWeb.Decrypt(tpXml, PubWeb.esSec_op.Tpxml)
		m_tpDoc.LoadXml(sTpXml)
		m_tpRoot = m_tpDoc.DocumentElement
	End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
	''' <summary>
	''' Lets a caller point XPath lookups at a sub-table's parent element instead of the document
	''' element.
	''' </summary>
	Sub SetTpRoot(ByVal xml As Xml.XmlElement)
		m_tpRoot = xml
	End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
	Sub InitForCase(ByVal arrV As ArrayList, ByVal r As Integer, ByVal c As Integer, ByVal filter As String)
		' Without KK the cell context and external filter are ignored, so BuildFilterXml never
		' runs for such books.
		If m_hasKK = False Then Exit Sub

		m_arrV = arrV

		m_row = r
		m_col = c
		' An empty filter leaves any earlier m_extFilter in place rather than clearing it.
		If Not String.IsNullOrEmpty(filter) Then
			m_extFilter = filter
		End If
	End Sub
#End If
	'根据目标单元格的字段Id和位移的参数，初始化相关引用参数
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
	''' <summary>
	''' The runtime tables and fields are keyed as "t" &amp; id and "f" &amp; id, while the layout
	''' tables are indexed by the raw ids.
	''' </summary>
	Sub InitFldWithId(ByVal tabs As ESRtTables, ByVal tId As Integer, ByVal fId As Integer, ByVal pos As Integer, ByVal xlTabs As xlTables)
		m_rtTables = tabs
		m_rtTable = m_rtTables("t" & tId)
		m_rtField = m_rtTable.Fields("f" & fId)

		Dim xlT As xlTable
		Dim xlF As xlField

		xlT = xlTabs.item(tId)
		xlF = xlT.item(fId)

		' The cell starts at the field range's top-left corner, and when the table style matches
		' g_CC_Hz_ the row is moved down by pos; for example r1 = 5 with pos = 2 gives row 7.
		m_row = xlF.rng.r1
		m_col = xlF.rng.c1
		If xlT.Style = ESCalCln10.CESEnum_TabStyle.g_CC_Hz_ Then
			m_row += pos
		ElseIf xlT.Style = ESCalCln10.CESEnum_TabStyle.g_CC_Hz_ Then
			m_col += pos
		End If
	End Sub
#End If
	''' <summary>
	''' Loads the list on first use only; later calls return True at once, so m_stdName is read only
	''' by the first successful load. On a repository error the error is recorded in m_err and False
	''' is returned.
	''' </summary>
	Private Function EnsureStdList() As Boolean
		If m_stdList Is Nothing Then
			m_stdList = m_stdListRepo.GetOne(m_stdName)
			If m_stdListRepo.ErrNumber <> 0 Then
				m_err.CheckExecIsOk(m_stdListRepo, "")
				Return False
			End If
		End If

		Return True
	End Function
	''' <summary>
	''' Sets the field id and standard name, then makes sure both the standard list and the runtime
	''' field are available.
	''' </summary>
	Friend Function InitStd(ByVal sName As String, ByVal fId As Integer) As Boolean
		m_fldId = fId

		m_stdName = sName
		If EnsureStdList() = False Then Return False

		' When InitFldWithId already supplied the tables, its m_rtField is kept; otherwise every
		' table of the book is loaded and scanned.
		If m_rtTables Is Nothing Then
			m_rtTables = New ESRtTables
			Dim t As ESRtTable
			Dim tRepo As New ESRtTableRepo

			tRepo.Connect(m_conn.m_stateForEsCore3, "", m_conn.localDBKey)
			If m_hasKK = False Then
				m_rtTables = tRepo.GetAll(m_thisBook.RtId, True, False, False) '不需要从服务器端提取配置文件
			Else
				m_rtTables = tRepo.GetAll_Local(m_thisBook.RtId, DBHelper.CreateDba2Local(m_conn.localDBKey, ""), Nothing, False)
			End If
			' The first table that contains "f" & fId wins; if none has it, m_rtField ends as
			' Nothing from the last lookup.
			For Each t In m_rtTables
				m_rtField = t.Fields("f" & m_fldId)
				If Not m_rtField Is Nothing Then
					Exit For
				End If
			Next
		End If

		Return True
	End Function
	'可以跨表引用，fId表示当前目标单元格所在的字段
	Friend Function GetReturnMap(ByVal varCurFldVal) As ArrayList
		Dim arrS() As String
		Dim arrA() As String
		Dim fDict As Hashtable
		Dim k As Integer, i As Integer, ptr As Integer, firstCode As Integer
		Dim hostIdx As Integer

		Dim arrR As New ArrayList
		Dim skl As Hashtable
		Dim item As String '分解字符串
		Dim ListV As String = m_rtField.ListFill  '以逗号隔开的字符串，栏位:列Idx
		Dim fnFlds As String
		Dim retFldId As String

		' A field that uses several standards takes the ListFill belonging to the current
		' m_stdName rather than its own.
		If m_rtField.StdType = ESBase.ESCONST.g_CJ_StdType Then
			Dim oRtStd As ESRtFldStd
			oRtStd = EsWebCore.SetFldStdInfoOnDynamic(m_rtField, m_stdName, ESBase.ESCONST.g_CJ_EnumOrg)
			ListV = oRtStd.ListFill
		End If

		' With no mapping defined, the first list field marked IsReturnText is mapped to the
		' current field; if none is marked, the list field at index 1 is used.
		If String.IsNullOrEmpty(ListV) Then
			'必须提供一个返回值
			For i = 0 To m_stdList.CountListFld - 1
				If m_stdList.ListFld(i).IsReturnText = True Then
					ListV = m_stdList.ListFld(i).FldId & ":" & m_rtField.Id
					Exit For
				End If
			Next
			If String.IsNullOrEmpty(ListV) Then ListV = m_stdList.ListFld(1).FldId & ":" & m_rtField.Id
		End If

		fDict = New Hashtable

		fnFlds = ""
		' fDict maps each list FldId, as a string, to its zero-based position; if the same FldId
		' appeared twice, Hashtable.Add would throw.
		For ptr = 0 To m_stdList.CountListFld - 1
			Dim listFld As CESType_ListFld = m_stdList.ListFld(ptr)
			fDict.Add(listFld.FldId.ToString, ptr)

			If listFld.BaseType = 6 Then
				pubfunc.f_appItemToList(CStr(ptr + 1), fnFlds, "*", True) '见f_Sqlselect的注释
			End If
			listFld = Nothing
		Next

		arrA = ListV.Split(","c)
		firstCode = UBound(arrA)
		For ptr = 0 To firstCode
			k = 0
			item = Split(arrA(ptr), ":")(0)
			If item.IndexOf(":"c) >= 0 Then
				arrS = item.Split(":"c)
				item = arrS(0)
				If IsNumeric(arrS(1)) Then k = CInt(arrS(1))
			End If

			'根据过滤条件决定是否继续
			retFldId = Split(arrA(ptr), ":")(1)
			' When a current-value object is supplied, its predicate decides whether the pair is
			' kept and also sets hostIdx. Without it, every pair is kept and hostIdx stays 0.
			If Not varCurFldVal Is Nothing AndAlso Not varCurFldVal.AW2pIc4DB(retFldId, hostIdx) Then '谓词运算结果为False?
				Continue For
			End If

			pubfunc.f_appItemToList(retFldId, m_retFlds, "*", True)

			skl = New Hashtable
			' A source id that is not in fDict yields Nothing here, because the Hashtable indexer
			' returns Nothing for a missing key.
			skl.Add("fIdx", fDict(item.ToString))
			skl.Add("fId", CInt(retFldId))
			skl.Add("fIdxHost", hostIdx)

			If k = 1 Then
				skl.Add("xVal", -1)
			End If

			arrR.Add(skl)
		Next

		Return arrR
	End Function

	''' <summary>
	''' Produces a 3-by-N object table: row 0 holds the headers, and each later column holds a
	''' display name, a raw value and a group label. It covers plain grouping through ExecuteGrp and
	''' tree grouping through LoadTreeData, and returns Nothing when the list has neither.
	''' </summary>
	Friend Function GetGrpData() As Object
		Dim ptr As Integer, rcrPtr As Integer, columnCount As Integer, grpNames As String
		Dim colNames As CLDBCommon.IESRecordset, strGrp As String, grpItem As String
		Dim strTmp As String
		If m_stdList.HasGrp Then
			strTmp = ""
			' The group spec that GetFilterSpec returns, whether from the field or from the list
			' default, replaces GrpSpec before the group query is run.
			Me.GetFilterSpec(m_rtTables, m_filterSpec, strTmp)
			If String.IsNullOrEmpty(strTmp) = False Then m_stdList.GrpSpec = strTmp

			colNames = m_stdListRepo.ExecuteGrp(m_stdList, 0, 1, Nothing, "", "", m_thisBook.kk)
			Using rsGrp As CLDBCommon.IESRecordset = colNames
			If m_stdListRepo.ErrNumber <> 0 Then
				m_err.CheckExecIsOk(m_stdListRepo, "")
				Return Nothing
			End If
			If m_stdList.CountListFld = 0 OrElse colNames.rowCount = 0 Then Return Nothing

			m_grpFldIdx = ""
			For ptr = 0 To m_stdList.CountListFld - 1
				If m_stdList.ListFld(ptr).IsGrp = True Then
					' grpNames starts as Nothing, and VB compares Nothing equal to "", so the
					' first name is taken without a leading comma.
					m_grpFldIdx = IIf(m_grpFldIdx = "", ptr.ToString, m_grpFldIdx & "," & ptr.ToString)
					grpNames = IIf(grpNames = "", m_stdList.ListFld(ptr).DispName, grpNames & "," & m_stdList.ListFld(ptr).DispName)
				End If
			Next

			If grpNames = "" Then Return Nothing

			rcrPtr = 1

			' Sized for one entry per group field per row plus the header. For example, 3 rows and
			' 2 group fields give an upper bound of 6, so columns 0 to 6.
			m_grpData = New Object(2, colNames.rowCount * m_grpFldIdx.Split(","c).Length) {}

			m_grpData(0, 0) = m_res.GetString(ESCONST.g_CE_stdList_Title_ItmName)
			m_grpData(1, 0) = m_res.GetString(ESCONST.g_CE_stdList_Title_FieldType)
			m_grpData(2, 0) = ""

			For ptr = 0 To colNames.rowCount - 1
				grpItem = m_res.GetString(ESCONST.g_CE_stdList_FldType_分组组合名称)
				strGrp = m_res.GetString(ESCONST.g_Ce_stdList_FldType_分组名称)
				For columnCount = 0 To colNames.fieldCount - 1
					' A column counts only when its name appears among the grouping display names;
					' wrapping both sides in commas stops "A" from matching "AB".
					If InStr("," & grpNames & ",", "," & colNames.fieldName(columnCount) & ",") > 0 Then
						strGrp = grpItem
						' An empty value is labelled by appending its column index without a
						' separator, while a non-empty value is appended after "--". Each group
						' field of a row extends the label built from the previous one.
						If colNames.fields(columnCount).ToString = "" Then
							grpItem &= CStr(columnCount)
						Else
							grpItem &= "--" & colNames.fields(columnCount).ToString
						End If

						m_grpData(0, rcrPtr) = grpItem
						m_grpData(1, rcrPtr) = colNames.fields(columnCount) '注意该列的格式
						m_grpData(2, rcrPtr) = strGrp
						rcrPtr += 1
					End If
				Next
				colNames.MoveNext()
			Next
			End Using

		ElseIf m_stdList.GrpType = ESBase.ESCONST.g_G_TreeGrp Then
			' Only the first list field with a non-zero TreeId supplies the tree.
			Dim gtRowI As CESType_ListFld
			For ptr = 0 To m_stdList.CountListFld - 1
				gtRowI = m_stdList.ListFld(ptr)
				With gtRowI
					If .TreeId <> 0 Then
						LoadTreeData(.TreeId)
						Exit For
					End If
				End With
			Next
		Else
			Return Nothing
		End If

		Return m_grpData
	End Function

	''' <summary>
	''' Makes sure the tree's local table "stg" &amp; Id exists and is filled, then copies each row
	''' into m_grpData: fID in slot 0, fUNName in slot 1, and fName in slot 2, which gets a resource
	''' label when it is empty.
	''' </summary>
	Private Sub LoadTreeData(ByVal dgId As Integer)
		Dim params As cESParams = New cESParams
		Dim tmpDB As CLDBCommon.IDBAccessor
		Dim rsTree As CLDBCommon.IESRecordset
		Dim treeStd As ESStdTree
		Dim recCount As Integer

		treeStd = m_stdTreeRepo.GetOne(dgId)
		If m_stdTreeRepo.ErrNumber <> 0 Then m_err.CheckExecIsOk(m_stdTreeRepo, "")

		tmpDB = DBHelper.CreateDba2Local(m_conn.localDBKey, "")
		If m_stdTreeRepo.CreateLocalData(m_conn.localDBKey, treeStd, recCount, "", "", Nothing) = False Then m_err.CheckExecIsOk(m_stdTreeRepo, "")
		rsTree = tmpDB.SelectTable("stg" & treeStd.Id, , params, Nothing, Nothing, Nothing)

		Dim i As Integer, k As String, u As String, id As String

		Using rs As CLDBCommon.IESRecordset = rsTree
			' An empty tree leaves m_grpData unchanged rather than resetting it.
			If rsTree.eof = True Then Exit Sub

			' Upper bound rowCount gives one column per row plus the header column 0, which is why
			' rows are written at i + 1.
			m_grpData = New Object(2, rsTree.rowCount) {}

			m_grpData(0, 0) = m_res.GetString(ESCONST.g_CE_stdList_Title_ItmName)
			m_grpData(1, 0) = m_res.GetString(ESCONST.g_CE_stdList_Title_Left)
			m_grpData(2, 0) = ""

			For i = 0 To rsTree.rowCount - 1
				id = CStr(rsTree.fields("fID"))
				k = CStr(rsTree.fields("fName"))
				If k = "" Then k = m_res.GetString(ESCONST.g_CE_stdList_FldType_根节点)
				u = CStr(rsTree.fields("fUNName"))

				m_grpData(0, i + 1) = id
				m_grpData(1, i + 1) = u
				m_grpData(2, i + 1) = k

				rsTree.MoveNext()
			Next
		End Using
	End Sub

	''' <summary>
	''' Returns the filter and group specs for the current field through the ByRef parameters. When
	''' the field defines no filter, the list's own ExpSpec and GrpSpec are used and the rule agent
	''' is skipped.
	''' </summary>
	Private Function GetFilterSpec(ByRef rtTabs As ESRtTables, ByRef filterSpec As String, Optional ByRef strExpSpec As String = "") As Boolean
		If EnsureStdList() = False Then Return False

		'基本逻辑：如果条件没有定义或者标准不接受服务器的过滤定义(DotNetSP)，则使用客户端的定义
		Dim rtFld As ESRtField = m_rtField
		Dim fldStd As ESRtFldStd
		If m_rtField.StdType = ESBase.ESCONST.g_CJ_StdType Then
			' Only the entry whose StdName equals m_stdName is used; if none matches, filterSpec
			' keeps the value the caller passed in.
			For Each fldStd In m_rtField.FldStdList
				If fldStd.StdName = m_stdName Then
					filterSpec = fldStd.StdFilterSpec
					strExpSpec = fldStd.ListGrpSpec
					Exit For
				End If
			Next
		Else
			filterSpec = m_rtField.StdFilterSpec
			strExpSpec = m_rtField.ListGrpSpec
		End If

		If String.IsNullOrEmpty(filterSpec) Then
			filterSpec = m_stdList.ExpSpec
			strExpSpec = m_stdList.GrpSpec
			Return True
		End If

		' The agent is initialised with the book's runtime id, user, record id, KK, flow name and
		' tables before any external filter XML is written.
		Dim agent As New cRuleAgent
		agent.Connect(m_conn.m_stateForEsCore3, "", m_conn.localDBKey)
		agent.InitForApp(m_thisBook.RtId, m_conn.m_stateForEsCore3.loginInfo.userId, m_thisBook.RcId, m_thisBook.kk, m_thisBook.wftName, rtTabs, Nothing)
		If m_extFilter.Length > 0 Then
			BuildFilterXml()
		End If

		Return True
	End Function

	''' <summary>
	''' Builds a LIST XML fragment with one fld node per list id (list_fid) that the current field's
	''' FilterOnLine attribute refers to. Each node carries value nodes whose filter text comes from
	''' the external filter, and the fragment is then written to the local database for this book.
	''' </summary>
	Private Sub BuildFilterXml()
		Dim arrFs, filterV
		Dim tmpTLNode, tmpFLNode, tmpFLFNode, valNode As Xml.XmlElement
		Dim ptr As Integer
		Dim listRoot As Xml.XmlElement = Me.m_filterDoc.CreateElement(ESCONST.g_EO_Xml_LIST)

		' The XPath is the constant prefix followed by the field id and a closing "']", so the
		' prefix must end with an open quoted attribute test; the same pattern is used for every
		' lookup below.
		Dim domain As Xml.XmlElement = CType(m_tpRoot.SelectSingleNode(ESCONST.g_EO_XmlEle_fld & Me.m_fldId & "']"), Xml.XmlElement)
		Dim isGrp As Boolean
		If domain.Attributes.GetNamedItem(ESCONST.g_EO_Xml_ELName_fList_Filter_FilterOnLine) IsNot Nothing Then
			Dim filterOnLine As String
			filterOnLine = domain.GetAttribute(ESCONST.g_EO_Xml_ELName_fList_Filter_FilterOnLine)

			If filterOnLine.Trim <> "" Then
				arrFs = Split(filterOnLine, ",")
				filterV = Split(m_extFilter, "|") '目前仅允许外部过滤定义中只有一个标准！！！

				Dim fldName As String
				Dim listElItm As Xml.XmlElement
				Dim treeParams As String

				For ptr = 0 To UBound(arrFs)
					fldName = CStr(arrFs(ptr))
					tmpTLNode = CType(m_tpRoot.SelectSingleNode(ESCONST.g_EO_XmlEle_fld & fldName & "']"), Xml.XmlElement)

					listElItm = CType(tmpTLNode.ParentNode, Xml.XmlElement)
					' The parent element's type attribute equal to 4 marks a grouped list, and
					' only then are Status and ListType set on a newly created plural node.
					isGrp = (listElItm.GetAttribute(ESCONST.g_EO_Xml_ELName_Type) = 4)

					Dim listFid As String '该参数含义：根据当前列表所在的表信息计算的定义的筛选条件
					listFid = listElItm.GetAttribute(ESCONST.g_EO_Xml_ELName_list_fid)

					' Several filter fields can share one list id; a later field reuses the node
					' made by an earlier one and appends to its first child.
					tmpFLNode = CType(listRoot.SelectSingleNode(ESCONST.g_EO_XmlEle_fld & listFid & "']"), Xml.XmlElement) '表定义的Fld节点
					If tmpFLNode Is Nothing Then
						tmpFLNode = Me.m_filterDoc.CreateElement(ESCONST.g_EO_Xml_E_fld)
						listRoot.AppendChild(tmpFLNode)
						tmpFLNode.SetAttribute(ESCONST.g_EO_XmlAtt_Name, listFid)
						tmpFLNode.SetAttribute(ESCONST.g_EO_XmlAtt_Len, 1)
						tmpFLNode.SetAttribute(ESCONST.g_EO_XmlAtt_dataType, 1)

						tmpFLFNode = Me.m_filterDoc.CreateElement(ESCONST.g_EO_XmlEle_list_plural)
						tmpFLNode.AppendChild(tmpFLFNode)
						tmpFLFNode.SetAttribute(ESCONST.g_EO_XmlAtt_list_plural_Type, 1)
						tmpFLFNode.SetAttribute(ESCONST.g_EO_XmlAtt_list_plural_ItemCount, 0)
						If isGrp Then
							tmpFLFNode.SetAttribute(ESCONST.g_EO_XmlAtt_list_plural_Status, 1)
							tmpFLFNode.SetAttribute(ESCONST.g_EO_XmlAtt_list_plural_ListType, 1)
						End If
					Else
						tmpFLFNode = CType(tmpFLNode.ChildNodes(0), Xml.XmlElement)
					End If

					If IsArray(filterV) Then
						treeParams = Rules.getTreeParams(CStr(filterV(ptr)), Me.m_arrV, Me.m_row, Me.m_col)
					Else
						treeParams = ""
					End If

					''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
					'由于没有对列表定义可以使用过滤器，所以if treeParams.IndexOf("*") >= 0就不需要考虑
					'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

					If treeParams.IndexOf(";") > 0 Then
						'说明过滤器定义得到了一组对象，原来的【节点配置】，只有一个Val节点和对应的(也只有一个)vItm信息节点
						'现在应该复制为多个
						Dim arrV() As String = System.Text.RegularExpressions.Regex.Split(treeParams, ";")
						For i As Long = 0 To arrV.Length - 1
							If i > 0 Then
								If i + 1 > tmpFLNode.ChildNodes.Count Then
									tmpFLFNode = Me.m_filterDoc.CreateElement(ESCONST.g_EO_XmlEle_list_plural)
									tmpFLNode.AppendChild(tmpFLFNode)
									tmpFLFNode.SetAttribute(ESCONST.g_EO_XmlAtt_list_plural_Type, CStr(i + 1))
								Else
									tmpFLFNode = CType(tmpFLNode.ChildNodes(i), Xml.XmlElement)
								End If
							End If

							valNode = Me.m_filterDoc.CreateElement(ESCONST.g_EO_XmlEle_list_Val_fId)
							tmpFLFNode.AppendChild(valNode)
							With valNode
								.SetAttribute(ESCONST.g_EO_XmlAtt_Id, tmpTLNode.GetAttribute(ESCONST.g_EO_XmlAtt_Id))
								' A position attribute of -1 is stored as 0; any other position is
								' copied unchanged.
								.SetAttribute(ESCONST.g_EO_XmlAtt_list_Val_pItem, CStr(IIf(tmpTLNode.GetAttribute(ESCONST.g_EO_XmlAtt_list_Val_Pos) = -1, 0, tmpTLNode.GetAttribute(ESCONST.g_EO_XmlAtt_list_Val_Pos))))
								.SetAttribute(ESCONST.g_EO_XmlAtt_list_Val_ArrayType, tmpTLNode.GetAttribute(ESCONST.g_EO_XmlAtt_list_Val_ArrayType))
								.SetAttribute(ESCONST.g_EO_XmlAtt_list_Val_filter, arrV(i))
							End With
						Next

						' The count is set on the fld node itself, while newly created plural
						' nodes keep their initial ItemCount of 0.
						tmpFLNode.SetAttribute(ESCONST.g_EO_XmlAtt_list_plural_ItemCount, arrV.Length)
					Else
						valNode = Me.m_filterDoc.CreateElement(ESCONST.g_EO_XmlEle_list_Val_fId)
						tmpFLFNode.AppendChild(valNode)
						With valNode
							.SetAttribute(ESCONST.g_EO_XmlAtt_Id, tmpTLNode.GetAttribute(ESCONST.g_EO_XmlAtt_Id))
							.SetAttribute(ESCONST.g_EO_XmlAtt_list_Val_pItem, CStr(IIf(tmpTLNode.GetAttribute(ESCONST.g_EO_XmlAtt_list_Val_Pos) = -1, 0, tmpTLNode.GetAttribute(ESCONST.g_EO_XmlAtt_list_Val_Pos))))
							.SetAttribute(ESCONST.g_EO_XmlAtt_list_Val_ArrayType, tmpTLNode.GetAttribute(ESCONST.g_EO_XmlAtt_list_Val_ArrayType))
							.SetAttribute(ESCONST.g_EO_XmlAtt_list_Val_filter, treeParams)
						End With
					End If
				Next
			End If
		End If

		' Runs even when no FilterOnLine attribute exists, in which case an empty LIST element is
		' written.
		localDB.RcXml2LocalDB(listRoot, m_thisBook.RtId, m_thisBook.kk, m_conn.localDba, m_conn.localDBKey, False, False)
	End Sub

	''' <summary>
	''' Fills one page of list rows into resultRecord and reports totals, the remark flag, hidden
	''' column indexes and, optionally, the field id of each result column. The query runs only when
	''' useServer is False or the list has ShowByFilter False; otherwise the totals stay 0 and
	''' curPageNo is clamped to 0.
	''' </summary>
	Friend Function GetListData(ByRef totalRows As Integer, ByRef curPageNo As Integer, ByRef resultRecord As Object, ByRef totalPages As Integer,
								  ByRef nRemark As Integer, Optional ByVal spec As String = "", Optional ByVal useServer As Boolean = False,
								  Optional ByRef hiddenIdx As String = "",
								  Optional ByVal strFilter As String = "", Optional ByRef fldIds As List(Of Integer) = Nothing) As Boolean
		Dim i As Integer, pageSize As Integer
		Dim rsList As CLDBCommon.IESRecordset
		Dim hiddenFlds As String
		Dim dout As Dictionary(Of String, Integer)

		totalRows = 0
		totalPages = 0

		If EnsureStdList() = False Then Return False

		If useServer = False Or (useServer = True And m_stdList.ShowByFilter = False) Then '默认情形下useServer总是为False
			'这里的逻辑是：
			'1、如果当前不使用服务器显示弹出列表的值，或者，
			'2、使用服务器显示弹出列表的值，但是标准本身已经定义了过滤条件，那么就使用服务器端显示，即客户端没有直接提供的数据

			pageSize = 20

			Dim rowTotal As Integer = 0
			Dim mergedTp As String = MergeTpXml()

			' The chosen filter spec overwrites m_stdList.ExpSpec, so it remains on the cached
			' list for later calls.
			Me.GetFilterSpec(m_rtTables, m_filterSpec) '总是需要使用服务器端生成列表的数据
			m_stdList.ExpSpec = m_filterSpec '总是使用服务器端返回的形式

			BuildFilterCond(strFilter)

			'一个二维数组，按下列顺序排列:列表数据和翻页信息
			rsList = m_stdListRepo.Execute(m_stdList, rowTotal, pageSize, curPageNo, m_filterCond, Nothing, WrapSpec(spec), "", Nothing, m_thisBook.RtId, m_thisBook.kk, m_conn.localDBKey)
			Using rsUse As CLDBCommon.IESRecordset = rsList
			' A first result column named "$" sets nRemark to 1.
			If rsList.fieldName(0) = "$" Then
				nRemark = 1
			Else
				nRemark = 0
			End If

			hiddenFlds = GetHiddenFlds()

			For i = 0 To rsList.fieldCount - 1
				' Hidden columns are matched by result column name against the FldName list from
				' GetHiddenFlds, and their zero-based indexes are appended to hiddenIdx with "*"
				' as separator.
				If pubfunc.f_itemExists(rsList.fieldName(i), hiddenFlds) = True Then
					pubfunc.f_appItemToList(CStr(i), hiddenIdx, "*", True)
				End If
			Next
			If m_stdListRepo.ErrNumber <> 0 Then
				m_err.CheckExecIsOk(m_stdListRepo, "")
				Return False
			End If

			' A zero total from the repository falls back to the recordset's own row count.
			If rowTotal = 0 Then rowTotal = rsList.rowCount
			totalRows = rowTotal
			If rsList.eof = False Then
				resultRecord = rsList.GetRows(0, 0, False)
				' Uses 20 rows per page with a minimum of 1 page; for example, 45 rows give
				' Ceiling(2.25) = 3 pages. With no rows totalPages stays 0.
				totalPages = CInt(Math.Max(1, Math.Ceiling(rowTotal / pageSize)))
			End If

			If fldIds IsNot Nothing Then
				dout = New Dictionary(Of String, Integer)
				For i = 0 To m_stdList.CountListFld - 1
					' Dictionary.Add throws if two list fields share a DispName, so display names
					' must be unique for fldIds to be filled.
					dout.Add(m_stdList.ListFld(i).DispName, m_stdList.ListFld(i).FldId)
				Next
				For i = 0 To rsList.fieldCount - 1
					If dout.ContainsKey(rsList.fieldName(i)) Then
						fldIds.Add(dout(rsList.fieldName(i)))
					End If
				Next
			End If
			End Using
		End If

		' Keeps the page number within range; with no rows any positive page becomes 0.
		If curPageNo > totalPages Then curPageNo = totalPages
		Return True
	End Function
	Private Function WrapSpec(ByVal strSpec As String) As String
		Dim specExpr As String
		specExpr = strSpec
		If String.IsNullOrEmpty(specExpr) = False Then
			' Wraps the caller's expression in parentheses, e.g. "a=1" becomes "(a=1)", unless it
			' starts or ends with the marker character tested here, in which case it is passed as
			' given.
			If Left(specExpr, 1) <> "表" AndAlso Right(specExpr, 1) <> "表" Then '直接使用传递进来的表达式作为条件生成Sql的Where部分，与spec略微不符
				specExpr = "(" & specExpr & ")"
			End If
		End If

		Return specExpr
	End Function

	''' <summary>
	''' If only one template string is set, it is returned as is. If both are set, the flow
	''' template's last top-level child is appended under the self template's root and the combined
	''' XML is returned.
	''' </summary>
	Private Function MergeTpXml() As String
		'把两个Tp对象组成一个Tp对象，然后转换为字符串形式
		Dim c As String
		If m_tpXmlFlow = "" Then
			c = m_tpXmlSelf '自己控件打开的Tp使用它
		Else
			If m_tpXmlSelf = "" Then
				c = m_tpXmlFlow '跑状态迁移处理流程时，使用它
			Else
				Dim tmpDoc As New Xml.XmlDocument
				Dim selfRoot As Xml.XmlElement, flowRoot As Xml.XmlElement
				Dim lastNode As Xml.XmlNode

				tmpDoc.LoadXml(m_tpXmlSelf)
				selfRoot = tmpDoc.DocumentElement

				tmpDoc.LoadXml(m_tpXmlFlow)
				flowRoot = tmpDoc.DocumentElement

				lastNode = flowRoot.LastChild

				selfRoot.AppendChild(lastNode)
				c = selfRoot.OuterXml

				tmpDoc = Nothing
				selfRoot = Nothing
				flowRoot = Nothing
				lastNode = Nothing
			End If
		End If
		Return c
	End Function

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
	''' <summary>
	''' Returns the FldName of every hidden list field joined by PubWeb.f_appItemToList, or "" when
	''' no list is loaded or it has no fields; an exception leaves whatever was collected so far.
	''' </summary>
	Public Function GetHiddenFlds() As String
		Dim i As Integer
		Dim s As String = ""
		Dim fld As CESType_ListFld

		Try
			If m_stdList Is Nothing Then
				s = ""
				Return s
			End If

			If m_stdList.CountListFld = 0 Then
				s = ""
				Return s
			End If

			For i = 0 To m_stdList.CountListFld - 1
				fld = m_stdList.ListFld(i)
				If fld.Hidden = True Then
					PubWeb.f_appItemToList(fld.FldName, s)
				End If
			Next
		Catch ex As Exception

		End Try

		Return s
	End Function
#End If
	'将结合了列表表达式、标准过滤和客户端临时过滤的条件公式信息转换为结构化的数据结构，准备生成sql语句
	Private Sub BuildFilterCond(ByVal strFilter As String)
		Dim arrI() As String
		Dim condItem As CESType_DataFilterCondItem
		'清除掉m_filterCond.CondList原有的信息
		Dim arrGrps() As String
		Dim item As Integer, filterFldIdx As Integer, treeFldIdx As Integer
		Dim fld As CESType_ListFld
		Dim s As String

		If String.IsNullOrEmpty(strFilter) = False Then
			If Split(strFilter, ";").Length = 1 Then
				If strFilter.Split("|"c)(0) = m_res.GetString(g_FB_NULL) Then '如果没有实际返回值，第一个值为-1:T;F

				Else
					GoTo BuildCond
				End If
			Else
				GoTo BuildCond
			End If
		End If

		m_filterCond.CondList.Clear()
		Exit Sub

BuildCond:
		arrI = Split(strFilter, ";")
		m_filterCond.CondList.Clear()
		condItem = New CESType_DataFilterCondItem
		If m_stdList.HasGrp Then
			'检查过滤条件中是否包括所选择的分组字段
			arrGrps = Split(m_grpFldIdx, ",") '待检查的分组字段Idx
			' Segment 0 is skipped, and segment item + 1 supplies the value for group field
			' arrGrps(item). For example, "x;A|1;B|2" gives the conditions group0 = 'A' and group1
			' = 'B'.
			filterFldIdx = UBound(arrI) - 1 '注意！！！分组字段的控件在过滤数值之前（在List对象中的位置）
			For item = 0 To filterFldIdx
				condItem = New CESType_DataFilterCondItem
				condItem.FName = m_stdList.ListFld(CInt(arrGrps(item))).RealName
				condItem.op = "="
				' Single quotes are doubled and the value is quoted, so each condition compares as
				' a string literal.
				condItem.v = "'" & arrI(item + 1).Split("|"c)(0).Replace("'", "''") & "'"  '注意，所有的需要过滤的字段都被扩展为'fld1', 'fld2',....
				condItem.BaseType = CType(m_stdList.ListFld(CInt(arrGrps(item))).BaseType, CESEnum_BaseType)
				m_filterCond.CondList.Add(condItem)
			Next
		Else
			If m_stdList.GrpType = ESBase.ESCONST.g_G_TreeGrp Then
				' For a tree list only the last segment counts; its first "|" piece is used when
				' TreeFldId is 0, otherwise the second piece.
				strFilter = arrI(UBound(arrI))
				s = ""
				For treeFldIdx = 0 To m_stdList.CountListFld - 1
					fld = m_stdList.ListFld(treeFldIdx)
					With fld
						If .TreeId <> 0 Then
							If .TreeFldId = 0 Then
								s = strFilter.Split("|"c)(0)
							Else
								s = strFilter.Split("|"c)(1)
							End If
							'树型字段值需要根据别名的定义处理
							CollectTreeChildren(s, strFilter.Split("|"c)(1), (.TreeFldId = 0))
							Exit For
						End If
					End With
				Next

				condItem = New CESType_DataFilterCondItem
				condItem.op = g_ef_List_TreeGrp_Like
				condItem.FName = m_stdList.TreeLinkFldName
				condItem.v = s
				condItem.BaseType = m_stdList.TreeLinkFldBaseType
				m_filterCond.CondList.Add(condItem)
			End If
		End If
	End Sub

	''' <summary>
	''' Scans m_grpData for entries whose slot 2 equals strFilterV and appends slot 1 (when byCode
	''' is True) or slot 0 to sStr. It then recurses with each match's slot 0 value, collecting
	''' descendants depth by depth. It does nothing when m_grpData has not been filled by GetGrpData
	''' or LoadTreeData.
	''' </summary>
	Private Sub CollectTreeChildren(ByRef sStr As String, ByVal strFilterV As String, ByVal byCode As Boolean)
		If m_grpData Is Nothing Then Exit Sub

		Dim children As New ArrayList
		Dim ptr As Integer

		For ptr = 0 To UBound(m_grpData, 2)
			If strFilterV = m_grpData(2, ptr) Then
				children.Add(m_grpData(0, ptr))
				If byCode = True Then
					pubfunc.f_appItemToList(CStr(m_grpData(1, ptr)), sStr)
				Else
					pubfunc.f_appItemToList(CStr(m_grpData(0, ptr)), sStr)
				End If
			End If
		Next

		For ptr = 0 To children.Count - 1
			CollectTreeChildren(sStr, CStr(children(ptr)), byCode)
		Next
	End Sub

#End Region

End Class
End Namespace
