/*
 * Declares a list type and an item type for notification records, holding target database, item
 * lists, send time, state and result; refreshing marks an item as existing without reading
 * anything.
 */
using System;
namespace CLESCore
{
    public class FWs : BOList<FW>
    {
    }
    public class FW : BOItem
    {
        public int NotifyId;
        public string DB = "";
        public string TodoWis = "";
        public string DoneWis = "";
        public string DeleteWis = "";
        public DateTime SendTime;
        public CESEnum_FWSendState SendState;
        public string SendResult = "";
        internal override void RefreshByDB_()
        {
            ExistsInDB = true;
        }
    }
}
