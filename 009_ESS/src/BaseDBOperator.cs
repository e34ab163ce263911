/*
 * Keeps one database accessor and a nesting depth of transactions for derived operators. A
 * Connect, ConnectLocal or JoinTrans call has to come first, since the transaction methods read
 * m_oDba. BeginTrans raises the depth and only the outermost call opens a real transaction;
 * CommitTrans and the flagged RollbackTrans lower it and touch the database only when it is back
 * at zero. After JoinTrans these methods return at once and leave the transaction to the operator
 * that owns the accessor.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using CLDBCommon;

public abstract class BaseDBOperator : ESBaseObj {
    protected IDBAccessor m_oDba;

    /// <summary>
    /// Set by JoinTrans; while true, BeginTrans, CommitTrans, both RollbackTrans overloads and
    /// EndTrans return without changing anything.
    /// </summary>
    protected bool m_bInTransTriggerByOther;
    /// <summary>
    /// Depth of BeginTrans calls not yet matched by a commit, rollback or EndTrans; kept at zero or
    /// above.
    /// </summary>
    protected int m_iTransNum;
    protected bool m_bExisting;

    protected CESTypeConnState m_oConnState;

    protected string m_sLocalDbKey;

    private List<BOTable> m_oBOTables;

    [MethodImpl( MethodImplOptions.NoInlining )]
    public void Connect( CESTypeConnState st, string otherDB = "", string localDbKey = "" ) {
        CESTypeConnState state = st;

        if ( otherDB != "" ) {
            state.db = otherDB;
        }

        m_oDba = DBHelper.CreateDba( state );
        m_bInTransTriggerByOther = false;
        m_oConnState = state;
        m_sLocalDbKey = string.IsNullOrEmpty( localDbKey ) ? st.db : localDbKey;
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    public void Connect( IDBAccessor dba ) {
        m_oDba = dba;
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    public void ConnectLocal( string key, string fileName = "" ) {
        m_oDba = DBHelper.CreateDba2Local( key, fileName );
        m_sLocalDbKey = key;
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected IDBAccessor GetLocalDba( string key = "", string fileName = "" ) {
        if ( string.IsNullOrEmpty( key ) ) {
            key = m_sLocalDbKey;
        }

        if ( string.IsNullOrEmpty( key ) ) {
            key = m_oDba.db;
        }

        return DBHelper.CreateDba2Local( key, fileName );
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    public void JoinTrans( IDBAccessor dba ) {
        m_oDba = dba;
        m_bInTransTriggerByOther = true;
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    public void JoinTrans( BaseDBOperator x ) {
        JoinTrans( x.m_oDba );
        m_oConnState = x.m_oConnState;
        m_sLocalDbKey = string.IsNullOrEmpty( x.m_sLocalDbKey ) ? m_oConnState.db : x.m_sLocalDbKey;
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void BeginTrans( ref bool markInTrans ) {
        if ( m_bInTransTriggerByOther ) {
            return;
        }

        // Nesting example: at depth 0 a real begin is issued and depth becomes 1, and a second
        // call only raises it to 2; if the accessor is already in a transaction at depth 0, no
        // begin is issued but the depth still rises, so the last commit here commits that
        // transaction.
        if ( m_iTransNum == 0 && !m_oDba.inTrans ) {
            m_oDba.BeginTrans();
        }

        m_iTransNum++;
        markInTrans = true;
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected bool CommitTrans( ref bool markInTrans ) {
        if ( m_bInTransTriggerByOther ) {
            return true;
        }

        // Set before the accessor commit is called, so the finally block clears the registered
        // tables even when that commit throws.
        bool isTransCommited = false;
        try {
            m_iTransNum--;

            if ( m_iTransNum < 0 ) {
                m_iTransNum = 0;
            }

            markInTrans = false;
            if ( m_iTransNum == 0 && m_oDba.inTrans ) {
                isTransCommited = true;
                m_oDba.CommitTrans();
            }

            return true;
        } catch {
            SetErr( m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed );

            // On error number 8152 each table registered through SetBOTable runs its follow-up
            // step; a failure there overwrites the error just recorded.
            if ( m_oDba.errNumber == 8152 ) {
                try {
                    foreach ( var x in m_oBOTables ) {
                        x.PerfOperationsAfterNotPrimaryKeyClustered();
                    }
                } catch ( Exception pie ) {
                    SetErr( pie.Message, -1, CESEnum_ErrType.Customed );
                }
            }

            return false;
        } finally {
            if ( isTransCommited ) {
                m_oBOTables.Clear();
            }
        }
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void RollbackTrans() {
        if ( m_bInTransTriggerByOther ) {
            return;
        }

        if ( m_oDba.inTrans ) {
            m_oDba.RollbackTrans();
            m_iTransNum = 0;
        }
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void RollbackTrans( ref bool markInTrans ) {
        if ( m_bInTransTriggerByOther ) {
            return;
        }

        if ( !markInTrans ) {
            return;
        }

        markInTrans = false;

        if ( m_iTransNum > 0 ) {
            m_iTransNum--;
        }

        if ( m_iTransNum == 0 && m_oDba.inTrans ) {
            m_oDba.RollbackTrans();
        }
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void EndTrans( bool inTrans ) {
        if ( m_bInTransTriggerByOther ) {
            return;
        }

        if ( !inTrans ) {
            return;
        }

        if ( m_iTransNum > 0 ) {
            m_iTransNum--;
        }
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected string dbFuncSpec( CESEnum_dbFunc funcName ) {
        return SqlHelper.dbFuncSpec( funcName, m_oDba.DBMSType );
    }

    public IDBAccessor dba {
        [MethodImpl( MethodImplOptions.NoInlining )]
        get { return m_oDba; }
    }

    public CESTypeConnState st {
        [MethodImpl( MethodImplOptions.NoInlining )]
        get { return m_oConnState; }
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected BOTable CreateLocalDt( string dtName ) {
        BOTable dt = new BOTable();
        dt.ConnectLocal( m_sLocalDbKey, "" );
        dt.SetTableName( dtName, "", "", "", "" );

        dt.AddField( "n", ESDataTypes.Int16, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true );
        dt.AddField( "name", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true );
        dt.AddField( "rowNo", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true );

        return dt;
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void SetBOTable( BOTable t ) {
        m_oBOTables.Add( t );
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected BaseDBOperator() {
        m_oConnState = new CESTypeConnState();
        m_sLocalDbKey = "";

        m_oBOTables = new List<BOTable>();
    }
}
