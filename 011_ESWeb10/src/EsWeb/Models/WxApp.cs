/*
 * Exposes a WxApp_ entity's settings as properties and persists it through a WxAppRepository.
 * Getters and setters read and write the entity held in m_oObject. GetOne, Save and Delete pass
 * that entity to the repository, whose ErrInfo is surfaced as err after any of them. The
 * repository is bound to a connection state by the parameterised constructor or by ResetDb.
 */
using ESBasic;
using CLDBCommon;
using Fleck;

namespace EsWeb.Models
{
    public class WxApp
    {
        #region 实体属性

        /// <summary>
        /// Entity behind every property. GetOne replaces it and leaves it null when the lookup
        /// finds nothing, so property access then throws until another GetOne succeeds.
        /// </summary>
        WxApp_ m_oObject = new WxApp_();

        #endregion

        WxAppRepository m_oRepository = new WxAppRepository();

        #region 属性

        public CESError err
        {
            get { return this.m_oRepository.ErrInfo; }
        }

        public int Id
        {
            get { return this.m_oObject.Id; }
        }

        public int AppId
        {
            get { return this.m_oObject.AppId; }
            set { this.m_oObject.AppId = value; }
        }

        public string Db
        {
            get { return this.m_oObject.Db; }
            set { this.m_oObject.Db = value; }
        }

        public string CorpId
        {
            get { return this.m_oObject.CorpId; }
            set { this.m_oObject.CorpId = value; }
        }

        public int AgentId
        {
            get { return this.m_oObject.AgentId; }
            set { this.m_oObject.AgentId = value; }
        }

        public string WxAppName
        {
            get { return this.m_oObject.WxAppName; }
            set { this.m_oObject.WxAppName = value; }
        }

        public string Secret
        {
            get { return this.m_oObject.Secret; }
            set { this.m_oObject.Secret = value; }
        }

        public string AdminSecret
        {
            get { return this.m_oObject.AdminSecret; }
            set { this.m_oObject.AdminSecret = value; }
        }

        public string Token
        {
            get { return this.m_oObject.Token; }
            set { this.m_oObject.Token = value; }
        }

        public string EncodingAESKey
        {
            get { return this.m_oObject.EncodingAESKey; }
            set { this.m_oObject.EncodingAESKey = value; }
        }

        public bool CustomMenu
        {
            // Stored as an int: only 1 reads as true, and setting writes 1 or 0.
            get { return this.m_oObject.CustomMenu == 1; }
            set { this.m_oObject.CustomMenu = value == true ? 1 : 0; }
        }

        public int AppType
        {
            get { return this.m_oObject.AppType; }
            set { this.m_oObject.AppType = value; }
        }

       /// <summary>
       /// Kept on this wrapper, not in the entity, so Save does not persist it.
       /// </summary>
       public string Url { get; set; }

        public bool Existing
        {
            get { return this.m_oObject.Existing; }
        }

        public int Id0
        {
            get { return this.m_oObject.Id0; }
        }
        #endregion

        #region 构造函数

        public WxApp()
        {
        }

        /// <param name="st"></param>
        public WxApp(CESTypeConnState st, WxApp_ x = null)
        {
            // A supplied entity is adopted as it is; without one, the default empty entity is
            // kept.
            this.m_oRepository = new WxAppRepository(st);
            if (x != null)
            {
                this.m_oObject = x;
            }

        }

        #endregion

        /// <summary>
        ///  重置数据库连接
        /// </summary>
        /// <param name="st"></param>
        public void ResetDb(CESTypeConnState st)
        {
            // Only the repository changes; the loaded entity stays, so a later Save writes it
            // through the new connection.
            this.m_oRepository = new WxAppRepository(st);
        }

        /// <param name="id"></param>
        /// <returns></returns>
        public bool GetOne(int id)
        {
            this.m_oObject = this.m_oRepository.GetOne(id);
            if (this.m_oObject == null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// 保存
        /// </summary>
        /// <returns></returns>
        public bool Save()
        {
            return this.m_oRepository.Save2DB(this.m_oObject);
        }

        /// <summary>
        /// 删除
        /// </summary>
        /// <returns></returns>
        public bool Delete()
        {
            return this.m_oRepository.Delete(this.m_oObject);
        }
           }
}
