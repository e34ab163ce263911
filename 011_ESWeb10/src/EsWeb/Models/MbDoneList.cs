/*
 * Pages through one user's done items for a single task from the ES_v_Done view, 20 rows per page,
 * sorted by ComDate. Init registers the view's columns with the DBQry base. The state constructor
 * also connects and keeps the state for the helper repositories used in searches. GetPage sets
 * sorting and the task and user filters, then uses base paging. When search text is given it
 * builds its own query in _SelectByFilter, joining ES_RepCase and any content tables named in the
 * template's index description.
 */
using System;
using System.Web;
using CLDBCommon;


namespace EsWeb.Models
{
    public class MbDoneList : DBQry
    {
        #region 成员变量
        /// <summary>
        /// Only set by the state constructor; _SelectByFilter connects its repositories with it.
        /// </summary>
        private CESTypeConnState m_oSt;
        private int m_iTaskId;
        #endregion
        #region 属性

        private void Init()
        {
            SetTableName("ES_v_Done", "", "");
            AddField("RcId", "", ESDataTypes.adWChar, "", "ES_v_Done");
            AddField("WiId", "", ESDataTypes.adWChar, "", "ES_v_Done");
            AddField("PiId", "", ESDataTypes.adWChar, "", "ES_v_Done");
            AddField("TaskId", "", ESDataTypes.adSmallInt, "", "ES_v_Done");
            AddField("WiDesc", "", ESDataTypes.adWChar, "", "ES_v_Done");
            AddField("State1", "", ESDataTypes.adSmallInt, "", "ES_v_Done");
            AddField("ComDate", "", ESDataTypes.adDate, "", "ES_v_Done");
            AddField("ComBy", "", ESDataTypes.adSmallInt, "", "ES_v_Done");
            AddField("RtId", "", ESDataTypes.adWChar, "", "ES_v_Done");
            AddField("RtName", "", ESDataTypes.adWChar, "", "ES_v_Done");
            AddField("TaskName", "", ESDataTypes.adWChar, "", "ES_v_Done");
            AddField("IfReadOnly", "", ESDataTypes.adSmallInt, "", "ES_v_Done");
            AddField("IsFirst", "", ESDataTypes.adSmallInt, "", "ES_v_Done");
            AddField("LstFiller", "", ESDataTypes.adSmallInt, "", "ES_v_Done");
            AddField("_del", "", ESDataTypes.adSmallInt, "", "ES_v_Done");
            AddField("CanWatchWfProc", "", ESDataTypes.adSmallInt, "", "ES_v_Done");
            AddField("_todoUserCanDel", "", ESDataTypes.adSmallInt, "", "ES_v_Done");
            AddField("_lockState", "", ESDataTypes.adSmallInt, "", "ES_v_Done");
            AddField("_lockDeleteState", "", ESDataTypes.adSmallInt, "", "ES_v_Done");
            AddField("_procState", "", ESDataTypes.adSmallInt, "", "ES_v_Done");
        }
        /// <summary>
        /// 默认构造函数,调用此函数前无法设置Source.
        /// </summary>
        public MbDoneList()
        {
            Init();
        }

        public MbDoneList(CESTypeConnState st)
            : this()
        {
            Connect(st);
            m_oSt = st;
        }

        public int TaskId
        {
            get
            {
                return m_iTaskId;
            }
        }
        #endregion

        #region  成员函数
        public bool GetPage(int taskId, int userId, int pageNo, string filter,string rtId)
        {
            // Stored so TaskId reports the task of the last request.
            this.m_iTaskId = taskId;

            ReSetPageNo();
            PageSize = 20;

            // 加入排序字段
            SetOrderFld("ComDate", true);

            // 加入任务条件
            SetFilter("TaskId", taskId);

            // 只能看到自己的已办
            SetFilter("ComBy", userId);

            // A null filter also takes the search path, because only the empty string is excluded.
            // The search path rebuilds the task and user conditions in its own where clause.
            if (filter != "")
                return _SelectByFilter(taskId, userId, rtId, filter, pageNo);
          
            return this.GetPage(pageNo);
        }

        /// <summary>
        /// 进行增加了过滤条件的检索
        /// </summary>
        private bool _SelectByFilter(int taskId, int userId,string rtId, string filter, int pageNo)
        {
            // Doubles single quotes so the text stays inside the N'%...%' literals built below.
            if (filter != null)
                filter = filter.Replace("'", "''");

            //1. 取标题索引内容，如果含有内容表名，则需要联合检索
            cTmpRepo tmpRepo = new cTmpRepo();
            tmpRepo.Connect(m_oSt);
            // The template for rtId; an IndexSpec containing "<T" marks an index taken from
            // content tables.
            cTmp tmp = tmpRepo.GetOne(rtId, CESEnum_KeyName.esByRt);

            string flds = FldNames(EnumFldPrefix.none);
            string tbls = "ES_v_Done,ES_RepCase";
            string dtName = "";
            string where1 = "";
            string nameJoin = "";

            if (tmp.IndexSpec.IndexOf("<T") > -1)//内容表
            {
                // 1.1 找出包含最初索引内容的所有内容表
                ESRtFieldRepo fieldRepo = new ESRtFieldRepo();
                fieldRepo.Connect(m_oSt);
                ESRtFields fields = fieldRepo.GetAllFldsInTmp(rtId);
                string realName = "";
                foreach (ESRtField field in fields)
                {
                    realName = SqlHelper.RemoveBrackets(field.RealName,m_oSt.dbmsType);
                    // A field counts when "DtName.RealName" appears in the template's IndexDesc,
                    // with brackets removed from RealName for the DBMS.
                    if (tmp.IndexDesc.IndexOf(field.DtName + "." + realName) > -1)
                    {
                        dtName = field.DtName;
                        // Wrapping both sides in commas matches whole table names only. E.g. with
                        // tbls "ES_v_Done,ES_RepCase,T1_wi", dtName T1 is found and not added
                        // twice.
                        if (("," + tbls + ",").IndexOf("," + dtName + "_wi,") < 0)
                        {
                            tbls = tbls + "," + dtName + "_wi";
                            // Each content table joins the view through its ExcelServerRcId
                            // column.
                            nameJoin = nameJoin + " and ES_v_Done.RcId = " + dtName + "_wi.ExcelServerRcId";
                        }
                        if (where1 == "")
                            where1 = dtName + "_wi."+realName+" like N'%" + filter + "%' ";
                        else
                            where1 = where1 + "or " + dtName + "_wi."+realName+" like N'%" + filter + "%' ";
                    }
                }
            }
            
            // The report description is always searched and ORed with any matching content
            // columns.
            if (where1 != "")
                where1 = where1 + "or ES_RepCase.rcDesc like N'%" + filter + "%' ";
            else
                where1 = where1 + "ES_RepCase.rcDesc like N'%" + filter + "%'";

            // E.g. taskId 3, userId 7, filter abc and no content tables give "TaskId =3 and ComBy
            // =7 and ES_v_Done.RcId = ES_RepCase.RcId and (ES_RepCase.rcDesc like N'%abc%')".
            string where = "TaskId =" + taskId + " and ComBy =" + userId + nameJoin + " and ES_v_Done.RcId = ES_RepCase.RcId and (";
                where = where +  where1;
            where = where + ")";
            string sOrderFlds = "ComDate";
            var parms = new CLDBCommon.cESParams();
            try
            {
                this.ReSetPageNo();
                var rs = this.GetRs(flds, tbls, where, parms, sOrderFlds, pageNo, true);
                // A non-empty error description from GetRs means the query failed, so the list is
                // not filled.
                if (this.ErrInfo.ErrDescription != "")
                    return false;
                this._GetListFromRs(rs, false, 0, false);

                return true;
            }
            catch (Exception ex)
            {
                // Exceptions are recorded on the object and reported as false, not rethrown.
                this.SetErr(ex);
                return false;
            }
        }
        #endregion


    }
}
