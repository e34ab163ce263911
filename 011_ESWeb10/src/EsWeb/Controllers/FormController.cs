/*
 * Serves the navigation data the web client needs: object lookup by id, the template menu tree,
 * and the recently used templates list. GetObj either returns a BI link for a built-in BI banner
 * or resolves an object's type and query id. GetTempMenus combines menu items, user filters, outer
 * links, dashboards and work item counts into one tree, plus a map list and the banner's display
 * flags. Each action creates its own repositories and connects them with the shared session state
 * st, and several repository failures are passed to EchoError.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Web;
using System.Web.Http;
using System.Web.Http.ModelBinding;
using EsWeb.Models;
using EsWeb.Utility;
using Fleck;
using ICSharpCode.SharpZipLib.Zip;
using NPOI.HSSF.UserModel;
using NPOI.HSSF.Util;
using NPOI.SS.UserModel;
using Newtonsoft.Json;
using System.Web.Configuration;
using System.Drawing;
using System.Drawing.Imaging;
namespace EsWeb.Controllers
{
    [Auth]
    public partial class FormController : BaseApiController
    {
        /// <summary>
        /// Any bId other than 4 is loaded as a banner first; only a built-in banner named "BI"
        /// short-circuits with b = true and the BI URL carrying the login token. Otherwise the
        /// object is searched among types "1,2,6" by comparing RtId with id as a string, and an
        /// empty Api() is returned when nothing matches.
        /// </summary>
        public ApiResult GetObj(int id, int bId)
        {
            var repo = new cBORepo();
            repo.Connect(st);
            if (bId != 4)
            {
                var bannerrepo = new cESBannerRepo();
                bannerrepo.Connect(st);
                var banner = bannerrepo.GetOne(bId);
                if (banner.BuiltIn && banner.BannerName == "BI")
                {
                    string authpara = "?QZToken=" + st.loginInfo.authToken;
                    var esHome = CacheHelper.GetESHome(st, false);
                    var url = esHome.GetBIUrl(st.server);
                    return Api(new
                    {
                        b = true,
                        msg = url + authpara
                    });
                }
            }
            // UserId 0 and OpType 1 are passed as fixed filter values, so the lookup does not
            // depend on the current user.
            var data = repo.GetAll(new CESType_FilterObj() { UserId = 0, OpType = 1, ObjTypes = "1,2,6" });
            var o = data.Find(p => p.RtId == id.ToString());
            if (o != null)
            {
                // qryid stays 0 unless the object is a query, in which case it becomes that
                // query's own Id.
                var d = 0;
                if (o.ObjType == CESEnum_objType.objQry)
                {
                    var qryrepo = new ESQryRepo();
                    qryrepo.Connect(st);
                    var qry = qryrepo.GetOneByObjId(id);
                    if (qry == null)
                        EchoError(qryrepo);
                    d = qry.Id;
                }
                return Api(new
                {
                    rtid = o.RtId,
                    ObjType = o.ObjType,
                    name = o.Name,
                    qryid = d
                });
            }
            return Api();
        }

        public ApiResult GetTempMenus(int sId = 0)
        {

            var a = new MenuItem();
            var repo = new cMenuRepo();
            repo.Connect(st);
            cMenus dataM = repo.GetAll(UserId, thisConn.replacerId, false, sId);
            if (repo.ErrNumber != 0)
            {
                EchoError(repo);
            }
            //dics
            var repoTmp = new cTmpRepo();
            repoTmp.Connect(st);
            // Maps template ids to a flag; a false entry later removes "C" from the type of
            // unknown-type items.
            var dics = repoTmp.GetWebFillable();
            //userrule
            var filters = GetUserFilter();
            // FreeTable filters are left out of the global filter group only; the per-item filter
            // attachment further down still searches every filter.
            var _fs = filters.FindAll(f => f.TvType != Enum_TVType.FreeTable);
            if (_fs.Count > 0)
            {
                MenuItem l1 = new MenuItem();
                l1.Name = "";
                l1.Type = "F";
                l1.Id = "filter";
                foreach (var f in _fs)
                {
                    var l2 = l1.Children;
                    l2.Add(new MenuItem()
                    {
                        Name = f.FilterName,
                        Type = (f.TvType != Enum_TVType.Qry ? "filter" : "filter-qry"),
                        Data = new { rtid = f.RtId },
                        Id = f.DfId.ToString()
                    });
                }
                a.Children.Add(l1);
            }
            var home = CacheHelper.GetESHome(st, true);
            var useBI = home.UseBI;
            // {0} is filled with the dashboard item's Id; the format stays empty when BI is off,
            // and such dashboards are skipped in both passes anyway.
            string biurlfmt = !useBI ? "" : home.GetBIUrl(st.server) + "/home/board?objId={0}&QZToken=" + st.loginInfo.authToken;
            var iconpath = home.UiOption.DirLogoPath;
            if (!string.IsNullOrEmpty(iconpath))
            {
                // This folder icon is shared by every folder node and by the "." node.
                iconpath = Util.MakeRelative(iconpath);
            }
            //add outer link
            if (!st.loginInfo.workAsAgent)
            {
                var orepo = new ESOuterLinkRepo();
                orepo.Connect(st);
                var ols = orepo.GetAll();
                if (orepo.ErrNumber != 0)
                {
                    EchoError(orepo);
                }
                if (ols.Count > 0)
                {
                    var repor = new ESUserRoleRepo();
                    repor.Connect(st);
                    var ur = repor.GetList(thisConn.m_stateForEsCore3.loginInfo.userId);
                    if (repor.ErrNumber != 0)
                    {
                        EchoError(repor);
                    }
                    // Produces a comma-wrapped list so Contains can match whole ids: roles 1 then
                    // 2 give ",1," then ",1,2,", and ",2," matches while ",12," would not.
                    var userroles = "";
                    foreach (var ru in ur)
                    {
                        userroles = userroles + (userroles == "" ? "," + ru.RoleId + "," : ru.RoleId + ",");
                    }
                    foreach (var ol in ols)
                    {
                        if (ol.IfShow)
                        {
                            var show = false;
                            foreach (var ac in ol.Acl)
                            {
                                //bi for admin role
                                if (ur.Count() == 0 && ac.RoleId == 1)
                                {
                                    if (string.IsNullOrEmpty(ac.DeptIds))
                                    {
                                        show = true;
                                        break;
                                    }
                                    var reposu = new ESUserRepo();
                                    reposu.Connect(st);
                                    var idx = reposu.GetList("", 0, -1, ac.DeptIds).ContainsId(thisConn.m_stateForEsCore3.loginInfo.userId);
                                    if (idx)
                                    {
                                        show = true;
                                        break;
                                    }
                                }
                                //dept
                                var dept = ur.Count > 0 ? (ac.DeptIds != "" ? ("," + ac.DeptIds + ",").Contains("," + ur[0].UserDeptId + ",") : true) : false;
                                // Role 1 entries pass for any user whose department check passes,
                                // regardless of their own roles.
                                if ((userroles.Contains("," + ac.RoleId + ",") && dept) || (ac.RoleId == 1 && dept))
                                {
                                    show = true;
                                    break;
                                }
                            }
                            if (show)
                            {
                                var path = ol.Url.Trim();
                                if (!path.ToLower().StartsWith("http://") && !path.ToLower().StartsWith("https://"))
                                {
                                    path = "http://" + path;
                                }
                                var parapath = path + GetParas(path, ol.Paras, st.loginInfo.userLogin);
                                var m = new CESType_ESMenuItem();
                                m.Name = ol.Name;
                                // IfOpen false means the link opens inside a frame.
                                m.ItmType = ol.IfOpen == false ? "OutLinkInFrame" : "OutLink";
                                m.Id = "outLink" + ol.Id;
                                m.Menu = ol.ClassName;
                                m.MenuPath = ol.ClassFullName;
                                // Marking outer links as banners makes the folder pass skip them
                                // and the leaf pass list them under Maps instead of in the tree.
                                m.ObjType = (int)CESEnum_objType.objBanner;
                                m.Path = parapath;
                                dataM.Add(m);
                            }
                        }
                    }
                }
            }
            // First pass: only creates folder nodes, so every folder exists before any leaf is
            // attached.
            foreach (CESType_ESMenuItem it in dataM)
            {
                MenuItem l2 = a;
                if (it.ObjType == (int)CESEnum_objType.objBanner)
                {
                    continue;
                }
                if (!useBI && it.ObjType == (int)CESEnum_objType.objDashBoard)
                {
                    continue;
                }
                if (string.IsNullOrEmpty(it.MenuPath))
                {
                    continue;
                }
                // Empty segments are dropped, so "A,,B" yields folders A then B.
                var keys = it.MenuPath.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries);
                foreach (var key in keys)
                {
                    // Folders are matched by name only within the current parent, so equal names
                    // under different parents stay separate nodes.
                    var l = l2.Children.Where(ele => ele.Name == key).FirstOrDefault();
                    if (l == null)
                    {
                        l = new MenuItem()
                        {
                            Name = key,
                            Type = "F",
                            Id = "",
                            Icon = iconpath,
                            InsIdx = 0
                        };
                        l2.Children.Add(l);
                    }
                    l2 = l;
                }
            }
            // When several items have IsStart set, the last one in dataM is returned as home;
            // banner items count too, since the check runs before they are skipped.
            CESType_ESMenuItem tmp1home = null;

            var l3 = new MenuItem();
            l3.Id = ".";
            l3.Name = "";
            l3.Icon = iconpath;

            var l4 = new MenuItem();
            l4.Id = "map";
            l4.Name = "";
            foreach (CESType_ESMenuItem it in dataM)
            {
                if (it.IsStart)
                {
                    tmp1home = it;
                }
                MenuItem l2 = a;
                if (it.ObjType == (int)CESEnum_objType.objBanner)
                {
                    var c = l4.Children;
                    c.Add(new MenuItem()
                    {
                        Id = it.Id,
                        Name = it.Name,
                        Type = "M"
                    });
                    continue;
                }
                if (!useBI && it.ObjType == (int)CESEnum_objType.objDashBoard)
                {
                    continue;
                }
                // Items without a path go straight under the "." node because the split then
                // yields no keys.
                if (string.IsNullOrEmpty(it.MenuPath))
                {
                    it.MenuPath = "";
                    l2 = l3;
                }
                var keys = it.MenuPath.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries);
                foreach (var key in keys)
                {
                    var l = l2.Children.Where(ele => ele.Name == key).FirstOrDefault();
                    if (l == null)
                    {
                        // Relies on the first pass having created every folder; a single miss
                        // aborts the whole response with -1.
                        return Api(-1, "menu path not found");

                    }
                    l2 = l;
                }

                var icopath = "";
                if (!string.IsNullOrEmpty(it.IconPath))
                {
                    icopath = it.IconPath;
                    var root = icopath.Substring(0, icopath.IndexOf(Path.DirectorySeparatorChar + "chart" + Path.DirectorySeparatorChar));
                    icopath = icopath.Replace(root, GetHostUrl().TrimEnd('/')).Replace("\\", "/");
                }
                var l5 = new MenuItem()
                {
                    Name = it.Name,
                    Type = it.ObjType == (int)CESEnum_objType.objDashBoard ? "BI" : it.ItmType,
                    Data = it.ObjType == (int)CESEnum_objType.objDashBoard ? new { url = string.Format(biurlfmt, it.Id) } : null,
                    Id = it.Id,
                    Icon = icopath
                };
                if (it.ObjType == (int)CESEnum_objType.objUnknown)
                {
                    // Only unknown-type items are checked against dics, and only an explicit false
                    // entry changes the type.
                    if (dics.ContainsKey(l5.Id) && dics[l5.Id] == false)
                    {
                        l5.Type = l5.Type.Replace("C", "");
                    }
                }
                // With TmpFirst, leaves are inserted at the parent's running InsIdx, so they stay
                // in their own order ahead of subfolders created in the first pass.
                if (home.TmpFirst)
                {
                    l2.Children.Insert(l2.InsIdx, l5);
                    l2.InsIdx++;
                }
                else
                {
                    l2.Children.Add(l5);
                }
                //add condition
                if (it.ObjType == (int)CESEnum_objType.objUnknown || it.ObjType == (int)CESEnum_objType.objQry)
                {
                    // Every filter whose RtId matches the item becomes a child of that leaf; the
                    // type gets "-qry" when the leaf type is "V".
                    foreach (var fe in filters.FindAll(ff => ff.RtId == it.Id))
                    {
                        var fes = l5.Children;
                        fes.Add(new MenuItem()
                        {
                            Type = "filter" + (l5.Type == "V" ? "-qry" : ""),
                            Name = fe.FilterName,
                            Data = new { rtid = fe.RtId },
                            Id = fe.DfId.ToString()
                        });
                    }
                }
                if (it.ObjType == (int)CESEnum_objType.objDashBoard)
                {
                    l5.Type = "BI";
                    l5.Id = it.Id;
                    // Replaces the URL set from biurlfmt with one built from a fresh GetESHome
                    // call.
                    l5.Data = new { url = CacheHelper.GetESHome(st, false).GetBIUrl(st.server) + "/Home/Board?QZToken=" + st.loginInfo.authToken + "&objId=" + it.Id };
                }
                if (it.ObjType == (int)CESEnum_objType.objBanner)
                {
                    l5.Type = it.ItmType;
                    l5.Id = it.Id;
                    l5.Data = new { url = it.Path };
                }
            }
            if (l3.Children.Count > 0)
            {
                a.Children.Insert(0, l3);
            }

            int wicount = 0;
            if (this.thisConn.m_oUserOption.ShowDoneWi != CESEnum_ShowDoneWi.all || (this.thisConn.m_oUserOption.ShowTodo || this.thisConn.m_oUserOption.ShowDoing))
            {
                var tify = new MenuItem()
                {
                    Id = "todo",
                    Name = ""
                };
                a.Children.Insert(0, tify);
                var tnodes = repo.GetWiTree(UserId, CESEnum_wiState.wiState_No, st.loginInfo.agentId, 0, "", "",sId);
                if (repo.ErrNumber != 0)
                {
                    EchoError(repo);
                }
                foreach (var n in tnodes)
                {
                    // MenuPath carries a count as a number string: "7" with ReadCount 2 adds 5 to
                    // wicount, and a non-numeric value makes int.Parse throw.
                    wicount = wicount + (int.Parse(n.MenuPath) - n.ReadCount);
                }
            }
            var showleftTree = true;
            var auto = false;
            var hidefolder = false;
            // The banner's layout flags apply only for a positive sId; otherwise the tree is
            // shown, not auto-expanded, and folders are not hidden.
            if (sId > 0)
            {
                var repoadmin = new cESBannerRepo();
                repoadmin.Connect(st);
                var bannerdefine = repoadmin.GetOne(sId);
                showleftTree = bannerdefine.ShowLeftTree;
                auto = bannerdefine.AutoExpand;
                hidefolder = bannerdefine.HideFolder;
            }
            return Api(new
            {
                Children = a.Children,
                home = tmp1home,
                Maps = l4.Children,
                showleftTree,
                auto,
                hidefolder,
                wicount
            });
        }

        private static string GetParas(string sPath, string sPara, string loginName)
        {
            if (sPara == "" || sPara == ("|1"))
            {
                return "";
            }
            var paras = sPara.Split(new char[] { '|' });
            // Replace changes every "|1" in the text, not only the first one.
            if (paras.Length > 1 && paras[1] == "1")
                sPara = sPara.Replace("|1", "=" + loginName);

            if (sPath.Contains("?"))
            {
                if (!sPath.EndsWith("?"))
                    sPara = "&" + sPara;//resolve problem of some parameter not separate with "&"
            }
            else
                sPara = "?" + sPara;
            return sPara;
        }

        /// <summary>
        /// The stored value is expected to hold a '|' when non-empty; the part before it is the
        /// comma-separated template id list in recency order, limited by the user's RecentUseNum
        /// option.
        /// </summary>
        public ApiResult GetRecentNewCase()
        {
            var limit = thisConn.m_oUserOption.RecentUseNum;
            var repo = new ESUserRepo();
            repo.Connect(st);
            string recents = repo.GetRecentNewCase(UserId, limit);
            if (repo.ErrNumber != 0)
            {
                EchoError(repo);
            }

            var tmps = new List<object>();
            if (string.IsNullOrEmpty(recents))
                return Api(tmps);
            var order = Util.ToArray(recents.Substring(0, recents.IndexOf("|")), ",");
            var repoT = new cTmpRepo();
            repoT.Connect(st);
            // All listed templates are fetched in one call, and the loop then walks the ids in
            // stored order so the result keeps recency order.
            var ctmps = repoT.GetAll("", 0, String.Join(",", order));
            //sorting
            for (int i = 0; i < order.Length; i++)
            {
                // Each id is looked up in the fetched collection; the icon path is rewritten to a
                // host URL the same way as the menu icons.
                var t = ctmps.Item(order[i]);
                var icopath = t.LogoPath;
                if (!string.IsNullOrEmpty(icopath))
                {
                    var root = icopath.Substring(0, icopath.IndexOf(Path.DirectorySeparatorChar + "chart" + Path.DirectorySeparatorChar));
                    icopath = icopath.Replace(root, GetHostUrl().TrimEnd('/')).Replace("\\", "/");
                }
                tmps.Add(new
                {
                    ObjId = order[i],
                    ObjName = t.RtName,
                    Icon = icopath
                });
            }
            return Api(tmps);
        }

        /// <summary>
        /// Returns whether the workflow repository reports a workflow for the given template.
        /// </summary>
        private bool HasWf(string rtId)
        {
            var flag = false;
            var repoW = new cWorkflowRepo();
            repoW.Connect(st);
            flag = repoW.HasWorkflow(rtId);
            return flag;
        }
        /// <summary>
        /// Checks the requested template permission for the logged-in user through a connection
        /// opened with the local web database key.
        /// </summary>
        private bool HasAuth(string rtId, Enum_TmpAcl acl)
        {
            var flag = false;
            var repo = new cESM();
            repo.Connect(st, "", st.webLocalDBKey);
            flag = repo.GetTmpAcl_withUser(rtId, st.loginInfo.userId, acl);
            if (repo.ErrNumber != 0)
            {
                EchoError(repo);
            }
            return flag;
        }
    }
}
