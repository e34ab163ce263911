/*
 * Serves controller actions for three areas: Word templates, open API settings with their request
 * log, and the web API class tree. Word template saves turn client table models into stored tables
 * and fields, write an uploaded template file from the cache into the user's work directory, and
 * link the tables to the template. Property, ACL, designer and parameter edits all go through one
 * load, fill and save helper. Every repository is connected with the shared state `st` before use,
 * except the request log, which uses `thisConn.m_stateForEsCore3`. Failures are reported through
 * `EchoError`.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using EsWeb.Models;
using Newtonsoft.Json;

namespace EsWeb.Controllers
{
    public partial class ModuleController : BaseApiController

    {
        #region moduleWord
        /// <summary>
        /// Builds the table set for template rtId from the client models. It loads the stored
        /// tables, or an empty set when rtId is empty, and removes stored tables whose Id is not in
        /// tbls. It then updates each matching table or adds a new one. Each table's field list is
        /// rebuilt in client order, so fields the client no longer sends are dropped.
        /// </summary>
        private ESDBTablesWord FillDBTablesWord(string rtId, List<WordTmpTblModel> tbls)
        {
            var re = new ESDBTableWordRepo();
            re.Connect(st);
            var tabs = String.IsNullOrEmpty(rtId) ? new ESDBTablesWord() : re.GetAll(new CESType_FilterTable() {rtId = rtId});
            if (tabs == null)
            {
                EchoError(re);
            }
            // Data domains map each client field Type to a data type name, base type, inner type
            // and length.
            var ds = GetDataDomains();

            // ToArray takes the matches first, so RemoveById does not change the sequence being
            // enumerated.
            foreach (var t in tabs.Where(t => tbls.All(a => a.Id != t.Id)).ToArray())
            {
                tabs.RemoveById(t.Id);
            }
            foreach (var t in tbls)
            {
                var tab = tabs.ItemById(t.Id);
                if (tab == null)
                {
                    tab = new ESDBTableWord();
                    tabs.Add(tab);
                }
                var flds = new ESDBFieldsWord();
                tab.Name = t.Name;
                tab.RealName = t.Name;
                tab.Style = (int) t.Style;
                // Field order numbers start at 0 for each table; fields A, B, C get No 0, 1, 2.
                int no = 0;
                foreach (var f in t.Flds)
                {
                    // A stored field with the same name is reused, so its stored identity is kept;
                    // otherwise a new field is created.
                    var fld = tab.Fields.Item(f.Name);
                    if (fld == null)
                    {
                        fld = new ESDBFieldWord() {Name = f.Name};
                    }
                    // An unknown Type falls back to the first domain in the list.
                    var domain = ds.FirstOrDefault(d => d.Id == f.Type) ?? ds[0];
                    fld.RealName = fld.Name;
                    fld.DataType = domain.Name;
                    fld.BaseType = domain.BaseType;
                    fld.InnerType = domain.InnerType;
                    fld.L = domain.DataLen;
                    fld.No = no++;
                    fld.StdId = f.StdId;
                    fld.ListFill = f.ListFill;
                    flds.Add(fld);
                }
                tab.Fields = flds;
            }
            return tabs;
        }

        /// <summary>
        /// Tables are built before the accessor is created. The template record and file are saved
        /// only when filekey is given, which may yield the rtId used for the tables. The tables are
        /// then saved on the same accessor and committed together with the template.
        /// </summary>
        public ApiResult SaveWordTmp(string rtId, string no, string name, int parent, string filekey, bool mm, int r, int c,
           List<WordTmpTblModel> tbls, int fileFormat)
        {
            //tables
            var tabs = FillDBTablesWord(rtId, tbls);

            // One accessor is shared by the template save and the table saves, so CommitTrans at
            // the end covers both.
            var dba = DBHelper.CreateDba(st);

            if (!string.IsNullOrEmpty(filekey))
            {
                rtId = SaveWordTmp(rtId, name, no, parent, filekey, mm, r, c, fileFormat, dba);
            }
            SaveTables(rtId, tabs, dba, null);
            dba.CommitTrans();
            return Api(new {rtId});
        }

        /// <summary>
        /// Loads the template by rtId, or creates one when rtId is empty, and copies the form
        /// values onto it. It writes the cached upload bytes to a file under the work directory,
        /// then saves the record with that file path on the caller's accessor. It returns the RtId
        /// as it stands after Save.
        /// </summary>
        private string SaveWordTmp(string rtId, string name, string no, int parent, string filekey, bool mm, int r, int c, int fileFormat,
           CLDBCommon.IDBAccessor dba)
        {
            var re = new ESTmpWordRepo();
            re.Connect(st);
            var one = String.IsNullOrEmpty(rtId)
               ? new ESTmpWord()
               : re.GetOne(rtId, CESEnum_KeyName.esById);
            if (one == null)
            {
                EchoError(re);
            }
            one.RtNo = no;
            one.RtName = name;
            if (parent != 0)
            {
                // The class fields are copied only when parent matches a known template class; an
                // unknown parent leaves them unchanged.
                var cls = GetTmpClasses().FirstOrDefault(c1 => c1.ClassId == parent);
                if (cls != null)
                {
                    one.ClassId = cls.ClassId;
                    one.ClassFullName = cls.FullName;
                    one.ClassName = cls.ClassName;
                    one.ClassPath = cls.Path;
                }
            }
            // Version, object type and op type are reset to fixed values on every save.
            one.Ver = 1;
            one.ObjType = CESEnum_objType.objUnknown;
            one.OpType = CESEnum_opType.opDisplay;
            one.MailMerge = mm;
            one.CreUid = st.loginInfo.userId;
            one.MergeRow = r;
            one.MergeCol = c;
            one.FileFormat = (CESEnum_fileFormatWord) fileFormat;

            var path = "";
            if (!string.IsNullOrEmpty(filekey))
            {
                // The uploaded bytes are read from the cache under filekey with "tmp" appended.
                var buffer = Cache.Get<byte[]>(filekey + "tmp");
                // The path is the work directory, a separator, filekey and the extension from
                // FileExt(true); filekey "abc" under work dir W gives W + separator + "abc" +
                // extension.
                path = st.loginInfo.workDir + Path.DirectorySeparatorChar + filekey + one.FileExt(true);
                // A filekey that resolves outside the work directory, such as one starting with
                // "..", is rejected with ArgumentException before anything is written.
                if (!IsUnderDirectory(path, st.loginInfo.workDir))
                {
                    throw new ArgumentException("filekey");
                }
                // The parent directory is created when filekey contains subfolders.
                if (!Directory.Exists(Path.GetDirectoryName(path)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(path));
                }
                // FileMode.Create overwrites an existing file with the same name.
                using (var fs = new FileStream(path, FileMode.Create))
                {
                    fs.Write(buffer, 0, buffer.Length);
                    fs.Close();
                }
            }

            if (!re.Save(ref one, path, dba))
            {
                EchoError(re);
            }
            return one.RtId;
        }

        /// <summary>
        /// Tests whether path resolves inside baseDir. Both are made absolute with GetFullPath, and
        /// the comparison ignores case. The root always ends in a separator, so base "C:\work" does
        /// not accept "C:\work2\a", because "C:\work2\a" does not start with "C:\work\".
        /// </summary>
        private static bool IsUnderDirectory(string path, string baseDir)
        {
            var root = Path.GetFullPath(baseDir + Path.DirectorySeparatorChar);
            // GetFullPath may or may not keep the trailing separator, so exactly one is ensured
            // here.
            if (!root.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                root += Path.DirectorySeparatorChar;
            }
            return Path.GetFullPath(path).StartsWith(root, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// 保存表模型表集
        /// </summary>
        /// <returns>处理结果</returns>
        public ApiResult SaveWordTmpTables(string rtId, List<WordTmpTblModel> tbls)
        {
            //tables
            var tabs = FillDBTablesWord(rtId, tbls);
            // Passing tbls lets each field's Hidden flag follow the client. A null accessor is
            // passed because no shared accessor is created in this action.
            SaveTables(rtId, tabs, null, tbls);
            return Api();
        }

        /// <summary>
        /// 保存表模型表集
        /// </summary>
        /// <param name="rtId">模型Id</param>
        /// <param name="tabs">表</param>
        /// <param name="tbls">表模型，如果为空，则添加认认为，所有都显示</param>
        private void SaveTables(string rtId, ESDBTablesWord tabs, CLDBCommon.IDBAccessor dba, List<WordTmpTblModel> tbls)
        {
            // Saves each table, then syncs the template's table links. Links whose DtId is no
            // longer among the tables are deleted, and missing links are created. Links are
            // numbered in table order, and each link's fields are matched to table fields by
            // BaseFldId.
            var tabRepo = new ESDBTableWordRepo();
            tabRepo.Connect(st);
            foreach (var t in tabs)
            {
                // A foreach iteration variable cannot be passed by ref, so the table is copied to
                // a local first.
                var t2 = t;
                if (!tabRepo.Save(ref t2, true, dba))
                {
                    EchoError(tabRepo);
                }
            }
            var rtfilter = new CESType_FilterRtTable() {RtId = rtId};
            var xtabRepo = new ESRtTableWordRepo();
            xtabRepo.Connect(st);
            var xtabs = xtabRepo.GetAll(rtfilter);
            // Stale links are collected with ToArray before deleting, so the query is not
            // evaluated during deletion.
            var exsts = xtabs.Where(x => tabs.All(t => t.Id != x.DtId)).ToArray();
            foreach (var x in exsts)
            {
                xtabRepo.Delete(rtId, dba, x);
            }
            // The counter is incremented before use, so Num is 1-based: three tables get 1, 2, 3.
            var i = 0;
            foreach (var t in tabs)

            {
                i++;
                var xtab = xtabs.FirstOrDefault(x => x.DtId == t.Id);
                if (xtab == null)
                {
                    // A new link takes the table's style and starts with ExtDownward set.
                    xtab = new ESRtTableWord()
                    {
                        RtId = rtId,
                        DtId = t.Id,
                        Style = (CESEnum_TabStyle) t.Style,
                        ExtDownward = true
                    };
                }
                xtab.Num = i;
                var flds = xtab.Fields;
                // When tbls is null, wtbl is null and Hidden keeps its current value.
                var wtbl = tbls?.FirstOrDefault(tb => tb.Id == t.Id);
                foreach (var oField in t.Fields)
                {
                    var fld = flds.FirstOrDefault(f => f.BaseFldId == oField.Id);
                    if (fld == null)
                    {
                        fld = new ESRtFieldWord() {Name = oField.Name};
                        flds.Add(fld);
                    }
                    fld.RtId = rtId;
                    fld.BaseFldId = oField.Id;
                    // The link field's order number follows the table field's No set in
                    // FillDBTablesWord.
                    fld.RtfNo = oField.No;
                    if (wtbl != null)
                    {
                        // Hidden is taken from the client field with the same Id; if there is no
                        // such field, the current value stays.
                        fld.Hidden = wtbl.Flds.FirstOrDefault(f => f.Id == oField.Id)?.Hidden ?? fld.Hidden;
                    }
                }

                xtab.Fields = flds;
                if (!xtabRepo.Save(ref xtab, true, dba))
                {
                    EchoError(xtabRepo);
                }
            }
        }

        /// <summary>
        /// Loads template rtId, lets fill change it, and saves it. With checkUni, number and name
        /// are checked for uniqueness against other templates. If either is taken, the flags are
        /// returned without saving; a taken number alone returns {ckNo = false, ckName = true}.
        /// </summary>
        private ApiResult _SaveWordTmp(string rtId, Action<ESTmpWord> fill, bool checkUni = false)
        {
            var re = new ESTmpWordRepo();
            re.Connect(st);
            var one = re.GetOne(rtId, CESEnum_KeyName.esById);
            if (one == null)
            {
                EchoError(re);
            }
            fill(one);
            if (checkUni)
            {
                bool ckNo = false;
                bool ckName = false;
                re.isUnique(one.RtNo, one.RtName, ref ckNo, ref ckName, rtId);
                if (!ckNo || !ckName)
                {
                    return Api(new { ckNo, ckName });
                }
            }
            if (!re.Save(ref one))
            {
                EchoError(re);
            }
            return Api();
        }

        /// <summary>
        /// Request validation is turned off for this action, so the posted values may contain
        /// markup-like text.
        /// </summary>
        [System.Web.Mvc.ValidateInput(false)]
        public ApiResult SaveWordTmpProp(string rtId, string no, string name, int parent, bool mm, int r, int c, bool word, bool pdf,
            bool customSubTmp, string named, string renamed, string logoPath)
        {
            return _SaveWordTmp(rtId, tmp =>
            {
                tmp.RtNo = no;
                tmp.RtName = name;
                if (parent != 0)
                {
                    var cls = GetTmpClasses().FirstOrDefault(c1 => c1.ClassId == parent);
                    if (cls != null)
                    {
                        tmp.ClassId = cls.ClassId;
                        tmp.ClassFullName = cls.FullName;
                        tmp.ClassName = cls.ClassName;
                        tmp.ClassPath = cls.Path;
                    }
                }
                tmp.Ver = 1;
                tmp.ObjType = CESEnum_objType.objUnknown;
                tmp.OpType = CESEnum_opType.opDisplay;
                tmp.MailMerge = mm;
                tmp.CreUid = st.loginInfo.userId;
                tmp.MergeRow = r;
                tmp.MergeCol = c;
                // A bit is set for each output not chosen: word false sets 1 and pdf false sets 2.
                // So word true with pdf false gives 2, and both false give 3.
                tmp.FileFormat = (CESEnum_fileFormatWord)(word ? 0 : 1) | (CESEnum_fileFormatWord)(pdf ? 0 : 2);
                tmp.CustomSubTmp = customSubTmp;
                // named and renamed are trimmed, so they must not be null.
                tmp.NamingRule.CreateNamingRuleSpec = named.Trim();
                tmp.NamingRule.ReCreateNamingRuleSpec = renamed.Trim();
                tmp.LogoPath = logoPath;
            }, true);
        }

        /// <summary>
        /// Only callers that pass the AuthAdmin check reach this action.
        /// </summary>
        [Auth("AuthAdmin")]
        public ApiResult SaveWordTmpAuth(string rtId, List<WordTmpAuthModel> auths)
        {
            return _SaveWordTmp(rtId, tmp =>
            {
                // The ACL is replaced entirely by the posted list.
                tmp.Acl.Clear();
                foreach (var a in auths)
                {
                    bool byUser = a.AuthBy == (int)CESEnum_AuthBy.AebyUser;
                    // For user entries the Id and Name go to the user columns and the role columns
                    // get 0 and ""; role entries are the reverse. An empty DeptIds gives the
                    // all-departments scope, otherwise the specific-departments scope. Read access
                    // is always granted.
                    tmp.Acl.Add(new cBOAci
                    {
                        AuthBy = a.AuthBy,
                        RoleId = byUser ? 0 : a.Id,
                        RoleName = byUser ? "" : a.Name,
                        UserId = byUser ? a.Id : 0,
                        UserName = byUser ? a.Name : "",
                        DeptScope = string.IsNullOrEmpty(a.DeptIds) ? (int)ESEnumAciDeptScope.AllDept : (int)ESEnumAciDeptScope.SpecDept,
                        DeptIds = a.DeptIds ?? "",
                        DeptNames = a.DeptNames ?? "",
                        R = true,
                        CreateWord = a.CreateWord,
                        D = a.D
                    });
                }
            });
        }

        /// <summary>
        /// 模型模板权限控制
        /// </summary>
        /// <param name="rtId">模板Id</param>
        /// <param name="designers">分配权限的用户Id列表</param>
        /// <returns>处理结果</returns>
        public ApiResult SaveWordTmpDgn(string rtId, List<int> designers)
        {
            return _SaveWordTmp(rtId, tmp =>

            {
                // Designer ids are stored as a comma list, so [3, 7] becomes "3,7".
                tmp.DesignerIds = string.Join(",", designers);
            });
        }

        public ApiResult SaveWordTmpParams(string rtId, List<WordTmpParamModel> ps)
        {
            return _SaveWordTmp(rtId, tmp =>
            {
                // Parameters are replaced entirely. They are numbered from 1 in posted order and
                // keyed by ParamName.
                tmp.Params.Clear();
                int no = 0;
                foreach (var p in ps)
                {
                    var tmpp = new ESWordParam()
                    {
                        ParamId = p.Id,
                        RtId = rtId,
                        ParamType = p.Type,
                        ParamName = p.Name,
                        ParamDesc = p.Desc,
                        ParamNo = ++no,
                        StdId = p.StdId,
                        StdName = p.StdName,
                        MultiLine = p.Multi,
                        ListFill = p.ListFill ?? ""
                    };
                    tmp.Params.Add(tmpp.ParamName, tmpp, 0);
                }
            });
        }

        public ApiResult DeleteWordTmp(string rtId, string rtName, string pwd)
        {
            // The operation password is checked against a predicate on DelTmpNeedPwd. On failure
            // the action returns code -1 with a localized message and deletes nothing.
            if (!CheckOpPwd(pwd, s => s.DelTmpNeedPwd == true))
            {
                return Api(-1, Util.GetString(mRm, "R84325", "密码不正确。"));
            }
            var re = new ESTmpWordRepo();
            re.Connect(st);
            var one = re.GetOne(rtId, CESEnum_KeyName.esById);
            if (one == null)
            {
                EchoError(re);
            }
            if (!re.Delete(one))
            {
                EchoError(re);
            }
            return Api();
        }
        #endregion

        public ApiResult GetAllOpenApi()
        {
            var re = new ESWebApiSettingRepo();
            re.Connect(st);
            var list = re.GetList(false);
            if (list == null)
            {
                EchoError(re);
            }
            var re2 = new cBORepo();
            re2.Connect(st);
            var list2 = re2.GetAll(new CESType_FilterObj() { ObjTypes = String.Join(",", (int)CESEnum_objType.objUnknown, (int)CESEnum_objType.objUnknown), OpType = (int)CESEnum_opType.opDisplay });
            if (list2 == null)
            {
                EchoError(re2);
            }
            // Only the listed setting fields are returned, including the app key and secret.
            var result = list.Select(l => new
            {
                l.Id,
                l.KeyName,
                l.Enable,
                l.AppKey,
                l.AppSecret
            });
            return Api(new { list = result });
        }

        /// <summary>
        /// Ids are deleted one at a time, and an error is reported for the failing id. Deletes that
        /// already succeeded are not undone here.
        /// </summary>
        public ApiResult DeleteOpenApi(List<int> ids)
        {
            var re = new ESWebApiSettingRepo();
            re.Connect(st);
            foreach (var id in ids)
            {
                if (!re.Delete(id))
                {
                    EchoError(re);
                }
            }
            return Api();
        }

        public ApiResult GetOpenApi(int id)
        {
            var re = new ESWebApiSettingRepo();
            re.Connect(st);
            ESWebApiSetting one = null;
            // Id 0 returns a new, unsaved setting with a generated key and secret. Nothing is
            // stored until SaveOpenApi.
            if (id == 0)
            {
                one = new ESWebApiSetting();
                one.AppKey = one.CreateAppKey();
                one.AppSecret = one.CreateAppSecret();
            }
            else
            {
                one = re.GetOne(id);
            }
            if (one == null)
            {
                EchoError(re);
            }
            var model = new
            {
                one.Id,
                one.KeyName,
                one.Enable,
                one.AppKey,
                one.AppSecret
            };
            // Names holds a comma list of API names; empty entries are skipped.
            var apis = one.Names.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            object fmss = null;
            if (!string.IsNullOrEmpty(one.AllowObjIds))
            {
                var re2 = new cBORepo();
                re2.Connect(st);
                var list2 = re2.GetAll(new CESType_FilterObj() { ObjTypes = String.Join(",", (int)CESEnum_objType.objUnknown, (int)CESEnum_objType.objUnknown), OpType = (int)CESEnum_opType.opDisplay });
                if (list2 == null)
                {
                    EchoError(re2);
                }
                // Allowed object ids are compared as strings with ObjId.ToString(). fmss stays
                // null when AllowObjIds is empty.
                var ids = one.AllowObjIds.Split(',');
                fmss = list2.Where(l => ids.Contains(l.ObjId.ToString()))
                    .Select(f => new
                    {
                        Id = f.ObjId,
                        f.Name,
                        f.ClassFullName,
                        f.ObjType
                    });
            }

            return Api(new
            {
                o = model,
                apis,
                fmss
            });
        }

        public ApiResult SaveOpenApi(int id, string name, bool enable, string key, string secret, List<string> apis, List<string> tmps)
        {
            var re = new ESWebApiSettingRepo();
            re.Connect(st);
            // Id 0 creates a new setting; otherwise the stored one is loaded and overwritten.
            var one = id != 0 ? re.GetOne(id) : new ESWebApiSetting();
            if (one == null)
            {
                EchoError(re);
            }
            one.KeyName = name;
            one.Enable = enable;
            one.AppKey = key;
            one.AppSecret = secret;
            if( apis is null )
              apis = new List<string>();
            // GetToken is always in the list and is added first when missing, so ["A"] is stored
            // as "GetToken,A".
            if (!apis.Contains("GetToken"))
              apis.Insert(0, "GetToken");

            if (tmps is null)
              tmps = new List<string>();
            one.Names = string.Join(",", apis);
            // A null tmps list is stored as an empty string.
            one.AllowObjIds = string.Join(",", tmps);
            if (!re.Save(one))
            {
                EchoError(re);
            }
            return Api();
        }

        /// <summary>
        /// Builds a date range from dateType and an optional keyword, then returns one page of
        /// request log entries with the total count. The default case, which includes the
        /// user-defined type, leaves both dates unset.
        /// </summary>
        public ApiResult GetOpenApiRequestLog(int page, int size, string sort, CESEnum_OrdType order = CESEnum_OrdType.eOrderByNone, CesEnum_FilterDateType dateType = CesEnum_FilterDateType.CesUserDefined, string kw = "")
        {
            var filter = new CESType_FilterWebApiRequestLog();
            switch (dateType)
            {
                case CesEnum_FilterDateType.CesToday:
                    filter.startDate = DateTime.Now.Date;
                    filter.endDate = DateTime.Now.Date;
                    break;
                case CesEnum_FilterDateType.CesYesterday:
                    filter.startDate = DateTime.Now.Date.AddDays(-1);
                    filter.endDate = filter.startDate;
                    break;
                case CesEnum_FilterDateType.CesWeek:
                    int dayOfWeek = (int)DateTime.Now.DayOfWeek;
                    // Weeks start on Monday. Sunday (0) counts as 7, which moves back 6 days;
                    // Wednesday (3) moves back 2 days to Monday.
                    filter.startDate = DateTime.Now.Date.AddDays(1 - (dayOfWeek == 0 ? 7 : dayOfWeek));
                    filter.endDate = DateTime.Now.Date;
                    break;
                case CesEnum_FilterDateType.CesMonth:
                    // The month range runs from the first day of the current month to today.
                    filter.startDate = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
                    filter.endDate = DateTime.Now.Date;
                    break;
                default:
                    break;
            }
            if (!String.IsNullOrEmpty(kw))
            {
                filter.likeStr = kw.Trim();
            }
            int total = 0;
            var re = new ESWebApiRequestLogRepo();
            re.Connect(thisConn.m_stateForEsCore3);
            // Errors are detected by ErrNumber, not by a null list.
            var list = re.GetAll(filter, ref total, size, page, sort, order);
            if (re.ErrNumber != 0)
            {
                EchoError(re);
            }
            return Api(Util.MakeDataPage(list.ToDataTable(), page, size, total));
        }

        /// <summary>
        /// Clears the whole request log through the same connection the log query uses.
        /// </summary>
        public ApiResult ClrOpenApiRequestLog()
        {
            var re = new ESWebApiRequestLogRepo();
            re.Connect(thisConn.m_stateForEsCore3);
            if (!re.ClearLog())
            {
                EchoError(re);
            }
            return Api();
        }

        #region webapi
        /// <summary>
        /// Builds the class tree from the dot-separated Path of every class. Path "1.4.9" creates
        /// or reuses nodes 1, then 4, then 9. The last node gets the class name, and its Data is
        /// set to the full path. A middle node keeps no Name until its own class row is processed.
        /// </summary>
        private List<MenuItem> _GetWebApiClass(int id = 0)
        {
            var re = new ESWebApiClassRepo();
            re.Connect(st);
            var list = re.GetAll();
            if (re.ErrNumber != 0)
            {
                EchoError(re);
            }
            var root = new MenuItem();
            foreach (var c in list)
            {
                var par = root;
                var keys = c.Path.Split(new string[] { "." }, StringSplitOptions.RemoveEmptyEntries);
                for (int i = 0; i < keys.Length; i++)
                {
                    var key = keys[i];
                    var it = par.Children.Where(c1 => c1.Id == key).FirstOrDefault();
                    if (it == null)
                    {
                        it = new MenuItem()
                        {
                            Id = key
                        };
                        par.Children.Add(it);
                    }
                    par = it;
                }
                par.Name = c.Name;
                par.Data = c.Path;
            }
            return root.Children;
        }

        public ApiResult GetWebApiClass(int id = 0)
        {
            return Api(_GetWebApiClass(id));
        }

        /// <summary>
        /// Saves a new class when id is 0, otherwise the stored one. The name must be unique under
        /// parent before saving. Returns the refreshed tree.
        /// </summary>
        public ApiResult SaveWebApiClass(string name, int parent, int id = 0)
        {
            var re = new ESWebApiClassRepo();
            re.Connect(st);
            var one = id == 0 ? new ESWebApiClassItem() : re.GetOne(id);
            if (re.ErrNumber != 0)
            {
                EchoError(re);
            }
            one.Name = name;
            one.SuperId = parent;
            if (!re.CheckUnique(one.SuperId, one.Name))
            {
                EchoError(re);
            }
            if (!re.Save(ref one))
            {
                EchoError(re);
            }
            return GetWebApiClass(one.Id);
        }

        /// <summary>
        /// When parent differs from the stored SuperId, the class is moved after a name uniqueness
        /// check under the new parent. The child order string subs is then applied to class id.
        /// </summary>
        public ApiResult SortWebApiClass(int id, string subs, int parent = 0)
        {
            var re = new ESWebApiClassRepo();
            re.Connect(st);
            var one = re.GetOne(id);
            if (one == null)
            {
                EchoError(re);
            }
            // 移动分组
            if (one.SuperId != parent)
            {
                if (!re.CheckUnique(parent, one.Name))
                {
                    EchoError(re);
                }
                one.SuperId = parent;
                if (!re.Save(ref one))
                {
                    EchoError(re);
                }
            }
            if (!re.UpdateSubOrder(id, subs))
            {
                EchoError(re);
            }
            return Api();
        }

        /// <summary>
        /// Users listed in DesignAllApiUserIds pass "0" as DesignerId instead of their own id. With
        /// ids "3,5", user 5 sends "0" and user 4 sends "4".
        /// </summary>
        public ApiResult GetWebApiList(int parent = 0)
        {
            var r = GetDgnGlobalSafe();
            var ids = r.DesignAllApiUserIds;
            bool allCanDesign = ids.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
                .Contains(st.loginInfo.userId.ToString());
            var re = new ESWebApiRepo();
            re.Connect(st);
            ESWebApis list = re.GetAll(new CESType_FilterWebApi() { DesignerId = !allCanDesign ? st.loginInfo.userId.ToString() : "0", ClassId = parent }, false);
            if (re.ErrNumber != 0)
            {
                EchoError(re);
            }
            var list2 = list.Select(m => new
            {
                m.Id,
                m.Name,
                m.ClassFullName,
                m.CreUName,
                CreationDate = m.CreTime,
                FullName = m.Path,
                m.ClassName
            });
            return Api(list2);
        }

        /// <summary>
        /// New APIs (Id 0), APIs the current user created, and APIs marked OtherCanDesign pass
        /// without further checks. Any other API is allowed only for users in the global designer
        /// list, and everyone else gets a -1 error.
        /// </summary>
        private void ChkWebApiDgnAuth(ESWebApi webapi)
        {
            if (webapi.Id == 0 || webapi.CreUid == st.loginInfo.userId || webapi.OtherCanDesign)
              return;
            var r = GetDgnGlobalSafe();
            var ids = r.DesignAllApiUserIds;
            bool allCanDesign = ids.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
                .Contains(st.loginInfo.userId.ToString());
            // 如果不是创建者，并且不允许其他人设计权限 
            if (!allCanDesign)
            {
                EchoError(-1, Util.GetString(mRm, "R84053", "权限不足"));
            }
        }

        /// <summary>
        /// 将现有的webapi另存为新的API，这里只处理数据库存储。
        /// </summary>
        public ApiResult SaveAsWebApi(int id, string name)
        {
            var re = new ESWebApiRepo();
            re.Connect(st);
            // The permission check runs before the name change, and SaveAs then stores the API
            // under the new name.
            var one = re.GetOne(id,true);
            ChkWebApiDgnAuth(one);
            one.Name = name;
            if( !re.SaveAs(ref one) )
            {
                EchoError(re);
            }

            return Api();
        }
        #endregion
    }

}
