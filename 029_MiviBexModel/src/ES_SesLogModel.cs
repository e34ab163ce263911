using System;
using System.Collections.Generic;

namespace MiviBex.Model
{
    /// <summary>
    /// 日志Session对象类
    /// </summary>
    public class ES_SesLogModel : CESType_Session
    {
        /// <summary>
        /// 临时Session标识
        /// </summary>
        public string SesId { get; set; }
        /// <summary>
        /// Session连接的IP
        /// </summary>
        public string Ip { get; set; }
        public Guid AuthToken { get; set; }
        /// <summary>
        /// Session认证过期时间
        /// </summary>
        public DateTime AuthTokenExpire { get; set; }
        /// <summary>
        /// Session连接值
        /// </summary>
        public CESTypeConnState Conn { get; set; }
        /// <summary>
        /// 是否是共享报表
        /// </summary>
        public bool IsShare { get; set; }
        /// <summary>
        /// 共享报表
        /// </summary>
        public Dictionary<int, string> ShareCIds = new Dictionary<int, string>();
    }
}
