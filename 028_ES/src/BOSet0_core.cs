/*
 * Holds the shared state that the BOSet partial class works on: the case-insensitive dictionaries
 * of sub-tables and their properties, the main and log tables, the foreign-key lists, and the
 * enums that encode relation, save and delete actions. _FkDef stores each key as parallel lists of
 * father and child fields.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;

public abstract partial class BOSet : BaseDBOperator
{
    /// <summary>
    /// Resource id passed to SetErr when a restrict key blocks a delete; it has the same value as
    /// ESErr.restrict_delete.
    /// </summary>
    private const int ErrRestrictDelete = 10120;
    /// <summary>
    /// Separator used when splitting field lists and sub-table lists.
    /// </summary>
    private const char FldSepChar = ',';

    protected virtual void Init_() { }
    protected virtual void GetBO_() { }
    protected virtual void SetBO_() { }

    protected BOSet()
    {
    }

    private enum ESErr : int
    {
        //DB Operation
        restrict_delete = 10120,
        pk_in_maintable_must_set = 10121,
        undefined = 10122
    }
    
    protected enum Enum_GetBy : int
    {
        byPk = 0,
        byFilter = 1,
    }

    protected enum Enum_SaveAction : int
    {
        none = 0,
        add = 1,
        update = 2,
        add_upd = 3,
    }

    protected class _TableProp
    {
        public _TableProp()
        {
            GetIt = false;
            SaveIt = false;
            RelaType = Enum_RelaType.One2Many;
        }
        public bool GetIt;
        public bool SaveIt;
        public Enum_RelaType RelaType;
        public Enum_SaveAction SaveAction;        
        public string DftOrderFlds = "";
        public string AttchJoin = "";
    }

    protected enum Enum_DelAction : int
    {
        none = 0,
        cascade = 1,
        restrict = 2,
        setnull = 3,
        setdefault = 4,
    }

    protected enum Enum_RelaType : int
    {
        None = 0,
        One2One = 1,
        One2Many = 2,
    }

    /// <summary>
    /// Both dictionaries ignore case, so table names can be given in any case.
    /// </summary>
    internal Dictionary<string, BOTable> m_SubTables = new Dictionary<string, BOTable>(StringComparer.OrdinalIgnoreCase);
    protected Dictionary<string, _TableProp> m_hSubTableProp = new Dictionary<string, _TableProp>(StringComparer.OrdinalIgnoreCase);
    BOTable m_MainTable = new BOTable();
    private BOTable logDefTable = new BOTable();

    #region _fk
    /// <summary>
    /// Children come before their fathers in this list, and Delete relies on that order.
    /// </summary>
    List<_FkDef> m_arrFks = new List<_FkDef>();
    List<_FkDef> m_arrActualFks = new List<_FkDef>();
    /// <summary>
    /// Holds the first fk added for each sub-table, looked up without regard to case.
    /// </summary>
    Dictionary<string, _FkDef> m_hashSub2Fk = new Dictionary<string, _FkDef>(StringComparer.OrdinalIgnoreCase);

    //assist class define for foreign key, support fk name as 1 fld, as comp fld , as simple or recursive
    private class _FkDef
    {
        public _FkDef()
        {
        }
        public string subTableDb = null;
        public List<string> arrPks = new List<string>();
        public List<string> arrFks = new List<string>();
        public string subTable = "";
        public string fatherTable = "";
        public Enum_DelAction delAction = Enum_DelAction.cascade;
        public Enum_DelAction updAction = Enum_DelAction.cascade;
        public int restrictDesc = 0;
        /// <summary>
        /// Returns the name qualified by the DBMS-specific separator when a database is recorded,
        /// and the bare subTable otherwise.
        /// </summary>
        public string WholeDbTName(CLDBCommon.DBMSTypes dbmsType)
        {
            if (subTableDb != null)
            {
                return subTableDb + SqlHelper.DBNameSepTName(dbmsType) + subTable;
            }
            else
                return subTable;
        }
    }
    #endregion
}
