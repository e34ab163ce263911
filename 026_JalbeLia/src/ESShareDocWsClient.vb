Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' One open case's connection to the co-editing server (ESShareDocHelper keeps one per case): JSON messages over a web
''' socket at the server's URL (ESShareDocSetting.GetShareDocServerUrl), each with its "op" (open, openEnd, saveBegin,
''' saveCancel, saveEnd, close) and the case's rcId. Updates that the server pushes ({"updId", "updStack"}) are handed to
''' the case book through applyUpdStack. Written from ESShareDocHelper's calls.
''' </summary>
Public Class ESShareDocWsClient
    Private m_oWs As ClientWebSocket
    Private m_sRcId As String
    Private m_applyUpdStack As PubDelegate.dl_3(Of String, Integer, String)
    Private m_oSaveAnswer As TaskCompletionSource(Of Boolean)

    Public Function OnCaseOpen(url As String, rcId As String, sesId As String, authToken As String, applyUpdStack As PubDelegate.dl_3(Of String, Integer, String)) As Boolean
        m_sRcId = rcId
        m_applyUpdStack = applyUpdStack
        m_oWs = New ClientWebSocket()
        m_oWs.ConnectAsync(New Uri(url), CancellationToken.None).Wait()
        Send(New JObject From {{"op", "open"}, {"sesId", sesId}, {"token", authToken}})
        Tasks.Task.Run(AddressOf Receive)
        Return True
    End Function

    Public Sub OnCaseOpenEnd()
        Send(New JObject From {{"op", "openEnd"}})
    End Sub

    ''' <summary>Asks the server for the right to save; True when it grants it.</summary>
    Public Function OnCaseSaveBegin() As Boolean
        m_oSaveAnswer = New TaskCompletionSource(Of Boolean)
        Send(New JObject From {{"op", "saveBegin"}})
        Return m_oSaveAnswer.Task.Wait(30000) AndAlso m_oSaveAnswer.Task.Result
    End Function

    Public Sub OnCaseSaveCancel()
        Send(New JObject From {{"op", "saveCancel"}})
    End Sub

    Public Sub OnCaseSaveEnd(updId As Integer, updStack As String)
        Send(New JObject From {{"op", "saveEnd"}, {"updId", updId}, {"updStack", updStack}})
    End Sub

    Public Sub OnCaseClose()
        Send(New JObject From {{"op", "close"}})
        m_oWs.CloseAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).Wait()
    End Sub

    Private Sub Send(msg As JObject)
        msg("rcId") = m_sRcId
        Dim bytes = Encoding.UTF8.GetBytes(msg.ToString(Newtonsoft.Json.Formatting.None))
        m_oWs.SendAsync(New ArraySegment(Of Byte)(bytes), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
    End Sub

    ''' <summary>Reads the server's messages until the socket closes: a save answer ({"op":"saveBegin","ok"}) or an
    ''' update of another editor.</summary>
    Private Sub Receive()
        Dim buf(65535) As Byte
        Dim text As New StringBuilder
        While m_oWs.State = WebSocketState.Open
            Dim r = m_oWs.ReceiveAsync(New ArraySegment(Of Byte)(buf), CancellationToken.None).Result
            If r.MessageType = WebSocketMessageType.Close Then Exit While
            text.Append(Encoding.UTF8.GetString(buf, 0, r.Count))
            If Not r.EndOfMessage Then Continue While
            Dim msg = JObject.Parse(text.ToString())
            text.Clear()
            If CStr(msg("op")) = "saveBegin" Then
                If m_oSaveAnswer IsNot Nothing Then m_oSaveAnswer.TrySetResult(CBool(msg("ok")))
            ElseIf msg("updStack") IsNot Nothing Then
                m_applyUpdStack(m_sRcId, CInt(msg("updId")), CStr(msg("updStack")))
            End If
        End While
    End Sub
End Class
