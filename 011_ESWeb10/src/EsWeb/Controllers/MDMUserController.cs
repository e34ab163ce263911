/*
 * Receives user-synchronisation messages from a master-data service bus and applies them to
 * existing user accounts in each application database. Add routes to Sync, which parses the JSON
 * body and checks the web-service configuration. It then loads the application list and, for every
 * database not excluded by configuration, updates the department, user type and account state of
 * users matched by login. Save failures are collected per user CODE across all databases and
 * turned into one result record per input record, with the request's envelope fields echoed back.
 * Query, Update and Delete return a fixed error envelope from MakeOutputJson, and the Test actions
 * send a sample request over HTTP through Call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Net;
using System.Web.Mvc;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

using CLDBCommon;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
    /// <summary>
    /// Query, Add, Update and Delete reply with a JSON string serialised from Models.MDMOutput, so
    /// failures reach the caller as an envelope with returnStatus "E" rather than as an HTTP error.
    /// </summary>
    public class MDMUserController : BaseApiController
    {
        /// <summary>
        /// 用户信息查询
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public string Query()
        {
            // Reads no data; the reply is always the "not implemented" error envelope built by
            // MakeOutputJson.
            return MakeOutputJson("GET");
        }
        /// <summary>
        /// 用户信息更新
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        [AllowAnonymous]
        public string Add()
        {
            // Marked AllowAnonymous; inside Sync the request is checked with
            // WebService.ServiceConfig.Config.Valid once the body has been parsed.
            return Sync();
        }
        /// <summary>
        /// 主数据系统没有删除用户的概念
        /// </summary>
        /// <returns></returns>
        [HttpDelete]
        public string Delete()
        {
            // Always answers with the "not implemented" error envelope for DELETE.
            return MakeOutputJson("DELETE");
        }
        /// <summary>
        //   用户信息更新
        /// </summary>
        /// <returns></returns>
        [HttpPut]
        public string Update()
        {
            // Always answers with the "not implemented" error envelope for PUT; updates arrive
            // through Add.
            return MakeOutputJson("PUT");
        }
        /// <summary>
        /// 用户信息同步
        /// </summary>
        /// <returns></returns>
        private string Sync()
        {
            // Progress messages are appended here with "->" between them; on failure the whole
            // trail is prefixed to the exception message, so the reply shows the last stage
            // reached.
            string sStep = "";
            // Stays null until deserialisation succeeds; the catch block uses this to decide
            // whether the request's envelope fields can be echoed.
            Models.MDMInputUser oInputData = null;
            Models.MDMOutput oOutputData = new Models.MDMOutput();
            string sInput = "";
            string sResult;
            // Start time for the elapsed seconds written to the success log entry.
            DateTime start = DateTime.Now;
            try
            {
                Pubfunc.f_appItemToList("调用用户同步接口，开始解析请求报文...", ref sStep, "->", false);
                sInput = Request.GetBody();
                // An empty body or a JSON null yields null here, which the next check turns into a
                // parse failure; malformed JSON throws and goes straight to the catch block.
                oInputData = JsonConvert.DeserializeObject<Models.MDMInputUser>(sInput);
                if (oInputData == null)
                    throw new Exception("请求报文解析失败");
                // Because this check runs after parsing, a configuration failure still returns
                // instId, target and requestTime copied from the request.
                if (!WebService.ServiceConfig.Config.Valid(Request))
                    throw new Exception(Util.GetString(Resources.res.ResourceManager, "R83258", "请检查WebServiceConfig.config，1、是否已开启WebService 功能。2、密码是否设置正确。"));
                
                Pubfunc.f_appItemToList("开始处理数据更新...", ref sStep, "->", false);
                // A missing level in this nested path raises an exception that the catch block
                // handles like any other failure.
                List<Models.MDMUser> coUsers = oInputData.requestInfo.ESB.DATA.DATAINFOS.DATAINFO;
                int iUsers = coUsers.Count;
                Pubfunc.f_appItemToList("需要处理的用户信息，共" + iUsers + "个...", ref sStep, "->", false);
                // A request with zero records is rejected by the else branch with its own message
                // instead of returning an empty result list.
                if (iUsers > 0)
                {
                    Pubfunc.f_appItemToList("获取连接信息...", ref sStep, "->", false);
                    // Connection details for the system database are fetched before any login,
                    // then used to load every application (account set).
                    CESTypeConnState oConnInfo = GetConnBeforeLogin("", 0, "ESSystem");
                    Pubfunc.f_appItemToList("获取账套信息...", ref sStep, "->", false);
                    ESApplicationRepo repoApp = new ESApplicationRepo();
                    repoApp.Connect(oConnInfo, "");
                    cESApplications oApps = repoApp.GetAll();
                    if (oApps == null)
                        throw new Exception(repoApp.ErrDescription);
                    int iRow = 0;
                    string sErrCode = "";
                    Dictionary<string, string> ERRORS = new Dictionary<string, string>();
                    // Comma-separated database names to skip, compared in lower case; with a
                    // setting of "db1,db2", an application whose Db is "DB2" is not updated.
                    string sNoUpdateDBs = Util.GetSetting("MDMExceptDBs", "").ToLower();
                    foreach (cESApplication oApp in oApps)
                    {
                        if (!Pubfunc.f_itemExists(oApp.Db.ToLower(), sNoUpdateDBs, ",")){
                            Pubfunc.f_appItemToList("开始更新[" + oApp.Db + "]数据库...", ref sStep, "->", false);
                            // The same connection state is reused for every application, with db
                            // and appId switched before each repository connects.
                            CESTypeConnState oConn = oConnInfo;
                            oConn.db = oApp.Db;
                            oConn.loginInfo.appId = oApp.AppId;
                            Pubfunc.f_appItemToList("获取部门信息...", ref sStep, "->", false);
                            ESDeptRepo repoDept = new ESDeptRepo();
                            repoDept.Connect(oConn, "");
                            ESDepts oDepts = repoDept.GetList(-1);
                            if (oDepts == null)
                                throw new Exception(repoDept.ErrDescription);
                            // The "_root" department id is the fallback for users whose DESC8 is
                            // empty or names no known department.
                            int iRootId = oDepts.Item("_root").Id;
                            ESUserRepo repoUser = new ESUserRepo();
                            repoUser.Connect(oConn, "");
                            // Users are loaded once per database and matched by the lower-cased
                            // DESC6 value as key.
                            ESUsers oUsers = repoUser.GetAll();
                            // Reset so that each database walks the full input list from the first
                            // record.
                            iRow = 0;
                            for (; iRow < iUsers; iRow++)
                            {
                                Models.MDMUser mdmUser = coUsers[iRow];
                                // Records with an empty DESC6 are ignored in every database and,
                                // having no error entry, are later reported as succeeded.
                                if (!string.IsNullOrEmpty(mdmUser.DESC6)){
                                    sErrCode = mdmUser.CODE;
                                    // A login not already present in this database is not created;
                                    // the record is skipped with no error recorded.
                                    if (oUsers.ContainsKey(mdmUser.DESC6.ToLower()))
                                    {
                                        ESUser oUser = oUsers.Item(mdmUser.DESC6.ToLower());
                                        oUser.UType = CESEnum_UserType.General;
                                        if (!string.IsNullOrEmpty(mdmUser.DESC8)){
                                            // DESC8 is used directly as the department key.
                                            ESDept oDept = oDepts.Item(mdmUser.DESC8);
                                            if (oDept != null){
                                                oUser.DeptId = oDept.Id;
                                            }
                                            else{
                                                oUser.DeptId = iRootId;
                                            }
                                        }
                                        else{
                                            oUser.DeptId = iRootId;
                                        }
                                        if (string.IsNullOrEmpty(mdmUser.DESC9)){
                                            oUser.AccState = (int)CESEnum_AccState.normal;
                                        }
                                        else{
                                            // Only "LOFF" in any letter case disables the account;
                                            // for example "loff" gives disable, while "ON" or any
                                            // other value gives normal.
                                            oUser.AccState = (mdmUser.DESC9.ToUpper() == "LOFF") ? (int)CESEnum_AccState.disable : (int)CESEnum_AccState.normal;
                                        }
                                        // A failed save does not stop the loop; its message is
                                        // stored under the record's CODE, and when the same CODE
                                        // fails in several databases, or several records share a
                                        // CODE, the messages are concatenated into one entry.
                                        if (!repoUser.Save(ref oUser)){
                                            ERRORS[mdmUser.CODE] = ERRORS.ContainsKey(mdmUser.CODE) ? ERRORS[sErrCode] += "用户[" + sErrCode + "]在账套[" + oApp.Db + "]中处理失败:" + repoUser.ErrDescription : "用户[" + sErrCode + "]在账套[" + oApp.Db + "]中处理失败:" + repoUser.ErrDescription;
                                        }
                                    }
                                }
                            }
                        }
                    }
                    // Second pass, in input order: each record gets SYNSTATUS "1" with the
                    // collected messages if its CODE has an error entry, otherwise "0".
                    iRow = 0;
                    for (; iRow < iUsers; iRow++)
                    {
                        Models.MDMUser mdmUser = coUsers[iRow];
                        Models.ResInfo oResult = new Models.ResInfo();
                        oResult.CODE = mdmUser.CODE;
                        oResult.UUID = mdmUser.UUID;
                        if (ERRORS.ContainsKey(mdmUser.CODE)){
                            oResult.SYNSTATUS = "1";
                            oResult.SYNRESULT = ERRORS[mdmUser.CODE];
                        }
                        else{
                            oResult.SYNSTATUS = "0";
                            oResult.SYNRESULT = "成功";
                        }
                        oOutputData.resultInfo.ESB.DATA.DATAINFOS.DATAINFO.Add(oResult);
                    }
                    // Per-record failures only set RESULT and DESC to error values; the envelope's
                    // returnStatus is still set to "S" after the try block.
                    oOutputData.resultInfo.ESB.RESULT = (ERRORS.Count <= 0) ? "S" : "E";
                    oOutputData.resultInfo.ESB.DESC = (ERRORS.Count <= 0) ? "处理成功" : "处理失败";
                    // PUUID is echoed from the request so the caller can pair the reply with its
                    // batch.
                    oOutputData.resultInfo.ESB.DATA.DATAINFOS.PUUID = oInputData.requestInfo.ESB.DATA.DATAINFOS.PUUID;
                }
                else
                    throw new Exception("请求报文中没有用户可供更新");
            }
            catch (Exception exp)
            {
                // Only when parsing succeeded can the request's identifiers be copied into the
                // error reply.
                if (oInputData != null){
                    oOutputData.esbInfo.instId = oInputData.esbInfo.instId;
                    oOutputData.esbInfo.target = oInputData.esbInfo.target;
                    oOutputData.esbInfo.requestTime = oInputData.esbInfo.requestTime;
                }
                oOutputData.esbInfo.returnStatus = "E";
                // Every failure in Sync uses the same return code; the cause is carried only in
                // returnMsg and DESC.
                oOutputData.esbInfo.returnCode = "A00002";
                oOutputData.esbInfo.returnMsg = sStep + exp.Message;
                oOutputData.esbInfo.responseTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");
                oOutputData.resultInfo.ESB.RESULT = "E";
                oOutputData.resultInfo.ESB.DESC = sStep + exp.Message;
                sResult = JsonConvert.SerializeObject(oOutputData);
                // The raw request body and the full reply are both logged, for failures and for
                // successes.
                Models.StateManager.log.log("----------调用MDMUser/Update失败----------，参数：" + sInput + "返回结果：" + sResult);
                return sResult;
            }
            // Reached only when the try block finished, so oInputData is non-null here.
            oOutputData.esbInfo.instId = oInputData.esbInfo.instId;
            oOutputData.esbInfo.returnStatus = "S";
            oOutputData.esbInfo.returnCode = "";
            oOutputData.esbInfo.returnMsg = "处理成功";
            oOutputData.esbInfo.target = oInputData.esbInfo.target;
            oOutputData.esbInfo.requestTime = oInputData.esbInfo.requestTime;
            oOutputData.esbInfo.responseTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");
            sResult = JsonConvert.SerializeObject(oOutputData);
            DateTime last = DateTime.Now;
            // Elapsed time from the start of parsing to serialisation of the reply, logged in
            // seconds.
            TimeSpan ts = last - start;
            Models.StateManager.log.log("----------调用MDMUser/Update成功，共用时" + ts.TotalSeconds + "秒----------，参数：" + sInput + "返回结果：" + sResult);
            return sResult;
        }
        /// <summary>
        /// 用户名重复则递归后追加数字
        /// </summary>
        /// <param name="userName"></param>
        /// <param name="userLogin"></param>
        /// <param name="oUsers"></param>
        /// <returns></returns>
        private string GetNewName(string userName, string userLogin, ESUsers oUsers)
        {
            // Appends "1" and restarts the scan whenever another login already uses the name; for
            // example, if others hold "Li" and "Li1", the result is "Li11". A user with the same
            // login keeps the name unchanged.
            foreach (ESUser user in oUsers)
            {
                if ((user.Name == userName) && (user.Login != userLogin))
                    return GetNewName(userName + "1", userLogin, oUsers);
            }
            return userName;
        }
        /// <summary>
        /// 保存附加属性
        /// </summary>
        /// <param name="settings"></param>
        /// <param name="user"></param>
        /// <param name="mdmUser"></param>
        private void SaveUserAddProp(ESAddPropSettings settings, ref ESUser user, Models.MDMUser mdmUser)
        {
            // Maps each additional-property display name to a DESC field of the record, writing
            // only those names defined in settings.
            if (settings.ContainsKey("主编码"))
                _SaveUserAddProp(settings, ref user, "主编码", mdmUser.CODE);
            if (settings.ContainsKey("编号（EID）"))
                _SaveUserAddProp(settings, ref user, "编号（EID）", mdmUser.DESC1);
            if (settings.ContainsKey("工卡ID"))
                _SaveUserAddProp(settings, ref user, "工卡ID", mdmUser.DESC2);
            if (settings.ContainsKey("工号"))
                _SaveUserAddProp(settings, ref user, "工号", mdmUser.DESC3);
            if (settings.ContainsKey("生效时间"))
                _SaveUserAddProp(settings, ref user, "生效时间", mdmUser.DESC10);
            if (settings.ContainsKey("国籍"))
                _SaveUserAddProp(settings, ref user, "国籍", mdmUser.DESC11);
            if (settings.ContainsKey("岗位"))
                _SaveUserAddProp(settings, ref user, "岗位", mdmUser.DESC12);
            if (settings.ContainsKey("人员分类"))
                _SaveUserAddProp(settings, ref user, "人员分类", mdmUser.DESC13);
            if (settings.ContainsKey("人员发展组"))
                _SaveUserAddProp(settings, ref user, "人员发展组", mdmUser.DESC14);
            if (settings.ContainsKey("员工类型"))
                _SaveUserAddProp(settings, ref user, "员工类型", mdmUser.DESC15);
            if (settings.ContainsKey("入职时间"))
                _SaveUserAddProp(settings, ref user, "入职时间", mdmUser.DESC16);
            if (settings.ContainsKey("岗位名称"))
                _SaveUserAddProp(settings, ref user, "岗位名称", mdmUser.DESC17);
            if (settings.ContainsKey("国籍名称"))
                _SaveUserAddProp(settings, ref user, "国籍名称", mdmUser.DESC18);
            if (settings.ContainsKey("员工类型名称"))
                _SaveUserAddProp(settings, ref user, "员工类型名称", mdmUser.DESC19);
            if (settings.ContainsKey("人员发展组名称"))
                _SaveUserAddProp(settings, ref user, "人员发展组名称", mdmUser.DESC20);
            if (settings.ContainsKey("外包员工所属公司"))
                _SaveUserAddProp(settings, ref user, "外包员工所属公司", mdmUser.DESC21);
            if (settings.ContainsKey("外包员工所属公司名称"))
                _SaveUserAddProp(settings, ref user, "外包员工所属公司名称", mdmUser.DESC22);
            if (settings.ContainsKey("工作城市代码"))
                _SaveUserAddProp(settings, ref user, "工作城市代码", mdmUser.DESC23);
            if (settings.ContainsKey("工作城市"))
                _SaveUserAddProp(settings, ref user, "工作城市", mdmUser.DESC24);
        }
        /// <summary>
        /// A value is written only when the property's RealName_1 starts with "APF"; an existing
        /// entry is overwritten, otherwise a new one is added.
        /// </summary>
        private void _SaveUserAddProp(ESAddPropSettings settings, ref ESUser user, string fldName, string v)
        {
            if (settings.ContainsKey(fldName)){
                string s = settings.Item(fldName).RealName_1;
                if (s.StartsWith("APF")){
                    if (user.AddProp.List.ContainsKey(s))
                        user.AddProp.List[s] = v;
                    else
                        user.AddProp.List.Add(s, v);
                }
            }
        }
        /// <summary>
        /// The exception is always thrown, so the catch block always builds an error envelope whose
        /// message names the requested method type.
        /// </summary>
        private string MakeOutputJson(string type)
        {
            Models.MDMOutput oOutputData = new Models.MDMOutput();
            try
            {
                throw new Exception(type + "方法暂未实现。");
            }
            catch (Exception exp)
            {
                oOutputData.esbInfo.returnStatus = "E";
                oOutputData.esbInfo.returnCode = "A00002";
                oOutputData.esbInfo.returnMsg = exp.Message;
                oOutputData.esbInfo.responseTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");
                oOutputData.resultInfo.ESB.RESULT = "E";
                oOutputData.resultInfo.ESB.DESC = exp.Message;
            }
            return JsonConvert.SerializeObject(oOutputData);
        }
        #region 用于测试的方法，正式版本需要移除
        [AllowAnonymous]
        [HttpGet]
        /// <summary>
        /// 用户信息更新
        /// </summary>
        /// <returns></returns>
        public string TestPost()
        {
            // Sends the sample request from MakeInputJson to the add endpoint by POST and returns
            // the reply text as received.
            return Call("http://localhost:8080/api/MDMUser/add", MakeInputJson());
        }
        /// <summary>
        /// 用户信息更新
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public string TestPut()
        {
            // Sends the sample request with PUT and returns the reply text.
            return Call("http://localhost:51747/MDMUser", MakeInputJson(), "PUT");
        }
        /// <summary>
        /// 用户信息删除
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public string TestDelete()
        {
            // Sends a DELETE with an empty body and returns the reply text.
            return Call("http://localhost:51747/MDMUser", "", "DELETE");
        }
        /// <summary>
        /// 用户信息查询
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public string TestGet()
        {
            // Sends a GET without a body and returns the reply text.
            return Call("http://localhost:51747/MDMUser", "", "GET");
        }
        /// <summary>
        /// Errors are returned as text rather than thrown, so each Test action always returns a
        /// string.
        /// </summary>
        private string Call(string url, string json, string type = "post")
        {
            try
            {
                Encoding encoding = Encoding.UTF8;
                HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(url);
                httpWebRequest.Accept = "text/html,application/xhtml+xml,*/*";
                httpWebRequest.ContentType = "application/json";
                // The method is upper-cased, so the default "post" becomes "POST".
                httpWebRequest.Method = type.ToUpper().ToString();
                byte[] buffer = encoding.GetBytes(json);
                // A GET request writes no body; other methods send the UTF-8 bytes of json along
                // with their length.
                if (type.ToUpper() != "GET")
                {
                    httpWebRequest.ContentLength = buffer.Length;
                    httpWebRequest.GetRequestStream().Write(buffer, 0, buffer.Length);
                }
                HttpWebResponse httpWebResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (StreamReader streamReader = new StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.UTF8))
                {
                    return streamReader.ReadToEnd();
                }
            }
            catch (Exception exp)
            {
                // GetResponse also throws WebException for non-success HTTP statuses, so those
                // arrive here as "error:" plus the message.
                return "error:" + exp.Message;
            }
        }
        /// <summary>
        /// Builds three records: the first is disabled through "LOFF", and the last two share CODE
        /// "code2", so in Sync's reply they get the same status and any error text for that code.
        /// </summary>
        private string MakeInputJson()
        {
            Models.MDMUser oUser1 = new Models.MDMUser();
            oUser1.CODE = "code1";
            oUser1.DESC4 = "测试0012";
            oUser1.DESC6 = "testuser";
            oUser1.DESC9 = "LOFF";
            Models.MDMUser oUser2 = new Models.MDMUser();
            oUser2.CODE = "code2";
            oUser2.DESC4 = "张三";
            oUser2.DESC5 = "lisi";
            oUser2.DESC6 = "lisi22";
            oUser2.DESC11 = "中国";
            oUser2.DESC12 = "岗位2";
            Models.MDMUser oUser3 = new Models.MDMUser();
            oUser3.CODE = "code2";
            oUser3.DESC4 = "张三";
            oUser3.DESC5 = "lisi";
            oUser3.DESC6 = "lisi1111";
            oUser3.DESC11 = "中国";
            oUser3.DESC12 = "岗位2";
            Models.MDMInputUser oInputData = new Models.MDMInputUser();
            oInputData.esbInfo.instId = "s2345";
            oInputData.esbInfo.requestTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");
            oInputData.esbInfo.target = "mdm_ry_to_Excel服务器";
            oInputData.requestInfo.ESB.DATA.DATAINFOS.PUUID = "PUUID1";
            oInputData.requestInfo.ESB.DATA.DATAINFOS.SYNCODE = "SYNCODE1";
            oInputData.requestInfo.ESB.DATA.DATAINFOS.DATAINFO.Add(oUser1);
            oInputData.requestInfo.ESB.DATA.DATAINFOS.DATAINFO.Add(oUser2);
            oInputData.requestInfo.ESB.DATA.DATAINFOS.DATAINFO.Add(oUser3);
            string sJson = JsonConvert.SerializeObject(oInputData);
            return sJson;
        }
        #endregion
    }
}
