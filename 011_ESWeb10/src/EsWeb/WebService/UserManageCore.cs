/*
 * Carries out user-management requests given as JSON, applying each change to every application
 * database. Each public operation parses a UMInput, asks GetAllAppDb for the comma-separated
 * database list, and then, for each database, opens its own repository through GetSt and records a
 * success or failure line; a failure in one database is noted and the loop goes on. The collected
 * lines, joined by "|", go into the reply that CreateResponse builds, whose status is E when
 * anything failed, and each request and reply is written to the shared log.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Resources;
using CLDBCommon;

namespace EsWeb.WebService
{
    public class UserManageCore
    {
        private static Dictionary<String, CESTypeConnState?> g_st = new Dictionary<string, CESTypeConnState?>();
        /// <summary>
        /// The path is fixed when the type is initialized, in the same form as Log's default, so
        /// every call is written to the file dated by that moment.
        /// </summary>
        public static Log log = new Log(AppDomain.CurrentDomain.BaseDirectory + "/log/Log_" + DateTime.Now.ToString("yyyyMMdd") + ".txt");
        /// <summary>
        /// Each Util.GetString call below passes this manager, a resource key and a default text.
        /// </summary>
        private ResourceManager mRm = Resources.res.ResourceManager;

        public UserManageCore()
        {
        }

        /// <summary>
        /// Points the state from Models.StateManager.StaticConn at the given database with user id
        /// 1 and returns it; each Connect call fetches it anew for its own database.
        /// </summary>
        private CESTypeConnState GetSt(string db)
        {
            CESTypeConnState st = Models.StateManager.StaticConn;
            st.db = db;
            st.loginInfo.userId = 1;
            return st;
        }

        /// <summary>
        /// Reads the application database list from ESSystem and merges in the names from the
        /// WSUserManageIncludeDb setting with Pubfunc.f_setMixed. Any repository error or an empty
        /// final list throws, and every public operation turns that into one failure message before
        /// touching any database.
        /// </summary>
        private string GetAllAppDb()
        {
            ESApplicationRepo repo = new ESApplicationRepo();
            repo.Connect(GetSt("ESSystem"), "", "");
            string sApps = repo.GetAllAppDb();
            if (repo.ErrNumber != 0)
            {
                throw new Exception(repo.ErrDescription);
            }

            // When the setting is empty the list from ESSystem is used as it is.
            string sDbExt = Util.GetSetting("WSUserManageIncludeDb", "");
            if (!string.IsNullOrEmpty(sDbExt))
            {
                sApps = Pubfunc.f_setMixed(sApps, sDbExt, ',');
            }
            if (string.IsNullOrEmpty(sApps))
            {
                throw new Exception(Util.GetString(mRm, "R83250", "没找到需要处理的数据库"));
            }
            return sApps;
        }

        #region update user data

        /// <summary>
        /// 新增用户
        /// </summary>
        /// <param name="json"></param>
        /// <returns></returns>
        public string AddUser(string json)
        {
            string result = "";
            DateTime startTime = DateTime.Now;
            // Left null until parsing succeeds, so CreateResponse can still build a reply, with
            // empty instId and attr1, when the JSON is unreadable.
            UMInput input = null;
            
            bool hasErr = false;
            try
            {
                // Malformed JSON throws and a body of null yields null; both end in the outer
                // catch.
                input = Newtonsoft.Json.JsonConvert.DeserializeObject<UMInput>(json);
                if (input == null)
                {
                    throw new Exception(Util.GetString(mRm, "R83251", "请求报文解析失败"));
                }
                string sApps = GetAllAppDb();
                // Names are split as written, with no trimming, and each one gets a separate pass.
                string[] dbArr = sApps.Split(',');

                string sErrMsg = "";

                for (int i = 0; i < dbArr.Length; i++)
                {
                    // Every error for one database lands in the catch below, so the next database
                    // is still tried; hasErr never resets, so one failure among three databases
                    // gives an E reply whose message holds two success lines and one failure line.
                    try
                    {
                        ESUserRepo repo = new ESUserRepo();
                        repo.Connect(GetSt(dbArr[i]), "", "");
                        // The full user list is needed only so GetNewName can avoid a name another
                        // login already uses.
                        ESUsers oUsers = repo.GetAll();
                        if (oUsers == null)
                        {
                            throw new Exception(repo.ErrDescription);
                        }

                        ESUser u = new ESUser();
                        u.Login = input.requestInfo.UserLogin;//!!!区分大小写！单元测试发现，V9.5支持用户账号中的大小写。
                        u.Name = GetNewName(input.requestInfo.UserName, u.Login, oUsers);
                        u.DispName = u.Name;
                        u.MobilePhone = input.requestInfo.MobilePhone;
                        u.Email = input.requestInfo.Email;
                        // Valid runs after the name is chosen and throws for an empty login or
                        // name, which is reported per database like any other error.
                        Valid(u);

                        // CheckUnique fills sErrMsg when it fails, and that text becomes the
                        // reported reason.
                        if (!repo.CheckUnique(u, ref sErrMsg))
                        {
                            throw new Exception(sErrMsg);
                        }
                        if (!repo.Save(ref u))
                        {
                            throw new Exception(repo.ErrDescription);
                        }
                        // Pubfunc.f_appItemToList adds the line to result with "|" as separator.
                        Pubfunc.f_appItemToList(string.Format(Util.GetString(mRm, "R83252", "用户 {0} 在数据库 {1} 中处理成功。"), input.requestInfo.UserLogin, dbArr[i]), ref result, "|", false);

                    }
                    catch (Exception ex)
                    {
                        // input is not null here, since the loop only runs after parsing
                        // succeeded.
                        Pubfunc.f_appItemToList(string.Format(Util.GetString(mRm, "R83253", "用户 {0} 在数据库 {1} 中处理失败：{2}"), input.requestInfo.UserLogin, dbArr[i], ex.Message), ref result, "|", false);
                        hasErr = true;
                    }
                } 
            }
            catch (Exception ex)
            {
                // Only failures before the loop reach here, as the loop body catches its own, so
                // result holds just this message.
                result = ex.Message;
                hasErr = true;
            }
            
            // The reply is built and logged on every path, with the raw request text and the
            // operation name in the log entry.
            string returnStr = CreateResponse(input, startTime, hasErr, result);
            log.log(string.Format(Util.GetString(mRm, "R83254", "调用接口:{0},请求:{1},返回:{2}"), "AddUser", json, returnStr));
            return returnStr;
        }
        


        /// <summary>
        /// 更新用户信息
        /// </summary>
        /// <param name="json"></param>
        /// <returns></returns>
        public string UpdateUser(string json)
        {
            // Same flow as AddUser, except that the user must already exist in each database and
            // the login itself is never changed.
            string result = "";
            DateTime startTime = DateTime.Now;
            UMInput input = null;
            bool hasErr = false;
            try
            {
                input = Newtonsoft.Json.JsonConvert.DeserializeObject<UMInput>(json);
                if (input == null)
                {
                    throw new Exception(Util.GetString(mRm, "R83251", "请求报文解析失败"));
                }
                string sApps = GetAllAppDb();

                string[] dbArr = sApps.Split(',');
                string sErrMsg = "";
                for (int i = 0; i < dbArr.Length; i++)
                {
                    try
                    {
                        ESUserRepo repo = new ESUserRepo();
                        repo.Connect(GetSt(dbArr[i]), "", "");
                        // Loaded here only so GetNewName can check the new name against other
                        // users.
                        ESUsers oUsers = repo.GetAll();
                        if (oUsers == null)
                        {
                            throw new Exception(repo.ErrDescription);
                        }

                        // Looked up by login; if absent, the repository's error text is reported
                        // for that database.
                        ESUser u = repo.GetOne(input.requestInfo.UserLogin, CESEnum_KeyName.esbylogin);
                        if (u == null)
                        {
                            throw new Exception(repo.ErrDescription);
                        }


                        // The stored login is passed, so the user's own current name is not
                        // treated as a clash and stays unchanged when resent.
                        u.Name = GetNewName(input.requestInfo.UserName, u.Login, oUsers);
                        u.MobilePhone = input.requestInfo.MobilePhone;
                        u.Email = input.requestInfo.Email;
                        Valid(u);

                        if (!repo.CheckUnique(u, ref sErrMsg))
                        {
                            throw new Exception(sErrMsg);
                        }

                        if (!repo.Save(ref u))
                        {
                            throw new Exception(repo.ErrDescription);
                        }
                        Pubfunc.f_appItemToList(string.Format(Util.GetString(mRm, "R83252", "用户 {0} 在数据库 {1} 中处理成功。"), input.requestInfo.UserLogin, dbArr[i]),  ref result, "|", false);

                    }
                    catch (Exception ex)
                    {
                        Pubfunc.f_appItemToList(string.Format(Util.GetString(mRm, "R83253", "用户 {0} 在数据库 {1} 中处理失败：{2}"), input.requestInfo.UserLogin, dbArr[i], ex.Message), ref result, "|", false);
                        hasErr = true;
                    }
                } 
            }
            catch (Exception ex)
            {
                result = ex.Message;
                hasErr = true;
            }

            string returnStr = CreateResponse(input, startTime, hasErr, result);
            log.log(string.Format(Util.GetString(mRm, "R83254", "调用接口:{0},请求:{1},返回:{2}"), "UpdateUser", json, returnStr));
            return returnStr;
        }
        


        /// <summary>
        /// 删除用户
        /// </summary>
        /// <param name="json"></param>
        /// <returns></returns>
        public string DeleteUser(string json)
        {
            // Removes the user by Id in each database; unlike add and update, no user list is
            // loaded and no name checks run.
            string result = "";
            DateTime startTime = DateTime.Now;
            UMInput input = null;
            bool hasErr = false;
            try
            {
                input = Newtonsoft.Json.JsonConvert.DeserializeObject<UMInput>(json);
                if (input == null)
                {
                    throw new Exception(Util.GetString(mRm, "R83251", "请求报文解析失败"));
                }
                string sApps = GetAllAppDb();

                string[] dbArr = sApps.Split(',');

                for (int i = 0; i < dbArr.Length; i++)
                {
                    try
                    {
                        ESUserRepo repo = new ESUserRepo();
                        repo.Connect(GetSt(dbArr[i]), "", "");

                        ESUser u = repo.GetOne(input.requestInfo.UserLogin, CESEnum_KeyName.esbylogin);
                        if (u == null)
                        {
                            throw new Exception(repo.ErrDescription);
                        }

                        if (!repo.Delete(u.Id))
                        {
                            throw new Exception(repo.ErrDescription);
                        }

                        Pubfunc.f_appItemToList(string.Format(Util.GetString(mRm, "R83252", "用户 {0} 在数据库 {1} 中处理成功。"), input.requestInfo.UserLogin, dbArr[i]), ref result, "|", false);

                    }
                    catch (Exception ex)
                    {
                        Pubfunc.f_appItemToList(string.Format(Util.GetString(mRm, "R83253", "用户 {0} 在数据库 {1} 中处理失败：{2}"), input.requestInfo.UserLogin, dbArr[i], ex.Message), ref result, "|", false);
                        hasErr = true;
                    }
                } 
            }
            catch (Exception ex)
            {
                result = ex.Message;
                hasErr = true;
            }
           
            
            string returnStr = CreateResponse(input, startTime, hasErr, result);
            
            log.log(string.Format(Util.GetString(mRm, "R83254", "调用接口:{0},请求:{1},返回:{2}"), "DeleteUser", json, returnStr));
            return returnStr;
        }
        

        /// <summary>
        /// 禁用用户
        /// </summary>
        /// <param name="json"></param>
        /// <returns></returns>
        public string DisableUser(string json)
        {
            // Looks up the user by login in each database and sets its state to stopped.
            string result = "";
            DateTime startTime = DateTime.Now;
            UMInput input = null;
            bool hasErr = false;
            try
            {
                input = Newtonsoft.Json.JsonConvert.DeserializeObject<UMInput>(json);
                if (input == null)
                {
                    throw new Exception(Util.GetString(mRm, "R83251", "请求报文解析失败"));
                }
               

                string sApps = GetAllAppDb();

                string[] dbArr = sApps.Split(',');
                for (int i = 0; i < dbArr.Length; i++)
                {
                    try
                    {
                        ESUserRepo repo = new ESUserRepo();
                        repo.Connect(GetSt(dbArr[i]), "", "");

                        ESUser u = repo.GetOne(input.requestInfo.UserLogin, CESEnum_KeyName.esbylogin);
                        if (u == null)
                        {
                            throw new Exception(repo.ErrDescription);
                        }

                        // The Id is passed as text, the form UpdateUserState takes.
                        if (!repo.UpdateUserState(u.Id.ToString(), CESEnum_UserState.stopped))
                        {
                            throw new Exception(repo.ErrDescription);
                        }
                        
                        Pubfunc.f_appItemToList(string.Format(Util.GetString(mRm, "R83252", "用户 {0} 在数据库 {1} 中处理成功。"), input.requestInfo.UserLogin, dbArr[i]), ref result, "|", false);

                    }
                    catch (Exception ex)
                    {
                        Pubfunc.f_appItemToList(string.Format(Util.GetString(mRm, "R83253", "用户 {0} 在数据库 {1} 中处理失败：{2}"), input.requestInfo.UserLogin, dbArr[i], ex.Message), ref result, "|", false);
                        hasErr = true;
                    }
                }
            }
            catch (Exception ex)
            {
                result = ex.Message;
                hasErr = true;
            }
            

            string returnStr = CreateResponse(input, startTime, hasErr, result);
            log.log(string.Format(Util.GetString(mRm, "R83254", "调用接口:{0},请求:{1},返回:{2}"), "DisableUser", json, returnStr));
            return returnStr;
        }
        

        /// <summary>
        /// 解禁用户
        /// </summary>
        /// <param name="json"></param>
        /// <returns></returns>
        public string EnableUser(string json)
        {
            // Mirror of DisableUser that sets the state back to normal.
            string result = "";
            DateTime startTime = DateTime.Now;
            UMInput input = null;
            bool hasErr = false;
            try
            {
                input = Newtonsoft.Json.JsonConvert.DeserializeObject<UMInput>(json);
                if (input == null)
                {
                    throw new Exception(Util.GetString(mRm, "R83251", "请求报文解析失败"));
                }
                string sApps = GetAllAppDb();

                string[] dbArr = sApps.Split(',');
                for (int i = 0; i < dbArr.Length; i++)
                {
                    try
                    {
                        ESUserRepo repo = new ESUserRepo();
                        repo.Connect(GetSt(dbArr[i]), "", "");

                        ESUser u = repo.GetOne(input.requestInfo.UserLogin, CESEnum_KeyName.esbylogin);
                        if (u == null)
                        {
                            throw new Exception(repo.ErrDescription);
                        }

                        if (!repo.UpdateUserState(u.Id.ToString(), CESEnum_UserState.normal))
                        {
                            throw new Exception(repo.ErrDescription);
                        }
                        
                        Pubfunc.f_appItemToList(string.Format(Util.GetString(mRm, "R83252", "用户 {0} 在数据库 {1} 中处理成功。"), input.requestInfo.UserLogin, dbArr[i]), ref result, "|", false);

                    }
                    catch (Exception ex)
                    {
                        Pubfunc.f_appItemToList(string.Format(Util.GetString(mRm, "R83253", "用户 {0} 在数据库 {1} 中处理失败：{2}"), input.requestInfo.UserLogin, dbArr[i], ex.Message), ref result, "|", false);
                        hasErr = true;
                    }
                }
            }
            catch (Exception ex)
            {
                result = ex.Message;
                hasErr = true;
            }
            

            string returnStr = CreateResponse(input, startTime, hasErr, result);
            log.log(string.Format(Util.GetString(mRm, "R83254", "调用接口:{0},请求:{1},返回:{2}"), "EnableUser", json, returnStr));
            return returnStr;
        }
        

        #endregion

        /// <summary>
        /// Wraps the outcome in UMOutput JSON: success gives returnStatus S, returnCode A0001 and
        /// Result "True", any error gives E, E0001 and "False". instId and attr1 are echoed from
        /// the request, or empty when it could not be parsed, and both times use millisecond
        /// precision.
        /// </summary>
        private string CreateResponse(UMInput input, DateTime startTime, bool hasErr, string msg)
        {
            UMOutput output = new UMOutput();
            output.esbInfo.instId = input != null ? input.esbInfo.instId : "";
            output.esbInfo.returnStatus = !hasErr ? "S" : "E";
            output.esbInfo.returnCode = !hasErr ? "A0001" : "E0001";
            output.esbInfo.returnMsg = !hasErr ? Util.GetString(mRm, "R83256", "处理成功") : Util.GetString(mRm, "R83255", "处理失败");
            output.esbInfo.requestTime = startTime.ToString("yyyy-MM-dd HH:mm:ss.fff");
            output.esbInfo.responseTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");
            output.esbInfo.attr1 = input != null ? input.esbInfo.attr1 : "";

            output.resultInfo.Result = !hasErr ? "True" : "False";
            output.resultInfo.Message = msg;

            // Serialized with Json.NET defaults, so values never set, such as attr2 and attr3,
            // appear as null.
            return Newtonsoft.Json.JsonConvert.SerializeObject(output);

        }

        /// <summary>
        /// 检验请求报文是否合法
        /// </summary>
        /// <param name="u"></param>
        private void Valid(ESUser u)
        {

            // Only login and name are required; phone and email may be empty.
            if (string.IsNullOrEmpty(u.Login))
            {
                throw new Exception(string.Format(Util.GetString(mRm, "R83257", "{0}不能为空。"), "UserLogin"));
            }
            if (string.IsNullOrEmpty(u.Name))
            {
                throw new Exception(string.Format(Util.GetString(mRm, "R83257", "{0}不能为空。"), "UserName"));
            }
        }

        /// <summary>
        /// Appends "1" until no user with a different login has the name, comparing both
        /// case-insensitively; e.g. if other logins own "abc" and "abc1", the result is "abc11".
        /// The user's own login never counts as a clash, so an unchanged name is kept.
        /// </summary>
        private string GetNewName(string userName, string userLogin, ESUsers oUsers)
        {
            foreach (var item in oUsers)
            {
                if(item.Name.ToLower() == userName.ToLower() && item.Login.ToLower() != userLogin.ToLower())
                {
                    //已存在
                    //其他账号已使用该名字，在名字后追加1，避免重名。
                    return GetNewName(userName + "1", userLogin, oUsers);
                }
            }
            return userName;
        }

        /// <summary>
        /// Builds an error reply for a refused request, with a message pointing to
        /// WebServiceConfig.config. Unlike the public operations it does not catch, so malformed
        /// JSON throws to the caller, and nothing is logged.
        /// </summary>
        internal string EnableErr(string json)
        {
            var input = Newtonsoft.Json.JsonConvert.DeserializeObject<UMInput>(json);
            return CreateResponse(input, DateTime.Now, true, Util.GetString(mRm, "R83258", "请检查WebServiceConfig.config，1、是否已开启WebService 功能。2、密码是否设置正确。"));
        }
      
        
    }



    /// <summary>
    /// Reply shape; Json.NET writes the field and property names as declared, so renaming one
    /// changes the JSON a caller receives.
    /// </summary>
    public class UMOutput
    {
        public esbInfo_Output esbInfo = new esbInfo_Output();
        public resultInfo resultInfo = new resultInfo();
    }

    public class esbInfo_Output
    {
        public string instId
        {
            get;
            set;
        }
        public string returnStatus
        {
            get;
            set;
        }
        public string returnCode
        {
            get;
            set;
        }
        public string returnMsg
        {
            get;
            set;
        }
        public string requestTime
        {
            get;
            set;
        }
        public string responseTime
        {
            get;
            set;
        }
        public string attr1
        {
            get;
            set;
        }
        public string attr2
        {
            get;
            set;
        }
        public string attr3
        {
            get;
            set;
        }
    }
    public class resultInfo
    {
        public string Result
        {
            get;
            set;
        }
        public string Message
        {
            get;
            set;
        }
    }



    /// <summary>
    /// Both parts are created up front, so a request that leaves out esbInfo or requestInfo still
    /// deserializes to empty objects instead of null.
    /// </summary>
    public class UMInput
    {
        public esbInfo_Input esbInfo = new esbInfo_Input();
        public requestInfo requestInfo = new requestInfo();
    }
    public class esbInfo_Input
    {
        public string instId
        {
            get;
            set;
        }
        public string requestTime
        {
            get;
            set;
        }
        public string attr1
        {
            get;
            set;
        }
        public string attr2
        {
            get;
            set;
        }
        public string attr3
        {
            get;
            set;
        }
    }
    /// <summary>
    /// UserLogin is the key used to find the user in every database.
    /// </summary>
    public class requestInfo
    {
        public string UserLogin
        {
            get;
            set;
        }
        public string UserName
        {
            get;
            set;
        }
        public string MobilePhone
        {
            get;
            set;
        }
        public string Email
        {
            get;
            set;
        }
        public string AccState
        {
            get;
            set;
        }
    }

}
