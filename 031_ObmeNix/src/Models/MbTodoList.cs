/*
 * Queries the work-item task table xVBaseWiTasks page by page for one task and user, or fetches
 * one item by wiId. The constructor registers the table's columns, and the second constructor also
 * connects and keeps the connection state. GetPage records the task id, resets paging and sets the
 * task and user filters, then either runs the base paged query or hands off to _SelectByFilter.
 * That method builds raw SQL from the template found by rtId, optionally matching text in
 * detail-table columns. The filtered path reuses the stored connection state, which only the
 * second constructor sets.
 */
using CLDBCommon;
using ICSharpCode.SharpZipLib.Tar;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.ComponentModel.DataAnnotations;
using System.Web;
using System.Web.Mvc;

namespace ObmeNix.Models
{
    /// <summary>
    /// 表格信息
    /// </summary>
    public class MbTodoList : DBQry
    {
        /// <summary>
        /// Set only by the state-taking constructor and used to connect the template and field
        /// repositories in _SelectByFilter.
        /// </summary>
        CESTypeConnState m_oSt;
        /// <summary>
        /// Last task id passed to GetPage, exposed read-only through TaskId.
        /// </summary>
        int m_iTaskId;

        /// <summary>
        /// Registers the column list the base class queries; both constructors run it before any
        /// query.
        /// </summary>
        void Init()
        {
            SetTableName("xVBaseWiTasks");
            AddField("wiId", "", ESDataTypes.CES_CHAR, "");
            AddField("shape", "", ESDataTypes.CES_CHAR, "");
            AddField("wfId", "", ESDataTypes.CES_CHAR, "");
            AddField("taskId", "", ESDataTypes.CES_INT, "");
            AddField("pTaskId", "", ESDataTypes.CES_INT, "");
            AddField("userId", "", ESDataTypes.CES_CHAR, "");
            AddField("userName", "", ESDataTypes.CES_INT, "");
            AddField("preUserId", "", ESDataTypes.CES_DATETIME, "");
            AddField("taskStat", "", ESDataTypes.CES_INT, "");
            AddField("taskState", "", ESDataTypes.CES_CHAR, "");
            AddField("title", "", ESDataTypes.CES_CHAR, "");
            AddField("rtId", "", ESDataTypes.CES_CHAR, "");
            AddField("rtName", "", ESDataTypes.CES_CHAR, "");
            AddField("boField", "", ESDataTypes.CES_CHAR, "");
            AddField("wfName", "", ESDataTypes.CES_CHAR, "");
            AddField("wfInitiator", "", ESDataTypes.CES_CHAR, "");
            AddField("wfiName", "", ESDataTypes.CES_INT, "");
            AddField("wfiStartTime", "", ESDataTypes.CES_INT, "");
            AddField("wfiEndTime", "", ESDataTypes.CES_INT, "");
            AddField("wfiProcPath", "", ESDataTypes.CES_INT, "");
            AddField("stepEnterTime", "", ESDataTypes.CES_INT, "");
            AddField("boKeyValue", "", ESDataTypes.CES_INT, "");
            AddField("dtEnd", "", ESDataTypes.CES_INT, "");
        }

        public MbTodoList()
        {
            Init();
        }
        /// <summary>
        /// Chains to the parameterless constructor so the fields exist before Connect runs.
        /// </summary>
        public MbTodoList(CESTypeConnState st)
            : this()
        {
            this.Connect(st);
            m_oSt = st;
        }

        public int TaskId { get => m_iTaskId; }

        /// <summary>
        /// 取得列表数据
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="taskId"></param>
        /// <returns></returns>
        public bool GetPage(int taskId, int userId, int pageNo, string filter, string rtId)
        {
            // Stored before any query, so TaskId reflects the request even if the query fails.
            m_iTaskId = taskId;
            // Paging is reset on every call before the page size, order and filters are applied.
            ReSetPageNo();

            this.PageSize = 20;
            // Orders on RRR_1, the same column the filtered path passes as its order.
            this.SetOrderFld("RRR_1", true);
            this.SetFilter("taskId", taskId, myConst.OP_EQUAL);
            this.SetFilter("userId", userId, myConst.OP_EQUAL);
            // A null filter also takes this branch, since only the empty string is tested.
            if (filter != "")
            {
                return _SelectByFilter(taskId, userId, rtId, filter, pageNo);
            }
            else
            {
                return GetPage(pageNo);
            }
        }

        /// <summary>
        /// 取得指定数据
        /// </summary>
        /// <param name="wiId"></param>
        /// <returns></returns>
        public bool GetOne(string wiId)
        {
            // Earlier filters, such as those set by GetPage, are cleared so only wiId constrains
            // the lookup.
            this.ClearFilter();
            this.SetFilter("wiId", wiId, myConst.OP_EQUAL);
            this.GetOne(false);
            // No matching row is reported as a DB-type error with the wiId in the message, and
            // false is returned.
            if (this.RecordNum == 0)
            {
                SetErr(string.Format("工作项未找到 wiId = {0}", wiId), CESEnum_ErrType.DB);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 根据字段过滤
        /// </summary>
        /// <param name="taskId"></param>
        /// <param name="userId"></param>
        /// <param name="rtId"></param>
        /// <param name="filter"></param>
        /// <param name="pageNo"></param>
        /// <returns></returns>
        private bool _SelectByFilter(int taskId, int userId, string rtId
            ,string filter, int pageNo)
        {
            // Single quotes are doubled because the filter is placed inside quoted SQL literals
            // below.
            if (filter != null) filter = filter.Replace("'", "''");
            cTmpRepo tmpRepo = new cTmpRepo();
            tmpRepo.Connect(m_oSt);
            // The template chosen by rtId supplies IndexSpec, which selects the join path, and
            // IndexDesc, which lists the searchable columns.
            cTmp tmp = tmpRepo.GetOne(rtId);
            string tableJoin = " xVBaseWiTasks aw";
            string fieldNames = " aw.wiId, aw.taskId, aw.userId";
            string filterxx = "";
            string filterIf = "";
            string joinx = "";
            // Only templates whose IndexSpec contains the xDtJoinOn marker search detail-table
            // columns.
            if (tmp.IndexSpec.IndexOf("//xDtJoinOn:") > -1)
            {
                /// 有开发时
                ESRtFieldRepo fieldRepo = new ESRtFieldRepo();
                fieldRepo.Connect(m_oSt);
                ESRtFields fields = fieldRepo.GetAllFldsInTmp(rtId);
                string realName = "";
                foreach (var fld in fields)
                {
                    /// 客户的变通性字段 begin
                    if (fld.RealName.IndexOf("[") == 0 && fld.RealName.IndexOf("]") == fld.RealName.Length - 1)
                    {
                        // Strips one pair of enclosing brackets, e.g. "[Amount]" has length 8, so
                        // Substring(1, 6) gives "Amount".
                        realName = fld.RealName.Substring(1, fld.RealName.Length - 2);
                    }
                    else
                    {
                        realName = fld.RealName;
                    }
                    /// 客户的变通性字段 end
                    if (tmp.IndexDesc.IndexOf(fld.DtName + "." + realName) > -1)
                    {
                        /// 需要用到字段，一般名称 RRR_1 均使用
                        filterxx = fld.DtName;
                        // For matches D.a and D.b with filter x this yields "D.a like '%x%' or D.b
                        // like '%x%'".
                        if (filterIf == "")
                        {
                            filterIf = filterxx + "." + realName + " like '%" + filter + "%'";
                        }
                        else
                        {
                            filterIf += " or " + filterxx + "." + realName + " like '%" + filter + "%'";
                        }
                    }
                }
                fieldNames += " join " + filterxx;
                // filterxx holds the table name of the last matching field, or stays empty when
                // none matched.
                joinx = " aw.RRR_1=" + filterxx + ".stfId";
            }

            // RRR_1 on the task table is always searched, alone or OR-ed after the detail-column
            // conditions.
            if (filterIf != "") filterIf = filterIf + " or aw.RRR_1 like '%" + filter + "%'";
            else filterIf = filterIf + " aw.RRR_1 like '%" + filter + "%'";

            ///处理权限
            string filterP = "1=1 and (aw.taskId=" + taskId + " or (1=1 and (xVToUser." + myConst.FLD_USERID_REAL_NAME + "='" + userId + joinx + "' or xVToUser." + myConst.FLD_USERNAME_REAL_NAME + "='all')))" +
                             " and ((" + filterIf + " )) ";

            CLDBCommon.cESParams oPs = new CLDBCommon.cESParams();

            // The left join keeps task rows that have no xVToUser row.
            string left_join= "xVToUser (nolock) on aw.taskId = xVToUser.taskId ";
            try
            {
                this.ReSetPageNo();
                // Arguments are the column list, the FROM clause with its join, the WHERE text, an
                // empty parameter set, the order column and the page number.
                CLDBCommon.IESRecordset rs = this.GetRs(fieldNames, tableJoin + " left join " + left_join, filterP, oPs, "aw.RRR_1", pageNo);
                // A query failure shows up in ErrInfo, not as an exception, so it is checked
                // before the rows are read.
                if (ErrInfo.ErrDescription != "")
                {
                    return false;
                }
                this._GetListFromRs(rs);
            }
            catch (Exception ex)
            {
                // Any exception is recorded in the error info and reported to the caller as false.
                SetErr(ex);
                return false;
            }
            return true;
        }


    }
}
