using System;

namespace BriroDor.ValueObject
{
    /// <summary>
    /// A field of an ES table, as ES_v_DataField gives it.
    /// </summary>
    public class EsWxDataField
    {
        public int FldId { get; set; }
        public int DtId { get; set; }
        public String FldName { get; set; }
        public String RealName { get; set; }
        public int FldNo { get; set; }
        public int BaseType { get; set; }
        public String DataType { get; set; }
    }
}
