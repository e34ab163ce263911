namespace MiviBex.BLL
{
    /// <summary>
    /// 报表数据表业务层
    /// </summary>
    public partial class ES_BITableBLL
    {
    }
}
