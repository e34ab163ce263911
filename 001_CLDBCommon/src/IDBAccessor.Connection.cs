using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Text;
using Mono.Data.Sqlite;
using Npgsql;
using NpgsqlTypes;

namespace CLDBCommon
{
    /// <summary>
    /// One database connection: a server database on PostgreSQL (every server DBMS type runs
    /// there, see SqlServerDialect) or a local store on SQLite. SQL takes ? placeholders bound
    /// from a cESParams in index order (or @name items by name). Errors set errNumber and
    /// errDescription instead of throwing.
    /// </summary>
    public partial class IDBAccessor
    {
        private string m_connStr;
        private bool m_server;
        private DbConnection m_conn;
        private DbTransaction m_trans;
        private int m_errNumber;
        private string m_errDescription = "";
        private string m_db = "";
        private int m_affectedRows;
        private List<IESRecordset> m_rsList;
        private bool m_batchFailed;
        private string m_batchErr;

        internal IDBAccessor(string connStr, bool server, DBMSTypes dbmsType, string db)
        {
            m_connStr = connStr;
            m_server = server;
            DBMSType = dbmsType;
            m_db = db;
        }

        public DBMSTypes DBMSType { get; set; }
        public string db { get { return m_db; } }
        public string errDescription { get { return m_errDescription; } }
        public bool inTrans { get { return m_trans != null; } }
        /// <summary>Rows that the last statement changed.</summary>
        public int affectedRows { get { return m_affectedRows; } }

        private void ClearErr() { m_errNumber = 0; m_errDescription = ""; }

        private void SetErr(Exception ex)
        {
            SqliteException se = ex as SqliteException;
            m_errNumber = se != null && se.ErrorCode != 0 ? (int)se.ErrorCode : -1;
            m_errDescription = ex.Message;
        }

        private DbConnection Conn()
        {
            if (m_conn == null)
            {
                m_conn = m_server ? (DbConnection)new NpgsqlConnection(m_connStr) : new SqliteConnection(m_connStr);
                m_conn.Open();
                if (m_server) SqlServerDialect.Install((NpgsqlConnection)m_conn);
            }
            return m_conn;
        }

        /// <summary>A server connection goes back to the pool between statements outside a transaction, but for one that
        /// filled a temp table: the next statement reads it in the same session (the pool drops it afterwards).</summary>
        private void Done()
        {
            if (m_server && m_trans == null && m_conn != null && !m_keepSession) { m_conn.Dispose(); m_conn = null; }
        }

        private bool m_keepSession;

        private DbCommand Command(string sql, cESParams ps, int row = 0)
        {
            List<cESParams.ESItem> items = ps == null ? new List<cESParams.ESItem>() : ps.Row(row);
            int n = 0;
            string text = SqlServerDialect.Placeholders(sql, i => "@p" + (i + 1), ref n);
            if (m_server) text = SqlServerDialect.ToPostgreSql(text);
            m_keepSession = m_server && SqlServerDialect.FillsTempTable(text);
            DbCommand cmd = Conn().CreateCommand();
            cmd.CommandText = text;
            cmd.Transaction = m_trans;
            for (int i = 0; i < items.Count; i++)
            {
                cESParams.ESItem it = items[i] ?? new cESParams.ESItem();
                if (i < n) AddParam(cmd, "@p" + (i + 1), it);
                if (it.Name.StartsWith("@") && text.IndexOf(it.Name, StringComparison.OrdinalIgnoreCase) >= 0) AddParam(cmd, it.Name, it);
            }
            return cmd;
        }

        private void AddParam(DbCommand cmd, string name, cESParams.ESItem it)
        {
            DbParameter p = cmd.CreateParameter();
            p.ParameterName = name;
            object v = it.Value;
            if (m_server && !(v is byte[]))
            {
                // Untyped, as a SQL Server literal is: PostgreSQL takes the type from the column.
                ((NpgsqlParameter)p).NpgsqlDbType = NpgsqlDbType.Unknown;
                if (v is DateTime) v = ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture);
                else if (v != null) v = Convert.ToString(v, CultureInfo.InvariantCulture);
            }
            p.Value = v ?? DBNull.Value;
            cmd.Parameters.Add(p);
        }

        /// <summary>Runs a statement inside a savepoint, so a failing one leaves the transaction usable, as SQL Server does.</summary>
        private T Run<T>(Func<T> f, T failed)
        {
            ClearErr();
            m_affectedRows = 0;
            bool sp = false;
            try
            {
                if (m_server && m_trans != null) { Exec("SAVEPOINT cldb_sp"); sp = true; }
                T r = f();
                if (sp) Exec("RELEASE SAVEPOINT cldb_sp");
                return r;
            }
            catch (Exception ex)
            {
                SetErr(ex);
                if (sp) try { Exec("ROLLBACK TO SAVEPOINT cldb_sp"); } catch { }
                return failed;
            }
            finally { Done(); }
        }

        private void Exec(string sql)
        {
            using (DbCommand c = Conn().CreateCommand()) { c.CommandText = sql; c.Transaction = m_trans; c.ExecuteNonQuery(); }
        }

        private int NonQuery(string sql, cESParams ps)
        {
            int rows = 0;
            int n = ps == null ? 1 : Math.Max(1, ps.rowCount);
            for (int r = 0; r < n; r++)
                using (DbCommand cmd = Command(sql, ps, r)) rows += cmd.ExecuteNonQuery();
            m_affectedRows += rows;
            return rows;
        }

        private IESRecordset Query(string sql, cESParams ps)
        {
            IESRecordset rs = new IESRecordset();
            using (DbCommand cmd = Command(sql, ps))
            using (DbDataReader r = cmd.ExecuteReader()) rs.Load(r);
            m_affectedRows = rs.rowCount;
            if (m_rsList == null) return rs;
            m_rsList.Add(rs);
            return new IESRecordset();
        }

        /// <summary>
        /// The accessor for another database of the same server, which a caller names in a db
        /// argument (SQL Server reached it as db.dbo.table, here the schema db); null for this one.
        /// </summary>
        private IDBAccessor On(string db)
        {
            if (!m_server || string.IsNullOrEmpty(db) || db.Equals(m_db, StringComparison.OrdinalIgnoreCase)) return null;
            return new IDBAccessor(cDBAccessorCreator.Target(new NpgsqlConnectionStringBuilder(m_connStr), db), true, DBMSType, db);
        }

        private T Took<T>(IDBAccessor other, T result)
        {
            m_errNumber = other.m_errNumber;
            m_errDescription = other.m_errDescription;
            m_affectedRows = other.m_affectedRows;
            return result;
        }

        public bool ExecSql(ref string sql, cESParams ps = null, string db = null, bool plainSql = false, object useTrans = null)
        {
            IDBAccessor o = On(db);
            if (o != null) return Took(o, o.ExecSql(ref sql, ps));
            string s = sql;
            return Run(() => { NonQuery(s, ps); return true; }, false);
        }

        public IESRecordset ExecQuery(string sql, cESParams ps = null, string db = null)
        {
            IDBAccessor o = On(db);
            if (o != null) return Took(o, o.ExecQuery(sql, ps));
            IESRecordset rs = Run(() => Query(sql, ps), new IESRecordset());
            if (m_rsList != null && m_errNumber != 0 && !m_batchFailed) m_batchErr = m_errDescription;
            m_batchFailed |= m_rsList != null && m_errNumber != 0;
            return rs;
        }

        /// <summary>A query that may change data; it is committed at once unless a transaction is open.</summary>
        public IESRecordset CommitQuery(string sql, cESParams parameters = null, string db = null, bool includeFields = true, object x = null, bool y = false, bool logLastActTime = true)
        {
            return ExecQuery(sql, parameters, db);
        }

        /// <summary>Queries up to ExecQueryBatch keep their recordsets in a list (ExecQuery gives an empty one meanwhile).</summary>
        public void BeginQueryBatch() { m_rsList = new List<IESRecordset>(); m_batchFailed = false; }
        public bool inQryBatch { get { return m_rsList != null; } }

        public bool ExecQueryBatch()
        {
            m_batchList = m_rsList ?? new List<IESRecordset>();
            m_rsList = null;
            if (m_batchFailed) m_errDescription = m_batchErr;
            return !m_batchFailed;
        }

        private List<IESRecordset> m_batchList = new List<IESRecordset>();
        public int rsListLengh { get { return m_batchList.Count; } }
        public IESRecordset get_rsListItem(int idx) { return m_batchList[idx]; }
        public IESRecordset rsListItem(int idx) { return m_batchList[idx]; }
        public void ClearRsList() { m_batchList = new List<IESRecordset>(); }

        /// <summary>Puts the values of pars into the ? placeholders of sql as literals.</summary>
        public void MakeSql(ref string sql, cESParams pars)
        {
            int n = 0;
            List<cESParams.ESItem> items = pars == null ? new List<cESParams.ESItem>() : pars.Row(0);
            sql = SqlServerDialect.Placeholders(sql, i => i < items.Count && items[i] != null ? Literal(items[i]) : "?", ref n);
        }

        private static string Literal(cESParams.ESItem it)
        {
            object v = it.Value;
            if (it.PlainText) return Convert.ToString(v);
            if (v == null) return "NULL";
            if (v is DateTime) return "'" + ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
            if (v is string || v is byte[]) return "'" + IESRecordset.Text(v, "").Replace("'", "''") + "'";
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        /// <summary>Writes every row of rs into table, each with the column kk first; _rowNum and the ord_ fields stay out.</summary>
        public bool SaveIntoLocalDB(IESRecordset rs, string table, string kk, string ordFlds)
        {
            cESParams ps = new cESParams();
            for (rs.MoveFirst(); !rs.eof; rs.MoveNext())
            {
                ps.SetText(0, "kk", kk);
                int col = 0;
                for (int i = 0; i < rs.fieldCount; i++)
                {
                    string name = rs.get_fieldName(i);
                    if (name == "_rowNum" || name.StartsWith("ord_")) continue;
                    ps.Set(++col, "\"" + name + "\"", rs.get_fields(i), rs.get_fieldType(i)); // quoted: a column may be named like a keyword (NotNull)
                }
            }
            rs.MoveFirst();
            return ps.rowCount == 0 || InsertTable(table, ps);
        }

        /// <summary>
        /// Inserts the lines of an Excel table: values[i] holds the cells of field i (1-based, as
        /// VB arrays from a range), one column for a row-repeated table (style 2), one row
        /// otherwise; each line gets kk and its number rn (after iStart).
        /// </summary>
        public bool BatchInsertForExcel(string table, object style, string fldNames, string fldTypes, string kk, int iStart,
            object[] values, object[] types, bool lineByLine)
        {
            string[] names = (fldNames ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            bool byRow = Convert.ToInt32(style) == 2;
            cESParams ps = new cESParams();
            Array first = names.Length > 0 ? values[1] as Array : null;
            int lines = first == null ? 0 : first.GetLength(byRow ? 0 : 1);
            for (int j = 1; j <= lines; j++)
            {
                ps.SetText(0, "kk", kk);
                ps.SetInt(1, "rn", iStart + j);
                for (int i = 0; i < names.Length; i++)
                {
                    Array a = (Array)values[i + 1];
                    int lb0 = a.GetLowerBound(0), lb1 = a.GetLowerBound(1);
                    object v = byRow ? a.GetValue(lb0 + j - 1, lb1) : a.GetValue(lb0, lb1 + j - 1);
                    ps.Set(i + 2, names[i], v, ESDataTypes.String);
                }
            }
            return lines == 0 || InsertTable(table, ps);
        }

        private static string Where(cESParams ps, List<cESParams.ESItem> vals)
        {
            StringBuilder sb = new StringBuilder();
            if (ps == null) return "";
            foreach (cESParams.ESItem it in ps.Row(0))
            {
                if (it == null) continue;
                sb.Append(sb.Length == 0 ? " WHERE " : " AND ").Append(it.Name.TrimStart('@')).Append(' ');
                string op = string.IsNullOrEmpty(it.Op) ? "=" : it.Op;
                if (it.PlainText) sb.Append(op).Append(' ').Append(Convert.ToString(it.Value));
                else if (it.Value == null) sb.Append(op == "=" ? "IS NULL" : "IS NOT NULL");
                else { sb.Append(op).Append(" ?"); vals.Add(it); }
            }
            return sb.ToString();
        }

        private static cESParams ToParams(List<cESParams.ESItem> vals)
        {
            cESParams p = new cESParams();
            p.Put(vals);
            return p;
        }

        public IESRecordset SelectTable(string table, string fields = "*", cESParams where = null, string orderBy = null, string db = null, object x = null, object top = null)
        {
            List<cESParams.ESItem> vals = new List<cESParams.ESItem>();
            string sql = "SELECT " + (string.IsNullOrEmpty(fields) ? "*" : fields) + " FROM " + table + Where(where, vals)
                + (string.IsNullOrEmpty(orderBy) ? "" : " ORDER BY " + orderBy)
                + (top is int && (int)top > 0 ? " LIMIT " + top : "");
            return ExecQuery(sql, ToParams(vals), db);
        }

        public bool InsertTable(string table, cESParams values, string db = null, object x = null, object useTrans = null)
        {
            IDBAccessor o = On(db);
            if (o != null) return Took(o, o.InsertTable(table, values));
            return Run(() =>
            {
                for (int r = 0; r < Math.Max(1, values.rowCount); r++)
                {
                    List<cESParams.ESItem> vals = new List<cESParams.ESItem>();
                    StringBuilder names = new StringBuilder(), marks = new StringBuilder();
                    foreach (cESParams.ESItem it in values.Row(r))
                    {
                        if (it == null) continue;
                        names.Append(names.Length == 0 ? "" : ", ").Append(it.Name.TrimStart('@'));
                        marks.Append(marks.Length == 0 ? "" : ", ").Append(it.PlainText ? Convert.ToString(it.Value) : "?");
                        if (!it.PlainText) vals.Add(it);
                    }
                    NonQuery("INSERT INTO " + table + " (" + names + ") VALUES (" + marks + ")", ToParams(vals));
                }
                return true;
            }, false);
        }

        public bool UpdateTable(string table, cESParams set, cESParams where = null, string db = null, object x = null, object useTrans = null)
        {
            IDBAccessor o = On(db);
            if (o != null) return Took(o, o.UpdateTable(table, set, where));
            List<cESParams.ESItem> vals = new List<cESParams.ESItem>();
            StringBuilder sb = new StringBuilder();
            foreach (cESParams.ESItem it in set.Row(0))
            {
                if (it == null) continue;
                sb.Append(sb.Length == 0 ? "" : ", ").Append(it.Name.TrimStart('@')).Append(" = ");
                if (it.PlainText) sb.Append(Convert.ToString(it.Value)); else { sb.Append('?'); vals.Add(it); }
            }
            string sql = "UPDATE " + table + " SET " + sb + Where(where, vals);
            return Run(() => { NonQuery(sql, ToParams(vals)); return true; }, false);
        }

        public bool DeleteTable(string table, cESParams where = null, string db = null, object x = null, object useTrans = null)
        {
            IDBAccessor o = On(db);
            if (o != null) return Took(o, o.DeleteTable(table, where));
            List<cESParams.ESItem> vals = new List<cESParams.ESItem>();
            string sql = "DELETE FROM " + table + Where(where, vals);
            return Run(() => { NonQuery(sql, ToParams(vals)); return true; }, false);
        }

        /// <summary>Writes the blob items of blobs into the rows that where selects.</summary>
        public bool SetBlob(string table, cESParams blobs, cESParams where = null, string db = null)
        {
            return UpdateTable(table, blobs, where, db);
        }

        public bool BeginTrans()
        {
            bool already = false;
            return BeginTrans(ref already);
        }

        /// <summary>alreadyInTrans tells that a transaction was open already; none is started then.</summary>
        public bool BeginTrans(ref bool alreadyInTrans)
        {
            ClearErr();
            alreadyInTrans = m_trans != null;
            if (alreadyInTrans) return true;
            try { m_trans = Conn().BeginTransaction(); return true; }
            catch (Exception ex) { SetErr(ex); Done(); return false; }
        }

        public bool CommitTrans()
        {
            bool already = false;
            return CommitTrans(ref already);
        }

        /// <summary>Commits unless alreadyInTrans (the transaction belongs to an outer caller).</summary>
        public bool CommitTrans(ref bool alreadyInTrans)
        {
            if (alreadyInTrans || m_trans == null) return true;
            try { m_trans.Commit(); return true; }
            catch (Exception ex) { SetErr(ex); return false; }
            finally { m_trans = null; Done(); }
        }

        public bool RollbackTrans()
        {
            bool already = false;
            return RollbackTrans(ref already);
        }

        public bool RollbackTrans(ref bool alreadyInTrans)
        {
            if (alreadyInTrans || m_trans == null) return true;
            try { m_trans.Rollback(); return true; }
            catch (Exception ex) { SetErr(ex); return false; }
            finally { m_trans = null; Done(); }
        }

        public void CloseConn()
        {
            if (m_trans != null) { try { m_trans.Rollback(); } catch { } m_trans = null; }
            if (m_conn != null) { m_conn.Dispose(); m_conn = null; }
        }

        private void reg_clean() { CloseConn(); }
        private void reg_clean_supress() { CloseConn(); }
    }
}
