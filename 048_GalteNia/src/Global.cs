
/// <summary>
/// 主数据库管理类
/// </summary>
public static class Global
{
    /// <summary>
    /// 数据库管理器对象
    /// </summary>
    public static DBAgent g_DBAgent = new DBAgent();
}
