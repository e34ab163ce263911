/*
 * Stores saved query definitions in esWx.es_WxQry, with their chosen fields as child rows in
 * esWx.es_WxQryFld, and runs them as paged SQL queries. Save keeps only the checked fields,
 * rebuilds the query's Spec through a cRuleQry, and then inserts or updates the header together
 * with its field rows. DoQry reloads a definition, resolves its Spec through cRuleAgent, and
 * appends a LIKE search over the filterable fields. It then fetches one page through a count query
 * and a TOP/OFFSET rewrite, and replaces link-type column values with case names. Failures are
 * reported through the inherited Err object, while the methods return null or false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using Dapper;
using System.Data;
using System.Data.Common;
using CLDBCommon;

using BriroDor.Public;
using BriroDor.ValueObject;

namespace BriroDor.Models
{
    /// <summary>
    /// Manager for query headers whose field lists travel with them as child rows, keyed by WxQryId
    /// and also carrying the query name.
    /// </summary>
    public class EsWxQryManager : EsBOManager<EsWxQry>
    {
        /// <summary>
        /// Configures the base manager: the columns written on insert or update, the child table
        /// and its columns, and how the child rows link to the header.
        /// </summary>
        public EsWxQryManager(string db)
            : base(db, false)
        {
            this.TableName = "esWx.es_WxQry";
            this.ViewName = "View_WxQry";
            this.InsOrUpdFieldNames = "QryName,MainRetCol,Instr,Spec,Filter,DtName,RuleName,Remark";

            this.FkTableName = "esWx.es_WxQryFld";

            this.FkFldName = "WxQryId";
            this.MainFldNameForUpdateId = "QryName";
            this.FkFldNameForUpdateId = "WxQryName";
            this.FkFldNames = "WxQryId,WxQryName,FldName,RealName,OrdNum,IsHidden,OrdType,BaseType,ColWidth,InWrModel,Remark,IsFilter";

            // Child field rows are cleared before an update writes the new list, so fields that
            // were unchecked in Save do not survive.
            this.DeleteSubBeforeUpdate = true;
        }

        // 根据公众号ID获取查询
        public IEnumerable<EsWxQry> GetAll(int mpId)
        {
            return GetAll("MpId=@mpId", new { mpId = mpId }, "");
        }

        /// <summary>
        /// Returns null whenever the header read or the field read sets an error, so callers only
        /// need to test for null.
        /// </summary>
        public override EsWxQry GetOne(int id)
        {
            EsWxQry item = base.GetOne(id);
            if (Err.ErrNumber != 0)
            {
                return null;
            }

            item.FldList = GetQryFld(id);
            if (Err.ErrNumber != 0)
            {
                return null;
            }

            return item;
        }

        /// <summary>
        /// Returns false with Err set when no field is checked or the Spec cannot be built;
        /// otherwise returns the result of the insert or update.
        /// </summary>
        public bool Save(EsWxQry wxQry, CESTypeConnState st)
        {
            wxQry.UpdUId = st.loginInfo.userId;
            wxQry.UpdUName = st.loginInfo.userName;
            wxQry.UpdTime = DateTime.Now;

            // The loop runs backwards so that RemoveAt never shifts an entry that has not been
            // visited yet.
            var newFldList = wxQry.FldList.ToList<EsWxQryFld>();
            for (int i = newFldList.Count - 1; i >= 0; i--)
            {
                EsWxQryFld fld = newFldList[i];
                if (!fld.Checked)
                {
                    newFldList.RemoveAt(i);
                    continue;
                }

                fld.WxQryId = wxQry.Id;
                fld.WxQryName = wxQry.QryName;
                // OrdNum is the field's position in the submitted list, not in the filtered one.
                // For four fields with the second unchecked, the kept fields get 0, 2 and 3.
                fld.OrdNum = i;
            }

            if (newFldList.Count == 0)
            {
                Err.SetError(-1, "您至少要选一个字段！");
                return false;
            }

            wxQry.FldList = newFldList;

            // Spec is regenerated from the filtered list on every save, so its column order
            // follows this list.
            if(!AdjustQrySpec(wxQry, st))
            {
                return false;
            }

            // An Id of zero marks a new query, which is the only case where the creator fields are
            // stamped.
            if (wxQry.Id == 0)
            {
                wxQry.CreUId = st.loginInfo.userId;
                wxQry.CreUName = st.loginInfo.userName;
                wxQry.CreTime = DateTime.Now;

                return this.Insert<EsWxQryFld>(wxQry, wxQry.QryName, newFldList);
            }
            else
            {
                return this.Update<EsWxQryFld>(wxQry, wxQry.Id, newFldList);
            }
        }

        // 查询进行返回
        public DataTable DoQry(int id, string search,
            int pageSize, ref int pageNo, ref int pageCount, ref int totalCount, ref EsWxQry wxQry, ref CESTypeConnState st)
        {
            // Replaces the caller's wxQry, so the caller also receives the loaded definition and
            // its field list.
            wxQry = this.GetOne(id);
            if (wxQry == null)
            {
                return null;
            }

            if (string.IsNullOrEmpty(wxQry.Spec))
            {
                Err.SetError("该查询未定义查询语句，请联系管理员！");
                return null;
            }
            // A page number of zero returns null without setting an error.
            if (pageNo == 0)
            {
                return null;
            }

            var condStr = AdjustSrchCond(search, wxQry.FldList);
            cRuleAgent ruleAgent = new cRuleAgent();
            ruleAgent.Connect(st);
            // The search condition is added to the resolved SQL before the rule agent's error is
            // checked, so an error discards that work.
            var sql = ruleAgent.getFinalSql_(wxQry.Spec);
            sql = SqlHelper.GetSql_AddCond(sql, condStr);
            if (ruleAgent.ErrNumber != 0)
            {
                Err.SetError(ruleAgent.ErrNumber, ruleAgent.ErrDescription);
                return null;
            }

            DataTable dt = GetRecByPage(sql, pageSize, ref pageNo, ref pageCount, ref totalCount);

            // 转换
            List<string> colNamesNeedTr = new List<string>();
            string caseLinkNos = "";
            Dictionary<string, string> caseNames = new Dictionary<string, string>();
            int fldNo = 0;
            // Fields are numbered from 1 in their OrdNum order as loaded by GetOne, which matches
            // the column numbering of the Spec.
            foreach (var item in wxQry.FldList)
            {
                fldNo += 1;
                if (item.BaseType == (int)CESEnum_BaseType.esBaseTypeLink)
                {
                    // The spec names its columns F1, F2, ... in the fields' order (GetQrySpec).
                    colNamesNeedTr.Add("F" + fldNo);
                }
            }
            // Without link-type columns, or without a result, the page is returned as it is.
            if (colNamesNeedTr.Count == 0 || dt == null)
            {
                return dt;
            }

            foreach (DataRow row in dt.Rows)
            {
                foreach (var colName in colNamesNeedTr)
                {
                    // Collects every link value from the page into one comma-separated list for a
                    // single lookup.
                    Pubfunc.f_appItemToList(row.Field<string>(colName), ref caseLinkNos, ",", false);
                }
            }

            // When st.assigned is zero the lookup is skipped and the link columns keep their raw
            // values.
            if (st.assigned == 0)
            {
                return dt;
            }
            cRepCaseRepo repCase = new cRepCaseRepo();
            repCase.Connect(st);
            var ado = repCase.GetCaseLinkByLinkNos(caseLinkNos);
            // Builds a map from link number to case name; if a number comes back twice, the first
            // name is kept.
            for (int i=0; i<ado.rowCount; i++)
            {
                if(!caseNames.ContainsKey(ado.get_fieldsText("Nos")))
                {
                    caseNames.Add(ado.get_fieldsText("Nos"), ado.get_fieldsText("CaseName"));
                }
                ado.MoveNext();
            }

            // A cell is replaced only when its value is found in the map; unmatched values stay as
            // they are.
            foreach (DataRow row in dt.Rows)
            {
                foreach (var colName in colNamesNeedTr)
                {
                    if (caseNames.ContainsKey(row[colName].ToString()))
                    {
                        row[colName] = caseNames[row[colName].ToString()];
                    }
                }
            }

            return dt;
        }

        // 获取按分页查询
        private DataTable GetRecByPage(string strSql, int pageSize, ref int pageNo, ref int pageCount, ref int totalCount)
        {
            DataTable result = new DataTable();
            DbProviderFactory factory = DbProviderFactories.GetFactory(EsDbHelper.connProviderName);
            DbConnection sqlConn = factory.CreateConnection();
            sqlConn.ConnectionString = GetConnString();
            try
            {
                sqlConn.Open();
                string trueSql;
                // A page size of zero runs the SQL unpaged; totalCount then comes from the rows
                // read, unless the caller already passed a non-zero value.
                if (pageSize == 0)
                {
                    trueSql = strSql;
                }
                else
                {
                    trueSql = GetSqlWType1(strSql, sqlConn, pageSize, ref pageNo, ref pageCount, ref totalCount);
                }

                // An empty SQL string means the count query found no rows, so null is returned
                // rather than an empty table.
                if (string.IsNullOrEmpty(trueSql))
                {
                    return null;
                }

                DbCommand cmd = sqlConn.CreateCommand();
                cmd.CommandText = trueSql;
                DbDataAdapter da = factory.CreateDataAdapter();
                da.SelectCommand = cmd;
                da.Fill(result);
                sqlConn.Close();
                da.Dispose();

                if (totalCount == 0)
                {
                    totalCount = result.Rows.Count;
                }
            }
            finally
            {
                if (sqlConn != null) sqlConn.Dispose();
            }
            return result;
        }
        /// <summary>
        /// Rewrites strSql into a query for one page and sets the record count, the page count and
        /// the clamped page number. It returns an empty string when there are no rows.
        /// </summary>
        private string GetSqlWType1(string strSql, DbConnection sqlConn, int intPageSize, ref int intPageNo,
            ref int intPageCount, ref int intRecordCount)
        {
            int intPartBeginRowNo = -1;       // 部分的开始行号        
            string strRealSqlPart = "";
            string strSqlOrderPart = "";
            // Splits at the first ORDER BY, matched in any letter case; the text before it is also
            // the text that gets counted.
            if ((intPartBeginRowNo = strSql.ToUpper().IndexOf("ORDER BY ")) >= 0)
            {
                strRealSqlPart = strSql.Substring(0, intPartBeginRowNo);
                strSqlOrderPart = strSql.Substring(intPartBeginRowNo + "ORDER BY ".Length);
            }
            else
            {
                strRealSqlPart = strSql;
            }

            string[] orderItems;     // 数组：将字符串按 "," 分割的结果
            // Rebuilds the ORDER BY list so that each item has an explicit direction. An item
            // without DESC in its second token gets ASC.
            if (strSqlOrderPart != "")
            {
                orderItems = strSqlOrderPart.Split(',');
                strSqlOrderPart = "";
                for (int i = 0; i < orderItems.Length; i++)
                {
                    string[] matches = orderItems[i].Split(' ');
                    strSqlOrderPart = PubSet.AppItemToList(matches[0], strSqlOrderPart);
                    if (matches.Length > 1)
                    {
                        if (matches[1].ToUpper().Contains("DESC"))
                        {
                            strSqlOrderPart = PubSet.AppItemToList("DESC", strSqlOrderPart, " ");
                        }
                        else
                        {
                            strSqlOrderPart = PubSet.AppItemToList("ASC", strSqlOrderPart, " ");
                        }
                    }
                    else
                    {
                        strSqlOrderPart = PubSet.AppItemToList("ASC", strSqlOrderPart, " ");
                    }
                }
            }

            // strPart1 holds any text before the first SELECT, for example a leading clause, and
            // strPart2 starts at that SELECT.
            intPartBeginRowNo = strRealSqlPart.ToUpper().IndexOf("SELECT ");
            string strPart1 = strRealSqlPart.Substring(0, intPartBeginRowNo);
            string strPart2 = strRealSqlPart.Substring(intPartBeginRowNo);
            // Counts over the query without its ORDER BY, wrapped as a derived table.
            string strResult = "SELECT COUNT(*) FROM (" + strRealSqlPart + ") AS tempTable";
            DbCommand cmd = sqlConn.CreateCommand();
            cmd.CommandText = strResult;
            intRecordCount = (int)cmd.ExecuteScalar();
            if (intRecordCount == 0)
            {
                intPageCount = 0;
                return "";
            }
            // For example, 45 records with a page size of 10 give ceil(4.5) = 5 pages, and any
            // larger requested page becomes 5.
            intPageCount = (int)Math.Ceiling(((double)intRecordCount / (double)intPageSize));
            if (intPageNo > intPageCount)
            {
                intPageNo = intPageCount;
            }

            // When everything fits on one page, the original query is returned with its order, and
            // page number and page count are forced to 1.
            if (intRecordCount <= intPageSize)
            {
                intPageNo = 1;
                intPageCount = 1;
                strResult = strRealSqlPart;
                if (strSqlOrderPart != "")
                {
                    // ASC is dropped because it is the default direction, which leaves only DESC
                    // written out.
                    strSqlOrderPart = strSqlOrderPart.Replace("ASC", "");
                    strSqlOrderPart = strSqlOrderPart.Replace("DESC", "DESC");
                    strResult += " ORDER BY " + strSqlOrderPart;
                }
                return strResult;
            }


            // DISTINCT is moved into strPart1 so that the TOP placeholder can sit between SELECT
            // DISTINCT and the column list.
            bool srchDistinct = strPart2.ToUpper().StartsWith("SELECT DISTINCT ");
            if (srchDistinct)
            {
                intPartBeginRowNo = strPart2.ToUpper().IndexOf("DISTINCT ");
                strPart2 = "SELECT" + strPart2.Substring(intPartBeginRowNo + 8);
                strPart1 = strPart1 + "SELECT DISTINCT";
            }
            else
            {
                strPart1 = strPart1 + "SELECT";
            }

            // Strips the leading SELECT and inserts the @stareRow placeholder, which each branch
            // below replaces with a TOP clause.
            strPart2 = strPart2.Substring(6);
            strPart2 = " @stareRow" + strPart2;

            strResult = strPart1 + strPart2;
            if (intPageNo == 1)
            {
                strResult = strResult.Replace("@stareRow", " TOP " + intPageSize);
                if (strSqlOrderPart != "")
                {

                    strSqlOrderPart = strSqlOrderPart.Replace("ASC", "");
                    strSqlOrderPart = strSqlOrderPart.Replace("DESC", "DESC");
                    strResult = strResult + " ORDER BY " + strSqlOrderPart;
                }

                return strResult;
            }

            int numAddLine;             // 向前推的行数
            string reverseOrderPart = "";
            // reverseOrderPart flips every direction so that the end of the result can be reached
            // with TOP.
            if (strSqlOrderPart != "")
            {
                // ASC turns into a lower-case desc first, so that the next Replace turns only DESC into ASC.
                reverseOrderPart = strSqlOrderPart.Replace("ASC", "desc");
                reverseOrderPart = reverseOrderPart.Replace("DESC", "ASC");
                strSqlOrderPart = strSqlOrderPart.Replace("ASC", "");
                strSqlOrderPart = strSqlOrderPart.Replace("DESC", "DESC");
            }

            // For an ordered last page, TOP takes the rows of the last page in reverse order, and
            // the outer query restores the normal order. With 45 records and a page size of 10,
            // that is TOP 45 - 40 = 5.
            if (intPageNo == intPageCount && strSqlOrderPart != "")
            {
                numAddLine = intRecordCount - (intPageCount - 1) * intPageSize;
                strResult = strResult.Replace("@stareRow", " TOP " + numAddLine);
                if (!string.IsNullOrEmpty(reverseOrderPart))
                {
                    strResult = strResult + " ORDER BY " + reverseOrderPart;
                }
                strResult = "SELECT * FROM (" + strResult + ") as tempTable ";
                if (strSqlOrderPart != "")
                {
                    strResult = strResult + " ORDER BY " + strSqlOrderPart;
                }
                return strResult;
            }

            // The rows up to the end of the requested page, capped at the record count. For
            // example, page 3 with a page size of 10 gives TOP 30.
            numAddLine = intPageNo * intPageSize;
            if (numAddLine > intRecordCount)
            {
                numAddLine = intRecordCount;
            }

            bool centeredInd = false;
            // Pages past the middle are read from the end instead. With 95 records, 10 pages and
            // page 7, this gives 95 - 70 + 10 = 35, so the reversed TOP 35 yields records 61 to
            // 95.
            if (intPageNo > Math.Ceiling(((double)intPageCount / (double)2)) && strSqlOrderPart != "")
            {
                numAddLine = intRecordCount - numAddLine + intPageSize;
                centeredInd = true;
            }

            strResult = strResult.Replace("@stareRow", " TOP " + numAddLine + " ");

            if (strSqlOrderPart != "")
            {
                strResult = strResult + " ORDER BY " + (centeredInd ? reverseOrderPart : strSqlOrderPart);
            }
            strResult = "SELECT * FROM (" + strResult + ") as tempTable ";

            // In the forward case, numAddLine becomes the first record of the page counted from 1.
            // For page 3 with a page size of 10 that is 21, which gives OFFSET 20.
            if (!centeredInd && numAddLine == intRecordCount)
            {
                numAddLine = (intPageCount - 1) * intPageSize + 1;
            }
            else
            {
                numAddLine = numAddLine - intPageSize + 1;
            }

            // OFFSET needs an ORDER BY, so (SELECT NULL) stands in when the query has none. In the
            // case from the end, OFFSET 0 with FETCH NEXT keeps the first page-size rows of the
            // tail, records 61 to 70 in the example.
            strResult = strResult + " ORDER BY " + (strSqlOrderPart != "" ? strSqlOrderPart : "(SELECT NULL)") + " OFFSET " + (centeredInd ? 0 : numAddLine - 1) + " ROWS";
            if (centeredInd)
            {
                strResult += " FETCH NEXT " + intPageSize + " ROWS ONLY";
            }
            return strResult;
        }

        // 根据查询条件，调整查询语句
        private string AdjustSrchCond(string strSearch, IEnumerable<EsWxQryFld> flds)
        {
            // An empty search adds no condition.
            if (string.IsNullOrEmpty(strSearch))
            {
                return "";
            }
            // A search that does not begin with @ is matched anywhere in the column; one that
            // begins with @ is used as written, @ included.
            if (!strSearch.StartsWith("@"))
            {
                strSearch = "%" + strSearch + "%";
            }

            int fldCount = 0;
            foreach (var item in flds)
            {
                if (item.IsHidden || !item.IsFilter)
                {
                    continue;
                }
                fldCount += 1;
            }

            cESParams Pars = new cESParams();
            var Str_ = "";
            var columnName = "";
            var i = 0;
            foreach (var item in flds)
            {
                if (item.IsHidden || !item.IsFilter)
                {
                    continue;
                }

                // Only fields that are visible and marked as filters are searched; the column name
                // is bracketed unless it already starts with [.
                columnName = item.RealName;
                if (!columnName.StartsWith("["))
                {
                    columnName = "[" + columnName + "]";
                }
                // Builds a condition such as [A] LIKE @p0 OR [B] LIKE @p1, where every parameter
                // carries the same search value.
                Str_ = PubSet.AppItemToList(columnName + " LIKE @p" + i, Str_, " OR ", false);
                DBHelper.SetCol(ref Pars, "@p" + i, strSearch);
                i++;
            }

            // The OR list is wrapped in parentheses before MakeSql renders it with its parameters
            // for SQL Server, so it combines safely with the other conditions.
            if (Str_ != "")
            {
                Str_ = "(" + Str_ + ")";
                Str_ = SqlHelper.MakeSql(Str_, Pars, DBMSTypes.SqlServer);
            }

            return Str_;
        }


        // 调整查询的语句，将查询条件的条件加到 Spec 中
        private bool AdjustQrySpec(EsWxQry item, CESTypeConnState st)
        {
            EsRelaData relaData = new EsRelaData();
            // 先获取表、字段等信息
            item.Spec = GetQrySpec(item, st, ref relaData);
            if (Err.HasError())
            {
                return false;
            }
            return true;
        }

        // 获取实际的 Spec 语句
        private string GetQrySpec(EsWxQry item, CESTypeConnState st, ref EsRelaData relaData)
        {
            // The query name serves as both rule id and rule name, and the Filter text becomes the
            // rule's filter condition.
            cRuleQry srchRule = new cRuleQry();
            srchRule.RuleId = item.QryName;
            srchRule.RuleName = item.QryName;
            srchRule.RuleType = Enum_RuleType.eRuleQry;
            srchRule.FilterCond = item.Filter;

            srchRule.Dts = item.DtName;
            srchRule.IsDistinct = false;
            ESRuleQry_FillSet FM = srchRule.FillManner;
            FM.Clear();

            var i = 0;
            // Each field gets a 1-based index as its fill position and output order, its column
            // qualified by DtName, and its own sort type, and is always filled as a string.
            foreach (var fld in item.FldList)
            {
                i += 1;
                FM.Add(i, fld.FldName,
                    item.DtName + "." + fld.FldName,
                    Enum_RuleFillOp.esFillOpSetVal, (CESEnum_OrdType)fld.OrdType, i, false, CESEnum_BaseType.esBaseTypeString, 0);
            }

            // The Spec is returned even when the rule reports an error; the error goes into Err,
            // which AdjustQrySpec checks.
            var spec_ = srchRule.GetSpec_(st);
            if (srchRule.ErrNumber != 0)
            {
                Err.SetError(srchRule.ErrNumber, srchRule.ErrDescription);
            }
            return spec_;
        }

        // 获取字段列表
        private IEnumerable<EsWxQryFld> GetQryFld(int id)
        {
            // Loads the fields that belong to the header with this id.
            return GetQryFld("WxQryId=@id", new { id = id });
        }

        // 按条件获取字段列表，并全部设为选中
        private IEnumerable<EsWxQryFld> GetQryFld(string cond, object param)
        {
            // Reads the rows in ordNum order, which is the same order Save and GetQrySpec use to
            // number the columns.
            IEnumerable<EsWxQryFld> list = this.GetAll<EsWxQryFld>("esWx.es_WxQryFld", cond, param, "ordNum");
            if (list == null)
            {
                return null;
            }
            if (list.Count() == 0)
            {
                return list;
            }

            // Every loaded field is marked Checked, so saving an unchanged definition keeps all of
            // its fields.
            foreach (var fld in list)
            {
                fld.Checked = true;
            }
            return list;
        }
    }
}
