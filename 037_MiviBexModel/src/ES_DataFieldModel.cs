namespace MiviBex.Model
{
    /// <summary>
    /// 数据表字段 (ES_DataField): one field of a registered data table.
    /// </summary>
    public class ES_DataFieldModel
    {
        public string TableFldCode { get; set; }

        public int FldId { get; set; }
        public string DataType { get; set; }
        public int DtId { get; set; }
        public string FldName { get; set; }
        public int FldNo { get; set; }
        public int BaseType { get; set; }
        public string InnerType { get; set; }
        public int isIdentity { get; set; }
        public int NotNull { get; set; }
        public string RealName { get; set; }
        public int IfPk { get; set; }
        public int IdxId { get; set; }
        public string PicType { get; set; }
        public int L { get; set; }
        public string expr { get; set; }
        public string FldCode { get; set; }
    }
}
