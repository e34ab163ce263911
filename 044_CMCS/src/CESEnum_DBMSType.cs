using CLDBCommon;

/// <summary>
/// Numeric values are fixed codes for each database system; changing them changes which system a
/// stored value selects.
/// </summary>
public enum CESEnum_DBMSType
{
    //-1	    SqLite
    //0     Microsoft SQL SERVER
    //1     Microsoft Jet
    //2     Sybase Power Builder or ADB
    //3     Oracle
    //4     INFORMIX
    //5     MySql
    //6     IBM DB2
    //7     IBM DB2 for AS/400
    //8     Sybase SQL Anywhere
    //9     General ODBC Driver connector
    //10  	Oracle 11g
    //11  	DM
    //12    PostgreSQL
    esDsSqlite = -1,
    esDsSqlServer = 0,
    esDsAccess = 1,
    esDsSybase = 2,
    esDsOracle = 3,
    esDsInformix = 4,
    esDsMySql = 5,
    Db2 = 6,
    Db2ForAs400 = 7,
    esDsSqlAnywhere = 8,
    Odbc = 9,
    esDsOracle11g = 10,
    Dameng = 11,
    esDsPostgreSQL = 12
}
