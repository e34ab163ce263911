/*
 * Creates new cases, resaves existing cases and bulk-loads table data sent as XML, all against one
 * report database chosen per call. NewCase, ReSave and InitData each point the shared connection
 * state `st` at the requested database first, and rebuild the local accessor when the name
 * changes. They report failure through the `_errNumber`/`_errDesc` pair and return false instead
 * of throwing. NewCase and ReSave drive WebBookRepo through the same steps: create or open the
 * case, push sheet data to the local database, run presave rules and push again, save, then check
 * the book in. InitData turns the XML into DataTables, copies them through temporary tables in
 * batches, runs the server-side initialisation in chunks and then resaves the cases it reports.
 * Very large resaves in a 32-bit host with a particular process name are handed to a generated
 * executable, which reads its connection from stdin.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using CLDBCommon;
using cls_pubfunc;
using ESRule;
using EsWeb.Utility.ESWebCore;
using ESCal;
using System.Reflection;
using System.Reflection.Emit;
using System.IO;
using System.Xml;
using System.Data;
using System.Text.RegularExpressions;
using System.Diagnostics;
using ESLogicCore;


namespace EsWeb.Utility
{
    /// <summary>
    /// One instance holds one connection state and one error slot. connect or conn must run before
    /// NewCase, ReSave or InitData, because those methods read `st` immediately.
    /// </summary>
    public class ESWebBook
    {
        /// <summary>
        /// 下面的GUID用于唯一标识该类，修改此GUID的值，将导致客户端组件(OA)访问接口失败。
        /// </summary>
        public const string ClassId = "A84271BA-84F7-471C-BF60-2DA7B0AAEC18";

        /// <summary>
        /// 下面的GUID用于唯一标识该类的默认接口，修改此GUID的值，将导致客户端组件(OA)访问接口失败。
        /// </summary>
        public const string InterfaceId = "E32E9BA4-D99C-49BD-8939-9535E8CBE729";

        /// <summary>
        /// 下面的GUID用于唯一标识该类的事件接口，修改此GUID的值，将导致客户端组件(OA)访问接口失败。
        /// </summary>
        public const string EventsId = "DC2CD103-8307-4BC7-960A-0EDD464FFE4D";

        /// <summary>
        /// Last error code. -124 marks an exception caught at the top of a case method, -64 a
        /// non-COM failure in conn, and -1 a local check. Any other value comes from the repository
        /// that failed. Only NewCase clears it, so after ReSave or InitData the value from an
        /// earlier failure stays until it is overwritten.
        /// </summary>
        int _errNumber;
        string _errDesc;

        public int errNumber()
        {
            return _errNumber;
        }

        public string errDesc()
        {
            return _errDesc;
        }

        void ResetErr_()
        {
            _errNumber = 0;
            _errDesc = "";
        }

        /// <summary>
        /// Overwrites and does not accumulate: only the most recent failure is kept, so the first
        /// failing step's message is what callers see, because each failure returns at once.
        /// </summary>
        void pushErr_(int num, string desc)
        {
            _errNumber = num;
            _errDesc = desc;
        }

        /// <summary>
        /// Accessor for the current `st.db`. It is replaced whenever a case method switches
        /// database, and ReSave passes it to CheckInBook.
        /// </summary>
        IDBAccessor localDba;

        /// <summary>
        /// Connection state changed in place: db, appId and userId are overwritten by each case
        /// call, so an instance serves one database and user at a time.
        /// </summary>
        CESTypeConnState st;

        public ESWebBook()
        {

        }

        /// <summary>
        /// Keeps the given state object and opens a local accessor for its current db.
        /// conn(CESTypeConnState) sets `st` without creating an accessor.
        /// </summary>
        public void connect(CESTypeConnState conn)
        {
            st = conn;
            localDba = localDB.NewDB(st);
        }

        /// <summary>
        /// Does nothing when no accessor exists. Any exception from closing is discarded.
        /// </summary>
        public void CloseLocalDba()
        {
            try
            {
                if (localDba != null)
                {
                    localDba.CloseConn();
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Groups values by the `i` attribute of each root child, keeping `v` values in document
        /// order. For example, children (i=3,v=a), (i=3,v=b), (i=5,v=c) give {"3":[a,b], "5":[c]}.
        /// A missing attribute reads as an empty string, and every root child must be an element,
        /// because the foreach casts each node to XmlElement.
        /// </summary>
        private void MakeTransPara_(Dictionary<string, ArrayList> TransPara, string data)
        {
            XmlDocument xd = new XmlDocument();
            // With no resolver, external entities and DTD references in the XML are not fetched
            // while loading.
            xd.XmlResolver = null;
            xd.LoadXml(data);
            var root = xd.DocumentElement;
            foreach (XmlElement xe in root.ChildNodes)
            {
                var sId = xe.GetAttribute("i");
                var val = xe.GetAttribute("v");

                ArrayList vals;
                if (TransPara.ContainsKey(sId))
                {
                    vals = TransPara[sId];
                }
                else
                {
                    vals = new ArrayList();
                    TransPara.Add(sId, vals);
                }
                vals.Add(val);
            }
        }

        /// <summary>
        /// String overload. A non-empty initData is parsed by MakeTransPara_ into the id-to-values
        /// map; an empty one passes null, so the case is created with no initial values.
        /// </summary>
        public bool NewCase(string db, string rtId, int userId, ref string wiMsgToServer, string initData = "", int appId = 0, bool validNotNull = false, bool saveTempWi = false,bool isLink=  false, int wftId = 0)
        {
            Dictionary<string, ArrayList> transPara = null;
            if (!string.IsNullOrEmpty(initData))
            {
                transPara = new Dictionary<string, ArrayList>();
                MakeTransPara_(transPara, initData);
            }
            return NewCase(db, rtId, userId, ref wiMsgToServer, transPara, appId, validNotNull, saveTempWi,isLink,wftId);
        }
        /// <summary>
        /// 新建案件
        /// </summary>
        /// <param name="db">库</param>
        /// <param name="rtId">表模板</param>
        /// <param name="userId">用户id</param>
        /// <param name="wiMsgToServer">写案件时 对流程的操作消息</param>
        /// <param name="transPara">初始化数据</param>
        /// <param name="appId">应用Id</param>
        /// <param name="validNotNull">是否验证非空</param>
        /// <param name="saveTempWi">是否建/改临时workitem, 如果流程不存在抛出错误</param>
        /// <param name="isLink">是否自动计算关联</param>
        /// <param name="wftId">流程模板Id</param>
        /// <returns></returns>
        public bool NewCase(string db, string rtId, int userId, ref string wiMsgToServer, Dictionary<string, ArrayList> transPara = null, int appId = 0, bool validNotNull = false, bool saveTempWi = false,bool isLink = false, int wftId = 0)
        {
            ResetErr_();
            // Placeholders are stage, db, rtId, template name and detail text.
            string errLog = "Error in ESWebBook.NewCase:{0}-{1}-{2}-{3},{4}";
            try
            {
                // appId is only applied when the database name changes, so a call with the same db
                // and a different appId keeps the old appId.
                if (st.db != db)
                {
                    st.db = db;
                    st.loginInfo.appId = appId;
                    localDba = localDB.NewDB(st);
                }
                st.loginInfo.userId = userId;

                wiMsgToServer = "";
                // The flag is lowered to false when hasWorkflow reports no workflow for the
                // template, so CaseSave receives the effective value.
                if (saveTempWi)
                {
                    var tmpRepo = new cTmpRepo();
                    tmpRepo.Connect(st, "", "");
                    saveTempWi = tmpRepo.hasWorkflow(rtId, true);
                }

                var repo = new EsWeb.Utility.ESWebCore.WebBookRepo(st);
                
                // 新建案件,无枚/日期/文字/数值 默认值
                if (!repo.CaseNew(rtId, "", transPara, isLink, userId, 0, false, null, null, wftId))
                {
                    pushErr_(repo.ErrNumber, string.Format(errLog, "CaseNew", db, rtId, repo.thisBook.RtName, repo.ErrDescription));
                    return false;
                }
                // A null range with an empty condition writes all sheet data to the local
                // database. It must succeed before validation or rules read local values.
                XlRng fixedXlRng = null;
                // 应用条件为空时继续
                if (!repo.moBaseBook.xl_2_localDb(fixedXlRng, "", false))
                {
                    pushErr_(-1, repo.moBaseBook.ErrDescription);
                    return false;
                }
                // 验证非空
                if (validNotNull)
                {
                    // Only the pass/fail flag is used. The row id and messages that ValidNotNull
                    // fills are discarded, and the caller gets a fixed text.
                    var fmsgs = new ArrayList();
                    int ffrId = -1;
                    bool ffvret = false;
                    repo.ValidNotNull(ref ffvret, ref ffrId, ref fmsgs);
                    var msg = "valid not null fail";
                    if (!ffvret)
                    {
                        pushErr_(-1, msg);
                        return false;
                    }
                }

                // Presave rules run after auto ids are applied, and the sheet is written to the
                // local database again, so values changed by the rules reach CaseSave. Skipping
                // the second xl_2_localDb would save the values from before the rules ran.
                if (repo.thisBook.RulesPreSave != null && repo.thisBook.RulesPreSave.Count > 0)
                {
                    repo.ApplyRulesOnAutoIdsBeforeSave();
                    // 运行预保存公式
                    repo.ApplyRules("presave", repo.thisBook.RulesPreSave.Select(t => t.Id).ToList());
                    if (!repo.moBaseBook.xl_2_localDb(null, "", false))
                    {
                        pushErr_(-1, repo.moBaseBook.ErrDescription);
                        return false;
                    }
                }

                string wiMessage = "";
                string wiMsgError = "";
                // wiMessage is bound to both message ref parameters, and wiMsgError supplies the
                // detail for the error text.
                if (!repo.CaseSave(saveTempWi, "", ref wiMessage, ref wiMessage, 0, ref wiMsgError, userId))
                {
                    pushErr_(repo.ErrNumber, string.Format(errLog, "CaseSave", db, rtId, repo.thisBook.RtName, wiMsgError));
                    return false;
                }
                // Runs only after a successful save. Unlike ReSave, no accessor is passed here.
                WebBookRepo.CheckInBook(st, repo.thisBook, true);
                return true;

            }
            catch (Exception e)
            {
                // Any exception, including XML parse errors from the string overload's caller
                // path, is reported as -124 with the exception message only.
                pushErr_(-124, e.Message);
                return false;
            }
        }

        /// <summary>
        /// 重保存案件
        /// </summary>
        /// <param name="db">库</param>
        /// <param name="rcIds">案件Id列表 ,分割</param>
        /// <param name="userId">用户Id</param>
        /// <param name="appId">应用Id</param>
        /// <returns></returns>
        public bool ReSave(string db, string rcIds, int userId, int appId = 0)
        {
            // An empty id list counts as success and touches nothing, not even the connection
            // state.
            if(string.IsNullOrEmpty(rcIds))
            {
                return true;
            }
            string errLog = "Error in ESWebBook.ReSave:{0}-{1}-{2}-{3},{4}";
            try
            {
                if (st.db != db)
                {
                    st.db = db;
                    st.loginInfo.appId = appId;
                    localDba = localDB.NewDB(st);
                }
                st.loginInfo.userId = userId;

                // Ids are split on commas without trimming, so "1, 2" looks up " 2", and "1,,2"
                // looks up an empty id.
                string[] rcs = rcIds.Split(',');
                var isx86 = !Environment.Is64BitProcess;
                var maxNum = 1000;
                // Hands off to a child process only when there are more than 1000 ids, the process
                // is 32-bit and its name matches exactly. For example, 1500 ids in a 64-bit
                // process still run inline. The generated child runs under a numbered name, so its
                // own ReSave call takes the inline branch.
                if (rcs.Length > maxNum && isx86 && Process.GetCurrentProcess().ProcessName == "ES_Server_Sec")
                {
                    return ResaveInProcess(db, rcIds, userId, appId);
                }
                else
                {
                    // This repository is used only to look up each case and its lock flag.
                    var repo = new cRepCaseRepo();
                    repo.Connect(st, "", "");

                    foreach (var rc in rcs)
                    {
                        // A missing case stops the whole batch; cases earlier in the list stay
                        // saved.
                        var repCase = repo.GetOne(rc);
                        if (repCase == null)
                        {
                            pushErr_(repo.ErrNumber, string.Format(errLog, "ReSave", db, rc, "", repo.ErrDescription));
                            return false;
                        }
                        // Locked cases are skipped without any error, and the batch continues.
                        if (repCase.Locked)
                        {
                            continue; // 考绩计算中，不作处理
                        }
                        // A fresh WebBookRepo per case keeps one case's opened book from carrying
                        // into the next.
                        var web = new EsWeb.Utility.ESWebCore.WebBookRepo(st);
                        if (!web.CaseOpen(rc, ""))
                        {
                            pushErr_(web.ErrNumber, string.Format(errLog, "ReSave", db, rc, web.thisBook == null ? "" : web.thisBook.RtName, web.ErrDescription));
                            return false;
                        }
                        String wiMessageField, wiMessage;
                        String wiMsgError;
                        wiMessageField = wiMessage = wiMsgError = "";

                        // 数据保存到数据库
                        if (!web.moBaseBook.xl_2_localDb(null, "", false))
                        {
                            pushErr_(web.ErrNumber, string.Format(errLog, "ReSave", db, rc, web.thisBook.RtName, web.moBaseBook.ErrDescription));
                            return false;
                        }

                        if (web.thisBook.RulesPreSave != null && web.thisBook.RulesPreSave.Count > 0)
                        {
                            web.ApplyRulesOnAutoIdsBeforeSave();
                            // 运行预保存公式
                            web.ApplyRules("presave", web.thisBook.RulesPreSave.Select(t => t.Id).ToList());
                            if (!web.moBaseBook.xl_2_localDb(null, "", false))
                            {
                                pushErr_(web.ErrNumber, string.Format(errLog, "ReSave", db, rc, web.thisBook.RtName, web.moBaseBook.ErrDescription));
                                return false;
                            }
                        }

                        // Resaves never touch the temporary workitem, whatever the template's
                        // workflow state.
                        if (!web.CaseSave(false, "", ref wiMessageField, ref wiMessage, 0, ref wiMsgError, userId))
                        {
                            pushErr_(web.ErrNumber, string.Format(errLog, "ReSave", db, rc, web.thisBook.RtName, wiMsgError));
                            return false;
                        }
                        // Passes this instance's accessor, which points at the database selected
                        // above.
                        WebBookRepo.CheckInBook(st, web.thisBook, true, localDba);


                    }
                }
                // Reached when every id was saved or skipped as locked, or when the child process
                // wrote nothing to stderr.
                return true;
            }
            catch (Exception e)
            {
                pushErr_(-124, e.Message);
                return false;
            }
        }

        //初始化表数据
        /// <summary>
        /// 初始化表数据
        /// </summary>
        /// <param name="db">库</param>
        /// <param name="rtId">表模板Id</param>

        /// <param name="xmlData">excel数据</param>
        /// <param name="appId">应用Id</param>
        /// <returns></returns>
        public bool InitData(string db, int userId, string rtId, string xmlData, int appId = 0, bool needResave = false)
        {
            // Placeholders are stage, db, rtId and detail; there is no template name, unlike the
            // other two methods.
            string errLog = "Error in ESWebBook.InitData:{0}-{1}-{2},{3}";
            try
            {
                if (st.db != db)
                {
                    st.db = db;
                    st.loginInfo.appId = appId;
                    localDba = localDB.NewDB(st);
                }
                st.loginInfo.userId = userId;
                cESM esm = new cESM();
                esm.Connect(st, "", Util.localDbKey(st));
                ESRtTables rtts = new ESRtTables();
                cUserTmpAcl uta = new cUserTmpAcl();
                // Fills rtts with the template's tables and uta with the user's access for that
                // template. Later steps look tables up in rtts by name and id.
                if (!esm.GetBenchTmpTable(ref rtts, ref uta, rtId, st.loginInfo.userId))
                {
                    pushErr_(esm.ErrNumber, string.Format(errLog, "InitData", db, rtId, esm.ErrDescription));
                    return false;
                }

                // The root is expected to hold a `para` element (table relations plus the `mt` and
                // `ds` attributes) and, when ds is 1, a `datas` element with the rows.
                XmlDocument jsonXD = new XmlDocument();
                jsonXD.XmlResolver = null;
                jsonXD.LoadXml(xmlData);
                XmlElement jsonRoot = jsonXD.DocumentElement;
                XmlElement paraE = (XmlElement)jsonRoot.SelectSingleNode("para");
                // ds=1 means the rows arrive in this XML and are first copied into the template
                // tables. Otherwise the method goes straight to counting the main table and
                // server-side initialisation.
                var isDs = Pubfunc.getNodeAttr(paraE, "ds", 0) == 1;
                if (isDs)
                {
                    var dictMain = GetInitData(rtts, jsonRoot);
                    var cesp = new cESParams();

                    foreach (var tblId in dictMain.Tables.Keys)
                    {
                        // Each data table id must appear in rtts, because rttable is dereferenced
                        // below.
                        var rttable = rtts.Where(t => t.Id == tblId).FirstOrDefault();
                        var table = dictMain.Tables[tblId];
                        if (table.Rows.Count == 0)
                        {
                            continue;
                        }
                        // When the DBMS type is anything other than the enum's default value, a
                        // real table named after the template table plus six random digits is
                        // used. For the default value, the name is "#" plus the table name.
                        var tmpTableName = "";
                        if (esm.dba.DBMSType != default(DBMSTypes))
                        {
                            tmpTableName = rttable.Name + Pubfunc.RandomNumber(6);
                        }
                        else
                        {
                            tmpTableName = "#" + rttable.Name;
                        }
                        string createSql = "";

                        // Only template fields whose alias, or name if there is no alias, is a
                        // DataTable column take part. The same sequence fixes the temp table's
                        // column order and the insert column list.
                        var fields = rttable.Fields.Where(t => table.Columns.Contains(string.IsNullOrEmpty(t.Alias) ? t.Name : t.Alias));
                        var tmpTable = _tempTableDef(tmpTableName, fields, ref createSql, esm.dba.DBMSType);
                        tmpTable.JoinTrans(esm.dba);

                        // `select *` relies on the temp table's columns being the chosen fields in
                        // the same order followed by ExcelServerRn, which _tempTableDef
                        // guarantees.
                        var insertSql = "insert into {0}({1},ExcelServerRn) select * from {2} as temp";
                        insertSql = string.Format(insertSql, rttable.RefName, string.Join(",", fields.Select(f => f.Name)), tmpTableName);

                        var whereStr = "";
                        // With primary-key fields A and B this adds: not exists (select 1 from
                        // target as dt where dt.A = temp.A and dt.B = temp.B). Rows whose key
                        // already exists are skipped instead of duplicated.
                        var pkfs = fields.Where(f => f.IsPk).Select(f => "dt." + f.Name + " = temp." + f.Name);
                        if (pkfs.Count() > 0)
                        {
                            whereStr = " not exists (select 1 from " + rttable.RefName + " as dt where " +string.Join(" and ", pkfs) +")";
                        }
                        var whereJoinStr = "";

                        // 跳过非主表数据
                        if (dictMain.MainTblId != tblId)
                        {
                            // For a sub-table, each relation pair becomes temp.[SubFld] =
                            // main.[MainFld], and only main rows with a null excelserverrcid
                            // match. A sub-table row is inserted only if such a main row is
                            // already present when its batch runs, so it depends on the main table
                            // having been loaded first.
                            var mainRtTable = rtts.Where(t => t.Id == dictMain.MainTblId).FirstOrDefault();
                            whereJoinStr = string.Join(" and ", dictMain.Rels[tblId].Select(r => "temp." + SqlHelper.AddSquareBrackets(r.SubFld, esm.dba.DBMSType) + " = main." + SqlHelper.AddSquareBrackets(r.MainFld, esm.dba.DBMSType)));
                            whereJoinStr += " and main.excelserverrcid Is null";
                            whereStr = whereStr + (whereStr.Length > 0 ? " and " : "")
                             + " exists (select 1 from "
                             + SqlHelper.AddSquareBrackets(mainRtTable.Name, esm.dba.DBMSType) + " as main where " + whereJoinStr + ")";
                        }

                        if (whereStr.Length > 0)
                        {
                            insertSql = insertSql + " where " + whereStr;
                        }
                        try
                        {

                            // Rows go in batches of at most 5000: j indexes the whole DataTable
                            // and num the current batch. For example, 12000 rows give batches of
                            // 5000, 5000 and 2000.
                            for (int j = 0; j <= table.Rows.Count - 1; )
                            {

                                int num = 0;
                                while (num < 5000 && j < table.Rows.Count)
                                {
                                    foreach (var f in fields)
                                    {
                                        var v = table.Rows[j][string.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias]; // 初始化时主动用 别名 
                                        IgnoreChar(f.IgnoreChar, ref v);
                                        tmpTable.SetFldValue(f.Name, v, num);
                                    }
                                    // Records each row's 1-based position in the DataTable, so row
                                    // index 0 stores 1.
                                    tmpTable.SetFldValue("ExcelServerRn", j + 1, num);
                                    j++;
                                    num++;
                                }

                                esm.dba.BeginTrans();
                                // j equals num only during the first batch, so the temp table is
                                // created once. Later batches empty it instead. With 12000 rows:
                                // batch 1 (j=5000, num=5000) creates it, and batch 2 (j=10000,
                                // num=5000) runs the delete.
                                if (j == num)
                                {
                                    esm.dba.ExecSql(ref createSql, cesp);
                                }
                                else
                                {
                                    var clearSql = "delete from " + SqlHelper.AddSquareBrackets(tmpTableName, esm.dba.DBMSType);
                                    esm.dba.ExecSql(ref clearSql, cesp);
                                }
                                // Buffered rows go to the temp table inside the open transaction.
                                // A failure returns with the transaction still open.
                                if (tmpTable.RecordNum > 0)
                                {
                                    if (!tmpTable.Add2DB())
                                    {
                                        pushErr_(tmpTable.ErrInfo.ErrNumber, string.Format(errLog, "InitData", db, rtId, tmpTable.ErrInfo.ErrDescription));
                                        return false;
                                    }
                                }
                                // Copies the current batch from the temp table into the target
                                // table, applying the key and main-table filters.
                                esm.dba.ExecSql(ref insertSql, cesp);
                                try
                                {
                                    esm.dba.CommitTrans();
                                }
                                catch (Exception e)
                                {
                                    // If the commit error text contains "8152", the method scans
                                    // the batch rows from j minus tmpTable.RecordNum up to j for
                                    // text fields with a length limit. It reports the first
                                    // over-long value for each field. For example, j=10000 with
                                    // RecordNum 5000 scans rows 5000 to 9999. Any other commit
                                    // error is rethrown.
                                    if (e.Message.IndexOf("8152") > -1)
                                    {
                                        List<string> errMsgs = new List<string>();
                                        foreach (var f in fields)
                                        {
                                            if (f.BaseType == CESEnum_BaseType.BT_TEXT && f.L > 0)
                                            {
                                                for (int ri = j - tmpTable.RecordNum; ri < j; ri++)
                                                {
                                                    var colName = string.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias;
                                                    var v = table.Rows[ri][colName]; // 初始化时主动用 别名 
                                                    if (v.ToString().Length > f.L)
                                                    {
                                                        errMsgs.Add($"字段 {colName} 的限定长度是 { f.L}, 赋值内容 {v.ToString()} 超长。");
                                                        break;
                                                    }

                                                }

                                            }

                                        }
                                        pushErr_(-1, string.Format(errLog, "InitData", db, rtId, string.Join("", errMsgs)));
                                        return false;
                                    }
                                    throw e;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Rethrown so the outer catch records it as -124.
                            throw ex;
                        }
                        finally
                        {
                            // Runs after the table's batches finish or fail. For the non-default
                            // DBMS type, it drops the random-named temp table and commits. The "#"
                            // table is not dropped here.
                            if (esm.dba.DBMSType != default(DBMSTypes))
                            {
                                DBHelper.DropTable(esm.dba, tmpTableName);
                                esm.dba.CommitTrans();
                            }
                        }
                    }
                }

                //初始化数据
                var mainTmpTable = rtts.Item(Pubfunc.getNodeAttr(paraE, "mt", ""));
                // The `mt` attribute must name a table in rtts; otherwise the method fails with
                // detail "mt".
                if (mainTmpTable == null)
                {
                    pushErr_(-1, string.Format(errLog, "InitData", db, rtId, "mt"));
                    return false;
                }
                // Counts rows in the main table's Name, not its RefName, to decide how many
                // initialisation chunks to run.
                var mainTable = esm.dba.ExecQuery($"select count(1) from {SqlHelper.AddSquareBrackets(mainTmpTable.Name, esm.dba.DBMSType)}");
                int rec_num = 0;
                using (mainTable)
                {
                    if (!mainTable.eof)
                    {
                        rec_num = Int32.Parse(mainTable.get_fields(0).ToString());
                    }
                }
                // An empty main table ends the method with success, skipping initialisation, the
                // auto-id update and all resaves.
                if (rec_num == 0)
                {
                    return true;
                }

                //如果在一个表模板写了两百个公式，如果ExcelRowOrder > 100
                //那么有where语句你查询出来的数据就是乱的。
                //因为存储过程里用了row_number()over(order by inner_id)
                //inner_id 不是只有0-99 而是没有限制的顺序数字
                //只要超过100 where就错了
                //原来的做法是，如果有where条件，就只执行前100行计算1000次
                //没有where条件 执行前1000行计算100次
                //这里固定执行前1000行计算1000次
                var n = 0;
                // initData runs once per 1000 rows, rounded up. For example, 2500 rows give n = 0,
                // 1000 and 2000, so three calls. The rcids strings are passed by ref on every
                // call, and their values after the last call decide the resaves.
                var maxN = 1000;
                var rcids = "";
                var rcids2 = "";
                var wmsgs = "";
                while (n < rec_num)
                {
                    if (!esm.initData(paraE.OuterXml, rtts, ref wmsgs, ref rcids, ref rcids2, maxN, userId))
                    {
                        pushErr_(esm.ErrNumber, string.Format(errLog, "InitData", db, rtId, esm.ErrDescription));
                        return false;
                    }
                    n += maxN;
                }

                // Auto-id maxima are updated once, after all chunks have run.
                if (!esm.InitMaxAutoId(rtId))
                {
                    pushErr_(esm.ErrNumber, string.Format(errLog, "InitData", db, rtId, esm.ErrDescription));
                    return false;
                }

                // Cases listed in rcids2 are always resaved when there are any; those in rcids
                // only when needResave is set. A resave failure keeps the error that ReSave
                // recorded.
                if(!string.IsNullOrEmpty(rcids2)&&!ReSave(db,rcids2,userId,appId))
                {
                    return false;
                }
                if (!string.IsNullOrEmpty(rcids) && needResave && !ReSave(db, rcids, userId, appId))
                {
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                pushErr_(-124, e.Message);
                return false;
            }
        }

        /// <summary>
        /// Reads `para` and `datas` into a model. The `mt` attribute gives the main table. Each
        /// para child names a sub-table, and its children map a main field (`pk`) to a sub field
        /// (`fk`). Each datas child carries an `rttId` and rows of field elements with `id` and `v`
        /// attributes. Lookups that find nothing are dereferenced directly, so the XML must match
        /// rtts.
        /// </summary>
        private InitDataModel GetInitData(ESRtTables rtts, XmlElement rootNode)
        {
            InitDataModel model = new InitDataModel();
            var paraE = (XmlElement)rootNode.SelectSingleNode("para");
            var mainTxTT = rtts.Item(Pubfunc.getNodeAttr(paraE, "mt", ""));
            model.MainTblId = mainTxTT.Id;

            ESRtTable subTxTT;
            List<InitDataRelModel> relModels;
            string mainRFld;// excel服务器行号
            string subRFld;// excel服务器行号
            // Relations are keyed by sub-table id, so two para children naming the same table make
            // Add throw.
            foreach (XmlElement paraChildE in paraE.ChildNodes)
            {
                subTxTT = rtts.Item(Pubfunc.getNodeAttr(paraChildE, "name", ""));
                relModels = new List<InitDataRelModel>();
                foreach (XmlElement paraRelE in paraChildE)
                {
                    mainRFld = mainTxTT.Fields.Item(Pubfunc.getNodeAttr(paraRelE, "pk", "")).Name;
                    subRFld = subTxTT.Fields.Item(Pubfunc.getNodeAttr(paraRelE, "fk", "")).Name;

                    relModels.Add(new InitDataRelModel { MainFld = mainRFld, SubFld = subRFld });
                }
                model.Rels.Add(subTxTT.Id, relModels);
            }

            var datasNode = (XmlElement)rootNode.SelectSingleNode("datas");
            foreach (XmlElement datasNodeChild in datasNode.ChildNodes)//数据表ID。
            {
                var txttId = Pubfunc.getNodeAttr(datasNodeChild, "rttId", 0); //DataTable对应的表模板ID
                subTxTT = rtts.ItemById(txttId);
                var table = new DataTable();
                table.TableName = subTxTT.Name;
                foreach (XmlElement rowE in datasNodeChild)
                {
                    // Columns are taken from the first row only. Later rows must use the same
                    // field ids or a subset, or the column lookup fails.
                    if (table.Columns.Count == 0)
                    {
                        foreach (XmlElement fieldE in rowE.ChildNodes)
                        {
                            // Substring(1) drops the first character of the id attribute, so the
                            // attribute must be one prefix character followed by an integer. For
                            // example, a prefix followed by 12 gives field id 12.
                            var fldId = int.Parse(Pubfunc.getNodeAttr(fieldE, "id", "").Substring(1));
                            var fld = subTxTT.Fields.ItemById(fldId);
                            table.Columns.Add(string.IsNullOrEmpty(fld.Alias) ? fld.Name : fld.Alias);
                        }
                    }
                    var dataR = table.NewRow();
                    foreach (XmlElement fieldE in rowE.ChildNodes)
                    {
                        var fldId = int.Parse(Pubfunc.getNodeAttr(fieldE, "id", "").Substring(1));
                        var fld = subTxTT.Fields.ItemById(fldId);
                        var v = (object)Pubfunc.getNodeAttr(fieldE, "v", "");

                        if (fld.BaseType == CESEnum_BaseType.BT_DATE)
                        {
                            // Only values made of digits with an optional decimal part count as
                            // OLE Automation serial dates. For example, 1.5 becomes the moment one
                            // and a half days after that epoch, formatted with the current
                            // culture. Text dates pass through unchanged.
                            if (Regex.IsMatch((v ?? "").ToString(), @"^\d+(\.)?(\d+)?$"))
                            {
                                double d;

                                if (double.TryParse((v ?? "").ToString(), out d))
                                {
                                    var addTime = DateTime.FromOADate(d);
                                    v = addTime.ToString();
                                }
                            }
                        }
                        else if (fld.BaseType == CESEnum_BaseType.BT_NUMERIC)
                        {
                            // Empty numeric cells become 0, so they are not inserted as empty
                            // strings into a numeric column.
                            if (v==null || string.IsNullOrEmpty(v.ToString()))
                            {
                                v = 0;
                            }
                        }
                        dataR[string.IsNullOrEmpty(fld.Alias) ? fld.Name : fld.Alias] = v;
                    }
                    table.Rows.Add(dataR);
                }
                // Tables are keyed by rttId, so a repeated rttId in datas makes Add throw.
                model.Tables.Add(txttId, table);

            }
            return model;
        }

        /// <summary>
        /// Data loaded for InitData: DataTables keyed by template table id, the main table id, and
        /// relation pairs keyed by sub-table id.
        /// </summary>
        public class InitDataModel
        {
            public Dictionary<int, DataTable> Tables { get; set; }
            public int MainTblId { get; set; }
            public Dictionary<int, List<InitDataRelModel>> Rels { get; set; }
            public InitDataModel()
            {
                Tables = new Dictionary<int, DataTable>();
                Rels = new Dictionary<int, List<InitDataRelModel>>();
            }
        }
        /// <summary>
        /// One join pair: SubFld in the sub-table must equal MainFld in the main table.
        /// </summary>
        public class InitDataRelModel
        {
            public string SubFld { get; set; }
            public string MainFld { get; set; }
        }

        /// <summary>
        /// Builds both an in-memory table definition and its create statement. Date fields map to
        /// dt_date, numeric fields to dt_money and all others to dt_char, while the SQL columns use
        /// each field's InnerType. ExcelServerRn is always the last column. For example, fields A
        /// and B give "create table [name] (A typeA,B typeB,ExcelServerRn int)". Field names are
        /// not bracketed in the SQL.
        /// </summary>
        BOTable _tempTableDef(string tabName, IEnumerable<ESRtField> flds, ref string createSql, DBMSTypes dBMSType)
        {
            StringBuilder sql = new StringBuilder();
            BOTable tab = new BOTable();
            tab.SetTableName(SqlHelper.AddSquareBrackets(tabName, dBMSType));

            foreach (ESRtField f in flds)
            {
                string fieldName = f.Name;
                ESDataTypes fieldType = ESDataTypes.dt_char;
                if (f.BaseType == CESEnum_BaseType.BT_DATE)
                {
                    fieldType = ESDataTypes.dt_date;
                }
                else if (f.BaseType == CESEnum_BaseType.BT_NUMERIC)
                {
                    fieldType = ESDataTypes.dt_money;
                }

                tab.AddField(fieldName, fieldType, "", "", 0, f.IsPk);
                sql.Append(fieldName).Append(" ").Append(f.InnerType).Append(",");
            }
            tab.AddField("ExcelServerRn", ESDataTypes.dt_int);
            sql.Append("ExcelServerRn int");

            createSql = string.Format("create table {0} ({1})", SqlHelper.AddSquareBrackets(tabName, dBMSType), sql.ToString());
            return tab;
        }
        /// <summary>
        /// Removes characters listed in a comma-separated rule. CHAR(10) and CHAR(32), in any
        /// letter case, remove newlines and spaces; any other token is removed literally. For
        /// example, "CHAR(32),-" turns "a - b" into "a-b" and then "ab". A comma cannot be removed,
        /// because it is the separator. Once any token is applied, the value becomes a string.
        /// </summary>
        void IgnoreChar(string ignoreChar, ref object v)
        {
            if (string.IsNullOrEmpty(ignoreChar)) return;
            if (v == null) return;
            if (string.IsNullOrEmpty(v.ToString())) return;
            foreach (var s in ignoreChar.Split(','))
            {
                if (s.ToUpper() == "CHAR(10)")
                {
                    v = v.ToString().Replace("\n", "");
                    continue;
                }
                if (s.ToUpper() == "CHAR(32)")
                {
                    v = v.ToString().Replace(" ", "");
                    continue;
                }

                v = v.ToString().Replace(s, "");
            }
        }

        /// <summary>
        /// COM专用（非Web项目）
        /// </summary>
        /// <param name="server"></param>
        /// <param name="port"></param>
        /// <returns></returns>
        public bool conn(string server, int port)
        {
            try
            {
                st = DBHelper.GetConnBeforeLogin(server, port, "", "", null);
                st.loginInfo.appNo = 3; //comserver
                st.loginInfo.workDir = AppDomain.CurrentDomain.BaseDirectory + "Temp";
            }
            catch (System.Runtime.InteropServices.COMException co)
            {
                // The COM error code is kept, and the message is prefixed with the type and method
                // that threw.
                pushErr_(co.ErrorCode, co.TargetSite.DeclaringType.FullName + "." + co.TargetSite.Name + ": " + co.Message);
                return false;
            }
            catch (Exception e)
            {
                pushErr_(-64, e.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// COM专用（非Web项目）
        /// </summary>
        /// <param name="conn"></param>
        /// <returns></returns>
        public bool conn(CESTypeConnState conn)
        {
            st = conn;
            st.loginInfo.appNo = 3; //comserver
            st.loginInfo.workDir = AppDomain.CurrentDomain.BaseDirectory + "Temp";

            return true;
        }

        /// <summary>
        /// Entry point of the generated executable. It reads the server and then the port from
        /// stdin, the order ResaveInProcess writes them. A resave failure is written to stderr,
        /// which the parent treats as failure. The result of conn is not checked.
        /// </summary>
        public static void ResaveProcess(string db, string rcIds, int userId, int appId = 0)
        {
            string server = Console.ReadLine();
            int port = int.Parse(Console.ReadLine());
            ESWebBook obj = new ESWebBook();
            obj.conn(server, port);
            if (!obj.ReSave(db, rcIds, userId, appId))
            {
                Console.Error.WriteLine(obj.errDesc());
            }
        }

        /// <summary>
        /// Generates a one-off executable for this id list, starts it hidden with stdin and stderr
        /// redirected, and passes the connection over stdin. It waits for the child to exit and
        /// then deletes the file. Any stderr text makes the call fail with -1.
        /// </summary>
        private bool ResaveInProcess(string db, string rcIds, int userId, int appId = 0)
        {
            var error = "";

            // create task file
            var procName = CreateTaskFile(db, rcIds, userId, appId);

            var stinfo = new ProcessStartInfo();
            stinfo.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory;
            stinfo.FileName = AppDomain.CurrentDomain.BaseDirectory + procName;
            stinfo.CreateNoWindow = true;
            stinfo.UseShellExecute = false;

            stinfo.RedirectStandardError = true;
            stinfo.RedirectStandardInput = true;
            var proc = Process.Start(stinfo);
            proc.EnableRaisingEvents = true;
            // Lines are appended without separators. A null line marks the end of the stream and
            // is ignored.
            proc.ErrorDataReceived += (object sender, DataReceivedEventArgs e) =>
            {
                if(e.Data!=null)
                error += e.Data;
            };
            proc.BeginErrorReadLine();
            // 如果是子进程，那么用stdin 传入server port
            // 子进程通过调用 console.Readline()来读取连接参数信息。
            proc.StandardInput.WriteLine(st.server);
            proc.StandardInput.WriteLine(st.port);
            // Blocks with no timeout until the child finishes every resave.
            proc.WaitForExit();

            File.Delete(AppDomain.CurrentDomain.BaseDirectory + procName);
            if(!string.IsNullOrEmpty(error))
            {
                pushErr_(-1, error);
                return false;
            }
            return true;


        }

        /// <summary>
        /// Picks the first free name ES_Server_Sec_{i}.exe in the base directory, starting at 1.
        /// For example, if _1 and _2 exist, it uses _3. The database, ids, user and app are baked
        /// into the generated code rather than passed as arguments.
        /// </summary>
        private string CreateTaskFile(string db, string rcIds, int userId, int appId = 0)
        {
            int i = 1;
            var fileName = $"ES_Server_Sec_{i}.exe";
            while (File.Exists(AppDomain.CurrentDomain.BaseDirectory + fileName))
            {
                i++;
                fileName = $"ES_Server_Sec_{i}.exe";
            }

            // 开始生成任务文件
            AssemblyBuilder ab = AppDomain.CurrentDomain.DefineDynamicAssembly(
            new AssemblyName("Resave"), AssemblyBuilderAccess.RunAndSave, AppDomain.CurrentDomain.BaseDirectory);

            // For a single-module assembly, the module name is usually
            // the assembly name plus an extension.
            ModuleBuilder mb = ab.DefineDynamicModule("Resave", fileName);

            // Define a public class named "Resave" in the assembly.
            TypeBuilder tb = mb.DefineType("Resave", TypeAttributes.Public);
            // FamANDAssem (2) combined with Family (4) gives 6, the Public access value, so main
            // is public static.
            MethodAttributes attr = MethodAttributes.FamANDAssem | MethodAttributes.Family | MethodAttributes.Static;
            // A main method that calls ResaveProcess.
            MethodBuilder meth = tb.DefineMethod("main",
                attr, typeof(int), null);

            // The four arguments are pushed in ResaveProcess's parameter order: the strings as
            // literals, then userId and appId as int constants. ResaveProcess returns nothing, so
            // main just pushes 0 and returns it.
            ILGenerator il = meth.GetILGenerator();
            il.Emit(OpCodes.Ldstr, db);
            il.Emit(OpCodes.Ldstr, rcIds);
            il.Emit(OpCodes.Ldc_I4, userId);
            il.Emit(OpCodes.Ldc_I4, appId);
            il.Emit(OpCodes.Call, typeof(ESWebBook).GetMethod("ResaveProcess"));

            il.Emit(OpCodes.Ldc_I4_0);
            il.Emit(OpCodes.Ret);

            // Finish the type.
            Type t = tb.CreateType();



            // Specify the Main method as the entry point for the executable.
            ab.SetEntryPoint(t.GetMethod("main"));

            // Save the assembly as a 32-bit executable.
            ab.Save(fileName, PortableExecutableKinds.ILOnly | PortableExecutableKinds.Required32Bit,ImageFileMachine.I386);
            
            // The executable has been saved in the base directory as a 32-bit I386 image, and
            // ResaveInProcess deletes it after the child exits.
            return fileName;
        }
    }
}
