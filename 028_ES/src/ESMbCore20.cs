/*
 * Lists electronic-form records (ES_RepCase rows plus their detail tables) one page at a time, and
 * proposes the next free function number. GetRepcases normalizes the page and filter and then
 * calls GetRepcasesBase. GetRepcasesBase has MakeFldAndTblForSel collect select fields, table
 * aliases and keyword conditions for each configured list item through ProcAdvSysVar and
 * ProcAdvMbItem, which rely on MakeWhereForItem and MakeWhereForFields. It then builds either a
 * normal-record query or a union of work-item queries and passes it to the SqlHelper paging
 * helpers. Failures are recorded in the inherited m_err/ErrInfo state rather than thrown, so
 * callers must check ErrInfo after each call.
 */
using System; 
using System.Data; 
using System.Text; 
using System.Collections.Generic; 
using System.Collections; 
using CLDBCommon; 
using System.Linq;


public class ESMbCore20 : BOSet
{
    /// <summary>
    /// Key passed in as the constructor's second argument; it is only stored here.
    /// </summary>
    private string localDbKey;
    /// <summary>
    /// Repository built on the same connection state that the constructor connects with.
    /// </summary>
    private MbFuncInfoRepository funcInfoRepo;
    private MbInventoryListRepository inventoryListRepo;

    public ESMbCore20()
    { }

    /// <summary>
    /// Connects with empty second and third arguments, keeps c as localDbKey, and builds both
    /// repositories on the same connection state b; the inventory repository gets false as its
    /// second argument.
    /// </summary>
    public ESMbCore20(CESTypeConnState b, string c)
        : this()
    {
        this.Connect(b, "", "");
        this.localDbKey = c;
        this.funcInfoRepo = new MbFuncInfoRepository(b);
        this.inventoryListRepo = new MbInventoryListRepository(b, false);
    }

    
    /// <summary>
    /// 获取推荐使用的功能号
    /// </summary>
    /// <returns></returns>
    public string RecommandNo()
    {
        // Default returned when ES_MbFunc has no rows, when the maximum is null or empty, or when
        // the maximum does not end in a digit.
        string recommendNo = "FN001";
        try
        {
            // Clears the previous error so that ErrInfo reflects only this call.
            m_err.Reset();
            cESParams parms = new cESParams();
            // max() compares FuncNo as text, so the result is the greatest string, not the
            // greatest numeric suffix.
            string sql = "select max(FuncNo) from ES_MbFunc";
            IESRecordset rs = m_oDba.ExecQuery(sql, parms);
            if (rs.eof) { return recommendNo; }
            string maxFuncNo = rs.get_fieldsText(0);
            if (string.IsNullOrEmpty(maxFuncNo)) { return recommendNo; }
            
            // Scans from the end while the characters are digits; index stops on the last
            // non-digit, or at -1 if every character is a digit. For "FN009" it stops at 1, on
            // 'N'.
            int index = 0, len = maxFuncNo.Length, i = 0;
            for (index = len - 1; index >= 0; index--)
            {
                if (!int.TryParse(maxFuncNo.Substring(index, 1), out i)) { break; }
            }
            // index equals len-1 only when the final character is not a digit, so there is no
            // number to increment.
            if (index >= len - 1) { return recommendNo; }
            string strNewNum = maxFuncNo.Substring(index + 1);
            int.TryParse(strNewNum, out i);
            i++;
            // Keeps the old width with leading zeros but lets it grow on carry: "009" becomes
            // "010", while "999" becomes "1000" and the result is "FN1000".
            int newLen = Math.Max(strNewNum.Length, i.ToString().Length);
            strNewNum = i.ToString();
            strNewNum = strNewNum.PadLeft(newLen, '0');
            
            recommendNo = "";
            // The prefix is skipped when the whole value was numeric, so a maximum of "123" yields
            // "124".
            if (index >= 0)
            {
                recommendNo = maxFuncNo.Substring(0, index + 1);
            }
            recommendNo += strNewNum;
        }
        catch (System.Runtime.InteropServices.COMException e)
        {
            // COM errors keep their own code; on either error the value built so far is returned.
            m_err.SetError(e, -1, CESEnum_ErrType.Undefined);
        }
        catch (System.Exception ec)
        {
            // Any other failure is recorded as custom error 20903 with the exception message.
            m_err.SetError(20903, ec.Message, "", CESEnum_ErrType.Customed);
        }
        return recommendNo;
    }

    /// <summary>
    /// 获取电子表单中的所有记录。
    /// </summary>
    /// <param name="filter">用户输入的查询条件</param>
    /// <param name="oFormList">电子表单的定义</param>
    /// <param name="showTodoWi">只显示待办工作项？（List模式）</param>
    /// <param name="rsSysFldNum">主记录集中包含的系统字段数</param>
    /// <param name="totalPage">总页数</param>
    /// <param name="rowCount">总记录数</param>
    /// <returns></returns>
    public IESRecordset GetRepcases(MbInventoryList oFormList,
        CESTypeConnState st,
        string rtId, ESRtTables rttabs,
        ref int page, string filter,
        bool showTodoWi,
        ref int rsSysFldNum, 
        ref int totalPage, ref int rowCount,
        int kMbPageSize = 20, List<FilterModel> filterList = null)
    {
        // Pages are 1-based, so anything below 1 is raised to the first page.
        if (page < 1) { page = 1; }
        int recordCount = 0;

        string sFilter = filter;
        // Any non-empty filter without a leading "=" is treated as fuzzy and wrapped as
        // "%filter%"; a leading "=" asks for an exact match and is passed through unchanged.
        if (!String.IsNullOrEmpty(sFilter) && !sFilter.StartsWith("=")) { sFilter = "%" + sFilter + "%"; }
        
        //取得满足用户条件的记录
        IESRecordset rs = GetRepcasesBase(oFormList, st, rtId, rttabs, page, kMbPageSize, sFilter, showTodoWi, ref recordCount, ref rsSysFldNum, 0, filterList);
        // GetRepcasesBase signals failure through ErrInfo. It can also return null without setting
        // an error, such as when no tables are given, and that case continues with a record count
        // of 0.
        if (ErrInfo.ErrNumber != 0)
        {
            return null;
        }

        //计算总页数
        int iTotalPage = recordCount / kMbPageSize + ((recordCount % kMbPageSize) > 0 ? 1 : 0);
        int iPage = page;
        if (iPage < 1) { iPage = 1; }
        // Clamps to the last page. When there are no records iTotalPage is 0, so page ends as 0
        // even after the earlier raise to 1.
        if (iPage > iTotalPage) { iPage = iTotalPage; }
        page = iPage;
        totalPage = iTotalPage;
        rowCount = recordCount;
        return rs;
    }

    #region 电子表单功能新增

    /// <summary>
    /// 取得满足用户条件的记录
    /// </summary>
    /// <param name="oFormList"></param>
    /// <param name="rsSysFldNum">主记录集中包含的系统字段数</param>
    /// <param name="page"></param>
    /// <param name="filter"></param>
    /// <param name="recordCount">总的记录数目</param>
    /// <returns></returns>
    private IESRecordset GetRepcasesBase(MbInventoryList oFormList, CESTypeConnState st,
        string rtId, ESRtTables rttabs, int page, int pageSize,
        string filter, bool showTodoWi, ref int recordCount, ref int rsSysFldNum, 
        int forceUserId = 0, List<FilterModel> filterList = null)
    {
        try
        {
            m_err.Reset();

            // Counts the six leading system columns every query returns (_rcId, _wiId, _upd, _del,
            // _undo, _canWatchWfProc); sort columns added later raise this count.
            rsSysFldNum = 6;

            // A nonzero forceUserId replaces the login user in the delete, undo and to-do
            // conditions. The permission subquery below still uses st.loginInfo.userId.
            int userId = forceUserId;
            if (userId == 0)
            {
                userId = m_oConnState.loginInfo.userId;
            }

            string rtIdToShow = rtId;   //要显示的表单类型
            ESRtTables rttabs_ = rttabs;

            // Without any table definitions nothing can be selected; null is returned without
            // setting an error.
            if (rttabs_.Count == 0) { return null;}

            ESRtTable rttab_ = null;

            //构造查询条件
            string fldForSel = "", tblForSel = "", wFldForSel = "", wiFldForSel = "", wiWhere = "";
            string refNamesForSel = "", whereForSel_cond = "", fldIdsForSel = "";

            // Fills the select list, the alias lists and whereForSel_cond, the parenthesised OR of
            // keyword conditions, from the list definition.
            if (!MakeFldAndTblForSel(oFormList, rtId,
                filter, showTodoWi, rttabs_,
                ref fldForSel, ref whereForSel_cond, ref refNamesForSel,
                ref wFldForSel, ref wiFldForSel, ref fldIdsForSel,
                ref rttab_, filterList))
            {
                return null;
            }

            // The main table alias "rep" is fixed here; later steps splice joins in right after
            // this text.
            tblForSel = "ES_RepCase rep";
            string whereForSel = "";
            // Normal mode lists records in state 1. To-do mode joins work items that are waiting
            // and whose wiType is at most 2.
            if(showTodoWi==false)
            {
                whereForSel = " rep.state = 1";
            }
            else
            {
                tblForSel += ", ES_WorkItem wi";
                whereForSel = " wi.rcId = rep.rcId";
                whereForSel += " AND wi.state = " + (int)CESEnum_wiState.wiState_Wait;
                whereForSel += " AND wi.wiType <= 2";
            }

            if (!string.IsNullOrEmpty(refNamesForSel))
            {
                // Ties each detail alias dtN to the main record through its system rcId column. In
                // to-do mode it also ties the alias to the work item, in wiWhere, which is used
                // only by the first union part.
                foreach (string item in refNamesForSel.Split(','))
                {
                    Pubfunc.f_appItemToList(item + "." + DBPub.GetSysFldName(CESEnum_SysFld.sysRcId) + "=rep.rcId",
                        ref whereForSel, " AND ");
                    if (showTodoWi==true)
                    {
                        Pubfunc.f_appItemToList(item + "." + DBPub.GetSysFldName(CESEnum_SysFld.sysWiId) + "=wi.wiId",
                            ref wiWhere, " AND ");
                    }
                }
            }
            else
            {
                // When no list item resolved to a table, the first table is used as the fallback.
                rttab_ = rttabs_.Item(0);
            }

            if (!string.IsNullOrEmpty(rtIdToShow))
            {
                // rtId is placed inside quotes, so EscapeSqlText doubles any single quote first.
                Pubfunc.f_appItemToList("rep.rtId='" + EscapeSqlText(rtIdToShow) + "'", ref whereForSel, " AND ");
            }

            if (!string.IsNullOrEmpty(whereForSel_cond))
            {
                // The keyword condition arrives already parenthesised, so AND-ing it here keeps
                // its internal ORs grouped; any _replaceWi marker is dropped for the main tables.
                whereForSel = whereForSel + " AND " + whereForSel_cond.Replace("_replaceWi", "");
            }

            // 强制只显示没有删除的项目
            Pubfunc.f_appItemToList("rep.HidState=0", ref whereForSel, " AND ");

            
            string sql = "", orderExp = "";
            #region 执行查询并取得结果
            {
                StringBuilder s = new StringBuilder();
                bool bWithRepTabFld = false;
                string fld1 = "", tbl1 = "", where1 = "";
                string showAllRcIdUserCond = "", subWhere_ForWhere = "";
                #region 准备公共语句段

                // Normal mode: joins a per-user permission subquery aliased #t, whose u, d, e, p
                // and wfProc columns drive the flag columns.
                if (showTodoWi == false)
                {
                    #region 非Wiist的公共语句段

                    ESRtTable rttab = rttabs_.Item(0);
                    string subSql = "";

                    // For logWxMp logins with an openId, the permission subquery is built inline:
                    // only records of this form type in state 1 that carry this openId, each
                    // granting u, d, e and p as 1 and both lock values as 0.
                    if (m_oConnState.loginInfo.loginType == CESEnum_LoginType.logWxMp && m_oConnState.loginInfo.openId != null)
                    {
                        // 只查用户创建的记录
                        subSql = "select RcId, 1 as u, 1 as d, 1 as e, 1 as p, 0 as lock, 0 as unlock from ES_RepCase where RtId = '" 
                                                          + EscapeSqlText(rtId) + "' and State = 1 AND OpenId = '" + EscapeSqlText(m_oConnState.loginInfo.openId) +"'";
                    }
                    else 
                    {
                        // PC H5模式下才支持高级查询和自定义查询
                        bWithRepTabFld = rttab.Style == CESEnum_TabStyle.simple;

                        // 查看全部记录时的条件
                        cGetData oGetData = new cGetData();
                        oGetData.Connect(st, "", "");

                        // Returns the subquery of record ids the user may see, and fills
                        // subWhere_ForWhere with a condition form of the same restriction.
                        showAllRcIdUserCond = oGetData.GetWhereForAllrcIdByUser_(rttabs_, rttab.Name, st.loginInfo.userId,
                            ref subWhere_ForWhere, bWithRepTabFld);
                        subSql = showAllRcIdUserCond;
                    }
                    // Without a permission subquery no record may be shown, so null is returned
                    // without an error.
                    if (string.IsNullOrEmpty(subSql))
                    {
                        return null;
                    }
                    // _rcId and _wiId join the main select list now; s is then reused for the flag
                    // columns, which are attached later to fld1 or to fldForSel.
                    s.Append("rep.rcId as _rcId, ");
                    s.Append("rep.wiId as _wiId ");
                    Pubfunc.f_appItemToList(s.ToString(), ref fldForSel, ",");
                    s.Clear();

                    // _upd is 1 when #t grants u, the record is not in a workflow (empty wiId) and
                    // lockState is 0, 3 or 4. _del also allows a workflow record whose first work
                    // item (IsFirst=2) was last filled by userId, and it checks lockDeleteState as
                    // well. _undo is 1 for a workflow record last filled by userId.
                    s.Append(string.Format("case when {0}.u=1 and rep.wiId='' and rep.lockState in (0,3,4) then 1 else 0 end as _upd, ",
                        SqlHelper.AddSquareBrackets("#t", st.dbmsType)));
                    s.Append(string.Format("case when {0}.d=1 and (rep.wiId='' or (rep.wiId<>'' and wi.IsFirst=2 and rep.lstFiller={1})) and rep.lockState in (0,3,4) and rep.lockDeleteState in (0,3,4) then 1 else 0 end as _del, ",
                        SqlHelper.AddSquareBrackets("#t", st.dbmsType),
                        userId));
                    s.Append(string.Format("case when rep.wiId<>'' and rep.lstfiller={0} and rep.lockState in (0,3,4) then 1 else 0 end as _undo, ",
                        userId));
                    s.Append(string.Format("{0}.wfProc as _canWatchWfProc",
                        SqlHelper.AddSquareBrackets("#t", st.dbmsType)));

                    // A left join keeps records without a work item; wi.IsFirst in the _del
                    // expression reads null for them.
                    tblForSel += " left join es_workItem wi on rep.wiId=wi.wiId";

                    // 排序字段
                    int sysFldNum = 0;
                    // GetSQLOrderBy appends its sort columns to fldForSel and reports how many it
                    // added, which counts as further system fields.
                    orderExp = rttab.GetSQLOrderBy("dt" + rttab.Id, ref fldForSel, ref sysFldNum);
                    rsSysFldNum = rsSysFldNum + sysFldNum;
                    if (!string.IsNullOrEmpty(orderExp))
                    {
                        orderExp += ",";
                        // The sort expression refers to the first table's alias, so that table is
                        // joined and tied to rep unless an item already added it.
                        if (!wFldForSel.Contains(rttab.RefName + " as dt" + rttab.Id))
                        {
                            Pubfunc.f_appItemToList(rttab.RefName + " as dt" + rttab.Id + " ", ref wFldForSel, ",", true);
                            Pubfunc.f_appItemToList("dt" + rttab.Id + "." + DBPub.GetSysFldName(CESEnum_SysFld.sysRcId) + "=rep.rcId",
                                ref whereForSel, " AND ", true);
                        }
                    }
                    // _rcId desc always ends the order, so rows with equal sort values come newest
                    // first.
                    orderExp += " _rcId desc";

                    #region 视图的时候,将要用到的附表连接进去
                    // Turns non-simple detail tables from comma joins into left joins so that
                    // records without detail rows still appear. For "T as dt5 " where table 5 is
                    // not simple, " left join T as dt5 on dt5.<rcId>=rep.rcId" is spliced in, and
                    // its equality and its list entry are removed.
                    if (tblForSel.StartsWith("ES_RepCase rep"))
                    {
                        string sSubDt = "";
                        foreach (string item in wFldForSel.Split(','))
                        {
                            var regex = System.Text.RegularExpressions.Regex.Match(item.Trim(), @"as dt(\d+)$");
                            if (regex.Success)
                            {
                                int id = int.Parse(regex.Result("$1"));
                                ESRtTable theTab = rttabs_.ItemById(id);
                                if (theTab != null && theTab.Style != CESEnum_TabStyle.simple)
                                {
                                    string where1_add1 = "dt" + id + "." + DBPub.GetSysFldName(CESEnum_SysFld.sysRcId) + "=rep.rcId";
                                    sSubDt += " left join " + item + " on " + where1_add1 + " ";
                                    Pubfunc.f_removeItemFromList(where1_add1, ref whereForSel, " AND ");
                                    Pubfunc.f_removeItemFromList(item, ref wFldForSel, ",");
                                }
                            }
                        }

                        if (!string.IsNullOrEmpty(sSubDt))
                        {
                            // Inserts the left joins directly after "ES_RepCase rep", ahead of the
                            // work-item join already in tblForSel.
                            tblForSel = "ES_RepCase rep" + sSubDt + tblForSel.Substring("ES_RepCase rep".Length);
                        }
                    }

                    if (!string.IsNullOrEmpty(wFldForSel))
                    {
                        // Tables that were not moved into left joins stay comma-joined; their
                        // equality conditions remain in whereForSel.
                        tblForSel = tblForSel + "," + wFldForSel;
                    }
                    #endregion

                    #region 加上条件而构造出的高级过滤布局
                    // The advanced path produces two forms: fld1/tbl1/where1 is the full statement
                    // with #t and the flag columns, and the fldForSel/tblForSel/whereForSel pieces
                    // carry only a record-id restriction; both go to GetOnePageForLargeRc.
                    if (bWithRepTabFld)
                    {
                        fld1 = fldForSel + "," + s.ToString();
                        tbl1 = tblForSel + ",("
                                + showAllRcIdUserCond + ") as "
                                + SqlHelper.AddSquareBrackets("#t", st.dbmsType);
                        where1 = whereForSel;
                        Pubfunc.f_appItemToList(string.Format("rep.RcId={0}.RcId", SqlHelper.AddSquareBrackets("#t", st.dbmsType)),
                            ref where1, " and ");

                        // A condition form without " or " is reused directly after rewriting its
                        // ES_RepCase references to rep; otherwise, including when it is empty, the
                        // permission query is turned into a record-id subquery.
                        if (!string.IsNullOrEmpty(subWhere_ForWhere) && !subWhere_ForWhere.Contains(" or "))
                        {
                            subWhere_ForWhere = subWhere_ForWhere.Replace("=ES_RepCase.", "=rep.");
                            whereForSel = whereForSel + " and (" + subWhere_ForWhere + ")";
                        }
                        else
                        {
                            //构造子查询的where语句
                            string subWhere1 = showAllRcIdUserCond;
                            // Removes the one-page placeholder join "<<sql>>" and its _rcId
                            // condition so that the permission query can run on its own.
                            subWhere1 = subWhere1.Replace(
                                string.Format(", (<<sql>>) as {0}", SqlHelper.AddSquareBrackets("#onepagedt1", st.dbmsType)),
                                "");
                            subWhere1 = subWhere1.Replace(
                                string.Format("and ES_RepCase.RcId={0}._rcId", SqlHelper.AddSquareBrackets("#onepagedt1", st.dbmsType)),
                                "");
                            // For the aggregated form containing ",max(a.u)", everything before "
                            // from (" is replaced so that the subquery returns only a.RcId.
                            if (subWhere1.Contains(",max(a.u)"))
                            {
                                int pos = subWhere1.IndexOf(" from (");
                                if (pos > 0)
                                {
                                    subWhere1 = "select a.RcId " + subWhere1.Substring(pos);
                                }
                            }

                            tblForSel = tblForSel + ",(" + subWhere1 + ") as "
                                    + SqlHelper.AddSquareBrackets("#t_SubQryRcId", st.dbmsType);

                            Pubfunc.f_appItemToList(string.Format("rep.RcId={0}.RcId", SqlHelper.AddSquareBrackets("#t_SubQryRcId", st.dbmsType)),
                                ref whereForSel, " and ");
                        }
                    }
                    else
                    {
                        // Simple path: #t is joined by a plain comma and the flag columns go
                        // straight into the select list.
                        tblForSel = tblForSel + ",(" + subSql + ") AS "
                                + SqlHelper.AddSquareBrackets("#t", st.dbmsType);

                        whereForSel = whereForSel + string.Format(" AND rep.rcId={0}.rcId",
                            SqlHelper.AddSquareBrackets("#t", st.dbmsType));

                        fldForSel = fldForSel + "," + s.ToString();
                    }
                    #endregion

                    sql = "SELECT " + fldForSel + " FROM " + tblForSel + " WHERE " + whereForSel
                            + " ORDER BY " + orderExp;
                    #endregion
                }
                else
                {
                    #region Wiist时的公共语句段
                    // In to-do mode the flag columns are fixed at 0, so no update, delete, undo or
                    // workflow view is offered.
                    s.Append("wi.rcId as _rcId, ");
                    s.Append("wi.wiId as _wiId, ");
                    s.Append("0 as _upd, ");
                    s.Append("0 as _del, ");
                    s.Append("0 as _undo, ");
                    s.Append("0 as _canWatchWfProc");
                    Pubfunc.f_appItemToList(s.ToString(), ref fldForSel, ",");

                    //不查询todo表
                    string sel1 = "select " + fldForSel + " from " + tblForSel;
                    if (!string.IsNullOrEmpty(wiFldForSel))
                    {
                        sel1 = sel1 + "," + wiFldForSel;
                    }

                    sel1 = sel1 + " where " + whereForSel.Replace("_replaceWi", "_wi");
                    if (!string.IsNullOrEmpty(wiWhere))
                    {
                        sel1 = sel1 + " and " + wiWhere;
                    }
                    sel1 = sel1 + " and wi.state1 = " + 1 + " and wi.ComBy = " + userId;


                    // Second union part: the other work items, read from the regular tables,
                    // limited to those that have an ES_WiTodo row for userId.
                    string sel2 = "select " + fldForSel + " from " + tblForSel;
                    if (!string.IsNullOrEmpty(wFldForSel))
                    {
                        sel2 = sel2 + "," + wFldForSel;
                    }

                    sel2 = sel2 + " where " + whereForSel.Replace("_replaceWi","");
                    sel2 = sel2 + " and wi.state1 <> " + 1;


                    //userId的代办列表
                    sel2 = sel2 + " and exists (select 1 from ES_WiTodo a where a.wiId = wi.wiId and a.userId = " + userId + ")";

                    // The two parts are combined with union all and ordered newest work item
                    // first.
                    sql = "SELECT * FROM ( (" + sel1 + ") union all (" + sel2 + ") ) as dt";
                    orderExp = " _wiId desc";
                    sql = sql + " ORDER BY " + orderExp;

                    // The paging helper is then given the union as a derived table dt with no
                    // extra condition.
                    fldForSel = "*";
                    tblForSel = " ( (" + sel1 + ") union all (" + sel2 + ") ) as dt ";
                    whereForSel = "";

                    #endregion
                }
                #endregion

                #region 执行查询
                // 取得一页记录
                int wholeFoundCount = 0;
                IESRecordset _rs;
                // fld1 is set only on the advanced path; there the large-record helper receives
                // both the pieces and the full statement in sSql1.
                if (!string.IsNullOrEmpty(fld1))
                {
                    string sSql1 = "select " + fld1 + " from " + tbl1;
                    if (where1 != "")
                    {
                        sSql1 = sSql1 + " where " + where1;
                    }
                    sSql1 = sSql1 + " order by " + orderExp;
                    // Both helpers update wholeFoundCount and recordCount by reference. page is
                    // this method's own copy, so any change the helper makes to it does not reach
                    // GetRepcases, which clamps it again.
                    _rs = SqlHelper.GetOnePageForLargeRc(m_oDba,
                        pageSize,
                        ref page,
                        ref wholeFoundCount, ref recordCount,
                        fldForSel, tblForSel, whereForSel,
                        orderExp, null,
                        false, st.dbMajorVersion,
                        sSql1);
                }
                else
                {
                    _rs = SqlHelper.GetOnePage(m_oDba,
                        pageSize,
                        ref page,
                        ref wholeFoundCount, ref recordCount,
                        fldForSel, tblForSel, whereForSel,
                        orderExp, null,
                        st.dbMajorVersion,
                        false, false);
                }

                return _rs;
                #endregion
            }
            #endregion
        }
        catch (Exception e)
        {
            // Every exception, including unknown system variables, operators and field ids, is
            // turned into an ErrInfo message with a null result.
            ErrInfo.SetError(e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// 根据查询条件，构造查询语句段供调用者拼接
    /// </summary>
    /// <param name="oFormList"></param>
    /// <param name="rtId"></param>
    /// <param name="filter"></param>
    /// <param name="isWiist"></param>
    /// <param name="rttabs"></param>
    /// <param name="fldForSel"></param>
    /// <param name="hintForSel"></param>
    /// <param name="refNamesForSel"></param>
    /// <param name="wFldForSel"></param>
    /// <param name="wiFldForSel"></param>
    /// <param name="fldIdsForSel"></param>
    /// <param name="rtTable"></param>
    /// <param name="filterList"></param>
    private bool MakeFldAndTblForSel(MbInventoryList oFormList, string rtId, string filter, bool isWiist, ESRtTables rttabs,
                ref string fldForSel,  //例如：field1 as f1,field2 as f2,...
                ref string hintForSel,
                ref string refNamesForSel, //例如：dt1,dt2,...
                ref string wFldForSel, //例如：tbl1 as dt1,tbl2 as dt2,...
                ref string wiFldForSel,
                ref string fldIdsForSel,
                ref ESRtTable rtTable,
                List<FilterModel> filterList = null)
    {
        // Maps the supported sysVar names to their select expressions. SysFillDay is formatted as
        // a date without time: to_char outside MsSql, convert style 120 on MsSql.
        var refMainForSel = new System.Collections.Hashtable();
        string[] kSysVars;
        string[] kSysModels;
        kSysVars = new string[] { "sysVar.SysRcDesc", "sysVar.SysFillTime", "sysVar.SysFillDay" };
        if (!(m_oDba.DBMSType == CLDBCommon.DBMSTypes.MsSql))
        {
            kSysModels = new string[] { "rep.RcDesc as SysRcDesc ", "rep.FillDate as SysFillTime", "to_char(FillDate,'yyyy-MM-dd') as SysFillDay" };
        }
        else
        {
            kSysModels = new string[] { "rep.RcDesc as SysRcDesc ", "rep.FillDate as SysFillTime", "convert(nvarchar(10), FillDate, 120) as SysFillDay" };
        }
        for (int i = 0; i <= kSysVars.Length - 1; i++)
        {
            refMainForSel.Add(kSysVars[i], kSysModels[i]);
        }
        // In the advanced layout only sysVar entries and isField items contribute; items of any
        // other show type are ignored.
        if (oFormList.ShowType == Enum_MbInventoryShowType.Adv)
        {
            foreach (MbInventoryItemAdv si in oFormList.ItemAdvs)
            {
                if (si.SysVar.StartsWith("sysVar."))
                {
                    ProcAdvSysVar(filter, si.SysVar, 
                        ref refMainForSel, 
                        ref fldForSel, ref hintForSel);
                }
                else if (si.ShowType == Enum_MbInventoryItemAdvShowType.isField)
                {
                    ProcAdvMbItem(si.TabId, si.FldId, filter, isWiist, rttabs,
                        ref fldForSel, ref hintForSel, ref refNamesForSel, ref wFldForSel, ref wiFldForSel, ref fldIdsForSel,
                        ref rtTable, 
                        filterList);
                }
            }
            // Parenthesises the OR-ed keyword conditions so that the caller can AND them safely.
            if (!string.IsNullOrEmpty(hintForSel))
            {
                hintForSel = "(" + hintForSel + ")";
            }
            return true;
        }

        // Normal layout: each list item first, then the title, icon and location fields, which are
        // looked up in the first simple-style table.
        foreach (MbInventoryItem ci in oFormList.Items)
        {
            ProcAdvMbItem(ci.TabId, ci.FldId, filter, isWiist, rttabs,
                ref fldForSel, ref hintForSel, ref refNamesForSel, ref wFldForSel, ref wiFldForSel, ref fldIdsForSel,
                ref rtTable, 
                filterList);
        }
        var tablesToCheck = rttabs
                    .Where(f => f.Style == CESEnum_TabStyle.simple);
        ESRtTable checkedTable = tablesToCheck.FirstOrDefault();

        // Each of these fields is added only when its id is positive and a simple-style table
        // exists.
        if (oFormList.TitleFldId > 0)
        {
            if (checkedTable != null)
            {
                ProcAdvMbItem(checkedTable.Id, oFormList.TitleFldId, filter, isWiist, rttabs,
                    ref fldForSel, ref hintForSel, ref refNamesForSel, ref wFldForSel, ref wiFldForSel, ref fldIdsForSel,
                    ref rtTable, 
                    filterList);
            }
        }
        if (oFormList.IconFldId > 0)
        {
            if (checkedTable != null)
            {
                ProcAdvMbItem(checkedTable.Id, oFormList.IconFldId, filter, isWiist, rttabs,
                    ref fldForSel, ref hintForSel, ref refNamesForSel, ref wFldForSel, ref wiFldForSel, ref fldIdsForSel,
                    ref rtTable, 
                    filterList);
            }
        }
        if (oFormList.LocFldId > 0)
        {
            if (checkedTable != null)
            {
                ProcAdvMbItem(checkedTable.Id, oFormList.LocFldId, filter, isWiist, rttabs,
                    ref fldForSel, ref hintForSel, ref refNamesForSel, ref wFldForSel, ref wiFldForSel, ref fldIdsForSel,
                    ref rtTable, 
                    filterList);
            }
        }
        if (!string.IsNullOrEmpty(hintForSel))
        {
            hintForSel = "(" + hintForSel + ")";
        }
        // Both exits return true; failures surface as exceptions that GetRepcasesBase catches.
        return true;
    }

    /// <summary>
    /// Adds the select expression for one system variable, throwing for names missing from the map,
    /// with the name put into the message. A keyword filter is applied only to SysRcDesc, as a
    /// rep.RcDesc match OR-ed into the hint.
    /// </summary>
    private void ProcAdvSysVar(string filter, string sysVar,
        ref System.Collections.Hashtable refMainForSel,
        ref string fldForSel,
        ref string hintForSel)
    {
        string tmpWhereForSel;
        if (!refMainForSel.ContainsKey(sysVar))
        {
            throw new Exception(this.m_err.GetErrMsg("不支持的系统变量 @", 
                sysVar));
        }

        Pubfunc.f_appItemToList(refMainForSel[sysVar].ToString(), ref fldForSel, ",");
        if (!string.IsNullOrEmpty(filter) && sysVar == "sysVar.SysRcDesc")
        {
            tmpWhereForSel = SqlHelper.MakeFldLike("rep.RcDesc", filter, m_oConnState.dbmsType);
            if (!string.IsNullOrEmpty(tmpWhereForSel))
            {
                Pubfunc.f_appItemToList(tmpWhereForSel, ref hintForSel, " OR ");
            }
        }
    }

    private void ProcAdvMbItem(int tabId, int fldId, string filter, bool isWiist, ESRtTables rttabs,
        ref string fldForSel, 
        ref string hintForSel,
        ref string refNamesForSel,
        ref string wFldForSel,
        ref string wiFldForSel,
        ref string fldIdsForSel, 
        ref ESRtTable rtTable, 
        List<FilterModel> filterList)
    {
        // The field is selected under the alias F plus its id: field 12 gives "F12", and "12" goes
        // into fldIdsForSel.
        string name = "F" + fldId;
        ESRtField rttabfld = null;
        FindFldById(rttabs, tabId, fldId,
            ref rtTable, ref rttabfld);
        // Fields or tables that cannot be resolved are skipped without an error.
        if (rttabfld == null)
        {
            return;
        }
        // Each table gets the alias dt plus its table id, and that alias is shared by all of its
        // fields.
        string refname = "dt" + rtTable.Id;
        Pubfunc.f_appItemToList(FldForSelName(refname, rttabfld.RealName, name, rttabfld.SpecialBaseType),
            ref fldForSel, ",");
        Pubfunc.f_appItemToList(rtTable.RefName + " as " + refname + " ",
            ref wFldForSel, ",");
        if (isWiist)
        {
            Pubfunc.f_appItemToList(
                rtTable.Name + "_wi" + " as " + refname + " ",
                ref wiFldForSel,
                ",");
        }
        // Conditions are built only the first time a table's alias appears, because they already
        // cover every searchable field of that table; the alias is recorded only at the end of
        // this method.
        if (!Pubfunc.ItemExists(refname, refNamesForSel, ","))
        {
            if (!string.IsNullOrEmpty(filter))
            {
                // A filter containing a double quote loses all its spaces and quotes, so "%\"ab
                // cd\"%" becomes "%abcd%", a single keyword.
                if (filter.Contains("\""))
                {
                    filter = filter.Replace(" ", "").Replace("\"", "");
                }
                // A fuzzy filter with several words is split on spaces, and each word is matched
                // separately and OR-ed: "%red car%" gives "%red%" OR "%car%".
                if (filter.Contains(" ") && !filter.StartsWith("="))
                {
                    foreach (string f in filter.Trim('%')
                        .Split(' '))
                    {
                        if (f.Trim() != "")
                        {
                            string whereForItem = MakeWhereForItem(rtTable,
                                "%" + f.Trim() + "%", refname);
                            Pubfunc.f_appItemToList(whereForItem, ref hintForSel, " OR ");
                        }
                    }
                }
                else
                {
                    string whereForItem = MakeWhereForItem(rtTable, filter, refname);
                    Pubfunc.f_appItemToList(whereForItem, ref hintForSel, " OR ");
                }
            }
            // Structured filters are added with AND, and only when at least one entry names a
            // field.
            if (filterList != null)
            {
                if (filterList.Where(fi => !string.IsNullOrWhiteSpace(fi.fid)).Count() > 0)
                {
                    string whereForFilter = MakeWhereForItem(rtTable, filterList, refname);
                    Pubfunc.f_appItemToList(whereForFilter, ref hintForSel, " AND ");
                }
            }
        }
        Pubfunc.f_appItemToList(refname, ref refNamesForSel, ",");
        Pubfunc.f_appItemToList(name.Substring(1), ref fldIdsForSel, ",");
    }

    /// <summary>
    /// Interprets one filter string: a leading "=" means exact, otherwise the match is fuzzy with
    /// the % signs trimmed, and a fully quoted phrase stays whole. Several words are AND-ed when
    /// fuzzy (every word must match) and OR-ed when exact: "=a b" gives the a condition OR the b
    /// condition, wrapped in parentheses.
    /// </summary>
    private string MakeWhereForItem(ESRtTable rttab, string filter, string refname)
    {
        if (string.IsNullOrEmpty(filter)) { return ""; }
        string retVal = "";
        string filter1 = filter;
        // 默认是模糊查询
        bool bFilter2 = true;
        if (filter1.StartsWith("="))
        {
            bFilter2 = false;
            filter1 = filter1.Substring(1);
        }
        if (bFilter2)
        {
            filter1 = filter1.Trim('%');
        }
        bool bFindKeyWordWithQuote = false;
        if (filter1.StartsWith("\"") && filter1.EndsWith("\""))
        {
            bFindKeyWordWithQuote = true;
            filter1 = filter1.Trim('"');
        }
        filter1 = filter1.Trim();
        // A filter that is empty once its markers are trimmed produces no condition.
        if (string.IsNullOrEmpty(filter1))
        {
            return "";
        }

        string[] thefilters = filter1.Split(' ');
        if (bFindKeyWordWithQuote || thefilters.Length == 1)
        {
            if (bFilter2)
            {
                filter1 = "%" + filter1 + "%";
            }
            else
            {
                filter1 = "=" + filter1;
            }
            retVal = MakeWhereForFields(rttab, filter1, refname);
        }
        else
        {
            for (int i = 0; i < thefilters.Length; i++)
            {
                string theFilter = thefilters[i].Trim();
                if (!string.IsNullOrEmpty(theFilter))
                {
                    if (bFilter2)
                    {
                        theFilter = "%" + theFilter + "%";
                    }
                    else
                    {
                        theFilter = "=" + theFilter;
                    }
                    if (bFilter2)
                    {
                        Pubfunc.f_appItemToList(MakeWhereForFields(rttab, theFilter, refname), ref retVal, " and ");
                    }
                    else
                    {
                        Pubfunc.f_appItemToList(MakeWhereForFields(rttab, theFilter, refname), ref retVal, " or ");
                    }
                }
            }
            if (!string.IsNullOrEmpty(retVal))
            {
                retVal = "(" + retVal + ")";
            }
        }
        return retVal;
    }

    private string MakeWhereForFields(ESRtTable rttab, string filter, string refname)
    {
        if (string.IsNullOrEmpty(filter)) { return ""; }
        cESParams _param = new cESParams();
        string sWhere = "", sWhere1 = "", pMark = "", realFilter = "";
        int i = 0;
        // An exact filter ("=x") is compared whole, a fuzzy one ("%x%") with like.
        bool isLike = !filter.StartsWith("=");
        realFilter = isLike ? filter.Substring(1, filter.Length - 2) : filter.Substring(1);
        // The value is typed once. "%12%" on a numeric field becomes "= 12" rather than a like
        // match, while a text field gets like "%12%".
        bool bIsDate = Pubfunc.IsDate(realFilter);
        bool bIsNumeric = Pubfunc.IsNumeric(realFilter);
        foreach (ESRtField rttfield in rttab.Fields)
        {
            if (rttfield.IsFindFld)
            {
                i++;
                pMark = string.Format("<@COND_{0}>", i);
                sWhere1 = refname + "." + SqlHelper.AddSquareBrackets(rttfield.Name, st.dbmsType);
                if (!string.IsNullOrEmpty(sWhere))
                {
                    sWhere += " or ";
                }

                if (rttfield.BaseType == CESEnum_BaseType.esBaseTypeDate && bIsDate != false)
                {
                    sWhere += string.Format("{0} = {1}", sWhere1, pMark);
                    DBHelper.SetCol(ref _param, pMark, realFilter, ESDataTypes.ESdtDate, false, (string)null, false, -1);
                }
                else if (rttfield.BaseType == CESEnum_BaseType.esBaseTypeNum && bIsNumeric != false)
                {
                    sWhere += string.Format("{0} = {1}", sWhere1, pMark);
                    DBHelper.SetCol(ref _param, pMark, realFilter, ESDataTypes.ESdtLong, false, (string)null, false, -1);
                }
                else
                {
                    // The ESCAPE clause names the single-quote character; like comparisons receive
                    // the filter with its % signs, and exact ones receive the bare value.
                    sWhere += string.Format(isLike ? "{0} like {1} ESCAPE '''' " : "{0} = {1}", sWhere1, pMark);
                    DBHelper.SetCol(ref _param, pMark, isLike ? filter : realFilter, ESDataTypes.ESdtString, false, (string)null, false, -1);
                }
            }
        }
        // Yields "" when the table has no searchable field, so f_appItemToList has nothing to add.
        if (!string.IsNullOrEmpty(sWhere))
        {
            sWhere = "(" + SqlHelper.MakeSql(sWhere, _param, m_oConnState.dbmsType) + ")";
        }
        return sWhere;
    }

    /// <summary>
    /// Builds OR-ed conditions from structured filters. Only the part of fid after the first dot is
    /// used, as a field id of this table; a non-numeric part throws, and fields that are not
    /// searchable are skipped.
    /// </summary>
    private string MakeWhereForItem(ESRtTable rttab, List<FilterModel> filterList, string refname)
    {
        cESParams _param = new cESParams();
        string sWhere = "", sWhere1 = "", pMark = "", realFilter = "";
        int i = 0;
        foreach (FilterModel fi in filterList)
        {
            if (string.IsNullOrWhiteSpace(fi.fid) || fi.fid.Split('.').Length < 2) { continue; }
            realFilter = fi.v;
            bool bIsDate = Pubfunc.IsDate(realFilter);
            bool bIsNumeric = Pubfunc.IsNumeric(realFilter);
            var rttfield = rttab.Fields.FirstOrDefault(f => f.Id == Convert.ToInt32(fi.fid.Split('.')[1]));
            if (rttfield != null && rttfield.IsFindFld)
            {
                i++;
                pMark = string.Format("<@COND_{0}>", i);
                sWhere1 = refname + "." + SqlHelper.AddSquareBrackets(rttfield.Name, st.dbmsType);
                if (!string.IsNullOrEmpty(sWhere))
                {
                    sWhere += " or ";
                }

                // like values are put into the SQL text as %value%, with their quotes doubled;
                // every other operator goes through the whitelist with a typed parameter.
                if (fi.op.ToLower() == "like")
                {
                    sWhere += string.Format("{0} like '%{1}%' ESCAPE '''' ", sWhere1, EscapeSqlText(fi.v));
                }
                else
                {
                    sWhere += string.Format("{0} {1} {2}", sWhere1, ComparisonOperator(fi.op), pMark);

                    if (rttfield.BaseType == CESEnum_BaseType.esBaseTypeDate && bIsDate != false)
                    {
                        DBHelper.SetCol(ref _param, pMark, realFilter, ESDataTypes.ESdtDate, false, (string)null, false, -1);
                    }
                    else if (rttfield.BaseType == CESEnum_BaseType.esBaseTypeNum && bIsNumeric != false)
                    {
                        DBHelper.SetCol(ref _param, pMark, realFilter, ESDataTypes.ESdtLong, false, (string)null, false, -1);
                    }
                    else
                    {
                        DBHelper.SetCol(ref _param, pMark, fi.v, ESDataTypes.ESdtString, false, (string)null, false, -1);
                    }
                }
            }
        }
        if (!string.IsNullOrEmpty(sWhere))
        {
            sWhere = "(" + SqlHelper.MakeSql(sWhere, _param, m_oConnState.dbmsType) + ")";
        }
        return sWhere;
    }

    private void FindFldById(ESRtTables tabs, int tabId, int fldId, 
        ref ESRtTable tab, ref ESRtField fld)
    {
        // Both outputs are reset first so that a missing table or field leaves fld null for the
        // caller to test.
        tab = null;
        fld = null;
        tab = tabs.ItemById(tabId);
        if (tab == null) { return; }
        fld = tab.Fields.ItemById(fldId);
    }

    /// <summary>
    /// Builds one select expression: the alias and field passed through AddSquareBrackets, dates
    /// formatted as yyyy/MM/dd (Convert style 111 on MsSql), times as HH:mi:ss (style 108), then "
    /// as " plus the formal name when one is given.
    /// </summary>
    private string FldForSelName(string tblAlias, string fldName, string fldFormalName = "", CESEnum_SpecialBaseType fldSpecialBaseType = CESEnum_SpecialBaseType.str)
    {
        string retVal = "";
        if (!string.IsNullOrEmpty(tblAlias))
        {
            retVal = tblAlias;
            retVal = SqlHelper.AddSquareBrackets(retVal, dba.DBMSType);
            retVal += ".";
        }
        retVal += SqlHelper.AddSquareBrackets(fldName, dba.DBMSType);
        if (fldSpecialBaseType == CESEnum_SpecialBaseType.date)
        {
            if (dba.DBMSType != CLDBCommon.DBMSTypes.MsSql)
            {
                retVal = string.Format("to_char({0},'yyyy/MM/dd')", retVal);
            }
            else
            {
                retVal = string.Format("Convert(varchar(12),{0},111)", retVal);
            }
        }
        else if (fldSpecialBaseType == CESEnum_SpecialBaseType.time)
        {
            if (dba.DBMSType != CLDBCommon.DBMSTypes.MsSql)
            {
                retVal = string.Format("to_char({0},'HH:mi:ss')", retVal);
            }
            else
            {
                retVal = string.Format("Convert(varchar(12),{0},108)", retVal);
            }
        }
        if (!string.IsNullOrEmpty(fldFormalName))
        {
            retVal = retVal + " as " + fldFormalName;
        }
        return retVal;
    }

    /// <summary>
    /// Doubles single quotes so a value can sit inside a quoted SQL literal: "it's" becomes
    /// "it''s"; null is returned unchanged.
    /// </summary>
    private static string EscapeSqlText(string value)
    {
        return value == null ? value : value.Replace("'", "''");
    }

    /// <summary>
    /// Accepts only the listed operators after trimming and lowercasing, so " LIKE " gives "like";
    /// anything else, including null, throws ArgumentException, which GetRepcasesBase turns into an
    /// error message.
    /// </summary>
    private static string ComparisonOperator(string op)
    {
        string normalized = op == null ? "" : op.Trim().ToLower();
        switch (normalized)
        {
            case "=":
            case "<>":
            case "!=":
            case "<":
            case ">":
            case "<=":
            case ">=":
            case "like":
            case "not like":
                return normalized;
        }
        throw new ArgumentException("不支持的比较运算符: " + op);
    }

    #endregion

    /// <summary>
    /// The BOSet hooks for initialising, loading and saving do nothing here.
    /// </summary>
    protected override void Init_()
    {
    }

    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }
}
