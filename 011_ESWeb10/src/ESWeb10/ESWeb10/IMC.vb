' Sends a notice through a shared cIMA client when schedule data has changed. SendMsgOfSchChange
' picks the operation, SendMsg fills a chat message whose sender comes from the connection's login
' and session, and conJid builds that sender id.
Imports ESWebMsg.ESWebMsg
Imports ESWeb10.ESWeb10

Namespace ESWeb10.ESWeb10
Public Class IMC
    '2018-06-05 ESK-5143 发现库中权限已发生变化，通知其他相关人员刷新各自界面。
    Shared m_oIMA As New cIMA()
    Friend Shared Sub SendMsgOfSchChange(ByVal conn As connInfo)
        SendMsg(conn, CESEnum_IMesop.Schedule_change)
    End Sub
    Private Shared Sub SendMsg(ByVal conn As connInfo, ByVal esop As CESEnum_IMesop)
        Dim iMsg As New cMsgInfo()
        With iMsg
            .Tag = "message"
            .MsgType = CESEnum_IMmsgType.chatWithCase
            .FromJid = conJid(conn.m_stateForEsCore3.loginInfo.userId, conn.m_stateForEsCore3.server, conn.m_stateForEsCore3.db, conn.m_stateForEsCore3.loginInfo.sesId)
            .FromDisp = conn.m_stateForEsCore3.loginInfo.userName
            .ESop = esop
            .ESRcId = ""
            .ESWiId = ""
            .Subject = ""
            .Body = ""
            .BackWi = ""
            .StopSesIds = ""
        End With
        m_oIMA.SendMsg(conn.m_stateForEsCore3.server, conn.m_stateForEsCore3.port, iMsg)
    End Sub

    ''' <summary>
    ''' The id is built as uid@server|db/sesId. The server appears only when db is given. Example:
    ''' "u1", "srv", "d", "s9" give "u1@srv|d/s9". An ip part is added only with a session, and
    ''' SendMsg passes none.
    ''' </summary>
    Private Shared Function conJid(ByVal uid As String, ByVal server As String, Optional ByVal db As String = "", Optional ByVal sesId As String = "", Optional ByVal ip As String = "", Optional ByVal localPort As Long = 0) As String
        Dim ret As String
        ret = ""
        If uid <> "" Then
            ret = uid & "@"
        End If
        If db <> "" Then
            ret = ret & server & "|" & db
        End If
        If sesId <> "" Then
            ret = ret & "/" & sesId
            If ip <> "" Then
                ret = ret & ":" & ip & ":" & localPort
            End If
        End If
        Return ret
    End Function
End Class
End Namespace
