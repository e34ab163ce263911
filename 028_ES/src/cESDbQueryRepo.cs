/*
 * Reads list and report data in three ways. The first is fixed to-do and report views with an
 * optional XML filter. The second is per-template report tables limited to active cases,
 * optionally also by a user's read rights. The third is configured queries made of a main data set
 * plus sub-tables. The report and query methods page the main query, then read the other tables
 * only for the main rows on that page. GetReportData(rcId, ...) loads the template tables into ws
 * and the id into wt, and GetReportDataOfOneTable reads both, so it must run afterwards. Apart
 * from GetReportDataOfOneTable and addForAclByUser, the methods catch exceptions, record them with
 * SetErr and return null or 0.
 */
using System;
using System.Web;
using System.Linq;
using System.Text.RegularExpressions;
using System.Data;
using System.Xml;
using System.Collections.Generic;
using CLDBCommon;
using Newtonsoft.Json.Linq;

//列表服务仓库 cESDbQueryRepo

public class cESDbQueryRepo : BaseDBOperator
{
    /// <summary>
    /// Holds the template tables loaded by the most recent GetReportData or GetReportDataByUser
    /// call. It is null until one of them has run, and GetReportDataOfOneTable indexes into it
    /// without loading it itself.
    /// </summary>
    private ESRtTables ws = null; //模板数据表列表，已经被缓存
    /// <summary>
    /// Set only by GetReportData(rcId, ...) and passed on as the case id by
    /// GetReportDataOfOneTable. The rtId-based overloads replace ws but leave this value as it was.
    /// </summary>
    private string wt = ""; //当前使用的ws对应的RcId

    /// <summary>
    /// Reads the to-do view ES_v_WiTodoS. The fixed field list is the whitelist that filter names,
    /// requested output fields and sort fields must all belong to. Page size and number 0 send
    /// getList down its unpaged path, so the filters are bound as parameters and every matching row
    /// is returned.
    /// </summary>
    public IESRecordset GetToDoList(string queryParams, string outerFields, string orderBy)
    {
        //固定字段的待办清单表，使用库表ES_v_WiTodoS
        string strOuterFields = "UserLoginName,UserName,WiId,FstLoginName,FstUserName,FstCreDate,CreDate,CreByLoginName,CreByName,WiDesc,TName,RtName,DlDate,StateDesc,RcId";
        // An empty orderBy becomes "FstCreDate Desc", newest first. A supplied orderBy is checked
        // item by item against the whitelist inside getList before use.
        return getList("ES_v_WiTodoS", strOuterFields, queryParams, outerFields, string.IsNullOrEmpty(orderBy) ? "FstCreDate Desc" : orderBy, 0,0);
    }

    /// <summary>
    /// Same pattern as GetToDoList over ES_v_Reports, with its own whitelist, but forwards perPage
    /// and page. Only when both are above zero does getList fetch a single page; otherwise all rows
    /// are returned.
    /// </summary>
    public IESRecordset GetReports(string queryParams, string outerFields, string orderBy, int perPage, int page)
    {
        return getList("ES_v_Reports", "RcId,RcDesc,RtName,FstLoginName,FstUserName,FstCreDate,LstLoginName,LstUserName,LstUpdDate,State", queryParams, outerFields, string.IsNullOrEmpty (orderBy)?"FstCreDate Desc":orderBy, perPage, page);
    }
    
    /// <summary>
    /// Validates and runs a query on one view. queryParams is XML whose root's direct children each
    /// need name and value attributes, with optional op and value1. Condition names, output fields
    /// and sort fields must appear in the comma-separated strMacroFields. Each condition is kept
    /// twice, as a bound parameter in lstParams and as literal text in filterCondSql, because the
    /// paged path uses the literal text and the unpaged path the parameters.
    /// </summary>
    private IESRecordset getList(string table, string strMacroFields, string queryParams, string outerFields, string orderBy, int pageSize, int pageNo)
    {
        try
        {
            // Literal conditions joined with " and ". Single quotes in values are doubled, so a
            // value O'Neil is written as 'O''Neil'.
            string filterCondSql = "";
            cESParams lstParams = new cESParams();
            
            // Operators accepted from the op attribute. Any other op text is replaced by "="
            // rather than rejected.
            string ops = "=,>,<,>=,<=,<>,like,between";
            // Position of the next parameter in lstParams. A between condition takes two positions
            // and any other condition one. So with a between on the first element and a plain
            // condition on the second, the second is stored at position 2.
            int iPseudoArgIndex;
            //提取查询参数
            #region
            if (!string.IsNullOrEmpty(queryParams))
            {
                XmlDocument xmld = new XmlDocument();
                // With no resolver set, loading the filter XML does not fetch external DTDs or
                // entities.
                xmld.XmlResolver = null;
                try
                {
                    // Malformed XML is recorded with SetErr and null is returned before any query
                    // runs.
                    xmld.LoadXml(queryParams);
                }
                catch (Exception err)
                {
                    SetErr(err);
                    return null;
                }
                XmlElement xe = xmld.DocumentElement;
                // An empty root element means no filter; only direct children of the root are
                // read, nested elements are not.
                if (xe.ChildNodes.Count > 0)
                {
                    iPseudoArgIndex = 0;
                    for (int k = 0; k < xe.ChildNodes.Count; k++)
                    {
                        XmlNode xn = xe.ChildNodes[k];
                        // A child without name or without value is reported through ThrowError
                        // with the element's own XML, so the caller can see which condition was
                        // incomplete.
                        if (xn.Attributes.GetNamedItem("name") == null)
                        {
                            ThrowError("the property 'name' does not exists in " + xn.OuterXml);
                        }
                        if (xn.Attributes.GetNamedItem("value") == null)
                        {
                            ThrowError("the property 'value' does not exists in " + xn.OuterXml);
                        }
                        string name = xn.Attributes.GetNamedItem("name").Value;
                        // Surrounding spaces are removed from the name before the whitelist check;
                        // a name not in strMacroFields is reported with message 34513 and the
                        // name.
                        name = name.Trim(); //首尾可能有空格
                        if (!Pubfunc.f_itemExists(name, strMacroFields, ","))
                        {
                            ThrowError(ResourceExternal.ErrMsg(34513, name));
                        }

                        string value = xn.Attributes.GetNamedItem("value").Value;
                        // value1 serves only as the upper bound of between; when the attribute is
                        // absent it is an empty string.
                        string value1 = xn.Attributes.GetNamedItem("value1") == null ? "" : xn.Attributes.GetNamedItem("value1").Value;
                        //缺省是字符串类型
                        ESDataTypes ft = ESDataTypes.ES_Text;
                        string op = "=";
                        //自动识别日期格式参数，字段名中含有date或time字符，且数据值是yyyy-MM-dd格式
                        if (name.IndexOf("date") > -1 || name.IndexOf("time") > -1)
                        {
                            // A condition becomes a date only if its name contains lowercase
                            // "date" or "time" and the value passes Pubfunc.IsDate. The name match
                            // is case-sensitive, so a name such as FstCreDate, with a capital D,
                            // stays text. Every other condition keeps ES_Text.
                            if (!string.IsNullOrEmpty (value) && Pubfunc.IsDate(value)){
                               ft = ESDataTypes.ES_Datetime;
                            }
                        }
                        // The op attribute is optional; without it the comparison is "=".
                        if (xn.Attributes.GetNamedItem("op") != null)
                        {
                            op = xn.Attributes.GetNamedItem("op").Value;
                            if (!Pubfunc.f_itemExists(op, ops, "," ))
                            {
                                op = "=";
                            }
                        }
                        // Lowercasing lets "BETWEEN" or "Between" select this branch as well.
                        if (op.ToLower() == "between")
                        {//仅针对int,float,date三个类型
                            // Between is bound as two parameters on the same field, value with
                            // ">=" and value1 with "<=", so both bounds are inclusive as in SQL
                            // between. DateTime.Parse fails on an unparsable bound, and that ends
                            // in the outer catch with SetErr and null.
                            switch (ft)
                            {
                                case ESDataTypes.ES_Datetime:
                                    lstParams.SetDate(iPseudoArgIndex, name, DateTime.Parse(value), false, ">=");
                                    iPseudoArgIndex++;
                                    lstParams.SetDate(iPseudoArgIndex, name, DateTime.Parse(value1), false, "<=");
                                    break;
                                case ESDataTypes.ES_Float:
                                    lstParams.SetDouble(iPseudoArgIndex, name, double.Parse(value), false, ">=");
                                    iPseudoArgIndex++;
                                    lstParams.SetDouble(iPseudoArgIndex, name, double.Parse(value1), false, "<=");
                                    break;
                                case ESDataTypes.ES_Int:
                                    lstParams.SetInt(iPseudoArgIndex, name, int.Parse(value), false, ">=");
                                    iPseudoArgIndex++;
                                    lstParams.SetInt(iPseudoArgIndex, name, int.Parse(value1), false, "<=");
                                    break;
                                default:
                                    lstParams.SetText(iPseudoArgIndex, name, value, false, false, ">=");
                                    iPseudoArgIndex++;
                                    lstParams.SetText(iPseudoArgIndex, name, value1, false, false, "<=");
                                    break;
                            }
                            // The literal form keeps one between clause with both bounds quoted.
                            // For example, value 1 and value1 9 give "name between '1' and '9'".
                            Pubfunc.f_appItemToList(string.Format("{0} between '{1}' and '{2}'", name, value.Replace("'", "''"), value1.Replace("'", "''")), ref filterCondSql, " and ");
                        }
                        else
                        {//like = > < <> 等操作符
                            // For single-value operators the value is bound once, with the chosen
                            // operator.
                            switch (ft)
                            {
                                case ESDataTypes.ES_BlobByName:
                                    lstParams.SetBlob(iPseudoArgIndex, name, value, false);
                                    break;
                                case ESDataTypes.ES_Datetime:
                                    lstParams.SetDate(iPseudoArgIndex, name, DateTime.Parse(value), false, op);
                                    break;
                                case ESDataTypes.ES_Float:
                                    lstParams.SetDouble(iPseudoArgIndex, name, double.Parse(value), false, op);
                                    break;
                                case ESDataTypes.ES_Int:
                                    lstParams.SetInt(iPseudoArgIndex, name, int.Parse(value), false, op);
                                    break;
                                default:
                                    lstParams.SetText(iPseudoArgIndex, name, value, false, false, op);
                                    break;
                            }
                            // The literal clause is "name op 'value'". With like, the value is
                            // quoted exactly as given, so any wildcards must already be part of
                            // it.
                            Pubfunc.f_appItemToList(name + " " + op + " '" + value.Replace("'", "''") + "'", ref filterCondSql, " and ");
                        }

                        // Advanced after every element so each condition keeps its own parameter
                        // position.
                        iPseudoArgIndex++;

                    }

                }
            }//end if outerids
            #endregion

            // Output columns default to the whole whitelist. A supplied outerFields is used as
            // given once each comma-separated item has been found in strMacroFields.
            string strFlds = null;
            //提取输出字段列表参数
            if (!string.IsNullOrEmpty(outerFields))
            {
                foreach (string fldName in outerFields.Split(','))
                {
                    if (!Pubfunc.f_itemExists(fldName, strMacroFields, ","))
                    {
                        ThrowError(ResourceExternal.ErrMsg(34513, fldName));
                    }
                }
                strFlds = outerFields;
            }
            else
            {
                strFlds = strMacroFields;
            }

            //提取排序参数
            if (!string.IsNullOrEmpty(orderBy))
            {
                // Each sort item has " desc" and " asc" removed in any letter case and is trimmed
                // before the whitelist check. For example, "FstCreDate Desc" is checked as
                // FstCreDate, while the original orderBy text, suffixes included, is what goes
                // into the query.
                foreach (string fld in orderBy.Split(','))
                {
                    string name = fld;
                    name = Regex.Replace(name, " desc", "", RegexOptions.IgnoreCase);
                    name = Regex.Replace(name, " asc", "", RegexOptions.IgnoreCase);
                    name = name.Trim();
                    if (!Pubfunc.f_itemExists(name, strMacroFields, ","))
                    {
                        ThrowError(34513, name);
                    }
                }
            }

            // Paging needs both pageSize and pageNo above zero. Then the SQL is assembled from the
            // literal filterCondSql, and lstParams plays no part.
            if (pageSize > 0 && pageNo > 0)
            {
                int total = 0;
                string strSql = SqlHelper.MakeSql (strFlds, table, filterCondSql, orderBy, false, false, 0, 0, DBMSTypes.DBMSVoid);
                // getPageData returns the requested page. total receives the overall count here,
                // but getList does not pass it back to its caller.
                return SqlHelper.getPageData (dba, strSql, pageSize, pageNo, ref total, st.dbMajorVersion);
            }
            else
            {
                // The unpaged read goes through SelectTable with the bound parameters;
                // filterCondSql is not used on this path.
                return dba.SelectTable(table, strFlds, lstParams, orderBy);
            }
        }
        catch (Exception err)
        {
            // Any exception while building or running the query is recorded with SetErr, and null
            // is the result.
            SetErr (err);
            return null ;
        }
    }

    //根据outerFields参数，查询报表数据
    public int GetReportData(string rcId, ref string tabNames)
    {
        // Resolves a report case to its template tables and stores them in ws, ready for
        // GetReportDataOfOneTable. Each table name is added to tabNames, separated by commas, and
        // the table count is returned. Exceptions are recorded with SetErr and give 0.
        try
        {
            // wt is set before any check, so it already holds the new id even when the case or its
            // tables cannot be loaded.
            wt = rcId;
            //检查报表id是否存在
            cRepCaseRepo rcRepo = new cRepCaseRepo();
            rcRepo.Connect(this.st);
            cRepCase rc = rcRepo.GetOne(rcId);
            // Errors from cRepCaseRepo are surfaced through ThrowError before rc is looked at. A
            // missing case is reported separately with its id.
            if (rcRepo.ErrNumber != 0)
            {
                ThrowError(rcRepo.ErrInfo);
            }
            if (rc == null)
            {
                ThrowError(rcId+" 不存在");
            }
            string rtId = rc.RtId;
            ESRtTableRepo rtRepo = new ESRtTableRepo();
            rtRepo.Connect(this.st);
            ws = rtRepo.GetAll(rtId, true, false);
            // A failed table load is reported with rtRepo's error text. An empty list is reported
            // as the case's template tables no longer existing.
            if (rtRepo.ErrNumber != 0)
            {
                ThrowError(rtRepo.ErrInfo);
            }
            if (ws.Count == 0)
            {
                ThrowError(rcId+"表单对应的模板数据表已不存在");
            }
            for (int k = 0; k < ws.Count; k++)
            {
                // tabNames is passed by ref into f_appItemToList once per table, so its content on
                // entry is built upon rather than cleared.
                Pubfunc.f_appItemToList(ws[k].Name, ref tabNames, ",");
            }
            return ws.Count;
        }
        catch (Exception err)
        {
            SetErr(err);
            return 0;
        }
    }

    /// <summary>
    /// Reads one table of the case loaded by GetReportData(rcId, ...), taking the table from ws and
    /// the case id from wt. The index is checked against 0 through ws.Count - 1: with three tables,
    /// 0, 1 and 2 are accepted and 3 returns null. This method has no try, so an error inside
    /// GetData is not caught here.
    /// </summary>
    public IESRecordset GetReportDataOfOneTable(int indexBaseOne)
    {
        if (ws.Count == 0)
        {
            return null;
        }
        if (indexBaseOne < 0 || indexBaseOne > ws.Count - 1)
        {
            return null;
        }
        cGetData getData = new cGetData();
        getData.Connect(this.st);
        
        // GetData runs with no paging, no extra filter, no sort, no dependent tables, no user
        // option, user id 0 and stopWfNode false. allPageTotal and orderBy are filled by reference
        // but not used afterwards.
        int allPageTotal = 0;
        string orderBy = "" ;
        ESRtTables dependRts = null;
        CESType_UserOption theUserOption = null;
        int userId = 0;
        bool stopWfNode = false ;
        return getData.GetData(ws[indexBaseOne], ref allPageTotal, ref orderBy, wt, "", 0, 0, "", CESEnum_OrdType.eOrderByNone, "", "", "", dependRts, theUserOption, userId, stopWfNode);
    }

    /// <summary>
    /// Returns one recordset per template table of rtId, keyed by table name. The main table is
    /// paged and filtered, and every other table returns only rows whose RcId appears on that page.
    /// picFlds and linkFlds are appended with "table.field" names of picture and link fields among
    /// the returned columns. An empty page gives an empty dictionary; exceptions give null after
    /// SetErr.
    /// </summary>
    public Dictionary<string, IESRecordset> GetReportData(string rtId, Dictionary<string, string> rcWhere, Dictionary<string, string> dataWhere, string outerFields, string orderBy, int pageSize, int pageNo, ref int total, ref string picFlds, ref string linkFlds)
    {
        ClearErr();
        ESRtTableRepo rtRepo = null;
        ESRtField rtFldItem = null;
        string fldName = null;
        string shortDtName = null, shortFldName = null ;
        string[] pair = null;
        string fields = null;
        Dictionary<string, string> dic = new Dictionary<string, string>();
        try
        {
            rtRepo = new ESRtTableRepo();
            rtRepo.Connect(this.st );
            ws = rtRepo.GetAll(rtId, true);
            // A null table list is reported with rtRepo's error text, and an empty list with
            // resource message R52842.
            if (ws == null)
            {
                ThrowError(rtRepo.ErrInfo);
            }
            if (ws.Count == 0)
            {
                ThrowError(ResourceExternal.LoadResString("R52842", "此模板不存在已创建的数据表"));
            }

            fields = "";
            ESRtTables dts = new ESRtTables();
            // Without outerFields every field of every table is returned, and dts is ws itself, so
            // the main table is ws's first table. Bracketed field names are joined per table in
            // dic, keyed by table name.
            if (string.IsNullOrEmpty(outerFields))
            {
                dts = ws;
                foreach (ESRtTable dt in ws)
                {
                    fields = "";
                    foreach (ESRtField fld in dt.Fields)
                    {
                        Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(fld.Name, dba.DBMSType), ref fields, ",");
                        if (fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                        {
                            Pubfunc.f_appItemToList(string.Format("{0}.{1}", dt.Name, fld.Name), ref picFlds, ",");
                        }
                        if (fld.BaseType == CESEnum_BaseType.esBaseTypeLink)
                        {
                            Pubfunc.f_appItemToList(string.Format("{0}.{1}", dt.Name, fld.Name), ref linkFlds, ",");
                        }
                    }
                    dic.Add(dt.Name, fields);
                }
            }
            else
            {
                //从参数 outerFields 中获取，里面是请求返回的字段列表
                foreach (string item in outerFields.Split(','))
                {
                    // Each requested field must be written as table.field with exactly one dot,
                    // for example "T1.Amount". An item such as "Amount" or "a.b.c" is rejected,
                    // and so is a field that FindFld cannot find in ws.
                    fldName = item ;
                    pair = fldName.Split('.');
                    if (pair.Length != 2)
                    {
                        ThrowError(ResourceExternal.ErrMsg(34513, fldName));
                    }
                    shortDtName = pair[0];
                    shortFldName = pair[1];
                    rtFldItem = ws.FindFld(shortDtName, shortFldName);
                    if (rtFldItem == null)
                    {
                        ThrowError(ResourceExternal.ErrMsg(34513, fldName));
                    }
                    if (rtFldItem.BaseType == CESEnum_BaseType.esBaseTypePic)
                    {
                        Pubfunc.f_appItemToList(fldName, ref picFlds, ",");
                    }
                    if (rtFldItem.BaseType == CESEnum_BaseType.esBaseTypeLink)
                    {
                        Pubfunc.f_appItemToList(fldName, ref linkFlds, ",");
                    }
                    
                    // A table enters dts the first time one of its fields is named, so only tables
                    // with requested fields are queried. Whichever table sits at index 0 of dts
                    // becomes the main, paged table.
                    if (!dts.ContainsKey(shortDtName)) 
                    {
                        dts.Add(shortDtName, ws.Item(shortDtName));
                    }
                    if (!dic.ContainsKey(shortDtName))
                    {
                        dic.Add(shortDtName, ""); //初始化
                    }
                    //存储在当前行中，对应表名的原始字段别名中
                    fields = dic[shortDtName];
                    // Fields are collected per table in dic as a comma-separated, bracketed list
                    // that later becomes that table's select list.
                    Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(shortFldName, dba.DBMSType), ref fields, ",");
                    dic[shortDtName] = fields;


                }

            }

            // Sort clauses grouped by table name. A sort on a table that is not in dts passes
            // validation but is never used.
            Dictionary<string, string> dicOrderBy = new Dictionary<string, string>();

            //提取排序参数
            if (!string.IsNullOrEmpty(orderBy))
            {
                // Sort items are checked the same way as output fields: the direction suffix is
                // stripped and trimmed first, then exactly one dot and a field known to ws are
                // required.
                foreach (string fldWithOrd in orderBy.Split(','))
                {
                    fldName = fldWithOrd;
                    fldName = Regex.Replace(fldName, " desc", "", RegexOptions.IgnoreCase);
                    fldName = Regex.Replace(fldName, " asc", "", RegexOptions.IgnoreCase);
                    fldName = fldName.Trim();
                    pair = fldName.Split('.');
                    if (pair.Length != 2)
                    {
                        ThrowError(ResourceExternal.ErrMsg(34513, fldName));
                    }
                    shortDtName = pair[0];
                    shortFldName = pair[1];
                    rtFldItem = ws.FindFld(shortDtName, shortFldName);
                    if (rtFldItem == null)
                    {
                        ThrowError(ResourceExternal.ErrMsg(34513, fldName));
                    }

                    if (!dicOrderBy.ContainsKey(shortDtName))
                    {
                        dicOrderBy.Add(shortDtName, ""); //初始化
                    }
                    //存储在当前行中，对应表名的原始字段别名中
                    fields = dicOrderBy[shortDtName];
                    // The bare table.field inside the original item is swapped for its bracketed
                    // form and the direction is kept. For example, "T1.Amount desc" becomes
                    // "[T1].[Amount] desc" where the DBMS uses square brackets.
                    Pubfunc.f_appItemToList(fldWithOrd.Replace(fldName, string.Format("{0}.{1}", SqlHelper.AddSquareBrackets(shortDtName, dba.DBMSType), SqlHelper.AddSquareBrackets(shortFldName, dba.DBMSType))), ref fields, ",");
                    dicOrderBy[shortDtName] = fields;
                }
            }

            // Names of the system RcId field and of the two system fields used to order the other
            // tables, taken from SqlHelper so they match the DBMS naming.
            string fldSysRcId =SqlHelper.SysFldName( CESEnum_SysFld.sysRcId);
            string fldSysRn = SqlHelper.SysFldName( CESEnum_SysFld.sysRn);
            string fldSysCn = SqlHelper.SysFldName( CESEnum_SysFld.sysCn);
            string from = "";
            string where = "";
            string orderby = "";
            string strSql;
            int dtIndex;
            int dtTotal;
            Dictionary<string, IESRecordset> rss = new Dictionary<string, IESRecordset>();
            IESRecordset rs = null;

            ESRtTable mainDt = dts.Item(0);
            // The main select always adds the system RcId field, which is needed below to collect
            // the case ids on this page.
            fields = dic[mainDt.Name];
            //添加系统固定字段到业务字段列表中
            fields += "," + fldSysRcId;

            // ES_RepCase is listed in from and tied to the main table by the where condition added
            // below rather than by a join clause.
            from = SqlHelper.AddSquareBrackets( mainDt.Name, dba.DBMSType) + ",ES_RepCase";
            //where中带有查询报表数据的根本条件
            where = "";
            // rcWhere maps a table name to raw SQL condition text, and keys not in ws are skipped.
            // The main table's condition is appended as is. Another table's condition is wrapped
            // in an exists over that table, correlated on the RcId field, roughly exists (select 1
            // from T2 where T1.rcid = T2.rcid and cond).
            if (rcWhere != null && rcWhere.Count > 0)
            {//增加可追加的rcId过滤条件
                foreach (string dtName in rcWhere.Keys)
                {
                    if (ws.ContainsKey(dtName))
                    {
                        if (dtName == mainDt.Name)
                        {
                            Pubfunc.f_appItemToList(rcWhere[dtName], ref where, " and ");
                        }
                        else
                        {
                            Pubfunc.f_appItemToList(string.Format(
                                "exists (select 1 from {4}{0}{5} where {4}{1}{5}.{4}{2}{5}={4}{0}{5}.{4}{2}{5} and {3})",
                                dtName, mainDt.Name, fldSysRcId,  rcWhere[dtName] ,  SqlHelper.LeftSquareBrackets(dba.DBMSType),  SqlHelper.RightSquareBrackets(dba.DBMSType)), ref where, " and ");
                        }
                    }
                }
            }
            // Only cases of this template whose ES_RepCase State is 1 are read, matched to the
            // main table through its RcId field, with rtId inserted as a quoted literal.
            Pubfunc.f_appItemToList(string.Format("ES_RepCase.RtId='{0}' and ES_RepCase.State=1 and {3}{1}{4}.{3}{2}{4}=ES_RepCase.RcId", rtId, mainDt.Name, fldSysRcId,  SqlHelper.LeftSquareBrackets(dba.DBMSType),  SqlHelper.RightSquareBrackets(dba.DBMSType)), ref where, " and ");
            if (dicOrderBy.ContainsKey(mainDt.Name))
            {
                orderby = dicOrderBy[mainDt.Name];
            }
            
            // RcId descending follows any caller sort, so rows with equal sort values still fall
            // in a fixed order from page to page.
            Pubfunc.f_appItemToList(string.Format("{0} desc", fldSysRcId), ref orderby, ",");
            strSql = SqlHelper.MakeSql(fields, from, where, orderby, false, false, 0, 0, DBMSTypes.DBMSVoid);
            // total receives the full row count of the main query, and pageSize and pageNo go to
            // getPageData unchanged.
            rs = SqlHelper.getPageData(dba, strSql, pageSize, pageNo, ref total, st.dbMajorVersion);
            // An empty page returns the empty dictionary at once, and no other table is queried.
            if (rs.eof)
            {
                return rss;
            }

            // Builds a quoted, comma-separated list of this page's case ids, for example '7','9'
            // for ids 7 and 9, which limits every other table below.
            string strRcIds = "";
            while (!rs.eof)
            {
                Pubfunc.f_appItemToList(string.Format("'{0}'", rs.get_fieldsText(fldSysRcId)), ref strRcIds, ",");
                rs.MoveNext();
            }
            // The loop left the recordset at eof, and MoveFirst rewinds it because it is returned
            // to the caller. The id list is read before decryption is applied.
            rs.MoveFirst();
            //解密数据集中的密文数据
            rs = DBHelper.DataDecryptSM4_rs(rs, mainDt.hasDataEncryptFld);

            //存储在数组中，表名为键值
            rss.Add(mainDt.Name, rs);

            dtTotal = 0;
            // The remaining tables in dts start at index 1. Each is read unpaged, limited to the
            // page's ids, to the caller's non-empty dataWhere entry for that table, and to the
            // same State = 1 case match.
            for (dtIndex = 1; dtIndex < dts.Count; dtIndex++)
            {
                mainDt = dts.Item(dtIndex);
                fields = dic[mainDt.Name];
                fields += "," + fldSysRcId;
                from = SqlHelper.AddSquareBrackets(mainDt.Name, dba.DBMSType) + ",ES_RepCase";

                where = string.Format("{3}{0}{4}.{1} in ({2})", mainDt.Name, fldSysRcId, strRcIds,  SqlHelper.LeftSquareBrackets(dba.DBMSType),  SqlHelper.RightSquareBrackets(dba.DBMSType));
                // dataWhere applies only to these other tables, while rcWhere applies only to the
                // main query.
                if (dataWhere != null)
                {
                    if (dataWhere.ContainsKey(mainDt.Name))
                    {
                        string condExtern = dataWhere[mainDt.Name];
                        if (!string.IsNullOrEmpty(condExtern))
                        {
                            Pubfunc.f_appItemToList(condExtern, ref where, " and ");
                        }
                    }
                }
                orderby = "";
                Pubfunc.f_appItemToList(string.Format("ES_RepCase.RtId='{0}' and ES_RepCase.State=1 and {3}{1}{4}.{3}{2}{4}=ES_RepCase.RcId", rtId, mainDt.Name, fldSysRcId, SqlHelper.LeftSquareBrackets(dba.DBMSType),  SqlHelper.RightSquareBrackets(dba.DBMSType)), ref where, " and ");
                if (dicOrderBy.ContainsKey(mainDt.Name))
                {
                    orderby = dicOrderBy[mainDt.Name];
                }
                // Rows of these tables are sorted by any caller sort for the table, then by
                // fldSysRn and fldSysCn.
                Pubfunc.f_appItemToList(string.Format("{0},{1}", fldSysRn, fldSysCn), ref orderby, ",");
                strSql = SqlHelper.MakeSql(fields, from, where, orderby, false, false, 0, 0, DBMSTypes.DBMSVoid);
                // dtTotal receives this table's row count and is not used further.
                rs = SqlHelper.getPageData (dba, strSql, 0, 0, ref dtTotal, st.dbMajorVersion);
                rs = DBHelper.DataDecryptSM4_rs(rs, mainDt.hasDataEncryptFld);
                rss.Add(mainDt.Name, rs);
                
            }
            return rss;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return null;
        }
    }

    /// <summary>
    /// Same flow as GetReportData(rtId, ...), limited to what userId may read, and it also returns
    /// the main table's name through mainDtName. A user without read rights, or with no authorised
    /// data, gets an empty dictionary and total 0 before any field handling.
    /// </summary>
    public Dictionary<string, IESRecordset> GetReportDataByUser(string rtId, int userId, Dictionary<string, string> rcWhere, Dictionary<string, string> dataWhere, string outerFields, string orderBy, int pageSize, int pageNo, ref int total, ref string picFlds, ref string linkFlds, ref string mainDtName)
    {
        ClearErr();
        ESRtTableRepo rtRepo = null;
        cTmpRepo tmpRepo = null;
        string authRcTable = "";
        cUserTmpAcl userTmpAcl = new cUserTmpAcl();
        string hiddenFlds = "";
        int i = 0;
        string dtNameByShowStyle = "";
        ESRtField rtFldItem = null;
        string fldName = null;
        string shortDtName = null, shortFldName = null;
        string[] pair = null;
        string fields = null;
        Dictionary<string, string> dic = new Dictionary<string, string>();
        try
        {
            rtRepo = new ESRtTableRepo();
            rtRepo.Connect(this.st);
            ws = rtRepo.GetAll(rtId, true);
            if (ws == null)
            {
                ThrowError(rtRepo.ErrInfo);
            }
            if (ws.Count == 0)
            {
                ThrowError(ResourceExternal.LoadResString("R52842", "此模板不存在已创建的数据表"));
            }

            tmpRepo = new cTmpRepo();
            tmpRepo.Connect(dba);
            // GetUserAuthData_ fills hiddenFlds and userTmpAcl by reference and returns
            // authRcTable. Both the read flag and a non-empty authRcTable are required to go on.
            authRcTable = tmpRepo.GetUserAuthData_(rtId, userId, 0, ref hiddenFlds, ref userTmpAcl);
            if (!userTmpAcl.read || string.IsNullOrEmpty(authRcTable))
            {
                total = 0;
                return new Dictionary<string, IESRecordset>() ;
            }

            // Every template table in ws receives the same AuthData and HiddenFlds before ws is
            // handed to addForAclByUser.
            for (i = 0; i < ws.Count; i++)
            {
                ws.Item(i).AuthData = authRcTable;
                ws.Item(i).HiddenFlds = hiddenFlds;
            }

            dtNameByShowStyle = "";
            // The first table whose Style is simple is the one the permission filter is computed
            // for. If no table is simple, the main table is used instead.
            for (i = 0; i < ws.Count; i++)
            {
                if (ws.Item(i).Style == CESEnum_TabStyle.simple)
                {
                    dtNameByShowStyle = ws.Item(i).Name;
                    break;
                }
            }

            fields = "";
            ESRtTables dts = new ESRtTables();
            // Builds the per-table field lists and the picture and link name lists exactly as
            // GetReportData(rtId, ...) does.
            if (string.IsNullOrEmpty(outerFields))
            {
                dts = ws;
                foreach (ESRtTable dt in ws)
                {
                    fields = "";
                    foreach (ESRtField fld in dt.Fields)
                    {
                        Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(fld.Name, dba.DBMSType), ref fields, ",");
                        if (fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                        {
                            Pubfunc.f_appItemToList(string.Format("{0}.{1}", dt.Name, fld.Name), ref picFlds, ",");
                        }
                        if (fld.BaseType == CESEnum_BaseType.esBaseTypeLink)
                        {
                            Pubfunc.f_appItemToList(string.Format("{0}.{1}", dt.Name, fld.Name), ref linkFlds, ",");
                        }
                    }
                    dic.Add(dt.Name, fields);
                }
            }
            else
            {
                //从参数 outerFields 中获取，里面是请求返回的字段列表
                foreach (string item in outerFields.Split(','))
                {
                    fldName = item;
                    pair = fldName.Split('.');
                    if (pair.Length != 2)
                    {
                        ThrowError(ResourceExternal.ErrMsg(34513, fldName));
                    }
                    shortDtName = pair[0];
                    shortFldName = pair[1];
                    // As in the other overload, the field must be found in ws as table.field, and
                    // the table at index 0 of dts becomes the main table.
                    rtFldItem = ws.FindFld(shortDtName, shortFldName);
                    if (rtFldItem == null)
                    {
                        ThrowError(ResourceExternal.ErrMsg(34513, fldName));
                    }
                    if (rtFldItem.BaseType == CESEnum_BaseType.esBaseTypePic)
                    {
                        Pubfunc.f_appItemToList(fldName, ref picFlds, ",");
                    }
                    if (rtFldItem.BaseType == CESEnum_BaseType.esBaseTypeLink)
                    {
                        Pubfunc.f_appItemToList(fldName, ref linkFlds, ",");
                    }
                    
                    if (!dts.ContainsKey(shortDtName))
                    {
                        dts.Add(shortDtName, ws.Item(shortDtName));
                    }
                    if (!dic.ContainsKey(shortDtName))
                    {
                        dic.Add(shortDtName, ""); //初始化
                    }
                    //存储在当前行中，对应表名的原始字段别名中
                    fields = dic[shortDtName];
                    Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(shortFldName, dba.DBMSType), ref fields, ",");
                    dic[shortDtName] = fields;
                }

            }

            Dictionary<string, string> dicOrderBy = new Dictionary<string, string>();
            //提取排序参数
            if (!string.IsNullOrEmpty(orderBy))
            {
                // Sort items are validated and bracketed per table just as in GetReportData(rtId,
                // ...).
                foreach (string fldWithOrd in orderBy.Split(','))
                {
                    fldName = fldWithOrd;
                    fldName = Regex.Replace(fldName, " desc", "", RegexOptions.IgnoreCase);
                    fldName = Regex.Replace(fldName, " asc", "", RegexOptions.IgnoreCase);
                    fldName = fldName.Trim();
                    pair = fldName.Split('.');
                    if (pair.Length != 2)
                    {
                        ThrowError(ResourceExternal.ErrMsg(34513, fldName));
                    }
                    shortDtName = pair[0];
                    shortFldName = pair[1];
                    rtFldItem = ws.FindFld(shortDtName, shortFldName);
                    if (rtFldItem == null)
                    {
                        ThrowError(ResourceExternal.ErrMsg(34513, fldName));
                    }

                    if (!dicOrderBy.ContainsKey(shortDtName))
                    {
                        dicOrderBy.Add(shortDtName, ""); //初始化
                    }
                    //存储在当前行中，对应表名的原始字段别名中
                    fields = dicOrderBy[shortDtName];

                    Pubfunc.f_appItemToList(fldWithOrd.Replace(fldName, string.Format("{0}.{1}", SqlHelper.AddSquareBrackets(shortDtName, dba.DBMSType), SqlHelper.AddSquareBrackets(shortFldName, dba.DBMSType))), ref fields, ",");
                    dicOrderBy[shortDtName] = fields;
                }
            }

            string fldSysRcId = SqlHelper.SysFldName (CESEnum_SysFld.sysRcId);
            string fldSysRn = SqlHelper.SysFldName (CESEnum_SysFld.sysRn);
            string fldSysCn = SqlHelper.SysFldName (CESEnum_SysFld.sysCn);
            string from = "";
            string where = "";
            string orderby = "";
            string strSql;
            int dtIndex;
            int dtTotal;
            Dictionary<string, IESRecordset> rss = new Dictionary<string, IESRecordset>();
            IESRecordset rs = null;
            // Position 0 of dts decides the main table; its name is also handed back through
            // mainDtName.
            ESRtTable mainDt = dts.Item(0);

            if (string.IsNullOrEmpty(dtNameByShowStyle))
            {
                dtNameByShowStyle = mainDt.Name;
            }

            mainDtName = mainDt.Name;

            fields = dic[mainDt.Name];
            fields += "," + fldSysRcId;
            from = SqlHelper.AddSquareBrackets(mainDt.Name, dba.DBMSType) + ",ES_RepCase";
            //where中带有查询报表数据的根本条件
            where = "";
            if (rcWhere != null && rcWhere.Count > 0)
            {//增加可追加的rcId过滤条件
                foreach (string dtName in rcWhere.Keys)
                {
                    if (ws.ContainsKey(dtName))
                    {
                        if (dtName == mainDt.Name)
                        {
                            Pubfunc.f_appItemToList(rcWhere[dtName], ref where, " and ");
                        }
                        else
                        {
                            Pubfunc.f_appItemToList(string.Format(
                                "exists (select 1 from {4}{0}{5} where {4}{1}{5}.{4}{2}{5}={4}{0}{5}.{4}{2}{5} and {3})",
                                dtName, mainDt.Name, fldSysRcId,  rcWhere[dtName] ,  SqlHelper.LeftSquareBrackets(dba.DBMSType),  SqlHelper.RightSquareBrackets(dba.DBMSType)), ref where, " and ");
                        }
                    }
                }
            }
            // Limits the main query to active cases of this template, as in the other overload,
            // before the permission condition is added.
            Pubfunc.f_appItemToList(string.Format("ES_RepCase.RtId='{0}' and ES_RepCase.State=1 and {3}{1}{4}.{3}{2}{4}=ES_RepCase.RcId", rtId, mainDt.Name, fldSysRcId,  SqlHelper.LeftSquareBrackets(dba.DBMSType),  SqlHelper.RightSquareBrackets(dba.DBMSType)), ref where, " and ");

            //添加按查看权限限定的表单范围过滤条件
            //where += and [dtNameByShowStyle].[RcId] in (select [RcId] from #t_authRc) ; 或者增加#t_authRc表 到from中，然后增加where条件表RcId对应相同
            if (!addForAclByUser(ws, dtNameByShowStyle, mainDt.Name, userId, ref from, ref where))
            {
                // addForAclByUser returns false when no permission query could be built for this
                // user. The result is then empty, with total set to 0.
                total = 0;
                return rss;
            }

            if (dicOrderBy.ContainsKey(mainDt.Name))
            {
                orderby = dicOrderBy[mainDt.Name];
            }
            // RcId descending again serves as the last sort key so paging stays stable.
            Pubfunc.f_appItemToList(string.Format("{0} desc", fldSysRcId), ref orderby, ",");
            strSql = SqlHelper.MakeSql(fields, from, where, orderby, false, false, 0, 0, DBMSTypes.DBMSVoid);
            // Only the main query is paged, and its count goes to total.
            rs = SqlHelper.getPageData (dba, strSql, pageSize, pageNo, ref total, st.dbMajorVersion);
            if (rs.eof)
            {
                return rss;
            }
            string strRcIds = "";
            while (!rs.eof)
            {
                Pubfunc.f_appItemToList(string.Format("'{0}'", rs.get_fieldsText(fldSysRcId)), ref strRcIds, ",");
                rs.MoveNext();
            }
            rs.MoveFirst();
            //解密数据集中的密文数据
            rs = DBHelper.DataDecryptSM4_rs(rs, mainDt.hasDataEncryptFld);
            //存储在键值为表名的数组中
            rss.Add(mainDt.Name, rs);

            dtTotal = 0;

            // The other tables are limited only by the ids on the already filtered page, so the
            // permission check reaches them through those ids rather than being repeated.
            for (dtIndex = 1; dtIndex < dts.Count; dtIndex++)
            {
                mainDt = dts.Item(dtIndex);
                fields = dic[mainDt.Name];
                fields += "," + fldSysRcId;
                from =  SqlHelper.AddSquareBrackets(mainDt.Name, dba.DBMSType) + ",ES_RepCase";


                //where增加返回那些满足上面第一个数据集结果集RcID在此表字段fldRcId(RcID)中的字段
                where = string.Format("{3}{0}{4}.{1} in ({2})", mainDt.Name, fldSysRcId, strRcIds,  SqlHelper.LeftSquareBrackets(dba.DBMSType),  SqlHelper.RightSquareBrackets(dba.DBMSType));
                if (dataWhere != null)
                {
                    if (dataWhere.ContainsKey(mainDt.Name))
                    {
                        string condExtern = dataWhere[mainDt.Name];
                        if (!string.IsNullOrEmpty(condExtern))
                        {
                            Pubfunc.f_appItemToList(condExtern, ref where, " and ");
                        }
                    }
                }
                orderby = "";
                Pubfunc.f_appItemToList(string.Format("ES_RepCase.RtId='{0}' and ES_RepCase.State=1 and {3}{1}{4}.{3}{2}{4}=ES_RepCase.RcId", rtId, mainDt.Name, fldSysRcId,  SqlHelper.LeftSquareBrackets(dba.DBMSType),  SqlHelper.RightSquareBrackets(dba.DBMSType)), ref where, " and ");
                if (dicOrderBy.ContainsKey(mainDt.Name))
                {
                    orderby = dicOrderBy[mainDt.Name];
                }
                Pubfunc.f_appItemToList(string.Format("{0},{1}", fldSysRn, fldSysCn), ref orderby, ",");
                strSql = SqlHelper.MakeSql(fields, from, where, orderby, false, false, 0, 0, DBMSTypes.DBMSVoid);

                // Child tables are read unpaged. dtTotal is overwritten on every iteration and not
                // returned.
                rs = SqlHelper.getPageData (dba, strSql, 0, 0, ref dtTotal, st.dbMajorVersion);
                //解密数据集中的密文数据
                rs = DBHelper.DataDecryptSM4_rs(rs, mainDt.hasDataEncryptFld);

                //存储在数组中，表名为键值
                rss.Add(mainDt.Name, rs);
            }
            return rss;

        }
        catch (Exception ex)
        {
            SetErr(ex);
            return null;
        }
    }

    /// <summary>
    /// 在web查看上下文中使用的追加查看权限的WHERE查询过滤条件
    /// </summary>
    /// <param name="rts"></param>
    /// <param name="style"></param>
    /// <param name="dtName">主数据表名称</param>
    /// <param name="cond"></param>
    /// <returns></returns>
    private bool addForAclByUser(
        ESRtTables rts,
        string style,
        string dtName
        , int userId,
        ref string authTable,
        ref string cond
        )
    {
        // Extends the caller's from list (authTable) and where text (cond) in place with the
        // user's read restriction. It returns false when GetWhereForAllrcIdByUser_ yields no SQL.
        // style names the table the permission check is computed for, and dtName is the main
        // table.
        cGetData getData = new cGetData();
        getData.Connect(this.st);
        string strSqlForWKDefIdList = "";
        string strSql = getData.GetWhereForAllrcIdByUser_(rts, style, userId, ref strSqlForWKDefIdList, false);
        if (string.IsNullOrEmpty (strSql))
        {
            //无查看权限时不能获取数据
            return false;
        }
        // The lighter form is used when the main table's Style is simple and strSqlForWKDefIdList
        // is non-empty with no literal " or " (lowercase, spaces around). In that case only that
        // text is added in parentheses. Otherwise the full permission query is used.
        if (rts.Item(dtName).Style == CESEnum_TabStyle.simple && !string.IsNullOrEmpty(strSqlForWKDefIdList) && strSqlForWKDefIdList.Contains(" or ") == false)
        {
            Pubfunc.f_appItemToList( "("+ strSqlForWKDefIdList + ")", ref cond, " and ");
        }
        else
        {
            string authRcTable = SqlHelper.AddSquareBrackets("#t_authRc", dba.DBMSType);
            // The full permission query is added to from as a derived table named #t_authRc and
            // matched to ES_RepCase on RcId. For example, from "[T1],ES_RepCase" becomes
            // "[T1],ES_RepCase,(perm sql) as [#t_authRc]".
            authTable += "," + "(" + strSql + ") as "+authRcTable;
            Pubfunc.f_appItemToList("ES_RepCase.RcId" + "="+ authRcTable +".RcId", ref cond, " and ");
        }
        return true;
    }

    /// <summary>
    /// Runs a configured query: the main data set qry.Ds is paged, then each sub-table in
    /// qry.SubTabs is read for the main rows on that page, with results keyed by table name.
    /// outerFields, conds and orderBy refer to fields as alias.fieldAlias, which are mapped to real
    /// column names in the SQL. hiddenFlds and joinMainFlds are cleared and refilled: the first
    /// lists columns added only for joins or to keep the select valid, the second maps each
    /// sub-table's main field to its own join field.
    /// </summary>
    public Dictionary<string, IESRecordset> GetQryData(
        cESQry qry,
        List<CESType_ESQryCond> conds,
        string outerFields,
        string orderBy,
        int pageSize,
        int pageNo,
        //0是主列表数据，其他dtName是子列表数据
        ref int total,
        ref List<string> hiddenFlds,
        ref Dictionary<string, Dictionary<string, string>> joinMainFlds
        )
    {
        ClearErr();
        // dic1 maps a table name to its field definitions, and dic2 maps the alias used in
        // requests to the table name. When there is no alias, the table name itself is the key.
        // dic3 maps "alias.fieldAlias" to the field's FldName, and dic4 maps a table name to each
        // sorted FldName with " asc" or " desc".
        Dictionary<string, cESQryFlds> dic1 = new Dictionary<string, cESQryFlds>();
        Dictionary<string, string> dic2 = new Dictionary<string, string>();
        Dictionary<string, string> dic3 = new Dictionary<string, string>();
        Dictionary<string, Dictionary<string, string>> dic4 = new Dictionary<string, Dictionary<string, string>>();
        
        try
        {
            hiddenFlds.Clear();
            joinMainFlds.Clear();

            dic1.Add(qry.Ds.DtName, qry.Flds);
            // Two tables sharing an alias, or one sub-table listed twice, make Dictionary.Add
            // throw, which ends in SetErr and null.
            dic2.Add(string.IsNullOrEmpty(qry.Ds.Alias) ? qry.Ds.DtName : qry.Ds.Alias, qry.Ds.DtName);
            foreach (cESQrySubTab item in qry.SubTabs)
            {
                dic2.Add(string.IsNullOrEmpty(item.Alias) ? item.DtName : item.Alias, item.DtName);
                dic1.Add(item.DtName, item.Flds);
            }
            foreach (string shortTabName in dic2.Keys)
            {
                foreach (cESQryFld fldItem in dic1[dic2[shortTabName]])
                {
                    // For example, main table Orders with alias O and a field whose FldName is Amt
                    // and alias Total gives the dic3 entry "O.Total" -> "Amt". Without aliases the
                    // key would be "Orders.Amt".
                    dic3.Add(shortTabName + "." + (string.IsNullOrEmpty(fldItem.Alias) ? fldItem.FldName : fldItem.Alias), fldItem.FldName);
                    // Sort directions from the definition are seeded here; the orderBy argument
                    // can later replace them field by field.
                    if (fldItem.OrdType != CESEnum_OrdType.eOrderByNone)
                    {
                        if (!dic4.ContainsKey(dic2[shortTabName]))
                        {
                            dic4.Add(dic2[shortTabName], new Dictionary<string, string>());
                        }
                        if (!dic4[dic2[shortTabName]].ContainsKey(fldItem.FldName))
                        {
                            dic4[dic2[shortTabName]].Add(fldItem.FldName, fldItem.OrdType == CESEnum_OrdType.eOrderByAsc ? " asc" : " desc");
                        }
                    }
                }
            }

            Dictionary<string, Dictionary<string, string>> dic = new Dictionary<string, Dictionary<string, string>>();
            // Without outerFields every defined field of every table is output. Otherwise the main
            // table is always present, even with no fields, and a sub-table is read only when one
            // of its fields is requested.
            if (string.IsNullOrEmpty(outerFields))
            {
                foreach (string tabName in dic1.Keys)
                {
                    Dictionary<string, string> dic5 = new Dictionary<string, string>();
                    foreach (cESQryFld fldItem in dic1[tabName])
                    {
                        dic5.Add(fldItem.FldName, fldItem.RealName);
                    }
                    dic.Add(tabName, dic5);
                }
            }
            else
            {
                dic.Add(qry.Ds.DtName, new Dictionary<string, string>());
                // Entries are trimmed, blanks dropped and exact duplicates removed, so "O.Total,
                // ,O.Total" leaves just "O.Total". If nothing is left, message 34513 is reported
                // with the whole outerFields text.
                string[] outerFieldsArray = outerFields.Split(',').Select(fieldText => fieldText.Trim()).Where(fieldText => !string.IsNullOrEmpty(fieldText)).Distinct().ToArray();
                if (outerFieldsArray.Length == 0)
                {
                    ThrowError(ResourceExternal.ErrMsg(34513, outerFields));
                }
                string fldName;
                for (int i = 0; i < outerFieldsArray.Length; i++)
                {
                    fldName = outerFieldsArray[i];
                    if (!dic3.ContainsKey(fldName))
                    {
                        ThrowError(ResourceExternal.ErrMsg(34513, fldName));
                    }
                    // The alias before the first dot selects the table through dic2, and dic3
                    // gives the FldName whose definition supplies RealName.
                    string shortTabName = dic2[fldName.Split('.')[0]];
                    string shortFldName = dic3[fldName];
                    cESQryFld fld = dic1[shortTabName].FirstOrDefault(qryFld => qryFld.FldName == shortFldName);
                    if (!dic.ContainsKey(shortTabName))
                    {
                        dic.Add(shortTabName, new Dictionary<string, string>());
                    }
                    //选择输出字段的别名就是字段的realName
                    dic[shortTabName].Add(fld.FldName, fld.RealName);
                }
            }
            Dictionary<string, string> subTabJoinMainCondDic = new Dictionary<string, string>();
            ESDBTableRepo dbTabRepo = null;
            ESDBTables dbTabs = null;

            // For each output sub-table with a JoinCond, the XML root's children carry left, op
            // and right. Each child is written as left, op and right run together, and all of them
            // are joined with " and ". For example, left "M.Id", op "=", right "S.MId" gives
            // "M.Id=S.MId".
            foreach (string tabName in dic.Keys)
            {
                //获取子表(从表)的关联条件
                if (tabName != qry.Ds.DtName)
                {
                    var subTabDef = qry.SubTabs.FirstOrDefault(subTabItem => subTabItem.DtName == tabName);
                    if (!string.IsNullOrEmpty(subTabDef.JoinCond))
                    {
                        List<string> lst = new List<string>();
                        //从xml提取关联条件，拼接成字符串条件
                        XmlDocument xmld = new XmlDocument();
                        xmld.LoadXml(subTabDef.JoinCond);
                        foreach (XmlElement xe in xmld.DocumentElement.ChildNodes)
                        {
                            string left = xe.GetAttribute("left");
                            string right = xe.GetAttribute("right");
                            string op = xe.GetAttribute("op");
                            if (!joinMainFlds.ContainsKey(tabName))
                            {
                                joinMainFlds.Add(tabName, new Dictionary<string, string>());
                            }
                            // A side counts as the main table only when it starts with the main
                            // DtName and a dot, not the alias. In the example above, main table M
                            // gives joinMainFlds[S][Id] = MId. The same main field twice in one
                            // sub-table's JoinCond makes Add throw.
                            if (left.StartsWith(qry.Ds.DtName + "."))
                            {
                                joinMainFlds[tabName].Add(left.Substring(left.IndexOf('.') + 1), (right.Substring(right.IndexOf('.') + 1)));
                            }
                            if (right.StartsWith(qry.Ds.DtName + "."))
                            {
                                joinMainFlds[tabName].Add (right.Substring(right.IndexOf('.') + 1), left.Substring(left.IndexOf('.') + 1)) ;
                            }
   
                            lst.Add(string.Format("{0}{1}{2}", left, op, right));
                        }
                        subTabJoinMainCondDic.Add(tabName, string.Join(" and ", lst));
                    }
                }
            }


            //where条件
            Dictionary<string, string> whereDic = new Dictionary<string, string>();
            if (conds != null)
            {
                // Conditions are grouped by the text before the first dot, and a group with an
                // empty prefix is skipped. Every condition field must be in dic3. Each group
                // becomes one where clause built by Filter2WhereClause from real column names and
                // stored under the table name.
                foreach (var grp in conds.GroupBy(qryCond => qryCond.Field.Split('.')[0]))
                {
                    if (!string.IsNullOrEmpty(grp.Key))
                    {
                        CESType_DataFilterCond filterData = new CESType_DataFilterCond();
                        foreach (var cond in grp)
                        {
                            if (!dic3.ContainsKey(cond.Field))
                            {
                                ThrowError(ResourceExternal.ErrMsg(34513, cond.Field));
                            }
                            string shortTabName = dic2[grp.Key];
                            string shortFldName = dic3[cond.Field];
                            cESQryFld fld = dic1[shortTabName].FirstOrDefault(qryFld => qryFld.FldName == shortFldName);
                            CESType_DataFilterCondItem condItem = new CESType_DataFilterCondItem()
                            {
                                BaseType = fld.BaseType,
                                FName = fld.RealName,
                                op = cond.Op,
                                v = cond.Value,
                                v1 = cond.Value1
                            };

                            filterData.CondList.Add(condItem);
                        }
                        string sql = RulePubFunc.Filter2WhereClause (dba, filterData) ;
                        //whereDic的键，是查询条件中字段的模板表名，区别子列表(从表)关联主表的关联条件的键
                        whereDic.Add(dic2[grp.Key], sql);
                    }
                }
            }
            if (!string.IsNullOrEmpty(orderBy))
            {
                //支持多字段排序条件，处理排序方式的条件
                //CESEnum_OrdType.eOrderByAsc时仅投入fldName
                //CESEnum_OrdType.eOrderByDesc时需要是fldName 加空格 加关键字 desc
                //循环处理排序条件的所有字段
                foreach (string fldItem in orderBy.Split(','))
                {
                    //获取字段的排序方式，关键字判断可能的后缀，判断前先去掉首尾空格
                    string ordType = "";
                    // Each sort item is trimmed, and a trailing " desc" or " asc" in any case is
                    // split off. For example, "O.Total DESC" gives field "O.Total" and " desc". An
                    // item without a suffix stores an empty direction.
                    string fldName = fldItem.Trim();
                    if (fldName.EndsWith(" desc", System.StringComparison.CurrentCultureIgnoreCase))
                    {
                        ordType = " desc";
                        fldName = fldName.Substring(0, fldName.Length - ordType.Length).Trim();
                    }
                    else if (fldName.EndsWith(" asc", System.StringComparison.CurrentCultureIgnoreCase))
                    {
                        ordType = " asc";
                        fldName = fldName.Substring(0, fldName.Length - ordType.Length).Trim();
                    }
                    //判断指定字段是否存在对应的字段
                    if (!dic3.ContainsKey(fldName))
                    {
                        ThrowError(ResourceExternal.ErrMsg(34513, fldName));
                    }
                    string shortTabName = dic2[fldName.Split('.')[0]];
                    string shortFldName = dic3[fldName];
                    if (!dic4.ContainsKey(shortTabName))
                    {
                        dic4.Add(shortTabName, new Dictionary<string, string>());
                    }
                    if (dic4[shortTabName].ContainsKey(shortFldName))
                    {
                        // Removing and re-adding replaces any defined direction for this one
                        // field. Defined sorts on other fields of the table stay in place.
                        dic4[shortTabName].Remove(shortFldName);
                    }
                    dic4[shortTabName].Add(shortFldName, ordType);
                }
            }

            //数据表服务仓，读取表数据真实的信息，他的名字将被作为返回的数据结果集的对应键
            dbTabRepo = new ESDBTableRepo();
            // Table metadata for every output table supplies the real table and column names; its
            // names become the keys of the result.
            dbTabRepo.Connect(this.st);
            //构建个过滤结构，包含传入的数据表名称
            CESType_FilterTable treeForRepo = new CESType_FilterTable()
            {
                dtNames = string.Join(",", dic.Keys)
            };
            // The result feeds dicTabNameReal, from table name to real table name. ToDictionary
            // throws if GetAll returns a name twice.
            dbTabs = dbTabRepo.GetAll(treeForRepo, true);
            //使用实际表名和表数据真实名称配对Hash表提供数据表真实名引用
            Dictionary<string, string> dicTabNameReal= dbTabs.ToDictionary (dbTab => dbTab.Name, dbTab => dbTab.RealName);


            string fields = "";
            string from = "";
            string where = "";
            string orderby = "";
            string strSql;
            IESRecordset rs = null;
            Dictionary<string, IESRecordset> rss = new Dictionary<string, IESRecordset>();

            string mainDtName = qry.Ds.DtName;


            //构建主查询的输出字段，和临时使用的从查询的关联字段
            Dictionary<string, string> dictFlds = new Dictionary<string, string>(dic[mainDtName]);
            //加上子表关联主表时用到的主表字段
            foreach (string dtName in joinMainFlds.Keys)
            {
                // Main-table join fields that are not already output are added from dbTabs and
                // listed in hiddenFlds as "main.field". Each main row then carries the values
                // needed to filter the sub-tables.
                foreach (string fldRealName in joinMainFlds[dtName].Keys)
                {
                    if (!dictFlds.ContainsKey(fldRealName))
                    {
                        ESDBField fld = dbTabs.FindFld(mainDtName, fldRealName);
                        dictFlds.Add(fldRealName, fld.RealName);
                        hiddenFlds.Add(mainDtName + "." + fldRealName);
                    }
                }
            }

            // Each column is written as [RealName] as [FldName], so the recordsets expose FldName
            // rather than the real column name.
            fields = string.Join(",", dictFlds.Select (fldPair => string.Format("{0} as {1}", SqlHelper.AddSquareBrackets (fldPair.Value, dba.DBMSType), SqlHelper.AddSquareBrackets (fldPair.Key, dba.DBMSType))));
            // When the main table has no output columns, a constant empty column named _empty
            // keeps the select valid and is marked hidden.
            if (string.IsNullOrEmpty(fields))
            {
                fields = string.Format("'' as {0}", SqlHelper.AddSquareBrackets ("_empty" ,dba.DBMSType)) ; 
                hiddenFlds.Add (string.Format ("{0}._empty" , mainDtName )) ;
            }
            //使用数据集名称的别名引用功能
            from = string.Format("{0} as {1}", SqlHelper.AddSquareBrackets (dicTabNameReal[mainDtName], dba.DBMSType),  SqlHelper.AddSquareBrackets (mainDtName, dba.DBMSType)) ;
            where = "";
            // A non-empty DtFilter switches to the stored SQL: the sql attribute on qry.Spec's
            // root is cut at the first " order by ", and what follows " from [DtName] where "
            // becomes the starting where. For example, "select * from [M] where a=1 order by b"
            // leaves "a=1". Both matches are case-sensitive, and a missing attribute yields an
            // empty string, leaving where empty.
            if (!string.IsNullOrEmpty(qry.Ds.DtFilter))
            {
                //处理表自定义查询时
                XmlDocument xmld = new XmlDocument();
                xmld.LoadXml(qry.Spec);

                string  tempSql = xmld.DocumentElement.GetAttribute("sql");
                if (tempSql != null)
                {
                    string prefixForOrder = " order by " ;
                    if (tempSql.IndexOf (prefixForOrder) > -1){
                       //去除order by 以及后面的排序字段部份，仅保留限定条件WHERE查询部份
                       tempSql = tempSql.Substring(0,  tempSql.IndexOf (prefixForOrder) );
                    }
                    //主表的自定义查询的sql语句的固定前部份和其他WHERE条件
                    string prefixForQuery = string.Format(" from {0} where ", SqlHelper.AddSquareBrackets (qry.Ds.DtName , dba.DBMSType)) ;
                    if (tempSql.IndexOf (prefixForQuery) > -1){
                       //去除主查询 select *  from tabname where主要的固定为部份，带上WHERE限定条件。用于后续查询可在此条件追加AND子查询条件。                       
                       where = tempSql.Substring(tempSql.IndexOf (prefixForQuery) + prefixForQuery.Length  );
                    }
                }
                
            }

            // Main-table conditions are appended directly. A sub-table's conditions become exists
            // (select 1 from [real] as [name] where joinCond and cond), so they decide which main
            // rows are returned, not which sub-table rows.
            if (whereDic != null && whereDic.Count > 0)
            {
                foreach (string tabName in whereDic.Keys)
                {
                    if (tabName == mainDtName)
                    {
                        Pubfunc.f_appItemToList(whereDic[tabName], ref where, " and ");
                    }
                    else
                    {
                        cESQrySubTab condSubTab = qry.SubTabs.FirstOrDefault(subTabItem => subTabItem.DtName == tabName);
                        if (condSubTab != null)
                        {
                            string joinCond = "";
                            if (subTabJoinMainCondDic.ContainsKey(condSubTab.DtName))
                            {
                                joinCond = subTabJoinMainCondDic[condSubTab.DtName];
                            }
                            //子列表(从表)的条件，通过与主表的关联条件转为exists子查询
                            Pubfunc.f_appItemToList(string.Format("exists (select 1 from {0} as {3} where {1} and {2})", SqlHelper.AddSquareBrackets(dicTabNameReal.ContainsKey(tabName) ? dicTabNameReal[tabName] : tabName, dba.DBMSType), joinCond, whereDic[tabName], SqlHelper.AddSquareBrackets(tabName, dba.DBMSType)), 
                            ref where, " and ");
                        }
                    }
                }
            }
            // Main sort columns use the field's RealName with its stored direction, in the order
            // held by dic4 for the main table.
            if (dic4.ContainsKey(mainDtName))
            {
                orderby = string.Join(",", dic4[mainDtName].Select(ordItem => string.Format("{0} {1}", SqlHelper.AddSquareBrackets (qry.Flds.FirstOrDefault(qryFld => qryFld.FldName == ordItem.Key).RealName ,dba.DBMSType) , ordItem.Value)));
            }

            //构建对主数据集sql的查询带上是否存在group by子句的判断条件和如下参数
            strSql = SqlHelper.MakeSql(fields, from, where, orderby, false, qry.Ds.IsDistinct, 0, 0, DBMSTypes.DBMSVoid);

            // Only the main query is paged, with qry.Ds.IsDistinct applied, and total receives its
            // full count.
            rs = SqlHelper.getPageData (dba, strSql,  pageSize, pageNo, ref total , st.dbMajorVersion );
            // An empty page returns an empty dictionary: the main table gets no entry and no
            // sub-table is read.
            if (rs.eof)
            {
                return rss;
            }
            else
            {
                //将主查询结果，按原来的定义构建datasetName为键，记录集为值关联的词典(字典)
                rss.Add(mainDtName, rs);
            }
            int dtTotal;
            foreach (cESQrySubTab subTab in qry.SubTabs)
            {
                // Sub-tables are taken in qry.SubTabs order, and only those with output fields in
                // dic are read.
                if (dic.ContainsKey(subTab.DtName))
                {
                    dictFlds = new Dictionary<string, string>(dic[subTab.DtName]);
                    if (joinMainFlds.ContainsKey(subTab.DtName))
                    {
                        // Sub-table join fields not requested are added from dbTabs and marked
                        // hidden, as on the main side, so callers can match sub rows to main rows.
                        foreach (string item1 in joinMainFlds[subTab.DtName].Values)
                        {
                            if (!dictFlds.ContainsKey(item1))
                            {
                                ESDBField fld = dbTabs.FindFld(subTab.DtName, item1);
                                dictFlds.Add(item1, fld.RealName);
                                hiddenFlds.Add(subTab.DtName + "." + item1);
                            }
                        }
                    }
                    fields = string.Join(",", dictFlds.Select(fldPair => string.Format("{0} as {1}", SqlHelper.AddSquareBrackets(fldPair.Value, dba.DBMSType), SqlHelper.AddSquareBrackets(fldPair.Key, dba.DBMSType)))) ;
                    from = string.Format("{0} as {1}", SqlHelper.AddSquareBrackets(dicTabNameReal[subTab.DtName], dba.DBMSType),  SqlHelper.AddSquareBrackets(subTab.DtName, dba.DBMSType)) ;

                    where = "";
                    // Without recorded join fields the sub-table query has no row filter. With
                    // them, each main row gives an and-group of equalities between the sub-table
                    // join fields and that row's main values, and the groups are or-ed. For
                    // example, main rows with Id 5 and 7 give roughly (MId=5) or (MId=7).
                    if (joinMainFlds.ContainsKey(subTab.DtName))
                    {
                        List<string> lstWhere = new List<string>();
                        //以主查询的每一行类推
                        while (!rs.eof){
                           CESType_DataFilterCond filterData = new CESType_DataFilterCond() ;
                           //以子表(从表)连接主表的连接字段为输出字段遍历
                           foreach (KeyValuePair<string, string> joinPair in joinMainFlds[subTab.DtName]){
                               // The value is read from the main row under the main field name,
                               // which is present because that field was added to the main select
                               // above.
                               ESDBField fld = dbTabs.FindFld(subTab.DtName, joinPair.Value);
                               CESType_DataFilterCondItem condItem = new CESType_DataFilterCondItem()
                               {
                                   Logic="and",
                                   BaseType = fld.BaseType,
                                   FName = fld.RealName,
                                   op = "=",
                                   v = rs.get_fields(joinPair.Key , "").ToString()
                               };

                               filterData.CondList.Add(condItem);
                           }
                           string condStr = RulePubFunc.Filter2WhereClause(dba, filterData) ;
                           //默认约定或的关联关系
                           lstWhere.Add(string.Format ("({0})" , condStr)) ; 
                           rs.MoveNext() ;
                        }
                        // MoveFirst rewinds the main recordset, which stays in the result and is
                        // walked again for the next sub-table.
                        rs.MoveFirst() ;
                        where = string.Join(" or " ,lstWhere);
                    }

                    orderby = "";
                    if (dic4.ContainsKey(subTab.DtName))
                    {
                        // Sub-table sort columns come from that sub-table's own field definitions,
                        // mapped to RealName.
                        orderby = string.Join(",", dic4[subTab.DtName].Select(ordItem => string.Format("{0} {1}", SqlHelper.AddSquareBrackets(subTab.Flds.FirstOrDefault(qryFld => qryFld.FldName == ordItem.Key).RealName, dba.DBMSType), ordItem.Value)));
                    }

                    //从参数合成的selectSQL选择功能
                    strSql = SqlHelper.MakeSql(fields, from, where, orderby, false, subTab.IsDistinct, 0, 0, DBMSTypes.DBMSVoid);
                    dtTotal = 0;
                    // Sub-tables are read unpaged with their own IsDistinct flag, and dtTotal is
                    // not used afterwards.
                    IESRecordset subRs = SqlHelper.getPageData (dba, strSql , 0  , 0 , ref dtTotal ,  st.dbMajorVersion );
                    rss.Add(subTab.DtName, subRs);
                }
            }
            return rss;
        }
        catch (Exception ex)
        {
            // Exceptions from any step, including XML parsing and failed dictionary lookups, are
            // recorded with SetErr and give null.
            SetErr(ex);
            return null;
        }
    }
}
