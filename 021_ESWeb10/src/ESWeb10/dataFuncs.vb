' Data carriers that each turn themselves into a Hashtable through IClassSendToMb.ToJson, ready
' for JSON output to the client. Lists and trees call ToJson on their nested items, so every
' object placed in nodes or items must implement IClassSendToMb. Optional values are left out of
' the table, not written as null.
Imports ESWeb10

Namespace ESWeb10
	Public Class DataMbFuncs
		Implements IClassSendToMb

		Property MbFuncs As ESMbCore.EsMbFuncs


		Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
			Dim hr As New Hashtable
			Dim arr As New ArrayList
			Dim ht As Hashtable
			Dim f As ESMbCore.EsMbFunc
			' MbFuncs must already be set. With no functions, an empty table is returned and the
			' "funcs" key is absent.
			If MbFuncs.Count = 0 Then Return hr

			For Each f In MbFuncs.List
				ht = New Hashtable
				With ht
					.Add("funcId", f.funcId)
					.Add("funcName", f.funcName)
					.Add("opTypeVal", f.opTypeVal)
					.Add("version", f.version)
					.Add("linkId", f.linkId)
				End With
				arr.Add(ht)
			Next

			hr.Add("funcs", arr)

			Return hr
		End Function
	End Class

	Public Class DataTreeToMb
		Implements IClassSendToMb
		Public retType As Integer
		Public splitChar As String
		Public mia As Boolean   '可多项检索，加“模糊检索”、有不重复个数等统计信息
		Public multiSel As Boolean '多项选择
		Public leafOnly As Boolean '仅可选择树节点
		Public nodes As New ArrayList

		''' <summary>
		''' The flags are always written, but "nodes" appears only when at least one node exists.
		''' </summary>
		Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
			Dim hr As New Hashtable
			hr.Add("mia", mia)
			hr.Add("multiSel", multiSel)
			hr.Add("leafOnly", leafOnly)

			hr.Add("retType", retType)
			hr.Add("splitChar", splitChar)

			If nodes.Count > 0 Then
				Dim arr As New ArrayList
				Dim ooItem As IClassSendToMb
				For Each ooItem In nodes
					arr.Add(ooItem.ToJson)
				Next
				hr.Add("nodes", arr)
			End If
			Return hr
		End Function

		''' <summary>
		''' One tree node. fk links it to its parent's k value.
		''' </summary>
		Public Class DataNodeOfTree
			Implements IClassSendToMb
			Public k As String	'键值
			Public v As String	'键值标题
			Public fk As String	'上级键值

			Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
				Dim hr As New Hashtable
				hr.Add("k", k)
				hr.Add("v", v)
				hr.Add("fk", fk)
				Return hr
			End Function
		End Class
	End Class


	Public Class DataListToMb
		Implements IClassSendToMb

		Public mia As Boolean   '可多项检索，加“模糊检索”、有不重复个数等统计信息
		Public items As New ArrayList
		Public fillInfo As ArrayList
		Public page As Integer
		Public totalPage As Integer
		Public rowCount As Integer
		Public treeNodes As New DataTreeToMb
		Public fIds As New Generic.List(Of Integer)

		''' <summary>
		''' Unlike "nodes" in DataTreeToMb, "items" is always present, possibly as an empty array.
		''' fillInfo is added only when it has been set, and treeNodes is always serialized. fIds is
		''' not included in the output.
		''' </summary>
		Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
			Dim hr As New Hashtable
			Dim arrJson As ArrayList
			hr.Add("mia", mia)
			hr.Add("page", page)
			hr.Add("totalPage", totalPage)
			hr.Add("rowCount", rowCount)

			arrJson = New ArrayList
			If items.Count > 0 Then
				For Each ooItem As IClassSendToMb In items
					arrJson.Add(ooItem.ToJson)
				Next
			End If
			hr.Add("items", arrJson)
			If Not Me.fillInfo Is Nothing Then
				hr.Add("fillInfo", fillInfo)
			End If

			hr.Add("treeNodes", treeNodes.ToJson)
			Return hr
		End Function

		Public Class DataItemOfList
			Implements IClassSendToMb
			Public index As String
			Public v As New ArrayList
			Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
				Dim hr As New Hashtable
				hr.Add("index", index)
				hr.Add("v", v)
				Return hr
			End Function
		End Class
	End Class

	Public Class DataGetLocationToMb
		Implements IClassSendToMb
		Public okDesc As String
		Public sRealLon As String
		Public sRealLat As String
		Public sLongitude As String
		Public sLatitude As String
		Public sName As String

		''' <summary>
		''' A field that is Nothing is left out. okDesc is also left out when it is empty, while the
		''' other fields are kept even when empty.
		''' </summary>
		Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
			Dim hr As New Hashtable
			If Not String.IsNullOrEmpty(Me.okDesc) Then
				hr.Add("okDesc", Me.okDesc)
			End If

			If Not Me.sRealLon Is Nothing Then hr.Add("sRealLon", Me.sRealLon)
			If Not Me.sRealLat Is Nothing Then hr.Add("sRealLat", Me.sRealLat)

			If Not Me.sLongitude Is Nothing Then hr.Add("sLongitude", Me.sLongitude)
			If Not Me.sLatitude Is Nothing Then hr.Add("sLatitude", Me.sLatitude)
			If Not Me.sName Is Nothing Then hr.Add("sName", Me.sName)

			Return hr
		End Function
	End Class
End Namespace
