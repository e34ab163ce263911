using System;
using System.Collections.Generic;
using System.Text;
using System.Net.Sockets;
using System.Net;
using System.Threading;
using System.Timers;
using System.Windows.Forms;

namespace PELLEVIA
{
	/// <summary>
	/// Socket连接
	/// </summary>
	public class cSocket
	{
		#region 成员变量
		/// <summary>
		/// Socket对象
		/// </summary>
		private Socket m_socket;
		/// <summary>
		/// 接收消息池
		/// </summary>
		private List<String> m_listReceiveMsg;
		/// <summary>
		/// 消息队列处理线程
		/// </summary>
		private System.Timers.Timer m_timerMsgQueue;
		/// <summary>
		/// 连接等待
		/// </summary>
		private ManualResetEvent _showDown;
		/// <summary>
		/// 连接状态
		/// </summary>
		private bool _connState;
		#endregion

		/// <summary>
		/// 构造
		/// </summary>
		public cSocket()
		{
			// Starts unsignalled; Init resets it before each connect and waits on it for the
			// connect callback.
			this._showDown = new ManualResetEvent(false);
		}

		#region 公共方法
		/// <summary>
		/// 初始化
		/// </summary>
		/// <param name="server"></param>
		public void Init(string server)
		{
			try
			{
				int Port = 0;
				//服务端口
                ESSysSettingRepo imSettingRepo = new ESSysSettingRepo();
                imSettingRepo.Connect(Global.g_connState, string.Empty, string.Empty);
                ESImSetting imSetting = imSettingRepo.GetIm();

				Global.g_ImSetting = imSetting;

                Port = int.Parse(modXmlSetting.GetTcpIpPort());

                //服务器端点
				IPAddress serverIP = IPAddress.Parse(server);
                IPEndPoint ServerEndPoint = new IPEndPoint(serverIP, Port);

				//连接
				this.m_socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
				this._connState = false;
				this._showDown.Reset();
				// The socket is passed as the callback state so the callback can read Connected
				// from the same object.
				this.m_socket.BeginConnect(ServerEndPoint, new AsyncCallback(this.ConnectedCallback), m_socket);
				// Waits at most 3000 ms. A signal alone does not mean success, so _connState is
				// checked too; on timeout or failure the socket is dropped and the exception below
				// is thrown.
				if (this._showDown.WaitOne(3000, false))
				{
					if (!this._connState)
					{
						m_socket = null;
					}
				}
				else
				{
					m_socket = null;
				}
				if (m_socket == null)
				{
					throw new Exception("服务器访问错误：连接超时");
				}

				//开始收取消息
				Thread t = new Thread(new ParameterizedThreadStart(Thread_BeginReceive));
				// Background thread, so an endless receive loop does not keep the process alive on
				// exit.
				t.IsBackground = true;
				t.ApartmentState = ApartmentState.STA;
				t.Start();
			}
			catch (Exception e)
			{
				throw e;
			}
		}

		#region 获得域名对应的IP
		/// <summary>
		/// 获得域名对应的IP
		/// </summary>
		/// <param name="name">域名</param>
		/// <returns></returns>
		static string GetIp(string name)
		{
            IPHostEntry ipHostInfo = Dns.GetHostEntry(name);

			foreach (IPAddress ipAddress in ipHostInfo.AddressList)
			{
				if (ipAddress.AddressFamily == AddressFamily.InterNetwork)
				{
					return ipAddress.ToString();
				}
			}
			return name;
		}
		#endregion

		#region 连接状态处理
		/// <summary>
		/// 连接状态处理
		/// </summary>
		/// <param name="_sender"></param>
		private void ConnectedCallback(IAsyncResult _sender)
		{
			try
			{
				if (_sender != null)
				{
					//在此连接，客户端会和服务器进行匹配操作. 成功的时候 当前Socket的Connected为true
					Socket handler = (Socket)_sender.AsyncState;
					// Set before the event is signalled in finally, so Init reads the final value
					// after WaitOne returns.
					this._connState = handler.Connected;
				}
			}
			catch (Exception)
			{
			}
			finally
			{
				// Always signals, even if reading the result throws, so Init never waits longer
				// than its timeout.
				this._showDown.Set();
            }
		}
		#endregion
				
		#region 断开连接
		/// <summary>
		/// 断开连接
		/// </summary>
		public void Dispose()
		{			
			try
			{
				if (this.m_socket == null)
				{
					return;
				}
				if (this.m_socket.Connected)
				{
					this.m_socket.Shutdown(SocketShutdown.Both);
				}
			}
			catch (Exception)
			{
			}
		}
		#endregion

		#region 接收消息
		/// <summary>
		/// 接收消息
		/// </summary>
		/// <param name="obj"></param>
		private void Thread_BeginReceive(Object obj)
		{
			try
			{				
				string sMsgBuffer = "";
				Decoder decoder = Encoding.UTF8.GetDecoder();
				while (true)
				{
					// A fresh 2 MB buffer per read; Receive blocks until data arrives.
					byte[] buffer = new byte[2 * 1024 * 1024];
					int iRead = this.m_socket.Receive(buffer);
					// Zero bytes means the peer closed the connection, which ends the receive
					// loop.
					if (iRead == 0)
					{
						break;
					}
					// The decoder is kept across reads, so a multi-byte UTF-8 character split
					// across two reads is completed by the next chunk.
					char[] chars = new char[decoder.GetCharCount(buffer, 0, iRead)];
					int iChars = decoder.GetChars(buffer, 0, iRead, chars, 0);
					string sBuffer = new string(chars, 0, iChars);
					sMsgBuffer += sBuffer;

					// Whatever MsgManage cannot frame yet is kept and prefixed to the next chunk.
					sMsgBuffer = MsgManage(sMsgBuffer);					
				}
			}
			catch (Exception)
			{
				// Any receive error, including Dispose shutting the socket down, ends the thread
				// here.
				this.Dispose();
			}
		}
		#endregion

		#region 消息处理
		/// <summary>
		/// 消息处理
		/// </summary>
		/// <param name="sMsgBuffer"></param>
		/// <returns></returns>
		private string MsgManage(string sMsgBuffer)
		{
			int start = sMsgBuffer.IndexOf("<Message>");
			int end = sMsgBuffer.IndexOf("</Message>");
			while (start != -1 && end != -1)
			{
				// The length runs from start to ten characters past the start of end, so the frame
				// passed on includes the ten characters of </Message>.
				string sMsg = sMsgBuffer.Substring(start, end - start + 10);

                CesControl.RecMsg(sMsg);

				// Drops the handled frame; text after it stays in the buffer for the next frame.
				sMsgBuffer = sMsgBuffer.Substring(end + 10);

				start = sMsgBuffer.IndexOf("<Message>");
				end = sMsgBuffer.IndexOf("</Message>");
			}

			// Returns the unframed remainder, or the whole input if no complete frame was found.
			return sMsgBuffer;
		}
		#endregion

		#region 发送消息
		/// <summary>
		/// 发送消息
		/// </summary>
		/// <param name="msg"></param>
		public void SendMsg(string msg)
		{
            try
            {
                // Silently does nothing when there is no connection, so a caller gets no signal
                // that the text was not sent.
                if (this.m_socket == null || !this.m_socket.Connected)
                {
                    return;
                }

                string sMsg = msg;

                byte[] msgBuffer = Encoding.UTF8.GetBytes(sMsg);

                this.m_socket.Send(msgBuffer);
            }
            catch (Exception exc)
            {
                // Send errors are shown as a dialog, not thrown, so callers keep running.
                ErrorControl.EchoError(null, -1, "发送消息异常：" + exc.Message, "");
            }
		}
		#endregion
		#endregion
    }
}
