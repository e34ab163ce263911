/*
 * Pages through the vwFifoErrorInfo view via the DBQry base. Init registers the view and its
 * columns, and the connecting constructor stores its connection state. GetPage fetches 20-row
 * pages for one task, ordered by taskId, and leaves out rows of the given user. With an empty
 * filter it uses the base paging. Any other filter goes to _SelectByFilter, which builds its own
 * joined query text and reuses the stored connection state for its helper repositories, so it
 * relies on the connecting constructor.
 */
using System;
using CLDBCommon;

namespace ObmeNix.Models
{
    public class MbDoneList : DBQry
    {
        public MbDoneList()
        {
            Init();
        }

        /// <summary>
        /// Chaining to this() runs Init first, so the view and fields are registered before
        /// Connect.
        /// </summary>
        public MbDoneList(CESTypeConnState st)
            : this()
        {
            this.Connect(st, "", "");
            // Kept for the repositories that _SelectByFilter connects on its own.
            this.m_oSt = st;
        }

        private void Init()
        {

            this.SetTableName("vwFifoErrorInfo", "", "");
            this.AddField("taskId", "", ESDataTypes.ecdt_Integer, "", "");
            this.AddField("taskTough", "", ESDataTypes.ecdt_Integer, "", "");
            this.AddField("tasKind", "", ESDataTypes.ecdt_Integer, "", "");
            this.AddField("rootTaskId", "", ESDataTypes.ecdt_LongInt, "", "接着上述任务继续申办卡证的，这个ID就代表最初的那个任务ID。");
            this.AddField("taskInTime", "", ESDataTypes.ecdt_Integer, "", "");
            this.AddField("tmpId", "", ESDataTypes.ecdt_LongInt, "", "");
            this.AddField("deptId", "", ESDataTypes.ecdt_VarChar, "", "");
            this.AddField("parentDeptId", "", ESDataTypes.ecdt_LongInt, "", "");
            this.AddField("rootDeptId", "", ESDataTypes.ecdt_Integer, "", "");
            this.AddField("dt", "", ESDataTypes.ecdt_Integer, "", "");
            this.AddField("cntsId", "", ESDataTypes.ecdt_Integer, "", "");
            this.AddField("emNo", "", ESDataTypes.ecdt_LongInt, "", "");
            this.AddField("befId", "", ESDataTypes.ecdt_LongInt, "", "");
            this.AddField("delta", "", ESDataTypes.ecdt_LongInt, "", "");
            this.AddField("typeId", "", ESDataTypes.ecdt_LongInt, "", "");
            this.AddField("flowId", "", ESDataTypes.ecdt_LongInt, "", "");
            this.AddField("airportId", "", ESDataTypes.ecdt_LongInt, "", "");
        }

        CESTypeConnState m_oSt;
        int m_iTaskId;
        public int TaskId { get { return m_iTaskId; } }
        /// <summary>
        /// 按对应 ID 找错误。
        /// </summary>
        /// <param name="taskId"></param>
        /// <param name="userId"></param>
        /// <param name="pageNo"></param>
        /// <returns></returns>
        public bool GetPage(int taskId, int userId, int pageNo, string filter,string rtId)
        {
            // Recorded so TaskId reports the task of the last page request.
            this.m_iTaskId = taskId;
            this.ReSetPageNo();
            this.PageSize = 20;
            this.SetOrderFld("taskId", true);
            // These two filters drive only the base GetPage path; _SelectByFilter repeats the same
            // conditions in its own where text.
            this.SetFilter("taskId", taskId, "=", null);
            this.SetFilter("uId", userId, "!=", null);   //剔除自己办完了需要自己继续审核的任务

            // A null filter also takes this branch, and _SelectByFilter then treats it as "".
            if (filter != "")
            {
                return _SelectByFilter(taskId, userId, rtId, filter, pageNo);
            }
            else
            {
                return this.GetPage(pageNo);
            }
        }

        private bool _SelectByFilter(int taskId, int userId,string rtId, string filter,int pageNo)
        {
            cTmpRepo tRp = new cTmpRepo();
            tRp.Connect(m_oSt, "", "");
            // The record fetched by rtId supplies IndexSpec and IndexDesc, which decide whether an
            // extra table is joined.
            cTmp tmp = tRp.GetOne(rtId, CESEnum_KeyName.ecKN_Id, false);
            string strFlds = "c.tmpId as 实时表ID,a.taskId,a.taskTough,a.tasKind,a.rootTaskId,a.taskInTime,a.tmpId,a.deptId,a.parentDeptId,a.rootDeptId,a.dt,a.cntsId,a.emNo,a.befId,a.delta,a.typeId,a.flowId,a.airportId";
            string strFrom = " vwFifoErrorInfo a,vesCounterserver b,vdtReg c";
            string dtName = "";
            string strWhere_OtherCond = "";
            string strJoin = "";
            // Each single quote is doubled, because the filter is pasted inside quoted literals
            // below.
            string safeFilter = filter == null ? "" : filter.Replace("'", "''");
            // The extra table join and its like-conditions are added only when IndexSpec contains
            // "|".
            if (tmp.IndexSpec.IndexOf("|") > -1)
            {
                ESRtFieldRepo ESRtfldRepo = new ESRtFieldRepo();
                ESRtfldRepo.Connect(m_oSt, "", "");

                ESRtFields oDRtFields = ESRtfldRepo.GetAllFldsInTmp(rtId);    //取得实时表结构
                string ralName = "";
                foreach (ESRtField oRtField in oDRtFields)
                {
                    // A name wrapped in brackets loses them, e.g. "[Name]" becomes "Name".
                    if (oRtField.RealName.IndexOf("[") == 0 && oRtField.RealName.IndexOf("]") == oRtField.RealName.Length - 1)
                        ralName = oRtField.RealName.Substring(1, oRtField.RealName.Length - 2);
                    else
                        ralName = oRtField.RealName;
                    //如果大介质描述中的定义的第一个字段是作为过滤条件的简介质，那么将这个条件作为条件之一
                    if (tmp.IndexDesc.IndexOf(oRtField.DtName + "|" + ralName) > -1)
                    {
                        // For dtName "T1", name "Name" and filter "ab", this yields T1_Name like
                        // '%ab%'. When several fields match, each adds an OR term, and the join
                        // below uses the last match's dtName.
                        dtName = oRtField.DtName;
                        if (strWhere_OtherCond == "")
                            strWhere_OtherCond = dtName + "_" + ralName + " like '%" + safeFilter + "%'";
                        else
                            strWhere_OtherCond += " or " + dtName + "_" + ralName + " like '%" + safeFilter + "%'";
                    }
                }
                strFrom = strFrom + "," + dtName + " as d";
                strJoin = " and a.taskId = d.cntsId and c.indexNo=d.ESNO and c.dt=" + dtName;
            }
            // The emNo match is always one of the OR alternatives, so the final text ends with
            // "(... or (c.dt in (...) and c.emNo='ab'))".
            if (strWhere_OtherCond != "")
                strWhere_OtherCond = strWhere_OtherCond + " or (c.dt in (11,12,13,14) and c.emNo='" + safeFilter + "')";
            else
                strWhere_OtherCond += "(c.dt in (11,12,13,14) and c.emNo='" + safeFilter + "')";
            // For taskId 7 and userId 3 this starts " a.taskId=7 and a.uId<>3", then adds the join
            // and the event-class conditions.
            string wh = " a.taskId=" + taskId + " and a.uId<>" + userId
                + strJoin
                + " and a.eventClassID=b.eventClassID and b.DictionaryEvent=5 and (";      // 5--EventIn
            wh += strWhere_OtherCond;
            wh += ")";
            string strOrder = "a.taskId";
            // It stays empty because every value is already written into the query text.
            cESParams ps = new cESParams();
            bool b;
            try
            {
                this.ReSetPageNo();
                CLDBCommon.IESRecordset oRs = this.GetRs(strFlds, strFrom, wh, ps, strOrder, pageNo);
                // A failed query is detected through a non-empty ErrDescription, not through an
                // exception.
                if (this.ErrInfo.ErrDescription != "")
                {
                    b = false;
                }
                else
                {
                    this._GetListFromRs(oRs, false, 0, false);
                    b = true;
                }
            }
            catch (Exception ex)
            {
                // The exception is stored via SetErr, so callers can read it after getting false.
                this.SetErr(ex);
                b = false;
            }
            return b;
        }
    }
}
