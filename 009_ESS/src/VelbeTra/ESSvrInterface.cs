/*
 * Exposes server start-up and login to COM clients, keeping the last failure in a CESError read
 * through ErrNumber and ErrDescription. Start runs the oReg.s1 check, then resets stored login
 * state in each table set listed in iUserConfig. LoginOnServer passes the client's login to
 * ESUserConnSvr1Repo along with the server's connection settings.
 */
using System;
using System.Runtime.InteropServices;

using Newtonsoft.Json;

using ESCore3.Public;
using CoESOakLib;

namespace VelbeTra
{
	[ComVisible(true), GuidAttribute("0490E147-F2D2-4909-A4B8-3533D2F264D0") ]
  [ClassInterface(ClassInterfaceType.AutoDual)]
	public class ESSvrInterface
	{
		protected CESError m_err;

		public ESSvrInterface() {	m_err = new CESError();	}
		public int ErrNumber { get { return m_err.ErrNumber; } }
		public String ErrDescription { get { return m_err.ErrDescription; } }

    public bool Start() {
      try {
        cESOakReg oReg = new cESOakReg();
        // Failing this check is the only way Start returns false; its error number and text move
        // into m_err.
        if (!oReg.s1()) {
          m_err.SetError(oReg.errNumber, oReg.errDescription, "", CESEnum_ErrType.Customed);
          return false;
        }

        // 로그인 상태를 originated => terminated : 이전 연결 로그인은 모두 종료 상태로 lqInfo 업데이트
        CESTypeConnState svrConnState = DBHelper.GetConnBeforeLogin("localhost", 7777, "system", "");
        CLDBCommon.IDBAccessor dba = DBHelper.CreateDba(svrConnState);
        CLDBCommon.cESParams sqlWhere = new CLDBCommon.cESParams();
        CLDBCommon.IESRecordset rs0 = dba.SelectTable("iUserConfig", "qtKey='QR_SERVER_TB_LOGIN_INFO'", null, null, null, null);
        // When no row has this key, Start succeeds with nothing to reset.
        if (rs0.eof) return true;

        sqlWhere.SetInt(0, "srvStateCd", -1, false);
        string tbInfo = "";
        CLDBCommon.cESParams sqlValues = new CLDBCommon.cESParams();
        sqlValues.SetInt(0, "srvStateCd", 0, false);
        sqlValues.SetInt(1, "loginMethodCode", 0, false);
        sqlValues.SetText(2, "lgnSession", "", false);
        sqlValues.SetText(3, "srcLocation", "", false);
        // Each row's qtNote names the table set for that pass. Its deletes and update run in their
        // own transaction, and an exception there skips only that row.
        while (!rs0.eof) {
          try {
            tbInfo = (string)rs0.get_fieldsText("qtNote", "");

            dba.BeginTrans();
            dba.DeleteTable("iLinkedUsers", sqlWhere, tbInfo);
            dba.DeleteTable("iSession", sqlWhere, tbInfo);
            dba.UpdateTable("iLinkInformation", sqlValues, null, tbInfo);
            dba.CommitTrans();
          } catch (Exception e) {

          }
          rs0.MoveNext();
        }
      } catch (Exception e) {
      }
      return true;
    }
		public bool LoginOnServer(string loginInfo, string clnIpConnected,
			out string sesId, out string sesInfo, out string delSessions)
		{
      m_err.Reset();
      ESUserConnSvr1Repo login = new ESUserConnSvr1Repo();
      // The server's database settings, read from server.ini as Start reads them, in the form
      // LoginOnServer takes (DBHelper.GetConnOnServer); the session records this machine's name.
      CESTypeConnState svr = DBHelper.GetConnBeforeLogin("localhost", 7777, "ESSystem");
      // Fields are joined with "||~||" in this fixed order, with the enums as their integer
      // values; this string is the settings format handed to the repository.
      string serverIniInfo = string.Join("||~||", svr.dbServer, svr.dbPort, (int)svr.dbmsType, svr.uid, svr.pwd,
        svr.db, svr.dtcHost, (int)svr.dbDriverType);
			bool result = login.LoginOnServer(loginInfo, clnIpConnected, Environment.MachineName, serverIniInfo,
				out sesId, out sesInfo, out delSessions);
			// On failure the repository's error replaces the one cleared by Reset.
			if (!result) m_err.SetError(login.ErrInfo);
			return result;
		}
	}

}
