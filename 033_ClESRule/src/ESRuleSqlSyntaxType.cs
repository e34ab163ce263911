/*
 * Defines four SQL syntax variants as enum values numbered 0 through 3.
 */
namespace ClESRule
{
	public enum ESRuleSqlSyntaxType
	{
		kSqlSyntaxSql92,
		kSqlSyntaxMsSql,
		kSqlSyntaxOracle,
		kSqlSyntaxSqlite
	}
}
