/*
 * Holds one entry of a geographic dictionary: id, name, short name, type, decimal latitude and
 * longitude, map name, and a parent link by ParentGeoId with ParentGeoName alongside.
 */
using System.Xml.Serialization;
using MiviBex.Common;

namespace MiviBex.Model
{
    /// <summary>
    /// 地理位置字典对象类
    /// </summary>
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
