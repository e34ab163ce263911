namespace MiviBex.Model
{
    /// <summary>
    /// 派生字段 (ES_BITableReField): a field derived from another, as the standards' mapping
    /// (ES_DataFieldBLL.Get_BIStdFld) reads it back.
    /// </summary>
    public class ES_BITableReFieldModel
    {
        public int TbID_Origin { get; set; }
        public string Fld_Code_Origin { get; set; }
    }
}
