/*
 * Turns query results and link clicks into client payloads: it builds data for filling word
 * templates, manages notices, print and record logs, and per-user display options, and resolves
 * where a clicked query-field link leads. Each endpoint creates a repository or engine object,
 * connects it with the session state `st`, and calls it; a failed call is passed to EchoError.
 * GetQryLink runs in a fixed order. It finds the field set and field, picks the link (a rule for
 * record-type links, a built address for URL links), and turns the row's values into link
 * parameters. It passes them as a 2D array to cESM.GetLinkCaseRcId and checks temporary ACLs by
 * edit mode. Last, it caches the fill parameters and signs the result.
 */
using CLDBCommon;
using ESBasic;
using EsWeb.Models;
using EsWeb.Utility;
using EsWeb.Utility.ESWebCore;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Spire.Xls;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http.Formatting;
using System.Timers;
using System.Web;
using System.Web.Http;
using System.Text.RegularExpressions;
using System.Data;
using Fleck;
using Spire.Xls.Charts;
using NPOI.XWPF.UserModel;

namespace EsWeb.Controllers
{
    public partial class FormController : BaseApiController
    {
        /// <summary>
        /// Turns the rows of dt into one list of WordData per field for the rule's destination
        /// table, and merges the lists into data under the key "localName|style".
        /// </summary>
        private void MakeData(DataTable dt, Dictionary<string, Dictionary<string, object>> data, cRuleQry rule, ESRtTables tabs)
        {
            // Field definitions of the template whose Id equals the rule's RttIdDest; null when no
            // table matches.
            var flds = tabs.Where(x => x.Id == rule.FillManner.RttIdDest).Select(x => x.Fields).FirstOrDefault();
            // Pairs each column with its field definition, but only when FillManner lists the
            // column; other columns get a null fld. This is a lazy query, so it is evaluated again
            // on each enumeration below.
            var dataFlds = dt.Columns.Cast<DataColumn>().Select(x => new { name = x.ColumnName, fld = rule.FillManner.ContainsKey(x.ColumnName) ? flds.Item(x.ColumnName) : null });
            var picIds = new List<string>();
            // First pass: collects picture ids from picture-typed cells whose text is "P" followed
            // by digits, e.g. "P123"; empty or other text is skipped.
            foreach (DataRow row in dt.Rows)
            {
                foreach (var f in dataFlds.Where(x => x.fld != null && x.fld.BaseType == CESEnum_BaseType.esBaseTypePic))
                {
                    if (Regex.IsMatch(row[f.name].ToString(), @"^P\d+$"))
                        picIds.Add(row[f.name].ToString()); 
                }
            }
            // Maps picture id to path; GetPics is called only when at least one id was found, with
            // the ids comma-joined.
            var picPath = new Dictionary<string, string>();
            if (picIds.Count > 0)
                picPath = GetPics(string.Join(",", picIds), Util.SesWorkDir(st));

            // Case-insensitive, so field names differing only in case share one entry.
            var destRow = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            // For each kept column, one list entry per row, so every list has dt.Rows.Count
            // entries in row order.
            foreach (var f in dataFlds.Where(x => rule.FillManner.ContainsKey(x.name)))
            {
                var lst = new ArrayList();
                foreach (DataRow row in dt.Rows)
                {
                    var val = row[f.name];
                    object newVal = new WordData
                    {
                        BaseType = f.fld.BaseType,
                        DataFormat = f.fld.DataFormat,
                    };
                    // A picture cell gets its path only when its id was resolved; otherwise Val is
                    // left unset.
                    if (f.fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                    {
                        if (val != null && picPath.ContainsKey(val.ToString()))
                            ((WordData)newVal).Val = picPath[val.ToString()];
                    }
                    else
                    {
                        ((WordData)newVal).Val = val;
                    }
                    lst.Add(newVal);
                }
                // Keyed by the field definition's Name, not the column name.
                destRow.Add(f.fld.Name, lst);
            }

            var key = rule.DestTabLocalName + "|" + (int)rule.FillManner.DestTabStyle;
            // Nothing is merged when no column matched the rule.
            if (destRow.Count > 0)
            {
                // On a key already present, simple-style tables take the new list in place of the
                // old; other styles append, e.g. 2 old entries plus 3 new give 5. Fields not yet
                // present are added.
                if (data.ContainsKey(key))
                {
                    var oldRow = data[key];
                    foreach (var k in destRow.Keys)
                    {
                        if (oldRow.ContainsKey(k))
                        {
                            if(rule.FillManner.DestTabStyle == CESEnum_TabStyle.simple)
                            {
                                oldRow[k] = destRow[k];
                            }
                            else
                            { 
                                ((ArrayList)oldRow[k]).AddRange(destRow[k] as ArrayList);
                            }
                        }   
                        else
                        {
                            oldRow.Add(k, destRow[k]);
                        }   
                    }
                }
                else
                {
                    data.Add(key, destRow);
                }
            }
        }

        /// <summary>
        /// Comma-joins the record ids and asks cESM to delete their word records for rtId, with
        /// false as the third argument.
        /// </summary>
        public ApiResult DeleteWordRc(string rtId, string[] rcIds) 
        {
            var m = new cESM();
            m.Connect(st, "", "");
            // 如果有错误，则抛出异常
            if (!m.CaseDelete_Word(string.Join(",", rcIds), rtId, false))
            {
                EchoError(m);
            }
            return Api();
        }

        /// <summary>
        /// Returns every notice from GetAll(1, -1, ""), with Op and Content left blank.
        /// </summary>
        public ApiResult GetNotices(string app)
        {
            var repo = new ESNoticeRepo();
            if (app == null && IsLogin)
                app = st.db;
            repo.Connect(st, "", "");
            var lst = repo.GetAll(1, -1, "");
            if (lst == null)
            {
                EchoError(repo);
            }
            // OvTime is the expiry, CreTime plus ValidDates days; e.g. ValidDates 30 gives 30 days
            // after creation, and 0 or less gives null.
            var data = lst.Select(x => new
            {
                Op = "",
                x.Title,
                Content = "",
                NtType = x.NoticeType,
                Source = x.DB,
                PubTime = x.CreTime,
                OvTime = x.ValidDates > 0 ? x.CreTime.AddDays(x.ValidDates) : (DateTime?)null,
            });
            return Api(new { Notices = data });
        }

        /// <summary>
        /// Reads the user's stored DataOption XML and, for each created temporary table of rtId,
        /// lists its fields with a Hidden flag and the table's stored option.
        /// </summary>
        public ApiResult GetDataOption(string rtId)
        {
            var repo = new ESUserRepo();
            repo.Connect(st, "", "");
            var uopt = repo.GetOption(st.loginInfo.userId);
            var tabs = GetTmpTables(rtId);
            var xml = uopt.DataOption;
            
            var xmlopt = new XmlDataOption(xml);

            // A missing table entry or field entry counts as Visible, so Hidden is false; any
            // other option value counts as hidden.
            var ret = tabs.Where(x => x.Created).Select(x => new 
            {
                RtId = x.Id.ToString(),
                Name = x.RtName,
                RtFlds = x.Fields.Select(f => new
                {
                    FldId = f.Id,
                    Name = f.Name, // 字段名
                    BaseType = f.BaseType,
                    Hidden = (xmlopt[x.Id.ToString()]?[f.Id] ?? DataOptionDefine.Visible) != DataOptionDefine.Visible,
                }),
                Option = xmlopt[x.Id.ToString()],
            });
            return Api(new
            {
                RtTables = ret,
                AllowSysCol = tabs.AllowSysCol,
            });
        }

        /// <summary>
        /// Each option replaces the HiddenFlds, FldsOrd and Ords of its table entry as a whole,
        /// adding the entry if absent; tables not in opts keep their stored settings.
        /// </summary>
        public ApiResult SetDataOption(string rtId, List<DataOptionParam> opts, bool isWord = false)//调用的时候注意传参， true false
        {
            var repo = new ESUserRepo();
            repo.Connect(st, "", "");
            var uopt = repo.GetOption(st.loginInfo.userId);
            var xml = uopt.DataOption;
            var xmlopt = new XmlDataOption(xml);

            // xml格式修改(添加) 
            foreach (var opt in opts)
            {
                var rt = xmlopt[opt.Id];
                if (rt == null)
                { 
                    rt = xmlopt.Add(opt.Id);
                }
                rt.HiddenFlds = opt.HiddenFlds;
                rt.FldsOrd = opt.FldsOrd;
                rt.Ords = opt.Ords;
            }
            uopt.DataOption = xmlopt.Xml;

            if (!repo.SetOption(uopt, st.loginInfo.userId))
            {
                EchoError(repo);
            }
            // Also copies the new XML into the connection's cached user option, so later reads on
            // this connection see the saved settings.
            thisConn.m_oUserOption.DataOption = xmlopt.Xml;//数据输出格式修改后的同步更新
            return Api();
        }

        /// <summary>
        /// A lone rcId is wrapped into a list when rcIds is null; each id is set to state 0 when
        /// publishing, 2 otherwise, in list order.
        /// </summary>
        public ApiResult SetNotice(string rcId, List<string> rcIds, bool pub = true)
        {
            if(rcIds == null)
            {
                rcIds = new List<string>();
                rcIds.Add(rcId);
            }
            var repo = new ESNoticeRepo();
            repo.Connect(st, "", "");
            foreach (var id in rcIds)
            {
                if (!repo.SetNoticeState(id, pub ? 0 : 2))
                {
                    EchoError(repo);
                }
            }
            return Api();
        }

        public ApiResult GetPrintLog(string rcId)
        {
            var repo = new cRepCaseRepo();
            repo.Connect(st, "", "");
            var prtnotes = repo.GetPrintLog(rcId);
            if (prtnotes == null)
            {
                EchoError(repo);
            }
            // PrnIndex becomes a string for PrintPage; other fields are copied as they are.
            var ret = prtnotes.Select(x => new PrintLogModel
            {
                LogId = x.PrtId,
                Name = x.PrtName,
                Printer = x.Printer,
                PrintPage = x.PrnIndex.ToString(),
                PrintType = x.PrnType,
                PrintTime = x.PrnTime,
                Error = x.PrintErrContent
            });

            return Api(ret);
        }

        public ApiResult DelPrintLog(string prtIds)
        {
            var repo = new cRepCaseRepo();
            repo.Connect(st, "", "");
            // prtIds is passed to the repository unchanged.
            if (!repo.DelPrintLog(prtIds))
            {
                EchoError(repo);
            }
            return Api();
        }

        /// <summary>
        /// Lists log entries filtered by the record id; the repository fills recordCount through
        /// the ref argument, and the rows are turned into a DataTable and paged.
        /// </summary>
        public ApiResult GetRcLog(string rcId, int page = 1, int size = 0, string sort = "", int order = 0) 
        {
            var repo = new ESLogRepo();
            repo.Connect(st, "", "");
            CESType_FilterLog filter = new CESType_FilterLog
            {
               rcIds = rcId,
            };
            var recordCount = 0;
            var rs = repo.GetAll(filter, ref recordCount, size, page, sort,(CESEnum_OrdType)order);
            if (rs == null)
            {
                EchoError(repo);
            }
            return Api(Util.ToDataTable(rs, null).MakeDataPage(page, size, recordCount, new List<string> { "RtName" }));
        }

        /// <summary>
        /// 获取连接信息
        /// </summary>
        /// <param name="qryId"></param>
        /// <param name="dtId"></param>
        /// <returns></returns>
        public ApiResult GetQryLink(int qryId, int dtId, string fldName, string vals)
        {
            // vals is the clicked row as JSON, column name to value.
            var fldValsDic = ConvertHelper.ToJsonObj<Dictionary<string, object>>(vals);
            var repo = new ESQryRepo();
            repo.Connect(st, "", "");
            var s = repo.GetOne(qryId);
            if (s == null)
            {
                EchoError(repo);
            }
            cESQryFld qryFld = null;
            cESQryFlds qrys = null;
            // The main dataset's fields are used when dtId matches it, else those of the first
            // sub-table with that DtId; qrys stays null when none matches.
            if (s.Ds.DtId == dtId)
            {
                qrys = s.Flds;
            }
            else
            {
                foreach (var item in s.SubTabs)
                {
                    if (item.DtId == dtId)
                    {
                        qrys = item.Flds;
                        break;
                    }
                }
            }

            // Matches by alias when set, else by field name; when several match, the last one
            // wins.
            foreach (var qf in qrys)
            {
                var fName = !string.IsNullOrEmpty(qf.Alias) ? qf.Alias : qf.FldName;
                if (fName == fldName)
                    qryFld = qf;
            }
            
            // Defaults to the first link; a record-type link may pick another, and a URL link
            // returns an address at once.
            var flink = qryFld.FldLinks[0];
            
            if (qryFld.LinkType == Enum_LinkType.eLinkToRt)
            {
                flink = GetFldLinkOptionRt(qryFld, fldValsDic, qrys);
                // No link named by the rule means an empty result.
                if(flink == null)
                    return Api();
            }
            else if(qryFld.LinkType == Enum_LinkType.eLinkToURL)
            {
                var url = GetFldLinkUrl(qrys, flink, fldValsDic);
                return Api(new { act = "url", url = url });

            }

            var fdRelaRtId = flink.LinkRtId;
            var rcid = "";
            var count = 0;
            var loadMutiRc = false;
            var weRtName = "";
            var bHasRcRange = false;
            string rcIds = "";
            var link_Params = GetFldLinkParam(qrys, flink, fldValsDic);
            // cond.GetLength(1) - 1 is the index of the last parameter, e.g. 3 parameters give 2
            // and none give -1.
            var cond = GetFldLinkParamArr(link_Params);
            var m = new cESM();
            m.Connect(st,"",Util.localDbKey(st));
            // The call fills rcid, bHasRcRange, weRtName, count and loadMutiRc through its ref
            // arguments.
            if (!m.GetLinkCaseRcId(ref rcIds, ref cond, cond.GetLength(1) - 1, flink.LinkRtId, ref rcid, ref bHasRcRange, ref weRtName, ref count, ref loadMutiRc, (int)flink.LinkEditMode)) //rcIds返回用户有权限关联的案件rcIds外面传进来要取得案件权限
            {
                EchoError(m);
            }
            var readOnly = false;
            // In Show mode with no matching record there is nothing to open, so an empty result is
            // returned.
            if (flink.LinkEditMode == CESEnum_linkOpenType.Show && string.IsNullOrEmpty(rcid))
            {
                return Api();
            }
            var hasTmpAcl_mgr = false;//临时权限 管理权限
            // The manage ACL is checked only when no record range came back.
            if (!bHasRcRange)
            {
                hasTmpAcl_mgr = m.GetTmpAcl_withUser(fdRelaRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.eAciU);
            }
            
            // Show, or editOrCreate with a record found, opens read-only; the read ACL is checked
            // only when CheckAuth is set, and its absence returns "noauth".
            if (flink.LinkEditMode == CESEnum_linkOpenType.Show || (flink.LinkEditMode == CESEnum_linkOpenType.editOrCreate && rcid != ""))
            {
                if(flink.CheckAuth && !m.GetTmpAcl_withUser(fdRelaRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.eAciR)) //如果只读权限没有
                    return Api("noauth");
                readOnly = true;
            }
            else if (flink.LinkEditMode == CESEnum_linkOpenType.create || (flink.LinkEditMode == CESEnum_linkOpenType.showOrCreate && rcid == "") || (flink.LinkEditMode == CESEnum_linkOpenType.editOrCreate && rcid == ""))
            {
                // Creating paths need the create ACL whatever CheckAuth is.
                if (!m.GetTmpAcl_withUser(fdRelaRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.eAciC))
                    return Api("noauth");
            }            
            else
            {
                // Any other case, such as showOrCreate with a record found, opens editable with
                // the update ACL, else read-only; a record range always forces read-only.
                if(!m.GetTmpAcl_withUser(fdRelaRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.eAciU))
                {
                    if (flink.CheckAuth && !m.GetTmpAcl_withUser(fdRelaRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.eAciR)) //如果只读权限没有
                        EchoError(m);
                    readOnly = true;
                }
                if (bHasRcRange)
                    readOnly = true;
            }
            // isRc is 1 when read-only or when several records load, and is sent only when a
            // record id was found.
            var isRc = (readOnly || loadMutiRc) ? 1 : 0;
            object redir = new
            {
                act = "opencase",
                weRtId = fdRelaRtId,
                weRcId = rcid,
                isRc = !string.IsNullOrEmpty(rcid) ? isRc : 0,
                weRtName = weRtName,//案件名标题
                hasTmpAcl_mgr = hasTmpAcl_mgr ? 1 : 0,//临时授权：是否管理权限
                hasAcl_mgr = loadMutiRc && hasTmpAcl_mgr && (flink.LinkEditMode == CESEnum_linkOpenType.showOrCreate || flink.LinkEditMode == CESEnum_linkOpenType.showOrCreate) && !string.IsNullOrEmpty(rcid),//添加url参数 判定窗口是否需要参考
            };
            // Parameters with fill 1 are cached for 5 under "t" plus the current ticks, and only
            // the cache id goes to the client.
            var argsDic = GetFldLinkTransPara(link_Params);
            var hasargs = argsDic.Count > 0;
            var argCacheId = "";
            if (hasargs)
            {
                argCacheId = "t" + DateTime.Now.Ticks;
                WebCache.Set(argCacheId, argsDic, 5);
                redir = Util.Mixin(redir, new { args = argCacheId });
            }

            // Without CheckAuth the result carries an MD5 of rcid, cache id and session id; with
            // CheckAuth no sign is added.
            var sign = flink.CheckAuth ? null : Util.Md5(rcid + argCacheId + st.loginInfo.sesId);
            if (sign != null)
            {
                redir = Util.Mixin(redir, new { sign = sign });
            }
            return Api(redir);
        }

        /// <summary>The value of query field fldId in the clicked row's values (under its alias or name, or as column F{id}).</summary>
        private static string QryFldVal(cESQryFlds qrys, int fldId, Dictionary<string, object> vals)
        {
            var f = qrys.ItemById(fldId);
            object v = null;
            // Tries the alias (or name when there is no alias), then FldName, then "F"+id; e.g.
            // field 7 with alias "Amt" tries "Amt", its name, then "F7". An unknown field or
            // missing value gives "".
            if (f != null && vals != null && !vals.TryGetValue(string.IsNullOrEmpty(f.Alias) ? f.FldName : f.Alias, out v) && !vals.TryGetValue(f.FldName, out v))
                vals.TryGetValue("F" + fldId, out v);
            return Convert.ToString(v);
        }

        /// <summary>
        /// The link a record-type query field opens for the row: the one whose template its option spec
        /// (OpCondSpecLinkRt, each [table].[field] replaced by the row's value) names when run by the rule agent, else its
        /// first link; null when the spec names none.
        /// </summary>
        private cQryFldLink GetFldLinkOptionRt(cESQryFld qryFld, Dictionary<string, object> vals, cESQryFlds qrys)
        {
            if (string.IsNullOrEmpty(qryFld.OpCondSpecLinkRt)) return qryFld.FldLinks.Count > 0 ? qryFld.FldLinks[0] : null;
            string spec = qryFld.OpCondSpecLinkRt;
            // Each bracketed pair is replaced by the value of the field named in the second
            // bracket; the first bracket is not used in the lookup, and an unknown field gives an
            // empty literal.
            foreach (Match m in Regex.Matches(spec, @"\[(\w+)\].\[(\w+)\]"))
            {
                cESQryFld f = qrys.Item(m.Groups[2].Value);
                // The value is made a spec literal, marked numeric when the field's base type is
                // number.
                spec = spec.Replace(m.Value, EsFuncBook.ToSpecLiteral(f == null ? "" : QryFldVal(qrys, f.FldId, vals), f != null && f.BaseType == CESEnum_BaseType.esBaseTypeNum));
            }
            var agent = new cRuleAgent();
            agent.Connect(st, "", "");
            // Runs the spec with ApplySimple(spec, 0, 1); the first column of the first row is
            // read as the template id.
            var rs = agent.ApplySimple(spec, 0, 1);
            if (agent.ErrNumber != 0) EchoError(agent);
            if (rs == null || rs.eof) return null;
            string rtId = rs.get_fieldsText(0, null);
            // Null when no link of this field has that template id.
            return qryFld.FldLinks.FirstOrDefault(l => l.LinkRtId == rtId);
        }

        /// <summary>The address of a query field's URL link: each {fieldId} replaced by the row's value, the link's parameters appended.</summary>
        private string GetFldLinkUrl(cESQryFlds qrys, cQryFldLink flink, Dictionary<string, object> vals)
        {
            // E.g. "host/p?id={12}" with field 12 holding "A5" gives "host/p?id=A5"; substituted
            // values are not URL-encoded, while appended parameters are.
            string url = Regex.Replace(flink.LinkToUrl, @"\{(\d+)\}", m => QryFldVal(qrys, int.Parse(m.Groups[1].Value), vals));
            string query = string.Join("&", GetFldLinkParam(qrys, flink, vals).Select(p => p.fld + "=" + HttpUtility.UrlEncode(p.val)));
            // Joins with "?" when the address has none, with nothing when it already ends in "?"
            // or "&", else with "&".
            if (query != "") url += (url.IndexOf('?') < 0 ? "?" : (url.EndsWith("?") || url.EndsWith("&") ? "" : "&")) + query;
            return url.StartsWith("http") ? url : "http://" + url;
        }

        /// <summary>
        /// The parameters of a query field's link ("name=fieldId[:cond:fill]", comma-separated) with the row's values; without
        /// flags the edit mode sets them, as the mobile site's query links do (EsFuncBook.QryOpenLink).
        /// </summary>
        private List<LinkPara> GetFldLinkParam(cESQryFlds qrys, cQryFldLink flink, Dictionary<string, object> vals)
        {
            var ret = new List<LinkPara>();
            if (string.IsNullOrEmpty(flink.LinkPara)) return ret;
            // E.g. "code=12:1:0" gives name "code", field 12, cond 1, fill 0; entries whose field
            // id is not found are skipped.
            foreach (string s in flink.LinkPara.Split(','))
            {
                string[] parts = s.Split(':');
                string[] kv = parts[0].Split('=');
                cESQryFld f = qrys.ItemById(int.Parse(kv[1]));
                if (f == null) continue;
                var p = new LinkPara { fld = kv[0], bt = f.BaseType, val = QryFldVal(qrys, f.FldId, vals) };
                // Without both flags: modes below create give cond 1, fill 0; editOrCreate gives 1
                // and 1; other modes give 0 and 1.
                if (parts.Length >= 3) { p.cond = int.Parse(parts[1]); p.fill = int.Parse(parts[2]); }
                else if (flink.LinkEditMode < CESEnum_linkOpenType.create) { p.cond = 1; p.fill = 0; }
                else if (flink.LinkEditMode == CESEnum_linkOpenType.editOrCreate) { p.cond = 1; p.fill = 1; }
                else { p.cond = 0; p.fill = 1; }
                ret.Add(p);
            }
            return ret;
        }

        /// <summary>The parameters as cESM.GetLinkCaseRcId takes them: column i holds parameter i's name, base type, value, cond and fill.</summary>
        private static object[,] GetFldLinkParamArr(List<LinkPara> linkParams)
        {
            // Six rows are allocated but only rows 0 to 4 are filled, so row 5 stays null in every
            // column.
            var arr = new object[6, linkParams.Count];
            for (int i = 0; i < linkParams.Count; i++)
            {
                arr[0, i] = linkParams[i].fld;
                arr[1, i] = linkParams[i].bt;
                arr[2, i] = linkParams[i].val;
                arr[3, i] = linkParams[i].cond;
                arr[4, i] = linkParams[i].fill;
            }
            return arr;
        }

        /// <summary>
        /// Groups the values of fill-1 parameters by name, case-insensitively; e.g. two "code"
        /// parameters with "A" and "B" give code: ["A", "B"]. Parameters without fill 1 are left
        /// out.
        /// </summary>
        internal Dictionary<string, ArrayList> GetFldLinkTransPara(List<LinkPara> linkParams)
        {
            var dic = new Dictionary<string, ArrayList>(StringComparer.OrdinalIgnoreCase);
            foreach (var para in linkParams)
            {
                if (para.fill == 1)
                {
                    if (dic.ContainsKey(para.fld))
                    {
                        dic[para.fld].Add(para.val);
                    }
                    else
                    {
                        var lst = new ArrayList();
                        lst.Add(para.val);
                        dic.Add(para.fld, lst);
                    }
                }
            }
            return dic;
        }
    }
}
