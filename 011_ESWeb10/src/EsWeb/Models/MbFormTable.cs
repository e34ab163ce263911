/*
 * Keeps one form table's records in memory and turns them into the short-keyed JSON used by the
 * page, and builds the view model's watermark text and chart options. MbFormTable holds field
 * definitions in an RtTable, one value dictionary per record, and a per-field list of per-row UI
 * props that row operations keep aligned with the records. Fields must be added through
 * SetTable/AddField before any rows exist, because AddField starts each UI prop list empty.
 * Reading or writing a row past the end first appends empty rows through AddRow. MbFormViewModel
 * copies scenario settings into the form props, fills watermark placeholders from user info and
 * table values, and a static helper turns a DataTable into a serialized chart option.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using CLDBCommon;
using NPOI.HSSF.UserModel;
using Newtonsoft.Json;
using System.Web.Script.Serialization;

namespace EsWeb.Models
{
    /// <summary>
    /// Form table model: a table definition, record values keyed by field name, and UI props per
    /// field and row, addressable by field name or by RtfId.
    /// </summary>
    public class MbFormTable : ESBaseObj, IESFormTable
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        public string TableName
        {
            get
            {
                return m_oTable.Name;
            }
        }

        public int RecordNum
        {
            get
            {
                return m_oDt.Count;
            }
            set
            {
                int difNum = value - m_oDt.Count;

                // Shrinking removes from the end until Count equals value. A negative value is
                // ignored. Growing adds empty records through AddRow, with per-row UI props.
                if (difNum < 0 && value >= 0)
                {
                    while (m_oDt.Count > value)
                    {
                        // Removing at index value each pass always drops the first record past the
                        // kept range. Only the record list shrinks; each field's UI prop list
                        // keeps its extra entries, and a later AddRow overwrites the entry at the
                        // reused index with the template prop.
                        m_oDt.RemoveAt(value);
                    }
                }
                if (difNum > 0)
                {
                    while (m_oDt.Count < value)
                    {
                        AddRow();
                    }
                }
            }
        }

        public int FldNum
        {
            get
            {
                return m_oTable.FldCount;
            }
        }

        public int LayoutStyle
        {
            get;
            set;
        }

        public bool MultiRecords
        {
            get
            {
                return m_oTable.MultiRecords;
            }
        }

        public int RttId
        {
            get
            {
                return m_oTable.RttId;
            }
        }

        public string SummaryFldIds
        {
            get;
            set;
        }

        /// <summary>
        /// Comma-separated field names that RecordDesc uses for a record's summary; when empty,
        /// every value set on the row is used instead.
        /// </summary>
        public string SummaryFldNames
        {
            get;
            set;
        }

        public bool Extension
        {
            get;
            set;
        }

        /// <summary>
        /// These counters are plain stored values set by callers; none of them is derived from the
        /// records held here, which RecordNum counts.
        /// </summary>
        public int RowsCount
        {
            get;
            set;
        }

        public int MaxRn
        {
            get;
            set;
        }

        public int CountRn
        {
            get;
            set;
        }

        public int CountCn
        {
            get;
            set;
        }

        /// <summary>
        /// Explicit interface implementation that exposes the base object's error info through
        /// IESFormTable.
        /// </summary>
        CESError IESFormTable.ErrInfo
        {
            get
            {
                return base.ErrInfo;
            }
        }

        /// <summary>
        /// Field definitions and table identity; JsonProperty makes Json.NET serialize these
        /// private fields.
        /// </summary>
        [JsonProperty]
        RtTable m_oTable = new RtTable();
        [JsonProperty]
        List<Dictionary<string, FldV>> m_oDt = new List<Dictionary<string, FldV>>();
        [JsonProperty]
        Dictionary<string, List<FldUiProp>> m_hUiProp = new Dictionary<string, List<FldUiProp>>();
        /// <summary>
        /// Maps RtfId to field name so the int overloads can reach name-keyed data; the int
        /// overloads that use the indexer directly throw KeyNotFoundException for an unknown id.
        /// </summary>
        [JsonProperty]
        Dictionary<int, string> m_hRtfIdIndex = new Dictionary<int, string>();

        public void SetTable(int rttId, string name, bool multiRecords)
        {
            m_oTable.RttId= rttId;
            m_oTable.Name = name;
            m_oTable.MultiRecords = multiRecords;
        }

        /// <summary>
        /// Dictionary.Add throws ArgumentException on a duplicate field name or RtfId, so each
        /// field can be added once.
        /// </summary>
        public void AddField(RtFld f)
        {
            m_oTable.AddFld(f);
            m_hUiProp.Add(f.FldName, new List<FldUiProp>());
            m_hRtfIdIndex.Add(f.RtfId, f.FldName);
        }

        /// <summary>
        /// Numeric base types map to BIGINT and dates to DATE; strings, NText and every other type
        /// fall through to CHARACTERS.
        /// </summary>
        private CLDBCommon.ESDataTypes BaseTypeToESDataType(CESEnum_BaseType baseType)
        {
            switch (baseType)
            {
                case CESEnum_BaseType.esBaseTypeNum:
                    return CLDBCommon.ESDataTypes.BIGINT;
                    return CLDBCommon.ESDataTypes.Number;
                case CESEnum_BaseType.esBaseTypeDate:
                    return CLDBCommon.ESDataTypes.DATE;
                case CESEnum_BaseType.esBaseTypeString:
                    break;
                    break;
                case CESEnum_BaseType.esBaseTypeNText:
                    break;
                default:
                    break;
            }
            return CLDBCommon.ESDataTypes.CHARACTERS;
        }

        public RtFld Flds(int index)
        {
            return m_oTable.Flds(index);
        }

        public RtFld Flds(string fldName)
        {
            return m_oTable.Flds(fldName);
        }

        public IEnumerable<RtFld> Flds()
        {
            return m_oTable.Flds();
        }

        /// <summary>
        /// Looks up the field definition and lets DBHelper pick the default for its base type.
        /// </summary>
        public Object DftValue(string fldName)
        {
            var f = m_oTable.Flds(fldName);
            return DBHelper.DftValue(f.BaseType);
        }

        public Object DftValue(int rtfId)
        {
            string fldName = m_hRtfIdIndex[rtfId];
            return DftValue(fldName);
        }

        public string RecordDesc(int i)
        {
            if (string.IsNullOrEmpty(SummaryFldNames))
            {
                return RowDesc(i);
            }
            else
            {
                return RowDesc(i, SummaryFldNames);
            }
        }

        /// <summary>
        /// Appends rows until index is valid. For example, with 2 records and index 4 it adds rows
        /// 2, 3 and 4.
        /// </summary>
        void AddEmptyRows(int index)
        {
            while (index >= m_oDt.Count)
            {
                AddRow();
            }
        }

        /// <summary>
        /// Reading past the end creates empty rows first, so the indexer below stays in range. With
        /// no field list, the values set on the row are joined in the dictionary's key order; an
        /// empty row gives an empty string.
        /// </summary>
        string RowDesc(int index = 0, string flds = "", string split = ",")
        {
            string desc = "";
            if (index >= m_oDt.Count)
            {
                AddEmptyRows(index);
            }
            if (flds == "")
            {
                foreach(var k in m_oDt[index].Keys)
                {
                    if(desc != "")
                    {
                        desc += split;
                    }
                    desc += m_oDt[index][k].ToString();
                }
            }
            else
            {
                // Names are lower-cased before lookup, and the dictionary compares keys
                // case-sensitively, so only fields stored under lower-case names match; unmatched
                // names are skipped without adding a separator.
                string[] arrFlds = flds.ToLower().Split(',');
                for (int i = 0; i < arrFlds.Length; i++)
                {
                    if (m_oDt[index].ContainsKey(arrFlds[i]))
                    {
                        if (desc != "")
                        {
                            desc += split;
                        }
                        desc += m_oDt[index][arrFlds[i]].ToString();
                    }
                }
            }
            return desc;
        }

        /// <summary>
        /// Lists the fields whose UI prop for row i has a nonzero Trigger as "F" plus RtfId,
        /// comma-joined, for example "F3,F7". An out-of-range row uses template props.
        /// </summary>
        public string GetCalc(int i)
        {
            string calc = "";
            foreach (var f in m_oTable.Flds())
            {
                if (GetFldUiProp(f.FldName, i).Trigger != 0)
                {
                    if (calc != "")
                    {
                        calc += ",";
                    }
                    calc += "F" + f.RtfId;
                }
            }
            return calc;
        }

        /// <summary>
        /// An unknown RtfId gives an empty string instead of throwing.
        /// </summary>
        public string FldValue(int rtfId, int i = 0)
        {
            if (!m_hRtfIdIndex.ContainsKey(rtfId))
            {
                return string.Empty;
            }
            string fldName = m_hRtfIdIndex[rtfId];
            return FldValue(fldName, i);
        }

        /// <summary>
        /// Grows rows when needed, then returns the stored text. Date fields are parsed and
        /// rewritten by the field's TimeFmt, and the long time part follows the current culture.
        /// Any exception, including a failed date parse, yields an empty string.
        /// </summary>
        public string FldValue(string fldName, int i = 0)
        {
            try
            {
                if(i >= m_oDt.Count)
                {
                    AddEmptyRows(i);
                }
                if (!m_oDt[i].ContainsKey(fldName))
                {
                    return "";
                }
                var value = m_oDt[i][fldName].ToString();
                if (m_oTable.Flds(fldName).BaseType == CESEnum_BaseType.esBaseTypeDate)
                {
                    if (value != "")
                    {
                        DateTime date = Convert.ToDateTime(value);
                        switch (m_oTable.Flds(fldName).TimeFmt)
                        {
                            case CESEnum_TimeFmt.DateTime:
                                value = date.ToString("yyyy-MM-dd") + ' ' + date.ToLongTimeString();
                                break;
                            case CESEnum_TimeFmt.pureDate:
                                value = date.ToString("yyyy-MM-dd");
                                break;
                            case CESEnum_TimeFmt.pureTime:
                                value = date.ToLongTimeString();
                                break;
                            default:
                                value = date.ToString("yyyy-MM-dd");
                                break;
                        }
                    }
                }
                
                return value;
            }
            catch(Exception)
            {
                return "";
            }
        }

        public string FldSource(int rtfId, int i = 0)
        {
            if (!m_hRtfIdIndex.ContainsKey(rtfId))
            {
                return string.Empty;
            }
            var fldName = m_hRtfIdIndex[rtfId];
            return FldSource(fldName, i);
        }

        /// <summary>
        /// Returns the source recorded with the value by SetFldValue, or an empty string when the
        /// row has no entry for the field or no source.
        /// </summary>
        public string FldSource(string fldName, int i = 0)
        {
            if (i >= m_oDt.Count)
            {
                AddEmptyRows(i);
            }
            if (!m_oDt[i].ContainsKey(fldName))
            {
                return "";
            }
            var fldv = m_oDt[i][fldName];
            if (fldv != null && string.IsNullOrEmpty(fldv.source))
            {
                return "";
            }
            return fldv.source;
        }

        /// <summary>
        /// Replaces the whole FldV, so calling without a source clears any source stored earlier
        /// for that cell.
        /// </summary>
        public void SetFldValue(string v, string fldName, int i = 0, string source = "")
        {
            if (i >= m_oDt.Count)
            {
                AddEmptyRows(i);
            }
            m_oDt[i][fldName] = new FldV { val=v, source = source };
        }

        /// <summary>
        /// The RtfId must have been registered by AddField; the dictionary indexer throws
        /// KeyNotFoundException otherwise.
        /// </summary>
        public void SetFldValue(string v, int rtfId, int i = 0, string source = "")
        {
            var fldName = m_hRtfIdIndex[rtfId];
            SetFldValue(v, fldName, i, source);
        }

        public FldUiProp GetFldUiProp(int rtfId, int i)
        {
            var fldName = m_hRtfIdIndex[rtfId];
            return GetFldUiProp(fldName, i);
        }

        /// <summary>
        /// Only rows that exist in m_oDt read the per-row list, so a caller probing an index beyond
        /// the records never needs that list to be padded.
        /// </summary>
        public FldUiProp GetFldUiProp(string fldName, int i)
        {
            if (m_oDt.Count == 0 ||  i < 0 || i >= m_oDt.Count)
            {//记录集i 不存在对应控件属性 从模板控件属性获取
                return m_oTable.Flds(fldName).UiProp;
            }
            else
            {
                return m_hUiProp[fldName][i];
            }
        }

        /// <summary>
        /// If row i has no UI prop yet, whole rows are appended so records and props stay aligned.
        /// For example, with 2 entries and i = 4, difNum is 3 and AddRow runs three times.
        /// </summary>
        public void SetFldUiProp(int rtfId, int i, FldUiProp prop)
        {
            var fldName = m_hRtfIdIndex[rtfId];
            if (i >= m_hUiProp[fldName].Count)
            {
                int difNum = i + 1 - m_hUiProp[fldName].Count;
                for (int l = 1; l <= difNum; l++)
                {
                    AddRow();
                }
            }
            SetFldUiProp(fldName, i, prop);
        }

        /// <summary>
        /// Pads this field's list with template props up to index i, then sets it. With 2 entries
        /// and i = 4 the loop adds 3, giving index 4. Unlike the RtfId overload it never adds
        /// records.
        /// </summary>
        public void SetFldUiProp(string fldName, int i, FldUiProp prop)
        {
            int l = m_hUiProp[fldName].Count;
            if (i >= l)
            {
                for (int j = 0; j < i - l + 1; j++)
                {
                    m_hUiProp[fldName].Add(m_oTable.Flds(fldName).UiProp);
                }
            }
            m_hUiProp[fldName][i] = prop;
        }

        /// <summary>
        /// Appends an empty record and gives every field its template UI prop at the new index;
        /// returns that index.
        /// </summary>
        public int AddRow()
        {
            m_oDt.Add(new Dictionary<string, FldV>());
            int i = m_oDt.Count-1;
            foreach (var f in Flds())
            {
                SetFldUiProp(f.FldName, i, (f.UiProp));
            }
            return i;
        }

        /// <summary>
        /// before = true inserts at at, otherwise just after it; returns the index of the first
        /// inserted row. For example at = 2, before = false, num = 2 puts new rows at 3 and 4,
        /// moves the old row 3 to 5 and returns 3.
        /// </summary>
        public int InsertRow(int at, bool before = true, int num = 1)
        {
            int index;
            if (!before)
            {
                index = at + 1;
            }
            else
            {
                index = at;
            }
            for (int k = 0; k < num; k++)
            {
                // Inserting at the same index num times puts num empty records at index. Each
                // field gets its template UI prop at the same index, so UI props shift with rows.
                m_oDt.Insert(index, new Dictionary<string, FldV>());
                foreach (var f in Flds())
                {
                    m_hUiProp[f.FldName].Insert(index, f.UiProp);
                }
            }
            return index;
        }

        /// <summary>
        /// Removes num consecutive rows starting at at by removing at the same index repeatedly. UI
        /// prop entries are removed only where the list reaches that index, and m_oDt.RemoveAt
        /// throws ArgumentOutOfRangeException past the end.
        /// </summary>
        public void RemoveRow(int at, int num = 1)
        {
            for (int k = 0; k < num; k++)
            {
                m_oDt.RemoveAt(at);
                foreach (var f in Flds())
                {
                    if (at < m_hUiProp[f.FldName].Count)
                    {
                        m_hUiProp[f.FldName].RemoveAt(at);
                    }
                }
            }
        }

        public bool SaveData(string rcId, string wiId = "")
        {
            return false;
        }

        public bool GetData(string rcId)
        {
            return false;
        }

        /// <summary>
        /// Builds one cell's JSON: v value, s input data source type, a trigger, sn data source
        /// name, src source, r read-only flag and txt display text. Optional keys appear only when
        /// set. FldValue runs first and may append rows, so the UI prop reads below see the per-row
        /// entry, not the template.
        /// </summary>
        public object FldJsonObj(int rtfId, int i = 0)
        {
            var jsonObj = new Dictionary<string, object>();
            string v = FldValue(rtfId, i);
            int trigger = GetFldUiProp(rtfId, i).Trigger;
            string dataResId = GetFldUiProp(rtfId, i).InputDsName;
            int dataType = (int)GetFldUiProp(rtfId, i).InputDsType;
            if (string.IsNullOrEmpty(v))
            {
                v = "";
            }
            jsonObj.Add("v", v);
            jsonObj.Add("s", dataType);
            if(trigger != 0)
            {
                jsonObj.Add("a", trigger);
            }
            if (!(string.IsNullOrEmpty(dataResId)))
            {
                jsonObj.Add("sn", dataResId);
            }
            string src = FldSource(rtfId, i);
            if ((!(string.IsNullOrEmpty(src))))
            {
                jsonObj.Add("src", src);
            }
            bool isReadonly = GetFldUiProp(rtfId,i).Readonly;
            // The read-only flag is emitted only for the general input type; other input types
            // never carry "r".
            if (isReadonly && dataType == (int)CESEnum_InputDsType.general)
            {
                jsonObj.Add("r", 1);
            }
            string txt = GetFldUiProp(rtfId, i).Txt;
            // With no UI text, the display text falls back to the value.
            if (string.IsNullOrEmpty(txt))
            {
                txt = v;
            }
            jsonObj.Add("txt", txt);
            jsonObj.Add("xlcss", GetFldUiProp(rtfId, i).Xlcss);
            return jsonObj;
        }

        /// <summary>
        /// i = -1 means no specific record: desc stays empty and field values come from row 0.
        /// rtfIds is a comma list such as "3,7", giving keys "F3" and "F7". int.Parse throws
        /// FormatException on a bad entry and a repeated id throws on Dictionary.Add.
        /// </summary>
        public object Record2JsonObj(int i = -1, string rtfIds ="")
        {
            var jsonObj = new Dictionary<string, object>();
            // Only multi-record tables carry the record index and summary text.
            if (MultiRecords)
            {
                string desc = "";
                if (i >= 0)
                {
                    desc = RecordDesc(i);
                }
                jsonObj.Add("i", i);
                jsonObj.Add("desc", desc);
            }
            object objFldJsonObj;
            if (rtfIds == "")
            {
                foreach (var f in m_oTable.Flds())
                {
                    objFldJsonObj = FldJsonObj(f.RtfId, i == -1 ? 0 : i);
                    jsonObj.Add("F" + f.RtfId, objFldJsonObj);
                }
            }
            else
            {
                var strRtfIds = rtfIds.Split(',');
                int rtfId = 0;
                for (int k = 0; k < strRtfIds.Length; k++)
                {
                    rtfId = int.Parse(strRtfIds[k]);
                    objFldJsonObj = FldJsonObj(rtfId, i == -1? 0: i);
                    jsonObj.Add("F" + rtfId, objFldJsonObj);
                }
            }
            return jsonObj;
        }

        /// <summary>
        /// Serializes Record2JsonObj's dictionary with Json.NET.
        /// </summary>
        public string Record2JsonString(int i = -1, string rtfIds = "")
        {
            var obj = Record2JsonObj(i, rtfIds);
            return JsonConvert.SerializeObject(obj);
        }

        /// <summary>
        /// Returns the field name for an RtfId, or an empty string when the id is unknown.
        /// </summary>
        public string FldName(int rtfId)
        {
            if (m_hRtfIdIndex.ContainsKey(rtfId))
            {
                return m_hRtfIdIndex[rtfId];
            }
            return "";
        }
    }

    /// <summary>
    /// View model for one form. The constructor applies scenario settings and builds the watermark
    /// text, so the prop and funcInfo objects passed in are modified.
    /// </summary>
    public class MbFormViewModel : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        CESTypeConnState m_st;
        MbFormProp m_oProp  ;
        MbFormData m_oData  ;
        MbScenario m_oScenario;
        MbFuncInfo m_oFuncInfo = null;
        public MbFormViewModel(MbFormProp prop, MbFormData data, MbScenario scenario, CESTypeConnState st, MbFuncInfo funcInfo=null)
        {
            m_st = st;
            m_oProp = prop;
            m_oData = data;
            m_oScenario = scenario;
            m_oFuncInfo = funcInfo;
            _Init();
        }

        public MbFormProp Prop
        {
            get
            {
                return m_oProp;
            }
        }

        public string JsonStrEmptyRecs
        {
            get
            {
                return m_oData.JsonStrEmptyRecs();
            }
        }

        public string JsonStrDtData
        {
            get
            {
                return m_oData.JsonStrDtData();
            }
        }

        /// <summary>
        /// True only with func info present, a use type other than noUse, a range string containing
        /// "2" anywhere as a substring, and a watermark object set.
        /// </summary>
        public bool HasWaterMarking()
        {
            if(this.m_oFuncInfo == null)
            {
                return false;
            }
            if(this.m_oFuncInfo.WaterMarkingUseType == CESEnum_WaterMarkingUseType.noUse)
            {
                return false;
            }
            if (this.m_oFuncInfo.WaterMarkingUseRange.IndexOf("2")<0)
            {
                return false;
            }
            if(this.m_oFuncInfo.ESWaterMarking == null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Scenario show type and layout are copied into the props; an inherit layout is resolved
        /// from the app settings for this connection's database. Watermark text is built last.
        /// </summary>
        void _Init()
        {
            m_oProp.ScenarioShowType = m_oScenario.ShowType;
            m_oProp.ScenarioLayout = m_oScenario.Layout;
            if (m_oProp.ScenarioLayout == Enum_ScenarioLayout.inherit)
            {
                m_oProp.ScenarioLayout = AppSetting.Current[this.m_st.db].ScenarioLayout;
            }
            MakeWaterMarkingWord();
        }
        /// <summary>
        /// Fills the watermark text in place: user info placeholders like &lt;key&gt; first, then
        /// &lt;T{RttId}.F{RtfId}&gt; with each field's row-0 value, then strips any remaining
        /// &lt;T...&gt; tag. Because the text is changed in place, a second run finds no
        /// placeholders left.
        /// </summary>
        void MakeWaterMarkingWord()
        {

            if (this.HasWaterMarking())
            {
                Dictionary<string, Object> userInfo = new Dictionary<string, Object>(StringComparer.OrdinalIgnoreCase);
                cESM em = new cESM();
                em.Connect(m_st,"","");
                // The dictionary ignores key case, but string.Replace below is ordinal, so the
                // placeholder must match the casing of the key as returned.
                em.getUserInfo(ref userInfo, m_st.loginInfo.userId, true);
                foreach(var key in userInfo.Keys)
                {
                    this.m_oFuncInfo.ESWaterMarking.WaterMarking.Word = this.m_oFuncInfo.ESWaterMarking.WaterMarking.Word.Replace(
                            "<" + key + ">", userInfo[key].ToString()
                    );
                }
                foreach(MbFormTable formTable in this.m_oData.FormTables.Values)
                {
                    for(int i = 0; i< formTable.FldNum; i++)
                    {
                        RtFld f = formTable.Flds(i);
                        string sTemp = "T" + formTable.RttId+".F" + f.RtfId;
                        sTemp = "<" + sTemp + ">";
                        // FldValue uses row 0; a table with no records gets an empty row added and
                        // contributes empty strings.
                        this.m_oFuncInfo.ESWaterMarking.WaterMarking.Word = this.m_oFuncInfo.ESWaterMarking.WaterMarking.Word.Replace(sTemp, formTable.FldValue(f.RtfId));
                    }
                }
                // The lazy match stops at the first closing bracket. Since dot does not match a
                // newline, only tags that sit on one line are removed.
                System.Text.RegularExpressions.Regex regex = new System.Text.RegularExpressions.Regex("\\<T.*?\\>", System.Text.RegularExpressions.RegexOptions.Multiline);
                this.m_oFuncInfo.ESWaterMarking.WaterMarking.Word = regex.Replace(this.m_oFuncInfo.ESWaterMarking.WaterMarking.Word, "");
            }
        }

        /// <summary>
        /// fieldsmap maps each item's RtfId to a DataTable column name; an item whose RtfId is
        /// missing from it throws KeyNotFoundException. Pie charts produce a single pie series; all
        /// other types get category and value axes.
        /// </summary>
        public static string MakeChartOption(MbChart chart, System.Data.DataTable dt, Dictionary<int, string> fieldsmap)
        {
            if (chart.Type == "pie")
            {
                List<object> data = new List<object>();
                var legend = new
                {
                    data = new List<string>()
                };
                // When Exchange is not 1, only the first result row is used. Each value field
                // becomes one slice, titled by its item title; an empty table gives no slices.
                if (chart.Exchange != 1)
                {
                    if (dt.Rows.Count > 0)
                    {
                        var items = chart.Items.Where(t => t.Type == "valuefield").Select(t => new { name = t.Title, value = dt.Rows[0][fieldsmap[t.RtfId]].ToString() });
                        data.AddRange(items.ToArray());
                        legend.data.AddRange(items.Select(n => n.name));
                    }
                }
                else
                {
                    // With Exchange = 1 every result row becomes a slice, named by the first name
                    // field and valued by the first value field.
                    var tf = chart.Items.FirstOrDefault(f => f.Type == "namefield");
                    var vf = chart.Items.FirstOrDefault(f => f.Type == "valuefield");
                    for (int i = 0; i < dt.Rows.Count; i++)
                    {
                        string title = dt.Rows[i][fieldsmap[tf.RtfId]].ToString();
                        string value = dt.Rows[i][fieldsmap[vf.RtfId]].ToString();
                        data.Add(new { name = title, value = value });
                        legend.data.Add(title);
                    }
                }
                // The title is shown only when ShowTitle is 1; alignment and color are parsed from
                // the Style string.
                var title1 = new
                {
                    text = (chart.ShowTitle == 1 ? chart.Title : ""),
                    left = MbFormViewModel.GetChartTitleAlign(chart.Style),
                    textStyle = new
                    {
                        color = MbFormViewModel.GetChartTitleColor(chart.Style)
                    }
                };
                var series = new List<object>();
                series.Add(new { type = "pie", data = data });
                var option = new { title = title1, legend = legend, series = series };
                return JsonConvert.SerializeObject(option);
            }
            else
            {
                var legend = new
                {
                    data = new List<string>()
                };


                var items = chart.Items.Where(t => t.Type == "valuefield").Select(t => new { title = t.Title, name = fieldsmap[t.RtfId] });
                var xfield = chart.Items.Where(f => f.Type == "namefield").Select(t => fieldsmap[t.RtfId]).FirstOrDefault();
                // bar2 is drawn as a bar series with the axes swapped below, giving horizontal
                // bars.
                string type = chart.Type == "bar2" ? "bar" : chart.Type;
                List<object> yData = new List<object>();
                List<string> xData = new List<string>();
                // Exchange = 1 gives one series per value field with one point per row, and the
                // categories are the name field's values. Otherwise each row is a series named by
                // its name field value, and the categories are the value field titles. Two value
                // fields over three rows give 2 series of 3 points, or 3 series of 2 points.
                if (chart.Exchange == 1)
                {
                    foreach (var item in items)
                    {
                        legend.data.Add(item.title);
                        List<string> yValues = new List<string>();
                        for (int i = 0; i < dt.Rows.Count; i++)
                        {
                            yValues.Add(dt.Rows[i][item.name].ToString());
                        }
                        yData.Add(new
                        {
                            name = item.title,
                            type = type,
                            data = yValues.ToArray()
                        });
                    }
                    for (int i = 0; i < dt.Rows.Count; i++)
                    {
                        if (xfield != null)
                        {
                            xData.Add(dt.Rows[i][xfield].ToString());
                        }
                    }
                }
                else
                {
                    for (int i = 0; i < dt.Rows.Count; i++)
                    {
                        string title= xfield == null ? "" : dt.Rows[i][xfield].ToString();
                        // The point array is built with ToArray inside the loop, so the lambda
                        // reads the current row i, not its value after the loop ends.
                        yData.Add(new
                        {
                            name = title,
                            type = type,
                            data = items.Select(t => dt.Rows[i][t.name].ToString()).ToArray()
                        });
                        legend.data.Add(title);
                        
                    }
                    xData.AddRange(items.Select(t => t.title).ToArray());
                }
                var xAxisClass = new
                {
                    type = "category",
                    data = xData
                };
                var yAxisClass = new
                {
                    type = "value"
                };
                object xAxis = xAxisClass;
                object yAxis = yAxisClass;
                // Swapping the axis objects moves the categories onto the y axis for bar2.
                if (chart.Type == "bar2")
                {
                    xAxis = yAxisClass;
                    yAxis = xAxisClass;
                }
                var title1 = new
                {
                    text = (chart.ShowTitle == 1 ? chart.Title : ""),
                    left = MbFormViewModel.GetChartTitleAlign(chart.Style),
                    textStyle = new
                    {
                        color = MbFormViewModel.GetChartTitleColor(chart.Style)
                    }
                };
                var option = new
                {
                    title = title1,
                    legend = legend,
                    xAxis = xAxis,
                    yAxis = yAxis,
                    series = yData.ToArray()
                };
                
                return JsonConvert.SerializeObject(option);
            }
        }
        /// <summary>
        /// Style is split on '&amp;': the first part, minus "title.left=", is the alignment. For
        /// "title.left=center&amp;title.textStyle.color=red" this gives "center".
        /// </summary>
        static string GetChartTitleAlign(string style)
        {
            var strs = style.Split(new char[] { '&'  });
            return strs[0].Replace("title.left=", "");
        }
        /// <summary>
        /// The second '&amp;' part, minus its "title.textStyle.color=" prefix, is the color; a
        /// style without '&amp;' makes strs[1] throw IndexOutOfRangeException.
        /// </summary>
        static string GetChartTitleColor(string style)
        {
            var strs = style.Split(new char[] { '&' });
            return strs[1].Replace("title.textStyle.color=", "");
        }
    }
}
