/*
 * Holds one form table as a field schema (RtTable), record data (BOTable), a per-field list of UI
 * properties with one entry per record, and an index from RtfId to field name. AddField registers
 * a field in all four at once, so fields must be added before values or UI properties are read or
 * written; dictionary lookups for unregistered fields throw. Each RtfId overload resolves the
 * field name through the index and then calls the name-based overload. AddRow, InsertRow and
 * RemoveRow change the records and the UI lists together so that list position i matches record i.
 * FldJsonObj and Record2JsonObj build nested dictionaries from these values, and Record2JsonString
 * serializes them to JSON.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;

namespace ObmeNix.Models
{
    /// <summary>
    /// 表单表
    /// </summary>
    public class MbFormTable :ESBaseObj, IESFormTable
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// 缺省表单
        /// </summary>
        RtTable m_oTable;

        /// <summary>
        /// 表单表数据
        /// </summary>
        BOTable m_oDt;

        /// <summary>
        /// 在附件tab中保存
        /// </summary>
        int m_iBaseRC;

        /// <summary>
        /// 原先的界面属性
        /// </summary>
        Dictionary<string, List<FldUiProp>> m_hUiProp;

        /// <summary>
        /// 原先的引擎字段id对fldIndex的索引
        /// </summary>
        Dictionary<int, string> m_hRtfIdIndex;

        /// <summary>
        /// All four collaborators are created here and never reassigned, so the getters below do
        /// not meet null members even before SetTable or AddField runs.
        /// </summary>
        public MbFormTable()
        {
            m_oTable = new RtTable();
            m_oDt = new BOTable();
            m_hUiProp = new Dictionary<string, List<FldUiProp>>();
            m_hRtfIdIndex = new Dictionary<int, string>();
        }

        /// <summary>
        /// 布局：0，单表单；1，多表单
        /// </summary>
        public int LayoutStyle { get; set; }

        /// <summary>
        /// 表单名
        /// </summary>
        public string TableName 
        {
            get
            {
                return m_oTable.Name;
            }
        }

        /// <summary>
        /// 记录数
        /// </summary>
        public int RecordNum 
        {
            get
            {
                // Counts records in the data table. The UI property lists can hold more entries,
                // because SetFldUiProp(string, ...) pads them without adding records.
                return m_oDt.RecordNum;
            }
        }

        /// <summary>
        /// 字段数
        /// </summary>
        public int FldNum
        {
            get
            {
                return m_oTable.FldCount;
            }
        }

        /// <summary>
        /// 多记录
        /// </summary>
        public bool MultiRecords
        {
            get
            {
                // Decides whether Record2JsonObj adds the current-record index and description
                // keys.
                return m_oTable.MultiRecords;
            }
        }

        /// <summary>
        /// 严格规则ttId
        /// </summary>
        public int RttId
        {
            get
            {
                return m_oTable.RttId;
            }
        }

        /// <summary>
        /// 合计字段
        /// </summary>
        public string SummaryFldIds
        {
            get;
            set;
        }

        /// <summary>
        /// 合计辅助字段名
        /// </summary>
        public string SummaryFldNames
        {
            get;
            set;
        }

        /// <summary>
        /// 扩展不显示
        /// </summary>
        public bool Extension
        {
            get;
            set;
        }

        /// <summary>
        /// Stored on its own; no code here keeps it equal to RecordNum.
        /// </summary>
        public int RowsCount
        {
            get;
            set;
        }

        /// <summary>
        /// 错误信息
        /// </summary>
        CESError IESFormTable.ErrInfo
        {
            // Exposes the base object's ErrInfo through the IESFormTable interface.
            get
            {
                return base.ErrInfo;
            }
        }

        #region 表单数据、表单域声明

        /// <summary>
        /// 设置表单属性
        /// </summary>
        /// <param name="rttId"></param>
        /// <param name="name"></param>
        /// <param name="multiRecords"></param>
        public void SetTable(int rttId, string name, bool multiRecords)
        {
            // Sets only the table metadata. Fields already added stay in the schema, the data and
            // both indexes.
            m_oTable.RttId = rttId;
            m_oTable.Name = name;
            m_oTable.MultiRecords = multiRecords;
        }

        /// <summary>
        /// 增加字段
        /// </summary>
        /// <param name="f"></param>
        public void AddField(RtFld f)
        {
            // The schema, the data column and both dictionaries are filled in this order.
            // Dictionary.Add throws on a repeated field name or RtfId, so both must be unique
            // within the table.
            m_oTable.AddFld(f);
            WebUtility.AddField(m_oDt, f.FldName, f.FldAlias, BaseTypeToESDataType(f.BaseType), f.StrLen, f.IsPk);
            //initial the UiProp
            m_hUiProp.Add(f.FldName, new List<FldUiProp>());
            m_hRtfIdIndex.Add(f.RtfId, f.FldName);
        }

        /// <summary>
        /// 将引擎的类型转换为数据的类型
        /// </summary>
        /// <param name="baseType"></param>
        /// <returns></returns>
        private CLDBCommon.ESDataTypes BaseTypeToESDataType(CESEnum_BaseType baseType)
        {
            // Maps the engine base type to the column type. FloatBType maps to Float and IntBType
            // to Int. DateBType and TimeBType both map to DateTime. BoolBType and every other
            // value fall to Char, so they are stored as text.
            switch (baseType)
            {
                case CESEnum_BaseType.FloatBType:
                    return CLDBCommon.ESDataTypes.Float;

                case CESEnum_BaseType.IntBType:
                    return CLDBCommon.ESDataTypes.Int;

                case CESEnum_BaseType.DateBType:
                case CESEnum_BaseType.TimeBType:
                    return CLDBCommon.ESDataTypes.DateTime;

                // StringBType
                case CESEnum_BaseType.BoolBType:
                default:
                    return CLDBCommon.ESDataTypes.Char;
            }
        }

        /// <summary>
        /// 返回第i个字段
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public RtFld Flds(int index)
        {
            return m_oTable.Flds(index);
        }

        /// <summary>
        /// 返回指定名称的字段 
        /// </summary>
        /// <param name="fldName"></param>
        /// <returns></returns>
        public RtFld Flds(string fldName)
        {
            return m_oTable.Flds(fldName);
        }

        /// <summary>
        /// 返回字段集
        /// </summary>
        /// <returns></returns>
        public IEnumerable<RtFld> Flds()
        {
            return m_oTable.Flds();
        }

        /// <summary>
        /// 返回字段缺省值
        /// </summary>
        /// <param name="fldName"></param>
        /// <returns></returns>
        public object DftValue(string fldName)
        {
            // The default comes from the field's base type through DBHelper, not from any stored
            // record.
            RtFld rtf = m_oTable.Flds(fldName);
            return DBHelper.DftValue(rtf.BaseType);
        }

        /// <summary>
        /// 返回字段缺省值
        /// </summary>
        /// <param name="rtfId"></param>
        /// <returns></returns>
        public object DftValue(int rtfId)
        {
            // The dictionary indexer throws KeyNotFoundException for an unknown RtfId, whereas
            // FldValue(int) and FldSource(int) return an empty string for one.
            string fldName = m_hRtfIdIndex[rtfId];
            return DftValue(fldName);
        }

        #endregion

        #region 表单内数据录入

        /// <summary>
        /// 返回字段值
        /// </summary>
        /// <param name="fldName"></param>
        /// <returns></returns>
        public string FldValue(string fldName, int i = 0)
        {
            // Any exception, from an unknown field, a bad record index or text that
            // Convert.ToDateTime cannot parse, yields "".
            try
            {
                string v = m_oDt.GetFldText(fldName, i);

                // 格式化
                if (m_oTable.Flds(fldName).BaseType == CESEnum_BaseType.DateTimeBType && v != "")
                {
                    // Only DateTimeBType fields with non-empty text are reformatted. Date gives
                    // year, month and day plus the weekday name. Time gives the long time string.
                    // DateTime and Default join the date and the long time with a space. Any other
                    // TimeFmt adds the weekday and 24-hour time.
                    DateTime v1 = Convert.ToDateTime(v);
                    switch (m_oTable.Flds(fldName).TimeFmt)
                    {
                        case CESEnum_TimeFmt.Date:
                            v = v1.ToString("yyyy年MM月dd日 dddd");
                            break;
                        case CESEnum_TimeFmt.Time:
                            v = v1.ToLongTimeString();
                            break;
                        case CESEnum_TimeFmt.DateTime:
                        case CESEnum_TimeFmt.Default:
                            v = v1.ToString("yyyy年MM月dd日") + ' ' + v1.ToLongTimeString();
                            break;
                        default:
                            v = v1.ToString("yyyy年MM月dd日 dddd HH:mm:ss");
                            break;
                    }
                }
                return v;
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// 返回字段值
        /// </summary>
        /// <param name="rtfId"></param>
        /// <returns></returns>
        public string FldValue(int rtfId, int i=0)
        {
            // An unknown RtfId gives an empty string instead of the exception the other RtfId
            // overloads raise.
            if(!m_hRtfIdIndex.ContainsKey(rtfId))
                return string.Empty;

            string fldName = m_hRtfIdIndex[rtfId];
            return FldValue(fldName, i);
        }

        /// <summary>
        /// 返回字段值来源标记
        /// </summary>
        /// <param name="fldName"></param>
        /// <returns></returns>
        public string FldSource(string fldName, int i = 0)
        {
            // A null source tag becomes "". Any other tag is returned through ToString.
            if (m_oDt.GetFldSource(fldName, i) == null)
                return "";
            else
                return m_oDt.GetFldSource(fldName,i).ToString();
        }

        /// <summary>
        /// 返回字段值来源标记
        /// </summary>
        /// <param name="rtfId"></param>
        /// <returns></returns>
        public string FldSource(int rtfId, int i = 0)
        {
            if (!m_hRtfIdIndex.ContainsKey(rtfId))
                return string.Empty;

            string fldName = m_hRtfIdIndex[rtfId];
            return FldSource(fldName, i);
        }

        /// <summary>
        /// 设置字段值
        /// </summary>
        /// <param name="v"></param>
        /// <param name="fldName"></param>
        /// <param name="i"></param>
        /// <param name="source"></param>
        public void SetFldValue(string v, string fldName, int i = 0, string source = "")
        {
            // Writes the text with its source tag into record i of the data table. Nothing here
            // checks the text against the field's base type.
            m_oDt.SetFldValue(fldName, v, i, false, source);
        }

        /// <summary>
        /// 设置字段值
        /// </summary>
        /// <param name="v"></param>
        /// <param name="rtfId"></param>
        /// <param name="i"></param>
        /// <param name="source"></param>
        public void SetFldValue(string v, int rtfId, int i = 0, string source = "")
        {
            string fldName = m_hRtfIdIndex[rtfId];
            SetFldValue(v, fldName, i, source);
        }

        /// <summary>
        /// 返回字段的界面属性
        /// </summary>
        /// <param name="fldName"></param>
        /// <returns></returns>
        public FldUiProp GetFldUiProp(string fldName, int i)
        {
            // With no records, or an index outside the records, the field's template UiProp from
            // the schema is returned instead of a per-record entry.
            if (m_oDt.RecordNum == 0 || i < 0 || i >= m_oDt.RecordNum)
                return m_oTable.Flds(fldName).UiProp;

            return m_hUiProp[fldName][i];
        }

        /// <summary>
        /// 返回字段的界面属性
        /// </summary>
        /// <param name="rtfId"></param>
        /// <returns></returns>
        public FldUiProp GetFldUiProp(int rtfId, int i)
        {
            string fldName = m_hRtfIdIndex[rtfId];
            return GetFldUiProp(fldName, i);
        }

        /// <summary>
        /// 设置字段的界面属性
        /// </summary>
        /// <param name="fldName"></param>
        /// <returns></returns>
        public void SetFldUiProp(string fldName, int i , FldUiProp prop)
        {
            // Pads the list with the field's template UiProp until index i exists. For example,
            // with Count 2 and i 4, three entries are added (indexes 2, 3 and 4), and then index 4
            // is overwritten with prop.
            int count = m_hUiProp[fldName].Count;
            if (i >= count)
            {
                for (int j = 0; j < i - count + 1; j++)
                {
                    m_hUiProp[fldName].Add(m_oTable.Flds(fldName).UiProp);
                }
            }
            m_hUiProp[fldName][i] =  prop;
        }

        /// <summary>
        /// 设置字段的界面属性
        /// </summary>
        /// <param name="rtfId"></param>
        /// <returns></returns>
        public void SetFldUiProp(int rtfId, int i, FldUiProp prop)
        {
            // Unlike the name overload, this one grows the table itself. A missing index becomes
            // new data records, not only padded UI entries.
            string fldName = m_hRtfIdIndex[rtfId];

            if (
                i >= m_hUiProp[fldName].Count
                )
            {
                // For example, with a list Count of 2 and i 3, addNums is 2, so AddRow runs twice.
                // Each run adds a record and sets a template entry for every field.
                // SetFldUiProp(string, ...) then pads further if the returned indexes still leave
                // i out of range.
                int addNums = i - m_hUiProp[fldName].Count + 1;
                for (int j = 1; j <= addNums; j++)
                {
                    AddRow();
                }
            }

            SetFldUiProp(fldName, i, prop);
        }

        /// <summary>
        /// 添加新记录
        /// </summary>
        /// <returns></returns>
        public int AddRow()
        {
            // AddNewRecord returns the new record's index. Every field's UI list then gets its
            // template at that index, padding earlier gaps if the list was shorter.
            int i = m_oDt.AddNewRecord(1);
            foreach (RtFld f in Flds())
            {
                SetFldUiProp(f.FldName, i, f.UiProp);
            }
            return i;
        }

        /// <summary>
        /// 插入记录
        /// </summary>
        /// <param name="at"></param>
        /// <param name="before"></param>
        /// <param name="num"></param>
        /// <returns></returns>
        public int InsertRow(int at, bool before = true, int num = 1)
        {
            // The data table gets the new records, and the per-record UI lists get template
            // entries at the same place, so their indexes keep matching the records.
            int r = m_oDt.InsertNewEmptyRecord(at, before, num);
            foreach (RtFld f in Flds())
            {
                List<FldUiProp> props = m_hUiProp[f.FldName];
                // InsertRange needs r to be no greater than Count. When the lists are shorter than
                // that, nothing is inserted into them.
                if (num > 0 && r <= props.Count)
                    props.InsertRange(r, Enumerable.Repeat(f.UiProp, num));
            }
            return r;
        }

        /// <summary>
        /// 删除记录
        /// </summary>
        /// <param name="at"></param>
        /// <param name="num"></param>
        public void RemoveRow(int at, int num = 1)
        {
            // As with insert, the UI prop lists drop the same entries so they stay in step with
            // the records.
            m_oDt.RemoveRecord(at, num);
            foreach (RtFld f in Flds())
            {
                List<FldUiProp> props = m_hUiProp[f.FldName];
                // Math.Min clips the count to the entries present. For example, with Count 5, at 3
                // and num 4, only the entries at indexes 3 and 4 are removed.
                if (num > 0 && at >= 0 && at < props.Count)
                    props.RemoveRange(at, Math.Min(num, props.Count - at));
            }
        }

        /// <summary>
        /// 保存表单数据
        /// </summary>
        /// rcId，当前活动的ID
        /// wiId，保存到的工作；空，新工作； 显示在title
        /// <returns></returns>
        public bool SaveData(string rcId, string wiId = "")
        {
            // Returns false; no data is written.
            return false;
        }

        /// <summary>
        /// 获取表单数据
        /// </summary>
        /// <param name="rcId">当前步骤</param>
        /// <returns></returns>
        public bool GetData(string rcId)
        {
            // Returns false; no data is read.
            return false;
        }
        #endregion

        #region 表单描述

        /// <summary>
        /// 返回记录的辅助描述
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public string RecordDesc(int i)
        {
            // With no summary field names set, the data table's default description of record i is
            // used. Otherwise the named fields drive the description.
            if(string.IsNullOrEmpty(this.SummaryFldNames))
                return this.m_oDt.ToString(i);
            else
                return m_oDt.ToString(i, this.SummaryFldNames);
        }
        #endregion

        /// <summary>
        /// 返回计算相关的字段
        /// </summary>
        /// <returns></returns>
        public string GetCalc(int i)
        {
            // Collects the RtfId of each field whose UI property for record i has a non-zero
            // Trigger, comma-separated and each preceded by a single quote. For example, fields 3
            // and 7 with triggers give '3,'7.
            string v = "";
            IEnumerable<RtFld> rtfs = m_oTable.Flds();
            foreach(RtFld f in rtfs)
            {
                if(GetFldUiProp(f.FldName, i).Trigger != 0)
                {
                    if(v != "")
                        v += ',';
                    v += "'"+f.RtfId.ToString();
                }
            }

            return v;
        }

        /// <summary>
        /// 返回字段的json对象
        /// </summary>
        /// <param name="rtfId"></param>
        /// <param name="i"></param>
        /// <returns></returns>
        public object FldJsonObj(int rtfId, int i = 0)
        {
            // Only "value" is always present. "inputdstype", "trigger", "inputds" and "source" are
            // added only when they are non-zero or non-empty. A field with no extras serializes as
            // just a value.
            Dictionary<string, object> o = new Dictionary<string, object>();
            string v = FldValue(rtfId, i);
            int trigger = GetFldUiProp(rtfId, i).Trigger;
            string inputDsName = GetFldUiProp(rtfId, i).InputDsName;
            int inputDsType = (int)GetFldUiProp(rtfId, i).InputDsType;
            if (String.IsNullOrEmpty(v))
                v = "";
            o.Add("value", v);

            if (inputDsType != 0)
                o.Add("inputdstype", inputDsType);
            if (trigger != 0)
                o.Add("trigger", trigger);
            if (!string.IsNullOrEmpty(inputDsName))
                o.Add("inputds", inputDsName);
            String src = FldSource(rtfId, i);
            if (!string.IsNullOrEmpty(src))
                o.Add("source", src);

            var readOnly = GetFldUiProp(rtfId, i).Readonly;
            // readonly is sent only when the input source is a dropdown; other read-only fields carry
            // no flag.
            if (readOnly && inputDsType == (int)CESEnum_InputDsType.dropdown)
            {
                o.Add("readonly", 1);
            }

            return o;
        }

        /// <summary>
        /// 返回记录内容的json格式值
        /// </summary>
        /// <param name="i">记录索引号 [0,-)</param>
        /// <returns></returns>
        public object Record2JsonObj(int i = -1, string rtfIds="")
        {
            // With i = -1 the values come from record 0, while CurRecordI stays -1 and
            // CurRecordDesc stays empty.
            Dictionary<string,object> hash = new Dictionary<string,object>();
            object o;
            if (MultiRecords)
            {
                string desc = "";
                if (i >= 0)
                    desc = RecordDesc(i);
                hash.Add("CurRecordI", i);
                hash.Add("CurRecordDesc", desc);
            }

            // 按字段的序关联值
            if (rtfIds == "")
            {
                foreach (RtFld f in m_oTable.Flds())
                {
                    o = FldJsonObj(f.RtfId, i == -1 ? 0 : i);
                    hash.Add("RtfId" + f.RtfId.ToString(), o);
                }
            }
            else
            {
                // Each comma-separated part must parse with int.Parse. An empty part, such as the
                // one after a trailing comma, throws FormatException, and a repeated id throws on
                // Dictionary.Add. For example, "5,9" gives keys RtfId5 and RtfId9.
                string[] s = rtfIds.Split(new Char[] { ',' });
                int rtfId = 0;
                for (int j = 0; j < s.Length; j++)
                {
                    rtfId = int.Parse(s[j]);
                    o = FldJsonObj(rtfId, i == -1 ? 0 : i);
                    hash.Add("RtfId" + rtfId.ToString(), o);
                }
            }
            return hash;
        }

        /// <summary>
        /// 返回json格式的值
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public string Record2JsonString(int i = -1, string rtfIds = "")
        {
            // The nested dictionaries serialize with Newtonsoft.Json into one JSON object, with
            // one property per field plus the record keys for multi-record tables.
            var o = Record2JsonObj(i, rtfIds);
            return Newtonsoft.Json.JsonConvert.SerializeObject(o);
        }

        /// <summary>
        /// 返回字段名
        /// </summary>
        /// <param name="rtfId"></param>
        /// <returns></returns>
        public string FldName(int rtfId)
        {
            // Returns "" for an RtfId that was never added through AddField.
            if (m_hRtfIdIndex.ContainsKey(rtfId))
                return m_hRtfIdIndex[rtfId];
            else
                return "";
        }
    }
}
