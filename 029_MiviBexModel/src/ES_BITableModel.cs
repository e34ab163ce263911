using System;
using System.Collections.Generic;

using System.Xml.Serialization;

namespace MiviBex.Model
{
    /// <summary>
    /// 表模型对象类
    /// </summary>
    public class ES_BITableModel
    {
        /// <summary>
        /// ClassId starts at -1. All other backing fields start at 0, false or empty, never null.
        /// </summary>
        private int _ClassId = -1;
        private int _DtId;
        private bool _GenDataView = false;
        private string _DataView = "";
        private string _FilterCond = "";
        private string _RuleSpec = "";
        private int _DBType = 0;

        /// <summary>
        /// 表ID
        /// </summary>
        public int TableId { get; set; }

        /// <summary>
        /// 表名
        /// </summary>
        public string TableName { get; set; }

        /// <summary>
        /// 类型ID
        /// </summary>
        public int ClassId 
        {
            get { return _ClassId; }
            set { _ClassId = value; }
        }


       /// <summary>
       /// 是否系统内建表
       /// </summary>
       /// <value></value>
        public int BuiltIn { get; set; }

        /// <summary>
        /// 外部数据库ID
        /// </summary>
        public int DtId 
        {
            get { return _DtId; }
            set { _DtId = value; }
        }

        /// <summary>
        /// 报表ID
        /// </summary>
        public int ObjId { get; set; }

        /// <summary>
        /// 生成数据视图
        /// </summary>
        public bool GenDataView
        {
            get { return _GenDataView; }
            set { _GenDataView = value; }
        }
        /// <summary>
        /// 数据视图定义
        /// </summary>
        public string DataView
        {
            get { return _DataView; }
            set { _DataView = value; }
        }

        /// <summary>
        /// 数据过滤条件
        /// </summary>
        public string FilterCond
        {
            get { return _FilterCond; }
            set { _FilterCond = value; }
        }

        /// <summary>
        /// 规则计算定义
        /// </summary>
        public string RuleSpec
        {
            get { return _RuleSpec; }
            set { _RuleSpec = value; }
        }

        /// <summary>
        /// 数据库类型 T0 本地数据库 T1 SQLServer T2 MySql T3 Oracle T4 DB2 T5 PostgreSQL
        /// </summary>
        public int DBType
        {
            // Codes: 0 local database, 1 SQL Server, 2 MySQL, 3 Oracle, 4 DB2, 5 PostgreSQL. The
            // default of 0 means local.
            get { return _DBType; }
            set { _DBType = value; }
        }

        /// <summary>
        /// 创建时间
        /// </summary>
        public DateTime CreateTime { get; set; }

        /// <summary>
        /// 创建者UserID
        /// </summary>
        public int CreateUserId { get; set; }

        /// <summary>
        /// 创建者UserName
        /// </summary>
        public string CreateUser { get; set; }
        // The columns ES_BITableDAL writes beside the creator: the kind of data table, the last editor,
        // and whether its data table was found (IsExist, when and why).
        public int TabDtType { get; set; }
        public int ModUserId { get; set; }
        public string ModUser { get; set; }
        public DateTime ModTime { get; set; }
        public int IsExist { get; set; }
        public DateTime? ExistTime { get; set; }
        public string ExistMsg { get; set; }

        /// <summary>
        /// 报表字段列表
        /// </summary>
        public List<ES_BITableFieldModel> FieldList = new List<ES_BITableFieldModel>();
    }
}
