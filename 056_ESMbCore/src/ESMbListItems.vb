' Holds the items of one list, loads them by ListId from Es_MbListItem and moves them to and from
' XML as a group. Recordset rows become EsMbListItem objects in recordset order, and export nests
' each item's XML under an MbListItems element. Import hands each MbListItem child to
' EsMbListItem.FromXml, together with the target list id, tabs and stdList.
Option Explicit On

Imports ESCore
Imports CLDBCommon


Public Class EsMbListItems
    Inherits Bos(Of EsMbListItem)


    Public Sub New()
        MyBase.New(False, False)
    End Sub


    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb, False, False)
    End Sub

    Private Sub GetAllFromRs_(ByVal rs As IESRecordset)

        Dim mbListItem As EsMbListItem = Nothing

        ' Each item shares this collection's connection state and reads only the current row
        ' before the loop advances.
        Do While Not rs.eof
            mbListItem = New EsMbListItem(m_oConnState)
            mbListItem.SetPropFromRs(rs)
            Me.Add(mbListItem)
            rs.MoveNext()
        Loop
    End Sub

    ''' <summary>
    ''' The collection is cleared first. An empty result is a success that leaves the collection
    ''' empty.
    ''' </summary>
    Public Function GetByListId(ByVal ListId As Integer) As Boolean
        Try
            m_err.Reset()
            Me.Clear()

            Dim rs As CLDBCommon.IESRecordset
            Dim oParam As New CLDBCommon.cESParams

            oParam.SetInt(0, "ListId", ListId)

            rs = m_oDba.SelectTable("Es_MbListItem", "*", oParam)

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

    ''' <summary>
    ''' An empty collection gives an empty string. Each item's XML is parsed into one shared
    ''' document so its root can be appended to element. The result is the InnerXml of the
    ''' MbListItem wrapper, which is the MbListItems element itself.
    ''' </summary>
    Public Function ToXml(ByRef xml As String) As Boolean
        Try
            If Me.Count = 0 Then
                xml = ""
                Return True
            End If

            Dim parentElement As System.Xml.XmlElement
            Dim element As System.Xml.XmlElement
            Dim xmlOnj As String = ""
            Dim listItemsStr As String = ""
            Dim oXmlDoc As System.Xml.XmlDocument

            oXmlDoc = New System.Xml.XmlDocument()
            parentElement = oXmlDoc.CreateElement("MbListItem")

            element = oXmlDoc.CreateElement("MbListItems")

            For Each classItem As EsMbListItem In Me.List
                If Not classItem.ToXml(listItemsStr) Then
                    m_err.SetError(classItem.ErrNumber, classItem.ErrDescription, "")
                    Return False
                End If
                Call oXmlDoc.LoadXml(listItemsStr)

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
    ''' Only MbListItem children are imported, and each is saved by its own FromXml. The first
    ''' failure stops the loop, copies that item's error and returns False, leaving earlier items in
    ''' place. stdList defaults to Nothing and is passed on unchanged.
    ''' </summary>
    Public Function FromXml(ByRef node As System.Xml.XmlElement, ByVal iListId As Integer, tabs As ESRtTables,
                            Optional ByVal stdList As ESStdList = Nothing) As Boolean
        Try
            If node Is Nothing Then Return True

            ' Every child node must be an element, since a text or comment node fails this cast
            ' and ends in error -1.
            For Each childNode As System.Xml.XmlElement In node.ChildNodes
                If (childNode.Name = "MbListItem") Then
                    Dim mbListItem As New EsMbListItem(m_oConnState)

                    If Not mbListItem.FromXml(childNode, iListId, tabs, stdList) Then
                        m_err.SetError(mbListItem.ErrNumber, mbListItem.ErrDescription)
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
