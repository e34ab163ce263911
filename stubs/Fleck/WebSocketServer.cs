// Stand-in for Fleck (the WebSocket server, not served): a server on a ws:// or wss:// location that
// hands every connection to the configuration callback. websocket-sharp (NuGet) does the protocol
// work; connections are taken on the path "/".
using System;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using WebSocketSharp;
using WebSocketSharp.Server;

namespace Fleck
{
    public interface IWebSocketConnection
    {
        Action OnOpen { get; set; }
        Action OnClose { get; set; }
        Action<string> OnMessage { get; set; }
        bool IsAvailable { get; }
        IWebSocketConnectionInfo ConnectionInfo { get; }
        void Send(string message);
        void Close();
    }

    public interface IWebSocketConnectionInfo
    {
        string ClientIpAddress { get; }
        int ClientPort { get; }
    }

    public class WebSocketServer
    {
        private readonly Uri location;
        private WebSocketSharp.Server.WebSocketServer server;

        public WebSocketServer(string location)
        {
            this.location = new Uri(location);
        }

        public X509Certificate2 Certificate { get; set; }

        public void Start(Action<IWebSocketConnection> config)
        {
            bool secure = location.Scheme == "wss";
            server = new WebSocketSharp.Server.WebSocketServer(IPAddress.Parse(location.Host), location.Port, secure);
            if (secure)
            {
                server.SslConfiguration.ServerCertificate = Certificate;
            }
            server.AddWebSocketService<Session>("/", session => config(session.Connection));
            server.Start();
        }

        // One websocket-sharp session per client; it raises the Fleck callbacks of its connection.
        private class Session : WebSocketBehavior
        {
            public Session()
            {
                Connection = new WebSocketConnection(this);
            }

            public WebSocketConnection Connection { get; }

            protected override void OnOpen()
            {
                // The client's address is kept while the socket is open: it is read again after closing.
                Connection.EndPoint = Context.UserEndPoint;
                Connection.OnOpen();
            }

            protected override void OnClose(CloseEventArgs e)
            {
                Connection.OnClose();
            }

            protected override void OnMessage(MessageEventArgs e)
            {
                if (e.IsText)
                {
                    Connection.OnMessage(e.Data);
                }
            }

            public void SendText(string message)
            {
                Send(message);
            }
        }

        private class WebSocketConnection : IWebSocketConnection, IWebSocketConnectionInfo
        {
            private readonly Session session;

            public WebSocketConnection(Session session)
            {
                this.session = session;
            }

            public Action OnOpen { get; set; } = () => { };
            public Action OnClose { get; set; } = () => { };
            public Action<string> OnMessage { get; set; } = message => { };

            public bool IsAvailable => session.State == WebSocketState.Open;

            public IWebSocketConnectionInfo ConnectionInfo => this;

            public IPEndPoint EndPoint { get; set; }

            public string ClientIpAddress => EndPoint.Address.ToString();

            public int ClientPort => EndPoint.Port;

            public void Send(string message)
            {
                session.SendText(message);
            }

            public void Close()
            {
                session.Context.WebSocket.Close();
            }
        }
    }
}
