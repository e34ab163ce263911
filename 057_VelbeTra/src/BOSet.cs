/*
 * Abstract base for a form's business-object set: one main table plus string-keyed sub-tables,
 * worked on through the inherited database operator. Subclasses supply Init_, GetBO_ and SetBO_.
 * Per sub-table options say whether the table is read and saved, how it relates to the main table,
 * its save action, default ordering and extra join. Private lists and a map gather the key filters
 * for update and delete actions on dependent tables.
 */
using System.Collections.Generic;
using System.Data.Common;
using CLDBCommon;

/// <summary>
///一個表單的modules,(每個modules相當於一個desc file
/// </summary>
public abstract class BOSet : BaseDBOperator
{
    /// <summary>
    /// Equals the first Enum_SetErr value; the three errors here take 10120 to 10122.
    /// </summary>
    private const int m_iErrBase = 10120;
    private const char m_cSep = ',';

    /// <summary>
    /// 刪除時的行為模式
    /// </summary>
    protected enum Enum_DelAction
    {
        none=0,
        /// <summary>
        /// 相對跟隨刪除 (跨多個資料表)
        /// 假設刪除客戶資料，連帶會把套用他的訂單一起刪掉
        /// </summary>
        cascade = 1,
        /// <summary>
        /// 限制 (跨多個資料表)
        /// 假設刪除客戶資料，如果有訂單使用他，就不讓刪
        /// </summary>
        restrict = 2,
        /// <summary>
        /// 連接其他成員欄位清空 (跨多個資料表)
        /// 假設刪除客戶資料，基本資料中，使用該客戶的欄位會清空
        /// </summary>
        setnull = 3,
        /// <summary>
        /// 連接其他成員欄位設為Default值 (跨多個資料表)
        /// </summary>
        setdefault = 4
    }

    protected abstract void Init_();
    protected abstract void GetBO_();
    protected abstract void SetBO_();

    /// <summary>
    /// 主表的BODesc物件 (此表若已於DB存在，讀入內容於此物件內)
    /// </summary>
    public BOTable MainTable
    {
        get
        {
            // Has no setter and m_oMainTable is private, so only BOSet itself can assign the main
            // table.
            return m_oMainTable;
        }
    }

    /// <summary>
    /// getone時用於定義抓取方式(如: byPK, byFilter)
    /// </summary>
    protected enum Enum_GetBy
    {
        byPk = 0,
        byFilter = 1
    }

    /// <summary>
    /// SubTable用於定義save的建立方式
    /// </summary>
    protected enum Enum_SaveAction
    {
        none = 0,
        add = 1,
        update = 2,
        /// <summary>
        /// 合併修改或新增
        /// </summary>
        add_upd = 3
    }

    /// <summary>
    /// 主表的BODesc物件
    /// </summary>
    private BOTable m_oMainTable;
    /// <summary>
    /// 主體與其子體的關係
    /// </summary>
    internal Dictionary<string, BOTable> m_hTables = new Dictionary<string, BOTable>();
    /// <summary>
    /// Keyed by string like m_hTables, holding each sub-table's _TableProp options.
    /// </summary>
    protected Dictionary<string, _TableProp> m_hSubTableProp = new Dictionary<string, _TableProp>();
    /// <summary>
    /// 記錄所有update statement的pk filter
    /// </summary>
    private List<_TableProp2> m_aAllUpdateFilterInPks = new List<_TableProp2>();
    /// <summary>
    /// The list keeps delete key filters in order, while the map finds one by its string key.
    /// </summary>
    private List<_TableProp2> m_aAllDeleteFilterInPks = new List<_TableProp2>();
    private Dictionary<string, _TableProp2> m_hAllDeleteFilterInPks = new Dictionary<string, _TableProp2>();

    private BOTable m_oToReplaceUserIdInTable;

    /// <summary>
    /// 錯誤訊息
    /// </summary>
    private enum Enum_SetErr
    {
        /// <summary>
        /// Numbers start at m_iErrBase and rise by one.
        /// </summary>
        restrict_delete = 10120,
        pk_in_maintable_must_set = 10121,
        undefined = 10122
    }
    protected enum Enum_RelaType
    {
        None = 0,
        One2One = 1,
        One2Many = 2
    }
    protected class _TableProp
    {
        /// <summary>
        /// GetIt and SaveIt say whether the sub-table is read and written; RelaType and SaveAction
        /// say how.
        /// </summary>
        public bool GetIt;
        public bool SaveIt;
        public Enum_RelaType RelaType;
        public Enum_SaveAction SaveAction;
        public string DftOrderFlds;
        public string AttchJoin;
    }
    private class _TableProp2
    {
        /// <summary>
        /// Describes one dependent table with separate actions for delete and update, the fields it
        /// matches and the keys to keep; NonSupportInnerType starts at 0.
        /// </summary>
        public string TableWithDot;
        public Enum_DelAction DelAction;
        public Enum_DelAction UpdAction;
        public List<string> Flds;
        public List<string> KeepChgKeys;
        public string NonSupportDb;
        public int NonSupportInnerType = 0;
        public string ForceDelWiColumns;
    }
}
