/*
 * Serves the template designer's workflow and rule endpoints. Each endpoint reads request values,
 * works through repository objects and returns an ApiResult. ExecRule runs a rule in two rounds.
 * First it reports which input fields the rule needs. Once the client sends InputVals, it stores
 * the extension inputs locally through Data2Local under a tick-based kk, checks the execution
 * condition and returns the rule's rows as a renamed DataTable. GetWorkFlow and SaveWorkFlow are a
 * pair that convert line colours (ARGB integer versus HTML hex) and save prompts (placeholders
 * versus localized text) in opposite directions. GetNoticeList builds parallel variable and name
 * arrays that GetAllNoticeList and NoticeDesc2Spec use to turn stored notice specs into readable
 * text.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Web.Mvc;
using System.Dynamic;
using CLDBCommon;
using EsWeb.Models;
using System.Drawing;
using System.Drawing.Printing;
using System.Xml.Linq;
using System.Web;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
    public partial class TmpDesignController : BaseApiController
    {
        /// <summary>
        /// Writes "Tbl.Fld"-style inputs into the local store one row per table group. Consecutive
        /// entries for the same table, and for a simple table the same HeadMark, go into one
        /// parameter set. Each set is flushed as a row that also carries the kk key, so entries of
        /// one table must be contiguous. For example, "x.A.F1:1,x.A.F2:2,x.B.F3:3" inserts one row
        /// into T{A.Id} with two field columns and one row into T{B.Id}.
        /// </summary>
        private void Data2Local(string rtId, string sInputVals, string kk, ESRtTables rtts) {
            if (string.IsNullOrEmpty(sInputVals)) { return; }
            var tmp = new cESM();
            tmp.Connect(this.st, "", "");
            tmp.RefreshTmp(rtId);
            // x is the column position inside the current parameter set; it restarts at 0 after
            // each flush.
            int x = 0;
            var agrs = sInputVals.Split(',');
            string lastTbl = "";
            var para = new cESParams();
            ESRtTable tbl = null, lastTbl1 = null;
            ESRtField fld = null, lastFld = null;
            string tbl2 = "";
            var d2l = DBHelper.CreateDba2Local(tmp.localConn);
            for (int i = 0; i < agrs.Length; i++) {
                // Each entry must be "name:value". An entry with no ':' throws, and the value runs
                // from the first ':' to the end.
                var f1 = agrs[i].Split(':')[0];
                var val = agrs[i].Split(new[] { ':' }, 2)[1];

                // Only three-part names (prefix.table.field) are used; entries with any other
                // shape are passed over without touching para.
                var arr = f1.Split('.');
                var ok = false;
                if (arr.Length == 3) {
                    var tblN = arr[1];
                    var fldN = arr[2];
                    tbl = rtts.Item(tblN);
                    fld = tbl.Fields.Item(fldN);

                    // The first entry has no previous table to close, so the flush check starts
                    // from the second entry.
                    if (i != 0) {
                        //本表结束
                        if (tblN != lastTbl || (lastTbl1.Style == CESEnum_TabStyle.simple && fld.HeadMark != lastFld.HeadMark)) {
                            // Non-simple tables map to one local table T{Id}, while simple tables
                            // are split by HeadMark into T{Id}_{HeadMark}.
                            if (lastTbl1.Style != CESEnum_TabStyle.simple) {
                                tbl2 = "T" + lastTbl1.Id;
                            }
                            else {
                                tbl2 = "T" + lastTbl1.Id + "_" + lastFld.HeadMark;
                            }

                            DBHelper.SetCol(ref para, "kk", kk, ESDataTypes.esString, false, null, false, x);
                            d2l.InsertTable(tbl2, para);
                            para = new cESParams();
                            x = 0;
                        }
                    }

                    ok = true;
                    // _GetV may rewrite val for the field's base type and sets ok, and that flag
                    // is passed on with the column value.
                    _GetV(ref val, fld.BaseType, ref ok, false, fld.TimeFmt);
                    DBHelper.SetColObject(ref para, "F" + fld.Id, val, DbType_(fld.BaseType), ok, null, false, x);

                    lastTbl = tblN;
                    x++;
                    lastTbl1 = tbl;
                    lastFld = fld;
                }
            }
            // After the loop the last group is still pending, so it is flushed here using the
            // table and field of the final three-part entry.
            DBHelper.SetCol(ref para, "kk", kk, ESDataTypes.esString, false, null, false, x);
            if (tbl.Style != CESEnum_TabStyle.simple) {
                tbl2 = "T" + tbl.Id;
            }
            else {
                tbl2 = "T" + tbl.Id + "_" + fld.HeadMark;
            }

            d2l.InsertTable(tbl2, para);

            // All inserts go through one helper and are committed together at the end.
            d2l.CommitTrans();
        }
        /// <summary>
        /// Called twice by the client. If the rule needs inputs and none were posted, it returns
        /// notifyInput with the field list. Otherwise it applies the inputs, tests the execution
        /// condition and runs the rule. Any exception is returned as code -1 with its message.
        /// </summary>
        public ApiResult ExecRule() {
            var ruleId = Request["ruleId"];
            var rtId = Request["rtId"];
            try {
                var pgRepo = new cRuleQryRepo(); pgRepo.Connect(this.st, "", "");
                var pg = pgRepo.GetOne(ruleId);
                if (pg == null) { EchoError(pgRepo); }

                var rtRepo = new ESRtTableRepo(); rtRepo.Connect(this.st, "", "");
                var rtts = rtRepo.GetAll(new CESType_FilterRtTable { RtId = rtId, ExcludeHidden = true });
                if (rtts == null) { EchoError(pgRepo); }
                // The tick count acts as a per-call key, tying the rows written by Data2Local to
                // this run of the agent.
                var kkNow = DateTime.Now.Ticks.ToString();

                var agent = new cRuleAgent();
                agent.Connect(this.st, "", "");
                agent.InitForApp(rtId, this.st.loginInfo.userId, "", kkNow, "", rtts);

                // Collects field names, as a comma list, from the execution condition and the rule
                // spec.
                var fldNs = "";

                var inputVals = Request["InputVals"];
                var varS = "";
                if (pg.ExecConSpec.Length > 0) {
                    varS = agent.getRepVar(pg.ExecConSpec);
                    GetInputFlds(varS, rtts, ref fldNs);
                }
                varS = agent.getRepVar(pg.RuleSpec);
                GetInputFlds(varS, rtts, ref fldNs);
                // Sorting and rebuilding the list gives the field names a stable order no matter
                // which spec they came from.
                if (!string.IsNullOrEmpty(fldNs)) {
                    var arrTmp = fldNs.Split(',');
                    Array.Sort(arrTmp);
                    fldNs = "";
                    foreach (var fldN in arrTmp) {
                        Pubfunc.f_appItemToList(fldN, ref fldNs, ",", false);
                    }
                }

                // Input variables declared in the rule spec are appended after the sorted field
                // names, so they keep their own order.
                var s1 = agent.getInputVar(pg.RuleSpec);
                if (s1.Length > 0)
                    Pubfunc.f_appItemToList(s1, ref fldNs, ",", false);

                //进入到要显示录入对话框的情况
                if (!string.IsNullOrEmpty(fldNs) && string.IsNullOrWhiteSpace(inputVals)) {
                    return Api(new { fieldNames = fldNs, inputVals = inputVals, notifyInput = true });
                }
                else {
                    var nzS = "";
                    var kzS = "";
                    var needExt = mRm.GetString("R84132");
                    //有了录入要验证录入
                    //step1)赋值到cRuleAgent
                    //step2)先把Ext的录入插入到数据库
                    if (!string.IsNullOrEmpty(inputVals)) {
                        // Entries are split into two lists by prefix. Those starting with the
                        // extension prefix followed by "." go to kzS for the local store; all
                        // others go to nzS and become the agent's input variables. Each entry is
                        // tested as a whole, since it no longer contains commas after the outer
                        // split.
                        foreach (var ctrlF in inputVals.Split(',')) {
                            if (ctrlF.Split(',')[0].StartsWith(needExt + ".")) {
                                Pubfunc.f_appItemToList(ctrlF, ref kzS, ",", false);
                            }
                            else {
                                Pubfunc.f_appItemToList(ctrlF, ref nzS, ",", false);
                            }
                        }
                        agent.InputVar = nzS;
                    }

                    //把系统的执行条件 与 用户执行条件 进行验证
                    Data2Local(rtId, kzS, kkNow, rtts);

                    // A false execution condition ends the request with code -1 and a resource
                    // message. If the agent also recorded an error, that error is reported first.
                    if (pg.ExecConSpec.Length > 0 && !agent.AnswerIsTrue(pg.ExecConSpec, rtId, "", kkNow, "")) {
                        if (agent.ErrNumber != 0)
                            EchoError(agent);
                        return Api(-1, mRm.GetString("R84133"));
                    }

                    var rset = agent.ApplySimple(pg.RuleSpec, 0, 1, "", "", rtId, kkNow, rtts, true);

                    if (agent.ErrNumber != 0)
                        EchoError(agent);

                    string myFlds = "";
                    // Builds the column names for the result. Fill entries with HeadMark > 0 and
                    // the set-formula operation are skipped; every other entry contributes its
                    // FldName in order.
                    foreach (var f in pg.FillManner) {
                        if (f.HeadMark > 0)
                            if (f.Op == Enum_RuleFillOp.esFillOpSetFormula)
                                continue;
                        Pubfunc.f_appItemToList(f.FldName, ref myFlds, ",", false);
                    }
                    var dt = Util.ToDataTable(rset);
                    var myFldArr = myFlds.Split(',');
                    // Columns are renamed by position, so the result must not have more columns
                    // than myFlds has names.
                    for (int y = 0; y < dt.Columns.Count; y++) {
                        dt.Columns[y].ColumnName = myFldArr[y];
                    }
                    return Api(new { dt = dt, fieldNames = myFlds, });
                }
            }
            catch (Exception ex) {
                return Api(-1, ex.Message);
            }
        }
        /// <summary>
        /// 将描述转换为内部代码
        /// </summary>
        /// <param name="desc"></param>
        /// <param name="desc2Spec"></param>
        /// <returns></returns>
        public string NoticeDesc2Spec(string desc, bool desc2Spec, string[] m_arrSysVars, string[] m_arrSysVarNames, cWftFlds flds) {
            // Rewrites only angle-bracketed tokens, in either direction. With desc2Spec true,
            // "<ext.Name>" becomes "<sysVar>" and "<Order.Qty>" becomes "<T3.F7>" for a field with
            // RttId 3 and RtfId 7. With desc2Spec false the same pairs are swapped back. Blank
            // input yields "".
            if (string.IsNullOrWhiteSpace(desc)) { return ""; }
            string a = "", b = "", c = desc;
            string needExt;
            needExt = mRm.GetString("R84123");

            // m_arrSysVars and m_arrSysVarNames are read as parallel arrays, so the names array
            // must be at least as long as the variables array.
            for (int i = 0; i < m_arrSysVars.Length; i++) {
                if (desc2Spec) {
                    a = needExt + "." + m_arrSysVarNames[i];
                    b = m_arrSysVars[i];
                }
                else {
                    a = m_arrSysVars[i];
                    b = needExt + "." + m_arrSysVarNames[i];
                }
                a = "<" + a + ">";
                b = "<" + b + ">";
                c = c.Replace(a, b);
            }

            foreach (var fld in flds) {
                // Only fields of simple-style tables have a readable token here; fields of other
                // table styles stay in their current form.
                if (fld.Style != CESEnum_TabStyle.simple)
                    continue;

                if (desc2Spec) {
                    a = fld.DtName + "." + fld.RtfName;
                    b = "T" + fld.RttId + ".F" + fld.RtfId;
                }
                else {
                    a = "T" + fld.RttId + ".F" + fld.RtfId;
                    b = fld.DtName + "." + fld.RtfName;
                }
                a = "<" + a + ">";
                b = "<" + b + ">";
                c = c.Replace(a, b);
            }
            return c;
        }
        /// <summary>
        /// 通知类型
        /// </summary>
        /// <param name="task"></param>
        /// <returns></returns>
        public List<WFNotice> GetAllNoticeList(cWfTask task, cWftFlds flds, string[] m_arrSysVars, string[] m_arrSysVarNames) {
            List<WFNotice> retLst = new List<WFNotice>();
            string typeN, title, titleDefault, desc, descDefault;
            bool isChecked;
            for (CESEnum_wftNoticeType ntc = CESEnum_wftNoticeType.Todo; ntc <= CESEnum_wftNoticeType.sms; ntc++) {
                // A feature level of 0 or below keeps only the done notice. Levels below 4 drop
                // sms.
                if (thisConn.m_stateForEsCore3.loginInfo.feature <= 0 && ntc != CESEnum_wftNoticeType.done)
                    continue;

                if (thisConn.m_stateForEsCore3.loginInfo.feature < 4 && ntc == CESEnum_wftNoticeType.sms)
                    continue;

                // The type caption comes from a resource whose id is offset by the enum's integer
                // value.
                typeN = mRm.GetString("R" + (84263 + (int)ntc));
                title = "";
                titleDefault = "";
                desc = "";
                descDefault = "";
                isChecked = false;

                var task1 = task.Notices.FirstOrDefault(p => p.NoticeType == ntc);

                // Defaults are fetched for every type, so Origin always holds the built-in text. A
                // notice stored on the task marks the type as checked and replaces title or body
                // only where its own value is non-blank.
                task.Notices.DefaultNotice(ntc, ref title, ref desc);
                titleDefault = title;
                descDefault = desc;
                if (task1 != null) {
                    isChecked = true;

                    if (!string.IsNullOrWhiteSpace(task1.NoticeSpec))
                        desc = task1.NoticeSpec;
                    if (!string.IsNullOrWhiteSpace(task1.NoticeTitle))
                        title = task1.NoticeTitle;
                }

                // Both the current and the default texts are converted from internal spec to
                // readable form before being returned.
                retLst.Add(new WFNotice() {
                    Type = ntc,
                    TypeName = typeN,
                    IsChecked = isChecked,
                    Notice = new CESType_wftNotice() {
                        NoticeType = ntc,
                        NoticeSpec = this.NoticeDesc2Spec(desc, false, m_arrSysVars, m_arrSysVarNames, flds),
                        NoticeTitle = this.NoticeDesc2Spec(title, false, m_arrSysVars, m_arrSysVarNames, flds),
                    },
                    Origin = new CESType_wftNotice() {
                        NoticeType = ntc,
                        NoticeSpec = this.NoticeDesc2Spec(descDefault, false, m_arrSysVars, m_arrSysVarNames, flds),
                        NoticeTitle = this.NoticeDesc2Spec(titleDefault, false, m_arrSysVars, m_arrSysVarNames, flds)
                    }
                });
            }
            return retLst;
        }
        /// <summary>
        /// 获取一个工作流信息
        /// </summary>
        /// <returns></returns>
        public ApiResult GetWorkFlow() {
            var rtId = this.Request["rtId"];
            var rtRepo = new cTmpRepo();
            rtRepo.Connect(this.thisConn.m_stateForEsCore3);
            // The loaded template object is not kept.
            rtRepo.GetOne(rtId);

            //未定生成工作流,就新产生一个
            var wfRepo = new cWorkflowRepo();
            wfRepo.Connect(this.thisConn.m_stateForEsCore3);
            var wf = wfRepo.GetOne(rtId);
            // A template without a stored workflow gets an empty one, so the client can start
            // designing.
            if (wf == null) {
                wf = new cWorkflow();
            }
            WFGraphic gwf = WFGraphic.FromXmlString(wf.Graphic);

            if (gwf != null && gwf.lines != null) {

                //把line设置为 html 形式的颜色值
                foreach (var l in gwf.lines) {
                    if (string.IsNullOrWhiteSpace(l.lColor))
                        continue;
                    // Turns the stored ARGB integer into HTML hex by printing it in base 16 and
                    // dropping the first two digits (alpha). For example, -16776961 prints as
                    // "ff0000ff" and becomes "#0000ff". SaveWorkFlow performs the reverse
                    // conversion.
                    l.lColor = "#" + Convert.ToString(Convert.ToInt32(Color.FromArgb(l.lColor.ToInt32()).ToArgb().ToString()), 16).Substring(2);
                }
            }

            // Prompts are shown with localized markers here and turned back into placeholders in
            // SaveWorkFlow before saving.
            GetSavePrompt(wf.Tasks, true);

            var rtts = new ESRtTableRepo();
            rtts.Connect(this.thisConn.m_stateForEsCore3);
            var tbls = rtts.GetAll(new CESType_FilterRtTable() { RtId = rtId });
            return Api(new { wfInfo = wf, graphic = gwf, rts = tbls });
        }
        /// <summary>
        /// 更新 SavePrompt
        /// </summary>
        /// <param name="tasks"></param>
        /// <param name="disp"></param>
        private void GetSavePrompt(cWfTasks tasks, bool disp) {
            foreach (var wf in tasks) {
                if (!string.IsNullOrEmpty(wf.SavePrompt)) {
                    // With disp true, the four internal placeholders become the localized marker
                    // text, with the shown Chinese strings used when the resource is missing. With
                    // disp false the same marker text is turned back into the placeholders. Tasks
                    // with an empty prompt are skipped.
                    if (disp) {
                        //保存提示 SavePrompt
                        wf.SavePrompt = wf.SavePrompt.Replace("{vLastMask}", Util.GetString(mRm, "R82750", "{上步任务名称}")).Replace("{vCurMask}", Util.GetString(mRm, "R82751", "{本步任务名称}"))
                                        .Replace("{vNextMask}", Util.GetString(mRm, "R82752", "{下步任务名称}")).Replace("{vNextUser}", Util.GetString(mRm, "R82753", "{下步执行人}"));
                    }
                    else {
                        wf.SavePrompt = wf.SavePrompt.Replace(Util.GetString(mRm, "R82750", "{上步任务名称}"), "{vLastMask}").Replace(Util.GetString(mRm, "R82751", "{本步任务名称}"), "{vCurMask}")
                                        .Replace(Util.GetString(mRm, "R82752", "{下步任务名称}"), "{vNextMask}").Replace(Util.GetString(mRm, "R82753", "{下步执行人}"), "{vNextUser}");
                    }
                }
            }
        }
        /// <summary>
        /// 获取提前通知对像
        /// </summary>
        /// <returns></returns>
        public ApiResult GetNoticeList() {
            // A wftId of 0 or below gives an empty task, so a new task still receives its field
            // list and notice defaults.
            int wftId = this.Request["wftId"].ToInt32();
            var wfRepo = new cWorkflowRepo();
            wfRepo.Connect(this.thisConn.m_stateForEsCore3);
            var task = new cWfTask();
            if (wftId > 0) {
                task = wfRepo.GetOneTask(wftId);
            }
            wfRepo.InitWftFlds(ref task);
            var flds = task.Flds;

            string s1 = "", s2 = "";
            new cExpressionWrapper().GetSysVar(ref s1, ref s2);
            // s1 and s2 are split in step, so they must hold the same number of comma-separated
            // items.
            var m_arrSysVarNames = s2.Split(',');
            var m_arrSysVars = s1.Split(',');

            // The two arrays get nine extra slots for task-level variables added after the system
            // ones.
            int n = m_arrSysVarNames.Length;
            var m_arrSysVarNames1 = new string[n + 9];
            var m_arrSysVars1 = new string[n + 9];
            for (int i = 0; i < n; i++) {
                // For each system entry, the text after the first '.' of the s1 item becomes the
                // display name and the s2 item becomes the token. Every s1 item must therefore
                // contain a '.'.
                m_arrSysVarNames1[i] = m_arrSysVars[i].Split('.')[1];
                m_arrSysVars1[i] = m_arrSysVarNames[i];
            }

            for (int i = 0; i < 9; i++) {
                // The nine extra display names come from consecutive resource ids, in the same
                // order as the tokens assigned below.
                m_arrSysVarNames1[n + i] = mRm.GetString("R" + (84114 + i));
            }
            m_arrSysVars1[n] = "{vTmpName}";
            m_arrSysVars1[n + 1] = "{vDesc}";
            m_arrSysVars1[n + 2] = "{vCreBy}";
            m_arrSysVars1[n + 3] = "{vUserTodo}";
            m_arrSysVars1[n + 4] = "{vDlDate}";
            m_arrSysVars1[n + 5] = "{vComBy}";
            m_arrSysVars1[n + 6] = "{vNextTask}";
            m_arrSysVars1[n + 7] = "{vNextUser}";
            m_arrSysVars1[n + 8] = "{vTask}";

            List<WFNotice> ntc = GetAllNoticeList(task, flds, m_arrSysVars1, m_arrSysVarNames1);

            return Api(new { noticeLst = ntc, vNames = m_arrSysVarNames1, vars = m_arrSysVars1 });
        }
        /// <summary>
        /// 获取任务用户列表
        /// </summary>
        /// <returns></returns>
        public ApiResult GetWFList() {
            var wfRepo = new cWorkflowRepo();
            wfRepo.Connect(this.thisConn.m_stateForEsCore3);
            // Loads the workflow list with the repository argument 0.
            var wfNames = wfRepo.GetAllWfs(0);
            return Api(wfNames);
        }
        /// <summary>
        /// 取得某一工作流
        /// </summary>
        /// <returns></returns>
        public ApiResult GetWFTask() {
            int pId = this.Request["pId"].ToInt32();
            // A pId of 0 returns an empty result instead of querying.
            if (pId != 0) {
                var wfRepo = new cWorkflowRepo();
                wfRepo.Connect(this.thisConn.m_stateForEsCore3);
                var tasks = wfRepo.GetAllTasks(pId);
                var wf = wfRepo.GetOne(pId, true);
                return Api(new { tasks = tasks, wf = wf });
            }
            return Api();
        }
        /// <summary>
        /// 获取任务的数据传递接口
        /// </summary>
        public ApiResult getDataTransTask() {
            int tId = this.Request["tId"].ToInt32();
            if (tId != 0) {
                var wfRepo = new cWorkflowRepo();
                wfRepo.Connect(this.thisConn.m_stateForEsCore3);
                var t = wfRepo.GetOneTask(tId, true);
                // The task's field list is filled in before returning, so the client receives the
                // data-transfer fields along with the task.
                wfRepo.InitWftFlds(ref t);
                return Api(new { t = t });
            }
            return Api();
        }
        /// <summary>
        /// 获取计算规划列表
        /// </summary>
        /// <returns></returns>
        public ApiResult GetWFRules() {
            string rtId = Request["rtId"];
            if (!string.IsNullOrWhiteSpace(rtId)) {
                var wfRepo = new cWorkflowRepo();
                wfRepo.Connect(this.thisConn.m_stateForEsCore3);
                var rules = wfRepo.GetAllRules(rtId, true);
                return Api(rules);
            }
            return Api();
        }
        /// <summary>
        /// 测试任务用户
        /// </summary>
        /// <returns></returns>
        public ApiResult TestTaskUser(string wfAuth, int starterId, int senderId, string coms, string val) {
            // Builds a temporary task from the posted authority JSON. The other collections are
            // empty so that Bind has complete input. Nothing is saved.
            cWfTask t = new cWfTask();

            var auth = wfAuth.ToJsonObj<cWftAuth>();
            var W = new Web_WfTask();
            W.Auth = auth;
            W.DataTrans = new cWftDataTrans();
            W.Rules = new cWftRules();
            W.Flds = new cWftFlds();
            W.Notices = new cWftNotices();
            W.DLType = new CESType_wftDeadLine();
            W.Bind(ref t);

            var cIns = new cProcInstRepo();
            cIns.Connect(this.st);
            string ret = cIns.TestTaskUser(t, starterId, senderId, coms, val);
            return Api(new { ret = ret });
        }
        /// <summary>
        /// 保存工作流对象
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveWorkFlow() {
            // All three payloads arrive URL-encoded JSON and are decoded before deserializing.
            cWorkflow wf = Request["wfJson"].UrlDecode().ToJsonObj<cWorkflow>();

            var tks = Request["wtJson"].UrlDecode().ToJsonObj<List<Web_WfTask>>();

            var graphic = Request["graphic"].UrlDecode().ToJsonObj<WFGraphic>();

            int pid = Request["pId"].ToInt32();
            string rtId = Request["rtId"];
            var wfRepo = new cWorkflowRepo();
            wfRepo.Connect(thisConn.m_stateForEsCore3);
            // A pId of 0 means a new workflow whose tasks are rebuilt from scratch. Otherwise the
            // stored workflow is edited in place.
            cWorkflow wf1 = pid == 0 ? new cWorkflow() : wfRepo.GetOne(pid);
            
            string reason = "";

            if (pid > 0) {
                //删除的任务是旧的方式
                //如果是用修改模式的话,就要先修改连接
                if (wf1 == null) { EchoError(wfRepo); }

                // Links are always replaced wholesale by the posted ones, keyed by ShapeName.
                wf1.Links.Clear();
                foreach (var k in wf.Links) {
                    wf1.Links.Add(k.ShapeName, k);
                }

                foreach (var W in tks) {
                    // A task that was created and deleted in the same session (no PId) is ignored.
                    if (W.PId == 0 && W.IfDel) {
                        continue;
                    }

                    // A saved task marked deleted is refused when CheckDoExist reports existing
                    // data, and the whole save stops with the reason.
                    if (W.TId != 0 && W.IfDel) {
                        bool b = wfRepo.CheckDoExist(W.TId, ref reason);
                        if (b) {
                            return Api(-1, string.Format(mRm.GetString("R84112"), W.TName) + "\r\n" + reason);
                        }
                    }

                    // The match requires a non-zero TId, so a new task never matches an existing
                    // one.
                    var t = wf1.Tasks.FirstOrDefault(p => p.TId == W.TId && W.TId != 0);
                    if (t == null) {
                        t = new cWfTask();
                    }

                    // The old key is captured before Bind changes the name. It is the previous
                    // TName, plus ShapeName and TId when the task was deleted, matching how keys
                    // are built below.
                    var old = "";
                    if (W.TName != t.TName) {
                        old = t.TName;
                        if (t.IfDel) { old += t.ShapeName + t.TId.ToString(); }
                    }

                    W.Bind(ref t);

                    // New tasks are keyed by TName, with ShapeName and TId appended when deleted,
                    // so a deleted task's key differs from the bare name. Removing first means an
                    // existing entry with that key is replaced, not duplicated.
                    if (W.TId == 0) {
                        var s = t.TName;
                        if (t.IfDel) { s += t.ShapeName + t.TId.ToString(); }

                        wf1.Tasks.Remove(s);
                        wf1.Tasks.Add(s, t);
                    }

                    // A renamed existing task is re-keyed under its new name. An unrenamed one
                    // keeps its current key.
                    if (W.TId > 0 && !string.IsNullOrWhiteSpace(old)) {
                        var s = t.TName;
                        if (t.IfDel) { s += t.ShapeName + t.TId.ToString(); }

                        wf1.Tasks.Remove(old);
                        wf1.Tasks.Add(s, t);
                    }
                }
            }
            else {
                //新的方式,就不用判断是否删除
                wf1.Links.Clear();
                foreach (var k in wf.Links) {
                    wf1.Links.Add(k.ShapeName, k);
                }

                // In the new-workflow case, every surviving posted task is bound into a fresh
                // cWfTask under the same key scheme.
                wf1.Tasks.Clear();
                foreach (var W in tks) {
                    if (W.PId == 0 && W.IfDel) {
                        continue;
                    }

                    var t = new cWfTask();
                    W.Bind(ref t);
                    var s = t.TName;
                    if (t.IfDel) { s += t.ShapeName + t.TId.ToString(); }

                    wf1.Tasks.Add(s, t);
                }
            }

            wf1.ShowSelf = wf.ShowSelf;
            wf1.ShowAll = wf.ShowAll;
            wf1.PDesc = wf.PDesc;
            wf1.PName = wf.PName;
            wf1.SelfAcl = wf.SelfAcl;
            wf1.RtId = wf.RtId;

            // Converts "#rrggbb" back into the stored ARGB integer with full alpha, so "#0000ff"
            // becomes -16776961. Only colours starting with '#' are converted, and they need at
            // least seven characters.
            foreach (var l in graphic.lines.Where(p => p.lColor != null && p.lColor.StartsWith("#"))) {
                //html中的16进制颜色值
                Color c = Color.FromArgb(int.Parse(l.lColor.Substring(1, 2), System.Globalization.NumberStyles.HexNumber),
                                            int.Parse(l.lColor.Substring(3, 2), System.Globalization.NumberStyles.HexNumber),
                                                int.Parse(l.lColor.Substring(5, 2), System.Globalization.NumberStyles.HexNumber));
                l.lColor = c.ToArgb().ToString();
            }

            wf1.Graphic = graphic.ToXmlString();

            // Validation runs after tasks, links and graphic are assembled. Its error description
            // is returned as code -1 and nothing is saved.
            if (!wf1.CheckWF()) {
                return Api(-1, wf1.ErrDescription);
            }

            // Prompts are converted back to placeholders only after validation and just before
            // saving.
            GetSavePrompt(wf1.Tasks, false);

            if (!wfRepo.Save(ref wf1)) {
                EchoError(wfRepo);
            }
            // The template's cache is cleared after saving.
            EsWeb.Utility.CacheHelper.ClearTmpCache(rtId, st, Cache, 0, true);
            return Api();
        }
        /// <summary>
        /// 检查任务是否可删除
        /// </summary>
        /// <returns></returns>
        public ApiResult CheckTaskCanDel() {
            int tId = this.Request["tId"].ToInt32();
            string tName = this.Request["tName"].ConvertTo<string>();
            var wfRepo = new cWorkflowRepo();
            wfRepo.Connect(this.thisConn.m_stateForEsCore3);
            //不新增任务
            if (tId == 0) {
                return Api();
            }

            string reason = "";
            bool b = wfRepo.CheckDoExist(tId, ref reason);
            if (b) {
                return Api(-1, string.Format(mRm.GetString("R84112"), tName) + "\r\n" + reason);
            }
            return Api();
        }
    }
}
