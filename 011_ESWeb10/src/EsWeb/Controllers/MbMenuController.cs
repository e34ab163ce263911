/*
 * Serves the JSON actions behind a mobile portal's menu designer. It lists, reorders, edits and
 * deletes menus, edits their access lists, and resets them through the repository. It reads and
 * saves each menu's content blocks ("ranges") and uploads files into the login's work directory.
 * Every action creates and connects its own repository, and hands failures to EchoError.
 * SaveMenuRange writes the posted blocks in order and then answers with GetMenuRanges, which
 * rebuilds one descriptor per block from several range repositories. Pics blocks round-trip
 * through a zip: saving packs the listed images into a zip, and reading unpacks it again.
 */
using ESBasic;
using EsWeb.Models;
using EsWeb.Utility;
using ICSharpCode.SharpZipLib.Zip;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using NPOI.SS.Formula.Functions;
using NPOI.SS.UserModel;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Http.Controllers;
using System.Web.Mvc;

namespace EsWeb.Controllers
{
    /// <summary>
    /// The class-level attribute with roles Admin and Designer covers every action here.
    /// GetMenuRanges also carries [Visitor].
    /// </summary>
    [MobileDgn(new string[] { }, Roles = "Admin,Designer")]
    public class MbMenuController : BaseApiController
    {
        #region 门户菜单

        /// <summary>
        /// 取得菜单总列表
        /// </summary>
        /// <returns></returns>
        public ApiResult GetMenus()
        {
            MbMenuRepo repo = new MbMenuRepo();
            // Each action connects a new repository with the controller's st and two empty
            // strings, and uses it only within the request.
            repo.Connect(this.st,"","");
            List<MbMenu> ret = repo.GetAll();
            // A null list is treated as a failed read and passed to EchoError with the repository.
            if (ret == null)
            {
                this.EchoError(repo);
            }

            // Only these twelve properties reach the client; other MbMenu members such as Acl and
            // UseAuth are left out of the list.
            var gs = ret.Select(o => new {o.Badge,o.BuiltIn,o.Icon,o.IdName,o.MenuId,o.MenuName,o.MenuType,o.OrdNum,o.ResId,o.Url,o.Valid,o.Visitor});

            return Api(gs);
        }

        /// <summary>
        /// 保存全部
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveAll()
        {
            // menusStr holds the whole menu list as JSON, in the order the user arranged it; that
            // order becomes OrdNum below.
            var posted = ConvertHelper.ToJsonObj<List<MbMenu>>(Request["menusStr"]);
            MbMenuRepo repo = new MbMenuRepo();
            repo.Connect(this.st, "", "");
            // The stored rows are loaded once, so each posted item is matched by MenuId in memory
            // instead of with a query per item.
            List<MbMenu> origin = repo.GetAll();
            if (origin == null)
            {
                this.EchoError(repo);
            }

            for (int i = 0; i < posted.Count; i++)
            {
                // A match updates only six fields of the stored row: Icon, MenuName, ResId,
                // MenuType, Url and Valid. BuiltIn, Visitor, Badge and IdName keep their stored
                // values.
                MbMenu m = origin.FirstOrDefault(o => o.MenuId == posted[i].MenuId);
                if (m != null)
                {
                    m.Icon = posted[i].Icon;
                    m.MenuName = posted[i].MenuName;
                    m.ResId = posted[i].ResId;
                    m.MenuType = posted[i].MenuType;
                    m.Url = posted[i].Url;
                    m.Valid = posted[i].Valid;
                }
                else
                {
                    // An item with no stored counterpart is saved exactly as posted, with every
                    // field taken from the client.
                    m = posted[i];
                }
                // OrdNum is the 1-based position in the posted list: three posted items get 1, 2
                // and 3, whatever their old order. Stored menus missing from the post are neither
                // deleted nor renumbered here.
                m.OrdNum = i + 1;

                // Each item is saved on its own; a failed Save is passed to EchoError for that
                // item.
                if (!repo.Save(m))
                {
                    this.EchoError(repo);
                }
            }

            return Api();
        }

        /// <summary>
        /// 删除菜单
        /// </summary>
        /// <param name="menuId"></param>
        /// <returns></returns>
        public ApiResult DelMenu(int menuId)
        {
            MbMenuRepo repo = new MbMenuRepo();
            repo.Connect(this.st, "", "");
            // When GetOne returns null, nothing is deleted and the action still ends with the same
            // Api() call as a successful delete.
            MbMenu m = repo.GetOne(menuId, false);
            if (m != null)
            {
                if (!repo.Delete(m))
                {
                    this.EchoError(repo);
                }
            }

            return Api();
        }

        /// <summary>
        /// 保存菜单
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveMenu()
        {
            // menuStr carries one menu as JSON. A MenuId above 0 marks an existing menu; otherwise
            // the posted object itself is saved as a new row.
            var posted = ConvertHelper.ToJsonObj<MbMenu>(Request["menuStr"]);
            MbMenuRepo repo = new MbMenuRepo();
            repo.Connect(this.st, "", "");
            MbMenu m = posted;
            if (posted.MenuId > 0)
            {
                // The stored row is loaded so that fields the form does not send, such as OrdNum
                // and Badge, keep their values.
                m = repo.GetOne(posted.MenuId, false);
                if (m == null)
                {
                    this.EchoError(repo);
                }

                // Unlike SaveAll, eight fields are copied here, including BuiltIn and Visitor.
                m.Icon = posted.Icon;
                m.BuiltIn = posted.BuiltIn;
                m.MenuName = posted.MenuName;
                m.ResId = posted.ResId;
                m.MenuType = posted.MenuType;
                m.Url = posted.Url;
                m.Valid = posted.Valid;
                m.Visitor = posted.Visitor;
            }

             // The same Save call serves both the updated row and the new one.
             if (!repo.Save(m))
             {
                 this.EchoError(repo);
             }
            
            return Api();
        }

        /// <summary>
        /// 取得一个菜单的访问授权
        /// </summary>
        /// <returns></returns>
        public ApiResult GetMenuAcl(int menuId)
        {
            MbMenuRepo repo = new MbMenuRepo();
            repo.Connect(this.st, "", "");
            // GetOne is called with true here, unlike the other actions, and the returned menu's
            // Acl is read below.
            MbMenu m = repo.GetOne(menuId, true);
            if (m == null)
            {
                this.EchoError(repo);
            }

            // Each entry is flattened for the client. When AuthBy equals the role value of
            // ESEnumAciAuthBy, UserId and Name carry the role's id and name; otherwise they carry
            // the user's. A role entry with RoleId 5 and RoleName "Sales" is sent as UserId 5 and
            // Name "Sales".
            var auths = m.Acl.Select(aci => new { aci.AuthBy, UserId = aci.AuthBy == (int)ESEnumAciAuthBy.role ? aci.RoleId : aci.UserId, Name = aci.AuthBy == (int)ESEnumAciAuthBy.role ? aci.RoleName : aci.UserName, aci.DeptScope, aci.DeptIds, aci.DeptNames, aci.AuthId });
            // UseAuth is sent along with the list, so the client can show whether access control
            // is switched on at all.
            return Api(new { menuId = menuId, UseAuth = m.UseAuth, auths = auths });
        }

        /// <summary>
        /// 保存一个菜单的访问授权
        /// </summary>
        /// <param name="menuId"></param>
        /// <param name="auths">授权对象：角色或用户</param>
        /// <param name="useAuth">是否启用访问控制</param>
        /// <returns></returns>
        public ApiResult SaveMenuAcl(int menuId, bool useAuth, List<AuthModel> auths)
        {
            MbMenuRepo repo = new MbMenuRepo();
            repo.Connect(this.st, "", "");
            MbMenu m = repo.GetOne(menuId, false);
            if (m == null)
            {
                this.EchoError(repo);
            }

            // The flag is stored even when auths is null or empty, so access control can be
            // switched on with no entries.
            m.UseAuth = useAuth;

            // The old entries are dropped first, so the posted list replaces the whole access list
            // instead of merging into it.
            m.Acl.Clear();

            if (auths != null)
            {
                foreach (AuthModel am in auths)
                {
                    // A new entry is built for each posted item, so any AuthId the client knows is
                    // not carried over.
                    cBOAci acl = new cBOAci();
                    acl.AuthBy = am.AuthBy;
                    // AuthBy 0 fills the role pair and AuthBy 1 fills the user pair; the other
                    // pair gets 0 and an empty string. Any other AuthBy value leaves both pairs
                    // empty but keeps AuthBy.
                    acl.RoleId = am.AuthBy == 0 ? am.Id : 0;
                    acl.RoleName = am.AuthBy == 0 ? am.Name : "";
                    acl.UserId = am.AuthBy == 1 ? am.Id : 0;
                    acl.UserName = am.AuthBy == 1 ? am.Name : "";
                    // DeptScope is 1 only when department ids were posted; null or "" gives 0.
                    acl.DeptScope = string.IsNullOrEmpty(am.DeptIds) ? 0 : 1;
                    acl.DeptIds = am.DeptIds;

                    m.Acl.Add(acl);
                }
            }

            // The menu with its new UseAuth and Acl goes to UpdateAcl rather than Save.
            if (!repo.UpdateAcl(m))
            {
                this.EchoError(repo);
            }

            return Api();
        }

        /// <summary>
        /// 恢复菜单为最近一次快照
        /// </summary>
        /// <returns></returns>
        public ApiResult ResetMenu()
        {
            MbMenuRepo repo = new MbMenuRepo();
            repo.Connect(this.st, "", "");
            // All the work happens in the repository's ResetMenu; the controller only reports its
            // failure.
            if (!repo.ResetMenu())
            {
                this.EchoError(repo);
            }

            return Api();
        }

        /// <summary>
        /// 取得菜单包含的Range
        /// </summary>
        /// <returns></returns>
        [Visitor]
        public ApiResult GetMenuRanges()
        {
            // menuId and dgn come from the request. A dgn of 1 makes the Grp items below skip
            // permission filtering.
            int menuId = ConvertHelper.ToInt32(Request["menuId"]);
            int dgn = ConvertHelper.ToInt32(Request["dgn"]); 

            #region 取得菜单名称
            MbMenuRepo mrepo = new MbMenuRepo();
            mrepo.Connect(this.st, "", "");
            // The menu row is read only for its name, which goes into the response under name.
            MbMenu menu = mrepo.GetOne(menuId, false);
            if (menu == null)
            {
                this.EchoError(mrepo);
            }
            #endregion


            #region 取得区块列表
            MbMenuRangeRepo repo = new MbMenuRangeRepo();
            repo.Connect(this.st, "", "");
            var ranges = repo.GetAll(menuId);
            object blks = new object();
            // blks starts as an empty object and is combined with the menu's id and name through
            // Util.Mixin; the ranges list is mixed in at the end.
            blks = Util.Mixin(blks, new { id = menuId, name = menu.MenuName });
            #endregion

            #region 取得其它相关数据

            // One repository per block kind is connected up front and reused for every range in
            // the loop.
            MbMenuRangePicRepo picRepo = new MbMenuRangePicRepo();
            picRepo.Connect(this.st, "", "");

            MbMenuRangeFuncItemRepo funcRepo = new MbMenuRangeFuncItemRepo();
            funcRepo.Connect(this.st, "", "");

            MbMenuRangeKpiRepo kpiRepo = new MbMenuRangeKpiRepo();
            kpiRepo.Connect(this.st, "", "");

            MbMenuRangeListRepo rlRepo = new MbMenuRangeListRepo();
            rlRepo.Connect(this.st, "", "");

            List<object> rangesProps = new List<object>(); 
            #endregion

            // menuItems is loaded at most once per request, the first time a Grp item with a
            // non-empty id has to be checked against the user's menu.
            cMenus menuItems = null;
            List<TmpWriteReadAcl> canWrites = null;
            // The user's write/read list is fetched only when at least one Grp range exists,
            // because only Grp items consult it.
            if (ranges.Exists(t => t.RangeType == MbRangeType.Grp))
            {
                #region 是否有写权限
                cTmpRepo aclRepo = new cTmpRepo();
                aclRepo.Connect(this.st, "", "");
                canWrites = aclRepo.GetAllCanWriteOrRead(this.UserId, "");
                #endregion
            }

            foreach (MbMenuRange range in ranges)
            {
                MbRangeType rangeType = range.RangeType;
                switch (rangeType)
                {
                    case MbRangeType.Txt:
                        #region

                        // Txt blocks live in the pic table. The whole row is returned as prop,
                        // with BgImage turned into a relative path when it is set.
                        var picBlk = picRepo.GetOne(range.MRId);
                        if (!string.IsNullOrWhiteSpace(picBlk.BgImage))
                        {
                            picBlk.BgImage = Util.MakeRelative(picBlk.BgImage);
                        }
                        rangesProps.Add(new PostMbMenuRangeMode
                        {
                            id = picBlk.MRId.ToString(),
                            typ = "txt",
                            name = picBlk.Title,
                            prop = picBlk
                        });
                        #endregion
                        break;
                    case MbRangeType.Grp:
                        #region

                        var items = funcRepo.GetAll(range.MRId);
                        
                        // prop is the layout JSON (coln, icoPos, showTitle) that SaveMenuRange
                        // packs into Prop; an empty Prop is sent as null.
                        var blkGrps = new PostMbMenuRangeMode
                        {
                            id = range.MRId.ToString(),
                            typ = "grp",
                            name = range.Title,
                            prop = string.IsNullOrEmpty(range.Prop) ? null : JsonConvert.DeserializeObject(range.Prop),
                            sub = new List<object>()
                        };

                        if (items.Count > 0)
                        {
                            foreach (MbMenuRangeFuncItem s in items)
                            {
                                // When IconProp JSON is present, it supplies icon and iconProp.
                                // Otherwise the Icon column is made relative, which is how chart
                                // icons saved by SaveMenuRange come back.
                                IconProp iconProp = string.IsNullOrWhiteSpace(s.IconProp) ? null : ConvertHelper.ToJsonObj<IconProp>(s.IconProp);
                                // An RtId without a dot counts as a module and is sent as qryId;
                                // one with a dot goes into rtId. id always carries the raw value.
                                // "abc" gives qryId "abc" and rtId "", while "a.b" gives rtId
                                // "a.b" and qryId "".
                                bool isModule = s.RtId.IndexOf(".") == -1;
                                var itm = new SubItem
                                {
                                    act = s.Act,
                                    name = s.Name,
                                    n = 0,
                                    rtId = isModule ? "" : s.RtId,
                                    qryId = isModule ? s.RtId : "",
                                    id = s.RtId,
                                    icon = iconProp != null ? iconProp.icon : Util.MakeRelative(s.Icon),
                                    iconProp = iconProp != null ? iconProp.iconProp : null,
                                    style = s.Style,
                                    link = s.Link
                                };

                                // With dgn 1, or without a login, every item is listed unfiltered.
                                if (dgn == 1 || !this.IsLogin) //移动设备
                                {
                                    blkGrps.sub.Add(itm);
                                }
                                else
                                {
                                    // Items with an empty id are kept without any lookup.
                                    if (string.IsNullOrEmpty(itm.id))
                                    {
                                        blkGrps.sub.Add(itm);
                                    }
                                    else
                                    {
                                        if (menuItems == null)
                                        {
                                            cMenuRepo cmRepo = new cMenuRepo();
                                            cmRepo.Connect(this.st, "", "");
                                            menuItems = cmRepo.GetAll(this.UserId, 0, false, 0, "", false);
                                            if (cmRepo.ErrNumber != 0)
                                            {
                                                this.EchoError(cmRepo);
                                            }
                                        }
                                        // An item is kept only if the user's menu has an entry
                                        // with the same id and ObjType 1 or 2; otherwise it is
                                        // dropped from the group without notice.
                                        CESType_ESMenuItem m = menuItems.FirstOrDefault(t => (t.Id == s.RtId) && (t.ObjType == 1 || t.ObjType == 2));
                                        if (m != null)
                                        {
                                            // If the user's row for this RtId has C equal to 0,
                                            // act is forced to 2 whatever the stored Act is.
                                            if (canWrites != null)
                                            {
                                                TmpWriteReadAcl wr = canWrites.FirstOrDefault(o => o.RtId == s.RtId);
                                                if (wr != null && wr.C == 0)
                                                {
                                                    itm.act = 2;
                                                }
                                            }

                                            blkGrps.sub.Add(itm);
                                        }
                                    }
                                }
                            }
                        }

                        // The group is added even when no item survives, so the client still gets
                        // its title with an empty sub.
                        rangesProps.Add(blkGrps);
                        #endregion
                        break;
                    case MbRangeType.DashBoard:
                        break;
                    case MbRangeType.DataList:
                        break;
                    case MbRangeType.KPI:
                        #region

                        // The block row supplies only KPId. The title, chart type, icon and rt
                        // come from MbKpiRepository, and both id and kpId in prop carry that KPId.
                        var rp = kpiRepo.GetOne(range.MRId);
                        MbKpiRepository kpiRepo1 = new MbKpiRepository(this.st);
                        var rpInfo = kpiRepo1.GetOne(rp.KPId);

                        IconProp iProp = string.IsNullOrWhiteSpace(rpInfo.IconProp) ? null : ConvertHelper.ToJsonObj<IconProp>(rpInfo.IconProp);

                        rangesProps.Add(new PostMbMenuRangeMode
                        {
                            id = rp.MRId.ToString(),
                            typ = "kpi",
                            prop = new { chartType = rpInfo.ChartType, icon = iProp != null ? iProp.icon : "", iconProp = iProp != null ? iProp.iconProp : null, id = rpInfo.KPId, kpId = rpInfo.KPId, title = rpInfo.Title, rt = rpInfo.RtId, rtName = rpInfo.RtName }
                        });
                        #endregion
                        break;
                    case MbRangeType.Todo:
                        #region

                        if (this.IsLogin)
                        {
                            ESTodoNums tn = new ESTodoNums(this.st);
                            tn.GetAll(this.st.loginInfo.userId, "");
                            var rc = new PostMbMenuRangeMode
                            {
                                id = range.MRId.ToString(),
                                typ = "todo",
                                name = range.Title,
                                sub = new List<object>()
                            };

                            // Only counters with a non-zero TaskId are listed; each becomes one
                            // sub entry with its count in num.
                            foreach (ESTodoNum tnm in tn.Values.Where(x => x.TaskId != 0))
                            {
                                IconProp icp = string.IsNullOrWhiteSpace(tnm.IconProp) ? null : ConvertHelper.ToJsonObj<IconProp>(tnm.IconProp);
                                rc.sub.Add(new { title = tnm.RtName, rt = tnm.RtId, id = tnm.RtId, icon = icp != null ? icp.icon : "", iconProp = icp != null ? icp.iconProp : null, colorCls = "", num = tnm.Num, subId = tnm.TaskId, subTitle = tnm.TaskName });
                            }

                            rangesProps.Add(rc);
                        }
                        #endregion
                        break;

                    case MbRangeType.Recent:
                        #region
                        if (this.IsLogin)
                        {
                            // Recent blocks are sent with an empty sub and a null prop; login
                            // alone decides whether they appear.
                            rangesProps.Add(new PostMbMenuRangeMode { id = range.MRId.ToString(), typ = "recent", name = range.Title, sub = new List<object>(), prop = null });
                        }
                        #endregion
                        break;
                        #region

                        var rl = rlRepo.GetOne(range.MRId);

                        if (this.IsLogin || VisitorAuth(rl.LinkId, false))
                        {
                            if (this.IsLogin)
                            {
                                if (menuItems == null)
                                {
                                    cMenuRepo cmRepo = new cMenuRepo();
                                    cmRepo.Connect(this.st, "", "");
                                    menuItems = cmRepo.GetAll(this.UserId, 0, false, 0, "", false);
                                    if (cmRepo.ErrNumber != 0)
                                    {
                                        this.EchoError(cmRepo);
                                    }
                                }
                                CESType_ESMenuItem mn = menuItems.FirstOrDefault(t => (t.Id == rl.LinkId) && (t.ObjType == 1 || t.ObjType == 2));
                                if (mn == null)
                                {
                                    break;
                                }
                            }

                            rangesProps.Add(new PostMbMenuRangeMode { id = range.MRId.ToString(), typ = "list", name = range.Title, sub = new List<object>(), prop = new { data = "", type = rl.ShowType, size = rl.RecNum, objTitle = rl.LinkName, objId = rl.LinkId, objFuncId = rl.FuncId} });
                        }
                        #endregion
                        break;
                    case MbRangeType.Pics:
                        #region
                        // For Pics blocks, BgImage holds the path of the zip that SaveMenuRange
                        // wrote, and every read unpacks it again.
                        var prp = picRepo.GetOne(range.MRId);
                        if (!string.IsNullOrWhiteSpace(prp.BgImage))//解压多个图片
                        {
                            using (ZipFile zf = new ZipFile(new FileStream(prp.BgImage, FileMode.Open)))
                            {
                                List<string> imgs = new List<string>(); 
                                foreach (ZipEntry zipEntry in zf)
                                {
                                    // Folder entries carry no data, so only file entries are
                                    // written out.
                                    if (!zipEntry.IsFile) //文件夹
                                    {
                                        continue;
                                    }

                                    // Each file is written beside the zip, under the entry's file
                                    // name with any folder part removed.
                                    string entryFilePath = Path.GetDirectoryName(prp.BgImage) + Path.DirectorySeparatorChar + Path.GetFileName(zipEntry.Name);
                                    
                                    using (var fs = new FileStream(entryFilePath, FileMode.OpenOrCreate))
                                    {
                                        // Data is copied in chunks of up to 10240 bytes until Read
                                        // returns 0, and each written file's relative path is
                                        // collected.
                                        byte[] buffer = new byte[10240];

                                        var stream = zf.GetInputStream(zipEntry);
                                        int len;
                                        while ((len = stream.Read(buffer, 0, buffer.Length)) > 0)
                                        {
                                            fs.Write(buffer, 0, len);
                                        }
                                        stream.Close();
                                        fs.Close();

                                        imgs.Add(Util.MakeRelative(entryFilePath));
                                    }
                                }

                                // BgImage becomes the relative paths joined with "|", so two
                                // images give "p1|p2". This is the same format SaveMenuRange
                                // splits on when building the zip.
                                prp.BgImage = string.Join("|", imgs);
                            }
                        }

                        // A Pics row with an empty BgImage is returned as stored.
                        rangesProps.Add(new PostMbMenuRangeMode
                        {
                            id = prp.MRId.ToString(),
                            typ = "pics",
                            name = prp.Title,
                            prop = prp
                        });
                        #endregion
                        break;
                }

            }

            return Api(Util.Mixin(blks, new { ranges = rangesProps, id = menuId }));
        }

        /// <summary>
        /// 保存一个菜单的全部区块
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveMenuRange()
        {
            int menuId = ConvertHelper.ToInt32(Request["menuId"]);
            // blks is the menu's full, ordered block list as JSON; each entry's typ decides how
            // its prop is read.
            var blks = ConvertHelper.ToJsonObj<List<PostMbMenuRangeMode>>(Request["blks"]);

            MbFuncInfoRepository mfRepo = new MbFuncInfoRepository();
            mfRepo.Connect(this.st, "", "");

            var ranGeRepo = new MbMenuRangeRepo();
            ranGeRepo.Connect(this.st, "", "");
            // ResetOrdNum runs before any block is saved and Clear runs after all of them; the
            // saves in between assign fresh OrdNum values.
            ranGeRepo.ResetOrdNum(menuId);

            // 取得菜单下的所有blocks
            int ordNum = 1;//当表中该菜单不存在此记录时，直接继承post过来的余位
            foreach (PostMbMenuRangeMode mod in blks)
            {
                JToken props = (JToken)mod.prop;//prop 是一个object类型，需要根据item 的类型解析真正的类型。
                // An mrid above 0 marks an existing block, which is loaded and updated; otherwise
                // a new row is saved.
                int mrid = ConvertHelper.ToInt32(mod.id);

                switch (mod.typ)//range 的类型
                {
                    case "txt":
                        #region
                        var picRepo = new MbMenuRangePicRepo();
                        picRepo.Connect(this.st, "", "");

                        var picPro = ConvertHelper.ToJsonObj<MbMenuRangePic>(mod.prop.ToString());

                        MbMenuRangePic pp = new MbMenuRangePic();
                        pp.MRId = mrid;
                        // An existing Txt block takes only six display fields from the post:
                        // BgColor, BgImage, FontColor, Height, SubTitle and Title. A new block
                        // saves the posted object as is.
                        if (pp.MRId > 0)
                        {
                            pp = picRepo.GetOne(pp.MRId);
                            pp.BgColor = picPro.BgColor;
                            pp.BgImage = picPro.BgImage;
                            pp.FontColor = picPro.FontColor;
                            pp.Height = picPro.Height;
                            pp.SubTitle = picPro.SubTitle;
                            pp.Title = picPro.Title;
                        }
                        else
                        {
                            pp = picPro;
                        }

                        // Type, menu and position are set after the copy, so they override
                        // anything the client posted in prop.
                        pp.RangeType = MbRangeType.Txt;
                        pp.MenuId = menuId;
                        pp.OrdNum = ordNum;
                        
                        picRepo.Save(pp);
                        #endregion
                        break;
                    case "grp":
                        #region
                        var grpRepo = new MbMenuRangeFuncItemRepo();
                        grpRepo.Connect(this.st, "", "");

                        MbMenuRange grp = new MbMenuRange();
                        grp.MRId = mrid;
                        if (grp.MRId > 0)
                        {
                            grp = ranGeRepo.GetOne(grp.MRId);
                        }
                        // Group rows go straight into the range table; their layout flags are read
                        // from top-level members of the posted block, not from prop.
                        grp.Title = mod.name;
                        grp.OrdNum = ordNum;
                        grp.MenuId = menuId;
                        grp.RangeType = MbRangeType.Grp;
                        grp.Prop = JsonConvert.SerializeObject(new { coln = mod.coln, icoPos = mod.icoPos, showTitle = mod.showTitle });
                        // The group row is saved before its items, and the items take grp.MRId as
                        // it stands after this Save.
                        ranGeRepo.Save(grp);

                        // Delete runs with the group's MRId before the items in sub are written
                        // again one by one.
                        grpRepo.Delete(grp.MRId);


                        int ordNum1 = 1;//当表中该菜单不存在此记录时，直接继承post过来的余位
                        foreach (object s in mod.sub)
                        {
                            var f = ConvertHelper.ToJsonObj<PostMbMenuRangeFunc>(s.ToString());

                            MbMenuRangeFuncItem fun = new MbMenuRangeFuncItem();
                            // Item order is the 1-based position in sub, counted separately from
                            // block order.
                            fun.OrdNum = ordNum1;
                            fun.RtId = f.rtId;
                            fun.MRId = grp.MRId;

                            fun.Name = f.name;
                            fun.RtId = f.rtId;
                            fun.Style = f.style;
                            fun.Act = f.act;
                            fun.Link = f.link;
                            if (!string.IsNullOrEmpty(f.icon) && f.icon.Contains("chart/"))//图表
                            {
                                // A chart image posted in icon is copied into iconUrl, so both
                                // fields go through the same test below.
                                f.iconUrl = f.icon;
                            }
                            if (!string.IsNullOrEmpty(f.iconUrl) && f.iconUrl.Contains("chart/"))
                            {
                                // Everything from the last "chart/" on is kept, prefixed with
                                // Redirect_Host and mapped to a server path; "/x/chart/p.png"
                                // keeps "chart/p.png". Any other icon is stored as JSON in
                                // IconProp with an empty Icon.
                                fun.Icon = f.iconUrl.Substring(f.iconUrl.LastIndexOf("chart/"));
                                fun.Icon = Util.MapPath(Redirect_Host + fun.Icon);
                                fun.IconProp = "";
                            }
                            else
                            {
                                fun.Icon = "";
                                fun.IconProp = JsonConvert.SerializeObject(new { icon = f.icon, iconProp = f.iconProp });
                            }

                            grpRepo.Save(fun);


                            ordNum1++;

                        }
                        #endregion
                        break;
                    case "kpi":
                        #region

                        var kpiRepo = new MbMenuRangeKpiRepo();
                        kpiRepo.Connect(this.st, "", "");

                        // Only the chosen KPI's id is stored for the block; its title, chart type
                        // and icon are looked up from the KPI when reading.
                        var kpiPro = ConvertHelper.ToJsonObj<PostMbMenuRangeKpi>(mod.prop.ToString());

                        MbMenuRangeKpi kp = new MbMenuRangeKpi();
                        kp.MRId = mrid;
                        if (kp.MRId > 0)
                        {
                            kp = kpiRepo.GetOne(kp.MRId);
                        }

                        kp.KPId = ConvertHelper.ToInt32(kpiPro.id);

                        kp.RangeType = MbRangeType.KPI;
                        kp.MenuId = menuId;
                        kp.OrdNum = ordNum;

                        kpiRepo.Save(kp);
                        #endregion
                        break;
                    case "todo":
                        #region

                        MbMenuRange todo = new MbMenuRange();
                        todo.MRId = mrid;
                        if (todo.MRId > 0)
                        {
                            todo = ranGeRepo.GetOne(todo.MRId);
                        }
                        todo.Title = mod.name;
                        todo.RangeType = MbRangeType.Todo;
                        todo.MenuId = menuId;
                        todo.OrdNum = ordNum;

                        ranGeRepo.Save(todo);
                        #endregion
                        break;
                    case "recent":
                        #region

                        MbMenuRange rc = new MbMenuRange();
                        rc.MRId = mrid;
                        if (rc.MRId > 0)
                        {
                            rc = ranGeRepo.GetOne(rc.MRId);
                        }
                        rc.Title = mod.name;
                        rc.RangeType = MbRangeType.Recent;
                        rc.MenuId = menuId;
                        rc.OrdNum = ordNum;

                        ranGeRepo.Save(rc);
                        #endregion
                        break;
                    case "list":
                        #region

                        var rlRepo = new MbMenuRangeListRepo();
                        rlRepo.Connect(this.st, "", "");

                        var linkMode = new PostMbMenuRangeList();
                        // With no prop, linkMode keeps its defaults, so an empty objId leads to a
                        // blank MbFuncInfo below.
                        if (mod.prop != null)
                        {
                            linkMode = ConvertHelper.ToJsonObj<PostMbMenuRangeList>(mod.prop.ToString());
                        }
                        MbMenuRangeList rl = new MbMenuRangeList();
                        rl.MRId = mrid;
                        if (rl.MRId > 0)
                        {
                            rl = rlRepo.GetOne(rl.MRId);
                        }

                        // The linked object id is resolved to a function through
                        // GetFuncInfoByLinkId, and only its FuncId is stored, along with maxN as
                        // RecNum.
                        MbFuncInfo func = string.IsNullOrWhiteSpace(linkMode.objId) ? new MbFuncInfo() : mfRepo.GetFuncInfoByLinkId(linkMode.objId, false);
                        rl.FuncId = func.FuncId;
                        rl.Title = mod.name;
                        rl.RangeType = MbRangeType.DataList;
                        rl.MenuId = menuId;
                        rl.OrdNum = ordNum;
                        rl.RecNum = linkMode.maxN;
                        rlRepo.Save(rl);
                        #endregion
                        break;
                    case "pics":
                        #region

                        var mrRepo = new MbMenuRangePicRepo();
                        mrRepo.Connect(this.st, "", "");

                        var picBlk = ConvertHelper.ToJsonObj<MbMenuRangePic>(mod.prop.ToString());
                        if (!string.IsNullOrEmpty(picBlk.BgImage))
                        {
                            //用zip保存options内容
                            string zipFileName = string.Format("t{0}.zip", DateTime.Now.Ticks);
                            // Each save with images writes a new zip in workDir named "t" plus the
                            // current tick count.
                            string zipFilePath = st.loginInfo.workDir + Path.DirectorySeparatorChar + zipFileName;

                            try
                            {
                                ZipFile zipFile = ZipFile.Create(zipFilePath);
                                zipFile.BeginUpdate();

                                // BgImage arrives as "|"-separated relative paths. Empty segments
                                // are dropped, paths whose mapped file does not exist are skipped,
                                // and entries are stored uncompressed under their bare file names.
                                string[] imgs = picBlk.BgImage.Split(new char[] { '|' }, StringSplitOptions.RemoveEmptyEntries);
                                for (int i = 0; i < imgs.Length; i++)
                                {
                                    var img = imgs[i];
                                    var ipath = Util.MapPath(Redirect_Host + img);
                                    if (System.IO.File.Exists(ipath))
                                    {
                                        zipFile.Add(new MSDataSource(new FileStream(ipath,FileMode.Open)), Path.GetFileName(img), CompressionMethod.Stored);
                                    }
                                }


                                zipFile.CommitUpdate();
                                zipFile.Close();
                            }
                            catch (Exception err)
                            {
                                ;
                            }
                            // BgImage now holds the zip's relative path instead of the image list,
                            // and GetMenuRanges unpacks it on read.
                            picBlk.BgImage = Util.MakeRelative(zipFilePath);

                        }
                        MbMenuRangePic pics = new MbMenuRangePic();
                        pics.MRId = mrid;
                        // An existing Pics block takes four fields from the post: BgColor,
                        // BgImage, Height and Autoplay.
                        if (pics.MRId > 0)
                        {
                            pics = mrRepo.GetOne(pics.MRId);
                            pics.BgColor = picBlk.BgColor;
                            pics.BgImage = picBlk.BgImage;
                            pics.Height = picBlk.Height;
                            pics.Autoplay = picBlk.Autoplay;
                        }
                        else
                        {
                            pics = picBlk;
                        }

                        pics.RangeType = MbRangeType.Pics;
                        pics.MenuId = menuId;
                        pics.OrdNum = ordNum;

                        mrRepo.Save(pics);
                        #endregion
                        break;
                }

                // ordNum rises after every posted block, matched typ or not: blks [txt, foo, grp]
                // saves the txt with 1 and the grp with 3.
                ordNum++;
            }

            ranGeRepo.Clear(menuId);

            // GetMenuRanges reads menuId and dgn from this same request, so the reply is the
            // freshly saved layout, with the ids of any new blocks.
            return GetMenuRanges();
        }

        public ApiResult SaveMenuRangeFuncGrp()
        {
            // Takes no input and only returns Api().
            return Api();
        }
        #endregion

        #region 上传文件

        public ApiResult Upload(HttpPostedFileBase file)
        {
            // Rejected names are answered through Api with -1, "forbidden 403", null and 403
            // before anything is written.
            if (Util.IsForbiddonUploadFile(file.FileName))
            {
                return Api(-1, "forbidden 403", null, 403);
            }

            string originName = Path.GetFileName(file.FileName);
            // The extension runs from the last dot, so "a.b.png" gives ".png".
            string ext = originName.Substring(originName.LastIndexOf('.'));

            // Occurrences of the extension in the name are swapped for RandCode(10) and the
            // extension is appended again, so "photo.jpg" is saved in workDir as "photo" plus the
            // random code plus ".jpg".
            string readName = st.loginInfo.workDir + Path.DirectorySeparatorChar + originName.Replace(ext,RandomHelper.RandCode(10)) + ext;//workDir目录下生成一个随机的名称。
            file.SaveAs(readName);

            // The reply carries the client's file name, its content type and the saved path made
            // relative.
            return Api(new { fileName = file.FileName, ContentType = file.ContentType, readName = Util.MakeRelative(readName) });
        }
        #endregion
    }
}
