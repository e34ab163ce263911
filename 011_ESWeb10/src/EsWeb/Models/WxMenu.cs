/*
 * Builds a WeChat custom-menu JSON body from a flat list of items, in which a non-empty SuperName
 * ties a child to the top-level item of that name. WxMenu adds three view items in its constructor
 * and accepts more through AddItem. ToJson groups children under their parents, sorts each level
 * by Ord, and prefixes view URLs with AppRoot. WxMenuItem fixes its type text from the enum once,
 * at construction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Text;

namespace EsWeb.Models
{
    public class WxMenuItem
    {
        public string Name { get; set; }
        public CESEnum_WxMenuType TypeId { get; set; }
        private string m_sType = "";
        /// <summary>
        /// Type is computed once in the constructor from menuType and is not recalculated from
        /// TypeId afterwards.
        /// </summary>
        public string Type { get { return this.m_sType; } }
        public string Key { get; set; }
        /// <summary>
        /// Relative path; ToJson prepends AppRoot when writing view items.
        /// </summary>
        public string Url { get; set; }
        public string SuperName { get; set; }   //父菜单名称
        public int Ord { get; set; }   //同级菜单的排序，由小到大排列

        public WxMenuItem(string name, string key, int ord = 0, CESEnum_WxMenuType menuType = CESEnum_WxMenuType.view, string urlRelative = "", string superName = "")
        {
            this.Name = name;
            this.TypeId = menuType;
            this.m_sType = this._TypeDesc(menuType);
            this.Key = key;
            this.Url = urlRelative;
            this.Ord = ord;
            this.SuperName = superName;
        }

        /// <summary>
        /// click and view map to their lowercase names, and any other enum value gives an empty
        /// string.
        /// </summary>
        private string _TypeDesc(CESEnum_WxMenuType type)
        {
            string desc = "";

            switch (type)
            {
                case CESEnum_WxMenuType.click:
                    {
                        desc = "click";
                        break;
                    }
                case CESEnum_WxMenuType.view:
                    {
                        desc = "view";
                        break;
                    }
                default:
                    {
                        desc = "";
                        break;
                    }
            }

            return desc;
        }
    }

    public class WxMenu
    {
        private List<WxMenuItem> m_oList = new List<WxMenuItem>();
        public int AgentId { get; set; }
        public string AppRoot { get; set; }
        public int appId { get; set; }
        public WxMenu(int agentId, string appRoot, int appId)
        {
            this.AgentId = agentId;
            this.AppRoot = appRoot;
            this.appId = appId;
            this._InitDefaultMenu();
        }

        private void _InitDefaultMenu()
        {
            string menuUrl;

            menuUrl = AgentId.ToString() + "?appId=" + this.appId;

            this.AddItem(new WxMenuItem(name: "待办", key: "DK1", ord: 1, menuType: CESEnum_WxMenuType.view, urlRelative: "wxlink/todo/" + menuUrl));
            this.AddItem(new WxMenuItem(name: "已处理", key: "DK3", ord: 2, menuType: CESEnum_WxMenuType.view, urlRelative: "wxlink/done/" + menuUrl));
            this.AddItem(new WxMenuItem(name: "工作台", key: "DK2", ord: 3, menuType: CESEnum_WxMenuType.view, urlRelative: "wxlink/main/" + menuUrl));
        }

        public void AddItem(WxMenuItem item)
        {
            m_oList.Add(item);
        }

        /// <summary>
        /// Keys and values are written as is between quotes. withQuotes=false writes raw values,
        /// and withComma=false is used for the last field of an object.
        /// </summary>
        private void _AddKeyValuePair(StringBuilder sb, string key, string value, bool withQuotes = true, bool withComma = true)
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
                sb.Append(",");
            }

        }

        private void _AddKey(StringBuilder sb, string key)
        {
            sb.Append("\"" + key + "\"");
        }

        private void _ItemToJson(StringBuilder sb, WxMenuItem x)
        {
            sb.Append("{");

            this._AddKeyValuePair(sb, "type", x.Type);
            this._AddKeyValuePair(sb, "name", x.Name);

            // After type and name, only the field that matches the type is written: key for click,
            // or url for view, prefixed with AppRoot.
            switch (x.TypeId)
            {
                case CESEnum_WxMenuType.click:
                    {
                        this._AddKeyValuePair(sb, "key", x.Key, true, false);
                        break;
                    }
                case CESEnum_WxMenuType.view:
                    {
                        this._AddKeyValuePair(sb, "url", this.AppRoot + x.Url, true, false);
                        break;
                    }
            }

            sb.Append("}");
        }

        public string ToJson()
        {
            // Top-level items are those with a null or empty SuperName, sorted by Ord. OrderBy is
            // stable, so items with equal Ord keep their insertion order.
            var items = m_oList
                .Where(x => string.IsNullOrEmpty(x.SuperName))
                .OrderBy(x => x.Ord);

            StringBuilder sb = new StringBuilder();
            IEnumerable<WxMenuItem> subItems = null;

            sb.Append("{");
            this._AddKey(sb, "button");

            sb.Append(":[");
            // first and subfirst make commas appear only between elements, never before the first
            // one.
            bool first = true;
            bool subfirst = true;
            foreach (var item in items)
            {
                if (!first)
                    sb.Append(",");

                // Children are matched to their parent by exact name, so a child whose SuperName
                // names no top-level item is left out of the output.
                subItems = m_oList.Where(x => x.SuperName == item.Name).OrderBy(x => x.Ord);

                // Where is never null; the Count check decides whether the item is written whole
                // or as a name plus a sub_button array, in which case its own type, key and url
                // are left out.
                if (subItems == null || subItems.Count() == 0)
                {
                    //没子菜单的情况
                    this._ItemToJson(sb, item);
                }
                else
                {
                    //有子菜单的情况
                    sb.Append("{");
                    this._AddKeyValuePair(sb, "name", item.Name);   //上级菜单名称

                    this._AddKey(sb, "sub_button");  //子菜单
                    sb.Append(":[");
                    subfirst = true;
                    foreach (var subItem in subItems)
                    {
                        if (!subfirst)
                            sb.Append(",");

                        this._ItemToJson(sb, subItem);

                        if (subfirst)
                            subfirst = false;
                    }
                    sb.Append("]");
                    sb.Append("}");
                }

                if (first)
                    first = false;
            }
            sb.Append("]");

            sb.Append("}");

            return sb.ToString();
        }

        public int Count()
        {
            return m_oList.Count();
        }

        /// <summary>
        /// The index follows insertion order, not Ord order, and an index out of range throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public WxMenuItem Item(int index)
        {
            WxMenuItem ret = this.m_oList[index];

            return ret;
        }
    }
}
