/*
 * Static helpers that act on a session's ConnInfo: finishing a login, logging out, dealing,
 * returning or undoing work items, deleting a case and reading dropdown values. The book helpers
 * each build a WebBookRepo on the connection state, call one operation, and on failure copy the
 * repository's error number and description into the caller's ref parameters before returning
 * false.
 */
namespace EsWeb.Models
{
    using System.Collections;
    using System.Resources;
    using System.Web;
    using System.Collections.Generic;

    using CLDBCommon;

    using EsWeb.Utility;
    using EsWeb.Utility.ESWebCore;

    public static class EsWebCore
    {
        public static ResourceManager Rm
        {
            get
            {
                return Resources.res.ResourceManager;
            }
        }

        public static void AfterLogin(HttpSessionStateBase session, ref ConnInfo thisConn, ref ESUser user, ref ESHome home, bool addLog, string LoginKey = "conn")
        {
            thisConn.UserLoginName = thisConn.m_stateForEsCore3.loginInfo.userLogin;
            thisConn.connCount = 1;
            thisConn.addLogOnLogout = addLog;
            // The work directory is set before WebCore.AfterLogin, which receives the state by
            // reference; it is the mapped chart folder with the session id as a subfolder.
            thisConn.m_stateForEsCore3.loginInfo.workDir = Util.MapPath("~/chart") + System.IO.Path.DirectorySeparatorChar + thisConn.m_stateForEsCore3.loginInfo.sesId;
            WebCore.AfterLogin(ref thisConn.m_stateForEsCore3, ref user, ref home, addLog, thisConn.clnVersion, out thisConn.AcctDay, out thisConn.un, out thisConn.m_oUserOption);
            thisConn.HasWorkFlow = true; 
            // The local database key is the session id and database name joined by a space, copied
            // into the state's webLocalDBKey so both hold the same key.
            thisConn.localDBKey = thisConn.m_stateForEsCore3.loginInfo.sesId + " " + thisConn.m_stateForEsCore3.db;
            thisConn.m_stateForEsCore3.webLocalDBKey = thisConn.localDBKey;
        }

        public static void logout(HttpSessionStateBase Session = null, string LoginKey = "conn", string ESRepcasesKey = "ESRepcases")
        {
            // 这里参数名要用conn, 因为EsCore使用的Session中的Key确定为conn
            ConnInfo thisConn = Session.GetConnInfo(false);
            if (thisConn != null)
            {
                try
                {
                    // Logout and session clearing happen only when a session id is present; any
                    // exception is swallowed, so logout returns normally either way.
                    if (thisConn.m_stateForEsCore3.loginInfo.sesId != null)
                    {
                        WebCore.Logout(thisConn.m_stateForEsCore3, null, null);
                        Session.Clear();
                    }
                }
                catch
                {
                }
            }
        }

        public static bool DealWis(ConnInfo thisConn, string wiIds, string data, string rtId, string rcIds, ref int errNum, ref string errDesc)
        {
            WebBookRepo b = new WebBookRepo(thisConn.m_stateForEsCore3);
            if (!b.DealWis(rtId, rcIds, wiIds, data))
            {
                errNum = b.ErrNumber;
                errDesc = b.ErrDescription;
                return false;
            }
            return true;
        }

        public static bool BackWis(ConnInfo thisConn, string wiIds, string data, string rtId, string rcIds, ref int errNum, ref string errDesc)
        {
            WebBookRepo b = new WebBookRepo(thisConn.m_stateForEsCore3);
            // Same call as DealWis with the extra true argument, which is the only difference
            // between the two helpers.
            if (!b.DealWis(rtId, rcIds, wiIds, data, true))
            {
                errNum = b.ErrNumber;
                errDesc = b.ErrDescription;
                return false;
            }
            return true;
        }

        public static ArrayList GetDropdown(ConnInfo thisConn, int stdId)
        {
            ArrayList list = new ArrayList();
            ESStdDropdownRepo drop = new ESStdDropdownRepo();
            // Connects with localDBKey, which AfterLogin sets; each record contributes its first
            // field, and an empty result gives an empty list.
            drop.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey);
            ESStdDropdown Dropd = drop.GetOne(stdId);
            IESRecordset rs = drop.Execute(Dropd);
            while (!rs.eof)
            {
                list.Add(rs.get_fields(0));
                rs.MoveNext();
            }
            rs.Close();
            return list;
        }

        public static bool DeleteCase(ConnInfo thisConn, string rcId, string rtId, ResourceManager mRm, ref string sDesc, ref int errNum, ref string errDesc)
        {
            List<string> ss = new List<string>();
            ss.Add(rcId);
            WebBookRepo b = new WebBookRepo(thisConn.m_stateForEsCore3);
            // The single record id is wrapped in a list for the repository; on failure the
            // description goes to sDesc, not errDesc.
            if (!b.Delete(ss, rtId))
            {
                errNum = b.ErrNumber;
                sDesc = b.ErrDescription;
                return false;
            }
            return true;
        }

        public static bool Undo(ConnInfo thisConn, string wiId, ref int errNum, ref string errDesc, string rcId)
        {
            WebBookRepo b = new WebBookRepo(thisConn.m_stateForEsCore3);
            if (!b.Undo(rcId, wiId))
            {
                errNum = b.ErrNumber;
                errDesc = b.ErrDescription;
                return false;
            }

            return true;
        }
    }
}
