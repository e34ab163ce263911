/*
 * Abstract base for objects that work with a database. It holds the accessor, connection state,
 * transaction flags, local database key and source file path, and exposes the accessor and state
 * read-only as dba and st. It keeps DBMSType2 in its own field to meet ESBaseObj's abstract
 * property.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Data.Common;
using Newtonsoft.Json;


public abstract class BaseDBOperator : ESBaseObj
{
    /// <summary>
    /// DBMS連接物件 (註:插入的實際主機資料很有可能不是此DBMS,可以開啟不同連線)
    /// </summary>
    protected CLDBCommon.IDBAccessor m_oDba;

    /// <summary>
    /// 連線狀態
    /// </summary>
    public CESTypeConnState st
    {
        get
        {
            return m_oConnState;
        }
    }


    /// <summary>
    /// Transaction bookkeeping: a flag for a transaction begun by another object, and a count that
    /// starts at 0.
    /// </summary>
    protected bool m_bInTransTriggerByOther = false;
    protected int m_iTransNum = 0;

    protected bool m_bExisting;
    protected CESTypeConnState m_oConnState;
    /// <summary>
    /// 本地端DB的KEY
    /// </summary>
    protected string m_sLocalDbKey = "";


    /// <summary>
    /// SET檔的主檔(main table)物件
    /// </summary>
    List<BOTable> m_hTables = new List<BOTable>();

    //src檔的實體檔路徑+檔名
    protected string m_sSourceFilePath;


    /// <summary>
    /// 記錄DBMS Type
    /// </summary>
    private DBMSTypes m_iDBMSType2;
    /// <summary>
    /// DBMS連接物件 (註:插入的實際主機資料很有可能不是此DBMS,可以開啟不同連線) 
    /// </summary>
    public CLDBCommon.IDBAccessor dba
    {
        // Read-only; subclasses assign m_oDba directly because it is protected.
        get
        {
            return m_oDba;
        }
    }

    public override CLDBCommon.DBMSTypes DBMSType2
    {
        get
        {
            return m_iDBMSType2;
        }
        set
        {
            m_iDBMSType2 = value;
        }
    }
}
