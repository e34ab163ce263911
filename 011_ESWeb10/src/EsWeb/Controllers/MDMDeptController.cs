/*
 * Receives department master data as JSON and applies it to each application database it finds,
 * then answers with a JSON result envelope. Add passes control to Sync. Sync parses the body,
 * checks the service credentials and reads the list of applications. For every database not
 * excluded by the MDMExceptDBs setting it builds a list of departments to remove, creates or
 * renames the incoming ones, and links each to its parent. It then moves users, role and manager
 * references off the removed departments, deletes them and saves the rest. Errors from any
 * database are gathered into one string that marks every returned item, while an exception
 * anywhere produces the error envelope built in the catch block. Query, Update and Delete return a
 * fixed error through MakeOutputJson, and the Test actions send a payload through Call.
 */
using EsWeb.Models;
using EsWeb.Utility;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Web;
using System.Web.Mvc;
using System.Web.UI;

namespace EsWeb.Controllers
{
    public class MDMDeptController : BaseApiController
    {
        /// <summary>
        /// Only POST does real work; this and the PUT and DELETE actions return an error envelope
        /// whose message names the verb.
        /// </summary>
        [HttpGet]
        public string Query()
        {
            return MakeOutputJson("GET");
        }
        /// <summary>
        /// 这两个类仅用于MDM接口和单点登录两个接口，不能允许用户直接访问。
        /// 主数据总线不登录，故不用登录验证：调用方以HTTP Basic认证提交WebServiceConfig.config中的用户和密码（同UserManage.asmx）
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        [AllowAnonymous]
        public string Add()
        {
            return Sync();
        }
        [HttpPut]
        public string Update()
        {
            return MakeOutputJson("PUT");
        }
        [HttpDelete]
        public string Delete()
        {
            return MakeOutputJson("DELETE");
        }

        /// <summary>
        /// Returns serialized MDMOutput on both success and failure. exceptMsg collects each
        /// progress step through f_appItemToList, so an error message shows how far processing got,
        /// followed by the exception text.
        /// </summary>
        private string Sync()
        {
            string exceptMsg = "";
            MDMInputDept inputDept = null;
            MDMOutput output = new MDMOutput();
            string json = "";
            string body = "";
            // Start time, used to log the elapsed seconds once the success envelope is built.
            DateTime st = DateTime.Now;

            try
            {
                Pubfunc.f_appItemToList("调用部门同步接口，开始解析请求报文...", ref exceptMsg, "->");
                body = Request.GetBody();

                // Parsing comes before the credential check, so an unreadable or null result is
                // reported as a parse failure and no database is opened.
                inputDept = JsonConvert.DeserializeObject<MDMInputDept>(body);
                if (inputDept == null)
                {
                    throw new Exception("请求报文解析失败");
                }
                // A failed check throws, which lands in the catch block and returns returnStatus E
                // with returnCode A00002.
                if (!WebService.ServiceConfig.Config.Valid(Request))
                {
                    throw new Exception(Util.GetString(Resources.res.ResourceManager, "R83258", "请检查WebServiceConfig.config，1、是否已开启WebService 功能。2、密码是否设置正确。"));
                }

                Pubfunc.f_appItemToList("开始处理数据更新...", ref exceptMsg, "->");
                #region 处理数据更新
                ESDept dept, superDept;
                // If any level of the requestInfo path is null, the resulting exception is handled
                // by the same catch block.
                List<MDMDept> deptList = inputDept.requestInfo.ESB.DATA.DATAINFOS.DATAINFO;
                // Removal of departments that are absent from the request is turned off only when
                // NOTDELNOGIVE is exactly 1. Any other value, including 0 as set in MakeInputJson,
                // turns it on.
                bool delAndGive = inputDept.requestInfo.ESB.DATA.DATAINFOS.NOTDELNOGIVE != 1;
                // A count of zero throws further down, so an empty list never touches a database.
                int count = deptList.Count;
                string superNo = "";
                Pubfunc.f_appItemToList("需要处理的部门信息，共" + count + "个...", ref exceptMsg, "->");
                if (count > 0)
                {
                    Pubfunc.f_appItemToList("获取连接信息...", ref exceptMsg, "->");
                    // The connection is fetched once, and each application pass below points it at
                    // its own database.
                    CESTypeConnState conn = GetConnBeforeLogin("", 0);
                    Pubfunc.f_appItemToList("获取账套信息...", ref exceptMsg, "->");
                    ESApplicationRepo appRepo = new ESApplicationRepo();
                    appRepo.Connect(conn);
                    // A null list aborts the whole request with the repository's error text.
                    cESApplications apps = appRepo.GetAll();
                    if (apps == null)
                    {
                        throw new Exception(appRepo.ErrDescription);
                    }

                    int i = 0;
                    string desc1 = "";
                    string msgs = "";
                    string tip = "";
                    string errMsg = "";
                    string temp1 = "";
                    CESTypeConnState conn2;
                    CLDBCommon.IDBAccessor dba;
                    ESDeptRepo deptRepo;
                    ESUserRepo userRepo;
                    ESDepts _depts;
                    ESDepts delDepts;

                    // The setting and app.Db are both lowered before f_itemExists compares them,
                    // so database names match regardless of case.
                    string exceptDBs = Util.GetSetting("MDMExceptDBs");  //部门不同步到哪些帐套
                    exceptDBs = exceptDBs.ToLower();

                    foreach (cESApplication app in apps)
                    {
                        if (!app.Db.ToLower().f_itemExists(exceptDBs))
                        {
                            Pubfunc.f_appItemToList("开始更新[" + app.Db + "]数据库...", ref exceptMsg, "->");

                            //连接账套数据库
                            conn2 = conn;
                            // Each pass builds a new accessor and new repositories on the current
                            // application's database. The user updates and raw SQL below share
                            // this same dba.
                            conn2.db = app.Db;
                            dba = DBHelper.CreateDba(conn2);
                            deptRepo = new ESDeptRepo();
                            deptRepo.Connect(dba);

                            //获取新
                            _depts = deptRepo.GetList();
                            //获取旧
                            userRepo = new ESUserRepo();
                            userRepo.Connect(dba);
                            delDepts = new ESDepts();
                            // Only when removal is on, every stored department except _root and
                            // _out is a candidate. For example, if A and B are stored and the
                            // request only carries DESC1 A, then B is added to delDepts.
                            if (delAndGive)
                            {
                                foreach (var d in _depts)
                                {
                                    if (d.No != "_root" && d.No != "_out")
                                    {
                                        //判断是否不在新的列表中
                                        if (!deptList.Exists(o =>
                                        {
                                            return o.DESC1 == d.No;
                                        }))
                                        {
                                            delDepts.Add(d);
                                        }
                                    }
                                }
                            }

                            //构造部门
                            for (i = 0; i < count; i++)
                            {
                                // The first pass creates or renames departments only. Parents are
                                // linked in a second pass once every department is known.
                                var d = deptList[i];
                                desc1 = d.DESC1;
                                //生效标识，组织表中有无效的组织，先处理无效，再处理有效，因为没效的父部门是null
                                if (string.IsNullOrEmpty(d.DESC12) || d.DESC12.ToLower() == "true")
                                {
                                    //设为无效，已存在，且在待删除列表中未被移除。如果是今天生效，明天失效，那么会出现在删除列表中，此时就不该进去，
                                    //如果找不到待删除列表中可能未移除因为失效日期是明天的时间点，故做这个判断，用不同的时间参数分别兼容日期和时间的情景
                                    if (_depts.ContainsKey(desc1) && !delDepts.ContainsKey(desc1))
                                    {
                                        delDepts.Add(_depts[desc1]);
                                    }
                                }
                                else
                                {
                                    // A valid entry with no DESC3 name is skipped. It is neither
                                    // created nor renamed, and the parent pass skips it as well.
                                    if (!string.IsNullOrEmpty(d.DESC3))
                                    {
                                        //根据desc1是否在部门中存在，是则修改，否则新增
                                        if (_depts.ContainsKey(desc1))
                                        {
                                            dept = _depts[desc1];
                                        }
                                        else
                                        {
                                            dept = new ESDept();
                                            // A new department gets its Id from the system id
                                            // sequence. It is added to _depts under DESC1 so that
                                            // later entries can find it as a parent.
                                            dept.Id = DBHelper.GetSysId(dba, CESEnum_SysId.SysIdDeptId);
                                            dept.No = desc1;
                                            _depts.Add(desc1, dept);
                                        }

                                        // Existing departments are renamed here as well, so DESC3
                                        // always overwrites the stored name.
                                        dept.Name = d.DESC3;
                                    }
                                }
                            }

                            //然后设置父关系
                            for (i = 0; i < count; i++)
                            {
                                var d = deptList[i];
                                if (!string.IsNullOrEmpty(d.DESC12) && !d.DESC12.ToLower().Equals("true")) //是否有效true失效，false有效，因为一开始的置于失效已经处理
                                {
                                    if (!string.IsNullOrEmpty(d.DESC3))
                                    {
                                        desc1 = d.DESC1;
                                        if (_depts.ContainsKey(desc1))
                                        {
                                            dept = _depts[desc1];
                                            // FindSuperNo chooses the parent code field from
                                            // DESC11. An unknown DESC11 value gives an empty code.
                                            superNo = FindSuperNo(d);
                                            if (!string.IsNullOrEmpty(superNo))
                                            {
                                                // If the parent code is not in _depts, SuperId is
                                                // left as it was. An existing department therefore
                                                // keeps its old parent, and a new one falls through
                                                // to the root check below.
                                                if (_depts.ContainsKey(superNo))
                                                {
                                                    superDept = _depts[superNo];
                                                    if (superDept != null)
                                                    {
                                                        dept.SuperId = superDept.Id;
                                                    }
                                                }
                                            }

                                            // With no parent code, or a SuperId still at 0, the
                                            // department hangs under _root. For example, DESC11
                                            // "4" gives an empty superNo, so the department goes
                                            // under _root.
                                            if (dept.SuperId == 0 || string.IsNullOrEmpty(superNo))
                                            {
                                                dept.SuperId = _depts["_root"].Id;
                                                //这些部门直接父部门为空，那么马上保存
                                                if (string.IsNullOrEmpty(superNo))
                                                {
                                                    // Departments with no parent code are saved
                                                    // immediately. All others are saved together when
                                                    // _depts is saved after the deletions.
                                                    deptRepo.Save(dept);
                                                }
                                            }

                                        }
                                    }
                                }
                            }

                            tip = "";
                            temp1 = "";
                            if (delDepts.Count > 0)
                            {
                                // Sorting by Level from high to low deletes a Level 3 department
                                // before its Level 2 parent.
                                delDepts.Sort((m1, m2) =>
                                {
                                    return m2.Level.CompareTo(m1.Level); //从大到小，先删除低级，再删除高级
                                });

                                // tip holds department numbers for Delete_n. temp1 holds Ids for
                                // the SQL IN lists; for example, Ids 12 and 15 become "12,15".
                                tip = string.Join(",", delDepts.Select(o => o.No));
                                temp1 = string.Join(",", delDepts.Select(o => o.Id));
                            }
                            if (!string.IsNullOrEmpty(tip))
                            {
                                //1.获取在职在这些部门的人
                                ESUsers users = userRepo.GetAllInDepts(temp1, false);
                                foreach (var u in users)
                                {
                                    var t = u;
                                    t.DeptId = _depts["_root"].Id;
                                    userRepo.Save(ref t, false, false, false, dba);
                                }

                                // CommitTrans follows the user moves and each of the two updates,
                                // so each step is committed before the next one starts.
                                dba.CommitTrans();
                                //2.处理授权中的问题，该部门作为授权的授权对象的处理授权给总公司
                                string sql = "update ES_Role set SuperDeptId=0, SuperDeptType=0 where SuperDeptId in (" + temp1 + ")";
                                CLDBCommon.cESParams eParams = new CLDBCommon.cESParams();
                                dba.ExecSql(ref sql, eParams);
                                dba.CommitTrans();

                                //4.增删改查
                                sql = "update ES_UserMgr set MgrType=0,RoleId=0,DeptId=0 where DeptId in (" + temp1 + ")";
                                eParams = new CLDBCommon.cESParams();
                                dba.ExecSql(ref sql, eParams);
                                dba.CommitTrans();

                                // A failed delete does not stop processing. Its message is added
                                // to errMsg and the save below still runs.
                                if (!deptRepo.Delete_n(tip, ref msgs))
                                {
                                    Pubfunc.f_appItemToList("在账套[" + app.Db + "]中处理删除失败:" + deptRepo.ErrDescription, ref errMsg, ",");
                                }
                            }

                            // This saves every department held in _depts for this database,
                            // including the ones created in the first pass.
                            if (!deptRepo.Save(_depts))
                            {
                                Pubfunc.f_appItemToList("在账套[" + app.Db + "]中处理失败:" + deptRepo.ErrDescription, ref errMsg, ",");
                            }
                        }
                    }

                    #endregion

                    #region 构造报文
                    //构造返回值
                    for (i = 0; i < count; i++)
                    {
                        // There is one result item per request entry. Because errMsg is shared
                        // across all databases, a failure in a single database sets SYNSTATUS "1"
                        // and the full error text on every item.
                        var d = deptList[i];
                        ResInfo resInfo = new ResInfo();
                        resInfo.CODE = d.CODE;
                        resInfo.UUID = d.UUID;
                        if (!string.IsNullOrEmpty(errMsg))
                        {
                            resInfo.SYNSTATUS = "1";
                            resInfo.SYNRESULT = errMsg;
                        }
                        else
                        {
                            resInfo.SYNSTATUS = "0";
                            resInfo.SYNRESULT = "成功";
                        }

                        output.resultInfo.ESB.DATA.DATAINFOS.DATAINFO.Add(resInfo);
                    }

                    // RESULT is S only when no database reported an error. PUUID is echoed back so
                    // the caller can match the response to its request.
                    output.resultInfo.ESB.RESULT = string.IsNullOrEmpty(errMsg) ? "S" : "E";
                    output.resultInfo.ESB.DESC = string.IsNullOrEmpty(errMsg) ? "处理成功" : "处理失败";
                    output.resultInfo.ESB.DATA.DATAINFOS.PUUID = inputDept.requestInfo.ESB.DATA.DATAINFOS.PUUID;
                    #endregion
                }
                else
                {
                    // Reaching this throw means the request carried no departments, and it ends in
                    // the error envelope.
                    throw new Exception("请求报文中没有部门可供更新");
                }
            }
            catch (Exception ex)
            {
                #region 构造报文
                // inputDept is null when parsing failed, so the request fields are echoed only if
                // they were read.
                if (inputDept != null)
                {
                    output.esbInfo.instId = inputDept.esbInfo.instId;
                    output.esbInfo.target = inputDept.esbInfo.target;
                    output.esbInfo.requestTime = inputDept.esbInfo.requestTime;
                }
                output.esbInfo.returnStatus = "E";
                output.esbInfo.returnCode = "A00002";
                // The message is the accumulated progress steps plus the exception text, showing
                // the step at which processing stopped.
                output.esbInfo.returnMsg = exceptMsg + ex.Message;
                output.esbInfo.responseTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");

                output.resultInfo.ESB.RESULT = "E";
                output.resultInfo.ESB.DESC = exceptMsg + ex.Message;

                json = JsonConvert.SerializeObject(output);
                // The request body and the response are logged together for every failure.
                StateManager.log.log("----------调用MDMDept/Update失败----------，参数：" + body + "返回结果：" + json);
                return json;
                #endregion
            }

            #region 构造报文
            //构造返回值
            output.esbInfo.instId = inputDept.esbInfo.instId;
            // This is reached only when the try block completes. esbInfo then reports S even if
            // per-database errors set resultInfo.ESB.RESULT to E.
            output.esbInfo.returnStatus = "S";
            output.esbInfo.returnCode = "";
            output.esbInfo.returnMsg = "处理成功";
            output.esbInfo.target = inputDept.esbInfo.target;
            output.esbInfo.requestTime = inputDept.esbInfo.requestTime;
            output.esbInfo.responseTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");

            json = JsonConvert.SerializeObject(output);
            #endregion

            // The elapsed time covers parsing, every database pass and serialization.
            DateTime et = DateTime.Now;
            TimeSpan ts = et - st;
            StateManager.log.log("----------调用MDMDept/Update成功，共用时" + ts.TotalSeconds + "秒----------，参数："
                + body + "返回结果：" + json);
            return json;
        }

        /// <summary>
        /// Scans linearly and returns the first department whose SuperNo and Name both match, or
        /// null if none does.
        /// </summary>
        private ESDept GetBySuperAndName(ESDepts depts, string superNo, string name)
        {
            foreach (var d in depts)
            {
                if (d.SuperNo == superNo && d.Name == name)
                {
                    return d;
                }
            }
            return null;
        }

        /// <summary>
        /// DESC11 selects the parent code field: "1" reads DESC7, "2" reads DESC8, "3" reads DESC9,
        /// and anything else returns an empty string, which Sync treats as "place under _root". For
        /// example, DESC11 "2" with DESC8 "149" returns "149".
        /// </summary>
        private string FindSuperNo(MDMDept d)
        {
            string superNo = "";
            if (d.DESC11 == "1")
            {
                //法人类组织
                superNo = d.DESC7;
            }
            else if (d.DESC11 == "2")
            {
                //财务类组织
                superNo = d.DESC8;
            }
            else if (d.DESC11 == "3")
            {
                superNo = d.DESC9;
            }
            return superNo;
        }

        /// <summary>
        /// The exception is thrown and caught at once, so the error envelope is filled in one
        /// place. The result is always returnStatus E with code A00002 and a message naming the
        /// verb.
        /// </summary>
        private string MakeOutputJson(string type)
        {
            MDMOutput output = new MDMOutput();
            try
            {
                throw new Exception(type + "方法暂未实现。");
            }
            catch (Exception ex)
            {
                output.esbInfo.returnStatus = "E";
                output.esbInfo.returnCode = "A00002";
                output.esbInfo.returnMsg = ex.Message;
                output.esbInfo.responseTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");

                output.resultInfo.ESB.RESULT = "E";
                output.resultInfo.ESB.DESC = ex.Message;
            }

            return JsonConvert.SerializeObject(output);
        }

        /// <summary>
        /// These GET actions send a request through Call and return its response text. Only
        /// TestPost and TestPut send the MakeInputJson payload as a body.
        /// </summary>
        [HttpGet]
        public string TestPost()
        {
            return Call("http://localhost:8080/api/MDMDept/add", MakeInputJson(), "POST");
        }
        [HttpGet]
        public string TestPut()
        {
            return Call("http://localhost:51747/MDMDept", MakeInputJson(), "PUT");
        }
        [HttpGet]
        public string TestDelete()
        {
            return Call("http://localhost:51747/MDMDept", "", "DELETE");
        }
        [HttpGet]
        public string TestGet()
        {
            return Call("http://localhost:51747/MDMDept", "", "GET");
        }

        /// <summary>
        /// The verb is upper-cased, so the default "post" becomes POST. Failures, including
        /// non-success HTTP statuses that GetResponse raises as WebException, are returned as
        /// "error:" plus the message instead of being thrown.
        /// </summary>
        private string Call(string url, string json, string type = "post")
        {
            string response;
            try
            {
                //将待发送的json串转换为二进制
                var encoding = Encoding.UTF8;
                // ContentLength uses the UTF-8 byte count rather than the character count, which
                // matters when the text contains Chinese characters.
                var jsonBytes = encoding.GetBytes(json);
                var request = (HttpWebRequest)WebRequest.Create(url);
                request.Accept = "text/html,application/xhtml+xml,*/*";
                request.ContentType = "application/json";
                request.Method = type.ToUpper();
                // GET requests are sent without a body. Any other verb writes the bytes to the
                // request stream before the response is read.
                if (type.ToUpper() != "GET")
                {
                    request.ContentLength = jsonBytes.Length;
                    var stream = request.GetRequestStream();
                    stream.Write(jsonBytes, 0, jsonBytes.Length);
                }

                var httpResponse = (HttpWebResponse)request.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream(), Encoding.UTF8))
                {
                    response = streamReader.ReadToEnd();
                }
            }
            catch (Exception ex)
            {
                response = "error:" + ex.Message;
            }

            return response;
        }

        private string MakeInputJson()
        {
            // Under FindSuperNo, depts1 with an empty DESC11 gets no parent code, and depts2 with
            // DESC11 "2" takes DESC8 "1", which is depts1's DESC1.
            MDMDept depts1 = new MDMDept();
            depts1.CODE = "code1";
            depts1.DESC1 = "1";
            depts1.DESC3 = "1a";
            depts1.DESC7 = "05";
            depts1.DESC8 = "";
            depts1.DESC9 = "07";
            depts1.DESC11 = "";
            depts1.DESC12 = "false";

            MDMDept depts2 = new MDMDept();
            depts2.CODE = "code2";
            depts2.DESC1 = "1_1";
            depts2.DESC3 = "1_1a";
            depts2.DESC7 = "";
            depts2.DESC8 = "1";
            depts2.DESC9 = "";
            depts2.DESC11 = "2";
            depts2.DESC12 = "false";

            MDMDept depts3 = new MDMDept();
            depts3.CODE = "code3";
            depts3.DESC1 = "2_2";
            depts3.DESC3 = "2_2";
            depts3.DESC7 = "";
            depts3.DESC8 = "部门编号3";
            depts3.DESC9 = "";
            depts3.DESC11 = "";
            depts3.DESC12 = "false";

            // DESC12 "true" makes this entry an invalid department for Sync, so it would be queued
            // for deletion if it already existed.
            MDMDept depts4 = new MDMDept();
            depts4.CODE = "code4";
            depts4.DESC1 = "3";
            depts4.DESC3 = "3a";
            depts4.DESC7 = "05";
            depts4.DESC8 = "部门编号3";
            depts4.DESC9 = "07";
            depts4.DESC11 = "";
            depts4.DESC12 = "true";

            MDMDept depts5 = new MDMDept();
            depts5.CODE = "code4";
            depts5.DESC1 = "5";
            depts5.DESC3 = "5a";
            depts5.DESC7 = "05";
            depts5.DESC8 = "1";
            depts5.DESC9 = "07";
            depts5.DESC11 = "2";
            depts5.DESC12 = "false";

            MDMInputDept input = new MDMInputDept();
            input.esbInfo.instId = "s2345";
            input.esbInfo.requestTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");
            input.esbInfo.target = "mdm_ry_to_Excel服务器";
            input.requestInfo.ESB.DATA.DATAINFOS.PUUID = "PUUID1";
            input.requestInfo.ESB.DATA.DATAINFOS.SYNCODE = "SYNCODE1";
            // 0 leaves the removal of departments that are absent from the request turned on.
            input.requestInfo.ESB.DATA.DATAINFOS.NOTDELNOGIVE = 0;
            input.requestInfo.ESB.DATA.DATAINFOS.DATAINFO.Add(depts1);
            input.requestInfo.ESB.DATA.DATAINFOS.DATAINFO.Add(depts2);
            input.requestInfo.ESB.DATA.DATAINFOS.DATAINFO.Add(depts3);
            input.requestInfo.ESB.DATA.DATAINFOS.DATAINFO.Add(depts4);
            input.requestInfo.ESB.DATA.DATAINFOS.DATAINFO.Add(depts5);

            var input1 = JsonConvert.SerializeObject(input);
            input1 = "{\"esbInfo\":{\"requestTime\":\"2022-07-12 14:41:09:632\",\"instId\":\"\",\"attr2\":\"\",\"attr1\":\"\",\"attr3\":\"\",\"target\":\"mdm_zzjg_to_ExcelServer\"},\"requestInfo\":{\"ESB\":{\"DATA\":{\"DATAINFOS\":{\"PUUID\":\"4C6CE7E2D84F441295C868B2AA6AF9F5\",\"DATAINFO\":[{\"DESC18\":\"科室\",\"DESC19\":\"物流规划与物流控制\",\"DESC14\":\"上海\",\"DESC15\":\"805\",\"DESC16\":\"149\",\"DESC17\":\"B\",\"DESC10\":\"3\",\"DESC11\":\"2\",\"DESC12\":\"false\",\"DESC13\":\"2021-09-15 12:00:00\",\"CODE\":\"11779\",\"DESC9\":\"149\",\"DESC7\":\"149\",\"DESC8\":\"149\",\"DESC5\":\"4\",\"DESC6\":\"10846\",\"DESC3\":\"DL3\",\"UUID\":\"2194E5E80ECD4E10862DCEB5B1797C06\",\"DESC4\":\"1\",\"DESC1\":\"909\",\"DESC2\":\"0554\"},{\"DESC18\":\"科室\",\"DESC19\":\"物流规划与流程改进\",\"DESC14\":\"上海\",\"DESC15\":\"149\",\"DESC16\":\"149\",\"DESC17\":\"B\",\"DESC10\":\"3\",\"DESC11\":\"2\",\"DESC12\":\"true\",\"DESC13\":\"2019-10-30 12:00:00\",\"CODE\":\"11382\",\"DESC9\":\"149\",\"DESC7\":\"149\",\"DESC8\":\"149\",\"DESC5\":\"4\",\"DESC6\":\"6874\",\"DESC3\":\"DL3\",\"UUID\":\"A0F2EAF5B95040898C19142508DBCD1F\",\"DESC4\":\"1\",\"DESC1\":\"554\",\"DESC2\":\"0554\"}],\"SYNCODE\":\"mdm_zzjg_to_ExcelServer\"}}}}}";

            return input1;
        }
    }
}
