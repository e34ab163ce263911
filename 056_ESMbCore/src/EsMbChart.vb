' Stores a chart definition that belongs to a page and a table, and moves it between the database
' and XML. Save inserts a new chart once and commits, while SetPropFromRs fills the properties
' from a recordset row. ToXml writes the chart's attributes, replaces the numeric table id with
' table names looked up through EsMbRange, and embeds the chart items' XML. FromXml reverses this:
' it resolves the names back to an id on the target side, saves the chart under a fresh id and
' then imports its items under that id. Failures are reported through the inherited error holder
' and a False result.
Imports System.Xml
Imports CLDBCommon
Imports System.Runtime.InteropServices

Public Class EsMbChart
    Inherits Bo

    Property ChartId() As Integer
    Property PageId() As Integer
    Property TabId() As Integer ' reference to Es_Mb_RT_Tables.tabId
    Property ShowTitle() As Integer
    Property Title() As String
    Property Type() As String

    Property Exchange() As Integer
    Property Style() As String
    Property Ind() As Integer

    Public Sub New(ByVal connState As CESTypeConnState, _
                   Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb)
    End Sub

    ''' <summary>
    ''' An ID is allocated only while ChartId is still 0, so a caller may preset one; the parameters
    ''' are then written as one row into the chart table.
    ''' </summary>
    Private Function Add(ByVal dba As IDBAccessor) As Boolean
        If (Me.ChartId = 0) Then
            Me.ChartId = Me.DBPub.GetSysId(m_oDba, CESENUM_SYSID.SysIdMbChartId)
            If (Me.m_err.CheckExecIsOk(Me.DBPub) = False) Then
                Return False
            End If
        End If

        Dim idex As Integer = -1
        Dim p As New cESParams
        With p
            idex += 1 : .SetInt(idex, "ChartId", Me.ChartId)
            idex += 1 : .SetInt(idex, "PageId", Me.PageId)
            idex += 1 : .SetInt(idex, "ShowTitle", Me.ShowTitle)
            idex += 1 : .SetText(idex, "Title", Me.Title)
            idex += 1 : .SetInt(idex, "TabId", Me.TabId)
            idex += 1 : .SetText(idex, "Type", Me.Type)

            idex += 1 : .SetInt(idex, "Exchange", Me.Exchange)
            idex += 1 : .SetText(idex, "Style", Me.Style)
            idex += 1 : .SetInt(idex, "Ind", Me.Ind)
        End With
        If (dba.InsertTable("Es_MbChart", p) = False) Then
            m_err.CheckExecIsOk(dba, ToString())
            Return False
        End If
        Return True
    End Function

    Public Function Save() As Boolean
        Try
            m_err.Reset()
            ' Only a chart not yet in the database is written; an existing one returns True at
            ' once, with no update and no commit.
            If (m_bExistsDb = False) Then
                If (Add(m_oDba) = False) Then
                    Return False
                End If
            Else
                Return True
            End If

            ' The insert is made permanent by committing on the shared accessor, and a failed
            ' commit records that accessor's error.
            If (m_oDba.CommitTrans() = False) Then
                m_err.CheckExecIsOk(m_oDba, ToString())
                Return False
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(ESCESystemErrors.ES_MBNOTANY, ex.Message)
        End Try

        Return False
    End Function

    Public Sub SetPropFromRs(ByVal rs As IESRecordset)
        Me.ChartId = rs.fieldsInt("ChartId")
        Me.PageId = rs.fieldsInt("PageId")
        Me.TabId = rs.fieldsInt("TabId")
        Me.ShowTitle = rs.fieldsInt("ShowTitle")
        Me.Title = rs.fieldsText("Title")
        Me.Type = rs.fieldsText("Type")

        Me.Exchange = rs.fieldsInt("Exchange")
        Me.Style = rs.fieldsText("Style")
        Me.Ind = rs.fieldsInt("Ind")
    End Sub

    Public Function ToXml(ByRef xml As String) As Boolean
        Try
            '
            ' Export A EsMbChart To Xml
            '
            Dim dom As New XmlDocument
            Dim tabId As Integer
            tabId = 0
            Dim dtName As String
            Dim rtName As String
            rtName = ""
            dtName = ""
            tabId = Me.TabId

            ' RtName, DtName
            Dim rng As New EsMbRange(m_oConnState)
            ' Table names are exported rather than the id, so the XML stays meaningful in a
            ' database where the same table has a different id.
            If (rng.GeDtNameByRttId(tabId, dtName, rtName) = False) Then
                Return False
            End If
            ' Me
            Dim node As XmlElement
            node = dom.CreateElement("MbChart")
            With node
                .SetAttribute("ShowTitle", Me.ShowTitle)
                .SetAttribute("Title", Me.Title)
                .SetAttribute("Type", Me.Type)
                .SetAttribute("Ind", Me.Ind)
                .SetAttribute("Style", Me.Style)
                .SetAttribute("Exchange", Me.Exchange)

                .SetAttribute("RtName", rtName)
                .SetAttribute("DtName", dtName)
            End With
            ' childs
            Dim eles As EsMbChartItems
            eles = New EsMbChartItems(m_oConnState)
            Dim sXml As String
            sXml = ""
            If (eles.GetByChartId(Me.ChartId) = False) Then
                Me.m_err.SetError(eles.errNumber, eles.errDescription)
                Return False
            End If
            If (eles.ToXml(sXml) = False) Then
                Me.m_err.SetError(eles.errNumber, eles.errDescription)
                Return False
            End If
            ' The items' XML is placed inside the MbChart element, so the output is one element
            ' with the items as its children.
            node.InnerXml = sXml
            ' save in xml
            xml = node.OuterXml()

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function

    Public Function FromXml(ByRef node As XmlElement, ByVal iPageId As Integer, ByVal tabs As ESRtTables) As Boolean
        Try
            If (node Is Nothing) Then
                ' A missing element counts as success, with nothing imported.
                Return True
            End If
            Dim tabId As Integer
            tabId = 0
            Dim dtName As String
            Dim rtName As String
            rtName = ""
            dtName = ""
            rtName = node.GetAttribute("RtName")
            dtName = node.GetAttribute("DtName")
            Dim rng As New EsMbRange(m_oConnState)
            If (rng.GeRttIdByDtName(rtName, dtName, tabId) = False) Then
                Return False
            End If

            ' Setting ChartId to 0 makes Add allocate a new id, so an import never reuses the id
            ' from the source database.
            Me.ChartId = 0
            Me.PageId = iPageId
            ' ShowTitle and Ind are converted implicitly from attribute text; a missing or
            ' non-numeric value raises a conversion error, which the Catch reports as a False
            ' result.
            Me.ShowTitle = node.GetAttribute("ShowTitle")
            Me.Title = node.GetAttribute("Title")
            Me.TabId = tabId
            Me.Type = node.GetAttribute("Type")
            Me.Style = node.GetAttribute("Style")
            Me.Ind = node.GetAttribute("Ind")
            ' Exchange is optional in the XML; when it is absent or non-numeric, the property
            ' keeps its current value, which is 0 on a new instance.
            If node.HasAttribute("Exchange") AndAlso IsNumeric(node.GetAttribute("Exchange")) Then
                Me.Exchange = CInt(node.GetAttribute("Exchange"))
            End If

            ' save me
            If (Me.Save() = False) Then
                Return False
            End If

            Dim eles As EsMbChartItems = New EsMbChartItems(m_oConnState)
            Dim node2 As XmlElement
            node2 = node.SelectSingleNode("MbChartItems")
            If (eles.FromXml(node2, Me.ChartId) = False) Then
                Me.m_err.SetError(eles.errNumber, eles.errDescription)
                Return False
            End If

            ' next objects should add in other places

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function
End Class
