/*
 * Serves as the shared base for the site's JSON API controllers. Every action answers with an
 * ApiResult envelope: Api builds successful or error results, and the EchoError overloads throw
 * ApiException. OnException turns any exception that escapes an action into such an envelope.
 * _ESWebLogin runs the web login. It requests a core connection, fills thisConn with the user's
 * rights and license level, creates the per-session work directory and local database, and saves
 * the connection to the session. For web clients it then builds the user-info payload and menu
 * through BaseGetUserInfo and GetMenu. LoginMcpBase runs the same login with client type 3 and
 * issues a signed token. The other helpers read repositories, the session and the cache.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using ESBasic;
using ESCore3.Public;
using System.Data;
using System.Threading;
using Fleck;
using CLDBCommon;
using CoESDBWrapperLib_x64;
using EsWeb.Models;
using EsWeb.Utility;
using EsWeb.Utility.ESWebCore;
using System.Text.RegularExpressions;
using System.Xml;
using System.Drawing;
using Spire.Xls;
using StackExchange.Redis;

namespace EsWeb.Controllers
{
    public partial class BaseApiController : BaseController
    {
        /// <summary>
        /// Heartbeat thread created by StartCheckConnThread; _CheckConn calls Abort on this same
        /// object in its finally block.
        /// </summary>
        private Thread m_oThread;
        /// <summary>
        /// Error holder that _ESWebLogin resets on entry and sets when the IP is rejected;
        /// LoginMcpBase reads that code and also stores its own numbered errors with a hint here.
        /// </summary>
        public CESErrorEx m_err = new CESErrorEx();

        /// <summary>
        /// Converts any exception leaving an action into an ApiResult. The exception is first
        /// logged to ces_cax_log.txt. A message containing the localized text of resource R83186
        /// counts as an expired login: the result gets ret -2403 and code 403, and the session is
        /// logged out. Any other exception gives ret -1 with code 200. Setting ExceptionHandled
        /// stops the exception from propagating further.
        /// </summary>
        protected override void OnException(ExceptionContext filterContext)
        {
            int err = -1;
            var loginExpired = false;
            // The match is on a substring of the message, so it works only while the localized
            // resource text equals the text the thrown exception carries.
            if (filterContext.Exception.Message.Contains(Util.GetString(mRm, "R83186", "连接不存在")))
            {
                loginExpired = true;
            }
            if(loginExpired)
            {
                err = -2403;
                // BaseLogOut swallows its own errors, so a failed logout cannot replace the result
                // built below.
                BaseLogOut();
            }
            CesDebug.UnitTest_DEBUG(filterContext.Exception.ToString(), "ces_cax_log.txt", true, "");
            // The exception's message goes to the client unchanged, so the text passed to
            // EchoError or ApiException is what the caller sees.
            filterContext.Result = new ApiResult { ret = err, msg = filterContext.Exception.Message, code = loginExpired ? 403 : 200 };
            filterContext.ExceptionHandled = true;
        }

        #region aux
        /// <summary>
        /// Each EchoError overload throws and never returns. Callers place it right after a failed
        /// repository call, so the code that follows it, such as a return of the loaded value, runs
        /// only on success.
        /// </summary>
        protected void EchoError(CESError err)
        {
            throw new ApiException(err.ErrNumber, err.ErrDescription);
        }
        protected void EchoError(ESBaseObj obj)
        {
            throw new ApiException(obj.ErrNumber, obj.ErrDescription);
        }
        protected void EchoError(int err, string msg)
        {
            throw new ApiException(err, msg);
        }
        //正常返回
        /// <summary>The site root, before paths that the client gives relative to it.</summary>
        protected const string Redirect_Host = "~/";
        /// <summary>
        /// All Api overloads funnel into the four-argument one. ret 0 with no message marks
        /// success, and code defaults to 0 unless given.
        /// </summary>
        protected ApiResult Api()
        {
            return Api(0, null);
        }
        protected ApiResult Api(object data)
        {
            return Api(0, null, data, 0);
        }
        //异常返回
        protected ApiResult Api(int ret, string msg)
        {
            return Api(ret, msg, null, 0);
        }
        /// <summary>
        /// Example: Api(-3, text, new { token }, 200) yields ret -3, msg text, data holding the
        /// token, and code 200.
        /// </summary>
        protected ApiResult Api(int ret, string msg, object data, int code = 0)
        {
            return new ApiResult { ret = ret, msg = msg, data = data, code = code };
        }

        #endregion

        #region 方法

        /// <summary>
        /// Loads a work template's tables through cESM.GetBenchTmpTable for the current user and
        /// user options, with tId defaulting to 0. The ACL filled by the call is not returned. On
        /// failure the cESM error is thrown through EchoError.
        /// </summary>
        protected ESRtTables GetTmpTables(string rtId, int tId = 0)
        {
            var ret = new ESRtTables();
            var esm = new cESM();
            //这些函数必须连 环境库
            esm.Connect(st, "", st.webLocalDBKey);
            var _acl = new cUserTmpAcl();
            if (!esm.GetBenchTmpTable(ref ret, ref _acl, rtId, st.loginInfo.userId, thisConn.m_oUserOption, tId))
            {
                EchoError(esm);
            }
            return ret;
        }

        /// <summary>The tables of a word template, with the user's rights on it (cESM.GetBenchTmpTable_Word).</summary>
        protected ESRtTables GetWordTmpTables(string rtId)
        {
            var ret = new ESRtTables();
            var esm = new cESM();
            esm.Connect(st, "", st.webLocalDBKey);
            if (!esm.GetBenchTmpTable_Word(ref ret, rtId, st.loginInfo.userId))
            {
                EchoError(esm);
            }
            return ret;
        }

        /// <summary>
        /// Reads all tables of the template from the server through ESRtTableRepo.GetAll with fixed
        /// flags. A null result is thrown as the repository's error.
        /// </summary>
        protected ESRtTables GetRtTables(string rtId)
        {
            var repo = new ESRtTableRepo();
            repo.Connect(st, "", "");
            var ret = repo.GetAll(rtId, true, false, false, false);
            if (ret == null) EchoError(repo);
            return ret;
        }
        /// <summary>
        /// Tries the session's local database first. An empty result, which the inline note says
        /// can happen for work data, falls back to GetRtTables on the server. ret.Count is reached
        /// only when ret is non-null, because EchoError throws.
        /// </summary>
        protected ESRtTables GetRtTablesFromLocalDB(string rtId)
        {
            var repo = new ESRtTableRepo();
            repo.Connect(st, "", "");
            var ret = repo.GetAll_Local(rtId, DBHelper.CreateDba2Local(Util.localDbKey(st), ""));
            if (ret == null) EchoError(repo);
            if (ret.Count == 0) return GetRtTables(rtId); //WORK本地库里可能没有
            return ret;
        }
        /// <summary>
        /// Logs out the core connection, stores the cleared connection in the session before
        /// abandoning it, and does nothing when there is no connection. Every exception is
        /// swallowed, so callers such as OnException keep their own result.
        /// </summary>
        protected void BaseLogOut()
        {
            try
            {
                if (thisConn != null)
                {
                    WebCore.Logout(st, thisConn.localDba, null, "");
                    thisConn = null;
                    SaveConn2Session();
                    Session.Abandon();
                }
            }
            catch { }
        }
        /// <summary>
        /// Reads the design and read-write ACL rule from the current database. For a user linked to
        /// a global user (userLinkId &gt; 0), the eight scope, role and department fields are
        /// replaced with those read from the ESSystem database. All other fields of the rule keep
        /// the current database's values.
        /// </summary>
        protected CESType_AclRule GetDgnGlobalSafe()
        {
            var repo = new ESGlobalSafeRepo();
            repo.Connect(st);
            var ret = repo.GetAclRule();
            if (ret == null) EchoError(repo);
            if (st.loginInfo.userLinkId > 0) //替换成全局用户，使用全局安全策略
            {
                repo.Connect(st, "ESSystem", "");
                var ar2 = repo.GetAclRule();
                ret.DgnDeptSet = ar2.DgnDeptSet;
                ret.DgnRoleSet = ar2.DgnRoleSet;
                ret.DgnScope = ar2.DgnScope;
                ret.ExcludeAdmin = ar2.ExcludeAdmin;
                ret.RWDeptSet = ar2.RWDeptSet;
                ret.RWHasDesignAuth = ar2.RWHasDesignAuth;
                ret.RWRoleSet = ar2.RWRoleSet;
                ret.RWScope = ar2.RWScope;
            }
            return ret;
        }

        /// <summary>
        /// Sends a PDF as a JSON path instead of a file stream, provided the display name ends in
        /// .pdf and contains no '+'. The client then loads the file by URL. Every other file goes
        /// out through PhysicalFile with the given content type and name.
        /// </summary>
        protected ActionResult _File(String path, String contentType, String name)
        {
            var pdf = new[] { ".pdf" };
            var extension = Path.GetExtension(name).ToLower();
            if (pdf.Contains(extension) && !name.Contains("+"))
            {
                // When the stored file lacks the .pdf extension, a copy is made beside it with
                // that extension. An existing copy is reused rather than overwritten. Example:
                // path work/abc.tmp with name a.pdf gives work/abc.pdf.
                if (!path.ToLower().EndsWith(extension))
                {
                    var npath = Path.GetDirectoryName(path) + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(path) + extension;
                    if (!System.IO.File.Exists(npath))
                    {
                        System.IO.File.Copy(path, npath);
                    }
                    path = npath;
                }
                // Each '&' in the file name (not in the directory) becomes '_' in a further copy,
                // which is also reused if it already exists.
                if (Path.GetFileName(path).Contains("&"))
                {
                    var np = Path.GetDirectoryName(path) + Path.DirectorySeparatorChar + Path.GetFileName(path).Replace("&", "_");
                    if (!System.IO.File.Exists(np))
                    {
                        System.IO.File.Copy(path, np);
                    }
                    path = np;
                }
                // '#' is escaped as %23 because in a URL it would start the fragment and cut the
                // path short.
                return Api(new { oname = name, type = contentType, path = Util.MakeRelative(path).Replace("#", "%23") });
            }
            else
                return PhysicalFile(path, contentType, name);
        }
        /// <summary>
        /// Returns true only when the session holds the case-book collection and one of its books
        /// has the same RcId and the same read-only flag.
        /// </summary>
        protected bool CheckWbExists(string rcId, bool readOnly)
        {
            if (Session.ContainsKey("ESRepcases"))
            {
                foreach (var s in Session.GetCaseBooks().Values)
                {
                    if (s.bookInfo.RcId == rcId && s.bookInfo.IsReadOnly == readOnly)
                    {
                        return true;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Resolves a system-variable standard to the current user's value. It loads all
        /// system-variable standards, takes the BuiltInId of stdId, maps that to a user-info key
        /// with getUserInfoKey, and reads the key from the user's info dictionary. The dictionary
        /// lookup ignores case, and a key absent from it throws KeyNotFoundException.
        /// </summary>
        protected object GetSysVar(int stdId)
        {
            var sysvarRepo = new ESFillStdRepo();
            sysvarRepo.Connect(st);
            var sysvars = sysvarRepo.GetAll(new CESType_FilterDropdown { stdType = CESEnum_StdType.stdSysvar });
            if (sysvars == null)
            {
                EchoError(sysvarRepo);
            }
            var dic = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            var m = new cESM();
            m.Connect(st, "", "");
            m.getUserInfo(ref dic, UserId);
            var key = m.getUserInfoKey(sysvars.ItemById(stdId).BuiltInId);
            return dic[key];
        }
        #endregion

        #region services
        /// <summary>
        /// Only dropdown standards are executed. Their rows are returned as a DataTable inside
        /// data.data, and a failed load or execution is thrown as the repository error. Any other
        /// standard type returns an empty success.
        /// </summary>
        public ApiResult ExecStd(CESEnum_StdType type, int stdId)
        {
            if (type == CESEnum_StdType.stdDropdown)
            {
                var repo = new ESStdDropdownRepo();
                repo.Connect(st);
                var stdDropdown = repo.GetOne(stdId);
                if (stdDropdown == null)
                {
                    EchoError(repo);
                }
                var dr = repo.Execute(stdDropdown);
                if (dr == null)
                {
                    EchoError(repo);
                }
                var dt = dr.ToDataTable();
                return Api(new { data = dt });
            }
            return Api();
        }

        /// <summary>
        /// Returns the numeric value of the connection's DBMS type enum.
        /// </summary>
        public ApiResult GetDbmsType()
        {
            return Api((int)st.dbmsType);
        }

        #endregion

        #region 方法

        /// <summary>
        /// Checks an operation password. func decides from the template safety settings whether the
        /// operation needs one; when it returns false, the method returns true without checking.
        /// Without a DelPwd the input is checked as the login password through CheckPwdMd5 on its
        /// upper-cased form. Otherwise the input, with any leading "sm3:" removed, must equal
        /// DelPwd ignoring case. Example: input "sm3:ABcd" with DelPwd "abcd" passes.
        /// </summary>
        protected bool CheckOpPwd(string pwd, Func<ESTmpSafe, bool> func)
        {
            var repo = new ESUserRepo();
            repo.Connect(st);
            var user = repo.GetOne(st.loginInfo.userId);
            var tmprepo = new ESTmpSafeRepo();
            // A user linked to a global user reads safety settings and credentials from the
            // ESSystem database; any other user reads them from the current database.
            if (user.LinkId > 0)
            {
                tmprepo.Connect(st, "ESSystem", "");
            }
            else
            {
                tmprepo.Connect(st);
            }
            var safe = tmprepo.GetOne();
            if (safe == null)
            {
                // Thrown as a plain Exception, so OnException answers with ret -1 and the
                // repository's text.
                throw new Exception(tmprepo.ErrDescription);
            }
            if (!func(safe))
            {
                return true;
            }
            // A fresh repository is created so it can be connected to ESSystem for linked users
            // instead of reusing the first connection to the current database.
            repo = new ESUserRepo();
            if (string.IsNullOrEmpty(safe.DelPwd))
            {
                if (user.LinkId > 0)
                {
                    repo.Connect(st, "ESSystem", "");
                }
                else
                {
                    repo.Connect(st);
                }
                if (!repo.CheckPwdMd5(user.Login, pwd.ToUpper()))
                {
                    return false;
                }
            }
            else
            {
                var p = pwd;
                if (p.StartsWith("sm3:")) p = p.Substring(4);
                if (!p.Equals(safe.DelPwd, StringComparison.CurrentCultureIgnoreCase))
                {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Same login-password check as the no-DelPwd branch of CheckOpPwd: the user is loaded from
        /// the current database, and the password is checked against ESSystem for linked users or
        /// against the current database otherwise.
        /// </summary>
        protected bool CheckLoginPwd(string pwd)
        {
            var repo = new ESUserRepo();
            repo.Connect(st);
            var user = repo.GetOne(st.loginInfo.userId);
            repo = new ESUserRepo();
            if (user.LinkId > 0)
            {
                repo.Connect(st, "ESSystem", "");
            }
            else
            {
                repo.Connect(st);
            }
            if (!repo.CheckPwdMd5(user.Login, pwd.ToUpper()))
            {
                return false;
            }
            return true;
        }

        // 控制Web API功能
        protected bool CanUseWebApi()
        {
            // Web API access is allowed for license feature level 7 and above, or when the license
            // feature name exactly matches one of the three names listed.
            var freeCorp = new List<string>();
            freeCorp.Add("青岛莱普敦家居用品有限公司");
            freeCorp.Add("青岛鼎信通讯科技有限公司");
            freeCorp.Add("温州聚星科技股份有限公司");
            if (st.loginInfo.feature >= 7) return true;
            return freeCorp.Contains(st.loginInfo.featureName);
        }
        #endregion
        #region other actions

        /// <summary>
        /// Finds the case book registered in the session under kk and wraps it in a WebBookRepo.
        /// When the book is missing, it throws ApiException -9, or returns null when raiseError is
        /// false. Any failure while building the repository, or during the Redis check below,
        /// becomes ApiException -8 asking the user to reopen the form.
        /// </summary>
        protected WebBookRepo LoadCase(string kk, bool raiseError = true)
        {
            var cb = Session.GetCaseBook(kk);
            if (cb == null)
            {
                if (raiseError)
                {
                    throw new ApiException(-9, mRm.GetString("R84032"));    //                "会话过期或传递KK错误。"
                }
                else
                {
                    return null;
                }
            }
            try
            {
                var repo = new WebBookRepo(st, cb);
                // With Redis in use, the session's local database must already hold every table of
                // the book, matched by each table's local name.
                if (App.UseRedis)
                {
                    var tables = repo.xlTables.Tables.Select(t => t.LocalName).ToList();
                    // The bare exception only routes control to the catch below, which reports the
                    // -8 error.
                    if (!localDB.LocalDBIsInit(thisConn.localDba, tables, repo.thisBook.kk))
                        throw new Exception();
                }
                return repo;
            }
            catch
            {
                throw new ApiException(-8, Util.GetString(mRm, "R84744", "表单失效，请重新打开。"));
            }
        }

        /// <summary>
        /// Sliding-window limiter; a return of true means the request is limited. The request times
        /// kept in WebCache under key are trimmed to the last minutes minutes. Once maxTimes or
        /// more remain, the call is rejected: it throws when echoErr is set, else returns true.
        /// Otherwise the current time is recorded and the list is stored again with a lifetime of
        /// minutes. Example: maxTimes 3, minutes 10, and requests 1, 4 and 8 minutes ago give a
        /// count of 3, so the call is rejected. A rejected call is not recorded.
        /// </summary>
        protected bool LimitRequest(string key, int maxTimes, int minutes = 10, bool echoErr = true)
        {
            //从缓存中获取数据
            List<DateTime> list = WebCache.Get<List<DateTime>>(key);
            if (list == null)
            {
                //缓存不存在，则初始化一个list
                list = new List<DateTime>();
            }
            //移除过期的请求时间点
            list = list.Where(t => t > DateTime.Now.AddMinutes(-minutes)).ToList();
            //如果当前的请求频数大于某值
            if (list.Count >= maxTimes)
            {
                //抛出异常信息
                if(echoErr)
                    EchoError(-1, Util.GetString(mRm, "R83847", "请求过于频繁, 请稍后再试"));
                return true;
            }
            //将当前请求的时间点加入
            list.Add(DateTime.Now);
            //重新加入缓存
            WebCache.Set<List<DateTime>>(key, list, minutes);
            return false;
        }
        /// <summary>
        /// 根据查询条件，从缓存获取全局过滤条件
        /// </summary>
        protected Dictionary<int, string> GetGlobalFilter(string objName, string globalFilter)
        {
            // globalFilter has the form "bannerId:keyword". Example: "12:abc" gives banner 12 and
            // keyword "abc". Input such as "12:" or "abc" returns null.
            var mc = Regex.Match(globalFilter, @"^(?<id>\d+):(?<kw>.*?)$");
            if (!mc.Success) return null;
            var iBanderId = int.Parse(mc.Result("${id}"));
            var kw = mc.Result("${kw}");
            if (kw == "") return null;
            var cacheKey = iBanderId.ToString();
            // The banner's map from object name to filter field id is cached under the banner id,
            // with 20 passed to CacheHelper.Get. Items whose FilterFldId is 0 are left out, and a
            // repeated ObjName makes Dictionary.Add throw.
            var dic = CacheHelper.Get(() =>
            {
                var bannnerRepo = new cESBannerRepo();
                bannnerRepo.Connect(st);
                var banner = bannnerRepo.GetOne(iBanderId);
                Dictionary<string, int> bannerDic = new Dictionary<string, int>();
                foreach (cESBannerItem item in banner.Items)
                {
                    if (item.FilterFldId != 0)
                        bannerDic.Add(item.ObjName, item.FilterFldId);
                }
                return bannerDic;
            }, cacheKey, 20);
            if (!dic.ContainsKey(objName))
                return null;
            // The result has one entry, mapping the object's filter field id to the keyword; an
            // object with no filter field in the banner returns null.
            Dictionary<int, string> filterDic2 = new Dictionary<int, string>();
            filterDic2.Add(dic[objName], kw);
            return filterDic2;
        }


        /// <summary>
        /// The client string is a comma-separated list of "value|name|flag" entries. Only entries
        /// ending in "|0" are kept. Example: "7|A|0,8|B|1" yields one item with Value "7" and Name
        /// "A".
        /// </summary>
        protected List<NameValueParam<string, string>> GetAgentClients()
        {
            var agentSetRepo = new ESAgentSetRepo();
            agentSetRepo.Connect(st);
            var clientStr = "";
            agentSetRepo.GetClients(UserId, ref clientStr);
            var clients = clientStr.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            var ret = clients.Where(t => t.EndsWith("|0")).Select(t => new NameValueParam<string, string>
            {
                Value = t.Split('|')[0],
                Name = t.Split('|')[1]
            });
            return ret.ToList();
        }

        /// <summary>
        /// Parses a signed ARGB integer and returns a decimal RGB integer with blue in the high
        /// byte and red in the low byte; alpha is dropped. Example: 0xFF112233 (R 0x11, G 0x22, B
        /// 0x33) becomes 0x332211, returned as "3351057". A non-numeric value makes Int32.Parse
        /// throw.
        /// </summary>
        private string ArgbToRgb(string icolor)
        {
            var colorInfo = Color.FromArgb(Int32.Parse(icolor));
            //修正red与blue次序 
            var rgb = (colorInfo.B * 65536) + (colorInfo.G * 256) + colorInfo.R;
            return rgb.ToString();
        }

        /// <summary>
        /// Turns the work-section prompt style XML stored in ESHome into a JSON object keyed by
        /// each cellstyle's target attribute. Each entry holds optional font, fill and borders
        /// objects that copy the XML attributes. For WPS clients every non-empty color is converted
        /// by ArgbToRgb. An empty setting returns null, and a repeated target makes JObject.Add
        /// throw.
        /// </summary>
        private object GetWorkSectionPromptStyle()
        {
            var eshome = CacheHelper.GetESHome(st);
            string promptStyle = eshome.WorkSectionPromptStyle;
            if (string.IsNullOrEmpty(promptStyle))
            {
                return null;
            }
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(promptStyle);
            var dic = new Newtonsoft.Json.Linq.JObject();
            foreach (XmlNode node in doc.SelectNodes("cellstyles/cellstyle"))
            {
                var styleObj = new Newtonsoft.Json.Linq.JObject();
                var target = Util.GetAttribute(node, "target");
                var fontNode = node.SelectSingleNode("font");
                if (fontNode != null)
                {
                    var font = new Newtonsoft.Json.Linq.JObject();
                    foreach (XmlAttribute attr in fontNode.Attributes)
                    {
                        if (attr.Name == "color" && !string.IsNullOrEmpty(attr.Value) && IsWps == true)
                            font.Add(attr.Name, ArgbToRgb(attr.Value));
                        else
                            font.Add(attr.Name, attr.Value);
                    }
                    styleObj.Add("font", font);
                }
                var fillNode = node.SelectSingleNode("fill");
                if (fillNode != null)
                {
                    var fill = new Newtonsoft.Json.Linq.JObject();
                    foreach (XmlAttribute attr in fillNode.Attributes)
                    {
                        if (attr.Name == "color" && !string.IsNullOrEmpty(attr.Value) && IsWps == true)
                            fill.Add(attr.Name, ArgbToRgb(attr.Value));
                        else {
                            fill.Add(attr.Name, attr.Value);
                        }
                    }
                    styleObj.Add("fill", fill);
                }
                var bordersNode = node.SelectSingleNode("borders");
                if (bordersNode != null)
                {
                    var borders = new Newtonsoft.Json.Linq.JObject();
                    // Each border child is keyed by its position attribute in lower case, and the
                    // position is not copied into the border object. A child with no position ends
                    // up under the empty key.
                    foreach (XmlNode bn in bordersNode.ChildNodes)
                    {
                        var border = new Newtonsoft.Json.Linq.JObject();
                        String k = "";
                        foreach (XmlAttribute attr in bn.Attributes)
                        {
                            if (attr.Name == "position")
                            {
                                k = attr.Value.ToLower();
                            }
                            else if (attr.Name == "color" && !string.IsNullOrEmpty(attr.Value) && IsWps == true)
                                border.Add(attr.Name, ArgbToRgb(attr.Value));
                            else
                                border.Add(attr.Name, attr.Value);
                        }
                        borders.Add(k, border);
                    }
                    styleObj.Add("borders", borders);
                }
                dic.Add(target, styleObj);


            }

            return dic;
        }

        /// <summary>
        /// Loads the current user when none is given; a repository error is thrown. ShortCuts
        /// splits on '|' and ',' into a list whose first half holds commands and whose second half
        /// holds icons, paired by index. Example: "a,b|i1,i2" gives (a, i1) and (b, i2). With an
        /// odd count the last element is never used.
        /// </summary>
        protected object GetUserShortCuts(ESUser user = null)
        {
            if(user == null)
            {
                var repo = new ESUserRepo();
                repo.Connect(st);
                user = repo.GetOne(UserId, null, false, true);
                if(repo.ErrNumber != 0)
                {
                    EchoError(repo);
                }
            }
            var ret = new List<object>();
            var userStr = user.ShortCuts;
            var userArr = userStr.Split(new char[] { '|', ',' }, StringSplitOptions.RemoveEmptyEntries);
            for (int i = 0; i < userArr.Length / 2; i++)
            {
                ret.Add(new { command = userArr[i], icon = userArr[i + userArr.Length / 2] });
            }
            return ret;
        }
        /// <summary>
        /// Builds the user-info payload for the client. The app matching the current database is
        /// looked up in the cached list, then in the global list, and when neither has it the
        /// result is ret -2. Agent clients are filled only when not working as an agent, and the
        /// agent's own identity only when working as one. Shortcuts are filled only when quick
        /// fill-in is shown, the menu only when getMenu is set, and other apps only for linked
        /// users.
        /// </summary>
        protected ApiResult BaseGetUserInfo(ESUser user = null, ESHome eshome = null, bool getMenu = false)
        {
            if (user == null)
            {
                var repo = new ESUserRepo();
                repo.Connect(st);
                user = repo.GetOne(st.loginInfo.userId, null, false, true);
            }
            var apps = CacheHelper.GetApps(st);
            //连接全局用户，当前库应用为空，取全局库应用
            var app = apps.Where(t => t.Db.ToLower() == st.db.ToLower()).FirstOrDefault();
            if (app == null)
            {
                apps = CacheHelper.GetApps(st, true);
                app = apps.Where(t => t.Db.ToLower() == st.db.ToLower()).FirstOrDefault();
            }
            if (app == null)
                return Api(-2, "");
            var webSetting = CacheHelper.GetWebSetting(st);
            object agentClients = null;
            if (!st.loginInfo.workAsAgent)
            {
                var clients = GetAgentClients();
                agentClients = clients.Select(t => new { value = t.Value, name = t.Name });
            }
            object agent = null;
            if (st.loginInfo.workAsAgent)
            {
                agent = new { value = st.loginInfo.agentId, name = st.loginInfo.agentName };
            }
            // Picks the displayed fields from thisConn.m_oUserOption, so thisConn must already
            // hold its options when this runs.
            var option = new
            {
                thisConn.m_oUserOption.PageSize,
                thisConn.m_oUserOption.MultiPage,
                thisConn.m_oUserOption.DftBanner,
                thisConn.m_oUserOption.DftRtId,
                thisConn.m_oUserOption.ShowDoing,
                thisConn.m_oUserOption.ShowDoneWi,
                thisConn.m_oUserOption.ShowTodo,
                thisConn.m_oUserOption.ShowQuickFillInWeb,
                thisConn.m_oUserOption.ShowOffLineFillIn, 
                thisConn.m_oUserOption.MoveDirect, 
                thisConn.m_oUserOption.ShowRecentUse
       
            };

            object shortCuts = null;
            if (option.ShowQuickFillInWeb == true)
            {
                shortCuts = GetUserShortCuts(user);
            }
            List<MenuItem> menu = null;
            if (getMenu)
            {
                menu = GetMenu(eshome);
            }
            object interApp = null;
            // Other apps are the cached apps whose database appears in the global user's database
            // list, excluding the app currently logged into; apps without an icon get the default
            // icon path.
            if (user.LinkId > 0)
            {
                var list = DBHelper.GetGlobalUserDb(st, st.loginInfo.userLogin);
                if (list.Count > 0)
                {
                    interApp = CacheHelper.GetApps(st).Where(t => list.Contains(t.Db) && t.AppId != st.loginInfo.appId)
                    .Select(t => new { dbname = t.Db, appname = t.AppName, shownName = t.Alias, icon = (String.IsNullOrEmpty(t.Icon) ? "Images/AppIcon/0.png" : Util.DynamicImgPath(t.Icon)) });
                }
            }
            string dirLogoPath = null;
            // The logo is copied into the session's work directory, overwriting any earlier copy,
            // and returned as a site-relative path. A failed copy is ignored, so the path is still
            // returned. When eshome is null or it has no logo path, dirLogoPath stays null.
            if (eshome != null && !string.IsNullOrEmpty(eshome.UiOption.DirLogoPath))
            {
                dirLogoPath = st.loginInfo.workDir + Path.DirectorySeparatorChar + Path.GetFileName(eshome.UiOption.DirLogoPath);
                try
                {
                    System.IO.File.Copy(eshome.UiOption.DirLogoPath, dirLogoPath, true);
                }
                catch { }
                dirLogoPath = Util.MakeRelative(dirLogoPath);
            }

            return Api(new
            {
                menu = menu,
                userName = st.loginInfo.userName,
                userId = st.loginInfo.userId,
                isProcessAdmin = st.loginInfo.isProcessAdmin,
                isAdmin = st.loginInfo.isAdmin,
                isAuthAdmin = st.loginInfo.isAuthAdmin,
                isDesigner = st.loginInfo.isDesigner,
                isDeptAdmin = st.loginInfo.isDeptAdmin,
                isNoticeAdmin = st.loginInfo.isNoticeAdmin,
                isLogAdmin = st.loginInfo.isLogAdmin,
                isNfsAdmin = st.loginInfo.isNfsAdmin,
                isDeptNfsAdmin = st.loginInfo.isDeptNfsAdmin,
                appName = app.AppName,
                icon = Util.DynamicImgPath(app.Icon),
                dirLogoPath = dirLogoPath,
                db = st.db,
                interApp = interApp,
                webSetting = webSetting.Layout,
                homeSetting = webSetting.Home,
                workAsAgent = st.loginInfo.workAsAgent,
                agentClients = agentClients,
                agent = agent,
                option = option,
                feature = thisConn.feature,
                shortCuts = shortCuts,
                workSectionPromptStyle = IsWps? GetWorkSectionPromptStyle(): new { },
                favicon = Util.GetFavIco(webSetting.Layout, Util.MapPath("~/chart/static/favicon_" + st.db.ToLower() + ".ico")),
                useWebService = CanUseWebApi()
            });
        }
        #endregion
        #region 服务操作
        /// <summary>
        /// Starts the heartbeat only when the WebSocketType setting is "2" and LoginStatusVerify is
        /// "1". The "checkTime" stamp written here is the reference point from which the thread
        /// measures elapsed time.
        /// </summary>
        private void StartCheckConnThread()
        {
            if (Util.GetSetting("WebSocketType", "0") != "2")
                return;
            if (Util.GetSetting("LoginStatusVerify", "0") != "1")
                return;
            //起一个线程定时检测sync是否还存在
            Cache.Set("checkTime", DateTime.Now);
            m_oThread = new Thread(_CheckConn);
            m_oThread.IsBackground = true;
            m_oThread.Start();
        }
        /// <summary>
        /// Waits 10 seconds, then checks every 2 seconds. It stops when the connection is gone or
        /// "checkTime" reads as DateTime.MinValue. Once the elapsed span's Seconds value is 20 or
        /// more, it logs out with the reason "Close Browser 1", closes the IM session for the
        /// session id, clears Cache and stops. Exceptions inside the loop are swallowed, and the
        /// finally block calls Abort on m_oThread.
        /// </summary>
        private void _CheckConn()
        {
            try
            {
                //sessionsync线程刚sync，所以要等一会
                Thread.Sleep(10000);
                do
                {
                    Thread.Sleep(2000); //每2秒检测一次
                    if (thisConn == null)
                        break;
                    DateTime t = Cache.Get<DateTime>("checkTime");
                    if (t == DateTime.MinValue)
                        break;
                    DateTime time_now = DateTime.Now;
                    TimeSpan t_s = time_now - t;

                    if (t_s.Seconds >= 20) //关闭网站20秒无动静
                    {
                        WebCore.Logout(st, thisConn.localDba, null, "Close Browser 1"); //如果cache存在，但浏览器窗口关闭了
                        SessionState.CloseIm(st.loginInfo.sesId);
                        if (Cache != null)
                        {
                            Cache.Clear();
                        }
                        break;
                    }
                } while (thisConn != null);
            }
            catch
            {
            }
            finally
            {
                if (m_oThread != null)
                {
                    m_oThread.Abort();
                }

            }
        }
        #endregion
        #region 私有方法
        /// <summary>
        /// Creates a 32-character uppercase hex token from 16 random bytes and caches the (db,
        /// userLogin) pair under it with a lifetime of 5. _ESWebLogin returns it with the -3
        /// (password expired) and -5 (must change password) answers.
        /// </summary>
        private string MkResetToken(string db, string userLogin)
        {
            var bytes = new byte[16];
            using (var rng = new System.Security.Cryptography.RNGCryptoServiceProvider())
            {
                rng.GetBytes(bytes);
            }
            string token = BitConverter.ToString(bytes).Replace("-", "");
            WebCache.Set(token, new Tuple<string, string>(db, userLogin), 5);
            return token;
        }

        /// <summary>
        /// Converts the dynamic menu tree of a standard into MenuItems, one per key of the
        /// repository's result. Every node of the tree, at any depth, gets the banner id as Id and
        /// type "dynamic". The lambda is declared null first so it can call itself for sub-menus,
        /// and a null node becomes a null entry.
        /// </summary>
        private Dictionary<string, MenuItem> GetDynamicMenus(int bannerId, int stdId, bool flat)
        {
            var repo = new cESBannerRepo();
            repo.Connect(st);
            var dm = repo.GetDynamicMenu(stdId, flat);
            Func<DynamicMenu, MenuItem> toMenuItem = null;
            toMenuItem = node =>
            {
                if (node == null) return null;
                var mi = new MenuItem { Id = bannerId.ToString(), Type = "dynamic", Name = node.Name };
                if (node.SubMenus != null && node.SubMenus.Count > 0)
                {
                    mi.Children = new List<MenuItem>();
                    foreach (var son in node.SubMenus)
                    {
                        mi.Children.Add(toMenuItem(son));
                    }
                }
                return mi;
            };
            var ret = new Dictionary<string, MenuItem>();
            foreach (var k in dm.Keys)
            {
                ret.Add(k, toMenuItem(dm[k]));
            }
            return ret;
        }
        private List<MenuItem> GetMenu(ESHome eshome)
        {
            var ret = new List<MenuItem>();
            var bannerRepo = new cESBannerRepo();
            bannerRepo.Connect(st);
            var banners = bannerRepo.GetAll(2, UserId);
            if (bannerRepo.ErrNumber != 0)
            {
                EchoError(bannerRepo);
            }
            if (banners.ContainsKey("B_1"))
            {
                ret.Add(new MenuItem { Name = banners.Item("B_1").BannerName, Type = "home", Id = "1" });
            }
            if (thisConn.m_oUserOption.ShowTodo || thisConn.m_oUserOption.ShowDoing || thisConn.m_oUserOption.ShowDoneWi != CESEnum_ShowDoneWi.timescope)
            {
                ret.Add(new MenuItem { Type = "todo" });
            }
            if (thisConn.m_oUserOption.ShowOffLineFillIn)
            {
                ret.Add(new MenuItem { Type = "offline" });
            }
            var repo = new ESUserRepo();
            repo.Connect(st);
            var hidden = "";
            if (!repo.GetHiddenBanners(UserId, ref hidden))
            {
                EchoError(repo);
            }
            if (eshome == null)
            {
                var eshomerepo = new ESHomeRepo();
                eshomerepo.Connect(st);
                eshome = eshomerepo.GetOne(true, false);
            }
            foreach (var item in banners)
            {
                // Only built-in banners with ids 2, 4, 5, 6 and 7, plus non-built-in banners, can
                // become menu items; every other built-in banner is skipped.
                if (item.BuiltInId == 4 || item.BuiltInId == 5 || item.BuiltInId == 6 || item.BuiltInId == 7 || item.BuiltInId == 2 || !item.BuiltIn)
                {
                    // Ids 5 and 6 require license feature level 5 or above.
                    if (item.BuiltInId == 5 || item.BuiltInId == 6)
                    {
                        if (thisConn.feature < 5)
                        {
                            continue;
                        }
                    }
                    if (item.BuiltInId == 5)
                    {
                        // Id 5 is also dropped when working as an agent, when either NFS switch in
                        // ESHome is off, or when the user has no folder (empty path).
                        if (st.loginInfo.workAsAgent || !eshome.NFSEnable || !eshome.NFSMenuEnable)
                        {
                            continue;
                        }
                        var nfsFolderRepo = new NFSFolderRepo();
                        nfsFolderRepo.Connect(st);
                        var folderPath = nfsFolderRepo.GetUserFolder(st.loginInfo.userId);
                        if (nfsFolderRepo.ErrNumber != 0)
                        {
                            EchoError(nfsFolderRepo);
                        }
                        if (folderPath == "")
                        {
                            continue;
                        }
                    }
                    // Id 2 appears only for a user holding at least one of the six admin flags
                    // listed and not working through a replacer.
                    if ((item.BuiltInId == 2) 
                        && (
                        (! (st.loginInfo.isAdmin || st.loginInfo.isDeptAdmin || st.loginInfo.isAuthAdmin || st.loginInfo.isLogAdmin || st.loginInfo.isNfsAdmin || st.loginInfo.isDeptNfsAdmin))
                        || thisConn.workByReplacer))
                    {
                        continue;
                    }
                    // A banner whose id is in the user's comma-separated hidden list is skipped.
                    if (Util.ItemExists(hidden, item.BannerId.ToString(), ","))
                    {
                        continue;
                    }
                    MenuItem mi = null;
                    if (item.BuiltInId == 5)
                    {
                        mi = new MenuItem { Name = item.BannerName, Type = "nfs", Id = item.BannerId.ToString() };
                    }
                    else if (item.BuiltInId == 6)
                    {
                        mi = new MenuItem { Name = item.BannerName, Type = "dm", Id = item.BannerId.ToString() };
                    }
                    else if (item.BuiltInId == 4)
                    {
                        mi = new MenuItem { Name = item.BannerName, Type = "form", Id = item.BannerId.ToString() };
                    }
                    else if (item.BuiltInId == 2)
                    {
                        mi = new MenuItem { Name = item.BannerName, Type = "sys", Id = item.BannerId.ToString() };
                    }
                    else if (item.BuiltInId == 7)
                    {
                        // The BI item needs UseBI and a JSON list in BIUrl. The entry whose
                        // LoginServer occurs in the request URL, compared case-insensitively, is
                        // chosen, falling back to the first entry. Its base URL loses any trailing
                        // '/' before the embed path and the user's auth token are appended.
                        if (!eshome.UseBI || string.IsNullOrWhiteSpace(eshome.BIUrl))
                        {
                            continue;
                        }
                        var list = ConvertHelper.ToJsonObj<List<BIUrlModel>>(eshome.BIUrl);
                        var host = Request.Url.ToString();
                        var info = list.FirstOrDefault(o => host.ToLower().Contains(o.LoginServer.ToLower()));
                        string url;
                        if (info != null)
                        {
                            url = info.BIUrl;
                        }
                        else
                        {
                            url = list[0].BIUrl;
                        }
                        mi = new MenuItem { Name = item.BannerName, Type = "bi", Id = item.BannerId.ToString(), Data = url.TrimEnd('/') + "/home/embed?QZToken=" + st.loginInfo.authToken };
                    }
                    else
                    {
                        mi = new MenuItem { Type = "custom", Name = item.BannerName, Id = item.BannerId.ToString(), Icon = string.IsNullOrEmpty(item.BaseObj.LogoPath) ? "" : Util.DynamicImgPath(item.BaseObj.LogoPath) };
                        // A dynamic banner with the Compant layout is flattened: each root of its
                        // tree becomes a top-level item, and the banner itself is not added. Any
                        // other layout puts the children of the root stored under the empty key
                        // beneath the banner.
                        if (item.IsDynamic)
                        {
                            mi.Type = "dynamic";
                            var flat = item.Layout == CESEnum_DynamicLayout.Compant;
                            var ds = GetDynamicMenus(item.BannerId, item.StdId, flat);
                            if (flat)
                            {
                                foreach (var key in ds.Keys)
                                {
                                    ret.Add(ds[key]);
                                }
                                continue;
                            }
                            else
                            {
                                mi.Children = new List<MenuItem>();
                                mi.Children.AddRange(ds[""].Children);
                            }
                        }
                    }
                    ret.Add(mi);
                }
            }

            //系统公告
            if (eshome.UseNotice)
            {
                // The notice item needs notices enabled, a designer or notice-admin user, and a
                // user not working as an agent.
                if (st.loginInfo.isDesigner || st.loginInfo.isNoticeAdmin)
                {
                    if (!st.loginInfo.workAsAgent)
                    {
                        var mi = new MenuItem() { Type = "notice" };
                        ret.Add(mi);
                    }
                }
            }
            var sysmenu = ret.Where(m => m.Type == "sys").FirstOrDefault();
            if (sysmenu != null) //系统菜单放最后
            {
                ret.Remove(sysmenu);
                ret.Add(sysmenu);
            }
            //3.14.1 客户端隐藏系统设置菜单
            if (!thisConn.workByReplacer)
            {
                ret.Add(new MenuItem { Type = "setting" });
            }
            //3.14.2 AI助手配置
            var repoSysSet = new ESSysSettingRepo();
            repoSysSet.Connect(st);
            var dmSetting = repoSysSet.GetAiSetting();
            if (dmSetting.UseAi && st.loginInfo.isAIUser)
            {
                ret.Add(new MenuItem { Type = "showAi" });
            }

            return ret;

        }
        #endregion

        #region MCP-DotNet

        /// <summary>调本函数前一定是未登录状态；如果成功返回，则已经登录。</summary>
        protected ApiResult _ESWebLogin(string uid, string pw, string db, int verifyLevel = 0, String code = "",
                                   bool save = false, bool store = false, int clnType = 0, bool chkMustChgPwd=true)
        {
            // Starts the login that, per the summary above, expects no current login. Every
            // failure returns an ApiResult with ret below zero instead of throwing, except the
            // login-time and ESHome failures, which throw after the connection is released.
            m_err.Reset(); // oldly no error

            // For a stored login, pw is the blob a previous call returned as "store". It is
            // decrypted with SM4 and, if that gives an empty string, with 3DES. Its prefix then
            // sets the password mode: "md5:" gives 1, "sm3:" gives 3, and anything else gives 0.
            // Example: a stored "sm3:H" becomes pw "H" with verifyLevel 3.
            if (store) //保存登录信息后自动登录
            {
                var tmp = pw;
                pw = DBHelper.DecryptSM4(tmp, "SM4_KEY_PLACEHOLDER");
                if (pw == "")
                    pw = DBHelper.Decrypt3(tmp, "DES3_KEY_PLACEHOLDER");
                if (pw.StartsWith("md5:"))
                {
                    pw = pw.Substring(4);
                    verifyLevel = 1;
                }
                else if (pw.StartsWith("sm3:"))
                {
                    pw = pw.Substring(4);
                    verifyLevel = 3;
                }
                else
                {
                    verifyLevel = 0;
                }
            }
            // A fresh ConnInfo replaces any previous connection before the connection request is
            // sent.
            thisConn = new ConnInfo();
            var connRepo = new ESUserConnRepo() ;
            //开始填连接条件
            CESTypeConnApplyInfo applyinfo=new CESTypeConnApplyInfo();
            applyinfo.AppNo = CESEnum_AppNo.Service;
            applyinfo.changePwd = false;
            applyinfo.db = db;
            // The session's running count of password errors goes with the request. It is
            // refreshed from the server's count after a failure that gets past the IP, account and
            // database checks, and reset to 0 on success.
            applyinfo.errTimes = Session.GetInt32("errTimes");
            applyinfo.hostname = Request.UserHostName;
            // Util.GetIp receives the hostname by reference and may replace it along with
            // returning the IP.
            applyinfo.ipAddr = Util.GetIp(Request, ref applyinfo.hostname);
            applyinfo.loginAddtional = "";
            applyinfo.loginName = uid;
            applyinfo.loginType = CESEnum_LoginType.logESWeb;
            // Sync clients (clnType 1) log in with the unknown login type; this type is later
            // copied into loginInfo, where the later note calls it key to the web logic.
            if (clnType == 1)      //sync发来标识
            {
                applyinfo.loginType = CESEnum_LoginType.logUnknow;
            }
            applyinfo.mustUpgrade = false;
            applyinfo.newPwd = "";
            applyinfo.noAuthFromCmd = false;         //没用
            applyinfo.openId = "";  
            applyinfo.port = Int32.Parse(Util.GetSetting("Port", "7777"));
            applyinfo.pwd = pw;
            applyinfo.server =Util.GetSetting("Host", "127.0.0.1");
            applyinfo.uidMatchedByFp = 0;
            applyinfo.userVerifyLevel = verifyLevel;
            applyinfo.verCode = code;
            applyinfo.proxy = new CLDBCommon.ProxyInfo();       //不会用到

            CESTypeConnState state = new CESTypeConnState();
            CESTypeConnRet retinfo = new CESTypeConnRet();
            // Maps a failed connection request to a result. An IP rejection gives -1 with the code
            // in retInfo and in m_err. An unusable account gives -4, and a database-level login
            // error gives -40, both before errTimes is updated. An expired password gives -3 with
            // a reset token. All other failures give -1 with the R84015 text and the repository
            // error.
            if (!connRepo.GetInitConn(applyinfo, ref retinfo, ref state)) 
            {
                //无初始状态。我们来探明这次连接失败是因为什么原因。
                var err = retinfo.loginErrResult;
                if (err == CESEnum_LoginErrResult.kLoginIpNotValid || err == CESEnum_LoginErrResult.kLoginIpNotValid)
                {
                    //IP被换失败了，禁止登录
                    m_err.SetError((int)err, ((int)err).ToString(), "", CESEnum_ErrType.ProgramErr);
                    return Api(-1, "", new { retInfo = (int)err }, 200);
                }
                if (err == CESEnum_LoginErrResult.kLoginAcctCanNotUse || err == CESEnum_LoginErrResult.kLoginAcctCanNotUse || err == CESEnum_LoginErrResult.kLoginAcctCanNotUse)
                {
                    //user状态错误：还没启用、失效、帐号截止
                    return Api(-4, ((int)err).ToString());
                }
                if (err == CESEnum_LoginErrResult.kLoginError || err == CESEnum_LoginErrResult.kLoginError || err == CESEnum_LoginErrResult.kLoginError)
                {
                    // Db被非法改动、DbAdminErr 不可能、Db不能被连接（停用）
                    return Api(-40, ((int)err).ToString());                    
                }

                Session.SetInt32("errTimes", retinfo.pwdErrTimes);

                if (retinfo.pwdExpired) //密码过期（crrepasunm已由用户去执行）
                {
                    return Api(-3, mRm.GetString("R84015") + connRepo.ErrDescription,new{token=MkResetToken(applyinfo.db, applyinfo.loginName)}, 200);
                }

                // For a blank user name, a direct connection is set up from the returned state. If
                // it fails its error is returned; if it succeeds the generic -1 answer still
                // follows.
                if (retinfo.loginErrResult == CESEnum_LoginErrResult.kLoginUsernameBlank)
                {
                    var f = new cESDBWrapperRegClass();
                    if (!f.SetupConnect(state.server, state.port, state.getProxyInfo(), state.db, state.token,
                        (int)state.dbmsType, (int)state.dbDriverType, state.isLocal, 1, Thread.CurrentThread.CurrentUICulture.Name.ToLower()))
                    {
                        return Api(-1, f.errDescription);
                    }
                }
                return Api(-1, mRm.GetString("R84015") + connRepo.ErrDescription);
            }

            //取连接成功
            Session.SetInt32("errTimes", 0);
            // The connection is marked as a web one, and the returned state becomes the state that
            // the login details below are read from and written to.
            state.isWeb = true;
            thisConn.loginAppName = db;
            thisConn.m_stateForEsCore3 = state;

            thisConn.clnVersion = state.clientInfo.version;

            thisConn.UserLoginName = st.loginInfo.userLogin;
            thisConn.connCount = 1; // LAN Edition，实际用户最多1人
            thisConn.addLogOnLogout = true; //登出时写日志

            //---------------------取用户状态信息
            var userRepo = new ESUserRepo();
            userRepo.Connect(st);
            // When the user cannot be loaded, the connection is released while the session is
            // kept, and the answer is -1 with the repository's number and text.
            var user = userRepo.GetOne(st.loginInfo.userId, null, true, true, true);
            if (user == null)
            {
                ReleaseConnNoSessionAbandon();
                return Api(-1, userRepo.ErrNumber + ":" + userRepo.ErrDescription);
            }

            //补充登录成功状态
            thisConn.m_stateForEsCore3.loginInfo.appNo = (int)CESEnum_AppNo.Service;
            thisConn.m_stateForEsCore3.loginInfo.isAdmin = user.IsAdministrator;
            thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin = user.IsDeptAdmin;
            thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin = user.IsProcAdmin;
            thisConn.m_stateForEsCore3.loginInfo.isAuthAdmin = user.IsAuthAdmin;
            thisConn.m_stateForEsCore3.loginInfo.isDesigner = user.IsDesigner;

            thisConn.m_stateForEsCore3.loginInfo.isNoticeAdmin = user.IsNoticeAdmin;
            thisConn.m_stateForEsCore3.loginInfo.isLogAdmin = user.IsLogAdmin;
            thisConn.m_stateForEsCore3.loginInfo.isNfsAdmin = user.IsNfsAdmin;
            thisConn.m_stateForEsCore3.loginInfo.isDeptNfsAdmin = user.IsDeptNfsAdmin;
            thisConn.m_stateForEsCore3.loginInfo.isAIUser = user.IsAIUser;

            thisConn.m_stateForEsCore3.loginInfo.chargeDeptId = user.ChargeDeptIds;
            thisConn.m_stateForEsCore3.loginInfo.deptName = user.DeptName;
            thisConn.m_stateForEsCore3.loginInfo.chargeUserName = user.Name;

            //2.10 loginType是web逻辑控制的关键变量
            thisConn.m_stateForEsCore3.loginInfo.loginType = applyinfo.loginType;

            //4.0 LinkId
            thisConn.m_stateForEsCore3.loginInfo.userLinkId = user.LinkId;
            var f2 = new cESDBWrapperRegClass();

            //授权最大连接数和功能点 LAN只有1
            CESTypeConnState st2 = thisConn.m_stateForEsCore3;

            // License data is fetched through the cache for this state and client version. Its
            // feature level is also written into loginInfo, which CanUseWebApi reads.
            var clAaInfo = CacheHelper.GetAaInfo(st2, thisConn.clnVersion);
            thisConn.feature = clAaInfo.feature;
            thisConn.un = clAaInfo.un;
            thisConn.licType = clAaInfo.licType;
            thisConn.m_stateForEsCore3.loginInfo.feature = thisConn.feature;

            //2017-2-22 是否有不支持web的功能
            if (thisConn.feature <= 0)
            {
                ReleaseConnNoSessionAbandon();
                return Api(-1, mRm.GetString("R84015") + Util.GetString(mRm, "R84654", "此版本不支持 web"));
            }
            
            if (thisConn.feature<5 )
            {
                ReleaseConnNoSessionAbandon();
                return Api(-1, Util.GetString(mRm, "R84655", "此套餐不支持 64 位。"));
            }
            //ClintType传进来0是会上直连，1是sync终端，2是国产客户端
            if (clnType == 1 || clnType == 2)
            {
                if (thisConn.feature < 8)
                {
                    ReleaseConnNoSessionAbandon();
                    return Api(-1, Util.GetString(mRm, "R84656", "此套餐不支持国产客户端。"));
                }

            }
            //2017-4-17 取得sqlserver版本信息
            if (st.dbmsType == DBMSTypes.MSSQL)
            {
                // For SQL Server, the database server's major version is stored on the state.
                thisConn.m_stateForEsCore3.dbMajorVersion = DBHelper.GetSqlServerVer(st);
            }

            //3.9 限定密码 (Sync会传进来，统一调度时会传进false)
            if(chkMustChgPwd)
            {
                bool must = false;
                if (!userRepo.CheckMustChgPwd(st.loginInfo.userId, ref must))
                {
                    ReleaseConnNoSessionAbandon();
                    return Api(-1, userRepo.ErrNumber + ":" + userRepo.ErrDescription);
                }

                if (must)   //首次登录限定
                {
                    //Sync限定加了一个service自己没有做，这里补上 （service_common.js  loginResponed）
                    WebCore.Logout(st, thisConn.localDba, null, "");
                    return Api(-5, Util.GetString(mRm, "R52461", "你是首次登录，请修改密码"), new{token=MkResetToken(st.db, st.loginInfo.userLogin)}, 200);
                }
            }

            //记录登录时间
            if (!userRepo.SetLoginTime(user.Id))
            {
                ReleaseConnNoSessionAbandon();
                EchoError(userRepo);
            }

            //2016-4-1 登录日志
            var homerepo = new ESHomeRepo();
            homerepo.Connect(st);
            ESHome eshome = homerepo.GetOne(true, false);
            if (eshome == null)
            {
                ReleaseConnNoSessionAbandon();
                EchoError(homerepo);
            }

            thisConn.AcctDay = eshome.AcctDay;
            thisConn.HasWorkFlow = true;
            // The session's work directory is chart/<session id> under the site. BaseGetUserInfo
            // copies the logo there and the watermark image is written there.
            var chart = Util.MapPath("~/chart");
            //2.9 workdir都存在这
            thisConn.m_stateForEsCore3.loginInfo.workDir = chart + Path.DirectorySeparatorChar + st.loginInfo.sesId;
            if (!Directory.Exists(thisConn.m_stateForEsCore3.loginInfo.workDir))
            {
                Directory.CreateDirectory(thisConn.m_stateForEsCore3.loginInfo.workDir);
            }

            // The local database key is the session id and database name joined by a space. It is
            // set on both thisConn and the state before the local database is created, and
            // GetTmpTables connects with it.
            thisConn.localDBKey = thisConn.SesId + " " + thisConn.m_stateForEsCore3.db; //这是Web登录时提供给环境库使用的临时名
            thisConn.m_stateForEsCore3.webLocalDBKey = thisConn.localDBKey;
            thisConn.localDba = localDB.NewDB(thisConn.m_stateForEsCore3);

            // Client type 3 is logged as an "Mcp" login and every other type as a "Web" login.
            string loginInfo = clnType == 3 ? "Mcp" : "Web";
            Util.AddLog(st,Util.GetString(mRm, "R84261", loginInfo + " 客户端") + "-" + Util.GetString(mRm, "R84262", "登录"), Util.GetString(mRm, "R84262", "登录") + ", " + thisConn.SesId);

            // Client type 3 stops here after saving the connection. It gets no user options, menu,
            // watermark, login message or heartbeat.
            if (clnType == 3)   //调度线程，这里就返回了
            {
                SaveConn2Session();
                return Api(0, "");
            }

            //读取用户选项
            if (st.loginInfo.userId != 0)
            {
                thisConn.m_oUserOption = userRepo.GetOption(st.loginInfo.userId);
                thisConn.DftRtId = thisConn.m_oUserOption.DftRtId;
            }
            
            // The menu is built here, reusing the ESHome already loaded above.
            ApiResult ret = BaseGetUserInfo(user, eshome, true);

            // The connection is saved to the session before the extra fields are mixed into the
            // payload below.
            SaveConn2Session();
            
            //合并账套
            if(eshome.ConsolidatedAccount)
            {
                // With consolidated accounts, every cached app is listed so the client can switch
                // between them; apps without an icon get the default icon.
                var appInfos = CacheHelper.GetApps(st).Select(t => new { dbname = t.Db, appname = t.AppName, shownName = t.Alias,
                 icon = (String.IsNullOrEmpty(t.Icon)?"Images/AppIcon/0.png":Util.DynamicImgPath(t.Icon)) });
                ret.data = Util.Mixin(ret.data, new { appInfos = appInfos });
            }
            
            // When asked to remember the login on a non-stored login, the password is
            // SM4-encrypted with a prefix for its mode, so a later stored login restores
            // verifyLevel from it. A stored login never re-issues the blob.
            if (save && !store)
            {
                var sm4 = "";
                if (verifyLevel == 1) sm4 = "md5:"; else if ((verifyLevel == 3)) sm4 = "sm3:";
                pw = DBHelper.EncryptSM4(sm4 + pw, "SM4_KEY_PLACEHOLDER");
                ret.data = Util.Mixin(ret.data, new { store = pw });
            }
            // Every web answer carries the LoginStatusVerify setting and uksesid, built as the
            // session id and database name joined by '_'.
            ret.data = Util.Mixin(ret.data, new { verify = Util.GetSetting("LoginStatusVerify", "0") ,uksesid = st.loginInfo.sesId+"_"+ st.db});
            if (clnType == 1)
            {
                // Sync clients also get the ASP.NET session id and the core session id.
                ret.data = Util.Mixin(ret.data, new { _eid = Session.Id(), sesId = st.loginInfo.sesId });//Core20 取HttpContext.TraceIdentifier不知道为什么时常为空，所以用session
            }

            //2019-3-19 WEB水印
            if (eshome.WaterMarkingUseforWeb)
            {
                var srepo = new ESSheetPropRepo();
                srepo.Connect(st);
                var wm = srepo.GetWaterMarking("", 0);
                if (wm != null)
                {
                    // An image watermark is drawn to a randomly named file in the work directory
                    // and returned as a relative path; CreatePic may change the name through the
                    // ref argument.
                    if (wm.WaterMarking.Type == 1) //图片
                    {
                        var filename = st.loginInfo.workDir + Path.DirectorySeparatorChar + RandomHelper.RandCode(10) + wm.WaterMarking.ImageFormat;
                        wm.WaterMarking.CreatePic(ref filename);
                        wm.WaterMarking.ImagePath = Util.MakeRelative(filename);
                    }
                    else if (Regex.IsMatch(wm.WaterMarking.Word, @"\<\{.*?\}\>"))
                    {
                        var userInfo = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                        var m = new cESM();
                        m.Connect(st, "", "");
                        m.getUserInfo(ref userInfo,st.loginInfo.userId);
                        foreach (var k in userInfo.Keys)
                        {
                            wm.WaterMarking.Word = wm.WaterMarking.Word.Replace("<" +k + ">", userInfo[k].ToString());
                        }
                    }

                    ret.data = Util.Mixin(ret.data, new { watermark = wm.WaterMarking });

                }
            }
            //2019-4-16 弹密码过期提示
            var urepo = new ESUserRepo();
            urepo.Connect(st);
            // The value is added as "resevered" only when the call with argument 7 returns
            // something other than -1.
            var reserverDay = urepo.GetPwExpireDay(st.loginInfo.userId, 7);
            if (reserverDay != -1)
            {
                ret.data = Util.Mixin(ret.data, new { resevered = reserverDay});
            }
            //2020-7-24 : 统一登录
            MakeJWT("");


            // Login is announced through the message service before the heartbeat starts.
            Util.SendESMsg(thisConn.m_stateForEsCore3, CESEnum_IMesop.esopLogin, "", "");

            // 启动心跳侦测线程
            StartCheckConnThread();
            //2020-9-11 绑定安装文件
          var wrapper=  new cESM();
            // The Spire key is bound through a new cESM connection as the last step before the
            // payload is returned.
            wrapper.Connect(st, "", "");
            wrapper.BindSpireKey();
            return ret;
        }

        protected bool LoginMcpBase(string uid, string pw, string db, string verCode, string resource,
            int expiresIn, string clientId, string clientName, int verifyLevel = 0, Dictionary<string, object> ret = null)
        {
            // The 16-character hint is attached to every error stored in m_err and to the success
            // data, so the two can be matched.
            var sHint = NewHint();

            // Null arguments become empty strings and are trimmed; an empty uid or db fails with
            // code 106 before any connection is touched.
            uid = (uid ?? "").Trim();
            db = (db ?? "").Trim();
            clientId = (clientId ?? "").Trim();
            clientName = (clientName ?? "").Trim();
            if (uid.Length == 0 || db.Length == 0)
            {
                m_err.SetErrorWithHint(106, McpResult.Text(106), sHint);
                return false;
            }
            try
            {
                // An existing login is released without abandoning the session, so the new login
                // reuses the same ASP.NET session.
                if (IsLogin)
                {
                    ReleaseConnNoSessionAbandon();
                }
                //3.25 加密方式SM4的支持
                var pwMode = verifyLevel;
                // Only when no mode is given is the password's prefix read: "sm3:" sets 3, "md5:"
                // sets 1, "plain:" sets 0, and no prefix keeps 0. Example: "md5:ABC" logs in with
                // "ABC" in mode 1. A null password throws here and ends as error 999.
                if (verifyLevel == 0)
                {
                    if (pw.StartsWith("sm3:"))
                    {
                        pw = pw.Substring(4);
                        pwMode = 3;
                    }
                    else if (pw.StartsWith("md5:"))
                    {
                        pw = pw.Substring(4);
                        pwMode = 1;
                    }
                    else if (pw.StartsWith("plain:"))
                    {
                        pw = pw.Substring(6);
                        pwMode = 0;
                    }
                }
                // Client type 3 makes _ESWebLogin return right after saving the connection,
                // without building a menu.
                var r = _ESWebLogin(uid, pw, db, pwMode, "", false, false, 3, true);
                // _ESWebLogin resets m_err on entry, so the code read here comes from this
                // attempt. An IP rejection is reported as 106 with the
                // password-encryption-mismatch text.
                if (r.ret == -1)
                {
                    if ((int)m_err.ErrNumber == (int)CESEnum_LoginErrResult.kLoginIpNotValid ||
                        (int)m_err.ErrNumber == (int)CESEnum_LoginErrResult.kLoginIpNotValid)
                    {
                        m_err.SetErrorWithHint(106, "（密码加密方式不匹配）", sHint);
                        return false;
                    }
                }
                // Every other non-zero result is reported as 999 with the login's message.
                if (r.ret != 0)
                {
                    m_err.SetErrorWithHint(999, r.msg, sHint);
                    return false;
                }

                #region 组织返回数据
                String dotnetSesId = Session.Id();
                // A lifetime of 0 or less comes from McpTokenExpiresIn, with 7200 when that
                // setting is missing or invalid. The lifetime is then clamped to 60..86400
                // seconds. Example: 30 becomes 60, and 100000 becomes 86400.
                if (expiresIn <= 0)
                    expiresIn = ToInt(Util.GetSetting("McpTokenExpiresIn", "7200"), 7200);
                if (expiresIn < 60) expiresIn = 60;          //至少1分
                if (expiresIn > 86400) expiresIn = 86400;    //最多1天

                // The issuer falls back to the host URL and the audience to the McpResource
                // setting when not supplied.
                String iss = Util.GetSetting("McpIssuer", "");
                if (string.IsNullOrEmpty(iss))
                    iss = GetHostUrl();

                String aud;
                if (string.IsNullOrEmpty(resource))
                    aud = Util.GetSetting("McpResource", "");
                else
                    aud = resource;

                // Issued-at and expiry are Unix times in seconds, with exp set expiresIn seconds
                // after iat.
                long iat = McpTime.ToUnixTime(DateTime.Now);
                long exp = iat + expiresIn;

                CESTypeConnState_LoginInfo li = thisConn.m_stateForEsCore3.loginInfo;
                List<String> roles = GetRoles(li);
                List<String> scopes = GetScopes(li);
                // The default ASP.NET session cookie name is returned, since the token carries the
                // session id that this cookie holds.
                String cookieName = "ASP.NET_SessionId";

                // The token carries the login as sub, the ES user id and database, the scopes
                // joined by spaces, and a random id. It also carries the ASP.NET session id, the
                // role names and the calling client's id and name.
                var jwtUser = new McpJwtUser
                {
                    iss = iss,
                    aud = aud,
                    sub = li.userLogin,
                    es_uid = li.userId,
                    es_db = st.db,
                    scope = String.Join(" ", scopes.ToArray()),
                    iat = iat,
                    exp = exp,
                    jti = Guid.NewGuid().ToString("N"),
                    dotnetSesId = dotnetSesId,
                    es_name = li.userName,
                    es_roles = roles.ToArray(),
                    client_id = clientId,
                    client_name = clientName
                };
                var jwt_str = JwtHelper.CreateToken<McpJwtUser>(jwtUser);
                #endregion

                // The result dictionary is optional, and Add throws when any of these keys is
                // already present.
                if (ret != null)
                {
                    ret.Add("sHint", sHint);
                    ret.Add("jwt", jwt_str);
                    ret.Add("exp", exp);
                    ret.Add("dftCookieName", cookieName);
                    ret.Add("roles", roles);
                    ret.Add("scopes", scopes);
                }

                return true;
            }
            catch (Exception e)
            {
                // Any exception releases the new connection, keeps the session, and is reported as
                // 999 with its message.
                ReleaseConnNoSessionAbandon();
                m_err.SetErrorWithHint(999, e.Message, sHint);
                return false;
            }
        }


        /// <summary>
        /// Returns the parsed integer, or defaultVal when s is null, empty or not an integer.
        /// Example: "abc" gives defaultVal.
        /// </summary>
        protected static int ToInt(string s, int defaultVal)
        {
            int r = 0;
            if (!String.IsNullOrEmpty(s))
            {
                if (Int32.TryParse(s, out r))
                    return r;
            }
            return defaultVal;
        }
        /// <summary>
        /// Unlike BaseLogOut, this keeps the session so a new login can follow at once. It does
        /// nothing when there is no connection, ignores logout errors, and always clears and saves
        /// the connection once one exists.
        /// </summary>
        protected void ReleaseConnNoSessionAbandon()
        {
            if (thisConn == null)
                return;
            try
            {
                WebCore.Logout(st, thisConn.localDba, null, "");
            }
            catch
            {
            }
            thisConn = null;
            SaveConn2Session();
            //不放弃Session，因为后面会直接登录
        }

        /// <summary>
        /// Returns the first 16 of the 32 hex digits of a new GUID.
        /// </summary>
        protected static string NewHint()
        {
            var g = Guid.NewGuid();
            return g.ToString("N").Substring(0, 16);
        }

        /// <summary>
        /// Adds one role name for each set flag in a fixed order, from Admin to DeptNfsAdmin; a
        /// user with no flags gets an empty list.
        /// </summary>
        internal static List<string> GetRoles(CESTypeConnState_LoginInfo li)
        {
            var roles = new List<String>();
            if (li.isAdmin)
            {
                //平台管理员角色
                roles.Add("Admin");
            }
            if (li.isAuthAdmin)
            {
                //权限管理员角色
                roles.Add("AuthAdmin");
            }
            if (li.isDeptAdmin)
            {
                //部门管理员角色
                roles.Add("DeptAdmin");
            }
            if (li.isDesigner)
            {
                //表单设计师角色
                roles.Add("Designer");
            }
            if (li.isProcessAdmin)
            {
                //流程管理员角色
                roles.Add("ProcessAdmin");
            }
            if (li.isNoticeAdmin)
            {
                //公告管理员角色
                roles.Add("NoticeAdmin");
            }
            if (li.isLogAdmin)
            {
                //日志管理员角色
                roles.Add("LogAdmin");
            }
            if (li.isNfsAdmin)
            {
                //全局文件柜管理员角色
                roles.Add("NfsAdmin");
            }
            if (li.isDeptNfsAdmin)
            {
                //部门文件柜管理员角色
                roles.Add("DeptNfsAdmin");
            }
            return roles;
        }

        internal static List<string> GetScopes(CESTypeConnState_LoginInfo li)
        {
            // Every user gets these four scopes. Designers and admins also get template write, so
            // an admin ends with five.
            var scopes = new List<string>()
                {
                    //读取表单的权限
                    "es:form:read",
                    //读取工作模板的权限
                    "es:template:read",
                    //读取查询表的权限
                    "es:query:read",
                    //编辑工作的权限
                    "es:form:write",
                };
            if (li.isDesigner || li.isAdmin)
            {
                scopes.Add("es:template:write");
            }
            return scopes;
        }

        #endregion
    }
}
