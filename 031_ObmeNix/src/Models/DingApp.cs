/*
 * Wraps a DingApp_ record in a model whose properties read and write the record's fields directly.
 * The model also keeps a DingAppRepository that loads, saves and deletes that record and reports
 * errors through err. DingApps is a dictionary of these models keyed by AgentId. Its GetAll fills
 * the dictionary from the repository's list, wrapping each fetched record together with the stored
 * connection state. Call Connect, directly or through the constructor that takes a state, before
 * GetAll if the repository and the created models should use that state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.ComponentModel.DataAnnotations;

namespace ObmeNix.Models
{
    public class DingApp
    {
        /// <summary>
        /// The record every forwarding property reads and writes; the constructor's x argument and
        /// GetOne replace it.
        /// </summary>
        DingApp_ m_oObject = null;
        DingAppRepository m_oRepository = null;     //定义仓库对象

        public DingApp() {
            m_oObject = new DingApp_();

            m_oRepository = new DingAppRepository();
        }

        public DingApp(CESTypeConnState st,DingApp_ x=null)
        {
            m_oObject = new DingApp_();

            m_oRepository = new DingAppRepository();
            // The repository built on the line above is replaced here, so only the one built from
            // st is kept and used by err, GetOne, Save and Delete.
            m_oRepository = new DingAppRepository(st);      //添加了仓库类

            // With x given, the blank record created above is dropped and the model wraps x
            // instead.
            if (x != null)
            {   //传值构建时
                m_oObject = x;
            }
        }
        /// <summary>
        /// Errors come from the repository, not the record, so this reflects the repository's last
        /// reported state.
        /// </summary>
        public CESError err
        {
            get
            {
                return m_oRepository.ErrInfo;
            }
        }
        public int Id
        {
            get
            {
                return m_oObject.Id;
            }
        }
        public int AppId
        {
            get
            {
                return m_oObject.AppId;
            }
            set
            {
                m_oObject.AppId = value;
            }
        }
        public string Db
        {
            get
            {
                return m_oObject.Db;
            }
            set
            {
                m_oObject.Db = value;
            }
        }
        [Required(ErrorMessage="请输入企业号ID")]
        public string CorpId
        {
            get
            {
                return m_oObject.CorpId;
            }
            set
            {
                m_oObject.CorpId = value;
            }

        }
        [Required(ErrorMessage = "请输入应用Id")]
        public int AgentId
        {
            get
            {
                // The record's AgentId is cast to int on read.
                return (int)m_oObject.AgentId;
            }
            set
            {
                m_oObject.AgentId = value;
            }

        }
        [Required(ErrorMessage = "请输入应用名称")]
        public string DingAppName
        {
            get
            {
                return m_oObject.DingAppName;
            }
            set
            {
                m_oObject.DingAppName = value;
            }

        }
        [Required(ErrorMessage = "请输入 Secret")]
        public string Secret
        {
            get
            {
                return m_oObject.Secret;
            }
            set
            {
                m_oObject.Secret = value;
            }

        }
        public string AppKey
        {
            get
            {
                return m_oObject.AppKey;
            }
            set
            {
                m_oObject.AppKey = value;
            }
        }
        [Required]
        public string Token
        {
            get
            {
                return m_oObject.Token;
            }
            set
            {
                m_oObject.Token = value;
            }

        }
     
        [Required]
        public string EncodingAESKey
        {
            get
            {
                return m_oObject.EncodingAESKey;
            }
            set
            {
                m_oObject.EncodingAESKey = value;
            }

        }
        public bool CustomMenu
        {
            get
            {
                // The record stores the flag as an integer: only exactly 1 reads as true, so a
                // stored 2 reads false; the setter writes only 1 or 0.
                return m_oObject.CustomMenu == 1 ? true : false;
            }
            set
            {
                m_oObject.CustomMenu = value ? 1 : 0;
            }

        }

        /// <summary>
        /// Url lives on the model only: it is not in the record passed to Save, and GetOne leaves
        /// it untouched.
        /// </summary>
        private string m_sUrl = null;

        public string Url
        {
            get
            {
                return m_sUrl;
            }
            set
            {
                m_sUrl = value;
            }

        }
        public bool Existing {
            get {
                return m_oObject.Existing;
            }
        }

        public int Id0 {
            get {
                return m_oObject.Id0;
            }
        }

        /// <summary>
        /// 取得一个对象
        /// </summary>
        /// <param name="id">互联钉钉表id</param>
        /// <returns></returns>
        public bool GetOne(int id)
        {
            // The fetched record replaces the current one even when it is null; the return value
            // says whether one was found.
            m_oObject = m_oRepository.GetOne(id);
            if (m_oObject == null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// 保存到数据库
        /// </summary>
        /// <returns></returns>
        public bool Save()
        {
            // The repository receives the wrapped record with every property change made since
            // construction or GetOne; err holds details when this returns false.
            return m_oRepository.Save2DB(m_oObject);
        }
        /// <summary>
        /// 删除
        /// </summary>
        /// <returns></returns>
        public bool Delete() {
            // Deletes whatever record the model currently wraps, as loaded by GetOne or passed to
            // the constructor.
            return m_oRepository.Delete(m_oObject);
        }
    }

    public class DingApps : Dictionary<int, DingApp>, IEnumerable<DingApp>
    {

        /// <summary>
        /// Handed to every DingApp that GetAll creates; it stays default until Connect runs.
        /// </summary>
        CESTypeConnState m_oConnState = default(CESTypeConnState);

        DingAppRepository m_oRepository = null;

        public CESError err {
            get {
                return m_oRepository.ErrInfo;
            }
        }

        public DingApps()
        {
            m_oRepository = new DingAppRepository();
        }

        public DingApps(CESTypeConnState st)
        {
            m_oRepository = new DingAppRepository();

            // Connect replaces the repository built on the line above with one built from st.
            Connect(st);
        }

        public void Connect(CESTypeConnState st)
        {
            m_oConnState = st;
            m_oRepository = new DingAppRepository(st);
        }

        /// <summary>
        /// 取得所有项
        /// </summary>
        public void GetAll(int appId =0)
        {
            // Clearing first means entries never accumulate across calls. An appId of 0 takes
            // every record; any other value uses the repository overload that takes appId.
            Clear();
            List<DingApp_> list = null;
            if (appId == 0)
            {
                list = m_oRepository.GetAll();
            }
            else {

                list = m_oRepository.GetAll(appId);
            }
            
            for (int i = 0; i < list.Count; i++)
            {
                // Entries are keyed by AgentId, so two records with the same AgentId make
                // Dictionary.Add throw ArgumentException.
                Add((int)list[i].AgentId, new DingApp(m_oConnState, list[i]));//保存子对象到集合中
            }
        }

        /// <summary>
        /// 取得第一项
        /// </summary>
        /// <returns></returns>
        public DingApp FirstItem()
        {
            // The first value in dictionary enumeration order; Enumerable.First throws
            // InvalidOperationException when the collection is empty.
            return this.Values.First();
        }

        /// <summary>
        /// Declared with new to hide Dictionary's enumerator, so foreach over a DingApps variable
        /// yields DingApp values rather than key/value pairs.
        /// </summary>
        public new IEnumerator<DingApp> GetEnumerator()
        {
            foreach (DingApp info in this.Values)
            {
                yield return info;
            }
        }

        /// <summary>
        /// Compares Db case-insensitively through ToLower: for example, db "Sales" matches an app
        /// whose Db is "sales". Returns the first match's AgentId, or -1 when nothing matches or
        /// the collection is empty.
        /// </summary>
        public int GetAgentId(string db) 
        {
            int nAgentId = -1;
            foreach (DingApp app in this.Values)
            {
                if (app.Db.ToLower() == db.ToLower())
                {
                    nAgentId = app.AgentId;
                    break;
                }
            }
            return nAgentId;
        }

    }


}
