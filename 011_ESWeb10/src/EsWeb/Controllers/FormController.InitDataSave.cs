/*
 * Imports initial data into report tables and checks it for empty required fields.
 * CheckInitDataNotNull looks for empty required fields, either in the stored table (dataSource 0)
 * or in the cached rows from GetInitData, and returns at most 200 offending rows. SaveInitData
 * takes one of two paths. For dataSource 1 it copies the cached rows into the real tables through
 * a temporary table in 5000-row batches. Otherwise it builds a table and relation model from the
 * JSON option. Both paths then build an XML parameter with MakeInitXmlPara and either run
 * cESM.initData in 1000-row rounds or pass the XML to SaveTaskSetting. Relation field names are
 * checked with _isTableField before they are concatenated into SQL.
 */
using CLDBCommon;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Web;
using System.Xml;
using System.Xml.XPath;
namespace EsWeb.Controllers
{
    public partial class FormController : BaseApiController
    {
        /// <summary>
        /// Builds a BOTable definition and the matching CREATE TABLE text together, so they must
        /// stay in step. The BOTable gets DB_NUMERIC for numeric fields, DB_DATETIME for dates and
        /// DB_CHAR for everything else, while the SQL uses each field's InnerType. ExcelServerRn
        /// int is always the last column. For example, A (decimal(18,2)) and B (varchar(50)) give
        /// "create table &lt;name&gt; (A decimal(18,2),B varchar(50),ExcelServerRn int)".
        /// </summary>
        private BOTable _tempTableDef(string tabName, IEnumerable<ESRtField> flds, ref string createSql, DBMSTypes dBMSType)
        {
            StringBuilder sb = new StringBuilder();
            BOTable temptable = new BOTable();
            temptable.SetTableName(SqlHelper.AddSquareBrackets(tabName, dBMSType));
            foreach (ESRtField fld in flds)
            {
                var flda = fld.Name;
                var fldb = ESDataTypes.DB_CHAR;
                if (fld.BaseType == CESEnum_BaseType.esBaseTypeNum)
                {
                    fldb = ESDataTypes.DB_NUMERIC;
                }
                if (fld.BaseType == CESEnum_BaseType.esBaseTypeDate)
                {
                    fldb = ESDataTypes.DB_DATETIME;
                }
                temptable.AddField(flda, fldb, "", "", 0, fld.IsPk, CESEnum_SysId.none, false, "", "",
                    0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
                // Every field is followed by a comma, and the final ExcelServerRn entry has none,
                // so the column list stays well formed even when flds is empty.
                sb.Append(flda).Append(" ").Append(fld.InnerType).Append(",");
            }
            // The column order matters: SaveInitData inserts with "select *" into the field list
            // followed by ExcelServerRn.
            temptable.AddField("ExcelServerRn", ESDataTypes.DB_INT, "", "", 0, false, CESEnum_SysId.none, false, "", "",
                    0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            sb.Append("ExcelServerRn" + " " + "int");
            createSql = string.Format("create table {0} ({1})", SqlHelper.AddSquareBrackets(tabName, dBMSType), sb.ToString());
            return temptable;
        }

        /// <summary>
        /// 检查数据中非空字段是否为空,或者如果主键为非空
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="dataSource"></param>
        /// <param name="tName"></param>
        /// <returns></returns>
        public ApiResult CheckInitDataNotNull(string rtId, int dataSource, string tName)
        {
            try
            {
                var rtts = this.GetTmpTables(rtId);
                // rmt is null when no table's RefName matches case-insensitively. Reading its
                // Fields then throws, and the catch turns that into a -1 result.
                var rmt = rtts.Where(rtt => rtt.RefName.ToLower() == tName.ToLower()).FirstOrDefault();
                var rs = new List<object>();
                var infos = new List<object>();
                switch (dataSource)
                {
                    // dataSource 0 checks the rows already stored in the table rmt.RefName.
                    case 0:
                        var where = "";
                        var chkWhere = "";
                        var selec = "";
                        foreach (var r in rmt.Fields)
                        {
                            // A field is required when it is NotNull and neither identity nor
                            // virtual. Numeric fields are tested only for null, all others for
                            // null or ''.
                            if (r.NotNull && !r.IsIdentity && !r.IsVirtual)
                            {
                                where = "({0} is null or {0}='')";
                                if (r.BaseType == CESEnum_BaseType.esBaseTypeNum)
                                {
                                    where = "({0} is null)";
                                }
                                where = string.Format(where, r.RealName);
                                Pubfunc.f_appItemToList(where, ref chkWhere, " or ");
                            }
                            // Every field goes into the select list and into infos, not only the
                            // required ones.
                            Pubfunc.f_appItemToList(r.RealName, ref selec);
                            infos.Add(new { name = r.RealName, IsRequired = r.NotNull && !r.IsIdentity && !r.IsVirtual });
                        }
                        // With no required fields there is nothing to check, so the result has an
                        // empty rs and no infos.
                        if (string.IsNullOrEmpty(chkWhere))
                        {
                            return this.Api(new { rs = rs });
                        }
                        // Only rows whose ExcelServerRCID is null or '' are checked.
                        var tableWhere = string.Format("({0} is null or {0}='')", "ExcelServerRCID");
                        var sql = "select top 200 {0} from {1} where ({2}) and ({3})";
                        sql = string.Format(sql, selec, rmt.RefName, chkWhere, tableWhere);
                        var dba = DBHelper.CreateDba(this.st);
                        using (var rs2 = dba.ExecQuery(sql))
                        {
                            if (rs2.eof) return this.Api(new { rs = rs });
                            while (!rs2.eof)
                            {
                                // Keys are case-insensitive, and null values are stored as "".
                                var row = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                                for (int i = 0; i < rs2.fieldCount; i++)
                                {
                                    var temp = rs2.get_fields(i);
                                    if (temp == null) temp = "";
                                    row.Add(rs2.get_fieldName(i), temp.ToString());
                                }
                                rs.Add(row);
                                rs2.MoveNext();
                            }
                        }
                        break;
                    default:
                        // The other sources check the in-memory DataTable that GetInitData keeps
                        // for this table id.
                        var init = GetInitData(rtId);
                        var dt = init.Tables[rmt.Id];
                        // The two sets differ. names, which are reported and listed in infos,
                        // leave out identity fields. notNullFlds, which are tested, leave out
                        // virtual fields.
                        var names = rmt.Fields.Where(o => o.NotNull && !o.IsIdentity).Select(o => o.Name);
                        var notNullFlds = rmt.Fields.Where(o => !o.IsVirtual && o.NotNull).Select(o => o.Name);
                        infos.AddRange(names.Select(o => new { name = o, IsRequired = true }));
                        var arrNotNullFlds = notNullFlds.ToArray();
                        bool isInvalid = false;
                        foreach (DataRow r in dt.Rows)
                        {
                            isInvalid = false;
                            foreach (var item in arrNotNullFlds)
                            {
                                // A row is invalid at its first required column that is DBNull or
                                // an empty string, and the rest of its columns are skipped.
                                if (r[item] == DBNull.Value || string.IsNullOrEmpty(r[item].ToString()))
                                {
                                    isInvalid = true;
                                    break;
                                }
                            }
                            if (isInvalid)
                            {
                                // The row is reported with only the required columns, keyed by
                                // field name.
                                rs.Add(names.ToDictionary(o => o, o => r[o].ToString()));
                                // Stops collecting after 200 rows, the same cap as "top 200" in
                                // the database path.
                                if (rs.Count >= 200) break;
                            }
                        }
                        break;
                }
                return this.Api(new { rs = rs, infos = infos });
            }
            catch (Exception ex)
            {
                return this.Api(-1, ex.Message);
            }
        }

        /// <summary>
        /// 导入初始化数据
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="filler"></param>
        /// <param name="fillerFld"></param>
        /// <param name="wftType"></param>
        /// <param name="wftId"></param>
        /// <param name="dataSource"></param>
        /// <param name="option"></param>
        /// <param name="callByTask"></param>
        /// <returns></returns>
        public ApiResult SaveInitData(string rtId, int filler = 0, string fillerFld = "", int wftType = 0, int wftId = 0,
            int dataSource = 0, string option = "", bool callByTask = false)
        {
            var rtts = this.GetTmpTables(rtId);
            var parms = new cESParams();
            var dba = DBHelper.CreateDba(this.st);
            var init = this.GetInitData(rtId);
            int excelcount = 0;//导入总数量
            // Path 1 writes the cached rows to the database table by table, using the main/detail
            // relations in init.Rels.
            if (dataSource == 1)
            {
                foreach (var tblId in init.Tables.Keys)
                {
                    var rmt = rtts.Where(rtt => rtt.Id == tblId).FirstOrDefault();
                    var dt = init.Tables[tblId];
                    if (dt.Rows.Count == 0) continue;
                    var temptableName = "";
                    // SQL Server uses a session "#" temp table. Other systems get a real table
                    // named with a Pubfunc.RandomNumber(6) suffix, which is dropped in the finally
                    // block.
                    if (dba.DBMSType != DBMSTypes.DBMS_SQLSERVER) temptableName = rmt.Name + Pubfunc.RandomNumber(6);
                    else temptableName = "#" + rmt.Name;

                    var sqlCreateTemptable = "";
                    // Picture fields are left out of both the temporary table and the insert.
                    var fls = rmt.Fields.Where(f => f.BaseType != CESEnum_BaseType.esBaseTypePic);
                    var temptable = this._tempTableDef(temptableName, fls, ref sqlCreateTemptable, dba.DBMSType);
                    // JoinTrans ties the temp table's Add2DB writes to dba's transaction, so
                    // BeginTrans/CommitTrans cover both statements.
                    temptable.JoinTrans(dba);
                    var sqlInsert = "insert into {0}({1},ExcelServerRn) select * from {2} as temp";
                    sqlInsert = string.Format(sqlInsert, rmt.RefName, string.Join(",", fls.Select(f => f.Name)), temptableName);
                    var where = "";
                    var nullFlds = fls.Where(f => !f.IsIdentity && f.NotNull).Select(f => f.Name);
                    if (nullFlds.Count() > 0)
                    {
                        where = " not exists (select 1 from " + rmt.RefName + " as dt where " + string.Join(" and ", nullFlds) + ")";
                    }
                    var subWhere = "";
                    // A detail table only inserts rows that match a main row through every
                    // relation pair, where that main row's excelserverrcid is null.
                    if (init.MainTblId != tblId)
                    {
                        var mainTbl = rtts.Where(rtt => rtt.Id == init.MainTblId).FirstOrDefault();
                        // Relation names come from init.Rels and are joined into the SQL text, so
                        // any name that is not a field of its table aborts with ArgumentException.
                        if (init.Rels[tblId].Any(r => !_isTableField(mainTbl, r.MainFld) || !_isTableField(rmt, r.SubFld)))
                        {
                            throw new ArgumentException("Invalid relation field.");
                        }
                        subWhere = string.Join(" and ", init.Rels[tblId].Select(r => mainTbl.RefName + "." + r.MainFld + "=" + rmt.RefName + "." + r.SubFld));
                        subWhere += " and main.excelserverrcid Is null";
                        where += (where.Length > 0 ? " and " : "") + " exists (select 1 from " + SqlHelper.AddSquareBrackets(mainTbl.Name, dba.DBMSType) + " as main" + " where " + subWhere + ")";
                    }

                    sqlInsert = sqlInsert + " where " + where;
                    try
                    {
                        // i advances only inside the inner loop. Each pass fills temp slots j =
                        // 0..4999 and then writes one batch, so 12000 rows give batches of 5000,
                        // 5000 and 2000.
                        for (var i = 0; i <= dt.Rows.Count - 1; )
                        {
                            for (var j = 0; j < 5000 && i < dt.Rows.Count; i++, j++)
                            {
                                foreach (var f in fls)
                                {
                                    // The source column is the field's Alias when set, otherwise
                                    // its Name.
                                    var value = dt.Rows[i][!string.IsNullOrEmpty(f.Alias) ? f.Alias : f.Name];
                                    Util.IgnoreChar(f.IgnoreChar, ref value);
                                    temptable.SetFldValue(f.Name, value, index: j);
                                }
                                // ExcelServerRn is the 1-based position in the whole DataTable, so
                                // the first row of the second batch gets 5001.
                                temptable.SetFldValue("ExcelServerRn", i + 1, index: j);
                            }
                            // Each batch runs in its own transaction: create the temp table,
                            // bulk-write the batch, then insert-select into the real table.
                            dba.BeginTrans();
                            dba.ExecSql(ref sqlCreateTemptable, parms);
                            if (temptable.RecordNum > 0 && !temptable.Add2DB())
                            {
                                this.EchoError(temptable.ErrInfo.ErrNumber, temptable.ErrInfo.ToString());
                            }
                            dba.ExecSql(ref sqlInsert, parms);
                            try
                            {
                                dba.CommitTrans();
                            }
                            catch (Exception ex)
                            {
                                // When the commit error text contains "8152", the code below
                                // reports over-length string values instead of rethrowing.
                                if (ex.Message.IndexOf("8152") > -1)
                                {
                                    var ms = new List<string>();
                                    foreach (var f in fls)
                                    {
                                        // Only string fields with a positive length limit L are
                                        // checked. Both branches of the inner loop break, so at
                                        // most one value per field is compared with L.
                                        if (f.BaseType == CESEnum_BaseType.esBaseTypeString && f.L > 0)
                                        {
                                            for (var k = i - temptable.RecordNum - 1; k < i; k++)
                                            {
                                                var name = !string.IsNullOrEmpty(f.Alias) ? f.Alias : f.Name;
                                                var val = dt.Rows[k][name].ToString();
                                                if (val.Length <= f.L) break;
                                                ms.Add(string.Format(Util.GetString(mRm, "R54965", "字段 {0} 的限定长度是 {1}, 赋值内容 {2} 超长。"), name, f.L, val));
                                                break;
                                            }
                                        }
                                    }
                                    // All messages are joined with no separator into one error.
                                    this.EchoError(-1, string.Join("", ms));
                                }
                                else
                                {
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
                        // On systems other than SQL Server the physical temp table is dropped and
                        // committed whether or not the batches succeeded.
                        if (dba.DBMSType != DBMSTypes.DBMS_SQLSERVER)
                        {
                            DBHelper.DropTable(dba, temptableName);
                            dba.CommitTrans();
                        }
                    }
                }
            }
            else
            {
                // In this path the rows are already in the database. The JSON option lists the
                // main table first and then each detail table with its relations.
                init = new InitDataModel();
                var array = option.ToJsonObj<List<InitDataRelsModel>>();
                var rt = rtts.Item(array[0].Name);
                init.MainTblId = rt.Id;
                for (int index = 0; index < array.Count; index++)
                {
                    if (index == 0) continue;
                    var item = array[index];
                    var tmp = rtts.Item(item.Name);
                    if (item.Rels.Any(r => !_isTableField(rt, r.MainFld) || !_isTableField(tmp, r.SubFld)))
                    {
                        throw new ArgumentException("Invalid relation field.");
                    }
                    // Detail tables get empty DataTables only so that MakeInitXmlPara emits their
                    // "t" elements. The main table is never added to Tables.
                    init.Tables.Add(tmp.Id, new DataTable());
                    init.Rels.Add(tmp.Id, item.Rels);
                }
                // The main table's row count sets how many 1000-row initData rounds run.
                using (var rs = dba.ExecQuery(string.Format("select count(1) from {0}", rt.Name)))
                {
                    if (!rs.eof)
                    {
                        excelcount = int.Parse(rs.get_fields(0).ToString());
                    }
                }
            }
            var msg = this.MakeInitXmlPara(rtId, init, rtts, filler, fillerFld, wftType, wftId, dataSource);
            if (callByTask == false)
            {
                string section = "";
                cESM esm = new cESM();
                esm.Connect(this.st, "", thisConn.localDBKey);
                int start = 0;
                // For path 1 the count is the number of main-table rows loaded in memory.
                if (dataSource == 1)
                {
                    var dt = init.Tables[init.MainTblId];
                    excelcount = dt.Rows.Count;
                }
                var backMsg = "";
                var backXml = "";
                // section is passed by ref so each call can carry state into the next. start moves
                // by 1000 only on success, so 2500 rows take three successful calls.
                while (start < excelcount)
                {
                    if (esm.initData(msg, rtts, ref section, ref backMsg, ref backXml, 1000, 0))
                    {
                        start += 1000;
                    }
                    else
                    {
                        EchoError(esm);
                    }
                }//end while

                // InitMaxAutoId runs once, after all the rounds.
                if (!esm.InitMaxAutoId(rtId))
                {
                    EchoError(esm);
                }
                DBHelper.LogAction(this.st, Util.GetString(mRm, "R80697", "初始化数据") + "(" + Util.GetString(mRm, "R81832", "导入数据") + ")",
                    Util.GetString(mRm, "R80697", "初始化数据") + "(" + Util.GetString(mRm, "R81832", "导入数据") + ")", rtId, "", "", CESEnum_LogType.UserOperation);
                return this.Api();
            }
            else
            {
                // For scheduled runs nothing is imported here. The XML prepared by SaveTaskSetting
                // is returned as dataDelete.
                var res = this.SaveTaskSetting(dba, msg, rtts);
                return this.Api(new { dataDelete = res });
            }
        }

        /// <summary>
        /// Returns false for a null table or an empty name. Otherwise the name must equal a field's
        /// Name or RealName, ignoring case.
        /// </summary>
        private bool _isTableField(ESRtTable tbl, string name)
        {
            if (tbl == null || string.IsNullOrEmpty(name)) return false;
            return tbl.Fields.Any(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase)
                || string.Equals(f.RealName, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Returns "" when the flag is 1 and the main table has no rows with a null
        /// ExcelServerRcId. Returns the wrapped XML unchanged when the flag is 0. Otherwise it adds
        /// those rows to the XML and then deletes them.
        /// </summary>
        private string SaveTaskSetting(IDBAccessor dba, string para, ESRtTables rtts)
        {
            //flags
            var delFlag = 0;
            var truncDatasArr = new List<string>();

            try
            {
                //xml:root
                var xmlDoc = new XmlDocument();
                // para is wrapped in a root element so that a "datas" element can be added as its
                // sibling.
                xmlDoc.LoadXml("<root>" + para + "</root>");
                var xmlRoot = xmlDoc.DocumentElement;

                //xml:para
                var elePara = (XmlElement)xmlRoot.SelectSingleNode("para");
                // mt is the main table name. ds carries the dataSource value written by
                // MakeInitXmlPara.
                var mt = elePara.getNodeAttr("mt");
                delFlag = elePara.getNodeAttr("ds", 0);

                int conAble = 0;
                var parms = new cESParams();
                // Counts main-table rows whose ExcelServerRcId is null. That count decides which
                // of the three results is returned.
                using (var rs = dba.ExecQuery("select count(1) from " + rtts.Item(mt).RefName + " where ExcelServerRcId is null", parms))
                {
                    conAble = rs.get_fieldsInt(0);
                }
                if (delFlag == 1 && conAble == 0)
                {
                    //导入的时候删除原来的数据，并且目前 excel 导入数据为空
                    return "";
                }
                else if (delFlag == 0)
                {
                    //不删除原来的数据
                    return xmlDoc.OuterXml;
                }
                else
                {
                    //删除原来的数据

                    //DataNode
                    var eleDatas = xmlDoc.CreateElement("datas");
                    xmlRoot.AppendChild(eleDatas);

                    var strSql = "select {0} from {1} where ExcelServerRcId is null";
                    var fldsv = "";

                    //IncludeTableNode
                    var eleTs = elePara.SelectNodes("t");
                    // The count is the main table plus one for each "t" detail element.
                    var tsLen = eleTs.Count + 1;//rmt + showtables表数量

                    for (var i = 0; i < tsLen; i++)
                    {
                        //DataNode
                        var eleData = xmlDoc.CreateElement("data");
                        eleDatas.AppendChild(eleData);

                        //rttId
                        ESRtTable rmt = null;
                        // Index 0 is the main table. Later indexes follow the "t" elements in
                        // document order.
                        if (i == 0)
                        {
                            rmt = rtts.Item(mt);
                        }
                        else
                        {
                            var eleT = (XmlElement)eleTs.Item(i - 1);
                            rmt = rtts.Item(eleT.GetAttribute("name"));
                        }
                        eleData.SetAttribute("rttId", rmt.Id.ToString());
                        // Every table read here is recorded so the finally block can delete the
                        // same rows.
                        truncDatasArr.Add(rmt.RealName);

                        //rows - small fields
                        fldsv = "";
                        foreach (var fld in rmt.Fields)
                        {
                            // Columns are aliased "F" plus the field id, so a field with Id 7
                            // becomes "col as F7" and appears as id="F7" in the XML.
                            Pubfunc.f_appItemToList(fld.RealName + " as F" + fld.Id, ref fldsv, ",");
                        }
                        using (var rs = dba.ExecQuery(string.Format(strSql, fldsv, rmt.RealName), parms))
                        {
                            while (!rs.eof)
                            {
                                //DataRow
                                var eleRow = xmlDoc.CreateElement("row");
                                eleData.AppendChild(eleRow);

                                for (var j = 0; j < rs.fieldCount; j++)
                                {
                                    //DataField
                                    var eleField = xmlDoc.CreateElement("f");
                                    eleField.SetAttribute("id", rs.get_fieldName(j));
                                    // Null values are written as "".
                                    eleField.SetAttribute("v", rs.get_fields(j, "").ToString());
                                    eleRow.AppendChild(eleField);
                                }

                                rs.MoveNext();
                            }
                        }
                    }//end for

                    return xmlDoc.OuterXml;
                }
            }
            catch (Exception ex)
            {
                // Errors are reported through EchoError. The finally block still runs its deletes
                // when the flag is 1.
                this.EchoError(-1, ex.Message);
            }
            finally
            {
                //删除原来的数据
                if (delFlag == 1)
                {
                    //清除目前 excel 导入的数据
                    var sql = "delete from {0} where ExcelServerRcId is null";
                    // With flag 1 this also runs after the rows are added to the XML, so the
                    // returned XML holds the rows that are deleted here. When the early "" return
                    // happens the list is empty and only the commit runs.
                    foreach (var tn in truncDatasArr)
                    {
                        var delSql = string.Format(sql, tn);
                        dba.ExecSql(ref delSql);
                    }
                    dba.CommitTrans();
                }
            }

            return "";
        }
        private string MakeInitXmlPara(string rtId, InitDataModel initdata, ESRtTables tabs, int filler,
            string fillerFld, int wftType, int wftId, int ds)
        {
            var doc = new XmlDocument();
            var wur = (XmlElement)doc.AppendChild(doc.CreateElement("para"));
            var mt = tabs.Find(f => f.Id == initdata.MainTblId);
            // Non-numeric main-table fields become the "pk" list. For example, Code (string), Qty
            // (numeric) and Date (date) give pk="Code,Date". Having none is reported as an error.
            var ids = mt.Fields.Where(f => f.BaseType != CESEnum_BaseType.esBaseTypeNum);
            if (ids.Count() == 0)
            {
                EchoError(-1, Util.GetString(mRm, "R54962", "系统初始化的时候不能使用系统自动编号类型的字段作为唯一主键"));
            }
            wur.SetAttribute("pk", string.Join(",", ids.Select(f => f.Name).ToArray()));
            wur.SetAttribute("rtid", rtId);
            wur.SetAttribute("mt", mt.Name);
            wur.SetAttribute("fillerOption", filler.ToString());
            // filler is always the logged-in user name. The caller's filler value goes into
            // fillerOption.
            wur.SetAttribute("filler", this.st.loginInfo.userName);
            wur.SetAttribute("fillerField", fillerFld);
            wur.SetAttribute("wfOption", wftType.ToString());
            // wftId is sent only when a workflow type is set, and is "0" otherwise.
            wur.SetAttribute("wftId", wftType != 0 ? wftId.ToString() : "0");
            wur.SetAttribute("ds", ds.ToString());

            //初始的表如果是多个的话
            //通过 t 来具体分开是哪张表
            foreach (var key in initdata.Tables.Keys)
            {
                // Each detail table becomes a "t" element whose "jion" children hold one relation
                // each: pk is the main-table field and fk is the detail field.
                if (key != initdata.MainTblId)
                {
                    XmlElement eletable = doc.CreateElement("t");
                    eletable.SetAttribute("name", tabs.Find(a => a.Id == key).Name);
                    foreach (var item in initdata.Rels[key])
                    {
                        XmlElement eleitem = doc.CreateElement("jion");
                        eleitem.SetAttribute("pk", item.MainFld);
                        eleitem.SetAttribute("fk", item.SubFld);
                        eletable.AppendChild(eleitem);
                    }
                    wur.AppendChild(eletable);
                }
            }
            // Returns only the para element's markup, with no XML declaration. SaveTaskSetting
            // later wraps it in a root element.
            return wur.OuterXml;
        }
    }
}
