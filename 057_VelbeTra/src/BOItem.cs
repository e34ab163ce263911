using System;
using CLDBCommon;
using AsIccBO;

/// <summary>
/// BO的共用，集合“BODesc”和“BOSet”的Base class
/// 名稱：BOItem.cs/vb.net
/// 功能：建立BOItem的base物件，主要為了使BODesc.cs和BOSet.cs的介面統一。
/// </summary>
public abstract class BOItem : ESBaseObj
{
    /// <summary>
    /// Holds whether the record already exists in the database.
    /// </summary>
    private bool m_bExistInDB;

    /// <summary>
    /// 每個BO法ㄧ，至少都有要create的dba和PROCESSING的dba，以示區分。
    /// 這樣init的對外介面為SetDbmsType(createDBMStype, processingdbmsType);之後就可以依此info連線了
    /// </summary>
    private CLDBCommon.DBMSTypes m_iDBMSType2;




    /// <summary>
    /// 如果記錄存在於DB, 則為 true (預設值為 true)
    /// </summary>
    public bool ExistsInDB
    {
        get
        {
            return m_bExistInDB;
        }
        set
        {
            m_bExistInDB = value;
        }
    }
    /// <summary>
    /// 每個BO法ㄧ，至少都有要create的dba和PROCESSING的dba，以示區分。
    /// 這樣init的對外介面為SetDbmsType(createDBMStype, processingdbmsType);之後就可以依此info連線了
    /// </summary>
    public override CLDBCommon.DBMSTypes DBMSType2
    {
        // Kept in BOItem's own field, separate from the one in BaseDBOperator.
        get
        {
            return m_iDBMSType2;
        }
        set
        {
            m_iDBMSType2 = value;
        }
    }


    /// <summary>
    /// 記錄是 怎麼+誰 創造此筆記錄
    /// </summary>
    public int CreUid { get; set; }
    /// <summary>
    /// 記錄是 怎麼+誰 創造此筆記錄
    /// </summary>
    public string CreUName { get; set; }
    /// <summary>
    /// 記錄是 怎麼+誰 創造此筆記錄
    /// </summary>
    public DateTime CreTime { get; set; }
    /// <summary>
    /// 記錄是 怎麼+誰 更新此筆記錄
    /// </summary>
    public int UpdUid { get; set; }

    /// <summary>
    /// 記錄是 怎麼+誰 更新此筆記錄
    /// </summary>
    public string UpdUName { get; set; }
    /// <summary>
    /// 記錄是 怎麼+誰 更新此筆記錄
    /// </summary>
    public DateTime UpdTime { get; set; }

}
