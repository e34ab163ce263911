Imports System.Net.Sockets
Imports System.Net

Namespace ESWeb10
Public Class ESIMC_SocketConn

    Private Shared ReadOnly m_oTimeoutObject As New System.Threading.ManualResetEvent(False)
    Private Shared m_bConnSucc As Boolean = False

    ''' <summary>
    ''' Returns a connected socket, or Nothing when resolving or connecting throws, or when no
    ''' connection is made within three seconds.
    ''' </summary>
    Public Shared Function Conn(ByVal server As String, ByVal point As Integer) As Socket
        Try
            If ComputerHelper.IsLocalHost(server) Then
                server = "127.0.0.1"
            Else
                Dim ipAddress As System.Net.IPAddress
                If Not System.Net.IPAddress.TryParse(server, ipAddress) Then
                    server = GetIPAddress(server)
                End If
            End If
            Dim address As System.Net.IPAddress = System.Net.IPAddress.Parse(server)
            Dim endPoint As New System.Net.IPEndPoint(address, point)
            Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, _
                ProtocolType.Tcp)
            m_bConnSucc = False
            ' Reset before BeginConnect so that a signal left by an earlier call is not taken as
            ' the completion of this one.
            m_oTimeoutObject.Reset()
            socket.BeginConnect(endPoint, New AsyncCallback(AddressOf CallBackConn), socket)

            ' WaitOne returns False after 3000 ms without a signal, which makes the method return
            ' Nothing.
            If m_oTimeoutObject.WaitOne(3000, False) Then
                If m_bConnSucc Then
                    Return socket
                End If
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Shared Sub CallBackConn(ByVal res As IAsyncResult)
        Try
            If Not (res.AsyncState Is Nothing) Then
                Dim socket As Socket = CType(res.AsyncState, Socket)
                m_bConnSucc = socket.Connected
            End If
        Catch ex As Exception
        Finally
            ' Set in Finally so the waiting Conn wakes even when reading the socket state throws.
            m_oTimeoutObject.Set()
        End Try
    End Sub

    Private Shared Function GetIPAddress(ByVal hostname As String) As String
        Dim host As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(hostname)
        For Each ip As System.Net.IPAddress In host.AddressList
            If ip.AddressFamily = AddressFamily.InterNetwork Then
                Return ip.ToString()
            End If
        Next
        ' With no IPv4 address the host name is returned unchanged, so IPAddress.Parse in Conn
        ' throws and Conn returns Nothing.
        Return hostname
    End Function
End Class


End Namespace
