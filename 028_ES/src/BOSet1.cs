/*
 * Holds a server and a local database accessor and points the inherited m_oDba at either one;
 * Connect or a JoinTrans overload sets both before Link2Server_ or Link2Local_ switches between
 * them.
 */
using CLDBCommon;

public abstract class BOSet1 : BOSet
{
    protected IDBAccessor m_oDba2Server;
    protected IDBAccessor m_oDba2Local;

    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey);
        // Copied after base.Connect, so it captures m_oDba as that call left it.
        m_oDba2Server = m_oDba;
        m_oDba2Local = DBHelper.CreateDba2Local(m_sLocalDbKey, "");
    }
    
    public void JoinTrans (IDBAccessor dba2Server, IDBAccessor dba2Local)
    {
        m_oDba2Server = dba2Server;
        m_oDba2Local = dba2Local;
        base.JoinTrans(m_oDba2Server);
    }

    public void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
        m_oDba2Server = m_oDba;
        m_oDba2Local = DBHelper.CreateDba2Local(m_sLocalDbKey, "");
    }

    internal void SetLocalDba(IDBAccessor b) { m_oDba2Local = b; }
    
    protected void Link2Server_() { m_oDba = m_oDba2Server; }
    protected void Link2Local_() { m_oDba = m_oDba2Local; }
}
