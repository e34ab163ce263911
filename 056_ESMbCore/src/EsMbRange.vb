' Represents one range of a mobile page stored in Es_MbRange and moves it between the database and
' XML. Init sets all fields and treats the object as already stored when RangeId is nonzero, and
' SetPropFromRs fills it from a recordset. ToXml writes the range as an MbRange element, replacing
' TabId with the RtName and DtName found in ES_v_RTTS, and nests the range items plus the linked
' list when ListId is set. FromXml reverses this: it maps the names back to an id, imports the
' list to learn its ListId, saves the range as a new row to get a RangeId, and then imports the
' items under that id.
Imports ESCore.DataBase
Imports CLDBCommon
Imports System.Xml

Public Class EsMbRange
    Inherits Bo

#Region "Properties"
    ''' <summary>
    ''' This constructor connects to the database with the given state, while the other constructor
    ''' only sets field values.
    ''' </summary>
    Sub New(connState As CESTypeConnState, Optional otherDb As String = "")
        MyBase.New(connState, otherDb)
    End Sub

    Sub New(Optional RangeId As Integer = 0, Optional PageId As Integer = 0, Optional RangeShowTitle As Integer = 0, _
                Optional RangeTitle As String = "", Optional TabId As Integer = 0, Optional ShowType As Integer = 0, _
                Optional ListId As Integer = 0, Optional RangeOrder As Integer = 0)
        ' Values pass through Init, which also derives m_bExistsDb from RangeId. AutoExpend and
        ' TitleStyle keep their defaults of 0 and "".
        Init(RangeId, PageId, RangeShowTitle, _
                                   RangeTitle, TabId, ShowType, _
                                   ListId, RangeOrder)
    End Sub

    Sub Init(Optional RangeId As Integer = 0, Optional PageId As Integer = 0, Optional RangeShowTitle As Integer = 0, _
                    Optional RangeTitle As String = "", Optional TabId As Integer = 0, Optional ShowType As Integer = 0, _
                    Optional ListId As Integer = 0, Optional RangeOrder As Integer = 0, _
                    Optional AutoExpend As Integer = 0, Optional TitleStyle As String = "")
        m_iRangeId = RangeId
        m_iPageId = PageId
        m_iRangeShowTitle = RangeShowTitle
        m_sRangeTitle = RangeTitle
        m_iTabId = TabId
        m_iShowType = ShowType
        m_iListId = ListId
        m_iRangeOrder = RangeOrder
        m_iAutoExpend = AutoExpend
        m_sTitleStyle = TitleStyle

        ' A nonzero RangeId is taken to mean the row already exists, which makes Save skip the
        ' insert. For example, after Init(5) a call to Save writes nothing and returns True.
        m_bExistsDb = (m_iRangeId <> 0)
    End Sub

    Dim m_iRangeId As Integer = 0 ' [RangeId]
    Dim m_iPageId As Integer = 0 ' 段落ID [PageId]
    Dim m_iRangeShowTitle As Integer = 0 ' 是否显示标题 [RangeShowTitle]
    Dim m_sRangeTitle As String = "" ' 段落标题 [RangeTitle]
    Dim m_iTabId As Integer = 0 ' 业务实体定义 [TabId]
    Dim m_iShowType As Integer = 0 ' 显示类型 [ShowType]
    Dim m_iListId As Integer = 0 ' 列表定义 [ListId]
    Dim m_iRangeOrder As Integer = 0 ' 定制顺序 [RangeOrder]
    Dim m_iAutoExpend As Integer = 0 ' 是否自动展开 [AutoExpend]
    Dim m_sTitleStyle As String = "" ' 标题是否特殊定制 [TitleStyle]

    Public Property RangeId() As Integer
        Get
            Return m_iRangeId
        End Get
        Set(ByVal Value As Integer)
            m_iRangeId = Value
        End Set
    End Property

    Public Property PageId() As Integer
        Get
            Return m_iPageId
        End Get
        Set(ByVal Value As Integer)
            m_iPageId = Value
        End Set
    End Property

    Public Property RangeShowTitle() As Integer
        Get
            Return m_iRangeShowTitle
        End Get
        Set(ByVal Value As Integer)
            m_iRangeShowTitle = Value
        End Set
    End Property

    Public Property RangeTitle() As String
        Get
            Return m_sRangeTitle
        End Get
        Set(ByVal Value As String)
            m_sRangeTitle = Value
        End Set
    End Property

    Public Property TabId() As Integer
        Get
            Return m_iTabId
        End Get
        Set(ByVal Value As Integer)
            m_iTabId = Value
        End Set
    End Property

    Public Property ShowType() As Integer
        Get
            Return m_iShowType
        End Get
        Set(ByVal Value As Integer)
            m_iShowType = Value
        End Set
    End Property

    Public Property ListId() As Integer
        Get
            Return m_iListId
        End Get
        Set(ByVal Value As Integer)
            m_iListId = Value
        End Set
    End Property

    Public Property RangeOrder() As Integer
        Get
            Return m_iRangeOrder
        End Get
        Set(ByVal Value As Integer)
            m_iRangeOrder = Value
        End Set
    End Property

    Public Property AutoExpend() As Integer
        Get
            Return m_iAutoExpend
        End Get
        Set(ByVal Value As Integer)
            m_iAutoExpend = Value
        End Set
    End Property

    Public Property TitleStyle() As String
        Get
            Return m_sTitleStyle
        End Get
        Set(ByVal Value As String)
            m_sTitleStyle = Value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' 增加记录
    ''' </summary>
    ''' <param name="dba"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Add(ByVal dba As CLDBCommon.IDBAccessor) As Boolean
        ' A zero id receives a fresh value from DBPub.GetSysId before the insert, while a preset
        ' id is inserted as it is.
        If m_iRangeId = 0 Then
            m_iRangeId = Me.DBPub.GetSysId(m_oDba, CESENUM_SYSID.SysIdMbRangeId, 1)
            If Not m_err.CheckExecIsOk(Me.DBPub, "") Then Return (False)
        End If
        ' 请检查通过旧值insert特殊字段的正确性 [Insert Specail Fiels using value before change , Please Check]
        Dim iIndex As Integer
        Dim oParams As New CLDBCommon.cESParams()

        With oParams
            iIndex = -1
            ' Parameter slots are numbered from 0 in column order, because iIndex is incremented
            ' before each column is set.
            iIndex += 1 : .SetInt(iIndex, "RangeId", m_iRangeId)
            iIndex += 1 : .SetInt(iIndex, "PageId", m_iPageId)
            iIndex += 1 : .SetInt(iIndex, "RangeShowTitle", m_iRangeShowTitle)
            iIndex += 1 : .SetText(iIndex, "RangeTitle", m_sRangeTitle)
            iIndex += 1 : .SetInt(iIndex, "TabId", m_iTabId)
            iIndex += 1 : .SetInt(iIndex, "ShowType", m_iShowType)
            iIndex += 1 : .SetInt(iIndex, "ListId", m_iListId)
            iIndex += 1 : .SetInt(iIndex, "RangeOrder", m_iRangeOrder)
            iIndex += 1 : .SetInt(iIndex, "AutoExpend", m_iAutoExpend)
            iIndex += 1 : .SetText(iIndex, "TitleStyle", m_sTitleStyle)
        End With

        ' The insert is not committed here, because Save commits after Add succeeds.
        If Not dba.InsertTable("Es_MbRange", oParams) Then
            m_err.CheckExecIsOk(dba, Me.ToString())
            Return (False)
        End If

        Return (True)
    End Function

    Friend Function GeDtNameByRttId(rttId As Integer, ByRef dtName As String, ByRef rtName As String) As Boolean
        Try
            m_err.Reset()

            '空的rttid
            If rttId <= 0 Then Return (True)

            ' 取RttId
            Dim sSql As String = ""
            ' For rttId 12 this builds "select DtName,RtName from ES_v_RTTS r where RttId = 12".
            ' The id is an Integer, so only digits reach the SQL text.
            sSql = String.Format("select {0},{1} from {2} r where {3} = {4}", _
                                            "DtName", "RtName", "ES_v_RTTS", "RttId", rttId)
            Dim rs As CLDBCommon.IESRecordset = m_oDba.ExecQuery(sSql)
            ' When no row matches, the method also succeeds and leaves the names unchanged.
            If rs.eof Then
                Return True
            End If
            rtName = rs.fieldsText("RtName")
            dtName = rs.fieldsText("DtName")
            Return (True)
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return (False)
    End Function

    Friend Function GeRttIdByDtName(rtName As String, dtName As String, ByRef rttId As Integer) As Boolean
        Try
            m_err.Reset()

            '空的rtName，dtName直接返回
            If rtName = "" OrElse dtName = "" Then Return (True)

            ' 取RttId
            Dim oParams As New CLDBCommon.cESParams()
            oParams.SetText(0, "DtName", dtName)
            oParams.SetText(1, "RtName", rtName)
            Dim rs As CLDBCommon.IESRecordset = m_oDba.SelectTable("ES_v_RTTS", "RttId", oParams, Nothing, Nothing, Nothing)
            If rs.eof Then
                Return True
            End If
            ' The id is read from the current row, so if several rows match the same pair of
            ' names, that row's id is used.
            rttId = rs.fieldsInt("RttId")
            Return (True)
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return (False)
    End Function

#Region "From/ToXml"
    ''' <summary>
    ''' 保存数据
    ''' 1、检查必输字段
    ''' 2、调用AddLog保存数据变更日志
    ''' 3、保存数据库记录
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Save() As Boolean
        Try
            m_err.Reset()

            ' Only new objects are written. An object already in the database returns True without
            ' any update and without a commit.
            If Not m_bExistsDb Then
                ' 增加记录 [Add a new record]
                If Not Add(m_oDba) Then Return (False)
            Else
                Return (True)
            End If

            ' 提交事务 [Commit the transaction]
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                Return (False)
            End If
            Return (True)
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20900, ex.Message)
        End Try

        Return (False)
    End Function

    Public Sub SetPropFromRs(rs As CLDBCommon.IESRecordset)
        ' Loading through Init also sets m_bExistsDb, so a range loaded from a row with a nonzero
        ' RangeId counts as stored.
        Init(rs.fieldsInt("RangeId"), _
            rs.fieldsInt("PageId"), _
            rs.fieldsInt("RangeShowTitle"), _
            rs.fieldsText("RangeTitle"), _
            rs.fieldsInt("TabId"), _
            rs.fieldsInt("ShowType"), _
            rs.fieldsInt("ListId"), _
            rs.fieldsInt("RangeOrder"), _
            rs.fieldsInt("AutoExpend"), _
            rs.fieldsText("TitleStyle"))
    End Sub

    Public Function ToXml(ByRef xml As String) As Boolean
        Try
            Dim xmlDoc As New XmlDocument()
            Dim RttId As Integer = 0
            Dim RtName As String = ""
            Dim DtName As String = ""
            ' The numeric TabId is not written to the XML. FromXml looks the names up again to get
            ' the id that belongs to the target database.
            RttId = Me.m_iTabId
            ' A failed lookup ends the export, with the error already recorded in m_err.
            If Not Me.GeDtNameByRttId(RttId, DtName, RtName) Then Return False

            Dim xmlRangeElement As XmlElement
            xmlRangeElement = xmlDoc.CreateElement("MbRange")

            With xmlRangeElement
                .SetAttribute("RangeShowTitle", Me.RangeShowTitle)
                .SetAttribute("RangeTitle", Me.RangeTitle)
                .SetAttribute("ShowType", Me.ShowType)
                .SetAttribute("RangeOrder", Me.RangeOrder)
                .SetAttribute("RtName", RtName)
                .SetAttribute("DtName", DtName)
                .SetAttribute("AutoExpend", Me.AutoExpend)
                .SetAttribute("TitleStyle", Me.TitleStyle)
            End With

            Dim xmListMb As String = ""
            ' When GetOne fails for the list, the list is left out without error. Only a failing
            ' list ToXml stops the export.
            If Me.ListId <> 0 Then
                Dim cls As New EsMbList(m_oConnState, "")
                If cls.GetOne(Me.ListId) Then
                    If Not cls.ToXml(xmListMb) Then
                        m_err.SetError(cls.ErrNumber, cls.ErrDescription)
                        Return False
                    End If
                End If
            End If

            Dim objRangeItems As New EsMbRangeItems(m_oConnState, "")
            Dim sRangeItemsXml As String = ""
            ' The items are read from the database by RangeId each time, so the XML reflects the
            ' stored items for this id.
            If Not objRangeItems.GetByRangeId(Me.RangeId) Then
                m_err.SetError(objRangeItems.ErrNumber, objRangeItems.ErrDescription)
                Return False
            End If

            If Not objRangeItems.ToXml(sRangeItemsXml) Then
                m_err.SetError(objRangeItems.ErrNumber, objRangeItems.ErrDescription)
                Return False
            End If

            With xmlRangeElement
                ' The items come before the list in the element's content. Setting InnerXml parses
                ' the two fragments, so each must be well-formed XML.
                .InnerXml = sRangeItemsXml & xmListMb
            End With

            ' OuterXml keeps the MbRange element itself with its attributes, unlike the InnerXml
            ' used by the page collection.
            xml = xmlRangeElement.OuterXml

            Return True

        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function

    Public Function FromXml(ByRef node As XmlElement, iPageId As Integer, tabs As ESRtTables) As Boolean
        Try
            If node Is Nothing Then
                Return True
            End If

            Dim TabId As Integer = 0
            Dim RtName As String = ""
            Dim DtName As String = ""
            RtName = node.GetAttribute("RtName")
            DtName = node.GetAttribute("DtName")
            If Not GeRttIdByDtName(RtName, DtName, TabId) Then Return False
            ' Clearing the id and the stored flag makes Save insert a new row with a newly
            ' allocated RangeId.
            m_iRangeId = 0
            m_bExistsDb = False
            m_iPageId = iPageId
            ' If an attribute is missing, GetAttribute returns "" and CInt throws, which is caught
            ' and makes the method return False. So RangeShowTitle, ShowType and RangeOrder must
            ' be present.
            m_iRangeShowTitle = CInt(node.GetAttribute("RangeShowTitle"))
            m_sRangeTitle = node.GetAttribute("RangeTitle")
            m_iTabId = TabId
            m_iShowType = CInt(node.GetAttribute("ShowType"))
            m_iListId = 0
            m_iRangeOrder = CInt(node.GetAttribute("RangeOrder"))
            '为兼容2.0，增加字段是否自动展开的属性，默认展开
            If node.HasAttribute("AutoExpend") Then
                m_iAutoExpend = CInt(node.GetAttribute("AutoExpend"))
            Else
                m_iAutoExpend = 1
            End If

            m_sTitleStyle = node.GetAttribute("TitleStyle")

            ' The list is imported before the range is saved because the range row stores the
            ' list's new ListId. Without a list, ListId stays 0.
            If node.SelectSingleNode("MbList") IsNot Nothing Then

                Dim cls As New EsMbList(m_oConnState, "")
                If Not cls.FromXml(CType(node.SelectSingleNode("MbList"), XmlElement), tabs, Nothing) Then
                    m_err.SetError(cls.ErrNumber, cls.ErrDescription)
                    Return False
                Else
                    m_iListId = cls.ListId
                End If
            End If

            '先插入Range
            If Not Me.Save() Then
                Return False
            End If

            '插入子项的Mb_RangeItems表
            Dim objEsMbRangeItems As New EsMbRangeItems(m_oConnState, "")
            ' The items are written under the RangeId that Save just allocated. A failure here
            ' returns False, but the range row has already been committed.
            If Not objEsMbRangeItems.FromXml(CType(node.SelectSingleNode("MbRangeItems"), XmlElement), m_iRangeId) Then
                m_err.SetError(objEsMbRangeItems.ErrNumber, objEsMbRangeItems.ErrDescription)
                Return False
            End If


            Return (True)
        Catch ex As Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function
#End Region

End Class
