/*
 * Base MVC controller that ties each request to a connection record in session state and carries
 * one shared error object. CurrentEsConnState loads the session's connInfo into thisConn and
 * returns its core state, so IsAdmin and the db update in LoginOnIEsWeb3 depend on it having run
 * first. The two login methods act only when that state is unassigned, logging in through
 * EsConnHelper with an openId and database name taken from arguments or cookies. Errors collect in
 * m_err and can be copied into ViewBag or shown with the _showErr view.
 */
using System;

namespace ObmeNix.Controllers
{
    public class _BaseController : System.Web.Mvc.Controller
    {
        protected CESError m_err;
        private bool m_isHome;
        /// <summary>
        /// Set by CurrentEsConnState from Session["connInfo"]; it stays null until then, or when
        /// the session has no entry.
        /// </summary>
        protected ESWeb10.ESWeb10.connInfo thisConn;
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public _BaseController(bool isHome = false)
            : base()
        {
            m_err = new CESError();
            IsHome = isHome;
        }

        protected bool IsHome
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return m_isHome; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { m_isHome = value; }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected bool IsAdmin()
        {
            // Throws NullReferenceException if CurrentConnState has not yet loaded thisConn on
            // this controller.
            return thisConn.m_stateForEsCore3.loginInfo.isAdmin;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected void ReloginOnIESWeb3()
        {
            CESTypeConnState state = CurrentConnState();
            // assigned == 0 means no login on the connection. Credentials come from the openId and
            // db cookies, and re-reading the state afterwards refreshes thisConn.
            if (state.assigned == 0)
            {
                string wxOpenId = ObmeNix.Models.WebUtility.GetOpenIdCookie(this);
                string wxDb = ObmeNix.Models.WebUtility.GetDbCookie(this);
                ObmeNix.Models.EsConnHelper.LoginWithWxUser(
                    HttpContext.ApplicationInstance.Context, wxDb
                    , wxOpenId
                );
                state = CurrentConnState();

            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected void LoginOnIEsWeb3(string openId, string db)
        {
            CESTypeConnState state = CurrentConnState();
            if (state.assigned == 0)
            {
                string wxOpenId, wxDb;
                // An empty openId falls back to both cookies. A supplied one is used with db, and
                // db is saved to the cookie for later calls such as ReloginOnIESWeb3.
                if (openId == null || openId == "")
                {
                    wxOpenId = ObmeNix.Models.WebUtility.GetOpenIdCookie(this);
                    wxDb = ObmeNix.Models.WebUtility.GetDbCookie(this);
                }
                else
                {
                    wxOpenId = openId;
                    wxDb = db;
                    ObmeNix.Models.WebUtility.SetDbCookie(this, db);
                }
                ObmeNix.Models.StateManager.log.log("LoginOnIEsWeb3, openId= "
                    + wxOpenId + ", db= " + wxDb);
                ObmeNix.Models.EsConnHelper.LoginWithWxUser(
                    HttpContext.ApplicationInstance.Context, wxDb
                    , wxOpenId
                );
                state = CurrentConnState();

            }
            // Runs even when already logged in: a null db keeps the state's current db, and any
            // other value overrides it. thisConn can be null when the session lookup failed.
            if (db == null)
            {
                db = state.db;
            }
            state.db = db;
            if (thisConn != null)
                thisConn.m_stateForEsCore3.db = db;
        }
        protected System.Web.SessionState.HttpSessionState MySession
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return HttpContext.ApplicationInstance.Context.Session; }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected CESTypeConnState CurrentEsConnState()
        {
            try
            {
                // If the session has no connInfo, the cast gives null and the next line throws,
                // landing in the catch with thisConn still null.
                thisConn = (ESWeb10.ESWeb10.connInfo)HttpContext.Session["connInfo"];
                CESTypeConnState state = thisConn.m_stateForEsCore3;
                // An unassigned state keeps any error already in m_err, rewritten with its number
                // and description but an empty third field and ERRTYPE_NOT_SET.
                if (state.assigned == 0 && m_err.ErrNumber != 0)
                {
                    m_err.SetError(m_err.ErrNumber, m_err.ErrDescription,"",CESEnum_ErrType.ERRTYPE_NOT_SET);
                }
                return state;
            }
            catch (Exception ex)
            {
                ObmeNix.Models.StateManager.log.log(ex.ToString());
                // Error 101 asks the user to log in again, and callers get a new
                // default-constructed state instead of the session's.
                m_err.SetError(101, "数据库连接异常，请重登录",
                    "", CESEnum_ErrType.ERRTYPE_NOT_SET);

                return new CESTypeConnState();
            }
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected CESTypeConnState CurrentConnState()
        {
            return CurrentEsConnState();
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected System.Web.Mvc.ActionResult ShowError(CESError err)
        {
            return View("_showErr", err);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected override IAsyncResult BeginExecute(
            System.Web.Routing.RequestContext requestContext, AsyncCallback callback
            , object state)
        {
            // Set before the base runs the action, so every action and view of derived controllers
            // can read the log file name.
            this.ViewBag.LogFileName = ObmeNix.Models.Log.Instance().FileName;
            return base.BeginExecute(requestContext, callback, state);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected void SetErrorIntoViewBag(CESError err)
        {
            SetErrorIntoViewBag(err.ErrNumber, err.ErrDescription);
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected void SetErrorIntoViewBag(int errNumber, string errDesc)
        {
            m_err.SetError(errNumber, errDesc, "", CESEnum_ErrType.ERRTYPE_NOT_SET);
            this.ViewBag.ErrorNumber = errNumber;
            // Single quotes gain a backslash and carriage returns are removed, so "can't" becomes
            // "can\'t" and a CR LF line break is left as a bare LF.
            this.ViewBag.ErrorDescription = errDesc.Replace("'", "\\'")
                .Replace("\r", "")
                ;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected void SetErrorIntoViewBag(Exception ex)
        {
            // Exceptions are reported with error number -1 and their Message only.
            SetErrorIntoViewBag(-1, ex.Message);
        }

    }
}
