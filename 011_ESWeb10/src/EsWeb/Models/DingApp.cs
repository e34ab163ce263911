/*
 * Wraps a DingApp_ record and a DingAppRepository behind properties, so callers can read and edit
 * the record's fields and load, save or delete it with GetOne, Save and Delete. Most properties
 * pass straight through to the wrapped record, while JumpWiId and Url live only on the wrapper.
 * The repository's error details are exposed through err.
 */
using System.Web;
using ESBasic.ObjectManagement;
using ESBasic;
namespace EsWeb.Models
{
    public class DingApp
    {
        /// <summary>
        /// Starts as an empty record and is replaced by the constructor argument or by GetOne; Save
        /// and Delete act on whichever record is held at the time.
        /// </summary>
        DingApp_ m_oObject = new DingApp_();
        DingAppRepository m_oRepository = new DingAppRepository();
        /// <summary>
        /// Kept on the wrapper rather than the record, so it is not part of what Save passes to the
        /// repository.
        /// </summary>
        string m_JumpWiId = "";

        public DingApp()
        {

        }

        /// <summary>
        /// Builds the repository from the given connection state, and when x is given, it becomes
        /// the wrapped record in place of the empty default.
        /// </summary>
        public DingApp(CESTypeConnState st, DingApp_ x = null)
        {
            m_oRepository = new DingAppRepository(st);
            if (x != null) m_oObject = x;
        }

        /// <summary>
        /// Passes through the repository's ErrInfo, so it reflects this wrapper's repository rather
        /// than any field of the record.
        /// </summary>
        public CESError err
        {
            get { return this.m_oRepository.ErrInfo; }
        }

        public int Id
        {
            get
            {
                return this.m_oObject.Id;
            }
        }

        public int AppId
        {
            get
            {
                return this.m_oObject.AppId;
            }
            set
            {
                this.m_oObject.AppId = value;
            }
        }

        public string JumpWiId
        {
            get
            {
                return this.m_JumpWiId;
            }
            set
            {
                this.m_JumpWiId = value;
            }
        }

        public string Db
        {
            get
            {
                return this.m_oObject.Db;
            }
            set
            {
                this.m_oObject.Db = value;
            }
        }

        public string CorpId
        {
            get
            {
                return this.m_oObject.CorpId;
            }
            set
            {
                this.m_oObject.CorpId = value;
            }
        }

        public long AgentId
        {
            get
            {
                return this.m_oObject.AgentId;
            }
            set
            {
                this.m_oObject.AgentId = value;
            }
        }

        public string DingAppName
        {
            get
            {
                return this.m_oObject.DingAppName;
            }
            set
            {
                this.m_oObject.DingAppName = value;
            }
        }

        public string Secret
        {
            get
            {
                return this.m_oObject.Secret;
            }
            set
            {
                this.m_oObject.Secret = value;
            }
        }

        public string AppKey
        {
            get
            {
                return this.m_oObject.AppKey;
            }
            set
            {
                this.m_oObject.AppKey = value;
            }
        }

        public string Token
        {
            get
            {
                return this.m_oObject.Token;
            }
            set
            {
                this.m_oObject.Token = value;
            }
        }

        public string EncodingAESKey
        {
            get
            {
                return this.m_oObject.EncodingAESKey;
            }
            set
            {
                this.m_oObject.EncodingAESKey = value;
            }
        }

        /// <summary>
        /// The record stores this flag as an int. Setting it writes 1 for true and 0 for false,
        /// while reading treats only 1 as true, so any other stored value, such as 2, reads as
        /// false.
        /// </summary>
        public bool CustomMenu
        {
            get
            {
                return this.m_oObject.CustomMenu == 1;
            }
            set
            {
                this.m_oObject.CustomMenu = value ? 1 : 0;
            }
        }

        /// <summary>
        /// An auto-property kept only on the wrapper; like JumpWiId, it is not part of the record
        /// passed to Save.
        /// </summary>
        public string Url
        {
            get;
            set;
        }

        public bool Existing
        {
            get
            {
                return this.m_oObject.Existing;
            }
        }

        public int Id0
        {
            get
            {
                return this.m_oObject.Id0;
            }
        }

        /// <summary>
        /// Replaces the wrapped record with what the repository returns for id, and returns false
        /// when that result is null.
        /// </summary>
        public bool GetOne(int id)
        {
            m_oObject = m_oRepository.GetOne(id);
            if (m_oObject == null) return false;
            return true;
        }

        /// <summary>
        /// Passes the current record to the repository and returns the repository's success flag;
        /// Delete below works the same way.
        /// </summary>
        public bool Save()
        {
            return this.m_oRepository.Save2DB(m_oObject);
        }

        public bool Delete()
        {
            return this.m_oRepository.Delete(m_oObject);
        }
    }
}
