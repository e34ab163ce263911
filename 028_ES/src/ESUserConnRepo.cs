using System;
using CLDBCommon;
using CommonLib;
using Newtonsoft.Json;

/// <summary>
/// The client side of a login, as the web sites (EsWeb, ObmeNix, the VB site) call it: GetInitConn sends the login
/// request to the ES server's LoginOnServer (VelbeTra.ESSvrInterface, which checks the licence, the user and
/// password and opens the session) and makes the connection state of the new session from its answer.
/// </summary>
public class ESUserConnRepo : BaseDBOperator
{
    /// <summary>
    /// Logs applyInfo's user in on applyInfo's database. connRet gets the server's login result (error kind,
    /// password expiry and error count) either way; connState, on success, the session's connection: the
    /// database settings of this server (DBHelper.GetConnBeforeLogin) with the session id and the user.
    /// </summary>
    public Boolean GetInitConn(CESTypeConnApplyInfo applyInfo, ref CESTypeConnRet connRet, ref CESTypeConnState connState)
    {
        ClearErr();
        try
        {
            VelbeTra.ESSvrInterface svr = new VelbeTra.ESSvrInterface();
            string sesId, sesInfo, delSessions;
            bool ok = svr.LoginOnServer(JsonConvert.SerializeObject(applyInfo), "", out sesId, out sesInfo, out delSessions);
            CESTypeSessionInfo ses = JsonConvert.DeserializeObject<CESTypeSessionInfo>(sesInfo);
            connRet.loginErrResult = ses.loginErrResult;
            connRet.pwdExpired = ses.pwdExpired;
            connRet.pwdErrTimes = ses.pwdErrTimes;
            connRet.useOTPAuth = ses.useOTPAuth;
            connRet.otpTokenId = ses.otpTokenId;
            connRet.fpTemplates = ses.fpTemplates;
            connRet.fpUserIds = ses.fpUserIds;
            connRet.bit = ses.bit;
            if (!ok)
            {
                SetErr(svr.ErrDescription, svr.ErrNumber);
                return false;
            }

            connState = DBHelper.GetConnBeforeLogin(applyInfo.server, applyInfo.port, ses.db, "", applyInfo.proxy);
            connState.loginInfo.sesId = sesId;
            connState.loginInfo.appId = ses.appId;
            connState.loginInfo.appNo = (int)applyInfo.AppNo;
            connState.loginInfo.userId = ses.userId;
            connState.loginInfo.userLogin = ses.userLogin;
            connState.loginInfo.userName = ses.userName;
            connState.loginInfo.loginType = applyInfo.loginType;
            connState.loginInfo.openId = applyInfo.openId;
            connState.loginInfo.authToken = ses.authToken;
            connState.loginInfo.authTokenExpire = ses.authTokenExpire;
            connState.loginInfo.loginOk = true;
            connState.clientInfo.computerName = applyInfo.hostname;
            connState.clientInfo.ip = applyInfo.ipAddr;
            connState.clientInfo.version = ses.version;
            connState.clientInfo.edition = ses.e;
            connState.clientInfo.regState = ses.regState;
            connState.clientInfo.rd = ses.rd;
            connState.clientInfo.caxAvailable = ses.cax;
            return true;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
    }
}
