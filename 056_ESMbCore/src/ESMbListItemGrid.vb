' Maps one row of Es_MbListItemGrid, keyed by list item id and field index, and moves it to and
' from XML. Rows are read through SetPropFromRs and written only by inserting: Save calls Add,
' then commits on the same accessor. ToXml replaces the numeric field id with a "table.field" name
' looked up in ES_v_RTFS. FromXml reverses that lookup, fills every field and saves at once, so
' each imported element becomes a committed row.
Option Explicit On

Imports ESCore
Imports CLDBCommon



Public Class EsMbListItemGrid
    Inherits ESDm.Bo

    Private m_iListItemId As Integer = 0 'PK
    Private m_iFldIndex As Integer = 0 'PK
    ''' <summary>
    ''' TabId and FldId are filled on import from the RttId and RtfId of the matching ES_v_RTFS row.
    ''' </summary>
    Private m_iTabId As Integer = 0
    Private m_iFldId As Integer = 0

    Sub New(ByVal connState As CESTypeConnState, Optional otherDb As String = "")
        MyBase.new(connState, otherDb)
    End Sub

    ''' <summary>
    ''' The parameter order is ListItemId, TabId, FldId, FldIndex, which differs from the field
    ''' order; SetPropFromRs passes its columns in this order.
    ''' </summary>
    Public Sub Init(Optional ByVal ListItemId As Integer = 0, Optional ByVal TabId As Integer = 0, _
                    Optional ByVal FldId As Integer = 0, Optional ByVal FldIndex As Integer = 0)
        m_iListItemId = ListItemId
        m_iFldIndex = FldIndex
        m_iTabId = TabId
        m_iFldId = FldId
    End Sub

    Public Property ListItemId() As Integer
        Get
            Return m_iListItemId
        End Get
        Set(ByVal Value As Integer)
            m_iListItemId = Value
        End Set
    End Property

    Public Property FldIndex() As Integer
        Get
            Return m_iFldIndex
        End Get
        Set(ByVal Value As Integer)
            m_iFldIndex = Value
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

    Public Property FldId() As Integer
        Get
            Return m_iFldId
        End Get
        Set(ByVal Value As Integer)
            m_iFldId = Value
        End Set
    End Property

    ''' <summary>
    ''' Parameters are indexed 0 to 3, since i starts at -1 and is raised before each use. On a
    ''' failed insert, CheckExecIsOk records the accessor's error before False is returned. Nothing
    ''' is committed here; Save does that.
    ''' </summary>
    Private Function Add(ByVal dba As IDBAccessor) As Boolean
        'renvoie false ou lêve une erreur

        Dim i As Integer = -1
        Dim oParam As New CLDBCommon.cESParams

        With oParam
            i += 1 : .SetInt(i, "ListItemId", Me.m_iListItemId)
            i += 1 : .SetInt(i, "FldIndex", Me.m_iFldIndex)
            i += 1 : .SetInt(i, "TabId", Me.m_iTabId)
            i += 1 : .SetInt(i, "FldId", Me.m_iFldId)
        End With

        If Not dba.InsertTable("Es_MbListItemGrid", oParam) Then
            m_err.CheckExecIsOk(dba, ToString())
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the four columns of the current row only; moving the recordset is left to the caller's
    ''' loop.
    ''' </summary>
    Public Sub SetPropFromRs(ByVal rs As IESRecordset)

        'renvoie l'objet complété

        Me.Init(rs.fieldsInt("ListItemId"),  rs.fieldsInt("TabId"),
                rs.fieldsInt("FldId"), rs.fieldsInt("FldIndex"))

    End Sub

    ''' <summary>
    ''' Looks up the view row whose RtfId equals rtfId and joins DtName and FldName with a dot, so
    ''' Orders and Total give "Orders.Total". With no matching row it still returns True and leaves
    ''' fullName as the caller passed it. Database errors and exceptions give False with m_err set.
    ''' </summary>
    Private Function GeRtfsFullName(ByVal rtfId As Integer, ByRef fullName As String) As Boolean
        Try
            Me.m_err.Reset()

            Dim rs As CLDBCommon.IESRecordset
            Dim oParam As New CLDBCommon.cESParams

            oParam.SetInt(0, "RtfId", rtfId)
            rs = m_oDba.SelectTable("ES_v_RTFS", "DtName,FldName", oParam)

            If Not m_err.CheckExecIsOk(m_oDba, ToString) Then
                Return False
            End If

            If rs.eof = True Then
                Return True
            End If

            fullName = rs.fieldsText("DtName", "") & "." & rs.fieldsText("FldName", "")
            Return True
        Catch ex2 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex2)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' This is the inverse of GeRtfsFullName. Splitting on dots keeps only the first two parts, so
    ''' "A.B.C" searches DtName A and FldName B, and the ids come from the first matching row. An
    ''' empty name or no match returns True with both ids untouched. A name without a dot makes
    ''' name(1) throw, which the catch turns into error -1 and False.
    ''' </summary>
    Private Function getRtfIdByFullName(ByVal fullName As String, ByRef rtfId As Integer,
                                     ByRef rttId As Integer) As Boolean
        Try
            Me.m_err.Reset()

            If fullName Is Nothing Or (fullName = "") Then Return True

            Dim name As String() = fullName.Split(CChar("."))

            Dim oParam As New CLDBCommon.cESParams
            oParam.SetText(0, "DtName", name(0))
            oParam.SetText(1, "FldName", name(1))

            Dim rs As CLDBCommon.IESRecordset

            rs = m_oDba.SelectTable("ES_v_RTFS", "RttId,RtfId", oParam)

            If Not m_err.CheckExecIsOk(m_oDba, ToString) Then
                Return False
            End If

            If rs.eof = True Then
                Return True
            End If

            rtfId = rs.fieldsInt("RtfId")
            rttId = rs.fieldsInt("RttId")

            Return True
        Catch ex2 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex2)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' There is no update path: each call inserts a new row through Add and then commits the
    ''' transaction on m_oDba.
    ''' </summary>
    Public Function Save() As Boolean
        'insert seulement
        'renvoie False si erreur

        Try
            Me.m_err.Reset()

            If Not Me.Add(m_oDba) Then Return False

            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba, ToString())
                Return False
            End If

            Return True
        Catch ex2 As System.Runtime.InteropServices.COMException
            Me.m_err.SetError(ex2)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function


    Public Function ToXml(ByRef xml As String) As Boolean

        Try
            Dim parentElement As System.Xml.XmlElement
            Dim oXmlDoc As System.Xml.XmlDocument
            Dim xmlOnj As String = ""

            oXmlDoc = New System.Xml.XmlDocument()

            ' The field id is used as the RtfId. An unknown id still succeeds and writes an empty
            ' FullName.
            If Not GeRtfsFullName(Me.FldId, xmlOnj) Then
                Me.m_err.SetError(Me.ErrNumber, Me.ErrDescription, "")
                Return False
            End If

            parentElement = oXmlDoc.CreateElement("MbListItemGrid")
            With parentElement
                ' Only FldIndex and FullName are written. ListItemId comes from the importing
                ' caller, and TabId is recovered from the view on import.
                .SetAttribute("FldIndex", Me.FldIndex)
                .SetAttribute("FullName", xmlOnj)
            End With

            xml = parentElement.OuterXml

            Return True
        Catch ex2 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex2)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function

    Public Function FromXml(ByRef node As System.Xml.XmlElement, ByVal listItemId As Integer) As Boolean

        Try
            If node Is Nothing Then Return True

            Dim fullName As String = ""
            Dim rtfId As Integer = 0
            Dim rttId As Integer = 0

            fullName = node.GetAttribute("FullName")

            ' An empty or unmatched FullName leaves rtfId and rttId at 0, and the row is then
            ' saved with those zeros.
            If Not getRtfIdByFullName(fullName, rtfId, rttId) Then Return False

            Me.m_iListItemId = listItemId
            ' A missing FldIndex attribute gives "". CInt of that throws, which ends in error -1
            ' before anything is saved.
            Me.m_iFldIndex = CInt(node.GetAttribute("FldIndex"))
            Me.m_iTabId = rttId
            Me.m_iFldId = rtfId

            If Not Save() Then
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
