/*
 * Abstract base that tracks whether an object is stored in the database and keeps a DBMS type for
 * the overridden accessors.
 */
using CLDBCommon;

public abstract class ESDmBase : ESBaseObj
{

    private bool m_bExistsInDB;



    /// <summary>
    /// Each subclass shown implements this by setting ExistsInDB to true.
    /// </summary>
    internal abstract void OnLoaded();
    private CLDBCommon.DBMSTypes m_iDBMSType2;
    public override CLDBCommon.DBMSTypes get_DBMSType2() {
        return m_iDBMSType2;
    }

    public override void set_DBMSType2(CLDBCommon.DBMSTypes value) {
        m_iDBMSType2 = value;
    }
    public bool ExistsInDB
    {
        get
        {
            return m_bExistsInDB;
        }

        set
        {
            m_bExistsInDB = value;
        }
    }

}
