/*
 * Provides generic create, read, update and delete operations for one business object type T,
 * building SQL text from configurable table, view and column names and running it through Dapper
 * on a connection from an ADO.NET provider factory. Callers set properties such as TableName,
 * ViewName, InsOrUpdFieldNames and the child-table settings first, because each operation reads
 * them at call time and validates the required ones with CheckRequired. Delete, Insert and Update
 * open one connection and, when child tables are configured, one transaction, so parent and child
 * statements commit or roll back together. Exceptions are caught and stored in LastError, exposed
 * as Err, and the method returns false, null or default(T) instead.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Dapper;
using System.Data;
using System.Data.Common;

namespace BriroDor.Public
{
    /// <summary>
    /// 业务对象管理类
    /// - 业务对象的[增删改查]四个基本操作
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class EsBOManager<T>
    {
        /// <summary>
        /// Name that replaces Db when the constructor is called with dbIsESSystem set to true.
        /// </summary>
        protected const string cstDbSystem = "ESSystem";
        //----------------------------
        protected CESError LastError;   // 临时错误变量
        //---属性-----
        #region 属性
        public CESError Err                 // 属性封装
        {
            // Read this after a method reports failure through false, null or default(T).
            get { return LastError; }
        }
        //--数据对象名称--
        private string mDb = null;          // 数据对象名
        /// <summary>
        /// Database name placed into the EsDbHelper.connStr format by GetConnString, and also used
        /// by Delete to qualify the DelSubTables names.
        /// </summary>
        public string Db
        {
            get { return mDb; }
            set { mDb = value; }
        }
        //--表名称--
        private string mTableName = null;         // 表名称
        /// <summary>
        /// Target of insert, update and delete statements; every write method stops with an error
        /// when it is null or empty.
        /// </summary>
        public string TableName
        {
            get { return mTableName; }
            set { mTableName = value; }
        }
        //--视图名称--
        private string mViewName = null;         // 视图名称
        /// <summary>
        /// Source of the select statements in GetAll and GetOneByWhere; reads go to this view while
        /// writes go to TableName.
        /// </summary>
        public string ViewName
        {
            get { return mViewName; }
            set { mViewName = value; }
        }

        /// <summary>
        /// 查询时的字段名
        /// </summary>
        private string mSelectFieldNames = null;         
        public string SelectFieldNames
        {
            get { return mSelectFieldNames; }
            set { mSelectFieldNames = value; }
        }

        /// <summary>
        /// 新增时的字段名 或 修改时的字段名
        /// 目前只支持，新增与更新时的字段名相同的方式
        /// </summary>
        private string mInsOrUpdFieldNames = null;
        public string InsOrUpdFieldNames
        {
            get { return mInsOrUpdFieldNames; }
            set { mInsOrUpdFieldNames = value; }
        }

        /// <summary>
        /// 主表新增或更新时的外键表。
        /// 两种情况下使用：
        /// 1. 删除时，是删除主表及主表的外键表的记录
        /// 2. 更新时，且DeleteSubBeforeUpdate为true时，是先删除外键表记录，然后再新增子表的记录。
        /// </summary>
        private string mFkTableName = null;
        /// <summary>
        /// Child table; when set, Delete and Update run inside a transaction, and Insert does too
        /// if FkFldNames is also set.
        /// </summary>
        public string FkTableName
        {
            get { return mFkTableName; }
            set { mFkTableName = value; }
        }
        /// <summary>
        /// 关联键-单一
        /// </summary>
        private string mFkFldName = null;
        /// <summary>
        /// Child-table column that holds the parent Id; Delete and Update match it against the id,
        /// and Insert fills it in where it is still 0.
        /// </summary>
        public string FkFldName
        {
            get { return mFkFldName; }
            set { mFkFldName = value; }
        }
        /// <summary>
        /// 关联键-多个，用逗号隔开
        /// </summary>
        private string mFkFldNames = null;
        /// <summary>
        /// Column list for inserting child rows, expanded into parameters the same way as
        /// InsOrUpdFieldNames, so the child objects need members with these names.
        /// </summary>
        public string FkFldNames
        {
            get { return mFkFldNames; }
            set { mFkFldNames = value; }
        }
        private string mFkFldNameForUpdateId = null;
        /// <summary>
        /// Child-table column that Insert compares with its name argument to find the child rows it
        /// has just added.
        /// </summary>
        public string FkFldNameForUpdateId
        {
            get { return mFkFldNameForUpdateId; }
            set { mFkFldNameForUpdateId = value; }
        }

        private string mMainFldNameForUpdateId = null;
        /// <summary>
        /// Parent-table column that Insert compares with its name argument to locate the new parent
        /// row, whose largest Id is copied into the child rows.
        /// </summary>
        public string MainFldNameForUpdateId
        {
            get { return mMainFldNameForUpdateId; }
            set { mMainFldNameForUpdateId = value; }
        }
        private bool mDeleteSubBeforeUpdate = false;
        /// <summary>
        /// When true, Update deletes the child rows keyed to the given id and inserts subObjs in
        /// their place; when false, child rows are not touched.
        /// </summary>
        public bool DeleteSubBeforeUpdate
        {
            get { return mDeleteSubBeforeUpdate; }
            set { mDeleteSubBeforeUpdate = value; }
        }
        /// <summary>
        /// 删除子外键的数据表名，多表用“,”逗号分隔
        /// </summary>
        private string mDelSubTables = null;
        /// <summary>
        /// When non-empty, Delete uses this list instead of FkTableName and prefixes each name with
        /// the database name and ".dbo.".
        /// </summary>
        public string DelSubTables
        {
            get { return mDelSubTables; }
            set { mDelSubTables = value; }
        }
        /// <summary>
        /// 删除子外键的数据表名的外键字段名，多表用“,”逗号分隔
        /// </summary>
        private string mDelSubFkFldNames = null;
        /// <summary>
        /// Paired by position with DelSubTables: the i-th column is the key for the i-th table, so
        /// it needs at least as many entries, in the same order.
        /// </summary>
        public string DelSubFkFldNames
        {
            get { return mDelSubFkFldNames; }
            set { mDelSubFkFldNames = value; }
        }
        #endregion

        //===构造函数===
        #region 构造函数
        public EsBOManager(string db, bool dbIsESSystem = false)
        {
            // Created first so that Err can be read even before any operation runs.
            LastError = new CESError();
            // dbIsESSystem overrides the db argument with cstDbSystem.
            this.Db = dbIsESSystem ? cstDbSystem : db;
        }
        #endregion

        #region 私有函数
        //--构造数据库连接字符
        protected string GetConnString()
        {
            // The {0} placeholder of EsDbHelper.connStr receives Db, so managers built with
            // different db values reach different databases with the same remaining settings.
            string lsConnStr = string.Format(EsDbHelper.connStr, Db);

            return lsConnStr;
        }
        #endregion

        #region CRUD基本操作
        /// <summary>
        /// 批量增加
        /// </summary>
        /// <param name="objs"></param>
        /// <returns></returns>
        public virtual bool BatchInsert(IEnumerable<T> objs)
        {
            try
            {
                // The table and column list are required; a missing one is recorded in LastError
                // and reported as false before any connection is made.
                if (!CheckRequired(TableName, "表名无效"))
                {
                    return false;
                }
                if (!CheckRequired(InsOrUpdFieldNames, "新增时的字段名未设置"))
                {
                    return false;
                }

                // The provider is chosen by EsDbHelper.connProviderName, so this code runs against
                // whichever registered ADO.NET provider that name selects.
                DbProviderFactory factory = DbProviderFactories.GetFactory(EsDbHelper.connProviderName);
                using (IDbConnection conn = factory.CreateConnection())
                {
                    conn.ConnectionString = GetConnString();

                    // Turns the column list into a parameter list, e.g. "Name,Code" gives
                    // "@Name,@Code".
                    string pvals = "@" + InsOrUpdFieldNames.Replace(",", ",@");
                    string sql = "insert into " + TableName + "(" + InsOrUpdFieldNames + ") values(" + pvals + ")";
                    // Passing a sequence makes Dapper run the insert once per element and return
                    // the summed affected rows; the connection is not opened here, and this method
                    // begins no transaction of its own.
                    int rowCount = conn.Execute(sql, objs);

                    Console.WriteLine("{0} Rows Inserted.", rowCount);
                }
            }
            catch (Exception ex)
            {
                // Any exception is recorded with code -1 and reported as false instead of being
                // rethrown.
                LastError.SetError(ex, -1);

                return false;
            }
            return true;
        }

        /// <summary>
        /// 根据主键id进行删除操作
        /// </summary>
        public bool Delete(int id)
        {
            // A transaction is used whenever either child-table setting is present, so child and
            // parent deletes succeed or fail together.
            bool cModTran = !(string.IsNullOrEmpty(FkTableName) && string.IsNullOrEmpty(DelSubTables));
            IDbTransaction trans = null;

            try
            {
                if (!CheckRequired(TableName, "表名无效"))
                {
                    return false;
                }
                DbProviderFactory factory = DbProviderFactories.GetFactory(EsDbHelper.connProviderName);
                using (IDbConnection conn = factory.CreateConnection())
                {
                    conn.ConnectionString = GetConnString();
                    // Opened explicitly because BeginTransaction needs an open connection and
                    // every statement below must share it.
                    conn.Open();
                    if (cModTran)
                    {
                        trans = conn.BeginTransaction();
                    }

                    // DelSubTables takes precedence: when it is set, FkTableName is not used for
                    // deleting children.
                    if (!string.IsNullOrEmpty(DelSubTables))
                    {
                        var dbName = Db;
                        // For the database named fun_sys, the name used to qualify the child
                        // tables is read from the es_se_dbs row marked as default, inside the same
                        // transaction.
                        if(Db == "fun_sys")
                        {
                            dbName = conn.ExecuteScalar<string>("select db_name from es_se_dbs where isdefault='Y'", new { Id = id }, trans).ToString();
                        }
                        string[] cTblNames = DelSubTables.Split(',');
                        string[] cFldNames = DelSubFkFldNames.Split(',');
                        // Each listed table loses the rows whose paired key column equals id; e.g.
                        // tables "A,B" with keys "PId,PId" give delete from <db>.dbo.A where
                        // PId=@Id and the same for B.
                        for (int i = 0; i < cTblNames.Count(); i++)
                        {
                            DelRealSql(conn, dbName + ".dbo." + cTblNames[i], cFldNames[i] + "=@Id", new { Id = id }, trans);
                        }
                    }
                    else if (!string.IsNullOrEmpty(FkTableName))
                    {
                        // 删除子表数据
                        DelRealSql(conn, FkTableName, (FkFldName + "=@Id"), new { Id = id }, trans);
                    }

                    // 删除主表数据
                    string sql = "delete from " + TableName + " where Id=@Id";
                    // Children are deleted before the parent so rows pointing at it are gone
                    // first; the parent key column is fixed as Id.
                    int rowCount = conn.Execute(sql, new { Id = id }, trans);
                    Console.WriteLine("{0} Rows Deleted.", rowCount);

                    if (cModTran)
                    {
                        // Commit happens only after both child and parent deletes succeeded; any
                        // exception before it leads to the rollback below.
                        trans.Commit();
                    }
                }
            }
            catch (Exception ex)
            {
                LastError.SetError(ex, -1);
                // The error is stored before rolling back, and rollback failures are swallowed so
                // the original exception stays in LastError.
                try
                {
                    if (cModTran && trans != null)
                    {
                        trans.Rollback();
                    }
                }
                catch (Exception)
                {
                }
                return false;
            }
            return true;
        }
        /// <summary>
        /// 执行删除操作
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="TblName"></param>
        /// <param name="Condition"></param>
        /// <param name="param"></param>
        /// <param name="tran"></param>
        private void DelRealSql(IDbConnection conn, string TblName, string Condition, object param, IDbTransaction tran)
        {
            // With an empty Condition no where clause is added and every row of the table is
            // deleted.
            string sql = "delete from " + TblName;

            if (!string.IsNullOrEmpty(Condition))
            {
                sql += " where " + Condition;
            }

            // Runs on the caller's connection and transaction, so it takes part in the caller's
            // commit or rollback.
            conn.Execute(sql, param, tran);
        }
        /// <summary>
        /// 对于没有指定复杂条件的，得到视图所有数据，是视图的功能；
        /// 注：此对象必须有视图。
        /// </summary>
        /// <returns></returns>
        public IEnumerable<T> GetAll()
        {
            // A call with no arguments binds to this overload rather than the one with optional
            // parameters, and selects every row of ViewName mapped by column name onto T.
            try
            {
                if (!this.CheckRequired(this.ViewName, "视图名无效"))
                {
                    return null;
                }
                DbProviderFactory factory = DbProviderFactories.GetFactory(EsDbHelper.connProviderName);
                using (IDbConnection conn = factory.CreateConnection())
                {
                    conn.ConnectionString = GetConnString();
                    return conn.Query<T>("select * from " + this.ViewName);
                }
            }
            catch (Exception ex)
            {
                this.LastError.SetError(ex, -1);

                return null;
            }
        }
        /// <summary>
        /// 查询一批记录，可以指定查询条件、参数、及OrderBy；
        /// 本函数必须查询子类型的视图。
        /// </summary>
        /// <param name="where"></param>
        /// <param name="param"></param>
        /// <param name="orderBy"></param>
        /// <returns></returns>
        public IEnumerable<T> GetAll(string where = null, object param = null, string orderBy = "")
        {
            // ViewName is checked here because GetAll<T1> accepts any view name without
            // validation.
            if (!this.CheckRequired(this.ViewName, "子类对应的视图名无效"))
            {
                return null;
            }
            return this.GetAll<T>(this.ViewName, where, param, orderBy);
        }
        /// <summary>
        /// 查询一批记录，可以指定视图名称、查询条件、参数、及OrderBy；
        /// 数据返回的数组对象是由调用者指定的。
        /// </summary>
        /// <typeparam name="T1"></typeparam>
        /// <param name="viewName"></param>
        /// <param name="where"></param>
        /// <param name="param"></param>
        /// <param name="orderBy"></param>
        /// <returns></returns>
        public IEnumerable<T1> GetAll<T1>(string viewName = "",
            string where = null, object param = null, string orderBy = "")
        {
            try
            {
                DbProviderFactory factory = DbProviderFactories.GetFactory(EsDbHelper.connProviderName);
                using (IDbConnection conn = factory.CreateConnection())
                {
                    conn.ConnectionString = GetConnString();

                    // where and orderBy are appended as raw SQL text, while values belong in param
                    // and are referenced by name, e.g. where "Code=@c" with param new { c = 5 }.
                    string sql = @"select * from " + viewName;

                    if (!string.IsNullOrEmpty(where))
                    {
                        sql += " where " + where;
                    }
                    if (!string.IsNullOrEmpty(orderBy))
                    {
                        sql += " order by " + orderBy;
                    }
                    // T1 is chosen by the caller, so rows can be mapped onto a type other than T.
                    return conn.Query<T1>(sql, param);
                }
            }
            catch (Exception ex)
            {
                LastError.SetError(ex, -1);

                return null;
            }
        }
        /// <summary>
        /// 根据主键输入ID，查询带主键中文名称的视图，查明一条记录；
        /// 注：连接查询对象的此函数，应返回视图记录。
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public virtual T GetOne(int id)
        {
            // Looks up by the column named in Db_Constants.ID_FIELD_NAME, reading from ViewName
            // rather than TableName.
            return GetOneBy1Fld<int>(Db_Constants.ID_FIELD_NAME, id);
        }
        /// <summary>
        /// 根据输入条件及条件值，查询带中文名称的内容的视图，查明一条记录；
        /// </summary>
        /// <typeparam name="T1"></typeparam>
        /// <param name="fldName"></param>
        /// <param name="val"></param>
        /// <returns></returns>
        protected virtual T GetOneBy1Fld<T1>(string fldName, T1 val)
        {
            // The value is wrapped in an anonymous object whose member is named val to match the
            // @val placeholder; fldName "Code" with val 7 gives where Code=@val and @val = 7.
            return GetOneByWhere(fldName + "=@val", new { val });
        }
        private T GetOneByWhere(string where, object param)
        {
            try
            {
                if (!this.CheckRequired(this.ViewName, "视图名无效"))
                {
                    return default(T);
                }
                DbProviderFactory factory = DbProviderFactories.GetFactory(EsDbHelper.connProviderName);
                using (IDbConnection conn = factory.CreateConnection())
                {
                    conn.ConnectionString = GetConnString();

                    // QueryFirst throws when no row matches, so a missing record comes back as
                    // default(T) with the exception held in Err; when several rows match, the
                    // first one returned is used.
                    return conn.QueryFirst<T>(@"select * from " + ViewName + " where " + where, param);
                }
            }
            catch (Exception ex)
            {
                LastError.SetError(ex, -1);

                return default(T);
            }
        }

        /// <summary>
        /// 没有子表的主表插入方法
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public bool Insert(T obj)
        {
            // Passes an empty name and no child objects, so this overload suits a manager whose
            // child-table settings are not configured.
            return Insert<T>(obj, "", null);
        }

        /// <summary>
        /// 数据新增
        /// 有数据库事务支持，如果添加子表没成功则主表也不添加
        /// (obj不是类对象，必须按参数匿名对象的特性提供变量),由此而insOrUpdFieldNames也必须按变量名提供...
        /// </summary>
        /// <returns></returns>
        public bool Insert<T1>(T obj, string name, IEnumerable<T1> subObjs)
        {
            // These checks sit outside the try block, which is possible because CheckRequired
            // records the problem and returns false rather than throwing.
            if (!CheckRequired(TableName, "表名无效"))
            {
                return false;
            }
            if (!CheckRequired(InsOrUpdFieldNames, "新增时的字段名未设置"))
            {
                return false;
            }

            // Both the child table and its column list must be set for the child step; with either
            // missing, the parent row is inserted alone without a transaction.
            bool cModTran = !string.IsNullOrEmpty(FkTableName) && !string.IsNullOrEmpty(FkFldNames);
            IDbTransaction trans = null;

            try
            {
                DbProviderFactory factory = DbProviderFactories.GetFactory(EsDbHelper.connProviderName);
                using (IDbConnection conn = factory.CreateConnection())
                {
                    conn.ConnectionString = GetConnString();
                    conn.Open();

                    if (cModTran)
                    {
                        trans = conn.BeginTransaction();
                    }
                    string pvals = "@" + InsOrUpdFieldNames.Replace(",", ",@");
                    string sql = "insert into " + TableName + "(" + InsOrUpdFieldNames + ") values(" + pvals + ")";

                    // obj's members supply the parameters named in InsOrUpdFieldNames.
                    int rowCount = conn.Execute(sql, obj, trans);

                    Console.WriteLine("{0} Rows Inserted.", rowCount);

                    if (cModTran)
                    {
                        // 批量插入相应的子表
                        BatchInsertSubTable(conn, trans, FkTableName, FkFldNames, subObjs);
                        
                        // 新增子表记录的外键字段，改为刚新增主表记录的Id（按名称关联）
                        sql = "update " + FkTableName + " set " + FkFldName + "=(select max(a.Id)";
                        // Links new children to the new parent: the parent Id is the largest Id
                        // among parent rows whose MainFldNameForUpdateId equals name, and it is
                        // written into child rows whose FkFldNameForUpdateId equals name and whose
                        // FkFldName is still 0; e.g. name "A1" with new parent Id 42 gives 42 to
                        // the A1 children holding 0.
                        sql += " from " + TableName + " a where a." + MainFldNameForUpdateId + "=@Name)";
                        sql += " where " + FkFldNameForUpdateId + "=@Name";
                        sql += " and " + FkFldName + "=0";
                        // The single Name member fills both @Name placeholders.
                        conn.Execute(sql, new { Name = name },trans);
                    }

                    if (cModTran)
                    {
                        // Parent insert, child inserts and the linking update are committed
                        // together.
                        trans.Commit();
                    }
                }
            }
            catch (Exception ex)
            {
                LastError.SetError(ex, -1);
                // Rollback failures are swallowed so the original exception remains in LastError.
                try
                {
                    if (cModTran && trans != null)
                    {
                        trans.Rollback();
                    }
                }
                catch (Exception)
                {
                }

                return false;
            }
            return true;
        }

        /// <summary>
        /// 更新没有字表的主表
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public bool Update(T obj)
        {
            // Passes id 0 and no child objects; child rows are touched only when
            // DeleteSubBeforeUpdate is true.
            return Update<T>(obj, 0, null);
        }
        /// <summary>
        /// 根据主键id更新记录,
        /// (obj不是类对象，必须按参数匿名对象的特性提供变量),
        /// 由此updFieldNames也必须按变量名提供...
        /// </summary>
        /// <returns>true:成功，false：错误信息见Err</returns>
        public bool Update<T1>(T obj, int id, IEnumerable<T1> subObjs)
        {
            if (!CheckRequired(TableName, "表名无效"))
            {
                return false;
            }
            if (!CheckRequired(InsOrUpdFieldNames, "更新时的字段名未设置"))
            {
                return false;
            }
            // Unlike Insert, the transaction here depends only on FkTableName.
            bool cModTran = !string.IsNullOrEmpty(FkTableName);
            IDbTransaction trans = null;

            try
            {
                DbProviderFactory factory = DbProviderFactories.GetFactory(EsDbHelper.connProviderName);
                using (IDbConnection conn = factory.CreateConnection())
                {
                    conn.ConnectionString = GetConnString();
                    conn.Open();
                    if (cModTran)
                    {
                        trans = conn.BeginTransaction();
                    }

                    // Builds the set clause from the column list, e.g. "Name,Code" gives
                    // "Name=@Name,Code=@Code," before the trailing comma is cut off.
                    string[] fldNames = InsOrUpdFieldNames.Split(',');
                    var sb = new StringBuilder();
                    foreach (var fld in fldNames)
                    {
                        sb.Append(fld);
                        sb.Append("=@");
                        sb.Append(fld);
                        sb.Append(",");
                    }
                    string realFldNames = sb.ToString();
                    realFldNames = realFldNames.Substring(0, realFldNames.Length - 1);//这一步去掉右边多余的逗号
                    // The parent row is matched by obj's Id member, not by the id argument, which
                    // is used only for the child rows.
                    string sql = "update " + TableName + " set " + realFldNames + " where Id =@Id";

                    int rowCount = conn.Execute(sql, obj, trans);
                    Console.WriteLine("{0} Rows Updated.", rowCount);

                    // Deleting the rows keyed to id and then inserting subObjs makes the passed
                    // list the complete new set of children.
                    if (DeleteSubBeforeUpdate)
                    {
                        if (!string.IsNullOrEmpty(FkTableName))
                        {
                            // 删除子表关联数据
                            DelSubTable(conn, trans, FkTableName, FkFldName, id);
                        }
                        if (!string.IsNullOrEmpty(FkTableName))
                        {
                            // 批量插入相应的子表
                            BatchInsertSubTable(conn, trans, FkTableName, FkFldNames, subObjs);
                        }
                    }
                    if (cModTran)
                    {
                        trans.Commit();
                    }
                }
            }
            catch (Exception ex)
            {
                LastError.SetError(ex, -1);
                try
                {
                    if (cModTran && trans != null)
                    {
                        trans.Rollback();
                    }
                }
                catch (Exception)
                {
                }

                return false;
            }
            return true;
        }
        /// <summary>
        /// 删除子外键数据表的数据
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="tran"></param>
        /// <param name="tableName"></param>
        /// <param name="fldName"></param>
        /// <param name="id"></param>
        protected void DelSubTable(IDbConnection conn, IDbTransaction tran, string tableName, string fldName, int id)
        {
            // Deletes every row of tableName whose fldName column equals id, inside the caller's
            // transaction.
            DelRealSql(conn, tableName, fldName + "=@Id", new { Id = id }, tran);
        }

        /// <summary>
        /// 批量插入子表数据
        /// </summary>
        /// <typeparam name="T1"></typeparam>
        /// <param name="conn"></param>
        /// <param name="tran"></param>
        /// <param name="tableName"></param>
        /// <param name="fldNames"></param>
        /// <param name="objs"></param>
        protected void BatchInsertSubTable<T1>(IDbConnection conn, IDbTransaction tran, string tableName, string fldNames, IEnumerable<T1> objs)
        {
            // Same column-to-parameter expansion as the parent insert; Dapper runs the statement
            // once per child object within the caller's transaction.
            string cPVals = "@" + fldNames.Replace(",", ",@");
            string sql = "insert into " + tableName + "(" + fldNames + ") values(" + cPVals + ")";
            // 循环插入相应的子表
            conn.Execute(sql, objs, tran);
        }
        #endregion

        #region 数据库连接操作
        /// <summary>
        /// 检查必须字符串不能为空
        /// </summary>
        /// <param name="value"></param>
        /// <param name="name"></param>
        /// <returns></returns>
        private bool CheckRequired(string value, string name)
        {
            // Records a -1 error whose message embeds the name argument, which callers pass as a
            // readable description, and returns false so the caller can stop early.
            if (string.IsNullOrEmpty(value))
            {
                LastError.SetError(-1, "参数 '" + name + "' 不能为空！", "", default(CESEnum_ErrType));
                return false;
            }
            return true;
        }
        #endregion
    }
}
