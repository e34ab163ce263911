/*
 * Plain record for one geographic entry: parent id and name, type code, decimal latitude and
 * longitude, map name and short name.
 */
namespace MiviBex.Model
{
    public class ES_BIGeoModel
    {
        public int GeoId { get; set; }
        public string GeoName { get; set; }
        public int ParentGeoId { get; set; }
        public int GeoType { get; set; }
        public decimal Lat { get; set; }
        public decimal Lng { get; set; }
        public string MapName { get; set; }
        public string ShortName { get; set; }
        public string ParentGeoName { get; set; }
    }
}
