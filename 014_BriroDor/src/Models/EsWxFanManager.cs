using System;
using BriroDor.ValueObject;

namespace BriroDor.Models
{
    public class EsWxFanManager : Public.EsBOManager<EsWxFan>
    {
        public EsWxFanManager(String db)
            : base(db, false)
        {
            this.TableName = "WxFan";
            this.ViewName = "ViewWxFan";
            this.InsOrUpdFieldNames = "Name,OpenId,WxAccount,Mobile,Region,Tags,Remark,MobileOS";
        }
    }
}
