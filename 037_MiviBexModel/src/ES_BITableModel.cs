/*
 * Describes one BI table: its name, category, built-in marker, data ids, generated data view,
 * filter and rule text, database type, creator details and field list.
 */
using System;
using System.Collections.Generic;

namespace MiviBex.Model
{
    public class ES_BITableModel
    {
        /// <summary>
        /// ClassId starts at -1 rather than 0, so a new table reports -1 until a category is
        /// assigned.
        /// </summary>
        private int _ClassId = -1;
        public int TableId { get; set; }
        public string TableName { get; set; }
        public int ClassId { get { return _ClassId; } set { _ClassId = value; } }
        public int BuiltIn { get; set; }
        private int _DtId;
        public int DtId { get { return _DtId; } set { _DtId = value; } }
        public int ObjId { get; set; }
        private bool _GenDataView = false;
        public bool GenDataView { get { return _GenDataView; } set { _GenDataView = value; } }
        /// <summary>
        /// DataView, FilterCond and RuleSpec start as empty strings, and DBType starts at zero. The
        /// setters store any value unchanged, null included.
        /// </summary>
        private string _DataView = "";
        public string DataView { get { return _DataView; } set { _DataView = value; } }
        private string _FilterCond = "";
        public string FilterCond { get { return _FilterCond; } set { _FilterCond = value; } }
        private string _RuleSpec = "";
        public string RuleSpec { get { return _RuleSpec; } set { _RuleSpec = value; } }
        private int _DBType = 0;
        public int DBType { get { return _DBType; } set { _DBType = value; } }

        public DateTime CreateTime { get; set; }
        public int CreateUserId { get; set; }
        public string CreateUser { get; set; }

        /// <summary>
        /// FieldList is a public field created empty with each instance, so it is not null on a new
        /// object. A caller can still replace it with null.
        /// </summary>
        public List<ES_BITableFieldModel> FieldList = new List<ES_BITableFieldModel>();
    }
}
