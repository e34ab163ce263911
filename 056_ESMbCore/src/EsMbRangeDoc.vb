' Loads, stores and converts to XML the range items kept in table Es_MbRangeItem, and provides
' collections of items and of ranges. EsMbRangeItem holds one row; it inserts itself through Add
' when Save finds it not yet in the database. In its XML form the numeric RtfId is replaced by a
' full name resolved through EsMbListItem, and any linked list is nested as an MbList child.
' EsMbRangeItems and EsMbRanges read rows for one range or page in stored order, wrap each
' member's XML under a plural element, and on import build and save one new object per matching
' child element. Errors are recorded in m_err and reported by a False return instead of being
' thrown.
Option Strict Off
Option Explicit On

Imports ESMbCore.MBPub
Imports CLDBCommon
Imports System.Runtime.InteropServices
Imports System.Xml

 
''' <summary>
''' One Es_MbRangeItem row; m_bExistsDb, set by Init, decides whether Save inserts the row or does
''' nothing.
''' </summary>
Public Class EsMbRangeItem
    Inherits Bo
    Private m_iItemId, m_iRangeId, m_iRtfId As Integer
    Private m_sTitle As String
    Private m_iExpand, m_iFldOrder, m_iListId As Integer
    Private m_sTitleStyle, m_sStyle, m_sAttrs As String
    ''' <summary>
    ''' Builds an empty item bound to a connection, which Save, ToXml and FromXml need for database
    ''' access.
    ''' </summary>
    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")

        MyBase.New(connState, otherDb)
        m_iItemId = 0
        m_iRangeId = 0
        m_iRtfId = 0
        m_sTitle = ""
        m_iExpand = 0
        m_iFldOrder = 0
        m_iListId = 0
        m_sTitleStyle = ""
        m_sStyle = ""
        m_sAttrs = ""


    End Sub

    ''' <summary>
    ''' Builds an item from the first six column values; ListId and the style and attribute strings
    ''' keep their empty defaults.
    ''' </summary>
    Public Sub New(Optional ByVal ItemId As Integer = 0, Optional ByVal RangeId As Integer = 0, Optional ByVal RtfId As Integer = 0, Optional ByVal Title As String = "", Optional ByVal Expand As Integer = 0, Optional ByVal FldOrder As Integer = 0)
        m_iItemId = 0
        m_iRangeId = 0
        m_iRtfId = 0
        m_sTitle = ""
        m_iExpand = 0
        m_iFldOrder = 0
        m_iListId = 0
        m_sTitleStyle = ""
        m_sStyle = ""
        m_sAttrs = ""

        Init(ItemId, RangeId, RtfId, Title, Expand, FldOrder)
    End Sub

    ''' <summary>
    ''' Sets every field at once and marks the item as stored when ItemId is non-zero. For example,
    ''' Init(5, 2, ...) gives m_bExistsDb = True, while Init(0, 2, ...) leaves it False, so the next
    ''' Save inserts the row.
    ''' </summary>
    Public Sub Init(Optional ByVal ItemId As Integer = 0, Optional ByVal RangeId As Integer = 0, Optional ByVal RtfId As Integer = 0, Optional ByVal Title As String = "", Optional ByVal Expand As Integer = 0, Optional ByVal FldOrder As Integer = 0, Optional ByVal ListId As Integer = 0, Optional ByVal TitleStyle As String = "", Optional ByVal Style As String = "", Optional ByVal Attrs As String = "")
        m_iItemId = ItemId
        m_iRangeId = RangeId
        m_iRtfId = RtfId
        m_sTitle = Title
        m_iExpand = Expand
        m_iFldOrder = FldOrder
        m_iListId = ListId
        m_sTitleStyle = TitleStyle
        m_sStyle = Style
        m_sAttrs = Attrs

        m_bExistsDb = Not (m_iItemId = 0)
    End Sub

    Public Property ItemId() As Integer
        Get
            ItemId = m_iItemId
        End Get
        Set(ByVal Value As Integer)
            m_iItemId = Value
        End Set
    End Property

    Public Property RangeId() As Integer
        Get
            RangeId = m_iRangeId
        End Get
        Set(ByVal Value As Integer)
            m_iRangeId = Value
        End Set
    End Property

    Public Property RtfId() As Integer
        Get
            RtfId = m_iRtfId
        End Get
        Set(ByVal Value As Integer)
            m_iRtfId = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Title = m_sTitle
        End Get
        Set(ByVal Value As String)
            m_sTitle = Value
        End Set
    End Property

    Public Property Expand() As Integer
        Get
            Expand = m_iExpand
        End Get
        Set(ByVal Value As Integer)
            m_iExpand = Value
        End Set
    End Property

    Public Property FldOrder() As Integer
        Get
            FldOrder = m_iFldOrder
        End Get
        Set(ByVal Value As Integer)
            m_iFldOrder = Value
        End Set
    End Property

    Public Property ListId() As Integer
        Get
            ListId = m_iListId
        End Get
        Set(ByVal Value As Integer)
            m_iListId = Value
        End Set
    End Property

    Public Property TitleStyle() As String
        Get
            TitleStyle = m_sTitleStyle
        End Get
        Set(ByVal Value As String)
            m_sTitleStyle = Value
        End Set
    End Property

    Public Property Style() As String
        Get
            Style = m_sStyle
        End Get
        Set(ByVal Value As String)
            m_sStyle = Value
        End Set
    End Property
    Public Property Attrs() As String
        Get
            Attrs = m_sAttrs
        End Get
        Set(ByVal Value As String)
            m_sAttrs = Value
        End Set
    End Property
    ''' <summary>
    ''' Inserts the item as a new row. The ten parameters are numbered 0 to 9 in column order by the
    ''' running iIndex, so a new column must be added in sequence with the others.
    ''' </summary>
    Private Function Add(ByVal dba As IDBAccessor) As Boolean

        ' A zero id means no key has been assigned yet, so a new one is taken from the system id
        ' sequence before the insert.
        If m_iItemId = 0 Then
            m_iItemId = DBPub.GetSysId(m_oDba, CESENUM_SYSID.SysIdMbRangeItemId)
            If m_err.CheckExecIsOk(DBPub) = False Then Return False
        End If

        Dim iIndex As Integer = -1

        Dim params As New cESParams
        With params
            iIndex += 1 : .SetInt(iIndex, "ItemId", m_iItemId)
            iIndex += 1 : .SetInt(iIndex, "RangeId", m_iRangeId)
            iIndex += 1 : .SetInt(iIndex, "RtfId", m_iRtfId)
            iIndex += 1 : .SetText(iIndex, "Title", m_sTitle)
            iIndex += 1 : .SetInt(iIndex, "Expand", m_iExpand)
            iIndex += 1 : .SetInt(iIndex, "FldOrder", m_iFldOrder)
            iIndex += 1 : .SetInt(iIndex, "ListId", m_iListId)
            iIndex += 1 : .SetText(iIndex, "TitleStyle", m_sTitleStyle)
            iIndex += 1 : .SetText(iIndex, "Style", m_sStyle)
            iIndex += 1 : .SetText(iIndex, "Attrs", m_sAttrs)
        End With

        Dim iResult As Integer?
        If Not dba.InsertTable("Es_MbRangeItem", params, , , iResult) Then
            m_err.CheckExecIsOk(dba, ToString)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Copies one recordset row into the item; missing values fall back to 0 or "". Because a
    ''' loaded row has a non-zero ItemId, Init marks it as already stored.
    ''' </summary>
    Public Sub SetPropFromRs(ByVal rs As IESRecordset)
        Init(rs.fieldsInt("ItemId", 0), rs.fieldsInt("RangeId", 0), rs.fieldsInt("RtfId", 0), rs.fieldsText("Title", ""), rs.fieldsInt("Expand", 0), rs.fieldsInt("FldOrder", 0), rs.fieldsInt("ListId", 0), rs.fieldsText("TitleStyle", ""), rs.fieldsText("Style", ""), rs.fieldsText("Attrs", ""))
    End Sub

    ''' <summary>
    ''' Writes the item only when it is not yet marked as stored. An item already in the database
    ''' returns True at once without any update, so edits to loaded items are not persisted here.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            m_err.Reset()

            If m_bExistsDb = False Then
                If Add(m_oDba) = False Then Return False
            Else
                Return True
            End If
            ' The insert is committed right away, so each saved item is durable before the caller
            ' moves on.
            If m_oDba.CommitTrans() = False Then
                m_err.CheckExecIsOk(m_oDba, ToString)
                Return False
            End If
            ' Marking the item as stored makes a second Save call a no-op instead of a duplicate
            ' insert.
            m_bExistsDb = True
            Return True

        Catch ex1 As COMException
            m_err.SetError(ex1)
        Catch ex As Exception
            m_err.SetError(20900, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Produces one MbRangeItem element as a string. Attributes carry the item's values, FullName
    ''' replaces RtfId, and StdName plus an MbList child are added only when ListId is non-zero.
    ''' ItemId and RangeId are left out, so FromXml must receive the range id separately.
    ''' </summary>
    Public Function ToXml(ByRef xml As String) As Boolean
        Try

            Dim xmldoc As New XmlDocument
            Dim xmlele As XmlElement

            Dim mbprop As New EsMbListItem(m_oConnState)
            Dim fullname, subxml As String
            Dim stdName As String

            fullname = ""
            stdName = ""
            ' Resolves RtfId into the full name and standard name used as portable keys in the
            ' XML; if lookup fails, no XML is produced.
            If mbprop.GeRtfsFullName(m_iRtfId, fullname, stdName) = False Then
                m_err.SetError(mbprop.ErrNumber, mbprop.ErrDescription)
                Return False
            End If


            xmlele = xmldoc.CreateElement("MbRangeItem")
            With xmlele
                .SetAttribute("FullName", fullname)
                .SetAttribute("Title", Title)
                .SetAttribute("Expand", Expand)
                .SetAttribute("FldOrder", FldOrder)
                .SetAttribute("TitleStyle", TitleStyle)
                .SetAttribute("Style", Style)
                .SetAttribute("Attrs", Attrs)
            End With

            subxml = ""
            ' If the linked list cannot be loaded by GetOne, the element keeps its StdName
            ' attribute but gets no MbList child, and the call still succeeds.
            If ListId <> 0 Then

                xmlele.SetAttribute("StdName", stdName)

                Dim mbRtf As New EsMbList(m_oConnState)
                If mbRtf.GetOne(ListId) = True Then
                    If mbRtf.ToXml(subxml) = False Then
                        m_err.SetError(mbRtf.ErrNumber, mbRtf.ErrDescription)
                        Return False
                    End If
                End If
            End If

            ' The nested list XML is appended as raw markup, so it must be well-formed or setting
            ' InnerXml throws and the call returns False.
            xmlele.InnerXml = xmlele.InnerXml & subxml
            xml = xmlele.OuterXml
            Return True

        Catch ex2 As COMException
            m_err.SetError(ex2)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds an item from an MbRangeItem element and saves it under iRangeId. A null node counts
    ''' as success with nothing saved.
    ''' </summary>
    Public Function FromXml(ByRef node As XmlElement, ByVal iRangeId As Integer) As Boolean

        Try

            If node Is Nothing Then Return True

            Dim iRtfId As Integer
            Dim iListId As Integer
            Dim mbprop As New EsMbListItem(m_oConnState)
            Dim s As String
            s = ""
            iRtfId = 0

            iListId = 0

            s = node.GetAttribute("FullName")
            ' Maps FullName back to this database's RtfId; an unknown name stops the import with
            ' the lookup's error.
            If mbprop.getRtfIdByFullName(s, iRtfId, iListId) = False Then
                m_err.SetError(mbprop.ErrNumber, mbprop.ErrDescription)
                Return False
            End If

            ' ItemId is cleared so Add draws a fresh key instead of reusing one from another
            ' database.
            m_iItemId = 0
            m_iRangeId = iRangeId
            m_iRtfId = iRtfId
            m_sTitle = node.GetAttribute("Title")
            ' CInt throws on an empty or non-numeric attribute, for example a missing Expand; the
            ' catch below turns that into error -1.
            m_iExpand = CInt(node.GetAttribute("Expand"))
            m_iFldOrder = CInt(node.GetAttribute("FldOrder"))
            m_sTitleStyle = node.GetAttribute("TitleStyle")
            m_sStyle = node.GetAttribute("Style")
            m_sAttrs = node.GetAttribute("Attrs")

            ' A nested list is imported only when a standard list with the element's StdName
            ' exists. Otherwise ListId keeps its current value, which is 0 on a newly built item,
            ' and the item is saved without a list.
            If node.SelectSingleNode("MbList") IsNot Nothing Then
                Dim stdName As String = node.GetAttribute("StdName")
                Dim repo As New ESStdListRepo
                repo.Connect(m_oConnState)
                Dim stdLst As ESStdList = repo.GetOne(stdName)
                If stdLst IsNot Nothing Then
                    Dim mbRtf As New EsMbList(m_oConnState)
                    If mbRtf.FromXml(node.SelectSingleNode("MbList"), Nothing, stdLst) = False Then
                        m_err.SetError(mbRtf.ErrNumber, mbRtf.ErrDescription)
                        Return False
                    End If
                    m_iListId = mbRtf.ListId()
                End If
            End If

            ' Saving happens inside FromXml, so importing a collection commits items one by one as
            ' they are read.
            If Save() = False Then Return False
            Return True

        Catch ex2 As COMException
            m_err.SetError(ex2)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function


End Class

''' <summary>
''' List of EsMbRangeItem objects for one range, loaded in FldOrder order.
''' </summary>
Public Class EsMbRangeItems
    Inherits Bos(Of EsMbRangeItem)

    Public Sub New()
        MyBase.New(False, False)
    End Sub

    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb, False, False)
    End Sub

    ''' <summary>
    ''' Clears the list before querying, so on failure it stays empty instead of holding stale
    ''' items. A range with no rows returns True with Count 0.
    ''' </summary>
    Public Function GetByRangeId(ByVal RangeId As Integer) As Boolean
        Try
            m_err.Reset()
            Clear()

            Dim rs As IESRecordset
            Dim pars As New cESParams
            pars.SetInt(0, "RangeId", RangeId)
            rs = m_oDba.SelectTable("Es_MbRangeItem", "*", pars, "FldOrder")
            If m_err.CheckExecIsOk(m_oDba, ToString) = False Then Return False

            If rs.eof = True Then Return True

            GetAllFromRs_(rs)

            Return True

        Catch ex1 As COMException
            m_err.SetError(ex1)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Adds one item per remaining row; each item gets the connection so it can later save or
    ''' serialize itself.
    ''' </summary>
    Private Sub GetAllFromRs_(ByVal rs As IESRecordset)

        Dim o As EsMbRangeItem = Nothing

        Do While rs.eof = False
            o = New EsMbRangeItem(m_oConnState)
            o.SetPropFromRs(rs)
            Add(o)
            rs.MoveNext()
        Loop

    End Sub

    ''' <summary>
    ''' Returns "" for an empty list; otherwise it returns one MbRangeItems element. For two items
    ''' the result is a single MbRangeItems element holding two MbRangeItem children in list order.
    ''' </summary>
    Public Function ToXml(ByRef xml As String) As Boolean
        Try
            If Me.Count = 0 Then
                xml = ""
                Return True
            End If
            Dim subxml As String = ""
            Dim xmlstr As String = ""
            Dim xmlnewele As XmlElement, xmlsubele As XmlElement, xmldoc2 As XmlDocument, xmlele2 As XmlElement
            xmldoc2 = New XmlDocument

            xmlnewele = xmldoc2.CreateElement("MbRangeItem")
            xmlele2 = xmldoc2.CreateElement("MbRangeItems")

            For Each o As EsMbRangeItem In List
                If o.ToXml(subxml) = False Then
                    m_err.SetError(o.ErrNumber, o.ErrDescription)
                    Return False
                End If
                ' Each item's string is parsed into the shared document, and its root is then
                ' moved under MbRangeItems. That empties the document so the next LoadXml can
                ' reuse it, and the nodes stay owned by the same document, so AppendChild needs no
                ' ImportNode.
                xmldoc2.LoadXml(subxml)
                xmlsubele = xmldoc2.DocumentElement
                xmlele2.AppendChild(xmlsubele)
            Next

            xmlnewele.AppendChild(xmlele2)
            ' The outer wrapper exists only so that its InnerXml yields the MbRangeItems element's
            ' own markup.
            xml = xmlnewele.InnerXml
            Return True
        Catch ex1 As COMException
            m_err.SetError(ex1)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Imports every MbRangeItem child as a new saved item carrying the given id as its RangeId;
    ''' other child names are skipped. The first failing child stops the loop, but items already
    ''' saved stay committed.
    ''' </summary>
    Public Function FromXml(ByRef node As XmlElement, ByVal iPageId As Integer) As Boolean
        Try
            If node Is Nothing = True Then Return True
            Dim subnode As XmlElement
            ' The loop variable is typed XmlElement, so a text or comment child among the nodes
            ' would raise a cast error, which the handler reports as -1.
            For Each subnode In node.ChildNodes
                If subnode.Name = "MbRangeItem" Then
                    Dim r As New EsMbRangeItem(m_oConnState)
                    If r.FromXml(subnode, iPageId) = False Then
                        m_err.SetError(r.ErrNumber, r.ErrDescription)
                        Return False
                    End If
                End If
            Next
            Return True
        Catch ex1 As COMException
            m_err.SetError(ex1)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

End Class

''' <summary>
''' List of EsMbRange objects for one page, loaded in RangeOrder order; it mirrors EsMbRangeItems.
''' </summary>
Public Class EsMbRanges
    Inherits Bos(Of EsMbRange)

    Public Sub New()
        MyBase.New(False, False)
    End Sub

    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb, False, False)
    End Sub

    ''' <summary>
    ''' Same pattern as GetByRangeId: the list is cleared first, rows are filtered by PageId and
    ''' sorted by RangeOrder, and no rows still returns True.
    ''' </summary>
    Public Function GetByPageId(ByVal PageId As Integer) As Boolean
        Try
            m_err.Reset()
            Clear()

            Dim rs As IESRecordset
            Dim pars As New cESParams
            pars.SetInt(0, "PageId", PageId)

            rs = m_oDba.SelectTable("Es_MbRange", "*", pars, "RangeOrder")
            If m_err.CheckExecIsOk(m_oDba, ToString) = False Then Return False

            If rs.eof = True Then Return True

            GetAllFromRs_(rs)

            Return True

        Catch ex1 As COMException
            m_err.SetError(ex1)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

    Private Sub GetAllFromRs_(ByVal rs As IESRecordset)

        Dim o As EsMbRange = Nothing

        Do While rs.eof = False
            o = New EsMbRange(m_oConnState)
            o.SetPropFromRs(rs)
            Add(o)
            rs.MoveNext()
        Loop

    End Sub

    ''' <summary>
    ''' Returns "" when empty; otherwise it returns one MbRanges element holding each range's
    ''' element in list order, built with the same shared-document technique as
    ''' EsMbRangeItems.ToXml.
    ''' </summary>
    Public Function ToXml(ByRef xml As String) As Boolean
        Try
            If Me.Count = 0 Then
                xml = ""
                Return True
            End If
            Dim subxml As String = ""
            Dim xmlstr As String = ""
            Dim xmlnewele As XmlElement, xmlsubele As XmlElement, xmldoc2 As XmlDocument, xmlele2 As XmlElement
            xmldoc2 = New XmlDocument

            xmlnewele = xmldoc2.CreateElement("MbRange")
            xmlele2 = xmldoc2.CreateElement("MbRanges")

            For Each o As EsMbRange In List
                If o.ToXml(subxml) = False Then
                    m_err.SetError(o.ErrNumber, o.ErrDescription)
                    Return False
                End If
                xmldoc2.LoadXml(subxml)
                xmlsubele = xmldoc2.DocumentElement
                xmlele2.AppendChild(xmlsubele)
            Next

            xmlnewele.AppendChild(xmlele2)
            xml = xmlnewele.InnerXml
            Return True
        Catch ex1 As COMException
            m_err.SetError(ex1)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Imports each MbRange child under iPageId and passes tabs through to every range. The first
    ''' failure stops the loop, and error number and text are copied from the failing range.
    ''' </summary>
    Public Function FromXml(ByRef node As XmlElement, ByVal iPageId As Integer, ByVal tabs As ESRtTables) As Boolean
        Try
            If node Is Nothing = True Then Return True
            Dim subnode As XmlElement
            For Each subnode In node.ChildNodes
                If subnode.Name = "MbRange" Then
                    Dim r As New EsMbRange(m_oConnState)
                    If r.FromXml(subnode, iPageId, tabs) = False Then
                        m_err.SetError(r.ErrNumber, r.ErrDescription)
                        Return False
                    End If
                End If
            Next
            Return True
        Catch ex1 As COMException
            m_err.SetError(ex1)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

End Class
