/*
 * Maps a user-entered place name for table field TableFldId to a dictionary geo entry and its
 * parent, keeping each name beside its id.
 */
namespace MiviBex.Model
{
    /// <summary>
    /// 表地理位置关联对象类
    /// </summary>
    public class ES_BITableGeoMatchModel
    {
        public int TableFldId { get; set; }

        public string UserGeoName { get; set; }

        public int GeoId { get; set; }

        public string GeoName { get; set; }

        public int ParentGeoId { get; set; }

        public string ParentGeoName { get; set; }
    }
}
