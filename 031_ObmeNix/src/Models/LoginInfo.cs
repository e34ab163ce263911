/*
 * Form models for signing in and for choosing an application server, with data annotations marking
 * the required fields. LoginInfo holds the entered server, database, credentials, verification
 * code and login result. Its static getLoginOtherInfo runs after a connection state exists: it
 * loads the signed-in user, copies that user's role flags into the state, and fetches a feature
 * value for the caller. AppServerInfo is a smaller model with a list of application servers to
 * choose from.
 */
using System;
using System.Collections;
using System.Web;
using System.ComponentModel.DataAnnotations;
using System.Security.Cryptography;
using CLDBCommon;
using System.Web.Security;
using CoESOakLib;
using System.Web.SessionState;
using System.Runtime.CompilerServices;

namespace ObmeNix.Models
{
    public class LoginInfo
    {
        // login err group
        public const int kloginNeedVerCode = 15;
        public const int kloginVerCodeErr = 16;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public LoginInfo()
        {
            m_sPwd = "";
            m_sVerCode = "";
        }

        /// <summary>
        /// Model validation rejects a missing or empty Server with this message. In LoginInfo only
        /// Uid is required as well.
        /// </summary>
        [Required(ErrorMessage = "Please enter the server")]
        public string Server { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get; 
            [MethodImpl(MethodImplOptions.NoInlining)]
            set; }
        public int Port
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }
        public string Db
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }

        public ArrayList DbList
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }

        [Required(ErrorMessage = "Please enter user name")]
        public string Uid
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }
        
        private string m_sPwd;
        /// <summary>
        /// Has no Required attribute, so an empty password passes model validation.
        /// </summary>
        public string Pwd
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return m_sPwd;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                m_sPwd = value;
            }
        }

        public int WxAgentId
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }

        public int DingAgentId
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }

        public string FromMenuId
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }

        public bool RememberPwd
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }

        public string AppServer
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }

        public string NewsUrl
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }

        /// <summary>
        /// Static fields belong to the type, so every instance and every request in the process
        /// shares one value; they are not per login.
        /// </summary>
        public static bool IsAdmin;
        public static int feature;

        private string m_sVerCode;
        public string VerCode
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return m_sVerCode;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                m_sVerCode = value;
            }
        }

        private CESEnum_LoginErrResult m_iLoginErr;
        /// <summary>
        /// Until it is set, this holds the enum value whose underlying number is zero.
        /// </summary>
        public CESEnum_LoginErrResult LoginErr
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return m_iLoginErr;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                m_iLoginErr = value;
            }
        }

        public string MiniOpenId
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }

        public bool BindWxOpenId
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void getLoginOtherInfo(ref CESTypeConnState state, string clnVersion, ref int feature)
        {
            ESUserRepo userRepo = new ESUserRepo();
            userRepo.Connect(state);
            ESUser user = userRepo.GetOne(state.loginInfo.userId);

            // A missing user stops the call with the repository's error text, before any flag is
            // copied.
            if (user == null)
            {
                throw new Exception(userRepo.ErrDescription);
            }

            // The role flags are written before the s4 call, so they stay in state even if that
            // call then fails.
            state.loginInfo.isAdmin = user.IsAdministrator;
            state.loginInfo.isDeptAdmin = user.IsDeptAdmin;
            state.loginInfo.isAuthAdmin = user.IsAuthAdmin;
            state.loginInfo.isDesigner = user.IsDesigner;
            state.loginInfo.isProcessAdmin = user.IsProcAdmin;

            // The value written into verCode by s4 is not used after the call.
            int verCode = -1;

            cESOakReg cc = new cESOakReg();
            // A false result throws with cc's error text; the feature variable has been written by
            // then, since out arguments are assigned before the method returns.
            if (!cc.s4(state.server, state.port, state.db, state.token, state.isLocal, 1, state.loginInfo.sesId, clnVersion, out feature, out verCode))
                throw new Exception(cc.errDescription);
        }
    }

    /// <summary>
    /// AppServer is its only required field.
    /// </summary>
    public class AppServerInfo
    {
        [Required(ErrorMessage = "Please enter the server")]
        public string AppServer { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get; 
            [MethodImpl(MethodImplOptions.NoInlining)]
            set; }
        public string Db
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }

        public string Uid
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }

        public string Pwd
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }
        public ArrayList AppServerList
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }
    }
}
