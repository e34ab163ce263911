/*
 * Describes one drill tied to a CId, with Level1 to Level4 table field ids, code and key field ids
 * with their show fields, and a list of ES_BITableFieldModel items. Every id is a plain int that
 * reads 0 until set.
 */
using System;
using System.Collections.Generic;

namespace MiviBex.Model
{
    public class ES_BIAnalyseDrillModel
    {
        // The drill template a board builder made it from (0 none), and the map dimension it shows.
        public int MobanType { get; set; }
        public int DimDetailId { get; set; }

        public int DrillId { get; set; }
        public int CId { get; set; }
        public string Name { get; set; }
        public int Type { get; set; }
        /// <summary>
        /// The levels are four fixed properties rather than a collection, so this type holds at
        /// most four levels.
        /// </summary>
        public int Level1TableFldId { get; set; }
        public int Level2TableFldId { get; set; }
        public int Level3TableFldId { get; set; }
        public int Level4TableFldId { get; set; }
        public int CodeTableFldId { get; set; }
        public string CodeRange { get; set; }
        public int CodeShowTableFldId { get; set; }
        public int KeyTableFldId { get; set; }
        public int KeyParentTableFldId { get; set; }
        public int KeyShowTableFldId { get; set; }
        public bool Auto { get; set; }
        public int StdId { get; set; }
        /// <summary>
        /// Backed by a field created with the object, so a new instance returns an empty list; the
        /// setter stores whatever it is given, null included.
        /// </summary>
        public List<ES_BITableFieldModel> DrillFldList
        {
            get { return _DrillFldList; }
            set { _DrillFldList = value; }
        }
        List<ES_BITableFieldModel> _DrillFldList = new List<ES_BITableFieldModel>();
    }
}
