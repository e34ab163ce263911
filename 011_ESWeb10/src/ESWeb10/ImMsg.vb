' Holds an IM-style message that carries an ES operation, turns it into XML, and sends it to the
' ES server through DBAgent. Callers set the public fields, or let the Get/Send helpers set them,
' and then ToXml builds <tag type from fromDisp to><esop ...>op</esop><subject/><body/></tag>.
' conJid builds the address strings used in the from field. The Send methods swallow every
' exception, so callers get no report of a failed send.
Imports CLDBCommon

Imports System.Xml

Namespace ESWeb10
    ''' <summary>
    ''' 用于实现模拟ES的通过IM的消息的传递
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Class ImMsg
        ''' <summary>
        ''' Used as the name of the root element; a name that XML rejects makes ToXml return "".
        ''' </summary>
        Public tag As String
        Public msgType As CESEnum_IMmsgType
        Enum CESEnum_IMmsgType
            msgGeneral = 0  '一般消息
            msgEsop = 1     'ES操作 该类型下 esop有效
        End Enum

        Public fromJid As String
        Public fromDisp As String
        Public toJid As String
        Public subject As String  'ES操作类型
        Public body As String     '操作返回结果


        ''' <summary>
        ''' Written as its numeric value in the esop element's text, for example esopSubmitWi
        ''' becomes "3".
        ''' </summary>
        Public esop As CESEnum_IMesop
        Public esRcId As String
        Public esWiId As String
        Public backWi As String
        Public stopSesIds As String

        Enum CESEnum_IMesop
            esopNone = 0
            esopLogin = 1   '登录
            esopLogout = 2  '注销
            esopSubmitWi = 3 '提交流程
            esopDelWi = 4   '删除流程
            esopSchChange = 5 '日历发生改变
            esopSesTerminate = 6 '会话终止
            esopServiceStop = 7 'ES服务断开
            esopSessionTimeout = 8 '会话超时
            esopTerminateIP = 9 'ES终止ip
            esopUntreadWi = 10 '作废流程
        End Enum
        Public Function ToXml() As String
            Dim xmldoc As New XmlDocument
            Dim xmlele As XmlElement
            Dim xmlroot As XmlElement
            '生成根节点
            On Error GoTo L1
            ' Any error jumps to L1, which sets the result to "" and resumes at L0 to release
            ' references and exit. A successful run returns before reaching L0.
            xmlroot = xmldoc.CreateElement(Me.tag)
            With xmlroot
                ' Enum fields are written as numbers, for example msgEsop becomes "1".
                .SetAttribute("type", msgType)
                .SetAttribute("from", fromJid)
                .SetAttribute("fromDisp", fromDisp)
                .SetAttribute("to", toJid)
            End With
            xmlele = xmldoc.CreateElement("esop")
            With xmlele
                .SetAttribute("rcId", esRcId)
                .SetAttribute("wiId", esWiId)
                .InnerText = esop
                .SetAttribute("backWi", backWi)
                .SetAttribute("stopSesIds", stopSesIds)
            End With
            xmlroot.AppendChild(xmlele)
            xmlele = xmldoc.CreateElement("subject")
            xmlele.InnerText = subject
            xmlroot.AppendChild(xmlele)
            xmlele = xmldoc.CreateElement("body")
            xmlele.InnerText = body
            xmlroot.AppendChild(xmlele)
            Return xmlroot.OuterXml
L0:
            xmlele = Nothing
            xmlroot = Nothing
            Exit Function
L1:
            ToXml = ""
            Resume L0
        End Function

        ''' <summary>
        ''' 代理发送提交流程指令到esServer，该方法只在web下使用，用于通知服务器可以进行流程调度
        ''' </summary>
        ''' <param name="thisConn"></param>
        ''' <param name="wiIds">需要提交的流程号，以';'分割</param>
        ''' <remarks></remarks>
        Public Sub SendWiMsg2ESServer(ByVal thisConn As ESWeb10.connInfo, ByVal wiIds As String)
            ' An empty id list sends nothing.
            If String.IsNullOrEmpty(wiIds) Then Exit Sub

            Try

                Dim msg As String = GetWiMsg2ESServer(thisConn, wiIds)

                Dim ides As New DBAgent

                Using ides
                    ' The agent is initialised with "server:port" taken from the connection state,
                    ' and Using disposes it once the message is sent.
                    ides.Init(thisConn.m_stateForEsCore3.server & ":" & thisConn.m_stateForEsCore3.port, , False)
                    ides.SendMsg(msg)
                End Using

            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Overwrites this instance's fields. Fields it does not set, such as toJid, backWi and
        ''' stopSesIds, keep whatever they held before, and those values appear in the XML.
        ''' </summary>
        Public Function GetWiMsg2ESServer(ByVal thisConn As ESWeb10.connInfo, ByVal wiIds As String) As String
            If String.IsNullOrEmpty(wiIds) Then Return ""

            With Me
                .tag = "message"
                .msgType = CESEnum_IMmsgType.msgEsop
                ' The from address is built from the logged-in user, server, database and session
                ' id.
                .fromJid = ImMsg.conJid(thisConn.m_stateForEsCore3.loginInfo.userId, thisConn.m_stateForEsCore3.server, thisConn.m_stateForEsCore3.db, thisConn.m_stateForEsCore3.loginInfo.sesId)
                .fromDisp = thisConn.m_stateForEsCore3.loginInfo.userName
                .esop = CESEnum_IMesop.esopSubmitWi
                .esRcId = ""    '不需要传递rcId
                .esWiId = wiIds
                .subject = ""
                .body = ""
            End With

            Return ToXml()

        End Function

        ''' <summary>
        ''' 通知ESserver终止指定的会话 
        ''' </summary>
        ''' <param name="thisConn"></param>
        ''' <param name="sesIds">需要终止的会话id，以';'分割</param>
        ''' <remarks></remarks>
        Public Sub SendSesTerminateMsg2ESServer(ByVal thisConn As ESWeb10.connInfo, ByVal sesIds As String)
            If String.IsNullOrEmpty(sesIds) Then Exit Sub

            Try

                With Me
                    .tag = "message"
                    .msgType = CESEnum_IMmsgType.msgEsop
                    .fromJid = ImMsg.conJid(thisConn.m_stateForEsCore3.loginInfo.userId, thisConn.m_stateForEsCore3.server, thisConn.m_stateForEsCore3.db, thisConn.m_stateForEsCore3.loginInfo.sesId)
                    .fromDisp = thisConn.m_stateForEsCore3.loginInfo.userName
                    .esop = CESEnum_IMesop.esopSesTerminate
                    .esRcId = ""
                    .esWiId = ""
                    .subject = ""
                    .body = ""
                    ' The session ids to terminate go in the esop element's stopSesIds attribute;
                    ' rcId and wiId are cleared.
                    .stopSesIds = sesIds
                End With

                Dim ides As New DBAgent

                Using ides
                    ides.Init(thisConn.m_stateForEsCore3.server & ":" & thisConn.m_stateForEsCore3.port, , False)
                    ' Errors in building or sending the message are ignored, in the same way as
                    ' SendWiMsg2ESServer.
                    ides.SendMsg(Me.ToXml)
                End Using


            Catch ex As Exception

            End Try

        End Sub


        Shared Function conJid(ByVal uid As String, ByVal server As String, Optional ByVal db As String = "", Optional ByVal sesId As String = "", Optional ByVal ip As String = "", Optional ByVal localPort As Long = 0) As String
            conJid = ""
            Dim jid As String = ""

            If uid <> "" Then jid = uid & "@"
            If db <> "" Then jid = jid & server & "|" & db

            If sesId <> "" Then
                jid = jid & "/" & sesId
                If ip <> "" Then jid = jid & ":" & ip & ":" & localPort
            End If

            conJid = jid
        End Function

    End Class
End Namespace
