/*
 * Keeps a TCP connection to an IM server and raises Recv for each XML message that arrives.
 * Connect resolves the host to IPv4, waits up to three seconds, and returns a client only when the
 * socket connected. A background thread reads chunks, decodes UTF-8, and keeps a text buffer that
 * UnPack cuts into "<Message>...</Message>" packets; each packet is parsed into cMsgInfoNew. A
 * closed connection ends the reader, and a read error disposes the client. Send writes raw UTF-8
 * and swallows failures.
 */
using EsWeb;
using EsWeb.Utility;
using CLDBCommon;
using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace EsWeb.Utility.Im
{
    public class ImClient : IDisposable
    {
        public event Action<cMsgInfoNew> Recv;
        private Socket socket;
        private Thread bk;

        /// <summary>
        /// The reader thread starts at construction, so Recv handlers attached after Connect
        /// returns can miss the earliest messages.
        /// </summary>
        private ImClient(Socket socket)
        {
            this.socket = socket;
            bk = new Thread(GetMessageFromServer);
            bk.Start();
        }

        public static ImClient Connect(string server, int port)
        {
            if (ComputerHelper.IsLocalHost(server))
                server = "127.0.0.1";
            else
            {
                IPAddress ipAddress;
                if (!IPAddress.TryParse(server, out ipAddress))
                {
                    var entry = Dns.GetHostEntry(server);
                    // Takes the first IPv4 address; First throws if the host has none.
                    server = entry.AddressList.First(t => t.AddressFamily == AddressFamily.InterNetwork).ToString();
                }
            }
            var endPoint = new IPEndPoint(IPAddress.Parse(server), port);
            var socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            //Algorithms:等待异步操作结束
            ManualResetEvent wait = new ManualResetEvent(false);
            // The callback only signals the wait. After 3000 ms the Connected check decides, and
            // on timeout null is returned with the socket left open.
            socket.BeginConnect(endPoint, state => wait.Set(), socket);
            wait.WaitOne(3000, false);
            if (socket.Connected)
                return new ImClient(socket);
            return null;
        }

        private void GetMessageFromServer()
        {
            try
            {
                string readstr = "";
                // One decoder for the whole connection keeps a multi-byte character split across
                // two reads and decodes it correctly.
                var decoder = Encoding.UTF8.GetDecoder();
                while (true)
                {
                    var buff = new byte[4096];
                    var count = socket.Receive(buff);
                    if (count == 0)
                        break;   //关闭连接
                    var chars = new char[Encoding.UTF8.GetMaxCharCount(count)];
                    int charCount = decoder.GetChars(buff, 0, count, chars, 0);
                    readstr += new string(chars, 0, charCount);
                    readstr = UnPack(readstr);
                }

            }
            catch
            {
                Dispose();
            }
        }

        private string UnPack(string orgStr)
        {
            string msgStr = "";   //截取的单条XML消息

            //从字符串缓冲区头部的XML消息包进行拆分
            int index0 = orgStr.IndexOf("<Message>");   //检测缓冲区头部XML协议起始字符串“<Message>”的起始位置
            // Each packet is cut from the first "<Message>" to the first "</Message>" plus 10, the
            // length of that tag. Text before "<Message>" is dropped with it, and an incomplete
            // tail stays in the returned buffer for the next read.
            int lastIndex0 = orgStr.IndexOf("</Message>");   //检测缓冲区头部XML协议结束字符串“</Message>”的起始位置
            while ((index0 != -1) && (lastIndex0 != -1))    //缓冲区中存在完整的XML消息包
            {
                //与index0对应的第一个</Message>的位置
                msgStr = orgStr.Substring(index0, lastIndex0 - index0 + 10);   //获取缓冲区头部的XML包
                //增加消息处理函数  
                DealMsg(msgStr);
                orgStr = orgStr.Substring((lastIndex0 + 10));  //从缓冲区中剔除已经处理的XML消息包

                index0 = orgStr.IndexOf("<Message>");   //检测剩余缓冲区头部XML协议起始字符串“<Message>”的起始位置
                lastIndex0 = orgStr.IndexOf("</Message>");   //检测剩余缓冲区头部XML协议结束字符串“</Message>”的起始位置
            }

            return orgStr;   //返回处理过的缓冲区
        }

        private void DealMsg(string msg)
        {
            try
            {
                if (string.IsNullOrEmpty(msg))
                    return;

                cMsgInfoNew mineMsg = new cMsgInfoNew();
                // Parse and handler errors are swallowed, so one bad packet does not stop the
                // reader.
                mineMsg.FromXml(msg);
                if (Recv != null)
                    Recv(mineMsg);
            }
            catch { }
        }

        public void Dispose()
        {
            try
            {
                if (socket != null)
                {
                    if (socket.Connected)
                        socket.Shutdown(SocketShutdown.Both);
                    socket.Close();
                }
                if (bk != null)
                {
                    if (bk.ThreadState == System.Threading.ThreadState.Running)
                    {
                        bk.Abort();
                    }
                }
            }
            catch
            { }
        }

        public void Send(string msg)
        {
            try
            {
                socket.Send(Encoding.UTF8.GetBytes(msg));
            }
            catch { }
        }
    }
}
