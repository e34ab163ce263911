/*
 * Reads and updates rows of the ES_SesLog login-session table, and checks whether the database can
 * be reached. Each method builds fixed SQL and hands it to DBWrapper with an anonymous object or
 * the model as the parameter source. Errors never reach the caller: they are logged through
 * LogHelper and turned into a null result or an error string. TestConnect can replace the shared
 * DBFactory.QZConnStr, so a call with a server and user changes the connection that every later
 * query uses.
 */
using System;
using MiviBex.Model;
using MiviBex.Common;

using System.Data.SqlClient;
using MiviBex.DAL;

namespace MiviBex.DAL
{
    /// <summary>
	/// ES_SesLog数据访问类
	/// </summary>
    public class ES_SesLogDAL
    {
         /// <summary>
        /// 获取登陆会话.
        /// </summary>
        public static ES_SesLogModel GetByAuthToken(string authToken)
        {
            // WITH(NOLOCK) reads without taking shared locks, so a session row still being written
            // by another transaction can be returned.
            string strSql = "SELECT	[SesId],[UserId],[LogTime],[LastRenewTime],[ExpireTime]	,[AuthToken],[SysIp],[UserIp]	,[StayWin],[State],[UserName],[UserRealName]	,[UserTypeId],[Typ],[DType],[LoginTimes]	,[DeptName],[ExpireTimeView],[IsAdmin]	,[FWUrl],[TopWin],[DeptId] FROM [ES_SesLog] WITH(NOLOCK)	WHERE [AuthToken]=@AuthToken";
            try
            {
                return DBWrapper.GetModel<ES_SesLogModel>(strSql, "", new { AuthToken = authToken });
            }
            catch (Exception ex)
            {
                // The exception is swallowed, so a null result means either that no session has
                // this token or that the query failed.
                LogHelper.Error("ES_SesLogDAL.GetByAuthToken", ex);
            }
            return null;
        }

        /// <summary>
        /// 根据主键获取.
        /// </summary>
        public static ES_SesLogModel GetBySesId(string sesId, ref string errMsg)
        {
            string strSql = "SELECT	[SesId],[UserId],[LogTime],[LastRenewTime],[ExpireTime]	,[AuthToken],[SysIp],[UserIp]	,[StayWin],[State],[UserName],[UserRealName]	,[UserTypeId],[Typ],[DType],[LoginTimes]	,[DeptName],[ExpireTimeView],[IsAdmin]	,[FWUrl],[TopWin],[DeptId] FROM [ES_SesLog] WITH(NOLOCK)	WHERE [SesId]=@SesId";
            try
            {
                return DBWrapper.GetModel<ES_SesLogModel>(strSql, "", new { SesId = sesId });
            }
            catch (Exception ex)
            {
                // errMsg is written only on failure; on success or a missing row it keeps whatever
                // value the caller passed in.
                errMsg = ex.Message;
                LogHelper.Error("ES_SesLogDAL.GetBySesId(sesId=" + sesId, ex);
            }
            return null;
        }

        /// <summary>
        /// 更新登陆会话.
        /// </summary>
        public static ES_SesLogModel Update(ES_SesLogModel session)
        {
            // A row is changed only when both SesId and AuthToken match, so a stale token cannot
            // overwrite a session. UserId, LogTime, AuthToken, SysIp and UserIp are never updated
            // here.
            string sql = @"UPDATE	[ES_SesLog] SET	[LastRenewTime]=@LastRenewTime,[ExpireTime]=@ExpireTime	,[StayWin]=@StayWin,[State]=@State 	,[UserName]=@UserName,[UserRealName]=@UserRealName,[UserTypeId]=@UserTypeId	,[Typ]=@Typ,[DType]=@DType,[LoginTimes]=@LoginTimes,[DeptName]=@DeptName	,[ExpireTimeView]=@ExpireTimeView,[IsAdmin]=@IsAdmin,[FWUrl]=@FWUrl	,[TopWin]=@TopWin ,[DeptId]=@DeptId 	WHERE [SesId]=@SesId AND [AuthToken] =@AuthToken ";
            
            try
            {
                // The session object itself is the parameter source, so each @Name binds to the
                // session property of the same name.
                return DBWrapper.GetModel<ES_SesLogModel>(sql, "", session);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_SesLogDAL.Update(session.SesId=" + session.SesId, ex);
            }
            return null;
        }

        public static string TestConnect(string server="",string uid="",string pwd="")
        {
            // The connection string is replaced only when both server and uid are non-blank; an
            // empty pwd is still accepted.
            if (!string.IsNullOrWhiteSpace(server) && !string.IsNullOrWhiteSpace(uid))
            {
                // For server "db1", uid "u1", pwd "p1" this gives "Server=db1;UId=u1;Pwd=p1".
                DBFactory.QZConnStr = @"Server=" + server + ";UId=" + uid + ";Pwd=" + pwd;
            }
            string strSql = "SELECT [SesId],[UserId],[LogTime],[LastRenewTime],[ExpireTime]	,[AuthToken],[SysIp]	,[UserIp],[StayWin],[State],[UserName],[UserRealName]	,[UserTypeId],[Typ],[DType],[LoginTimes],[DeptName],[ExpireTimeView]	,[IsAdmin],[FWUrl],[TopWin],[DeptId] FROM [ES_SesLog] WITH(NOLOCK) ";
            string errMsg = "";
            try
            {
                // The result is discarded; the query only shows whether a connection and read
                // succeed.
                DBWrapper.GetModel<ES_SesLogModel>(strSql, "", null);
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                LogHelper.Error("ES_SesLogDAL.TestConnect ", ex);
            }
            // An empty string means the test query ran without an exception; otherwise the
            // exception message is returned.
            return errMsg;
        } 

    }
}
