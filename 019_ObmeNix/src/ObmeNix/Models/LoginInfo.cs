/*
 * Carries the login form's fields, with server and user id required by validation, and offers a
 * static step that enriches an existing connection state after login. getLoginOtherInfo reads
 * state.loginInfo.userId and sesId, so both must be set before the call. It connects a user
 * repository with that state, loads the user and copies its role flags into state.loginInfo, then
 * passes the connection fields to the registration object's s4 call. Either failure throws an
 * Exception carrying the component's error text.
 */
using CoESOakLib;
using CLDBCommon;
using System;
using System.ComponentModel.DataAnnotations;
using System.Web;

namespace ObmeNix.Models
{
    public class LoginInfo
    {
        public const int kloginNeedVerCode = 15;
        public const int kloginVerCodeErr = 16;

        #region model

        /// <summary>
        /// Static, so a change here is seen by every request in the process, not only by one login.
        /// </summary>
        public static int edition = 7;


        [Required(ErrorMessage = "Please enter the server")]
        public String Server { get; set; }
        public int Port { get; set; }
        public String Db { get; set; }
        [Required(ErrorMessage = "Please enter user name")]
        public String Uid { get; set; }
        /// <summary>
        /// Backing field starts as "", so Pwd reads as empty rather than null until a caller
        /// assigns null.
        /// </summary>
        private String m_sPwd = "";
        public String Pwd { get{return m_sPwd;} set{m_sPwd = value; }}
        public int WxAgentId { get; set; }  //微信应用ID(scope=40)
        public String FromMenuId { get; set; }  //微信消息值传送对应的菜单ID
        public Boolean RememberPwd { get; set; }
        public String AppServer { get; set; }
        public String NewsUrl { get; set; }

        private String m_sVerCode = "";
        public String VerCode { get { return m_sVerCode; } set { m_sVerCode = value; } }
        private CESEnum_LoginErrResult m_iLoginErr;
        public CESEnum_LoginErrResult LoginErr { get { return m_iLoginErr; } set { m_iLoginErr = value; } }

        /// <summary>
        /// Static as well; inside getLoginOtherInfo the ref parameter of the same name hides this
        /// field, so the method writes only to what the caller passed.
        /// </summary>
        public static int feature = 0;

        #endregion

        public static void getLoginOtherInfo(ref CESTypeConnState state, string clnVersion, ref int feature)
        {
            var repo = new ESWebCore12.ESUserRepo();
            repo.Connect(state, "", "");
            var user = repo.GetOne(state.loginInfo.userId, null, true, false, true, false, null);
            if (user == null)
            {
                // A null user stops the method before any flag on state.loginInfo is changed.
                throw new Exception(repo.ErrDescription);
            }
            state.loginInfo.isAdmin = user.IsAdministrator;
            state.loginInfo.isDeptAdmin = user.IsDeptAdmin;
            state.loginInfo.isAuthAdmin = user.IsAuthAdmin;
            state.loginInfo.isDesigner = user.IsDesigner;
            state.loginInfo.isProcessAdmin = user.IsProcAdmin;
            state.loginInfo.chargeDeptId = user.ChargeDeptIds;
            state.loginInfo.isAuthAdmin = user.IsAuthAdmin;
            state.loginInfo.isDesigner = user.IsDesigner;
            state.loginInfo.isProcessAdmin = user.IsProcAdmin;
            // sesId receives s4's out value but is local and dropped; only feature goes back to
            // the caller.
            int sesId = -1;
            IcESOakReg ro = new cESOakRegClass();
            if (!ro.s4(state.server, state.port, state.db, state.token, state.isLocal, 1, state.loginInfo.sesId, clnVersion, out feature, out sesId))
            {
                throw new Exception(ro.errDescription);
            }
        }
    }
}
