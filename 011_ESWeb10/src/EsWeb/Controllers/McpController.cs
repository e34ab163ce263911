/*
 * Issues bearer tokens and serves JSON endpoints that let a token holder list templates and
 * queries, read a template's structure, page through form data or custom-query results, and create
 * new form cases. Each login path checks a session string or credentials, clamps a token lifetime,
 * and packs the user id, database, roles and scopes into a McpJwtUser that JwtHelper signs. Later
 * calls read that user back through McpUser, and McpSt points the static connection at the user's
 * database. Parameters come from ReadJsonBody, with GetParam falling back to Request[name]. Read
 * endpoints nest rows as record → table → row → field, then download pictures and attachments into
 * a temporary folder so field numbers can become file names. The finally blocks delete that
 * folder, and template-table loading and form creation share one static lock.
 */
using CLDBCommon;
using ESCore;
using EsWeb.Models;
using EsWeb.Utility;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Web.Mvc;
using System.Xml;

namespace EsWeb.Controllers
{
    /// <summary>
    /// Anonymous access is allowed at class level. Endpoints that act for a user also carry McpAuth
    /// and take the caller from McpUser.
    /// </summary>
    [AllowAnonymous]
    public class McpController : BaseApiController
    {
        #region 登录/身份

        /// <summary>
        /// Exchanges an existing session string "ses" for a bearer token. The database name is
        /// taken from the text before the first ':' of that string.
        /// </summary>
        [HttpPost, AllowAnonymous]
        public async Task<McpResult> LoginBySes()
        {
            // The hint is created before any work, so the success result and every error result
            // carry the same value.
            var eHint = NewHint();
            try
            {
                // A connection left by an earlier login is released without abandoning the ASP.NET
                // session before the new identity is checked.
                if (IsLogin) ReleaseConnNoSessionAbandon();
                var ps = await ReadJsonBody();
                var ses = GetParam(ps, "ses");
                var cst = StateManager.StaticConn;
                // The shared static connection is created lazily; assigned == 0 means it has not
                // been set up yet.
                if (cst.assigned == 0) { StateManager.GetStaticConn(); cst = StateManager.StaticConn; }
                // Only the part before the first ':' is used, e.g. "demo:xyz" selects database
                // "demo"; a string without ':' is used whole.
                cst.db = ses.Split(':')[0];
                var repo = new ESSessionRepo();
                repo.Connect(cst);
                var info = repo.VerifySes(ses);
                // An error from the repository takes priority over the generic "ses not exists"
                // message. Both return code 999.
                if (!info.loginOk)
                {
                    if (repo.ErrNumber != 0) return McpResult.Err(999, repo.ErrDescription, eHint);
                    return McpResult.Err(999, "ses not exists", eHint);
                }
                var expiresIn = 0;
                // expiresIn starts at 0, so on this path the McpTokenExpiresIn setting always
                // decides. Text that ToInt cannot read falls back to 7200 seconds.
                if (expiresIn <= 0) expiresIn = ToInt(Util.GetSetting("McpTokenExpiresIn", "7200"), 7200);
                // The lifetime is clamped to 60..86400 seconds, e.g. a setting of 30 becomes 60
                // and 100000 becomes 86400.
                if (expiresIn < 60) expiresIn = 60;
                if (expiresIn > 86400) expiresIn = 86400;
                var issuer = Util.GetSetting("McpIssuer", "");
                // With no McpIssuer setting, the issuer is the host URL of the current request.
                if (string.IsNullOrEmpty(issuer)) issuer = GetHostUrl();
                var resource = Util.GetSetting("McpResource", "");
                long now = McpTime.ToUnixTime(DateTime.Now);
                // exp is an absolute Unix time in seconds: the issue time plus the clamped
                // lifetime.
                long exp = now + expiresIn;
                var roles = GetRoles(info);
                var scopes = GetScopes(info);
                // This path binds no ASP.NET session and no client, so dotnetSesId, client_id and
                // client_name stay empty. The audience comes only from the McpResource setting.
                var user = new McpJwtUser
                {
                    iss = issuer, aud = resource, sub = info.userLogin,
                    es_uid = info.userId,
                    es_db = cst.db, scope = string.Join(" ", scopes.ToArray()),
                    iat = now, exp = exp, jti = Guid.NewGuid().ToString("N"),
                    dotnetSesId = "",
                    es_name = info.userName, es_roles = roles.ToArray(),
                    client_id = "", client_name = "",
                };
                var token = JwtHelper.CreateToken(user);
                // Returns the OAuth-style fields: both the relative expires_in and the absolute
                // expires_at.
                return McpResult.Ok(eHint)
                    .Set("access_token", token).Set("token_type", "Bearer")
                    .Set("expires_in", expiresIn).Set("expires_at", exp);
            }
            catch (Exception ex)
            {
                // On any exception the connection is released, so a half-finished verification
                // does not stay bound to the request.
                ReleaseConnNoSessionAbandon();
                return McpResult.Err(999, ex.Message, eHint);
            }
        }

        /// <summary>
        /// Password login guarded by an optional image code. The check is on when the
        /// verifyCodeAtLogin setting starts with "1".
        /// </summary>
        [HttpPost, AllowAnonymous]
        public async Task<McpResult> Login2()
        {
            var ps = await ReadJsonBody();
            var imgCode = GetParam(ps, "imgCode");
            // Spaces are removed and edge commas trimmed, e.g. " 1, 0 ," becomes "1,0". That value
            // enables the check and, through the ",0" ending, makes the comparison
            // case-insensitive.
            var pstrVerifyCodeAtLogin = (Util.GetSetting("verifyCodeAtLogin", "") ?? "").Replace(" ", "").Trim(new[] { ' ', ',' });
            if (pstrVerifyCodeAtLogin.StartsWith("1"))
            {
                var imgCoseLast = Session.GetString("ImgCode");
                var bIgnoreCase = pstrVerifyCodeAtLogin.EndsWith(",0");
                // Fails when either the stored code or the submitted code is empty, so a session
                // that never showed an image cannot pass.
                if (string.IsNullOrEmpty(imgCoseLast) || string.IsNullOrEmpty(imgCode) || string.Compare(imgCode, imgCoseLast, bIgnoreCase) != 0)
                    return McpResult.Err(-99, Util.GetString(mRm, "R84306", "验证码输入错误"), NewHint());
                // The stored code is removed after a match, so each image code works for one login
                // only.
                Session.Remove("ImgCode");
            }
            // verifyLevel is left at its default 0, so a prefix on pw chooses the password
            // encoding inside DoLogin2.
            var res = DoLogin2(GetParam(ps, "uid"), GetParam(ps, "pw"), GetParam(ps, "db"),
                GetParam(ps, "verCode"), GetParam(ps, "resource"),
                ToInt(GetParam(ps, "expiresIn"), 0), GetParam(ps, "clientId"), GetParam(ps, "clientName"));
            return res;
        }

        /// <summary>
        /// Same login as Login2 without the image-code check. The user is read from "loginName"
        /// instead of "uid".
        /// </summary>
        [HttpPost, AllowAnonymous]
        public async Task<McpResult> GetToken()
        {
            var ps = await ReadJsonBody();
            return DoLogin2(GetParam(ps, "loginName"), GetParam(ps, "pw"), GetParam(ps, "db"),
                GetParam(ps, "verCode"), GetParam(ps, "resource"),
                ToInt(GetParam(ps, "expiresIn"), 0), GetParam(ps, "clientId"), GetParam(ps, "clientName"));
        }

        /// <summary>
        /// Reports the caller from the token claims alone, with no database call.
        /// </summary>
        [HttpGet, McpAuth]
        public McpResult WhoAmI()
        {
            var eHint = NewHint();
            var u = McpUser;
            var roles = u.es_roles != null ? new List<string>(u.es_roles) : new List<string>();
            bool isAdmin = roles.Contains("Admin");
            // Scopes here come from the token's roles, not from GetScopes. Every caller gets the
            // three read scopes plus es:form:write.
            var scopes = new List<string> { "es:form:read", "es:template:read", "es:query:read", "es:form:write" };
            // Only the Admin or Designer role adds es:template:write.
            if (isAdmin || roles.Contains("Designer")) scopes.Add("es:template:write");
            return McpResult.Ok(eHint).Set("data",
                new { userId = u.es_uid, userLogin = u.sub, userName = u.es_name, db = u.es_db, roles = roles, isAdmin = isAdmin, clientId = u.client_id ?? "", clientName = u.client_name ?? "", scopes = scopes });
        }

        /// <summary>
        /// Shared credential login for Login2 and GetToken. On success the ASP.NET session holds
        /// the connection, and the token records that session id.
        /// </summary>
        private McpResult DoLogin2(string uid, string pw, string db, string verCode, string resource, int expiresIn, string clientId, string clientName, int verifyLevel = 0)
        {
            var eHint = NewHint();
            // Null inputs become empty strings, so the checks below never see null.
            uid = (uid ?? "").Trim();
            db = (db ?? "").Trim();
            clientId = (clientId ?? "").Trim();
            clientName = (clientName ?? "").Trim();
            // A user or database that is empty after trimming gives error 106 before any login is
            // attempted.
            if (uid.Length == 0 || db.Length == 0) return McpResult.Err(106, McpResult.Text(106), eHint);
            try
            {
                // Any connection from an earlier login on this session is released first, so the
                // new login does not mix states.
                if (IsLogin) ReleaseConnNoSessionAbandon();
                var level = verifyLevel;
                if (verifyLevel == 0)
                {
                    // With verifyLevel 0, the password prefix sets the level and is stripped, e.g.
                    // "sm3:abc" sends "abc" at level 3 and "md5:abc" sends "abc" at level 1.
                    // Without a prefix the level stays 0.
                    if (pw.StartsWith("sm3:")) { pw = pw.Substring(4); level = 3; }
                    else if (pw.StartsWith("md5:")) { pw = pw.Substring(4); level = 1; }
                    else if (pw.StartsWith("plain:")) { pw = pw.Substring(6); level = 0; }
                }
                var loginRes = _ESWebLogin(uid, pw, db, level, "", false, false, 3, true);
                // A failed login with error 19 or 20 is reported as error 106 with a note that the
                // password encoding did not match. Other failures return loginRes.msg with code
                // 999.
                if (loginRes.ret == -1 && (m_err.ErrNumber == 19 || m_err.ErrNumber == 20))
                    return McpResult.Err(106, "（密码加密方式不匹配）", eHint);
                if (loginRes.ret != 0) return McpResult.Err(999, loginRes.msg, eHint);
                // The session id is captured after login, because the login may bind the
                // connection to the session.
                var sesId = Session.Id();
                // A requested lifetime of 0 or less uses the setting (7200 by default). Any value
                // is then clamped to 60..86400, e.g. 90000 becomes 86400.
                if (expiresIn <= 0) expiresIn = ToInt(Util.GetSetting("McpTokenExpiresIn", "7200"), 7200);
                if (expiresIn < 60) expiresIn = 60;
                if (expiresIn > 86400) expiresIn = 86400;
                var issuer = Util.GetSetting("McpIssuer", "");
                if (string.IsNullOrEmpty(issuer)) issuer = GetHostUrl();
                // An explicit "resource" parameter overrides the McpResource setting as the token
                // audience.
                var aud = string.IsNullOrEmpty(resource) ? Util.GetSetting("McpResource", "") : resource;
                long now = McpTime.ToUnixTime(DateTime.Now);
                long exp = now + expiresIn;
                // User details are read from the connection state that _ESWebLogin filled, not
                // from the request.
                var info = thisConn.m_stateForEsCore3.loginInfo;
                var roles = GetRoles(info);
                var scopes = GetScopes(info);
                var cookieName = "ASP.NET_SessionId";
                // dotnetSesId ties the token to the session that owns the connection. The client
                // id and name are copied from the request as given.
                var user = new McpJwtUser
                {
                    iss = issuer, aud = aud, sub = info.userLogin,
                    es_uid = info.userId,
                    es_db = st.db, scope = string.Join(" ", scopes.ToArray()),
                    iat = now, exp = exp, jti = Guid.NewGuid().ToString("N"),
                    dotnetSesId = sesId,
                    es_name = info.userName, es_roles = roles.ToArray(),
                    client_id = clientId, client_name = clientName,
                };
                var token = JwtHelper.CreateToken(user);
                // Besides the token, the response returns the session id and the session cookie
                // name (McpSessionCookieName, default ASP.NET_SessionId), plus a data block with
                // the user's roles, admin flag and scopes.
                return McpResult.Ok(eHint)
                    .Set("access_token", token).Set("token_type", "Bearer")
                    .Set("expires_in", expiresIn).Set("expires_at", exp)
                    .Set("sessionId", Session.Id()).Set("sessionCookieName", Util.GetSetting("McpSessionCookieName", cookieName))
                    .Set("data", new { userId = info.userId, userLogin = info.userLogin, userName = info.userName, db = st.db, roles = roles, isAdmin = info.isAdmin, clientId = clientId, clientName = clientName, scopes = scopes });
            }
            catch (Exception ex)
            {
                // Any exception releases the connection and is reported as code 999 with the
                // exception message.
                ReleaseConnNoSessionAbandon();
                return McpResult.Err(999, ex.Message, eHint);
            }
        }

        #endregion

        #region 模板/表单查询

        /// <summary>
        /// Lists the menu items the caller can use, filtered by keyword and mode. Templates are
        /// objType 1 and custom queries are objType 2.
        /// </summary>
        [HttpPost, McpAuth]
        public async Task<McpResult> GetTmpList()
        {
            var eHint = NewHint();
            var ps = await ReadJsonBody();
            var kw = (GetParam(ps, "keyword") ?? "").Trim();
            // An empty mode means "queryable". Other values are compared case-insensitively below.
            var mode = (GetParam(ps, "mode") ?? "").Trim(); if (mode.Length == 0) mode = "queryable";
            try
            {
                var repo = new cMenuRepo();
                repo.Connect(McpSt(), "", "");
                var ft = "1,2";
                // "newable" asks the menu repository for object types "1" only; any other mode
                // asks for "1,2".
                if (string.Equals(mode, "newable", StringComparison.OrdinalIgnoreCase)) ft = "1";
                var rcMenus = repo.GetAll(McpUser.es_uid.ToString(), false, ft);
                // A null list means the repository failed. Its error number and text are returned.
                if (rcMenus == null) return McpResult.Err(999, repo.ErrNumber + ":" + repo.ErrDescription, eHint);
                var data = new List<object>();
                foreach (var rc in rcMenus)
                {
                    var name = rc.Name ?? "";
                    // The keyword is a case-insensitive substring match on the item name; an empty
                    // keyword keeps everything.
                    if (kw.Length > 0 && name.IndexOf(kw, StringComparison.OrdinalIgnoreCase) < 0) continue;
                    // Templates need "C" in ItmType for newable mode or "R" for queryable mode.
                    // Custom queries appear only in queryable mode. For example, in newable mode
                    // an item of type 1 with ItmType "CR" is listed and every type-2 item is
                    // skipped. A mode other than these two lists nothing.
                    if (rc.ObjType == 1 && ((string.Equals(mode, "newable", StringComparison.OrdinalIgnoreCase) && rc.ItmType.Contains("C")) || (string.Equals(mode, "queryable", StringComparison.OrdinalIgnoreCase) && rc.ItmType.Contains("R"))))
                        data.Add(new { itmId = rc.Id, itmName = name, objType = "template" });
                    else if (rc.ObjType == 2 && string.Equals(mode, "queryable", StringComparison.OrdinalIgnoreCase))
                        data.Add(new { itmId = rc.Id, itmName = name, objType = "customquery" });
                }
                // The mode is echoed back after defaulting, so a caller that sent nothing sees
                // "queryable".
                return McpResult.Ok(eHint).Set("count", data.Count).Set("mode", mode).Set("data", data);
            }
            catch (Exception ex) { return McpResult.Err(999, ex.Message + "（读取模板列表）", eHint); }
        }

        /// <summary>
        /// Returns a compact schema for one template: each table with its visible fields, key
        /// fields and a flag for sub-tables.
        /// </summary>
        [HttpPost, McpAuth]
        public async Task<McpResult> GetTmpSchema()
        {
            var eHint = NewHint();
            var ps = await ReadJsonBody();
            var rtName = (GetParam(ps, "rtName") ?? "").Trim();
            var rtId = (GetParam(ps, "rtId") ?? "").Trim();
            // At least one of rtId or rtName is required.
            if (rtName.Length == 0 && rtId.Length == 0) return McpResult.Err(106, McpResult.Text(106), eHint);
            try
            {
                var tmpRepo = new cTmpRepo(); tmpRepo.Connect(McpSt(), "", "");
                cTmp tmp = null;
                // rtId is tried first. rtName is used only when the id lookup found nothing or no
                // id was given.
                if (rtId.Length > 0) tmp = tmpRepo.GetOne(rtId, CESEnum_KeyName.esById, false, false);
                if (tmp == null && rtName.Length > 0) tmp = tmpRepo.GetOne(rtName, CESEnum_KeyName.esbyname, false, false);
                if (tmp == null) return McpResult.Err(109, McpResult.Text(109) + "," + tmpRepo.ErrDescription, eHint);
                // Tables come through GetTmpTablesForMcp, which loads them for the token's user.
                // On failure, m_err holds the reason appended to error 206.
                var oRtts = GetTmpTablesForMcp(tmp.RtId, 0);
                if (oRtts == null || oRtts.Count == 0) return McpResult.Err(206, McpResult.Text(206) + "," + m_err.ErrDescription, eHint);
                // 精简：带字段含义(alias)的字段清单 + 主子表
                var data = new List<object>();
                foreach (var dt in oRtts)
                {
                    var fields = new List<object>();
                    var pkNames = new List<string>();
                    foreach (var fld in dt.Fields)
                    {
                        // Hidden fields are left out entirely, including hidden key fields, so
                        // pkFields lists only visible keys.
                        if (fld.Hidden) continue;
                        var alias = !string.IsNullOrEmpty(fld.Alias) ? fld.Alias : fld.Name;
                        var isPk = fld.IsPk; if (isPk) pkNames.Add(fld.Name);
                        // An identity or virtual field is never required or writable, even when
                        // NotNull. For example, a NotNull identity column reports required=false
                        // and writable=false. The alias falls back to the field name.
                        fields.Add(new { name = fld.Name, alias = alias, baseType = ToMcpFldType(fld.BaseType), required = fld.NotNull && !fld.IsIdentity && !fld.IsVirtual, writable = (!fld.IsIdentity && !fld.IsVirtual), isKey = isPk });
                    }
                    // Tables whose style is unknown are treated as the main table; every other
                    // style is reported as a sub-table.
                    data.Add(new { dtName = dt.Name, isSub = (dt.Style != CESEnum_TabStyle.unknown), pkFields = pkNames, fields = fields });
                }
                return McpResult.Ok(eHint).Set("data", new { rtId = tmp.RtId, rtName = tmp.Name ?? "", dataTabs = data });
            }
            catch (Exception ex) { return McpResult.Err(999, ex.Message + "（读取模板结构）", eHint); }
        }

        // 辅助：判断 ESRtTable 是否有主键字段
        private static bool HasPkField(ESRtTable tab)
        {
            // Returns true at the first field marked IsPk. A table with no fields gives false.
            foreach (ESRtField f in tab.Fields) { if (f.IsPk) return true; }
            return false;
        }

        // 辅助：CESEnum_BaseType → MCP 字段类型
        private static int ToMcpFldType(CESEnum_BaseType baseType)
        {
            // Numbers map to 1 and strings to 2. Every other base type falls through to the
            // default of 2.
            switch (baseType)
            {
                case CESEnum_BaseType.esBaseTypeNum: return 1;
                case CESEnum_BaseType.esBaseTypeString: return 2;
                return 3;
                default: return 2;
            }
        }

        /// <summary>
        /// Pages through a template's form data for the caller. The reply groups rows into records
        /// keyed by the system record id, with the main table first and sub-table rows attached by
        /// the same id.
        /// </summary>
        [HttpPost, McpAuth]
        public async Task<McpResult> GetReportData()
        {
            var eHint = NewHint();
            var ps = await ReadJsonBody();
            var rtName = (GetParam(ps, "rtName") ?? "").Trim();
            if (rtName.Length == 0) return McpResult.Err(106, McpResult.Text(106), eHint);
            // outerFields and orderBy are passed to the repository as given. Records are built
            // only from columns that outerFields makes the repository return.
            var outerFields = GetParam(ps, "outerFields") ?? "";
            var orderBy = GetParam(ps, "orderBy") ?? "";
            var pageSize = ToInt(GetParam(ps, "pageSize"), 0);
            var pageNo = ToInt(GetParam(ps, "pageNo"), 0);
            // ParseConds returns an empty list when "cond" is missing or is not a JSON condition
            // array.
            var conds = ParseConds(GetParam(ps, "cond"));
            var tempPath = "";
            try
            {
                var tmpRepo = new cTmpRepo(); tmpRepo.Connect(McpSt(), "", "");
                var tmp = tmpRepo.GetOne(rtName, CESEnum_KeyName.esbyname, false, false);
                if (tmp == null) return McpResult.Err(109, McpResult.Text(109), eHint);
                // Needs read permission (eAciR) on the template for the token's user; otherwise
                // error 202.
                if (!HasAuth(tmp.RtId, Enum_TmpAcl.eAciR)) return McpResult.Err(202, McpResult.Text(202), eHint);
                var oRtts = GetTmpTablesForMcp(tmp.RtId, 0);
                if (oRtts == null || oRtts.Count == 0) return McpResult.Err(206, McpResult.Text(206), eHint);
                // A pageSize of 0 or less becomes 50. Above 100 the request is refused with 108,
                // e.g. 150 fails and 100 passes.
                if (pageSize <= 0) pageSize = 50;
                if (pageSize > 100) return McpResult.Err(108, McpResult.Text(108), eHint);
                // When pageNo is 0 or negative, pageSize is set to 0 before the repository call.
                if (pageNo <= 0) pageSize = 0;
                // The main table is the first one with unknown style, or else the first table.
                var mainDt = FindMainTable(oRtts);
                // The system record-id column links sub-table rows to their main row. ReadFlds
                // leaves it out of the output fields.
                var identityField = SqlHelper.SysFldName(CESEnum_SysFld.sysRcId);
                var rcWhere = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                var dataWhere = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                // Each condition adds a WHERE fragment under its table in rcWhere, and also in
                // dataWhere when filterData is 1.
                GetWhere(conds, ref rcWhere, ref dataWhere);
                int total = 0;
                string picFlds = "", linkFlds = "";
                var repo = new cESDbQueryRepo();
                repo.Connect(McpSt(), "", "", "");
                string errTable = "";
                // The repository returns one recordset per table plus, through the ref parameters,
                // the total count, the picture and link field lists, and an optional table name.
                var rdt = repo.GetReportDataByUser(tmp.RtId, McpUser.es_uid, rcWhere, dataWhere, outerFields, orderBy, pageSize, pageNo, ref total, ref picFlds, ref linkFlds, ref errTable);
                // A non-empty errTable replaces the computed main table name for grouping and for
                // the message below.
                if (!string.IsNullOrEmpty(errTable)) mainDt = errTable;
                if (rdt == null) return McpResult.Err(999, repo.ErrDescription, eHint);
                // Rows exist but none belong to the main table. The call fails, because sub-table
                // rows could not be attached to anything.
                if (rdt.Count > 0 && !rdt.ContainsKey(mainDt))
                    return McpResult.Err(999, "outerFields 里没有主表（" + mainDt + "）的字段，无法组织记录", eHint);
                // records 以主表数据为基
                var sPicNos = "";
                var sLinkNos = "";
                var fileFlds = new List<KeyValuePair<_fld, string>>();
                var recordsList = new List<_record>();
                var recordLookup = new Dictionary<string, _record>(StringComparer.OrdinalIgnoreCase);
                if (rdt.ContainsKey(mainDt))
                {
                    // Each main-table row becomes one record holding a single main-table row.
                    // Recordsets are disposed when read.
                    using (var oRs = rdt[mainDt])
                    {
                        while (!oRs.eof)
                        {
                            var rcId = oRs.get_fieldsText(identityField, "");
                            var rec = new _record(); rec.rcId = rcId;
                            var dtObj = new _dt(); dtObj.dtName = mainDt;
                            var data = new _data();
                            ReadFlds(oRs, mainDt, identityField, data, fileFlds, ref sPicNos, ref sLinkNos, picFlds, linkFlds);
                            dtObj.datas.Add(data);
                            rec.dts.Add(dtObj);
                            recordsList.Add(rec);
                            // The lookup is case-insensitive on the record id. A repeated id
                            // overwrites the entry, so later sub rows attach to the last such
                            // record while both stay in the list.
                            recordLookup[rcId] = rec;
                            oRs.MoveNext();
                        }
                    }
                }
                // Sub-table recordsets are read only after every main row is indexed, whatever the
                // key order of rdt.
                foreach (string dtName in rdt.Keys)
                {
                    if (dtName == mainDt) continue;
                    using (var oRs = rdt[dtName])
                    {
                        while (!oRs.eof)
                        {
                            var rcId = oRs.get_fieldsText(identityField, "");
                            _record rec;
                            // A sub row whose record id matches no main row on this page is
                            // skipped.
                            if (recordLookup.TryGetValue(rcId, out rec))
                            {
                                var dtObj = rec.dts.Find(o => o.dtName == dtName);
                                // One table entry per sub-table per record is created on first
                                // use, and later rows of that table are appended to it.
                                if (dtObj == null) { dtObj = new _dt(); dtObj.dtName = dtName; rec.dts.Add(dtObj); }
                                var data = new _data();
                                ReadFlds(oRs, dtName, identityField, data, fileFlds, ref sPicNos, ref sLinkNos, picFlds, linkFlds);
                                dtObj.datas.Add(data);
                            }
                            oRs.MoveNext();
                        }
                    }
                }
                // The temporary folder is made only when some picture or link field was seen.
                if (fileFlds.Count > 0)
                {
                    tempPath = MakeTempDir();
                    FillFileNames(fileFlds, sPicNos, sLinkNos, tempPath);
                }
                // pageNo is echoed as received, even when it changed the page size above.
                return McpResult.Ok(eHint).Set("pageNo", pageNo).Set("total", total).Set("records", recordsList);
            }
            catch (Exception ex) { return McpResult.Err(999, ex.Message + "（查询表单数据）", eHint); }
            finally
            {
                // The download folder is deleted on every exit, including errors and early
                // returns, once it has been created.
                if (!string.IsNullOrEmpty(tempPath) && Directory.Exists(tempPath)) Directory.Delete(tempPath, true);
            }
        }

        /// <summary>
        /// Runs a named custom query for the caller. Each main-table row becomes a record, and
        /// sub-table rows are attached through the join fields the repository reports.
        /// </summary>
        [HttpPost, McpAuth]
        public async Task<McpResult> GetQryData()
        {
            var eHint = NewHint();
            var ps = await ReadJsonBody();
            var qryName = (GetParam(ps, "qryName") ?? "").Trim();
            if (qryName.Length == 0) return McpResult.Err(106, McpResult.Text(106), eHint);
            var outerFields = GetParam(ps, "outerFields") ?? "";
            var orderBy = GetParam(ps, "orderBy") ?? "";
            var pageSize = ToInt(GetParam(ps, "pageSize"), 0);
            var pageNo = ToInt(GetParam(ps, "pageNo"), 0);
            // Conditions deserialize straight into CESType_ESQryCond; bad JSON gives an empty
            // list.
            var conds = ParseQryConds(GetParam(ps, "cond"));
            var tempPath = "";
            try
            {
                var qryRepo = new ESQryRepo(); qryRepo.Connect(McpSt(), "", "");
                var qry = qryRepo.GetOne(qryName, true, 0, false);
                if (qry == null) return McpResult.Err(111, McpResult.Text(111), eHint);
                // Access needs the "V" flag on the query's menu item for the token's user;
                // otherwise error 202.
                if (!HasMenuPerm(qry.Id.ToString(), "V")) return McpResult.Err(202, McpResult.Text(202), eHint);
                if (pageSize <= 0) pageSize = 50;
                if (pageSize > 100) return McpResult.Err(108, McpResult.Text(108), eHint);
                // Only a pageNo of exactly 0 sets pageSize to 0. A negative pageNo keeps the page
                // size.
                if (pageNo == 0) pageSize = 0;
                // joinFldNames lists "table.field" columns used only for joining, which are left
                // out of the output. joinMainFlds maps each sub-table to pairs of main-field name
                // → sub-field name.
                var joinFldNames = new List<string>();
                var joinMainFlds = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);
                int total = 0;
                var repo = new cESDbQueryRepo();
                repo.Connect(McpSt(), "", "", "");
                var rdt = repo.GetQryData(qry, conds, outerFields, orderBy, pageSize, pageNo, ref total, ref joinFldNames, ref joinMainFlds);
                if (rdt == null) return McpResult.Err(999, repo.ErrDescription, eHint);
                // 聚合：主表一行一条记录，子表按关联字段挂到其记录
                var results = new List<ResponeQryData._record>();
                var recordLookup = new Dictionary<ResponeQryData._record, Dictionary<string, string>>();
                var subTabData = new Dictionary<string, Dictionary<string, List<ResponeQryData._data>>>(StringComparer.OrdinalIgnoreCase);
                var fileFlds = new List<KeyValuePair<ResponeQryData._fld, string>>();
                var sPicNos = "";
                var sLinkNos = "";
                foreach (string dtName in rdt.Keys)
                {
                    var isMain = dtName == qry.Ds.DtName;
                    // A non-main table takes its field definitions from the query's sub-table of
                    // the same name.
                    var flds = isMain ? qry.Flds : qry.SubTabs.FirstOrDefault(t => t.DtName == dtName).Flds;
                    // The alias map is case-insensitive. ToDictionary throws on field names that
                    // differ only in case, and the exception becomes error 999 below.
                    var aliasByName = flds.ToDictionary(t => t.FldName, t => !string.IsNullOrEmpty(t.Alias) ? t.Alias : t.FldName, StringComparer.OrdinalIgnoreCase);
                    // Picture and link columns are found from the query field's base type, not
                    // from a repository list as in GetReportData.
                    var picNames = flds.Where(t => t.BaseType == CESEnum_BaseType.esBaseTypePic).Select(t => t.FldName).ToList();
                    var linkNames = flds.Where(t => t.BaseType == CESEnum_BaseType.esBaseTypeLink).Select(t => t.FldName).ToList();
                    if (!isMain) subTabData.Add(dtName, new Dictionary<string, List<ResponeQryData._data>>(StringComparer.OrdinalIgnoreCase));
                    using (var oRs = rdt[dtName])
                    {
                        // hasMainFld is true when the main recordset has any column besides
                        // _rowNum and join-only columns. If it has none, records carry only their
                        // sub-tables.
                        var hasMainFld = false;
                        if (isMain)
                        {
                            // The first qualifying column ends the scan.
                            for (int fi = 0; fi < oRs.fieldCount; fi++)
                            {
                                var fn = oRs.get_fieldName(fi);
                                if (fn != "_rowNum" && !joinFldNames.Contains(dtName + "." + fn, StringComparer.OrdinalIgnoreCase)) { hasMainFld = true; break; }
                            }
                        }
                        while (!oRs.eof)
                        {
                            var data = new ResponeQryData._data();
                            if (isMain)
                            {
                                var rec = new ResponeQryData._record();
                                results.Add(rec);
                                if (hasMainFld)
                                {
                                    var mainDt = new ResponeQryData._dt();
                                    // The main table is named by the data source alias when one
                                    // exists.
                                    mainDt.dtName = !string.IsNullOrEmpty(qry.Ds.Alias) ? qry.Ds.Alias : qry.Ds.DtName;
                                    rec.dts.Add(mainDt);
                                    mainDt.datas.Add(data);
                                }
                                var rcFields = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                                recordLookup.Add(rec, rcFields);
                                // For each sub-table, the main row's values of the mapped main
                                // fields are joined with "_" into a key. For example, mapping
                                // OrderNo → OrderRef with OrderNo = "A1" stores key "A1" under
                                // that sub-table.
                                foreach (string jDt in joinMainFlds.Keys) rcFields.Add(jDt, string.Join("_", joinMainFlds[jDt].Keys.Select(t => oRs.get_fields(t, "").ToString())));
                            }
                            else
                            {
                                // A sub row builds its key from the sub-field side of the same
                                // pairs, so OrderRef = "A1" also gives "A1". A table with no
                                // mapping uses the key "".
                                var key = joinMainFlds.ContainsKey(dtName) ? string.Join("_", joinMainFlds[dtName].Keys.Select(t => oRs.get_fields(joinMainFlds[dtName][t], "").ToString())) : "";
                                // Sub rows are grouped by key, so many rows with the same key are
                                // attached together to every matching main record.
                                if (!subTabData[dtName].ContainsKey(key)) subTabData[dtName].Add(key, new List<ResponeQryData._data>());
                                subTabData[dtName][key].Add(data);
                            }
                            for (int fi = 0; fi < oRs.fieldCount; fi++)
                            {
                                // Column names are normalized with
                                // SqlHelper.GetSysFldNameIgnoreCase, so the skip test and alias
                                // lookup use that form.
                                var fldName = SqlHelper.GetSysFldNameIgnoreCase(oRs.get_fieldName(fi));
                                if (fldName == "_rowNum" || joinFldNames.Contains(dtName + "." + fldName, StringComparer.OrdinalIgnoreCase)) continue;
                                var dataType = oRs.get_fieldType(fi);
                                var xxx = GetV(oRs.get_fields(fi, null), dataType);
                                var fld = new ResponeQryData._fld();
                                // The output uses the field alias when the query defines one;
                                // otherwise it uses the column name.
                                fld.fldName = aliasByName.ContainsKey(fldName) ? aliasByName[fldName] : fldName;
                                fld.value = xxx;
                                fld.fldType = (int)DBHelper.DataType2BaseType(dataType);
                                data.flds.Add(fld);
                                bool bPic = picNames.Contains(fldName), bLink = linkNames.Contains(fldName);
                                if (bPic || bLink)
                                {
                                    // Every picture or link field is queued, even when empty. Only
                                    // non-empty values add their number to the comma lists used
                                    // for download.
                                    fileFlds.Add(new KeyValuePair<ResponeQryData._fld, string>(fld, xxx ?? ""));
                                    if (!string.IsNullOrEmpty(xxx))
                                    {
                                        if (bPic) Pubfunc.f_appItemToList(xxx, ref sPicNos, ",", false);
                                        if (bLink) Pubfunc.f_appItemToList(xxx, ref sLinkNos, ",", false);
                                    }
                                }
                            }
                            oRs.MoveNext();
                        }
                    }
                }
                // Attaching runs after all recordsets are read, because a sub-table may come
                // before the main table in rdt.
                foreach (var row in recordLookup.Keys)
                {
                    foreach (string dtName in rdt.Keys)
                    {
                        if (dtName == qry.Ds.DtName) continue;
                        // When a record has no key for this sub-table, "" is used. That attaches
                        // the rows grouped under "" for tables without a join mapping.
                        var key = recordLookup[row].ContainsKey(dtName) ? recordLookup[row][dtName] : "";
                        if (subTabData[dtName].ContainsKey(key))
                        {
                            var subDt = new ResponeQryData._dt();
                            var sub = qry.SubTabs.FirstOrDefault(t => t.DtName == dtName);
                            // The sub-table is labeled by its alias when it has one.
                            subDt.dtName = !string.IsNullOrEmpty(sub.Alias) ? sub.Alias : sub.DtName;
                            row.dts.Add(subDt);
                            subDt.datas.AddRange(subTabData[dtName][key]);
                        }
                    }
                }
                if (fileFlds.Count > 0)
                {
                    tempPath = MakeTempDir();
                    FillQryFileNames(fileFlds, sPicNos, sLinkNos, tempPath);
                }
                // The records are returned in main-table row order, with pageNo echoed as
                // received.
                return McpResult.Ok(eHint).Set("pageNo", pageNo).Set("total", total).Set("records", results);
            }
            catch (Exception ex) { return McpResult.Err(999, ex.Message + "（执行自定义查询）", eHint); }
            finally
            {
                // The download folder is always removed, as in GetReportData.
                if (!string.IsNullOrEmpty(tempPath) && Directory.Exists(tempPath)) Directory.Delete(tempPath, true);
            }
        }

        #endregion

        #region 表单新建

        /// <summary>
        /// Creates one new form case per record in "records". All records are validated before any
        /// is saved, so a bad table or field name saves nothing.
        /// </summary>
        [HttpPost, McpAuth]
        public async Task<McpResult> NewForm()
        {
            var eHint = NewHint();
            var ps = await ReadJsonBody();
            var rtName = (GetParam(ps, "rtName") ?? "").Trim();
            if (rtName.Length == 0) return McpResult.Err(106, McpResult.Text(106), eHint);
            // "records" arrives as compact JSON text from ReadJsonBody and is deserialized into
            // _record objects. Bad JSON gives an empty list, which is rejected as 106.
            var records = ParseRecords(GetParam(ps, "records"));
            if (records.Count == 0) return McpResult.Err(106, McpResult.Text(106), eHint);
            try
            {
                // Runs under the same static lock as GetTmpTablesForMcp, so form creation and
                // template-table loading never overlap across requests.
                lock (McpEsmLock)
                {
                    var tmpRepo = new cTmpRepo();
                    tmpRepo.Connect(McpSt(), "", "");
                    var tmp = tmpRepo.GetOne(rtName, CESEnum_KeyName.esbyname, false, false);
                    if (tmp == null) return McpResult.Err(109, McpResult.Text(109), eHint);
                    // Needs the eAciU permission on the template for the token's user.
                    if (!HasAuth(tmp.RtId, Enum_TmpAcl.eAciU)) return McpResult.Err(202, McpResult.Text(202), eHint);
                    var tableRepo = new ESRtTableRepo(); tableRepo.Connect(McpSt(), "", "");
                    // Tables are read through ESRtTableRepo by template id, not through the
                    // per-user path in GetTmpTablesForMcp.
                    var oRtts = tableRepo.GetAll(tmp.RtId, true, false, false, false);
                    if (oRtts == null || oRtts.Count == 0) return McpResult.Err(206, McpResult.Text(206), eHint);
                    var mainDt = "";
                    // The main table is the first with unknown style. If none has that style, the
                    // one-row check below is skipped.
                    foreach (var dt in oRtts) if (dt.Style == CESEnum_TabStyle.unknown) { mainDt = dt.Name; break; }
                    foreach (var rec in records) foreach (var dtRec in rec.dts)
                    {
                        var oTable = oRtts.Item(dtRec.dtName);
                        if (oTable == null) return McpResult.Err(999, string.Format("数据表 {0} 不存在", dtRec.dtName), eHint);
                        // Each record may give the main table at most one row. The message gives
                        // the record's 1-based position, e.g. the second record with 3 rows.
                        if (mainDt.Length > 0 && string.Equals(oTable.Name, mainDt, StringComparison.OrdinalIgnoreCase) && dtRec.datas.Count > 1)
                            return McpResult.Err(106, string.Format("主表 {0} 只能有一行数据，第 {1} 条 record 给了 {2} 行", mainDt, (records.IndexOf(rec) + 1).ToString(), dtRec.datas.Count.ToString()), eHint);
                        foreach (var data in dtRec.datas) foreach (var fld in data.flds)
                        {
                            if (oTable.Fields.Item(fld.fldName) == null) return McpResult.Err(999, string.Format("{0} 不是有效的字段", fld.fldName), eHint);
                            // Input fields must not carry fileName. Pictures and attachments
                            // cannot be created here.
                            if (!string.IsNullOrEmpty(fld.fileName)) return McpResult.Err(999, "新建表单不支持图片/附件字段（fileName 必须为空）：" + fld.fldName, eHint);
                        }
                    }
                    var wb = new ESWebBook();
                    var cst = McpSt();
                    wb.connect(cst);
                    int iSaved = 0;
                    string errs = "", caseNo = "";
                    foreach (var rec in records)
                    {
                        // Values are grouped by field id in the order given, so sub-table rows
                        // form lists. For example, two rows of a field with id 17 give "17" →
                        // ["2", "5"]. A null value is stored as "".
                        var fldXmlTextAll = new Dictionary<string, ArrayList>();
                        foreach (var dtRec in rec.dts)
                        {
                            var oTable = oRtts.Item(dtRec.dtName);
                            foreach (var data in dtRec.datas) foreach (var fld in data.flds)
                            {
                                var oFld = oTable.Fields.Item(fld.fldName);
                                var xxx = fld.value ?? "";
                                if (fldXmlTextAll.ContainsKey(oFld.Id.ToString())) fldXmlTextAll[oFld.Id.ToString()].Add(xxx);
                                else { var al = new ArrayList(); al.Add(xxx); fldXmlTextAll.Add(oFld.Id.ToString(), al); }
                            }
                        }
                        string sInstIdMain = "";
                        // Each record is saved as a separate case, so an earlier success is kept
                        // when a later record fails.
                        if (wb.NewCase(cst.db, tmp.RtId, McpUser.es_uid, ref sInstIdMain, fldXmlTextAll, 0, false, false, true, 0))
                        { iSaved = iSaved + 1; if (iSaved == 1 && !string.IsNullOrEmpty(sInstIdMain)) caseNo = sInstIdMain; }
                        else Pubfunc.f_appItemToList(string.Format("第 {0} 条数据保存出错：{1}", (iSaved + 1).ToString(), wb.errDesc()), ref errs, "|", false);
                    }
                    // With any failure the result is an error, yet it still reports how many saved
                    // and the first caseNo.
                    if (!string.IsNullOrEmpty(errs)) return McpResult.Err(999, errs, eHint).Set("count", iSaved).Set("caseNo", caseNo);
                    return McpResult.Ok(eHint).Set("count", iSaved).Set("caseNo", caseNo);
                }
            }
            catch (Exception ex) { return McpResult.Err(999, ex.Message + "（新建表单）", eHint); }
        }

        /// <summary>
        /// Loads a template's tables as seen by the token's user. Returns null on failure with the
        /// reason in m_err, or null with no reason when an exception is caught.
        /// </summary>
        private ESRtTables GetTmpTablesForMcp(string rtId, int tId = 0)
        {
            try
            {
                // Shares McpEsmLock with NewForm, so only one request at a time runs these cESM
                // calls.
                lock (McpEsmLock)
                {
                    var rtts = new ESRtTables();
                    var oESM = new cESM();
                    oESM.Connect(McpSt(), "", "");
                    var userTmpAcl = new cUserTmpAcl();
                    if (!oESM.GetBenchTmpTable(ref rtts, ref userTmpAcl, rtId, McpUser.es_uid, null, tId, true, true))
                    {
                        m_err.SetError(oESM.ErrInfo);
                        return null;
                    }
                    return rtts;
                }
            }
            catch { return null; }
        }

        #endregion

        #region 内部工具

        /// <summary>
        /// One lock for the whole process, shared by every instance of this controller.
        /// </summary>
        private static readonly object McpEsmLock = new object();

        /// <summary>
        /// The caller's claims are whatever McpJwtUser object sits in HttpContext.Items under
        /// "McpJwtUser", or null if there is none.
        /// </summary>
        private McpJwtUser McpUser => HttpContext.Items["McpJwtUser"] as McpJwtUser;

        /// <summary>
        /// Returns the shared static connection state, set up lazily, and switches its db to the
        /// token's database when the token names one.
        /// </summary>
        private CESTypeConnState McpSt()
        {
            var cst = StateManager.StaticConn;
            if (cst.assigned == 0) { StateManager.GetStaticConn(); cst = StateManager.StaticConn; }
            var u = McpUser;
            if (u != null && !string.IsNullOrEmpty(u.es_db)) cst.db = u.es_db;
            return cst;
        }

        /// <summary>
        /// Reads a flat JSON object body into a case-insensitive map. Returns an empty map for a
        /// content type without "json", an empty body or bad JSON.
        /// </summary>
        private async Task<Dictionary<string, string>> ReadJsonBody()
        {
            var ps = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            try
            {
                var contentType = Request.Headers["Content-Type"] ?? "";
                // Any content type containing "json" is accepted, e.g. "application/json;
                // charset=utf-8".
                if (string.IsNullOrEmpty(contentType) || contentType.IndexOf("json", StringComparison.OrdinalIgnoreCase) < 0) return ps;
                var body = Request.GetBody();
                if (string.IsNullOrEmpty(body)) return ps;
                foreach (var prop in JObject.Parse(body).Properties())
                {
                    var v = prop.Value;
                    if (v == null || v.Type == JTokenType.Null) continue;
                    // Strings keep their raw text. Numbers, booleans, arrays and objects become
                    // compact JSON text, e.g. 20 becomes "20" and an array stays parseable for
                    // ParseRecords. Null properties are skipped.
                    ps[prop.Name] = v.Type == JTokenType.String ? v.Value<string>() : v.ToString(Newtonsoft.Json.Formatting.None);
                }
            }
            catch { }
            // A parse failure is swallowed, so callers see whatever was collected before it, often
            // nothing, and then fall back to form or query values.
            return ps;
        }

        /// <summary>
        /// A JSON value wins when non-empty. Otherwise Request[name] is used, and a missing value
        /// gives "" rather than null.
        /// </summary>
        private string GetParam(Dictionary<string, string> jsonPs, string name)
        {
            string v = null;
            if (jsonPs != null && jsonPs.ContainsKey(name)) v = jsonPs[name];
            if (!string.IsNullOrEmpty(v)) return v;
            return Request[name] ?? "";
        }

        /// <summary>
        /// Looks up a menu item by id in the caller's menu list and checks its ItmType for a flag
        /// letter, e.g. "V". A missing item, empty ItmType or any exception gives false.
        /// </summary>
        private bool HasMenuPerm(string id, string needFlag)
        {
            if (string.IsNullOrEmpty(id)) return false;
            try
            {
                var repo = new cMenuRepo();
                repo.Connect(McpSt(), "", "");
                var rcMenus = repo.GetAll(McpUser.es_uid.ToString(), false, "1,2");
                if (rcMenus == null) return false;
                foreach (var rc in rcMenus)
                {
                    if (string.Equals(rc.Id, id, StringComparison.OrdinalIgnoreCase))
                    {
                        if (string.IsNullOrEmpty(rc.ItmType)) return false;
                        // The flag is a case-insensitive substring test, so "v" matches an ItmType
                        // of "RV".
                        return rc.ItmType.IndexOf(needFlag, StringComparison.OrdinalIgnoreCase) >= 0;
                    }
                }
                return false;
            }
            catch { return false; }
        }

        /// <summary>
        /// Asks cESM whether the token's user holds the given template permission.
        /// </summary>
        private bool HasAuth(string rtId, Enum_TmpAcl acl)
        {
            var esm = new cESM();
            esm.Connect(McpSt(), "", McpSt().webLocalDBKey);
            bool bAuth = esm.GetTmpAcl_withUser(rtId, McpUser.es_uid, acl);
            // A cESM error is passed to EchoError, and the result from GetTmpAcl_withUser is still
            // returned.
            if (esm.ErrNumber != 0) EchoError(esm);
            return bAuth;
        }

        /// <summary>
        /// Picks the first table with unknown style as the main table; otherwise it takes item 0.
        /// </summary>
        private static string FindMainTable(ESRtTables oRtts)
        {
            foreach (var oDt in oRtts) if (oDt.Style == CESEnum_TabStyle.unknown) return oDt.Name;
            return oRtts.Item(0).Name;
        }

        // 条件「op」只接受这些取值，其余一律按等于对待
        private const string McpParamOp = "=,>,<,>=,<=,<>,like,between";

        /// <summary>
        /// Builds a filter XML with an "and" root and one cond element per condition whose table
        /// and field exist. Returns "" when there are no conditions.
        /// </summary>
        private string BuildFilterXml(List<_cond> conds, ESRtTables oRtts)
        {
            if (conds == null || conds.Count == 0) return "";
            var doc = new XmlDocument();
            var root = doc.CreateElement("filter");
            root.SetAttribute("op", "and");
            foreach (var c in conds)
            {
                var oDt = oRtts.Item(c.dtName);
                if (oDt == null) continue;
                var oFld = oDt.Fields.Item(c.fldName);
                if (oFld == null) continue;
                var cond = doc.CreateElement("cond");
                // An op outside McpParamOp, or an empty op, becomes "=".
                cond.SetAttribute("op1", !string.IsNullOrEmpty(c.op) && Pubfunc.f_itemExists(c.op, McpParamOp, ",") ? c.op : "=");
                // refName is the table name in the bracket style of st.dbmsType. rtfName takes the
                // field's RealName.
                cond.SetAttribute("refName", SqlHelper.AddSquareBrackets(oDt.Name, st.dbmsType));
                cond.SetAttribute("dataType", ((int)oFld.BaseType).ToString());
                cond.SetAttribute("v1", c.value ?? "");
                cond.SetAttribute("v2", c.value1 ?? "");
                cond.SetAttribute("type", "0");
                cond.SetAttribute("rtfId", oFld.Id.ToString());
                cond.SetAttribute("rttId", oDt.Id.ToString());
                cond.SetAttribute("rtfName", oFld.RealName);
                cond.SetAttribute("rtTName", oDt.Name);
                root.AppendChild(cond);
            }
            // Conditions naming an unknown table or field are skipped, so the XML may hold fewer
            // cond elements than were passed in.
            return root.OuterXml;
        }

        /// <summary>
        /// Copies one recordset row into oData as fields. It also queues picture and link fields
        /// and adds their numbers to comma lists for one bulk download.
        /// </summary>
        private void ReadFlds(IESRecordset oRs, string dtName, string sRcIdFld, _data oData, List<KeyValuePair<_fld, string>> oFileFlds, ref string sPicNos, ref string sLinkNos, string sPicFlds, string sLinkFlds)
        {
            for (int xi = 0; xi < oRs.fieldCount; xi++)
            {
                string fldName = oRs.get_fieldName(xi);
                // _rowNum and the record-id column (compared case-insensitively) are left out,
                // because the id is already on the record.
                if (fldName == "_rowNum" || fldName.ToLower() == sRcIdFld.ToLower()) continue;
                var dataType = oRs.get_fieldType(xi);
                var xxx = GetV(oRs.get_fields(xi, null), dataType);
                var fld = new _fld();
                fld.fldName = fldName;
                fld.value = xxx;
                fld.fldType = (int)DBHelper.DataType2BaseType(dataType);
                // fileName starts empty and is set only by FillFileNames when a download produced
                // a file.
                fld.fileName = "";
                oData.flds.Add(fld);
                string fullName = dtName + "." + fldName;
                // Picture and link fields are recognized by "table.field" names in comma-separated
                // lists, e.g. "Orders.Photo".
                bool isPic = Pubfunc.ItemExists(fullName, sPicFlds, ",");
                bool isLink = Pubfunc.ItemExists(fullName, sLinkFlds, ",");
                if (isPic || isLink)
                {
                    oFileFlds.Add(new KeyValuePair<_fld, string>(fld, xxx ?? ""));
                    if (!string.IsNullOrEmpty(xxx))
                    {
                        if (isPic) Pubfunc.f_appItemToList(xxx, ref sPicNos, ",", false);
                        if (isLink) Pubfunc.f_appItemToList(xxx, ref sLinkNos, ",", false);
                    }
                }
            }
        }

        /// <summary>
        /// Any parse failure or a JSON null gives an empty list, so callers treat bad conditions as
        /// no conditions.
        /// </summary>
        private static List<_cond> ParseConds(string sJson)
        {
            if (string.IsNullOrEmpty(sJson)) return new List<_cond>();
            try { var rc = JsonConvert.DeserializeObject<List<_cond>>(sJson); return rc ?? new List<_cond>(); }
            catch { return new List<_cond>(); }
        }

        /// <summary>
        /// An empty or bad "records" value gives an empty list, and NewForm rejects that.
        /// </summary>
        private static List<_record> ParseRecords(string sJson)
        {
            if (string.IsNullOrEmpty(sJson)) return new List<_record>();
            try { var rc = JsonConvert.DeserializeObject<List<_record>>(sJson); return rc ?? new List<_record>(); }
            catch { return new List<_record>(); }
        }

        /// <summary>
        /// Same fallback as ParseConds, but for custom-query condition objects.
        /// </summary>
        private static List<CESType_ESQryCond> ParseQryConds(string sJson)
        {
            if (string.IsNullOrEmpty(sJson)) return new List<CESType_ESQryCond>();
            try { var rc = JsonConvert.DeserializeObject<List<CESType_ESQryCond>>(sJson); return rc ?? new List<CESType_ESQryCond>(); }
            catch { return new List<CESType_ESQryCond>(); }
        }

        /// <summary>
        /// A folder under WebApiFile in the work directory, named with 10 random digits, so
        /// concurrent requests use separate folders.
        /// </summary>
        private string MakeTempDir() => DBHelper.GetKKWkDir(McpSt(), "") + Path.DirectorySeparatorChar + "WebApiFile" + Path.DirectorySeparatorChar + Pubfunc.RandomNumberStr(10);

        /// <summary>
        /// Downloads all queued pictures and links once. Each queued field whose number resolves to
        /// a file gets fileName set and value cleared.
        /// </summary>
        private void FillFileNames(List<KeyValuePair<_fld, string>> fileFlds, string sPicNos, string sLinkNos, string sPath)
        {
            LoadFileMaps(sPicNos, sLinkNos, sPath, out var hPicNames, out var hLinkNames, out var hLinkDisplayNames);
            foreach (var kv in fileFlds)
            {
                string fname = PickFileName(kv.Value, hPicNames, hLinkNames, hLinkDisplayNames);
                if (!string.IsNullOrEmpty(fname))
                {
                    kv.Key.fileName = fname;
                    // value is cleared only when a name was found. An unresolved number stays in
                    // value.
                    kv.Key.value = "";
                }
            }
        }

        /// <summary>
        /// Same as FillFileNames, for custom-query field objects.
        /// </summary>
        private void FillQryFileNames(List<KeyValuePair<ResponeQryData._fld, string>> fileFlds, string sPicNos, string sLinkNos, string sPath)
        {
            LoadFileMaps(sPicNos, sLinkNos, sPath, out var hPicNames, out var hLinkNames, out var hLinkDisplayNames);
            foreach (var kv in fileFlds)
            {
                string fname = PickFileName(kv.Value, hPicNames, hLinkNames, hLinkDisplayNames);
                if (!string.IsNullOrEmpty(fname))
                {
                    kv.Key.fileName = fname;
                    kv.Key.value = "";
                }
            }
        }

        // 一次性把所有图片/附件下载到本地，供 FillFileNames/FillQryFileNames 查用
        private void LoadFileMaps(string sPicNos, string sLinkNos, string sPath, out Dictionary<string, string> hPic, out Dictionary<string, string> hLink, out Dictionary<string, string> hLinkNames)
        {
            // The maps start empty, so PickFileName can look up safely even when nothing is
            // downloaded.
            hPic = new Dictionary<string, string>();
            hLink = new Dictionary<string, string>();
            hLinkNames = new Dictionary<string, string>();
            if (string.IsNullOrEmpty(sPicNos) && string.IsNullOrEmpty(sLinkNos)) return;
            var oCasePic = new ESCasePic();
            oCasePic.Connect(McpSt(), "", "");
            // Pictures and links are fetched into sPath in one call per kind. The link call also
            // fills hLinkNames with stored names.
            if (!string.IsNullOrEmpty(sPicNos)) hPic = oCasePic.GetPicsToLocal(sPicNos, sPath, true);
            if (!string.IsNullOrEmpty(sLinkNos)) hLink = oCasePic.GetLinksToLocal(sLinkNos, sPath, hLinkNames);
        }

        /// <summary>
        /// Turns a stored picture or link number into a file name. Returns "" when the number was
        /// not downloaded.
        /// </summary>
        private static string PickFileName(string sNo, Dictionary<string, string> hPic, Dictionary<string, string> hLink, Dictionary<string, string> hLinkNames)
        {
            if (string.IsNullOrEmpty(sNo)) return "";
            // A picture is named by its number plus the extension Pubfunc.GetFileExtend takes from
            // the local path.
            if (hPic.ContainsKey(sNo)) return sNo + Pubfunc.GetFileExtend(hPic[sNo], true, "");
            if (hLink.ContainsKey(sNo))
            {
                string orig = hLinkNames.ContainsKey(sNo) ? hLinkNames[sNo] : "";
                if (string.IsNullOrEmpty(orig)) return sNo;
                // A link uses its stored name without the "number_" part, e.g. number "12" with
                // stored name "12_report.pdf" gives "report.pdf". Without a stored name it uses
                // the bare number.
                return orig.Replace(sNo + "_", "");
            }
            return "";
        }

        // 将查询结果中的值按字段类型格式化为可序列化的字符串（日期统一为 yyyy-MM-dd HH:mm:ss）
        private string GetV(object v, CLDBCommon.ESDataTypes dataType)
        {
            // Turns a raw value into text by column type, so the reply never holds null.
            switch (dataType)
            {
                case CLDBCommon.ESDataTypes.String: if (v == null) v = ""; break;
                // A null or a non-numeric string becomes 0. Any other value goes through
                // Convert.ToInt32 and keeps its numeric text.
                case CLDBCommon.ESDataTypes.Int32: if (v == null || (v is string && !Pubfunc.IsNumeric(v.ToString()))) v = 0; else v = Convert.ToInt32(v); break;
                case CLDBCommon.ESDataTypes.Double: if (v == null || (v is string && !Pubfunc.IsNumeric(v.ToString()))) v = 0; else v = Convert.ToDouble(v); break;
                // Dates that Pubfunc.IsDate accepts are written as "yyyy-MM-dd HH:mm:ss". A
                // conversion failure gives "", and other text is passed through unchanged.
                case CLDBCommon.ESDataTypes.Date: if (v == null || string.IsNullOrEmpty(v.ToString())) v = ""; else if (Pubfunc.IsDate(v.ToString())) { try { DateTime dt = Convert.ToDateTime(v); v = dt.ToString("yyyy-MM-dd HH:mm:ss"); } catch { v = ""; } } else v = v.ToString(); break;
                default: if (v == null) v = ""; else v = v.ToString(); break;
            }
            return v.ToString();
        }

        // 条件 → 数据库 WHERE 语法
        private void GetWhere(List<_cond> conds, ref Dictionary<string, string> rcWhere, ref Dictionary<string, string> dataWhere)
        {
            // Turns conditions into WHERE fragments per table, joined with " and ". Every fragment
            // goes into rcWhere, and also into dataWhere when filterData is 1.
            if (conds == null || conds.Count == 0) return;
            foreach (var c in conds)
            {
                string op = c.op;
                // An op outside McpParamOp becomes "=".
                if (string.IsNullOrEmpty(op) || !Pubfunc.f_itemExists(op, McpParamOp, ",")) op = "=";
                // Each condition's table gets an entry in both maps, even when dataWhere stays
                // empty for it.
                if (!rcWhere.ContainsKey(c.dtName)) rcWhere.Add(c.dtName, "");
                if (!dataWhere.ContainsKey(c.dtName)) dataWhere.Add(c.dtName, "");
                var cst = McpSt();
                // Bracket characters follow the connection's dbmsType. A closing bracket inside a
                // name is doubled, e.g. "a]b" becomes "a]]b" when the closing bracket is "]".
                string lb = SqlHelper.LeftSquareBrackets(cst.dbmsType).ToString(), rb = SqlHelper.RightSquareBrackets(cst.dbmsType).ToString();
                string dtName = (c.dtName ?? "").Replace(rb, rb + rb), fldName = (c.fldName ?? "").Replace(rb, rb + rb);
                string sWhere;
                // "between" takes value and value1 as two N'' literals. Any other op writes one
                // N'' literal, wrapped in % for "like", giving roughly [Orders].[Amt] like N'%…%'.
                // Values pass through Pubfunc.Instead with mode 1 first.
                if (op.ToLower() == "between") sWhere = string.Format("{4}{0}{5}.{4}{1}{5} between N'{2}' and N'{3}'", dtName, fldName, Pubfunc.Instead(c.value, 1), Pubfunc.Instead(c.value1, 1), lb, rb);
                else sWhere = string.Format("{5}{0}{6}.{5}{1}{6} {2} N'{3}{4}{3}'", dtName, fldName, op, op.ToLower() == "like" ? "%" : "", Pubfunc.Instead(c.value, 1), lb, rb);
                string w = rcWhere[c.dtName];
                // f_appItemToList adds the fragment to the table's existing text with " and ".
                Pubfunc.f_appItemToList(sWhere, ref w, " and ", false);
                rcWhere[c.dtName] = w;
                // filterData=1 的条件也放进 dataWhere
                if (c.filterData == 1)
                {
                    // filterData 1 repeats the same fragment in dataWhere for that table.
                    w = dataWhere[c.dtName];
                    Pubfunc.f_appItemToList(sWhere, ref w, " and ", false);
                    dataWhere[c.dtName] = w;
                }
            }
        }

        #endregion
    }
}
