/*
 * Settings for one data source entry: a type code, a table id and name, two filter strings, null
 * and distinct flags, an alias and an HTML label color.
 */
using System.Web;

namespace EsWeb.Models
{
    public class DsParam
    {
        public int DsType { get; set; }
        public int DtId { get; set; }
        public string DtName { get; set; }
        public string DtFilter { get; set; }
        public string DtFilterSpec { get; set; }

        public bool UseIsNull { get; set; }
        public bool IsDistinct { get; set; }

        public string Alias { get; set; }
        public string LabelColorHtml { get; set; }
    }
}
