' Maps one Es_MbPage row of a scenario and carries its ranges and charts to and from XML. Init
' sets m_bExistsDb from the page id, and Save relies on it: a page already marked as existing is
' left alone. A new page gets an id from GetSysId when it has none, is inserted and committed, and
' is then marked as existing. Export writes the page attributes followed by the XML of the page's
' EsMbRanges and EsMbCharts. Import saves the page first so its new id can be handed to the ranges
' and charts it contains.
Option Explicit On

Imports ESCore
Imports CLDBCommon


Public Class EsMbPage
    Inherits ESDm.Bo


    ''' <summary>
    ''' Zero means not yet assigned, and Add then replaces it with a system id.
    ''' </summary>
    Private m_iPageId As Integer = 0 'PK
    Private m_iScenarioId As Integer = 0
    Private m_sPageTitle As String = ""
    Private m_iPageOrder As Integer = 0


    Sub New(ByVal connState As CESTypeConnState, Optional otherDb As String = "")
        MyBase.New(connState, otherDb)
    End Sub

    ''' <summary>
    ''' Passes no connection state to the base class and only runs Init, which sets the fields and
    ''' the existence flag.
    ''' </summary>
    Sub New(Optional ByVal PageId As Integer = 0, Optional ByVal ScenarioId As Integer = 0,
            Optional ByVal PageTitle As String = "", Optional ByVal PageOrder As Integer = 0)
        Init(PageId, ScenarioId, PageTitle, PageOrder)
    End Sub

    Public Sub Init(Optional ByVal PageId As Integer = 0, Optional ByVal ScenarioId As Integer = 0,
            Optional ByVal PageTitle As String = "", Optional ByVal PageOrder As Integer = 0)

        m_iPageId = PageId
        m_iScenarioId = ScenarioId
        m_sPageTitle = PageTitle
        m_iPageOrder = PageOrder

        ' Any non-zero id counts as already stored. For example, Init(12) makes Save return True
        ' without touching the database, while Init() leaves the page to be inserted.
        m_bExistsDb = (PageId <> 0)
    End Sub


    Public Property PageId() As Integer
        Get
            Return m_iPageId
        End Get
        Set(ByVal Value As Integer)
            m_iPageId = value
        End Set
    End Property


    Public Property ScenarioId() As Integer
        Get
            Return m_iScenarioId
        End Get
        Set(ByVal Value As Integer)
            m_iScenarioId = value
        End Set
    End Property


    Public Property PageTitle() As String
        Get
            Return m_sPageTitle
        End Get
        Set(ByVal Value As String)
            m_sPageTitle = value
        End Set
    End Property


    Public Property PageOrder() As Integer
        Get
            Return m_iPageOrder
        End Get
        Set(ByVal Value As Integer)
            m_iPageOrder = value
        End Set
    End Property


    ''' <summary>
    ''' When PageId is 0, one new id is drawn with GetSysId on m_oDba before the insert, so the
    ''' object keeps that id even if the insert then fails. Parameters are indexed 0 to 3, since i
    ''' starts at -1.
    ''' </summary>
    Private Function Add(ByVal dba As IDBAccessor) As Boolean
        'renvoie false ou lêve une erreur

        If Me.m_iPageId = 0 Then
            m_iPageId = DBPub.GetSysId(m_oDba, CESENUM_SYSID.SysIdMbPageId, 1)

            If Not m_err.CheckExecIsOk(Me.DBPub, "") Then
                Return False
            End If
        End If

        Dim i As Integer = -1
        Dim oParam As New cESParams

        With oParam
            i += 1 : .SetInt(i, "PageId", Me.m_iPageId)
            i += 1 : .SetInt(i, "ScenarioId", Me.m_iScenarioId)
            i += 1 : .SetText(i, "PageTitle", Me.m_sPageTitle)
            i += 1 : .SetInt(i, "PageOrder", Me.m_iPageOrder)
        End With

        If Not dba.InsertTable("Es_MbPage", oParam) Then
            m_err.CheckExecIsOk(dba, Me.ToString())
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True at once for a page already marked as existing, so changed fields are not
    ''' written back. For a new page it inserts, commits, and only then sets m_bExistsDb, so a
    ''' failed commit leaves the page marked as new. Unexpected exceptions are reported as 20900
    ''' rather than -1.
    ''' </summary>
    Public Function Save() As Boolean
        'insert si new et ne fait rien si objet existe
        'renvoie False si erreur

        Try
            Me.m_err.Reset()

            If Not Me.m_bExistsDb Then
                If Not Me.Add(m_oDba) Then Return False
            Else
                Return True
            End If

            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba, ToString())
                Return False
            End If

            Me.m_bExistsDb = True

            Return True
        Catch ex2 As System.Runtime.InteropServices.COMException
            Me.m_err.SetError(ex2)
        Catch ex As Exception
            m_err.SetError(20900, ex.Message)
        End Try

        Return False
    End Function


    Public Sub SetPropFromRs(ByVal rs As IESRecordset)

        'renvoie l'objet complété

        Init(rs.fieldsInt("PageId"), rs.fieldsInt("ScenarioId"), rs.fieldsText("PageTitle"), rs.fieldsInt("PageOrder"))

    End Sub

    ''' <summary>
    ''' PageId and ScenarioId are not exported. The page id is used only to select the ranges and
    ''' charts, whose XML follows the two attributes.
    ''' </summary>
    Public Function ToXml(ByRef xml As String) As Boolean

        Try
            Dim parentElement As System.Xml.XmlElement
            Dim oXmlDoc As System.Xml.XmlDocument
            Dim xmlOnj, listItemsStr As String

            oXmlDoc = New System.Xml.XmlDocument()

            parentElement = oXmlDoc.CreateElement("MbPage")

            With parentElement
                .SetAttribute("PageTitle", Me.PageTitle)
                .SetAttribute("PageOrder", Me.PageOrder)
            End With

            Dim oMbRanges As New EsMbRanges(m_oConnState)
            listItemsStr = ""

            If Not oMbRanges.GetByPageId(Me.PageId) Then
                m_err.SetError(oMbRanges.ErrNumber, oMbRanges.ErrDescription)
                Return False
            End If

            If Not oMbRanges.ToXml(listItemsStr) Then
                m_err.SetError(oMbRanges.ErrNumber, oMbRanges.ErrDescription)
                Return False
            End If

            ' Setting InnerXml replaces the children with the ranges XML. The charts XML is then
            ' appended by reassigning InnerXml with the old content plus the new, so ranges always
            ' come before charts.
            parentElement.InnerXml = listItemsStr
            Dim oMbCharts As New EsMbCharts(m_oConnState)
            xmlOnj = ""

            If Not oMbCharts.GetByPageId(Me.PageId) Then
                m_err.SetError(oMbCharts.ErrNumber, oMbCharts.ErrDescription)
                Return False
            End If

            If Not oMbCharts.ToXml(xmlOnj) Then
                m_err.SetError(oMbCharts.ErrNumber, oMbCharts.ErrDescription)
                Return False
            End If

            parentElement.InnerXml += xmlOnj
            xml = parentElement.OuterXml

            Return True
        Catch ex2 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex2)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message, "")
        End Try

        Return False
    End Function

    Public Function FromXml(ByRef node As System.Xml.XmlElement, ByVal iScenarioId As Integer, tabs As ESRtTables) As Boolean

        Try
            If node Is Nothing Then Return True

            ' Forcing PageId to 0 makes Add draw a fresh id whenever Save inserts, so an imported
            ' page does not keep an id from elsewhere.
            Me.m_iPageId = 0
            Me.m_iScenarioId = iScenarioId

            Me.m_sPageTitle = node.GetAttribute("PageTitle")
            ' A missing PageOrder gives an empty string, which CInt rejects, ending in error -1
            ' before the page is saved.
            Me.m_iPageOrder = CInt(node.GetAttribute("PageOrder"))

            ' The page must be saved before its children, because ranges and charts are imported
            ' with m_iPageId, which Add assigns.
            If Not Save() Then
                Return False
            End If

            Dim oMbRanges As New EsMbRanges(m_oConnState)
            Dim ranges As System.Xml.XmlElement

            ' SelectSingleNode returns Nothing when the child is absent, and that Nothing is
            ' passed on unchanged.
            ranges = CType(node.SelectSingleNode("MbRanges"), System.Xml.XmlElement)

            If Not oMbRanges.FromXml(ranges, m_iPageId, tabs) Then
                m_err.SetError(oMbRanges.ErrNumber, oMbRanges.ErrDescription)
                Return False
            End If

            Dim oMbCharts As New EsMbCharts(m_oConnState)
            Dim charts As System.Xml.XmlElement

            charts = CType(node.SelectSingleNode("MbCharts"), System.Xml.XmlElement)

            If Not oMbCharts.FromXml(charts, m_iPageId, tabs) Then
                m_err.SetError(oMbCharts.ErrNumber, oMbCharts.ErrDescription)
                Return False
            End If

            Return True
        Catch ex2 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex2)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function


End Class
