/*
 * Short-message records: CESType_Sm carries the id, phone number, text, application and state
 * shared by both directions, and CESType_SmRecv and CESType_SmSend add receive and send details.
 */
using System;
using CLDBCommon;

namespace VelbeTra
{
    /// <summary>
    /// 短信对象
    /// </summary>
    public class CESType_Sm : BOItem
    {
        public int SmId;
        public int SmId_0;
        public string MobilePhone;
        public string SmText;
        public int AppId;
        public CESEnum_SmState State;
    }

    /// <summary>
    /// 接收的短信
    /// </summary>
    public class CESType_SmRecv : CESType_Sm
    {
        public string Pdu;
        /// <summary>
        /// RecvTime is a string and GetTime a DateTime; only GetTime compares as a date without
        /// parsing.
        /// </summary>
        public string RecvTime;
        public int CmdId;
        public DateTime GetTime;
    }

    /// <summary>
    /// 发送的短信
    /// </summary>
    public class CESType_SmSend : CESType_Sm
    {
        public CESEnum_SmType SmType;
        public int UserId;
        public string UserName;
        public int Pri;
        public string RelaId;
        public DateTime SendTime;
        public int ErrCount;
        public string ErrDesc;
    }
}
