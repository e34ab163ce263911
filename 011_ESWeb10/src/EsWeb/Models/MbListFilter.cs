/*
 * Holds one list filter: a field id, its values, a UseText flag and an ItemData number.
 */
using System.Collections.Generic;

namespace EsWeb.Models
{
    public class MbListFilter
    {
        public int FldId { get; set; }
        public bool UseText { get; set; }
        public List<string> Vals { get; set; }
        public int ItemData { get; set; }
    }
}
