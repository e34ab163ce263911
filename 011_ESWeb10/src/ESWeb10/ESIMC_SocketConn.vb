' Opens a TCP connection to a host and port within three seconds, returning the connected socket
' or Nothing. Conn turns the server text into an IPv4 address, starts an asynchronous connect and
' blocks on a per-call ConnState until CallBackConn records the outcome and sets its event. A
' timeout or failed connect closes the socket, and any exception, such as a failed DNS lookup or
' an unparsable address, also ends in Nothing.
Imports System.Net.Sockets
Imports System.Net

Namespace ESWeb10
Public Class ESIMC_SocketConn

    Private Shared ReadOnly m_oTimeoutObject As New System.Threading.ManualResetEvent(False)
    Private Shared m_bConnSucc As Boolean = False

    Public Shared Function Conn(ByVal server As String, ByVal point As Integer) As Socket
        Try
            If ComputerHelper.IsLocalHost(server) Then
                server = "127.0.0.1"
            Else
                Dim ipAddress As System.Net.IPAddress
                If Not System.Net.IPAddress.TryParse(server, ipAddress) Then
                    ' A host name with no IPv4 address comes back unchanged, so the Parse below
                    ' throws and the catch returns Nothing.
                    server = GetIPAddress(server)
                End If
            End If
            Dim address As System.Net.IPAddress = System.Net.IPAddress.Parse(server)
            Dim endPoint As New System.Net.IPEndPoint(address, point)
            ' The socket is IPv4 only, matching the IPv4-only address resolution above.
            Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, _
                ProtocolType.Tcp)
            ' Each call gets its own event and result flag, so a signal or result from another
            ' call is not taken as the completion of this one.
            Dim state As New ConnState(socket)
            socket.BeginConnect(endPoint, New AsyncCallback(AddressOf CallBackConn), state)

            ' Waits at most 3000 ms. On timeout the result flag is not read and the socket is
            ' closed at once.
            If state.Done.WaitOne(3000, False) Then
                If state.Succ Then
                    Return socket
                End If
            End If
            socket.Close()
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Carries one connect attempt's socket, completion event and result between Conn and the
    ''' callback.
    ''' </summary>
    Private Class ConnState
        Public ReadOnly ConnSocket As Socket
        Public ReadOnly Done As New System.Threading.ManualResetEvent(False)
        Public Succ As Boolean
        Public Sub New(ByVal s As Socket)
            ConnSocket = s
        End Sub
    End Class

    Private Shared Sub CallBackConn(ByVal res As IAsyncResult)
        Dim state As ConnState = TryCast(res.AsyncState, ConnState)
        Try
            If Not (state Is Nothing) Then
                ' Success is taken from Connected. If reading it throws, the exception is
                ' swallowed and Succ stays False.
                state.Succ = state.ConnSocket.Connected
            End If
        Catch ex As Exception
        Finally
            ' Runs in Finally so the waiting Conn wakes even when reading the socket fails.
            If Not (state Is Nothing) Then
                state.Done.Set()
            End If
        End Try
    End Sub

    Private Shared Function GetIPAddress(ByVal hostname As String) As String
        Dim host As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(hostname)
        ' Takes the first IPv4 entry in the order DNS returns them.
        For Each ip As System.Net.IPAddress In host.AddressList
            If ip.AddressFamily = AddressFamily.InterNetwork Then
                Return ip.ToString()
            End If
        Next
        Return hostname
    End Function
End Class


End Namespace
