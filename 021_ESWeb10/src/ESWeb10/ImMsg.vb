Option Strict On
Option Explicit On
Imports System.Xml
Imports CLDBCommon

Namespace ESWeb10
Partial Public Class ImMsg
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Enum CESEnum_IMesop
        esopNone = 0                '无动作
        esopLogin = 1               '用户登录
        esopLogout = 2              '用户退出登录
        esopSubmitWi = 3            '工作递交
        esopDelWi = 4               '工作撤回
        esopSchChange = 5           '任务分工变化
        esopSesTerminate = 6        '节点登录断开
        esopServiceStop = 7         '后台服务停止
        esopSessionTimeout = 8      '登录超时
        esopTerminateIP = 9         '中止指定ip上的节点，意味着同时断开socket
        esopUntreadWi = 10          '将已读消息设置为未读
    End Enum
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Enum CESEnum_IMmsgType
        msgGeneral = 0                      '通用文本消息
        msgEsop = 1                         '动作
    End Enum
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public tag As String
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public msgType As CESEnum_IMmsgType
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public fromJid As String
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public fromDisp As String                           '发送者显示名字，我们规定少用utc，所以这里的名字也不可能在服务器上被更改，但从状态上我们可以选择显示是否登录
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public toJid As String                              '接收者Jid
#End If
    '以上是xml标签的属性专用或者主要属性
    '以下是xml标签内容
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public subject As String                            '主题，比如在im里，我们一般显示body头多少个字作为list显示的内容
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public body As String                               '具体的消息文字信息，或者操作指令的nv
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public esop As CESEnum_IMesop                       '【esop=0】操作码,
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public esRcId As String                             '【esop=0】
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public esWiId As String                             '【esop=0】
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public backWi As String                         '【esop=0】操作的回退wi，对于递交操作，标明前序的工作history wi，否则为空
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public stopSesIds As String                             '【esop=6】，哪个session终止，以逗号隔开
#End If

    Public Sub New()

    End Sub


#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function ToXml() As String
        Dim docX As New XmlDocument
        Dim root As XmlElement
        Dim ele As XmlElement
        ' Any failure, such as an empty tag, makes this return "" instead of throwing.
        On Error GoTo L1
        root = CType(docX.CreateElement(tag), XmlElement)

        With root
            ' CStr of an enum gives its number, so type is written as "1", not "msgEsop".
            .SetAttribute("type", CStr(msgType))
            .SetAttribute("fromJid", fromJid)
            .SetAttribute("fromDisp", fromDisp)
            .SetAttribute("toJid", toJid)
        End With

        ele = CType(docX.CreateElement("Es"), XmlElement)
        With ele
            .SetAttribute("RcId", esRcId)
            .SetAttribute("WiId", esWiId)
            ' The action code goes in the element text as a number, while ids go in attributes.
            .InnerText = CStr(esop)
            .SetAttribute("backWi", backWi)
            .SetAttribute("stopSesIds", stopSesIds)
        End With
        root.AppendChild(ele)

        ele = CType(docX.CreateElement("Subject"), XmlElement)
        ele.InnerText = subject
        root.AppendChild(ele)

        ele = CType(docX.CreateElement("Body"), XmlElement)
        ele.InnerText = body
        root.AppendChild(ele)

        Return root.OuterXml

L0:
        ele = Nothing
        root = Nothing
        Exit Function

L1:
        ToXml = ""
        Resume L0
    End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Sub SendWiMsg2ESServer(thisConn As ESWeb10.connInfo, wiIds As String)
        ' An empty list sends nothing. Any error while building or sending is swallowed, so the
        ' caller is never told the message failed.
        If (String.IsNullOrEmpty(wiIds)) Then Return
        Try
            Dim msg As String = GetWiMsg2ESServer(thisConn, wiIds)
            Using dep As New DBAgent
                ' The agent address is "server:port" from the connection state.
                dep.Init(thisConn.m_stateForEsCore3.server + ":" + CStr(thisConn.m_stateForEsCore3.port), "", False, Nothing)
                dep.SendMsg(msg)
            End Using
        Catch ex As Exception
        End Try
    End Sub
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function GetWiMsg2ESServer(thisConn As ESWeb10.connInfo, wiIds As String) As String
        If (String.IsNullOrEmpty(wiIds)) Then Return ""
        ' This overwrites the shared fields on Me. backWi and stopSesIds are not set here, so
        ' values left from an earlier call appear in the XML.
        With Me
            .tag = CESDefine.cImMsgRoot
            .msgType = CESEnum_IMmsgType.msgEsop
            .fromJid = conJid(CStr(thisConn.m_stateForEsCore3.loginInfo.userId), thisConn.m_stateForEsCore3.server, thisConn.m_stateForEsCore3.db, thisConn.m_stateForEsCore3.loginInfo.sesId, "", 0)
            .fromDisp = thisConn.m_stateForEsCore3.loginInfo.userName
            .esop = ImMsg.CESEnum_IMesop.esopSubmitWi
            .esRcId = ""
            .esWiId = wiIds
            .subject = ""
            .body = ""
        End With
        Return Me.ToXml()
    End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Sub SendSesTerminateMsg2ESServer(thisConn As ESWeb10.connInfo, sesIds As String)
        If (String.IsNullOrEmpty(sesIds)) Then Return
        Try
            With Me
                .tag = CESDefine.cImMsgRoot
                .msgType = CESEnum_IMmsgType.msgEsop
                .fromJid = conJid(CStr(thisConn.m_stateForEsCore3.loginInfo.userId), thisConn.m_stateForEsCore3.server, thisConn.m_stateForEsCore3.db, thisConn.m_stateForEsCore3.loginInfo.sesId, "", 0)
                .fromDisp = thisConn.m_stateForEsCore3.loginInfo.userName
                .esop = ImMsg.CESEnum_IMesop.esopSesTerminate
                .esRcId = ""
                .esWiId = ""
                .subject = ""
                .body = ""
                ' Session ids are comma separated. esWiId is cleared, but backWi keeps any earlier
                ' value.
                .stopSesIds = sesIds
            End With

            Using dep As New DBAgent
                dep.Init(thisConn.m_stateForEsCore3.server + ":" + CStr(thisConn.m_stateForEsCore3.port), "", False, Nothing)
                dep.SendMsg(Me.ToXml())
            End Using


        Catch ex As Exception
        End Try

    End Sub
#End If

    ''' <summary>
    ''' Server is added only when db is set, and ip:port only when sesId is set. Example: uid "7",
    ''' server "s", db "d", sesId "42" gives "7@s/d/42"; with db empty it gives "7@/42". An empty
    ''' uid drops the "@".
    ''' </summary>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared Function conJid(uid As String, server As String, Optional db As String = "", Optional sesId As String = "", Optional ip As String = "", Optional localPort As Long = 0) As String
        Dim res As String = ""
        If uid <> "" Then res = uid + "@"

        If (db <> "") Then
            res = res + server + "/" + db
        End If

        If sesId <> "" Then
            res = res + "/" + sesId

            If (ip <> "") Then
                res = res + "/" + ip + ":" + CStr(localPort)
            End If

        End If

        conJid = res

    End Function
#End If


End Class
End Namespace
