/*
 * Wraps one FsApp_ record and forwards most properties to it, while an FsAppRepository loads,
 * saves and deletes that record. The connection-state constructor builds a connected repository
 * and can adopt an already loaded record, as FsApps does.
 */
using System.Web;

namespace EsWeb.Models
{
    public class FsApp
    {
        public CESError err { get { return m_oRepository.ErrInfo; } }
        private FsApp_ m_oObject = new FsApp_();
        private FsAppRepository m_oRepository = new FsAppRepository();
        public int Id { get { return m_oObject.Id; } }
        public int AppId { get { return m_oObject.AppId; } set { m_oObject.AppId = value; } }
        public string Db { get { return m_oObject.Db; } set { m_oObject.Db = value; } }
        public string FsAppId { get { return m_oObject.FsAppId; } set { m_oObject.FsAppId = value; } }
        public string FsAppName { get { return m_oObject.FsAppName; } set { m_oObject.FsAppName = value; } }
        public string FsAppSecret { get { return m_oObject.FsAppSecret; } set { m_oObject.FsAppSecret = value; } }
        /// <summary>
        /// Url is kept on the wrapper only, so it is not part of the record that Save or Delete
        /// pass on.
        /// </summary>
        public string Url { get; set; }
        public bool Existing { get { return m_oObject.Existing; } }
        public int Id0 { get { return m_oObject.Id0; } }

        public FsApp() { }
        public FsApp(CESTypeConnState st, FsApp_ x = null)
        {
            m_oRepository = new FsAppRepository(st);
            if (x != null) m_oObject = x;
        }

        public bool GetOne(int id)
        {
            // When the repository returns null, the wrapped record becomes null, so the forwarding
            // properties can't be read until another record is loaded.
            m_oObject = m_oRepository.GetOne(id);
            if (m_oObject == null) return false;
            return true;
        }

        public bool Save()
        {
            return m_oRepository.Save2DB(m_oObject);
        }

        public bool Delete()
        {
            return m_oRepository.Delete(m_oObject);
        }
    }
}
