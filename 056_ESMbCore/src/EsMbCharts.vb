' Loads and transfers the charts of one page. GetByPageId fills the collection with one EsMbChart
' per Es_MbChart row of that page. ToXml wraps each chart's own XML in an MbCharts element, and
' FromXml hands every MbChart child to a new EsMbChart together with the page id and the tables
' passed in. Errors stop the loop and are copied from the failing chart into m_err.
Imports System.Xml

Public Class EsMbCharts
	Inherits Bos(Of EsMbChart)
    Sub New()
        MyBase.New(False, False)
    End Sub
    Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb, False, False)
    End Sub

	''' <summary>
	''' Clears first, so the collection holds only this page's charts; an empty result still counts
	''' as success.
	''' </summary>
	Public Function GetByPageId(ByVal PageId As Integer) As Boolean
		Try
			m_err.Reset() : Me.Clear()
			Dim args As New CLDBCommon.cESParams() : Dim rs As CLDBCommon.IESRecordset
			With args : .SetInt(0, "PageId", PageId, False, Nothing) : End With
			rs = m_oDba.SelectTable("Es_MbChart", "*", args, Nothing, Nothing, Nothing)
			If Not m_err.CheckExecIsOk(m_oDba, Me.ToString()) Then Return False
			If rs.eof Then Return True
			GetAllFromRs_(rs) : Return True
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
			m_err.SetError(-1, ex.Message, "")
		End Try : Return False
	End Function
	Private Sub GetAllFromRs_(ByVal rs As CLDBCommon.IESRecordset)
		Dim oChart As EsMbChart = Nothing
		Do While Not rs.eof
			oChart = New EsMbChart(m_oConnState, "")
			oChart.SetPropFromRs(rs) : Me.Add(oChart)
			rs.MoveNext()
		Loop
	End Sub
	''' <summary>
	''' Works the same way as EsMbChartItems.ToXml. An empty collection gives an empty string;
	''' otherwise the text is an MbCharts element with one child per chart in list order, taken
	''' through InnerXml of a temporary MbChart wrapper.
	''' </summary>
	Public Function ToXml(ByRef xml As String) As Boolean
		Try
			If Me.Count = 0 Then xml = "" : Return True
			Dim strXml As String = "" : Dim itemXml As String = ""
			Dim doc As New XmlDocument
			Dim node As XmlElement = doc.CreateElement("MbChart")
			Dim nodes As XmlElement = doc.CreateElement("MbCharts")
			For Each item As EsMbChart In Me.List
				If Not item.ToXml(itemXml) Then
					m_err.SetError(item.ErrNumber, item.ErrDescription, "") : Return False
				Else
					' The reparsed root has doc as its owner, like nodes, so AppendChild accepts
					' it without importing.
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
	''' tabs is passed unchanged to every chart's FromXml. Children not named MbChart are ignored,
	''' and charts handled before a failure are not undone here.
	''' </summary>
	Public Function FromXml(ByRef node As XmlElement, iPageId As Integer, tabs As ESRtTables) As Boolean
		Try
			If node Is Nothing Then Return True
			For Each el As XmlElement In node.ChildNodes
				If el.Name = "MbChart" Then
					Dim oChart As New EsMbChart(m_oConnState, "")
					If Not oChart.FromXml(el, iPageId, tabs) Then m_err.SetError(oChart.ErrNumber, oChart.ErrDescription, "") : Return False
				End If
			Next : Return True
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
			m_err.SetError(-1, ex.Message, "")
		End Try : Return False
	End Function
End Class
