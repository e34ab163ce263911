/*
 * GetInstance hands out a shared IESWebCore, created on the first call and reused afterwards,
 * whose err holds the last error recorded by UserCanNewCase. The public constructor still allows
 * separate instances, each with its own error.
 */
using System;



namespace EsWeb.Models
{
    //common code definition for web61, bpm and other
    public class IESWebCore
    {
        static IESWebCore m_instance; 

        public IESWebCore()
        {
            m_err = new CESError();
        }

        CESError m_err;
        public CESError err { get { return m_err; } }

        public static IESWebCore GetInstance()
        {
            if (m_instance == null)
            {
                m_instance = new IESWebCore();

            }


            return m_instance;
        }

        public bool UserCanNewCase(CESTypeConnState conn, string rtId, int userId, ref cUserTmpAcl userTmpAcl)
        {
            // Logins of type logESWeb are refused at once. Otherwise a cACMgr connected with the
            // given state checks the request by rtId, and any exception is stored in err and turns
            // into false.
            if (conn.loginInfo.loginType == CESEnum_LoginType.logESWeb) return false;

            try
            {
                cACMgr authMgr = new cACMgr();
                authMgr.Connect(conn);
                string withinRuleStatusJson = "";
                return authMgr.UserCanNewCase(CESEnum_KeyName.esByRt, rtId, userId,ref withinRuleStatusJson, ref userTmpAcl);
            }
            catch (Exception error)
            {
                m_err.SetError(error);
                return false;
            }
           
        }
    }
}
