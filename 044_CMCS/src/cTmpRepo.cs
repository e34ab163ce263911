/*
 * Extends the base repository so that each connect or transaction-join method first runs the base
 * version and then has its own cDomainDC member join the same accessor or operator, so both work
 * on one connection.
 */
using System.Data.Common;
using CLDBCommon;
using Newtonsoft.Json;

public partial class cTmpRepo : cBORepo
{
    IDBAccessor bdk;

    /// <summary>
    /// Built with the repository but joined to a connection only when one of the connect or join
    /// methods runs; the parameterless constructor leaves it unjoined.
    /// </summary>
    cDomainDC domain_dc = new cDomainDC();
    public cTmpRepo()
    {
    }

    public cTmpRepo(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        this.Connect(st,otherDB,localDbKey);
    }

    public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey);	
        domain_dc.JoinTrans(this);
    }

    public new void Connect(IDBAccessor dba)
    {
        base.Connect(dba);
        domain_dc.JoinTrans(m_oDba);
    }

    public new void ConnectLocal(string key = "",string fileName = "")
    {
        base.ConnectLocal(key, fileName);
        domain_dc.JoinTrans(m_oDba);
    }

    public new void JoinTrans(IDBAccessor dba)
    {
        base.JoinTrans(dba);
        domain_dc.JoinTrans(m_oDba);
    }

    public new void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
        domain_dc.JoinTrans(x);
    }
}
