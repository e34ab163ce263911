/*
 * Holds the application's shared state in static fields: connection, users, password, main forms,
 * socket, settings and message log. It also keeps a pool of open message windows, keyed by the
 * user id they send to. Each pool helper tolerates a null dictionary: lookups return false or
 * null, removal does nothing, and adding recreates the dictionary. A caller fetches a window with
 * GetSendWnd, creates one when it gets null, and registers it with AddSendWnd. RemoveSendWnd takes
 * it out by id.
 */
using System.Collections.Generic;

namespace PELLEVIA
{
    /// <summary>
    /// 程序数据
    /// </summary>
    public static class Global
    {
        #region Variables
        /// <summary>
        /// IS系统连接
        /// </summary>
        public static CESTypeConnState g_connState;
        /// <summary>
        /// IM用户
        /// </summary>
        public static ESImUser g_imUser;
        /// <summary>
        /// 系统用户
        /// </summary>
        public static ESUser g_user;
        /// <summary>
        /// 登录密码
        /// </summary>
        public static string g_pwd;
        /// <summary>
        /// 主窗口
        /// </summary>
        public static frmPub_Main g_frmMain;
        /// <summary>
        /// 登录窗口
        /// </summary>
        public static frmPub_Login g_frmLogin;
        /// <summary>
        /// IM聊天主窗口
        /// </summary>
        public static frmPub_IMShow g_frmIMShow;
        /// <summary>
        /// 连接Socket
        /// </summary>
        public static cSocket g_socket;
        /// <summary>
        /// 是否按回车发送消息 false-CTRL+回车
        /// </summary>
        public static bool g_enter;
        /// <summary>
        /// 是否保存聊天内容
        /// </summary>
        public static bool g_saveMsg2Local;
        /// <summary>
        /// 保存消息
        /// </summary>
        public static cMsgLog g_msgLog;
        /// <summary>
        /// 系统参数
        /// </summary>
        public static ESImSetting g_ImSetting;
        /// <summary>
        /// 消息发送窗口池
        /// </summary>
        public static Dictionary<int, frmPub_Message> g_sendWndList = new Dictionary<int, frmPub_Message>();
        #endregion        

        #region 客户端当前版本
        /// <summary>
        /// 客户端当前版本
        /// </summary>
        public static string g_sVersion
        {
            get
            {
                // Read afresh from the registry under HKEY_LOCAL_MACHINE on every access; nothing
                // is cached in a field.
                string ver = Reg.GetRegKeyValue(Reg.HKEY_LOCAL_MACHINE, "SOFTWARE\\OBRELIO_NEW", "DisplayVersion");
                if (string.IsNullOrEmpty(ver))
                {
                    ver = Reg.GetRegKeyValue(Reg.HKEY_LOCAL_MACHINE, "SOFTWARE\\OBRELIO_NEW", "DisplayVersion");
                }

                return ver;
            }
        }
        #endregion

        #region 信息发送窗口池
        /// <summary>
        /// 移除窗口池中的发送窗口
        /// </summary>
        /// <param name="userId">发送对象</param>
        public static void RemoveSendWnd(int userId)
        {
            // A null pool or an id not in the pool makes this a no-op, so removing the same id
            // twice is harmless.
            if (Global.g_sendWndList == null)
            {
                return;
            }
            if (!Global.g_sendWndList.ContainsKey(userId))
            {
                return;
            }
            Global.g_sendWndList.Remove(userId);
        }
        /// <summary>
        /// 向窗口池中增加一个窗口
        /// </summary>
        /// <param name="userId">发送对象</param>
        /// <param name="wnd">发送窗口</param>
        public static void AddSendWnd(int userId, frmPub_Message wnd)
        {
            if (Global.g_sendWndList == null)
            {
                // A pool that was set to null is rebuilt empty here, so adding works even after
                // the field was cleared.
                Global.g_sendWndList = new Dictionary<int, frmPub_Message>();
            }
            // An id already present keeps its first window: the new wnd is not stored and no error
            // is raised. Callers check ContainsSendWnd or GetSendWnd first so a second window for
            // the same user is not silently dropped.
            if (Global.g_sendWndList.ContainsKey(userId))
            {
                return;
            }
            Global.g_sendWndList.Add(userId, wnd);
        }
        /// <summary>
        /// 判断窗口池中是否已经存在发送对象的对应窗口
        /// </summary>
        /// <param name="userId">发送对象</param>
        /// <returns></returns>
        public static bool ContainsSendWnd(int userId)
        {
            if (Global.g_sendWndList == null)
            {
                // A null pool counts as holding no windows.
                return false;
            }
            return Global.g_sendWndList.ContainsKey(userId);
        }
        /// <summary>
        /// 返回发送对象的发送消息窗口。如果为空时，由调用处继续完成窗口的创建的操作。
        /// </summary>
        /// <param name="userId">发送对象</param>
        /// <returns></returns>
        public static frmPub_Message GetSendWnd(int userId)
        {
            if (Global.g_sendWndList == null)
            {
                return null;
            }
            // Checking the key first avoids the KeyNotFoundException the indexer would throw; null
            // tells the caller to build the window and then register it with AddSendWnd.
            if (!Global.g_sendWndList.ContainsKey(userId))
            {
                return null;
            }
            return Global.g_sendWndList[userId];
        }
        /// <summary>
        /// 在退出应用时，将发送窗口池清空
        /// </summary>
        public static void DisposeSendWnd()
        {
        }
        #endregion      
    }
}
