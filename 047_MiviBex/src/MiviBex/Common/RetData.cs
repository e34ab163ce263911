/*
 * Defines response envelopes marked for DataContract serialization. RetInfo carries a numeric
 * status and a message, RetModel<T> adds a data payload, and RetSuccess is a boolean flag with a
 * message. The ErrCode constructors store the enum's numeric value as status and, when no message
 * is given, take it from GetDescription(true).
 */
using System.Runtime.Serialization;

namespace MiviBex.Common
{
    #region 无数据错误代码，仅表示是否成功与原因 
    [DataContract]
    public class RetInfo
    {
        public RetInfo()
        {
        }

        public RetInfo(int status, string msg)
        {
            this.status = status;
            this.msg = msg;
        }

        public RetInfo(ErrCode errCode)
        {
            status = (int) errCode;
            msg = errCode.GetDescription(true);
        }

        public RetInfo(ErrCode errCode, string msg)
        {
            status = (int) errCode;
            this.msg = msg;
        }

        [DataMember]
        public int status { get; set; }

        [DataMember]
        public string msg { get; set; }
    }
        #endregion

    #region 带数据错误代码，仅表示是否成功与原因 
    [DataContract]
    public class RetModel<T> : RetInfo
    {
        public RetModel()
        {
        }

        /// <summary>
        /// A payload-only response is marked with ErrCode.ok200 and an empty message.
        /// </summary>
        public RetModel(T t) : this((int)ErrCode.ok200, "", t) { }

        public RetModel(int status, string msg, T t) : base(status, msg)
        {
            data = t;
        }

        [DataMember]
        public T data { get; set; }
    }
    #endregion

    #region 返回类型 
    [DataContract]
    public class RetSuccess
    {
        public RetSuccess()
        {
        }

        public RetSuccess(bool _bRet)
        {
            Ret = _bRet;
        }

        [DataMember]
        public bool Ret { set; get; }

        [DataMember]
        public string Msg { set; get; }
    }

    public class EmptyClass
    {
    }

    #endregion
}
