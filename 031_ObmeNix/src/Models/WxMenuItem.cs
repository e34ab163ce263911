/*
 * Describes one menu entry: name, key, relative URL, parent name and sort order, plus a type kept
 * both as an enum and as text. The constructor sets every field and computes the text through
 * _TypeDesc. Type has no setter, so assigning TypeId later leaves the text form describing the
 * type given at construction.
 */
using System;

namespace ObmeNix.Models
{
    /// <summary>
    /// 微信企业号的菜单项
    /// </summary>
    public class WxMenuItem
    {
        /// <summary>
        /// m_sType is written only in the constructor, which keeps Type fixed to the constructor's
        /// menuType argument.
        /// </summary>
        string m_sType;
        string m_sName;

        /// <summary>
        /// 菜单名称
        /// </summary>
        public string Name
        {
            get { return m_sName; }
            set { m_sName = value; }
        }

        CESEnum_WxMenuType m_eTypeId;

        /// <summary>
        /// 菜单类型
        /// </summary>
        public CESEnum_WxMenuType TypeId
        {
            get { return m_eTypeId; }
            set { m_eTypeId = value; }
        }
        
        /// <summary>
        /// 菜单类型
        /// </summary>
        public string Type
        {
            get { return m_sType; }
        }

        string m_sKey;

        /// <summary>
        /// 菜单编码
        /// </summary>
        public string Key
        {
            get { return m_sKey; }
            set { m_sKey = value; }
        }

        string m_sUrl;

        /// <summary>
        /// 菜单Url
        /// </summary>
        public string Url
        {
            get { return m_sUrl; }
            set { m_sUrl = value; }
        }

        string m_sSuperName;

        /// <summary>
        /// 上级菜单名称
        /// </summary>
        public string SuperName
        {
            get { return m_sSuperName; }
            set { m_sSuperName = value; }
        }

        int m_iOrd;

        /// <summary>
        /// 菜单排序
        /// </summary>
        public int Ord
        {
            get { return m_iOrd; }
            set { m_iOrd = value; }
        }
        
        /// <summary>
        /// 构造
        /// </summary>
        /// <param name="name"></param>
        /// <param name="urlRelative"></param>
        public WxMenuItem(string name, string key, int ord = 0, CESEnum_WxMenuType menuType = CESEnum_WxMenuType.view, string urlRelative = "", string superName = "")
        {
            m_sType = "";

            Name = name;
            TypeId = menuType;
            // Derived once here. For example, the default view type gives Type "view", and click
            // gives "click".
            m_sType = _TypeDesc(menuType);
            Key = key;
            Url = urlRelative;
            Ord = ord;
            SuperName = superName;
        }

        /// <summary>
        /// 把菜单类型转换为描述
        /// </summary>
        /// <param name="type"></param>
        /// <returns></returns>
        private string _TypeDesc(CESEnum_WxMenuType type)
        {
            // Only the click and view cases produce text; any other enum value, including a cast
            // integer outside the enum, gives an empty string rather than an exception.
            string rtn = "";
            switch (type)
            {
                case CESEnum_WxMenuType.click:
                    rtn = "click";
                    break;
                case CESEnum_WxMenuType.view:
                    rtn = "view";
                    break;
                default:
                    rtn = "";
                    break;
            }
            return rtn;
        }
    }
}
