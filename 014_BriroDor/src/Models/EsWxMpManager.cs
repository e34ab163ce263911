using System;
using System.Collections.Generic;
using BriroDor.ValueObject;

namespace BriroDor.Models
{
    /// <summary>
    /// The official accounts, kept in ESSystem for every ES application.
    /// </summary>
    public class EsWxMpManager : Public.EsBOManager<EsWxMp>
    {
        public EsWxMpManager()
            : base("", true)
        {
            this.TableName = "WxMp";
            this.ViewName = "ViewWxMp";
            this.InsOrUpdFieldNames = "Name,EsAppId,MpType,WxAccount,WxAppId,WxAppSecret,Token,EncodingAESKey,Url,DefaultReply,Db";
        }

        /// <summary>
        /// The accounts of one ES application.
        /// </summary>
        public IEnumerable<EsWxMp> GetAll(int appId)
        {
            return this.GetAll("EsAppId=@appId", new { appId }, "Id");
        }
    }
}
