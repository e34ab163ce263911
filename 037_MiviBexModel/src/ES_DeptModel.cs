namespace MiviBex.Model
{
    /// <summary>
    /// 部门 (ES_Dept)
    /// </summary>
    public class ES_DeptModel
    {
        public int DeptId { get; set; }
        public string DeptNo { get; set; }
        public string DeptName { get; set; }
        public int SuperId { get; set; }
        public string Path { get; set; }
        public string DispName { get; set; }
        public string FullName { get; set; }
        public int IsOrg { get; set; }
        public int IsOuter { get; set; }
        public string AdminName { get; set; }
        public int OrdNum { get; set; }
    }
}
