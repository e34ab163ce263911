/*
 * Pairs an integer Id with a list of SortFldParam entries.
 */
using System.Collections.Generic;
using System.Web;

namespace EsWeb.Models
{
    public class GrpFldParam
    {
        public int Id { get; set; }
        public List<SortFldParam> GrpSortFlds { get; set; }
    }
}
