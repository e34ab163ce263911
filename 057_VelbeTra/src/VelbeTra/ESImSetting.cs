using CLDBCommon;

namespace VelbeTra
{
    /// <summary>
    /// 即时通讯设置对象
    /// </summary>
    public class ESImSetting
    {
        /// <summary>
        /// 是否启用IM聊天
        /// </summary>
        public bool UseIm;

        /// <summary>
        /// im监听端口
        /// </summary>
        public int ImListenPort;

        /// <summary>
        /// 服务器连接IP和端口 
        /// </summary>
        public string ImConnIpPort;

        /// <summary>
        /// 是否启用E-TALK
        /// </summary>
        public bool EnableETalk;

        /// <summary>
        /// 是否允许聊天文件传输
        /// </summary>
        public bool ImFileSend;

        /// <summary>
        /// 是否允许截图
        /// </summary>
        public bool ImScreenShot;
    }
}
