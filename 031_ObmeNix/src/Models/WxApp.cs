/*
 * Wraps one WxApp_ record together with a WxAppRepository so the record can be edited through
 * properties and then loaded, saved or deleted. Most properties read and write straight through to
 * the held record. Url is kept only on this object, and CustomMenu turns the record's integer into
 * a bool. The repository picked by the constructor or by ResetDb serves every later GetOne, Save
 * and Delete call, and LastError reports the error state of that same repository.
 */
#region

using System.ComponentModel.DataAnnotations;

#endregion

namespace ObmeNix.Models
{
    /// <summary>
    ///     WxApp 企业号应用。
    /// </summary>
    public class WxApp
    {
        /// <summary>
        /// Url is held here and not in m_oObject, so Save and Delete, which hand only m_oObject to
        /// the repository, never carry it.
        /// </summary>
        private string m_strUrl;
        private WxApp_ m_oObject;
        private WxAppRepository m_oRepository;

        /// <summary>
        ///     WxApp类的默认构造函数。
        /// </summary>
        public WxApp()
        {
            // The repository here is built without a connection state; ResetDb can bind one later
            // without losing the record.
            m_oObject = new WxApp_();
            m_oRepository = new WxAppRepository();
        }

        /// <summary>
        ///     WxApp类的带参数构造函数。如果没有指定数据内容，那么默认处于“新建对象”状态，因此需要调用 Save() 函数。
        /// </summary>
        /// <param name="st">连接对象。</param>
        /// <param name="x">对象内容。</param>
        public WxApp(CESTypeConnState st, WxApp_ x = null)
        {
            m_oObject = new WxApp_();
            m_oRepository = new WxAppRepository();

            // This repository, bound to st, is the one that GetOne, Save, Delete and LastError use
            // from now on.
            m_oRepository = new WxAppRepository(st);

            // When x is null the empty record from above is kept, so the object starts as a new
            // entry that Save must store.
            if (x != null)
            {
                m_oObject = x;
            }
        }

        /// <summary>
        ///     获取错误信息
        /// </summary>
        public CESError LastError
        {
            get { return m_oRepository.ErrInfo; }
        }

        /// <summary>
        ///     Id
        /// </summary>
        public int Id
        {
            get { return m_oObject.Id; }
        }

        /// <summary>
        ///     企业ID
        /// </summary>
        public int AppId
        {
            get { return m_oObject.AppId; }
            set { m_oObject.AppId = value; }
        }

        /// <summary>
        ///     数据库
        /// </summary>
        public string Db
        {
            get { return m_oObject.Db; }
            set { m_oObject.Db = value; }
        }

        /// <summary>
        ///     企业号Id
        /// </summary>
        [Required(ErrorMessage = "请输入企业号ID")]
        public string CorpId
        {
            get { return m_oObject.CorpId; }
            set { m_oObject.CorpId = value; }
        }

        /// <summary>
        ///     应用Id
        /// </summary>
        [Required(ErrorMessage = "请输入应用Id")]
        public int AgentId
        {
            get { return m_oObject.AgentId; }
            set { m_oObject.AgentId = value; }
        }

        /// <summary>
        ///     应用名称
        /// </summary>
        [Required(ErrorMessage = "请输入应用名称")]
        public string WxAppName
        {
            get { return m_oObject.WxAppName; }
            set { m_oObject.WxAppName = value; }
        }

        /// <summary>
        ///     Secret（标准应用）
        /// </summary>
        [Required(ErrorMessage = "请输入 Secret")]
        public string Secret
        {
            get { return m_oObject.Secret; }
            set { m_oObject.Secret = value; }
        }

        /// <summary>
        ///     管理通讯录Secret(管理应用)
        /// </summary>
        [Required(ErrorMessage = "请输入管理通讯录Secret")]
        public string AdminSecret
        {
            get { return m_oObject.AdminSecret; }
            set { m_oObject.AdminSecret = value; }
        }

        /// <summary>
        ///     Token
        /// </summary>
        [Required]
        public string Token
        {
            get { return m_oObject.Token; }
            set { m_oObject.Token = value; }
        }

        /// <summary>
        ///     EncodingAESKey
        /// </summary>
        [Required]
        public string EncodingAESKey
        {
            get { return m_oObject.EncodingAESKey; }
            set { m_oObject.EncodingAESKey = value; }
        }

        /// <summary>
        ///     是否自定义菜单
        /// </summary>
        public bool CustomMenu
        {
            // Only a stored value of exactly 1 reads as true, so 0 gives false and so does 2. The
            // setter only ever writes 1 or 0.
            get { return m_oObject.CustomMenu == 1; }
            set { m_oObject.CustomMenu = value ? 1 : 0; }
        }

        /// <summary>
        ///     应用类型
        /// </summary>
        public int AppType
        {
            get { return m_oObject.AppType; }
            set { m_oObject.AppType = value; }
        }

        public string Url
        {
            get { return m_strUrl; }
            set { m_strUrl = value; }
        }

        /// <summary>
        ///     应用是否已经在企业微信平台创建
        /// </summary>
        public bool Existing
        {
            // Existing is read-only here and comes from whatever the record was loaded or
            // constructed with.
            get { return m_oObject.Existing; }
        }

        public int ExtraId
        {
            // ExtraId gives read-only access to the record's Id0 field.
            get { return m_oObject.Id0; }
        }

        /// <summary>
        ///     重设数据库连接。
        /// </summary>
        /// <param name="st">连接对象。</param>
        public void ResetDb(CESTypeConnState st)
        {
            // Only the repository is swapped; the held record and Url are kept, so the same data
            // can be saved through another connection.
            m_oRepository = new WxAppRepository(st);
        }

        /// <summary>
        ///     根据Id装载内容
        /// </summary>
        /// <param name="id">对象Id。</param>
        /// <returns>返回操作结果。</returns>
        public bool GetOne(int id)
        {
            // The held record is replaced by the result even on failure, so after a false return
            // it is null and property reads will throw until a load succeeds.
            m_oObject = m_oRepository.GetOne(id);
            if (m_oObject == null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        ///     保存对象。如果ID为0则增加，Id不为0则修改
        /// </summary>
        /// <returns>返回操作结果。</returns>
        public bool Save()
        {
            // The repository decides between insert and update from the record's Id, so a record
            // loaded by GetOne is updated and a new one is added.
            return m_oRepository.Save2DB(m_oObject);
        }

        /// <summary>
        ///     删除对象。
        /// </summary>
        /// <returns>返回操作结果。</returns>
        public bool Delete()
        {
            return m_oRepository.Delete(m_oObject);
        }
    }
}
