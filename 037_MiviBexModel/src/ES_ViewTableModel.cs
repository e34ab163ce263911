namespace MiviBex.Model
{
    /// <summary>
    /// 视图表 (ES_ViewTable): the statements of a data table that is a view, keyed by DtId.
    /// </summary>
    public class ES_ViewTableModel
    {
        public int DtId { get; set; }
        public int DirectSql { get; set; }
        public string SelectStmt { get; set; }
        public string CreateStmt { get; set; }
        public string ViewDesc { get; set; }
        public string BaseTables { get; set; }
        public string JoinCond { get; set; }
        public int useIsNull { get; set; }
        public string filter { get; set; }
        public int ClassId { get; set; }
        public string Remark { get; set; }
    }
}
