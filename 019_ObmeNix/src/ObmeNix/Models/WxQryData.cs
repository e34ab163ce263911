/*
 * Holds the state of one paged query as plain get/set properties: database and query identity,
 * search text, record, item and page counts, current page and page size, and the result DataTable.
 * Nothing here computes one value from another, so callers must keep counts, page number and data
 * consistent themselves.
 */
using System.Web;
using System.Data;

namespace ObmeNix.Models
{
    public class WxQryData
    {
        /// <summary>
        /// Unset strings and the DataTable default to null and the integers default to zero, so an
        /// empty instance reports page 0 of size 0.
        /// </summary>
        private string m_db;
        /// <summary>
        /// 数据库名称
        /// </summary>
        public string Db
        {
            get { return m_db; }
            set { m_db = value; }
        }

        private string m_name;
        /// <summary>
        /// 查询名称
        /// </summary>
        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }

        private int m_qryid;
        /// <summary>
        /// 查询ID
        /// </summary>
        public int QryId
        {
            get { return m_qryid; }
            set { m_qryid = value; }
        }

        private int m_totalcount;
        /// <summary>
        /// 记录总数
        /// </summary>
        public int TotalCount
        {
            get { return m_totalcount; }
            set { m_totalcount = value; }
        }

        private int m_itemcount;
        /// <summary>
        /// 记录条数
        /// </summary>
        public int ItemCount
        {
            get { return m_itemcount; }
            set { m_itemcount = value; }
        }

        /// <summary>
        /// Not derived from TotalCount and PageSize; it holds whatever the caller assigns.
        /// </summary>
        private int m_pagecount;
        /// <summary>
        /// 页数
        /// </summary>
        public int PageCount
        {
            get { return m_pagecount; }
            set { m_pagecount = value; }
        }

        private int m_pageno;
        /// <summary>
        /// 当前页码
        /// </summary>
        public int PageNo
        {
            get { return m_pageno; }
            set { m_pageno = value; }
        }

        private int m_pagesize;
        /// <summary>
        /// 页码大小
        /// </summary>
        public int PageSize
        {
            get { return m_pagesize; }
            set { m_pagesize = value; }
        }

        private string m_search;
        /// <summary>
        /// 搜索条件
        /// </summary>
        public string Search
        {
            get { return m_search; }
            set { m_search = value; }
        }

        /// <summary>
        /// Stores the reference given; changes made to the table elsewhere show up through Dt.
        /// </summary>
        private DataTable m_dt;
        /// <summary>
        /// 查询数据集
        /// </summary>
        public DataTable Dt
        {
            get { return m_dt; }
            set { m_dt = value; }
        }
    }
}
