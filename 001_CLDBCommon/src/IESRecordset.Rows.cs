using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Reflection;
using System.Text;
using Mono.Data.Sqlite;

namespace CLDBCommon
{
    /// <summary>
    /// The rows of a query, read whole when the query runs. Fields are found by index or by name
    /// (case-insensitive); C# callers use the get_ forms, VB callers the plain ones.
    /// </summary>
    public partial class IESRecordset
    {
        private string[] m_names = new string[0];
        private ESDataTypes[] m_types = new ESDataTypes[0];
        private List<object[]> m_data = new List<object[]>();
        private int m_pos;

        internal void Load(DbDataReader r)
        {
            m_names = new string[r.FieldCount];
            m_types = new ESDataTypes[r.FieldCount];
            for (int i = 0; i < r.FieldCount; i++)
            {
                m_names[i] = r.GetName(i);
                string dt = r.GetDataTypeName(i).ToLowerInvariant();
                m_types[i] = dt == "date" ? ESDataTypes.Date : dt == "text" ? ESDataTypes.Text : TypeOf(r.GetFieldType(i));
            }
            SqliteDataReader local = r as SqliteDataReader;
            while (r.Read())
            {
                object[] row = new object[r.FieldCount];
                if (local == null) r.GetValues(row);
                else for (int i = 0; i < row.Length; i++) row[i] = SqliteValue(local, i);
                for (int i = 0; i < row.Length; i++) if (row[i] is DBNull) row[i] = null;
                m_data.Add(row);
            }
            m_pos = 0;
        }

        private const BindingFlags Inner = BindingFlags.NonPublic | BindingFlags.Instance;
        private static readonly FieldInfo s_stmt = typeof(SqliteDataReader).GetField("_activeStatement", Inner);

        /// <summary>
        /// A value as SQLite holds it. Mono.Data.Sqlite converts each value to the declared type of
        /// its column ('' in an integer column reads 0, a real one reads as float); the local
        /// store gave every value in its own storage class, and its callers rely on that.
        /// </summary>
        private static object SqliteValue(SqliteDataReader r, int i)
        {
            object stmt = s_stmt.GetValue(r);
            object sql = stmt.GetType().GetField("_sql", Inner).GetValue(stmt);
            object[] args = { stmt, i };
            Func<string, object> call = name => sql.GetType().GetMethod(name, Inner).Invoke(sql, args);
            switch (call("ColumnAffinity").ToString())
            {
                case "Int64": return call("GetInt64");
                case "Double": return call("GetDouble");
                case "Text": return call("GetText");
                case "Null": return null;
                default: return r.GetValue(i);
            }
        }

        private static ESDataTypes TypeOf(Type t)
        {
            if (t == typeof(int) || t == typeof(short) || t == typeof(byte) || t == typeof(long)) return ESDataTypes.Int;
            if (t == typeof(double) || t == typeof(float) || t == typeof(decimal)) return ESDataTypes.Double;
            if (t == typeof(DateTime) || t == typeof(DateTimeOffset)) return ESDataTypes.DateTime;
            if (t == typeof(byte[])) return ESDataTypes.Blob;
            if (t == typeof(bool)) return ESDataTypes.Boolean;
            return ESDataTypes.String;
        }

        public bool eof { get { return m_pos >= m_data.Count; } }
        public int rowCount { get { return m_data.Count; } }
        public int fieldCount { get { return m_names.Length; } }
        public void MoveNext() { if (m_pos < m_data.Count) m_pos++; }
        public void MoveFirst() { m_pos = 0; }

        public int get_fieldIndex(string name)
        {
            for (int i = 0; i < m_names.Length; i++)
                if (string.Equals(m_names[i], name, StringComparison.OrdinalIgnoreCase)) return i;
            return -1;
        }
        public int fieldIndex(string name) { return get_fieldIndex(name); }
        /// <summary>The index of the field, -1 when there is none.</summary>
        public int TryGetFieldIndex(string name) { return get_fieldIndex(name); }

        private int Index(object idx)
        {
            int i = idx is string ? get_fieldIndex((string)idx) : Convert.ToInt32(idx);
            if (i < 0 || i >= m_names.Length) throw new IndexOutOfRangeException("Field not found: " + idx);
            return i;
        }

        private object Value(object idx)
        {
            int i = Index(idx);
            return eof ? null : m_data[m_pos][i];
        }

        public string get_fieldName(int idx) { return m_names[idx]; }
        public string fieldName(int idx) { return m_names[idx]; }
        public ESDataTypes get_fieldType(object idx) { return m_types[Index(idx)]; }
        public ESDataTypes fieldType(object idx) { return m_types[Index(idx)]; }

        /// <summary>The most decimals among the values of a field.</summary>
        public int fieldScale(object idx)
        {
            int i = Index(idx), scale = 0;
            foreach (object[] row in m_data)
                if (row[i] is decimal) scale = Math.Max(scale, (decimal.GetBits((decimal)row[i])[3] >> 16) & 0xFF);
            return scale;
        }

        /// <summary>Changes the value of a field in row rowIdx of the rows read.</summary>
        public void setFieldsText(object idx, int rowIdx, string value) { m_data[rowIdx][Index(idx)] = value; }
        public bool get_fieldIsNull(object idx) { return Value(idx) == null; }
        public bool fieldIsNull(object idx) { return Value(idx) == null; }

        public object get_fields(object idx, object defVal = null) { object v = Value(idx); return v ?? defVal; }
        public object fields(object idx, object defVal = null) { return get_fields(idx, defVal); }

        public string get_fieldsText(object idx, string defVal = "") { return Text(Value(idx), defVal); }
        public string fieldsText(object idx, string defVal = "") { return get_fieldsText(idx, defVal); }
        public string GetFieldText(object idx, string defVal = "") { return get_fieldsText(idx, defVal); }

        /// <summary>VB's rs(idx) and rs(idx, default).</summary>
        public object this[object idx, object defVal = null] { get { return get_fields(idx, defVal); } }

        public int get_fieldsInt(object idx, int defVal = 0)
        {
            object v = Value(idx);
            if (v == null) return defVal;
            if (v is bool) return (bool)v ? 1 : 0;
            double d;
            return double.TryParse(Convert.ToString(v), out d) ? (int)Math.Round(d) : defVal;
        }
        public int fieldsInt(object idx, int defVal = 0) { return get_fieldsInt(idx, defVal); }
        public int GetFieldInt(object idx, int defVal = 0) { return get_fieldsInt(idx, defVal); }

        public double get_fieldsDouble(object idx, double defVal = 0)
        {
            object v = Value(idx);
            double d;
            return v != null && double.TryParse(Convert.ToString(v), out d) ? d : defVal;
        }
        public double fieldsDouble(object idx, double defVal = 0) { return get_fieldsDouble(idx, defVal); }

        public DateTime get_fieldsDate(object idx) { return get_fieldsDate(idx, DateTime.MinValue); }
        public DateTime get_fieldsDate(object idx, DateTime defVal)
        {
            object v = Value(idx);
            DateTime d;
            if (v is DateTime) return (DateTime)v;
            return v != null && DateTime.TryParse(Convert.ToString(v), out d) ? d : defVal;
        }
        public DateTime fieldsDate(object idx) { return get_fieldsDate(idx); }
        public DateTime fieldsDate(object idx, DateTime defVal) { return get_fieldsDate(idx, defVal); }

        internal static string Text(object v, string defVal)
        {
            if (v == null) return defVal;
            if (v is DateTime) return ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss");
            if (v is bool) return (bool)v ? "1" : "0";
            if (v is byte[]) return Encoding.UTF8.GetString((byte[])v);
            return Convert.ToString(v);
        }

        /// <summary>
        /// The rows from start on (all when rows is 0) as an array [field, row], as ADO's GetRows.
        /// </summary>
        public object GetRows(int rows = 0, int start = 0, bool fromCurrent = false)
        {
            int first = fromCurrent ? m_pos : start;
            int n = Math.Max(0, m_data.Count - first);
            if (rows > 0 && rows < n) n = rows;
            object[,] a = new object[m_names.Length, n];
            for (int r = 0; r < n; r++)
                for (int c = 0; c < m_names.Length; c++) a[c, r] = m_data[first + r][c];
            return a;
        }

        /// <summary>Writes the blob of a field to a file; isNull tells a NULL field, which writes nothing.</summary>
        public bool ReadBlobToFile(object idx, string fileName, ref bool isNull)
        {
            object v = Value(idx);
            isNull = v == null;
            if (isNull) return true;
            File.WriteAllBytes(fileName, v as byte[] ?? Encoding.UTF8.GetBytes(Convert.ToString(v)));
            return true;
        }

        public bool ReadBlobToStr(object idx, ref string value, ref bool isNull)
        {
            object v = Value(idx);
            isNull = v == null;
            value = Text(v, "");
            return true;
        }

        private void ReleaseRecordset() { m_data = new List<object[]>(); m_pos = 0; }
        private void FreeInternal() { ReleaseRecordset(); }
        private void FreeIntSupress() { ReleaseRecordset(); }
    }
}
