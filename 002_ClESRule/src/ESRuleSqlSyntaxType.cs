namespace ClESRule
{
    /// <summary>
    /// 条件SQL类型
    /// </summary>
    public enum ESRuleSqlSyntaxType
    {
        /// <summary>
        /// ANSI SQL92
        /// </summary>
        kSqlSyntaxSql92,
        /// <summary>
        /// MS SQL
        /// </summary>
        kSqlSyntaxMsSql,
        /// <summary>
        /// Oracle
        /// </summary>
        kSqlSyntaxOracle,
        /// <summary>
        /// SQLite
        /// </summary>
        kSqlSyntaxSqlite
    };

}
