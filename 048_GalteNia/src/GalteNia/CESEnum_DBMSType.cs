namespace GalteNia
{
    /// <summary>
    /// Only Sqlite has an explicit negative value. The enum's default is 0, which is esDsSqlServer,
    /// and each later member counts up by one from it.
    /// </summary>
    public enum CESEnum_DBMSType
    {
        /*Sqlite数据库*/
        esDsSqlite = -1,
        /// <summary>
        /// Sql Server服务器
        /// </summary>
        esDsSqlServer = 0,
        /// <summary>
        ///  Access数据库
        /// </summary>
        esDsAccess,
        /// <summary>
        /// Sybase
        /// </summary>
        esDsSybase,
        /// <summary>
        /// Oracle
        /// </summary>
        esDsOracle,
        /// <summary>
        /// Informix
        /// </summary>
        esDsInformix,
        /// <summary>
        /// MySql
        /// </summary>
        esDsMySql,
        /// <summary>
        /// DB2
        /// </summary>
        esDsDB2,
        /// <summary>
        /// DB2ForAS400
        /// </summary>
        esDsDB2ForAS400,
        /// <summary>
        /// SqlAnywhere
        /// </summary>
        esDsSqlAnywhere,
        /// <summary>
        ///  OLE DB connection-ODBC
        /// </summary>
        esDsODBC,
        /// <summary>
        /// Oracle数据库版本11g
        /// </summary>
        esDsOracle11g,
        /// <summary>
        /// 达梦7数据库
        /// </summary>
        esDsDM,
        /// <summary>
        /// This member is implicitly 12. Add new members after it, because inserting one earlier
        /// shifts the number behind every following name.
        /// </summary>
        esDsPostgreSQL,
    }
}
