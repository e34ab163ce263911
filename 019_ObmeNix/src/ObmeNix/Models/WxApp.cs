/*
 * Model for one app configuration record, used for form binding and for persistence. Every
 * property except Url reads or writes the wrapped WxApp_ object, and GetOne, Save and Delete pass
 * that object through a WxAppRepository. The Required attributes drive MVC model validation,
 * showing their messages when a field is left empty. Repository errors surface through err. A
 * typical flow is to construct with a connection state, set properties or call GetOne, then call
 * Save or Delete and inspect err.
 */
using System.ComponentModel.DataAnnotations;
using BriroDor;
using ESBasic;

namespace ObmeNix.Models
{
    public class WxApp
    {
        /// <summary>
        /// The record that all properties delegate to; GetOne replaces it wholesale, and the
        /// constructor's x argument can supply it.
        /// </summary>
        private WxApp_ m_oObject;
        /// <summary>
        /// Which database the record is loaded from and saved to follows the connection state given
        /// to this repository; ResetDb swaps it.
        /// </summary>
        private WxAppRepository m_oRepository;
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public WxApp()
        {
            // A parameterless constructor lets MVC model binding create instances; it starts with
            // an empty record and a repository built without a connection state.
            m_oObject = new WxApp_();
            m_oRepository = new WxAppRepository();
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public WxApp(CESTypeConnState st, WxApp_ x = null)
        {
            m_oObject = new WxApp_();
            m_oRepository = new WxAppRepository();
            m_oRepository = new WxAppRepository(st);
            // A supplied x is wrapped by reference, so later property sets on this model also
            // change the caller's object.
            if (x != null)
            {
                m_oObject = x;
            }
        }

        /// <summary>
        /// err comes from the current repository, so after ResetDb it reflects only calls made
        /// through the new one.
        /// </summary>
        public CESError err
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oRepository.ErrInfo;
            }
        }

        public int Id
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oObject.Id;
            }
        }

        /// <summary>
        /// AppId and Db carry no validation attribute, so model validation accepts any value for
        /// them.
        /// </summary>
        public int AppId
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oObject.AppId;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                m_oObject.AppId = value;
            }
        }

        public string Db
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oObject.Db;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                m_oObject.Db = value;
            }
        }

        /// <summary>
        /// The ErrorMessage text is what validation shows when the field is left empty; Token and
        /// EncodingAESKey below use the default message.
        /// </summary>
        [Required(ErrorMessage="请输入企业号ID")]
        public string CorpId
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oObject.CorpId;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                m_oObject.CorpId = value;
            }
        }

         [Required(ErrorMessage="请输入应用Id")]
        public int AgentId
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oObject.AgentId;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                m_oObject.AgentId = value;
            }
        }

        [Required(ErrorMessage="请输入应用名称")]
        public string WxAppName
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oObject.WxAppName;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                m_oObject.WxAppName = value;
            }
        }

        [Required(ErrorMessage="请输入 Secret")]
        public string Secret
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oObject.Secret;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                m_oObject.Secret = value;
            }
        }

        [Required(ErrorMessage="请输入管理通讯录Secret")]
        public string AdminSecret
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oObject.AdminSecret;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                m_oObject.AdminSecret = value;
            }
        }

        [Required]
        public string Token
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oObject.Token;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                m_oObject.Token = value;
            }
        }

        [Required]
        public string EncodingAESKey
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oObject.EncodingAESKey;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                m_oObject.EncodingAESKey = value;
            }
        }

        public bool CustomMenu
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                // Stored as an int: only 1 reads as true and any other stored value reads as
                // false, while setting always writes 1 or 0.
                return m_oObject.CustomMenu == 1;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                m_oObject.CustomMenu = value ? 1 : 0;
            }
        }

        public int AppType
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oObject.AppType;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                m_oObject.AppType = value;
            }
        }

        // 菜单地址
        private string url;
        /// <summary>
        /// Url lives only in this wrapper, not in the WxApp_ record, so Save does not persist it
        /// and GetOne does not load it.
        /// </summary>
        public string Url
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return url;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                url = value;
            }
        }

        /// <summary>
        /// Existing and Id0 are read-only through this wrapper and simply report the record's
        /// values.
        /// </summary>
        public bool Existing
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oObject.Existing;
            }
        }

        public int Id0
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return m_oObject.Id0;
            }
        }

        /// <summary>
        /// The loaded record is kept, so a later Save or Delete acts on the database of the new
        /// connection state.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void ResetDb(CESTypeConnState st)
        {
            m_oRepository = new WxAppRepository(st);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool GetOne(int id)
        {
            // The record is replaced by the repository result; when nothing is found it becomes
            // null, and the property accessors must not be used until a later GetOne succeeds.
            m_oObject = m_oRepository.GetOne(id);
            if (m_oObject == null)
            {
                return false;
            }

            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool Save()
        {
            // Returns the repository's result as it is.
            return m_oRepository.Save2DB(m_oObject);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool Delete()
        {
            // Acts on whatever record is currently held, whether loaded by GetOne, passed to the
            // constructor or filled in through the setters.
            return m_oRepository.Delete(m_oObject);
        }
    }
}
