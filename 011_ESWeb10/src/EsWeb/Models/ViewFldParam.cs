/*
 * One view field: expression text, Name and Name_0, a base type code and an optional display
 * format.
 */
using System.Web;

namespace EsWeb.Models
{
    public class ViewFldParam
    {
        public string Expr { get; set; }
        public string Name { get; set; }
        public string Name_0 { get; set; }
        public int BaseType { get; set; }
        public DataFmtParam Fmt { get; set; }
    }
}
