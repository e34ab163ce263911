/*
 * Represents one table or its view inside a business object: its names, spec, alias and display
 * name, its fields keyed by string, its primary-key field string and alternate keys, and the
 * record count of the last fetch. Most properties have private setters, so only BOTable itself
 * fills them. The database accessor and connection state come from BaseDBOperator.
 */
using System.Collections.Generic;
using CLDBCommon;
using System.Web;


/// <summary>
///單一table
/// </summary>
public class BOTable:BaseDBOperator
{




    public string TableName
    {
        get;private set;
    }
    public string TableSpec
    {
        get;
        private set;
    }

    public string ViewName
    {
        get;
        private set;
    }
    public string ViewSpec
    {
        get;
        private set;
    }
    public string TableAlias
    {
        get;
        private set;
    }
    public string TableNameDisp
    {
        get;
        private set;
    }
    public Dictionary<string, BOFld> Flds
    {
        get;
        private set;
    }
    public string PkFlds
    {
        get;
        private set;
    }
    public int AkNum
    {
        get;
        private set;
    }
    public Dictionary<int, string> Aks
    {
        get;
        private set;
    }

    /// <summary>
    /// 取出 BO 最近一次 GetDataSet 方法下, Sql stmt 的 recordcount, 
    /// (意指此值表示 BO 於 DB 內存有幾筆資料, 不是取得的幾筆而已)
    /// </summary>
    public int RecordNum
    {
        // Unlike most properties here, RecordNum has a public setter.
        get;
        set;
    }
    public bool Changed
    {
        get;
        private set;
    }
    public string Db
    {
        get;
        private set;
    }
    public string DftOrderFlds
    {
        get;set;
    }
    internal string brq
    {
        set;get;
    }
    public CLDBCommon.DBMSTypes FdsDbmsType
    {
        get;set;
    }
    /// <summary>
    /// Its three members match the current, old and filter value lists each BOFld holds.
    /// </summary>
    private enum Enum_DataModifyState
    {
        useValue=0,
        useOldValue=1,
        useFilter=2
    }
    /// <summary>
    /// Numbers run from 10100 to 10106, below BOSet's range at 10120; Undefined is -1.
    /// </summary>
    private enum Enum_SetErr
    {
        Undefined = -1,
        sysId_not_defined = 10100,
        fld_not_defined = 10101,
        getone_not_found = 10102,
        cannot_delete_selfref_exists = 10103,
        duplicate_key = 10104,
        string_too_long = 10105,
        is_not_date = 10106
    }

        private const char m_cSep = ',';
        /// <summary>
        /// Holds 10100, the sysId_not_defined number, as an int constant.
        /// </summary>
        private const int m_iSysId = (int)Enum_SetErr.sysId_not_defined;

        /// <summary>
        /// 代表每個AK有幾個fld的mapping(當取rs的value時需要用到)
        /// </summary>
        private Dictionary<int, int> m_hAkFldNum;

        protected List<_BORela> m_relas = new List<_BORela>();

            /// <summary>
            /// Auto-properties above with similar names keep their own storage and do not read
            /// these fields.
            /// </summary>
            private string m_sTableName;
            private string m_sTableSpec;
            private string m_sViewName;
            private string m_sViewSpec;
            private string m_sTableAlias;
            private short m_iCloned;
}
