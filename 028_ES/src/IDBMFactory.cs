/*
 * Chooses the IDBM20 subclass for a DBMS type and connects it with the given state; any unlisted
 * type gets an SQL Server instance.
 */
using CLDBCommon;

public class IDBMFactory
{
    public static IDBM20 CreateIDBM(CLDBCommon.DBMSTypes dBMSTypes, CESTypeConnState st)
    {
        if (dBMSTypes == CLDBCommon.DBMSTypes.dmODBC)
        {
            IDBM20 idbm = new IDBMSqlServer();
            idbm.Connect(st, "", "");
            return idbm;
        }
        else if (dBMSTypes == CLDBCommon.DBMSTypes.dmKingbaseES)
        {
            IDBM20 idbm = new IDBMKingbaseES();
            idbm.Connect(st, "", "");
            return idbm;
        }
        else if (dBMSTypes == CLDBCommon.DBMSTypes.dmDM)
        {
            IDBM20 idbm = new IDBMDM();
            idbm.Connect(st, "", "");
            return idbm;
        }
        else if (dBMSTypes == CLDBCommon.DBMSTypes.dmOpenGauss)
        {
            IDBM20 idbm = new IDBMOpenGauss();
            idbm.Connect(st, "", "");
            return idbm;
        }
        // This fallback instance is returned without Connect being called, unlike the four
        // branches above.
        return new IDBMSqlServer();
    }
}
