/*
 * Builds a menu from a flat list of items and writes it out as a JSON object with a "button"
 * array. The constructor seeds three view items whose relative URLs carry the agent id, and
 * callers may add more with AddItem before calling ToJson. ToJson orders the top-level entries
 * (empty SuperName) by Ord. It nests each item whose SuperName equals a top-level item's Name
 * under that entry's "sub_button" array.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;

namespace ObmeNix.Models
{
    public class WxMenu
    {
        private List<WxMenuItem> m_oList;
        public int AgentId { set; get; }
        public string AppRoot { set; get; }

        public WxMenu(int agentId, string appRoot)
        {
            m_oList = new List<WxMenuItem>();
            AgentId = agentId;
            AppRoot = appRoot;
            _InitDefaultMenu();
        }

        /// <summary>
        /// 建立一個預設的選單
        /// </summary>
        private void _InitDefaultMenu()
        {
            // URLs stay relative here; _ItemToJson prefixes AppRoot when writing, so AppRoot
            // "/app/" and agent 5 give "/app/wx/MyHome?agentId=5".
            AddItem(new WxMenuItem("CloudHRM", "CloudHRM", 1, CESEnum_WxMenuType.view, "wx/MyHome?agentId=" + AgentId.ToString(), ""));
            AddItem(new WxMenuItem("差旅訊息", "TripInfo", 2, CESEnum_WxMenuType.view, "qc/QueryQcApply?agentId=" + AgentId.ToString(), ""));
            AddItem(new WxMenuItem("簽核記錄", "SignRecord", 3, CESEnum_WxMenuType.view, "qc/QueryForSign?agentId=" + AgentId.ToString(), ""));
        }

        public void AddItem(WxMenuItem item)
        {
            m_oList.Add(item);
        }

        /// <summary>
        /// Writes "key":"value", optionally unquoted, then ", " unless withComma is false, which
        /// callers use for an object's last pair to avoid a trailing comma.
        /// </summary>
        private void _AddKeyValuePair(System.Text.StringBuilder sb, string key, string value, bool withQuotes = true, bool withComma = true)
        {
            sb.Append("\"" + key + "\"");
            sb.Append(":");

            if (withQuotes)
            {
                sb.Append("\"" + value + "\"");
            }
            else
            {
                sb.Append(value);
            }

            if (withComma)
            {
                sb.Append(", ");
            }
        }

        private void _AddKey(System.Text.StringBuilder sb, string key)
        {
            sb.Append("\"" + key + "\"");
            sb.Append(":");
        }

        private void _ItemToJson(System.Text.StringBuilder sb, WxMenuItem x)
        {
            sb.Append("{");
            _AddKeyValuePair(sb, "type", x.Type);
            _AddKeyValuePair(sb, "name", x.Name);

            // A click item writes its key and a view item writes its URL, each as the closing pair
            // without a comma.
            switch (x.TypeId)
            {
                case CESEnum_WxMenuType.click:
                    _AddKeyValuePair(sb, "key", x.Key, true, false);
                    break;
                case CESEnum_WxMenuType.view:
                    _AddKeyValuePair(sb, "url", AppRoot + x.Url, true, false);
                    break;
            }

            sb.Append("}");
        }

        public string ToJson()
        {
            // Items with null or empty SuperName form the top level, sorted by Ord ascending.
            var firstLayer = (from x in m_oList where string.IsNullOrEmpty(x.SuperName) orderby x.Ord select x);

            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            IEnumerable<WxMenuItem> secondLayer = null;

            sb.Append("{");
            _AddKey(sb, "button");
            sb.Append("[");

            // These flags put ", " before every element except the first in each array.
            bool isFirst = true;
            bool isFirstInner;

            foreach (var item in firstLayer)
            {
                if (!isFirst)
                {
                    sb.Append(", ");
                }

                // The query is lazy and runs twice, once for Count and once in the loop. Children
                // attach by Name, so an item whose SuperName matches no top-level Name is never
                // written.
                secondLayer = from x in m_oList where x.SuperName == item.Name orderby x.Ord select x;

                if (secondLayer == null || secondLayer.Count() == 0)
                {
                    _ItemToJson(sb, item);
                }
                else
                {
                    // 內層功能選單
                    sb.Append("{");
                    _AddKeyValuePair(sb, "name", item.Name);
                    _AddKey(sb, "sub_button");
                    sb.Append("[");

                    isFirstInner = true;    // SubMenu
                    foreach (var itemInner in secondLayer)
                    {
                        if (!isFirstInner)
                        {
                            sb.Append(", ");
                        }

                        _ItemToJson(sb, itemInner);

                        if (isFirstInner)
                        {
                            isFirstInner = false;
                        }
                    }

                    sb.Append("]");
                    sb.Append("}");
                }

                if (isFirst)
                {
                    isFirst = false;
                }
            }

            sb.Append("]");
            sb.Append("}");
            return sb.ToString();
        }

        public int Count()
        {
            return m_oList.Count();
        }

        public WxMenuItem Item(int index)
        {
            // Throws ArgumentOutOfRangeException when index is outside 0 to Count() - 1.
            return m_oList[index];
        }
    }
}
