/*
 * Handles a client's login to the server: it decodes the login request, resolves and
 * version-checks the target database, and verifies the user by password, directory bind,
 * fingerprint, SMS code or email code. On success it registers a session and returns its id.
 * LoginOnServer drives the whole sequence. ValidateUser applies the per-user account rules and
 * password checks, and calls the Windows-domain or LDAP helpers for directory accounts. verifyFp
 * collects fingerprint templates when the client must fall back to a fingerprint check. Per-call
 * error state is kept through SetErr/ThrowError and m_err. Home settings are cached per instance
 * in m_HomeSettingTmp.
 */
using System;
using System.DirectoryServices;
using System.DirectoryServices.Protocols;
using System.Net;
using System.Net.Mail;
using System.Threading;
using System.Xml;
using System.Diagnostics;
using CLDBCommon;
using CoESDBWrapperLib_x64;

using System.Text;
using System.Security.Cryptography;

/// <summary>
/// 服务器登录连接数据库用到的
/// </summary>
public class ESUserConnSvr1Repo : BaseDBOperator
{
    /// <summary>
    /// Cache filled by the first GetHomeSetting call; every later call on the same instance returns
    /// this object whatever connection state it is given.
    /// </summary>
    ESHome m_HomeSettingTmp = null;

    /// <summary>
    /// Obtained by casting the client's integer userVerifyLevel, so 0 to 3 map to these members in
    /// declaration order; LoginOnServer may overwrite it before ValidateUser reads it.
    /// </summary>
    enum PwdCheckType
    {
        normal=0,
        pwdIsMd5,//已用md5进行加密（md5(md5-32位大写文本)）
        notVerifyPwd,//不用验证密码，如顶点登录
        pwdIsSM3,
    }

    public void Test()
    {
    }

    /// <summary>
    /// Returns true with sesId set on success. On any failure it returns false with the error in
    /// m_err. Either way the finally block serializes the session info, including loginErrResult,
    /// fingerprint templates and error counts, into sesInfo. It also writes a login-log row
    /// whenever the login database was resolved. delSessions is only ever set to an empty string
    /// here.
    /// </summary>
    public Boolean LoginOnServer(string loginInfo, string clnIpConnected, string serverName, string serverIniInfo, out string sesId, out string sesInfo, out string delSessions)
    {
        ClearErr();

        CESTypeSessionInfo sesInfojs = new CESTypeSessionInfo();
        sesInfojs.bit = 64;

        CESTypeConnApplyInfo connApplyInfo = new CESTypeConnApplyInfo();
        sesId = "";
        sesInfo = "";
        delSessions = "";
        

        string db = "";
        ESUser1 esUser = null;

        Boolean result;
        int sessLmt = 0;
        int errLmt = 0;
        Boolean forceUpgrade = false;
        Boolean toLogin = false;
        cESDBWrapperReg dbWrapper;
        try
        {
            // connApplyInfo is filled from the serialized loginInfo; every later step reads the
            // client's name, password, flags and addresses from it.
            ESUserConnHelper.LoginInfoDeseria(loginInfo, out connApplyInfo);

            // For non-Web apps the address the server actually saw goes first in the
            // pipe-separated ipAddr list, after f_removeItemFromList is applied to the existing
            // list. If the list is empty afterwards, ipAddr becomes just clnIpConnected; otherwise
            // it becomes clnIpConnected, a '|', then the remaining list.
            if (connApplyInfo.AppNo != CESEnum_AppNo.Web && clnIpConnected != "")
            {
                Pubfunc.f_removeItemFromList(clnIpConnected, ref connApplyInfo.ipAddr);
                connApplyInfo.ipAddr = clnIpConnected + (connApplyInfo.ipAddr == "" ? "" : "|" + connApplyInfo.ipAddr);
            }

            // Connects to the server-level database named in the ini info. st then carries the
            // server, DBMS type and driver that are copied into the session info and reused for
            // the per-database connections below.
            Connect(DBHelper.GetConnOnServer(serverIniInfo, ""), "", "", serverIniInfo);
            sesInfojs.dbServer = st.dbServer;
            sesInfojs.dbmsType = st.dbmsType;
            sesInfojs.dbDriverType = st.dbDriverType;            


            int loginAppId = 0;
            string errMsg = "";
            // Maps the requested database to the actual login database and fills loginAppId. An
            // empty result aborts the login before any user lookup.
            db = DBHelper._GetLoginDb(connApplyInfo.db, st, ref loginAppId, ref errMsg);
            if (string.IsNullOrEmpty(db))
            {
                ThrowError((int)CESEnum_ErrUserDefine.ErrLoginDbNotExist, connApplyInfo.db);
            }
            m_oConnState.loginInfo.appId = loginAppId;
            CESTypeConnState tmpConnState = st;
            tmpConnState.db = db;

            //检查数据库版本
            ckdba(db, ref sesInfojs.loginErrResult);

            // ckdba has already run by this point. Because it stores kLoginDbVersionError before
            // comparing versions, a version mismatch that throws leaves that result in sesInfojs
            // for the client.
            string serverVersion;
            
            // RegVerLogin returns the server version record in serverVersion. A session-limit
            // error is reported with kLoginDbVersionError; any other failure surfaces the
            // wrapper's description and number.
            dbWrapper = new cESDBWrapperRegClass();
            if (!dbWrapper.RegVerLogin(serverIniInfo, db, connApplyInfo.clnVersion, out serverVersion))
            {
                if (dbWrapper.errNumber == (int)CESEnum_ErrUserDefine.ErrSesCntExceedLimited)
                {
                    sesInfojs.loginErrResult = CESEnum_LoginErrResult.kLoginDbVersionError;
                    ThrowError((int)CESEnum_ErrUserDefine.ErrSesCntExceedLimited);
                }
                else ThrowError(dbWrapper.errDescription + "(" + dbWrapper.errNumber + ")");
            }

            // Fields are separated by "//" and read by position. For "x//0//1//5//3//2//6" the
            // code sets version x, forceUpgrade false, toLogin true, sessLmt 5, errLmt 3, appId 2
            // and e 6. Fewer than seven fields makes an index throw, which the generic catch
            // reports.
            string[] serverVerInfo = serverVersion.Split(new string[] { "//" }, StringSplitOptions.None);
            sesInfojs.version = serverVerInfo[0];
            // Any second field other than "0" forces an upgrade, so the login stops with
            // kLoginVersionLower and the server version in the message.
            forceUpgrade = forceUpgrade || serverVerInfo[1] != "0";
            toLogin = serverVerInfo[2] != "0";
            sessLmt = Pubfunc.ToInt(serverVerInfo[3]);
            errLmt = Pubfunc.ToInt(serverVerInfo[4]);
            loginAppId = Pubfunc.ToInt(serverVerInfo[5]);
            m_oConnState.loginInfo.appId = loginAppId;
            sesInfojs.e = Pubfunc.ToInt(serverVerInfo[6]);
            if (forceUpgrade)
            {
                sesInfojs.loginErrResult = CESEnum_LoginErrResult.kLoginVersionLower;
                ThrowError((int)CESEnum_ErrUserDefine.ErrClientVerForceOnly, sesInfojs.version);
            }
            // Values of e below 5 reject the client as too old, after the force-upgrade check has
            // passed.
            if (sesInfojs.e < 5)
            {
                ThrowError((int)CESEnum_ErrUserDefine.ErrClientVerTooLow);
            }

            int errTimes = connApplyInfo.errTimes;
            

            // u is connected to the resolved login database and is the repository ValidateUser
            // uses for lookups, unlocks, lock-outs and verification codes.
            ESUser1Repo u = new ESUser1Repo();
            u.Connect(tmpConnState, "", "");


            //先changePwd，再ValidateUser（ValidateUser会检查密码）
            if (connApplyInfo.changePwd && connApplyInfo.loginType != CESEnum_LoginType.logWx && connApplyInfo.loginType != CESEnum_LoginType.logDing && connApplyInfo.loginType != CESEnum_LoginType.logFs)
            {
                // Skipped for WeChat, DingTalk and Fs logins. After a successful change, pwd holds
                // the new password, so ValidateUser checks the new value.
                if (!u.ChgPwd(connApplyInfo.pwd, connApplyInfo.newPwd, connApplyInfo.loginName))
                {
                    ThrowError(u.ErrInfo);
                }
                connApplyInfo.pwd = connApplyInfo.newPwd;
            }


            // A client asking to skip password verification is honoured only when the server
            // version record allows it (toLogin); otherwise normal checking applies.
            PwdCheckType verifyLvl = (PwdCheckType)connApplyInfo.userVerifyLevel;
            if (verifyLvl == PwdCheckType.notVerifyPwd && !toLogin)
            {
                verifyLvl = PwdCheckType.normal;
            }

            // The overrides below are applied in order and each one can only switch to
            // notVerifyPwd. A command-line no-auth flag needs toLogin, as does a matching
            // loginAddtional parameter. A fingerprint-matched user id and a successful external
            // IDM LDAP check need nothing more.
            if (connApplyInfo.noAuthFromCmd)
            {
                if (toLogin)
                {
                    verifyLvl = PwdCheckType.notVerifyPwd;
                }                
            }


            if (connApplyInfo.uidMatchedByFp!=0)
            {
                verifyLvl = PwdCheckType.notVerifyPwd;
            }

            if (!string.IsNullOrEmpty(connApplyInfo.loginAddtional) && validateLoginAddtional(connApplyInfo))
            {
                if (toLogin)
                {
                    verifyLvl = PwdCheckType.notVerifyPwd;
                }
            }

            // This external check runs on every login with the current name and password, and a
            // true result alone removes the password requirement.
            if (ExternalVerify.IDMLdapVerify(tmpConnState, connApplyInfo.loginName, connApplyInfo.pwd))
            {
                verifyLvl = PwdCheckType.notVerifyPwd;
            }


            // userErr keeps the error number from validation so the fingerprint fallback can run
            // before the error is finally raised.
            int userErr = 0;
            Boolean usrPwdErrByFindPwdLogin = false;

            //这边会弹出错误，这个错误用作后面处理
            if (!ValidateUser(u, ref esUser, ref connApplyInfo.loginName, connApplyInfo.pwd, ref errTimes, ref sesInfojs.pwdExpired, ref sesInfojs.loginErrResult, connApplyInfo.ipAddr, sessLmt, verifyLvl, connApplyInfo.uidMatchedByFp, connApplyInfo.verCode, connApplyInfo.loginType, db, connApplyInfo.macAddr))
            {
                // The error number is captured from m_err, which ValidateUser set; loginErrResult
                // was updated through the ref argument.
                userErr = m_err.ErrNumber;                

            }
            else if (connApplyInfo.uidMatchedByFp == 0)
            {
                // Counts rows for this login whose loginCheckType is empty or contains 0. A count
                // of zero means password login alone is not accepted for this user, so a correct
                // password is still turned into a fingerprint-required error.
                string strSql = @"select count(1)  from ES_v_User u  where u.UserLogin=? and       (loginCheckType is null or loginCheckType='' or loginCheckType like '%0%') ";

                cESParams par1 = new cESParams();
                par1.SetText(0, "LoginName", connApplyInfo.loginName);
                IDBAccessor o = DBHelper.CreateDba(tmpConnState);
                IESRecordset rs= o.ExecQuery(strSql,par1);

                // The rowCount guard prevents reading a field when the query returns no rows.
                if (rs.rowCount>0 && rs.get_fieldsInt(0,0) == 0)
                {
                    usrPwdErrByFindPwdLogin = true;
                    userErr = (int)CESEnum_ErrUserDefine.ErrLoginVerifyFp;
                }

               
            }


            // The fingerprint fallback applies only when the user was not already identified by
            // fingerprint. It also needs the password-only check above to have failed, or
            // validation to have ended with a blank name or a wrong password.
            if (connApplyInfo.uidMatchedByFp == 0)
            {
                if(usrPwdErrByFindPwdLogin ||  sesInfojs.loginErrResult == CESEnum_LoginErrResult.kLoginUsernameBlank || sesInfojs.loginErrResult == CESEnum_LoginErrResult.kLoginPwdError)
                {
                    if (verifyFp(ref sesInfojs.fpTemplates,ref sesInfojs.fpUserIds, tmpConnState, connApplyInfo.loginName, usrPwdErrByFindPwdLogin, connApplyInfo.pwd, ref sesInfojs.loginErrResult))
                    {
                        // When verifyFp finds templates, a zero or -22 error is replaced by
                        // ErrLoginVerifyFp before throwing. The templates and user ids then reach
                        // the client through sesInfo in the finally block.
                        if (userErr == -22 || userErr == 0)
                        {
                            userErr = (int)CESEnum_ErrUserDefine.ErrLoginVerifyFp;
                        }
                        ThrowError(userErr);
                    }
                }
                    
            }

            

            // esUser is non-null here, because kLoginPwdError is set only after ValidateUser has
            // found the user.
            if (sesInfojs.loginErrResult == CESEnum_LoginErrResult.kLoginPwdError)
            {
                // Linked accounts take their allowed-error count from the global login rule in
                // ESSystem instead of the fifth version field.
                if (esUser.LinkId > 0)
                {
                    ESGlobalSafeRepo g = new ESGlobalSafeRepo();
                    g.Connect(m_oConnState, "ESSystem");
                    var rule=g.GetLoginRule();
                    errLmt = rule.ErrTimesAllowed;
                    
                }
                sesInfojs.pwdErrTimes = errTimes;
                // errTimes already includes this failure, because ValidateUser added one. With
                // errLmt 5 and a client count of 4, a wrong password makes 5 and locks the login,
                // and the global account too when it is linked. An errLmt of 0 disables locking.
                if (errLmt > 0 && errTimes >= errLmt)
                {
                    if (esUser.LinkId > 0)
                    {
                        u.LockGlobalUser(connApplyInfo.loginName);
                    }
                        
                    u.LockUser(connApplyInfo.loginName);
                }
            }

            // Raises whatever error validation or the fingerprint step left in m_err, so the catch
            // block records it.
            if (userErr != 0)
            {
                ThrowError(ErrInfo);
            }


            sesInfojs.useOTPAuth = esUser.UseOtpAuth;
            sesInfojs.otpTokenId = esUser.OtpTokenId;

            sesInfojs.pwdErrTimes = 0;
            sesInfojs.userId = esUser.Id;            
            sesInfojs.uType = esUser.UType;
            sesInfojs.userLogin = esUser.Login;
            sesInfojs.userName = esUser.Name;            
            sesInfojs.appId = loginAppId;
            sesInfojs.db = db;

            // The authentication token is a fresh GUID valid for two hours from the server's local
            // time.
            Guid newGuid = Guid.NewGuid();
            sesInfojs.authToken = newGuid.ToString();
            DateTime curTime = DateTime.Now;
            sesInfojs.authTokenExpire = curTime.AddHours(2);

            ESSessionRepo s = new ESSessionRepo();
            s.Connect(tmpConnState);

            CESType_Session session = new CESType_Session();
            session.Computer = connApplyInfo.hostname;
            session.Ip = connApplyInfo.ipAddr;
            session.Db = db;
            session.UserId = esUser.Id;
            session.LoginType = connApplyInfo.loginType;
            session.OpenId = connApplyInfo.openId;
            session.AuthToken = sesInfojs.authToken;
            session.AuthTokenExpire = sesInfojs.authTokenExpire;
            session.ServerName = serverName;




            // Session fields are joined with the separator "|\|" in a fixed order. This order is
            // the format ESAddSession parses: computer, IP, database, user id, login type as an
            // integer, open id, token, expiry as an OLE Automation date, then server name.
            string strParam = String.Format("{0}|\\|{1}|\\|{2}|\\|{3}|\\|{4}|\\|{5}|\\|{6}|\\|{7}|\\|{8}",
                session.Computer, session.Ip, session.Db,
                session.UserId, Convert.ToInt32(session.LoginType), session.OpenId,
                session.AuthToken, session.AuthTokenExpire.ToOADate(), session.ServerName
                );
            cESDBWrapperReg tmpWrapper = new cESDBWrapperRegClass();
            string sesIdTmp = tmpWrapper.ESAddSession(strParam);
            // The literal "error" marks a failure with kLoginNeedTransError. The finally block
            // checks that value and skips the failure log entry for this case.
            if (sesIdTmp == "error")
            {
                sesInfojs.userId = 0;
                sesInfojs.userName = "";
                sesInfojs.loginErrResult = CESEnum_LoginErrResult.kLoginNeedTransError;
                String err1 = tmpWrapper.errDescription + "(" + tmpWrapper.errNumber + ")";
                throw new ESCustomedException(err1, (int)CESEnum_ErrCode.error);
            }
            // An empty id is also a failure, raised with the wrapper's own error number. User id
            // and name are cleared so the serialized info carries no identity.
            if (sesIdTmp == "")
            {
                sesInfojs.userId = 0;
                sesInfojs.userName = "";

                String err2 = tmpWrapper.errDescription + "(" + tmpWrapper.errNumber + ")";
                throw new ESCustomedException(err2, tmpWrapper.errNumber);
            }


            // The id is returned both inside the serialized session info and through the sesId out
            // parameter.
            sesInfojs.sesId = sesIdTmp;
            sesId = sesIdTmp;


                        

            result = true;


        }
        catch (ESCustomedException e)
        {
            // A specific loginErrResult set earlier is kept; only an unclassified failure becomes
            // the generic kLoginError.
            if (sesInfojs.loginErrResult == CESEnum_LoginErrResult.kLoginNoError)
            {
                sesInfojs.loginErrResult = CESEnum_LoginErrResult.kLoginError;
            }            
            SetErr(e);
            result = false;            
        }
        catch (Exception e)
        {
            if (sesInfojs.loginErrResult == CESEnum_LoginErrResult.kLoginNoError)
            {
                sesInfojs.loginErrResult = CESEnum_LoginErrResult.kLoginError;
            }
            SetErr(e);
            result = false;
        }
        finally
        {
            //日志记录
            sesInfo = ESUserConnHelper.SessionInfoSeria(sesInfojs);

            // No log is written when the login database was never resolved. A failed login with a
            // known user still logs that user's id; otherwise it logs 0.
            if (!string.IsNullOrEmpty(db))
            {
                int userId = 0;
                if (esUser != null) { userId = esUser.Id; }

                CESTypeConnState tmpConnState =st;
                tmpConnState.db = db;

                ESLoginLogRepo l = new ESLoginLogRepo();
                l.Connect(tmpConnState);
                // Success or failure is decided from m_err rather than from result, which is why
                // every failure path above goes through SetErr or ThrowError.
                if(m_err.ErrNumber!=0)
                {
                    if (sesInfojs.loginErrResult != CESEnum_LoginErrResult.kLoginNeedTransError)
                    {
                        l.Add(userId, connApplyInfo.loginName, connApplyInfo.hostname, connApplyInfo.ipAddr, connApplyInfo.loginType,
                        (int)CESEnum_LoginLogState.sError, m_err.ErrDescription);
                    }
                }
                else
                {
                    l.Add(userId, connApplyInfo.loginName, connApplyInfo.hostname, connApplyInfo.ipAddr, connApplyInfo.loginType,
                       (int)CESEnum_LoginLogState.sSucc, "");
                }

            }

        }
        return result;
    }

    /// <summary>
    /// Returns true when the user may log in. On false it leaves the error in m_err and usually a
    /// reason in loginErr, though the locked-account and unknown-user-type paths leave loginErr
    /// unchanged. It may change loginName for third-party logins, and it adds one to errTimes on a
    /// wrong password. pwdExpireDays receives the caller's fourth version field.
    /// </summary>
    private Boolean ValidateUser(ESUser1Repo u, ref ESUser1 user, ref string loginName, string pwd, ref int errTimes,ref Boolean pwdExpired, ref CESEnum_LoginErrResult loginErr, string ipAddr = "",int pwdExpireDays=0,PwdCheckType verifyLvl=PwdCheckType.normal,int uidMatchedByFp=0,string verCode="",CESEnum_LoginType loginType=CESEnum_LoginType.logPC, string db="",string macAddr="")
    {
        try
        {

            // A blank name is accepted only when the user was already identified by fingerprint
            // id.
            if (uidMatchedByFp==0 && loginName == "")
            {
                loginErr = CESEnum_LoginErrResult.kLoginUsernameBlank;
                SetErr((int)CESEnum_ErrUserDefine.ErrLoginUsernameBlank, "用户名空");
                return false;
            }
            if (uidMatchedByFp != 0 )
            {
                user = u.GetOne(uidMatchedByFp);
                
            }
            else
            {
                // When the password is not checked, DingTalk, WeChat, WeChat mini-program and Fs
                // logins look the user up by that platform's user id or open id; every other case
                // looks up by login number.
                CESEnum_KeyName keyType = CESEnum_KeyName.esByNo;
                if (loginType == CESEnum_LoginType.logDing && verifyLvl==PwdCheckType.notVerifyPwd)
                {
                    keyType = CESEnum_KeyName.esByDingUserId;
                }
                else if (loginType == CESEnum_LoginType.logWx && verifyLvl == PwdCheckType.notVerifyPwd)
                {
                    keyType = CESEnum_KeyName.esByWxUserId;
                }
                else if (loginType == CESEnum_LoginType.logWxMini && verifyLvl == PwdCheckType.notVerifyPwd)
                {
                    keyType = CESEnum_KeyName.esByWxMiniOpenId;
                }
                else if (loginType == CESEnum_LoginType.logFs && verifyLvl == PwdCheckType.notVerifyPwd)
                {
                    keyType = CESEnum_KeyName.esByFsUserId;
                }

                user = u.GetOne(loginName, keyType);
            }
            
            
            if (user == null)
            {
                loginErr = CESEnum_LoginErrResult.kLoginUserNotExists;
                if (u.ErrInfo.ErrNumber == (int)CESEnum_ErrUserDefine.ErrDbConnFail)
                {
                    SetErr((int)CESEnum_ErrUserDefine.ErrLoginDbConnFail);
                }
                else SetErr(u.ErrInfo);
                return false;
            }

            // For third-party logins the name sent was a platform id. The account's real login
            // replaces it, and the caller's later queries, logs and locks use that login.
            if (loginType == CESEnum_LoginType.logDing || loginType == CESEnum_LoginType.logWx || loginType == CESEnum_LoginType.logFs || loginType==CESEnum_LoginType.logWxMini)
            {
                loginName = user.Login;
            }

            // Users allowed neither concurrent logins nor eviction of the old session are refused
            // if ES_SesLog already has a row for the same app and login. The error carries that
            // session's IP.
            if (!user.SynLogin && !user.ExitOnNewLogin)
            {
                BOTable b = new BOTable();
                b.Connect(m_oDba);
                b.SetTableName("ES_SesLog");
                b.AddField("Ip", ESDataTypes.esString);
                b.AddField("AppId", ESDataTypes.esLong);
                b.AddField("UserLogin", ESDataTypes.esString);
                b.SetFilter("AppId", m_oConnState.loginInfo.appId);
                b.SetFilter("UserLogin", loginName);
                b.GetOne("Ip");
                if (b.RecordNum>0){
                    loginErr = CESEnum_LoginErrResult.kLoginUserLoginedFromOtherIP;
                    SetErr((int)CESEnum_ErrUserDefine.ErrUserLoginedFromOtherIP, b.GetFldText("Ip"));
                    return false;
                }
            }


            // An IP whitelist applies only when both the user's list and the client's addresses
            // are non-empty. Any one pipe-separated client address passing CheckIpValid is enough.
            Boolean ipFlag = false;
            string ipList = user.IpList;
            if (!string.IsNullOrEmpty(ipList) && !string.IsNullOrEmpty(ipAddr))
            {
                foreach (var ipa in ipAddr.Split('|'))
                {
                    if (ComputerHelper.CheckIpValid(ipa, ipList))
                    {
                        ipFlag = true;
                        break;
                    }
                }

                if (!ipFlag)
                {                    
                    loginErr = CESEnum_LoginErrResult.kLoginIpNotValid;
                    SetErr((int)CESEnum_ErrUserDefine.ErrLoginIpNotValid);                    
                    return false;
                }
            }


            // The MAC whitelist is normalised to lower case with colons, and each client MAC is
            // tested as a substring of it. For example, a client address of aa:bb:cc:dd:ee:ff
            // matches a stored AA-BB-CC-DD-EE-FF.
            Boolean macsFlag = false;
            String macs = user.MacList;
            if (!string.IsNullOrEmpty(macs) && !string.IsNullOrEmpty(macAddr))
            {
                macs = macs.Replace("-", ":").ToLower();
                foreach (var ipa in macAddr.Split('|'))
                {
                    if (macs.Contains(ipa.ToLower()))
                    {
                        macsFlag = true;
                        break;

                    }
                }

                if (!macsFlag)
                {
                    loginErr = CESEnum_LoginErrResult.kLoginMacNotValid;
                    SetErr((int)CESEnum_ErrUserDefine.ErrLoginIpNotValid);
                    return false;
                }
            }


            

            // Accounts whose registration audit failed cannot log in.
            if (user.RegState == (int)CESEnum_RegisterState.audFaile)
            {
                loginErr = CESEnum_LoginErrResult.kLoginAcctCanNotUse;
                SetErr((int)CESEnum_ErrUserDefine.ErrLoginCanNotUse, loginName);                
                return false;
            }


            // A locked account is unlocked automatically once SleepMn reaches the configured
            // LoginSleepMn. Linked users read that setting from ESSystem and others from the login
            // database. With a setting of 30, a SleepMn of 45 unlocks and continues, a SleepMn of
            // 10 stays locked, and a setting of 0 never auto-unlocks.
            int accState = user.AccState;
            if (accState == (int)CESEnum_UserAccState.sLocked)
            {
                int loginSleepMn = getLoginSleepMn(user.LinkId > 0 ? "ESSystem" : db);

                if (loginSleepMn == 0 || user.SleepMn < loginSleepMn)
                {
                    SetErr((int)CESEnum_ErrUserDefine.ErrLoginAcctLocked);                    
                    return false;
                }
                else
                {
                    if (user.LinkId > 0)
                    {
                        u.UnlockGlobalUser(user.Id, user.Login);
                    }

                    u.UnlockUser(user.Id);
                }
            }
            else if (accState == (int)CESEnum_UserAccState.sNoUse)
            {
                loginErr = CESEnum_LoginErrResult.kLoginAcctCanNotUse;
                SetErr((int)CESEnum_ErrUserDefine.ErrUserCanNotUse, loginName);
                return false;
            }



            CESEnum_UserType userType = user.UType;
            string dn = user.LdDn;
            string ldomain = user.Domain;
            DateTime changePwdDay = user.PwdDate;


            // notVerifyPwd skips every check below: password, expiry, SMS, email and directory
            // binding.
            if (verifyLvl == PwdCheckType.notVerifyPwd)
            {
            }
            else
            {
               
                
                    switch (userType)
                    {
                        case CESEnum_UserType.General:
                        case CESEnum_UserType.autoReg:
                            // In MD5 mode the client sends an MD5 value, which is compared
                            // case-insensitively with the expected value. That value is the MD5 of
                            // an empty string when no password is stored, the stored value itself
                            // when PwdType is IsMd5, and otherwise the SM4-decrypted PwdMd5SM4
                            // field.
                            if (verifyLvl == PwdCheckType.pwdIsMd5)
                            {
                                ///兼容原来的的md5方式加密密码，如网页上新增用户，都打上这个标记
                                string pwdMd5 = "";
                                if (String.IsNullOrEmpty(user.PwdSM3SM4))
                                {
                                    pwdMd5 = Pubfunc.MD5_Str("");
                                }
                                else if (user.PwdType == CESEnum_PwdType.IsMd5)
                                {
                                    pwdMd5 = user.PwdSM3SM4;
                                }
                                else
                                {
                                    if (string.IsNullOrEmpty(user.PwdMd5SM4))
                                    {
                                        pwdMd5 = Pubfunc.MD5_Str("");
                                    }
                                    else
                                    {
                                        pwdMd5 = DBHelper.DecryptSM4(user.PwdMd5SM4, "-+00 % 8Lo#09");
                                    }

                                }

                                

                                if (String.Compare(pwd, pwdMd5, true) == 0)
                                {
                                    //登录成功
                                }
                                else
                                {
                                    errTimes += 1;

                                    loginErr = CESEnum_LoginErrResult.kLoginPwdError;
                                    SetErr((int)CESEnum_ErrUserDefine.ErrLoginPwdErr);
                                    return false;
                                }
                            }
                            else if (verifyLvl == PwdCheckType.pwdIsSM3)
                            {
                                
                                // In SM3 mode the stored password must be of type IsSM3SM4 and is
                                // SM4-decrypted for the comparison. An empty stored password is
                                // treated as the SM3 of an empty string.
                                string pwdMd5 = "";
                                if (String.IsNullOrEmpty(user.PwdSM3SM4))
                                {
                                    pwdMd5 = DBHelper.SM3_Str("");
                                }
                                else
                                {
                                    if (user.PwdType != CESEnum_PwdType.IsSM3SM4)
                                    {
                                        loginErr = CESEnum_LoginErrResult.kLoginPwdTypeIsNotSm3;
                                        SetErr((int)CESEnum_ErrUserDefine.ErrLoginPwdErr);
                                        return false;
                                    }
                                   
                                        pwdMd5 = DBHelper.DecryptSM4(user.PwdSM3SM4, "-+00 % 8Lo#09");
                                    
                                }



                                if (String.Compare(pwd, pwdMd5, true) == 0)
                                {
                                    //登录成功
                                }
                                else
                                {
                                    errTimes += 1;

                                    loginErr = CESEnum_LoginErrResult.kLoginPwdError;
                                    SetErr((int)CESEnum_ErrUserDefine.ErrLoginPwdErr);
                                    return false;
                                }
                            }
                            else if(!user.VerifyPwd(pwd))
                            {
                                // Plain-text mode delegates to user.VerifyPwd; as in the two
                                // hashed modes, a mismatch adds one to errTimes for the caller's
                                // lock-out rule.
                                errTimes += 1;

                                loginErr = CESEnum_LoginErrResult.kLoginPwdError;
                                SetErr((int)CESEnum_ErrUserDefine.ErrLoginPwdErr);
                                return false;
                            }
                        

                        

                           

                            // A value of 0 disables expiry. With 90, a password whose PwdDate is
                            // 100 days ago fails with kLoginPwdExpired and sets pwdExpired for the
                            // client.
                            if (pwdExpireDays !=0)
                            {
                                if (changePwdDay.AddDays(pwdExpireDays) < DateTime.Today)
                                {
                                   

                                    pwdExpired = true;
                                    loginErr = CESEnum_LoginErrResult.kLoginPwdExpired;
                                    SetErr((int)CESEnum_ErrUserDefine.ErrUserPwdExpired);
                                    return false;
                                }
                            }

                            // SMS verification is a two-round exchange. Without a code, a new code
                            // is stored and sent and the method returns false with
                            // kloginNeedVerCode; the client then retries with verCode filled. If
                            // the home settings disable SMS, no code is needed.
                            if (user.SmsVerify)
                            {
                                if (!string.IsNullOrEmpty(verCode))
                                {
                                    if (!u.VerifyCode(loginName, verCode, ref loginErr))
                                    {
                                        SetErr(u.ErrNumber);
                                        return false;
                                    }
                                }
                                else
                                {

                                    CESTypeConnState tmpConnState = st;
                                    tmpConnState.db = db;

                                    // The home settings come from the per-instance cache, so the
                                    // first database they were loaded for is the one used.
                                    ESHome hp = GetHomeSetting(tmpConnState);
                                    if (hp.SmsVerify && hp.UseSms)
                                    {
                                        string phone = user.MobilePhone;
                                        if (string.IsNullOrEmpty(phone))
                                        {
                                            SetErr(ResourceExternal.LoadResString((int)CESEnum_ErrUserDefine.ErrLoginMobilePhoneBlank), CESEnum_ErrType.Customed);
                                            return false;
                                        }

                                        string vercode = "";
                                        // The code is stored for the settings' SmsValidPeriod
                                        // before it is queued. SendVerCode only records a queueing
                                        // failure in m_err, and the need-code error set next
                                        // replaces it.
                                        u.SetVerCode(loginName, hp.SmsValidPeriod, ref vercode);
                                        SendVerCode(user.Name, user.Id, phone, vercode, hp.SmsValidPeriod);

                                        loginErr = CESEnum_LoginErrResult.kloginNeedVerCode;
                                        SetErr((int)CESEnum_ErrUserDefine.kLoginNeedVerCode);//验证码发送成功
                                        return false;
                                    }

                                }
                            }

                            // Email verification follows the same two rounds as SMS, gated only on
                            // UseSmtp. The code validity also uses SmsValidPeriod.
                            if (user.EmailVerify)
                            {
                                if (!string.IsNullOrEmpty(verCode))
                                {
                                    if (!u.VerifyEmailCode(loginName, verCode, ref loginErr))
                                    {
                                        SetErr(u.ErrNumber);
                                        return false;
                                    }
                                }
                                else
                                {

                                    CESTypeConnState tmpConnState = st;
                                    tmpConnState.db = db;

                                    ESHome hp = GetHomeSetting(tmpConnState);
                                    if (hp.UseSmtp)
                                    {
                                        string email = user.Email;
                                        if (string.IsNullOrEmpty(email))
                                        {
                                            SetErr(ResourceExternal.LoadResString((int)CESEnum_ErrUserDefine.ErrLoginMobilePhoneBlank), CESEnum_ErrType.Customed);
                                            return false;
                                        }

                                    
                                        string vercode = "";
                                        u.SetEmailVerCode(loginName, hp.SmsValidPeriod, ref vercode);
                                   
                                        SendEmailVerCode(user.Name, user.Id, email, vercode, hp.SmsValidPeriod);


                                        loginErr = CESEnum_LoginErrResult.kloginNeedEmailVerCode;
                                        SetErr((int)CESEnum_ErrUserDefine.kLoginNeedEmailVerCode);//验证码发送成功
                                        return false;
                                    }

                                }
                            }
                        
                            break;
                        case CESEnum_UserType.DomainUser:
                            // Directory accounts are verified by binding with the password, so
                            // only plain-text verification (normal) is accepted, and an empty
                            // password is refused before any bind is attempted.
                            if (verifyLvl != PwdCheckType.normal)
                            {
                                loginErr = CESEnum_LoginErrResult.kLoginLdapUserPwdNoEnc;
                                SetErr((int)CESEnum_ErrUserDefine.ErrLdapUserPwdNoEnc);
                                return false;
                            }
                            if (string.IsNullOrEmpty(pwd))
                            {
                                loginErr = CESEnum_LoginErrResult.kLoginPwdError;
                                SetErr((int)CESEnum_ErrUserDefine.ErrLdapUserPwdNoEnc);
                                return false;
                            }

                            // ValidateDomainUser and ValidateLdapUser set their own errors in
                            // m_err on failure.
                            if (!ValidateDomainUser(ldomain, loginName, pwd))
                            {
                                return false;
                            }
                            break;
                        case CESEnum_UserType.ldapUser:
                            if (verifyLvl != PwdCheckType.normal)
                            {
                                loginErr = CESEnum_LoginErrResult.kLoginLdapUserPwdNoEnc;
                                SetErr((int)CESEnum_ErrUserDefine.ErrLdapUserPwdNoEnc);
                                return false;
                            }
                            if (string.IsNullOrEmpty(pwd))
                            {
                                loginErr = CESEnum_LoginErrResult.kLoginPwdError;
                                SetErr((int)CESEnum_ErrUserDefine.ErrLdapUserPwdNoEnc);
                                return false;
                            }

                            if (!ValidateLdapUser(dn, pwd, false, user.Login, db))
                            {
                                return false;
                            }
                            break;
                        // Any other user type is rejected without a loginErr reason, so the caller
                        // falls back to kLoginError.
                        default:
                            SetErr((int)CESEnum_ErrUserDefine.ErrLoginUserTypeNotKnown);
                            return false;


                    }
            }

        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        return true;
    }

    /// <summary>
    /// Reads LoginSleepMn from ES_GlobalSafe in the given database by temporarily pointing
    /// m_oConnState at it. Afterwards m_oConnState.db is always "ESSystem", whatever it held before
    /// the call.
    /// </summary>
    private int getLoginSleepMn(string selectedDb)
    {
        BOTable b = new BOTable();
        m_oConnState.db = selectedDb;
        b.Connect(m_oConnState);
        b.SetTableName("ES_GlobalSafe");
        b.AddField("LoginSleepMn", ESDataTypes.esLong);
        b.GetOne("");
        m_oConnState.db = "ESSystem";
        return b.GetFldValue<int>("LoginSleepMn");
    }

    /// <summary>
    /// Authenticates by opening a WinNT directory entry for the domain with domain\login and the
    /// password. It succeeds only if the entry has a name and at least one child with a non-null
    /// name can be enumerated, since enumerating forces the credential check.
    /// </summary>
    private Boolean ValidateDomainUser(string domain, string loginName, string pwd)
    {

        Boolean result = false;
        DirectoryEntry en = null;
        try
        {
            string th = domain;
            string tu = domain + "\\" + loginName;
            en = new DirectoryEntry("WinNT://" + th, tu, pwd);
            if (en == null || string.IsNullOrEmpty(en.Name))
            {
                result = false;
            }
            else
            {
                result= false;
                foreach (DirectoryEntry child in en.Children)
                {
                    if (child.Name != null)
                    {
                        result = true;
                        break;
                    }

                }

            }

            if (!result)
            {
                SetErr((int)CESEnum_ErrUserDefine.ErrLoginPwdErr);
                return false;
            }
        }
        catch (System.Runtime.InteropServices.COMException ce)
        {
            // One specific COM error code is reported with a customised, resource-loaded message
            // instead of the raw exception.
            if (ce.ErrorCode == -2147023688)
            {
                SetErr(ResourceExternal.LoadResString("R62406", "用户已过期"), CESEnum_ErrType.Customed);
            }
            else
            {
                SetErr(ce);
            }
            return false;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            //断网络连接
            if (en != null)
            {
                en.Close();
            }

            if (en != null)
            {
                en.Dispose();
            }
            // After the entry is closed, a hidden cmd process deletes all network connections with
            // net use. It is started and not waited for, and runs on success and failure alike.
            Process p = new Process();
            ProcessStartInfo psi = new ProcessStartInfo();
            psi.FileName = "cmd.exe";
            psi.Arguments = "/C net use * /del /y";
            psi.CreateNoWindow = true;
            psi.ErrorDialog = false;
            psi.RedirectStandardError = true;
            psi.RedirectStandardOutput = true;
            psi.UseShellExecute = false;
            psi.WindowStyle = ProcessWindowStyle.Hidden;
            p.StartInfo = psi;
            p.Start();
        }


        return true;

    }



    /// <summary>
    /// Loads LDAP settings from the home record of the given database and refuses if LDAP is
    /// disabled. It tries the Protocols-based bind first and falls back to the DirectoryEntry-based
    /// one. Users with a stored DN are searched by that DN; others are searched by LDLoginNameProp
    /// equal to the login name.
    /// </summary>
    private Boolean ValidateLdapUser(string dn, string pwd, Boolean byDN = false, string loginName = "", string db = "")
    {
        ESHomeRepo h = new ESHomeRepo();
        CESTypeConnState tmpConnState = m_oConnState;
        tmpConnState.db = db;
        h.Connect(tmpConnState);
        var si = h.GetOne(true);
        if (si == null)
        {
            SetErr(h.ErrInfo);
            return false;

        }
        if (!si.LDEnable)
        {
            SetErr(ResourceExternal.Name((int)CESEnum_ErrUserDefine.ErrLdapNotEnable), CESEnum_ErrType.Customed);
            return false;
        }

        string ldapHost="";
        // Port 389 is only an initial value, because it is overwritten from the settings.
        int ldapPort=389;
        string baseDN = "";
        String bindDN = "";
        String bindPwd = "";
        /// 获得LDAP相关信息
        ldapHost = si.LDHost;
        ldapPort = si.LDPort;
        baseDN = si.LDBaseDN;
        bindDN = si.LDBindDN;
        bindPwd = si.LDPasswd;


        Boolean forceAuth = false;

        Boolean ret = false;

        var errNumber = 0;
        if (byDN)
        {
            ret = Authenticate_LDAP3(ldapHost, ldapPort, baseDN, bindDN, bindPwd, "dn", dn, pwd,out errNumber, true);
            if (!ret)
            {
               ret = Authenticate_LDAP(ldapHost, ldapPort, baseDN, bindDN, bindPwd, "dn", dn, pwd,out errNumber, true);
            }
        }
        else
        {
            if (string.IsNullOrEmpty(dn))
            {
                ret = Authenticate_LDAP3(ldapHost, ldapPort, baseDN, bindDN, bindPwd, si.LDLoginNameProp, loginName, pwd, out errNumber, forceAuth);
                if (!ret)
                {
                   ret = Authenticate_LDAP(ldapHost, ldapPort, baseDN, bindDN, bindPwd, si.LDLoginNameProp, loginName, pwd, out errNumber, forceAuth);
                }
            }
            else
            {
                ret = Authenticate_LDAP3(ldapHost, ldapPort, baseDN, bindDN, bindPwd, "dn", dn, pwd, out errNumber, forceAuth);
                if (!ret)
                {
                    ret = Authenticate_LDAP(ldapHost, ldapPort, baseDN, bindDN, bindPwd, "dn", dn, pwd, out errNumber, forceAuth);
                }
            }


        }

        // On failure the error carries the LDAP error number from whichever attempt ran last.
        if (!ret)
        {
            SetErr((int)CESEnum_ErrUserDefine.ErrLdapLoginFail, errNumber.ToString());
            return false;
        }


        return true;

    }



    /// <summary>
    /// Binds with the service account, finds exactly one person or user entry, then rebinds with
    /// that entry's DN and the test password. The second Bind throws LdapException on bad
    /// credentials, and its code goes to ldapErrorNum. Other exceptions are rethrown with a
    /// localised message.
    /// </summary>
    private Boolean Authenticate_LDAP3(
           string ldapServerName,
           int LDAPPort,
           string strBaseDn,
           string strBindDn,
           string strBindPass,
           string strFilterAttr,
           string strDn,
           string strTestPass,
           out int ldapErrorNum,
           Boolean byDN=false
           )
    {
        // An empty search attribute throws at once, before ldapErrorNum is assigned.
        if (string.IsNullOrEmpty(strFilterAttr))
        {
            ThrowError(ResourceExternal.Name((int)CESEnum_ErrUserDefine.ErrLdapLoginNamePropBlank));
        }

        ldapErrorNum = 0;
        try
        {
            LdapConnection oLdapConnection = new LdapConnection(string.Format("{0}:{1}", ldapServerName, LDAPPort));
            oLdapConnection.SessionOptions.ProtocolVersion = 3;
            oLdapConnection.AuthType = AuthType.Basic;
            oLdapConnection.Credential = new NetworkCredential(strBindDn, strBindPass);
            oLdapConnection.Bind(); // 绑定管理员账户

            string userdn = "";
            // The login value is escaped before it is placed in the filter, so characters such as
            // * or parentheses cannot change the search.
            if (strFilterAttr != "dn")
            {

                SearchRequest request = new SearchRequest(strBaseDn, "(&(|(objectClass=person)(objectClass=user))(" + strFilterAttr + "=" + EscapeLdapFilterValue(strDn) + "))", System.DirectoryServices.Protocols.SearchScope.Subtree, new string[] { strFilterAttr });
                SearchResponse response = (SearchResponse)oLdapConnection.SendRequest(request);
               
                // Zero or multiple matches both fail with the fixed number 0x20d and no bind
                // attempt.
                if (response.Entries.Count != 1)
                {
                    ldapErrorNum = 0x20d;
                    return false;
                }

                SearchResultEntry entry = response.Entries[0];
                userdn =entry.DistinguishedName;
            }
            else
            {
                SearchRequest request = new SearchRequest(strDn, "(objectClass=person)", System.DirectoryServices.Protocols.SearchScope.Base, new string[] { strFilterAttr });
                SearchResponse response = (SearchResponse)oLdapConnection.SendRequest(request);

                if (response.Entries.Count != 1)
                {
                    ldapErrorNum = 0x20d;
                    return false;
                }
                // With byDN set, finding the entry by its DN is the whole result and no password
                // bind takes place.
                if (byDN)
                {
                    return true;
                }
                userdn = strDn;
            }

            // 重设指定用户的属性
            oLdapConnection.Credential = new NetworkCredential(userdn, strTestPass);
            oLdapConnection.Bind(); // 绑定指定用户(验证并登录)
            return true;
        }
        catch (LdapException ex)
        {
            ldapErrorNum = ex.ErrorCode;
            return false;
        }
        catch (Exception e)
        {
            // A message containing "对象不存在" is reported as a missing user DN; anything else is
            // reported as an LDAP server access error with the original message.
            string msg;
            if (e.Message.Contains("对象不存在"))
            {
                msg = ResourceExternal.LoadResString("62404", "用户DN不存在");
            }
            else
            {
                msg = ResourceExternal.LoadResString("62405", "访问LDAP服务器出错：") + e.Message;
            }
            throw new Exception(msg);
        }

    }

    /// <summary>
    /// Fallback using System.DirectoryServices: it searches under the base DN, or at the given DN,
    /// with the bind account and takes the DN of the single match. It then repeats a search under
    /// that DN with the user's password; FindOne performs the bind that verifies it.
    /// </summary>
    private Boolean Authenticate_LDAP(string domain, int port, string strBaseDn, string strBindDn, string strBindPass, string strFilterAttr, string strDn, string strTestPass, out int ldapErrorNum, Boolean byDN=false)
    {
        DirectoryEntry oADObject = new DirectoryEntry();
        DirectorySearcher oSearcher = new DirectorySearcher();
        ldapErrorNum = 0;

        try
        {
            oADObject.Username = strBindDn;
            oADObject.Password = strBindPass;
            oADObject.AuthenticationType = AuthenticationTypes.None;
            oSearcher.SearchRoot = oADObject;
            //            ' 根据过滤属性:login替换,查找该属性值(login)的对象,获取其DN:n替换
            //            ' 该name可能被更改,使用别名:v替换
            string tmpDn = "";

            if (strFilterAttr != "dn")
            {
                oADObject.Path = string.Format("LDAP://{0}:{1}/{2}", domain, port, strBaseDn);

                oSearcher.Filter = "(&(|(objectClass=person)(objectClass=user))(" + strFilterAttr + "=" + EscapeLdapFilterValue(strDn) + "))";
            }
            else
            {
                tmpDn = strDn;
                oADObject.Path = string.Format("LDAP://{0}:{1}/{2}", domain, port, strDn);

                oSearcher.Filter = "(objectClass=person)";
            }
            // As in the Protocols version, anything but exactly one match fails with 0x20d.
            SearchResultCollection dnCollection = oSearcher.FindAll();

            if (dnCollection.Count != 1)
            {
                ldapErrorNum = 0x20d;
                return false;
            }

            string ADsPath = "";
            ResultPropertyCollection rp = dnCollection[0].Properties;
            foreach (string a in rp.PropertyNames)
            {
                if (a.ToLower() == "distinguishedname")
                {
                    tmpDn = rp[a][0].ToString();

                    break;
                }
                if (a.ToLower() == "adspath")
                {
                    ADsPath = rp[a][0].ToString();
                }
            }

            if (tmpDn == "" && ADsPath != "")
            {
                tmpDn = ADsPath.Replace(string.Format("LDAP://{0}:{1}/", domain, port), "");
            }


            oADObject.Path = string.Format("LDAP://{0}:{1}/{2}", domain, port, strBaseDn);
            //' 串联DN字符串为"LDAP://dn",重设指定用户的属性
            oADObject.Username = tmpDn;
            oADObject.Password = strTestPass;
            oADObject.AuthenticationType = AuthenticationTypes.None;

            oSearcher.SearchRoot = oADObject;

            //'返回true代表绑定成功,绑定过程即为验证并登录过程
            SearchResult xss = oSearcher.FindOne();

            return true;
        }
        catch (LdapException he)
        {
            ldapErrorNum = he.ErrorCode;
            return false;
        }
        catch (Exception e)
        {
            string msg;
            if (e.Message.Contains("对象不存在"))
            {
                msg = "用户DN不存在";
            }
            else
            {
                msg = "访问LDAP服务器出错：" + e.Message;
            }
            throw new Exception(msg);
        }
    }

    /// <summary>
    /// Escapes the characters that RFC 4515 reserves in LDAP filter values. For example, a*b
    /// becomes a\2ab. Null or empty input is returned unchanged.
    /// </summary>
    private static string EscapeLdapFilterValue(string value)
    {
        if (string.IsNullOrEmpty(value))
        {
            return value;
        }

        StringBuilder sb = new StringBuilder();
        foreach (char ch in value)
        {
            switch (ch)
            {
                case '\\':
                    sb.Append("\\5c");
                    break;
                case '*':
                    sb.Append("\\2a");
                    break;
                case '(':
                    sb.Append("\\28");
                    break;
                case ')':
                    sb.Append("\\29");
                    break;
                case '\0':
                    sb.Append("\\00");
                    break;
                default:
                    sb.Append(ch);
                    break;
            }
        }
        return sb.ToString();
    }

    /// <summary>
    /// Compares the Version in the login database's ES_HomeInfo with the Version in ESSystem's
    /// ES_SysInfo and throws if one is lower or higher. Missing rows or read failures also throw or
    /// return false.
    /// </summary>
    private Boolean ckdba(string db,ref CESEnum_LoginErrResult loginErr)
    {
        
        // Set first so that any throw below leaves a database-version reason for the caller; only
        // a passing check resets it to kLoginNoError.
        loginErr = CESEnum_LoginErrResult.kLoginDbVersionError;

       
            string dbVersion = "";

            BOTable b = new BOTable();

            b.Connect(st,db);
            b.SetTableName("ES_HomeInfo");

            b.AddField("Version", ESDataTypes.esString);

            if (!b.GetOne(""))
            {
                ThrowError(b.ErrInfo);
            }

            if (b.RecordNum == 0)
            {
                SetErr((int)CESEnum_ErrUserDefine.ErrSysSettingNotExists);
                return false;
            }
            else
            {
                dbVersion = b.GetFldText("Version");
            }


            string sysVersion = "";

            b = new BOTable();
            b.SetTableName("ES_SysInfo");
            b.Connect(st, "ESSystem");

            b.AddField("Version", ESDataTypes.esString);
            if (!b.GetOne(""))
            {
                ThrowError(b.ErrInfo);
            }
            if (b.RecordNum == 0)
            {
                ThrowError((int)CESEnum_ErrUserDefine.ErrSysSettingNotExists);
                return false;
            }
            

            sysVersion = b.GetFldText("Version");
            

            // Versions that differ but cannot be compared, such as ones with fewer than two dot
            // parts, make both verlt and vergt false and therefore pass.
            if (dbVersion != sysVersion)
            {

                if (verlt(dbVersion, sysVersion))
                {
                    ThrowError((int)CESEnum_ErrUserDefine.ErrDbVerLowerThanClnVer, dbVersion, sysVersion);
                }                
                else if (vergt(dbVersion, sysVersion))
                {
                    ThrowError((int)CESEnum_ErrUserDefine.ErrDbVerHigherThanClnVer, dbVersion, sysVersion);
                }

            }
            loginErr = CESEnum_LoginErrResult.kLoginNoError;
        
        
        return true;
    }

    /// <summary>
    /// These four helpers map f_vercompare codes to a boolean result: 1 means v1 is lower, 2 means
    /// higher and 0 means equal, while -1 makes every helper false.
    /// </summary>
    public Boolean verlt(string v1, string v2)
    {
        int result = f_vercompare(v1, v2);
        return result == 1;
    }
    public Boolean verle(string v1, string v2)
    {
        int result = f_vercompare(v1, v2);
        return (result == 0) | (result == 1);
    }
    public Boolean vergt(string v1, string v2)
    {
        int result = f_vercompare(v1, v2);
        return result == 2;
    }
    public Boolean verge(string v1, string v2)
    {
        int result = f_vercompare(v1, v2);
        return (result == 0) | (result == 2);
    }

    /// <summary>
    /// Returns -1 if either version is empty or has fewer than two dot parts, and 0 for identical
    /// strings. Otherwise parts are compared in order as integers through Pubfunc.ToInt.
    /// </summary>
    private int f_vercompare(string v1, string v2)
    {
        if (v1 == "" | v2 == "")
        {
            return -1;
        }

        string[] v1p = v1.Split('.');
        string[] v2p = v2.Split('.');

        if (v1p.Length < 2 || v2p.Length < 2) return -1;

        if (v1 == v2)
            return 0;
        int maxLen;
        if (v1p.Length > v2p.Length)
        {
            maxLen = v1p.Length;
        }
        else
        {
            maxLen = v2p.Length;
        }

        for (int I = 0; I < maxLen; I++)
        {
            // When one version runs out of parts first, it counts as lower. For example, "1.2"
            // against "1.2.1" returns 1 at the third part.
            if (v1p.Length < I + 1)
                return 1;
            if (v2p.Length < I + 1)
                return 2;


            if (Pubfunc.ToInt(v1p[I]) < Pubfunc.ToInt(v2p[I]))
            {
                return 1;
            }                
            if (Pubfunc.ToInt(v1p[I]) > Pubfunc.ToInt(v2p[I]))
            {
                return 2;
            }
        }
        // Strings that differ but whose parts convert to equal integers end here as equal.
        return 0;
    }


    /// <summary>
    /// Accepts loginAddtional only when it is XML whose first Param element has the name loginName
    /// and a value equal to the login name, ignoring case. The parameter error is preset so that
    /// every false return, including a parse failure, leaves an error in m_err; success clears it.
    /// </summary>
    private Boolean validateLoginAddtional(CESTypeConnApplyInfo connApplyInfo)
    {
        

        SetErr((int)CESEnum_ErrUserDefine.ErrLoginAddtionalParam);
        //目前只支持扫码登录时客户端传participants方式
        try
        {
            XmlDocument js = new XmlDocument();
            js.LoadXml(connApplyInfo.loginAddtional);
            XmlElement e = (XmlElement)js.SelectSingleNode("//Param");
            if (e == null)
            {
                return false;
            }

            var value = e.GetAttribute("value");

            if (e.GetAttribute("name") == "loginName")
            {
                if (value.ToUpper() == connApplyInfo.loginName.ToUpper())
                {
                    m_err.Reset();
                    return true;
                }
                else
                {
                    SetErr((int)CESEnum_ErrUserDefine.ErrLoginNameNotSame);
                    return false;
                }
            }

            return false;

        }
        catch (Exception)
        {
            return false;
        }
        

    }

    /// <summary>
    /// Returns true when fingerprint login is enabled and at least one template was found. It
    /// appends the templates to tpl and the matching user ids to uids, one id per template, so the
    /// two lists stay aligned, and sets kLoginNeedFp. It throws ErrLoginNotBindFp if eligible users
    /// have no templates.
    /// </summary>
    private Boolean verifyFp(ref string tpl,ref string uids, CESTypeConnState cs, string loginName, Boolean nameErr, string pwd, ref CESEnum_LoginErrResult loginErr)
    {
        ESHome hS = GetHomeSetting(cs);
        if (!hS.UseFingerPrint)
        {
            return false;
        }


        Boolean fpFind = false;


        BOTable cl = new BOTable();
        cl.Connect(cs);
        cl.SetTableName("ES_v_User");
        cl.AddField("UserId", ESDataTypes.esLong);
        cl.AddField("FpTemplate1", ESDataTypes.esString);
        cl.AddField("FpTemplate2", ESDataTypes.esString);
        cl.AddField("LoginCheckType", ESDataTypes.esString);
        cl.AddField("UserLogin", ESDataTypes.esString);

        // With no login name, every user with a check type filtered by "like" on 2 is a candidate,
        // so the client can identify the user from the fingerprint alone.
        if (string.IsNullOrEmpty(loginName))
        {
            cl.SetFilter("LoginCheckType", "2", "like");
            cl.GetList(false, "UserId,LoginCheckType,FpTemplate1,FpTemplate2");
            fpFind = true;
        }
        else if (nameErr ||  (loginErr != CESEnum_LoginErrResult.kLoginUserNotExists && string.IsNullOrEmpty(pwd)))
        {

            // A named user is considered only after a password-only rejection, or when the user
            // exists and no password was sent. The user's comma-separated check types must include
            // 1 or 2.
            cl.SetFilter("UserLogin", loginName);
            cl.GetOne("UserId,LoginCheckType,FpTemplate1,FpTemplate2");
            var s = cl.GetFldText("LoginCheckType");
            if (Pubfunc.f_itemExists("1", s, ",") || Pubfunc.f_itemExists("2", s, ",") )
            {
                fpFind = true;
            }

        }

        if (!fpFind)
        {
            return false;
        }

        if (cl.RecordNum <= 0)
        {
            return false;
        }

        string tpt1;

        // A user with both templates contributes two entries and their id twice.
        for (int I = 0; I < cl.RecordNum; I++)
        {
            tpt1 = cl.GetFldText("FpTemplate1",I);
            if (!string.IsNullOrEmpty(tpt1))
            {
                Pubfunc.f_appItemToList(tpt1, ref tpl);

                int uid = cl.GetFldValue<int>("UserId", I);
                Pubfunc.f_appItemToList(uid.ToString(), ref uids);


            }

            tpt1 = cl.GetFldText("FpTemplate2",I);
            if (!string.IsNullOrEmpty(tpt1))
            {

                Pubfunc.f_appItemToList(tpt1, ref tpl);

                Pubfunc.f_appItemToList(cl.GetFldValue<int>("UserId",I).ToString(), ref uids);

            }
        }


        


        if (!string.IsNullOrEmpty(tpl))
        {
            loginErr = CESEnum_LoginErrResult.kLoginNeedFp;
            return true;//需要验证指纹
        }
        else
        {
            ThrowError((int)CESEnum_ErrUserDefine.ErrLoginNotBindFp);
            return false;
        }

    }
  

    /// <summary>
    /// Queues a verification SMS in ESSystem with priority 6 and waiting state for later delivery.
    /// The text comes from the verify template, using the login title, or a resource string when
    /// the title is empty. A queueing failure is only recorded in m_err and not thrown.
    /// </summary>
    public void SendVerCode(string userName, int userId, string mobilePhone, string verCode, int validPeriod)
    {
        CESType_SmSend s = new CESType_SmSend();


        ESSmsQ es = new ESSmsQ();
        
        CESTypeConnState tmpConnState = m_oConnState;
        tmpConnState.db = "ESSystem";
        es.Connect(tmpConnState);


        cESSysSetting ss;
        ESSysSettingRepo es2 = new ESSysSettingRepo();
        es2.Connect(tmpConnState);
        ss = es2.GetOption();
        var appName=ss.LoginTitle;

        ESSmsSettingRepo es3 = new ESSmsSettingRepo();
        es3.Connect(tmpConnState);
        string smText = es3.MakeSmsTxt((int)CESEnum_SmTxtTempType.smTypeIsVerify, appName == ""?ResourceExternal.LoadResString("R21216"):appName, verCode, validPeriod, tmpConnState.loginInfo.appName);
        if (string.IsNullOrEmpty(smText))
        {
            ThrowError(es3.ErrInfo);
        }

        s.AppId = m_oConnState.loginInfo.appId;
        s.MobilePhone = mobilePhone;
        s.Pri = 6;
        s.UserId = userId;
        s.SmText = smText;
        s.SmType = CESEnum_SmType.smVerify;
        s.State = CESEnum_SmState.smwait;
        s.UserName = userName;
        s.CreTime = DateTime.Now;
        if (!es.Push(s))
        {
            SetErr(es.ErrInfo);
        }

    }

    /// <summary>
    /// Builds the email subject and body from resource templates, then sends on a new thread, so
    /// the login reply does not wait for SMTP. Any failure in that thread is not reported back to
    /// the caller.
    /// </summary>
    public void SendEmailVerCode(string userName, int userId, string email, string verCode, int validPeriod)
    {

        ESSysSettingRepo essysRepo = new ESSysSettingRepo();
        essysRepo.Connect(st);
        cESSysSetting s = essysRepo.GetOption();
        var appName = s.LoginTitle;

        string smText = ResourceExternal.ErrMsg2((int)CESEnum_ErrUserDefine.ErrLoginEmailSendCode, appName==""? ResourceExternal.LoadResString("R21216"): appName, verCode, validPeriod.ToString());

        var subject = ResourceExternal.ErrMsg2((int)CESEnum_ErrUserDefine.ErrLoginEmailSendSubject, appName == "" ? ResourceExternal.LoadResString("R21216") : appName);


        Thread de = new Thread(new ParameterizedThreadStart(SendEmail));
        var sendmail = new CESType_mail();
        sendmail.MailTo = email;
        sendmail.Subject = subject;
        sendmail.Body = smText;

        de.Start(sendmail);

    }

    /// <summary>
    /// Thread entry point for SendEmailVerCode. Anything other than a CESType_mail is ignored, and
    /// the mail is sent through ESMailQ connected to ESSystem.
    /// </summary>
    public void SendEmail(object  _mail)
    {

        CESType_mail mail = _mail as CESType_mail;
        if (mail == null)
        {
            return;
        }
        ESMailQ es = new ESMailQ();

       
        es.Connect(st, "ESSystem");
        es.SendOneEmail(mail.MailTo, mail.Subject, mail.Body);

    }

    /// <summary>
    /// Loads the home settings once per instance and throws if none can be read.
    /// </summary>
    private ESHome GetHomeSetting(CESTypeConnState tmpConnState)
    {
        if (m_HomeSettingTmp != null)
        {
            return m_HomeSettingTmp;
        }

        
            ESHomeRepo h = new ESHomeRepo();
            h.Connect(tmpConnState);
            m_HomeSettingTmp= h.GetOne();
            if (m_HomeSettingTmp == null)
            {
                ThrowError(h.ErrInfo);
            }
        
        return m_HomeSettingTmp;
        
    }



}
