' Loads, exports and imports the set of mobile page records for one scenario. GetByScenarioId
' clears the collection, selects Es_MbPage rows for the scenario ordered by PageOrder, and turns
' each row into an EsMbPage through GetAllFromRs_. ToXml asks each held page for its own XML and
' gathers the results under one MbPages element. FromXml walks MbPage child elements and hands
' each to a new EsMbPage, together with the scenario id and the table list. Errors from the
' database or from child pages are copied into m_err, and the method returns False.
Imports ESCore.DataBase
Imports CLDBCommon
Imports System.Xml


''' <summary>
''' [Generated]
''' 柜员手机APP模版定义
''' </summary>
Public Class EsMbPages
    Inherits Bos(Of EsMbPage)

    ''' <summary>
    ''' 未连接数据库
    ''' </summary>
    Sub New()
        MyBase.New(False, False)
    End Sub

    ''' <summary>
    ''' 未连接数据库
    ''' </summary>
    Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb, False, False)
    End Sub

    ''' <summary>
    ''' 根据记录集加载表
    ''' </summary>
    Private Sub GetAllFromRs_(ByVal rs As CLDBCommon.IESRecordset)
        Dim objTmp As EsMbPage = Nothing
        ' The recordset is read forward once, and each page receives the collection's connection
        ' state so it can run its own queries later.
        Do While Not rs.eof
            objTmp = New EsMbPage(m_oConnState, "")
            objTmp.SetPropFromRs(rs)
            Me.Add(objTmp)
            rs.MoveNext()
        Loop
    End Sub

    ''' <summary>
    ''' 获取所有表信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetByScenarioId(ScenarioId As Integer) As Boolean
        Try
            m_err.Reset()
            ' Clearing first means a failed or empty query leaves the collection empty, not
            ' holding the pages of an earlier scenario.
            Me.Clear()

            Dim rs As CLDBCommon.IESRecordset

            Dim oParams As New CLDBCommon.cESParams()
            oParams.SetInt(0, "ScenarioId", ScenarioId)
            rs = m_oDba.SelectTable("Es_MbPage", "*", oParams, "PageOrder", Nothing, Nothing)
            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString()) Then Return (False)

            ' Finding no rows is a success that leaves the collection empty, not an error.
            If rs.eof Then
                Return (True)
            End If

            Me.GetAllFromRs_(rs)
            Return (True)
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return (False)
    End Function

    ''' <summary>
    ''' 序列化
    ''' </summary>
    Public Function ToXml(ByRef xml As String) As Boolean
        Try
            ' An empty collection serializes to an empty string, not to an empty MbPages element.
            If Me.Count = 0 Then
                xml = ""
                Return True
            End If

            Dim sXml As String = ""
            Dim xmlStr As String = ""
            Dim XmlDoc As New XmlDocument()
            Dim XmlElement, XmlElementTmp, XmlRoot As XmlElement
            XmlRoot = XmlDoc.CreateElement("MbPage")
            XmlElement = XmlDoc.CreateElement("MbPages")
            For Each objTmp As EsMbPage In MyBase.List
                If Not objTmp.ToXml(xmlStr) Then
                    m_err.SetError(objTmp.ErrNumber, objTmp.ErrDescription)
                    Return False
                End If

                ' One XmlDocument is reused, so every node has the same owner and the loaded
                ' element can be appended without ImportNode. Elements already moved under MbPages
                ' stay there when the next LoadXml replaces the document content.
                XmlDoc.LoadXml(xmlStr)
                XmlElementTmp = XmlDoc.DocumentElement
                XmlElement.AppendChild(XmlElementTmp)
            Next

            XmlRoot.AppendChild(XmlElement)
            ' InnerXml of the MbPage wrapper returns only the MbPages element, holding one child
            ' element per page in collection order.
            xml = XmlRoot.InnerXml
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function

    Public Function FromXml(ByRef node As XmlElement, ByVal iScenarioId As Integer, ByVal tabs As ESRtTables) As Boolean
        Try
            If node Is Nothing Then
                Return True
            End If

            For Each node_ As XmlElement In node.ChildNodes
                ' Only children named MbPage are read, and any other element is skipped.
                If node_.Name <> "MbPage" Then Continue For

                Dim obj As New EsMbPage(m_oConnState, "")
                ' The new page is not added to this collection. The first page that fails stops
                ' the loop, and its error number and text are copied here.
                If Not obj.FromXml(node_, iScenarioId, tabs) Then
                    m_err.SetError(obj.ErrNumber, obj.ErrDescription)
                    Return (False)
                End If
            Next

            Return True
        Catch ex As Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function
End Class
