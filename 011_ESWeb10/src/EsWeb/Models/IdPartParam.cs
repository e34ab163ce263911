/*
 * One IdPart entry: its part type, fixed text, system variable, year-month-day style, numeric
 * length and part id.
 */
using System.Web;

namespace EsWeb.Models
{
    public class IdPartParam
    {
        public CESEnum_IdPartType PartType { get; set; }
        public string FixText { get; set; }
        public CESEnum_IdSysVar SysVar { get; set; }
        public CESEnum_YmdStyle YmdStyle { get; set; }
        public int NumLen { get; set; }
        public int PartId { get; set; }
    }
}
