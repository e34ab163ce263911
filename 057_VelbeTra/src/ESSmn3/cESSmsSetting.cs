/*
 * SMS configuration object, derived from BOItem. It covers the modem device (name, hardware ID,
 * COM port, port settings and handshaking), message limits and timing, a sending URL with a
 * success substring and an encoding flag, and feature switches. Every property only stores and
 * returns its backing field, so none of the documented special values is enforced here.
 */
using System.IO.Ports;
using System.Web.UI.WebControls;

namespace ESSmn3
{
    /// <summary>
    /// 短信设置
    /// </summary>
    public class cESSmsSetting : BOItem
    {
        private string modemName;
        /// <summary>
        /// 显示的设备名称
        /// </summary>
        public string ModemName
        {
            get { return modemName; }
            set { modemName = value; }
        }
        private string pnpId;
        /// <summary>
        /// 硬件唯一ID
        /// </summary>
        internal string PnpId
        {
            get { return pnpId; }
            set { pnpId = value; }
        }
        /// <summary>
        /// The field starts at 0, not -1, so a new object holds port 0 until CommPort is set.
        /// </summary>
        private int commPort;
        /// <summary>
        /// 为-1的时候表示无效
        /// </summary>
        public int CommPort
        {
            get { return commPort; }
            set { commPort = value; }
        }
        /// <summary>
        /// Settings is one free-form string, and its format is not parsed or checked in this class.
        /// </summary>
        private string settings;
        public string Settings
        {
            get { return settings; }
            set { settings = value; }
        }

        /// <summary>
        /// 握手方式
        /// </summary>
        private int handShaking;

        /// <summary>
        /// HandShaking is a bare int, not an enum, so any number is accepted.
        /// </summary>
        public int HandShaking
        {
            get { return handShaking; }
            set { handShaking = value; }
        }
        /// <summary>
        /// 发信息的前缀
        /// </summary>
        private string smsCCode;

        public string SmsCCode
        {
            get { return smsCCode; }
            set { smsCCode = value; }
        }
        /// <summary>
        /// 短信内容限制
        /// </summary>
        private int maxLen;

        /// <summary>
        /// MaxLen is not applied to any text here, and a value of 0 is stored like any other.
        /// </summary>
        public int MaxLen
        {
            get { return maxLen; }
            set { maxLen = value; }
        }
		private bool ifUse;
		
        public bool IfUse
        {
            get { return ifUse; }
            set { ifUse = value; }
        }
        /// <summary>
        /// 每隔多少秒尝试发送
        /// </summary>
        private int interval;

        /// <summary>
        /// Interval, TimeSpace and MaxNum all start at 0. For TimeSpace and MaxNum, that starting
        /// value matches the documented meaning of no limit.
        /// </summary>
        public int Interval
        {
            get { return interval; }
            set { interval = value; }
        }
        /// <summary>
        /// 区号
        /// </summary>
        private string regionCode;

        /// <summary>
        /// 区号
        /// </summary>
        public string RegionCode
        {
            get { return regionCode; }
            set { regionCode = value; }
        }
        /// <summary>
        /// KeepTime and KeepTimeUnit are two separate ints. Nothing here links the unit to the
        /// amount or limits the unit's range.
        /// </summary>
        private int keepTime;

        public int KeepTime
        {
            get { return keepTime; }
            set { keepTime = value; }
        }
        private int keepTimeUnit;

        public int KeepTimeUnit
        {
            get { return keepTimeUnit; }
            set { keepTimeUnit = value; }
        }

        private int timeSpace;

        /// <summary>
        /// 两次发送短信的间隔，为0表示不限
        /// </summary>
        public int TimeSpace
        {
            get { return timeSpace; }
            set { timeSpace = value; }
        }
        private int maxNum;
        /// <summary>
        /// 0表示没有限制
        /// </summary>
        public int MaxNum
        {
            get { return maxNum; }
            set { maxNum = value; }
        }

        private CESEnum_ModemType modemType;

        public CESEnum_ModemType ModemType
        {
            get { return modemType; }
            set { modemType = value; }
        }
        /// <summary>
        /// SmsSenderType is an int kept beside ModemType, and the two are not checked against each
        /// other.
        /// </summary>
        private int smsSenderType;

        public int SmsSenderType
        {
            get { return smsSenderType; }
            set { smsSenderType = value; }
        }

        private string sendSmsToUrl;
        /// <summary>
        /// 发送短信的URL
        /// </summary>
        public string SendSmsToUrl
        {
            get { return sendSmsToUrl; }
            set { sendSmsToUrl = value; }
        }
        private string successFlag;
        /// <summary>
        /// 子串
        /// </summary>
        public string SuccessFlag
        {
            // Stored as a plain string, and no response is matched against it in this class.
            get { return successFlag; }
            set { successFlag = value; }
        }
        private bool encodeUrl;

        /// <summary>
        /// EncodeUrl is only a flag, and no URL is encoded here.
        /// </summary>
        public bool EncodeUrl
        {
            get { return encodeUrl; }
            set { encodeUrl = value; }
        }

        private string platformInfo;

        public string PlatformInfo
        {
            get { return platformInfo; }
            set { platformInfo = value; }
        }
        private bool smsLogin;
        /// <summary>
        /// 允许短信登录
        /// </summary>
        public bool SmsLogin
        {
            get { return smsLogin; }
            set { smsLogin = value; }
        }

    }
}
