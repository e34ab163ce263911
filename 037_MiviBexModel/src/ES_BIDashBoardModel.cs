/*
 * Describes one dashboard as plain data: its name, category id and category object, status, share,
 * online and report publishing flags, online refresh span, creator details and theme id.
 */
using System;

namespace MiviBex.Model
{
    public class ES_BIDashBoardModel
    {
        public int ObjId { get; set; }
        public string BoardName { get; set; }
        public int ClassId { get; set; }
        public ES_TmpClassModel TmpClass { get; set; }
        public bool Status { get; set; }
        public bool SharePublish { get; set; }
        public string SharePublishUrl { get; set; }
        public bool OnlinePublish { get; set; }
        public int OnlineRefreshSpan { get; set; }
        public bool ReportPublish { get; set; }
        public string CreateUser { get; set; }
        public DateTime CreateTime { get; set; }
        public int CreateUserId { get; set; }
        public int ThemeId { get; set; }
    }
}
