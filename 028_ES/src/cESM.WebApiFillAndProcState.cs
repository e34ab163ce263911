/*
 * Runs web API rules against local scratch tables, and stops and deletes process instances.
 * ExecWebApiRule loads a recordset into a cached local table through LoadTempTable. GroupApiRows
 * then gives its rows generated kk keys and copies field values into per-table apiT tables. The
 * web API is then called once per group, and reply values can be written back through
 * FillFromApiReply before the final call. GroupNewCaseRows applies the same grouping to new-case
 * rules and fills T tables. StopProc and DeleteProc widen the given case ids to linked ones and do
 * their work inside one transaction; they send notices only after a successful commit. Picture and
 * link helpers stage copies in case_pic or case_link under a temporary kk, commit, hand them to
 * casePicRepo and delete the staging rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Runtime.InteropServices;
using System.Xml.Serialization;
using System.Web;
using System.Web.Mail;
using NPOI.SS.UserModel;
using NPOI.HSSF.UserModel;
using NPOI.XSSF.UserModel;
using NPOI.XSSF;
using NPOI.HSSF;
using NPOI;
using Newtonsoft.Json;
using Spire.Xls;
using NPOI.OpenXmlFormats.Dml;
using NPOI.SS.UserModel;
using NPOI.SS.UserModel.Helpers;
public partial class cESM : BaseDBOperator
{
    #region - 内部函数 -
    /// <summary>
    /// Runs one web API rule for the rows in rs. Reader rules (isReq true) and writer rules (false)
    /// come from different repositories but supply the same four values: fill manner, distinct
    /// flag, destination web API and rule expression. Each row group found by GroupApiRows gets its
    /// own request and response round. id_value goes only to the second _Call overload. A failed
    /// call goes to ThrowError with the repository's error text.
    /// </summary>
    internal void ExecWebApiRule(IESRecordset rs, string webApiId, Boolean isReq, string id_value, Enum_DataIn dataIn = Enum_DataIn.eDataInLocalDB)
    {
        // The temp table is named after the rule id. FillFromApiReply loads the reply query's
        // result under the same name, so both use one cached table.
        string tableName = webApiId;
        BOTable bt = null;
        if (rs != null)
        {
            // When rs is null, bt stays null, grouping is skipped and tbIds stays empty.
            bt = LoadTempTable(tableName, rs);
        }

        string reqContent = "", respContent = "";
        Dictionary<string, string> headers = new Dictionary<string, string>();
        ESRuleApi_FillManner fillManner;
        bool distinctFromSelf;
        ESWebApi esWa;
        string expr;
        if (isReq)
        {
            cRuleWebApiReaderRepo crwarr = new cRuleWebApiReaderRepo();
            crwarr.Connect(m_oConnState, "", "");
            cRuleWebApiReader crwar = crwarr.GetOne(webApiId, true);
            fillManner = crwar.FillMannerReq;
            distinctFromSelf = crwar.IsDistinctFromSelf;
            esWa = crwar.WebApiDest;
            expr = crwar.m_oRuleSpec;
        }
        else
        {
            cRuleWebApiWriterRepo crwawr = new cRuleWebApiWriterRepo();
            crwawr.Connect(m_oConnState, "", "");
            cRuleWebApiWriter crwaw = crwawr.GetOne(webApiId, true);
            fillManner = crwaw.FillManner;
            distinctFromSelf = crwaw.DistinctFromSelf;
            esWa = crwaw.WebApiDest;
            expr = crwaw.RuleSpec;
        }
        ESWebApiRepo eswar = new ESWebApiRepo();
        eswar.Connect(this.st, "", "");
        // This runs before GroupApiRows, which reads esWa.RequestTabs, and before every _Call on
        // esWa.
        eswar.gc_Rebuildata(esWa, localDba);

        //根据不同的查询填报方式，生成获取时需要的kk值
        Dictionary<string, cESM.CaseGroup> tbIds = new Dictionary<string, cESM.CaseGroup>();
        if (bt != null)
        {
            // Fills tbIds with one CaseGroup per distinct generated kk and inserts the grouped
            // field values into the apiT tables named by the fill manner.
            GroupApiRows(fillManner, tableName, ref tbIds, bt, distinctFromSelf, esWa);
        }
        // With no grouped rows (no recordset, or nothing produced by GroupApiRows), a request rule still
        // sends one call with an empty kk; a writer rule does nothing.
        if (tbIds.Count == 0)
        {
            if (isReq)
            {
                // The first overload takes a kk (empty here) and fills reqContent, respContent and
                // headers through its ref parameters. The second overload receives those three
                // values plus id_value.
                if (!eswar._Call("", esWa, localDba, ref reqContent, ref respContent, ref headers))
                {
                    ThrowError(eswar.ErrInfo);
                }
                if (!eswar._Call(reqContent, respContent, headers, esWa, id_value))
                {
                    ThrowError(eswar.ErrInfo);
                }
            }
            return;
        }
        // lastKk holds the current group's generated key. FillFromApiReply uses it to find and
        // update that group's rows in the apiT tables.
        string lastKk = "";
        foreach (cESM.CaseGroup ef in tbIds.Values)
        {
            lastKk = ef.grpKey;
            if (!eswar._Call(lastKk, esWa, localDba, ref reqContent, ref respContent, ref headers))
            {
                ThrowError(eswar.ErrInfo);
            }
            // Only rules whose expression refers to the web API body variable can feed the reply
            // back into the request tables; when FillFromApiReply reports rows updated, the request is rebuilt
            // with that kk so the next call carries the refreshed values.
            if (expr.Contains(cRuleBase.cst_SysVar_WebApiBody))
            {
                // expr is passed by value. The reply is substituted only into FillFromApiReply's
                // own copy, so every group starts from the rule's original expression.
                if (FillFromApiReply(expr, distinctFromSelf, respContent, lastKk, fillManner, dataIn, webApiId))
                {
                    // Headers are cleared before the rebuild so the second _Call produces them
                    // afresh instead of reusing the ones from the first call.
                    headers = null;
                    if (!eswar._Call(lastKk, esWa, localDba, ref reqContent, ref respContent, ref headers))
                    {
                        ThrowError(eswar.ErrInfo);
                    }
                }
            }
            // Runs for every group, whether or not the reply was written back. It uses whatever
            // reqContent, respContent and headers the latest build produced.
            if (!eswar._Call(reqContent, respContent, headers, esWa, id_value))
            {
                ThrowError(eswar.ErrInfo);
            }
        }
    }

    /// <summary>
    /// Writes values from a web API reply back into the current group's rows of the apiT tables.
    /// Returns true only when at least one update ran. An empty reply, or a fill manner with no
    /// reply-fed Simple fields, returns false before any query.
    /// </summary>
    private Boolean FillFromApiReply(string expr, bool distinct, string respContent, string lastKk, ESRuleApi_FillManner fillManner, Enum_DataIn dataIn, string webApiId)
    {
        bool result = false;
        try
        {
            if (string.IsNullOrEmpty(respContent))
            {
                return result;
            }
            Dictionary<string, string> keys = new Dictionary<string, string>();
            Dictionary<string, string> cols = new Dictionary<string, string>();
            string key;
            // Only Simple-type fields count. Per table name apiT<id>, fields whose expression uses
            // the body variable go into keys (columns to overwrite); the rest go into cols
            // (columns used to match the reply row). Example: for table 5, field 3 uses the body
            // and field 4 does not, giving keys["apiT5"]="F3" and cols["apiT5"]="F4".
            foreach (CESType_RuleFillApi_Req crf in fillManner)
            {
                if (crf.TabType == CESEnum_WebApiTabType.Simple)
                {
                    key = "apiT" + crf.WebApiApiTIdDest;
                    if (crf.Expr.Contains(RulePubFunc.cst_SysVar_WebApiBody))
                    {
                        if (keys.ContainsKey(key))
                        {
                            string s = keys[key];
                            Pubfunc.f_appItemToList("F" + crf.WebApiApiFIdDest, ref s, ",", false);
                            keys[key] = s;
                        }
                        else
                        {
                            keys.Add(key, "F" + crf.WebApiApiFIdDest);
                        }
                    }
                    else
                    {
                        if (cols.ContainsKey(key))
                        {
                            string s = cols[key];
                            Pubfunc.f_appItemToList("F" + crf.WebApiApiFIdDest, ref s, ",", false);
                            cols[key] = s;
                        }
                        else
                        {
                            cols.Add(key, "F" + crf.WebApiApiFIdDest);
                        }
                    }
                }
            }

            if (keys.Count == 0)
            {
                return result;
            }
            // Double quotes and angle brackets in the reply are HTML-escaped. The reply is then
            // embedded as an SQL string literal, with single quotes doubled and an N prefix on SQL
            // Server. Example: {"a":"it's<1"} becomes N'{&quot;a&quot;:&quot;it''s&lt;1&quot;}' in
            // place of the body variable.
            respContent = respContent.Replace("\"", "&quot;").Replace("<", "&lt;").Replace(">", "&gt;");
            expr = expr.Replace(cRuleBase.cst_SysVar_WebApiBody, (m_oDba.DBMSType == CLDBCommon.DBMSTypes.DMSQLServer ? "N" : "") + "'" + respContent.Replace("'", "''") + "'");
            IESRecordset rs = null;
            {
                string expr1 = "";
                cESParams ps = new cESParams();
                // The expression is prepared as a query rule, with one flag set when dataIn is not
                // eDataInLocalDB. It is then turned into final SQL and run on m_oDba rather than
                // on localDba.
                sharedRuleAgent.PrepareSql(expr, ref expr1, ref ps, false, dataIn != Enum_DataIn.eDataInLocalDB, distinct, this.m_oDba, Enum_RuleType.eRuleQry);
                expr1 = SqlHelper.MakeSql(expr1, ps, m_oConnState.dbmsType, "", false, false);
                rs = m_oDba.CommitQuery(expr1, null);
                using (rs)
                {
                    // LoadTempTable calls Delete on the webApiId table before copying these rows
                    // in. The match step below reads from that table.
                    LoadTempTable(webApiId, rs);
                }

                string sql_srcCol = "select {0} from {1} where kk='{2}'";
                string sql_tartget = "select {0} from {1} where {2}";
                string sql_where = "";
                IESRecordset rs_where = null;
                string targetRow = "";
                string sql_update = "update {0} set {1} where kk='{2}'";
                // Tables with reply-fed fields but no match fields are skipped. With the example
                // above, the steps are: select F4 from apiT5 where kk=lastKk; select F3 from the
                // temp table where F4=?; update apiT5 set F3=? where kk=lastKk.
                foreach (string k in keys.Keys)
                {
                    if (cols.ContainsKey(k))
                    {
                        sql_where = string.Format(sql_srcCol, cols[k], k, lastKk);
                        rs = this.localDba.ExecQuery(sql_where);
                        // Only the first row of each recordset is used, both for the group's match
                        // values and for the matching reply row.
                        if (!rs.eof)
                        {
                            using (rs)
                            {
                                ps = new cESParams();
                                sql_where = "";
                                for (int col = 0; col < rs.fieldCount; col++)
                                {
                                    // Conditions are name=? pairs joined by and, with values bound
                                    // in column order through ps. The reply row must therefore
                                    // equal every match column.
                                    Pubfunc.f_appItemToList(rs.get_fieldName(col) + "=?", ref sql_where, " and ", false);
                                    DBHelper.SetColObject(ref ps, rs.get_fieldName(col), rs.get_fields(col), rs.get_fieldType(col), false, null, false, -1);
                                }
                                sql_where = string.Format(sql_tartget, keys[k], webApiId, sql_where);
                                rs_where = this.localDba.ExecQuery(sql_where, ps);
                                if (!rs_where.eof)
                                {
                                    using (rs_where)
                                    {
                                        targetRow = "";
                                        ps = new cESParams();
                                        for (int col = 0; col < rs_where.fieldCount; col++)
                                        {
                                            Pubfunc.f_appItemToList(rs_where.get_fieldName(col) + "=?", ref targetRow, ",", false);
                                            DBHelper.SetColObject(ref ps, rs_where.get_fieldName(col), rs_where.get_fields(col), rs_where.get_fieldType(col), false, null, false, -1);
                                        }
                                        // The update writes to every apiT row carrying this kk,
                                        // not only to the row that supplied the match values.
                                        sql_where = string.Format(sql_update, k, targetRow, lastKk);
                                        this.localDba.ExecSql(ref sql_where, ps);
                                        result = true;
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        catch (Exception e)
        {
            // Any exception, including a failed query, is passed to ThrowError with its message
            // only.
            ThrowError(e.Message);
        }
        return result;
    }
    /// <summary>
    /// Gives every row of the temp table bt a generated group key and records one CaseGroup per key
    /// in tbIds. It then copies the rows into the apiT tables. Rows are grouped by the values of
    /// their Simple-type fields.
    /// </summary>
    private void GroupApiRows(ESRuleApi_FillManner fillManner, string bt, ref Dictionary<string, cESM.CaseGroup> tbIds, BOTable rs, Boolean distinct, ESWebApi esWa)
    {
        string rtf;
        //条件：只要有一个RT是横向表，那么以横向表所在行的ID为表的KK，否则取全局唯一的kk
        string join_t1t2 = "";
        bool isSimple = true;
        string rtfs;
        Dictionary<int, string> tabFlds = new Dictionary<int, string>();
        // join_t1t2 collects a null-tolerant equality on each Simple field; ifnull maps null to
        // ''. tabFlds maps each destination table id to a select list that starts with kk and a
        // constant rn. rn is 1 when the table's first field is Simple and 0 otherwise. Example:
        // Simple fields 3 and 4 of table 5 give "kk,1 as rn,F3,F4".
        foreach (CESType_RuleFillApi_Req crf in fillManner)
        {
            rtf = "F" + crf.WebApiApiFIdDest;
            if (crf.TabType == CESEnum_WebApiTabType.Simple)
            {
                Pubfunc.f_appItemToList("ifnull(s1.@f,'')=ifnull(@t.@f,'')".Replace("@f", rtf), ref join_t1t2, " and ", false);
            }
            else
            {
                isSimple = false;
            }
            if (tabFlds.ContainsKey(crf.WebApiApiTIdDest))
            {
                rtfs = tabFlds[crf.WebApiApiTIdDest];
                Pubfunc.f_appItemToList(rtf, ref rtfs, ",", false);
                tabFlds[crf.WebApiApiTIdDest] = rtfs;
            }
            else
            {
                if (crf.TabType == CESEnum_WebApiTabType.Simple)
                {
                    rtfs = "kk," + "1 as rn," + rtf;
                }
                else
                {
                    rtfs = "kk," + "0 as rn," + rtf;
                }
                tabFlds.Add(crf.WebApiApiTIdDest, rtfs);
            }
        }

        Dictionary<string, string> keys = new Dictionary<string, string>();
        string sql = "";
        string sql_update = "";
        cESM.CaseGroup rtId = null;
        int keyId = 0;
        // The raw kk is set in one of three ways. With no Simple field (including an empty fill
        // manner), all rows get the same random value. With only Simple fields, each row keeps its
        // own _ROWID_. With a mix, each row takes the lowest _ROWID_ among rows whose Simple
        // fields all match, so rows 1, 2 and 3 with F3 values a, a and b get kk 1, 1 and 3.
        if (string.IsNullOrEmpty(join_t1t2))
        {
            sql_update = Pubfunc.GetRndName() + keyId.ToString();
            sql = "update " + bt + " set kk='" + sql_update + "'";
            localDba.ExecSql(ref sql);
            keys.Add("1", sql_update);
        }
        else if (isSimple)
        {
            sql = "update @t set kk=_ROWID_".Replace("@t", bt);
            localDba.ExecSql(ref sql);
        }
        else
        {
            sql = "update @t set kk=(select min(_ROWID_) from @t s1 where @jo)".Replace("@jo", join_t1t2).Replace("@t", bt);
            localDba.ExecSql(ref sql);
        }

        sql = "select kk as a,_ROWID_ as b";
        sql += " from " + bt;
        IESRecordset rs2 = localDba.ExecQuery(sql);
        using (rs2)
        {
            string kk;
            // Each distinct raw kk is mapped to a fresh GetRndName()+counter key, which replaces
            // kk on that row by rowid; rows of one group end up sharing the generated key. When no
            // field is Simple, every row carries the same raw value, so the first row creates the
            // key, the rest reuse it, and there is a single group.
            while (!rs2.eof)
            {
                kk = rs2.get_fieldsText(0);
                if (keys.ContainsKey(kk))
                {
                    sql_update = keys[kk];
                    if (!tbIds.ContainsKey(sql_update))
                    {
                        rtId = new cESM.CaseGroup();
                        rtId.grpKey = sql_update;
                        tbIds.Add(sql_update, rtId);
                    }
                }
                else
                {
                    keyId++;
                    sql_update = Pubfunc.GetRndName() + keyId.ToString();
                    keys.Add(kk, sql_update);
                    rtId = new cESM.CaseGroup();
                    rtId.grpKey = sql_update;
                    tbIds.Add(sql_update, rtId);
                }
                sql = "update " + bt + " set kk='" + sql_update + "' where rowid=" + rs2.get_fieldsInt(1);//rowid:1,kk:0
                localDba.ExecSql(ref sql);
                rs2.MoveNext();
            }
            //填入Table值
            foreach (int webApiTxid in tabFlds.Keys)
            {
                rtfs = tabFlds[webApiTxid];
                rtfs = rtfs.Replace("1 as", "");
                rtfs = rtfs.Replace("0 as", "");
                sql = "insert into apiT" + webApiTxid.ToString() + "(" + rtfs + ")";
                if (esWa.RequestTabs != null && esWa.RequestTabs.ContainsId(webApiTxid) && esWa.RequestTabs.ItemById(webApiTxid).TabType != CESEnum_WebApiTabType.Simple)
                {
                    sql += " select " + (distinct ? "distinct " : "") + tabFlds[webApiTxid] + " from " + bt + " order by rcId, _ROWID_";
                }
                else
                {
                    sql += " select distinct " + tabFlds[webApiTxid] + " from " + bt + " order by rcId, _ROWID_";
                }
                localDba.ExecSql(ref sql);
            }
        }
    }

    /// <summary>
    /// Returns Pubfunc.MD5_File applied to the path stored in case_pic under kk cjId and this name.
    /// When no row matches or anything throws, name is returned unchanged.
    /// </summary>
    private string GetPicMd5(string cjId, string name)
    {
        try
        {
            string sql = string.Format("select path from case_pic where kk='{0}' and name='{1}' limit 1", (cjId ?? "").Replace("'", "''"), (name ?? "").Replace("'", "''"));
            IESRecordset rs = localDba.ExecQuery(sql);
            using (rs)
            {
                if (!rs.eof)
                {
                    return Pubfunc.MD5_File(rs.get_fieldsText(0), true);
                }
                return name;
            }
        }
        catch
        {
            return name;
        }
    }
    /// <summary>
    /// Copies a picture or link row from the case keyed rcId into a temporary kk: cjId, or a
    /// generated key when cjId is empty. After a commit, it hands the copy to casePicRepo, and no
    /// receives a new system id for it.
    /// </summary>
    private void CopyPicOrLink(CESEnum_PicOrLink eType, string name, ref string no, string display, string fileName, string rcId, string cjId, int r, int c, int h, int w, bool isPubLink = false, string author = "")
    {
        if (string.IsNullOrEmpty(cjId))
        {
            // The generated key is a random name followed by the first four characters of a random
            // non-negative integer.
            cjId = Pubfunc.GetRndName() + new Random().Next().ToString().Substring(0, 4);
        }
        string sql = "";
        if (eType == CESEnum_PicOrLink.ePic)
        {
            //复制本地图片
            no = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdPicNo);
            // Placeholders are positional: {2} to {5} receive c, r, h and w and land in rtfId, sh,
            // r and c. The source row is selected by kk = rcId and name, and its w and h are
            // copied as they are.
            sql = "insert into case_pic (kk,no,state,name,type,path,rtfId,sh,r,c,w,h)";
            sql += " select '{0}','{1}',state,name,type,path,{2},{3},{4},{5},w,h from case_pic where kk='{6}' and name='{7}'";
            sql = string.Format(sql, cjId, no, c, r, h, w, (rcId ?? "").Replace("'", "''"), (name ?? "").Replace("'", "''"));
        }
        else if (eType == CESEnum_PicOrLink.eLink)
        {
            no = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdLinkNo);
            sql = "insert into case_link (kk,no,state,name,type,path,rtfId,sh,r,c,display,fileName,rn,cn)";
            // Links match on name, fileName or display, each compared with the same escaped name.
            sql += " select '{0}','{1}',state,name,type,path,{2},{3},{4},{5},display,fileName,rn,cn from case_link where kk='{6}' and (name='{7}' or fileName = '{7}' or display='{7}')";
            sql = string.Format(sql, cjId, no, c, r, h, w, (rcId ?? "").Replace("'", "''"), (name ?? "").Replace("'", "''"));
        }
        // Appended to either insert, so only a source row with a path is copied, and at most one.
        sql += " and path is not null limit 1";
        cESParams ps = new cESParams();
        localDba.ExecSql(ref sql, ps);
        localDba.CommitTrans(); // 临时数据，随时清空，需要立即提交
        string tableName = eType == CESEnum_PicOrLink.ePic ? "case_pic" : "case_link";
        sql = "select count(*) from {0} where kk='{1}'";
        sql = string.Format(sql, tableName, cjId);
        IESRecordset rs = localDba.ExecQuery(sql, ps);
        using (rs)
        {
            // The count decides the path. Zero sends the passed values to CopyToField; otherwise
            // CaseSave gets cjId and the rt tables from GetRtTables(display).
            if (rs.get_fieldsInt(0) == 0)
            {//没有复制到，则追加
                casePicRepo.CopyToField(eType, ref no, name, display, author, rcId, false, fileName, r, c, h, w);
            }
            else
            {
                Dictionary<string, String> maps = new Dictionary<string, string>();
                casePicRepo.CaseSave(eType, cjId, display, fileName, "*", GetRtTables(display), ref maps, true, false, false);
            }
            // The staging rows under cjId are removed and committed whichever branch ran.
            sql = "delete from {0} where kk='{1}'";
            sql = string.Format(sql, tableName, cjId);
            localDba.ExecSql(ref sql, ps);
            localDba.CommitTrans(); // 临时数据，随时清空，需要立即提交
        }
    }
    /// <summary>
    /// 根据类型修正r,c参数
    /// </summary>
    private void AdjustRowCol(CESEnum_TabStyle cType, ESRtField fld, int rr0, int cc0, ref int r, ref int c)
    {
        // rr0 and cc0 are 1-based repeat indexes, so 1 leaves the field's own cell. Example: Rf=2,
        // Cf=5, rr0=3 and cc0=4 give r=4, c=5 for byRow; r=2, c=7 for byCol; and r=4, c=8 for
        // cross with HeadMark 0.
        switch (cType)
        {
            case CESEnum_TabStyle.simple:
                r = fld.Rf;
                c = fld.Cf;
                break;
            case CESEnum_TabStyle.byRow:
                r = fld.Rf + rr0 - 1;
                c = fld.Cf;
                break;
            case CESEnum_TabStyle.byCol:
                r = fld.Rf;
                c = fld.Cf + rr0 - 1;
                break;
            case CESEnum_TabStyle.cross:
                // In cross tables, HeadMark picks the direction: 0 moves both, 1 only the row, and
                // 2 only the column (by rr0). Any other HeadMark, or any style not listed, leaves
                // r and c as passed in.
                switch (fld.HeadMark)
                {
                    case 0:
                        r = fld.Rf + rr0 - 1;
                        c = fld.Cf + cc0 - 1;
                        break;
                    case 1:
                        r = fld.Rf + rr0 - 1;
                        c = fld.Cf;
                        break;
                    case 2:
                        r = fld.Rf;
                        c = fld.Cf + rr0 - 1;
                        break;
                }
                break;
        }
    }
    /// <summary>
    /// Returns the cached local table for tableName. On first use it is created from rs's columns
    /// plus kk (text) and RcId (int) and joined to localDba's transaction. Later calls with the
    /// same name reuse it until ClearRuleCaches empties the cache. Delete(true) runs on every call
    /// before rs's rows, if any, are copied in.
    /// </summary>
    internal BOTable LoadTempTable(string tableName, IESRecordset rs)
    {
        //临时表
        BOTable tab;
        if (!tempTableCache.ContainsKey(tableName))
        {
            tab = localDB.NewLocalTable(tableName, rs);
            tab.JoinTrans(localDba);
            tab.AddField("kk", CLDBCommon.ESDataTypes.esdtText, "", "");
            tab.AddField("RcId", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, true);
            if (!tab.Create(true, -1))
            {
                throw new ESProgException(tab.ErrDescription);
            }
            tempTableCache.Add(tableName, tab);
        }
        else
        {
            tab = tempTableCache[tableName];
        }
        tab.Delete(true);
        if (!rs.eof)
        {
            //新增数据
            LocalDB.RsToLocalDB(rs, tableName, localDba);
        }
        return tab;
    }
    /// <summary>
    /// Groups new-case rows like GroupApiRows but fills rt tables T&lt;id&gt;. Each group is tagged
    /// with a WebApiId and, for filler-driven rules, a name.
    /// </summary>
    private void GroupNewCaseRows(cRuleNewCase mi, string tableName, int webApiId, ref Dictionary<string, cESM.CaseGroup> tbIds, BOTable rs)
    {
        string rtf;
        //条件：只要有一个RT是横向表，那么以横向表所在行的ID为表的KK，否则取全局唯一的kk
        string join_t1t2 = "";
        bool isSimple = true;
        // The filler id column is _fillerid when rs has it and fillerid otherwise. It is read only
        // when FillerType is 1 and FillerRtfId is non-zero.
        string fillerId = "_fillerid";
        if (!rs.Flds.ContainsKey("_fillerid"))
        {
            fillerId = "fillerid";
        }
        string rtfs;
        Dictionary<int, string> tabFlds = new Dictionary<int, string>();
        foreach (CESType_URuleFillRt md in mi.FillManner)
        {
            rtf = "F" + md.RtfIdDest;
            if (md.Style == CESEnum_TabStyle.simple)
            {
                Pubfunc.f_appItemToList("ifnull(s1.@f,'')=ifnull(@t.@f,'')".Replace("@f", rtf), ref join_t1t2, " and ", false);
            }
            else
            {
                isSimple = false;
            }
            if (tabFlds.ContainsKey(md.RttId))
            {
                rtfs = tabFlds[md.RttId];
                Pubfunc.f_appItemToList(rtf, ref rtfs, ",", false);
                tabFlds[md.RttId] = rtfs;
            }
            else
            {
                if (md.Style == CESEnum_TabStyle.simple)
                {
                    rtfs = "kk," + "1 as rn," + rtf;
                }
                else
                {
                    rtfs = "kk," + "0 as rn," + rtf;
                }
                tabFlds.Add(md.RttId, rtfs);
            }
        }
        // Every Simple table in curRtTables that has no mapped field still gets a kk-and-rn-only
        // entry, so it also receives rows for each group.
        foreach (ESRtTable rett in curRtTables)
        {
            if (rett.Style == CESEnum_TabStyle.simple)
            {
                if (!tabFlds.ContainsKey(rett.Id))
                {
                    if (!tabFlds.ContainsKey(rett.Id))
                    {
                        tabFlds.Add(rett.Id, "kk," + "1 as rn");
                    }
                }
            }
        }
        // For filler-driven rules with non-Simple fields, _fillername joins the match, so rows
        // that differ only in filler fall into separate groups. With mapped fields but no Simple
        // one, this makes the join non-empty and groups rows by filler name alone.
        if (mi.FillerType == 1 && mi.FillerRtfId != 0)
        {
            if (!isSimple)
            {
                Pubfunc.f_appItemToList("ifnull(s1.@f,'')=ifnull(@t.@f,'')".Replace("@f", "_fillername"), ref join_t1t2, " and ", false);
            }
        }
        Dictionary<string, string> keys = new Dictionary<string, string>();
        string sql = "";
        string sql_update = "";
        cESM.CaseGroup rtId = null;
        int keyId = 0;
        if (string.IsNullOrEmpty(join_t1t2))
        {
            sql_update = Pubfunc.GetRndName() + keyId.ToString();
            sql = "update " + tableName + " set kk='" + sql_update + "'";
            localDba.ExecSql(ref sql);
            keys.Add("1", sql_update);
        }
        else if (isSimple)
        {
            sql = "update @t set kk=_ROWID_".Replace("@t", tableName);
            localDba.ExecSql(ref sql);
        }
        else
        {
            sql = "update @t set kk=(select min(_ROWID_) from @t s1 where @jo)".Replace("@jo", join_t1t2).Replace("@t", tableName);
            localDba.ExecSql(ref sql);
        }

        sql = "select kk as a,_ROWID_ as b";
        // Filler-driven rules also read _fillername and the filler id to tag each new group. Other
        // rules tag groups with the webApiId argument.
        if (mi.FillerType == 1 && mi.FillerRtfId != 0)
        {
            sql += ",_fillername as c";
            sql += "," + fillerId + " as d";
        }
        sql += " from " + tableName;
        IESRecordset rs2 = localDba.ExecQuery(sql);
        using (rs2)
        {
            string kk;
            while (!rs2.eof)
            {
                kk = rs2.get_fieldsText(0);
                if (keys.ContainsKey(kk))
                {
                    sql_update = keys[kk];
                    if (!tbIds.ContainsKey(sql_update))
                    {
                        rtId = new cESM.CaseGroup();
                        rtId.grpKey = sql_update;
                        if (mi.FillerType == 1 && mi.FillerRtfId != 0)
                        {
                            tbIds[sql_update].WebApiId = rs2.get_fieldsInt(3);
                            tbIds[sql_update].WebApiName = rs2.get_fieldsText(2);
                        }
                        else
                        {
                            tbIds[sql_update].WebApiId = webApiId;
                        }
                        tbIds.Add(sql_update, rtId);
                    }
                }
                else
                {
                    keyId++;
                    sql_update = Pubfunc.GetRndName() + keyId.ToString();
                    keys.Add(kk, sql_update);
                    rtId = new cESM.CaseGroup();
                    rtId.grpKey = sql_update;
                    if (mi.FillerType == 1 && mi.FillerRtfId != 0)
                    {
                        rtId.WebApiId = rs2.get_fieldsInt(3);
                        rtId.WebApiName = rs2.get_fieldsText(2);
                    }
                    else
                    {
                        rtId.WebApiId = webApiId;
                    }
                    tbIds.Add(sql_update, rtId);
                }
                sql = "update " + tableName + " set kk='" + sql_update + "' where rowid=" + rs2.get_fieldsInt(1);//rowid:1,kk:0
                localDba.ExecSql(ref sql);
                rs2.MoveNext();
            }
            //填入Table值
            foreach (int rttId in tabFlds.Keys)
            {
                rtfs = tabFlds[rttId];
                rtfs = rtfs.Replace("1 as", "");
                rtfs = rtfs.Replace("0 as", "");
                // Rows go to T<rttId> tables. distinct follows DistinctFromSelf only for tables
                // that curRtTables lists as non-Simple; for all others it always applies.
                sql = "insert into T" + rttId.ToString() + "(" + rtfs + ")";
                if (curRtTables.ContainsId(rttId) && curRtTables.ItemById(rttId).Style != CESEnum_TabStyle.simple)
                {
                    sql += " select " + (mi.DistinctFromSelf ? "distinct " : "") + tabFlds[rttId] + " from " + tableName + " order by rcId, _ROWID_";
                }
                else
                {
                    sql += " select distinct " + tabFlds[rttId] + " from " + tableName + " order by rcId, _ROWID_";
                }
                localDba.ExecSql(ref sql);
            }
        }
    }
    #endregion

    #region - 节点状态操作管理 -
    /// <summary>
    /// Stops the process instances in rcIds together with the cases linked to them. Linked ids are
    /// looked up before the transaction starts. The stop, the sync-queue entries and the log are
    /// written in one transaction, and the notice is queued only after the commit succeeds. Errors
    /// are recorded through SetErr and return false.
    /// </summary>
    public bool StopProc(string rcIds)
    {
        string rcIds_parallel_all = rcIds;
        cWorkItemRepo rp = new cWorkItemRepo();
        rp.JoinTrans(this);//共通事务纳入
        rp.getLinkedRcIds(rcIds, ref rcIds_parallel_all);
        #region - 批处理 -
        //是否启用事务
        bool bTheTransIsOk = false;
        this.ClearErr();
        try
        {
            this.BeginTrans(ref bTheTransIsOk);
            //写用户日志
            string tasksString = "";
            if (!procInstRepo.StopProc(rcIds_parallel_all, ref tasksString))
            {
                ThrowError(procInstRepo.ErrInfo);
            }

            // Sync-queue entries are written only for the ids passed in, not for the linked ids
            // added above.
            foreach (string rcId_t in rcIds.Split(','))
            {
                this.InsertSyncQueue(CESEnum_SyncQueueOp.StopProc, this.st.db, "", rcId_t, "");
            }
            string logString1 = "";
            string logString2 = "";
            // The short log text is message 35549. The long text appends the task list returned by
            // the stop.
            logString1 = base.GetErrMsg(35549, new string[0]);
            logString2 = logString1 + ":" + tasksString;
            DBHelper.LogAction(this.m_oDba, this.m_oConnState, logString1, logString2);
            bool result = this.CommitTrans(ref bTheTransIsOk);
            if (result)
            {
                this.QueueFwNotice("", tasksString, tasksString);//这里忽略掉同步队列错误
            }
            return result;
        }
        catch (Exception e)
        {
            this.SetErr("Error in cESM.StopProc: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTheTransIsOk);
        }

        #endregion

    }

    /// <summary>
    /// Deletes case rcId with its linked and parallel cases by reverting their work items and logs
    /// each case. After a successful commit it applies the picture and link deletions and sends
    /// notices. With inTrans true, it returns true before the sync queue, rule packing, deletion
    /// registration and commit.
    /// </summary>
    public Boolean DeleteProc(string rcId, ref string delWiIds, ref cSaveResult saveResult, Boolean inTrans = false, string ruleName = "")
    {
        string rcIds_parallel_all = rcId;
        cWorkItemRepo cwir = new cWorkItemRepo();
        cwir.JoinTrans(this);
        cwir.getLinkedRcIds(rcId, ref rcIds_parallel_all);
        //连续进行变迁曲线的处理
        cwir.getParallelRcIds(rcIds_parallel_all, ref rcIds_parallel_all);

        // Outside a caller's transaction, a picture batch is started and the case and rule caches
        // are reset before any work item is touched.
        if (!inTrans)
        {
            BeginPicBatch();
        }
        #region - 批处理 -
        //是否启用事务
        bool bTheTransIsOk = false;
        this.ClearErr();
        if (!inTrans)
        {
            this.ResetCaseState();
            this.ClearRuleCaches();
        }
        try
        {
            this.BeginTrans(ref bTheTransIsOk);
            string[] ids = rcIds_parallel_all.Split(',');
            // Ids are processed from the end of the list back to the start. delWiIds is shared
            // across cases, and RemoveWorkItems skips any id already in it.
            for (int i = ids.Length - 1; i >= 0; i--)
            {
                this.RemoveWorkItems(ids[i], ref delWiIds, ref saveResult);
            }
            this.delSmQSend(delWiIds, m_oDba);

            cRepCaseRepo cbir = new cRepCaseRepo();
            cbir.JoinTrans(this);
            Dictionary<string, string> descs = cbir.GetRcDesc(rcIds_parallel_all);
            string wType = "";
            string rep = "";
            foreach (KeyValuePair<string, string> key in descs)
            {
                // Each description key has the form rep_wType; key 12_3 is logged under rep 12 and
                // type 3. When ruleName is given, it is added to the short text.
                rep = key.Key.Split('_')[0];
                wType = key.Key.Split('_')[1];
                DBHelper.LogAction(m_oDba, m_oConnState, ResourceExternal.Name(53134) + (string.IsNullOrEmpty(ruleName) ? "" : "(" + ResourceExternal.ErrMsg(53142, new string[] { ruleName }) + ")"), ResourceExternal.Name(53134) + ":" + key.Value, wType, rep);
            }
            if (inTrans)
            {
                return true;
            }
            this.InsertSyncQueue(CESEnum_SyncQueueOp.DelProc, this.st.db, "", rcId, "");
            this.PackDeletedRules(this.rulesCache);
            this.casePicRepo.AddDelCases(rcIds_parallel_all, false, "");
            bool result = this.CommitTrans(ref bTheTransIsOk);
            // Picture deletions are applied and the batch is ended only after a successful commit.
            // The forwarding notice also depends on CanSendToFw.
            if (result)
            {
                this.casePicRepo.ApplyDelete();
                this.casePicRepo.EndBatch();
                cIMA.SendMsgNotify(st, CESEnum_IMesop.esopDelWi);
                if (this.CanSendToFw())
                {
                    this.QueueFwNotice("", delWiIds);
                }
            }
            return result;
        }
        catch (Exception e)
        {
            this.SetErr("Error in cESM.DeleteProc: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTheTransIsOk);
        }

        #endregion
    }
    /// <summary>
    /// Reverts the work items of the case that contains Id; getRcWorkItems returns that case's
    /// rcId. When there is a single unfinished item with First above zero, it is only restored to
    /// pending. Otherwise each item not yet in delWiIds is handled in order. A completed item is
    /// reverse-committed and restored to pending when First is non-zero. If the last item is
    /// parallel, ThrowError(35544) is called when it is open or saved; it is reverse-committed when
    /// completed, then set to First=1, waiting, and restored.
    /// </summary>
    private void RemoveWorkItems(string Id, ref string delWiIds, ref cSaveResult saveResult)
    {
        string rcId = "";
        cWorkItemRepo cwr = new cWorkItemRepo();
        cwr.JoinTrans(this);
        cWorkItems wis = new cWorkItems();
        cwr.getRcWorkItems(Id, ref rcId, ref wis);
        if (wis.Count == 0)
        {
            return;
        }
        GetRtTables(rcId);
        cWorkItem wi_single = null;
        if (wis.Count == 1)
        {
            wi_single = wis.Item(0);
            if (wi_single.State != CESEnum_wiState.wiState_Com && wi_single.First > 0)
            {
                RestoreWiToPending(wi_single, ref delWiIds);
                return;
            }
        }

        string wiIds = "";
        // Ids are gathered in wis order and split again so that each can be checked against
        // delWiIds, which the revert calls receive by reference.
        for (int i = 0; i < wis.Count; i++)
        {
            Pubfunc.f_appItemToList(wis.Item(i).WiId, ref wiIds, ",", false);
        }

        string[] ids = wiIds.Split(',');
        cWorkItem wi = null;
        string parentIdAccept = "";
        for (int i = 0; i < ids.Length; i++)
        {
            if (!Pubfunc.f_itemExists(ids[i], delWiIds, ",") && wis.ContainsKey(ids[i]))
            {
                wi = wis.Item(ids[i]);
                // The parallel branch applies only to the last id in the list.
                if (wi.WiType == CESEnum_wiType.ParallelWi
                    && i == ids.Length - 1)
                {
                    if (wi.State == CESEnum_wiState.wiState_Com)
                    {
                        reverseCommit(wi.WiId, ref delWiIds, ref parentIdAccept, ref wis, ref saveResult, true, false, false, "");
                    }
                    else if (wi.State == CESEnum_wiState.wiState_Open)
                    {
                        ThrowError(35544, new string[0]);
                    }
                    else if (wi.State1 == CESEnum_wiState1.wiState_Save)
                    {
                        ThrowError(35544, new string[0]);
                    }
                    wi.First = 1;
                    wi.State = CESEnum_wiState.wiState_Wait;

                    RestoreWiToPending(wi, ref delWiIds);

                }
                else if (wi.State == CESEnum_wiState.wiState_Com)
                {
                    reverseCommit(wi.WiId, ref delWiIds, ref parentIdAccept, ref wis, ref saveResult, true, false, false, "");
                    if (wi.First != 0)
                    {
                        RestoreWiToPending(wi, ref delWiIds);
                    }
                }
            }
        }
    }
    /// <summary>
    /// Starts the casePicRepo batch and clears rulesCache and delState only when the batch starts.
    /// </summary>
    private Boolean BeginPicBatch()
    {
        Boolean result = casePicRepo.BeginBatch();
        if (result)
        {
            rulesCache.Clear();
            delState.Clear();
        }
        return result;
    }
    /// <summary>
    /// Clears the case caches held here and in procInstRepo, plus message and delete state, so
    /// nothing read for an earlier case is reused.
    /// </summary>
    private void ResetCaseState()
    {
        rulesCache.Clear();
        rtTablesCache.Clear();
        userCache.Clear();
        rtfInfoCache.Clear();
        procInstRepo.ClearRtTablesCache();
        ResetMsgOp();
        delState.Clear();
        procInstRepo.wiCache.Clear();
    }
    /// <summary>
    /// Clearing tempTableCache makes the next LoadTempTable call create its table again instead of
    /// reusing a cached one.
    /// </summary>
    private void ClearRuleCaches()
    {
        tempTableCache.Clear();
        newCaseRuleCache.Clear();
        startedFlowCache.Clear();
        workflowSenderCache.Clear();
    }

    #endregion
}
