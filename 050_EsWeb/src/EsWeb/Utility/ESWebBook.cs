/*
 * Creates, re-saves and bulk-initialises records of an ES model in a database chosen on each call,
 * and reports failure through a stored error number and description instead of exceptions. A
 * connection state is set first by connect or conn and then shared: each public operation rewrites
 * its db, appId and userId before it works through WebBookRepo, cRepCaseRepo or cESM. InitData
 * stages incoming XML rows in temporary tables in batches and copies them into the model's tables.
 * It then runs the model's own initialisation in steps of 1000 and calls ReSave on the affected
 * record ids. For long id lists in a 32-bit process named ES_Server_Sec, ReSave hands the work to
 * a generated 32-bit executable that calls ResaveProcess with the same arguments.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Xml;
using System.Diagnostics;
using System.Reflection;
using System.Reflection.Emit;
using System.Text;
using System.Text.RegularExpressions;
using System.IO;
using System.Runtime.InteropServices;


using CLDBCommon;
using ESCore;

using EsWeb.Utility.ESWebCore;



namespace EsWeb.Utility
{
    /// <summary>
    /// Instances keep state between calls: each public operation reads and overwrites the shared
    /// connection state, so one call's db and userId stay in effect for the next call on the same
    /// instance.
    /// </summary>
    public class ESWebBook
    {
        /// <summary>
        /// Fixed identifier strings exposed as public constants; nothing in this class reads them.
        /// </summary>
        public const string ClassId = "A84271BA-84F7-471C-BF60-2DA7B0AAEC18";
        public const string InterfaceId = "E32E9BA4-D99C-49BD-8939-9535E8CBE729";
        public const string EventsId = "DC2CD103-8307-4BC7-960A-0EDD464FFE4D";

        /// <summary>
        /// Last error code: 0 after ResetErr_, -124 for an exception caught in NewCase, ReSave or
        /// InitData, -64 for a non-COM failure in conn, and otherwise -1 or a repository's own
        /// code.
        /// </summary>
        private int _errNumber;
        private string _errDesc;
        /// <summary>
        /// Built from st by connect, and rebuilt whenever a call switches database; ReSave passes
        /// it to CheckInBook and CloseLocalDba closes it.
        /// </summary>
        IDBAccessor localDba;
        /// <summary>
        /// Must be set by connect or conn before NewCase, ReSave or InitData; otherwise their first
        /// read of st.db throws, which is reported as error -124.
        /// </summary>
        CESTypeConnState st;

        #region errno&errdesc
        public int errNumber()
        {
            return _errNumber;
        }

        public string errDesc()
        {
            return _errDesc;
        }

        /// <summary>
        /// Only NewCase calls this; ReSave and InitData write the error fields only when they fail.
        /// </summary>
        private void ResetErr_()
        {
            _errNumber = 0;
            _errDesc = "";
        }

        /// <summary>
        /// Overwrites both fields, so only the most recent error is kept.
        /// </summary>
        private void pushErr_(int num, string desc)
        {
            _errNumber = num;
            _errDesc = desc;
        }
        #endregion

        /// <summary>
        /// Unlike the conn overloads, this builds localDba and leaves appNo and workDir on the
        /// state unchanged.
        /// </summary>
        public void connect(CESTypeConnState conn)
        {
            st = conn;
            localDba = localDB.NewDB(st);
        }

        public void CloseLocalDba()
        {
            // Any exception from closing is swallowed, so calling this twice, or when closing
            // fails, has no visible effect.
            try
            {
                if (localDba != null)
                {
                    localDba.CloseConn();
                }
            }
            catch { }
        }

        /// <summary>
        /// 组织赋值参数入 TransPara
        /// </summary>
        /// <param name="TransPara"></param>
        /// <param name="data">xml字符串: 
        /// <para><para/>&lt;para&gt;
        /// <para><para/>  &lt;item i="" v="" /&gt;
        /// <para><para/>  &lt;item i="" v="" /&gt;
        /// <para><para/>&lt;/para&gt;</param>
        private void MakeTransPara_(Dictionary<String, ArrayList> TransPara, String data)
        {
            // Malformed XML throws from LoadXml. Each child of the root is read as an i/v pair and
            // v is appended to the list under key i, so repeated keys collect values in document
            // order; for example, two items with i="a" give TransPara["a"] = [v1, v2].
            XmlDocument xmldoc = new XmlDocument();
            xmldoc.LoadXml(data);

            XmlElement rootNode = xmldoc.DocumentElement;
            // The return after the innermost pass ends the method, so every child is read exactly
            // once. With no children nothing is added. Children are cast to XmlElement, so a
            // comment or text node under the root throws.
            foreach (System.Xml.XmlElement n in rootNode.ChildNodes)
            {
                foreach (System.Xml.XmlElement ch in rootNode.ChildNodes)
                {
                    foreach (System.Xml.XmlElement node in rootNode.ChildNodes)
                    {
                        string key = node.GetAttribute("i");
                        // Missing attributes read as empty strings.
                        string vlu = node.GetAttribute("v");
                        ArrayList lst;

                        if (TransPara.ContainsKey(key))
                        {
                            lst = TransPara[key];
                        }
                        else
                        {
                            lst = new ArrayList();
                            TransPara.Add(key, lst);
                        }
                        lst.Add(vlu);
                    }
                    return;
                }
            }
        }

        /// <summary>
        /// 新建ES模型
        /// </summary>
        /// <param name="rtId">模型Id</param>
        /// <param name="userId">用户Id</param>
        /// <param name="initData">初始化模型赋值(例: &lt;para&gt;&lt;item i="[1]$ExcPara" v="ExcParaValue"&gt;&lt;/para&gt;)</param>
        /// <param name="appId">AppId</param>
        /// <param name="validNotNull">必填字段检查标识, true时检查各字段是否存在无值</param>
        /// <param name="wiMsgToServer">[返回值] 待发啊送消息</param>
        /// <param name="saveTempWi">如果模型有工作流是否保存临时记录</param>
        /// <param name="isLink">赋值参数</param>
        /// <returns></returns>
        public bool NewCase(string db, string rtId, int userId, ref string wiMsgToServer, string initData = "", int appId = 0, bool validNotNull = false, bool saveTempWi = false, bool isLink = false, int wftId = 0)
        {
            Dictionary<string, ArrayList> initDataDic = null;
            // A null or empty initData passes a null dictionary on, so the overload below creates
            // the case without assigned values.
            if (!string.IsNullOrEmpty(initData))
            {
                initDataDic = new Dictionary<string, ArrayList>();
                MakeTransPara_(initDataDic, initData);
               
            }

            return NewCase(db, rtId, userId, ref wiMsgToServer, initDataDic, appId, validNotNull, saveTempWi, isLink, wftId);

        }

        /// <summary>
        /// 新建ES模型
        /// </summary>
        /// <param name="rtId">模型Id</param>
        /// <param name="userId">用户Id</param>
        /// <param name="transPara">赋值参数</param>
        /// <param name="appId">AppId</param>
        /// <param name="validNotNull">必填字段检查标识, true时检查各字段是否存在无值</param>
        /// <param name="wiMsgToServer">[返回值] 待发啊送消息</param>
        /// <param name="saveTempWi">如果模型有工作流是否保存临时记录</param>
        /// <param name="isLink">赋值参数</param>
        /// <returns></returns>
        public bool NewCase(string db, string rtId, int userId, ref string wiMsgToServer, Dictionary<string, ArrayList> transPara = null, int appId = 0, bool validNotNull = false, bool saveTempWi = false, bool isLink = false, int wftId = 0)
        {
            // Steps run in a fixed order: create the case, copy the sheet into local data,
            // optionally check required fields, apply pre-save rules and copy again, save, then
            // check the book in. The first failure stops the sequence and records its error.
            ResetErr_();
            string error = "Error in ESWebBook.NewCase:{0}-{1}-{2}-{3},{4}";
            try
            {
                // appId is applied only when the database changes, so a later call with the same
                // db but another appId keeps the earlier one. The local accessor is rebuilt for
                // the new database.
                if (st.db != db)
                {
                    st.db = db;
                    st.loginInfo.appId = appId;
                    localDba = localDB.NewDB(st);
                }
                // userId is written on every call and stays on the shared state after this method
                // returns.
                st.loginInfo.userId = userId;

                wiMsgToServer = "";
                // When requested, saveTempWi is replaced by whether the model actually has a
                // workflow, so CaseSave receives true only for models that have one.
                if (saveTempWi)
                {
                    cTmpRepo tr = new cTmpRepo();
                    tr.Connect(st, "", "");
                    saveTempWi = tr.hasWorkflow(rtId, true);
                }

                var wb = new WebBookRepo(st);

                if (!wb.CaseNew(rtId, "", transPara, isLink, userId, wftId: wftId))
                {

                    // The message carries the step name, db, model id, model name and the
                    // repository's description.
                    pushErr_(wb.ErrNumber, string.Format(error, "CaseNew", db, rtId, wb.thisBook.RtName, wb.ErrDescription));
                    return false;
                }
                
                XlRng rng = null;
                // The range passed is null, so the sheet content is copied into local data before
                // validation and save.
                if (!wb.moBaseBook.xl_2_localDb(rng))
                {
                    pushErr_(-1, wb.moBaseBook.ErrDescription);
                    return false;
                }
                if (validNotNull)
                {
                    ArrayList arr = new ArrayList();
                    int iRecordNum = -1;
                    bool hasValue = false;
                    // hasValue reports whether the required-field check passed; iRecordNum and arr
                    // are filled by ValidNotNull but not read here.
                    wb.ValidNotNull(ref hasValue, ref iRecordNum, ref arr);
                    if(!hasValue)
                    {
                        pushErr_(-1, "valid not null fail");
                        return false;
                    }
                }
                // Pre-save rules can change values, so the sheet is copied into local data again
                // after they run; the auto-id rules are applied before the listed presave rules.
                if (wb.thisBook.RulesPreSave != null && wb.thisBook.RulesPreSave.Count > 0)
                {
                    wb.ApplyRulesOnAutoIdsBeforeSave();
                    wb.ApplyRules("presave", wb.thisBook.RulesPreSave.Select(t => t.Id).ToList(), null);
                    if (!wb.moBaseBook.xl_2_localDb(null))
                    {
                        pushErr_(-1, wb.moBaseBook.ErrDescription);
                        return false;
                    }
                }


                string rcIdsAdd = "", wiMsg = "";
                // rcIdsAdd is passed for both id lists and is not read afterwards; wiMsg supplies
                // the text for a failure.
                if (!wb.CaseSave(saveTempWi, "", ref rcIdsAdd, ref rcIdsAdd, 0, ref wiMsg, userId))
                {
                    pushErr_(wb.ErrNumber, string.Format(error, "CaseSave", db, rtId, wb.thisBook.RtName, wiMsg));
                    return false;
                }
                // The check-in uses the shared state without passing localDba, unlike ReSave.
                WebBookRepo.CheckInBook(st,wb.thisBook,true);
                return true;

            }
            catch (Exception e)
            {
                // Any exception, including one from a missing connection state, becomes error -124
                // with the exception message.
                pushErr_(-124, e.Message);
                return false;
            }
        }

        /// <summary>
        /// 保存模型记录
        /// </summary>
        /// <param name="rcIds">记录Id, 使用 英文逗号 分隔多个Id; 例: rd_1,rd_2,rd_3</param>
        /// <param name="userId">用户Id</param>
        /// <param name="appId">AppId</param>
        /// <returns></returns>
        public bool ReSave(string db, string rcIds, int userId, int appId = 0)
        {
            // A null or empty id list counts as nothing to do: it succeeds without touching the
            // connection state or the error fields.
            if (string.IsNullOrEmpty(rcIds))  
            {
                return true;
            }
            string error = "Error in ESWebBook.ReSave:{0}-{1}-{2}-{3},{4}";
            try
            {
                if (st.db != db)
                {
                    st.db = db;
                    st.loginInfo.appId = appId;
                    localDba = localDB.NewDB(st);
                }
                st.loginInfo.userId = userId;

                // Ids are split on commas only, so "rd_1,rd_2" gives two ids; spaces around an id
                // stay part of it.
                string[] ids = rcIds.Split(',');

                // bool64 is true in a 32-bit process. For example, 1500 ids in a 32-bit process
                // named ES_Server_Sec go to a child process, while 1000 ids, a 64-bit process or
                // any other name are saved here. The generated child is named ES_Server_Sec_N, so
                // inside it this test is false and it saves in-process.
                bool bool64 = !Environment.Is64BitProcess;
                int resaveCount = 1000;

                if (ids.Length > resaveCount  && bool64 && Process.GetCurrentProcess().ProcessName == "ES_Server_Sec")
                {
                   return  ResaveInProcess(db, rcIds, userId, appId);
                }

                var repo = new cRepCaseRepo();
                repo.Connect(st, "", "");
                // Records are handled one at a time and processing stops at the first failure;
                // records saved before it stay saved.
                foreach (string rcId in ids)
                {
                    var rec = repo.GetOne(rcId);
                    if (rec == null)
                    {
                        pushErr_(repo.ErrNumber, string.Format(error, "ReSave", db, rcId, "", repo.ErrDescription));
                        return false;
                    }
                    // Locked records are skipped without recording any error.
                    if (!rec.Locked)
                    {
                        var wb = new WebBookRepo(st);
                        if (!wb.CaseOpen(rcId))
                        {
                            pushErr_(wb.ErrNumber, string.Format(error, "ReSave", db, rcId, wb.thisBook!=null?wb.thisBook.RtName:"", wb.ErrDescription));
                            return false;
                        }

                        string rcIdsAdd = "", rcIdsModify = "", wiMsg = "";

                        // The opened sheet is copied into local data before rules and save, as in
                        // NewCase.
                        if (!wb.moBaseBook.xl_2_localDb(null))
                        {
                            pushErr_(wb.ErrNumber, string.Format(error, "ReSave", db, rcId, wb.thisBook.RtName, wb.moBaseBook.ErrDescription));
                            return false;
                        }
                        if (wb.thisBook.RulesPreSave != null && wb.thisBook.RulesPreSave.Count > 0)
                        {
                            wb.ApplyRulesOnAutoIdsBeforeSave();
                            wb.ApplyRules("presave", wb.thisBook.RulesPreSave.Select(t => t.Id).ToList(), null);
                            if (!wb.moBaseBook.xl_2_localDb(null))
                            {
                                pushErr_(wb.ErrNumber, string.Format(error, "ReSave", db, rcId, wb.thisBook.RtName, wb.moBaseBook.ErrDescription));
                                return false;
                            }
                        }
                        // The save runs with saveTempWi false; the id outputs are discarded, and
                        // wiMsg is used only for the error text.
                        if (!wb.CaseSave(false, "", ref rcIdsAdd, ref rcIdsModify, 0, ref wiMsg, userId))
                        {
                            pushErr_(wb.ErrNumber, string.Format(error, "ReSave", db, rcId, wb.thisBook.RtName, wiMsg));
                            return false;
                        }
                        // Unlike NewCase, the check-in passes this instance's localDba.
                        WebBookRepo.CheckInBook(st, wb.thisBook, true, localDba:localDba);
                    }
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
        /// 初始化模型的数据
        /// </summary>
        /// <param name="userId">用户Id</param>
        /// <param name="rtId">模型Id</param>
        /// <param name="xmlData">赋值的Xml
        /// <para/>
        /// <para />  &lt;para &gt;
        /// <para />    &lt;datas rttId="1236472" tmpTable="TmpInitData1782247442" masterTableId="1236412" ds="1" mt="TmpTransA34E1"&gt;
        /// <para />        &lt;t id="1236412" name="ExcPara"&gt;
        /// <para />            &lt;m pk="174319" fk="285868"/&gt;
        /// <para />        &lt;/t&gt;
        /// <para />        &lt;t id="1236417" name="ExcModInputLib"&gt;
        /// <para />            &lt;m pk="174319" fk="285919"/&gt;
        /// <para />        &lt;/t&gt;
        /// <para />    &lt;/datas>
        /// <para />    &lt;datas &gt;
        /// <para />        &lt;t rttId="1236472"&gt;
        /// <para />            &lt;r id="0"&gt;    
        /// <para />                &lt;i id="q1317830" v="企业咨询办理"/&gt;
        /// <para />            &lt;/r&gt; 
        /// <para />        &lt;/t&gt; 
        /// <para />        &lt;t rttId="1236473"&gt;
        /// <para />            &lt;r id="0"&gt;    
        /// <para />                &lt;i id="q1317840" v="老版本迁移-企业咨询办理"/&gt;
        /// <para />            &lt;/r&gt; 
        /// <para />        &lt;/t&gt; 
        /// <para />    &lt;/datas &gt;
        /// <para />    &lt;para &gt;
        /// <para />        &lt;t id="TmpTransA34E1"&gt;
        /// <para />            &lt;f name="Id1708768547" pk="1" id="q1317830"/&gt;
        /// <para />            &lt;f name="Id1708828531" pk="0" id="q1317840"/&gt;
        /// <para />            &lt;f name="AutoId1708831023_114" id="q1317835"/&gt;
        /// <para />        &lt;/t&gt;
        /// <para />        &lt;t id="ExcPara" name="ExcPara"&gt;
        /// <para />            &lt;f name="Paranum1708880296" n="1" p="0" pos="21" f="4001" col="" tbl="定位条件" fd=""/&gt;
        /// <para />            &lt;m pk="wrdlid" fk="by1708880306"/&gt;
        /// <para />        &lt;/t&gt;
        /// <para />        &lt;t id="ExcModInputLib" name="ExcModInputLib"&gt;
        /// <para />            &lt;f name="Textpub1709171135" n="1.1" p="0" pos="21" f="4001" col="" tbl="来文信息" fd=""/&gt;
        /// <para />            &lt;m pk="wrdlid" fk="by1709171163"/&gt;
        /// <para />        &lt;/t&gt;
        /// <para />        &lt;t id="ExcPara" rcid="rc_1121"&gt;
        /// <para />            &lt;f pk="0" id="fo_1236471"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1236472"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1236473"/&gt;
        /// <para />            &lt;f pk="1" id="fo_1236474"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1236475"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1236476"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1236477"/&gt;
        /// <para />        &lt;/t&gt;
        /// <para />        &lt;t id="ExcModInputLib" rcid="rc_1126"&gt;
        /// <para />            &lt;f pk="0" id="fo_1257228"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1265392"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1265665"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1265672"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1265394"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1265856"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1265861"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1265865"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1281036"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1282068"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1282069"/&gt;
        /// <para />            &lt;f pk="0" id="fo_1357037"/&gt;
        /// <para />        &lt;/t&gt;
        /// <para />    &lt;/para&gt;
        /// <para />&lt;/para&gt;
        /// </param>
        /// <param name="appId">AppId</param>
        /// <param name="needResave">来文登记台账数据时, 其他地方有使用该模型时需要设置为 true, 第二个模型,第三个模型, 依次增加</param>
        /// <returns></returns>
        public bool InitData(string db, int userId, string rtId, string xmlData, int appId = 0, bool needResave = false)
        {
           
            try
            {
                string error = "Error in ESWebBook.InitData:{0}-{1}-{2},{3}";
                if (st.db != db)
                {
                    st.db = db;
                    st.loginInfo.appId = appId;
                    localDba = localDB.NewDB(st);
                }
                st.loginInfo.userId = userId;
                // cESM is connected with the local database key taken from st, and supplies the
                // model's runtime tables (rtts) used for every table and field lookup below.
                var esm = new cESM();
                esm.Connect(st, "", Util.localDbKey(st));
                ESRtTables rtts = new ESRtTables();
                cUserTmpAcl tacl = new cUserTmpAcl();
                if (!esm.GetBenchTmpTable(ref rtts, ref tacl, rtId, st.loginInfo.userId, new ESCore3.CESType_UserOption()))
                {
                    pushErr_(esm.ErrNumber, string.Format(error, "InitData", db, rtId, esm.ErrDescription));
                    return false;
                }

                XmlDocument xmldoc = new XmlDocument();
                xmldoc.LoadXml(xmlData);

                XmlElement rootNode = xmldoc.DocumentElement;
                // Only the first direct child named para is used; its ds and mt attributes and its
                // t children drive the rest. A missing para element throws and is reported as
                // -124.
                XmlElement para = (XmlElement)rootNode.SelectSingleNode("para");
                int ds = para.getNodeAttr("ds", 0);
                // When ds is 1, the rows under datas are bulk-copied into the model tables before
                // the model initialisation runs; any other value goes straight to counting the mt
                // table.
                if (ds == 1)
                {
                    cESParams p1 = new cESParams();
                    InitDataModel init = GetInitData(rtts, rootNode);
                    foreach (int tblId in init.Tables.Keys)
                    {
                        // FirstOrDefault gives null for an id not in rtts, which throws at the
                        // first use of tbl.
                        ESRtTable tbl = rtts.Where(t => t.Id == tblId).FirstOrDefault();
                        DataTable tempData = init.Tables[tblId];

                        // Tables without rows are skipped, so no staging table is created for
                        // them.
                        if (tempData.Rows.Count != 0)
                        {
                            string tempTableName = "";
                            // On SQL Server the name gets a # prefix, which makes it a local
                            // temporary table there. Other databases get a plain table with a
                            // 6-digit random suffix, which the finally block drops.
                            if (esm.dba.DBMSType != DBMSTypes.DBMSType_mssql)
                            {
                                tempTableName = tbl.Name + Pubfunc.RandomNumber(6);
                            }
                            else
                            {
                                tempTableName = "#" + tbl.Name;
                            }
                            string sql = "";
                            // Only model fields whose alias, or name when there is no alias,
                            // appears as a column of the parsed data are copied. Their order fixes
                            // the column order of both the staging table and the insert list.
                            var flds = tbl.Fields.Where(f => init.Tables[tblId].Columns.Contains(string.IsNullOrEmpty(f.Alias)?f.Name:f.Alias));
                            BOTable tempTable = _tempTableDef(tempTableName, flds, ref sql, esm.dba.DBMSType);
                            tempTable.JoinTrans(esm.dba);
                            // select * depends on the staging table's columns being the chosen
                            // fields followed by ExcelServerRn, which is the order _tempTableDef
                            // builds.
                            string insertSql = "insert into {0}({1},ExcelServerRn) select * from {2} as temp";
                            insertSql = string.Format(insertSql, tbl.RefName, string.Join(",", flds.Select(f => f.Name)), tempTableName);
                            string where = "";
                            // With key fields, the insert skips rows whose key values already
                            // exist in the target; for example, key Id gives not exists (... where
                            // dt.Id = temp.Id).
                            var pks = flds.Where(f => f.IsPk).Select(f => "dt." + f.Name + " = temp." + f.Name);
                            if (pks.Count() > 0)
                            {
                                where = " not exists (select 1 from " + tbl.RefName + " as dt where " + string.Join(" and ", pks) + ")";
                            }
                            // Sub-table rows are inserted only if a main-table row matches on the
                            // declared pk/fk pairs and has a null excelserverrcid. init.Rels must
                            // hold an entry for every non-main table with data, or the lookup
                            // throws.
                            if (init.MainTblId != tblId)
                            {
                                ESRtTable main = rtts.Where(t => t.Id == init.MainTblId).FirstOrDefault();
                                string join = " and ";
                                List<InitDataRelModel> rels = init.Rels[tblId];
                                string on = string.Join(join, rels.Select(r => "temp." + SqlHelper.AddSquareBrackets(r.SubFld, esm.dba.DBMSType) + " = main." + SqlHelper.AddSquareBrackets(r.MainFld, esm.dba.DBMSType)));
                                on += " and main.excelserverrcid Is null";
                                where += (where.Length > 0 ? " and " : "") + " exists (select 1 from " + SqlHelper.AddSquareBrackets(main.Name, esm.dba.DBMSType) + " as main where " + on + ")";
                            }
                            if (where.Length > 0) insertSql += " where " + where;
                            int i = 0;
                            try
                            {
                                // Rows go in batches of up to 5000: i is the overall row index, j
                                // the slot inside tempTable, and ExcelServerRn the 1-based overall
                                // row number. For example, 12000 rows give batches that end at i =
                                // 5000, 10000 and 12000.
                                while (i <= tempData.Rows.Count - 1)
                                {
                                    for (int j = 0; j < 5000 && i < tempData.Rows.Count; i++, j++)
                                    {
                                        foreach (var f in flds)
                                        {
                                            object v = tempData.Rows[i][string.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias];
                                            IgnoreChar(f.IgnoreChar, ref v);
                                            tempTable.SetFldValue(f.Name, v, j);
                                        }
                                        tempTable.SetFldValue("ExcelServerRn", i + 1, j);
                                    }
                                    // The first batch creates the temp table and later ones empty
                                    // it; each fills it and copies it into the form table inside
                                    // one transaction.
                                    esm.dba.BeginTrans();
                                    // Only a batch that ends at i <= 5000, which can only be the
                                    // first, runs the create statement; each later batch ends at
                                    // 5001 or more and clears the table instead.
                                    string createOrClear = i <= 5000 ? sql : "delete from " + SqlHelper.AddSquareBrackets(tempTableName, esm.dba.DBMSType);
                                    esm.dba.ExecSql(ref createOrClear, p1);
                                    if (tempTable.RecordNum > 0 && !tempTable.Add2DB(-1, "", false, -1, false, true))
                                    {
                                        pushErr_(tempTable.ErrInfo.ErrNumber, string.Format(error, "InitData", db, rtId, tempTable.ErrInfo.ErrDescription));
                                        return false;
                                    }
                                    // The prepared insert copies the staged batch into the model
                                    // table inside the same transaction.
                                    esm.dba.ExecSql(ref insertSql, p1);
                                    try
                                    {
                                        esm.dba.CommitTrans();
                                    }
                                    catch (Exception ex)
                                    {
                                        // When the commit error text contains 8152, the batch just
                                        // written (rows i - RecordNum to i - 1) is scanned. For
                                        // each NText field with a set length L, the first value
                                        // longer than L adds one message, and the call fails with
                                        // the messages joined.
                                        if (ex.Message.IndexOf("8152") > -1)
                                        {
                                            List<string> mgs = new List<string>();
                                            foreach (var f in flds)
                                            {
                                                if (f.BaseType == CESEnum_BaseType.esBaseTypeNText && f.L > 0)
                                                {
                                                    for (int index = i - tempTable.RecordNum; index < i; index++)
                                                    {
                                                        string fn = string.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias;
                                                        string sv = tempData.Rows[index][fn].ToString();
                                                        if (sv.Length <= f.L)
                                                        {
                                                            continue;
                                                        }
                                                        mgs.Add(string.Format("字段 {0} 的限定长度是 {1}, 赋值内容 {2} 超长。", fn, f.L, sv));
                                                        break;
                                                    }
                                                }
                                            }
                                            
                                            pushErr_(-1, string.Format(error, "InitData", db, rtId, string.Join("",mgs)));
                                            return false;
                                        }
                                        else
                                        {
                                            // Other commit errors are rethrown and reach the outer
                                            // catch, which records them as -124.
                                            throw ex;
                                        }
                                    }

                                }
                            }
                            catch (Exception ex)
                            {
                                throw ex;
                            }
                            finally
                            {
                                // Runs after success or failure alike: on databases other than SQL
                                // Server it drops the staging table and commits.
                                if (esm.dba.DBMSType != DBMSTypes.DBMSType_mssql)
                                {
                                    DBHelper.DropTable(esm.dba, tempTableName);
                                    esm.dba.CommitTrans();
                                }
                            }
                        }
                    }
                }
                int mainCount = 0;
                string mainTableName = para.getNodeAttr("mt", "");
                // The mt value is concatenated into SQL, so it may only contain word characters,
                // '#' and '.'; for example, "#TmpTrans1" and "dbo.T1" pass, while "T1 where 1=1"
                // fails.
                if (!Regex.IsMatch(mainTableName, @"^[#\w.]+$"))
                {
                    pushErr_(-1, string.Format(error, "InitData", db, rtId, "invalid table name: " + mainTableName));
                    return false;
                }
                // Counts the rows of the mt table; an empty result leaves mainCount at 0.
                IESRecordset rs = esm.dba.ExecQuery("select count(1) from " + mainTableName);
                using (rs)
                {
                    if (!rs.eof)
                    {
                        mainCount = int.Parse(rs.fields(0).ToString());
                    }
                }
                // Nothing to initialise, so the call succeeds without InitMaxAutoId or any
                // re-save.
                if (mainCount == 0)
                {
                    return true;
                }
                int success = 0;
                string rcIdsAdd = "", rcIdsModify = "", wiMsg = "";

                // The counter grows by 1000 for each successful initData call, whatever number of
                // rows that call handled; for example, 2500 rows give three calls (0, 1000, 2000,
                // then 3000 ends the loop). The same para XML and ref strings are passed each
                // time.
                while (success < mainCount)
                {

                    if (esm.initData(para.OuterXml, rtts, ref wiMsg, ref rcIdsAdd, ref rcIdsModify, 1000, userId))
                    {
                        success += 1000;
                    }
                    else
                    {
                        pushErr_(esm.ErrNumber, string.Format(error, "InitData", db, rtId, esm.ErrDescription));
                        return false;
                    }

                }
                // Runs once after the loop; if it fails, the whole call fails although the data is
                // already written.
                if (!esm.InitMaxAutoId(rtId))
                {
                    pushErr_(esm.ErrNumber, string.Format(error, "InitData", db, rtId, esm.ErrDescription));
                    return false;
                }
                // Modified records are always re-saved, added records only when needResave is
                // true. ReSave writes this instance's error fields, so its failure text is what
                // errDesc reports.
                if (!string.IsNullOrEmpty(rcIdsModify))
                {
                    if (!ReSave(db, rcIdsModify, userId, appId))
                    {
                        return false;
                    }
                }
                if (!string.IsNullOrEmpty(rcIdsAdd))
                {
                    if (needResave)
                    {
                        if (!ReSave(db, rcIdsAdd, userId, appId))
                        {
                            return false;
                        }
                    }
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
        /// Builds the staging model from the XML: Rels from para's t/m elements, and one DataTable
        /// per datas/t element, keyed by runtime table id. Lookups through rtts are not
        /// null-checked, so an unknown table or field name throws.
        /// </summary>
        private InitDataModel GetInitData(ESRtTables rtts, XmlElement rootNode)
        {
            var result = new InitDataModel();

            var para = (XmlElement)rootNode.SelectSingleNode("para");
            // mt names the main table; its id lets InitData tell the main table apart from sub
            // tables.
            var mt =  rtts.Item(para.getNodeAttr("mt", ""));
            result.MainTblId = mt.Id;
            // Each t under para names a sub table; each child gives pk, a main-table field, and
            // fk, a sub-table field, stored as a MainFld/SubFld pair. A second t naming the same
            // table makes Dictionary.Add throw.
            foreach(XmlElement t  in para.ChildNodes)
            {
                var subTbl = rtts.Item(t.getNodeAttr("name", ""));
                var rels = new List<InitDataRelModel>();
                foreach(XmlElement r in t)
                {
                    string mainFld = mt.Fields.Item(r.getNodeAttr("pk", "")).Name;
                    string subFld = subTbl.Fields.Item(r.getNodeAttr("fk", "")).Name;

                    rels.Add(new InitDataRelModel() { MainFld = mainFld, SubFld = subFld });
                }
                result.Rels.Add(subTbl.Id, rels);
            }
            {
                // Only the first datas element is read.
                var datas = (XmlElement)rootNode.SelectSingleNode("datas");
                foreach (XmlElement t in datas.ChildNodes)
                {
                    int tblId = t.getNodeAttr("rttId", 0);
                    var tblObj = rtts.ItemById(tblId);
                    var tbl = new DataTable();
                    tbl.TableName = tblObj.Name;
   
                    foreach (XmlElement r in t.ChildNodes)
                    {
                        // Columns come from the first r element only; later rows may set only
                        // those columns, because assigning an unknown column name throws.
                        if(tbl.Columns.Count == 0)
                        {
                            foreach(XmlElement f in r.ChildNodes)
                            {
                                // The first character of the id is dropped before parsing, so
                                // "q1317830" becomes 1317830; an id without a numeric remainder
                                // throws FormatException.
                                int fldId = int.Parse(f.getNodeAttr("id", "").Substring(1));
                                var colFld = tblObj.Fields.ItemById(fldId);
                                var colName = string.IsNullOrEmpty(colFld.Alias) ? colFld.Name : colFld.Alias;
                                tbl.Columns.Add(colName);
                            }
                        }
                        var row = tbl.NewRow();
                        foreach (XmlElement f in r.ChildNodes)
                        {
                            int fldId = int.Parse(f.getNodeAttr("id", "").Substring(1));
                            var rtf =tblObj.Fields.ItemById(fldId);
                            object v = f.getNodeAttr("v", "");
                            // A date field given as a plain number such as "45000.5" is read as an
                            // OLE Automation date and stored as the DateTime's string in the
                            // current culture; other text is kept as is.
                            if (rtf.BaseType == CESEnum_BaseType.esBaseTypeDate)
                            {
                                double d;
                                if(Regex.IsMatch(v.ToString(), @"^\d+(\.)?(\d+)?$") && double.TryParse(v.ToString(), out d))
                                {
                                    DateTime date = DateTime.FromOADate(d);
                                    v = date.ToString();
                                }
                            }else if(rtf.BaseType == CESEnum_BaseType.esBaseTypeNum)
                            {
                                // Empty numeric values become 0, so a number column never gets an
                                // empty string.
                                if(v == null || string.IsNullOrEmpty(v.ToString()))
                                {
                                    v = 0;
                                }
                            }
                            row[string.IsNullOrEmpty(rtf.Alias) ? rtf.Name : rtf.Alias] = v;
                            
                        }
                        tbl.Rows.Add(row);
                    }
                    result.Tables.Add(tblId, tbl);
                }
                return result;
            }
            
           


        }

        /// <summary>
        /// One join condition between a sub table and the main table: SubFld on the staged rows
        /// must equal MainFld on the main rows.
        /// </summary>
        public class InitDataRelModel
        {
            public string SubFld { get; set; }
            public string MainFld { get; set; }
        }
        /// <summary>
        /// Tables holds the parsed rows per runtime table id, Rels holds each sub table's join
        /// pairs keyed by its id, and MainTblId is the table named by mt.
        /// </summary>
        public class InitDataModel
        {
            public InitDataModel()
            {
                Tables = new Dictionary<int, DataTable>();
                Rels = new Dictionary<int, List<InitDataRelModel>>();
            }
            public Dictionary<int, DataTable> Tables { get; set; }
            
            public int MainTblId { get; set; }
            public Dictionary<int, List<InitDataRelModel>> Rels { get; set; }
        }

        /// <summary>
        /// Returns a BOTable that describes the staging table, and through createSql the matching
        /// create statement. Both list the given fields in order and then ExcelServerRn. For
        /// example, fields A (date) and B give BOTable types ESDate, ESString and ESInt, and the
        /// statement create table T (A &lt;InnerType&gt;,B &lt;InnerType&gt;,ExcelServerRn int),
        /// with the name wrapped by AddSquareBrackets.
        /// </summary>
        private BOTable _tempTableDef(string tabName,IEnumerable<ESRtField> flds,ref string createSql, DBMSTypes dBMSType)
        {
            StringBuilder sb = new StringBuilder();
            BOTable tempTable = new BOTable();
            tempTable.SetTableName(SqlHelper.AddSquareBrackets(tabName, dBMSType));
            foreach (ESRtField f in flds)
            {
                string name = f.Name;
                ESDataTypes type = ESDataTypes.ESString;
                // Dates map to ESDate, numbers to ESNumber and every other base type to ESString;
                // the SQL column type comes from InnerType instead.
                if (f.BaseType == CESEnum_BaseType.esBaseTypeDate)
                {
                    type = ESDataTypes.ESDate;
                }
                if (f.BaseType == CESEnum_BaseType.esBaseTypeNum)
                {
                    type = ESDataTypes.ESNumber;
                }
                tempTable.AddField(name, dataType: type, 
                    isPk: f.IsPk);
                sb.Append(name).Append(" ").Append(f.InnerType).Append(",");

            }
            tempTable.AddField("ExcelServerRn", dataType: ESDataTypes.ESInt);
            sb.Append("ExcelServerRn int");
            createSql = string.Format("create table {0} ({1})", SqlHelper.AddSquareBrackets(tabName, dBMSType), sb.ToString());
            return tempTable;
        }

        /// <summary>
        /// Removes the entries of a comma-separated list from v: CHAR(10) in any case removes line
        /// feeds, CHAR(32) removes spaces, and any other entry is removed as literal text. For
        /// example, "char(10),-" turns "a-b\nc" into "abc". A comma cannot be listed because it is
        /// the separator.
        /// </summary>
        private void IgnoreChar(string ignoreChar, ref object v)
        {
            if (string.IsNullOrEmpty(ignoreChar))
            {
                return;
            }
            // A null or empty v is left untouched; otherwise v leaves this method as a string,
            // even if it held a number or date.
            if(v == null)
            {
                return;
            }
            if (string.IsNullOrEmpty(v.ToString()))
            {
                return;
            }
            string[] spear = ignoreChar.Split(',');
            foreach (string s in spear)
            {
                if (s.ToUpper() == "CHAR(10)")
                {
                    v = v.ToString().Replace("\n", "");
                }else if (s.ToUpper() == "CHAR(32)")
                {
                    v = v.ToString().Replace(" ", "");
                }
                else
                {
                    v = v.ToString().Replace(s, "");
                }
            }
        }



        public bool conn(string server, int port)
        {
            try
            {
                // Builds a new connection state from server and port alone; localDba is not
                // created here.
                st = DBHelper.GetConnBeforeLogin(server, port, "");
                // Both conn overloads set appNo to 3 and workDir to a Temp folder under the
                // application base directory.
                st.loginInfo.appNo = 3;
                st.loginInfo.workDir = System.AppDomain.CurrentDomain.BaseDirectory + "Temp";
            }
            catch (COMException e)
            {

                // COM failures keep their HRESULT as the error number, and the message is prefixed
                // with the failing type and method.
                pushErr_(e.ErrorCode, e.TargetSite.DeclaringType.FullName + "." + e.TargetSite.Name + ": " + e.Message);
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
        /// Adopts the given state and sets the same appNo and workDir as the server/port overload;
        /// it always returns true and does not create localDba.
        /// </summary>
        public bool conn(CESTypeConnState conn)
        {
            st = conn;
            st.loginInfo.appNo = 3;
            st.loginInfo.workDir = System.AppDomain.CurrentDomain.BaseDirectory + "Temp";

            return true;
        }
        /// <summary>
        /// 多线程来文里时, 可以考虑用这个方法测试来文记录
        /// </summary>
        /// <param name="db"></param>
        /// <param name="rcIds"></param>
        /// <param name="userId"></param>
        /// <param name="appId"></param>
        public static void ResaveProcess(string db, string rcIds, int userId, int appId = 0)
        {
            // Entry point for the generated executable: the parent writes server and then port as
            // two lines on standard input, and they are read here in that order. The connect
            // result is not checked, and any ReSave error text goes to standard error, which the
            // parent treats as failure.
            string server = System.Console.ReadLine();
            int port = int.Parse(System.Console.ReadLine());
            ESWebBook ew = new ESWebBook();
            ew.conn(server, port);
            if (!ew.ReSave(db, rcIds, userId, appId))
            {
                System.Console.Error.WriteLine(ew.errDesc());
            }
        }

        private bool ResaveInProcess(string db, string rcIds, int userId, int appId = 0)
        {
            string fileName;
            Process p;
            string err = "";

            // The executable carries db, ids, userId and appId as constants; only server and port
            // are sent over standard input.
            fileName = CreateTaskFile(db, rcIds, userId, appId);

            p = Process.Start(new ProcessStartInfo()
            {
                WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
                FileName = AppDomain.CurrentDomain.BaseDirectory + fileName,
                CreateNoWindow = true,
                UseShellExecute = false,
                RedirectStandardError = true,
                RedirectStandardInput=true

            });
            p.EnableRaisingEvents = true;
            // Standard error is collected asynchronously; any non-empty output makes the call fail
            // with the joined text.
            p.ErrorDataReceived += (sender, e) =>
            {
                if (e.Data != null)
                {
                    err += e.Data;
                }
            };
            p.BeginErrorReadLine();
            p.StandardInput.WriteLine(st.server);
            p.StandardInput.WriteLine(st.port);
            // Blocks until the child exits, with no timeout, then deletes the executable. The exit
            // code is not inspected: success depends only on standard error being empty.
            p.WaitForExit();
            File.Delete(AppDomain.CurrentDomain.BaseDirectory + fileName);
            if (!String.IsNullOrEmpty(err))
            {
                pushErr_(-1, err);
                return false;
            }
            return true;
        }

        private string CreateTaskFile(string db, string rcIds, int userId, int appId = 0)
        {
            // Picks the first unused name ES_Server_Sec_N.exe in the base directory; for example,
            // with _1 and _2 present it returns ES_Server_Sec_3.exe.
            int indexNum = 1;
            string fileName = string.Format("ES_Server_Sec_{0}.exe", indexNum);

            //判断文件是否存在
            while (File.Exists(AppDomain.CurrentDomain.BaseDirectory + fileName))
            {
                indexNum += 1;
                 fileName = string.Format("ES_Server_Sec_{0}.exe", indexNum);
            }

            // Emits a dynamic assembly whose static main pushes db, rcIds, userId and appId as
            // constants, calls ResaveProcess with them and returns 0.
            AssemblyName an = new AssemblyName("Resave");
            AssemblyBuilder ab =
                AppDomain.CurrentDomain.DefineDynamicAssembly(an,
                AssemblyBuilderAccess.RunAndSave, AppDomain.CurrentDomain.BaseDirectory);
            ModuleBuilder mb = ab.DefineDynamicModule("Resave", fileName);

            TypeBuilder tb = mb.DefineType("Resave", TypeAttributes.Public);
            MethodBuilder meb = tb.DefineMethod("main",
       MethodAttributes.FamANDAssem | MethodAttributes.Family | MethodAttributes.Static,
       typeof(int), null);
            ILGenerator il = meb.GetILGenerator();
            il.Emit(OpCodes.Ldstr, db);
            il.Emit(OpCodes.Ldstr, rcIds);
            il.Emit(OpCodes.Ldc_I4, userId);
            il.Emit(OpCodes.Ldc_I4, appId);
            // The four pushed values match ResaveProcess's four parameters in order, including the
            // optional appId, which emitted IL must supply explicitly.
            il.Emit(OpCodes.Call, typeof(ESWebBook).GetMethod("ResaveProcess"));

            il.Emit(OpCodes.Ldc_I4_0);
            il.Emit(OpCodes.Ret);
            System.Type t = tb.CreateType();
            // main becomes the entry point, and the image is saved as IL-only, 32-bit and x86 into
            // the base directory, so the child runs as a 32-bit process.
            ab.SetEntryPoint(t.GetMethod("main"));
            ab.Save(fileName, PortableExecutableKinds.ILOnly | PortableExecutableKinds.Required32Bit, ImageFileMachine.I386);

            return fileName;
        }
    }
}
