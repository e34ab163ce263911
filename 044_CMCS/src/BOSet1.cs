using CLDBCommon;
using System.Data.OleDb;

public abstract class BOSet1 : BOSet
{

    /// <summary>
    /// Holds the server and local accessors side by side; Link2Server_ and Link2Local_ copy one of
    /// them into the inherited m_oDba.
    /// </summary>
    protected IDBAccessor m_oDba2Server;
    protected IDBAccessor m_oDba2Local;
    /// <summary>
    /// Takes m_oDba as the server accessor only after base.Connect has run, then builds a new local
    /// accessor from m_sLocalDbKey.
    /// </summary>
    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey);
        m_oDba2Server = m_oDba;
        m_oDba2Local = DBHelper.CreateDba2Local(m_sLocalDbKey, "");
    }
    /// <summary>
    /// Both accessors passed in are kept, and only the server one is handed to base.JoinTrans.
    /// </summary>
    public void JoinTrans(IDBAccessor dba2Server, IDBAccessor dba2Local)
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

    internal void SetLocalDba(IDBAccessor b)
    {
        m_oDba2Local = b;
    }

    protected void Link2Server_()
    {
        // Inherited operations use whichever accessor was linked last.
        m_oDba = m_oDba2Server;
    }
    protected void Link2Local_()
    {
        m_oDba = m_oDba2Local;
    }
}
public class _BORela
{
    public string Pk;
    public string Fk;
    public int Prompt;
}
