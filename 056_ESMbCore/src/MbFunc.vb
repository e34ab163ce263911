' Loads, rebuilds and serializes module function records (EsMbFuncs over EsMbFunc) and single list
' records (EsMbList) through the inherited database accessor. EsMbFuncs keeps a filter built by
' InitWhere in m_oWheres, which GetAll applies before GetAllFromRs_ turns each row into an item.
' FromXml and FromXml2 replace stored functions by deleting those that share the first XML child's
' LinkName and then creating one per child; ToXml2 writes the MbModule/MbFuncs2 shape that
' FromXml2 reads back. EsMbList inserts its five integer fields only when not yet marked as
' stored, and carries its items through EsMbListItems in XML. Every failure is recorded in m_err
' and reported as a False return.
Imports System.Xml
Imports CLDBCommon
Public Class EsMbFuncs
    Inherits Bos(Of EsMbFunc)
    ''' <summary>
    ''' Filter shared by every GetAll call on this instance; it keeps its last value until InitWhere
    ''' is called again.
    ''' </summary>
    Dim m_oWheres As cESParams = New cESParams
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(connState As CESTypeConnState, Optional otherDb As String = "")
        MyBase.New(connState, otherDb)
    End Sub
    ''' <summary>
    ''' Parameter slots are numbered from 0 with no gaps, so InitWhere("", "A") puts LinkName at
    ''' index 0, while InitWhere("7", "A") puts LinkId at 0 and LinkName at 1; with both empty the
    ''' filter holds no conditions.
    ''' </summary>
    Public Sub InitWhere(Optional ByVal linkId As String = "",
                         Optional ByVal linkName As String = "")
        m_oWheres.Clear()
        Dim iFldIndex As Integer = -1
        If linkId <> "" Then
            iFldIndex += 1
            m_oWheres.SetText(iFldIndex, "LinkId", linkId)
        End If

        If linkName <> "" Then
            iFldIndex += 1
            m_oWheres.SetText(iFldIndex, "LinkName", linkName)
        End If
    End Sub
    Public Function GetAll() As Boolean
        Try
            m_err.Reset()
            ' Clearing before the query means a failed query leaves the collection empty rather
            ' than holding stale items.
            Me.Clear()
            Dim rs As IESRecordset = m_oDba.SelectTable("ES_v_MbFunc", "*", m_oWheres, "FuncName", Nothing, Nothing)
            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString) Then Return False
            ' An empty result still counts as success and leaves the collection empty.
            If rs.eof Then
                Return True
            End If
            Call GetAllFromRs_(rs)
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20907, ex.Message, "")
        End Try
        Return False
    End Function

    ' 获取属于用户的功能；forTodoWi==true 时已不支持
    Public Function GetAllOfUser(ByVal userId As Integer, ByVal forTodoWi As Boolean) As Boolean
        Try
            m_err.Reset()
            Me.Clear()
            Dim rs As IESRecordset
            Dim w As New cESParams()
            w.SetInt(0, "userId", userId, , Nothing)
            If Not forTodoWi Then
                rs = m_oDba.SelectTable("ES_v_MbFuncUser", "*", w, "FuncName", Nothing, Nothing)
            Else
                ' Requesting the unsupported mode records error -1 and returns False without
                ' touching the database.
                m_err.SetError(-1, ResourceExternal.LoadResString("R59805", "此功能已不支持"), "")
                Return False
            End If
            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString) Then Return False
            If rs.eof Then
                Return True
            End If
            Call GetAllFromRs_(rs)
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20908, ex.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Each row becomes a new EsMbFunc sharing this collection's connection state; the loop
    ''' advances until eof, so the caller must pass a recordset positioned at the first row it
    ''' wants.
    ''' </summary>
    Private Sub GetAllFromRs_(ByVal rs As IESRecordset)
        Dim o As EsMbFunc = Nothing
        While Not rs.eof
            o = New EsMbFunc(m_oConnState)
            o.SetPropFromRs(rs)
            Me.Add(o)
            rs.MoveNext()
        End While
    End Sub


    ''' <summary>
    ''' Older-format import; when an MbFuncs2 child exists the whole node is handed to FromXml2, so
    ''' this body only runs for MbFuncs content.
    ''' </summary>
    Public Function FromXml(ByRef node As System.Xml.XmlElement, ByVal rtId As String, tabs As ESRtTables) As Boolean
        Try
            ' A missing node counts as success and changes nothing in the database.
            If node Is Nothing Then Return True

            Dim oMbTmp As New EsMbTmp(m_oConnState)

            Dim node1 As System.Xml.XmlElement
            node1 = CType(node.SelectSingleNode("MbFuncs2"), XmlElement)
            If Not node1 Is Nothing Then
                Return Me.FromXml2(node, rtId, tabs)
            End If

            node1 = CType(node.SelectSingleNode("MbFuncs"), XmlElement)
            ' The LinkName of the first child alone decides which stored functions are removed; if
            ' MbFuncs is absent or empty, the resulting exception is caught below and the call
            ' returns False.
            Dim node2 As XmlElement = CType(node1.ChildNodes(0), XmlElement)
            Dim objFunc As EsMbFunc
            ' Overwrites any filter the caller set, because GetAll must load exactly the functions
            ' being replaced.
            Me.InitWhere("", node2.GetAttribute("LinkName"))
            If Not Me.GetAll() Then Return False

            ' 需要先删除MbFuncs，再生成MbFuncs
            For Each o As EsMbFunc In Me.List
                ' A failed delete stops the import with earlier deletions already done and no new
                ' functions created.
                If Not o.Delete(o.funcId) Then
                    Me.m_err.SetError(o.ErrNumber, o.ErrDescription)
                    Return False
                End If
            Next

            ' Each child creates its own EsMbFunc; a failure stops the loop, leaving the functions
            ' created so far in place.
            For Each node2 In node1.ChildNodes
                objFunc = New EsMbFunc(m_oConnState)
                If Not objFunc.FromXml(node2, rtId) Then
                    Me.m_err.SetError(objFunc.ErrNumber, objFunc.ErrDescription)
                    Return False
                End If
            Next

            ' MbTmp is read only in this format; the MbFuncs2 branch returns before reaching it.
            node1 = CType(node.SelectSingleNode("MbTmp"), System.Xml.XmlElement)
            If Not oMbTmp.FromXml(node1, rtId, tabs) Then
                Me.m_err.SetError(oMbTmp.ErrNumber, oMbTmp.ErrDescription)
                Return False
            End If


            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            Me.m_err.SetError(ex)
        Catch ex As Exception
            Me.m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Produces &lt;MbModule&gt;&lt;MbFuncs2&gt;…&lt;/MbFuncs2&gt;&lt;/MbModule&gt;, with one child
    ''' per item in list order; FromXml2 expects to receive the MbModule element.
    ''' </summary>
    Public Function ToXml2(ByRef xml As String) As Boolean
        Try
            ' An empty collection yields an empty string, not an empty MbModule element.
            If Me.Count = 0 Then
                xml = ""
                Return True
            End If
            Dim txml As String = ""
            Dim xmldoc As New XmlDocument
            Dim node2 As XmlElement
            Dim node1 As XmlElement
            Dim node4 As XmlElement

            node1 = xmldoc.CreateElement("MbModule")
            node2 = xmldoc.CreateElement("MbFuncs2")
            Dim obj1 As EsMbFunc
            For Each obj1 In Me.List
                Dim aiLinkId As String = obj1.linkId
                If Not obj1.ToXml2(txml) Then
                    Me.m_err.SetError(obj1.ErrNumber, obj1.ErrDescription)
                    Return False
                End If

                ' Reusing one XmlDocument keeps every node in the same owner document, so
                ' AppendChild works without importing; LoadXml replaces the document's content,
                ' but the previous element has already been moved under node2 and so is kept.
                xmldoc.LoadXml(txml)
                node4 = xmldoc.DocumentElement
                node2.AppendChild(CType(node4, XmlNode))
            Next

            node1.AppendChild(CType(node2, XmlNode))
            xml = node1.OuterXml()
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            Me.m_err.SetError(ex)
        Catch ex As Exception
            Me.m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same delete-then-create sequence as FromXml, but for MbFuncs2 children, which also receive
    ''' the table set; a missing MbFuncs2 or an empty one throws and is reported as False.
    ''' </summary>
    Public Function FromXml2(ByRef node As System.Xml.XmlElement, ByVal rtId As String, tabs As ESRtTables) As Boolean
        Try
            If node Is Nothing Then Return True

            Dim oMbTmp As New EsMbTmp(m_oConnState)
            Dim objFunc As EsMbFunc
            Dim node1 As System.Xml.XmlElement
            Dim node2 As System.Xml.XmlElement
            node1 = CType(node.SelectSingleNode("MbFuncs2"), XmlElement)
            node2 = CType(node1.ChildNodes(0), XmlElement)
            Me.InitWhere("", node2.GetAttribute("LinkName"))
            If Not Me.GetAll() Then Return False

            ' 需要先删除MbFuncs，再生成MbFuncs
            For Each o As EsMbFunc In Me.List
                If Not o.Delete(o.funcId) Then
                    Me.m_err.SetError(o.ErrNumber, o.ErrDescription)
                    Return False
                End If
            Next

            For Each node2 In node1.ChildNodes
                objFunc = New EsMbFunc(m_oConnState)
                If Not objFunc.FromXml2(node2, rtId, tabs) Then
                    Me.m_err.SetError(objFunc.ErrNumber, objFunc.ErrDescription)
                    Return False
                End If
            Next

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            Me.m_err.SetError(ex)
        Catch ex As Exception
            Me.m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

End Class
''' <summary>
''' One ES_MbList row held as five integers; Save only ever inserts, and m_bExistsDb decides whether
''' it does.
''' </summary>
Public Class EsMbList
    Inherits Bo
    Private m_iListId As Integer = 0
    Private m_iApplyTo As Integer = 0
    Private m_iListItemMaxHeight As Integer = 0
    Private m_iShowType As Integer = 0
    Private m_iState As Integer = 0

    Public Sub New(connState As CESTypeConnState, Optional otherDb As String = "")
        MyBase.New(connState, otherDb)
    End Sub
    ''' <summary>
    ''' Builds a detached object; with ListId left at 0 it is marked as not stored, so Save will
    ''' insert it.
    ''' </summary>
    Public Sub New(Optional ByVal ListId As Integer = 0,
                            Optional ApplyTo As Integer = 0,
                            Optional ListItemMaxHeight As Integer = 0,
                            Optional ShowType As Integer = 0,
                            Optional State As Integer = 0)
        Call Init(ListId, ApplyTo, ListItemMaxHeight, ShowType, State)
    End Sub

    Public Sub Init(Optional ByVal ListId As Integer = 0,
                         Optional ApplyTo As Integer = 0,
                         Optional ListItemMaxHeight As Integer = 0,
                         Optional ShowType As Integer = 0,
                         Optional State As Integer = 0)
        m_iListId = ListId
        m_iApplyTo = ApplyTo
        m_iListItemMaxHeight = ListItemMaxHeight
        m_iShowType = ShowType
        m_iState = State
        ' A non-zero id is taken to mean the row is already stored, e.g. Init(15) makes Save
        ' return True without writing.
        m_bExistsDb = (m_iListId <> 0)
    End Sub
    Public Property ListId() As Integer
        Get
            Return m_iListId
        End Get
        Set(Value As Integer)
            m_iListId = Value
        End Set
    End Property

    Public Property ApplyTo() As Integer
        Get
            Return m_iApplyTo
        End Get
        Set(Value As Integer)
            m_iApplyTo = Value
        End Set
    End Property

    Public Property ListItemMaxHeight() As Integer
        Get
            Return m_iListItemMaxHeight
        End Get
        Set(Value As Integer)
            m_iListItemMaxHeight = Value
        End Set
    End Property

    Public Property ShowType() As Integer
        Get
            Return m_iShowType
        End Get
        Set(Value As Integer)
            m_iShowType = Value
        End Set
    End Property

    Public Property State() As Integer
        Get
            Return m_iState
        End Get
        Set(Value As Integer)
            m_iState = Value
        End Set
    End Property

    ''' <summary>
    ''' A zero id is replaced by one new id from the system id generator before the insert, so after
    ''' success m_iListId holds the id the row was stored under.
    ''' </summary>
    Private Function Add(dba As IDBAccessor) As Boolean
        If m_iListId = 0 Then
            m_iListId = DBPub.GetSysId(m_oDba, CESENUM_SYSID.SysIdMbListId, 1)
            If Not m_err.CheckExecIsOk(DBPub) Then Return False
        End If

        Dim iFldIndex As Integer = -1
        Dim oFlds As New cESParams
        ' Field slots run 0 to 4 in the order ListId, ApplyTo, ListItemMaxHeight, ShowType, State.
        With oFlds
            iFldIndex += 1
            .SetInt(iFldIndex, "ListId", m_iListId)

            iFldIndex += 1
            .SetInt(iFldIndex, "ApplyTo", m_iApplyTo)

            iFldIndex += 1
            .SetInt(iFldIndex, "ListItemMaxHeight", m_iListItemMaxHeight)

            iFldIndex += 1
            .SetInt(iFldIndex, "ShowType", m_iShowType)

            iFldIndex += 1
            .SetInt(iFldIndex, "State", m_iState)

        End With
        If Not dba.InsertTable("ES_MbList", oFlds) Then
            m_err.CheckExecIsOk(dba, Me.ToString)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' 保存此对象（根据其{存在库中}属性自动判断增加或修改）到库中
    ''' </summary>
    Public Function Save() As Boolean
        Try
            m_err.Reset()
            ' Stored objects are left as they are: Save returns True without an update or a
            ' commit.
            If Not m_bExistsDb Then
                If Not Add(m_oDba) Then Return False
            Else
                'do nothing,
                Return True
            End If
            ' The commit follows a successful insert only; a failed insert returns before reaching
            ' it.
            If Not m_oDba.CommitTrans Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString)
                Return False
            Else
                Return True
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            Me.m_err.SetError(ex)
        Catch ex As Exception
            Me.m_err.SetError(20900, ex.Message)
        End Try
        Return False
    End Function

    Public Function GetOne(ByVal listId As Integer) As Boolean
        Try
            m_err.Reset()

            Dim wheres As New cESParams
            wheres.SetInt(0, "ListId", listId)
            Dim rs As IESRecordset = m_oDba.SelectTable("ES_MbList", "*", wheres, Nothing, Nothing, Nothing)
            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString) Then Return False
            ' A missing row returns False with m_err still reset, so callers cannot tell it from
            ' an error by the error state alone.
            If rs.eof Then Return False
            SetPropFromRs(rs)
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(21101, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' ListId is not written, so an import of this XML through FromXml never reuses the source id.
    ''' </summary>
    Public Function ToXml(ByRef xml As String) As Boolean
        Try
            Dim xmldoc As New XmlDocument
            Dim node As XmlElement
            node = xmldoc.CreateElement("MbList")

            With node
                .SetAttribute("ApplyTo", CStr(m_iApplyTo))
                .SetAttribute("ListItemMaxHeight", CStr(m_iListItemMaxHeight))
                .SetAttribute("ShowType", CStr(m_iShowType))
                .SetAttribute("State", CStr(m_iState))
            End With

            Dim oItems As New EsMbListItems(m_oConnState)
            Dim itemsxml As String = ""
            ' If the items cannot be loaded the list is still written, just with no items and no
            ' error.
            If oItems.GetByListId(ListId) Then
                If Not oItems.ToXml(itemsxml) Then
                    Me.m_err.SetError(oItems.ErrNumber, oItems.ErrDescription)
                    Return False
                Else
                    node.InnerXml = itemsxml
                End If

            End If
            xml = node.OuterXml()
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            Me.m_err.SetError(ex)
        Catch ex As Exception
            Me.m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

    Public Function FromXml(ByRef node As System.Xml.XmlElement, tabs As ESRtTables, Optional ByVal stdlist As ESStdList = Nothing) As Boolean
        Try
            If node Is Nothing Then Return True

            ' Clearing the id lets Add draw a new one when Save inserts, and the items below are
            ' then linked to that id.
            m_iListId = 0
            ' A missing attribute gives an empty string, which CInt cannot convert; the exception
            ' is caught below and the import returns False.
            m_iApplyTo = CInt(node.GetAttribute("ApplyTo"))
            m_iListItemMaxHeight = CInt(node.GetAttribute("ListItemMaxHeight"))
            m_iShowType = CInt(node.GetAttribute("ShowType"))
            m_iState = CInt(node.GetAttribute("State"))

            If Not Me.Save() Then
                Return False
            End If

            Dim oMbListItems As New EsMbListItems(m_oConnState)
            Dim node1 As System.Xml.XmlElement
            node1 = CType(node.SelectSingleNode("MbListItems"), XmlElement)

            ' When ApplyTo is 2 the items receive the standard list and no tables; for every other
            ' value they receive the tables and no standard list.
            If m_iApplyTo = 2 Then
                If Not oMbListItems.FromXml(node1, m_iListId, Nothing, stdlist) Then
                    Me.m_err.SetError(oMbListItems.ErrNumber, oMbListItems.ErrDescription)
                    Return False
                End If
            Else
                If Not oMbListItems.FromXml(node1, m_iListId, tabs, Nothing) Then
                    Me.m_err.SetError(oMbListItems.ErrNumber, oMbListItems.ErrDescription)
                    Return False
                End If
            End If



            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            Me.m_err.SetError(ex)
        Catch ex As Exception
            Me.m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

    Public Sub SetPropFromRs(ByVal rs As IESRecordset)
        ' Goes through Init so that m_bExistsDb is set from the loaded id; State is read with no
        ' default, unlike the other four fields.
        Call Init(rs.fieldsInt("ListId", 0),
                       rs.fieldsInt("ApplyTo", 0),
                       rs.fieldsInt("ListItemMaxHeight", 0),
                       rs.fieldsInt("ShowType", 0),
                       rs.fieldsInt("State")
              )
    End Sub

End Class
