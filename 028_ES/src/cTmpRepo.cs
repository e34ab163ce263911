/*
 * Repository built on cBORepo that keeps an ESDataRef helper on its own connection or transaction:
 * each Connect, ConnectLocal and JoinTrans overload runs the base version first, then joins the
 * helper, so both work in one database context.
 */
using CLDBCommon;

public partial class cTmpRepo : cBORepo
{

    private IDBAccessor dbAccessor;
    private ESDataRef Helper = new ESDataRef();

    /// <summary>
    /// Runs no connect call; Connect, ConnectLocal or JoinTrans must follow before use.
    /// </summary>
    public cTmpRepo() { }
    public cTmpRepo(CESTypeConnState connState, string dbcSourceKey = "", string localDbKey = "") {
        Connect(connState, dbcSourceKey, localDbKey);
    }

    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "") {
        base.Connect(st, otherDB, localDbKey);
        Helper.JoinTrans(this);
    }
    public void Connect(IDBAccessor dba) {
        base.Connect(dba);
        // The helper joins m_oDba as it stands after the base call, so this order matters.
        Helper.JoinTrans(m_oDba);
    }
    public void ConnectLocal(string key = "", string fileName = "") {
        base.ConnectLocal(key, fileName);
        Helper.JoinTrans(m_oDba);
    }
    public void JoinTrans(IDBAccessor dba) {
        base.JoinTrans(dba);
        Helper.JoinTrans(m_oDba);
    }
    public void JoinTrans(BaseDBOperator x) {
        base.JoinTrans(x);
        Helper.JoinTrans(x);
    }
}
