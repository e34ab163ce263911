/*
 * Turns one page of list data from a DataListToMb into a JSON string for the client. The string
 * holds paging figures, one row object per item, optional images and field ids. When the data
 * carries tree nodes it also holds tree JSON built by MbTree. Any exception sets success to -1 and
 * adds the message, so a string comes back either way.
 */
using ESWeb10;
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Web;

namespace ObmeNix.Models
{
    public class MbPopList : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        BOTable m_oDt;
        int m_iTotalCount;                      // 参选记录总数
        int m_iPageCount;                       // 总页数
        int m_iPageSize;                        // 每页显示记录条数
        int m_iPageNo;                          // 当前页码
        public MbTree tree;
        int mia_;
        public int Mia { get => mia_; set => mia_ = value; }

        public MbPopList()
        {
            m_oDt = new BOTable();
            // Page size starts at 20 rows; GetListData reads its paging figures from the
            // DataListToMb instead.
            m_iPageSize = 20;
        }

        public string GetListData(DataListToMb data, Dictionary<string, string> imgs = null)
        {
            Dictionary<string, object> jsonMap = new Dictionary<string, object>();

            // Added before the try so the catch can overwrite it with -1; keys added before a
            // failure stay in the output.
            jsonMap.Add("success", 0);
            try
            {
                // "total" carries the page count from totalPage, not a record count.
                jsonMap.Add("total", data.totalPage);
                jsonMap.Add("pagenumber", data.page);
                jsonMap.Add("pagesize", data.rowCount);

                ArrayList ja = new ArrayList();
                Dictionary<string, object> jao;

                foreach (DataListToMb.DataItemOfList item in data.items)
                {
                    jao = new Dictionary<string, object>();
                    jao.Add("RID3382336012", item.index);

                    Dictionary<string, object> vals = new Dictionary<string, object>();
                    int FId;
                    int FIndex;
                    string key = "";
                    // Each fill entry maps a field id to a position in item.v, keyed FId or
                    // "FId,RFT" when RFT exists: FId 12 with RFT 3 and FIndex 0 gives key "12,3"
                    // with item.v[0]. A repeated key makes Add throw, and the whole result fails.
                    foreach (Hashtable fillinfo in data.fillInfo)
                    {
                        FId = (int)fillinfo["FId"];
                        FIndex = (int)fillinfo["FIndex"];
                        key = FId.ToString();
                        if (fillinfo.ContainsKey("RFT"))
                        {
                            key += "," + fillinfo["RFT"];
                        }
                        vals.Add(key, item.v[FIndex].ToString());
                    }

                    jao.Add("val", vals);
                    // The raw value array goes out beside the keyed "val" map.
                    jao.Add("vals", item.v);

                    ja.Add(jao);
                }

                jsonMap.Add("rows", ja);

                if (imgs != null)
                {
                    jsonMap.Add("imgs", imgs);
                }
                jsonMap.Add("fids", data.fIds);

                // GetTreeData returns a JSON string, so treedata sits in the output as a string
                // value; treeNodes and its nodes must be non-null here.
                if (data.treeNodes.nodes.Count > 0)
                {
                    MbTree t = new MbTree();
                    jsonMap.Add("treedata", t.GetTreeData(data.treeNodes));
                }
            }
            catch (Exception e)
            {
                jsonMap["success"] = -1;
                jsonMap.Add("msg", e.Message);
            }
            return JsonConvert.SerializeObject(jsonMap);
        }
    }
}
