/*
 * Holds form state for one session. MbFormProp carries a form's ids, flags and rule lists.
 * MbFormData keeps the form's tables by name, plus indexes from table and field ids back to names.
 * AddTable fills the map and the indexes, so the lookup methods only resolve ids of tables added
 * earlier. JsonStrDtData rebuilds the shared JsonObj from the multi-record tables and the
 * dropdowns on every call. MbSessionData bundles these with connection, scenario, function and
 * chart data into one serializable object.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ESWeb10;
using Newtonsoft.Json;

namespace EsWeb.Models
{
    public class MbFormProp
    {
        public string kk { get; set; }
        public string RtId { get; set; }
        public string RtName { get; set; }
        //RcId/RecId
        public string RcId { get; set; }
        //WiId
        public string WiId { get; set; }
        public String DftRtId { get; set; }
        public Boolean ReadOnly { get; set; }
        public Boolean IsNewForm { get; set; }
        public List<RuleItem> ManualRules { get; set; }
        public List<RuleItem> PreSaveRules { get; set; }

        public bool CanSaveTempWi { get; set; }
        public bool ReadOnlyTask { get; set; }
        public bool NeedBottomPopMenu
        {
            get
            {
                // True when there are manual rules, when CanSaveTempWi holds and ReadOnlyTask
                // doesn't, or when a form that isn't new has a WiId. ManualRules is read first, so
                // it must be set before this is used.
                if (ManualRules.Count > 0)
                    return true;
                if (CanSaveTempWi && !ReadOnlyTask)
                    return true;
                return !string.IsNullOrEmpty(WiId) && !IsNewForm;
            }
        }
        //Permission
        public Boolean CanUpdate{get;set;}
        public Boolean CanDeleteDetails{get;set;}
        public Boolean CanUntreadWi{get;set;}
        public Boolean QryOnly { get; set; }
        public Boolean DirectFill { get; set; }
        public Enum_ScenarioShowType ScenarioShowType { get; set; }
        public Enum_ScenarioLayout ScenarioLayout { get; set; }
    }

    public class MbFormData
    {
        public Dictionary<string, MbFormTable> FormTables = new Dictionary<string, MbFormTable>();
        //RtfId,TableName
        public Dictionary<int, string[]> RtfIndex = new Dictionary<int, string[]>();
        //RttId,TableName
        public Dictionary<int, string> TableIndex = new Dictionary<int, string>();
        public Dictionary<string, object> Dropdowns = new Dictionary<string, object>();
        public Dictionary<string, object> FormControl = new Dictionary<string, object>();
        public Dictionary<string, object> JsonObj = new Dictionary<string, object>();
        public MbFormData()
        {
        }
        /// <summary>
        /// Replaces any table with the same name, but the indexes only gain keys. An RttId or RtfId
        /// that is already present keeps its first name. Example: if a second table also has RttId
        /// 5, TableIndex[5] still names the first table.
        /// </summary>
        public void AddTable(MbFormTable t)
        {
            if (FormTables.ContainsKey(t.TableName))
                FormTables.Remove(t.TableName);
            FormTables.Add(t.TableName, t);

            if (!TableIndex.ContainsKey(t.RttId))
                TableIndex.Add(t.RttId, t.TableName);

            foreach (RtFld f in t.Flds())
                if (!RtfIndex.ContainsKey(f.RtfId))
                    RtfIndex.Add(f.RtfId, new string[2] { t.TableName, f.FldName });
        }

        public string GetTableNameByRttId(int rttId)
        {
            if (TableIndex.ContainsKey(rttId)){
                string tableName = TableIndex[rttId];
                return tableName;

            }
            throw new ESProgException(String.Format("No table name with the rttId of {0}", rttId));
        }

        /// <summary>
        /// Resets the outs to empty and 0. It then takes the table and field names from RtfIndex
        /// and reads RttId from that table's current FormTables entry. An unknown rtfId throws
        /// ESProgException.
        /// </summary>
        public void GetTableAndFldNameByRtfId(int rtfId, out string tableName, out string fldName, out int rttId)
        {
            rttId = 0;
            tableName = "";
            fldName = "";
            if (RtfIndex.ContainsKey(rtfId))
            {
                string[] a = RtfIndex[rtfId];
                tableName = a[0];
                fldName = a[1];
                rttId = FormTables[tableName].RttId;
                return;
            }
            throw new ESProgException(String.Format("No field with the rtfId of {0}", rtfId));
        }



        /// <summary>
        /// For each multi-record table, maps the RttId text to Record2JsonString with record index
        /// -1, then serializes that map.
        /// </summary>
        public string JsonStrEmptyRecs()
        {
            Dictionary<string, string> dtRecs = new Dictionary<string, string>();
            Dictionary<string, object> jsonObj = new Dictionary<string, object>();
            string k = "";
            foreach (IESFormTable t in FormTables.Values.Where(x => x.MultiRecords))
            {
                k = t.RttId.ToString();
                dtRecs.Add(k, t.Record2JsonString(-1, ""));
            }
            return JsonConvert.SerializeObject(dtRecs);
        }
        /// <summary>
        /// Clears JsonObj first, because Dictionary.Add throws on keys left over from an earlier
        /// call. It then adds err 0, one t&lt;RttId&gt; entry per multi-record table, and the
        /// dropdowns under dds.
        /// </summary>
        public string JsonStrDtData()
        {
            JsonObj.Clear();
            JsonObj.Add("err", 0);
            _JsonObjAddAllDt();
            _JsonObjAddDropdown();
            return JsonConvert.SerializeObject(JsonObj);
        }
        /// <summary>
        /// Each entry holds n (RecordNum), desc (SummaryFldIds) and data, which is records 0 to
        /// RecordNum-1 as JSON objects. Example: RttId 12 with 3 records becomes key t12 with three
        /// data items; 0 records gives an empty list.
        /// </summary>
        private void _JsonObjAddAllDt()
        {
            Dictionary<string, object> jsonT = null; // { n:0,desc:"",data:[]}
            List<object> arrData = null;
            foreach (IESFormTable t in FormTables.Values.Where(x => x.MultiRecords))
            {
                jsonT = new Dictionary<string, object>();
                jsonT.Add("n", t.RecordNum);
                jsonT.Add("desc", t.SummaryFldIds);
                arrData = new List<object>();

                for (int n = 0; n < t.RecordNum; n++)
                {
                    arrData.Add(t.Record2JsonObj(n, ""));
                }

                jsonT.Add("data", arrData);
                JsonObj.Add("t" + t.RttId, jsonT);
            }
        }

        private void _JsonObjAddDropdown()
        {
            if (JsonObj.ContainsKey("dds"))
                JsonObj.Remove("dds");
            JsonObj.Add("dds", Dropdowns);
        }


        /// <summary>
        /// FormControl is keyed by the rtfId as text. A field counts as multi-value only when its
        /// entry exists and has ct 0. The stored value must be a FormControlInfo, or the cast
        /// throws.
        /// </summary>
        public bool FormControlMulti(int rtfId)
        {
            if (FormControl == null || !FormControl.ContainsKey(rtfId.ToString()))
                return false;
            return ((FormControlInfo)FormControl[rtfId.ToString()]).ct == 0;
        }
        /// <summary>
        /// Returns splitChar only for a multi-value field (ct 0). A null map, a missing key or any
        /// other ct gives a comma.
        /// </summary>
        public string FormControlMultiChar(int rtfId)
        {
            if (FormControl == null || !FormControl.ContainsKey(rtfId.ToString()))
                return ",";
            FormControlInfo objFci = (FormControlInfo)FormControl[rtfId.ToString()];
            if (objFci.ct != 0)
                return ",";
            return objFci.splitChar;
        }
    }

    [Serializable]
    public class MbSessionData : JsonSerializeObj
    {
        public ConnInfo thisConn;
        public MbFormProp MbFormProp;
        public MbScenario MbScenario;
        public MbFuncInfo MbFuncInfo;
        public MbFormData MbFormData;
        //for LkConnWiWi5Checker.js
        public List<ESMbTable20> MbTables;
        public List<MbChart> Charts;

        /// <summary>
        /// Starts with an empty MbFormData; the other members stay null until set.
        /// </summary>
        public MbSessionData()
        {
            MbFormData = new MbFormData();
        }

        /// <summary>
        /// Deserialization constructor: hands info and context to the JsonSerializeObj base and
        /// sets no fields itself.
        /// </summary>
        public MbSessionData(System.Runtime.Serialization.SerializationInfo info,
           System.Runtime.Serialization.StreamingContext context)
            : base(info, context)
        {
        }
    }
}
