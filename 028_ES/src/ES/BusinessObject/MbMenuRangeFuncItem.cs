/*
 * Holds one function item of a menu range as properties. RefreshByDB_ marks it as stored and
 * copies ItemId into bakItemId, the same way MbMenuRange does.
 */
using System.Data.Common;
using CLDBCommon;

namespace ES.BusinessObject
{
    public class MbMenuRangeFuncItem : BOItem
    {
        internal int bakItemId;

        public int ItemId { get; set; }
        public int MRId { get; set; }
        public string RtId { get; set; }
        public string Name { get; set; }
        public string IconProp { get; set; }
        public int OrdNum { get; set; }
        public string Icon { get; set; }
        public int Act { get; set; }
        public string Link { get; set; }
        public string Style { get; set; }

        internal override void RefreshByDB_()
        {
            bakItemId = ItemId;
            ExistsInDB = true;
        }
    }
}
