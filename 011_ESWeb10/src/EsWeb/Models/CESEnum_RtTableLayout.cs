namespace EsWeb.Models
{
    /// <summary>
    /// Starts at 1, so a default 0 matches no layout.
    /// </summary>
    public enum CESEnum_RtTableLayout
    {
        Simple = 1,    //简单表格，此时  表示有多条记录
        ByRow = 2,     //  按行表格
        ByCol = 3,     //  按列表格
        Cross = 4,     //交叉表格
    }

    
}
