' Builds Hashtable payloads for sending. DataMessages collects message and work-item id pairs
' through AddItem, and its ToJson turns each entry into its own table under "List", next to
' "LastQryTime". DataOpenLinkToMb packs a link type, URL and id into one table, and both share the
' IClassSendToMb contract.
Imports ESBasic
Imports ESBasic.Helpers
Imports ESBasic.Loggers


Namespace ESWeb10
    Public Class DataMessages
        Implements IClassSendToMb

        Public Class DataMessage
            Implements IClassSendToMb
            Public Sub New(ByVal paraMsg As String, ByVal paraWiId As String)
                Me.msg = paraMsg
                Me.wiId = paraWiId
            End Sub
            Public Function ToJson() As Collections.Hashtable Implements IClassSendToMb.ToJson
                Dim hs As New Collections.Hashtable

                hs.Add("Msg", Me.msg)
                hs.Add("WiId", Me.wiId)

                Return hs
            End Function

            Public msg As String
            Public wiId As String

        End Class

        Public Sub New()
        End Sub

        ''' <summary>
        ''' An omitted wiId becomes an empty string, so every entry still carries a "WiId" key.
        ''' </summary>
        Public Sub AddItem(ByVal msg As String, Optional ByVal wiId As String = "")
            Me.list.Add(New DataMessage(msg, wiId))
        End Sub

        'sObj:DataMessages
        '{
        '    List:
        '    [
        '        {
        '            Msg:
        '            WiId:
        '        },...

        '    ],
        ' "LastQryTime":
        '}
        Public Function ToJson() As Collections.Hashtable Implements IClassSendToMb.ToJson
            Dim htResult As New Collections.Hashtable
            Dim listTmp As New ArrayList
            For i As Integer = 0 To Me.list.Count - 1
                ' Each element is cast to IClassSendToMb, so an object added straight to the
                ' public list without that interface throws InvalidCastException here.
                listTmp.Add(CType(Me.list.Item(i), IClassSendToMb).ToJson())

            Next

            htResult.Add("List", listTmp)
            ' Nothing in this class assigns lastQryTime, so it stays Nothing unless a caller sets
            ' it.
            htResult.Add("LastQryTime", Me.lastQryTime)
            Return htResult
        End Function

        ''' <summary>
        ''' Entries keep insertion order, and ToJson emits them in that order; an empty list yields
        ''' an empty "List".
        ''' </summary>
        Public list As New System.Collections.ArrayList
        Public lastQryTime As String

    End Class


    Public Class DataOpenLinkToMb
        Implements IClassSendToMb

        Public Function ToJson() As Collections.Hashtable Implements IClassSendToMb.ToJson
            Dim htResult As New Hashtable
            htResult.Add("LinkType", Me.iLinkType)
            htResult.Add("sUrl", Me.sUrl)
            htResult.Add("sRtId", Me.sRtId)

            Return htResult
        End Function

        Public iLinkType As Enum_LinkType
        Public sUrl As String
        Public sRtId As String

    End Class
End Namespace
