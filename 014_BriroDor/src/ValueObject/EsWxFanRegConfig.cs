/*
 * Plain data holder whose property names match the column list EsWxFanRegConfigManager writes;
 * every Boolean flag defaults to false.
 */
using System;

namespace BriroDor.ValueObject
{
    public class EsWxFanRegConfig
    {
        public int Id { get; set; }
        public int WxMpId { get; set; }
        public Boolean HasRealName { get; set; }
        public Boolean HasIdCard { get; set; }
        public Boolean HasMobile { get; set; }
        public Boolean HasMail { get; set; }
        public Boolean MobileNeedValid { get; set; }
        public Boolean MailNeedValid { get; set; }
        public Boolean LinkTypeToESUser { get; set; }

    }
}
