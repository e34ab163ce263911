/*
 * Plain data holder for account settings, with MpType set to 1 by the constructor and a label
 * derived from it in MpTypeName.
 */
using System;

namespace BriroDor.ValueObject
{
    public class EsWxMp
    {
        public EsWxMp()
        {
           this.MpType = 1;
        }

        public int Id { get; set; }
        public String Name { get; set; }
        public int EsAppId { get; set; }
        public int MpType { get; set; }
        public String WxAccount { get; set; }
        public String WxAppId { get; set; }
        public String WxAppSecret { get; set; }

        public String Token { get; set; }
        public String EncodingAESKey { get; set; }
        public String Url { get; set; }
        public String DefaultReply { get; set; }
        public String Db { get; set; }

        /// <summary>
        /// Only MpType 1 gets the first label; every other value, such as 2 or 0, gets the second.
        /// </summary>
        public String MpTypeName { get { return MpType == 1 ? "微信公众平台" : "微信开放平台"; } }
    }
}
