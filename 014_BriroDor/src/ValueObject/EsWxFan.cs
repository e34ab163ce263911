/*
 * Plain data holder for a fan record: every member is an auto-property, so unset strings stay null
 * and FollowTime stays DateTime.MinValue.
 */
using System;

namespace BriroDor.ValueObject
{
    public class EsWxFan
    {
        public int Id { get; set; }
        public String Name { get; set; }
        public String OpenId { get; set; }
        public String WxAccount { get; set; }
        public String Mobile { get; set; }
        public String Region { get; set; }
        public String Tags { get; set; }
        public String Remark { get; set; }
        public System.DateTime FollowTime { get; set; }
        public string MobileOS { get; set; }
    }
}
