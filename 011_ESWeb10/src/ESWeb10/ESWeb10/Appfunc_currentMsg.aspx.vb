Option Strict Off
Option Explicit On

Imports CESIM
Imports System.Net.Sockets
Imports System.Threading

Namespace ESWeb10.ESWeb10
Partial Public Class Appfunc_currentMsg

    Inherits ESBasePage
    ''' <summary>
    ''' Format template for the workflow link: {0} repref, {1} rcId, {2} wiId, {3} aepUrl, {4} tid1,
    ''' {5} canWatchWfProc.
    ''' </summary>
    Protected m_sUrl As String = "../Appfunc/main.aspx?repref={0}&rcId={1}&wiId={2}&aepUrl={3}&tid1={4}&canWatchWfProc={5}&isReadOnly=0&dowi=1"
    Protected m_sAepUrl As Object = "../Main/todolist.aspx"
    '即时通讯连接
    Private m_oLocalClient As Socket
    '接收消息的线程 
    Private m_oGetMessageFromServer As Thread
    '消息XML
    Private m_oXML As New System.Xml.XmlDocument()
    '生成消息Key的随机数
    Private m_oRandm As New Random()
    ''' <summary>
    ''' The receiver threads add to a session's DicMsg, and GetImMsg takes and clears it, under this lock.
    ''' </summary>
    Friend Shared ReadOnly m_oDicMsgLock As New Object()


    ''' <summary>
    ''' Without a session connection the response is ended, so nothing is rendered or connected.
    ''' </summary>
    Protected Sub Page_Load1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("conn") Is Nothing Then '会话超时
            Response.End()
            Exit Sub
        End If
        Try


            If Not IsPostBack Then
                ' The socket is kept in the session so the connection and receiver thread are
                ' created once per session. If IM is off or the connection fails, Nothing is
                ' stored and the attempt repeats on the next load, as it does once the stored
                ' socket has been closed.
                If Session("ImSocket") Is Nothing OrElse Not CType(Session("ImSocket"), Socket).Connected Then
                    ' ConnIm leaves m_oLocalClient as Nothing when IM is disabled, no server name
                    ' is set, or the connection fails.
                    ConnIm()
                    ' With no socket, the send inside NotifyLogin throws and the exception is
                    ' swallowed, so the load goes on.
                    NotifyLogin()
                    Session("ImSocket") = m_oLocalClient
                End If

                Dim sGetExistsMsgScript As String = "GetImMsg()"
                ' Registered only on the first load, so messages already collected in the session
                ' are fetched as soon as the page opens.
                innerScript(Me, sGetExistsMsgScript, "JavaScript", "showMsgClientScript", False, 0)
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' 连接IM服务
    ''' </summary>
    Private Sub ConnIm()
        '判断是否启用IM
        Dim oSystemSettingRepo As New ESSysSettingRepo()
        ' The IM setting is read through the caller's core state, so this must run after the
        ' session's connection exists.
        oSystemSettingRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim oImSetting As ESImSetting = oSystemSettingRepo.GetIm()
        If oImSetting Is Nothing Then
            Exit Sub
        Else
            If oImSetting.UseIm = False Then
                Exit Sub
            End If
        End If

        Dim sServer As String = Session("ServerName")

        If String.IsNullOrEmpty(sServer) Then
            Exit Sub
        End If

        ' The port is chosen per server name by the IM setting, and the server name comes from the
        ' session.
        Dim sPort As Integer = oImSetting.GetConnPort(sServer)
        Me.m_oLocalClient = ESIMC_SocketConn.Conn(sServer, sPort)
        If Me.m_oLocalClient Is Nothing Then
            Exit Sub
        End If

        '创建本地的监听，接收来自服务端的消息 , 建立一个接收消息的线程
        Me.m_oGetMessageFromServer = New Thread(New ThreadStart(AddressOf GetMessageFromServer))
        ' As a background thread it does not keep the process alive once the request ends.
        Me.m_oGetMessageFromServer.IsBackground = True
        Me.m_oGetMessageFromServer.Start()
    End Sub

    ''' <summary>
    ''' 从服务端接收消息
    ''' </summary>
    Private Sub GetMessageFromServer()
        Try
            Dim remindAccept As String = ""
            Dim decoder As System.Text.Decoder = System.Text.Encoding.UTF8.GetDecoder()
            ' remindAccept carries the unfinished tail of earlier reads, so a message split across
            ' reads is joined. A Receive of 0 bytes means the server closed the link. Either that
            ' or any exception ends the loop and releases the socket.
            While (True)
                Dim strMsg As String = ""
                ' An upper bound of 4096 gives a 4097-byte buffer.
                Dim Recbuffer As Byte() = New Byte(4096) {}

                '接收由远程主机发送的数据。
                Dim intRec As Integer
                '接收一次消息，说明和服务器的连接有效
                intRec = Me.m_oLocalClient.Receive(Recbuffer)
                '通过返回的接收数据的字节数判断连接是否断开
                '判断服务器是否已断联, 服务端就会关闭, 接收到0字节的消息
                If intRec = 0 Then
                    '连接断开
                    Me.SocketDispose()
                    Exit While
                End If

                ' Sized for the worst case of intRec bytes. The decoder keeps an incomplete
                ' multi-byte sequence from one read and finishes it on the next, so split
                ' characters survive.
                Dim chars(System.Text.Encoding.UTF8.GetMaxCharCount(intRec) - 1) As Char
                Dim recmsg As String = New String(chars, 0, decoder.GetChars(Recbuffer, 0, intRec, chars, 0))
                remindAccept += recmsg
                ' Whatever UnPack returns is the leftover that has no closing tag yet, kept for
                ' the next read.
                remindAccept = UnPack(remindAccept)
            End While
        Catch ex As Exception
            '关闭，释放所有socket资源
            Me.SocketDispose()
        End Try
    End Sub

    ''' <summary>
    ''' 通过socket获取一段消息
    ''' </summary>
    Private Function UnPack(ByVal orgStr As String) As String
        ' Text before the first "<Message>" is dropped once a full message is cut. The constant 10
        ' below is the length of "</Message>".
        Dim iBegin As Integer = orgStr.IndexOf("<Message>")
        Dim iEnd As Integer = orgStr.IndexOf("</Message>")
        Dim strMsg As String
        Do While Not (iBegin = -1) AndAlso Not (iEnd = -1)
            ' Example: for "xx<Message>a</Message><Mes", iBegin is 2 and iEnd is 12, so 20
            ' characters give "<Message>a</Message>". The remainder "<Mes" is returned.
            strMsg = orgStr.Substring(iBegin, iEnd - iBegin + 10)
            '从一段消息中分割出一个消息,并送到消息
            Me.SaveMsg2Session(strMsg)
            orgStr = orgStr.Substring(iEnd + 10)
            '函数继续进入循环
            iBegin = orgStr.IndexOf("<Message>")
            iEnd = orgStr.IndexOf("</Message>")
        Loop
        Return orgStr
    End Function


    Private Sub SaveMsg2Session(ByVal msg As Object)
        Try
            If String.IsNullOrEmpty(CStr(msg)) Then Exit Sub
            Me.m_oXML.LoadXml(CStr(msg))
            Dim xmlRoot As System.Xml.XmlElement = m_oXML.DocumentElement
            Dim msgInfo As New cMsgInfoNew()
            msgInfo.FromXml(xmlRoot.OuterXml)
            Dim sWflowUrl As String
            If msgInfo.MsgInfo.SourceType = CESEnum_ImQSourceType.AppfuncMsg OrElse msgInfo.MsgInfo.SourceType = CESEnum_ImQSourceType.WflowMsg OrElse msgInfo.MsgInfo.SourceType = CESEnum_ImQSourceType.TSMsg Then
                Dim sToDoId As String = msgInfo.MsgInfo.SourceId
                Dim oESM As New cESM
                oESM.Connect(thisConn.m_stateForEsCore3, "", "")
                '取得todoInfo
                Dim sTodoInfo As String = oESM.GetToDoInfo(sToDoId, thisConn.m_stateForEsCore3.loginInfo.userId)
                Dim sAryInfo() As String = sTodoInfo.Split("_")

                sWflowUrl = String.Format(Me.m_sUrl, sAryInfo(4), sAryInfo(0), sAryInfo(1), Me.m_sAepUrl, sAryInfo(3), sAryInfo(2))
            Else
                Dim oRandm As Random = Me.m_oRandm
                ' With Option Strict Off the random integer becomes a string key. If it repeats an
                ' existing key, Add throws and the message is lost.
                sWflowUrl = oRandm.Next()
                '取一个随机数，用来做Key
            End If

            SyncLock m_oDicMsgLock
                Dim dicMsg As Dictionary(Of String, String) = CType(Session("DicMsg"), Dictionary(Of String, String))
                If dicMsg Is Nothing Then
                    dicMsg = New Dictionary(Of String, String)
                End If
                ' The stored value is "(time)sender:|||body". The "|||" separates the header from
                ' the body.
                Dim sClientMsg As String = "(" & System.DateTime.Now.ToLongTimeString & ")" & msgInfo.MsgInfo.FromDisp & ":"
                '加入消息并保存
                dicMsg.Add(sWflowUrl, sClientMsg & "|||" & msgInfo.MsgInfo.Body)
                ' Storing the dictionary back covers the case where it was just created.
                Session("DicMsg") = dicMsg
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' 关闭，释放所有socket资源
    ''' </summary>
    Private Sub SocketDispose()
        ' Errors during shutdown are ignored so cleanup never throws to the receiver loop.
        Try
            ' 确保和Im服务器的连接断开
            If Not Me.m_oLocalClient Is Nothing Then
                If Me.m_oLocalClient.Connected Then
                    Me.m_oLocalClient.Shutdown(SocketShutdown.Both)
                End If
                Me.m_oLocalClient.Close()
            End If
            If Not m_oGetMessageFromServer Is Nothing Then
                ' The receiver thread is aborted after the socket is closed. When the receiver
                ' itself called this, it aborts its own thread.
                Me.m_oGetMessageFromServer.Abort()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' 通知im服务, 我上线了
    ''' </summary>
    Private Sub NotifyLogin()
        Dim oInfo As cMsgInfoNew = Me.MakeInfo(CESEnum_IMesop.Login, "")
        Me._SendMsg2GalteNia(oInfo.ToXml)
    End Sub

    ''' <summary>
    ''' 用户信息
    ''' </summary>
    Private Function MakeInfo(ByVal op As CESEnum_IMesop, Optional ByVal stopSesIds As String = "") As cMsgInfoNew
        ' Fills the sender identity from the current login state. With the default empty
        ' stopSesIds, NotifyLogin sends a plain login.
        Dim oMsgInfo As New cMsgInfoNew
        With oMsgInfo
            With .UserInfo
                .SessionId = thisConn.m_stateForEsCore3.loginInfo.sesId
                .Uid = thisConn.m_stateForEsCore3.loginInfo.userId
                .Server = thisConn.m_stateForEsCore3.server
                .Db = thisConn.m_stateForEsCore3.db
                .UserLogin = thisConn.m_stateForEsCore3.loginInfo.userLogin
                .UserName = thisConn.m_stateForEsCore3.loginInfo.userName
                .IsIm = False
            End With
            With .MsgInfo
                .ESop = op
                .StopSesIds = stopSesIds
            End With
        End With
        Return oMsgInfo
    End Function

    ''' <summary>
    ''' 向服务器发起消息
    ''' </summary>
    Private Sub _SendMsg2GalteNia(ByVal msg As String)
        ' Sent as UTF-8 to match the receiving decoder. Send failures, including having no socket,
        ' are silently ignored.
        Try
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(msg)
            Me.m_oLocalClient.Send(bytes)
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
