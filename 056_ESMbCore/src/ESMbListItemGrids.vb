' Holds the grid rows of one list item, loads them by ListItemId and moves them to and from XML as
' a group. Loading turns each recordset row into an EsMbListItemGrid that shares this collection's
' connection state. Export calls each row's ToXml and nests the results under an MbListItemGrids
' element. Import builds and saves one EsMbListItemGrid per MbListItemGrid child, without adding
' it to this collection.
Option Explicit On

Imports ESCore
Imports CLDBCommon


Public Class EsMbListItemGrids
    Inherits Bos(Of EsMbListItemGrid)


    Public Sub New()
        MyBase.New(False, False)
    End Sub


    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb, False, False)
    End Sub

    ''' <summary>
    ''' Rows are added in recordset order, starting from the row the recordset is on.
    ''' </summary>
    Private Sub GetAllFromRs_(ByVal rs As IESRecordset)

        Dim mbListItemGrid As EsMbListItemGrid = Nothing

        Do While Not rs.eof
            mbListItemGrid = New EsMbListItemGrid(m_oConnState)
            mbListItemGrid.SetPropFromRs(rs)
            Me.Add(mbListItemGrid)
            rs.MoveNext()
        Loop
    End Sub

    ''' <summary>
    ''' The collection is cleared first, so a failed or empty query leaves it empty. A query with no
    ''' rows still counts as success.
    ''' </summary>
    Public Function GetByListItemId(ByVal listItemId As Integer) As Boolean
        Try
            m_err.Reset()
            Me.Clear()

            Dim rs As CLDBCommon.IESRecordset
            Dim oParam As New CLDBCommon.cESParams

            oParam.SetInt(0, "ListItemId", listItemId)

            rs = m_oDba.SelectTable("Es_MbListItemGrid", "*", oParam)

            If Not m_err.CheckExecIsOk(m_oDba, ToString) Then
                Return False
            End If

            If rs.eof = True Then
                Return True
            End If

            GetAllFromRs_(rs)

            Return True
        Catch ex2 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex2)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

    Public Function ToXml(ByRef xml As String) As Boolean
        Try
            ' An empty collection yields an empty string rather than an empty MbListItemGrids
            ' element.
            If Me.Count = 0 Then
                xml = ""
                Return True
            End If

            Dim parentElement As System.Xml.XmlElement
            Dim element As System.Xml.XmlElement
            Dim xmlOnj As String = ""
            Dim oXmlDoc As System.Xml.XmlDocument

            ' Each row's XML is loaded into this same document, so its root belongs to the
            ' document that owns element, as AppendChild requires. The outer MbListItemGrid
            ' element is a wrapper: its InnerXml is the MbListItemGrids element with one child per
            ' row.
            oXmlDoc = New System.Xml.XmlDocument()
            parentElement = oXmlDoc.CreateElement("MbListItemGrid")

            element = oXmlDoc.CreateElement("MbListItemGrids")

            For Each classItem As EsMbListItemGrid In Me.List
                If Not classItem.ToXml(xmlOnj) Then
                    m_err.SetError(classItem.ErrNumber, classItem.ErrDescription)
                    Return False
                End If
                Call oXmlDoc.LoadXml(xmlOnj)

                Dim root As System.Xml.XmlElement
                root = oXmlDoc.DocumentElement
                element.AppendChild(root)

            Next

            parentElement.AppendChild(element)

            xml = parentElement.InnerXml

            Return True
        Catch ex2 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex2)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Children with other names are skipped. Every child node must be an element, or the loop's
    ''' cast fails and ends in error -1. Rows are committed one by one, so on a failure the rows
    ''' before it stay saved.
    ''' </summary>
    Public Function FromXml(ByRef node As System.Xml.XmlElement, ByVal listItemId As Integer) As Boolean

        Try
            If node Is Nothing Then Return True

            For Each childNode As System.Xml.XmlElement In node.ChildNodes
                If (childNode.Name = "MbListItemGrid") Then
                    Dim mbListItemGrid As New EsMbListItemGrid(m_oConnState)

                    If Not mbListItemGrid.FromXml(childNode, listItemId) Then
                        m_err.SetError(mbListItemGrid.ErrNumber, mbListItemGrid.ErrDescription)
                        Return False
                    End If
                End If
            Next

            Return True
        Catch ex2 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex2)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function

End Class
