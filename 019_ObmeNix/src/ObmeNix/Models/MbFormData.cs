/*
 * Holds a customer form's tables keyed by table name, plus two reverse indexes that AddTable keeps
 * in step: one from RttId to table name, and one from RtfId to a table name and field name pair.
 * The two lookup methods read those indexes and throw ESProgException on a miss instead of
 * returning a default. Two JSON writers serialize only the tables whose MultiRecords is true.
 * JsonStrEmptyRecs builds a fresh dictionary on each call. JsonStrDtData instead rebuilds the
 * shared JsonObj, then appends Dropdowns under "ddList".
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Linq;
using System.Web;
using CLDBCommon;
using BriroDor;
using Newtonsoft.Json;

/*********************
* 顧客表單資料
*********************/

namespace ObmeNix.Models
{    
    /// <summary>
    /// 顧客表單資料
    /// </summary>
    public class MbFormData : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// 表單資料
        /// </summary>
        public Dictionary<string, IESFormTable> FormTables;

        /// <summary>
        /// 欄位索引表－以欄位編號為KEY，內容值1.案件資料表名稱、2.欄位名稱
        /// </summary>
        public Dictionary<int, string[]> RtfIndex;

        /// <summary>
        /// Maps RttId to table name. Only the first table added for a given RttId is recorded, and
        /// later tables with the same RttId never overwrite it.
        /// </summary>
        public Dictionary<int, string> TableIndex;

        /// <summary>
        /// Dropdowns is placed into the output by reference under "ddList", so it is serialized as
        /// it stands when JsonStrDtData runs.
        /// </summary>
        public Dictionary<string, object> Dropdowns;

        /// <summary>
        /// JsonObj is working state for JsonStrDtData, which clears it at the start of every call,
        /// so its contents always reflect the most recent call.
        /// </summary>
        public Dictionary<string, object> JsonObj;

        /// <summary>
        /// Constructor
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public MbFormData()
        {
            // Every dictionary is created here, so AddTable and the lookups never meet a null
            // collection.
            FormTables = new Dictionary<string, IESFormTable>();
            RtfIndex = new Dictionary<int, string[]>();
            this.TableIndex = new Dictionary<int, string>();
            this.Dropdowns = new Dictionary<string, object>();

            this.JsonObj = new Dictionary<string, object>();
        }

        /// <remarks>
        /// 某些案類中 某表格是透過 "關鍵欄位" 的連動而 "單選" 出現，所以該表格是該案件的必填表格(在查看或編修等需要)；
        /// 某些案類中 同一個表格是多個連動欄位的用途，所以該表格可呼叫的多次(在申請等需要)；
        /// 這就造成 "同一表格" "多種索引" 的問題，因此索引表：
        /// a. TableIndex[rttId] ： 此為一對一對應，不需隨時修正，只有 卷別 第一列呼叫時需維護
        /// b. RtfIndex[rtfId] : 此為一對多對應，每當呼叫 卷別 第一列時，要將 FormTables表格的所有欄位加入； 每個案類表單的可能常態性欄位被查詢時(ESRecFld.Fld)，也要將FormTables表格的所有欄位加入；
        ///    如果加入時已經存在，則先剔(remove)除再加入；即：總是假設是新的
        /// </remarks>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void AddTable(IESFormTable t)
        {
            // 內部建立索引
            if (this.FormTables.ContainsKey(t.TableName))
            {
                // Removing first turns a re-added table into a replacement; Dictionary.Add alone
                // would throw ArgumentException on the duplicate name.
                this.FormTables.Remove(t.TableName);
            }
            this.FormTables.Add(t.TableName, t);

            // If table "A" with RttId 5 is added and then table "B" with RttId 5, TableIndex[5]
            // stays "A", while FormTables holds both.
            if (!TableIndex.ContainsKey(t.RttId))
            {
                this.TableIndex.Add(t.RttId, t.TableName);
            }

            foreach (RtFld ff in t.Flds())
            {
                // An rtfId already indexed is removed first, so fields of a re-added table
                // always replace an earlier mapping with the newest table and field pair.
                if (this.RtfIndex.ContainsKey(ff.RtfId))
                {
                    this.RtfIndex.Remove(ff.RtfId);
                }
                this.RtfIndex.Add(ff.RtfId, new string[] { t.TableName, ff.FldName });
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetTableNameByRttId(int rttId)
        {
            // A missing rttId is treated as a programming error, so callers get an exception
            // rather than null.
            if (this.TableIndex.ContainsKey(rttId))
            {
                return this.TableIndex[rttId];
            }
            else
            {
                throw new ESProgException(string.Format("GetTableNameByRttId rttId={0} fail.", rttId));
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void GetTableAndFldNameByRtfId(int rtfId, out string tableName, out string fldName, out int rttId)
        {
            // The out values start as 0 and empty strings, but a miss throws, so callers only ever
            // see values taken from a hit.
            rttId = 0;
            tableName = "";
            fldName = "";
            if (this.RtfIndex.ContainsKey(rtfId))
            {
                string[] indexes = this.RtfIndex[rtfId];
                tableName = indexes[0];
                fldName = indexes[1];
                // The RttId is read from the table object now stored under that name, not from
                // TableIndex. A replaced table therefore reports its own RttId.
                rttId = this.FormTables[tableName].RttId;
            }
            else
            {
                throw new ESProgException(string.Format("GetTableAndFldNameByRtfId rtfId={0} fail.", rtfId));
            }
        }

        /// <summary>
        /// 客戶表單－空白記錄 JSON格式
        /// </summary>
        /// <remarks>
        /// JSON格式為表格編號:表格資元素物件－(資料筆數metadataCount:0)
        /// </remarks>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string JsonStrEmptyRecs()
        {
            Dictionary<string, string> dt = new Dictionary<string, string>();
            Dictionary<string, object> obi = new Dictionary<string, object>();
            string key = "";

            // Keys are RttId strings, so two multi-record tables that share an RttId make dt.Add
            // throw.
            foreach (IESFormTable t in this.FormTables.Values.Where(x => x.MultiRecords))
            {
                key = t.RttId.ToString();
                // With record index -1, each value is the string that Record2JsonString returns.
                // The outer serialization then writes it as an escaped JSON string, not as a
                // nested object.
                dt.Add(key, t.Record2JsonString(-1, ""));
            }

            // 內容
            return JsonConvert.SerializeObject(dt);
        }

        #region 客戶表單JSON輸出
        /// <summary>
        /// 客戶表單－集合資料 JSON格式
        /// </summary>
        /// <remarks>
        /// 案件資料表編號(第一層):{案件資料表(集合)}
        /// </remarks>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string JsonStrDtData()
        {
            // json 
            JsonObj.Clear();
            //只回傳必要的資訊－代表單表型式
            //- 固定表格數
            JsonObj.Add("fixedObjNum", 0);

            // Output key order is "fixedObjNum", then one "casedt" entry per multi-record table,
            // then "ddList".
            _JsonObjAddAllDt();

            _JsonObjAddDropdown();

            // 內容
            return JsonConvert.SerializeObject(this.JsonObj);
        }

        /// <summary>
        /// For each multi-record table, adds an object holding metadataCount, summaryFldIds and a
        /// "metadata" list with one entry per record from 0 to RecordNum-1. It is keyed by "casedt"
        /// plus the RttId, so RttId 12 gives "casedt12".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        void _JsonObjAddAllDt()
        {
            Dictionary<string, object> dtObj;
            List<object> dtRecAry;
            foreach (IESFormTable t in this.FormTables.Values.Where(x => x.MultiRecords))
            {
                dtObj = new Dictionary<string, object>();
                dtObj.Add("metadataCount", t.RecordNum);
                dtObj.Add("summaryFldIds", t.SummaryFldIds);

                // 每筆資料的內容
                dtRecAry = new List<object>();
                for (int i = 0; i < t.RecordNum; i++)
                {
                    dtRecAry.Add(t.Record2JsonObj(i, ""));
                }
                dtObj.Add("metadata", dtRecAry);

                // 案件大表
                JsonObj.Add("casedt" + t.RttId.ToString(), dtObj);
            }
        }

        /// <summary>
        /// 增加下拉選單
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        void _JsonObjAddDropdown()
        {
            // 刪除
            if (this.JsonObj.ContainsKey("ddList"))
            {
                // Removing any existing "ddList" keeps the Add below from throwing when the key is
                // already present.
                this.JsonObj.Remove("ddList");
            }

            // 增加
            this.JsonObj.Add("ddList", this.Dropdowns);
        }
        #endregion        
    }
}
