/*
 * Records how a user-supplied place name in a table field was matched to a geographic entry and
 * its parent.
 */
namespace MiviBex.Model
{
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
