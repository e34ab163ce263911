/*
 * One template table: its ids, name, CESEnum_TabStyle style, its fields, a Created flag and a part
 * name.
 */
using System.Collections.Generic;

namespace EsWeb.Models
{
    public class WordTmpTblModel
    {
        public int Id { get; set; }
        public int RttId { get; set; }
        public string Name { get; set; }
        public CESEnum_TabStyle Style { get; set; }
        public List<WordTmpFldModel> Flds { get; set; }

        public bool Created { get; set; }
        public string PartName { get; set; }

        /// <summary>
        /// Flds starts as an empty list so fields can be added without a null check.
        /// </summary>
        public WordTmpTblModel()
        {
            this.Flds = new List<WordTmpFldModel>();
        }
    }
}
