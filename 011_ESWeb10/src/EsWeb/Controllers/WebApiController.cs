/*
 * Serves an anonymous HTTP API over the report and case store. It issues short-lived tokens,
 * returns report and custom-query rows, creates, updates and deletes cases, imports cases from an
 * uploaded Excel workbook, manages user accounts, lists to-do items and creatable templates, and
 * checks a password. Every action catches its own exceptions and answers through Api with a
 * ResponeBase carrying the message, so failures reach the caller as a response body. Report-bound
 * actions check the request, load the template by name and gate on AllowCall with its ObjId before
 * doing any work. Writes reserve numbers for picture and attachment fields and then bulk-insert
 * the Base64 contents by table; reads download stored files into a random temporary folder, swap
 * Base64 text into the values and delete the folder in finally.
 */
using ClESRule;
using CLDBCommon;
using ESCal3;
using ESCore3;
using EsWeb.Models;
using EsWeb.Utility;
using EsWeb.WebService;
using Microsoft.VisualBasic.FileIO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SpireHelper;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.IO;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Xml;

namespace EsWeb.Controllers
{
    /// <summary>
    /// 对外WebApi控制器
    /// </summary>
    [AllowAnonymous]
    public class WebApiController : WebApiBaseController
    {
        /// <summary>
        /// 获取Token
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public HttpResponseMessage GetToken(string AppKey, string Timestamp, string Sign)
        {
            // The response is built in three stages. ValidForGetToken judges AppKey, Timestamp and
            // Sign, then a new token is derived and stored, and finally a ResponeToken carrying it
            // is sent. Each failure is logged before its response is built, and the catch block
            // covers all three stages.
            HttpResponseMessage resMsg;
            try
            {
                ResponeBase resDefine = ValidForGetToken(AppKey, Timestamp, Sign);
                // A nonzero errcode from validation ends the call here. The ResponeBase that
                // validation produced is sent back unchanged, so its code and message reach the
                // caller as they are.
                if (resDefine.errcode != 0)
                {
                    Models.StateManager.log.log("GetToken error resBase ：" + resDefine.errmsg);
                    return Api(resDefine);
                }

                DateTime date = DateTime.Now;
                // The token is Pubfunc.Hmac256 of the current local time, formatted down to
                // ten-thousandths of a second (an 18-digit string), keyed by the configured AppKey
                // and AppSecret joined together. The caller's AppKey plays no part in the value,
                // only in where it is stored. Two requests within the same ten-thousandth of a
                // second would therefore receive the same token string.
                string strToken = Pubfunc.Hmac256(date.ToString("yyyyMMddHHmmssffff"), this.m_oApiSetting.AppKey + this.m_oApiSetting.AppSecret);
                // UpdateToken records the token for the requesting AppKey, with an expiry two
                // hours after the same instant used for the hash. It returns an empty string on
                // success and an error text otherwise, and that text becomes the response message.
                string err = UpdateToken(AppKey, strToken, date.AddHours(2));
                if (!string.IsNullOrEmpty(err))
                {
                    Models.StateManager.log.log("GetToken error ：" + err);
                    return Api(new ResponeBase(err));
                }

                Models.StateManager.log.log("GetToken success");
                // errCodeDic maps each errCode to its message text. The success entry fills
                // errmsg, and the token itself travels in the ResponeToken body.
                resMsg = Api(new ResponeToken(errCode.success, errCodeDic[errCode.success], strToken));
            }
            catch (Exception ex)
            {
                // Any exception, whether thrown by validation, hashing or storage, is logged and
                // its message returned as a ResponeBase.
                Models.StateManager.log.log("GetToken exception ：" + ex.Message);
                resMsg = Api(new ResponeBase(ex.Message));
            }

            return resMsg;
        }

        /// <summary>
        /// 查询指定报表的数据
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage GetReportData([FromBody] RequestReportData reqData)
        {
            // Each call works in its own folder: the work directory, then a WebApiFile subfolder,
            // then ten random digits. The folder is not created here. The download helpers below
            // are given it as their target, and the finally block removes it with everything
            // inside after a success, an early return or an exception alike.
            string tmpDir = DBHelper.GetKKWkDir(this.st, "") + System.IO.Path.DirectorySeparatorChar 
                + "WebApiFile" + System.IO.Path.DirectorySeparatorChar + Pubfunc.RandomNumberStr(10);
            try
            {
                #region 检验参数是否有效

                // The report name is the only required input. cond, outerFields and orderBy may be
                // absent and are passed on as they are.
                if (reqData == null || string.IsNullOrEmpty(reqData.rtName))
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));

                cTmpRepo repo = new cTmpRepo();
                repo.Connect(this.st);
                // Templates are looked up by name. An unknown name and a template that AllowCall
                // rejects each return their own errCode before any query runs.
                cTmp tmp = repo.GetOne(reqData.rtName, CESEnum_KeyName.esbyname);
                if (tmp == null)
                    return Api(new ResponeBase(errCode.reportNotExist, errCodeDic[errCode.reportNotExist]));

                //检查是否允许调用该回调web服务
                if (!AllowCall(tmp.ObjId))
                    return Api(new ResponeBase(errCode.notAllCallCallbackWebService, errCodeDic[errCode.notAllCallCallbackWebService]));

                #endregion

                #region 查询数据

                //获取查询条件
                Dictionary<string, string> rtWhere = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);//键：报表ID,值：查询条件（字段拼where语句）
                Dictionary<string, string> reportWhere = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);//键：变量名，值：变量值

                // GetWhere fills both dictionaries from reqData.cond before the query runs. They
                // are created above with case-insensitive keys, so names from the caller match
                // regardless of case.
                GetWhere(reqData.cond, ref rtWhere, ref reportWhere);

                int totle = 0;   //总记录数
                int pageSize = reqData.pageSize;
                int pageNo = reqData.pageNo;
                // Paging rules: a zero or negative pageSize becomes 50, anything above 100 is
                // refused, and pageNo 0 turns paging off by passing pageSize 0. The limit check
                // comes first, so pageSize 200 with pageNo 0 is still refused. For example,
                // pageSize 0 with pageNo 3 asks for the third page of 50 rows, while pageSize 20
                // with pageNo 0 returns every row.
                if (pageSize <= 0)
                {
                    pageSize = 50;
                }

                if (pageSize > 100)
                {
                    return Api(new ResponeBase(errCode.invalidPageSize, errCodeDic[errCode.invalidPageSize]));
                }

                if (pageNo == 0)
                {//不按分页查询
                    pageSize = 0;
                }

                // GetReportData fills these by ref with comma-separated "table.field" names of the
                // picture and attachment columns. The row loop tests each column against them.
                string urlFldNames = "";        //图片字段
                string urlAndFileFldNames = "";     //附件字段
                cESDbQueryRepo query = new cESDbQueryRepo();
                query.Connect(this.st);
                // Returns one recordset per data table, keyed by table name, and puts the overall
                // row count in totle. A null result means the query failed, and ErrDescription
                // gives the reason.
                Dictionary<string, CLDBCommon.IESRecordset> reportData = query.GetReportData(tmp.RtId, rtWhere, reportWhere, reqData.outerFields, reqData.orderBy, pageSize, pageNo, ref totle, ref urlFldNames, ref urlAndFileFldNames);
                if (reportData == null)
                {
                    return Api(new ResponeBase(query.ErrDescription));
                }

                ResponeReportData res = new ResponeReportData(errCode.success, errCodeDic[errCode.success]);
                res.total = totle;
                // pageNo is echoed as received, so 0 tells the caller the result was not paged.
                res.pageNo = pageNo;

                //取数据，并包装为_record的结构
                string v = "";
                string picLinkNoFldNames = "";
                string linkNoFldNames = "";
                string sRcId = "";
                // Name of the system record-id column. Its value is what groups rows from every
                // table into one _record.
                string sRcIdFldName = SqlHelper.SysFldName(CESEnum_SysFld.sysRcId);
                // Rows are folded into records by record id. The first row with a given rcId
                // creates the _record, and later rows from the same or another table reuse it.
                // Within a record, each table has one _dt, found or added by name, and every row
                // becomes a new _data. For example, one main-table row and three detail rows
                // sharing rcId 42 end up as one record with two _dt entries holding one and three
                // _data items.
                foreach (string dtName in reportData.Keys)
                {
                    CLDBCommon.IESRecordset rs = reportData[dtName];
                    // The using block disposes each recordset once its rows are read, and also
                    // when an exception leaves the loop.
                    using (rs)
                    {
                        while (!rs.eof)
                        {
                            sRcId = rs.get_fieldsText(sRcIdFldName);

                            _record record = res.records.Find(o => o.rcId == sRcId);
                            if (record == null)
                            {
                                record = new _record();
                                record.rcId = sRcId;
                                res.records.Add(record);
                            }

                            _dt dt = record.dts.Find(o => o.dtName == dtName);
                            if (dt == null)
                            {
                                dt = new _dt();
                                dt.dtName = dtName;
                                record.dts.Add(dt);
                            }

                            _data data = new _data();
                            dt.datas.Add(data);

                            for (int i = 0; i < rs.fieldCount; i++)
                            {
                                // The paging column _rowNum and the record-id column are left out
                                // of the output, because the id is already on the record. The id
                                // column is matched without regard to case.
                                if (rs.get_fieldName(i) == "_rowNum") continue;
                                if (rs.get_fieldName(i).ToLower() == sRcIdFldName.ToLower()) continue;//2021-07-20:OA传进来的sRcId大小写不统一

                                ESDataTypes fldType = rs.get_fieldType(i);
                                // GetV turns the raw value into text according to the column's
                                // data type. The picture and attachment checks below see this same
                                // text.
                                v = GetV(rs.get_fields(i), fldType);

                                _fld fld = new _fld();
                                fld.fldName = rs.get_fieldName(i);
                                fld.value = v;
                                // fldType is reported as the base type from
                                // DBHelper.DataType2BaseType, cast to int.
                                fld.fldType = (int)DBHelper.DataType2BaseType(fldType);
                                fld.fileName = "";
                                data.flds.Add(fld);

                                // A column listed in urlFldNames holds picture numbers, so its
                                // value is added to picLinkNoFldNames as a comma-separated item
                                // and one download call later fetches them all. Attachment columns
                                // feed linkNoFldNames the same way.
                                if (Pubfunc.ItemExists($"{dtName}.{fld.fldName}", urlFldNames, ",")) //收集图片的编号
                                {
                                    Pubfunc.f_appItemToList(v, ref picLinkNoFldNames, ",");
                                }

                                if (Pubfunc.ItemExists($"{dtName}.{fld.fldName}", urlAndFileFldNames, ",")) //收集附件的编号
                                {
                                    Pubfunc.f_appItemToList(v, ref linkNoFldNames, ",");
                                }
                             }

                            rs.MoveNext();
                        }
                    }
                }

                #region 将图片、附件(URL)临时保存到磁盘

                // ESCasePic turns the collected picture and attachment numbers into local files
                // inside tmpDir.
                ESCasePic casePic = new ESCasePic();
                casePic.Connect(this.st);

                Dictionary<string, string> pics = new Dictionary<string, string>();  //返回<URL,下载到本地的文件名>
                Dictionary<string, string> links = new Dictionary<string, string>();
                Dictionary<string, string> linkFileNames = new Dictionary<string, string>();
                // Downloads run only when at least one number was collected. GetPicsToLocal
                // returns a map from each collected value to its local file path. GetLinksToLocal
                // returns the same kind of map and also fills linkFileNames with each value's
                // stored file name.
                if (!string.IsNullOrEmpty(picLinkNoFldNames))
                {
                    pics = casePic.GetPicsToLocal(picLinkNoFldNames, tmpDir, true);
                }

                if (!string.IsNullOrEmpty(linkNoFldNames))
                {
                    links = casePic.GetLinksToLocal(linkNoFldNames, tmpDir, linkFileNames);
                }

                #endregion

                #region 读取下载到本地的图片、文件，并将他们转换为Base64编码

                //将Base64编码数据存放到dic
                Dictionary<string, string> picBase64Dictionary = new Dictionary<string, string>();
                // Each downloaded picture is read back and encoded with Pubfunc.File2Base64, keyed
                // by the same value as in the download map.
                foreach (string picUrl in pics.Keys)
                {
                    if (!picBase64Dictionary.ContainsKey(picUrl))
                    {
                        //无扩展名
                        picBase64Dictionary.Add(picUrl, Pubfunc.File2Base64(pics[picUrl]));
                    }
                }

                // Attachments are encoded the same way into a separate dictionary, so the
                // replacement pass can tell the two kinds apart.
                Dictionary<string, string> linkBase64Dictionary = new Dictionary<string, string>();
                foreach (string linkNo in links.Keys)
                {
                    if (!linkBase64Dictionary.ContainsKey(linkNo))
                    {
                        linkBase64Dictionary.Add(linkNo, Pubfunc.File2Base64(links[linkNo]));
                    }
                }

                #endregion

                #region 将文件的url改为base64编码

                // The replacement pass walks every field of every row, and the test looks only at
                // the value text. A value equal to a downloaded picture key gets fileName set to
                // that value plus the local file's extension, and its value replaced by the Base64
                // content. Pictures are checked before attachments. Fields with no match keep
                // their value and an empty fileName.
                foreach (_record record in res.records)
                {
                    foreach (_dt dt in record.dts)
                    {
                        foreach (_data d in dt.datas)
                        {
                            foreach (_fld fld in d.flds)
                            {
                                if (picBase64Dictionary.ContainsKey(fld.value))
                                {
                                    fld.fileName = fld.value + Pubfunc.GetFileExtend(pics[fld.value], true);  //文件名
                                    fld.value = picBase64Dictionary[fld.value];
                                }
                                else if (linkBase64Dictionary.ContainsKey(fld.value))
                                {
                                    // Attachment names come from linkFileNames with the "value_"
                                    // prefix removed. For example, a stored name "123_plan.pdf"
                                    // for the value 123 becomes "plan.pdf".
                                    fld.fileName = linkFileNames[fld.value];
                                    if (!string.IsNullOrEmpty(fld.fileName))
                                    {
                                        fld.fileName = fld.fileName.Replace(fld.value + "_", "");
                                    }
                                    fld.value = linkBase64Dictionary[fld.value];
                                }
                            }
                        }
                    }
                }

                #endregion

                #endregion

                return Api(res);
            }
            catch (Exception ex)
            {
                // An exception ends the call with its message, and the finally block still removes
                // tmpDir.
                return Api(new ResponeBase(ex.Message));
            }
            finally
            {
                // The recursive delete of the per-call folder checks for the folder first, because
                // nothing may ever have been written to it.
                if (System.IO.Directory.Exists(tmpDir))
                {
                    System.IO.Directory.Delete(tmpDir, true);
                }
            }
        }

        /// <summary>
        /// 新建案件
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage NewCase([FromBody] RequestNewCase reqData)
        {
            try
            {
                #region 检查基本参数
                // A null body and each missing required value return invalidReqParams. rtName,
                // filler and at least one record are required in every case; wftName is required
                // only when wfOption is 2.
                if (reqData == null)
                {
                    Models.StateManager.log.log("NewCase :[106]" + errCodeDic[errCode.invalidReqParams]);
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));
                }
                if (string.IsNullOrEmpty(reqData.rtName) || string.IsNullOrEmpty(reqData.filler) ||
                    (reqData.wfOption == 2 && string.IsNullOrEmpty(reqData.wftName)) || reqData.records == null || reqData.records.Count == 0)
                {
                    Models.StateManager.log.log("NewCase :[106]" + errCodeDic[errCode.invalidReqParams]);
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));
                }

                cTmpRepo repo = new cTmpRepo();
                repo.Connect(this.st);
                cTmp tmp = repo.GetOne(reqData.rtName, CESEnum_KeyName.esbyname);
                if (tmp == null)
                {
                    Models.StateManager.log.log("NewCase :[109]" + errCodeDic[errCode.reportNotExist]);
                    return Api(new ResponeBase(errCode.reportNotExist, errCodeDic[errCode.reportNotExist]));
                }

                //检查是否允许调用该回调web服务
                if (!AllowCall(tmp.ObjId))
                {
                    Models.StateManager.log.log("NewCase :[107]" + errCodeDic[errCode.notAllCallCallbackWebService]);
                    return Api(new ResponeBase(errCode.notAllCallCallbackWebService, errCodeDic[errCode.notAllCallCallbackWebService]));
                }

                int defTaskId = 0;//默认的录入节点Id
                int workflowId = 0;
                cWfTasks tasksWf = null;
                string tasks = "";//所有的节点名，指定完成节点时，检查是否存在
                cWorkflowRepo workflowRepo = null;

                // When wfOption is 2 and the template has a workflow, wftName must be one of the
                // task names in the comma list returned by GetWfTasks. Its task id becomes
                // defTaskId, which is passed to each save. In every other case defTaskId stays 0.
                bool bHasWorkflow = repo.hasWorkflow(tmp.RtId, true);
                if (bHasWorkflow && reqData.wfOption == 2)
                {
                    workflowRepo = new cWorkflowRepo();
                    workflowRepo.Connect(this.st);
                    tasks = workflowRepo.GetWfTasks(tmp.RtId, ref workflowId);

                    if (!Pubfunc.ItemExists(reqData.wftName, tasks, ","))
                    {
                        Models.StateManager.log.log("NewCase : 指定的完成节点不存在或该节点被设置为手工指定完成人");
                        return Api(new ResponeBase(Util.GetString(Resources.res.ResourceManager, "R84718", "指定的完成节点不存在或该节点被设置为手工指定完成人")));
                    }
                    
                    // The task id comes from the full workflow object. Tasks.Item looks the task
                    // up by the same name that was just checked against the list.
                    cWorkflow workflow = workflowRepo.GetOne(tmp.RtId, false, false, false, false);
                    tasksWf = workflow.Tasks;
                    defTaskId = tasksWf.Item(reqData.wftName).TId;
                }

                #endregion

                #region 检查所有字段是否有效,检查填报人是否为本系统的成员,检查附件、图片字段的属性

                // All tables and fields of the template are loaded once and reused for checking,
                // value mapping and file saving.
                ESRtTableRepo rtTableRepo = new ESRtTableRepo();
                rtTableRepo.Connect(this.st);
                ESRtTables rtTables = rtTableRepo.GetAll(tmp.RtId);
                if (rtTables == null)
                    return Api(new ResponeBase(rtTableRepo.ErrDescription));

                ESUserRepo userRepo = new ESUserRepo();
                userRepo.Connect(this.st);
                // Users are loaded once here. Both filler modes below search this list by name,
                // ignoring case.
                ESUsers users = userRepo.GetAll();

                //如果基于人员填报，检查填报人是否为本系统的成员
                int filler = 0;
                // fillerType 0 means filler is a user name that must belong to an existing,
                // unlocked user, whose id is then used for every record. Any other fillerType
                // treats filler as "table.field": it must split on '.' into exactly two parts that
                // name an existing field. So "main.owner" passes, while "owner" and "a.b.c" fail.
                if (reqData.fillerType == 0)
                {
                    ESUser user = users.Find(o => o.Name.ToLower() == reqData.filler.ToLower());
                    if (user == null || user.AccState == (int)CESEnum_UserState.locked)
                    {
                        Models.StateManager.log.log("NewCase :" + string.Format(Util.GetString(Resources.res.ResourceManager, "R84724", "填报人 {0} 不存在或已停用"), reqData.filler));
                        return Api(new ResponeBase(string.Format(Util.GetString(Resources.res.ResourceManager, "R84724", "填报人 {0} 不存在或已停用"), reqData.filler)));
                    }

                    filler = user.Id;
                }
                else
                {
                    string[] items = reqData.filler.Split('.');
                    if (items.Length != 2 || rtTables.FindFld(items[0], items[1]) == null)
                    {
                        Models.StateManager.log.log("NewCase :" + string.Format(Util.GetString(Resources.res.ResourceManager, "R84725", "填报人字段 {0} 不存在"), reqData.filler));
                        return Api(new ResponeBase(string.Format(Util.GetString(Resources.res.ResourceManager, "R84725", "填报人字段 {0} 不存在"), reqData.filler)));
                    }
                }

                //需要处理的图片个数和附件个数
                int picCount = 0;
                int attachCount = 0;

                // This checking pass runs before anything is written. An unknown table or field
                // throws, and the catch turns the message into the response. The pass also counts
                // files, one per field with a fileName whose base type is picture or attachment. A
                // fileName on any other kind of field is ignored.
                foreach (_record record in reqData.records)
                {
                    foreach (_dt dt in record.dts)
                    {
                        //检查数据表是否存在
                        ESRtTable rtTable = rtTables.Item(dt.dtName);
                        if (rtTable == null)
                        {
                            throw new Exception(string.Format(Util.GetString(Resources.res.ResourceManager, "R84719", "数据表 {0} 不存在"), dt.dtName));
                        }

                        foreach (_data data in dt.datas)
                        {
                            foreach (_fld fld in data.flds)
                            {
                                ESRtField rtField = rtTable.Fields.Item(fld.fldName);
                                if (rtField == null)
                                {
                                    throw new Exception(string.Format(Util.GetString(Resources.res.ResourceManager, "R84720", "{0} 不是有效的字段"), fld.fldName));
                                }

                                if (!string.IsNullOrEmpty(fld.fileName))
                                {
                                    if (rtField.BaseType == CESEnum_BaseType.esBaseTypePic)
                                    {
                                        picCount += 1;
                                    }
                                    else if (rtField.BaseType == CESEnum_BaseType.esBaseTypeLink)
                                    {
                                        attachCount += 1;
                                    }
                                }
                            }
                        }
                    }
                }

                #endregion

                #region 如果有图片、附件，则生成保存图片、附件使用的编号

                string[] picNos = null;
                string[] attachNos = null;

                int picIndex = 0;
                int attachIndex = 0;

                // GetSysId_s reserves the requested number of ids as one comma-separated string.
                // With picCount 3 the split yields three picture numbers, which are consumed one
                // by one while saving.
                if (picCount>0)
                {
                    string picNosStr = DBHelper.GetSysId_s(this.st, CESEnum_SysId.SysIdPicNo, picCount);
                    picNos = picNosStr.Split(',');
                }

                if (attachCount>0)
                {
                    string attachNosStr = DBHelper.GetSysId_s(this.st, CESEnum_SysId.SysIdLinkNo, attachCount);
                    attachNos = attachNosStr.Split(',');
                }
                

                #endregion

                #region 保存数据

                ESWebBook webBook = new ESWebBook();
                webBook.connect(this.st);

                string sRef = "";
                string actors = "";  //不符合要求的数据集合
                // i is the one-based record position used in error messages.
                int i = 0;  //第i条记录检查
                Dictionary<string, ArrayList> ht = null;

                foreach (_record record in reqData.records)
                {
                    i += 1;
                    // With a field-based filler the id is cleared for each record. A record whose
                    // filler field is absent or invalid is then saved with 0, not with the
                    // previous record's user.
                    if (reqData.fillerType == 1)
                    {//如果使用字段为填报人，则每次保存时，都需要清空填报人
                        filler = 0;
                    }

                    // ht maps each field id to the values of that field across all rows of the
                    // record. Values from several detail rows of one field accumulate in row
                    // order.
                    ht = new Dictionary<string, ArrayList>();//键：字段Id，值：字段对应的值

                    foreach (_dt dt in record.dts)
                    {
                        ESRtTable rtTable = rtTables.Item(dt.dtName);
                        foreach (_data data in dt.datas)
                        {
                            foreach (_fld fld in data.flds)
                            {
                                ESRtField rtField = rtTable.Fields.Item(fld.fldName);
                                string v = "";//默认值
                                // Picture and attachment fields store the reserved number in place
                                // of their content, which stays in fld.value; picLinkNo records
                                // the number for the file pass. Numbers are taken in the same
                                // order and under the same condition as the counting pass, so
                                // picIndex and attachIndex end exactly at picCount and
                                // attachCount. Such a field without a fileName is saved as an
                                // empty string.
                                if (rtField.BaseType == CESEnum_BaseType.esBaseTypePic)
                                {
                                    if (!string.IsNullOrEmpty(fld.fileName))
                                    {
                                        v = picNos[picIndex];
                                        fld.picLinkNo = v;
                                        picIndex += 1;
                                    }
                                }
                                else if (rtField.BaseType == CESEnum_BaseType.esBaseTypeLink)
                                {
                                    if (!string.IsNullOrEmpty(fld.fileName))
                                    {
                                        v = attachNos[attachIndex];
                                        fld.picLinkNo = v;
                                        attachIndex += 1;
                                    }
                                }
                                else
                                {
                                    // Other fields keep the caller's text, with null stored as an
                                    // empty string.
                                    v = fld.value;
                                    if (v == null)
                                    {
                                        v = "";
                                    }
                                }

                                ArrayList values;
                                if (ht.ContainsKey(rtField.Id.ToString()))
                                {
                                    values = ht[rtField.Id.ToString()];
                                }
                                else
                                {
                                    values = new ArrayList();
                                    ht.Add(rtField.Id.ToString(), values);
                                }
                                values.Add(v);

                                //填报人来自主表字段时，按字段值查找填报人
                                if (reqData.fillerType == 1 && rtTable.Style == CESEnum_TabStyle.unknown && reqData.filler == $"{dt.dtName}.{fld.fldName}")
                                {
                                    // This runs only when fillerType is 1, the table's Style is
                                    // unknown and "table.field" matches filler exactly, case
                                    // included. The field value is then looked up as a user name.
                                    // A missing or locked user adds a numbered message to actors
                                    // but does not stop the save, and filler stays 0 for this
                                    // record unless another row sets it.
                                    ESUser user = users.Find(o => o.Name.ToLower() == v.ToLower());
                                    if (user == null || user.AccState == (int)CESEnum_UserState.locked)
                                    {
                                        Pubfunc.f_appItemToList(string.Format(Util.GetString(Resources.res.ResourceManager, "R84726", "第 {0} 条数据的填报人 {1} 不存在或已停用"), i.ToString(), v), ref actors, "|");
                                    }
                                    else
                                    {
                                        filler = user.Id;
                                    }
                                }
                            }
                        }
                    }

                    //逐条保存数据
                    if (!webBook.NewCase(st.db, tmp.RtId, filler, ref sRef, ht, 0, false, reqData.wfOption == 1, true, defTaskId))
                    {
                        // Each record is saved separately with its own filler. wfOption 1 is
                        // passed as a flag and defTaskId as the task. A failed save adds webBook's
                        // error text, numbered by record, and the loop moves on, so later records
                        // are still attempted.
                        Pubfunc.f_appItemToList(string.Format(Util.GetString(Resources.res.ResourceManager, "R84727", "第 {0} 条数据保存出错：{1}"), i.ToString(), webBook.errDesc()), ref actors, "|");
                    }
                }
                #endregion

                #region 保存图片、附件字段中的文件

                // This file pass runs after all records are saved. Every field given a picLinkNo
                // becomes one entry carrying its number, fileName, Base64 content and field
                // details, grouped by table name without regard to case. iType is 1 for a picture
                // and 2 for an attachment, and isMulti follows the field's SpecialBaseType.
                Dictionary<string, List<CESType_PicOrLinkInfoByBase64>> bulkPicOrLink = new Dictionary<string, List<CESType_PicOrLinkInfoByBase64>>(StringComparer.OrdinalIgnoreCase);//键：数据表名，值：所有图片、附件
                foreach (_record record in reqData.records)
                {
                    foreach (_dt dt in record.dts)
                    {
                        ESRtTable rtTable = rtTables.Item(dt.dtName);
                        foreach (_data data in dt.datas)
                        {
                            foreach (_fld fld in data.flds)
                            {
                                if (!string.IsNullOrEmpty(fld.picLinkNo))
                                {
                                    ESRtField rtField = rtTable.Fields.Item(fld.fldName);

                                    CESType_PicOrLinkInfoByBase64 picOrLink = new CESType_PicOrLinkInfoByBase64();
                                    picOrLink.no = fld.picLinkNo;
                                    picOrLink.fileName = fld.fileName;
                                    picOrLink.base64 = fld.value;
                                    picOrLink.rtfId = rtField.Id;
                                    picOrLink.rtfName = rtField.Name;
                                    picOrLink.sh = rtField.SheetId;
                                    picOrLink.iType = rtField.BaseType == CESEnum_BaseType.esBaseTypePic ? 1 : 2;
                                    picOrLink.isMulti = rtField.SpecialBaseType == CESEnum_SpecialBaseType.str;

                                    if (!bulkPicOrLink.ContainsKey(dt.dtName))
                                    {
                                        bulkPicOrLink.Add(dt.dtName, new List<CESType_PicOrLinkInfoByBase64>());
                                    }
                                    bulkPicOrLink[dt.dtName].Add(picOrLink);
                                }
                            }
                        }
                    }
                }

                // One BatchInsPicOrLink call stores all files for the request. If it fails, the
                // error is added to actors in the same way as a record failure.
                if (bulkPicOrLink.Count > 0)
                {
                    ESCasePic casePic = new ESCasePic();
                    casePic.Connect(this.st);
                    if (!casePic.BatchInsPicOrLink(bulkPicOrLink, tmp.RtId, rtTables))
                    {
                        Pubfunc.f_appItemToList(string.Format(Util.GetString(Resources.res.ResourceManager, "R84728", "保存图片、附件出错：{0}"), casePic.ErrDescription), ref actors, "|");
                    }
                }

                #endregion

                // Collected messages are returned together as one text, joined with '|'. This
                // method does not undo records that NewCase already stored, so a failure response
                // can follow a partial save.
                if (!string.IsNullOrEmpty(actors))
                {
                    return Api(new ResponeBase(actors));
                }

                webBook.CloseLocalDba();
                ResponeBase res = new ResponeBase(errCode.success, errCodeDic[errCode.success]);
                // The final log line records hint, errcode and errmsg of the success response.
                Models.StateManager.log.log(string.Format("NewCase final:hint={0},errcode={1},errmsg={2}", res.hint, res.errcode, res.errmsg));
                return Api(res);
            }
            catch (Exception ex)
            {
                Models.StateManager.log.log("NewCase Exception:" + ex.Message);
                return Api(new ResponeBase(ex.Message));
            }
        }


        /// <summary>
        /// 删除案件
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage DeleteCase([FromBody] RequestDeleteCase reqData)
        {
            try
            {
                #region 检查基本参数
                if (reqData == null)
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));
                // rtName is required, together with either rcIds or at least one condition.
                if (string.IsNullOrEmpty(reqData.rtName) || (string.IsNullOrEmpty(reqData.rcIds) && (reqData.cond == null || reqData.cond.Count == 0)))
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));

                cTmpRepo repo = new cTmpRepo();
                repo.Connect(this.st);
                cTmp tmp = repo.GetOne(reqData.rtName, CESEnum_KeyName.esbyname);
                if (tmp == null)
                    return Api(new ResponeBase(errCode.reportNotExist, errCodeDic[errCode.reportNotExist]));

                //检查是否允许调用该回调web服务
                if (!AllowCall(tmp.ObjId))
                    return Api(new ResponeBase(errCode.notAllCallCallbackWebService, errCodeDic[errCode.notAllCallCallbackWebService]));

                #endregion

                #region 获取需要删除的案件rcIds

                string rcIds = "";
                // Given rcIds are used as they are, and any conditions are then ignored.
                if (!string.IsNullOrEmpty(reqData.rcIds))
                {
                    rcIds = reqData.rcIds;
                }
                else
                {
                    ESRtTableRepo rtTableRepo = new ESRtTableRepo();
                    rtTableRepo.Connect(this.st);
                    ESRtTables rtTables = rtTableRepo.GetAll(tmp.RtId);
                    if (rtTables == null)
                        return Api(new ResponeBase(rtTableRepo.ErrDescription));
                    #region 拼接where语句
                    //拼Where语句
                    XmlDocument wheredoc = new XmlDocument();
                    // Conditions become a filter XML: one <filter op="and"> root holding a <cond>
                    // for each entry, so every condition must hold. Each entry names its table and
                    // field, and both must exist or the request fails by exception. An op not
                    // found in the comma list cstParamOp falls back to "=". value and value1 go
                    // into v1 and v2.
                    XmlElement eFilterFlds = wheredoc.CreateElement("filter");
                    eFilterFlds.SetAttribute("op", "and");
                    foreach (var cond in reqData.cond)
                    {
                        ESRtTable rtTable = rtTables.Item(cond.dtName);
                        if (rtTable == null)
                        {
                            throw new Exception(string.Format(Util.GetString(Resources.res.ResourceManager, "R84719", "数据表 {0} 不存在"), cond.dtName));
                        }

                        ESRtField rtField = rtTable.Fields.Item(cond.fldName);
                        if (rtField == null)
                        {
                            throw new Exception(string.Format(Util.GetString(Resources.res.ResourceManager, "R84720", "{0} 不是有效的字段"), cond.fldName));
                        }

                        XmlElement eCondFlds = wheredoc.CreateElement("cond");
                        eCondFlds.SetAttribute("op1", Pubfunc.f_itemExists(cond.op, cstParamOp, ",") ? cond.op : "=");
                        // The table name is wrapped in the brackets SqlHelper.AddSquareBrackets
                        // chooses for the current dbms type.
                        eCondFlds.SetAttribute("refName", SqlHelper.AddSquareBrackets(rtTable.Name, this.st.dbmsType));
                        Util.SetAttribute(eCondFlds, "dataType", (int)rtField.BaseType);
                        eCondFlds.SetAttribute("v1", cond.value);
                        eCondFlds.SetAttribute("v2", cond.value1);
                        eCondFlds.SetAttribute("type", "0");//datafldname
                        eCondFlds.SetAttribute("rtfId", rtField.Id.ToString());
                        eCondFlds.SetAttribute("rttId", rtTable.Id.ToString());
                        eCondFlds.SetAttribute("rtfName", rtField.RealName);

                        eCondFlds.SetAttribute("rtTName", rtTable.Name);

                        eFilterFlds.AppendChild(eCondFlds);
                    }

                    string s = eFilterFlds.OuterXml;
                    
                    int totle = 0;
                    string strErr = "";

                    CESType_UserOption userOption = new CESType_UserOption();

                    //按条件查询需要删除的案件
                    cGetData _getdata = new cGetData();
                    _getdata.Connect(st);
                    // This field spec asks for the report's datatable. From each returned row only
                    // _rcId is read.
                    string fields = "<fields><field name=\"report\"><c>datatable</c></field></fields>";

                    // The first table of the template is named as the table to query, with the XML
                    // filter in s. Every matching row adds its _rcId to rcIds through
                    // f_appItemToList. If no row matches, the call returns caseNotExist and the
                    // delete is not attempted.
                    IESRecordset rs = _getdata.GetData(tmp.RtId, rtTables, rtTables.Item(0).Name, ref totle, ref strErr, userOption, 0, 0, 0, "", s, fields, "", "", CESEnum_OrdType.eOrderByAsc);
                    using (rs)
                    {
                        while(!rs.eof)
                        {
                            Pubfunc.f_appItemToList(rs.get_fieldsText("_rcId"), ref rcIds);
                            rs.MoveNext();
                        }
                    }
                    if (string.IsNullOrEmpty(rcIds))
                    {
                        return Api(new ResponeBase(errCode.caseNotExist, errCodeDic[errCode.caseNotExist]));
                    }
                    #endregion
                }
                #endregion

                //删除id对应的案件
                cSaveResult saveRes = new cSaveResult();
                cESM esm = new cESM();
                esm.Connect(this.st);
                // CaseDelete removes all collected ids in one call. A false return sends back
                // esm.ErrDescription.
                if (!esm.CaseDelete(rcIds, tmp.RtId, ref saveRes))
                {
                    return Api(new ResponeBase(esm.ErrDescription));
                }

                ResponeBase res = new ResponeBase(errCode.success, errCodeDic[errCode.success]);
                return Api(res);
            }
            catch (Exception ex)
            {
                return Api(new ResponeBase(ex.Message));
            }
        }

        /// <summary>
        /// 修改案件
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage UpdateCase([FromBody] RequestUpdateCase reqData)
        {
            try
            {
                #region 检查基本参数

                if (reqData == null)
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));
                if (string.IsNullOrEmpty(reqData.rtName) || reqData.records == null || reqData.records.Count == 0)
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));

                cTmpRepo repo = new cTmpRepo();
                repo.Connect(this.st);
                cTmp tmp = repo.GetOne(reqData.rtName, CESEnum_KeyName.esbyname);
                if (tmp == null)
                    return Api(new ResponeBase(errCode.reportNotExist, errCodeDic[errCode.reportNotExist]));

                //检查是否允许调用该回调web服务
                if (!AllowCall(tmp.ObjId))
                    return Api(new ResponeBase(errCode.notAllCallCallbackWebService, errCodeDic[errCode.notAllCallCallbackWebService]));

                //是否包含办理过程
                Boolean bHasWorkflow = repo.hasWorkflow(tmp.RtId, false);

                #endregion

                #region 检查所有字段是否有效,检查附件、图片字段的属性

                ESRtTableRepo rtTableRepo = new ESRtTableRepo();
                rtTableRepo.Connect(this.st);
                ESRtTables rtTables = rtTableRepo.GetAll(tmp.RtId);
                if (rtTables == null)
                    return Api(new ResponeBase(rtTableRepo.ErrDescription));

                //需要处理的图片个数和附件个数
                int picCount = 0;
                int attachCount = 0;

                // This is the same checking and counting pass as for new cases. An unknown table
                // or field throws before any row is changed.
                foreach (_record record in reqData.records)
                {
                    foreach (_dt dt in record.dts)
                    {
                        //检查数据表是否存在
                        ESRtTable rtTable = rtTables.Item(dt.dtName);
                        if (rtTable == null)
                        {
                            throw new Exception(string.Format(Util.GetString(Resources.res.ResourceManager, "R84719", "数据表 {0} 不存在"), dt.dtName));
                        }

                        foreach (_data data in dt.datas)
                        {
                            foreach (_fld fld in data.flds)
                            {
                                ESRtField rtField = rtTable.Fields.Item(fld.fldName);
                                if (rtField == null)
                                {
                                    throw new Exception(string.Format(Util.GetString(Resources.res.ResourceManager, "R84720", "{0} 不是有效的字段"), fld.fldName));
                                }

                                if (!string.IsNullOrEmpty(fld.fileName))
                                {
                                    if (rtField.BaseType == CESEnum_BaseType.esBaseTypePic)
                                    {
                                        picCount += 1;
                                    }
                                    else if (rtField.BaseType == CESEnum_BaseType.esBaseTypeLink)
                                    {
                                        attachCount += 1;
                                    }
                                }
                            }
                        }
                    }
                }
                #endregion

                #region 如果有图片、附件，则生成保存图片、附件使用的编号

                string[] picNos = null;
                string[] attachNos = null;

                int picIndex = 0;
                int attachIndex = 0;
                // Numbers for new files are reserved the same way as for new cases, so every
                // uploaded file is stored under a fresh number.
                if (picCount > 0)
                {
                    string picNosStr = DBHelper.GetSysId_s(st, CESEnum_SysId.SysIdPicNo, picCount);

                    picNos = picNosStr.Split(',');
                }
                if (attachCount > 0)
                {
                    string attachNosStr = DBHelper.GetSysId_s(st, CESEnum_SysId.SysIdLinkNo, attachCount);

                    attachNos = attachNosStr.Split(',');
                }


                #endregion

                #region 保存数据

                string actors = "";  //不符合要求的数据集合
                int i = 0;  //第i条记录检查

                // Each table of each record is updated on its own. Its rows become a list of
                // dictionaries keyed by field id, while the columns rn and cn are kept under their
                // own names. The dictionary ignores case and Add throws on a repeated key, so a
                // row that names the same field twice ends the whole request through the catch.
                foreach (_record record in reqData.records)
                {
                    i += 1;
                    foreach (_dt dt in record.dts)
                    {
                        ESRtTable rtTable = rtTables.Item(dt.dtName);
                        List<Dictionary<string, string>> rs = new List<Dictionary<string, string>>();

                        foreach (_data data in dt.datas)
                        {
                            Dictionary<string, string> d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

                            foreach (_fld fld in data.flds)
                            {
                                if ((fld.fldName == "rn") || (fld.fldName == "cn"))
                                {
                                    d.Add(fld.fldName, fld.value);
                                }
                                else
                                {
                                    ESRtField rtField = rtTable.Fields.Item(fld.fldName);
                                    string v = "";//默认值
                                    // File fields get the next reserved number and keep their
                                    // Base64 content in fld.value for the file pass. Without a
                                    // fileName they are written as empty strings, as are null
                                    // values of other fields.
                                    if (rtField.BaseType == CESEnum_BaseType.esBaseTypePic)
                                    {
                                        if (!string.IsNullOrEmpty(fld.fileName))
                                        {
                                            v = picNos[picIndex];
                                            fld.picLinkNo = v;
                                            picIndex += 1;
                                        }
                                    }
                                    else if (rtField.BaseType == CESEnum_BaseType.esBaseTypeLink)
                                    {
                                        if (!string.IsNullOrEmpty(fld.fileName))
                                        {
                                            v = attachNos[attachIndex];
                                            fld.picLinkNo = v;
                                            attachIndex += 1;
                                        }
                                    }
                                    else
                                    {
                                        v = fld.value;
                                        if (v == null)
                                        {
                                            v = "";
                                        }
                                    }
                                    d.Add(rtField.Id.ToString(), v);
                                }
                            }
                            rs.Add(d);
                        }
                        //逐条保存数据
                        if (!rtTableRepo.UpdateRtData(rtTable, tmp.RtId, record.rcId, bHasWorkflow, rs))
                        {
                            // UpdateRtData receives the table, the template id, the record's rcId,
                            // the workflow flag read earlier with hasWorkflow(false) and the rows.
                            // A failure is recorded in actors with the record position, and the
                            // remaining tables and records are still processed.
                            Pubfunc.f_appItemToList(string.Format(Util.GetString(Resources.res.ResourceManager, "R84727", "第 {0} 条数据保存出错：{1}"), i.ToString(), rtTableRepo.ErrDescription), ref actors, "|");
                        }
                    }
                }
                #endregion

                #region 保存图片、附件字段中的文件

                // New files are grouped by table name and stored with a single bulk insert, as for
                // new cases.
                Dictionary<string, List<CESType_PicOrLinkInfoByBase64>> bulkPicOrLink = new Dictionary<string, List<CESType_PicOrLinkInfoByBase64>>(StringComparer.OrdinalIgnoreCase);//键：数据表名，值：所有图片、附件
                foreach (_record record in reqData.records)
                {
                    foreach (_dt dt in record.dts)
                    {
                        ESRtTable rtTable = rtTables.Item(dt.dtName);
                        foreach (_data data in dt.datas)
                        {
                            foreach (_fld fld in data.flds)
                            {
                                if (!string.IsNullOrEmpty(fld.picLinkNo))
                                {
                                    ESRtField rtField = rtTable.Fields.Item(fld.fldName);

                                    CESType_PicOrLinkInfoByBase64 picOrLink = new CESType_PicOrLinkInfoByBase64();
                                    picOrLink.no = fld.picLinkNo;
                                    picOrLink.fileName = fld.fileName;
                                    picOrLink.base64 = fld.value;
                                    picOrLink.rtfId = rtField.Id;
                                    picOrLink.rtfName = rtField.Name;
                                    picOrLink.sh = rtField.SheetId;
                                    picOrLink.iType = rtField.BaseType == CESEnum_BaseType.esBaseTypePic ? 1 : 2;
                                    picOrLink.isMulti = rtField.SpecialBaseType == CESEnum_SpecialBaseType.str;

                                    if (!bulkPicOrLink.ContainsKey(dt.dtName))
                                    {
                                        bulkPicOrLink.Add(dt.dtName, new List<CESType_PicOrLinkInfoByBase64>());
                                    }
                                    bulkPicOrLink[dt.dtName].Add(picOrLink);
                                }
                            }
                        }
                    }
                }

                if (bulkPicOrLink.Count > 0)
                {
                    ESCasePic casePic = new ESCasePic();
                    casePic.Connect(this.st);
                    if (!casePic.BatchInsPicOrLink(bulkPicOrLink, tmp.RtId, rtTables))
                    {
                        Pubfunc.f_appItemToList(string.Format(Util.GetString(Resources.res.ResourceManager, "R84728", "保存图片、附件出错：{0}"), casePic.ErrDescription), ref actors, "|");
                    }
                }

                #endregion

                // Any collected message makes the whole reply an error. This method does not undo
                // updates that succeeded.
                if (!string.IsNullOrEmpty(actors))
                {
                    return Api(new ResponeBase(actors));
                }
                else
                {
                    return Api(new ResponeBase(errCode.success, errCodeDic[errCode.success]));
                }
            }
            catch(Exception ex)
            {
                return Api(new ResponeBase(ex.Message));
            }
        }

        #region 用户操作*********************************

        /// <summary>
        /// 设置用户信息
        /// </summary>
        /// <param name="user"></param>
        /// <param name="users"></param>
        /// <param name="reqData"></param>
        /// <param name="attrs">返回值，要修改的扩展属性</param>
        private void SetUserInfo(ESUser user, ESUsers users, RequestUserInfo reqData, out ESAddPropSettings attrs)
        {
            // Copies the login and name from the request into user, and through attrs tells the
            // caller which extended property settings to save. AddUser and UpdateUser both call it
            // before CheckUnique and Save.
            user.Login = reqData.userLogin;
            user.Name = reqData.userName;
            //姓名重复时，在姓名后追加序号：悟空，悟空1，悟空2
            string NewName = user.Name;
            int i = 0;
            // Name clashes are resolved by numbering. While another user with a different login
            // has the same name (ignoring case), the name becomes the requested name plus i. With
            // "Wukong" and "Wukong1" taken, a new user gets "Wukong2". The user's own login is
            // excluded, so updating a user does not count their own record as a clash.
            while (users.Exists(t => (String.Compare(t.Name, user.Name, true) == 0) && (String.Compare(t.Login, user.Login, true) != 0)))
            {
                i += 1;
                user.Name = NewName + i;
            }

            user.MobilePhone = reqData.mobilePhone;
            user.Email = reqData.email;

            // attrs stays null when no extended properties are supplied, and Save then receives
            // null.
            attrs = null;
            if (reqData.attrs != null && reqData.attrs.Count > 0)
            {
                ESAddPropSettingRepo repo = new ESAddPropSettingRepo();
                repo.Connect(this.st);
                int total = 0;
                // All extended property settings are loaded and then narrowed twice. The loops run
                // backwards so that RemoveAt does not skip the item that slides into the removed
                // slot.
                attrs = repo.GetAll(ref total, true);

                #region 过滤掉，非客户开发的【属性结构体名="权限类型"】
                for (i = attrs.Count - 1; i >= 0; i--)
                {
                    // Only settings whose RealName starts with "[APF" are kept.
                    if (!attrs[i].RealName.StartsWith("[APF"))
                    {
                        attrs.RemoveAt(i);
                    }
                }
                #endregion

                List<string> validAttrNames = new List<string>();//有效的扩展属性
                // Requested keys are matched to settings by Name, case included, and unknown keys
                // are dropped without a message.
                foreach (string key in reqData.attrs.Keys)
                {
                    //过滤掉，系统中没有的扩展属性
                    ESAddPropSetting attr = attrs.FirstOrDefault(t => t.Name == key);
                    if (attr != null)
                    {
                        // The value is stored under RealName without its brackets, so "[APFDept]"
                        // becomes the key "APFDept" in user.AddProp.List.
                        user.AddProp.List.Add(attr.RealName.Trim('[', ']'), reqData.attrs[key]);  //真实名
                        validAttrNames.Add(attr.RealName);
                    }
                }

                #region 只保留用户提供的扩展属性
                // Finally attrs is cut down to the settings the request actually supplied, so Save
                // receives only those.
                for (i = attrs.Count - 1; i >= 0; i--)
                {
                    if (!validAttrNames.Contains(attrs[i].RealName))
                    {
                        attrs.RemoveAt(i);
                    }
                }
                #endregion
            }          
        }

        /// <summary>
        /// Creates a user. DispName takes the requested name before SetUserInfo may add a number to
        /// Name, so the display name keeps the plain text. CheckUnique runs before Save, and its
        /// message is returned when it fails.
        /// </summary>
        [HttpPost]
        public HttpResponseMessage AddUser([FromBody] RequestUserInfo reqData)
        {
            try
            {
                #region 检查基本参数

                if (reqData == null || string.IsNullOrEmpty(reqData.userLogin) || string.IsNullOrEmpty(reqData.userName))
                                   return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));

                ESUserRepo repo = new ESUserRepo();
                repo.Connect(this.st);
                // The full user list is needed for the name numbering in SetUserInfo. A null list
                // means the read failed.
                ESUsers users = repo.GetAll();
                if (users == null)
                    return Api(new ResponeBase(repo.ErrDescription));
               
                #endregion

                ESUser user = new ESUser();
                user.DispName = reqData.userName;

                //扩展属性
                ESAddPropSettings attrs;
                SetUserInfo(user, users, reqData, out attrs);

                //调用ESDesktop系统的repo新增用户
                string err = "";
                if (!repo.CheckUnique(user, ref err))
                {
                    return Api(new ResponeBase(err));
                }

                if (!repo.Save(ref user, addPropSettings:attrs))
                {
                    return Api(new ResponeBase(repo.ErrDescription));
                }
                return Api(new ResponeSucc());
            }
            catch (Exception ex)
            {
                return Api(new ResponeBase(ex.Message));
            }
        }

        /// <summary>
        /// Updates the user found by userLogin. The login is then set to the same value used for
        /// the lookup, and DispName is left as stored. Name numbering, the uniqueness check and the
        /// save follow the same steps as AddUser.
        /// </summary>
        [HttpPost]
        public HttpResponseMessage UpdateUser([FromBody] RequestUserInfo reqData)
        {
            try
            {
                #region 检查基本参数

                if (reqData == null || string.IsNullOrEmpty(reqData.userLogin) || string.IsNullOrEmpty(reqData.userName))
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));

                ESUserRepo repo = new ESUserRepo();
                repo.Connect(this.st);
                ESUser user = repo.GetOne(reqData.userLogin,CESEnum_KeyName.esbylogin);
                // A login with no matching user returns repo.ErrDescription as the message.
                if (user == null)
                    return Api(new ResponeBase(repo.ErrDescription));

                ESUsers users = repo.GetAll();
                if (users == null)
                    return Api(new ResponeBase(repo.ErrDescription));

                #endregion

                //扩展属性
                ESAddPropSettings attrs;
                SetUserInfo(user, users, reqData, out attrs);

                //调用ESDesktop系统的repo修改用户
                string err = "";
                if (!repo.CheckUnique(user, ref err))
                {
                    return Api(new ResponeBase(err));
                }

                if (!repo.Save(ref user,addPropSettings:attrs))
                {
                    return Api(new ResponeBase(repo.ErrDescription));
                }
                return Api(new ResponeSucc());
            }
            catch (Exception ex)
            {
                return Api(new ResponeBase(ex.Message));
            }
        }

        /// <summary>
        /// Removes the user found by login, through repo.Delete with the user's id.
        /// </summary>
        [HttpPost]
        public HttpResponseMessage DeleteUser([FromBody] RequestUserInfo reqData)
        {
            try
            {
                #region 检查基本参数

                if (reqData == null || string.IsNullOrEmpty(reqData.userLogin))
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));

                ESUserRepo repo = new ESUserRepo();
                repo.Connect(this.st);
                ESUser user = repo.GetOne(reqData.userLogin, CESEnum_KeyName.esbylogin);
                if (user == null)
                    return Api(new ResponeBase(repo.ErrDescription));
              
                #endregion

                //调用ESDesktop系统的repo删除用户
                if (!repo.Delete(user.Id))
                {
                    return Api(new ResponeBase(repo.ErrDescription));
                }
                return Api(new ResponeSucc());
            }
            catch (Exception ex)
            {
                return Api(new ResponeBase(ex.Message));
            }
        }

        /// <summary>
        /// 停用
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage DisableUser([FromBody] RequestUserInfo reqData)
        {
            // Sets the user's state to locked. NewCase refuses locked users as fillers, whether
            // the filler is given by name or through a filler field.
            try
            {
                #region 检查基本参数

                if (reqData == null || string.IsNullOrEmpty(reqData.userLogin))
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));


                ESUserRepo repo = new ESUserRepo();
                repo.Connect(this.st);
                ESUser user = repo.GetOne(reqData.userLogin, CESEnum_KeyName.esbylogin);
                if (user == null)
                    return Api(new ResponeBase(repo.ErrDescription));

                #endregion

                //调用ESDesktop系统的repo停用用户
                if (!repo.UpdateUserState(user.Id.ToString(), CESEnum_UserState.locked))
                {
                    return Api(new ResponeBase(repo.ErrDescription));
                }
                return Api(new ResponeSucc());
            }
            catch (Exception ex)
            {
                return Api(new ResponeBase(ex.Message));
            }
        }

        /// <summary>
        /// 启用
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage EnableUser([FromBody] RequestUserInfo reqData)
        {
            // Sets the user's state back to normal, the reverse of DisableUser.
            try
            {
                #region 检查基本参数

                if (reqData == null || string.IsNullOrEmpty(reqData.userLogin))
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));


                ESUserRepo repo = new ESUserRepo();
                repo.Connect(this.st);
                ESUser user = repo.GetOne(reqData.userLogin, CESEnum_KeyName.esbylogin);
                if (user == null)
                    return Api(new ResponeBase(repo.ErrDescription));

                #endregion

                //调用ESDesktop系统的repo启用用户
                if (!repo.UpdateUserState(user.Id.ToString(), CESEnum_UserState.normal))
                {
                    return Api(new ResponeBase(repo.ErrDescription));
                }
                return Api(new ResponeSucc());
            }
            catch (Exception ex)
            {
                return Api(new ResponeBase(ex.Message));
            }
        }
        #endregion*********************************

        /// <summary>
        /// 批量导入
        /// </summary>
        /// <param name="reqData"></param>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage NewCaseByXl([FromBody]RequestNewCaseXl reqData)
        {
            try
            {
                #region 检查基本参数

                // rtName and the Base64 workbook in file are required.
                if (reqData == null || string.IsNullOrEmpty(reqData.rtName) || string.IsNullOrEmpty(reqData.file)
                     )
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));

                cTmpRepo repo = new cTmpRepo();
                repo.Connect(this.st);
                cTmp tmp = repo.GetOne(reqData.rtName, CESEnum_KeyName.esbyname);
                //检查报表是否存在
                if (tmp == null)
                    return Api(new ResponeBase(errCode.reportNotExist, errCodeDic[errCode.reportNotExist]));

                //检查是否允许调用该回调web服务
                if (!AllowCall(tmp.ObjId))
                    return Api(new ResponeBase(errCode.notAllCallCallbackWebService, errCodeDic[errCode.notAllCallCallbackWebService]));

                #endregion

                #region 保存前端上传的excel文件
                //创建临时文件夹
                if (!Directory.Exists(Util.SesWorkDir(st)))
                {
                    Directory.CreateDirectory(Util.SesWorkDir(st));
                }
                // The session work directory is created on demand. The workbook is written there
                // under the current tick count, with .xls when type is 0 and .xlsx otherwise.
                // Convert.FromBase64String throws on text that is not Base64, and the catch
                // returns that message.
                string xlsFile = Util.SesWorkDir(st) + Path.DirectorySeparatorChar + DateTime.Now.Ticks + (reqData.type == 0 ? ".xls" : ".xlsx");
                Util.Save(Convert.FromBase64String(reqData.file), xlsFile);

                #endregion

                #region 图片、附件相关初始化
                ESRtTables rtTables = null;
                Dictionary<string, string> attrDic = null;//键：字段Id-行号，值：图片、附件编号
                // Attached files are optional. Each entry needs both file and fileName, or the
                // call returns at once. Its table and field must exist, or an exception ends the
                // call. Counting by field base type works as in NewCase.
                if (reqData.attrs != null && reqData.attrs.Count > 0)
                {
                    #region 预处理，记录图片、附件的个数
                    ESRtTableRepo rtTableRepo = new ESRtTableRepo();
                    rtTableRepo.Connect(this.st);
                    rtTables = rtTableRepo.GetAll(tmp.RtId);
                    if (rtTables == null)
                        return Api(new ResponeBase(rtTableRepo.ErrDescription));

                    //需要处理的图片个数和附件个数
                    int picCount = 0;
                    int attachCount = 0;

                    foreach (RequestNewCaseXlAttr attr in reqData.attrs)
                    {
                        if (string.IsNullOrEmpty(attr.file) || string.IsNullOrEmpty(attr.fileName))
                        {
                            return Api(new ResponeBase(Util.GetString(Resources.res.ResourceManager, "R84741", "表单附件的文件名和文件内容不能为空")));
                        }

                        ESRtTable rtTable = rtTables.Item(attr.dtName);
                        if (rtTable == null)
                        {
                            throw new Exception(string.Format(Util.GetString(Resources.res.ResourceManager, "R84719", "数据表 {0} 不存在"), attr.dtName));
                        }

                        ESRtField rtField = rtTable.Fields.Item(attr.fldName);
                        if (rtField == null)
                        {
                            throw new Exception(string.Format(Util.GetString(Resources.res.ResourceManager, "R84720", "{0} 不是有效的字段"), attr.fldName));
                        }

                        if (!string.IsNullOrEmpty(attr.fileName))
                        {
                            if (rtField.BaseType == CESEnum_BaseType.esBaseTypePic)
                            {
                                picCount += 1;
                            }
                            else if (rtField.BaseType == CESEnum_BaseType.esBaseTypeLink)
                            {
                                attachCount += 1;
                            }
                        }
                    }
                    #endregion
                    #region 生成文件编号
                    if (picCount > 0 || attachCount > 0)
                    {
                        string[] picNos = null;
                        string[] attachNos = null;

                        int picIndex = 0;
                        int attachIndex = 0;

                        if (picCount > 0)
                        {
                            string picNosStr = DBHelper.GetSysId_s(st, CESEnum_SysId.SysIdPicNo, picCount);
                            picNos = picNosStr.Split(',');
                        }

                        if (attachCount > 0)
                        {
                            string attachNosStr = DBHelper.GetSysId_s(st, CESEnum_SysId.SysIdLinkNo, attachCount);
                            attachNos = attachNosStr.Split(',');
                        }

                        // attrDic maps "fieldId-rn" to the number reserved for that cell, so field
                        // 15 in row 2 gives the key "15-2". A later entry for the same key
                        // overwrites the earlier one. A field that is neither picture nor
                        // attachment gets an empty number.
                        attrDic = new Dictionary<string, string>();

                        //我方系统约定的，主表的附件、图片的编号规则为：fldId-rn
                        foreach (RequestNewCaseXlAttr attr in reqData.attrs)
                        {
                            ESRtTable rtTable = rtTables.Item(attr.dtName);
                            ESRtField rtField = rtTable.Fields.Item(attr.fldName);

                            string v = "";//附件编号
                            string key = $"{rtField.Id}-{attr.rn}";
                            if (rtField.BaseType == CESEnum_BaseType.esBaseTypePic)
                            {
                                if (!string.IsNullOrEmpty(attr.fileName))
                                {
                                    v = picNos[picIndex];
                                    attr.picLinkNo = v;
                                    picIndex += 1;
                                }
                            }
                            else if (rtField.BaseType == CESEnum_BaseType.esBaseTypeLink)
                            {
                                if (!string.IsNullOrEmpty(attr.fileName))
                                {
                                    v = attachNos[attachIndex];
                                    attr.picLinkNo = v;
                                    attachIndex += 1;
                                }
                            }

                            if (attrDic.ContainsKey(key))
                            {
                                attrDic[key] = v;
                            }
                            else
                            {
                                attrDic.Add(key, v);
                            }
                        }
                    }
                    #endregion
                }
                #endregion

                string err = "";
                WsCore esWsCore = new WsCore();
                // WsCore is connected to st.db. NewCaseByXl reads the saved workbook, creates the
                // cases and receives attrDic, which is null when no files were sent.
                esWsCore.InitConn(st.db);

                //通过excel文件批量创建数据
                if (!esWsCore.NewCaseByXl(tmp, xlsFile, ref err, attrDic))
                {
                    // The workbook file is removed whether the import fails or succeeds. On
                    // failure, err carries the message.
                    if (File.Exists(xlsFile))
                    {
                        File.Delete(xlsFile);
                    }
                    return Api(new ResponeBase(err));
                }

                if (File.Exists(xlsFile))
                {
                    File.Delete(xlsFile);
                }

                #region 保存附件、图片字段中的文件
                Dictionary<string, List<CESType_PicOrLinkInfoByBase64>> bulkPicOrLink = new Dictionary<string, List<CESType_PicOrLinkInfoByBase64>>(StringComparer.OrdinalIgnoreCase);//键：数据表名，值：所有图片、附件
                // Only entries that received a number are stored. rtTables is set whenever any
                // entry has a picLinkNo, because numbers are handed out only in the branch that
                // loads it.
                if (reqData.attrs != null)
                {
                    foreach (RequestNewCaseXlAttr attr in reqData.attrs)
                    {
                        if (!string.IsNullOrEmpty(attr.picLinkNo))
                        {
                            ESRtTable rtTable = rtTables.Item(attr.dtName);
                            ESRtField rtField = rtTable.Fields.Item(attr.fldName);

                            CESType_PicOrLinkInfoByBase64 picOrLink = new CESType_PicOrLinkInfoByBase64();
                            picOrLink.no = attr.picLinkNo;
                            picOrLink.fileName = attr.fileName;
                            picOrLink.base64 = attr.file;
                            picOrLink.rtfId = rtField.Id;
                            picOrLink.rtfName = rtField.Name;
                            picOrLink.sh = rtField.SheetId;
                            picOrLink.iType = rtField.BaseType == CESEnum_BaseType.esBaseTypePic ? 1 : 2;
                            picOrLink.isMulti = rtField.SpecialBaseType == CESEnum_SpecialBaseType.str;

                            if (!bulkPicOrLink.ContainsKey(attr.dtName))
                            {
                                bulkPicOrLink.Add(attr.dtName, new List<CESType_PicOrLinkInfoByBase64>());
                            }
                            bulkPicOrLink[attr.dtName].Add(picOrLink);
                        }
                    }
                }

                if (bulkPicOrLink.Count > 0)
                {
                    ESCasePic casePic = new ESCasePic();
                    casePic.Connect(this.st);
                    if (!casePic.BatchInsPicOrLink(bulkPicOrLink, tmp.RtId, rtTables))
                    {
                        // A file save failure here returns immediately with the message, instead
                        // of being collected.
                        return Api(new ResponeBase(string.Format(Util.GetString(Resources.res.ResourceManager, "R84728", "保存图片、附件出错：{0}"), casePic.ErrDescription)));
                    }
                }

                #endregion

                return Api(new ResponeSucc());
            }
            catch(Exception ex)
            {
                return Api(new ResponeBase(ex.Message));
            }
        }

        /// <summary>
        /// 获取待办
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage GetToDoListByLoginName([FromBody]RequestTodoQuery reqData)
        {
            try
            {
                #region 检查基本参数

                if (reqData == null || string.IsNullOrEmpty(reqData.loginName))
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));

                #endregion

                WsCore esWsCore = new WsCore();
                esWsCore.InitConn(this.st.db);

                XmlDocument docFilter = new XmlDocument();
                // The filter is a <Params> document with one Param named UserLoginName, whose
                // value attribute is set from loginName through the XML DOM.
                docFilter.LoadXml("<Params><Param name=\"UserLoginName\" /></Params>");

                Util.SetAttribute(docFilter.SelectSingleNode("//Param"), "value", reqData.loginName);

                string filter = docFilter.OuterXml;


                string strErr = "";
                // GetTodolist returns a DataTable, which is sent back as data with the success
                // code and an empty errmsg.
                DataTable res = esWsCore.GetTodolist(ref strErr, filter, reqData.outerFields,reqData.orderBy);

                return Api(new ResponeAny<System.Data.DataTable>(errCode.success, "") {data= res });
            }
            catch (Exception ex)
            {
                return Api(new ResponeBase(ex.Message));
            }
        }

        /// <summary>
        /// 获取待办
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage GetToDoList([FromBody]RequestTodoQuery reqData)
        {
            try
            {
                #region 检查基本参数

                if (reqData == null)
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));

                #endregion

                WsCore esWsCore = new WsCore();
                esWsCore.InitConn(this.st.db);

                XmlDocument docFilter = new XmlDocument();
                // Builds the same kind of <Params> filter from the caller's conditions. Each
                // condition becomes a Param with name, value and value1, plus op only when op is
                // given. Without cond the filter is an empty Params element.
                docFilter.LoadXml("<Params></Params>");
                if (reqData.cond != null)
                {
                    foreach (var cond in reqData.cond)
                    {
                        XmlElement eCondFlds = docFilter.CreateElement("Param");
                        eCondFlds.SetAttribute("name", cond.name);
                        eCondFlds.SetAttribute("value", cond.value);
                        eCondFlds.SetAttribute("value1", cond.value1);
                        if (!string.IsNullOrEmpty(cond.op))
                        {
                            eCondFlds.SetAttribute("op", cond.op);
                        }

                        docFilter.DocumentElement.AppendChild(eCondFlds);
                    }
                }
                string filter = docFilter.OuterXml;


                string strErr = "";
                DataTable res = esWsCore.GetTodolist(ref strErr, filter, reqData.outerFields,reqData.orderBy);

                return Api(new ResponeAny<System.Data.DataTable>(errCode.success, "") {data= res});
            }
            catch (Exception ex)
            {
                return Api(new ResponeBase(ex.Message));
            }
        }

        /// <summary>
        /// 获取可新建的模板列表
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage GetCanNewCaseTmpListByLoginName([FromBody]RequestLoginName reqData)
        {
            try
            {
                #region 检查基本参数

                if (reqData == null)
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));

                #endregion

                WsCore esWsCore = new WsCore();
                esWsCore.InitConn(this.st.db);

                // GetTmplist_ is called with loginName and the flag "C". Only the body is checked
                // for null, not loginName.
                DataTable res = esWsCore.GetTmplist_(reqData.loginName, "C");

                return Api(new ResponeAny<DataTable>(errCode.success, "") { data = res });
            }
            catch (Exception ex)
            {
                return Api(new ResponeBase(ex.Message));
            }
        }
        /// <summary>
        /// 调用自定义查询
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage GetQryData([FromBody]RequestQryData reqData)
        {
            // Uses the same per-call temporary folder as GetReportData, removed in finally.
            string tmpDir = DBHelper.GetKKWkDir(this.st, "") + System.IO.Path.DirectorySeparatorChar
                + "WebApiFile" + System.IO.Path.DirectorySeparatorChar + Pubfunc.RandomNumberStr(10);
            try
            {
                #region 检验参数是否有效
                if (reqData == null || string.IsNullOrEmpty(reqData.qryName))
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));

                ESQryRepo repo = new ESQryRepo();
                repo.Connect(this.st);
                // Custom queries are looked up by name. A missing query and one that AllowCall
                // rejects each return their own errCode.
                cESQry _query = repo.GetOne(reqData.qryName, true);
                //检查自定义查询是否存在
                if (_query == null)
                    return Api(new ResponeBase(errCode.queryNotExist, errCodeDic[errCode.queryNotExist]));
                //检查是否允许调用该自定义查询
                if (!AllowCall(_query.ObjId))
                    return Api(new ResponeBase(errCode.notAllCallQuery, errCodeDic[errCode.notAllCallQuery]));


                #endregion

                #region 查询数据

                // Paging follows the same rules as GetReportData: 50 rows by default, more than
                // 100 refused, and pageNo 0 for all rows.
                int totle = 0;   //总记录数
                int pageSize = reqData.pageSize;
                int pageNo = reqData.pageNo;
                if (pageSize <= 0)
                {
                    pageSize = 50;
                }

                if (pageSize > 100)
                {
                    return Api(new ResponeBase(errCode.invalidPageSize, errCodeDic[errCode.invalidPageSize]));
                }

                if (pageNo == 0)
                {//不按分页查询
                    pageSize = 0;
                }

                // GetQryData fills fldNames with the "table.field" names of join columns, which
                // are read but not shown, and fills joinMainFlds with the join pairs for each
                // sub-table. The recordsets come back keyed by table name, main table included.
                List<string> fldNames = new List<string>();
                var joinMainFlds = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);//key:子表物理名，{key:主表关联字段物理名,value:子表关联字段名}
                cESDbQueryRepo query = new cESDbQueryRepo();
                query.Connect(this.st);
                Dictionary<string, CLDBCommon.IESRecordset> reportData = query.GetQryData(_query, reqData.cond, reqData.outerFields, reqData.orderBy, pageSize, pageNo, ref totle, ref fldNames, ref joinMainFlds);
                if (reportData == null)
                {
                    return Api(new ResponeBase(query.ErrDescription));
                }

                ResponeQryData res = new ResponeQryData(errCode.success, errCodeDic[errCode.success]);
                res.total = totle;
                res.pageNo = pageNo;

                string v = "";
                string picLinkNoFldNames = "";
                string urlAndFileFldNames = "";
                // dataOfDts keeps, for each main record, the join key string for each sub-table.
                // datag keeps each sub-table's rows grouped by the same kind of key. Sub rows are
                // attached to main records by matching these strings once all tables are read.
                Dictionary<ResponeQryData._record, Dictionary<string, string>> dataOfDts = new Dictionary<ResponeQryData._record, Dictionary<string, string>>();

                //key:数据表名称，
                //value：{key:子表关联字段的值，value:子表的记录}
                Dictionary<string, Dictionary<string, List<ResponeQryData._data>>> datag = new Dictionary<string, Dictionary<string, List<ResponeQryData._data>>>(StringComparer.OrdinalIgnoreCase);
                List<ResponeQryData._fld> urlFld = new List<ResponeQryData._fld>(); //后面统一处理图片和附件
                foreach (string dtName in reportData.Keys)//dtName数据表名称
                {
                    // The main table is the one whose name equals the query's data source DtName.
                    // Any other table is a sub-table and takes its field list from the matching
                    // SubTabs entry.
                    bool retValue = dtName == _query.Ds.DtName;//是否为主表
                    cESQryFlds fld = null;
                    if (!retValue)//若为子表
                    {
                        fld = _query.SubTabs.FirstOrDefault(t=>t.DtName == dtName).Flds;
                    }
                    else//若为主表
                    {
                        fld = _query.Flds;
                    }

                    // Output names use the field's Alias when it has one, and FldName otherwise.
                    // ToDictionary throws if two fields share a name, ignoring case. The picture
                    // and attachment lists hold physical names for the value checks below.
                    var fldNameList = fld.ToDictionary(t => t.FldName, t => string.IsNullOrEmpty(t.Alias) ? t.FldName : t.Alias, StringComparer.OrdinalIgnoreCase);
                    var extFldNameList = fld.Where(t => t.BaseType == CESEnum_BaseType.esBaseTypePic).Select(t => t.FldName).ToList();//图片字段
                    var extAndFileFldNameList = fld.Where(t => t.BaseType == CESEnum_BaseType.esBaseTypeLink).Select(t => t.FldName).ToList();//附件字段
                    if (!retValue)//若是子表
                    {
                        datag.Add(dtName, new Dictionary<string, List<ResponeQryData._data>>(StringComparer.OrdinalIgnoreCase));//每个子表的记录放到一起 
                    }

                    using (var oRs = reportData[dtName])//逐条处理每个数据表的记录
                    {
                        #region 若主表的结果只有关联字段，则不须添加主表的_dt
                        // A main row gets its own _dt only when the recordset has at least one
                        // column that is neither _rowNum nor a join column. For example, a query
                        // that shows only the main table's join key yields records holding just
                        // sub-table entries.
                        bool needAddRecord = false;
                        if (retValue)
                        {
                            int index = 0;
                            for (; index < oRs.fieldCount; index++)
                            {
                                string fldName = oRs.get_fieldName(index);
                                if (fldName == "_rowNum") continue;
                                if (fldNames.Contains(dtName + "." + fldName, StringComparer.OrdinalIgnoreCase)) continue;
                                needAddRecord = true;
                                break;
                            }
                        }
                        #endregion

                        while (!oRs.eof)
                        {
                            ResponeQryData._data data = new ResponeQryData._data();
                            if (retValue)//若为主表
                            {
                                // Each main row starts a new record. Without needAddRecord the
                                // _data is filled but attached nowhere, so its values are dropped.
                                ResponeQryData._record record = new ResponeQryData._record();
                                res.records.Add(record);
                                if (needAddRecord)
                                {
                                    ResponeQryData._dt dt = new ResponeQryData._dt();
                                    dt.dtName = string.IsNullOrEmpty(_query.Ds.Alias) ? _query.Ds.DtName : _query.Ds.Alias;
                                    record.dts.Add(dt);
                                    dt.datas.Add(data);
                                }

                                Dictionary<string,string> mainTbs = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                                dataOfDts.Add(record,mainTbs);

                                #region 把主表关联字段的值放入mainTbs，key:子表名，value:主表关联字段的值以_连接
                                // The main-side key for each sub-table is the main join columns'
                                // values joined with '_', with an empty string for a missing
                                // value. With join columns id=5 and kind=A, the key is "5_A".
                                foreach (var joinTs in joinMainFlds.Keys)
                                {
                                    mainTbs.Add(joinTs, String.Join("_", joinMainFlds[joinTs].Keys.Select(t => oRs.get_fields(t, "").ToString())));
                                }
                                #endregion
                            }
                            else//若为子表
                            {
                                if( joinMainFlds.ContainsKey(dtName))
                                { //子表关联字段的值以_连接
                                    // The sub-side key reads the sub-table's paired columns in the
                                    // order of the main-side keys, so matching rows produce the
                                    // same "5_A". A sub-table without join entries gets the key
                                    // "". Main records have no key for such a table, so they also
                                    // fall back to "", which attaches all its rows to every
                                    // record.
                                    v = String.Join("_", joinMainFlds[dtName].Keys.Select(t => oRs.get_fields(joinMainFlds[dtName][t], "").ToString()));
                                }
                                else
                                {
                                    v = "";
                                }

                                if (!datag[dtName].ContainsKey(v))
                                {
                                    datag[dtName].Add(v, new List<ResponeQryData._data>());
                                }
                                datag[dtName][v].Add(data);//统一把子表的数据，放入datag
                            }

                            for (int i = 0; i < oRs.fieldCount; i++)
                            {
                                // Column names pass through SqlHelper.GetSysFldNameIgnoreCase
                                // before the skip checks and the alias lookup. A column missing
                                // from fldNameList raises KeyNotFoundException, and the catch
                                // returns that message.
                                string fldName = SqlHelper.GetSysFldNameIgnoreCase(oRs.get_fieldName(i));
                                if (fldName == "_rowNum") continue;//去掉_rowNum
                                if (fldNames.Contains(dtName + "." + fldName, StringComparer.OrdinalIgnoreCase)) continue;//去掉关联字段

                                ESDataTypes fldType = oRs.get_fieldType(i);
                                v = GetV(oRs.get_fields(i),fldType);

                                ResponeQryData._fld _fld = new ResponeQryData._fld();
                                _fld.fldName = fldNameList[fldName];
                                _fld.value = v;
                                _fld.fldType = (int)DBHelper.DataType2BaseType(fldType);
                                data.flds.Add(_fld);

                                // Only non-empty picture and attachment values are gathered. The
                                // field objects themselves go into urlFld, so the later swap
                                // touches just these fields instead of walking every record.
                                if (extFldNameList.Contains(fldName) && !string.IsNullOrEmpty(v)) //收集图片的编号
                                {
                                    Pubfunc.f_appItemToList(v, ref picLinkNoFldNames);
                                    urlFld.Add(_fld);
                                }
                                if (extAndFileFldNameList.Contains(fldName) && !string.IsNullOrEmpty(v)) //收集附件的编号
                                {
                                    Pubfunc.f_appItemToList(v, ref urlAndFileFldNames);
                                    urlFld.Add(_fld);
                                }
                            }

                            oRs.MoveNext();
                        }
                    }
                }

                //将所有子表数据放入结果集
                foreach (var temp in dataOfDts.Keys)
                {
                    // This step joins sub rows to main records. For every main record and every
                    // sub-table, the rows under the matching key are added as one _dt, named by
                    // the sub-table's Alias or DtName. The same _data objects are added to every
                    // record sharing that key, and sub rows whose key matches no record are left
                    // out.
                    foreach (var dtName in reportData.Keys)
                    {
                        if (dtName == _query.Ds.DtName)
                        {
                            continue;
                        }
                        string key = dataOfDts[temp].ContainsKey(dtName)?dataOfDts[temp][dtName]:"";//从主表指定的关联字段的值
                        if (datag[dtName].ContainsKey(key))
                        {
                            ResponeQryData._dt res2dt = new ResponeQryData._dt();
                            var cesSubTab = _query.SubTabs.FirstOrDefault(t => t.DtName == dtName);
                            res2dt.dtName = string.IsNullOrEmpty(cesSubTab.Alias) ? cesSubTab.DtName : cesSubTab.Alias;
                            temp.dts.Add(res2dt);
                            res2dt.datas.AddRange(datag[dtName][key]);//逐条添加
                        }
                    }
                }

                #region 将图片、附件(URL)临时保存到磁盘
                // Files are fetched only when some picture or attachment value was collected.
                // Download, encoding and swap follow GetReportData: pictures are checked before
                // attachments, and the "value_" prefix is removed from attachment names.
                if (urlFld.Count > 0)
                {
                    ESCasePic casePic = new ESCasePic();
                    casePic.Connect(this.st);
                    Dictionary<string, string> picdic = new Dictionary<string, string>();  //返回<URL,下载到本地的文件名>
                    Dictionary<string, string> fileAndurldic = new Dictionary<string, string>();
                    Dictionary<string, string> fileLinksUrlDictionary = new Dictionary<string, string>();
                    if (!string.IsNullOrEmpty(picLinkNoFldNames))
                    {
                        picdic = casePic.GetPicsToLocal(picLinkNoFldNames, tmpDir, true);
                    }

                    if (!string.IsNullOrEmpty(urlAndFileFldNames))
                    {
                        fileAndurldic = casePic.GetLinksToLocal(urlAndFileFldNames, tmpDir, fileLinksUrlDictionary);
                    }
                    #region 读取下载到本地的图片、文件，并将他们转换为Base64编码
                    //将Base64编码数据存放到dic
                    Dictionary<string, string> picBase64Dictionary = new Dictionary<string, string>();
                    foreach (string picUrl in picdic.Keys)
                    {
                        if (!picBase64Dictionary.ContainsKey(picUrl))
                        {
                            //无扩展名
                            picBase64Dictionary.Add(picUrl, Pubfunc.File2Base64(picdic[picUrl]));
                        }
                    }

                    Dictionary<string, string> linkBase64Dictionary = new Dictionary<string, string>();
                    foreach (string linkNo in fileAndurldic.Keys)
                    {
                        if (!linkBase64Dictionary.ContainsKey(linkNo))
                        {
                            //无扩展名
                            linkBase64Dictionary.Add(linkNo, Pubfunc.File2Base64(fileAndurldic[linkNo]));
                        }
                    }
                    #endregion
                    #region 将文件的url改为base64编码

                    foreach (ResponeQryData._fld tempurlFld in urlFld)
                    {
                        if (picBase64Dictionary.ContainsKey(tempurlFld.value))
                        {
                            tempurlFld.fileName = tempurlFld.value + Pubfunc.GetFileExtend(picdic[tempurlFld.value], true);  //文件名
                            tempurlFld.value = picBase64Dictionary[tempurlFld.value];
                        }
                        else if (linkBase64Dictionary.ContainsKey(tempurlFld.value))
                        {
                            tempurlFld.fileName = fileLinksUrlDictionary[tempurlFld.value];
                            if (!string.IsNullOrEmpty(tempurlFld.fileName))
                            {
                                tempurlFld.fileName = tempurlFld.fileName.Replace(tempurlFld.value + "_", "");
                            }
                            tempurlFld.value = linkBase64Dictionary[tempurlFld.value];
                        }
                    }
                    #endregion
                }
                #endregion

                return Api(res);

                #endregion

            }
            catch (Exception ex)
            {
                return Api(new ResponeBase(ex.Message));
            }
            finally
            {
                if (System.IO.Directory.Exists(tmpDir))
                {
                    System.IO.Directory.Delete(tmpDir, true);
                }
            }
        }


        /// <summary>
        /// 账号验证
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage AccountVerify([FromBody] RequestAccountVerify reqData)
        {
            try
            {
                #region 检查基本参数

                if (reqData == null || string.IsNullOrEmpty(reqData.loginName))
                    return Api(new ResponeBase(errCode.invalidReqParams, errCodeDic[errCode.invalidReqParams]));

                ESUser1Repo repo = new ESUser1Repo();
                repo.Connect(this.st);
                // The user is read through ESUser1Repo by login name. An unknown login returns
                // repo.ErrDescription.
                ESUser1 user = repo.GetOne(reqData.loginName, CESEnum_KeyName.esbylogin);
                if (user == null)
                    return Api(new ResponeBase(repo.ErrDescription));

                #endregion

                //密码核验
                if (!user.VerifyPwd(reqData.pw))
                {
                    // A wrong password returns only the localized message text.
                    return Api(new ResponeBase(Util.GetString(Resources.res.ResourceManager, "R84325", "密码不正确")));
                }
                else
                {
                    // With a correct password, the reply carries the success code, the message
                    // "ok" and the user's id.
                    return Api(new ResponeAccountVerify(errCode.success, "ok")
                    {
                       userId = user.Id
                    });
                }

            }
            catch (Exception ex)
            {
                return Api(new ResponeBase(ex.Message));
            }
        }

    }
}
