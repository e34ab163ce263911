' Persists and transfers chart items, each linking a chart id to an rtf id with a title and a
' type. A single EsMbChartItem loads from a recordset row, inserts itself with a newly allocated
' id and commits, and converts to and from an XML element that carries the rtf's full name instead
' of its numeric id. EsMbChartItems loads all items of one chart, joins their XML under an
' MbChartItems element, and on import creates and saves one item per MbChartItem child. Every
' public method reports failure by returning False with the details in m_err, so callers read the
' error from the object that failed and pass it up.
Imports System.Xml
Imports ESSaveToStr
Imports ESGroupPara
Public Class EsMbChartItem
	Inherits Bo
	Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
		MyBase.New(connState, otherDb)
	End Sub
	Private _ItemId As Integer
	Public Property ItemId() As Integer
		Get
			Return _ItemId
		End Get
		Set(ByVal value As Integer)
			_ItemId = value
		End Set
	End Property
	Private _ChartId As Integer
	Public Property ChartId() As Integer
		Get
			Return _ChartId
		End Get
		Set(ByVal value As Integer)
			_ChartId = value
		End Set
	End Property
	Private _RtfId As Integer
	Public Property RtfId() As Integer
		Get
			Return _RtfId
		End Get
		Set(ByVal value As Integer)
			_RtfId = value
		End Set
	End Property
	Private _Title As String
	Public Property Title() As String
		Get
			Return _Title
		End Get
		Set(ByVal value As String)
			_Title = value
		End Set
	End Property
	Private _Type As String
	Public Property Type() As String
		Get
			Return _Type
		End Get
		Set(ByVal value As String)
			_Type = value
		End Set
	End Property

	''' <summary>
	''' Inserts one row into ES_MbChartItem through the given accessor. An ItemId of 0 means no id
	''' yet, so one id is drawn from the SysIdMbChartItemId sequence first; a nonzero ItemId is
	''' written unchanged. It does not commit.
	''' </summary>
	Private Function Add(ByVal dba As CLDBCommon.IDBAccessor) As Boolean
		If ItemId = 0 Then
			ItemId = DBPub.GetSysId(m_oDba, CESENUM_SYSID.SysIdMbChartItemId, 1) '获取Id
			If Not m_err.CheckExecIsOk(DBPub, "") Then Return False
		End If
		' i starts at -1 and is incremented before each use, so the parameters take indexes 0 to 4
		' in column order.
		Dim i As Integer = -1 : Dim args As New CLDBCommon.cESParams()
		With args
			i += 1 : .SetInt(i, "ItemId", ItemId, False, Nothing)
			i += 1 : .SetInt(i, "ChartId", ChartId, False, Nothing)
			i += 1 : .SetInt(i, "RtfId", RtfId, False, Nothing)
			i += 1 : .SetText(i, "Title", Title, False, False, Nothing)
			i += 1 : .SetText(i, "Type", Type, False, False, Nothing)
		End With
		Dim lngRet As Nullable(Of Integer)
		' On failure the accessor's error is copied into m_err so the caller can see why the
		' insert failed.
		If Not dba.InsertTable("ES_MbChartItem", args, Nothing, Nothing, lngRet) Then
			m_err.CheckExecIsOk(dba, Me.ToString())
			Return False
		Else
			Return True
		End If
	End Function
	''' <summary>
	''' Fills the properties from the current row without moving the recordset; the collection's
	''' loader advances it.
	''' </summary>
	Public Sub SetPropFromRs(ByVal rs As CLDBCommon.IESRecordset)
		Me.ItemId = rs.fieldsInt("ItemId", 0)
		Me.ChartId = rs.fieldsInt("ChartId", 0)
		Me.RtfId = rs.fieldsInt("RtfId", 0)
		Me.Title = rs.fieldsText("Title", "")
		Me.Type = rs.fieldsText("Type", "")
	End Sub


	''' <summary>
	''' Resets the error, inserts only when m_bExistsDb is False, and then commits on m_oDba; when
	''' m_bExistsDb is True it returns True without touching the database. Other exceptions are
	''' recorded with code 20900.
	''' </summary>
	Public Function Save() As Boolean
		Try
			m_err.Reset()
			If Not m_bExistsDb Then
				If Not Add(m_oDba) Then Return False
			Else
				Return True
			End If
			If Not m_oDba.CommitTrans() Then
				m_err.CheckExecIsOk(m_oDba, Me.ToString())
				Return False
			End If
			Return True
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
			m_err.SetError(20900, ex.Message, "")
		End Try
		Return False
	End Function

	''' <summary>
	''' Builds a standalone MbChartItem element whose FullName comes from resolving RtfId through
	''' EsMbListItem, so the output names the rtf rather than giving its number, e.g.
	''' &lt;MbChartItem FullName="..." Title="..." Type="..."/&gt;. Only the element's markup is
	''' returned. If resolution fails, the helper's error number and text are copied.
	''' </summary>
	Public Function ToXml(ByRef xml As String) As Boolean
		Try
			Dim doc As New XmlDocument
			Dim rtfFullName As String = ""
			Dim oCore As New EsMbListItem(m_oConnState, "")
			If Not oCore.GeRtfsFullName(RtfId, rtfFullName, Nothing) Then
				m_err.SetError(oCore.ErrNumber, oCore.ErrDescription, "")
				Return False
			End If
			Dim nd As XmlElement = doc.CreateElement("MbChartItem")
			With nd
				.SetAttribute("FullName", rtfFullName)
				.SetAttribute("Title", Title)
				.SetAttribute("Type", Type)
			End With : xml = nd.OuterXml
			Return True
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
			m_err.SetError(-1, ex.Message, "")
		End Try
		Return False
	End Function

    ''' <summary>
    ''' Imports one element in the form ToXml produces: it looks up the rtf id by the FullName
    ''' attribute, assigns the given chart id, and saves a new row. A Nothing node counts as success
    ''' and saves nothing.
    ''' </summary>
    Public Function FromXml(ByRef node As XmlElement, iChartId As Integer) As Boolean
		Try
			If node Is Nothing Then Return True
			Dim core As New EsMbListItem(m_oConnState, "")
			Dim rtfIdFound As Integer = 0, rtIdFound As Integer = 0
			Dim s As String = ""
			s = node.GetAttribute("FullName")
			If Not core.getRtfIdByFullName(s, rtfIdFound, rtIdFound) Then
				m_err.SetError(core.ErrNumber, core.ErrDescription, "") : Return False
			End If
			' Zeroing ItemId makes Add allocate a fresh id instead of reusing one from the source.
			Me.ItemId = 0
			Me.ChartId = iChartId
			Me.RtfId = rtfIdFound
			Me.Title = node.GetAttribute("Title")
			Me.Type = node.GetAttribute("Type")
			If Not Save() Then Return False
			Return True
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
			m_err.SetError(-1, ex.Message, "")
		End Try
		Return False
	End Function
End Class

Public Class EsMbChartItems
	Inherits Bos(Of EsMbChartItem)
    Public Sub New()
        MyBase.New(False, False)
    End Sub
    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb, False, False)
    End Sub

	''' <summary>
	''' Replaces the collection's contents with every ES_MbChartItem row whose ChartId matches.
	''' Clearing first keeps repeated calls from piling up items, and no rows gives an empty
	''' collection and True.
	''' </summary>
	Public Function GetByChartId(ByVal ChartId As Integer) As Boolean
		Try
			m_err.Reset() : Me.Clear()
			Dim args As New CLDBCommon.cESParams() : Dim rs As CLDBCommon.IESRecordset
			With args : .SetInt(0, "ChartId", ChartId, False, Nothing) : End With
			rs = m_oDba.SelectTable("ES_MbChartItem", "*", args, Nothing, Nothing, Nothing)
			' The accessor's status is checked before rs is used, because a failed select is
			' reported there.
			If Not m_err.CheckExecIsOk(m_oDba, Me.ToString()) Then Return False
			If rs.eof Then Return True
			GetAllFromRs_(rs) : Return True
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
			m_err.SetError(-1, ex.Message, "")
		End Try : Return False
	End Function
	''' <summary>
	''' Creates one item per remaining row, sharing this collection's connection state, and leaves
	''' rs at end of file.
	''' </summary>
	Private Sub GetAllFromRs_(ByVal rs As CLDBCommon.IESRecordset)
		Dim item As EsMbChartItem = Nothing
		Do While Not rs.eof
			item = New EsMbChartItem(m_oConnState)
			item.SetPropFromRs(rs) : Me.Add(item)
			rs.MoveNext()
		Loop
	End Sub
	''' <summary>
	''' With items present, returns an MbChartItems element that holds each item's XML in list
	''' order, e.g. two items give &lt;MbChartItems&gt;&lt;MbChartItem .../&gt;&lt;MbChartItem
	''' .../&gt;&lt;/MbChartItems&gt;. An empty collection gives an empty string. The first item
	''' that fails to serialize stops the whole call.
	''' </summary>
	Public Function ToXml(ByRef xml As String) As Boolean
		Try
			If Me.Count = 0 Then xml = "" : Return True
			Dim strXml As String = "" : Dim itemXml As String = ""
			Dim doc As New XmlDocument
			Dim node As XmlElement = doc.CreateElement("MbChartItem")
			Dim nodes As XmlElement = doc.CreateElement("MbChartItems")
			For Each item As EsMbChartItem In Me.List
				If Not item.ToXml(itemXml) Then
					m_err.SetError(item.ErrNumber, item.ErrDescription, "") : Return False
				Else
					' LoadXml replaces the document's content on each pass, but the parsed root
					' still belongs to doc, the same owner as nodes, so it can be appended
					' directly and is moved out of the document.
					doc.LoadXml(itemXml) : Dim nodeItem = doc.DocumentElement : nodes.AppendChild(nodeItem)
				End If
			Next : node.AppendChild(nodes) : xml = node.InnerXml
			Return True
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
			m_err.SetError(-1, ex.Message, "")
		End Try : Return False
	End Function

	''' <summary>
	''' Saves one new item for each child named MbChartItem, with iPageId becoming each item's
	''' ChartId, and skips other children. It stops at the first failure and does not remove items
	''' saved before it.
	''' </summary>
	Public Function FromXml(ByRef node As XmlElement, iPageId As Integer) As Boolean
		Try
			If node Is Nothing Then Return True
			For Each el As XmlElement In node.ChildNodes
				If el.Name = "MbChartItem" Then
					Dim item As New EsMbChartItem(m_oConnState)
					If Not item.FromXml(el, iPageId) Then
                        m_err.SetError(item.ErrNumber, item.ErrDescription, "")
                        Return False
                    End If
				End If
            Next
            Return True
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
			m_err.SetError(-1, ex.Message, "")
		End Try : Return False
	End Function
End Class
