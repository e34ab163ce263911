using System;
using System.Collections.Generic;
using BriroDor.ValueObject;

namespace BriroDor.Models
{
    public class EsWxMenuManager : Public.EsBOManager<EsWxMenu>
    {
        public EsWxMenuManager(String db)
            : base(db, false)
        {
            this.TableName = "WxMenu";
            this.ViewName = "ViewWxMenu";
            this.InsOrUpdFieldNames = "WxMpId,Name,SuperId,MenuType,LinkObjId,LinkObjName,LinkUrl,OrderNo,Level";
        }

        /// <summary>
        /// The menus of one account, in their order.
        /// </summary>
        public IEnumerable<EsWxMenu> GetAll(int mpId)
        {
            return this.GetAll("WxMpId=@mpId", new { mpId }, "OrderNo,Id");
        }
    }
}
