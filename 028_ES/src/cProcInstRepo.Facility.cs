/*
 * Copies the filled data for an RcId between each table's "_wi" copy and its main table (RefName),
 * clears configured fields, walks work-item links backwards when a task is sent back, and moves a
 * process forward by completing a work item and creating the next ones. GetTaskRtTables looks up
 * and caches the table set for each rtId until ClearRtTablesCache empties the cache.
 * FillDataTablesFromWi picks a source WiId and calls FillTableFromWi for each table.
 * SubmitWorkItem completes an item, asks GetNextTasks which linked tasks qualify, and creates work
 * items for them. RevertWis relies on GetPrevFillWiId and ResetJointWiStates to set items back to
 * waiting. Most SQL statements have an MSJet form and a form for other databases, so a change to
 * one form must be made in the other as well.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using CLDBCommon;
using ClESRule;
using System.Xml.Serialization;
using System.Web;
/// <summary>
/// 执行流程的实例的类
/// </summary>
public partial class cProcInstRepo : BOSet1
{
    #region facility

    /// <summary>
    /// Refreshes every table of the work item's rtId from its "_wi" copy. The source WiId depends
    /// on BackData. When BackData is false, dataWiId stays "", and FillTableFromWi then uses the
    /// last done WiId of the RcId. When BackData is true, the source is the latest completed fill
    /// item of the RcId that finished before this item; if no such item exists, it is the latest
    /// completed fill item overall.
    /// </summary>
    private void FillDataTablesFromWi(cWorkItem workItem)
    {
        ESRtTables rtTables = GetTaskRtTables(workItem.RtId);
        cWorkflowRepo wfRepo = new cWorkflowRepo();
        wfRepo.Connect(m_oDba);
        // The clear field ids of the task, as a comma list. FillTableFromWi copies these fields as
        // null, and TouchLstFillDate receives the same list.
        string clearFieldIds = wfRepo.GetClearFldIds(workItem.TId);
        string dataWiId = "";
        {
            cRepCaseRepo rcRepo;
            if (workItem.BackData)
            {
                //	获取小于等于当前任务的返回时间的填报事件		
                BOTable wiTable = SubTable("ES_WorkItem");
                // Clears leftover values and filters on the shared sub-table before new filters
                // are set.
                wiTable.ClearValuesAndFilter();
                wiTable.SetFilter("RcId", workItem.RcId, "=", null, false);
                // Restricts the query to the normal, parallel and trans work-item types. The list
                // is comma-separated and ends with a trailing comma.
                wiTable.SetFilterIn("WiType", ((int)CESEnum_wiType.NormalWi).ToString() + "," + ((int)CESEnum_wiType.ParallelWi).ToString() + "," + ((int)CESEnum_wiType.TransWi).ToString() + ",", false, ',');
                wiTable.SetFilter("State", (int)CESEnum_wiState.wiState_Com, ">=", null, false);
                // Sorting by ComDate descending and reading row 0 gives the most recently
                // completed matching item.
                if (!wiTable.GetList(false, "WiId", "ComDate desc", false, 1, false))
                    ThrowError(wiTable.ErrInfo);
                // If the RcId has no completed fill item, the method returns without touching any
                // table and without updating the fill date.
                if (wiTable.RecordNum == 0)
                    return;
                dataWiId = wiTable.GetFldText("WiId", 0);
                //	获取小于当前任务的完成时间的填报事件
                wiTable.SetFilter("ComDate", workItem.ComDate, "<", null, false);
                if (!wiTable.GetList(false, "WiId", "ComDate desc", false, 1, false))
                    ThrowError(wiTable.ErrInfo);
                // If nothing finished earlier, dataWiId keeps the latest item found by the first
                // query.
                if (wiTable.RecordNum > 0)
                    dataWiId = wiTable.GetFldText("WiId", 0);
            }
            //	填报数据库
            foreach (ESRtTable rtTable in rtTables)
                FillTableFromWi(rtTable, workItem.RcId, dataWiId, clearFieldIds);
            // TouchLstFillDate runs only after every table has been filled, and uses the
            // transaction of m_oDba.
            rcRepo = new cRepCaseRepo();
            rcRepo.JoinTrans(m_oDba);
            rcRepo.TouchLstFillDate(workItem.RcId, clearFieldIds);
        }
    }
    /// <summary>
    /// For each table of the work item's rtId, sets ExcelServerWiId on the RcId's rows in the main
    /// table to the WiId that the view ES_v_LastDoneWiIdOfRc gives for that RcId.
    /// </summary>
    private void SetLastDoneWiIds(cWorkItem workItem)
    {
        ESRtTables rtTables = GetTaskRtTables(workItem.RtId);
        string costr = "";
        foreach (var item in rtTables)
        {
            // The MSJet form names the alias after "update" and joins the table in the FROM
            // clause. The other form puts the table and its alias in the UPDATE clause and lists
            // only the view in FROM. The template is reassigned on each pass because string.Format
            // replaces its placeholders.
            costr = " update t set ExcelServerWiId=v.WiId from {0} t,ES_v_LastDoneWiIdOfRc v where t.ExcelServerRcId='{1}' and t.ExcelServerRCID=v.RcId ";
            if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.MSJet)
                costr = " update {0} t set ExcelServerWiId=v.WiId from ES_v_LastDoneWiIdOfRc v where t.ExcelServerRcId='{1}' and t.ExcelServerRCID=v.RcId ";
            costr = string.Format(costr,
                item.RefName,//0
                (workItem.RcId ?? "").Replace("'", "''")//1  
                );
            m_oDba.ExecSql(ref costr);
        }
    }

    /// <summary>
    /// 获取一个任务涉及的所有表
    /// </summary>
    /// <param name="rtId"></param>
    /// <returns></returns>
    private ESRtTables GetTaskRtTables(string rtId)
    {
        // Cache lookup: an entry is reused only when it is non-null and holds at least one table.
        // Any other entry leads to a reload from ESRtTableRepo.
        ESRtTables result = null;
        if (rtTablesCache.ContainsKey(rtId))
        {
            result = rtTablesCache[rtId];
            if (result != null && result.Count > 0)
                return result;
        }
        ESRtTableRepo s1bo = new ESRtTableRepo();
        s1bo.Connect(m_oDba);
        result = s1bo.GetAll(rtId, true, true, false);
        // A null result or an empty table set goes to ThrowError, and only a result that gets past
        // both checks is added to the cache.
        if (result == null)
            ThrowError(s1bo.ErrInfo);
        if (result.Count == 0)
            ThrowError("Error in cProcInst._GetRtts: no tables defined on " + rtId);
        rtTablesCache.Add(rtId, result);
        return result;
    }

    /// <summary>
    /// Empties the cache, so the next GetTaskRtTables call for each rtId reads the table
    /// definitions again.
    /// </summary>
    internal void ClearRtTablesCache()
    {
        rtTablesCache.Clear();
    }

    /// <summary>
    /// 删除指定rtt的指定wi的所有数据，通常用于执行编辑事件之前
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="wiId"></param>
    private void DeleteWiData(string rtId, string wiId)
    {
        // An empty or null rtId deletes nothing.
        if (string.IsNullOrEmpty(rtId))
            return;
        ESRtTables rtTables = GetTaskRtTables(rtId);
        // One BOTable is reused for every table, and SetTableName retargets it on each pass. The
        // delete runs in the transaction of m_oDba.
        BOTable s11bo = new BOTable();
        s11bo.JoinTrans(m_oDba);
        foreach (ESRtTable rtTable in rtTables)
        {
            // Deletes from the "_wi" copy of each table, not the main table, and only the rows
            // tagged with the given WiId.
            s11bo.SetTableName(rtTable.Name + "_wi", "", "", "", "");
            s11bo.AddField("ExcelServerRcId");
            s11bo.AddField("ExcelServerWiId");
            s11bo.SetFilter("ExcelServerWiId", wiId, "=");
            if (!s11bo.Delete(true))
                ThrowError(s11bo.ErrInfo);
        }
    }

    /// <summary>
    /// 删除与指定rt和rc关联的已读取到小库的数据
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="rcId"></param>
    /// <param name="wiId"></param>
    private void DeleteCaseData(string rtId, string rcId = "", string wiId = "")
    {
        // An empty or null rtId deletes nothing.
        if (string.IsNullOrEmpty(rtId))
            return;
        ESRtTables rtTables = GetTaskRtTables(rtId);
        BOTable s11bo = new BOTable();
        s11bo.JoinTrans(m_oDba);
        foreach (ESRtTable rtTable in rtTables)
        {
            // Unlike DeleteWiData, this deletes from the main table (RefName).
            s11bo.SetTableName(rtTable.RefName, "", "", "", "");
            s11bo.AddField("ExcelServerRcId");
            s11bo.AddField("ExcelServerWiId");
            // rcId takes priority over wiId. Only the empty string counts as "not given", so a
            // null rcId still takes this branch. When both are "", the tables are left untouched.
            if (rcId != "")
            {
                s11bo.SetFilter("ExcelServerRcId", rcId, "=");
                if (!s11bo.Delete(true))
                    ThrowError(s11bo.ErrInfo);
            }
            else if (wiId != "")
            {
                s11bo.SetFilter("ExcelServerWiId", wiId, "=");
                if (!s11bo.Delete(true))
                    ThrowError(s11bo.ErrInfo);
            }
        }
    }
    /// <summary>
    /// 将指定rt的所有表的指定列更新为null
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="taskId"></param>
    /// <param name="wiId"></param>
    private void ClearTaskFields(string rtId, int taskId, string wiId)
    {
        // Sets the task's clear fields to null in each "_wi" table, on the rows of the given WiId.
        // The field list comes from GetClearFldIds(taskId). When that list is empty, nothing runs.
        ESRtTables rtTables = GetTaskRtTables(rtId);
        cWorkflowRepo wfRepo = new cWorkflowRepo();
        wfRepo.Connect(m_oDba);
        string clearFieldIds = wfRepo.GetClearFldIds(taskId);
        if (string.IsNullOrEmpty(clearFieldIds))
            return;
        string setList, sql;
        CLDBCommon.cESParams sqlParams = new cESParams();
        foreach (var item in rtTables)
        {
            //组织set语句
            //成功的结果类似于set col1=null,col2=1
            setList = "";
            // Example: for fields with Id 3, 5 and 8 and clearFieldIds "5,8", setList becomes
            // "<RealName of 5>=null,<RealName of 8>=null". Virtual fields are skipped even when
            // they are listed.
            foreach (var it in item.Fields)
            {
                if (it.IsVirtual)//不更新虚拟字段
                    continue;
                if (Pubfunc.f_itemExists(it.Id.ToString(), clearFieldIds, ","))
                    Pubfunc.f_appItemToList(string.Format("{0}=null", it.RealName), ref setList, ",");
            }
            // A table with no matching real fields is skipped, so no UPDATE with an empty SET list
            // is produced.
            if (string.IsNullOrEmpty(setList))
                continue;
            //更新数据
            sql = "update {0} set {1} where ExcelServerWiId='{2}'";
            sql = string.Format(sql,
                SqlHelper.AddSquareBrackets(item.Name + "_wi", m_oDba.DBMSType),//0
                setList,//1
                (wiId ?? "").Replace("'", "''")//2
                );
            // sqlParams stays empty, because every value is formatted into the text with its
            // quotes doubled.
            m_oDba.ExecSql(ref sql, sqlParams);
        }
    }
    /// <summary>
    /// 填充lastRc的一些字段
    /// </summary>
    /// <param name="rcId"></param>
    /// <param name="curWiId"></param>
    private void FillLastRc(string rcId, string curWiId)
    {
        // Points the ES_RepCase row of the RcId at a last work item and copies that item's
        // completer, substitute and completion date. State is set to 0 when the item has IsFirst >
        // 0 and State < 2, and to 1 otherwise. Both updates match only while rc.WiId still equals
        // curWiId.
        string costr = "";
        string wiId = curWiId;
        costr = @"update rc set
wiId=v.WiId
,State=case when wi.IsFirst>0 and wi.State<2 then 0 else 1 end
,LstFiller=wi.ComBy
,LstFillerName=wi.ComByName
,replacerId_lstFill=wi.ComBy_A
,replacerName_lstFill=wi.ComByName_A
,lstFillDate=wi.ComDate
from ES_RepCase rc, ES_v_LastDoneWiIdOfRc v, ES_WorkItem wi
where rc.RcId=? and rc.WiId=? and rc.RcId=v.RcId and v.WiId=wi.WiId";
        // Non-MSJet form of the same update: the target table and its alias move into the UPDATE
        // clause, and only the view and ES_WorkItem stay in FROM.
        if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.MSJet)
            costr = @"update ES_RepCase rc set
wiId=v.WiId
,State=case when wi.IsFirst>0 and wi.State<2 then 0 else 1 end
,LstFiller=wi.ComBy
,LstFillerName=wi.ComByName
,replacerId_lstFill=wi.ComBy_A
,replacerName_lstFill=wi.ComByName_A
,lstFillDate=wi.ComDate
from ES_v_LastDoneWiIdOfRc v, ES_WorkItem wi
where rc.RcId=? and rc.WiId=? and rc.RcId=v.RcId and v.WiId=wi.WiId";
        CLDBCommon.cESParams s8cbo = new cESParams();
        // The parameters are positional "?" markers, so RcId must be added before WiId to match
        // their order in the WHERE clause.
        DBHelper.SetCol(ref s8cbo, "RcId", rcId, ESDataTypes.ESString, false, null, false, -1);
        DBHelper.SetCol(ref s8cbo, "WiId", wiId, ESDataTypes.ESString, false, null, false, -1);
        // First pass: uses the last done work item from ES_v_LastDoneWiIdOfRc.
        m_oDba.ExecSql(ref costr, s8cbo);

        //当无任何有效填报数据时用最新的填报数据
        costr = @"update rc set
wiId=v.WiId
,State=case when wi.IsFirst>0 and wi.State<2 then 0 else 1 end
,LstFiller=wi.ComBy
,LstFillerName=wi.ComByName
,replacerId_lstFill=wi.ComBy_A
,replacerName_lstFill=wi.ComByName_A
,lstFillDate=wi.ComDate
from ES_RepCase rc, ES_v_LastWiIdOfRc v, ES_WorkItem wi
where rc.RcId=? and rc.WiId=? and rc.RcId=v.RcId and v.WiId=wi.WiId";
        if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.MSJet)
            costr = @"update ES_RepCase rc set
wiId=v.WiId
,State=case when wi.IsFirst>0 and wi.State<2 then 0 else 1 end
,LstFiller=wi.ComBy
,LstFillerName=wi.ComByName
,replacerId_lstFill=wi.ComBy_A
,replacerName_lstFill=wi.ComByName_A
,lstFillDate=wi.ComDate
from ES_v_LastWiIdOfRc v, ES_WorkItem wi
where rc.RcId=? and rc.WiId=? and rc.RcId=v.RcId and v.WiId=wi.WiId";
        // The second pass reuses the same parameters and the view ES_v_LastWiIdOfRc. If the first
        // pass already moved rc.WiId away from curWiId, the "rc.WiId=?" condition no longer
        // matches, so this pass only applies when the first one left the row on curWiId.
        m_oDba.ExecSql(ref costr, s8cbo);
    }
    /// <summary>
    /// 用指定rt的指定rc的数据填充与rt对应的_wi表 
    /// </summary>
    /// <param name="table"></param>
    /// <param name="rcId"></param>
    /// <param name="wiId"></param>
    /// <param name="clearFieldIds"></param>
    private void FillTableFromWi(ESRtTable table, string rcId, string wiId, string clearFieldIds)
    {
        //t的字段列表
        string Copy2colList = "";
        // s2 is the SELECT list that matches Copy2colList column for column. Each cleared field is
        // selected as the literal null instead of its own column.
        string s2 = "";
        //wi用于update的语句
        string updateWehre = "";

        // The identity column is left out of all three lists and serves only as the row key for
        // matching during the update branch below.
        string identityRealName = "";
        foreach (var field in table.Fields)
        {
            if (field.IsIdentity)
            {
                identityRealName = field.RealName;
            }
            else if (!field.IsVirtual)
            {
                // Each column name is bracketed for the current database type. Virtual fields are
                // skipped entirely.
                Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(field.RealName, m_oDba.DBMSType), ref Copy2colList, ",",false);
                if (Pubfunc.f_itemExists(field.Id.ToString(), clearFieldIds, ","))
                {
                    Pubfunc.f_appItemToList(@"null", ref s2, ",", true);
                    // updateWehre is the SET list for the identity branch, such as
                    // "[a]=wi.[a],[b]=null", where b is a cleared field.
                    Pubfunc.f_appItemToList(string.Format("{0}=null", SqlHelper.AddSquareBrackets(field.RealName, m_oDba.DBMSType)), ref updateWehre, ",",false);
                }
                else
                {
                    Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(field.RealName, m_oDba.DBMSType), ref s2, ",",false);
                    Pubfunc.f_appItemToList(string.Format("{0}=wi.{0}", SqlHelper.AddSquareBrackets(field.RealName, m_oDba.DBMSType)), ref updateWehre, ",",false);
                }
            }
        }
        //增加系统字段
        //RcId、WiId是冗余字段 便于计算填报状态和切换版本
        //需要增加Rn Cn Rc1 原来从ES_v_TableInfo加载到wtc，来看是否可以重新加载到fds。
        //后把4个字段分到_wi表，这样历届数据就可以正常更新了。
        Copy2colList += ",ExcelServerRcId,ExcelServerWiId,ExcelServerRn,ExcelServerCn,ExcelServerRtId,ExcelServerRc1";
        // The six system columns are appended to both lists in the same order, so the INSERT
        // columns and SELECT values stay aligned.
        s2 += @",ExcelServerRcId,ExcelServerWiId,ExcelServerRn,ExcelServerCn,ExcelServerRtId,ExcelServerRc1";
        updateWehre += string.Format(",{0}=wi.{0}", "ExcelServerRcId");
        updateWehre += string.Format(",{0}=wi.{0}", "ExcelServerWiId");
        updateWehre += string.Format(",{0}=wi.{0}", "ExcelServerRn");
        updateWehre += string.Format(",{0}=wi.{0}", "ExcelServerCn");
        updateWehre += string.Format(",{0}=wi.{0}", "ExcelServerRtId");
        updateWehre += string.Format(",{0}=wi.{0}", "ExcelServerRc1");

        // Trim(',') removes the leading comma that the system-column suffix leaves when a table
        // has no regular columns.
        Copy2colList = Copy2colList.Trim(',');
        s2 = s2.Trim(',');

        string s17str;
        string safeRcId = (rcId ?? "").Replace("'", "''");

        string wiTableId = "";
        // An empty wiId becomes a subquery for the RcId's last done WiId in ES_v_LastDoneWiIdOfRc.
        // Any other wiId is written as a quoted literal with its quotes doubled.
        if (string.IsNullOrEmpty(wiId))
        {
            //如果为空则强制使用lastWi
            wiTableId = "(select WiId from ES_v_LastDoneWiIdOfRc where RcId='" + safeRcId + "')";
        }
        else
        {
            wiTableId = "'" + wiId.Replace("'", "''") + "'";
        }
        CLDBCommon.cESParams s17cbo = new cESParams();
        // Without an identity column, the RcId's rows are replaced wholesale: every row of the
        // RcId is deleted, then all "_wi" rows of the source WiId are inserted.
        if (string.IsNullOrEmpty(identityRealName))
        {
            s17str = "delete {0} where ExcelServerRcId='{1}'";
            s17str = string.Format(s17str,
                table.RefName,  //0
                safeRcId        //1         针对的记录
                );
            // s17cbo stays empty, because every value is formatted into the SQL text.
            m_oDba.ExecSql(ref s17str, s17cbo);

            //copy数据
            s17str = "insert into {0} ({1}) select {2} from {3} where ExcelServerWiId={4}";
            s17str = string.Format(s17str,
                table.RefName,//0
                Copy2colList,//1
                s2,//2
                SqlHelper.AddSquareBrackets(table.Name + "_wi", m_oDba.DBMSType),//3
                wiTableId  //4
                );
            m_oDba.ExecSql(ref s17str, s17cbo);
        }
        else
        {
            //注意：
            //1、一定要先执行这个delete，后执行update语句
            //如果先执行有identityColumn的update语句时
            //现有的语句是update {1}，会造成所有的identity列增加并返回值
            //2、attention the limitation of sql server identity columns.

            if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.MSJet)
                s17str = "delete from {0} t";
            else
                s17str = "delete t from {0} t";//这个语句老的也使用过
            // Step 1 of a three-step merge keyed on the identity column. Example: if the main
            // table holds ids 1, 2 and 3 for the RcId and the "_wi" rows of the WiId hold 2, 3 and
            // 4, this step deletes row 1.
            s17str += " where t.ExcelServerRcId='{1}' and not exists(select 1 from {2} wi where wi.ExcelServerWiId={3} and wi.{4}=t.{4})";
            s17str = string.Format(s17str,
                table.RefName,  //0
                safeRcId,       //1
                SqlHelper.AddSquareBrackets(table.Name + "_wi", m_oDba.DBMSType),//2
                wiTableId,      //3
                identityRealName //4
                );
            // Step 2 updates matching rows in place; in the example, rows 2 and 3 take the "_wi"
            // values, and cleared fields become null.
            m_oDba.ExecSql(ref s17str, s17cbo);
            s17str = "update t set {0} from {1} t,{2} wi where t.ExcelServerRcId='{3}' and wi.ExcelServerWiId={4} and t.{5}=wi.{5}";

            if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.MSJet)
                s17str = "update {1} t set {0} from {2} wi where t.ExcelServerRcId='{3}' and wi.ExcelServerWiId={4} and t.{5}=wi.{5}";

            s17str = string.Format(s17str,
                updateWehre,                                                                //0
                table.RefName,                                                              //1
                SqlHelper.AddSquareBrackets(table.Name + "_wi", m_oDba.DBMSType),           //2
                safeRcId,                                                                   //3
                wiTableId,                                                                  //4         //需要用wiid来过滤，防止下列情况的发生：1、被抹除的字段的数据修改了，造成执行不到。2、新填报的字段被用户故意修改了，造成执行不到
                identityRealName                                                            //5
                );

            m_oDba.ExecSql(ref s17str, s17cbo);
            //insert new
            s17str = "insert into {0} ({1}) select {2} from {3} wi where ExcelServerWiId={4} and not exists (select 1 from {0} t where ExcelServerRcId='{5}' and t.{6}=wi.{6})";
            s17str = string.Format(s17str,
                table.RefName,                                                                  // 0
                Copy2colList,                                                                   // 1
                s2,                                                                             // 2
                SqlHelper.AddSquareBrackets(table.Name + "_wi", m_oDba.DBMSType),                // 3
                wiTableId,                                                                      // 4
                safeRcId,                                                                       // 5
                identityRealName                                                                // 6     
                );
            m_oDba.ExecSql(ref s17str, s17cbo);
        }
    }

    /// <summary>
    /// 用指定wi的指定rt的所有表填充这些表的_wi表
    /// </summary>
    /// <param name="table"></param>
    /// <param name="rcId"></param>
    /// <param name="wiId"></param>
    private void FillWiTables(ESRtTable table, string rcId, string wiId)
    {
        //t的字段列表
        string s1 = "";
        // Unlike FillTableFromWi, the column list takes every field in table.Fields, including
        // identity and virtual ones, without brackets.
        for (int i = 0; i < table.Fields.Count; i++)
        {
            if (i > 0)
                s1 += ",";
            s1 += table.Fields.Item(i).RealName;
        }
        //增加系统字段
        s1 += ",ExcelServerRtId,ExcelServerRcId,ExcelServerRn,ExcelServerCn,ExcelServerRc1";
        CLDBCommon.cESParams s15cbo = new cESParams();
        // Copies every main-table row of the RcId into the "_wi" table and tags it with wiId. The
        // first "?" is the WiId value in the SELECT list and the second is the RcId filter, so the
        // parameters must be set in that order.
        string s15str = "insert into {0}({1},ExcelServerWiId) select {1},? from {2} where ExcelServerRcId=?";
        s15str = string.Format(s15str,
            SqlHelper.AddSquareBrackets(table.Name + "_wi", m_oDba.DBMSType),     //0
            s1,     //1
            table.RefName          //2
            );
        DBHelper.SetCol(ref s15cbo, "wiId", wiId, ESDataTypes.ESString, false, null, false, -1);
        DBHelper.SetCol(ref s15cbo, "rcId", rcId, ESDataTypes.ESString, false, null, false, -1);
        m_oDba.ExecSql(ref s15str, s15cbo);
    }



    /// <summary>
    /// Groups the given WiIds into one comma list per RcId. Only work items with IsFirst == 2 or
    /// State == 2 are kept. Rows come sorted by RcId and then by ComDate descending, so each RcId
    /// forms one run and its list starts with the newest item. Example: kept rows
    /// (A,w1),(A,w2),(B,w3) give {A:"w1,w2", B:"w3"}. rcWiIds must not already hold any of these
    /// RcIds, because Dictionary.Add throws on a duplicate key.
    /// </summary>
    internal void GroupDoneWiIdsByRc(string wiIds, ref Dictionary<string, string> rcWiIds)
    {
        ClearValuesAndFilter();
        BOTable s11bo = SubTable("ES_WorkItem");
        s11bo.SetFilterIn("WiId", wiIds);
        if (!s11bo.GetList(false, "RcId,WiId,State,State1,IsFirst", "RcId,ComDate desc"))
            ThrowError(s11bo.ErrInfo);
        string lastRcId, rcId, rcWiIdList;
        lastRcId = "";
        rcId = "";
        rcWiIdList = "";
        for (int i = 0; i < s11bo.RecordNum; i++)
        {
            // Skipped rows do not end a run, because lastRcId changes only on a kept row.
            if (s11bo.GetFldValue<int>("IsFirst", i) == 2 || s11bo.GetFldValue<int>("State", i) == 2)
            {
                rcId = s11bo.GetFldText("RcId", i);
                if (rcId != lastRcId)
                {
                    if (lastRcId != "")
                        rcWiIds.Add(lastRcId, rcWiIdList);
                    lastRcId = rcId;
                    rcWiIdList = "";
                }
                Pubfunc.f_appItemToList(s11bo.GetFldText("WiId", i), ref rcWiIdList, ",");
            }
        }
        // Flushes the final run, which the loop never adds.
        if (lastRcId != "")
            rcWiIds.Add(lastRcId, rcWiIdList);
    }
    /// <summary>
    /// Marks work items back to waiting when curWiId is sent back. It returns true when the
    /// previous fill item was not found, or when the walk back passed a trans item and returnType
    /// is not backToSender; recolorWiId is set to "" in those cases. Otherwise it returns CanUndo's
    /// answer, and on true recolorWiId becomes that previous item. On false, recolorWiId keeps the
    /// caller's value.
    /// </summary>
    internal bool RevertWis(string curWiId, CESEnum_wfTaskReturnType returnType, ref string recolorWiId, ref cWorkItems workItems, ref string multiFillWiIds, string extraWiIds, ref string branchWiIds, string resetWiIds)
    {
        bool passedTrans = false;
        List<string> inWiIds = new List<string>();
        // inWiIds collects every fill-type work item that directly precedes curWiId, including
        // those reached through non-fill items. More than one entry means curWiId is a join of
        // branches.
        string prevWiId = GetPrevFillWiId(curWiId, ref passedTrans, inWiIds);
        //如果退回上下文且有分支，尝试判断最后一分能否改变着色
        if (returnType == CESEnum_wfTaskReturnType.backToStarter && inWiIds.Count > 1 && !(branchWiIds == null))
        {
            // Runs only when returnType is backToStarter, curWiId has more than one incoming fill
            // item, and the caller supplied a non-null branchWiIds. The switched ids are then
            // appended to branchWiIds.
            string switchedWiIds = ResetJointWiStates(prevWiId, inWiIds, ref workItems);
            if (!string.IsNullOrEmpty(switchedWiIds))
            {
                foreach (string switchedWiId in switchedWiIds.Split(','))
                    Pubfunc.f_appItemToList(switchedWiId, ref branchWiIds, ",");
            }
        }
        //如果prev不存在，或者prev是verify wi（send back的情况下）且发起back的wi不是verify wi , 则退出
        if (string.IsNullOrEmpty(prevWiId) || (passedTrans && !(returnType == CESEnum_wfTaskReturnType.backToSender)))
        {
            recolorWiId = "";
            return true;
        }
        // Loads the successors of the previous fill item into workItems, so the state changes
        // below apply to that set.
        wiRepo.getNextWis(prevWiId, ref workItems);
        //使自己和NextWiIdList变为newWi，prevWiIdList不变成newWi（因为要跳到已经done的PrevWi）
        if (workItems.ContainsKey(curWiId))
        {
            workItems.Item(curWiId).State = CESEnum_wiState.wiState_Wait;
            workItems.Item(curWiId).State1 = CESEnum_wiState1.wiState_Normal;
            // extraWiIds is applied only when curWiId itself is in workItems.
            if (!string.IsNullOrEmpty(extraWiIds))
            {
                foreach (var item in workItems)
                {
                    if (Pubfunc.ItemExists(item.WiId, extraWiIds, ","))
                    {
                        workItems.Item(item.WiId).State = CESEnum_wiState.wiState_Wait;
                        workItems.Item(item.WiId).State1 = CESEnum_wiState1.wiState_Normal;
                    }
                }
            }
        }
        //设置多人填报的改笔wi成wait
        multiFillWiIds = "";
        // Every completed multi-fill item in the set goes back to waiting and is reported through
        // multiFillWiIds. multiFillWiIds is reset to "" just before this loop, so it never keeps
        // the caller's value. Unlike the other resets, State1 is not touched here.
        foreach (var item in workItems)
        {
            if (item.WiType == CESEnum_wiType.MultiFillWi && item.State == CESEnum_wiState.wiState_Com)
            {
                Pubfunc.f_appItemToList(item.WiId, ref multiFillWiIds, ",");
                item.State = CESEnum_wiState.wiState_Wait;
            }
        }
        // Unlike extraWiIds, resetWiIds applies whether or not curWiId is in workItems.
        if (!string.IsNullOrEmpty(resetWiIds))
        {
            foreach (var item in workItems)
            {
                if (Pubfunc.f_itemExists(item.WiId, resetWiIds, ","))
                {
                    workItems.Item(item.WiId).State = CESEnum_wiState.wiState_Wait;
                    workItems.Item(item.WiId).State1 = CESEnum_wiState1.wiState_Normal;
                }
            }
        }
        bool needRecolor = CanUndo(prevWiId, ref workItems);
        //需要重新着色
        if (needRecolor)
        {
            recolorWiId = prevWiId;
        }
        return needRecolor;
    }

    /// <summary>
    /// 沿着传入的wiId往后找到所有的汇合wi，根据所有可能的汇合wi明细单元格的填报状态重置现有所有qzwi的状态
    /// </summary>
    /// <returns></returns>
    private string ResetJointWiStates(string startWiId, List<string> branchWiIds, ref cWorkItems workItems)
    {
        //切换的所有wiId
        List<string> switchedWiIds = new List<string>();
        //计算过的prereWiId	
        List<string> visitedWiIds = new List<string>();
        // First pass: walks back from startWiId through previous fill items and records them in
        // visitedWiIds. It stops at an item with no predecessor or at one already seen. Joins met
        // on the way are handled recursively; their returned lists are not kept, but their state
        // changes to workItems still apply.
        string curWiId = startWiId;
        bool passedTrans;
        List<string> inWiIds;
        string prevWiId;
        while (true)
        {
            passedTrans = false;
            inWiIds = new List<string>();
            prevWiId = GetPrevFillWiId(curWiId, ref passedTrans, inWiIds);
            if (inWiIds.Count > 1)
                ResetJointWiStates(prevWiId, inWiIds, ref workItems);
            if (string.IsNullOrEmpty(prevWiId) || visitedWiIds.Contains(prevWiId))
                break;
            visitedWiIds.Add(prevWiId);
            curWiId = prevWiId;
        }
        bool branchPassedTrans;
        List<string> branchInWiIds;
        // Second pass: walks back from each other branch until it reaches an item on the first
        // pass's path. Every item passed, and the branch itself, is recorded as switched. Example:
        // with branches [S, B1], where S is startWiId, S's path is P1, P0, and B1's path is Q, P1,
        // the switched items are B1 and Q, and the walk stops at P1.
        foreach (string branchWiId in branchWiIds)
        {
            if (branchWiId == startWiId)
                continue;
            if (!switchedWiIds.Contains(branchWiId))
                switchedWiIds.Add(branchWiId);
            curWiId = branchWiId;
            while (true)
            {
                branchPassedTrans = false;
                branchInWiIds = new List<string>();
                string branchPrevWiId = GetPrevFillWiId(curWiId, ref branchPassedTrans, branchInWiIds);
                if (branchInWiIds.Count > 1)
                {
                    string subSwitched = ResetJointWiStates(branchPrevWiId, branchInWiIds, ref workItems);
                    // Ids from nested joins are added without the duplicate check used elsewhere
                    // in this loop.
                    if (!string.IsNullOrEmpty(subSwitched))
                        foreach (string subWiId in subSwitched.Split(','))
                            switchedWiIds.Add(subWiId);
                }
                if (string.IsNullOrEmpty(branchPrevWiId) || visitedWiIds.Contains(branchPrevWiId))
                    break;
                else
                {
                    //多个inWi汇合的点，仍须判断是否已经处理过。                
                    if (!switchedWiIds.Contains(branchPrevWiId))
                        switchedWiIds.Add(branchPrevWiId);
                }
                curWiId = branchPrevWiId;
            }
        }
        // Every branch item found is rebuilt through getNextWis and set back to wait.
        foreach (string switchedWiId in switchedWiIds)
        {
            wiRepo.getNextWis(switchedWiId, ref workItems);
            if (workItems.ContainsKey(switchedWiId))
            {
                workItems.Item(switchedWiId).State = CESEnum_wiState.wiState_Wait;
                workItems.Item(switchedWiId).State1 = CESEnum_wiState1.wiState_Normal;
            }
        }
        // Returned as a comma list; RevertWis splits it again.
        return string.Join(",", switchedWiIds);
    }

    /// <summary>
    /// 获取上一个填写任务
    /// </summary>
    /// <param name="curWiId"></param>
    /// <param name="passedTrans"></param>
    /// <param name="inWiIdList"></param>
    /// <returns></returns>
    private string GetPrevFillWiId(string curWiId, ref bool passedTrans, List<string> inWiIdList = null)
    {
        // Reads the completed direct predecessors of curWiId from ES_v_PrevWi. The WiId and WiType
        // columns are linked into comma lists and split into parallel arrays, so index i of each
        // array describes the same row. A WiType that is not an integer makes int.Parse throw.
        BOTable s11bo = SubTable("ES_v_PrevWi");
        s11bo.ClearValuesAndFilter();
        s11bo.SetFilter("NextWi", curWiId, "=");
        s11bo.SetFilter("State", (int)CESEnum_wiState.wiState_Com, "=");
        if (!s11bo.GetList(false, "WiId,WiType,State", "", false))
            ThrowError(s11bo.ErrInfo);
        if (s11bo.RecordNum == 0)
            return "";
        CESEnum_wiType cWiType = CESEnum_wiType.NormalWi;
        string prevWiId = "";
        string prevWiIdList = s11bo.LinkFldValue("WiId");
        string prevWiType = s11bo.LinkFldValue("WiType");
        string[] prevWiIdArr = prevWiIdList.Split(',');
        string[] prevWiTypeArr = prevWiType.Split(',');

        //如果当前wi已经计算过了，并且I_d列表存在
        if (inWiIdList != null && !string.IsNullOrEmpty(prevWiIdList))
        {
            // When inWiIdList is given, every fill-type predecessor (normal, multi-fill or
            // parallel) is added once. Other types are passed through recursively, so fill items
            // behind them are collected too. Meeting a TransWi sets passedTrans, even on a branch
            // that the loop below does not pick.
            for (int i = 0; i < prevWiIdArr.Length; i++)
            {
                prevWiId = prevWiIdArr[i];
                cWiType = (CESEnum_wiType)int.Parse(prevWiTypeArr[i]);
                if (cWiType == CESEnum_wiType.NormalWi || cWiType == CESEnum_wiType.MultiFillWi || cWiType == CESEnum_wiType.ParallelWi)
                {
                    if (inWiIdList.Contains(prevWiId))
                        continue;
                    inWiIdList.Add(prevWiId);
                }
                else
                {
                    passedTrans = passedTrans || cWiType == CESEnum_wiType.TransWi;
                    prevWiId = GetPrevFillWiId(prevWiId, ref passedTrans, inWiIdList);
                }
            }
        }

        //该方法的原始功能逻辑执行        
        for (int i = 0; i < prevWiIdArr.Length; i++)
        {
            prevWiId = prevWiIdArr[i];
            cWiType = (CESEnum_wiType)int.Parse(prevWiTypeArr[i]);
            if (cWiType == CESEnum_wiType.NormalWi || cWiType == CESEnum_wiType.MultiFillWi || cWiType == CESEnum_wiType.ParallelWi)
                break;
            passedTrans = passedTrans || cWiType == CESEnum_wiType.TransWi;
            prevWiId = GetPrevFillWiId(prevWiId, ref passedTrans, inWiIdList);
            if (!string.IsNullOrEmpty(prevWiId))
                break;
        }
        return prevWiId;
    }

    /// <summary>
    /// Always returns false and leaves result as it was. Its only effect is whatever
    /// wiRepo.getWorkItem(wiId) does.
    /// </summary>
    private bool gyw(string wiId, string arg, ref string result)
    {
        wiRepo.getWorkItem(wiId);
        return false;
    }




    /// <summary>
    /// Completes a work item and creates the next ones. When autoPiId is given, the item is built
    /// in memory from the auto* arguments instead of being loaded. With stopAfterCommit set,
    /// nothing further is created; only an automatic item may send a notice. Otherwise, next tasks
    /// are resolved, a work item is created for each one, and the ids are appended to newWiIds; the
    /// caller's existing text in newWiIds is kept. A prompt of "@" is never overwritten.
    /// </summary>
    internal void SubmitWorkItem(CESType_Operator oper, string rcId, string anchorTaskType, string wiId, ref bool reserved, ref bool committed, ref string prompt, ref string message, ref string newWiIds, bool stopAfterCommit = false, string remark ="", Enum_AutoCommitType autoCommitType = Enum_AutoCommitType.None, bool reserved1 = false, bool reserved2 = false, string presetFillerList = "", string autoPiId = "", int autoTaskId = 0, string autoRtId = "")
    {
        // Clears noticeBuffer, because its Text1, Text3 and Text4 are read later to build prompt
        // and message.
        ResetNoticeBuffer();
        cWorkItem w = null;
        if (string.IsNullOrEmpty(autoPiId))
        {
            w = wiRepo.getWorkItem(wiId);
        }
        else //auto wi
        {
            w = new cWorkItem();
            w.RtId = autoRtId;
            w.RcId = rcId;
            w.PiId = autoPiId;
            w.WiId = wiId;
            w.TId = autoTaskId;
            w.State = CESEnum_wiState.wiState_OnStartProc;
            w.First = 2;
            w.WiType = CESEnum_wiType.NormalWi;
        }
        // Marks the item completed before any next-step logic runs, using the in-memory First
        // value when the item is automatic.
        wiRepo.setWiCompleted(wiId, oper, stopAfterCommit, autoCommitType, w.First, remark);
        if (stopAfterCommit)
        {
            //处理自动流程任务的人员信息
            if (!string.IsNullOrEmpty(autoPiId))
            {
                cWorkflowRepo wfRepo = new cWorkflowRepo();
                wfRepo.Connect(st);
                cWfTask tsk = wfRepo.GetOneTask(autoTaskId);
                w.toId = oper.UserId.ToString();
                w.CreByName = oper.UserName;

                w.TName = tsk.TName;
                // A notice is created only if the task enables at least one channel: SMS, email,
                // news, or WxAndDing.
                if (tsk.IfSendSms || tsk.IfSendEmail || tsk.IfSendNews|| tsk.IfSendWxAndDing)
                    _CreateWi_Notice(oper, tsk, ref w, anchorTaskType, remark);
            }
        }
        else
        {
            cWorkflowRepo wfRepo = new cWorkflowRepo();
            wfRepo.Connect(st);
            cWfTask task = wfRepo.GetOneTask(w.TId);
            //注册传入参数
            SendDoneNotice(oper, task, w, anchorTaskType, remark);
            // committed is set only on this path; with stopAfterCommit it keeps the caller's
            // value.
            committed = wiRepo.ExistsComedInSameStageWi(w, oper.UserId);
            string rtId = w.RtId;
            string piId = w.PiId;
            string nextTaskIds = "";
            cWorkflow currWf = new cWorkflow();
            if (w.WiType == CESEnum_wiType.MultiFillWi)
            {
                string nextWiId_forMulti = "";
                // For a multi-fill item, the next tasks come from completeVirtualWi. A false
                // result ends the submit without creating items, and on success wiId is replaced,
                // so the new items link from the returned work item instead of the submitted one.
                bool gems_out = wiRepo.completeVirtualWi(wiId, oper, ref nextWiId_forMulti, ref nextTaskIds, ref currWf, rcId, anchorTaskType);
                if (!gems_out)
                    return;
                wiId = nextWiId_forMulti;
            }
            else
                GetNextTasks(anchorTaskType, rtId, rcId, w.TId, ref nextTaskIds, ref currWf);

            // With no next task, the case state becomes 1, but SetProcStateIfDone only applies this once no work
            // item of the process has state 1 or less.
            if (string.IsNullOrEmpty(nextTaskIds))
            {
                SetProcStateIfDone(piId, 1);
                if (!string.IsNullOrEmpty(w.SavePrompt) && prompt != "@")
                    prompt = _GetSavePrompt(w, noticeBuffer.Text1, noticeBuffer.Text3);
                return;
            }
            // A read-only parallel item stops here whenever existsWiOfTasks reports true for these next tasks.
            if (w.IfReadOnly && w.WiType == CESEnum_wiType.ParallelWi && wiRepo.existsWiOfTasks(rcId, nextTaskIds))
                return;
            Dictionary<int, string> presetFillers = new Dictionary<int, string>();
            string[] parts = null;
            if (!string.IsNullOrEmpty(presetFillerList))
            {
                // presetFillerList has the form "taskId-fillers|taskId-fillers". Example:
                // "12-abc|15-def" gives {12:"abc", 15:"def"}. Parts with no dash, or with the dash
                // first, are skipped. A non-numeric task id makes int.Parse throw, and a repeated
                // task id makes Dictionary.Add throw.
                parts = presetFillerList.Split('|');
                int dashPos = -1;
                for (int idx = 0; idx < parts.Length; idx++)
                {
                    dashPos = parts[idx].IndexOf('-');
                    if (dashPos > 0)
                    {
                        int presetTaskId = int.Parse(parts[idx].Substring(0, dashPos));
                        string presetFiller = parts[idx].Substring(dashPos + 1);
                        presetFillers.Add(presetTaskId, presetFiller);
                    }
                }
            }
            string newWiId = "";
            bool isFirstBranch = true;
            parts = nextTaskIds.Split(',');
            cWfTask nextTask = null;
            for (int idx = 0; idx < parts.Length; idx++)
            {
                int nextTaskId = int.Parse(parts[idx]);
                nextTask = currWf.Tasks.ItemById(nextTaskId);
                string fillers = "";
                // Fillers are resolved only for start, trans and type-0 tasks; every other task
                // type gets "" as its fillers.
                if (nextTask.TType == CESEnum_wfTaskType.startTask || nextTask.TType == 0 || nextTask.TType == CESEnum_wfTaskType.transTask)
                {
                    if (presetFillers.ContainsKey(nextTaskId))
                        fillers = presetFillers[nextTaskId];
                    else
                        _GetTaskUsers(oper, anchorTaskType, nextTask, piId, ref fillers);
                }
                // The last argument is false for the first item created and for every item until a
                // start or type-0 task with the parallel flag has been processed, then true for
                // the items after it.
                newWiId = createWorkItem4Task(oper, rcId, wiId, piId, nextTaskId, currWf, anchorTaskType, fillers, remark, null, !isFirstBranch);
                Pubfunc.f_appItemToList(newWiId, ref newWiIds, ",");
                // Runs after each item is created, with that item's task id, so each call keeps
                // only links to the task just handled.
                DeleteOutgoingWis(wiId, nextTaskId);
                if (nextTask.TType == CESEnum_wfTaskType.startTask || nextTask.TType == 0)
                {
                    if (nextTask.Flag == CESEnum_wftaskCoManner.parallel)
                        isFirstBranch = false;
                }
            }
            if (!string.IsNullOrEmpty(w.SavePrompt) && prompt != "@")
                prompt = _GetSavePrompt(w, noticeBuffer.Text1, noticeBuffer.Text3);
            message = noticeBuffer.Text4;
        }
    }

    /// <summary>
    /// 删除某个wi关联的转出wi
    /// </summary>
    /// <param name="wiId"></param>
    private void DeleteOutgoingWis(string wiId, int tid)
    {
        // Removes the links from wiId in es_wilink, and the ES_VWiGroup rows that have wiId as
        // SubWiId, whose linked work item has wiType 3 and a task id other than tid.
        string sqlstuff = "";
        CLDBCommon.cESParams cbo;
        sqlstuff = "delete from es_wilink where prevWiId = ? and exists (select 1 from es_workitem wi where es_wilink.WiId = wi.wiId and wi.wiType = ? and wi.tId <> ?)";
        cbo = new cESParams();
        DBHelper.SetCol(ref cbo, "prevWiId", wiId, ESDataTypes.ESString, false, null, false, -1);
        // The three positional parameters match the order of the "?" markers in both statements,
        // so the same parameter object serves both deletes.
        DBHelper.SetCol(ref cbo, "wiType", 3, ESDataTypes.ESInteger, false, null, false, -1);
        DBHelper.SetCol(ref cbo, "tId", tid, ESDataTypes.ESInteger, false, null, false, -1);
        m_oDba.ExecSql(ref sqlstuff, cbo);
        sqlstuff = "delete from ES_VWiGroup where SubWiId = ? and exists (select 1 from es_workitem wi where ES_VWiGroup.WiId = wi.wiId and wi.wiType = ? and wi.tId <> ?)";
        m_oDba.ExecSql(ref sqlstuff, cbo);
    }
    /// <summary>
    /// 获得下一步可以选择的下级任务列表(allPotentialNextWf)
    /// b在cMyTasks中会被更新，在执行结束事件后生效。_GenNextWis的参数ts会被更新，以便在执行结束事件的ProcNextWiAccCommitTypes中使用。
    /// </summary>
    /// <param name="anchorTaskType"></param>
    /// <param name="a_rtId"></param>
    /// <param name="a_curRcId"></param>
    /// <param name="a_curTaskId"></param>
    /// <param name="nextTaskIds"></param>
    /// <param name="nextWf"></param>
    /// <param name="isAuto"></param>
    internal void GetNextTasks(string anchorTaskType, string a_rtId, string a_curRcId, int a_curTaskId, ref string nextTaskIds, ref cWorkflow nextWf, bool isAuto = false)
    {
        // Reads the workflow after the current task through m_oDba2Local. A null workflow goes to
        // ThrowError, and otherwise the private overload turns its links into the comma list
        // nextTaskIds.
        cWorkflowRepo wfRp = new cWorkflowRepo();
        wfRp.Connect(m_oDba2Local);
        nextWf = wfRp.getTaskNextWf(a_rtId, a_curTaskId);
        if (nextWf == null)
            ThrowError(wfRp.ErrInfo);
        nextTaskIds = GetNextTasks(anchorTaskType, a_rtId, a_curRcId, a_curTaskId, nextWf, isAuto);
    }
    /// <summary>
    /// 获得下一步可以选择的下级任务列表
    /// b在cMyTasks中会被更新，在执行结束事件后生效。_GenNextWis的参数ts会被更新，以便在执行结束事件的ProcNextWiAccCommitTypes中使用。
    /// </summary>
    /// <param name="anchorTaskType"></param>
    /// <param name="a_rtId"></param>
    /// <param name="a_curRcId"></param>
    /// <param name="a_curTaskId"></param>
    /// <param name="nextWf"></param>
    /// <param name="isAuto"></param>
    private string GetNextTasks(string anchorTaskType, string a_rtId, string a_curRcId, int a_curTaskId, cWorkflow nextWf, bool isAuto = false)
    {
        string nextTasks;
        try
        {
            nextTasks = "";
            cRuleAgent rlAg = new cRuleAgent();
            rlAg.Connect(m_oConnState, "", m_sLocalDbKey);
            cWfTask nextTask = null;
            // A link's target task is included when the link has no expression or when the rule
            // agent evaluates the expression as true for this rtId and RcId. With isAuto set, a
            // target whose auth type is InAuthScopes is always left out.
            foreach (cWfLink wfLink in nextWf.Links)
            {
                nextTask = nextWf.Tasks.ItemById(wfLink.TTId);
                //如果要求自动流转且下一个任务仍是个自动任务
                if (isAuto && nextTask.Auth.AuthType == CESEnum_wfAuthType.InAuthScopes)
                    continue;
                if (!wfLink.HasExp || rlAg.AnswerIsTrue(wfLink.ExpSpec, a_rtId, a_curRcId, anchorTaskType, wfLink.FromTaskName))
                    Pubfunc.f_appItemToList(nextTask.TId.ToString(), ref nextTasks, ",");
            }
        }
        catch (Exception e)
        {
            // Any exception, including a failure while evaluating a rule, is reported through
            // ThrowError with its message, and the method returns an empty list.
            ThrowError("Error in cWorkItem.CheckNextWfts: " + e.Message);
            nextTasks = "";
        }
        return nextTasks;
    }





    private void SetProcStateIfDone(string piId, int state)
    {
        string costr = "";
        // Sets the process state only when no work item of that PiId has State <= 1. Until then,
        // the call changes nothing. State is bound before PiId to match the order of the "?"
        // markers.
        costr = "update ES_WfCase set State=? where PiId=? and not exists(select 1 from ES_WorkItem where PiId=ES_WfCase.PiId and State<=1)";
        CLDBCommon.cESParams s8cbo = new CLDBCommon.cESParams();
        DBHelper.SetCol(ref s8cbo, "State", state, ESDataTypes.ESInteger, false, null, false, -1);
        DBHelper.SetCol(ref s8cbo, "PiId", piId, ESDataTypes.ESString, false, null, false, -1);
        m_oDba.ExecSql(ref costr, s8cbo);
    }
    #endregion
}
