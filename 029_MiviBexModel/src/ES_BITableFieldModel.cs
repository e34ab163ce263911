/*
 * Holds one field of a table model: its ids, its order, and its source field and node. It also
 * carries a rename, a calculation formula, summary, sort and geo settings, map-dimension and
 * reference links, and the linked ES_DataFieldModel. It contains no logic beyond property storage.
 */
using System.Xml.Serialization;
using MiviBex.Common;

namespace MiviBex.Model
{
    /// <summary>
    /// 表模型字段对象类
    /// </summary>
    public class ES_BITableFieldModel
    {
        // Read by the chart and sync code; not columns of ES_BITableField.
        public int IsIdField { get; set; }
        public string TableFldCode { get; set; }
        public bool IsMapDim { get; set; }
        public int MapDimFldId { get; set; }
        public int RefFldId { get; set; }
        /// <summary>
        /// SendOutFld is nullable, so code that reads it must allow for an unset value.
        /// </summary>
        public int? SendOutFld { get; set; }
        public int ShowField { get; set; }

        /// <summary>
        /// The backing fields give new instances "" for Rename and CalFormula, and 0 for GeoType,
        /// SumMode and OrderType. Those strings stay non-null unless someone assigns null.
        /// </summary>
        private string _Rename = "";
        private string _CalFormula="";
        private int _SumMode;
        private int _GeoType=0;
        private int _OrderType;

        public int TableFldId { get; set; }
        
        public int TableId { get; set; }
        public int FldId { get; set; }
        public string Rename 
        {
            get { return _Rename; }
            set { _Rename = value; }
        }
        public string CalFormula 
        {
            get { return _CalFormula; }
            set { _CalFormula = value; }
        }
        public int SumMode 
        {
            get { return _SumMode; }
            set { _SumMode = value; }
        }
        public int OrderNum { get; set; }
        public int GeoType
        {
            get { return _GeoType; }
            set { _GeoType = value; }
        }
        public int SrcTableFldId { get; set; }
        public int SrcReNodeId { get; set; }
        public int OrderType
        {
            get { return _OrderType; }
            set { _OrderType = value; }
        }

        /// <summary>
        /// 数据字段
        /// </summary>
        public ES_DataFieldModel DataField { get; set; }
    }
}
