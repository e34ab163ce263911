/*
 * Binds EsWxFanRegConfig to its table and view through the EsBOManager base and lists the columns
 * written on insert or update.
 */
using System;
using BriroDor.ValueObject;
using ESBasic.ObjectManagement;
using Dapper;

namespace BriroDor.Models
{
    public class EsWxFanRegConfigManager : Public.EsBOManager<EsWxFanRegConfig>
    {
        public EsWxFanRegConfigManager(String db)
            : base(db,false)
        {
            this.TableName = "EsWxFanRegConfig";
            this.ViewName = "EsWxFanRegConfig";
            this.InsOrUpdFieldNames = "Id,WxMpId,HasRealName,HasIdCard,HasMobile,HasMail,MobileNeedValid,MailNeedValid,LinkTypeToESUser";
        }

        /// <summary>
        /// Overrides the base lookup so the argument is matched against WxMpId, not Id.
        /// </summary>
        public override EsWxFanRegConfig GetOne(int mpId)
        {
            return this.GetOneBy1Fld<int>("WxMpId",mpId);
        }
    }
}
