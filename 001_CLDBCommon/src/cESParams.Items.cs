using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace CLDBCommon
{
    /// <summary>
    /// Parameters as columns at an index, each with a name, a type and its values: a Set at an
    /// index adds the next row of that column, so a loop of Sets makes one row per pass (until
    /// Clear). Row r binds the ? placeholders of a statement in index order, or gives the
    /// column = value pairs of InsertTable/UpdateTable/DeleteTable/SelectTable (sWhereOp is the
    /// comparison in a where list, bRawValue puts the value into the SQL as it is).
    /// </summary>
    public partial class cESParams
    {
        internal class ESItem
        {
            public string Name = "";
            public object Value;
            public ESDataTypes Type = ESDataTypes.String;
            public bool PlainText;
            public string Op;
        }

        private class Column
        {
            public ESItem Def = new ESItem();
            public List<object> Values = new List<object>();
        }

        private readonly List<Column> m_cols = new List<Column>();
        private int m_number;

        private int Rows
        {
            get { int n = 0; foreach (Column c in m_cols) if (c != null) n = Math.Max(n, c.Values.Count); return n; }
        }

        /// <summary>The item of column col in row row; a column with fewer rows gives its last value.</summary>
        internal ESItem Item(int row, int col)
        {
            Column c = col < m_cols.Count ? m_cols[col] : null;
            if (c == null) return new ESItem();
            object v = c.Values.Count == 0 ? null : c.Values[Math.Min(row, c.Values.Count - 1)];
            return new ESItem { Name = c.Def.Name, Type = c.Def.Type, PlainText = c.Def.PlainText, Op = c.Def.Op, Value = v };
        }

        internal List<ESItem> Row(int row)
        {
            List<ESItem> r = new List<ESItem>();
            for (int i = 0; i < m_cols.Count; i++) r.Add(m_cols[i] == null ? null : Item(row, i));
            return r;
        }

        internal void Put(List<ESItem> items)
        {
            m_cols.Clear();
            foreach (ESItem it in items) Set(m_cols.Count, it.Name, it.Value, it.Type, it.Value == null, it.Op, it.PlainText);
        }

        private Column Col(int idx, string name, ESDataTypes type, string op, bool plain)
        {
            while (m_cols.Count <= idx) m_cols.Add(null);
            Column c = m_cols[idx] ?? (m_cols[idx] = new Column());
            c.Def = new ESItem { Name = name ?? "", Type = type, Op = op, PlainText = plain };
            return c;
        }

        internal void Set(int idx, string name, object value, ESDataTypes type, bool isNull = false, string op = null, bool plain = false)
        {
            Col(idx, name, type, op, plain).Values.Add(isNull ? null : value);
        }

        /// <summary>Declares column col before its rows are set.</summary>
        public void InitParam(int col, string name, ESDataTypes type, int rows)
        {
            Col(col, name, type, null, false).Values.Capacity = Math.Max(rows, 0);
        }

        public void SetText(int idx, string name, string value, bool bRawValue = false, bool bWhere = false, string sWhereOp = null)
        { Set(idx, name, value, ESDataTypes.String, bWhere, sWhereOp, bRawValue); }

        public void SetInt(int idx, string name, int value, bool isNull = false, string op = null)
        { Set(idx, name, value, ESDataTypes.Int, isNull, op); }

        public void SetNum(int idx, object value)
        { Set(idx, "", value, ESDataTypes.Double, value == null || value is DBNull, null); }

        public void SetDouble(int idx, string name, double value, bool isNull = false, string op = null)
        { Set(idx, name, value, ESDataTypes.Double, isNull, op); }

        public void SetDate(int idx, string name, DateTime value, bool isNull = false, string op = null)
        { Set(idx, name, value, ESDataTypes.DateTime, isNull, op); }

        public void SetNull(int idx, string name, ESDataTypes type)
        { Set(idx, name, null, type, true, null); }

        /// <summary>A blob read from the file fileName.</summary>
        public void SetBlob(int idx, string name, string fileName, bool isNull = false)
        { Set(idx, name, isNull || string.IsNullOrEmpty(fileName) ? null : File.ReadAllBytes(fileName), ESDataTypes.Blob, isNull, null); }

        public void SetBlobStr(int idx, string name, string value, bool isNull = false)
        { Set(idx, name, value == null ? null : Encoding.UTF8.GetBytes(value), ESDataTypes.Blob, isNull, null); }

        public string get_name(int idxZeroBased) { return Item(0, idxZeroBased).Name; }

        public string get_ValText(int rowFromZero, int colFromZero) { return IESRecordset.Text(Item(rowFromZero, colFromZero).Value, ""); }

        private void FreeSupress() { m_cols.Clear(); }
        private void FreeParams() { m_cols.Clear(); }
    }
}
