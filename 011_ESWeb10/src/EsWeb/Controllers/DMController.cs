/*
 * Serves the JSON endpoints of a document-management module. These cover folder trees filtered by
 * the user's rights, paged document lists, check-out and check-in, renaming, moving and deleting
 * documents, staged uploads, links between documents and form records, repository setup, backup
 * and transfer, baselines, and browsing remote NFS disks. Most document actions follow one path:
 * ESDmFolderRepo.GetUseAuth loads the user's rights for a folder, the result is cached per folder
 * id in a per-request dictionary, GetDocAuth turns it into per-document flags, and only documents
 * whose flag allows the action are processed. Long downloads (SaveAs, DownloadBaseline) run on a
 * worker thread that writes progress into Cache under a token, and the client polls with that
 * token. UploadNew must run before AddFile, because AddFile finds the staged file by rebuilding
 * the same hashed name.
 */
extern alias vb;
using EsWeb.Models;
using EsWeb.Utility;
using ICSharpCode.SharpZipLib.Zip;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;
using System.Web.Mvc;
using System.Xml;
using NfsWrapper = vb::ESDm.NfsWrapper;

namespace EsWeb.Controllers
{
    /// <summary>
    /// Every action runs behind the Auth filter and reads session state from the base controller
    /// (st, thisConn, mRm, Cache). Each action creates its own repository objects from st, so no
    /// repository instance is shared between requests.
    /// </summary>
    [Auth]
    public class DMController : BaseApiController
    {
        /// <summary>
        /// Display names for document types, indexed directly by the integer ESDmDoc.CaxDocType in
        /// GetDocForBind and GetRelDocList. There are four entries, so a type outside 0..3 makes
        /// those lookups throw IndexOutOfRangeException.
        /// </summary>
        private static readonly string[] CstCaxDocType = new[]{
            res.ResourceManager.GetString("R84060"),
            res.ResourceManager.GetString("R84059"),
            res.ResourceManager.GetString("R84058"),
            res.ResourceManager.GetString("R84057")
        };
        /// <summary>
        /// Log operation labels indexed by the numeric OP_TYPE code of a log row. There are eleven
        /// entries for codes 0..10, and GetOpName maps larger codes to entry 0. The last entry
        /// falls back to built-in text when its resource key is absent.
        /// </summary>
        private static readonly string[] OpTypeNames = new[] { 
            res.ResourceManager.GetString("R84065"), //定义
            res.ResourceManager.GetString("R84066"),//修改名称 
            res.ResourceManager.GetString("R84067"),//移动
            res.ResourceManager.GetString("R84068"),//删除
            res.ResourceManager.GetString("R84069"),//备份
            res.ResourceManager.GetString("R84070"),//还原
            res.ResourceManager.GetString("R84071"),//入库
            res.ResourceManager.GetString("R84072"),//出库
            res.ResourceManager.GetString("R84073"),//暂停使用
            res.ResourceManager.GetString("R84074"),//恢复使用
            Util.GetString(res.ResourceManager, "R84749", "云文档打开") 
        };

        /// <summary>
        /// Passed as the local-info flag to most repo.GetOne calls and document list queries. Open,
        /// MoveFile and SaveAs pass true literally instead, and GetDocAuth compares the checked-out
        /// and local kk values these loads fill.
        /// </summary>
        public bool getDocLocalInfo = true;

        [ActionName("GetDataFlds")]
        [HttpGet]
        public ApiResult GetDataFlds(string rtId)
        {
            // The table set for the given form id comes from the base helper GetRtTables and is
            // returned unchanged.
            ESRtTables tabs = GetRtTables(rtId);
            return Api(tabs);
        }

        [ActionName("GetFolders")]
        [HttpGet]
        public ApiResult GetFolders(bool create = false, bool forMb = false, string parentPathId = "")
        {
            // Builds the folder list shown in the tree. create=true keeps only folders the user
            // may create in. forMb selects the mobile response. A non-empty parentPathId asks for
            // one branch when the tree loads lazily.
            var repo = new ESDmFolderRepo(st);
            var errInfo = "";
            var showLoadTree = false;
            // For the web client, lazy loading is on when a branch is requested, and also for the
            // root when the folder count exceeds 10000. The mobile client always receives the full
            // list.
            if (!forMb)
            {
                if (parentPathId == "")
                {
                    showLoadTree = repo.GetFolderCnt() > 10000;
                }
                else
                {
                    showLoadTree = true;
                }

            }

            // A null result means the query failed, and the reported message is
            // repo.ErrDescription.
            var folders = repo.GetAllWithAuth(st.loginInfo.userId, ref errInfo, create, showLoadTree, parentPathId);
            if (folders == null) return Api(-1, repo.ErrDescription);
            var foldersRet = new ESDmFolders();
            int tmpParentId = 0;
            // Path ids use '/' as separator on SQL Server and '.' on other databases, so a folder
            // path id looks like "/1/5/9/" or ".1.5.9.".
            var split = st.dbmsType != CLDBCommon.DBMSTypes.MSSQL ? '.' : '/';
            // The full list and the lazy root view get missing ancestors filled in. A lazily
            // loaded branch is returned exactly as the repository gave it.
            if (!showLoadTree || (showLoadTree && parentPathId == ""))
            {
                //加全量上级
                foreach (var item in folders)
                {
                    // Each folder is keyed both by its id text and by its numeric id, so
                    // ContainsId can detect ancestors that were already added.
                    foldersRet.Add(item.FolderId.ToString(), item, item.FolderId);
                    if (item.FolderLevel != 1)
                    {
                        // The parent id is the last segment of ParentPathId after trimming the
                        // outer separators; for example ".1.5." gives 5.
                        tmpParentId = int.Parse(item.ParentPathId.Trim(split).Split(split).Last());
                        // When the user may see a folder but not its parent, the ancestors are
                        // rebuilt from the folder's own path so the client tree stays connected.
                        if (!foldersRet.ContainsId(tmpParentId))
                        {
                            // Worked example: PathId ".1.5.9." loses its first and last character
                            // to become "1.5.9", which splits to ["1","5","9"], and PathName
                            // "Repo\A\B" splits to ["Repo","A","B"]. The loop runs for i=0 and
                            // i=1, creating folder 1 at level 1 and folder 5 at level 2. Folder 9
                            // is the item itself and is not recreated.
                            var pathIds = item.PathId.Substring(1, item.PathId.Length - 2).Split(split);
                            var pathNames = item.PathName.Split('\\');
                            for (int i = 0; i < pathIds.Length - 1; i++)
                            {
                                var tmpFolderId = int.Parse(pathIds[i]);
                                if (!foldersRet.ContainsId(tmpFolderId))
                                {
                                    // A rebuilt ancestor gets a placeholder right with only the
                                    // first constructor flag set. It survives the filter at the
                                    // end only if that flag is one of the rights the filter
                                    // accepts.
                                    var f = new ESDmFolder
                                    {
                                        UseAuth = new ESDmFolderUseAuth(true, false, false, false, false, false, false),//假定一个权限以方便使用
                                        FolderId = tmpFolderId,
                                        FolderLevel = i + 1,
                                        RepositoryId = item.RepositoryId,
                                        RepositoryName = pathNames[0],
                                        FolderName = pathNames[i],
                                    };
                                    // A level-1 folder is the repository root, so its parent
                                    // fields are left as zero and empty strings.
                                    if (f.FolderLevel == 1)
                                    {
                                        f.ParentFolderId = 0;
                                        f.ParentFolderName = "";
                                        f.ParentPathId = "";
                                        f.ParentPathName = "";
                                    }
                                    else
                                    {
                                        // Continuing the example at i=1: the parent is folder 1,
                                        // named "Repo", with ParentPathId ".1."; the rebuilt
                                        // folder gets PathId ".1.5." and PathName "Repo\A".
                                        f.ParentFolderId = int.Parse(pathIds[i - 1]);
                                        f.ParentFolderName = pathNames[i - 1];
                                        f.ParentPathId = split + string.Join(split.ToString(), pathIds.Take(i)) + split;
                                        f.ParentPathName = string.Join("\\", pathNames.Take(i));
                                    }
                                    
                                    f.PathName = string.Join("\\", pathNames.Take(i + 1));
                                    f.PathId = split + string.Join(split.ToString(), pathIds.Take(i + 1)) + split;
                                    foldersRet.Add(tmpFolderId.ToString(), f, tmpFolderId);
                                }
                            }

                        }
                    }
                }
            }
            else
            {
                // In lazy branch mode no ancestors are added; the repository list is used
                // directly.
                foldersRet = folders;
            }
            // Normal mode keeps a folder that has any of six rights (the m right alone does not
            // count); create mode keeps only folders with c. Sorting by PathName puts a parent
            // before its children, because "Repo" sorts before "Repo\A".
            var selector = from o in !create ? foldersRet.Where(o => (o.UseAuth.r || o.UseAuth.c || o.UseAuth.u || o.UseAuth.d || o.UseAuth.saveAs || o.UseAuth.onlineR))
                           : foldersRet.Where(o => o.UseAuth.c)
                           orderby o.PathName
                           select ToObj(o);
            // The mobile response carries the login type instead of the lazy-loading flag.
            if (forMb) return Api(new { folders = selector, loginType = st.loginInfo.loginType });
            return Api(new { folders = selector, showLoadTree = showLoadTree });
        }
        

        /// <summary>
        /// Turns a folder's rights plus the document's state into the flags for what may be done to
        /// the document. Every document action in this controller consults these flags, so a change
        /// here changes the behaviour of all of them.
        /// </summary>
        public DocAuth GetDocAuth(ESDmDoc doc, bool c = false, bool u = false, bool d = false
            , bool m = false, bool saveAs = false)
        {
            var docAuth = new DocAuth();
            //1.浏览
            docAuth.CanCheckOut = u && doc.State == CesEnum_DocState.Free; //DocAuth.OutOK
            // Check-in requires u, a document that is not free, a check-out by the current user,
            // matching CheckOut_kk and LocalCheckOut_kk, the same computer name, and a non-empty
            // result from Pubfunc.f_setMixed of the recorded and current IP lists. A user who
            // checked out on another machine therefore cannot check in from here.
            docAuth.CanCheckIn = u && doc.State != CesEnum_DocState.Free && doc.CheckoutById == thisConn.m_stateForEsCore3.loginInfo.userId
                && doc.CheckOut_kk == doc.LocalCheckOut_kk
                && doc.CheckOutComputerName == thisConn.m_stateForEsCore3.clientInfo.computerName
                && Pubfunc.f_setMixed(doc.CheckOutComputerIp, thisConn.m_stateForEsCore3.clientInfo.ip, '|') != "";
            // && binds tighter than ||, so cancel is allowed in two cases: u plus the user's own
            // check-out, or m on any document that is not free. The m right lets a folder manager
            // release other users' check-outs.
            docAuth.CanCancelCheckOut = u && doc.State != CesEnum_DocState.Free && doc.CheckoutById == thisConn.m_stateForEsCore3.loginInfo.userId || m && doc.State != CesEnum_DocState.Free; //DocAuth.CancelOutOk
            // Move, delete and rename need a free document; a checked-out document refuses all
            // three even with the right.
            docAuth.CanMove = d && doc.State == CesEnum_DocState.Free; //DocAuth.MoveOk
            docAuth.CanDelete = d && doc.State == CesEnum_DocState.Free; //DocAuth.DeleteOk
            docAuth.CanRename = u && doc.State == CesEnum_DocState.Free; //DocAuth.RenameOk
            docAuth.CanSaveAs = saveAs;
            return docAuth;
        }

        /// <summary>
        /// Shapes one document into the row object the client binds, with its rights packed into
        /// authString.
        /// </summary>
        public object GetDocForBind(ESDmDoc doc, ESDmFolderUseAuth auth)
        {
            var docAuth = GetDocAuth(doc, auth.c, auth.u, auth.d, auth.m, auth.saveAs);
            var docId = doc.DocId;
            var authString = docAuth.ToAuthString();
            var checkoutState = "";
            // checkoutState is empty for a free document or one with no checker id. It is
            // "checkout" when the current user holds it and the kk values match, and "lock" in
            // every other checked-out case.
            if (doc.State != CesEnum_DocState.Free && doc.CheckoutById != 0) //other,or local
            {
                if (doc.CheckoutById == thisConn.m_stateForEsCore3.loginInfo.userId
                    && doc.CheckOut_kk == doc.LocalCheckOut_kk) //local
                    checkoutState = "checkout";
                else
                    checkoutState = "lock";
            }
            var title = doc.DocName;
            var pathName = doc.PathName;
            var filenameUser = doc.FilenameUser;
            // The display type name comes from CstCaxDocType, so CaxDocType must be 0..3.
            var caxDocType = CstCaxDocType[doc.CaxDocType];
            // Three outcomes: check-in allowed gives the R84056 text; not allowed and free gives
            // ""; not allowed and not free gives the R84055 text.
            var markMsg = !docAuth.CanCheckIn ? doc.State == CesEnum_DocState.Free ? "" : mRm.GetString("R84055")
                : mRm.GetString("R84056");
            return new
            {
                docId = docId,
                authString = authString,
                checkoutState = checkoutState,
                title = title,
                pathName = pathName,
                filenameUser = filenameUser,
                caxDocType = caxDocType,
                markMsg = markMsg,
                version = doc.Version,
                operateTime = doc.OperateTime.ToString(),
                operatorName = "",
                checkoutByName = doc.CheckoutByName,
                fullPath = doc.PathName + Path.DirectorySeparatorChar + doc.FilenameUser,
                fileSize = doc.FileSizeSpec,
                createByName = doc.CreatorName,
                createDate = doc.CreateTime.ToString(),
                modifyByName = doc.OperatorName,
                caxDocTypeVal = doc.CaxDocType,
                r = auth.r,
                onlineR = auth.onlineR,
                lastOpUname = doc.OperatorName
            };
        }

        [ActionName("GetDocs")]
        [HttpGet]
        
        public ApiResult GetDocs(int pageId, int pageSize, string filter, string kw, string sort, int order
            , int fid = 0, int query = 0, int subDir = -1)
        {
            // Returns one page of documents, either from the advanced search (raw request value
            // query=1) or from folder fid. Each row is filtered and shaped through the folder's
            // rights.
            var repo = new ESDmDocRepo(st);
            var docs = new ESDmDocs();
            var retdocs = new List<object>();

            var mapFolderUseAuth = new Dictionary<int, ESDmFolderUseAuth>();
            var docFolderUseAuth = new ESDmFolderUseAuth();
            var fRepo = new ESDmFolderRepo(st);
            var repoDefine = new ESDmRepository(st);
            var folder = new ESDmFolder();
            int repVer = 0;
            var onlineRepo = new ESDmOnlineRepo(st);
            // Whether any online repository is enabled. The flag is passed to the folder query and
            // returned as showOnlineBtn.
            var hasOneOnlineRepoEnable = onlineRepo.HasEnableOne();

            var colSetRepo = new ESDmColSettingRepo(thisConn.m_stateForEsCore3);
            var colSettings = colSetRepo.GetAll(st.loginInfo.userId);
            if (colSettings == null)
                return Api(-1, colSetRepo.ErrDescription);
            // The client sends a column display name as sort. It is mapped to that column's key in
            // the user's column settings; an unknown name becomes "" and the repository's default
            // order applies.
            var firSortCol = colSettings.FirstOrDefault(o => o.ColName == sort);
            sort = firSortCol == null ? "" : firSortCol.ColKey;
            // The VERSION column key is sorted through REVISION instead.
            if (sort == "VERSION") sort = "REVISION";
            //查询
            var filterPath = "";
            DmFindCond cond = null;
            // The search branch reads its criteria straight from the request values rep, dir, dn,
            // fn, tf, tt, lu and mark.
            if (ConvertHelper.ToInt32(Request["query"]) == 1)
            {
                cond = new DmFindCond();
                cond.UserId = st.loginInfo.userId;
                cond.DMId = ConvertHelper.ToInt32(Request["rep"]);
                cond.Folder = Request["dir"];
                cond.DocName = Request["dn"];
                cond.FileName = Request["fn"];
                // With no dates the range spans the whole allowed calendar. tf replaces the start
                // as parsed. A tt on any day becomes that day at 23:59:59, so the whole end day is
                // included.
                cond.BeginTime = ConvertHelper.ToDateTime("1900-1-1 00:00:00");
                cond.EndTime = ConvertHelper.ToDateTime("9999-12-31 23:59:59");
                DateTime dtBeginTime;
                if (DateTime.TryParse(Request["tf"], out dtBeginTime))
                    cond.BeginTime = dtBeginTime;
                if (DateTime.TryParse(Request["tt"], out dtBeginTime))
                    cond.EndTime = ConvertHelper.ToDateTime(dtBeginTime.ToString("yyyy-MM-dd") + " 23:59:59");
                cond.CheckInName = Request["lu"];
                cond.CheckInMes = Request["mark"];
                // When a repository is chosen, its root folder's PathId limits which folder rights
                // are loaded later; with no repository, filterPath stays "".
                if (cond.DMId != 0)
                {
                    repVer = repoDefine.GetOne(cond.DMId, false).FolderId;
                    filterPath = fRepo.GetOne(repVer).PathId;
                }
            }
            else
            {
                // Folder mode loads rights below fid's own path.
                filterPath = fRepo.GetOne(fid).PathId;
            }
            if (cond != null)
            {
                // repVer is passed by reference, and whatever the repository leaves in it is
                // returned as totalNumber.
                docs = repo.FindAll(cond, ref repVer, pageSize, pageId, sort, order, getDocLocalInfo);
                if (docs == null)
                {
                    return Api(-1, repo.ErrDescription);
                }
            }
            else
            {
                if (!string.IsNullOrEmpty(kw))
                {
                    kw = kw.Trim();
                    // The keyword becomes a wildcard pattern: "abc" becomes "%abc%", while "abc%"
                    // or "%abc" is left as typed.
                    if (!kw.StartsWith("%") && !kw.EndsWith("%"))
                    {
                        kw = string.Format("%{0}%", kw);
                    }
                }
                // subDir -1 falls back to the user's ShowSubDirFile option; 1 includes subfolders
                // and 0 excludes them.
                docs = repo.GetAllInFolderIncludeSubDir(fid, st.loginInfo.userId, filter, ref repVer
                    , pageSize, pageId, sort, order, getDocLocalInfo, subDir != -1 ? subDir == 1 : thisConn.m_oUserOption.ShowSubDirFile
                    , kw, hasOneOnlineRepoEnable);
                if (docs == null)
                {
                    return Api(-1, repo.ErrDescription);
                }
            }
            //所有遇到过的文件夹信息及权限信息加入
            var folders = new ESDmFolders();
            // Rights for every folder under filterPath are loaded once. A document in a folder
            // outside that set gets all-false rights, so its derived flags are all false.
            if (!fRepo.GetUseAuth(ref folders, filterPath))
                return Api(-1, fRepo.ErrDescription);
            foreach (var item in docs)
            {
                if (folders.ContainsId(item.FolderId))
                    docFolderUseAuth = folders.ItemById(item.FolderId).UseAuth;
                else
                    docFolderUseAuth = new ESDmFolderUseAuth(false, false, false, false, false, false, false);
                var docAuth = GetDocAuth(item, docFolderUseAuth.c, docFolderUseAuth.u, docFolderUseAuth.d, docFolderUseAuth.m, docFolderUseAuth.saveAs);
                // The cancheckin and cancheckout filters are also applied here on the derived
                // flags, so a document whose flag is false is dropped from the page.
                if (filter == "cancheckin" && !docAuth.CanCheckIn)
                    continue;
                if (filter == "cancheckout" && !docAuth.CanCheckOut)
                    continue;
                retdocs.Add(GetDocForBind(item, docFolderUseAuth));
            }

            return Api(new
            {
                docs = retdocs,
                totalNumber = repVer,
                showOnlineBtn = hasOneOnlineRepoEnable
            });
        }
        [ActionName("GetDMLog")]
        [HttpGet]
        public  ApiResult GetDMLog(int docid = 0
            , int fid = 0, int repid = 0
            , int pageId = 0, int pageSize = 0, string sort = "", int order = 0)
        {
            // The first positive id among docid, fid and repid selects the log subject, and each
            // kind uses its own log object type. filterFid is the folder whose subtree rights
            // decide the per-row r and saveAs values.
            CESENUM_DMLOG_OBJTYPE objType;
            int objId = 0;
            string titleHead = "";
            int filterFid;
            if (docid > 0)
            {
                objId = docid;
                objType = CESENUM_DMLOG_OBJTYPE.ESc_DMLOG_PS_KEY;
                var docRepo = new ESDmDocRepo(st);
                var doc = docRepo.GetOne(objId, false);
                if (doc == null)
                {
                    return Api(-1, docRepo.ErrDescription);
                }
                titleHead = mRm.GetString("R84062") + doc.DocName;
                filterFid = doc.FolderId;
            }
            else if (fid > 0)
            {
                objId = fid;
                objType = CESENUM_DMLOG_OBJTYPE.ESc_DMLOG_PS_STATE;
                var fRepo = new ESDmFolderRepo(st);
                var folder = fRepo.GetOne(objId);
                if (folder == null)
                {
                    return Api(-1, fRepo.ErrDescription);
                }
                titleHead = mRm.GetString("R84063") + folder.FolderName;
                filterFid = folder.FolderId;
            }
            else if (repid > 0)
            {
                objId = repid;
                objType = CESENUM_DMLOG_OBJTYPE.ESc_DMLOG_PS_DEL;
                var rep = new ESDmRepository(st);
                var repo = rep.GetOne(objId, false);
                if (repo == null)
                {
                    return Api(-1, rep.ErrDescription);
                }
                titleHead = mRm.GetString("R84064") + repo.Name;
                filterFid = repo.FolderId;
            }
            else
            {
                // With no positive id there is nothing to read the log of.
                return Api(-1, "dm-log: param error");
            }

            var total = 0;
            try
            {
                var repo1 = new ESDmLogRepo(st);
                var rs = repo1.GetAll(objId, objType, ref total, pageSize, pageId, sort, order);
                if (rs == null)
                    return Api(-1, repo1.ErrDescription);
                // The label goes into a new text column. The numeric OP_TYPE column is then
                // removed and the new one renamed, so the client receives OP_TYPE as text.
                var dt = Util.ToDataTable(rs);
                dt.Columns.Add("OP_TYPE_TMP");//读取文件夹权限及判断文件版本是否存在
                var folders = new ESDmFolders();
                var repo2 = new ESDmFolderRepo(st);
                var pathId = repo2.GetOne(filterFid).PathId;
                // Rights are loaded for the subtree of the subject's folder. A row from a folder
                // outside it keeps r and saveAs unset.
                repo2.GetUseAuth(ref folders, pathId);
                dt.Columns.Add("r");
                dt.Columns.Add("saveAs");
                foreach (DataRow dr in dt.Rows)
                {
                    dr["OP_TYPE_TMP"] = GetOpName(ConvertHelper.ToInt32(dr["OP_TYPE"]));
                    if (folders.ContainsId(int.Parse(dr["FOLDER_ID"].ToString())))
                    {
                        var auth = folders.ItemById(int.Parse(dr["FOLDER_ID"].ToString())).UseAuth;
                        // r and saveAs are 1 only when the folder grants the right and VER_EXISTS
                        // is nonzero, so a logged version whose file is gone cannot be opened or
                        // saved.
                        dr["r"] = auth.r && int.Parse(dr["VER_EXISTS"].ToString()) != 0 ? 1 : 0;
                        dr["saveAs"] = auth.saveAs && int.Parse(dr["VER_EXISTS"].ToString()) != 0 ? 1 : 0;
                    }
                }
                dt.Columns.Remove("OP_TYPE");
                dt.Columns["OP_TYPE_TMP"].ColumnName = "OP_TYPE";
                // The log descriptions are HTML-encoded before they reach the client.
                HtmlEncode(dt, "LOG_DESC");
                return Api(new
                {
                    title = titleHead,
                    logs = dt,
                    totalNumber = total
                });
            }
            catch (Exception ex)
            {
                // Any exception while building the table is returned as an error with its message.
                return Api(-1, ex.Message);
            }
        }

        private string GetOpName(int opType)
        {
            // For example, code 3 returns OpTypeNames[3] and code 15 returns OpTypeNames[0]. A
            // negative code passes this test and makes the index throw.
            if (opType < OpTypeNames.Length)
            {
                return OpTypeNames[opType];
            }
            return OpTypeNames[0];
        }

        private void HtmlEncode(DataTable dt, params string[] columns)
        {
            if (columns != null)
            {
                var cols = new List<string>();
                foreach (DataColumn dc in dt.Columns)
                {
                    cols.Add(dc.ColumnName);
                }
                columns = cols.ToArray();
            }
            foreach (DataRow dr in dt.Rows)
            {
                foreach (var item in columns)
                    dr[item] = HttpUtility.HtmlEncode(dr[item]);
            }
        }

        private string GetWorkDir()
        {
            // This per-login work directory holds downloaded and checked-out copies, and CheckOut
            // measures free space on its drive.
            return st.loginInfo.workDir;
        }

        private ESDmFolderUseAuth GetDmDocAuth(ESDmDoc doc)
        {
            // If the rights lookup fails, all-false rights are returned, so callers treat a
            // failure as having no right.
            var auth = new ESDmFolderUseAuth(false, false, false, false, false, false, false);
            var fRepo = new ESDmFolderRepo(st);
            if (!fRepo.GetUseAuth(ref auth, st.loginInfo.userId, doc.FolderId))
                return new ESDmFolderUseAuth(false, false, false, false, false, false, false);
            return auth;
        }

        public ActionResult Open(int docId, int ver = -1, bool forMb = false)
        {
            // A non-positive id, a missing read right and a missing file all raise
            // FileNotFoundException, so a forbidden document looks the same as a missing one.
            if (docId <= 0)
            {
                throw new FileNotFoundException();
            }
            var repo = new ESDmDocRepo(st);
            var doc = repo.GetOne(docId, true);
            if (doc == null)
                EchoError(repo.ErrNumber, repo.ErrDescription);
            var auth = GetDmDocAuth(doc);
            if (!auth.r)
                throw new FileNotFoundException();

            string fn = "";
            // ver -1 serves the current revision from the local cache, downloading it again when
            // the file is missing or its revision differs from LocalRevision.
            if (ver == -1)
            {
                if (!System.IO.File.Exists(doc.LocalPath) || doc.Revision != doc.LocalRevision)
                {
                    if (!repo.DownLoad(doc, GetWorkDir(), true, false))
                        EchoError(repo.ErrNumber, repo.ErrDescription);
                }
                fn = doc.LocalPath;
            }
            else
            {
                // Any other ver is downloaded into the work directory and read back under the
                // document's user file name.
                if (!repo.DownloadFile(docId, ver, GetWorkDir()))
                    EchoError(repo.ErrNumber, repo.ErrDescription);
                fn = GetWorkDir() + Path.DirectorySeparatorChar + doc.FilenameUser;
            }
            // The mobile client gets a cache URL, made of Cache.Pre and the saved token, instead
            // of the file stream.
            if (forMb) return Api(new { furl = Cache.Pre + Util.SaveFile(Cache, null, Path.GetFileName(fn), "", "", -1, "", "", fn) });
            return PhysicalFile(fn, "application/octet-stream", Path.GetFileName(fn));
        }

        public ActionResult OnlineOpen(int docId)
        {
            if (docId <= 0)
            {
                throw new FileNotFoundException();
            }
            // Asks the online-document service to browse the document and returns the read URL it
            // reports.
            var rc = new ESOnlineDocResp();
            var repo = new ESDmOnlineRepo();
            repo.Connect(st);
            if (!repo.CallOnlineDoc(docId, CesEnum_OnlineDocOp.WEBOP_DM_BROWSE, ref rc))
            {
                EchoError(repo.ErrNumber, repo.ErrDescription);
            }
            return Api(new { onlinefurl = rc.OnlineReadUrl });
        }

        [ActionName("GetCheckOutList")]
        [HttpGet]
        public ApiResult GetCheckOutList(string docId)
        {
            // docId is a comma-separated id list, and an empty list is rejected.
            var ids = ConvertHelper.ToInt32Array(docId, ',');
            if (ids.Length == 0)
            {
                return Api(-1, mRm.GetString("R84054"));
            }
            // Lists the documents a check-out would touch: each requested document plus every
            // document GetAllBeDependedAll returns for it. docIds removes duplicates across the
            // whole request.
            var docs = new List<object>();
            var mapFolderUseAuth = new Dictionary<int, ESDmFolderUseAuth>();
            ESDmFolderUseAuth docFolderUseAuth;
            var fRepo = new ESDmFolderRepo(st);
            var folder = new ESDmFolder();
            var repo = new ESDmDocRepo(st);
            var docDeps = new ESDmDocs();
            var docIds = new List<int>();
            foreach (int idInt in ids)
            {
                if (!docIds.Contains(idInt))
                {
                    docIds.Add(idInt);

                    // One missing document aborts the whole list.
                    var doc1 = repo.GetOne(idInt, getDocLocalInfo);
                    if (doc1 == null)
                        return Api(-1, repo.ErrDescription);
                    // Rights are loaded once per folder and reused for later documents in the same
                    // folder.
                    if (!mapFolderUseAuth.ContainsKey(doc1.FolderId))
                    {
                        docFolderUseAuth = new ESDmFolderUseAuth();
                        fRepo.GetUseAuth(ref docFolderUseAuth, st.loginInfo.userId, doc1.FolderId);
                        mapFolderUseAuth.Add(doc1.FolderId, docFolderUseAuth);
                    }
                    docFolderUseAuth = mapFolderUseAuth[doc1.FolderId];
                    docs.Add(GetDocForBind(doc1, docFolderUseAuth));
                    //嵌入对象查询
                    docDeps = repo.GetAllBeDependedAll(idInt, false);
                    if (docDeps != null)
                        foreach (var doc2 in docDeps)
                        {
                            if (!docIds.Contains(doc2.DocId))
                            {
                                docIds.Add(doc2.DocId);
                                if (!mapFolderUseAuth.ContainsKey(doc2.FolderId))
                                {
                                    docFolderUseAuth = new ESDmFolderUseAuth();
                                    fRepo.GetUseAuth(ref docFolderUseAuth, st.loginInfo.userId, doc2.FolderId);
                                    mapFolderUseAuth.Add(doc2.FolderId, docFolderUseAuth);
                                }
                                docFolderUseAuth = mapFolderUseAuth[doc2.FolderId];
                                docs.Add(GetDocForBind(doc2, docFolderUseAuth));
                            }
                        }
                }
            }
            return Api(
                new
                {
                    docs = docs
                });
        }
        [ActionName("CheckOut")]
        [HttpPost]
        public ApiResult CheckOut(string docId)
        {
            // Works in three passes: the rights filter (documents that may not be checked out are
            // skipped without an error), a free-space check over all that remain, then the
            // check-outs. A failed check-out stops the loop, and earlier documents stay checked
            // out.
            var ids = ConvertHelper.ToInt32Array(docId, ',');
            if (ids.Length == 0)
            {
                return Api(-1, mRm.GetString("R84054"));
            }
            var docs = new List<ESDmDoc>();
            var mapFolderUseAuth = new Dictionary<int, ESDmFolderUseAuth>();
            ESDmFolderUseAuth docFolderUseAuth;
            var fRepo = new ESDmFolderRepo(st);
            var repo = new ESDmDocRepo(st);
            //判断权限
            foreach (int id in ids)
            {
                var doc = repo.GetOne(id, getDocLocalInfo);
                if (doc == null)
                    return Api(-1, repo.ErrDescription);
                if (!mapFolderUseAuth.ContainsKey(doc.FolderId))
                {
                    docFolderUseAuth = new ESDmFolderUseAuth();
                    fRepo.GetUseAuth(ref docFolderUseAuth, st.loginInfo.userId, doc.FolderId);
                    mapFolderUseAuth.Add(doc.FolderId, docFolderUseAuth);
                }
                docFolderUseAuth = mapFolderUseAuth[doc.FolderId];
                var docAuth = GetDocAuth(doc, docFolderUseAuth.c, docFolderUseAuth.u, docFolderUseAuth.d, docFolderUseAuth.m, docFolderUseAuth.saveAs);
                if (!docAuth.CanCheckOut) continue;
                docs.Add(doc);
            }

            //下载后，大小++
            var sizeG = 0;
            var sizeM = 0;
            var sizeKB = 0;
            foreach (var doc in docs)
            {
                sizeG += doc.SizeG;
                sizeM += doc.SizeM;
                sizeKB += doc.SizeKB;
            }
            // Sizes are summed in KB; for example 1 G, 2 M and 3 KB give 1*1048576 + 2*1024 + 3 =
            // 1050627.
            var fileSize = sizeG * 1024 * 1024 + sizeM * 1024 + sizeKB;
            // The first character of the work directory is used as the drive name. TotalFreeSpace
            // is in bytes, so dividing by 1024 compares KB with KB.
            var freeSpace = new DriveInfo(GetWorkDir().Substring(0, 1)).TotalFreeSpace / 1024;
            if (fileSize > freeSpace)
            {
                return Api(-1, mRm.GetString("R84081"));
            }

            foreach (var doc in docs)
            {
                if (!repo.CheckOut(doc, GetWorkDir()))
                    return Api(-1, repo.ErrDescription);
            }

            // total counts the documents that passed the rights filter.
            return Api(new
            {
                total = docs.Count
            });
        }

        [ActionName("CancelCheckOut")]
        [HttpPost]
        public ApiResult CancelCheckOut(string docId)
        {
            // Expands the ids with the documents GetAllBeDependedAll returns, as in
            // GetCheckOutList, and keeps only the documents whose derived flags allow cancelling.
            var ids = ConvertHelper.ToInt32Array(docId, ',');
            if (ids.Length == 0)
            {
                return Api(-1, mRm.GetString("R84054"));
            }

            var docs = new List<ESDmDoc>();
            var mapFolderUseAuth = new Dictionary<int, ESDmFolderUseAuth>();
            ESDmFolderUseAuth docFolderUseAuth;
            var fRepo = new ESDmFolderRepo(st);
            var repo = new ESDmDocRepo(st);
            var docDeps = new ESDmDocs();
            var docIds = new List<int>();
            //判断权限
            foreach (int idInt in ids)
            {
                if (!docIds.Contains(idInt))
                {
                    docIds.Add(idInt);
                    var doc = repo.GetOne(idInt, getDocLocalInfo);
                    if (doc == null)
                    {
                        return Api(-1, repo.ErrDescription);
                    }
                    if (!mapFolderUseAuth.ContainsKey(doc.FolderId))
                    {
                        docFolderUseAuth = new ESDmFolderUseAuth();
                        fRepo.GetUseAuth(ref docFolderUseAuth, st.loginInfo.userId, doc.FolderId);
                        mapFolderUseAuth.Add(doc.FolderId, docFolderUseAuth);
                    }
                    docFolderUseAuth = mapFolderUseAuth[doc.FolderId];
                    var docAuth = GetDocAuth(doc, docFolderUseAuth.c, docFolderUseAuth.u, docFolderUseAuth.d, docFolderUseAuth.m, docFolderUseAuth.saveAs);
                    if (docAuth.CanCancelCheckOut)
                        docs.Add(doc);

                    docDeps = repo.GetAllBeDependedAll(idInt, false);
                    if (docDeps != null)
                        foreach (var doc1 in docDeps)
                        {
                            if (!docIds.Contains(doc1.DocId))
                            {
                                docIds.Add(doc1.DocId);
                                if (!mapFolderUseAuth.ContainsKey(doc1.FolderId))
                                {
                                    docFolderUseAuth = new ESDmFolderUseAuth();
                                    fRepo.GetUseAuth(ref docFolderUseAuth, st.loginInfo.userId, doc1.FolderId);
                                    mapFolderUseAuth.Add(doc1.FolderId, docFolderUseAuth);
                                }
                                docFolderUseAuth = mapFolderUseAuth[doc1.FolderId];
                                var docAuth1 = GetDocAuth(doc1, docFolderUseAuth.c, docFolderUseAuth.u, docFolderUseAuth.d, docFolderUseAuth.m, docFolderUseAuth.saveAs);
                                if (docAuth1.CanCancelCheckOut)
                                    docs.Add(doc1);
                            }
                        }
                }
            }

            // A failed cancel stops the loop, and earlier documents stay released.
            foreach (var doc in docs)
            {
                if (!repo.CancelCheckOut(doc))
                    return Api(-1, repo.ErrDescription);
                // The local copy is set read-only after release. File errors are swallowed so that
                // the server-side cancel still counts.
                try
                {
                    var fileInfo = new FileInfo(doc.LocalPath);
                    if (fileInfo.Exists)
                        fileInfo.IsReadOnly = true;
                }
                catch (Exception)
                {
                }
            }
            return Api(new
            {
                total = docs.Count
            });
        }
        [ActionName("CancelFolder")]
        [HttpPost]
        public ApiResult CancelFolder(int fid)
        {
            // Releases every check-out the user may cancel in folder fid and its subfolders.
            if (fid < 1)
            {
                return Api(-1, mRm.GetString("R84054"));
            }

            var repo = new ESDmDocRepo(st);
            var docs = new List<object>();
            var mapFolderUseAuth = new Dictionary<int, ESDmFolderUseAuth>();
            ESDmFolderUseAuth docFolderUseAuth;
            var fRepo = new ESDmFolderRepo(st);
            var total = 0;

            var docAll = repo.GetAllInFolderIncludeSubDir(fid, getDocLocalInfo);
            if (docAll == null)
                return Api(-1, repo.ErrDescription);
            foreach (var doc in docAll)
            {
                if (!mapFolderUseAuth.ContainsKey(doc.FolderId))
                {
                    docFolderUseAuth = new ESDmFolderUseAuth();
                    fRepo.GetUseAuth(ref docFolderUseAuth, st.loginInfo.userId, doc.FolderId);
                    mapFolderUseAuth.Add(doc.FolderId, docFolderUseAuth);
                }
                docFolderUseAuth = mapFolderUseAuth[doc.FolderId];
                var docAuth = GetDocAuth(doc, docFolderUseAuth.c, docFolderUseAuth.u, docFolderUseAuth.d, docFolderUseAuth.m, docFolderUseAuth.saveAs);
                if (docAuth.CanCancelCheckOut)
                {
                    // The first failure aborts, and documents already released stay released.
                    if (!repo.CancelCheckOut(doc))
                    {
                        return Api(-1, repo.ErrDescription);
                    }
                    total += 1;
                }

            }

            return Api(new
            {
                total = total
            });
        }

        /// <summary>
        /// Splits a user file name into a name and an extension without its dot. For "a.dwg" the
        /// name stays "a.dwg" and ext becomes "dwg". With no extension, ext becomes "" and the
        /// method returns early. When removeNumExtension is set and Pubfunc.IsNumeric accepts the
        /// extension, the name loses that last suffix, provided a dot remains inside it, and the
        /// next suffix is used instead: "a.prt.3" gives name "a.prt" and ext "prt", while "a.3"
        /// keeps ext "3".
        /// </summary>
        public void GetFileNameAndExt(string fileName, ref string fileNameWithOutNumExtension, ref string ext, bool removeNumExtension = false) {
            fileNameWithOutNumExtension = fileName;
            string tmpFileName = fileName;
            ext = Path.GetExtension(tmpFileName);
            if (string.IsNullOrWhiteSpace(ext))
                return;

            //无后缀 id时，考虑到是数字替换
            if (removeNumExtension && Pubfunc.IsNumeric(ext))
            {
                tmpFileName = Path.GetFileNameWithoutExtension(fileName);
                if (tmpFileName.IndexOf(".") > 0)
                {
                    fileNameWithOutNumExtension = tmpFileName;
                    ext = Path.GetExtension(tmpFileName);
                }
            }
            // Removes the leading dot that Path.GetExtension includes.
            ext = ext.Substring(1);
        }


        [ActionName("RenameDoc")]
        [HttpPost]
        public ApiResult RenameDoc(List<DmDocRenameModel> list)
        {
            // An empty or missing list is a successful no-op.
            if (list == null || list.Count == 0)
                return Api();
            var fRepo = new ESDmFolderRepo(st);
            var repo = new ESDmDocRepo(st);
            // Items are handled in order. A failure returns at once, and earlier items stay
            // renamed.
            foreach (var item in list)
            {
                var doc = repo.GetOne(item.DocId, getDocLocalInfo);
                if (doc == null)
                    return Api(-1, repo.ErrDescription);
                // An item whose names are unchanged is skipped without checking rights.
                if (item.DocName == doc.DocName && item.FilenameUser == doc.FilenameUser)
                    continue;
                var auth = new ESDmFolderUseAuth();
                fRepo.GetUseAuth(ref auth, st.loginInfo.userId, doc.FolderId);
                // Renaming needs only the folder's u right here; the document's check-out state is
                // not checked.
                if (!auth.u)
                    return Api(-1, mRm.GetString("R84061"));
                if (!repo.CheckFileUserNameIsUnique(ref doc, item.FilenameUser, false))
                    return Api(-1, repo.ErrDescription);
                var fileNameWithOutExt = item.FilenameUser;
                var ext = doc.Ext;
                // For type 2 a numeric version suffix is ignored when the stored extension is
                // recomputed.
                GetFileNameAndExt(item.FilenameUser, ref fileNameWithOutExt, ref ext, doc.CaxDocType == 2);
                doc.Ext = ext;
                if (!repo.Rename(doc, item.DocName, item.FilenameUser))
                    return Api(-1, repo.ErrDescription);
            }
            return Api();
        }

        [ActionName("ChgType")]
        [HttpPost]
        public ApiResult ChgType(int docId, int type)
        {
            var fRepo = new ESDmFolderRepo(st);
            var repo = new ESDmDocRepo(st);

            var doc = repo.GetOne(docId, getDocLocalInfo);
            if (doc == null)
                return Api(-1, repo.ErrDescription);

            // Changing to the same type is a successful no-op; any other change needs the folder's
            // u right.
            if (doc.CaxDocType == type)
                return Api();
            var auth = new ESDmFolderUseAuth();
            fRepo.GetUseAuth(ref auth, st.loginInfo.userId, doc.FolderId);
            if (!auth.u)
                return Api(-1, mRm.GetString("R84061"));
            if (!repo.ChgType(doc, (CESEnum_CaxDocType)type))
                return Api(-1, repo.ErrDescription);
            return Api();
        }

        [ActionName("CheckRelaDoc")]
        [HttpPost]
        public ApiResult CheckRelaDoc(string docId, bool forMb = false)
        {
            // Runs before deletion. The first requested document that is linked to form records or
            // to other documents stops the loop with a confirmation message naming it.
            var ids = ConvertHelper.ToInt32Array(docId, ',');
            if (ids.Length == 0)
            {
                return Api(-1, mRm.GetString("R84054"));
            }
            var mgr = new cRelaMgr();
            mgr.Connect(thisConn.m_stateForEsCore3, "", "");
            var docRepo = new ESDmDocRepo(thisConn.m_stateForEsCore3);
            foreach (int id in ids)
            {
                var rc = mgr.GetRcForDoc(id, "");
                if (rc.Count > 0)
                {
                    var doc = docRepo.GetOne(id, getDocLocalInfo);
                    if (doc == null)
                    {
                        return Api(-1, docRepo.ErrDescription);
                    }
                    if (forMb)
                    {
                        // The mobile client receives the message as successful data; the web
                        // client receives it as code -2.
                        return Api(new
                        {
                            message = string.Format(Util.GetString(mRm, "R83189", "文档 [{0}] 存在关联表单确定要删除吗？"), doc.DocName)
                        });
                    }
                    else
                    {
                        return Api(-2, string.Format(Util.GetString(mRm, "R83189", "文档 [{0}] 存在关联表单确定要删除吗？"), doc.DocName));
                    }
                }
                var docs = docRepo.GetAllBeLinked(id, false, "");
                if (docs.Count > 0)
                {
                    var doc = docRepo.GetOne(id, getDocLocalInfo);
                    if (doc == null)
                    {
                        return Api(-1, docRepo.ErrDescription);
                    }
                    if (forMb)
                    {
                        return Api(new
                        {
                            message = string.Format(Util.GetString(mRm, "R83190", "文档 [{0}] 存在关联文档确定要删除吗？"), doc.DocName)
                        });
                    }
                    else
                    {
                        return Api(-2, string.Format(Util.GetString(mRm, "R83190", "文档 [{0}] 存在关联文档确定要删除吗？"), doc.DocName));
                    }
                }
            }
            // No links found, so the client may delete without asking.
            return Api();
        }
        [ActionName("DeleteDoc")]
        [HttpPost]
        public ApiResult DeleteDoc(string docId)
        {
            // Documents the user may not delete are skipped silently; total counts the documents
            // that passed the rights check.
            var ids = ConvertHelper.ToInt32Array(docId, ',');
            if (ids.Length == 0)
            {
                return Api(-1, mRm.GetString("R84054"));
            }

            var docs = new List<ESDmDoc>();
            var mapFolderUseAuth = new Dictionary<int, ESDmFolderUseAuth>();
            ESDmFolderUseAuth docFolderUseAuth;
            var fRepo = new ESDmFolderRepo(st);
            var repo = new ESDmDocRepo(st);
            //判断权限
            foreach (int id in ids)
            {
                var doc = repo.GetOne(id, getDocLocalInfo);
                if (doc == null)
                {
                    return Api(-1, repo.ErrDescription);
                }
                if (!mapFolderUseAuth.ContainsKey(doc.FolderId))
                {
                    docFolderUseAuth = new ESDmFolderUseAuth();
                    fRepo.GetUseAuth(ref docFolderUseAuth, st.loginInfo.userId, doc.FolderId);
                    mapFolderUseAuth.Add(doc.FolderId, docFolderUseAuth);
                }
                docFolderUseAuth = mapFolderUseAuth[doc.FolderId];
                var docAuth = GetDocAuth(doc, docFolderUseAuth.c, docFolderUseAuth.u, docFolderUseAuth.d, docFolderUseAuth.m, docFolderUseAuth.saveAs);
                if (docAuth.CanDelete)
                    docs.Add(doc);
            }

            foreach (var doc in docs)
            {
                if (!repo.Delete(doc))
                {
                    // Delete failures are ignored except for error numbers 10061 and 10035, which
                    // abort the remaining deletions.
                    if (repo.ErrNumber == 10061 ||
                        repo.ErrNumber == 10035)
                        return Api(-1, repo.ErrDescription);
                }
            }

            return Api(new
            {
                total = docs.Count
            });
        }
        [ActionName("DeleteFolder")]
        [HttpPost]
        public ApiResult DeleteFolder(int fid)
        {
            // Needs the d or m right on the folder.
            if (fid < 1)
            {
                return Api(-1, mRm.GetString("R84054"));
            }

            var fRepo = new ESDmFolderRepo(st);
            var folder = fRepo.GetOne(fid);
            if (folder == null)
            {
                return Api(-1, fRepo.ErrDescription);
            }
            var auth = new ESDmFolderUseAuth();
            fRepo.GetUseAuth(ref auth, thisConn.m_stateForEsCore3.loginInfo.userId, fid);
            folder.UseAuth = auth;
            if (!folder.UseAuth.d && !folder.UseAuth.m)
            {
                return Api(-1, mRm.GetString("R84061"));
            }

            // Deleting a level-1 folder deletes its whole repository through RepositoryId; any
            // other folder is deleted alone.
            if (folder.FolderLevel == 1)
            {
                var repo = new ESDmRepository(st);
                if (!repo.Delete(folder.RepositoryId))
                {
                    return Api(-1, repo.ErrDescription);
                }
            }
            else
            {
                if (!fRepo.Delete(folder.FolderId, null))
                    return Api(-1, fRepo.ErrDescription);
            }

            // Both ids are returned so the client can remove the node and select its parent.
            return Api(new
            {
                fid = folder.FolderId,
                pid = folder.ParentFolderId
            });
        }

        [ActionName("Upload")]
        [HttpPost]
        public ApiResult Upload(int docId, HttpPostedFileBase file)
        {
            // Replaces the local working copy of a checked-out document. The server copy is
            // updated later by CheckIn, which reads this same LocalPath.
            if (docId < 1)
            {
                return Api(-1, mRm.GetString("R84054"));
            }
            var fRepo = new ESDmFolderRepo(st);

            var repo = new ESDmDocRepo(st);
            var doc = repo.GetOne(docId, getDocLocalInfo);
            if (doc == null)
            {
                return Api(-1, repo.ErrDescription);
            }
            //判断权限
            var auth = new ESDmFolderUseAuth();
            fRepo.GetUseAuth(ref auth, st.loginInfo.userId, doc.FolderId);
            var docAuth = GetDocAuth(doc, auth.c, auth.u, auth.d, auth.m, auth.saveAs);
            // Requires the check-in flag, so only the user who checked the document out on this
            // computer may replace its file.
            if (!docAuth.CanCheckIn)
                return Api(-1, mRm.GetString("R84061"));
            // With no file attached, the request succeeds and nothing is written.
            if (file == null)
            {
                return Api();
            }
            // File names rejected by Util.IsForbiddonUploadFile are answered with HTTP 403.
            if (Util.IsForbiddonUploadFile(file.FileName))
            {
                return Api(-1, "forbidden 403", null, (int)HttpStatusCode.Forbidden);
            }
            if (!Directory.Exists(Path.GetDirectoryName(doc.LocalPath)))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(doc.LocalPath));
            }
            // Overwrites doc.LocalPath, creating its folder first if needed.
            file.SaveAs(doc.LocalPath);
            return Api(new
            {
                retUrl = doc.FilenameUser,
                size = file.Length()
            });
        }

        [ActionName("CheckIn")]
        [HttpPost]
        public ApiResult CheckIn(string docId, string mark, bool kc)
        {
            // Each comma-separated part is parsed with int.Parse, so a non-numeric part throws
            // instead of returning an error.
            var ids = docId.Split(',').Select(t => int.Parse(t)).ToArray();
            if (ids.Length == 0)
            {
                return Api(-1, mRm.GetString("R84054"));
            }
            // The check-in note and the keep-checked-out flag are read from the raw request values
            // mark and kc.
            var mark1 = ConvertHelper.ToString(Request["mark"]);
            var kc1 = ConvertHelper.ToBoolean(Request["kc"]);
            var mapFolderUseAuth = new Dictionary<int, ESDmFolderUseAuth>();
            ESDmFolderUseAuth docFolderUseAuth;
            var fRepo = new ESDmFolderRepo(st);
            var repo = new ESDmDocRepo(st);
            //判断权限
            foreach (int id in ids)
            {
                var doc = repo.GetOne(id, getDocLocalInfo);
                if (doc == null)
                {
                    return Api(-1, repo.ErrDescription);
                }
                if (!mapFolderUseAuth.ContainsKey(doc.FolderId))
                {
                    docFolderUseAuth = new ESDmFolderUseAuth();
                    fRepo.GetUseAuth(ref docFolderUseAuth, thisConn.m_stateForEsCore3.loginInfo.userId, doc.FolderId);
                    mapFolderUseAuth.Add(doc.FolderId, docFolderUseAuth);
                }
                docFolderUseAuth = mapFolderUseAuth[doc.FolderId];
                var docAuth = GetDocAuth(doc, docFolderUseAuth.c, docFolderUseAuth.u, docFolderUseAuth.d, docFolderUseAuth.m, docFolderUseAuth.saveAs);
                // Documents are checked in one by one. The first document without the right, or
                // the first failed check-in, stops the loop, and earlier documents stay checked
                // in.
                if (!docAuth.CanCheckIn)
                {
                    return Api(-1, mRm.GetString("R84061"));
                }
                // The file checked in is the local copy at LocalPath, which Upload or the client
                // has already replaced.
                if (!repo.CheckIn(doc, doc.LocalPath, kc1, mark1))
                {
                    return Api(-1, repo.ErrDescription);
                }
            }
            return Api();
        }

        [ActionName("CreateFolder")]
        [HttpPost]
        public ApiResult CreateFolder(int fid, string folderName)
        {
            // fid 0 passes this check, so whether it is accepted depends on fRepo.GetOne.
            if (fid < 0 || string.IsNullOrWhiteSpace(folderName))
            {
                return Api(-1, mRm.GetString("R84054"));
            }

            // Rejects a name containing any of \ / * ? < > | ' or ".
            if (Regex.IsMatch(folderName, @"[\\/\*\?<>\|'""]+"))
            {
                return Api(-1, mRm.GetString("R84076"));
            }
            var fRepo = new ESDmFolderRepo(st);
            var folderPar = fRepo.GetOne(fid);
            if (folderPar == null)
            {
                return Api(-1, fRepo.ErrDescription);
            }
            var auth = new ESDmFolderUseAuth();
            fRepo.GetUseAuth(ref auth, thisConn.m_stateForEsCore3.loginInfo.userId, fid);
            folderPar.UseAuth = auth;
            // Creating a subfolder needs the c or m right on the parent.
            if (!folderPar.UseAuth.c && !folderPar.UseAuth.m)
            {
                return Api(-1, mRm.GetString("R84061"));
            }

            // The new folder takes its repository and parent path from the parent, and its name is
            // trimmed.
            var folder = new ESDmFolder();
            folder.RepositoryId = folderPar.RepositoryId;
            folder.ParentPathId = folderPar.PathId;
            folder.ParentPathName = folderPar.PathName;
            folder.ParentFolderId = folderPar.FolderId;
            folder.FolderName = folderName.Trim();
            if (!fRepo.CheckNameIsUnique(folder))
            {
                return Api(-1, fRepo.ErrDescription);
            }
            if (!fRepo.Save(folder))
            {
                return Api(-1, fRepo.ErrDescription);
            }
            return Api(ToObj(folder));
        }

        [ActionName("RenameFolder")]
        [HttpPost]
        public ApiResult RenameFolder(int fid, string folderName)
        {
            if (fid < 0 || string.IsNullOrWhiteSpace(folderName))
            {
                return Api(-1, mRm.GetString("R84054"));
            }

            if (Regex.IsMatch(folderName, @"[\\/\*\?<>\|'""]+"))
            {
                return Api(-1, mRm.GetString("R84076"));
            }
            var fRepo = new ESDmFolderRepo(st);
            var folder = fRepo.GetOne(fid);
            if (folder == null)
            {
                return Api(-1, fRepo.ErrDescription);
            }
            var auth = new ESDmFolderUseAuth();
            fRepo.GetUseAuth(ref auth, thisConn.m_stateForEsCore3.loginInfo.userId, fid);
            folder.UseAuth = auth;
            // Renaming needs the u or m right, and is refused while any document in the folder is
            // checked out.
            if (!folder.UseAuth.u && !folder.UseAuth.m)
            {
                return Api(-1, mRm.GetString("R84061"));
            }

            if (fRepo.CheckHasCheckOut(folder.FolderId))
            {
                return Api(-1, mRm.GetString("R84075"));
            }

            // The name is stored as typed, without trimming.
            folder.FolderName = folderName;
            if (!fRepo.CheckNameIsUnique(folder))
            {
                return Api(-1, fRepo.ErrDescription);
            }
            if (!fRepo.Save(folder))
            {
                return Api(-1, fRepo.ErrDescription);
            }
            return Api(ToObj(folder));
        }

        [ActionName("UploadNew")]
        [HttpPost]
        public ApiResult UploadNew(int fid, HttpPostedFileBase file)
        {
            // The first of two steps. The file is staged here, and AddFile later turns it into a
            // document.
            if (fid < 0)
            {
                return Api(-1, mRm.GetString("R84054"));
            }
            var fRepo = new ESDmFolderRepo(st);
            var folder = fRepo.GetOne(fid);
            if (folder == null)
                return Api(-1, fRepo.ErrDescription);
            var auth = new ESDmFolderUseAuth();
            fRepo.GetUseAuth(ref auth, thisConn.m_stateForEsCore3.loginInfo.userId, fid);
            // Needs the c or m right on the target folder.
            if (!auth.c && !auth.m)
            {
                return Api(-1, mRm.GetString("R84061"));
            }
            if (file == null)
            {
                return Api();
            }

            var repo = new ESDmDocRepo(st);
            var doc = new ESDmDoc();
            doc.RepositoryId = folder.RepositoryId;
            doc.FolderId = folder.FolderId;
            doc.DocName = Path.GetFileNameWithoutExtension(file.FileName);
            doc.FilenameUser = Path.GetFileName(file.FileName);
            doc.CRC = "crc";
            doc.PathId = folder.PathId;
            doc.PathName = folder.PathName;
            // The user file name must be unique in the folder before anything is written.
            if (!repo.CheckFileUserNameIsUnique(ref doc, doc.FilenameUser, false))
                return Api(-1, repo.ErrDescription);
            if (Util.IsForbiddonUploadFile(file.FileName))
            {
                return Api(-1, "forbidden 403", null, (int)HttpStatusCode.Forbidden);
            }
            // The staged name is the MD5 of the folder PathName, a separator and the file name,
            // inside the session work directory. AddFile rebuilds exactly this name from fid and
            // fn, so neither side may change it alone.
            var fn = Util.SesWorkDir(st) + Path.DirectorySeparatorChar + Util.Md5(folder.PathName + Path.DirectorySeparatorChar + doc.FilenameUser);
            file.SaveAs(fn);
            // url returns the user file name, which the client sends back to AddFile as fn.
            return Api(new
            {
                name = doc.DocName,
                size = file.ContentLength,
                url = doc.FilenameUser
            });
        }

        [ActionName("AddFile")]
        [HttpPost]
        public ApiResult AddFile(int fid, string fn, int type, string name, bool chkout)
        {
            if (fid < 0 || type < 0)
            {
                return Api(-1, mRm.GetString("R84054"));
            }
            var fRepo = new ESDmFolderRepo(st);
            var folder = fRepo.GetOne(fid);
            if (folder == null)
                return Api(-1, fRepo.ErrDescription);
            var auth = new ESDmFolderUseAuth();
            fRepo.GetUseAuth(ref auth, thisConn.m_stateForEsCore3.loginInfo.userId, fid);
            if (!auth.c && !auth.m)
            {
                return Api(-1, mRm.GetString("R84061"));
            }
            // Finds the file staged by UploadNew by rebuilding its hashed name; if nothing is
            // staged, the request is refused with fn in the message.
            var filePath = Util.SesWorkDir(st) + Path.DirectorySeparatorChar + Util.Md5(folder.PathName + Path.DirectorySeparatorChar + fn);
            FileInfo fileInfo = new FileInfo(filePath);
            if (!fileInfo.Exists)
                return Api(-1, mRm.GetString("R84080").Replace("@", fn));

            var repo = new ESDmDocRepo(st);
            var doc = new ESDmDoc();
            doc.RepositoryId = folder.RepositoryId;
            doc.FolderId = folder.FolderId;
            doc.DocName = name.Trim();
            doc.FilenameUser = fn;
            doc.CaxDocType = type;
            doc.CRC = "crc";
            string filenameUser = doc.FilenameUser;
            string ext = doc.Ext;
            // For type 2 a numeric suffix is removed from the stored file name as well as from the
            // extension.
            GetFileNameAndExt(doc.FilenameUser, ref filenameUser, ref ext, doc.CaxDocType == 2);
            doc.FilenameUser = filenameUser;
            doc.Ext = ext;
            doc.PathId = folder.PathId;
            doc.PathName = folder.PathName;
            // Worked example: a length of 3226469852 bytes gives SizeG 3, SizeM 3077 % 1024 = 5,
            // and SizeKB ceil(3150849.46) % 1024 = 2. CheckOut later sums the parts back as
            // 3*1048576 + 5*1024 + 2 KB.
            doc.SizeG = (int)(fileInfo.Length / (long)(1024 * 1024 * 1024));
            doc.SizeM = (int)(fileInfo.Length / (long)(1024 * 1024) % 1024);
            doc.SizeKB = (int)(Math.Ceiling((double)fileInfo.Length / 1024) % 1024);
            if (!repo.CheckFileUserNameIsUnique(ref doc, doc.FilenameUser, false))
                return Api(-1, repo.ErrDescription);
            if (!repo.Add(doc, filePath, false))
                return Api(-1, repo.ErrDescription);
            // With chkout set, the new document is checked out at once into the work directory. If
            // that fails, the document stays added and an error is returned.
            if (chkout && !repo.CheckOut(doc, GetWorkDir()))
                return Api(-1, repo.ErrDescription);
            return Api(new
            {
                fn = fn, docid = doc.DocId
            });
        }

        [ActionName("MoveFile")]
        [HttpPost]
        public ApiResult MoveFile(string docId, int fid)
        {
            var ids = ConvertHelper.ToInt32Array(docId, ',');
            // Needs the c or m right on the target folder.
            if (fid < 1 || ids.Length == 0)
            {
                return Api(-1, mRm.GetString("R84054"));
            }

            var docs = new List<ESDmDoc>();
            var mapFolderUseAuth = new Dictionary<int, ESDmFolderUseAuth>();
            var fRepo = new ESDmFolderRepo(st);
            //判断权限
            var auth = new ESDmFolderUseAuth();
            fRepo.GetUseAuth(ref auth, st.loginInfo.userId, fid);

            if (!auth.c && !auth.m)
                return Api(-1, mRm.GetString("R84061"));

            var repo = new ESDmDocRepo(st);
            // All permission checks finish before any document moves, so one refused document
            // stops the request with nothing moved.
            foreach (int id in ids)
            {
                var doc = repo.GetOne(id, true);
                if (doc == null)
                    return Api(-1, repo.ErrDescription);
                // Documents already in the target folder are skipped and not counted.
                if (doc.FolderId != fid)
                {
                    if (!mapFolderUseAuth.ContainsKey(doc.FolderId))
                    {
                        auth = new ESDmFolderUseAuth();
                        fRepo.GetUseAuth(ref auth, thisConn.m_stateForEsCore3.loginInfo.userId, doc.FolderId);
                        mapFolderUseAuth.Add(doc.FolderId, auth);
                    }
                    var srcAuth = mapFolderUseAuth[doc.FolderId];
                    // The source side must allow moving, which requires d and a free document.
                    if (!GetDocAuth(doc, srcAuth.c, srcAuth.u, srcAuth.d, srcAuth.m, srcAuth.saveAs).CanMove)
                        return Api(-1, mRm.GetString("R84061"));
                    docs.Add(doc);

                }
            }

            foreach (var doc in docs)
            {
                if (!repo.ChangeFolder(doc.DocId, fid))
                    return Api(-1, repo.ErrDescription);
            }
            return Api(new { total = docs.Count });
        }

        [ActionName("GetRelForm")]
        [HttpGet]
        public ApiResult GetRelForm(int docId, string rtId, bool forMb = false)
        {
            // Returns the form records linked to a document. When rtId is empty it also returns
            // the template classes that contain those records' templates.
            if (docId < 1)
            {
                return Api(-1, mRm.GetString("R84054"));
            }

            var mgr = new cRelaMgr();
            mgr.Connect(st, "", "");
            var rc = mgr.GetRcForDoc(docId, rtId);
            if (rc == null)
            {
                return Api(-1, mgr.ErrDescription);
            }
            if (rc.Count == 0)
            {
                return Api(new { data = rc });
            }
            // With a template id, only that template's records are returned and no class tree is
            // built.
            if (!string.IsNullOrEmpty(rtId))
            {
                return Api(new { data = rc });
            }
            //所有单体的
            var rtIds = "";
            foreach (cRepCase item in rc)
            {
                Pubfunc.f_appItemToList(item.RtId, ref rtIds, ",");
            }
            var tmpRepo = new cTmpRepo();
            tmpRepo.Connect(st, "", "");
            var tmps = tmpRepo.GetAll("", 0, rtIds);
            if (tmps == null)
            {
                return Api(-1, tmpRepo.ErrDescription);
            }
            var classRepo = new ESTmpClassRepo();
            classRepo.Connect(st, "", "");
            var classes = classRepo.GetAll(0);
            if (classes == null)
            {
                return Api(-1, classRepo.ErrDescription);
            }
            //所有存在单体的类型
            var classes1 = new ESTmpClasss();
            foreach (var item in classes)
            {
                // A class is kept when its id is any segment of some template's ClassPath. For
                // example ".3.7." splits to ["3","7"], keeping classes 3 and 7, so ancestor
                // classes survive too.
                if (tmps.FirstOrDefault(o => {
                    string[] paths = o.ClassPath.Trim('.').Split('.');
                    return paths.Contains(item.ClassId.ToString());
                }) != null)
                {
                    classes1.Add(item);
                }
            }

            object selector = null;

                // The mobile client gets a flat list of F (class) and T (template) nodes linked by
                // parent id.
                if (forMb)
                {
                    var forms = new List<object>();
                    foreach (var item in classes1)
                    {
                        forms.Add(new
                        {
                            id = item.ClassId.ToString(),
                            parent = item.SuperId.ToString(),
                            name = item.ClassName,
                            type = "F"
                        });
                    }
                    foreach (cTmp tmp in tmps)
                    {
                        forms.Add(new
                        {
                            id = tmp.RtId,
                            parent = tmp.ClassId.ToString(),
                            name = tmp.RtName,
                            type = "T"
                        });
                    }
                    selector = forms;
                }
                else
                {
                    // The web client gets a nested menu whose first entry is the "." all node.
                    var menu = new EsWeb.Models.MenuItem();
                    menu.Children.Add(new EsWeb.Models.MenuItem { Id = ".", Type = "F", Name = Util.GetString(mRm, "R80010", "全部") });
                    foreach (var item in classes1)
                    {
                        var parent = menu;
                        // The class Path is walked segment by segment, creating missing nodes;
                        // ".3.7." reaches node 7 under node 3. A node created in passing stays
                        // unnamed until its own class is visited.
                        var keys = item.Path.Split(new string[] { "." }, StringSplitOptions.RemoveEmptyEntries);
                        for (int i = 0; i < keys.Length; i++)
                        {
                            var key = keys[i];
                            var m = parent.Children.Where(o => o.Id == key).FirstOrDefault();
                            if (m == null)
                            {
                                m = new EsWeb.Models.MenuItem { Id = key, Type = "F" };
                                parent.Children.Add(m);
                            }
                            parent = m;
                        }
                        parent.Name = item.ClassName;
                        parent.Data = item.Path;
                        // A template is attached under the class whose id matches its ClassId.
                        foreach (var tmp in tmps)
                        {
                            if (tmp.ClassId == item.ClassId)
                            {
                                parent.Children.Add(new EsWeb.Models.MenuItem
                                {
                                    Id = tmp.RtId,
                                    Type = "T",
                                    Name = tmp.Name
                                });
                            }
                        }
                    }

                    // Templates with ClassId 0 go into an extra group, which is added only when it
                    // is non-empty.
                    var otherForm = new EsWeb.Models.MenuItem { Id = "", Type = "F", 
                        Name = Util.GetString(mRm, "R84751", "其他") };
                    foreach (var tmp in tmps)
                    {
                        if (tmp.ClassId == 0)
                        {
                            otherForm.Children.Add(new EsWeb.Models.MenuItem
                            {
                                Id = tmp.RtId,
                                Type = "T",
                                Name = tmp.Name
                            });
                        }
                    }
                    if (otherForm.Children.Count > 0)
                    {
                        menu.Children.Add(otherForm);
                    }
                    selector = menu.Children;
                }
            return Api(
                new
                {
                    rc,
                    classes1 = selector
                });
        }
        [ActionName("CancelRelFrom")]
        [HttpPost]
        public ApiResult CancelRelFrom(string ids, int docId)
        {

            // Removes the links between the document and the form records in ids; a failure goes
            // through EchoError.
            if (docId < 1 || ids.Split(',').Length == 0)
            {
                return Api(-1, mRm.GetString("R84054"));
            }

            var mgr = new cRelaMgr();
            mgr.Connect(st, "", "");
            if (!mgr.DeleteRcForDoc(docId, ids))
            {
                EchoError(mgr);
            }
            return Api();
        }

        [ActionName("AddRelForm")]
        [HttpPost]
        public ApiResult AddRelForm(string ids, int docId)
        {
            // Links the document to the form records listed in ids.
            if (docId < 1 || ids.Split(',').Length == 0)
            {
                return Api(-1, mRm.GetString("R84054"));
            }
            var mgr = new cRelaMgr();
            mgr.Connect(st, "", "");
            if (!mgr.AddRcForDoc(docId, ids))
            {
                return Api(-1, mgr.ErrDescription);
            }
            return Api();
        }

        internal static string GetColName(string col)
        {
            string colName = "";
            // Keys in colNameDic are lower case, so "CreByName" is looked up as "crebyname"; an
            // unknown key gives "".
            if (!colNameDic.TryGetValue(col.ToLower(), out colName))
                colName = "";
            return colName;
        }

        internal static string GetDefaultCol(string sType)
        {
            string cols = "";
            // sType is matched case-sensitively, and an unknown type gives "".
            if (!defaultCol.TryGetValue(sType, out cols))
                cols = "";
            return cols;
        }
        internal static string SetDefaultCol(string sType, bool bName)
        {
            // Builds a field element listing the default columns of sType, for example
            // name="report" with c children lockstate and datatable, each given a fldName when
            // bName is true. An unknown type still yields one empty c child, because "".Split(',')
            // returns one empty item.
            var xml = new XmlDocument();
            string cols = GetDefaultCol(sType);
            var items = cols.Split(',');
            var node = xml.CreateElement("field");
            node.SetAttribute("name", sType);
            foreach (var item in items)
            {
                var child = xml.CreateElement("c");
                child.InnerText = item;
                if (bName)
                    child.SetAttribute("fldName", GetColName(item));
                node.AppendChild(child);
            }
            return node.OuterXml;
        }

        /// <summary>
        /// Maps lower-case column keys to display names read from resources when the class is first
        /// used. The dictionary is public and static, so a change made by one caller is visible to
        /// every request.
        /// </summary>
        public static Dictionary<string, string> colNameDic = new Dictionary<string, string> {
             {"datatable",res.ResourceManager.GetString("R84083")},  {"lockstate",res.ResourceManager.GetString("R84084")}
             ,{"lstfillername",res.ResourceManager.GetString("R84085") } ,{"filldate",res.ResourceManager.GetString("R84086")}
             ,{"fillusername",res.ResourceManager.GetString("R84221")}
             ,{"filldeptname",res.ResourceManager.GetString("R84087")}, {"rcdesc",res.ResourceManager.GetString("R84115")}, { "printtime", res.ResourceManager.GetString("R84088") }
             , { "lstfilldate", res.ResourceManager.GetString("R84089")}, { "replacername_lstfill",res.ResourceManager.GetString("R84090")}
             , {"tname",res.ResourceManager.GetString("R84016") }, { "crebyname",res.ResourceManager.GetString("R84017") }
             ,{"credate",res.ResourceManager.GetString("R84018") }, { "widesc", res.ResourceManager.GetString("R84115") }, { "dldate",res.ResourceManager.GetString("R84119")}, { "comdate", res.ResourceManager.GetString("R84021") }
             ,{ "combyname_a", res.ResourceManager.GetString("R84090") }, { "printfrequency",res.ResourceManager.GetString("R84091") }
            };

        /// <summary>
        /// Default column lists for each view type, as comma-separated keys whose case GetColName
        /// ignores.
        /// </summary>
        private static Dictionary<string, string> defaultCol = new Dictionary<string, string> {
             { "report", "lockstate,datatable" }
             ,{ "works", "tName,CreByName,CreDate,wiDesc,dlDate,ComDate,ComByName_A" }
             ,{ "work", "CreByName,CreDate,ComDate,datatable" }
             ,{ "workings", "tName,CreByName,CreDate,wiDesc,dlDate" }
             ,{ "working", "CreByName,CreDate,dlDate,datatable" }
            };

        internal static void ReplaceCol(ref XmlElement Node)
        {
            // Rebuilds the element keeping only its c children and giving each a fldName. The new
            // element belongs to a fresh XmlDocument, so adding it to another document requires
            // ImportNode.
            var newXml = new XmlDocument();
            var newXmldata = newXml.CreateElement("field");
            foreach (XmlNode item in Node.ChildNodes)
            {
                if (item.Name == "c")
                {
                    var newNode = newXml.CreateElement("c");
                    newNode.InnerText = item.InnerText;
                    newNode.SetAttribute("fldName", GetColName(item.InnerText));
                    newXmldata.AppendChild(newNode);
                }
            }
            Node = newXmldata;
        }

        private string GetShowField(string rtId, bool forMb)
        {
            // The mobile client always gets the same fixed six-column list.
            if (forMb)
            {
                var showFieldForMb = new StringBuilder();
                showFieldForMb.Append("<field name=\"report\">");
                showFieldForMb.Append("<c fldName=\"_rcDesc\">rcDesc</c>");
                showFieldForMb.Append("<c fldName=\"_fillDate\">fillDate</c>");
                showFieldForMb.Append("<c fldName=\"_fillUserName\">FillUserName</c>");
                showFieldForMb.Append("<c fldName=\"_fillDeptName\">FillDeptName</c>");
                showFieldForMb.Append("<c fldName=\"_lstFillerName\">lstFillerName</c>");
                showFieldForMb.Append("<c fldName=\"_lstFillDate\">lstFillDate</c>");
                showFieldForMb.Append("</field>");
                return showFieldForMb.ToString();
            }
            //设置默认显示列(取用户的)

            var showField = "";
            // Other clients use the columns saved in the user's options for the report view of
            // rtId.
            var userRepo = new ESUserRepo();
            userRepo.Connect(st, "", thisConn.localDBKey);
            var user = userRepo.GetOne(st.loginInfo.userId, null, false, false, false, true, null);
            if (user == null)
            {
                EchoError(userRepo);
            }
            showField = Util.GetShowField(user.Options, "report", rtId);
            return showField;
        }

        private bool GetTabs_new(ref ESRtTables tabs, string rtId, int tId = 0)
        {
            // An empty rtId gives an empty table set and counts as success.
            if (tabs != null) tabs = null;
            if (string.IsNullOrWhiteSpace(rtId))
            {
                tabs = new ESRtTables();
                return true;
            }
            var userRepo = new ESUserRepo();
            userRepo.Connect(st, "", "");
            var userOption = userRepo.GetOption(st.loginInfo.userId);
            var mgr = new cESM();
            mgr.Connect(st, "", thisConn.localDBKey);

            cUserTmpAcl curTmpAcl = new cUserTmpAcl();
            // Loads the template's table set and the user's access data in one call; on failure
            // the error goes through EchoError and false is returned.
            if (!mgr.GetBenchTmpTable(ref tabs, ref curTmpAcl, rtId, st.loginInfo.userId, userOption, tId, true, true))
            {
                EchoError(mgr);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Scans the recordset's field names and builds the list of column indexes the caller will
        /// hide. The positions of system columns are stored in thisColIndex only for the first
        /// table, and every system column or fixed name is put in the list. Any other column goes
        /// in only when its system name appears in the incoming hiddenCols. For example, with
        /// fields _rcid, rcDesc, fillDate and one listed hidden field, indexes 0, 2 and 3 are
        /// returned and only rcDesc stays visible.
        /// </summary>
        private string GetHiddenColsNew(ref CLDBCommon.IESRecordset rs,
            ref colIndex thisColIndex, string hiddenCols,
            ref int recordNum,bool isFstTab = true)
        {
            var dynamicCols = "";
            for (var i = 0; i < rs.fieldCount; i++)
            {
                var name = rs.get_fieldName(i);
                var showCol = true;
                switch (name.ToLower())
                {
                    case "_rcid":
                        if (isFstTab)
                            thisColIndex.rcId = i;
                        break;
                    case "_lstfiller":
                        if (isFstTab)
                            thisColIndex.lstFiller = i;
                        break;
                    case "_wiid":
                        if (isFstTab)
                            thisColIndex.wiId = i;
                        break;
                    case "_lockstate":
                        if (isFstTab)
                            thisColIndex.lockState = i;
                        break;
                    case "_dldate":
                        if (isFstTab)
                            thisColIndex.dlDate = i;
                        break;
                    case "_state1":
                        if (isFstTab)
                            thisColIndex.state1 = i;
                        break;
                    case "_upd":
                        if (isFstTab)
                            thisColIndex.canUpdate = i;
                        break;
                    case "_del":
                        if (isFstTab)
                            thisColIndex.CanDelete = i;
                        break;
                    case "_exp":
                        if (isFstTab)
                            thisColIndex.canExport = i;
                        break;
                    case "_prt":
                        if (isFstTab)
                            thisColIndex.canPrint = i;
                        break;
                    case "_first":
                        if (isFstTab)
                            thisColIndex.isFirst = i;
                        break;
                    case "_noticestate":
                        if (isFstTab)
                            thisColIndex.noticeState = i;
                        break;
                    case "_lock":
                        if (isFstTab)
                            thisColIndex.canLock = i;
                        break;
                    case "_unlock":
                        if (isFstTab)
                            thisColIndex.canUnlock = i;
                        break;
                    case "_lockdeletestate":
                        if (isFstTab)
                            thisColIndex.lockDeleteState = i;
                        break;
                    case "_canwatchwfproc":
                        if (isFstTab)
                            thisColIndex.canWatchWfProc = i;
                        break;
                    case "_dealprt":
                        if (isFstTab)
                            thisColIndex.canPrintDeal = i;
                        break;
                    case "_readprt":
                        if (isFstTab)
                            thisColIndex.canPrintRead = i;
                        break;
                    case "_rownum":
                    case "_credate":
                    case "_comdate":
                    case "_rn":
                    case "_cn":
                    case "_count":
                        showCol = true;
                        break;
                    case "_read":
                        if (isFstTab)
                            thisColIndex.read = i;
                        break;
                    case "_tid":
                        if (isFstTab)
                            thisColIndex.tId = i;
                        break;
                    case "_canreturn":
                        if (isFstTab)
                            thisColIndex.canReturn = i;
                        break;
                    case "_saveretdata":
                        if (isFstTab)
                            thisColIndex.saveRetData = i;
                        break;
                    case "filldate":
                    case "lstfilldate":
                    case "printtime":
                        showCol = true;
                        break;
                    default:
                        if (!Pubfunc.f_itemExists(SqlHelper.GetSysFldNameIgnoreCase(name), hiddenCols)) showCol = false;
                        break;
                }
                if (showCol) Pubfunc.f_appItemToList("" + i, ref dynamicCols);
            }
            // The row count is filled only if the caller passed 0 and the recordset is not empty.
            if (recordNum == 0)
            {
                if (!rs.eof) recordNum = rs.rowCount;
            }
            return dynamicCols;
        }

        private string CreateDataCond(List<DataCond> list)
        {
            var xml = new XmlDocument();
            // Builds an AND filter with one cond element per condition, for tabs.ReplaceFilterFlds
            // to translate.
            var node = xml.CreateElement("filter");
            node.SetAttribute("op", "and");
            foreach (DataCond item in list)
            {
                var child = xml.CreateElement("cond");
                node.AppendChild(child);
                child.SetAttribute("rtTName", item.DtName);
                child.SetAttribute("rttId", item.RttId.ToString());
                child.SetAttribute("rtfId", item.rtfid.ToString());
                child.SetAttribute("v2", item.v2);
                string tmpOp = item.op1;
                // For a datetime comparison starting with =, > or <, v2 is overwritten with v1 so
                // both bounds hold the same value.
                if (tmpOp.StartsWith("=") || tmpOp.StartsWith(">") || tmpOp.StartsWith("<"))
                {
                    if (item.BaseType == CESEnum_BaseType.ESC_BASE_DATETIME)
                    {
                        child.SetAttribute("v2", item.v1);
                    }
                }
                // op and op1 both carry the operator, and type and itemData are fixed at "0".
                child.SetAttribute("op1", item.op1);
                child.SetAttribute("op", item.op1);
                child.SetAttribute("v1", item.v1);
                child.SetAttribute("type", "0");
                child.SetAttribute("itemData", "0");
            }
            return node.OuterXml;
        }

        [ActionName("GetTmpRelFormList")]
        [HttpGet]
        public ApiResult GetTmpRelFormList(string rtId, int pageId, int pageSize, bool forMb = false, string kw = "")
        {
            // Returns a page of a form template's records for choosing links. DataCond arrives as
            // JSON and passes through XML and ReplaceFilterFlds before it reaches the query.
            var dataCond = "";
            if (!string.IsNullOrEmpty(Request["DataCond"]))
            {
                dataCond = CreateDataCond(ConvertHelper.ToJsonObj<List<EsWeb.Models.DataCond>>(Request["DataCond"]));
            }
            var dynamicFilter = "";
            var dynamicCols = new List<string>();
            ESRtTables tabs = new ESRtTables();
            var recordNum = 0;
            var hiddenCols = "";
            var sortDescr = Request["sort"];
            var orderType = ConvertHelper.ToInt32(Request["order"]);
            // A failed table load returns an empty success.
            if (!GetTabs_new(ref tabs, rtId))
            {
                return Api();
            }
            if (tabs.Count == 0)
            {
                return Api(new
                {
                    data = new DataTable(),
                    cols = new string[] { }
                });
            }
            // Only the first table of the set is queried.
            var thisTable = tabs[0];

            if (!string.IsNullOrWhiteSpace(dataCond))
            {
                dynamicFilter = tabs.ReplaceFilterFlds(dataCond, false);
            }

            var showField = GetShowField(rtId, forMb);
            var getData = new cGetData();
            getData.Connect(st, "", "");
            var rs = getData.GetData(thisTable.RtId, tabs, thisTable.Name, ref recordNum, ref hiddenCols
                , thisConn.m_oUserOption, pageSize, pageId, thisConn.m_stateForEsCore3.loginInfo.userId, "", dynamicFilter, showField, kw,
                sortDescr, (CESEnum_OrdType)orderType);
            if (rs == null)
            {
                EchoError(getData);
            }
            EsWeb.Models.colIndex thisColIndex = new EsWeb.Models.colIndex();
            var rowNum = 0;
            // The returned index list is the set of hidden columns; every other column name goes
            // into cols.
            hiddenCols = GetHiddenColsNew(ref rs, ref thisColIndex, hiddenCols, ref rowNum);
            var data = Util.ToDataTable(rs);
            for (int i = 0; i < data.Columns.Count; i++)
            {
                if (!Pubfunc.f_itemExists(i.ToString(), hiddenCols))
                {
                    dynamicCols.Add(data.Columns[i].ColumnName);
                }
            }
            return Api(new
            {
                data = data,
                cols = dynamicCols,
                totalNumber = recordNum
            });
        }

        /// <summary>
        /// Depth-first search over the GetAllBeDepended edges, where the stack holds the current
        /// path. Reaching an id already on the path means a cycle. The id is popped on the way
        /// back, so sibling branches start from the same path; visited nodes are not remembered
        /// across branches, so shared sub-graphs are walked again.
        /// </summary>
        private bool HasDependCircle(ref Stack dependStack, int beDependDocId)
        {
            if (dependStack.Contains(beDependDocId))
            {
                return true;
            }
            dependStack.Push(beDependDocId);
            var repo = new ESDmDocRepo(st);
            var docs = repo.GetAllBeDepended(beDependDocId, false);
            foreach (var doc in docs)
            {
                if (HasDependCircle(ref dependStack, doc.DocId))
                    return true;
            }
            docs = null;
            dependStack.Pop();
            return false;
        }

        //检查是否存在循环依赖
        private bool CanSetDependRela(int deId, string beDepIds, ref string message)
        {
            // For each proposed document the stack is reset to hold only deId. For example, with A
            // depending on C, C depending on B and a proposed link A to B, the search from B that
            // reaches A fails with a message naming A and B.
            var ids = ConvertHelper.ToInt32Array(beDepIds, ',');
            Stack dependStack = new Stack();
            var repo = new ESDmDocRepo(st);
            foreach (var item in ids)
            {
                dependStack.Clear();
                dependStack.Push(deId);
                if (HasDependCircle(ref dependStack, item))
                {
                    var doc1 = repo.GetOne(deId, false);
                    var doc2 = repo.GetOne(item, false);
                    message = Util.RmFunc(mRm.GetString("R84079"), doc1.DocName, doc2.DocName);
                    return false;
                }
            }
            return true;
        }

        private bool IsRepCaseLocked(string rcId)
        {
            // Reads whether a form record is locked; OpRelDoc makes no link change on a locked
            // record.
            var repo = new cRepCaseRepo();
            repo.Connect(st, "", "");
            var rc = repo.GetOne(rcId);
            return rc.Locked;
        }

        private ApiResult AddRelDoc(string sId, string sType, string ids, int type)
        {
            var mgr = new cRelaMgr();
            mgr.Connect(st, "", "");
            // A form record gets plain document links; a document gets links of the given type.
            if (sType == "rc")
            {
                if (!mgr.AddDocForRc(sId, ids))
                {
                    EchoError(mgr);
                }

            }
            else
            {
                //检查循环:
                if (type == (int)CesEnum_DocRelType.Dependent)
                {
                    var message = "";
                    if (!CanSetDependRela(ConvertHelper.ToInt32(sId), ids, ref message))
                        return Api(-1, message);
                }
                if (!mgr.AddDocForDoc(ConvertHelper.ToInt32(sId), ids, type))  //+增加嵌入类型
                {
                    EchoError(mgr);
                }

            }
            return Api();
        }

        private ApiResult CancelRelDoc(string sId, string sType, string ids)
        {
            var mgr = new cRelaMgr();
            mgr.Connect(st, "", "");
            if (sType == "rc")
            {
                if (!mgr.DeleteDocForRc(sId, ids))
                {
                    return Api(-1, mgr.ErrDescription);
                }
            }
            else
            {
                if (!mgr.DeleteDocForDoc(ConvertHelper.ToInt32(sId), ids))
                {
                    return Api(-1, mgr.ErrDescription);
                }
            }
            return Api();
        }

        private ApiResult Depend(string sId, string sType, string ids)
        {
            var mgr = new cRelaMgr();
            mgr.Connect(st, "", "");
            // Dependencies exist only between documents; for a form record the call does nothing
            // and still reports success.
            if (sType == "doc")
            {
                var message = "";
                if (!CanSetDependRela(ConvertHelper.ToInt32(sId), ids, ref message))
                    return Api(-1, message);
                if (!mgr.setDependedForDoc(ConvertHelper.ToInt32(sId), ids))
                {
                    EchoError(mgr);
                }
            }
            return Api();
        }
        private ApiResult UnDepend(string sId, string sType, string ids)
        {
            var mgr = new cRelaMgr();
            mgr.Connect(st, "", "");
            if (sType == "doc")
            {
                if (!mgr.DeleteDependedForDoc(ConvertHelper.ToInt32(sId), ids))
                {
                    EchoError(mgr);
                }
            }
            return Api();
        }

        private ApiResult GetRelDocList(string sId, string sType, string pathId)
        {
            var docRepo = new ESDmDocRepo(st);
            // Groups the related documents by key. "" holds the linked documents (the only group
            // for a form record), "-->" holds GetAllBeDepended and "<--" holds GetAllDepend. A
            // document in several groups appears once in each.
            var dic = new Dictionary<string, List<ESDmDoc>>();
            var docs = new ESDmDocs();
            if (sType == "rc")
            {
                docs = docRepo.GetAllLinkToRc(sId, getDocLocalInfo, pathId);
                if (docs == null)
                {
                    return Api(-1, docRepo.ErrDescription);
                }
                dic.Add("", new List<ESDmDoc>(docs));
            }
            else
            {
                docs = docRepo.GetAllBeLinked(ConvertHelper.ToInt32(sId), getDocLocalInfo, pathId);
                if (docs == null)
                {
                    return Api(-1, docRepo.ErrDescription);
                }
                dic.Add("", new List<ESDmDoc>(docs));//文档关联文档
                docs = docRepo.GetAllBeDepended(ConvertHelper.ToInt32(sId), getDocLocalInfo, pathId);
                if (docs == null)
                {
                    return Api(-1, docRepo.ErrDescription);
                }
                dic.Add("-->", new List<ESDmDoc>(docs));
                docs = docRepo.GetAllDepend(ConvertHelper.ToInt32(sId), getDocLocalInfo, pathId);
                if (docs == null)
                {
                    return Api(-1, docRepo.ErrDescription);
                }
                dic.Add("<--", new List<ESDmDoc>(docs));
            }
            var list = new List<object>();
            var onlineRepo = new ESDmOnlineRepo(st);
            var hasOneOnlineRepoEnable = onlineRepo.HasEnableOne();


            var mapFolderUseAuth = new Dictionary<int, ESDmFolderUseAuth>();
            var fRepo = new ESDmFolderRepo(st);
            ESDmFolderUseAuth docFolderUseAuth;
            foreach (var item in dic.Keys)
            {
                foreach (var doc in dic[item])
                {
                    docFolderUseAuth = null;
                    if (!mapFolderUseAuth.ContainsKey(doc.FolderId))
                    {
                        docFolderUseAuth = new ESDmFolderUseAuth();
                        fRepo.GetUseAuth(ref docFolderUseAuth, st.loginInfo.userId, doc.FolderId);
                        mapFolderUseAuth.Add(doc.FolderId, docFolderUseAuth);
                    }
                    docFolderUseAuth = mapFolderUseAuth[doc.FolderId];
                    // Every row gets its flags from its own folder's cached rights.
                    var docAuth = GetDocAuth(doc, docFolderUseAuth.c, docFolderUseAuth.u,
                        docFolderUseAuth.d, docFolderUseAuth.m, docFolderUseAuth.saveAs);

                    list.Add(new
                    {
                        key = doc.DocId,
                        groupName = item,
                        docName = doc.DocName,
                        filenameUser = doc.FilenameUser,
                        version = "",
                        revision = doc.Revision,
                        state = doc.State != 1 ? "" :
                            doc.CheckoutById != st.loginInfo.userId ? Util.GetString(mRm, "R84078", "他人签出") : !docAuth.CanCheckIn ?
                       Util.GetString(mRm, "R84055", "签出") : Util.GetString(mRm, "R84056", "本人本机签出"),
                        opTime = doc.OperateTime,
                        pathName = doc.PathName,
                        showIcon = item == "",
                        showCol = item == "-->",
                        createByName = doc.CreatorName,
                        checkOut = docAuth.CanCancelCheckOut,
                        checkIn = docAuth.CanCheckIn,
                        signOut = docAuth.CanCheckOut,
                        rename = docAuth.CanRename,
                        saveAs = docAuth.CanSaveAs,
                        r = docFolderUseAuth.r,
                        onlineR = docFolderUseAuth.onlineR,
                        auth = docAuth.ToAuthString(),
                        docId = doc.DocId,
                        fileName = doc.FilenameUser,
                        fileSize = doc.FileSizeSpec,
                        caxDocType = CstCaxDocType[doc.CaxDocType],
                        docSubTypeName = !docAuth.CanCheckIn ? doc.State == 0 ? "" : mRm.GetString("R84055") : mRm.GetString("R84056"),
                        docVersion = doc.Version,
                        lastUpTime = doc.OperateTime.ToString(),
                        checkOutUserName = doc.CheckoutByName,
                        operatorName = "",
                        createDate = doc.CreateTime.ToString(),
                        lastOpUname = doc.OperatorName
                    });
                }
            }
            return Api(new
            {
                list = list,
                showOnlineBtn = hasOneOnlineRepoEnable,
                loginType = st.loginInfo.loginType
            });
        }

        [ActionName("OpRelDoc")]
        [HttpGet]
        public ApiResult OpRelDoc()
        {
            string action = Request["action"];
            // The subject is a document when docId is present and a form record (rcid) otherwise.
            string sId = Request["docId"];
            string sType = "doc";
            // Leading and trailing commas are trimmed from ids before validation.
            string ids = Request["ids"] == null ? "" : Request["ids"].Trim(',');
            if (string.IsNullOrWhiteSpace(sId))
            {
                sId = Request["rcid"];
                sType = "rc";
                if (string.IsNullOrWhiteSpace(sId))
                {
                    return Api(-1, mRm.GetString("R84054"));
                }
            }

            if (!string.IsNullOrWhiteSpace(action))
            {
                //检查是否锁定
                var isLocked = (sType == "rc") ? IsRepCaseLocked(sId) : false;
                // A locked form record answers with an empty success and makes no change.
                if (isLocked)
                {
                    return Api();
                }
                //只能是数字
                if (!System.Text.RegularExpressions.Regex.IsMatch(sId, @"^[\drc]+$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    || !System.Text.RegularExpressions.Regex.IsMatch(ids, @"^[\d,]+$"))
                {
                    return Api(-1, mRm.GetString("R84054"));
                }
                // add, delete, dep and undep change links and return their result. Any other or
                // missing action falls through to listing the related documents under pathId.
                switch (action)
                {
                    case "add":
                        return AddRelDoc(sId, sType, ids, ConvertHelper.ToInt32(Request["type"])); //+增加嵌入类型
                    case "delete":
                        return CancelRelDoc(sId, sType, ids);
                    case "dep":
                        return Depend(sId, sType, ids);
                    case "undep":
                        return UnDepend(sId, sType, ids);
                }
            }
            var path = Request["pathId"];
            return GetRelDocList(sId, sType, path);
        }

        [ActionName("GetRelaDocFolders")]
        [HttpGet]
        public ApiResult GetRelaDocFolders()
        {
            // Builds the folder nodes along the paths of the folders holding related documents.
            string docId = Request["docId"];
            string sType = "doc";
            if (string.IsNullOrWhiteSpace(docId))
            {
                docId = Request["rcid"];
                sType = "rc";
                if (string.IsNullOrWhiteSpace(docId))
                {
                    return Api(-1, mRm.GetString("R84054"));
                }
            }

            var docRepo = new ESDmDocRepo(st);
            var fs = docRepo.GetRelaDocFolders(sType, docId);
            if (fs == null)
                return Api(-1, docRepo.ErrDescription);
            var fRepoData = new ESDmFolders();
            if (fs.Count > 0)
            {
                string[] path = null;
                string[] pathName = null;
                string pathIDStr = "";
                string folderName = "";
                string pPathIDStr = "0";

                var pathSplit = st.dbmsType != CLDBCommon.DBMSTypes.MSSQL ? '.' : '/';
                foreach (var fs1 in fs)
                {
                    // Worked example: PathId "/1/5/9/" splits to ["","1","5","9",""]. For j=1..3
                    // the nodes are "/1/", "/1/5/" and "/1/5/9/", each parented by the previous
                    // one, the first by "0", and named from PathName segment j-1.
                    path = fs1.PathId.Split(pathSplit);
                    pathName = fs1.PathName.Split('\\');
                    pathIDStr = "";
                    pPathIDStr = "0";
                    for (int j = 1; j < path.Length - 1; j++)
                    {
                        if (pathIDStr == "")
                            pathIDStr = pathSplit + path[j] + pathSplit;
                        else
                            pathIDStr = pathIDStr + path[j] + pathSplit;
                        folderName = pathName[j - 1];
                        // Nodes are keyed by path id, so a prefix shared by several folders is
                        // added once, and its FolderId is copied from the folder that added it
                        // first.
                        if (!fRepoData.ContainsKey(pathIDStr))
                        {
                            var folder = new ESDmFolder
                            {
                                PathId = pathIDStr,
                                FolderId = fs1.FolderId,
                                FolderName = folderName,
                                ParentPathId = pPathIDStr,
                                RepositoryId = fs1.RepositoryId,
                            };
                            fRepoData.Add(folder.PathId, folder, 0);
                        }
                        pPathIDStr = pathIDStr;
                    }
                }
            }
            var selector = from o in fRepoData
                           select new
                           {
                               pathId = o.PathId,
                               fid = o.FolderId,
                               folderName = o.FolderName,
                               parentPathId = o.ParentPathId,
                               repid = o.RepositoryId
                           };
            return Api(new
            {
                folders = selector,
                loginType = st.loginInfo.loginType
            });
        }

        [ActionName("GetRepo")]
        [HttpGet]
        public ApiResult GetRepo(int repoId)
        {
            var repo = new ESDmRepository(st);
            var rep = new ESDm();
            // With repoId 0 or less, a blank repository record is filled with the file statistics
            // the repository reports for that id.
            if (repoId > 0)
            {
                rep = repo.GetOne(repoId, false);
                if (rep == null)
                {
                    return Api(-1, repo.ErrDescription);
                }
            }
            var totalBytes = (long)0;
            var totalFile = 0;
            var fSize = "";
            repo.GetFilesInfo(repoId, ref totalBytes, ref totalFile, ref fSize);
            rep.FileNum = totalFile;
            rep.FileSize = fSize;
            return Api(ToObj(rep));
        }

        private object ToObj(ESDm rep)
        {
            return new
            {
                repid = rep.RepositoryId,
                server = rep.Server,
                port = rep.Port,
                fsize = rep.FileSize,
                fnum = rep.FileNum,
                name = rep.Name,
                wuser = rep.WinUser,
                pwd = new string('*', rep.WinUserPwdDecrypted.Length),//解密后的密码
                desc = rep.RepositoryDesc,
                hp = rep.HistoryPart,
                hr = rep.HistoryRecords,
                phypath = rep.Phypath,
                ctf = rep.ClearTempFile,
                fid = rep.FolderId 
            };

        }
        [ActionName("SaveRepo")]
        [HttpPost]
        public ApiResult SaveRepo(int repoId, string server, string name, string repositoryDesc, int port, string phypath, int historyPart, int historyRecords, bool clearTempFile, string winUser, string winUserPwdDecrypted)
        {
            var repo = new ESDmRepository(st);
            var rep = new ESDm();
            if (repoId > 0)
            {
                rep = repo.GetOne(repoId, false);
                if (rep == null)
                {
                    return Api(-1, repo.ErrDescription);
                }
            }
           // Most fields come from the raw request values rather than the bound parameters.
           rep.Name = ConvertHelper.ToString(Request["name"]).Trim();
            rep.RepositoryDesc = ConvertHelper.ToString(Request["repositoryDesc"]);
            rep.Server = server.ToLower() == "localhost" || server.ToLower() == "127.0.0.1" ? Dns.GetHostName() : server;
            rep.Port = ConvertHelper.ToInt32(Request["port"]);
            rep.Phypath = ConvertHelper.ToString(Request["phypath"]);
            rep.CreatorId = st.loginInfo.userId;
            rep.CreatorName = st.loginInfo.userName;
            rep.WinUser = ConvertHelper.ToString(Request["WinUser"]).Trim();
            rep.WinUserPwd = repo.EncrpytWinUserPwd(ConvertHelper.ToString(Request["winUserPwdDecrypted"]).Trim());
            // HistoryAll true stores HistoryPart 0 and leaves HistoryRecords unchanged; otherwise
            // HistoryPart is 1 and HistoryRecords is read from the request.
            rep.HistoryPart = ConvertHelper.ToBoolean(Request["HistoryAll"]) != true ? 1 : 0;
            if (rep.HistoryPart != 0)
                rep.HistoryRecords = ConvertHelper.ToInt32(Request["HistoryRecords"]);
            rep.ClearTempFile = ConvertHelper.ToBoolean(Request["ClearTempFile"]);
            if (!repo.Save(rep))
            {
                // Error 10061 is returned under its own code, with a message built from the server
                // name and the port.
                if (repo.ErrNumber == 10061)
                {
                    return Api(10061, rep.Server + mRm.GetString("R84193").Replace("@", rep.Port.ToString()));
                }
                return Api(-1, repo.ErrDescription);
            }
            return Api(ToObj(rep));
        }
        [ActionName("GetDMFolder")]
        [HttpGet]
        public ApiResult GetDMFolder(int fid = 0)
       {
            var fRepo = new ESDmFolderRepo(st);
            var folder = fRepo.GetOne(fid);
            if (folder == null)
            {
                return Api(-1, fRepo.ErrDescription);
            }
            var onlineRepo = new ESDmOnlineRepo(st);
            var hasOneOnlineRepoEnable = onlineRepo.HasEnableOne();

            // Returns the folder with the user's effective rights and its stored access list, plus
            // the parent's stored list so the client can show inherited entries. A root folder
            // gets an empty parent object.
            var auth = new ESDmFolderUseAuth(false,false,false,false,false,false,false);
            if (!fRepo.GetUseAuth(ref auth, thisConn.m_stateForEsCore3.loginInfo.userId, fid))
                return Api(-1, fRepo.ErrDescription);
                folder.UseAuth = auth;

            var certainAuth = fRepo.GetAuthOnDesign(fid);
            if (certainAuth == null)
            {
                return Api(-1, fRepo.ErrDescription);
            }
            folder.Auth = certainAuth;
            //父亲节点
            ESDmFolder parent_folder = new ESDmFolder();
            if (folder.ParentFolderId > 0)
            {
                parent_folder = fRepo.GetOne(folder.ParentFolderId);
                if (parent_folder == null)
                {
                    return Api(-1, fRepo.ErrDescription);
                }
                var parentAuth = fRepo.GetAuthOnDesign(folder.ParentFolderId);
                if (parentAuth == null)
                {
                    return Api(-1, fRepo.ErrDescription);
                }
                parent_folder.Auth = parentAuth;
            }


            return Api(new { folder = ToObj(folder), parentFolder = ToObj(parent_folder)
                , showOnlineBtn = hasOneOnlineRepoEnable
            });
        }
        [ActionName("SaveDMFolderAcl")]
        [HttpPost]
        public ApiResult SaveDMFolderAcl(int fid, bool isInheritance)
        {
            // The posted access list is applied unless isInheritance is set; in that case the
            // stored list is cleared and the folder inherits from its parent.
            var auth = ConvertHelper.ToJsonObj<ESDmAuths>(Request["auth"]);
            var fRepo = new ESDmFolderRepo(st);
            var folder = fRepo.GetOne(fid);
            if (folder == null)
            {
                return Api(-1, fRepo.ErrDescription);
            }
            folder.Auth = new ESDmAuths();
            if (!isInheritance)
            {
                foreach (var acl in auth)
                {
                    // Entries with UserOrRole 2 are skipped; UserOrRole 1 means a user and any
                    // other value a role.
                    if (acl.UserOrRole != 2) //deleted
                    {
                        var newAcl = new ESDmAuth();
                        newAcl.UserOrRole = acl.UserOrRole;
                        newAcl.UserId = acl.UserId;
                        newAcl.UserName = acl.UserName;
                        newAcl.RoleId = acl.RoleId;
                        newAcl.RoleName = acl.RoleName;
                        newAcl.DeptIds = acl.DeptIds;
                        // A non-empty DeptIds limits the entry to those departments; an empty one
                        // covers all departments.
                        newAcl.DeptScope = newAcl.DeptIds != "" ? (int)ESEnumAciDeptScope.SpecDept : (int)ESEnumAciDeptScope.AllDept;
                        newAcl.R = acl.R;
                        newAcl.C = acl.C;
                        newAcl.U = acl.U;
                        newAcl.D = acl.D;
                        newAcl.SaveAs = acl.SaveAs;
                        newAcl.OnlineR = acl.OnlineR;
                        // A second entry with the same subject and department set is refused; for
                        // example two entries for role 7 with the same DeptIds share the key
                        // "R|7|...".
                        if (folder.Auth.ContainsKey((newAcl.UserOrRole != 1 ? "R" : "U") + "|" + (newAcl.UserOrRole != 1 ? newAcl.RoleId : newAcl.UserId) + "|" + newAcl.DeptIds))
                        {
                            return Api(-1, mRm.GetString("R84191").Replace("@", newAcl.RoleName));
                        }
                        folder.Auth.Add(newAcl);
                    }
                }
            }
            folder.Inherit_Super = isInheritance ? 1 : 0;
            folder.Auth.isInheritance = folder.Inherit_Super == 1;
            if (!fRepo.SaveAuth(folder.FolderId, folder.Auth))
            {
                return Api(-1, fRepo.ErrDescription);
            }
            return Api(ToObj(folder));
        }
        /// <summary>
        /// hasLink carries the inherit flag, Auth carries the user's effective rights and auth
        /// carries the stored access list.
        /// </summary>
        private object ToObj(ESDmFolder t)
        {
            return new
            {
                folderId = t.FolderId,
                folderName = t.FolderName,
                hasLink = t.Inherit_Super,
                isRoot = t.isRoot,
                key = t.Key,
                parentFolderId = t.ParentFolderId,
                parentFolderName = t.ParentFolderName,
                parentPathId = t.ParentPathId,
                parentPathName = t.ParentPathName,
                pathId = t.PathId,
                pathName = t.PathName,
                repositoryId = t.RepositoryId,
                repositoryName = t.RepositoryName,
                Auth = new { c = t.UseAuth.c, r = t.UseAuth.r, m = t.UseAuth.m, d = t.UseAuth.d, u = t.UseAuth.u, saveAs = t.UseAuth.saveAs, onlineR = t.UseAuth.onlineR },
                isInheritance = t.Auth.isInheritance, auth = t.Auth
            };
        }

        [ActionName("GetRepoAdmin")]
        [HttpGet]
        public ApiResult GetRepoAdmin(int repoId)
        {
            var userRepo = new ESUserRepo();
            userRepo.Connect(st, "", "");
            // The candidates are the users listed under "Doc Admin"; admin is the current
            // manager's id and offer is the caller's id.
            var users = userRepo.GetList("Doc Admin", 0, -1, "", false, "", false, 0, false, true, false);
            if (users == null)
            {
                EchoError(userRepo);
            }
            var userId = "";
            var userName = "";

            var repo = new ESDmRepository(st);
            var rep = repo.GetOne(repoId, false);
            if (rep == null)
            {
                return Api(-1, repo.ErrDescription);
            }
            if (!repo.GetManager(rep.RepositoryId, ref userId, ref userName))
            {
                return Api(-1, repo.ErrDescription);
            }
            return Api(
                new
                {
                    users = from u in users
                            select new
                            {
                                value = u.Id,
                                text = u.Name
                            },
                    admin = userId,
                    offer = st.loginInfo.userId
                }
            );
        }

        [ActionName("SetRepoAdmin")]
        [HttpPost]
        public ApiResult SetRepoAdmin(int repoId, string userIds)
        {
            // userIds replaces the manager setting of the repository.
            var repo = new ESDmRepository(st);
            var rep = repo.GetOne(repoId, false);
            if (rep == null)
            {
                return Api(-1, repo.ErrDescription);
            }
            if (!repo.SaveManager(rep.RepositoryId, userIds))
            {
                return Api(-1, repo.ErrDescription);
            }
            return Api();
        }

        [ActionName("BackUp")]
        [HttpPost]
        public ApiResult BackUp(int repoId, string winUser, string winUserPwdDecrypted, string phyPath)
        {
            var repo = new ESDmRepository(st);
            var rep = new ESDm();
            // With repoId 0 or less the backup uses a blank repository record.
            if (repoId > 0)
            {
                rep = repo.GetOne(repoId, false);
                if (rep == null)
                {
                    return Api(-1, repo.ErrDescription);
                }
            }
            if (!repo.BackUp(rep.RepositoryId, rep.Server, rep.Port, winUser, repo.EncrpytWinUserPwd(winUserPwdDecrypted), phyPath,true))
            {
                return Api(-1, repo.ErrDescription);
            }
            return Api();
        }

        [ActionName("Transfer")]
        [HttpPost]
        public ApiResult Transfer(int repoId, string name, string desc, string server, int port, string winUser, string winUserPwdDecrypted, string phyPath, bool chkCopy)
        {
            var repo = new ESDmRepository(st);
            // Moves a repository to another server or path. It can optionally copy the files
            // first, and then saves the new location.
            var winUserPwd = repo.EncrpytWinUserPwd(winUserPwdDecrypted);
            var rep = new ESDm();
            if (repoId > 0)
            {
                rep = repo.GetOne(repoId, false);
                if (rep == null)
                {
                    return Api(-1, repo.ErrDescription);
                }
            }

            var hostName = Dns.GetHostName();
            var myIPAddress = "";
            foreach (IPAddress item in Dns.GetHostEntry(hostName).AddressList)
            {
                // Collects this machine's addresses as a comma-separated list.
                Pubfunc.f_appItemToList(new IPAddress(item.GetAddressBytes()).ToString(), ref myIPAddress, ",");
            }
            var type = 0;
            bool sameSvr = false;
            // The later tests override the earlier ones: 1 when the server name is unchanged, 2
            // when the new server is this machine, 3 when the current server is this machine. If
            // both are this machine, type ends as 3.
            if (server == rep.Server)
            {
                type = 1;
                sameSvr = true;
            }
            if (Pubfunc.ItemExists(server, myIPAddress, ",") || server == hostName)
            {
                type = 2;
                sameSvr = true;
            }
            if (Pubfunc.ItemExists(rep.Server, myIPAddress, ",") || rep.Server == hostName)
            {
                type = 3;
                sameSvr = true;
            }

            // When neither side matches, no copy is made and only the repository record changes.
            if (!sameSvr)
            {
                chkCopy = false;
            }

            if (rep.Name != name) rep.Name = name;
            rep.RepositoryDesc = desc;
            rep.Server = server;
            rep.Port = port;
            rep.Phypath = phyPath;
            rep.WinUser = winUser;
            rep.WinUserPwd = winUserPwd;
            // The new physical path is validated before any copy and before saving.
            if (!repo.CheckPhypathIsValid(rep))
            {
                return Api(-1, repo.ErrDescription);
            }

            if (chkCopy)
            {
                if (type == 1)
                {
                    if (!repo.CopyOnRemote(repoId, server, port, winUser, winUserPwd, phyPath, true))
                    {
                        return Api(-1, repo.ErrDescription);
                    }
                }
                else if (type == 2)
                {
                    if (!repo.CopyLocal(repoId, server, port, phyPath, true))
                    {
                        return Api(-1, repo.ErrDescription);
                    }
                }
                else if (type == 3)
                {
                    if (!repo.UploadFromLocal(repoId, server, port, winUser, winUserPwd, phyPath, true))
                    {
                        return Api(-1, repo.ErrDescription);
                    }
                }
            }
            if (!repo.SaveTransfer(rep))
            {
                return Api(-1, repo.ErrDescription);
            }

            return Api();
        }

        [ActionName("UpdatePwd")]
        [HttpPost]
        public ApiResult UpdatePwd(string winUserPwd)
        {
            var repo = new ESDmRepository(st);
            // Stores the newly encrypted Windows user password through repo.UpdatePwd.
            if (!repo.UpdatePwd(repo.EncrpytWinUserPwd(winUserPwd)))
            {
                return Api(-1, repo.ErrDescription);
            }
            return Api();
        }
        [ActionName("CheckEditRela")]
        [HttpGet]
        public ApiResult CheckEditRela(string rcId)
        {
            // Decides whether the caller may read (r) and change (w) the documents linked to a
            // form record.
            var repo = new cRepCaseRepo();
            repo.Connect(st, "", "");
            var rc = repo.GetOne(rcId);
            if (rc == null)
            {
                EchoError(repo);
            }
            // A locked record allows neither.
            if (rc.Locked == true)
            {
                return Api(new { r = false,w = false});
            }
            // System administrators and users flagged as document administrators get both.
            var flag = st.loginInfo.isAdmin;
            if (!flag)
            {
                
                var userRepo = new ESUserRepo();
                userRepo.Connect(st, "", "");
                var user = userRepo.GetOne(st.loginInfo.userId, null, true, false, false, false, null);
                flag = user.IsDocAdmin;
            }
            //管理员
            if (flag)
                return Api(new { r = true, w = true });

            //非管理员
            var acmGrp = new cACMgr();
            acmGrp.Connect(st, "", "", "");
            cUserTmpAcl curTmpAcl = null;
            if (!acmGrp.UserTmpAcl(st.loginInfo.userId, rc.RtId, ref curTmpAcl))
            {
                return Api(acmGrp.ErrNumber, acmGrp.ErrDescription);
            }
            // Other users need the template's relaDoc right even to read.
            if (!curTmpAcl.relaDoc)
            {
                return Api(new { r = false, w = false});
            }
            var tmpRepo = new cTmpRepo();
            tmpRepo.Connect(st, "", "");
            var tmp = tmpRepo.GetOne(rc.RtId);
            // Writing is open to all when the template sets neither self-delete nor admin-delete.
            // With self-delete set, only the record's filler may write. With admin-delete only,
            // other users may not write.
            var selfDel = !tmp.Prop.RelDocSelfDel && !tmp.Prop.RelDocAdminDel;
            if (tmp.Prop.RelDocSelfDel && rc.Filler.UserId == st.loginInfo.userId)
            {
                selfDel = true;
            }
            return Api(new { r = true, w = selfDel });
        }
        /// <summary>
        /// 基线
        /// </summary>
        [ActionName("GetBaselines")]
        [HttpGet]
        public ApiResult GetBaselines(int repId)
        {
            // Lists the baselines of repository repId.
            var repo = new ESDmBaseLineRepo();
            
            repo.Connect(st);
            
            var bases = repo.GetAll(repId);
            if (bases == null)
            {
                EchoError(repo);
            }
            var selector = from b in bases
                           select new
                           {
                               id = b.BaseLineId,
                               name = b.BaseLineName,
                               desc = b.Description,
                               createTime = b.CreateTime
                           };
            return Api(new { data = selector });
        }

        [ActionName("CreateBaseline")]
        [HttpPost]
        public ApiResult CreateBaseline(int repId,string name,string desc)
        {
            var repo = new ESDmBaseLineRepo(st);
            // Records a new baseline of repository repId under the given name and description.
            var base1 = new ESDmBaseLine
            {
                RepositoryId =  repId,
                Description = desc,
                BaseLineName = name
            };
            if (!repo.CreateBaseLine(base1))
            {
                EchoError(repo);
            }
            return Api();
        }

        [ActionName("DeleteBaseline")]
        [HttpPost]
        public ApiResult DeleteBaseline(int id)
        {
            var repo = new ESDmBaseLineRepo(st); 
            if (!repo.Delete(id))
            {
                EchoError(repo);
            }
            return Api();
        }

        [ActionName("GetBaselineDocs")]
        [HttpGet]
        public ApiResult GetBaselineDocs(int id)
        {
            // Lists the documents recorded in baseline id.
            var repo = new ESDmDocRepo(st);
            var docs = repo.GetAll(id);
            if (docs == null)
            {
                EchoError(repo);
            }
            var selector = from d in docs
                           select new
                           {
                               docName = d.DocName,
                               filenameUser = d.FilenameUser,
                               caxDocType = d.CaxDocType,
                               state = d.State,
                               version = d.Version,
                               operateTime = d.OperateTime
                           };
            return Api(new { data = selector });
        }

        /// <summary>
        /// Downloads every document of baseline id over NFS into tmpPath and zips the tree into
        /// tmpPath + ".zip". It returns the display name "&lt;repository&gt;-&lt;baseline&gt;.zip"
        /// and reports progress through proc.
        /// </summary>
        private string MakeBaselineDocs(int id,string tk,string tmpPath, Action<int> proc=null) {
            var bLineRepo = new ESDmBaseLineRepo(st);
            var bLine = bLineRepo.GetOne(id);
            if (!Directory.Exists(tmpPath))
                Directory.CreateDirectory(tmpPath);
            if (bLine == null)
            {
                EchoError(bLineRepo);
            }
            var repRepo = new ESDmRepository(st);
            var rep = repRepo.GetOne(bLine.RepositoryId, false);
            if (rep == null)
            {
                EchoError(repRepo);
            }
            int total = 0;
            string gdsMedia = string.Format("{0}-{1}.zip", rep.Name, bLine.BaseLineName);
            var VItemRepo = new ESDmDocRepo(st);
            var VItems = VItemRepo.GetAll(id);
            if (VItems == null)
            {
                EchoError(VItemRepo);
            }
            var nfs = new NfsWrapper();
            nfs.Connect(st);
            if (VItems != null && VItems.Count > 0)
            {
                foreach (var item in VItems)
                {
                    total += 1;
                    //标识文件的实际名称
                    string tmpFn = Pubfunc.RealFileName(item.CaxDocType, tmpPath, item.FilenameUser);
                    string path = Extensions.PathCombine(rep.Phypath, item.RelativePhyPath.Split('\\'));
                    string saveFile = tmpPath + Path.DirectorySeparatorChar + item.PathName;
                    // Each file is saved under the document's PathName beneath tmpPath, using the
                    // real file name for its type.
                    if (!nfs.DownFile(rep.Server, (short)rep.Port, rep.WinUser, rep.WinUserPwd
                           , path, saveFile, tmpFn))
                    {
                        EchoError(nfs.errNumber, nfs.errDescription);
                    }
                    // Downloading covers progress 0..90; for example the 3rd of 10 documents
                    // reports 27.
                    proc(90 * total / VItems.Count);

                }
            }
            proc(90); //进度。

            //压缩文件
            var files = Directory.GetFiles(tmpPath, "*", SearchOption.AllDirectories);
            ZipFile zipFile = ZipFile.Create(tmpPath + ".zip");
            zipFile.BeginUpdate();
            total = 0;
            foreach (var file in files)
            {
                // Entry names are relative to tmpPath and are stored uncompressed; zipping covers
                // progress 90..99.
                var entryName = file.Replace(tmpPath + Path.DirectorySeparatorChar, "");
                zipFile.Add(new MSDataSource(new FileStream(file, FileMode.Open)), entryName, CompressionMethod.Stored);
                total += 1;
                proc(90 + 9 * total / files.Length);

            }
            zipFile.CommitUpdate();
            zipFile.Close();
            try
            {
                // Removing the temporary tree is best-effort; the zip is already complete.
                Directory.Delete(tmpPath, true);
            }
            catch { }
            proc(100); //进度。
            return gdsMedia;
        }

        [ActionName("DownloadBaseline")]
        [HttpGet]
		public ApiResult DownloadBaseline(int id, string tk="") {

            // A token whose cache entry exists without an error returns that entry's status,
            // whether it is finished or still in progress. A missing or failed entry starts a new
            // build.
            if (!string.IsNullOrEmpty(tk))
            {
                var cache = Cache.Get<Models.CacheFile>(tk);
                if (cache != null && string.IsNullOrEmpty(cache.Error))
                    return Api(Util.FileResult(Cache, tk));
            }

            // The new token is "t" plus the current ticks, and it also names the temporary folder.
            tk = "t" + DateTime.Now.Ticks;
            
            string tmpPath = st.loginInfo.workDir + Path.DirectorySeparatorChar + tk;
            var wait = new ManualResetEvent(false);
            var proc = new Action(() =>
            {
                try
                {
                    var fullFileName = MakeBaselineDocs(id, tk, tmpPath
                        , (i) => { Util.SaveFile(Cache, null, "", "", tk, i, "", "", ""); });
                    Util.SaveFile(Cache, null, fullFileName, "application/zip", tk, 100, "", "", tmpPath + ".zip");
                    wait.Set();
                }
                catch (Exception ex)
                {
                    // A failure is stored with progress -1 and its message for the polling client.
                    Util.SaveFile(Cache, null, "", "", tk, -1, "", ex.Message, "");
                    wait.Set();
                }
            });
            // Progress 0 is stored before the thread starts, so a poll never finds the token
            // missing.
            Util.SaveFile(Cache, null, "", "", tk, 0, "", "", "");
            Thread t = new Thread(new ThreadStart(proc));
            t.Start();
            // Waits up to two seconds, so a small job can finish within this request; otherwise
            // the client keeps polling with tk.
            wait.WaitOne(2000, false);

            return Api(Util.FileResult(Cache,tk));
		}

        [ActionName("SaveAs")]
        [HttpPost]
        public ApiResult SaveAs(List<int> ids, string tk = "", bool forMb = false, int ver = -1) {
            // Token handling matches DownloadBaseline.
            if (!string.IsNullOrEmpty(tk))
            {
                var cache = Cache.Get<Models.CacheFile>(tk);
                if (cache != null && string.IsNullOrEmpty(cache.Error))
                    return Api(Util.FileResult(Cache, tk));
            }

            tk = "t" + DateTime.Now.Ticks;

            var wait = new ManualResetEvent(false);
            var proc = new Action(() =>
            {
                try
                {
                    //zip
                    if (ver == -1)
                    {
                        // With ver -1 every listed document's current revision is zipped into
                        // <token>.zip in the work directory.
                        var fileName = st.loginInfo.workDir + Path.DirectorySeparatorChar + tk + ".zip";
                        using (ZipFile zipFile = ZipFile.Create(fileName))
                        {
                            zipFile.BeginUpdate();
                            int total = 0;
                            List<string> files = new List<string>();
                            var repo = new ESDmDocRepo(st);
                            foreach (var id in ids)
                            {
                                //文档信息 当前    
                                var doc = repo.GetOne(id, true);
                                if (doc == null)
                                    EchoError(repo);
                                var auth = GetDmDocAuth(doc);
                                // A missing saveAs right throws, and the exception is stored as
                                // the token's error.
                                if (!auth.saveAs)
                                    throw new FileNotFoundException();
                                var fn = "";
                                if (!System.IO.File.Exists(doc.LocalPath) || doc.Revision != doc.LocalRevision)
                                {
                                    if (!repo.DownLoad(doc, GetWorkDir(), true, false))
                                        EchoError(repo);
                                }

                                fn = doc.LocalPath;
                                var fileNameUser = Path.GetFileName(fn);
                                // Repeated names are suffixed: "a.txt" again becomes "a.txt(1)",
                                // and if that name is taken too, "a.txt(2)".
                                if (files.Contains(fileNameUser))
                                {
                                    int n = 1; //重复文件，进行重命名
                                    while (files.Contains(fileNameUser + "(" + n + ")"))
                                    {
                                        n++;
                                    }
                                    fileNameUser = fileNameUser + "(" + n + ")";
                                }
                                files.Add(fileNameUser);
                                zipFile.Add(new MSDataSource(new FileStream(fn, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)), fileNameUser, CompressionMethod.Stored);

                                total += 1;
                                // Progress is 100*done/(count+1), so 3 documents report 25, 50 and
                                // 75, and 100 is stored only when the zip is finished.
                                Util.SaveFile(Cache, null, "", "", tk, 100 * total / (ids.Count + 1), "", "", "");
                            }
                            zipFile.CommitUpdate();
                            zipFile.Close();
                        }
                        Util.SaveFile(Cache, null, "docs.zip", "application/zip", tk, 100, "", "", fileName);
                        wait.Set();
                       
                    }
                    else {
                        // With a specific ver, only the first id is used, and that version is
                        // served as a single file.
                        var repo = new ESDmDocRepo(st);
                        var doc = repo.GetOne(ids[0], false);
                        if (doc == null)
                            EchoError(repo);
                        var auth = GetDmDocAuth(doc);
                        if (!auth.saveAs)
                            throw new FileNotFoundException();
                        var fn = "";
                        if (!repo.DownloadFile(doc.DocId, ver, GetWorkDir()))
                            EchoError(repo);
                        fn = GetWorkDir() + Path.DirectorySeparatorChar + doc.FilenameUser;
                        Util.SaveFile(Cache, null, Path.GetFileName(fn), "application/octet-stream", tk, 100, "", "", fn);
                        wait.Set();
                    }
                }
                catch (Exception ex)
                {
                    Util.SaveFile(Cache, null, "", "", tk, -1, "", ex.Message, "");
                    wait.Set();
                }
            });
            Util.SaveFile(Cache, null, "", "", tk, 0, "", "", "");
            Thread t = new Thread(new ThreadStart(proc));
            t.Start();
            wait.WaitOne(2000, false);
            // The mobile client also gets a URL made from the cache prefix and the token.
            if (forMb)
                return Api(Util.Mixin(Util.FileResult(Cache, tk),
                    new { furl = Cache.Pre + tk }));
            else
                return Api(Util.FileResult(Cache, tk));
        }

        [ActionName("GetDispCols")]
        [HttpGet]
        public ApiResult GetDispCols()
        {
            var repo = new ESDmColSettingRepo(st);
            var cols = repo.GetAll(st.loginInfo.userId);
            if (cols == null)
            {
                EchoError(repo);
            }
            // Returns the user's document-list columns in their saved order.
            var selector1 = from o in cols
                            orderby o.OrderNo
                            select new
                            {
                                key = o.ColKey,
                                name = o.ColName,
                                sorting = o.Sorting,
                                show = o.ShowCol == 1,
                            };

            return Api(new { data = selector1 });
        }
        [ActionName("SaveDispCols")]
        [HttpPost]
        public ApiResult SaveDispCols(List<DmCol> cols)
        {
            var rep = new ESDmColSettingRepo(st);
            var fields = new ESDmColSettings();
            foreach (var col in cols)
            {
                // The order number is the position in the posted list, so the client's order is
                // kept.
                fields.Add(new ESDmColSetting(col.ColKey, st.loginInfo.userId, fields.Count, col.ShowCol ? 1 : 0, col.Sorting));
            }
            if (!rep.Save(st.loginInfo.userId, fields))
            {
                EchoError(rep);
            }
            return Api();
        }
		[ActionName("GetRemoteNfsDisk")]
		[HttpGet]
		public ApiResult GetRemoteNfsDisk(string ip, int port, string winUser, string winUserPwdDecrypted) {
            var nfsCmd = new ClESNfs.NFS_Cmd();
            var xmlMy = new XmlDocument();
            // With no XmlResolver set, the parser does not fetch external resources named in the
            // reply.
            xmlMy.XmlResolver = null;
            var list = new List<object>();
            string clientIp = thisConn.m_stateForEsCore3.server;
            if (string.IsNullOrWhiteSpace(clientIp) || clientIp == "127.0.0.1")
            {
                clientIp = ComputerHelper.GetComputerName();
            }
            var pubRepo = new cESM();
            pubRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            if (nfsCmd.LogIn(clientIp, thisConn.m_stateForEsCore3.port, thisConn.m_stateForEsCore3.getProxyInfo(), "", "system", pubRepo.GetSysPwd()))
            {
                var xmlResult = nfsCmd.ListDisk(ip, port,
                    winUser,
                    string.IsNullOrWhiteSpace(winUserPwdDecrypted) ? "" : new cNFSServer().EncrpytWinUserPwd(winUserPwdDecrypted));
                if (nfsCmd.ErrNumber != 0)
                {
                    // Errors 10060 and 10061 get a message with ip and port, error 42 one with the
                    // port, and any other error its own text. If the login itself fails, an empty
                    // list is returned as success.
                    if (nfsCmd.ErrNumber == 10061 || nfsCmd.ErrNumber == 10060)
                        return Api(-1, string.Format(mRm.GetString("R84194"), ip,port));
                    if (nfsCmd.ErrNumber == 42)
                        return Api(-1, string.Format(mRm.GetString("R84195"), port));
                    return Api(-1, nfsCmd.ErrDesc);
                }
                xmlMy.LoadXml(xmlResult);
                XmlElement xmlDoucment = xmlMy.DocumentElement;
                if (xmlDoucment == null) return Api();
                foreach (XmlElement item in xmlDoucment.ChildNodes)
                {
                    list.Add(new
                    {
                        path = item.GetAttribute("path"),
                        name = item.GetAttribute("name"),
                        freeSpace = item.GetAttribute("freeSpace")
                    });
                }
            }
            return Api(new
            {
                path = list
            });
		}

		[ActionName("GetRemoteNfsPath")]
		[HttpGet]
        public ApiResult GetRemoteNfsPath(string ip, int port, string winUser, string winUserPwdDecrypted, string path, long freeSpace) {
            // Lists the subfolders of path on the remote host, using the same login as
            // GetRemoteNfsDisk.
            var nfsCmd = new ClESNfs.NFS_Cmd();
            var xmlMy = new XmlDocument();
            xmlMy.XmlResolver = null;
            var list = new List<object>();
            string clientIp = thisConn.m_stateForEsCore3.server;
            if (string.IsNullOrWhiteSpace(clientIp) || clientIp == "127.0.0.1")
            {
                clientIp = ComputerHelper.GetComputerName();
            }
            var pubRepo = new cESM();
            pubRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            if (nfsCmd.LogIn(clientIp, thisConn.m_stateForEsCore3.port, thisConn.m_stateForEsCore3.getProxyInfo(), "", "system", pubRepo.GetSysPwd()))
            {
                var xmlResult = nfsCmd.Dir(ip, port, 
                    winUser, 
                    string.IsNullOrWhiteSpace(winUserPwdDecrypted) ? "" : new cNFSServer().EncrpytWinUserPwd(winUserPwdDecrypted), path);
                xmlMy.LoadXml(xmlResult);
                var xmlDoucment = xmlMy.DocumentElement;
                foreach (XmlElement item in xmlDoucment.ChildNodes)
                {
                    // Each entry repeats the freeSpace value sent by the client.
                    list.Add(new
                    {
                        path = item.GetAttribute("path"),
                        name = item.GetAttribute("name"),
                        freeSpace = freeSpace
                    });
                }
            }
            return Api(new
            {
                path = list
            });
        }

		[ActionName("CreateRemoteNfsPath")]
		[HttpPost]
        public ApiResult CreateRemoteNfsPath(string ip, int port, string winUser, string winUserPwdDecrypted, string path, string newPath, string freeSpace) {
            // Creates newPath on the remote host after the same login; if the login fails, success
            // is reported without creating anything.
            var nfsCmd = new ClESNfs.NFS_Cmd();
            var list = new List<object>();
            string clientIp = thisConn.m_stateForEsCore3.server;
            if (string.IsNullOrWhiteSpace(clientIp) || clientIp == "127.0.0.1")
            {
                clientIp = ComputerHelper.GetComputerName();
            }
            var pubRepo = new cESM();
            pubRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            if (nfsCmd.LogIn(clientIp, thisConn.m_stateForEsCore3.port, thisConn.m_stateForEsCore3.getProxyInfo(), "", "system", pubRepo.GetSysPwd()))
            {
                if (!nfsCmd.Mk(ip, port,
                    winUser,
                    string.IsNullOrWhiteSpace(winUserPwdDecrypted) ? "" : new cNFSServer().EncrpytWinUserPwd(winUserPwdDecrypted), newPath))
                {
                    return Api(-1, nfsCmd.ErrDesc);
                }
            }
            return Api();
        }

        [ActionName("UpdateRemoteNfsPath")]
        [HttpPost]
        public ApiResult UpdateRemoteNfsPath(string ip, int port, string winUser, string winUserPwdDecrypted, string path, string oldName, string newName, string freeSpace)
        {
            // Renames oldName to newName on the remote host after the same login.
            var nfsCmd = new ClESNfs.NFS_Cmd();
            var list = new List<object>();
            string clientIp = thisConn.m_stateForEsCore3.server;
            if (string.IsNullOrWhiteSpace(clientIp) || clientIp == "127.0.0.1")
            {
                clientIp = ComputerHelper.GetComputerName();
            }
            var pubRepo = new cESM();
            pubRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            if (nfsCmd.LogIn(clientIp, thisConn.m_stateForEsCore3.port, thisConn.m_stateForEsCore3.getProxyInfo(), "", "system", pubRepo.GetSysPwd()))
            {
                if (!nfsCmd.RenameFolder(ip, port,
                    winUser,
                    string.IsNullOrWhiteSpace(winUserPwdDecrypted) ? "" : new cNFSServer().EncrpytWinUserPwd(winUserPwdDecrypted), oldName, newName))
                {
                    return Api(-1, nfsCmd.ErrDesc);
                }
            }
            return Api();
        }
    }
}
